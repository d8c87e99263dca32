' Provides shared helpers that add, rename, remove and read external reference strings in the
' ExternalReferences table, keyed by a ReferenceType and sometimes tied to an object ID. Each call
' opens its own connection to Database.CurrentDatabase, runs one parameterised statement and
' closes the connection again, so the calls share no state. The add, delete and alter methods turn
' an exception from the statement into a False result instead of letting it propagate.
Imports System.Data.SqlClient
Imports PELLANOR

Public Class ExternalReferences
  ''' <summary>
  ''' Inserts only when the type and reference pair is not already present. The updlock and
  ''' holdlock hints keep the existence check locked until the insert, so two concurrent callers
  ''' cannot both add the same pair. Returns False when the pair existed (0 rows affected) or the
  ''' statement failed. No ObjectId is stored.
  ''' </summary>
  Public Shared Function AddUniqueReference(ByVal ReferenceType As ReferenceType, ByVal Reference As String) As Boolean
    Dim sqlcon As New SqlConnection(Database.CurrentDatabase)
    Dim SqlCmd As SqlCommand = sqlcon.CreateCommand
    SqlCmd.Parameters.AddWithValue("Reference", Reference)
    SqlCmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
    SqlCmd.CommandText = "Insert into ExternalReferences (ReferenceType, Reference) select @ReferenceType, @Reference where not exists (select * from ExternalReferences with (updlock, holdlock) where ReferenceType=@ReferenceType and Reference=@Reference)"
    If sqlcon.State = ConnectionState.Closed Then sqlcon.Open()
    Try
      If SqlCmd.ExecuteNonQuery = 0 Then Return False
    Catch ex As Exception
      Return False
    Finally
      sqlcon.Close()
    End Try
    Return True
  End Function

  ''' <summary>
  ''' A plain insert with an ObjectId and no duplicate check. The Using block releases the
  ''' connection even when the Catch returns False.
  ''' </summary>
  Public Shared Function AddReference(ByVal ReferenceType As ReferenceType, ByVal Reference As String, ByVal ObjectId As Integer) As Boolean
    Using sqlcon As New SqlConnection(Database.CurrentDatabase)
      Dim SqlCmd As SqlCommand = sqlcon.CreateCommand
      SqlCmd.Parameters.AddWithValue("Reference", Reference)
      SqlCmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
      SqlCmd.Parameters.AddWithValue("ObjectId", ObjectId)
      SqlCmd.CommandText = "Insert into ExternalReferences (ReferenceType, Reference, ObjectId) values (@ReferenceType, @Reference, @ObjectId)"
      Try
        sqlcon.Open()
        SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
        Return False
      End Try
    End Using
    Return True
  End Function

  ''' <summary>
  ''' Removes every row with this type and reference. Returns True even when nothing matched,
  ''' because the affected count is not checked.
  ''' </summary>
  Public Shared Function DeleteReference(ByVal ReferenceType As ReferenceType, ByVal Reference As String) As Boolean
    Dim sqlcon As New SqlConnection(Database.CurrentDatabase)
    Dim SqlCmd As SqlCommand = sqlcon.CreateCommand
    SqlCmd.Parameters.AddWithValue("Reference", Reference)
    SqlCmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
    SqlCmd.CommandText = "delete from ExternalReferences where ReferenceType=@ReferenceType and Reference=@Reference"
    If sqlcon.State = ConnectionState.Closed Then sqlcon.Open()
    Try
      SqlCmd.ExecuteNonQuery()
    Catch ex As Exception
      Return False
    Finally
      sqlcon.Close()
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Renames every row with this type and old reference. Returns True even when no row matched.
  ''' </summary>
  Public Shared Function AlterReference(ByVal ReferenceType As ReferenceType, ByVal Reference As String, ByVal NewReference As String) As Boolean
    Dim sqlcon As New SqlConnection(Database.CurrentDatabase)
    Dim SqlCmd As SqlCommand = sqlcon.CreateCommand
    SqlCmd.Parameters.AddWithValue("Reference", Reference)
    SqlCmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
    SqlCmd.Parameters.AddWithValue("NewReference", NewReference)
    SqlCmd.CommandText = "update ExternalReferences set Reference=@NewReference where ReferenceType=@ReferenceType and Reference=@Reference"
    If sqlcon.State = ConnectionState.Closed Then sqlcon.Open()
    Try
      SqlCmd.ExecuteNonQuery()
    Catch ex As Exception
      Return False
    Finally
      sqlcon.Close()
    End Try
    Return True
  End Function

  ''' <summary>
  ''' ExecuteScalar uses only the first matching row. If the query or the CStr conversion throws,
  ''' the result is String.Empty.
  ''' </summary>
  Public Shared Function GetReference(ByVal ReferenceType As ReferenceType, ByVal ObjectId As Integer) As String
    Dim sqlcon As New SqlConnection(Database.CurrentDatabase)
    Dim SqlCmd As SqlCommand = sqlcon.CreateCommand
    SqlCmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
    SqlCmd.Parameters.AddWithValue("ObjectId", ObjectId)
    SqlCmd.CommandText = "Select Reference from ExternalReferences where ReferenceType=@ReferenceType and ObjectId=@ObjectId"
    If sqlcon.State = ConnectionState.Closed Then sqlcon.Open()
    Try
      Return CStr(SqlCmd.ExecuteScalar())
    Catch ex As Exception
      Return String.Empty
    Finally
      sqlcon.Close()
    End Try
  End Function

  ''' <summary>
  ''' Runs the same query as GetReference but collects every matching reference in reader order.
  ''' It returns an empty list when nothing matches.
  ''' </summary>
  Public Shared Function GetMultipleReference(ByVal ReferenceType As ReferenceType, ByVal ObjectId As Integer) As List(Of String)
    Dim sqlcon As New SqlConnection(Database.CurrentDatabase)
    Dim SqlCmd As SqlCommand = sqlcon.CreateCommand
    SqlCmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
    SqlCmd.Parameters.AddWithValue("ObjectId", ObjectId)
    SqlCmd.CommandText = "Select Reference from ExternalReferences where ReferenceType=@ReferenceType and ObjectId=@ObjectId"
    If sqlcon.State = ConnectionState.Closed Then sqlcon.Open()
    Dim reader As SqlDataReader = SqlCmd.ExecuteReader()
    Dim l As New List(Of String)
    While reader.Read
      l.Add(reader.GetString(0))
    End While
    reader.Close()
    sqlcon.Close()
    Return l
  End Function



End Class
