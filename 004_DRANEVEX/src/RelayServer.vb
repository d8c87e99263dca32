' Takes each packet the relay service raises through Received and answers it over the same relay,
' always tagging replies with the packet Id so the caller can match them to its request. A
' terminate packet cancels a running request through the shared mCancelSources table, and an
' access-list packet is turned into the AccessListReceived event. All other packets are dispatched
' on their command byte to reports, journal runs, PDF and receipt output, stock and customer
' lookups, and the waiter-app order and payment flow. Replies follow one pattern: code 255 carries
' a progress text, code 0 an error text, and the request's own command code the result.
' Long-running or money-handling branches register the packet Id in mImportantThreads for their
' whole run and remove it in a Finally block, and streaming branches register a
' CancellationTokenSource in mCancelSources the same way.
Imports System.Xml
Imports System.Xml.Serialization
Imports RelayService
Imports System.IO
Imports System.Threading
Imports System.Data.SqlClient
Imports PELLANOR
Imports ProtoBuf
Imports C1.C1Pdf
Imports DRANEVEX.WaiterApp.Models
Imports MobilePayment

Partial Public Class RelayServer
    ''' <summary>
    ''' Most Case branches wrap their work in Try and turn any exception into a code-0 reply
    ''' carrying ex.Message, so the caller sees the failure as text instead of getting no answer.
    ''' The code before the Select and the handful of empty branches have no such guard. Empty Case
    ''' branches and PingRelayServer send nothing back, while a command that matches no Case gets an
    ''' "Unknown Command" error. Early exits use Exit Sub, Exit Try or Exit Select; each of them
    ''' still runs the enclosing Finally blocks and disposes any Using resources.
    ''' </summary>
    Private Shared Sub mRelayService_Received(sender As Object, e As RelayService.ReceivedEventArgs)
        ' A terminate packet carries the Id of the request to stop. Only a request that put a
        ' CancellationTokenSource into mCancelSources under that Id can be reached this way; in
        ' this handler GetCustomers and DownloadArticles do that. An unknown or already finished
        ' Id is ignored, and no reply is sent in either case.
        If e.Packet.PacketType = PacketType.TerminateCommand Then
            Dim mCancelSource As CancellationTokenSource = Nothing
            ' TryGetValue only reads the table; the source stays registered until its own branch
            ' removes it in its Finally block.
            If mCancelSources.TryGetValue(e.Packet.Id, mCancelSource) Then
                mCancelSource.Cancel()
            End If
            Exit Sub
        End If
        ' Access-list packets are handled before any command unpacking, because they are
        ' identified by PacketType and not by the command byte.
        If e.Packet.PacketType = PacketType.GetAccessList Then
            Dim [nameSpace] As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            ' The packet data is an XML-serialized List(Of String). It is read with a serializer
            ' built for exactly that type and handed to AccessListReceived subscribers. No reply
            ' goes back to the relay, and a deserialization failure is not caught here.
            Dim listSerializer As New XmlSerializer(GetType(List(Of String)))
            Dim args As New GetAccessListEventArgs()
            args.AccessList = listSerializer.Deserialize(New MemoryStream(e.Packet.Data))
            RaiseEvent AccessListReceived(sender, args)
            Exit Sub
        End If
        ' Commands 101 to 109 are parameter packets: the real command is packed into the tail of
        ' Data and is pulled out here. This has to happen before the Select, so that the Select
        ' dispatches on the unpacked value and the branch reads Data without the trailing command
        ' bytes. Other packet types keep their command and data unchanged.
        If e.Packet.Command > 100 AndAlso e.Packet.Command < 110 Then
            'Command is parameter data instead of a command
            'PacketType=4 or PacketType=3
            If e.Packet.PacketType = PacketType.Big Then
                'Data is 4 byte
                e.Packet.Command = e.Packet.Data.Last
                ' A Big packet stores the command in its last byte; e.g. Data {7,0,0,0,42} becomes
                ' command 42 with Data {7,0,0,0}. Cutting the byte off keeps it from being read as
                ' part of the Int32 or Int64 parameters the branch expects at offset 0. Empty data
                ' throws here, outside any Try.
                Array.Resize(e.Packet.Data, e.Packet.Data.Length - 1)
            ElseIf e.Packet.PacketType = PacketType.Normal Then
                'Data is 2 byte. We will only allow the two first bytes to be positive
                e.Packet.Command = (e.Packet.Data(e.Packet.Data.Length - 2) * &H80) + e.Packet.Data(e.Packet.Data.Length - 1)
                ' A Normal packet stores the command in its last two bytes as high * 128 + low, so
                ' bytes 1 and 5 give 133 and bytes 0 and 44 give 44. Both bytes are then cut off,
                ' so the text left in Data is the parameter string only. Data shorter than two
                ' bytes throws here, outside any Try.
                Array.Resize(e.Packet.Data, e.Packet.Data.Length - 2)
            End If
        End If
        ' Dispatch on the command, which may have just been unpacked. Most branches send a 255
        ' progress text first and then either their result under their own command code or a
        ' code-0 error, so one request usually produces two or more replies with the same Id.
        Select Case e.Packet.Command
            ' Runs a decrypted SELECT and returns the result as one XML document under the
            ' ExtendedSQL code.
            Case TalkingALTALIO_Command.ExtendedSQL
                Dim sql As String
                Try
                    ' The SQL arrives as an encrypted UTF-8 string and is decrypted with a fixed
                    ' key. Any failure while decrypting, including bad encoding or a wrong key, is
                    ' answered with a generic invalid-command text and ends the handler.
                    sql = PELLANOR.Encrypting.Decrypt(System.Text.Encoding.UTF8.GetString(e.Packet.Data), "<encryption-key>")
                Catch ex As Exception
                    mRelayService.Send(0, "Ugyldig kommando", e.Packet.Id)
                    Exit Sub
                End Try
                ' The text is lower-cased and searched for either word anywhere; a hit is refused
                ' with an error reply before any connection is opened.
                If sql.ToLower.Contains("delete") OrElse sql.ToLower.Contains("update") Then
                    mRelayService.Send(0, "Ulovlig kommando", e.Packet.Id)
                    Exit Sub
                End If

                Try
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        ' The " for xml path, root" suffix makes SQL Server return the whole
                        ' result as a single XML document wrapped in a root element. That is what
                        ' lets ExecuteXmlReader read it, and the caller's SQL must still parse
                        ' with this suffix appended.
                        Using cmd As New SqlCommand(sql & " for xml path, root", con)
                            con.Open()
                            Using reader As System.Xml.XmlReader = cmd.ExecuteXmlReader
                                ' The XmlReader is loaded into an XmlDocument and saved into a
                                ' MemoryStream, so the reply carries the complete document as a
                                ' byte array.
                                Dim xr As New XmlDocument
                                xr.Load(reader)
                                Using ms As New System.IO.MemoryStream
                                    xr.Save(ms)
                                    mRelayService.Send(TalkingALTALIO_Command.ExtendedSQL, ms.ToArray, e.Packet.Id)
                                End Using
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Connection, syntax and permission errors all come back as their message text
                    ' under code 0.
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Sales statistics for one day.
            Case TalkingALTALIO_Command.GetStatistics
                Try
                    mRelayService.Send(255, "Getting statistics...", e.Packet.Id)
                    Dim dateonly As Date = Now
                    ' The optional parameter is a date string in a Normal packet. With no data, or
                    ' with a Big packet, the report uses Now. The same pattern is used by the
                    ' other date-based reports below.
                    If e.Packet.Data.Length > 0 And e.Packet.PacketType = PacketType.Normal Then Date.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), dateonly)
                    mRelayService.Send(TalkingALTALIO_Command.GetStatistics, GetStatistics(dateonly), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' System information takes no parameters; a progress text is sent first, then the
            ' result.
            Case TalkingALTALIO_Command.GetSystemInfo
                Try
                    mRelayService.Send(255, "Getting systeminfo...", e.Packet.Id)
                    mRelayService.Send(TalkingALTALIO_Command.GetSystemInfo, GetSystemInfo(), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Negative-stock articles take no parameters and return GetNegativeArticles as it is.
            Case TalkingALTALIO_Command.GetNegativeArticles
                Try
                    mRelayService.Send(255, "Getting negative articles...", e.Packet.Id)
                    mRelayService.Send(TalkingALTALIO_Command.GetNegativeArticles, GetNegativeArticles(), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Article-group statistics use the same optional date text as GetStatistics.
            Case TalkingALTALIO_Command.GetArticleGroupStatistics
                Try
                    mRelayService.Send(255, "Getting article group statistics...", e.Packet.Id)
                    Dim dateonly As Date = Now
                    If e.Packet.Data.Length > 0 And e.Packet.PacketType = PacketType.Normal Then Date.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), dateonly)
                    mRelayService.Send(TalkingALTALIO_Command.GetArticleGroupStatistics, GetArticleGroupStatistics(dateonly), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Statistics for one article, with a binary parameter layout.
            Case TalkingALTALIO_Command.GetArticleStatistics
                Try
                    mRelayService.Send(255, "Getting article statistics...", e.Packet.Id)
                    Dim dateonly As Date = Now
                    ' Bytes 0 to 3 are an Int32 passed as the first argument, and bytes 4 to 11 an
                    ' Int64 tick count for the date. The date is read only when at least 12 bytes
                    ' are present, so an 8-byte payload keeps Now.
                    If e.Packet.Data.Length > 11 Then dateonly = New Date(BitConverter.ToInt64(e.Packet.Data, 4))
                    ' The Int32 is read even when the date is missing, so a payload shorter than 4
                    ' bytes throws and is answered with the exception text.
                    mRelayService.Send(TalkingALTALIO_Command.GetArticleStatistics, GetArticleStatistics(BitConverter.ToInt32(e.Packet.Data, 0), dateonly), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Turnover details since a point in time, using the same optional date text; without
            ' one, Now is passed.
            Case TalkingALTALIO_Command.GetTurnoverSinceDateTime
                Try
                    mRelayService.Send(255, "Getting turnover details...", e.Packet.Id)
                    Dim sinceDate As Date = Now
                    If e.Packet.Data.Length > 0 And e.Packet.PacketType = PacketType.Normal Then Date.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), sinceDate)
                    mRelayService.Send(TalkingALTALIO_Command.GetTurnoverSinceDateTime, GetTurnoverSinceDateTime(sinceDate), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Looks up one article by a text key.
            Case TalkingALTALIO_Command.GetArticle
                Try
                    mRelayService.Send(255, "Getting article info...", e.Packet.Id)
                    ' The whole UTF-8 payload is the key; it is passed to GetArticle unchanged,
                    ' with no trimming or validation.
                    mRelayService.Send(TalkingALTALIO_Command.GetArticle, GetArticle(System.Text.Encoding.UTF8.GetString(e.Packet.Data)), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Sales for a municipality over a period, with a text parameter.
            Case TalkingALTALIO_Command.GetMunicipalitySales
                Try
                    mRelayService.Send(255, "Getting municipality sales...", e.Packet.Id)
                    Dim period As Integer = 3
                    Dim municipality As String
                    ' Text layout: the first character is a one-digit period and the remainder is
                    ' the municipality. E.g. "2ABC" gives period 2 and municipality "ABC", "1"
                    ' gives period 1 with no municipality, and an empty payload keeps period 3 and
                    ' Nothing.
                    If e.Packet.Data.Length > 0 Then
                        Dim parameters As String = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                        Integer.TryParse(parameters.Substring(0, 1), period)
                        If parameters.Length > 1 Then municipality = parameters.Substring(1)
                    End If
                    mRelayService.Send(TalkingALTALIO_Command.GetMunicipalitySales, GetMunicipalitySales(municipality, period), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Sales per region over a period.
            Case TalkingALTALIO_Command.GetRegionSales
                Try
                    mRelayService.Send(255, "Getting region sales...", e.Packet.Id)
                    Dim period As Integer = 3
                    ' The period is an Int32 in the first 4 bytes of a Big packet; a shorter
                    ' payload or a Normal packet keeps the default of 3.
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then period = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    mRelayService.Send(TalkingALTALIO_Command.GetRegionSales, GetRegionSales(period), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Sales per hour for one day, with the same optional date text as the other reports.
            Case TalkingALTALIO_Command.GetHourSales
                Try
                    mRelayService.Send(255, "Getting hour sales...", e.Packet.Id)
                    Dim hourDate As Date = Now
                    If e.Packet.Data.Length > 0 And e.Packet.PacketType = PacketType.Normal Then Date.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), hourDate)
                    mRelayService.Send(TalkingALTALIO_Command.GetHourSales, GetHourSales(hourDate), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns the image for the article named by the UTF-8 payload.
            Case TalkingALTALIO_Command.GetArticleImage
                Try
                    mRelayService.Send(255, "Getting ArticleImage...", e.Packet.Id)
                    mRelayService.Send(TalkingALTALIO_Command.GetArticleImage, GetArticleImage(System.Text.Encoding.UTF8.GetString(e.Packet.Data)), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Webshop status takes no parameters.
            Case TalkingALTALIO_Command.GetWebshopstatus
                Try
                    mRelayService.Send(255, "Getting webshop status...", e.Packet.Id)
                    mRelayService.Send(TalkingALTALIO_Command.GetWebshopstatus, GetWebshopstatus(), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Triggers a download of webshop orders, or reports why it did not run. Each reply
            ' text ends with the machine name, product name and version, so the caller can tell
            ' which installation answered.
            Case TalkingALTALIO_Command.DownloadWebshopOrders
                Try
                    ' Without an activated webshop, only an informational reply under the
                    ' command's own code is sent; no error code is used.
                    If WebShop.IsActivated Then
                        ' Marks this request as important while it runs. The Finally below removes
                        ' the entry on every path, including the exception path.
                        mImportantThreads.TryAdd(e.Packet.Id, "Henter ned webordre...")
                        ' Checks cancellation on the mCancelSource member in scope here. A
                        ' cancelled token throws, and the Catch turns that into a code-0 reply.
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        ' GetQueueGetOrders decides how the request is served: refuse it, queue a
                        ' GetOrders job through UpdateWebShop, or download at once with
                        ' GetOrdersNow.
                        Select Case WebShop.GetQueueGetOrders()
                            Case WebShop.QueueGetOrdersResponse.DoNotExecute
                                mRelayService.Send(TalkingALTALIO_Command.DownloadWebshopOrders, $"Galderel is set up to not respond to these messages ({My.Computer.Name}, {My.Application.Info.ProductName}, {My.Application.Info.Version.ToString})", e.Packet.Id)
                            Case WebShop.QueueGetOrdersResponse.QueueGetOrders
                                WebShop.UpdateWebShop(WebShop.ObjectType.GetOrders, 0)
                                mRelayService.Send(TalkingALTALIO_Command.DownloadWebshopOrders, $"GetOrders added to queue ({My.Computer.Name}, {My.Application.Info.ProductName}, {My.Application.Info.Version.ToString})", e.Packet.Id)
                            Case WebShop.QueueGetOrdersResponse.GetOrders
                                ' GetOrdersNow yields an empty string on success and an
                                ' explanation otherwise, and the explanation is passed back inside
                                ' the reply.
                                Dim response As String = WebShop.GetOrdersNow
                                If response = String.Empty Then
                                    mRelayService.Send(TalkingALTALIO_Command.DownloadWebshopOrders, $"GetOrders successfully executed ({My.Computer.Name}, {My.Application.Info.ProductName}, {My.Application.Info.Version.ToString})", e.Packet.Id)
                                Else
                                    mRelayService.Send(TalkingALTALIO_Command.DownloadWebshopOrders, $"GetOrders did not run: {response} ({My.Computer.Name}, {My.Application.Info.ProductName}, {My.Application.Info.Version.ToString})", e.Packet.Id)
                                End If
                            ' Any other response value sends no reply at all for this request.
                            Case Else
                                'Do nothing, ALTALIO will do its thing
                        End Select
                    Else
                        mRelayService.Send(TalkingALTALIO_Command.DownloadWebshopOrders, $"Webshop not activated ({My.Computer.Name}, {My.Application.Info.ProductName}, {My.Application.Info.Version.ToString})", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    ' TryRemove needs an out variable even though the removed text is not used.
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Turnover for one day, with the same optional date text as GetStatistics.
            Case TalkingALTALIO_Command.GetTurnover
                Try
                    mRelayService.Send(255, "Getting turnover...", e.Packet.Id)
                    Dim dateonly As Date = Now
                    If e.Packet.Data.Length > 0 And e.Packet.PacketType = PacketType.Normal Then Date.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), dateonly)
                    mRelayService.Send(TalkingALTALIO_Command.GetTurnover, GetTurnover(dateonly), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns an invoice as a PDF.
            Case TalkingALTALIO_Command.PrintInvoice
                Try
                    mRelayService.Send(255, "Getting invoice...", e.Packet.Id)
                    Dim invoiceno As Integer = 0
                    ' The invoice number is an Int32 in the first 4 bytes of a Big packet.
                    ' Anything else leaves 0, which is answered with a "must specify" text under
                    ' the PrintInvoice code rather than code 0, so the caller has to tell PDF
                    ' bytes from text.
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then invoiceno = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If invoiceno > 0 Then
                        Dim inv1 As New Order
                        ' Only orders of type 2 are searched, matched on invoice number. A miss is
                        ' also answered as text under the PrintInvoice code.
                        If inv1.Fetch("ordertype=2 and invoiceno=" & invoiceno) Then
                            Dim s As New System.IO.MemoryStream
                            Dim invoice As New PrintInvoice
                            ' CreatePdf builds the document from the order. It is saved into the
                            ' MemoryStream and disposed before the bytes are sent.
                            Dim pdf As C1PdfDocument = invoice.CreatePdf(inv1)
                            pdf.Save(s)
                            pdf.Dispose()
                            mRelayService.Send(TalkingALTALIO_Command.PrintInvoice, s.ToArray, e.Packet.Id)
                        Else
                            mRelayService.Send(TalkingALTALIO_Command.PrintInvoice, "Invoice not found", e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(TalkingALTALIO_Command.PrintInvoice, "You must specify invoice number", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Lists orders that can go into the next invoice journal; takes no parameters.
            Case TalkingALTALIO_Command.GetOrdersReadyForJournal
                Try
                    mRelayService.Send(255, "Getting orders ready for journal...", e.Packet.Id)
                    mRelayService.Send(TalkingALTALIO_Command.GetOrdersReadyForJournal, GetOrdersReadyForJournal(), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Lists cash settlements that can go into the next journal; takes no parameters.
            Case TalkingALTALIO_Command.GetSelvifensReadyForJournal
                Try
                    mRelayService.Send(255, "Getting selvifens ready for journal...", e.Packet.Id)
                    mRelayService.Send(TalkingALTALIO_Command.GetSelvifensReadyForJournal, GetSelvifensReadyForJournal(), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Runs a new invoice journal: lock, calculate, store, then produce the electronic
            ' outputs, reporting each stage.
            Case TalkingALTALIO_Command.PrintInvoiceJournal
                Try
                    ' Marked as important for the whole run; the Finally removes the mark on every
                    ' exit, including the Exit Sub calls inside.
                    mImportantThreads.TryAdd(e.Packet.Id, "Kjører fakturajournal...")
                    mRelayService.Send(255, "Kjøring av fakturajournal er startet...", e.Packet.Id)
                    Dim journalDate As Date = Now
                    ' The journal date is an optional date text in a Normal packet; without one,
                    ' Now is used.
                    If e.Packet.Data.Length > 0 And e.Packet.PacketType = PacketType.Normal Then Date.TryParse(System.Text.Encoding.UTF8.GetString(e.Packet.Data), journalDate)
                    ' Journal runs take the module lock with id 0 for the current user. The Using
                    ' disposes it on every exit path, including the Exit Sub calls below, so a
                    ' failed run does not leave the lock held.
                    Using mylock As New Lock(LockObjectType.[Module], 0, My.User.Name, 60)
                        ' Success runs the journal. Locked reports who holds the lock through
                        ' LockingInfo, and SqlError reports that the database could not be
                        ' reached. Any other LockResult gets no reply.
                        Select Case mylock.Lock
                            Case LockResult.Success
                                ' Cancellation is checked only after the lock is taken, so a
                                ' cancelled request still releases the lock through the Using.
                                mCancelSource.Token.ThrowIfCancellationRequested()
                                Dim journal As New PrintInvoiceJournal
                                ' StatusUpdater forwards each StatusChanged event from the journal
                                ' to the caller under this packet Id, which gives live progress
                                ' during the calculation and the outputs.
                                Dim statusHandler As New StatusUpdater(e.Packet.Id)
                                AddHandler journal.StatusChanged, AddressOf statusHandler.SendStatus
                                Try
                                    ' CalculateVouchers returning False means there are no orders
                                    ' to send. That ends the request with a code-0 text; Exit Sub
                                    ' still runs the outer Finally and disposes the lock.
                                    If Not journal.CalculateVouchers(journalDate, True) Then
                                        mRelayService.Send(0, "Ingen ordre å sende", e.Packet.Id)
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    ' After a failed calculation, PrintNotOk is called before the
                                    ' error is reported, and the full exception text is written to
                                    ' the invoice-journal log.
                                    journal.PrintNotOk()
                                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                                    Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, $"Fakturajournal fra portal.example feilet: {ex.ToString()}", 0D, 0, True, Nothing)
                                    Exit Sub
                                End Try
                                Try
                                    ' PrintOK runs only after a successful calculation, and the
                                    ' electronic outputs run only after PrintOK succeeds. A
                                    ' failure here is logged and ends the request before any file
                                    ' is produced.
                                    journal.PrintOK()
                                    Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Fakturajournal fra portal.example godkjent", 0D, 0, True, Nothing)
                                Catch ex As Exception
                                    mRelayService.Send(0, $"Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler{vbNewLine}{ex.Message}", e.Packet.Id)
                                    Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, $"Fakturajournal fra portal.example feilet ved lagring av ordrene: {ex.ToString()}", 0D, 0, True, Nothing)
                                    Exit Sub
                                End Try
                                ' Each Generate call that returns True adds journal.Message to the
                                ' warnings, and the voucher step can add its help link as an extra
                                ' line. The reply is the warnings joined by line breaks, so an
                                ' empty reply means the run finished without warnings.
                                Dim warnings As New List(Of String)
                                If journal.GenerateElectronicVouchers() Then
                                    warnings.Add(journal.Message)
                                    If Not String.IsNullOrWhiteSpace(journal.HelpUrl) Then warnings.Add($"Link: {journal.HelpUrl}")
                                End If
                                If journal.GenerateElectronicReminders() Then warnings.Add(journal.Message)
                                If journal.GenerateElectronicFactoring() Then warnings.Add(journal.Message)
                                If journal.GenerateDirectDebitFile() Then warnings.Add(journal.Message)
                                mRelayService.Send(TalkingALTALIO_Command.PrintInvoiceJournal, Join(warnings.ToArray, vbNewLine), e.Packet.Id)
                                ' The warnings are also logged, but only when there is at least
                                ' one.
                                If warnings.Count > 0 Then Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, $"Fakturajournal fra portal.example advarsler: {vbNewLine}{Join(warnings.ToArray, vbNewLine)}", 0D, 0, True, Nothing)
                            ' Locked and SqlError both leave the journal untouched and only report
                            ' why it did not run.
                            Case LockResult.Locked
                                mRelayService.Send(0, mylock.LockingInfo & " kjører fakturajournal akkurat nå. Vent litt før du kjører igjen...", e.Packet.Id)
                            Case LockResult.SqlError
                                mRelayService.Send(0, "Kunne ikke låse fakturajournalen på grunn av nettverksproblem. Fikk ikke kontakt med database", e.Packet.Id)
                        End Select
                    End Using
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Recreates the electronic vouchers of an existing invoice journal by number.
            Case TalkingALTALIO_Command.PrintInvoiceJournalCopy
                Try
                    ' Marked as important while it runs; the Finally clears the mark even after
                    ' Exit Select.
                    mImportantThreads.TryAdd(e.Packet.Id, "Kjører kopi av fakturajournal...")
                    Dim journalNo As Integer = 0
                    ' The journal number is an Int32 in the first 4 bytes of a Big packet;
                    ' anything else is refused with a code-0 text.
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then journalNo = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If journalNo > 0 Then
                        mRelayService.Send(255, "Kopi av fakturajournal er startet...", e.Packet.Id)
                        Dim journal As New PrintInvoiceJournal
                        Dim statusHandler As New StatusUpdater(e.Packet.Id)
                        AddHandler journal.StatusChanged, AddressOf statusHandler.SendStatus
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        Try
                            ' The existing journal is recalculated by number, with True as the
                            ' second argument. A copy takes no lock and calls neither PrintOK nor
                            ' PrintNotOk. A failure sends the error and leaves the Select with
                            ' Exit Select, which still runs the Finally.
                            journal.CalculateVouchers(journalNo, True)
                        Catch ex As Exception
                            mRelayService.Send(0, ex.Message, e.Packet.Id)
                            Exit Select
                        End Try
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        Dim warnings As New List(Of String)
                        ' For a copy, only the electronic vouchers are regenerated; reminders,
                        ' factoring and direct debit are not run.
                        If journal.GenerateElectronicVouchers() Then
                            warnings.Add(journal.Message)
                            If Not String.IsNullOrWhiteSpace(journal.HelpUrl) Then warnings.Add($"Link: {journal.HelpUrl}")
                        End If
                        ' As in the journal run, the reply lists the warnings joined by line
                        ' breaks and is empty when there are none.
                        mRelayService.Send(TalkingALTALIO_Command.PrintInvoiceJournalCopy, Join(warnings.ToArray, vbNewLine), e.Packet.Id)
                    Else
                        mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Recreates the electronic vouchers of an existing cash journal by number, in the same
            ' steps as the invoice copy.
            Case TalkingALTALIO_Command.PrintCashJournalCopy
                Try
                    mImportantThreads.TryAdd(e.Packet.Id, "Kjører kopi av kassejournal...")
                    Dim journalNo As Integer = 0
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then journalNo = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If journalNo > 0 Then
                        mRelayService.Send(255, "Kopi av kassejournal er startet...", e.Packet.Id)
                        ' Uses PrintCashJournal, and CalculateVouchers gets False as its second
                        ' argument here, where the invoice copy passes True.
                        Dim journal As New PrintCashJournal
                        Dim statusHandler As New StatusUpdater(e.Packet.Id)
                        AddHandler journal.StatusChanged, AddressOf statusHandler.SendStatus
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        Try
                            journal.CalculateVouchers(journalNo, False)
                        Catch ex As Exception
                            mRelayService.Send(0, ex.Message, e.Packet.Id)
                            Exit Select
                        End Try
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        Dim warnings As New List(Of String)
                        ' As in the invoice copy, only the electronic vouchers are produced, with
                        ' an optional help link among the warnings.
                        If journal.GenerateElectronicVouchers() Then
                            warnings.Add(journal.Message)
                            If Not String.IsNullOrWhiteSpace(journal.HelpUrl) Then warnings.Add($"Link: {journal.HelpUrl}")
                        End If
                        mRelayService.Send(TalkingALTALIO_Command.PrintCashJournalCopy, Join(warnings.ToArray, vbNewLine), e.Packet.Id)
                    Else
                        mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Runs a cash journal for one cash settlement.
            Case TalkingALTALIO_Command.PrintCashJournal
                Try
                    mImportantThreads.TryAdd(e.Packet.Id, "Kjører kassejournal...")
                    Dim journalNo As Integer = 0
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then journalNo = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    ' The number is a cash specification number, taken as an Int32 from the first
                    ' 4 bytes of a Big packet. A missing number and a number with no matching
                    ' SelviFen record get different error texts.
                    If journalNo > 0 Then
                        Dim dtg As New SelviFen
                        ' The SelviFen record is fetched first, so the number sent is checked
                        ' before any lock is requested.
                        If dtg.Fetch("CashSpecificationNO=" & journalNo) Then
                            ' The lock is requested with the same arguments as the invoice-journal
                            ' lock, and the Using releases it on every exit path.
                            Using mylock As New Lock(LockObjectType.[Module], 0, My.User.Name, 60)
                                Select Case mylock.Lock
                                    Case LockResult.Success
                                        mCancelSource.Token.ThrowIfCancellationRequested()
                                        mRelayService.Send(255, "Kjøring av kassejournal er startet...", e.Packet.Id)
                                        Dim journal As New PrintCashJournal
                                        Dim statusHandler As New StatusUpdater(e.Packet.Id)
                                        AddHandler journal.StatusChanged, AddressOf statusHandler.SendStatus
                                        Try
                                            ' Here CalculateVouchers is called as (False, number),
                                            ' while the copy branch passes (number, False). False
                                            ' means there is no cash settlement to send.
                                            If Not journal.CalculateVouchers(False, dtg.CashSpecificationNo) Then
                                                mRelayService.Send(0, "Ingen dagsoppgjør å sende", e.Packet.Id)
                                                Exit Sub
                                            End If
                                        Catch ex As Exception
                                            ' A failed calculation calls PrintNotOk, sends the
                                            ' error and writes the full exception text to the
                                            ' cash-journal log.
                                            journal.PrintNotOk()
                                            mRelayService.Send(0, ex.Message, e.Packet.Id)
                                            Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, $"Kassajournal fra portal.example feilet: {ex.ToString()}", 0D, 0, True, Nothing)
                                            Exit Sub
                                        End Try
                                        Try
                                            ' PrintOK stores the run, and it is logged as
                                            ' approved. A failure here is logged and ends the
                                            ' request before any voucher file is produced.
                                            journal.PrintOK()
                                            Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kassajournal fra portal.example godkjent", 0D, 0, True, Nothing)
                                        Catch ex As Exception
                                            mRelayService.Send(0, $"Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler{vbNewLine}{ex.Message}", e.Packet.Id)
                                            Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, $"Kassajournal fra portal.example feilet ved lagring av ordrene: {ex.ToString()}", 0D, 0, True, Nothing)
                                            Exit Sub
                                        End Try
                                        ' Only electronic vouchers are produced for a cash
                                        ' journal. Their message and help link become the
                                        ' warnings, which are returned joined by line breaks and
                                        ' logged when present.
                                        Dim warnings As New List(Of String)
                                        If journal.GenerateElectronicVouchers() Then
                                            warnings.Add(journal.Message)
                                            If Not String.IsNullOrWhiteSpace(journal.HelpUrl) Then warnings.Add($"Link: {journal.HelpUrl}")
                                        End If
                                        ' The reply goes under PrintCashJournal, and an empty text
                                        ' means no warnings.
                                        mRelayService.Send(TalkingALTALIO_Command.PrintCashJournal, Join(warnings.ToArray, vbNewLine), e.Packet.Id)
                                        If warnings.Count > 0 Then Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, $"Kassajournal fra portal.example advarsler: {vbNewLine}{Join(warnings.ToArray, vbNewLine)}", 0D, 0, True, Nothing)
                                    Case LockResult.Locked
                                        mRelayService.Send(0, mylock.LockingInfo & " kjører kassejournal akkurat nå. Vent litt før du kjører igjen...", e.Packet.Id)
                                    Case LockResult.SqlError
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
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Streams customers changed since a given change-tracking version, one message per
            ' customer.
            Case TalkingALTALIO_Command.GetCustomers
                Try
                    Dim previousVersion As Long
                    ' The previous version is an Int64 in the first 8 bytes of a Big packet, and
                    ' fewer than 8 bytes is refused. A longer Normal packet leaves previousVersion
                    ' at 0.
                    If e.Packet.Data.Length > 7 Then
                        If e.Packet.PacketType = PacketType.Big Then previousVersion = BitConverter.ToInt64(e.Packet.Data, 0)
                    Else
                        mRelayService.Send(0, "Du må angi forrige versjon", e.Packet.Id)
                        Exit Try
                    End If
                    ' A fresh CancellationTokenSource is registered under the packet Id so that a
                    ' TerminateCommand can stop the stream. The Finally removes it again, and the
                    ' Using disposes it.
                    Using mCancelSource As New CancellationTokenSource
                        mCancelSources.TryAdd(e.Packet.Id, mCancelSource)
                        ' The current version is read before the customer query. Changes committed
                        ' while the stream runs therefore fall after the version returned at the
                        ' end and come again next time instead of being lost.
                        Dim currentVersion As Long = GetChangeTrackingCurrentVersion()
                        Dim customers As List(Of Customer)
                        ' If previousVersion is older than the oldest version SQL Server still
                        ' tracks for Customers, the change set would be incomplete, so every
                        ' customer is sent; otherwise only those in CHANGETABLE since
                        ' previousVersion. With a minimum of 500, a client at 420 gets everything
                        ' and one at 620 only later changes. "status=status" leaves out rows whose
                        ' status is NULL.
                        If previousVersion < GetChangeTrackingMinValidVersion("Customers") Then
                            customers = Customer.GetList("status=status")
                        Else
                            customers = Customer.GetList("status=status and CustomerId in (select CustomerId from CHANGETABLE(CHANGES Customers, " & previousVersion & ") As C)")
                        End If
                        ' Cancellation is checked before each customer, so a terminate stops the
                        ' stream between two messages; the exception it throws becomes a code-0
                        ' reply.
                        For Each cust As Customer In customers
                            mCancelSource.Token.ThrowIfCancellationRequested()
                            ' Each customer is serialized by Customer.ToByteArray. When Send
                            ' returns False the branch ends at once, without the closing version
                            ' message.
                            If Not mRelayService.Send(TalkingALTALIO_Command.GetCustomers, Customer.ToByteArray(cust), e.Packet.Id) Then Exit Select
                        Next
                        ' The closing message is the current version as text. The client keeps it
                        ' and sends it back as previousVersion next time.
                        mRelayService.Send(TalkingALTALIO_Command.GetCustomers, currentVersion.ToString, e.Packet.Id)

                    End Using
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As CancellationTokenSource = Nothing
                    mCancelSources.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Looks up stock per size, colour and location for one article, found by EAN or
            ' article number.
            Case TalkingALTALIO_Command.GetArticleStockByEan
                Try
                    Dim parameters As String
                    ' Only Normal packets are accepted. The payload is tab-separated: field 0 is
                    ' the article number and field 1 a comma-separated list of EAN codes.
                    If e.Packet.PacketType = PacketType.Normal Then
                        parameters = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                    Else
                        mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                        Exit Try
                    End If
                    ' A payload without a tab has no field 1, throws at params(1) and is answered
                    ' with the exception text.
                    Dim params As String() = parameters.Split({ControlChars.Tab})
                    Dim results As New List(Of ArticleStockLookupDetail)
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        Using cmd As New SqlCommand("", con)
                            Dim hitType As ArticleStockLookupDetail.HitTypeEnum = ArticleStockLookupDetail.HitTypeEnum.Ean
                            Dim articleId As Integer = 0
                            con.Open()
                            ' The EAN lookup is tried first, with a WHERE clause built by
                            ' EanNo.GetGTIN13WhereClause from all codes sent. HitType stays Ean
                            ' for a hit here.
                            If Not String.IsNullOrWhiteSpace(params(1)) Then
                                'Look for article with ean nummer
                                cmd.CommandText = "Select ArticleID from EanNos where " & EanNo.GetGTIN13WhereClause(New List(Of String)(params(1).Split(","c)))
                                ' ExecuteScalar returns Nothing when no row matches, and
                                ' CInt(Nothing) is 0, which sends the lookup on to the
                                ' article-number fallback.
                                articleId = CInt(cmd.ExecuteScalar())
                            End If
                            ' The fallback searches by article number with a parameter, and a hit
                            ' there is marked HitTypeEnum.No.
                            If articleId = 0 Then
                                'Look for article with article no
                                cmd.Parameters.AddWithValue("ArticleNo", params(0))
                                cmd.CommandText = "Select ArticleID from articles where ArticleNo=@ArticleNo"
                                articleId = CInt(cmd.ExecuteScalar())
                                hitType = ArticleStockLookupDetail.HitTypeEnum.No
                            End If
                            ' When neither lookup finds the article, a single placeholder row with
                            ' the shop name and phone is returned instead of an error.
                            If articleId = 0 Then
                                results.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, "IKKE FUNNET!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                            Else
                                ' The same command object is reused, so the ArticleNo parameter
                                ' may still be present; the stock query only refers to @articleid.
                                cmd.Parameters.AddWithValue("ArticleID", articleId)
                                ' Stock per size/colour and location is incoming purchase lines
                                ' (linetype 2) minus outgoing order lines (linetype 0 or 3) of the
                                ' order types listed, skipping locations flagged
                                ' ExemptAvailability. Discontinued size/colours are kept only
                                ' while their sum is nonzero. E.g. 10 received and 3 sold of one
                                ' size/colour at one location gives a row with 7.
                                cmd.CommandText = "select Sizes.Name, Colors.Name, Locations.Name, sum([Count]), Articles.Name, Articles.StockControl " &
                                                  "from articles " &
                                                  "left join " &
                                                  "(Select SizeColorID, purchaseorderlines.LocationID, [count] from purchaseorderlines left join locations on purchaseorderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and linetype=2 and articleid=@articleid union all " &
                                                  "select SizeColorID, OrderLines.LocationID, -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (OrderType=0 or OrderType=1 or OrderType=3 or (OrderType=2 and InvoiceNo>0) or (OrderType=2 and (InvoiceNo is null or InvoiceNo=0) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or LineType=3) and articleid=@articleid) as p on articles.articleid=@articleid " &
                                                  "left join Sizecolors on SizeColors.SizeColorID=p.SizeColorID " &
                                                  "left join Sizes on Sizes.SizeID=SizeColors.SizeID " &
                                                  "left join Colors on Colors.ColorID=SizeColors.ColorID " &
                                                  "left join Locations on Locations.LocationID=p.LocationID " &
                                                  "where articles.articleid=@articleid " &
                                                  "group by Sizes.Name, Sizes.Code, Colors.Name, Colors.Code, Locations.Name, Articles.Name, Articles.StockControl, SizeColors.Discontinued " &
                                                  "having SizeColors.Discontinued=0 or SizeColors.Discontinued is null or sum([Count])<>0 " &
                                                  "order by Sizes.Code, Sizes.Name, Colors.Code, Colors.Name, Locations.Name"
                                ' Each result row describes one size/colour at one location, in
                                ' the sort order given by the query.
                                Dim reader As SqlDataReader = cmd.ExecuteReader
                                If reader.HasRows Then
                                    While reader.Read
                                        ' Column 5 is Articles.StockControl. An article without
                                        ' stock control gets one row saying so, and reading stops
                                        ' after that first row.
                                        If reader(5) = 0 Then
                                            results.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, PELLANOR.ObjectBase.IsNull(reader(4), String.Empty), "Ikke lagerstyrt", "Ikke lagerstyrt", "Ikke lagerstyrt", 0, hitType))
                                            Exit While
                                        Else
                                            ' Columns map as 0 size, 1 colour, 2 location, 3
                                            ' summed count and 4 article name. NULL values become
                                            ' empty text or 0.
                                            results.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, PELLANOR.ObjectBase.IsNull(reader(4), String.Empty), PELLANOR.ObjectBase.IsNull(reader(2), String.Empty), PELLANOR.ObjectBase.IsNull(reader(0), String.Empty), PELLANOR.ObjectBase.IsNull(reader(1), String.Empty), PELLANOR.ObjectBase.IsNull(reader(3), 0), hitType))
                                        End If
                                    End While
                                Else
                                    ' An article that was found but has no result rows gets a
                                    ' single lookup-failed row, carrying the hit type of the
                                    ' search.
                                    results.Add(New ArticleStockLookupDetail(Setup.SharedName, Setup.SharedPhone, "Oppslag feilet!", "", "", "", 0, hitType))
                                End If
                            End If
                        End Using
                    End Using
                    ' All rows go back in one message, serialized by
                    ' ArticleStockLookupDetail.ToByteArray.
                    mRelayService.Send(TalkingALTALIO_Command.GetArticleStockByEan, ArticleStockLookupDetail.ToByteArray(results.ToArray), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Lists parked orders; takes no parameters.
            Case TalkingALTALIO_Command.GetParkedOrdersList
                Try
                    mRelayService.Send(255, "Getting parked ordres list...", e.Packet.Id)

                    mRelayService.Send(TalkingALTALIO_Command.GetParkedOrdersList, GetParkedOrdersList(), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Tells the caller whether a command is available on this installation.
            Case TalkingALTALIO_Command.IsCommandActivated
                Try
                    Dim command As Byte
                    ' The first data byte is the command to check. The answer is a single byte: 1
                    ' when available, 0 when not.
                    If e.Packet.Data.Length > 0 Then
                        command = e.Packet.Data(0)
                        Dim activated As Boolean
                        Select Case command
                            ' Commands in this list are available. Entries written as
                            ' If(condition, command, 0) count only when their condition holds and
                            ' contribute 0 otherwise. Webshop download needs neither the webshop
                            ' nor the machine group to block web order download, and the
                            ' waiter-app posting and printing commands need the machine group's
                            ' ALTALIOMobileGroup below 99.
                            Case TalkingALTALIO_Command.ExtendedSQL,
                                 TalkingALTALIO_Command.GetStatistics,
                                 TalkingALTALIO_Command.GetSystemInfo,
                                 TalkingALTALIO_Command.GetNegativeArticles,
                                 TalkingALTALIO_Command.GetArticleGroupStatistics,
                                 TalkingALTALIO_Command.GetArticleStatistics,
                                 TalkingALTALIO_Command.GetTurnoverSinceDateTime,
                                 TalkingALTALIO_Command.GetArticle,
                                 TalkingALTALIO_Command.GetMunicipalitySales,
                                 TalkingALTALIO_Command.GetRegionSales,
                                 TalkingALTALIO_Command.GetHourSales,
                                 TalkingALTALIO_Command.GetArticleImage,
                                 TalkingALTALIO_Command.GetWebshopstatus,
                                 If(Not (WebShop.GetDoNotDownloadWeborders() OrElse SelviFenGroup.MachineDtg.MachineGroup.DoNotDownloadWebOrders), TalkingALTALIO_Command.DownloadWebshopOrders, 0),
                                 TalkingALTALIO_Command.GetTurnover,
                                 TalkingALTALIO_Command.PrintInvoice,
                                 TalkingALTALIO_Command.GetOrdersReadyForJournal,
                                 TalkingALTALIO_Command.GetSelvifensReadyForJournal,
                                 TalkingALTALIO_Command.PrintInvoiceJournal,
                                 TalkingALTALIO_Command.PrintCashJournalCopy,
                                 TalkingALTALIO_Command.PrintInvoiceJournalCopy,
                                 TalkingALTALIO_Command.PrintCashJournal,
                                 TalkingALTALIO_Command.GetCustomers,
                                 TalkingALTALIO_Command.GetArticleStockByEan,
                                 TalkingALTALIO_Command.GetParkedOrdersList,
                                 TalkingALTALIO_Command.IsCommandActivated,
                                 TalkingALTALIO_Command.SetEmailAddress,
                                 TalkingALTALIO_Command.SetAdminEmailAddress,
                                 TalkingALTALIO_Command.DownloadArticles,
                                 TalkingALTALIO_Command.SendExtendedSQL,
                                 TalkingALTALIO_Command.SendHandheldOrder,
                                 TalkingALTALIO_Command.GetHandheldOrderExistsByDeviceId,
                                 TalkingALTALIO_Command.GetReceipt,
                                 TalkingALTALIO_Command.GetOrderStatus,
                                 TalkingALTALIO_Command.SettleWithMobilePayment,
                                 TalkingALTALIO_Command.GetButtonMaps,
                                 TalkingALTALIO_Command.GetFavourites,
                                 TalkingALTALIO_Command.AddFavourite,
                                 TalkingALTALIO_Command.RemoveFavourite,
                                 TalkingALTALIO_Command.GetBasicData,
                                 TalkingALTALIO_Command.GetOpenOrders,
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PostOrder, 0),
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PostPayment, 0),
                                 TalkingALTALIO_Command.GetSettings,
                                 TalkingALTALIO_Command.GetReceipt2,
                                 TalkingALTALIO_Command.PrintCashJournal2,
                                 TalkingALTALIO_Command.PrintSelvifensCopy,
                                 TalkingALTALIO_Command.GetReceiptHtml,
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PrintMessage, 0),
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PrintReceipt, 0),
                                 TalkingALTALIO_Command.GetBasicData2,
                                 TalkingALTALIO_Command.GetOpenOrders2,
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PostOrder2, 0),
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PostPayment2, 0),
                                 TalkingALTALIO_Command.GetSettings2,
                                 TalkingALTALIO_Command.GetReceipt3,
                                 TalkingALTALIO_Command.GetReceiptHtml2,
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PrintMessage2, 0),
                                 If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 99, TalkingALTALIO_Command.PrintReceipt2, 0)
                                activated = True
                            Case Else
                                ' Any other byte is available only when it equals
                                ' ALTALIOMobileGroup + 100 for a group from 1 to 9, so group 3
                                ' makes command 103 available. For groups outside 1 to 9 the byte
                                ' is compared with 0.
                                activated = command = If(SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup > 0 AndAlso SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup < 10, SelviFenGroup.MachineDtg.MachineGroup.ALTALIOMobileGroup + 100, 0)
                        End Select
                        If activated Then
                            mRelayService.Send(TalkingALTALIO_Command.IsCommandActivated, New Byte() {1}, e.Packet.Id)
                        Else
                            ' New Byte(0) {} is a one-element array holding 0, so the reply is
                            ' always exactly one byte.
                            mRelayService.Send(TalkingALTALIO_Command.IsCommandActivated, New Byte(0) {}, e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(0, "You must specify command to check", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Stores the shop's email address.
            Case TalkingALTALIO_Command.SetEmailAddress
                Try
                    Dim email As String
                    If e.Packet.PacketType = PacketType.Normal Then
                        email = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                    Else
                        mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(email) Then
                        mRelayService.Send(0, "No email specified", e.Packet.Id)
                        Exit Try
                    End If
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        ' Only Normal packets with non-blank text get this far. The UPDATE has no
                        ' WHERE clause, so every row of setup gets the new address.
                        Using cmd As New SqlCommand("Update setup set email=@email", con)
                            cmd.Parameters.AddWithValue("email", email)
                            con.Open()
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    mRelayService.Send(TalkingALTALIO_Command.SetEmailAddress, "Email updated", e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Stores the admin email address, with the same packet and text checks as
            ' SetEmailAddress.
            Case TalkingALTALIO_Command.SetAdminEmailAddress
                Try
                    Dim email As String
                    If e.Packet.PacketType = PacketType.Normal Then
                        email = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                    Else
                        mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(email) Then
                        mRelayService.Send(0, "No email specified", e.Packet.Id)
                        Exit Try
                    End If
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        ' Like SetEmailAddress, this updates every row, here the adminemail column
                        ' of setupui.
                        Using cmd As New SqlCommand("Update setupui set adminemail=@email", con)
                            cmd.Parameters.AddWithValue("email", email)
                            con.Open()
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    mRelayService.Send(TalkingALTALIO_Command.SetAdminEmailAddress, "Email updated", e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns all articles changed since a change-tracking version, as one serialized
            ' block.
            Case TalkingALTALIO_Command.DownloadArticles
                Try
                    Dim previousVersion As Long
                    ' Same version layout as GetCustomers: an Int64 in the first 8 bytes of a Big
                    ' packet, and fewer than 8 bytes is refused.
                    If e.Packet.Data.Length > 7 Then
                        If e.Packet.PacketType = PacketType.Big Then previousVersion = BitConverter.ToInt64(e.Packet.Data, 0)
                    Else
                        mRelayService.Send(0, "Du må angi forrige versjon", e.Packet.Id)
                        Exit Try
                    End If
                    Using mCancelSource As New CancellationTokenSource
                        mCancelSources.TryAdd(e.Packet.Id, mCancelSource)
                        ' The token is registered under the packet Id and handed to
                        ' ArticleSerializer together with the version. Unlike customers, the
                        ' result is sent as one message.
                        Dim articleSerializer As New ArticleSerializer(previousVersion, mCancelSource.Token)
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        ' Cancellation is checked again after serializing, so a terminate that
                        ' came during serialization suppresses the reply and yields a code-0 text.
                        mRelayService.Send(TalkingALTALIO_Command.DownloadArticles, articleSerializer.ToByteArray, e.Packet.Id)
                    End Using
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As CancellationTokenSource = Nothing
                    mCancelSources.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Runs a decrypted query and returns its rows as JSON.
            Case TalkingALTALIO_Command.SendExtendedSQL
                Dim sql As String
                Try
                    sql = PELLANOR.Encrypting.Decrypt(System.Text.Encoding.UTF8.GetString(e.Packet.Data), "<encryption-key>")
                Catch ex As Exception
                    mRelayService.Send(0, "Ugyldig kommando", e.Packet.Id)
                    Exit Sub
                End Try
                ' The same decryption and word check as ExtendedSQL, with the same error texts.
                If sql.ToLower.Contains("delete") OrElse sql.ToLower.Contains("update") Then
                    mRelayService.Send(0, "Ulovlig kommando", e.Packet.Id)
                    Exit Sub
                End If

                Try
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        ' Unlike ExtendedSQL, the SQL runs unchanged, with no XML suffix.
                        Using cmd As New SqlCommand(sql, con)
                            con.Open()
                            Using dt As New DataTable
                                dt.Load(cmd.ExecuteReader)
                                ' The rows are loaded into a DataTable and serialized by Json.NET
                                ' as an array of row objects. The reply goes under the ExtendedSQL
                                ' code, not SendExtendedSQL.
                                mRelayService.Send(TalkingALTALIO_Command.ExtendedSQL, Newtonsoft.Json.JsonConvert.SerializeObject(dt), e.Packet.Id)
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
                ' Leaving the Sub here has the same effect as reaching the end of the Select.
                Exit Sub
            ' Stores a stock order from a handheld device.
            Case TalkingALTALIO_Command.SendHandheldOrder
                Try
                    mImportantThreads.TryAdd(e.Packet.Id, "Mottar håndholdt ordre...")
                    ' Only Big packets are accepted; the payload is a protobuf-net
                    ' OrderSerializer.
                    If e.Packet.PacketType = PacketType.Big Then
                        Dim handheldOrder As OrderSerializer
                        Using ms As New MemoryStream(e.Packet.Data)
                            handheldOrder = Serializer.Deserialize(Of OrderSerializer)(ms)
                        End Using
                        Using con As New SqlConnection(Database.CurrentDatabase)
                            con.Open()
                            ' The header and all lines are written in one transaction, committed
                            ' only after every line has been inserted. An exit before Commit
                            ' leaves it uncommitted, and disposing the connection rolls it back,
                            ' so no partial order is kept.
                            Dim tr As SqlTransaction = con.BeginTransaction
                            Dim HandHeldStockOrderId As Integer
                            ' OUTPUT inserted.HandheldStockOrderId makes ExecuteScalar return the
                            ' new key, which every line then refers to. A missing DateTime
                            ' (Nothing) becomes Now, missing texts become empty strings, and
                            ' Status is always Ready. DeviceId is filled from UniqueOrderId.
                            Using cmd As New SqlCommand("Insert into HandheldStockOrders (EmployeeID, OrderType, DateTime, Comment, DeviceFriendlyName, Status, DeviceId) output inserted.HandheldStockOrderId values (@EmployeeID, @OrderType, @DateTime, @Comment, @DeviceFriendlyName, @Status, @DeviceId)", con, tr)
                                cmd.Parameters.AddWithValue("EmployeeID", handheldOrder.EmployeeId)
                                cmd.Parameters.AddWithValue("OrderType", handheldOrder.OrderType)
                                cmd.Parameters.AddWithValue("DateTime", If(handheldOrder.DateTime = Nothing, Now, handheldOrder.DateTime))
                                cmd.Parameters.AddWithValue("Comment", If(handheldOrder.Comment, String.Empty))
                                cmd.Parameters.AddWithValue("DeviceFriendlyName", If(handheldOrder.DeviceFriendlyName, String.Empty))
                                cmd.Parameters.AddWithValue("Status", HandHeldStockOrderStatusEnum.Ready)
                                cmd.Parameters.AddWithValue("DeviceId", If(handheldOrder.UniqueOrderId, String.Empty))
                                HandHeldStockOrderId = cmd.ExecuteScalar
                            End Using
                            ' The line command is prepared once with typed parameters, and only
                            ' the values change from line to line.
                            Using cmd As New SqlCommand("Insert into HandheldStockOrderLines (HandheldStockOrderId, ArticleId, SizeColorId, Count, DateTime) values (@HandheldStockOrderId, @ArticleId, @SizeColorId, @Count, @DateTime)", con, tr)
                                cmd.Parameters.AddWithValue("HandheldStockOrderId", HandHeldStockOrderId)
                                cmd.Parameters.Add("ArticleId", SqlDbType.Int)
                                cmd.Parameters.Add("SizeColorId", SqlDbType.Int)
                                cmd.Parameters.Add("Count", SqlDbType.Decimal)
                                cmd.Parameters.Add("DateTime", SqlDbType.SmallDateTime)
                                For Each handheldOrderLine As OrderLineSerializer In handheldOrder.OrderLines
                                    cmd.Parameters("ArticleId").Value = handheldOrderLine.ArticleId
                                    cmd.Parameters("SizeColorId").Value = ObjectBase.IsNullIDDB(Nothing, handheldOrderLine.SizeColorId)
                                    cmd.Parameters("Count").Value = handheldOrderLine.Count
                                    cmd.Parameters("DateTime").Value = If(handheldOrderLine.DateTime = Nothing, Now, handheldOrderLine.DateTime)
                                    Try
                                        cmd.ExecuteNonQuery()
                                    Catch ex As SqlException
                                        ' Only this SQL error gets a structured reply: a protobuf
                                        ' ErrorInfo with a user message, the SQL message, and the
                                        ' failing line as JSON under FailedLines. Exit Select
                                        ' skips Commit. Other SQL errors are rethrown to the outer
                                        ' Catch.
                                        If ex.Number = 547 Then
                                            'Foreign key violation
                                            ' Build the "error object"
                                            Dim errInfo As New RelayServer.ErrorInfo
                                            errInfo.Message = "Kunne ikke lagre data"
                                            errInfo.DeveloperMessage = ex.Message
                                            errInfo.Data.Add("FailedLines", Newtonsoft.Json.JsonConvert.SerializeObject(New List(Of RelayServer.OrderLineSerializer)(New RelayServer.OrderLineSerializer() {handheldOrderLine})))

                                            ' Send to client as protobuf
                                            Using ms As New MemoryStream()
                                                Serializer.Serialize(ms, errInfo)
                                                mRelayService.Send(0, ms.ToArray(), e.Packet.Id)
                                                Exit Select
                                            End Using
                                        Else
                                            Throw
                                        End If
                                    Catch ex As Exception
                                        Throw
                                    End Try
                                Next
                            End Using
                            tr.Commit()
                        End Using
                        ' The success text is sent only after Commit, so the caller never gets it
                        ' for an order that was rolled back.
                        mRelayService.Send(TalkingALTALIO_Command.SendHandheldOrder, "Order saved", e.Packet.Id)
                    Else
                        mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                        Exit Try
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Tells a device whether an order with its unique id has already been stored.
            Case TalkingALTALIO_Command.GetHandheldOrderExistsByDeviceId
                Try
                    Dim parameters As String
                    If e.Packet.PacketType = PacketType.Normal Then
                        parameters = System.Text.Encoding.UTF8.GetString(e.Packet.Data)
                    Else
                        mRelayService.Send(0, "Wrong packet type", e.Packet.Id)
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(parameters) Then
                        mRelayService.Send(0, "UniqueOrderId empty", e.Packet.Id)
                        Exit Try
                    End If
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        ' DeviceId is the column where SendHandheldOrder stores UniqueOrderId, so
                        ' a device can check whether an earlier send arrived before it sends
                        ' again.
                        Using cmd As New SqlCommand("select case when exists (select * from HandheldStockOrders where DeviceId=@UniqueOrderId) then 1 else 0 end", con)
                            cmd.Parameters.AddWithValue("UniqueOrderId", parameters)
                            con.Open()
                            ' BitConverter.GetBytes of a Boolean gives one byte, 1 or 0.
                            mRelayService.Send(TalkingALTALIO_Command.GetHandheldOrderExistsByDeviceId, BitConverter.GetBytes(CBool(cmd.ExecuteScalar)), e.Packet.Id)
                        End Using
                    End Using
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns a cash receipt as a PDF.
            Case TalkingALTALIO_Command.GetReceipt
                Try
                    mRelayService.Send(255, "Getting receipt...", e.Packet.Id)
                    Dim orderid As Integer = 0
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then orderid = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If orderid > 0 Then
                        Dim neworder As New Order
                        ' The order id is an Int32 from the first 4 bytes of a Big packet, and
                        ' only orders of type 0 or 1 are found. A miss and a missing id are
                        ' answered as text under GetReceipt, not code 0.
                        If neworder.Fetch("ordertype in (0,1) and orderid=" & orderid) Then
                            Using s As New System.IO.MemoryStream
                                Dim cashReceipt As New PrintCashOrder
                                cashReceipt.Order = neworder
                                ' The PDF is laid out for the shared cash printer and saved into
                                ' memory before sending. Both the stream and the document are
                                ' disposed.
                                Using pdf As C1PdfDocument = cashReceipt.GetCashOrderPdf(Setup.SharedCashPrinter)
                                    pdf.Save(s)
                                    mRelayService.Send(TalkingALTALIO_Command.GetReceipt, s.ToArray, e.Packet.Id)
                                End Using
                            End Using
                        Else
                            mRelayService.Send(TalkingALTALIO_Command.GetReceipt, "Cashorder not found", e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(TalkingALTALIO_Command.GetReceipt, "You must specify order number", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns an order's status as JSON.
            Case TalkingALTALIO_Command.GetOrderStatus
                Try
                    mRelayService.Send(255, "Getting order status...", e.Packet.Id)
                    Dim orderid As Integer = 0
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then orderid = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If orderid > 0 Then
                        Dim neworder As New Order
                        If neworder.Fetch("ordertype in (0,1) and orderid=" & orderid) Then
                            ' Takes the same id layout and order types as GetReceipt, but misses
                            ' are reported under code 0.
                            Dim o As New OrderStatus(neworder)
                            mRelayService.Send(TalkingALTALIO_Command.GetOrderStatus, Newtonsoft.Json.JsonConvert.SerializeObject(o), e.Packet.Id)
                        Else
                            mRelayService.Send(0, "Cashorder not found", e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(0, "You must specify order number", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Charges a parked order through mobile payment and, once paid, turns it into a signed
            ' cash order, refunding the payment when that cannot be completed.
            Case TalkingALTALIO_Command.SettleWithMobilePayment
                Try
                    ' Marked as important while it runs. The wait below can last up to 10 minutes,
                    ' and a refund can add another 10.
                    mImportantThreads.TryAdd(e.Packet.Id, "Venter på svar fra Vipps angående betaling...")
                    mRelayService.Send(255, "Getting order status...", e.Packet.Id)
                    ' The request is JSON in UTF-8. A body that deserializes to Nothing makes
                    ' request.OrderId throw, and the exception text is returned.
                    Dim request As RelayServer.PaymentRequest = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RelayServer.PaymentRequest)(System.Text.Encoding.UTF8.GetString(e.Packet.Data))
                    If request.OrderId > 0 Then
                        ' An order that can not be loaded comes back with ID 0. Only parked orders
                        ' (OrderType.None) can be settled; cash orders, invoiced credit orders and
                        ' every other type are refused with their reason.
                        Dim o As New Order(request.OrderId)
                        If o.ID = 0 Then
                            mRelayService.Send(0, "Order not found", e.Packet.Id)
                        ElseIf o.OrderType = OrderType.Cash Then
                            mRelayService.Send(0, "Order is allready settled", e.Packet.Id)
                        ElseIf o.OrderType = OrderType.Credit AndAlso o.InvoiceNo <> 0 Then
                            mRelayService.Send(0, "Order is allready invoiced", e.Packet.Id)
                        ElseIf o.OrderType <> OrderType.None Then
                            mRelayService.Send(0, $"Cannot settle this ordertype ({o.OrderType})", e.Packet.Id)
                        Else
                            Dim paramForCallback As New ClassForAsynchPayment
                            paramForCallback.packet = e.Packet
                            ' Negative tips are clamped to 0. A TotalAmount of 0 means order
                            ' amount plus tip, so an order of 250 with a tip of 20 is charged 270.
                            If request.Tip < 0 Then request.Tip = 0
                            If request.TotalAmount = 0 Then request.TotalAmount = o.Amount + request.Tip
                            ' The payment client is built from the stored mobile-payment
                            ' credentials, with an id made of the licence number and the machine
                            ' group id joined by a dash.
                            paramForCallback.Vipps = New MobilePayment.Vipps(SetupMobilePayment.GetVippsClientId,
                                                                             SetupMobilePayment.GetVippsClientSecret,
                                                                             SetupMobilePayment.GetVippsSubscriptionKey,
                                                                             SetupMobilePayment.GetVippsMerchantSerialNumber,
                                                                             True,
                                                                             Setup.SharedLicenceNo & "-" & SelviFenGroup.MachineDtg.ID)
                            ' PaymentInfoReceived and PaymentFinished are handled by
                            ' paramForCallback. The wait loop below blocks on ResetEvent and then
                            ' reads paramForCallback.Result.
                            AddHandler paramForCallback.Vipps.PaymentInfoReceived, AddressOf paramForCallback.VippsPaymentInfoReceived
                            paramForCallback.ResetEvent = New AutoResetEvent(False)
                            AddHandler paramForCallback.Vipps.PaymentFinished, AddressOf paramForCallback.VippsPaymentFinished
                            mCancelSource.Token.ThrowIfCancellationRequested()

                            ' The receipt is used late-bound through Object. All amounts sent are
                            ' in hundredths, so 199.50 becomes 19950.
                            Dim vippsReceipt As Object = New MobilePayment.Receipt()
                            vippsReceipt.bottomLine.totalAmount = o.Amount * 100
                            vippsReceipt.bottomLine.totalTax = o.VatAmount * 100
                            Dim totalDiscount As Integer = 0
                            For Each line As OrderLine In o.OrderLines
                                Dim orderLineMM As New MobilePayment.OrderLine()
                                orderLineMM.id = line.ID
                                orderLineMM.name = line.Description
                                orderLineMM.totalAmount = Convert.ToInt32(line.Amount * 100)
                                orderLineMM.totalAmountExcludingTax = Convert.ToInt32(line.NetAmount * 100)
                                orderLineMM.totalTaxAmount = Convert.ToInt32(line.VatAmount * 100)
                                orderLineMM.taxPercentage = Convert.ToInt32(line.VatPercentage)
                                ' Return lines (negative count) are sent with a positive quantity
                                ' and a positive unit price, while the line totals keep their
                                ' sign.
                                If line.Count < 0 Then
                                    ' The quantity is formatted with at most three decimals in
                                    ' invariant culture: 1.5 gives "1.5", 2 gives "2", 0.3333
                                    ' gives "0.333".
                                    orderLineMM.unitInfo.quantity = (line.Count * -1).ToString("0.###", System.Globalization.NumberFormatInfo.InvariantInfo)
                                    orderLineMM.unitInfo.unitPrice = Convert.ToInt32(line.Price * -100)
                                Else
                                    orderLineMM.unitInfo.quantity = (line.Count).ToString("0.###", System.Globalization.NumberFormatInfo.InvariantInfo)
                                    orderLineMM.unitInfo.unitPrice = Convert.ToInt32(line.Price * 100)
                                End If
                                ' The discount is list value minus line amount: 3 × 40.00 sold for
                                ' 100.00 gives (120 − 100) × 100 = 2000. The receipt total
                                ' discount is set only when the sum over all lines is nonzero.
                                orderLineMM.discount = Convert.ToInt32((line.Count * line.Price - line.Amount) * 100)
                                totalDiscount += orderLineMM.discount
                                vippsReceipt.bottomLine.orderLines.Add(orderLineMM)
                            Next
                            If totalDiscount <> 0 Then
                                vippsReceipt.bottomLine.totalDiscount = totalDiscount
                            End If
                            ' StartPayment gets the total, a URL whose code2 value is an encrypted
                            ' token of licence number, server/database name and order id separated
                            ' by tabs, and the receipt. False means the payment could not be
                            ' started.
                            If paramForCallback.Vipps.StartPayment(request.TotalAmount,
                                                                   "http://pos.example/SettleOrder.aspx?code2=" & PELLANOR.Encrypting.EncryptAsUrlToken(Setup.SharedLicenceNo & vbTab & Database.GetServerAndDbName & vbTab & o.ID, "<encryption-key>"),
                                                                   Nothing,
                                                                   vippsReceipt) Then
                                ' Waits in 3-second slices so the loop can react. After 10 minutes
                                ' it stops waiting, and a cancellation request calls AbortPayment
                                ' while the wait goes on until the event fires or the time runs
                                ' out.
                                Dim t As Date = Now
                                Do Until paramForCallback.ResetEvent.WaitOne(3000)
                                    If Now - t > TimeSpan.FromMinutes(10) Then Exit Do
                                    If mCancelSource.IsCancellationRequested Then paramForCallback.Vipps.AbortPayment()
                                Loop
                                ' Anything other than a Result with PaymentResult.Success,
                                ' including no Result after the timeout, is reported as an aborted
                                ' payment.
                                If paramForCallback.Result IsNot Nothing AndAlso paramForCallback.Result.Result = PaymentResult.Success Then
                                    'Payment received
                                    'We will now set the order to cash
                                    o.CashPayments.Add(New CashPayment(-13, o, paramForCallback.Result.Amount, paramForCallback.Result.TransactionId, 0, request.Tip, Nothing, 0))
                                    ' Payment type -13 records the mobile payment with the amount
                                    ' and transaction id the provider returned, plus the tip.
                                    ' toPay then subtracts each payment's amount less its tip from
                                    ' the order amount rounded to 2 decimals.
                                    Dim rounded As Decimal = Decimal.Round(o.Amount, 2, MidpointRounding.AwayFromZero)
                                    Dim toPay As Decimal = rounded
                                    For Each payment As CashPayment In o.CashPayments
                                        'Never count tips to pay, but include surcharge
                                        toPay -= (payment.Amount - payment.Tip)
                                    Next
                                    Dim smallestPayment As Decimal
                                    ' toPay is rounded to a whole number of SmallestCoin. With the
                                    ' same sign as the order amount, halves round away from zero:
                                    ' with SmallestCoin 1, 0.40 gives 0 and 0.50 gives 1. With the
                                    ' opposite sign (overpaid), RoundMidpointTowardsZero is used
                                    ' instead. smallestPayment is what is still owed, and the rest
                                    ' becomes roundingDifference.
                                    If Math.Sign(toPay) <> Math.Sign(rounded) Then
                                        smallestPayment = RoundMidpointTowardsZero(toPay / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
                                    Else
                                        smallestPayment = Decimal.Round(toPay / RegionalInfo.SmallestCoin, 0, MidpointRounding.AwayFromZero) * RegionalInfo.SmallestCoin
                                    End If
                                    Dim roundingDifference As Decimal = toPay - smallestPayment
                                    ' Still owing after the mobile payment: the order with the new
                                    ' payment is saved, and the payment is refunded only if that
                                    ' save fails. Either way the caller gets a code-0 reply.
                                    If smallestPayment > 0 Then
                                        'Not fully payed
                                        'This should not happen. Return mobile payment if this is the case
                                        Try
                                            'We try to save the order
                                            o.AcceptChanges()
                                        Catch ex As Exception
                                            'Start refund
                                            paramForCallback.Vipps.StartRefund(paramForCallback.Result.TransactionId)
                                            ' The refund reuses ResetEvent and Result and waits up
                                            ' to 600000 ms, which is 10 minutes, for its outcome.
                                            paramForCallback.ResetEvent.WaitOne(600000)
                                            If paramForCallback.Result IsNot Nothing AndAlso paramForCallback.Result.Result = PaymentResult.Success Then
                                                mRelayService.Send(0, $"Could not save order. The payment is refunded ({ex.Message})", e.Packet.Id)
                                            Else
                                                mRelayService.Send(0, $"Could not save order and could not refund the payment. Contact the staff ({ex.Message} )", e.Packet.Id)
                                            End If
                                            Exit Select
                                        End Try
                                        mRelayService.Send(0, $"Order not fully setteled. Missing {smallestPayment.ToString("n")}", e.Packet.Id)
                                    Else
                                        ' A nonzero rounding remainder is booked as a payment of
                                        ' type -9, so the unpaid amount left is exactly
                                        ' smallestPayment; e.g. 0.40 left with SmallestCoin 1
                                        ' becomes a -9 payment of 0.40.
                                        If roundingDifference <> 0 Then o.CashPayments.Add(New CashPayment(-9, roundingDifference, o))
                                        Try
                                            o.SetOrderType(OrderType.Cash)
                                            o.InvoiceDate = DateTime.Now
                                            o.DueDate = DateTime.Now
                                            ' An order whose machine group is unused or an admin
                                            ' group is moved to an active group (Status=1) if
                                            ' Fetch finds one. Otherwise it goes to the group with
                                            ' the fixed machine id set here, which is created as
                                            ' an in-use employee group with zero change and
                                            ' balance when it does not exist.
                                            If o.SelviFenGroup.MachineType = MachineType.NotInUse Or o.SelviFenGroup.MachineType = MachineType.Admin Then
                                                If Not o.SelviFenGroup.Fetch("Status=1") Then
                                                    'No active
                                                    o.SelviFenGroup.SetMachineId("Vipps")
                                                    If o.SelviFenGroup.ID = 0 Then
                                                        'Create new dtg
                                                        o.SelviFenGroup.Name = "Vippsoppgjør ved bord"
                                                        o.SelviFenGroup.Change = 0
                                                        o.SelviFenGroup.CashBalance = 0
                                                        o.SelviFenGroup.SetMachineType(MachineType.Employee)
                                                        o.SelviFenGroup.SetStatus(SelviFenGroupStatus.InUse)
                                                        o.SelviFenGroup.AcceptChanges()
                                                    End If
                                                End If
                                            End If
                                            'We try to save the order
                                            o.Save()
                                            ' Signing happens after the save. On failure the order
                                            ' is reverted to parked and saved, the mobile payment
                                            ' is refunded, and the reply tells whether the refund
                                            ' succeeded.
                                            If Not SignatureLog.GenerateSignature(o) Then
                                                'Clean up and reverse actions on order
                                                o.SetOrderType(OrderType.None)
                                                o.InvoiceDate = Nothing
                                                o.DueDate = Nothing
                                                Try
                                                    'Try to save cancellation
                                                    o.Save()
                                                    mRelayService.Send(0, "Could not sign the order", e.Packet.Id)
                                                Catch ex As Exception
                                                    mRelayService.Send(0, $"Could not reverse order from cash to parked after signature failed. Inform the staff ({ex.Message})", e.Packet.Id)
                                                End Try
                                                'Start refund
                                                paramForCallback.Vipps.StartRefund(paramForCallback.Result.TransactionId)
                                                paramForCallback.ResetEvent.WaitOne(600000)
                                                If paramForCallback.Result IsNot Nothing Then
                                                    If paramForCallback.Result.Result = PaymentResult.Success Then
                                                        mRelayService.Send(0, "Could not sign the order. The payment is refunded.", e.Packet.Id)
                                                    Else
                                                        mRelayService.Send(0, $"Could not sign the order and could not refund the payment. Contact the staff ({paramForCallback.Result.Message})", e.Packet.Id)
                                                    End If
                                                Else
                                                    mRelayService.Send(0, "Could not sign the order and could not refund the payment. Contact the staff.", e.Packet.Id)
                                                End If
                                            Else
                                                ' Receipts are printed on the shared cash printer,
                                                ' honouring the do-not-print setting. A print
                                                ' failure is ignored and the settlement still counts
                                                ' as done.
                                                Dim receipts As New PrintCashOrder With {.Order = o}
                                                Try
                                                    receipts.Print(Setup.SharedCashPrinter, SetupPrinting.SharedDoNotPrintReceipt)
                                                Catch ex As Exception 'We could not print reciepts, but has to do this
                                                End Try
                                                ' Success is an empty reply under
                                                ' SettleWithMobilePayment.
                                                mRelayService.Send(TalkingALTALIO_Command.SettleWithMobilePayment, String.Empty, e.Packet.Id)
                                            End If
                                        Catch ex As Exception
                                            'Start refund
                                            paramForCallback.Vipps.StartRefund(paramForCallback.Result.TransactionId)
                                            ' Any exception while settling after the payment was
                                            ' taken leads to a refund attempt, with the same
                                            ' 10-minute wait and refund-dependent reply.
                                            paramForCallback.ResetEvent.WaitOne(600000)
                                            If paramForCallback.Result IsNot Nothing AndAlso paramForCallback.Result.Result = PaymentResult.Success Then
                                                mRelayService.Send(0, $"Could not save order. The payment is refunded ({ex.Message})", e.Packet.Id)
                                            Else
                                                mRelayService.Send(0, $"Could not save order and could not refund the payment. Contact the staff ({ex.Message} )", e.Packet.Id)
                                            End If
                                        End Try
                                    End If

                                Else
                                    mRelayService.Send(0, "Betaling avbrutt", e.Packet.Id)
                                End If
                            Else
                                mRelayService.Send(0, "Kunne ikke starte mobilbetaling", e.Packet.Id)
                            End If
                        End If
                    Else
                        mRelayService.Send(0, "You must specify order number", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' These three commands match a Case but do nothing and send no reply, unlike an
            ' unknown command.
            Case TalkingALTALIO_Command.RefundPayment
            Case TalkingALTALIO_Command.CancelOrder
            Case TalkingALTALIO_Command.CancelOrderCheckStatus

            ' Loads every button map, then attaches the buttons by ButtonMapID in a second query.
            ' Buttons with no map id or an unknown map are skipped, and NULL texts become
            ' placeholders. A map without buttons keeps MapButtons as Nothing, which
            ' NullValueHandling.Ignore leaves out of the JSON.
            Case TalkingALTALIO_Command.GetButtonMaps
                Try
                    Dim buttonmaps As New Dictionary(Of Integer, ButtonMap)
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        Using cmd As New SqlCommand("Select ButtonMapID, isnull(Text, '* mangler navn *') from ButtonMaps", con)
                            con.Open()
                            Using dr As SqlDataReader = cmd.ExecuteReader()
                                Do While dr.Read
                                    'Create new buttonmap
                                    Dim newButtonMap As New ButtonMap With {
                                                .Id = dr.GetInt32(0),
                                                .Name = dr.GetString(1)
                                    }
                                    buttonmaps.Add(newButtonMap.Id, newButtonMap)
                                Loop
                            End Using
                        End Using
                    End Using
                    'Get buttons
                    If buttonmaps.Count > 0 Then
                        Using con As New SqlConnection(Database.CurrentDatabase)
                            Using cmd As New SqlCommand("Select MapButtonID, ButtonMapID, isnull(Text, '* mangler navn *'), isnull(Value, '') from MapButtons", con)
                                con.Open()
                                Using dr As SqlDataReader = cmd.ExecuteReader()
                                    Do While dr.Read
                                        If Not dr.IsDBNull(1) Then
                                            Dim foundMap As ButtonMap = Nothing
                                            If buttonmaps.TryGetValue(dr.GetInt32(1), foundMap) Then
                                                'Create new MapButton and add it to the list
                                                If foundMap.MapButtons Is Nothing Then foundMap.MapButtons = New List(Of MapButton)
                                                Dim newMapButton As New MapButton With {
                                                    .Id = dr.GetInt32(0),
                                                    .Name = dr.GetString(2),
                                                    .Value = dr.GetString(3)
                                                }
                                                foundMap.MapButtons.Add(newMapButton)
                                            End If
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using
                    End If
                    mRelayService.Send(TalkingALTALIO_Command.GetButtonMaps, Newtonsoft.Json.JsonConvert.SerializeObject(buttonmaps.Values, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            Case TalkingALTALIO_Command.GetFavourites
                Try
                    Dim favourites As SmartList(Of FavouriteArticle)
                    ' With at least 4 bytes in a Big packet the list is filtered on that employee
                    ' id; otherwise the SmartList is built with True, whatever set that yields.
                    If e.Packet.Data.Length > 3 AndAlso e.Packet.PacketType = PacketType.Big Then
                        favourites = New SmartList(Of FavouriteArticle)("EmployeeID=" & BitConverter.ToInt32(e.Packet.Data, 0))
                    Else
                        favourites = New SmartList(Of FavouriteArticle)(True)
                    End If
                    Dim favourites2 As New List(Of WaiterApp.Models.FavouriteArticle)
                    For Each favourite As FavouriteArticle In favourites
                        favourites2.Add(New WaiterApp.Models.FavouriteArticle With {
                            .Id = favourite.ID,
                            .EmployeeId = favourite.Employee.ID,
                            .ArticleId = favourite.Article.ID
                        })
                    Next
                    mRelayService.Send(TalkingALTALIO_Command.GetFavourites, Newtonsoft.Json.JsonConvert.SerializeObject(favourites2, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Adding is idempotent: a favourite for the same employee and article is created only
            ' when none exists, and the reply is empty either way.
            Case TalkingALTALIO_Command.AddFavourite
                Try
                    Dim f As WaiterApp.Models.FavouriteArticle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WaiterApp.Models.FavouriteArticle)(System.Text.Encoding.UTF8.GetString(e.Packet.Data))
                    Dim f2 As New FavouriteArticle()
                    If Not f2.Fetch($"EmployeeID={f.EmployeeId} and ArticleId={f.ArticleId}") Then
                        f2.Employee.ID = f.EmployeeId
                        f2.Article.ID = f.ArticleId
                        f2.AcceptChanges()
                    End If
                    mRelayService.Send(TalkingALTALIO_Command.AddFavourite, String.Empty, e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            Case TalkingALTALIO_Command.RemoveFavourite
                Try
                    ' Removing a favourite that does not exist is not an error; the reply is empty
                    ' either way.
                    Dim f As WaiterApp.Models.FavouriteArticle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WaiterApp.Models.FavouriteArticle)(System.Text.Encoding.UTF8.GetString(e.Packet.Data))
                    Dim f2 As New FavouriteArticle()
                    If f2.Fetch($"EmployeeID={f.EmployeeId} and ArticleId={f.ArticleId}") Then
                        f2.DeleteFromDb()
                    End If
                    mRelayService.Send(TalkingALTALIO_Command.RemoveFavourite, String.Empty, e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Matches but does nothing and sends no reply.
            Case TalkingALTALIO_Command.GetGlobalData

            ' Ping packets only need to reach this side and get no reply.
            Case TalkingALTALIO_Command.PingRelayServer
                Exit Sub
            ' Both versions build the same BasicData snapshot for the waiter app and reply under
            ' GetBasicData. It holds machine groups, the take-away flag, employees, article
            ' groups, order-line rules, articles with sizes, barcodes and alternatives, and the
            ' menus.
            Case TalkingALTALIO_Command.GetBasicData, TalkingALTALIO_Command.GetBasicData2
                Try
                    Dim basicInfo As New WaiterApp.Models.BasicData

                    'Get machine groups
                    Dim machines As New Dictionary(Of Integer, MachineGroup)
                    ' Machine groups are collected once per group ID from the selvifen groups with
                    ' MachineType below 5.
                    For Each dtg As SelviFenGroup In New SmartList(Of SelviFenGroup)("MachineType<5")
                        If Not machines.ContainsKey(dtg.MachineGroup.ID) Then
                            machines.Add(dtg.MachineGroup.ID, dtg.MachineGroup)
                        End If
                    Next
                    For Each machine As MachineGroup In machines.Values
                        ' Groups with ALTALIOMobileGroup below 99 are listed under that number.
                        ' Groups sharing a number are joined with "/", e.g. "Bar" and "Terrace" on
                        ' number 2 give "Bar/Terrace"; a blank existing name is replaced instead.
                        If machine.ALTALIOMobileGroup < 99 Then
                            If basicInfo.MachineGroupsInUse.ContainsKey(machine.ALTALIOMobileGroup) Then
                                If String.IsNullOrWhiteSpace(basicInfo.MachineGroupsInUse(machine.ALTALIOMobileGroup)) Then
                                    basicInfo.MachineGroupsInUse(machine.ALTALIOMobileGroup) = machine.Name
                                Else
                                    basicInfo.MachineGroupsInUse(machine.ALTALIOMobileGroup) &= "/" & machine.Name
                                End If
                            Else
                                basicInfo.MachineGroupsInUse.Add(machine.ALTALIOMobileGroup, machine.Name)
                            End If
                        End If
                    Next

                    'Enable / Disable TakeAway
                    Dim machineSetting As New Setup
                    ' The take-away flag follows the setup's ShowReducedVatButton setting.
                    basicInfo.TakeAwaySupported = machineSetting.ShowReducedVatButton

                    'Get employees
                    basicInfo.Employees = New List(Of WaiterApp.Models.Employee)
                    ' Employees with EmploymentStatus NULL or 0 are sent with a Base64 SHA-256
                    ' hash of the UTF-8 password instead of the password, plus their rights flags.
                    ' The hasher is created once for the whole list.
                    Using hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create
                        For Each e1 As Employee In New SmartList(Of Employee)("EmploymentStatus is null or EmploymentStatus=0")
                            basicInfo.Employees.Add(New WaiterApp.Models.Employee With {
                                .Id = e1.ID,
                                .Name = e1.Name,
                                .PasswordHash = Convert.ToBase64String(hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(e1.Password))),
                                .Active = e1.Active,
                                .Rights = New WaiterApp.Models.EmployeeRights With {
                                    .CanChangeDiscount = e1.CanChangeDiscount,
                                    .CanChangePrice = e1.CanChangePrice,
                                    .DenyDelete = e1.DenyDelete,
                                    .DenyOpen = e1.DenyOpen,
                                    .DenyReturn = e1.DenyReturn
                                }
                            })
                        Next
                    End Using


                    'Get groups, maingroups
                    Dim articleGroups As New SmartList(Of MainGroup)(True)
                    ' articlegrp maps main group id to name; the top-100 menu further down uses it
                    ' to name its groups.
                    Dim articlegrp As New Dictionary(Of Integer, String)
                    If articleGroups.Count > 0 Then
                        basicInfo.ArticleGroup1s = New List(Of WaiterApp.Models.ArticleGroup1)
                        For Each mainGrp As MainGroup In articleGroups
                            articlegrp.Add(mainGrp.ID, mainGrp.Name)
                            Dim waMainGroup As New WaiterApp.Models.ArticleGroup1 With {
                                .Id = mainGrp.ID,
                                .Name = mainGrp.Name
                            }
                            If mainGrp.Alternatives.Count > 0 Then
                                waMainGroup.Alternatives = New List(Of WaiterApp.Models.Alternative)
                                For Each maingroupalternative As ArticleGroupAlternative In mainGrp.Alternatives
                                    ' Main group alternatives get ids prefixed with 1 by
                                    ' Tools.PrependId, and article alternatives with 2. One id
                                    ' field can thus name either kind, and PostOrder splits them
                                    ' again with GetPrependedValueAndId.
                                    waMainGroup.Alternatives.Add(New WaiterApp.Models.Alternative With {
                                        .Id = Tools.PrependId(1, maingroupalternative.ID),
                                        .Name = maingroupalternative.Alternative,
                                        .PriceAdjustment = maingroupalternative.PriceChange
                                    })
                                Next
                            End If
                            basicInfo.ArticleGroup1s.Add(waMainGroup)
                        Next
                    End If

                    'Get ArticleGroup2s
                    Dim articleGroups2 As New SmartList(Of ArticleGroup2)(True)
                    If articleGroups2.Count > 0 Then
                        'Fill articleGroup2s
                        basicInfo.ArticleGroup2s = New List(Of WaiterApp.Models.ArticleGroup2)
                        For Each group2 As ArticleGroup2 In articleGroups2
                            basicInfo.ArticleGroup2s.Add(New WaiterApp.Models.ArticleGroup2 With {
                                .Id = group2.ID,
                                .Name = group2.Name
                            })
                        Next
                    End If

                    'Get ArticleGroup3s
                    Dim articleGroups3 As New SmartList(Of ArticleGroup3)(True)
                    If articleGroups3.Count > 0 Then
                        'Fill articleGroup3s
                        basicInfo.ArticleGroup3s = New List(Of WaiterApp.Models.ArticleGroup3)
                        For Each group3 As ArticleGroup3 In articleGroups3
                            basicInfo.ArticleGroup3s.Add(New WaiterApp.Models.ArticleGroup3 With {
                                .Id = group3.ID,
                                .Name = group3.Name
                            })
                        Next
                    End If

                    'Get OrderLineRules
                    Dim orderlineRules As New SmartList(Of OrderLineRule)(True)
                    If orderlineRules.Count > 0 Then
                        'Fill orderlinerules
                        basicInfo.OrderLineRules = New List(Of WaiterApp.Models.OrderLineRule)
                        For Each lineRule As OrderLineRule In orderlineRules
                            basicInfo.OrderLineRules.Add(New WaiterApp.Models.OrderLineRule With {
                                    .Id = lineRule.ID,
                                    .Name = lineRule.Name,
                                    .SortOrder = lineRule.SortOrder
                                })
                        Next
                    End If

                    'Get articles
                    Dim articles As New Dictionary(Of Integer, WaiterApp.Models.Article)
                    ' Articles are indexed both by id and by ArticleNo: favourites refer to
                    ' articles by ArticleNo, everything else by id. A duplicate ArticleNo makes
                    ' Add throw.
                    Dim articlesByArticleNo As New Dictionary(Of String, WaiterApp.Models.Article)
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        con.Open()
                        ' Articles with Status below 3 or NULL are read. Their OrderLineRuleId
                        ' comes from the article's ArticleGroup2 through the left join.
                        Using cmd As New SqlCommand("Select Articles.ArticleId, Articles.ArticleNo, Articles.Name, Articles.SalesPrice, Articles.AutoAlternatives, Articles.MainGroupID, Articles.ArticleGroup2ID, Articles.ArticleGroup3ID, Articles.PostingGroupId, Articles.AlternativePrice2, Articles.DoNotAskForPrice, ArticleGroup2s.OrderLineRuleId, isnull(Articles.Status,0) from Articles left join ArticleGroup2s on Articles.ArticleGroup2Id=ArticleGroup2s.ArticleGroup2Id where Articles.status<3 or Articles.status is null", con)
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                If reader.HasRows Then
                                    basicInfo.Articles = New List(Of WaiterApp.Models.Article)
                                    Try
                                        ' The posting groups are cached for the loop so that
                                        ' lookups by PostingGroupId hit memory, and the Finally
                                        ' clears the cache. An exception while reading ends the
                                        ' loop and keeps the articles added so far.
                                        Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                                        While reader.Read
                                            Dim newWaiterAppArticle As New WaiterApp.Models.Article
                                            newWaiterAppArticle.Id = reader.GetInt32(0)
                                            newWaiterAppArticle.ArticleNo = reader.GetString(1)
                                            newWaiterAppArticle.Name = reader.GetString(2)
                                            Dim postGroup As PostingGroup = Cache(Of PostingGroup).GetID(reader.GetInt32(8))
                                            ' Price is SalesPrice converted through the posting
                                            ' group's VAT, rounded to 2 decimals with halves away
                                            ' from zero.
                                            newWaiterAppArticle.Price = Math.Round(postGroup.ToVatPrice(reader.GetDecimal(3), True, False, VatBase.SalesAmount, 0D), 2, MidpointRounding.AwayFromZero)
                                            ' With an alternative VAT defined, AlternativeVatPrice
                                            ' uses AlternativePrice2 when it is set and nonzero,
                                            ' otherwise SalesPrice; both go through the
                                            ' alternative-VAT conversion.
                                            If postGroup.AlternativeVatDefined() Then
                                                If Not reader.IsDBNull(9) AndAlso Not reader.GetDecimal(9) = 0 Then
                                                    'Use alternativeVatPrice23
                                                    newWaiterAppArticle.AlternativeVatPrice = Math.Round(postGroup.ToVatPrice(reader.GetDecimal(9), True, True, VatBase.SalesAmount, 0D), 2, MidpointRounding.AwayFromZero)
                                                Else
                                                    newWaiterAppArticle.AlternativeVatPrice = Math.Round(postGroup.ToVatPrice(reader.GetDecimal(3), True, True, VatBase.SalesAmount, 0D), 2, MidpointRounding.AwayFromZero)
                                                End If
                                            End If
                                            newWaiterAppArticle.AutoShowAlternatives = reader.GetBoolean(4)
                                            If Not reader.IsDBNull(5) Then
                                                newWaiterAppArticle.ArticleGroup1Id = reader.GetInt32(5)
                                            End If
                                            If Not reader.IsDBNull(6) Then
                                                newWaiterAppArticle.ArticleGroup2Id = reader.GetInt32(6)
                                            End If
                                            If Not reader.IsDBNull(7) Then
                                                newWaiterAppArticle.ArticleGroup3Id = reader.GetInt32(7)
                                            End If
                                            newWaiterAppArticle.DoNotAskForPrice = Not reader.IsDBNull(10) AndAlso reader.GetBoolean(10)
                                            If Not reader.IsDBNull(11) Then
                                                newWaiterAppArticle.OrderLineRuleId = reader.GetInt32(11)
                                            End If
                                            newWaiterAppArticle.Status = reader.GetInt32(12)
                                            articles.Add(newWaiterAppArticle.Id, newWaiterAppArticle)
                                            articlesByArticleNo.Add(newWaiterAppArticle.ArticleNo, newWaiterAppArticle)
                                            basicInfo.Articles.Add(newWaiterAppArticle)
                                        End While
                                    Catch ex As Exception
                                    Finally
                                        Cache(Of PostingGroup).ClearCache()
                                    End Try
                                End If
                            End Using

                            'Add sizeColors
                            cmd.CommandText = "select SizeColorId, Sizes.Name, Colors.Name, SizeColors.ArticleID from SizeColors inner join Articles on SizeColors.ArticleID=Articles.ArticleID and Articles.UseSizeColor=1 and (Articles.Status=0 or Articles.Status is null) left join Sizes on SizeColors.SizeId=Sizes.SizeId left join Colors on SizeColors.ColorId=Colors.ColorId"
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                Dim newArticle As WaiterApp.Models.Article
                                While reader.Read
                                    If articles.TryGetValue(reader.GetInt32(3), newArticle) Then
                                        Dim newSizeColor As New WaiterApp.Models.SizeColor
                                        newSizeColor.Id = reader.GetInt32(0)
                                        If reader.IsDBNull(1) Then
                                            newSizeColor.Name = reader.GetString(2)
                                        Else
                                            If reader.IsDBNull(2) Then
                                                newSizeColor.Name = reader.GetString(1)
                                            Else
                                                newSizeColor.Name = reader.GetString(2) & " " & reader.GetString(1)
                                            End If
                                        End If
                                        If newArticle.SizeColors Is Nothing Then newArticle.SizeColors = New List(Of WaiterApp.Models.SizeColor)
                                        newArticle.SizeColors.Add(newSizeColor)
                                    End If
                                End While
                            End Using
                            'Add eannos to the articles and the sizecolors
                            cmd.CommandText = "select ArticleId, SizeColorId, EanNo from EanNos"
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                Dim newArticle As WaiterApp.Models.Article
                                While reader.Read
                                    If Not reader.IsDBNull(2) Then
                                        If articles.TryGetValue(reader.GetInt32(0), newArticle) Then
                                            If reader.IsDBNull(1) OrElse newArticle.SizeColors Is Nothing Then
                                                'This eanno is registered on the article
                                                If newArticle.Barcodes Is Nothing Then newArticle.Barcodes = New List(Of WaiterApp.Models.Barcode)
                                                newArticle.Barcodes.Add(New WaiterApp.Models.Barcode With {
                                                .Code = reader.GetString(2)
                                            })
                                            Else
                                                'This eanno is registered on the sizecolor
                                                For Each modelSizeColor As WaiterApp.Models.SizeColor In newArticle.SizeColors
                                                    If modelSizeColor.Id = reader.GetInt32(1) Then
                                                        If modelSizeColor.Barcodes Is Nothing Then
                                                            modelSizeColor.Barcodes = New List(Of WaiterApp.Models.Barcode)
                                                        End If
                                                        modelSizeColor.Barcodes.Add(New WaiterApp.Models.Barcode With {.Code = reader.GetString(2)})
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End While
                            End Using

                            'Get alternatives
                            cmd.CommandText = "Select ArticleAlternativeID, Alternative, PriceChange, ArticleID from ArticleAlternatives"
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                Dim newArticle As WaiterApp.Models.Article
                                While reader.Read
                                    If articles.TryGetValue(reader.GetInt32(3), newArticle) Then
                                        If newArticle.Alternatives Is Nothing Then newArticle.Alternatives = New List(Of WaiterApp.Models.Alternative)
                                        newArticle.Alternatives.Add(New WaiterApp.Models.Alternative With {
                                                .Id = Tools.PrependId(2, reader.GetInt32(0)),
                                                .Name = reader.GetString(1),
                                                .PriceAdjustment = reader.GetDecimal(2)
                                        })
                                    End If
                                End While
                            End Using
                        End Using
                    End Using

                    'Get favourites
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        Using cmd As New SqlCommand("if exists (select * from Favourites where GroupID=21 and page>0) Select Page, Line, Position, Command, Text, isnull(color, -1), isnull(width, 1) * isnull(height, 1), 21 from Favourites where GroupID=21 and page>0 order by page, line, position else Select Page, Line, Position, Command, Text, isnull(color, -1), isnull(width, 1) * isnull(height, 1), 0 from Favourites where (GroupID=0 or GroupID is null) and page>0 order by page, line, position", con)
                            con.Open()
                            Dim menuGroupsPerGroupId As New Dictionary(Of Integer, WaiterApp.Models.MenuGroup)
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                While reader.Read
                                    Dim newMenuGroup As WaiterApp.Models.MenuGroup = Nothing
                                    ' Menu groups are keyed by page, and a page's rows arrive
                                    ' together because of the ORDER BY.
                                    If Not menuGroupsPerGroupId.TryGetValue(reader.GetInt32(0), newMenuGroup) Then
                                        newMenuGroup = New WaiterApp.Models.MenuGroup With {
                                            .Id = reader.GetInt32(0),
                                            .SortOrder = reader.GetInt32(0)
                                        }
                                        menuGroupsPerGroupId.Add(newMenuGroup.Id, newMenuGroup)
                                    End If
                                    If reader.GetInt32(2) = 0 Then
                                        newMenuGroup.Name = reader.GetString(4)
                                    Else
                                        Dim menuArticle As WaiterApp.Models.Article
                                        If articlesByArticleNo.TryGetValue(reader.GetString(3), menuArticle) Then
                                            If newMenuGroup.Articles Is Nothing Then newMenuGroup.Articles = New List(Of WaiterApp.Models.MenuGroupArticle)
                                            newMenuGroup.Articles.Add(New WaiterApp.Models.MenuGroupArticle With {
                                                .Id = menuArticle.Id,
                                                .Color = reader.GetInt32(5),
                                                .Size = reader.GetInt32(6),
                                                .SortOrder = (reader.GetInt32(1) * 10 + reader.GetInt32(2)).ToString
                                            })
                                        End If
                                    End If
                                End While
                            End Using
                            'Clean from empty menues
                            If menuGroupsPerGroupId.Count > 0 Then
                                ' The keys are copied to an array first, because removing from a
                                ' Dictionary while enumerating its Keys throws. Pages with no
                                ' matched article are dropped, and nameless ones get a default
                                ' name with their page number.
                                For Each groupId As Integer In menuGroupsPerGroupId.Keys.ToArray
                                    If menuGroupsPerGroupId(groupId).Articles Is Nothing Then
                                        menuGroupsPerGroupId.Remove(groupId)
                                    End If
                                Next
                                For Each kvp As KeyValuePair(Of Integer, WaiterApp.Models.MenuGroup) In menuGroupsPerGroupId
                                    If String.IsNullOrWhiteSpace(kvp.Value.Name) Then kvp.Value.Name = "Favoritter " & kvp.Value.Id
                                Next
                                basicInfo.MenuGroups = New List(Of WaiterApp.Models.MenuGroup)(menuGroupsPerGroupId.Values)
                            End If
                        End Using
                    End Using
                    Using con As New SqlConnection(Database.CurrentDatabase)
                        ' The second pass reads the favourites of every group and builds one menu
                        ' per GroupID with that group's pages as menu groups, using the same row
                        ' rules as the first pass.
                        Using cmd As New SqlCommand("Select Page, Line, Position, Command, Text, isnull(color, -1), isnull(width, 1) * isnull(height, 1), isnull(GroupID,0) from Favourites where page>0 order by isnull(GroupID,0), page, line, position", con)
                            con.Open()
                            Dim menusPerMenuId As New Dictionary(Of Integer, Dictionary(Of Integer, WaiterApp.Models.MenuGroup))
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                While reader.Read
                                    'Create the menu
                                    Dim menuGroupsPerMenuId As Dictionary(Of Integer, WaiterApp.Models.MenuGroup) = Nothing
                                    If Not menusPerMenuId.TryGetValue(reader.GetInt32(7), menuGroupsPerMenuId) Then
                                        menuGroupsPerMenuId = New Dictionary(Of Integer, WaiterApp.Models.MenuGroup)
                                        menusPerMenuId.Add(reader.GetInt32(7), menuGroupsPerMenuId)
                                    End If
                                    'Create the menugroup
                                    Dim newMenuGroup As WaiterApp.Models.MenuGroup = Nothing
                                    If Not menuGroupsPerMenuId.TryGetValue(reader.GetInt32(0), newMenuGroup) Then
                                        newMenuGroup = New WaiterApp.Models.MenuGroup With {
                                            .Id = reader.GetInt32(0),
                                            .SortOrder = reader.GetInt32(0)
                                        }
                                        menuGroupsPerMenuId.Add(newMenuGroup.Id, newMenuGroup)
                                    End If
                                    If reader.GetInt32(2) = 0 Then
                                        newMenuGroup.Name = reader.GetString(4)
                                    Else
                                        Dim menuArticle As WaiterApp.Models.Article
                                        If articlesByArticleNo.TryGetValue(reader.GetString(3), menuArticle) Then
                                            If newMenuGroup.Articles Is Nothing Then newMenuGroup.Articles = New List(Of WaiterApp.Models.MenuGroupArticle)
                                            newMenuGroup.Articles.Add(New WaiterApp.Models.MenuGroupArticle With {
                                                .Id = menuArticle.Id,
                                                .Color = reader.GetInt32(5),
                                                .Size = reader.GetInt32(6),
                                                .SortOrder = (reader.GetInt32(1) * 10 + reader.GetInt32(2)).ToString
                                            })
                                        End If
                                    End If
                                End While
                            End Using
                            'Add top 100 menu
                            cmd.CommandText = "select top 100 articleid from orderlines where (linetype=0 or linetype=3) and OrderLineDate>dateadd(day, -28, getdate()) group by articleid order by sum(orderlines.count) desc, max(orderlines.orderlinedate) desc"
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                If reader.HasRows Then
                                    Dim newMenu As New Dictionary(Of Integer, WaiterApp.Models.MenuGroup)
                                    menusPerMenuId.Add(999, newMenu)
                                    Dim i As Integer = 1
                                    While reader.Read
                                        Dim topArticle As WaiterApp.Models.Article
                                        If articles.TryGetValue(reader.GetInt32(0), topArticle) Then
                                            Dim articleGroup As WaiterApp.Models.MenuGroup
                                            If Not newMenu.TryGetValue(topArticle.ArticleGroup1Id.GetValueOrDefault, articleGroup) Then
                                                articleGroup = New WaiterApp.Models.MenuGroup With {
                                                    .Id = topArticle.ArticleGroup1Id.GetValueOrDefault,
                                                    .SortOrder = topArticle.ArticleGroup1Id.GetValueOrDefault
                                                }
                                                newMenu.Add(articleGroup.Id, articleGroup)
                                                Dim name As String
                                                If articlegrp.TryGetValue(topArticle.ArticleGroup1Id.GetValueOrDefault, name) Then
                                                    articleGroup.Name = name
                                                Else
                                                    articleGroup.Name = "* Uten gruppe *"
                                                End If
                                            End If
                                            If articleGroup.Articles Is Nothing Then articleGroup.Articles = New List(Of WaiterApp.Models.MenuGroupArticle)
                                            ' SortOrder is the article's rank among all matched
                                            ' top articles, so one group can hold ranks 1 and 3
                                            ' while another holds 2.
                                            articleGroup.Articles.Add(New WaiterApp.Models.MenuGroupArticle With {
                                            .Id = topArticle.Id,
                                            .Color = 0,
                                            .Size = 1,
                                            .SortOrder = i
                                        })
                                            i += 1 'Count all articles and not only those with article groups
                                        End If
                                    End While
                                End If
                            End Using
                            'Finally add menus to basicdata
                            If menusPerMenuId.Count > 0 Then
                                basicInfo.Menus = New List(Of WaiterApp.Models.Menu)
                                For Each kvp As KeyValuePair(Of Integer, Dictionary(Of Integer, WaiterApp.Models.MenuGroup)) In menusPerMenuId
                                    Dim waMenu As New WaiterApp.Models.Menu With {
                                        .Id = kvp.Key,
                                        .SortOrder = kvp.Key
                                    }
                                    ' Menu ids 0, 21 and 999 get fixed names, and any other id is
                                    ' named after its group number.
                                    If waMenu.Id = 0 Then
                                        waMenu.Name = "Standard"
                                    ElseIf waMenu.Id = 21 Then
                                        waMenu.Name = "ServitørApp"
                                    ElseIf waMenu.Id = 999 Then
                                        waMenu.Name = "100 mest solgte varer"
                                    Else
                                        waMenu.Name = "Gruppe " & waMenu.Id
                                    End If
                                    ' Keys are copied to an array so empty groups can be removed
                                    ' while looping. Nameless groups get the default favourites
                                    ' name.
                                    For Each nokey As Integer In kvp.Value.Keys.ToArray
                                        If kvp.Value.Item(nokey).Articles Is Nothing Then
                                            'Remove empty groups
                                            kvp.Value.Remove(nokey)
                                        End If
                                    Next
                                    For Each kvp2 As KeyValuePair(Of Integer, WaiterApp.Models.MenuGroup) In kvp.Value
                                        If String.IsNullOrWhiteSpace(kvp2.Value.Name) Then
                                            kvp2.Value.Name = "Favoritter " & kvp2.Value.Id
                                        End If
                                    Next
                                    ' A menu left without groups is not sent.
                                    If kvp.Value.Count > 0 Then
                                        waMenu.MenuGroups = New List(Of WaiterApp.Models.MenuGroup)(kvp.Value.Values)
                                        'Add this menu to the basicdata
                                        basicInfo.Menus.Add(waMenu)
                                    End If
                                Next
                            End If
                        End Using
                    End Using
                    ' The reply goes under GetBasicData for both request codes, and null fields
                    ' are left out of the JSON.
                    mRelayService.Send(TalkingALTALIO_Command.GetBasicData, Newtonsoft.Json.JsonConvert.SerializeObject(basicInfo, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns orders as waiter-app models, filtered by an optional JSON order.
            Case TalkingALTALIO_Command.GetOpenOrders, TalkingALTALIO_Command.GetOpenOrders2
                Try
                    Dim whereClauseList As New List(Of String)
                    If e.Packet.Data.Length > 0 Then
                        Dim post As WaiterApp.Models.Order = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WaiterApp.Models.Order)(System.Text.Encoding.UTF8.GetString(e.Packet.Data))
                        ' A positive Id below Integer.MaxValue filters on OrderId. An OrderType of
                        ' 0 or more filters on that type, a negative one drops the type filter,
                        ' and a missing one means parked orders (type 0). E.g. {Id: 5, OrderType:
                        ' -1} gives "OrderId=5".
                        If post.Id IsNot Nothing AndAlso post.Id > 0 AndAlso post.Id < Integer.MaxValue Then
                            whereClauseList.Add($"OrderId={post.Id}")
                        End If
                        If post.OrderType IsNot Nothing Then
                            If post.OrderType >= 0 Then
                                whereClauseList.Add($"OrderType={post.OrderType}")
                            End If
                        Else
                            whereClauseList.Add("OrderType=0")
                        End If
                        If Not String.IsNullOrWhiteSpace(post.ExternalRef) Then
                            ' ExternalRef matches orders linked through ExternalReferences with
                            ' reference type 7. Single quotes are doubled so the value stays
                            ' inside the SQL literal.
                            whereClauseList.Add($"OrderId in (Select ObjectId from ExternalReferences where referencetype=7 and reference='{post.ExternalRef.Replace("'", "''")}')")
                        End If
                        If Not String.IsNullOrWhiteSpace(post.Reference) Then
                            ' Reference matches exactly or on its leading digits. For "12A",
                            ' PATINDEX finds the first non-digit at 3 and SUBSTRING(reference, 0,
                            ' 3) yields "12", so a search for "12" finds it. An all-digit
                            ' reference gives 0, NULLIF turns that into NULL, and ISNULL falls
                            ' back to the whole reference.
                            whereClauseList.Add($"(Reference='{post.Reference.Replace("'", "''")}' or isnull(substring(reference, 0, nullif(patindex('%[^0-9]%', reference),0)),reference)='{post.Reference.Replace("'", "''")}')")
                        End If
                    Else
                        whereClauseList.Add("OrderType=0")
                    End If
                    Dim orders As New List(Of WaiterApp.Models.Order)
                    ' The clauses are joined with "and"; an empty payload filters on OrderType=0
                    ' only.
                    Dim altalioOrders As New SmartList(Of Order)(String.Join(" and ", whereClauseList))
                    If altalioOrders.Count > 0 Then
                        'Fill items
                        For Each altalioOrder As Order In altalioOrders
                            ' Each order is converted with MakeOrder, without external references.
                            orders.Add(WaiterApp.Models.Order.MakeOrder(altalioOrder, Nothing, Nothing))
                        Next
                    End If
                    ' Both request codes reply under GetOpenOrders, and an empty match is an empty
                    ' JSON array.
                    mRelayService.Send(TalkingALTALIO_Command.GetOpenOrders, Newtonsoft.Json.JsonConvert.SerializeObject(orders), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Creates or updates an order from the waiter app, optionally with payments that
            ' settle it, and returns the stored order.
            Case TalkingALTALIO_Command.PostOrder, TalkingALTALIO_Command.PostOrder2
                Try
                    ' Marked as important while the order is processed; the Finally clears the
                    ' mark on every Exit Try.
                    mImportantThreads.TryAdd(e.Packet.Id, "Mottar ordre fra Servitør app...")
                    Dim post As WaiterApp.Models.Order = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WaiterApp.Models.Order)(System.Text.Encoding.UTF8.GetString(e.Packet.Data))
                    If post Is Nothing Then
                        mRelayService.Send(0, "Ugyldig data mottatt", e.Packet.Id)
                        Exit Try
                    End If
                    ' Every post needs an employee, used for the order, its new lines and its
                    ' selvifen group.
                    If post.EmployeeId Is Nothing OrElse post.EmployeeId = 0 Then
                        mRelayService.Send(0, "Ordren mangler ansattId", e.Packet.Id)
                        Exit Try
                    End If
                    If post.OrderLines IsNot Nothing Then
                        ' New lines (no Id) must carry an article id and a nonzero count. The
                        ' reply names the line by its 1-based position.
                        For Each checkLine As WaiterApp.Models.OrderLine In post.OrderLines
                            If checkLine.Id Is Nothing OrElse checkLine.Id = 0 Then
                                If checkLine.ArticleId = 0 Then
                                    mRelayService.Send(0, $"Ny ordrelinje {post.OrderLines.IndexOf(checkLine) + 1} mangler vareId", e.Packet.Id)
                                    Exit Try
                                Else
                                    If checkLine.Count = 0 Then
                                        mRelayService.Send(0, $"Ny ordrelinje {post.OrderLines.IndexOf(checkLine) + 1} mangler antall", e.Packet.Id)
                                        Exit Try
                                    End If
                                End If
                            End If
                        Next
                    End If
                    Dim altalioOrder As New Order
                    ' Assigning ID loads the stored order, and an ID still 0 afterwards means it
                    ' was not found. Settled cash orders and invoiced credit orders can not be
                    ' changed.
                    If post.Id IsNot Nothing AndAlso post.Id > 0 Then
                        altalioOrder.ID = post.Id
                        If altalioOrder.ID = 0 Then
                            mRelayService.Send(0, $"Fant ikke ordre {post.Id}", e.Packet.Id)
                            Exit Try
                        ElseIf altalioOrder.OrderType = OrderType.Cash Then
                            mRelayService.Send(0, "Kan ikke endre på en oppgjort kontantordre", e.Packet.Id)
                            Exit Try
                        ElseIf altalioOrder.OrderType = OrderType.Credit AndAlso altalioOrder.InvoiceNo > 0 Then
                            mRelayService.Send(0, "Kan ikke endre på en fakturert ordre", e.Packet.Id)
                            Exit Try
                        ElseIf Convert.ToBase64String(altalioOrder.GetRowVersion) <> post.RowVersion Then
                            If post.Reference IsNot Nothing AndAlso post.Reference <> altalioOrder.Reference Then
                                mRelayService.Send(0, "Noen har endret ordren mens du jobbet med den", e.Packet.Id)
                                Exit Try
                            End If
                            If post.Info IsNot Nothing AndAlso post.Info <> altalioOrder.Info Then
                                mRelayService.Send(0, "Noen har endret ordren mens du jobbet med den", e.Packet.Id)
                                Exit Try
                            End If
                            If post.EmployeeId IsNot Nothing AndAlso post.EmployeeId <> altalioOrder.Employee.ID Then
                                mRelayService.Send(0, "Noen har endret ordren mens du jobbet med den", e.Packet.Id)
                                Exit Try
                            End If
                        End If

                    ElseIf post.OrderLines Is Nothing OrElse post.OrderLines.Count = 0 Then
                        mRelayService.Send(0, "Ordren mangler ordrelinjer", e.Packet.Id)
                        Exit Try
                    End If
                    Dim externalRef As String = Nothing
                    ' externalrefs collects the caller's line references; they are stored once the
                    ' lines have ids after saving.
                    Dim externalrefs As New Dictionary(Of OrderLine, String)
                    Dim orderSetup As New Setup
                    Dim oldReferenceReused As Boolean = False
                    ' For a new order, when the setup asks for references, a parked order of the
                    ' same customer and reference is fetched into altalioOrder. The post then adds
                    ' to that order, and the new-order setup below is skipped because the ID is no
                    ' longer 0.
                    If altalioOrder.ID = 0 AndAlso orderSetup.AskReference AndAlso altalioOrder.Fetch($"Ordertype=0 and CustomerId={altalioOrder.Customer.ID} and reference='{post.Reference.Replace("'", "''")}'") Then
                        oldReferenceReused = True
                    End If

                    ' Prices are treated as gross, and BypassOrderLogic also switches off combo
                    ' discount checks.
                    altalioOrder.SetUseGrossPrice(True)
                    If post.BypassOrderLogic Then altalioOrder.SetDoNotCheckComboDiscounts(True)

                    ' A new order gets the cash customer and the posting employee.
                    If altalioOrder.ID = 0 Then
                        'New order
                        externalRef = post.ExternalRef
                        altalioOrder.Customer.CustomerNo = orderSetup.CashCustomer
                        altalioOrder.Employee.ID = post.EmployeeId
                        ' The department comes from the customer, else the employee, else the
                        ' setup; when none is set it is left as it is.
                        If altalioOrder.Customer.Department.ID > 0 Then
                            altalioOrder.Department.ID = altalioOrder.Customer.Department.ID
                        ElseIf altalioOrder.Employee.Department.ID > 0 Then
                            altalioOrder.Department.ID = altalioOrder.Employee.Department.ID
                        ElseIf orderSetup.Department.ID > 0 Then
                            altalioOrder.Department.ID = orderSetup.Department.ID
                        End If
                        ' New orders use the employee's own selvifen group, created with zero
                        ' change and balance if missing. A failure creating it ends the request.
                        altalioOrder.SelviFenGroup.SetMachineId(altalioOrder.Employee.ID)
                        If altalioOrder.SelviFenGroup.ID = 0 Then
                            altalioOrder.SelviFenGroup.Name = altalioOrder.Employee.Name
                            altalioOrder.SelviFenGroup.Change = 0
                            altalioOrder.SelviFenGroup.CashBalance = 0
                            altalioOrder.SelviFenGroup.SetMachineType(MachineType.Employee)
                            Try
                                altalioOrder.SelviFenGroup.AcceptChanges()
                            Catch ex As Exception
                                mRelayService.Send(0, $"Klarte ikke opprette dagsoppgjørsgruppe for {altalioOrder.Employee.Name}: {ex.Message}", e.Packet.Id)
                                Exit Try
                            End Try
                        End If
                    End If
                    ' Reference, Info and AlternativeTax are overwritten only when the post
                    ' includes them.
                    If post.Reference IsNot Nothing Then altalioOrder.Reference = post.Reference

                    If post.Info IsNot Nothing Then altalioOrder.Info = post.Info
                    If post.AlternativeTax IsNot Nothing Then altalioOrder.AlternativeTax = post.AlternativeTax.Value
                    Dim returnMessages As New List(Of String)
                    ' With payments, the order moves to the posting employee's selvifen group. A
                    ' closed group is reopened only when its cash balance is 0; otherwise the
                    ' employee must confirm the balance at the till first.
                    If post.Payments?.Count > 0 Then
                        'Check if we need to set setupperson for the selvifen
                        If altalioOrder.SelviFenGroup.MachineId <> post.EmployeeId Then altalioOrder.SelviFenGroup.SetMachineId(post.EmployeeId)
                        'If selvifengroup is closed and 0 as change. Fix the change before adding the payment
                        If altalioOrder.SelviFenGroup.Status <> SelviFenGroupStatus.InUse Then
                            If altalioOrder.SelviFenGroup.CashBalance = 0 Then
                                altalioOrder.SelviFenGroup.SetStatus(SelviFenGroupStatus.InUse)
                                altalioOrder.SelviFenGroup.AcceptChanges()
                            Else
                                mRelayService.Send(0, $"Ansatt {altalioOrder.Employee.Name} har ikke 0 som beholdning i pengebeltet og må derfor bekrefte beholdningen. Gjør dette i kassebildet i Galderel. (Ekstra funksjoner - Flere funksjoner)", e.Packet.Id)
                                Exit Try
                            End If
                        End If
                    End If
                    ' newLines holds lines taken from other orders; they are saved on their own
                    ' after the order, since the original line changes too.
                    Dim newLines As New List(Of OrderLine)
                    If post.OrderLines IsNot Nothing Then
                        For Each postLine As WaiterApp.Models.OrderLine In post.OrderLines
                            Dim newOrderLine As OrderLine = Nothing
                            Dim alternatives As New List(Of WaiterApp.Models.Alternative)
                            Dim unhandledInfo As New List(Of String)
                            ' A posted line with an Id refers to a stored line, possibly with an
                            ' added count.
                            If postLine.Id IsNot Nothing AndAlso postLine.Id > 0 Then
                                'Existing orderline, possibly with increase in count
                                For Each ol As OrderLine In altalioOrder.OrderLines
                                    If ol.ID = postLine.Id Then
                                        newOrderLine = ol
                                        Exit For
                                    End If
                                Next
                                ' The line is looked for on this order first. If it is not there
                                ' it is loaded by id, which moves or splits a line from another
                                ' order onto this one.
                                If newOrderLine Is Nothing Then
                                    Dim existingLine As New OrderLine(postLine.Id)
                                    If existingLine.ID = 0 Then
                                        mRelayService.Send(0, $"Fant ikke ordrelinje med id {postLine.Id}", e.Packet.Id)
                                        Exit Try
                                    End If
                                    newLines.Add(existingLine)
                                    ' When the posted count covers the whole stored line, the line
                                    ' moves over as it is; e.g. stored 3, posted 3.
                                    If postLine.Count >= existingLine.Count Then
                                        altalioOrder.OrderLines.Add(existingLine)
                                        existingLine.SetParent(altalioOrder)
                                        newOrderLine = existingLine
                                        postLine.Count = 0
                                    Else
                                        'We need to split the orderline
                                        newOrderLine = existingLine.Clone
                                        ' Splitting: the clone takes the posted count and the
                                        ' original keeps the rest, so stored 5 and posted 2 give 3
                                        ' and 2.
                                        existingLine.SetCount(existingLine.Count - postLine.Count, False)
                                        newOrderLine.SetParent(altalioOrder)
                                        altalioOrder.OrderLines.Add(newOrderLine)
                                        newOrderLine.SetCount(0, False)
                                        newOrderLine.SetCount(postLine.Count, False)
                                        ' The picking-list count goes with the clone when the
                                        ' original has enough: picking 4 gives 2 and 2, while
                                        ' picking 1 leaves the clone at 0 and the original at 1.
                                        If existingLine.PickingListCount >= newOrderLine.Count Then
                                            newOrderLine.PickingListCount = newOrderLine.Count
                                            existingLine.PickingListCount -= newOrderLine.Count
                                        Else
                                            newOrderLine.PickingListCount = 0
                                        End If
                                        ' postLine.Count is cleared in both cases so the count is
                                        ' not added again in the increment step below.
                                        postLine.Count = 0
                                        ' Only a split line gets its external reference here, and
                                        ' only while the article still matches the post.
                                        If Not String.IsNullOrWhiteSpace(postLine.ExternalRef) AndAlso newOrderLine.Article.ID = postLine.ArticleId Then
                                            externalrefs.Add(newOrderLine, postLine.ExternalRef)
                                        End If
                                    End If
                                End If
                                ' The stored info text (PLInfo or Info, by setup) is split into
                                ' lines. Each line matching an article or main group alternative,
                                ' as "Name (price kr)" with a price change or "Name" without,
                                ' becomes an entry in alternatives. Unmatched lines stay in
                                ' unhandledInfo, and a trailing blank one from the final line
                                ' break is dropped.
                                Dim infoSource As String
                                If orderSetup.AlternativesInPlInfo Then
                                    infoSource = newOrderLine.PLInfo
                                Else
                                    infoSource = newOrderLine.Info
                                End If
                                If Not String.IsNullOrWhiteSpace(infoSource) Then
                                    Dim infoLines As String() = Split(infoSource, vbNewLine)
                                    For Each infoLine As String In infoLines
                                        Dim lineHandled As Boolean = False
                                        'Find in articles
                                        For Each artAlt As ArticleAlternative In newOrderLine.Article.Alternatives
                                            If artAlt.PriceChange <> 0 Then
                                                'With price adjustment
                                                If infoLine = artAlt.Alternative & " (" & artAlt.PriceChange & " kr)" Then
                                                    alternatives.Add(New WaiterApp.Models.Alternative With {.Id = Tools.PrependId(2, artAlt.ID), .PriceAdjustment = artAlt.PriceChange})
                                                    lineHandled = True
                                                    Exit For
                                                End If
                                            Else
                                                'No price adjustment
                                                If infoLine = artAlt.Alternative Then
                                                    alternatives.Add(New WaiterApp.Models.Alternative With {.Id = Tools.PrependId(2, artAlt.ID)})
                                                    lineHandled = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        For Each grpAlt As ArticleGroupAlternative In newOrderLine.Article.MainGroup.Alternatives
                                            If grpAlt.PriceChange <> 0 Then
                                                'With price adjustment
                                                If infoLine = grpAlt.Alternative & " (" & grpAlt.PriceChange & " kr)" Then
                                                    alternatives.Add(New WaiterApp.Models.Alternative With {.Id = Tools.PrependId(1, grpAlt.ID), .PriceAdjustment = grpAlt.PriceChange})
                                                    lineHandled = True
                                                    Exit For
                                                End If
                                            Else
                                                'No price adjustment
                                                If infoLine = grpAlt.Alternative Then
                                                    alternatives.Add(New WaiterApp.Models.Alternative With {.Id = Tools.PrependId(1, grpAlt.ID)})
                                                    lineHandled = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        If Not lineHandled Then unhandledInfo.Add(infoLine)
                                    Next
                                    If unhandledInfo.Count > 0 AndAlso String.IsNullOrWhiteSpace(unhandledInfo(unhandledInfo.Count - 1)) Then unhandledInfo.RemoveAt(unhandledInfo.Count - 1)
                                End If
                                ' For a stored line whose row version changed, the post is refused
                                ' when its info or alternatives no longer match what was rebuilt
                                ' from the stored line.
                                If newOrderLine.ID > 0 AndAlso Convert.ToBase64String(newOrderLine.GetRowVersion) <> postLine.RowVersion Then
                                    If postLine.OrderLineRuleId IsNot Nothing AndAlso postLine.OrderLineRuleId <> newOrderLine.OrderLineRule.ID Then
                                        'Orderline changed
                                        mRelayService.Send(0, $"Ordrelinje {postLine.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                    End If
                                    If orderSetup.AlternativesInPlInfo Then
                                        If postLine.Info <> newOrderLine.Info Then
                                            'Orderline changed
                                            mRelayService.Send(0, $"Ordrelinje {postLine.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                            Exit Try
                                        End If
                                    Else
                                        ' Without AlternativesInPlInfo, alternatives are kept
                                        ' inside Info, so only the unmatched lines are compared.
                                        If postLine.Info <> String.Join(vbNewLine, unhandledInfo) Then
                                            'Orderline changed
                                            mRelayService.Send(0, $"Ordrelinje {postLine.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                            Exit Try
                                        End If
                                    End If
                                    'Check alternatives
                                    If postLine.Alternatives Is Nothing Then
                                        If alternatives.Count <> 0 Then
                                            'Orderline changed
                                            mRelayService.Send(0, $"Ordrelinje {postLine.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                            Exit Try
                                        End If
                                    ElseIf postLine.Alternatives.Count <> alternatives.Count Then
                                        'Orderline changed
                                        mRelayService.Send(0, $"Ordrelinje {postLine.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                        Exit Try
                                    Else
                                        ' Each posted alternative id is looked for among the ones
                                        ' rebuilt from the stored line.
                                        For Each olalt As WaiterApp.Models.Alternative In postLine.Alternatives
                                            Dim found As Boolean = False
                                            For Each alt As WaiterApp.Models.Alternative In alternatives
                                                If olalt.Id = alt.Id Then
                                                    found = True
                                                    Exit For
                                                End If
                                            Next
                                            If Not found Then
                                                If postLine.Alternatives.Count <> alternatives.Count Then
                                                    'Orderline changed
                                                    mRelayService.Send(0, $"Ordrelinje {postLine.Id} har blitt endret mens du jobbet med den", e.Packet.Id)
                                                    Exit Try
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' No stored line was found, so a new line is added to the order and
                            ' its article is set. A failure naming the article ends the request.
                            If newOrderLine Is Nothing Then
                                newOrderLine = altalioOrder.OrderLines.AddNew
                                Try
                                    newOrderLine.SetArticle(postLine.ArticleId, postLine.SizeColorId)
                                Catch ex As Exception
                                    mRelayService.Send(0, $"Ordrelinje {post.OrderLines.IndexOf(postLine) + 1} kunne ikke sette vare: {ex.Message}", e.Packet.Id)
                                    Exit Try
                                End Try
                                newOrderLine.Employee.ID = post.EmployeeId
                                ' BypassOrderLogic writes count, price, discount and amount as
                                ' given through the explicit setters.
                                If post.BypassOrderLogic Then
                                    newOrderLine.SetCount(postLine.Count, False)
                                    If postLine.Price IsNot Nothing Then newOrderLine.SetPrice(postLine.Price)
                                    If postLine.Discount IsNot Nothing Then newOrderLine.SetDiscount(postLine.Discount, OLDiscountType.Manual)
                                    If postLine.Amount IsNot Nothing Then newOrderLine.SetAmount(postLine.Amount, True)
                                Else
                                    ' Otherwise Count goes through the property, and the posted
                                    ' amount is used only when the article has no price.
                                    newOrderLine.Count = postLine.Count
                                    If newOrderLine.Price = 0 Then
                                        If postLine.Amount IsNot Nothing Then newOrderLine.Amount = postLine.Amount
                                    End If
                                End If
                                If Not String.IsNullOrWhiteSpace(postLine.ExternalRef) AndAlso newOrderLine.Article.ID = postLine.ArticleId Then
                                    externalrefs.Add(newOrderLine, postLine.ExternalRef)
                                End If

                            Else
                                ' For a stored line the posted count is an increment: 2 on a line
                                ' of 3 gives 5, and −3 on a line of 3 gives 0, which removes the
                                ' line and skips the rest of this post line.
                                If postLine.Count <> 0 Then
                                    If post.BypassOrderLogic Then
                                        newOrderLine.SetCount(newOrderLine.Count + postLine.Count, False)
                                    Else
                                        newOrderLine.Count += postLine.Count
                                    End If
                                    If newOrderLine.Count = 0 Then
                                        'This orderline cancels out the other. Remove it
                                        altalioOrder.OrderLines.Remove(newOrderLine)
                                        Continue For
                                    End If
                                End If
                                ' With BypassOrderLogic, a stored line also takes the posted
                                ' price, discount and amount.
                                If post.BypassOrderLogic Then
                                    If postLine.Price IsNot Nothing Then newOrderLine.SetPrice(postLine.Price)
                                    If postLine.Discount IsNot Nothing Then newOrderLine.SetDiscount(postLine.Discount, OLDiscountType.Manual)
                                    If postLine.Amount IsNot Nothing Then newOrderLine.SetAmount(postLine.Amount, True)
                                End If
                            End If
                            ' The rule is applied only while the line still holds the posted
                            ' article.
                            If newOrderLine.Article.ID = postLine.ArticleId Then
                                If postLine.OrderLineRuleId IsNot Nothing Then
                                    newOrderLine.OrderLineRule.ID = postLine.OrderLineRuleId
                                End If
                            End If
                            ' With AlternativesInPlInfo, Info takes the posted text and PLInfo
                            ' keeps the unmatched lines. Otherwise Info takes the posted text, or
                            ' the unmatched lines when none is posted.
                            If orderSetup.AlternativesInPlInfo Then
                                ' Line breaks from the app are turned into CR LF, so "a" LF "b"
                                ' becomes "a" CR LF "b".
                                If postLine.Info IsNot Nothing Then newOrderLine.Info = String.Join(vbNewLine, postLine.Info.Split({vbNewLine, vbLf}, StringSplitOptions.None))
                                newOrderLine.PLInfo = String.Join(vbNewLine, unhandledInfo)
                                If Not String.IsNullOrWhiteSpace(newOrderLine.PLInfo) AndAlso Not newOrderLine.PLInfo.EndsWith(vbNewLine) Then
                                    newOrderLine.PLInfo &= vbNewLine
                                End If
                            Else
                                ' When text is present it ends with a line break, so alternatives
                                ' can be appended one line at a time.
                                If postLine.Info IsNot Nothing Then
                                    newOrderLine.Info = String.Join(vbNewLine, postLine.Info.Split({vbNewLine, vbLf}, StringSplitOptions.None))
                                Else
                                    newOrderLine.Info = String.Join(vbNewLine, unhandledInfo)
                                End If
                                If Not String.IsNullOrWhiteSpace(newOrderLine.Info) AndAlso Not newOrderLine.Info.EndsWith(vbNewLine) Then
                                    newOrderLine.Info &= vbNewLine
                                End If
                            End If
                            If postLine.Alternatives IsNot Nothing AndAlso postLine.Alternatives.Count > 0 Then
                                For Each postAlt As WaiterApp.Models.Alternative In postLine.Alternatives
                                    Dim infoText As String = Nothing
                                    ' Each posted alternative id is split into kind (1 main group,
                                    ' 2 article) and id, and looked for on the line's article.
                                    Dim prepended As Tuple(Of Integer, Integer) = Tools.GetPrependedValueAndId(postAlt.Id)
                                    Select Case prepended.Item1
                                        Case 1 'First part defines kind of id (1=article group alternative, 2=article alternative)
                                            For Each alt As ArticleGroupAlternative In newOrderLine.Article.MainGroup.Alternatives
                                                If alt.ID = prepended.Item2 Then
                                                    If Convert.ToBoolean(alt.PriceChange) Then
                                                        'Adjust prices
                                                        Dim found As WaiterApp.Models.Alternative = Nothing
                                                        For Each alternative2 As WaiterApp.Models.Alternative In alternatives
                                                            If alternative2.Id = postAlt.Id Then
                                                                found = alternative2
                                                            End If
                                                        Next
                                                        ' An alternative that was already on the line is
                                                        ' taken out of alternatives and its price is not
                                                        ' added again; a new one adds its price change
                                                        ' unless BypassOrderLogic is set.
                                                        If found Is Nothing Then
                                                            If Not post.BypassOrderLogic Then
                                                                newOrderLine.SetPrice(newOrderLine.Price + alt.PriceChange)
                                                            End If
                                                        Else
                                                            alternatives.Remove(found)
                                                        End If
                                                        infoText = $"{alt.Alternative} ({alt.PriceChange} kr)"
                                                    Else
                                                        infoText = alt.Alternative
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        Case 2
                                            For Each alt As ArticleAlternative In newOrderLine.Article.Alternatives
                                                If alt.ID = prepended.Item2 Then
                                                    If Convert.ToBoolean(alt.PriceChange) Then
                                                        'Adjust prices
                                                        Dim found As WaiterApp.Models.Alternative = Nothing
                                                        For Each alternative2 As WaiterApp.Models.Alternative In alternatives
                                                            If alternative2.Id = postAlt.Id Then
                                                                found = alternative2
                                                            End If
                                                        Next
                                                        If found Is Nothing Then
                                                            If Not post.BypassOrderLogic Then
                                                                newOrderLine.SetPrice(newOrderLine.Price + alt.PriceChange)
                                                            End If
                                                        Else
                                                            alternatives.Remove(found)
                                                        End If
                                                        infoText = $"{alt.Alternative} ({alt.PriceChange} kr)"
                                                    Else
                                                        infoText = alt.Alternative
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                    End Select
                                    ' An id not found among the article's alternatives ends the
                                    ' request.
                                    If infoText Is Nothing Then
                                        mRelayService.Send(0, $"Ordrelinje {post.OrderLines.IndexOf(postLine) + 1} manglet alternativ med id {postAlt.Id}", e.Packet.Id)
                                        Exit Try
                                    End If
                                    ' The alternative's text goes into PLInfo or Info, by setup,
                                    ' one line each.
                                    If orderSetup.AlternativesInPlInfo Then
                                        newOrderLine.PLInfo &= infoText & vbNewLine
                                    Else
                                        newOrderLine.Info &= infoText & vbNewLine
                                    End If
                                Next
                            End If
                            ' Alternatives that were on the line but not posted again come off the
                            ' price, so a line at 110 with "Extra (10 kr)" posted without it ends
                            ' at 100.
                            For Each unusedAlternative As WaiterApp.Models.Alternative In alternatives
                                If unusedAlternative.PriceAdjustment IsNot Nothing Then
                                    If Not post.BypassOrderLogic Then
                                        newOrderLine.SetPrice(newOrderLine.Price - unusedAlternative.PriceAdjustment)
                                    End If
                                End If
                            Next
                        Next
                    End If
                    If post.Payments?.Count > 0 Then
                        'Validate amounts

                        For Each paymentInfo As WaiterApp.Models.Payment In post.Payments
                            ' Payment type 0 is resolved from the card Brand and Aid by
                            ' ITUForm.GetIssuerId.
                            If paymentInfo.PaymentType = 0 Then
                                'If old version of POS-data. Find correct paymenttype from Brand and Aid
                                paymentInfo.PaymentType = ITUForm.GetIssuerId(paymentInfo.Brand, paymentInfo.Aid)
                            End If
                            ' The payment's receipt text, when present, is added to the order for
                            ' printing.
                            altalioOrder.CashPayments.Add(New CashPayment(paymentInfo.PaymentType, altalioOrder, paymentInfo.Amount, paymentInfo.Reference, 0, If(paymentInfo.Tip, 0), If(paymentInfo.Surcharge, 0), 0))
                            If Not String.IsNullOrWhiteSpace(paymentInfo.Receipt) Then
                                'Add instruction to order to print receipt
                                altalioOrder.AddRecieptText(paymentInfo.Receipt)
                            End If
                        Next

                        ' Same settling rule as mobile payment: with SmallestCoin 1, 0.60 still
                        ' owed rounds to 1 and is refused, while an overpayment is reported as
                        ' change to give back.
                        Dim rounded As Decimal = Decimal.Round(altalioOrder.Amount, 2, MidpointRounding.AwayFromZero)
                        Dim toPay As Decimal = rounded
                        For Each payment As CashPayment In altalioOrder.CashPayments
                            'Never count tips to pay, but include surcharge
                            toPay -= (payment.Amount - payment.Tip)
                        Next
                        Dim smallestPayment As Decimal
                        If Math.Sign(toPay) <> Math.Sign(rounded) Then
                            smallestPayment = RoundMidpointTowardsZero(toPay / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
                        Else
                            smallestPayment = Decimal.Round(toPay / RegionalInfo.SmallestCoin, 0, MidpointRounding.AwayFromZero) * RegionalInfo.SmallestCoin
                        End If
                        Dim roundingDifference As Decimal = toPay - smallestPayment
                        If smallestPayment > 0 Then
                            'Not fully payed
                            mRelayService.Send(0, $"Det er ikke betalt nok. Rest å betale: {smallestPayment}", e.Packet.Id)
                            Exit Try
                        ElseIf smallestPayment < 0 Then
                            returnMessages.Add($"Kunden skal ha tilbake {Decimal.Negate(smallestPayment)} kr")
                        End If
                        ' A rounding remainder is booked as a type -9 payment before the order
                        ' becomes a cash order dated now.
                        If roundingDifference <> 0 Then altalioOrder.CashPayments.Add(New CashPayment(-9, roundingDifference, altalioOrder))
                        altalioOrder.SetOrderType(OrderType.Cash)
                        altalioOrder.InvoiceDate = DateTime.Now
                        altalioOrder.DueDate = DateTime.Now
                    End If
                    ' An invalid order is refused with its Error text; nothing is saved.
                    If altalioOrder.IsValid Then
                        ' Simulation returns what the order would look like, including external
                        ' references, and saves nothing.
                        If post.Simulation Then
                            'This should not really be necessary if waiterapp work as it should
                            Dim simulatedOrder As WaiterApp.Models.Order = WaiterApp.Models.Order.MakeOrder(altalioOrder, externalRef, externalrefs)
                            simulatedOrder.Simulation = True
                            mRelayService.Send(TalkingALTALIO_Command.PostOrder, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of String, WaiterApp.Models.Order)(String.Join(vbNewLine, returnMessages), simulatedOrder)), e.Packet.Id)
                        Else
                            'Check if the order should be parked down on another order
                            Dim existingOrder As New Order
                            ' A non-cash order whose reference belongs to another parked order of
                            ' the same customer has its lines moved there, the new order is
                            ' deleted, and the existing one is returned. Employees with DenyOpen
                            ' may do this only onto their own orders.
                            If Not oldReferenceReused AndAlso altalioOrder.OrderType <> OrderType.Cash AndAlso orderSetup.AskReference AndAlso existingOrder.Fetch($"Ordertype=0 and OrderId<>{altalioOrder.ID} and CustomerId={altalioOrder.Customer.ID} and reference='{altalioOrder.Reference.Replace("'", "''")}'") Then
                                'This method should be remodelled to be in sync with same logic in pl
                                If altalioOrder.Employee.DenyOpen Then
                                    If altalioOrder.Employee.ID <> existingOrder.Employee.ID Then
                                        'Denied opening of other peoples orders
                                        mRelayService.Send(0, "Du har ikke rettigheter til å åpne andres ordre, og da heller ikke lov til å parkere ned nye ting på andres ordre.", e.Packet.Id)
                                        Exit Try
                                    End If
                                End If
                                ' Each line is reparented before being added, so it is saved with
                                ' the existing order.
                                For Each ol As OrderLine In altalioOrder.OrderLines
                                    ol.SetParent(existingOrder)
                                    existingOrder.OrderLines.Add(ol)
                                Next
                                existingOrder.Save()
                                returnMessages.Add($"{altalioOrder.OrderLines.Count} linjer er lagt til ordren merket med {existingOrder.Reference}. Totalt {existingOrder.OrderLines.Count} linjer.")
                                ' A picking-list failure becomes a warning in the reply instead of
                                ' failing the request.
                                Try
                                    If orderSetup.PickingListWhenParked Then
                                        Dim printPL As New PrintPickingList(existingOrder, True)
                                    End If
                                Catch ex As Exception
                                    returnMessages.Add($"Ordren er lagret, men kjøkkenbong kunne ikke skrives ut: {ex.Message}")
                                End Try
                                Try
                                    ' The lines are cleared before Delete so the moved lines stay
                                    ' with the existing order.
                                    altalioOrder.OrderLines.Clear()
                                    altalioOrder.Delete()
                                Catch ex As Exception
                                    returnMessages.Add($"Eksisterende ordre kunne ikke slettes etter at linjene ble flyttet. Sjekk opp manuelt!: {ex.Message}")
                                End Try
                                ' Lines taken from other orders are saved after the order; a
                                ' failure is only a warning.
                                For Each newLine As OrderLine In newLines
                                    Try
                                        newLine.AcceptChanges()
                                    Catch ex As Exception
                                        returnMessages.Add($"Lagring av splittet ordrelinje feilet. Sjekk opp manuelt!: {ex.Message}")
                                    End Try
                                Next
                                ' altalioOrder now points at the existing order, so the remaining
                                ' steps and the reply use it.
                                altalioOrder = existingOrder
                                existingOrder = Nothing
                            Else
                                ' A save failure ends the request, and nothing after it runs.
                                Try
                                    altalioOrder.Save()
                                Catch ex As Exception
                                    mRelayService.Send(0, $"Ordren feilet ved lagring: {ex.Message}", e.Packet.Id)
                                    Exit Try
                                End Try
                                ' Lines taken from other orders are saved after the order;
                                ' failures are reported as warnings.
                                For Each newLine As OrderLine In newLines
                                    Try
                                        newLine.AcceptChanges()
                                    Catch ex As Exception
                                        returnMessages.Add($"Lagring av splittet ordrelinje feilet. Sjekk opp manuelt!: {ex.Message}")
                                    End Try
                                Next
                                ' The order-level external reference is stored only for a new
                                ' order, once it has an id.
                                If Not String.IsNullOrWhiteSpace(externalRef) Then
                                    ExternalReferences.AddReference(ReferenceType.WaiterAppOrderRef, externalRef, altalioOrder.ID)
                                End If
                                ' A cash order must be signed. If signing fails it is reverted to
                                ' parked and saved, and the request ends without a picking list.
                                If altalioOrder.OrderType = OrderType.Cash Then
                                    If Not SignatureLog.GenerateSignature(altalioOrder) Then
                                        'Clean up orderinfo
                                        Try
                                            altalioOrder.SetOrderType(OrderType.None)
                                            altalioOrder.DueDate = Nothing
                                            altalioOrder.InvoiceDate = Nothing
                                            altalioOrder.AcceptChanges()
                                        Catch ex As Exception
                                            mRelayService.Send(0, $"Klarte ikke å lage signatur for ordren, og klarte heller ikke å sette den tilbake til parkert. Det er ikke skrevet kjøkkenbong. Sjekk opp ordre {altalioOrder.ID} manuelt: {ex.Message}", e.Packet.Id)
                                            Exit Try
                                        End Try
                                        mRelayService.Send(0, "Klarte ikke lagre signatur for ordren.", e.Packet.Id)
                                        Exit Try
                                    End If
                                End If
                                ' The picking list is made only when the setup asks for it at
                                ' parking, and a failure becomes a warning.
                                Try
                                    If orderSetup.PickingListWhenParked Then
                                        Dim printPL As New PrintPickingList(altalioOrder, True)
                                    End If
                                Catch ex As Exception
                                    returnMessages.Add($"Ordren er lagret, men kjøkkenbong kunne ikke skrives ut: {ex.Message}")
                                End Try
                                ' For a cash order the receipt is logged; a failure there becomes
                                ' a warning.
                                If altalioOrder.OrderType = OrderType.Cash Then
                                    Try
                                        Dim cashReceipt As New PrintCashOrder With {.Order = altalioOrder}
                                        cashReceipt.LogCashReceipt()
                                    Catch ex As Exception
                                        returnMessages.Add($"Ordren er lagret, men kvittering kunne ikke skrives ut: {ex.Message}")
                                    End Try
                                End If
                                ' When the post was added to a parked order found by reference,
                                ' the reply says how many lines were added.
                                If oldReferenceReused Then
                                    returnMessages.Add($"{post.OrderLines.Count} linjer er lagt til ordren merket med {altalioOrder.Reference}. Totalt {altalioOrder.OrderLines.Count} linjer.")
                                End If
                            End If
                            'Continue to receipt
                            For Each kvp As KeyValuePair(Of OrderLine, String) In externalrefs
                                ' Line external references are stored only now, when saved lines
                                ' have ids; lines without an id are skipped.
                                If kvp.Key.ID > 0 Then
                                    ExternalReferences.AddReference(ReferenceType.WaiterAppOrderlineRef, kvp.Value, kvp.Key.ID)
                                End If
                            Next
                            ' The request id is linked to the order, and failing to store it is
                            ' only a warning.
                            If Not ExternalReferences.AddReference(ReferenceType.WaiterAppRequestId, post.RequestId, altalioOrder.ID) Then returnMessages.Add("Klarte ikke å lagre RequestId for ordren. Dobbeltsjekk at alt er OK i kassa.")
                            ' The reply is a tuple of the warnings joined by line breaks and the
                            ' order as stored, under PostOrder for both request codes.
                            mRelayService.Send(TalkingALTALIO_Command.PostOrder, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of String, WaiterApp.Models.Order)(String.Join(vbNewLine, returnMessages), WaiterApp.Models.Order.MakeOrder(altalioOrder, Nothing, Nothing))), e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(0, $"Ordren har feil: {altalioOrder.Error}", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Adds one payment to a parked order and settles it once it is fully paid.
            Case TalkingALTALIO_Command.PostPayment, TalkingALTALIO_Command.PostPayment2
                Try
                    mImportantThreads.TryAdd(e.Packet.Id, "Mottar betaling fra Servitør app...")
                    Dim post As WaiterApp.Models.PostPayment = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WaiterApp.Models.PostPayment)(System.Text.Encoding.UTF8.GetString(e.Packet.Data))
                    If post Is Nothing Then
                        mRelayService.Send(0, "Ugyldig data mottatt", e.Packet.Id)
                        Exit Try
                    End If
                    ' Order id, payment and employee id are all required, each with its own error
                    ' text.
                    If post.OrderId < 1 Then
                        mRelayService.Send(0, "Du må angi ID for ordren du ønsker å gjøre opp", e.Packet.Id)
                        Exit Try
                    End If
                    If post.Payment Is Nothing Then
                        mRelayService.Send(0, "Du må sende inn en betaling", e.Packet.Id)
                        Exit Try
                    End If
                    If post.EmployeeId < 1 Then
                        mRelayService.Send(0, "Du må angi ansatt Id slik at vi får lagt ordren inn i dagsoppgjøret for den ansatte", e.Packet.Id)
                        Exit Try
                    End If
                    Dim ansatt As New Employee(post.EmployeeId)
                    If ansatt.ID = 0 Then
                        mRelayService.Send(0, $"Fant ikke ansatt med id {post.EmployeeId} i Galderel", e.Packet.Id)
                        Exit Try
                    End If
                    Dim payOrder As New Order(post.OrderId)
                    If payOrder.ID = 0 Then
                        mRelayService.Send(0, $"Fant ikke ordre med id {post.OrderId} i Galderel", e.Packet.Id)
                        Exit Try
                    End If
                    ' Cash, credit and webshop orders are refused with their own reasons.
                    If payOrder.OrderType = OrderType.Cash Then
                        mRelayService.Send(0, $"Ordre {payOrder.ID} er allerede gjort opp.", e.Packet.Id)
                        Exit Try
                    End If
                    If payOrder.OrderType = OrderType.Credit Then
                        mRelayService.Send(0, $"Ordre {payOrder.ID} er en kredittordre, og kan ikke gjøres opp herfra.", e.Packet.Id)
                        Exit Try
                    End If
                    If payOrder.OrderType = OrderType.Webshop Then
                        mRelayService.Send(0, $"Ordre {payOrder.ID} er en webshop ordre og kan ikke gjøres opp herfra.", e.Packet.Id)
                        Exit Try
                    End If
                    ' The order's current group id is kept before SetMachineId moves it to the
                    ' employee's group, so payments from another group can be detected below.
                    Dim existingDtgId As Integer = payOrder.SelviFenGroup.ID
                    payOrder.SelviFenGroup.SetMachineId(ansatt.ID)
                    ' A missing group for the employee is created with zero change and balance.
                    If payOrder.SelviFenGroup.ID = 0 Then
                        payOrder.SelviFenGroup.Name = ansatt.Name
                        payOrder.SelviFenGroup.Change = 0
                        payOrder.SelviFenGroup.CashBalance = 0
                        payOrder.SelviFenGroup.SetMachineType(MachineType.Employee)
                        Try
                            payOrder.SelviFenGroup.AcceptChanges()
                        Catch ex As Exception
                            mRelayService.Send(0, $"Klarte ikke opprette dagsoppgjørsgruppe for {payOrder.Employee.Name}: {ex.Message}", e.Packet.Id)
                            Exit Try
                        End Try
                    End If
                    ' A closed group is reopened only when its cash balance is 0; otherwise the
                    ' employee must confirm the balance at the till.
                    If payOrder.SelviFenGroup.Status <> SelviFenGroupStatus.InUse Then
                        If payOrder.SelviFenGroup.CashBalance = 0 Then
                            payOrder.SelviFenGroup.SetStatus(SelviFenGroupStatus.InUse)
                            payOrder.SelviFenGroup.AcceptChanges()
                        Else
                            mRelayService.Send(0, $"Ansatt {payOrder.Employee.Name} har ikke 0 som beholdning i pengebeltet og må derfor bekrefte beholdningen. Gjør dette i kassebildet i Galderel. (Ekstra funksjoner - Flere funksjoner)", e.Packet.Id)
                            Exit Try
                        End If
                    End If
                    ' An order that already has payments from another group is refused, so
                    ' payments from two tills are never mixed on one order.
                    If payOrder.CashPayments.Count > 0 AndAlso existingDtgId <> payOrder.SelviFenGroup.ID Then
                        mRelayService.Send(0, $"Ordre {payOrder.ID} har betalinger fra før fra et annet kassepunk: {New SelviFenGroup(existingDtgId).Name}. Man kan ikke blande betalinger fra forskjellige kasser på samme ordre.", e.Packet.Id)
                        Exit Try
                    End If
                    If post.Payment.PaymentType = 0 Then
                        'If old version of POS-data. Find correct paymenttype from Brand and Aid
                        post.Payment.PaymentType = ITUForm.GetIssuerId(post.Payment.Brand, post.Payment.Aid)
                    End If
                    payOrder.CashPayments.Add(New CashPayment(post.Payment.PaymentType, payOrder, post.Payment.Amount, post.Payment.Reference, 0, If(post.Payment.Tip, 0), If(post.Payment.Surcharge, 0), 0))
                    ' The new payment is the last entry in CashPayments; its id is used for the
                    ' external reference and the reply.
                    Dim newCashPayment As CashPayment = payOrder.CashPayments(payOrder.CashPayments.Count - 1)
                    If Not String.IsNullOrWhiteSpace(post.Payment.Receipt) Then
                        'Add instruction to order to print receipt
                        payOrder.AddRecieptText(post.Payment.Receipt)
                    End If
                    'check if payed
                    Dim rounded As Decimal = Decimal.Round(payOrder.Amount, 2, MidpointRounding.AwayFromZero)
                    Dim toPay As Decimal = rounded
                    For Each payment As CashPayment In payOrder.CashPayments
                        'Never count tips to pay, but include surcharge
                        toPay -= (payment.Amount - payment.Tip)
                    Next
                    Dim smallestPayment As Decimal
                    If Math.Sign(toPay) <> Math.Sign(rounded) Then
                        smallestPayment = RoundMidpointTowardsZero(toPay / RegionalInfo.SmallestCoin) * RegionalInfo.SmallestCoin
                    Else
                        smallestPayment = Decimal.Round(toPay / RegionalInfo.SmallestCoin, 0, MidpointRounding.AwayFromZero) * RegionalInfo.SmallestCoin
                    End If
                    Dim roundingDifference As Decimal = toPay - smallestPayment
                    ' A partial payment is saved on the parked order, and the reply is (False,
                    ' payment id, amount still owed).
                    If smallestPayment > 0 Then
                        'Not fully payed, save
                        If payOrder.IsValid Then
                            Try
                                payOrder.Save()
                            Catch ex As Exception
                                mRelayService.Send(0, $"Ordren feilet ved lagring: {ex.Message}", e.Packet.Id)
                                Exit Try
                            End Try
                        Else
                            mRelayService.Send(0, $"Ordren har feil: {payOrder.Error}", e.Packet.Id)
                            Exit Try
                        End If
                        If Not String.IsNullOrWhiteSpace(post.Payment.ExternalRef) Then
                            ExternalReferences.AddReference(ReferenceType.WaiterAppPaymentRef, post.Payment.ExternalRef, newCashPayment.ID)
                        End If
                        mRelayService.Send(TalkingALTALIO_Command.PostPayment, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(False, payOrder.CashPayments(payOrder.CashPayments.Count - 1).ID, $"Rest å betale: {smallestPayment:n}")), e.Packet.Id)
                        Exit Try
                    End If

                    ' A rounding remainder becomes a type -9 payment, and the order turns into a
                    ' cash order dated now.
                    If roundingDifference <> 0 Then payOrder.CashPayments.Add(New CashPayment(-9, roundingDifference, payOrder))
                    payOrder.SetOrderType(OrderType.Cash)
                    payOrder.InvoiceDate = DateTime.Now
                    payOrder.DueDate = DateTime.Now
                    If payOrder.IsValid Then
                        Try
                            payOrder.Save()
                        Catch ex As Exception
                            mRelayService.Send(0, $"Ordren feilet ved lagring: {ex.Message}", e.Packet.Id)
                            Exit Try
                        End Try
                        ' When signing fails, the order is reverted to parked with all its
                        ' payments cleared and saved, and the request ends with an error.
                        If Not SignatureLog.GenerateSignature(payOrder) Then
                            Try
                                payOrder.SetOrderType(OrderType.None)
                                payOrder.InvoiceDate = Nothing
                                payOrder.DueDate = Nothing
                                payOrder.CashPayments.Clear()
                                payOrder.Save()
                            Catch ex As Exception
                                mRelayService.Send(0, $"Klarte ikke å lage signatur for ordren, og klarte heller ikke å endre den fra oppgjort til parkert igjen. Ta kontakt med din forhandler og oppgi at signatur feilet og dette ordrenummeret: {payOrder.ID}", e.Packet.Id)
                                Exit Try
                            End Try
                            mRelayService.Send(0, "Klarte ikke lagre signatur for ordren.", e.Packet.Id)
                            Exit Try
                        End If
                        ' The payment's external reference is stored only after a successful
                        ' signature.
                        If Not String.IsNullOrWhiteSpace(post.Payment.ExternalRef) Then
                            ExternalReferences.AddReference(ReferenceType.WaiterAppPaymentRef, post.Payment.ExternalRef, newCashPayment.ID)
                        End If
                        'Print receipt
                        Try
                            ' A receipt failure still answers (True, payment id, text) under
                            ' PostPayment, with the change to give back when there is overpayment.
                            Dim cashReceipt As New PrintCashOrder With {.Order = payOrder}
                            cashReceipt.LogCashReceipt()
                        Catch ex As Exception
                            If smallestPayment < 0 Then
                                mRelayService.Send(TalkingALTALIO_Command.PostPayment, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, newCashPayment.ID, $"Kunden skal ha tilbake {Decimal.Negate(smallestPayment):n} kr. Utskrift av kvittering feilet: {ex.Message}")), e.Packet.Id)
                            Else
                                mRelayService.Send(TalkingALTALIO_Command.PostPayment, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, newCashPayment.ID, $"Ordren er oppgjort, men kvittering kunne ikke skrives ut: {ex.Message}")), e.Packet.Id)
                            End If
                            Exit Try
                        End Try
                        ' Success answers (True, payment id, text): change to give back, or an
                        ' empty text when nothing is owed either way.
                        If smallestPayment < 0 Then
                            mRelayService.Send(TalkingALTALIO_Command.PostPayment, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, newCashPayment.ID, $"Kunden skal ha tilbake {Decimal.Negate(smallestPayment):n} kr")), e.Packet.Id)
                        Else
                            mRelayService.Send(TalkingALTALIO_Command.PostPayment, Newtonsoft.Json.JsonConvert.SerializeObject(New Tuple(Of Boolean, Integer, String)(True, newCashPayment.ID, String.Empty)), e.Packet.Id)
                        End If

                    Else
                        mRelayService.Send(0, $"Ordren har feil: {payOrder.Error}", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                Finally
                    Dim dummy As String = Nothing
                    mImportantThreads.TryRemove(e.Packet.Id, dummy)
                End Try
            ' Returns licence, shop and distributor details as JSON, with null fields left out.
            Case TalkingALTALIO_Command.GetSettings, TalkingALTALIO_Command.GetSettings2
                Try
                    Dim machineSetup As New Setup
                    Dim settings As New WaiterApp.Models.LicenceData With {
                            .MSN = SetupMobilePayment.GetVippsMerchantSerialNumber,
                            .SrvAndDbName = Database.GetServerAndDbName,
                            .Name = Setup.SharedName,
                            .SubName = Setup.SharedName2,
                            .LicenceNo = Setup.SharedLicenceNo,
                            .DistributorName = machineSetup.DitributorName,
                            .DistributorEmail = machineSetup.DistributorEmail,
                            .DistributorPhone = machineSetup.DistributorPhone
                        }
                    mRelayService.Send(TalkingALTALIO_Command.GetSettings, Newtonsoft.Json.JsonConvert.SerializeObject(settings, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}), e.Packet.Id)
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns a receipt as text for order types 0 and 1.
            Case TalkingALTALIO_Command.GetReceipt2, TalkingALTALIO_Command.GetReceipt3
                Try
                    mRelayService.Send(255, "Getting receipt...", e.Packet.Id)
                    Dim orderid As Integer = 0
                    Dim isWaiterApp As Integer = 48
                    ' The parameter is Normal text "orderId,flag", e.g. "123,1". Without a second
                    ' value the flag passed to GetCashOrderReceipt stays 48.
                    If e.Packet.Data.Length > 0 And e.Packet.PacketType = PacketType.Normal Then
                        Dim parmetes As String() = System.Text.Encoding.UTF8.GetString(e.Packet.Data).Split(","c)
                        Integer.TryParse(parmetes(0), orderid)
                        If parmetes.Length > 1 Then Integer.TryParse(parmetes(1), isWaiterApp)
                    End If
                    If orderid > 0 Then
                        Dim cashOrder As New Order
                        If cashOrder.Fetch("ordertype in (0,1) and orderid=" & orderid) Then
                            Using s As New System.IO.MemoryStream
                                Dim cashReceipt As New PrintCashOrder
                                cashReceipt.Order = cashOrder
                                Dim text As String = cashReceipt.GetCashOrderReceipt(isWaiterApp)
                                mRelayService.Send(TalkingALTALIO_Command.GetReceipt2, text, e.Packet.Id)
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
            ' Returns a cash journal as a PDF, recalculated by number without a lock.
            Case TalkingALTALIO_Command.PrintCashJournal2
                Try
                    Dim journalNo As Integer = 0
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then journalNo = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    ' The journal number is an Int32 from the first 4 bytes of a Big packet, and 0
                    ' is refused.
                    If journalNo > 0 Then
                        'Pdf'en lages kun her inntil videre
                        mRelayService.Send(255, "Kopi av pdf av kassejournal er startet...", e.Packet.Id)
                        Dim journal As New PrintCashJournal
                        Dim statusHandler As New StatusUpdater(e.Packet.Id)
                        AddHandler journal.StatusChanged, AddressOf statusHandler.SendStatus
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        Try
                            ' A calculation failure sends the error and leaves the Select with
                            ' Exit Select.
                            journal.CalculateVouchers(journalNo, False)
                        Catch ex As Exception
                            mRelayService.Send(0, ex.Message, e.Packet.Id)
                            Exit Select
                        End Try
                        mCancelSource.Token.ThrowIfCancellationRequested()
                        Using s As New System.IO.MemoryStream
                            ' The PDF is taken from the recalculated journal and saved into memory
                            ' before sending.
                            Using pdf As C1PdfDocument = journal.GetPdf()
                                pdf.Save(s)
                                mRelayService.Send(TalkingALTALIO_Command.PrintCashJournal2, s.ToArray, e.Packet.Id)
                            End Using
                        End Using
                    Else
                        mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns a copy of one cash settlement as a PDF.
            Case TalkingALTALIO_Command.PrintSelvifensCopy
                Try
                    Dim cashSpecificationNo As Integer = 0
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then cashSpecificationNo = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If cashSpecificationNo > 0 Then
                        Dim dtg As New SelviFen
                        ' The number is the cash specification number of a SelviFen record, taken
                        ' as an Int32 from a Big packet; a miss names the number in the reply.
                        If dtg.Fetch("CashSpecificationNo=" & cashSpecificationNo) Then
                            'Pdf'en lages kun her inntil videre
                            mRelayService.Send(255, "Kopi av dagsoppgjør er startet...", e.Packet.Id)
                            Dim selviFenPrint As New PrintSelviFen
                            selviFenPrint.SelviFen = dtg
                            Using s As New System.IO.MemoryStream
                                Using pdf As C1PdfDocument = selviFenPrint.GetPdf
                                    pdf.Save(s)
                                    mRelayService.Send(TalkingALTALIO_Command.PrintSelvifensCopy, s.ToArray, e.Packet.Id)
                                End Using
                            End Using
                        Else
                            mRelayService.Send(0, $"Fant ikke dagsoppgjør nr. {cashSpecificationNo}", e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(0, "Du må angi journalnummer", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Returns a receipt as HTML; the order id is an Int32 from a Big packet, and order
            ' types 0 and 1 are searched.
            Case TalkingALTALIO_Command.GetReceiptHtml, TalkingALTALIO_Command.GetReceiptHtml2
                Try
                    mRelayService.Send(255, "Getting html receipt...", e.Packet.Id)
                    Dim orderid As Integer = 0
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then orderid = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If orderid > 0 Then
                        Dim cashOrder As New Order
                        If cashOrder.Fetch("ordertype in (0,1) and orderid=" & orderid) Then
                            Using s As New System.IO.MemoryStream
                                Dim cashReceipt As New PrintCashOrder
                                cashReceipt.Order = cashOrder
                                Dim text As String = cashReceipt.GetCashOrderReceiptHtml
                                mRelayService.Send(TalkingALTALIO_Command.GetReceiptHtml, text, e.Packet.Id)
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
            ' Prints a free-text message on the picking-list printer.
            Case TalkingALTALIO_Command.PrintMessage, TalkingALTALIO_Command.PrintMessage2
                Try
                    mRelayService.Send(255, "Printing message...", e.Packet.Id)
                    Dim post As WaiterApp.Models.Message = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WaiterApp.Models.Message)(System.Text.Encoding.UTF8.GetString(e.Packet.Data))
                    If post IsNot Nothing Then
                        If Not String.IsNullOrWhiteSpace(post.Text) Then
                            ' An order id that does not load still gets a message: the employee
                            ' and reference from the post are put on the unsaved order used for
                            ' printing.
                            Dim msgOrder As New Order(post.Order.Id)
                            If msgOrder.ID = 0 Then
                                msgOrder.Employee.ID = post.Order.EmployeeId
                                msgOrder.Reference = post.Order.Reference
                            End If
                            PrintPickingList.PrintMessage(msgOrder, post.Text, My.Settings.PickingListPrinter)
                            mRelayService.Send(TalkingALTALIO_Command.PrintMessage, String.Empty, e.Packet.Id)
                        Else
                            mRelayService.Send(0, "You must specify some text", e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(0, "You must specify some data", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' Prints a receipt for an order on the shared cash printer; the order id is an Int32
            ' from a Big packet.
            Case TalkingALTALIO_Command.PrintReceipt, TalkingALTALIO_Command.PrintReceipt2
                Try
                    mRelayService.Send(255, "Printing receipt...", e.Packet.Id)
                    Dim orderId As Integer
                    If e.Packet.Data.Length > 3 Then
                        If e.Packet.PacketType = PacketType.Big Then orderId = BitConverter.ToInt32(e.Packet.Data, 0)
                    End If
                    If orderId > 0 Then
                        Dim printOrder As New Order(orderId)
                        If printOrder.ID > 0 Then
                            Try
                                Dim cashReceipt As New PrintCashOrder
                                cashReceipt.Order = printOrder
                                ' Cash orders print a copy with the order's employee, and parked
                                ' orders a temporary receipt. Webshop and credit orders get an
                                ' error text.
                                Select Case printOrder.OrderType
                                    Case OrderType.Cash
                                        cashReceipt.PrintCopy(Setup.SharedCashPrinter, printOrder.Employee.ID, printOrder.Employee.Name, 0)
                                    Case OrderType.None
                                        cashReceipt.PrintTemporary(Setup.SharedCashPrinter)
                                    Case OrderType.Webshop
                                        mRelayService.Send(0, $"Kan ikke skrive ut. Ordre nr {orderId} er en nettbutikkordre", e.Packet.Id)
                                    Case OrderType.Credit
                                        mRelayService.Send(0, $"Kan ikke skrive ut. Ordre nr {orderId} er en kredittordre", e.Packet.Id)
                                End Select
                                ' A print failure is caught here and reported with its own text.
                                mRelayService.Send(TalkingALTALIO_Command.PrintReceipt, String.Empty, e.Packet.Id)
                            Catch ex As Exception
                                mRelayService.Send(0, $"kvittering kunne ikke skrives ut: {ex.Message}", e.Packet.Id)
                            End Try
                        Else
                            mRelayService.Send(0, $"Fant ikke ordre nr {orderId}", e.Packet.Id)
                        End If
                    Else
                        mRelayService.Send(0, "Du må angi ordre nr", e.Packet.Id)
                    End If
                Catch ex As Exception
                    mRelayService.Send(0, ex.Message, e.Packet.Id)
                End Try
            ' A command with no matching Case gets a code-0 error.
            Case Else
                mRelayService.Send(0, "Unknown Command", e.Packet.Id)
        End Select
    End Sub
End Class
