' Drives a card terminal through the BAXI control and turns its callbacks into this class's
' Display and Result events. Connect must run first, since every request uses the control it
' creates. Each Purchase, Refund, Reversal, Deposit or administration request swaps in a fresh
' shared result object and sends the request; a request the control refuses at once is reported
' straight away with its reject text. Otherwise the outcome arrives later through control events:
' printouts fill the receipts, TLD data adds card totals, and the local-mode callback sets success
' and card details and then raises Result with that shared object.
Imports System.ComponentModel
Imports BBS.BAXI

Public Class ItuBaxi
    Implements IItu

#Region "IItu Implementation"
#Region "IItu Events"
    ''' <summary>
    ''' Handlers for Display, kept in a list so the custom RaiseEvent can start each one separately.
    ''' </summary>
    Private DisplayHandlerList As New List(Of EventHandler(Of ItuDisplayEventArgs))
    ''' <summary>
    ''' Handlers for Result, kept the same way as the Display handlers.
    ''' </summary>
    Private ResultHandlerList As New List(Of EventHandler(Of ItuResultEventArgs))

    Public Custom Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
        AddHandler(value As EventHandler(Of ItuDisplayEventArgs))
            DisplayHandlerList.Add(value)
        End AddHandler
        RemoveHandler(value As EventHandler(Of ItuDisplayEventArgs))
            DisplayHandlerList.Remove(value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As ItuDisplayEventArgs)
            For Each handler As EventHandler(Of ItuDisplayEventArgs) In DisplayHandlerList
                If handler IsNot Nothing Then
                    ' BeginInvoke runs each handler on a thread-pool thread, so the raiser does
                    ' not wait and handlers must not touch UI controls directly; all handlers get
                    ' the same args instance.
                    handler.BeginInvoke(sender, e, Nothing, Nothing)
                End If
            Next
        End RaiseEvent
    End Event

    Public Custom Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
        AddHandler(value As EventHandler(Of ItuResultEventArgs))
            ResultHandlerList.Add(value)
        End AddHandler
        RemoveHandler(value As EventHandler(Of ItuResultEventArgs))
            ResultHandlerList.Remove(value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As ItuResultEventArgs)
            For Each handler As EventHandler(Of ItuResultEventArgs) In ResultHandlerList
                If handler IsNot Nothing Then
                    ' Asynchronous like Display; a Result raised from mItuResult hands every
                    ' handler the one shared object.
                    handler.BeginInvoke(sender, e, Nothing, Nothing)
                End If
            Next
        End RaiseEvent
    End Event

    Event Print As EventHandler(Of ItuPrintEventArgs) Implements IItu.Print
    Event InputWanted As EventHandler(Of InputWantedEventArgs) Implements IItu.InputWanted
#End Region

