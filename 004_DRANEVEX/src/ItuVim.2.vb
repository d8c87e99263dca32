' Connects the program's IItu interface to a payment terminal library. The public commands build
' parameter objects and start an operation, and the terminal answers by calling the listener
' methods on this same instance. Connect creates and initialises the library, and commands only
' work after OnTerminalReady has stored the API handle and logged in, which CheckVimApi enforces.
' Each command replaces the shared mItuResult; print callbacks add receipt text to it, and result
' callbacks complete it and raise Result. OngoingServiceID holds the service id of a running
' transaction, so that after a reconnect and login its status can be fetched and fed back through
' the normal transaction handlers.
Imports System.IO
Imports PELLANOR
Imports Verifone.Vim.Api
Imports Verifone.Vim.Api.Common
Imports Verifone.Vim.Api.Common.Account
Imports Verifone.Vim.Api.Configuration
Imports Verifone.Vim.Api.Events
Imports Verifone.Vim.Api.Listeners
Imports Verifone.Vim.Api.Parameters
Imports Verifone.Vim.Api.DeviceRequests.Input
Imports Verifone.Vim.Api.DeviceRequests.Print
Imports Verifone.Vim.Api.Results
Imports Verifone.Vim.Api.Common.Receipt
Imports Verifone.Vim.Api.Common.TransactionTotals

