' Serves order and payment requests over TCP. Each connection sends a 24-byte binary header and
' then an XML body. The body's Message ID selects a handler that lists, locks, queries, pays or
' prints orders, and the handler answers with a framed XML reply. Listen queues the first
' asynchronous accept, and each callback queues the next one in its Finally block, so requests are
' handled strictly one after another. Lock owners and bonus card numbers live in two in-memory
' dictionaries that last as long as the instance. WriteElement and WriteAttribute build reply
' content, and WriteToTCP wraps each reply in a header derived from the request's header.
Imports System.Net
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.IO
Imports DRANEVEX
Imports PELLANOR
Imports System.Xml
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Xml.Serialization
Imports System.Linq

''' <summary>
''' Holds the listener and the two lookup tables shared by all requests. Nothing here persists the
''' tables, so their contents are lost when the instance goes away.
''' </summary>
Public Class Nets

    ''' <summary>
    ''' Created in Listen, reused by the accept callback to queue the next accept, and stopped by
    ''' EndListen.
    ''' </summary>
    Private TcpListener As TcpListener
    ''' <summary>
    ''' The listener binds this port on every local address, because Listen uses IPAddress.Any.
    ''' </summary>
    Private mPort As Integer = 8777
    ''' <summary>
    ''' Maps an order ID to the Terminal value of the client that locked it. Lock adds entries,
    ''' UnLock removes an entry only when the terminal matches, and Pay removes an entry regardless
    ''' of terminal when its UnLock attribute is true.
    ''' </summary>
    Private mLocked As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Maps an order ID to the latest BAN value received in a Bonus request. A repeat request for
    ''' the same order overwrites the stored value.
    ''' </summary>
    Private mBonus As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Binds and starts the listener, then queues a single asynchronous accept. Start sits outside
    ''' the Try, so a bind failure such as a port already in use propagates to the caller instead of
    ''' being logged here.
    ''' </summary>
    Public Sub Listen()

        TcpListener = New TcpListener(New IPEndPoint(IPAddress.Any, mPort))
        TcpListener.Start()
        Try
            ' The listener itself is passed as the state object so that the callback can finish
            ' the accept on it. Only this one accept is pending until the callback queues the
            ' next.
            TcpListener.BeginAcceptTcpClient(AddressOf DoAcceptTcpClientCallback, TcpListener)
            ' A failure in the calls above is only logged. The listener then stays started but has
            ' no accept pending.
            EventLog.WriteEntry("ALTALIO Service", "Nets: Listening on port " & mPort)
        Catch se As SocketException
            EventLog.WriteEntry("ALTALIO Service", "Nets: SocketException no. " & se.SocketErrorCode & " when listening on port " & mPort)
        Catch ode As ObjectDisposedException
            EventLog.WriteEntry("ALTALIO Service", "Nets: ObjectDisposed error when listening on port " & mPort)
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "Nets: Error listening on port " & mPort)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when Listen was never called.
    ''' </summary>
    Public Sub EndListen()
        If TcpListener IsNot Nothing Then
            ' Stop closes the listening socket, which completes the pending accept with an
            ' exception that the callback's Catch logs.
            TcpListener.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Handles one connection from start to finish. It completes the accept, reads the header and
    ''' the body under a 10-second limit each, parses the XML, checks database setup and the
    ''' license, then runs the handler chosen by the Message ID. Malformed input makes most branches
    ''' log and close the connection without sending anything. Configuration problems get an error
    ''' reply through WriteErrorToTcp. The Finally block queues the next accept whatever happens,
    ''' and that is what keeps the listener serving.
    ''' </summary>
    Private Sub DoAcceptTcpClientCallback(ByVal ar As IAsyncResult)
        Try
            EventLog.WriteEntry("ALTALIO Service", "Incoming Nets connection...")
            ' AsyncState carries the listener that was passed to BeginAcceptTcpClient.
            Dim tl As TcpListener = CType(ar.AsyncState, TcpListener)
            Dim client As TcpClient = tl.EndAcceptTcpClient(ar)
            ' The stream belongs to the client. Every Exit Sub below closes both the stream and
            ' the client before returning.
            Dim ns = client.GetStream

            ' When CanRead is false, all parsing is skipped and the connection is closed further
            ' down.
            If ns.CanRead Then

                ' Fixed 24-byte header layout. Bytes 0-2 are a marker and byte 3 is the message
                ' kind. Bytes 20-23 give the body length. Bytes 8-11 and 16-19 are echoed back by
                ' WriteToTCP.
                Dim headerBuffer(23) As Byte
                ' ReadTimeout makes a single Read that gets no data for 10 seconds throw, and that
                ' exception lands in the outer Catch. The elapsed-time check in the loop
                ' separately caps the whole header at about 10 seconds when bytes trickle in.
                ns.ReadTimeout = 10000
                Dim totalBytesRead As Integer = 0
                Dim bytesRead As Integer = 0
                Dim bytesToRead As Integer = 24
                Dim startTime As Date = Now
                ' Read may return fewer bytes than requested, so the loop keeps filling the rest
                ' of the buffer until all 24 bytes have arrived.
                Do While totalBytesRead < bytesToRead

                    bytesRead = ns.Read(headerBuffer, totalBytesRead, bytesToRead - totalBytesRead)
                    totalBytesRead += bytesRead
                    ' The deadline is checked only after a Read returns. A header that completes
                    ' on a read finishing past 10 seconds is therefore still dropped.
                    If Now > startTime.AddSeconds(10) Then
                        EventLog.WriteEntry("ALTALIO Service", "Header to short: " & totalBytesRead)
                        ns.Close()
                        client.Close()
                        Exit Sub
                    End If
                Loop
                ' BitConverter.ToString renders bytes as dash-separated hex pairs. This compares
                ' the first three bytes with the marker F1 F1 F1, the same marker WriteToTCP
                ' writes.
                If BitConverter.ToString(headerBuffer, 0, 3) = "F1-F1-F1" Then
                    EventLog.WriteEntry("ALTALIO Service", "Request received: " & BitConverter.ToString(headerBuffer))
                    ' Only kind 8 is handled as a request. Any other kind with a valid marker is
                    ' logged as a response and the connection closes without a reply. Replies
                    ' built by WriteToTCP carry kind 9.
                    If headerBuffer(3) = 8 Then
                        totalBytesRead = 0
                        ' The body length is big-endian in bytes 20-23. For example, 00 00 01 2C
                        ' gives 0x12C = 300, so 300 body bytes are read next.
                        bytesToRead = (headerBuffer(20) * &H1000000) + (headerBuffer(21) * &H10000) + (headerBuffer(22) * &H100) + headerBuffer(23)
                        EventLog.WriteEntry("ALTALIO Service", "BytesToReceive: " & bytesToRead)
                        ' The buffer is sized exactly to the announced length, so any bytes that
                        ' follow the body on the same connection are never read.
                        Dim pBuffer(bytesToRead - 1) As Byte
                        ' The clock restarts for the body, so time spent on the header does not
                        ' count against it.
                        startTime = Now
                        Do While totalBytesRead < bytesToRead

                            bytesRead = ns.Read(pBuffer, totalBytesRead, bytesToRead - totalBytesRead)
                            totalBytesRead += bytesRead
                            If Now > startTime.AddSeconds(10) Then
                                EventLog.WriteEntry("ALTALIO Service", "Timeout: Bytes Received: " & totalBytesRead)
                                ns.Close()
                                client.Close()
                                Exit Sub
                            End If
                        Loop
                        Dim doc As New XmlDocument
                        ' The body is decoded as UTF-8 before parsing. LoadXml then receives an
                        ' already decoded string, so an encoding declaration inside the XML plays
                        ' no part in decoding.
                        Dim strXMl As String = Encoding.UTF8.GetString(pBuffer)
                        EventLog.WriteEntry("ALTALIO Service", "XMl Received: " & strXMl)
                        Try
                            ' If the body is not well-formed XML, the error and the text are
                            ' logged and the connection closes without a reply.
                            doc.LoadXml(strXMl)
                        Catch ex As Exception
                            EventLog.WriteEntry("ALTALIO Service", "Malformed XML: " & ex.Message & vbNewLine & strXMl)
                            ns.Close()
                            client.Close()
                            Exit Sub
                        End Try
                        ' The root element must be named Message. The indexer returns Nothing for
                        ' any other root name.
                        Dim msgNode = doc("Message")
                        If msgNode Is Nothing Then
                            EventLog.WriteEntry("ALTALIO Service", "Missing Message node: " & strXMl)
                            ns.Close()
                            client.Close()
                            Exit Sub
                        End If
                        ' The database check comes before the license check, and both run before
                        ' dispatch, so these errors are reported for every message type. Reading
                        ' the ID attribute throws when the attribute is missing, and the outer
                        ' Catch only logs that exception.
                        If String.IsNullOrEmpty(Database.CurrentDatabase) Then
                            WriteErrorToTcp("DB og server er ikke satt opp. Kjør 'Konfigurer ALTALIO Service'.", ns, headerBuffer, msgNode.Attributes("ID").Value)
                            EventLog.WriteEntry("ALTALIO Service", "DB og server er ikke satt opp. Kjør 'Konfigurer ALTALIO Service'.")
                            ns.Close()
                            client.Close()
                            Exit Sub
                        End If
                        Dim licenseSetup As New Setup
                        ' The request is refused with an error reply when the shared license flag
                        ' on Setup is off.
                        If Not Setup.SharedALTALIOService Then
                            WriteErrorToTcp("ALTALIO Service er ikke aktivert i lisensen din.", ns, headerBuffer, msgNode.Attributes("ID").Value)
                            EventLog.WriteEntry("ALTALIO Service", "ALTALIO Service er ikke aktivert i lisensen din.")
                            ns.Close()
                            client.Close()
                            Exit Sub
                        End If

                        ' These locals are shared by all cases below. Each case creates its own
                        ' MemoryStream and XmlWriter and disposes the stream after the reply has
                        ' been sent.
                        Dim response As MemoryStream
                        Dim TW As XmlWriter
                        Dim settings As New XmlWriterSettings
                        Dim currentOrder As Order
                        Dim custType As XmlAttribute, custNode As XmlElement
                        Dim dataNode As XmlElement
                        Dim infoNode As XmlElement
                        ' The Message ID selects the handler. An ID not listed here gets no reply,
                        ' and the connection is closed after the Select.
                        Select Case msgNode.Attributes("ID").Value
                            ' Checks lists the orders matching the filters in Data/User. It
                            ' returns one Check element per order, carrying the amount still due.
                            ' A missing Data or User element closes the connection without a
                            ' reply.
                            Case "Checks"
                                dataNode = msgNode("Data")
                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                custNode = dataNode("User")
                                If custNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing User node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                ' Each filter attribute that is present, non-empty and not "0"
                                ' adds one condition. The conditions are joined with " and ", and
                                ' Ordertype=0 is always first. For Login="7" and Table="12" the
                                ' result is: Ordertype=0 and EmployeeId=7 and (Reference like '12'
                                ' or reference like '12[^0-9]%').
                                Dim SearchArray = New List(Of String)
                                Dim numericValue As Integer
                                SearchArray.Add("Ordertype=0")
                                custType = custNode.Attributes("Login")
                                If custType IsNot Nothing AndAlso Not String.IsNullOrEmpty(custType.Value) AndAlso custType.Value <> "0" Then
                                    ' Integer.TryParse leaves 0 in numericValue when the text is
                                    ' not a number. A non-numeric Login therefore filters on
                                    ' EmployeeId=0 instead of being skipped.
                                    Integer.TryParse(custType.Value, numericValue)
                                    SearchArray.Add("EmployeeId=" & numericValue)
                                End If
                                custType = custNode.Attributes("SalesPoint")
                                If custType IsNot Nothing AndAlso Not String.IsNullOrEmpty(custType.Value) AndAlso custType.Value <> "0" Then
                                    ' Single quotes are doubled so the value stays inside the
                                    ' quoted pattern. The pair of patterns matches a reference
                                    ' equal to the value, or the value followed by one non-digit
                                    ' and then anything. Where bracket classes are honoured, 12
                                    ' matches "12" and "12B" but not "123".
                                    Dim likeValue = custType.Value.Replace("'", "''")
                                    SearchArray.Add("(Reference like '" & likeValue & "' or reference like '" & likeValue & "[^0-9]%')")
                                End If
                                custType = custNode.Attributes("Table")
                                ' Table builds the same reference condition as SalesPoint. When
                                ' both attributes are given, both conditions must hold.
                                If custType IsNot Nothing AndAlso Not String.IsNullOrEmpty(custType.Value) AndAlso custType.Value <> "0" Then
                                    Dim likeValue = custType.Value.Replace("'", "''")
                                    SearchArray.Add("(Reference like '" & likeValue & "' or reference like '" & likeValue & "[^0-9]%')")
                                End If
                                custType = custNode.Attributes("CheckID")
                                ' CheckID and CheckIDNbr each add an OrderId condition. Sending
                                ' both with different numbers yields two OrderId conditions joined
                                ' by "and".
                                If custType IsNot Nothing AndAlso Not String.IsNullOrEmpty(custType.Value) AndAlso custType.Value <> "0" Then
                                    Integer.TryParse(custType.Value, numericValue)
                                    SearchArray.Add("OrderId=" & numericValue)
                                End If
                                custType = custNode.Attributes("CheckIDNbr")
                                If custType IsNot Nothing AndAlso Not String.IsNullOrEmpty(custType.Value) AndAlso custType.Value <> "0" Then
                                    Integer.TryParse(custType.Value, numericValue)
                                    SearchArray.Add("OrderId=" & numericValue)
                                End If
                                ' The joined condition string is passed to SmartList unchanged.
                                Dim orders = New SmartList(Of Order)(Join(SearchArray.ToArray, " and "))
                                ' SearchOrder is read from the Data element, not from User. A
                                ' missing or unrecognised value leaves the list in the order
                                ' SmartList produced it.
                                custType = dataNode.Attributes("SearchOrder")
                                If custType IsNot Nothing Then
                                    Select Case custType.Value
                                        Case "TableNumber"
                                            ' Find is called with ignoreCase set to True, so
                                            ' property names match regardless of case.
                                            orders.ApplySort(orders.GetItemProperties(Nothing).Find("Reference", True), ListSortDirection.Ascending)
                                        Case "CheckName"
                                            orders.ApplySort(orders.GetItemProperties(Nothing).Find("Customer.CustomerNo", True), ListSortDirection.Ascending)
                                        Case "CheckNumber"
                                            orders.ApplySort(orders.GetItemProperties(Nothing).Find("ID", True), ListSortDirection.Ascending)
                                    End Select
                                End If
                                response = New MemoryStream
                                settings = New XmlWriterSettings
                                ' The UTF-8 encoding is created without a byte-order mark. The
                                ' reply bytes therefore start directly with the XML declaration,
                                ' and the length in the header counts exactly those bytes.
                                settings.Encoding = New UTF8Encoding(False)

                                TW = XmlWriter.Create(response, settings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Checks")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)
                                TW.WriteStartElement("Status")
                                ' Result 0 means at least one order matched. An empty match is
                                ' reported as Result 1 with a text, and the empty Data element is
                                ' still written.
                                If orders.Count > 0 Then
                                    TW.WriteAttributeString("Result", "0")
                                Else
                                    TW.WriteAttributeString("Result", "1")
                                    TW.WriteAttributeString("Text", "Ingen parkerte ordre funnet")
                                End If
                                TW.WriteEndElement()
                                ' Terminal and SequenceRef are copied from the request's Info
                                ' element. Blank or whitespace values are left out, and no Info
                                ' element is written when the request had none.
                                infoNode = msgNode("Info")
                                If infoNode IsNot Nothing Then
                                    TW.WriteStartElement("Info")
                                    custType = infoNode.Attributes("Terminal")
                                    If custType IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(custType.Value) Then
                                        TW.WriteAttributeString("Terminal", custType.Value)
                                    End If
                                    Dim messageSequence = infoNode.Attributes("SequenceRef")
                                    If messageSequence IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(messageSequence.Value) Then
                                        TW.WriteAttributeString("SequenceRef", messageSequence.Value)
                                    End If
                                    TW.WriteEndElement()
                                End If
                                ' One Check element is written per order, in the list's current
                                ' and possibly sorted order.
                                TW.WriteStartElement("Data")
                                For Each currentOrder In orders
                                    TW.WriteStartElement("Check")
                                    ' ChkID and ReceiptNro both carry the order ID.
                                    TW.WriteAttributeString("ChkID", currentOrder.ID.ToString)
                                    TW.WriteAttributeString("ReceiptNro", currentOrder.ID.ToString)
                                    TW.WriteAttributeString("TransactionType", "0")
                                    ' The amount due is the order amount minus each payment's
                                    ' amount excluding its tip. ChangeAmount, Pay and the receipt
                                    ' use the same rule. For an order of 500 with one payment of
                                    ' 550 that includes a 50 tip, 500 - (550 - 50) leaves 0.
                                    Dim amountDue = currentOrder.Amount
                                    For Each payment In currentOrder.CashPayments
                                        amountDue -= (payment.Amount - payment.Tip)
                                    Next
                                    ' The Text attribute is limited to 15 characters. It holds the
                                    ' order's reference when there is one, otherwise a label built
                                    ' from the order number and the amount due.
                                    If currentOrder.Reference <> String.Empty Then
                                        WriteAttribute(TW, "Text", Left(currentOrder.Reference, 15))
                                    Else
                                        ' For order 42, the label begins with "No 42: " (7
                                        ' characters), which leaves 8 characters for the amount
                                        ' before the cut.
                                        TW.WriteAttributeString("Text", Left("No " & currentOrder.ID.ToString & ": " & amountDue.ToString("# ##0.00"), 15))
                                    End If

                                    ' Amounts are sent as whole hundredths, so 123.45 goes out as
                                    ' 12345. A fully paid order shows 0, and an overpaid order
                                    ' shows a negative value.
                                    TW.WriteAttributeString("Amount", (amountDue * 100).ToString("0"))
                                    TW.WriteEndElement()
                                Next
                                TW.WriteEndElement()

                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                ' Flush pushes everything the writer has buffered into response
                                ' before WriteToTCP reads its Length. Without it, the header could
                                ' announce a shorter body than the complete XML.
                                TW.Flush()
                                WriteToTCP(response, ns, headerBuffer)
                                TW.Close()
                                response.Dispose()
                            ' Lock claims an order for the requesting terminal. The order must
                            ' exist and pass Service1.CheckDtgOK first. A missing Data, a missing
                            ' Check, or a missing or non-numeric ChkID closes the connection
                            ' without a reply.
                            Case "Lock"
                                Dim orderId As Integer
                                dataNode = msgNode("Data")
                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkNode As XmlElement = dataNode("Check")
                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkId As XmlAttribute = checkNode.Attributes("ChkID")
                                ' TryParse rejects non-integer text, so ChkID values such as "abc"
                                ' or "12.5" end the request here.
                                If checkId Is Nothing OrElse String.IsNullOrEmpty(checkId.Value) OrElse Not Integer.TryParse(checkId.Value, orderId) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                ' terminal stays Nothing when the request has no Info element or
                                ' no Terminal attribute. VB string comparison treats Nothing like
                                ' an empty string, so all such clients count as one terminal in
                                ' the lock checks.
                                Dim infoNode2 As XmlElement = msgNode("Info")
                                Dim terminal As String
                                If infoNode2 IsNot Nothing Then
                                    Dim attrib = infoNode2.Attributes("Terminal")
                                    If attrib IsNot Nothing Then
                                        terminal = attrib.Value
                                    End If
                                End If
                                response = New MemoryStream
                                settings = New XmlWriterSettings
                                settings.Encoding = New UTF8Encoding(False)

                                TW = XmlWriter.Create(response, settings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Lock")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)
                                TW.WriteStartElement("Status")
                                ' A lock held by another terminal refuses the request. A second
                                ' Lock from the same terminal falls through and succeeds again
                                ' without changing the table.
                                If mLocked.ContainsKey(orderId) AndAlso mLocked(orderId) <> terminal Then
                                    TW.WriteAttributeString("Result", "1")
                                    WriteAttribute(TW, "Text", "Ordren er låst av noen andre")
                                    TW.WriteEndElement()
                                Else
                                    ' An order whose ID comes back as 0 is treated as not found.
                                    currentOrder = New Order(orderId)
                                    If currentOrder.ID = 0 Then
                                        TW.WriteAttributeString("Result", "1")
                                        TW.WriteAttributeString("Text", "Fant ikke ordren")
                                        TW.WriteEndElement()
                                    Else
                                        ' CheckDtgOK returns an error text. A blank text lets the
                                        ' lock go ahead; any other text is sent back as the reason
                                        ' for refusing.
                                        Dim errMsg As String = Service1.CheckDtgOK(currentOrder)
                                        If String.IsNullOrWhiteSpace(errMsg) Then
                                            ' The lock is recorded only after the order exists and
                                            ' passes the check, so a refused request leaves no
                                            ' entry behind.
                                            If Not mLocked.ContainsKey(orderId) Then
                                                mLocked.Add(orderId, terminal)
                                            End If
                                            TW.WriteAttributeString("Result", "0")
                                            TW.WriteEndElement()
                                            TW.WriteStartElement("Data")
                                            TW.WriteStartElement("Check")
                                            ' orderId is written as its decimal text through
                                            ' implicit conversion to String.
                                            TW.WriteAttributeString("ChkID", orderId)
                                            TW.WriteEndElement()
                                            TW.WriteEndElement()
                                        Else
                                            TW.WriteAttributeString("Result", "1")
                                            TW.WriteAttributeString("Text", errMsg)
                                            TW.WriteEndElement()
                                        End If
                                    End If
                                End If
                                TW.WriteEndElement()

                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(response, ns, headerBuffer)
                                TW.Close()
                                response.Dispose()
                            ' UnLock removes a lock only when it was taken under the same Terminal
                            ' value. An unlocked order or another terminal's lock gets Result 1,
                            ' and the table is left unchanged. The request is validated the same
                            ' way as in Lock.
                            Case "UnLock"
                                Dim orderId As Integer
                                dataNode = msgNode("Data")
                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkNode As XmlElement = dataNode("Check")
                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkId As XmlAttribute = checkNode.Attributes("ChkID")
                                If checkId Is Nothing OrElse String.IsNullOrEmpty(checkId.Value) OrElse Not Integer.TryParse(checkId.Value, orderId) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim infoNode2 As XmlElement = msgNode("Info")
                                Dim terminal As String
                                If infoNode2 IsNot Nothing Then
                                    Dim attrib = infoNode2.Attributes("Terminal")
                                    If attrib IsNot Nothing Then
                                        terminal = attrib.Value
                                    End If
                                End If
                                response = New MemoryStream
                                settings = New XmlWriterSettings
                                settings.Encoding = New UTF8Encoding(False)

                                TW = XmlWriter.Create(response, settings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "UnLock")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)
                                TW.WriteStartElement("Status")
                                ' With no entry, the order was never locked or was already
                                ' released, and this is reported as Result 1.
                                If mLocked.ContainsKey(orderId) Then
                                    If mLocked(orderId) = terminal Then
                                        mLocked.Remove(orderId)
                                        TW.WriteAttributeString("Result", "0")
                                        TW.WriteEndElement()
                                        TW.WriteStartElement("Data")
                                        TW.WriteStartElement("Check")
                                        TW.WriteAttributeString("ChkID", orderId)
                                        TW.WriteEndElement()
                                        TW.WriteEndElement()
                                    Else
                                        TW.WriteAttributeString("Result", "1")
                                        WriteAttribute(TW, "Text", "Ordren var ikke låst av din terminal")
                                        TW.WriteEndElement()
                                    End If
                                Else
                                    TW.WriteAttributeString("Result", "1")
                                    WriteAttribute(TW, "Text", "Ordren var ikke låst")
                                    TW.WriteEndElement()
                                End If
                                TW.WriteEndElement()

                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(response, ns, headerBuffer)
                                TW.Close()
                                response.Dispose()
                            ' Bonus stores the Check element's BAN attribute against the order ID.
                            ' The order itself is not loaded, so any integer ChkID is accepted. A
                            ' blank or missing BAN gives Result 1 and stores nothing.
                            Case "Bonus"
                                Dim orderId As Integer
                                dataNode = msgNode("Data")
                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkNode As XmlElement = dataNode("Check")
                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkId As XmlAttribute = checkNode.Attributes("ChkID")
                                If checkId Is Nothing OrElse String.IsNullOrEmpty(checkId.Value) OrElse Not Integer.TryParse(checkId.Value, orderId) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                response = New MemoryStream
                                settings = New XmlWriterSettings
                                settings.Encoding = New UTF8Encoding(False)

                                TW = XmlWriter.Create(response, settings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Bonus")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)
                                TW.WriteStartElement("Status")
                                Dim ban = checkNode.Attributes("BAN")
                                If ban IsNot Nothing AndAlso Not String.IsNullOrEmpty(ban.Value) Then
                                    ' A later BAN for the same order replaces the earlier one.
                                    If mBonus.ContainsKey(orderId) Then
                                        mBonus(orderId) = ban.Value
                                    Else
                                        mBonus.Add(orderId, ban.Value)
                                    End If

                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()
                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", orderId)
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
                                WriteToTCP(response, ns, headerBuffer)
                                TW.Close()
                                response.Dispose()
                            ' ChangeAmount reports what is still owed on an order, in hundredths,
                            ' without changing anything. The lock table is not consulted, so any
                            ' terminal may ask.
                            Case "ChangeAmount"
                                Dim orderId As Integer
                                dataNode = msgNode("Data")
                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkNode As XmlElement = dataNode("Check")
                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkId As XmlAttribute = checkNode.Attributes("ChkID")
                                If checkId Is Nothing OrElse String.IsNullOrEmpty(checkId.Value) OrElse Not Integer.TryParse(checkId.Value, orderId) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                response = New MemoryStream
                                settings = New XmlWriterSettings
                                settings.Encoding = New UTF8Encoding(False)

                                TW = XmlWriter.Create(response, settings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "ChangeAmount")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)
                                TW.WriteStartElement("Status")
                                ' An order whose ID comes back as 0 is reported as not found with
                                ' Result 1 and no Data element.
                                currentOrder = New Order(orderId)
                                If currentOrder.ID = 0 Then
                                    TW.WriteAttributeString("Result", "1")
                                    TW.WriteAttributeString("Text", "Fant ikke ordren")
                                    TW.WriteEndElement()
                                Else
                                    TW.WriteAttributeString("Result", "0")
                                    TW.WriteEndElement()
                                    TW.WriteStartElement("Data")
                                    TW.WriteStartElement("Check")
                                    TW.WriteAttributeString("ChkID", orderId)
                                    Dim amountDue = currentOrder.Amount
                                    For Each payment In currentOrder.CashPayments
                                        amountDue -= (payment.Amount - payment.Tip)
                                    Next
                                    ' Overpayment is clamped, so any amount due at or below zero
                                    ' is sent as NewAmount 0. For 500 owed and 200 paid without
                                    ' tip, NewAmount is 30000.
                                    If amountDue <= 0 Then
                                        TW.WriteAttributeString("NewAmount", 0)
                                    Else
                                        TW.WriteAttributeString("NewAmount", (amountDue * 100).ToString("0"))
                                    End If
                                    TW.WriteEndElement()
                                    TW.WriteEndElement()
                                End If
                                TW.WriteEndElement()

                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(response, ns, headerBuffer)
                                TW.Close()
                                response.Dispose()
                            ' Pay records a payment on an order. When nothing is left to pay, it
                            ' marks the order sold, chooses its settle group and signs it. ChkID,
                            ' Amount, Tip, Total and IssuerID are all required. If any is missing
                            ' or not an integer, the connection closes without a reply before the
                            ' order is touched.
                            Case "Pay"
                                Dim orderId As Integer
                                dataNode = msgNode("Data")
                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkNode As XmlElement = dataNode("Check")
                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkId As XmlAttribute = checkNode.Attributes("ChkID")
                                If checkId Is Nothing OrElse String.IsNullOrEmpty(checkId.Value) OrElse Not Integer.TryParse(checkId.Value, orderId) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim amount As Decimal
                                Dim amountAttrib As XmlAttribute = checkNode.Attributes("Amount")
                                ' amount is a Decimal, so VB passes a temporary Integer to
                                ' TryParse and copies the parsed value back. Amounts arrive as
                                ' whole hundredths: Amount="12550" becomes 125.50. A value such as
                                ' "125.50" fails TryParse and ends the request.
                                If amountAttrib IsNot Nothing AndAlso Not String.IsNullOrEmpty(amountAttrib.Value) AndAlso Integer.TryParse(amountAttrib.Value, amount) Then
                                    amount = amount / 100
                                Else
                                    EventLog.WriteEntry("ALTALIO Service", "Bad Amount attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim tip As Decimal
                                Dim tipAttrib As XmlAttribute = checkNode.Attributes("Tip")
                                ' Tip must be present even when there is no tip, for example
                                ' Tip="0", otherwise the request ends here.
                                If tipAttrib IsNot Nothing AndAlso Not String.IsNullOrEmpty(tipAttrib.Value) AndAlso Integer.TryParse(tipAttrib.Value, tip) Then
                                    tip = tip / 100
                                Else
                                    EventLog.WriteEntry("ALTALIO Service", "Bad Tip attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim total As Decimal
                                Dim totalAttrib As XmlAttribute = checkNode.Attributes("Total")
                                If totalAttrib IsNot Nothing AndAlso Not String.IsNullOrEmpty(totalAttrib.Value) AndAlso Integer.TryParse(totalAttrib.Value, total) Then
                                    total = total / 100
                                Else
                                    EventLog.WriteEntry("ALTALIO Service", "Bad Total attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                ' A zero Total is replaced by Amount plus Tip. Amount 50000 and
                                ' Tip 5000 with Total 0 give a total of 550.00.
                                If total = 0 Then
                                    total = amount + tip
                                End If
                                Dim CashPaymentID As XmlAttribute = checkNode.Attributes("IssuerID")
                                Dim IssuerID As Integer
                                ' IssuerID must parse as an integer. Its value selects the payment
                                ' ID used below.
                                If CashPaymentID Is Nothing OrElse String.IsNullOrEmpty(CashPaymentID.Value) OrElse Not Integer.TryParse(CashPaymentID.Value, IssuerID) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad IssuerID attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim UnLock As XmlAttribute = checkNode.Attributes("UnLock")
                                ' The lock is dropped before the order is loaded, so it is
                                ' released even when the order turns out not to exist. The
                                ' terminal is not compared, unlike in UnLock. Remove on an absent
                                ' key does nothing.
                                If UnLock IsNot Nothing AndAlso UnLock.Value.ToLower = "true" Then
                                    mLocked.Remove(orderId)
                                End If

                                response = New MemoryStream
                                settings = New XmlWriterSettings
                                settings.Encoding = New UTF8Encoding(False)

                                TW = XmlWriter.Create(response, settings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", "Pay")
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)
                                TW.WriteStartElement("Status")
                                ' The order is loaded only after every attribute has been
                                ' validated and any lock released.
                                currentOrder = New Order(orderId)
                                If currentOrder.ID = 0 Then
                                    TW.WriteAttributeString("Result", "1")
                                    TW.WriteAttributeString("Text", "Fant ikke ordren")
                                    TW.WriteEndElement()
                                Else
                                    ' A payment is added only for a positive total. A zero total,
                                    ' with zero Amount and Tip, just recalculates the amount due.
                                    If total > 0 Then
                                        ' Issuer IDs 31 and 201 are stored with payment ID -1, and
                                        ' every other issuer ID is passed through unchanged. The
                                        ' constructor that takes a tip is used only when the tip
                                        ' is non-zero.
                                        If IssuerID = 31 OrElse IssuerID = 201 Then
                                            If tip <> 0 Then
                                                currentOrder.CashPayments.Add(New CashPayment(-1, currentOrder, total, String.Empty, , tip))
                                            Else
                                                currentOrder.CashPayments.Add(New CashPayment(-1, total, currentOrder))
                                            End If
                                        Else
                                            If tip <> 0 Then
                                                currentOrder.CashPayments.Add(New CashPayment(IssuerID, currentOrder, total, String.Empty, , tip))
                                            Else
                                                currentOrder.CashPayments.Add(New CashPayment(IssuerID, total, currentOrder))
                                            End If
                                        End If

                                        ' CustomerReceipt is read from Data, not from Check, and
                                        ' only when a payment was added. Only ReceiptLine children
                                        ' are kept. Their texts are joined with line breaks and
                                        ' attached to the order, and nothing is attached when
                                        ' there are none.
                                        Dim customerReceiptNode = dataNode("CustomerReceipt")
                                        If customerReceiptNode IsNot Nothing Then
                                            Dim custReceipt = New List(Of String)
                                            For Each rcptNode As XmlNode In customerReceiptNode.ChildNodes
                                                If rcptNode.Name = "ReceiptLine" Then
                                                    custReceipt.Add(rcptNode.InnerText)
                                                End If
                                            Next
                                            If custReceipt.Count > 0 Then
                                                currentOrder.AddRecieptText(String.Join(vbNewLine, custReceipt.ToArray))
                                            End If
                                        End If
                                    End If

                                    ' This is computed after the new payment was added, so it
                                    ' already includes this request.
                                    Dim amountDue = currentOrder.Amount
                                    For Each payment In currentOrder.CashPayments
                                        amountDue -= (payment.Amount - payment.Tip)
                                    Next
                                    ' Zero or less means fully paid. The order is marked sold and
                                    ' dated now, then its settle group is chosen before it is
                                    ' saved.
                                    If amountDue <= 0 Then
                                        currentOrder.SetOrderType(DRANEVEX.OrderType.Sold)
                                        currentOrder.InvoiceDate = Now
                                        currentOrder.DueDate = Now
                                        ' MachineId selects the settle group. A negative value
                                        ' uses a group per terminal, named from the Info element's
                                        ' Terminal. A positive value is the ID of a fixed group.
                                        ' Zero matches no case and keeps the order's current
                                        ' group.
                                        Select Case My.Settings.MachineId
                                            Case Is < 0
                                                infoNode = msgNode("Info")
                                                If infoNode IsNot Nothing Then
                                                    Dim attrib = infoNode.Attributes("Terminal")
                                                    If attrib Is Nothing OrElse String.IsNullOrWhiteSpace(attrib.Value) Then
                                                        EventLog.WriteEntry("ALTALIO Service", "Termial attribute in Info Node was blank or missing (Order is settled at same group it was saved with)")
                                                    Else
                                                        ' The group is looked up by a machine ID built from
                                                        ' the trimmed Terminal value. When the lookup leaves
                                                        ' ID 0, a new bank-terminal group is created with
                                                        ' zero change and cash balance, marked in use, and
                                                        ' assigned to the order.
                                                        Dim dtg As New SelviFenGroup
                                                        dtg.SetMachineId("Pay@Table: " & attrib.Value.Trim)
                                                        If dtg.ID = 0 Then
                                                            dtg.Name = "Bankterminal " & attrib.Value.Trim
                                                            dtg.Change = 0
                                                            dtg.CashBalance = 0
                                                            dtg.SetMachineType(MachineType.BankTerminal)
                                                            dtg.SetStatus(SelviFenGroupStatus.InUse)
                                                            Try
                                                                dtg.AcceptChanges()
                                                                ' Only the group ID on the order changes here; the
                                                                ' order itself is written later by Save.
                                                                currentOrder.SelviFenGroup.ID = dtg.ID
                                                            Catch ex0 As Exception
                                                                ' If the new group cannot be saved, the order keeps
                                                                ' the group it was saved with.
                                                                EventLog.WriteEntry("ALTALIO Service", "Could not create bank terminal settle group (Order is settled at same group it was saved with): " & ex0.Message)
                                                            End Try
                                                        End If
                                                    End If
                                                Else
                                                    EventLog.WriteEntry("ALTALIO Service", "InfoNode with terminal id was missing (Order is settled at same group it was saved with)")
                                                End If

                                            Case Is > 0
                                                ' MachineId is passed straight to the group
                                                ' constructor. An ID of 0 or less afterwards means
                                                ' no such group, and the order's group stays
                                                ' unchanged.
                                                Dim dtg As New SelviFenGroup(My.Settings.MachineId)
                                                If dtg.ID > 0 Then
                                                    currentOrder.SelviFenGroup.ID = dtg.ID
                                                Else
                                                    EventLog.WriteEntry("ALTALIO Service", "Machine Id to use with pay@table do not exist (Order is settled at same group it was saved with): " & My.Settings.MachineId)
                                                End If
                                        End Select
                                        ' The chosen group is set in use when it is not already. A
                                        ' failure to save that status is logged, and the sale
                                        ' continues.
                                        If currentOrder.SelviFenGroup.Status <> DRANEVEX.SelviFenGroupStatus.InUse Then
                                            currentOrder.SelviFenGroup.SetStatus(SelviFenGroupStatus.InUse)
                                            Try
                                                currentOrder.SelviFenGroup.AcceptChanges()
                                            Catch ex As Exception
                                                EventLog.WriteEntry("ALTALIO Service", "Could not set selvifengroup to InUse: " & currentOrder.SelviFenGroup.Name)
                                            End Try

                                        End If
                                        ' The order is saved before the signature is generated.
                                        ' When signing fails, the order is rolled back below.
                                        currentOrder.Save()
                                        If SignatureLog.GenerateSignature(currentOrder) Then
                                            ' On success, the check is reported closed with
                                            ' AmountDue 0. ChangeAmount is added in hundredths
                                            ' when the order is overpaid: 500 owed and 520 paid
                                            ' without tip leaves -20 due and gives ChangeAmount
                                            ' 2000.
                                            TW.WriteAttributeString("Result", "0")
                                            TW.WriteEndElement()
                                            TW.WriteStartElement("Data")
                                            TW.WriteStartElement("Check")
                                            TW.WriteAttributeString("ChkID", orderId)
                                            TW.WriteAttributeString("Closed", 1)
                                            TW.WriteAttributeString("AmountDue", 0)
                                            If amountDue < 0 Then
                                                TW.WriteAttributeString("ChangeAmount", (amountDue * -100).ToString("0"))
                                            End If
                                            TW.WriteEndElement()
                                            TW.WriteEndElement()
                                        Else
                                            ' On a failed signature, the order goes back to
                                            ' NotStarted and loses its dates. It loses all of its
                                            ' cash payments, not only the one from this request,
                                            ' and is saved with AcceptChanges before Result 1 is
                                            ' sent.
                                            currentOrder.SetOrderType(DRANEVEX.OrderType.NotStarted)
                                            currentOrder.InvoiceDate = Nothing
                                            currentOrder.DueDate = Nothing
                                            currentOrder.CashPayments.Clear()
                                            currentOrder.AcceptChanges()
                                            TW.WriteAttributeString("Result", "1")
                                            TW.WriteAttributeString("Text", "Klarte ikke å lage signatur i loggen for salget")
                                            TW.WriteEndElement()
                                        End If
                                    Else
                                        ' A partly paid order is saved with the new payment and
                                        ' reported as still open. The remaining amount is sent in
                                        ' hundredths, so 500 owed with 200 paid gives AmountDue
                                        ' 30000.
                                        currentOrder.Save()
                                        TW.WriteAttributeString("Result", "0")
                                        TW.WriteEndElement()
                                        TW.WriteStartElement("Data")
                                        TW.WriteStartElement("Check")
                                        TW.WriteAttributeString("ChkID", orderId)
                                        TW.WriteAttributeString("Closed", 0)
                                        TW.WriteAttributeString("AmountDue", (amountDue * 100).ToString("0"))
                                        TW.WriteEndElement()
                                        TW.WriteEndElement()
                                    End If
                                End If
                                TW.WriteEndElement()

                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(response, ns, headerBuffer)
                                TW.Close()
                                response.Dispose()
                            ' PreReceipt and Receipt both build the order's receipt as ReceiptLine
                            ' elements, and the reply's ID repeats the request's ID. The request
                            ' is validated the same way as in Lock.
                            Case "PreReceipt", "Receipt"
                                Dim orderId As Integer
                                dataNode = msgNode("Data")
                                If dataNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkNode As XmlElement = dataNode("Check")
                                If checkNode Is Nothing Then
                                    EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If
                                Dim checkId As XmlAttribute = checkNode.Attributes("ChkID")
                                If checkId Is Nothing OrElse String.IsNullOrEmpty(checkId.Value) OrElse Not Integer.TryParse(checkId.Value, orderId) Then
                                    EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & strXMl)
                                    ns.Close()
                                    client.Close()
                                    Exit Sub
                                End If

                                ' The receipt content comes from this order and from the company
                                ' and print setup objects created next.
                                currentOrder = New Order(orderId)
                                Dim companySetup As New Setup
                                Dim printSetup As New SetupPrinting
                                response = New MemoryStream()
                                settings = New XmlWriterSettings()
                                settings.Encoding = New System.Text.UTF8Encoding(False)
                                TW = XmlWriter.Create(response, settings)
                                TW.WriteStartDocument()
                                TW.WriteStartElement("Message")
                                TW.WriteAttributeString("ID", msgNode.Attributes("ID").Value)
                                TW.WriteAttributeString("Direction", "Response")
                                TW.WriteAttributeString("Sender", "ALTALIO Service " & My.Application.Info.Version.ToString)
                                TW.WriteStartElement("Status")
                                ' Receipts always report Result 0.
                                TW.WriteAttributeString("Result", "0")
                                TW.WriteEndElement()
                                TW.WriteStartElement("Data")
                                TW.WriteStartElement("Check")
                                ' ChkID is taken from the loaded order rather than from the
                                ' request.
                                TW.WriteAttributeString("ChkID", currentOrder.ID)
                                TW.WriteEndElement()
                                ' Names longer than 24 characters are printed condensed and
                                ' centred in 44 columns. Shorter names are centred in 24 normal
                                ' columns.
                                If companySetup.Name.Length > 24 Then
                                    WriteElement(TW, companySetup.Name, False, False, False, True, True)
                                Else
                                    WriteElement(TW, companySetup.Name, False, False, False, False, True)
                                End If
                                If Not String.IsNullOrEmpty(companySetup.Name2) Then
                                    WriteElement(TW, companySetup.Name2, False, False, False, True, True)
                                End If
                                ' The organisation number line is condensed and centred.
                                WriteElement(TW, "Org.nr: " & companySetup.CompanyNo, False, False, False, True, True)
                                ' Separator lines are 24 dashes, one normal-width line.
                                WriteElement(TW, "------------------------", False, False, False, False, False)
                                ' A sold order gets the sales heading. Any other order type gets
                                ' the provisional heading plus a double-height line stating that
                                ' it is not a purchase receipt.
                                If currentOrder.OrderType = OrderType.Sold Then
                                    WriteElement(TW, "Salgskvittering", False, False, False, False, True)
                                Else
                                    WriteElement(TW, "Foreløpig kvittering", False, False, False, False, True)
                                    WriteElement(TW, "IKKE KVITTERING FOR KJØP", False, True, False, False, True)
                                End If
                                WriteElement(TW, "------------------------", False, False, False, False, False)

                                ' Date and time are padded to 24 characters and the order number
                                ' is right-aligned in 20, giving a 44-character condensed line.
                                ' The date is the time the receipt is built, not the order's
                                ' invoice date.
                                WriteElement(TW, ("Dato: " & Now.ToShortDateString & " " & Now.ToShortTimeString).PadRight(24) & ("Ordre.nr: " & currentOrder.ID.ToString).PadLeft(20), False, False, False, True, False)

                                WriteElement(TW, "Vår ref: " & currentOrder.Employee.Name, False, False, False, True, False)
                                ' This prints the order's settle group ID, which Pay may have
                                ' changed when it closed the order.
                                WriteElement(TW, "Kasse id: " & currentOrder.SelviFenGroup.ID, False, False, False, True, False)
                                WriteElement(TW, "Kvitteringsid: " & SignatureLog.GetReceiptNo(currentOrder), False, False, False, True, False)
                                WriteElement(TW, "------------------------", False, False, False, False, False)
                                ' Each line uses 44 condensed columns: the count in 5 and the
                                ' description in 26, each cut to that width, then the amount
                                ' right-aligned in 12. A count of 2 prints as four spaces followed
                                ' by 2.
                                For Each line In currentOrder.OrderLines
                                    WriteElement(TW, line.Count.ToString("0.###").PadLeft(5).Substring(0, 5) & " " & line.Description.PadRight(26).Substring(0, 26) & line.Amount.ToString("# ##0.00").PadLeft(12), False, False, False, True, False)
                                Next
                                WriteElement(TW, "------------------------", False, False, False, False, False)
                                ' The total line is 14 + 10 = 24 characters, the normal width.
                                WriteElement(TW, "Total".PadLeft(14) & currentOrder.Amount.ToString("# ##0.00").PadLeft(10), False, False, False, False, False)
                                ' Empty ReceiptLine elements act as spacer lines in the receipt.
                                WriteElement(TW, "", False, False, False, False, False)
                                For Each vat In currentOrder.VatSpecification
                                    ' Deductible VAT entries print the rate, vat.Amount in
                                    ' parentheses and vat.Vat. Every other VAT type prints a
                                    ' non-deductible line with only vat.Amount.
                                    If vat.VatType = VatTypeEnum.Fradrag Then
                                        WriteElement(TW, "    Herav " & vat.Percentage.ToString("0.#") & "% mva (" & vat.Amount.ToString("n") & ")" & "       " & vat.Vat.ToString("n"), False, False, False, True, False)
                                    Else
                                        WriteElement(TW, "    Ikke fradragsberettiget (" & vat.Amount.ToString("n") & ")", False, False, False, True, False)
                                    End If
                                Next
                                WriteElement(TW, "", False, False, False, False, False)
                                ' The amount due uses the same rule as elsewhere. Tips are summed
                                ' separately so that one tips line can be printed when any tip was
                                ' paid.
                                Dim amountDue = currentOrder.Amount
                                Dim tips As Decimal
                                For Each payment In currentOrder.CashPayments
                                    amountDue -= (payment.Amount - payment.Tip)
                                    tips += payment.Tip
                                    ' The payment name is left-aligned in 15 columns, then
                                    ' indented to 20 and cut at 20. The amount is right-aligned in
                                    ' 8 and cut to its first 8 characters.
                                    WriteElement(TW, payment.Name.PadRight(15).PadLeft(20).Substring(0, 20) & payment.Amount.ToString("# ##0.00").PadLeft(8).Substring(0, 8), False, False, False, True, False)
                                Next
                                If tips > 0 Then
                                    WriteElement(TW, "", False, False, False, False, False)
                                    ' The tips line uses the same 20 + 8 layout as the payment
                                    ' lines.
                                    WriteElement(TW, ("Tips").PadRight(15).PadLeft(20).Substring(0, 20) & tips.ToString("# ##0.00").PadLeft(8).Substring(0, 8), False, False, False, True, False)
                                End If
                                ' A positive remainder prints what is left to pay, and a negative
                                ' one prints the change to give back. Exactly zero prints neither.
                                If amountDue > 0 Then
                                    WriteElement(TW, "", False, False, False, False, False)
                                    WriteElement(TW, "    Å betale " & amountDue.ToString("# ##0.00"), False, False, False, False, False)
                                ElseIf amountDue < 0 Then
                                    WriteElement(TW, "", False, False, False, False, False)
                                    WriteElement(TW, "     Tilbake " & (-amountDue).ToString("# ##0.00"), False, False, False, False, False)
                                End If

                                TW.WriteEndElement()
                                TW.WriteEndElement()
                                TW.WriteEndDocument()
                                TW.Flush()
                                WriteToTCP(response, ns, headerBuffer)
                                TW.Close()
                                response.Dispose()
                                ' The receipt is logged only after the reply has been sent: as a
                                ' bill for sold orders and as a receipt otherwise. Any exception
                                ' from logging is swallowed, so it never reaches the outer
                                ' handler.
                                Try
                                    If currentOrder.OrderType = OrderType.Sold Then
                                        Log.WriteLog(LogTypeEnum.GaveBill, My.Computer.Name, My.User.Name, currentOrder.ID, currentOrder.Employee.ID, currentOrder.Employee.Name, currentOrder.Customer.ID, currentOrder.Customer.CustomerNo, Tools.GetCashReceipt(LogTypeEnum.GaveBill, currentOrder, companySetup, printSetup), currentOrder.Amount, currentOrder.SelviFenGroup.ID, True)
                                    Else
                                        Log.WriteLog(LogTypeEnum.GaveReceipt, My.Computer.Name, My.User.Name, currentOrder.ID, currentOrder.Employee.ID, currentOrder.Employee.Name, currentOrder.Customer.ID, currentOrder.Customer.CustomerNo, Tools.GetCashReceipt(LogTypeEnum.GaveReceipt, currentOrder, companySetup, printSetup), currentOrder.Amount, currentOrder.SelviFenGroup.ID, True)
                                    End If
                                Catch ex As Exception

                                End Try
                        End Select

                    Else
                        ' A valid marker with a kind other than 8 is only logged.
                        EventLog.WriteEntry("ALTALIO Service", "Response received: " & BitConverter.ToString(headerBuffer))
                    End If
                Else
                    EventLog.WriteEntry("ALTALIO Service", "Illegal header: " & BitConverter.ToString(headerBuffer))
                End If

            End If
            ' This is the normal end of every handled request, including unknown IDs and headers
            ' that are not requests.
            ns.Close()
            client.Close()
        Catch ex As Exception
            ' Exceptions from reads, missing attributes or order handling are logged here, along
            ' with the inner message when there is one.
            EventLog.WriteEntry("ALTALIO Service", "Error: " & ex.Message)
            If ex.InnerException IsNot Nothing Then EventLog.WriteEntry("ALTALIO Service", "Inner exception: " & ex.InnerException.Message)
        Finally
            ' Queuing the next accept in Finally keeps the listener serving after both success and
            ' failure. Because it happens only after the current connection is done, connections
            ' are handled one at a time.
            TcpListener.BeginAcceptTcpClient(AddressOf DoAcceptTcpClientCallback, TcpListener)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one ReceiptLine element with a Text attribute and optional formatting flags. Centring
    ''' pads on the left with half the free space for the line width implied by the flags: 12 for
    ''' double width, 44 for condensed, 24 otherwise. Double width takes precedence over condensed.
    ''' Condensed text is cut to 44 characters after centring; other widths are never cut.
    ''' </summary>
    Private Sub WriteElement(ByVal TW As XmlWriter, ByVal text As String, ByVal doubleWidth As Boolean, ByVal doubleHeight As Boolean, ByVal bold As Boolean, ByVal condenced As Boolean, Optional ByVal Center As Boolean = False)
        TW.WriteStartElement("ReceiptLine")
        TW.WriteStartAttribute("Text")
        If Center Then
            If doubleWidth Then
                If text.Length < 12 Then
                    ' Double-width text fits half as many characters as normal text, so it is
                    ' centred in 12 columns.
                    text = Space((12 - text.Length) / 2) & text
                End If
            ElseIf condenced Then
                If text.Length < 44 Then
                    ' Math.Floor always rounds the half down here: a 31-character name gets
                    ' Floor(13 / 2) = 6 spaces.
                    text = Space(Math.Floor((44 - text.Length) / 2)) & text
                End If
            Else
                If text.Length < 24 Then
                    ' The Double result is converted to Integer for Space with round-half-to-even.
                    ' A 15-character heading gets (24 - 15) / 2 = 4.5, which becomes 4 spaces.
                    text = Space((24 - text.Length) / 2) & text
                End If
            End If
        End If
        ' Truncation happens after centring, so a condensed line never exceeds 44 characters.
        If condenced AndAlso text.Length > 44 Then
            text = text.Substring(0, 44)
        End If
        ' The text is HTML-encoded and then written raw, so characters such as & and < are escaped
        ' once, by HtmlEncode, instead of by the writer. Passing the encoded text to WriteString
        ' would escape it a second time.
        TW.WriteRaw(HttpUtility.HtmlEncode(text))
        TW.WriteEndAttribute()


        ' Each flag is written only when set, as the Boolean True converted to text.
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
    ''' Writes an attribute with the same encode-then-write-raw approach as WriteElement. It is used
    ''' for order references and several fixed status texts.
    ''' </summary>
    Private Sub WriteAttribute(ByVal TW As XmlWriter, ByVal Attribute As String, ByVal value As String)

        TW.WriteStartAttribute(Attribute)
        TW.WriteRaw(HttpUtility.HtmlEncode(value))
        TW.WriteEndAttribute()


    End Sub
    ''' <summary>
    ''' Frames a finished XML reply as a 24-byte header followed by the body, sent in one Write. The
    ''' stream must already have been flushed by its XmlWriter, since its Length is read here.
    ''' Afterwards the header and the body are logged in hex, and the body is logged again as text.
    ''' </summary>
    Private Sub WriteToTCP(ByVal stream As MemoryStream, ByVal tcpStream As NetworkStream, ByVal header As Byte())
        Dim bytes(23) As Byte
        bytes(0) = &HF1
        bytes(1) = &HF1
        bytes(2) = &HF1
        ' Kind 9 marks a reply, where incoming requests carry kind 8.
        bytes(3) = &H9
        ' Bytes 4-7 hold the body length plus 16, and bytes 20-23 hold the body length, both
        ' big-endian. For a 300-byte body these are 00 00 01 3C and 00 00 01 2C.
        bytes(4) = (stream.Length + 16) >> 24 And &HFF
        bytes(5) = (stream.Length + 16) >> 16 And &HFF
        bytes(6) = (stream.Length + 16) >> 8 And &HFF
        bytes(7) = (stream.Length + 16) And &HFF
        ' Bytes 8-11 and 16-19 are copied from the request header, and bytes 12-15 are zero. The
        ' reply therefore carries the request's values in those positions.
        bytes(8) = header(8)
        bytes(9) = header(9)
        bytes(10) = header(10)
        bytes(11) = header(11)
        bytes(12) = 0
        bytes(13) = 0
        bytes(14) = 0
        bytes(15) = 0
        bytes(16) = header(16)
        bytes(17) = header(17)
        bytes(18) = header(18)
        bytes(19) = header(19)
        bytes(20) = stream.Length >> 24 And &HFF
        bytes(21) = stream.Length >> 16 And &HFF
        bytes(22) = stream.Length >> 8 And &HFF
        bytes(23) = stream.Length And &HFF
        ' Concat joins the header and the body into one array, so both go out in a single Write
        ' call.
        tcpStream.Write(bytes.Concat(stream.ToArray).ToArray, 0, 24 + stream.Length)
        EventLog.WriteEntry("ALTALIO Service", "Sending header: " & BitConverter.ToString(bytes))
        EventLog.WriteEntry("ALTALIO Service", "Sending data: " & BitConverter.ToString(stream.ToArray))
        ' The position is reset because the writer left it at the end, and the reader would
        ' otherwise find nothing to log. Each caller disposes the stream after this returns.
        stream.Position = 0
        Dim sr As New StreamReader(stream)
        EventLog.WriteEntry("ALTALIO Service", "Sending data: " & sr.ReadToEnd)
    End Sub
    ''' <summary>
    ''' Sends a reply that has only a Status element with Result 1 and the given message, and echoes
    ''' the request's ID. Unlike WriteAttribute, the message goes through WriteAttributeString, so
    ''' the writer does its own escaping.
    ''' </summary>
    Private Sub WriteErrorToTcp(ByVal message As String, ByVal tcpStream As NetworkStream, ByVal header As Byte(), ByVal ID As String)
        Dim response = New MemoryStream()
        Dim settings = New XmlWriterSettings()
        settings.Encoding = New System.Text.UTF8Encoding(False)
        Dim TW As XmlWriter = XmlWriter.Create(response, settings)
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
        WriteToTCP(response, tcpStream, header)
        TW.Close()
        response.Dispose()

    End Sub

End Class
