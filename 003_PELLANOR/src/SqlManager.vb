''' <summary>
''' One connection to Database.CurrentDatabase, optionally inside a transaction, for a delete or save
''' that spans several objects. A SqlManager made while another is open on the same thread joins the
''' outer one (same connection and transaction), so the deletes of child lists run in the parent's
''' transaction; only the outermost one commits, and it rolls back on Dispose unless Commit was called.
''' </summary>
Public Class SqlManager
    Implements IDisposable

    <ThreadStatic> Private Shared mCurrent As SqlManager

    Private mConnection As SqlClient.SqlConnection
    Private mTransaction As SqlClient.SqlTransaction
    Private mOuter As SqlManager
    Private mCommitted As Boolean

    Public Sub New(ByVal UseTransaction As Boolean)
        If mCurrent IsNot Nothing Then
            mOuter = mCurrent
            mConnection = mOuter.mConnection
            mTransaction = mOuter.mTransaction
            If mTransaction Is Nothing AndAlso UseTransaction Then mTransaction = mConnection.BeginTransaction
        Else
            mConnection = New SqlClient.SqlConnection(Database.CurrentDatabase)
            mConnection.Open()
            If UseTransaction Then mTransaction = mConnection.BeginTransaction
        End If
        mCurrent = Me
    End Sub

    ''' <summary>
    ''' A command on the shared connection, enlisted in the transaction when there is one.
    ''' </summary>
    Public Function CreateCommand(ByVal Sql As String) As SqlClient.SqlCommand
        Dim Cmd As SqlClient.SqlCommand = mConnection.CreateCommand
        Cmd.Transaction = mTransaction
        Cmd.CommandText = Sql
        Return Cmd
    End Function

    ''' <summary>
    ''' Commits the transaction this SqlManager began; a joined SqlManager leaves it to the outer one.
    ''' </summary>
    Public Sub Commit()
        If mTransaction IsNot Nothing AndAlso (mOuter Is Nothing OrElse mOuter.mTransaction Is Nothing) Then
            mTransaction.Commit()
            mCommitted = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mConnection Is Nothing Then Return
        Dim Began As Boolean = mTransaction IsNot Nothing AndAlso (mOuter Is Nothing OrElse mOuter.mTransaction Is Nothing)
        If Began AndAlso Not mCommitted Then mTransaction.Rollback()
        If mOuter Is Nothing Then mConnection.Close()
        mCurrent = mOuter
        mConnection = Nothing
    End Sub
End Class