''' <summary>
''' The class implements every listener interface itself so each start call can pass Me, and one
''' instance receives all callbacks for the operations it began.
''' </summary>
Public Class ItuVim : Implements IItu, IVimListener, ILoginResultListener, ITransactionResultListener, IVimApiListener, IInputRequestListener, IDisplayRequestListener, IPrintRequestListener, IAccountSelectionResultListener, IAdminResultListener, IBalanceInquiryResultListener, IReconciliationResultListener, ITransactionStatusResultListener
    Public Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
    Public Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
    Public Event Print As EventHandler(Of ItuPrintEventArgs) Implements IItu.Print
    Public Event InputWanted As EventHandler(Of InputWantedEventArgs) Implements IItu.InputWanted

    ''' <summary>
    ''' Created in Connect; it delivers the terminal-ready event that sets Terminal and VimApi.
    ''' </summary>
    Private Vim As IVim
    ''' <summary>
    ''' Stays Nothing until OnTerminalReady; Reversal reads its serial number, and it is always
    ''' assigned together with VimApi.
    ''' </summary>
    Private Terminal As Terminal
    ''' <summary>
    ''' Nothing until the terminal is ready; CheckVimApi tests this field to decide whether a
    ''' command may start.
    ''' </summary>
    Private VimApi As IVimApi
    ''' <summary>
    ''' Set once in Connect and used for purchases and refunds; account items always send NOK
    ''' instead.
    ''' </summary>
    Private Currency As CurrencyType
    ''' <summary>
    ''' Set when a purchase, reversal or refund starts and cleared by the transaction success or
    ''' failure handler; if it is still set when a login succeeds, the status of that transaction is
    ''' requested.
    ''' </summary>
    Private OngoingServiceID As String

    ' Skal inholde resultatene som hentes inn
    Private mItuResult As New ItuResultEventArgs

    ''' <summary>
    ''' Must run before any other command; it sets the log options, picks the currency and starts
    ''' the library, which later calls OnTerminalReady.
    ''' </summary>
    Public Sub Connect() Implements IItu.Connect
        Dim builder As VimConfig.Builder = New VimConfig.Builder()
        ' Errors are swallowed so a log folder that cannot be created does not stop the
        ' connection; the builder is then used without a log location.
        Try
            If Not Directory.Exists("C:\Verifone\logfiles") Then
                Directory.CreateDirectory("C:\Verifone\logfiles")
            End If
            ' The casing differs from the checked path, but Windows paths are case-insensitive, so
            ' this is the same folder.
            builder.LogLocation("c:\Verifone\Logfiles")
        Catch ex As Exception
        End Try

        builder.LogLevel(VimLogLevel.High)

        ' The regional ISO code is matched against the enum member names; an unrecognised code
        ' falls back to NOK.
        If Not System.Enum.TryParse(RegionalInfo.LocalCurrencyISO, Currency) Then
            Currency = CurrencyType.NOK
        End If

        ' The listener is added before Initialise so callbacks raised during or after
        ' initialisation reach this instance.
        Vim = VimFactory.CreateVim(builder.Build())
        Vim.AddVimListener(Me)
        Vim.Initialise()
    End Sub

    ''' <summary>
    ''' Requires Connect to have run first, because Vim is Nothing until then.
    ''' </summary>
    Public Sub Disconnect() Implements IItu.Disconnect
        Vim.UnInitialise()
    End Sub

    ''' <summary>
    ''' Guard used by every command except Abort: when the terminal is not ready it raises a failed
    ''' Result, so the caller gets an answer instead of a silently dropped request.
    ''' </summary>
    Private Function CheckVimApi() As Boolean
        If VimApi Is Nothing Then
            ' ItuResult til hovedmenyen
            Dim Result As New ItuResultEventArgs
            ' This is a local result object, so mItuResult and any operation still running are
            ' left untouched.
            Result.Success = False
            Result.ErrorMessage = "ITU not connected yet"
            RaiseEvent Result(Me, Result)
            Return False
        Else
            Return True
        End If
    End Function

    Public Sub Purchase(amount As Decimal, cashBackAmount As Decimal) Implements IItu.Purchase
        If CheckVimApi() Then
            ' A fresh result object keeps receipts and the signature flag of the previous
            ' operation out of this purchase.
            mItuResult = New ItuResultEventArgs
            ' To minimise time to payment we use predefined values.
            Dim Parameters As TransactionParameters = CType(New TransactionParameters.PurchaseBuilder().Amount(amount) _
                                                         .CashbackAmount(cashBackAmount) _
                                                         .EcrTransactionId(New TransactionId(0, Now)) _
                                                         .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                         .Currency(Currency), TransactionParameters.Builder).Build()

            ' Keeping the service id lets OnSuccess(LoginResult) ask for this transaction's
            ' outcome if the connection drops and the login is repeated.
            OngoingServiceID = Parameters.ServiceId
            ' Returns at once; the outcome arrives later in OnSuccess or OnFailure for
            ' TransactionResult.
            VimApi.StartTransaction(Parameters, Me)
        End If
    End Sub

    ''' <summary>
    ''' Refers to an earlier terminal transaction by the given id and this terminal's serial number;
    ''' the TransactionId is stamped with the current time.
    ''' </summary>
    Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
        If CheckVimApi() Then
            mItuResult = New ItuResultEventArgs
            Dim Parameters As TransactionParameters = CType(New TransactionParameters.ReversalBuilder() _
                                                        .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                        .TerminalId(Terminal.TerminalInformation.SerialNumber) _
                                                        .TerminalTransactionId(New TransactionId(transactionId, Now)) _
                                                        .Amount(amount), TransactionParameters.Builder).Build()
            OngoingServiceID = Parameters.ServiceId
            VimApi.StartTransaction(Parameters, Me)
        End If
    End Sub

    ''' <summary>
    ''' Runs a global reconciliation; no service id is stored, so it is not re-queried after a
    ''' reconnect, and its outcome goes to the reconciliation handlers.
    ''' </summary>
    Public Sub Reconciliation() Implements IItu.Reconciliation
        If CheckVimApi() Then
            mItuResult = New ItuResultEventArgs
            Dim Parameters As ReconciliationParameters = New ReconciliationParameters.Builder() _
                                                        .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                        .ReconciliationType(ReconciliationType.GLOBAL) _
                                                        .Build()
            VimApi.StartReconciliation(Parameters, Me)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other commands this does nothing, and raises no event, when the terminal is not
    ''' ready. The aborted operation still reports through its own failure handler, which now fills
    ''' the fresh object created here.
    ''' </summary>
    Public Sub Abort() Implements IItu.Abort
        If VimApi IsNot Nothing Then
            mItuResult = New ItuResultEventArgs
            Dim Parameters As AbortParameters = New AbortParameters.Builder() _
                                                        .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                        .Build()
            ' OngoingServiceID is not cleared here; the failure callback of the aborted
            ' transaction clears it.
            VimApi.Abort(Parameters)

        End If
    End Sub

    ''' <summary>
    ''' Same flow as Purchase without cashback: a new result object, a stored service id, and the
    ''' outcome in the transaction handlers.
    ''' </summary>
    Public Sub Refund(amount As Decimal) Implements IItu.Refund
        If CheckVimApi() Then
            mItuResult = New ItuResultEventArgs
            ' To minimise time to payment we use predefined values.
            Dim Parameters As TransactionParameters = CType(New TransactionParameters.RefundBuilder() _
                                                        .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                        .EcrTransactionId(New TransactionId(0, Now)) _
                                                        .Amount(amount) _
                                                        .Currency(Currency), TransactionParameters.Builder).Build()
            OngoingServiceID = Parameters.ServiceId
            VimApi.StartTransaction(Parameters, Me)
        End If
    End Sub

    ''' <summary>
    ''' A deposit is sent to the terminal as a refund of the same amount; there is no separate
    ''' deposit request.
    ''' </summary>
    Public Sub Deposit(amount As Decimal) Implements IItu.Deposit
        Refund(amount)
    End Sub

    ''' <summary>
    ''' The matching success handler only sets Success, so no balance data from the terminal reaches
    ''' the caller.
    ''' </summary>
    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
        If CheckVimApi() Then
            mItuResult = New ItuResultEventArgs
            Dim Parameters As BalanceInquiryParameters = New BalanceInquiryParameters.Builder() _
                                                        .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                        .Build()
            VimApi.StartBalanceInquiry(Parameters, Me)
        End If
    End Sub

    ''' <summary>
    ''' X, Z and repeat reports share the admin result handlers. Their receipt text reaches the
    ''' caller through Print events, because OnSuccess(AdminResult) empties the receipt fields.
    ''' </summary>
    Public Sub XReport() Implements IItu.XReport
        If CheckVimApi() Then
            mItuResult = New ItuResultEventArgs
            Dim Parameters As AdminParameters = New AdminParameters.Builder() _
                                                       .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                       .ServiceIdentification(ServiceIdentificationType.X_REPORT) _
                                                       .Build()
            VimApi.StartAdmin(Parameters, Me)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as XReport, but asks for a Z report.
    ''' </summary>
    Public Sub ZReport() Implements IItu.ZReport
        If CheckVimApi() Then
            mItuResult = New ItuResultEventArgs
            Dim Parameters As AdminParameters = New AdminParameters.Builder() _
                                                        .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                        .ServiceIdentification(ServiceIdentificationType.Z_REPORT) _
                                                        .Build()
            VimApi.StartAdmin(Parameters, Me)
        End If
    End Sub

    ''' <summary>
    ''' Asks the terminal to repeat its last receipt through the admin request; the text comes back
    ''' through OnPrintRequest.
    ''' </summary>
    Public Sub LastReceipt() Implements IItu.LastReceipt
        If CheckVimApi() Then
            mItuResult = New ItuResultEventArgs
            Dim Parameters As AdminParameters = New AdminParameters.Builder() _
                                                        .EcrId(SelviFenGroup.MachineDtg.Name) _
                                                        .ServiceIdentification(ServiceIdentificationType.REPEAT) _
                                                        .Build()
            VimApi.StartAdmin(Parameters, Me)
        End If
    End Sub

#Region "IVimListener"
    ''' <summary>
    ''' Called by the library once a terminal is found. It stores the terminal, gets the API handle
    ''' bound to this listener and logs in; OnSuccess(LoginResult) handles the reply.
    ''' </summary>
    Private Sub OnTerminalReady(readyEvent As TerminalReadyEvent) Implements IVimListener.OnTerminalReady
        Terminal = readyEvent.Terminal
        VimApi = Terminal.GetVimApi(Me)
        ' The EcrSerial joins the licence number and the machine ID with a dash, so licence 1234
        ' and machine 7 give 1234-7. These parameters are repeated in OnConnectionChangedEvent and
        ' must be changed in both places.
        VimApi.Login(New LoginParameters.Builder() _
                     .EcrId(SelviFenGroup.MachineDtg.Name) _
                     .SoftwareManufacturer("ALTALIO") _
                     .SoftwareName("Galderel") _
                     .SoftwareVersion(My.Application.Info.Version.ToString()) _
                     .EcrSerial(String.Concat(Setup.SharedLicenceNo, "-", CStr(SelviFenGroup.MachineDtg.ID))) _
                     .AddEcrCapability(EcrCapabilitiesType.ENHANCED_AMOUNT) _
                     .AddEcrCapability(EcrCapabilitiesType.ACCOUNT_INFO) _
                     .AddEcrCapability(EcrCapabilitiesType.EXPANDED_CASH_PAYMENT) _
                     .AddEcrCapability(EcrCapabilitiesType.EMV_5_2) _
                     .EcrLanguage(LanguageType.NOR) _
                     .EcrPrinterLineLength(40) _
                     .Build(), Me)
    End Sub

    ''' <summary>
    ''' Library errors are ignored; nothing is raised to the caller.
    ''' </summary>
    Private Sub OnVimError([Event] As VimErrorEvent) Implements IVimListener.OnVimError
    End Sub
