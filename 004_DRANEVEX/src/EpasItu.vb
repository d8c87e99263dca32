' Drives a card terminal over a network link using request and response messages serialized to
' XML, and turns the terminal's traffic into events for the checkout. The public commands build a
' SaleToPOIRequest with GetRequest, send it through EpasNetwork, and put a fresh ItuResult in
' place. Until the terminal answers, MessageReceived handles the messages the terminal sends in
' between. Display requests become Display events, input prompts become InputWanted events whose
' answer is sent back, and print requests add receipt text and card details to ItuResult. The
' final response fills in the amounts and raises Result with that same ItuResult object. Login is
' not called by Connect but by the connection-change handler once the link reports Connected or
' Reestablished.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Public Class EpasItu
    Implements IItu

    ''' <summary>
    ''' States the class moves through: Disconnected after Disconnect, NotLoggedIn after a failed
    ''' Login response or any Logout response, ServiceDialogue once a service request has been sent,
    ''' and Idle after a successful login, an Admin response or any final service response.
    ''' </summary>
    Private Enum State
        Disconnected
        NotLoggedIn
        Idle
        ServiceDialogue
        DeviceDialogue
        ErrorDialogue
    End Enum

    Public Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
    ''' <summary>
    ''' Raised once a service ends: with a separate failure object when the send itself fails,
    ''' otherwise with ItuResult when the terminal's final response arrives.
    ''' </summary>
    Public Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
    Public Event Print As EventHandler(Of ItuPrintEventArgs) Implements IItu.Print
    Public Event InputWanted As EventHandler(Of InputWantedEventArgs) Implements IItu.InputWanted

    Public Property Host As String Implements IItu.Host
    Public Property PoiId As String Implements IItu.PoiId
    Public Property Ip As Boolean Implements IItu.Ip
    Public Property BaudRate As Integer Implements IItu.BaudRate
    Public Property ComPort As Integer Implements IItu.ComPort
    Public Property OperatorId As Integer Implements IItu.OperatorId

    ''' <summary>
    ''' Declared WithEvents so that its ConnectionChanged and MessageReceived events reach the
    ''' handlers below; all outgoing requests and responses go through its Send.
    ''' </summary>
    Private WithEvents EpasNetwork As New EpasNetwork()

    Private CurrentState As State
    ''' <summary>
    ''' Incremented in GetRequest before each use, so the first message built carries ServiceID 2,
    ''' the next 3, and so on. Responses to terminal requests reuse the terminal's ServiceID rather
    ''' than this counter.
    ''' </summary>
    Private ServiceId As Integer = 1 'Også MessageRefernce, er she DENNE kommandoen. MessageRefference er alle svarene på MessageReferneces, og kan være endeløstmange
    ''' <summary>
    ''' Built in Connect, so GetRequest and GetResponse must not run before Connect has been called.
    ''' Every message built afterwards points at this single object.
    ''' </summary>
    Private DefaultHeader As Epas.MessageHeaderType
    ''' <summary>
    ''' Accumulates one transaction's outcome across several messages: Print requests add receipts
    ''' and card data, and the final response adds success, amounts and references before it is
    ''' raised in Result.
    ''' </summary>
    Private ItuResult As New ItuResultEventArgs()
    ''' <summary>
    ''' Kept only for Purchase and Refund, so the Payment response handler can read the amounts that
    ''' were asked for and work out the extra amount.
    ''' </summary>
    Private CurrentPaymentRequest As Epas.SaleToPOIRequest

    ''' <summary>
    ''' Only opens the link. Logging in happens later, in EpasNetwork_ConnectionChanged, when the
    ''' network layer reports the connection as up.
    ''' </summary>
    Public Sub Connect() Implements IItu.Connect
        DefaultHeader = New Epas.MessageHeaderType
        DefaultHeader.ProtocolVersion = "1.0"
        DefaultHeader.MessageClass = "Service"
        DefaultHeader.MessageType = "Request"
        DefaultHeader.WorkstationID = String.Empty
        DefaultHeader.POIID = PoiId 'POIID depends on test case
        EpasNetwork.HostName = Host
        ' The port is fixed here, while the host name comes from the Host property, so Host and
        ' PoiId must be set before calling Connect.
        EpasNetwork.Port = 3000

        EpasNetwork.Connect()
    End Sub

    ''' <summary>
    ''' Logout is sent while the link is still open so the terminal can receive it. The state is set
    ''' to Disconnected whether or not that send worked.
    ''' </summary>
    Public Sub Disconnect() Implements IItu.Disconnect
        Logout()
        EpasNetwork.Disconnect()
        CurrentState = State.Disconnected
    End Sub

    ''' <summary>
    ''' Sends a Normal payment for amount plus cashBackAmount and returns straight away. The outcome
    ''' arrives later through MessageReceived as a Payment response, which raises Result.
    ''' </summary>
    Public Sub Purchase(amount As Decimal, cashBackAmount As Decimal) Implements IItu.Purchase 'MessageCategory Payment
        Dim request = GetRequest("Payment")
        Dim paymentRequest = New Epas.PaymentRequestType
        paymentRequest.SaleData = New Epas.SaleDataType
        paymentRequest.SaleData.SaleTransactionID = New Epas.TransactionIdentificationType
        paymentRequest.SaleData.SaleTransactionID.TimeStamp = Now
        paymentRequest.SaleData.SaleTransactionID.TransactionID = 123

        paymentRequest.PaymentTransaction = New Epas.PaymentTransactionType()
        paymentRequest.PaymentTransaction.AmountsReq = New Epas.AmountsReqType()
        paymentRequest.PaymentTransaction.AmountsReq.Currency = RegionalInfo.LocalCurrencyISO
        paymentRequest.PaymentTransaction.AmountsReq.RequestedAmount = amount
        ' XmlSerializer writes an optional value type element only when its matching Specified
        ' flag is True, so without these flags the amounts would be left out of the XML.
        paymentRequest.PaymentTransaction.AmountsReq.RequestedAmountSpecified = True
        paymentRequest.PaymentTransaction.AmountsReq.CashBackAmount = cashBackAmount
        paymentRequest.PaymentTransaction.AmountsReq.CashBackAmountSpecified = True

        paymentRequest.PaymentData = New Epas.PaymentDataType
        paymentRequest.PaymentData.PaymentType = "Normal"

        request.Item = paymentRequest

        ' A fresh result object is put in place before sending, so receipts and totals from the
        ' previous transaction cannot leak into this one through the Print and response handlers.
        ItuResult = New ItuResultEventArgs
        ' When the send fails, a separate failure object is raised and the state and
        ' CurrentPaymentRequest stay untouched, because no dialogue with the terminal has started.
        If Not EpasNetwork.Send(request) Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til bankterminalen"
            RaiseEvent Result(Me, result)
            Return
        End If

        ' CurrentPaymentRequest is stored only after a successful send. The Payment response
        ' handler compares its ServiceID with the response's before using it.
        CurrentState = State.ServiceDialogue
        CurrentPaymentRequest = request
    End Sub

    ''' <summary>
    ''' Asks the terminal to reverse an earlier transaction, giving its terminal-side id with
    ''' CustCancel as the reason. The result comes back as a Reversal response.
    ''' </summary>
    Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
        Dim request = GetRequest("Reversal")

        Dim reversalRequest = New Epas.ReversalRequestType
        reversalRequest.OriginalTransaction = New Epas.OriginalTransactionType
        reversalRequest.OriginalTransaction.POITransactionID = New Epas.TransactionIdentificationType
        ' This is the POITransactionID field, the same field that Payment and Reversal responses
        ' copy into ItuResult.InternalReference.
        reversalRequest.OriginalTransaction.POITransactionID.TransactionID = transactionId
        reversalRequest.OriginalTransaction.POITransactionID.TimeStamp = Now
        reversalRequest.ReversalReason = "CustCancel"
        request.Item = reversalRequest

        ItuResult = New ItuResultEventArgs
        If Not EpasNetwork.Send(request) Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til bankterminalen"
            RaiseEvent Result(Me, result)
            Return
        End If

        CurrentState = State.ServiceDialogue
    End Sub

    ''' <summary>
    ''' Sends a GetTotals request, not a Reconciliation request, so the answer is handled by the
    ''' GetTotals case in MessageReceived, which builds per-card totals and a settlement text.
    ''' </summary>
    Public Sub Reconciliation() Implements IItu.Reconciliation
        Dim request = GetRequest("GetTotals")
        Dim GetTotalsRequest = New Epas.GetTotalsRequestType

        request.Item = GetTotalsRequest

        ItuResult = New ItuResultEventArgs
        If Not EpasNetwork.Send(request) Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til bankterminalen"
            RaiseEvent Result(Me, result)
            Return
        End If

        CurrentState = State.ServiceDialogue
    End Sub

    ''' <summary>
    ''' Sends the abort and nothing else: ItuResult, the state and CurrentPaymentRequest are left as
    ''' they are. If the terminal then answers the payment with ErrorCondition Aborted, the Payment
    ''' handler reports failure without an error message.
    ''' </summary>
    Public Sub Abort() Implements IItu.Abort
        Dim request = GetRequest("Abort")

        Dim abortRequest = New Epas.AbortRequestType
        abortRequest.MessageReference = New Epas.MessageReferenceType
        abortRequest.MessageReference.MessageCategory = "Payment"
        abortRequest.AbortReason = "Cashier clicked abort button"
        request.Item = abortRequest

        ' The Boolean returned by Send is not checked here, so a failed abort raises no event.
        EpasNetwork.Send(request)
    End Sub

    ''' <summary>
    ''' Builds the same payment message as Purchase, but with PaymentType Refund and no cash-back
    ''' element. The amount is sent as given, not negated.
    ''' </summary>
    Public Sub Refund(amount As Decimal) Implements IItu.Refund 'regnes per nå IKKE som purchase(-amount, 0)
        Dim request = GetRequest("Payment")
        Dim paymentRequest = New Epas.PaymentRequestType
        paymentRequest.SaleData = New Epas.SaleDataType
        paymentRequest.SaleData.SaleTransactionID = New Epas.TransactionIdentificationType
        paymentRequest.SaleData.SaleTransactionID.TimeStamp = Now
        paymentRequest.SaleData.SaleTransactionID.TransactionID = 123

        paymentRequest.PaymentTransaction = New Epas.PaymentTransactionType()
        paymentRequest.PaymentTransaction.AmountsReq = New Epas.AmountsReqType()
        paymentRequest.PaymentTransaction.AmountsReq.Currency = RegionalInfo.LocalCurrencyISO
        paymentRequest.PaymentTransaction.AmountsReq.RequestedAmount = amount
        ' CashBackAmount is never set here, so it keeps its Decimal default of 0, and the Extra
        ' calculation in the Payment handler subtracts nothing for it.
        paymentRequest.PaymentTransaction.AmountsReq.RequestedAmountSpecified = True

        paymentRequest.PaymentData = New Epas.PaymentDataType
        paymentRequest.PaymentData.PaymentType = "Refund"

        request.Item = paymentRequest

        ItuResult = New ItuResultEventArgs
        If Not EpasNetwork.Send(request) Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til banktermianalen"
            RaiseEvent Result(Me, result)
            Return
        End If

        CurrentState = State.ServiceDialogue
        CurrentPaymentRequest = request
    End Sub

    Public Sub Deposit(amount As Decimal) Implements IItu.Deposit
    End Sub

    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
    End Sub

    Public Sub XReport() Implements IItu.XReport
    End Sub

    Public Sub ZReport() Implements IItu.ZReport
    End Sub

    Public Sub LastReceipt() Implements IItu.LastReceipt
    End Sub

    ''' <summary>
    ''' Returns only whether the request could be sent. Whether the login succeeded is known when
    ''' the Login response arrives and sets the state to Idle or NotLoggedIn.
    ''' </summary>
    Private Function Login() As Boolean
        Dim request = GetRequest("Login")
        Dim type = New Epas.LoginRequestType
        type.OperatorLanguage = "no"
        type.DateTime = Now
        type.SaleSoftware = New Epas.SaleSoftwareType
        type.SaleSoftware.ManufacturerID = "ALTALIO AS"
        type.SaleSoftware.ApplicationName = "Galderel"
        type.SaleSoftware.SoftwareVersion = My.Application.Info.Version.ToString()
        type.SaleSoftware.CertificationCode = String.Empty
        type.ConfigData = New Epas.ConfigDataType
        type.ConfigData.TxnHostAddress = "203.0.113.10:36598"
        type.ConfigData.ConfigHostAddress = "203.0.113.10:11050"
        type.ConfigData.ConfigFile = String.Empty
        request.Item = type

        ' Both callers in EpasNetwork_ConnectionChanged ignore this return value, so a failed send
        ' shows up only in the log kept by the network layer, if it keeps one.
        If Not EpasNetwork.Send(request) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' As with Login, True means only that the request was sent. The Logout response later sets the
    ''' state to NotLoggedIn.
    ''' </summary>
    Private Function Logout() As Boolean
        Dim request = GetRequest("Logout")
        Dim type = New Epas.LogoutRequestType
        request.Item = type

        If Not EpasNetwork.Send(request) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Builds the envelope shared by every outgoing request: the next ServiceID, the given
    ''' MessageCategory and the rest of the fields from DefaultHeader. Callers then set Item to the
    ''' typed request body.
    ''' </summary>
    Private Function GetRequest(category As String) As Epas.SaleToPOIRequest
        ServiceId += 1
        Dim request = New Epas.SaleToPOIRequest()
        ' The header is the DefaultHeader object itself, not a copy, so the category and ServiceID
        ' written here stay on that shared object and are seen by every other message built from
        ' it.
        request.MessageHeader = DefaultHeader
        request.MessageHeader.MessageCategory = category
        request.MessageHeader.ServiceID = ServiceId
        Return request
    End Function

    ''' <summary>
    ''' Builds a reply to a request the terminal sent. It echoes the terminal's MessageClass,
    ''' ServiceID and DeviceID so the terminal can match the reply to its prompt, and marks the
    ''' message as a Response.
    ''' </summary>
    Private Function GetResponse(category As String, messageHeader As Epas.MessageHeaderType) As Epas.SaleToPOIResponse
        Dim response = New Epas.SaleToPOIResponse
        response.MessageHeader = DefaultHeader
        response.MessageHeader.MessageClass = messageHeader.MessageClass
        response.MessageHeader.MessageType = "Response"
        response.MessageHeader.MessageCategory = category
        ' The terminal's own ServiceID is reused here rather than taking a new number from the
        ' counter.
        response.MessageHeader.ServiceID = messageHeader.ServiceID
        response.MessageHeader.DeviceID = messageHeader.DeviceID
        Return response
    End Function

    ''' <summary>
    ''' Turns network link changes into Display messages for the cashier. Only Connected and
    ''' Reestablished also start a login, because in those two cases a fresh link needs a session.
    ''' </summary>
    Private Sub EpasNetwork_ConnectionChanged(sender As Object, e As EpasNetwork.ConnectionStateType) Handles EpasNetwork.ConnectionChanged
        Select Case e
            Case EpasNetwork.ConnectionStateType.Reestablished
                ' Login is sent before the message is shown. The message says the login is under
                ' way, because success is known only when the Login response arrives.
                Login()
                Dim arg = New ItuDisplayEventArgs
                arg.text = "Kontakt med bankterminalen er gjenopprettet. Logger inn..."
                RaiseEvent Display(Me, arg)
            Case EpasNetwork.ConnectionStateType.Connected
                Login()
                Dim arg = New ItuDisplayEventArgs
                arg.text = "Bankterminalen er tilkoblet. Logger inn..."
                RaiseEvent Display(Me, arg)
            ' Failed, Closed and Unknown only inform the cashier; CurrentState is not changed
            ' here.
            Case EpasNetwork.ConnectionStateType.Failed
                Dim arg = New ItuDisplayEventArgs
                arg.text = "Tilkoblingen til bankterminalen feilet. Venter på at den skal forsøke på nytt."
                RaiseEvent Display(Me, arg)
            Case EpasNetwork.ConnectionStateType.Closed
                Dim arg = New ItuDisplayEventArgs
                arg.text = "Tilkoblingen til bankterminalen er lukket."
                RaiseEvent Display(Me, arg)
            Case EpasNetwork.ConnectionStateType.Unknown
                Dim arg = New ItuDisplayEventArgs
                arg.text = "Tilkoblingen til bankterminalen er ukjent."
                RaiseEvent Display(Me, arg)
        End Select
    End Sub

    ''' <summary>
    ''' Single entry point for all incoming XML. It sorts each message into a terminal-started
    ''' request or a response to one of this class's requests by looking for the root element name.
    ''' It then dispatches on MessageType and MessageCategory, and raises events or updates
    ''' ItuResult.
    ''' </summary>
    Private Sub MessageReceived(sender As Object, e As String) Handles EpasNetwork.MessageReceived
        ' Every raw message is logged before parsing, so a message that later fails to deserialize
        ' is still on record.
        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, e, 0D, 0, True, Nothing)

        Try
            ' Searching the text for the root element name decides which serializer to use, and
            ' any message without that name is parsed as a SaleToPOIResponse.
            If e.Contains("SaleToPOIRequest") Then
                Dim serializer = New XmlSerializer(GetType(Epas.SaleToPOIRequest))
                Dim mr As Epas.SaleToPOIRequest
                Using reader = New StringReader(e)
                    mr = serializer.Deserialize(reader)
                End Using

                Select Case mr.MessageHeader.MessageType
                    Case "Request" 'Betaling, oppgjør, aktivering av utstyr, mm
                        Select Case mr.MessageHeader.MessageCategory
                            Case "Display"
                                Dim request = CType(mr.Item, Epas.DisplayRequestType)
                                ' Each DisplayOutput meant for the cashier display raises its own
                                ' Display event. Outputs for other devices are only logged.
                                For Each displayOutput In request.DisplayOutput
                                    If displayOutput.Device = "CashierDisplay" Then
                                        Dim lines = New List(Of String)
                                        For Each outputText In displayOutput.OutputContent.OutputText
                                            lines.Add(outputText.Value)
                                        Next
                                        Dim args = New ItuDisplayEventArgs
                                        ' The OutputText entries become separate lines. For
                                        ' example, two entries "Insert card" and "Amount 100.00"
                                        ' show as two lines in one Display event.
                                        args.text = String.Join(vbNewLine, lines.ToArray)
                                        RaiseEvent Display(Me, args)
                                    Else
                                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, "Ukjent EPAS DisplayOutput", 0D, 0, True, Nothing)
                                    End If
                                Next
                                ' A reply is sent only when input is required. A display with
                                ' optional input, or with no input, gets no answer from this code.
                                If request.Input IsNot Nothing Then
                                    If request.Input.Required = "Yes" Then
                                        Dim args = New InputWantedEventArgs
                                        ' TextString, DecimalString and DigitString all map to
                                        ' plain text input, so the checkout receives no hint about
                                        ' numeric formats.
                                        Select Case request.Input.Type
                                            Case "TextString"
                                                args.ValueType = InputWantedValueType.Text
                                            Case "DecimalString"
                                                args.ValueType = InputWantedValueType.Text
                                            Case "DigitString"
                                                args.ValueType = InputWantedValueType.Text
                                            Case "Password"
                                                args.ValueType = InputWantedValueType.Password
                                            Case "OptionList"
                                                args.ValueType = InputWantedValueType.Option
                                                ' The options are joined with commas into Value, for
                                                ' example A, B and C become "A,B,C". If no handler
                                                ' changes Value, that whole joined list is sent back
                                                ' as the answer.
                                                args.Value = Join(request.Input.Option, ",")
                                            ' An unsupported input type is logged, but InputWanted
                                            ' is still raised with the args' default ValueType.
                                            Case Else
                                                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, String.Format("Ikke støttet EPAS Inputtype: {0}", request.Input.Type), 0D, 0, True, Nothing)
                                        End Select

                                        ' RaiseEvent runs the handlers synchronously, so whatever
                                        ' a handler writes into args.Value before returning is
                                        ' what gets sent to the terminal next.
                                        RaiseEvent InputWanted(Me, args)

                                        Dim response = GetResponse("Input", mr.MessageHeader)
                                        Dim inputResponse = New Epas.InputResponseType()
                                        inputResponse.InputResult = New Epas.InputResultType
                                        inputResponse.InputResult.Device = "CashierInput"
                                        inputResponse.InputResult.InfoQualify = "Input"
                                        inputResponse.InputResult.Response = New Epas.ResponseType
                                        ' The result is always reported as Success. There is no
                                        ' path here that tells the terminal the cashier cancelled
                                        ' the input.
                                        inputResponse.InputResult.Response.Result = "Success"
                                        inputResponse.InputResult.Input = New Epas.InputType
                                        ' PromptId from the request is echoed as InputCommand so
                                        ' the terminal can tell which prompt is being answered.
                                        inputResponse.InputResult.Input.InputCommand = request.PromptId
                                        inputResponse.InputResult.Input.TextInput = args.Value

                                        response.Item = inputResponse
                                        If Not EpasNetwork.Send(response) Then
                                            Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, "Kunne ikke sende svar til terminalen når den spurte om data", 0D, 0, True, Nothing)
                                        End If
                                    End If
                                End If

                            Case "Print"
                                Dim request = CType(mr.Item, Epas.PrintRequestType)

                                ' Receipt data is read from every print request during a
                                ' transaction, so SignatureRequired, Aid and CardName reflect the
                                ' last print request that carried those parts. An IdMethod of "@"
                                ' marks a receipt that needs a signature.
                                If request.ReceiptData IsNot Nothing Then
                                    'PAN
                                    If request.ReceiptData.AuthorisationData IsNot Nothing AndAlso request.ReceiptData.AuthorisationData.IdMethod = "@" Then
                                        ItuResult.SignatureRequired = True
                                    End If

                                    'Kortinfo (for salg)
                                    If request.ReceiptData.EmvData IsNot Nothing Then
                                        ItuResult.Aid = request.ReceiptData.EmvData.ApplicationId
                                    End If

                                    'Kortinfo (for saldoforespørseler)
                                    If request.ReceiptData.CardData IsNot Nothing Then
                                        ItuResult.CardName = request.ReceiptData.CardData.Name
                                    End If
                                End If

                                Dim lines = New List(Of String)
                                ' Each guard can fail separately, and then lines stays empty. The
                                ' receipt text gets an empty string, or just another blank
                                ' separator when it is appended.
                                If request.PrintOutput IsNot Nothing AndAlso request.PrintOutput.OutputContent IsNot Nothing AndAlso request.PrintOutput.OutputContent.OutputText IsNot Nothing Then
                                    For Each outputText In request.PrintOutput.OutputContent.OutputText
                                        lines.Add(outputText.Value)
                                    Next
                                End If

                                ' The CashierReceipt document qualifier goes into CustomerReceipt.
                                ' Every other qualifier, and a missing PrintOutput, goes into
                                ' MerchantReceipt.
                                If request.PrintOutput IsNot Nothing AndAlso request.PrintOutput.DocumentQualifier = "CashierReceipt" Then
                                    'Kundekvittering
                                    If String.IsNullOrWhiteSpace(ItuResult.CustomerReceipt) Then
                                        ' Lines are separated by a blank line (two CRLFs), so
                                        ' lines "A" and "B" become A, blank line, B.
                                        ItuResult.CustomerReceipt = String.Join(vbCrLf + vbCrLf, lines.ToArray)
                                    Else
                                        ' Later print requests for the same receipt are appended
                                        ' after another blank line. For example, a second request
                                        ' with line "C" turns "A\r\n\r\nB" into
                                        ' "A\r\n\r\nB\r\n\r\nC".
                                        ItuResult.CustomerReceipt += vbCrLf + vbCrLf + String.Join(vbCrLf + vbCrLf, lines.ToArray)
                                    End If
                                Else
                                    'Terminalkvittering
                                    If String.IsNullOrWhiteSpace(ItuResult.MerchantReceipt) Then
                                        ItuResult.MerchantReceipt = String.Join(vbCrLf + vbCrLf, lines.ToArray)
                                    Else
                                        ItuResult.MerchantReceipt += vbCrLf + vbCrLf + String.Join(vbCrLf + vbCrLf, lines.ToArray)
                                    End If
                                End If
                            Case Else
                                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, "Ukjent EPAS MessageCategory", 0D, 0, True, Nothing)
                        End Select
                    ' Notifications get no reply. Only the Event category is recognised, and other
                    ' categories are ignored without logging.
                    Case "Notification" 'Forklaringer for hendelser
                        Select Case mr.MessageHeader.MessageCategory
                            Case "Event"
                                Dim request = CType(mr.Item, Epas.EventNotificationType)
                                ' A Reject event is matched but does nothing, and every other
                                ' EventToNotify value also passes through without effect.
                                Select Case request.EventToNotify
                                    Case "Reject"
                                        'Utgår, vel egentlig bare interessant hvis enheter kommer i Dormant, eller Fault eller ItemNotPresent.
                                End Select
                        End Select
                    Case Else
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, "Ukjent EPAS MessageType", 0D, 0, True, Nothing)
                End Select
            Else
                ' Responses to this class's own requests. Each one ends a dialogue, sets the state
                ' and, for service categories, raises Result with the ItuResult that was filled
                ' during the dialogue.
                Dim serializer = New XmlSerializer(GetType(Epas.SaleToPOIResponse))
                Dim mr As Epas.SaleToPOIResponse
                Using reader = New StringReader(e)
                    mr = serializer.Deserialize(reader)
                End Using

                Select Case mr.MessageHeader.MessageType
                    Case "Response"
                        Select Case mr.MessageHeader.MessageCategory
                            ' A Login response is the only place where a successful login shows
                            ' up; it moves the state to Idle.
                            Case "Login"
                                Dim response = CType(mr.Item, Epas.LoginResponseType)
                                If response.Response.Result = "Success" Then
                                    CurrentState = State.Idle
                                Else
                                    CurrentState = State.NotLoggedIn
                                End If

                            Case "Logout"
                                CurrentState = State.NotLoggedIn

                            Case "Admin"
                                CurrentState = State.Idle

                            ' Completes a Purchase or Refund by filling ItuResult with the
                            ' authorised amount, the terminal's transaction id, the extra amount,
                            ' any fees and the card brand, and then raises Result.
                            Case "Payment"
                                Dim response = CType(mr.Item, Epas.PaymentResponseType)
                                If response.Response.Result = "Success" Then
                                    ItuResult.Success = True

                                    If response.POIData IsNot Nothing AndAlso response.POIData.POITransactionID IsNot Nothing Then
                                        ' InternalReference holds the terminal's POITransactionID,
                                        ' which Reversal takes as its transactionId.
                                        ItuResult.InternalReference = response.POIData.POITransactionID.TransactionID
                                    End If

                                    ' AuthorizedAmount is the total the terminal approved, which
                                    ' can be more than the amount requested when a tip or extra
                                    ' was added on the terminal.
                                    ItuResult.Amount = response.PaymentResult.AmountsResp.AuthorizedAmount


                                    ' A tip reported by the terminal is used as is. Otherwise the
                                    ' extra is worked out from the gap between the authorised and
                                    ' requested amounts.
                                    If response.PaymentResult.AmountsResp.TipAmountSpecified Then
                                        ItuResult.Extra = response.PaymentResult.AmountsResp.TipAmount
                                    Else
                                        ' Only when this response answers the stored request,
                                        ' matched by ServiceID, are its amounts used.
                                        If CurrentPaymentRequest.MessageHeader.ServiceID = mr.MessageHeader.ServiceID Then
                                            Dim request = CType(CurrentPaymentRequest.Item, Epas.PaymentRequestType)
                                            ' For example, authorised 120, requested 100 and
                                            ' cash-back 0 give an Extra of 20; authorised 150,
                                            ' requested 100 and cash-back 50 give 0.
                                            ItuResult.Extra = ItuResult.Amount - request.PaymentTransaction.AmountsReq.RequestedAmount - request.PaymentTransaction.AmountsReq.CashBackAmount
                                        End If
                                    End If

                                    If response.PaymentResult.AmountsResp.TotalFeesAmountSpecified Then
                                        ItuResult.SurCharge = response.PaymentResult.AmountsResp.TotalFeesAmount
                                    End If

                                    ' A non-blank PaymentBrand replaces any card name that a print
                                    ' request set earlier from its CardData.
                                    If response.PaymentResult IsNot Nothing AndAlso response.PaymentResult.PaymentInstrumentData IsNot Nothing AndAlso response.PaymentResult.PaymentInstrumentData.CardData IsNot Nothing Then
                                        If Not String.IsNullOrWhiteSpace(response.PaymentResult.PaymentInstrumentData.CardData.PaymentBrand) Then
                                            ItuResult.CardName = response.PaymentResult.PaymentInstrumentData.CardData.PaymentBrand
                                        End If
                                    End If


                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ' An aborted payment fails without an ErrorMessage, so the
                                    ' checkout can tell a cashier abort from a declined card or a
                                    ' terminal error.
                                    If (response.Response.ErrorCondition <> "Aborted") Then
                                        ItuResult.ErrorMessage = response.Response.AdditionalResponse
                                    End If
                                    CurrentState = State.Idle
                                End If
                                ' Raised for both success and failure. ItuResult keeps whatever
                                ' the print requests added to it during the dialogue, such as
                                ' receipts and SignatureRequired.
                                RaiseEvent Result(Me, ItuResult)

                            ' Handled like a payment, without amounts: success copies the
                            ' terminal's transaction id, and failure always copies
                            ' AdditionalResponse, even for an aborted reversal.
                            Case "Reversal"
                                Dim response = CType(mr.Item, Epas.ReversalResponseType)
                                If response.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    If response.POIData IsNot Nothing AndAlso response.POIData.POITransactionID IsNot Nothing Then
                                        ItuResult.InternalReference = response.POIData.POITransactionID.TransactionID
                                    End If
                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = response.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)

                            ' Handles a Reconciliation response if one arrives; Reconciliation
                            ' itself sends GetTotals and is answered in the case below.
                            Case "Reconciliation"
                                Dim response = CType(mr.Item, Epas.ReconciliationResponseType)
                                If response.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = response.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)

                            ' Builds one ItuCardTotal per card brand with a signed net amount,
                            ' adds those into ItuResult.Amount, and puts the printable settlement
                            ' text in CustomerReceipt.
                            Case "GetTotals"
                                Dim response = CType(mr.Item, Epas.GetTotalsResponseType)
                                If response.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    If response.TransactionTotals IsNot Nothing Then
                                        ItuResult.CardTotals = New List(Of ItuCardTotal)()
                                        For Each transactionTotal In response.TransactionTotals
                                            Dim card = New ItuCardTotal
                                            card.CardName = transactionTotal.CardBrand
                                            For Each paymentTotal In transactionTotal.PaymentTotals
                                                ' Debit, ReverseCredit and CashAdvance count as
                                                ' money in, Credit and ReverseDebit as money out,
                                                ' and other types are ignored. For example, Debit
                                                ' 500, Credit 100 and CashAdvance 50 give a net of
                                                ' 450.
                                                Select Case paymentTotal.TransactionType
                                                    Case "Debit", "ReverseCredit"
                                                        card.TotalAmount += paymentTotal.TransactionAmount
                                                    Case "Credit", "ReverseDebit"
                                                        card.TotalAmount -= paymentTotal.TransactionAmount
                                                    Case "CashAdvance"
                                                        card.TotalAmount += paymentTotal.TransactionAmount
                                                End Select
                                            Next
                                            ItuResult.CardTotals.Add(card)
                                            ' Amount is the sum of the net card totals, so it
                                            ' rises with every card brand that is added.
                                            ItuResult.Amount += card.TotalAmount
                                        Next
                                    End If
                                    ' A missing GratuityAmount counts as 0, so the settlement text
                                    ' then has no extra line.
                                    ItuResult.CustomerReceipt = GetSettleText(mr.MessageHeader.POIID, response.BatchID, Now, ItuResult.Amount, response.TransactionTotals, If(response.GratuityAmount Is Nothing, 0, response.GratuityAmount.Gratuity))

                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = response.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)
                            ' Nothing in this class sends a BalanceInquiry, but a response in that
                            ' category is still reported as a plain success or failure.
                            Case "BalanceInquiry"
                                Dim response = CType(mr.Item, Epas.BalanceInquiryResponseType)
                                If response.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = response.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)
                            Case Else
                                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, "Ukjent EPAS MessageCategory", 0D, 0, True, Nothing)
                        End Select
                    Case Else
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, "Ukjent EPAS MessageType", 0D, 0, True, Nothing)
                End Select

            End If

        Catch ex As Exception
            ' Any failure, such as XML that won't deserialize, an Item of an unexpected type or a
            ' missing nested element, is logged and swallowed. No Result is raised then, so the
            ' checkout keeps waiting.
            Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, "", 0, 0, "ERROR in MessageReceived: " & ex.ToString(), 0D, 0, True, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Formats the settlement text: terminal id, time, batch id and net total, then each card brand
    ''' with one line per transaction type, and a gratuity line only when the gratuity is not zero.
    ''' </summary>
    Private Function GetSettleText(terminalId As String, batchId As String, datetime As DateTime, amount As Decimal, cardTotals As Epas.TransactionTotalsType(), gratuityAmount As Decimal) As String
        Dim sb As New StringBuilder

        sb.AppendLine("Terminal " + terminalId)
        sb.AppendLine()
        ' "G" is the short date with long time in the current culture, so the layout follows the
        ' machine's regional settings.
        sb.AppendLine(datetime.ToString("G"))
        sb.AppendLine()
        sb.AppendLine("Oppgjør " + batchId)
        sb.AppendLine()
        ' The "n" format uses the current culture's group and decimal separators, with two
        ' decimals.
        sb.AppendLine("Totalt: " + amount.ToString("n"))
        If (cardTotals IsNot Nothing AndAlso cardTotals.Length > 0) Then

            For Each card In cardTotals
                sb.AppendLine()
                sb.AppendLine("* " + card.CardBrand)

                If (card.PaymentTotals IsNot Nothing) Then
                    For Each payment In card.PaymentTotals
                        ' Type is left-aligned in 13 columns, the count is right-aligned in 2 and
                        ' the amount is right-aligned in 10 with the "n" format. For example,
                        ' Debit with 3 transactions and 1500 gives "Debit" padded to 13, then "
                        ' 3", then "  1,500.00" in an English culture.
                        sb.AppendLine(String.Format("{0,-13} {1,2} {2,10:n}", payment.TransactionType, payment.TransactionCount, payment.TransactionAmount))
                    Next
                End If

            Next
        End If

        ' A gratuity of exactly 0 prints no line, so a zero gratuity and a missing one look the
        ' same.
        If gratuityAmount <> 0 Then
            sb.AppendLine()
            sb.AppendLine("(Herav ekstra " + gratuityAmount.ToString("n") + ")")
        End If


        Return sb.ToString()
    End Function

End Class
