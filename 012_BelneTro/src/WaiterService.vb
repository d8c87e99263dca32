' Runs a TCP server for handheld ordering clients. A UDP datagram announcing a client's port
' triggers a connection back that hands out a random session key and the listening port. After
' that, each client request arrives on its own TCP connection: a 19-byte header and an XML or text
' payload. The accept callback checks the header, reads the payload and dispatches on the command
' byte to handlers that read or write catalogue, setup, order and payment data. Every handler
' answers through WriteToTCP. Sessions, stored replies for resends and broadcast messages are
' dictionaries shared by all connections, and Listen must run first.
Imports DRANEVEX
Imports PELLANOR
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Text

''' <summary>
''' Owns the TCP listener and the UDP discovery socket, plus all per-session state; the public
''' nested classes are the XML shapes exchanged with clients, and each keeps a public parameterless
''' constructor because XmlSerializer needs one to deserialize.
''' </summary>
Public Class WaiterService
    Implements System.IDisposable
    ''' <summary>
    ''' Bound by Listen either to the saved port or to one the OS picks; its current port is what
    ''' SendInfo advertises and what Listen saves for the next start.
    ''' </summary>
    Private TcpListener As TcpListener
    ''' <summary>
    ''' Discovery socket on a fixed port; every received datagram is handled by UdpCallback, which
    ''' re-arms the receive.
    ''' </summary>
    Private UdpClient As UdpClient
    Private mLocked As New List(Of Integer)
    ''' <summary>
    ''' Maps a session key to the Login that a client sent with command 50, so the value's ID is the
    ''' employee ID. Presence of a key is what LoggedIn and SendFavourites test, its Count is
    ''' compared with the licensed seat count, and the stored Locale picks the language for replies
    ''' to that key.
    ''' </summary>
    Private mKeys As New Dictionary(Of Integer, Login) 'First integer is key, Second integer is employee iD
    ''' <summary>
    ''' Outer key is the session key and inner key is the command byte. WriteToTCP overwrites the
    ''' entry on every reply, so only the most recent reply per command survives for SendLastPacket
    ''' to replay.
    ''' </summary>
    Private mLastPackets As New Dictionary(Of Integer, Dictionary(Of Integer, LastPacket)) 'key=waiter,value=lastPacket
    ''' <summary>
    ''' Broadcast texts: ReceiveMessages replaces the whole list and WriteToTCP attaches them one at
    ''' a time to otherwise empty success replies.
    ''' </summary>
    Private mMessages As New List(Of Message)
    ''' <summary>
    ''' Message IDs already attached to replies for a given session key, so each ID reaches each key
    ''' at most once; entries are added and never removed here.
    ''' </summary>
    Private mSentMessages As New Dictionary(Of Integer, List(Of Integer)) 'key=waiter,  value= List of SentMessages

    ''' <summary>
    ''' Entry in the employee list sent for command 1; HasPassword only tells the client whether to
    ''' ask for a password, and the password itself is not part of this shape.
    ''' </summary>
    Public Class User
        Public ID As Integer
        Public Name As String
        Public HasPassword As Boolean
        Public Sub New()

        End Sub
        Public Sub New(id As Integer, name As String, hasPassword As Boolean)
            Me.ID = id
            Me.Name = name
            Me.HasPassword = hasPassword
        End Sub
    End Class
    ''' <summary>
    ''' Payload of command 50, deserialized and stored unchanged in mKeys on success. A Nothing
    ''' Version is treated as a client that must upgrade, and Locale is used as a culture name for
    ''' all localized replies to that key.
    ''' </summary>
    Public Class Login
        Public ID As Integer
        Public Password As String
        Public Locale As String
        Public Version As String
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Reply to a successful login. Version defaults to this service's own version, Receipt is the
    ''' inverse of the printing setup's DoNotPrintReceipt flag, and ParkOnRoom is sent with its
    ''' default inactive value because nothing here changes it.
    ''' </summary>
    Public Class LoginResult
        Public ID As Integer
        Public LoggedIn As Boolean
        Public Version As String = My.Application.Info.Version.ToString
        Public ParkOnRoom As New ParkOnRoom()
        Public Receipt As Boolean
        Public Sub New()
        End Sub
        Public Sub New(id As Integer, loggedIn As Boolean, receipt As Boolean)
            Me.ID = id
            Me.LoggedIn = loggedIn
            Me.Receipt = receipt
        End Sub
    End Class
    Public Class Favourite
        Public ArticleId As Integer

        Public Sub New()
        End Sub

        Public Sub New(articleId As Integer)
            Me.ArticleId = articleId
        End Sub


    End Class
    ''' <summary>
    ''' Shared by commands 10, 11, 20 and 30. Command 10 matches tables by Reference and ignores Id.
    ''' In command 20 an Id of -1337 means the order is built from the lines sent; any other Id
    ''' names an existing open order. Amount is compared exactly with the totals the server
    ''' computes.
    ''' </summary>
    Public Class Order
        Public Id As Integer
        Public EmployeeId As Integer
        Public Reference As String
        Public OrderLines As List(Of OrderLine)
        Public Amount As Decimal
        Public Payments As List(Of Payment)
        Public Receipt As Boolean
        Public Info As String
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' PaymentType is limited to 0 and -1 by ReceivePayment; any other value rejects the whole
    ''' payment.
    ''' </summary>
    Public Class Payment
        Public PaymentType As Integer
        Public Amount As Decimal
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' In command 10 an OrderlineId of 0 marks a line to add, and other lines are ignored. In
    ''' commands 20 and 30 the OrderlineId names an existing line and Count is the quantity to move
    ''' off it. Amount is only taken from the client for articles whose price is zero.
    ''' </summary>
    Public Class OrderLine

        Public OrderlineId As Integer
        Public ArticleId As Integer
        Public Count As Decimal
        Public Amount As Decimal
        Public Alternatives As List(Of Alternative)
        Public RuleId As Integer
        Public Info As String
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Parameter order (line id, article, count, rule, amount, alternatives, info) differs from
        ''' field order, so callers must follow this signature and not the field list.
        ''' </summary>
        Public Sub New(orderlineId As Integer, articleId As Integer, count As Decimal, ruleId As Integer, Amount As Decimal, alternatives As List(Of Alternative), info As String)
            Me.ArticleId = articleId
            Me.Count = count
            Me.Alternatives = alternatives
            Me.RuleId = ruleId
            Me.OrderlineId = orderlineId
            Me.Amount = Amount
            Me.Info = info
        End Sub
    End Class
    ''' <summary>
    ''' ArticleId is 0 for menu shortcut entries built from layout rows. MenuGroupId is the layout
    ''' page, SortOrder is line times ten plus position, and Category1 to Category3 are the IDs of
    ''' the article's three group levels.
    ''' </summary>
    Public Class Article
        Public ArticleId As Integer
        Public ArticleNo As String
        Public Name As String
        Public Price As Decimal
        Public AutoAlternatives As Boolean
        Public Category1 As Integer
        Public Category2 As Integer
        Public Category3 As Integer
        Public MenuGroupId As Integer
        Public RuleId As Integer
        Public SortOrder As Integer
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Id is the layout page number, the same value SendArticles puts in Article.MenuGroupId.
    ''' </summary>
    Public Class MenuGroup
        Public Id As Integer
        Public Name As String
        Public Sub New()
        End Sub
        Public Sub New(id As Integer, name As String)
            Me.Id = id
            Me.Name = name
        End Sub
    End Class
    Public Class Rule
        Public Id As Integer
        Public Name As String
        Public AlternativePrice As Boolean
        Public Sub New()
        End Sub
        Public Sub New(id As Integer, name As String, alternativePrice As Boolean)
            Me.Id = id
            Me.Name = name
            Me.AlternativePrice = alternativePrice
        End Sub
    End Class
    ''' <summary>
    ''' Exactly one of ArticleId and CategoryId is non-zero: article-level alternatives fill
    ''' ArticleId and main-group alternatives fill CategoryId, and ReceiveOrder rejects any other
    ''' combination. On input only Id and PriceAdjustment are checked; Name only appears in error
    ''' texts.
    ''' </summary>
    Public Class Alternative
        Public Id As Integer
        Public Name As String
        Public PriceAdjustment As Decimal
        Public ArticleId As Integer
        Public CategoryId As Integer
        Public Sub New()
        End Sub
        Public Sub New(id As Integer, name As String, priceAdjustment As Decimal, articleId As Integer, categoryId As Integer)
            Me.Id = id
            Me.Name = name
            Me.PriceAdjustment = priceAdjustment
            Me.ArticleId = articleId
            Me.CategoryId = categoryId
        End Sub
    End Class
    ''' <summary>
    ''' Level is 1, 2 or 3 for the main group, second and third group lists, so a client must read
    ''' Id together with Level.
    ''' </summary>
    Public Class Category
        Public Id As Integer
        Public Name As String
        Public Level As Integer

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, name As String, level As Integer)
            Me.Id = id
            Me.Name = name
            Me.Level = level
        End Sub
    End Class
    ''' <summary>
    ''' Payload of command 60; only Command is read, to pick which stored reply for the caller's key
    ''' is replayed.
    ''' </summary>
    Public Class Resend
        Public Command As Integer
        Public Id As Integer
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Everything needed to rebuild one reply frame: the header bytes as written plus a copy of the
    ''' payload.
    ''' </summary>
    Private Class LastPacket
        Public Application As Byte
        Public Command As Byte
        Public Result As Byte
        Public Key As Integer
        Public FrameId As Integer
        Public Data() As Byte
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Round-tripped by commands 110 and 111. Servers, Name, Server, Database and SelviFenGroupId
    ''' come from the service's settings, and the department, receipt and printer fields come from
    ''' the business setup. Printers, DbVersion, Version and Message are only filled on the way out.
    ''' </summary>
    Public Class WaiterSetup
        Public DepartmentId As Integer
        Public Receipt As Boolean
        Public Servers As Integer
        Public Name As String
        Public Server As String
        Public Database As String
        Public SelviFenGroupId As Integer
        Public Message As String
        Public CashPrinter As String
        Public Printer As String
        Public LabelPrinter As String
        Public InvoicePrinter As String
        Public PickingListPrinter As String
        Public ExtraPrinter1 As String
        Public ExtraPrinter2 As String
        Public ExtraPrinter3 As String
        Public Printers As List(Of String)
        Public DbVersion As String
        Public Version As String
        Public Sub New()
        End Sub

    End Class
    ''' <summary>
    ''' ID is what WriteToTCP records per session key to avoid repeats; Text travels in an XML
    ''' element named f, so clients must use that element name.
    ''' </summary>
    Public Class Message
        Public ID As Integer
        <XmlElement("f")>
        Public Text As String
        Public Sub New()
        End Sub

    End Class
    Public Class WaiterMessage
        Public Reference As String
        Public Message As String
        Public Sub New()
        End Sub

    End Class
    Public Class Verify
        Public Reference As String
        Public Amount As Decimal
        Public Sub New()

        End Sub
    End Class
    Public Class VerifyResult
        Public Message As String
        Public Sub New()

        End Sub
    End Class
    Public Class ParkOnRoom
        Public Active As Boolean = False
        Public Sub New()

        End Sub

    End Class
    ''' <summary>
    ''' Binds the TCP listener, arms the first asynchronous accept, saves the chosen port and only
    ''' then opens the UDP discovery socket. That order means discovery replies always carry a port
    ''' that is already listening.
    ''' </summary>
    Public Sub Listen()
        ' Reusing the last port lets clients that cached it reconnect after a restart. If that
        ' bind fails, for example because the port is taken, port 0 lets the OS choose a free one.
        If My.Settings.LastPort > 0 Then
            Try
                TcpListener = New TcpListener(New IPEndPoint(IPAddress.Any, My.Settings.LastPort))
                TcpListener.Start()
            Catch ex As Exception
                ' A failure here is not logged on the spot. BeginAcceptTcpClient below then fails
                ' on a listener that never started, and that error is logged before Listen
                ' returns.
                Try
                    TcpListener = New TcpListener(New IPEndPoint(IPAddress.Any, 0))
                    TcpListener.Start()
                Catch ex2 As Exception

                End Try
            End Try
        Else
            TcpListener = New TcpListener(New IPEndPoint(IPAddress.Any, 0))
            TcpListener.Start()
        End If

        Try
            ' The listener travels as the async state so the callback can end the accept on the
            ' same object; the callback re-arms itself, so this call is needed only once.
            TcpListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), TcpListener)
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: Listening on " & TcpListener.LocalEndpoint.ToString)
        Catch ex As System.Net.Sockets.SocketException
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: SocketException no. " & ex.SocketErrorCode & " when listening on port " & TcpListener.LocalEndpoint.ToString)
            Exit Sub
        Catch ex As ObjectDisposedException
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: ObjectDisposed error when listening on port " & TcpListener.LocalEndpoint.ToString)
            Exit Sub
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: Error listening on port " & TcpListener.LocalEndpoint.ToString)
            Exit Sub
        End Try
        ' Saved only after the accept is armed, so a port that could not listen is not remembered
        ' for the next start.
        My.Settings.LastPort = CType(TcpListener.LocalEndpoint, IPEndPoint).Port
        My.Settings.Save()
        ' The discovery port is fixed because clients broadcast to it before they know anything
        ' about this service. EnableBroadcast allows broadcast traffic on this socket.
        UdpClient = New UdpClient(New IPEndPoint(IPAddress.Any, 44742))
        UdpClient.EnableBroadcast = True
        UdpClient.BeginReceive(AddressOf UdpCallback, UdpClient)

    End Sub
    ''' <summary>
    ''' Opens an outbound connection to the client that announced itself and sends one frame:
    ''' application 1, command 100, frame 0, result 0. The payload is a bracketed text carrying the
    ''' TCP port, the new session key, the server count, the display name and the version. The key
    ''' does not enter mKeys here; it only becomes a session when the client logs in with command
    ''' 50.
    ''' </summary>
    Private Sub SendInfo(EndPoint As System.Net.EndPoint, key As Integer)
        Dim TcpClient As New TcpClient()
        TcpClient.Connect(CType(EndPoint, IPEndPoint))
        ' An empty Name setting falls back to the machine name so the client always has something
        ' to show.
        Dim info As String = String.Format("Waiter[Port={0}][Key={1}][Servers={2}][Name={3}][Version={4}]END", CType(TcpListener.LocalEndpoint, IPEndPoint).Port, key, My.Settings.Servers, If(String.IsNullOrEmpty(My.Settings.Name), My.Computer.Name, My.Settings.Name), My.Application.Info.Version)
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(info)
        Try
            ' Connect sits outside this Try, so a client that cannot be reached throws to
            ' UdpCallback's catch; only write failures are logged here.
            WriteToTCP(New System.IO.MemoryStream(bytes), TcpClient.GetStream, 1, 100, 0, key, 0)
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", Now & ": " & EndPoint.ToString & "Sending info error: " & ex.Message)
        End Try
        TcpClient.Close()
    End Sub
    ''' <summary>
    ''' Handles one discovery datagram, answers it by calling back over TCP and then re-arms the
    ''' receive in Finally. A failure of one datagram therefore never stops discovery.
    ''' </summary>
    Private Sub UdpCallback(ar As IAsyncResult)
        Try
            Dim remoteEP As System.Net.IPEndPoint = Nothing
            Dim bytes = UdpClient.EndReceive(ar, remoteEP)
            Dim port As Integer
            ' The literal prefix and suffix are removed wherever they occur before parsing. For
            ' example "Waiter[Port=5123]END" becomes "5123" and parses to port 5123, while any
            ' extra text makes TryParse fail and the datagram is only logged.
            If Integer.TryParse(System.Text.Encoding.UTF8.GetString(bytes).Replace("Waiter[Port=", "").Replace("]END", ""), port) Then
                Dim random As New System.Security.Cryptography.RNGCryptoServiceProvider
                Dim buffer(3) As Byte
                random.GetBytes(buffer)
                ' Draws 4 random bytes as an unsigned value and reduces it modulo 899999999, so
                ' keys fall between 100000000 and 999999998 and always have nine digits. For
                ' example a raw value of 900000004 gives 5, so the key is 100000005.
                Dim key As Integer = 100000000 + CInt(BitConverter.ToUInt32(buffer, 0) Mod 899999999UI)
                ' Draws again only while the key is held by a logged-in session; keys handed out
                ' but never used for a login are not tracked.
                While mKeys.ContainsKey(key)
                    random.GetBytes(buffer)
                    key = 100000000 + CInt(BitConverter.ToUInt32(buffer, 0) Mod 899999999UI)
                End While
                random.Dispose()
                ' Calls back to the sender's address on the announced port. This runs
                ' synchronously inside the callback, so the next datagram waits until SendInfo
                ' returns.
                SendInfo(New IPEndPoint(remoteEP.Address, port), key)
            Else
                EventLog.WriteEntry("ALTALIO Service", "Rubbish")
            End If
        Catch ex As Exception
            'Ingen krasj?
        Finally
            ' Re-arming stops once the socket underneath has been released by Close, which is how
            ' EndListen and Dispose end the receive loop.
            If UdpClient.Client IsNot Nothing Then UdpClient.BeginReceive(AddressOf UdpCallback, UdpClient)
        End Try
    End Sub

    ''' <summary>
    ''' Stops both sockets; pending callbacks then finish through their own catch blocks, and the
    ''' accept callback only re-arms while the listener socket is bound.
    ''' </summary>
    Public Sub EndListen()
        If TcpListener IsNot Nothing Then
            TcpListener.Stop()
        End If
        If UdpClient IsNot Nothing Then
            UdpClient.Close()
        End If
    End Sub


    ''' <summary>
    ''' Serves exactly one request per connection. It re-arms the accept, reads the 19-byte header
    ''' and then the payload, dispatches on the command byte and closes the connection. Header
    ''' layout: bytes 0-3 signature, 4 application, 5 command, 6 result, 7-10 session key, 11-14
    ''' frame id, 15-18 payload length, all integers little-endian.
    ''' </summary>
    Private Sub DoAcceptTcpClientCallback(ByVal ar As IAsyncResult)
        ' Get the listener that handles the client request.
        Dim TcpClient As TcpClient
        Try
            TcpClient = CType(ar.AsyncState, TcpListener).EndAcceptTcpClient(ar)
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "Error getting TCP Client: " & ex.Message)
            Exit Sub
        Finally
            ' Runs even when EndAcceptTcpClient failed, so the next client can connect while this
            ' one is still served; after Stop the socket is no longer bound and the loop ends.
            If TcpListener.Server.IsBound Then TcpListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), TcpListener)
        End Try


        ' Process the connection here. (Add the client to a
        ' server table, read data, etc.)
        Try
            Using netStream As NetworkStream = TcpClient.GetStream()


                'Read from client
                If netStream.CanRead Then
                    Dim bytes As Byte() = New [Byte](18) {}
                    ' Each Read gives up after 10 seconds with an exception caught below, and the
                    ' loops also check a 10-second wall-clock deadline after every read.
                    netStream.ReadTimeout = 10000

                    Dim size As Integer = 0
                    Dim oldsize As Integer = 0
                    Dim packagesize As Integer = 19
                    Dim end_time = Now
                    ' Read may return fewer bytes than asked, so it loops until the whole header
                    ' has arrived.
                    While size < packagesize
                        oldsize = netStream.Read(bytes, size, packagesize - size)
                        size += oldsize
                        If Now > end_time.AddSeconds(10) Then
                            EventLog.WriteEntry("ALTALIO Service", "Header to short: " & size)
                            netStream.Close()
                            TcpClient.Close()
                            Exit Sub
                        End If
                    End While
                    ' The wire integers are little-endian, so on a big-endian host the four
                    ' integer fields are reversed in place before BitConverter reads them; the
                    ' single bytes 4 to 6 need no change.
                    If Not BitConverter.IsLittleEndian Then
                        Array.Reverse(bytes, 0, 4)
                        Array.Reverse(bytes, 7, 4)
                        Array.Reverse(bytes, 11, 4)
                        Array.Reverse(bytes, 15, 4)
                    End If
                    ' The first four bytes, read as one integer, must equal this fixed signature.
                    ' Otherwise the connection gets no reply and the first four bytes are logged
                    ' in hex.
                    If BitConverter.ToInt32(bytes, 0) = 21709648 Then
                        Dim Key As Integer = BitConverter.ToInt32(bytes, 7)
                        Dim FrameId As Integer = BitConverter.ToInt32(bytes, 11)
                        If bytes(4) = 1 Then 'ALTALIO
                            ' Array.BinarySearch only works on a sorted array, so this list of
                            ' accepted commands must stay in ascending order; a new command needs
                            ' an entry here and a Case below.
                            If Array.BinarySearch(Of Byte)(New Byte() {1, 2, 3, 4, 5, 6, 7, 10, 11, 20, 30, 40, 50, 51, 60, 110, 111, 112, 113}, bytes(5)) >= 0 Then
                                size = 0
                                oldsize = 0
                                ' Payload length comes from bytes 15-18. A length of 0 gives an
                                ' empty array and skips the read loop, while a negative length
                                ' makes the array creation throw, which the outer catch logs.
                                packagesize = BitConverter.ToInt32(bytes, 15)
                                Dim requestBytes As Byte() = New [Byte](packagesize - 1) {}
                                end_time = Now
                                While size < packagesize
                                    oldsize = netStream.Read(requestBytes, size, packagesize - size)
                                    size += oldsize
                                    If Now > end_time.AddSeconds(10) Then
                                        EventLog.WriteEntry("ALTALIO Service", "Timeout: Bytes Received: " & size)
                                        netStream.Close()
                                        Exit Sub
                                    End If
                                End While
                                ' Decoded as UTF-8 for the handlers that parse XML or text.
                                ' Handlers that ignore the payload still had it read, so the
                                ' stream holds nothing unread when the reply is written.
                                Dim DataString As String = System.Text.Encoding.UTF8.GetString(requestBytes)

                                Select Case bytes(5)
                                    Case 70
                                    Case 1
                                        SendEmployees(netStream, Key, FrameId)
                                    Case 2
                                        SendCategories(netStream, Key, FrameId)
                                    Case 3 'MenuGroups
                                        SendMenugroups(netStream, Key, FrameId)
                                    Case 4 'Articles
                                        SendArticles(netStream, Key, FrameId)
                                    Case 5
                                        SendAlternatives(netStream, Key, FrameId)
                                    Case 6 'Favourites
                                        SendFavourites(netStream, Key, FrameId)
                                    Case 7 'Rules
                                        SendRules(netStream, Key, FrameId)
                                    Case 10 'New order
                                        ReceiveOrder(netStream, Key, DataString, FrameId)
                                    Case 11
                                        SendOrder(netStream, Key, DataString, FrameId)
                                    Case 20 'Pay
                                        ReceivePayment(netStream, Key, DataString, FrameId)
                                    Case 30
                                        SplitOrder(netStream, Key, DataString, FrameId)
                                    Case 40 'Message
                                        ReceiveWaiterMessage(netStream, Key, DataString, FrameId)
                                    Case 50
                                        SendLoginResult(netStream, Key, DataString, FrameId)
                                    Case 51
                                        Logout(netStream, Key, FrameId)
                                    Case 60
                                        SendLastPacket(netStream, Key, DataString, FrameId)
                                    Case 110
                                        SendSetup(netStream, Key, FrameId)
                                    Case 111
                                        ReceiveSetup(netStream, Key, DataString, FrameId)
                                    Case 112
                                        SendMessages(netStream, Key, FrameId)
                                    Case 113
                                        ReceiveMessages(netStream, Key, DataString, FrameId)
                                    Case Else
                                End Select
                            Else
                                EventLog.WriteEntry("ALTALIO Service", "Unknown command: " & bytes(5))
                                ' Echoes the received application and command bytes with result 3
                                ' so the client can tell which request was refused.
                                WriteErrorToTcp("Unknown command: " & bytes(5), netStream, bytes(4), bytes(5), 3, Key, FrameId)
                                netStream.Close()
                                TcpClient.Close()
                                Exit Sub
                            End If
                        Else 'Not ALTALIO
                            EventLog.WriteEntry("ALTALIO Service", "Unknown application: " & bytes(4))
                            WriteErrorToTcp("Unknown application", netStream, bytes(4), bytes(5), 3, Key, FrameId)
                            netStream.Close()
                            TcpClient.Close()
                            Exit Sub
                        End If
                    Else
                        EventLog.WriteEntry("ALTALIO Service", "This is not a ALTALIO request - " & System.BitConverter.ToString(bytes, 0, 4))
                    End If
                Else
                    EventLog.WriteEntry("ALTALIO Service", "Networkstream cannot read")
                End If
                ' The stream is closed after the handler returns, so a client must open a new
                ' connection for each request.
                netStream.Close()


            End Using
        Catch ex As Exception
            ' Any exception from reading or dispatching ends up here and is only logged; the
            ' client gets no frame unless the handler had already written one.
            EventLog.WriteEntry("ALTALIO Service", "Error: " & ex.Message)
        Finally
            TcpClient.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Gate used by the order and payment handlers. The key is not in mKeys at this point, so
    ''' GetLocalizedString falls back to the default culture, and the error goes out with result 2.
    ''' </summary>
    Private Function LoggedIn(netStream As NetworkStream, key As Integer, FrameId As Integer, Command As Integer) As Boolean
        If mKeys.ContainsKey(key) = False Then
            WriteErrorToTcp(GetLocalizedString("User_not_logged_in", key), netStream, 1, Command, 2, key, FrameId)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Two gates before any database work: a connection string must have been set, which
    ''' ReceiveSetup does, and the database's major version must be at least 2. Either failure is
    ''' sent with result 2 under the caller's command number.
    ''' </summary>
    Private Function ConnectionStringOK(netStream As NetworkStream, key As Integer, FrameId As Integer, Command As Integer) As Boolean
        If String.IsNullOrEmpty(Database.CurrentDatabase) Then
            WriteErrorToTcp("Database er ikke konfigureret. Gå i programinstillinger - Rutiner og kjør Konfigurer ALTALIO Service.", netStream, 1, Command, 2, key, FrameId)
            Return False
        End If
        If Database.GetDbVersion.Major < 2 Then
            WriteErrorToTcp("Databasen er versjon 1. BelneTro støtter kun Galderel versjon 2.", netStream, 1, Command, 2, key, FrameId)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds the article list for command 4. It first reads the menu layout into shortcut entries
    ''' and an article-number lookup, then walks all articles, filters them and tags each with its
    ''' layout position.
    ''' </summary>
    Private Sub SendArticles(netStream As NetworkStream, key As Integer, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 4) = False Then
                Exit Sub
            End If
            'Find Menugroup
            Dim cn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlCommand = cn.CreateCommand()
            ' Layout rows of group 21 are preferred; group 0 is used only when group 21 has no
            ' rows at all with a page and a position.
            cmd.CommandText = "Select Page, Line, Position, Command, Text from Favourites where isnull(GroupID,0)=21 and page>0 and position>0"
            cn.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            If dr.HasRows = False Then
                dr.Close()
                cmd.CommandText = "Select Page, Line, Position, Command, Text from Favourites where isnull(GroupID,0)=0 and page>0 and position>0"
                dr = cmd.ExecuteReader()
            End If
            Dim d As New Dictionary(Of String, KeyValuePair(Of Integer, Integer))
            Dim articles As New List(Of Article)
            If dr.HasRows Then
                While dr.Read
                    ' Rows whose command starts with "%y", in any case, become shortcut entries
                    ' with ArticleId 0. The command text goes in ArticleNo and the row text
                    ' becomes the name; they are added even though no article stands behind them.
                    If dr.GetString(3).ToLower.StartsWith("%y") Then
                        Dim article As New Article
                        article.ArticleNo = dr.GetString(3)
                        article.Name = dr.GetString(4)
                        article.MenuGroupId = dr.GetInt32(0)
                        article.SortOrder = dr.GetInt32(1) * 10 + dr.GetInt32(2)
                        articles.Add(article)
                    Else
                        ' Commands containing ";;" or "%" are skipped; every other command is
                        ' taken as an article number, and a later row with the same number
                        ' overwrites the earlier page and sort order.
                        If dr.GetString(3).Contains(";;") OrElse dr.GetString(3).Contains("%") Then
                        Else
                            d(dr.GetString(3)) = New KeyValuePair(Of Integer, Integer)(dr.GetInt32(0), dr.GetInt32(1) * 10 + dr.GetInt32(2))
                        End If
                    End If
                End While
            End If
            dr.Close()
            cn.Close()

            Dim ar_list As New SmartList(Of DRANEVEX.Article)(True)

            For Each ar As DRANEVEX.Article In ar_list
                ' Filters in order: size/colour articles are always skipped, expired ones are
                ' always skipped, and any other non-active article is kept only when it appears on
                ' the menu layout.
                If ar.UseSizeColor = True Then
                    Continue For
                End If
                If ar.Status = ArticleStatusEnum.Expired Then
                    Continue For
                End If
                If ar.Status <> ArticleStatusEnum.Active AndAlso Not d.ContainsKey(ar.ArticleNo) Then
                    Continue For
                End If
                Dim article As New Article
                article.ArticleId = ar.ID
                article.ArticleNo = ar.ArticleNo
                article.AutoAlternatives = ar.AutoAlternatives
                article.Category1 = ar.MainGroup.ID
                article.Category2 = ar.ArticleGroup2.ID
                article.Category3 = ar.ArticleGroup3.ID
                ' Articles missing from the layout keep MenuGroupId 0 and SortOrder 0.
                If d.ContainsKey(article.ArticleNo) Then
                    article.MenuGroupId = d(article.ArticleNo).Key
                    article.SortOrder = d(article.ArticleNo).Value
                End If

                ' The rule comes from the article's second-level group, not from the article
                ' itself.
                article.RuleId = ar.ArticleGroup2.OrderLineRuleID
                article.Name = ar.Name
                article.Price = ar.SalesPrice
                articles.Add(article)
            Next

            ' An empty namespace list keeps the xsi and xsd declarations off the root;
            ' XmlSerializer names the root of a List(Of Article) ArrayOfArticle, which the client
            ' has to expect.
            Dim namesp_asCategory As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim Category_serializer As New XmlSerializer(articles.GetType())
            Dim Category_stream As New System.IO.MemoryStream
            Category_serializer.Serialize(Category_stream, articles, namesp_asCategory)
            ' Write failures are dropped because the connection is already unusable. Database and
            ' serialization errors go to the outer catch, which still tries to send result 3.
            Try
                WriteToTCP(Category_stream, netStream, 1, 4, 0, key, FrameId)
            Catch ex As Exception
            End Try

        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 4, 3, key, FrameId)
        End Try

    End Sub
    ''' <summary>
    ''' Sends the layout pages for command 3. Rows with position 0 are page titles, and the page
    ''' number becomes the Id that articles refer to through MenuGroupId.
    ''' </summary>
    Private Sub SendMenugroups(netStream As NetworkStream, key As Integer, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 3) = False Then
                Exit Sub
            End If
            'Find Menugroup
            Dim cn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlCommand = cn.CreateCommand()
            ' This query makes its own group 21 / group 0 choice from title rows alone.
            ' SendArticles decides from item rows, so the two commands can settle on different
            ' groups when group 21 has only one kind of row.
            cmd.CommandText = "Select Page, text from Favourites where isnull(GroupID,0)=21 and page>0 and position=0"
            cn.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            If dr.HasRows = False Then
                dr.Close()
                cmd.CommandText = "Select Page, text from Favourites where isnull(GroupID,0)=0 and page>0 and position=0"
                dr = cmd.ExecuteReader()
            End If
            Dim menuGroups As New List(Of MenuGroup)
            If dr.HasRows Then
                While dr.Read
                    menuGroups.Add(New MenuGroup(dr.GetInt32(0), dr.GetString(1)))
                End While
            End If
            dr.Close()
            cn.Close()
            Dim namesp_asCategory As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim Category_serializer As New XmlSerializer(menuGroups.GetType())
            Dim Category_stream As New System.IO.MemoryStream
            Category_serializer.Serialize(Category_stream, menuGroups, namesp_asCategory)


            Try
                WriteToTCP(Category_stream, netStream, 1, 3, 0, key, FrameId)
            Catch ex As Exception
            End Try


        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 3, 3, key, FrameId)
        End Try

    End Sub
    ''' <summary>
    ''' Merges two sources into one list for command 5: main-group alternatives carry the group in
    ''' CategoryId with ArticleId 0, and article alternatives carry the article in ArticleId with
    ''' CategoryId 0. Rows without text are skipped and a missing price change becomes 0.
    ''' </summary>
    Private Sub SendAlternatives(netStream As NetworkStream, key As Integer, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 5) = False Then
                Exit Sub
            End If
            Dim cn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlCommand = cn.CreateCommand()
            cmd.CommandText = "Select articlegroupalternativeid,alternative,isnull(pricechange,0),articlegroupid from articlegroupalternatives where articlegroupid>0"
            cn.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            Dim alternatives As New List(Of Alternative)
            If dr.HasRows Then
                While dr.Read
                    If dr.IsDBNull(1) Then
                        Continue While
                    End If
                    Dim alternative As Alternative = New Alternative(dr.GetInt32(0), dr.GetString(1), dr.GetDecimal(2), 0, dr.GetInt32(3))
                    alternatives.Add(alternative)
                End While
            End If
            dr.Close()
            cmd.CommandText = "Select articlealternativeid,alternative,isnull(pricechange,0),articleid from articlealternatives where articleid>0"
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                While dr.Read
                    If dr.IsDBNull(1) Then
                        Continue While
                    End If
                    Dim alternative As Alternative = New Alternative(dr.GetInt32(0), dr.GetString(1), dr.GetDecimal(2), dr.GetInt32(3), 0)
                    alternatives.Add(alternative)
                End While
            End If
            dr.Close()
            cn.Close()

            Dim namesp_asAlternative As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim alternative_serializer As New XmlSerializer(alternatives.GetType())
            Dim alternative_stream As New System.IO.MemoryStream
            alternative_serializer.Serialize(alternative_stream, alternatives, namesp_asAlternative)

            Try
                WriteToTCP(alternative_stream, netStream, 1, 5, 0, key, FrameId)
            Catch ex As Exception
            End Try

        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 5, 3, key, FrameId) ' 5 = Alternatives
        End Try
    End Sub
    ''' <summary>
    ''' Sends every order-line rule with its ID, name and alternative-price flag for command 7.
    ''' </summary>
    Private Sub SendRules(netStream As NetworkStream, key As Integer, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 7) = False Then
                Exit Sub
            End If
            Dim ruleList As New SmartList(Of OrderLineRule)(True)
            Dim rules As New List(Of Rule)
            For Each rule As OrderLineRule In ruleList
                rules.Add(New Rule(rule.ID, rule.Name, rule.UseAlternativePrice))
            Next
            Dim namesp_asRule As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim rule_serializer As New XmlSerializer(rules.GetType())
            Dim rule_stream As New System.IO.MemoryStream
            rule_serializer.Serialize(rule_stream, rules, namesp_asRule)

            Try
                WriteToTCP(rule_stream, netStream, 1, 7, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 7, 3, key, FrameId) 'Rule
        End Try
    End Sub
    ''' <summary>
    ''' Answers command 110 without the database or login gates, so a fresh installation can be
    ''' configured. The business setup is read only when a server is configured, and a failure there
    ''' is reported in Message while the frame still goes out with result 0.
    ''' </summary>
    Private Sub SendSetup(netStream As NetworkStream, key As Integer, frameID As Integer)
        Try

            'Send to client
            Dim ws As New WaiterSetup
            ws.Version = My.Application.Info.Version.ToString
            ws.Servers = My.Settings.Servers
            ws.Name = My.Settings.Name
            ws.Server = My.Settings.Server
            ws.Database = My.Settings.Database
            ws.SelviFenGroupId = My.Settings.SelvifenGroupId
            If Not String.IsNullOrEmpty(My.Settings.Server) Then
                Try
                    Dim setup As New Setup
                    ws.DepartmentId = setup.Department.ID
                    ws.Receipt = Not New SetupPrinting().DoNotPrintReceipt
                    ws.CashPrinter = setup.CashPrinter
                    ws.Printer = setup.Printer
                    ws.LabelPrinter = setup.LabelPrinter
                    ws.InvoicePrinter = setup.InvoicePrinter
                    ws.PickingListPrinter = setup.PickingListPrinter
                    ws.ExtraPrinter1 = setup.ExtraPrinter1
                    ws.ExtraPrinter2 = setup.ExtraPrinter2
                    ws.ExtraPrinter3 = setup.ExtraPrinter3
                    ws.DbVersion = Database.GetDbVersion.ToString
                Catch ex As Exception
                    ws.Message = "Kunne ikke hente setup: " & ex.Message
                End Try
            End If

            ws.Printers = New List(Of String)
            ' Lists printers installed on the machine running this service, which is where
            ' receipts and picking lists are printed.
            For Each s As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                ws.Printers.Add(s)
            Next

            Dim namesp_asSetup As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim setup_serializer As New XmlSerializer(ws.GetType())
            Dim setup_stream As New System.IO.MemoryStream
            setup_serializer.Serialize(setup_stream, ws, namesp_asSetup)

            Try
                WriteToTCP(setup_stream, netStream, 1, 110, 0, key, frameID)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 110, 3, key, frameID)
        End Try
    End Sub
    ''' <summary>
    ''' Applies command 111 in a fixed order. It checks that server and database are present, saves
    ''' the settings, rebuilds the connection string, validates the new database and then writes
    ''' department, receipt and printer values into that database. The settings stay saved even when
    ''' validation or the later setup save fails.
    ''' </summary>
    Private Sub ReceiveSetup(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try
            'Receive from client
            Dim namesp_asSetup As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim setup_serializer As New XmlSerializer(GetType(WaiterSetup))
            Dim setup = CType(setup_serializer.Deserialize(New StringReader(DataString)), WaiterSetup)
            If String.IsNullOrEmpty(setup.Server) OrElse String.IsNullOrEmpty(setup.Database) Then
                WriteErrorToTcp("Du må angi server og database!", netStream, 1, 111, 1, key, FrameId)
                Exit Sub
            End If

            My.Settings.Servers = setup.Servers
            My.Settings.Name = setup.Name
            My.Settings.Server = setup.Server
            My.Settings.Database = setup.Database
            My.Settings.SelvifenGroupId = setup.SelviFenGroupId
            My.Settings.Save()
            ' The 5-second connection timeout makes the check just below fail fast when the new
            ' server cannot be reached.
            Database.CurrentDatabase = "Server=" & My.Settings.Server & ";Database=" & My.Settings.Database & ";User=" & My.Settings.DbUser & ";Password=" & My.Settings.DbPassword & ";Connection Timeout=5"
            EventLog.WriteEntry("ALTALIO Service", "Config changed: Server:" & My.Settings.Server & " Database:" & My.Settings.Database & " SelvifenGroupId: " & My.Settings.SelvifenGroupId)
            If ConnectionStringOK(netStream, key, FrameId, 111) = False Then
                Exit Sub
            End If
            Try
                Dim setupBO = New Setup()
                ' Printing setup is saved on its own before the main setup, so a failure in
                ' setupBO.Save still leaves the receipt flag changed; both failures answer with
                ' result 1.
                setupBO.Department.ID = setup.DepartmentId
                Dim setupPrinting As New SetupPrinting
                setupPrinting.DoNotPrintReceipt = Not setup.Receipt
                setupPrinting.Save()
                setupBO.CashPrinter = setup.CashPrinter
                setupBO.Printer = setup.Printer
                setupBO.LabelPrinter = setup.LabelPrinter
                setupBO.InvoicePrinter = setup.InvoicePrinter
                setupBO.PickingListPrinter = setup.PickingListPrinter
                setupBO.ExtraPrinter1 = setup.ExtraPrinter1
                setupBO.ExtraPrinter2 = setup.ExtraPrinter2
                setupBO.ExtraPrinter3 = setup.ExtraPrinter3
                setupBO.Save()
            Catch ex As Exception
                WriteErrorToTcp(ex.Message, netStream, 1, 111, 1, key, FrameId)
                Exit Sub
            End Try

            Try
                ' Success is sent before the relay server and web shop start, so the client is not
                ' held up by them. A web shop failure is only logged, while an exception from
                ' RelayServer.Start reaches the outer catch and sends a further frame with result
                ' 3.
                WriteToTCP(New System.IO.MemoryStream, netStream, 1, 111, 0, key, FrameId)
            Catch ex As Exception
            End Try
            RelayServer.Start()
            Try
                WebShop.Activate()
            Catch ex As Exception
                EventLog.WriteEntry("ALTALIO Service", "Could not start webshop (" & ex.Message & ")")
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 111, 3, key, FrameId)
        End Try

    End Sub
    ''' <summary>
    ''' Sends the whole broadcast list for command 112. The serialized XML is never empty, so
    ''' WriteToTCP does not attach a broadcast text to this reply.
    ''' </summary>
    Private Sub SendMessages(netStream As NetworkStream, key As Integer, frameID As Integer)
        Try


            Dim namesp_asSetup As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim setup_serializer As New XmlSerializer(mMessages.GetType())
            Dim setup_stream As New System.IO.MemoryStream
            setup_serializer.Serialize(setup_stream, mMessages, namesp_asSetup)

            Try
                WriteToTCP(setup_stream, netStream, 1, 112, 0, key, frameID)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 112, 3, key, frameID)
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the broadcast list for command 113; if the payload does not parse, the old list
    ''' stays and the client gets result 2.
    ''' </summary>
    Private Sub ReceiveMessages(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try

            'Receive from client
            Try
                Dim namesp_asMessages As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
                Dim mszr_Messages As New XmlSerializer(mMessages.GetType())
                mMessages = CType(mszr_Messages.Deserialize(New StringReader(DataString)), List(Of Message))
            Catch ex As Exception
                WriteErrorToTcp(ex.Message, netStream, 1, 113, 2, key, FrameId)
                Exit Sub
            End Try

            Try
                ' With a new non-empty list, this empty success reply can already carry the first
                ' message this key has not yet received, sent as result 4.
                WriteToTCP(New System.IO.MemoryStream, netStream, 1, 113, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 113, 3, key, FrameId)
        End Try

    End Sub
    ''' <summary>
    ''' Answers command 11 by loading the open order whose reference matches and rebuilding the
    ''' client shape. Chosen alternatives are recovered from the order-line text, and the text left
    ''' over becomes Info.
    ''' </summary>
    Private Sub SendOrder(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 11) = False Then
                Exit Sub
            End If
            If LoggedIn(netStream, key, FrameId, 11) = False Then
                Exit Sub
            End If
            Dim namesp_asOrder As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim order_serializer As New XmlSerializer(GetType(Order))
            Dim altalioOrder = CType(order_serializer.Deserialize(New StringReader(DataString)), Order)

            Dim order As New DRANEVEX.Order()

            ' Single quotes in the reference are doubled so it stays one SQL string literal; a
            ' Nothing reference is searched as an empty string.
            If order.Fetch("Ordertype=0 and Reference='" & If(altalioOrder.Reference, "").Replace("'", "''") & "'") = True Then
                If order.OrderType = OrderType.None Then
                    Dim setup As New Setup

                    Dim returnOrder As New Order
                    returnOrder.Id = order.ID
                    returnOrder.Amount = order.Amount
                    returnOrder.EmployeeId = order.Employee.ID
                    returnOrder.Reference = order.Reference
                    returnOrder.Info = order.Info
                    returnOrder.OrderLines = New List(Of OrderLine)
                    For Each orderline As DRANEVEX.OrderLine In order.OrderLines
                        Dim alternatives As List(Of Alternative) = Nothing
                        Dim userInfo As String
                        ' This must read the same field that ReceiveOrder writes alternatives
                        ' into, as chosen by the same setup flag.
                        If setup.AlternativesInPlInfo Then
                            userInfo = orderline.PLInfo
                        Else
                            userInfo = orderline.Info
                        End If
                        If String.IsNullOrEmpty(userInfo) = False Then
                            alternatives = New List(Of Alternative)
                            ' Each text line is compared with the article's alternatives and then
                            ' with its main group's alternatives, taking at most the first match
                            ' from each list. For example the line "Bacon (15 kr)" matches an
                            ' article alternative named Bacon with a price change of 15.
                            Dim alternativeString() As String = Split(userInfo, vbCrLf)
                            For Each alternativeLine As String In alternativeString
                                For Each aa As DRANEVEX.ArticleAlternative In orderline.Article.Alternatives
                                    If aa.PriceChange <> 0 Then
                                        ' The expected text is built exactly as ReceiveOrder
                                        ' builds it, with the price change turned into text using
                                        ' the current culture, so the two must stay identical for
                                        ' alternatives to be recognised.
                                        If alternativeLine = aa.Alternative & " (" & aa.PriceChange & " kr)" Then
                                            ' Only the Id and the owning ArticleId or CategoryId
                                            ' are filled; Name and PriceAdjustment keep default
                                            ' values in the reply.
                                            alternatives.Add(New Alternative(aa.ID, Nothing, Nothing, orderline.Article.ID, Nothing))
                                            Exit For
                                        End If
                                    ElseIf alternativeLine = aa.Alternative Then
                                        alternatives.Add(New Alternative(aa.ID, Nothing, Nothing, orderline.Article.ID, Nothing))
                                        Exit For
                                    End If
                                Next
                                For Each gaa As DRANEVEX.ArticleGroupAlternative In orderline.Article.MainGroup.Alternatives
                                    If gaa.PriceChange <> 0 Then
                                        If alternativeLine = gaa.Alternative & " (" & gaa.PriceChange & " kr)" Then
                                            alternatives.Add(New Alternative(gaa.ID, Nothing, Nothing, Nothing, orderline.Article.MainGroup.ID))
                                            Exit For
                                        End If
                                    ElseIf alternativeLine = gaa.Alternative Then
                                        alternatives.Add(New Alternative(gaa.ID, Nothing, Nothing, Nothing, orderline.Article.MainGroup.ID))
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                        ' Free text is taken from Info by removing each alternative line together
                        ' with its trailing CRLF. For example "Bacon (15 kr)\r\nNo onions" leaves
                        ' "No onions"; an alternative on the last line without a CRLF is not
                        ' removed.
                        Dim s As String = orderline.Info
                        If Not String.IsNullOrEmpty(s) Then
                            For Each aa As DRANEVEX.ArticleAlternative In orderline.Article.Alternatives
                                If aa.PriceChange <> 0 Then
                                    s = s.Replace(aa.Alternative & " (" & aa.PriceChange & " kr)" & vbCrLf, String.Empty)
                                Else
                                    s = s.Replace(aa.Alternative & vbCrLf, String.Empty)
                                End If
                            Next
                            For Each gaa As DRANEVEX.ArticleGroupAlternative In orderline.Article.MainGroup.Alternatives
                                If gaa.PriceChange <> 0 Then
                                    s = s.Replace(gaa.Alternative & " (" & gaa.PriceChange & " kr)" & vbCrLf, String.Empty)
                                Else
                                    s = s.Replace(gaa.Alternative & vbCrLf, String.Empty)
                                End If
                            Next
                        End If

                        returnOrder.OrderLines.Add(New OrderLine(orderline.ID, orderline.Article.ID, orderline.Count, orderline.OrderLineRule.ID, orderline.Amount, alternatives, s))
                    Next
                    Dim Order_Verified_serializer As New XmlSerializer(returnOrder.GetType())
                    Dim Order_Verified_stream As New System.IO.MemoryStream
                    Order_Verified_serializer.Serialize(Order_Verified_stream, returnOrder, namesp_asOrder)
                    Try
                        WriteToTCP(Order_Verified_stream, netStream, 1, 11, 0, key, FrameId)
                    Catch ex As Exception
                    End Try

                Else
                    ' An order that matched the query but is no longer of type None is refused as
                    ' settled, with result 1.
                    WriteErrorToTcp(GetLocalizedString("Order_is_settled", key), netStream, 1, 11, 1, key, FrameId)
                End If
            Else
                WriteErrorToTcp(GetLocalizedString("Order_not_found", key), netStream, 1, 11, 1, key, FrameId)
            End If

        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 11, 3, key, FrameId)
        End Try

    End Sub
    ''' <summary>
    ''' Handles command 10: adds the client's new lines to the open table with the same reference
    ''' for the cash customer, or starts a new order. Every check runs before Save, so any refusal
    ''' leaves the database untouched.
    ''' </summary>
    Private Sub ReceiveOrder(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 10) = False Then
                Exit Sub
            End If
            If LoggedIn(netStream, key, FrameId, 10) = False Then
                Exit Sub
            End If
            'Receive from client
            Dim namesp_asOrder As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim order_serializer As New XmlSerializer(GetType(Order))
            Dim pckorder = CType(order_serializer.Deserialize(New StringReader(DataString)), Order)
            Dim setup As New Setup()
            Dim order As New DRANEVEX.Order()
            ' Scoping the order to the cash customer makes the reference lookup below find only
            ' tables of that customer.
            order.Customer.CustomerNo = setup.CashCustomer
            Dim newOrder As Boolean = True
            ' Fetch returns False when no open table has this reference; the new order's fields
            ' are filled in that case. newOrder is set False there, so newOrder True means lines
            ' are being added to an existing table.
            If order.Fetch("OrderType=0 and CustomerID=" & order.Customer.ID & " and Reference='" & If(pckorder.Reference, "").Replace("'", "''") & "'") = False Then
                order.Employee.ID = pckorder.EmployeeId
                order.Reference = pckorder.Reference

                ' Department falls back from the customer to the employee to the general setup; if
                ' none is set, the order's own value is left as it is.
                If order.Customer.Department.ID > 0 Then
                    order.Department.ID = order.Customer.Department.ID
                ElseIf order.Employee.Department.ID > 0 Then
                    order.Department.ID = order.Employee.Department.ID
                ElseIf setup.Department.ID > 0 Then
                    order.Department.ID = setup.Department.ID
                End If
                newOrder = False
            End If
            ' Client info is appended after a CRLF when needed, for example "Window" plus
            ' "Birthday" becomes "Window\r\nBirthday".
            If Not String.IsNullOrEmpty(pckorder.Info) Then
                If String.IsNullOrEmpty(order.Info) Then
                    order.Info = pckorder.Info
                ElseIf order.Info.EndsWith(vbCrLf) Then
                    order.Info &= pckorder.Info
                Else
                    order.Info &= vbCrLf & pckorder.Info
                End If
            End If
            For Each ol As OrderLine In pckorder.OrderLines
                ' Lines with a non-zero id already belong to the table and are skipped, so count
                ' or text changes on them sent here are not applied.
                If ol.OrderlineId = 0 Then 'New - we add
                    Dim orderline As DRANEVEX.OrderLine = order.OrderLines.AddNew
                    Try
                        ' The article is looked up by ID to get its number; setting the number is
                        ' what gives the line its article and price.
                        orderline.ArticleNo = New DRANEVEX.Article(ol.ArticleId).ArticleNo
                    Catch ex As Exception
                        WriteErrorToTcp(ex.Message, netStream, 1, 10, 1, key, FrameId)
                        Exit Sub
                    End Try
                    orderline.Employee.ID = pckorder.EmployeeId
                    orderline.Count = ol.Count
                    ' The client's amount is used only for zero-priced articles; otherwise the
                    ' article's own price stands.
                    If orderline.Price = 0 Then
                        orderline.Amount = ol.Amount
                    End If
                    orderline.OrderLineRule.ID = ol.RuleId
                    If Not String.IsNullOrEmpty(ol.Info) Then
                        orderline.Info = ol.Info
                    End If
                    If ol.Alternatives IsNot Nothing AndAlso ol.Alternatives.Count > 0 Then
                        Dim userInfo As String = Nothing
                        For Each Alternative As Alternative In ol.Alternatives
                            Dim s As String = Nothing
                            ' ArticleId 0 with a positive CategoryId means a main-group
                            ' alternative. ArticleId 0 without a category, and any alternative
                            ' with both IDs set, are refused with result 1.
                            If Alternative.ArticleId = 0 Then
                                If Alternative.CategoryId > 0 Then
                                    For Each aa As DRANEVEX.ArticleGroupAlternative In orderline.Article.MainGroup.Alternatives
                                        If aa.ID = Alternative.Id Then
                                            ' The client's price adjustment must equal the stored
                                            ' price change exactly, so a stale price on the
                                            ' handheld is refused rather than charged.
                                            If aa.PriceChange <> Alternative.PriceAdjustment Then
                                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", Alternative.PriceAdjustment), netStream, 1, 10, 1, key, FrameId)
                                                Exit Sub
                                            End If
                                            If aa.PriceChange <> 0 Then
                                                s = aa.Alternative & " (" & aa.PriceChange & " kr)"
                                                ' A priced alternative raises the unit price and is
                                                ' written with its price. For example a price of 100
                                                ' and Bacon at 15 give a price of 115 and the text
                                                ' "Bacon (15 kr)".
                                                orderline.SetPrice(orderline.Price + aa.PriceChange)
                                            Else
                                                s = aa.Alternative
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Else
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", Alternative.Name), netStream, 1, 10, 1, key, FrameId)
                                    Exit Sub
                                End If
                            ElseIf Alternative.CategoryId = 0 Then
                                For Each aa As DRANEVEX.ArticleAlternative In orderline.Article.Alternatives
                                    If aa.ID = Alternative.Id Then
                                        If aa.PriceChange <> Alternative.PriceAdjustment Then
                                            WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", Alternative.PriceAdjustment), netStream, 1, 10, 1, key, FrameId)
                                            Exit Sub
                                        End If
                                        If aa.PriceChange <> 0 Then
                                            s = aa.Alternative & " (" & aa.PriceChange & " kr)"
                                            orderline.SetPrice(orderline.Price + aa.PriceChange)
                                        Else
                                            s = aa.Alternative
                                        End If

                                        Exit For
                                    End If
                                Next
                            Else
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", Alternative.Name), netStream, 1, 10, 1, key, FrameId)
                                Exit Sub
                            End If
                            ' An Id that matched nothing leaves s empty and refuses the whole
                            ' order.
                            If String.IsNullOrEmpty(s) Then
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", Alternative.Name), netStream, 1, 10, 1, key, FrameId)
                                Exit Sub
                            Else
                                userInfo &= s & vbCrLf
                            End If
                        Next
                        ' All alternative texts, one per line with CRLF endings, go either into
                        ' the picking-list info or after the line's own info, as the setup flag
                        ' says.
                        If setup.AlternativesInPlInfo Then
                            orderline.PLInfo = userInfo
                        Else
                            If String.IsNullOrEmpty(orderline.Info) Then
                                orderline.Info = userInfo
                            Else
                                If orderline.Info.EndsWith(vbCrLf) Then
                                    orderline.Info &= userInfo
                                Else
                                    orderline.Info &= vbCrLf & userInfo
                                End If
                            End If

                        End If
                    End If
                End If
            Next

            If order.IsValid Then
                Try
                    order.Save()
                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 10, 2, key, FrameId)
                    Exit Sub
                End Try
                Try
                    ' The picking list is printed by constructing the object. The order is already
                    ' saved at this point, so a print failure answers with result 4 rather than an
                    ' error.
                    If setup.PickingListWhenParked Then
                        Dim picklist As New PrintPickingList(order, True)
                    End If
                Catch ex As Exception
                    WriteErrorToTcp(GetLocalizedString("Pickinglist_not_printed", key), netStream, 1, 10, 4, key, FrameId)
                    Exit Sub
                End Try

                If newOrder Then
                    ' Result 4 with a formatted text tells the client its lines joined an existing
                    ' table; the two numbers are the lines sent and the table's total after
                    ' adding. For example 2 sent onto a table of 3 gives 2 and 5.
                    WriteToTCP(New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(String.Format(GetLocalizedString("Added_to_table", key), pckorder.OrderLines.Count, order.OrderLines.Count))), netStream, 1, 10, 4, key, FrameId)
                Else
                    WriteToTCP(New IO.MemoryStream, netStream, 1, 10, 0, key, FrameId)
                End If
            Else
                WriteErrorToTcp(order.Error, netStream, 1, 10, 1, key, FrameId)
            End If


        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 10, 3, key, FrameId)
        End Try
    End Sub
    ''' <summary>
    ''' Settles command 20 as a cash sale. The order is either rebuilt from a copy the client sends
    ''' or taken from an existing open order, wholly or by splitting off the lines being paid. The
    ''' payments are then checked against the total, and the order is saved and printed.
    ''' </summary>
    Private Sub ReceivePayment(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)

        Try
            If ConnectionStringOK(netStream, key, FrameId, 20) = False Then
                Exit Sub
            End If
            If LoggedIn(netStream, key, FrameId, 20) = False Then
                Exit Sub
            End If
            'Receive from client
            Dim namesp_asOrder As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim order_serializer As New XmlSerializer(GetType(Order))
            Dim pckorder = CType(order_serializer.Deserialize(New StringReader(DataString)), Order)

            Dim order As DRANEVEX.Order
            Dim orderToSave As DRANEVEX.Order = Nothing

            If pckorder.Id = -1337 Then
                'We have an ordercopy from the waiter
                For Each orderline As OrderLine In pckorder.OrderLines
                    ' An order copy must contain only new lines; any existing line id refuses the
                    ' payment.
                    If orderline.OrderlineId > 0 Then
                        WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "OrderLineId", orderline.OrderlineId), netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                    End If
                Next
                Dim Setup As New Setup
                order = New DRANEVEX.Order()
                order.Customer.CustomerNo = Setup.CashCustomer
                order.Employee.ID = pckorder.EmployeeId
                If order.Customer.Department.ID > 0 Then
                    order.Department.ID = order.Customer.Department.ID
                ElseIf order.Employee.Department.ID > 0 Then
                    order.Department.ID = order.Employee.Department.ID
                ElseIf Setup.Department.ID > 0 Then
                    order.Department.ID = Setup.Department.ID
                End If
                order.Reference = pckorder.Reference
                If Not String.IsNullOrEmpty(pckorder.Info) Then
                    order.Info = pckorder.Info
                End If
                ' Mirrors the line and alternative handling of ReceiveOrder, so a change to one
                ' belongs in the other.
                For Each pckol As OrderLine In pckorder.OrderLines

                    Dim ol As DRANEVEX.OrderLine = order.OrderLines.AddNew
                    Try
                        ol.ArticleNo = New DRANEVEX.Article(pckol.ArticleId).ArticleNo
                    Catch ex As Exception
                        WriteErrorToTcp(ex.Message, netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                    End Try
                    ol.Count = pckol.Count
                    If ol.Price = 0 Then
                        ol.Amount = pckol.Amount
                    End If
                    ol.OrderLineRule.ID = pckol.RuleId
                    If Not String.IsNullOrEmpty(pckol.Info) Then
                        ol.Info = pckol.Info
                    End If
                    If pckol.Alternatives IsNot Nothing AndAlso pckol.Alternatives.Count > 0 Then
                        Dim userInfo As String = Nothing
                        For Each Alternative As Alternative In pckol.Alternatives
                            Dim s As String = Nothing
                            If Alternative.ArticleId = 0 Then
                                If Alternative.CategoryId > 0 Then
                                    For Each aa As DRANEVEX.ArticleGroupAlternative In ol.Article.MainGroup.Alternatives
                                        If aa.ID = Alternative.Id Then

                                            If aa.PriceChange <> Alternative.PriceAdjustment Then
                                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", Alternative.PriceAdjustment), netStream, 1, 20, 1, key, FrameId)
                                                Exit Sub
                                            End If
                                            If aa.PriceChange <> 0 Then
                                                s = aa.Alternative & " (" & aa.PriceChange & " kr)"
                                                ol.SetPrice(ol.Price + aa.PriceChange)
                                            Else
                                                s = aa.Alternative
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Else
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", Alternative.Name), netStream, 1, 20, 1, key, FrameId)
                                    Exit Sub
                                End If
                            ElseIf Alternative.CategoryId = 0 Then
                                For Each aa As DRANEVEX.ArticleAlternative In ol.Article.Alternatives
                                    If aa.ID = Alternative.Id Then

                                        If aa.PriceChange <> Alternative.PriceAdjustment Then
                                            WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", Alternative.PriceAdjustment), netStream, 1, 20, 1, key, FrameId)
                                            Exit Sub
                                        End If
                                        If aa.PriceChange <> 0 Then
                                            s = aa.Alternative & " (" & aa.PriceChange & " kr)"
                                            ol.SetPrice(ol.Price + aa.PriceChange)
                                        Else
                                            s = aa.Alternative
                                        End If
                                        Exit For
                                    End If
                                Next
                            Else
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", Alternative.Name), netStream, 1, 20, 1, key, FrameId)
                                Exit Sub
                            End If
                            If String.IsNullOrEmpty(s) Then
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", Alternative.Name), netStream, 1, 20, 1, key, FrameId)
                                Exit Sub
                            Else
                                userInfo &= s & vbCrLf
                            End If

                        Next
                        If Setup.AlternativesInPlInfo Then
                            ol.PLInfo = userInfo
                        Else
                            If String.IsNullOrEmpty(ol.Info) Then
                                ol.Info = userInfo
                            ElseIf ol.Info.EndsWith(vbCrLf) Then
                                ol.Info &= userInfo
                            Else
                                ol.Info &= vbCrLf & userInfo
                            End If
                        End If
                    End If

                Next
                ' The server's total must equal the client's exactly, so a price difference
                ' between the handheld and the database refuses the payment.
                If pckorder.Amount <> order.Amount Then
                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Amount", "W: " & pckorder.Amount & " /Altalio: " & order.Amount), netStream, 1, 20, 1, key, FrameId)
                    Exit Sub
                End If

            Else
                ' A lookup that finds nothing returns an order with ID 0, which is treated as not
                ' found.
                orderToSave = New DRANEVEX.Order(pckorder.Id)
                If orderToSave.ID = 0 Then
                    WriteErrorToTcp(GetLocalizedString("Order_not_found", key), netStream, 1, 20, 1, key, FrameId)
                    Exit Sub
                End If
                If orderToSave.OrderType <> OrderType.None Then
                    WriteErrorToTcp(GetLocalizedString("Order_is_settled", key), netStream, 1, 20, 1, key, FrameId)
                    Exit Sub
                End If

                'Waiter might have updated info
                If Not String.IsNullOrEmpty(pckorder.Info) Then
                    If String.IsNullOrEmpty(orderToSave.Info) Then
                        orderToSave.Info = pckorder.Info
                    ElseIf orderToSave.Info.EndsWith(vbCrLf) Then
                        orderToSave.Info &= pckorder.Info
                    Else
                        orderToSave.Info &= vbCrLf & pckorder.Info
                    End If
                End If

                If pckorder.OrderLines IsNot Nothing AndAlso pckorder.OrderLines.Count > 0 Then 'we partial pass
                    'Needs split
                    'Validate
                    Dim changed As Boolean = False
                    ' Each sent line must have a non-negative count, must name a line on the order
                    ' and must not exceed that line's current count; changed records whether any
                    ' count differs.
                    For Each altalioOrderLine As OrderLine In pckorder.OrderLines
                        If altalioOrderLine.Count < 0 Then
                            WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", altalioOrderLine.Count), netStream, 1, 20, 1, key, FrameId)
                            Exit Sub
                        End If
                        Dim found As Boolean = False
                        For Each orderline As DRANEVEX.OrderLine In orderToSave.OrderLines
                            If altalioOrderLine.OrderlineId = orderline.ID Then
                                found = True
                                If altalioOrderLine.Count <> orderline.Count Then
                                    changed = True
                                End If
                                If altalioOrderLine.Count > orderline.Count Then
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", altalioOrderLine.Count), netStream, 1, 20, 1, key, FrameId)
                                    Exit Sub
                                End If
                            End If
                        Next
                        If found = False Then
                            WriteErrorToTcp(GetLocalizedString("Orderline_not_found", key), netStream, 1, 20, 1, key, FrameId)
                            Exit Sub
                        End If
                    Next
                    ' Splits when any count differs or some lines are left out. For example an
                    ' order with A×2 and B×1 paid as A×2 alone leaves B on the table; sending A×2
                    ' and B×1 pays the whole order.
                    If changed OrElse pckorder.OrderLines.Count < orderToSave.OrderLines.Count Then
                        'Split
                        order = orderToSave.Clone(False)
                        For Each altalioOrderline As OrderLine In pckorder.OrderLines
                            For Each orderline As DRANEVEX.OrderLine In orderToSave.OrderLines
                                If altalioOrderline.OrderlineId = orderline.ID Then
                                    ' Moving a whole line reparents it and then deletes it from
                                    ' the old order's list; the picked-lines check is switched off
                                    ' first so picked lines can leave.
                                    If altalioOrderline.Count = orderline.Count Then 'Move all lines
                                        'Copy (keep in order list), SetParent = neworder, Remove from oldset order list
                                        order.OrderLines.Add(orderline)
                                        orderline.SetParent(order)
                                        orderToSave.SetDoNotCheckPickedLines(True)
                                        orderToSave.OrderLines.DeleteItem(orderToSave.OrderLines.IndexOf(orderline), True)
                                        Exit For
                                    End If
                                    'Move part of orderline
                                    'Create new line - amount is pckorderline's count
                                    Dim currentOrderline As DRANEVEX.OrderLine = orderline
                                    ' Partial move: the copy gets the paid count and as much of
                                    ' the picked count as it covers. For example count 5 with 3
                                    ' picked, paying 2, gives a new line of 2 with 2 picked and
                                    ' leaves 3 with 1 picked; with only 1 picked the new line gets
                                    ' 0 and the old keeps 1.
                                    Dim newOrderLine As DRANEVEX.OrderLine = orderline.Clone()
                                    newOrderLine.Count = altalioOrderline.Count
                                    If currentOrderline.PickingListCount >= newOrderLine.Count Then
                                        newOrderLine.PickingListCount = newOrderLine.Count
                                        currentOrderline.PickingListCount -= newOrderLine.Count
                                    Else
                                        newOrderLine.PickingListCount = 0
                                    End If
                                    newOrderLine.SetParent(order)
                                    order.OrderLines.Add(newOrderLine)
                                    'Reduce count on existing
                                    currentOrderline.Count -= altalioOrderline.Count
                                End If
                            Next
                        Next
                    Else
                        'We settle all orderlines
                        If pckorder.Amount <> orderToSave.Amount Then
                            WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 20, 1, key, FrameId)
                            Exit Sub
                        End If
                        order = orderToSave
                        ' Nothing here tells the save step below there is no remaining order to
                        ' store.
                        orderToSave = Nothing
                    End If

                Else
                    'We settle all orderlines
                    If pckorder.Amount <> orderToSave.Amount Then
                        WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                    End If
                    order = orderToSave
                    orderToSave = Nothing
                End If
            End If

            ' Types 0 and -1 are recorded as they are; any other type refuses the whole payment.
            For Each Payment As Payment In pckorder.Payments
                Select Case Payment.PaymentType
                    Case 0, -1 'Contant, kort (would have been better to get paymentid from the client, but...)
                        order.CashPayments.Add(New CashPayment(Payment.PaymentType, Payment.Amount, order))
                    Case Else
                        WriteErrorToTcp(GetLocalizedString("Unknown_payment_type", key), netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                End Select
            Next
            ' The total is rounded to two decimals with midpoints away from zero, and each payment
            ' is subtracted to leave the remaining amount.
            Dim payedSum As Decimal = Decimal.Round(order.Amount, 2, MidpointRounding.AwayFromZero)
            Dim remaining As Decimal = payedSum
            For Each Payment As CashPayment In order.CashPayments
                remaining -= Payment.Amount
            Next
            Dim required As Decimal
            ' A remaining amount whose sign differs from the total's, including zero, counts as
            ' overpayment and is rounded toward zero in coin units. Otherwise Decimal.Round uses
            ' round-half-to-even. For example a total of 99.60 paid with 100 and a smallest coin
            ' of 1 gives a remaining -0.40, required 0 and a difference of -0.40.
            If Math.Sign(remaining) <> Math.Sign(payedSum) Then 'Overpayment
                required = RoundMidpointTowardsZero(remaining / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
            Else
                required = Decimal.Round(remaining / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
            End If
            Dim returnamount As Decimal = remaining - required
            ' Only a shortfall that survives rounding to whole coins is refused. For example 100
            ' paid with 99.60 and a coin of 1 gives a remaining 0.40 that rounds to 0 and is
            ' accepted.
            If required > 0 Then
                WriteErrorToTcp(GetLocalizedString("Not_enough_payed", key), netStream, 1, 20, 1, key, FrameId)
                Exit Sub
            Else
                If returnamount <> 0 Then
                    ' The rounding difference is booked as its own payment of type -9 so the
                    ' payments add up to the order total.
                    order.CashPayments.Add(New CashPayment(-9, returnamount, order)) 'Retur - kasseoppgjør
                End If
            End If

            ' Marks the order as a cash sale dated now and tags it with the group from the service
            ' settings.
            order.SetOrderType(OrderType.Cash)
            order.InvoiceDate = DateTime.Now
            order.DueDate = DateTime.Now
            order.SelviFenGroup.ID = My.Settings.SelvifenGroupId
            If order.IsValid Then
                Try
                    ' The remaining order is saved before the paid one, so if that save fails the
                    ' paid part is not stored either.
                    If orderToSave IsNot Nothing Then
                        orderToSave.AcceptChanges()
                    End If
                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 20, 2, key, FrameId)
                    Exit Sub
                End Try
                Try
                    order.Save()
                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 20, 2, key, FrameId)
                    Exit Sub
                End Try

                Dim setup As New DRANEVEX.Setup()

                'If we have an ordercopy, then this is an old-school release that does not release pickinglist from EPD. 
                If pckorder.Id = -1337 Then
                    Try
                        If setup.PickingListWhenParked Then
                            Dim picklist As New PrintPickingList(order, True)
                        End If
                    Catch ex As Exception
                        WriteErrorToTcp(GetLocalizedString("Pickinglist_not_printed", key), netStream, 1, 20, 4, key, FrameId)
                        Exit Sub
                    End Try
                End If
                ' The receipt is printed only on request, and its failure answers with result 4
                ' after the payment is saved. Any other printing error, including the cash log, is
                ' ignored.
                Try
                    Dim pp As New DRANEVEX.PrintCashOrder
                    pp.Order = order
                    If pckorder.Receipt Then
                        Try
                            pp.Print(setup.CashPrinter, False)
                        Catch ex As Exception
                            WriteErrorToTcp(GetLocalizedString("Receipt_not_printed", key), netStream, 1, 20, 4, key, FrameId)
                            Exit Sub
                        End Try
                    End If
                    pp.PrintCashLog(10)
                Catch ex As Exception
                End Try

                WriteToTCP(New IO.MemoryStream, netStream, 1, 20, 0, key, FrameId)
            Else
                WriteErrorToTcp(order.Error, netStream, 1, 20, 1, key, FrameId)
            End If
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 20, 3, key, FrameId)
        End Try
    End Sub
    ''' <summary>
    ''' Handles command 30: moves some or all lines of an open order to another reference, splitting
    ''' counts the same way as ReceivePayment. The moved part joins an existing open table with that
    ''' reference, or else is stored as its own order.
    ''' </summary>
    Private Sub SplitOrder(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 30) = False Then
                Exit Sub
            End If
            If LoggedIn(netStream, key, FrameId, 30) = False Then
                Exit Sub
            End If
            'Receive from client
            Dim namesp_asOrder As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim order_serializer As New XmlSerializer(GetType(Order))
            Dim pckorder = CType(order_serializer.Deserialize(New StringReader(DataString)), Order)
            Dim orderToSave As New DRANEVEX.Order(pckorder.Id)
            If orderToSave.ID = 0 Then
                WriteErrorToTcp(GetLocalizedString("Order_not_found", key), netStream, 1, 30, 1, key, FrameId)
                Exit Sub
            End If
            If orderToSave.OrderType <> OrderType.None Then
                WriteErrorToTcp(GetLocalizedString("Order_is_settled", key), netStream, 1, 30, 1, key, FrameId)
                Exit Sub
            End If
            Dim order As DRANEVEX.Order
            If pckorder.OrderLines IsNot Nothing AndAlso pckorder.OrderLines.Count > 0 Then 'we partial pass
                'Needs split
                'Validate
                Dim changed As Boolean = False
                For Each altalioOrderLine As OrderLine In pckorder.OrderLines
                    If altalioOrderLine.Count < 0 Then
                        WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", altalioOrderLine.Count), netStream, 1, 30, 1, key, FrameId)
                        Exit Sub
                    End If
                    Dim found As Boolean = False
                    For Each orderline As DRANEVEX.OrderLine In orderToSave.OrderLines
                        If altalioOrderLine.OrderlineId = orderline.ID Then
                            found = True
                            If altalioOrderLine.Count <> orderline.Count Then
                                changed = True
                            End If
                            If altalioOrderLine.Count > orderline.Count Then
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", altalioOrderLine.Count), netStream, 1, 30, 1, key, FrameId)
                                Exit Sub
                            End If
                        End If
                    Next
                    If found = False Then
                        WriteErrorToTcp(GetLocalizedString("Orderline_not_found", key), netStream, 1, 30, 1, key, FrameId)
                        Exit Sub
                    End If
                Next
                ' Same split rule as in ReceivePayment; without a change the whole order moves and
                ' its total must still match the client's.
                If changed OrElse pckorder.OrderLines.Count < orderToSave.OrderLines.Count Then
                    'Split
                    order = orderToSave.Clone(False)
                    For Each altalioOrderline As OrderLine In pckorder.OrderLines
                        For Each orderline As DRANEVEX.OrderLine In orderToSave.OrderLines
                            If altalioOrderline.OrderlineId = orderline.ID Then
                                If altalioOrderline.Count = orderline.Count Then 'Move all lines
                                    'Copy (keep in order list), SetParent = neworder, Remove from oldset order list
                                    order.OrderLines.Add(orderline)
                                    orderline.SetParent(order)
                                    orderToSave.SetDoNotCheckPickedLines(True)
                                    orderToSave.OrderLines.DeleteItem(orderToSave.OrderLines.IndexOf(orderline), True)
                                    Exit For
                                End If
                                'Move part of orderline
                                'Create new line - amount is pckorderline's count
                                Dim currentOrderline As DRANEVEX.OrderLine = orderline
                                Dim newOrderLine As DRANEVEX.OrderLine = orderline.Clone()
                                newOrderLine.Count = altalioOrderline.Count
                                If currentOrderline.PickingListCount >= newOrderLine.Count Then
                                    newOrderLine.PickingListCount = newOrderLine.Count
                                    currentOrderline.PickingListCount -= newOrderLine.Count
                                Else
                                    newOrderLine.PickingListCount = 0
                                End If
                                newOrderLine.SetParent(order)
                                order.OrderLines.Add(newOrderLine)
                                'Reduce count on existing
                                currentOrderline.Count -= altalioOrderline.Count
                            End If

                        Next
                    Next
                Else
                    'We settle all orderlines
                    If pckorder.Amount <> orderToSave.Amount Then
                        WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 30, 1, key, FrameId)
                        Exit Sub
                    End If
                    order = orderToSave
                End If

            Else
                'We settle all orderlines
                If pckorder.Amount <> orderToSave.Amount Then
                    WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 30, 1, key, FrameId)
                    Exit Sub
                Else
                    order = orderToSave
                End If
            End If
            ' The moved part takes the client's reference; when nothing was split this renames the
            ' existing order itself.
            order.Reference = pckorder.Reference
            If order.IsValid Then
                ' The two differ only after a split, and then the remaining order is saved first.
                If order.Equals(orderToSave) = False Then
                    Try
                        orderToSave.AcceptChanges()
                    Catch ex As Exception
                        WriteErrorToTcp(ex.Message, netStream, 1, 30, 2, key, FrameId)
                        Exit Sub
                    End Try
                End If

                Try
                    Dim o As New DRANEVEX.Order
                    ' Looks for another open table of the same customer with the target reference,
                    ' excluding this order. If it exists, the lines are reparented onto it and the
                    ' moved part is emptied and deleted; for example two lines moved to table "7"
                    ' join the open table "7".
                    If o.Fetch("OrderType=0 and OrderId<>" & order.ID & " and CustomerID=" & order.Customer.ID & " and Reference='" & If(order.Reference, "").Replace("'", "''") & "'") Then
                        For Each orderline As DRANEVEX.OrderLine In order.OrderLines
                            orderline.SetParent(o)
                            o.OrderLines.Add(orderline)
                        Next
                        o.AcceptChanges()
                        order.OrderLines.Clear()
                        order.Delete()
                    Else
                        order.AcceptChanges()
                    End If

                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 30, 2, key, FrameId)
                    Exit Sub
                End Try


                WriteToTCP(New IO.MemoryStream, netStream, 1, 30, 0, key, FrameId)
            Else
                WriteErrorToTcp(order.Error, netStream, 1, 30, 1, key, FrameId)
            End If
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 30, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Rounds to a whole number but sends an exact .5 toward zero. For example 2.5 gives 2, 2.7
    ''' gives 3, -2.7 gives -3 and 2.3 gives 2. The argument is ByRef but is never changed.
    ''' </summary>
    Private Shared Function RoundMidpointTowardsZero(ByRef d As Decimal) As Decimal
        Dim trunc As Decimal = Decimal.Truncate(d)
        Dim fraction As Decimal = d - trunc
        If (Convert.ToDouble(fraction) > 0.5) OrElse (Convert.ToDouble(fraction) < -0.5) Then
            Return Decimal.Round(d, MidpointRounding.AwayFromZero)
        End If

        Return trunc
    End Function
    ''' <summary>
    ''' Sends the article IDs marked as favourites for the employee logged in under this key; a key
    ''' without a session gets result 1, and rows without an article ID are skipped.
    ''' </summary>
    Private Sub SendFavourites(netStream As NetworkStream, key As Integer, FrameId As Integer)
        Try

            If ConnectionStringOK(netStream, key, FrameId, 6) = False Then
                Exit Sub
            End If
            If mKeys.ContainsKey(key) Then


                Dim employeeID As Integer
                employeeID = mKeys(key).ID
                Dim favourites As New List(Of Favourite)
                Dim cn As New SqlConnection(Database.CurrentDatabase)
                Dim cmd As SqlCommand = cn.CreateCommand()
                cmd.CommandText = "Select ArticleId from FavouriteArticles where EmployeeId=@EmployeeId"
                ' The employee ID is passed as a SQL parameter rather than joined into the command
                ' text.
                cmd.Parameters.AddWithValue("EmployeeId", employeeID)
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader()
                If dr.HasRows Then
                    While dr.Read
                        If dr.IsDBNull(0) Then
                            Continue While
                        End If
                        Dim favourite As Favourite = New Favourite(dr.GetInt32(0))
                        favourites.Add(favourite)
                    End While
                End If
                dr.Close()
                cn.Close()

                Dim namesp_asFavourite As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
                Dim favourite_serializer As New XmlSerializer(favourites.GetType())
                Dim favourite_stream As New System.IO.MemoryStream
                favourite_serializer.Serialize(favourite_stream, favourites, namesp_asFavourite)
                Try
                    WriteToTCP(favourite_stream, netStream, 1, 6, 0, key, FrameId)
                Catch ex As Exception
                End Try
            Else
                WriteErrorToTcp(GetLocalizedString("User_not_logged_in", key), netStream, 1, 6, 1, key, FrameId)
            End If
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 6, 3, key, FrameId)
        End Try

    End Sub
    ''' <summary>
    ''' Flattens the three group levels into one list, with Level set to 1, 2 or 3 for the list each
    ''' entry came from.
    ''' </summary>
    Private Sub SendCategories(netStream As NetworkStream, key As Integer, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 2) = False Then
                Exit Sub
            End If
            Dim mainGroups As New SmartList(Of MainGroup)(True)
            Dim categories As New List(Of Category)
            For Each Category As MainGroup In mainGroups
                categories.Add(New Category(Category.ID, Category.Name, 1))
            Next

            Dim articleGroup2s As New SmartList(Of ArticleGroup2)(True)
            For Each category As ArticleGroup2 In articleGroup2s
                categories.Add(New Category(category.ID, category.Name, 2))
            Next

            Dim articleGroup3s As New SmartList(Of ArticleGroup3)(True)
            For Each category As ArticleGroup3 In articleGroup3s
                categories.Add(New Category(category.ID, category.Name, 3))
            Next

            Dim namesp_asCategory As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim Category_serializer As New XmlSerializer(categories.GetType())
            Dim Category_stream As New System.IO.MemoryStream
            Category_serializer.Serialize(Category_stream, categories, namesp_asCategory)

            Try
                WriteToTCP(Category_stream, netStream, 1, 2, 0, key, FrameId)
            Catch ex As Exception
            End Try

        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 2, 3, key, FrameId) 'Category
        End Try
    End Sub
    ''' <summary>
    ''' Lists only active employees, with a flag in place of the password itself.
    ''' </summary>
    Private Sub SendEmployees(netStream As NetworkStream, key As Integer, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 1) = False Then
                Exit Sub
            End If
            Dim employees As New SmartList(Of Employee)(True)
            Dim users As New List(Of User)
            For Each user In employees
                If user.EmploymentStatus = EmploymentStatusEnum.Active Then
                    users.Add(New User(user.ID, user.Name, Not String.IsNullOrEmpty(user.Password)))
                End If
            Next
            Dim namesp_asUser As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim User_serializer As New XmlSerializer(users.GetType())
            Dim User_stream As New System.IO.MemoryStream
            User_serializer.Serialize(User_stream, users, namesp_asUser)

            Try
                WriteToTCP(User_stream, netStream, 1, 1, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 1, 3, key, FrameId)
        End Try
    End Sub
    ''' <summary>
    ''' Handles command 50. It checks the client version, the employee, the active status and the
    ''' password, ends older sessions of the same employee or key, checks the licence and the seat
    ''' count, and only then records the key.
    ''' </summary>
    Private Sub SendLoginResult(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 50) = False Then
                Exit Sub
            End If

            Dim namesp_asUser As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim User_serializer As New XmlSerializer(GetType(Login))
            Dim loginInfo = CType(User_serializer.Deserialize(New StringReader(DataString)), Login)

            If loginInfo.Version Is Nothing Then
                ' The text comes straight from the client's stated locale, because the key is not
                ' yet in mKeys for GetLocalizedString to look up.
                WriteErrorToTcp(My.Resources.LocalizedStrings.ResourceManager.GetString("Must_upgrade", System.Globalization.CultureInfo.GetCultureInfo(loginInfo.Locale)), netStream, 1, 50, 1, key, FrameId)
                Exit Sub
            End If

            Dim employee = New Employee(loginInfo.ID)
            If employee.ID > 0 Then
                If employee.EmploymentStatus = EmploymentStatusEnum.Active Then
                    ' An employee without a password logs in with any password; otherwise the text
                    ' must match exactly, case included.
                    If String.IsNullOrEmpty(employee.Password) OrElse String.Equals(employee.Password, loginInfo.Password) Then
                        Dim removeKeys As New List(Of Integer)
                        ' Any session of the same employee or on the same key is removed first, so
                        ' an employee holds at most one key and logging in again never uses up an
                        ' extra seat.
                        For Each kvp As KeyValuePair(Of Integer, Login) In mKeys
                            If kvp.Value.ID = employee.ID OrElse kvp.Key = key Then
                                removeKeys.Add(kvp.Key)
                            End If
                        Next
                        For Each removeKey As Integer In removeKeys
                            mKeys.Remove(removeKey)
                        Next

                        Dim setup = New Setup()
                        If Setup.SharedALTALIOService = False Then
                            WriteErrorToTcp(GetLocalizedString("Missing_ALTALIOService_licence", key), netStream, 1, 50, 1, key, FrameId)
                            Exit Sub
                        End If

                        ' A seat is free while the licensed count exceeds the sessions left after
                        ' the removal above. For example 3 seats with 3 other employees logged in
                        ' refuses the login and names those employees.
                        If Setup.SharedWaiters > mKeys.Count Then
                            Dim loginResult = New LoginResult(employee.ID, True, Not New SetupPrinting().DoNotPrintReceipt)
                            Dim User_serializer2 As New XmlSerializer(GetType(LoginResult))
                            Dim login_stream As New System.IO.MemoryStream
                            User_serializer2.Serialize(login_stream, loginResult, namesp_asUser)
                            Try
                                WriteToTCP(login_stream, netStream, 1, 50, 0, key, FrameId)
                                ' The session is recorded only after the reply was written, so a
                                ' client that never received it is not counted against the seats.
                                mKeys(key) = loginInfo
                            Catch ex As Exception
                            End Try
                        Else
                            Dim users As New List(Of String)
                            For Each kvp In mKeys.Values
                                users.Add(New Employee(kvp.ID).Name)
                            Next
                            WriteErrorToTcp(String.Format(GetLocalizedString("No_more_users", key), Setup.SharedWaiters, mKeys.Count, Join(users.ToArray, ", ")), netStream, 1, 50, 1, key, FrameId)
                        End If
                    Else
                        WriteErrorToTcp(GetLocalizedString("Wrong_password", key), netStream, 1, 50, 1, key, FrameId)
                    End If

                Else
                    WriteErrorToTcp(GetLocalizedString("Status_is_not_active", key), netStream, 1, 50, 1, key, FrameId)
                End If

            Else
                WriteErrorToTcp(GetLocalizedString("Employee_not_found", key), netStream, 1, 50, 1, key, FrameId)
            End If
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 50, 3, key, FrameId)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the session without checking it existed and always answers with result 0.
    ''' </summary>
    Private Sub Logout(netStream As NetworkStream, key As Integer, FrameId As Integer)
        mKeys.Remove(key)
        Try
            WriteToTCP(New IO.MemoryStream, netStream, 1, 51, 0, key, FrameId)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Prints a free-text note on the picking-list printer. A new, unsaved order carries only the
    ''' reference so the printout can show which table it belongs to. Empty text or an empty
    ''' reference is refused with result 1.
    ''' </summary>
    Private Sub ReceiveWaiterMessage(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try
            If ConnectionStringOK(netStream, key, FrameId, 40) = False Then
                Exit Sub
            End If

            Dim namesp_asMessage As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim message_serializer As New XmlSerializer(GetType(WaiterMessage))
            Dim message = CType(message_serializer.Deserialize(New StringReader(DataString)), WaiterMessage)
            If String.IsNullOrEmpty(message.Message) Then
                WriteErrorToTcp(GetLocalizedString("Empty_message", key), netStream, 1, 40, 1, key, FrameId)
                Exit Sub
            End If
            If String.IsNullOrEmpty(message.Reference) Then
                WriteErrorToTcp(GetLocalizedString("Empty_reference", key), netStream, 1, 40, 1, key, FrameId)
                Exit Sub
            End If
            Dim o As New DRANEVEX.Order
            o.Reference = message.Reference

            Dim setup As New DRANEVEX.Setup
            DRANEVEX.PrintPickingList.PrintMessage(o, message.Message, setup.PickingListPrinter)
            WriteToTCP(New IO.MemoryStream, netStream, 1, 40, 0, key, FrameId)

        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 40, 3, key, FrameId)
        End Try
    End Sub
    ''' <summary>
    ''' Replays the last reply stored for the caller's key and the requested command. It uses the
    ''' header values exactly as first sent, including the original frame id, so the client can
    ''' match it to the request it retried.
    ''' </summary>
    Private Sub SendLastPacket(netStream As NetworkStream, key As Integer, DataString As String, FrameId As Integer)
        Try
            Dim namesp_asResend As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim Resend_serializer As New XmlSerializer(GetType(Resend))
            Dim resend = CType(Resend_serializer.Deserialize(New StringReader(DataString)), Resend)


            Dim result As Dictionary(Of Integer, LastPacket) = Nothing
            If mLastPackets.TryGetValue(key, result) Then
                Dim packet As LastPacket = Nothing
                If result.TryGetValue(resend.Command, packet) Then
                    WriteToTCP(New System.IO.MemoryStream(packet.Data), netStream, packet.Application, packet.Command, packet.Result, packet.Key, packet.FrameId)
                Else
                    WriteErrorToTcp(GetLocalizedString("No_last_packet_found_for_command", key), netStream, 1, 60, 1, key, FrameId)
                End If
            Else
                WriteErrorToTcp(GetLocalizedString("No_last_packet_found_for_key", key), netStream, 1, 60, 1, key, FrameId)
            End If


        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 60, 3, key, FrameId)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the culture of the key's stored Locale when the key has a session, and otherwise the
    ''' resource default.
    ''' </summary>
    Private Function GetLocalizedString(value As String, key As Integer) As String
        Dim login As Login = Nothing
        If mKeys.TryGetValue(key, login) Then
            Return My.Resources.LocalizedStrings.ResourceManager.GetString(value, System.Globalization.CultureInfo.GetCultureInfo(login.Locale))
        End If
        Return My.Resources.LocalizedStrings.ResourceManager.GetString(value)
    End Function
    ''' <summary>
    ''' Sends a UTF-8 text as the payload of a frame with the given result. Every write error is
    ''' swallowed because there is nobody left to tell, and all callers pass command numbers small
    ''' enough for CByte.
    ''' </summary>
    Private Sub WriteErrorToTcp(Message As String, netStream As NetworkStream, application As Byte, command As Integer, result As Byte, key As Integer, FrameId As Integer)
        Try
            Dim msg As New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(Message))
            WriteToTCP(msg, netStream, application, CByte(command), result, key, FrameId)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes one reply frame and records it for command 60 replays. An empty success reply may
    ''' first be swapped for the next broadcast text this key has not yet received.
    ''' </summary>
    Private Sub WriteToTCP(stream As IO.MemoryStream, netStream As NetworkStream, application As Byte, command As Byte, result As Byte, key As Integer, FrameId As Integer)
        ' Only empty replies with result 0 carry broadcasts, so data replies and errors are never
        ' replaced; the chosen message ID is recorded before sending.
        If stream.Length = 0 AndAlso result = 0 AndAlso mMessages.Count > 0 Then
            If mSentMessages.ContainsKey(key) = False Then
                mSentMessages(key) = New List(Of Integer)
            End If
            For Each message In mMessages
                If mSentMessages(key).Contains(message.ID) = False Then
                    mSentMessages(key).Add(message.ID)
                    stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(message.Text))
                    ' Result 4 tells the client the payload is a notice to show rather than the
                    ' empty reply it asked for.
                    result = 4
                    Exit For
                End If
            Next
        End If
        Try
            Dim lastPacket As New LastPacket
            lastPacket.Application = application
            lastPacket.Command = command
            lastPacket.Result = result
            lastPacket.Key = key
            lastPacket.FrameId = FrameId
            ' ToArray copies the payload, so the stored packet does not change if the caller
            ' reuses the stream.
            lastPacket.Data = stream.ToArray()

            Dim packets As Dictionary(Of Integer, LastPacket) = Nothing
            ' Keyed by command, so a later reply to the same command replaces the earlier one; a
            ' replayed reply is stored again under its own command.
            If mLastPackets.TryGetValue(key, packets) Then
                packets(command) = lastPacket
            Else
                mLastPackets(key) = New Dictionary(Of Integer, LastPacket)
                mLastPackets(key)(command) = lastPacket
            End If
        Catch ex As Exception
            'Core dumped :-)
        End Try

        ' Built with the same layout the accept callback reads, each integer copied in
        ' little-endian order and reversed on a big-endian host.
        Dim Header(18) As Byte
        Header(0) = 80 'P
        Header(1) = 67 'C
        Header(2) = 75 'K
        Header(3) = 2
        Header(4) = application
        Header(5) = command
        Header(6) = result
        Array.Copy(BitConverter.GetBytes(key), 0, Header, 7, 4)
        If Not System.BitConverter.IsLittleEndian Then
            Array.Reverse(Header, 7, 4)
        End If
        Array.Copy(BitConverter.GetBytes(FrameId), 0, Header, 11, 4)
        If Not System.BitConverter.IsLittleEndian Then
            Array.Reverse(Header, 11, 4)
        End If
        ' The payload length goes in bytes 15-18, which the reader uses to size its receive
        ' buffer.
        Array.Copy(BitConverter.GetBytes(CInt(stream.Length)), 0, Header, 15, 4)
        If Not System.BitConverter.IsLittleEndian Then
            Array.Reverse(Header, 15, 4)
        End If
        ' Header and payload are two writes on the same stream; with an empty payload the second
        ' write sends nothing.
        netStream.Write(Header, 0, 19)
        netStream.Write(stream.ToArray, 0, CInt(stream.Length))

    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes repeated Dispose calls harmless; only the UDP socket is closed here, and the TCP
    ''' listener is stopped by EndListen.
    ''' </summary>
    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If UdpClient IsNot Nothing Then
                    UdpClient.Close()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle pouvant être supprimé.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        ' Nothing is left for a finalizer to do after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region




End Class