#End Region

#Region "IVimApiListener"
    ''' <summary>
    ''' Turns connection changes into Display messages for the operator and logs in again when the
    ''' link comes back.
    ''' </summary>
    Private Sub OnConnectionChangedEvent(connectionChangedEvent As ConnectionChangedEvent) Implements IVimApiListener.OnConnectionChangedEvent
        Select Case connectionChangedEvent.Type

            Case ConnectionChangedEventType.CONNECTION_REESTABLISHED
                ' The new login lets OnSuccess(LoginResult) recover a transaction that was running
                ' when the connection dropped.
                VimApi.Login(New LoginParameters.Builder() _
                     .EcrId(SelviFenGroup.MachineDtg.Name) _
                     .SoftwareManufacturer("ALTALIO") _
                     .SoftwareName("Galderel") _
                     .SoftwareVersion(My.Application.Info.Version.ToString()) _
                     .EcrSerial(String.Concat(Setup.SharedLicenceNo, "-", CStr(SelviFenGroup.MachineDtg.ID))) _
                     .AddEcrCapability(EcrCapabilitiesType.ENHANCED_AMOUNT) _
                     .AddEcrCapability(EcrCapabilitiesType.ACCOUNT_INFO) _
                     .AddEcrCapability(EcrCapabilitiesType.EXPANDED_CASH_PAYMENT) _
                     .AddEcrCapability(EcrCapabilitiesType.EMV_5_2) _
                     .EcrLanguage(LanguageType.NOR) _
                     .EcrPrinterLineLength(40) _
                     .Build(), Me)
                Dim dispArgs As New ItuDisplayEventArgs
                dispArgs.text = "Kontakt med bankterminalen er gjenopprettet. Logger inn..."
                RaiseEvent Display(Me, dispArgs)

            ' Only informs the operator; VimApi is kept, and the library is expected to report
            ' CONNECTION_REESTABLISHED later.
            Case ConnectionChangedEventType.CONNECTION_LOST
                Dim dispArgs As New ItuDisplayEventArgs
                dispArgs.text = "Mistet kontakten med bankterminalen. Venter på at den skal koble til igjen."
                RaiseEvent Display(Me, dispArgs)

            Case ConnectionChangedEventType.CONNECTION_ATTEMPT_FAILED
                Dim dispArgs As New ItuDisplayEventArgs
                dispArgs.text = "Klarte ikke å koble til bankterminalen. Venter på at den skal forsøke på nytt."
                RaiseEvent Display(Me, dispArgs)

        End Select

    End Sub

    ''' <summary>
    ''' This handler and the three below satisfy the interface; these events are ignored.
    ''' </summary>
    Private Sub OnCommunicationErrorEvent(communicationErrorEvent As CommunicationErrorEvent) Implements IVimApiListener.OnCommunicationErrorEvent
    End Sub

    Private Sub OnCardEvent(cardEvent As CardEvent) Implements IVimApiListener.OnCardEvent
    End Sub

    Private Sub OnTerminalMaintenanceEvent(maintenanceEvent As MaintenanceEvent) Implements IVimApiListener.OnTerminalMaintenanceEvent
    End Sub

    Private Sub OnBarcodeScanEvent(barcodeScanEvent As BarcodeScanEvent) Implements IVimApiListener.OnBarcodeScanEvent
    End Sub

    ''' <summary>
    ''' On the first login after OnTerminalReady no transaction is pending, so nothing happens.
    ''' After a reconnect, a pending service id causes a status query, and the reply goes to the
    ''' TransactionStatus handlers.
    ''' </summary>
    Private Sub OnSuccess(result As LoginResult) Implements ILoginResultListener.OnSuccess
        If OngoingServiceID IsNot Nothing Then
            VimApi.TransactionStatus(New TransactionStatusParameters.Builder() _
                                     .EcrId(SelviFenGroup.MachineDtg.Name) _
                                     .ReferenceServiceId(OngoingServiceID) _
                                     .Build(), Me)
        End If
    End Sub

    ''' <summary>
    ''' Login failures are ignored; VimApi stays set, so later commands still pass CheckVimApi.
    ''' </summary>
    Private Sub OnFailure(result As LoginFailureResult) Implements ILoginResultListener.OnFailure
    End Sub

    ''' <summary>
    ''' Timeouts are ignored, and no Result is raised for them.
    ''' </summary>
    Private Sub OnTimeout(reason As TimeoutReason) Implements ITimeoutListener.OnTimeout
    End Sub
