' Prints picking tickets for an order to the printers its lines are routed to, and prints
' free-text messages to those printers. Output goes either as pages through one reused
' PrintDocument or as tagged text on the active receipt printer. Print sorts the lines and buckets
' them by printer type. For each bucket it stores the lines in mCurrentLines, checks whether
' anything changed, and then triggers a render. The renderers read that shared state, record each
' printed line's difference in mLineDiffs, and raise PickingListCount to Count. Optional summary
' copies reuse those recorded differences, and the order is then saved so the next run prints only
' later changes.
Imports System.Drawing.Printing
Imports PELLANOR

''' <summary>
''' Instances serve either a full ticket run through Print or, inside the shared message methods, a
''' holder for the order and message text that the message handlers read.
''' </summary>
Public Class PrintPickingList

#Region "Private Members"

    Private mOrder As Order
    ''' <summary>
    ''' Sort keys passed to GetSortedList for every bucket and for the summary list; Nothing when
    ''' setup asks for neither grouping nor article-number sorting.
    ''' </summary>
    Private mSorting() As SmartList(Of OrderLine).SmartListSortDescriptor
    ''' <summary>
    ''' Loaded fresh by Print and by each message path; supplies the shop name, the reduced VAT name
    ''' and the printer name each printer type resolves to.
    ''' </summary>
    Private mSetup As Setup
    ''' <summary>
    ''' Printing options loaded only by Print: grouping, sorting, line font size, layout of other
    ''' printers' lines and summary targets. The message handlers do not read it.
    ''' </summary>
    Private mSetupPrinting As SetupPrinting
    ''' <summary>
    ''' Declared WithEvents so mPrintDocument_BeginPrint is attached to whichever document is
    ''' assigned here. PrintPage is attached separately with AddHandler, because ticket runs and
    ''' message runs use different page handlers.
    ''' </summary>
    Private WithEvents mPrintDocument As Printing.PrintDocument

    ''' <summary>
    ''' Order lines grouped by resolved printer type. LinesToPrint rebuilds it on each Print, and
    ''' the renderers read it again to list lines that belong to other printers.
    ''' </summary>
    Private mLinesToPrint As Dictionary(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine))
    ''' <summary>
    ''' Per line, the quantity difference shown on a ticket, taken as Count minus PickingListCount
    ''' when a renderer first meets the line. Summary copies and the log reuse it after
    ''' PickingListCount has already been raised to Count.
    ''' </summary>
    Private mLineDiffs As Dictionary(Of OrderLine, Decimal)
    ''' <summary>
    ''' Lines of the ticket now being rendered. The PrintPage handler cannot receive them as
    ''' arguments, so Print sets this field before each print call and the handlers read it.
    ''' </summary>
    Private mCurrentLines As List(Of OrderLine)
    Private mPageCount As Integer
    ''' <summary>
    ''' True when a line of the current ticket was printed before. It switches the header to the
    ''' change banner and quantities to signed differences. CheckChanged or CheckChangeFromLineDiffs
    ''' sets it before each render.
    ''' </summary>
    Private mChangedOrder As Boolean
    Private mPrinterType As MainGroupPickingListPrinterType
    ''' <summary>
    ''' Text drawn by the message handlers; only the shared message methods set it.
    ''' </summary>
    Private mMessage As String

#End Region

#Region "Constructor"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Passing True for Print runs the whole ticket run at once, including the final save of the
    ''' order.
    ''' </summary>
    Public Sub New(ByVal Order As Order, ByVal Print As Boolean)
        mOrder = Order
        If Print Then
            Me.Print()
        End If
    End Sub

#End Region

