' Represents one line of an extra-posting group, with debit and credit accounts, an amount-field
' choice and a factor, and keeps it in the PostingGroupLines table. FetchMe reads rows either
' through its own query or through a reader shared with the parent group via fill. SaveMe inserts
' or updates the row, and DeleteMe removes it. ValidateMe runs after loading, after clearing and
' after every change to the debit, credit or factor, so IsValid and Error always reflect the
' current values before SaveMe checks them.
Imports PELLANOR
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
<ALTALIOClass("Debit,Credit,AmountField,Factor", "Debit", "Ekstraføring", "Ekstraføringer")> _
Public Class PostingGroupLine
    Inherits ObjectBase
    Implements IDataErrorInfo, IChild

#Region " Constructors "
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, leaves a freshly initialised line instead of a
    ''' loaded one.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Me.FetchMe(Nothing, "PostingGroupLineID=" & ID, True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Keeping the parent object lets SaveMe take the group's ID from the parent, so a line created
    ''' before its group has been saved can still be written later.
    ''' </summary>
    Public Sub New(ByVal Parent As PostingGroup)
        mParent = Parent
        MyBase.Init()
    End Sub
#End Region

#Region " Properties "

    <ALTALIOAttribute(PropertyType.Any, "", 100, "Beløp")> _
    Public Property AmountField As AmountField
        Get
            Return mAmountField
        End Get
        Set(ByVal Value As AmountField)
            ' AmountField takes no part in validation, so this setter does not revalidate, unlike
            ' the other three.
            If ChangeProperty(mAmountField, Value) Then
                OnPropertyChange("AmountField")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Any, "", 100, "Debet")> _
    Public Property Debit() As Integer
        Get
            Return mDebit
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mDebit, Value) Then
                OnPropertyChange("Debit")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Any, "", 100, "Kredit")> _
    Public Property Credit() As Integer
        Get
            Return mCredit
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mCredit, Value) Then
                OnPropertyChange("Credit")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Any, "n", 100, "Faktor")> _
    Public Property Factor() As Decimal
        Get
            Return mFactor
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mFactor, Value) Then
                OnPropertyChange("Factor")
                ValidateMe()
            End If
        End Set
    End Property

#End Region

#Region " Methods "
    Protected Overrides Sub DeleteMe()
        Dim sqlDelete As SqlCommand = SqlCon.CreateCommand
        sqlDelete.Parameters.AddWithValue("ID", mID)
        sqlDelete.CommandText = "delete from PostingGroupLines where PostingGroupLineID=@ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            sqlDelete.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint violation. It is turned into a warning that
            ' names the line by its debit-credit pair and the table still referring to it.
            If ex.Number = 547 Then
                ' Foreign Key violation
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDebit & "-" & mCredit, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Filter is only used when no reader is passed in. With a shared reader, each call consumes
    ''' exactly one row, and the reader is closed once the rows run out.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlFetch As SqlCommand = SqlCon.CreateCommand
            sqlFetch.CommandText = "Select PostingGroupLineID, PostingGroupID, AmountField, Debit, Credit, Factor" & _
                                   " from PostingGroupLines"
            ' Filter is appended to the SQL text as it is, so callers build it themselves, as in
            ' "PostingGroupLineID=5".
            If Filter <> "" Then
                sqlFetch.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = sqlFetch.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            mParentID = ObjectBase.IsNull(SqlReader(1), 0)
            ' A NULL amount field falls back to Amount. NULL accounts become 0 and a NULL factor
            ' becomes 1, matching the values that ClearMe sets.
            If SqlReader.IsDBNull(2) Then
                mAmountField = AmountField.Amount
            Else
                mAmountField = SqlReader.GetInt32(2)
            End If
            mDebit = ObjectBase.IsNull(SqlReader(3), 0)
            mCredit = ObjectBase.IsNull(SqlReader(4), 0)
            mFactor = ObjectBase.IsNull(SqlReader(5), 1)
            If CloseReader Then SqlReader.Close()
            ' The loaded values count as unchanged, but they are still validated, because stored
            ' rows may hold a zero account or factor.
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            MyBase.SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' If ISNullID on the parent object and the stored parent ID is not positive, the line
            ' is refused with a warning that the main group is not saved.
            If ISNullID(mParent, mParentID) > 0 Then
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Dim sqlSave As SqlCommand = SqlCon.CreateCommand
                sqlSave.Parameters.AddWithValue("PostingGroupID", IsNullIDDB(mParent, mParentID))
                sqlSave.Parameters.AddWithValue("AmountField", mAmountField)
                sqlSave.Parameters.AddWithValue("Debit", mDebit)
                sqlSave.Parameters.AddWithValue("Credit", mCredit)
                sqlSave.Parameters.AddWithValue("Factor", mFactor)
                If mID = 0 Then
                    ' The OUTPUT clause returns the new identity value in the same round trip, and
                    ' ExecuteScalar reads it into mID.
                    sqlSave.CommandText = "Insert into PostingGroupLines (PostingGroupID, AmountField, Debit, Credit, Factor) output inserted.PostingGroupLineID Values (@PostingGroupID,@AmountField,@Debit,@Credit,@Factor)"
                    ChangeProperty(mID, Convert.ToInt32(sqlSave.ExecuteScalar))
                    OnIdChanged()
                Else
                    sqlSave.Parameters.AddWithValue("PostingGroupLineID", mID)
                    sqlSave.CommandText = "Update PostingGroupLines set PostingGroupID=@PostingGroupID, AmountField=@AmountField, Debit=@Debit, Credit=@Credit, Factor=@Factor" & _
                                          " where PostingGroupLineID=@PostingGroupLineID"
                    sqlSave.ExecuteNonQuery()
                End If
                SqlCon.Close()
            Else
                Throw New WarningException("Hovedgruppa er ikke lagret")
            End If
        Else
            Throw New WarningException("Hovedgruppe linjen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "PostinGroupLineID"
        ' A factor of 1 means a new line is only invalid because its accounts are still 0.
        mFactor = 1
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mAmountField = AmountField.Amount
        mDebit = 0
        mCredit = 0
        mFactor = 1

        ValidateMe()
    End Sub

    Private Sub ValidateMe()
        mError = String.Empty
        ' Messages are joined with line breaks. For example, debit 5, credit 0 and factor 0 give
        ' an error that starts with a line break, followed by the credit message and then the
        ' factor message. Negative factors pass, because only zero is rejected.
        If mDebit <= 0 Then mError = "Du må angi Debet konto"
        If mCredit <= 0 Then mError &= vbCrLf & "Du må angi Kredit konto"
        If mFactor = 0 Then mError &= vbCrLf & "Faktor på 0 vil ikke gi noen føring"
        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' Passing False keeps the parent's reader open, so the parent can call fill again for the
        ' next child row.
        Return FetchMe(Reader, "PostingGroupID=" & Parent.ID, False)
    End Function

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column messages are returned, so bound controls only see the combined text from
    ''' Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

#Region " Private "
    Private mParent As PostingGroup
    Private mParentID As Integer
    Private mAmountField As AmountField
    Private mDebit As Integer
    Private mCredit As Integer
    Private mFactor As Decimal
    Private mError As String
#End Region
End Class