#End Region

#Region "TransactionResultListener"
    ''' <summary>
    ''' Completes mItuResult from the terminal's final transaction data and raises Result. It also
    ''' runs when a status query replays an interrupted transaction.
    ''' </summary>
    Private Sub OnSuccess(result As TransactionResult) Implements ITransactionResultListener.OnSuccess
        OngoingServiceID = Nothing
        mItuResult.Success = True
        mItuResult.AccumulatorUpdate = ITUFormAccumulatorUpdateEnum.Standard
        ' AuthenticationMethod is nullable; only an offline authorisation without terminal
        ' authentication marks the accumulator update as Offline, and every other case stays
        ' Standard.
        If result.AuthenticationMethod IsNot Nothing Then
            If result.AuthenticationMethod = AuthenticationMethodType.OFFLINE_WITHOUT_TERMINAL_AUTHENTICATION Then
                mItuResult.AccumulatorUpdate = ITUFormAccumulatorUpdateEnum.Offline
            End If
        End If
        mItuResult.Amount = result.AuthorizedAmount
        mItuResult.Extra = result.TipAmount
        mItuResult.InternalReference = result.TerminalTransactionId.Id
        If result.PaymentInstrumentData IsNot Nothing Then
            If result.PaymentInstrumentData.CardData IsNot Nothing Then
                mItuResult.CardName = result.PaymentInstrumentData.CardData.PaymentBrand
            End If
        End If
        ' Receipt text collected by OnPrintRequest is discarded here and rebuilt from the receipts
        ' in the result.
        mItuResult.CustomerReceipt = String.Empty
        mItuResult.MerchantReceipt = String.Empty
        For Each item As Verifone.Vim.Api.Common.Receipt.Receipt In result.Receipts
            Select Case item.DocumentType
                Case Verifone.Vim.Api.Common.DocumentType.CUSTOMER_RECEIPT
                    ' The first receipt of a kind is assigned and later ones are appended after a
                    ' blank line, so customer receipts A and B give A, a blank line, then B. Every
                    ' document type other than the customer receipt goes to MerchantReceipt.
                    If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
                        mItuResult.CustomerReceipt = item.Content.Text.PlainText
                    Else
                        mItuResult.CustomerReceipt &= vbNewLine & vbNewLine & item.Content.Text.PlainText
                    End If
                Case Else
                    If String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
                        mItuResult.MerchantReceipt = item.Content.Text.PlainText
                    Else
                        mItuResult.MerchantReceipt &= vbNewLine & vbNewLine & item.Content.Text.PlainText
                    End If
            End Select
            ' SignatureRequired is a nullable flag; any receipt that needs a signature sets the
            ' result flag. It is never set back to False here, so a True set by a print callback
            ' stays.
            If item.SignatureRequired IsNot Nothing Then
                If item.SignatureRequired = True Then
                    mItuResult.SignatureRequired = True
                End If
            End If
        Next
        RaiseEvent Result(Me, mItuResult)
    End Sub

    ''' <summary>
    ''' Mirrors OnSuccess: it clears the pending service id, rebuilds receipts from the failure
    ''' result and adds the mapped error text before raising Result.
    ''' </summary>
    Private Sub OnFailure(result As TransactionFailureResult) Implements ITransactionResultListener.OnFailure
        OngoingServiceID = Nothing
        mItuResult.Success = False
        mItuResult.CustomerReceipt = String.Empty
        mItuResult.MerchantReceipt = String.Empty
        For Each item As Verifone.Vim.Api.Common.Receipt.Receipt In result.Receipts
            Select Case item.DocumentType
                Case Verifone.Vim.Api.Common.DocumentType.CUSTOMER_RECEIPT
                    If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
                        mItuResult.CustomerReceipt = item.Content.Text.PlainText
                    Else
                        mItuResult.CustomerReceipt &= vbNewLine & vbNewLine & item.Content.Text.PlainText
                    End If
                Case Else
                    If String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
                        mItuResult.MerchantReceipt = item.Content.Text.PlainText
                    Else
                        mItuResult.MerchantReceipt &= vbNewLine & vbNewLine & item.Content.Text.PlainText
                    End If
            End Select
        Next
        mItuResult.ErrorMessage = GetErrorText(result.Error, result.AdditionalReason)
        RaiseEvent Result(Me, mItuResult)
    End Sub

    ''' <summary>
    ''' Maps the library's failure code to a short Norwegian text for the operator, with a generic
    ''' text for unlisted codes. A non-blank additional reason is appended after a blank line, so
    ''' FAILURE with reason X gives the FAILURE text, a blank line, then X.
    ''' </summary>
    Private Function GetErrorText(errorCode As FailureErrorType, additionalReason As String) As String
        Dim errorText As String
        Select Case errorCode
            Case FailureErrorType.CANCELLED
                errorText = "Avbrutt"
            Case FailureErrorType.DENIED
                errorText = "Terminal opptatt"
            Case FailureErrorType.ERROR_ABORTED_BY_POS
                errorText = "Avbrutt av kunde"
            Case FailureErrorType.ERROR_CARD_NOT_ACCEPTED
                errorText = "Ugyldig kort"
            Case FailureErrorType.ERROR_CASHIER_NOT_LOGGED_IN
                errorText = "Logget ut"
            Case FailureErrorType.ERROR_RESTRICTION
                errorText = "Betalingsrestriksjon"
            Case FailureErrorType.FAILURE
                errorText = "Avslått"
            Case FailureErrorType.HOST_NOT_AVAILABLE
                errorText = "Midlertidig utilgjengelig"
            Case FailureErrorType.INVALID_RECONCILIATION
                errorText = "Tjenesten ikke tilgjengelig"
            Case FailureErrorType.HOST_REACHED_BUT_NO_RESPONSE
                errorText = "Når ikke tjeneren"
            Case FailureErrorType.WRONG_ADMIN_CODE
                errorText = "Feil kode"
            Case Else
                errorText = "Ukjent feil"
        End Select
        If Not String.IsNullOrWhiteSpace(additionalReason) Then
            errorText &= vbNewLine & vbNewLine & additionalReason
        End If
        Return errorText
    End Function

#End Region

#Region "IInputRequestListener"
    ''' <summary>
    ''' Turns a terminal input request into an InputWanted event. The handler answers by setting
    ''' iwArgs.Value before RaiseEvent returns, and Nothing always means cancel.
    ''' </summary>
    Private Sub OnInputRequest(requestData As InputRequestData, inputReceiver As IInputReceiver) Implements IInputRequestListener.OnInputRequest
        Select Case requestData.InputType
            Case InputRequestType.CONFIRM
                Dim iwArgs As New InputWantedEventArgs
                iwArgs.ValueType = InputWantedValueType.Confirmation
                iwArgs.Description = requestData.DisplayOutput.Content.Text.PlainText
                RaiseEvent InputWanted(Me, iwArgs)
                If iwArgs.Value Is Nothing Then
                    inputReceiver.InputCancel()
                Else
                    ' Only the exact text True confirms; any other non-Nothing value answers NO.
                    If iwArgs.Value = "True" Then
                        inputReceiver.InputConfirmation(ConfirmType.YES)
                    Else
                        inputReceiver.InputConfirmation(ConfirmType.NO)
                    End If
                End If

            ' The password typed by the operator is passed to the terminal as plain input text.
            Case InputRequestType.PASSWORD
                Dim iwArgs As New InputWantedEventArgs
                iwArgs.ValueType = InputWantedValueType.Password
                iwArgs.Description = requestData.DisplayOutput.Content.Text.PlainText
                RaiseEvent InputWanted(Me, iwArgs)
                If iwArgs.Value Is Nothing Then
                    inputReceiver.InputCancel()
                Else
                    inputReceiver.InputText(iwArgs.Value)
                End If

            ' Menu requests are treated as free text, so the operator's entry is sent to the
            ' terminal as typed.
            Case InputRequestType.FREE_TEXT, InputRequestType.MENU
                Dim iwArgs As New InputWantedEventArgs
                iwArgs.ValueType = InputWantedValueType.Text
                iwArgs.Description = requestData.DisplayOutput.Content.Text.PlainText
                RaiseEvent InputWanted(Me, iwArgs)
                If iwArgs.Value Is Nothing Then
                    inputReceiver.InputCancel()
                Else
                    inputReceiver.InputText(iwArgs.Value)
                End If

            ' Other input types are cancelled without asking the operator.
            Case Else
                inputReceiver.InputCancel()
        End Select
    End Sub

    ''' <summary>
    ''' An aborted input request is ignored; InputWanted has already returned by then.
    ''' </summary>
    Private Sub OnInputRequestAborted(requestAbortedData As InputRequestAbortedData) Implements IInputRequestListener.OnInputRequestAborted
    End Sub
