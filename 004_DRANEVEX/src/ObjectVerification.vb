Imports System.Data.SqlClient
Imports PELLANOR

''' <summary>
''' Keeps, per order and order line, the row version the program itself last wrote (table
''' ObjectVerifications), so a row changed outside the program no longer matches its entry. The
''' classes call Write after an insert, Update after an update (old and new version) and Delete
''' after a delete.
''' </summary>
Public Class ObjectVerification
    Public Enum ObjectType
        Order = 1
        OrderLine = 2
    End Enum

    Public Shared Sub Write(ByVal Type As ObjectType, ByVal ID As Integer, ByVal RowVersion As Object)
        Execute("insert into ObjectVerifications (ObjectType, ObjectID, RowVersion) values (@ObjectType, @ObjectID, @RowVersion)", Type, ID, RowVersion)
    End Sub

    Public Shared Sub Update(ByVal Type As ObjectType, ByVal ID As Integer, ByVal OldRowVersion As Object, ByVal NewRowVersion As Object)
        If Execute("update ObjectVerifications set RowVersion=@RowVersion where ObjectType=@ObjectType and ObjectID=@ObjectID", Type, ID, NewRowVersion) = 0 Then
            Write(Type, ID, NewRowVersion)
        End If
    End Sub

    Public Shared Sub Delete(ByVal Type As ObjectType, ByVal ID As Integer, ByVal RowVersion As Object)
        Execute("delete from ObjectVerifications where ObjectType=@ObjectType and ObjectID=@ObjectID", Type, ID, RowVersion)
    End Sub

    Private Shared Function Execute(ByVal Sql As String, ByVal Type As ObjectType, ByVal ID As Integer, ByVal RowVersion As Object) As Integer
        Using Con As New SqlConnection(Database.CurrentDatabase)
            Dim Cmd As SqlCommand = Con.CreateCommand
            Cmd.CommandText = Sql
            Cmd.Parameters.AddWithValue("ObjectType", CInt(Type))
            Cmd.Parameters.AddWithValue("ObjectID", ID)
            Cmd.Parameters.Add("RowVersion", SqlDbType.VarBinary, 8).Value = If(RowVersion, DBNull.Value)
            Con.Open()
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function
End Class
