' Runs two loopback TCP channels, each framing a message as a 4-byte big-endian length followed by
' UTF-8 bytes. Connect listens on port 11144 and serves each accepted connection in its own read
' loop. That loop raises MessageReceived and writes back any response a handler sets. OpenChannel0
' dials port 11143, after which Send writes on that connection and StartMessageWaiting reads
' replies and raises ResponseReceived. The Client field is shared by Send, the reply loop and
' CloseChannel0, so Send needs OpenChannel0 to have run first.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Net
Imports System.Threading

Public Class AeraNetwork
    Private Server As TcpListener
    ''' <summary>
    ''' Nothing means channel 0 is closed; OpenChannel0 only dials while it is Nothing, and
    ''' CloseChannel0 resets it.
    ''' </summary>
    Private Client As TcpClient

    Public Event MessageReceived As EventHandler(Of MessageReceivedEventArgs)
    Public Event ResponseReceived As EventHandler(Of MessageReceivedEventArgs)

    Public Sub Connect()
        ' Stopping any earlier listener first means a repeated Connect does not leave an old one
        ' holding the port.
        Disconnect()
        Server = New TcpListener(IPAddress.Parse("127.0.0.1"), 11144)
        Server.Start()
        ' Only one accept is pending at a time; ItuConnected issues the next one.
        Server.BeginAcceptTcpClient(AddressOf ItuConnected, Server)
    End Sub

    Public Sub Disconnect()
        ' After Stop, the pending accept ends with an exception, which ItuConnected catches and
        ' exits on. Channel 0 is left as it is.
        If Not Server Is Nothing Then Server.Stop()
    End Sub

    Public Sub OpenChannel0()
        If Client Is Nothing Then
            Client = New TcpClient
            Client.Connect("127.0.0.1", 11143)
            ' StartMessageWaiting is an Async Sub, so this call returns at its first Await and the
            ' reply loop keeps running.
            StartMessageWaiting()
        End If
    End Sub
    Public Sub CloseChannel0()
        If Not Client Is Nothing Then
            ' Setting Client to Nothing also ends the reply loop's Do While test.
            Client.Client.Shutdown(SocketShutdown.Send)
            Client.Close()
            Client = Nothing
        End If
    End Sub


    Public Sub Send(ByVal message As String)
        ' The XML declaration is added here, so callers pass only the element text; the length
        ' prefix counts the bytes of both.
        Dim buf() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & message)
        Try
            Dim Outbuffer(4) As Byte
            ' A 300-byte body gives 2C 01 00 00 on a little-endian machine, reversed to 00 00 01
            ' 2C so the prefix goes out big-endian.
            Outbuffer = BitConverter.GetBytes(buf.Length)
            If BitConverter.IsLittleEndian Then
                Array.Reverse(Outbuffer)
            End If
            Client.GetStream.Write(Outbuffer, 0, 4)
            Client.GetStream.Write(buf, 0, buf.Length)
        Catch ex As Exception
            Try
                ' Logging errors are swallowed so the original send exception is the one rethrown.
                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbNewLine & vbNewLine & message, 0D, 0, True, Nothing)
            Catch ex2 As Exception
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' For MessageReceived a handler may set response to have it sent back on the same connection;
    ''' ResponseReceived only sets message.
    ''' </summary>
    Public Class MessageReceivedEventArgs
        Public Property message As String
        Public Property response As String
    End Class

    Private Async Sub ItuConnected(ByVal ar As IAsyncResult)
        Dim TcpClient As TcpClient
        Try
            TcpClient = Server.EndAcceptTcpClient(ar)
            ' Re-arming before reading lets more connections be accepted while this one is served.
            ' If EndAcceptTcpClient throws, no new accept is issued and the chain stops.
            Server.BeginAcceptTcpClient(AddressOf ItuConnected, Server)
        Catch ex As Exception
            Exit Sub
        End Try
        Do
            Try
                Dim InBuffer(3) As Byte
                Dim BytesToRead As Integer = 4
                Dim BytesToReadTotal As Integer = 0
                Dim BytesRead As Integer
                ' ReadAsync may return fewer bytes than asked, so reads continue into the rest of
                ' the buffer; zero means the peer closed.
                While BytesToReadTotal < BytesToRead
                    BytesRead = Await TcpClient.GetStream.ReadAsync(InBuffer, BytesToReadTotal, BytesToRead - BytesToReadTotal)
                    If BytesRead = 0 Then
                        TcpClient.Client.Shutdown(SocketShutdown.Send)
                        TcpClient.Close()
                        Exit Do
                    End If
                    BytesToReadTotal += BytesRead
                End While
                If BitConverter.IsLittleEndian Then
                    Array.Reverse(InBuffer)
                End If
                BytesToRead = BitConverter.ToInt32(InBuffer, 0)
                ' A zero-length frame raises no event, and the loop waits for the next prefix.
                If BytesToRead = 0 Then Continue Do
                Dim Payload() As Byte = Await ReadPayloadAsync(TcpClient.GetStream, BytesToRead)
                If Payload Is Nothing Then
                    TcpClient.Client.Shutdown(SocketShutdown.Send)
                    TcpClient.Close()
                    Exit Do
                End If

                Dim e As New MessageReceivedEventArgs
                e.message = Encoding.UTF8.GetString(Payload)

                ' Handlers run on this loop, so a response must be set before they return, and the
                ' next frame is not read until they finish.
                RaiseEvent MessageReceived(Me, e)
                If Not String.IsNullOrWhiteSpace(e.response) Then
                    ' Unlike Send, no XML declaration is added; the response goes out as set.
                    Dim OutBuffer() As Byte = Encoding.UTF8.GetBytes(e.response)
                    Dim OutbufferLn(4) As Byte
                    OutbufferLn = BitConverter.GetBytes(OutBuffer.Length)
                    If BitConverter.IsLittleEndian Then
                        Array.Reverse(OutbufferLn)
                    End If
                    TcpClient.GetStream.Write(OutbufferLn, 0, 4)
                    TcpClient.GetStream.Write(OutBuffer, 0, OutBuffer.Length)
                End If
            Catch ex As Exception
                ' Any exception, such as a negative length rejected by ReadPayloadAsync or a
                ' throwing handler, closes only this connection; the listener keeps accepting.
                TcpClient.Client.Shutdown(SocketShutdown.Send)
                TcpClient.Close()
                Exit Do
            End Try
        Loop
    End Sub

    Private Async Sub StartMessageWaiting()
        ' Ends when CloseChannel0 clears Client or when ReadMessageAsync returns Nothing.
        Do While Client IsNot Nothing
            Dim Message As String = Await ReadMessageAsync()
            If Message Is Nothing Then
                CloseChannel0()
                Exit Do
            Else
                If Not String.IsNullOrWhiteSpace(Message) Then
                    ' Each reply is raised on a new thread, so handlers may run concurrently with
                    ' each other and with the next read, in no guaranteed order.
                    Dim t As New Thread(Sub() RaiseEvent ResponseReceived(Me, New MessageReceivedEventArgs With {.message = Message}))
                    t.Start()
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns Nothing for a closed or failed connection and an empty string for a zero-length
    ''' frame; the caller closes channel 0 on Nothing and skips empty strings.
    ''' </summary>
    Private Async Function ReadMessageAsync() As Task(Of String)
        Try
            Dim InBuffer(3) As Byte
            Dim BytesToRead As Integer = 4
            Dim BytesToReadTotal As Integer = 0
            Dim BytesRead As Integer
            While BytesToReadTotal < BytesToRead
                BytesRead = Await Client.GetStream.ReadAsync(InBuffer, BytesToReadTotal, BytesToRead - BytesToReadTotal)
                If BytesRead = 0 Then Return Nothing
                BytesToReadTotal += BytesRead
            End While
            If BitConverter.IsLittleEndian Then
                Array.Reverse(InBuffer)
            End If
            BytesToRead = BitConverter.ToInt32(InBuffer, 0)
            If BytesToRead = 0 Then Return String.Empty
            Dim Payload() As Byte = Await ReadPayloadAsync(Client.GetStream, BytesToRead)
            If Payload Is Nothing Then Return Nothing
            Return Encoding.UTF8.GetString(Payload)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Async Function ReadPayloadAsync(ByVal stream As NetworkStream, ByVal length As Integer) As Task(Of Byte())
        If length < 0 Then Throw New ArgumentOutOfRangeException("length")
        Using ms As New MemoryStream()
            ' The buffer is capped at 81920 bytes, so a declared length of 200000 is read in at
            ' least three reads (81920, 81920, 36160), each possibly shorter.
            Dim Chunk(Math.Min(length, 81920) - 1) As Byte
            Dim Remaining As Integer = length
            While Remaining > 0
                Dim BytesRead As Integer = Await stream.ReadAsync(Chunk, 0, Math.Min(Chunk.Length, Remaining))
                If BytesRead = 0 Then Return Nothing
                ms.Write(Chunk, 0, BytesRead)
                Remaining -= BytesRead
            End While
            ' Holds exactly length bytes, since the loop only exits when Remaining reaches zero.
            Return ms.ToArray()
        End Using
    End Function

End Class
