''' <summary>
''' Stores the address and port of a networked unit in the IntegratedUnits table and sends it a
''' product-activation request over TCP. The settings exist twice: instance properties that Fetch
''' loads and Save writes for editing, and shared fields that only Refresh loads and that IsDefined
''' and ActivateProduct read. Refresh therefore has to run after a Save before activation sees the
''' new values. ActivateProduct reports its outcome through the shared Message text and returns an
''' empty string whenever it does not succeed.
''' </summary>
Public Class Vensafe
	''' <summary>
	''' ServerAddress starts empty instead of Nothing, so Save writes an empty string when nothing
	''' is set and Fetch's no-row case leaves it empty; Port starts at 0.
	''' </summary>
	Public Sub New()
		Me.ServerAddress = String.Empty
	End Sub

	''' <summary>
	''' These shared fields are filled only by Refresh and are independent of the instance
	''' properties.
	''' </summary>
	Private Shared mPort As Integer
	''' <summary>
	''' Text of the last ActivateProduct outcome. Every return path overwrites it.
	''' </summary>
	Private Shared mMessage As String = String.Empty
	Private Shared mServerAddress As String = String.Empty

	Public Property ServerAddress As String
	Public Property Port As Integer

	''' <summary>
	''' Returns True only when Refresh found a server and a positive port; a stored server with a
	''' NULL port gives 0 and so False.
	''' </summary>
	Public Shared Function IsDefined() As Boolean
		Return mServerAddress <> String.Empty AndAlso mPort > 0
	End Function
	''' <summary>
	''' Appends the low 8 bits of the sum of the character codes. For example, "12" gives 49 + 50 =
	''' 99, so the function returns "12c".
	''' </summary>
	Private Shared Function AddCheckDigit(value As String) As String
		Dim checksum As Long
		For x As Integer = 0 To value.Length - 1
			checksum += Asc(value(x))
		Next
		Return value & Chr(CInt(checksum And 255))
	End Function
	Public Shared Function ActivateProduct(ProductNo As Integer, SerialNo As Integer) As String
		If mServerAddress = String.Empty OrElse mPort <= 0 Then
			mMessage = "Vensafe ikke satt opp korrekt. Sjekk innstillinger"
			Return String.Empty
		End If
		Using Client As New System.Net.Sockets.TcpClient
			Try
				Client.SendTimeout = 500
				Client.ReceiveTimeout = 1000
				' Waits at most 1000 ms for the connection attempt. Exceptions from GetStream,
				' Write and the checks below are outside this Try and reach the caller.
				If Not Client.BeginConnect(mServerAddress, mPort, Nothing, Nothing).AsyncWaitHandle.WaitOne(1000) Then
					Client.Close()
					mMessage = "Vensafe maskinen svarer ikke"
					Return String.Empty
				End If
			Catch ex As Exception
				mMessage = "Kunne ikke koble til VenSafe" & vbCrLf & "(" & ex.Message & ")"
				Return String.Empty
			End Try
			Dim c As System.Net.Sockets.NetworkStream = Client.GetStream
			If c.CanWrite Then
				' The request is a lead byte, a yyMMddHHmmss timestamp, two nulls and then the
				' checked payload. ProductNo 42 and SerialNo 7 are padded to "0000000000042" and
				' "0000007". Encoding.Default converts characters above 127 according to that
				' encoding.
				Dim b() As Byte = System.Text.Encoding.Default.GetBytes(Chr(251) & Now.ToString("yyMMddHHmmss") & vbNullChar & vbNullChar &
																		AddCheckDigit(Chr(129) & "0011" & Chr(128) & ProductNo.ToString("0000000000000") & SerialNo.ToString("0000000")))
				c.Write(b, 0, b.Length)
			Else
				mMessage = "Ingen tilgang til å skrive til Vensafe serveren..."
				c.Close()
				Client.Close()
				Return String.Empty
			End If
			If c.CanRead Then
				' Dim b(65) gives a 66-byte buffer, the size passed to Read.
				Dim b(65) As Byte
				c.ReadTimeout = 1000
				Try
					c.Read(b, 0, 66)
				Catch ex As Exception
					mMessage = "Ikke svar fra Vensafe"
					Client.Close()
					c.Close()
					Return String.Empty
				End Try
				' The byte at offset 21 picks the outcome. Only &H42 returns data; every other
				' value, listed or not, returns empty and sets its own Message.
				Select Case b(21)
					Case &H41
						mMessage = "Ukjent produktnr"
						Client.Close()
						c.Close()
						Return String.Empty
					Case &H42
						Dim returnMessage As String = System.Text.Encoding.UTF8.GetString(b)
						mMessage = "Produkt aktivert"
						Client.Close()
						c.Close()
						' Returns 13 characters starting at character index 42 of the UTF-8
						' decoded reply.
						Return returnMessage.Substring(42, 13)
					Case &H43
						mMessage = "Produktet er allerede aktivert"
						Client.Close()
						c.Close()
						Return String.Empty
					Case &H45
						mMessage = "Maskin er tom"
						Client.Close()
						c.Close()
						Return String.Empty
					Case &H47
						mMessage = "Vensafe er opptatt"
						Client.Close()
						c.Close()
						Return String.Empty
					Case &H48
						mMessage = "Vensafe er ikke operativ"
						Client.Close()
						c.Close()
						Return String.Empty
					Case Else
						mMessage = "Ugyldig svar fra Vensafe"
						Client.Close()
						c.Close()
						Return String.Empty
				End Select
			Else
				mMessage = "Ingen tilgang til å lese fra Vensafe server..."
				Client.Close()
				c.Close()
				Return String.Empty
			End If
		End Using
	End Function

	Public Shared ReadOnly Property Message As String
		Get
			Return mMessage
		End Get
	End Property

	''' <summary>
	''' Loads the first IntegratedUnits row into the shared fields. No row, or any error, resets
	''' them to empty and 0, so IsDefined then returns False.
	''' </summary>
	Public Shared Sub Refresh()
		Using Connection As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
			Try
				Connection.Open()
				Dim Command As SqlClient.SqlCommand = Connection.CreateCommand
				Command.CommandText = "select VensafeServer, VensafePort from IntegratedUnits"
				Dim Reader As SqlClient.SqlDataReader = Command.ExecuteReader
				If Reader.HasRows Then
					Reader.Read()
					mServerAddress = If(Reader.IsDBNull(0), String.Empty, Reader.GetString(0))
					mPort = If(Reader.IsDBNull(1), 0, Reader.GetInt32(1))

				Else
					mServerAddress = String.Empty
					mPort = 0
				End If
				Reader.Close()
				Connection.Close()

			Catch ex As Exception
				mServerAddress = String.Empty
				mPort = 0
			End Try
		End Using
	End Sub

	''' <summary>
	''' Loads the first row into the instance properties. With no row they keep their current
	''' values, and database errors reach the caller.
	''' </summary>
	Public Sub Fetch()
		Using Connection As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
			Dim Command As SqlClient.SqlCommand = Connection.CreateCommand
			Command.CommandText = "select VensafeServer, VensafePort from IntegratedUnits"
			Connection.Open()
			Dim Reader As SqlClient.SqlDataReader = Command.ExecuteReader
			If Reader.HasRows Then
				Reader.Read()
				Me.ServerAddress = If(Reader.IsDBNull(0), String.Empty, Reader.GetString(0))
				Me.Port = If(Reader.IsDBNull(1), 0, Reader.GetInt32(1))
			End If
			Reader.Close()
			Connection.Close()
		End Using

	End Sub

	''' <summary>
	''' Upserts the settings. The update has no WHERE, so it sets every row; the insert runs only
	''' when the update changed none, that is, when the table is empty.
	''' </summary>
	Public Sub Save()
		Using Connection As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
			Dim Command As SqlClient.SqlCommand = Connection.CreateCommand
			' Parameters are added once and reused by the insert below.
			Command.Parameters.AddWithValue("VensafeServer", Me.ServerAddress)
			Command.Parameters.AddWithValue("VensafePort", Me.Port)
			Command.CommandText = "update IntegratedUnits set VensafeServer=@VensafeServer, VensafePort=@VensafePort"
			Connection.Open()
			If Command.ExecuteNonQuery = 0 Then
				Command.CommandText = "insert into IntegratedUnits (VensafeServer, VensafePort) values (@VensafeServer, @VensafePort)"
				Command.ExecuteNonQuery()
			End If
			Connection.Close()
		End Using

	End Sub

End Class
