' Maps one row of the PostingGroupLines table to an editable child of a PostingGroup, holding a
' debit account, a credit account, an amount field and a factor. Rows are loaded by FetchMe,
' either for a single ID from the constructor or through fill when a parent walks its children
' with one shared reader. Changing Debit, Credit or Factor reruns ValidateMe, which rebuilds the
' error text shown through IDataErrorInfo and sets the valid flag that SaveMe checks. SaveMe
' inserts when the ID is zero and updates otherwise.
Imports System.ComponentModel


<PELLANOR.ALTALIOClassAttribute("Debit,Credit,AmountField,Factor", "Debit", "Ekstraføring", "Ekstraføringer")> Public Class PostingGroupLine
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild
    Implements System.ComponentModel.IDataErrorInfo

    Private mParent As PostingGroup
    Private mParentID As Integer
    Private mAmountField As AmountField
    Private mDebit As Integer
    Private mCredit As Integer
    Private mFactor As Decimal
    Private mError As String

    Public Sub New()
        Init()
    End Sub


    Public Sub New(ByVal ID As Integer)

        ' A nonzero ID counts as True, so zero skips the database. If no row matches, FetchMe
        ' returns False and the object falls through to Init as a fresh line.
        If ID Then
            Dim Reader As SqlClient.SqlDataReader = Nothing
            ' Passing Nothing makes FetchMe build its own query, and CloseReader True closes that
            ' reader after the single row.
            If FetchMe(Reader, "PostingGroupLineID=" & ID, True) Then Exit Sub
        End If
        Init()
    End Sub


    Public Sub New(ByVal Parent As PostingGroup)
        mParent = Parent
        Init()
    End Sub

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Beløp")>
    Public Property AmountField As AmountField
        Get
            Return mAmountField
        End Get
        Set(value As AmountField)
            ' Unlike the other setters this one skips ValidateMe, because validation does not look
            ' at the amount field.
            If ChangeProperty(Of AmountField)(mAmountField, value) Then Me.OnPropertyChange("AmountField")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Debet")>
    Public Property Debit As Integer
        Get
            Return mDebit
        End Get
        Set(value As Integer)
            If ChangeProperty(Of Integer)(mDebit, value) Then
                Me.OnPropertyChange("Debit")
                ValidateMe()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Kredit")>
    Public Property Credit As Integer
        Get
            Return mCredit
        End Get
        Set(value As Integer)
            If ChangeProperty(Of Integer)(mCredit, value) Then
                Me.OnPropertyChange("Credit")
                ValidateMe()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "n", 100, "Faktor")>
    Public Property Factor As Decimal
        Get
            Return mFactor
        End Get
        Set(value As Decimal)
            If ChangeProperty(Of Decimal)(mFactor, value) Then
                Me.OnPropertyChange("Factor")
                ValidateMe()
            End If
        End Set
    End Property


    Protected Overrides Sub DeleteMe()
        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("ID", mID)
        Cmd.CommandText = "delete from PostingGroupLines where PostingGroupLineID=@ID"

        ' The connection is opened only when closed, and the Finally block closes it whether or
        ' not the delete succeeds.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As System.Data.SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, so the user gets a warning naming the
            ' line by its debit-credit pair and the table that still refers to it.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                                                         mDebit & "-" & mCredit, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub


    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select PostingGroupLineID, PostingGroupID, AmountField, Debit, Credit, Factor from PostingGroupLines"
            ' The filter is appended as raw SQL text, and an empty filter selects every row.
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' With CloseConnection, closing the reader also closes the connection.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Each call consumes only the next row. With CloseReader False the reader stays open so
        ' fill can be called again; when no row is left the reader is closed and False marks the
        ' end.
        If SqlReader.Read Then
            mID = SqlReader(0)
            mParentID = CInt(PELLANOR.ObjectBase.IsNull(SqlReader(1), 0))
            ' Null columns get defaults: Amount for the field, 0 for debit and credit, 1 for
            ' factor. ValidateMe then flags a row with a null account as invalid.
            If SqlReader.IsDBNull(2) Then
                mAmountField = DRANEVEX.AmountField.Amount
            Else
                mAmountField = SqlReader.GetInt32(2)
            End If
            mDebit = CInt(PELLANOR.ObjectBase.IsNull(SqlReader(3), 0))
            mCredit = CInt(PELLANOR.ObjectBase.IsNull(SqlReader(4), 0))
            mFactor = CDec(PELLANOR.ObjectBase.IsNull(SqlReader(5), 1))
            If CloseReader Then SqlReader.Close
            ' The loaded values count as unchanged, and ValidateMe still sets the valid flag from
            ' the data.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Valid)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            ' An empty property name announces that every property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close
            Return False
        End If
    End Function


    Protected Overrides Sub SaveMe()
        If Me.IsValid() Then
            ' A result of zero or less throws before any connection is opened, because the line
            ' needs its main group's ID to be stored.
            If ISNullID(mParent, mParentID) <= 0 Then Throw New WarningException("Hovedgruppa er ikke lagret")
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim tmpCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            tmpCmd.Parameters.AddWithValue("PostingGroupID", IsNullIDDB(mParent, mParentID))
            tmpCmd.Parameters.AddWithValue("AmountField", mAmountField)
            tmpCmd.Parameters.AddWithValue("Debit", mDebit)
            tmpCmd.Parameters.AddWithValue("Credit", mCredit)
            tmpCmd.Parameters.AddWithValue("Factor", mFactor)

            ' An ID of zero means the line was never stored. The insert's output clause returns
            ' the new PostingGroupLineID, which becomes mID and fires OnIdChanged.
            If mID = 0 Then
                tmpCmd.CommandText = "Insert into PostingGroupLines (PostingGroupID, AmountField, Debit, Credit, Factor) output inserted.PostingGroupLineID " &
                    "Values (@PostingGroupID,@AmountField,@Debit,@Credit,@Factor)"
                ChangeProperty(mID, Convert.ToInt32(tmpCmd.ExecuteScalar))
                OnIdChanged()
            Else
                tmpCmd.Parameters.AddWithValue("PostingGroupLineID", mID)
                tmpCmd.CommandText = "Update PostingGroupLines set PostingGroupID=@PostingGroupID, AmountField=@AmountField, Debit=@Debit, " &
                    "Credit=@Credit, Factor=@Factor where PostingGroupLineID=@PostingGroupLineID"
                tmpCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' The collected validation messages follow on a new line, so the user sees every
            ' reason at once.
            Throw New WarningException("Hovedgruppe linjen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub


    Protected Overrides Sub InitMe()
        mSqlId = "PostinGroupLineID"
        ' Factor starts at 1, the same default as a null Factor column. ValidateMe then leaves a
        ' new line invalid until both accounts are set.
        mFactor = 1
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mAmountField = DRANEVEX.AmountField.Amount
        mDebit = 0
        mCredit = 0
        mFactor = 1
        ValidateMe()
    End Sub

    Private Sub ValidateMe()
        mError = String.Empty
        ' Only the debit message replaces the text; the others append after a line break. For
        ' example, Debit 0, Credit 5 and Factor 0 give the debit message, a line break and the
        ' factor message. Debit 3 and Credit 0 give text that starts with a line break.
        If mDebit <= 0 Then mError = "Du må angi Debet konto"
        If mCredit <= 0 Then mError &= vbCrLf & "Du må angi Kredit konto"
        If mFactor = 0 Then mError &= vbCrLf & "Faktor på 0 vil ikke gi noen føring"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.Fill
        ' This only filters by the parent's ID. The ByRef reader is kept open between calls so
        ' each call fills one child from the same result set.
        Return FetchMe(Reader, "PostingGroupID=" & Parent.ID, False)
    End Function


    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' No per-column messages are given; all errors come through Error as one combined
            ' text.
            Return String.Empty
        End Get
    End Property


End Class
