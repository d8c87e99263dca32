' Turns web shop shipments into accounting vouchers under a web journal number. It delivers them
' as a printed or PDF specification, a MAPI e-mail, an electronic accounting file and an e-mail to
' the accountant. A caller first runs one of the CalculateVouchers overloads, which fill the
' shipment list, journal number, heading and voucher list that the print, PDF and export methods
' then read. Only the overload taking a single cutoff date draws a new journal number, and
' afterwards PrintOK keeps it or PrintNotOk releases it. Printing is stateful: OnBeginPrint resets
' the row cursor and totals, and the PrintPage handler continues from them page by page. The
' shared members drive one background worker that picks the cutoff date from the configured
' journal type, runs the same calculate, confirm and export sequence under a sale-process lock,
' and mails the administrator the outcome.
Imports System.ComponentModel
Imports System.Threading

Public Class PrintWebJournal

    ''' <summary>
    ''' Vouchers built by the private CalculateVouchers and sorted there; read by the A4 voucher
    ''' printout, both PDF paths and the electronic export.
    ''' </summary>
    Private mVouchers As List(Of Voucher)
    ''' <summary>
    ''' Journal number of the current run: drawn new by the single-date CalculateVouchers or
    ''' given by the caller when reprinting a copy; the date-range overload leaves it unchanged.
    ''' </summary>
    Private mJournalNo As Integer
    ''' <summary>
    ''' True only after a new journal number has been drawn; PrintOK and PrintNotOk do nothing
    ''' while it is False, so reprinted copies neither confirm shipments nor release numbers.
    ''' </summary>
    Private mMustVerify As Boolean
    ''' <summary>
    ''' Index of the next shipment row to print; it survives between PrintPage calls so each
    ''' page continues where the previous one stopped, and OnBeginPrint resets it to 0.
    ''' </summary>
    Private mCurrentPos As Integer
    ''' <summary>
    ''' Created on first need by whichever method uses it, so the setup is loaded once per
    ''' instance.
    ''' </summary>
    Private mSetup As Setup
    Private mNetTotal As Decimal
    ''' <summary>
    ''' Running sum of printed shipment amounts, shown as the total on the last page.
    ''' </summary>
    Private mTotal As Decimal
    ''' <summary>
    ''' Pages printed so far in the current print run; 0 means the next page is the first, which
    ''' triggers column measuring.
    ''' </summary>
    Private mCurrentPageNo As Integer
    ''' <summary>
    ''' Title printed on the specification and vouchers, prefixed with "Spesifisert" when
    ''' vouchers are specified per shipment.
    ''' </summary>
    Private mHeading As String
    ''' <summary>
    ''' Message, icon and help link are set by GenerateElectronicVouchers for the caller to
    ''' show; an Exclamation icon marks that something failed.
    ''' </summary>
    Private mMessage As String
    Private mHelpUrl As String
    Private mMessageIcon As MessageBoxIcon
    ''' <summary>
    ''' Shipments of the current journal, sorted by DateTime ascending; each public
    ''' CalculateVouchers overload replaces it with a new query.
    ''' </summary>
    Private mOrderShipmentsToDo As PELLANOR.SmartList(Of OrderShipment)
    ''' <summary>
    ''' Shared across all instances: a background run reports through these two fields, and the
    ''' worker is created once and reused.
    ''' </summary>
    Private Shared mAutoJournalRunning As Boolean
    Private Shared mAutoJournalLastStatus As String
    Private Shared mWorker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Raised by the private CalculateVouchers with progress texts; the background run copies
    ''' each text into AutoJournalLastStatus.
    ''' </summary>
    Public Event StatusChanged(ByVal Status As String)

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

    Public ReadOnly Property HelpUrl() As String
        Get
            Return mHelpUrl
        End Get
    End Property

    Public ReadOnly Property JournalNo() As Integer
        Get
            Return mJournalNo
        End Get
    End Property

    ''' <summary>
    ''' True only while a background run holds the sale-process lock and is working; a Finally
    ''' clears it, so an exception also resets it.
    ''' </summary>
    Public Shared ReadOnly Property AutoJournalRunning() As Boolean
        Get
            Return mAutoJournalRunning
        End Get
    End Property

    ''' <summary>
    ''' Last progress text of the background run; it keeps its final value, "Ferdig" or the last
    ''' step reached, after the run ends.
    ''' </summary>
    Public Shared ReadOnly Property AutoJournalLastStatus() As String
        Get
            Return mAutoJournalLastStatus
        End Get
    End Property

    ''' <summary>
    ''' Creates the shared worker on the first call and wires its handlers once; a call while a
    ''' run is still busy is ignored rather than queued, so this worker runs at most one journal
    ''' at a time.
    ''' </summary>
    Public Shared Sub RunJournalAsync()
        If mWorker Is Nothing Then
            mWorker = New System.ComponentModel.BackgroundWorker
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf bw_DoWork
            AddHandler mWorker.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        End If
        If Not mWorker.IsBusy Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Only requests cancellation; DoAutoJournal checks it at the top of each lock attempt and
    ''' every two seconds while waiting for a busy lock, not during calculation or export.
    ''' </summary>
    Public Shared Sub CancelAsyncJournal()
        If mWorker IsNot Nothing Then
            If mWorker.WorkerSupportsCancellation Then
                mWorker.CancelAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the last day to include from the configured journal type, using Now on the worker
    ''' thread; Manual returns Cancel, which sends no e-mail, and Daily takes yesterday.
    ''' </summary>
    Private Shared Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Select Case SetupUI.GetWebJournalType
            Case JournalType.Manual
                e.Result = New PELLANOR.FunctionResult(PELLANOR.Result.Cancel)
            Case JournalType.Daily
                e.Result = DoAutoJournal(Now.AddDays(-1), sender, e)
            Case JournalType.Weekly
                ' Weekday with Monday as first day gives 1 on Monday up to 7 on Sunday, so
                ' subtracting it always lands on the Sunday before the current week, e.g. a
                ' Wednesday (3) minus 3 days.
                e.Result = DoAutoJournal(Now.AddDays(CInt(Weekday(Now, FirstDayOfWeek.Monday) * -1)), sender, e)
            Case JournalType.Monthly
                ' Subtracting the day of the month gives the last day of the previous month,
                ' e.g. the 15th minus 15 days.
                e.Result = DoAutoJournal(Now.AddDays(CInt(Now.Day) * -1), sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Turns the outcome into an administrator e-mail: a cancelled run and a Cancel result stay
    ''' silent, an exception mails its message plus any inner message and is reported, OK or
    ''' Information mails a plain confirmation and Warning mails the warning text; results not
    ''' listed send nothing.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Cancelled Then
        ElseIf e.Error IsNot Nothing Then
            SetupUI.SendAdminEmail("Automatisk webjournal feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, e.Error.Message & If(e.Error.InnerException IsNot Nothing, vbNewLine & vbNewLine & "(" & e.Error.InnerException.Message & ")", String.Empty))
            Licence.ReportError(e.Error)
        Else
            Dim Result As PELLANOR.FunctionResult = DirectCast(e.Result, PELLANOR.FunctionResult)
            Select Case Result.Result
                Case PELLANOR.Result.Cancel
                Case PELLANOR.Result.OK, PELLANOR.Result.Information
                    SetupUI.SendAdminEmail("Automatisk webjournal OK for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbNewLine & vbNewLine & "Automatisk webjournal er kjørt")
                Case PELLANOR.Result.Warning
                    SetupUI.SendAdminEmail("Automatisk webjournal utført med advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Hei" & vbNewLine & vbNewLine & "Automatisk webjournal er kjørt, men med advarsler:" & vbNewLine & Result.Message)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs one journal for all unjournaled shipments up to and including dt, retrying while
    ''' another process holds the full-sale lock. On OK it does the whole run and returns; on
    ''' Busy it waits and tries again until 300 seconds have passed since the first attempt; any
    ''' other lock result gives Cancel. Exceptions propagate to the worker, so
    ''' bw_RunWorkerCompleted mails them.
    ''' </summary>
    Private Shared Function DoAutoJournal(ByVal dt As Date, ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) As PELLANOR.FunctionResult
        Dim worker As System.ComponentModel.BackgroundWorker = DirectCast(sender, System.ComponentModel.BackgroundWorker)
        Dim Started As Date = Now
        Do
            If worker.CancellationPending Then
                e.Cancel = True
                Return New PELLANOR.FunctionResult(PELLANOR.Result.Cancel)
            End If
            ' The Using block disposes the lock at the end of each pass, including after a
            ' Busy wait, before the next pass makes a new one.
            Using Lock As New PELLANOR.Lock(PELLANOR.LockObjectType.FullSaleProcess, 0, My.User.Name, 60)
                Select Case Lock.Lock
                    Case PELLANOR.LockResult.OK
                        mAutoJournalRunning = True
                        mAutoJournalLastStatus = "Starter autojournal"
                        Try
                            Dim obj As New PrintWebJournal
                            ' Progress of this instance is copied into the shared status so
                            ' the UI can poll it while the run is in the background.
                            AddHandler obj.StatusChanged, Sub(status As String)
                                                              mAutoJournalLastStatus = status
                                                          End Sub
                            Try
                                If obj.mSetup Is Nothing Then obj.mSetup = New Setup
                                ' Vouchers are specified per shipment when the setting asks
                                ' for it or the configured accounting format requires one
                                ' entry per invoice. False means there are no unjournaled
                                ' shipments, so no journal number was drawn and the run ends
                                ' as Cancel.
                                If Not obj.CalculateVouchers(dt, SetupUI.GetInvoiceJournalSpecified OrElse ElectronicVouchers.MustSpecifyEachInvoice(obj.mSetup.AccountingJournalType)) Then
                                    Return New PELLANOR.FunctionResult(PELLANOR.Result.Cancel)
                                End If
                            Catch ex As Exception
                                obj.PrintNotOk()
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal feilet: " & ex.ToString)
                                Throw
                            End Try
                            ' PrintOK accepts the shipment changes, reported here as updating
                            ' the shipments with the journal number; a failure is rethrown as
                            ' a WarningException with a user-facing text and the original as
                            ' inner exception.
                            Try
                                mAutoJournalLastStatus = String.Format("Oppdaterer nettbutikk leveringer med journalnummer ({0} stk)", obj.mOrderShipmentsToDo.Count)
                                obj.PrintOK()
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal godkjent")
                            Catch ex As Exception
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal feilet ved lagring av ordrene: " & ex.ToString)
                                Throw New System.ComponentModel.WarningException("Noe galt skjedde ved lagring av ordrene, si ifra til din forhandler", ex)
                            End Try
                            ' From here on the journal is already confirmed; failures the
                            ' export catches become warnings, not errors.
                            ' GenerateElectronicVouchers returns False when no accounting
                            ' format is set up, which adds no warning.
                            mAutoJournalLastStatus = "Sender elektroniske bilag"
                            Dim Warnings As New List(Of String)
                            If obj.GenerateElectronicVouchers AndAlso obj.MessageIcon = MessageBoxIcon.Exclamation Then
                                Warnings.Add(obj.Message)
                                If Not String.IsNullOrWhiteSpace(obj.HelpUrl) Then Warnings.Add("Link: " & obj.HelpUrl)
                            End If
                            mAutoJournalLastStatus = "Ferdig"
                            ' No warnings gives OK; otherwise the joined warnings are logged
                            ' and returned as a Warning result, which bw_RunWorkerCompleted
                            ' puts into the mail body.
                            If Warnings.Count = 0 Then
                                Return New PELLANOR.FunctionResult(PELLANOR.Result.OK)
                            Else
                                Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Automatisk webjournal advarsler: " & vbNewLine & Join(Warnings.ToArray, vbNewLine))
                                Return New PELLANOR.FunctionResult(PELLANOR.Result.Warning, Join(Warnings.ToArray, vbNewLine))
                            End If
                        Catch ex As Exception
                            Throw
                        Finally
                            mAutoJournalRunning = False
                        End Try
                    Case PELLANOR.LockResult.Busy
                        ' Waits in 15 steps of 2 seconds (30 seconds per attempt) and checks
                        ' for cancellation between steps. A Busy result first seen at or after
                        ' 300 seconds ends the run, e.g. attempts at about 0, 30, 60 and so on
                        ' up to about 300 seconds, then Cancel.
                        If Now.Subtract(Started).TotalSeconds < 300 Then
                            ' Wait some time if another process is running
                            For index = 1 To 15
                                If worker.CancellationPending Then
                                    e.Cancel = True
                                    Return New PELLANOR.FunctionResult(PELLANOR.Result.Cancel)
                                End If
                                Thread.Sleep(2000)
                            Next
                        Else
                            Return New PELLANOR.FunctionResult(PELLANOR.Result.Cancel)
                        End If
                    Case Else
                        Return New PELLANOR.FunctionResult(PELLANOR.Result.Cancel)
                End Select
            End Using
        Loop
    End Function

    ''' <summary>
    ''' Releases the journal number drawn by the single-date CalculateVouchers when the journal
    ''' is abandoned; does nothing for copies.
    ''' </summary>
    Public Sub PrintNotOk()
        If mMustVerify Then
            Setup.ReleaseWebJournalNo(mJournalNo)
        End If
    End Sub

    ''' <summary>
    ''' Keeps a new journal by accepting the changes in the shipment list, which include the
    ''' journal number written onto each unnumbered shipment; call it instead of PrintNotOk once
    ''' the output is approved; does nothing for copies.
    ''' </summary>
    Public Sub PrintOK()
        If mMustVerify Then
            mOrderShipmentsToDo.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Reprints an existing journal: it loads the shipments already carrying WebJournalNo,
    ''' sorts them by time and rebuilds the vouchers. mMustVerify stays False, so the numbers
    ''' are neither confirmed again nor released, and the run is logged as a copy.
    ''' </summary>
    Public Sub CalculateVouchers(ByVal WebJournalNo As Integer, ByVal Specified As Boolean)
        mJournalNo = WebJournalNo
        mMustVerify = False
        mHeading = "Webjournal " & mJournalNo
        If Specified Then mHeading = "Spesifisert " & mHeading
        mOrderShipmentsToDo = New PELLANOR.SmartList(Of OrderShipment)("JournalNo=" & mJournalNo)
        mOrderShipmentsToDo.ApplySort(TypeDescriptor.GetProperties(GetType(OrderShipment)).Find("DateTime", True), System.ComponentModel.ListSortDirection.Ascending)
        CalculateVouchers(Specified)
        Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Builds a copy covering every already-journaled shipment (JournalNo not 0) from FromDate
    ''' through ToDate, whichever journals they belong to. The upper bound is midnight after
    ''' ToDate, so ToDate counts in full; both dates lose their time and are written in the
    ''' sortable "s" format. mJournalNo is not set here, so file names and mail texts use the
    ''' number the instance already holds.
    ''' </summary>
    Public Sub CalculateVouchers(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Specified As Boolean)
        mMustVerify = False
        mHeading = "Webjournal fra " & FromDate.ToShortDateString & " til " & ToDate.ToShortDateString
        If Specified Then mHeading = "Spesifisert " & mHeading
        mOrderShipmentsToDo = New PELLANOR.SmartList(Of OrderShipment)("(JournalNo<>0) and ShipmentDateTime>='" & FromDate.Date.ToString("s") & "' and ShipmentDateTime<'" & ToDate.Date.AddDays(1).ToString("s") & "'")
        mOrderShipmentsToDo.ApplySort(TypeDescriptor.GetProperties(GetType(OrderShipment)).Find("DateTime", True), System.ComponentModel.ListSortDirection.Ascending)
        CalculateVouchers(Specified)
        Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Kopi: " & mHeading)
    End Sub

    ''' <summary>
    ''' Starts a new journal for shipments that have no journal number and a shipment time
    ''' before midnight after IncludingDate. With none it returns False and draws no number;
    ''' otherwise it draws the next number, marks the run as needing PrintOK or PrintNotOk and
    ''' builds the vouchers.
    ''' </summary>
    Public Function CalculateVouchers(ByVal IncludingDate As Date, ByVal Specified As Boolean) As Boolean
        mOrderShipmentsToDo = New PELLANOR.SmartList(Of OrderShipment)("(JournalNo is null or JournalNo=0) and ShipmentDateTime<'" & IncludingDate.AddDays(1).Date.ToString("s") & "'")
        If mOrderShipmentsToDo.Count > 0 Then
            mMustVerify = True
            mJournalNo = Setup.GetNextWebJournalNo
            mHeading = "Webjournal " & mJournalNo
            If Specified Then mHeading = "Spesifisert " & mHeading
            Log.WriteLog(LogTypeEnum.WebJournal, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, mHeading)
            Dim X = TypeDescriptor.GetProperties(GetType(OrderShipment)).Find("DateTime", True)
            mOrderShipmentsToDo.ApplySort(X, System.ComponentModel.ListSortDirection.Ascending)
            ' Keeps one journal inside one calendar year: after sorting, the first shipment is
            ' the earliest, and the filter drops every shipment dated on or after 1 January of
            ' the following year. Example: with the earliest in year Y, shipments from Y+1 are
            ' left for a later journal.
            mOrderShipmentsToDo.SetFilter(New PELLANOR.FilterExpression() {New PELLANOR.FilterExpression(PELLANOR.FilterOperation.None, X, "<" & New Date(mOrderShipmentsToDo(0).DateTime.Year + 1, 1, 1).ToString("yyyy-MM-dd"))})
            CalculateVouchers(Specified)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds vouchers for every shipment in the list. For each shipment it makes a payment
    ''' voucher on the payment type's account for the shipment amount and adds sales vouchers
    ''' for each shipped order line. If the set does not sum to zero it adds a balancing voucher
    ''' on the rounding account, then merges the set into mVouchers through Voucher.AddVoucher.
    ''' </summary>
    Private Sub CalculateVouchers(ByVal Specified As Boolean)
        RaiseEvent StatusChanged("Beregner bilag")
        If mSetup Is Nothing Then mSetup = New Setup
        mVouchers = New List(Of Voucher)
        For index = 0 To mOrderShipmentsToDo.Count - 1
            RaiseEvent StatusChanged(String.Format("Beregner bilag for levering {0} av {1}", index + 1, mOrderShipmentsToDo.Count))
            ' Only shipments without a number get the current journal number, so copies keep
            ' their own numbers; these changes are what PrintOK later accepts.
            If mOrderShipmentsToDo(index).JournalNo = 0 Then mOrderShipmentsToDo(index).JournalNo = mJournalNo
            Dim VouchersOne As New List(Of Voucher)
            Dim VoucherWeb As New Voucher(VoucherOriginEnum.WebJournal)
            VoucherWeb.VoucherNo = mOrderShipmentsToDo(index).JournalNo
            VoucherWeb.VoucherDate = mOrderShipmentsToDo(index).DateTime.Date
            VoucherWeb.Description = "WEBRef. " & mOrderShipmentsToDo(index).TransactionRef & " - " & mOrderShipmentsToDo(index).WebPaymentType.Name
            VoucherWeb.Amount = mOrderShipmentsToDo(index).Amount
            VoucherWeb.Account = mOrderShipmentsToDo(index).WebPaymentType.Account
            ' The department comes from the setup's department, else from the standard one,
            ' and only when department posting is on; with neither set, no department is
            ' written.
            If mSetup.PostDepartment Then
                If mSetup.Department.ID > 0 Then
                    VoucherWeb.Department = mSetup.Department.DepartmentNo
                ElseIf mSetup.StandardDepartment.ID > 0 Then
                    VoucherWeb.Department = mSetup.StandardDepartment.DepartmentNo
                End If
            End If
            VoucherWeb.AccountType = AccountTypeEnum.CashBankOther
            ' Accounts above 9999 are treated as customer numbers: a customer with that number
            ' is attached if it exists. The voucher is flagged as a customer entry when the
            ' customer was found or when the setting says to flag it anyway.
            If VoucherWeb.Account > 9999 Then
                Dim cust As New Customer
                cust.CustomerNo = VoucherWeb.Account
                If cust.ID > 0 Then VoucherWeb.Customer = cust
                If VoucherWeb.Customer IsNot Nothing OrElse SetupUI.GetFlagAsCustomerVoucherIfCustomerMissing() Then VoucherWeb.AccountType = AccountTypeEnum.Customer
            End If
            ' A zero account is accepted only with a zero amount; otherwise the whole
            ' calculation stops with a message pointing to the payment type setup.
            If VoucherWeb.Account = 0 AndAlso VoucherWeb.Amount <> 0 Then Throw New System.ComponentModel.WarningException("Kunne ikke legge til bilag for webshop betaling, kontoen var 0 (Sjekk betalignsmåten " & mOrderShipmentsToDo(index).WebPaymentType.Name & " ved å klikke på knappen Betalingstyper inne i Admin-Regnskap-Webjournal)")
            VouchersOne.Add(VoucherWeb)
            ' The last argument is the shipped share of the order line, e.g. 2 shipped of an
            ' order line for 5 gives 0.4 of its amounts. Specified vouchers carry the shipment
            ' date and transaction reference; unspecified ones are all dated on the last day
            ' of the shipment's month with the text "Webjournal".
            For Each Line As OrderShipmentLine In mOrderShipmentsToDo(index).OrderShipmentLines
                If Specified Then
                    Voucher.CalculateVouchersFromOrderLines(Line.OrderLine, mOrderShipmentsToDo(index).Order, mOrderShipmentsToDo(index).JournalNo, mOrderShipmentsToDo(index).DateTime.Date, VouchersOne, "WEBRef. " & mOrderShipmentsToDo(index).TransactionRef, mSetup.RoundingAccount, VoucherOriginEnum.WebJournal, Line.Count / Line.OrderLine.Count)
                Else
                    Voucher.CalculateVouchersFromOrderLines(Line.OrderLine, mOrderShipmentsToDo(index).Order, mOrderShipmentsToDo(index).JournalNo, New Date(mOrderShipmentsToDo(index).DateTime.Year, mOrderShipmentsToDo(index).DateTime.Month, Date.DaysInMonth(mOrderShipmentsToDo(index).DateTime.Year, mOrderShipmentsToDo(index).DateTime.Month)), VouchersOne, "Webjournal", mSetup.RoundingAccount, VoucherOriginEnum.WebJournal, Line.Count / Line.OrderLine.Count)
                End If
            Next
            ' Sums the net amount of all vouchers for this shipment, and the gross amount of
            ' those with a VAT code of 0 or more; a non-zero sum means the payment and the
            ' sales lines did not match.
            Dim Amount As Decimal = 0
            Dim BrtoAmount As Decimal = 0
            For Each V In VouchersOne
                Amount += V.Amount
                If V.VatCode >= 0 Then BrtoAmount += V.BrtoAmount
            Next
            If Amount <> 0 OrElse BrtoAmount <> 0 Then
                VoucherWeb = New Voucher(VoucherOriginEnum.WebJournal)
                VoucherWeb.VoucherNo = mOrderShipmentsToDo(index).JournalNo
                If Specified Then
                    VoucherWeb.VoucherDate = mOrderShipmentsToDo(index).DateTime.Date
                    VoucherWeb.Description = "WEBRef. " & mOrderShipmentsToDo(index).TransactionRef
                Else
                    VoucherWeb.VoucherDate = New Date(mOrderShipmentsToDo(index).DateTime.Year, mOrderShipmentsToDo(index).DateTime.Month, Date.DaysInMonth(mOrderShipmentsToDo(index).DateTime.Year, mOrderShipmentsToDo(index).DateTime.Month))
                    VoucherWeb.Description = "Webjournal"
                End If
                ' The balancing voucher takes the negated net sum and the VAT part of the
                ' gross difference. Example: a net sum of 0.40 and a gross sum of 0.50 give
                ' Amount -0.40 and VatAmount -(0.50 - 0.40) = -0.10.
                VoucherWeb.Amount = -Amount
                VoucherWeb.VatAmount = -(BrtoAmount - Amount)
                VoucherWeb.Account = mSetup.RoundingAccount
                If mSetup.PostDepartment Then
                    If mSetup.Department.ID > 0 Then
                        VoucherWeb.Department = mSetup.Department.DepartmentNo
                    ElseIf mSetup.StandardDepartment.ID > 0 Then
                        VoucherWeb.Department = mSetup.StandardDepartment.DepartmentNo
                    End If
                End If
                VoucherWeb.AccountType = AccountTypeEnum.CashBankOther
                ' A missing rounding account stops the calculation rather than adding a
                ' balancing voucher with account 0.
                If VoucherWeb.Account = 0 Then Throw New System.ComponentModel.WarningException("Kunne ikke legge til bilag for avrunding, avrundings kontoen var 0 (Sjekk oppsett)")
                VouchersOne.Add(VoucherWeb)
            End If
            For Each OneVoucher In VouchersOne
                Voucher.AddVoucher(OneVoucher, mVouchers)
            Next
        Next
        ' Sorted by Voucher's own comparison before any printout or export reads the list.
        mVouchers.Sort()
        RaiseEvent StatusChanged("Ferdig med beregning...")
    End Sub

    ''' <summary>
    ''' Prints or previews the voucher list itself on A4 through Voucher, with the current
    ''' heading; a CalculateVouchers overload must have run first.
    ''' </summary>
    Public Sub PrintVouchersA4(ByVal Printer As String, Optional ByVal preview As Boolean = False)
        If preview Then
            Voucher.PreviewVouchersA4(Printer, mVouchers, mHeading)
        Else
            Voucher.PrintVouchersA4(Printer, mVouchers, mHeading)
        End If
    End Sub

    ''' <summary>
    ''' Mails two PDFs through MAPI: the voucher list, named Hovedbok, and the shipment
    ''' specification from GetPdf. Each is saved to its own temporary file under a display name
    ''' with invalid file-name characters replaced by underscores. Both files are deleted once
    ''' SendMail returns, whether or not sending succeeded.
    ''' </summary>
    Public Sub Email()
        Dim Attachments(1) As PELLANOR.SimpleMapi.FileInfo
        Dim fileName As String = IO.Path.GetTempFileName
        Dim fileNam1 As String = IO.Path.GetTempFileName
        Dim pdf As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(String.Empty, mVouchers, mHeading)
        pdf.Save(fileName)
        Attachments(0).FileName = "Webjournal " & mJournalNo & " - Hovedbok.pdf"
        For Each S In System.IO.Path.GetInvalidFileNameChars
            Attachments(0).FileName = Attachments(0).FileName.Replace(S, "_")
        Next
        Attachments(0).PathName = fileName
        pdf = GetPdf(String.Empty)
        pdf.Save(fileNam1)
        Attachments(1).FileName = "Webjournal " & mJournalNo & ".pdf"
        For Each S In System.IO.Path.GetInvalidFileNameChars
            Attachments(1).FileName = Attachments(1).FileName.Replace(S, "_")
        Next
        Attachments(1).PathName = fileNam1
        If Not PELLANOR.SimpleMapi.SendMail(String.Empty, String.Empty, "Webjournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er Webjournal " & mJournalNo & " fra " & Setup.SharedName, Attachments) Then
            ' A user cancel reported by MAPI is not shown; any other MAPI error is shown in a
            ' message box.
            If PELLANOR.SimpleMapi.Error <> "Bruker avbrøt sending" Then MsgBox(PELLANOR.SimpleMapi.Error)
        End If
        IO.File.Delete(fileName)
        IO.File.Delete(fileNam1)
    End Sub

    ''' <summary>
    ''' Writes the electronic accounting file WJ&lt;journal no&gt;.txt in the configured format
    ''' and, when an accountant address is set, mails it with both PDFs. Returns False only when
    ''' vouchers exist but no accounting format is configured; the other paths return True with
    ''' Message and MessageIcon set. With no vouchers it reports "Ingen bilag å sende" as
    ''' Information.
    ''' </summary>
    Public Function GenerateElectronicVouchers() As Boolean
        mHelpUrl = Nothing
        If mVouchers.Count > 0 Then
            If mSetup Is Nothing Then mSetup = New Setup
            If mSetup.AccountingJournalType > 0 Then
                Dim VoucherPath As String = String.Empty
                If PELLANOR.ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) <> String.Empty Then
                    ' Is a path specified in the setup or in the company?
                    VoucherPath = PELLANOR.ObjectBase.IsNullOrEmpty(mSetup.AccountingJournalPath, mSetup.DefaultAccountingjournalPath) & "\WJ" & mJournalNo & ".txt"
                Else
                    ' With no path configured, the file goes to the root of the current drive.
                    VoucherPath = "\WJ" & mJournalNo & ".txt"
                End If
                Dim di As New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(VoucherPath))
                ' If the folder is missing and cannot be created, the file falls back to the
                ' drive root path.
                If Not di.Exists Then
                    Try
                        di.Create()
                    Catch ex As Exception
                        VoucherPath = "\WJ" & mJournalNo & ".txt"
                    End Try
                End If
                di = Nothing
                Dim fileNames As List(Of String)
                Try
                    ' The export returns a list of file names; every one of them is attached
                    ' to the accountant mail.
                    fileNames = ElectronicVouchers.VouchersToDisk(VoucherPath, mVouchers, mSetup.AccountingJournalType, mJournalNo, mSetup.AccountingJournalUsername, mSetup.AccountingJournalPassword, mSetup.AccountingJournalAgreementNo, Nothing, Nothing)
                Catch wex As System.ComponentModel.WarningException
                    mMessage = "Feilmelding ved generering av elektroniske bilag for webjournal " & mJournalNo & "." & vbNewLine & "(" & wex.Message & ")"
                    mHelpUrl = wex.HelpUrl
                    mMessageIcon = MessageBoxIcon.Exclamation
                    Return True
                Catch ex As Exception
                    mMessage = "Feilmelding ved generering av elektroniske bilag for webjournal " & mJournalNo & "." & vbNewLine & "(" & ex.Message & ")"
                    mMessageIcon = MessageBoxIcon.Exclamation
                    Return True
                End Try
                ' Success message first; later steps append lines to it and switch the icon to
                ' Exclamation on trouble.
                mMessage = "Regnskapsfil er generert (" & VoucherPath & ")"
                mMessageIcon = MessageBoxIcon.None
                If mSetup.AccountantEmail <> String.Empty Then
                    Dim attachments As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)
                    For Each filename In fileNames
                        attachments.Add(PELLANOR.Email.MakeAttachment(filename, Nothing))
                    Next
                    ' The PDFs are built in memory with the setup's printer; if that fails,
                    ' the mail is still sent with only the accounting files.
                    Try
                        Dim _pdf As C1.C1Pdf.C1PdfDocument = Voucher.GetPdf(mSetup.Printer, mVouchers, mHeading)
                        Dim _stream As New System.IO.MemoryStream
                        _pdf.Save(_stream)
                        attachments.Add(PELLANOR.Email.MakeAttachment(_stream.ToArray, "Webjournal " & mJournalNo & " - Hovedbok.pdf"))
                        _pdf = GetPdf(mSetup.Printer)
                        _stream = New System.IO.MemoryStream
                        _pdf.Save(_stream)
                        attachments.Add(PELLANOR.Email.MakeAttachment(_stream.ToArray, "Webjournal " & mJournalNo & ".pdf"))
                    Catch ex As Exception
                        mMessage &= vbNewLine & "Kunne ikke lage PDF for webjournal " & mJournalNo & " (" & ex.Message & ")."
                        mMessageIcon = MessageBoxIcon.Exclamation
                    End Try
                    ' SendEmail returns an error text, which is empty or whitespace on
                    ' success.
                    Dim SendMailError As String = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, mSetup.AccountantEmail, String.Empty, String.Empty, "Webjournal for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Her er webjournal " & mJournalNo & " fra " & mSetup.Name & vbNewLine & vbNewLine & "Vedlagt er filer for import i regnskap samt pdf filer med spesifikasjon og regnskapsbunt." & vbNewLine & vbNewLine & String.Format(My.Resources.LocalizedStrings.AccountingJournalEmailFooter, mSetup.DitributorName, mSetup.DistributorPhone, mSetup.DistributorEmail), attachments.ToArray)
                    If String.IsNullOrWhiteSpace(SendMailError) Then
                        mMessage &= vbNewLine & "Regnskapsfil er sendt til " & mSetup.AccountantEmail
                    Else
                        mMessage &= vbNewLine & "Kunne ikke sende webjournal " & mJournalNo & " på mail. (" & SendMailError & ")"
                        mMessageIcon = MessageBoxIcon.Exclamation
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
    ''' Renders the shipment specification to a PDF without printing: printing through a
    ''' PreviewPrintController captures each page as an image, and each image is drawn full-page
    ''' onto its own PDF page. The given printer, else the setup printer, supplies the page
    ''' metrics, and an invalid printer throws a WarningException. Returns Nothing when no page
    ''' was produced.
    ''' </summary>
    Public Function GetPdf(ByVal printer As String) As C1.C1Pdf.C1PdfDocument
        Using prtDoc As New Drawing.Printing.PrintDocument()
            If mSetup Is Nothing Then mSetup = New Setup
            AddHandler prtDoc.PrintPage, AddressOf PrintInvoiceSpecification_PrintPage
            AddHandler prtDoc.BeginPrint, AddressOf OnBeginPrint
            If printer <> String.Empty Then
                prtDoc.PrinterSettings.PrinterName = printer
            ElseIf mSetup.Printer <> String.Empty Then
                prtDoc.PrinterSettings.PrinterName = mSetup.Printer
            End If
            If Not prtDoc.PrinterSettings.IsValid Then
                Throw New System.ComponentModel.WarningException(prtDoc.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
            End If
            Dim PrintPreview As New Drawing.Printing.PreviewPrintController
            prtDoc.PrintController = PrintPreview
            prtDoc.Print()
            Dim ppis() As Drawing.Printing.PreviewPageInfo = PrintPreview.GetPreviewPageInfo
            If ppis.Length > 0 Then
                ' The PDF takes the page size and orientation that OnBeginPrint forced onto
                ' the document, A4 portrait.
                Dim pdf As New C1.C1Pdf.C1PdfDocument(prtDoc.DefaultPageSettings.PaperSize.Kind, prtDoc.DefaultPageSettings.Landscape)
                pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                pdf.DrawImage(ppis(0).Image, pdf.PageRectangle)
                For i = 1 To ppis.Length - 1
                    pdf.NewPage()
                    pdf.DrawImage(ppis(i).Image, pdf.PageRectangle)
                Next

                Return pdf
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Prints the shipment specification on the chosen or setup printer, or shows it in a
    ''' preview dialog; the page layout comes from the same handlers GetPdf uses.
    ''' </summary>
    Public Sub PrintInvoiceSpecification(ByVal Printer As String, Optional ByVal preview As Boolean = False)
        Using PrintDoc As New Drawing.Printing.PrintDocument()
            If mSetup Is Nothing Then mSetup = New Setup
            AddHandler PrintDoc.PrintPage, AddressOf PrintInvoiceSpecification_PrintPage
            AddHandler PrintDoc.BeginPrint, AddressOf OnBeginPrint
            If Printer <> String.Empty Then
                PrintDoc.PrinterSettings.PrinterName = Printer
            ElseIf mSetup.Printer <> String.Empty Then
                PrintDoc.PrinterSettings.PrinterName = mSetup.Printer
            End If
            If Not PrintDoc.PrinterSettings.IsValid Then
                Throw New System.ComponentModel.WarningException(PrintDoc.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
            End If
            If preview Then
                Using pd As New PrintPreviewDialog
                    pd.Document = PrintDoc
                    pd.StartPosition = FormStartPosition.CenterScreen
                    ' The dialog fills the screen height and gets A4 proportions, 827 by 1169
                    ' hundredths of an inch; e.g. a height of 1040 pixels gives 1040 / 1169 *
                    ' 827 ≈ 736, capped at the screen width.
                    pd.Height = My.Computer.Screen.WorkingArea.Height
                    pd.Width = CInt(pd.Height / 1169 * 827)
                    If pd.Width > My.Computer.Screen.WorkingArea.Width Then pd.Width = My.Computer.Screen.WorkingArea.Width
                    pd.Name = "Fakturaliste"
                    pd.PrintPreviewControl.Zoom = 1
                    pd.PrintPreviewControl.AutoZoom = True
                    pd.ShowDialog()
                End Using
            Else
                PrintDoc.Print()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Runs before the first page of every print, preview or PDF render, resetting the row
    ''' cursor, totals and page count so each run starts from the first shipment.
    ''' </summary>
    Private Sub OnBeginPrint(ByVal sender As Object, ByVal e As Drawing.Printing.PrintEventArgs)
        mNetTotal = 0
        mTotal = 0
        mCurrentPos = 0
        mCurrentPageNo = 0
        Dim prtDoc As Drawing.Printing.PrintDocument = DirectCast(sender, Drawing.Printing.PrintDocument)
        ' Forces A4: it takes the printer's own A4 size if it offers one, else sets a custom
        ' 827 by 1169 size (hundredths of an inch) marked as A4.
        If prtDoc.DefaultPageSettings.PaperSize.Kind <> Drawing.Printing.PaperKind.A4 Then
            For Each ps As Drawing.Printing.PaperSize In prtDoc.PrinterSettings.PaperSizes
                If ps.Kind = Drawing.Printing.PaperKind.A4 Then
                    prtDoc.DefaultPageSettings.PaperSize = ps
                    Exit For
                End If
            Next
            If prtDoc.DefaultPageSettings.PaperSize.Kind <> Drawing.Printing.PaperKind.A4 Then
                prtDoc.DefaultPageSettings.PaperSize = New Drawing.Printing.PaperSize("A4", 827, 1169)
                prtDoc.DefaultPageSettings.PaperSize.RawKind = Drawing.Printing.PaperKind.A4
            End If
        End If
        ' Portrait and margins of 40 hundredths of an inch on all sides are forced; with
        ' OriginAtMargins the page handler draws from 0,0 at the top-left margin.
        If prtDoc.DefaultPageSettings.Landscape Then
            prtDoc.DefaultPageSettings.Landscape = False
        End If
        prtDoc.DefaultPageSettings.Margins = New Drawing.Printing.Margins(40, 40, 40, 40)
        prtDoc.OriginAtMargins = True
    End Sub

    ''' <summary>
    ''' Column positions and widths, measured on the first page and reused on later pages so the
    ''' columns line up through the whole specification.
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

    ''' <summary>
    ''' Draws one page of the specification: the company header with logo, date, time and
    ''' heading, then the column titles and shipment rows from mCurrentPos until the page is
    ''' full. The total and the final page number appear only on the last page.
    ''' </summary>
    Private Sub PrintInvoiceSpecification_PrintPage(ByVal sender As Object, ByVal e As Drawing.Printing.PrintPageEventArgs)
        Dim prtDoc As Drawing.Printing.PrintDocument = DirectCast(sender, Drawing.Printing.PrintDocument)
        ' Preview controllers, as used by GetPdf and the preview dialog, add the hard margins
        ' as a drawing offset; output to a printer does not.
        If prtDoc.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If
        If mSetup Is Nothing Then mSetup = New Setup
        Dim mTextFont As Drawing.Font = PrintOrderDocument.GetFont("Calibri", 11, Drawing.FontStyle.Regular, "Arial", 10)
        Dim mTextFontBold As Drawing.Font = PrintOrderDocument.GetFont("Calibri", 11, Drawing.FontStyle.Bold, "Arial", 10)
        Dim mTextFontHeading As Drawing.Font = PrintOrderDocument.GetFont("Calibri", 16, Drawing.FontStyle.Regular, "Arial", 15)
        Dim Left As Integer = 0
        Dim Right As Integer = e.MarginBounds.Width
        ' Each column gets the width of its bold title or its widest value over all shipments.
        ' Date and order number sit at the left, the amount is right-aligned to the right
        ' margin with the account before it, and the payment type takes what is left. Example:
        ' width 747, amount 80 and account 50 give amount at 667 and account at 607; with
        ' payment type at 200 it gets 607 - 10 - 200 = 397.
        If mCurrentPageNo = 0 Then
            mDeliveryDateWidth = e.Graphics.MeasureString("Leveringsdato", mTextFontBold).Width
            mOrderNoWidth = e.Graphics.MeasureString("Ordre nr", mTextFontBold).Width
            mPaymentTypeWidth = e.Graphics.MeasureString("Betalingstype", mTextFontBold).Width
            mAccountWidth = e.Graphics.MeasureString("Konto", mTextFontBold).Width
            mAmountWidth = e.Graphics.MeasureString("Beløp", mTextFontBold).Width
            For Each OrderShipment As OrderShipment In mOrderShipmentsToDo
                Dim W As Single = e.Graphics.MeasureString(OrderShipment.DateTime.ToString("g"), mTextFont).Width
                If W > mDeliveryDateWidth Then mDeliveryDateWidth = W
                W = e.Graphics.MeasureString(OrderShipment.Order.ID, mTextFont).Width
                If W > mOrderNoWidth Then mOrderNoWidth = W
                W = e.Graphics.MeasureString(OrderShipment.WebPaymentType.Account, mTextFont).Width
                If W > mAccountWidth Then mAccountWidth = W
                W = e.Graphics.MeasureString(OrderShipment.Amount.ToString("n"), mTextFont).Width
                If W > mAmountWidth Then mAmountWidth = W
            Next
            mDeliveryDatePos = Left
            mOrderNoPos = mDeliveryDatePos + mDeliveryDateWidth + 10
            mPaymentTypePos = mOrderNoPos + mOrderNoWidth + 10
            mAmountPos = Right - mAmountWidth
            mAccountPos = mAmountPos - 10 - mAccountWidth
            mPaymentTypeWidth = mAccountPos - 10 - mPaymentTypePos
        End If
        Dim logo As Drawing.Image = mSetup.Logo
        Dim sfc As New Drawing.StringFormat()
        sfc.Alignment = Drawing.StringAlignment.Center
        sfc.FormatFlags = Drawing.StringFormatFlags.NoWrap
        Dim sfr As New Drawing.StringFormat()
        sfr.Alignment = Drawing.StringAlignment.Far
        sfr.FormatFlags = 0S
        Dim Top As Integer = 0
        Dim Bottom As Single = e.MarginBounds.Height
        ' The logo is 80 high with its aspect ratio kept; if that makes it wider than 280, it
        ' is set to 260 wide and the height recomputed, e.g. a 1000 by 200 logo gives 400,
        ' then 260 by 52.
        Dim logoHeight As Integer = 80
        If Not logo Is Nothing Then
            Dim logoWidth As Integer = CInt(logoHeight * logo.Width / logo.Height)
            If logoWidth > 280 Then
                logoWidth = 260
                logoHeight = CInt(logoWidth * logo.Height / logo.Width)
            End If
            e.Graphics.DrawImage(logo, New Drawing.RectangleF(Left, Top, logoWidth, logoHeight))
        End If
        e.Graphics.DrawString(mSetup.Name, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(Left, Top, Right - Left, mTextFont.GetHeight(e.Graphics)), sfc)
        Top = CInt(Top + mTextFont.GetHeight(e.Graphics))
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(Left, Top, Right - Left, mTextFont.GetHeight(e.Graphics)), sfc)
        Top = CInt(Top + mTextFont.GetHeight(e.Graphics))
        ' Builds the "Tlf:" and "Fax:" parts, joined by two spaces when both are set.
        Dim telstring As String = Nothing
        If mSetup.Telephone <> "" Then telstring = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> "" Then
            If telstring = Nothing Then
                telstring = "Fax: " & mSetup.Telefax
            Else
                telstring &= "  Fax: " & mSetup.Telefax
            End If
        End If
        e.Graphics.DrawString(telstring, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(Left, Top, Right - Left, mTextFont.GetHeight(e.Graphics)), sfc)
        Top = CInt(Top + mTextFont.GetHeight(e.Graphics))
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(Left, Top, Right - Left, mTextFont.GetHeight(e.Graphics)), sfc)
        Top = CInt(Top + mTextFont.GetHeight(e.Graphics))
        ' The rule under the header goes below whichever is lower: the centred text lines or
        ' the logo plus 10.
        If logoHeight + 10 > Top Then Top = logoHeight + 10
        e.Graphics.DrawLine(Drawing.Pens.Black, Left, Top, Right, Top)
        Top += 1
        ' Bottom2 remembers this height; the page number is drawn there at the right.
        Dim Bottom2 As Integer = Top
        e.Graphics.DrawString(Now.ToShortDateString, mTextFont, Drawing.Brushes.Black, Left, Top)
        e.Graphics.DrawString(Now.ToShortTimeString, mTextFont, Drawing.Brushes.Black, Left, Top + mTextFont.GetHeight(e.Graphics))
        e.Graphics.DrawString(mHeading, mTextFontHeading, Drawing.Brushes.Black, New Drawing.RectangleF(Left, Top, Right - Left, mTextFontHeading.GetHeight(e.Graphics)), sfc)
        ' Advances by the heading's height or by two text lines (date and time), whichever is
        ' taller.
        If mTextFontHeading.GetHeight(e.Graphics) > mTextFont.GetHeight(e.Graphics) * 2 Then
            Top = CInt(Top + mTextFontHeading.GetHeight(e.Graphics))
        Else
            Top = CInt(Top + mTextFont.GetHeight(e.Graphics) * 2)
        End If
        Top += 10
        e.Graphics.DrawLine(Drawing.Pens.Black, Left, Top, Right, Top)
        Top += 5
        e.Graphics.DrawString("Leveringsdato", mTextFontBold, Drawing.Brushes.Black, New Drawing.RectangleF(mDeliveryDatePos, Top, mDeliveryDateWidth, mTextFont.Height))
        e.Graphics.DrawString("Ordre nr", mTextFontBold, Drawing.Brushes.Black, New Drawing.RectangleF(mOrderNoPos, Top, mOrderNoWidth, mTextFont.Height), sfr)
        e.Graphics.DrawString("Betalingstype", mTextFontBold, Drawing.Brushes.Black, New Drawing.RectangleF(mPaymentTypePos, Top, mPaymentTypeWidth, mTextFont.Height))
        e.Graphics.DrawString("Konto", mTextFontBold, Drawing.Brushes.Black, New Drawing.RectangleF(mAccountPos, Top, mAccountWidth, mTextFont.Height), sfr)
        e.Graphics.DrawString("Beløp", mTextFontBold, Drawing.Brushes.Black, New Drawing.RectangleF(mAmountPos, Top, mAmountWidth, mTextFont.Height), sfr)
        Top += mTextFont.Height
        e.Graphics.DrawLine(Drawing.Pens.Black, Left, Top, Right, Top)
        Top += 5
        ' Rows continue from the shared cursor while more than 15 units remain above the
        ' bottom margin; each printed row adds its amount to mTotal, so the total covers every
        ' page.
        While mCurrentPos < mOrderShipmentsToDo.Count
            If Top + 15 < Bottom Then
                e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).DateTime.ToString("g"), mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(mDeliveryDatePos, Top, mDeliveryDateWidth, mTextFont.Height))
                e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).Order.ID, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(mOrderNoPos, Top, mOrderNoWidth, mTextFont.Height), sfr)
                e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).WebPaymentType.Name & " (" & mOrderShipmentsToDo(mCurrentPos).TransactionRef & ")", mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(mPaymentTypePos, Top, mPaymentTypeWidth, mTextFont.Height))
                e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).WebPaymentType.Account, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(mAccountPos, Top, mAccountWidth, mTextFont.Height), sfr)
                e.Graphics.DrawString(mOrderShipmentsToDo(mCurrentPos).Amount.ToString("n"), mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(mAmountPos, Top, mAmountWidth, mTextFont.Height), sfr)
                Top += mTextFont.Height
                mTotal += mOrderShipmentsToDo(mCurrentPos).Amount
                mCurrentPos += 1
            Else
                Exit While
            End If
        End While
        e.Graphics.DrawLine(Drawing.Pens.Black, Left, Top, Right, Top)
        Top += 5
        ' Only when every shipment is printed does the page get the total and end the job;
        ' otherwise HasMorePages asks for another page.
        If mCurrentPos >= mOrderShipmentsToDo.Count Then
            e.Graphics.DrawString("Totalt " & mTotal.ToString("n"), mTextFontBold, Drawing.Brushes.Black, New Drawing.RectangleF(Left, Top, mAmountPos + mAmountWidth - Left, mTextFont.Height), sfr)
            Top += mTextFont.Height
            e.HasMorePages = False
        Else
            e.HasMorePages = True
        End If
        mCurrentPageNo += 1
        ' The page count is known only on the last page, so earlier pages show "Side n" and
        ' the last shows "Side n av n".
        If e.HasMorePages Then
            e.Graphics.DrawString("Side " & mCurrentPageNo, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(Right - 150, Bottom2, 150, mTextFont.Height), sfr)
        Else
            e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, mTextFont, Drawing.Brushes.Black, New Drawing.RectangleF(Right - 150, Bottom2, 150, mTextFont.Height), sfr)
        End If
    End Sub

End Class
