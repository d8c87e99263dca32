' Stores and looks up string references in the ExternalReferences table, keyed by a ReferenceType
' value and optionally tied to an integer ObjectId. Each shared method opens its own SqlConnection
' from Database.CurrentDatabase, runs one parameterized statement and closes the connection, so
' calls share no state and can come in any order. The write methods report the outcome as a
' Boolean and turn exceptions into False. The two readers return the Reference column for a given
' type and object id.
Imports PELLANOR
Public Class ExternalReferences
    ''' <summary>
    ''' The INSERT ... SELECT ... WHERE NOT EXISTS form makes the duplicate check and the insert one
    ''' statement. Zero affected rows means the pair already existed, so the method returns False.
    ''' For example, two calls with the same type and reference return True and then False. ObjectId
    ''' is not written here.
    ''' </summary>
    Public Shared Function AddUniqueReference(ByVal ReferenceType As ReferenceType, _
                              ByVal Reference As String) As Boolean
        Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
        Dim Cmd As SqlClient.SqlCommand = Con.CreateCommand

        Cmd.Parameters.AddWithValue("Reference", Reference)
        Cmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
        Cmd.CommandText = "Insert into ExternalReferences " & _
            "(ReferenceType, Reference) select @ReferenceType, @Reference " & _
            "where not exists (select * from ExternalReferences " & _
            "where ReferenceType=@ReferenceType and Reference=@Reference)"
        ' Open sits outside the Try, so a failure to connect raises an exception instead of
        ' returning False.
        If Con.State = ConnectionState.Closed Then Con.Open()
        Try
            If Cmd.ExecuteNonQuery = 0 Then
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            ' Finally closes the connection on both early Return False paths as well as on
            ' success.
            Con.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' This is a plain insert with no duplicate check. Using disposes the connection on every path.
    ''' Because Open is inside the Try, connection failures also return False.
    ''' </summary>
    Public Shared Function AddReference(ByVal ReferenceType As ReferenceType, _
                              ByVal Reference As String, ByVal ObjectId As Integer) As Boolean
        Using Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim Cmd As SqlClient.SqlCommand = Con.CreateCommand

            Cmd.Parameters.AddWithValue("Reference", Reference)
            Cmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
            Cmd.Parameters.AddWithValue("ObjectId", ObjectId)
            Cmd.CommandText = "Insert into ExternalReferences " & _
                "(ReferenceType, Reference, ObjectId) values " & _
                "(@ReferenceType, @Reference, @ObjectId)"
            Try
                Con.Open()
                Cmd.ExecuteNonQuery()
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Every row with this type and reference is removed, whatever its ObjectId. The affected row
    ''' count is ignored, so True is returned even when nothing matched.
    ''' </summary>
    Public Shared Function DeleteReference(ByVal ReferenceType As ReferenceType, _
                                      ByVal Reference As String) As Boolean
        Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
        Dim Cmd As SqlClient.SqlCommand = Con.CreateCommand

        Cmd.Parameters.AddWithValue("Reference", Reference)
        Cmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
        Cmd.CommandText = "delete from ExternalReferences " & _
            "where ReferenceType=@ReferenceType and Reference=@Reference"
        If Con.State = ConnectionState.Closed Then Con.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Return False
        Finally
            Con.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Every row with this type and old reference is renamed. As with DeleteReference, True does
    ''' not mean that any row changed.
    ''' </summary>
    Public Shared Function AlterReference(ByVal ReferenceType As ReferenceType, _
                                ByVal Reference As String, ByVal NewReference As String) As Boolean
        Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
        Dim Cmd As SqlClient.SqlCommand = Con.CreateCommand

        Cmd.Parameters.AddWithValue("Reference", Reference)
        Cmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
        Cmd.Parameters.AddWithValue("NewReference", NewReference)
        Cmd.CommandText = "update ExternalReferences set Reference=@NewReference " & _
            "where ReferenceType=@ReferenceType and Reference=@Reference"
        If Con.State = ConnectionState.Closed Then Con.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Return False
        Finally
            Con.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' ExecuteScalar yields the first column of the first row, so only one reference comes back
    ''' when several match. With no row the result is Nothing. String.Empty comes only from an
    ''' exception, including a failed conversion of the scalar to String.
    ''' </summary>
    Public Shared Function GetReference(ByVal ReferenceType As ReferenceType, ByVal ObjectId As Integer) As String
        Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
        Dim Cmd As SqlClient.SqlCommand = Con.CreateCommand

        Cmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
        Cmd.Parameters.AddWithValue("ObjectId", ObjectId)
        Cmd.CommandText = "Select Reference from ExternalReferences where " & _
                    "ReferenceType=@ReferenceType and ObjectId=@ObjectId"
        If Con.State = ConnectionState.Closed Then Con.Open()
        Try
            Return Cmd.ExecuteScalar
        Catch ex As Exception
            Return String.Empty
        Finally
            Con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Collects every matching Reference in reader order and returns an empty list when none match.
    ''' GetString(0) requires a non-null value. There is no Try here, so database errors reach the
    ''' caller.
    ''' </summary>
    Public Shared Function GetMultipleReference(ByVal ReferenceType As ReferenceType, ByVal ObjectId As Integer) As List(Of String)
        Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
        Dim Cmd As SqlClient.SqlCommand = Con.CreateCommand

        Cmd.Parameters.AddWithValue("ReferenceType", ReferenceType)
        Cmd.Parameters.AddWithValue("ObjectId", ObjectId)
        Cmd.CommandText = "Select Reference from ExternalReferences where " & _
                    "ReferenceType=@ReferenceType and ObjectId=@ObjectId"
        If Con.State = ConnectionState.Closed Then Con.Open()
        Dim Result As SqlClient.SqlDataReader = Cmd.ExecuteReader
        Dim R As New List(Of String)
        While Result.Read
            R.Add(Result.GetString(0))
        End While
        ' The reader is closed before the connection it uses.
        Result.Close()
        Con.Close()
        Return R

    End Function
End Class
