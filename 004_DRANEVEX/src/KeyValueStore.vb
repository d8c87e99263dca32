' Stores one text value per program Guid and key in the KeyValues table. GetValue reads the value
' back, and PutValue writes it or deletes the row when the value is blank.
Imports System.Data.SqlClient

Public Class KeyValueStore
	Public Shared Function GetValue(ByVal program As Guid, ByVal key As String) As String
		' An empty Guid or blank key yields an empty string without running a query; a missing row
		' yields Nothing from ExecuteScalar.
		If program = Guid.Empty OrElse String.IsNullOrWhiteSpace(key) Then Return String.Empty
		Using SqlCon As New SqlConnection(PELLANOR.Database.CurrentDatabase)
			Using oCmd As New SqlCommand("SELECT Value FROM KeyValues WHERE ProgramGuid=@ProgramGuid AND [Key]=@Key", SqlCon)
				oCmd.Parameters.Add("ProgramGuid", SqlDbType.UniqueIdentifier).Value = program
				oCmd.Parameters.Add("Key", SqlDbType.NVarChar).Value = key
				SqlCon.Open()
				Return DirectCast(oCmd.ExecuteScalar(), String)
			End Using
		End Using
	End Function

	Public Shared Sub PutValue(ByVal program As Guid, ByVal key As String, ByVal value As String)
		' An empty Guid or blank key writes nothing.
		If program = Guid.Empty OrElse String.IsNullOrWhiteSpace(key) Then Exit Sub
		Using SqlCon As New SqlConnection(PELLANOR.Database.CurrentDatabase)
			Using oCmd As SqlCommand = SqlCon.CreateCommand
				oCmd.Parameters.Add("ProgramGuid", SqlDbType.UniqueIdentifier).Value = program
				oCmd.Parameters.Add("Key", SqlDbType.NVarChar).Value = key
				' Null, empty or whitespace values remove the row, so a later GetValue finds
				' nothing; any other value goes through MERGE, which updates the matching row or
				' inserts a new one.
				If String.IsNullOrWhiteSpace(value) Then
					oCmd.CommandText = "DELETE FROM KeyValues WHERE ProgramGuid=@ProgramGuid AND [Key]=@Key"
				Else
					oCmd.Parameters.Add("Value", SqlDbType.NVarChar).Value = value
					oCmd.CommandText = "MERGE KeyValues AS t " &
						"USING (VALUES (@ProgramGuid, @Key, @Value)) AS v (ProgramGuid, [Key], [Value]) " &
						"ON t.ProgramGuid=v.ProgramGuid AND t.[Key]=v.[Key] " &
						"WHEN MATCHED THEN UPDATE SET t.[Value]=v.[Value] " &
						"WHEN NOT MATCHED THEN INSERT (ProgramGuid, [Key], [Value]) VALUES (v.ProgramGuid, v.[Key], v.[Value]);"
				End If
				SqlCon.Open()
				oCmd.ExecuteNonQuery()
			End Using
		End Using
	End Sub
End Class