#Region "Properties"

    Public Property Order() As Order
        Get
            Return mOrder
        End Get
        Set(ByVal Value As Order)
            mOrder = Value
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds the sort keys from setup: two grouping keys (main group number then name, or rule
    ''' sort order then name), optionally followed by article number. Example: ByGroup with sorting
    ''' on gives MainGroupNo, MainGroup.Name, ArticleNo; no grouping and no sorting gives Nothing.
    ''' </summary>
    Private Sub sort()
        Dim srts As New List(Of SmartList(Of OrderLine).SmartListSortDescriptor)

        ' The renderers draw a heading each time the group or rule ID changes between lines.
        ' Headings only come out once per group when these grouping keys are in place.
        Select Case mSetupPrinting.PickingListGroup
            Case PickingListGroupEnum.ByGroup
                srts.Add(New SmartList(Of OrderLine).SmartListSortDescriptor("Article.MainGroup.MainGroupNo", ComponentModel.ListSortDirection.Ascending))
                srts.Add(New SmartList(Of OrderLine).SmartListSortDescriptor("Article.MainGroup.Name", ComponentModel.ListSortDirection.Ascending))
            Case PickingListGroupEnum.ByRule
                srts.Add(New SmartList(Of OrderLine).SmartListSortDescriptor("OrderLineRule.SortOrder", ComponentModel.ListSortDirection.Ascending))
                srts.Add(New SmartList(Of OrderLine).SmartListSortDescriptor("OrderLineRule.Name", ComponentModel.ListSortDirection.Ascending))
        End Select

        If mSetupPrinting.PickingListSort Then
            srts.Add(New SmartList(Of OrderLine).SmartListSortDescriptor("ArticleNo", ComponentModel.ListSortDirection.Ascending))
        End If

        If srts.Count > 0 Then
            mSorting = srts.ToArray
        Else
            mSorting = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Resolves each line's printer type and collects the lines under it. The main group's setting
    ''' is taken when the article says AsMainGroup, otherwise the article's own setting. A bucket is
    ''' created only when a line lands in it, so no bucket is ever empty.
    ''' </summary>
    Private Sub LinesToPrint()
        mLinesToPrint = New Dictionary(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine))
        Dim printerType As MainGroupPickingListPrinterType

        For Each line As OrderLine In mOrder.OrderLines
            If line.Article.PickingListPrinterType = ArticlePickingListPrinter.AsMainGroup Then
                printerType = line.Article.MainGroup.PickingListPrinterType
            Else
                ' The cast relies on the article enum's other members having the same numeric
                ' values as the matching main group members.
                printerType = CType(line.Article.PickingListPrinterType, MainGroupPickingListPrinterType)
            End If
            If Not mLinesToPrint.ContainsKey(printerType) Then mLinesToPrint.Add(printerType, New SmartList(Of OrderLine))
            mLinesToPrint(printerType).Add(line)
        Next

        'pga scanning av slettede linjer trikser man
        For Each line As OrderLine In mOrder.DeletedPickedLines
            ' Deleted lines that were never printed are skipped, since no earlier ticket has to be
            ' taken back.
            If line.PickingListCount <> 0 Then
                ' Raising PickingListCount by Count makes the later Count minus PickingListCount
                ' equal the negative of what was printed before. Example: Count 3 and
                ' PickingListCount 3 become 3 and 6, so the ticket shows -3. Print clears
                ' DeletedPickedLines at the end, so each deleted line is adjusted once.
                line.PickingListCount = line.Count + line.PickingListCount
                If line.Article.PickingListPrinterType = ArticlePickingListPrinter.AsMainGroup Then
                    printerType = line.Article.MainGroup.PickingListPrinterType
                Else
                    printerType = CType(line.Article.PickingListPrinterType, MainGroupPickingListPrinterType)
                End If
                If Not mLinesToPrint.ContainsKey(printerType) Then mLinesToPrint.Add(printerType, New SmartList(Of OrderLine))
                mLinesToPrint(printerType).Add(line)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Must run before the ticket is rendered, because rendering raises PickingListCount to Count.
    ''' Returns True when any line's count differs from what was last printed, and separately marks
    ''' a change when any line was printed before. Example: lines (Count 2, printed 0) and (Count 1,
    ''' printed 1) return True and mark a change. A single line (Count 2, printed 2) returns False,
    ''' and nothing is printed for that bucket.
    ''' </summary>
    Private Function CheckChanged() As Boolean
        mChangedOrder = False
        Dim result As Boolean = False
        For Each line As OrderLine In mCurrentLines
            If line.PickingListCount <> 0 Then mChangedOrder = True
            If line.PickingListCount <> line.Count Then result = True
        Next
        Return result
    End Function

    ''' <summary>
    ''' Used for summary copies. By then the bucket passes have raised PickingListCount to Count, so
    ''' it judges from the differences recorded in mLineDiffs instead. A difference unequal to Count
    ''' means the line had been printed earlier, which marks a change. Any non-zero difference means
    ''' there is something to print. Lines without an entry are ignored.
    ''' </summary>
    Private Function CheckChangeFromLineDiffs() As Boolean
        mChangedOrder = False
        Dim result As Boolean = False
        For Each line As OrderLine In mCurrentLines
            If mLineDiffs.ContainsKey(line) Then
                If mLineDiffs(line) <> line.Count Then mChangedOrder = True
                If mLineDiffs(line) <> 0 Then result = True
            End If
        Next
        Return result
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Prints one message to a single named printer. A blank name, or the shared cash printer name,
    ''' goes to the receipt printer when OPOS is active. Any other name must be a valid printer, or
    ''' a WarningException is raised. Every failure is logged with the message text and then
    ''' rethrown.
    ''' </summary>
    Public Shared Sub PrintMessage(Order As Order, message As String, printer As String)
        Try
            Dim ppl As New DRANEVEX.PrintPickingList
            ppl.Order = Order
            ppl.mMessage = message
            ' Both conditions must hold for the receipt path; with OPOS inactive, even a blank
            ' name or the shared cash printer name takes the document path below.
            If (String.IsNullOrWhiteSpace(printer) OrElse Setup.SharedCashPrinter = printer) AndAlso OposPrinter.IsActive Then
                ppl.mSetup = New Setup
                ppl.Message_OPOS(OposPrinter.Printer)
                Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, "Melding til OPOS skriver:" & vbCrLf & message, 0, Order.SelviFenGroup.ID, True, Nothing)
            Else
                ' A fresh document per message; assigning it to the WithEvents field also attaches
                ' the BeginPrint handler.
                ppl.mPrintDocument = New Printing.PrintDocument
                ppl.mPrintDocument.PrinterSettings.PrinterName = printer
                If Not ppl.mPrintDocument.PrinterSettings.IsValid Then Throw New ComponentModel.WarningException(printer & " er ikke en gyldig printer")
                ppl.mSetup = New Setup
                AddHandler ppl.mPrintDocument.PrintPage, AddressOf ppl.Message_PrintPage
                ppl.mPrintDocument.Print()
                Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, $"Melding til skriver {ppl.mPrintDocument.PrinterSettings.PrinterName}:{vbCrLf}{message}", 0, Order.SelviFenGroup.ID, True, Nothing)
                ppl.mPrintDocument.Dispose()
            End If
        Catch ex As Exception
            ' The log entry is written before rethrowing, so a failed message stays traceable even
            ' when the caller ignores the exception.
            Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, $"ERROR ved melding skriver:{vbCrLf}{ex.Message}{vbCrLf}Meldingen: {message}", 0, Order.SelviFenGroup.ID, True, Nothing)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sends a message to each printer that handles lines of the given rule when grouping by rule,
    ''' or of the given main group otherwise. An id of 0 selects every line. When a printer is
    ''' found, or id is -1, the four summary targets are added as well. Each target is validated
    ''' just before it prints, so one invalid printer stops all later ones.
    ''' </summary>
    Public Shared Sub PrintMessageToCorrectPrinters(Order As Order, message As String, id As Integer)
        Try
            ' A set, so each printer gets the message once even when several lines route to it.
            Dim pn As New HashSet(Of MainGroupPickingListPrinterType)
            Dim setup As New SetupPrinting
            Select Case setup.PickingListGroup
                Case PickingListGroupEnum.ByRule
                    For Each ln As OrderLine In Order.OrderLines
                        If ln.OrderLineRule.ID = id OrElse id = 0 Then
                            If ln.Article.PickingListPrinterType = ArticlePickingListPrinter.AsMainGroup Then
                                pn.Add(ln.Article.MainGroup.PickingListPrinterType)
                            Else
                                ' Adds the article's own setting through implicit enum conversion;
                                ' LinesToPrint uses the same numeric value.
                                pn.Add(ln.Article.PickingListPrinterType)
                            End If
                        End If
                    Next
                Case Else
                    For Each ln As OrderLine In Order.OrderLines
                        If ln.Article.MainGroup.ID = id OrElse id = 0 Then
                            If ln.Article.PickingListPrinterType = ArticlePickingListPrinter.AsMainGroup Then
                                pn.Add(ln.Article.MainGroup.PickingListPrinterType)
                            Else
                                pn.Add(ln.Article.PickingListPrinterType)
                            End If
                        End If
                    Next
            End Select
            ' Lines routed to NoPrint may have added it. Removing it before the count test keeps
            ' such lines alone from pulling in the summary printers.
            pn.Remove(MainGroupPickingListPrinterType.NoPrint)
            If pn.Count > 0 OrElse id = -1 Then 'kompatibilitet for tidliger versjoner av ePOS som ikke har id...
                ' Summary targets converted to the line printer enum; targets that are not set, or
                ' cannot be mapped, become NoPrint, which is removed again below.
                pn.Add(ConvertPrinterType(setup.PickingListTotalPrint1))
                pn.Add(ConvertPrinterType(setup.PickingListTotalPrint2))
                pn.Add(ConvertPrinterType(setup.PickingListTotalPrint3))
                pn.Add(ConvertPrinterType(setup.PickingListTotalPrint4))
                pn.Remove(MainGroupPickingListPrinterType.NoPrint)
            End If
            If pn.Count > 0 Then
                Dim ppl As New DRANEVEX.PrintPickingList
                ppl.Order = Order
                ppl.mMessage = message
                ppl.mPrintDocument = New Printing.PrintDocument
                ppl.mSetup = New Setup
                AddHandler ppl.mPrintDocument.PrintPage, AddressOf ppl.Message_PrintPage
                ' One document and handler serve every target; only the printer name changes
                ' between prints.
                For Each pt As MainGroupPickingListPrinterType In pn
                    Select Case pt
                        Case MainGroupPickingListPrinterType.CashPrinter
                            If OposPrinter.IsActive Then
                                ppl.mSetup = New Setup
                                ppl.Message_OPOS(OposPrinter.Printer)
                                Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, "Melding til involvert OPOS skriver:" & vbCrLf & message, 0, Order.SelviFenGroup.ID, True, Nothing)
                                ' The receipt printer has been served directly, so the document
                                ' print below is skipped for it.
                                Continue For
                            Else
                                ' Without an active receipt printer, the configured cash printer
                                ' gets the message through the document instead.
                                ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.CashPrinter
                            End If
                        Case MainGroupPickingListPrinterType.PickingListPrinter
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.PickingListPrinter
                        Case MainGroupPickingListPrinterType.ExtraPrinter1
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.ExtraPrinter1
                        Case MainGroupPickingListPrinterType.ExtraPrinter2
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.ExtraPrinter2
                        Case MainGroupPickingListPrinterType.ExtraPrinter3
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.ExtraPrinter3
                        Case MainGroupPickingListPrinterType.ExtraPrinter4
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.ExtraPrinter4
                        Case MainGroupPickingListPrinterType.ExtraPrinter5
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.ExtraPrinter5
                        Case MainGroupPickingListPrinterType.ExtraPrinter6
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.ExtraPrinter6
                        Case MainGroupPickingListPrinterType.Printer
                            ppl.mPrintDocument.PrinterSettings.PrinterName = ppl.mSetup.Printer
                    End Select
                    ' An invalid name raises a WarningException that ends the loop and is logged
                    ' and rethrown below, so printers later in the set get nothing.
                    If Not ppl.mPrintDocument.PrinterSettings.IsValid Then Throw New ComponentModel.WarningException(ppl.mPrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig printer")
                    ppl.mPrintDocument.Print()
                    Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, $"Melding til involvert skriver {ppl.mPrintDocument.PrinterSettings.PrinterName}:{vbCrLf}{message}", 0, Order.SelviFenGroup.ID, True, Nothing)
                Next
                ppl.mPrintDocument.Dispose()
            Else
                ' With no involved printer nothing is printed, but the attempt is still logged
                ' with the message.
                Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, $"Melding til involverte skrivere fant ingen involverte skrivere for ordren (Ingenting skrevet ut):{vbCrLf}{message}", 0, Order.SelviFenGroup.ID, True, Nothing)
            End If
        Catch ex As Exception
            Log.WriteLog(LogTypeEnum.PickingListMessagePrinted, My.Computer.Name, My.User.Name, Order.ID, Order.Employee.ID, Order.Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, $"ERROR ved melding til involverte skrivere:{vbCrLf}{ex.Message}{vbCrLf}Meldingen: {message}", 0, Order.SelviFenGroup.ID, True, Nothing)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Maps a document printer setting to the line printer enum. NoPrint, CashPrinter and
    ''' PickingListPrinter share numeric values and are cast directly. Printer is mapped by name.
    ''' ExtraPrinter1-3 sit one above their counterparts and ExtraPrinter4-6 two (past LabelPrinter),
    ''' so they are cast after subtracting 1 or 2. Any other value, such as LabelPrinter, falls through to NoPrint.
    ''' </summary>
    Private Shared Function ConvertPrinterType(value As OrderDocumentPrinter) As MainGroupPickingListPrinterType
        Select Case value
            Case OrderDocumentPrinter.NoPrint, OrderDocumentPrinter.CashPrinter, OrderDocumentPrinter.PickingListPrinter
                Return CType(value, MainGroupPickingListPrinterType)
            Case OrderDocumentPrinter.Printer
                Return MainGroupPickingListPrinterType.Printer
            Case OrderDocumentPrinter.ExtraPrinter1, OrderDocumentPrinter.ExtraPrinter2, OrderDocumentPrinter.ExtraPrinter3
                Return CType(value - 1, MainGroupPickingListPrinterType)
            Case OrderDocumentPrinter.ExtraPrinter4, OrderDocumentPrinter.ExtraPrinter5, OrderDocumentPrinter.ExtraPrinter6
                Return CType(value - 2, MainGroupPickingListPrinterType)
        End Select
        Return MainGroupPickingListPrinterType.NoPrint
    End Function

    ''' <summary>
    ''' Runs one full ticket run: loads setup, sorts and buckets the lines, prints one ticket per
    ''' bucket that has changes, then optional summary copies. Finally it clears the deleted lines
    ''' and saves the order so the raised PickingListCount values persist. All tickets share one
    ''' PrintDocument and PrintPage handler; only the printer name and mCurrentLines change between
    ''' them.
    ''' </summary>
    Public Sub Print()
        mSetupPrinting = New SetupPrinting()
        mSetup = New Setup
        mPrintDocument = New Printing.PrintDocument
        AddHandler mPrintDocument.PrintPage, New PrintPageEventHandler(AddressOf NewBong_PrintPage)
        If mSetupPrinting.PickingListName <> String.Empty Then
            mPrintDocument.DocumentName = mSetupPrinting.PickingListName
        Else
            mPrintDocument.DocumentName = "Plukkliste"
        End If
        ' Sort keys must exist before buckets are sorted. LinesToPrint also adjusts deleted lines,
        ' so it must run before any check or render reads PickingListCount.
        sort()
        LinesToPrint()

        ' Emptied per run: bucket renders fill it, and the summary pass and TelreTor read it.
        mLineDiffs = New Dictionary(Of OrderLine, Decimal)

        For Each item As KeyValuePair(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine)) In mLinesToPrint
            Select Case item.Key
                ' Lines routed to NoPrint get no ticket, and their PickingListCount stays
                ' unchanged.
                Case MainGroupPickingListPrinterType.NoPrint
                    'bare ikke print
                Case MainGroupPickingListPrinterType.CashPrinter
                    ' The receipt printer is used only while OPOS is active. Otherwise the
                    ' configured cash printer, or the default printer when none is configured,
                    ' prints a page.
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If OposPrinter.IsActive Then
                        ' A bucket without a changed line prints nothing and writes no log entry.
                        If CheckChanged() Then
                            NewBong_OPOS(OposPrinter.Printer)
                            TelreTor("Cashprinter OPOS", mCurrentLines)
                        End If
                    Else
                        If mSetup.CashPrinter <> String.Empty Then
                            mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                        Else
                            mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                        End If
                        If CheckChanged() Then
                            ' Printing raises PrintPage, and the handler renders mCurrentLines and
                            ' records their differences. TelreTor afterwards lists those recorded
                            ' differences.
                            mPrintDocument.Print()
                            TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                        End If
                    End If

                ' The remaining cases follow one pattern: choose the configured printer or the
                ' default, sort the bucket, and print only when CheckChanged finds a difference.
                Case MainGroupPickingListPrinterType.PickingListPrinter
                    If mSetup.PickingListPrinter <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.PickingListPrinter
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                    End If
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                    End If

                Case MainGroupPickingListPrinterType.ExtraPrinter1
                    If mSetup.ExtraPrinter1 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter1
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                    End If
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                    End If

                Case MainGroupPickingListPrinterType.ExtraPrinter2
                    If mSetup.ExtraPrinter2 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter2
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                    End If
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                    End If

                Case MainGroupPickingListPrinterType.ExtraPrinter3
                    If mSetup.ExtraPrinter3 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter3
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                    End If
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                    End If

                Case MainGroupPickingListPrinterType.ExtraPrinter4
                    If mSetup.ExtraPrinter4 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter4
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                    End If
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                    End If

                Case MainGroupPickingListPrinterType.ExtraPrinter5
                    If mSetup.ExtraPrinter5 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter5
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                    End If
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                    End If

                Case MainGroupPickingListPrinterType.ExtraPrinter6
                    If mSetup.ExtraPrinter6 <> String.Empty Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter6
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = Nothing  ' Default printer
                    End If
                    mCurrentLines = item.Value.GetSortedList(mSorting)
                    If CheckChanged() Then
                        mPrintDocument.Print()
                        TelreTor(item.Key.ToString & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
                    End If
            End Select
        Next


        ' Summary copies are made only when at least one of the four summary targets is set.
        If (mSetupPrinting.PickingListTotalPrint1 > OrderDocumentPrinter.NoPrint OrElse mSetupPrinting.PickingListTotalPrint2 > OrderDocumentPrinter.NoPrint OrElse mSetupPrinting.PickingListTotalPrint3 > OrderDocumentPrinter.NoPrint) OrElse mSetupPrinting.PickingListTotalPrint4 > OrderDocumentPrinter.NoPrint Then
            Dim linesPrinted As New SmartList(Of OrderLine)
            For Each item As KeyValuePair(Of MainGroupPickingListPrinterType, SmartList(Of OrderLine)) In mLinesToPrint
                ' Lines on ExtraPrinter3 or NoPrint are left out of the summary.
                If item.Key <> MainGroupPickingListPrinterType.NoPrint AndAlso item.Key <> MainGroupPickingListPrinterType.ExtraPrinter3 Then
                    For Each ol As OrderLine In item.Value
                        linesPrinted.Add(ol)
                    Next
                End If
            Next

            ' Nothing to summarize when every line went to NoPrint or ExtraPrinter3.
            If linesPrinted.Count > 0 Then
                ' mCurrentLines now holds every summarized line. The renderers' section for other
                ' printers therefore adds nothing, because each remaining bucket line is either
                ' here already or sits in an excluded bucket.
                mCurrentLines = linesPrinted.GetSortedList(mSorting)
                ' Every rendered line already has PickingListCount equal to Count, so the recorded
                ' differences decide instead. This also sets mChangedOrder for the summary header.
                If CheckChangeFromLineDiffs() Then
                    TotalPrint(mSetupPrinting.PickingListTotalPrint1)
                    TotalPrint(mSetupPrinting.PickingListTotalPrint2)
                    TotalPrint(mSetupPrinting.PickingListTotalPrint3)
                    TotalPrint(mSetupPrinting.PickingListTotalPrint4)
                End If
            End If
        End If
        ' Deleted lines were adjusted in LinesToPrint. Clearing them prevents a second adjustment
        ' on the next run, and saving stores the new PickingListCount values.
        Order.DeletedPickedLines.Clear()
        Order.Save()
    End Sub

    ''' <summary>
    ''' Prints one summary copy of mCurrentLines to the given target. NoPrint and lower values do
    ''' nothing. CashPrinter takes the receipt path while OPOS is active, as bucket tickets do.
    ''' Otherwise the configured name of the target is set on the shared document, and LabelPrinter
    ''' is accepted here too.
    ''' </summary>
    Private Sub TotalPrint(ByVal printer As OrderDocumentPrinter)
        If printer > OrderDocumentPrinter.NoPrint Then
            If printer = OrderDocumentPrinter.CashPrinter AndAlso OposPrinter.IsActive Then
                NewBong_OPOS(OposPrinter.Printer)
                TelreTor("Cashprinter OPOS", mCurrentLines)
            Else
                Select Case printer
                    Case OrderDocumentPrinter.CashPrinter : mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                    Case OrderDocumentPrinter.PickingListPrinter : mPrintDocument.PrinterSettings.PrinterName = mSetup.PickingListPrinter
                    Case OrderDocumentPrinter.Printer : mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                    Case OrderDocumentPrinter.ExtraPrinter1 : mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter1
                    Case OrderDocumentPrinter.ExtraPrinter2 : mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter2
                    Case OrderDocumentPrinter.ExtraPrinter3 : mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter3
                    Case OrderDocumentPrinter.LabelPrinter : mPrintDocument.PrinterSettings.PrinterName = mSetup.LabelPrinter
                    Case OrderDocumentPrinter.ExtraPrinter4 : mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter4
                    Case OrderDocumentPrinter.ExtraPrinter5 : mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter5
                    Case OrderDocumentPrinter.ExtraPrinter6 : mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter6
                End Select
                ' Each target is its own print job from the same document and handler, so
                ' BeginPrint resets the page count each time.
                mPrintDocument.Print()
                TelreTor(printer.ToString() & " (" & mPrintDocument.PrinterSettings.PrinterName & ")", mCurrentLines)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one log entry: the printer heading, then per line the printed difference when one was
    ''' recorded, or else the count with the last printed count in brackets. Errors while building
    ''' or writing the entry are swallowed, so a logging failure never interrupts the printing that
    ''' follows.
    ''' </summary>
    Private Sub TelreTor(ByVal printer As String, ByVal lines As List(Of OrderLine))
        Try
            Dim sb As New Text.StringBuilder
            sb.AppendLine("* " & printer & " *")
            For Each ln As OrderLine In lines
                If mLineDiffs.ContainsKey(ln) Then
                    sb.AppendLine(mLineDiffs(ln) & " " & ln.ArticleNo & " " & ln.Description)
                Else
                    sb.AppendLine(ln.Count & " " & ln.ArticleNo & " " & ln.Description & " (" & ln.PickingListCount & ")")
                End If
            Next
            Log.WriteLog(LogTypeEnum.PickingListPrinted, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, sb.ToString, 0, mOrder.SelviFenGroup.ID, True, Nothing)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Renders one ticket for mCurrentLines in a fixed 280-unit column starting at x 0. It draws
    ''' the header, an optional full copy of the order on changes, the changed lines with their
    ''' differences, lines of other printers, the setup text and an end marker. HasMorePages is
    ''' never set, so each ticket is one page. Rendering also records differences in mLineDiffs and
    ''' raises PickingListCount to Count for each printed line.
    ''' </summary>
    Private Sub NewBong_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim sfCenter As New System.Drawing.StringFormat
        sfCenter.Alignment = StringAlignment.Center
        sfCenter.FormatFlags = StringFormatFlags.NoWrap

        Dim sfRight As New System.Drawing.StringFormat
        sfRight.Alignment = System.Drawing.StringAlignment.Far
        sfRight.FormatFlags = StringFormatFlags.NoWrap

        Dim baseFont As New Font("Arial", 10, FontStyle.Regular)
        Dim normalFont As New Font("Arial", 12, FontStyle.Bold)
        ' Line text uses the size from setup, and line notes use 80 percent of it; e.g. size 15
        ' gives 12-point notes.
        Dim bigFont As New Font("Arial", mSetupPrinting.PickingListLineSize, FontStyle.Bold)
        Dim smallFont As New Font("Arial", CSng(mSetupPrinting.PickingListLineSize * 0.8), FontStyle.Regular)
        Dim hugeFont As New Font("Arial", 50, FontStyle.Regular)

        Dim y As Integer = 0
        Dim x As Integer = 0
        Dim width As Integer = 280
        Dim group As Integer

        Dim orderBoxHeight As Rectangle

        ' BeginPrint resets the count, so it is 1 on the first page of every job; order notes
        ' below print only then.
        mPageCount += 1


        e.Graphics.DrawString(mSetup.Name, baseFont, Brushes.Black, New RectangleF(x, y, width, baseFont.Height), sfCenter)
        y += baseFont.Height
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 1

        e.Graphics.DrawString("Kl.", baseFont, Brushes.Black, 0, y + 3)
        e.Graphics.DrawString(Now.ToShortTimeString, normalFont, Brushes.Black, 50, y)

        If mSetupPrinting.LastTwoOrderIdBold Then
            ' Right takes the last two characters of the order ID's text, e.g. 12345 gives 45,
            ' drawn in 50-point type at the right edge.
            Dim sizeBold As SizeF = e.Graphics.MeasureString(Right(mOrder.ID, 2), hugeFont, width)
            Dim sizeBoldNoOffset As SizeF = e.Graphics.MeasureString(Right(mOrder.ID, 2), hugeFont, width, StringFormat.GenericTypographic)
            ' The box starts at the column width minus the measured width, shifted right by half
            ' the padding that MeasureString adds over typographic measuring. The digits thus end
            ' near the right edge instead of being pushed left by that padding.
            orderBoxHeight = New Rectangle(width - sizeBold.Width + (sizeBold.Width - sizeBoldNoOffset.Width) / 2, y, sizeBold.Width, sizeBold.Height)
            e.Graphics.DrawString(Right(mOrder.ID, 2), hugeFont, Brushes.Black, orderBoxHeight)
            y += normalFont.GetHeight(e.Graphics)
            e.Graphics.DrawString("Selger:", baseFont, Brushes.Black, 0, y + 3)
            ' Seller and order number are clipped to the space left of the big digits so they
            ' never run under them.
            e.Graphics.DrawString(Order.Employee.Name, normalFont, Brushes.Black, New Rectangle(50, y, orderBoxHeight.Left - 50, normalFont.GetHeight(e.Graphics)))
            y += normalFont.GetHeight(e.Graphics)
            e.Graphics.DrawString("O.nr: ", baseFont, Brushes.Black, 0, y + 3)
            e.Graphics.DrawString(mOrder.ID, normalFont, Brushes.Black, New Rectangle(50, y, orderBoxHeight.Left - 50, normalFont.GetHeight(e.Graphics)))
            ' Continues below the big digits, which are taller than the two text rows beside them.
            y = orderBoxHeight.Bottom
            If Me.Order.OrderType = OrderType.Cash Then
                e.Graphics.DrawString("Ordren er betalt: " & Me.Order.Amount.ToString("n"), normalFont, Brushes.Black, 50, y)
                y += normalFont.GetHeight(e.Graphics)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Order.Reference) Then
                e.Graphics.DrawString("Merket:", baseFont, Brushes.Black, 0, y + 5)
                e.Graphics.DrawString(Me.Order.Reference, bigFont, Brushes.Black, 50, y)
                y += bigFont.GetHeight(e.Graphics)
            End If
        Else
            Dim orderNumberWidth As Single = e.Graphics.MeasureString(mOrder.ID, normalFont).Width
            ' The label is right-aligned in the space ending where the order number starts, so
            ' label and number sit together at the right.
            e.Graphics.DrawString("O.nr: ", baseFont, Brushes.Black, New Rectangle(100, y + 3, width - 100 - orderNumberWidth, baseFont.GetHeight(e.Graphics)), sfRight)
            e.Graphics.DrawString(mOrder.ID, normalFont, Brushes.Black, width - orderNumberWidth, y)
            y += normalFont.GetHeight(e.Graphics)
            e.Graphics.DrawString("Selger:", baseFont, Brushes.Black, 0, y + 3)
            e.Graphics.DrawString(Order.Employee.Name, normalFont, Brushes.Black, 50, y)
            y += normalFont.Height
            If Me.Order.OrderType = OrderType.Cash Then
                e.Graphics.DrawString("Ordren er betalt: " & Me.Order.Amount.ToString("n"), normalFont, Brushes.Black, 50, y)
                y += normalFont.Height
            End If

            If Not String.IsNullOrWhiteSpace(Me.Order.Reference) Then
                e.Graphics.DrawString("Merket:", baseFont, Brushes.Black, 0, y + 5)
                e.Graphics.DrawString(Me.Order.Reference, bigFont, Brushes.Black, 50, y)
                y += bigFont.Height
            End If
        End If

        ' Only the big-digit branch sets the box; there, later content never starts above the
        ' digits' bottom edge.
        If Not orderBoxHeight.IsEmpty Then
            If y < orderBoxHeight.Bottom Then y = orderBoxHeight.Bottom
        End If
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 1

        ' The banner relies on the check run just before this ticket was printed.
        If mChangedOrder Then
            e.Graphics.DrawString("** ENDRING **", bigFont, Brushes.Black, New RectangleF(x, y, width, bigFont.Height), sfCenter)
        Else
            e.Graphics.DrawString(mSetupPrinting.PickingListName, baseFont, Brushes.Black, New RectangleF(x, y, width, normalFont.Height), sfCenter)
        End If
        ' Always advances by the big font height, so the space under the title is the same with or
        ' without the change banner.
        y += bigFont.Height

        If mOrder.AlternativeTax Then
            e.Graphics.DrawString(mSetup.ReducedVatName, normalFont, Brushes.Black, New RectangleF(x, y, width, normalFont.GetHeight(e.Graphics)), sfCenter)
            y += normalFont.GetHeight(e.Graphics)
        End If


        If mOrder.DeliveryDate.HasValue Then
            ' The label is moved down by half the height difference between the two fonts, so it
            ' lines up with the larger date text.
            e.Graphics.DrawString("Lev.dt:", baseFont, Brushes.Black, 0, y + (normalFont.GetHeight(e.Graphics) - baseFont.GetHeight(e.Graphics)) / 2)
            e.Graphics.DrawString(PELLANOR.Tools.FormatDateTime(mOrder.DeliveryDate.Value, Now), normalFont, Brushes.Black, New RectangleF(x, y, width, normalFont.GetHeight(e.Graphics)), sfCenter)
            y += normalFont.GetHeight(e.Graphics)
        End If
        ' A shipping method counts as set only when its ID is above 0.
        If mOrder.ShippingMethod.ID > 0 Then
            e.Graphics.DrawString(mOrder.ShippingMethod.Name, normalFont, Brushes.Black, New RectangleF(x, y, width, normalFont.GetHeight(e.Graphics)), sfCenter)
            y += normalFont.GetHeight(e.Graphics)
        End If


        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 1

        ' Order notes wrap at 40 units less than the column and are indented 20.
        If mPageCount = 1 AndAlso Me.mOrder.Info <> String.Empty Then
            Dim size As SizeF = e.Graphics.MeasureString(mOrder.Info, normalFont, width - 40)
            e.Graphics.DrawString(mOrder.Info, normalFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
            y += size.Height
            y += 5
        End If

        If mPageCount = 1 AndAlso Me.mOrder.PLInfo <> String.Empty Then
            Dim size As SizeF = e.Graphics.MeasureString(mOrder.PLInfo, normalFont, width - 40)
            e.Graphics.DrawString(mOrder.PLInfo, normalFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
            y += size.Height
            y += 5
        End If

        ' With the full-ticket option, a changed order first lists every current line with its
        ' total count, then a separator; the changed lines follow below with their differences.
        If mSetupPrinting.PickingListFullBongOnChange AndAlso mChangedOrder Then
            For Each ln As OrderLine In mCurrentLines
                ' Deleted lines stay in the bucket so their negative difference prints below, but
                ' they are left out of this full copy.
                If Not mOrder.DeletedPickedLines.Contains(ln) Then
                    Select Case mSetupPrinting.PickingListGroup
                        Case PickingListGroupEnum.ByGroup
                            ' group starts at 0, so the first line gets a heading unless its ID is
                            ' 0; later headings appear each time the ID changes.
                            If group <> ln.Article.MainGroup.ID Then
                                group = ln.Article.MainGroup.ID
                                e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                                y += 1
                                e.Graphics.DrawString(ln.Article.MainGroup.Name, normalFont, Brushes.Black, New RectangleF(0, y, 0 + 150, normalFont.Height))
                                y += normalFont.GetHeight(e.Graphics)
                            End If
                        Case PickingListGroupEnum.ByRule
                            If group <> ln.OrderLineRule.ID Then
                                group = ln.OrderLineRule.ID
                                e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                                y += 1
                                e.Graphics.DrawString(ln.OrderLineRule.Name, normalFont, Brushes.Black, New RectangleF(0, y, 0 + 150, normalFont.Height))
                                y += normalFont.GetHeight(e.Graphics)
                            End If
                    End Select
                    ' Counts of two digits or more use the smaller font, moved down 5, to fit the
                    ' 30-unit quantity column; e.g. 12 uses normalFont, while 5 or 2.5 use the
                    ' line font.
                    If ln.Count > 9 OrElse ln.Count < -9 Then
                        e.Graphics.DrawString(ln.Count.ToString("0.#"), normalFont, Brushes.Black, 0, y + 5)
                    Else
                        e.Graphics.DrawString(ln.Count.ToString("0.#"), bigFont, Brushes.Black, 0, y)
                    End If

                    Dim priceWidth As Single = 0
                    If mSetupPrinting.PickingListSpecifyPrice Then
                        priceWidth = e.Graphics.MeasureString(ln.Price.ToString("0.00"), bigFont).Width
                        e.Graphics.DrawString(ln.Price.ToString("0.00"), bigFont, Brushes.Black, width - priceWidth, y)
                    End If

                    ' The description wraps within the column less the quantity margin and any
                    ' price width, and its measured height advances y.
                    Dim size As SizeF = e.Graphics.MeasureString(ln.Description, bigFont, width - 30 - priceWidth)
                    e.Graphics.DrawString(ln.Description, bigFont, Brushes.Black, New RectangleF(30, y, size.Width, size.Height))
                    y += size.Height

                    If ln.Info <> String.Empty Then
                        size = e.Graphics.MeasureString(ln.Info, smallFont, width - 40)
                        e.Graphics.DrawString(ln.Info, smallFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
                        y += size.Height
                    End If

                    If ln.PLInfo <> String.Empty Then
                        size = e.Graphics.MeasureString(ln.PLInfo, smallFont, width - 40)
                        e.Graphics.DrawString(ln.PLInfo, smallFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
                        y += size.Height
                    End If
                End If
            Next
            y += bigFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, x, y, width, y)
            y += 1
            ' Resets grouping so the change section starts with fresh headings.
            group = 0
        End If

        ' Only the sections below are affected; the full copy above kept the bold line font.
        If mChangedOrder Then bigFont = New Font(bigFont, FontStyle.Regular)

        For Each ln As OrderLine In mCurrentLines
            ' The difference is recorded once per run, so a summary copy of the same line later
            ' shows the same number even though PickingListCount has been raised by then.
            If Not mLineDiffs.ContainsKey(ln) Then
                mLineDiffs(ln) = ln.Count - ln.PickingListCount
            End If
            If mLineDiffs(ln) <> 0 Then
                ' Marks the line as printed at its current count; the next run's CheckChanged
                ' compares against this.
                ln.PickingListCount = ln.Count
                Select Case mSetupPrinting.PickingListGroup
                    Case PickingListGroupEnum.ByGroup
                        If group <> ln.Article.MainGroup.ID Then
                            group = ln.Article.MainGroup.ID
                            e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                            y += 1
                            e.Graphics.DrawString(ln.Article.MainGroup.Name, normalFont, Brushes.Black, New RectangleF(0, y, 0 + 150, normalFont.Height))
                            y += normalFont.GetHeight(e.Graphics)
                        End If
                    Case PickingListGroupEnum.ByRule
                        If group <> ln.OrderLineRule.ID Then
                            group = ln.OrderLineRule.ID
                            e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                            y += 1
                            e.Graphics.DrawString(ln.OrderLineRule.Name, normalFont, Brushes.Black, New RectangleF(0, y, 0 + 150, normalFont.Height))
                            y += normalFont.GetHeight(e.Graphics)
                        End If
                End Select

                Dim format As String = "0.#"
                Dim margin As Integer = 30
                If mChangedOrder Then
                    ' Signed format with an empty zero section: a difference of 2 prints +2 and -1
                    ' prints -1. The wider 40-unit margin leaves room for the sign.
                    format = "+0.#;-0.#;"
                    margin = 40
                End If
                ' Compares the absolute value, so a large decrease such as -12 also gets the
                ' smaller font.
                If Math.Abs(mLineDiffs(ln)) > 9 Then
                    e.Graphics.DrawString(mLineDiffs(ln).ToString(format), normalFont, Brushes.Black, 0, y + 5)
                Else
                    e.Graphics.DrawString(mLineDiffs(ln).ToString(format), bigFont, Brushes.Black, 0, y)
                End If

                Dim priceWidth As Single = 0
                If mSetupPrinting.PickingListSpecifyPrice Then
                    priceWidth = e.Graphics.MeasureString(ln.Price.ToString("0.00"), bigFont).Width
                    e.Graphics.DrawString(ln.Price.ToString("0.00"), bigFont, Brushes.Black, width - priceWidth, y)
                End If

                Dim size As SizeF = e.Graphics.MeasureString(ln.Description, bigFont, width - margin - priceWidth)
                e.Graphics.DrawString(ln.Description, bigFont, Brushes.Black, New RectangleF(margin, y, size.Width, size.Height))
                y += size.Height

                If ln.Info <> String.Empty Then
                    size = e.Graphics.MeasureString(ln.Info, smallFont, width - 40)
                    e.Graphics.DrawString(ln.Info, smallFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
                    y += size.Height
                End If

                If ln.PLInfo <> String.Empty Then
                    size = e.Graphics.MeasureString(ln.PLInfo, smallFont, width - 40)
                    e.Graphics.DrawString(ln.PLInfo, smallFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
                    y += size.Height
                End If
            End If
        Next

        ' Optionally lists lines that belong to other printers. IncludeOthers lists all of them
        ' under the "Andre" heading. Higher layouts list only lines whose group or rule also
        ' occurs on this ticket, under the cooperation heading. From IncludeSameGroupKitchen upward, only headings
        ' are drawn, without quantities.
        If mSetupPrinting.PickingListLayout > PickingListLayout.Standard Then
            Dim groupForLines As New HashSet(Of Integer)
            If mSetupPrinting.PickingListLayout > PickingListLayout.IncludeOthers Then
                If mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule Then
                    For Each ln As OrderLine In mCurrentLines
                        groupForLines.Add(ln.OrderLineRule.ID)
                    Next
                Else
                    For Each ln As OrderLine In mCurrentLines
                        groupForLines.Add(ln.Article.MainGroup.ID)
                    Next
                End If
            End If
            ' The section is left out when the first current line belongs to ExtraPrinter3.
            ' mCurrentLines has at least one line here, because buckets and the summary list are
            ' rendered only when they contain lines.
            If Not mLinesToPrint.ContainsKey(MainGroupPickingListPrinterType.ExtraPrinter3) OrElse Not mLinesToPrint(MainGroupPickingListPrinterType.ExtraPrinter3).Contains(mCurrentLines(0)) Then
                ' Tracks which headings were drawn: the NoPrint key stands for the section
                ' heading, and the other keys for each printer's own heading.
                Dim prt As New Dictionary(Of MainGroupPickingListPrinterType, Boolean)
                For Each mgp As MainGroupPickingListPrinterType In mLinesToPrint.Keys
                    ' Lines routed to ExtraPrinter3 or NoPrint are never listed as other printers'
                    ' lines.
                    If mgp <> MainGroupPickingListPrinterType.ExtraPrinter3 AndAlso mgp <> MainGroupPickingListPrinterType.NoPrint Then
                        group = 0
                        For Each ol As OrderLine In mLinesToPrint(mgp)
                            If mSetupPrinting.PickingListLayout = PickingListLayout.IncludeOthers OrElse (mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule AndAlso groupForLines.Contains(ol.OrderLineRule.ID)) _
                                OrElse (mSetupPrinting.PickingListGroup <> PickingListGroupEnum.ByRule AndAlso groupForLines.Contains(ol.Article.MainGroup.ID)) Then
                                If Not mCurrentLines.Contains(ol) Then
                                    ' For a bucket not yet printed this run, the difference comes
                                    ' from the untouched counts. PickingListCount is left alone,
                                    ' so that bucket still detects its change when its turn comes.
                                    If Not mLineDiffs.ContainsKey(ol) Then
                                        mLineDiffs(ol) = ol.Count - ol.PickingListCount
                                    End If
                                    ' The section heading is drawn just before the first listed
                                    ' line, so it never appears when no line qualifies.
                                    If Not prt.ContainsKey(MainGroupPickingListPrinterType.NoPrint) Then
                                        prt(MainGroupPickingListPrinterType.NoPrint) = True
                                        y += 25
                                        e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                                        y += 1
                                        If mSetupPrinting.PickingListLayout > PickingListLayout.IncludeOthers Then
                                            e.Graphics.DrawString("-=Samarbeid=-", normalFont, Brushes.Black, New RectangleF(0, y, 0 + width, baseFont.Height), sfCenter)
                                        Else
                                            e.Graphics.DrawString("Andre " & mSetupPrinting.PickingListName, normalFont, Brushes.Black, New RectangleF(0, y, 0 + width, baseFont.Height), sfCenter)
                                        End If
                                        y += normalFont.Height
                                    End If
                                    If Not prt.ContainsKey(mgp) Then
                                        prt(mgp) = True
                                        e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                                        y += 1
                                        ' The printer heading is the enum's TypeConverter text,
                                        ' which for a plain enum is the member name.
                                        e.Graphics.DrawString(System.ComponentModel.TypeDescriptor.GetConverter(GetType(MainGroupPickingListPrinterType)).ConvertToString(CType(mgp, MainGroupPickingListPrinterType)), normalFont, Brushes.Black, New RectangleF(0, y, 0 + width, baseFont.Height), sfCenter)
                                        y += normalFont.Height
                                    End If

                                    Select Case mSetupPrinting.PickingListGroup
                                        Case PickingListGroupEnum.ByGroup
                                            ' group was reset for each printer, so every printer's
                                            ' list starts its own headings.
                                            If group <> ol.Article.MainGroup.ID Then
                                                group = ol.Article.MainGroup.ID
                                                e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                                                y += 1
                                                e.Graphics.DrawString(ol.Article.MainGroup.Name, normalFont, Brushes.Black, New RectangleF(0, y, 0 + 150, baseFont.Height))
                                                y += normalFont.Height
                                            End If
                                        Case PickingListGroupEnum.ByRule
                                            If group <> ol.OrderLineRule.ID Then
                                                group = ol.OrderLineRule.ID
                                                e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
                                                y += 1
                                                e.Graphics.DrawString(ol.OrderLineRule.Name, normalFont, Brushes.Black, New RectangleF(0, y, 0 + 150, baseFont.Height))
                                                y += normalFont.Height
                                            End If
                                    End Select
                                    ' Quantities here use the unsigned format, so a line with no
                                    ' change shows 0.
                                    If mSetupPrinting.PickingListLayout < PickingListLayout.IncludeSameGroupKitchen Then
                                        e.Graphics.DrawString(mLineDiffs(ol).ToString("0.#"), baseFont, Brushes.Black, 0, y)

                                        Dim priceWidth As Single = 0
                                        If mSetupPrinting.PickingListSpecifyPrice Then
                                            priceWidth = e.Graphics.MeasureString(ol.Price.ToString("0.00"), baseFont).Width
                                            e.Graphics.DrawString(ol.Price.ToString("0.00"), baseFont, Brushes.Black, width - priceWidth, y)
                                        End If

                                        Dim size As SizeF = e.Graphics.MeasureString(ol.Description, baseFont, width - 15 - priceWidth)
                                        e.Graphics.DrawString(ol.Description, baseFont, Brushes.Black, New RectangleF(15, y, size.Width, size.Height))
                                        y += size.Height
                                    End If
                                End If
                            End If
                        Next

                    End If
                Next
            End If
        End If

        ' Setup text after field-code replacement, separated from the lines by a rule.
        If mSetupPrinting.PickingListText <> String.Empty Then
            e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
            y += 1
            Dim txt As String = ReplaceFieldCodes(mSetupPrinting.PickingListText)
            Dim size As SizeF = e.Graphics.MeasureString(txt, baseFont, width - 40)
            e.Graphics.DrawString(txt, baseFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
            y += size.Height
        End If

        ' The ticket ends with a rule and a 6-point end marker.
        y += 20
        e.Graphics.DrawLine(Pens.Black, x, y + 5, width, y + 5)
        e.Graphics.DrawString("Slutt på bong", New Font("Arial", 6), Brushes.Black, New RectangleF(x, y, width, baseFont.Height), sfCenter)
    End Sub

    ''' <summary>
    ''' Builds the same ticket as the page renderer as one string of OposPrinter tags and text, then
    ''' sends it to the receipt station. Widths are counted in characters from the printer's
    ''' RecLineChars. Like the page renderer, it records differences and raises PickingListCount to
    ''' Count for each printed line.
    ''' </summary>
    Private Sub NewBong_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)
        Dim RecLineChars As Integer = p.RecLineChars
        Dim sizeTag As String
        Dim charWidth As Integer
        Dim sizeTitleTag As String
        ' Line sizes above 18 print lines double-high and double-wide, which halves the characters
        ' per line; e.g. 42 characters per line leaves 21 for line text.
        If mSetupPrinting.PickingListLineSize > 18 Then
            sizeTag = OposPrinter.SizeHighWide
            sizeTitleTag = OposPrinter.SizeWide
            charWidth = RecLineChars / 2
        Else
            sizeTag = OposPrinter.SizeHigh
            sizeTitleTag = OposPrinter.SizeNormal
            charWidth = RecLineChars
        End If

        Dim sb As New Text.StringBuilder
        sb.AppendLine(mSetup.Name)
        sb.AppendLine(StrDup(RecLineChars, "-"))
        ' The time part and the order number part go to OposPrinter.MakeLine. With the
        ' last-two-digits option, those two characters follow the full number in high size.
        sb.AppendLine(OposPrinter.MakeLine("Kl.    " & OposPrinter.SizeHigh & Now.ToShortTimeString,
                                           Nothing,
                                           OposPrinter.SizeNormal & "O.nr: " & If(mSetupPrinting.LastTwoOrderIdBold, mOrder.ID & Space(3) & OposPrinter.SizeHigh & Right(mOrder.ID, 2), OposPrinter.SizeHigh & mOrder.ID)))
        sb.Append(OposPrinter.Reset)
        sb.Append("Selger ")
        sb.AppendLine(OposPrinter.SizeHigh & Me.Order.Employee.Name)
        If Me.Order.OrderType = OrderType.Cash Then
            sb.AppendLine(OposPrinter.AlignC & "Ordren er betalt: " & Me.Order.Amount.ToString("n"))
        Else
            sb.AppendLine()
        End If
        ' Unlike the page layout, the reference line is printed even when the reference is empty.
        sb.Append(OposPrinter.Reset & "Merket ")
        sb.AppendLine(OposPrinter.SizeHigh & Me.Order.Reference)
        sb.AppendLine(OposPrinter.SizeNormal & StrDup(RecLineChars, "-"))
        sb.Append(OposPrinter.AlignC)
        If mChangedOrder Then
            sb.AppendLine(OposPrinter.SizeHighWide & "** ENDRING **")
        Else
            sb.AppendLine(mSetupPrinting.PickingListName)
        End If
        If mOrder.AlternativeTax Then
            sb.AppendLine(OposPrinter.SizeHigh & mSetup.ReducedVatName)
        End If
        If mOrder.DeliveryDate.HasValue Then
            sb.Append(OposPrinter.SizeNormal & "Lev.dt: ")
            sb.AppendLine(OposPrinter.SizeHigh & PELLANOR.Tools.FormatDateTime(mOrder.DeliveryDate.Value, Now))
        End If
        If mOrder.ShippingMethod.ID > 0 Then
            sb.AppendLine(OposPrinter.SizeHigh & mOrder.ShippingMethod.Name)
        End If
        sb.Append(OposPrinter.Reset)
        If mOrder.Info <> String.Empty Then
            sb.AppendLine()
            sb.AppendLine(mOrder.Info)
        End If
        If mOrder.PLInfo <> String.Empty Then
            sb.AppendLine()
            sb.AppendLine(mOrder.PLInfo)
        End If
        ' Full copy on a changed order, as in the page layout, skipping lines deleted since the
        ' last print.
        If mSetupPrinting.PickingListFullBongOnChange AndAlso mChangedOrder Then
            Dim group As Integer
            For Each ln As OrderLine In mCurrentLines
                If Not mOrder.DeletedPickedLines.Contains(ln) Then
                    Select Case mSetupPrinting.PickingListGroup
                        Case PickingListGroupEnum.ByGroup
                            If group <> ln.Article.MainGroup.ID Then
                                group = ln.Article.MainGroup.ID
                                sb.AppendLine(OposPrinter.SizeNormal)
                                sb.AppendLine(OposPrinter.Bold & ln.Article.MainGroup.Name & OposPrinter.Reset)
                            End If
                        Case PickingListGroupEnum.ByRule
                            If group <> ln.OrderLineRule.ID Then
                                group = ln.OrderLineRule.ID
                                sb.AppendLine(OposPrinter.SizeNormal)
                                sb.AppendLine(OposPrinter.Bold & ln.OrderLineRule.Name & OposPrinter.Reset)
                            End If
                    End Select
                    ' The quantity is right-aligned in three characters plus a space; e.g. 2
                    ' becomes two spaces, 2, and a space.
                    Dim qty As String = ln.Count.ToString("0.#").PadLeft(3) & " "

                    Dim price As String = Nothing
                    Dim mlw As Integer
                    sb.Append(sizeTag & qty)
                    If mSetupPrinting.PickingListSpecifyPrice Then
                        ' With a price, the description gets what remains after the quantity and
                        ' the 11-character price; e.g. 21 columns give 21 - 4 - 11 = 6 characters.
                        price = " " & ln.Price.ToString("0.00").PadLeft(10)
                        mlw = charWidth - qty.Length - price.Length
                        ' PadRight followed by Substring keeps the first row exactly mlw wide, so
                        ' the price stays aligned at the right.
                        sb.Append(ln.Description.PadRight(mlw).Substring(0, mlw))
                        sb.AppendLine(price)
                    Else
                        mlw = charWidth - qty.Length
                        sb.AppendLine(ln.Description.PadRight(mlw).Substring(0, mlw))
                    End If
                    ' Continuation rows carry the rest of the description in mlw-sized pieces,
                    ' indented under the quantity. Example: 15 characters with mlw 6 print
                    ' characters 0-5 on the first row, then 6-11, then 12-14.
                    For i As Integer = mlw To ln.Description.Length Step mlw
                        If i + mlw > ln.Description.Length Then
                            sb.AppendLine(sizeTag & Space(qty.Length) & ln.Description.Substring(i))
                        Else
                            sb.AppendLine(sizeTag & Space(qty.Length) & ln.Description.Substring(i, mlw))
                        End If
                    Next

                    ' Line notes use the title size, one step below the line size.
                    If ln.Info <> String.Empty Then
                        sb.AppendLine(sizeTitleTag & ln.Info)
                    End If

                    If ln.PLInfo <> String.Empty Then
                        sb.AppendLine(sizeTitleTag & ln.PLInfo)
                    End If
                End If
            Next
            sb.AppendLine(StrDup(RecLineChars, "-"))
            group = 0
        End If

        ' Whole-number formats: an unchanged order shows the plain difference, a changed one a
        ' signed difference with an empty zero section, e.g. +2 or -1.
        Dim direction As String = "0"
        If mChangedOrder Then direction = "+0;-0;"
        Dim group2 As Integer
        For Each ln As OrderLine In mCurrentLines
            ' Unlike the page renderer, the difference is recomputed from the counts on every call
            ' instead of kept from an earlier ticket.
            mLineDiffs(ln) = ln.Count - ln.PickingListCount
            If mLineDiffs(ln) <> 0 Then
                ln.PickingListCount = ln.Count
                Select Case mSetupPrinting.PickingListGroup
                    Case PickingListGroupEnum.ByGroup
                        If group2 <> ln.Article.MainGroup.ID Then
                            group2 = ln.Article.MainGroup.ID
                            sb.AppendLine(OposPrinter.SizeNormal)
                            sb.AppendLine(OposPrinter.Bold & ln.Article.MainGroup.Name & OposPrinter.Reset)
                        End If
                    Case PickingListGroupEnum.ByRule
                        If group2 <> ln.OrderLineRule.ID Then
                            group2 = ln.OrderLineRule.ID
                            sb.AppendLine(OposPrinter.SizeNormal)
                            sb.AppendLine(OposPrinter.Bold & ln.OrderLineRule.Name & OposPrinter.Reset)
                        End If
                End Select
                Dim qty As String = mLineDiffs(ln).ToString(direction).PadLeft(3) & " "

                Dim price As String = Nothing
                Dim mlw As Integer
                sb.Append(sizeTag & qty)
                If mSetupPrinting.PickingListSpecifyPrice Then
                    price = " " & ln.Price.ToString("0.00").PadLeft(10)
                    mlw = charWidth - qty.Length - price.Length
                    sb.Append(ln.Description.PadRight(mlw).Substring(0, mlw))
                    sb.AppendLine(price)
                Else
                    mlw = charWidth - qty.Length
                    sb.AppendLine(ln.Description.PadRight(mlw).Substring(0, mlw))
                End If
                For i As Integer = mlw To ln.Description.Length Step mlw
                    If i + mlw > ln.Description.Length Then
                        sb.AppendLine(sizeTag & Space(qty.Length) & ln.Description.Substring(i))
                    Else
                        sb.AppendLine(sizeTag & Space(qty.Length) & ln.Description.Substring(i, mlw))
                    End If
                Next

                If ln.Info <> String.Empty Then
                    sb.AppendLine(sizeTitleTag & ln.Info)
                End If

                If ln.PLInfo <> String.Empty Then
                    sb.AppendLine(sizeTitleTag & ln.PLInfo)
                End If
            End If
        Next
        ' Other printers' lines follow the same selection rules as the page layout, but always
        ' under the "Andre" heading here.
        If mSetupPrinting.PickingListLayout > PickingListLayout.Standard Then
            Dim groupForLines As New HashSet(Of Integer)
            If mSetupPrinting.PickingListLayout > PickingListLayout.IncludeOthers Then
                If mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule Then
                    For Each ln As OrderLine In mCurrentLines
                        groupForLines.Add(ln.OrderLineRule.ID)
                    Next
                Else
                    For Each ln As OrderLine In mCurrentLines
                        groupForLines.Add(ln.Article.MainGroup.ID)
                    Next
                End If
            End If
            ' As in the page layout, ExtraPrinter3 tickets omit this section, judged by their
            ' first line.
            If Not mLinesToPrint.ContainsKey(MainGroupPickingListPrinterType.ExtraPrinter3) OrElse Not mLinesToPrint(MainGroupPickingListPrinterType.ExtraPrinter3).Contains(mCurrentLines(0)) Then
                Dim prt As New Dictionary(Of MainGroupPickingListPrinterType, Boolean)
                For Each mgp As MainGroupPickingListPrinterType In mLinesToPrint.Keys
                    If mgp <> MainGroupPickingListPrinterType.ExtraPrinter3 AndAlso mgp <> MainGroupPickingListPrinterType.NoPrint Then
                        group2 = 0
                        For Each ol As OrderLine In mLinesToPrint(mgp)
                            If mSetupPrinting.PickingListLayout = PickingListLayout.IncludeOthers OrElse (mSetupPrinting.PickingListGroup = PickingListGroupEnum.ByRule AndAlso groupForLines.Contains(ol.OrderLineRule.ID)) _
                                OrElse (mSetupPrinting.PickingListGroup <> PickingListGroupEnum.ByRule AndAlso groupForLines.Contains(ol.Article.MainGroup.ID)) Then
                                If Not mCurrentLines.Contains(ol) Then
                                    If Not mLineDiffs.ContainsKey(ol) Then
                                        mLineDiffs(ol) = ol.Count - ol.PickingListCount
                                    End If
                                    If Not prt.ContainsKey(MainGroupPickingListPrinterType.NoPrint) Then
                                        prt(MainGroupPickingListPrinterType.NoPrint) = True
                                        sb.AppendLine()
                                        sb.AppendLine(OposPrinter.Reset & StrDup(RecLineChars, "-"))
                                        sb.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & "Andre " & mSetupPrinting.PickingListName)
                                        sb.Append(OposPrinter.Reset)
                                    End If
                                    If Not prt.ContainsKey(mgp) Then
                                        prt(mgp) = True
                                        sb.AppendLine()
                                        ' Each printer heading is marked with an arrow and the
                                        ' enum's TypeConverter text.
                                        sb.AppendLine(OposPrinter.SizeHigh & "->" & System.ComponentModel.TypeDescriptor.GetConverter(GetType(MainGroupPickingListPrinterType)).ConvertToString(CType(mgp, MainGroupPickingListPrinterType)) & OposPrinter.SizeNormal)
                                    End If

                                    Select Case mSetupPrinting.PickingListGroup
                                        Case PickingListGroupEnum.ByGroup
                                            If group2 <> ol.Article.MainGroup.ID Then
                                                group2 = ol.Article.MainGroup.ID
                                                sb.AppendLine(OposPrinter.SizeNormal)
                                                sb.AppendLine(OposPrinter.Bold & ol.Article.MainGroup.Name)
                                                sb.Append(OposPrinter.Reset)
                                            End If
                                        Case PickingListGroupEnum.ByRule
                                            If group2 <> ol.OrderLineRule.ID Then
                                                group2 = ol.OrderLineRule.ID
                                                sb.AppendLine(OposPrinter.SizeNormal)
                                                sb.AppendLine(OposPrinter.Bold & ol.OrderLineRule.Name)
                                                sb.Append(OposPrinter.Reset)
                                            End If
                                    End Select
                                    If mSetupPrinting.PickingListLayout < PickingListLayout.IncludeSameGroupKitchen Then
                                        ' Unsigned whole-number and decimal format, so an
                                        ' unchanged line shows 0.
                                        Dim qty As String = mLineDiffs(ol).ToString("0.#").PadLeft(3) & " "

                                        Dim price As String = Nothing
                                        Dim mlw As Integer
                                        sb.Append(sizeTag & qty)
                                        If mSetupPrinting.PickingListSpecifyPrice Then
                                            price = " " & ol.Price.ToString("0.00").PadLeft(10)
                                            mlw = charWidth - qty.Length - price.Length
                                            sb.Append(ol.Description.PadRight(mlw).Substring(0, mlw))
                                            sb.AppendLine(price)
                                        Else
                                            mlw = charWidth - qty.Length
                                            sb.AppendLine(ol.Description.PadRight(mlw).Substring(0, mlw))
                                        End If
                                        For i As Integer = mlw To ol.Description.Length Step mlw
                                            If i + mlw > ol.Description.Length Then
                                                sb.AppendLine(sizeTag & Space(qty.Length) & ol.Description.Substring(i))
                                            Else
                                                sb.AppendLine(sizeTag & Space(qty.Length) & ol.Description.Substring(i, mlw))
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

        ' Field codes are replaced as in the page layout.
        If mSetupPrinting.PickingListText <> String.Empty Then
            sb.AppendLine()
            Dim txt As String = ReplaceFieldCodes(mSetupPrinting.PickingListText)
            sb.AppendLine(txt)
        End If

        ' A dotted line marks the end before the paper is fed and cut.
        sb.AppendLine(OposPrinter.Reset & StrDup(RecLineChars, "."))

        sb.Append(OposPrinter.FeedCut)

        ' One PrintNormal call sends the whole ticket, so the content is either passed to the
        ' printer in one piece or the call fails as a whole.
        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)
    End Sub

    ''' <summary>
    ''' Runs at the start of every print job, so page counting starts over for each ticket, summary
    ''' copy and message.
    ''' </summary>
    Private Sub mPrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles mPrintDocument.BeginPrint
        mPageCount = 0
    End Sub

    ''' <summary>
    ''' Draws a message slip: shop name, time, order number, seller, reference, a MELDING banner,
    ''' and the message wrapped at 40 units less than the 280 column and indented 20. It reads only
    ''' mSetup, mOrder and mMessage, so the message paths need not load printing setup.
    ''' </summary>
    Private Sub Message_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim sfCenter As New System.Drawing.StringFormat
        sfCenter.Alignment = StringAlignment.Center
        sfCenter.FormatFlags = StringFormatFlags.NoWrap

        Dim baseFont As New Font("Arial", 10, FontStyle.Regular)
        Dim normalFont As New Font("Arial", 12, FontStyle.Bold)
        Dim bigFont As New Font("Arial", 20, FontStyle.Bold)

        Dim y As Integer = 0
        Dim x As Integer = 0
        Dim width As Integer = 280

        mPageCount += 1

        e.Graphics.DrawString(mSetup.Name, baseFont, Brushes.Black, New RectangleF(x, y, width, baseFont.Height), sfCenter)
        y += baseFont.Height
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 1

        e.Graphics.DrawString("Kl.", baseFont, Brushes.Black, 0, y + 3)
        e.Graphics.DrawString(Now.ToShortTimeString, normalFont, Brushes.Black, 50, y)
        e.Graphics.DrawString("O.nr:", baseFont, Brushes.Black, 150, y + 3)
        e.Graphics.DrawString(mOrder.ID, normalFont, Brushes.Black, 190, y)
        y += normalFont.Height
        e.Graphics.DrawString("Selger:", baseFont, Brushes.Black, 0, y + 3)
        e.Graphics.DrawString(Order.Employee.Name, normalFont, Brushes.Black, 50, y)
        ' Advances two rows, leaving a blank row before the reference.
        y += normalFont.Height * 2
        e.Graphics.DrawString("Merket:", baseFont, Brushes.Black, 0, y + 5)
        e.Graphics.DrawString(Me.Order.Reference, bigFont, Brushes.Black, 50, y)
        y += bigFont.Height
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 1

        e.Graphics.DrawString("** MELDING **", bigFont, Brushes.Black, New RectangleF(x, y, width, bigFont.Height), sfCenter)
        y += bigFont.Height
        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y += 10

        Dim size As SizeF = e.Graphics.MeasureString(mMessage, normalFont, width - 40)
        e.Graphics.DrawString(mMessage, normalFont, Brushes.Black, New RectangleF(New PointF(20, y), size))
    End Sub

    ''' <summary>
    ''' Receipt-printer version of the message slip: full date and time, order number, seller,
    ''' reference, a wide MELDING banner, and the message in high size, followed by feed and cut.
    ''' </summary>
    Private Sub Message_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)
        Dim RecLineChars As Integer = p.RecLineChars

        Dim sb As New Text.StringBuilder
        sb.AppendLine(mSetup.Name)
        sb.AppendLine(StrDup(RecLineChars, "-"))
        sb.Append(Now.ToString("g"))
        sb.Append(OposPrinter.AlignR)
        sb.Append("O.nr: ")
        sb.AppendLine(OposPrinter.SizeHigh & Me.mOrder.ID)
        sb.Append(OposPrinter.Reset)
        sb.Append("Selger: ")
        sb.AppendLine(OposPrinter.SizeHigh & Me.Order.Employee.Name)
        sb.Append(OposPrinter.Reset & "Merket: ")
        sb.AppendLine(OposPrinter.SizeHigh & Me.Order.Reference)
        sb.Append(OposPrinter.Reset)
        sb.AppendLine(StrDup(RecLineChars, "-"))
        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & "** MELDING **")
        sb.Append(OposPrinter.Reset)
        sb.AppendLine(StrDup(RecLineChars, "-"))
        sb.AppendLine(OposPrinter.SizeHigh & mMessage)
        sb.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)
    End Sub

    ''' <summary>
    ''' Applies the general field codes for the order, then replaces %D with the short delivery
    ''' date, or with a not-specified text when no date is set.
    ''' </summary>
    Private Function ReplaceFieldCodes(ByVal value As String) As String
        Dim result As String = PELLANOR.Tools.ReplaceFieldCodes(value, mOrder)
        If mOrder.DeliveryDate.HasValue Then
            result = System.Text.RegularExpressions.Regex.Replace(result, "%D", mOrder.DeliveryDate.Value.ToShortDateString)
        Else
            result = System.Text.RegularExpressions.Regex.Replace(result, "%D", "<Ikke angitt>")
        End If
        Return result
    End Function

#End Region

End Class
