' Builds an invoice journal: it picks invoiced sales orders (order type 2), turns them into ledger
' vouchers, prints or emails a page-numbered invoice list, and exports the vouchers, reminders and
' factoring data. A new journal runs in this order: the date-based CalculateVouchers reserves a
' journal number and stamps it on the orders; PrintOK saves those stamps, or PrintNotOk releases
' the number; then the three Generate methods run, each leaving its outcome in the shared Message
' and MessageIcon fields. The other two CalculateVouchers overloads rebuild an existing journal as
' a copy and change nothing. A shared BackgroundWorker runs the same sequence unattended under a
' lock and emails an administrator the outcome.
Imports System.IO
Imports PELLANOR
Imports PELLANOR.Result
Imports PELLANOR.SimpleMapi
Imports PELLANOR.no.galderel.webservices
Imports System.ComponentModel

Public Class PrintInvoiceJournal

    ''' <summary>
    ''' Raised while vouchers are calculated, with a progress text; the automatic run forwards it
    ''' into AutoJournalLastStatus.
    ''' </summary>
    Event StatusChanged(Status As String)

    ''' <summary>
    ''' Voucher lines for the current journal, rebuilt from scratch by each calculation and sorted
    ''' at its end.
    ''' </summary>
    Private mVouchers As New List(Of Voucher)
    Private mJournalNo As Integer
    ''' <summary>
    ''' True only when the date-based overload has reserved a new journal number; PrintOK and
    ''' PrintNotOk do nothing otherwise, so reprinting a copy never saves orders or releases a
    ''' number.
    ''' </summary>
    Private mMustVerify As Boolean
    ''' <summary>
    ''' Index of the next order to print; it carries over between PrintPage calls, so each page
    ''' resumes where the last one stopped.
    ''' </summary>
    Private mCurrentPos As Integer
    Private mSetup As Setup
    Private mSetupFactoring As SetupFactoring
    ''' <summary>
    ''' Orders in the journal; the calculation, the printed list and all three exports read this
    ''' same list.
    ''' </summary>
    Private mOrdersToDo As SmartList(Of Order)

    Private mPrintDocument As Drawing.Printing.PrintDocument
    Private mDebitTotal As Decimal
    Private mCreditTotal As Decimal
    ''' <summary>
    ''' Running totals excluding and including VAT, summed page by page and printed on the last
    ''' page.
    ''' </summary>
    Private mNetTotal As Decimal
    Private mTotal As Decimal
    Private mCurrentPageNo As Integer
    Private mHeading As String
    ''' <summary>
    ''' Outcome of the most recent Generate call; each call overwrites what the previous one left,
    ''' so callers read it right after each call.
    ''' </summary>
    Private mMessage As String
    Private mHelpUrl As String
    Private mMessageIcon As MessageBoxIcon

    ''' <summary>
    ''' Shared across instances so that status screens can poll the background run through the
    ''' read-only properties below.
    ''' </summary>
    Private Shared mAutoJournalRunning As Boolean
    Private Shared mAutoJournalLastStatus As String

    ''' <summary>
    ''' One worker for the whole process, so only one automatic journal can run from here at a time.
    ''' </summary>
    Private Shared mWorker As BackgroundWorker

    ''' <summary>
    ''' Creates the worker and hooks its handlers on first use only; a call made while a run is in
    ''' progress is ignored, not queued.
    ''' </summary>
    Public Shared Sub RunJournalAsync()
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf bw_DoWork
            AddHandler mWorker.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        End If
        If mWorker.IsBusy = False Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Only sets the worker's cancel request; DoAutoJournal checks it before each lock attempt and
    ''' while it waits, so a run that already holds the lock finishes.
    ''' </summary>
    Public Shared Sub CancelAsyncJournal()
        If mWorker IsNot Nothing AndAlso mWorker.WorkerSupportsCancellation Then
            mWorker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Picks the last invoice date to include from the configured journal type. The Weekly case
    ''' subtracts the weekday counted from Monday, giving the Sunday before the current week (on a
    ''' Wednesday, 3 days back). The Monthly case subtracts the day of the month, giving the last
    ''' day of the previous month (from the 15th, 15 days back).
    ''' </summary>
    Private Shared Sub bw_DoWork(sender As Object, e As DoWorkEventArgs)
        Dim it = SetupUI.GetInvoiceJournalType()

        Select Case it
            Case JournalType.Manual
                ' A manual setup still ends with a result, a silent Cancel, so the completed
                ' handler has something to read.
                e.Result = New PELLANOR.FunctionResult(Result.Cancel, String.Empty)
            Case JournalType.Daily
                e.Result = DoAutoJournal(Now.AddDays(-1), sender, e)
            Case JournalType.Weekly
                e.Result = DoAutoJournal(Now.AddDays(-Weekday(Now, vbMonday)), sender, e)
            Case JournalType.Monthly
                e.Result = DoAutoJournal(Now.AddDays(-Now.Day), sender, e)
        End Select

    End Sub

    ''' <summary>
    ''' Cancelled is checked first because a RunWorkerCompletedEventArgs throws if Result is read
    ''' after a cancelled or failed run. A Cancel result, such as no orders or a lock that never
    ''' came free, sends no email.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            ' do nothing
        ElseIf e.Error IsNot Nothing Then 'Else if the worker encountered an exception
            ' The inner exception is added in brackets because a failed save is wrapped in a
            ' WarningException whose own text is generic.
            SetupUI.SendAdminEmail("Automatisk fakturajournal feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, e.Error.Message & If(e.Error.InnerException IsNot Nothing, vbCrLf & vbCrLf & "(" & e.Error.InnerException.Message & ")", String.Empty))
            Licence.ReportError(e.Error)
        Else
            Dim fr = CType(e.Result, FunctionResult)
            Select Case fr.Result
                Case Result.OK, Result.OKWithMessage
                    SetupUI.SendAdminEmail("Automatisk fakturajournal OK for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk fakturajournal er kjørt")
                Case Result.WithWarnings
                    SetupUI.SendAdminEmail("Automatisk fakturajournal utført med advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk fakturajournal er kjørt, men med advarsler:" & vbCrLf & fr.Message)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Loops until the AutoJournal lock is taken or the attempt gives up. If another holder has the
    ''' lock, the loop waits 15 × 2 seconds and tries again, and it stops with Cancel once 300
    ''' seconds have passed since the first try. The whole journal runs inside the Using block, so
    ''' the lock object lives exactly as long as one attempt.
    ''' </summary>
    Private Shared Function DoAutoJournal(dt As DateTime, sender As Object, e As DoWorkEventArgs) As PELLANOR.FunctionResult

        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)
        Dim starttime As DateTime = Now
        Do
            If worker.CancellationPending Then
                e.Cancel = True
                Return New PELLANOR.FunctionResult(Result.Cancel, String.Empty)
            End If

            Using l = New Lock(LockObjectType.AutoJournal, 0, My.User.Name, 60)
                Select Case l.Lock()
                    Case LockResult.OK
                        ' Set only after the lock is taken; the Finally below clears it on every
                        ' way out, the early Returns included.
                        mAutoJournalRunning = True
                        mAutoJournalLastStatus = "Starter autojournal"
                        Try

                            Dim ij As New PrintInvoiceJournal
                            ' Mirrors the instance's progress events into the shared status text
                            ' that the UI polls.
                            AddHandler ij.StatusChanged, Sub(status) mAutoJournalLastStatus = status
                            Try
                                ' Setup is created before the call so that AccountingJournalType
                                ' can be read for the Specified argument. Vouchers are specified
                                ' per invoice when the setup asks for it or when the chosen export
                                ' type requires it.
                                If ij.mSetup Is Nothing Then ij.mSetup = New Setup
                                If Not ij.CalculateVouchers(dt, SetupUI.GetInvoiceJournalSpecified() OrElse ElectronicVouchers.MustSpecifyEachInvoice(ij.mSetup.AccountingJournalType)) Then
                                    ' False means no uninvoiced order was found, so no journal
                                    ' number was reserved.
                                    Return New PELLANOR.FunctionResult(Result.Cancel, String.Empty)
                                End If
                            Catch ex As Exception
                                ' Any failure during calculation, for example a fee or rounding
                                ' account of 0, releases the reserved journal number before
                                ' rethrowing.
                                ij.PrintNotOk()
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal feilet: " & ex.ToString)
                                Throw
                            End Try

                            Try
                                ' The orders only get their journal numbers saved here, after the
                                ' calculation has fully succeeded.
                                mAutoJournalLastStatus = String.Format("Oppdaterer ordre med journalnummer ({0} stk)", ij.mOrdersToDo.Count)
                                ij.PrintOK()
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal godkjent")
                            Catch ex As Exception
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal feilet ved lagring av ordrene: " & ex.ToString)
                                ' Wrapped so that the completed handler's email shows a readable
                                ' text with the original error as inner exception.
                                Throw New WarningException("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", ex)
                            End Try

                            mAutoJournalLastStatus = "Sender elektroniske bilag"
                            Dim msgs As New List(Of String)
                            If ij.GenerateElectronicVouchers Then
                                ' A warning from the Generate methods is MessageBoxIcon.Warning,
                                ' which has the same value (48) as vbExclamation. Information
                                ' messages such as "no vouchers to send" are therefore left out of
                                ' the warning list.
                                If ij.MessageIcon = vbExclamation Then
                                    msgs.Add(ij.Message)
                                    If Not String.IsNullOrWhiteSpace(ij.HelpUrl) Then
                                        msgs.Add("Link: " & ij.HelpUrl)
                                    End If
                                End If
                            End If
                            mAutoJournalLastStatus = "Sender til kredittadministrasjon"
                            ' Each Generate call overwrites Message and MessageIcon, so every
                            ' check reads the outcome of the call just made and only when that
                            ' call reported something.
                            If ij.GenerateElectronicReminders Then
                                If ij.MessageIcon = vbExclamation Then
                                    msgs.Add(ij.Message)
                                End If
                            End If
                            mAutoJournalLastStatus = "Sender til factoring"
                            If ij.GenerateElectronicFactoring Then
                                If ij.mMessageIcon = vbExclamation Then
                                    msgs.Add(ij.Message)
                                End If
                            End If

                            mAutoJournalLastStatus = "Ferdig"
                            If msgs.Count = 0 Then
                                Return New PELLANOR.FunctionResult(Result.OK, String.Empty)
                            Else
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal advarsler: " & vbCrLf & Join(msgs.ToArray, vbCrLf))
                                ' Warnings do not fail the run: the orders are already saved, so
                                ' the result is WithWarnings with one message per line.
                                Return New PELLANOR.FunctionResult(Result.WithWarnings, Join(msgs.ToArray, vbCrLf))
                            End If

                        Catch ex As Exception
                            Throw
                        Finally
                            mAutoJournalRunning = False

                        End Try

                    Case LockResult.HasBeenAlreadyLocked
                        ' The empty Then branch falls through to the wait loop below; only after
                        ' 300 seconds does it give up.
                        If Now.Subtract(starttime).TotalSeconds < 300 Then
                        Else
                            Return New PELLANOR.FunctionResult(Result.Cancel, String.Empty)
                        End If

                        ' Waits 30 seconds in 2-second steps so that a cancel request is noticed
                        ' within about 2 seconds.
                        For i = 1 To 15
                            If worker.CancellationPending Then
                                e.Cancel = True
                                Return New PELLANOR.FunctionResult(Result.Cancel, String.Empty)
                            End If
                            Threading.Thread.Sleep(2000)
                        Next

                    ' Any other lock outcome gives up at once with no retry.
                    Case Else
                        Return New PELLANOR.FunctionResult(Result.Cancel, String.Empty)
                End Select
            End Using
        Loop
    End Function
    ''' <summary>
    ''' Called after a failed calculation; it releases a journal number only if this instance
    ''' reserved one.
    ''' </summary>
    Public Sub PrintNotOk()
        If mMustVerify Then Setup.ReleaseInvoiceJournalNo(mJournalNo)
    End Sub

    ''' <summary>
    ''' AcceptChanges on the order list saves the journal numbers set on the orders during
    ''' calculation.
    ''' </summary>
    Public Sub PrintOK()
        If mMustVerify Then
            mOrdersToDo.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds an existing journal by its number as a copy: no number is reserved, the orders are
    ''' sorted by invoice number, and the log entry is marked "Kopi".
    ''' </summary>
    Public Sub CalculateVouchers(InvoiceJournalNo As Integer, Specified As Boolean)
        mJournalNo = InvoiceJournalNo
        mMustVerify = False
        mHeading = "Fakturajournal " & mJournalNo
        If Specified Then mHeading = "Spesifisert " & mHeading
        mOrdersToDo = New SmartList(Of Order)("ordertype=2 and AccountingJournalNo=" & mJournalNo)
        mOrdersToDo.ApplySort(TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceNo", True), ListSortDirection.Ascending)
        CalculateVouchers(Specified)
        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Rebuilds a copy of every journaled order invoiced within the date range. The upper bound is
    ''' the day after ToDate, exclusive, so all of ToDate is included.
    ''' </summary>
    Public Sub CalculateVouchers(FromDate As Date, ToDate As Date, Specified As Boolean)
        mMustVerify = False
        mHeading = "Fakturajournal fra " & FromDate.ToShortDateString & " til " & ToDate.ToShortDateString
        If Specified Then mHeading = "Spesifisert " & mHeading
        mOrdersToDo = New SmartList(Of Order)("ordertype=2 and AccountingJournalNo<>0 and InvoiceDate>='" & FromDate.Date.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "' and InvoiceDate<'" & ToDate.Date.AddDays(1).ToString("s") & "'")
        mOrdersToDo.ApplySort(TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceNo", True), ListSortDirection.Ascending)
        CalculateVouchers(Specified)
        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Starts a new journal from every invoiced order (InvoiceNo &gt; 0) without a journal number
    ''' and invoiced before the day after IncludingDate. It returns False without reserving a number
    ''' when no such order exists; otherwise it reserves the next number and calculates.
    ''' </summary>
    Public Function CalculateVouchers(IncludingDate As Date, Specified As Boolean) As Boolean
        mOrdersToDo = New SmartList(Of Order)("ordertype=2 and InvoiceNo>0 and (AccountingJournalNo is null or AccountingJournalNo=0) and InvoiceDate<'" & IncludingDate.Date.AddDays(1).ToString("s") & "'")
        If mOrdersToDo.Count > 0 Then
            mMustVerify = True
            mJournalNo = Setup.GetNextInvoiceJournalNo()
            mHeading = "Fakturajournal " & mJournalNo
            If Specified Then mHeading = "Spesifisert " & mHeading
            Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, mHeading)

            Dim pdInvoiceDate = TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceDate", True)
            ' Sorted by date first so that the first order below is the earliest one.
            mOrdersToDo.ApplySort(pdInvoiceDate, ListSortDirection.Ascending)

            ' Fjerne hvis dato kun skal være for 1 år
            mOrdersToDo.SetFilter(New FilterExpression(0, pdInvoiceDate, "<" & New Date(mOrdersToDo(0).InvoiceDate.GetValueOrDefault(Now).Year + 1, 1, 1).ToString("yyyy-MM-dd")))
            ' Re-sorted by invoice number, then by order Id, so that orders on the same invoice
            ' sit together in a stable order.
            mOrdersToDo.ApplySort(New ListSortDescriptionCollection(
                                  New ListSortDescription() {New ListSortDescription(TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceNo", True), ListSortDirection.Ascending),
                                                  New ListSortDescription(TypeDescriptor.GetProperties(GetType(Order)).Find("Id", True), ListSortDirection.Ascending)}))

            CalculateVouchers(Specified)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds every voucher in two passes over the orders. The first pass posts the customer side
    ''' of each invoice, its invoice fee and the fee VAT, then one rounding line. The second pass
    ''' posts the sales lines of each order line. Each order still without a journal number gets
    ''' this journal's number here, and a zero account throws a WarningException, which aborts the
    ''' whole calculation.
    ''' </summary>
    Private Sub CalculateVouchers(Specified As Boolean)

        If mSetup Is Nothing Then mSetup = New Setup
        If mSetupFactoring Is Nothing Then mSetupFactoring = New SetupFactoring
        mVouchers.Clear()

        Dim RoundingAmount As Decimal
        Dim VoucherOrderLine As New Voucher(VoucherOriginEnum.InvoiceJournal)
        ' Ends up as the latest invoice date among the orders and is used as the date of the
        ' rounding voucher.
        Dim mVoucherDate As Date
        Dim Vat As New Vat(mSetup.InvoiceFeeVatID)

        For i As Integer = 0 To mOrdersToDo.Count - 1
            RaiseEvent StatusChanged(String.Format("Beregner bilag - Kundeføringer for ordre {0} av {1}", i + 1, mOrdersToDo.Count))
            If mOrdersToDo(i).AccountingJournalNo = 0 Then
                mOrdersToDo(i).SetAccountingJournalNo(mJournalNo)
            End If
            ' An order without an invoice date makes this comparison Nothing, which counts as
            ' False, so such an order never moves the date.
            If mOrdersToDo(i).InvoiceDate > mVoucherDate Then mVoucherDate = mOrdersToDo(i).InvoiceDate

            VoucherOrderLine = New Voucher(VoucherOriginEnum.InvoiceJournal)
            VoucherOrderLine.VoucherNo = mOrdersToDo(i).InvoiceNo
            VoucherOrderLine.VoucherDate = mOrdersToDo(i).InvoiceDate
            VoucherOrderLine.Description = "Faktura ALTALIO"
            VoucherOrderLine.Amount = mOrdersToDo(i).Amount
            If mOrdersToDo(i).ExchangeRate <> 0 Then
                VoucherOrderLine.Currency = mOrdersToDo(i).CurrencyISO
                ' Set only for orders with an exchange rate; the amount in the currency comes from
                ' the order's own conversion.
                VoucherOrderLine.CurrencyAmount = mOrdersToDo(i).GetCurrencyValue(mOrdersToDo(i).Amount)
            End If

            ' Collects what lies beyond two decimals in each amount; an amount of 100.456 adds
            ' 0.006.
            RoundingAmount += VoucherOrderLine.Amount - Math.Round(VoucherOrderLine.Amount, 2, MidpointRounding.AwayFromZero)

            ' An internal account posts to a cash/bank/other account with the customer's internal
            ' department. Other orders post to a customer account: the factoring customer when the
            ' order is factored and a factoring customer number is set up, otherwise the order's
            ' own customer.
            If mOrdersToDo(i).GetCustomer.InternalAccount <> 0 Then
                VoucherOrderLine.Account = mOrdersToDo(i).GetCustomer.InternalAccount
                VoucherOrderLine.Department = mOrdersToDo(i).GetCustomer.InternalDepartment.DepartmentNo
                VoucherOrderLine.AccountType = AccountTypeEnum.CashBankOther
            Else
                If mOrdersToDo(i).Factoring AndAlso mSetupFactoring.CustomerNo > 0 Then
                    VoucherOrderLine.Account = mSetupFactoring.CustomerNo
                    Dim tmp_cust As New Customer
                    tmp_cust.CustomerNo = VoucherOrderLine.Account
                    ' The factoring customer is attached only when setting its number gives it an
                    ' ID above zero; otherwise the voucher carries just the account number.
                    If tmp_cust.ID > 0 Then VoucherOrderLine.Customer = tmp_cust
                Else
                    VoucherOrderLine.Account = mOrdersToDo(i).GetCustomer.CustomerNo
                    VoucherOrderLine.Customer = mOrdersToDo(i).GetCustomer
                End If
                ' The department comes from the setup's department, or else from its standard
                ' department, and only when department posting is turned on.
                If mSetup.PostDepartment Then
                    If mSetup.Department.ID > 0 Then
                        VoucherOrderLine.Department = mSetup.Department.DepartmentNo
                    ElseIf mSetup.StandardDepartment.ID > 0 Then
                        VoucherOrderLine.Department = mSetup.StandardDepartment.DepartmentNo
                    End If
                End If
                VoucherOrderLine.AccountType = AccountTypeEnum.Customer
                VoucherOrderLine.DueDate = mOrdersToDo(i).DueDate
                VoucherOrderLine.KidCode = mOrdersToDo(i).KidCode
            End If

            If mOrdersToDo(i).GroupInvoice Then
                ' When a group invoice line has no KID, it takes the KID of another order with the
                ' same invoice number; if several have one, the last one in the list wins.
                If mOrdersToDo(i).KidCode = String.Empty Then
                    ' bytt ut manglende KID med KID som er angitt på andre ordre på samme fakturaen.
                    For y = 0 To mOrdersToDo.Count - 1
                        If mOrdersToDo(i).InvoiceNo = mOrdersToDo(y).InvoiceNo AndAlso
                        mOrdersToDo(y).KidCode <> String.Empty Then
                            VoucherOrderLine.KidCode = mOrdersToDo(y).KidCode
                        End If
                    Next
                End If
                ' Group invoice lines go through Voucher.AddVoucher, while a single invoice's line
                ' is added directly as its own entry.
                Voucher.AddVoucher(VoucherOrderLine, mVouchers)
            Else
                mVouchers.Add(VoucherOrderLine)
            End If

            If mOrdersToDo(i).InvoiceFeeAmount <> 0 Then
                VoucherOrderLine = New Voucher(VoucherOriginEnum.InvoiceJournal)
                ' Specified journals date the fee by its invoice number and invoice date.
                ' Otherwise the fee carries the journal number and the last day of the invoice
                ' month; an invoice on 14 February in a non-leap year is dated 28 February.
                If Specified Then
                    VoucherOrderLine.VoucherNo = mOrdersToDo(i).InvoiceNo
                    VoucherOrderLine.VoucherDate = mOrdersToDo(i).InvoiceDate
                Else
                    VoucherOrderLine.VoucherNo = mJournalNo
                    VoucherOrderLine.VoucherDate = New Date(mOrdersToDo(i).InvoiceDate.Value.Year, mOrdersToDo(i).InvoiceDate.Value.Month, Date.DaysInMonth(mOrdersToDo(i).InvoiceDate.Value.Year, mOrdersToDo(i).InvoiceDate.Value.Month))
                End If
                VoucherOrderLine.Department = mOrdersToDo(i).Department.DepartmentNo
                VoucherOrderLine.Project = mOrdersToDo(i).Project.ProjectNo
                VoucherOrderLine.Description = "FaktJour.ALTALIO"
                ' The fee is posted negative; a fee of 50 at 25 % gives Amount -50 and VatAmount
                ' -12.5.
                VoucherOrderLine.Amount = -mOrdersToDo(i).InvoiceFeeAmount
                VoucherOrderLine.VatAmount = -mOrdersToDo(i).InvoiceFeeAmount * mOrdersToDo(i).InvoiceFeeVat / 100

                ' The VAT code and percentage come from the setup's invoice-fee VAT entry, while
                ' the VAT amount uses the rate stored on the order. VAT code 1 is used when that
                ' setup entry has no ID.
                If mOrdersToDo(i).InvoiceFeeVat <> 0 Then
                    VoucherOrderLine.Account = mSetup.InvoiceFeeAccount
                    VoucherOrderLine.VatCode = Vat.ID
                    VoucherOrderLine.VatPercentage = Vat.Percentage
                    If VoucherOrderLine.VatCode = 0 Then VoucherOrderLine.VatCode = 1
                Else
                    VoucherOrderLine.Account = mSetup.InvoiceFeeFreeAccount
                End If
                If VoucherOrderLine.Account = 0 Then
                    Throw New WarningException("Kunne ikke legge til bilag for fakturagebyr, fakturagebyr kontoen var 0 (Sjekk oppsett)")
                End If

                Voucher.AddVoucher(VoucherOrderLine, mVouchers)
                ' The fee VAT gets its own line on the sales account of the VAT entry, with VAT
                ' code -1; 50 at 25 % gives -12.5.
                If mOrdersToDo(i).InvoiceFeeVat <> 0 Then
                    VoucherOrderLine = New Voucher(VoucherOriginEnum.InvoiceJournal)
                    If Specified Then
                        VoucherOrderLine.VoucherNo = mOrdersToDo(i).InvoiceNo
                        VoucherOrderLine.VoucherDate = mOrdersToDo(i).InvoiceDate
                    Else
                        VoucherOrderLine.VoucherNo = mJournalNo
                        VoucherOrderLine.VoucherDate = New Date(mOrdersToDo(i).InvoiceDate.Value.Year, mOrdersToDo(i).InvoiceDate.Value.Month, Date.DaysInMonth(mOrdersToDo(i).InvoiceDate.Value.Year, mOrdersToDo(i).InvoiceDate.Value.Month))
                    End If
                    VoucherOrderLine.Department = mOrdersToDo(i).Department.DepartmentNo
                    VoucherOrderLine.Project = mOrdersToDo(i).Project.ProjectNo
                    VoucherOrderLine.AcObject = mOrdersToDo(i).AcObject.AcObjectNo
                    VoucherOrderLine.Description = "FaktJour.ALTALIO"
                    VoucherOrderLine.Amount = (-mOrdersToDo(i).InvoiceFeeAmount * mOrdersToDo(i).InvoiceFeeVat / 100)
                    VoucherOrderLine.Account = Vat.AccountSale
                    VoucherOrderLine.VatCode = -1
                    If VoucherOrderLine.Account = 0 Then
                        Throw New WarningException("Kunne ikke legge til bilag for mva på fakturabegyret, kontoen på mvasatsen var 0 (Sjekk mva satsene)")
                    End If
                    Voucher.AddVoucher(VoucherOrderLine, mVouchers)
                End If
            End If
        Next

        ' A rounding line is posted only when the collected remainder is at least a cent after
        ' rounding. Three remainders of 0.004 sum to 0.012, which rounds to 0.01, so a line of
        ' 0.012 is posted.
        If Math.Round(RoundingAmount, 2, MidpointRounding.AwayFromZero) <> 0 Then
            VoucherOrderLine = New Voucher(VoucherOriginEnum.InvoiceJournal)
            VoucherOrderLine.VoucherNo = mJournalNo
            VoucherOrderLine.VoucherDate = mVoucherDate
            VoucherOrderLine.Description = "FaktJour.ALTALIO"
            VoucherOrderLine.Amount = RoundingAmount
            If mSetup.PostDepartment Then
                If mSetup.Department.ID > 0 Then
                    VoucherOrderLine.Department = mSetup.Department.DepartmentNo
                ElseIf mSetup.StandardDepartment.ID > 0 Then
                    VoucherOrderLine.Department = mSetup.StandardDepartment.DepartmentNo
                End If
            End If
            VoucherOrderLine.Account = mSetup.RoundingAccount
            VoucherOrderLine.AccountType = AccountTypeEnum.CashBankOther
            If VoucherOrderLine.Account = 0 Then
                Throw New WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
            End If
            Voucher.AddVoucher(VoucherOrderLine, mVouchers)
        End If

        ' Second pass: each order line is turned into sales vouchers by
        ' Voucher.CalculateVouchersFromOrderLines, with the same number and date rule as the
        ' invoice fee.
        For i As Integer = 0 To mOrdersToDo.Count - 1
            RaiseEvent StatusChanged(String.Format("Beregner bilag - Salgsføringer for ordre {0} av {1}", i + 1, mOrdersToDo.Count))
            For Each ol In mOrdersToDo(i).OrderLines
                If Specified Then
                    Voucher.CalculateVouchersFromOrderLines(ol, mOrdersToDo(i), mOrdersToDo(i).InvoiceNo, mOrdersToDo(i).InvoiceDate.Value, mVouchers, "FaktJour.ALTALIO", mSetup.RoundingAccount, VoucherOriginEnum.InvoiceJournal)
                Else
                    Voucher.CalculateVouchersFromOrderLines(ol, mOrdersToDo(i), mJournalNo, New Date(mOrdersToDo(i).InvoiceDate.Value.Year, mOrdersToDo(i).InvoiceDate.Value.Month, Date.DaysInMonth(mOrdersToDo(i).InvoiceDate.Value.Year, mOrdersToDo(i).InvoiceDate.Value.Month)), mVouchers, "FaktJour.ALTALIO", mSetup.RoundingAccount, VoucherOriginEnum.InvoiceJournal)
                End If
            Next

        Next

        ' Sorted once at the end using Voucher's own ordering, so printouts and exports see the
        ' vouchers in a fixed order.
        mVouchers.Sort()
        RaiseEvent StatusChanged("Ferdig med beregning...")

    End Sub
    ''' <summary>
    ''' Prints or previews the voucher list itself, not the invoice list, under the journal heading.
    ''' </summary>
    Public Sub PrintVouchersA4(printer As String, Optional preview As Boolean = False)

        If preview Then
            Voucher.PreviewVouchersA4(printer, mVouchers, mHeading)
        Else
            Voucher.PrintVouchersA4(printer, mVouchers, mHeading)
        End If

    End Sub
    ''' <summary>
    ''' Sends two PDFs through SimpleMapi's SendMail: the ledger voucher list and this class's
    ''' invoice list. Each is written to a temp file and attached under a readable name, and both
    ''' temp files are deleted afterwards. A user-cancelled send shows no message box.
    ''' </summary>
    Public Sub Email()
        Dim v(1) As PELLANOR.SimpleMapi.FileInfo
        Dim mFileName1 = Path.GetTempFileName()
        Dim mFileName2 = Path.GetTempFileName()

        Voucher.GetPdf("", mVouchers, mHeading).Save(mFileName1)
        v(0).FileName = "Fakturajournal " & mJournalNo & " - Hovedbok.pdf"
        ' Characters not allowed in file names are replaced with "_", since the attachment name is
        ' built from the journal number.
        For Each x In Path.GetInvalidFileNameChars() : v(0).FileName = v(0).FileName.Replace(x, "_") : Next
        v(0).PathName = mFileName1

        GetPdf("").Save(mFileName2)
        v(1).FileName = "Fakturajournal " & mJournalNo & ".pdf"
        For Each x In Path.GetInvalidFileNameChars() : v(1).FileName = v(1).FileName.Replace(x, "_") : Next
        v(1).PathName = mFileName2

        If SendMail("", "", "Fakturajournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er Fakturajournal " & mJournalNo & " fra " & Setup.SharedName, v) = False Then
            If SimpleMapi.Error <> "Bruker avbrøt sending" Then MsgBox(SimpleMapi.Error)
        End If

        System.IO.File.Delete(mFileName1)
        System.IO.File.Delete(mFileName2)
    End Sub
    ''' <summary>
    ''' Renders the invoice list without paper: a PreviewPrintController captures each page as an
    ''' image, and each image is drawn over a full page of the C1 PDF with embedded fonts. Nothing
    ''' is returned when no page was produced. The printer is still validated because the page
    ''' settings come from it.
    ''' </summary>
    Private Function GetPdf(printer As String) As C1.C1Pdf.C1PdfDocument

        mPrintDocument = New Drawing.Printing.PrintDocument
        If mSetup Is Nothing Then mSetup = New Setup
        ' These handlers hold pagination state in this instance, so two renders must not run at
        ' once on the same object.
        AddHandler mPrintDocument.PrintPage, AddressOf Me.PrintInvoiceSpecification_PrintPage
        AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint
        If printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = printer
        ElseIf mSetup.Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
        End If

        If Not mPrintDocument.PrinterSettings.IsValid Then
            Throw New WarningException(mPrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
        End If

        ' Reset here as well as in OnBeginPrint so that a render after an earlier print starts
        ' from the first order.
        mNetTotal = 0
        mTotal = 0
        mCurrentPos = 0
        mCurrentPageNo = 0
        Dim ppc As New System.Drawing.Printing.PreviewPrintController
        mPrintDocument.PrintController = ppc
        mPrintDocument.Print()
        Dim pppi = ppc.GetPreviewPageInfo

        If pppi.Length > 0 Then
            Dim pdf As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            pdf.DrawImage(pppi(0).Image, pdf.PageRectangle)
            For i = 1 To pppi.Length - 1
                pdf.NewPage()
                pdf.DrawImage(pppi(i).Image, pdf.PageRectangle)
            Next
            mPrintDocument.Dispose()
            mPrintDocument = Nothing
            Return pdf
        Else
            mPrintDocument.Dispose()
            mPrintDocument = Nothing
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes the vouchers to an export file and, when an accountant address is set up, emails it
    ''' with both PDFs. It returns True whenever it leaves a message to show, including when there
    ''' are no vouchers, and False only when the export type is NoExport or lower. An export failure
    ''' returns True with a warning and skips the email.
    ''' </summary>
    Public Function GenerateElectronicVouchers() As Boolean

        mHelpUrl = Nothing
        If mVouchers.Count > 0 Then

            If mSetup Is Nothing Then mSetup = New Setup

            If mSetup.AccountingJournalType > AccountingJournalTypeEnum.NoExport Then
                Dim txtFilename As String = String.Empty
                ' The file is named IJ plus the journal number, so journal 57 gives IJ57.txt in
                ' the configured or default journal folder.
                If ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) <> String.Empty Then
                    txtFilename = ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) & "\IJ" & mJournalNo & ".txt"
                Else
                    txtFilename = "\IJ" & mJournalNo & ".txt"
                End If
                Dim dinf As New DirectoryInfo(Path.GetDirectoryName(txtFilename))
                If Not dinf.Exists Then
                    Try
                        dinf.Create()
                    Catch ex As Exception
                        ' If the folder cannot be created, the file goes to the root of the
                        ' current drive, which the leading backslash refers to on Windows.
                        txtFilename = "\IJ" & mJournalNo & ".txt"
                    End Try
                End If
                dinf = Nothing

                Dim cfiles As List(Of String)
                Try
                    ' For the export types in this condition the orders are passed too; for the
                    ' two older types this happens only when VAT posting is set up.
                    If mSetup.AccountingJournalType = AccountingJournalTypeEnum.TripletexNewApi OrElse ((mSetup.AccountingJournalType = AccountingJournalTypeEnum.Tripletex OrElse mSetup.AccountingJournalType = AccountingJournalTypeEnum.TripletexApi) AndAlso mSetup.PostVat) Then
                        cfiles = ElectronicVouchers.VouchersToDisk(txtFilename, mVouchers, mSetup.AccountingJournalType, mJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo, mOrdersToDo)
                    Else
                        cfiles = ElectronicVouchers.VouchersToDisk(txtFilename, mVouchers, mSetup.AccountingJournalType, mJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo)
                    End If
                Catch ex As WarningException
                    mMessage = "Feilmelding ved generering av elektroniske bilag for fakturajournal " & mJournalNo & "." & vbCrLf & "(" & ex.Message & ")"
                    ' A WarningException may carry a help link, which the automatic run adds to
                    ' its warning list.
                    mHelpUrl = ex.HelpUrl
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
                Catch ex As Exception
                    mMessage = "Feilmelding ved generering av elektroniske bilag for fakturajournal " & mJournalNo & "." & vbCrLf & "(" & ex.Message & ")"
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
                End Try
                mMessage = "Regnskapsfil er generert (" & txtFilename & ")"
                mMessageIcon = MessageBoxIcon.None
                ' Success sets the icon to None; a PDF or mail problem below turns it into a
                ' warning and appends to the message, so the caller sees both the file path and
                ' the problem.
                If mSetup.AccountantEmail <> String.Empty Then
                    Dim attachments As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)
                    Dim msg As String
                    For Each cfile As String In cfiles
                        attachments.Add(PELLANOR.Email.MakeAttachment(cfile, Nothing))
                    Next
                    ' If either PDF fails, the email still goes out with the export files and any
                    ' PDF already made.
                    Try
                        Dim pdf = Voucher.GetPdf(mSetup.Printer, mVouchers, mHeading)
                        Dim ms As New MemoryStream
                        pdf.Save(ms)
                        attachments.Add(PELLANOR.Email.MakeAttachment(ms.ToArray, "Fakturajournal " & mJournalNo & " - Hovedbok.pdf"))

                        pdf = Me.GetPdf(mSetup.Printer)
                        ms = New MemoryStream
                        pdf.Save(ms)
                        attachments.Add(PELLANOR.Email.MakeAttachment(ms.ToArray, "Fakturajournal " & mJournalNo & ".pdf"))

                    Catch ex As Exception
                        mMessage &= vbCrLf & "Kunne ikke lage PDF for fakturajournal " & mJournalNo & " (" & ex.Message & ")."
                        mMessageIcon = MessageBoxIcon.Warning
                    End Try
                    msg = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, mSetup.AccountantEmail, String.Empty, String.Empty, "Fakturajournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName,
                                          "Her er fakturajournal " & mJournalNo & " fra " & mSetup.Name & vbCrLf & vbCrLf &
                                          "Vedlagt er filer for import i regnskap samt pdf filer med spesifikasjon og regnskapsbunt." & vbCrLf & vbCrLf &
                                          String.Format(My.Resources.LocalizedStrings.AccountingJournalEmailFooter, mSetup.DitributorName, mSetup.DistributorPhone, mSetup.DistributorEmail), attachments.ToArray)
                    ' SendEmail returns an error text; empty or whitespace means the mail was
                    ' sent.
                    If String.IsNullOrWhiteSpace(msg) Then
                        mMessage &= vbCrLf & "Regnskapsfil er sendt til " & mSetup.AccountantEmail
                    Else
                        mMessage &= vbCrLf & "Kunne ikke sende fakturajournal " & mJournalNo & " på mail. (" & msg & ")"
                        mMessageIcon = MessageBoxIcon.Warning
                    End If
                End If
                Return True
            End If

            Return False

        Else

            mMessage = "Ingen bilag å sende"
            mMessageIcon = MessageBoxIcon.Information
            Return True

        End If
    End Function
    ''' <summary>
    ''' Sends the orders to factoring. It returns True only when the send produced a message to
    ''' show, with the icon set from the result; OK and Cancel return False and leave Message
    ''' untouched.
    ''' </summary>
    Public Function GenerateElectronicFactoring() As Boolean

        If mSetup Is Nothing Then mSetup = New Setup
        Dim fr = ElectronicReminders.SendToFactoring(mOrdersToDo, mSetup)
        Select Case fr.Result
            Case Result.Cancel
                Return False
            Case Result.OK
                Return False
            Case Result.OKWithMessage
                mMessage = fr.Message
                mMessageIcon = MessageBoxIcon.Information
                Return True
            Case Result.WithWarnings
                mMessage = fr.Message
                mMessageIcon = MessageBoxIcon.Warning
                Return True
        End Select

    End Function
    ''' <summary>
    ''' Exports reminders only when a reminder format above NoExport is set up; like factoring, it
    ''' returns True only when there is a message to show.
    ''' </summary>
    Public Function GenerateElectronicReminders() As Boolean

        If mSetup Is Nothing Then mSetup = New Setup
        If mSetup.ReminderFormat > ReminderFormatEnum.NoExport Then
            Dim fr = ElectronicReminders.GenerateReminders(mOrdersToDo, mSetup)
            Select Case fr.Result
                Case Result.Cancel
                    Return False
                Case Result.OK
                    Return False
                Case Result.OKWithMessage
                    mMessage = fr.Message
                    mMessageIcon = MessageBoxIcon.Information
                    Return True
                Case Result.WithWarnings
                    mMessage = fr.Message
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
            End Select
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Prints the invoice list, or shows it in a preview window. The window fills the screen height
    ''' at A4 proportions (827 × 1169), so a height of 1040 gives a width of about 736, capped at
    ''' the screen width.
    ''' </summary>
    Public Sub PrintInvoiceSpecification(Printer As String, Optional preview As Boolean = False)

        mPrintDocument = New Drawing.Printing.PrintDocument
        If mSetup Is Nothing Then mSetup = New Setup
        AddHandler mPrintDocument.PrintPage, AddressOf Me.PrintInvoiceSpecification_PrintPage
        AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint
        If Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = Printer
        ElseIf mSetup.Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
        End If

        If Not mPrintDocument.PrinterSettings.IsValid Then
            Throw New WarningException(mPrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
        End If

        If preview Then
            Using pd As New PrintPreviewDialog
                pd.Document = mPrintDocument
                pd.StartPosition = FormStartPosition.CenterScreen
                pd.Height = My.Computer.Screen.WorkingArea.Height
                pd.Width = pd.Height / 1169 * 827
                If pd.Width > My.Computer.Screen.WorkingArea.Width Then pd.Width = My.Computer.Screen.WorkingArea.Width
                pd.Name = "Fakturaliste"
                pd.PrintPreviewControl.Zoom = 1
                pd.PrintPreviewControl.AutoZoom = True
                pd.ShowDialog()
            End Using
        Else
            mPrintDocument.Print()
        End If
    End Sub
    ''' <summary>
    ''' Runs before each print pass, previews included, so page numbers and totals restart at the
    ''' first order every time. It forces A4 portrait: first the printer's own A4 size, otherwise a
    ''' custom 827 × 1169 size in hundredths of an inch. Margins are 40 on each side, and
    ''' OriginAtMargins makes drawing coordinates start at the margin corner.
    ''' </summary>
    Private Sub OnBeginPrint(sender As Object, e As Drawing.Printing.PrintEventArgs)
        mNetTotal = 0
        mTotal = 0
        mCurrentPos = 0
        mCurrentPageNo = 0
        Dim pd = CType(sender, System.Drawing.Printing.PrintDocument)

        If pd.DefaultPageSettings.PaperSize.Kind <> Drawing.Printing.PaperKind.A4 Then
            For Each it In pd.PrinterSettings.PaperSizes
                If CType(it, System.Drawing.Printing.PaperSize).Kind = Drawing.Printing.PaperKind.A4 Then
                    pd.DefaultPageSettings.PaperSize = CType(it, System.Drawing.Printing.PaperSize)
                    Exit For
                End If
            Next
            If pd.DefaultPageSettings.PaperSize.Kind <> Drawing.Printing.PaperKind.A4 Then
                pd.DefaultPageSettings.PaperSize = New Drawing.Printing.PaperSize("A4", 827, 1169)
                pd.DefaultPageSettings.PaperSize.RawKind = Drawing.Printing.PaperKind.A4
            End If
        End If
        If pd.DefaultPageSettings.Landscape Then pd.DefaultPageSettings.Landscape = False
        pd.DefaultPageSettings.Margins = New Drawing.Printing.Margins(40, 40, 40, 40)
        pd.OriginAtMargins = True
    End Sub
    Private Sub PrintInvoiceSpecification_PrintPage(sender As Object, e As Drawing.Printing.PrintPageEventArgs)

        ' When printing to a preview, the page is shifted by the printer's hard margins so that
        ' images and PDFs match the printed layout.
        If CType(sender, Drawing.Printing.PrintDocument).PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        If mSetup Is Nothing Then mSetup = New Setup
        Dim ImageLogo = mSetup.Logo
        Dim sf2 As New Drawing.StringFormat
        sf2.Alignment = Drawing.StringAlignment.Center
        sf2.FormatFlags = Drawing.StringFormatFlags.NoWrap
        Dim sf As New Drawing.StringFormat
        sf.Alignment = Drawing.StringAlignment.Far
        sf.FormatFlags = CType(0, Drawing.StringFormatFlags)
        ' Each font names a fallback family and size, passed to PrintOrderDocument.GetFont for
        ' when Calibri is not available.
        Dim f = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
        Dim fb = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
        Dim fh = PrintOrderDocument.GetFont("Calibri", 16, FontStyle.Regular, "Arial", 15)

        Dim y As Integer = 0, pageNoY As Integer
        Dim x As Integer = 0
        Dim width As Integer = e.MarginBounds.Width
        Dim height As Single = e.MarginBounds.Height
        ' The logo is drawn 80 units high at its own aspect ratio; if that makes it wider than
        ' 280, it is set to 260 wide and the height follows. A 400 × 100 logo would be 320 wide,
        ' so it becomes 260 × 65.
        Dim logoheight = 80
        If ImageLogo IsNot Nothing Then
            Dim logowidth As Integer = (logoheight * ImageLogo.Width) / ImageLogo.Height
            If logowidth > 280 Then
                logowidth = 260
                logoheight = (logowidth * ImageLogo.Height) / ImageLogo.Width
            End If
            e.Graphics.DrawImage(ImageLogo, New RectangleF(0, y, logowidth, logoheight))
        End If
        If String.IsNullOrEmpty(mSetup.Name2) Then
            e.Graphics.DrawString(mSetup.Name, f, Brushes.Black, New RectangleF(x, y, width, f.Height), sf2) 'Tekst
        Else
            e.Graphics.DrawString(mSetup.Name & ", " & mSetup.Name2, f, Brushes.Black, New RectangleF(x, y, width, f.Height), sf2)
        End If
        y += f.Height
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, f, Brushes.Black, New RectangleF(x, y, width, f.Height), sf2)
        y += f.Height

        Dim tlfmail As New List(Of String)
        If Not String.IsNullOrWhiteSpace(mSetup.Telephone) Then tlfmail.Add("Tlf: " & mSetup.Telephone)
        If Not String.IsNullOrWhiteSpace(mSetup.CompanyEmail) Then tlfmail.Add(mSetup.CompanyEmail)
        If tlfmail.Count > 0 Then
            e.Graphics.DrawString(Join(tlfmail.ToArray, " - "), f, Brushes.Black, New RectangleF(x, y, width, f.Height), sf2)
            y += f.Height
        End If

        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, f, Brushes.Black, New RectangleF(x, y, width, f.Height), sf2)
        y += f.Height

        ' Keeps the first rule below the logo even when the company text lines are shorter than
        ' it.
        If y < logoheight + 10 Then y = logoheight + 10
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 1

        ' Remembered so that the page number can be drawn at the right of this line once the
        ' page's rows are done.
        pageNoY = y
        e.Graphics.DrawString(Now.ToShortDateString, f, Brushes.Black, x, y)
        e.Graphics.DrawString(Now.ToShortTimeString, f, Brushes.Black, x, y + f.GetHeight(e.Graphics))
        e.Graphics.DrawString(mHeading, fh, Brushes.Black, New RectangleF(x, y, width, fh.GetHeight(e.Graphics)), sf2)
        If fh.Height > f.Height * 2 Then
            y += fh.GetHeight(e.Graphics) + 10
        Else
            y += f.GetHeight(e.Graphics) * 2 + 10
        End If
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 5

        e.Graphics.DrawString("Faktura", fb, Brushes.Black, New RectangleF(x, y, 70, f.Height), sf)
        e.Graphics.DrawString("Ordre", fb, Brushes.Black, New RectangleF(x + 80, y, 70, f.Height), sf)
        e.Graphics.DrawString("Kunde", fb, Brushes.Black, New RectangleF(x + 160, y, 200, f.Height))
        e.Graphics.DrawString("Eks mva", fb, Brushes.Black, New RectangleF(x + 540, y, 100, f.Height), sf)
        e.Graphics.DrawString("Ink mva", fb, Brushes.Black, New RectangleF(x + 650, y, 100, f.Height), sf)
        y += fb.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 5

        ' Rows continue until one would pass within 15 units of the bottom margin; the rest goes
        ' to the next page, continuing from mCurrentPos.
        Do While mCurrentPos < mOrdersToDo.Count
            If y + 15 < height Then
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).InvoiceNo, f, Brushes.Black, New RectangleF(x, y, 70, f.Height), sf)
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).Id, f, Brushes.Black, New RectangleF(x + 80, y, 70, f.Height), sf)
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).GetCustomer.Name, f, Brushes.Black, New RectangleF(x + 160, y, 300, f.Height))
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).NetAmount.ToString("n"), f, Brushes.Black, New RectangleF(x + 540, y, 100, f.Height), sf)
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).Amount.ToString("n"), f, Brushes.Black, New RectangleF(x + 650, y, 100, f.Height), sf)
                y += f.Height
                mNetTotal += mOrdersToDo(mCurrentPos).NetAmount
                mTotal += mOrdersToDo(mCurrentPos).Amount
                mCurrentPos += 1
            Else
                Exit Do
            End If
        Loop
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 5
        ' Totals are printed only on the page that prints the last order, using the sums collected
        ' over all pages.
        If mCurrentPos >= mOrdersToDo.Count Then
            e.Graphics.DrawString("Totalt", fb, Brushes.Black, New RectangleF(x, y, 490, fb.Height), sf)
            e.Graphics.DrawString(mNetTotal.ToString("n"), fb, Brushes.Black, New RectangleF(x + 540, y, 100, fb.Height), sf)
            e.Graphics.DrawString(mTotal.ToString("n"), fb, Brushes.Black, New RectangleF(x + 650, y, 100, fb.Height), sf)
            y += f.Height
            e.HasMorePages = False
        Else
            e.HasMorePages = True
        End If

        ' The page count is known only on the last page, so earlier pages show "Side n" and the
        ' last shows "Side n av n".
        mCurrentPageNo += 1
        If e.HasMorePages Then
            e.Graphics.DrawString("Side " & mCurrentPageNo, f, Brushes.Black, New RectangleF(width - 150, pageNoY, 150, f.Height), sf)
        Else
            e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, f, Brushes.Black, New RectangleF(width - 150, pageNoY, 150, f.Height), sf)
        End If

    End Sub

    ''' <summary>
    ''' True while a background run holds the lock and is building or exporting its journal.
    ''' </summary>
    Public Shared ReadOnly Property AutoJournalRunning As Boolean
        Get
            Return mAutoJournalRunning
        End Get
    End Property
    Public Shared ReadOnly Property AutoJournalLastStatus As String
        Get
            Return mAutoJournalLastStatus
        End Get
    End Property
    Public ReadOnly Property MessageIcon As MessageBoxIcon
        Get
            Return mMessageIcon
        End Get
    End Property
    Public ReadOnly Property Message As String
        Get
            Return mMessage
        End Get
    End Property
    Public ReadOnly Property HelpUrl As String
        Get
            Return mHelpUrl
        End Get
    End Property
    ''' <summary>
    ''' For a new journal this is the number reserved by the date-based calculation, and for a copy
    ''' the number given.
    ''' </summary>
    Public ReadOnly Property JournalNo As Integer
        Get
            Return mJournalNo
        End Get
    End Property


End Class
