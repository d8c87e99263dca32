' Runs a TCP server on port 8777 that takes framed XML requests about orders and answers each with
' a framed XML response. Listen starts the listener and the first asynchronous accept.
' DoAcceptTcpClientCallback reads a 24-byte header and a body whose length the header gives, then
' parses the body as a Message element. It dispatches on the Message ID to list, lock, unlock or
' pay orders, or to build receipt lines, and starts the next accept in its Finally block.
' Responses are built by an XmlWriter in a MemoryStream and framed by WriteToTCP; WriteErrorToTcp
' wraps a failure text the same way. Across connections, only the listener and the list of locked
' check IDs are shared.
Imports System.Net.Sockets
Imports System.Net
Imports System.Text

Public Class Nets

  ''' <summary>
  ''' Shared between Listen, EndListen and the callback's Finally block, which uses it to start the
  ''' next accept.
  ''' </summary>
  Private TcpListener As TcpListener
  ''' <summary>
  ''' The port Listen binds on all local addresses; it is also written into each log entry about
  ''' listening.
  ''' </summary>
  Private mPort As Integer = 8777
  ''' <summary>
  ''' Check IDs locked by Lock requests. Only UnLock, or a Pay with UnLock="True", removes an ID.
  ''' The list lives only in memory, so every lock is gone when the process restarts.
  ''' </summary>
  Private mLocked As New List(Of Integer)

  ''' <summary>
  ''' Binds to every interface, starts listening and starts one asynchronous accept. The listener is
  ''' passed as the async state, and the callback reads it back from there. Errors from
  ''' BeginAcceptTcpClient are only logged, so on failure nothing is accepting.
  ''' </summary>
  Public Sub Listen()
    TcpListener = New System.Net.Sockets.TcpListener(New Net.IPEndPoint(System.Net.IPAddress.Any, mPort))
    TcpListener.Start()
    Try
      TcpListener.BeginAcceptTcpClient(AddressOf DoAcceptTcpClientCallback, TcpListener)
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
  ''' Stops the listener. Does nothing if Listen was never called.
  ''' </summary>
  Public Sub EndListen()
    If Not TcpListener Is Nothing Then
      TcpListener.Stop()
    End If
  End Sub

  ''' <summary>
  ''' Handles one connection from start to finish: it reads the header and body, validates the XML,
  ''' builds and sends one response, then closes the connection. Every GoTo Exit_Sub leaves the Try
  ''' block, so Finally still runs and the next accept is always started. The next accept starts
  ''' only after this one finishes, so connections are handled one after another and mLocked is
  ''' touched by one callback at a time.
  ''' </summary>
  Private Sub DoAcceptTcpClientCallback(ByVal ar As IAsyncResult)
    ' Get the listener that handles the client request.
    Try
      EventLog.WriteEntry("ALTALIO Service", "Incoming Nets connection...")
      Dim listener As System.Net.Sockets.TcpListener = CType(ar.AsyncState, System.Net.Sockets.TcpListener)
      Dim TcpClient As System.Net.Sockets.TcpClient = listener.EndAcceptTcpClient(ar)
      Dim Stream As System.Net.Sockets.NetworkStream = TcpClient.GetStream
      If Stream.CanRead Then
        ' Fixed 24-byte header. Bytes 0-2 are a marker, byte 3 is the message kind and bytes 20-23
        ' are the body length. WriteToTCP later echoes bytes 8-11 and 16-19 back.
        Dim bytes(23) As Byte
        Stream.ReadTimeout = 10000
        Dim b As Integer = 0
        Dim numberOfBytesRead As Integer = 0
        Dim length As Integer = 24
        Dim startTime As Date = Date.Now
        ' Read may return fewer bytes than asked for, so it is repeated at offset b until all 24
        ' bytes are in. If the peer closes, Read returns 0 and the loop keeps turning until the
        ' 10-second check below ends it. A single Read blocked past ReadTimeout throws instead,
        ' which lands in the outer Catch.
        While b < length
          numberOfBytesRead = Stream.Read(bytes, b, length - b) 'Read can return anything from 0 to numBytesToRead. 
          'This method blocks until at least one byte is read.
          b += numberOfBytesRead ' there is more to read
          ' The wall-clock limit covers the whole header, not each Read, so a peer that sends one
          ' byte at a time is still cut off after 10 seconds.
          If Now > startTime.AddSeconds(10) Then
            EventLog.WriteEntry("ALTALIO Service", "Header to short: " & b)
            GoTo CloseStreams
          End If
        End While

        ' BitConverter.ToString renders bytes as hex pairs joined by hyphens, so this matches
        ' exactly three 0xF1 bytes. Any other prefix is logged as an illegal header and the
        ' connection closes without a reply.
        If BitConverter.ToString(bytes, 0, 3) = "F1-F1-F1" Then
          EventLog.WriteEntry("ALTALIO Service", "Request received: " & BitConverter.ToString(bytes))
          ' Kind 8 is handled as a request. Any other kind is only logged, and no reply is sent.
          If bytes(3) = 8 Then 'Request
            b = 0
            ' Big-endian body length. For example, header bytes 00 00 01 2C give 0*16777216 +
            ' 0*65536 + 1*256 + 44 = 300. The arithmetic is done in Integer, so a top byte of 128
            ' or more overflows and goes to the outer Catch.
            length = bytes(20) * 16777216 + bytes(21) * 65536 + bytes(22) * 256 + bytes(23)
            EventLog.WriteEntry("ALTALIO Service", "BytesToReceive: " & length)
            Dim received As New System.IO.MemoryStream
            ' The body is read in chunks of at most 8192 bytes. Each Read asks only for what is
            ' still missing, so no bytes beyond the declared length are taken from the stream.
            Dim chunk(8191) As Byte
            startTime = Date.Now
            While b < length
              numberOfBytesRead = Stream.Read(chunk, 0, Math.Min(chunk.Length, length - b)) 'Read can return anything from 0 to numBytesToRead. 
              'This method blocks until at least one byte is read.
              received.Write(chunk, 0, numberOfBytesRead)
              b += numberOfBytesRead ' there is more to read
              ' As with the header, one 10-second budget covers the whole body. When it runs out,
              ' the partial body is discarded and no reply is sent.
              If Now > startTime.AddSeconds(10) Then
                EventLog.WriteEntry("ALTALIO Service", "Timeout: Bytes Received: " & b)
                GoTo CloseStreams
              End If
            End While 'We've got everything.
            Dim Message() As Byte = received.ToArray
            received.Dispose()
            Dim xmlDoc As New Xml.XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
            ' received XML.
            xmlDoc.XmlResolver = Nothing
            Dim xml As String = Encoding.UTF8.GetString(Message)
            EventLog.WriteEntry("ALTALIO Service", "XMl Received: " & xml)
            Try
              xmlDoc.LoadXml(xml)
            Catch ex As Exception
              EventLog.WriteEntry("ALTALIO Service", "Malformed XML: " & ex.Message & vbNewLine & xml)
              Stream.Close()
              TcpClient.Close()
              GoTo Exit_Sub
            End Try
            ' Item returns the document element only if it is named Message. Any other root gives
            ' Nothing here and closes the connection silently.
            Dim Message_Node As Xml.XmlElement = xmlDoc.Item("Message")
            If Message_Node Is Nothing Then
              EventLog.WriteEntry("ALTALIO Service", "Missing Message node: " & xml)
              Stream.Close()
              TcpClient.Close()
              GoTo Exit_Sub
            End If
            ' Both precondition checks send an error response with Result 1 before closing. If the
            ' Message has no ID attribute, .Value throws, and the outer Catch only logs it.
            If String.IsNullOrEmpty(PELLANOR.Database.CurrentDatabase) Then
              WriteErrorToTcp("DB og server er ikke satt opp. Kjør 'Konfigurer ALTALIO Service'.", Stream, bytes, Message_Node.Attributes("ID").Value)
              Stream.Close()
              TcpClient.Close()
              GoTo Exit_Sub
            End If
            Dim Setup As New DRANEVEX.Setup
            If Not DRANEVEX.Setup.SharedALTALIOService Then
              WriteErrorToTcp("Du har ikke aktivert ALTALIO Service i lisensen din.", Stream, bytes, Message_Node.Attributes("ID").Value)
              Stream.Close()
              TcpClient.Close()
              GoTo Exit_Sub
            End If
            ' Dispatch on the request ID. An ID that matches no Case gets no response; control
            ' reaches CloseStreams and the connection is closed.
            Select Case Message_Node.Attributes("ID").Value
              Case "Checks"
                Dim Data_Node As Xml.XmlElement = Message_Node.Item("Data")
                If Data_Node Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim User_Node As Xml.XmlElement = Data_Node.Item("User")
                If User_Node Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing User node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                ' Conditions are ANDed into a where-clause for the SmartList. Adding "1=0" when
                ' Login or SalesPoint is not an integer makes the result empty rather than
                ' ignoring the filter. Example: Login="5", Table="A'1" gives "Ordertype=0 and
                ' EmployeeId=5 and Reference like '%A''1%'".
                Dim filter As New List(Of String)
                filter.Add("Ordertype=0")
                Dim LoginAtt As Xml.XmlAttribute = User_Node.Attributes("Login")
                If Not LoginAtt Is Nothing Then
                  If Not String.IsNullOrEmpty(LoginAtt.Value) Then
                    Dim loginId As Integer
                    If Integer.TryParse(LoginAtt.Value, loginId) Then
                      filter.Add("EmployeeId=" & loginId)
                    Else
                      filter.Add("1=0")
                    End If
                  End If
                End If
                Dim SalesPointAtt As Xml.XmlAttribute = User_Node.Attributes("SalesPoint")
                If Not SalesPointAtt Is Nothing Then
                  If Not String.IsNullOrEmpty(SalesPointAtt.Value) Then
                    Dim salesPointId As Integer
                    If Integer.TryParse(SalesPointAtt.Value, salesPointId) Then
                      ' A null group is compared as 0, so SalesPoint="0" also matches orders with
                      ' no group.
                      filter.Add("isnull(SelviFenGroupId,0)=" & salesPointId)
                    Else
                      filter.Add("1=0")
                    End If
                  End If
                End If
                Dim TableAtt As Xml.XmlAttribute = User_Node.Attributes("Table")
                If Not TableAtt Is Nothing Then
                  If Not String.IsNullOrEmpty(TableAtt.Value) Then
                    ' Single quotes are doubled so the value stays one SQL string literal. The
                    ' match is a substring match on Reference.
                    filter.Add("Reference like '%" & TableAtt.Value.Replace("'", "''") & "%'")
                  End If
                End If
                Dim Order As New PELLANOR.SmartList(Of DRANEVEX.Order)(Join(filter.ToArray, " and "))
                ' Sorting is optional. An unknown or missing SearchOrder leaves the list in the
                ' order the SmartList loaded it.
                Dim SearchOrder As Xml.XmlAttribute = Data_Node.Attributes("SearchOrder")
                If Not SearchOrder Is Nothing Then
                  Select Case SearchOrder.Value
                    Case "TableNumber"
                      Order.ApplySort(Order.GetItemProperties(Nothing).Find("Reference", True), System.ComponentModel.ListSortDirection.Ascending)
                    Case "CheckName"
                      Order.ApplySort(Order.GetItemProperties(Nothing).Find("Customer.CustomerNo", True), System.ComponentModel.ListSortDirection.Ascending)
                    Case "CheckNumber"
                      Order.ApplySort(Order.GetItemProperties(Nothing).Find("ID", True), System.ComponentModel.ListSortDirection.Ascending)
                  End Select
                End If

                ' All response cases share this pattern: UTF-8 without a byte order mark into a
                ' MemoryStream, then Flush before WriteToTCP so the buffered XML is in the stream
                ' when its length is read.
                Dim ms As New System.IO.MemoryStream
                Dim tws As New Xml.XmlWriterSettings
                tws.Encoding = New System.Text.UTF8Encoding(False)
                Dim TW As Xml.XmlWriter = System.Xml.XmlWriter.Create(ms, tws)
                TW.WriteStartDocument()
                TW.WriteStartElement("Message")
                TW.WriteAttributeString("ID", "Checks")
                TW.WriteAttributeString("Direction", "Response")
                TW.WriteAttributeString("Sender", "GaldeRel 1.0.0.0")
                TW.WriteStartElement("Status")
                TW.WriteAttributeString("Result", "0")
                TW.WriteEndElement()
                TW.WriteStartElement("Data")
                ' Each order becomes one Check element. ChkID and ReceiptNro both carry the order
                ' ID, which is what Lock, Pay and the receipt requests later parse back from
                ' ChkID.
                For Each o As DRANEVEX.Order In Order
                  TW.WriteStartElement("Check")
                  TW.WriteAttributeString("ChkID", o.ID.ToString)
                  TW.WriteAttributeString("ReceiptNro", o.ID.ToString)
                  TW.WriteAttributeString("TransactionType", "0")
                  ' Text is cut to 15 characters. The Reference path goes through WriteAttribute,
                  ' which HTML-encodes it itself. The fallback combines ID and amount and is
                  ' escaped by the writer as usual.
                  If o.Reference <> String.Empty Then
                    WriteAttribute(TW, "Text", Microsoft.VisualBasic.Left(o.Reference, 15))
                  Else
                    TW.WriteAttributeString("Text", Microsoft.VisualBasic.Left(o.ID.ToString & ": " & o.Amount.ToString("# ##0.00"), 15))
                  End If
                  ' Amounts go out in hundredths as whole numbers. For example, 123.45 becomes
                  ' "12345", the same unit Pay reads back and divides by 100.
                  TW.WriteAttributeString("Amount", (o.Amount * 100).ToString("0"))
                  TW.WriteEndElement()
                Next
                TW.WriteEndElement()
                TW.WriteEndElement()
                TW.WriteEndDocument()
                TW.Flush()
                WriteToTCP(ms, Stream, bytes)
                TW.Close()
                ms.Dispose()
              ' Lock needs Message/Data/Check with an integer ChkID. Any structural problem is
              ' only logged, and the connection closes without a response.
              Case "Lock"
                Dim Data_Node As Xml.XmlElement = Message_Node.Item("Data")
                If Data_Node Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim Data_Check As Xml.XmlElement = Data_Node.Item("Check")
                If Data_Check Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim ID As Integer
                Dim ChkID As Xml.XmlAttribute = Data_Check.Attributes("ChkID")
                If Not ChkID Is Nothing Then
                  If Not String.IsNullOrEmpty(ChkID.Value) Then
                    ' TryParse success jumps past the shared failure block. Every other path, such
                    ' as a missing, empty or non-numeric attribute, falls into the log-and-close
                    ' lines below.
                    If Integer.TryParse(ChkID.Value, ID) Then
                      GoTo Lock_ChkID_OK
                    End If
                  End If
                End If
                EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
