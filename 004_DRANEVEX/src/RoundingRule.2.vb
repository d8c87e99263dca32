' Represents one rounding rule row from the RoundingRules table: a From–To range, a rounding type,
' a value and an adjustment. Property setters raise change notifications, and the setters that
' feed validation also rerun ValidateMe, so mError and the valid flag follow each such edit.
' FetchMe maps the FromValue and ToValue columns to the range fields, and SaveMe inserts or
' updates depending on whether mID is 0. DeleteMe removes the row, and each of these opens the
' shared connection when needed and closes it afterwards.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("From,To,RoundingType,Value,Adjustment","From")>
Public Class RoundingRule
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    Private mError As String

    Private mFrom As Decimal
    Private mTo As Decimal
    Private mRoundingType As RoundingRuleType
    Private mValue As Decimal
    Private mAdjustment As Decimal

#Region " Constructors "
    Public Sub New()
        MyBase.new()
        Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        MyBase.new()
        ' Loads the rule whose RoundingRuleID matches. An ID of 0, or no match, falls back to
        ' Init.
        If ID = 0 OrElse Not Fetch("RoundingRuleID=" & ID) Then
            Init()
        End If
    End Sub
#End Region

#Region " Properties "
    <ALTALIOAttribute(, "0.##", 70, "Fra")>
    Public Property From() As Decimal
        Get
            Return mFrom
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mFrom, value) Then
                OnPropertyChange("From")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(, "0.##", 70, "Til")>
    Public Property [To]() As Decimal
        Get
            Return mTo
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mTo, value) Then
                OnPropertyChange("To")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(, , 120, "Regel")>
    Public Property RoundingType() As RoundingRuleType
        Get
            Return mRoundingType
        End Get
        Set(ByVal value As RoundingRuleType)
            ' RoundingType and Adjustment take no part in validation, so their setters skip
            ' ValidateMe.
            If ChangeProperty(mRoundingType, value) Then
                OnPropertyChange("RoundingType")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, "0.##", 70, "Verdi")>
    Public Property Value() As Decimal
        Get
            Return mValue
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mValue, value) Then
                OnPropertyChange("Value")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(, "0.##", 70, "Justering")>
    Public Property Adjustment() As Decimal
        Get
            Return mAdjustment
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mAdjustment, value) Then
                OnPropertyChange("Adjustment")
            End If
        End Set
    End Property
#End Region



#Region " Private "
  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

    Dim Cmd As SqlCommand = SqlCon.CreateCommand

    Cmd.Parameters.AddWithValue("RoundingRuleID", mID)
    Cmd.CommandText = "Delete from RoundingRules where RoundingRuleID=@RoundingRuleID"
    Try
      Cmd.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' Error 547 is a SQL Server constraint conflict. Because the rule has no name, the warning
      ' identifies it by its range, for example 10-20. Other SQL errors propagate unchanged, and
      ' the Finally block closes the connection either way.
      If ex.Number = 547 Then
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
            Dim Cmd As SqlCommand = SqlCon.CreateCommand

            ' Column order matters, because the reads below use ordinals 0 to 5 in this order.
            Cmd.CommandText = "Select RoundingRuleID, FromValue, ToValue, RoundingType, Value, Adjustment " _
                              & "from RoundingRules"
            If Filter <> String.Empty Then Cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' NULL columns fall back to 0, and a NULL rounding type falls back to Nearest, which
            ' matches the ClearMe defaults.
            mID = SqlReader(0)
            mFrom = IsNull(SqlReader(1), 0)
            mTo = IsNull(SqlReader(2), 0)
            mRoundingType = IsNull(SqlReader(3), RoundingRuleType.Nearest)
            mValue = IsNull(SqlReader(4), 0)
            mAdjustment = IsNull(SqlReader(5), 0)
            If CloseReader Then SqlReader.Close()

            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.IsClean)

            ValidateMe()
            ' OnIdChanged is raised on every successful fetch, even when the same row is reloaded.
            OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True
        Else
            ' When there is no row, the reader is closed, which also closes the connection if it
            ' was opened here. False tells the caller that nothing was loaded.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "RoundingRuleID"
        ' Validating at init sets mError at once. With the numeric fields at 0, From equals To and
        ' Value is 0, so a new rule starts invalid.
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mFrom = 0
        mTo = 0
        mRoundingType = RoundingRuleType.Nearest
        mValue = 0
        mAdjustment = 0
        ' The cleared fields give From = To = 0 and Value 0, so a cleared rule is invalid until it
        ' is edited.
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("FromValue", mFrom)
            Cmd.Parameters.AddWithValue("ToValue", mTo)
            Cmd.Parameters.AddWithValue("RoundingType", mRoundingType)
            Cmd.Parameters.AddWithValue("Value", mValue)
            Cmd.Parameters.AddWithValue("Adjustment", mAdjustment)

            If mID = 0 Then
                Cmd.CommandText = "Insert into RoundingRules (FromValue, ToValue, RoundingType, Value, Adjustment)" _
                                  & " output inserted.RoundingRuleID" _
                                  & " values (@FromValue, @ToValue, @RoundingType, @Value, @Adjustment)"
                ' The OUTPUT clause returns the new RoundingRuleID, which becomes mID, so later
                ' saves update the row instead of inserting a new one.
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("RoundingRuleID", mID)
                Cmd.CommandText = "Update RoundingRules set" _
                                  & " FromValue=@FromValue," _
                                  & " ToValue=@ToValue," _
                                  & " RoundingType=@RoundingType," _
                                  & " Value=@Value," _
                                  & " Adjustment=@Adjustment" _
                                  & " where RoundingRuleID=@RoundingRuleID"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' Invalid rules are not written, and the warning carries the current mError text.
            Throw New WarningException("Avrundingsregelen satsen er ikke gyldig" & ControlChars.CrLf & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty

        ' Both checks run and their messages are joined with no separator. From = To = 5 with
        ' Value 0 therefore puts both texts back to back in mError. A range with From greater than
        ' To passes.
        If mFrom = mTo Then mError = "Fra og til kan ikke være like"
        If mValue = 0 Then mError &= "Verdi kan ikke være 0"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
#End Region

#Region " IDataErrorInfo Members "

  Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ''' <summary>
  ''' Only the object-level Error text is exposed, and each column lookup returns an empty string.
  ''' </summary>
  Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

#End Region

End Class