#End Region

#Region "IDisplayRequestListener"
    ''' <summary>
    ''' Forwards only POS-display items in the NORMAL format, one Display event per item; other
    ''' devices and formats are dropped.
    ''' </summary>
    Private Sub OnDisplayRequest(requestData As Verifone.Vim.Api.DeviceRequests.Display.DisplayRequestData) Implements IDisplayRequestListener.OnDisplayRequest
        For Each item As Verifone.Vim.Api.DeviceRequests.Display.DisplayOutput In requestData.DisplayOutput
            If item.DeviceType = Verifone.Vim.Api.Common.DeviceType.POS_DISPLAY Then
                If item.Content.Format = Verifone.Vim.Api.DeviceRequests.Display.DisplayFormatType.NORMAL Then
                    Dim dispArgs As New ItuDisplayEventArgs
                    dispArgs.text = item.Content.Text.PlainText
                    RaiseEvent Display(Me, dispArgs)
                End If
            End If
        Next
    End Sub
#End Region

#Region "IPrintRequestListener"
    ''' <summary>
    ''' Each print request is printed at once through a Print event and also appended to mItuResult,
    ''' so transaction results that carry no receipts of their own still return printed text.
    ''' CashierReceipt is True only for customer receipts.
    ''' </summary>
    Private Sub OnPrintRequest(requestData As PrintRequestData, printReceiver As IPrintReceiver) Implements IPrintRequestListener.OnPrintRequest
        If requestData.DocumentType = Verifone.Vim.Api.Common.DocumentType.CUSTOMER_RECEIPT Then
            Dim Args As New ItuPrintEventArgs
            Args.CashierReceipt = True
            Args.Text = requestData.Content.Text.PlainText
            RaiseEvent Print(Me, Args)
            If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
                mItuResult.CustomerReceipt = requestData.Content.Text.PlainText
            Else
                mItuResult.CustomerReceipt &= vbNewLine & vbNewLine & requestData.Content.Text.PlainText
            End If
            If requestData.SignatureRequired IsNot Nothing Then
                If requestData.SignatureRequired = True Then
                    mItuResult.SignatureRequired = True
                End If
            End If
        Else
            Dim Args As New ItuPrintEventArgs
            Args.CashierReceipt = False
            Args.Text = requestData.Content.Text.PlainText
            RaiseEvent Print(Me, Args)
            If String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
                mItuResult.MerchantReceipt = requestData.Content.Text.PlainText
            Else
                mItuResult.MerchantReceipt &= vbNewLine & vbNewLine & requestData.Content.Text.PlainText
            End If
            If requestData.SignatureRequired IsNot Nothing Then
                If requestData.SignatureRequired = True Then
                    mItuResult.SignatureRequired = True
                End If
            End If
        End If
        ' Printing is always acknowledged as successful. An exception from a Print handler would
        ' skip this acknowledgement.
        printReceiver.PrintSuccess()
    End Sub
#End Region

#Region "ReconciliationResultListener"
    ''' <summary>
    ''' Builds one total per card brand: receipts, deposits and TPS commission add, refunds and
    ''' withdrawals subtract, and other types are ignored. For example, receipts 1000, refunds 200
    ''' and commission 10 give 810.
    ''' </summary>
    Public Sub OnSuccess(result As ReconciliationResult) Implements IReconciliationResultListener.OnSuccess
        mItuResult.Success = True
        ' Reconciliation never needs a signature, so any flag set by a printed report is cleared.
        mItuResult.SignatureRequired = False
        If result.TransactionTotals IsNot Nothing Then
            mItuResult.CardTotals = New List(Of ItuCardTotal)
            For Each item As TransactionTotal In result.TransactionTotals
                Dim ct As New ItuCardTotal()
                ct.CardName = item.CardBrand
                For Each pt As PaymentTotal In item.PaymentTotals
                    Select Case pt.TransactionTotalType
                        Case TransactionTotalType.RECEIPTS, TransactionTotalType.DEPOSITS
                            ct.TotalAmount += pt.TransactionAmount
                        Case TransactionTotalType.REFUNDS, TransactionTotalType.WITHDRAWALS
                            ct.TotalAmount -= pt.TransactionAmount
                        Case TransactionTotalType.TPS_COMMISSION
                            ct.TotalAmount += pt.TransactionAmount
                        Case Else
                    End Select
                Next
                mItuResult.CardTotals.Add(ct)
            Next
        End If
        RaiseEvent Result(Me, mItuResult)
    End Sub

    ''' <summary>
    ''' The shared GetErrorText supplies the message, so reconciliation failures read the same way
    ''' as transaction failures.
    ''' </summary>
    Public Sub OnFailure(result As ReconciliationFailureResult) Implements IReconciliationResultListener.OnFailure
        mItuResult.Success = False
        mItuResult.ErrorMessage = GetErrorText(result.Error, result.AdditionalReason)
        RaiseEvent Result(Me, mItuResult)
    End Sub
