Imports System.Data.SqlClient

''' <summary>
''' The server and database the program runs on, as reported with the program's version.
''' </summary>
Public Class SqlInfo
    Public Property ServerVersion As String
    Public Property ServerGuid As String
    Public Property ServerName As String
    Public Property DbName As String
    Public Property DbGuid As String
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
                cmd.CommandText = "SELECT CONVERT(nvarchar(50), SERVERPROPERTY('MachineName'))"
                info.ServerGuid = Convert.ToString(cmd.ExecuteScalar)
                cmd.CommandText = "SELECT CONVERT(nvarchar(50), DB_NAME())"
                info.DbGuid = Convert.ToString(cmd.ExecuteScalar)
            End Using
        Catch ex As SqlException
        End Try
        Return info
    End Function
End Class
