' Prints picking-list tickets for an order: one per printer destination, plus optional total
' copies and free-text message tickets. Print groups the order's lines by resolved printer type,
' including deleted lines that were already printed. It sorts each group and prints the group only
' when a quantity change is pending, either as an OPOS receipt string or through a PrintDocument
' whose PrintPage handler draws the ticket. Both renderers store Count minus PickingListCount in
' mLineDiffs and then set PickingListCount to Count, so a later run prints only newer changes; the
' order is saved at the end. The shared message methods reuse an instance with only mSetup, mOrder
' and mMessage filled in.
#Region " Imports "

Imports System.Drawing.Printing
Imports System.Text
Imports System.Text.RegularExpressions
Imports PELLANOR

#End Region

Public Class PrintPickingList

#Region " Variables "

    Private mOrder As Order
    ''' <summary>
    ''' Sort keys built by sort() from the printing setup and passed to GetSortedList for every
    ''' ticket. Left as Nothing when neither grouping nor article-number sorting is configured.
    ''' </summary>
    Private mSorting() As SmartList(Of OrderLine).SmartListSortDescriptor

    ''' <summary>
    ''' Both setup objects are created fresh at the start of Print. The shared message methods
    ''' create only mSetup, so the message renderers must not read mSetupPrinting.
    ''' </summary>
    Private mSetup As Setup
    Private mSetupPrinting As SetupPrinting
    ''' <summary>
    ''' One PrintDocument serves every ticket in a Print run; only its PrinterName changes between
    ''' tickets. Declaring it WithEvents lets the BeginPrint handler below reset the page counter on
    ''' each Print call, including on documents assigned by the shared methods.
    ''' </summary>
    Private WithEvents mPrintDocument As PrintDocument

    ''' <summary>
    ''' Lines grouped by the printer type they go to, filled by LinesToPrint. It is also read during
    ''' rendering to build the section that lists lines bound for other printers, and again for the
    ''' total copies.
    ''' </summary>
    Private mLinesToPrint As Dictionary(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine))
    ''' <summary>
    ''' Quantity shown per line in the current run, taken as Count minus PickingListCount the first
    ''' time the line is met. It must be stored because rendering overwrites PickingListCount; total
    ''' copies and the log entries read it later in the same run.
    ''' </summary>
    Private mLineDiffs As Dictionary(Of OrderLine, Decimal)
    Private mCurrentLines As List(Of OrderLine) 'Lagrer bestilte linjer til det pågjeldende bongstedet
    Private mPageCount As Integer 'mPageCount settes til 0 når Print starter, og settes til 1 første gang NewBong_PrintPage kjøres
    Private mChangedOrder As Boolean 'Variabel som viser om noe er endra siden siste utskrift
    Private mPrinterType As MainGroupPickingListPrinterType
    ''' <summary>
    ''' Free text for message tickets, set only by the shared message methods before
    ''' Message_PrintPage or Message_OPOS runs.
    ''' </summary>
    Private mMessage As String

#End Region

#Region " Properties "

    Public Property Order() As Order
        Get
            Return mOrder
        End Get
        Set(ByVal value As Order)
            mOrder = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Used by the shared message methods, which fill the private fields directly after
    ''' construction instead of calling Print.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the order and, when Print is True, runs the whole picking-list pass at once, which
    ''' also clears deleted lines and saves the order.
    ''' </summary>
    Public Sub New(ByVal Order As Order, ByVal Print As Boolean)
        mOrder = Order
        If Print Then
            Me.Print()
        End If
    End Sub

    ''' <summary>
    ''' Builds the sort keys from mSetupPrinting, so it can only run after Print has created that
    ''' object. Grouping keys come first so that lines of one main group or rule sit together. The
    ''' renderers draw a group heading each time the group ID differs from the previous line's, so
    ''' this order keeps one heading per group. Example: ByGroup with PickingListSort on gives three
    ''' keys: MainGroupNo, group Name, ArticleNo.
    ''' </summary>
    Private Sub sort()
        Dim sortings As New List(Of SmartList(Of OrderLine).SmartListSortDescriptor)
        Select Case mSetupPrinting.PickingListGroup
            Case PickingListGroupEnum.ByGroup
                ' Keys are dotted property-path strings on OrderLine, ordered by group number and
                ' then name so groups with the same number still separate.
                sortings.Add(New PELLANOR.SmartList(Of OrderLine).SmartListSortDescriptor("Article.MainGroup.MainGroupNo", System.ComponentModel.ListSortDirection.Ascending))
                sortings.Add(New PELLANOR.SmartList(Of OrderLine).SmartListSortDescriptor("Article.MainGroup.Name", System.ComponentModel.ListSortDirection.Ascending))

            Case PickingListGroupEnum.ByRule
                sortings.Add(New PELLANOR.SmartList(Of OrderLine).SmartListSortDescriptor("OrderLineRule.SortOrder", System.ComponentModel.ListSortDirection.Ascending))
                sortings.Add(New PELLANOR.SmartList(Of OrderLine).SmartListSortDescriptor("OrderLineRule.Name", System.ComponentModel.ListSortDirection.Ascending))

        End Select
        ' Article number is always the last key, so it only orders lines within a group or rule,
        ' or the whole list when grouping is off.
        If mSetupPrinting.PickingListSort Then
            sortings.Add(New PELLANOR.SmartList(Of OrderLine).SmartListSortDescriptor("ArticleNo", System.ComponentModel.ListSortDirection.Ascending))
        End If
        ' An empty key list is stored as Nothing rather than as an empty array.
        If sortings.Count > 0 Then
            mSorting = sortings.ToArray
        Else
            mSorting = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Setter opp en dictionary med alle ordrelinjene som finnes på skal være på ordren, samlet på riktige printertyper
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LinesToPrint()
        ' Rebuilt on every call, so keys and lines from an earlier run never carry over. Keys are
        ' added in the order they are first met.
        mLinesToPrint = New Dictionary(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine))
        Dim NewKey As MainGroupPickingListPrinterType
        For Each OrderLine As OrderLine In mOrder.OrderLines
            ' An article either names its printer directly or defers to its main group. In the
            ' direct case the article enum value is cast to the main-group enum, which keeps its
            ' numeric value, so the two enums must number their printers alike.
            If OrderLine.Article.PickingListPrinterType = ArticlePickingListPrinterType.ByMainGroup Then
                NewKey = OrderLine.Article.MainGroup.PickingListPrinterType
            Else
                NewKey = CType(OrderLine.Article.PickingListPrinterType, MainGroupPickingListPrinterType)
            End If
            ' A key is created on first use, so only printers that actually receive lines appear.
            ' NoPrint appears too when some line maps to it.
            If Not mLinesToPrint.ContainsKey(NewKey) Then
                mLinesToPrint.Add(NewKey, New SmartList(Of OrderLine))
            End If
            mLinesToPrint(NewKey).Add(OrderLine)
        Next


        'Legger til evt slettede vare etter at sammedrag er oprettet
        For Each orderline As OrderLine In mOrder.DeletedPickedLines
            ' Only deleted lines printed at least once (PickingListCount not 0) need a
            ' cancellation. Adding Count makes the later diff Count minus (old PickingListCount
            ' plus Count), which equals minus the old PickingListCount. Example: a line printed
            ' with PickingListCount 2 gives 2 - (2 + 2) = -2, so the ticket shows -2. Print clears
            ' DeletedPickedLines afterwards, so this adjustment happens once per deleted line.
            If orderline.PickingListCount <> 0 Then
                orderline.PickingListCount += orderline.Count
                ' Deleted lines go to the same printer as they would as live lines, using the same
                ' article-or-main-group rule.
                If orderline.Article.PickingListPrinterType = ArticlePickingListPrinterType.ByMainGroup Then

                    NewKey = orderline.Article.MainGroup.PickingListPrinterType
                Else
                    NewKey = CType(orderline.Article.PickingListPrinterType, MainGroupPickingListPrinterType)
                End If
                If Not mLinesToPrint.ContainsKey(NewKey) Then
                    mLinesToPrint.Add(NewKey, New SmartList(Of OrderLine))
                End If
                mLinesToPrint(NewKey).Add(orderline)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Run on the current ticket's lines before printing. Returns True when any line's Count
    ''' differs from its PickingListCount, meaning something is left to print. As a side effect it
    ''' sets mChangedOrder when any line was printed before, which switches the renderers to the
    ''' change banner and signed quantities. Example: lines with Count/PickingListCount 2/2 and 1/0
    ''' return True and set mChangedOrder.
    ''' </summary>
    Private Function CheckChanged() As Boolean
        mChangedOrder = False
        Dim Changed As Boolean = False
        For Each o As OrderLine In mCurrentLines
            If o.PickingListCount <> 0 Then
                mChangedOrder = True
            End If
            If o.PickingListCount <> o.Count Then
                Changed = True
            End If
        Next
        Return Changed
    End Function

    ''' <summary>
    ''' Variant for the total copies, which run after the per-printer tickets have already set
    ''' PickingListCount to Count, so comparing those two would find nothing. It reads the diffs
    ''' stored in mLineDiffs instead and ignores lines with no stored diff. A stored diff unequal to
    ''' Count means the line had been printed before, which marks a change ticket. Example: Count 3
    ''' with diff 1 gives a change ticket; Count 3 with diff 3 does not.
    ''' </summary>
    Private Function CheckChangeFromLineDiffs() As Boolean
        mChangedOrder = False
        Dim Changed As Boolean = False
        For Each o As OrderLine In mCurrentLines
            If mLineDiffs.ContainsKey(o) Then
                If mLineDiffs(o) <> o.Count Then
                    mChangedOrder = True
                End If
                If mLineDiffs(o) <> 0 Then
                    Changed = True
                End If
            End If
        Next
        Return Changed
    End Function

    ''' <summary>
    ''' Prints a free-text message ticket for an order to one named printer. An empty name, or the
    ''' shared cash printer's name, goes to the OPOS device when one is active and stops there.
    ''' Otherwise the message goes through a new PrintDocument once the printer name is checked as
    ''' valid. Every outcome, including failure, is logged with the message text, and failures are
    ''' rethrown to the caller.
    ''' </summary>
    Public Shared Sub PrintMessage(ByVal Order As Order, ByVal message As String, ByVal printer As String)
        Try
            Dim p As New PrintPickingList
            p.Order = Order
            p.mMessage = message

            ' Without an active OPOS device this falls through, so an empty name or the shared
            ' cash printer name then goes the PrintDocument way.
            If String.IsNullOrWhiteSpace(printer) OrElse Setup.SharedCashPrinter = printer Then
                If OposPrinter.IsActive Then
                    ' The message renderers read only mSetup, mOrder and mMessage, so
                    ' mSetupPrinting can stay unset on this instance.
                    p.mSetup = New Setup
                    p.Message_OPOS(OposPrinter.Printer)
                    Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, "Melding til OPOS skriver:" & vbNewLine & message, 0D, Order.SelviFenGroup.ID, True, Nothing)
                    Exit Sub
                End If
            End If

            ' Assigning the WithEvents field hooks the BeginPrint handler automatically. The
            ' message PrintPage handler is added by hand because it differs from the picking-list
            ' one.
            p.mPrintDocument = New PrintDocument
            p.mPrintDocument.PrinterSettings.PrinterName = printer
            ' The WarningException is caught below, logged together with the message and rethrown.
            If p.mPrintDocument.PrinterSettings.IsValid = False Then Throw New ComponentModel.WarningException(printer & " er ikke en gyldig printer")
            p.mSetup = New Setup
            AddHandler p.mPrintDocument.PrintPage, AddressOf p.Message_PrintPage
            p.mPrintDocument.Print()
            Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, String.Format("Melding til skriver {0}:{1}{2}", p.mPrintDocument.PrinterSettings.PrinterName, vbNewLine, message), 0D, Order.SelviFenGroup.ID, True, Nothing)

            p.mPrintDocument.Dispose()
        Catch ex As Exception
            Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, String.Format("ERROR ved melding skriver:{0}{1}{2}Meldingen: {3}", vbNewLine, ex.Message, vbNewLine, message), 0D, Order.SelviFenGroup.ID, True, Nothing)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sends a message only to the printers that carry lines of a given group. The id is compared
    ''' with the main-group ID when grouping is None or ByGroup, and with the order-line rule ID
    ''' under ByRule. Each matching line adds its resolved printer type, and the HashSet keeps each
    ''' printer once. Example: three lines in group 5, two on ExtraPrinter1 and one deferring to a
    ''' main group set to PickingListPrinter, yield two tickets.
    ''' </summary>
    Public Shared Sub PrintMessageToCorrectPrinters(ByVal Order As Order, ByVal message As String, ByVal id As Integer)
        Try
            Dim Printers As New HashSet(Of MainGroupPickingListPrinterType)
            Dim setupPrinting As New SetupPrinting
            Select Case setupPrinting.PickingListGroup
                Case PickingListGroupEnum.None, PickingListGroupEnum.ByGroup
                    For Each o As OrderLine In Order.OrderLines
                        If o.Article.MainGroup.ID = id Then
                            If Not o.Article.PickingListPrinterType = ArticlePickingListPrinterType.ByMainGroup Then
                                Printers.Add(CType(o.Article.PickingListPrinterType, MainGroupPickingListPrinterType))
                            Else
                                Printers.Add(o.Article.MainGroup.PickingListPrinterType)
                            End If
                        End If
                    Next
                Case PickingListGroupEnum.ByRule
                    For Each o As OrderLine In Order.OrderLines
                        If o.OrderLineRule.ID = id Then
                            If Not o.Article.PickingListPrinterType = ArticlePickingListPrinterType.ByMainGroup Then
                                Printers.Add(CType(o.Article.PickingListPrinterType, MainGroupPickingListPrinterType))
                            Else
                                Printers.Add(o.Article.MainGroup.PickingListPrinterType)
                            End If
                        End If
                    Next
            End Select

            ' NoPrint lines never get a message. If no other printer remains, only a log entry
            ' saying nothing was printed is written.
            Printers.Remove(MainGroupPickingListPrinterType.NoPrint)
            If Printers.Count > 0 Then
                ' One instance and one PrintDocument serve all target printers; only PrinterName
                ' changes per iteration.
                Dim printing As New DRANEVEX.PrintPickingList
                printing.Order = Order
                printing.mMessage = message
                printing.mPrintDocument = New PrintDocument
                printing.mSetup = New DRANEVEX.Setup
                AddHandler printing.mPrintDocument.PrintPage, AddressOf printing.Message_PrintPage
                For Each p As MainGroupPickingListPrinterType In Printers
                    Select Case p
                        Case MainGroupPickingListPrinterType.CashPrinter
                            ' An active OPOS device receives the message directly as text. Without
                            ' one, the cash printer is reached through the PrintDocument using the
                            ' configured CashPrinter name.
                            If OposPrinter.IsActive Then
                                printing.mSetup = New DRANEVEX.Setup
                                printing.Message_OPOS(OposPrinter.Printer)
                                Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, "Melding til involvert OPOS skriver:" & vbNewLine & message, 0D, Order.SelviFenGroup.ID, True, Nothing)
                            Else
                                printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.CashPrinter
                            End If
                        Case MainGroupPickingListPrinterType.PickingListPrinter
                            printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.PickingListPrinter
                        Case MainGroupPickingListPrinterType.ExtraPrinter1
                            printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.ExtraPrinter1
                        Case MainGroupPickingListPrinterType.ExtraPrinter2
                            printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.ExtraPrinter2
                        Case MainGroupPickingListPrinterType.ExtraPrinter3
                            printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.ExtraPrinter3
                        Case MainGroupPickingListPrinterType.ExtraPrinter4
                            printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.ExtraPrinter4
                        Case MainGroupPickingListPrinterType.ExtraPrinter5
                            printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.ExtraPrinter5
                        Case MainGroupPickingListPrinterType.ExtraPrinter6
                            printing.mPrintDocument.PrinterSettings.PrinterName = printing.mSetup.ExtraPrinter6
                    End Select
                    ' Validity is checked per printer inside the loop, so an invalid name stops at
                    ' that printer after earlier printers have already printed. The exception is
                    ' then logged below and rethrown.
                    If printing.mPrintDocument.PrinterSettings.IsValid = False Then Throw New ComponentModel.WarningException(printing.mPrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig printer")
                    printing.mPrintDocument.Print()
                    Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, String.Format("Melding til involvert skriver {0}:{1}{2}", printing.mPrintDocument.PrinterSettings.PrinterName, vbNewLine, message), 0D, Order.SelviFenGroup.ID, True, Nothing)
                Next
                printing.mPrintDocument.Dispose()
            Else
                Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, String.Format("Melding til involverte skrivere fant ingen involverte skrivere for ordren (Ingenting skrevet ut):{0}{1}", vbNewLine, message), 0D, Order.SelviFenGroup.ID, True, Nothing)
            End If

        Catch ex As Exception
            Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, String.Format("ERROR ved melding til involverte skrivere:{0}{1}{2}Meldingen: {3}", vbNewLine, ex.Message, vbNewLine, message), 0D, Order.SelviFenGroup.ID, True, Nothing)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs one picking-list pass for the whole order. For each printer key, lines are sorted into
    ''' mCurrentLines and printed only when CheckChanged finds a pending change. Rendering records
    ''' the printed diffs and brings PickingListCount up to Count. Total copies follow, built from
    ''' the stored diffs; then deleted lines are cleared and the order is saved.
    ''' </summary>
    Public Sub Print()
        mSetupPrinting = New SetupPrinting
        mSetup = New Setup
        mPrintDocument = New PrintDocument
        ' The PrintPage handler never sets HasMorePages, so each Print call produces one page and
        ' mPageCount is 1 on it.
        AddHandler mPrintDocument.PrintPage, AddressOf NewBong_PrintPage
        ' The document name falls back to a fixed label when the setup has no list name.
        If mSetupPrinting.PickingListName <> String.Empty Then
            mPrintDocument.DocumentName = mSetupPrinting.PickingListName
        Else
            mPrintDocument.DocumentName = "Plukkliste"
        End If 'Satt fra 2.0.15.345
        ' sort must come first because mSorting is used for every ticket. LinesToPrint must run
        ' before any diff is computed, because it raises PickingListCount on deleted lines.
        sort()
        LinesToPrint()

        ' A fresh diff map per run. Once a line's diff is stored, later tickets and total copies
        ' in the same run reuse it.
        mLineDiffs = New Dictionary(Of OrderLine, Decimal)

        For Each kvp As KeyValuePair(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine)) In mLinesToPrint
            Select Case kvp.Key
                Case DRANEVEX.MainGroupPickingListPrinterType.CashPrinter
                    ' For the cash printer the lines are sorted before the OPOS check, so both
                    ' branches print the same list.
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    ' An active OPOS device replaces the Windows cash printer for this ticket. The
                    ' text is built and sent directly, without the PrintDocument.
                    If OposPrinter.IsActive Then
                        If CheckChanged() Then
                            NewBong_OPOS(OposPrinter.Printer)
                            TelreTor("Cashprinter OPOS", mCurrentLines)
                        End If
                    Else
                        If mSetup.CashPrinter <> String.Empty Then
                            mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                        Else
                            ' Clears any name left from an earlier ticket in this loop, since the
                            ' same PrintDocument is reused for every key.
                            mPrintDocument.PrinterSettings.PrinterName = Nothing
                        End If
                        If CheckChanged() Then
                            mPrintDocument.Print()
                            ' The log entry is written after printing so it includes the diffs the
                            ' PrintPage handler stored.
                            TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                        End If
                    End If

                Case DRANEVEX.MainGroupPickingListPrinterType.PickingListPrinter
                    If mSetup.PickingListPrinter <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.PickingListPrinter
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                    End If

                Case DRANEVEX.MainGroupPickingListPrinterType.ExtraPrinter1
                    If mSetup.ExtraPrinter1 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter1
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                    End If

                Case DRANEVEX.MainGroupPickingListPrinterType.ExtraPrinter2
                    If mSetup.ExtraPrinter2 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter2
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                    End If

                Case DRANEVEX.MainGroupPickingListPrinterType.ExtraPrinter3
                    If mSetup.ExtraPrinter3 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter3
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                    End If

                Case DRANEVEX.MainGroupPickingListPrinterType.ExtraPrinter4
                    If mSetup.ExtraPrinter4 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter4
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                    End If

                Case DRANEVEX.MainGroupPickingListPrinterType.ExtraPrinter5
                    If mSetup.ExtraPrinter5 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter5
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                    End If

                Case DRANEVEX.MainGroupPickingListPrinterType.ExtraPrinter6
                    If mSetup.ExtraPrinter6 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter6
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    mCurrentLines = kvp.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(String.Format("{0} ({1})", kvp.Key.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
                    End If

                ' Lines mapped to NoPrint are grouped but never printed. They are also left out of
                ' the total copies and of the other-printers section.
                Case DRANEVEX.MainGroupPickingListPrinterType.NoPrint

            End Select
        Next

        ' Total copies are made only when at least one of the four total-print slots is above 1.
        ' They combine every key except NoPrint and ExtraPrinter3 into one list, sorted with the
        ' same keys.
        If mSetupPrinting.PickingListTotalPrint1 > 1 OrElse mSetupPrinting.PickingListTotalPrint2 > 1 OrElse mSetupPrinting.PickingListTotalPrint3 > 1 OrElse mSetupPrinting.PickingListTotalPrint4 > 1 Then
            Dim AllLinesToTotalPrint As New SmartList(Of OrderLine)
            For Each kvp As KeyValuePair(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine)) In mLinesToPrint
                If kvp.Key <> MainGroupPickingListPrinterType.NoPrint AndAlso kvp.Key <> MainGroupPickingListPrinterType.ExtraPrinter3 Then
                    For Each ol As OrderLine In kvp.Value
                        AllLinesToTotalPrint.Add(ol)
                    Next
                End If
            Next
            If AllLinesToTotalPrint.Count > 0 Then
                mCurrentLines = AllLinesToTotalPrint.GetSortedList(mSorting)
                ' The per-printer tickets have already brought PickingListCount up to Count, so
                ' the check reads the stored diffs. Each of the four slots then prints its own
                ' copy of the same list.
                If CheckChangeFromLineDiffs() Then
                    TotalPrint(mSetupPrinting.PickingListTotalPrint1)
                    TotalPrint(mSetupPrinting.PickingListTotalPrint2)
                    TotalPrint(mSetupPrinting.PickingListTotalPrint3)
                    TotalPrint(mSetupPrinting.PickingListTotalPrint4)
                End If
            End If
        End If
        ' Deleted lines had their cancellation added to PickingListCount in LinesToPrint. Clearing
        ' them before saving stops the next run from adding their Count a second time.
        mOrder.DeletedPickedLines.Clear()
        mOrder.Save()
    End Sub

    ''' <summary>
    ''' Prints one total copy to the printer chosen by an OrderDocumentPrinter setting. Values of 1
    ''' or below are ignored, which lets Print call it for all four slots. The cash printer goes
    ''' through OPOS when a device is active. Every other choice sets PrinterName from Setup and
    ''' reuses the PrintDocument, so mCurrentLines and mLineDiffs must already hold the combined
    ''' lines and their diffs.
    ''' </summary>
    Private Sub TotalPrint(ByVal printer As OrderDocumentPrinter)
        If printer > 1 Then
            If printer = OrderDocumentPrinter.CashPrinter AndAlso OposPrinter.IsActive Then
                NewBong_OPOS(OposPrinter.Printer)
                TelreTor("Cashprinter OPOS", mCurrentLines)
                Exit Sub
            End If
            ' This enum also offers destinations the per-printer tickets do not use, the main
            ' Printer and the LabelPrinter.
            Select Case printer
                Case OrderDocumentPrinter.CashPrinter
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                Case OrderDocumentPrinter.PickingListPrinter
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.PickingListPrinter
                Case OrderDocumentPrinter.Printer
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                Case OrderDocumentPrinter.ExtraPrinter1
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter1
                Case OrderDocumentPrinter.ExtraPrinter2
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter2
                Case OrderDocumentPrinter.ExtraPrinter3
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter3
                Case OrderDocumentPrinter.LabelPrinter
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.LabelPrinter
                Case OrderDocumentPrinter.ExtraPrinter4
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter4
                Case OrderDocumentPrinter.ExtraPrinter5
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter5
                Case OrderDocumentPrinter.ExtraPrinter6
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter6
            End Select

            mPrintDocument.Print()
            TelreTor(String.Format("{0} ({1})", printer.ToString(), mPrintDocument.PrinterSettings.PrinterName), mCurrentLines)
        End If
    End Sub

    ''' <summary>
    ''' Writes a log entry listing what a ticket contained, headed by the printer label in
    ''' asterisks. Lines with a stored diff log that diff before the article number and description.
    ''' Other lines log Count and put PickingListCount in brackets, e.g. Count 2 and
    ''' PickingListCount 2 end with "(2)". Any error while building or writing the entry is
    ''' swallowed, so logging never stops printing.
    ''' </summary>
    Private Sub TelreTor(ByVal printer As String, ByVal lines As List(Of OrderLine))
        Try
            Dim s As New System.Text.StringBuilder
            s.AppendLine(String.Format("* {0} *", printer))
            For Each ol As OrderLine In lines
                If mLineDiffs.ContainsKey(ol) Then
                    s.AppendLine(String.Format("{0} {1} {2}", mLineDiffs(ol), ol.ArticleNo, ol.Description))
                Else
                    s.AppendLine(String.Format("{0} {1} {2} ({3})", ol.Count, ol.ArticleNo, ol.Description, ol.PickingListCount))
                End If
            Next

            Log.WriteLog(LogTypeEnum.PickingListPrinted, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, s.ToString, 0D, mOrder.SelviFenGroup.ID, True, Nothing)

        Catch ex As Exception

        End Try
    End Sub

#Region " Printing "

    ''' <summary>
    ''' Brukes til utskrift på vanlig printer PickingListLineSize>=16 innebærer stor utskrift for navn(er)/linjer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub NewBong_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim ctr As New StringFormat
        ctr.Alignment = StringAlignment.Center
        ctr.FormatFlags = StringFormatFlags.NoWrap
        Dim rgt As New StringFormat
        rgt.Alignment = StringAlignment.Far
        rgt.FormatFlags = StringFormatFlags.NoWrap
        Dim NormalFont As New Font("Arial", 10, FontStyle.Regular)
        Dim MediumFont As New Font("Arial", 12, FontStyle.Bold)
        ' The line font size comes from PickingListLineSize. Per-line info text uses 80 % of it,
        ' e.g. 20 gives 16.
        Dim LineFont As New Font("Arial", mSetupPrinting.PickingListLineSize, FontStyle.Bold)
        Dim sLineFont As New Font("Arial", mSetupPrinting.PickingListLineSize * 0.8, FontStyle.Regular)
        Dim OrderIDFont As New Font("Arial", 50, FontStyle.Regular)

        Dim YPos As Integer = 0
        Dim XPos As Integer = 0
        ' Everything is drawn into a fixed width of 280 units from the left edge. YPos is the
        ' running vertical cursor, advanced by each element's height.
        Dim XBreadth As Integer = 280
        Dim lastGroup As Integer = 0 'Kun brukt når PickingListFullBongOnChange og vareskift
        Dim odrIDRect As Rectangle

        ' Counts pages after BeginPrint reset it to 0; the order info blocks below print only on
        ' page 1.
        mPageCount += 1
        'NAVN
        e.Graphics.DrawString(mSetup.Name, NormalFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, NormalFont.Height), ctr)
        YPos += NormalFont.Height
        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
        YPos += 1
        'KLOKKESLETT&ORDRENUMMER
        e.Graphics.DrawString("Kl.", NormalFont, Brushes.Black, 0, YPos + 3)
        e.Graphics.DrawString(Now.ToShortTimeString, MediumFont, Brushes.Black, 50, YPos)

        'SELGER
        'PRINT TO SEPARATE LINES
        If mSetupPrinting.LastTwoOrderIdBold Then
            ' The last two characters of the order ID are shown large at the right. The default
            ' measurement includes padding that GenericTypographic leaves out, so shifting the box
            ' right by half the difference puts the glyphs flush with the right edge. Example:
            ' widths 90 and 80 place the box at 280 - 90 + 5 = 195.
            Dim testIdSizeF As SizeF = e.Graphics.MeasureString(Right(mOrder.ID, 2), OrderIDFont, XBreadth)
            Dim testIdSizeFCompensated As SizeF = e.Graphics.MeasureString(Right(mOrder.ID, 2), OrderIDFont, XBreadth, StringFormat.GenericTypographic)
            odrIDRect = New Rectangle(XBreadth - testIdSizeF.Width + (testIdSizeF.Width - testIdSizeFCompensated.Width) / 2, YPos, testIdSizeF.Width, testIdSizeF.Height)
            e.Graphics.DrawString(Right(mOrder.ID, 2), OrderIDFont, Brushes.Black, odrIDRect)
            YPos += MediumFont.GetHeight(e.Graphics)

            e.Graphics.DrawString("Selger:", NormalFont, Brushes.Black, 0, YPos + 3)
            ' Seller name and full order number are clipped to the space left of the large ID box,
            ' so they cannot run into it.
            e.Graphics.DrawString(Me.Order.Employee.Name, MediumFont, Brushes.Black, New Rectangle(50, YPos, odrIDRect.Left - 50, MediumFont.GetHeight(e.Graphics)))
            YPos += MediumFont.GetHeight(e.Graphics)


            e.Graphics.DrawString("O.nr: ", NormalFont, Brushes.Black, 0, YPos + 3)
            e.Graphics.DrawString(mOrder.ID, MediumFont, Brushes.Black, New Rectangle(50, YPos, odrIDRect.Left - 50, MediumFont.GetHeight(e.Graphics)))
            ' The cursor jumps to the bottom of the large ID, which is taller than the lines
            ' beside it.
            YPos = odrIDRect.Bottom
            If Me.Order.OrderType = OrderType.Cash Then
                e.Graphics.DrawString("Ordren er betalt: " & Me.Order.Amount.ToString("n"), MediumFont, Brushes.Black, 50, YPos)
                YPos += MediumFont.GetHeight(e.Graphics)
            End If
            'MERKET
            If Not String.IsNullOrWhiteSpace(Me.Order.Reference) Then
                e.Graphics.DrawString("Merket:", NormalFont, Brushes.Black, 0, YPos + 5)
                e.Graphics.DrawString(Me.Order.Reference, LineFont, Brushes.Black, 50, YPos)
                YPos += LineFont.GetHeight(e.Graphics)
            End If

            'PRINT TO SAME LINE
        Else
            ' Inline layout: the order number is measured and drawn ending at the right edge. Its
            ' label is right-aligned into the space between x 100 and the number.
            Dim testIdSizeF As SizeF = e.Graphics.MeasureString(mOrder.ID, MediumFont)
            Dim testIdSizeWidth As Single = testIdSizeF.Width
            e.Graphics.DrawString("O.nr: ", NormalFont, Brushes.Black, New Rectangle(100, YPos + 3, XBreadth - 100 - testIdSizeWidth, NormalFont.GetHeight(e.Graphics)), rgt)
            e.Graphics.DrawString(mOrder.ID, MediumFont, Brushes.Black, XBreadth - testIdSizeWidth, YPos)
            YPos += MediumFont.GetHeight(e.Graphics)

            e.Graphics.DrawString("Selger:", NormalFont, Brushes.Black, 0, YPos + 3)
            e.Graphics.DrawString(Me.Order.Employee.Name, MediumFont, Brushes.Black, 50, YPos)
            YPos += MediumFont.Height
            If Me.Order.OrderType = OrderType.Cash Then
                e.Graphics.DrawString("Ordren er betalt: " & Me.Order.Amount.ToString("n"), MediumFont, Brushes.Black, 50, YPos)
                YPos += MediumFont.Height
            End If
            'MERKET
            If Not String.IsNullOrWhiteSpace(Me.Order.Reference) Then
                e.Graphics.DrawString("Merket:", NormalFont, Brushes.Black, 0, YPos + 5)
                e.Graphics.DrawString(Me.Order.Reference, LineFont, Brushes.Black, 50, YPos)
                YPos += LineFont.Height
            End If
        End If
        ' Keeps the separator below the large ID. odrIDRect stays empty when the ID is drawn
        ' inline, so the check does nothing then.
        If Not odrIDRect.IsEmpty AndAlso YPos < odrIDRect.Bottom Then YPos = odrIDRect.Bottom
        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
        YPos += 1
        'BONG-HEADING
        If mChangedOrder Then
            e.Graphics.DrawString("** ENDRING **", LineFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, LineFont.Height), ctr)

        Else
            e.Graphics.DrawString(mSetupPrinting.PickingListName, NormalFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, MediumFont.Height), ctr)
        End If
        YPos += LineFont.Height
        'AlternativeTax
        If mOrder.AlternativeTax Then
            e.Graphics.DrawString(mSetup.ReducedVatName, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, MediumFont.GetHeight(e.Graphics)), ctr)
            YPos += MediumFont.GetHeight(e.Graphics)
        End If
        'LEVERINGSDATO
        If mOrder.DeliveryDate IsNot Nothing Then
            ' The label is centred vertically against the taller date by offsetting it half the
            ' height difference between the two fonts.
            e.Graphics.DrawString("Lev.dt:", NormalFont, Brushes.Black, 0, YPos + (MediumFont.GetHeight(e.Graphics) - NormalFont.GetHeight(e.Graphics)) / 2)
            e.Graphics.DrawString(PELLANOR.Tools.FormatDateTime(mOrder.DeliveryDate.Value, Now), MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, MediumFont.GetHeight(e.Graphics)), ctr)
            YPos += MediumFont.GetHeight(e.Graphics)
        End If

        ' The shipping method is shown only when one is set, that is when its ID is above 0.
        If mOrder.ShippingMethod.ID > 0 Then
            e.Graphics.DrawString(mOrder.ShippingMethod.Name, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, MediumFont.GetHeight(e.Graphics)), ctr)
            YPos += MediumFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
        YPos += 1 'BONG-HEADING SLUTT

        'INFOTEKST PÅ LABELPRINTER
        If mPageCount = 1 AndAlso mOrder.Info <> String.Empty Then
            Dim infoSizeF As SizeF = e.Graphics.MeasureString(mOrder.Info, MediumFont, XBreadth - 40) 'Justert med 40 piksler slik at teksten er litt smalere enn en bong
            e.Graphics.DrawString(mOrder.Info, MediumFont, Brushes.Black, New RectangleF(New Point(20, YPos), infoSizeF))
            YPos += infoSizeF.Height
            YPos += 5
        End If

        'Plukkliste INFOTEKST PÅ LABELPRINTER
        If mPageCount = 1 AndAlso mOrder.PLInfo <> String.Empty Then
            Dim infoSizeF As SizeF = e.Graphics.MeasureString(mOrder.PLInfo, MediumFont, XBreadth - 40) 'Justert med 40 piksler slik at teksten er litt smalere enn en bong
            e.Graphics.DrawString(mOrder.PLInfo, MediumFont, Brushes.Black, New RectangleF(New Point(20, YPos), infoSizeF))
            YPos += infoSizeF.Height
            YPos += 5
        End If

        'TAR UT VAREN FØRST HVIS PICKINGLISTFULLBONGONCHANGE & MENYENDRING
        If mSetupPrinting.PickingListFullBongOnChange AndAlso mChangedOrder Then
            For Each o As OrderLine In mCurrentLines
                If Not mOrder.DeletedPickedLines.Contains(o) Then 'Ikke skriv ut artikkler som er kansellert
                    Select Case mSetupPrinting.PickingListGroup
                        Case PickingListGroupEnum.ByGroup
                            ' A heading is drawn whenever the group ID changes from the previous
                            ' line, which relies on the grouping keys placed first by sort.
                            ' lastGroup starts at 0, so the first line gets a heading unless its
                            ' group ID is 0.
                            If lastGroup <> o.Article.MainGroup.ID Then
                                lastGroup = o.Article.MainGroup.ID
                                'Gruppeoverskrift trenger vanligvis ikke å være så stor at den gir stor utskrift
                                e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                                YPos += 1
                                e.Graphics.DrawString(o.Article.MainGroup.Name, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XPos + 150, MediumFont.Height))
                                YPos += MediumFont.GetHeight(e.Graphics)
                            End If

                        Case PickingListGroupEnum.ByRule
                            If lastGroup <> o.OrderLineRule.ID Then
                                lastGroup = o.OrderLineRule.ID
                                'Gruppeoverskrift trenger vanligvis ikke å være så stor at den gir stor utskrift
                                e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                                YPos += 1
                                e.Graphics.DrawString(o.OrderLineRule.Name, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XPos + 150, MediumFont.Height))
                                YPos += MediumFont.GetHeight(e.Graphics)
                            End If

                    End Select

                    ' Quantities of two or more digits use the smaller medium font, moved down 5
                    ' units, so they fit the 30-unit column before the description.
                    If o.Count > 9 OrElse o.Count < -9 Then
                        e.Graphics.DrawString(o.Count.ToString("0.#"), MediumFont, Brushes.Black, 0, YPos + 5)
                    Else
                        e.Graphics.DrawString(o.Count.ToString("0.#"), LineFont, Brushes.Black, 0, YPos)
                    End If

                    Dim priceWidth As Single = 0
                    ' With prices shown, the price is right-aligned at the edge and the
                    ' description's wrap width shrinks by the price width.
                    If mSetupPrinting.PickingListSpecifyPrice Then
                        Dim sizeF As SizeF = e.Graphics.MeasureString(o.Price.ToString("0.00"), LineFont)
                        priceWidth = sizeF.Width
                        e.Graphics.DrawString(o.Price.ToString("0.00"), LineFont, Brushes.Black, XBreadth - priceWidth, YPos)
                    End If

                    ' The description wraps between the quantity column and the price, and YPos
                    ' advances by the measured wrapped height.
                    Dim tmpSize As SizeF = e.Graphics.MeasureString(o.Description, LineFont, XBreadth - 30 - priceWidth)

                    e.Graphics.DrawString(o.Description, LineFont, Brushes.Black, New RectangleF(30, YPos, tmpSize.Width, tmpSize.Height))
                    YPos += tmpSize.Height

                    If o.Info <> String.Empty Then
                        Dim infoSizeF As SizeF = e.Graphics.MeasureString(o.Info, sLineFont, XBreadth - 40) 'Justert med 40 piksler slik at teksten er litt smalere enn en bong
                        e.Graphics.DrawString(o.Info, sLineFont, Brushes.Black, New RectangleF(New Point(20, YPos), infoSizeF))
                        YPos += infoSizeF.Height
                    End If
                    'Vareinfo til Plukkliste
                    If o.PLInfo <> String.Empty Then
                        Dim infoSizeF As SizeF = e.Graphics.MeasureString(o.PLInfo, sLineFont, XBreadth - 40) 'Justert med 40 piksler slik at teksten er litt smalere enn en bong
                        e.Graphics.DrawString(o.PLInfo, sLineFont, Brushes.Black, New RectangleF(New Point(20, YPos), infoSizeF))
                        YPos += infoSizeF.Height
                    End If
                End If
            Next
            YPos += LineFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
            YPos += 1
            ' Reset so the changed-lines section below starts its own headings.
            lastGroup = 0
        End If

        If mChangedOrder Then
            ' On change tickets the changed lines use the regular weight of the line font, setting
            ' them apart from the bold full listing above.
            LineFont = New Font(LineFont, FontStyle.Regular)
        End If

        For Each o As OrderLine In mCurrentLines
            ' The first ticket that draws a line fixes its diff. PickingListCount is set to Count
            ' right below, so recomputing the diff later would give 0. The total copies and
            ' TelreTor rely on this stored value.
            If Not mLineDiffs.ContainsKey(o) Then
                mLineDiffs(o) = o.Count - o.PickingListCount
            End If
            ' Lines with no change are skipped entirely. Setting PickingListCount to Count records
            ' the line as printed, so the next run prints only later changes.
            If mLineDiffs(o) <> 0 Then
                o.PickingListCount = o.Count
                Select Case mSetupPrinting.PickingListGroup
                    Case PickingListGroupEnum.ByGroup
                        If lastGroup <> o.Article.MainGroup.ID Then
                            lastGroup = o.Article.MainGroup.ID
                            'Gruppeoverskrift trenger vanligvis ikke å være så stor at den gir stor utskrift
                            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                            YPos += 1
                            e.Graphics.DrawString(o.Article.MainGroup.Name, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XPos + 150, MediumFont.Height))
                            YPos += MediumFont.GetHeight(e.Graphics)
                        End If

                    Case PickingListGroupEnum.ByRule
                        If lastGroup <> o.OrderLineRule.ID Then
                            lastGroup = o.OrderLineRule.ID
                            'Gruppeoverskrift trenger vanligvis ikke å være så stor at den gir stor utskrift
                            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                            YPos += 1
                            e.Graphics.DrawString(o.OrderLineRule.Name, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XPos + 150, MediumFont.Height))
                            YPos += MediumFont.GetHeight(e.Graphics)
                        End If

                End Select

                ' Change tickets show signed quantities in a wider column. "+0.#;-0.#;" prints 2
                ' as +2 and -1.5 as -1.5, and 0 as an empty string. Otherwise "0.#" prints 2.5 as
                ' 2.5 and 3 as 3.
                Dim numFormat As String = "0.#"
                Dim XOrderAdd As Integer = 30 '30 som standardstart når antall vises (30-40)
                If mChangedOrder Then
                    numFormat = "+0.#;-0.#;"
                    XOrderAdd = 40
                End If

                ' The smaller font is chosen from the absolute diff, so both 12 and -12 are drawn
                ' smaller.
                If Math.Abs(mLineDiffs(o)) > 9 Then
                    e.Graphics.DrawString(mLineDiffs(o).ToString(numFormat), MediumFont, Brushes.Black, 0, YPos + 5)
                Else
                    e.Graphics.DrawString(mLineDiffs(o).ToString(numFormat), LineFont, Brushes.Black, 0, YPos)
                End If

                Dim priceWidth As Single = 0
                If mSetupPrinting.PickingListSpecifyPrice Then
                    Dim sizeF As SizeF = e.Graphics.MeasureString(o.Price.ToString("0.00"), LineFont)
                    priceWidth = sizeF.Width
                    e.Graphics.DrawString(o.Price.ToString("0.00"), LineFont, Brushes.Black, XBreadth - priceWidth, YPos)
                End If
                Dim tmpSize As SizeF = e.Graphics.MeasureString(o.Description, LineFont, XBreadth - XOrderAdd - priceWidth)

                e.Graphics.DrawString(o.Description, LineFont, Brushes.Black, New RectangleF(XOrderAdd, YPos, tmpSize.Width, tmpSize.Height))
                YPos += tmpSize.Height

                If o.Info <> String.Empty Then
                    Dim infoSizeF As SizeF = e.Graphics.MeasureString(o.Info, sLineFont, XBreadth - 40) 'Justert med 40 piksler slik at teksten er litt smalere enn en bong
                    e.Graphics.DrawString(o.Info, sLineFont, Brushes.Black, New RectangleF(New Point(20, YPos), infoSizeF))
                    YPos += infoSizeF.Height
                End If
                'Vareinfo til Plukkliste
                If o.PLInfo <> String.Empty Then
                    Dim infoSizeF As SizeF = e.Graphics.MeasureString(o.PLInfo, sLineFont, XBreadth - 40) 'Justert med 40 piksler slik at teksten er litt smalere enn en bong
                    e.Graphics.DrawString(o.PLInfo, sLineFont, Brushes.Black, New RectangleF(New Point(20, YPos), infoSizeF))
                    YPos += infoSizeF.Height
                End If

            End If
        Next

        ' Layout above 0 adds a section listing lines that belong to other printers. A line
        ' qualifies when the layout equals IncludeOthers, or when its rule or main group is in
        ' ExistingGroups. ExistingGroups is filled only for layouts above 2, from the groups or
        ' rules on this ticket.
        If mSetupPrinting.PickingListLayout > 0 Then
            Dim ExistingGroups As New HashSet(Of Integer)
            'Finner ut hvilket grupper som eksisterer i utskriften (For Include others vises ingen grupper
            If mSetupPrinting.PickingListLayout > 2 Then
                If mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule Then
                    For Each ol As OrderLine In mCurrentLines
                        ExistingGroups.Add(ol.OrderLineRule.ID)
                    Next
                Else
                    For Each ol As OrderLine In mCurrentLines
                        ExistingGroups.Add(ol.Article.MainGroup.ID)
                    Next
                End If
            End If
            ' The section is skipped when this ticket's first line is in the ExtraPrinter3 list,
            ' which happens on the ExtraPrinter3 ticket itself. mCurrentLines is non-empty here,
            ' because a ticket prints only after a change was found among its lines.
            If Not (mLinesToPrint.ContainsKey(MainGroupPickingListPrinterType.ExtraPrinter3) AndAlso mLinesToPrint(MainGroupPickingListPrinterType.ExtraPrinter3).Contains(mCurrentLines(0))) Then
                'Hvis ikke ordren allerede er hentet på denne printeren (pickedcount tidligere eller samme gang)
                'Legger til vare-linjer på plukkpakkerbongstedet #3, men ikke noe vi allerede har satt opp til å være på en bong
                Dim addedHeadings As New Dictionary(Of MainGroupPickingListPrinterType, Boolean)
                ' ExtraPrinter3 and NoPrint lines are never listed, and lines already on this
                ' ticket are skipped by the Contains check.
                For Each key As MainGroupPickingListPrinterType In mLinesToPrint.Keys
                    If Not key = MainGroupPickingListPrinterType.ExtraPrinter3 AndAlso Not key = MainGroupPickingListPrinterType.NoPrint Then
                        lastGroup = 0
                        For Each o As OrderLine In mLinesToPrint(key)
                            If mSetupPrinting.PickingListLayout = PickingListLayout.IncludeOthers OrElse (mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule AndAlso ExistingGroups.Contains(o.OrderLineRule.ID)) OrElse (mSetupPrinting.PickingListGroup <> PickingListGroupEnum.ByRule AndAlso ExistingGroups.Contains(o.Article.MainGroup.ID)) Then
                                If Not mCurrentLines.Contains(o) Then
                                    ' A line from another printer gets its diff stored here if it
                                    ' has none yet. When its own ticket is drawn later in the run,
                                    ' this handler reuses that value.
                                    If Not mLineDiffs.ContainsKey(o) Then
                                        mLineDiffs(o) = o.Count - o.PickingListCount
                                    End If

                                    ' NoPrint serves as the key for the section banner, since
                                    ' NoPrint lines never reach this loop. The banner is drawn
                                    ' once, 25 units below the last content.
                                    If Not addedHeadings.ContainsKey(MainGroupPickingListPrinterType.NoPrint) Then
                                        addedHeadings(MainGroupPickingListPrinterType.NoPrint) = True
                                        YPos += 25
                                        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                                        YPos += 1
                                        If mSetupPrinting.PickingListLayout > 2 Then
                                            'Bytter ut NoPrint med tittel på oppsettet
                                            e.Graphics.DrawString("-=Samarbeid=-", MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, NormalFont.Height), ctr)
                                        Else
                                            e.Graphics.DrawString("Andre " & mSetupPrinting.PickingListName, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, NormalFont.Height), ctr)
                                        End If

                                        YPos += MediumFont.Height
                                    End If
                                    '2.0.9.313: Utskrift av navn på printer
                                    If Not addedHeadings.ContainsKey(key) Then
                                        addedHeadings(key) = True
                                        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                                        YPos += 1
                                        ' The printer key is turned into text through the enum's
                                        ' TypeDescriptor converter and drawn once per printer.
                                        e.Graphics.DrawString(ComponentModel.TypeDescriptor.GetConverter(GetType(MainGroupPickingListPrinterType)).ConvertToString([Enum].ToObject(GetType(MainGroupPickingListPrinterType), key)), MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, NormalFont.Height), ctr)
                                        YPos += MediumFont.Height
                                    End If

                                    Select Case mSetupPrinting.PickingListGroup
                                        Case PickingListGroupEnum.ByGroup
                                            If lastGroup <> o.Article.MainGroup.ID Then
                                                lastGroup = o.Article.MainGroup.ID
                                                e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                                                YPos += 1
                                                e.Graphics.DrawString(o.Article.MainGroup.Name, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XPos + 150, NormalFont.Height))
                                                YPos += MediumFont.Height
                                            End If
                                        Case PickingListGroupEnum.ByRule
                                            If lastGroup <> o.OrderLineRule.ID Then
                                                lastGroup = o.OrderLineRule.ID
                                                e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
                                                YPos += 1
                                                e.Graphics.DrawString(o.OrderLineRule.Name, MediumFont, Brushes.Black, New RectangleF(XPos, YPos, XPos + 150, NormalFont.Height))
                                                YPos += MediumFont.Height
                                            End If
                                    End Select

                                    ' Layouts of 4 and above show only headings. Below that, lines
                                    ' use the normal font 15 units in, with the unsigned "0.#"
                                    ' format, so a zero diff still prints as 0.
                                    If mSetupPrinting.PickingListLayout < 4 Then
                                        e.Graphics.DrawString(mLineDiffs(o).ToString("0.#"), NormalFont, Brushes.Black, 0, YPos)
                                        Dim priceWidth As Single = 0
                                        If mSetupPrinting.PickingListSpecifyPrice Then
                                            Dim sizeF As SizeF = e.Graphics.MeasureString(o.Price.ToString("0.00"), NormalFont)
                                            priceWidth = sizeF.Width
                                            e.Graphics.DrawString(o.Price.ToString("0.00"), NormalFont, Brushes.Black, XBreadth - priceWidth, YPos)
                                        End If

                                        Dim tmpSize As SizeF = e.Graphics.MeasureString(o.Description, NormalFont, XBreadth - 15 - priceWidth)

                                        e.Graphics.DrawString(o.Description, NormalFont, Brushes.Black, New RectangleF(15, YPos, tmpSize.Width, tmpSize.Height))
                                        YPos += tmpSize.Height
                                    End If

                                End If
                            End If

                        Next
                    End If
                Next
            End If
        End If

        ' Footer text from setup, with field codes replaced by ReplaceFieldCodes, wrapped to 240
        ' units.
        If Not mSetupPrinting.PickingListText = String.Empty Then
            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
            YPos += 1
            Dim s As String = ReplaceFieldCodes(mSetupPrinting.PickingListText)
            Dim sizeF As SizeF = e.Graphics.MeasureString(s, NormalFont, XBreadth - 40)
            e.Graphics.DrawString(s, NormalFont, Brushes.Black, New RectangleF(New Point(20, YPos), sizeF))
            YPos += sizeF.Height
        End If
        ' End marker in 6 pt text, centred over a rule drawn 5 units below the cursor.
        YPos += 20
        e.Graphics.DrawLine(Pens.Black, XPos, YPos + 5, XBreadth, YPos + 5)
        e.Graphics.DrawString("Slutt på bong", New Font("Arial", 6), Brushes.Black, New RectangleF(XPos, YPos, XBreadth, NormalFont.Height), ctr)
    End Sub

    ''' <summary>
    ''' Brukes til utskrift med OPOS utstyr
    ''' </summary>
    ''' <param name="p"></param>
    ''' <remarks></remarks>
    Private Sub NewBong_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)
        ' Builds the whole ticket as one string of OposPrinter control codes and text, and sends
        ' it to the receipt station in a single PrintNormal call. Content and order follow
        ' NewBong_PrintPage, with widths counted in characters from RecLineChars.
        Dim charCount As Integer = p.RecLineChars
        Dim tootall As String
        Dim toothin As String
        Dim maxLineLength As Integer
        Dim lastGroup As Integer = 0
        ' Line sizes above 18 use double-wide text, which halves the characters per line; a
        ' 42-character printer gives 21. Otherwise line text is double-high at full width.
        If mSetupPrinting.PickingListLineSize > 18 Then
            tootall = OposPrinter.SizeHighWide
            toothin = OposPrinter.SizeWide
            maxLineLength = charCount / 2
        Else
            tootall = OposPrinter.SizeHigh
            toothin = OposPrinter.SizeNormal
            maxLineLength = charCount
        End If

        Dim txt As New System.Text.StringBuilder
        txt.AppendLine(mSetup.Name)
        txt.AppendLine(StrDup(charCount, "-"))
        ' When LastTwoOrderIdBold is set, the full order ID is followed by three spaces and its
        ' last two characters in tall text.
        txt.AppendLine(OposPrinter.MakeLine("Kl.    " & OposPrinter.SizeHigh & Now.ToShortTimeString(), Nothing, OposPrinter.SizeNormal & "O.nr: " & If(mSetupPrinting.LastTwoOrderIdBold, mOrder.ID & Space(3) & OposPrinter.SizeHigh & Right(mOrder.ID, 2), OposPrinter.SizeHigh & mOrder.ID)))
        txt.Append(OposPrinter.Reset & "Selger ")
        txt.AppendLine(OposPrinter.SizeHigh & Me.Order.Employee.Name)
        If Me.Order.OrderType = OrderType.Cash Then
            txt.AppendLine(OposPrinter.AlignC & "Ordren er betalt: " & Me.Order.Amount.ToString("n"))
        Else
            txt.AppendLine()
        End If

        ' The reference line is printed even when the reference is empty.
        txt.Append(OposPrinter.Reset & "Merket ")
        txt.AppendLine(OposPrinter.SizeHigh & Me.Order.Reference)
        txt.AppendLine(OposPrinter.SizeNormal & StrDup(charCount, "-"))
        txt.Append(OposPrinter.AlignC)
        If mChangedOrder Then
            txt.AppendLine(OposPrinter.SizeHighWide & "** ENDRING **")
        Else
            txt.AppendLine(mSetupPrinting.PickingListName)
        End If
        If mOrder.AlternativeTax Then
            txt.AppendLine(OposPrinter.SizeHigh & mSetup.ReducedVatName)
        End If
        If mOrder.DeliveryDate IsNot Nothing Then
            txt.Append(OposPrinter.SizeNormal & "Lev.dt: ")
            txt.AppendLine(OposPrinter.SizeHigh & PELLANOR.Tools.FormatDateTime(mOrder.DeliveryDate.Value, Now))
        End If

        If mOrder.ShippingMethod.ID > 0 Then txt.AppendLine(OposPrinter.SizeHigh & mOrder.ShippingMethod.Name)
        txt.Append(OposPrinter.Reset)

        If mOrder.Info <> String.Empty Then
            txt.AppendLine()
            txt.AppendLine(mOrder.Info)
        End If

        If mOrder.PLInfo <> String.Empty Then
            txt.AppendLine()
            txt.AppendLine(mOrder.PLInfo)
        End If

        If (mSetupPrinting.PickingListFullBongOnChange AndAlso mChangedOrder) Then
            For Each o As OrderLine In mCurrentLines
                If Not mOrder.DeletedPickedLines.Contains(o) Then
                    Select Case mSetupPrinting.PickingListGroup
                        Case PickingListGroupEnum.ByGroup
                            If lastGroup <> o.Article.MainGroup.ID Then
                                lastGroup = o.Article.MainGroup.ID
                                txt.AppendLine(OposPrinter.SizeNormal)
                                txt.AppendLine(OposPrinter.Bold & o.Article.MainGroup.Name & OposPrinter.Reset)
                            End If
                        Case PickingListGroupEnum.ByRule
                            If lastGroup <> o.OrderLineRule.ID Then
                                lastGroup = o.OrderLineRule.ID
                                txt.AppendLine(OposPrinter.SizeNormal)
                                txt.AppendLine(OposPrinter.Bold & o.OrderLineRule.Name & OposPrinter.Reset)
                            End If
                    End Select

                    ' The count is padded on the left to three characters plus a space, e.g. " 12
                    ' ", so descriptions line up.
                    Dim lineCount As String = o.Count.ToString("0.#").PadLeft(3) & " "
                    Dim price As String = Nothing
                    Dim max As Integer
                    txt.Append(tootall & lineCount)

                    ' With prices, an 11-character field (a space plus ten) is reserved at the end
                    ' of the line. With 42 characters per line and a 4-character count, the
                    ' description gets 42 - 4 - 11 = 27.
                    If mSetupPrinting.PickingListSpecifyPrice Then
                        price = " " & o.Price.ToString("0.00").PadLeft(10)
                        max = maxLineLength - lineCount.Length - price.Length
                        txt.Append(o.Description.PadRight(max).Substring(0, max))
                        txt.AppendLine(price)
                    Else
                        max = maxLineLength - lineCount.Length
                        ' PadRight then Substring makes the first chunk exactly max characters,
                        ' filling short descriptions with spaces.
                        txt.AppendLine(o.Description.PadRight(max).Substring(0, max))
                    End If

                    ' The rest of the description continues in chunks of max characters, indented
                    ' by the count width. Example: with max 20, a 45-character description prints
                    ' characters 0-19, then 20-39, then 40-44.
                    For i As Integer = max To o.Description.Length Step max
                        If i + max > o.Description.Length Then
                            txt.AppendLine(tootall & Space(lineCount.Length) & o.Description.Substring(i))
                        Else
                            txt.AppendLine(tootall & Space(lineCount.Length) & o.Description.Substring(i, max))
                        End If
                    Next

                    If o.Info <> String.Empty Then
                        txt.AppendLine(toothin & o.Info)
                    End If
                    'Vareinfo til Plukkliste
                    If o.PLInfo <> String.Empty Then
                        txt.AppendLine(toothin & o.PLInfo)
                    End If
                End If
            Next

            txt.AppendLine(StrDup(charCount, "-"))
            lastGroup = 0
        End If
        ' "+0;-0;" prints signed whole numbers and an empty string for 0. "0" prints unsigned
        ' whole numbers, so fractional quantities are rounded in both formats.
        Dim lineDiffFormat As String = "0"
        If mChangedOrder Then
            lineDiffFormat = "+0;-0;"
        End If

        For Each o As OrderLine In mCurrentLines
            ' Here the diff is recomputed on every call instead of being read from mLineDiffs. A
            ' line whose PickingListCount already equals Count gets 0 and is left out.
            mLineDiffs(o) = o.Count - o.PickingListCount
            If mLineDiffs(o) <> 0 Then
                o.PickingListCount = o.Count

                Select Case mSetupPrinting.PickingListGroup
                    Case PickingListGroupEnum.ByGroup
                        If lastGroup <> o.Article.MainGroup.ID Then
                            lastGroup = o.Article.MainGroup.ID
                            txt.AppendLine(OposPrinter.SizeNormal)
                            txt.AppendLine(OposPrinter.Bold & o.Article.MainGroup.Name & OposPrinter.Reset)
                        End If
                    Case PickingListGroupEnum.ByRule
                        If lastGroup <> o.OrderLineRule.ID Then
                            lastGroup = o.OrderLineRule.ID
                            txt.AppendLine(OposPrinter.SizeNormal)
                            txt.AppendLine(OposPrinter.Bold & o.OrderLineRule.Name & OposPrinter.Reset)
                        End If
                End Select

                Dim lineCount As String = mLineDiffs(o).ToString(lineDiffFormat).PadLeft(3) & " "
                Dim price As String = Nothing
                Dim max As Integer
                txt.Append(tootall & lineCount)

                If mSetupPrinting.PickingListSpecifyPrice Then
                    price = " " & o.Price.ToString("0.00").PadLeft(10)
                    max = maxLineLength - lineCount.Length - price.Length
                    txt.Append(o.Description.PadRight(max).Substring(0, max))
                    txt.AppendLine(price)
                Else
                    max = maxLineLength - lineCount.Length
                    txt.AppendLine(o.Description.PadRight(max).Substring(0, max))
                End If

                For i As Integer = max To o.Description.Length Step max
                    If i + max > o.Description.Length Then
                        txt.AppendLine(tootall & Space(lineCount.Length) & o.Description.Substring(i))
                    Else
                        txt.AppendLine(tootall & Space(lineCount.Length) & o.Description.Substring(i, max))
                    End If
                Next

                If o.Info <> String.Empty Then
                    txt.AppendLine(toothin & o.Info)
                End If
                'Vareinfo til Plukkliste
                If o.PLInfo <> String.Empty Then
                    txt.AppendLine(toothin & o.PLInfo)
                End If
            End If
        Next

        ' Same other-printers section as the drawn ticket, in text form. The banner always reads
        ' "Andre" plus the list name, whatever the layout.
        If mSetupPrinting.PickingListLayout > 0 Then
            Dim ExistingGroups As New HashSet(Of Integer)
            'Finner ut hvilket grupper som eksisterer i utskriften (For Include others vises ingen grupper
            If mSetupPrinting.PickingListLayout > 2 Then
                If mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule Then
                    For Each ol As OrderLine In mCurrentLines
                        ExistingGroups.Add(ol.OrderLineRule.ID)
                    Next
                Else
                    For Each ol As OrderLine In mCurrentLines
                        ExistingGroups.Add(ol.Article.MainGroup.ID)
                    Next
                End If
            End If
            If Not (mLinesToPrint.ContainsKey(MainGroupPickingListPrinterType.ExtraPrinter3) AndAlso mLinesToPrint(MainGroupPickingListPrinterType.ExtraPrinter3).Contains(mCurrentLines(0))) Then
                'Hvis ikke ordren allerede er hentet på denne printeren (pickedcount tidligere eller samme gang)
                'Legger til vare-linjer på plukkpakkerbongstedet #3, men ikke noe vi allerede har satt opp til å være på en bong
                Dim addedHeadings As New Dictionary(Of MainGroupPickingListPrinterType, Boolean)
                For Each key As MainGroupPickingListPrinterType In mLinesToPrint.Keys
                    If Not key = MainGroupPickingListPrinterType.ExtraPrinter3 AndAlso Not key = MainGroupPickingListPrinterType.NoPrint Then
                        lastGroup = 0
                        For Each o As OrderLine In mLinesToPrint(key)
                            If mSetupPrinting.PickingListLayout = PickingListLayout.IncludeOthers OrElse (mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule AndAlso ExistingGroups.Contains(o.OrderLineRule.ID)) OrElse (mSetupPrinting.PickingListGroup <> PickingListGroupEnum.ByRule AndAlso ExistingGroups.Contains(o.Article.MainGroup.ID)) Then
                                If Not mCurrentLines.Contains(o) Then
                                    If Not mLineDiffs.ContainsKey(o) Then
                                        mLineDiffs(o) = o.Count - o.PickingListCount
                                    End If

                                    If Not addedHeadings.ContainsKey(MainGroupPickingListPrinterType.NoPrint) Then
                                        addedHeadings(MainGroupPickingListPrinterType.NoPrint) = True
                                        txt.AppendLine()
                                        txt.AppendLine(OposPrinter.Reset & StrDup(charCount, "-"))
                                        txt.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & "Andre " & mSetupPrinting.PickingListName)
                                        txt.Append(OposPrinter.Reset)
                                    End If
                                    '2.0.9.313: Utskrift av navn på printer
                                    If Not addedHeadings.ContainsKey(key) Then
                                        addedHeadings(key) = True
                                        txt.AppendLine()
                                        txt.AppendLine(OposPrinter.SizeHigh & "->" & ComponentModel.TypeDescriptor.GetConverter(GetType(MainGroupPickingListPrinterType)).ConvertToString([Enum].ToObject(GetType(MainGroupPickingListPrinterType), key)) & OposPrinter.SizeNormal)
                                    End If

                                    Select Case mSetupPrinting.PickingListGroup
                                        Case PickingListGroupEnum.ByGroup
                                            If lastGroup <> o.Article.MainGroup.ID Then
                                                lastGroup = o.Article.MainGroup.ID
                                                txt.AppendLine(OposPrinter.SizeNormal)
                                                txt.AppendLine(OposPrinter.Bold & o.Article.MainGroup.Name)
                                                txt.Append(OposPrinter.Reset)
                                            End If

                                        Case PickingListGroupEnum.ByRule
                                            If lastGroup <> o.OrderLineRule.ID Then
                                                lastGroup = o.OrderLineRule.ID
                                                txt.AppendLine(OposPrinter.SizeNormal)
                                                txt.AppendLine(OposPrinter.Bold & o.OrderLineRule.Name)
                                                txt.Append(OposPrinter.Reset)
                                            End If
                                    End Select

                                    If mSetupPrinting.PickingListLayout < 4 Then
                                        'lineCount might need to be corrected with other strings
                                        Dim lineCount As String = mLineDiffs(o).ToString("0.#").PadLeft(3) & " "
                                        Dim price As String = Nothing
                                        Dim max As Integer
                                        txt.Append(tootall & lineCount)
                                        If mSetupPrinting.PickingListSpecifyPrice Then
                                            price = " " & o.Price.ToString("0.00").PadLeft(10)
                                            max = maxLineLength - lineCount.Length - price.Length
                                            txt.Append(o.Description.PadRight(max).Substring(0, max))
                                            txt.AppendLine(price)
                                        Else
                                            max = maxLineLength - lineCount.Length
                                            txt.AppendLine(o.Description.PadRight(max).Substring(0, max))
                                        End If

                                        For i As Integer = max To o.Description.Length Step max
                                            If i + max > o.Description.Length Then
                                                txt.AppendLine(tootall & Space(lineCount.Length) & o.Description.Substring(i))
                                            Else
                                                txt.AppendLine(tootall & Space(lineCount.Length) & o.Description.Substring(i, max))
                                            End If
                                        Next
                                    End If

                                End If
                            End If

                        Next
                    End If
                Next
            End If
        End If

        If Not mSetupPrinting.PickingListText = String.Empty Then
            txt.AppendLine()
            Dim s As String = ReplaceFieldCodes(mSetupPrinting.PickingListText)
            txt.AppendLine(s)
        End If
        ' A closing dotted rule follows a reset, then FeedCut ends the receipt.
        txt.AppendLine(OposPrinter.Reset & StrDup(charCount, "."))
        txt.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, txt.ToString)
    End Sub

    ''' <summary>
    ''' Hooked through Handles on the WithEvents field, so it runs for every document assigned to
    ''' mPrintDocument, message documents included.
    ''' </summary>
    Private Sub mPrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles mPrintDocument.BeginPrint
        mPageCount = 0 'Resetter sideteller
    End Sub