#Region "IItu Methods"
    Property Ip As Boolean Implements IItu.Ip
    Property BaudRate As Integer Implements IItu.BaudRate
    Property ComPort As Integer Implements IItu.ComPort
    Property OperatorId As Integer Implements IItu.OperatorId
    Property Host As String Implements IItu.Host
    Property PoiId As String Implements IItu.PoiId

    ''' <summary>
    ''' Created by Connect and cleared by Disconnect; no method checks it for Nothing, so any
    ''' request before Connect fails with a NullReferenceException.
    ''' </summary>
    Private mBaxi As BaxiCtrl
    ''' <summary>
    ''' Result under construction for the request in progress; each request method replaces it, and
    ''' the control callbacks fill it in until mBaxi_OnLocalMode raises it.
    ''' </summary>
    Private mItuResult As New ItuResultEventArgs
    ''' <summary>
    ''' One parsed tag/length/data record from the terminal's TLD stream, built by SplitTLD.
    ''' </summary>
    Private Class TLD
        Public Property Tag As Integer
        Public Property Data As String
    End Class

    Public Sub Connect() Implements IItu.Connect
        Try
            ' Failure to create the control is reported as a WarningException with a fixed message
            ' and ends Connect before any setup.
            mBaxi = New BaxiCtrl
        Catch ex As Exception
            Throw New WarningException("Klarte ikke å starte Baxi")
        End Try

        'Lag logg
        Try
            ' Errors while creating the log folder are ignored, so the connection still proceeds
            ' without it.
            If Not IO.Directory.Exists("C:\baxi\logfiles") Then IO.Directory.CreateDirectory("C:\baxi\logfiles")
        Catch ex As Exception
        End Try

        'Sett opp logg oppsett
        mBaxi.LogFilePrefix = "baxilog"
        mBaxi.LogFilePath = "C:\baxi\logfiles"
        mBaxi.TraceLevel = 3
        mBaxi.LogAutoDeleteDays = 14
        'Tilkobling
        mBaxi.SerialDriver = "Nets"
        ' In IP mode the BaudRate and ComPort properties are ignored and fixed values are used
        ' with the socket listener switched on; otherwise the serial settings come from the
        ' properties and the listener is off.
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

        'Skriver ut?
        mBaxi.CutterSupport = 1
        mBaxi.PrinterWidth = 24
        mBaxi.DisplayWidth = 99
        'Slutt på forbindelse
        mBaxi.IndicateEotTransaction = 1
        'Kortdata
        mBaxi.AutoGetCustomerInfo = 0
        'Terminal ready?
        mBaxi.TerminalReady = 0
        mBaxi.UseDisplayTextID = 0
        mBaxi.UseExtendedLocalMode = 1
        mBaxi.UseSplitDisplayText = 0
        mBaxi.BluetoothTunnel = 0
        mBaxi.AlwaysUseTotalAmountInExtendedLM = 1
        mBaxi.UseMultiInstance = 0
        mBaxi.MultiInstanceConfigFile = String.Empty
        mBaxi.ClientID = "PCKECR"
        mBaxi.UseMultiCurrency = 0
        mBaxi.MultiCurrencyPath = String.Empty

        ' Open returns 0 when it fails; the reject text becomes a WarningException and no
        ' callbacks are attached, so none of the events below can fire for this control.
        If mBaxi.Open() = 0 Then
            Try
            Catch ex As Exception
            End Try
            Throw New WarningException(mBaxi.MethodRejectInfo)
        Else
            ' Callbacks are attached only after a successful Open; results from every later
            ' request depend on these handlers.
            AddHandler mBaxi.OnDisplayText, AddressOf mBaxi_OnDisplayText
            AddHandler mBaxi.OnPrintText, AddressOf mBaxi_OnPrintText
            AddHandler mBaxi.OnLocalMode, AddressOf mBaxi_OnLocalMode
            AddHandler mBaxi.OnTLDReceived, AddressOf mBaxi_OnTLDReceived
            AddHandler mBaxi.OnLastFinancialResult, AddressOf mBaxi_OnLastFinancialResult
        End If
    End Sub
    Public Sub Disconnect() Implements IItu.Disconnect
        ' Calling Disconnect again, or before Connect, does nothing because mBaxi is Nothing. Any
        ' error while closing or disposing is swallowed and the field is still cleared.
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

    Public Sub Purchase(amount As Decimal, cashBackAmount As Decimal) Implements IItu.Purchase
        Dim args As New TransferAmountArgs
        ' Operator number is padded to four digits, e.g. 7 becomes "0007".
        args.OperID = OperatorId.ToString("0000")
        args.Type1 = 48
        ' Amounts go to the control in minor units; e.g. 250.00 with 50.00 cash back gives Amount1
        ' 25000 and Amount2 20000.
        args.Amount1 = amount * 100 '1000 = 10kr. Shows as 10.00
        args.Type2 = 48
        args.Amount2 = (amount - cashBackAmount) * 100 '1000 = 10kr. Shows as 10.00
        args.Type3 = 48
        args.Amount3 = 0 '1000 = 10kr. Shows as 10.00
        args.HostData = "$GET_ERECEIPT_TOKEN"
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        ' Fresh result so receipts, totals and flags from an earlier request do not leak into this
        ' one.
        mItuResult = New ItuResultEventArgs
        ' A return of 0 means the control refused the request at once; a separate result object
        ' carries the reject text, and mItuResult is left for the callbacks.
        If mBaxi.TransferAmount(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
        Dim args As New TransferAmountArgs
        args.OperID = OperatorId.ToString("0000")
        args.Type1 = 50
        ' Amount1 carries the amount to reverse in minor units; transactionId is not passed to the
        ' control.
        args.Amount1 = amount * 100 '1000 = 10kr. Shows as 10.00
        args.Type2 = 48
        args.Amount2 = 0 '1000 = 10kr. Shows as 10.00
        args.Type3 = 48
        args.Amount3 = 0 '1000 = 10kr. Shows as 10.00
        args.HostData = String.Empty
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        mItuResult = New ItuResultEventArgs
        If mBaxi.TransferAmount(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Public Sub Reconciliation() Implements IItu.Reconciliation
        Dim args As New AdministrationArgs
        args.AdmCode = 12592 'BaxiModule.AdmCodeEnum.BatchTotals 'BatchTotalsPrintedOnly
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        ' Preset before the request; mBaxi_OnLocalMode only ever sets this flag to True, so a
        ' reconciliation result always reports it as True.
        mItuResult.SignatureRequired = True
        If mBaxi.Administration(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub
    ''' <summary>
    ''' Sends the abort code without an operator ID and ignores the return value. mItuResult is
    ''' kept, so callbacks from the interrupted request still fill the same object.
    ''' </summary>
    Public Sub Abort() Implements IItu.Abort
        Dim args As New AdministrationArgs
        args.AdmCode = 12594 'BaxiModule.AdmCodeEnum.AbortTransaction
        mBaxi.Administration(args)
    End Sub
    Public Sub Refund(amount As Decimal) Implements IItu.Refund
        Dim args As New TransferAmountArgs
        args.OperID = OperatorId.ToString("0000")
        args.Type1 = 49
        ' Same minor-unit conversion as Purchase, e.g. 99.90 becomes 9990.
        args.Amount1 = amount * 100 '1000 = 10kr. Shows as 10.00
        args.Type2 = 48
        args.Amount2 = 0 '1000 = 10kr. Shows as 10.00
        args.Type3 = 48
        args.Amount3 = 0 '1000 = 10kr. Shows as 10.00
        args.HostData = "$GET_ERECEIPT_TOKEN"
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        mItuResult = New ItuResultEventArgs
        If mBaxi.TransferAmount(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Public Sub Deposit(amount As Decimal) Implements IItu.Deposit
        Dim args As New TransferAmountArgs
        args.OperID = OperatorId.ToString("0000")
        args.Type1 = 56
        ' Only Amount1 carries the deposit; the other two amounts are zero.
        args.Amount1 = amount * 100 '1000 = 10kr. Shows as 10.00
        args.Type2 = 48
        args.Amount2 = 0 '1000 = 10kr. Shows as 10.00
        args.Type3 = 48
        args.Amount3 = 0 '1000 = 10kr. Shows as 10.00
        args.HostData = String.Empty
        args.ArticleDetails = String.Empty
        args.PaymentConditionCode = String.Empty
        args.AuthCode = String.Empty

        mItuResult = New ItuResultEventArgs
        If mBaxi.TransferAmount(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
        Dim args As New AdministrationArgs
        ' As with every administration request, the result object is reset and only an immediate
        ' refusal raises Result here.
        args.AdmCode = 12597 'BaxiModule.AdmCodeEnum.BalanceInquiry
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Public Sub XReport() Implements IItu.XReport
        Dim args As New AdministrationArgs
        args.AdmCode = 12598 'BaxiModule.AdmCodeEnum.DayTotals 'DayTotalsNoPrint
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Public Sub ZReport() Implements IItu.ZReport
        Dim args As New AdministrationArgs
        args.AdmCode = 12599 'BaxiModule.AdmCodeEnum.ClearDayTotals 'ZReport 'ClearDayTotalsNoPrint
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Public Sub LastReceipt() Implements IItu.LastReceipt
        Dim args As New AdministrationArgs
        args.AdmCode = 12604 'BaxiModule.AdmCodeEnum.PrintLastReceipt
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub
#End Region

#End Region

#Region "Events"
    ''' <summary>
    ''' Collects card totals from TLD records with tag 4001 into the current result. The list is
    ''' created on first use and then appended to, so several TLD callbacks during one request add
    ''' up in one list.
    ''' </summary>
    Private Sub mBaxi_OnTLDReceived(sender As Object, args As TLDReceivedArgs)
        If mItuResult.CardTotals Is Nothing Then mItuResult.CardTotals = New List(Of ItuCardTotal)
        Dim tlds As List(Of TLD) = SplitTLD(args.TldData)
        For Each tld As TLD In tlds
            If tld.Tag = "4001" Then
                ' Entries within the tag data are separated by Chr(28).
                Dim pans As String() = tld.Data.Split(Chr(28))
                For Each pan As String In pans
                    ' At least 18 characters are needed so Substring(6, 12) stays in range;
                    ' shorter entries are skipped.
                    If pan.Length > 17 Then '20 skal være riktig
                        Dim cardTotal As Long
                        Dim issuer As Integer
                        ' Characters 0-1 give the issuer and characters 6-17 the total in minor
                        ' units; e.g. an entry starting "03" with "000000012345" at position 6
                        ' gives issuer 3 and 123.45. A failed parse leaves 0 in place.
                        Long.TryParse(pan.Substring(6, 12), cardTotal)
                        Integer.TryParse(pan.Substring(0, 2), issuer)
                        Dim total As New ItuCardTotal
                        total.CardIssuer = issuer
                        total.TotalAmount = cardTotal / 100
                        mItuResult.CardTotals.Add(total)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Parses the raw bytes as ASCII records separated by Chr(30). Each record is a 4-character
    ''' tag, Chr(31), a 4-digit length, Chr(31), then the data; e.g. "4001", Chr(31), "0005",
    ''' Chr(31), "ABCDE" gives Tag 4001 and Data "ABCDE".
    ''' </summary>
    Private Function SplitTLD(data As Byte()) As List(Of TLD)
        Dim tlds As String = System.Text.Encoding.ASCII.GetString(data)
        Try
            ' Raw TLD text is logged before parsing; logging errors are ignored so parsing still
            ' runs.
            Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "TLD: " & tlds, 0, SelviFenGroup.MachineDtg.ID, False, Nothing)
        Catch ex As Exception
        End Try
        Dim r As New List(Of TLD)
        Dim aTLds As String() = tlds.Split(Chr(30))
        For Each tld As String In aTLds
            ' Separator positions are checked before the length digits are read, so malformed
            ' records are dropped without an exception.
            If tld.Length > 9 AndAlso tld.Substring(4, 1) = Chr(31) AndAlso tld.Substring(9, 1) = Chr(31) Then
                Dim len As Integer
                If Integer.TryParse(tld.Substring(5, 4), len) Then
                    ' The declared length must match the actual data length exactly; records with
                    ' a mismatch are dropped. A non-numeric tag leaves Tag at 0.
                    If tld.Length = 10 + len Then
                        Dim o As New TLD
                        Integer.TryParse(tld.Substring(0, 4), o.Tag)
                        o.Data = tld.Substring(10)
                        r.Add(o)
                    End If
                End If
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Blocks the calling thread for about ten seconds, with a Display message halfway through,
    ''' then requests the last financial receipt into a fresh result.
    ''' </summary>
    Private Sub GetLastResult()
        Threading.Thread.Sleep(5000)
        OnDisplayText("Ber om siste resultat om 5 sekunder.")
        Threading.Thread.Sleep(5000)
        Dim args As New AdministrationArgs
        args.AdmCode = 12605 'BaxiModule.AdmCodeEnum.PrintLastFinancialReceipt
        args.OperID = OperatorId.ToString("0000")

        mItuResult = New ItuResultEventArgs
        If mBaxi.Administration(args) = 0 Then
            Dim result As New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = mBaxi.MethodRejectInfo
            RaiseEvent Result(Me, result)
        End If
    End Sub

    Private Sub mBaxi_OnLastFinancialResult(sender As Object, args As LastFinancialResultEventArgs)
    End Sub

    Private Sub mBaxi_OnLocalMode(sender As Object, args As LocalModeEventArgs)
        ' Results 0, 1 and 3 count as success and 2 and 99 as failure; any other value leaves
        ' Success as it was. Only 99 adds the lost-contact message.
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
        ' Only the four listed codes are kept; anything else is mapped to NotDefined.
        Select Case args.AccumulatorUpdate
            Case 32, 33, 34, 48
                'Manual subtract request, manual reset request, manual print request, NO accumulator update
                mItuResult.AccumulatorUpdate = args.AccumulatorUpdate
            Case Else
                mItuResult.AccumulatorUpdate = ITUFormAccumulatorUpdateEnum.NotDefined
        End Select
        mItuResult.Aid = args.AID
        ' Amounts arrive in minor units and are divided by 100, e.g. 12345 becomes 123.45.
        mItuResult.Amount = args.TotalAmount / 100
        mItuResult.CardIssuer = args.IssuerId
        mItuResult.CardName = args.CardIssuerName
        mItuResult.Extra = args.TipAmount / 100
        mItuResult.InternalReference = args.SequenceNumber
        ' The flag is only ever set here, never cleared, so a value preset by the request method
        ' survives.
        If args.VerificationMethod = 1 Then
            mItuResult.SignatureRequired = True
        End If
        mItuResult.SurCharge = args.SurchargeAmount / 100
        mItuResult.OptionalData = args.OptionalData
        ' Raises the shared mItuResult itself; receipts and card totals collected so far go with
        ' it.
        RaiseEvent Result(Me, mItuResult)
    End Sub
    Private Sub mBaxi_OnPrintText(sender As Object, args As PrintTextEventArgs)
        ' The first printout of a request becomes the customer receipt and the second the merchant
        ' receipt; later ones are appended to the merchant receipt after a blank line. A
        ' whitespace-only receipt counts as empty and is overwritten by the next printout.
        If String.IsNullOrWhiteSpace(mItuResult.CustomerReceipt) Then
            ' A trailing Chr(12) is trimmed first so that a Chr(14) just before it is trimmed as
            ' well; any Chr(14) left inside becomes a tear-off line.
            mItuResult.CustomerReceipt = args.PrintText.TrimEnd(ChrW(12)).TrimEnd(ChrW(14)).Replace(ChrW(14), vbCrLf & "     -- Riv her. --" & vbCrLf)
        Else
            If String.IsNullOrWhiteSpace(mItuResult.MerchantReceipt) Then
                mItuResult.MerchantReceipt = args.PrintText.TrimEnd(ChrW(12)).TrimEnd(ChrW(14)).Replace(ChrW(14), vbCrLf & "     -- Riv her. --" & vbCrLf)
            Else
                mItuResult.MerchantReceipt &= vbCrLf & vbCrLf & args.PrintText.TrimEnd(ChrW(12)).TrimEnd(ChrW(14)).Replace(ChrW(14), vbCrLf & "     -- Riv her. --" & vbCrLf)
            End If
        End If
    End Sub
    Private Sub mBaxi_OnDisplayText(sender As Object, e As BBS.BAXI.DisplayTextEventArgs)
        OnDisplayText(e.DisplayText)
    End Sub

    ''' <summary>
    ''' Shared by the control's display callback and GetLastResult, so both status texts reach
    ''' Display subscribers the same way.
    ''' </summary>
    Private Sub OnDisplayText(value As String)
        Dim e As New ItuDisplayEventArgs
        e.text = value
        RaiseEvent Display(Me, e)
    End Sub
#End Region
End Class