Lock_ChkID_OK:
                Dim ms As New System.IO.MemoryStream
                Dim tws As New Xml.XmlWriterSettings
                tws.Encoding = New System.Text.UTF8Encoding(False)
                Dim TW As Xml.XmlWriter = System.Xml.XmlWriter.Create(ms, tws)
                TW.WriteStartDocument()
                TW.WriteStartElement("Message")
                TW.WriteAttributeString("ID", "Lock")
                TW.WriteAttributeString("Direction", "Response")
                TW.WriteAttributeString("Sender", "GaldeRel 1.0.0.0")
                TW.WriteStartElement("Status")
                ' Locking an ID that is already in mLocked answers Result 1 and leaves the list
                ' unchanged. Only a first lock adds the ID and echoes it in Data/Check. The order
                ' itself is not loaded, so any integer can be locked.
                If mLocked.Contains(ID) Then
                  TW.WriteAttributeString("Result", "1")
                  WriteAttribute(TW, "Text", "Ordren er låst")
                  TW.WriteEndElement()
                Else
                  mLocked.Add(ID)
                  TW.WriteAttributeString("Result", "0")
                  TW.WriteEndElement()
                  TW.WriteStartElement("Data")
                  TW.WriteStartElement("Check")
                  TW.WriteAttributeString("ChkID", CStr(ID))
                  TW.WriteEndElement()
                  TW.WriteEndElement()
                End If
                TW.WriteEndElement()
                TW.WriteEndDocument()
                TW.Flush()
                WriteToTCP(ms, Stream, bytes)
                TW.Close()
                ms.Dispose()
              ' Mirror of Lock. Result 0 and the echoed ChkID only when the ID was locked and is
              ' now removed; otherwise Result 1.
              Case "UnLock"
                Dim Data_Node As Xml.XmlElement = Message_Node.Item("Data")
                If Data_Node Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim Data_Check As Xml.XmlElement = Data_Node.Item("Check")
                If Data_Check Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim ID As Integer
                Dim ChkID As Xml.XmlAttribute = Data_Check.Attributes("ChkID")
                If Not ChkID Is Nothing Then
                  If Not String.IsNullOrEmpty(ChkID.Value) Then
                    If Integer.TryParse(ChkID.Value, ID) Then
                      GoTo UnLock_ChkID_OK
                    End If
                  End If
                End If
                EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
