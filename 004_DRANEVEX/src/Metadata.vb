' Keeps a string dictionary per order or order line as a single JSON text in the Metadata table,
' keyed by ObjectType and ObjectId. FetchMetadata deserializes the stored text, and StoreMetadata
' serializes a dictionary back, deleting the row when the dictionary is empty.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class Metadata
	Public Enum ObjectType
		OrderlineMetadata
		OrderMetadata
	End Enum

	Public Shared Function FetchMetadata(ByVal objectType As ObjectType, ByVal objectId As Integer) As Dictionary(Of String, String)
		' An objectId of 0 (Nothing for Integer) never reaches the database and yields an empty
		' dictionary.
		If objectId = Nothing Then Return New Dictionary(Of String, String)
		Using SqlCon As New SqlConnection(PELLANOR.Database.CurrentDatabase)
			Using oCmd As New SqlCommand("SELECT Metadata FROM Metadata WHERE ObjectType=@ObjectType AND ObjectId=@ObjectId", SqlCon)
				oCmd.Parameters.AddWithValue("ObjectType", objectType)
				oCmd.Parameters.AddWithValue("ObjectId", objectId)
				SqlCon.Open()
				Dim obj As Object = oCmd.ExecuteScalar()
				' A NULL Metadata column and text that fails to deserialize both give an empty
				' dictionary rather than an error.
				If obj Is DBNull.Value Then Return New Dictionary(Of String, String)
				Try
					Return JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(CStr(obj))
				Catch ex As Exception
					Return New Dictionary(Of String, String)
				End Try
			End Using
		End Using
	End Function

	Public Shared Sub StoreMetadata(ByVal objectType As ObjectType, ByVal objectId As Integer, ByVal value As Dictionary(Of String, String))
		' A 0 objectId or a Nothing dictionary writes nothing.
		If objectId = Nothing OrElse value Is Nothing Then Exit Sub
		Using SqlCon As New SqlConnection(PELLANOR.Database.CurrentDatabase)
			Using oCmd As SqlCommand = SqlCon.CreateCommand
				oCmd.Parameters.AddWithValue("ObjectType", objectType)
				oCmd.Parameters.AddWithValue("ObjectId", objectId)
				' An empty dictionary deletes the row; otherwise MERGE updates the matching row or
				' inserts a new one in a single statement.
				If value.Count = 0 Then
					oCmd.CommandText = "DELETE FROM Metadata WHERE ObjectType=@ObjectType AND ObjectId=@ObjectId"
				Else
					oCmd.Parameters.AddWithValue("Metadata", JsonConvert.SerializeObject(value))
					oCmd.CommandText = "MERGE Metadata AS t " & _
						"USING (VALUES (@ObjectType, @ObjectId, @Metadata)) AS v (ObjectType, ObjectId, Metadata) " & _
						"ON t.ObjectType=v.ObjectType AND t.ObjectId=v.ObjectId " & _
						"WHEN MATCHED THEN UPDATE SET t.Metadata=v.Metadata " & _
						"WHEN NOT MATCHED THEN INSERT (ObjectType, ObjectId, Metadata) VALUES (v.ObjectType, v.ObjectId, v.Metadata);"
				End If
				SqlCon.Open()
				oCmd.ExecuteNonQuery()
			End Using
		End Using
	End Sub
End Class
