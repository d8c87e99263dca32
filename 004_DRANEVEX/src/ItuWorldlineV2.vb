' Drives a payment terminal through its HTTP REST API using RestSharp, offering purchase,
' reversal, refund and reconciliation through IItu and reporting back through the Display, Result
' and Print events. Connect must run first, because it builds the RestClient and the signing
' Authenticator that every request uses. Each operation builds a JSON body with a fresh GUID
' operation id and runs it on a BackgroundWorker held in mWorker, and no new operation starts
' while that field is set. The worker posts the request and retries while the terminal is
' unreachable. It then polls the dialog and status endpoints until a status maps to an
' ItuResultEventArgs, which RunWorkerCompleted raises as Result before clearing mWorker and
' pruning old traffic logs.
Imports System.Net
Imports DRANEVEX.Log
Imports RestSharp
Imports RestSharp.Authenticators

Public Class ItuWorldlineV2
    Implements IItu
    ''' <summary>
    ''' Raised from the BackgroundWorker thread by the DoWork methods and the polling helpers, and
    ''' from the caller's thread by Abort, so handlers must cope with both threads.
    ''' </summary>
    Public Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
    ''' <summary>
    ''' Raised only in RunWorkerCompleted, once for each operation that actually started; calls
    ''' ignored because another operation was running raise nothing.
    ''' </summary>
    Public Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
    ''' <summary>
    ''' Raised only in the HTTP 429 branches, and only when the status of the pending transaction
    ''' carries customer receipt text to reprint.
    ''' </summary>
    Public Event Print As EventHandler(Of ItuPrintEventArgs) Implements IItu.Print
    Public Event InputWanted As EventHandler(Of InputWantedEventArgs) Implements IItu.InputWanted

    ''' <summary>
    ''' The terminal's address ("host" or "host:port"), set through IItu.Host; the connection is
    ''' always over IP.
    ''' </summary>
    Public Property Ip As String Implements IItu.Host
    ''' <summary>
    ''' Declared Private, so callers can reach this value only through an IItu reference, where it
    ''' appears as IItu.Ip.
    ''' </summary>
    Private Property IpConnection As Boolean = True Implements IItu.Ip
    Public Property PoiId As String Implements IItu.PoiId
    Public Property BaudRate As Integer Implements IItu.BaudRate
    Public Property ComPort As Integer Implements IItu.ComPort
    Public Property OperatorId As Integer Implements IItu.OperatorId

    ''' <summary>
    ''' Created by Connect and set to Nothing by Disconnect. Every request helper dereferences it,
    ''' so an operation started or still running after Disconnect fails with a null reference.
    ''' </summary>
    Private mClient As RestClient
    Private mAuthenticator As IAuthenticator
    ''' <summary>
    ''' A value other than Nothing means an operation is in progress. Purchase, Reversal, Refund and
    ''' Reconciliation return silently while it is set, and RunWorkerCompleted clears it in its
    ''' Finally block.
    ''' </summary>
    Private mWorker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Signs each request sent through mClient. Connect attaches it, and RestSharp calls
    ''' Authenticate before executing a request.
    ''' </summary>
    Private Class Authenticator
        Implements IAuthenticator

        ''' <summary>
        ''' Sent unchanged in the Integration-Key header of every signed request.
        ''' </summary>
        Private IntegrationKey As String = "YOUR_INTEGRATION_KEY"
        ''' <summary>
        ''' Never sent itself. It opens and closes the signed text, so only a party holding the same
        ''' value can recompute the hash.
        ''' </summary>
        Private SecretKey As String = "YOUR_SECRET_KEY"
        ''' <summary>
        ''' First token of the Authorization header, which names the signing scheme to the receiving
        ''' side.
        ''' </summary>
        Private AuthMethod As String = "Samport-Keyed-Hash-v1"

        Public Sub Authenticate(client As IRestClient, request As IRestRequest) Implements IAuthenticator.Authenticate
            ' Signs only while the request's Attempts count is zero. The retry loops execute the
            ' same request object again, so later attempts keep the headers added the first time
            ' instead of adding duplicate ones.
            If request.Attempts <> 0 Then
                Return
            End If
            ' Formatted as UTC with milliseconds and a literal Z using the invariant culture, so
            ' local settings cannot change it. The same string goes into both the hash and the
            ' header, and the two must match.
            Dim timestamp As String = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", System.Globalization.CultureInfo.InvariantCulture)
            Dim body As String = String.Empty
            ' Takes the value of the request-body parameter, and the last one wins if there are
            ' several. GET requests have none, so an empty line stands in the body's place in the
            ' signed text.
            For Each p In request.Parameters
                If p.Type = ParameterType.RequestBody Then
                    body = p.Value
                End If
            Next
            ' BuildUri fills in {operationId} segments first, so the signed path is the concrete
            ' one, such as /api/v2/PaymentsAsync/<guid>/status. AbsolutePath leaves out the host,
            ' the port and any query string.
            Dim requestUri As Uri = client.BuildUri(request)
            ' Builds the signed text as secret, timestamp, method, path and body, each followed by
            ' a line feed, with the secret again at the end. The method prints as its enum name,
            ' for example POST.
            Dim toSign As String = String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}{10}",
                SecretKey, vbLf,
                timestamp, vbLf,
                request.Method, vbLf,
                requestUri.AbsolutePath, vbLf,
                body, vbLf,
                SecretKey)

            ' UTF-8 encoding makes non-ASCII characters in the JSON body hash to the same bytes on
            ' both ends.
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(toSign)

            Using hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create
                ' The SHA-256 digest is Base64-encoded so that it can travel as header text.
                Dim hash = Convert.ToBase64String(hasher.ComputeHash(bytes))
                ' The header reads "<scheme> <timestamp> <base64 hash>", separated by single
                ' spaces.
                request.AddHeader("Authorization", String.Format("{0} {1} {2}", AuthMethod, timestamp, hash))
            End Using

            request.AddHeader("Integration-Key", IntegrationKey)
        End Sub
    End Class

    Public Sub Connect() Implements IItu.Connect
        Dim mClientUriBuilder As New UriBuilder
        ' Plain HTTP, so requests and their signature headers travel unencrypted on the local
        ' network.
        mClientUriBuilder.Scheme = "HTTP"
        If Ip.Contains(":") Then
            ' Only the first two parts of the split are used, and any text after a second colon is
            ' ignored.
            Dim ipList As String() = Ip.Split(":"c)
            mClientUriBuilder.Host = ipList(0)
            Dim portAsString As String = ipList(1)
            ' TryParse writes 0 into Port when parsing fails, so the fallback below must overwrite
            ' it.
            If Not Integer.TryParse(portAsString, mClientUriBuilder.Port) Then
                mClientUriBuilder.Port = 8080
            End If
        Else
            mClientUriBuilder.Host = Ip
            mClientUriBuilder.Port = 8080
        End If
        ' Replaces any earlier client, so calling Connect again redirects all later requests,
        ' including those from a worker that is already running.
        mClient = New RestClient(mClientUriBuilder.Uri)
        ' From here on, every request through mClient carries the Authorization and
        ' Integration-Key headers.
        mClient.Authenticator = New Authenticator
    End Sub

    Public Sub Disconnect() Implements IItu.Disconnect
        ' After this, every request helper throws until Connect runs again, and a running worker
        ' would report that failure through Result.
        mClient = Nothing
    End Sub

    ''' <summary>
    ''' JSON body for PaymentsAsync. RestSharp serializes the property names as written, so the
    ''' lowercase names are the field names sent to the terminal. operationId is the key later used
    ''' for the dialog and status URLs. receiptWidth is 34 unless it is set.
    ''' </summary>
    Private Class PaymentRequest
        Public Property operationId As String
        Public Property amounts As RequestAmounts
        Public Property cashierId As String
        Public Property customData As Dictionary(Of String, String)
        Public Property printReceipt As Boolean
        Public Property manualEntry As Boolean
        Public Property receiptWidth As Integer = 34
    End Class

    ''' <summary>
    ''' base is an amount in minor units, and the callers multiply by 100. tip is nullable and stays
    ''' Nothing in both Purchase and Refund.
    ''' </summary>
    Private Class RequestAmounts
        Public Property currencySymbol As String
        Public Property base As Integer
        Public Property tip As Integer?
    End Class

    ''' <summary>
    ''' Acceptance reply to the async POSTs. Only operationId is read, and it is used to build the
    ''' dialog and status URLs.
    ''' </summary>
    Private Class StdAsyncResponse
        Public Property operationId As String
    End Class

    ''' <summary>
    ''' Reply of a successful status poll. transactionOutcome selects how
    ''' GenerateItuResultFromPaymentStatus maps it, and amounts are in minor units scaled by the
    ''' currency exponent.
    ''' </summary>
    Private Class PaymentAsyncStatusResponse
        Public Property operationId As String
        Public Property amounts As ResponseAmounts
        Public Property cardProductName As String
        Public Property emvData As ResponseEmvData
        Public Property receipt As ResponseReceipt
        Public Property verificationMethod As String

        Public Property transactionOutcome As String
        Public Property receiptNumber As String
    End Class

    ''' <summary>
    ''' Holds separate customer and merchant receipts, which the mapping functions copy into
    ''' different ItuResultEventArgs fields.
    ''' </summary>
    Private Class ResponseReceipt
        Public Property customer As ReceiptData
        Public Property merchant As ReceiptData
    End Class

    ''' <summary>
    ''' The mapping code reads shouldPrint and embeddedPlain from this type.
    ''' </summary>
    Public Class ReceiptData
        Public Property shouldPrint As Boolean
        Public Property escpos As String
        Public Property plain As String
        Public Property embeddedPlain As PlainReceipt
    End Class

    Public Class PlainReceipt
        Public Property header As String
        Public Property content As String
        Public Property footer As String

        ''' <summary>
        ''' Joins content and footer with no separator and leaves out the header. Merchant receipts
        ''' are built this way, while customer receipts take content alone.
        ''' </summary>
        Public Function GetReceipt() As String
            Return content & footer
        End Function
    End Class

    Private Class ResponseEmvData
        Public Property aid As String
    End Class

    ''' <summary>
    ''' All three amounts are integers in minor units of the currency.
    ''' </summary>
    Private Class ResponseAmounts
        Public Property currency As AmountsCurrency
        Public Property base As Integer
        Public Property total As Integer
        Public Property tip As Integer
    End Class

    ''' <summary>
    ''' exponent is the power of ten that divides the minor units. With exponent 2, a total of 12550
    ''' becomes 12550 / 10^2 = 125.5.
    ''' </summary>
    Private Class AmountsCurrency
        Public Property code As String
        Public Property symbol As String
        Public Property exponent As Integer
    End Class

    ''' <summary>
    ''' CheckDialog displays only text from this reply.
    ''' </summary>
    Private Class DialogsResponse
        Public Property title As String
        Public Property text As String
        Public Property options As Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' Body for the Prints request, carrying the receipt text to print on the terminal.
    ''' </summary>
    Private Class PrintRequest
        Public Property receiptData As String
    End Class

    ''' <summary>
    ''' receiptNumber identifies the transaction to reverse. It is the same field that payment
    ''' results expose as InternalReference.
    ''' </summary>
    Private Class ReversalRequest
        Public Property operationId As String
        Public Property receiptNumber As String
    End Class

    ''' <summary>
    ''' Reversal status carries no amounts or card data, so its mapping sets only the outcome and
    ''' the receipts.
    ''' </summary>
    Private Class ReversalAsyncStatusResponse
        Public Property operationId As String
        Public Property receipt As ResponseReceipt
        Public Property transactionOutcome As String
        Public Property printReceipt As Boolean
    End Class

    ''' <summary>
    ''' Same shape as PaymentRequest, sent to RefundsAsync; Refund leaves cashierId and customData
    ''' unset.
    ''' </summary>
    Private Class RefundRequest
        Public Property operationId As String
        Public Property amounts As RequestAmounts
        Public Property cashierId As String
        Public Property customData As Dictionary(Of String, String)
        Public Property printReceipt As Boolean
        Public Property manualEntry As Boolean
        Public Property receiptWidth As Integer = 34
    End Class

    ''' <summary>
    ''' Same shape as the payment status, so GenerateItuResultFromRefundStatus can copy the same
    ''' fields.
    ''' </summary>
    Private Class RefundAsyncStatusResponse
        Public Property operationId As String
        Public Property amounts As ResponseAmounts
        Public Property cardProductName As String
        Public Property emvData As ResponseEmvData
        Public Property receipt As ResponseReceipt
        Public Property verificationMethod As String

        Public Property transactionOutcome As String
        Public Property receiptNumber As String
    End Class

    ''' <summary>
    ''' Body for CapturesAsync, which Reconciliation sends. It carries only the operation id and the
    ''' receipt options.
    ''' </summary>
    Private Class CaptureRequest
        Public Property operationId As String
        Public Property printReceipt As Boolean
        Public Property receiptWidth As Integer = 34
    End Class

    Private Class CaptureAsyncStatusResponse
        Public Property operationId As String
        ''' <summary>
        ''' One entry per card product, each with payment and refund totals that are netted into
        ''' ItuCardTotal.
        ''' </summary>
        Public Property cardTotals As List(Of cardTotal)
        Public Property receipt As ResponseReceipt

        Public Property transactionOutcome As String
        Public Property receiptNumber As String
    End Class

    Private Class cardTotal
        Public Property cardProduct As String
        Public Property payments As paymentsInfo
        Public Property refunds As paymentsInfo
    End Class

    ''' <summary>
    ''' Only amounts is read when netting totals; numberOfPayments is deserialized and then left
    ''' alone.
    ''' </summary>
    Private Class paymentsInfo
        Public Property numberOfPayments As Integer
        Public Property amounts As ResponseAmounts
    End Class
    ''' <summary>
    ''' Returns without raising any event if an operation is already running, so an ignored call
    ''' gets no Result.
    ''' </summary>
    Public Sub Purchase(amount As Decimal, cashBackAmount As Decimal) Implements IItu.Purchase
        If mWorker IsNot Nothing Then
            Return
        End If
        ' amount * 100 is converted implicitly from Decimal to Integer, which rounds half to even.
        ' For example, 125.50 becomes 12550 and 12.345 becomes 1234.5, which rounds to 1234. The
        ' currency and the factor of 100 are fixed.
        Dim param As New PaymentRequest With {
            .operationId = Guid.NewGuid.ToString,
            .amounts = New RequestAmounts With {
                .currencySymbol = "NOK",
                .base = amount * 100
            },
            .cashierId = "Kari"
        }
        ' A new worker is created for each operation. WorkerSupportsCancellation must be True, or
        ' the CancelAsync call in Abort would throw.
        mWorker = New System.ComponentModel.BackgroundWorker
        mWorker.WorkerSupportsCancellation = True
        AddHandler mWorker.DoWork, AddressOf DoPurchaseWork
        AddHandler mWorker.RunWorkerCompleted, AddressOf RunWorkerCompleted
        ' param arrives in DoPurchaseWork as e.Argument.
        mWorker.RunWorkerAsync(param)
    End Sub
    ''' <summary>
    ''' Shared by all four operations. It checks the outcomes in order: cancellation, then an
    ''' exception, then a missing result, then the result itself, so that exactly one Result event
    ''' is raised.
    ''' </summary>
    Private Sub RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            ' e.Cancelled becomes true only when the pre-acceptance retry loop sets e.Cancel; the
            ' polling loop never does.
            If e.Cancelled Then
                RaiseEvent Result(Me, New ItuResultEventArgs With {
                                  .Success = False,
                                  .ErrorMessage = "Avbrutt"
                                  })
            ElseIf e.Error IsNot Nothing Then
                ' Any exception thrown inside a DoWork method reaches this point as e.Error, and
                ' its message is appended to the communication-failure text.
                RaiseEvent Result(Me, New ItuResultEventArgs With {
                                  .Success = False,
                                  .ErrorMessage = "Kommunikasjon med bankterminal feilet med feilmeldin: " & e.Error.Message
                                  })
            ElseIf e.Result Is Nothing Then
                ' Covers a DoWork method that returned without setting e.Result.
                RaiseEvent Result(Me, New ItuResultEventArgs With {
                                  .Success = False,
                                  .ErrorMessage = "Mottok ikke noe resultat fra bankterminalen. Sjekk manuelt."
                                  })
            Else
                ' In the remaining case, e.Result was set by the DoWork method to an
                ' ItuResultEventArgs and is passed on unchanged.
                RaiseEvent Result(Me, CType(e.Result, ItuResultEventArgs))
            End If
        Catch ex As Exception
            ' The exception is rethrown, but Finally still runs first, so mWorker is cleared even
            ' when a Result handler throws. CleanUpOldLog is then skipped.
            Throw
        Finally
            ' Clearing mWorker is what lets the next Purchase, Reversal, Refund or Reconciliation
            ' start.
            mWorker.Dispose()
            mWorker = Nothing
        End Try
        ' Old traffic logs are pruned after each operation that completes without an exception
        ' from a Result handler.
        CleanUpOldLog()
    End Sub
    ''' <summary>
    ''' Runs on the worker thread in three stages: post the payment, retry while the terminal is
    ''' unreachable, then handle a rejection or poll until a status arrives.
    ''' </summary>
    Private Sub DoPurchaseWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Dim request As New RestRequest("/api/v2/PaymentsAsync", Method.POST)
        ' The same request object, with the same body and operationId, is sent on every retry, so
        ' repeated attempts all refer to one operation.
        request.AddJsonBody(e.Argument)
        ' The 2000 ms timeout bounds each attempt. A timeout here counts as an unreachable
        ' terminal and triggers a retry.
        request.Timeout = 2000
        Dim response As IRestResponse(Of StdAsyncResponse) = mClient.Execute(Of StdAsyncResponse)(request)
        LogRequestAndResponse(request, response)

        Dim nrOfTriesOnDeadSystem As Integer
        ' AndAlso binds tighter than OrElse, so this retries on a timeout, on any 5xx reply, or on
        ' status 0 together with a transport error. For example, a refused connection gives 0 with
        ' Error and retries, while a 404 leaves the loop. There is no cap on the number of
        ' attempts.
        Do While response.ResponseStatus = ResponseStatus.TimedOut OrElse
            response.StatusCode >= 500 OrElse
            response.StatusCode = 0 AndAlso response.ResponseStatus = ResponseStatus.Error
            ' Cancellation is checked only before each retry. Because the terminal has not
            ' accepted anything yet, setting e.Cancel makes RunWorkerCompleted report the
            ' operation as cancelled.
            If worker.CancellationPending Then
                e.Cancel = True
                Return
            End If
            nrOfTriesOnDeadSystem += 1
            ' The attempt counter starts at 1 on the first retry and is shown to the user once a
            ' second.
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Bankterminalen svarer ikke, forsøk nr... " & nrOfTriesOnDeadSystem})
            Threading.Thread.Sleep(1000)
            response = mClient.Execute(Of StdAsyncResponse)(request)
            LogRequestAndResponse(request, response)
        Loop

        ' At this point the reply was not a retry case. Anything outside 200–299 ends the
        ' operation with a failed result.
        If response.StatusCode < 200 OrElse response.StatusCode > 299 Then
            ' A null ErrorException means an HTTP reply was received. Otherwise a transport or
            ' deserialization error occurred, and its message is used instead.
            If response.ErrorException Is Nothing Then
                Dim msg As New ItuResultEventArgs
                msg.Success = False
                ' A 429 reply is treated as a sign of an earlier transaction still pending on the
                ' terminal. The code fetches that transaction's status from the operationId in the
                ' reply body and maps it. The result reported to the user fails in either case,
                ' and the message explains what was found.
                If response.StatusCode = 429 Then
                    'Kan enten være pågående trans eller du har sendt for mange sjekker av status eller du sjekker status for en trans som tidligere har vært utført.
                    'Nå antar vi at vi har for mange pågående parallelle polls. Det gjelder å ikke spamme på fort.
                    'eller at det er en pågående transaksjon, da bør vi si til brukeren at det er betalt f.eks 121 kr med kort: *. Prøv med avbryt og så eventuelt gå til tidligere transaksjoner og legg til kvittering.  Prøv betaling på nytt dersom det ikke sås er betalt. ** Dersom minst en transaksjon var utført dette går vi gjennom dette over nåv

                    'og vi må sjekke om du fikk status for denne transaksjonen.
                    Dim paymentStatus As PaymentAsyncStatusResponse = GetPaymentStatus(response.Data.operationId)
                    Dim paymentResult As ItuResultEventArgs = GenerateItuResultFromPaymentStatus(paymentStatus)
                    If paymentResult.Success Then
                        ' The summary and amount of the pending transaction go to the general log,
                        ' followed by its customer receipt, so that a payment made outside this
                        ' operation can be traced.
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary, paymentResult.Amount, 0, True)
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi av bankkvittering:" & vbCrLf & paymentResult.CustomerReceipt)

                        ' Reprints the pending transaction's customer receipt through the Print
                        ' event when it has text, and otherwise only states the amount. For
                        ' example, 121 formats as "121.00" in a culture with two decimal places.
                        If String.IsNullOrWhiteSpace(paymentStatus?.receipt?.customer?.embeddedPlain.content) Then
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr", paymentResult.Amount)
                        Else
                            RaiseEvent Print(Me, New ItuPrintEventArgs With {
                                             .CashierReceipt = True,
                                             .Text = paymentStatus.receipt.customer.embeddedPlain.content
                                             })
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr. Kopi av den transaksjonen er skrevet ut", paymentResult.Amount)
                        End If

                    Else
                        ' The summary goes to the general log even when nothing was paid, and the
                        ' user is asked to try again.
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary)
                        msg.ErrorMessage = "Prøv på nytt. (Det var en pågående transaksjon på terminalen. Det var ikke betalt noe. Det er skrevet til loggen)"
                    End If
                    e.Result = msg
                    Return
                Else
                    ' Any other HTTP error reports the reply's status description as the message.
                    msg.ErrorMessage = response.StatusDescription
                End If
                e.Result = msg
            Else
                ' A transport or deserialization failure reports RestSharp's error message.
                e.Result = New ItuResultEventArgs With {
                                  .Success = False,
                                  .ErrorMessage = response.ErrorMessage
                                  }
            End If
            Return
        End If

        ' e.Cancel stays False in this loop, so the loop ends only through the Return once a
        ' status arrives. Each pass shows the terminal's dialog, sends an abort if cancellation is
        ' pending, and then polls the status. No Sleep is used, so the request round trips and
        ' timeouts set the pace.
        Do While Not e.Cancel
            CheckDialog(response.Data.operationId)
            If worker.CancellationPending Then
                ' CancellationPending stays true once set, so the abort request is sent again on
                ' every pass until a status arrives.
                ItuAbort()
            End If

            ' Nothing means the operation is still in progress or the poll failed, and the loop
            ' polls again.
            Dim status As PaymentAsyncStatusResponse = GetPaymentStatus(response.Data.operationId)
            If status IsNot Nothing Then
                e.Result = GenerateItuResultFromPaymentStatus(status)
                Return
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Maps a payment status to the result type, copying the receipts first and then the fields
    ''' that depend on the outcome. A Nothing input returns Nothing, which RunWorkerCompleted
    ''' reports as "no result".
    ''' </summary>
    Private Function GenerateItuResultFromPaymentStatus(paymentStatus As PaymentAsyncStatusResponse) As ItuResultEventArgs
        If paymentStatus Is Nothing Then
            Return Nothing
        End If
        Dim itures As New ItuResultEventArgs
        ' The null-conditional chain lets a missing receipt, customer or embeddedPlain skip the
        ' copy instead of throwing.
        If paymentStatus?.receipt?.customer?.embeddedPlain IsNot Nothing Then
            If paymentStatus.receipt.customer.shouldPrint Then
                itures.CustomerReceipt = paymentStatus.receipt.customer.embeddedPlain.content
            End If
        End If
        ' On a missing merchant receipt the chain yields a Nothing Boolean?, which If treats as
        ' False.
        If paymentStatus?.receipt?.merchant?.shouldPrint Then
            If paymentStatus.receipt.merchant.embeddedPlain IsNot Nothing Then
                itures.MerchantReceipt = paymentStatus.receipt.merchant.embeddedPlain.GetReceipt
            End If
        End If

        Select Case paymentStatus.transactionOutcome
            Case "Approved"
                itures.CardName = paymentStatus.cardProductName
                itures.Aid = paymentStatus?.emvData?.aid
                ' Scales minor units to a currency amount. A total of 12550 with exponent 2 gives
                ' 125.5. The ^ operator produces a Double.
                itures.Amount = paymentStatus.amounts.total / (10 ^ paymentStatus.amounts.currency.exponent)
                ' The tip is scaled the same way and reported as Extra. A tip of 0 gives 0.
                itures.Extra = paymentStatus.amounts.tip / (10 ^ paymentStatus.amounts.currency.exponent)
                ' The receipt number becomes InternalReference, the value that
                ' ReversalRequest.receiptNumber expects.
                itures.InternalReference = paymentStatus.receiptNumber
                itures.Success = True

            Case "Declined"
                itures.Success = False
                itures.ErrorMessage = "Avvist"
            Case "Cancelled"
                itures.Success = False
                itures.ErrorMessage = "Avbrutt"
            ' Any other outcome text, including a missing one, counts as a failure with an unknown
            ' reason.
            Case Else
                itures.Success = False
                itures.ErrorMessage = "Feilet av ukjent grunn"
        End Select

        Return itures
    End Function
    ''' <summary>
    ''' Like Purchase, this returns silently while another operation runs. transactionId is sent as
    ''' the receipt number of the transaction to reverse.
    ''' </summary>
    Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
        If mWorker IsNot Nothing Then
            Return
        End If
        Dim param As New ReversalRequest With {
            .operationId = Guid.NewGuid.ToString,
            .receiptNumber = transactionId
            }
        mWorker = New System.ComponentModel.BackgroundWorker
        mWorker.WorkerSupportsCancellation = True
        AddHandler mWorker.DoWork, AddressOf DoReversalWork
        AddHandler mWorker.RunWorkerCompleted, AddressOf RunWorkerCompleted
        mWorker.RunWorkerAsync(param)
    End Sub
    ''' <summary>
    ''' Follows the same three stages as DoPurchaseWork against ReversalsAsync. Only the polling
    ''' stage uses the reversal-specific status call and mapping.
    ''' </summary>
    Private Sub DoReversalWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Dim request As New RestRequest("/api/v2/ReversalsAsync", Method.POST)
        request.AddJsonBody(e.Argument)
        ' The same 2000 ms per-attempt limit applies. A timeout sends control into the retry loop
        ' below.
        request.Timeout = 2000
        Dim response As IRestResponse(Of StdAsyncResponse) = mClient.Execute(Of StdAsyncResponse)(request)
        LogRequestAndResponse(request, response)

        Dim nrOfTriesOnDeadSystem As Integer
        ' Uses the same retry condition as the purchase flow: a timeout, any 5xx reply, or status
        ' 0 with a transport error, with no cap on attempts.
        Do While response.ResponseStatus = ResponseStatus.TimedOut OrElse
            response.StatusCode >= 500 OrElse
            response.StatusCode = 0 AndAlso response.ResponseStatus = ResponseStatus.Error
            If worker.CancellationPending Then
                e.Cancel = True
                Return
            End If
            nrOfTriesOnDeadSystem += 1
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Bankterminalen svarer ikke, forsøk nr... " & nrOfTriesOnDeadSystem})
            Threading.Thread.Sleep(1000)
            response = mClient.Execute(Of StdAsyncResponse)(request)
            LogRequestAndResponse(request, response)
        Loop

        If response.StatusCode < 200 OrElse response.StatusCode > 299 Then
            If response.ErrorException Is Nothing Then
                Dim msg As New ItuResultEventArgs
                msg.Success = False
                If response.StatusCode = 429 Then
                    'Kan enten være pågående trans eller du har sendt for mange sjekker av status eller du sjekker status for en trans som tidligere har vært utført.
                    'Nå antar vi at vi har for mange pågående parallelle polls. Det gjelder å ikke spamme på fort.
                    'eller at det er en pågående transaksjon, da bør vi si til brukeren at det er betalt f.eks 121 kr med kort: *. Prøv med avbryt og så eventuelt gå til tidligere transaksjoner og legg til kvittering.  Prøv betaling på nytt dersom det ikke sås er betalt. ** Dersom minst en transaksjon var utført dette går vi gjennom dette over nåv

                    'og vi må sjekke om du fikk status for denne transaksjonen.
                    Dim paymentStatus As PaymentAsyncStatusResponse = GetPaymentStatus(response.Data.operationId)
                    Dim paymentResult As ItuResultEventArgs = GenerateItuResultFromPaymentStatus(paymentStatus)
                    If paymentResult.Success Then
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary, paymentResult.Amount, 0, True)
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi av bankkvittering:" & vbCrLf & paymentResult.CustomerReceipt)

                        If String.IsNullOrWhiteSpace(paymentStatus?.receipt?.customer?.embeddedPlain.content) Then
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr", paymentResult.Amount)
                        Else
                            RaiseEvent Print(Me, New ItuPrintEventArgs With {
                                             .CashierReceipt = True,
                                             .Text = paymentStatus.receipt.customer.embeddedPlain.content
                                             })
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr. Kopi av den transaksjonen er skrevet ut", paymentResult.Amount)
                        End If

                    Else
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary)
                        msg.ErrorMessage = "Prøv på nytt. (Det var en pågående transaksjon på terminalen. Det var ikke betalt noe. Det er skrevet til loggen)"
                    End If
                    e.Result = msg
                    Return
                Else
                    msg.ErrorMessage = response.StatusDescription
                End If
                e.Result = msg
            Else
                e.Result = New ItuResultEventArgs With {
                                  .Success = False,
                                  .ErrorMessage = response.ErrorMessage
                                  }
            End If
            Return
        End If

        ' As in the purchase flow, only a returned status ends this loop. Cancellation leads to
        ' repeated abort requests, not to an immediate exit.
        Do While Not e.Cancel
            CheckDialog(response.Data.operationId)

            If worker.CancellationPending Then
                ItuAbort()
            End If

            ' Nothing means the reversal is still in progress or the poll failed.
            Dim status As ReversalAsyncStatusResponse = GetReversalStatus(response.Data.operationId)
            If status IsNot Nothing Then
                e.Result = GenerateItuResultFromReversalStatus(status)
                Return
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Reversal results carry only success, the error text and the receipts. Amount, card name and
    ''' reference stay at their defaults.
    ''' </summary>
    Private Function GenerateItuResultFromReversalStatus(reversalStatus As ReversalAsyncStatusResponse) As ItuResultEventArgs
        If reversalStatus Is Nothing Then
            Return Nothing
        End If
        Dim itures As New ItuResultEventArgs
        If reversalStatus?.receipt?.customer?.embeddedPlain IsNot Nothing Then
            If reversalStatus.receipt.customer.shouldPrint Then
                itures.CustomerReceipt = reversalStatus.receipt.customer.embeddedPlain.content
            End If
        End If
        If reversalStatus?.receipt?.merchant?.shouldPrint Then
            If reversalStatus.receipt.merchant.embeddedPlain IsNot Nothing Then
                itures.MerchantReceipt = reversalStatus.receipt.merchant.embeddedPlain.GetReceipt
            End If
        End If

        ' Uses the same outcome strings and messages as the payment mapping.
        Select Case reversalStatus.transactionOutcome
            Case "Approved"
                itures.Success = True

            Case "Declined"
                itures.Success = False
                itures.ErrorMessage = "Avvist"
            Case "Cancelled"
                itures.Success = False
                itures.ErrorMessage = "Avbrutt"
            Case Else
                itures.Success = False
                itures.ErrorMessage = "Feilet av ukjent grunn"
        End Select

        Return itures
    End Function
    ''' <summary>
    ''' The refund amount is converted to minor units the same way as in Purchase, for example 50.00
    ''' to 5000. The call is ignored while another operation runs.
    ''' </summary>
    Public Sub Refund(amount As Decimal) Implements IItu.Refund
        If mWorker IsNot Nothing Then
            Return
        End If
        Dim param As New RefundRequest With {
            .operationId = Guid.NewGuid.ToString,
            .amounts = New RequestAmounts With {
                .currencySymbol = "NOK",
                .base = amount * 100
            }
        }
        ' Completion goes through the shared RunWorkerCompleted, which clears mWorker for the next
        ' operation.
        mWorker = New System.ComponentModel.BackgroundWorker
        mWorker.WorkerSupportsCancellation = True
        AddHandler mWorker.DoWork, AddressOf DoRefundWork
        AddHandler mWorker.RunWorkerCompleted, AddressOf RunWorkerCompleted
        mWorker.RunWorkerAsync(param)
    End Sub
    ''' <summary>
    ''' Follows the same three stages as DoPurchaseWork against RefundsAsync, polling
    ''' GetRefundStatus once the terminal accepts the refund.
    ''' </summary>
    Private Sub DoRefundWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Dim request As New RestRequest("/api/v2/RefundsAsync", Method.POST)
        request.AddJsonBody(e.Argument)
        ' The same 2000 ms per-attempt limit applies. A timeout sends control into the retry loop
        ' below.
        request.Timeout = 2000
        Dim response As IRestResponse(Of StdAsyncResponse) = mClient.Execute(Of StdAsyncResponse)(request)
        LogRequestAndResponse(request, response)

        Dim nrOfTriesOnDeadSystem As Integer
        Do While response.ResponseStatus = ResponseStatus.TimedOut OrElse
            response.StatusCode >= 500 OrElse
            response.StatusCode = 0 AndAlso response.ResponseStatus = ResponseStatus.Error
            If worker.CancellationPending Then
                e.Cancel = True
                Return
            End If
            nrOfTriesOnDeadSystem += 1
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Bankterminalen svarer ikke, forsøk nr... " & nrOfTriesOnDeadSystem})
            Threading.Thread.Sleep(1000)
            response = mClient.Execute(Of StdAsyncResponse)(request)
            LogRequestAndResponse(request, response)
        Loop

        If response.StatusCode < 200 OrElse response.StatusCode > 299 Then
            If response.ErrorException Is Nothing Then
                Dim msg As New ItuResultEventArgs
                msg.Success = False
                If response.StatusCode = 429 Then
                    'Kan enten være pågående trans eller du har sendt for mange sjekker av status eller du sjekker status for en trans som tidligere har vært utført.
                    'Nå antar vi at vi har for mange pågående parallelle polls. Det gjelder å ikke spamme på fort.
                    'eller at det er en pågående transaksjon, da bør vi si til brukeren at det er betalt f.eks 121 kr med kort: *. Prøv med avbryt og så eventuelt gå til tidligere transaksjoner og legg til kvittering.  Prøv betaling på nytt dersom det ikke sås er betalt. ** Dersom minst en transaksjon var utført dette går vi gjennom dette over nåv

                    'og vi må sjekke om du fikk status for denne transaksjonen.
                    Dim paymentStatus As PaymentAsyncStatusResponse = GetPaymentStatus(response.Data.operationId)
                    Dim paymentResult As ItuResultEventArgs = GenerateItuResultFromPaymentStatus(paymentStatus)
                    If paymentResult.Success Then
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary, paymentResult.Amount, 0, True)
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi av bankkvittering:" & vbCrLf & paymentResult.CustomerReceipt)

                        If String.IsNullOrWhiteSpace(paymentStatus?.receipt?.customer?.embeddedPlain.content) Then
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr", paymentResult.Amount)
                        Else
                            RaiseEvent Print(Me, New ItuPrintEventArgs With {
                                             .CashierReceipt = True,
                                             .Text = paymentStatus.receipt.customer.embeddedPlain.content
                                             })
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr. Kopi av den transaksjonen er skrevet ut", paymentResult.Amount)
                        End If

                    Else
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary)
                        msg.ErrorMessage = "Prøv på nytt. (Det var en pågående transaksjon på terminalen. Det var ikke betalt noe. Det er skrevet til loggen)"
                    End If
                    e.Result = msg
                    Return
                Else
                    msg.ErrorMessage = response.StatusDescription
                End If
                e.Result = msg
            Else
                e.Result = New ItuResultEventArgs With {
                                  .Success = False,
                                  .ErrorMessage = response.ErrorMessage
                                  }
            End If
            Return
        End If

        ' Only a returned refund status ends this loop.
        Do While Not e.Cancel
            CheckDialog(response.Data.operationId)

            If worker.CancellationPending Then
                ItuAbort()
            End If

            Dim status As RefundAsyncStatusResponse = GetRefundStatus(response.Data.operationId)
            If status IsNot Nothing Then
                e.Result = GenerateItuResultFromRefundStatus(status)
                Return
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Maps a refund exactly as a payment is mapped, so Amount comes out as a positive value in
    ''' currency units, for example 5000 with exponent 2 giving 50.
    ''' </summary>
    Private Function GenerateItuResultFromRefundStatus(refundStatus As RefundAsyncStatusResponse) As ItuResultEventArgs
        If refundStatus Is Nothing Then
            Return Nothing
        End If
        Dim itures As New ItuResultEventArgs
        If refundStatus?.receipt?.customer?.embeddedPlain IsNot Nothing Then
            If refundStatus.receipt.customer.shouldPrint Then
                itures.CustomerReceipt = refundStatus.receipt.customer.embeddedPlain.content
            End If
        End If
        If refundStatus?.receipt?.merchant?.shouldPrint Then
            If refundStatus.receipt.merchant.embeddedPlain IsNot Nothing Then
                itures.MerchantReceipt = refundStatus.receipt.merchant.embeddedPlain.GetReceipt
            End If
        End If

        Select Case refundStatus.transactionOutcome
            Case "Approved"
                itures.CardName = refundStatus.cardProductName
                itures.Aid = refundStatus?.emvData?.aid
                itures.Amount = refundStatus.amounts.total / (10 ^ refundStatus.amounts.currency.exponent)
                itures.Extra = refundStatus.amounts.tip / (10 ^ refundStatus.amounts.currency.exponent)
                itures.InternalReference = refundStatus.receiptNumber
                itures.Success = True

            Case "Declined"
                itures.Success = False
                itures.ErrorMessage = "Avvist"
            Case "Cancelled"
                itures.Success = False
                itures.ErrorMessage = "Avbrutt"
            Case Else
                itures.Success = False
                itures.ErrorMessage = "Feilet av ukjent grunn"
        End Select

        Return itures
    End Function
    Public Sub Deposit(amount As Decimal) Implements IItu.Deposit
    End Sub

    ''' <summary>
    ''' Starts an end-of-day capture on the terminal. Like the other operations, it is ignored while
    ''' mWorker is set.
    ''' </summary>
    Public Sub Reconciliation() Implements IItu.Reconciliation
        If mWorker IsNot Nothing Then
            Return
        End If
        Dim param As New CaptureRequest With {
            .operationId = Guid.NewGuid.ToString
            }
        mWorker = New System.ComponentModel.BackgroundWorker
        mWorker.WorkerSupportsCancellation = True
        AddHandler mWorker.DoWork, AddressOf DoCaptureWork
        AddHandler mWorker.RunWorkerCompleted, AddressOf RunWorkerCompleted
        mWorker.RunWorkerAsync(param)
    End Sub
    ''' <summary>
    ''' Follows the same three stages as DoPurchaseWork against CapturesAsync, polling
    ''' GetCaptureStatus once the terminal accepts the capture.
    ''' </summary>
    Private Sub DoCaptureWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Dim request As New RestRequest("/api/v2/CapturesAsync", Method.POST)
        request.AddJsonBody(e.Argument)
        ' The same 2000 ms per-attempt limit applies. A timeout sends control into the retry loop
        ' below.
        request.Timeout = 2000
        Dim response As IRestResponse(Of StdAsyncResponse) = mClient.Execute(Of StdAsyncResponse)(request)
        LogRequestAndResponse(request, response)

        Dim nrOfTriesOnDeadSystem As Integer
        Do While response.ResponseStatus = ResponseStatus.TimedOut OrElse
            response.StatusCode >= 500 OrElse
            response.StatusCode = 0 AndAlso response.ResponseStatus = ResponseStatus.Error
            If worker.CancellationPending Then
                e.Cancel = True
                Return
            End If
            nrOfTriesOnDeadSystem += 1
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Bankterminalen svarer ikke, forsøk nr... " & nrOfTriesOnDeadSystem})
            Threading.Thread.Sleep(1000)
            response = mClient.Execute(Of StdAsyncResponse)(request)
            LogRequestAndResponse(request, response)
        Loop

        If response.StatusCode < 200 OrElse response.StatusCode > 299 Then
            If response.ErrorException Is Nothing Then
                Dim msg As New ItuResultEventArgs
                msg.Success = False
                If response.StatusCode = 429 Then
                    'Kan enten være pågående trans eller du har sendt for mange sjekker av status eller du sjekker status for en trans som tidligere har vært utført.
                    'Nå antar vi at vi har for mange pågående parallelle polls. Det gjelder å ikke spamme på fort.
                    'eller at det er en pågående transaksjon, da bør vi si til brukeren at det er betalt f.eks 121 kr med kort: *. Prøv med avbryt og så eventuelt gå til tidligere transaksjoner og legg til kvittering.  Prøv betaling på nytt dersom det ikke sås er betalt. ** Dersom minst en transaksjon var utført dette går vi gjennom dette over nåv

                    'og vi må sjekke om du fikk status for denne transaksjonen.
                    Dim paymentStatus As PaymentAsyncStatusResponse = GetPaymentStatus(response.Data.operationId)
                    Dim paymentResult As ItuResultEventArgs = GenerateItuResultFromPaymentStatus(paymentStatus)
                    If paymentResult.Success Then
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary, paymentResult.Amount, 0, True)
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi av bankkvittering:" & vbCrLf & paymentResult.CustomerReceipt)

                        If String.IsNullOrWhiteSpace(paymentStatus?.receipt?.customer?.embeddedPlain.content) Then
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr", paymentResult.Amount)
                        Else
                            RaiseEvent Print(Me, New ItuPrintEventArgs With {
                                             .CashierReceipt = True,
                                             .Text = paymentStatus.receipt.customer.embeddedPlain.content
                                             })
                            msg.ErrorMessage = String.Format("Det var en pågående transaksjon på terminalen. Det var betalt {0:n} kr. Kopi av den transaksjonen er skrevet ut", paymentResult.Amount)
                        End If

                    Else
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Resultat av uhentet pågående trans på bankterminalen: " & paymentResult.GetSummary)
                        msg.ErrorMessage = "Prøv på nytt. (Det var en pågående transaksjon på terminalen. Det var ikke betalt noe. Det er skrevet til loggen)"
                    End If
                    e.Result = msg
                    Return
                Else
                    msg.ErrorMessage = response.StatusDescription
                End If
                e.Result = msg
            Else
                e.Result = New ItuResultEventArgs With {
                                  .Success = False,
                                  .ErrorMessage = response.ErrorMessage
                                  }
            End If
            Return
        End If

        ' Only a returned capture status ends this loop.
        Do While Not e.Cancel
            CheckDialog(response.Data.operationId)

            If worker.CancellationPending Then
                ItuAbort()
            End If

            Dim status As CaptureAsyncStatusResponse = GetCaptureStatus(response.Data.operationId)
            If status IsNot Nothing Then
                e.Result = GenerateItuResultFromCaptureStatus(status)
                Return
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Maps a capture status to the result. When approved, it adds one net total per card product
    ''' to CardTotals.
    ''' </summary>
    Private Function GenerateItuResultFromCaptureStatus(captureStatus As CaptureAsyncStatusResponse) As ItuResultEventArgs
        If captureStatus Is Nothing Then
            Return Nothing
        End If
        Dim itures As New ItuResultEventArgs
        If captureStatus?.receipt?.customer?.embeddedPlain IsNot Nothing Then
            If captureStatus.receipt.customer.shouldPrint Then
                itures.CustomerReceipt = captureStatus.receipt.customer.embeddedPlain.content
            End If
        End If
        If captureStatus?.receipt?.merchant?.shouldPrint Then
            If captureStatus.receipt.merchant.embeddedPlain IsNot Nothing Then
                itures.MerchantReceipt = captureStatus.receipt.merchant.embeddedPlain.GetReceipt
            End If
        End If

        Select Case captureStatus.transactionOutcome
            Case "Approved"
                itures.InternalReference = captureStatus.receiptNumber
                ' Without cardTotals, CardTotals stays at its default and the capture still counts
                ' as approved.
                If captureStatus.cardTotals IsNot Nothing Then
                    itures.CardTotals = New List(Of ItuCardTotal)
                    For Each ct As cardTotal In captureStatus.cardTotals
                        Dim xyz As New ItuCardTotal
                        xyz.CardName = ct.cardProduct
                        ' Each card entry must carry both payments and refunds with amounts and a
                        ' currency. The net is payments minus refunds: with exponent 2, 50000 and
                        ' 10000 give 500 − 100 = 400.
                        xyz.TotalAmount = ct.payments.amounts.total / (10 ^ ct.payments.amounts.currency.exponent)
                        xyz.TotalAmount -= (ct.refunds.amounts.total / (10 ^ ct.refunds.amounts.currency.exponent))
                        itures.CardTotals.Add(xyz)
                    Next
                End If
                itures.Success = True

            Case "Declined"
                itures.Success = False
                itures.ErrorMessage = "Avvist"
            Case "Cancelled"
                itures.Success = False
                itures.ErrorMessage = "Avbrutt"
            Case Else
                itures.Success = False
                itures.ErrorMessage = "Feilet av ukjent grunn"
        End Select

        Return itures
    End Function
    ''' <summary>
    ''' Does nothing when no operation is running. Otherwise it shows a message and requests
    ''' cancellation.
    ''' </summary>
    Public Sub Abort() Implements IItu.Abort
        If mWorker IsNot Nothing Then
            'WorldlineV2 har ikke noen avbryt, og det anbefales at du begynner å poll på reversering 3 sekunder etter at du har bedt om full tilbakeføring. Avbrudd kan være problematisk å få til i praksis. Trådløse løsninger kan svikte under avbrudd (ting som allerede har skjedd med 2 klart definerte resultater: betalt eller ikke betalt. Avbryting er ikke noe mer).
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Prøver å avbryte..."})
            ' CancelAsync only sets CancellationPending. Before the terminal accepts the request,
            ' this ends the worker as cancelled; during polling, it causes abort requests until a
            ' status arrives.
            Me.mWorker.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' Shows the terminal's current dialog text during polling. Its reply is not logged, and a
    ''' non-2xx reply is ignored.
    ''' </summary>
    Private Sub CheckDialog(operationId As String)
        Dim request As New RestRequest("/api/v2/Dialogs/{operationId}", Method.GET)
        request.AddUrlSegment("operationId", operationId)
        ' A 1000 ms timeout keeps a slow dialog call from holding up the status poll that follows.
        request.Timeout = 1000
        Dim response As IRestResponse(Of DialogsResponse) = mClient.Execute(Of DialogsResponse)(request)
        If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = response.Data.text})
        End If
    End Sub

    ''' <summary>
    ''' Posts an abort with no body or operation id, logs the exchange, and reports whether the
    ''' terminal accepted it.
    ''' </summary>
    Private Sub ItuAbort()
        Dim request As New RestRequest("/api/v2/Abort", Method.POST)
        request.Timeout = 1000
        Dim response As IRestResponse = mClient.Execute(request)
        LogRequestAndResponse(request, response)
        If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Forespørsel om å avbryte er sendt til terminalen"})
        Else
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Klarte ikke å sende avbryt til terminalen..."})
        End If

    End Sub
    ''' <summary>
    ''' Sends receipt text to the terminal for printing. No timeout is set, so the client's default
    ''' applies.
    ''' </summary>
    Private Sub Prints(value As String)
        Dim request As New RestRequest("/api/v2/Prints", Method.POST)
        request.AddJsonBody(New PrintRequest With {.receiptData = value})
        Dim response As IRestResponse = mClient.Execute(request)
        LogRequestAndResponse(request, response)
        If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Utskrift sendt til terminalen"})
        Else
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Klarte ikke å sende utskrift til terminalen..."})
        End If
    End Sub
    ''' <summary>
    ''' Polls one payment. A 200 reply returns the status, while 204 and failures return Nothing so
    ''' that the caller polls again. A 404 reply falls back to the terminal's latest payment.
    ''' </summary>
    Private Function GetPaymentStatus(operationId As String) As PaymentAsyncStatusResponse
        Dim request As New RestRequest("/api/v2/PaymentsAsync/{operationId}/status", Method.GET)
        request.AddUrlSegment("operationId", operationId)
        request.Timeout = 2000
        Dim response As IRestResponse(Of PaymentAsyncStatusResponse) = mClient.Execute(Of PaymentAsyncStatusResponse)(request)

        ' Only a 200 reply is logged together with its data, which records the final status.
        If response.StatusCode = HttpStatusCode.OK Then
            LogRequestAndResponse(request, response)
            Return response.Data
        End If

        ' The 204 in-progress reply is not logged, so the log holds no entry for each in-progress
        ' poll.
        If response.StatusCode = HttpStatusCode.NoContent Then
            'No content equals that you are in progress.
            Return Nothing
        End If

        If response.StatusCode = HttpStatusCode.NotFound Then
            LogRequestAndResponse(request, response)
            'Not found equals that you do not exsist or you have waited to long for a status and polling the status of this only works in a very narrow timewindow. 
            '(And what a narrow window that is, we have a faulty implementation where we wait 8 min, but the other party decline polling the status after 5 min)
            '(We might also ask for the status too soon).
            'So how can we fix this? We can ask for the last status, but we are not sure that this is the presise status. Possibly we should spin one or two minutes if first we fail at getting the status and try again
            Dim status As PaymentAsyncStatusResponse = GetLastPaymentStatus()
            Return status
        End If

        ' A timeout also shows a message asking the user to wait, and then returns Nothing so that
        ' polling continues.
        If response.ResponseStatus = ResponseStatus.TimedOut Then
            'The communication with the terminal is lost
            LogRequestAndResponse(request, response)
            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = "Mistet kommunikasjon med terminalen. Forsøker å koble til på nytt. Ikke avbryt men vent på resultat."})
        Else
            LogRequestAndResponse(request, response)
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Only 200 and 204 are told apart here. Every other reply is logged and returns Nothing, so
    ''' polling continues.
    ''' </summary>
    Private Function GetReversalStatus(operationId As String) As ReversalAsyncStatusResponse
        Dim request As New RestRequest("/api/v2/ReversalsAsync/{operationId}/status", Method.GET)
        request.AddUrlSegment("operationId", operationId)
        request.Timeout = 2000
        Dim response As IRestResponse(Of ReversalAsyncStatusResponse) = mClient.Execute(Of ReversalAsyncStatusResponse)(request)
        If response.StatusCode = HttpStatusCode.OK Then
            LogRequestAndResponse(request, response)
            Return response.Data
        End If

        If response.StatusCode = HttpStatusCode.NoContent Then
            'No content equals that you are in progress.
            Return Nothing
        End If

        LogRequestAndResponse(request, response)
        Return Nothing
    End Function
    ''' <summary>
    ''' Polls one refund, handling 200 and 204 the same way as GetReversalStatus.
    ''' </summary>
    Private Function GetRefundStatus(operationId As String) As RefundAsyncStatusResponse
        Dim request As New RestRequest("/api/v2/RefundsAsync/{operationId}/status", Method.GET)
        request.AddUrlSegment("operationId", operationId)
        request.Timeout = 2000
        Dim response As IRestResponse(Of RefundAsyncStatusResponse) = mClient.Execute(Of RefundAsyncStatusResponse)(request)
        If response.StatusCode = HttpStatusCode.OK Then
            LogRequestAndResponse(request, response)

            Return response.Data
        End If

        If response.StatusCode = HttpStatusCode.NoContent Then
            'No content equals that you are in progress.
            Return Nothing
        End If

        ' Non-200, non-204 replies are logged and polling continues.
        LogRequestAndResponse(request, response)

        Return Nothing
    End Function
    ''' <summary>
    ''' Polls one capture, handling 200 and 204 the same way as GetReversalStatus.
    ''' </summary>
    Private Function GetCaptureStatus(operationId As String) As CaptureAsyncStatusResponse
        Dim request As New RestRequest("/api/v2/CapturesAsync/{operationId}/status", Method.GET)
        request.AddUrlSegment("operationId", operationId)
        request.Timeout = 2000
        Dim response As IRestResponse(Of CaptureAsyncStatusResponse) = mClient.Execute(Of CaptureAsyncStatusResponse)(request)
        If response.StatusCode = HttpStatusCode.OK Then
            LogRequestAndResponse(request, response)
            Return response.Data
        End If

        If response.StatusCode = HttpStatusCode.NoContent Then
            'No content equals that you are in progress.
            Return Nothing
        End If

        LogRequestAndResponse(request, response)
        Return Nothing
    End Function
    ''' <summary>
    ''' No operation id is sent, so the reply describes whatever payment the terminal reports as its
    ''' latest.
    ''' </summary>
    Private Function GetLastPaymentStatus() As PaymentAsyncStatusResponse
        Dim request As New RestRequest("/api/v2/Payments/latest", Method.GET)
        request.Timeout = 2000
        Dim response As IRestResponse(Of PaymentAsyncStatusResponse) = mClient.Execute(Of PaymentAsyncStatusResponse)(request)
        If response.StatusCode = HttpStatusCode.OK Then
            LogRequestAndResponse(request, response)
            Return response.Data
        Else
            LogRequestAndResponse(request, response)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends one request/reply block to the day's traffic log. Any failure here is caught, so
    ''' logging never ends an operation.
    ''' </summary>
    Private Sub LogRequestAndResponse(request As IRestRequest, response As IRestResponse)
        Try
            Dim sb As New System.Text.StringBuilder
            ' BuildUri gives the concrete URL with its segments filled in, the same one that was
            ' sent.
            Dim requestUri As Uri = mClient.BuildUri(request)
            sb.AppendLine(String.Format("*** {0} {1} to {2}", DateAndTime.Now.ToString("s"), request.Method, requestUri.AbsoluteUri))
            sb.AppendLine(String.Format("Headers: {0}", String.Join(", ", request.Parameters.Where(Function(p) p.Type = ParameterType.HttpHeader))))
            ' Writes the JSON body, or an empty line when the request has none, as with GET
            ' requests.
            sb.AppendLine(request.Parameters.Where(Function(p) p.Type = ParameterType.RequestBody).FirstOrDefault?.Value)
            sb.AppendLine()
            sb.AppendLine(String.Format("*** {0} reply to {1} with {2} - {3}",
                                        DateAndTime.Now.ToString("s"),
                                        My.Computer.Name,
                                        response.StatusCode,
                                        response.StatusDescription))
            ' With a reply, the headers and raw content are written. With a transport or
            ' deserialization error, its message and full exception text are written instead.
            If response.ErrorException Is Nothing Then
                sb.AppendLine(String.Join(", ", response.Headers))
                sb.AppendLine(response.Content)
            Else
                sb.AppendLine(String.Format("Error: {0}", response.ErrorMessage))
                sb.AppendLine(String.Format("{0}", response.ErrorException.ToString))
            End If
            sb.AppendLine()
            Dim logFileName As String
            ' One file per day in the application's startup folder, named by date as yyyyMMdd.
            ' This name pattern is what CleanUpOldLog searches for.
            logFileName = IO.Path.Combine(Application.StartupPath, "WorldlineV2_" & DateAndTime.Now.ToString("yyyyMMdd") & ".log")
            IO.File.AppendAllText(logFileName, sb.ToString)
        Catch ex As Exception
            ' A failure to write the traffic log goes to the general log instead.
            Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Klarte ikke å logge til Wordline logfil: " & ex.Message)
        End Try
    End Sub
    Private Sub CleanUpOldLog()
        ' Deletes traffic logs whose creation time is more than 14 days old. Any error is
        ' swallowed, so pruning cannot affect the result that was just reported.
        Try
            Dim fixedPayments As String() = IO.Directory.GetFileSystemEntries(Application.StartupPath, "WorldlineV2_*.log")
            For Each fileName In fixedPayments
                ' Uses creation time, not last write time. For example, a file created 15 days ago
                ' is deleted even if it was appended to today.
                If IO.File.GetCreationTime(fileName).AddDays(14) < Now Then
                    IO.File.Delete(fileName)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub XReport() Implements IItu.XReport
    End Sub

    Public Sub ZReport() Implements IItu.ZReport
    End Sub

    Public Sub LastReceipt() Implements IItu.LastReceipt
    End Sub

    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
    End Sub

End Class