#End Region

#Region "BalanceInquiryResultListener"
    ''' <summary>
    ''' Only the success flag is reported; nothing from the balance result is copied.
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
#End Region

#Region "AdminResultlistener"
    ''' <summary>
    ''' Clears the receipt fields filled by OnPrintRequest, so the caller gets admin report text
    ''' only through the earlier Print events.
    ''' </summary>
    Public Sub OnSuccess(result As AdminResult) Implements IAdminResultListener.OnSuccess
        mItuResult.Success = True
        mItuResult.CustomerReceipt = String.Empty
        mItuResult.MerchantReceipt = String.Empty
        RaiseEvent Result(Me, mItuResult)
    End Sub

    ''' <summary>
    ''' Reports the mapped error text, together with any receipt text gathered before the failure.
    ''' </summary>
    Public Sub OnFailure(result As AdminFailureResult) Implements IAdminResultListener.OnFailure
        mItuResult.Success = False
        mItuResult.ErrorMessage = GetErrorText(result.Error, result.AdditionalReason)
        RaiseEvent Result(Me, mItuResult)
    End Sub
#End Region

#Region "TransactionStatusResultListener"
    ''' <summary>
    ''' Replays the recovered transaction through the normal transaction handlers, so the caller
    ''' gets one Result as if the connection had not dropped, and OngoingServiceID is cleared there.
    ''' </summary>
    Public Sub OnSuccess(result As TransactionStatusResult) Implements ITransactionStatusResultListener.OnSuccess
        If result.IsTransactionSuccess Then
            OnSuccess(result.TransactionResult)
        Else
            OnFailure(result.TransactionFailureResult)
        End If
    End Sub

    ''' <summary>
    ''' Uses its own result object. OngoingServiceID is not cleared on this path, so the next
    ''' successful login queries the same service id again.
    ''' </summary>
    Public Sub OnFailure(result As TransactionStatusFailureResult) Implements ITransactionStatusResultListener.OnFailure
        Select Case result.Error
            Case FailureErrorType.ERROR_INVALID_SERVICE_ID
                Dim statusResult As New ItuResultEventArgs
                statusResult.Success = False
                statusResult.ErrorMessage = "Could not start transaction. Try again"
                RaiseEvent Result(Me, statusResult)
            ' POS_BUSY raises nothing, so the caller keeps waiting for a result.
            Case FailureErrorType.POS_BUSY
                'Do nothing
            Case Else
                Dim statusResult As New ItuResultEventArgs
                statusResult.Success = False
                statusResult.ErrorMessage = "Unknown error."
                RaiseEvent Result(Me, statusResult)
        End Select

    End Sub

#End Region

#Region "AccountResultListener"
    ''' <summary>
    ''' The terminal asks for open accounts; every branch ends with Exit For, so only the first
    ''' status in the criteria is handled. For TO_BE_SETTLED_AND_PAID, orders of type 0 are filtered
    ''' by reference text and employee. One match goes straight to operation selection, several are
    ''' offered for selection, and none sends an empty selection; any other status also sends an
    ''' empty selection.
    ''' </summary>
    Public Sub OnAccountSearchEvent(accountSearchEvent As AccountSearchEvent) Implements IAccountSelectionResultListener.OnAccountSearchEvent
        If accountSearchEvent IsNot Nothing Then
            If accountSearchEvent.AccountSearchCriteria IsNot Nothing Then
                For Each accountType As AccountStatusType In accountSearchEvent.AccountSearchCriteria.AccountStatus
                    Select Case accountType
                        Case AccountStatusType.TO_BE_SETTLED_AND_PAID
                            Dim Where As New List(Of String)
                            Where.Add("ordertype=0")
                            If Not String.IsNullOrWhiteSpace(accountSearchEvent.AccountSearchCriteria.AccountIdSearchString) Then
                                ' Single quotes are doubled so the search text stays inside the
                                ' quoted literal, and the % signs make it a substring match.
                                Where.Add("Reference like '%" & accountSearchEvent.AccountSearchCriteria.AccountIdSearchString.Replace("'", "''") & "%'")
                            End If
                            If Not String.IsNullOrWhiteSpace(accountSearchEvent.AccountSearchCriteria.OperatorId) Then
                                Dim operatorid As Integer
                                ' The employee filter is added only when the operator id parses as
                                ' an integer; otherwise it is left out of the query.
                                If Integer.TryParse(accountSearchEvent.AccountSearchCriteria.OperatorId, operatorid) Then
                                    Where.Add("EmployeeId=" & accountSearchEvent.AccountSearchCriteria.OperatorId)
                                End If
                            End If
                            ' The conditions are joined with and, for example ordertype=0 and
                            ' Reference like '%12%'.
                            Dim orders As New SmartList(Of Order)(Join(Where.ToArray, " and "))
                            If orders.Count = 1 Then
                                Dim Parameters As New AccountOperationSelectionParameters.Builder
                                Parameters.EcrId(accountSearchEvent.EcrId)
                                ' The remaining amount is the order amount minus its cash
                                ' payments, so an order of 500 with 200 paid in cash offers 300.
                                Parameters.AccountItem(New AccountItem.Builder() _
                                                       .AccountId(New AccountId(orders(0).ID, orders(0).OrderDate)) _
                                                       .Status(AccountStatusType.TO_BE_SETTLED_AND_PAID) _
                                                       .OperatorId(orders(0).Employee.Name) _
                                                       .Currency(CurrencyType.NOK) _
                                                       .TotalAmount(orders(0).Amount) _
                                                       .RemainingAmount(orders(0).Amount - orders(0).CashPayments.Sum(Function(item As CashPayment) item.Amount)) _
                                                       .Build)
                                VimApi.StartAccountOperationSelection(Parameters.Build(), Me)
                            Else
                                If orders.Count > 1 Then
                                    Dim Parameters As New AccountSelectionParameters.Builder
                                    Parameters.EcrId(accountSearchEvent.EcrId)
                                    For Each Order As Order In orders
                                        Parameters.AddAccountItem(New AccountItem.Builder() _
                                                                  .AccountId(New AccountId(Order.ID, Order.OrderDate)) _
                                                                  .Status(AccountStatusType.TO_BE_SETTLED_AND_PAID) _
                                                                  .OperatorId(Order.Employee.Name) _
                                                                  .Currency(CurrencyType.NOK) _
                                                                  .TotalAmount(Order.Amount) _
                                                                  .RemainingAmount(Order.Amount - Order.CashPayments.Sum(Function(item As CashPayment) item.Amount)) _
                                                                  .Build)
                                    Next
                                    ' Every matching order is offered, and the terminal's choice
                                    ' comes back in OnSuccess(AccountSelectionResult).
                                    VimApi.StartAccountSelection(Parameters.Build, Me)
                                Else
                                    ' With no match an empty selection is sent, which still
                                    ' answers the terminal's search.
                                    VimApi.StartAccountSelection(New AccountSelectionParameters.Builder().Build(), Me)
                                End If
                            End If
                            Exit For
                        Case Else
                            ' Statuses other than TO_BE_SETTLED_AND_PAID get an empty selection,
                            ' with no order lookup.
                            Dim Parameters As AccountSelectionParameters = New AccountSelectionParameters.Builder().Build()
                            VimApi.StartAccountSelection(Parameters, Me)
                            Exit For
                    End Select
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The chosen account id is parsed as an order id and the order is loaded. Only an order with a
    ''' positive ID and type 0 is offered for operation selection, using the same amount rules as
    ''' OnAccountSearchEvent; anything else sends nothing back.
    ''' </summary>
    Public Sub OnSuccess(result As AccountSelectionResult) Implements IAccountSelectionResultListener.OnSuccess
        If result IsNot Nothing Then
            If result.AccountId IsNot Nothing Then
                Dim orderId As Integer
                If Integer.TryParse(result.AccountId.Id, orderId) Then
                    Dim Order As New Order(orderId)
                    If Order.ID > 0 Then
                        If Order.OrderType = 0 Then
                            Dim Parameters As New AccountOperationSelectionParameters.Builder
                            Parameters.EcrId(result.EcrId)
                            Dim accountItemBuilder As New AccountItem.Builder
                            Dim accountBuilder As AccountItem.Builder = accountItemBuilder.AccountId(New AccountId(Order.ID, Order.OrderDate)) _
                                                               .OperatorId(Order.Employee.Name) _
                                                               .Currency(CurrencyType.NOK) _
                                                               .TotalAmount(Order.Amount) _
                                                               .RemainingAmount(Order.Amount - Order.CashPayments.Sum(Function(item As CashPayment) item.Amount))
                            ' The account status follows the order type: type 0 is
                            ' TO_BE_SETTLED_AND_PAID, and any other type is PAID.
                            If Order.OrderType = 0 Then
                                accountItemBuilder.Status(AccountStatusType.TO_BE_SETTLED_AND_PAID)
                            Else
                                accountItemBuilder.Status(AccountStatusType.PAID)
                            End If
                            Parameters.AccountItem(accountItemBuilder.Build)
                            VimApi.StartAccountOperationSelection(Parameters.Build, Me)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Account selection failures are ignored, and no event is raised.
    ''' </summary>
    Public Sub OnFailure(result As AccountSelectionFailureResult) Implements IAccountSelectionResultListener.OnFailure
    End Sub

#End Region
End Class
