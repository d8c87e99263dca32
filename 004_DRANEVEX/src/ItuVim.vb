' Drives a card payment terminal through the Verifone VIM API for the back office. It turns
' back-office calls into terminal requests, and turns the terminal's callbacks into Display,
' Print, InputWanted and Result events. Connect only starts the API. The terminal and API handle
' are stored, and a login is sent, only once the terminal reports ready, so every operation before
' that fails at once with a Result. Each operation replaces one shared result object, which print
' callbacks and the final success or failure callback fill before raising it. Terminal searches
' for open accounts are answered from the order store.
Imports DRANEVEX.BusinessLogic
Imports DRANEVEX.Dictionaries
Imports Verifone.Vim.Api
Imports Verifone.Vim.Api.Common.Account
Imports Verifone.Vim.Api.Common.TransactionTotals
Imports Verifone.Vim.Api.Configuration
Imports Verifone.Vim.Api.DeviceRequests.Display
Imports Verifone.Vim.Api.DeviceRequests.Input
Imports Verifone.Vim.Api.DeviceRequests.Print
Imports Verifone.Vim.Api.Events
Imports Verifone.Vim.Api.Listeners
Imports Verifone.Vim.Api.Parameters
Imports Verifone.Vim.Api.Results

''' <summary>
''' One instance is the listener for every request it starts, because it passes Me to each one.
''' All outcomes therefore arrive in the handlers below and share the fields of this instance.
''' </summary>
Public Class ItuVim
  Implements IVimListener, IVimApiListener, IAccountSelectionResultListener, ILoginResultListener, ITransactionResultListener, IItu, IReconciliationResultListener, IBalanceInquiryResultListener, IAdminResultListener, ITransactionStatusResultListener

  Public Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
  Public Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
  Public Event Print As EventHandler(Of ItuPrintEventArgs) Implements IItu.Print
  Public Event InputWanted As EventHandler(Of InputWantedEventArgs) Implements IItu.InputWanted

  ''' <summary>
  ''' Filled by Connect. Terminal and VimApi stay Nothing until OnTerminalReady runs, and
  ''' CheckVimApi relies on that.
  ''' </summary>
  Private Vim As IVim
  ''' <summary>
  ''' Needed by Reversal for the terminal serial number. It is always set together with VimApi, so
  ''' the VimApi check also covers it.
  ''' </summary>
  Private Terminal As Verifone.Vim.Api.Terminal
  Private VimApi As IVimApi

  ''' <summary>
  ''' Used for purchases and refunds only. Account items sent to the terminal are always built
  ''' with NOK, whatever this holds.
  ''' </summary>
  Private Currency As Verifone.Vim.Api.Common.CurrencyType

  ''' <summary>
  ''' Service id of the purchase, refund or reversal in progress, cleared when its result arrives.
  ''' If it is still set when a later login succeeds, the outcome of that transaction is requested
  ''' from the terminal.
  ''' </summary>
  Private OngoingServiceID As String

  ''' <summary>
  ''' Shared between the request methods and the callbacks. Each request starts a new instance,
  ''' print requests add receipt text to it, and the matching result handler completes and raises
  ''' it.
  ''' </summary>
  Private mItuResult As New ItuResultEventArgs()

  Public Sub Connect() Implements IItu.Connect
    Dim configBuilder As New VimConfig.Builder
    ' Any failure creating or setting the log folder is swallowed. The builder then keeps its
    ' default log location and Connect carries on.
    Try
      If Not IO.Directory.Exists("C:\Verifone\logfiles") Then
        IO.Directory.CreateDirectory("C:\Verifone\logfiles")
      End If
      configBuilder.LogLocation("c:\Verifone\Logfiles")
    Catch ex As Exception

    End Try
    configBuilder.LogLevel(VimLogLevel.Info)

    ' Maps the ISO code to the enum member of the same name, so a code such as "SEK" gives SEK.
    ' A code with no matching member falls back to NOK.
    If Not [Enum].TryParse(RegionalInfo.LocalCurrencyISO, Currency) Then
      Currency = Verifone.Vim.Api.Common.CurrencyType.NOK
    End If

    ' Initialise returns before the terminal is usable. Readiness arrives later through
    ' OnTerminalReady, which is where the login happens.
    Vim = VimFactory.CreateVim(configBuilder.Build())
    Vim.AddVimListener(Me)
    Vim.Initialise()
  End Sub
  Public Sub Disconnect() Implements IItu.Disconnect
    ' Only the API is uninitialised. VimApi and Terminal keep their values, so CheckVimApi still
    ' passes after this.
    Vim.UnInitialise()
  End Sub

  ''' <summary>
  ''' Raising a failed Result here means a caller waiting on Result gets an answer even when no
  ''' request was sent. The False return stops the caller from building one.
  ''' </summary>
  Private Function CheckVimApi() As Boolean
    If VimApi Is Nothing Then
      Dim res As New ItuResultEventArgs
      res.Success = False
      res.ErrorMessage = "ITU not connected yet"
      RaiseEvent Result(Me, res)
      Return False
    End If
    Return True
  End Function

  Public Sub Purchase(amount As Decimal, cashBackAmount As Decimal) Implements IItu.Purchase
    If Not CheckVimApi() Then
      Return
    End If
    ' A fresh object, so that flags and receipts from the previous operation cannot leak into
    ' this one.
    mItuResult = New ItuResultEventArgs()
    ' The ECR transaction id is 0 plus the current time. The machine's days-taking group name
    ' identifies this till to the terminal.
    Dim p = New TransactionParameters.PurchaseBuilder().Amount(amount).CashbackAmount(cashBackAmount).EcrTransactionId(New Verifone.Vim.Api.Common.TransactionId(0, DateTime.Now)).EcrId(SelviFenGroup.MachineDtg.Name).Currency(Currency).Build()
    ' Kept so that, if the link drops mid-transaction, the login after reconnecting can ask for
    ' this transaction's status.
    OngoingServiceID = p.ServiceId
    VimApi.StartTransaction(p, Me)
  End Sub

  Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
    If Not CheckVimApi() Then
      Return
    End If
    mItuResult = New ItuResultEventArgs()
    ' A reversal names the terminal's own transaction id, which is the InternalReference that
    ' the transaction success handler reports, together with the terminal serial number.
    Dim p = New TransactionParameters.ReversalBuilder().EcrId(SelviFenGroup.MachineDtg.Name).TerminalId(Terminal.TerminalInformation.SerialNumber).TerminalTransactionId(New Verifone.Vim.Api.Common.TransactionId(transactionId, DateTime.Now)).Amount(amount).Build()
    OngoingServiceID = p.ServiceId
    VimApi.StartTransaction(p, Me)

  End Sub

  Public Sub Reconciliation() Implements IItu.Reconciliation
    If Not CheckVimApi() Then
      Return
    End If

    mItuResult = New ItuResultEventArgs()
    ' Reconciliation is not tracked by OngoingServiceID, so its outcome is not recovered after a
    ' reconnect.
    VimApi.StartReconciliation((New Verifone.Vim.Api.Parameters.ReconciliationParameters.Builder()).EcrId(SelviFenGroup.MachineDtg.Name).ReconciliationType(Common.ReconciliationType.Auto).Build(), Me)
  End Sub

  Public Sub Abort() Implements IItu.Abort
    ' Unlike the other operations, this returns without raising Result when the terminal is not
    ' ready.
    If VimApi Is Nothing Then
      ' Kan ikke abort, for ikke aktiv Pos
      Return
    End If
    ' Replacing the result object means receipts printed before the abort are not in the Result
    ' later raised for the aborted transaction.
    mItuResult = New ItuResultEventArgs()
    VimApi.Abort((New AbortParameters.Builder()).EcrId(SelviFenGroup.MachineDtg.Name).Build())
  End Sub

  Public Sub Refund(amount As Decimal) Implements IItu.Refund
    If Not CheckVimApi() Then
      Return
    End If
    mItuResult = New ItuResultEventArgs()
    Dim p = New TransactionParameters.RefundBuilder().EcrId(SelviFenGroup.MachineDtg.Name).EcrTransactionId(New Verifone.Vim.Api.Common.TransactionId(0, DateTime.Now)).Amount(amount).Currency(Currency).Build()
    OngoingServiceID = p.ServiceId
    VimApi.StartTransaction(p, Me)
  End Sub

  Public Sub Deposit(amount As Decimal) Implements IItu.Deposit
    ' A deposit is sent to the terminal as a plain refund of the same amount.
    Refund(amount)
  End Sub

  Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
    If Not CheckVimApi() Then
      Return
    End If

    mItuResult = New ItuResultEventArgs()
    Dim p = New BalanceInquiryParameters.Builder().EcrId(SelviFenGroup.MachineDtg.Name).Build()
    ' The success handler for this reports only Success. No balance figure is copied into the
    ' result.
    VimApi.StartBalanceInquiry(p, Me)
  End Sub

  Public Sub XReport() Implements IItu.XReport
    If Not CheckVimApi() Then
      Return
    End If
    mItuResult = New ItuResultEventArgs()
    ' X report, Z report and LastReceipt differ only in the service identification. Their
    ' printed text reaches the cashier through Print events, because the admin success handler
    ' empties the receipt fields.
    VimApi.StartAdmin(New AdminParameters.Builder().EcrId(SelviFenGroup.MachineDtg.Name).ServiceIdentification(Common.ServiceIdentificationType.XReport).Build(), Me)
  End Sub

  Public Sub ZReport() Implements IItu.ZReport
    If Not CheckVimApi() Then
      Return
    End If
    mItuResult = New ItuResultEventArgs()
    VimApi.StartAdmin(New AdminParameters.Builder().EcrId(SelviFenGroup.MachineDtg.Name).ServiceIdentification(Common.ServiceIdentificationType.ZReport).Build(), Me)
  End Sub

  Public Sub LastReceipt() Implements IItu.LastReceipt
    If Not CheckVimApi() Then
      Return
    End If
    mItuResult = New ItuResultEventArgs()
    VimApi.StartAdmin(New AdminParameters.Builder().EcrId(SelviFenGroup.MachineDtg.Name).ServiceIdentification(Common.ServiceIdentificationType.LastReceipt).Build(), Me)
  End Sub


  Private Sub IVimListener_OnTerminalReady(readyEvent As TerminalReadyEvent) Implements IVimListener.OnTerminalReady
    ' The terminal and its API handle are stored here, before login, so later callbacks and
    ' requests can use them.
    Terminal = readyEvent.Terminal
    VimApi = Terminal.GetVimApi(Me)

    ' The declared capabilities make the terminal send input, display, print and barcode
    ' requests to this listener. Receipts are formatted for a 40-character printer line, and the
    ' ECR serial joins the licence number and the machine id with a dash.
    VimApi.Login(New LoginParameters.Builder().EcrId(SelviFenGroup.MachineDtg.Name).SoftwareManufacturer("ALTALIO").SoftwareName("Galderel").SoftwareVersion(My.Application.Info.Version.ToString()).EcrSerial(Setup.SharedLicenceNo & "-" & SelviFenGroup.MachineDtg.ID).AddEcrCapability(Common.EcrCapabilitiesType.InputRequest).AddEcrCapability(Common.EcrCapabilitiesType.DisplayRequest).AddEcrCapability(Common.EcrCapabilitiesType.PrintRequest).AddEcrCapability(Common.EcrCapabilitiesType.BarcodeRequest).EcrLanguage(Common.LanguageType.NO).EcrPrinterLineLength(40).Build, Me)
  End Sub

  ''' <summary>
  ''' VIM errors are ignored, and no Result is raised for them.
  ''' </summary>
  Private Sub IVimListener_OnVimError([Event] As VimErrorEvent) Implements IVimListener.OnVimError

  End Sub

  Private Sub IVimApiListener_OnConnectionChangedEvent(connectionChangedEvent As ConnectionChangedEvent) Implements IVimApiListener.OnConnectionChangedEvent
    Select Case connectionChangedEvent.Type
      Case ConnectionChangedEventType.Connected
        ' Login is repeated after every reconnect. Its success handler then recovers any
        ' transaction left pending by the lost connection.
        VimApi.Login(New LoginParameters.Builder().EcrId(SelviFenGroup.MachineDtg.Name).SoftwareManufacturer("ALTALIO").SoftwareName("Galderel").SoftwareVersion(My.Application.Info.Version.ToString()).EcrSerial(Setup.SharedLicenceNo & "-" & SelviFenGroup.MachineDtg.ID).AddEcrCapability(Common.EcrCapabilitiesType.InputRequest).AddEcrCapability(Common.EcrCapabilitiesType.DisplayRequest).AddEcrCapability(Common.EcrCapabilitiesType.PrintRequest).AddEcrCapability(Common.EcrCapabilitiesType.BarcodeRequest).EcrLanguage(Common.LanguageType.NO).EcrPrinterLineLength(40).Build, Me)

        Dim di As New ItuDisplayEventArgs
        di.text = "Kontakt med bankterminalen er gjenopprettet. Logger inn..."
        RaiseEvent Display(Me, di)
      ' Only the cashier is told. VimApi is kept, so requests made while disconnected still go
      ' to the API.
      Case ConnectionChangedEventType.Disconnected
        Dim di As New ItuDisplayEventArgs
        di.text = "Mistet kontakten med bankterminalen. Venter på at den skal koble til igjen."
        RaiseEvent Display(Me, di)
      Case ConnectionChangedEventType.ConnectionFailed
        Dim di As New ItuDisplayEventArgs
        di.text = "Klarte ikke å koble til bankterminalen. Venter på at den skal forsøke på nytt."
        RaiseEvent Display(Me, di)
    End Select
  End Sub

  Private Sub IVimApiListener_OnCommunicationErrorEvent(communicationErrorEvent As CommunicationErrorEvent) Implements IVimApiListener.OnCommunicationErrorEvent

  End Sub


  Private Sub IVimApiListener_OnCardEvent(cardEvent As CardEvent) Implements IVimApiListener.OnCardEvent

  End Sub

  Private Sub IVimApiListener_OnTerminalMaintenanceEvent(maintenanceEvent As MaintenanceEvent) Implements IVimApiListener.OnTerminalMaintenanceEvent

  End Sub

  Private Sub IVimApiListener_OnBarcodeScanEvent(barcodeScanEvent As BarcodeScanEvent) Implements IVimApiListener.OnBarcodeScanEvent

  End Sub

  Private Sub ILoginResultListener_OnSuccess(result As LoginResult) Implements ILoginResultListener.OnSuccess
    ' Asks the terminal for the status of the transaction still pending. The answer comes back
    ' through the ITransactionStatusResultListener handlers, which route it into the transaction
    ' result handlers.
    If OngoingServiceID IsNot Nothing Then
      VimApi.TransactionStatus(New TransactionStatusParameters.Builder().EcrId(SelviFenGroup.MachineDtg.Name).ReferenceServiceId(OngoingServiceID).TransactionStatusType(Common.TransactionStatusType.InProgress).Build, Me)
    End If
  End Sub

  ''' <summary>
  ''' A failed login is ignored. No Result is raised, and VimApi stays set.
  ''' </summary>
  Private Sub ILoginResultListener_OnFailure(result As LoginFailureResult) Implements ILoginResultListener.OnFailure

  End Sub

  Private Sub ITimeoutListener_OnTimeout(reason As Common.TimeoutReason) Implements ITimeoutListener.OnTimeout

  End Sub


  ''' <summary>
  ''' Completes the shared result for a purchase, refund or reversal. It is also reached through a
  ''' transaction status query after a reconnect.
  ''' </summary>
  Private Sub ITransactionResultListener_OnSuccess(result As TransactionResult) Implements ITransactionResultListener.OnSuccess
    ' Cleared first, so a later login does not query a transaction that has already finished.
    OngoingServiceID = Nothing
    mItuResult.Success = True
    mItuResult.AccumulatorUpdate = ITUFormAccumulatorUpdateEnum.Standard
    ' A PIN verified offline by the card switches the accumulator update to Offline. Every other
    ' method keeps Standard.
    If result.AuthenticationMethod.HasValue AndAlso result.AuthenticationMethod.Value = Common.AuthenticationMethodType.PIN_OFFLINE_PIN_VERIFIED_BY_CARD Then
      mItuResult.AccumulatorUpdate = ITUFormAccumulatorUpdateEnum.Offline
    End If
    mItuResult.Amount = result.AuthorizedAmount
    mItuResult.Extra = result.TipAmount
    ' This terminal transaction id is the value Reversal expects as its transactionId argument.
    mItuResult.InternalReference = result.TerminalTransactionId.Id
    If result.PaymentInstrumentData IsNot Nothing AndAlso result.PaymentInstrumentData.CardData IsNot Nothing Then
      mItuResult.CardName = result.PaymentInstrumentData.CardData.PaymentBrand
    End If
    ' Emptying these discards the receipt text that print requests added during the transaction.
    ' The receipts carried in the result replace it.
    mItuResult.CustomerReceipt = String.Empty
    mItuResult.MerchantReceipt = String.Empty

    ' Cardholder receipts go to CustomerReceipt and every other document type goes to
    ' MerchantReceipt. Several receipts of one kind are joined with a blank line, so "A" then
    ' "B" gives "A", CRLF, CRLF, "B".
    For Each rec In result.Receipts
      Select Case rec.DocumentType
        Case Common.DocumentType.CardholderReceipt
          'Kundeeksemplar
          If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
            mItuResult.CustomerReceipt = rec.Content.Text.PlainText
          Else
            mItuResult.CustomerReceipt &= vbCrLf & vbCrLf & rec.Content.Text.PlainText
          End If
        Case Else
          'Butikkeksemplar
          If String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
            mItuResult.MerchantReceipt = rec.Content.Text.PlainText
          Else
            mItuResult.MerchantReceipt &= vbCrLf & vbCrLf & rec.Content.Text.PlainText
          End If
      End Select
      ' The signature flag is only ever raised here, never cleared. It starts False because each
      ' operation begins with a new result object.
      If rec.SignatureRequired.HasValue AndAlso rec.SignatureRequired.Value Then
        mItuResult.SignatureRequired = True
      End If
    Next
    RaiseEvent Result(Me, mItuResult)
  End Sub

  ''' <summary>
  ''' Failed transactions can still carry receipts. They are gathered the same way as on success,
  ''' and the text from GetErrorText is added.
  ''' </summary>
  Private Sub ITransactionResultListener_OnFailure(result As TransactionFailureResult) Implements ITransactionResultListener.OnFailure
    OngoingServiceID = Nothing
    mItuResult.Success = False
    mItuResult.CustomerReceipt = String.Empty
    mItuResult.MerchantReceipt = String.Empty
    For Each rec In result.Receipts
      Select Case rec.DocumentType
        Case Common.DocumentType.CardholderReceipt
          'Kundeeksemplar
          If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
            mItuResult.CustomerReceipt = rec.Content.Text.PlainText
          Else
            mItuResult.CustomerReceipt &= vbCrLf & vbCrLf & rec.Content.Text.PlainText
          End If
        Case Else
          'Butikkeksemplar
          If String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
            mItuResult.MerchantReceipt = rec.Content.Text.PlainText
          Else
            mItuResult.MerchantReceipt &= vbCrLf & vbCrLf & rec.Content.Text.PlainText
          End If
      End Select
    Next
    mItuResult.ErrorMessage = GetErrorText(result.Error, result.AdditionalReason)
    RaiseEvent Result(Me, mItuResult)
  End Sub

  ''' <summary>
  ''' Turns a failure code into cashier text and appends the terminal's extra reason after a blank
  ''' line. For example, Declined with reason "X" gives "Avslått", CRLF, CRLF, "X", and an empty
  ''' reason gives just "Avslått".
  ''' </summary>
  Private Function GetErrorText(errorCode As Common.FailureErrorType, additionalReason As String) As String
    Dim res As String

    Select Case errorCode
      Case Common.FailureErrorType.OperationCancelled
        res = "Avbrutt"
      Case Common.FailureErrorType.TerminalBusy
        res = "Terminal opptatt"
      Case Common.FailureErrorType.UserCancelled
        res = "Avbrutt av kunde"
      Case Common.FailureErrorType.InvalidCard
        res = "Ugyldig kort"
      Case Common.FailureErrorType.LoggedOut
        res = "Logget ut"
      Case Common.FailureErrorType.PaymentRestriction
        res = "Betalingsrestriksjon"
      Case Common.FailureErrorType.Declined
        res = "Avslått"
      Case Common.FailureErrorType.TemporarilyUnavailable
        res = "Midlertidig utilgjengelig"
      Case Common.FailureErrorType.ServiceNotAvailable
        res = "Tjenesten ikke tilgjengelig"
      Case Common.FailureErrorType.CouldNotReachHost
        res = "Når ikke tjeneren"
      Case Common.FailureErrorType.InvalidCode
        res = "Feil kode"


      ' Every code not listed above, including OutOfScope and UnacceptableWipe, falls to this
      ' generic text.
      Case Else
        res = "Ukjent feil"
    End Select
    If Not String.IsNullOrWhiteSpace(additionalReason) Then
      res &= vbCrLf & vbCrLf & additionalReason
    End If
    Return res
  End Function


  ''' <summary>
  ''' Handlers answer synchronously by setting Value during RaiseEvent, and the reply goes to the
  ''' terminal straight after. A Value left as Nothing cancels the input on the terminal.
  ''' </summary>
  Private Sub IInputRequestListener_OnInputRequest(requestData As InputRequestData, inputReceiver As IInputReceiver) Implements IInputRequestListener.OnInputRequest
    Select Case requestData.InputType
      Case InputRequestType.Confirmation
        Dim ea As New InputWantedEventArgs()
        ea.ValueType = InputWantedValueType.Confirmation
        ea.Description = requestData.DisplayOutput.Content.Text.PlainText()
        RaiseEvent InputWanted(Me, ea)
        If ea.Value Is Nothing Then
          inputReceiver.InputCancel()
        ElseIf ea.Value = "True" Then
          inputReceiver.InputConfirmation(ConfirmType.Confirmed)
        Else
          inputReceiver.InputConfirmation(ConfirmType.Denied)
        End If
      ' Numeric requests are offered to the cashier as free text, and the entered value is not
      ' checked for digits here.
      Case InputRequestType.Alphanumeric, InputRequestType.Numeric
        Dim ea As New InputWantedEventArgs()
        ea.ValueType = InputWantedValueType.Text
        ea.Description = requestData.DisplayOutput.Content.Text.PlainText()
        RaiseEvent InputWanted(Me, ea)
        If ea.Value Is Nothing Then
          inputReceiver.InputCancel()
        Else
          inputReceiver.InputText(ea.Value)
        End If
      Case InputRequestType.Password
        Dim ea As New InputWantedEventArgs()
        ea.ValueType = InputWantedValueType.Password
        ea.Description = requestData.DisplayOutput.Content.Text.PlainText()
        RaiseEvent InputWanted(Me, ea)
        If ea.Value Is Nothing Then
          inputReceiver.InputCancel()
        Else
          inputReceiver.InputText(ea.Value)
        End If
      ' Input types not handled above are cancelled, so the terminal is not left waiting for an
      ' answer.
      Case Else
        inputReceiver.InputCancel()
    End Select
  End Sub

  ''' <summary>
  ''' Aborted input requests are ignored, so a prompt already raised through InputWanted is not
  ''' withdrawn here.
  ''' </summary>
  Private Sub IInputRequestListener_OnInputRequestAborted(requestAbortedData As InputRequestAbortedData) Implements IInputRequestListener.OnInputRequestAborted

  End Sub

  ''' <summary>
  ''' Only plain-text output meant for a display device is shown. Other devices and formats are
  ''' dropped silently.
  ''' </summary>
  Private Sub IDisplayRequestListener_OnDisplayRequest(requestData As DisplayRequestData) Implements IDisplayRequestListener.OnDisplayRequest
    For Each o In requestData.DisplayOutput
      If o.DeviceType = Common.DeviceType.Display Then
        If o.Content.Format = DisplayFormatType.PlainText Then
          Dim di As New ItuDisplayEventArgs
          di.text = o.Content.Text.PlainText
          RaiseEvent Display(Me, di)
        End If
      End If
    Next


  End Sub

  ''' <summary>
  ''' Each printout is passed to the cashier at once and also added to the shared result, so the
  ''' final Result could carry it. The transaction and admin success handlers clear that text
  ''' again.
  ''' </summary>
  Private Sub IPrintRequestListener_OnPrintRequest(requestData As PrintRequestData, printReceiver As IPrintReceiver) Implements IPrintRequestListener.OnPrintRequest

    If requestData.DocumentType = Common.DocumentType.CardholderReceipt Then
      Dim pa As New ItuPrintEventArgs
      pa.CashierReceipt = True
      pa.Text = requestData.Content.Text.PlainText
      RaiseEvent Print(Me, pa)
      If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
        mItuResult.CustomerReceipt = requestData.Content.Text.PlainText
      Else
        mItuResult.CustomerReceipt &= vbCrLf & vbCrLf & requestData.Content.Text.PlainText
      End If
      If requestData.SignatureRequired.HasValue AndAlso requestData.SignatureRequired.Value Then
        mItuResult.SignatureRequired = True
      End If

    Else
      Dim pa As New ItuPrintEventArgs
      pa.CashierReceipt = False
      pa.Text = requestData.Content.Text.PlainText
      RaiseEvent Print(Me, pa)
      If String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
        mItuResult.MerchantReceipt = requestData.Content.Text.PlainText
      Else
        mItuResult.MerchantReceipt &= vbCrLf & vbCrLf & requestData.Content.Text.PlainText
      End If
      If requestData.SignatureRequired.HasValue AndAlso requestData.SignatureRequired.Value Then
        mItuResult.SignatureRequired = True
      End If
    End If
    ' Success is reported to the terminal whatever the Print handlers did. If a handler throws,
    ' this line is not reached.
    printReceiver.PrintSuccess()

  End Sub

  ''' <summary>
  ''' Builds one total per card brand. For example, purchases of 1000, refunds of 200 and tips of
  ''' 50 give 1000 − 200 + 50 = 850.
  ''' </summary>
  Public Sub OnSuccess(result As ReconciliationResult) Implements IReconciliationResultListener.OnSuccess
    mItuResult.Success = True
    ' Cleared explicitly, because print requests during reconciliation may have set the flag.
    mItuResult.SignatureRequired = False
    If result.TransactionTotals IsNot Nothing Then
      mItuResult.CardTotals = New List(Of ItuCardTotal)
      For Each t In result.TransactionTotals
        Dim tot As New ItuCardTotal
        tot.CardName = t.CardBrand
        For Each p In t.PaymentTotals
          ' Cash_Advance is subtracted but Cash_Advance_From_Linked_Account is added. Any total
          ' type not listed leaves the amount unchanged.
          Select Case p.TransactionTotalType
            Case TransactionTotalType.Purchases, TransactionTotalType.Cash_Advance_From_Linked_Account
              tot.TotalAmount += p.TransactionAmount
            Case TransactionTotalType.Deposit_Refunds, TransactionTotalType.Cash_Advance
              tot.TotalAmount -= p.TransactionAmount
            Case TransactionTotalType.Tips
              tot.TotalAmount += p.TransactionAmount
          End Select
        Next
        mItuResult.CardTotals.Add(tot)
      Next
    End If

    RaiseEvent Result(Me, mItuResult)
  End Sub

  ''' <summary>
  ''' The reconciliation error is mapped through GetErrorText, the same as transaction failures.
  ''' </summary>
  Public Sub OnFailure(result As ReconciliationFailureResult) Implements IReconciliationResultListener.OnFailure
    mItuResult.Success = False
    mItuResult.ErrorMessage = GetErrorText(result.Error, result.AdditionalReason)
    RaiseEvent Result(Me, mItuResult)
  End Sub

  ''' <summary>
  ''' Only the success flag is reported, and nothing from the inquiry result is copied.
  ''' </summary>
  Public Sub OnSuccess(result As BalanceInquiryResult) Implements IBalanceInquiryResultListener.OnSuccess
    mItuResult.Success = True
    RaiseEvent Result(Me, mItuResult)
  End Sub

  Public Sub OnFailure(result As BalanceInquiryFailureResult) Implements IBalanceInquiryResultListener.OnFailure
    mItuResult.Success = False
    mItuResult.ErrorMessage = GetErrorText(result.Error, result.AdditionalReason)
    RaiseEvent Result(Me, mItuResult)
  End Sub

  ''' <summary>
  ''' The report text has already reached the cashier through Print events. The Result is raised
  ''' with both receipt fields empty.
  ''' </summary>
  Public Sub OnSuccess(result As AdminResult) Implements IAdminResultListener.OnSuccess
    mItuResult.Success = True
    mItuResult.CustomerReceipt = String.Empty
    mItuResult.MerchantReceipt = String.Empty

    RaiseEvent Result(Me, mItuResult)
  End Sub

  Public Sub OnFailure(result As AdminFailureResult) Implements IAdminResultListener.OnFailure
    mItuResult.Success = False
    mItuResult.ErrorMessage = GetErrorText(result.Error, result.AdditionalReason)
    RaiseEvent Result(Me, mItuResult)
  End Sub

  ''' <summary>
  ''' A status query answers with either a completed or a failed transaction, which is handed to
  ''' the normal transaction handlers. Both of those clear OngoingServiceID.
  ''' </summary>
  Public Sub OnSuccess(result As TransactionStatusResult) Implements ITransactionStatusResultListener.OnSuccess
    If result.IsTransactionSuccess Then
      ITransactionResultListener_OnSuccess(result.TransactionResult)
    Else
      ITransactionResultListener_OnFailure(result.TransactionFailureResult)
    End If
  End Sub

  ''' <summary>
  ''' No branch clears OngoingServiceID, so the next successful login queries the same transaction
  ''' again. The errors here are raised on a new object, not on mItuResult.
  ''' </summary>
  Public Sub OnFailure(result As TransactionStatusFailureResult) Implements ITransactionStatusResultListener.OnFailure
    Select Case result.Error
      Case Common.FailureErrorType.OutOfScope
        ' gjør ingenting, for transaksjonen er ferdig og Pos kommer til å startes opp igjen.
      Case Common.FailureErrorType.UnacceptableWipe
        Dim res As New ItuResultEventArgs
        res.Success = False
        res.ErrorMessage = "Could not start transaction. Try again"
        RaiseEvent Result(Me, res)
      Case Else
        Dim res As New ItuResultEventArgs
        res.Success = False
        res.ErrorMessage = "Unknown error."
        RaiseEvent Result(Me, res)
    End Select
  End Sub

  ''' <summary>
  ''' The terminal is asking which accounts (orders) can be paid. Orders are looked up with a
  ''' filter string built from its search criteria.
  ''' </summary>
  Public Sub OnAccountSearchEvent(accountSearchEvent As AccountSearchEvent) Implements IAccountSelectionResultListener.OnAccountSearchEvent
    If accountSearchEvent IsNot Nothing AndAlso accountSearchEvent.AccountSearchCriteria IsNot Nothing Then
      ' Both branches end in Exit For, so only the first status in the list decides the reply.
      ' An empty status list sends no reply at all.
      For Each status In accountSearchEvent.AccountSearchCriteria.AccountStatus
        Select Case status
          Case AccountStatusType.Open
            Dim criteria As New List(Of String)
            ' The conditions are joined with " and ", for example "ordertype=0 and Reference
            ' like '%12%' and EmployeeId=3".
            criteria.Add("ordertype=0")
            If Not String.IsNullOrWhiteSpace(accountSearchEvent.AccountSearchCriteria.AccountIdSearchString) Then
              ' Doubling quotes keeps the search text inside the quoted literal. For example,
              ' O'B becomes '%O''B%'.
              criteria.Add("Reference like '%" & accountSearchEvent.AccountSearchCriteria.AccountIdSearchString.Replace("'", "''") & "%'")
            End If
            If Not String.IsNullOrWhiteSpace(accountSearchEvent.AccountSearchCriteria.OperatorId) Then
              Dim i As Integer
              ' Only an operator id that parses as an integer is added, so it never brings text
              ' into the filter. A non-numeric id adds no condition, which widens the search.
              If Integer.TryParse(accountSearchEvent.AccountSearchCriteria.OperatorId, i) Then
                criteria.Add("EmployeeId=" & accountSearchEvent.AccountSearchCriteria.OperatorId)
              End If
            End If
            Dim orders As New PELLANOR.SmartList(Of Order)(Join(criteria.ToArray(), " and "))
            ' With exactly one match, the list step is skipped and the terminal goes straight to
            ' the operation on that order.
            If orders.Count = 1 Then
              'Send opp med kunde
              Dim builder As New Verifone.Vim.Api.Parameters.AccountOperationSelectionParameters.Builder
              With builder
                .EcrId(accountSearchEvent.EcrId)
                ' Remaining amount is the order total minus its cash payments. For example, 500
                ' with payments of 200 and 100 gives 200.
                .AccountItem(New AccountItem.Builder().AccountId(New Common.Account.AccountId(orders(0).ID, orders(0).OrderDate)).Status(AccountStatusType.Open).OperatorId(orders(0).Employee.Name).Currency(Common.CurrencyType.NOK).TotalAmount(orders(0).Amount).RemainingAmount(orders(0).Amount - orders(0).CashPayments.Sum(Function(item) item.Amount)).Build())
                VimApi.StartAccountOperationSelection(builder.Build, Me)
              End With
            ElseIf orders.Count > 1 Then
              'Send opp med kunde
              Dim builder As New AccountSelectionParameters.Builder
              With builder
                .EcrId(accountSearchEvent.EcrId)
                For Each currentOrder In orders
                  .AddAccountItem(New AccountItem.Builder().AccountId(New Common.Account.AccountId(currentOrder.ID, currentOrder.OrderDate)).Status(AccountStatusType.Open).OperatorId(currentOrder.Employee.Name).Currency(Common.CurrencyType.NOK).TotalAmount(currentOrder.Amount).RemainingAmount(currentOrder.Amount - currentOrder.CashPayments.Sum(Function(item) item.Amount)).Build())
                Next
                VimApi.StartAccountSelection(builder.Build, Me)
              End With
            Else
              ' No match sends an empty selection list.
              VimApi.StartAccountSelection(New Verifone.Vim.Api.Parameters.AccountSelectionParameters.Builder().Build(), Me)
            End If
            Exit For
          Case Else
            ' A first status other than Open gets an empty selection, without any order lookup.
            VimApi.StartAccountSelection(New Verifone.Vim.Api.Parameters.AccountSelectionParameters.Builder().Build(), Me)
            Exit For
        End Select
      Next
    End If

  End Sub


  ''' <summary>
  ''' The account the customer picked on the terminal comes back here, and it is answered with the
  ''' operation step for that order.
  ''' </summary>
  Public Sub OnSuccess(result As AccountSelectionResult) Implements IAccountSelectionResultListener.OnSuccess
    If result IsNot Nothing AndAlso result.AccountId IsNot Nothing Then
      'Could be pay only one account
      Dim OrderID As Integer
      ' An id that is not an integer sends nothing further to the terminal.
      If Integer.TryParse(result.AccountId.Id, OrderID) Then
        Dim ord As New Order(OrderID)
        ' An ID above 0 is taken to mean that the order was found.
        If ord.ID > 0 Then
          If ord.OrderType = OrderType.None Then
            'Åpent bord
            Dim paramsBuilder = New Verifone.Vim.Api.Parameters.AccountOperationSelectionParameters.Builder()
            paramsBuilder.EcrId(result.EcrId)

            Dim accountItemBuilder As New AccountItem.Builder()
            accountItemBuilder.AccountId(New Common.Account.AccountId(ord.ID, ord.OrderDate)).OperatorId(ord.Employee.Name).Currency(Common.CurrencyType.NOK).TotalAmount(ord.Amount).RemainingAmount(ord.Amount - ord.CashPayments.Sum(Function(item) item.Amount))
            ' Inside this branch OrderType is always None, so the status sent is Open.
            Select Case ord.OrderType
              Case OrderType.None
                accountItemBuilder.Status(AccountStatusType.Open)
              Case Else
                accountItemBuilder.Status(AccountStatusType.Closed)
            End Select
            paramsBuilder.AccountItem(accountItemBuilder.Build())
            VimApi.StartAccountOperationSelection(paramsBuilder.Build(), Me)
          Else
            'Ikke åpent bord, vanligvis en reskontro-ordre.
          End If
        Else
          'Ukjent ordre
        End If
      Else
        'Bruker har valgt å avbryte
      End If
    End If
  End Sub

  ''' <summary>
  ''' A failed account selection is ignored, and no Result is raised.
  ''' </summary>
  Public Sub OnFailure(result As AccountSelectionFailureResult) Implements IAccountSelectionResultListener.OnFailure

  End Sub
End Class