#End Region

#Region " Printing Message "

    ''' <summary>
    ''' Draws a message ticket: shop name, time, order number, seller and reference, a "** MELDING
    ''' **" banner, then the message wrapped to 240 units. Fonts and positions are fixed, and
    ''' nothing is read from mSetupPrinting.
    ''' </summary>
    Private Sub Message_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim ctr As New StringFormat
        ctr.Alignment = StringAlignment.Center
        ctr.FormatFlags = StringFormatFlags.NoWrap
        Dim NormalFont As New Font("Arial", 10, FontStyle.Regular)
        Dim MediumFont As New Font("Arial", 12, FontStyle.Bold)
        Dim LineFont As New Font("Arial", 20, FontStyle.Bold)

        Dim YPos As Integer = 0
        Dim XPos As Integer = 0
        Dim XBreadth As Integer = 280

        mPageCount += 1
        'NAVN
        e.Graphics.DrawString(mSetup.Name, NormalFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, NormalFont.Height), ctr)
        YPos += NormalFont.Height
        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
        YPos += 1
        'KLOKKESLETT
        e.Graphics.DrawString("Kl.", NormalFont, Brushes.Black, 0, YPos + 3)
        e.Graphics.DrawString(Now.ToShortTimeString, MediumFont, Brushes.Black, 50, YPos)

        'ORDRENUMMER
        e.Graphics.DrawString("O.nr:", NormalFont, Brushes.Black, 150, YPos + 3)
        e.Graphics.DrawString(mOrder.ID, MediumFont, Brushes.Black, 190, YPos)
        YPos += MediumFont.Height

        'SELGER
        e.Graphics.DrawString("Selger:", NormalFont, Brushes.Black, 0, YPos + 3)
        e.Graphics.DrawString(Me.Order.Employee.Name, MediumFont, Brushes.Black, 50, YPos)
        ' The seller line is followed by a gap of two medium-font heights before the reference.
        YPos += MediumFont.Height * 2

        'MERKET
        e.Graphics.DrawString("Merket:", NormalFont, Brushes.Black, 0, YPos + 5)
        e.Graphics.DrawString(Me.Order.Reference, LineFont, Brushes.Black, 50, YPos)
        YPos += LineFont.Height
        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
        YPos += 1
        'BONG-HEADING
        e.Graphics.DrawString("** MELDING **", LineFont, Brushes.Black, New RectangleF(XPos, YPos, XBreadth, LineFont.Height), ctr)
        YPos += LineFont.Height
        e.Graphics.DrawLine(Pens.Black, XPos, YPos, XBreadth, YPos)
        YPos += 10 'BONG-HEADING SLUTT
        Dim msgSizeF As SizeF = e.Graphics.MeasureString(mMessage, MediumFont, XBreadth - 40) 'Justert med 40 piksler slik at teksten er litt smalere enn en bong
        e.Graphics.DrawString(mMessage, MediumFont, Brushes.Black, New RectangleF(New Point(20, YPos), msgSizeF))
    End Sub

    ''' <summary>
    ''' Text counterpart of Message_PrintPage for the OPOS device. Size is reset after each tall
    ''' field so the next label prints at normal size, and the whole text goes out in one
    ''' PrintNormal call ending with FeedCut.
    ''' </summary>
    Private Sub Message_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)
        Dim charCount As Integer = p.RecLineChars

        Dim txt As New System.Text.StringBuilder

        txt.AppendLine(mSetup.Name)
        txt.AppendLine(StrDup(charCount, "-"))
        ' Date and time use the "g" short general pattern of the current culture.
        txt.Append(Now.ToString("g"))
        txt.Append(OposPrinter.AlignR)
        txt.Append("O.nr: ")
        txt.AppendLine(OposPrinter.SizeHigh & mOrder.ID)
        txt.Append(OposPrinter.Reset)

        txt.Append("Selger: ")
        txt.AppendLine(OposPrinter.SizeHigh & Me.Order.Employee.Name)
        txt.Append(OposPrinter.Reset)

        txt.Append("Merket: ")
        txt.AppendLine(OposPrinter.SizeHigh & Me.Order.Reference)
        txt.Append(OposPrinter.Reset)

        txt.AppendLine(StrDup(charCount, "-"))
        txt.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & "** MELDING **")
        txt.Append(OposPrinter.Reset)

        txt.AppendLine(StrDup(charCount, "-"))

        txt.AppendLine(OposPrinter.SizeHigh & mMessage)

        txt.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, txt.ToString)
    End Sub

#End Region

    ''' <summary>
    ''' Applies the PELLANOR field codes for the order first. Then every %D becomes the short
    ''' delivery date, or "&lt;Ikke angitt&gt;" when no date is set. %D holds no regular-expression
    ''' metacharacters, so the pattern matches it literally.
    ''' </summary>
    Private Function ReplaceFieldCodes(ByVal value As String) As String
        Dim result As String = PELLANOR.Tools.ReplaceFieldCodes(value, mOrder)

        If mOrder.DeliveryDate IsNot Nothing Then
            result = System.Text.RegularExpressions.Regex.Replace(result, "%D", mOrder.DeliveryDate.Value.ToShortDateString)
        Else
            result = System.Text.RegularExpressions.Regex.Replace(result, "%D", "<Ikke angitt>")
        End If
        Return result
    End Function

#End Region

End Class
