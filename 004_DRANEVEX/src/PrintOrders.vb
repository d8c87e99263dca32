' Builds and prints end-of-day sales reports for one settlement group, or for orders with no group
' when the group ID is 0. Each public Print method first reads the time of the latest settlement
' row that has a cash specification. It then loads the orders or order lines since then, folds
' them into sorted dictionaries held in fields, and prints the result. A receipt printer gets the
' whole report as one escape-coded string in a single call. A Windows printer gets a PrintDocument
' whose PrintPage handler may run several times and resumes from the cursor fields mCurrentGroup,
' mCurrentEmployee and mCurrentCashEmployee, so those must be reset before each job.
Imports System.Drawing
Imports System.ComponentModel
Imports Microsoft.PointOfService
Imports PELLANOR

Public Class PrintOrders
    ''' <summary>
    ''' Filled by the public Print methods from a query, then thinned by CheckValidOrders; the
    ''' footers print its Count as the order total.
    ''' </summary>
    Private mOrders As SmartList(Of Order)
    ''' <summary>
    ''' Nothing when DtgId is 0; otherwise every page handler prints an extra "KasseId" line built
    ''' from its ID and Name.
    ''' </summary>
    Private mSelviFenGroup As SelviFenGroup
    Private mSetup As Setup
    Private mHeading As String
    ''' <summary>
    ''' Paging cursor that the page handlers advance and keep across PrintPage calls: an index into
    ''' the group keys, or into the reference keys in the reference report.
    ''' </summary>
    Private mCurrentGroup As Integer
    ''' <summary>
    ''' Index into the employee keys in the order report, but reused as the article index inside the
    ''' current group in the article report.
    ''' </summary>
    Private mCurrentEmployee As Integer
    Private mCurrentCashEmployee As Integer

    ''' <summary>
    ''' Main-group name -&gt; article number -&gt; {article name, summed count}; an empty group name
    ''' is re-keyed as "(blank)" after counting, and nothing in the class clears this dictionary.
    ''' </summary>
    Private mGroups As New SortedDictionary(Of String, SortedDictionary(Of String, Object()))
    ''' <summary>
    ''' Main-group ID -&gt; sum of non-excluded line amounts from cash orders; CalculateOrders
    ''' always adds a key here and in mCreditTotalprGroup together, so the page handlers can look up
    ''' both by the same key.
    ''' </summary>
    Private mTotalPrGroup As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Trimmed order reference -&gt; {sum of order amounts, number of orders}; the count is kept as
    ''' a Decimal in element 1, and the dictionary is only ever added to.
    ''' </summary>
    Private mTotalPrReference As New SortedDictionary(Of String, Decimal())
    Private mCreditTotalprGroup As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Employee of each order line -&gt; cash-order line total; kept key-for-key in step with
    ''' mCreditTotalprEmployee.
    ''' </summary>
    Private mTotalPrEmployee As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' These three share one key set, the employee on each cash order (not on its lines), and are
    ''' recreated in CalculateOrders.
    ''' </summary>
    Private mCashPrEmployee As SortedDictionary(Of Integer, Decimal)
    Private mBankPrEmployee As SortedDictionary(Of Integer, Decimal)
    Private mCountPrEmployee As SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Sum of the cash and bank-card amounts over all cash orders, printed as the totals row of the
    ''' per-employee payment section.
    ''' </summary>
    Private mCashTotal As Decimal
    Private mBankTotal As Decimal
    Private mCreditTotalprEmployee As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Line amounts for articles flagged ExcludeTurnover, split by cash and non-cash order; such
    ''' lines never reach the group or employee totals.
    ''' </summary>
    Private mExcludeTurnover As Decimal
    Private mCreditExcludeTurnover As Decimal
    ''' <summary>
    ''' Sum of all mTotalPrGroup values after CalculateOrders, but the sum of reference amounts
    ''' after CalculateReferences, so its meaning depends on which calculation ran last.
    ''' </summary>
    Private mTotal As Decimal
    Private mCreditTotal As Decimal

    Private mPrintDocument As Printing.PrintDocument

    ''' <summary>
    ''' Holds a message only when a public Print method returns False; it is not cleared on success.
    ''' </summary>
    Private mError As String
    Public ReadOnly Property [Error] As String
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' Variant of the order report that also filters on the order's ReducedTax column;
    ''' Convert.ToByte turns the flag into 1 or 0 for the SQL text. Unlike the one-argument overload
    ''' it puts no upper bound on the date of type-2 orders and registers no BeginPrint handler, so
    ''' page cursors are reset only by CalculateOrders.
    ''' </summary>
    Public Function PrintOrdersSinceLastSelviFen(ByVal ReducedVat As Boolean, ByVal DtgId As Integer) As Boolean
        If mSetup Is Nothing Then mSetup = New Setup

        Dim d As DateTime

        If DtgId = 0 Then
            ' isnull(...,0) makes SQL Server fall back to its base datetime of 1900-01-01 when no
            ' settlement exists yet, so every type-2 order qualifies.
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null"))
            mSelviFenGroup = Nothing
        Else
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId))
            mSelviFenGroup = New SelviFenGroup(DtgId)
        End If


        If DtgId = 0 Then
            ' Takes type-1 orders that are not yet settled (no InvoiceNo, 0, or an InvoiceNo
            ' naming a settlement row without a cash specification) and type-2 orders dated at or
            ' after the last settlement; the date is written with invariant culture so the SQL
            ' text does not follow the machine's regional format.
            mOrders = New SmartList(Of Order)("SelviFenGroupID is null and ReducedTax=" & Convert.ToByte(ReducedVat) & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        Else
            mOrders = New SmartList(Of Order)("SelviFenGroupID=" & DtgId & " and ReducedTax=" & Convert.ToByte(ReducedVat) & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        End If

        ' Filtering runs before the Count check, so a set whose orders are all invalid takes the
        ' "no orders" branch and returns False.
        CheckValidOrders()

        If mOrders.Count > 0 Then
            If ReducedVat Then
                mHeading = "Omsetning med alternativ mva"
            Else
                mHeading = "Omsetning uten alternativ mva"
            End If


            ' Builds every dictionary and resets the three cursors; both printing paths below read
            ' only those fields.
            CalculateOrders()

            ' The receipt-printer path sends the whole report in one call, while the PrintDocument
            ' path draws it page by page through PrintOrders_PrintPage.
            If OposPrinter.IsActive Then
                PrintOrders_Opos(OposPrinter.Printer)
            Else
                mPrintDocument = New Printing.PrintDocument
                AddHandler mPrintDocument.PrintPage, AddressOf PrintOrders_PrintPage
                ' An empty CashPrinter leaves PrinterSettings on the system default printer.
                If mSetup.CashPrinter <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                ' An unusable printer raises a WarningException instead of returning False, so
                ' callers must handle both outcomes.
                If Not mPrintDocument.PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver")

                mPrintDocument.DocumentName = mHeading
                ' Print raises PrintPage again for as long as the handler sets HasMorePages, and
                ' returns when the job is done.
                mPrintDocument.Print()
            End If


            Return True
        Else
            mError = "Fant ingen ordre som var klare for utkjøring"
            Return False
        End If

    End Function
    ''' <summary>
    ''' Unlike the ReducedVat overload, this one does not filter on ReducedTax and adds
    ''' orderdate&lt;=getdate(), so type-2 orders dated in the future are left out. It also hooks
    ''' BeginPrint so the cursors restart at 0 if the same PrintDocument is printed again.
    ''' </summary>
    Public Function PrintOrdersSinceLastSelviFen(ByVal DtgId As Integer) As Boolean
        If mSetup Is Nothing Then mSetup = New Setup

        Dim d As DateTime

        If DtgId = 0 Then
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null"))
            mSelviFenGroup = Nothing
        Else
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId))
            mSelviFenGroup = New SelviFenGroup(DtgId)
        End If

        If DtgId = 0 Then
            mOrders = New SmartList(Of Order)("SelviFenGroupID is null and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate<=getdate() and orderdate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        Else
            mOrders = New SmartList(Of Order)("SelviFenGroupID=" & DtgId & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate<=getdate() and orderdate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        End If

        CheckValidOrders()

        If mOrders.Count > 0 Then
            mHeading = "Omsetning siden forrige oppgjør"

            CalculateOrders()

            If OposPrinter.IsActive Then
                PrintOrders_Opos(OposPrinter.Printer)
            Else
                mPrintDocument = New Printing.PrintDocument
                AddHandler mPrintDocument.PrintPage, AddressOf PrintOrders_PrintPage
                ' OnBeginPrint zeroes the page cursors at the start of the job, so the first
                ' PrintPage call always begins with the first group.
                AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint

                If mSetup.CashPrinter <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                If Not mPrintDocument.PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver")

                mPrintDocument.DocumentName = mHeading
                mPrintDocument.Print()
            End If
            Return True
        Else
            mError = "Fant ingen ordre som var klare for utkjøring"
            Return False
        End If

    End Function
    ''' <summary>
    ''' Counts articles straight from order lines instead of orders; the date test is on each line's
    ''' OrderLineDate, and the order type and invoice state are not checked.
    ''' </summary>
    Public Function PrintArticlesSinceLastSelviFen(ByVal Printer As String, DtgId As Integer) As Boolean
        If mSetup Is Nothing Then mSetup = New Setup

        Dim d As DateTime
        Dim sl As SmartList(Of OrderLine)

        If DtgId = 0 Then
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null"))
            ' The subquery joins lines to their orders only to test the order's SelviFenGroupID;
            ' only line types 0 and 3 are loaded.
            sl = New SmartList(Of OrderLine)("linetype in (0,3) and orderlineid in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.OrderLineDate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "' and orders.selvifengroupid is null)")
            mSelviFenGroup = Nothing
        Else
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId))
            sl = New SmartList(Of OrderLine)("linetype in (0,3) and orderlineid in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.OrderLineDate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "' and orders.selvifengroupid=" & DtgId & ")")
            mSelviFenGroup = New SelviFenGroup(DtgId)
        End If

        If sl.Count > 0 Then
            mHeading = "Antall siden forrige oppgjør"
            For Each ol As OrderLine In sl
                ' Each line is merged into mGroups by main-group name and article number; with
                ' only types 0 and 3 loaded, CountOrderline counts every line directly.
                CountOrderline(ol, mGroups)
            Next

            ' A main group with an empty name is moved under the key "(blank)" so its header
            ' prints visible text. SortedDictionary.Add would throw here if a group already had
            ' that exact name.
            If mGroups.ContainsKey(String.Empty) Then
                mGroups.Add("(blank)", mGroups(String.Empty))
                mGroups.Remove(String.Empty)
            End If

            ' No Calculate method runs on this path, so the cursors are zeroed below just before
            ' the page handler uses them.
            If OposPrinter.IsActive Then
                PrintArticles_OPOS(OposPrinter.Printer)
            Else
                mPrintDocument = New Printing.PrintDocument
                AddHandler mPrintDocument.PrintPage, AddressOf PrintArticles_PrintPage
                mCurrentGroup = 0
                mCurrentEmployee = 0
                mCurrentCashEmployee = 0

                If mSetup.CashPrinter <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                If Not mPrintDocument.PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver")

                mPrintDocument.DocumentName = mHeading
                mPrintDocument.Print()
            End If

            Return True
        Else
            mError = "Fant ingen orderlinjer som hadde større dato enn forrige dagsoppgjør"
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same order selection as the one-argument order report but with no getdate() bound, grouped
    ''' by each order's Reference text instead of by product group.
    ''' </summary>
    Public Function PrintOrderReferenceSinceLastSelviFen(ByVal DtgId As Integer) As Boolean
        If mSetup Is Nothing Then mSetup = New Setup

        Dim d As DateTime


        If DtgId = 0 Then
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null"))
            mSelviFenGroup = Nothing
        Else
            d = CDate(Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId))
            mSelviFenGroup = New SelviFenGroup(DtgId)
        End If

        If DtgId = 0 Then
            mOrders = New SmartList(Of Order)("SelviFenGroupID is null and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        Else
            mOrders = New SmartList(Of Order)("SelviFenGroupID=" & DtgId & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" & d.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        End If

        CheckValidOrders()

        If mOrders.Count > 0 Then
            mHeading = "Omsetning siden forrige oppgjør pr merket"
            ' Fills mTotalPrReference and mTotal and resets mCurrentGroup, the only cursor the
            ' reference page handler uses.
            CalculateReferences()

            If OposPrinter.IsActive Then
                PrintReference_OPOS(OposPrinter.Printer)
            Else
                mPrintDocument = New Printing.PrintDocument
                AddHandler mPrintDocument.PrintPage, AddressOf PrintReference_PrintPage
                If mSetup.CashPrinter <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                If Not mPrintDocument.PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver")

                mPrintDocument.DocumentName = mHeading
                mPrintDocument.Print()
            End If

            Return True
        Else
            mError = "Fant ingen ordre som var klare for utkjøring"
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds each order's Amount and a count of 1 under its trimmed Reference, so "A " and "A"
    ''' merge. Example: "A " 100, "A" 50 and "B" 20 give A {150, 2} and B {20, 1}, then mTotal 170.
    ''' </summary>
    Private Sub CalculateReferences()
        For Each o As Order In mOrders
            If mTotalPrReference.ContainsKey(o.Reference.Trim) Then
                mTotalPrReference(o.Reference.Trim)(0) += o.Amount
                mTotalPrReference(o.Reference.Trim)(1) += 1
            Else
                mTotalPrReference.Add(o.Reference.Trim, New Decimal() {o.Amount, 1})
            End If
        Next

        ' mTotal is rebuilt from every entry in the dictionary, including any left by an earlier
        ' call on this instance, since the dictionary is not cleared.
        mTotal = 0
        For Each d As Decimal() In mTotalPrReference.Values
            mTotal += d(0)
        Next
        mCurrentGroup = 0
    End Sub
    ''' <summary>
    ''' Walks from the end so that RemoveAt does not shift the items still to be checked; the rule
    ''' for a valid order comes from Order.IsValid.
    ''' </summary>
    Private Sub CheckValidOrders()
        For c As Integer = mOrders.Count - 1 To 0 Step -1
            If Not mOrders(c).IsValid Then
                mOrders.RemoveAt(c)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same counting as the article report, but over the lines of the already loaded orders,
    ''' followed by the same "(blank)" rename and a reset of all three cursors.
    ''' </summary>
    Private Sub CalculateArticles()
        For Each o As Order In mOrders
            For Each ol As OrderLine In o.OrderLines
                CountOrderline(ol, mGroups)
            Next
        Next

        If mGroups.ContainsKey(String.Empty) Then
            mGroups.Add("(blank)", mGroups(String.Empty))
            mGroups.Remove(String.Empty)
        End If
        mCurrentGroup = 0
        mCurrentEmployee = 0
        mCurrentCashEmployee = 0
    End Sub
    ''' <summary>
    ''' Rebuilds every per-employee and per-group dictionary and zeroes all totals first, so
    ''' repeated calls on one instance start fresh. Payment splitting looks only at cash orders,
    ''' while line totals take every order and split into cash and credit columns by order type.
    ''' </summary>
    Private Sub CalculateOrders()
        mCashPrEmployee = New SortedDictionary(Of Integer, Decimal)
        mBankPrEmployee = New SortedDictionary(Of Integer, Decimal)
        mCountPrEmployee = New SortedDictionary(Of Integer, Integer)
        mTotalPrEmployee = New SortedDictionary(Of Integer, Decimal)
        mCreditTotalprEmployee = New SortedDictionary(Of Integer, Decimal)
        mTotalPrGroup = New SortedDictionary(Of Integer, Decimal)
        mCreditTotalprGroup = New SortedDictionary(Of Integer, Decimal)
        mCashTotal = 0
        mBankTotal = 0
        mExcludeTurnover = 0
        mCreditExcludeTurnover = 0
        mTotal = 0
        mCreditTotal = 0

        For Each o As Order In mOrders
            If o.OrderType = OrderType.Cash Then
                ' c starts at the order amount and loses every payment, so what remains is the
                ' unpaid balance. Example: Amount 500, a type-0 payment of 300 and a type -1
                ' payment of 150 give cr 300, ck 150, c 50, and then ck 200.
                Dim c As Decimal = o.Amount
                Dim ck As Decimal = 0
                Dim cr As Decimal = 0

                For Each cp As CashPayment In o.CashPayments
                    c -= cp.Amount
                    ' Payment types 0 and above go to the bank-card column, types -1 and -7 to the
                    ' cash column, and any other negative type reduces c but lands in neither.
                    If cp.CashPaymentType >= 0 Then
                        cr += cp.Amount
                    ElseIf (cp.CashPaymentType = -1 OrElse cp.CashPaymentType = -7) Then
                        ck += cp.Amount
                    End If
                Next
                ' A balance left after all payments counts as cash, unless the order is a refund
                ' note, where it is dropped.
                If c <> 0 AndAlso o.RefundNote = False Then ck += c

                ' The order's own Employee is used here, which may differ from the per-line
                ' Employee used for line totals below; the first order seeds all three
                ' dictionaries together.
                If mCountPrEmployee.ContainsKey(o.Employee.ID) Then
                    mCountPrEmployee(o.Employee.ID) += 1
                    mCashPrEmployee(o.Employee.ID) += ck
                    mBankPrEmployee(o.Employee.ID) += cr
                Else
                    mCountPrEmployee(o.Employee.ID) = 1
                    mCashPrEmployee(o.Employee.ID) = ck
                    mBankPrEmployee(o.Employee.ID) = cr
                End If

                ' The grand totals are summed as each order is seen, so they always equal the sums
                ' of the per-employee dictionaries.
                mCashTotal += ck
                mBankTotal += cr
            End If

            ' Lines of every order type are walked here; the order type decides only the column,
            ' cash or credit.
            For Each ol As OrderLine In o.OrderLines
                ' Excluded articles go only into the two exclusion totals and skip the employee
                ' and group dictionaries entirely.
                If ol.Article.ExcludeTurnover Then
                    If o.OrderType = OrderType.Cash Then
                        mExcludeTurnover += ol.Amount
                    Else
                        mCreditExcludeTurnover += ol.Amount
                    End If
                Else
                    ' On first sight of an employee both dictionaries get the key, with 0 in the
                    ' other column, so the page handlers can index the credit dictionary by any
                    ' key taken from the cash one.
                    If mTotalPrEmployee.ContainsKey(ol.Employee.ID) Then
                        If o.OrderType = OrderType.Cash Then
                            mTotalPrEmployee(ol.Employee.ID) += ol.Amount
                        Else
                            mCreditTotalprEmployee(ol.Employee.ID) += ol.Amount
                        End If
                    Else
                        If o.OrderType = OrderType.Cash Then
                            mTotalPrEmployee(ol.Employee.ID) = ol.Amount
                            mCreditTotalprEmployee(ol.Employee.ID) = 0
                        Else
                            mTotalPrEmployee(ol.Employee.ID) = 0
                            mCreditTotalprEmployee(ol.Employee.ID) = ol.Amount
                        End If
                    End If

                    ' Same paired-key rule per main-group ID; because every non-excluded line also
                    ' adds to one employee, group totals and employee totals add up to the same
                    ' figures.
                    If mTotalPrGroup.ContainsKey(ol.Article.MainGroup.ID) Then
                        If o.OrderType = OrderType.Cash Then
                            mTotalPrGroup(ol.Article.MainGroup.ID) += ol.Amount
                        Else
                            mCreditTotalprGroup(ol.Article.MainGroup.ID) += ol.Amount
                        End If
                    Else
                        If o.OrderType = OrderType.Cash Then
                            mTotalPrGroup(ol.Article.MainGroup.ID) = ol.Amount
                            mCreditTotalprGroup(ol.Article.MainGroup.ID) = 0
                        Else
                            mTotalPrGroup(ol.Article.MainGroup.ID) = 0
                            mCreditTotalprGroup(ol.Article.MainGroup.ID) = ol.Amount
                        End If
                    End If
                End If
            Next
        Next

        ' mTotal and mCreditTotal are the sums of the group columns; the employee section reprints
        ' these same figures as its totals.
        For Each d As Decimal In mTotalPrGroup.Values
            mTotal += d
        Next
        For Each d As Decimal In mCreditTotalprGroup.Values
            mCreditTotal += d
        Next
        ' Resets the cursors because the ReducedVat overload registers no BeginPrint handler.
        mCurrentGroup = 0
        mCurrentEmployee = 0
        mCurrentCashEmployee = 0
    End Sub
    ''' <summary>
    ''' Runs once per print job before the first PrintPage, so a reprint of the same document starts
    ''' at the top.
    ''' </summary>
    Private Sub OnBeginPrint(ByVal sender As Object, ByVal e As Printing.PrintEventArgs)
        mCurrentGroup = 0
        mCurrentEmployee = 0
        mCurrentCashEmployee = 0
    End Sub
    ''' <summary>
    ''' Each call redraws the company header and then resumes the group, employee and payment
    ''' sections from the cursor fields. A section whose cursor already equals its count is skipped,
    ''' so later pages show only what is left. Before each row it checks the remaining height and,
    ''' when it does not fit, sets HasMorePages and returns. The exclusion line and footer are
    ''' reached only on the last page.
    ''' </summary>
    Private Sub PrintOrders_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        Dim i As Image = mSetup.Logo
        Dim sfc As New StringFormat
        sfc.Alignment = StringAlignment.Center
        sfc.FormatFlags = StringFormatFlags.NoWrap

        Dim sfr As New StringFormat
        sfr.Alignment = StringAlignment.Far
        sfr.FormatFlags = 0

        Dim font As New Font("Arial", 10)

        Dim cy As Integer = 0
        Dim x As Integer = 0

        ' Layout is a fixed 280-unit-wide column; the printer Graphics and PrintableArea both use
        ' hundredths of an inch by default.
        Dim width As Integer = 280
        Dim maxheight As Single = e.PageSettings.PrintableArea.Height

        Dim logoheight As Integer = 80

        ' The logo is scaled to a height of 80 keeping its aspect ratio; if that makes it wider
        ' than 280, the width is set to 260 and the height recomputed. Example: a 400x100 image
        ' first gives width 320, then 260x65, centred at x = 140 - 130 = 10.
        If Not i Is Nothing Then
            Dim logowidth As Integer = logoheight * i.Width / i.Height
            If logowidth > 280 Then
                logowidth = 260
                logoheight = logowidth * i.Height / i.Width
            End If
            Dim logox As Integer = CInt((width - x) / 2 - logowidth / 2 + x)
            e.Graphics.DrawImage(i, New RectangleF(logox, cy, logowidth, logoheight))
            cy += logoheight
        End If

        e.Graphics.DrawString(mSetup.Name, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 1


        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), font, Brushes.Black, 0, cy)
        cy += font.Height
        ' The group line is printed only for a real settlement group, ID above 0.
        If mSelviFenGroup IsNot Nothing AndAlso mSelviFenGroup.ID > 0 Then
            If mSelviFenGroup.ID > 0 Then
                cy += 5
                e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFenGroup.ID & " (" & mSelviFenGroup.Name & ")", font, Brushes.Black, 0, cy)
                cy += font.Height
            End If
        End If

        cy += 10
        ' The heading is drawn in 13 pt but given a 15 pt line height, which leaves extra space
        ' below it.
        e.Graphics.DrawString(mHeading, New Font("Arial", 13), Brushes.Black, New RectangleF(x, cy, width, (New Font("Arial", 15)).Height), sfc)
        cy += (New Font("Arial", 15)).Height + 10

        e.Graphics.DrawString("Kassesalg", font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
        e.Graphics.DrawString("Kreditt", font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)
        cy += font.Height


        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 5


        ' Keys are copied into an array so the cursor can index them by position in ascending ID
        ' order; with no groups the array is empty and the section is skipped.
        Dim groups(mTotalPrGroup.Count - 1) As Integer
        mTotalPrGroup.Keys.CopyTo(groups, 0)

        If mCurrentGroup < groups.Length Then
            e.Graphics.DrawString("Varegrupper", New Font("Arial", 10), Brushes.Black, 0, cy)
            cy += font.Height

            Do While mCurrentGroup < groups.Length
                ' A 40-unit margin is kept before each group row so a break never leaves too
                ' little room below it.
                If cy + 40 > maxheight Then
                    e.HasMorePages = True
                    Return
                End If

                ' Each row builds a MainGroup from its ID to fetch the name, and uses a fixed row
                ' height of 15.
                e.Graphics.DrawString((New MainGroup(groups(mCurrentGroup))).Name, New Font("Arial", 10), Brushes.Black, New RectangleF(0, cy, 100, font.Height))
                e.Graphics.DrawString(Format(mTotalPrGroup(groups(mCurrentGroup)), "n"), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
                ' This lookup depends on CalculateOrders having added the same key to the credit
                ' dictionary.
                e.Graphics.DrawString(Format(mCreditTotalprGroup(groups(mCurrentGroup)), "n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)
                cy += 15
                mCurrentGroup += 1
            Loop
            ' The group total rows are drawn only on the page where the last group row lands,
            ' because the loop returns before this point on an earlier page break.
            e.Graphics.DrawLine(Pens.Black, 0, cy, width, cy)
            cy += 5

            e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, cy)
            e.Graphics.DrawString(Format(mTotal, "n"), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
            e.Graphics.DrawString(Format(mCreditTotal, "n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)
            cy += font.Height

            e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
            cy += 2
            e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
            cy += 20

        End If

        ' Both employee sections appear only when the setup asks for them; their cursors are left
        ' untouched otherwise.
        If mSetup.ShowEmployeeOnDailyStatistics Then
            Dim employees(mTotalPrEmployee.Count - 1) As Integer
            mTotalPrEmployee.Keys.CopyTo(employees, 0)

            If mCurrentEmployee < employees.Length Then
                ' Checks that the section title fits, so the title never sits alone at the foot of
                ' a page.
                If cy + font.Height + 15 > maxheight Then
                    e.HasMorePages = True
                    Return
                End If

                e.Graphics.DrawString("Medarbeidere", New Font("Arial", 10), Brushes.Black, 0, cy)
                cy += font.Height

                Do While mCurrentEmployee < employees.Length
                    If cy + font.Height + 22 > maxheight Then
                        e.HasMorePages = True
                        Return
                    End If

                    e.Graphics.DrawString((New Employee(employees(mCurrentEmployee))).Name, New Font("Arial", 10), Brushes.Black, New RectangleF(0, cy, 100, font.Height))
                    e.Graphics.DrawString(Format(mTotalPrEmployee(employees(mCurrentEmployee)), "n"), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
                    e.Graphics.DrawString(Format(mCreditTotalprEmployee(employees(mCurrentEmployee)), "n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)

                    ' cy is an Integer, so the Single from GetHeight is rounded on each addition.
                    cy = cy + font.GetHeight(e.Graphics)
                    mCurrentEmployee += 1
                Loop
                e.Graphics.DrawLine(Pens.Black, 0, cy, width, cy)
                cy += 5

                e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, cy)
                e.Graphics.DrawString(Format(mTotal, "n"), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
                e.Graphics.DrawString(Format(mCreditTotal, "n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)
                cy += font.Height

                e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
                cy += 2
                e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
                cy += 10
            End If

            ' The payment section lists the employees on cash orders, which may differ from the
            ' line employees listed above.
            Dim cashemployees(mCashPrEmployee.Count - 1) As Integer
            mCashPrEmployee.Keys.CopyTo(cashemployees, 0)

            If mCurrentCashEmployee < cashemployees.Length Then
                If cy + font.GetHeight(e.Graphics) + 1 > maxheight Then
                    e.HasMorePages = True
                    Return
                End If

                e.Graphics.DrawString("#", font, Brushes.Black, New RectangleF(80, cy, 20, font.Height), sfr)
                e.Graphics.DrawString("Kontanter", font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
                e.Graphics.DrawString("Bankkort", font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)

                cy = cy + font.GetHeight(e.Graphics)
                e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
                cy += 1

                Do While mCurrentCashEmployee < cashemployees.Length
                    ' Room for two lines plus 7 units is reserved before each row, which also
                    ' leaves space for the total row after the last employee.
                    If cy + font.GetHeight(e.Graphics) * 2 + 7 > maxheight Then
                        e.HasMorePages = True
                        Return
                    End If

                    ' The name column is narrowed to 70 units to make room for the order-count
                    ' column between 70 and 100.
                    e.Graphics.DrawString((New Employee(cashemployees(mCurrentCashEmployee))).Name, New Font("Arial", 10), Brushes.Black, New RectangleF(0, cy, 70, font.Height))
                    e.Graphics.DrawString(mCountPrEmployee(cashemployees(mCurrentCashEmployee)).ToString("0"), font, Brushes.Black, New RectangleF(70, cy, 30, font.Height), sfr)
                    e.Graphics.DrawString(mCashPrEmployee(cashemployees(mCurrentCashEmployee)).ToString("n"), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
                    e.Graphics.DrawString(mBankPrEmployee(cashemployees(mCurrentCashEmployee)).ToString("n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)

                    cy = cy + font.GetHeight(e.Graphics)
                    mCurrentCashEmployee += 1
                Loop
                e.Graphics.DrawLine(Pens.Black, 0, cy, width, cy)
                cy += 5

                e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, cy)
                e.Graphics.DrawString(mCashTotal.ToString("n"), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
                e.Graphics.DrawString(mBankTotal.ToString("n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)

                cy += font.Height

                e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
                cy += 2
                e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
            End If
        End If

        cy += 10
        ' The exclusion row appears only when the cash-side excluded sum is positive; a
        ' credit-side amount alone is not printed.
        If mExcludeTurnover > 0 Then
            If cy + 47 + font.Height > maxheight Then
                e.HasMorePages = True
                Return
            End If

            e.Graphics.DrawString("Unntatt statistikk", New Font("Arial", 10), Brushes.Black, 0, cy)
            e.Graphics.DrawString(Format(mExcludeTurnover, "n"), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
            e.Graphics.DrawString(Format(mCreditExcludeTurnover, "n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)
            cy += 15

            e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
            cy += 2
            e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
            cy += 10
        End If

        e.Graphics.DrawString("Beløp er ikke avrundet og inkl. mva", New Font("Arial", 10), Brushes.Black, 0, cy)
        cy += 20

        ' The count shown is taken after invalid orders were removed, so it matches the orders
        ' used in the totals.
        e.Graphics.DrawString("Totalt antall ordre " & mOrders.Count, New Font("Arial", 10), Brushes.Black, 0, cy)
    End Sub
    ''' <summary>
    ''' Builds the receipt as one string of OposPrinter control codes and text, sized to
    ''' RecLineChars, and sends it in a single PrintNormal call with no paging. Only phone and fax
    ''' appear under the logo here, and a section's "Totalt" line is printed only when the section
    ''' has more than one row.
    ''' </summary>
    Private Sub PrintOrders_Opos(ByVal p As PosPrinter)
        Dim linelength As Integer = p.RecLineChars
        Dim sb As New System.Text.StringBuilder

        sb.Append(OposPrinter.PrintTopLogo)

        Dim s As String = String.Empty

        ' Joins phone and fax, leaving out empty parts, and drops the line entirely when both are
        ' empty.
        If mSetup.Telephone <> String.Empty Then s = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If s <> String.Empty Then
                s &= " Fax: " & mSetup.Telefax
            Else
                s = "Fax: " & mSetup.Telefax
            End If
        End If

        If s <> String.Empty Then
            sb.AppendLine(OposPrinter.AlignC & s)
        End If



        sb.AppendLine()
        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mHeading)
        sb.AppendLine()

        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & Now.ToString("g"))
        sb.AppendLine()
        ' The column headers are right-aligned and padded to 12 characters each, matching the two
        ' 12-character value columns in the rows.
        sb.Append(OposPrinter.AlignR)
        sb.Append("Kassesalg".PadLeft(12))
        sb.AppendLine("Kreditt".PadLeft(12))
        sb.Append(OposPrinter.Reset)


        sb.AppendLine(StrDup(linelength, "-"))
        If mTotalPrGroup.Count > 0 Then
            sb.Append(OposPrinter.Bold)
            sb.AppendLine("Varegrupper")
            sb.Append(OposPrinter.Reset)

            For Each kvp As KeyValuePair(Of Integer, Decimal) In mTotalPrGroup
                ' The name is cut to the line width minus 24 so the two 12-character amounts still
                ' fit; on a 42-character receipt that leaves 18 characters.
                sb.AppendLine(OposPrinter.MakeLine(Left((New MainGroup(kvp.Key)).Name, linelength - 24), Nothing, kvp.Value.ToString("n").PadLeft(12) & mCreditTotalprGroup(kvp.Key).ToString("n").PadLeft(12)))
            Next

            If mTotalPrGroup.Count > 1 Then
                sb.AppendLine(StrDup(linelength, "-"))
                sb.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mTotal.ToString("n").PadLeft(12) & mCreditTotal.ToString("n").PadLeft(12)))
            End If
        End If


        If mSetup.ShowEmployeeOnDailyStatistics Then
            sb.AppendLine()
            sb.AppendLine(OposPrinter.Bold & "Medarbeidere")
            sb.Append(OposPrinter.Reset)
            For Each kvp As KeyValuePair(Of Integer, Decimal) In mTotalPrEmployee
                sb.AppendLine(OposPrinter.MakeLine(Left((New Employee(kvp.Key)).Name, linelength - 24), Nothing, kvp.Value.ToString("n").PadLeft(12) & mCreditTotalprEmployee(kvp.Key).ToString("n").PadLeft(12)))
            Next

            If mTotalPrEmployee.Count > 1 Then
                sb.AppendLine(StrDup(linelength, "-"))
                sb.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mTotal.ToString("n").PadLeft(12) & mCreditTotal.ToString("n").PadLeft(12)))
            End If

            sb.AppendLine()
            sb.Append(OposPrinter.AlignR & "#".PadLeft(4))
            sb.Append("Kontanter".PadLeft(12))
            sb.AppendLine("Bankkort".PadLeft(12))
            sb.Append(OposPrinter.Reset)


            sb.AppendLine(StrDup(linelength, "-"))

            ' This table has an extra 4-character count column, so names are cut to the line width
            ' minus 28.
            For Each kvp As KeyValuePair(Of Integer, Decimal) In mCashPrEmployee
                sb.AppendLine(OposPrinter.MakeLine(Left((New Employee(kvp.Key)).Name, linelength - 28), Nothing, mCountPrEmployee(kvp.Key).ToString("0").PadLeft(4) & kvp.Value.ToString("n").PadLeft(12) & mBankPrEmployee(kvp.Key).ToString("n").PadLeft(12)))
            Next

            If mCashPrEmployee.Count > 1 Then
                sb.AppendLine(StrDup(linelength, "-"))
                sb.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mCashTotal.ToString("n").PadLeft(12) & mBankTotal.ToString("n").PadLeft(12)))
            End If

        End If

        If mExcludeTurnover > 0 Then
            sb.AppendLine()
            sb.AppendLine(OposPrinter.MakeLine("Unntatt statistikk", Nothing, mExcludeTurnover.ToString("n").PadLeft(12) & mCreditExcludeTurnover.ToString("n").PadLeft(12)))
        End If

        sb.AppendLine()
        sb.AppendLine("Beløp er ikke avrundet og inkl. mva")
        sb.AppendLine("Totalt antall ordre " & mOrders.Count)
        sb.Append(OposPrinter.FeedCut)

        ' The whole report goes to the receipt station in one call, so the cursor fields play no
        ' part on this path.
        p.PrintNormal(PrinterStation.Receipt, sb.ToString)
    End Sub


    ''' <summary>
    ''' Each call redraws the header, then resumes groups with mCurrentGroup and the articles inside
    ''' the current group with mCurrentEmployee. When a page breaks mid-group, the group name is
    ''' drawn again at the top of the next page before its remaining articles. The article index is
    ''' reset to 0 only after a group is finished.
    ''' </summary>
    Private Sub PrintArticles_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        Dim i As Image = mSetup.Logo
        Dim sfc As New StringFormat
        sfc.Alignment = StringAlignment.Center
        sfc.FormatFlags = StringFormatFlags.NoWrap
        Dim sfr As New StringFormat
        sfr.Alignment = StringAlignment.Far
        sfr.FormatFlags = 0

        Dim font As New Font("Arial", 10)
        Dim boldfont As New Font("Arial", 10, FontStyle.Bold)

        Dim cy As Integer = 0
        Dim x As Integer = 0

        Dim width As Integer = 280
        Dim logoheight As Integer = 80

        Dim maxheight As Single = e.PageSettings.PrintableArea.Height
        Const col3x As Integer = 205


        If Not i Is Nothing Then
            Dim logowidth As Integer = logoheight * i.Width / i.Height
            If logowidth > 280 Then
                logowidth = 260
                logoheight = logowidth * i.Height / i.Width
            End If
            Dim logox As Integer = CInt((width - x) / 2 - logowidth / 2 + x)
            e.Graphics.DrawImage(i, New RectangleF(logox, cy, logowidth, logoheight))
            cy += logoheight
        End If

        e.Graphics.DrawString(mSetup.Name, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 1


        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), font, Brushes.Black, 0, cy)
        cy += font.Height
        If mSelviFenGroup IsNot Nothing AndAlso mSelviFenGroup.ID > 0 Then
            If mSelviFenGroup.ID > 0 Then
                cy += 5
                e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFenGroup.ID & " (" & mSelviFenGroup.Name & ")", font, Brushes.Black, 0, cy)
                cy += font.Height
            End If
        End If

        cy += 10
        e.Graphics.DrawString(mHeading, New Font("Arial", 13), Brushes.Black, New RectangleF(x, cy, width, (New Font("Arial", 15)).Height), sfc)
        cy += (New Font("Arial", 15)).Height + 10

        e.Graphics.DrawString("Ant", font, Brushes.Black, New RectangleF(240, cy, 40, font.Height), sfr)
        cy += font.Height

        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 5

        Dim keys(mGroups.Count - 1) As String
        mGroups.Keys.CopyTo(keys, 0)

        Do While mCurrentGroup < keys.Length

            ' Requires room for the group name plus one article row, so a group name never ends a
            ' page alone.
            If cy + boldfont.Height + font.Height > maxheight Then
                e.HasMorePages = True
                Return
            End If

            e.Graphics.DrawString(keys(mCurrentGroup), boldfont, Brushes.Black, 0, cy)
            cy += boldfont.Height

            Dim articles(mGroups(keys(mCurrentGroup)).Count - 1) As String
            mGroups(keys(mCurrentGroup)).Keys.CopyTo(articles, 0)


            Do While mCurrentEmployee < articles.Length
                If cy + font.Height > maxheight Then
                    e.HasMorePages = True
                    Return
                End If

                ' Columns are article number (0-70), article name (75-195) and count right-aligned
                ' from x = 205; the count is formatted with "n", so it shows decimals.
                e.Graphics.DrawString(articles(mCurrentEmployee), font, Brushes.Black, New RectangleF(0, cy, 70, font.Height))
                e.Graphics.DrawString(mGroups(keys(mCurrentGroup))(articles(mCurrentEmployee))(0), font, Brushes.Black, New RectangleF(75, cy, 120, font.Height))
                e.Graphics.DrawString(Format(mGroups(keys(mCurrentGroup))(articles(mCurrentEmployee))(1), "n"), font, Brushes.Black, New RectangleF(col3x, cy, 75, font.Height), sfr)

                cy += font.Height
                mCurrentEmployee += 1
            Loop

            ' Resetting here, and not when a page breaks, is what lets a group split across pages
            ' resume at the right article.
            mCurrentEmployee = 0
            cy += 5
            mCurrentGroup += 1
        Loop

        ' The closing rule and footer are drawn only on the last page, since every early return
        ' skips them.
        e.Graphics.DrawLine(Pens.Black, 0, cy, width, cy)
        cy += 10

        e.Graphics.DrawString("Kontant, kreditt og parkerte ordre er med", New Font("Arial", 10), Brushes.Black, 0, cy)
    End Sub
    ''' <summary>
    ''' Builds the article report as one receipt string with no paging. Each row uses exactly the
    ''' line width: 10 characters of article number, the name padded or cut to the width minus 15,
    ''' and the count in 5 characters. On a 42-character receipt that is 10, 27 and 5.
    ''' </summary>
    Private Sub PrintArticles_OPOS(ByVal p As PosPrinter)
        Dim linelength As Integer = p.RecLineChars
        Dim sb As New System.Text.StringBuilder

        sb.Append(OposPrinter.PrintTopLogo)

        Dim s As String = String.Empty

        If mSetup.Telephone <> String.Empty Then s = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If s <> String.Empty Then
                s &= " Fax: " & mSetup.Telefax
            Else
                s = "Fax: " & mSetup.Telefax
            End If
        End If

        If s <> String.Empty Then
            sb.AppendLine(OposPrinter.AlignC & s)
        End If

        sb.AppendLine()
        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mHeading)
        sb.AppendLine()

        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & Now.ToString("g"))
        sb.AppendLine(OposPrinter.AlignR & "Ant")
        sb.Append(OposPrinter.Reset)

        sb.AppendLine(StrDup(linelength, "-"))
        For Each keyvaluepair As KeyValuePair(Of String, SortedDictionary(Of String, Object())) In mGroups
            sb.Append(OposPrinter.Bold)
            sb.AppendLine(keyvaluepair.Key)
            sb.Append(OposPrinter.Reset)
            For Each kvp As KeyValuePair(Of String, Object()) In keyvaluepair.Value
                ' PadRight followed by Substring gives an exact width whether the value is shorter
                ' or longer than the column.
                sb.Append(kvp.Key.PadRight(10).Substring(0, 10))
                sb.Append(kvp.Value(0).ToString.PadRight(linelength - 15).Substring(0, linelength - 15))
                ' The "0.###" format shows whole counts without decimals and keeps up to three
                ' places for fractional ones.
                sb.AppendLine(DirectCast(kvp.Value(1), Decimal).ToString("0.###").PadLeft(5))
            Next
        Next
        sb.AppendLine()
        sb.AppendLine("Kontant, kreditt og parkerte ordre er med")
        sb.Append(OposPrinter.FeedCut)

        p.PrintNormal(PrinterStation.Receipt, sb.ToString)
    End Sub
    ''' <summary>
    ''' Lists each reference with its order count and summed amount, paging with mCurrentGroup as
    ''' the index into the reference keys. The totals row uses mOrders.Count, which equals the sum
    ''' of the per-reference counts because each order is counted once.
    ''' </summary>
    Private Sub PrintReference_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        Dim i As Image = mSetup.Logo
        Dim sfc As New StringFormat
        sfc.Alignment = StringAlignment.Center
        sfc.FormatFlags = StringFormatFlags.NoWrap

        Dim sfr As New StringFormat
        sfr.Alignment = StringAlignment.Far
        sfr.FormatFlags = 0

        Dim font As New Font("Arial", 10)

        Dim cy As Integer = 0
        Dim x As Integer = 0

        Dim width As Integer = 280
        Dim maxheight As Single = e.PageSettings.PrintableArea.Height

        Dim logoheight As Integer = 80

        If Not i Is Nothing Then
            Dim logowidth As Integer = logoheight * i.Width / i.Height
            If logowidth > 280 Then
                logowidth = 260
                logoheight = logowidth * i.Height / i.Width
            End If
            Dim logox As Integer = CInt((width - x) / 2 - logowidth / 2 + x)
            e.Graphics.DrawImage(i, New RectangleF(logox, cy, logowidth, logoheight))
            cy += logoheight
        End If

        e.Graphics.DrawString(mSetup.Name, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, font, Brushes.Black, New RectangleF(x, cy, width, font.Height), sfc)
        cy += font.Height

        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 1


        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), font, Brushes.Black, 0, cy)
        cy += font.Height
        If mSelviFenGroup IsNot Nothing AndAlso mSelviFenGroup.ID > 0 Then
            If mSelviFenGroup.ID > 0 Then
                cy += 5
                e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFenGroup.ID & " (" & mSelviFenGroup.Name & ")", font, Brushes.Black, 0, cy)
                cy += font.Height
            End If
        End If

        cy += 10
        e.Graphics.DrawString(mHeading, New Font("Arial", 13), Brushes.Black, New RectangleF(x, cy, width, (New Font("Arial", 15)).Height), sfc)
        cy += (New Font("Arial", 15)).Height + 10

        e.Graphics.DrawString("Merket", font, Brushes.Black, 0, cy)
        e.Graphics.DrawString("Antall", font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
        e.Graphics.DrawString("Beløp", font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)

        cy += font.Height


        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 5


        ' Keys are copied in sorted string order so the cursor can resume at the same reference on
        ' the next page.
        Dim tr(mTotalPrReference.Count - 1) As String
        mTotalPrReference.Keys.CopyTo(tr, 0)

        Do While mCurrentGroup < mTotalPrReference.Count
            ' Leaves room for the row and the total block after it before drawing each reference.
            If cy + font.Height + 22 > maxheight Then
                e.HasMorePages = True
                Return
            End If

            e.Graphics.DrawString(tr(mCurrentGroup), New Font("Arial", 10), Brushes.Black, New RectangleF(0, cy, 100, font.Height))
            e.Graphics.DrawString(mTotalPrReference(tr(mCurrentGroup))(1), font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
            e.Graphics.DrawString(Format(mTotalPrReference(tr(mCurrentGroup))(0), "n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)
            cy += 15
            mCurrentGroup += 1
        Loop
        e.Graphics.DrawLine(Pens.Black, 0, cy, width, cy)
        cy += 5

        e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, cy)
        e.Graphics.DrawString(mOrders.Count, font, Brushes.Black, New RectangleF(100, cy, 90, font.Height), sfr)
        e.Graphics.DrawString(Format(mTotal, "n"), font, Brushes.Black, New RectangleF(190, cy, 90, font.Height), sfr)
        cy += font.Height

        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 2
        e.Graphics.DrawLine(Pens.Black, x, cy, width, cy)
        cy += 10


        e.Graphics.DrawString("Beløp er ordretotal ink.mva og ikke avrundet", New Font("Arial", 10), Brushes.Black, 0, cy)
        cy += font.Height
        e.Graphics.DrawString("Parkerte ordre er ikke med", New Font("Arial", 10), Brushes.Black, 0, cy)
    End Sub
    ''' <summary>
    ''' Builds the reference report as one receipt string with no paging; references are cut to the
    ''' line width minus 17 so the 5-character count and 12-character amount fit.
    ''' </summary>
    Private Sub PrintReference_OPOS(ByVal p As PosPrinter)
        Dim linelength As Integer = p.RecLineChars
        Dim sb As New System.Text.StringBuilder

        sb.Append(OposPrinter.PrintTopLogo)

        Dim s As String = String.Empty

        If mSetup.Telephone <> String.Empty Then s = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If s <> String.Empty Then
                s &= " Fax: " & mSetup.Telefax
            Else
                s = "Fax: " & mSetup.Telefax
            End If
        End If

        If s <> String.Empty Then
            sb.AppendLine(OposPrinter.AlignC & s)
        End If

        sb.AppendLine()
        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mHeading)
        sb.AppendLine()

        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & Now.ToString("g"))
        ' Alignment and size codes are reset before the column header so the "Merket" label starts
        ' at the left edge.
        sb.AppendLine(OposPrinter.Reset)

        sb.Append("Merket")
        sb.Append(OposPrinter.AlignR)
        sb.Append("Antall".PadLeft(5))
        sb.AppendLine("Beløp".PadLeft(12))
        sb.Append(OposPrinter.Reset)

        sb.AppendLine(StrDup(linelength, "-"))
        For Each kvp As KeyValuePair(Of String, Decimal()) In mTotalPrReference
            sb.AppendLine(OposPrinter.MakeLine(Left(kvp.Key, linelength - 17), Nothing, kvp.Value(1).ToString("0").PadLeft(5) & kvp.Value(0).ToString("n").PadLeft(12)))
        Next
        sb.AppendLine(StrDup(linelength, "-"))
        ' Unlike the other receipt reports, this totals line is printed even when there is only
        ' one reference.
        sb.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mOrders.Count.ToString.PadLeft(5) & mTotal.ToString("n").PadLeft(12)))

        sb.AppendLine()
        sb.AppendLine("Beløp er ordretotal ink.mva og ikke avrundet")
        sb.AppendLine("Parkerte ordre er ikke med")
        sb.Append(OposPrinter.FeedCut)

        p.PrintNormal(PrinterStation.Receipt, sb.ToString)
    End Sub
    ''' <summary>
    ''' Line types 0 and 3 are counted under their main-group name and article number; any other
    ''' type counts its SubOrderLines instead, recursively to any depth, and is not counted itself.
    ''' Example: such a line with sub-lines of article X at counts 1 and 2 adds 3 to X. The first
    ''' occurrence of an article sets the name stored in element 0.
    ''' </summary>
    Private Sub CountOrderline(ByVal Orderline As OrderLine, ByRef Groups As SortedDictionary(Of String, SortedDictionary(Of String, Object())))
        If Orderline.LineType = 0 Or Orderline.LineType = 3 Then
            If Groups.ContainsKey(Orderline.Article.MainGroup.Name) Then
                If Groups(Orderline.Article.MainGroup.Name).ContainsKey(Orderline.Article.ArticleNo) Then
                    ' Element 1 is an Object, so this addition runs through late-bound arithmetic
                    ' on the stored count.
                    Groups(Orderline.Article.MainGroup.Name)(Orderline.Article.ArticleNo)(1) += Orderline.Count
                Else
                    Groups(Orderline.Article.MainGroup.Name).Add(Orderline.Article.ArticleNo, New Object() {Orderline.Article.Name, Orderline.Count})
                End If
            Else
                Dim sd As New SortedDictionary(Of String, Object())
                sd.Add(Orderline.Article.ArticleNo, New Object() {Orderline.Article.Name, Orderline.Count})
                Groups.Add(Orderline.Article.MainGroup.Name, sd)
            End If
        Else
            For Each ol As OrderLine In Orderline.SubOrderLines
                CountOrderline(ol, Groups)
            Next
        End If
    End Sub
End Class
