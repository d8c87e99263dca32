' Runs an HTTP endpoint that a payment terminal calls with JSON bodies to look up open orders,
' register cash or card payments on them, print bills and receipts, and format settlement
' receipts. Listen starts an HttpListener whose callback ServeRequest re-arms itself, reads the
' body and dispatches on the URL to one Serve function. Each Serve function deserializes a request
' class, reads or updates DRANEVEX.Order objects and serializes a response class signed by Hash
' with mSecret. Pay and Settle share mTerminalOperations, which replays the last answer per
' terminal when a request repeats its terminal operation id.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public Class PayOnSite

    ''' <summary>
    ''' Request and response classes are plain field bags that Json.NET maps to JSON properties by
    ''' field name, so renaming a field changes the wire format.
    ''' </summary>
    Private Class GetRequest
        Public TerminalId As String
        Public MerchantId As String
        Public Reference As Long
        Public Hash As String
    End Class

    Private Class GetResponse
        Public Result As String
        ''' <summary>
        ''' Amount and id fields are nullable so that error replies, which leave them unset, omit
        ''' them under NullValueHandling.Ignore.
        ''' </summary>
        Public OrderId As Long?
        Public OperationId As String
        Public CurrencyCode As String
        Public TotalAmount As Long?
        Public RemainingAmount As Long?
        Public ExtraAmount As Long?
        Public PaymentMethods As String()
        Public Hash As String
    End Class

    Private Class PayRequest
        Public TerminalId As String
        Public MerchantId As String
        Public TerminalOperationId As String
        ''' <summary>
        ''' ServePayRequest converts this with CInt, so a value outside the Int32 range throws an
        ''' OverflowException.
        ''' </summary>
        Public OrderId As Long
        ''' <summary>
        ''' Must equal the order's current row version, as returned by Get or a previous Pay, or the
        ''' payment is refused with ERROR.
        ''' </summary>
        Public OperationId As String
        Public PaymentMethod As String
        ''' <summary>
        ''' Amount in hundredths, read only for cash payments; card payments take
        ''' PaymentData.TotalAmount instead.
        ''' </summary>
        Public PaymentAmount As Long
        Public PaymentData As PaymentData
        Public Hash As String
    End Class

    Private Class PayResponse
        Public Result As String
        Public ReceiptData As String
        Public OrderId As Long?
        Public OperationId As String
        Public CurrencyCode As String
        Public TotalAmount As Long?
        Public RemainingAmount As Long?
        Public ExtraAmount As Long?
        Public PaymentMethods As String()
        Public Hash As String
    End Class

    Private Class SettleRequest
        Public TerminalId As String
        Public MerchantId As String
        Public TerminalOperationId As String
        Public SettlementData As SettlementData
        Public Hash As String
    End Class

    Private Class SettleResponse
        Public Result As String
        Public ReceiptData As String
        Public Hash As String
    End Class

    Private Class TabRequest
        Public TerminalId As String
        Public MerchantId As String
        Public Reference As String
        Public Hash As String
    End Class

    Private Class TabResponse
        Public Result As String
        Public ReceiptData As String
        Public Hash As String
    End Class

    Private Class ReprintRequest
        Public TerminalId As String
        Public MerchantId As String
        Public Reference As String
        Public Hash As String
    End Class

    ''' <summary>
    ''' Card result from the terminal; amounts are in hundredths. Only the EMV fields, product name,
    ''' amounts, timestamp, currency symbol, masked PAN, references and verification method are
    ''' read.
    ''' </summary>
    Private Class PaymentData
        Public Result As Long
        Public Status As Long
        Public TransactionResult As Long
        Public CardholderLanguage As String
        Public CashierId As String
        Public RegisterId As String
        Public TransactionType As Long
        Public CurrencyCode As String
        Public CurrencySymbol As String
        Public BaseAmount As Long
        Public VatAmount As Long
        Public SurchargeAmount As Long
        Public CashbackAmount As Long
        Public ExtraAmount As Long
        Public TotalAmount As Long
        Public InternalReference As String
        Public BatchReference As String
        Public SamportReference As String
        Public RetrievalReference As String
        Public SettleReference As String
        Public Timestamp As String
        Public EntryMode As String
        Public VerificationMethod As String
        Public AuthorizationMethod As String
        Public AuthorizationResponder As String
        Public AccountType As String
        Public FinancialInstitution As String
        Public SpdhResponseCode As String
        Public ApprovalCode As String
        Public MaskedPan As String
        Public EmvData As EMVData
        Public EncryptedInformation As String()
        Public MerchantInformation As MerchantInformation
        Public MaintenanceStatus As Long
        Public AquirerId As String
        Public ProductName As String
        Public CardholderName As String
        Public IsoResponseCode As String
    End Class

    ''' <summary>
    ''' Only Timestamp, BatchReference and TotalAmount (hundredths) are read when the settlement
    ''' receipt is built.
    ''' </summary>
    Private Class SettlementData
        Public Result As Long
        Public Status As Long
        Public TransactionResult As Long
        Public TransactionType As Long
        Public TotalAmount As Long
        Public InternalReference As String
        Public BatchReference As String
        Public Timestamp As String
        Public SpdhResponseCode As String
        Public MerchantInformation As MerchantInformation
        Public MaintenanceStatus As Long
        Public AquirerId As String
        Public IsoResponseCode As String
    End Class

    Private Class EMVData
        Public AID As String
        Public TVR As String
        Public TSI As String
        Public IAD As String
        Public ARC As String
        Public ATC As String
        Public PSN As String
        Public AED As String
    End Class

    Private Class MerchantInformation
        Public name As String
        Public address As String
        Public city As String
        Public orgnr As String
        Public phonenr As String
    End Class

    Private HttpListener As HttpListener
    ''' <summary>
    ''' Used when Listen is given port 0.
    ''' </summary>
    Private mPort As Integer = 8080
    ''' <summary>
    ''' Prefixed to every string hashed by Hash, so both sides must share it for hashes to match.
    ''' </summary>
    Private mSecret As String = String.Empty
    ''' <summary>
    ''' Keyed by terminal id; each value pairs that terminal's last terminal operation id with the
    ''' serialized answer sent for it. One entry per terminal means only an immediate retry is
    ''' replayed, and Pay and Settle overwrite each other's entry.
    ''' </summary>
    Private mTerminalOperations As Dictionary(Of String, KeyValuePair(Of String, String)) = New Dictionary(Of String, KeyValuePair(Of String, String))

    ''' <summary>
    ''' A port of 0 keeps the previous or default port; the secret is always replaced.
    ''' </summary>
    Public Sub Listen(port As Integer, secret As String)
        If port <> 0 Then
            mPort = port
        End If
        mSecret = secret
        If Not HttpListener.IsSupported Then
            ' Returns without creating a listener, so EndListen then does nothing.
            EventLog.WriteEntry("ALTALIO Service", "PayOnSite: HttpListener is not supported")
            Return
        End If
        HttpListener = New HttpListener
        ' The "+" wildcard accepts requests for any host name on the port.
        HttpListener.Prefixes.Add("http://+:" & mPort & "/")
        Try
            HttpListener.Start()
            EventLog.WriteEntry("ALTALIO Service", "PayOnSite: Http listening on port " & mPort)
        Catch ex As Exception
            ' A start failure is logged and the method returns without waiting for requests.
            EventLog.WriteEntry("ALTALIO Service", "PayOnSite: HttpListener start exception (" & ex.Message & ")")
            Return
        End Try

        ' Only the first wait is started here; every later one is started by ServeRequest itself.
        HttpListener.BeginGetContext(New AsyncCallback(AddressOf ServeRequest), HttpListener)
    End Sub

    ''' <summary>
    ''' Stopping completes the pending BeginGetContext; its callback sees IsListening false and
    ''' returns.
    ''' </summary>
    Public Sub EndListen()
        If HttpListener IsNot Nothing Then
            HttpListener.Stop()
            HttpListener.Close()
        End If
    End Sub

    ''' <summary>
    ''' Re-arms the listener before handling the current context, so the next request can be
    ''' accepted while this one runs, and handlers may overlap on thread-pool threads.
    ''' </summary>
    Private Sub ServeRequest(ar As IAsyncResult)
        If HttpListener IsNot Nothing AndAlso HttpListener.IsListening Then
            HttpListener.BeginGetContext(New AsyncCallback(AddressOf ServeRequest), HttpListener)
        End If
        Dim listener = CType(ar.AsyncState, HttpListener)
        ' Guards the callback raised when EndListen stops the listener.
        If Not listener.IsListening Then Return
        Dim context = listener.EndGetContext(ar)
        Dim req = context.Request
        Dim value As String
        ' The body is decoded with the encoding declared by the request.
        Using reader = New IO.StreamReader(req.InputStream, req.ContentEncoding)
            value = reader.ReadToEnd()
        End Using
        Dim resp As String = String.Empty
        ' RawUrl must match exactly, query string included; any other path gets an empty body with
        ' a JSON content type and the default status.
        Select Case req.RawUrl
            Case "/Get"
                resp = ServeGetRequest(value)
            Case "/Pay"
                resp = ServePayRequest(value)
            Case "/Reprint"
                resp = ServeReprintRequest(value)
            Case "/Tab"
                resp = ServeTabRequest(value)
            Case "/Settle"
                resp = ServeSettleRequest(value)
        End Select
        Dim res = context.Response
        Dim output = Encoding.UTF8.GetBytes(resp)
        res.ContentType = "application/json;charset=UTF-8"
        ' Passing True writes the bytes synchronously before closing the response.
        res.Close(output, True)
    End Sub

    ''' <summary>
    ''' Looks up an open order (Ordertype 0) by numeric reference. No match gives ORDER_NOT_FOUND,
    ''' more than one gives ERROR, and exactly one returns its amounts and row-version token.
    ''' </summary>
    Private Function ServeGetRequest(value As String) As String
        Dim request = JsonConvert.DeserializeObject(Of GetRequest)(value)
        Dim response As New GetResponse
        ' Reference is a Long, so only digits are concatenated into the filter.
        Dim sl As New PELLANOR.SmartList(Of DRANEVEX.Order)("Ordertype=0 and Reference='" & request.Reference & "'")
        If sl.Count = 0 Then
            response.Result = "ORDER_NOT_FOUND"
            response.Hash = Hash(response.Result)
        ElseIf sl.Count = 1 Then
            response.Result = "OK"
            response.OrderId = sl(0).ID
            ' The row version, zero-padded to 24 digits, is the OperationId the terminal must echo
            ' in Pay.
            response.OperationId = sl(0).GetRowVersion.ToString("000000000000000000000000")
            response.CurrencyCode = "0578"
            ' Amounts go to hundredths with Decimal.Round, which rounds halves to even: 250.50
            ' becomes 25050.
            response.TotalAmount = Decimal.Round(sl(0).Amount * 100, 0)
            Dim remainingAmount = sl(0).Amount
            For Each cp In sl(0).CashPayments
                ' Tips are excluded from what counts toward the order: order 300 with a payment of
                ' 120 including tip 20 leaves 200, sent as 20000.
                remainingAmount -= (cp.Amount - cp.Tip)
            Next
            response.RemainingAmount = Decimal.Round(remainingAmount * 100, 0)
            response.ExtraAmount = 0
            response.PaymentMethods = New String() {"cash", "card"}
            ' Hash receives one already concatenated string, so the fields are hashed with no
            ' separators between them.
            response.Hash = Hash(response.Result & response.OrderId & response.OperationId & response.RemainingAmount)
        Else
            response.Result = "ERROR"
            response.Hash = Hash(response.Result)
        End If
        Dim setting = New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }
        Return JsonConvert.SerializeObject(response, setting)
    End Function

    ''' <summary>
    ''' Registers one payment on an order and reports whether more is due (LOOP) or the order is
    ''' settled (OK); every outcome is cached for replay.
    ''' </summary>
    Private Function ServePayRequest(value As String) As String
        Dim request = JsonConvert.DeserializeObject(Of PayRequest)(value)
        Dim answerPair As KeyValuePair(Of String, String)
        Dim answer As String
        ' A repeated terminal operation id returns the cached answer without touching the order
        ' again, so a retried request cannot add a second payment.
        If mTerminalOperations.TryGetValue(request.TerminalId, answerPair) AndAlso answerPair.Key = request.TerminalOperationId Then
            answer = answerPair.Value
        Else
            Dim response As New PayResponse
            Dim order = New DRANEVEX.Order(CInt(request.OrderId))
            ' An ID not above zero is taken as a missing order.
            If order.ID > 0 Then
                ' Guards against a stale view: if the order changed since the terminal read it,
                ' nothing is added and ERROR is returned.
                If request.OperationId = order.GetRowVersion.ToString("000000000000000000000000") Then
                    ' Any other payment method adds nothing, but the order is still recomputed,
                    ' saved and answered.
                    Select Case request.PaymentMethod
                        Case "cash"
                            ' Cash amount comes from PaymentAmount: 15000 becomes 150.
                            order.CashPayments.Add(New DRANEVEX.CashPayment(-1, request.PaymentAmount / 100, order))
                        Case "card"
                            ' Card payments need PaymentData and its EmvData; the issuer id comes
                            ' from GetIssuerId, the amount from PaymentData.TotalAmount, and
                            ' ExtraAmount is passed in hundredths divided by 100.
                            order.CashPayments.Add(New DRANEVEX.CashPayment(GetIssuerId(request.PaymentData.EmvData.AID, request.PaymentData.ProductName), order, request.PaymentData.TotalAmount / 100, String.Empty, 0, request.PaymentData.ExtraAmount / 100))
                            ' The card slip text is stored on the order and later printed at the
                            ' foot of GetReceipt's output; the response argument is passed empty.
                            order.AddRecieptText(GetReceiptText(request.TerminalId, request.MerchantId, request.PaymentData.Timestamp, request.PaymentData.TotalAmount / 100, request.PaymentData.CurrencySymbol,
                                           request.PaymentData.ProductName, request.PaymentData.MaskedPan, request.PaymentData.InternalReference, request.PaymentData.SamportReference,
                                           request.PaymentData.EmvData.AID, request.PaymentData.EmvData.TVR, request.PaymentData.EmvData.TSI, String.Empty, request.PaymentData.VerificationMethod))
                    End Select
                    ' Same remaining-amount rule as Get, now including the new payment;
                    ' overpayment makes it negative.
                    Dim remainingAmount = order.Amount
                    For Each cp In order.CashPayments
                        remainingAmount -= (cp.Amount - cp.Tip)
                    Next
                    ' Anything still owed keeps the order open and tells the terminal to loop for
                    ' another payment.
                    If remainingAmount > 0 Then
                        response.Result = "LOOP"
                    Else
                        response.Result = "OK"
                        ' Full payment turns the order into a cash order dated now.
                        order.SetOrderType(DRANEVEX.OrderType.Cash)
                        order.InvoiceDate = Now
                        order.DueDate = Now
                        order.SelviFenGroup.ID = My.Settings.SelvifenGroupId
                    End If
                    ' An invalid order is not saved, so the payment added above is discarded with
                    ' the in-memory object.
                    If order.IsValid Then
                        ' Any exception from saving or building the receipt turns the reply into
                        ' ERROR.
                        Try
                            order.Save()
                            response.OrderId = order.ID
                            response.OperationId = order.GetRowVersion.ToString("000000000000000000000000")
                            response.CurrencyCode = "0578"
                            response.TotalAmount = Decimal.Round(order.Amount * 100, 0)
                            response.RemainingAmount = Decimal.Round(remainingAmount * 100, 0)
                            response.ExtraAmount = 0
                            response.PaymentMethods = New String() {"cash", "card"}
                            ' The receipt is attached only once the order has become a cash order,
                            ' so LOOP replies carry none.
                            If order.OrderType = DRANEVEX.OrderType.Cash Then
                                response.ReceiptData = GetReceipt(order)
                            End If
                            ' ReceiptData is Nothing on LOOP and concatenates as an empty string.
                            response.Hash = Hash(response.Result & response.ReceiptData & response.OrderId & response.OperationId & response.RemainingAmount)
                        Catch ex As Exception
                            response.Result = "ERROR"
                            response.Hash = Hash(response.Result)
                        End Try
                    Else
                        response.Result = "ERROR"
                        response.Hash = Hash(response.Result)
                    End If
                Else
                    response.Result = "ERROR"
                    response.Hash = Hash(response.Result)
                End If
            Else
                response.Result = "ORDER_NOT_FOUND"
                response.Hash = Hash(response.Result)
            End If
            Dim setting = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}
            answer = JsonConvert.SerializeObject(response, setting)
            ' Errors are cached too, so retrying with the same operation id repeats the error even
            ' after the order has changed.
            mTerminalOperations(request.TerminalId) = New KeyValuePair(Of String, String)(request.TerminalOperationId, answer)
        End If
        Return answer
    End Function

    ''' <summary>
    ''' Maps a card to an integer issuer id, first by the first ten characters of the AID, or by
    ''' product name when there is no AID. When neither matches, it looks up DRANEVEX.ITUCard by
    ''' name and returns its BBSID, or 0 if that fails.
    ''' </summary>
    Private Function GetIssuerId(aid As String, productName As String) As Integer
        If String.IsNullOrEmpty(aid) Then
            Select Case productName
                Case "Visa"
                    Return 3
                Case "MasterCard"
                    Return 4
                Case "American Express"
                    Return 5
                Case "Maestro"
                    Return 14
            End Select
        Else
            ' Left returns the whole AID when it is shorter than ten characters.
            Select Case Left(aid, 10)
                Case "A000000003"
                    Return 3
                Case "A000000004"
                    Return 4
                Case "A000000005"
                    Return 4
                Case "A000000025"
                    Return 5
                Case "A000000065"
                    Return 11
                Case "A000000121"
                    Return 50
                Case "A000000152"
                    Return 6
                Case "D578000002"
                    Return 30
            End Select
        End If
        Dim cardType As New DRANEVEX.ITUCard
        ' Quotes are doubled to keep the name inside the SQL literal.
        If cardType.Fetch("Name='" & productName.Trim().Replace("'", "''") & "'") Then
            Return cardType.BBSID
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Builds the plain-text card slip stored on the order, with optional response, AID, TVR and
    ''' TSI lines only when non-empty.
    ''' </summary>
    Private Function GetReceiptText(terminalId As String, merchantId As String, timestamp As String, amount As Decimal, currencyIso As String, cardType As String,
                                    maskedPan As String, receiptNo As String, reference As String, aid As String, tvr As String, tsi As String, response As String, VerificationMethod As String) As String
        Dim parsedTime As Date
        ' The timestamp has twelve digits, two each for year, month, day, hour, minute and second;
        ' a missing or unparsable value prints the current local time.
        If Not DateTime.TryParseExact(timestamp, "yyMMddHHmmss", System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.None, parsedTime) Then
            parsedTime = Now
        End If
        Dim sb As New Text.StringBuilder
        sb.AppendLine("Terminal " & terminalId)
        sb.AppendLine("Merchant " & merchantId)
        sb.AppendLine(parsedTime.ToLongDateString() & " " & parsedTime.ToShortTimeString())
        sb.AppendLine()
        ' The "n" format uses the current culture's separators.
        sb.AppendLine(currencyIso & " " & amount.ToString("n"))
        sb.AppendLine()
        sb.AppendLine(cardType)
        sb.AppendLine(maskedPan)
        If Not String.IsNullOrEmpty(response) Then
            sb.AppendLine(response)
        End If
        If Not String.IsNullOrEmpty(aid) Then
            sb.AppendLine("AID " & aid)
        End If
        If Not String.IsNullOrEmpty(tvr) Then
            sb.AppendLine("TVR " & tvr)
        End If
        If Not String.IsNullOrEmpty(tsi) Then
            sb.AppendLine("TSI " & tsi)
        End If
        sb.AppendLine("Receipt " & receiptNo)
        sb.AppendLine("Ref " & reference)
        ' True for "@", "B", "b" or any substring of "@Bb"; an empty string also matches, so
        ' signature lines are printed.
        If "@Bb".Contains(VerificationMethod) Then
            sb.AppendLine()
            sb.AppendLine("Kontrollkode: ______________________")
            sb.AppendLine()
            sb.AppendLine("Signatur: __________________________")
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the bill for an open order found by reference, with the same 0, 1 or many outcomes
    ''' as Get, but with the string reference quote-escaped.
    ''' </summary>
    Private Function ServeTabRequest(value As String) As String
        Dim request = JsonConvert.DeserializeObject(Of TabRequest)(value)
        Dim response As New TabResponse
        Dim sl As New PELLANOR.SmartList(Of DRANEVEX.Order)("Ordertype=0 and Reference='" & Replace(request.Reference, "'", "''") & "'")
        If sl.Count = 0 Then
            response.Result = "ORDER_NOT_FOUND"
            response.Hash = Hash(response.Result)
        ElseIf sl.Count = 1 Then
            response.Result = "OK"
            response.ReceiptData = GetReceipt(sl(0))
            response.Hash = Hash(response.Result & response.ReceiptData)
        Else
            response.Result = "ERROR"
            response.Hash = Hash(response.Result)
        End If
        Dim setting = New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }
        Return JsonConvert.SerializeObject(response, setting)
    End Function

    ''' <summary>
    ''' Reprints the receipt of the most recently invoiced order with Ordertype 1 and this
    ''' reference; nothing is cached.
    ''' </summary>
    Private Function ServeReprintRequest(value As String) As String
        Dim request = JsonConvert.DeserializeObject(Of ReprintRequest)(value)
        Dim response As New ReprintResponse
        Dim order = New DRANEVEX.Order
        If Not order.Fetch("orderid=(select top 1 orderid from orders where Ordertype=1 and Reference='" & Replace(request.Reference, "'", "''") & "' order by invoicedate desc)") Then
            response.Result = "ORDER_NOT_FOUND"
            response.Hash = Hash(response.Result)
        Else
            response.Result = "OK"
            response.ReceiptData = GetReceipt(order)
            response.Hash = Hash(response.Result & response.ReceiptData)
        End If
        Dim setting = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}
        Return JsonConvert.SerializeObject(response, setting)
    End Function

    ''' <summary>
    ''' Formats a settlement receipt only from the request's data, without reading orders; the
    ''' result is always OK, and repeats are replayed like Pay.
    ''' </summary>
    Private Function ServeSettleRequest(value As String) As String
        Dim request = JsonConvert.DeserializeObject(Of SettleRequest)(value)
        Dim answerPair As KeyValuePair(Of String, String)
        Dim answer As String
        If mTerminalOperations.TryGetValue(request.TerminalId, answerPair) AndAlso answerPair.Key = request.TerminalOperationId Then
            answer = answerPair.Value
        Else
            Dim response As New SettleResponse
            response.Result = "OK"
            Dim lines As New List(Of String)
            ' VB strings have no backslash escapes, so "\40" and the "\n" joiner stay literal text
            ' and are left for the receiving side to interpret.
            lines.Add("\40Terminal " & request.TerminalId)
            lines.Add("\40Merchant " & request.MerchantId)
            lines.Add("")
            Dim parsedTime As Date
            If Not DateTime.TryParseExact(request.SettlementData.Timestamp, "yyMMddHHmmss", System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.None, parsedTime) Then
                parsedTime = Now
            End If
            lines.Add("\40" & parsedTime.ToLongDateString() & " " & parsedTime.ToShortTimeString())
            lines.Add("")
            lines.Add("\40Oppgjør " & request.SettlementData.BatchReference)
            lines.Add("")
            ' 123456 hundredths prints as 1234.56 with the culture's grouping.
            lines.Add("\40Totalt: " & (request.SettlementData.TotalAmount / 100).ToString("n"))
            response.ReceiptData = Join(lines.ToArray, "\n")
            response.Hash = Hash(response.Result & response.ReceiptData)
            Dim setting = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}
            answer = JsonConvert.SerializeObject(response, setting)
            mTerminalOperations(request.TerminalId) = New KeyValuePair(Of String, String)(request.TerminalOperationId, answer)
        End If
        Return answer
    End Function

    ''' <summary>
    ''' Builds the printable order receipt as lines joined by a literal "\n": header from setup,
    ''' order lines, total, VAT breakdown, payments, tips, amount due or change, then any stored
    ''' card slips.
    ''' </summary>
    Private Function GetReceipt(order As DRANEVEX.Order) As String
        Dim lines As List(Of String) = New List(Of String)
        Dim setup = New DRANEVEX.Setup
        Dim setupPrinting = New DRANEVEX.SetupPrinting
        lines.Add("\41\52" & setup.Name)
        If Not String.IsNullOrEmpty(setup.Name2) Then
            lines.Add("\41" & setup.Name2)
        End If
        lines.Add("\50\41Org.nr: " & setup.CompanyNo)
        lines.Add("")
        ' Cash orders get the receipt heading; any other order type gets the temporary receipt
        ' heading.
        If order.OrderType = DRANEVEX.OrderType.Cash Then
            lines.Add("\41" & setupPrinting.ReceiptText)
        Else
            lines.Add("\41" & setupPrinting.TempCashReceiptText)
        End If
        lines.Add("")
        ' Prints the current time, not the invoice date, so a reprint shows when it was printed.
        lines.Add("\40" & Now.ToShortDateString & " " & Now.ToShortTimeString & "\42" & order.ID.ToString)
        lines.Add("\40Vår ref: " & order.Employee.Name)
        lines.Add("")
        For Each orderline In order.OrderLines
            ' The count is padded to 5 characters and the description cut to 26 to keep columns
            ' aligned.
            lines.Add("\40" & orderline.Count.ToString("0.###").PadLeft(5) & " " & Left(orderline.Description, 26) & "\42" & orderline.Amount.ToString("# ##0.00"))
        Next
        lines.Add("\42\52Total " & order.Amount.ToString("# ##0.00").PadLeft(13))
        lines.Add("\50")
        For Each vs In order.VatSpecification
            If vs.VatType = DRANEVEX.VatTypeEnum.Normal Then
                lines.Add("\40          Herav " & vs.Percentage.ToString("0.#") & "% mva (" & vs.Amount.ToString("n") & ")\42" & vs.Vat.ToString("n") & "          ")
            Else
                lines.Add("\40          Ikke fradragsberettiget (" & vs.Amount.ToString("n") & ")")
            End If
        Next
        lines.Add("")
        ' Same remaining-amount rule as Get and Pay, while tips are summed for their own line.
        Dim totalAmount = order.Amount
        Dim totalTip As Decimal = 0
        For Each cp In order.CashPayments
            lines.Add("\40          " & Left(cp.Name, 20) & "\42" & cp.Amount.ToString("# ##0.00") & "          ")
            totalAmount -= (cp.Amount - cp.Tip)
            totalTip += cp.Tip
        Next
        If totalTip > 0 Then
            lines.Add("")
            lines.Add("\40          Tips\42" & totalTip.ToString("# ##0.00") & "          ")
        End If
        ' A zero balance prints neither an amount due nor change; change prints as a negative
        ' number.
        If totalAmount > 0 Then
            lines.Add("")
            lines.Add("\42\52Å betale " & totalAmount.ToString("# ##0.00"))
        ElseIf totalAmount < 0 Then
            lines.Add("")
            lines.Add("\42\52Tilbake " & totalAmount.ToString("# ##0.00"))
        End If
        If Not String.IsNullOrWhiteSpace(order.RecieptText) Then
            lines.Add("\50")
            ' Carriage returns are removed before splitting on line feeds, so CRLF and LF text
            ' give the same lines.
            For Each line In order.RecieptText.Replace(vbCr, "").Split(vbLf)
                lines.Add("\40" & line)
            Next
        End If
        Return Join(lines.ToArray(), "\n")
    End Function

    ''' <summary>
    ''' Hashes the secret followed by the values joined with single spaces, using code page 1252
    ''' bytes, into 40 uppercase hex digits. Characters outside that code page are replaced before
    ''' hashing, so the other side must encode the same way.
    ''' </summary>
    Private Function Hash(ParamArray value As String()) As String
        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim data = Encoding.GetEncoding(1252).GetBytes(mSecret & Join(value, " "))
        data = sha1.ComputeHash(data)
        Dim result = String.Empty
        For Each b In data
            result &= b.ToString("X2")
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same shape as TabResponse; used only by ServeReprintRequest.
    ''' </summary>
    Private Class ReprintResponse
        Public Result As String
        Public ReceiptData As String
        Public Hash As String
    End Class

End Class
