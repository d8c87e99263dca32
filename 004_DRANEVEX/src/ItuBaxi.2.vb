' Drives a payment terminal through the BaxiCtrl control and turns its callbacks into the Display
' and Result events of IItu. Connect must run first, because it creates, configures and opens the
' control and subscribes to its callbacks. Each operation method fills in request arguments,
' replaces the shared mItuResult and starts the request. If the control rejects the request at
' once, a separate failure Result is raised straight away. Otherwise the print, TLD and local-mode
' callbacks fill mItuResult, and the local-mode callback raises it. Display and Result handlers
' are started through BeginInvoke, so they do not run on the raising thread.
Imports System.ComponentModel
Imports BBS.BAXI
Imports System.Threading

Public Class ItuBaxi
    Implements IItu

    ''' <summary>
    ''' Subscribers to Display and Result are kept in these lists rather than in compiler-generated
    ''' fields, so that the custom RaiseEvent blocks below can decide how each handler is called.
    ''' </summary>
    Private DisplayHandlerList As New List(Of EventHandler(Of ItuDisplayEventArgs))
    Private ResultHandlerList As New List(Of EventHandler(Of ItuResultEventArgs))

    Public Custom Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
        AddHandler(ByVal value As EventHandler(Of ItuDisplayEventArgs))
            DisplayHandlerList.Add(value)
        End AddHandler
        RemoveHandler(ByVal value As EventHandler(Of ItuDisplayEventArgs))
            DisplayHandlerList.Remove(value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ItuDisplayEventArgs)
            For Each handler As EventHandler(Of ItuDisplayEventArgs) In DisplayHandlerList
                If handler IsNot Nothing Then
                    ' BeginInvoke queues the handler and returns without waiting, so this loop
                    ' does not block on slow subscribers. Handlers may therefore run concurrently
                    ' and in any order.
                    handler.BeginInvoke(sender, e, Nothing, Nothing)
                End If
            Next
        End RaiseEvent
    End Event

    Public Custom Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
        AddHandler(ByVal value As EventHandler(Of ItuResultEventArgs))
            ResultHandlerList.Add(value)
        End AddHandler
        RemoveHandler(ByVal value As EventHandler(Of ItuResultEventArgs))
            ResultHandlerList.Remove(value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ItuResultEventArgs)
            For Each handler As EventHandler(Of ItuResultEventArgs) In ResultHandlerList
                If handler IsNot Nothing Then
                    ' As with Display, each Result handler is started asynchronously. A handler
                    ' may read the shared mItuResult while a later callback is still changing it.
                    handler.BeginInvoke(sender, e, Nothing, Nothing)
                End If
            Next
        End RaiseEvent
    End Event

    Public Event Print As EventHandler(Of ItuPrintEventArgs)
    Public Event InputWanted As EventHandler(Of InputWantedEventArgs)

    ''' <summary>
    ''' Holds one parsed tag-length-data field produced by SplitTLD.
    ''' </summary>
    Private Class TLD
        Public Property Tag As Integer
        Public Property Data As String
    End Class

    ''' <summary>
    ''' When True, Connect ignores BaudRate and ComPort and sets up the socket listener instead.
    ''' </summary>
    Property Ip As Boolean
    Property BaudRate As Integer
    Property ComPort As Integer

    ''' <summary>
    ''' Formatted as four digits in every request, so 7 becomes "0007". Values above 9999 keep all
    ''' their digits.
    ''' </summary>
    Property OperatorId As Integer

    ''' <summary>
    ''' Stays Nothing until Connect succeeds and is set back to Nothing by Disconnect. The operation
    ''' methods use it without a check.
    ''' </summary>
    Private mBaxi As BaxiCtrl
    ''' <summary>
    ''' Collects the outcome of the current request across several callbacks. Each operation method
    ''' replaces it before calling the control, so nothing carries over from the previous request.
    ''' </summary>
    Private mItuResult As New ItuResultEventArgs

    Public Sub Connect() Implements IItu.Connect
        Try
            ' Any failure to create the control is rethrown as a WarningException with a fixed
            ' message, and the original exception is dropped.
            mBaxi = New BaxiCtrl
        Catch ex As Exception
            Throw New WarningException("Klarte ikke å starte Baxi")
        End Try

        Try
            ' Errors while creating the log folder are swallowed, so Connect still goes on to open
            ' the control.
            If Not System.IO.Directory.Exists("C:\baxi\logfiles") Then
                System.IO.Directory.CreateDirectory("C:\baxi\logfiles")
            End If
        Catch ex As Exception

        End Try


        mBaxi.LogFilePrefix = "baxilog"
        mBaxi.LogFilePath = "C:\baxi\logfiles"
        mBaxi.TraceLevel = 3
        mBaxi.LogAutoDeleteDays = 14
        mBaxi.SerialDriver = "Nets"
        ' In IP mode the baud rate and COM port are fixed values and the socket listener is
        ' enabled. Otherwise the caller's BaudRate and ComPort are used and the listener is off.
        If Ip Then
            mBaxi.BaudRate = 57600
            mBaxi.ComPort = 0
            mBaxi.SocketListener = 1
        Else
            mBaxi.BaudRate = BaudRate
            mBaxi.ComPort = ComPort
            mBaxi.SocketListener = 0
        End If
        mBaxi.DeviceString = "SAGEM Telium"
        mBaxi.SocketListenerPort = 6001
        mBaxi.PowerCycleCheck = 0
        mBaxi.TidSupervision = 0
        mBaxi.HostIpAddress = "91.102.24.142"
        mBaxi.HostPort = 9670
        mBaxi.MsgRouterOn = 0
        mBaxi.MsgRouterIpAddress = "127.0.0.1"
        mBaxi.MsgRouterPort = 6000
        mBaxi.VendorInfoExtended = "ALTALIO;GaldeRel;" & My.Application.Info.Version.ToString & ";" & Setup.SharedLicenceNo & ";"
        mBaxi.CutterSupport = 1
        mBaxi.PrinterWidth = 24
        mBaxi.DisplayWidth = 99
        mBaxi.IndicateEotTransaction = 1
        mBaxi.AutoGetCustomerInfo = 0
        mBaxi.TerminalReady = 0
        mBaxi.UseDisplayTextID = 0
        mBaxi.UseExtendedLocalMode = 1
        mBaxi.UseSplitDisplayText = 0
        mBaxi.Use2KBuffer = 0
        mBaxi.BluetoothTunnel = 0
        mBaxi.AlwaysUseTotalAmountInExtendedLM = 1
        mBaxi.UseMultiInstance = 0
        mBaxi.MultiInstanceConfigFile = String.Empty
        mBaxi.ClientID = "PCKECR"
        mBaxi.UseMultiCurrency = 0
        mBaxi.MultiCurrencyPath = String.Empty
        ' Open returns 0 on failure. The control's MethodRejectInfo text then becomes the
        ' exception message, and no callbacks have been subscribed yet.
        If mBaxi.Open() = 0 Then
            Throw New WarningException(mBaxi.MethodRejectInfo)
        End If

        ' Handlers are attached only after Open succeeds, so a failed Connect leaves no
        ' subscriptions behind.
        AddHandler mBaxi.OnDisplayText, AddressOf mBaxi_OnDisplayText
        AddHandler mBaxi.OnPrintText, AddressOf mBaxi_OnPrintText
        AddHandler mBaxi.OnLocalMode, AddressOf mBaxi_OnLocalMode
        AddHandler mBaxi.OnTLDReceived, AddressOf mBaxi_OnTLDReceived
        AddHandler mBaxi.OnLastFinancialResult, AddressOf mBaxi_OnLastFinancialResult
    End Sub

    Private Sub GetLastResult()
        ' Blocks the calling thread for about ten seconds in total. The message is shown between
        ' the two waits.
        Threading.Thread.Sleep(5000)
        OnDisplayText("Ber om siste resultat om 5 sekunder.")
        Threading.Thread.Sleep(5000)

        Dim args As New BBS.BAXI.AdministrationArgs
        args.AdmCode = 12605
        args.OperID = OperatorId.ToString("0000")

        ' A new result object is prepared for the callbacks. The failure path below builds its own
        ' separate object instead.
        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If

    End Sub

    Private Sub mBaxi_OnLastFinancialResult(sender As Object, args As LastFinancialResultEventArgs)

    End Sub

    Private Sub mBaxi_OnTLDReceived(sender As Object, args As TLDReceivedArgs)
        ' Card totals from several TLD messages for the same request accumulate in one list until
        ' the next operation replaces mItuResult.
        If mItuResult.CardTotals Is Nothing Then
            mItuResult.CardTotals = New List(Of ItuCardTotal)
        End If

        For Each item As TLD In SplitTLD(args.TldData)
            If item.Tag = "4001" Then
                Dim total As Long
                Dim cardIssuer As Integer

                ' Entries inside a field are separated by character 0x1C. Only entries of at least
                ' 18 characters are used.
                For Each cardTotal In item.Data.Split(Chr(&H1C))
                    If cardTotal.Length > 17 Then
                        ' The issuer comes from characters 0–1 and the amount in minor units from
                        ' characters 6–17. For example, "03" + 4 characters + "000000012345" gives
                        ' issuer 3 and total 123.45. A failed parse leaves 0.
                        Long.TryParse(cardTotal.Substring(6, 12), total)
                        Integer.TryParse(cardTotal.Substring(0, 2), cardIssuer)
                        Dim t As New ItuCardTotal
                        t.CardIssuer = cardIssuer
                        t.TotalAmount = total / 100
                        mItuResult.CardTotals.Add(t)
                    End If
                Next
            End If
        Next
    End Sub

    Private Function SplitTLD(data() As Byte) As List(Of TLD)

        ' The bytes are read as ASCII, so any byte above 127 turns into "?".
        Dim d = System.Text.Encoding.ASCII.GetString(data)
        Try
            ' Logging failures are ignored so that parsing still happens.
            Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "TLD: " & d, 0D, SelviFenGroup.MachineDtg.ID, False, Nothing)
        Catch

        End Try

        Dim tlds As New List(Of TLD)


        ' Fields are separated by 0x1E. A field is kept only if it has a 0x1F at positions 4 and 9
        ' and a four-digit length that matches the rest. For example, "4001" + US + "0005" + US +
        ' "ABCDE" is 15 characters, which equals 10 + 5, so Tag = 4001 and Data = "ABCDE".
        For Each part In d.Split(Chr(&H1E))
            If part.Length > 9 AndAlso part.Substring(4, 1) = Chr(&H1F) AndAlso part.Substring(9, 1) = Chr(&H1F) Then
                Dim l As Integer
                If Integer.TryParse(part.Substring(5, 4), l) Then
                    If part.Length = 10 + l Then
                        Dim m As New TLD
                        ' The tag is not checked. A tag that does not parse is stored as 0.
                        Integer.TryParse(part.Substring(0, 4), m.Tag)
                        m.Data = part.Substring(10)
                        tlds.Add(m)
                    End If
                End If
            End If
        Next

        Return tlds

    End Function

    Private Sub mBaxi_OnLocalMode(ByVal sender As System.Object, ByVal args As BBS.BAXI.LocalModeEventArgs)
        ' Result codes 0, 1 and 3 mean success, while 2 and 99 mean failure. Code 99 also sets a
        ' message telling the user to print the last bank receipt. Any other code leaves Success
        ' as it was.
        Select Case args.Result
            Case 0
                mItuResult.Success = True
            Case 1
                mItuResult.Success = True
            Case 2
                mItuResult.Success = False
            Case 3
                mItuResult.Success = True
            Case 99
                mItuResult.Success = False
                mItuResult.ErrorMessage = "Mistet kontakten med terminalen. Sjekk om betalingen gikk igjennom ved å skrive ut siste bankkvittering fra 'Ekstrafunksjoner' - 'Flere funksjoner' når du har fått den oppp og gå igjen."
        End Select

        ' Only the values 32, 33, 34 and 48 are passed through. Any other value becomes
        ' NotDefined.
        Select Case args.AccumulatorUpdate
            Case 32, 33, 34, 48
                mItuResult.AccumulatorUpdate = args.AccumulatorUpdate
            Case Else
                mItuResult.AccumulatorUpdate = ITUFormAccumulatorUpdateEnum.NotDefined
        End Select

        mItuResult.Aid = args.AID
        ' Amounts arrive in minor units and are divided by 100, so a TotalAmount of 12550 gives
        ' 125.5.
        mItuResult.Amount = args.TotalAmount / 100
        mItuResult.CardIssuer = args.IssuerId
        mItuResult.CardName = args.CardIssuerName
        mItuResult.Extra = args.TipAmount / 100
        mItuResult.InternalReference = args.SequenceNumber
        ' This only ever sets the flag, so a value preset by Reconciliation survives even when
        ' VerificationMethod is not 1.
        If args.VerificationMethod = 1 Then
            mItuResult.SignatureRequired = True
        End If
        mItuResult.SurCharge = args.SurchargeAmount / 100
        mItuResult.OptionalData = args.OptionalData

        ' Raises the shared object itself, so any receipts and card totals gathered before this
        ' callback are included.
        RaiseEvent Result(Me, mItuResult)
    End Sub

    Private Sub mBaxi_OnPrintText(ByVal sender As System.Object, ByVal args As BBS.BAXI.PrintTextEventArgs)
        ' The first printout becomes the customer receipt, the second the merchant receipt, and
        ' any later printouts are appended to the merchant receipt after a blank line. Trailing
        ' 0x0C characters are trimmed first and then trailing 0x0E. Any 0x0E left inside the text
        ' is replaced with a tear-off line.
        If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
            mItuResult.CustomerReceipt = args.PrintText.TrimEnd(Chr(&HC)).TrimEnd(Chr(&HE)).Replace(Chr(&HE), vbCrLf & "     -- Riv her. --" & vbCrLf)
        ElseIf String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
            mItuResult.MerchantReceipt = args.PrintText.TrimEnd(Chr(&HC)).TrimEnd(Chr(&HE)).Replace(Chr(&HE), vbCrLf & "     -- Riv her. --" & vbCrLf)
        Else
            mItuResult.MerchantReceipt &= vbCrLf & vbCrLf & args.PrintText.TrimEnd(Chr(&HC)).TrimEnd(Chr(&HE)).Replace(Chr(&HE), vbCrLf & "     -- Riv her. --" & vbCrLf)
        End If
    End Sub

    Private Sub mBaxi_OnDisplayText(ByVal sender As System.Object, ByVal e As BBS.BAXI.DisplayTextEventArgs)
        OnDisplayText(e.DisplayText)
    End Sub

    ''' <summary>
    ''' Also used by GetLastResult to show its own status text through the same asynchronous Display
    ''' event.
    ''' </summary>
    Private Sub OnDisplayText(ByVal value As String)
        Dim args As New ItuDisplayEventArgs
        args.text = value
        RaiseEvent Display(Me, args)
    End Sub

    Public Sub Disconnect() Implements IItu.Disconnect
        ' Each step is wrapped so that a failing Close or Dispose is ignored. Setting the field to
        ' Nothing makes a second Disconnect do nothing.
        If mBaxi IsNot Nothing Then
            Try
                RemoveHandler mBaxi.OnDisplayText, AddressOf mBaxi_OnDisplayText
                RemoveHandler mBaxi.OnPrintText, AddressOf mBaxi_OnPrintText
                RemoveHandler mBaxi.OnLocalMode, AddressOf mBaxi_OnLocalMode
                RemoveHandler mBaxi.OnTLDReceived, AddressOf mBaxi_OnTLDReceived
                mBaxi.Close()
                mBaxi.Dispose()
            Catch ex As Exception

            End Try

            mBaxi = Nothing
        End If
    End Sub

    Public Sub Purchase(ByVal amount As Decimal, ByVal cashBackAmount As Decimal) Implements IItu.Purchase
        Dim args As New BBS.BAXI.TransferAmountArgs
        args.OperID = OperatorId.ToString("0000")
        args.Type1 = 48
        ' Amounts are sent in minor units. For an amount of 250 with 50 cash back, Amount1 is
        ' 25000 and Amount2 is 20000.
        args.Amount1 = amount * 100
        args.Type2 = 48
        args.Amount2 = (amount - cashBackAmount) * 100
        args.Type3 = 48
        args.Amount3 = 0
        args.HostData = "$GET_ERECEIPT_TOKEN"
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        mItuResult = New ItuResultEventArgs
        ' A return value of 0 means the request was refused straight away. In that case the
        ' failure is reported through a separate args object, and mItuResult stays empty.
        If mBaxi.TransferAmount(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' The transactionId parameter is not passed to the terminal; only Type1 and Amount1 differ
    ''' from an empty request.
    ''' </summary>
    Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
        Dim args As New BBS.BAXI.TransferAmountArgs

        args.OperID = OperatorId.ToString("0000")
        args.Type1 = 50
        args.Amount1 = amount * 100
        args.Type2 = 48
        args.Amount2 = 0
        args.Type3 = 48
        args.Amount3 = 0
        args.HostData = String.Empty
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        mItuResult = New ItuResultEventArgs
        If mBaxi.TransferAmount(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If

    End Sub

    Public Sub Reconciliation() Implements IItu.Reconciliation
        Dim args As New BBS.BAXI.AdministrationArgs
        args.AdmCode = 12592
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        ' Preset to True before the request. mBaxi_OnLocalMode never clears this flag, so the
        ' Result raised for this request keeps it set.
        mItuResult.SignatureRequired = True
        If mBaxi.Administration(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub

    Public Sub Abort() Implements IItu.Abort
        Dim args As New BBS.BAXI.AdministrationArgs
        args.AdmCode = 12594
        ' Unlike the other administration calls, no operator ID is sent, and the return value is
        ' ignored, so a refused abort raises no Result.
        mBaxi.Administration(args)
    End Sub

    Public Sub Refund(ByVal amount As Decimal) Implements IItu.Refund
        Dim args As New BBS.BAXI.TransferAmountArgs

        args.OperID = OperatorId.ToString("0000")
        ' Refund, Reversal and Deposit build the same request as each other, differing only in
        ' Type1 and in whether HostData asks for a token.
        args.Type1 = 49
        args.Amount1 = amount * 100
        args.Type2 = 48
        args.Amount2 = 0
        args.Type3 = 48
        args.Amount3 = 0
        args.HostData = "$GET_ERECEIPT_TOKEN"
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        mItuResult = New ItuResultEventArgs
        If mBaxi.TransferAmount(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub

    Public Sub Deposit(ByVal amount As Decimal) Implements IItu.Deposit
        Dim args As New BBS.BAXI.TransferAmountArgs

        args.OperID = OperatorId.ToString("0000")
        args.Type1 = 56
        args.Amount1 = amount * 100
        args.Type2 = 48
        args.Amount2 = 0
        args.Type3 = 48
        args.Amount3 = 0
        args.HostData = String.Empty
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        mItuResult = New ItuResultEventArgs
        If mBaxi.TransferAmount(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub

    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
        Dim args As New BBS.BAXI.AdministrationArgs
        args.AdmCode = 12597
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub

    Public Sub XReport() Implements IItu.XReport
        Dim args As New BBS.BAXI.AdministrationArgs
        args.AdmCode = 12598
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub

    Public Sub ZReport() Implements IItu.ZReport
        Dim args As New BBS.BAXI.AdministrationArgs
        args.AdmCode = 12599
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' Like the other administration requests, it differs from its neighbours only in AdmCode. The
    ''' receipt text comes back through mBaxi_OnPrintText into mItuResult.
    ''' </summary>
    Public Sub LastReceipt() Implements IItu.LastReceipt
        Dim args As New BBS.BAXI.AdministrationArgs
        args.AdmCode = 12604
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim e As New ItuResultEventArgs
            e.Success = False
            e.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, e)
        End If
    End Sub
End Class