UnLock_ChkID_OK:
                Dim ms As New System.IO.MemoryStream
                Dim tws As New Xml.XmlWriterSettings
                tws.Encoding = New System.Text.UTF8Encoding(False)
                Dim TW As Xml.XmlWriter = System.Xml.XmlWriter.Create(ms, tws)
                TW.WriteStartDocument()
                TW.WriteStartElement("Message")
                TW.WriteAttributeString("ID", "UnLock")
                TW.WriteAttributeString("Direction", "Response")
                TW.WriteAttributeString("Sender", "GaldeRel 1.0.0.0")
                TW.WriteStartElement("Status")
                If mLocked.Contains(ID) Then
                  mLocked.Remove(ID)
                  TW.WriteAttributeString("Result", "0")
                  TW.WriteEndElement()
                  TW.WriteStartElement("Data")
                  TW.WriteStartElement("Check")
                  TW.WriteAttributeString("ChkID", CStr(ID))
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
                WriteToTCP(ms, Stream, bytes)
                TW.Close()
                ms.Dispose()
              ' These IDs are accepted but always get an error response with Result 1.
              Case "Bonus", "ChangeAmount"
                WriteErrorToTcp("Ikke implementert.", Stream, bytes, Message_Node.Attributes("ID").Value)
              ' Pay needs ChkID, Amount, Tip, Total and IssuerID, all integers. Any missing or
              ' non-numeric one closes the connection with only a log entry. Amount, Tip and Total
              ' are sent in hundredths.
              Case "Pay"
                Dim Data_Node As Xml.XmlElement = Message_Node.Item("Data")
                If Data_Node Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim Data_Check As Xml.XmlElement = Data_Node.Item("Check")
                If Data_Check Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim ID As Integer
                Dim ChkID As Xml.XmlAttribute = Data_Check.Attributes("ChkID")
                If Not ChkID Is Nothing Then
                  If Not String.IsNullOrEmpty(ChkID.Value) Then
                    If Integer.TryParse(ChkID.Value, ID) Then
                      GoTo Pay_ChkID_OK
                    End If
                  End If
                End If
                EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
