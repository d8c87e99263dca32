' Turns closed cash settlements into accounting vouchers that balance per voucher number, then
' prints them, mails them as a PDF ledger, or writes them to the accounting import file and mails
' that to the accountant. A caller picks one public CalculateVouchers overload to load the
' settlements: a reprint by journal number, a reprint by date range, or the pending settlements,
' which get a newly reserved journal number. All three feed the private CalculateVouchers, which
' fills mVouchers. The output methods read mVouchers, mHeading and mCashJournalNo, so a
' calculation must come first. A new journal then ends with PrintOK to keep the numbers or
' PrintNotOk to release them, and the shared BackgroundWorker runs this same sequence unattended.
Imports System.IO
Imports PELLANOR
Imports PELLANOR.SimpleMapi
Imports PELLANOR.DataTypes
Imports System.Globalization
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Windows.Forms
''' <summary>
''' Each instance carries one journal's settlements and vouchers from the calculate call to the
''' output calls; the shared members exist only for the background run.
''' </summary>
Public Class PrintCashJournal

    ''' <summary>
    ''' Settlements the journal is built from. Every public CalculateVouchers overload replaces this
    ''' list, and the private overload and GenerateElectronicVouchers iterate it again.
    ''' </summary>
    Private mSelviFens As SmartList(Of SelviFen)
    ''' <summary>
    ''' Voucher lines built by the private CalculateVouchers. It stays Nothing until a calculation
    ''' has run, which is why the print, mail and export methods need one first.
    ''' </summary>
    Private mVouchers As List(Of Voucher)
    ''' <summary>
    ''' Journal number used as the voucher number in compact mode and in headings, mail subjects and
    ''' file names. It is either passed in for a copy or reserved from Setup for a new journal.
    ''' </summary>
    Private mCashJournalNo As Integer
    ''' <summary>
    ''' True only when the pending-settlements overload reserved a new number. It gates PrintOK and
    ''' PrintNotOk, so reprints neither keep nor release anything.
    ''' </summary>
    Private mMustVerify As Boolean
    ''' <summary>
    ''' Compact flag of the last calculation. GenerateElectronicVouchers reads it to key the
    ''' settlement PDFs the same way the vouchers were numbered.
    ''' </summary>
    Private mCompact As Boolean
    Private mCurrentPos As Integer
    ''' <summary>
    ''' Accounting setup, created on first use by the calculation or the export and reused after
    ''' that.
    ''' </summary>
    Private mSetup As Setup
    Private mPrintDocument As System.Drawing.Printing.PrintDocument
    ''' <summary>
    ''' Title for printouts and PDFs, set by each public CalculateVouchers overload.
    ''' </summary>
    Private mHeading As String
    ''' <summary>
    ''' Result text from GenerateElectronicVouchers, which resets it on every path that returns
    ''' True. A user sees it, or the background run turns it into a warning when the icon is
    ''' Exclamation.
    ''' </summary>
    Private mMessage As String
    ''' <summary>
    ''' Help link copied from a WarningException raised during export; it is cleared at the start of
    ''' each export.
    ''' </summary>
    Private mHelpUrl As String
    ''' <summary>
    ''' Exclamation marks a problem, None a clean export and Asterisk the case with nothing to send;
    ''' callers branch on this rather than on the return value.
    ''' </summary>
    Private mMessageIcon As System.Windows.Forms.MessageBoxIcon

    ''' <summary>
    ''' Progress text raised during calculation; the background run copies it into the shared
    ''' last-status field.
    ''' </summary>
    Public Event StatusChanged(Status As String)

    Public ReadOnly Property MessageIcon As System.Windows.Forms.MessageBoxIcon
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
    ''' Journal number as left by the last calculation, e.g. the freshly reserved number after a new
    ''' journal.
    ''' </summary>
    Public ReadOnly Property JournalNo As Integer
        Get
            Return mCashJournalNo
        End Get
    End Property

    ''' <summary>
    ''' Shared across all instances so that the UI can poll whether the background journal is
    ''' running and what it is doing. These fields are written from the worker thread.
    ''' </summary>
    Private Shared mAutoJournalRunning As Boolean
    Private Shared mAutoJournalLastStatus As String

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
    ''' One worker for the whole process, created and wired to its handlers on the first call only,
    ''' so handlers are never attached twice.
    ''' </summary>
    Private Shared mWorker As BackgroundWorker
    ''' <summary>
    ''' Starts the background journal. A call made while a run is still busy is ignored, so only one
    ''' run happens at a time.
    ''' </summary>
    Public Shared Sub RunJournalAsync()
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf bw_DoWork
            AddHandler mWorker.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        End If
        If Not mWorker.IsBusy Then mWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Requests cancellation. DoAutoJournal honours it only at its polling points, before a lock
    ''' attempt and between lock waits, and not once calculation has started.
    ''' </summary>
    Public Shared Sub CancelAsyncJournal()
        If Not mWorker Is Nothing Then
            If mWorker.WorkerSupportsCancellation Then
                mWorker.CancelAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It picks the cutoff date from the configured journal type and
    ''' hands it to DoAutoJournal; the manual type returns OK at once, so the completion handler
    ''' sends nothing.
    ''' </summary>
    Private Shared Sub bw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Select Case SetupUI.GetCashJournalType()
            Case JournalType.Manual
                e.Result = New FunctionResult(Result.OK, String.Empty)
            Case JournalType.Daily
                ' Daily: the cutoff is this time yesterday.
                e.Result = DoAutoJournal(Now.AddDays(-1), sender, e)
            Case JournalType.Weekly
                ' Weekly: Weekday with Monday as first day gives 1 for Monday up to 7 for Sunday.
                ' On a Wednesday it returns 3, so the cutoff is three days back on the previous
                ' Sunday; on a Sunday it is seven days back.
                e.Result = DoAutoJournal(Now.AddDays(-Weekday(Now, FirstDayOfWeek.Monday)), sender, e)
            Case JournalType.Monthly
                ' Monthly: subtracting the day of the month lands on the last day of the previous
                ' month, e.g. on day 15 it goes back 15 days.
                e.Result = DoAutoJournal(Now.AddDays(-Now.Day), sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Runs when the worker ends. Cancelled is checked first because BackgroundWorker throws when
    ''' Result is read after a cancel or an error; a cancelled run sends no mail.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Cancelled Then
        Else
            ' An exception thrown in DoWork arrives here. The admin mail carries its message and,
            ' in brackets, the inner exception's message, as for the WarningException that wraps a
            ' save failure. The error is also reported through Licence.
            If e.Error IsNot Nothing Then
                SetupUI.SendAdminEmail("Automatisk kassejournal feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, e.Error.Message & If(e.Error.InnerException IsNot Nothing, vbCrLf & vbCrLf & "(" & e.Error.InnerException.Message & ")", String.Empty))
                Licence.ReportError(e.Error)
            Else
                ' OK sends nothing; DoAutoJournal returns it when there was nothing to journal,
                ' when the lock could not be had, or in manual mode. Cancel and Yes send the
                ' success mail, and Warning sends the collected export messages.
                Dim res As FunctionResult = CType(e.Result, FunctionResult)
                Select Case res.Result
                    Case Result.OK
                    Case Result.Cancel, Result.Yes
                        SetupUI.SendAdminEmail("Automatisk kassejournal OK for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk kassajournal er kjørt")
                    Case Result.Warning
                        SetupUI.SendAdminEmail("Automatisk kassejournal utført med advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk kassajournal er kjørt, men med advarsler:" & vbCrLf & res.Message)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one unattended journal up to the cutoff dt and retries while another holder has the
    ''' lock. Each pass of the loop makes one lock attempt. Once the lock is held it calculates,
    ''' keeps the journal numbers and exports. A calculation failure releases the reserved number
    ''' and rethrows. A save failure becomes a WarningException. Export problems come back as a
    ''' Warning result rather than an exception.
    ''' </summary>
    Private Shared Function DoAutoJournal(dt As Date, sender As Object, e As DoWorkEventArgs) As FunctionResult
        ' This local has the same name as the shared field and hides it here; it is the worker
        ' that raised DoWork.
        Dim mWorker As BackgroundWorker = CType(sender, BackgroundWorker)

        ' Start time for the overall limit on waiting for the lock.
        Dim d As Date = Now
        Do
            ' Cancellation is checked before each lock attempt. Setting e.Cancel makes the
            ' completion handler see Cancelled and ignore the returned result.
            If mWorker.CancellationPending Then
                e.Cancel = True
                Return New FunctionResult(Result.OK, String.Empty)
            Else
                ' Using disposes the lock at the end of each pass, also on Return and on
                ' exceptions, so every retry makes a fresh attempt.
                Using l As New Lock(LockObjectType.Lock, 0, My.User.Name, 60)
                    Select Case l.Lock
                        Case LockResult.OK
                            ' Set only after the lock is held. The Finally below clears it on
                            ' every exit from this Try, including the early Returns.
                            mAutoJournalRunning = True
                            mAutoJournalLastStatus = "Starter autojournal"
                            Try
                                ' Nothing means there is no settlement up to the cutoff, so the
                                ' run ends as OK before any journal number is reserved.
                                Dim LastCashSpecificationNo As Integer? = SelviFen.GetLastCashSpecificationNo(dt)
                                If LastCashSpecificationNo Is Nothing Then
                                    Return New FunctionResult(Result.OK, String.Empty)
                                End If

                                Dim p As New PrintCashJournal
                                ' Routes calculation progress into the shared status that the UI
                                ' reads.
                                AddHandler p.StatusChanged, Sub(status As String)
                                                                mAutoJournalLastStatus = status
                                                            End Sub
                                'Calculate
                                Try
                                    ' False means no settlement was waiting for a journal number.
                                    ' In that case no number was reserved, so there is nothing to
                                    ' release.
                                    If Not p.CalculateVouchers(SetupUI.GetCashJournalCompact(), LastCashSpecificationNo.Value) Then
                                        Return New FunctionResult(Result.OK, String.Empty)
                                    End If
                                Catch ex As Exception
                                    ' On a calculation error the reserved journal number is
                                    ' released before logging and rethrowing, so a failed run does
                                    ' not use up a number.
                                    p.PrintNotOk()
                                    Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal feilet: " & ex.ToString)
                                    ' Rethrown so that DoWork fails and the completion handler
                                    ' sends the failure mail.
                                    Throw
                                End Try

                                Try
                                    'Update Selvifens
                                    mAutoJournalLastStatus = String.Format("Oppdaterer dagsoppgjør med journalnummer ({0} stk)", p.mSelviFens.Count)
                                    ' Keeps the settlements with the journal numbers stamped
                                    ' during calculation. Export starts only after this succeeds;
                                    ' a failure here is logged and wrapped in a WarningException
                                    ' with the original as inner exception.
                                    p.PrintOK()
                                    Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal godkjent")
                                Catch ex As Exception
                                    Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal feilet ved lagring av ordrene: " & ex.ToString)
                                    Throw New WarningException("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", ex)
                                End Try
                                mAutoJournalLastStatus = "Sender elektroniske bilag"

                                Dim warnings As New List(Of String)
                                ' GenerateElectronicVouchers returns True whenever it set a
                                ' message. Only the Exclamation icon marks a problem, which is
                                ' collected together with its help link when there is one.
                                If p.GenerateElectronicVouchers() AndAlso p.MessageIcon = MessageBoxIcon.Exclamation Then
                                    warnings.Add(p.Message)
                                    If Not String.IsNullOrWhiteSpace(p.HelpUrl) Then
                                        warnings.Add("Link: " & p.HelpUrl)
                                    End If
                                End If
                                mAutoJournalLastStatus = "Ferdig"

                                ' With no warnings the result is Yes, which triggers the success
                                ' mail. Otherwise the warnings are logged and returned, joined by
                                ' line breaks, as the Warning message.
                                If warnings.Count = 0 Then
                                    Return New FunctionResult(Result.Yes, String.Empty)
                                Else
                                    Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal advarsler: " & vbCrLf & Join(warnings.ToArray, vbCrLf))
                                    Return New FunctionResult(Result.Warning, Join(warnings.ToArray, vbCrLf))
                                End If
                            Catch
                                ' Rethrown unchanged; the Finally still clears the running flag.
                                Throw
                            Finally
                                mAutoJournalRunning = False
                            End Try
                        ' Another holder has the lock. Each pass waits 15 × 2 seconds, polling for
                        ' cancellation before every sleep. Retries stop once 300 seconds have
                        ' passed since the start, and the run ends as OK with no journal.
                        Case LockResult.CurrentlyLocked
                            If Now.Subtract(d).TotalSeconds < 300 Then
                                'Wait up to 30 seconds...
                                For i As Integer = 1 To 15
                                    If mWorker.CancellationPending Then
                                        e.Cancel = True
                                        Return New FunctionResult(Result.OK, String.Empty)
                                    End If
                                    Threading.Thread.Sleep(2000)
                                Next
                            Else
                                Return New FunctionResult(Result.OK, String.Empty)
                            End If
                        ' Any other lock result ends the run as OK, with no journal and no mail.
                        Case Else
                            Return New FunctionResult(Result.OK, String.Empty)
                    End Select
                End Using
            End If
        Loop
    End Function

    ''' <summary>
    ''' Releases the reserved journal number after a failed new journal. Copies do nothing here
    ''' because mMustVerify is False for them.
    ''' </summary>
    Public Sub PrintNotOk()
        If mMustVerify Then Setup.ReleaseCashJournalNo(mCashJournalNo)
    End Sub

    ''' <summary>
    ''' Keeps the changes made to the settlements during calculation, namely the journal number set
    ''' on each; this acts only for a new journal.
    ''' </summary>
    Public Sub PrintOK()
        If mMustVerify Then mSelviFens.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Calculated copy of a cashjournal from compact filtered on no
    ''' </summary>
    ''' <param name="CashJournalNo"></param>
    ''' <param name="Compact"> </param>
    ''' <remarks> </remarks>
    Public Sub CalculateVouchers(CashJournalNo As Integer, Compact As Boolean)
        mCashJournalNo = CashJournalNo
        ' A copy reserves nothing, so the accept and release steps must stay inactive.
        mMustVerify = False
        mHeading = "Kassejournal " & mCashJournalNo
        ' Loads the settlements already stamped with this journal number and sorts them by cash
        ' specification number.
        mSelviFens = New SmartList(Of SelviFen)("AccountingJournalNo=" & CashJournalNo)
        mSelviFens.ApplySort(TypeDescriptor.GetProperties(GetType(SelviFen)).Find("CashSpecificationNO", True), System.ComponentModel.ListSortDirection.Ascending)
        CalculateVouchers(Compact)
        ' The 'Kopi' prefix in the log marks reprints apart from new journals.
        Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Calculates from cashspecification from fromdate to ToDate including
    ''' </summary>
    ''' <param name="FromDate"></param>
    ''' <param name="ToDate"></param>
    ''' <remarks></remarks>
    Public Sub CalculateVouchers(FromDate As Date, ToDate As Date, Compact As Boolean)
        mMustVerify = False
        ' The short-date text in the heading follows the user's culture, while the filter below
        ' uses the invariant culture.
        mHeading = "Kassejournal fra " & FromDate.ToShortDateString() & " til " & ToDate.ToShortDateString()
        ' Only settlements that already carry a journal number are included. The range covers the
        ' whole of ToDate: PostingDate is at or after midnight of FromDate and before the midnight
        ' that follows ToDate, so From = To covers that full day. Invariant formatting keeps the
        ' filter text the same whatever the user's locale.
        mSelviFens = New SmartList(Of SelviFen)("AccountingJournalNo<>0 and CashSpecificationNO>0 and PostingDate>='" & FromDate.Date.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "' and PostingDate<'" & ToDate.Date.AddDays(1).ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'")
        mSelviFens.ApplySort(TypeDescriptor.GetProperties(GetType(SelviFen)).Find("CashSpecificationNO", True), System.ComponentModel.ListSortDirection.Ascending)
        CalculateVouchers(Compact)
        Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Calculates all cashspecifications not calculated, and returns true if something to create
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateVouchers(Compact As Boolean, IncludingCashSpecificationNo As Integer) As Boolean
        ' Pending settlements: no journal number yet, a positive cash specification number, and no
        ' higher than the given number. The background run takes that number from its cutoff date.
        mSelviFens = New SmartList(Of SelviFen)("(AccountingJournalNo is null or AccountingJournalNo=0) and CashSpecificationNO>0 and CashSpecificationNO<=" & IncludingCashSpecificationNo)
        If mSelviFens.Count > 0 Then
            mMustVerify = True
            ' The journal number is reserved only when there is something to journal. From here on
            ' the caller must end with PrintOK or PrintNotOk.
            mCashJournalNo = Setup.GetNextCashJournalNo
            mHeading = "Kassejournal " & mCashJournalNo
            Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, mHeading)
            Dim mPropertyDescriptor As System.ComponentModel.PropertyDescriptor = TypeDescriptor.GetProperties(GetType(SelviFen)).Find("PostingDate", True)
            ' Sorting by posting date puts the earliest settlement at index 0. The filter then
            ' keeps only settlements posted before the start of the year after that one, e.g. an
            ' earliest posting in year Y keeps postings up to the end of Y, so one journal stays
            ' within one year.
            mSelviFens.ApplySort(mPropertyDescriptor, System.ComponentModel.ListSortDirection.Ascending)
            'Don't consider if postingdate is another period than the first
            mSelviFens.SetFilter({New FilterExpression(FilterOperation.And, mPropertyDescriptor, "<" & New Date(mSelviFens(0).PostingDate.Year + 1, 1, 1).ToString("yyyy-MM-dd"))})
            ' Voucher building is shared with the copy overloads. True tells the caller that a
            ' number was reserved.
            CalculateVouchers(Compact)
            Return True
        Else
            ' Nothing was pending, so no number was reserved and mMustVerify keeps whatever value
            ' it had.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the voucher list from mSelviFens in three stages. First come the payment and
    ''' difference lines of each settlement. Then come sales lines from the settlements' orders,
    ''' plus cash withdrawals and deposits. Last, empty lines are removed and one rounding line per
    ''' voucher number brings its total to zero. In compact mode every line takes the journal number
    ''' and one date; otherwise each line takes its settlement's cash specification number and
    ''' posting date. A zero account throws a WarningException that stops the whole calculation.
    ''' </summary>
    Private Sub CalculateVouchers(Compact As Boolean)
        RaiseEvent StatusChanged("Beregner bilag - Dagsoppgjørsføringer")
        ' A fresh list on each call, so recalculating on the same instance does not pile up lines.
        mVouchers = New List(Of Voucher)
        ' Stored for GenerateElectronicVouchers, which must key its attachments the same way.
        mCompact = Compact
        'Dagsoppgjør
        If mSelviFens.Count > 0 Then
            'Hent oppsett
            If mSetup Is Nothing Then mSetup = New Setup
            ' Compact vouchers all take the posting date of the last settlement in the current
            ' sort order, which is the latest one when sorted by date.
            Dim mPostingDate As Date = mSelviFens(mSelviFens.Count - 1).PostingDate
            ' The gift-card article is loaded at most once per calculation and reused for all
            ' settlements.
            Dim mArticle As Article = Nothing
            For Each dt As SelviFen In mSelviFens
                ' The stamp is made on the in-memory settlement. PrintOK is the step that keeps
                ' it.
                dt.SetAccountingJournalNo(mCashJournalNo)
                ' Cash difference is counted cash minus the expected balance. E.g. 10 500 counted
                ' against 10 000 gives +500, posted to the group's cash account, or to the setup's
                ' cash account when the group has none.
                If dt.CountedCash - dt.Balance <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    ' Every line starts from the configured journal description; some types below
                    ' append a name to it.
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = dt.CountedCash - dt.Balance
                    If dt.SelviFenGroup.CashAccount > 0 Then
                        mVoucher.Account = dt.SelviFenGroup.CashAccount
                    Else
                        mVoucher.Account = mSetup.CashAccount
                    End If
                    ' The department chain used throughout: the settlement group's department,
                    ' else the setup department, else the standard department. No department is
                    ' set when none of them has an ID or when department posting is off.
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    ' Accounts above 9999 are treated as customer numbers. E.g. 10025 is looked up
                    ' as a customer and attached when found, while 1920 stays a cash/bank/other
                    ' line. The line becomes a customer line when the customer exists or when the
                    ' setting allows flagging it without one.
                    If mVoucher.Account > 9999 Then
                        Dim mCustomer As New Customer
                        mCustomer.CustomerNo = mVoucher.Account
                        If mCustomer.ID > 0 Then mVoucher.Customer = mCustomer
                        If mVoucher.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing Then
                            mVoucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    ' A zero account after all fallbacks aborts the calculation with a message
                    ' that points to setup. In the background run this releases the reserved
                    ' number.
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kontanter, kasse kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' Tips are posted with the sign reversed on the extra-amount account, e.g. 200 in
                ' tips gives -200.
                If dt.ExtraAmountTotal <> 0 Then        'Tips
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = -dt.ExtraAmountTotal
                    mVoucher.Account = mSetup.ExtraAccount
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account > 9999 Then
                        Dim mCustomer As New Customer
                        mCustomer.CustomerNo = mVoucher.Account
                        If mCustomer.ID > 0 Then mVoucher.Customer = mCustomer
                        If mVoucher.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing Then
                            mVoucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for tips, tipskontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' The cash machine amount goes unchanged to the cash machine account.
                If dt.CashMachineAmount <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = dt.CashMachineAmount
                    mVoucher.Account = mSetup.CashMachineAccount
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kontantautomat, kontoen for kontantautomat var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' With calculated values, bank sales are posted to the bank interim account, or to
                ' the difference account when no interim account is set. Each bank line below then
                ' gets an opposite entry on that same account.
                If dt.UseCalculatedValues Then
                    If dt.SalesBank <> 0 Then 'Salgsmynten skal motstå bankterminal kontoen (inkludert kvittoterminal)
                        Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                        If Compact Then
                            mVoucher.VoucherNo = mCashJournalNo
                            mVoucher.VoucherDate = mPostingDate
                        Else
                            mVoucher.VoucherNo = dt.CashSpecificationNo
                            mVoucher.VoucherDate = dt.PostingDate
                        End If
                        mVoucher.Description = SetupUI.GetCashJournalDescription()
                        mVoucher.Amount = dt.SalesBank
                        If mSetup.BankInterimAccount > 0 Then
                            mVoucher.Account = mSetup.BankInterimAccount
                        Else
                            mVoucher.Account = mSetup.SelviFenDifferenceAccount
                        End If
                        If mSetup.PostDepartment Then
                            If dt.SelviFenGroup.Department.ID > 0 Then
                                mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                            ElseIf mSetup.Department.ID > 0 Then
                                mVoucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        mVoucher.AccountType = AccountTypeEnum.CashBankOther
                        If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                        Voucher.AddVoucher(mVoucher, mVouchers)
                    End If
                End If
                'Stjerneprodukter og kvittering betalt i kasse
                For Each dtl As SelviFenLine In dt.SelviFenLines
                    ' One line per nonzero settlement line, on that line's own account or on the
                    ' standard bank-card account when it has none. The line's name is appended
                    ' when its card is set to be named on the journal.
                    If dtl.Amount <> 0 Then
                        Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                        If Compact Then
                            mVoucher.VoucherNo = mCashJournalNo
                            mVoucher.VoucherDate = mPostingDate
                        Else
                            mVoucher.VoucherNo = dt.CashSpecificationNo
                            mVoucher.VoucherDate = dt.PostingDate
                        End If
                        mVoucher.Description = SetupUI.GetCashJournalDescription()
                        If dtl.ITUCard.SpecifyNameOnCashJournal Then
                            mVoucher.Description &= " - " & dtl.Name
                        End If
                        mVoucher.Amount = dtl.Amount
                        mVoucher.AccountType = AccountTypeEnum.CashBankOther
                        If dtl.Account = 0 Then
                            mVoucher.Account = mSetup.StandardAccountingBankAccount
                        Else
                            mVoucher.Account = dtl.Account
                        End If
                        If mVoucher.Account > 9999 Then
                            Dim mCustomer As New Customer
                            mCustomer.CustomerNo = mVoucher.Account
                            If mCustomer.ID > 0 Then mVoucher.Customer = mCustomer
                            If mVoucher.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing Then
                                mVoucher.AccountType = AccountTypeEnum.Customer
                            End If
                        End If
                        If mSetup.PostDepartment Then
                            If dt.SelviFenGroup.Department.ID > 0 Then
                                mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                            ElseIf mSetup.Department.ID > 0 Then
                                mVoucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        ' Marked as a settlement-line voucher, unlike the other lines built here.
                        mVoucher.VoucherType = VoucherTypeEnum.SelviFenLine
                        If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for bankkort, standard bankkortkonto var 0 (Sjekk oppsett)")
                        Voucher.AddVoucher(mVoucher, mVouchers)
                        ' With calculated values each bank line gets a mirror entry. E.g. a 300
                        ' line gives +300 on its own account and -300 on the interim or difference
                        ' account, so the pair nets to zero.
                        If dt.UseCalculatedValues Then
                            mVoucher = New Voucher(VoucherOriginEnum.CashJournal)
                            If Compact Then
                                mVoucher.VoucherNo = mCashJournalNo
                                mVoucher.VoucherDate = mPostingDate
                            Else
                                mVoucher.VoucherNo = dt.CashSpecificationNo
                                mVoucher.VoucherDate = dt.PostingDate
                            End If
                            mVoucher.Description = SetupUI.GetCashJournalDescription()
                            mVoucher.Amount = -dtl.Amount
                            If mSetup.BankInterimAccount > 0 Then
                                mVoucher.Account = mSetup.BankInterimAccount
                            Else
                                mVoucher.Account = mSetup.SelviFenDifferenceAccount
                            End If
                            If mSetup.PostDepartment Then
                                If dt.SelviFenGroup.Department.ID > 0 Then
                                    mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                                ElseIf mSetup.Department.ID > 0 Then
                                    mVoucher.Department = mSetup.Department.DepartmentNo
                                ElseIf mSetup.StandardDepartment.ID > 0 Then
                                    mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                                End If
                            End If
                            mVoucher.AccountType = AccountTypeEnum.CashBankOther
                            If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                            Voucher.AddVoucher(mVoucher, mVouchers)
                        End If
                    End If
                Next
                'Varekassediff
                If dt.Difference <> 0 Then
                    ' The goods/cash difference is posted with the sign reversed on the difference
                    ' account, e.g. a difference of 40 gives -40.
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = -dt.Difference
                    mVoucher.Account = mSetup.SelviFenDifferenceAccount
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' The gift amount is posted unchanged to the gift account.
                If dt.GiftAmount <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = dt.GiftAmount
                    mVoucher.Account = mSetup.GiftAccount
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for gavekort, gavekort kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' Returns are posted net of credit. E.g. returns of 150 and credit of 100 give +50
                ' on the return account; when they are equal, no line is made.
                If dt.ReturnAmount - dt.CreditAmount <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = dt.ReturnAmount - dt.CreditAmount
                    mVoucher.Account = mSetup.ReturnAccount
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for tilgodelapp, tilgodelapp kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' CheckAmount only decides whether to look. The amounts come from the settlement's
                ' order payments of type -4 or below -100, summed per type; e.g. two type -103
                ' payments of 40 and 60 give one line of 100.
                If dt.CheckAmount <> 0 Then
                    'Samle alternativ betalingsmåter
                    Dim mCashPayments As New Dictionary(Of Integer, Decimal)
                    For Each o As Order In dt.Orders
                        For Each cp As CashPayment In o.CashPayments
                            If cp.CashPaymentType < -100 OrElse cp.CashPaymentType = -4 Then
                                If mCashPayments.ContainsKey(cp.CashPaymentType) Then
                                    mCashPayments(cp.CashPaymentType) += cp.Amount
                                Else
                                    mCashPayments.Add(cp.CashPaymentType, cp.Amount)
                                End If
                            End If
                        Next
                    Next
                    For Each kvp As KeyValuePair(Of Integer, Decimal) In mCashPayments
                        Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                        If Compact Then
                            mVoucher.VoucherNo = mCashJournalNo
                            mVoucher.VoucherDate = mPostingDate
                        Else
                            mVoucher.VoucherNo = dt.CashSpecificationNo
                            mVoucher.VoucherDate = dt.PostingDate
                        End If
                        mVoucher.Description = SetupUI.GetCashJournalDescription()
                        mVoucher.Amount = kvp.Value
                        ' Type -4 posts to the cash withdrawal account. Any other collected type
                        ' maps to custom payment method -type - 100, so -103 becomes method 3,
                        ' whose name is appended and whose account is used. A method with ID 0 was
                        ' not found and aborts the calculation.
                        If kvp.Key = -4 Then
                            mVoucher.Account = mSetup.CashWithDrawalAccount
                            If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for sjekk/remisse, kontoen for kasseuttak var 0 (Sjekk oppsett)")
                        Else
                            Dim mPM As New CustomPaymentMethod(kvp.Key * -1 - 100)
                            If mPM.ID = 0 Then Throw New WarningException("Kunne ikke legge til bilag for andre betalingsmåter. Fant ikke alternativ betalingmåte " & kvp.Key * -1 - 100 & " (Sjekk oppsett)")
                            mVoucher.Description &= " - " & mPM.Name
                            mVoucher.Account = mPM.Account
                            If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for andre betalingsmåter, kontoen var 0 for " & mPM.Name & " (Sjekk oppsett)")
                        End If
                        mVoucher.AccountType = AccountTypeEnum.CashBankOther
                        If mVoucher.Account > 9999 Then
                            Dim mCustomer As New Customer
                            mCustomer.CustomerNo = mVoucher.Account
                            If mCustomer.ID > 0 Then mVoucher.Customer = mCustomer
                            If mVoucher.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing Then
                                mVoucher.AccountType = AccountTypeEnum.Customer
                            End If
                        End If
                        If mSetup.PostDepartment Then
                            If dt.SelviFenGroup.Department.ID > 0 Then
                                mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                            ElseIf mSetup.Department.ID > 0 Then
                                mVoucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        Voucher.AddVoucher(mVoucher, mVouchers)
                    Next
                End If

                ' Amounts sent to booking go to the sent-to-booking account, with the same
                ' customer-number handling as above.
                If dt.SentToBooking <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = dt.SentToBooking
                    mVoucher.Account = mSetup.SentToBookingAccount
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account > 9999 Then
                        Dim mCustomer As New Customer
                        mCustomer.CustomerNo = mVoucher.Account
                        If mCustomer.ID > 0 Then mVoucher.Customer = mCustomer
                        If mVoucher.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing Then
                            mVoucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for hotellbooking, Sett på rom kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' Mobile payments go to the mobile payment account. When the mobile payment setup
                ' is active, the merchant serial number is appended to the description.
                If dt.Mobile_mCash <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    If SetupMobilePayment.IsActive Then
                        mVoucher.Description &= " - Vipps " & SetupMobilePayment.GetVippsMerchantSerialNumber
                    End If
                    mVoucher.Amount = dt.Mobile_mCash
                    mVoucher.Account = mSetup.mCash_Account
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account > 9999 Then
                        Dim mCustomer As New Customer
                        mCustomer.CustomerNo = mVoucher.Account
                        If mCustomer.ID > 0 Then mVoucher.Customer = mCustomer
                        If mVoucher.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing Then
                            mVoucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for mobilbetaling, mobilbetaling kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' Rounding recorded on the settlement goes unchanged to the rounding account.
                ' Balancing rounding per voucher number is added separately after the sales lines.
                If dt.RoundingAmount <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = dt.RoundingAmount
                    mVoucher.Account = mSetup.RoundingAccount
                    If dt.SelviFenGroup.Department.ID > 0 Then
                        mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                    ElseIf mSetup.Department.ID > 0 Then
                        mVoucher.Department = mSetup.Department.DepartmentNo
                    ElseIf mSetup.StandardDepartment.ID > 0 Then
                        mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

                ' For each currency, Amount only decides whether to post. The line carries the
                ' counted local amount together with the ISO code and the counted foreign amount.
                For Each dtc As SelviFenCurrency In dt.Currencies
                    If dtc.Amount <> 0 Then
                        Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                        If Compact Then
                            mVoucher.VoucherNo = mCashJournalNo
                            mVoucher.VoucherDate = mPostingDate
                        Else
                            mVoucher.VoucherNo = dt.CashSpecificationNo
                            mVoucher.VoucherDate = dt.PostingDate
                        End If
                        mVoucher.Description = SetupUI.GetCashJournalDescription()
                        mVoucher.Account = dtc.Currency.Account
                        mVoucher.Amount = dtc.CountedAmount
                        mVoucher.Currency = dtc.Currency.ISO
                        mVoucher.CurrencyAmount = dtc.CountedCurrency
                        If mSetup.PostDepartment Then
                            If dt.SelviFenGroup.Department.ID > 0 Then
                                mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                            ElseIf mSetup.Department.ID > 0 Then
                                mVoucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        mVoucher.AccountType = AccountTypeEnum.CashBankOther
                        If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for valuta, valuta kontoen var 0 (Valuta: " & dtc.Currency.Name & ")")
                        Voucher.AddVoucher(mVoucher, mVouchers)
                        ' A currency difference adds a line on the difference account, with both
                        ' the local and the foreign difference reversed in sign.
                        If dtc.CurrencyDifference <> 0 Then
                            mVoucher = New Voucher(VoucherOriginEnum.CashJournal)
                            If Compact Then
                                mVoucher.VoucherNo = mCashJournalNo
                                mVoucher.VoucherDate = mPostingDate
                            Else
                                mVoucher.VoucherNo = dt.CashSpecificationNo
                                mVoucher.VoucherDate = dt.PostingDate
                            End If
                            mVoucher.Description = SetupUI.GetCashJournalDescription()
                            mVoucher.Account = mSetup.SelviFenDifferenceAccount
                            mVoucher.Amount = -dtc.Difference
                            mVoucher.Currency = dtc.Currency.ISO
                            mVoucher.CurrencyAmount = -dtc.CurrencyDifference
                            If mSetup.PostDepartment Then
                                If dt.SelviFenGroup.Department.ID > 0 Then
                                    mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                                ElseIf mSetup.Department.ID > 0 Then
                                    mVoucher.Department = mSetup.Department.DepartmentNo
                                ElseIf mSetup.StandardDepartment.ID > 0 Then
                                    mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                                End If
                            End If
                            mVoucher.AccountType = AccountTypeEnum.CashBankOther
                            If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                            Voucher.AddVoucher(mVoucher, mVouchers)
                        End If
                    End If
                Next

                If dt.LoadEPurseCards <> 0 Then
                    Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        mVoucher.VoucherNo = mCashJournalNo
                        mVoucher.VoucherDate = mPostingDate
                    Else
                        mVoucher.VoucherNo = dt.CashSpecificationNo
                        mVoucher.VoucherDate = dt.PostingDate
                    End If
                    mVoucher.Description = SetupUI.GetCashJournalDescription()
                    mVoucher.Amount = dt.LoadEPurseCards
                    If mArticle Is Nothing Then
                        mArticle = New Article("EGavekort")
                    End If
                    ' The account is the one at index 0 of the gift-card article's posting group.
                    ' A zero there aborts with a message that names that group.
                    mVoucher.Account = mArticle.PostingGroup.GetAccount(0)
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for tanking av elektronisk gavekort, fri kontoen på hovedgruppa til EGavekort var 0)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                End If

            Next

            ' Sales stage. Its Try/Finally guarantees that the lookup caches below are cleared
            ' even when building a line throws.
            RaiseEvent StatusChanged("Beregner bilag - Salgsføringer - Henter ordre")
            'Ordrene
            'Following also puts articles in cache
            Try
                Try
                    ' The lookup caches are filled in one pass before the order loop. The Finally
                    ' clears them all, even on failure, so no stale data is left for a later
                    ' calculation.
                    Cache(Of Customer).FillCache(New SmartList(Of Customer)(True))
                    Cache(Of Vat).FillCache(New SmartList(Of Vat)(True))
                    Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                    Cache(Of Article).FillCache(New SmartList(Of Article)("status=status"))
                    ' Caching the settlements lets the non-compact branch find each order's
                    ' settlement from the order's InvoiceNo, which the query below matches against
                    ' the settlement IDs.
                    Cache(Of SelviFen).FillCache(mSelviFens)
                    Cache(Of Project).FillCache(New SmartList(Of Project)(True))
                    Cache(Of Department).FillCache(New SmartList(Of Department)(True))
                    Cache(Of AcObject).FillCache(New SmartList(Of AcObject)(True))
                    Cache(Of OrderLineRule).FillCache(New SmartList(Of OrderLineRule)(True))
                    ' Sales orders of type 1 whose InvoiceNo is one of the settlement IDs.
                    Dim mOrders As New SmartList(Of Order)("ordertype=1 and invoiceno in (" & mSelviFens.GetIdString & ")")
                    For i As Integer = 0 To mOrders.Count - 1
                        RaiseEvent StatusChanged("Beregner bilag - Salgsføringer - Beregner " & i + 1 & "/" & mOrders.Count)
                        For Each ol As OrderLine In mOrders(i).OrderLines
                            If Compact Then
                                ' Compact: every order line uses the journal number and the shared
                                ' date. Otherwise, the settlement found in the cache gives the
                                ' number and date.
                                Voucher.CalculateVouchersFromOrderLines(ol, ol.Order, mCashJournalNo, mPostingDate, mVouchers, SetupUI.GetCashJournalDescription(), mSetup.RoundingAccount, VoucherOriginEnum.CashJournal, 1)
                            Else
                                Voucher.CalculateVouchersFromOrderLines(ol, ol.Order, Cache(Of SelviFen).GetID(ol.Order.InvoiceNo).CashSpecificationNo, Cache(Of SelviFen).GetID(ol.Order.InvoiceNo).PostingDate, mVouchers, SetupUI.GetCashJournalDescription(), mSetup.RoundingAccount, VoucherOriginEnum.CashJournal, 1)
                            End If
                        Next
                    Next

                    'Uttak fra kassa
                    RaiseEvent StatusChanged("Beregner bilag - Uttak og innskudd i kasse")
                    ' Cash withdrawals linked to the settlements by InvoiceNo. Each is posted with
                    ' its own description and amount on the withdrawal account and appended
                    ' straight to the list.
                    For Each w As CashWithdrawal In New SmartList(Of CashWithdrawal)("InvoiceNo in (" & mSelviFens.GetIdString & ")")
                        Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                        If Compact Then
                            mVoucher.VoucherNo = mCashJournalNo
                            mVoucher.VoucherDate = mPostingDate
                        Else
                            mVoucher.VoucherNo = Cache(Of SelviFen).GetID(w.InvoiceNo).CashSpecificationNo
                            mVoucher.VoucherDate = Cache(Of SelviFen).GetID(w.InvoiceNo).PostingDate
                        End If
                        mVoucher.Description = w.Description
                        mVoucher.Amount = w.Amount
                        mVoucher.Account = mSetup.CashWithDrawalAccount
                        If mSetup.PostDepartment Then
                            If w.SelviFenGroup.Department.ID > 0 Then
                                mVoucher.Department = w.SelviFenGroup.Department.DepartmentNo
                            ElseIf mSetup.Department.ID > 0 Then
                                mVoucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        mVoucher.AccountType = AccountTypeEnum.CashBankOther
                        If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kasseuttak, kasseuttaks kontoen var 0 (Sjekk oppsett)")
                        mVouchers.Add(mVoucher)
                    Next

                    ' Cash deposits against invoices. Each becomes a customer line for the negated
                    ' amount, with KID, invoice number and due date taken from the deposit. Its
                    ' department comes from the deposit itself, not from the fallback chain.
                    For Each dep As Deposit In New SmartList(Of Deposit)("SelviFenID in (" & mSelviFens.GetIdString & ")")
                        Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                        mVoucher.VoucherType = VoucherTypeEnum.InvoicePaidCash
                        If Compact Then
                            mVoucher.VoucherNo = mCashJournalNo
                            mVoucher.VoucherDate = mPostingDate
                        Else
                            mVoucher.VoucherNo = Cache(Of SelviFen).GetID(dep.SelviFenID).CashSpecificationNo
                            mVoucher.VoucherDate = Cache(Of SelviFen).GetID(dep.SelviFenID).PostingDate
                        End If
                        mVoucher.KidCode = dep.Kid
                        mVoucher.InvoiceNo = dep.InvoiceNo
                        mVoucher.Description = dep.Description
                        If mSetup.PostDepartment Then
                            mVoucher.Department = CType(dep.Department, Department).DepartmentNo
                        End If
                        mVoucher.Amount = -dep.Amount
                        mVoucher.Account = CType(dep.Customer, Customer).CustomerNo
                        mVoucher.AccountType = AccountTypeEnum.Customer
                        mVoucher.Customer = CType(dep.Customer, Customer)
                        mVoucher.DueDate = dep.DepositDate
                        mVouchers.Add(mVoucher)
                    Next

                    Dim Roundings As New Dictionary(Of Integer, Decimal)
                    Dim RoundingsDate As New Dictionary(Of Integer, Date)
                    ' Walks backwards so that RemoveAt does not shift lines not yet visited. Lines
                    ' with zero amount and zero gross amount are dropped. The rest are summed per
                    ' voucher number, keeping the date of the first line met, which is the last in
                    ' list order.
                    For i As Integer = mVouchers.Count - 1 To 0 Step -1
                        If mVouchers(i).Amount = 0 AndAlso mVouchers(i).BrtoAmount = 0 Then
                            mVouchers.RemoveAt(i)
                        Else
                            'Sett på avrunding
                            If Roundings.ContainsKey(mVouchers(i).VoucherNo) Then
                                Roundings(mVouchers(i).VoucherNo) += mVouchers(i).Amount
                            Else
                                Roundings(mVouchers(i).VoucherNo) = mVouchers(i).Amount
                                RoundingsDate(mVouchers(i).VoucherNo) = mVouchers(i).VoucherDate
                            End If
                        End If
                    Next
                    'Avrunding
                    For Each kvp As KeyValuePair(Of Integer, Decimal) In Roundings
                        ' Any nonzero total gets a balancing line, so every voucher number sums to
                        ' zero. E.g. a voucher totalling 0.03 gets -0.03 on the rounding account.
                        ' Only the setup departments are tried here.
                        If kvp.Value <> 0 Then
                            Dim mVoucher As New Voucher(VoucherOriginEnum.CashJournal)
                            mVoucher.VoucherNo = kvp.Key
                            mVoucher.VoucherDate = RoundingsDate(kvp.Key)
                            mVoucher.Description = SetupUI.GetCashJournalDescription()
                            mVoucher.Amount = -kvp.Value
                            mVoucher.Account = mSetup.RoundingAccount
                            If mSetup.PostDepartment Then
                                If mSetup.Department.ID > 0 Then
                                    mVoucher.Department = mSetup.Department.DepartmentNo
                                ElseIf mSetup.StandardDepartment.ID > 0 Then
                                    mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                                End If
                            End If
                            mVoucher.AccountType = AccountTypeEnum.CashBankOther
                            If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
                            Voucher.AddVoucher(mVoucher, mVouchers)
                        End If
                    Next

                    RaiseEvent StatusChanged("Ferdig beregnet...")
                Catch ex As Exception
                    ' Rethrown unchanged; the Finally still clears the caches.
                    Throw
                End Try
            Finally
                ' Also clears the order cache, so no lookup data outlives this calculation.
                Cache(Of Customer).ClearCache()
                Cache(Of PostingGroup).ClearCache()
                Cache(Of Vat).ClearCache()
                Cache(Of Article).ClearCache()
                Cache(Of SelviFen).ClearCache()
                Cache(Of Project).ClearCache()
                Cache(Of Department).ClearCache()
                Cache(Of AcObject).ClearCache()
                Cache(Of OrderLineRule).ClearCache()
                Cache(Of Order).ClearCache()
            End Try
        End If

        ' Non-compact only. A settlement with no line at all would not show in the journal, so it
        ' gets a +0.01 and a -0.01 line on the difference account, marked as a zero settlement,
        ' visible but netting to zero. With an empty list this loop does nothing, so the lazily
        ' created setup is not needed.
        If Not Compact Then
            For Each dt As SelviFen In mSelviFens
                If mVouchers.Find(Function(v) v.VoucherNo = dt.CashSpecificationNo) Is Nothing Then
                    'Nulloppgjør
                    Dim mVoucher As Voucher
                    mVoucher = New Voucher(VoucherOriginEnum.CashJournal)
                    mVoucher.VoucherNo = dt.CashSpecificationNo
                    mVoucher.VoucherDate = dt.PostingDate
                    mVoucher.Description = "Nulloppgjør"
                    mVoucher.Amount = 0.01D
                    mVoucher.Account = mSetup.SelviFenDifferenceAccount
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                    Voucher.AddVoucher(mVoucher, mVouchers)
                    mVoucher = New Voucher(VoucherOriginEnum.CashJournal)
                    mVoucher.VoucherNo = dt.CashSpecificationNo
                    mVoucher.VoucherDate = dt.PostingDate
                    mVoucher.Description = "Nulloppgjør"
                    mVoucher.Amount = -0.01D
                    mVoucher.Account = mSetup.SelviFenDifferenceAccount
                    If mSetup.PostDepartment Then
                        If dt.SelviFenGroup.Department.ID > 0 Then
                            mVoucher.Department = dt.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            mVoucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            mVoucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    mVoucher.AccountType = AccountTypeEnum.CashBankOther
                    If mVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                    ' The second line is appended straight to the list.
                    mVouchers.Add(mVoucher)
                End If
            Next
        End If

        ' The final order comes from Voucher's own default comparison.
        mVouchers.Sort()
    End Sub

    ''' <summary>
    ''' Prints the calculated vouchers under the current heading, or only previews them when preview
    ''' is set.
    ''' </summary>
    Public Sub PrintVouchersA4(printer As String, Optional preview As Boolean = False)
        If preview Then
            Voucher.PreviewVouchersA4(printer, mVouchers, mHeading)
        Else
            Voucher.PrintVouchersA4(printer, mVouchers, mHeading)
        End If
    End Sub

    ''' <summary>
    ''' Sends the ledger PDF through the local mail client. The PDF is saved to a temp file and
    ''' attached under a readable name, with any character that is invalid in file names replaced by
    ''' an underscore. The temp file is deleted after the send attempt. Any error other than the
    ''' user cancelling is shown in a message box.
    ''' </summary>
    Public Sub Email()
        Dim mPDFDoc As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(String.Empty, mVouchers, mHeading)
        Dim mFilename As String = Path.GetTempFileName
        mPDFDoc.Save(mFilename)
        Dim mAttachments(0) As PELLANOR.SimpleMapi.FileInfo
        mAttachments(0).FileName = "Kassejournal " & mCashJournalNo.ToString & " - Hovedbok.pdf"
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars
            mAttachments(0).FileName = mAttachments(0).FileName.Replace(c, "_")
        Next
        mAttachments(0).PathName = mFilename
        If Not PELLANOR.SimpleMapi.SendMail(String.Empty, String.Empty, "Kassejournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er kassejournal " & mCashJournalNo & " fra " & Setup.SharedName, mAttachments) Then
            ' This exact message text is how a user cancel is told apart from a real failure.
            If PELLANOR.SimpleMapi.Error <> "Bruker avbrøt sending" Then
                MsgBox(PELLANOR.SimpleMapi.Error)
            End If
        End If
        IO.File.Delete(mFilename)
    End Sub

    ''' <summary>
    ''' The same ledger PDF as in Email, for callers that save or show it themselves.
    ''' </summary>
    Public Function GetPdf() As C1.C1Pdf.C1PdfDocument
        Return Voucher.GetPdf(String.Empty, mVouchers, mHeading)
    End Function

    ''' <summary>
    ''' Writes the accounting import file and, when an accountant address is set, mails it with the
    ''' ledger PDF and optional settlement PDFs. Returns True whenever it set Message, including on
    ''' errors and when nothing was calculated. Returns False only when accounting export is
    ''' switched off, and then leaves Message as it was. The icon tells problems from success.
    ''' </summary>
    Public Function GenerateElectronicVouchers() As Boolean
        ' Cleared so that a help link from an earlier export is not shown with this result.
        mHelpUrl = Nothing
        If mVouchers.Count > 0 Then
            If mSetup Is Nothing Then mSetup = New Setup
            If mSetup.AccountingJournalType > AccountingJournalTypeEnum.None Then
                Dim mAttachments As New Dictionary(Of Integer, List(Of PELLANOR.no.galderel.webservices.EmailAttachment))
                ' Settlement PDFs are keyed like the vouchers: under the journal number in compact
                ' mode, otherwise under each cash specification number. Each key collects a Z
                ' report and a bank terminal reconciliation per settlement.
                If SetupUI.GetCashJournalWithSelvifens() Then
                    Dim pdt As New PrintSelviFen
                    For Each dt As SelviFen In mSelviFens
                        Dim CashSpec As Integer
                        If mCompact Then
                            CashSpec = mCashJournalNo
                        Else
                            CashSpec = dt.CashSpecificationNo
                        End If
                        If Not mAttachments.ContainsKey(CashSpec) Then mAttachments.Add(CashSpec, New List(Of PELLANOR.no.galderel.webservices.EmailAttachment))
                        pdt.SelviFen = dt
                        Dim d As C1.C1Pdf.C1PdfDocument = pdt.GetPdf
                        Using s As New IO.MemoryStream
                            d.Save(s)
                            mAttachments(CashSpec).Add(PELLANOR.Email.MakeAttachment(s.ToArray, "Z-Rapport " & dt.CashSpecificationNo & ".pdf", PELLANOR.no.galderel.webservices.AttachmentTypeEnum.Unknown, 0))
                        End Using
                        d = pdt.GetITUReconciliationPdf
                        Using s As New IO.MemoryStream
                            d.Save(s)
                            mAttachments(CashSpec).Add(PELLANOR.Email.MakeAttachment(s.ToArray, "Bankterminalutskrift for Z-Rapport " & dt.CashSpecificationNo & ".pdf", PELLANOR.no.galderel.webservices.AttachmentTypeEnum.Unknown, 0))
                        End Using
                    Next
                End If

                Dim FileName As String = String.Empty
                ' Takes the configured journal path, or the default path when that is empty; e.g.
                ' a folder X gives X\CJ57.txt for journal 57. With neither set, the name is rooted
                ' at the current drive.
                If PELLANOR.ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) <> String.Empty Then
                    FileName = PELLANOR.ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) & "\CJ" & mCashJournalNo & ".txt"
                Else
                    FileName = "\CJ" & mCashJournalNo & ".txt"
                End If
                ' A missing folder is created. If that fails, the file falls back to the
                ' drive-root name rather than aborting.
                Dim dr As New IO.DirectoryInfo(Path.GetDirectoryName(FileName))
                If Not dr.Exists Then
                    Try
                        dr.Create()
                    Catch ex As Exception
                        FileName = "\CJ" & mCashJournalNo & ".txt"
                    End Try
                End If
                Dim cvfiles As List(Of String)
                Try
                    ' VouchersToDisk writes the import file and returns the files it produced,
                    ' which are attached to the accountant mail. A WarningException from it can
                    ' carry a help URL.
                    cvfiles = ElectronicVouchers.VouchersToDisk(FileName, mVouchers, mSetup.AccountingJournalType, mCashJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo, Nothing, mAttachments)
                Catch ex As WarningException
                    mMessage = "Feilmelding ved generering av elektroniske bilag for kassejournal " & mCashJournalNo & "." & vbCrLf & vbCrLf & _
                        "Melding fra regnskapssystemet:" & vbCrLf & _
                        ex.Message
                    mHelpUrl = ex.HelpUrl
                    mMessageIcon = MessageBoxIcon.Exclamation
                    ' An export error ends here with True and Exclamation, and nothing is mailed.
                    Return True
                Catch ex As Exception
                    mMessage = "Feilmelding ved generering av elektroniske bilag for kassejournal " & mCashJournalNo & "." & vbCrLf & vbCrLf & _
                        "Melding fra regnskapssystemet:" & vbCrLf & _
                        ex.Message
                    mMessageIcon = MessageBoxIcon.Exclamation
                    Return True
                End Try
                ' The success text is set first; the mail steps below only append to it and may
                ' raise the icon to Exclamation.
                mMessage = "Regnskapsfil er generert (" & FileName & ")"
                mMessageIcon = MessageBoxIcon.None
                'Lag hovedbok
                If mSetup.AccountantEmail <> String.Empty Then
                    ' Mail attachments are the import files, then the ledger PDF, then the
                    ' settlement PDFs. A failure while building the PDF only adds a warning, and
                    ' the mail is still sent.
                    Dim AttachmentList As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)
                    For Each c As String In cvfiles
                        AttachmentList.Add(PELLANOR.Email.MakeAttachment(c, Nothing, PELLANOR.no.galderel.webservices.AttachmentTypeEnum.Unknown, 0))
                    Next
                    Try
                        Dim PDFDoc As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(mSetup.Printer, mVouchers, mHeading)
                        Dim mMemorySteam As New System.IO.MemoryStream
                        PDFDoc.Save(mMemorySteam)
                        AttachmentList.Add(PELLANOR.Email.MakeAttachment(mMemorySteam.ToArray, "Kassejournal " & mCashJournalNo & " - Hovedbok.pdf", PELLANOR.no.galderel.webservices.AttachmentTypeEnum.Unknown, 0))
                    Catch ex As Exception
                        mMessage &= vbCrLf & "Feilmelding ved generering av PDF for kassejournal " & mCashJournalNo & "(" & ex.Message & ")."
                        mMessageIcon = MessageBoxIcon.Exclamation
                    End Try
                    If SetupUI.GetCashJournalWithSelvifens() Then
                        For Each l As List(Of PELLANOR.no.galderel.webservices.EmailAttachment) In mAttachments.Values
                            For Each e As PELLANOR.no.galderel.webservices.EmailAttachment In l
                                AttachmentList.Add(e)
                            Next
                        Next
                    End If
                    ' An empty return string is taken as success. Any other text is appended to
                    ' the message as the reason, with a warning icon.
                    Dim smail As String = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, mSetup.AccountantEmail, String.Empty, String.Empty, _
                                           "Kassejournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, _
                                           "Her er kassejournal " & mCashJournalNo & " fra " & mSetup.Name & vbCrLf & vbCrLf & _
                                           "Vedlagt er filer for import i regnskap samt pdf filer med spesifikasjon og regnskapsbunt." & vbCrLf & vbCrLf & _
                                           String.Format(My.Resources.LocalizedStrings.AccountingJournalEmailFooter, mSetup.DitributorName, mSetup.DistributorPhone, mSetup.DistributorEmail), _
                                           AttachmentList.ToArray)
                    If String.IsNullOrEmpty(smail) Then
                        mMessage &= vbCrLf & "Kassejournal " & mCashJournalNo & " er sendt til " & mSetup.AccountantEmail
                    Else
                        mMessage &= vbCrLf & "Kunne ikke sende kassejournal " & mCashJournalNo & " på mail. (" & smail & ")"
                        mMessageIcon = MessageBoxIcon.Exclamation
                    End If
                End If
                ' True even after a mail failure; the icon carries the outcome.
                Return True
            Else
                Return False
            End If
        Else
            ' Nothing was calculated. This is reported with an information icon, not Exclamation,
            ' so the background run does not count it as a warning.
            mMessage = "Ingen bilag å sende"
            mMessageIcon = MessageBoxIcon.Asterisk
            Return True
        End If
    End Function

End Class
