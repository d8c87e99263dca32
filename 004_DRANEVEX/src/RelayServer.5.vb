' Dispatches each packet that arrives from the relay service. A packet is either a cancel request,
' an access list or a numbered command that reads or changes the shop database, prints something
' or renders a document. Each command decodes e.Packet.Data by its PacketType: Text packets are
' read as UTF-8 text or JSON, and Cry packets as raw bytes read with BitConverter or protobuf.
' Every reply goes through mRelayService.Send with the request's packet Id, under the command's
' own number for results, 255 for interim progress text and 0 for errors. Long-running commands
' add themselves to the shared mImportantThreads or mCancelSources dictionaries under the packet
' Id and remove themselves in Finally. Several also check the shared mCancelSource token between
' steps. A later CancelRequest packet carrying the same Id cancels the per-request token source.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json

Partial Public Class RelayServer

    ''' <summary>
    ''' Runs synchronously on the thread that raises Received, so a slow command holds up the
    ''' raising code until it replies. This matters most for the mobile payment wait, which can take
    ''' up to ten minutes. Handling may rewrite e.Packet.Command and shrink e.Packet.Data before
    ''' dispatch, so all later code sees the decoded command and the payload without its trailing
    ''' command bytes. Nothing after the Select runs, so Exit Select and Exit Sub end a request the
    ''' same way.
    ''' </summary>
    Private Shared Sub mRelayService_Received(ByVal sender As Object, ByVal e As RelayService.ReceivedEventArgs)
        ' A cancel request carries the Id of an earlier request rather than a command. Only
        ' requests that registered a CancellationTokenSource in mCancelSources can be cancelled
        ' this way; here these are the member list and the article list. If the earlier request
        ' has already finished, its Finally has removed the entry, TryGetValue fails and the
        ' cancel is ignored without any reply.
        If e.Packet.PacketType = RelayService.PacketType.CancelRequest Then 'Cancel request
            Dim lCancelSource As CancellationTokenSource = Nothing
            ' TryGetValue is used instead of the indexer, so an unknown or stale Id does not throw
            ' on this thread.
            If mCancelSources.TryGetValue(e.Packet.Id, lCancelSource) Then
                lCancelSource.Cancel()
            End If
        ElseIf e.Packet.PacketType = RelayService.PacketType.AccessList Then 'Access list
            ' The data is an XML-serialized List(Of String). It is deserialized and handed to
            ' AccessListReceived subscribers together with the original sender. No reply is sent
            ' to the relay for this packet type.
            Dim lNamespaces As New Xml.Serialization.XmlSerializerNamespaces({Xml.XmlQualifiedName.Empty})
            Dim x As New Xml.Serialization.XmlSerializer(GetType(List(Of String)))
            Dim lAccessList As New GetAccessListEventArgs
            ' Deserialize returns Object, and late binding assigns it to AccessList. Malformed XML
            ' throws here, and nothing in this branch catches it.
            lAccessList.AccessList = x.Deserialize(New MemoryStream(e.Packet.Data))
            RaiseEvent AccessListReceived(sender, lAccessList)
        Else
            'Check for 2 byte command code
            If e.Packet.Command > 100 AndAlso e.Packet.Command < 110 Then
                ' One-byte form for Cry packets. Example: command 105 with data {7, 0, 0, 0, 25}
                ' becomes command 25 with data {7, 0, 0, 0}. The member list handler then sees an
                ' eight-byte-short payload and replies that the previous version is missing. An
                ' empty payload makes Last throw before any Try is entered.
                If e.Packet.PacketType = RelayService.PacketType.Cry Then 'One byte command
                    e.Packet.Command = e.Packet.Data.Last
                    Array.Resize(e.Packet.Data, e.Packet.Data.Length - 1)
                ElseIf e.Packet.PacketType = RelayService.PacketType.Text Then 'Two byte command
                    ' Two-byte form for Text packets: the high byte is multiplied by 128 and the
                    ' low byte added. Example: data ending in bytes 1 and 40 gives 1 × 128 + 40 =
                    ' 168, which no case handles, so it reaches Case Else. Data ending in 0 and 47
                    ' gives command 47. The two bytes are removed before the text is decoded, so
                    ' they never appear in the UTF-8 string.
                    e.Packet.Command = e.Packet.Data(e.Packet.Data.Length - 2) * 128 + e.Packet.Data(e.Packet.Data.Length - 1)
                    ' Array.Resize replaces the array referenced by e.Packet.Data with a shorter
                    ' copy. Later reads of e.Packet.Data in the handlers therefore see only the
                    ' payload.
                    Array.Resize(e.Packet.Data, e.Packet.Data.Length - 2)
                End If
            End If
            ' Each case wraps its work in Try so that a failure becomes a code 0 reply carrying
            ' the exception text, instead of propagating back into the relay service. Cases 38 to
            ' 41 and 46 are empty and send no reply at all. Unlisted numbers such as 18, 20 or 58
            ' fall to Case Else.
            Select Case e.Packet.Command
                ' Runs a caller-supplied query and returns its rows as XML. The payload is UTF-8
                ' text that Encrypting.Decrypt must accept with the fixed key; anything it rejects
                ' gets the invalid-command reply.
                Case 1 'General command
                    Dim lCommand As String
                    Try
                        ' Decrypt failures of any kind land in the Catch. The handler then exits
                        ' the Select, which ends the request because nothing follows the Select.
                        lCommand = Encrypting.Decrypt(System.Text.Encoding.UTF8.GetString(e.Packet.Data), "ENCRYPTION_KEY")
                    Catch ex As Exception
                        mRelayService.Send(0, "Ugyldig kommando", e.Packet.Id)
                        Exit Select
                    End Try
                    'Check for illegal commands
                    If lCommand.ToLower.Contains("delete") OrElse _
                        lCommand.ToLower.Contains("update") Then
                        mRelayService.Send(0, "Ulovlig kommando", e.Packet.Id)
                        Exit Sub
                    End If
                    Try
                        Using Conn As New SqlConnection(Database.CurrentDatabase)
                            ' The appended clause makes SQL Server return the rows as XML, one
                            ' element per row inside a single root element. The decrypted text
                            ' must therefore be a statement that accepts a trailing FOR XML
                            ' clause, otherwise the server error text is returned under code 0.
                            Using Comm As New SqlCommand(String.Concat(lCommand, " for xml path, root"), Conn)
                                Conn.Open()
                                ' ExecuteXmlReader requires the XML-shaped result produced by the
                                ' appended clause. Loading into an XmlDocument and saving it to a
                                ' MemoryStream turns the streamed result into one byte array that
                                ' can be sent in one packet.
                                Using xr As Xml.XmlReader = Comm.ExecuteXmlReader
                                    Dim xd As New Xml.XmlDocument
                                    xd.Load(xr)
                                    Using ms As New System.IO.MemoryStream
                                        xd.Save(ms)
                                        ' The result goes out under code 1, which is the same code
                                        ' the JSON variant of this command uses for its reply.
                                        mRelayService.Send(1, ms.ToArray, e.Packet.Id)
                                    End Using
                                End Using
                            End Using
                        End Using
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Statistics from a start date. The date defaults to the current time. Only a
                ' non-empty Text payload is parsed. DateTime.TryParse sets its output to
                ' DateTime.MinValue when parsing fails, so unparseable text asks for statistics
                ' from the earliest possible date, not from now. The same parsing rule applies to
                ' the article group statistics, turnover, hour sales and invoice journal commands.
                Case 2 'Get statistics command
                    Try
                        ' Code 255 is an interim status line sent before the real answer. The
                        ' reply under the command's own number follows once the result has been
                        ' built.
                        mRelayService.Send(255, "Getting statistics...", e.Packet.Id)
                        Dim lFrom As DateTime = Now
                        If e.Packet.Data.Length > 0 And e.Packet.PacketType = RelayService.PacketType.Text Then
                            DateTime.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), lFrom)
                        End If
                        mRelayService.Send(2, GetStatistics(lFrom), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' System info takes no input; whatever the packet carries is ignored.
                Case 3 'Get systeminfo
                    Try
                        mRelayService.Send(255, "Getting systeminfo...", e.Packet.Id)
                        mRelayService.Send(3, GetSystemInfo, e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Negative articles take no input either. The result object from
                ' GetNegativeArticles is passed straight to Send, so whichever Send overload
                ' matches its type decides how it is encoded.
                Case 4 'Get negative articles command
                    Try
                        mRelayService.Send(255, "Getting negative articles...", e.Packet.Id)
                        mRelayService.Send(4, GetNegativeArticles, e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                Case 5 'Get article group statistics
                    Try
                        mRelayService.Send(255, "Getting article group statistics...", e.Packet.Id)
                        ' The same default-now and MinValue-on-failure date rules apply here as
                        ' for plain statistics.
                        Dim lFrom As DateTime = Now
                        If e.Packet.Data.Length > 0 And e.Packet.PacketType = RelayService.PacketType.Text Then
                            DateTime.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), lFrom)
                        End If
                        mRelayService.Send(5, GetArticleGroupStatistics(lFrom), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Binary payload regardless of packet type: an Int32 article key at offset 0,
                ' optionally followed by an Int64 tick count at offset 4. Example: 12 bytes with
                ' the value 42 at offset 0 ask for article 42 from the DateTime built from those
                ' ticks. With 4 to 11 bytes the date stays at now.
                Case 6 'Get article statistics
                    Try
                        mRelayService.Send(255, "Getting article statistics...", e.Packet.Id)
                        Dim lFrom As DateTime = Now
                        ' More than 11 bytes means at least 12, enough for 4 bytes of key plus 8
                        ' bytes of ticks. A tick value outside DateTime's range throws and is
                        ' reported under code 0.
                        If e.Packet.Data.Length > 11 Then
                            lFrom = New DateTime(BitConverter.ToInt64(e.Packet.Data, 4))
                        End If
                        ' With fewer than 4 bytes, BitConverter.ToInt32 throws. The Catch turns
                        ' that into a code 0 reply, so an empty payload is an error here, not a
                        ' default.
                        mRelayService.Send(6, GetArticleStatistics(BitConverter.ToInt32(e.Packet.Data, 0), lFrom), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                Case 7 'Get turnover since datetime command
                    Try
                        mRelayService.Send(255, "Getting turnover details...", e.Packet.Id)
                        ' Turnover details since a moment in time, with the same Text parsing
                        ' rules as the statistics command.
                        Dim lSince As DateTime = Now
                        If e.Packet.Data.Length > 0 And e.Packet.PacketType = RelayService.PacketType.Text Then
                            DateTime.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), lSince)
                        End If
                        mRelayService.Send(7, GetTurnoverSinceDateTime(lSince), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                Case 8 'Get article info
                    Try
                        mRelayService.Send(255, "Getting article info...", e.Packet.Id)
                        ' The article key is the UTF-8 text of the payload whatever the packet
                        ' type. An empty payload passes an empty string to GetArticle.
                        mRelayService.Send(8, GetArticle(System.Text.Encoding.UTF8.GetString(e.Packet.Data)), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Text payload whose first character is an order type digit and whose remainder is
                ' passed as lTdl. Example: "2ABC" gives order type 2 and "ABC". "2" alone gives
                ' order type 2 and leaves lTdl as Nothing. An empty payload keeps order type 3 and
                ' Nothing.
                Case 9 'Get municipality statistics
                    Try
                        mRelayService.Send(255, "Getting municipality sales...", e.Packet.Id)
                        Dim lOrderType As Integer = 3
                        Dim lTdl As String
                        If e.Packet.Data.Length > 0 Then
                            Dim lText As String = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                            ' Integer.TryParse writes 0 when it fails, so a first character that
                            ' is not a digit yields order type 0, not the default 3.
                            Integer.TryParse(lText.Substring(0, 1), lOrderType)
                            If lText.Length > 1 Then lTdl = lText.Substring(1)
                        End If
                        mRelayService.Send(9, GetMunicipalitySales(lTdl, lOrderType), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                Case 10 'Get Region statistics
                    Try
                        mRelayService.Send(255, "Getting region sales...", e.Packet.Id)
                        Dim lOrderType As Integer = 3
                        ' The region sales order type is read as a binary Int32 only from a Cry
                        ' packet of at least four bytes. Any other payload keeps the default of 3.
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lOrderType = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        mRelayService.Send(10, GetRegionSales(lOrderType), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                Case 11 'Get hour sales
                    Try
                        mRelayService.Send(255, "Getting hour sales...", e.Packet.Id)
                        ' Hour sales use the same Text date parsing as the statistics command,
                        ' starting from now when nothing usable is given.
                        Dim lFromDateTime As DateTime = Now
                        If e.Packet.Data.Length > 0 And e.Packet.PacketType = RelayService.PacketType.Text Then
                            DateTime.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), lFromDateTime)
                        End If
                        mRelayService.Send(11, GetHourSales(lFromDateTime), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                Case 12 'Get article image
                    Try
                        mRelayService.Send(255, "Getting ArticleImage...", e.Packet.Id)
                        ' Like the article info command, the image key is the payload decoded as
                        ' UTF-8 text.
                        mRelayService.Send(12, GetArticleImage(System.Text.Encoding.UTF8.GetString(e.Packet.Data)), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                Case 13 'Get webshop status
                    Try
                        mRelayService.Send(255, "Getting webshop status...", e.Packet.Id)
                        mRelayService.Send(13, GetWebshopstatus, e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Web order download on demand. Only when the webshop module is active does the
                ' handler register itself in mImportantThreads, with a text describing the work,
                ' and check the shared cancellation token. Every answer, including the refusal and
                ' inactive cases, goes out under code 14 with the machine name, product name and
                ' version, so the caller can tell which installation answered.
                Case 14 'Get queue orders
                    Try
                        If WebShop.IsActivated Then
                            mImportantThreads.TryAdd(e.Packet.Id, "Henter ned webordre...")
                            ' If the shared mCancelSource has already been cancelled, this throws
                            ' OperationCanceledException. The Catch below reports it under code 0
                            ' and Finally still removes the mImportantThreads entry.
                            mCancelSource.Token.ThrowIfCancellationRequested()

                            ' GetQueueGetOrders decides how to respond. The installation may be
                            ' set to ignore the request, to queue a GetOrders job through
                            ' UpdateWebShop, or to fetch orders right now. A response value not
                            ' listed here sends no reply.
                            Select Case WebShop.GetQueueGetOrders
                                Case WebShop.QueueGetOrdersResponse.DoNotExecute
                                    mRelayService.Send(14, String.Format("Galderel is set up to not respond to these messages ({0}, {1}, {2})", My.Computer.Name, My.Application.Info.ProductName, My.Application.Info.Version.ToString), e.Packet.Id)
                                Case WebShop.QueueGetOrdersResponse.QueueGetOrders
                                    WebShop.UpdateWebShop(WebShop.ObjectType.GetOrders, 0)
                                    mRelayService.Send(14, String.Format("GetOrders added to queue ({0}, {1}, {2})", My.Computer.Name, My.Application.Info.ProductName, My.Application.Info.Version.ToString), e.Packet.Id)
                                Case WebShop.QueueGetOrdersResponse.GetOrders
                                    ' GetOrdersNow returns an empty string on success. Any other
                                    ' text is its reason for not running and is quoted in the
                                    ' reply.
                                    Dim lResponse As String = WebShop.GetOrdersNow()
                                    If lResponse = String.Empty Then
                                        mRelayService.Send(14, String.Format("GetOrders successfully executed ({0}, {1}, {2})", My.Computer.Name, My.Application.Info.ProductName, My.Application.Info.Version.ToString), e.Packet.Id)
                                    Else
                                        mRelayService.Send(14, String.Format("GetOrders did not run: {0} ({1}, {2}, {3})", lResponse, My.Computer.Name, My.Application.Info.ProductName, My.Application.Info.Version.ToString), e.Packet.Id)
                                    End If
                            End Select
                        Else
                            mRelayService.Send(14, String.Format("Webshop not activated ({0}, {1}, {2})", My.Computer.Name, My.Application.Info.ProductName, My.Application.Info.Version.ToString), e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        ' Runs on every exit path, including exceptions, so the entry never
                        ' outlives the request. TryRemove is used because the entry was only added
                        ' when the webshop was active.
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                Case 15 'Get turnover
                    Try
                        mRelayService.Send(255, "Getting turnover...", e.Packet.Id)
                        Dim lFrom As DateTime = Now
                        ' Turnover from a date uses the same Text parsing rules as the statistics
                        ' command.
                        If e.Packet.Data.Length > 0 And e.Packet.PacketType = RelayService.PacketType.Text Then
                            DateTime.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), lFrom)
                        End If
                        mRelayService.Send(15, GetTurnover(lFrom), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Invoice as PDF. The invoice number is a little-endian Int32 from a Cry packet of
                ' at least four bytes. Every outcome of a usable request, whether the PDF bytes,
                ' "not found" or a missing number, is sent under code 16, so the receiver must
                ' distinguish a text reply from PDF bytes itself. Only exceptions use code 0.
                Case 16 'Get invoice
                    Try
                        mRelayService.Send(255, "Getting invoice...", e.Packet.Id)
                        Dim lInvoiceNo As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lInvoiceNo = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If

                        If lInvoiceNo > 0 Then
                            Dim lOrder As New Order()
                            ' Fetch loads the matching order into lOrder and reports whether one
                            ' exists. The filter restricts the lookup to order type 2 with that
                            ' invoice number.
                            If lOrder.Fetch("ordertype=2 and invoiceno=" & lInvoiceNo) Then
                                Dim ms As New MemoryStream()
                                Dim lPrint As New PrintInvoice
                                ' CreatePdf builds the document from the loaded order. It is saved
                                ' into the MemoryStream before being disposed, so ms.ToArray
                                ' afterwards still holds the complete bytes.
                                Dim lc1pdf As C1.C1Pdf.C1PdfDocument = lPrint.CreatePdf(lOrder)
                                lc1pdf.Save(ms)
                                lc1pdf.Dispose()

                                mRelayService.Send(16, ms.ToArray(), e.Packet.Id)
                            Else
                                mRelayService.Send(16, "Invoice not found", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(16, "You must specify invoice number", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Orders ready for the invoice journal are listed without input, after a progress
                ' message.
                Case 17 'Get orders ready for journal
                    Try
                        mRelayService.Send(255, "Getting orders ready for journal...", e.Packet.Id)

                        mRelayService.Send(17, GetOrdersReadyForJournal(), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' The same listing for the SelviFen records ready for journal.
                Case 19 'Get selvifens ready for journal
                    Try
                        mRelayService.Send(255, "Getting selvifens ready for journal...", e.Packet.Id)

                        mRelayService.Send(19, GetSelvifensReadyForJournal(), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Runs the invoice journal for real, guarded by a server-wide Lock so two runs
                ' cannot overlap. The order is fixed: calculate vouchers, then PrintOK to store
                ' the result, then optional electronic exports. Each failure point logs to the
                ' InvoiceJournal log and exits, and Finally clears the mImportantThreads entry.
                ' The payload is an optional Text date parsed like the statistics date; it is
                ' passed to CalculateVouchers as the last date.
                Case 21 'Print Invoice journal
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Kjører fakturajournal...")
                        mRelayService.Send(255, "Kjøring av fakturajournal er startet...", e.Packet.Id)
                        Dim lLast As DateTime = Now
                        If e.Packet.Data.Length > 0 And e.Packet.PacketType = RelayService.PacketType.Text Then
                            DateTime.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), lLast)
                        End If
                        ' The Using disposes the lock on every exit path, including the Exit Sub
                        ' calls inside, so the server lock is released whenever the journal stops.
                        Using lLock As New Lock(LockObjectType.Server, 0, My.User.Name, 60)
                            Select Case lLock.Lock
                                Case LockResult.Ok
                                    ' Cancellation is checked only after the lock is taken and
                                    ' before any vouchers are calculated. A cancel after this
                                    ' point lets the run finish.
                                    mCancelSource.Token.ThrowIfCancellationRequested()
                                    Dim lPrint As New PrintInvoiceJournal
                                    ' StatusUpdater relays each StatusChanged event of the journal
                                    ' to the caller under this packet Id while the run is in
                                    ' progress.
                                    Dim lStatusUpdater As New StatusUpdater(e.Packet.Id)
                                    AddHandler lPrint.StatusChanged, AddressOf lStatusUpdater.SendStatus
                                    Try
                                        ' A False result means nothing qualified for the journal.
                                        ' The caller gets a code 0 "no orders to send" reply and
                                        ' nothing is stored or logged.
                                        If lPrint.CalculateVouchers(lLast, True) = False Then
                                            mRelayService.Send(0, "Ingen ordre å sende", e.Packet.Id)
                                            Exit Sub
                                        End If
                                    Catch ex As Exception
                                        ' PrintNotOk is called when calculation throws, so the
                                        ' journal object can undo whatever it prepared. The full
                                        ' exception text goes to the log, while the caller gets
                                        ' only the message.
                                        lPrint.PrintNotOk()
                                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                                        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Concat("Fakturajournal fra portal.example feilet: ", ex.ToString), 0, 0, True, Nothing)
                                        Exit Sub
                                    End Try
                                    Try
                                        ' PrintOK is the step that stores the journal result. A
                                        ' failure here is reported with a request to contact the
                                        ' dealer, because the vouchers were calculated but not
                                        ' stored.
                                        lPrint.PrintOK()
                                        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Fakturajournal fra portal.example godkjent", 0, 0, True, Nothing)
                                    Catch ex As Exception
                                        mRelayService.Send(0, String.Concat("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", vbCrLf, ex.Message), e.Packet.Id)
                                        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Concat("Fakturajournal fra portal.example feilet ved lagring av ordrene: ", ex.ToString), 0, 0, True, Nothing)
                                        Exit Sub
                                    End Try
                                    Dim lElectronicResults As New List(Of String)
                                    ' Each electronic export that returns True contributes
                                    ' lPrint.Message, which is read right after each call. Voucher
                                    ' export may also add its help link. The joined lines form the
                                    ' code 21 reply; an empty string means no export produced a
                                    ' message.
                                    If lPrint.GenerateElectronicVouchers() Then
                                        lElectronicResults.Add(lPrint.Message)
                                        If Not String.IsNullOrWhiteSpace(lPrint.HelpUrl) Then
                                            lElectronicResults.Add(String.Concat("Link: ", lPrint.HelpUrl))
                                        End If
                                    End If
                                    If lPrint.GenerateElectronicReminders() Then
                                        lElectronicResults.Add(lPrint.Message)
                                    End If
                                    If lPrint.GenerateElectronicFactoring() Then
                                        lElectronicResults.Add(lPrint.Message)
                                    End If
                                    mRelayService.Send(21, Join(lElectronicResults.ToArray, vbCrLf), e.Packet.Id)
                                    If lElectronicResults.Count > 0 Then
                                        ' Export messages are also written to the journal log, but
                                        ' only when at least one export returned True.
                                        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Concat("Fakturajournal fra portal.example advarsler: ", vbCrLf, Join(lElectronicResults.ToArray, vbCrLf)), 0, 0, True, Nothing)
                                    End If
                                Case LockResult.Locked
                                    ' LockingInfo describes who holds the lock. It is put before
                                    ' the "running the invoice journal right now" text, so the
                                    ' caller knows whom to wait for.
                                    mRelayService.Send(0, String.Concat(lLock.LockingInfo, " kjører fakturajournal akkurat nå. Vent litt før du kjører igjen..."), e.Packet.Id)
                                Case LockResult.Failed
                                    mRelayService.Send(0, "Kunne ikke låse fakturajournalen på grunn av nettverksproblem. Fikk ikke kontakt med database", e.Packet.Id)
                            End Select
                        End Using
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Copy of an earlier cash journal. The journal number is a Cry Int32 of at least
                ' four bytes and must be positive. Unlike the real run, there is no server lock
                ' and no PrintOK, so nothing is stored. Only the electronic voucher export is
                ' attempted, and its message goes out under code 22.
                Case 22 'Print Cashorder journal
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Kjører kopi av kassejournal...")
                        Dim lJournalNo As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lJournalNo = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lJournalNo > 0 Then
                            mRelayService.Send(255, "Kopi av kassejournal er startet...", e.Packet.Id)
                            Dim lPrint As New PrintCashJournal
                            Dim lstatusupdater As New StatusUpdater(e.Packet.Id)
                            AddHandler lPrint.StatusChanged, AddressOf lstatusupdater.SendStatus
                            mCancelSource.Token.ThrowIfCancellationRequested()
                            Try
                                ' The numeric overload takes the journal number. False as second
                                ' argument distinguishes this from the invoice journal copy below,
                                ' which passes True. The Boolean result is not checked here.
                                lPrint.CalculateVouchers(lJournalNo, False)
                            Catch ex As Exception
                                mRelayService.Send(0, ex.Message, e.Packet.Id)
                                Exit Sub
                            End Try
                            ' A second cancellation check sits between calculation and export, so
                            ' a cancel requested during the calculation stops the request before
                            ' any export.
                            mCancelSource.Token.ThrowIfCancellationRequested()

                            Dim lElectronicResults As New List(Of String)
                            If lPrint.GenerateElectronicVouchers() Then
                                lElectronicResults.Add(lPrint.Message)
                                If Not String.IsNullOrWhiteSpace(lPrint.HelpUrl) Then
                                    lElectronicResults.Add(String.Concat("Link: ", lPrint.HelpUrl))
                                End If
                            End If
                            mRelayService.Send(22, Join(lElectronicResults.ToArray, vbCrLf), e.Packet.Id)
                        Else
                            mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Copy of an earlier invoice journal. It has the same shape as the cash journal
                ' copy but uses PrintInvoiceJournal with True as the second argument and answers
                ' under code 23.
                Case 23 'Print InvoiceOrder journal
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Kjører kopi av fakturajournal...")
                        Dim lJournalNo As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lJournalNo = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lJournalNo > 0 Then
                            mRelayService.Send(255, "Kopi av fakturajournal er startet...", e.Packet.Id)
                            Dim lPrint As New PrintInvoiceJournal
                            Dim lstatusupdater As New StatusUpdater(e.Packet.Id)
                            AddHandler lPrint.StatusChanged, AddressOf lstatusupdater.SendStatus
                            mCancelSource.Token.ThrowIfCancellationRequested()
                            Try
                                lPrint.CalculateVouchers(lJournalNo, True)
                            Catch ex As Exception
                                mRelayService.Send(0, ex.Message, e.Packet.Id)
                                Exit Sub
                            End Try
                            mCancelSource.Token.ThrowIfCancellationRequested()

                            Dim lElectronicResults As New List(Of String)
                            If lPrint.GenerateElectronicVouchers() Then
                                lElectronicResults.Add(lPrint.Message)
                                If Not String.IsNullOrWhiteSpace(lPrint.HelpUrl) Then
                                    lElectronicResults.Add(String.Concat("Link: ", lPrint.HelpUrl))
                                End If
                            End If
                            mRelayService.Send(23, Join(lElectronicResults.ToArray, vbCrLf), e.Packet.Id)
                        Else
                            mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Runs the cash journal for one day settlement (cash specification number) and
                ' stores it. The number is a Cry Int32 that must be positive and must match an
                ' existing SelviFen record. It then follows the same lock, calculate, PrintOK and
                ' export sequence as the invoice journal, logging to the CashJournal log instead.
                Case 24 'Print selvifen
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Kjører kassejournal...")
                        Dim lCashSpecNo As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lCashSpecNo = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lCashSpecNo > 0 Then
                            Dim lSelviFen As New SelviFen()
                            ' The SelviFen record is fetched before taking the lock. A missing
                            ' number is therefore reported without ever contending for the server
                            ' lock.
                            If lSelviFen.Fetch(String.Concat("CashSpecificationNO=", lCashSpecNo)) Then
                                Using lLock As New Lock(LockObjectType.Server, 0, My.User.Name, 60)
                                    Select Case lLock.Lock
                                        Case LockResult.Ok
                                            mCancelSource.Token.ThrowIfCancellationRequested()
                                            mRelayService.Send(255, "Kjøring av kassejournal er startet...", e.Packet.Id)
                                            Dim lPrint As New PrintCashJournal
                                            Dim lStatusUpdater As New StatusUpdater(e.Packet.Id)
                                            AddHandler lPrint.StatusChanged, AddressOf lStatusUpdater.SendStatus
                                            Try
                                                ' This overload takes False first and the
                                                ' specification number second, the reverse argument
                                                ' order of the copy commands. A False result means
                                                ' there was no day settlement to send.
                                                If lPrint.CalculateVouchers(False, lSelviFen.CashSpecificationNo) = False Then
                                                    mRelayService.Send(0, "Ingen dagsoppgjør å sende", e.Packet.Id)
                                                    Exit Sub
                                                End If
                                            Catch ex As Exception
                                                lPrint.PrintNotOk()
                                                mRelayService.Send(0, ex.Message, e.Packet.Id)
                                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Concat("Kassajournal fra portal.example feilet: ", ex.ToString), 0, 0, True, Nothing)
                                                Exit Sub
                                            End Try
                                            Try
                                                lPrint.PrintOK()
                                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kassajournal fra portal.example godkjent", 0, 0, True, Nothing)
                                            Catch ex As Exception
                                                mRelayService.Send(0, String.Concat("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", vbCrLf, ex.Message), e.Packet.Id)
                                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Concat("Kassajournal fra portal.example feilet ved lagring av ordrene: ", ex.ToString), 0, 0, True, Nothing)
                                                Exit Sub
                                            End Try
                                            Dim lElectronicResults As New List(Of String)
                                            If lPrint.GenerateElectronicVouchers() Then
                                                lElectronicResults.Add(lPrint.Message)
                                                If Not String.IsNullOrWhiteSpace(lPrint.HelpUrl) Then
                                                    lElectronicResults.Add(String.Concat("Link: ", lPrint.HelpUrl))
                                                End If
                                            End If
                                            mRelayService.Send(24, Join(lElectronicResults.ToArray, vbCrLf), e.Packet.Id)
                                            If lElectronicResults.Count > 0 Then
                                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Concat("Kassajournal fra portal.example advarsler: ", vbCrLf, Join(lElectronicResults.ToArray, vbCrLf)), 0, 0, True, Nothing)
                                            End If
                                        Case LockResult.Locked
                                            mRelayService.Send(0, String.Concat(lLock.LockingInfo, " kjører kassejournal akkurat nå. Vent litt før du kjører igjen..."), e.Packet.Id)
                                        Case LockResult.Failed
                                            mRelayService.Send(0, "Kunne ikke låse kassejournalen på grunn av nettverksproblem. Fikk ikke kontakt med database", e.Packet.Id)
                                    End Select
                                End Using
                            Else
                                mRelayService.Send(0, "Fant ikke angitt dagsoppgjørsnummer", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, "Du må angi dagsoppgjørsnummer", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Member list as an incremental sync based on SQL Server change tracking. The
                ' payload must be at least eight bytes; a Cry payload carries the caller's last
                ' synced version as an Int64. Customers are streamed one packet each under code
                ' 25, and the final code 25 packet carries the current version as text, to be sent
                ' back next time. A per-request CancellationTokenSource is registered so that a
                ' CancelRequest with this Id can stop the stream.
                Case 25 'Member list
                    Try
                        Dim lLast As Long
                        ' A payload of eight bytes or more of another packet type passes the
                        ' length check but leaves lLast at 0. That asks for changes since version
                        ' 0, or for the full list when version 0 is no longer valid.
                        If e.Packet.Data.Length > 7 Then
                            If e.Packet.PacketType = RelayService.PacketType.Cry Then
                                lLast = BitConverter.ToInt64(e.Packet.Data, 0)
                            End If
                        Else
                            mRelayService.Send(0, "Du må angi forrige versjon", e.Packet.Id)
                            Exit Select
                        End If
                        Using lCancelSource As New CancellationTokenSource
                            ' Registering under the packet Id is what lets the cancel branch at
                            ' the top find this source. Finally removes it again, even after Exit
                            ' Sub.
                            mCancelSources.TryAdd(e.Packet.Id, lCancelSource)
                            ' The current version is read before the customers are listed. Changes
                            ' committed while the list is being sent are then newer than the
                            ' reported version and are picked up on the next sync rather than
                            ' lost.
                            Dim lCurrentVersion As Long = GetChangeTrackingCurrentVersion()
                            Dim lCustomers As List(Of Customer)
                            ' When the caller's version is older than the oldest version still
                            ' kept for Customers, CHANGETABLE can no longer say what changed, so
                            ' the full list is sent. Example: caller at 100 and minimum valid 150
                            ' gives the full list; caller at 200 gives only customers changed
                            ' after version 200.
                            If lLast < GetChangeTrackingMinValidVersion("Customers") Then
                                lCustomers = Customer.GetList("status=status")
                            Else
                                lCustomers = Customer.GetList("status=status and CustomerId in (select CustomerId from CHANGETABLE(CHANGES Customers, " & lLast & ") As C)")
                            End If
                            For Each lCustomer As Customer In lCustomers
                                lCancelSource.Token.ThrowIfCancellationRequested()
                                ' Send returns False when a packet cannot be delivered. Streaming
                                ' then stops without the final version packet, so the caller keeps
                                ' its old version and retries from there.
                                If Not mRelayService.Send(25, Customer.ToByteArray(lCustomer), e.Packet.Id) Then
                                    Exit Sub
                                End If
                            Next
                            mRelayService.Send(25, lCurrentVersion.ToString, e.Packet.Id)
                        End Using
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mCancelSources.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Stock lookup for one article. The Text payload is tab-separated: the article
                ' number first, then a comma-separated list of barcodes. A barcode match wins (hit
                ' type Ean), then an article number match (hit type No). The reply under code 26
                ' is always a serialized array of ArticleStockLookupDetail entries, with one "not
                ' found" entry when neither lookup matches.
                Case 26 'Lookup Stock Information
                    Try
                        Dim lData As String
                        If e.Packet.PacketType = RelayService.PacketType.Text Then
                            lData = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                        Else
                            mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                            Exit Sub
                        End If
                        ' Text without any tab has no second field, so pd(1) throws and the
                        ' request ends with the generic code 0 reply.
                        Dim pd As String() = lData.Split(vbTab)
                        Dim lArticles As New List(Of ArticleStockLookupDetail)
                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            Using lComm As New SqlCommand("", lConn)
                                Dim lHitType As ArticleStockLookupDetail.HitTypeEnum = ArticleStockLookupDetail.HitTypeEnum.Ean
                                Dim lArticleId As Integer = 0
                                lConn.Open()
                                If Not String.IsNullOrWhiteSpace(pd(1)) Then
                                    ' GetGTIN13WhereClause builds the filter from the list of
                                    ' barcodes. ExecuteScalar returns Nothing when no row matches,
                                    ' and CInt(Nothing) is 0, which triggers the article number
                                    ' fallback.
                                    lComm.CommandText = "Select ArticleID from EanNos where " & EanNo.GetGTIN13WhereClause(New List(Of String)(pd(1).Split(",")))
                                    lArticleId = CInt(lComm.ExecuteScalar())
                                End If
                                If lArticleId = 0 Then
                                    ' The parameter is added only here. The article ID parameter
                                    ' added later goes onto the same command, so the command ends
                                    ' up with both parameters set.
                                    lComm.Parameters.AddWithValue("ArticleNo", pd(0))
                                    lComm.CommandText = "Select ArticleID from articles where ArticleNo=@ArticleNo"
                                    lArticleId = CInt(lComm.ExecuteScalar())
                                    lHitType = ArticleStockLookupDetail.HitTypeEnum.No
                                End If

                                If lArticleId = 0 Then
                                    lArticles.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, "IKKE FUNNET!", String.Empty, String.Empty, String.Empty, 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                Else
                                    lComm.Parameters.AddWithValue("ArticleID", lArticleId)
                                    ' Stock per size, colour and location: purchase lines of line
                                    ' type 2 add their count, and qualifying order lines subtract
                                    ' theirs. Locations flagged ExemptAvailability are skipped.
                                    ' Discontinued size and colour rows are kept only while their
                                    ' sum is non-zero. The left join from articles still yields
                                    ' the article name and StockControl when it has no movements.
                                    lComm.CommandText = "select Sizes.Name, Colors.Name, Locations.Name, sum([Count]), Articles.Name, Articles.StockControl from articles left join (Select SizeColorID, purchaseorderlines.LocationID, [count] from purchaseorderlines left join locations on purchaseorderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and linetype=2 and articleid=@articleid union all select SizeColorID, OrderLines.LocationID, -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (OrderType=0 or OrderType=1 or OrderType=3 or (OrderType=2 and InvoiceNo>0) or (OrderType=2 and (InvoiceNo is null or InvoiceNo=0) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or LineType=3) and articleid=@articleid) as p on articles.articleid=@articleid left join Sizecolors on SizeColors.SizeColorID=p.SizeColorID left join Sizes on Sizes.SizeID=SizeColors.SizeID left join Colors on Colors.ColorID=SizeColors.ColorID left join Locations on Locations.LocationID=p.LocationID where articles.articleid=@articleid group by Sizes.Name, Sizes.Code, Colors.Name, Colors.Code, Locations.Name, Articles.Name, Articles.StockControl, SizeColors.Discontinued having SizeColors.Discontinued=0 or SizeColors.Discontinued is null or sum([Count])<>0 order by Sizes.Code, Sizes.Name, Colors.Code, Colors.Name, Locations.Name"

                                    Using lReader As SqlDataReader = lComm.ExecuteReader
                                        If lReader.HasRows Then
                                            Do While lReader.Read
                                                ' A StockControl of 0 means the article is not stock
                                                ' controlled. One entry saying so is added and the
                                                ' loop stops, so the caller gets a single line
                                                ' instead of the per-location rows.
                                                If lReader(5) = 0 Then
                                                    lArticles.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, PELLANOR.ObjectBase.IsNull(lReader(4), String.Empty), "Ikke lagerstyrt", "Ikke lagerstyrt", "Ikke lagerstyrt", 0, lHitType))
                                                    Exit Do
                                                Else
                                                    ' Columns are name, location, size, colour and
                                                    ' count. IsNull substitutes empty text or 0, so
                                                    ' articles without sizes, colours or movements still
                                                    ' produce a row.
                                                    lArticles.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, PELLANOR.ObjectBase.IsNull(lReader(4), String.Empty), PELLANOR.ObjectBase.IsNull(lReader(2), String.Empty), PELLANOR.ObjectBase.IsNull(lReader(0), String.Empty), PELLANOR.ObjectBase.IsNull(lReader(1), String.Empty), PELLANOR.ObjectBase.IsNull(lReader(3), 0), lHitType))
                                                End If
                                            Loop
                                        Else
                                            ' With the article ID known but no row back from the
                                            ' stock query, a single "lookup failed" entry is sent
                                            ' instead.
                                            lArticles.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, "Oppslag feilet!", String.Empty, String.Empty, String.Empty, 0, lHitType))
                                        End If
                                    End Using
                                End If
                            End Using
                        End Using
                        mRelayService.Send(26, ArticleStockLookupDetail.ToByteArray(lArticles.ToArray), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Parked orders list, no input needed.
                Case 27 'Get parked orders list
                    Try
                        mRelayService.Send(255, "Getting parked ordres list...", e.Packet.Id)
                        mRelayService.Send(27, GetParkedOrdersList(), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Capability check. The first payload byte names a command number, and the reply
                ' byte is 1 when that command is available on this installation and 0 otherwise.
                ' An empty payload is an error under code 0.
                Case 28 'Ping - check if command exists
                    Try
                        If e.Packet.Data.Length > 0 Then
                            Select Case e.Packet.Data(0)
                                ' The list is built when the case is evaluated. Conditional
                                ' entries collapse to 0 when a feature is off, which removes that
                                ' command from the list. Web order download (14) depends on two
                                ' DoNotDownloadWebOrders flags, and the waiter app commands depend
                                ' on ALTALIOMobileGroup being below 99. The last entry makes 101
                                ' to 109 available when that group is 1 to 9. Example: group 3
                                ' makes 103 report 1.
                                Case 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, _
                                    If(Not WebShop.GetDoNotDownloadWeborders AndAlso Not SelviFenGroup.MachineDtg.MachineGroup.DoNotDownloadWebOrders, 14, 0), _
                                    15, 16, 17, 19, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31, 32, 33, 34, 35, 36, 37, 42, 43, 44, 45, 47, 48, _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 49, 0), _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 50, 0), _
                                    51, 52, 53, 54, 55, _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 56, 0), _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 57, 0), _
                                    60, 61, _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 62, 0), _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 63, 0), _
                                    64, 65, 66, _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 67, 0), _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, 68, 0), _
                                    If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup > 0 AndAlso SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 10, SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup + 100, 0)
                                    mRelayService.Send(28, New Byte() {1}, e.Packet.Id)
                                Case Else
                                    mRelayService.Send(28, New Byte() {0}, e.Packet.Id)
                            End Select
                        Else
                            mRelayService.Send(0, "You must specify command to check", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Sets the shop email in setup from a Text payload. The Update has no WHERE
                ' clause, so every row of setup gets the address. Blank text is refused before the
                ' database is touched.
                Case 29 'Set Email in Setup
                    Try
                        Dim lEmail As String
                        If e.Packet.PacketType = RelayService.PacketType.Text Then
                            lEmail = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                        Else
                            mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                            Exit Sub
                        End If
                        If String.IsNullOrWhiteSpace(lEmail) Then
                            mRelayService.Send(0, "No email specified", e.Packet.Id)
                            Exit Sub
                        End If
                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            Using lComm As New SqlCommand("Update setup set email=@email", lConn)
                                ' The address is sent as a parameter, so its text is never spliced
                                ' into the SQL.
                                lComm.Parameters.AddWithValue("email", lEmail)
                                lConn.Open()
                                lComm.ExecuteNonQuery()
                            End Using
                        End Using
                        mRelayService.Send(29, "Email updated", e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' The same flow for the admin email column of setupui, replying under code 30.
                Case 30 'Set AdminEmail in SetupUI
                    Try
                        Dim lEmail As String
                        If e.Packet.PacketType = RelayService.PacketType.Text Then
                            lEmail = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                        Else
                            mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                            Exit Sub
                        End If
                        If String.IsNullOrWhiteSpace(lEmail) Then
                            mRelayService.Send(0, "No email specified", e.Packet.Id)
                            Exit Sub
                        End If
                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            Using lComm As New SqlCommand("Update setupui set adminemail=@email", lConn)
                                lComm.Parameters.AddWithValue("email", lEmail)
                                lConn.Open()
                                lComm.ExecuteNonQuery()
                            End Using
                        End Using
                        mRelayService.Send(30, "Email updated", e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Article list sync. It has the same payload rule and per-request cancellation
                ' registration as the member list, but ArticleSerializer builds the whole change
                ' set using the token and it goes out as one code 31 packet.
                Case 31 'Send article list
                    Try
                        Dim lLast As Long
                        If e.Packet.Data.Length > 7 Then
                            If e.Packet.PacketType = RelayService.PacketType.Cry Then
                                lLast = BitConverter.ToInt64(e.Packet.Data, 0)
                            End If
                        Else
                            mRelayService.Send(0, "Du må angi forrige versjon", e.Packet.Id)
                            Exit Select
                        End If
                        Using lCancelSource As New CancellationTokenSource
                            mCancelSources.TryAdd(e.Packet.Id, lCancelSource)
                            Dim lArticleSerializer As New ArticleSerializer(lLast, lCancelSource.Token)
                            ' The token is checked again after serialization, so a cancel that
                            ' arrived while the list was being built stops the request before it
                            ' is sent.
                            lCancelSource.Token.ThrowIfCancellationRequested()
                            mRelayService.Send(31, lArticleSerializer.ToByteArray, e.Packet.Id)
                        End Using
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mCancelSources.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' JSON variant of the general command. It uses the same decryption and the same
                ' word filter, but runs the statement unchanged and serializes the loaded
                ' DataTable as JSON. Its reply is sent under code 1, like the XML variant.
                Case 32 'General command - returns result in JSON format
                    Dim lCommand As String
                    Try
                        lCommand = Encrypting.Decrypt(Text.Encoding.UTF8.GetString(e.Packet.Data), "ENCRYPTION_KEY")
                    Catch ex As Exception
                        mRelayService.Send(0, "Ugyldig kommando", e.Packet.Id)
                        Exit Select
                    End Try
                    'Check for illegal commands
                    If lCommand.ToLower.Contains("delete") OrElse lCommand.ToLower.Contains("update") Then
                        mRelayService.Send(0, "Ulovlig kommando", e.Packet.Id)
                        Exit Sub
                    End If
                    Try
                        Using Conn As New SqlConnection(Database.CurrentDatabase)
                            Using Comm As New SqlCommand(lCommand, Conn)
                                Conn.Open()
                                Using lDataTable As New DataTable
                                    ' DataTable.Load reads the whole result into memory before
                                    ' serialization. A statement returning several result sets
                                    ' contributes only what Load consumes.
                                    lDataTable.Load(Comm.ExecuteReader())
                                    mRelayService.Send(1, Newtonsoft.Json.JsonConvert.SerializeObject(lDataTable), e.Packet.Id)
                                End Using
                            End Using
                        End Using
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Receives a stock order from a handheld device as a protobuf-serialized
                ' OrderSerializer in a Cry packet. The header and all lines are written in one
                ' transaction. Any failure before Commit leaves nothing stored, because disposing
                ' the connection rolls back an uncommitted transaction. The device's UniqueOrderId
                ' is stored as DeviceId, which is what the existence check command looks up.
                Case 33 'Hand held orders
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Mottar håndholdt ordre...")
                        If e.Packet.PacketType = RelayService.PacketType.Cry Then
                            Dim lData As OrderSerializer
                            Using lStream As New MemoryStream(e.Packet.Data)
                                lData = ProtoBuf.Serializer.Deserialize(Of OrderSerializer)(lStream)
                            End Using

                            Using lConn As New SqlConnection(Database.CurrentDatabase)
                                lConn.Open()
                                Dim lTrans As SqlTransaction = lConn.BeginTransaction
                                Dim lHandheldStockOrderId As Integer
                                ' The OUTPUT clause returns the identity of the new header row,
                                ' and ExecuteScalar reads it, so the lines can reference the
                                ' header within the same transaction.
                                Using lComm As New SqlCommand("Insert into HandheldStockOrders (EmployeeID, OrderType, DateTime, Comment, DeviceFriendlyName, Status, DeviceId) output inserted.HandheldStockOrderId values (@EmployeeID, @OrderType, @DateTime, @Comment, @DeviceFriendlyName, @Status, @DeviceId)", lConn, lTrans)
                                    lComm.Parameters.AddWithValue("EmployeeID", lData.EmployeeId)
                                    lComm.Parameters.AddWithValue("OrderType", lData.OrderType)
                                    ' A DateTime left at Date.MinValue by the sender is replaced
                                    ' with the server's current time. Nothing values of Comment,
                                    ' DeviceFriendlyName and UniqueOrderId become empty strings.
                                    lComm.Parameters.AddWithValue("DateTime", If(lData.DateTime = Date.MinValue, Now, lData.DateTime))
                                    lComm.Parameters.AddWithValue("Comment", If(lData.Comment, String.Empty))
                                    lComm.Parameters.AddWithValue("DeviceFriendlyName", If(lData.DeviceFriendlyName, String.Empty))
                                    lComm.Parameters.AddWithValue("Status", HandHeldStockOrderStatusEnum.Ready)
                                    lComm.Parameters.AddWithValue("DeviceId", If(lData.UniqueOrderId, String.Empty))
                                    lHandheldStockOrderId = CInt(lComm.ExecuteScalar())
                                End Using

                                ' One command object is reused for all lines. Only the parameter
                                ' values change per line.
                                Using lComm As New SqlCommand("Insert into HandheldStockOrderLines (HandheldStockOrderId, ArticleId, SizeColorId, Count, DateTime) values (@HandheldStockOrderId, @ArticleId, @SizeColorId, @Count, @DateTime)", lConn, lTrans)
                                    lComm.Parameters.AddWithValue("HandheldStockOrderId", lHandheldStockOrderId)
                                    lComm.Parameters.Add("ArticleId", SqlDbType.Int)
                                    lComm.Parameters.Add("SizeColorId", SqlDbType.Int)
                                    lComm.Parameters.Add("Count", SqlDbType.Decimal)
                                    lComm.Parameters.Add("DateTime", SqlDbType.SmallDateTime)
                                    For Each lItem As OrderLineSerializer In lData.OrderLines
                                        lComm.Parameters("ArticleId").Value = lItem.ArticleId
                                        ' IsNullIDDB turns the size and colour ID into what the
                                        ' database column expects. The call passes Nothing as its
                                        ' first argument.
                                        lComm.Parameters("SizeColorId").Value = PELLANOR.ObjectBase.IsNullIDDB(Nothing, lItem.SizeColorId)
                                        lComm.Parameters("Count").Value = lItem.Count
                                        lComm.Parameters("DateTime").Value = If(lItem.DateTime = Date.MinValue, Now, lItem.DateTime)
                                        Try
                                            lComm.ExecuteNonQuery()
                                        Catch sex As SqlException
                                            ' SQL Server error 547 is a constraint conflict, for
                                            ' example an article or size/colour ID that does not
                                            ' exist. The failing line is reported as protobuf
                                            ' ErrorInfo, with the line serialized as JSON under
                                            ' FailedLines. The handler then exits without Commit,
                                            ' so the header and earlier lines are rolled back.
                                            If sex.Number = 547 Then
                                                Dim lErrorInfo As New ErrorInfo
                                                lErrorInfo.Message = "Kunne ikke lagre data"
                                                lErrorInfo.DeveloperMessage = sex.Message
                                                lErrorInfo.Data.Add("FailedLines", JsonConvert.SerializeObject(New List(Of OrderLineSerializer)({lItem})))
                                                Using lStream As New MemoryStream
                                                    ProtoBuf.Serializer.Serialize(lStream, lErrorInfo)
                                                    mRelayService.Send(0, lStream.ToArray, e.Packet.Id)
                                                    Exit Sub
                                                End Using
                                            End If
                                            ' Any other SqlException is rethrown unchanged and
                                            ' reaches the outer Catch. That reply is a plain
                                            ' message under code 0, not an ErrorInfo.
                                            Throw
                                        Catch ex As Exception
                                            Throw
                                        End Try
                                    Next
                                End Using
                                lTrans.Commit()
                            End Using
                            mRelayService.Send(33, "Order saved", e.Packet.Id)
                        Else
                            mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Tells a handheld device whether an order with its unique ID was already stored,
                ' so it can avoid sending it twice. The reply is BitConverter.GetBytes of a
                ' Boolean: a single byte, 1 for exists.
                Case 34 'Hand held order exists
                    Try
                        Dim lUniqueOrderId As String
                        If e.Packet.PacketType = RelayService.PacketType.Text Then
                            lUniqueOrderId = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                        Else
                            mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                            Exit Sub
                        End If
                        If String.IsNullOrWhiteSpace(lUniqueOrderId) Then
                            mRelayService.Send(0, "UniqueOrderId empty", e.Packet.Id)
                            Exit Sub
                        End If
                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            ' CASE WHEN EXISTS always yields one row with 1 or 0, so ExecuteScalar
                            ' never returns Nothing here.
                            Using lComm As New SqlCommand("select case when exists (select * from HandheldStockOrders where DeviceId=@UniqueOrderId) then 1 else 0 end", lConn)
                                lComm.Parameters.AddWithValue("UniqueOrderId", lUniqueOrderId)
                                lConn.Open()
                                mRelayService.Send(34, BitConverter.GetBytes(CBool(lComm.ExecuteScalar())), e.Packet.Id)
                            End Using
                        End Using
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Cash receipt as PDF for an order of type 0 or 1, identified by a Cry Int32 order
                ' ID. Found, not found and missing ID replies all use code 35. The PDF is rendered
                ' for the shared cash printer's layout.
                Case 35 'Send cash receipt pdf
                    Try
                        mRelayService.Send(255, "Getting receipt...", e.Packet.Id)
                        Dim lOrderId As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lOrderId = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lOrderId > 0 Then
                            Dim lOrder As New Order()
                            If lOrder.Fetch("ordertype in (0,1) and orderid=" & lOrderId) Then
                                Using lMs As New MemoryStream()
                                    Dim lPrint As New PrintCashOrder
                                    lPrint.Order = lOrder
                                    ' The document is saved to the stream and sent inside the
                                    ' Using, before disposal.
                                    Using lc1pdf As C1.C1Pdf.C1PdfDocument = lPrint.GetCashOrderPdf(Setup.SharedCashPrinter)
                                        lc1pdf.Save(lMs)
                                        mRelayService.Send(35, lMs.ToArray(), e.Packet.Id)
                                    End Using
                                End Using
                            Else
                                mRelayService.Send(35, "Cashorder not found", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(35, "You must specify order number", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Order status as JSON for an order of type 0 or 1. Unlike the receipt command,
                ' not found and missing ID are reported under code 0.
                Case 36 'Send cash order status
                    Try
                        mRelayService.Send(255, "Getting order status...", e.Packet.Id)
                        Dim lOrderId As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lOrderId = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lOrderId > 0 Then
                            Dim lOrder As New Order()
                            If lOrder.Fetch("ordertype in (0,1) and orderid=" & lOrderId) Then
                                Dim lOrderStatus As New OrderStatus(lOrder)
                                mRelayService.Send(36, Newtonsoft.Json.JsonConvert.SerializeObject(lOrderStatus), e.Packet.Id)
                            Else
                                mRelayService.Send(0, "Cashorder not found", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, "You must specify order number", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Settles a parked order by mobile payment. The JSON payload names the order, an
                ' optional tip and an optional total. The order must exist and be of type None. A
                ' payment with a receipt is started, then the handler blocks until PaymentFinished
                ' fires or ten minutes pass. A successful payment is added as a cash payment, the
                ' order becomes a cash order and is signed. If saving or signing fails, a refund
                ' is started and the outcome reported. The request stays in mImportantThreads
                ' until Finally.
                Case 37 'Request mobile payment
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Venter på svar fra Vipps angående betaling...")
                        mRelayService.Send(255, "Getting order status...", e.Packet.Id)
                        Dim ReqObj As PaymentRequest = JsonConvert.DeserializeObject(Of PaymentRequest)(Text.Encoding.UTF8.GetString(e.Packet.Data))
                        If ReqObj.OrderId > 0 Then
                            Dim lOrder As New Order(ReqObj.OrderId)
                            If lOrder.ID = 0 Then
                                mRelayService.Send(0, "Order not found", e.Packet.Id)
                                Exit Sub
                            Else
                                ' Settled cash orders and invoiced credit orders get their own
                                ' messages. Every other type except None is refused by the next
                                ' check, so only parked orders continue.
                                If lOrder.OrderType = OrderType.Cash Then
                                    mRelayService.Send(0, "Order is allready settled", e.Packet.Id)
                                    Exit Sub
                                End If
                                If lOrder.OrderType = OrderType.Credit AndAlso lOrder.InvoiceNo <> 0 Then
                                    mRelayService.Send(0, "Order is allready invoiced", e.Packet.Id)
                                    Exit Sub
                                End If
                                If lOrder.OrderType <> OrderType.None Then
                                    mRelayService.Send(0, $"Cannot settle this ordertype ({lOrder.OrderType})", e.Packet.Id)
                                    Exit Sub
                                End If
                                ' A negative tip is treated as no tip.
                                If ReqObj.Tip < 0 Then
                                    ReqObj.Tip = 0
                                End If
                                ' A total of 0 means the caller left it to the server: the order
                                ' amount plus the tip. Example: amount 250 and tip 20 request 270.
                                If ReqObj.TotalAmount = 0 Then
                                    ReqObj.TotalAmount = lOrder.Amount + ReqObj.Tip
                                End If
                                Dim lVipps As New MobilePayment.Vipps(SetupMobilePayment.GetVippsClientId, SetupMobilePayment.GetVippsClientSecret, SetupMobilePayment.GetVippsSubscriptionKey, SetupMobilePayment.GetVippsMerchantSerialNumber, True, Setup.SharedLicenceNo & "-" & SelviFenGroup.MachineDtg.ID)

                                ' PaymentInfoReceived is handled by lVipps_PaymentInfoReceived.
                                ' PaymentFinished is handled by the lambda below, which stores the
                                ' event arguments in lPayment and signals lResetEvent. The same
                                ' handler and event serve the refund waits further down.
                                AddHandler lVipps.PaymentInfoReceived, AddressOf lVipps_PaymentInfoReceived
                                Dim lResetEvent As New AutoResetEvent(False)
                                Dim lPayment As MobilePayment.PaymentFinishedEventArgs
                                AddHandler lVipps.PaymentFinished, Sub(ByVal asender As Object, ByVal ae As MobilePayment.PaymentFinishedEventArgs)
                                                                       lPayment = ae
                                                                       lResetEvent.Set()
                                                                   End Sub

                                ' Cancellation is checked before the payment is started. After
                                ' that, cancellation only aborts through the wait loop.
                                mCancelSource.Token.ThrowIfCancellationRequested()

                                ' Declared as Object, so member access to bottomLine and
                                ' orderLines is late bound at run time.
                                Dim lReceipt As Object = New MobilePayment.Receipt()
                                'Receipt amounts should be sent in smallest monetary unit of the given currency, in this case 100th of a NOK
                                lReceipt.bottomLine.totalAmount = lOrder.Amount * 100
                                ' Amounts go out in hundredths. Example: an order amount of 123.45
                                ' gives 12345, and VAT of 24.69 gives 2469.
                                lReceipt.bottomLine.totalTax = lOrder.VatAmount * 100
                                Dim lSumDiscount As Integer
                                For Each lLine As OrderLine In lOrder.OrderLines
                                    Dim lmLine As New MobilePayment.OrderLine
                                    lmLine.id = lLine.ID
                                    lmLine.name = lLine.Description
                                    lmLine.totalAmount = lLine.Amount * 100
                                    lmLine.totalAmountExcludingTax = lLine.NetAmount * 100
                                    lmLine.totalTaxAmount = lLine.VatAmount * 100
                                    lmLine.taxPercentage = lLine.VatPercentage

                                    ' Negative lines such as returns send a positive quantity and
                                    ' a negated unit price. Example: count -2 at price 30 sends
                                    ' quantity "2" with unit price -3000. "0.###" with the
                                    ' invariant culture gives at most three decimals and a dot
                                    ' separator.
                                    If lLine.Count < 0 Then
                                        lmLine.unitInfo.quantity = (lLine.Count * -1).ToString("0.###", Globalization.NumberFormatInfo.InvariantInfo)
                                        lmLine.unitInfo.unitPrice = lLine.Price * -100
                                    Else
                                        lmLine.unitInfo.quantity = lLine.Count.ToString("0.###", Globalization.NumberFormatInfo.InvariantInfo)
                                        lmLine.unitInfo.unitPrice = lLine.Price * 100
                                    End If

                                    ' A line's discount is list value minus charged amount, in
                                    ' hundredths. Example: count 2, price 50, amount 90 gives (100
                                    ' − 90) × 100 = 1000. The per-line values are summed into
                                    ' lSumDiscount, an Integer, and the receipt total discount is
                                    ' set only when that sum is non-zero.
                                    lmLine.discount = (lLine.Count * lLine.Price - lLine.Amount) * 100
                                    lSumDiscount += lmLine.discount
                                    lReceipt.orderLines.Add(lmLine)
                                Next
                                If lSumDiscount <> 0 Then
                                    lReceipt.bottomLine.totalDiscount = lSumDiscount
                                End If

                                ' StartPayment gets the amount to charge, a settlement address
                                ' whose token is the tab-separated licence number, server and
                                ' database name and order ID, encrypted with EncryptAsUrlToken,
                                ' and the receipt built above. A False result means the payment
                                ' could not be started, and the caller gets code 0.
                                If lVipps.StartPayment(ReqObj.TotalAmount, "http://portal.example/SettleOrder.aspx?code2=" & Encrypting.EncryptAsUrlToken(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName & vbTab & lOrder.ID, "ENCRYPTION_KEY"), Nothing, lReceipt) Then
                                    Dim lStartTime As DateTime = Now
                                    ' Waits in three-second slices, so the loop can check its
                                    ' ten-minute limit and the shared cancellation between slices.
                                    ' While cancellation is requested, AbortPayment is called
                                    ' again on each slice until PaymentFinished fires or time runs
                                    ' out.
                                    Do Until lResetEvent.WaitOne(3000)
                                        If Now - lStartTime > TimeSpan.FromMinutes(10) Then
                                            Exit Do
                                        End If
                                        If mCancelSource.IsCancellationRequested Then
                                            lVipps.AbortPayment()
                                        End If
                                    Loop
                                    ' lPayment stays Nothing when the wait timed out without
                                    ' PaymentFinished. That case, and any non-Ok result, gets the
                                    ' "payment aborted" reply under code 0.
                                    If lPayment IsNot Nothing AndAlso lPayment.Result = MobilePayment.PaymentResult.Ok Then
                                        ' The payment is recorded with payment type -13, the
                                        ' transaction ID as reference and the tip, so the order's
                                        ' payments now include the mobile payment.
                                        lOrder.CashPayments.Add(New CashPayment(-13, lOrder, lPayment.Amount, lPayment.TransactionId, 0, ReqObj.Tip, Nothing))
                                        Dim lTotalAmount As Decimal = Decimal.Round(lOrder.Amount, 2, MidpointRounding.AwayFromZero)
                                        Dim lLeftToPay As Decimal = lTotalAmount
                                        For Each lCashPayment As CashPayment In lOrder.CashPayments
                                            ' Left to pay is the rounded order total minus each
                                            ' payment's amount less its tip, so tips never count
                                            ' toward the order amount. Example: total 200, one
                                            ' payment of 220 with tip 20 leaves 0.
                                            lLeftToPay -= (lCashPayment.Amount - lCashPayment.Tip)
                                        Next
                                        Dim lToSave As Decimal
                                        ' Rounds what is left to the smallest coin. When the
                                        ' remainder has the opposite sign to the total, meaning
                                        ' overpaid, midpoints round toward zero; otherwise they
                                        ' round away from zero. Example with a smallest coin of 1:
                                        ' left 0.60 gives 1 to pay; left 0.50 gives 1; left -0.50
                                        ' gives 0 with a rest of -0.50.
                                        If Math.Sign(lLeftToPay) <> Math.Sign(lTotalAmount) Then
                                            lToSave = RoundMidpointTowardsZero(lLeftToPay / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
                                        Else
                                            lToSave = Decimal.Round(lLeftToPay / RegionalInfo.SmallestCoin, 0, MidpointRounding.AwayFromZero) * RegionalInfo.SmallestCoin
                                        End If

                                        Dim lRest As Decimal = lLeftToPay - lToSave

                                        ' Still something to pay after rounding. The order is
                                        ' saved with the partial payment and the caller is told
                                        ' the missing amount. If the save itself fails, the
                                        ' payment is refunded and the caller is told whether the
                                        ' refund succeeded.
                                        If lToSave > 0 Then
                                            Try
                                                lOrder.AcceptChanges()
                                            Catch ex As Exception
                                                lVipps.StartRefund(lPayment.TransactionId)
                                                ' Reuses lResetEvent and the PaymentFinished lambda.
                                                ' The refund outcome is read from whatever lPayment
                                                ' holds after waiting up to ten minutes.
                                                lResetEvent.WaitOne(600000)
                                                If lPayment IsNot Nothing AndAlso lPayment.Result = MobilePayment.PaymentResult.Ok Then
                                                    mRelayService.Send(0, $"Could not save order. The payment is refunded ({ex.Message})", e.Packet.Id)
                                                Else
                                                    mRelayService.Send(0, $"Could not save order and could not refund the payment. Contact the staff ({ex.Message} )", e.Packet.Id)
                                                End If
                                                Exit Sub
                                            End Try
                                            mRelayService.Send(0, $"Order not fully setteled. Missing {lToSave.ToString("n")}", e.Packet.Id)
                                            Exit Sub
                                        End If

                                        If lRest <> 0 Then
                                            ' The rounding remainder is booked as a payment of
                                            ' type -9, so the payments add up to the order total.
                                            ' Example: left 0.40 rounds to 0, and 0.40 is booked.
                                            lOrder.CashPayments.Add(New CashPayment(-9, lRest, lOrder))
                                        End If

                                        Try
                                            lOrder.SetOrderType(OrderType.Cash)
                                            lOrder.InvoiceDate = DateTime.Now
                                            lOrder.DueDate = DateTime.Now
                                            ' For an order whose SelviFen group is not in use or
                                            ' is an admin group, the code looks for a group with
                                            ' status 1. If none is found, it switches to the group
                                            ' with machine ID "Vipps", creating, naming and
                                            ' activating it as an employee group when that does
                                            ' not exist yet.
                                            If (lOrder.SelviFenGroup.MachineType = MachineType.NotInUse Or lOrder.SelviFenGroup.MachineType = MachineType.Admin) AndAlso lOrder.SelviFenGroup.Fetch("Status=1") = False Then
                                                lOrder.SelviFenGroup.SetMachineId("Vipps")
                                                If lOrder.SelviFenGroup.ID = 0 Then
                                                    lOrder.SelviFenGroup.Name = "Vippsoppgjør ved bord"
                                                    lOrder.SelviFenGroup.Change = 0
                                                    lOrder.SelviFenGroup.CashBalance = 0
                                                    lOrder.SelviFenGroup.SetMachineType(MachineType.Employee)
                                                    lOrder.SelviFenGroup.SetStatus(SelviFenGroupStatus.InUse)
                                                    lOrder.SelviFenGroup.AcceptChanges()
                                                End If
                                            End If
                                            ' The order is saved as a cash order before signing,
                                            ' because GenerateSignature works on the stored order.
                                            lOrder.Save()
                                            ' When signing fails, the order is turned back into a
                                            ' parked order without dates, the customer is told,
                                            ' and the payment is refunded. The reply distinguishes
                                            ' a completed refund, a failed refund and no refund
                                            ' answer at all.
                                            If Not SignatureLog.GenerateSignature(lOrder) Then
                                                lOrder.SetOrderType(OrderType.None)
                                                lOrder.InvoiceDate = Nothing
                                                lOrder.DueDate = Nothing
                                                Try
                                                    lOrder.Save()
                                                    mRelayService.Send(0, "Could not sign the order", e.Packet.Id)
                                                Catch ex As Exception
                                                    mRelayService.Send(0, $"Could not reverse order from cash to parked after signature failed. Inform the staff ({ex.Message})", e.Packet.Id)
                                                End Try
                                                lVipps.StartRefund(lPayment.TransactionId)
                                                lResetEvent.WaitOne(600000)
                                                If lPayment IsNot Nothing Then
                                                    If lPayment.Result = MobilePayment.PaymentResult.Ok Then
                                                        mRelayService.Send(0, "Could not sign the order. The payment is refunded.", e.Packet.Id)
                                                    Else
                                                        mRelayService.Send(0, $"Could not sign the order and could not refund the payment. Contact the staff ({lPayment.Message})", e.Packet.Id)
                                                    End If
                                                Else
                                                    mRelayService.Send(0, "Could not sign the order and could not refund the payment. Contact the staff.", e.Packet.Id)
                                                End If
                                                Exit Sub

                                            End If
                                            Dim lPrint As New PrintCashOrder
                                            lPrint.Order = lOrder
                                            Try
                                                ' The receipt is printed on the shared cash printer
                                                ' unless SharedDoNotPrintReceipt says otherwise.
                                                ' Print errors are discarded, so a paid and signed
                                                ' order still gets the empty code 37 success reply.
                                                lPrint.Print(Setup.SharedCashPrinter, SetupPrinting.SharedDoNotPrintReceipt)
                                            Catch ex As Exception

                                            End Try
                                            mRelayService.Send(37, String.Empty, e.Packet.Id)
                                        Catch ex As Exception
                                            ' Any exception while turning the order into a signed
                                            ' cash order ends here: the payment is refunded and
                                            ' the caller is told whether the refund was confirmed.
                                            lVipps.StartRefund(lPayment.TransactionId)
                                            lResetEvent.WaitOne(600000)
                                            If lPayment IsNot Nothing AndAlso lPayment.Result = MobilePayment.PaymentResult.Ok Then
                                                mRelayService.Send(0, $"Could not save order. The payment is refunded ({ex.Message})", e.Packet.Id)
                                            Else
                                                mRelayService.Send(0, $"Could not save order and could not refund the payment. Contact the staff ({ex.Message} )", e.Packet.Id)
                                            End If
                                            Exit Sub
                                        End Try
                                    Else
                                        mRelayService.Send(0, "Betaling avbrutt", e.Packet.Id)
                                        Exit Sub
                                    End If
                                Else
                                    mRelayService.Send(0, "Kunne ikke starte mobilbetaling", e.Packet.Id)
                                    Exit Sub
                                End If
                            End If

                        Else
                            mRelayService.Send(0, "You must specify order number", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Button maps for the waiter app as JSON. Maps are read first and keyed by ID,
                ' then each button is attached to its map. Buttons whose map ID is null or unknown
                ' are skipped. Nulls are omitted from the JSON, so a map without buttons has no
                ' MapButtons field.
                Case 42
                    Try
                        Dim lButtonMaps As New Dictionary(Of Integer, WaiterApp.Models.ButtonMap)
                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            Using lComm As New SqlCommand("Select ButtonMapID, isnull(Text, '* mangler navn *') from ButtonMaps", lConn)
                                lConn.Open()
                                Using lReader As SqlDataReader = lComm.ExecuteReader
                                    Do While lReader.Read
                                        Dim lButtonMap As New WaiterApp.Models.ButtonMap
                                        lButtonMap.Id = lReader.GetInt32(0)
                                        lButtonMap.Name = lReader.GetString(1)
                                        lButtonMaps.Add(lButtonMap.Id, lButtonMap)
                                    Loop
                                End Using
                            End Using
                        End Using

                        ' The button query runs only when at least one map exists, since buttons
                        ' could not be attached otherwise.
                        If lButtonMaps.Count > 0 Then
                            Using lConn As New SqlConnection(Database.CurrentDatabase)
                                Using lComm As New SqlCommand("Select MapButtonID, ButtonMapID, isnull(Text, '* mangler navn *'), isnull(Value, '') from MapButtons", lConn)
                                    lConn.Open()
                                    Using lReader As SqlDataReader = lComm.ExecuteReader
                                        Do While lReader.Read
                                            If Not lReader.IsDBNull(1) Then
                                                Dim lButtonMap As WaiterApp.Models.ButtonMap
                                                If lButtonMaps.TryGetValue(lReader.GetInt32(1), lButtonMap) Then
                                                    If lButtonMap.MapButtons Is Nothing Then
                                                        lButtonMap.MapButtons = New List(Of WaiterApp.Models.MapButton)
                                                    End If
                                                    Dim lMapbutton As New WaiterApp.Models.MapButton
                                                    lMapbutton.Id = lReader.GetInt32(0)
                                                    lMapbutton.Name = lReader.GetString(2)
                                                    lMapbutton.Value = lReader.GetString(3)
                                                    lButtonMap.MapButtons.Add(lMapbutton)
                                                End If
                                            End If
                                        Loop
                                    End Using
                                End Using
                            End Using
                        End If
                        mRelayService.Send(42, Newtonsoft.Json.JsonConvert.SerializeObject(lButtonMaps.Values, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Favourite articles as JSON. A Cry payload of at least four bytes filters by
                ' employee ID; anything else builds the list through the SmartList Boolean
                ' constructor with True instead of an employee filter.
                Case 43 'Send favourite articles
                    Try
                        Dim lFavouriteArticles As SmartList(Of FavouriteArticle)
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lFavouriteArticles = New SmartList(Of FavouriteArticle)("EmployeeID=" & BitConverter.ToInt32(e.Packet.Data, 0))
                        Else
                            lFavouriteArticles = New SmartList(Of FavouriteArticle)(True)
                        End If
                        Dim lFavouriteArticleList As New List(Of WaiterApp.Models.FavouriteArticle)
                        For Each lFavouriteArticle In lFavouriteArticles
                            lFavouriteArticleList.Add(New WaiterApp.Models.FavouriteArticle With {
                                    .Id = lFavouriteArticle.ID,
                                    .EmployeeId = lFavouriteArticle.Employee.ID,
                                    .ArticleId = lFavouriteArticle.Article.ID
                                })
                        Next
                        mRelayService.Send(43, Newtonsoft.Json.JsonConvert.SerializeObject(lFavouriteArticleList, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Adds a favourite from JSON with employee and article IDs. An existing pair is
                ' left alone, so repeating the request stores nothing new. The empty code 44 reply
                ' is the same either way.
                Case 44 'Add favouritearticle
                    Try
                        Dim lFav As WaiterApp.Models.FavouriteArticle = JsonConvert.DeserializeObject(Of WaiterApp.Models.FavouriteArticle)(Text.Encoding.UTF8.GetString(e.Packet.Data))
                        Dim lFavouriteArticel As New FavouriteArticle
                        If lFavouriteArticel.Fetch($"EmployeeID={lFav.EmployeeId} and ArticleId={lFav.ArticleId}") = False Then
                            lFavouriteArticel.Employee.ID = lFav.EmployeeId
                            lFavouriteArticel.Article.ID = lFav.ArticleId
                            lFavouriteArticel.AcceptChanges()
                        End If
                        mRelayService.Send(44, String.Empty, e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Removes a favourite by employee and article ID. A missing pair still gets the
                ' empty success reply, so the request can be repeated without error.
                Case 45 'Remove favouritearticle
                    Try
                        Dim lFav As WaiterApp.Models.FavouriteArticle = JsonConvert.DeserializeObject(Of WaiterApp.Models.FavouriteArticle)(Text.Encoding.UTF8.GetString(e.Packet.Data))
                        Dim lFavouriteArticel As New FavouriteArticle
                        If lFavouriteArticel.Fetch($"EmployeeID={lFav.EmployeeId} and ArticleId={lFav.ArticleId}") Then
                            lFavouriteArticel.DeleteFromDb()
                        End If
                        mRelayService.Send(45, String.Empty, e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Builds the complete basic data set for the waiter app: machine groups in use,
                ' employees with password hashes and rights, article groups with alternatives,
                ' order line rules, articles with prices, sizes, colours, barcodes and
                ' alternatives, favourite menus, and a best-sellers menu. Both command numbers
                ' reply under code 47 with JSON that omits nulls, so empty collections are left as
                ' Nothing instead of empty lists.
                Case 47, 60
                    Try
                        Dim lBasicData As New WaiterApp.Models.BasicData

                        Dim lMachineGroups As New Dictionary(Of Integer, MachineGroup)
                        ' Machine groups are collected through the SelviFen groups filtered on
                        ' MachineType below 5, deduplicated by machine group ID, because several
                        ' groups can share one machine group.
                        For Each lDtg In New SmartList(Of SelviFenGroup)("MachineType<5")
                            If Not lMachineGroups.ContainsKey(lDtg.MachineGroup.ID) Then
                                lMachineGroups.Add(lDtg.MachineGroup.ID, lDtg.MachineGroup)
                            End If
                        Next
                        For Each lMachineGroup In lMachineGroups.Values
                            ' Machine groups with the same ALTALIOMobileGroup below 99 are merged
                            ' into one entry with their names joined by "/". Example: "Bar" and
                            ' "Kitchen" both in mobile group 2 give "Bar/Kitchen".
                            If lMachineGroup.ALTALIOMobileGroup < 99 Then
                                If lBasicData.MachineGroupsInUse.ContainsKey(lMachineGroup.ALTALIOMobileGroup) Then
                                    If String.IsNullOrWhiteSpace(lBasicData.MachineGroupsInUse(lMachineGroup.ALTALIOMobileGroup)) Then
                                        lBasicData.MachineGroupsInUse(lMachineGroup.ALTALIOMobileGroup) = lMachineGroup.Name
                                    Else
                                        lBasicData.MachineGroupsInUse(lMachineGroup.ALTALIOMobileGroup) &= "/" & lMachineGroup.Name
                                    End If
                                Else
                                    lBasicData.MachineGroupsInUse.Add(lMachineGroup.ALTALIOMobileGroup, lMachineGroup.Name)
                                End If
                            End If
                        Next

                        Dim lSetup As New Setup
                        lBasicData.TakeAwaySupported = lSetup.ShowReducedVatButton

                        lBasicData.Employees = New List(Of WaiterApp.Models.Employee)
                        ' Each employee's password is sent only as the base64 of its SHA-256 hash
                        ' over the UTF-8 bytes. A client can compare against it only by hashing a
                        ' password the same way.
                        Using lSha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create
                            For Each lEmployee In New SmartList(Of Employee)("EmploymentStatus is null or EmploymentStatus=0")
                                lBasicData.Employees.Add(New WaiterApp.Models.Employee With {
                                                     .Id = lEmployee.ID,
                                                     .Name = lEmployee.Name,
                                                     .PasswordHash = Convert.ToBase64String(lSha.ComputeHash(Text.Encoding.UTF8.GetBytes(lEmployee.Password))),
                                                     .Active = lEmployee.Active,
                                                     .Rights = New WaiterApp.Models.EmployeeRights With {
                                                                .CanChangeDiscount = lEmployee.CanChangeDiscount,
                                                                .CanChangePrice = lEmployee.CanChangePrice,
                                                                .DenyDelete = lEmployee.DenyDelete,
                                                                .DenyOpen = lEmployee.DenyOpen,
                                                                .DenyReturn = lEmployee.DenyReturn
                                                                }
                                                    })
                            Next
                        End Using

                        Dim lMainGroups As SmartList(Of MainGroup) = New SmartList(Of MainGroup)(True)
                        ' Main group names are kept by ID for naming the best-seller menu groups
                        ' later. Add throws on a duplicate ID.
                        Dim MainGroupNameCache As New Dictionary(Of Integer, String)
                        If lMainGroups.Count > 0 Then
                            lBasicData.ArticleGroup1s = New List(Of WaiterApp.Models.ArticleGroup1)
                            For Each lMainGroup In lMainGroups
                                MainGroupNameCache.Add(lMainGroup.ID, lMainGroup.Name)
                                Dim larticleGroup1 As New WaiterApp.Models.ArticleGroup1 With {
                                    .Id = lMainGroup.ID,
                                    .Name = lMainGroup.Name
                                }
                                If lMainGroup.Alternatives.Count > 0 Then
                                    larticleGroup1.Alternatives = New List(Of WaiterApp.Models.Alternative)
                                    For Each lAlternative In lMainGroup.Alternatives
                                        ' PrependId puts a prefix type in front of the ID, so
                                        ' group alternatives and article alternatives with the
                                        ' same database ID stay distinct. The order command
                                        ' decodes them again with GetPrependedValueAndId.
                                        larticleGroup1.Alternatives.Add(New WaiterApp.Models.Alternative With {
                                            .Id = PELLANOR.Tools.PrependId(PrefixType.ArticleGroupAlternative, lAlternative.ID),
                                            .Name = lAlternative.Alternative,
                                            .PriceAdjustment = lAlternative.PriceChange
                                        })
                                    Next
                                End If
                                lBasicData.ArticleGroup1s.Add(larticleGroup1)
                            Next
                        End If

                        Dim lArticleGroup2s As SmartList(Of ArticleGroup2) = New SmartList(Of ArticleGroup2)(True)
                        If lArticleGroup2s.Count > 0 Then
                            lBasicData.ArticleGroup2s = New List(Of WaiterApp.Models.ArticleGroup2)
                            For Each lArticleGroup2 In lArticleGroup2s
                                lBasicData.ArticleGroup2s.Add(New WaiterApp.Models.ArticleGroup2 With {
                                    .Id = lArticleGroup2.ID,
                                    .Name = lArticleGroup2.Name
                                })
                            Next
                        End If

                        Dim lArticleGroup3s As SmartList(Of ArticleGroup3) = New SmartList(Of ArticleGroup3)(True)
                        If lArticleGroup3s.Count > 0 Then
                            lBasicData.ArticleGroup3s = New List(Of WaiterApp.Models.ArticleGroup3)
                            For Each lArticleGroup3 In lArticleGroup3s
                                lBasicData.ArticleGroup3s.Add(New WaiterApp.Models.ArticleGroup3 With {
                                    .Id = lArticleGroup3.ID,
                                    .Name = lArticleGroup3.Name
                                })
                            Next
                        End If

                        Dim lOrderLineRules As SmartList(Of OrderLineRule) = New SmartList(Of OrderLineRule)(True)
                        If lOrderLineRules.Count > 0 Then
                            lBasicData.OrderLineRules = New List(Of WaiterApp.Models.OrderLineRule)
                            For Each lOrderLineRule In lOrderLineRules
                                lBasicData.OrderLineRules.Add(New WaiterApp.Models.OrderLineRule With {
                                    .Id = lOrderLineRule.ID,
                                    .Name = lOrderLineRule.Name,
                                    .SortOrder = lOrderLineRule.SortOrder
                                })
                            Next
                        End If

                        Dim lArticles As New Dictionary(Of Integer, WaiterApp.Models.Article)
                        Dim lArticlesByArticleNo As New Dictionary(Of String, WaiterApp.Models.Article)
                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            lConn.Open()
                            ' Articles with a status below 3 or no status. The order line rule
                            ' comes from the article's second-level group through the left join.
                            ' The article number must be unique, since it is also a dictionary key
                            ' used to resolve favourites.
                            Using lComm As New SqlCommand("Select Articles.ArticleId, Articles.ArticleNo, Articles.Name, Articles.SalesPrice, Articles.AutoAlternatives, Articles.MainGroupID, Articles.ArticleGroup2ID, Articles.ArticleGroup3ID, Articles.PostingGroupId, Articles.AlternativePrice2, Articles.DoNotAskForPrice, ArticleGroup2s.OrderLineRuleId, isnull(Articles.Status,0) from Articles left join ArticleGroup2s on Articles.ArticleGroup2Id=ArticleGroup2s.ArticleGroup2Id where Articles.status<3 or Articles.status is null", lConn)
                                Using lReader As SqlDataReader = lComm.ExecuteReader
                                    If lReader.HasRows Then
                                        lBasicData.Articles = New List(Of WaiterApp.Models.Article)
                                        Try
                                            ' The posting group cache is filled once for the loop
                                            ' and cleared in Finally. An exception anywhere in the
                                            ' loop is swallowed, leaving only the articles read so
                                            ' far in the result.
                                            Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                                            Do While lReader.Read
                                                Dim lArticle As New WaiterApp.Models.Article
                                                lArticle.Id = lReader.GetInt32(0)
                                                lArticle.ArticleNo = lReader.GetString(1)
                                                lArticle.Name = lReader.GetString(2)
                                                Dim lPostingGroup As PostingGroup = Cache(Of PostingGroup).GetID(lReader.GetInt32(8))
                                                ' The VAT-inclusive sales price is rounded to two
                                                ' decimals away from zero. Example: 12.345 becomes
                                                ' 12.35.
                                                lArticle.Price = Math.Round(lPostingGroup.ToVatPrice(lReader.GetDecimal(3), True, False, VatBase.SalesAmount, 0), 2, MidpointRounding.AwayFromZero)
                                                ' An alternative VAT price exists only for posting
                                                ' groups that define alternative VAT. It is based on
                                                ' AlternativePrice2 when that is set and non-zero,
                                                ' otherwise on the normal sales price.
                                                If lPostingGroup.AlternativeVatDefined Then
                                                    If Not lReader.IsDBNull(9) AndAlso lReader.GetDecimal(9) <> 0 Then
                                                        lArticle.AlternativeVatPrice = Math.Round(lPostingGroup.ToVatPrice(lReader.GetDecimal(9), True, True, VatBase.SalesAmount, 0), 2, MidpointRounding.AwayFromZero)
                                                    Else
                                                        lArticle.AlternativeVatPrice = Math.Round(lPostingGroup.ToVatPrice(lReader.GetDecimal(3), True, True, VatBase.SalesAmount, 0), 2, MidpointRounding.AwayFromZero)
                                                    End If
                                                End If
                                                lArticle.AutoShowAlternatives = lReader.GetBoolean(4)
                                                If Not lReader.IsDBNull(5) Then
                                                    lArticle.ArticleGroup1Id = lReader.GetInt32(5)
                                                End If
                                                If Not lReader.IsDBNull(6) Then
                                                    lArticle.ArticleGroup2Id = lReader.GetInt32(6)
                                                End If
                                                If Not lReader.IsDBNull(7) Then
                                                    lArticle.ArticleGroup3Id = lReader.GetInt32(7)
                                                End If
                                                lArticle.DoNotAskForPrice = Not lReader.IsDBNull(10) AndAlso lReader.GetBoolean(10)
                                                If Not lReader.IsDBNull(11) Then
                                                    lArticle.OrderLineRuleId = lReader.GetInt32(11)
                                                End If
                                                lArticle.Status = lReader.GetInt32(12)
                                                lArticles.Add(lArticle.Id, lArticle)
                                                lArticlesByArticleNo.Add(lArticle.ArticleNo, lArticle)
                                                lBasicData.Articles.Add(lArticle)
                                            Loop
                                        Catch ex As Exception

                                        Finally
                                            Cache(Of PostingGroup).ClearCache()
                                        End Try
                                    End If
                                End Using

                                ' The same command object is reused with new SQL, and each reader
                                ' is closed by its Using before the next command runs. Size and
                                ' colour rows are read only for active articles that use sizes and
                                ' colours.
                                lComm.CommandText = "select SizeColorId, Sizes.Name, Colors.Name, SizeColors.ArticleID from SizeColors inner join Articles on SizeColors.ArticleID=Articles.ArticleID and Articles.UseSizeColor=1 and (Articles.Status=0 or Articles.Status is null) left join Sizes on SizeColors.SizeId=Sizes.SizeId left join Colors on SizeColors.ColorId=Colors.ColorId"

                                Using lReader As SqlDataReader = lComm.ExecuteReader
                                    Do While lReader.Read
                                        Dim lArticle As WaiterApp.Models.Article
                                        If lArticles.TryGetValue(lReader.GetInt32(3), lArticle) Then
                                            Dim lSizeColor As New WaiterApp.Models.SizeColor
                                            lSizeColor.Id = lReader.GetInt32(0)
                                            ' The display name is "Colour Size" when both are
                                            ' known. Example: "Red M". Otherwise it is whichever
                                            ' of the two is not null.
                                            If lReader.IsDBNull(1) Then
                                                lSizeColor.Name = lReader.GetString(2)
                                            ElseIf lReader.IsDBNull(2) Then
                                                lSizeColor.Name = lReader.GetString(1)
                                            Else
                                                lSizeColor.Name = String.Concat(lReader.GetString(2), " ", lReader.GetString(1))
                                            End If
                                            If lArticle.SizeColors Is Nothing Then lArticle.SizeColors = New List(Of WaiterApp.Models.SizeColor)
                                            lArticle.SizeColors.Add(lSizeColor)
                                        End If
                                    Loop
                                End Using

                                lComm.CommandText = "select ArticleId, SizeColorId, EanNo from EanNos"
                                Using lReader As SqlDataReader = lComm.ExecuteReader
                                    Do While lReader.Read
                                        If Not lReader.IsDBNull(2) Then
                                            Dim lArticle As WaiterApp.Models.Article
                                            If lArticles.TryGetValue(lReader.GetInt32(0), lArticle) Then
                                                ' A barcode without a size/colour ID, or for an
                                                ' article without size/colour rows, belongs to the
                                                ' article. Otherwise it is attached to the matching
                                                ' size/colour, and a barcode whose size/colour is
                                                ' not among the article's rows is dropped.
                                                If lReader.IsDBNull(1) OrElse lArticle.SizeColors Is Nothing Then
                                                    If lArticle.Barcodes Is Nothing Then lArticle.Barcodes = New List(Of WaiterApp.Models.Barcode)
                                                    lArticle.Barcodes.Add(New WaiterApp.Models.Barcode With {.Code = lReader.GetString(2)})
                                                Else
                                                    For Each lSizeColor In lArticle.SizeColors
                                                        If lSizeColor.Id = lReader.GetInt32(1) Then
                                                            If lSizeColor.Barcodes Is Nothing Then lSizeColor.Barcodes = New List(Of WaiterApp.Models.Barcode)
                                                            lSizeColor.Barcodes.Add(New WaiterApp.Models.Barcode With {.Code = lReader.GetString(2)})
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Loop
                                End Using

                                lComm.CommandText = "Select ArticleAlternativeID, Alternative, PriceChange, ArticleID from ArticleAlternatives"
                                Using lReader As SqlDataReader = lComm.ExecuteReader
                                    Do While lReader.Read
                                        Dim lArticle As WaiterApp.Models.Article
                                        If lArticles.TryGetValue(lReader.GetInt32(3), lArticle) Then
                                            If lArticle.Alternatives Is Nothing Then lArticle.Alternatives = New List(Of WaiterApp.Models.Alternative)
                                            lArticle.Alternatives.Add(New WaiterApp.Models.Alternative With {
                                                .Id = PELLANOR.Tools.PrependId(PrefixType.ArticleAlternative, lReader.GetInt32(0)),
                                                .Name = lReader.GetString(1),
                                                .PriceAdjustment = lReader.GetDecimal(2)
                                             })
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using

                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            ' Favourite pages for GroupID 21 are used when any exist; otherwise
                            ' those with GroupID 0 or null. Rows with Position 0 name their page.
                            ' Other rows are article buttons whose Command column holds an article
                            ' number. Size is width times height with nulls counting as 1, and
                            ' colour defaults to -1.
                            Using lComm As New SqlCommand("if exists (select * from Favourites where GroupID=21 and page>0) Select Page, Line, Position, Command, Text, isnull(color, -1), isnull(width, 1) * isnull(height, 1), 21 from Favourites where GroupID=21 and page>0 order by page, line, position else Select Page, Line, Position, Command, Text, isnull(color, -1), isnull(width, 1) * isnull(height, 1), 0 from Favourites where (GroupID=0 or GroupID is null) and page>0 order by page, line, position", lConn)
                                lConn.Open()
                                Dim lFavouriteGroups As New Dictionary(Of Integer, WaiterApp.Models.MenuGroup)
                                Using lReader As SqlDataReader = lComm.ExecuteReader()
                                    Do While lReader.Read
                                        Dim lGroup As WaiterApp.Models.MenuGroup
                                        If Not lFavouriteGroups.TryGetValue(lReader.GetInt32(0), lGroup) Then
                                            lGroup = New WaiterApp.Models.MenuGroup With {
                                            .Id = lReader.GetInt32(0),
                                            .SortOrder = lReader.GetInt32(0)
                                          }
                                            lFavouriteGroups.Add(lGroup.Id, lGroup)
                                        End If
                                        If lReader.GetInt32(2) = 0 Then
                                            lGroup.Name = lReader.GetString(4)
                                        Else
                                            Dim lArticle As WaiterApp.Models.Article
                                            If lArticlesByArticleNo.TryGetValue(lReader.GetString(3), lArticle) Then
                                                If lGroup.Articles Is Nothing Then lGroup.Articles = New List(Of WaiterApp.Models.MenuGroupArticle)
                                                lGroup.Articles.Add(New WaiterApp.Models.MenuGroupArticle With {
                                                .Id = lArticle.Id,
                                                .Color = lReader.GetInt32(5),
                                                .Size = lReader.GetInt32(6),
                                                .SortOrder = lReader.GetInt32(1) * 10 + lReader.GetInt32(2)
                                              })
                                            End If
                                        End If
                                    Loop
                                End Using
                                If lFavouriteGroups.Count > 0 Then
                                    ' Pages that ended up without articles are removed, which
                                    ' needs a copy of the keys because the dictionary changes
                                    ' during the loop. Unnamed pages become "Favoritter" plus the
                                    ' page number.
                                    For Each lGroupId In lFavouriteGroups.Keys.ToArray
                                        If lFavouriteGroups(lGroupId).Articles Is Nothing Then
                                            lFavouriteGroups.Remove(lGroupId)
                                        End If
                                    Next
                                    For Each lGroup In lFavouriteGroups
                                        If String.IsNullOrWhiteSpace(lGroup.Value.Name) Then
                                            lGroup.Value.Name = "Favoritter " & lGroup.Value.Id
                                        End If
                                    Next
                                    lBasicData.MenuGroups = New List(Of WaiterApp.Models.MenuGroup)(lFavouriteGroups.Values)
                                End If
                            End Using
                        End Using

                        Using lConn As New SqlConnection(Database.CurrentDatabase)
                            ' All favourite pages of every group, keyed first by GroupID (null as
                            ' 0) and then by page, to build one menu per group.
                            Using lComm As New SqlCommand("Select Page, Line, Position, Command, Text, isnull(color, -1), isnull(width, 1) * isnull(height, 1), isnull(GroupID,0) from Favourites where page>0 order by isnull(GroupID,0), page, line, position", lConn)
                                lConn.Open()
                                Dim lGroups As New Dictionary(Of Integer, Dictionary(Of Integer, WaiterApp.Models.MenuGroup))
                                Using lReader As SqlDataReader = lComm.ExecuteReader()
                                    Do While lReader.Read
                                        Dim lmg As Dictionary(Of Integer, WaiterApp.Models.MenuGroup)
                                        If Not lGroups.TryGetValue(lReader.GetInt32(7), lmg) Then
                                            lmg = New Dictionary(Of Integer, WaiterApp.Models.MenuGroup)
                                            lGroups.Add(lReader.GetInt32(7), lmg)
                                        End If
                                        Dim lGroup As WaiterApp.Models.MenuGroup
                                        If Not lmg.TryGetValue(lReader.GetInt32(0), lGroup) Then
                                            lGroup = New WaiterApp.Models.MenuGroup With {
                                            .Id = lReader.GetInt32(0),
                                            .SortOrder = lReader.GetInt32(0)
                                          }
                                            lmg.Add(lGroup.Id, lGroup)
                                        End If
                                        If lReader.GetInt32(2) = 0 Then
                                            lGroup.Name = lReader.GetString(4)
                                        Else
                                            Dim lArticle As WaiterApp.Models.Article
                                            If lArticlesByArticleNo.TryGetValue(lReader.GetString(3), lArticle) Then
                                                If lGroup.Articles Is Nothing Then lGroup.Articles = New List(Of WaiterApp.Models.MenuGroupArticle)
                                                lGroup.Articles.Add(New WaiterApp.Models.MenuGroupArticle With {
                                                .Id = lArticle.Id,
                                                .Color = lReader.GetInt32(5),
                                                .Size = lReader.GetInt32(6),
                                                .SortOrder = lReader.GetInt32(1) * 10 + lReader.GetInt32(2)
                                              })
                                            End If
                                        End If
                                    Loop
                                End Using
                                ' The 100 articles sold most by count over the last 28 days, with
                                ' later sales breaking ties. They form menu 999, grouped by main
                                ' group and ordered by rank. Articles not in the article
                                ' dictionary, for example inactive ones, are skipped without using
                                ' up a rank.
                                lComm.CommandText = "select top 100 articleid from orderlines where (linetype=0 or linetype=3) and OrderLineDate>dateadd(day, -28, getdate()) group by articleid order by sum(orderlines.count) desc, max(orderlines.orderlinedate) desc"
                                Using lReader As SqlDataReader = lComm.ExecuteReader
                                    If lReader.HasRows Then
                                        Dim lGroup As New Dictionary(Of Integer, WaiterApp.Models.MenuGroup)
                                        lGroups.Add(999, lGroup)
                                        Dim lLineNo As Integer = 1
                                        Do While lReader.Read
                                            Dim lArticle As WaiterApp.Models.Article
                                            If lArticles.TryGetValue(lReader.GetInt32(0), lArticle) Then
                                                Dim lMainGroup As WaiterApp.Models.MenuGroup
                                                ' Articles without a main group use key 0 and the
                                                ' name "* Uten gruppe *".
                                                If Not lGroup.TryGetValue(lArticle.ArticleGroup1Id.GetValueOrDefault, lMainGroup) Then
                                                    lMainGroup = New WaiterApp.Models.MenuGroup With {
                                                        .Id = lArticle.ArticleGroup1Id.GetValueOrDefault,
                                                        .SortOrder = lArticle.ArticleGroup1Id.GetValueOrDefault
                                                    }
                                                    lGroup.Add(lMainGroup.Id, lMainGroup)
                                                    Dim lName As String
                                                    If MainGroupNameCache.TryGetValue(lArticle.ArticleGroup1Id.GetValueOrDefault, lName) Then
                                                        lMainGroup.Name = lName
                                                    Else
                                                        lMainGroup.Name = "* Uten gruppe *"
                                                    End If
                                                End If
                                                If lMainGroup.Articles Is Nothing Then
                                                    lMainGroup.Articles = New List(Of WaiterApp.Models.MenuGroupArticle)
                                                End If
                                                lMainGroup.Articles.Add(New WaiterApp.Models.MenuGroupArticle With {
                                                        .Id = lArticle.Id,
                                                        .Color = 0,
                                                        .Size = 1,
                                                        .SortOrder = lLineNo
                                                    })
                                                lLineNo += 1
                                            End If
                                        Loop
                                    End If
                                End Using

                                If lGroups.Count > 0 Then
                                    lBasicData.Menus = New List(Of WaiterApp.Models.Menu)
                                    For Each lMenu In lGroups
                                        Dim lApiMenu As New WaiterApp.Models.Menu With {
                                        .Id = lMenu.Key,
                                        .SortOrder = lMenu.Key
                                        }
                                        ' Menus 0, 21 and 999 get fixed names; any other group is
                                        ' named "Gruppe" plus its number. Menu groups without
                                        ' articles are removed, and a menu left with no groups is
                                        ' not added.
                                        If lApiMenu.Id = 0 Then
                                            lApiMenu.Name = "Standard"
                                        ElseIf lApiMenu.Id = 21 Then
                                            lApiMenu.Name = "ServitørApp"
                                        ElseIf lApiMenu.Id = 999 Then
                                            lApiMenu.Name = "100 mest solgte varer"
                                        Else
                                            lApiMenu.Name = "Gruppe " & lApiMenu.Id
                                        End If
                                        For Each lGroupId In lMenu.Value.Keys.ToArray
                                            If lMenu.Value(lGroupId).Articles Is Nothing Then
                                                lMenu.Value.Remove(lGroupId)
                                            End If
                                        Next
                                        For Each lGroup In lMenu.Value
                                            If String.IsNullOrWhiteSpace(lGroup.Value.Name) Then
                                                lGroup.Value.Name = "Favoritter " & lGroup.Value.Id
                                            End If
                                        Next
                                        If lMenu.Value.Count > 0 Then
                                            lApiMenu.MenuGroups = New List(Of WaiterApp.Models.MenuGroup)(lMenu.Value.Values)
                                            lBasicData.Menus.Add(lApiMenu)
                                        End If
                                    Next
                                End If
                            End Using
                        End Using

                        mRelayService.Send(47, Newtonsoft.Json.JsonConvert.SerializeObject(lBasicData, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}), e.Packet.Id)
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try

                ' Looks up orders for the waiter app. An optional JSON filter gives order ID,
                ' order type and reference; order type defaults to 0 when missing. The result is a
                ' JSON list of orders under code 48 for both command numbers.
                Case 48, 61
                    Try
                        Dim lOrders As New List(Of WaiterApp.Models.Order)
                        Dim lConstraints As New List(Of String)
                        If e.Packet.Data.Length > 0 Then
                            Dim lFilter As WaiterApp.Models.Order = JsonConvert.DeserializeObject(Of WaiterApp.Models.Order)(Text.Encoding.UTF8.GetString(e.Packet.Data))
                            If lFilter.Id.HasValue AndAlso lFilter.Id > 0 Then
                                lConstraints.Add($"OrderId={lFilter.Id}")
                            End If
                            If lFilter.OrderType.HasValue Then
                                lConstraints.Add($"OrderType={lFilter.OrderType}")
                            Else
                                lConstraints.Add("OrderType=0")
                            End If
                            If Not String.IsNullOrWhiteSpace(lFilter.Reference) Then
                                ' The reference matches exactly or by its leading digits. Example:
                                ' stored "12B" has its first non-digit at position 3, and
                                ' substring(reference, 0, 3) yields "12", so filter "12" finds it.
                                ' An all-digit reference makes patindex 0, nullif turns that into
                                ' null, and isnull falls back to the whole reference. Quotes are
                                ' doubled before the text is embedded.
                                lConstraints.Add($"(Reference='{lFilter.Reference.Replace("'", "''")}' or isnull(substring(reference, 0, nullif(patindex('%[^0-9]%', reference),0)),reference)='{lFilter.Reference.Replace("'", "''")}')")
                            End If

                        Else
                            lConstraints.Add("OrderType=0")
                        End If

                        Dim lOrderList As New SmartList(Of Order)(String.Join(" and ", lConstraints))
                        If lOrderList.Count > 0 Then
                            For Each lOrder In lOrderList
                                lOrders.Add(WaiterApp.Models.Order.MakeOrder(lOrder))
                            Next
                        End If

                        mRelayService.Send(48, Newtonsoft.Json.JsonConvert.SerializeObject(lOrders), e.Packet.Id)

                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Creates or updates an order from the waiter app. The JSON gives new and changed
                ' lines, alternatives, optional payments and a Simulation flag. The steps run in
                ' order: validate, load or start the order, merge lines and split off lines from
                ' other orders, rebuild alternatives and prices, apply payments, then simulate or
                ' save, sign, print and record external references. Replies under code 49 are a
                ' JSON tuple of collected messages and the resulting order.
                Case 49, 62
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Mottar ordre fra Servitør app...")
                        Dim lOrderObj As WaiterApp.Models.Order = JsonConvert.DeserializeObject(Of WaiterApp.Models.Order)(Text.Encoding.UTF8.GetString(e.Packet.Data))

                        If lOrderObj Is Nothing Then
                            mRelayService.Send(0, "Ugyldig data mottatt", e.Packet.Id)
                            Exit Sub
                        End If

                        If Not lOrderObj.EmployeeId.HasValue OrElse lOrderObj.EmployeeId.Value = 0 Then
                            mRelayService.Send(0, "Ordren mangler ansattId", e.Packet.Id)
                            Exit Sub
                        End If
                        If lOrderObj.OrderLines IsNot Nothing Then
                            For Each lOrderLineObj In lOrderObj.OrderLines
                                ' Lines with an ID refer to existing lines and skip these checks.
                                ' Only new lines need an article ID and a non-zero count.
                                If lOrderLineObj.Id.HasValue AndAlso lOrderLineObj.Id <> 0 Then Continue For
                                If lOrderLineObj.ArticleId = 0 Then
                                    mRelayService.Send(0, $"Ny ordrelinje {lOrderObj.OrderLines.IndexOf(lOrderLineObj) + 1} mangler vareId", e.Packet.Id)
                                    Exit Sub
                                End If
                                If lOrderLineObj.Count = 0 Then
                                    mRelayService.Send(0, $"Ny ordrelinje {lOrderObj.OrderLines.IndexOf(lOrderLineObj) + 1} mangler antall", e.Packet.Id)
                                    Exit Sub
                                End If
                            Next
                        End If

                        Dim lOrder As New Order
                        If lOrderObj.Id.HasValue AndAlso lOrderObj.Id > 0 Then
                            ' Assigning ID loads the order; the check relies on ID being 0
                            ' afterwards when no such order exists.
                            lOrder.ID = lOrderObj.Id.Value
                            If lOrder.ID = 0 Then
                                mRelayService.Send(0, $"Fant ikke ordre {lOrderObj.Id}", e.Packet.Id)
                                Exit Sub
                            End If
                            If lOrder.OrderType = OrderType.Cash Then
                                mRelayService.Send(0, "Kan ikke endre på en oppgjort kontantordre", e.Packet.Id)
                                Exit Sub
                            End If
                            If lOrder.OrderType = OrderType.Credit AndAlso lOrder.InvoiceNo > 0 Then
                                mRelayService.Send(0, "Kan ikke endre på en fakturert ordre", e.Packet.Id)
                                Exit Sub
                            End If
                            'Dette burde være overflødig, men betyr ikke at det ikke kan være nyttig:
                            If Convert.ToBase64String(lOrder.GetRowVersion) <> lOrderObj.RowVersion Then
                                If lOrderObj.Reference IsNot Nothing AndAlso lOrderObj.Reference <> lOrder.Reference Then
                                    mRelayService.Send(0, "Noen har endret ordren mens du jobbet med den", e.Packet.Id)
                                    Exit Sub
                                End If
                                If lOrderObj.Info IsNot Nothing AndAlso lOrderObj.Info <> lOrder.Info Then
                                    mRelayService.Send(0, "Noen har endret ordren mens du jobbet med den", e.Packet.Id)
                                    Exit Sub
                                End If
                                If lOrderObj.EmployeeId.HasValue AndAlso lOrderObj.EmployeeId <> lOrder.Employee.ID Then
                                    mRelayService.Send(0, "Noen har endret ordren mens du jobbet med den", e.Packet.Id)
                                    Exit Sub
                                End If
                            End If
                        ElseIf lOrderObj.OrderLines Is Nothing OrElse lOrderObj.OrderLines.Count = 0 Then
                            mRelayService.Send(0, "Ordren mangler ordrelinjer", e.Packet.Id)
                            Exit Sub
                        End If

                        Dim lExternalRef As String = Nothing
                        Dim lExternalOrderLineRefs As New Dictionary(Of OrderLine, String)

                        Dim lSetup As New Setup

                        Dim CollapseOrders As Boolean = False
                        ' For a new order with reference prompting on, Fetch loads an existing
                        ' parked order with the same reference into lOrder. The new lines are then
                        ' merged into it, and the new-order setup below is skipped because
                        ' lOrder.ID is no longer 0.
                        If lOrder.ID = 0 AndAlso lSetup.AskReference AndAlso lOrder.Fetch($"Ordertype=0 and CustomerId={lOrder.Customer.ID} and reference='{lOrderObj.Reference.Replace("'", "''")}'") Then
                            CollapseOrders = True
                        End If

                        lOrder.SetUseGrossPrice(True)

                        ' New orders get the cash customer, the sending employee and a department
                        ' taken from the customer, the employee or setup, in that order of
                        ' preference. The employee's SelviFen group is found through the machine
                        ' ID or created as an employee group.
                        If lOrder.ID = 0 Then
                            lExternalRef = lOrderObj.ExternalRef
                            lOrder.Customer.CustomerNo = lSetup.CashCustomer
                            lOrder.Employee.ID = lOrderObj.EmployeeId.Value
                            If lOrder.Customer.Department.ID > 0 Then
                                lOrder.Department.ID = lOrder.Customer.Department.ID
                            ElseIf lOrder.Employee.Department.ID > 0 Then
                                lOrder.Department.ID = lOrder.Employee.Department.ID
                            ElseIf lSetup.Department.ID > 0 Then
                                lOrder.Department.ID = lSetup.Department.ID
                            End If

                            lOrder.SelviFenGroup.SetMachineId(lOrder.Employee.ID)
                            If lOrder.SelviFenGroup.ID = 0 Then
                                lOrder.SelviFenGroup.Name = lOrder.Employee.Name
                                lOrder.SelviFenGroup.Change = 0
                                lOrder.SelviFenGroup.CashBalance = 0
                                lOrder.SelviFenGroup.SetMachineType(MachineType.Employee)
                                Try
                                    lOrder.SelviFenGroup.AcceptChanges()
                                Catch ex As Exception
                                    mRelayService.Send(0, $"Klarte ikke opprette dagsoppgjørsgruppe for {lOrder.Employee.Name}: {ex.Message}", e.Packet.Id)
                                    Exit Sub
                                End Try
                            End If
                        End If
                        If lOrderObj.Reference IsNot Nothing Then lOrder.Reference = lOrderObj.Reference
                        If lOrderObj.Info IsNot Nothing Then lOrder.Info = lOrderObj.Info
                        If lOrderObj.AlternativeTax IsNot Nothing Then lOrder.AlternativeTax = lOrderObj.AlternativeTax

                        Dim lPrintMessages As New List(Of String)

                        ' With payments, the group must belong to the paying employee and be in
                        ' use. A group that is not in use can be reopened only with a cash balance
                        ' of 0; otherwise the employee must confirm the balance first. When
                        ' Payments is Nothing the null-conditional gives Nothing, which If treats
                        ' as False.
                        If lOrderObj.Payments?.Count > 0 Then
                            If lOrder.SelviFenGroup.MachineId <> lOrderObj.EmployeeId Then
                                lOrder.SelviFenGroup.SetMachineId(lOrderObj.EmployeeId)
                            End If
                            If lOrder.SelviFenGroup.Status <> SelviFenGroupStatus.InUse Then
                                If lOrder.SelviFenGroup.CashBalance = 0 Then
                                    lOrder.SelviFenGroup.SetStatus(SelviFenGroupStatus.InUse)
                                    lOrder.SelviFenGroup.AcceptChanges()
                                Else
                                    mRelayService.Send(0, $"Ansatt {lOrder.Employee.Name} har ikke 0 som beholdning i pengebeltet og må derfor bekrefte beholdningen. Gjør dette i kassebildet i Galderel. (Ekstra funksjoner - Flere funksjoner)", e.Packet.Id)
                                    Exit Sub
                                End If
                            End If
                        End If

                        Dim lNewBackOrderLines As New List(Of OrderLine)

                        If lOrderObj.OrderLines IsNot Nothing Then
                            For Each lOrderLineObj In lOrderObj.OrderLines
                                Dim lOrderLine As OrderLine = Nothing
                                Dim lAlternatives As New List(Of WaiterApp.Models.Alternative)
                                Dim lInfoBody As New List(Of String)

                                If lOrderLineObj.Id.HasValue AndAlso lOrderLineObj.Id > 0 Then
                                    For Each lolx In lOrder.OrderLines
                                        If lolx.ID = lOrderLineObj.Id Then
                                            lOrderLine = lolx
                                            Exit For
                                        End If
                                    Next

                                    ' A line ID not on this order is loaded from its own order and
                                    ' split. Example: that line has count 5 and the request asks
                                    ' for 2. The original keeps 3, a clone with 2 joins this
                                    ' order, and picking list count moves with it when the
                                    ' original had at least 2. Asking for 5 or more moves the
                                    ' whole line. The request count is then zeroed so it is not
                                    ' added again below.
                                    If lOrderLine Is Nothing Then

                                        Dim lBackOrderLine As New OrderLine(lOrderLineObj.Id.Value)
                                        If lBackOrderLine.ID = 0 Then
                                            mRelayService.Send(0, $"Fant ikke ordrelinje med id {lOrderLineObj.Id}", e.Packet.Id)
                                            Exit Sub
                                        End If
                                        ' Split-off originals are saved after this order is
                                        ' stored, so their reduced counts are kept only when the
                                        ' order itself saved.
                                        lNewBackOrderLines.Add(lBackOrderLine)
                                        If lOrderLineObj.Count >= lBackOrderLine.Count Then
                                            lOrder.OrderLines.Add(lBackOrderLine)
                                            lBackOrderLine.SetParent(lOrder)
                                            lOrderLine = lBackOrderLine
                                            lOrderLineObj.Count = 0
                                        Else
                                            lOrderLine = lBackOrderLine.Clone()
                                            lBackOrderLine.SetCount(lBackOrderLine.Count - lOrderLineObj.Count, False)
                                            lOrderLine.SetParent(lOrder)
                                            lOrder.OrderLines.Add(lOrderLine)
                                            lOrderLine.SetCount(0, False)
                                            lOrderLine.SetCount(lOrderLineObj.Count, False)
                                            If lBackOrderLine.PickingListCount >= lOrderLine.Count Then
                                                lOrderLine.PickingListCount = lOrderLine.Count
                                                lBackOrderLine.PickingListCount -= lOrderLine.Count
                                            Else
                                                lOrderLine.PickingListCount = 0
                                            End If
                                            lOrderLineObj.Count = 0
                                        End If
                                    End If

                                    Dim ltmp As String
                                    ' The stored text of an existing line is split into lines and
                                    ' matched against the article's alternatives and then its main
                                    ' group's. Priced alternatives are written as "Name (change
                                    ' kr)". Example: "Extra cheese (15 kr)" matches an alternative
                                    ' with price change 15. Unmatched lines become free info text,
                                    ' and the blank line left by a trailing CrLf is dropped.
                                    If lSetup.AlternativesInPlInfo Then
                                        ltmp = lOrderLine.PLInfo
                                    Else
                                        ltmp = lOrderLine.Info
                                    End If
                                    If Not String.IsNullOrWhiteSpace(ltmp) Then
                                        'Find alternatives
                                        Dim ltmpAlternative() As String = Split(ltmp, vbCrLf)
                                        For i As Integer = 0 To ltmpAlternative.Length - 1
                                            Dim lAlternative As String
                                            lAlternative = ltmpAlternative(i)
                                            Dim lFound As Boolean = False
                                            For Each lAarticleAlternative In lOrderLine.Article.Alternatives
                                                If lAarticleAlternative.PriceChange <> 0 Then
                                                    If lAlternative = lAarticleAlternative.Alternative & " (" & lAarticleAlternative.PriceChange & " kr)" Then
                                                        lAlternatives.Add(New WaiterApp.Models.Alternative With {
                                                                          .Id = PELLANOR.Tools.PrependId(PrefixType.ArticleAlternative, lAarticleAlternative.ID),
                                                                          .PriceAdjustment = lAarticleAlternative.PriceChange
                                                                          })
                                                        lFound = True
                                                        Exit For
                                                    End If
                                                Else

                                                    If lAlternative = lAarticleAlternative.Alternative Then
                                                        lAlternatives.Add(New WaiterApp.Models.Alternative With {
                                                                          .Id = PELLANOR.Tools.PrependId(PrefixType.ArticleAlternative, lAarticleAlternative.ID)
                                                                          })
                                                        lFound = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            For Each lArticleGroupAlternative In lOrderLine.Article.MainGroup.Alternatives

                                                If lArticleGroupAlternative.PriceChange <> 0 Then
                                                    If lAlternative = lArticleGroupAlternative.Alternative & " (" & lArticleGroupAlternative.PriceChange & " kr)" Then
                                                        lAlternatives.Add(New WaiterApp.Models.Alternative With {
                                                                          .Id = PELLANOR.Tools.PrependId(PrefixType.ArticleGroupAlternative, lArticleGroupAlternative.ID),
                                                                          .PriceAdjustment = lArticleGroupAlternative.PriceChange
                                                                          })
                                                        lFound = True
                                                        Exit For
                                                    End If
                                                Else
                                                    If lAlternative = lArticleGroupAlternative.Alternative Then
                                                        lAlternatives.Add(New WaiterApp.Models.Alternative With {
                                                                          .Id = PELLANOR.Tools.PrependId(PrefixType.ArticleGroupAlternative, lArticleGroupAlternative.ID)
                                                                          })
                                                        lFound = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            If Not lFound Then
                                                'Not match alternative. Create it in info
                                                lInfoBody.Add(lAlternative)
                                            End If
                                        Next
                                        If lInfoBody.Count > 0 AndAlso String.IsNullOrWhiteSpace(lInfoBody(lInfoBody.Count - 1)) Then
                                            lInfoBody.RemoveAt(lInfoBody.Count - 1)
                                        End If
                                    End If
                                    ' An existing line whose row version changed is refused when
                                    ' its rule, free info or set of alternatives no longer match
                                    ' what the app saw.
                                    If lOrderLine.ID > 0 AndAlso Convert.ToBase64String(lOrderLine.GetRowVersion) <> lOrderLineObj.RowVersion Then
                                        If lOrderLineObj.OrderLineRuleId.HasValue Then

                                            If lOrderLineObj.OrderLineRuleId <> lOrderLine.OrderLineRule.ID Then
                                                mRelayService.Send(0, $"Ordrelinje {lOrderLineObj.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                                Exit Sub
                                            End If
                                        End If
                                        If lSetup.AlternativesInPlInfo Then
                                            If lOrderLineObj.Info <> lOrderLine.Info Then
                                                mRelayService.Send(0, $"Ordrelinje {lOrderLineObj.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                                Exit Sub
                                            End If
                                        ElseIf lOrderLineObj.Info <> String.Join(vbCrLf, lInfoBody) Then
                                            mRelayService.Send(0, $"Ordrelinje {lOrderLineObj.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                            Exit Sub
                                        End If
                                        If lOrderLineObj.Alternatives Is Nothing Then
                                            If lAlternatives.Count <> 0 Then
                                                mRelayService.Send(0, $"Ordrelinje {lOrderLineObj.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                                Exit Sub
                                            End If
                                        Else
                                            If lOrderLineObj.Alternatives.Count <> lAlternatives.Count Then
                                                mRelayService.Send(0, $"Ordrelinje {lOrderLineObj.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                                Exit Sub
                                            End If
                                            For Each lAlternative In lOrderLineObj.Alternatives
                                                Dim lFound As Boolean = False
                                                For Each lAl In lAlternatives
                                                    If lAlternative.Id = lAl.Id Then
                                                        lFound = True
                                                        Exit For
                                                    End If
                                                Next
                                                If Not lFound AndAlso lOrderLineObj.Alternatives.Count <> lAlternatives.Count Then
                                                    mRelayService.Send(0, $"Ordrelinje {lOrderLineObj.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                                    Exit Sub
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                                ' A new line is added through AddNew and given the article. When
                                ' SetArticle fails, the reply names the line's position in the
                                ' request, counting from 1.
                                If lOrderLine Is Nothing Then
                                    Dim lOrderLineList As PELLANOR.ALTALIO.BindingList(Of OrderLine) = lOrder.OrderLines
                                    lOrderLine = lOrderLineList.AddNew
                                    Try
                                        lOrderLine.SetArticle(lOrderLineObj.ArticleId, lOrderLineObj.SizeColorId)
                                    Catch ex As Exception
                                        mRelayService.Send(0, $"Ordrelinje {lOrderObj.OrderLines.IndexOf(lOrderLineObj) + 1} kunne ikke sette vare: {ex.Message}", e.Packet.Id)
                                        Exit Sub
                                    End Try
                                    lOrderLine.Employee.ID = lOrderObj.EmployeeId.Value
                                    lOrderLine.Count = lOrderLineObj.Count
                                    ' A sent amount is used only for zero-priced articles.
                                    If lOrderLine.Price = 0 AndAlso lOrderLineObj.Amount.HasValue Then
                                        lOrderLine.Amount = lOrderLineObj.Amount.Value
                                    End If
                                    ' The line's external reference is recorded only when
                                    ' SetArticle kept the requested article. It is stored after
                                    ' saving, once the line has an ID.
                                    If Not String.IsNullOrWhiteSpace(lOrderLineObj.ExternalRef) AndAlso lOrderLine.Article.ID = lOrderLineObj.ArticleId Then
                                        lExternalOrderLineRefs.Add(lOrderLine, lOrderLineObj.ExternalRef)
                                    End If
                                ElseIf lOrderLineObj.Count <> 0 Then
                                    ' For an existing line the sent count is a change, not a new
                                    ' total. Example: 3 plus -3 gives 0, and the line is removed
                                    ' with no further processing.
                                    lOrderLine.Count += lOrderLineObj.Count
                                    If lOrderLine.Count = 0 Then
                                        lOrder.OrderLines.Remove(lOrderLine)
                                        Continue For
                                    End If
                                End If
                                If lOrderLine.Article.ID = lOrderLineObj.ArticleId Then
                                    If lOrderLineObj.OrderLineRuleId.HasValue Then
                                        lOrderLine.OrderLineRule.ID = lOrderLineObj.OrderLineRuleId.Value
                                    End If
                                End If
                                ' The info text is rebuilt from the sent info or the unmatched
                                ' text, with line breaks normalized to CrLf and a trailing CrLf.
                                ' The alternatives are then appended one per line into PLInfo or
                                ' Info, depending on setup.
                                If lSetup.AlternativesInPlInfo Then
                                    If lOrderLineObj.Info IsNot Nothing Then lOrderLine.Info = String.Join(vbCrLf, lOrderLineObj.Info.Split({vbCrLf, vbLf}, StringSplitOptions.None))
                                    lOrderLine.PLInfo = String.Join(vbCrLf, lInfoBody)
                                    If Not String.IsNullOrWhiteSpace(lOrderLine.PLInfo) AndAlso Not lOrderLine.PLInfo.EndsWith(vbCrLf) Then
                                        lOrderLine.PLInfo &= vbCrLf
                                    End If
                                Else
                                    If lOrderLineObj.Info IsNot Nothing Then
                                        lOrderLine.Info = String.Join(vbCrLf, lOrderLineObj.Info.Split({vbCrLf, vbLf}, StringSplitOptions.None))
                                    Else
                                        lOrderLine.Info = String.Join(vbCrLf, lInfoBody)
                                    End If
                                    If Not String.IsNullOrWhiteSpace(lOrderLine.Info) AndAlso Not lOrderLine.Info.EndsWith(vbCrLf) Then
                                        lOrderLine.Info &= vbCrLf
                                    End If
                                End If

                                If lOrderLineObj.Alternatives IsNot Nothing AndAlso lOrderLineObj.Alternatives.Count > 0 Then
                                    For Each lAlternative In lOrderLineObj.Alternatives
                                        Dim lAlternativeText As String = Nothing
                                        ' The prefix of the alternative ID chooses between the
                                        ' main group's alternatives and the article's own. An ID
                                        ' matching neither list leaves the text Nothing, and the
                                        ' request is refused.
                                        Dim lAlternativeTuple As Tuple(Of Integer, Integer) = PELLANOR.Tools.GetPrependedValueAndId(lAlternative.Id)
                                        Select Case lAlternativeTuple.Item1
                                            Case PrefixType.ArticleGroupAlternative
                                                For Each lArticleGroupAlternative In lOrderLine.Article.MainGroup.Alternatives
                                                    If lArticleGroupAlternative.ID = lAlternativeTuple.Item2 Then
                                                        If Convert.ToBoolean(lArticleGroupAlternative.PriceChange) Then
                                                            Dim lNewAlternative As WaiterApp.Models.Alternative = Nothing
                                                            For Each lAltObj In lAlternatives
                                                                If lAltObj.Id = lAlternative.Id Then
                                                                    lNewAlternative = lAltObj
                                                                End If
                                                            Next

                                                            ' A priced alternative already on the line is
                                                            ' removed from lAlternatives and leaves the price
                                                            ' alone; a new one adds its price change. Example:
                                                            ' adding "Bacon (10 kr)" to a line at 100 makes it
                                                            ' 110.
                                                            If lNewAlternative Is Nothing Then
                                                                lOrderLine.SetPrice(lOrderLine.Price + lArticleGroupAlternative.PriceChange)
                                                            Else
                                                                lAlternatives.Remove(lNewAlternative)
                                                            End If
                                                            lAlternativeText = $"{lArticleGroupAlternative.Alternative} ({lArticleGroupAlternative.PriceChange} kr)"
                                                        Else
                                                            lAlternativeText = lArticleGroupAlternative.Alternative
                                                        End If
                                                        Exit For
                                                    End If
                                                Next
                                            Case PrefixType.ArticleAlternative
                                                For Each lArticleAlternative In lOrderLine.Article.Alternatives
                                                    If lArticleAlternative.ID = lAlternativeTuple.Item2 Then
                                                        If Convert.ToBoolean(lArticleAlternative.PriceChange) Then
                                                            Dim lNewAlternative As WaiterApp.Models.Alternative = Nothing
                                                            For Each lAltObj In lAlternatives
                                                                If lAltObj.Id = lAlternative.Id Then
                                                                    lNewAlternative = lAltObj
                                                                End If
                                                            Next

                                                            If lNewAlternative Is Nothing Then
                                                                lOrderLine.SetPrice(lOrderLine.Price + lArticleAlternative.PriceChange)
                                                            Else
                                                                lAlternatives.Remove(lNewAlternative)
                                                            End If
                                                            lAlternativeText = $"{lArticleAlternative.Alternative} ({lArticleAlternative.PriceChange} kr)"
                                                        Else
                                                            lAlternativeText = lArticleAlternative.Alternative
                                                        End If
                                                        Exit For
                                                    End If
                                                Next
                                        End Select
                                        If lAlternativeText Is Nothing Then
                                            mRelayService.Send(0, $"Ordrelinje {lOrderObj.OrderLines.IndexOf(lOrderLineObj) + 1} manglet alternativ med id {lAlternative.Id}", e.Packet.Id)
                                            Exit Sub
                                        End If
                                        If lSetup.AlternativesInPlInfo Then
                                            lOrderLine.PLInfo &= (lAlternativeText & vbCrLf)
                                        Else
                                            lOrderLine.Info &= (lAlternativeText & vbCrLf)
                                        End If
                                    Next
                                End If
                                ' Alternatives still in lAlternatives were on the line but not
                                ' sent back, so their price change is taken off. Example: dropping
                                ' "Extra cheese (15 kr)" from a line at 115 makes it 100. Unpriced
                                ' alternatives have no adjustment.
                                For Each lAlternative In lAlternatives
                                    If lAlternative.PriceAdjustment.HasValue Then
                                        lOrderLine.SetPrice(lOrderLine.Price - lAlternative.PriceAdjustment)
                                    End If
                                Next
                            Next
                        End If

                        If lOrderObj.Payments?.Count > 0 Then
                            For Each lPayment In lOrderObj.Payments
                                ' Payment type 0 asks the server to work out the type from card
                                ' brand and application ID through ITUForm.GetIssuerId.
                                If lPayment.PaymentType = 0 Then
                                    lPayment.PaymentType = ITUForm.GetIssuerId(lPayment.Brand, lPayment.Aid)
                                End If
                                lOrder.CashPayments.Add(New CashPayment(lPayment.PaymentType, lOrder, lPayment.Amount, lPayment.Reference, 0, lPayment.Tip.GetValueOrDefault(0), Nothing))
                                If Not String.IsNullOrWhiteSpace(lPayment.Receipt) Then
                                    lOrder.AddRecieptText(lPayment.Receipt)
                                End If
                            Next

                            ' Left to pay is worked out and rounded as in the mobile payment
                            ' command. Underpayment is refused without saving. Overpayment adds a
                            ' message with the change to give back, and a rounding rest is booked
                            ' as type -9 before the order becomes a cash order.
                            Dim lTotalAmount As Decimal = Decimal.Round(lOrder.Amount, 2, MidpointRounding.AwayFromZero)
                            Dim lLeftToPay As Decimal = lTotalAmount
                            For Each lPayment In lOrder.CashPayments
                                lLeftToPay -= (lPayment.Amount - lPayment.Tip)
                            Next
                            Dim lToSave As Decimal
                            If Math.Sign(lLeftToPay) <> Math.Sign(lTotalAmount) Then
                                lToSave = RoundMidpointTowardsZero(lLeftToPay / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
                            Else
                                lToSave = Decimal.Round(lLeftToPay / RegionalInfo.SmallestCoin, 0, MidpointRounding.AwayFromZero) * RegionalInfo.SmallestCoin
                            End If

                            Dim lRest As Decimal = lLeftToPay - lToSave

                            If lToSave > 0 Then
                                mRelayService.Send(0, $"Det er ikke betalt nok. Rest å betale: {lToSave}", e.Packet.Id)
                                Exit Sub
                            End If

                            If lToSave < 0 Then
                                lPrintMessages.Add($"Kunden skal ha tilbake {-lToSave} kr")
                            End If
                            If lRest <> 0 Then
                                lOrder.CashPayments.Add(New CashPayment(-9, lRest, lOrder))
                            End If
                            lOrder.SetOrderType(OrderType.Cash)
                            lOrder.InvoiceDate = DateTime.Now
                            lOrder.DueDate = DateTime.Now
                        End If

                        If lOrder.IsValid Then
                            ' A simulation returns the order as built, with Simulation set, and
                            ' stores neither the order nor its lines.
                            If lOrderObj.Simulation Then
                                Dim lOrderToReturn As WaiterApp.Models.Order = WaiterApp.Models.Order.MakeOrder(lOrder)
                                lOrderToReturn.Simulation = True
                                mRelayService.Send(49, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of String, WaiterApp.Models.Order)(String.Join(vbCrLf, lPrintMessages), lOrderToReturn)), e.Packet.Id)
                                Exit Sub
                            End If

                            Dim lExistingOrder As New Order

                            ' Outside merge mode, a parked order whose reference matches another
                            ' parked order of the same customer has its lines moved there. The
                            ' existing order is saved and its picking list printed, the new order
                            ' is deleted, and lOrder switches to the existing order. Employees
                            ' with DenyOpen may do this only on their own orders.
                            If CollapseOrders = False AndAlso lOrder.OrderType <> OrderType.Cash AndAlso lSetup.AskReference AndAlso lExistingOrder.Fetch($"Ordertype=0 and OrderId<>{lOrder.ID} and CustomerId={lOrder.Customer.ID} and reference='{lOrder.Reference.Replace("'", "''")}'") Then
                                If lOrder.Employee.DenyOpen AndAlso lOrder.Employee.ID <> lExistingOrder.Employee.ID Then
                                    mRelayService.Send(0, "Du har ikke rettigheter til å åpne andres ordre, og da heller ikke lov til å parkere ned nye ting på andres ordre.", e.Packet.Id)
                                    Exit Sub
                                End If
                                For Each lOrderLine As OrderLine In lOrder.OrderLines
                                    lOrderLine.SetParent(lExistingOrder)
                                    lExistingOrder.OrderLines.Add(lOrderLine)
                                Next
                                lExistingOrder.Save()
                                lPrintMessages.Add($"{lOrder.OrderLines.Count} linjer er lagt til ordren merket med {lExistingOrder.Reference}. Totalt {lExistingOrder.OrderLines.Count} linjer.")
                                Try
                                    If lSetup.PickingListWhenParked Then
                                        Dim lPrintPickingList As New PrintPickingList(lExistingOrder, True)
                                    End If
                                Catch ex As Exception
                                    lPrintMessages.Add($"Ordren er lagret, men kjøkkenbong kunne ikke skrives ut: {ex.Message}")
                                End Try
                                Try
                                    lOrder.OrderLines.Clear()
                                    lOrder.Delete()
                                Catch ex As Exception
                                    lPrintMessages.Add($"Eksisterende ordre kunne ikke slettes etter at linjene ble flyttet. Sjekk opp manuelt!: {ex.Message}")
                                End Try
                                For Each lBackOrderLine In lNewBackOrderLines
                                    Try
                                        lBackOrderLine.AcceptChanges()
                                    Catch ex As Exception
                                        lPrintMessages.Add($"Lagring av splittet ordrelinje feilet. Sjekk opp manuelt!: {ex.Message}")
                                    End Try
                                Next
                                lOrder = lExistingOrder
                                lExistingOrder = Nothing
                            Else
                                Try
                                    ' A normal save. Split-off lines and the order's external
                                    ' reference are stored only after it succeeds.
                                    lOrder.Save()
                                Catch ex As Exception
                                    mRelayService.Send(0, $"Ordren feilet ved lagring: {ex.Message}", e.Packet.Id)
                                    Exit Sub
                                End Try

                                For Each lBackOrderLine In lNewBackOrderLines
                                    Try
                                        lBackOrderLine.AcceptChanges()
                                    Catch ex As Exception
                                        lPrintMessages.Add($"Lagring av splittet ordrelinje feilet. Sjekk opp manuelt!: {ex.Message}")
                                    End Try
                                Next

                                If Not String.IsNullOrWhiteSpace(lExternalRef) Then
                                    ExternalReferences.AddReference(ReferenceType.WaiterAppOrderRef, lExternalRef, lOrder.ID)
                                End If

                                ' A cash order that cannot be signed is turned back into a parked
                                ' order. The caller gets code 0 and no picking list or receipt is
                                ' printed.
                                If lOrder.OrderType = OrderType.Cash AndAlso Not SignatureLog.GenerateSignature(lOrder) Then
                                    Try
                                        lOrder.SetOrderType(OrderType.None)
                                        lOrder.DueDate = Nothing
                                        lOrder.InvoiceDate = Nothing
                                        lOrder.AcceptChanges()
                                    Catch ex As Exception
                                        mRelayService.Send(0, $"Klarte ikke å lage signatur for ordren, og klarte heller ikke å sette den tilbake til parkert. Det er ikke skrevet kjøkkenbong. Sjekk opp ordre {lOrder.ID} manuelt: {ex.Message}", e.Packet.Id)
                                        Exit Sub
                                    End Try

                                    mRelayService.Send(0, "Klarte ikke lagre signatur for ordren.", e.Packet.Id)
                                    Exit Sub
                                End If

                                Try
                                    If lSetup.PickingListWhenParked Then
                                        ' Constructing PrintPickingList with True produces the
                                        ' picking list; the instance is not used afterwards. A
                                        ' print error is only added to the messages.
                                        Dim lPrintPickingList As New PrintPickingList(lOrder, True)
                                    End If
                                Catch ex As Exception
                                    lPrintMessages.Add($"Ordren er lagret, men kjøkkenbong kunne ikke skrives ut: {ex.Message}")
                                End Try

                                If lOrder.OrderType = OrderType.Cash Then
                                    Try
                                        Dim lPrint As New PrintCashOrder()
                                        lPrint.Order = lOrder
                                        lPrint.Print(lSetup.CashPrinter, SetupPrinting.SharedDoNotPrintReceipt)
                                    Catch ex As Exception
                                        lPrintMessages.Add($"Ordren er lagret, men kvittering kunne ikke skrives ut: {ex.Message}")
                                    End Try

                                End If

                                If CollapseOrders Then
                                    lPrintMessages.Add($"{lOrderObj.OrderLines.Count} linjer er lagt til ordren merket med {lOrder.Reference}. Totalt {lOrder.OrderLines.Count} linjer.")
                                End If
                            End If

                            For Each lOrderLineRef In lExternalOrderLineRefs
                                If lOrderLineRef.Key.ID > 0 Then
                                    ExternalReferences.AddReference(ReferenceType.WaiterAppOrderlineRef, lOrderLineRef.Value, lOrderLineRef.Key.ID)
                                End If
                            Next

                            ' The request ID is stored against the order. When that fails, a
                            ' message is added for the caller, but the order stays saved.
                            If Not ExternalReferences.AddReference(ReferenceType.WaiterAppRequestId, lOrderObj.RequestId, lOrder.ID) Then
                                lPrintMessages.Add("Klarte ikke å lagre RequestId for ordren. Dobbeltsjekk at alt er OK i kassa.")
                            End If

                            mRelayService.Send(49, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of String, WaiterApp.Models.Order)(String.Join(vbCrLf, lPrintMessages), WaiterApp.Models.Order.MakeOrder(lOrder))), e.Packet.Id)

                        Else
                            mRelayService.Send(0, $"Ordren har feil: {lOrder.Error}", e.Packet.Id)
                        End If

                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Adds one payment from the waiter app to an existing parked order and settles it
                ' when the payments cover the total. A partial payment is saved and answered with
                ' a tuple of False, the payment ID and the rest to pay. Full settlement makes the
                ' order a cash order, signs it, logs the receipt and answers with True, the
                ' payment ID and any change message. Both command numbers reply under code 50.
                Case 50, 63
                    Try
                        mImportantThreads.TryAdd(e.Packet.Id, "Mottar betaling fra Servitør app...")
                        Dim lPayment As WaiterApp.Models.PostPayment = JsonConvert.DeserializeObject(Of WaiterApp.Models.PostPayment)(Text.Encoding.UTF8.GetString(e.Packet.Data))

                        If lPayment Is Nothing Then
                            mRelayService.Send(0, "Ugyldig data mottatt", e.Packet.Id)
                            Exit Sub
                        End If

                        If lPayment.OrderId < 1 Then
                            mRelayService.Send(0, "Du må angi ID for ordren du ønsker å gjøre opp", e.Packet.Id)
                            Exit Sub
                        End If

                        If lPayment.Payment Is Nothing Then
                            mRelayService.Send(0, "Du må sende inn en betaling", e.Packet.Id)
                            Exit Sub
                        End If

                        If lPayment.EmployeeId < 1 Then
                            mRelayService.Send(0, "Du må angi ansatt Id slik at vi får lagt ordren inn i dagsoppgjøret for den ansatte", e.Packet.Id)
                            Exit Sub
                        End If

                        ' The employee must exist, because the order is moved into that employee's
                        ' SelviFen group for the day settlement.
                        Dim lOrderEmployees As New Employee(lPayment.EmployeeId)

                        If lOrderEmployees.ID = 0 Then
                            mRelayService.Send(0, $"Fant ikke ansatt med id {lPayment.EmployeeId} i Galderel", e.Packet.Id)
                            Exit Sub
                        End If

                        Dim lOrder As New Order(lPayment.OrderId)

                        If lOrder.ID = 0 Then
                            mRelayService.Send(0, $"Fant ikke ordre med id {lPayment.OrderId} i Galderel", e.Packet.Id)
                            Exit Sub
                        End If

                        If lOrder.OrderType = OrderType.Cash Then
                            mRelayService.Send(0, $"Ordre {lOrder.ID} er allerede gjort opp.", e.Packet.Id)
                            Exit Sub
                        End If

                        If lOrder.OrderType = OrderType.Credit Then
                            mRelayService.Send(0, $"Ordre {lOrder.ID} er en kredittordre, og kan ikke gjøres opp herfra.", e.Packet.Id)
                            Exit Sub
                        End If

                        If lOrder.OrderType = OrderType.Webshop Then
                            mRelayService.Send(0, $"Ordre {lOrder.ID} er en webshop ordre og kan ikke gjøres opp herfra.", e.Packet.Id)
                            Exit Sub
                        End If

                        ' The previous group ID is kept so payments from another group's till are
                        ' not mixed on one order.
                        Dim lOldDtgid As Integer = lOrder.SelviFenGroup.ID

                        lOrder.SelviFenGroup.SetMachineId(lOrderEmployees.ID)

                        If lOrder.SelviFenGroup.ID = 0 Then
                            lOrder.SelviFenGroup.Name = lOrderEmployees.Name
                            lOrder.SelviFenGroup.Change = 0
                            lOrder.SelviFenGroup.CashBalance = 0
                            lOrder.SelviFenGroup.SetMachineType(MachineType.Employee)
                            Try
                                lOrder.SelviFenGroup.AcceptChanges()
                            Catch ex As Exception
                                mRelayService.Send(0, $"Klarte ikke opprette dagsoppgjørsgruppe for {lOrder.Employee.Name}: {ex.Message}", e.Packet.Id)
                                Exit Sub
                            End Try
                        End If

                        If lOrder.SelviFenGroup.Status <> SelviFenGroupStatus.InUse Then
                            If lOrder.SelviFenGroup.CashBalance = 0 Then
                                lOrder.SelviFenGroup.SetStatus(SelviFenGroupStatus.InUse)
                                lOrder.SelviFenGroup.AcceptChanges()
                            Else
                                mRelayService.Send(0, $"Ansatt {lOrder.Employee.Name} har ikke 0 som beholdning i pengebeltet og må derfor bekrefte beholdningen. Gjør dette i kassebildet i Galderel. (Ekstra funksjoner - Flere funksjoner)", e.Packet.Id)
                                Exit Sub
                            End If
                        End If

                        If lOrder.CashPayments.Count > 0 AndAlso lOldDtgid <> lOrder.SelviFenGroup.ID Then
                            mRelayService.Send(0, $"Ordre {lOrder.ID} har betalinger fra før fra et annet kassepunk: {New SelviFenGroup(lOldDtgid).Name}. Man kan ikke blande betalinger fra forskjellige kasser på samme ordre.", e.Packet.Id)
                            Exit Sub
                        End If

                        If lPayment.Payment.PaymentType = 0 Then
                            lPayment.Payment.PaymentType = ITUForm.GetIssuerId(lPayment.Payment.Brand, lPayment.Payment.Aid)
                        End If

                        lOrder.CashPayments.Add(New CashPayment(lPayment.Payment.PaymentType, lOrder, lPayment.Payment.Amount, lPayment.Payment.Reference, 0, lPayment.Payment.Tip.GetValueOrDefault(0), Nothing))
                        ' The new payment is read back right after adding, before any rounding
                        ' payment is added. Its ID is therefore the payment the caller sent, and
                        ' that ID is returned and used for the external reference.
                        Dim lNewPayment As CashPayment = lOrder.CashPayments(lOrder.CashPayments.Count - 1)
                        If Not String.IsNullOrWhiteSpace(lPayment.Payment.Receipt) Then
                            lOrder.AddRecieptText(lPayment.Payment.Receipt)
                        End If
                        Dim lTotalAmount As Decimal = Decimal.Round(lOrder.Amount, 2, MidpointRounding.AwayFromZero)

                        Dim lLeftToPay As Decimal = lTotalAmount

                        For Each lOrderPayment As CashPayment In lOrder.CashPayments
                            lLeftToPay -= (lOrderPayment.Amount - lOrderPayment.Tip)
                        Next
                        Dim lToSave As Decimal
                        ' The same rounding as in the order command. Example with a smallest coin
                        ' of 1: total 100 with 60 paid leaves 40, which is saved as a partial
                        ' payment.
                        If Math.Sign(lLeftToPay) <> Math.Sign(lTotalAmount) Then
                            lToSave = RoundMidpointTowardsZero(lLeftToPay / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
                        Else
                            lToSave = Decimal.Round(lLeftToPay / RegionalInfo.SmallestCoin, 0, MidpointRounding.AwayFromZero) * RegionalInfo.SmallestCoin
                        End If

                        Dim lRest As Decimal = lLeftToPay - lToSave

                        If lToSave > 0 Then
                            If lOrder.IsValid Then
                                Try
                                    lOrder.Save()
                                Catch ex As Exception
                                    mRelayService.Send(0, $"Ordren feilet ved lagring: {ex.Message}", e.Packet.Id)
                                    Exit Sub
                                End Try
                            Else
                                mRelayService.Send(0, $"Ordren har feil: {lOrder.Error}", e.Packet.Id)
                                Exit Sub
                            End If
                            If Not String.IsNullOrWhiteSpace(lPayment.Payment.ExternalRef) Then
                                ExternalReferences.AddReference(ReferenceType.WaiterAppPaymentRef, lPayment.Payment.ExternalRef, lNewPayment.ID)
                            End If
                            mRelayService.Send(50, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(False, lOrder.CashPayments(lOrder.CashPayments.Count - 1).ID, $"Rest å betale: {lToSave:n}")), e.Packet.Id)
                            Exit Sub
                        End If

                        If lRest <> 0 Then
                            lOrder.CashPayments.Add(New CashPayment(-9, lRest, lOrder))
                        End If
                        lOrder.SetOrderType(OrderType.Cash)
                        lOrder.InvoiceDate = DateTime.Now
                        lOrder.DueDate = DateTime.Now

                        If lOrder.IsValid Then
                            Try
                                lOrder.Save()
                            Catch ex As Exception
                                mRelayService.Send(0, $"Ordren feilet ved lagring: {ex.Message}", e.Packet.Id)
                                Exit Sub
                            End Try

                            ' When signing fails, the order goes back to parked without dates and
                            ' its payments are cleared before saving, so the rejected payment is
                            ' not kept.
                            If Not SignatureLog.GenerateSignature(lOrder) Then
                                Try
                                    lOrder.SetOrderType(OrderType.None)
                                    lOrder.InvoiceDate = Nothing
                                    lOrder.DueDate = Nothing
                                    lOrder.CashPayments.Clear()
                                    lOrder.Save()
                                Catch ex As Exception
                                    mRelayService.Send(0, $"Klarte ikke å lage signatur for ordren, og klarte heller ikke å endre den fra oppgjort til parkert igjen. Ta kontakt med din forhandler og oppgi at signatur feilet og dette ordrenummeret: {lOrder.ID}", e.Packet.Id)
                                    Exit Sub
                                End Try
                                mRelayService.Send(0, "Klarte ikke lagre signatur for ordren.", e.Packet.Id)
                                Exit Sub
                            End If
                            If Not String.IsNullOrWhiteSpace(lPayment.Payment.ExternalRef) Then
                                ExternalReferences.AddReference(ReferenceType.WaiterAppPaymentRef, lPayment.Payment.ExternalRef, lNewPayment.ID)
                            End If
                            Try
                                Dim lPrint As New PrintCashOrder()
                                lPrint.Order = lOrder
                                ' LogCashReceipt records the receipt for the order. When it
                                ' throws, the settlement still stands and the reply is True with a
                                ' message about the receipt.
                                lPrint.LogCashReceipt()
                            Catch ex As Exception
                                If lToSave < 0 Then
                                    mRelayService.Send(50, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, lNewPayment.ID, $"Kunden skal ha tilbake {-lToSave:n} kr. Utskrift av kvittering feilet: {ex.Message}")), e.Packet.Id)
                                Else
                                    mRelayService.Send(50, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, lNewPayment.ID, $"Ordren er oppgjort, men kvittering kunne ikke skrives ut: {ex.Message}")), e.Packet.Id)
                                End If
                                Exit Sub
                            End Try

                            If lToSave < 0 Then
                                mRelayService.Send(50, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, lNewPayment.ID, $"Kunden skal ha tilbake {-lToSave:n} kr")), e.Packet.Id)
                            Else
                                mRelayService.Send(50, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, lNewPayment.ID, String.Empty)), e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, $"Ordren har feil: {lOrder.Error}", e.Packet.Id)
                        End If

                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    Finally
                        mImportantThreads.TryRemove(e.Packet.Id, Nothing)
                    End Try
                ' Licence and dealer details for the waiter app as JSON: payment merchant serial
                ' number, server and database name, shop names, licence number and dealer contact.
                ' Both command numbers reply under code 51.
                Case 51, 64 'Send licensedata
                    Try
                        Dim lSetup As New Setup
                        Dim lLicenceData As New WaiterApp.Models.LicenceData
                        lLicenceData.MSN = SetupMobilePayment.GetVippsMerchantSerialNumber
                        lLicenceData.SrvAndDbName = Database.GetServerAndDbName
                        lLicenceData.Name = Setup.SharedName
                        lLicenceData.SubName = Setup.SharedName2
                        ' CInt throws on a licence number that is not numeric, which ends in a
                        ' code 0 reply.
                        lLicenceData.LicenceNo = CInt(Setup.SharedLicenceNo)
                        lLicenceData.DistributorName = lSetup.DitributorName
                        lLicenceData.DistributorEmail = lSetup.DistributorEmail
                        lLicenceData.DistributorPhone = lSetup.DistributorPhone

                        mRelayService.Send(51, Newtonsoft.Json.JsonConvert.SerializeObject(lLicenceData, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}), e.Packet.Id)

                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Receipt in a layout for a page width. The Text payload is "orderId,pageNo", and
                ' page width defaults to 48. Example: "1234,80" asks for order 1234 at width 80;
                ' "1234" uses 48. Text that does not parse as a number leaves 0, which for the
                ' order ID means the "specify order number" reply.
                Case 52, 65 'Send cash receipt pdf
                    Try
                        mRelayService.Send(255, "Getting receipt...", e.Packet.Id)
                        Dim lOrderId As Integer = 0
                        Dim lPageNo As Integer = 48
                        If e.Packet.Data.Length > 0 And e.Packet.PacketType = RelayService.PacketType.Text Then
                            Dim lParams As String() = System.Text.Encoding.UTF8.GetString(e.Packet.Data).Split(",")
                            Integer.TryParse(lParams(0), lOrderId)
                            If lParams.Length > 1 Then Integer.TryParse(lParams(1), lPageNo)
                        End If
                        If lOrderId > 0 Then
                            Dim lOrder As New Order()
                            If lOrder.Fetch("ordertype in (0,1) and orderid=" & lOrderId) Then
                                Using lMs As New MemoryStream()
                                    Dim lPrint As New PrintCashOrder
                                    lPrint.Order = lOrder
                                    mRelayService.Send(52, lPrint.GetCashOrderReceipt(lPageNo), e.Packet.Id)
                                End Using
                            Else
                                mRelayService.Send(0, "Cashorder not found", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, "You must specify order number", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' PDF copy of an earlier cash journal, calculated like the cash journal copy. Here
                ' the document from GetPdf is returned as bytes under code 53 instead of exporting
                ' vouchers.
                Case 53 'Print Cashorder journal
                    Try
                        Dim lJournalNo As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lJournalNo = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lJournalNo > 0 Then
                            mRelayService.Send(255, "Kopi av pdf av kassejournal er startet...", e.Packet.Id)
                            Dim lPrint As New PrintCashJournal
                            Dim lstatusupdater As New StatusUpdater(e.Packet.Id)
                            AddHandler lPrint.StatusChanged, AddressOf lstatusupdater.SendStatus
                            mCancelSource.Token.ThrowIfCancellationRequested()
                            Try
                                lPrint.CalculateVouchers(lJournalNo, False)
                            Catch ex As Exception
                                mRelayService.Send(0, ex.Message, e.Packet.Id)
                                Exit Sub
                            End Try
                            mCancelSource.Token.ThrowIfCancellationRequested()

                            Using lMs As New MemoryStream()
                                Using lc1pdf As C1.C1Pdf.C1PdfDocument = lPrint.GetPdf
                                    lc1pdf.Save(lMs)
                                    mRelayService.Send(53, lMs.ToArray(), e.Packet.Id)
                                End Using
                            End Using
                        Else
                            mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' PDF copy of a day settlement, looked up by cash specification number from a Cry
                ' Int32, rendered by PrintSelviFen and sent under code 54.
                Case 54 'Print SelviFenGrounp pdf
                    Try
                        Dim lCashSpecNo As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lCashSpecNo = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lCashSpecNo > 0 Then
                            Dim lSelviFen As New SelviFen
                            If lSelviFen.Fetch("CashSpecificationNo=" & lCashSpecNo) Then
                                mRelayService.Send(255, "Kopi av dagsoppgjør er startet...", e.Packet.Id)
                                Dim lPrint As New PrintSelviFen
                                lPrint.SelviFen = lSelviFen
                                Using lMs As New MemoryStream()
                                    Using lc1pdf As C1.C1Pdf.C1PdfDocument = lPrint.GetPdf
                                        lc1pdf.Save(lMs)
                                        mRelayService.Send(54, lMs.ToArray(), e.Packet.Id)
                                    End Using
                                End Using
                            Else
                                mRelayService.Send(0, "Fant ikke dagsoppgjør nr. " & lCashSpecNo, e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' HTML receipt for an order of type 0 or 1, identified by a Cry Int32 order ID and
                ' sent under code 55.
                Case 55, 66 'Send cash receipt html
                    Try
                        mRelayService.Send(255, "Getting html receipt...", e.Packet.Id)
                        Dim lOrderId As Integer = 0
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lOrderId = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lOrderId > 0 Then
                            Dim lOrder As New Order()
                            If lOrder.Fetch("ordertype in (0,1) and orderid=" & lOrderId) Then
                                Using lMs As New MemoryStream()
                                    Dim lPrint As New PrintCashOrder
                                    lPrint.Order = lOrder
                                    mRelayService.Send(55, lPrint.GetCashOrderReceiptHtml(), e.Packet.Id)
                                End Using
                            Else
                                mRelayService.Send(0, "Cashorder not found", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, "You must specify order number", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try
                ' Prints a customer message on the picking list printer. The JSON carries the text
                ' and an order. An order ID not found yields an unsaved order carrying only the
                ' employee and reference for the print.
                Case 56, 67 'Print message from customer on parked order
                    Try
                        mRelayService.Send(255, "Printing message...", e.Packet.Id)
                        Dim lMessage As WaiterApp.Models.Message = JsonConvert.DeserializeObject(Of WaiterApp.Models.Message)(Text.Encoding.UTF8.GetString(e.Packet.Data))
                        If lMessage IsNot Nothing Then
                            If Not String.IsNullOrWhiteSpace(lMessage.Text) Then
                                Dim lOrder As New Order(lMessage.Order.Id.Value)
                                If lOrder.ID = 0 Then
                                    lOrder.Employee.ID = lMessage.Order.EmployeeId.Value
                                    lOrder.Reference = lMessage.Order.Reference
                                End If
                                PrintPickingList.PrintMessage(lOrder, lMessage.Text, My.Settings.PickingListPrinter)
                                mRelayService.Send(56, String.Empty, e.Packet.Id)
                            Else
                                mRelayService.Send(0, "You must specify some text", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, "You must specify some data", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try

                ' Prints a receipt for an order from a Cry Int32 order ID: a copy for cash orders,
                ' a temporary receipt for parked ones. Webshop and credit orders are refused with
                ' a code 0 message.
                Case 57, 68 'Print Receipt from parked ordre
                    Try
                        mRelayService.Send(255, "Printing receipt...", e.Packet.Id)
                        Dim lOrderId As Integer
                        If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = RelayService.PacketType.Cry Then
                            lOrderId = BitConverter.ToInt32(e.Packet.Data, 0)
                        End If
                        If lOrderId > 0 Then
                            Dim lOrder As New Order(lOrderId)
                            If lOrder.ID > 0 Then
                                Try
                                    Dim lPrint As New PrintCashOrder
                                    lPrint.Order = lOrder
                                    Select Case lOrder.OrderType
                                        Case OrderType.Cash
                                            lPrint.PrintCopy(Setup.SharedCashPrinter, lOrder.Employee.ID, lOrder.Employee.Name, 0)
                                        Case OrderType.None
                                            lPrint.PrintTemporary(Setup.SharedCashPrinter)
                                        Case OrderType.Webshop
                                            mRelayService.Send(0, $"Kan ikke skrive ut. Ordre nr {lOrderId} er en nettbutikkordre", e.Packet.Id)
                                        Case OrderType.Credit
                                            mRelayService.Send(0, $"Kan ikke skrive ut. Ordre nr {lOrderId} er en kredittordre", e.Packet.Id)
                                    End Select
                                    mRelayService.Send(57, String.Empty, e.Packet.Id)
                                Catch ex As Exception
                                    mRelayService.Send(0, $"kvittering kunne ikke skrives ut: {ex.Message}", e.Packet.Id)
                                End Try
                            Else
                                mRelayService.Send(0, $"Fant ikke ordre nr {lOrderId}", e.Packet.Id)
                            End If
                        Else
                            mRelayService.Send(0, "Du må angi ordre nr", e.Packet.Id)
                        End If
                    Catch ex As Exception
                        mRelayService.Send(0, ex.Message, e.Packet.Id)
                    End Try

                ' Reserved numbers: matching one of these sends no reply.
                Case 38 'Free for use
                Case 39 'Free for use
                Case 40 'Free for use
                Case 41 'Free for use
                Case 46 'Free for use
                ' Any unhandled number, including unresolved escape codes from 101 to 109, gets
                ' "Unknown Command" under code 0.
                Case Else 'Unknown Command
                    mRelayService.Send(0, "Unknown Command", e.Packet.Id)
            End Select
        End If
    End Sub

End Class
