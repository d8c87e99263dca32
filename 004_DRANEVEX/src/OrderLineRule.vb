' Maps one row of the OrderLineRules table onto an editable object that raises change
' notifications and reports validation errors through IDataErrorInfo. Property setters pass
' changes through ChangeProperty, and only a changed Name triggers revalidation. The overridden
' ClearMe, InitMe, FetchMe, SaveMe and DeleteMe hooks do the SQL work on the inherited SqlCon
' connection. ValidateMe sets mError and the validity flag. SaveMe checks that flag before writing
' and reads mError for its warning, and the Error property returns mError. An mID of zero marks a
' rule not yet stored, so saving inserts it; any other ID updates the existing row.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("ID,Name,UseAlternativePrice,ReducedVat,SortOrder", "Name", "Ordrelinjeregel", "Ordrelinjeregler")>
Public Class OrderLineRule
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "Properties"

    <ALTALIO(PropertyType.String, "", 100, "Navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Revalidation and the notification happen only when ChangeProperty reports a
            ' change, so assigning the current value raises no event. Name is the only field
            ' that validation checks.
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property
    Private mName As String

    <ALTALIO(PropertyType.String, "", 100, "Alternativ pris")>
    Public Property UseAlternativePrice As Boolean
        Get
            Return mUseAlternativePrice
        End Get
        Set(value As Boolean)
            ' The flags take part in no validation rule, so a change only raises notification.
            If ChangeProperty(mUseAlternativePrice, value) Then
                OnPropertyChange("UseAlternativePrice")
            End If
        End Set
    End Property
    Private mUseAlternativePrice As Boolean

    <ALTALIO(PropertyType.String, "", 100, "Alternativ mva")>
    Public Property ReducedVat As Boolean
        Get
            Return mReducedVat
        End Get
        Set(value As Boolean)
            If ChangeProperty(mReducedVat, value) Then
                OnPropertyChange("ReducedVat")
            End If
        End Set
    End Property
    Private mReducedVat As Boolean

    <ALTALIO(PropertyType.String, "", 100, "Sjekk gyldighet")>
    Public Property CheckValidity As Boolean
        Get
            Return mCheckValidity
        End Get
        Set(value As Boolean)
            If ChangeProperty(mCheckValidity, value) Then
                OnPropertyChange("CheckValidity")
            End If
        End Set
    End Property
    Private mCheckValidity As Boolean

    <ALTALIO(PropertyType.String, "", 70, "Sorter.")>
    Public Property SortOrder As Integer
        Get
            Return mSortOrder
        End Get
        Set(value As Integer)
            If ChangeProperty(mSortOrder, value) Then
                OnPropertyChange("SortOrder")
            End If
        End Set
    End Property
    Private mSortOrder As Integer

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Resetting the name to empty makes the rule invalid again, so after a clear Error returns
    ''' the blank-name message until a name is set.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mUseAlternativePrice = False
        mCheckValidity = False
        mReducedVat = False
        mSortOrder = 0
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim sqlComm As SqlCommand = SqlCon.CreateCommand()
        sqlComm.Parameters.AddWithValue("OrderLineRuleID", mID)
        sqlComm.CommandText = "Delete from OrderLineRules where OrderLineRuleID=@OrderLineRuleID"
        ' The connection is opened only if it is closed, so a connection that is already open
        ' is reused. The Finally block closes it on both success and failure.
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            sqlComm.ExecuteNonQuery()
        Catch e As SqlException
            ' Error 547 is SQL Server's constraint-conflict error, raised when another table
            ' still references this rule. It becomes a WarningException naming the rule and
            ' the table taken from the error message, and every other SQL error is rethrown
            ' unchanged.
            If e.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(e.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader supplied, the method runs its own query and appends Filter verbatim as
    ''' the WHERE clause. Otherwise it reads the next row of the caller's reader. ByRef hands a
    ''' reader opened here back to the caller.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlComm As SqlCommand = SqlCon.CreateCommand()
            sqlComm.CommandText = "select OrderLineRuleID, Name, UseAlternativePrice, CheckValidity, ReducedVat, SortOrder from OrderLineRules"
            If Filter <> String.Empty Then
                sqlComm.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties the connection to the reader, so closing the reader also
            ' closes SqlCon.
            SqlReader = sqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' If no row is read, for example when the filter matches nothing, the reader is closed
        ' and False is returned. No fields are changed in that case.
        If SqlReader.Read Then
            mID = SqlReader(0)
            ' NULL columns fall back to an empty string or False. SortOrder is read with
            ' GetInt32, which has no NULL default.
            Me.mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            Me.mUseAlternativePrice = ObjectBase.IsNull(SqlReader(2), False)
            Me.mCheckValidity = ObjectBase.IsNull(SqlReader(3), False)
            Me.mReducedVat = ObjectBase.IsNull(SqlReader(4), False)
            mSortOrder = SqlReader.GetInt32(5)
            ' Passing CloseReader as False leaves the reader open, so a caller can read the
            ' following rows into other objects.
            If CloseReader Then SqlReader.Close()
            ' The fields were set directly, bypassing the setters. The change flag is
            ' therefore cleared, the state is set to Normal and validity is recomputed, and
            ' one notification with an empty name tells bindings that every property changed.
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' mSqlId holds the key column name. The copy constructor sets the same value.
        mSqlId = "OrderLineRuleID"
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid rule is never written. For a blank name the warning carries "Navn kan
        ' ikke være blankt" after the fixed heading.
        If IsValid Then
            Dim sqlComm As SqlCommand = SqlCon.CreateCommand()
            sqlComm.Parameters.AddWithValue("Name", mName)
            sqlComm.Parameters.AddWithValue("UseAlternativePrice", mUseAlternativePrice)
            sqlComm.Parameters.AddWithValue("CheckValidity", mCheckValidity)
            sqlComm.Parameters.AddWithValue("ReducedVat", mReducedVat)
            sqlComm.Parameters.AddWithValue("SortOrder", mSortOrder)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' For a new rule, the OUTPUT clause returns the new identity, which ExecuteScalar
            ' reads into mID. A stored rule updates its row by key instead.
            If mID = 0 Then
                sqlComm.CommandText = "Insert into OrderLineRules (Name, UseAlternativePrice, CheckValidity, ReducedVat, SortOrder) output inserted.OrderLineRuleID values (@Name, @UseAlternativePrice, @CheckValidity, @ReducedVat, @SortOrder)"
                ChangeProperty(mID, Convert.ToInt32(sqlComm.ExecuteScalar()))
                OnIdChanged()
            Else
                sqlComm.Parameters.AddWithValue("OrderLineRuleID", mID)
                sqlComm.CommandText = "Update OrderLineRules set Name=@Name, UseAlternativePrice=@UseAlternativePrice, CheckValidity=@CheckValidity, ReducedVat=@ReducedVat, SortOrder=@SortOrder where OrderLineRuleID=@OrderLineRuleID"
                sqlComm.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Ordrelinjeregel er ikke gyldig" & ControlChars.NewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' Only emptiness of the name is checked, so a name of spaces passes. mError keeps the
    ''' message for Error and SaveMe.
    ''' </summary>
    Private Sub ValidateMe()
        mError = String.Empty
        If mName = String.Empty Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or a fetch that finds no matching row, falls back to Init and yields a
    ''' blank, invalid rule.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID = 0 OrElse Not Fetch("OrderLineRuleID=" & ID) Then
            Init()
        End If
    End Sub

    Public Sub New(Name As String)
        Init()
        ' Assigning through the property runs the setter, so validation and notification
        ' happen as for any edit.
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' The fields are copied directly and the copy is marked valid without calling ValidateMe.
    ''' It keeps the same mID, so saving the copy updates the source's row.
    ''' </summary>
    Public Sub New(original As OrderLineRule)
        mSqlId = "OrderLineRuleID"
        mIsValid = True
        mError = String.Empty
        Me.mID = original.mID
        Me.mName = original.mName
        Me.mUseAlternativePrice = original.mUseAlternativePrice
        Me.mCheckValidity = original.mCheckValidity
        Me.mReducedVat = original.mReducedVat
        Me.mSortOrder = original.mSortOrder
    End Sub

#End Region

#Region "IDataErrorInfo"

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Private mError As String

    ''' <summary>
    ''' Every column returns an empty message, so only the object-level Error carries validation
    ''' text.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

#Region "Overridables"

    ''' <summary>
    ''' The name is returned, so lists and combo boxes display rules by name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function

#End Region
End Class
