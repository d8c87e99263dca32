' Runs a network service for waiter clients: a client finds it, logs in, downloads catalogue and
' setup data, and parks, splits and pays orders. A UDP broadcast on a fixed port announces a
' client's callback port, and UdpCallback answers over TCP with the listening port, a fresh random
' key and the configured name. Every TCP request is a 19-byte header plus a UTF-8 body, mostly
' XML. DoAcceptTcpClientCallback checks the header, reads the body and dispatches on the command
' byte, and each handler replies through WriteToTCP or WriteErrorToTcp, which frame replies the
' same way. Listen must run first; the session table, reply cache and message queues in the fields
' are shared by all connections.
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports System.Xml.Serialization
Imports PELLANOR
Imports DRANEVEX
Imports Bo = DRANEVEX
Imports System.Text
Imports System.Drawing.Printing

Public Class Altalio
    Implements IDisposable
    ''' <summary>
    ''' Bound by Listen. Its port is what SendInfo advertises and what is saved as LastPort, and the
    ''' accept loop keeps re-arming on it while its socket stays bound.
    ''' </summary>
    Private TcpListener As TcpListener
    ''' <summary>
    ''' Receives discovery broadcasts on the fixed port; UdpCallback re-arms itself on it after each
    ''' datagram.
    ''' </summary>
    Private UdpClient As UdpClient
    Private mLocked As New List(Of Integer)
    ''' <summary>
    ''' Session table from the key issued by SendInfo to the Login that claimed it. SendLoginResult
    ''' adds an entry only after a successful reply and Logout removes it. Its Count is what the
    ''' licensed seat limit is compared with, and the stored Locale picks the language used by
    ''' GetLocalizedString.
    ''' </summary>
    Private mKeys As New Dictionary(Of Integer, Login)
    ''' <summary>
    ''' Per key, the last reply sent for each command byte, recorded by WriteToTCP so SendLastPacket
    ''' can replay it; a newer reply to the same command overwrites the older one.
    ''' </summary>
    Private mLastPackets As New Dictionary(Of Integer, Dictionary(Of Integer, LastPacket))
    ''' <summary>
    ''' Messages pushed to every client. ReceiveMessages replaces the whole list, and WriteToTCP
    ''' hands the messages out one at a time on otherwise empty success replies.
    ''' </summary>
    Private mMessages As New List(Of Message)
    ''' <summary>
    ''' Per key, the message IDs already delivered, so each message reaches a key at most once.
    ''' Nothing here clears it, so a replacement message that reuses a delivered ID is not delivered
    ''' again to that key.
    ''' </summary>
    Private mSentMessages As New Dictionary(Of Integer, List(Of Integer))
    Private disposedValue As Boolean

    ''' <summary>
    ''' Starts both listeners and must run before any client can connect. The saved LastPort is
    ''' tried first so clients that remember the port can reconnect after a restart. If that port is
    ''' taken, port 0 lets the system choose a free one, and the chosen port is saved for next time.
    ''' </summary>
    Public Sub Listen()
        If My.Settings.LastPort > 0 Then
            Try
                TcpListener = New TcpListener(New IPEndPoint(IPAddress.Any, My.Settings.LastPort))
                TcpListener.Start()
            Catch ex As Exception
                Try
                    ' Port 0 asks the system for any free port. An error here is swallowed,
                    ' leaving the listener unstarted, so the accept call below fails and is
                    ' logged.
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
            ' The listener itself is passed as state so the callback can finish the accept on it.
            TcpListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), TcpListener)
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: Listening on " & TcpListener.LocalEndpoint.ToString())
        Catch ex As SocketException
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: SocketException no. " & CInt(ex.SocketErrorCode) & " when listening on port " & TcpListener.LocalEndpoint.ToString())
            Exit Sub
        Catch obj As ObjectDisposedException
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: ObjectDisposed error when listening on port " & TcpListener.LocalEndpoint.ToString())
            Exit Sub
        Catch ex2 As Exception
            EventLog.WriteEntry("ALTALIO Service", "ALTALIO: Error listening on port " & TcpListener.LocalEndpoint.ToString())
            Exit Sub
        End Try
        ' Only reached once accepting has started. Saving the actual port makes a system-chosen
        ' port the preferred one for the next Listen.
        My.Settings.LastPort = DirectCast(TcpListener.LocalEndpoint, System.Net.IPEndPoint).Port
        My.Settings.Save()

        ' The UDP side opens only after TCP succeeded, since the answer to each broadcast
        ' advertises the TCP port.
        UdpClient = New UdpClient(New IPEndPoint(IPAddress.Any, 44742))
        UdpClient.EnableBroadcast = True
        UdpClient.BeginReceive(New AsyncCallback(AddressOf UdpCallback), UdpClient)
    End Sub

    ''' <summary>
    ''' Opens a fresh outbound TCP connection to the port the client announced and writes one framed
    ''' reply with application 1, command 100, result 0 and frame 0. The body is plain text, not
    ''' XML: the listening port, the new key, the Servers setting, and the configured Name or, when
    ''' that is empty, the computer name. Connect failures are not caught here; they propagate to
    ''' UdpCallback.
    ''' </summary>
    Private Sub SendInfo(ByVal EndPoint As EndPoint, ByVal key As Integer)
        Dim client As New TcpClient()
        client.Connect(DirectCast(EndPoint, System.Net.IPEndPoint))
        Dim streamString = "Waiter[Port={0}][Key={1}][Servers={2}][Name={3}]END"
        Dim resultString = String.Format(streamString, DirectCast(TcpListener.LocalEndpoint, System.Net.IPEndPoint).Port, key, My.Settings.Servers, If(String.IsNullOrEmpty(My.Settings.Name), My.Computer.Name, My.Settings.Name))
        Dim bytesToSend As Byte() = Encoding.UTF8.GetBytes(resultString)
        Try
            ' Write failures are only logged, and the connection is closed either way.
            WriteToTCP(New MemoryStream(bytesToSend), client.GetStream, 1, 100, 0, key, 0)
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", Now & ": " & EndPoint.ToString & "Sending info error: " & ex.Message)
        End Try
        client.Close()
    End Sub

    ''' <summary>
    ''' Handles one discovery datagram. The expected body is "Waiter[Port=N]END"; removing the fixed
    ''' prefix and suffix leaves N, so "Waiter[Port=5000]END" gives 5000. A parsed port triggers
    ''' SendInfo to the sender's address at that port with a newly drawn key. Anything else is
    ''' logged and ignored.
    ''' </summary>
    Private Sub UdpCallback(ByVal ar As IAsyncResult)
        Try
            Dim localEndPoint As IPEndPoint = Nothing
            Dim bytesToProcess As Byte() = UdpClient.EndReceive(ar, localEndPoint)
            Dim DataString As String = Encoding.UTF8.GetString(bytesToProcess)
            Dim port As Integer
            If Integer.TryParse(DataString.Replace("Waiter[Port=", "").Replace("]END", ""), port) Then
                Dim key As Integer
                key = CreateKey()
                ' Redraw until the key is not held by a logged-in session. The key is not reserved
                ' here; it enters mKeys only when a login on it succeeds.
                While mKeys.ContainsKey(key)
                    key = CreateKey()
                End While
                SendInfo(New IPEndPoint(localEndPoint.Address, port), key)
            Else
                EventLog.WriteEntry("ALTALIO Service", "Rubbish")
            End If
        Catch ex As Exception
        Finally
            ' The receive is re-armed in Finally even after an exception, so one bad datagram or a
            ' failed callback connection does not stop discovery. Once the client has been closed
            ' and its socket is gone, the loop ends.
            If UdpClient.Client IsNot Nothing Then UdpClient.BeginReceive(New AsyncCallback(AddressOf UdpCallback), UdpClient)
        End Try
    End Sub

    ''' <summary>
    ''' Draws four cryptographically random bytes as an unsigned 32-bit value and maps it into a
    ''' nine-digit range. The modulo leaves 0 to 899999998, so keys run from 100000000 to 999999998.
    ''' For example, a raw value of 899999999 gives 100000000 and 900000000 gives 100000001.
    ''' </summary>
    Private Shared Function CreateKey() As Integer
        Dim randomBytes(3) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            rng.GetBytes(randomBytes)
        End Using
        Return 100000000 + CInt(BitConverter.ToUInt32(randomBytes, 0) Mod 899999999UI)
    End Function

    ''' <summary>
    ''' Stops both listeners. Unlike Dispose, which closes only the UDP client, this also stops the
    ''' TCP listener.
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
    ''' Serves one request per TCP connection: read the 19-byte header, check marker, application
    ''' and command, read the body of the announced length, dispatch, then close. Header layout,
    ''' little-endian: bytes 0-3 marker, 4 application, 5 command, 6 result (not read on requests),
    ''' 7-10 key, 11-14 frame id, 15-18 body length. Replies echo the key and frame id so the client
    ''' can match them to its request.
    ''' </summary>
    Private Sub DoAcceptTcpClientCallback(ByVal ar As IAsyncResult)
        Dim client As TcpClient
        Try
            Dim listener As TcpListener = ar.AsyncState
            client = listener.EndAcceptTcpClient(ar)
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "Error getting TCP Client: " & ex.Message)
            Exit Sub
        Finally
            ' The next accept is queued in Finally, before this request is handled, so other
            ' clients are served in parallel and a failed accept does not end the loop. It stops
            ' only once the listener socket is no longer bound.
            If TcpListener.Server.IsBound Then TcpListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), TcpListener)
        End Try
        Try
            Using netStream As NetworkStream = client.GetStream()
                If netStream.CanRead Then
                    Dim bytes(18) As Byte
                    ' Each Read times out after 10 seconds. The loop also checks elapsed wall
                    ' time, because a run of short reads could otherwise stretch well past that.
                    netStream.ReadTimeout = 10000
                    Dim bytesReceived As Integer = 0
                    Dim newBytesReceived As Integer = 0
                    Dim bytesToRead As Integer = 19
                    Dim start As Date = Now
                    ' A network read may return fewer bytes than asked for, so reading continues
                    ' into the rest of the buffer until all 19 header bytes are in.
                    While bytesReceived < bytesToRead
                        newBytesReceived = netStream.Read(bytes, bytesReceived, bytesToRead - bytesReceived)
                        bytesReceived += newBytesReceived
                        If Now > start.AddSeconds(10) Then
                            EventLog.WriteEntry("ALTALIO Service", "Header to short: " & bytesReceived)
                            netStream.Close()
                            client.Close()
                            Exit Sub
                        End If
                    End While
                    ' Wire integers are little-endian. On a big-endian host each four-byte field
                    ' is reversed in place so BitConverter reads the right values.
                    If Not BitConverter.IsLittleEndian Then
                        Array.Reverse(bytes, 0, 4)
                        Array.Reverse(bytes, 7, 4)
                        Array.Reverse(bytes, 11, 4)
                        Array.Reverse(bytes, 15, 4)
                    End If
                    ' A request whose first four bytes don't form the fixed marker is logged and
                    ' closed with no reply.
                    If BitConverter.ToInt32(bytes, 0) = &H14B4350 Then
                        Dim key As Integer = BitConverter.ToInt32(bytes, 7)
                        Dim FrameId As Integer = BitConverter.ToInt32(bytes, 11)
                        ' Only application 1 is served; any other gets result 3 with its
                        ' application and command bytes echoed back.
                        If bytes(4) <> 1 Then
                            EventLog.WriteEntry("ALTALIO Service", "Unknown application: " & bytes(4))
                            WriteErrorToTcp("Unknown application", netStream, bytes(4), bytes(5), 3, key, FrameId)
                            netStream.Close()
                            client.Close()
                            Exit Sub
                        End If
                        ' Must stay in ascending order because Array.BinarySearch requires a
                        ' sorted array. A command byte missing from this list is rejected with
                        ' result 3 before the body is read, even if the Select Case below has a
                        ' branch for it.
                        Dim commands As Byte() = {1, 2, 3, 4, 5, 6, 7, 10, 11, 20, 30, 40, 50, 51, 60, 110, 111, 112, 113}
                        If Array.BinarySearch(commands, bytes(5)) < 0 Then
                            EventLog.WriteEntry("ALTALIO Service", "Unknown command: " & bytes(5))
                            WriteErrorToTcp("Unknown command: " & bytes(5), netStream, bytes(4), bytes(5), 3, key, FrameId)
                            netStream.Close()
                            client.Close()
                            Exit Sub
                        End If
                        bytesReceived = 0
                        newBytesReceived = 0
                        ' The body length comes from bytes 15-18. A length of 0 declares an empty
                        ' array (upper bound -1), the read loop is skipped and DataString is
                        ' empty, which makes the handlers that deserialize it throw and answer
                        ' with result 3.
                        bytesToRead = BitConverter.ToInt32(bytes, 15)
                        Dim bytesData(bytesToRead - 1) As Byte
                        start = Now
                        While bytesReceived < bytesToRead
                            newBytesReceived = netStream.Read(bytesData, bytesReceived, bytesToRead - bytesReceived)
                            bytesReceived += newBytesReceived
                            ' The body timeout mirrors the header one; the client is still closed
                            ' by the outer Finally.
                            If Now > start.AddSeconds(10) Then
                                EventLog.WriteEntry("ALTALIO Service", "Timeout: Bytes Received: " & bytesReceived)
                                netStream.Close()
                                Exit Sub
                            End If
                        End While
                        Dim DataString As String = Encoding.UTF8.GetString(bytesData)
                        ' Each handler answers on the same stream before it is closed. The
                        ' handlers for commands 1-7, 51, 110 and 112 don't use the body.
                        Select Case bytes(5)
                            Case 1
                                SendEmployees(netStream, key, FrameId)
                            Case 2
                                SendCategories(netStream, key, FrameId)
                            Case 3
                                SendMenugroups(netStream, key, FrameId)
                            Case 4
                                SendArticles(netStream, key, FrameId)
                            Case 5
                                SendAlternatives(netStream, key, FrameId)
                            Case 6
                                SendFavourites(netStream, key, FrameId)
                            Case 7
                                SendRules(netStream, key, FrameId)
                            Case 10
                                ReceiveOrder(netStream, key, DataString, FrameId)
                            Case 11
                                SendOrder(netStream, key, DataString, FrameId)
                            Case 20
                                ReceivePayment(netStream, key, DataString, FrameId)
                            Case 30
                                SplitOrder(netStream, key, DataString, FrameId)
                            Case 40
                                ReceiveWaiterMessage(netStream, key, DataString, FrameId)
                            Case 50
                                SendLoginResult(netStream, key, DataString, FrameId)
                            Case 51
                                Logout(netStream, key, FrameId)
                            Case 60
                                SendLastPacket(netStream, key, DataString, FrameId)
                            Case 70
                            Case 110
                                SendSetup(netStream, key, FrameId)
                            Case 111
                                ReceiveSetup(netStream, key, DataString, FrameId)
                            Case 112
                                SendMessages(netStream, key, FrameId)
                            Case 113
                                ReceiveMessages(netStream, key, DataString, FrameId)
                        End Select
                    Else
                        EventLog.WriteEntry("ALTALIO Service", "This is not a ALTALIO request - " & BitConverter.ToString(bytes, 0, 4))
                    End If
                Else
                    EventLog.WriteEntry("ALTALIO Service", "Networkstream cannot read")
                End If
                netStream.Close()
            End Using
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "Error: " & ex.Message)
        Finally
            ' The TcpClient is closed here whichever path the request took after a successful
            ' accept.
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Guards the order commands. A key not in mKeys gets the User_not_logged_in text with result 2
    ''' on the given command, and the caller must stop when this returns False.
    ''' </summary>
    Private Function LoggedIn(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer, ByVal Command As Integer) As Boolean
        If Not mKeys.ContainsKey(key) Then
            WriteErrorToTcp(GetLocalizedString("User_not_logged_in", key), netStream, 1, Command, 2, key, FrameId)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Guards every database command: with no connection string configured it replies with result 2
    ''' and a fixed instruction text, and returns False. Unlike most other errors, this text is not
    ''' looked up through GetLocalizedString.
    ''' </summary>
    Private Function ConnectionStringOK(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer, ByVal Command As Integer) As Boolean
        If String.IsNullOrEmpty(Database.CurrentDatabase) Then
            WriteErrorToTcp("Database er ikke konfigureret. Gå i programinstillinger - Rutiner og kjør Konfigurer ALTALIO Service.", netStream, 1, Command, 2, key, FrameId)
            Return False
        End If
        Return True
    End Function

    Private Sub SendArticles(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 4) Then Exit Sub
            Dim con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim com As SqlClient.SqlCommand = con.CreateCommand
            ' Layout group 21 is preferred. When it has no rows, the query is rerun for the
            ' default group 0 on the same open connection.
            com.CommandText = "Select Page, Line, Position, Command, Text from Favourites where isnull(GroupID,0)=21 and page>0 and position>0"
            con.Open()
            Dim reader As SqlClient.SqlDataReader = com.ExecuteReader
            If Not reader.HasRows Then
                reader.Close()
                com.CommandText = "Select Page, Line, Position, Command, Text from Favourites where isnull(GroupID,0)=0 and page>0 and position>0"
                reader = com.ExecuteReader
            End If
            Dim articleNos As New Dictionary(Of String, KeyValuePair(Of Integer, Integer))
            Dim articles As New List(Of Article)
            If reader.HasRows Then
                While reader.Read
                    ' Commands starting with %y, in any case, are menu entries without a database
                    ' article. They are sent with the command as ArticleNo, and ArticleId, Price
                    ' and the categories are left at 0.
                    If reader.GetString(3).ToLower.StartsWith("%y") Then
                        Dim article As New Article
                        article.ArticleNo = reader.GetString(3)
                        article.Name = reader.GetString(4)
                        article.MenuGroupId = reader.GetInt32(0)
                        article.SortOrder = reader.GetInt32(1) * 10 + reader.GetInt32(2)
                        articles.Add(article)
                    Else
                        ' Any other command without ";;" or "%" is taken as an article number. If
                        ' the same number is placed twice, the later row's position wins.
                        If Not reader.GetString(3).Contains(";;") AndAlso Not reader.GetString(3).Contains("%") Then
                            articleNos(reader.GetString(3)) = New KeyValuePair(Of Integer, Integer)(reader.GetInt32(0), reader.GetInt32(1) * 10 + reader.GetInt32(2))
                        End If
                    End If
                End While
            End If
            reader.Close()
            con.Close()
            Dim allArticles As New SmartList(Of Bo.Article)(True)
            For Each item In allArticles
                ' Size/colour articles and status 3 are excluded. Statuses other than 0 are
                ' included only when the article is placed in the layout.
                If Not item.UseSizeColor AndAlso item.Status <> 3 Then 'Not deleted and not sizecolor
                    If item.Status = 0 OrElse articleNos.ContainsKey(item.ArticleNo) Then 'Active
                        Dim article As New Article
                        article.ArticleId = item.ID
                        article.ArticleNo = item.ArticleNo
                        article.AutoAlternatives = item.AutoAlternatives
                        article.Category1 = item.MainGroup.ID
                        article.Category2 = item.ArticleGroup2.ID
                        article.Category3 = item.ArticleGroup3.ID
                        ' Articles not in the layout keep MenuGroupId and SortOrder at 0.
                        If articleNos.ContainsKey(article.ArticleNo) Then
                            article.MenuGroupId = articleNos(article.ArticleNo).Key
                            article.SortOrder = articleNos(article.ArticleNo).Value
                        End If
                        article.RuleId = item.ArticleGroup2.OrderLineRuleID
                        article.Name = item.Name
                        article.Price = item.SalesPrice
                        articles.Add(article)
                    End If
                End If
            Next
            ' An empty namespace set stops XmlSerializer from writing the xsi and xsd declarations
            ' on the root element.
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(articles.GetType())
            Dim stream As New MemoryStream
            ' Serialization leaves the stream positioned at its end. WriteToTCP uses ToArray and
            ' Length, which ignore the position, so no rewind is needed.
            xmlS.Serialize(stream, articles, xmlNS)
            ' A failed write is not followed by a second attempt to send an error on the same
            ' stream. Only failures while building the list reach the outer Catch, which replies
            ' with result 3.
            Try
                WriteToTCP(stream, netStream, 1, 4, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 4, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Menu groups are the layout rows with position 0 on each page. Page becomes the group Id,
    ''' matching the MenuGroupId that SendArticles gives to articles on that page, and Text becomes
    ''' the name. The same fallback from group 21 to group 0 applies.
    ''' </summary>
    Private Sub SendMenugroups(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 3) Then Exit Sub
            'List of menugroups for Ready mode
            Dim con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim com As SqlClient.SqlCommand = con.CreateCommand
            com.CommandText = "Select Page, text from Favourites where isnull(GroupID,0)=21 and page>0 and position=0"
            con.Open()
            Dim reader As SqlClient.SqlDataReader = com.ExecuteReader
            If Not reader.HasRows Then
                reader.Close()
                com.CommandText = "Select Page, text from Favourites where isnull(GroupID,0)=0 and page>0 and position=0"
                reader = com.ExecuteReader
            End If
            Dim menuGroups As New List(Of MenuGroup)
            If reader.HasRows Then
                While reader.Read
                    menuGroups.Add(New MenuGroup(reader.GetInt32(0), reader.GetString(1)))
                End While
            End If
            reader.Close()
            con.Close()

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(menuGroups.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, menuGroups, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 3, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 3, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Merges category-level and article-level alternatives into one list. Category alternatives
    ''' carry ArticleId 0 and their group id as CategoryId; article alternatives carry their article
    ''' id and CategoryId 0. ReceiveOrder and ReceivePayment use exactly this split to decide where
    ''' to look an alternative up. Rows with a null name are dropped, and a null price change is
    ''' sent as 0.
    ''' </summary>
    Private Sub SendAlternatives(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 5) Then Exit Sub

            Dim con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim com As SqlClient.SqlCommand = con.CreateCommand
            com.CommandText = "Select articlegroupalternativeid,alternative,isnull(pricechange,0),articlegroupid from articlegroupalternatives where articlegroupid>0"
            con.Open()
            Dim reader As SqlClient.SqlDataReader = com.ExecuteReader
            Dim alts As New List(Of Alternative)
            If reader.HasRows Then
                While reader.Read
                    If Not reader.IsDBNull(1) Then
                        alts.Add(New Alternative(reader.GetInt32(0), reader.GetString(1), reader.GetDecimal(2), 0, reader.GetInt32(3)))
                    End If
                End While
            End If
            reader.Close()
            com.CommandText = "Select articlealternativeid,alternative,isnull(pricechange,0),articleid from articlealternatives where articleid>0"
            reader = com.ExecuteReader
            If reader.HasRows Then
                While reader.Read
                    If Not reader.IsDBNull(1) Then
                        alts.Add(New Alternative(reader.GetInt32(0), reader.GetString(1), reader.GetDecimal(2), reader.GetInt32(3), 0))
                    End If
                End While
            End If
            reader.Close()
            con.Close()

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(alts.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, alts, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 5, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 5, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Sends every order-line rule with its id, name and alternative-price flag; articles refer to
    ''' these through RuleId.
    ''' </summary>
    Private Sub SendRules(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 7) Then Exit Sub

            Dim rules As New SmartList(Of Bo.OrderLineRule)(True)
            Dim lst As New List(Of Rule)
            For Each r In rules
                lst.Add(New Rule(r.ID, r.Name, r.UseAlternativePrice))
            Next
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(lst.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, lst, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 7, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 7, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the current configuration without needing a working database. Stored settings are
    ''' always sent. Department, receipt flag and printer assignments are read from the business
    ''' setup only when a server is configured; a failure there goes into Message with result 0, not
    ''' as an error. The names of all printers installed on this machine are added so the client can
    ''' offer them.
    ''' </summary>
    Private Sub SendSetup(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal frameID As Integer)
        Try
            Dim config As New WaiterSetup
            config.Servers = My.Settings.Servers
            config.Name = My.Settings.Name
            config.Server = My.Settings.Server
            config.Database = My.Settings.Database
            config.SelviFenGroupId = My.Settings.SelvifenGroupId
            If Not String.IsNullOrEmpty(My.Settings.Server) Then
                Try
                    Dim setup As New Bo.Setup
                    config.DepartmentId = setup.Department.ID
                    ' The client's Receipt flag is the inverse of the stored DoNotPrintReceipt;
                    ' ReceiveSetup inverts it back.
                    config.Receipt = Not New Bo.SetupPrinting().DoNotPrintReceipt
                    config.CashPrinter = setup.CashPrinter
                    config.Printer = setup.Printer
                    config.LabelPrinter = setup.LabelPrinter
                    config.InvoicePrinter = setup.InvoicePrinter
                    config.PickingListPrinter = setup.PickingListPrinter
                    config.ExtraPrinter1 = setup.ExtraPrinter1
                    config.ExtraPrinter2 = setup.ExtraPrinter2
                    config.ExtraPrinter3 = setup.ExtraPrinter3
                Catch ex As Exception
                    config.Message = "Kunne ikke hente setup: " & ex.Message
                End Try
            End If
            config.Printers = New List(Of String)
            For Each prn As String In PrinterSettings.InstalledPrinters
                config.Printers.Add(prn)
            Next
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(config.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, config, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 110, 0, key, frameID)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 110, 3, key, frameID)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a configuration sent by the client in two stages. First the connection settings are
    ''' saved and Database.CurrentDatabase is rebuilt, so later requests use the new database. Then
    ''' department, receipt flag and printers are written through the business setup. A failure in
    ''' the second stage is reported with result 1, but the first stage stays saved.
    ''' </summary>
    Private Sub ReceiveSetup(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(WaiterSetup))
            Dim config As WaiterSetup = xmlS.Deserialize(New StringReader(DataString))

            ' Server and database are both required; nothing is saved when either is empty.
            If String.IsNullOrEmpty(config.Server) OrElse String.IsNullOrEmpty(config.Database) Then
                WriteErrorToTcp("Du må angi server og database!", netStream, 1, 111, 1, key, FrameId)
                Exit Sub
            End If
            My.Settings.Servers = config.Servers
            My.Settings.Name = config.Name
            My.Settings.Server = config.Server
            My.Settings.Database = config.Database
            My.Settings.SelvifenGroupId = config.SelviFenGroupId
            My.Settings.Save()
            Dim connectionBuilder As New SqlClient.SqlConnectionStringBuilder()
            connectionBuilder.DataSource = My.Settings.Server
            connectionBuilder.InitialCatalog = My.Settings.Database
            ' Credentials come from the stored settings, not from the client. The five-second
            ' connect timeout keeps an unreachable server from holding the request for the default
            ' timeout.
            connectionBuilder.UserID = My.Settings.DbUser
            connectionBuilder.Password = My.Settings.DbPassword
            connectionBuilder.ConnectTimeout = 5
            Database.CurrentDatabase = connectionBuilder.ConnectionString
            EventLog.WriteEntry("ALTALIO Service", "Config changed: Server:" & My.Settings.Server & " Database:" & My.Settings.Database & " SelvifenGroupId: " & My.Settings.SelvifenGroupId)

            Try
                Dim setup As New Bo.Setup
                setup.Department.ID = config.DepartmentId
                Dim setupPrinting As New Bo.SetupPrinting
                ' Receipt is inverted into DoNotPrintReceipt, the mirror of SendSetup.
                setupPrinting.DoNotPrintReceipt = Not config.Receipt
                setupPrinting.Save()
                setup.CashPrinter = config.CashPrinter
                setup.Printer = config.Printer
                setup.LabelPrinter = config.LabelPrinter
                setup.InvoicePrinter = config.InvoicePrinter
                setup.PickingListPrinter = config.PickingListPrinter
                setup.ExtraPrinter1 = config.ExtraPrinter1
                setup.ExtraPrinter2 = config.ExtraPrinter2
                setup.ExtraPrinter3 = config.ExtraPrinter3
                setup.Save()
            Catch ex As Exception
                WriteErrorToTcp(ex.Message, netStream, 1, 111, 1, key, FrameId)
                Exit Sub
            End Try

            Try
                ' An empty success body lets WriteToTCP attach a pending message instead.
                WriteToTCP(New MemoryStream, netStream, 1, 111, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 111, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the whole message list as XML, including messages already delivered to this key
    ''' through WriteToTCP.
    ''' </summary>
    Private Sub SendMessages(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal frameID As Integer)
        Try

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(mMessages.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, mMessages, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 112, 0, key, frameID)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 112, 3, key, frameID)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the shared message list with the one sent. A body that does not parse gets result 2
    ''' and leaves the old list in place. Delivery history is kept, so IDs carried over from the old
    ''' list count as already delivered.
    ''' </summary>
    Private Sub ReceiveMessages(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            Try
                Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
                Dim xmlS As New XmlSerializer(mMessages.GetType)
                mMessages = xmlS.Deserialize(New StringReader(DataString))
            Catch ex As Exception
                WriteErrorToTcp(ex.Message, netStream, 1, 113, 2, key, FrameId)
                Exit Sub
            End Try

            Try
                WriteToTCP(New MemoryStream, netStream, 1, 113, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 113, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an open order found by its Reference so the client can show and extend it.
    ''' Alternatives are stored on a line as text lines in Info or PLInfo, as AlternativesInPlInfo
    ''' chooses, not by id. This method therefore turns each text line back into alternative ids and
    ''' strips those lines from Info, leaving only free text.
    ''' </summary>
    Private Sub SendOrder(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 11) Then Exit Sub
            If Not LoggedIn(netStream, key, FrameId, 11) Then Exit Sub

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(Order))
            Dim order As Order = xmlS.Deserialize(New StringReader(DataString))
            Dim bOrder As New Bo.Order
            ' Only open orders (OrderType 0) are searched. Quotes in the reference are doubled so
            ' it stays inside the SQL string literal.
            If bOrder.Fetch("Ordertype=0 and Reference='" & Replace(order.Reference, "'", "''") & "'") Then
                If bOrder.OrderType = OrderType.None Then
                    Dim setup As New Bo.Setup
                    Dim tOrder As Order = New Order
                    tOrder.Id = bOrder.ID
                    tOrder.Amount = bOrder.Amount
                    tOrder.EmployeeId = bOrder.Employee.ID
                    tOrder.Reference = bOrder.Reference
                    tOrder.Info = bOrder.Info
                    tOrder.OrderLines = New List(Of OrderLine)
                    For Each bLine As Bo.OrderLine In bOrder.OrderLines
                        Dim alts As List(Of Alternative) = Nothing
                        Dim str As String
                        If setup.AlternativesInPlInfo Then
                            str = bLine.PLInfo
                        Else
                            str = bLine.Info
                        End If
                        If Not String.IsNullOrEmpty(str) Then
                            alts = New List(Of Alternative)
                            ' Each text line is matched first against the article's own
                            ' alternatives, then against its main group's. The text must equal
                            ' what ReceiveOrder and ReceivePayment write: the name alone, or the
                            ' name followed by " (", the price change and " kr)" when the change
                            ' is non-zero, e.g. "Extra (5 kr)". The price is formatted with the
                            ' current culture, so writer and reader must share it.
                            Dim lns As String() = Split(str, vbNewLine)
                            For Each ln As String In lns
                                For Each bAlt As Bo.ArticleAlternative In bLine.Article.Alternatives
                                    If bAlt.PriceChange <> 0 Then
                                        If ln = bAlt.Alternative & " (" & bAlt.PriceChange & " kr)" Then
                                            ' Only the id and its owner are filled in; the client
                                            ' already has names and prices from SendAlternatives.
                                            alts.Add(New Alternative(bAlt.ID, Nothing, 0, bLine.Article.ID, 0))
                                            Exit For
                                        End If
                                    Else
                                        If ln = bAlt.Alternative Then
                                            alts.Add(New Alternative(bAlt.ID, Nothing, 0, bLine.Article.ID, 0))
                                            Exit For
                                        End If
                                    End If
                                Next
                                For Each bAlt As Bo.ArticleGroupAlternative In bLine.Article.MainGroup.Alternatives
                                    If bAlt.PriceChange <> 0 Then
                                        If ln = bAlt.Alternative & " (" & bAlt.PriceChange & " kr)" Then
                                            alts.Add(New Alternative(bAlt.ID, Nothing, 0, 0, bLine.Article.MainGroup.ID))
                                            Exit For
                                        End If
                                    Else
                                        If ln = bAlt.Alternative Then
                                            alts.Add(New Alternative(bAlt.ID, Nothing, 0, 0, bLine.Article.MainGroup.ID))
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                        End If
                        ' Info is cleaned separately. A matched alternative is removed only when
                        ' followed by a newline, which ReceiveOrder and ReceivePayment append
                        ' after each one.
                        Dim info As String = bLine.Info
                        If Not String.IsNullOrEmpty(info) Then
                            For Each alt As Bo.ArticleAlternative In bLine.Article.Alternatives
                                If alt.PriceChange <> 0 Then
                                    info = info.Replace(alt.Alternative & " (" & alt.PriceChange & " kr)" & ControlChars.NewLine, String.Empty)
                                Else
                                    info = info.Replace(alt.Alternative & ControlChars.NewLine, String.Empty)
                                End If
                            Next
                            For Each alt As Bo.ArticleGroupAlternative In bLine.Article.MainGroup.Alternatives
                                If alt.PriceChange <> 0 Then
                                    info = info.Replace(alt.Alternative & " (" & alt.PriceChange & " kr)" & ControlChars.NewLine, String.Empty)
                                Else
                                    info = info.Replace(alt.Alternative & ControlChars.NewLine, String.Empty)
                                End If
                            Next
                        End If
                        tOrder.OrderLines.Add(New OrderLine(bLine.ID, bLine.Article.ID, bLine.Count, bLine.OrderLineRule.ID, bLine.Amount, alts, info))
                    Next
                    Dim tOrderxmlS As New XmlSerializer(tOrder.GetType())
                    Dim stream As New MemoryStream
                    tOrderxmlS.Serialize(stream, tOrder, xmlNS)
                    Try
                        WriteToTCP(stream, netStream, 1, 11, 0, key, FrameId)
                    Catch ex As Exception
                    End Try
                Else
                    ' An order found by the query but no longer of type None is reported as
                    ' settled.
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
    ''' Adds lines to the open order of the cash customer with the sent Reference, and creates that
    ''' order when none exists. Only lines with OrderlineId 0 are added and existing ones are
    ''' ignored, so the client can send the whole order each time. Every rejection returns before
    ''' Save. The reply is result 0 for a newly created order, or result 4 with the Added_to_table
    ''' text when lines were appended to an existing order.
    ''' </summary>
    Private Sub ReceiveOrder(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 10) Then Exit Sub
            If Not LoggedIn(netStream, key, FrameId, 10) Then Exit Sub

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(Order))
            Dim order As Order = xmlS.Deserialize(New StringReader(DataString))

            Dim setup As New Bo.Setup
            Dim bOrder As New Bo.Order
            bOrder.Customer.CustomerNo = setup.CashCustomer

            Dim newOrder As Boolean = True
            ' The flag is cleared when no matching order exists, so after this block newOrder is
            ' True only when an existing open order was fetched. That case later gets the
            ' Added_to_table reply.
            If Not bOrder.Fetch("OrderType=0 and CustomerID=" & bOrder.Customer.ID & " and Reference='" & Replace(order.Reference, "'", "''") & "'") Then
                bOrder.Employee.ID = order.EmployeeId
                bOrder.Reference = order.Reference

                ' The department is taken from the customer, otherwise from the employee,
                ' otherwise from the setup. If none is above 0, the order keeps its default.
                If bOrder.Customer.Department.ID > 0 Then
                    bOrder.Department.ID = bOrder.Customer.Department.ID
                ElseIf bOrder.Employee.Department.ID > 0 Then
                    bOrder.Department.ID = bOrder.Employee.Department.ID
                ElseIf setup.Department.ID > 0 Then
                    bOrder.Department.ID = setup.Department.ID
                End If
                newOrder = False
            End If
            ' Order-level text is appended to existing text on a new line instead of replacing it.
            If Not String.IsNullOrEmpty(order.Info) Then
                If String.IsNullOrEmpty(bOrder.Info) Then
                    bOrder.Info = order.Info
                Else
                    If bOrder.Info.EndsWith(ControlChars.NewLine) Then
                        bOrder.Info &= order.Info
                    Else
                        bOrder.Info &= ControlChars.NewLine & order.Info
                    End If
                End If
            End If
            For Each line In order.OrderLines
                If line.OrderlineId = 0 Then
                    'New Line
                    Dim bLine As Bo.OrderLine = bOrder.OrderLines.AddNew
                    Try
                        ' Setting ArticleNo binds the article to the line. An unknown ArticleId
                        ' throws here and is reported with result 1.
                        bLine.ArticleNo = New Bo.Article(line.ArticleId).ArticleNo
                    Catch ex As Exception
                        WriteErrorToTcp(ex.Message, netStream, 1, 10, 1, key, FrameId)
                        Exit Sub
                    End Try
                    bLine.Employee.ID = order.EmployeeId
                    bLine.Count = line.Count
                    ' The client's amount is used only when the article has no price of its own.
                    If bLine.Price = 0 Then
                        bLine.Amount = line.Amount
                    End If
                    bLine.OrderLineRule.ID = line.RuleId
                    ' Line text is stored with a trailing newline, the same form in which
                    ' alternative lines are stored.
                    If Not String.IsNullOrEmpty(line.Info) Then
                        If line.Info.EndsWith(ControlChars.NewLine) Then
                            bLine.Info = line.Info
                        Else
                            bLine.Info = line.Info & ControlChars.NewLine
                        End If
                    End If
                    If line.Alternatives IsNot Nothing AndAlso line.Alternatives.Count > 0 Then
                        Dim strAlts As String = Nothing
                        For Each alt As Alternative In line.Alternatives
                            Dim str As String = Nothing
                            ' An alternative must be either group-level (ArticleId 0, CategoryId
                            ' above 0), looked up in the article's main group, or article-level
                            ' (ArticleId set, CategoryId 0), looked up on the article. Any other
                            ' combination is rejected. The client's price must equal the stored
                            ' price change, and a non-zero change is added to the line price.
                            If alt.ArticleId = 0 Then
                                If alt.CategoryId > 0 Then
                                    For Each gAlt In bLine.Article.MainGroup.Alternatives
                                        If gAlt.ID = alt.Id Then
                                            If gAlt.PriceChange <> alt.PriceAdjustment Then
                                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", alt.PriceAdjustment), netStream, 1, 10, 1, key, FrameId)
                                                Exit Sub
                                            End If
                                            If gAlt.PriceChange <> 0 Then
                                                str = gAlt.Alternative & " (" & gAlt.PriceChange & " kr)"
                                                bLine.Price += gAlt.PriceChange
                                            Else
                                                str = gAlt.Alternative
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Else
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", alt.Name), netStream, 1, 10, 1, key, FrameId)
                                    Exit Sub
                                End If
                            Else
                                If alt.CategoryId = 0 Then
                                    For Each gAlt In bLine.Article.Alternatives
                                        If gAlt.ID = alt.Id Then
                                            If gAlt.PriceChange <> alt.PriceAdjustment Then
                                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", alt.PriceAdjustment), netStream, 1, 10, 1, key, FrameId)
                                                Exit Sub
                                            End If
                                            If gAlt.PriceChange <> 0 Then
                                                str = gAlt.Alternative & " (" & gAlt.PriceChange & " kr)"
                                                bLine.Price += gAlt.PriceChange
                                            Else
                                                str = gAlt.Alternative
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Else
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", alt.Name), netStream, 1, 10, 1, key, FrameId)
                                    Exit Sub
                                End If
                            End If
                            ' Reached when no stored alternative with this id was found where its
                            ' ids say it belongs.
                            If String.IsNullOrEmpty(str) Then
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", alt.Name), netStream, 1, 10, 1, key, FrameId)
                                Exit Sub
                            End If
                            ' For example, one alternative priced 5 and one free one give "Extra
                            ' (5 kr)", a newline, "Plain" and a newline, and the line price rises
                            ' by 5.
                            strAlts &= str & ControlChars.NewLine
                        Next
                        If setup.AlternativesInPlInfo Then
                            bLine.PLInfo = strAlts
                        Else
                            bLine.Info = strAlts
                        End If
                    End If
                End If
            Next
            ' IsValid gates the save; if it fails, its Error text is returned with result 1.
            If bOrder.IsValid Then
                Try
                    bOrder.Save()
                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 10, 2, key, FrameId)
                    Exit Sub
                End Try
                Try
                    ' Constructing PrintPickingList performs the print, and the object is not
                    ' kept. A print failure leaves the order saved and is reported with result 4.
                    If setup.PickingListWhenParked Then
                        Dim print As New Bo.PrintPickingList(bOrder, True)
                    End If
                Catch ex As Exception
                    WriteErrorToTcp(GetLocalizedString("Pickinglist_not_printed", key), netStream, 1, 10, 4, key, FrameId)
                    Exit Sub
                End Try
                If newOrder Then
                    WriteToTCP(New MemoryStream(Encoding.UTF8.GetBytes(String.Format(GetLocalizedString("Added_to_table", key), order.OrderLines.Count, bOrder.OrderLines.Count))), netStream, 1, 10, 4, key, FrameId)
                Else
                    WriteToTCP(New MemoryStream, netStream, 1, 10, 0, key, FrameId)
                End If
            Else
                WriteErrorToTcp(bOrder.Error, netStream, 1, 10, 1, key, FrameId)
            End If
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 10, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Settles an order as a cash sale. Order Id -1337 means the client is paying lines that were
    ''' never parked: a new order is built from them, and its computed amount must equal the
    ''' client's. Any other Id names an existing open order; if the client sends only some lines or
    ''' lower counts, those quantities are split off into a clone and only the clone is paid, while
    ''' the rest stays open. Payments are then checked against the amount, the difference below one
    ''' coin is booked as rounding, and the order is saved and printed.
    ''' </summary>
    Private Sub ReceivePayment(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 20) Then Exit Sub
            If Not LoggedIn(netStream, key, FrameId, 20) Then Exit Sub

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(Order))
            Dim order As Order = xmlS.Deserialize(New StringReader(DataString))

            Dim bOrder As Bo.Order = Nothing
            Dim newOrder As Bo.Order = Nothing
            If order.Id = -1337 Then
                'New Order
                For Each line In order.OrderLines
                    ' A new order may contain only new lines.
                    If line.OrderlineId > 0 Then
                        WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "OrderLineId", line.OrderlineId), netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                    End If
                Next

                Dim setup As New Bo.Setup
                newOrder = New Bo.Order
                newOrder.Customer.CustomerNo = setup.CashCustomer
                newOrder.Employee.ID = order.EmployeeId

                If newOrder.Customer.Department.ID > 0 Then
                    newOrder.Department.ID = newOrder.Customer.Department.ID
                ElseIf newOrder.Employee.Department.ID > 0 Then
                    newOrder.Department.ID = newOrder.Employee.Department.ID
                ElseIf setup.Department.ID > 0 Then
                    newOrder.Department.ID = setup.Department.ID
                End If
                newOrder.Reference = order.Reference
                If Not String.IsNullOrEmpty(order.Info) Then
                    newOrder.Info = order.Info
                End If
                For Each line In order.OrderLines
                    'New Line
                    Dim newLine = newOrder.OrderLines.AddNew
                    Try
                        newLine.ArticleNo = New Bo.Article(line.ArticleId).ArticleNo
                    Catch ex As Exception
                        WriteErrorToTcp(ex.Message, netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                    End Try
                    newLine.Count = line.Count
                    If newLine.Price = 0 Then
                        newLine.Amount = line.Amount
                    End If
                    newLine.OrderLineRule.ID = line.RuleId
                    If Not String.IsNullOrEmpty(line.Info) Then
                        If line.Info.EndsWith(ControlChars.NewLine) Then
                            newLine.Info = line.Info
                        Else
                            newLine.Info = line.Info & ControlChars.NewLine
                        End If
                    End If
                    If line.Alternatives IsNot Nothing AndAlso line.Alternatives.Count > 0 Then
                        Dim strAlts As String = Nothing
                        For Each alt As Alternative In line.Alternatives
                            Dim str As String = Nothing
                            If alt.ArticleId = 0 Then
                                If alt.CategoryId > 0 Then
                                    For Each gAlt In newLine.Article.MainGroup.Alternatives
                                        If gAlt.ID = alt.Id Then
                                            If gAlt.PriceChange <> alt.PriceAdjustment Then
                                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", alt.PriceAdjustment), netStream, 1, 20, 1, key, FrameId)
                                                Exit Sub
                                            End If
                                            If gAlt.PriceChange <> 0 Then
                                                str = gAlt.Alternative & " (" & gAlt.PriceChange & " kr)"
                                                newLine.Price += gAlt.PriceChange
                                            Else
                                                str = gAlt.Alternative
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Else
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", alt.Name), netStream, 1, 20, 1, key, FrameId)
                                    Exit Sub
                                End If
                            Else
                                If alt.CategoryId = 0 Then
                                    For Each gAlt In newLine.Article.Alternatives
                                        If gAlt.ID = alt.Id Then
                                            If gAlt.PriceChange <> alt.PriceAdjustment Then
                                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative price", alt.PriceAdjustment), netStream, 1, 20, 1, key, FrameId)
                                                Exit Sub
                                            End If
                                            If gAlt.PriceChange <> 0 Then
                                                str = gAlt.Alternative & " (" & gAlt.PriceChange & " kr)"
                                                newLine.Price += gAlt.PriceChange
                                            Else
                                                str = gAlt.Alternative
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Else
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", alt.Name), netStream, 1, 20, 1, key, FrameId)
                                    Exit Sub
                                End If
                            End If
                            If String.IsNullOrEmpty(str) Then
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Alternative", alt.Name), netStream, 1, 20, 1, key, FrameId)
                                Exit Sub
                            End If
                            strAlts &= str & ControlChars.NewLine

                        Next
                        If setup.AlternativesInPlInfo Then
                            newLine.PLInfo = strAlts
                        Else
                            newLine.Info = strAlts
                        End If
                    End If
                Next
                ' The comparison is exact. Any difference between the client's total and the
                ' server's recomputed total, such as a price changed since the client loaded
                ' articles, rejects the payment.
                If order.Amount <> newOrder.Amount Then
                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Amount", "W: " & order.Amount & " /Altalio: " & newOrder.Amount), netStream, 1, 20, 1, key, FrameId)
                    Exit Sub
                End If
            Else
                'Existing Order
                bOrder = New Bo.Order(order.Id)
                If bOrder.ID = 0 Then
                    WriteErrorToTcp(GetLocalizedString("Order_not_found", key), netStream, 1, 20, 1, key, FrameId)
                    Exit Sub
                ElseIf bOrder.OrderType <> OrderType.None Then
                    WriteErrorToTcp(GetLocalizedString("Order_is_settled", key), netStream, 1, 20, 1, key, FrameId)
                    Exit Sub
                End If
                If Not String.IsNullOrEmpty(order.Info) Then
                    If String.IsNullOrEmpty(bOrder.Info) Then
                        bOrder.Info = order.Info
                    Else
                        If bOrder.Info.EndsWith(ControlChars.NewLine) Then
                            bOrder.Info &= order.Info
                        Else
                            bOrder.Info &= ControlChars.NewLine & order.Info
                        End If
                    End If
                End If
                If order.OrderLines IsNot Nothing AndAlso order.OrderLines.Count > 0 Then
                    Dim countChanged As Boolean = False
                    For Each Line In order.OrderLines
                        ' Each sent line must exist on the order and ask for between 0 and its
                        ' current count.
                        If Line.Count < 0 Then
                            WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", Line.Count), netStream, 1, 20, 1, key, FrameId)
                            Exit Sub
                        End If
                        Dim found As Boolean = False
                        For Each bLine As Bo.OrderLine In bOrder.OrderLines
                            If Line.OrderlineId = bLine.ID Then
                                found = True
                                If Line.Count <> bLine.Count Then countChanged = True
                                If Line.Count > bLine.Count Then
                                    WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", Line.Count), netStream, 1, 20, 1, key, FrameId)
                                    Exit Sub
                                End If
                            End If
                        Next
                        If Not found Then
                            WriteErrorToTcp(GetLocalizedString("Orderline_not_found", key), netStream, 1, 20, 1, key, FrameId)
                            Exit Sub
                        End If
                    Next
                    ' A split is needed when any count differs or fewer lines were sent than the
                    ' order has. Otherwise the whole order is being paid, and the client's amount
                    ' must then equal the order's.
                    If countChanged OrElse order.OrderLines.Count < bOrder.OrderLines.Count Then
                        ' Clone(False) gives an order without lines. Fully paid lines are moved
                        ' into it; for partly paid lines a copy with the paid count is added, and
                        ' the original keeps the remainder.
                        newOrder = bOrder.Clone(False)
                        For Each line In order.OrderLines
                            For Each bLine As Bo.OrderLine In bOrder.OrderLines
                                If line.OrderlineId = bLine.ID Then
                                    If line.Count = bLine.Count Then
                                        newOrder.OrderLines.Add(bLine)
                                        bLine.SetParent(newOrder)
                                        bOrder.SetDoNotCheckPickedLines(True)
                                        bOrder.OrderLines.DeleteItem(bOrder.OrderLines.IndexOf(bLine), True)
                                    Else
                                        Dim oldLine As Bo.OrderLine = bLine
                                        Dim newLine As Bo.OrderLine = bLine.Clone()
                                        newLine.Count = line.Count
                                        ' Picked quantity follows the split when the original has
                                        ' enough. With count 5 and 5 picked, paying 2 leaves 3 and
                                        ' 3 on the original and gives the clone 2 and 2. With only
                                        ' 1 picked, the clone gets 0 and the original keeps its 1.
                                        If oldLine.PickingListCount >= newLine.Count Then
                                            newLine.PickingListCount = newLine.Count
                                            oldLine.PickingListCount -= newLine.Count
                                        Else
                                            newLine.PickingListCount = 0
                                        End If
                                        newLine.SetParent(newOrder)
                                        newOrder.OrderLines.Add(newLine)
                                        oldLine.Count -= line.Count
                                    End If
                                End If
                            Next
                        Next
                    Else
                        If order.Amount <> bOrder.Amount Then
                            WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 20, 1, key, FrameId)
                            Exit Sub
                        End If
                        ' When the whole order is paid, bOrder is cleared so that only newOrder is
                        ' saved later.
                        newOrder = bOrder
                        bOrder = Nothing
                    End If
                Else
                    If order.Amount <> bOrder.Amount Then
                        WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                    End If
                    newOrder = bOrder
                    bOrder = Nothing
                End If
            End If
            ' Only cash and bank card payments are accepted; one unknown type rejects the whole
            ' request.
            For Each pmnt As Payment In order.Payments
                Select Case pmnt.PaymentType
                    Case PaymentTypeEnum.Cash, PaymentTypeEnum.BankCard
                        newOrder.CashPayments.Add(New Bo.CashPayment(pmnt.PaymentType, pmnt.Amount, newOrder))
                    Case Else
                        WriteErrorToTcp(GetLocalizedString("Unknown_payment_type", key), netStream, 1, 20, 1, key, FrameId)
                        Exit Sub
                End Select
            Next
            ' excessAmount is what is still owed, negative when overpaid. It is split into rest, a
            ' whole number of smallest coins, and change, the part below one coin, which becomes a
            ' Rounding payment. With a smallest coin of 1 and an amount of 101.30: paying 101
            ' leaves 0.30, rest 0, change 0.30; paying 100 leaves 1.30, rest 1, rejected; paying
            ' 102 leaves -0.70, rest -1, change 0.30.
            Dim amount As Decimal = Math.Round(newOrder.Amount, 2, MidpointRounding.AwayFromZero)
            Dim excessAmount As Decimal = amount
            For Each cp As Bo.CashPayment In newOrder.CashPayments
                excessAmount -= cp.Amount
            Next
            Dim rest As Decimal
            ' When the sign differs from the amount, an exact half coin rounds towards zero. An
            ' overpayment of half a coin gives rest 0 and change -0.5, while an underpayment of
            ' half a coin rounds up to a whole coin and is rejected.
            If Math.Sign(excessAmount) <> Math.Sign(amount) Then
                rest = RoundMidpointTowardsZero(excessAmount / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
            Else
                rest = Decimal.Round(excessAmount / RegionalInfo.SmallestCoin, 0, MidpointRounding.AwayFromZero) * RegionalInfo.SmallestCoin
            End If
            Dim change As Decimal = excessAmount - rest
            ' Only a positive rest rejects; a negative rest, overpaid by whole coins, is accepted.
            If rest > 0 Then
                WriteErrorToTcp(GetLocalizedString("Not_enough_payed", key), netStream, 1, 20, 1, key, FrameId)
                Exit Sub
            End If
            If change <> 0 Then
                newOrder.CashPayments.Add(New Bo.CashPayment(PaymentTypeEnum.Rounding, change, newOrder))
            End If
            ' Settling sets the type to Cash and stamps invoice and due dates with the current
            ' time. The SelviFen group comes from the service settings, not from the client.
            newOrder.SetOrderType(OrderType.Cash)
            newOrder.InvoiceDate = Date.Now
            newOrder.DueDate = Date.Now
            newOrder.SelviFenGroup.ID = My.Settings.SelvifenGroupId
            If newOrder.IsValid Then
                Try
                    ' After a split, the reduced original is saved before the paid order. If
                    ' saving the paid order then fails, the reduced original stays saved.
                    If bOrder IsNot Nothing Then
                        bOrder.AcceptChanges()
                    End If
                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 20, 2, key, FrameId)
                    Exit Sub
                End Try
                Try
                    newOrder.Save()
                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 20, 2, key, FrameId)
                    Exit Sub
                End Try
                Dim setup As New Bo.Setup
                ' Picking lists are printed only for orders created by this request; parked orders
                ' went through ReceiveOrder, which prints when it saves.
                If order.Id = -1337 Then
                    Try
                        If setup.PickingListWhenParked Then
                            Dim pp As New Bo.PrintPickingList(newOrder, True)
                        End If
                    Catch ex As Exception
                        WriteErrorToTcp(GetLocalizedString("Pickinglist_not_printed", key), netStream, 1, 20, 4, key, FrameId)
                        Exit Sub
                    End Try
                End If
                Try
                    Dim prn As New Bo.PrintCashOrder()
                    prn.Order = newOrder
                    ' A receipt failure returns result 4 after the order is already saved, and the
                    ' cash log entry is then skipped too.
                    If order.Receipt Then
                        Try
                            prn.Print(setup.CashPrinter, False)
                        Catch ex As Exception
                            WriteErrorToTcp(GetLocalizedString("Receipt_not_printed", key), netStream, 1, 20, 4, key, FrameId)
                            Exit Sub
                        End Try
                    End If
                    ' Failures in the cash log are swallowed so the success reply is still sent.
                    prn.PrintCashLog(LogTypeEnum.ParkOnRoomSettleOrder)
                Catch ex As Exception
                End Try
                WriteToTCP(New MemoryStream, netStream, 1, 20, 0, key, FrameId)
            Else
                WriteErrorToTcp(newOrder.Error, netStream, 1, 20, 1, key, FrameId)
            End If
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 20, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Moves lines or partial quantities of an open order under the Reference sent by the client,
    ''' with the same split rules as ReceivePayment but without payment. When everything moves, the
    ''' order itself is renamed. If another open order of the same customer already has the target
    ''' Reference, the lines are merged into it and the moved-out order is deleted. Otherwise the
    ''' moved-out order is saved as its own open order.
    ''' </summary>
    Private Sub SplitOrder(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 30) Then Exit Sub
            If Not LoggedIn(netStream, key, FrameId, 30) Then Exit Sub

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(Order))
            Dim order As Order = xmlS.Deserialize(New StringReader(DataString))
            Dim existingOrder As New Bo.Order(order.Id)
            If existingOrder.ID = 0 Then
                WriteErrorToTcp(GetLocalizedString("Order_not_found", key), netStream, 1, 30, 1, key, FrameId)
                Exit Sub
            ElseIf existingOrder.OrderType <> OrderType.None Then
                WriteErrorToTcp(GetLocalizedString("Order_is_settled", key), netStream, 1, 30, 1, key, FrameId)
                Exit Sub
            End If
            Dim newOrder As Bo.Order = Nothing
            If order.OrderLines IsNot Nothing AndAlso order.OrderLines.Count > 0 Then
                Dim countChanged As Boolean = False
                For Each Line In order.OrderLines
                    If Line.Count < 0 Then
                        WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", Line.Count), netStream, 1, 30, 1, key, FrameId)
                        Exit Sub
                    End If
                    Dim found As Boolean = False
                    For Each bLine As Bo.OrderLine In existingOrder.OrderLines
                        If Line.OrderlineId = bLine.ID Then
                            found = True
                            If Line.Count <> bLine.Count Then countChanged = True
                            If Line.Count > bLine.Count Then
                                WriteErrorToTcp(String.Format(GetLocalizedString("Illegal_Value", key), "Count", Line.Count), netStream, 1, 30, 1, key, FrameId)
                                Exit Sub
                            End If
                        End If
                    Next
                    If Not found Then
                        WriteErrorToTcp(GetLocalizedString("Orderline_not_found", key), netStream, 1, 30, 1, key, FrameId)
                        Exit Sub
                    End If
                Next
                If countChanged OrElse order.OrderLines.Count < existingOrder.OrderLines.Count Then
                    newOrder = existingOrder.Clone(False)
                    For Each line In order.OrderLines
                        For Each bLine As Bo.OrderLine In existingOrder.OrderLines
                            If line.OrderlineId = bLine.ID Then
                                If line.Count = bLine.Count Then
                                    newOrder.OrderLines.Add(bLine)
                                    bLine.SetParent(newOrder)
                                    existingOrder.SetDoNotCheckPickedLines(True)
                                    existingOrder.OrderLines.DeleteItem(existingOrder.OrderLines.IndexOf(bLine), True)
                                Else
                                    Dim oldLine As Bo.OrderLine = bLine
                                    Dim newLine As Bo.OrderLine = bLine.Clone()
                                    newLine.Count = line.Count
                                    If oldLine.PickingListCount >= newLine.Count Then
                                        newLine.PickingListCount = newLine.Count
                                        oldLine.PickingListCount -= newLine.Count
                                    Else
                                        newLine.PickingListCount = 0
                                    End If
                                    newLine.SetParent(newOrder)
                                    newOrder.OrderLines.Add(newLine)
                                    oldLine.Count -= line.Count
                                End If
                            End If
                        Next
                    Next
                Else
                    If order.Amount <> existingOrder.Amount Then
                        WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 30, 1, key, FrameId)
                        Exit Sub
                    End If
                    newOrder = existingOrder
                End If
            Else
                If order.Amount <> existingOrder.Amount Then
                    WriteErrorToTcp(GetLocalizedString("Order_changed", key), netStream, 1, 30, 1, key, FrameId)
                    Exit Sub
                End If
                newOrder = existingOrder
            End If
            ' The reference is set on whichever order holds the moved lines; when nothing was
            ' split, this renames the whole order.
            newOrder.Reference = order.Reference
            If newOrder.IsValid Then
                ' Only a split produces a separate order, and then the reduced original is saved
                ' first.
                If Not Object.Equals(newOrder, existingOrder) Then
                    Try
                        existingOrder.AcceptChanges()
                    Catch ex As Exception
                        WriteErrorToTcp(ex.Message, netStream, 1, 30, 2, key, FrameId)
                        Exit Sub
                    End Try
                End If
                Try
                    Dim bOrder As New Bo.Order
                    ' The order holding the moved lines is excluded by id, so renaming it to its
                    ' own reference does not match itself.
                    If bOrder.Fetch("OrderType=0 and OrderId<>" & newOrder.ID & "and CustomerID=" & newOrder.Customer.ID & " and Reference='" & Replace(newOrder.Reference, "'", "''") & "'") Then
                        For Each line In newOrder.OrderLines
                            line.SetParent(bOrder)
                            bOrder.OrderLines.Add(line)
                        Next
                        bOrder.AcceptChanges()
                        ' The moved lines now belong to bOrder, so newOrder's list is emptied
                        ' before that order is deleted.
                        newOrder.OrderLines.Clear()
                        newOrder.Delete()
                    Else
                        newOrder.AcceptChanges()
                    End If
                Catch ex As Exception
                    WriteErrorToTcp(ex.Message, netStream, 1, 30, 2, key, FrameId)
                    Exit Sub
                End Try
                WriteToTCP(New MemoryStream, netStream, 1, 30, 0, key, FrameId)
            Else
                WriteErrorToTcp(newOrder.Error, netStream, 1, 30, 1, key, FrameId)
            End If
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 30, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Rounds to a whole number, sending exact halves towards zero: 2.5 gives 2, 2.6 gives 3, -2.5
    ''' gives -2 and -2.6 gives -3. The fraction is converted to Double only for the test against
    ''' plus or minus 0.5, and the result stays Decimal. The ByRef argument is not modified.
    ''' </summary>
    Private Shared Function RoundMidpointTowardsZero(ByRef d As Decimal) As Decimal
        Dim temp As Decimal
        ' Get the integer portion of the value. 
        Dim integerPortion As Decimal = Decimal.Truncate(d)
        temp = d - integerPortion
        If Convert.ToDouble(temp) > 0.5 OrElse Convert.ToDouble(temp) < -0.5 Then
            Return Decimal.Round(d, MidpointRounding.AwayFromZero)
        Else
            Return integerPortion
        End If
    End Function

    ''' <summary>
    ''' Sends the article ids marked as favourites by the logged-in employee. It checks the session
    ''' itself and replies with result 1, where LoggedIn would use result 2. The employee id comes
    ''' from the Login stored for the key, not from the request.
    ''' </summary>
    Private Sub SendFavourites(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 6) Then Exit Sub
            If Not mKeys.ContainsKey(key) Then
                WriteErrorToTcp(GetLocalizedString("User_not_logged_in", key), netStream, 1, 6, 1, key, FrameId)
                Exit Sub
            End If
            Dim EmployeeId As Integer = mKeys(key).ID
            Dim favourites As New List(Of Favourite)
            Dim con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim com As SqlClient.SqlCommand = con.CreateCommand
            com.CommandText = "Select ArticleId from FavouriteArticles where EmployeeId=@EmployeeId"
            com.Parameters.AddWithValue("EmployeeId", EmployeeId)
            con.Open()
            Dim reader As SqlClient.SqlDataReader = com.ExecuteReader
            If reader.HasRows Then
                While reader.Read()
                    If Not reader.IsDBNull(0) Then
                        favourites.Add(New Favourite(reader.GetInt32(0)))
                    End If
                End While
            End If
            reader.Close()
            con.Close()

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(favourites.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, favourites, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 6, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 6, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the three article group tables into one list and tags each entry with Level 1, 2 or
    ''' 3. Ids from different tables can coincide, so the client has to use Level together with Id.
    ''' Article.Category1 to Category3 refer to the same three levels.
    ''' </summary>
    Private Sub SendCategories(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 2) Then Exit Sub
            Dim categories As New List(Of Category)
            Dim groups1 As New SmartList(Of Bo.MainGroup)(True)
            For Each item In groups1
                categories.Add(New Category(item.ID, item.Name, 1))
            Next
            Dim groups2 As New SmartList(Of Bo.ArticleGroup2)(True)
            For Each item In groups2
                categories.Add(New Category(item.ID, item.Name, 2))
            Next
            Dim groups3 As New SmartList(Of Bo.ArticleGroup3)(True)
            For Each item In groups3
                categories.Add(New Category(item.ID, item.Name, 3))
            Next

            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(categories.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, categories, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 2, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 2, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Lists active employees for the login screen. Only whether a password exists is sent, never
    ''' the password itself.
    ''' </summary>
    Private Sub SendEmployees(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 1) Then Exit Sub
            Dim employees As New SmartList(Of Bo.Employee)(True)
            Dim lst As New List(Of User)
            For Each item In employees
                If item.EmploymentStatus = EmploymentStatusEnum.Active Then
                    lst.Add(New User(item.ID, item.Name, Not String.IsNullOrEmpty(item.Password)))
                End If
            Next
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(lst.GetType())
            Dim stream As New MemoryStream
            xmlS.Serialize(stream, lst, xmlNS)
            Try
                WriteToTCP(stream, netStream, 1, 1, 0, key, FrameId)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 1, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the request key to an employee. The checks run in this order: client Version present,
    ''' employee exists, is active, has an empty or exactly equal password, licence present, seat
    ''' free. Before the licence and seat checks, any session of the same employee or on the same
    ''' key is removed. Logging in again on another device therefore frees the old seat, and a login
    ''' refused at the licence or seat step still ends those sessions.
    ''' </summary>
    Private Sub SendLoginResult(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 50) Then Exit Sub
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(Login))
            Dim login As Login = xmlS.Deserialize(New StringReader(DataString))
            If login.Version Is Nothing Then
                ' Clients without a Version get Must_upgrade in their own Locale, since the key
                ' has no session yet whose locale GetLocalizedString could use.
                WriteErrorToTcp(My.Resources.LocalizedStrings.ResourceManager.GetString("Must_upgrade", Globalization.CultureInfo.GetCultureInfo(login.Locale)), netStream, 1, 50, 1, key, FrameId)
                Exit Sub
            End If
            Dim employee As New Bo.Employee(login.ID)
            If employee.ID > 0 Then
                If employee.EmploymentStatus = EmploymentStatusEnum.Active Then
                    If String.IsNullOrEmpty(employee.Password) OrElse String.Equals(employee.Password, login.Password) Then
                        Dim removeKeys As New List(Of Integer)
                        For Each kp As KeyValuePair(Of Integer, Login) In mKeys
                            If kp.Value.ID = employee.ID OrElse kp.Key = key Then
                                removeKeys.Add(kp.Key)
                            End If
                        Next
                        For Each k As Integer In removeKeys
                            mKeys.Remove(k)
                        Next
                        Dim setup As New Bo.Setup
                        If Not Bo.Setup.SharedALTALIOService Then
                            WriteErrorToTcp(GetLocalizedString("Missing_ALTALIOService_licence", key), netStream, 1, 50, 1, key, FrameId)
                            Exit Sub
                        End If
                        ' Seats are counted after the removals above. With 3 licensed waiters and
                        ' 2 other sessions, 3 > 2 admits the login; with 3 other sessions it is
                        ' refused.
                        If Bo.Setup.SharedWaiters > mKeys.Count Then
                            Dim result As New LoginResult(employee.ID, True, Not New Bo.SetupPrinting().DoNotPrintReceipt)
                            Dim xmlRS As New XmlSerializer(GetType(LoginResult))
                            Dim stream As New MemoryStream
                            xmlRS.Serialize(stream, result, xmlNS)
                            Try
                                WriteToTCP(stream, netStream, 1, 50, 0, key, FrameId)
                                ' The session is recorded only after the reply was written; if the
                                ' write throws, the key stays logged out.
                                mKeys.Item(key) = login
                            Catch ex As Exception
                            End Try
                        Else
                            Dim users As New List(Of String)
                            For Each lgn In mKeys.Values
                                users.Add(New Bo.Employee(lgn.ID).Name)
                            Next
                            ' The refusal lists the licence count, the current session count and
                            ' the names of the logged-in employees.
                            WriteErrorToTcp(String.Format(GetLocalizedString("No_more_users", key), Bo.Setup.SharedWaiters, mKeys.Count, Join(users.ToArray(), ", ")), netStream, 1, 50, 1, key, FrameId)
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
    ''' Removes the session without any check, so an unknown key also gets a success reply. Cached
    ''' replies and delivered-message history for the key stay in place.
    ''' </summary>
    Private Sub Logout(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal FrameId As Integer)
        mKeys.Remove(key)
        Try
            WriteToTCP(New MemoryStream, netStream, 1, 51, 0, key, FrameId)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prints a free-text message for a reference on the picking-list printer. The order object is
    ''' never saved; it only carries the Reference to PrintMessage. No login is required.
    ''' </summary>
    Private Sub ReceiveWaiterMessage(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            If Not ConnectionStringOK(netStream, key, FrameId, 40) Then Exit Sub
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(WaiterMessage))
            Dim waiterMessage As WaiterMessage = xmlS.Deserialize(New StringReader(DataString))
            If String.IsNullOrEmpty(waiterMessage.Message) Then
                WriteErrorToTcp(GetLocalizedString("Empty_message", key), netStream, 1, 40, 1, key, FrameId)
                Exit Sub
            End If
            If String.IsNullOrEmpty(waiterMessage.Reference) Then
                WriteErrorToTcp(GetLocalizedString("Empty_reference", key), netStream, 1, 40, 1, key, FrameId)
                Exit Sub
            End If
            Dim order As New Bo.Order
            order.Reference = waiterMessage.Reference
            Dim setup As New Bo.Setup
            Bo.PrintPickingList.PrintMessage(order, waiterMessage.Message, setup.PickingListPrinter)
            WriteToTCP(New MemoryStream, netStream, 1, 40, 0, key, FrameId)
        Catch ex As Exception
            WriteErrorToTcp(ex.Message, netStream, 1, 40, 3, key, FrameId)
        End Try
    End Sub

    ''' <summary>
    ''' Replays the last reply recorded for this key and the requested command, with its original
    ''' result, key and frame id, so the client can recover a reply it did not receive. Because the
    ''' replay goes through WriteToTCP, it is cached again, and an empty success reply may come back
    ''' carrying a pending message instead.
    ''' </summary>
    Private Sub SendLastPacket(ByVal netStream As NetworkStream, ByVal key As Integer, ByVal DataString As String, ByVal FrameId As Integer)
        Try
            Dim xmlNS As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xmlS As New XmlSerializer(GetType(Resend))
            Dim resend As Resend = xmlS.Deserialize(New StringReader(DataString))
            Dim packets As Dictionary(Of Integer, LastPacket) = Nothing
            If mLastPackets.TryGetValue(key, packets) Then
                Dim packet As LastPacket = Nothing
                If packets.TryGetValue(resend.Command, packet) Then
                    WriteToTCP(New MemoryStream(packet.Data), netStream, packet.Application, packet.Command, packet.Result, packet.Key, packet.FrameId)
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
    ''' Looks the text up in the culture of the session's Locale; keys without a session use the
    ''' resource manager's default culture. GetCultureInfo throws on an unknown locale name, and the
    ''' calling handlers then answer with result 3.
    ''' </summary>
    Private Function GetLocalizedString(ByVal value As String, ByVal key As Integer) As String
        Dim login As Login = Nothing
        If mKeys.TryGetValue(key, login) Then
            Return My.Resources.LocalizedStrings.ResourceManager.GetString(value, Globalization.CultureInfo.GetCultureInfo(login.Locale))
        End If
        Return My.Resources.LocalizedStrings.ResourceManager.GetString(value)
    End Function

    ''' <summary>
    ''' Sends the text as the UTF-8 body of a reply with the given result. Everything is swallowed,
    ''' write failures included; a Nothing message makes GetBytes throw, so no reply is sent at all.
    ''' The command is narrowed to a byte, and every command number in use fits.
    ''' </summary>
    Private Sub WriteErrorToTcp(ByVal Message As String, ByVal netStream As NetworkStream, ByVal application As Byte, ByVal command As Integer, ByVal result As Byte, ByVal key As Integer, ByVal FrameId As Integer)
        Try
            Dim stream As New MemoryStream(Encoding.UTF8.GetBytes(Message))
            WriteToTCP(stream, netStream, application, CByte(command), result, key, FrameId)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Frames and sends one reply: the 19-byte header, then the whole body.
    ''' </summary>
    Private Sub WriteToTCP(ByVal stream As MemoryStream, ByVal netStream As NetworkStream, ByVal application As Byte, ByVal command As Byte, ByVal result As Byte, ByVal key As Integer, ByVal FrameId As Integer)
        ' An empty success reply is used to deliver one queued message this key has not yet
        ' received, sent as result 4 with the message text as body. Only one message goes out per
        ' reply, in list order, so several pending messages need several replies.
        If stream.Length = 0 AndAlso result = 0 AndAlso mMessages.Count > 0 Then
            If Not mSentMessages.ContainsKey(key) Then
                mSentMessages(key) = New List(Of Integer)
            End If
            For Each msg As Message In mMessages
                If Not mSentMessages(key).Contains(msg.ID) Then
                    mSentMessages(key).Add(msg.ID)
                    stream = New MemoryStream(Encoding.UTF8.GetBytes(msg.Message))
                    result = 4
                    Exit For
                End If
            Next
        End If
        ' The reply is cached after any message substitution, so SendLastPacket repeats exactly
        ' what was sent. Caching errors are swallowed so they cannot block the send.
        Try
            Dim packet As New LastPacket
            packet.Application = application
            packet.Command = command
            packet.Result = result
            packet.Key = key
            packet.FrameId = FrameId
            packet.Data = stream.ToArray()
            Dim packets As Dictionary(Of Integer, LastPacket) = Nothing
            If mLastPackets.TryGetValue(key, packets) Then
                packets(command) = packet
            Else
                mLastPackets(key) = New Dictionary(Of Integer, LastPacket)
                mLastPackets(key)(command) = packet
            End If
        Catch ex As Exception
        End Try
        Dim header(18) As Byte
        ' Fixed four-byte reply marker, followed by application, command and result in one byte
        ' each.
        header(0) = 80
        header(1) = 67
        header(2) = 75
        header(3) = 2
        header(4) = application
        header(5) = command
        header(6) = result
        ' Integers are written little-endian whatever the host byte order, matching how requests
        ' are read.
        Array.Copy(BitConverter.GetBytes(key), 0, header, 7, 4)
        If Not BitConverter.IsLittleEndian Then
            Array.Reverse(header, 7, 4)
        End If
        Array.Copy(BitConverter.GetBytes(FrameId), 0, header, 11, 4)
        If Not BitConverter.IsLittleEndian Then
            Array.Reverse(header, 11, 4)
        End If
        ' The length is that of the whole MemoryStream regardless of its position, and ToArray
        ' below likewise sends all of it.
        Array.Copy(BitConverter.GetBytes(CInt(stream.Length)), 0, header, 15, 4)
        If Not BitConverter.IsLittleEndian Then
            Array.Reverse(header, 15, 4)
        End If
        ' Header and body are written separately. On a broken connection the write throws, and
        ' most callers swallow that.
        netStream.Write(header, 0, 19)
        netStream.Write(stream.ToArray(), 0, CInt(stream.Length))
    End Sub

    ''' <summary>
    ''' Closes the UDP client only; the TCP listener stays up unless EndListen is called.
    ''' disposedValue makes repeated calls do nothing further.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing AndAlso UdpClient IsNot Nothing Then
                UdpClient.Close()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
