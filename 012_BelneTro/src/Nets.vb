' Runs a TCP server that handles one framed request per connection. Each frame is a 24-byte binary
' header followed by an XML body, and each request gets a framed XML response. Listen binds the
' port and arms a single asynchronous accept. DoAcceptTcpClientCallback reads the header and body
' of one connection, dispatches on the Message ID (check list, lock, unlock, bonus card, amount
' query, payment, receipts), then re-arms the accept in its Finally. Connections are therefore
' served one after another until EndListen stops the listener. Responses are built with an
' XmlWriter into a MemoryStream and sent by WriteToTCP, which copies fields from the request
' header. Locks and bonus card numbers exist only in this instance's two in-memory collections,
' which every connection shares.
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Xml
Imports PELLANOR
Imports System.Web
Imports DRANEVEX
Imports Newtonsoft.Json
Imports System.IO

''' <summary>
''' Owns the listener socket and the in-memory lock and bonus state. One instance serves every
''' connection, so state written by one request is seen by later requests on other connections.
''' </summary>
Public Class Nets

    ''' <summary>
    ''' Created by Listen. EndListen reads it to stop, and the callback's Finally reads it to decide
    ''' whether to accept again.
    ''' </summary>
    Private TcpListener As TcpListener
    ''' <summary>
    ''' Fixed port used for every Listen call; nothing in this class changes it.
    ''' </summary>
    Private mPort As Int32 = 8777
    ''' <summary>
    ''' Check IDs currently locked. Lock adds an ID only if absent, so an ID appears at most once.
    ''' UnLock removes it, and so does Pay when it carries UnLock="True". The list is not persisted,
    ''' so locks vanish when the instance goes away.
    ''' </summary>
    Dim mLocked As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Bonus card number per check ID, written by the Bonus request. A second Bonus for the same
    ''' check overwrites the earlier number.
    ''' </summary>
    Dim mBonus As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Must run before any connection can be served; it binds every local interface on mPort and
    ''' arms the first accept.
    ''' </summary>
    Public Sub Listen()

        ' Start sits outside the Try, so a failure to bind, such as the port already in use,
        ' propagates to the caller instead of being logged here.
        TcpListener = New TcpListener(New IPEndPoint(IPAddress.Any, mPort))

        ' Start listening
        TcpListener.Start()

        ' Asynchronously accept the next connection request.
        Try
            ' Only one accept is pending at a time. The next one is armed in the callback's
            ' Finally, so a second client waits until the current connection has been handled.
            TcpListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), TcpListener)
            EventLog.WriteEntry("ALTALIO Service", "Nets: Listening on port " & mPort)
        Catch ex As SocketException
            EventLog.WriteEntry("ALTALIO Service", "Nets: SocketException no. " & ex.SocketErrorCode & " when listening on port " & mPort)
        Catch ex As ObjectDisposedException
            EventLog.WriteEntry("ALTALIO Service", "Nets: ObjectDisposed error when listening on port " & mPort)
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "Nets: Error listening on port " & mPort)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing if Listen was never called. Stopping makes the pending accept complete with an
    ''' exception inside the callback, where the Finally sees the unbound socket and does not
    ''' re-arm.
    ''' </summary>
    Public Sub EndListen()
        If TcpListener IsNot Nothing Then
            TcpListener.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Handles exactly one connection and one request. It reads the fixed header, reads the body
    ''' whose length the header gives, parses it as XML, builds the reply for the Message ID and
    ''' closes the connection. Every early exit closes the stream and client. Any exception is
    ''' logged by the outer Catch, and the Finally always tries to arm the next accept.
    ''' </summary>
    Private Sub DoAcceptTcpClientCallback(ByVal ar As IAsyncResult)

        Try

            EventLog.WriteEntry("ALTALIO Service", "Incoming Nets connection...")

            ' The listener was passed as the state object to BeginAcceptTcpClient, so casting
            ' AsyncState gives it back to finish the accept.
            Dim tcpClient As TcpClient = CType(ar.AsyncState, TcpListener).EndAcceptTcpClient(ar)
            Dim tcpStream As NetworkStream = tcpClient.GetStream()

            If tcpStream.CanRead Then
                ' Holds the 24-byte request header. It is kept after the body is read because
                ' WriteToTCP copies bytes 8 to 11 and 16 to 19 from it into the response header.
                Dim myReadBuffer(23) As Byte
                ' Incomming message may be larger than the buffer size.  
                tcpStream.ReadTimeout = 10000
                ' Read may return fewer bytes than asked, so the header is gathered in a loop that
                ' advances the write offset by what each call delivered.
                Dim receivedTotal As Integer = 0
                Dim receivedNow As Integer = 0
                Dim bytesToReceive As Integer = 24
                ' Start of the ten-second overall budget for the header; the ReadTimeout above
                ' only limits a single blocking Read, which throws to the outer Catch when it
                ' expires.
                Dim receiveStart As DateTime = Now
                Do While receivedTotal < bytesToReceive
                    ' A Read that returns zero (peer closed) leaves the total unchanged, so the
                    ' loop only ends through the ten-second check below.
                    receivedNow = tcpStream.Read(myReadBuffer, receivedTotal, bytesToReceive - receivedTotal)
                    receivedTotal += receivedNow
                    ' Checked after each Read. Once ten seconds have passed with the header still
                    ' incomplete, the connection is dropped without a reply.
                    If Now > receiveStart.AddSeconds(10) Then
                        EventLog.WriteEntry("ALTALIO Service", "Header to short: " & receivedTotal)
                        tcpStream.Close()
                        tcpClient.Close()
                        Exit Sub
                    End If
                Loop


                ' BitConverter.ToString renders bytes as upper-case hex pairs joined by hyphens,
                ' so this tests that the first three header bytes are all F1. Anything else is
                ' logged as an illegal header and closed.
                If BitConverter.ToString(myReadBuffer, 0, 3) = "F1-F1-F1" Then

                    EventLog.WriteEntry("ALTALIO Service", "Request received: " & BitConverter.ToString(myReadBuffer))

                    ' Header byte 3 is the message type. Only 8 is treated as a request to answer,
                    ' and WriteToTCP answers with type 9. Any other type is just logged and the
                    ' connection closed without a reply.
                    If myReadBuffer(3) = 8 Then
                        receivedTotal = 0
                        receivedNow = 0
                        ' Body length is the big-endian 32-bit value in header bytes 20 to 23. For
                        ' example bytes 00 00 01 2C give 0 + 0 + 256 + 44 = 300 bytes to read.
                        bytesToReceive = myReadBuffer(20) * &H1000000 + myReadBuffer(21) * &H10000 + myReadBuffer(22) * &H100 + myReadBuffer(23)
                        EventLog.WriteEntry("ALTALIO Service", "BytesToReceive: " & bytesToReceive)

                        ' Sized exactly to the announced length. A length of 0 gives an empty
                        ' array, the read loop is skipped, and the empty string then fails LoadXml
                        ' and ends in the malformed-XML branch.
                        Dim myReadBuffer2(bytesToReceive - 1) As Byte
                        ' The body gets its own fresh ten-second budget, measured from the end of
                        ' the header.
                        receiveStart = Now

                        Do While receivedTotal < bytesToReceive
                            receivedNow = tcpStream.Read(myReadBuffer2, receivedTotal, bytesToReceive - receivedTotal)
                            receivedTotal += receivedNow
                            If Now > receiveStart.AddSeconds(10) Then
                                EventLog.WriteEntry("ALTALIO Service", "Timeout: Bytes Received: " & receivedTotal)
                                tcpStream.Close()
                                tcpClient.Close()
                                Exit Sub
                            End If
                        Loop

                        Dim xmlDoc As New XmlDocument
                        ' The body is decoded as UTF-8 before parsing; the whole text is logged so
                        ' failed requests can be inspected.
                        Dim xmlString As String = Encoding.UTF8.GetString(myReadBuffer2)
                        EventLog.WriteEntry("ALTALIO Service", "XMl Received: " & xmlString)

                        Try
                            ' Parse failures are logged with the raw text and the connection is
                            ' dropped without sending an error frame.
                            xmlDoc.LoadXml(xmlString)
                        Catch ex As Exception
                            EventLog.WriteEntry("ALTALIO Service", "Malformed XML: " & ex.Message & vbCrLf & xmlString)
                            tcpStream.Close()
                            tcpClient.Close()
                            Exit Sub
                        End Try

                        ' The indexer returns the root only when it is named Message; any other
                        ' root yields Nothing and the request is dropped.
                        Dim messageNode As XmlElement = xmlDoc("Message")

                        If messageNode Is Nothing Then
                            EventLog.WriteEntry("ALTALIO Service", "Missing Message node: " & xmlString)
                            tcpStream.Close()
                            tcpClient.Close()
                            Exit Sub
                        End If

                        ' The next two checks send an error frame that echoes the request's ID
                        ' attribute. A Message without an ID attribute throws a
                        ' NullReferenceException here, which lands in the outer Catch with no
                        ' reply.
                        If String.IsNullOrEmpty(Database.CurrentDatabase) Then
                            WriteErrorToTcp("DB og server er ikke satt opp. Kjør 'Konfigurer ALTALIO Service'.", tcpStream, myReadBuffer, messageNode.Attributes("ID").Value)
                            tcpStream.Close()
                            tcpClient.Close()
                            Exit Sub
                        End If

                        Dim s As Setup = New Setup()

                        ' Refuses every request when the licence flag is off, still replying with
                        ' a proper error frame rather than silently closing.
                        If Not DRANEVEX.Setup.SharedALTALIOService Then
                            WriteErrorToTcp("Du har ikke aktivert ALTALIO Service i lisensen din.", tcpStream, myReadBuffer, messageNode.Attributes("ID").Value)
                            tcpStream.Close()
                            tcpClient.Close()
                            Exit Sub
                        End If

                        ' An ID that matches no Case writes nothing; execution falls through to
                        ' the closes after the Select, so the client gets no response.
                        Select Case messageNode.Attributes("ID").Value

                            Case "Checks"
                                ' Checks requests need Message/Data/User. A missing element drops
                                ' the connection without a reply.
                                Dim dataNode As XmlElement = messageNode("Data")

                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim userNode As XmlElement = dataNode("User")

                                If userNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing User node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                ' Conditions collected here are joined with " and " into one text
                                ' passed to the SmartList constructor. They always start with the
                                ' open-order condition.
                                Dim filters As List(Of String) = New List(Of String)
                                filters.Add("Ordertype=0")

                                Dim loginAttr As XmlAttribute = userNode.Attributes("Login")
                                If loginAttr IsNot Nothing Then
                                    If Not String.IsNullOrEmpty(loginAttr.Value) Then
                                        Dim loginId As Integer
                                        ' An empty or missing Login adds no condition. A
                                        ' non-numeric Login adds 1=0, which can match no row, so
                                        ' the reply lists no checks instead of ignoring the bad
                                        ' value.
                                        If Integer.TryParse(loginAttr.Value, loginId) Then
                                            filters.Add("EmployeeId=" & loginId)
                                        Else
                                            filters.Add("1=0")
                                        End If
                                    End If
                                End If

                                Dim salesPointAttr As XmlAttribute = userNode.Attributes("SalesPoint")
                                If salesPointAttr IsNot Nothing Then
                                    If Not String.IsNullOrEmpty(salesPointAttr.Value) Then
                                        Dim salesPointId As Integer
                                        If Integer.TryParse(salesPointAttr.Value, salesPointId) Then
                                            ' Same rule as Login. isnull maps a missing group to
                                            ' 0, so SalesPoint="0" also matches orders with no
                                            ' group.
                                            filters.Add("isnull(SelviFenGroupId,0)=" & salesPointId)
                                        Else
                                            filters.Add("1=0")
                                        End If
                                    End If
                                End If

                                Dim tableAttr As XmlAttribute = userNode.Attributes("Table")
                                If tableAttr IsNot Nothing Then
                                    If Not String.IsNullOrEmpty(tableAttr.Value) Then
                                        ' Matches the value anywhere inside Reference. Single
                                        ' quotes are doubled so the value stays inside the string
                                        ' literal; for example Login="7" with Table="A1" gives
                                        ' "Ordertype=0 and EmployeeId=7 and Reference like
                                        ' '%A1%'".
                                        filters.Add("Reference like '%" & tableAttr.Value.Replace("'", "''") & "%'")
                                    End If
                                End If

                                Dim orders As SmartList(Of Order) = New SmartList(Of Order)(Join(filters.ToArray(), " and "))

                                Dim search As XmlAttribute = dataNode.Attributes("SearchOrder")
                                If search IsNot Nothing Then

                                    ' Only the three named sort keys are applied, each ascending.
                                    ' A missing or unknown SearchOrder leaves the list in the
                                    ' order SmartList loaded it.
                                    Select Case search.Value

                                        Case "TableNumber"
                                            orders.ApplySort(orders.GetItemProperties(Nothing).Find("Reference", True), System.ComponentModel.ListSortDirection.Ascending)

                                        Case "CheckName"
                                            orders.ApplySort(orders.GetItemProperties(Nothing).Find("Customer.CustomerNo", True), System.ComponentModel.ListSortDirection.Ascending)

                                        Case "CheckNumber"
                                            orders.ApplySort(orders.GetItemProperties(Nothing).Find("ID", True), System.ComponentModel.ListSortDirection.Ascending)

                                    End Select

                                End If

                                ' Every response is built in memory first because the frame header
                                ' needs the body length before any body bytes go out.
                                Dim myOutputStream As New MemoryStream()
                                Dim xmlSettings As New XmlWriterSettings()
                                ' UTF8Encoding(False) writes no byte-order mark, so the body
                                ' starts directly with the XML declaration and its length matches
                                ' the text sent.
                                xmlSettings.Encoding = New UTF8Encoding(False)
                                Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Checks")
                                TW.WriteAttributeString("Direction", "Response")
                                ' Sender carries the running application's version so the peer can
                                ' tell which build answered.
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

                                ' Result 0 means success throughout this protocol; the failure
                                ' branches of the other requests write 1 with a Text attribute.
                                TW.WriteStartElement("Status")
                                TW.WriteAttributeString("Result", "0")
                                TW.WriteEndElement()

                                TW.WriteStartElement("Data")

                                ' One Check element per order; ChkID and ReceiptNro both carry the
                                ' order ID.
                                For Each checkOrder In orders
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", checkOrder.ID.ToString)
                                    TW.WriteAttributeString("ReceiptNro", checkOrder.ID.ToString)
                                    TW.WriteAttributeString("TransactionType", "0")

                                    ' Display text is limited to 15 characters. With no Reference
                                    ' it falls back to the ID and formatted amount, for example
                                    ' order 42 gives "42: " followed by the amount, cut at 15.
                                    If checkOrder.Reference <> String.Empty Then
                                        WriteAttribute(TW, "Text", Left(checkOrder.Reference, 15))
                                    Else
                                        TW.WriteAttributeString("Text", Left(checkOrder.ID.ToString & ": " & checkOrder.Amount.ToString("# ##0.00"), 15))
                                    End If

                                    ' Each cash payment's Amount includes its Tip, so Amount minus
                                    ' Tip is what counts against the order. Example: order 450.00
                                    ' with one payment of 200.00 including 20.00 tip leaves 450 -
                                    ' 180 = 270.00 due.
                                    Dim AmountDue As Decimal = checkOrder.Amount
                                    For Each item As CashPayment In checkOrder.CashPayments
                                        AmountDue -= item.Amount - item.Tip
                                    Next

                                    ' Amounts travel as whole hundredths, so 270.00 is sent as
                                    ' "27000". A negative result (overpaid) is sent negative here,
                                    ' unlike ChangeAmount and Pay.
                                    TW.WriteAttributeString("Amount", (AmountDue * 100).ToString("0"))
                                    TW.WriteEndElement()
                                Next

                                TW.WriteEndElement()

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                ' XmlWriter buffers output, so the flush must come before
                                ' WriteToTCP reads the stream length. Without it the header would
                                ' announce a short length and the body would be cut.
                                TW.Flush()
                                WriteToTCP(myOutputStream, tcpStream, myReadBuffer)
                                ' Closing the writer here also closes the MemoryStream it wraps,
                                ' so nothing may touch the stream after this point.
                                TW.Close()
                                myOutputStream.Dispose()

                            Case "Lock"
                                ' Lock, UnLock and Bonus all need Message/Data/Check with a ChkID
                                ' parsable as Integer. Any failure drops the connection without a
                                ' reply.
                                Dim dataNode As XmlElement = messageNode("Data")

                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkNode As XmlElement = dataNode("Check")

                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkIDAttr As XmlAttribute = checkNode.Attributes("ChkID")
                                Dim checkID As Integer

                                If checkIDAttr Is Nothing OrElse String.IsNullOrEmpty(checkIDAttr.Value) OrElse Not Integer.TryParse(checkIDAttr.Value, checkID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim myOutputStream As New MemoryStream()
                                Dim xmlSettings As New XmlWriterSettings()
                                xmlSettings.Encoding = New UTF8Encoding(False)
                                Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Lock")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

                                TW.WriteStartElement("Status")
                                ' An already locked check is refused with Result 1 and no Data, so
                                ' two clients cannot both hold the same check.
                                If mLocked.Contains(checkID) Then
                                    TW.WriteAttributeString("Result", "1")
                                    WriteAttribute(TW, "Text", "Ordren er låst")
                                    TW.WriteEndElement()
                                Else
                                    ' The lock is taken before the reply is sent. If sending
                                    ' fails, the check stays locked until an UnLock or Pay with
                                    ' UnLock="True" arrives.
                                    mLocked.Add(checkID)
                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()
                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    ' The integer ID is converted to its decimal text when written
                                    ' as an attribute.
                                    TW.WriteAttributeString("ChkID", checkID)
                                    TW.WriteEndElement()
                                    TW.WriteEndElement()
                                End If

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(myOutputStream, tcpStream, myReadBuffer)
                                TW.Close()
                                myOutputStream.Dispose()

                            Case "UnLock"
                                Dim dataNode As XmlElement = messageNode("Data")

                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkNode As XmlElement = dataNode("Check")

                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkIDAttr As XmlAttribute = checkNode.Attributes("ChkID")
                                Dim checkID As Integer
                                If checkIDAttr Is Nothing OrElse String.IsNullOrEmpty(checkIDAttr.Value) OrElse Not Integer.TryParse(checkIDAttr.Value, checkID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim myOutputStream As New MemoryStream()
                                Dim xmlSettings As New XmlWriterSettings()
                                xmlSettings.Encoding = New UTF8Encoding(False)
                                Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "UnLock")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

                                TW.WriteStartElement("Status")

                                ' Unlocking a check that is not in the list is reported as an
                                ' error (Result 1) rather than ignored.
                                If mLocked.Contains(checkID) Then
                                    mLocked.Remove(checkID)
                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()
                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", checkID)
                                    TW.WriteEndElement()
                                    TW.WriteEndElement()
                                Else
                                    TW.WriteAttributeString("Result", "1")
                                    WriteAttribute(TW, "Text", "Ordren var ikke låst")
                                    TW.WriteEndElement()
                                End If

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(myOutputStream, tcpStream, myReadBuffer)
                                TW.Close()
                                myOutputStream.Dispose()

                            Case "Bonus"
                                Dim dataNode As XmlElement = messageNode("Data")

                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkNode As XmlElement = dataNode("Check")

                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkIDAttr As XmlAttribute = checkNode.Attributes("ChkID")
                                Dim checkID As Integer
                                If checkIDAttr Is Nothing OrElse String.IsNullOrEmpty(checkIDAttr.Value) OrElse Not Integer.TryParse(checkIDAttr.Value, checkID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim myOutputStream As New MemoryStream()
                                Dim xmlSettings As New XmlWriterSettings()
                                xmlSettings.Encoding = New UTF8Encoding(False)
                                Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Bonus")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

                                TW.WriteStartElement("Status")
                                ' BAN is read from the Check element. A missing or empty BAN
                                ' answers Result 1 and leaves mBonus unchanged.
                                Dim BAN As XmlAttribute = checkNode.Attributes("BAN")
                                If BAN IsNot Nothing AndAlso String.IsNullOrEmpty(BAN.Value) = False Then

                                    ' Stores the latest card number per check. Both paths end with
                                    ' exactly one entry for checkID.
                                    If mBonus.ContainsKey(checkID) Then
                                        mBonus.Item(checkID) = BAN.Value
                                    Else
                                        mBonus.Add(checkID, BAN.Value)
                                    End If

                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()
                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", checkID)
                                    TW.WriteEndElement()
                                    TW.WriteEndElement()
                                Else
                                    TW.WriteAttributeString("Result", "1")
                                    WriteAttribute(TW, "Text", "Kortnr er blankt")
                                    TW.WriteEndElement()
                                End If

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(myOutputStream, tcpStream, myReadBuffer)
                                TW.Close()
                                myOutputStream.Dispose()

                            Case "ChangeAmount"

                                Dim dataNode As XmlElement = messageNode("Data")

                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkNode As XmlElement = dataNode("Check")

                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkIDAttr As XmlAttribute = checkNode.Attributes("ChkID")
                                Dim checkID As Integer
                                If checkIDAttr Is Nothing OrElse String.IsNullOrEmpty(checkIDAttr.Value) OrElse Not Integer.TryParse(checkIDAttr.Value, checkID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim myOutputStream As New MemoryStream()
                                Dim xmlSettings As New XmlWriterSettings()
                                xmlSettings.Encoding = New UTF8Encoding(False)
                                Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "ChangeAmount")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

                                TW.WriteStartElement("Status")
                                ' The code treats a loaded ID of 0 as "order not found". In that
                                ' case only the Status with Result 1 is returned, with no Data.
                                Dim myOrder As New Order(checkID)
                                If myOrder.ID = 0 Then
                                    TW.WriteAttributeString("Result", "1")
                                    TW.WriteAttributeString("Text", "Fant ikke ordren")
                                    TW.WriteEndElement()
                                Else
                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()

                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", checkID.ToString)

                                    ' Same amount-due calculation as the Checks listing: order
                                    ' amount minus each payment's amount net of tip.
                                    Dim AmountDue As Decimal = myOrder.Amount
                                    For Each item As CashPayment In myOrder.CashPayments
                                        AmountDue -= item.Amount - item.Tip
                                    Next

                                    ' An overpaid or fully paid order is reported as 0 rather than
                                    ' a negative amount. Example: due 125.50 is sent as "12550".
                                    If AmountDue <= 0 Then
                                        TW.WriteAttributeString("NewAmount", 0)
                                    Else
                                        TW.WriteAttributeString("NewAmount", (AmountDue * 100).ToString("0"))
                                    End If

                                    TW.WriteEndElement()
                                    TW.WriteEndElement()
                                End If

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(myOutputStream, tcpStream, myReadBuffer)
                                TW.Close()
                                myOutputStream.Dispose()

                            Case "Pay"

                                Dim dataNode As XmlElement = messageNode("Data")

                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkNode As XmlElement = dataNode("Check")

                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkIDAttr As XmlAttribute = checkNode.Attributes("ChkID")
                                Dim checkID As Integer
                                If checkIDAttr Is Nothing OrElse String.IsNullOrEmpty(checkIDAttr.Value) OrElse Not Integer.TryParse(checkIDAttr.Value, checkID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                ' Amount, Tip and Total arrive as whole hundredths and must each
                                ' parse as Integer; any missing or non-numeric value drops the
                                ' connection. The parsed value lands in the Decimal and is then
                                ' divided by 100.
                                Dim amount As Decimal
                                Dim amountAttr As XmlAttribute = checkNode.Attributes("Amount")
                                If amountAttr Is Nothing OrElse String.IsNullOrEmpty(amountAttr.Value) OrElse Not Integer.TryParse(amountAttr.Value, amount) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad Amount attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If
                                ' Example: Amount="12550" becomes 12550 / 100 = 125.50. The same
                                ' scaling is applied to Tip and Total below.
                                amount /= 100

                                Dim tip As Decimal
                                Dim TipAttr As XmlAttribute = checkNode.Attributes("Tip")
                                If TipAttr Is Nothing OrElse String.IsNullOrEmpty(TipAttr.Value) OrElse Not Integer.TryParse(TipAttr.Value, tip) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad Tip attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If
                                tip /= 100

                                Dim total As Decimal
                                Dim TotalAttr As XmlAttribute = checkNode.Attributes("Total")
                                If TotalAttr Is Nothing OrElse String.IsNullOrEmpty(TotalAttr.Value) OrElse Not Integer.TryParse(TotalAttr.Value, total) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad Total attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If
                                total /= 100

                                Dim paymentID As Integer
                                Dim issuerIDAttr As XmlAttribute = checkNode.Attributes("IssuerID")
                                ' IssuerID selects the payment type passed to CashPayment; it must
                                ' be an integer like the other fields.
                                If issuerIDAttr Is Nothing OrElse String.IsNullOrEmpty(issuerIDAttr.Value) OrElse Not Integer.TryParse(issuerIDAttr.Value, paymentID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad IssuerID attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                ' The lock is released before the order is looked up, so
                                ' UnLock="True" frees the check even when the order is not found.
                                ' Any value other than the exact text "True" keeps the lock.
                                Dim UnLockAttr As XmlAttribute = checkNode.Attributes("UnLock")
                                If UnLockAttr IsNot Nothing Then
                                    If UnLockAttr.Value = "True" Then
                                        mLocked.Remove(checkID)
                                    End If
                                End If

                                Dim myOutputStream As New MemoryStream()
                                Dim xmlSettings As New XmlWriterSettings()
                                xmlSettings.Encoding = New UTF8Encoding(False)
                                Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Pay")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

                                TW.WriteStartElement("Status")


                                ' Result 1 with no Data is sent for an unknown order, and no
                                ' payment is recorded.
                                Dim myOrder As New Order(checkID)
                                If myOrder.ID = 0 Then
                                    TW.WriteAttributeString("Result", "1")
                                    TW.WriteAttributeString("Text", "Fant ikke ordren")
                                    TW.WriteEndElement()
                                Else

                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()

                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", checkID.ToString)

                                    ' A Total of 0 or less records no payment. The amount due is
                                    ' still recalculated and the order saved, which lets a client
                                    ' query the state through Pay.
                                    If total > 0 Then

                                        ' IssuerID 201 is recorded with payment ID -1 instead of
                                        ' 201. Both branches use the constructor with the tip
                                        ' argument only when a tip is present.
                                        If paymentID = 201 Then
                                            ' Giroverføring
                                            If tip <> 0 Then
                                                myOrder.CashPayments.Add(New CashPayment(-1, myOrder, total, String.Empty, Nothing, tip))
                                            Else
                                                myOrder.CashPayments.Add(New CashPayment(-1, total, myOrder))
                                            End If
                                        Else
                                            If tip <> 0 Then
                                                myOrder.CashPayments.Add(New CashPayment(paymentID, myOrder, total, String.Empty, Nothing, tip))
                                            Else
                                                myOrder.CashPayments.Add(New CashPayment(paymentID, total, myOrder))
                                            End If
                                        End If

                                    End If

                                    ' Recomputed after the new payment was added, so it includes
                                    ' this payment. Example: order 300.00, Total="35000",
                                    ' Tip="5000" gives payment 350.00 with 50.00 tip, counting
                                    ' 300.00, so the amount due is 0.
                                    Dim AmountDue As Decimal = myOrder.Amount

                                    For Each item As CashPayment In myOrder.CashPayments
                                        AmountDue -= item.Amount - item.Tip
                                    Next

                                    ' Zero or less closes the order: it becomes a cash order,
                                    ' invoice and due dates are set to now, and the group ID comes
                                    ' from application settings.
                                    If AmountDue <= 0 Then
                                        myOrder.SetOrderType(OrderType.Cash)
                                        myOrder.InvoiceDate = Now
                                        myOrder.DueDate = Now
                                        myOrder.SelviFenGroup.ID = My.Settings.SelvifenGroupId

                                        TW.WriteAttributeString("Closed", 1)
                                        TW.WriteAttributeString("AmountDue", 0)

                                        ' Overpayment is returned as change in hundredths.
                                        ' Example: order 300.00 paid with Total="40000" and no tip
                                        ' leaves -100.00, sent as ChangeAmount="10000".
                                        If AmountDue < 0 Then
                                            TW.WriteAttributeString("ChangeAmount", (AmountDue * -100).ToString("0"))
                                        End If

                                    Else
                                        ' Still open: AmountDue carries the remainder in
                                        ' hundredths, for example 120.00 left gives "12000".
                                        TW.WriteAttributeString("Closed", 0)
                                        TW.WriteAttributeString("AmountDue", (AmountDue * 100).ToString("0"))
                                    End If

                                    ' Saved in both branches, so a partial payment is persisted as
                                    ' well as a closing one.
                                    myOrder.Save()

                                    TW.WriteEndElement()
                                    TW.WriteEndElement()

                                End If

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(myOutputStream, tcpStream, myReadBuffer)
                                TW.Close()
                                myOutputStream.Dispose()

                            Case "PreReceipt", "Receipt"

                                Dim dataNode As XmlElement = messageNode("Data")

                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkNode As XmlElement = dataNode("Check")

                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                Dim checkIDAttr As XmlAttribute = checkNode.Attributes("ChkID")
                                Dim checkID As Integer
                                If checkIDAttr Is Nothing OrElse String.IsNullOrEmpty(checkIDAttr.Value) OrElse Not Integer.TryParse(checkIDAttr.Value, checkID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xmlString)
                                    tcpStream.Close()
                                    tcpClient.Close()
                                    Exit Sub
                                End If

                                ' The order is loaded before the status check. An unknown ID is
                                ' not rejected for PreReceipt, and the receipt then prints
                                ' whatever the unloaded order holds.
                                Dim myOrder As New Order(checkID)

                                Dim companySetup As New Setup
                                Dim printSetup As New SetupPrinting

                                Dim myOutputStream As New MemoryStream()
                                Dim xmlSettings As New XmlWriterSettings()
                                xmlSettings.Encoding = New UTF8Encoding(False)
                                Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                ' Both PreReceipt and Receipt requests are answered with ID
                                ' "PreReceipt".
                                TW.WriteAttributeString("ID", "PreReceipt")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

                                TW.WriteStartElement("Status")

                                ' A final receipt is refused unless Pay has already turned the
                                ' order into a cash order. A pre-receipt is built for an order in
                                ' any state.
                                If messageNode.Attributes("ID").Value = "Receipt" And myOrder.OrderType <> OrderType.Cash Then
                                    TW.WriteAttributeString("Result", "1")
                                    TW.WriteAttributeString("Text", "Ordren er ikke oppgjort")
                                    TW.WriteEndElement()
                                Else

                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()

                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", myOrder.ID)
                                    TW.WriteEndElement()

                                    ' Names longer than 24 characters switch to condensed print,
                                    ' which fits 44 characters per line. Shorter names stay normal
                                    ' width and are centred on 24.
                                    If companySetup.Name.Length > 24 Then
                                        WriteElement(TW, companySetup.Name, False, False, False, True, True)
                                    Else
                                        WriteElement(TW, companySetup.Name, False, False, False, False, True)
                                    End If

                                    If String.IsNullOrEmpty(companySetup.Name2) = False Then
                                        WriteElement(TW, companySetup.Name2, False, False, False, True, True)
                                    End If

                                    WriteElement(TW, "Org.nr: " & companySetup.CompanyNo, False, False, False, True, True)
                                    WriteElement(TW, "------------------------", False, False, False, False, False)
                                    If messageNode.Attributes("ID").Value = "Receipt" Then
                                        WriteElement(TW, printSetup.ReceiptText, False, False, False, False, True)
                                    Else
                                        WriteElement(TW, printSetup.TempCashReceiptText, False, False, False, False, True)
                                    End If
                                    WriteElement(TW, "------------------------", False, False, False, False, False)

                                    ' Condensed line of 44 characters: date and time padded to 24
                                    ' on the left, order number right-aligned in 20.
                                    WriteElement(TW, ("Dato: " & Now.ToShortDateString & " " & Now.ToShortTimeString).PadRight(24) & ("Ordre.nr: " & myOrder.ID.ToString).PadLeft(20), False, False, False, True, False)
                                    WriteElement(TW, "Vår ref: " & myOrder.Employee.Name, False, False, False, True, False)

                                    WriteElement(TW, "------------------------", False, False, False, False, False)

                                    For Each line In myOrder.OrderLines
                                        ' Each order line is quantity in 5, a space, description
                                        ' cut or padded to 26, then amount in 12, giving 44.
                                        ' Example: count 2, "Pizza", 199.00 gives "    2 Pizza"
                                        ' followed by padding and the right-aligned amount.
                                        WriteElement(TW, line.Count.ToString("0.###").PadLeft(5).Substring(0, 5) & " " & line.Description.PadRight(26).Substring(0, 26) & line.Amount.ToString("# ##0.00").PadLeft(12), False, False, False, True, False)
                                    Next

                                    WriteElement(TW, "------------------------", False, False, False, False, False)
                                    WriteElement(TW, "Total".PadLeft(14) & myOrder.Amount.ToString("# ##0.00").PadLeft(10), False, False, False, False, False)
                                    WriteElement(TW, "", False, False, False, False, False)

                                    ' Normal VAT entries print rate, base amount and VAT amount.
                                    ' Every other VAT type prints only the base amount under its
                                    ' own text.
                                    For Each vs In myOrder.VatSpecification
                                        If vs.VatType = VatTypeEnum.Normal Then
                                            WriteElement(TW, "    Herav " & vs.Percentage.ToString("0.#") & "% mva (" & vs.Amount.ToString("n") & ")       " & vs.Vat.ToString("n"), False, False, False, True, False)
                                        Else
                                            WriteElement(TW, "    Ikke fradragsberettiget (" & vs.Amount.ToString("n") & ")", False, False, False, True, False)
                                        End If
                                    Next

                                    WriteElement(TW, "", False, False, False, False, False)

                                    Dim amountDue As Decimal = myOrder.Amount
                                    Dim tips As Decimal = 0

                                    ' Payments are listed at their full amount including tip. The
                                    ' total tip is summed here and printed once below, and the
                                    ' balance is net of tips as elsewhere.
                                    For Each item As CashPayment In myOrder.CashPayments
                                        amountDue -= item.Amount - item.Tip
                                        tips += item.Tip
                                        ' Payment name padded to 15 then indented 5 to reach 20,
                                        ' followed by the amount cut to 8 characters, 28 in all.
                                        WriteElement(TW, item.Name.PadRight(15).PadLeft(20).Substring(0, 20) & item.Amount.ToString("# ##0.00").PadLeft(8).Substring(0, 8), False, False, False, True, False)
                                    Next

                                    If tips > 0 Then
                                        WriteElement(TW, "", False, False, False, False, False)
                                        WriteElement(TW, "Tips".PadRight(15).PadLeft(20).Substring(0, 20) & tips.ToString("# ##0.00").PadLeft(8).Substring(0, 8), False, False, False, True, False)
                                    End If

                                    ' Only a non-zero balance is printed: a positive one as the
                                    ' amount still to pay, a negative one as change, shown
                                    ' positive.
                                    If amountDue > 0 Then
                                        WriteElement(TW, "", False, False, False, False, False)
                                        WriteElement(TW, "    Å betale " & amountDue.ToString("# ##0.00"), False, False, False, False, False)
                                    ElseIf amountDue < 0 Then
                                        WriteElement(TW, "", False, False, False, False, False)
                                        WriteElement(TW, "     Tilbake " & (-amountDue).ToString("# ##0.00"), False, False, False, False, False)
                                    End If

                                    TW.WriteEndElement()

                                End If

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(myOutputStream, tcpStream, myReadBuffer)
                                TW.Close()
                                myOutputStream.Dispose()

                        End Select

                    Else
                        EventLog.WriteEntry("ALTALIO Service", "Response received: " & BitConverter.ToString(myReadBuffer))
                    End If

                Else
                    EventLog.WriteEntry("ALTALIO Service", "Illegal header: " & BitConverter.ToString(myReadBuffer))
                End If

            End If

            ' Normal end of a connection, reached after a reply or for an unknown ID or a
            ' non-request header. The early exits above close the connection themselves.
            tcpStream.Close()
            tcpClient.Close()

        Catch ex As Exception
            ' Every unexpected failure is logged here, including timeouts from Read and errors
            ' from the data layer. No error frame is sent to the client in this path.
            EventLog.WriteEntry("ALTALIO Service", "Error: " & ex.Message)
            If ex.InnerException IsNot Nothing Then
                EventLog.WriteEntry("ALTALIO Service", "Inner exception: " & ex.InnerException.Message)
            End If
        Finally
            ' Begin accepting the next request, unless EndListen stopped the listener
            If TcpListener.Server.IsBound Then TcpListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), TcpListener)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one ReceiptLine element. The printer flags become attributes, and the text is
    ''' optionally centred for the line width implied by the flags: 12 for double width, 44 for
    ''' condensed, otherwise 24.
    ''' </summary>
    Private Sub WriteElement(ByVal TW As Xml.XmlWriter, ByVal text As String, ByVal doubleWidth As Boolean, ByVal doubleHeight As Boolean, ByVal bold As Boolean, ByVal condenced As Boolean, Optional Center As Boolean = False)

        TW.WriteStartElement("ReceiptLine")

        TW.WriteStartAttribute("Text")

        ' Centring only adds leading spaces. Text already at or beyond the width is left as is,
        ' and only condensed text is cut afterwards.
        If Center Then
            If doubleWidth Then

                If text.Length < 12 Then
                    ' The Double from "/" is converted to Integer with round-half-to-even. For
                    ' example length 9 gives 1.5, which becomes 2 spaces, while length 7 gives
                    ' 2.5, which also becomes 2.
                    text = Space((12 - text.Length) / 2) & text
                End If

            Else
                If condenced Then

                    If text.Length < 44 Then
                        ' Math.Floor always rounds down here. For example a 31-character name
                        ' gives (44 - 31) / 2 = 6.5, which becomes 6 spaces.
                        text = Space(Math.Floor((44 - text.Length) / 2)) & text
                    End If

                Else
                    If text.Length < 24 Then
                        text = Space((24 - text.Length) / 2) & text
                    End If

                End If
            End If
        End If

        ' Condensed text is cut to 44 characters after centring; other widths are never truncated
        ' here.
        If condenced Then
            If text.Length > 44 Then
                text = text.Substring(0, 44)
            End If
        End If

        ' WriteRaw bypasses the writer's own escaping, so HtmlEncode must turn characters such as
        ' &, < and quotes into entities first. Without it a quote in the text would end the
        ' attribute early.
        TW.WriteRaw(HttpUtility.HtmlEncode(text))

        TW.WriteEndAttribute()
        ' Flags are written as the Boolean's text "True", and only when set. A false flag produces
        ' no attribute at all.
        If doubleWidth Then
            TW.WriteAttributeString("DoubleWidth", True)
        End If

        If doubleHeight Then
            TW.WriteAttributeString("DoubleHeigth", True)
        End If

        If bold Then
            TW.WriteAttributeString("Bold", True)
        End If

        If condenced Then
            TW.WriteAttributeString("Condenced", True)
        End If

        TW.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes an attribute whose value is HTML-encoded and written raw, the same escaping
    ''' WriteElement uses, for texts such as order references and status messages.
    ''' </summary>
    Private Sub WriteAttribute(ByVal TW As Xml.XmlWriter, ByVal Attribute As String, ByVal value As String)
        TW.WriteStartAttribute(Attribute)
        TW.WriteRaw(HttpUtility.HtmlEncode(value))
        TW.WriteEndAttribute()
    End Sub

    ''' <summary>
    ''' Frames a finished response: a 24-byte header in the request's layout, then the body bytes.
    ''' The caller must have flushed its XmlWriter so the stream length is final.
    ''' </summary>
    Private Sub WriteToTCP(ByVal stream As MemoryStream, ByVal tcpStream As NetworkStream, ByVal header As Byte())

        Dim myOutputBuffer(23) As Byte

        myOutputBuffer(0) = &HF1
        myOutputBuffer(1) = &HF1
        myOutputBuffer(2) = &HF1
        ' Type 9 marks a response, the counterpart of the request type 8 accepted by the callback.
        myOutputBuffer(3) = 9
        ' Bytes 4 to 7 hold the body length plus 16, big-endian. Example: a 250-byte body gives
        ' 266, written as 00 00 01 0A.
        myOutputBuffer(4) = (stream.Length + 16) >> 24 And 255
        myOutputBuffer(5) = (stream.Length + 16) >> 16 And 255
        myOutputBuffer(6) = (stream.Length + 16) >> 8 And 255
        myOutputBuffer(7) = (stream.Length + 16) And 255
        ' Bytes 8 to 11 and 16 to 19 are copied unchanged from the request header, bytes 12 to 15
        ' are zero, and the rest is computed here.
        myOutputBuffer(8) = header(8)
        myOutputBuffer(9) = header(9)
        myOutputBuffer(10) = header(10)
        myOutputBuffer(11) = header(11)
        myOutputBuffer(12) = 0
        myOutputBuffer(13) = 0
        myOutputBuffer(14) = 0
        myOutputBuffer(15) = 0
        myOutputBuffer(16) = header(16)
        myOutputBuffer(17) = header(17)
        myOutputBuffer(18) = header(18)
        myOutputBuffer(19) = header(19)
        ' Bytes 20 to 23 hold the plain body length, big-endian, the same field the callback reads
        ' to size the request body. A 250-byte body gives 00 00 00 FA.
        myOutputBuffer(20) = (stream.Length >> 24) And 255
        myOutputBuffer(21) = (stream.Length >> 16) And 255
        myOutputBuffer(22) = (stream.Length >> 8) And 255
        myOutputBuffer(23) = stream.Length And 255

        EventLog.WriteEntry("ALTALIO Service", "Sending header: " & BitConverter.ToString(myOutputBuffer))
        ' The header is written first and the body right after, so the peer can read the length
        ' before the data.
        tcpStream.Write(myOutputBuffer, 0, 24)
        EventLog.WriteEntry("ALTALIO Service", "Sending data: " & BitConverter.ToString(stream.ToArray))
        tcpStream.Write(stream.ToArray, 0, stream.Length)

        ' Rewinds the stream to log the body as text after it was sent. The position change does
        ' not affect the bytes already written to the network.
        stream.Position = 0
        Dim reader As IO.StreamReader = New IO.StreamReader(stream)
        EventLog.WriteEntry("ALTALIO Service", "Sending data: " & reader.ReadToEnd)

    End Sub

    ''' <summary>
    ''' Sends a failure reply (Result 1) carrying the given text under the request's own ID, framed
    ''' by the same header rules as every other response.
    ''' </summary>
    Private Sub WriteErrorToTcp(ByVal message As String, ByVal tcpStream As NetworkStream, ByVal header As Byte(), ByVal ID As String)

        Dim myOutputStream As New MemoryStream()
        Dim xmlSettings As New XmlWriterSettings()
        xmlSettings.Encoding = New UTF8Encoding(False)
        Dim TW As XmlWriter = XmlWriter.Create(myOutputStream, xmlSettings)
        TW.WriteStartDocument()
        TW.WriteStartElement("Message")
        TW.WriteAttributeString("ID", ID)
        TW.WriteAttributeString("Direction", "Response")
        TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)

        TW.WriteStartElement("Status")
        TW.WriteAttributeString("Result", "1")
        TW.WriteAttributeString("Text", message)
        TW.WriteEndElement()

        TW.WriteEndElement()
        TW.WriteEndDocument()
        TW.Flush()
        WriteToTCP(myOutputStream, tcpStream, header)
        TW.Close()
        myOutputStream.Dispose()

    End Sub

End Class
