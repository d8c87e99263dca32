' Keeps one TCP connection to a host and exchanges length-prefixed XML messages over it. Connect
' starts an asynchronous connect, and on success the Connected callback starts a read loop and
' reports Connected or Reestablished. A failed connect or a lost read closes the socket, waits
' five seconds and connects again. Each frame is a four-byte big-endian length followed by that
' many bytes: outgoing messages are produced by XmlSerializer, and incoming frames are decoded as
' UTF-8 and raised through MessageReceived. Disconnect sets Closed first, so a read loop that ends
' afterwards does not reconnect.
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports DRANEVEX.Epas

Public Class EpasNetwork

    ''' <summary>
    ''' Replaced on each Connect; Send, Disconnect and the read loop all use whichever instance is
    ''' current.
    ''' </summary>
    Private client As TcpClient
    ''' <summary>
    ''' Starts as Unknown; it decides what Connected reports and whether a lost read triggers a
    ''' reconnect.
    ''' </summary>
    Private ConnectionState As ConnectionStateType
    Public Enum ConnectionStateType
        Unknown = 0
        Connected = 1
        Closed = 2
        Failed = 3
        Reestablished = 4
    End Enum

    ''' <summary>
    ''' Raised from the read loop's continuations, not necessarily on the thread that called
    ''' Connect.
    ''' </summary>
    Public Event MessageReceived As EventHandler(Of String)
    Public Event ConnectionChanged As EventHandler(Of ConnectionStateType)

    Private _HostName As String
    Public Property HostName() As String
        Get
            Return _HostName
        End Get
        Set(ByVal value As String)
            _HostName = value
        End Set
    End Property
    Private _Port As Integer
    Public Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property

    ''' <summary>
    ''' HostName and Port must be set first. The call returns at once, and the outcome arrives later
    ''' in Connected.
    ''' </summary>
    Public Sub Connect()
        client = New TcpClient

        client.BeginConnect(HostName, Port, AddressOf Connected, client)

    End Sub

    ''' <summary>
    ''' Closed is set before the socket closes, so the read loop, when its read then fails, exits
    ''' without calling Reestablish.
    ''' </summary>
    Public Sub Disconnect()
        SetConnectionState(ConnectionStateType.Closed)

        If client IsNot Nothing Then
            client.Client.Shutdown(SocketShutdown.Send)
            client.Close()
        End If
    End Sub

    Private Sub SetConnectionState(state As ConnectionStateType)
        ConnectionState = state
        RaiseEvent ConnectionChanged(Me, ConnectionState)
    End Sub
    ''' <summary>
    ''' Blocks the calling callback or continuation thread for five seconds. Failed stays set, so
    ''' the next successful connect reports Reestablished.
    ''' </summary>
    Private Sub Reestablish()
        SetConnectionState(ConnectionStateType.Failed)

        If client IsNot Nothing Then
            client.Close()
        End If

        Thread.Sleep(5000)

        Connect()
    End Sub
    ''' <summary>
    ''' BeginConnect callback. A failed EndConnect goes back through Reestablish, so attempts repeat
    ''' every five seconds until one succeeds.
    ''' </summary>
    Private Sub Connected(ar As System.IAsyncResult)
        Try
            client.EndConnect(ar)
        Catch ex As Exception
            Reestablish()
            Return
        End Try

        StartMessageWaiting()

        ' Unknown or Closed marks a fresh connect and Failed marks a retry; an already connected
        ' state raises nothing.
        Select Case ConnectionState
            Case ConnectionStateType.Unknown, ConnectionStateType.Closed
                SetConnectionState(ConnectionStateType.Connected)
            Case ConnectionStateType.Failed
                SetConnectionState(ConnectionStateType.Reestablished)
            Case ConnectionStateType.Connected, ConnectionStateType.Reestablished
        End Select

    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when there is no connected client or when serialization or
    ''' writing fails. Failures are logged.
    ''' </summary>
    Public Function Send(message As SaleToPOIRequest) As Boolean
        If client Is Nothing OrElse Not client.Connected Then
            Return False
        End If

        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(SaleToPOIRequest))
        Using stream As New MemoryStream
            Try
                serializer.Serialize(stream, message)
            Catch ex As Exception
                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message, 0D, 0, True, Nothing)
                Return False
            End Try

            Try
                ' GetBytes replaces this array with four bytes holding the payload length.
                ' Reversing on little-endian hosts gives big-endian order, so a 300-byte body
                ' becomes 00 00 01 2C.
                Dim length(4) As Byte
                length = BitConverter.GetBytes(CInt(stream.Length))

                If BitConverter.IsLittleEndian Then
                    Array.Reverse(length)
                End If

                ' Header and body are written in separate calls, so sends from different threads
                ' must not overlap.
                client.GetStream.Write(length, 0, 4)
                client.GetStream.Write(stream.ToArray, 0, CInt(stream.Length))

                Return True
            Catch ex As Exception
                Try
                    ' Rewinds the buffered XML so the unsent message text is logged with the
                    ' error.
                    stream.Position = 0
                    Dim xmlMessage As String
                    Using reader As New StreamReader(stream)
                        xmlMessage = reader.ReadToEnd
                    End Using
                    Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbNewLine & vbNewLine & xmlMessage, 0D, 0, True, Nothing)
                Catch innerEx As Exception
                    Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, innerEx.Message, 0D, 0, True, Nothing)
                End Try

                Return False
            End Try

        End Using
    End Function
    ''' <summary>
    ''' Uses the same framing, checks and logging as the request overload.
    ''' </summary>
    Public Function Send(message As SaleToPOIResponse) As Boolean
        If client Is Nothing OrElse Not client.Connected Then
            Return False
        End If

        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(SaleToPOIResponse))
        Using stream As New MemoryStream()
            Try
                serializer.Serialize(stream, message)
            Catch ex As Exception
                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message, 0D, 0, True, Nothing)
                Return False
            End Try

            Try
                Dim length(4) As Byte
                length = BitConverter.GetBytes(CInt(stream.Length))

                If BitConverter.IsLittleEndian Then
                    Array.Reverse(length)
                End If

                client.GetStream.Write(length, 0, 4)
                client.GetStream.Write(stream.ToArray, 0, CInt(stream.Length))

                Return True

            Catch ex As Exception
                Try
                    stream.Position = 0
                    Dim xmlMessage As String
                    Using reader As New StreamReader(stream)
                        xmlMessage = reader.ReadToEnd
                    End Using
                    Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbNewLine & vbNewLine & xmlMessage, 0D, 0, True, Nothing)
                Catch innerEx As Exception
                    Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, innerEx.Message, 0D, 0, True, Nothing)
                End Try

                Return False

            End Try
        End Using
    End Function

    ''' <summary>
    ''' The read loop stops on Nothing. An empty string, which comes from a zero-length frame, is
    ''' skipped without raising MessageReceived.
    ''' </summary>
    Private Async Sub StartMessageWaiting()
        Do
            Dim message As String = Await ReadMessageAsync()

            If message Is Nothing Then
                If ConnectionState <> ConnectionStateType.Closed Then
                    Reestablish()
                End If
                Exit Do
            End If

            If Not String.IsNullOrWhiteSpace(message) Then
                RaiseEvent MessageReceived(Me, message)
            End If
        Loop
    End Sub

    Private Async Function ReadMessageAsync() As Task(Of String)
        Try
            ' Loops until exactly four header bytes arrive, because ReadAsync may return fewer; a
            ' zero count means the peer closed the stream.
            Dim length(3) As Byte
            Dim total = length.Length, offset = 0
            While offset < total
                Dim count = Await client.GetStream.ReadAsync(length, offset, total - offset)
                If count = 0 Then
                    Return Nothing
                End If
                offset += count
            End While

            If BitConverter.IsLittleEndian Then
                Array.Reverse(length)
            End If

            total = BitConverter.ToInt32(length, 0)

            ' A negative length, which happens when the high bit is set, is treated as a lost
            ' connection.
            If total < 0 Then
                Return Nothing
            End If

            If total = 0 Then
                Return String.Empty
            End If

            Using received As New MemoryStream()
                ' The buffer is capped at 81920 bytes, so a huge declared length is not allocated
                ' in one piece. A 300-byte frame gets a 300-byte buffer.
                Dim buffer(Math.Min(total, 81920) - 1) As Byte
                Dim remaining = total
                While remaining > 0
                    Dim count = Await client.GetStream.ReadAsync(buffer, 0, Math.Min(buffer.Length, remaining))
                    If count = 0 Then
                        Return Nothing
                    End If
                    received.Write(buffer, 0, count)
                    remaining -= count
                End While

                ' GetBuffer can be longer than the data written, so only Length bytes are decoded.
                Return Encoding.UTF8.GetString(received.GetBuffer(), 0, CInt(received.Length))
            End Using

        Catch
            ' Any read error, such as a client closed by Disconnect or Reestablish, becomes
            ' Nothing, which the loop treats as end of stream.
            Return Nothing
        End Try
    End Function

End Class
