' Runs two local TCP channels that both use frames made of a 4-byte big-endian length followed by
' that many UTF-8 bytes. Connect listens on loopback port 11144, and each accepted connection is
' served by its own read loop that raises MessageReceived and writes back any response a handler
' sets. OpenChannel0 connects out to port 11143; StartMessageWaiting then raises ResponseReceived
' for each frame read, and Send writes frames on that same connection. ReadPackageAsync is shared
' by both read paths.
Imports System.Threading.Tasks
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class AeraNetwork
	Private Server As TcpListener
	Private Client As TcpClient

	Public Class MessageReceivedEventArgs
		Public Property message As String
		Public Property response As String
	End Class
	Public Event MessageReceived As EventHandler(Of MessageReceivedEventArgs)
	Public Event ResponseReceived As EventHandler(Of MessageReceivedEventArgs)

	''' <summary>
	''' Stops any earlier listener before starting a new one, so calling Connect again rebinds the
	''' port.
	''' </summary>
	Public Sub Connect()
		Disconnect()
		Server = New TcpListener(IPAddress.Parse("127.0.0.1"), 11144)
		Server.Start()
		Server.BeginAcceptTcpClient(AddressOf ItuConnected, Server)
	End Sub
	Public Sub Disconnect()
		If Not Server Is Nothing Then Server.Stop()
	End Sub

	''' <summary>
	''' If the listener has been stopped, EndAcceptTcpClient throws and the accept chain ends here.
	''' Otherwise the accept is re-armed before the read loop starts, so more clients can connect
	''' while this one is served.
	''' </summary>
	Private Async Sub ItuConnected(ByVal ar As IAsyncResult)
		Dim ituClient As TcpClient
		Try
			ituClient = Server.EndAcceptTcpClient(ar)
			Server.BeginAcceptTcpClient(AddressOf ItuConnected, Server)
		Catch
			Return
		End Try

		While True
			Try
				Dim lengthBuff(3) As Byte
				Dim length As Integer = 4
				Dim readLength As Integer = 0
				' receive package length
				While readLength < length
					' ReadAsync may return fewer bytes than requested, so the loop continues until
					' all 4 are in; a result of 0 means the peer closed.
					Dim tmp As Integer = Await ituClient.GetStream.ReadAsync(lengthBuff, readLength, length - readLength)
					If tmp = 0 Then	' Client socket did shutdown
						ituClient.Client.Shutdown(SocketShutdown.Send)
						ituClient.Close()
						Return
					End If
					readLength += tmp
				End While
				' The prefix is big-endian, so bytes 00 00 01 02 give 258.
				If BitConverter.IsLittleEndian Then Array.Reverse(lengthBuff)
				length = BitConverter.ToInt32(lengthBuff, 0)
				' A zero-length frame carries no content and is skipped.
				If length = 0 Then Continue While

				' receive package content
				Dim packageBuff As Byte() = Await ReadPackageAsync(ituClient.GetStream, length, ituClient.ReceiveBufferSize)
				If packageBuff Is Nothing Then	' Client socket did shutdown
					ituClient.Client.Shutdown(SocketShutdown.Send)
					ituClient.Close()
					Return
				End If
				Dim e = New MessageReceivedEventArgs
				e.message = Encoding.UTF8.GetString(packageBuff)
				' Handlers run synchronously and may set e.response; a non-blank response is sent
				' back framed the same way.
				RaiseEvent MessageReceived(Me, e)
				If Not String.IsNullOrWhiteSpace(e.response) Then
					Dim response As Byte() = Encoding.UTF8.GetBytes(e.response)
					Dim responseLengthBuff As Byte() = New Byte(4) {}
					responseLengthBuff = BitConverter.GetBytes(response.Length)
					If BitConverter.IsLittleEndian Then Array.Reverse(responseLengthBuff)
					ituClient.GetStream.Write(responseLengthBuff, 0, 4)
					ituClient.GetStream.Write(response, 0, response.Length)
				End If
			Catch ex As Exception
				ituClient.Client.Shutdown(SocketShutdown.Send)
				ituClient.Close()
				Exit While
			End Try
		End While
	End Sub

	''' <summary>
	''' Does nothing while Client is already set.
	''' </summary>
	Public Sub OpenChannel0()
		If Client Is Nothing Then
			Client = New TcpClient()
			Client.Connect("127.0.0.1", 11143)
			StartMessageWaiting()
		End If
	End Sub
	Private Async Sub StartMessageWaiting()
		While Not Client Is Nothing
			Dim message As String = Await ReadMessageAsync()
			If message Is Nothing Then
				CloseChannel0()
				Exit While
			Else
				If Not String.IsNullOrWhiteSpace(message) Then
					' Each message is raised on a new thread so a slow handler does not delay the
					' next read.
					Dim t As New System.Threading.Thread(Sub() RaiseEvent ResponseReceived(Me, New MessageReceivedEventArgs With {.message = message}))
					t.Start()
				End If
			End If
		End While
	End Sub
	''' <summary>
	''' Returns Nothing when the connection is closed or a read fails, and String.Empty for a
	''' zero-length frame, which the caller ignores.
	''' </summary>
	Private Async Function ReadMessageAsync() As Task(Of String)
		Try
			Dim lengthBuff(3) As Byte
			Dim length As Integer = 4
			Dim readLength As Integer = 0
			' receive package length
			While readLength < length
				Dim tmp As Integer = Await Client.GetStream.ReadAsync(lengthBuff, readLength, length - readLength)
				If tmp = 0 Then
					' Client socket did shutdown
					Return Nothing
				End If
				readLength += tmp
			End While
			If BitConverter.IsLittleEndian Then Array.Reverse(lengthBuff)
			length = BitConverter.ToInt32(lengthBuff, 0)
			If length = 0 Then Return String.Empty

			' receive package content
			Dim packageBuff As Byte() = Await ReadPackageAsync(Client.GetStream, length, Client.ReceiveBufferSize)
			If packageBuff Is Nothing Then
				' Client socket did shutdown
				Return Nothing
			End If
			Return Encoding.UTF8.GetString(packageBuff)
		Catch
			Return Nothing
		End Try
	End Function
	Private Shared Async Function ReadPackageAsync(ByVal stream As NetworkStream, ByVal length As Integer, ByVal chunkSize As Integer) As Task(Of Byte())
		If length < 0 Then Throw New ArgumentOutOfRangeException("length")
		Using content As New System.IO.MemoryStream()
			' Chunks are no larger than the receive buffer. For example, a length of 10000 with a
			' chunkSize of 8192 reads at most 8192 bytes and then 1808. Math.Max keeps the array
			' non-empty when length is 0.
			Dim chunk(Math.Max(1, Math.Min(length, chunkSize)) - 1) As Byte
			Dim remaining As Integer = length
			While remaining > 0
				Dim tmp As Integer = Await stream.ReadAsync(chunk, 0, Math.Min(chunk.Length, remaining))
				If tmp = 0 Then Return Nothing
				content.Write(chunk, 0, tmp)
				remaining -= tmp
			End While
			Return content.ToArray()
		End Using
	End Function
	Public Sub CloseChannel0()
		If Not Client Is Nothing Then
			' Clearing Client ends the StartMessageWaiting loop and lets OpenChannel0 reconnect.
			Client.Client.Shutdown(SocketShutdown.Send)
			Client.Close()
			Client = Nothing
		End If
	End Sub

	Public Sub Send(ByVal message As String)
		' The length prefix counts the prepended XML declaration bytes too.
		Dim response As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & message)
		Try
			Dim responseLengthBuff As Byte() = New Byte(4) {}
			responseLengthBuff = BitConverter.GetBytes(response.Length)
			If BitConverter.IsLittleEndian Then Array.Reverse(responseLengthBuff)
			Client.GetStream.Write(responseLengthBuff, 0, 4)
			Client.GetStream.Write(response, 0, response.Length)
		Catch ex As Exception
			' A failure while logging is swallowed so that the original exception is the one
			' rethrown.
			Try
				Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbCrLf & vbCrLf & message, 0D, 0, True, Nothing)
			Catch
			End Try
			Throw
		End Try
	End Sub
End Class
