Imports System.Data.SqlClient

''' <summary>
''' The server and database the program runs on, as reported with the program's version.
''' </summary>
Public Class SqlInfo
    Public Property ServerVersion As String
    Public Property ServerGuid As Guid
    Public Property ServerName As String
    Public Property DbName As String
    Public Property DbGuid As Guid
End Class

Partial Public Class Database
    ''' <summary>
    ''' Reads SqlInfo from the current database; fields that can't be read stay empty.
    ''' </summary>
    Public Shared Function GetSqlInfo() As SqlInfo
        Dim info As New SqlInfo With {.ServerVersion = GetSQLVersion().ToString, .ServerName = ServerName(CurrentDatabase), .DbName = DataBaseName(CurrentDatabase)}
        Try
            Using con As New SqlConnection(CurrentDatabase)
                con.Open()
                Dim cmd As SqlCommand = con.CreateCommand
                ' The service broker GUIDs of master (the server) and of the current database.
                cmd.CommandText = "select service_broker_guid from sys.databases where name='master'"
                Guid.TryParse(Convert.ToString(cmd.ExecuteScalar), info.ServerGuid)
                cmd.CommandText = "select service_broker_guid from sys.databases where name=db_name()"
                Guid.TryParse(Convert.ToString(cmd.ExecuteScalar), info.DbGuid)
            End Using
        Catch ex As SqlException
        End Try
        Return info
    End Function
End Class
