' Turns invoiced orders into ledger vouchers, then prints, previews, mails or exports them. Three
' public CalculateVouchers overloads pick the orders: by an existing journal number, by an
' invoice-date range, or as a new journal of unjournaled orders up to a date. All three feed the
' private CalculateVouchers(Specified), which rebuilds mVouchers from mOrdersToDo. Only the
' new-journal path reserves a number and sets mMustVerify, so the caller must then call PrintOK to
' save the orders or PrintNotOk to release the number. Shared members run that path unattended on
' one BackgroundWorker, guarded by a lock. The print handlers keep row position, totals and page
' number in fields across PrintPage calls, and OnBeginPrint and GetPdf reset them.
Imports System.ComponentModel
Imports System.IO
Imports PELLANOR

Public Class PrintInvoiceJournal
    ''' <summary>
    ''' Raised by the private CalculateVouchers with progress text for each order in both passes;
    ''' DoAutoJournal copies each value into the shared status string.
    ''' </summary>
    Public Event StatusChanged(Status As String)
    ''' <summary>
    ''' Rebuilt on every private CalculateVouchers call, which clears it first and sorts it at the
    ''' end. The A4 print, the e-mail PDFs and the electronic voucher export all read it, so they
    ''' only make sense after a calculation.
    ''' </summary>
    Private mVouchers As New List(Of Voucher)
    ''' <summary>
    ''' Set by the journal-number overload or reserved by the new-journal overload. The date-range
    ''' overload leaves it unchanged, so unspecified vouchers there take whatever value was already
    ''' in it.
    ''' </summary>
    Private mJournalNo As Integer
    ''' <summary>
    ''' True only after the new-journal overload has reserved a number. PrintOK and PrintNotOk do
    ''' nothing unless it is set, so copies and date ranges never save orders or release numbers.
    ''' </summary>
    Private mMustVerify As Boolean
    ''' <summary>
    ''' Index of the next order to print. It survives between PrintPage calls so each page continues
    ''' where the previous one stopped.
    ''' </summary>
    Private mCurrentPos As Integer
    Private mSetup As Setup
    Private mSetupFactoring As SetupFactoring
    ''' <summary>
    ''' Orders chosen by the last CalculateVouchers overload. Its sort order decides the sequence of
    ''' customer vouchers and printed rows, and the export and sending methods receive the same
    ''' list.
    ''' </summary>
    Private mOrdersToDo As SmartList(Of Order)
    Private mPrintDocument As Printing.PrintDocument
    Private mDebitTotal As Decimal
    Private mCreditTotal As Decimal
    ''' <summary>
    ''' Running net and gross sums of the rows printed so far. They carry across pages and are only
    ''' printed as totals on the last page.
    ''' </summary>
    Private mNetTotal As Decimal
    Private mTotal As Decimal
    ''' <summary>
    ''' Counts pages in the current print run; the last page prints it as both the page number and
    ''' the page count.
    ''' </summary>
    Private mCurrentPageNo As Integer
    ''' <summary>
    ''' Built by each public CalculateVouchers overload, with "Spesifisert " in front when vouchers
    ''' are specified per invoice. It is used as the title on every printed or PDF page.
    ''' </summary>
    Private mHeading As String
    ''' <summary>
    ''' Message, HelpUrl and MessageIcon report the outcome of the last Generate* call. A call that
    ''' returns False may leave an older message text in place, so callers check the return value
    ''' before reading them.
    ''' </summary>
    Private mMessage As String
    Private mHelpUrl As String
    Private mMessageIcon As MessageBoxIcon
    ''' <summary>
    ''' These shared fields are process-wide. One worker is created per process, and the running
    ''' flag and last status describe the single automatic journal run.
    ''' </summary>
    Private Shared mAutoJournalRunning As Boolean
    Private Shared mAutoJournalLastStatus As String
    Private Shared mWorker As BackgroundWorker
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
    Public ReadOnly Property JournalNo As Integer
        Get
            Return mJournalNo
        End Get
    End Property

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

    ''' <summary>
    ''' Creates the worker once and attaches its handlers the first time. A later call while a run
    ''' is still busy is ignored instead of starting a second run.
    ''' </summary>
    Public Shared Sub RunJournalAsync()
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker()
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf bw_DoWork
            AddHandler mWorker.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        End If
        If mWorker.IsBusy <> True Then
            ' Start the asynchronous operation.
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Only requests cancellation. DoAutoJournal notices it at the top of its lock loop and every
    ''' two seconds while waiting for the lock, but not once the journal itself has started.
    ''' </summary>
    Public Shared Sub CancelAsyncJournal()
        If mWorker IsNot Nothing Then
            If mWorker.WorkerSupportsCancellation Then
                ' Cancel the asynchronous operation.
                mWorker.CancelAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chooses the last invoice date to include. Daily takes yesterday. Weekly subtracts Weekday
    ''' with Monday as day 1, so a Wednesday (3) goes back three days to Sunday. Monthly subtracts
    ''' the day of the month, so the 15th goes back 15 days to the last day of the previous month.
    ''' The time of day is dropped later, because the selection uses the date part only.
    ''' </summary>
    Private Shared Sub bw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Select Case SetupUI.GetInvoiceJournalType()
            Case JournalType.Manual
                e.Result = New FunctionResult(Result.None, String.Empty)
            Case JournalType.Daily
                e.Result = DoAutoJournal(Now.AddDays(-1), sender, e)
            Case JournalType.Weekly
                e.Result = DoAutoJournal(Now.AddDays(-Weekday(Now, FirstDayOfWeek.Monday)), sender, e)
            Case JournalType.Monthly
                e.Result = DoAutoJournal(Now.AddDays(-Now.Day), sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' A cancelled run sends nothing. An exception sends an admin e-mail with its message, plus the
    ''' inner message in brackets, and reports the error. Otherwise an e-mail goes out for success,
    ''' notifications or warnings, and none goes out for the Nothing result.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If e.Cancelled Then
        ElseIf e.Error IsNot Nothing Then
            SetupUI.SendAdminEmail("Automatisk fakturajournal feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, e.Error.Message & If(e.Error.InnerException IsNot Nothing, vbCrLf & vbCrLf & "(" & e.Error.InnerException.Message & ")", String.Empty))
            Licence.ReportError(e.Error)
        Else
            Dim jobResult As FunctionResult = e.Result
            Select Case jobResult.Result
                Case Result.None
                Case Result.Success, Result.SuccessWithNotifications
                    SetupUI.SendAdminEmail("Automatisk fakturajournal OK for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk fakturajournal er kjørt")
                Case Result.SuccessWithWarnings
                    SetupUI.SendAdminEmail("Automatisk fakturajournal utført med advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk fakturajournal er kjørt, men med advarsler:" & vbCrLf & jobResult.Message)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Tries to take the shared auto-job lock and runs the journal once it has it. While the lock
    ''' is held elsewhere, it waits 15 × 2 s = 30 s per round and gives up after 300 s in total; any
    ''' other lock result also gives up. The Using block disposes the lock on every pass through the
    ''' loop and on every return.
    ''' </summary>
    Private Shared Function DoAutoJournal(dt As Date, sender As Object, e As DoWorkEventArgs) As FunctionResult
        Dim bw As BackgroundWorker = DirectCast(sender, System.ComponentModel.BackgroundWorker)
        Dim startTime As DateTime = Now

        While True
            If bw.CancellationPending Then
                e.Cancel = True
                Return New FunctionResult(Result.None, String.Empty)
            End If
            Using l As New Lock(LockObjectType.AutoJob, 0, My.User.Name, 60)
                Select Case l.Lock
                    Case LockResult.Success
                        ' The flag and status are written from the worker thread and read through
                        ' the shared properties; the Finally below clears the flag on every way
                        ' out of this block.
                        mAutoJournalRunning = True
                        mAutoJournalLastStatus = "Starter autojournal"
                        Try
                            Dim pijl As New PrintInvoiceJournal
                            AddHandler pijl.StatusChanged, Sub(status) mAutoJournalLastStatus = status
                            Try
                                If pijl.mSetup Is Nothing Then pijl.mSetup = New Setup
                                ' Specification per invoice is forced when either the setup asks
                                ' for it or the accounting journal type requires it. A False
                                ' result means no unjournaled orders were found, so no number was
                                ' reserved and the run ends with the Nothing result.
                                If pijl.CalculateVouchers(dt, SetupUI.GetInvoiceJournalSpecified OrElse ElectronicVouchers.MustSpecifyEachInvoice(pijl.mSetup.AccountingJournalType)) = False Then
                                    Return New FunctionResult(Result.None, String.Empty)
                                End If
                            Catch ex As Exception
                                ' A failed calculation releases the journal number that may
                                ' already have been reserved; the orders' in-memory journal
                                ' numbers are never saved.
                                pijl.PrintNotOk()
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal feilet: " & ex.ToString, Nothing, 0, True)
                                Throw
                            End Try
                            Try
                                mAutoJournalLastStatus = String.Format("Oppdaterer ordre med journalnummer ({0} stk)", pijl.mOrdersToDo.Count)
                                ' The orders are saved with their new journal number before
                                ' anything is sent. A failure in any sending step below therefore
                                ' cannot undo the journal; it can only add a warning.
                                pijl.PrintOK()
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal godkjent", Nothing, 0, True)
                            Catch ex As Exception
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal feilet ved lagring av ordrene: " & ex.ToString, Nothing, 0, True)
                                ' Wrapped as a WarningException with the original as inner
                                ' exception, so the completion handler's admin e-mail carries both
                                ' messages.
                                Throw New WarningException("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", ex)
                            End Try

                            Dim warnings As New List(Of String)

                            'Send electronic vouchers
                            mAutoJournalLastStatus = "Sender elektroniske bilag"
                            ' Each step counts as a warning only when it returns True and leaves a
                            ' Warning icon; Information results, such as no vouchers to send, are
                            ' not collected. Only the voucher export contributes a help link.
                            If pijl.GenerateElectronicVouchers AndAlso pijl.MessageIcon = MessageBoxIcon.Warning Then
                                warnings.Add(pijl.Message)
                                If Not String.IsNullOrWhiteSpace(pijl.HelpUrl) Then warnings.Add("Link: " & pijl.HelpUrl)
                            End If

                            'Send to credit management
                            mAutoJournalLastStatus = "Sender til kredittadministrasjon"
                            If pijl.GenerateElectronicReminders AndAlso pijl.MessageIcon = MessageBoxIcon.Warning Then
                                warnings.Add(pijl.Message)
                            End If

                            'Send to factoring
                            mAutoJournalLastStatus = "Sender til factoring"
                            If pijl.GenerateElectronicFactoring AndAlso pijl.mMessageIcon = MessageBoxIcon.Warning Then
                                warnings.Add(pijl.Message)
                            End If

                            'Generate direct debit file
                            mAutoJournalLastStatus = "Genererer fil for Avtalegiro"
                            If pijl.GenerateDirectDebitFile AndAlso pijl.mMessageIcon = MessageBoxIcon.Warning Then
                                warnings.Add(pijl.Message)
                            End If

                            mAutoJournalLastStatus = "Ferdig"

                            ' All warnings are joined with line breaks into one message, and the
                            ' completion handler puts that message in the admin e-mail.
                            If warnings.Count = 0 Then
                                Return New FunctionResult(Result.Success, String.Empty)
                            Else
                                Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk fakturajournal advarsler: " & vbCrLf & String.Join(vbCrLf, warnings.ToArray), Nothing, 0, True)
                                Return New FunctionResult(Result.SuccessWithWarnings, String.Join(vbCrLf, warnings.ToArray))
                            End If


                        Catch ex As Exception
                            Throw
                        Finally
                            ' Cleared on the return and on any exception, so AutoJournalRunning
                            ' never stays True after a run ends.
                            mAutoJournalRunning = False
                        End Try
                        Exit While
                    Case LockResult.AlreadyLocked
                        ' For example, after 290 s still locked, it waits another 30 s round and
                        ' then checks again; past 300 s it returns the Nothing result, and no
                        ' e-mail is sent.
                        If Now.Subtract(startTime).TotalSeconds < 300 Then
                            For index = 1 To 15
                                If bw.CancellationPending Then
                                    e.Cancel = True
                                    Return New FunctionResult(Result.None, String.Empty)
                                End If
                                Threading.Thread.Sleep(2000)
                            Next
                            Continue While
                        Else
                            Return New FunctionResult(Result.None, String.Empty)
                        End If
                    Case Else
                        Return New FunctionResult(Result.None, String.Empty)
                End Select
            End Using
        End While

    End Function

    ''' <summary>
    ''' Call after a new-journal calculation has failed or been rejected. It hands the reserved
    ''' number back through Setup.ReleaseInvoiceJournalNo and leaves the order changes unsaved.
    ''' </summary>
    Public Sub PrintNotOk()
        If mMustVerify Then
            Setup.ReleaseInvoiceJournalNo(mJournalNo)
        End If
    End Sub

    ''' <summary>
    ''' Commits the journal numbers that the private CalculateVouchers set on unjournaled orders,
    ''' through the list's AcceptChanges. Copies and date ranges are never saved.
    ''' </summary>
    Public Sub PrintOK()
        If mMustVerify Then
            mOrdersToDo.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds an existing journal for reprinting. It selects orders of type 2 that already carry
    ''' this journal number, sorted by invoice number, and logs the run as a copy ("Kopi").
    ''' </summary>
    Public Sub CalculateVouchers(InvoiceJournalNo As Integer, Specified As Boolean)
        mJournalNo = InvoiceJournalNo
        mMustVerify = False

        mHeading = "Fakturajournal " & mJournalNo
        If Specified Then mHeading = "Spesifisert " & mHeading
        mOrdersToDo = New SmartList(Of Order)("ordertype=2 and AccountingJournalNo=" & mJournalNo)
        mOrdersToDo.ApplySort(System.ComponentModel.TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceNo", True), ListSortDirection.Ascending)

        CalculateVouchers(Specified)

        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading, Nothing, 0, True)

    End Sub

    ''' <summary>
    ''' Reprints every journaled order whose invoice date falls in the range, whatever its journal
    ''' number. The upper bound is the start of the day after ToDate, so all of ToDate is included;
    ''' for example, ToDate at 14:00 on the 31st still takes invoices from late that evening.
    ''' </summary>
    Public Sub CalculateVouchers(FromDate As Date, ToDate As Date, Specified As Boolean)
        mMustVerify = False

        mHeading = "Fakturajournal fra " & FromDate.ToShortDateString & " til " & ToDate.ToShortDateString
        If Specified Then mHeading = "Spesifisert " & mHeading
        mOrdersToDo = New SmartList(Of Order)("ordertype=2 and AccountingJournalNo<>0 and InvoiceDate>='" & FromDate.Date.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "' and InvoiceDate<'" & ToDate.Date.AddDays(1).ToString("s") & "'")
        mOrdersToDo.ApplySort(System.ComponentModel.TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceNo", True), ListSortDirection.Ascending)

        CalculateVouchers(Specified)

        Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading, Nothing, 0, True)
    End Sub

    ''' <summary>
    ''' Starts a new journal from invoiced orders with no journal number, dated up to and including
    ''' IncludingDate. With no such orders it returns False before reserving a number, so there is
    ''' nothing to release.
    ''' </summary>
    Public Function CalculateVouchers(IncludingDate As Date, Specified As Boolean) As Boolean
        mOrdersToDo = New SmartList(Of Order)("ordertype=2 and InvoiceNo>0 and (AccountingJournalNo is null or AccountingJournalNo=0) and InvoiceDate<'" & IncludingDate.Date.AddDays(1).ToString("s") & "'")

        If mOrdersToDo.Count > 0 Then
            mMustVerify = True
            ' The number is reserved here, before any calculation, which is why a later failure
            ' must go through PrintNotOk.
            mJournalNo = Setup.GetNextInvoiceJournalNo
            mHeading = "Fakturajournal " & mJournalNo
            If Specified Then mHeading = "Spesifisert " & mHeading

            Log.WriteLog(LogTypeEnum.InvoiceJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, mHeading, Nothing, 0, True)

            Dim property1 As PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceDate", True)
            mOrdersToDo.ApplySort(property1, ListSortDirection.Ascending)

            'Make sure that only same year is included
            mOrdersToDo.SetFilter({New FilterExpression(FilterOperation.[Nothing], property1, "<" & New Date(mOrdersToDo(0).InvoiceDate.GetValueOrDefault(Now).Year + 1, 1, 1).ToString("yyyy-MM-dd"))})
            ' Re-sorted by invoice number, then Id, so orders that share a group invoice number
            ' sit next to each other and ties come out in a fixed order.
            mOrdersToDo.ApplySort(New ListSortDescriptionCollection(New ListSortDescription() {New ListSortDescription(System.ComponentModel.TypeDescriptor.GetProperties(GetType(Order)).Find("InvoiceNo", True), ListSortDirection.Ascending), New ListSortDescription(System.ComponentModel.TypeDescriptor.GetProperties(GetType(Order)).Find("Id", True), System.ComponentModel.ListSortDirection.Ascending)}))
            CalculateVouchers(Specified)

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Works in two passes over mOrdersToDo. The first pass adds one customer voucher per order,
    ''' plus the invoice fee and its VAT, and collects rounding differences into one rounding
    ''' voucher. The second pass adds the sales vouchers built from every order line. Any missing
    ''' account throws a WarningException that aborts the whole calculation.
    ''' </summary>
    Private Sub CalculateVouchers(Specified As Boolean)
        If mSetup Is Nothing Then mSetup = New Setup
        If mSetupFactoring Is Nothing Then mSetupFactoring = New SetupFactoring

        mVouchers.Clear()

        ' Sums the sub-cent parts of the order amounts: 100.004 adds 0.004. Three such orders give
        ' 0.012, which rounds to 0.01, so a rounding voucher of 0.012 is posted.
        Dim roundVoucherAmount As Decimal
        Dim currentVoucher As New Voucher(VoucherOriginEnum.InvoiceJournal)
        ' Latest invoice date seen, used as the rounding voucher's date; orders without a date
        ' never replace it.
        Dim lastDate As Date

        Dim vatInvoiceFee As New Vat(mSetup.InvoiceFeeVatID)

        For o As Integer = 0 To mOrdersToDo.Count - 1
            RaiseEvent StatusChanged(String.Format("Beregner bilag - Kundeføringer for ordre {0} av {1}", o + 1, mOrdersToDo.Count))
            ' Only unjournaled orders get the number, and only in memory; PrintOK saves it. In the
            ' copy and date-range overloads every order already has a number, so nothing changes.
            If mOrdersToDo(o).AccountingJournalNo = 0 Then mOrdersToDo(o).SetAccountingJournalNo(mJournalNo)

            If mOrdersToDo(o).InvoiceDate > lastDate Then lastDate = mOrdersToDo(o).InvoiceDate

            ' The customer voucher always carries the invoice number and invoice date, whether or
            ' not the journal is specified, and holds the order's full amount.
            currentVoucher = New Voucher(VoucherOriginEnum.InvoiceJournal)
            currentVoucher.VoucherNo = mOrdersToDo(o).InvoiceNo
            currentVoucher.VoucherDate = mOrdersToDo(o).InvoiceDate
            currentVoucher.Description = "Faktura ALTALIO"
            currentVoucher.Amount = mOrdersToDo(o).Amount

            ' A non-zero exchange rate marks a foreign-currency order, so the voucher also carries
            ' the currency code and the amount converted by the order.
            If mOrdersToDo(o).ExchangeRate <> 0 Then
                currentVoucher.Currency = mOrdersToDo(o).CurrencyISO
                currentVoucher.CurrencyAmount = mOrdersToDo(o).GetCurrencyValue(mOrdersToDo(o).Amount)
            End If

            roundVoucherAmount += currentVoucher.Amount - Decimal.Round(currentVoucher.Amount, 2, MidpointRounding.AwayFromZero)

            ' Internal customers are posted to their internal account and department as a
            ' cash/bank/other account, without due date or KID.
            If mOrdersToDo(o).GetCustomer.InternalAccount <> 0 Then 'Internal transfer
                currentVoucher.Account = mOrdersToDo(o).GetCustomer.InternalAccount
                currentVoucher.Department = mOrdersToDo(o).GetCustomer.InternalDepartment.DepartmentNo
                currentVoucher.AccountType = AccountTypeEnum.CashBankOther
            Else
                ' Factoring orders are posted to the factoring company's customer number when one
                ' is configured. The customer record is attached only if a customer with that
                ' number is found (ID > 0).
                If mOrdersToDo(o).Factoring AndAlso mSetupFactoring.CustomerNo > 0 Then
                    currentVoucher.Account = mSetupFactoring.CustomerNo
                    Dim fact As New Customer
                    fact.CustomerNo = currentVoucher.Account
                    If fact.ID > 0 Then currentVoucher.Customer = fact
                Else
                    currentVoucher.Account = mOrdersToDo(o).GetCustomer.CustomerNo
                    currentVoucher.Customer = mOrdersToDo(o).GetCustomer
                End If
                ' The department comes from the setup's own department, else its standard
                ' department, and is only set when PostDepartment is on.
                If mSetup.PostDepartment Then
                    If mSetup.Department.ID > 0 Then
                        currentVoucher.Department = mSetup.Department.DepartmentNo
                    ElseIf mSetup.StandardDepartment.ID > 0 Then
                        currentVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                    End If
                End If
                currentVoucher.AccountType = AccountTypeEnum.Customer
                currentVoucher.DueDate = mOrdersToDo(o).DueDate
                currentVoucher.KidCode = mOrdersToDo(o).KidCode
            End If

            ' For a group invoice without its own KID, the KID is taken from any other order with
            ' the same invoice number; the last non-empty one wins. Group vouchers then go through
            ' Voucher.AddVoucher, while ordinary ones are appended as separate entries.
            If mOrdersToDo(o).GroupInvoice Then
                If mOrdersToDo(o).KidCode = String.Empty Then
                    For i As Integer = 0 To mOrdersToDo.Count - 1
                        If mOrdersToDo(o).InvoiceNo = mOrdersToDo(i).InvoiceNo Then
                            If mOrdersToDo(i).KidCode <> String.Empty Then currentVoucher.KidCode = mOrdersToDo(i).KidCode
                        End If
                    Next
                End If
                Voucher.AddVoucher(currentVoucher, mVouchers)
            Else
                mVouchers.Add(currentVoucher)
            End If

            ' The invoice fee is credited as a negative amount. A fee of 50 at 25 % VAT gives
            ' Amount −50 and VatAmount −12.5, followed by a separate VAT voucher of −12.5.
            If mOrdersToDo(o).InvoiceFeeAmount <> 0 Then
                currentVoucher = New Voucher(VoucherOriginEnum.InvoiceJournal)
                If Specified Then
                    currentVoucher.VoucherNo = mOrdersToDo(o).InvoiceNo
                    currentVoucher.VoucherDate = mOrdersToDo(o).InvoiceDate
                Else
                    currentVoucher.VoucherNo = mJournalNo
                    currentVoucher.VoucherDate = New Date(mOrdersToDo(o).InvoiceDate.Value.Year, mOrdersToDo(o).InvoiceDate.Value.Month, Date.DaysInMonth(mOrdersToDo(o).InvoiceDate.Value.Year, mOrdersToDo(o).InvoiceDate.Value.Month))
                End If
                currentVoucher.Department = mOrdersToDo(o).Department.DepartmentNo
                currentVoucher.Project = mOrdersToDo(o).Project.ProjectNo
                currentVoucher.Description = "FaktJour.ALTALIO"
                currentVoucher.Amount = -mOrdersToDo(o).InvoiceFeeAmount
                currentVoucher.VatAmount = -mOrdersToDo(o).InvoiceFeeAmount * mOrdersToDo(o).InvoiceFeeVat / 100
                ' Fees with VAT use the fee account and the setup's fee VAT rate, with code 1 when
                ' that rate has no ID. VAT-free fees use the VAT-free fee account. The VAT amount
                ' itself comes from the order's own fee rate, not from the setup's rate.
                If mOrdersToDo(o).InvoiceFeeVat <> 0 Then
                    currentVoucher.Account = mSetup.InvoiceFeeAccount
                    currentVoucher.VatCode = vatInvoiceFee.ID
                    currentVoucher.VatPercentage = vatInvoiceFee.Percentage
                    If currentVoucher.VatCode = 0 Then
                        currentVoucher.VatCode = 1
                    End If
                Else
                    currentVoucher.Account = mSetup.InvoiceFeeFreeAccount
                End If
                If currentVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for fakturagebyr, fakturagebyr kontoen var 0 (Sjekk oppsett)")
                Voucher.AddVoucher(currentVoucher, mVouchers)

                ' The fee's VAT goes to the sales account of the setup's fee VAT rate, with
                ' VatCode −1. It also carries the order's accounting object, which the fee voucher
                ' itself does not.
                If mOrdersToDo(o).InvoiceFeeVat <> 0 Then
                    currentVoucher = New Voucher(VoucherOriginEnum.InvoiceJournal)
                    If Specified Then
                        currentVoucher.VoucherNo = mOrdersToDo(o).InvoiceNo
                        currentVoucher.VoucherDate = mOrdersToDo(o).InvoiceDate
                    Else
                        currentVoucher.VoucherNo = mJournalNo
                        currentVoucher.VoucherDate = New Date(mOrdersToDo(o).InvoiceDate.Value.Year, mOrdersToDo(o).InvoiceDate.Value.Month, Date.DaysInMonth(mOrdersToDo(o).InvoiceDate.Value.Year, mOrdersToDo(o).InvoiceDate.Value.Month))
                    End If
                    currentVoucher.Department = mOrdersToDo(o).Department.DepartmentNo
                    currentVoucher.Project = mOrdersToDo(o).Project.ProjectNo
                    currentVoucher.AcObject = mOrdersToDo(o).AcObject.AcObjectNo
                    currentVoucher.Description = "FaktJour.ALTALIO"
                    currentVoucher.Amount = -mOrdersToDo(o).InvoiceFeeAmount * mOrdersToDo(o).InvoiceFeeVat / 100
                    currentVoucher.Account = vatInvoiceFee.AccountSale
                    currentVoucher.VatCode = -1
                    If currentVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for mva på fakturabegyret, kontoen på mvasatsen var 0 (Sjekk mva satsene)")
                    Voucher.AddVoucher(currentVoucher, mVouchers)
                End If
            End If
        Next

        ' The check uses the rounded sum, so differences that net to less than half a cent post
        ' nothing. When it does post, it posts the raw sum to the rounding account under the
        ' journal number.
        If Decimal.Round(roundVoucherAmount, 2, MidpointRounding.AwayFromZero) <> 0 Then
            currentVoucher = New Voucher(VoucherOriginEnum.InvoiceJournal)

            currentVoucher.VoucherNo = mJournalNo
            currentVoucher.VoucherDate = lastDate
            currentVoucher.Description = "FaktJour.ALTALIO"
            currentVoucher.Amount = roundVoucherAmount
            If mSetup.PostDepartment Then
                If mSetup.Department.ID > 0 Then
                    currentVoucher.Department = mSetup.Department.DepartmentNo
                ElseIf mSetup.StandardDepartment.ID > 0 Then
                    currentVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                End If
            End If
            currentVoucher.Account = mSetup.RoundingAccount
            currentVoucher.AccountType = AccountTypeEnum.CashBankOther
            If currentVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
            Voucher.AddVoucher(currentVoucher, mVouchers)
        End If

        ' Sales vouchers come from Voucher.CalculateVouchersFromOrderLines for every line. They
        ' follow the same numbering and dating rule as the fee vouchers and pass the rounding
        ' account on.
        For o As Integer = 0 To mOrdersToDo.Count - 1
            RaiseEvent StatusChanged(String.Format("Beregner bilag - Salgsføringer for ordre {0} av {1}", o + 1, mOrdersToDo.Count))
            For Each ol As OrderLine In mOrdersToDo(o).OrderLines
                If Specified Then
                    Voucher.CalculateVouchersFromOrderLines(ol, mOrdersToDo(o), mOrdersToDo(o).InvoiceNo, mOrdersToDo(o).InvoiceDate, mVouchers, "FaktJour.ALTALIO", mSetup.RoundingAccount, VoucherOriginEnum.InvoiceJournal)
                Else
                    Voucher.CalculateVouchersFromOrderLines(ol, mOrdersToDo(o), mJournalNo, New Date(mOrdersToDo(o).InvoiceDate.Value.Year, mOrdersToDo(o).InvoiceDate.Value.Month, Date.DaysInMonth(mOrdersToDo(o).InvoiceDate.Value.Year, mOrdersToDo(o).InvoiceDate.Value.Month)), mVouchers, "FaktJour.ALTALIO", mSetup.RoundingAccount, VoucherOriginEnum.InvoiceJournal)
                End If
            Next
        Next

        ' Uses Voucher's own comparison, so the final list no longer follows the order loop.
        mVouchers.Sort()

        RaiseEvent StatusChanged("Ferdig med beregning...")
    End Sub

    ''' <summary>
    ''' Prints or previews the voucher list, not the invoice specification; it needs a prior
    ''' CalculateVouchers call to have anything to show.
    ''' </summary>
    Public Sub PrintVouchersA4(ByVal printer As String, Optional ByVal preview As Boolean = False)
        If preview Then
            Voucher.PreviewVouchersA4(printer, mVouchers, mHeading)
        Else
            Voucher.PrintVouchersA4(printer, mVouchers, mHeading)
        End If
    End Sub

    ''' <summary>
    ''' Writes two PDFs to temporary files: the voucher list ("Hovedbok") and the invoice
    ''' specification from GetPdf. It attaches both to a mail the user completes in the mail client
    ''' through SimpleMapi, then deletes both files once sending returns.
    ''' </summary>
    Public Sub Email()
        Dim fiInvJour(1) As PELLANOR.SimpleMapi.FileInfo
        Dim invJourTempFilePath As String = IO.Path.GetTempFileName
        Dim invJourTempFilePath2 As String = IO.Path.GetTempFileName
        Dim pdf As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(String.Empty, mVouchers, mHeading)
        pdf.Save(invJourTempFilePath)

        fiInvJour(0).FileName = "Fakturajournal " & mJournalNo & " - Hovedbok.pdf"
        ' Any character not allowed in a file name is replaced with "_" so the attachment names
        ' stay valid.
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            fiInvJour(0).FileName = fiInvJour(0).FileName.Replace(c, "_")
        Next
        fiInvJour(0).PathName = invJourTempFilePath

        pdf = GetPdf(String.Empty)
        pdf.Save(invJourTempFilePath2)

        fiInvJour(1).FileName = "Fakturajournal " & mJournalNo & ".pdf"
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            fiInvJour(1).FileName = fiInvJour(1).FileName.Replace(c, "_")
        Next
        fiInvJour(1).PathName = invJourTempFilePath2

        If SimpleMapi.SendMail(String.Empty, String.Empty, "Fakturajournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er Fakturajournal " & mJournalNo & " fra " & Setup.SharedName, fiInvJour) = False Then
            ' A message box is skipped only for this error text, which treats the user cancelling
            ' the send as normal.
            If SimpleMapi.Error <> "Bruker avbrøt sending" Then MsgBox(SimpleMapi.Error)
        End If

        IO.File.Delete(invJourTempFilePath)
        IO.File.Delete(invJourTempFilePath2)
    End Sub

    ''' <summary>
    ''' Renders the invoice specification through a PreviewPrintController instead of a printer.
    ''' Each page image is then drawn full-page into a ComponentOne PDF, with paper size and
    ''' orientation taken from the settings OnBeginPrint forced. The PDF pages are therefore images,
    ''' and Nothing comes back when no page was produced.
    ''' </summary>
    Private Function GetPdf(printer As String) As C1.C1Pdf.C1PdfDocument
        mPrintDocument = New Printing.PrintDocument
        If mSetup Is Nothing Then mSetup = New Setup
        AddHandler mPrintDocument.PrintPage, AddressOf PrintInvoiceSpecification_PrintPage
        AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint

        ' The printer comes from the argument, else from the setup, else the system default. It
        ' still matters for a PDF, because the printer decides the paper sizes and margins used
        ' for the layout.
        If printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = printer
        ElseIf mSetup.Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
        End If
        If Not mPrintDocument.PrinterSettings.IsValid Then
            Throw New WarningException(mPrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
        End If

        mNetTotal = 0
        mTotal = 0
        mCurrentPos = 0
        mCurrentPageNo = 0
        Dim ppc As New Printing.PreviewPrintController
        mPrintDocument.PrintController = ppc

        mPrintDocument.Print()

        Dim pppi() As Printing.PreviewPageInfo = ppc.GetPreviewPageInfo()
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
    ''' Returns False only when no accounting journal type is configured. Every other outcome,
    ''' including export failures, returns True with Message and MessageIcon describing it. An empty
    ''' voucher list returns True with an Information icon.
    ''' </summary>
    Public Function GenerateElectronicVouchers() As Boolean
        'Send To bookkeeping program
        mHelpUrl = Nothing
        If mVouchers.Count > 0 Then
            If mSetup Is Nothing Then mSetup = New Setup
            If mSetup.AccountingJournalType > 0 Then
                Dim accountingJournalPath As String = String.Empty
                ' The target is "\IJ<journal no>.txt" under the path ObjectBase.IsNullOrEmpty
                ' picks from the configured and default paths. Without any path, or when the
                ' folder cannot be created, only the bare root-relative name is used.
                If ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) <> String.Empty Then
                    accountingJournalPath = ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) & "\IJ" & mJournalNo & ".txt"
                Else
                    accountingJournalPath = "\IJ" & mJournalNo & ".txt"
                End If

                Dim d As New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(accountingJournalPath))
                If d.Exists = False Then
                    'Try to create folder
                    Try
                        d.Create()
                    Catch ex As Exception
                        accountingJournalPath = "\IJ" & mJournalNo & ".txt"
                    End Try
                End If
                d = Nothing


                Dim files As List(Of String)
                Try
                    ' Three accounting journal types also receive the order list for the export:
                    ' one of them always, the other two only when PostVat is on. Every other type
                    ' gets Nothing.
                    If mSetup.AccountingJournalType = AccountingJournalTypeEnum.TripletexNewApi OrElse ((mSetup.AccountingJournalType = AccountingJournalTypeEnum.Tripletex OrElse mSetup.AccountingJournalType = AccountingJournalTypeEnum.TripletexApi) AndAlso mSetup.PostVat) Then
                        files = ElectronicVouchers.VouchersToDisk(accountingJournalPath, mVouchers, mSetup.AccountingJournalType, mJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo, mOrdersToDo, Nothing)
                    Else
                        files = ElectronicVouchers.VouchersToDisk(accountingJournalPath, mVouchers, mSetup.AccountingJournalType, mJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo, Nothing, Nothing)
                    End If
                Catch wex As WarningException
                    mMessage = "Feilmelding ved generering av elektroniske bilag for fakturajournal " & mJournalNo & "." & vbCrLf & "(" & wex.Message & ")"
                    mHelpUrl = wex.HelpUrl
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
                Catch ex As Exception
                    mMessage = "Feilmelding ved generering av elektroniske bilag for fakturajournal " & mJournalNo & "." & vbCrLf & "(" & ex.Message & ")"
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
                End Try

                mMessage = "Regnskapsfil er generert" & " (" & String.Join(", ", files) & ")"
                mMessageIcon = MessageBoxIcon.None

                ' With an accountant e-mail address set, the exported files and both PDFs are
                ' mailed. If building the PDFs fails, a warning is added and the mail is still
                ' sent with the attachments already collected.
                If mSetup.AccountantEmail <> String.Empty Then
                    Dim attachments As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)

                    For Each item As String In files
                        attachments.Add(PELLANOR.Email.MakeAttachment(item, Nothing))
                    Next
                    Try
                        Dim pdf As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(mSetup.Printer, mVouchers, mHeading)
                        Dim strm As New MemoryStream
                        pdf.Save(strm)
                        attachments.Add(PELLANOR.Email.MakeAttachment(strm.ToArray, "Fakturajournal " & mJournalNo & " - Hovedbok.pdf"))

                        pdf = GetPdf(mSetup.Printer)
                        strm = New MemoryStream
                        pdf.Save(strm)
                        attachments.Add(PELLANOR.Email.MakeAttachment(strm.ToArray, "Fakturajournal " & mJournalNo & ".pdf"))
                    Catch ex As Exception
                        mMessage &= vbCrLf & "Kunne ikke lage PDF for fakturajournal " & mJournalNo & " (" & ex.Message & ")."
                        mMessageIcon = MessageBoxIcon.Warning
                    End Try

                    Dim result2 As String = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, mSetup.AccountantEmail, String.Empty, String.Empty, "Fakturajournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er fakturajournal " & mJournalNo & " fra " & mSetup.Name & vbCrLf & vbCrLf & "Vedlagt er filer for import i regnskap samt pdf filer med spesifikasjon og regnskapsbunt." & vbCrLf & vbCrLf & String.Format(My.Resources.LocalizedStrings.AccountingJournalEmailFooter, mSetup.DitributorName, mSetup.DistributorPhone, mSetup.DistributorEmail), attachments.ToArray)
                    ' An empty or blank result from SendEmail means the mail was sent; any other
                    ' text is treated as the error and shown in the message.
                    If String.IsNullOrWhiteSpace(result2) Then
                        mMessage &= vbCrLf & "Regnskapsfil er sendt til " & mSetup.AccountantEmail
                    Else
                        mMessage &= vbCrLf & "Kunne ikke sende fakturajournal " & mJournalNo & " på mail. (" & result2 & ")"
                        mMessageIcon = MessageBoxIcon.Warning
                    End If
                End If

                Return True
            Else
                Return False
            End If
        Else
            mMessage = "Ingen bilag å sende"
            mMessageIcon = MessageBoxIcon.Information
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes the direct debit file and maps its result. Nothing and Success return False with no
    ''' icon. Notifications return True with Information, and warnings return True with Warning and
    ''' the returned message.
    ''' </summary>
    Public Function GenerateDirectDebitFile() As Boolean
        If mSetup Is Nothing Then mSetup = New Setup
        Dim res As FunctionResult = DirectDebit.WriteFile(mOrdersToDo, mSetup)

        Select Case res.Result
            Case Result.None
                mMessageIcon = MessageBoxIcon.None
                Return False
            Case Result.Success
                mMessageIcon = MessageBoxIcon.None
                Return False
            Case Result.SuccessWithNotifications
                mMessage = res.Message
                mMessageIcon = MessageBoxIcon.Information
                Return True
            Case Result.SuccessWithWarnings
                mMessage = res.Message
                mMessageIcon = MessageBoxIcon.Warning
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Sends factoring orders, mapping the result exactly as GenerateDirectDebitFile does; any
    ''' other result value returns False.
    ''' </summary>
    Public Function GenerateElectronicFactoring() As Boolean
        If mSetup Is Nothing Then mSetup = New Setup
        Dim res As FunctionResult = ElectronicReminders.SendToFactoring(mOrdersToDo, mSetup)
        Select Case res.Result
            Case Result.None
                mMessageIcon = MessageBoxIcon.None
                Return False
            Case Result.Success
                mMessageIcon = MessageBoxIcon.None
                Return False
            Case Result.SuccessWithNotifications
                mMessage = res.Message
                mMessageIcon = MessageBoxIcon.Information
                Return True
            Case Result.SuccessWithWarnings
                mMessage = res.Message
                mMessageIcon = MessageBoxIcon.Warning
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Electronic reminders run only when a reminder format is configured (ReminderFormat &gt; 0);
    ''' otherwise it returns False without touching the message fields.
    ''' </summary>
    Public Function GenerateElectronicReminders() As Boolean
        If mSetup Is Nothing Then mSetup = New Setup
        If mSetup.ReminderFormat > 0 Then
            Dim res As FunctionResult = ElectronicReminders.GenerateReminders(mOrdersToDo, mSetup)
            Select Case res.Result
                Case Result.None
                    mMessageIcon = MessageBoxIcon.None
                    Return False
                Case Result.Success
                    mMessageIcon = MessageBoxIcon.None
                    Return False
                Case Result.SuccessWithNotifications
                    mMessage = res.Message
                    mMessageIcon = MessageBoxIcon.Information
                    Return True
                Case Result.SuccessWithWarnings
                    mMessage = res.Message
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
            End Select
            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Prints the invoice specification, or shows it in a preview dialog. OnBeginPrint resets the
    ''' paging state at the start of each print run, so a print started from inside the preview
    ''' starts again from the first order.
    ''' </summary>
    Public Sub PrintInvoiceSpecification(ByVal Printer As String, Optional ByVal preview As Boolean = False)
        mPrintDocument = New Printing.PrintDocument
        If mSetup Is Nothing Then mSetup = New Setup
        AddHandler mPrintDocument.PrintPage, AddressOf PrintInvoiceSpecification_PrintPage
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
            Using vPrintPreviewDialog As New PrintPreviewDialog
                vPrintPreviewDialog.Document = mPrintDocument
                vPrintPreviewDialog.StartPosition = FormStartPosition.CenterScreen
                vPrintPreviewDialog.Height = My.Computer.Screen.WorkingArea.Height
                ' Uses A4's shape, 827 × 1169 hundredths of an inch. A working area 1040 high
                ' gives a width of about 736, capped at the screen width.
                vPrintPreviewDialog.Width = vPrintPreviewDialog.Height / 1169 * 827
                If vPrintPreviewDialog.Width > My.Computer.Screen.WorkingArea.Width Then vPrintPreviewDialog.Width = My.Computer.Screen.WorkingArea.Width
                vPrintPreviewDialog.Name = "Fakturaliste"
                vPrintPreviewDialog.PrintPreviewControl.Zoom = 1
                vPrintPreviewDialog.PrintPreviewControl.AutoZoom = True
                vPrintPreviewDialog.ShowDialog()
            End Using
        Else
            mPrintDocument.Print()
        End If
    End Sub

    ''' <summary>
    ''' Runs at the start of every print run, including preview rendering. It resets the row and
    ''' total state, then forces A4 portrait with 40-unit margins before any page is drawn.
    ''' </summary>
    Private Sub OnBeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        mNetTotal = 0
        mTotal = 0
        mCurrentPos = 0
        mCurrentPageNo = 0

        Dim printDocument As Printing.PrintDocument = CType(sender, Printing.PrintDocument)

        'Need to set the rawkind to A4 because the first good value it enumerate is 17 (A3)
        If printDocument.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
            'Retrieve A4 raw value from the list of available papers:
            For Each current_paper_size As Printing.PaperSize In printDocument.PrinterSettings.PaperSizes
                ' Takes the printer's own A4 entry when there is one. Only when none is found does
                ' it build a custom 827 × 1169 size marked with the A4 kind.
                If current_paper_size.Kind = Printing.PaperKind.A4 Then
                    printDocument.DefaultPageSettings.PaperSize = current_paper_size
                    Exit For
                End If
            Next
            If printDocument.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
                'A4 Definition if printer does not support it
                printDocument.DefaultPageSettings.PaperSize = New Printing.PaperSize("A4", 827, 1169)
                printDocument.DefaultPageSettings.PaperSize.RawKind = Printing.PaperKind.A4
            End If
        End If

        'Need to verify landscape because Kind=A4 and rawkind=A4 always lead to printing in landscape
        If printDocument.DefaultPageSettings.Landscape = True Then
            printDocument.DefaultPageSettings.Landscape = False
        End If

        ' Margins are in hundredths of an inch, so 40 is 0.4 inch on each side. OriginAtMargins
        ' makes coordinate 0,0 the top-left margin corner, so top starts at 0 and
        ' MarginBounds.Height is the usable height.
        printDocument.DefaultPageSettings.Margins = New Printing.Margins(40, 40, 40, 40)

        'Calculate from origin
        printDocument.OriginAtMargins = True
    End Sub

    ''' <summary>
    ''' Draws one page: the company header, the date, the heading and the column titles, then as
    ''' many order rows as fit. It advances mCurrentPos and the totals, and prints the totals and
    ''' page count only on the last page.
    ''' </summary>
    Private Sub PrintInvoiceSpecification_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        Dim printDocument As Printing.PrintDocument = DirectCast(sender, Printing.PrintDocument)
        ' In preview, drawing is shifted by the printer's hard margins so that preview pages,
        ' which GetPdf also uses, sit where they do on paper.
        If printDocument.PrintController.IsPreview Then e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)

        If mSetup Is Nothing Then mSetup = New Setup
        Dim logo As Image = mSetup.Logo
        Dim alignCenter As New StringFormat
        alignCenter.Alignment = StringAlignment.Center
        alignCenter.FormatFlags = StringFormatFlags.NoWrap
        Dim alignRight As New StringFormat
        alignRight.Alignment = StringAlignment.Far
        alignRight.FormatFlags = CType(0, StringFormatFlags)
        Dim headerFont As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
        Dim smallHeaderFont As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
        Dim bigHeaderFont As Font = PrintOrderDocument.GetFont("Calibri", 16, FontStyle.Regular, "Arial", 15)

        Dim top As Integer = 0
        Dim topD As Integer
        Dim leftOffset As Integer = 0
        Dim width As Integer = e.MarginBounds.Width
        Dim height As Single = e.MarginBounds.Height
        Dim logoHeight As Integer = 80

        ' The logo is scaled to 80 units high. If that makes it wider than 280, it is set to 260
        ' wide and the height is recalculated: a 600 × 100 logo gives 480, so it becomes 260 × 43.
        If Not logo Is Nothing Then
            Dim newWidth As Integer = logoHeight * logo.Width / logo.Height
            If newWidth > 280 Then
                newWidth = 260
                logoHeight = newWidth * logo.Height / logo.Width
            End If

            Dim leftOffsetLogo = 0
            e.Graphics.DrawImage(logo, New RectangleF(leftOffsetLogo, top, newWidth, logoHeight))
        End If

        'Draw contact information
        If String.IsNullOrEmpty(mSetup.Name2) Then
            e.Graphics.DrawString(mSetup.Name, headerFont, Brushes.Black, New RectangleF(leftOffset, top, width, headerFont.Height), alignCenter)
        Else
            e.Graphics.DrawString(mSetup.Name & ", " & mSetup.Name2, headerFont, Brushes.Black, New RectangleF(leftOffset, top, width, headerFont.Height), alignCenter)
        End If
        top += headerFont.Height
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, headerFont, Brushes.Black, New RectangleF(leftOffset, top, width, headerFont.Height), alignCenter)
        top += headerFont.Height
        Dim ContactInfo As List(Of String) = New List(Of String)
        If Not String.IsNullOrWhiteSpace(mSetup.Telephone) Then ContactInfo.Add("Tlf: " & mSetup.Telephone)
        If Not String.IsNullOrWhiteSpace(mSetup.CompanyEmail) Then ContactInfo.Add(mSetup.CompanyEmail)
        If ContactInfo.Count > 0 Then
            e.Graphics.DrawString(String.Join(" - ", ContactInfo.ToArray), headerFont, Brushes.Black, New RectangleF(leftOffset, top, width, headerFont.Height), alignCenter)
            top += headerFont.Height
        End If
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, headerFont, Brushes.Black, New RectangleF(leftOffset, top, width, headerFont.Height), alignCenter)
        top += headerFont.Height

        ' The separator goes below whichever is lower, the centred text block or the logo plus 10
        ' units.
        If logoHeight + 10 > top Then top = logoHeight + 10

        e.Graphics.DrawLine(Pens.Black, leftOffset, top, width, top)
        top += 1
        ' Remembers this line so the page number can be drawn at the top right, level with the
        ' date, once the page count is known.
        topD = top
        e.Graphics.DrawString(Now.ToShortDateString, headerFont, Brushes.Black, leftOffset, top)
        e.Graphics.DrawString(Now.ToShortTimeString, headerFont, Brushes.Black, leftOffset, top + headerFont.GetHeight(e.Graphics))
        e.Graphics.DrawString(mHeading, bigHeaderFont, Brushes.Black, New RectangleF(leftOffset, top, width, bigHeaderFont.GetHeight(e.Graphics)), alignCenter)
        If bigHeaderFont.Height > headerFont.Height * 2 Then
            top += bigHeaderFont.GetHeight(e.Graphics) + 10
        Else
            top += headerFont.GetHeight(e.Graphics) * 2 + 10
        End If
        e.Graphics.DrawLine(Pens.Black, leftOffset, top, width, top)
        top += 5

        e.Graphics.DrawString("Faktura", smallHeaderFont, Brushes.Black, New RectangleF(leftOffset, top, 70, headerFont.Height), alignRight)
        e.Graphics.DrawString("Ordre", smallHeaderFont, Brushes.Black, New RectangleF(leftOffset + 70 + 10, top, 70, headerFont.Height), alignRight)
        e.Graphics.DrawString("Kunde", smallHeaderFont, Brushes.Black, New RectangleF(leftOffset + 70 + 10 + 70 + 10, top, 200, headerFont.Height))
        e.Graphics.DrawString("Eks mva", smallHeaderFont, Brushes.Black, New RectangleF(leftOffset + 540, top, 100, headerFont.Height), alignRight)
        e.Graphics.DrawString("Ink mva", smallHeaderFont, Brushes.Black, New RectangleF(leftOffset + 650, top, 100, headerFont.Height), alignRight)
        top += smallHeaderFont.GetHeight(e.Graphics)

        e.Graphics.DrawLine(Pens.Black, leftOffset, top, width, top)
        top += 5

        ' A row is started only while top + 15 is still inside the usable height; the rest carry
        ' over to the next page through mCurrentPos.
        Do While mCurrentPos < mOrdersToDo.Count
            If top + 15 < height Then
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).InvoiceNo, headerFont, Brushes.Black, New RectangleF(leftOffset, top, 70, headerFont.Height), alignRight)
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).ID, headerFont, Brushes.Black, New RectangleF(leftOffset + 70 + 10, top, 70, headerFont.Height), alignRight)
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).GetCustomer.Name, headerFont, Brushes.Black, New RectangleF(leftOffset + 70 + 10 + 70 + 10, top, 300, headerFont.Height))
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).NetAmount.ToString("n"), headerFont, Brushes.Black, New RectangleF(leftOffset + 540, top, 100, headerFont.Height), alignRight)
                e.Graphics.DrawString(mOrdersToDo(mCurrentPos).Amount.ToString("n"), headerFont, Brushes.Black, New RectangleF(leftOffset + 650, top, 100, headerFont.Height), alignRight)
                top += headerFont.Height
                mNetTotal += mOrdersToDo(mCurrentPos).NetAmount
                mTotal += mOrdersToDo(mCurrentPos).Amount
                mCurrentPos += 1
            Else
                Exit Do
            End If
        Loop

        e.Graphics.DrawLine(Pens.Black, leftOffset, top, width, top)
        top += 5

        ' Every order has been printed only when mCurrentPos has reached the end of the list; only
        ' then are the totals drawn and HasMorePages set to False, which ends the print run.
        If mCurrentPos >= mOrdersToDo.Count Then
            e.Graphics.DrawString("Totalt", smallHeaderFont, Brushes.Black, New RectangleF(leftOffset, top, 490, smallHeaderFont.Height), alignRight)
            e.Graphics.DrawString(mNetTotal.ToString("n"), smallHeaderFont, Brushes.Black, New RectangleF(leftOffset + 540, top, 100, smallHeaderFont.Height), alignRight)
            e.Graphics.DrawString(mTotal.ToString("n"), smallHeaderFont, Brushes.Black, New RectangleF(leftOffset + 650, top, 100, smallHeaderFont.Height), alignRight)
            top += headerFont.Height

            e.HasMorePages = False
        Else
            e.HasMorePages = True
        End If

        mCurrentPageNo += 1

        ' The last page prints "Side n av n", because the page counter then equals the total page
        ' count; earlier pages print only their own number.
        If e.HasMorePages Then
            e.Graphics.DrawString("Side " & mCurrentPageNo, headerFont, Brushes.Black, New RectangleF(width - 150, topD, 150, headerFont.Height), alignRight)
        Else
            e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, headerFont, Brushes.Black, New RectangleF(width - 150, topD, 150, headerFont.Height), alignRight)
        End If
    End Sub

End Class
