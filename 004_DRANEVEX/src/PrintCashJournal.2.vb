' Builds cash journals: it turns a set of till settlements (SelviFen records) into balanced
' accounting vouchers, then prints, previews, emails or exports them as electronic accounting
' files. A caller first picks the settlements with one of the public CalculateVouchers overloads:
' by existing journal number, by date range, or all unjournaled settlements up to a given number,
' which also reserves a new journal number. Each overload feeds the private CalculateVouchers,
' which fills mVouchers. For a new journal the caller must then call PrintOK to commit the journal
' number written onto each settlement, or PrintNotOk to release it; for the reprint overloads both
' do nothing. The shared members run the same sequence unattended on a BackgroundWorker, guarded
' by a system lock, and report the outcome to the administrator by email.
Imports System.ComponentModel
Imports PELLANOR

Public Class PrintCashJournal
    '#Region " Events "

    Public Event StatusChanged(ByVal Status As String)

    '#End Region

    '#Region "Private declarations"

    Private mSelviFens As SmartList(Of SelviFen)
    ''' <summary>
    ''' Vouchers produced by the private CalculateVouchers. Every print, PDF, email and export
    ''' method reads this list, so one of the CalculateVouchers overloads must run first.
    ''' </summary>
    Private mVouchers As List(Of Voucher)
    ''' <summary>
    ''' Journal number used as the voucher number in compact mode and in file names and headings.
    ''' For a new journal it comes from Setup.GetNextCashJournalNo.
    ''' </summary>
    Private mCashJournalNo As Integer
    ''' <summary>
    ''' True only after the overload that reserves a fresh journal number has found settlements.
    ''' PrintOK and PrintNotOk act only while it is set, so reprints never commit or release a
    ''' number.
    ''' </summary>
    Private mMustVerify As Boolean

    Private mCurrentPos As Integer
    ''' <summary>
    ''' Created on first use by CalculateVouchers or GenerateElectronicVouchers, then reused for the
    ''' account and department settings.
    ''' </summary>
    Private mSetup As Setup
    Private mPrintDocument As Printing.PrintDocument
    ''' <summary>
    ''' Title passed to the voucher printout and the PDFs. Each overload builds it from the journal
    ''' number or the date range.
    ''' </summary>
    Private mHeading As String
    ''' <summary>
    ''' Result text of the last GenerateElectronicVouchers call. That method also returns True on
    ''' errors, so this text and MessageIcon are what tell the caller whether anything went wrong.
    ''' </summary>
    Private mMessage As String
    Private mHelpUrl As String
    Private mMessageIcon As MessageBoxIcon

    ''' <summary>
    ''' Shared across all instances so the UI can poll the unattended run. It is True only while
    ''' DoAutoJournal holds the lock.
    ''' </summary>
    Private Shared mAutoJournalRunning As Boolean
    ''' <summary>
    ''' Last progress text of the unattended run. It is updated from DoAutoJournal's own steps and
    ''' from StatusChanged of the instance doing the work.
    ''' </summary>
    Private Shared mAutoJournalLastStatus As String

    ''' <summary>
    ''' After GenerateElectronicVouchers, Exclamation means a failure or warning. DoAutoJournal
    ''' checks for exactly this value when it decides whether to report warnings.
    ''' </summary>
    Public ReadOnly Property MessageIcon() As MessageBoxIcon
        Get
            Return mMessageIcon
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

    ''' <summary>
    ''' Help link taken from a WarningException thrown by the export. It is reset at the start of
    ''' every GenerateElectronicVouchers call.
    ''' </summary>
    Public ReadOnly Property HelpUrl() As String
        Get
            Return mHelpUrl
        End Get
    End Property

    ''' <summary>
    ''' Journal number of the current selection: the reserved number for a new journal, or the
    ''' requested number for a reprint by number.
    ''' </summary>
    Public ReadOnly Property JournalNo() As Integer
        Get
            Return mCashJournalNo
        End Get
    End Property

    '#End Region

    '#Region "shared Functions"
    Public Shared ReadOnly Property AutoJournalRunning() As Boolean
        Get
            Return mAutoJournalRunning
        End Get
    End Property

    Public Shared ReadOnly Property AutoJournalLastStatus() As String
        Get
            Return mAutoJournalLastStatus
        End Get
    End Property

    ' dette er en periødisk kjør, uansett tid
    Private Shared mWorker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Creates the single shared worker on the first call and wires its handlers once; later calls
    ''' reuse it. A call made while a run is still busy is ignored, not queued, so this process
    ''' never starts overlapping runs.
    ''' </summary>
    Public Shared Sub RunJournalAsync()
        If mWorker Is Nothing Then
            mWorker = New System.ComponentModel.BackgroundWorker
            ' Must be True, otherwise BackgroundWorker.CancelAsync throws. CancelAsyncJournal
            ' checks the same flag before calling it.
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf bw_DoWork
            AddHandler mWorker.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        End If
        If Not mWorker.IsBusy Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Only requests cancellation. DoAutoJournal notices the request before each lock attempt and
    ''' during every 2 second wait, and a cancelled run makes the completion handler send nothing.
    ''' </summary>
    Public Shared Sub CancelAsyncJournal()
        If mWorker IsNot Nothing AndAlso mWorker.WorkerSupportsCancellation Then
            mWorker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It picks the cut-off date from the configured journal type and
    ''' passes it to DoAutoJournal, whose FunctionResult becomes e.Result for the completion
    ''' handler.
    ''' </summary>
    Private Shared Sub bw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim JournalType As JournalType = SetupUI.GetCashJournalType
        Select Case JournalType
            Case DRANEVEX.JournalType.Manual
                ' Manual journals are never run in the background. Result.None makes the
                ' completion handler send no email.
                e.Result = New FunctionResult(Result.None, String.Empty)
            Case Else
                Select Case JournalType
                    Case DRANEVEX.JournalType.Daily
                        ' Daily: the cut-off is the same time yesterday.
                        e.Result = DoAutoJournal(Now.AddDays(-1), sender, e)
                    Case DRANEVEX.JournalType.Weekly
                        ' With Monday as the first day, Weekday returns 1 for Monday through 7 for
                        ' Sunday, so subtracting it lands on the previous Sunday. On a Wednesday,
                        ' for example, this is Now minus 3 days.
                        e.Result = DoAutoJournal(Now.AddDays(-Weekday(Now, FirstDayOfWeek.Monday)), sender, e)
                    Case DRANEVEX.JournalType.Monthly
                        ' Subtracting the day of the month gives the last day of the previous
                        ' month. On the 15th, for example, this is Now minus 15 days.
                        e.Result = DoAutoJournal(Now.AddDays(-Now.Day), sender, e)
                    Case Else
                        Exit Select
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Runs when the worker finishes. A cancelled run reports nothing. An exception, including the
    ''' WarningException thrown when saving fails, goes to the administrator by email and to
    ''' Licence.ReportError. Otherwise the FunctionResult decides which email is sent.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Cancelled Then
            If e.Error IsNot Nothing Then
                ' noe feilet
                SetupUI.SendAdminEmail("Automatisk kassejournal feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, e.Error.Message & If(e.Error.InnerException IsNot Nothing, vbNewLine & vbNewLine & "(" & e.Error.InnerException.Message & ")", String.Empty))
                Licence.ReportError(e.Error)
            Else
                ' e.Result er et FunctionResult
                Dim Res As FunctionResult = CType(e.Result, FunctionResult)
                Select Case Res.Result
                    ' None means nothing was journaled (no settlements, no lock, or cancellation),
                    ' so no email is sent.
                    Case Result.None
                    Case Result.Ok, Result.Info
                        SetupUI.SendAdminEmail("Automatisk kassejournal OK for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbNewLine & vbNewLine & "Automatisk kassajournal er kjørt")
                    Case Result.Warning
                        ' Res.Message holds the export warnings joined at the end of
                        ' DoAutoJournal.
                        SetupUI.SendAdminEmail("Automatisk kassejournal utført med advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbNewLine & vbNewLine & "Automatisk kassajournal er kjørt, men med advarsler:" & vbNewLine & Res.Message)
                End Select

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds and commits one new cash journal covering every unjournaled settlement up to the last
    ''' settlement number found for dt. The loop repeats only while another holder has the system
    ''' lock: each retry waits 15 times 2 seconds, and once 300 seconds have passed since Start it
    ''' gives up with Result.None. Every Exit Function inside the Using disposes the lock and runs
    ''' the Finally that clears AutoJournalRunning.
    ''' </summary>
    Private Shared Function DoAutoJournal(ByVal dt As Date, ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) As FunctionResult
        Dim worker As ComponentModel.BackgroundWorker = CType(sender, ComponentModel.BackgroundWorker)
        ' Start time of the run, used to cap lock waiting at 300 seconds.
        Dim Start As Date = Now
        Do
            ' Checked before each lock attempt, so a cancel during the waits ends the run without
            ' touching any data.
            If worker.CancellationPending Then
                e.Cancel = True
                DoAutoJournal = New FunctionResult(Result.None, String.Empty)
                Exit Do
            End If
            ' A lock of type SystemObject with id 0 serialises journal runs across users and
            ' machines. It is released when the Using ends, on every exit path.
            Using LockCashJournal As New Lock(LockObjectType.SystemObject, 0, My.User.Name, 60)
                Select Case LockCashJournal.Lock
                    Case LockResult.Success
                        ' Set only once the lock is held, and cleared by the Finally below on
                        ' every exit from the Try.
                        mAutoJournalRunning = True
                        mAutoJournalLastStatus = "Starter autojournal"
                        Try
                            ' The highest settlement number for the cut-off date bounds the
                            ' journal. Nothing means there is nothing to journal for that period.
                            Dim LastCASHNO As Integer? = SelviFen.GetLastCashSpecificationNo(dt)
                            If Not LastCASHNO.HasValue Then
                                DoAutoJournal = New FunctionResult(Result.None, String.Empty)
                                Exit Function
                            End If

                            Dim PCJ As New DRANEVEX.PrintCashJournal
                            ' Forwards the instance's progress texts to the shared status that the
                            ' UI reads.
                            AddHandler PCJ.StatusChanged, Sub(status) mAutoJournalLastStatus = status
                            Try
                                ' This overload reserves a journal number only when settlements
                                ' exist. False means none were found, so no number is held and
                                ' nothing needs releasing.
                                If Not PCJ.CalculateVouchers(SetupUI.GetCashJournalCompact, LastCASHNO.Value) Then
                                    DoAutoJournal = New FunctionResult(Result.None, String.Empty)
                                    Exit Function
                                End If
                            Catch EX As Exception
                                ' Releases the journal number reserved by CalculateVouchers,
                                ' because the settlements will not be committed. The exception is
                                ' then logged and rethrown to the completion handler.
                                PCJ.PrintNotOk()
                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal feilet: " & EX.ToString)
                                Throw
                            End Try

                            Try
                                ' The count is the number of settlements about to be committed.
                                mAutoJournalLastStatus = String.Format("Oppdaterer dagsoppgjør med journalnummer ({0} stk)", PCJ.mSelviFens.Count)
                                ' Commits the journal number written onto each settlement. This
                                ' happens before the export, so the settlements stay journaled
                                ' even if the file or email step fails; those failures become
                                ' warnings instead.
                                PCJ.PrintOK()
                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal godkjent")
                            Catch ex2 As Exception
                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal feilet ved lagring av ordrene: " & ex2.ToString)
                                ' Wrapped so the completion handler's error email carries a
                                ' readable text, while the original error stays available as
                                ' InnerException.
                                Throw New ComponentModel.WarningException("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", ex2)
                            End Try

                            mAutoJournalLastStatus = "Sender elektroniske bilag"
                            Dim ValidateMessages As New List(Of String)

                            ' GenerateElectronicVouchers also returns True on failure, so the
                            ' icon, not the return value, decides whether a warning is recorded.
                            If PCJ.GenerateElectronicVouchers _
                                AndAlso PCJ.MessageIcon = MessageBoxIcon.Exclamation Then
                                ValidateMessages.Add(PCJ.Message)
                                If Not String.IsNullOrWhiteSpace(PCJ.HelpUrl) Then
                                    ValidateMessages.Add("Link: " & PCJ.HelpUrl)
                                End If
                            End If
                            mAutoJournalLastStatus = "Ferdig"
                            ' With no warning texts the result is Ok. Otherwise the texts are
                            ' logged and returned joined by CRLF as a Warning.
                            If ValidateMessages.Count = 0 Then
                                DoAutoJournal = New FunctionResult(Result.Ok, String.Empty)
                            Else
                                ' The warnings also go to the cash journal log, so they are kept
                                ' apart from the email.
                                Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk kassajournal advarsler: " & vbCrLf & Join(ValidateMessages.ToArray, vbCrLf))
                                DoAutoJournal = New FunctionResult(Result.Warning, Join(ValidateMessages.ToArray, vbCrLf))
                            End If
                            Exit Function
                        Catch EX As Exception
                            Throw
                        Finally
                            mAutoJournalRunning = False
                        End Try
                    ' Another run holds the lock. While fewer than 300 seconds have passed since
                    ' Start, this waits about 30 seconds in 2 second steps, checking for
                    ' cancellation at each step, and then the Do loop tries again.
                    Case LockResult.LockFailedAllreadyLocked
                        ' Example: at 250 seconds a further 30 second wait still starts, so the
                        ' run can keep trying for a little over 300 seconds in all.
                        If Now.Subtract(Start).TotalSeconds < 300 Then
                            For I As Integer = 1 To 15
                                If worker.CancellationPending Then
                                    e.Cancel = True
                                    DoAutoJournal = New FunctionResult(Result.None, String.Empty)
                                    Exit Function
                                End If
                                Threading.Thread.Sleep(2000)
                            Next
                        Else
                            DoAutoJournal = New FunctionResult(Result.None, String.Empty)
                            Exit Function
                        End If
                    ' Any other lock result ends the run quietly with Result.None.
                    Case Else
                        DoAutoJournal = New FunctionResult(Result.None, String.Empty)
                        Exit Function
                End Select
            End Using
        Loop
    End Function

    '#End Region

    Public Sub PrintNotOk()
        ' Gives back the journal number when a new journal is abandoned. For reprints mMustVerify
        ' is False and nothing happens.
        If mMustVerify Then
            Setup.ReleaseCashJournalNo(mCashJournalNo)
        End If
    End Sub

    ''' <summary>
    ''' Commits the settlement changes made by CalculateVouchers, above all the journal number set
    ''' on each settlement. It does nothing for reprints. Call it after the vouchers are accepted;
    ''' without it the settlements stay unjournaled.
    ''' </summary>
    Public Sub PrintOK()
        If mMustVerify Then
            mSelviFens.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Reprint of an existing journal. It loads the settlements that already carry that journal
    ''' number, sorts them by settlement number and recalculates the vouchers without reserving or
    ''' committing anything. The log entry marks the run as a copy.
    ''' </summary>
    Public Sub CalculateVouchers(ByVal CashJournalNo As Integer, ByVal Compact As Boolean)
        mCashJournalNo = CashJournalNo
        mMustVerify = False
        mHeading = "Kassejournal " & mCashJournalNo
        mSelviFens = New SmartList(Of SelviFen)("AccountingJournalNo=" & CashJournalNo)
        ' Sorted by settlement number before the calculation, so the last settlement, whose date
        ' compact mode uses, is the highest-numbered one.
        mSelviFens.ApplySort(TypeDescriptor.GetProperties(GetType(SelviFen)).Find("CashSpecificationNO", True), System.ComponentModel.ListSortDirection.Ascending)
        CalculateVouchers(Compact)
        Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Reprint for a period. It loads journaled settlements with a positive settlement number whose
    ''' PostingDate falls on or after FromDate and before the day after ToDate, so both end days are
    ''' included in full.
    ''' </summary>
    Public Sub CalculateVouchers(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Compact As Boolean)
        mMustVerify = False
        mHeading = "Kassejournal fra " & FromDate.ToShortDateString & " til " & ToDate.ToShortDateString
        ' Dates are written with the invariant culture, so the filter text does not depend on the
        ' machine's date format. Example: FromDate on the 3rd and ToDate on the 5th give
        ' PostingDate >= the 3rd and < the 6th.
        mSelviFens = New SmartList(Of SelviFen)("AccountingJournalNo<>0 and CashSpecificationNO>0 and PostingDate>='" & FromDate.Date.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "' and PostingDate<'" & ToDate.Date.AddDays(1).ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'")
        mSelviFens.ApplySort(TypeDescriptor.GetProperties(GetType(SelviFen)).Find("CashSpecificationNO", True), System.ComponentModel.ListSortDirection.Ascending)
        CalculateVouchers(Compact)
        Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Starts a new journal from every settlement that has no journal number yet and whose
    ''' settlement number is positive and at most IncludingCashSpecificationNo. With none found it
    ''' returns False without reserving a number. Otherwise it reserves the next journal number,
    ''' which PrintOK or PrintNotOk must then settle.
    ''' </summary>
    Public Function CalculateVouchers(ByVal Compact As Boolean, ByVal IncludingCashSpecificationNo As Integer) As Boolean
        ' Settlements with a null or zero journal number count as not yet journaled.
        mSelviFens = New SmartList(Of SelviFen)("(AccountingJournalNo is null or AccountingJournalNo=0) and CashSpecificationNO>0 and CashSpecificationNO<=" & IncludingCashSpecificationNo)
        If mSelviFens.Count > 0 Then
            ' From here on the caller owns the reserved number and must finish with PrintOK or
            ' PrintNotOk.
            mMustVerify = True
            ' The number is reserved before the year filter below is applied, and the heading and
            ' the log use it straight away.
            mCashJournalNo = Setup.GetNextCashJournalNo()
            mHeading = "Kassejournal " & mCashJournalNo
            Log.WriteLog(LogTypeEnum.CashJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, mHeading)
            Dim PostingDateProp As System.ComponentModel.PropertyDescriptor = TypeDescriptor.GetProperties(GetType(SelviFen)).Find("PostingDate", True)
            ' Sorted by PostingDate so that item 0 is the earliest settlement, which the filter
            ' below relies on.
            mSelviFens.ApplySort(PostingDateProp, ListSortDirection.Ascending)
            ' Keeps the journal within one calendar year. If the earliest PostingDate falls in
            ' year Y, only settlements dated before 1 January of Y+1 stay; later ones remain
            ' unjournaled for a later run.
            mSelviFens.SetFilter(New FilterExpression(FilterOperation.LessThan, PostingDateProp, "<" & New DateTime(mSelviFens(0).PostingDate.Year + 1, 1, 1).ToString("yyyy-MM-dd")))

            CalculateVouchers(Compact)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shared worker for all overloads. For each settlement it writes the journal number onto it
    ''' and adds one voucher per non-zero amount type. It then adds sales vouchers from the
    ''' settlements' orders, plus cash withdrawals and deposits, and balances each voucher number
    ''' against the rounding account. In non-compact mode it also adds a zero pair for settlements
    ''' with no vouchers. Any required account that is 0 throws a WarningException.
    ''' </summary>
    Private Sub CalculateVouchers(ByVal Compact As Boolean)
        RaiseEvent StatusChanged("Beregner bilag - Dagsoppgjørsføringer")
        ' Recreated on every call, so a recalculation never keeps vouchers from an earlier
        ' selection.
        mVouchers = New List(Of Voucher)
        If mSelviFens.Count > 0 Then
            If mSetup Is Nothing Then
                mSetup = New DRANEVEX.Setup
            End If
            ' In compact mode every voucher is dated with the last settlement's PostingDate. Which
            ' settlement is last depends on the sort the calling overload applied: settlement
            ' number for reprints, PostingDate for new journals.
            Dim LastPostingDate As Date = mSelviFens.Item(mSelviFens.Count - 1).PostingDate
            Dim Voucher As Voucher
            ' Looked up once, on the first e-purse load, and reused for the remaining settlements.
            Dim DefaultGiftArticle As Article = Nothing
            For Each SelviFen As SelviFen In mSelviFens
                ' Marks the settlement with this journal. For a new journal the change is kept
                ' only if PrintOK later calls AcceptChanges.
                SelviFen.SetAccountingJournalNo(mCashJournalNo)

                ' Cash posting: counted cash minus the expected balance. For example, 1050 counted
                ' against a balance of 1000 posts 50.
                If SelviFen.CountedCash - SelviFen.Balance <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    ' Compact mode gives every voucher the journal number and the last posting
                    ' date. Otherwise each voucher carries its own settlement number and date. The
                    ' same choice repeats for every voucher type below.
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    ' Every settlement voucher uses this same fixed description.
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.CountedCash - SelviFen.Balance
                    ' A CashAccount above 0 on the settlement group overrides the setup's cash
                    ' account.
                    If SelviFen.SelviFenGroup.CashAccount > 0 Then
                        Voucher.Account = SelviFen.SelviFenGroup.CashAccount
                    Else
                        Voucher.Account = mSetup.CashAccount
                    End If
                    ' Department chain used throughout: the settlement group's department, else
                    ' the setup department, else the standard department, and only while
                    ' PostDepartment is on. If none of them has an ID above 0, the voucher keeps
                    ' its default department.
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If

                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    ' Accounts above 9999 are treated as customer numbers: account 10023 looks up
                    ' customer 10023, while 1920 stays a cash/bank account. A customer that is
                    ' found is attached. If none is found, the setup flag decides whether the
                    ' voucher is still posted as a customer voucher.
                    If Voucher.Account > 9999 Then
                        Dim Customer As New Customer()
                        Customer.CustomerNo = Voucher.Account
                        If Customer.ID > 0 Then
                            Voucher.Customer = Customer
                        End If
                        If Not Voucher.Customer Is Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing() Then
                            Voucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    ' A zero account means the setup lacks this account. The throw aborts the
                    ' whole calculation.
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kontanter, kasse kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' The extra amount (tips) is posted negated.
                If SelviFen.ExtraAmountTotal <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = -SelviFen.ExtraAmountTotal
                    ' The extra account comes from the setup, not from the settlement group.
                    Voucher.Account = mSetup.ExtraAccount
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account > 9999 Then
                        Dim Customer As New Customer()
                        Customer.CustomerNo = Voucher.Account
                        If Customer.ID > 0 Then
                            Voucher.Customer = Customer
                        End If
                        If Not Voucher.Customer Is Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing() Then
                            Voucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for tips, tipskontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' The cash machine amount is posted unchanged, without the customer-number check.
                If SelviFen.CashMachineAmount <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.CashMachineAmount
                    Voucher.Account = mSetup.CashMachineAccount
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kontantautomat, kontoen for kontantautomat var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' Bank sales are posted here only when the settlement uses calculated values.
                If SelviFen.UseCalculatedValues AndAlso SelviFen.SalesBank <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.SalesBank
                    ' The bank interim account is used if set, with the settlement difference
                    ' account as fallback. The card-line offsets below use the same pair.
                    If mSetup.BankInterimAccount > 0 Then
                        Voucher.Account = mSetup.BankInterimAccount
                    Else
                        Voucher.Account = mSetup.SelviFenDifferenceAccount
                    End If
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' One voucher per non-zero payment card line. A line without its own account falls
                ' back to the standard bank account.
                For Each Line As SelviFenLine In SelviFen.SelviFenLines
                    If Line.Amount <> 0 Then
                        Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                        If Compact Then
                            Voucher.VoucherNo = mCashJournalNo
                            Voucher.VoucherDate = LastPostingDate
                        Else
                            Voucher.VoucherNo = SelviFen.CashSpecificationNo
                            Voucher.VoucherDate = SelviFen.PostingDate
                        End If
                        Voucher.Description = "KasseALTALIO"
                        ' Adds the line name after " - " when the card type is flagged for it.
                        If Line.ITUCard.SpecifyNameOnCashJournal Then Voucher.Description &= " - " & Line.Name
                        Voucher.Amount = Line.Amount
                        Voucher.AccountType = AccountTypeEnum.CashBankOther
                        If Line.Account = 0 Then
                            Voucher.Account = mSetup.StandardAccountingBankAccount
                        Else
                            Voucher.Account = CInt(Line.Account)
                        End If
                        If Voucher.Account > 9999 Then
                            Dim Customer As New Customer()
                            Customer.CustomerNo = Voucher.Account
                            If Customer.ID > 0 Then
                                Voucher.Customer = Customer
                            End If
                            If Not Voucher.Customer Is Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing() Then
                                Voucher.AccountType = AccountTypeEnum.Customer
                            End If
                        End If
                        If mSetup.PostDepartment Then
                            If SelviFen.SelviFenGroup.Department.ID > 0 Then
                                Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                            ElseIf mSetup.Department.ID > 0 Then
                                Voucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        ' Marked as a SelviFenLine voucher; the interim offset below is not.
                        Voucher.VoucherType = VoucherTypeEnum.SelviFenLine
                        If Voucher.Account = 0 Then
                            Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for bankkort, standard bankkortkonto var 0 (Sjekk oppsett)")
                        Else
                            DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                            ' With calculated values, each card line also gets an opposite entry
                            ' on the interim account. If SalesBank equals the sum of the lines,
                            ' the interim account balances: SalesBank 500 with card lines of 300
                            ' and 200 gives +500, −300 and −200.
                            If SelviFen.UseCalculatedValues Then
                                Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                                If Compact Then
                                    Voucher.VoucherNo = mCashJournalNo
                                    Voucher.VoucherDate = LastPostingDate
                                Else
                                    Voucher.VoucherNo = SelviFen.CashSpecificationNo
                                    Voucher.VoucherDate = SelviFen.PostingDate
                                End If
                                Voucher.Description = "KasseALTALIO"
                                Voucher.Amount = -Line.Amount
                                If mSetup.BankInterimAccount > 0 Then
                                    Voucher.Account = mSetup.BankInterimAccount
                                Else
                                    Voucher.Account = mSetup.SelviFenDifferenceAccount
                                End If
                                If mSetup.PostDepartment Then
                                    If SelviFen.SelviFenGroup.Department.ID > 0 Then
                                        Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                                    ElseIf mSetup.Department.ID > 0 Then
                                        Voucher.Department = mSetup.Department.DepartmentNo
                                    ElseIf mSetup.StandardDepartment.ID > 0 Then
                                        Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                                    End If
                                End If
                                Voucher.AccountType = AccountTypeEnum.CashBankOther
                                If Voucher.Account = 0 Then
                                    Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                                Else
                                    DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                                End If
                            End If
                        End If
                    End If
                Next

                ' The settlement difference is posted negated to the difference account.
                If SelviFen.Difference <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = -SelviFen.Difference
                    Voucher.Account = mSetup.SelviFenDifferenceAccount
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' Gift card amounts go to the setup's gift account.
                If SelviFen.GiftAmount <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.GiftAmount
                    Voucher.Account = mSetup.GiftAccount
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for gavekort, gavekort kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' Returns net of credit notes. For example, 300 returned and 100 credited posts
                ' 200 to the return account.
                If SelviFen.ReturnAmount - SelviFen.CreditAmount <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.ReturnAmount - SelviFen.CreditAmount
                    Voucher.Account = mSetup.ReturnAccount
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for tilgodelapp, tilgodelapp kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' The check amount goes to the cash withdrawal account, the same account the cash
                ' withdrawals below use.
                If SelviFen.CheckAmount <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.CheckAmount
                    Voucher.Account = mSetup.CashWithDrawalAccount
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kasseuttak, kasseuttaks kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' Amounts sent to hotel booking get the customer-number check, since the booking
                ' account may be a customer number.
                If SelviFen.SentToBooking <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.SentToBooking
                    Voucher.Account = mSetup.SentToBookingAccount
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account > 9999 Then
                        Dim Customer As New Customer()
                        Customer.CustomerNo = Voucher.Account
                        If Customer.ID > 0 Then
                            Voucher.Customer = Customer
                        End If
                        If Not Voucher.Customer Is Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing() Then
                            Voucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for hotellbooking, Sett på rom kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' The mobile payment amount goes to its setup account, with the customer-number
                ' check.
                If SelviFen.Mobile_mCash <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.Mobile_mCash
                    Voucher.Account = mSetup.mCash_Account
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account > 9999 Then
                        Dim Customer As New Customer()
                        Customer.CustomerNo = Voucher.Account
                        If Customer.ID > 0 Then
                            Voucher.Customer = Customer
                        End If
                        If Not Voucher.Customer Is Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing() Then
                            Voucher.AccountType = AccountTypeEnum.Customer
                        End If
                    End If
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for mobilbetaling, mobilbetaling kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                If SelviFen.RoundingAmount <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.RoundingAmount
                    Voucher.Account = mSetup.RoundingAccount
                    ' Here the department is set even when PostDepartment is off.
                    If SelviFen.SelviFenGroup.Department.ID > 0 Then
                        Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                    ElseIf mSetup.Department.ID > 0 Then
                        Voucher.Department = mSetup.Department.DepartmentNo
                    ElseIf mSetup.StandardDepartment.ID > 0 Then
                        Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If

                ' Each counted foreign currency is posted as a local amount on the currency's own
                ' account, together with its ISO code and foreign amount. A non-zero currency
                ' difference adds a second voucher on the difference account, with the local
                ' difference negated and the foreign difference as an absolute value.
                For Each Currency As SelviFenCurrency In SelviFen.Currencies
                    If Currency.Amount <> 0 Then
                        Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                        If Compact Then
                            Voucher.VoucherNo = mCashJournalNo
                            Voucher.VoucherDate = LastPostingDate
                        Else
                            Voucher.VoucherNo = SelviFen.CashSpecificationNo
                            Voucher.VoucherDate = SelviFen.PostingDate
                        End If
                        Voucher.Description = "KasseALTALIO"
                        Voucher.Account = Currency.Currency.Account
                        ' Amount is the counted amount in local currency; CurrencyAmount holds the
                        ' counted foreign amount.
                        Voucher.Amount = Currency.CountedAmount
                        Voucher.Currency = Currency.Currency.ISO
                        Voucher.CurrencyAmount = Currency.CountedCurrency
                        If mSetup.PostDepartment Then
                            If SelviFen.SelviFenGroup.Department.ID > 0 Then
                                Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                            ElseIf mSetup.Department.ID > 0 Then
                                Voucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        Voucher.AccountType = AccountTypeEnum.CashBankOther
                        If Voucher.Account = 0 Then
                            ' The message names the currency, so the missing account can be found.
                            Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for valuta, valuta kontoen var 0 (Valuta: " & Currency.Currency.Name & ")")
                        Else
                            DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                        End If
                        If Currency.CurrencyDifference <> 0 Then
                            Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                            If Compact Then
                                Voucher.VoucherNo = mCashJournalNo
                                Voucher.VoucherDate = LastPostingDate
                            Else
                                Voucher.VoucherNo = SelviFen.CashSpecificationNo
                                Voucher.VoucherDate = SelviFen.PostingDate
                            End If
                            Voucher.Description = "KasseALTALIO"
                            Voucher.Account = mSetup.SelviFenDifferenceAccount
                            Voucher.Amount = -Currency.Difference
                            Voucher.Currency = Currency.Currency.ISO
                            ' The foreign difference is stored as an absolute value, while the
                            ' local amount carries the sign.
                            Voucher.CurrencyAmount = Math.Abs(Currency.CurrencyDifference)
                            If mSetup.PostDepartment Then
                                If SelviFen.SelviFenGroup.Department.ID > 0 Then
                                    Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                                ElseIf mSetup.Department.ID > 0 Then
                                    Voucher.Department = mSetup.Department.DepartmentNo
                                ElseIf mSetup.StandardDepartment.ID > 0 Then
                                    Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                                End If
                            End If
                            Voucher.AccountType = AccountTypeEnum.CashBankOther
                            If Voucher.Account = 0 Then
                                Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                            Else
                                DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                            End If
                        End If
                    End If
                Next
                ' Loaded e-purse value is posted to the account that GetAccount(0) returns for the
                ' posting group of the article loaded with "EGavekort". A zero result throws
                ' below.
                If SelviFen.LoadEPurseCards <> 0 Then
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = SelviFen.CashSpecificationNo
                        Voucher.VoucherDate = SelviFen.PostingDate
                    End If
                    Voucher.Description = "KasseALTALIO"
                    Voucher.Amount = SelviFen.LoadEPurseCards
                    If DefaultGiftArticle Is Nothing Then
                        DefaultGiftArticle = New Article("EGavekort")
                    End If
                    Voucher.Account = DefaultGiftArticle.PostingGroup.GetAccount(0)
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for tanking av elektronisk gavekort, fri kontoen på hovedgruppa til EGavekort var 0)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                End If
            Next

            ' Orders are fetched only when at least one settlement exists, because this section
            ' sits inside the Count check.
            RaiseEvent StatusChanged("Beregner bilag - Salgsføringer - Henter ordre")
            ' The caches must be filled before the order loop, which looks up settlements through
            ' Cache(Of SelviFen) using each order's InvoiceNo.
            Try
                Cache(Of Customer).FillCache(New SmartList(Of Customer)(True))
                Cache(Of Vat).FillCache(New SmartList(Of Vat)(True))
                Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                Cache(Of Article).FillCache(New SmartList(Of Article)("status=status"))
                ' The settlements themselves are cached, so order lines, withdrawals and deposits
                ' can find their settlement number and date.
                Cache(Of SelviFen).FillCache(mSelviFens)
                Cache(Of Project).FillCache(New SmartList(Of Project)(True))
                Cache(Of Department).FillCache(New SmartList(Of Department)(True))
                Cache(Of AcObject).FillCache(New SmartList(Of AcObject)(True))
                Cache(Of OrderLineRule).FillCache(New SmartList(Of OrderLineRule)(True))

                ' Orders of type 1 whose InvoiceNo matches one of the settlements' ids. In
                ' non-compact mode that InvoiceNo is used again to find the settlement in the
                ' cache.
                Dim Orders As New SmartList(Of Order)("ordertype=1 and invoiceno in (" & mSelviFens.GetIdString & ")")

                ' Progress is reported per order, for example "3/40".
                For I As Integer = 0 To Orders.Count - 1
                    RaiseEvent StatusChanged("Beregner bilag - Salgsføringer - Beregner " & I + 1 & "/" & Orders.Count)
                    ' CalculateVouchersFromOrderLines turns each order line into vouchers,
                    ' numbered and dated like the settlement vouchers above.
                    For Each OrderLine As OrderLine In Orders(I).OrderLines
                        If Compact Then
                            DRANEVEX.Voucher.CalculateVouchersFromOrderLines(OrderLine, OrderLine.Order, mCashJournalNo, LastPostingDate, mVouchers, "KasseALTALIO", mSetup.RoundingAccount, VoucherOriginEnum.CashJournal, 1)
                        Else
                            ' Non-compact numbering comes from the settlement the order belongs
                            ' to, looked up in Cache(Of SelviFen) by the order's InvoiceNo.
                            DRANEVEX.Voucher.CalculateVouchersFromOrderLines(OrderLine, OrderLine.Order, Cache(Of SelviFen).GetID(OrderLine.Order.InvoiceNo).CashSpecificationNo, Cache(Of SelviFen).GetID(OrderLine.Order.InvoiceNo).PostingDate, mVouchers, "KasseALTALIO", mSetup.RoundingAccount, VoucherOriginEnum.CashJournal, 1)
                        End If
                    Next

                Next

                RaiseEvent StatusChanged("Beregner bilag - Uttak og innskudd i kasse")
                ' Cash withdrawals recorded against these settlements go to the cash withdrawal
                ' account, with the department of their own settlement group.
                For Each CashWithDrawal As CashWithDrawal In New SmartList(Of CashWithDrawal)("InvoiceNo in (" & mSelviFens.GetIdString & ")")
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = Cache(Of SelviFen).GetID(CashWithDrawal.InvoiceNo).CashSpecificationNo
                        Voucher.VoucherDate = Cache(Of SelviFen).GetID(CashWithDrawal.InvoiceNo).PostingDate
                    End If
                    Voucher.Description = CashWithDrawal.Description
                    Voucher.Amount = CashWithDrawal.Amount
                    Voucher.Account = mSetup.CashWithDrawalAccount
                    If mSetup.PostDepartment Then
                        If CashWithDrawal.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = CashWithDrawal.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kasseuttak, kasseuttaks kontoen var 0 (Sjekk oppsett)")
                    Else
                        ' Added directly to the list, not through AddVoucher.
                        mVouchers.Add(Voucher)
                    End If
                Next
                ' Deposits become customer vouchers for an invoice paid in cash. The amount is
                ' negated, the KID and invoice number are kept, and the deposit date is the due
                ' date. The department comes from the deposit itself.
                For Each Deposit As Deposit In New SmartList(Of Deposit)("SelviFenID in (" & mSelviFens.GetIdString & ")")
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    Voucher.VoucherType = VoucherTypeEnum.InvoicePaidCash
                    If Compact Then
                        Voucher.VoucherNo = mCashJournalNo
                        Voucher.VoucherDate = LastPostingDate
                    Else
                        Voucher.VoucherNo = Cache(Of SelviFen).GetID(Deposit.SelviFenID).CashSpecificationNo
                        Voucher.VoucherDate = Cache(Of SelviFen).GetID(Deposit.SelviFenID).PostingDate
                    End If
                    Voucher.KidCode = Deposit.Kid
                    Voucher.InvoiceNo = Deposit.InvoiceNo
                    Voucher.Description = Deposit.Description
                    Voucher.Department = Deposit.Department.DepartmentNo
                    Voucher.Amount = -Deposit.Amount
                    Voucher.Account = Deposit.Customer.CustomerNo
                    Voucher.AccountType = AccountTypeEnum.Customer
                    Voucher.Customer = Deposit.Customer
                    Voucher.DueDate = Deposit.DepositDate
                    mVouchers.Add(Voucher)
                Next

                'rund av
                Dim VoucherSum As New Dictionary(Of Integer, Decimal)
                ' Together with VoucherSum this holds, per voucher number, the running total and
                ' the date for its balancing entry.
                Dim VoucherDate As New Dictionary(Of Integer, Date)
                ' Walks backwards so that RemoveAt does not shift the entries still to be visited.
                ' Entries whose Amount and BrtoAmount are both zero are dropped. The rest are
                ' summed per voucher number, and the date kept is that of the first entry met,
                ' which is the last in list order.
                For I As Integer = mVouchers.Count - 1 To 0 Step -1
                    ' BrtoAmount is also checked, so a zero-amount entry that has a gross amount
                    ' is kept.
                    If mVouchers(I).Amount = 0 AndAlso mVouchers(I).BrtoAmount = 0 Then
                        mVouchers.RemoveAt(I)
                    Else
                        If VoucherSum.ContainsKey(mVouchers(I).VoucherNo) Then
                            VoucherSum(mVouchers(I).VoucherNo) += mVouchers(I).Amount
                        Else
                            VoucherSum(mVouchers(I).VoucherNo) = mVouchers(I).Amount
                            VoucherDate(mVouchers(I).VoucherNo) = mVouchers(I).VoucherDate
                        End If
                    End If
                Next
                ' Any voucher number that does not net to zero gets one balancing entry on the
                ' rounding account. For example, voucher 17 summing to 0.03 gets −0.03, so each
                ' voucher number balances.
                For Each keyValue As KeyValuePair(Of Integer, Decimal) In VoucherSum
                    If keyValue.Value <> 0 Then
                        Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                        Voucher.VoucherNo = keyValue.Key
                        Voucher.VoucherDate = VoucherDate(keyValue.Key)
                        Voucher.Description = "KasseALTALIO"
                        Voucher.Amount = -keyValue.Value
                        Voucher.Account = mSetup.RoundingAccount
                        ' No settlement is in scope here, so the department chain starts at the
                        ' setup department.
                        If mSetup.PostDepartment Then
                            If mSetup.Department.ID > 0 Then
                                Voucher.Department = mSetup.Department.DepartmentNo
                            ElseIf mSetup.StandardDepartment.ID > 0 Then
                                Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                            End If
                        End If
                        Voucher.AccountType = AccountTypeEnum.CashBankOther
                        If Voucher.Account = 0 Then
                            Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
                        Else
                            DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                        End If
                    End If
                Next

                RaiseEvent StatusChanged("Ferdig beregnet...")
            Catch ex As Exception
                Throw
            Finally
                ' Cleared in Finally, so cached data does not outlive this calculation, even after
                ' a throw.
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

        ' In non-compact mode every settlement must appear in the journal. A settlement with no
        ' voucher of its own gets a +0.01 and −0.01 pair on the difference account, which nets to
        ' zero.
        If Not Compact Then
            For Each SelviFen As SelviFen In mSelviFens
                If mVouchers.Find(Function(v) v.VoucherNo = SelviFen.CashSpecificationNo) Is Nothing Then
                    Dim Voucher As Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    Voucher.VoucherNo = SelviFen.CashSpecificationNo
                    Voucher.VoucherDate = SelviFen.PostingDate
                    Voucher.Description = "Nulloppgjør"
                    Voucher.Amount = 0.01D
                    Voucher.Account = mSetup.SelviFenDifferenceAccount
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                    Else
                        DRANEVEX.Voucher.AddVoucher(Voucher, mVouchers)
                    End If
                    Voucher = New Voucher(VoucherOriginEnum.CashJournal)
                    Voucher.VoucherNo = SelviFen.CashSpecificationNo
                    Voucher.VoucherDate = SelviFen.PostingDate
                    Voucher.Description = "Nulloppgjør"
                    Voucher.Amount = -0.01D
                    Voucher.Account = mSetup.SelviFenDifferenceAccount
                    If mSetup.PostDepartment Then
                        If SelviFen.SelviFenGroup.Department.ID > 0 Then
                            Voucher.Department = SelviFen.SelviFenGroup.Department.DepartmentNo
                        ElseIf mSetup.Department.ID > 0 Then
                            Voucher.Department = mSetup.Department.DepartmentNo
                        ElseIf mSetup.StandardDepartment.ID > 0 Then
                            Voucher.Department = mSetup.StandardDepartment.DepartmentNo
                        End If
                    End If
                    Voucher.AccountType = AccountTypeEnum.CashBankOther
                    If Voucher.Account = 0 Then
                        Throw New ComponentModel.WarningException("Kunne ikke legge til bilag for kassediff, kassediff kontoen var 0 (Sjekk oppsett)")
                    Else
                        ' The second entry of the pair is appended directly, not through
                        ' AddVoucher.
                        mVouchers.Add(Voucher)
                    End If
                End If
            Next
        End If
        ' Sorted with Voucher's own comparison before anything prints or exports the list.
        mVouchers.Sort()
    End Sub

    ''' <summary>
    ''' Prints or previews mVouchers under mHeading. A CalculateVouchers overload must have run
    ''' first.
    ''' </summary>
    Public Sub PrintVouchersA4(ByVal printer As String, Optional ByVal preview As Boolean = False)
        If preview Then
            Voucher.PreviewVouchersA4(printer, mVouchers, mHeading)
        Else
            Voucher.PrintVouchersA4(printer, mVouchers, mHeading)
        End If
    End Sub

    ''' <summary>
    ''' Sends the journal PDF through the default mail client via SimpleMapi. The PDF is written to
    ''' a temp file and attached under a name in which invalid file-name characters are replaced by
    ''' underscores; the temp file is deleted after sending.
    ''' </summary>
    Public Sub Email()
        Dim pdf As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(String.Empty, mVouchers, mHeading)
        ' GetTempFileName creates an empty temp file, which Save then overwrites.
        Dim f As String = System.IO.Path.GetTempFileName
        pdf.Save(f)
        Dim attachments(0) As PELLANOR.SimpleMapi.FileInfo
        attachments(0).FileName = "Kassejournal " & mCashJournalNo & " - Hovedbok.pdf"
        For Each invalidChar As Char In System.IO.Path.GetInvalidFileNameChars
            attachments(0).FileName = attachments(0).FileName.Replace(invalidChar, "_")
        Next
        attachments(0).PathName = f

        If Not SimpleMapi.SendMail(String.Empty, String.Empty, "Kassejournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er kassejournal " & mCashJournalNo & " fra " & Setup.SharedName, attachments) _
               AndAlso SimpleMapi.Error <> "Bruker avbrøt sending" Then
            MsgBox(SimpleMapi.Error)
        End If
        ' Runs once SendMail has returned, whatever its result.
        System.IO.File.Delete(f)
    End Sub

    ''' <summary>
    ''' The same PDF as the printout, built without a printer.
    ''' </summary>
    Public Function GetPdf() As C1.C1Pdf.C1PdfDocument
        Return Voucher.GetPdf(String.Empty, mVouchers, mHeading)
    End Function

    ''' <summary>
    ''' Writes the journal as electronic accounting files and, when an accountant email is set,
    ''' mails them along with PDFs. It returns False only when no accounting journal type is
    ''' configured. In every other case, errors included, it returns True and reports through
    ''' Message and MessageIcon, so callers must check the icon.
    ''' </summary>
    Public Function GenerateElectronicVouchers() As Boolean
        ' Cleared so that a help link from an earlier call is not shown with this result.
        mHelpUrl = Nothing
        ' With no vouchers there is nothing to export; the result is True with an Asterisk icon.
        If mVouchers.Count > 0 Then
            If mSetup Is Nothing Then
                mSetup = New DRANEVEX.Setup
            End If
            ' An AccountingJournalType at or below Ingen means no accounting export is configured.
            If mSetup.AccountingJournalType > DRANEVEX.AccountingJournalType.Ingen Then
                Dim Path As String = String.Empty

                ' The file is CJ plus the journal number, placed in the folder that
                ' ObjectBase.IsNullOrEmpty picks from the configured and default paths. For
                ' example, journal 42 gives ...\CJ42.txt, or \CJ42.txt when no folder results.
                If ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) <> String.Empty Then
                    Path = ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) & "\CJ" & mCashJournalNo & ".txt"
                Else
                    Path = "\CJ" & mCashJournalNo & ".txt"
                End If

                ' GetDirectoryName of "\CJ42.txt" is the root, which exists, so creation is
                ' attempted only for configured folders.
                Dim DI As New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(Path))
                ' If the folder cannot be created, the file falls back to \CJ<number>.txt instead
                ' of failing.
                If Not DI.Exists Then
                    Try
                        DI.Create()
                    Catch ex As Exception
                        Path = "\CJ" & mCashJournalNo & ".txt"
                    End Try
                End If

                Dim FileNames As List(Of String)
                Try
                    ' VouchersToDisk returns the names of the files it wrote, which become the
                    ' email attachments. A WarningException from it also carries a help link.
                    FileNames = ElectronicVouchers.VouchersToDisk(Path, mVouchers, mSetup.AccountingJournalType, mCashJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo)
                Catch ex As ComponentModel.WarningException
                    ' The accounting system's own text is quoted after a fixed header naming the
                    ' journal.
                    mMessage = "Feilmelding ved generering av elektroniske bilag for kassejournal " & mCashJournalNo & "." & vbCrLf & vbCrLf & "Melding fra regnskapssystemet:" & vbCrLf & ex.Message
                    mHelpUrl = ex.HelpUrl
                    mMessageIcon = MessageBoxIcon.Exclamation
                    ' True with Exclamation: the export failed and nothing is mailed.
                    Return True
                Catch ex As Exception
                    mMessage = "Feilmelding ved generering av elektroniske bilag for kassejournal " & mCashJournalNo & "." & vbCrLf & vbCrLf & "Melding fra regnskapssystemet:" & vbCrLf & ex.Message
                    mMessageIcon = MessageBoxIcon.Exclamation
                    Return True
                End Try
                ' From here on the export has succeeded; email problems below only add to the
                ' message.
                mMessage = "Regnskapsfil er generert (" & Path & ")"
                mMessageIcon = MessageBoxIcon.None
                ' Without an accountant address the files are only written to disk.
                If mSetup.AccountantEmail <> String.Empty Then
                    'Send mail
                    Dim atts As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)
                    For Each FileName As String In FileNames
                        atts.Add(PELLANOR.Email.MakeAttachment(FileName, Nothing, PELLANOR.no.galderel.webservices.AttachmentTypeEnum.TextFile, 0))
                    Next
                    ' A failed PDF adds a note and the Exclamation icon, but the mail is still
                    ' sent with the remaining attachments.
                    Try
                        Dim PDF As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(mSetup.Printer, mVouchers, mHeading)
                        ' The PDF is built in memory and attached as bytes, without a temp file.
                        Dim MS As New System.IO.MemoryStream
                        PDF.Save(MS)

                        atts.Add(PELLANOR.Email.MakeAttachment(MS.ToArray, "Kassejournal " & mCashJournalNo & " - Hovedbok.pdf", PELLANOR.no.galderel.webservices.AttachmentTypeEnum.TextFile, 0))
                    Catch ex As Exception
                        mMessage &= vbCrLf & "Feilmelding ved generering av PDF for kassejournal " & mCashJournalNo & "(" & ex.Message & ")."
                        mMessageIcon = MessageBoxIcon.Exclamation
                    End Try


                    ' When the setting is on, adds a Z-report PDF and a bank terminal
                    ' reconciliation PDF for each settlement, named with the settlement number.
                    If SetupUI.GetCashJournalWithSelvifens() Then
                        Dim PCC As New PrintSelviFen()
                        For Each Selvifen As SelviFen In mSelviFens
                            PCC.SelviFen = Selvifen
                            Dim PDF As C1.C1Pdf.C1PdfDocument = PCC.GetPdf
                            Using MS As New System.IO.MemoryStream
                                PDF.Save(MS)
                                atts.Add(PELLANOR.Email.MakeAttachment(MS.ToArray, "Z-Rapport " & Selvifen.CashSpecificationNo & ".pdf", PELLANOR.no.galderel.webservices.AttachmentTypeEnum.TextFile, 0))
                            End Using
                            PDF = PCC.GetITUReconciliationPdf
                            Using MS As New System.IO.MemoryStream
                                PDF.Save(MS)
                                atts.Add(PELLANOR.Email.MakeAttachment(MS.ToArray, "Bankterminalutskrift for Z-Rapport " & Selvifen.CashSpecificationNo & ".pdf", PELLANOR.no.galderel.webservices.AttachmentTypeEnum.TextFile, 0))
                            End Using
                        Next
                    End If

                    Dim errText As String

                    ' An empty or Nothing result counts as success. Any other text is added to the
                    ' message and sets the icon to Exclamation.
                    errText = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, mSetup.AccountantEmail, String.Empty, String.Empty, _
                                              "Kassejournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, _
                                              "Her er kassejournal " & mCashJournalNo & " fra " & mSetup.Name & vbCrLf & vbCrLf & "Vedlagt er filer for import i regnskap samt pdf filer med spesifikasjon og regnskapsbunt." & vbCrLf & vbCrLf & String.Format(My.Resources.LocalizedStrings.AccountingJournalEmailFooter, mSetup.DitributorName, mSetup.DistributorPhone, mSetup.DistributorEmail), _
                                              atts.ToArray)

                    If String.IsNullOrEmpty(errText) Then
                        ' On success the recipient address is added to the message.
                        mMessage &= vbCrLf & "Kassejournal " & mCashJournalNo & " er sendt til " & mSetup.AccountantEmail
                    Else
                        mMessage &= vbCrLf & "Kunne ikke sende kassejournal " & mCashJournalNo & " på mail. (" & errText & ")"
                        mMessageIcon = MessageBoxIcon.Exclamation
                        Return True
                    End If
                End If
                ' The export is done, whether or not an email was sent.
                Return True
            Else
                Return False
            End If
        Else
            mMessage = "Ingen bilag å sende"
            mMessageIcon = MessageBoxIcon.Asterisk
            Return True
        End If

    End Function

End Class
