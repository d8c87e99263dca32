' Maps one row of the RoundingRules table to an ObjectBase business object: a From–To band with a
' rounding type, a value and an adjustment. The constructors either load a row through Fetch or
' start from defaults via Init. FetchMe reads the columns, and SaveMe inserts or updates depending
' on whether the ID is 0. Only changes to From, To and Value rerun ValidateMe, because only those
' fields take part in the validity rules that SaveMe enforces.
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClass("From,To,RoundingType,Value,Adjustment", "From")> _
Public Class RoundingRule
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "Member variables"
    Private mError As String
    Private mFrom As Decimal
    Private mTo As Decimal
    Private mRoundingType As RoundingRuleType
    Private mValue As Decimal
    Private mAdjustment As Decimal
#End Region

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or no matching row, leaves the rule at its initial defaults, which stay
        ' invalid until From, To and Value are set.
        If ID = 0 OrElse Not Fetch("RoundingRuleID=" & ID) Then Init()
    End Sub
#End Region

#Region "Properties"
    <ALTALIOAttribute(PropertyType.EditBeforeSave, "0.##", 70, "Fra")> _
    Public Property From() As Decimal
        Get
            Return mFrom
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mFrom, Value) Then
                OnPropertyChange("From")
                ValidateMe()
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.EditBeforeSave, "0.##", 70, "Til")> _
    Public Property [To]() As Decimal
        Get
            Return mTo
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mTo, Value) Then
                OnPropertyChange("To")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.EditBeforeSave, , 120, "Regel")> _
    Public Property RoundingType() As RoundingRuleType
        Get
            Return mRoundingType
        End Get
        Set(ByVal Value As RoundingRuleType)
            ' The rounding type plays no part in validity, so no revalidation follows a change.
            If ChangeProperty(mRoundingType, Value) Then OnPropertyChange("RoundingType")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.EditBeforeSave, "0.##", 70, "Verdi")> _
    Public Property Value() As Decimal
        Get
            Return mValue
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mValue, Value) Then
                OnPropertyChange("Value")
                ValidateMe()
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.EditBeforeSave, "0.##", 70, "Justering")> _
    Public Property Adjustment() As Decimal
        Get
            Return mAdjustment
        End Get
        Set(ByVal Value As Decimal)
            ' ValidateMe does not check Adjustment either, so a change here only raises the
            ' property notification.
            If ChangeProperty(mAdjustment, Value) Then OnPropertyChange("Adjustment")
        End Set
    End Property
#End Region


#Region "Routines"

    Protected Overrides Sub DeleteMe()

        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim SqlCommand As SqlClient.SqlCommand = SqlCon.CreateCommand

        SqlCommand.Parameters.AddWithValue("RoundingRuleID", mID)

        SqlCommand.CommandText = "Delete from RoundingRules where RoundingRuleID=@RoundingRuleID"


        Try
            SqlCommand.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' Error 547 is SQL Server's constraint-conflict number. The warning identifies the
                ' rule by its band, for example From 10 and To 20 give 10-20.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mFrom & "-" & mTo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCommand As SqlClient.SqlCommand
            SqlCommand = SqlCon.CreateCommand
            SqlCommand.CommandText = "Select RoundingRuleID, FromValue, ToValue, RoundingType, Value, Adjustment from RoundingRules"

            If Filter <> String.Empty Then
                SqlCommand.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' CloseConnection ties the shared connection's lifetime to this reader, so closing the
            ' reader closes the connection.
            SqlReader = SqlCommand.ExecuteReader(CommandBehavior.CloseConnection)

        End If

        If SqlReader.Read() Then
            ' Null columns take the IsNull fallbacks given here: 0 for the amounts and Nearest for
            ' the rounding type.
            mID = CType(SqlReader(0), Integer)
            mFrom = CType(IsNull(SqlReader(1), 0), Decimal)
            mTo = CType(IsNull(SqlReader(2), 0), Decimal)
            mRoundingType = CType(IsNull(SqlReader(3), RoundingRuleType.Nearest), RoundingRuleType)
            mValue = CType(IsNull(SqlReader(4), 0), Decimal)
            mAdjustment = CType(IsNull(SqlReader(5), 0), Decimal)
            If CloseReader Then SqlReader.Close()
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.LoadingCompleted)
            ValidateMe()
            ' The ID-changed event is raised on every successful read, even when the same ID is
            ' loaded again.
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is read, the reader is closed regardless of CloseReader, and False is
            ' returned so the constructor falls back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()

        mSqlId = "RoundingRuleID"
        ' With every field at its default, this leaves mError holding both failure messages and
        ' the rule invalid.
        ValidateMe()

    End Sub

    ''' <summary>
    ''' Resets to the same defaults as a fresh rule, Nearest included, then revalidates so the
    ''' invalid state is reported again.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mFrom = 0D
        mTo = 0D
        mRoundingType = RoundingRuleType.Nearest
        mValue = 0D
        mAdjustment = 0D
        ValidateMe()

    End Sub
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            Dim SqlCommand As SqlClient.SqlCommand = SqlCon.CreateCommand

            SqlCommand.Parameters.AddWithValue("FromValue", mFrom)
            SqlCommand.Parameters.AddWithValue("ToValue", mTo)
            SqlCommand.Parameters.AddWithValue("RoundingType", mRoundingType)
            SqlCommand.Parameters.AddWithValue("Value", mValue)
            SqlCommand.Parameters.AddWithValue("Adjustment", mAdjustment)

            ' A zero ID means the rule has never been saved; the OUTPUT clause returns the new
            ' identity, which becomes the ID and raises the ID-changed event.
            If mID = 0 Then
                SqlCommand.CommandText = "Insert into RoundingRules (FromValue, ToValue, RoundingType, Value, Adjustment) output inserted.RoundingRuleID values (@FromValue, @ToValue, @RoundingType, @Value, @Adjustment)"
                ChangeProperty(mID, Convert.ToInt32(SqlCommand.ExecuteScalar))
                OnIdChanged()
            Else
                SqlCommand.Parameters.AddWithValue("RoundingRuleID", mID)
                SqlCommand.CommandText = "Update RoundingRules set FromValue=@FromValue, ToValue=@ToValue, RoundingType=@RoundingType, Value=@Value, Adjustment=@Adjustment where RoundingRuleID=@RoundingRuleID"
                SqlCommand.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            ' An invalid rule is never written; the warning carries the accumulated mError text.
            Throw New WarningException("Avrundingsregelen satsen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty

        ' Two rules apply: From must differ from To, and Value must be non-zero. For From 5, To 5
        ' and Value 0, both checks fail and the second message is appended to the first.
        If mFrom = mTo Then mError = "Fra og til kan ikke være like"
        If mValue = 0D Then mError &= "Verdi kan ikke være 0"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If

    End Sub

#End Region


#Region "IDataErrorInfo"
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are never supplied; only the object-level Error text is exposed.
            Return String.Empty
        End Get
    End Property

#End Region

End Class
