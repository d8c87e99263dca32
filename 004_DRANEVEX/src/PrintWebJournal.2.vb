' Turns unjournaled web-shop order shipments into accounting vouchers under a journal number, and
' can also rebuild vouchers for an existing journal number or a date range. A shared background
' worker runs the daily, weekly or monthly automatic journal under a lock. In that path,
' CalculateVouchers comes first. PrintOK then saves the journal numbers on the shipments, or
' PrintNotOk hands a reserved number back, and GenerateElectronicVouchers writes and mails the
' accounting files. Printing and PDF output page through the same shipment list, using a cursor
' and column layout that OnBeginPrint resets for each print run.
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.ComponentModel
Imports System.Linq
Imports PELLANOR

Public Class PrintWebJournal
    ''' <summary>
    ''' Raised while vouchers are calculated; the automatic journal copies each status into
    ''' AutoJournalLastStatus.
    ''' </summary>
    Public Event StatusChanged(Status As String)

    ''' <summary>
    ''' Vouchers built by the private CalculateVouchers; GenerateElectronicVouchers, PrintVouchersA4
    ''' and Email need it set first.
    ''' </summary>
    Private mVouchers As List(Of Voucher)
    ''' <summary>
    ''' Either the number reserved from Setup for a new journal or the number passed in for a copy.
    ''' </summary>
    Private mJournalNo As Integer
    ''' <summary>
    ''' True only when a new journal number was reserved, so PrintOK and PrintNotOk act only on new
    ''' journals and do nothing for copies or date-range reports.
    ''' </summary>
    Private mMustVerify As Boolean
    ''' <summary>
    ''' Index of the next shipment to print; it carries over between pages of one print run and is
    ''' reset in OnBeginPrint.
    ''' </summary>
    Private mCurrentPos As Integer
    Private mSetup As Setup
    Private mNetTotal As Decimal
    Private mTotal As Decimal
    ''' <summary>
    ''' Pages printed so far in the current run; 0 marks the first page, where column widths are
    ''' measured.
    ''' </summary>
    Private mCurrentPageNo As Integer
    ''' <summary>
    ''' Title printed on every page and used as the voucher report heading; "Spesifisert " is
    ''' prefixed when the specified layout is used.
    ''' </summary>
    Private mHeading As String

    ''' <summary>
    ''' Set by GenerateElectronicVouchers: Warning when something failed, None on success,
    ''' Information when there were no vouchers.
    ''' </summary>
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

    Private mMessage As String
    Private mHelpUrl As String
    Private mMessageIcon As MessageBoxIcon
    ''' <summary>
    ''' Shipments in the current journal, sorted by DateTime; both voucher calculation and the
    ''' printed specification read this list.
    ''' </summary>
    Private mOrderShipmentsToDo As SmartList(Of OrderShipment)

    ''' <summary>
    ''' Column widths and left positions for the printed specification, computed once on the first
    ''' page so every page shares the same layout.
    ''' </summary>
    Private mDeliveryDateWidth As Single
    Private mDeliveryDatePos As Single
    Private mOrderNoWidth As Single
    Private mOrderNoPos As Single
    Private mPaymentTypeWidth As Single
    Private mPaymentTypePos As Single
    Private mAccountWidth As Single
    Private mAccountPos As Single
    Private mAmountWidth As Single
    Private mAmountPos As Single

#Region "Async webjournal"
    Public ReadOnly Property JournalNo As Integer
        Get
            Return mJournalNo
        End Get
    End Property

    ''' <summary>
    ''' True only while DoAutoJournal holds the lock and is working on a journal, so callers can
    ''' poll it from another thread.
    ''' </summary>
    Public Shared ReadOnly Property AutoJournalRunning As Boolean
        Get
            Return mAutoJournalRunning
        End Get
    End Property
    Private Shared mAutoJournalRunning As Boolean

    Public Shared ReadOnly Property AutoJournalLastStatus As String
        Get
            Return mAutoJournalLastStatus
        End Get
    End Property
    Private Shared mAutoJournalLastStatus As String

    ''' <summary>
    ''' One worker shared by the whole application, created on first use.
    ''' </summary>
    Private Shared mWorker As BackgroundWorker

    ''' <summary>
    ''' Creates and wires the shared worker once; later calls reuse it and are ignored while a run
    ''' is still in progress, so two automatic journals never run at the same time from this
    ''' process.
    ''' </summary>
    Public Shared Sub RunJournalAsync()
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf bw_DoWork
            AddHandler mWorker.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        End If
        If Not mWorker.IsBusy Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Only sets a cancellation request. DoAutoJournal checks it before each lock attempt and while
    ''' waiting for the lock, not after the journal has started.
    ''' </summary>
    Public Shared Sub CancelAsyncJournal()
        If mWorker IsNot Nothing AndAlso mWorker.WorkerSupportsCancellation Then
            mWorker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Picks the last day that goes into the journal from the configured schedule and runs on the
    ''' worker thread; Manual returns a result without doing any work.
    ''' </summary>
    Private Shared Sub bw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Select Case SetupUI.GetWebJournalType
            Case JournalType.Manual
                e.Result = New FunctionResult
            Case JournalType.Daily
                ' Daily: include everything up to and including yesterday.
                e.Result = DoAutoJournal(Now.AddDays(-1), sender, e)
            Case JournalType.Weekly
                ' Weekday with Monday as the first day returns 1 for Monday through 7 for Sunday.
                ' On a Wednesday (3) this steps back three days to the previous Sunday, so the
                ' journal covers up to the end of last week.
                e.Result = DoAutoJournal(Now.AddDays(-Weekday(Now, FirstDayOfWeek.Monday)), sender, e)
            Case JournalType.Monthly
                ' Monthly: subtracting the day of the month gives the last day of the previous
                ' month; on the 15th, stepping back 15 days lands on that day.
                e.Result = DoAutoJournal(Now.AddDays(-Now.Day), sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Runs after the worker finishes; it sends a mail only for errors, Ok/NoRecord results and
    ''' warnings. A cancelled run and a Success result produce no mail.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Cancelled Then
            ' Unhandled errors from DoWork arrive here; the inner exception message is appended
            ' when there is one, for example the saving failure wrapped in a WarningException.
            If e.Error IsNot Nothing Then
                SetupUI.SendAdminEmail("Automatisk webjournal feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, e.Error.Message & If(e.Error.InnerException IsNot Nothing, vbCrLf & vbCrLf & "(" & e.Error.InnerException.Message & ")", String.Empty))
                Licence.ReportError(e.Error)
            Else
                ' The FunctionResult that DoAutoJournal returned through e.Result.
                Dim FunctionResult As FunctionResult = e.Result
                Select Case FunctionResult.Result
                    Case Result.Success
                    Case Result.Ok, Result.NoRecord
                        SetupUI.SendAdminEmail("Automatisk webjournal OK for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk webjournal er kjørt")
                    Case Result.Warning
                        SetupUI.SendAdminEmail("Automatisk webjournal utført med advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbCrLf & vbCrLf & "Automatisk webjournal er kjørt, men med advarsler:" & vbCrLf & FunctionResult.Message)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps trying to take the web-journal lock for up to 300 seconds from the start. Each failed
    ''' attempt waits 15 × 2 s, about 30 s, so there are roughly ten tries. Leaving the Using block
    ''' through Return releases the lock.
    ''' </summary>
    Private Shared Function DoAutoJournal(dt As Date, sender As Object, e As System.ComponentModel.DoWorkEventArgs) As FunctionResult
        Dim bw = DirectCast(sender, BackgroundWorker)
        Dim Started As Date = Now
        Do
            If bw.CancellationPending Then
                e.Cancel = True
                Return New FunctionResult
            End If
            ' The lock is per object type with id 0, so it covers web journals as a whole, for
            ' this user, with 60 passed as its last argument.
            Using Lock As New Lock(LockObjectType.WebJournal, 0, My.User.Name, 60)
                Select Case Lock.Lock()
                    Case LockResult.OK
                        ' Set only after the lock is held; the Finally below clears it on every
                        ' way out, including exceptions.
                        mAutoJournalRunning = True
                        mAutoJournalLastStatus = "Starter autojournal"
                        Try
                            Dim pj As New PrintWebJournal
                            ' Passes each calculation status on to the shared status property that
                            ' the UI can read.
                            AddHandler pj.StatusChanged, Sub(status) mAutoJournalLastStatus = status
                            Try
                                ' Setup has to be loaded before its AccountingJournalType is read
                                ' in the next line.
                                If pj.mSetup Is Nothing Then
                                    pj.mSetup = New Setup
                                End If
                                ' Vouchers are specified per invoice when the setup asks for it or
                                ' when the electronic voucher format requires it. False means no
                                ' unjournaled shipments were found, so nothing is reserved or
                                ' saved.
                                If Not pj.CalculateVouchers(dt, SetupUI.GetInvoiceJournalSpecified OrElse ElectronicVouchers.MustSpecifyEachInvoice(pj.mSetup.AccountingJournalType)) Then
                                    Return New FunctionResult
                                End If
                            Catch ex As Exception
                                ' Calculation failed after a number may have been reserved, so the
                                ' number is handed back before the error is logged and re-thrown
                                ' to the completion handler.
                                pj.PrintNotOk()
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal feilet: " & ex.ToString, 0, 0, True)
                                Throw
                            End Try
                            Try
                                mAutoJournalLastStatus = String.Format("Oppdaterer nettbutikk leveringer med journalnummer ({0} stk)", pj.mOrderShipmentsToDo.Count)
                                ' Saves the journal numbers set on each shipment; only after this
                                ' are the shipments no longer picked up as unjournaled.
                                pj.PrintOK()
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal godkjent", 0, 0, True)
                            Catch ex As Exception
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal feilet ved lagring av ordrene: " & ex.ToString, 0, 0, True)
                                ' Wrapped so the completion mail shows a readable message, with
                                ' the original error kept as the inner exception.
                                Throw New WarningException("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", ex)
                            End Try
                            mAutoJournalLastStatus = "Sender elektroniske bilag"
                            Dim Warnings As New List(Of String)
                            ' In the library MessageBoxIcon.Exclamation and Warning have the same
                            ' value, so this catches the Warning icon that
                            ' GenerateElectronicVouchers sets on failure.
                            If pj.GenerateElectronicVouchers AndAlso pj.MessageIcon = MessageBoxIcon.Exclamation Then
                                Warnings.Add(pj.Message)
                                If Not String.IsNullOrWhiteSpace(pj.HelpUrl) Then
                                    Warnings.Add("Link: " & pj.HelpUrl)
                                End If
                            End If
                            mAutoJournalLastStatus = "Ferdig"
                            ' A run with no warnings reports Ok, which triggers the plain
                            ' confirmation mail.
                            If Warnings.Count = 0 Then
                                Return New FunctionResult(Result.Ok, String.Empty)
                            Else
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal advarsler: " & vbCrLf & Join(Warnings.ToArray, vbCrLf), 0, 0, True)
                                Return New FunctionResult(Result.Warning, Join(Warnings.ToArray, vbCrLf))
                            End If
                        Catch ex As Exception
                            Throw
                        Finally
                            mAutoJournalRunning = False
                        End Try
                    ' Another run holds the lock: wait and try again while less than 300 seconds
                    ' have passed, otherwise give up without an error.
                    Case LockResult.LockAlreadyExists
                        If Now.Subtract(Started).TotalSeconds < 300 Then
                            ' Sleeps in 2-second steps instead of one 30-second sleep so a
                            ' cancellation request is noticed within about 2 seconds.
                            For i As Integer = 1 To 15
                                If bw.CancellationPending Then
                                    e.Cancel = True
                                    Return New FunctionResult
                                End If
                                Threading.Thread.Sleep(2000)
                            Next
                        Else
                            Return New FunctionResult
                        End If
                    ' Any other lock outcome ends the attempt without raising an error.
                    Case Else
                        Return New FunctionResult
                End Select
            End Using
        Loop
    End Function

#End Region

    ''' <summary>
    ''' Call when a new journal is abandoned; it hands the reserved number back to Setup. For copies
    ''' nothing was reserved, so it does nothing.
    ''' </summary>
    Public Sub PrintNotOk()
        If mMustVerify Then
            Setup.ReleaseWebJournalNo(mJournalNo)
        End If
    End Sub

    ''' <summary>
    ''' Call once a new journal is accepted; it persists the JournalNo values written onto the
    ''' shipments during calculation.
    ''' </summary>
    Public Sub PrintOK()
        If mMustVerify Then
            mOrderShipmentsToDo.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a copy of an existing journal. mMustVerify stays False, so PrintOK and PrintNotOk
    ''' leave the data alone, and the log entry is marked as a copy.
    ''' </summary>
    Public Sub CalculateVouchers(WebJournalNo As Integer, Specified As Boolean)
        mJournalNo = WebJournalNo
        mMustVerify = False
        mHeading = "Webjournal " & mJournalNo
        If Specified Then
            mHeading = "Spesifisert " & mHeading
        End If
        ' Selects only shipments already carrying this journal number; the calculation keeps their
        ' numbers because they are non-zero.
        mOrderShipmentsToDo = New SmartList(Of OrderShipment)("JournalNo=" & mJournalNo)
        mOrderShipmentsToDo.ApplySort(TypeDescriptor.GetProperties(GetType(OrderShipment)).Find("DateTime", True), ListSortDirection.Ascending)
        CalculateVouchers(Specified)
        Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading, 0, 0, True)
    End Sub

    ''' <summary>
    ''' Report over already journaled shipments in a date range. The upper bound is the start of the
    ''' day after ToDate, so every shipment on ToDate counts, whatever its time.
    ''' </summary>
    Public Sub CalculateVouchers(FromDate As Date, ToDate As Date, Specified As Boolean)
        mMustVerify = False
        mHeading = "Webjournal fra " & FromDate.ToShortDateString & " til " & ToDate.ToShortDateString
        If Specified Then
            mHeading = "Spesifisert " & mHeading
        End If
        mOrderShipmentsToDo = New SmartList(Of OrderShipment)("(JournalNo<>0) and ShipmentDateTime>='" & FromDate.Date.ToString("s") & "' and ShipmentDateTime<'" & ToDate.Date.AddDays(1).ToString("s") & "'")
        mOrderShipmentsToDo.ApplySort(TypeDescriptor.GetProperties(GetType(OrderShipment)).Find("DateTime", True), ListSortDirection.Ascending)
        CalculateVouchers(Specified)
        Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading, 0, 0, True)
    End Sub

    ''' <summary>
    ''' Starts a new journal from all unjournaled shipments before the day after IncludingDate. It
    ''' returns False and reserves no number when none exist. Otherwise it reserves the next journal
    ''' number, which PrintOK or PrintNotOk must later settle.
    ''' </summary>
    Public Function CalculateVouchers(IncludingDate As Date, Specified As Boolean) As Boolean
        ' A null or 0 JournalNo both count as unjournaled.
        mOrderShipmentsToDo = New SmartList(Of OrderShipment)("(JournalNo is null or JournalNo=0) and ShipmentDateTime<'" & IncludingDate.AddDays(1).Date.ToString("s") & "'")
        If mOrderShipmentsToDo.Count > 0 Then
            mMustVerify = True
            ' The number is reserved here, so a failure from this point on should be followed by
            ' PrintNotOk.
            mJournalNo = Setup.GetNextWebJournalNo
            mHeading = "Webjournal " & mJournalNo
            If Specified Then
                mHeading = "Spesifisert " & mHeading
            End If
            Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, mHeading, 0, 0, True)
            Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(GetType(OrderShipment)).Find("DateTime", True)
            ' The list has to be sorted before the filter below reads item 0 as the earliest
            ' shipment.
            mOrderShipmentsToDo.ApplySort(pd, ListSortDirection.Ascending)
            ' Keeps one journal within a single year. If the earliest shipment is in year Y, only
            ' shipments before 1 January of Y+1 stay, and later ones wait for the next journal.
            mOrderShipmentsToDo.SetFilter(New FilterExpression() {New FilterExpression(0, pd, "<" & New Date(mOrderShipmentsToDo(0).DateTime.Year + 1, 1, 1).ToString("yyyy-MM-dd"))})
            CalculateVouchers(Specified)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds vouchers per shipment: one payment voucher, vouchers from the shipped order lines,
    ''' and a balancing rounding voucher when the shipment does not sum to zero. All of them are
    ''' then merged into mVouchers, which is sorted at the end.
    ''' </summary>
    Private Sub CalculateVouchers(Specified As Boolean)
        RaiseEvent StatusChanged("Beregner bilag")
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        mVouchers = New List(Of Voucher)
        For i As Integer = 0 To mOrderShipmentsToDo.Count - 1
            RaiseEvent StatusChanged(String.Format("Beregner bilag for levering {0} av {1}", i + 1, mOrderShipmentsToDo.Count))
            ' New journals write their number onto each shipment here; PrintOK later persists it.
            ' Copies already have a non-zero number and keep it.
            If mOrderShipmentsToDo(i).JournalNo = 0 Then
                mOrderShipmentsToDo(i).JournalNo = mJournalNo
            End If
            Dim OrderShipmentVouchers As New List(Of Voucher)
            ' Payment voucher for the amount paid, posted to the account of the web payment type.
            Dim v As New Voucher(VoucherOriginEnum.WebJournal) With {.VoucherNo = mOrderShipmentsToDo(i).JournalNo,
                                      .VoucherDate = mOrderShipmentsToDo(i).DateTime.Date,
                                      .Description = "WEBRef. " & mOrderShipmentsToDo(i).TransactionRef & " - " & mOrderShipmentsToDo(i).WebPaymentType.Name,
                                      .Amount = mOrderShipmentsToDo(i).Amount,
                                      .Account = mOrderShipmentsToDo(i).WebPaymentType.Account}
            ' Department posting prefers the setup's own department and falls back to the standard
            ' department; a department with ID 0 counts as unset.
            If mSetup.PostDepartment Then
                If mSetup.Department.ID > 0 Then
                    v.Department = mSetup.Department.DepartmentNo
                ElseIf mSetup.StandardDepartment.ID > 0 Then
                    v.Department = mSetup.StandardDepartment.DepartmentNo
                End If
            End If
            v.AccountType = AccountTypeEnum.CashBankOther
            ' Accounts above 9999 are treated as customer numbers. They are posted as customer
            ' vouchers when the customer exists or when the setup flag allows customer vouchers
            ' without a customer record.
            If v.Account > 9999 Then
                Dim cust As New Customer With {.CustomerNo = v.Account}
                If cust.ID > 0 Then
                    v.Customer = cust
                End If
                If v.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing Then
                    v.AccountType = AccountTypeEnum.Customer
                End If
            End If
            ' A zero account with a zero amount is allowed, because nothing would be posted.
            If v.Account = 0 AndAlso v.Amount <> 0 Then
                Throw New WarningException("Kunne ikke legge til bilag for webshop betaling, kontoen var 0 (Sjekk betalignsmåten " & mOrderShipmentsToDo(i).WebPaymentType.Name & " ved å klikke på knappen Betalingstyper inne i Admin-Regnskap-Webjournal)")
            End If
            OrderShipmentVouchers.Add(v)
            ' The last argument is the shipped share of each order line; shipping 2 of 4 units
            ' passes 0.5, so only half of that line is posted.
            For Each s As OrderShipmentLine In mOrderShipmentsToDo(i).OrderShipmentLines
                If Specified Then
                    ' Specified vouchers keep the shipment date and the transaction reference per
                    ' shipment.
                    Voucher.CalculateVouchersFromOrderLines(s.OrderLine, mOrderShipmentsToDo(i).Order, mOrderShipmentsToDo(i).JournalNo, mOrderShipmentsToDo(i).DateTime.Date, OrderShipmentVouchers, "WEBRef. " & mOrderShipmentsToDo(i).TransactionRef, mSetup.RoundingAccount, VoucherOriginEnum.WebJournal, s.Count / s.OrderLine.Count)
                Else
                    ' Unspecified vouchers are dated the last day of the shipment's month, so
                    ' lines from one month can be gathered under a single date; in February of a
                    ' leap year that is the 29th.
                    Voucher.CalculateVouchersFromOrderLines(s.OrderLine, mOrderShipmentsToDo(i).Order, mOrderShipmentsToDo(i).JournalNo, New Date(mOrderShipmentsToDo(i).DateTime.Year, mOrderShipmentsToDo(i).DateTime.Month, Date.DaysInMonth(mOrderShipmentsToDo(i).DateTime.Year, mOrderShipmentsToDo(i).DateTime.Month)), OrderShipmentVouchers, "Webjournal", mSetup.RoundingAccount, VoucherOriginEnum.WebJournal, s.Count / s.OrderLine.Count)
                End If
            Next
            ' Sums the shipment's vouchers. Gross amounts are only counted for vouchers with a
            ' VatCode of zero or more.
            Dim TotalAmount As Decimal = 0, TotalBrtoAmount As Decimal = 0
            For Each _Voucher In OrderShipmentVouchers
                TotalAmount += _Voucher.Amount
                If _Voucher.VatCode >= 0 Then
                    TotalBrtoAmount += _Voucher.BrtoAmount
                End If
            Next
            ' Any remainder is posted to the rounding account. If the amounts total -0.40, the
            ' balancing voucher gets +0.40 and a VAT amount equal to the negated difference
            ' between gross and net.
            If TotalAmount <> 0 OrElse TotalBrtoAmount <> 0 Then
                v = New Voucher(VoucherOriginEnum.WebJournal)
                v.VoucherNo = mOrderShipmentsToDo(i).JournalNo
                If Specified Then
                    v.VoucherDate = mOrderShipmentsToDo(i).DateTime.Date
                    v.Description = "WEBRef. " & mOrderShipmentsToDo(i).TransactionRef
                Else
                    v.VoucherDate = New Date(mOrderShipmentsToDo(i).DateTime.Year, mOrderShipmentsToDo(i).DateTime.Month, Date.DaysInMonth(mOrderShipmentsToDo(i).DateTime.Year, mOrderShipmentsToDo(i).DateTime.Month))
                    v.Description = "Webjournal"
                End If
                v.Amount = -TotalAmount
                v.VatAmount = -(TotalBrtoAmount - TotalAmount)
                v.Account = mSetup.RoundingAccount
                If mSetup.PostDepartment Then
                    If mSetup.Department.ID > 0 Then
                        v.Department = mSetup.Department.DepartmentNo
                    ElseIf mSetup.StandardDepartment.ID > 0 Then
                        v.Department = mSetup.StandardDepartment.DepartmentNo
                    End If
                End If
                v.AccountType = AccountTypeEnum.CashBankOther
                ' Without a rounding account the remainder could not be posted, so the whole
                ' calculation stops with a warning.
                If v.Account = 0 Then
                    Throw New WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
                End If
                OrderShipmentVouchers.Add(v)
            End If
            ' Each voucher goes through Voucher.AddVoucher instead of a plain Add, so the
            ' combining rules of Voucher decide how it enters the journal list.
            For Each _Voucher As Voucher In OrderShipmentVouchers
                Voucher.AddVoucher(_Voucher, mVouchers)
            Next
        Next
        ' Sorting relies on Voucher's own comparison, so the order comes from that type and not
        ' from the order of the shipments.
        mVouchers.Sort()
        RaiseEvent StatusChanged("Ferdig med beregning...")
    End Sub

    ''' <summary>
    ''' Prints or previews the voucher report built by CalculateVouchers under the current heading.
    ''' </summary>
    Public Sub PrintVouchersA4(printer As String, Optional preview As Boolean = False)
        If preview Then
            Voucher.PreviewVouchersA4(printer, mVouchers, mHeading)
        Else
            Voucher.PrintVouchersA4(printer, mVouchers, mHeading)
        End If
    End Sub

    ''' <summary>
    ''' Renders the voucher report and the shipment specification to two temporary PDFs and hands
    ''' both to the default mail client through simple MAPI. The temporary files are deleted
    ''' afterwards.
    ''' </summary>
    Public Sub Email()
        ' An array with upper bound 1, so it holds exactly two attachments.
        Dim MapiSub(1) As PELLANOR.SimpleMapi.FileInfo
        Dim TempFile As String = IO.Path.GetTempFileName
        Dim TempFile2 As String = IO.Path.GetTempFileName

        Voucher.GetPdf(String.Empty, mVouchers, mHeading).Save(TempFile)
        MapiSub(0).FileName = "Webjournal " & mJournalNo & " - Hovedbok.pdf"
        ' The journal heading can make file names invalid on some systems, so each invalid
        ' character is replaced with "_".
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            MapiSub(0).FileName = MapiSub(0).FileName.Replace(c, "_")
        Next
        MapiSub(0).PathName = TempFile

        ' Empty printer name: GetPdf then falls back to the setup printer.
        GetPdf(String.Empty).Save(TempFile2)
        MapiSub(1).FileName = "Webjournal " & mJournalNo & ".pdf"
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            MapiSub(1).FileName = MapiSub(1).FileName.Replace(c, "_")
        Next
        MapiSub(1).PathName = TempFile2

        If Not SimpleMapi.SendMail(String.Empty, String.Empty, "Webjournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er Webjournal " & mJournalNo & " fra " & Setup.SharedName, MapiSub) Then
            ' The error text for a user cancel is matched exactly so that cancelling the mail
            ' shows no message box.
            If Not SimpleMapi.Error = "Bruker avbrøt sending" Then
                MsgBox(SimpleMapi.Error)
            End If
        End If

        System.IO.File.Delete(TempFile)
        System.IO.File.Delete(TempFile2)
    End Sub

    ''' <summary>
    ''' Returns False only when the setup has no electronic accounting format. In every other case
    ''' it returns True and leaves the outcome in Message, MessageIcon and HelpUrl: Warning on
    ''' failure, None on success, Information when there were no vouchers.
    ''' </summary>
    Public Function GenerateElectronicVouchers() As Boolean
        ' Cleared up front so a help link from an earlier call is not reported again.
        mHelpUrl = Nothing
        If mVouchers.Count > 0 Then
            If mSetup Is Nothing Then
                mSetup = New Setup
            End If
            If mSetup.AccountingJournalType > AccountingJournalTypeEnum.None Then
                Dim AccountingJournalPath As String = String.Empty
                ' Uses the configured accounting path, or the default when that is empty, and
                ' names the file WJ followed by the journal number with a .txt extension.
                If PELLANOR.ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) <> String.Empty Then
                    AccountingJournalPath = PELLANOR.ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) & "\WJ" & mJournalNo & ".txt"
                Else
                    AccountingJournalPath = "\WJ" & mJournalNo & ".txt"
                End If
                Dim di As New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(AccountingJournalPath))
                ' If the directory cannot be created, the file goes to the root of the current
                ' drive instead.
                If Not di.Exists Then
                    Try
                        di.Create()
                    Catch ex As Exception
                        AccountingJournalPath = "\WJ" & mJournalNo & ".txt"
                    End Try
                End If
                di = Nothing
                Dim Files As List(Of String)
                Try
                    ' Files receives the paths actually written, which become the mail attachments
                    ' below.
                    Files = ElectronicVouchers.VouchersToDisk(AccountingJournalPath, mVouchers, mSetup.AccountingJournalType, mJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo)
                Catch ex As WarningException
                    mMessage = "Feilmelding ved generering av elektroniske bilag for webjournal " & mJournalNo & "." & vbCrLf & "(" & ex.Message & ")"
                    mHelpUrl = ex.HelpUrl
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
                Catch ex As Exception
                    mMessage = "Feilmelding ved generering av elektroniske bilag for webjournal " & mJournalNo & "." & vbCrLf & "(" & ex.Message & ")"
                    mMessageIcon = MessageBoxIcon.Warning
                    Return True
                End Try
                mMessage = "Regnskapsfil er generert (" & AccountingJournalPath & ")"
                mMessageIcon = MessageBoxIcon.None
                ' Mails the accounting files to the accountant only when an accountant address is
                ' configured.
                If mSetup.AccountantEmail <> String.Empty Then
                    Dim Attachments As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)
                    Dim s As String
                    For Each s In Files
                        Attachments.Add(PELLANOR.Email.MakeAttachment(s))
                    Next
                    Try
                        ' Both PDFs are built in memory for the mail; if either fails, the mail
                        ' still goes with the files gathered so far and a warning is added.
                        Dim HovedbokPdf As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(mSetup.Printer, mVouchers, mHeading)
                        Dim HovedbokStream As New System.IO.MemoryStream()
                        HovedbokPdf.Save(HovedbokStream)
                        Attachments.Add(PELLANOR.Email.MakeAttachment(HovedbokStream.ToArray, "Webjournal " & mJournalNo & " - Hovedbok.pdf"))
                        Dim SpesifikasjonPdf As C1.C1Pdf.C1PdfDocument = GetPdf(mSetup.Printer)
                        HovedbokStream = New System.IO.MemoryStream()
                        SpesifikasjonPdf.Save(HovedbokStream)
                        Attachments.Add(PELLANOR.Email.MakeAttachment(HovedbokStream.ToArray, "Webjournal " & mJournalNo & ".pdf"))
                    Catch ex As Exception
                        mMessage &= vbCrLf & "Kunne ikke lage PDF for webjournal " & mJournalNo & " (" & ex.Message & ")."
                        mMessageIcon = MessageBoxIcon.Warning
                    End Try
                    Dim Err As String = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, mSetup.AccountantEmail, String.Empty, String.Empty, "Webjournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er webjournal " & mJournalNo & " fra " & mSetup.Name & vbCrLf & vbCrLf & "Vedlagt er filer for import i regnskap samt pdf filer med spesifikasjon og regnskapsbunt." & vbCrLf & vbCrLf & String.Format(My.Resources.LocalizedStrings.AccountingJournalEmailFooter, mSetup.DitributorName, mSetup.DistributorPhone, mSetup.DistributorEmail), Attachments.ToArray)
                    ' An empty or blank error string from SendEmail means the mail was sent.
                    If String.IsNullOrWhiteSpace(Err) Then
                        mMessage &= vbCrLf & "Regnskapsfil er sendt til " & mSetup.AccountantEmail
                    Else
                        mMessage &= vbCrLf & "Kunne ikke sende webjournal " & mJournalNo & " på mail. (" & Err & ")"
                        mMessageIcon = MessageBoxIcon.Warning
                    End If
                End If
                Return True
            Else
                Return False
            End If
        Else
            ' No vouchers is reported as information, not as a failure.
            mMessage = "Ingen bilag å sende"
            mMessageIcon = MessageBoxIcon.Information
            Return True
        End If
    End Function

    ''' <summary>
    ''' Prints the shipment specification through a preview controller to get page images, then
    ''' draws each image on its own page of a PDF sized from the page settings. Returns Nothing when
    ''' no page was produced.
    ''' </summary>
    Public Function GetPdf(printer As String) As C1.C1Pdf.C1PdfDocument
        Using _PrintDocument As New PrintDocument
            If mSetup Is Nothing Then
                mSetup = New Setup
            End If
            AddHandler _PrintDocument.PrintPage, AddressOf PrintInvoiceSpecification_PrintPage
            AddHandler _PrintDocument.BeginPrint, AddressOf OnBeginPrint
            ' An explicit printer name wins, then the setup printer, otherwise the system default
            ' printer stays selected.
            If printer <> String.Empty Then
                _PrintDocument.PrinterSettings.PrinterName = printer
            ElseIf mSetup.Printer <> String.Empty Then
                _PrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            End If
            ' An invalid printer name would make printing fail later, so it is caught here with a
            ' readable message.
            If Not _PrintDocument.PrinterSettings.IsValid Then
                Throw New WarningException(_PrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
            End If
            Dim pvc As New System.Drawing.Printing.PreviewPrintController
            _PrintDocument.PrintController = pvc

            ' With the preview controller in place this renders pages in memory; nothing goes to
            ' the printer.
            _PrintDocument.Print()

            Dim pageInfo = pvc.GetPreviewPageInfo
            If pageInfo.Length > 0 Then
                Dim pdf As New C1.C1Pdf.C1PdfDocument(_PrintDocument.DefaultPageSettings.PaperSize.Kind, _PrintDocument.DefaultPageSettings.Landscape)
                pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                pdf.DrawImage(pageInfo(0).Image, pdf.PageRectangle)
                For i As Integer = 1 To pageInfo.Length - 1
                    pdf.NewPage()
                    pdf.DrawImage(pageInfo(i).Image, pdf.PageRectangle)
                Next
                Return pdf
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Prints the shipment specification or shows it in a preview dialog, using the same printer
    ''' choice and page handlers as GetPdf.
    ''' </summary>
    Public Sub PrintInvoiceSpecification(Printer As String, Optional preview As Boolean = False)
        Using _PrintDocument As New PrintDocument
            If mSetup Is Nothing Then
                mSetup = New Setup
            End If
            AddHandler _PrintDocument.PrintPage, AddressOf PrintInvoiceSpecification_PrintPage
            AddHandler _PrintDocument.BeginPrint, AddressOf OnBeginPrint
            If Printer <> String.Empty Then
                _PrintDocument.PrinterSettings.PrinterName = Printer
            ElseIf mSetup.Printer <> String.Empty Then
                _PrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            End If
            If Not _PrintDocument.PrinterSettings.IsValid Then
                Throw New WarningException(_PrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
            End If

            If preview Then
                Using dlg = New PrintPreviewDialog
                    dlg.Document = _PrintDocument
                    dlg.StartPosition = FormStartPosition.CenterScreen
                    dlg.Height = My.Computer.Screen.WorkingArea.Height
                    ' Sizes the dialog to A4 proportions at full screen height; a height of 1000
                    ' gives a width of about 707, capped at the screen width.
                    dlg.Width = dlg.Height / 1169 * 827 'Paper_Width / Paper_height * dlg.Height
                    If dlg.Width > My.Computer.Screen.WorkingArea.Width Then
                        dlg.Width = My.Computer.Screen.WorkingArea.Width
                    End If
                    dlg.Name = "Fakturaliste"
                    dlg.PrintPreviewControl.Zoom = 1
                    dlg.PrintPreviewControl.AutoZoom = True
                    dlg.ShowDialog()
                End Using
            Else
                _PrintDocument.Print()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Runs before each print or preview pass. It resets the page cursor, page count and totals so
    ''' a second pass starts again from the first shipment, and forces A4 portrait with 40-unit
    ''' margins.
    ''' </summary>
    Private Sub OnBeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        mNetTotal = 0
        mTotal = 0
        mCurrentPos = 0
        mCurrentPageNo = 0
        Dim pd As PrintDocument
        pd = DirectCast(sender, PrintDocument)
        ' Prefers the printer's own A4 size. Only if the printer lists none, a custom 827 × 1169
        ' size (hundredths of an inch) is created and marked as A4.
        If pd.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
            For Each s As PaperSize In pd.PrinterSettings.PaperSizes
                If s.Kind = PaperKind.A4 Then
                    pd.DefaultPageSettings.PaperSize = s
                    Exit For
                End If
            Next
            If pd.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                pd.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
                pd.DefaultPageSettings.PaperSize.RawKind = 9 'PaperKind.A4
            End If
        End If
        If pd.DefaultPageSettings.Landscape Then
            pd.DefaultPageSettings.Landscape = False
        End If
        ' Margins are in hundredths of an inch. With OriginAtMargins, drawing coordinates start at
        ' the top-left margin, which is why ContentLeft is 0.
        pd.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
        pd.OriginAtMargins = True
    End Sub

    ''' <summary>
    ''' Draws one page of the specification. The heading is repeated on every page, and shipment
    ''' rows start from mCurrentPos until the page is full. The last page adds the total and "av n"
    ''' to the page number.
    ''' </summary>
    Private Sub PrintInvoiceSpecification_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        ' Preview rendering places content differently from a real printer, so the hard margins
        ' are added to keep preview and PDF pages in line with printed pages.
        If DirectCast(sender, PrintDocument).PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        Dim _FontNormal As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
        Dim _FontBold As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
        Dim _FontH1 As Font = PrintOrderDocument.GetFont("Calibri", 16, FontStyle.Regular, "Arial", 15)
        Dim ContentWidth As Integer
        Dim ContentLeft As Integer

        ContentLeft = 0
        ContentWidth = e.MarginBounds.Width
        ' Widths are measured on the first page only: each column is as wide as its bold header or
        ' its widest value across all shipments, so the layout stays the same on later pages.
        If mCurrentPageNo = 0 Then
            mDeliveryDateWidth = e.Graphics.MeasureString("Leveringsdato", _FontBold).Width
            mOrderNoWidth = e.Graphics.MeasureString("Ordre nr", _FontBold).Width
            mPaymentTypeWidth = e.Graphics.MeasureString("Betalingstype", _FontBold).Width
            mAccountWidth = e.Graphics.MeasureString("Konto", _FontBold).Width
            mAmountWidth = e.Graphics.MeasureString("Beløp", _FontBold).Width
            For Each s In mOrderShipmentsToDo
                Dim x As Single = e.Graphics.MeasureString(s.DateTime.ToString("g"), _FontNormal).Width
                If x > mDeliveryDateWidth Then
                    mDeliveryDateWidth = x
                End If
                x = e.Graphics.MeasureString(s.Order.ID, _FontNormal).Width
                If x > mOrderNoWidth Then
                    mOrderNoWidth = x
                End If
                x = e.Graphics.MeasureString(s.WebPaymentType.Account, _FontNormal).Width
                If x > mAccountWidth Then
                    mAccountWidth = x
                End If
                x = e.Graphics.MeasureString(s.Amount.ToString("n"), _FontNormal).Width
                If x > mAmountWidth Then
                    mAmountWidth = x
                End If
            Next
            ' Date and order number sit at the left with 10-unit gaps. Amount is right-aligned at
            ' the right edge with account before it. Payment type takes whatever width remains.
            ' With a content width of 747, an amount width of 60 and an account width of 40,
            ' amount starts at 687 and account at 637.
            mDeliveryDatePos = ContentLeft
            mOrderNoPos = mDeliveryDatePos + mDeliveryDateWidth + 10
            mPaymentTypePos = mOrderNoPos + mOrderNoWidth + 10
            mAmountPos = ContentWidth - mAmountWidth
            mAccountPos = mAmountPos - 10 - mAccountWidth
            mPaymentTypeWidth = mAccountPos - 10 - mPaymentTypePos
        End If
        Dim Logo As Image = mSetup.Logo
        Dim f As New StringFormat
        f.Alignment = StringAlignment.Center
        f.FormatFlags = StringFormatFlags.NoWrap
        Dim fRight As New StringFormat
        fRight.Alignment = StringAlignment.Far
        fRight.FormatFlags = 0
        Dim CurrentHeight As Integer = 0
        Dim ContentHeight As Single = e.MarginBounds.Height
        ' The logo is 80 high with its width taken from the aspect ratio. If that width exceeds
        ' 280, the width is set to 260 and the height recalculated, so a 400 × 100 logo ends up
        ' 260 × 65.
        Dim LogoH As Integer = 80
        Dim LogoW As Integer

        If Logo IsNot Nothing Then
            LogoW = LogoH * Logo.Width / Logo.Height
            If LogoW > 280 Then
                LogoW = 260
                LogoH = LogoW * Logo.Height / Logo.Width
            End If
            e.Graphics.DrawImage(Logo, New RectangleF(ContentLeft, CurrentHeight, LogoW, LogoH))
        End If
        ' The company lines are centred across the full width and share the top band with the logo
        ' drawn at the left.
        e.Graphics.DrawString(mSetup.Name, _FontNormal, Brushes.Black, New RectangleF(ContentLeft, CurrentHeight, ContentWidth - ContentLeft, _FontNormal.GetHeight(e.Graphics)), f)
        CurrentHeight += _FontNormal.GetHeight(e.Graphics)
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, _FontNormal, Brushes.Black, New RectangleF(ContentLeft, CurrentHeight, ContentWidth - ContentLeft, _FontNormal.GetHeight(e.Graphics)), f)
        CurrentHeight += _FontNormal.GetHeight(e.Graphics)
        Dim Line As String = Nothing
        ' The phone and fax line leaves out whichever value is empty; with both present they
        ' appear on one line.
        If Not String.IsNullOrEmpty(mSetup.Telephone) Then
            Line = "Tlf: " & mSetup.Telephone
        End If
        If Not String.IsNullOrEmpty(mSetup.Telefax) Then
            If String.IsNullOrEmpty(Line) Then
                Line = "Fax: " & mSetup.Telefax
            Else
                Line &= "  Fax: " & mSetup.Telefax
            End If
        End If
        e.Graphics.DrawString(Line, _FontNormal, Brushes.Black, New RectangleF(ContentLeft, CurrentHeight, ContentWidth - ContentLeft, _FontNormal.GetHeight(e.Graphics)), f)
        CurrentHeight += _FontNormal.GetHeight(e.Graphics)
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, _FontNormal, Brushes.Black, New RectangleF(ContentLeft, CurrentHeight, ContentWidth - ContentLeft, _FontNormal.GetHeight(e.Graphics)), f)
        CurrentHeight += _FontNormal.GetHeight(e.Graphics)

        ' Makes sure the rule is drawn below the logo when the logo is taller than the four text
        ' lines.
        If LogoH + 10 > CurrentHeight Then
            CurrentHeight = LogoH + 10
        End If
        e.Graphics.DrawLine(Pens.Black, ContentLeft, CurrentHeight, ContentWidth, CurrentHeight)
        CurrentHeight += 1

        Dim tmpHeight As Integer
        ' Remembers the top of the date/heading band so the page number can later be drawn there
        ' on the right.
        tmpHeight = CurrentHeight
        e.Graphics.DrawString(Now.ToShortDateString, _FontNormal, Brushes.Black, ContentLeft, CurrentHeight)
        e.Graphics.DrawString(Now.ToShortTimeString, _FontNormal, Brushes.Black, ContentLeft, CurrentHeight + _FontNormal.GetHeight(e.Graphics))
        e.Graphics.DrawString(mHeading, _FontH1, Brushes.Black, New RectangleF(ContentLeft, CurrentHeight, ContentWidth - ContentLeft, _FontH1.GetHeight(e.Graphics)), f)
        ' The band is as tall as the larger of the heading font and two lines of normal text (date
        ' and time).
        If _FontH1.GetHeight(e.Graphics) > _FontNormal.GetHeight(e.Graphics) * 2 Then
            CurrentHeight += _FontH1.GetHeight(e.Graphics)
        Else
            CurrentHeight += _FontNormal.GetHeight(e.Graphics) * 2
        End If
        CurrentHeight += 10

        e.Graphics.DrawLine(Pens.Black, ContentLeft, CurrentHeight, ContentWidth, CurrentHeight)
        CurrentHeight += 5

        e.Graphics.DrawString("Leveringsdato", _FontBold, Brushes.Black, New RectangleF(mDeliveryDatePos, CurrentHeight, mDeliveryDateWidth, _FontNormal.Height))
        e.Graphics.DrawString("Ordre nr", _FontBold, Brushes.Black, New RectangleF(mOrderNoPos, CurrentHeight, mOrderNoWidth, _FontNormal.Height), fRight)
        e.Graphics.DrawString("Betalingstype", _FontBold, Brushes.Black, New RectangleF(mPaymentTypePos, CurrentHeight, mPaymentTypeWidth, _FontNormal.Height))
        e.Graphics.DrawString("Konto", _FontBold, Brushes.Black, New RectangleF(mAccountPos, CurrentHeight, mAccountWidth, _FontNormal.Height), fRight)
        e.Graphics.DrawString("Beløp", _FontBold, Brushes.Black, New RectangleF(mAmountPos, CurrentHeight, mAmountWidth, _FontNormal.Height), fRight)
        CurrentHeight += _FontNormal.Height

        e.Graphics.DrawLine(Pens.Black, ContentLeft, CurrentHeight, ContentWidth, CurrentHeight)
        CurrentHeight += 5

        ' Prints rows from where the previous page stopped and stops when less than 15 units
        ' remain above the bottom margin.
        Do While mCurrentPos < mOrderShipmentsToDo.Count
            If CurrentHeight + 15 >= ContentHeight Then
                Exit Do
            End If
            e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).DateTime.ToString("g"), _FontNormal, Brushes.Black, New RectangleF(mDeliveryDatePos, CurrentHeight, mDeliveryDateWidth, _FontNormal.Height))
            e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).Order.ID, _FontNormal, Brushes.Black, New RectangleF(mOrderNoPos, CurrentHeight, mOrderNoWidth, _FontNormal.Height), fRight)
            e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).WebPaymentType.Name & " (" & mOrderShipmentsToDo(mCurrentPos).TransactionRef & ")", _FontNormal, Brushes.Black, New RectangleF(mPaymentTypePos, CurrentHeight, mPaymentTypeWidth, _FontNormal.Height))
            e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).WebPaymentType.Account, _FontNormal, Brushes.Black, New RectangleF(mAccountPos, CurrentHeight, mAccountWidth, _FontNormal.Height), fRight)
            e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).Amount.ToString("n"), _FontNormal, Brushes.Black, New RectangleF(mAmountPos, CurrentHeight, mAmountWidth, _FontNormal.Height), fRight)
            CurrentHeight += _FontNormal.Height
            ' The running total is kept across pages and printed only once, after the last row.
            mTotal += mOrderShipmentsToDo(mCurrentPos).Amount
            mCurrentPos += 1
        Loop

        e.Graphics.DrawLine(Pens.Black, ContentLeft, CurrentHeight, ContentWidth, CurrentHeight)
        CurrentHeight += 5

        ' All shipments printed: the total is drawn and the print run ends; otherwise another page
        ' is requested.
        If mCurrentPos >= mOrderShipmentsToDo.Count Then
            e.Graphics.DrawString("Totalt " & mTotal.ToString("n"), _FontBold, Brushes.Black, New RectangleF(ContentLeft, CurrentHeight, mAmountPos + mAmountWidth - ContentLeft, _FontNormal.Height), fRight)
            CurrentHeight += _FontNormal.Height
            e.HasMorePages = False
        Else
            e.HasMorePages = True
        End If
        ' The page count is only known on the last page, so earlier pages show just "Side n" and
        ' the final page shows "Side n av n".
        mCurrentPageNo += 1
        If e.HasMorePages Then
            e.Graphics.DrawString("Side " & mCurrentPageNo, _FontNormal, Brushes.Black, New RectangleF(ContentWidth - 150, tmpHeight, 150, _FontNormal.Height), fRight)
        Else
            e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, _FontNormal, Brushes.Black, New RectangleF(ContentWidth - 150, tmpHeight, 150, _FontNormal.Height), fRight)
        End If
    End Sub

End Class