Pay_ChkID_OK:
                Dim Amount As Int32
                Dim Amount_Att As Xml.XmlAttribute = Data_Check.Attributes("Amount")
                If Not Amount_Att Is Nothing Then
                  If Not String.IsNullOrEmpty(Amount_Att.Value) Then
                    If Integer.TryParse(Amount_Att.Value, Amount) Then
                      GoTo Amount_OK
                    End If
                  End If
                End If
                EventLog.WriteEntry("ALTALIO Service", "Bad Amount attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
Amount_OK:
                ' Integer / Integer in VB yields a Double, which is then stored as Decimal. For
                ' example, Amount=12345 gives 123.45.
                Dim mAmount As Decimal = Amount / 100

                Dim Tip As Int32
                Dim Tip_Att As Xml.XmlAttribute = Data_Check.Attributes("Tip")
                If Not Tip_Att Is Nothing Then
                  If Not String.IsNullOrEmpty(Tip_Att.Value) Then
                    If Integer.TryParse(Tip_Att.Value, Tip) Then
                      GoTo Tip_OK
                    End If
                  End If
                End If
                ' This failure is logged under a different event source string than the others in
                ' this class.
                EventLog.WriteEntry("GaldeRel Terminal", "Bad Tip attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
Tip_OK:
                Dim mTip As Decimal = Tip / 100

                Dim Total As Int32
                Dim Total_Att As Xml.XmlAttribute = Data_Check.Attributes("Total")
                If Not Total_Att Is Nothing Then
                  If Not String.IsNullOrEmpty(Total_Att.Value) Then
                    If Integer.TryParse(Total_Att.Value, Total) Then
                      GoTo Total_OK
                    End If
                  End If
                End If
                EventLog.WriteEntry("ALTALIO Service", "Bad Total attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
Total_OK:
                Dim mTotal As Decimal = Total / 100

                Dim IssuerId As Integer
                Dim IssuerId_Att As Xml.XmlAttribute = Data_Check.Attributes("IssuerID")
                If Not IssuerId_Att Is Nothing Then
                  If Not String.IsNullOrEmpty(IssuerId_Att.Value) Then
                    If Integer.TryParse(IssuerId_Att.Value, IssuerId) Then
                      GoTo IssuerId_OK
                    End If
                  End If
                End If
                EventLog.WriteEntry("ALTALIO Service", "Bad IssuerID attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
IssuerId_OK:
                ' The lock is released before the order is looked up, so it is released even if
                ' the order turns out not to exist. The comparison is case-sensitive: only the
                ' exact text "True" unlocks.
                Dim UnLockAtt As Xml.XmlAttribute = Data_Check.Attributes("UnLock")
                If Not UnLockAtt Is Nothing Then
                  If UnLockAtt.Value = "True" Then
                    mLocked.Remove(ID)
                  End If
                End If

                Dim ms As New System.IO.MemoryStream
                Dim tws As New Xml.XmlWriterSettings
                tws.Encoding = New System.Text.UTF8Encoding(False)
                Dim TW As Xml.XmlWriter = System.Xml.XmlWriter.Create(ms, tws)
                TW.WriteStartDocument()
                TW.WriteStartElement("Message")
                TW.WriteAttributeString("ID", "Pay")
                TW.WriteAttributeString("Direction", "Response")
                TW.WriteAttributeString("Sender", "GaldeRel 1.0.0.0")
                TW.WriteStartElement("Status")
                ' Order(ID) is taken as not found when its ID stays 0. That case answers Result 1,
                ' and nothing is recorded.
                Dim o As New DRANEVEX.Order(ID)
                If o.ID = 0 Then
                  TW.WriteAttributeString("Result", "1")
                  TW.WriteAttributeString("Text", "Fant ikke ordren")
                  TW.WriteEndElement()
                Else
                  TW.WriteAttributeString("Result", "0")
                  TW.WriteEndElement()
                  TW.WriteStartElement("Data")
                  TW.WriteStartElement("Check")
                  TW.WriteAttributeString("ChkID", CStr(ID))

                  ' Issuer 201 is recorded with issuer -1; any other issuer ID is recorded as
                  ' given. A non-zero tip is added as a separate payment with the same issuer and
                  ' StringRef "Tip".
                  Select Case IssuerId
                    Case 201 ' Kontant
                      o.CashPayments.Add(New DRANEVEX.CashPayment(-1, mAmount, o))
                      If mTip <> 0 Then
                        Dim tipPayment As New DRANEVEX.CashPayment(-1, mTip, o)
                        tipPayment.StringRef = "Tip"
                        o.CashPayments.Add(tipPayment)
                      End If
                    Case Else
                      o.CashPayments.Add(New DRANEVEX.CashPayment(IssuerId, mAmount, o))
                      If mTip <> 0 Then
                        Dim tipPayment As New DRANEVEX.CashPayment(IssuerId, mTip, o)
                        tipPayment.StringRef = "Tip"
                        o.CashPayments.Add(tipPayment)
                      End If
                  End Select

                  'Check if the order is fully paid.
                  Dim paidTotal As Decimal
                  ' The sum covers every payment on the order, both earlier ones and those just
                  ' added. Example: an order of 500 with 200 already paid and Amount=30000 reaches
                  ' 500, so it closes.
                  For Each payment As DRANEVEX.CashPayment In o.CashPayments
                    paidTotal += payment.Amount
                  Next

                  ' A fully paid order is switched to the Cash type, dated now and assigned the
                  ' configured group, and Closed=1 is reported; otherwise Closed=0. The order is
                  ' saved in both cases, so partial payments are stored too.
                  If paidTotal >= o.Amount Then
                    'Close order
                    o.SetOrderType(DRANEVEX.OrderType.Cash)
                    o.InvoiceDate = Now
                    o.DueDate = Now
                    o.SelviFenGroup.ID = My.Settings.SelvifenGroupId
                    TW.WriteAttributeString("Closed", 1)
                  Else
                    TW.WriteAttributeString("Closed", 0)
                  End If

                  'Save order
                  o.Save()
                  TW.WriteEndElement()
                  TW.WriteEndElement()
                End If
                TW.WriteEndElement()
                TW.WriteEndDocument()
                TW.Flush()
                WriteToTCP(ms, Stream, bytes)
                TW.Close()
                ms.Dispose()
              ' Both IDs produce receipt lines for one order. Receipt additionally requires the
              ' order to be of type Cash, which Pay sets once the order is fully paid; PreReceipt
              ' prints any order.
              Case "PreReceipt", "Receipt"
                Dim Data_Node As Xml.XmlElement = Message_Node.Item("Data")
                If Data_Node Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Data node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim Data_Check As Xml.XmlElement = Data_Node.Item("Check")
                If Data_Check Is Nothing Then
                  EventLog.WriteEntry("ALTALIO Service", "Missing Check node: " & xml)
                  Stream.Close()
                  TcpClient.Close()
                  GoTo Exit_Sub
                End If
                Dim ChkID_Att As Xml.XmlAttribute = Data_Check.Attributes("ChkID")
                Dim ID As Integer
                If Not ChkID_Att Is Nothing Then
                  If Not String.IsNullOrEmpty(ChkID_Att.Value) Then
                    If Integer.TryParse(ChkID_Att.Value, ID) Then
                      GoTo Receipt_ChkID_OK
                    End If
                  End If
                End If
                EventLog.WriteEntry("ALTALIO Service", "Bad ChkID attribute: " & xml)
                Stream.Close()
                TcpClient.Close()
                GoTo Exit_Sub
Receipt_ChkID_OK:
                ' Unlike Pay, there is no check for a missing order here; the lines are built from
                ' whatever Order(ID) loaded.
                Dim o As New DRANEVEX.Order(ID)

                Dim receiptSetup As New DRANEVEX.Setup
                Dim SetupPrint As New DRANEVEX.SetupPrinting

                Dim ms As New System.IO.MemoryStream
                Dim tws As New Xml.XmlWriterSettings
                tws.Encoding = New System.Text.UTF8Encoding(False)
                Dim TW As Xml.XmlWriter = System.Xml.XmlWriter.Create(ms, tws)
                TW.WriteStartDocument()
                TW.WriteStartElement("Message")
                TW.WriteAttributeString("ID", "PreReceipt")
                TW.WriteAttributeString("Direction", "Response")
                TW.WriteAttributeString("Sender", "GaldeRel 1.0.0.0")
                TW.WriteStartElement("Status")
                If Message_Node.Attributes("ID").Value = "Receipt" And Not o.OrderType = DRANEVEX.OrderType.Cash Then
                  TW.WriteAttributeString("Result", "1")
                  TW.WriteAttributeString("Text", "Ordren er ikke oppgjort")
                  TW.WriteEndElement()
                Else
                  TW.WriteAttributeString("Result", "0")
                  TW.WriteEndElement()
                  TW.WriteStartElement("Data")
                  TW.WriteStartElement("Check")
                  TW.WriteAttributeString("ChkID", CStr(o.ID))
                  TW.WriteEndElement()

                  'Navn
                  If receiptSetup.Name.Length > 24 Then
                    ' Company names longer than 24 characters are printed condensed so they fit
                    ' the 44-column condensed width. Shorter names are centered at normal width.
                    WriteElement(TW, receiptSetup.Name, False, False, False, True, True)
                  Else
                    WriteElement(TW, receiptSetup.Name, False, False, False, False, True)
                  End If
                  If Not String.IsNullOrEmpty(receiptSetup.Name2) Then
                    WriteElement(TW, receiptSetup.Name2, False, False, False, True, True)
                  End If
                  WriteElement(TW, "Org.nr: " & receiptSetup.CompanyNo, False, False, False, True, True)
                  WriteElement(TW, "------------------------", False, False, False, False, False)

                  If Message_Node.Attributes("ID").Value = "Receipt" Then
                    WriteElement(TW, SetupPrint.ReceiptText, False, False, False, False, True)
                  Else
                    WriteElement(TW, SetupPrint.TempCashReceiptText, False, False, False, False, True)
                  End If
                  WriteElement(TW, "------------------------", False, False, False, False, False)
                  ' 24 + 20 characters fill the 44 columns of a condensed line: date on the left,
                  ' order number right-aligned.
                  WriteElement(TW, ("Dato: " & Now.ToShortDateString & " " & Now.ToShortTimeString).PadRight(24) & _
                               ("Ordre.nr: " & o.ID.ToString).PadLeft(20), False, False, False, True, False)
                  WriteElement(TW, "Vår ref: " & o.Employee.Name, False, False, False, True, False)
                  WriteElement(TW, "------------------------", False, False, False, False, False)
                  'Order Lines
                  For Each ol As DRANEVEX.OrderLine In o.OrderLines
                    ' Fixed columns: count 5, a space, description 26 and amount 12, which is 44
                    ' in total. Count and description are cut to width by Substring after padding,
                    ' so long values never push the amount out of place.
                    WriteElement(TW, ol.Count.ToString("0.###").PadLeft(5).Substring(0, 5) & " " & _
                                 ol.Description.PadRight(26).Substring(0, 26) & _
                                 ol.Amount.ToString("# ##0.00").PadLeft(12), False, False, False, True, False)
                  Next
                  WriteElement(TW, "------------------------", False, False, False, False, False)

                  WriteElement(TW, "Total".PadLeft(14) & o.Amount.ToString("# ##0.00").PadLeft(10), False, False, False, False, False)
                  WriteElement(TW, "", False, False, False, False, False)

                  ' Normal VAT lines show the rate, the base amount and the VAT. Every other
                  ' VatType gets one line with just its amount.
                  For Each vat As DRANEVEX.VatSpecification In o.VatSpecification
                    If vat.VatType = DRANEVEX.VatTypeEnum.Normal Then
                      WriteElement(TW, "    Herav " & vat.Percentage.ToString("0.#") & "% mva (" & vat.Amount.ToString("n") & ")       " & _
                                   vat.Vat.ToString("n"), False, False, False, True, False)
                    Else
                      WriteElement(TW, "    Ikke fradragsberettiget (" & vat.Amount.ToString("n") & ")", False, False, False, True, False)
                    End If
                  Next
                  WriteElement(TW, "", False, False, False, False, False)
                  Dim TotalPaid As Decimal
                  ' The same sum as in Pay, printed one line per payment: the name padded to 15,
                  ' then left-padded to 20, followed by an amount cut to 8 characters.
                  For Each p As DRANEVEX.CashPayment In o.CashPayments
                    TotalPaid += p.Amount
                    WriteElement(TW, p.Name.PadRight(15).PadLeft(20).Substring(0, 20) & p.Amount.ToString("# ##0.00").PadLeft(8).Substring(0, 8), False, False, False, True, False)
                  Next
                  ' An unpaid remainder prints the amount still to pay; overpayment prints the
                  ' surplus. Example: order 250, paid 300, prints 50.00. Exact payment prints
                  ' neither line.
                  If TotalPaid < o.Amount Then
                    WriteElement(TW, "", False, False, False, False, False)
                    WriteElement(TW, "    Å betale " & (o.Amount - TotalPaid).ToString("# ##0.00"), False, False, False, False, False)
                  ElseIf TotalPaid > o.Amount Then
                    WriteElement(TW, "", False, False, False, False, False)
                    WriteElement(TW, "     Tilgode " & (TotalPaid - o.Amount).ToString("# ##0.00"), False, False, False, False, False)
                  End If
                  TW.WriteEndElement()
                End If
                TW.WriteEndElement()
                TW.WriteEndDocument()
                TW.Flush()
                WriteToTCP(ms, Stream, bytes)
                TW.Close()
                ms.Dispose()
            End Select
          Else
            EventLog.WriteEntry("ALTALIO Service", "Response received: " & BitConverter.ToString(bytes))
          End If
        Else
          EventLog.WriteEntry("ALTALIO Service", "Illegal header: " & BitConverter.ToString(bytes))
        End If
      End If
' The normal end of every handled request, and the GoTo target when the header or body read times
' out.
CloseStreams:
      Stream.Close()
      TcpClient.Close()
    Catch ex As Exception
      ' Exceptions from parsing, the database or the socket end up here. They are only logged; the
      ' client may get no response.
      EventLog.WriteEntry("ALTALIO Service", "Error: " & ex.Message)
      If ex.InnerException IsNot Nothing Then
        EventLog.WriteEntry("ALTALIO Service", "Inner exception: " & ex.InnerException.Message)
      End If
    Finally
      ' Starts the next accept only while the listener's socket is still bound.
      If TcpListener.Server.IsBound Then TcpListener.BeginAcceptTcpClient(AddressOf DoAcceptTcpClientCallback, TcpListener)
    End Try
Exit_Sub:
  End Sub

  ''' <summary>
  ''' Writes one ReceiptLine element. Centering pads with leading spaces to a line width that
  ''' depends on the format: 12 for double width, 44 for condensed and 24 otherwise. Example: a
  ''' 10-character normal line gets (24-10)/2 = 7 spaces. Style flags are written as attributes only
  ''' when set, each with the value "True".
  ''' </summary>
  Private Sub WriteElement(ByVal TW As Xml.XmlWriter, ByVal text As String, ByVal doubleWidth As Boolean, ByVal doubleHeight As Boolean, ByVal bold As Boolean, ByVal condenced As Boolean, Optional ByVal Center As Boolean = False)
    TW.WriteStartElement("ReceiptLine")

    TW.WriteStartAttribute("Text")
    If Center = True Then
      If doubleWidth Then
        If text.Length < 12 Then
          ' Integer / Integer gives a Double, and Space converts it to Integer with banker's
          ' rounding. A 5-character line gives 3.5 and rounds to 4, while a 7-character line gives
          ' 2.5 and rounds to 2. The condensed branch uses Math.Floor instead.
          text = Space((12 - text.Length) / 2) & text
        End If
      Else
        If condenced Then
          If text.Length < 44 Then
            text = Space(Math.Floor((44 - text.Length) / 2)) & text
          End If
        Else
          If text.Length < 24 Then
            text = Space((24 - text.Length) / 2) & text
          End If
        End If
      End If
    End If
    ' Only condensed lines are cut, at 44 characters. Normal and double-width lines longer than
    ' their width are passed on as they are.
    If condenced AndAlso text.Length > 44 Then
      text = text.Substring(0, 44)
    End If
    ' WriteRaw bypasses the writer's own escaping, so HtmlEncode is the only encoding the text
    ' gets inside the attribute.
    TW.WriteRaw(System.Web.HttpUtility.HtmlEncode(text))
    TW.WriteEndAttribute()

    If doubleWidth Then
      TW.WriteAttributeString("DoubleWidth", CStr(True))
    End If
    If doubleHeight Then
      TW.WriteAttributeString("DoubleHeigth", CStr(True))
    End If
    If bold Then
      TW.WriteAttributeString("Bold", CStr(True))
    End If
    If condenced Then
      TW.WriteAttributeString("Condenced", CStr(True))
    End If
    TW.WriteEndElement()
  End Sub

  ''' <summary>
  ''' Same raw-write approach as WriteElement, used where a value may contain markup characters.
  ''' </summary>
  Private Sub WriteAttribute(ByVal TW As Xml.XmlWriter, ByVal Attribute As String, ByVal value As String)
    TW.WriteStartAttribute(Attribute)
    TW.WriteRaw(System.Web.HttpUtility.HtmlEncode(value))
    TW.WriteEndAttribute()
  End Sub

  ''' <summary>
  ''' Sends the 24-byte response header and then the XML body. The caller must have flushed its
  ''' XmlWriter into the stream first, and bytes 0-2 carry the same marker the request check
  ''' expects.
  ''' </summary>
  Private Sub WriteToTCP(ByVal stream As System.IO.MemoryStream, ByVal tcpStream As NetworkStream, ByVal header() As Byte)
    Dim buffer(23) As Byte
    buffer(0) = 241
    buffer(1) = 241
    buffer(2) = 241
    ' Kind 9, while requests use kind 8.
    buffer(3) = 9
    ' Bytes 4-7 hold the body length plus 16, big-endian. Example: a 300-byte body gives 316, sent
    ' as 00 00 01 3C.
    buffer(4) = ((stream.Length + 16) >> 24) And 255
    buffer(5) = ((stream.Length + 16) >> 16) And 255
    buffer(6) = ((stream.Length + 16) >> 8) And 255
    buffer(7) = (stream.Length + 16) And 255
    ' Bytes 8-11 and 16-19 are copied unchanged from the request header; bytes 12-15 are zero.
    buffer(8) = header(8)
    buffer(9) = header(9)
    buffer(10) = header(10)
    buffer(11) = header(11)
    buffer(12) = 0
    buffer(13) = 0
    buffer(14) = 0
    buffer(15) = 0
    buffer(16) = header(16)
    buffer(17) = header(17)
    buffer(18) = header(18)
    buffer(19) = header(19)
    ' Bytes 20-23 hold the body length itself, in the same big-endian layout the callback reads
    ' from requests. Example: 300 is sent as 00 00 01 2C.
    buffer(20) = (stream.Length >> 24) And 255
    buffer(21) = (stream.Length >> 16) And 255
    buffer(22) = (stream.Length >> 8) And 255
    buffer(23) = stream.Length And 255
    EventLog.WriteEntry("ALTALIO Service", "Sending header: " & System.BitConverter.ToString(buffer))
    tcpStream.Write(buffer, 0, 24)
    EventLog.WriteEntry("ALTALIO Service", "Sending data: " & System.BitConverter.ToString(stream.ToArray))
    tcpStream.Write(stream.ToArray, 0, stream.Length)
    ' Rewinding lets the StreamReader log the body as text after it has been sent.
    stream.Position = 0
    Dim sr As New IO.StreamReader(stream)
    EventLog.WriteEntry("ALTALIO Service", "Sending data: " & sr.ReadToEnd)
  End Sub

  ''' <summary>
  ''' Builds a Message with Result 1 and the given text, using the request ID so the client can
  ''' match the reply. Here Text goes through the writer's normal attribute escaping rather than
  ''' WriteAttribute.
  ''' </summary>
  Private Sub WriteErrorToTcp(ByVal message As String, ByVal tcpStream As NetworkStream, ByVal header() As Byte, ByVal ID As String)
    Dim ms As New System.IO.MemoryStream
    Dim tws As New Xml.XmlWriterSettings
    tws.Encoding = New System.Text.UTF8Encoding(False)
    Dim TW As Xml.XmlWriter = Xml.XmlWriter.Create(ms, tws)
    TW.WriteStartDocument()
    TW.WriteStartElement("Message")
    TW.WriteAttributeString("ID", ID)
    TW.WriteAttributeString("Direction", "Response")
    TW.WriteAttributeString("Sender", "GaldeRel 1.0.0.0")
    TW.WriteStartElement("Status")
    TW.WriteAttributeString("Result", "1")
    TW.WriteAttributeString("Text", message)
    TW.WriteEndElement()
    TW.WriteEndElement()
    TW.WriteEndDocument()
    TW.Flush()
    WriteToTCP(ms, tcpStream, header)
    TW.Close()
    ms.Dispose()
  End Sub

End Class
