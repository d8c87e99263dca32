' Prints end-of-period sales reports for the orders and order lines recorded since the latest
' selvifens row that has a cash specification, for one SelviFenGroup or for orders with no group.
' There are three reports: turnover by main group, employee and payment type; article counts per
' main group; and order totals per reference. Each public method finds that cut-off time, loads
' records through SmartList filters, keeps only valid orders, and fills sorted dictionaries held
' in fields. It then builds one OPOS receipt string, or hands the work to a PrintDocument
' PrintPage handler. The page handlers resume across pages through the mCurrentGroup,
' mCurrentEmployee and mCurrentCashEmployee cursors, so these must be zeroed before a print job
' starts.
Imports PELLANOR

Public Class PrintOrders

    ''' <summary>
    ''' Orders loaded by the most recent order-based public call, after CheckValidOrders has removed
    ''' invalid ones. Its Count is printed as the total number of orders in the turnover and
    ''' reference reports.
    ''' </summary>
    Private mOrders As PELLANOR.SmartList(Of Order)
    ''' <summary>
    ''' Set to Nothing when DtgId is 0. The page handlers print the KasseId line only when this is
    ''' set and its ID is above 0.
    ''' </summary>
    Private mSelviFenGroup As SelviFenGroup
    ''' <summary>
    ''' Created on demand by each public method. It supplies the printer name, the logo, the company
    ''' header text and the ShowEmployeeOnDailyStatistics switch.
    ''' </summary>
    Private mSetup As Setup
    ''' <summary>
    ''' Report title chosen by the public method. It is also used as the PrintDocument name and is
    ''' printed under the header.
    ''' </summary>
    Private mHeading As String
    ''' <summary>
    ''' Index of the next main group, or the next reference in the reference report, to draw. It
    ''' lets a later PrintPage call continue where the previous page stopped.
    ''' </summary>
    Private mCurrentGroup As Integer
    ''' <summary>
    ''' In the turnover report, the index of the next employee row. In the article report, the index
    ''' of the next article inside the current main group, reset to 0 after each group.
    ''' </summary>
    Private mCurrentEmployee As Integer
    ''' <summary>
    ''' Index of the next row in the per-employee cash and bank section of the turnover report.
    ''' </summary>
    Private mCurrentCashEmployee As Integer
    ''' <summary>
    ''' Main group name, then article number, then {article name, counted quantity}. Both levels are
    ''' SortedDictionary, so groups and articles print in ordinal key order.
    ''' </summary>
    Private mGroups As New SortedDictionary(Of String, SortedDictionary(Of String, Object()))
    ''' <summary>
    ''' Cash-order line amounts per main group ID. CalculateOrders creates a key here and in
    ''' mCreditTotalprGroup at the same moment, so the two dictionaries always hold the same keys.
    ''' </summary>
    Private mTotalPrGroup As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Trimmed order Reference mapped to {sum of order Amount, number of orders}. The count is
    ''' stored as a Decimal so one array can hold both values.
    ''' </summary>
    Private mTotalPrReference As New SortedDictionary(Of String, Decimal())
    ''' <summary>
    ''' Non-cash order line amounts per main group ID. Its keys match mTotalPrGroup, so a lookup by
    ''' any key of mTotalPrGroup succeeds.
    ''' </summary>
    Private mCreditTotalprGroup As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Cash-order line amounts per line employee ID. Its keys match mCreditTotalprEmployee.
    ''' </summary>
    Private mTotalPrEmployee As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Per order employee ID, the sum of invoice-type payments plus any unpaid remainder of cash
    ''' orders. It is printed in the "Kontanter" column.
    ''' </summary>
    Private mCashPrEmployee As SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Per order employee ID, the sum of cash-order payments whose CashPaymentType is 0 or higher.
    ''' </summary>
    Private mBankPrEmployee As SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Number of cash orders per order employee ID. It has the same keys as mCashPrEmployee and
    ''' mBankPrEmployee because all three are written together.
    ''' </summary>
    Private mCountPrEmployee As SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Sum of every value added to mCashPrEmployee, printed as the total of the "Kontanter" column.
    ''' </summary>
    Private mCashTotal As Decimal
    ''' <summary>
    ''' Sum of every value added to mBankPrEmployee.
    ''' </summary>
    Private mBankTotal As Decimal
    ''' <summary>
    ''' Non-cash order line amounts per line employee ID. Its keys match mTotalPrEmployee.
    ''' </summary>
    Private mCreditTotalprEmployee As New SortedDictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Line amounts of cash orders whose article is marked ExcludeTurnover. These amounts are kept
    ''' out of every group and employee total.
    ''' </summary>
    Private mExcludeTurnover As Decimal
    ''' <summary>
    ''' Line amounts of non-cash orders whose article is marked ExcludeTurnover.
    ''' </summary>
    Private mCreditExcludeTurnover As Decimal
    ''' <summary>
    ''' In the turnover report, the sum of all mTotalPrGroup values. In the reference report, the
    ''' sum of all reference amounts.
    ''' </summary>
    Private mTotal As Decimal
    ''' <summary>
    ''' Sum of all mCreditTotalprGroup values.
    ''' </summary>
    Private mCreditTotal As Decimal
    Private mPrintDocument As System.Drawing.Printing.PrintDocument
    ''' <summary>
    ''' Message for the most recent public call that found nothing to print. It is left untouched
    ''' when a call succeeds.
    ''' </summary>
    Private mError As String

    ''' <summary>
    ''' Read after a public method returns False to get the reason nothing was printed.
    ''' </summary>
    Public ReadOnly Property [Error] As String
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Prints the turnover report for orders whose ReducedTax flag matches ReducedVat. It returns
    ''' False and sets mError when no valid order matches, and returns True after printing. An
    ''' invalid printer raises WarningException instead of returning False. Unlike the overload
    ''' without ReducedVat, type-2 orders here have no upper limit on orderdate.
    ''' </summary>
    Public Function PrintOrdersSinceLastSelviFen(ReducedVat As Boolean, DtgId As Integer) As Boolean

        ' Setup is read once and kept for later calls on the same instance.
        If mSetup Is Nothing Then mSetup = New Setup()

        Dim DTO As Date
        'If not selvifengroup is choosen then use only orders with blank selvifengroup
        If DtgId = 0 Then
            ' The cut-off is the latest datetime of a selvifens row with a positive
            ' CashSpecificationNo and no group. When there is none, isnull returns 0, which
            ' converts to the earliest date the server can give, so every type-2 order qualifies.
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null")
            mSelviFenGroup = Nothing
            ' Type-1 orders qualify when they have no InvoiceNo, or when their InvoiceNo points to
            ' a selvifens row without a cash specification. Type-2 orders qualify by orderdate on
            ' or after the cut-off. The Boolean becomes byte 0 or 1 to match ReducedTax, and the
            ' date uses the invariant month/day/year pattern so the literal does not depend on the
            ' PC culture.
            mOrders = New SmartList(Of Order)("SelviFenGroupID is null and ReducedTax=" & Convert.ToByte(ReducedVat) _
                & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" & DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        Else
            ' Same cut-off lookup as above, limited to the chosen group.
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId)
            mSelviFenGroup = New SelviFenGroup(DtgId)
            ' Same order filter as the no-group branch, with SelviFenGroupID equal to DtgId.
            mOrders = New SmartList(Of Order)("SelviFenGroupID=" & DtgId & " and ReducedTax=" & Convert.ToByte(ReducedVat) _
                & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" & DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        End If

        ' Runs before the count test, so a list that holds only invalid orders takes the "nothing
        ' found" branch.
        CheckValidOrders()

        If mOrders.Count > 0 Then
            ' The heading tells which tax category the report covers.
            If ReducedVat Then
                mHeading = "Omsetning med alternativ mva"
            Else
                mHeading = "Omsetning uten alternativ mva"
            End If

            ' Resets and fills every turnover dictionary and zeroes the cursors. Both print paths
            ' below read only these fields.
            CalculateOrders()

            ' When an OPOS printer is active, the whole report goes out as one receipt string and
            ' no PrintDocument is made.
            If OposPrinter.IsActive Then
                PrintOrders_Opos(OposPrinter.Printer)
            Else
                mPrintDocument = New System.Drawing.Printing.PrintDocument
                ' PrintDocument raises PrintPage again for as long as the handler sets
                ' HasMorePages, and the cursors carry the position from one page to the next.
                AddHandler mPrintDocument.PrintPage, AddressOf Me.PrintOrders_PrintPage


                ' An empty CashPrinter leaves the system default printer in place.
                If mSetup.CashPrinter <> String.Empty Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                End If

                ' An unknown printer name makes IsValid False. The exception surfaces to the
                ' caller, and True is never returned in that case.
                If Not mPrintDocument.PrinterSettings.IsValid Then
                    Throw New System.ComponentModel.WarningException("Ugyldig skriver")
                End If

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
    ''' Prints the turnover report for orders of both tax categories. The order filter matches the
    ''' ReducedVat overload, except that type-2 orders must also have an orderdate no later than the
    ''' server's getdate(). This overload also attaches OnBeginPrint, so the cursors are zeroed at
    ''' the start of its print job.
    ''' </summary>
    Public Function PrintOrdersSinceLastSelviFen(DtgId As Integer) As Boolean

        If mSetup Is Nothing Then mSetup = New Setup()

        Dim DTO As Date
        'If not selvifengroup is choosen then use only orders with blank selvifengroup
        If DtgId = 0 Then
            ' Cut-off lookup for orders without a group, as in the ReducedVat overload.
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null")
            mSelviFenGroup = Nothing
            ' The type-2 branch accepts orderdate values from the cut-off up to the current server
            ' time. Type-1 orders use the same invoice test as the other overloads.
            mOrders = New SmartList(Of Order)("SelviFenGroupID is null and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate<=getdate() and orderdate>='" _
                                          & DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        Else
            ' Cut-off lookup for the chosen group.
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId)
            mSelviFenGroup = New SelviFenGroup(DtgId)
            ' Same filter as the no-group branch, limited to SelviFenGroupID equal to DtgId.
            mOrders = New SmartList(Of Order)("SelviFenGroupID=" & DtgId & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate<=getdate() and orderdate>='" _
                                              & DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        End If

        ' Removes invalid orders before they are counted or summed.
        CheckValidOrders()

        If mOrders.Count > 0 Then
            ' One heading is used for both tax categories.
            mHeading = "Omsetning siden forrige oppgjør"
            CalculateOrders()

            If OposPrinter.IsActive Then
                PrintOrders_Opos(OposPrinter.Printer)
            Else
                mPrintDocument = New System.Drawing.Printing.PrintDocument
                AddHandler mPrintDocument.PrintPage, AddressOf Me.PrintOrders_PrintPage
                ' BeginPrint fires before the first PrintPage, so the cursors start at 0 even if a
                ' previous job left them elsewhere.
                AddHandler mPrintDocument.BeginPrint, AddressOf Me.OnBeginPrint


                If mSetup.CashPrinter <> String.Empty Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                End If

                If Not mPrintDocument.PrinterSettings.IsValid Then
                    Throw New System.ComponentModel.WarningException("Ugyldig skriver")
                End If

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
    ''' Prints quantities per article, grouped by main group name, for order lines dated on or after
    ''' the cut-off. Lines are chosen by the date of the line itself, not by order type or invoice
    ''' status. CheckValidOrders is not used here, and mOrders is left unchanged. It returns False
    ''' with mError set when no line matches.
    ''' </summary>
    Public Function PrintArticlesSinceLastSelviFen(Printer As String, DtgId As Integer) As Boolean

        If mSetup Is Nothing Then mSetup = New Setup()

        Dim DTO As Date
        Dim OrderLines As SmartList(Of OrderLine)
        'If not selvifengroup is choosen then use only orders with blank selvifengroup
        If DtgId = 0 Then
            ' Cut-off lookup for lines whose order has no group.
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null")
            ' The subquery joins each line to its order so that the group test uses the order's
            ' SelviFenGroupID, while the date test uses OrderLineDate. Only line types 0 and 3 are
            ' loaded.
            OrderLines = New SmartList(Of OrderLine)("linetype in (0,3) and orderlineid in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.OrderLineDate>='" & _
                                                       DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "' and orders.selvifengroupid is null)")
            mSelviFenGroup = Nothing
        Else
            ' Cut-off lookup for the chosen group.
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId)
            ' Same line filter, with the order's SelviFenGroupID equal to DtgId.
            OrderLines = New SmartList(Of OrderLine)("linetype in (0,3) and orderlineid in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.OrderLineDate>='" & _
                                                       DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "' and orders.selvifengroupid=" & DtgId & ")")
            ' The group is loaded so that the page header can print its ID and name.
            mSelviFenGroup = New SelviFenGroup(DtgId)
        End If

        If OrderLines.Count > 0 Then
            mHeading = "Antall siden forrige oppgjør"


            ' Every loaded line has type 0 or 3, so CountOrderline counts each one directly rather
            ' than going into its sub-lines.
            For Each line As OrderLine In OrderLines
                CountOrderline(line, mGroups)
            Next

            ' Articles whose main group name is empty are moved under the key "(blank)" so that
            ' the group header is visible. The SortedDictionary then sorts that key by its own
            ' text. Add throws if a main group is literally named "(blank)".
            If mGroups.ContainsKey(String.Empty) Then
                mGroups.Add("(blank)", mGroups.Item(String.Empty))
                mGroups.Remove(String.Empty)
            End If

            If OposPrinter.IsActive Then
                PrintArticles_OPOS(OposPrinter.Printer)
            Else
                mPrintDocument = New System.Drawing.Printing.PrintDocument
                AddHandler mPrintDocument.PrintPage, AddressOf Me.PrintArticles_PrintPage

                ' These are zeroed here because this path does not call CalculateOrders. No
                ' BeginPrint handler is attached on this path.
                mCurrentGroup = 0
                mCurrentEmployee = 0
                mCurrentCashEmployee = 0

                If mSetup.CashPrinter <> String.Empty Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                End If

                If Not mPrintDocument.PrinterSettings.IsValid Then
                    Throw New System.ComponentModel.WarningException("Ugyldig skriver")
                End If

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
    ''' Prints order count and order amount per trimmed Reference. It uses the same order filter as
    ''' the ReducedVat overload without the tax condition, so type-2 orders have no upper date
    ''' limit. It returns False with mError set when no valid order matches.
    ''' </summary>
    Public Function PrintOrderReferenceSinceLastSelviFen(DtgId As Integer) As Boolean

        If mSetup Is Nothing Then mSetup = New Setup()

        Dim DTO As Date
        'If not selvifengroup is choosen then use only orders with blank selvifengroup
        If DtgId = 0 Then
            ' Cut-off and group lookup are done first. The order query below depends on both.
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID is null")
            mSelviFenGroup = Nothing
        Else
            DTO = Database.ExecuteScalar("select isnull(max(datetime),0) from selvifens where CashSpecificationNo>0 and SelviFenGroupID=" & DtgId)
            mSelviFenGroup = New SelviFenGroup(DtgId)
        End If


        If DtgId = 0 Then
            ' Orders without a group: type-1 orders pass the invoice test, and type-2 orders pass
            ' by orderdate on or after the cut-off.
            mOrders = New SmartList(Of Order)("SelviFenGroupID is null and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" _
                                                  & DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        Else
            ' The same filter for the chosen group.
            mOrders = New SmartList(Of Order)("SelviFenGroupID=" & DtgId & " and ((OrderType=1 and (InvoiceNo is null or InvoiceNo=0 or InvoiceNo in (select selvifenid from selvifens where cashspecificationno is null or cashspecificationno=0))) or (ordertype=2 and orderdate>='" _
                                                  & DTO.ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo) & "'))")
        End If

        ' Invalid orders are removed so that neither the reference counts nor the printed order
        ' total include them.
        CheckValidOrders()

        If mOrders.Count > 0 Then
            mHeading = "Omsetning siden forrige oppgjør pr merket"
            ' Fills mTotalPrReference and mTotal and zeroes mCurrentGroup, the only cursor the
            ' reference handler reads.
            CalculateReferences()

            If OposPrinter.IsActive Then
                PrintReference_OPOS(OposPrinter.Printer)
            Else
                mPrintDocument = New System.Drawing.Printing.PrintDocument
                AddHandler mPrintDocument.PrintPage, AddressOf Me.PrintReference_PrintPage

                If mSetup.CashPrinter <> String.Empty Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                End If

                If Not mPrintDocument.PrinterSettings.IsValid Then
                    Throw New System.ComponentModel.WarningException("Ugyldig skriver")
                End If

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
    ''' Groups orders by Reference after trimming. " A" and "A " therefore share one row, while "a"
    ''' and "A" stay apart. For example, orders A 100, A 50 and B 20 give A {150, 2}, B {20, 1} and
    ''' mTotal 170. The dictionary is added to and never cleared here.
    ''' </summary>
    Private Sub CalculateReferences()

        For Each currentOrder As Order In mOrders
            ' The trimmed key is used in every lookup, so the test and the update always address
            ' the same entry.
            If mTotalPrReference.ContainsKey(currentOrder.Reference.Trim) Then
                ' The dictionary holds the array itself, so adding to element 0 changes the stored
                ' entry with no need to write it back.
                mTotalPrReference.Item(currentOrder.Reference.Trim)(0) += currentOrder.Amount
                mTotalPrReference.Item(currentOrder.Reference.Trim)(1) += 1D
            Else
                mTotalPrReference.Add(currentOrder.Reference.Trim, New Decimal() {currentOrder.Amount, 1D})
            End If
        Next

        ' mTotal is recomputed from every entry, so it equals the sum of the printed amount
        ' column.
        mTotal = 0D
        For Each group As Decimal() In mTotalPrReference.Values
            mTotal += group(0)
        Next

        mCurrentGroup = 0
    End Sub

    ''' <summary>
    ''' Removes each order whose IsValid is False.
    ''' </summary>
    Private Sub CheckValidOrders()
        ' Walking from the end means RemoveAt only shifts items that have already been checked.
        ' Removing index 2 of 4 leaves indexes 0 and 1 in place for the next steps.
        For i As Integer = mOrders.Count - 1 To 0 Step -1
            If Not mOrders(i).IsValid Then mOrders.RemoveAt(i)
        Next
    End Sub

    Private Sub CalculateArticles()

        For Each currentOrder As Order In mOrders
            For Each line As OrderLine In currentOrder.OrderLines
                CountOrderline(line, mGroups)
            Next
        Next

        If mGroups.ContainsKey(String.Empty) Then
            mGroups.Add("(blank)", mGroups.Item(String.Empty))
            mGroups.Remove(String.Empty)
        End If

        mCurrentGroup = 0
        mCurrentEmployee = 0
        mCurrentCashEmployee = 0
    End Sub

    Private Sub CalculateOrders()

        ' New dictionaries on every call, so a second report from the same instance does not add
        ' onto the first.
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
        Dim cash As Decimal
        Dim invoice As Decimal
        Dim bank As Decimal

        ' The first part handles payments of cash orders only. The second part, the line loop,
        ' runs for every order type.
        For Each currentOrder As Order In mOrders
            ' For a cash order, cash starts at the order Amount and each payment is subtracted
            ' from it. Types 0 and up go to bank, and types -1 and -7 go to invoice. Any other
            ' negative type only lowers the remainder. Example: Amount 500 with a type-2 payment
            ' of 300 and a type -1 payment of 150 gives bank 300, remainder 50 and invoice 150 +
            ' 50 = 200.
            If currentOrder.OrderType = OrderType.Cash Then
                cash = currentOrder.Amount
                invoice = 0
                bank = 0
                For Each payment As CashPayment In currentOrder.CashPayments
                    cash -= payment.Amount
                    If payment.CashPaymentType >= 0 Then
                        bank += payment.Amount
                    ElseIf payment.CashPaymentType = -1 OrElse payment.CashPaymentType = -7 Then
                        invoice += payment.Amount
                    End If
                Next
                ' An unpaid remainder is added to the invoice column unless the order is a refund
                ' note, in which case it is dropped.
                If cash <> 0 AndAlso Not currentOrder.RefundNote Then
                    invoice += cash
                End If
                ' Payment figures are keyed by the order's employee, while turnover below is keyed
                ' by each line's employee, so the two employee sections can list different people.
                If mCountPrEmployee.ContainsKey(currentOrder.Employee.ID) Then
                    mCountPrEmployee(currentOrder.Employee.ID) += 1
                    mCashPrEmployee(currentOrder.Employee.ID) += invoice
                    mBankPrEmployee(currentOrder.Employee.ID) += bank
                Else
                    mCountPrEmployee(currentOrder.Employee.ID) = 1
                    mCashPrEmployee(currentOrder.Employee.ID) = invoice
                    mBankPrEmployee(currentOrder.Employee.ID) = bank
                End If

                mCashTotal += invoice
                mBankTotal += bank
            End If

            ' Each line is sorted three ways: excluded articles by order type, then employee, then
            ' main group. Cash orders fill the first column and every other order type fills the
            ' credit column.
            For Each line As OrderLine In currentOrder.OrderLines
                If line.Article.ExcludeTurnover Then
                    If currentOrder.OrderType = OrderType.Cash Then
                        mExcludeTurnover += line.Amount
                    Else
                        mCreditExcludeTurnover += line.Amount
                    End If
                Else
                    ' Employee and group keys are tested only on the cash dictionary. This is
                    ' sound because the else branch always creates the key in both dictionaries,
                    ' one side with the amount and the other with 0.
                    If mTotalPrEmployee.ContainsKey(line.Employee.ID) Then
                        If currentOrder.OrderType = OrderType.Cash Then
                            mTotalPrEmployee(line.Employee.ID) += line.Amount
                        Else
                            mCreditTotalprEmployee(line.Employee.ID) += line.Amount
                        End If
                    Else
                        ' When a key is first seen, the opposite column is set to 0 so the page
                        ' handler can read both columns for every key.
                        If currentOrder.OrderType = OrderType.Cash Then
                            mTotalPrEmployee(line.Employee.ID) = line.Amount
                            mCreditTotalprEmployee(line.Employee.ID) = 0D
                        Else
                            mTotalPrEmployee(line.Employee.ID) = 0D
                            mCreditTotalprEmployee(line.Employee.ID) = line.Amount
                        End If
                    End If
                    ' Same two-column update for the article's main group, keyed by group ID.
                    If mTotalPrGroup.ContainsKey(line.Article.MainGroup.ID) Then
                        If currentOrder.OrderType = OrderType.Cash Then
                            mTotalPrGroup(line.Article.MainGroup.ID) += line.Amount
                        Else
                            mCreditTotalprGroup(line.Article.MainGroup.ID) += line.Amount
                        End If
                    Else
                        If currentOrder.OrderType = OrderType.Cash Then
                            mTotalPrGroup(line.Article.MainGroup.ID) = line.Amount
                            mCreditTotalprGroup(line.Article.MainGroup.ID) = 0D
                        Else
                            mTotalPrGroup(line.Article.MainGroup.ID) = 0D
                            mCreditTotalprGroup(line.Article.MainGroup.ID) = line.Amount
                        End If
                    End If
                End If
            Next
        Next

        ' Totals are taken from the group dictionaries after the loop, so they leave out
        ' excluded-turnover lines. For example, cash lines of 100 and 40 in two groups plus an
        ' excluded 25 give mTotal 140 and mExcludeTurnover 25.
        For Each amount As Decimal In mTotalPrGroup.Values
            mTotal += amount
        Next

        For Each amount As Decimal In mCreditTotalprGroup.Values
            mCreditTotal += amount
        Next


        ' Zeroed so that the first PrintPage call starts every section from its first row.
        mCurrentGroup = 0
        mCurrentEmployee = 0
        mCurrentCashEmployee = 0

    End Sub

    ''' <summary>
    ''' Attached only to the PrintDocument of the two-argument-free overload, where it zeroes the
    ''' cursors before the first page.
    ''' </summary>
    Private Sub OnBeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        mCurrentGroup = 0
        mCurrentEmployee = 0
        mCurrentCashEmployee = 0
    End Sub

    ''' <summary>
    ''' Draws one page of the turnover report. Each page repeats the company header. The sections
    ''' follow: main groups, then employees and cash and bank per employee when enabled, then
    ''' excluded turnover, then the footer. When a section lacks room, the handler sets HasMorePages
    ''' and returns. On the next call, sections whose cursor has reached the end are skipped
    ''' entirely, so their rows and totals are not drawn twice.
    ''' </summary>
    Private Sub PrintOrders_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim logo As Drawing.Image = mSetup.Logo
        Dim centerFormat As New Drawing.StringFormat
        centerFormat.Alignment = Drawing.StringAlignment.Center
        centerFormat.FormatFlags = Drawing.StringFormatFlags.NoWrap
        Dim rightformat As New Drawing.StringFormat
        rightformat.Alignment = Drawing.StringAlignment.Far
        rightformat.FormatFlags = 0
        Dim theFont As System.Drawing.Font = New Font("Arial", 10)
        ' The layout is a fixed 280-unit-wide column, suited to narrow receipt paper. Only the
        ' bottom limit comes from the page settings.
        Dim LeftMargin As Integer = 0
        Dim TopMargin As Integer = 0
        Dim RightMargin As Integer = 280
        Dim BottomMargin As Single = e.PageSettings.PrintableArea.Height
        Dim LogoHeight As Integer = 80
        If logo IsNot Nothing Then
            ' The logo is scaled to 80 units high, keeping its aspect ratio. If that makes it
            ' wider than 280, the width becomes 260 and the height is recomputed. Example: a
            ' 400×100 image gives width 320, which is then set to width 260 and height 65.
            Dim LogoWidth As Integer = ((LogoHeight * logo.Width) / logo.Height)
            If LogoWidth > 280 Then
                LogoWidth = 260
                LogoHeight = ((LogoWidth * logo.Height) / logo.Width)
            End If
            ' Centers the logo in the column. With width 260 this gives 140 − 130 = 10.
            Dim CenterLogo As Integer = ((RightMargin - LeftMargin) / 2 - LogoWidth / 2) + LeftMargin
            e.Graphics.DrawImage(logo, New Rectangle(CenterLogo, TopMargin, LogoWidth, LogoHeight))
            TopMargin += LogoHeight
        End If

        'Name and address
        e.Graphics.DrawString(mSetup.Name, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
        TopMargin += 1

        'Dato og kassenr
        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), theFont, Brushes.Black, 0, TopMargin)
        TopMargin += theFont.Height

        'Selvifen groupname
        If mSelviFenGroup IsNot Nothing AndAlso mSelviFenGroup.ID > 0 Then
            If mSelviFenGroup.ID > 0 Then
                TopMargin += 5
                e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFenGroup.ID & " (" & mSelviFenGroup.Name & ")", theFont, Brushes.Black, 0, TopMargin)
                TopMargin += theFont.Height
            End If
        End If

        TopMargin += 10
        'Heading
        e.Graphics.DrawString(mHeading, New Font("Arial", 13), Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, New Font("Arial", 15).Height), centerFormat)
        TopMargin += New Font("Arial", 15).Height + 10

        ' Column headers: cash sales are right-aligned in 100–190 and credit in 190–280. The rows
        ' below use the same boxes.
        e.Graphics.DrawString("Kassesalg", theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
        e.Graphics.DrawString("Kreditt", theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
        TopMargin += theFont.Height

        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
        TopMargin += 5

        ' The sorted keys are copied to an array so that mCurrentGroup means the same position on
        ' every page. An empty dictionary gives an empty array, and the section is skipped.
        Dim list(mTotalPrGroup.Count - 1) As Integer
        mTotalPrGroup.Keys.CopyTo(list, 0)
        If mCurrentGroup < list.Length Then
            e.Graphics.DrawString("Varegrupper", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
            TopMargin += theFont.Height

            While mCurrentGroup < list.Length
                ' Stops 40 units before the bottom, leaving room for the row about to be drawn.
                If TopMargin + 40 > BottomMargin Then
                    e.HasMorePages = True
                    Exit Sub
                End If

                ' Builds a MainGroup from its ID for each row to get the printed name.
                e.Graphics.DrawString(New MainGroup(list(mCurrentGroup)).Name, New Font("Arial", 10), Brushes.Black, New Rectangle(0, TopMargin, 100, theFont.Height))
                e.Graphics.DrawString(Format(mTotalPrGroup(list(mCurrentGroup)), "n"), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
                ' Safe to index by the cash key because CalculateOrders keeps both group
                ' dictionaries on the same keys.
                e.Graphics.DrawString(Format(mCreditTotalprGroup(list(mCurrentGroup)), "n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
                TopMargin += 15
                mCurrentGroup += 1
            End While

            ' The totals line is reached only on the page where the last group row was drawn.
            e.Graphics.DrawLine(Pens.Black, 0, TopMargin, RightMargin, TopMargin)
            TopMargin += 5
            e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
            e.Graphics.DrawString(Format(mTotal, "n"), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
            e.Graphics.DrawString(Format(mCreditTotal, "n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
            TopMargin += theFont.Height
            e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
            TopMargin += 2
            e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
            TopMargin += 20
        End If

        ' Both employee sections depend on this setting, and the excluded-turnover section and
        ' footer still print without it.
        If mSetup.ShowEmployeeOnDailyStatistics Then
            Dim employees(mTotalPrEmployee.Count - 1) As Integer
            mTotalPrEmployee.Keys.CopyTo(employees, 0)
            If mCurrentEmployee < employees.Length Then
                ' Needs room for the section title plus one row before starting the employee
                ' section.
                If TopMargin + theFont.Height + 15 > BottomMargin Then
                    e.HasMorePages = True
                    Exit Sub
                End If
                e.Graphics.DrawString("Medarbeidere", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
                TopMargin += theFont.Height

                While mCurrentEmployee < employees.Length
                    ' Each employee row needs one line height plus 22 units of margin.
                    If TopMargin + theFont.Height + 22 > BottomMargin Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    e.Graphics.DrawString(New Employee(employees(mCurrentEmployee)).Name, New Font("Arial", 10), Brushes.Black, New Rectangle(0, TopMargin, 100, theFont.Height))
                    e.Graphics.DrawString(Format(mTotalPrEmployee(employees(mCurrentEmployee)), "n"), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
                    e.Graphics.DrawString(Format(mCreditTotalprEmployee(employees(mCurrentEmployee)), "n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
                    TopMargin += theFont.GetHeight(e.Graphics)
                    mCurrentEmployee += 1
                End While

                e.Graphics.DrawLine(Pens.Black, 0, TopMargin, RightMargin, TopMargin)
                TopMargin += 5
                e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
                ' The employee section repeats the group totals, since both sections sum the same
                ' non-excluded line amounts.
                e.Graphics.DrawString(Format(mTotal, "n"), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
                e.Graphics.DrawString(Format(mCreditTotal, "n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
                TopMargin += theFont.Height
                e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
                TopMargin += 2
                e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
                TopMargin += 10
            End If

            ' This section lists only employees who took payment on cash orders, which can differ
            ' from the list above.
            Dim employeesCash(mCashPrEmployee.Count - 1) As Integer
            mCashPrEmployee.Keys.CopyTo(employeesCash, 0)
            If mCurrentCashEmployee < employeesCash.Length Then
                ' Needs room for the header line of this section before drawing it.
                If TopMargin + theFont.GetHeight(e.Graphics) + 1 > BottomMargin Then
                    e.HasMorePages = True
                    Exit Sub
                End If

                e.Graphics.DrawString("#", theFont, Brushes.Black, New Rectangle(80, TopMargin, 20, theFont.Height), rightformat)
                e.Graphics.DrawString("Kontanter", theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
                e.Graphics.DrawString("Bankkort", theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
                TopMargin += theFont.GetHeight(e.Graphics)
                e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
                TopMargin += 1

                While mCurrentCashEmployee < employeesCash.Length
                    ' Reserves two line heights plus 7 units, covering the row and part of the
                    ' totals block.
                    If TopMargin + theFont.GetHeight(e.Graphics) * 2 + 7 > BottomMargin Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    e.Graphics.DrawString(New Employee(employeesCash(mCurrentCashEmployee)).Name, New Font("Arial", 10), Brushes.Black, New Rectangle(0, TopMargin, 70, theFont.Height))
                    ' Columns are the order count at 70–100, invoice plus unpaid at 100–190, and
                    ' bank at 190–280.
                    e.Graphics.DrawString(mCountPrEmployee(employeesCash(mCurrentCashEmployee)).ToString("0"), theFont, Brushes.Black, New Rectangle(70, TopMargin, 30, theFont.Height), rightformat)
                    e.Graphics.DrawString(mCashPrEmployee(employeesCash(mCurrentCashEmployee)).ToString("n"), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
                    e.Graphics.DrawString(mBankPrEmployee(employeesCash(mCurrentCashEmployee)).ToString("n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
                    TopMargin += theFont.GetHeight(e.Graphics)
                    mCurrentCashEmployee += 1
                End While

                e.Graphics.DrawLine(Pens.Black, 0, TopMargin, RightMargin, TopMargin)
                TopMargin += 5
                e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
                ' The totals line shows the cash and bank sums only, with no order count.
                e.Graphics.DrawString(mCashTotal.ToString("n"), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
                e.Graphics.DrawString(mBankTotal.ToString("n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
                TopMargin += theFont.Height
                e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
                TopMargin += 2
                e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
            End If
        End If

        TopMargin += 10
        ' Printed only when the cash-side excluded amount is positive. A credit-only excluded
        ' amount does not bring up this line.
        If mExcludeTurnover > 0D Then
            ' Reserves room for the excluded line, its double rule and the footer, so the footer
            ' is never left alone on a later page.
            If TopMargin + 47 + theFont.Height > BottomMargin Then
                e.HasMorePages = True
                Exit Sub
            End If

            e.Graphics.DrawString("Unntatt statistikk", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
            e.Graphics.DrawString(Format(mExcludeTurnover, "n"), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
            e.Graphics.DrawString(Format(mCreditExcludeTurnover, "n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
            TopMargin += 15
            e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
            TopMargin += 2
            e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
            TopMargin += 10
        End If
        e.Graphics.DrawString("Beløp er ikke avrundet og inkl. mva", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
        TopMargin += 20
        ' The count is of the valid orders that are left after CheckValidOrders.
        e.Graphics.DrawString("Totalt antall ordre " & mOrders.Count, New Font("Arial", 10), Brushes.Black, 0, TopMargin)
    End Sub

    ''' <summary>
    ''' Builds the whole turnover report as one string with OposPrinter formatting tokens and sends
    ''' it to the receipt station in a single PrintNormal call. There are no pages and no cursors.
    ''' Name columns are cut so that the two right-aligned 12-character amount columns fit within
    ''' RecLineChars. For example, 42 characters leaves 18 for a name.
    ''' </summary>
    Private Sub PrintOrders_Opos(p As Microsoft.PointOfService.PosPrinter)
        Dim SpaceForNumbers As Integer = p.RecLineChars
        Dim printstring As New System.Text.StringBuilder

        'Start printing
        printstring.Append(OposPrinter.PrintTopLogo)
        ' The phone and fax line is built only from non-empty parts, and it is left out when both
        ' are empty.
        Dim tlf As String = String.Empty
        If mSetup.Telephone <> String.Empty Then tlf = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If tlf <> String.Empty Then
                tlf &= " Fax: " & mSetup.Telefax
            Else
                tlf = "Fax: " & mSetup.Telefax
            End If
        End If

        If tlf <> String.Empty Then
            printstring.AppendLine(OposPrinter.AlignC & tlf)
        End If

        'Name and address
        printstring.AppendLine()

        'Date
        printstring.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mHeading)
        printstring.AppendLine()
        printstring.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & Now.ToString("g"))
        printstring.AppendLine()



        'Subheaders
        printstring.Append(OposPrinter.AlignR)
        ' The column titles are padded to 12 characters, the same width as the amount columns
        ' printed below them.
        printstring.Append("Kassesalg".PadLeft(12))
        printstring.AppendLine("Kreditt".PadLeft(12))
        printstring.Append(OposPrinter.Reset)
        printstring.AppendLine(StrDup(SpaceForNumbers, "-"))

        'Printing Maingroups
        If mTotalPrGroup.Count > 0 Then
            printstring.Append(OposPrinter.Bold)
            printstring.AppendLine("Varegrupper")
            printstring.Append(OposPrinter.Reset)

            For Each group As KeyValuePair(Of Integer, Decimal) In mTotalPrGroup
                ' Names are cut with Left to RecLineChars − 24, so the name and two amounts fit on
                ' one receipt line.
                printstring.AppendLine(OposPrinter.MakeLine(Left((New MainGroup(group.Key)).Name, SpaceForNumbers - 24), Nothing, group.Value.ToString("n").PadLeft(12) & mCreditTotalprGroup(group.Key).ToString("n").PadLeft(12)))
            Next

            ' A totals line is printed only when there is more than one group, because for one
            ' group it would repeat that row.
            If mTotalPrGroup.Count > 1 Then
                printstring.AppendLine(StrDup(SpaceForNumbers, "-"))
                printstring.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mTotal.ToString("n").PadLeft(12) & mCreditTotal.ToString("n").PadLeft(12)))
            End If
        End If

        'Printing Employees
        If mSetup.ShowEmployeeOnDailyStatistics Then

            printstring.AppendLine()
            printstring.AppendLine(OposPrinter.Bold & "Medarbeidere")
            printstring.Append(OposPrinter.Reset)

            For Each emp As KeyValuePair(Of Integer, Decimal) In mTotalPrEmployee
                ' Same layout as the group rows, using the line-employee turnover dictionaries.
                printstring.AppendLine(OposPrinter.MakeLine(Left((New Employee(emp.Key)).Name, SpaceForNumbers - 24), Nothing, emp.Value.ToString("n").PadLeft(12) & mCreditTotalprEmployee(emp.Key).ToString("n").PadLeft(12)))
            Next

            If mTotalPrEmployee.Count > 1 Then
                printstring.AppendLine(StrDup(SpaceForNumbers, "-"))
                printstring.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mTotal.ToString("n").PadLeft(12) & mCreditTotal.ToString("n").PadLeft(12)))
            End If

            'Printing Employees Cash
            printstring.AppendLine()
            ' The count column is 4 characters wide, so the name width below is RecLineChars − 28.
            printstring.Append(OposPrinter.AlignR & "#".PadLeft(4))
            printstring.Append("Kontanter".PadLeft(12))
            printstring.AppendLine("Bankkort".PadLeft(12))
            printstring.Append(OposPrinter.Reset)
            printstring.AppendLine(StrDup(SpaceForNumbers, "-"))

            For Each emp As KeyValuePair(Of Integer, Decimal) In mCashPrEmployee
                ' Count, invoice plus unpaid, and bank for each order employee. The count is
                ' formatted with no decimals and padded to 4.
                printstring.AppendLine(OposPrinter.MakeLine(Left((New Employee(emp.Key)).Name, SpaceForNumbers - 28), Nothing, mCountPrEmployee(emp.Key).ToString("0").PadLeft(4) & emp.Value.ToString("n").PadLeft(12) & mBankPrEmployee(emp.Key).ToString("n").PadLeft(12)))
            Next

            If mCashPrEmployee.Count > 1 Then
                printstring.AppendLine(StrDup(SpaceForNumbers, "-"))
                ' The total has no count column, so its two amounts end up right-aligned under the
                ' cash and bank columns.
                printstring.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mCashTotal.ToString("n").PadLeft(12) & mBankTotal.ToString("n").PadLeft(12)))
            End If
        End If

        'Printing Exclude Turnovet
        If mExcludeTurnover > 0D Then
            printstring.AppendLine()
            printstring.AppendLine(OposPrinter.MakeLine("Unntatt statistikk", Nothing, mExcludeTurnover.ToString("n").PadLeft(12) & mCreditExcludeTurnover.ToString("n").PadLeft(12)))
        End If

        'End
        printstring.AppendLine()
        printstring.AppendLine("Beløp er ikke avrundet og inkl. mva")
        printstring.AppendLine("Totalt antall ordre " & mOrders.Count)
        ' FeedCut closes the receipt. The string is sent to the printer only after it is complete.
        printstring.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, printstring.ToString)
    End Sub

    ''' <summary>
    ''' Draws one page of the article count report. mCurrentGroup walks the sorted main group names
    ''' and mCurrentEmployee walks the articles inside the current group. When a page ends in the
    ''' middle of a group, the next page draws that group's name again before continuing with its
    ''' remaining articles. Each row shows article number at 0–70, name at 75–195 and quantity
    ''' right-aligned at 205–280.
    ''' </summary>
    Private Sub PrintArticles_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim logo As Drawing.Image = mSetup.Logo
        Dim centerFormat As New Drawing.StringFormat
        centerFormat.Alignment = Drawing.StringAlignment.Center
        centerFormat.FormatFlags = Drawing.StringFormatFlags.NoWrap
        Dim rightformat As New Drawing.StringFormat
        rightformat.Alignment = Drawing.StringAlignment.Far
        rightformat.FormatFlags = 0
        Dim theFont As System.Drawing.Font = New Font("Arial", 10)
        Dim theFontBold As System.Drawing.Font = New Font("Arial", 10, FontStyle.Bold)
        Dim LeftMargin As Integer = 0
        Dim TopMargin As Integer = 0
        Dim RightMargin As Integer = 280
        Dim LogoHeight As Integer = 80
        Dim BottomMargin As Single = e.PageSettings.PrintableArea.Height
        If logo IsNot Nothing Then
            Dim LogoWidth As Integer = ((LogoHeight * logo.Width) / logo.Height)
            If LogoWidth > 280 Then
                LogoWidth = 260
                LogoHeight = ((LogoWidth * logo.Height) / logo.Width)
            End If
            Dim CenterLogo As Integer = ((RightMargin - LeftMargin) / 2 - LogoWidth / 2) + LeftMargin
            e.Graphics.DrawImage(logo, New Rectangle(CenterLogo, TopMargin, LogoWidth, LogoHeight))
            TopMargin += LogoHeight
        End If

        'Name and address
        e.Graphics.DrawString(mSetup.Name, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
        TopMargin += 1

        'Dato og kassenr
        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), theFont, Brushes.Black, 0, TopMargin)
        TopMargin += theFont.Height

        'Selvifen groupname
        If mSelviFenGroup IsNot Nothing AndAlso mSelviFenGroup.ID > 0 Then
            If mSelviFenGroup.ID > 0 Then
                TopMargin += 5
                e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFenGroup.ID & " (" & mSelviFenGroup.Name & ")", theFont, Brushes.Black, 0, TopMargin)
                TopMargin += theFont.Height
            End If
        End If

        TopMargin += 10
        'Heading
        e.Graphics.DrawString(mHeading, New Font("Arial", 13), Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, New Font("Arial", 15).Height), centerFormat)
        TopMargin += New Font("Arial", 15).Height + 10

        'Subheader
        e.Graphics.DrawString("Ant", theFont, Brushes.Black, New Rectangle(240, TopMargin, 40, theFont.Height), rightformat)
        TopMargin += theFont.Height
        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)

        'Print Main groups
        TopMargin += 5
        ' The sorted group names are copied so the cursor index refers to the same group on every
        ' page.
        Dim MainGroups(mGroups.Count - 1) As String
        mGroups.Keys.CopyTo(MainGroups, 0)
        While mCurrentGroup < MainGroups.Length
            ' A group is started only if its bold name and at least one article line fit.
            If TopMargin + theFontBold.Height + theFont.Height > BottomMargin Then
                e.HasMorePages = True
                Exit Sub
            End If
            e.Graphics.DrawString(MainGroups(mCurrentGroup), theFontBold, Brushes.Black, 0, TopMargin)
            TopMargin += theFontBold.Height

            'Print articles
            Dim Articles(mGroups(MainGroups(mCurrentGroup)).Count - 1) As String
            ' Article numbers are copied in sorted order for the inner cursor.
            mGroups(MainGroups(mCurrentGroup)).Keys.CopyTo(Articles, 0)
            While mCurrentEmployee < Articles.Length
                ' Each article row only needs one line height, since no totals block follows
                ' inside the group.
                If TopMargin + theFont.Height > BottomMargin Then
                    e.HasMorePages = True
                    Exit Sub
                End If
                e.Graphics.DrawString(Articles(mCurrentEmployee), theFont, Brushes.Black, New Rectangle(0, TopMargin, 70, theFont.Height))
                e.Graphics.DrawString(mGroups(MainGroups(mCurrentGroup))(Articles(mCurrentEmployee))(0), theFont, Brushes.Black, New Rectangle(75, TopMargin, 120, theFont.Height))
                ' The quantity is formatted "n" here, while the receipt version uses "0.###".
                e.Graphics.DrawString(Format(mGroups(MainGroups(mCurrentGroup))(Articles(mCurrentEmployee))(1), "n"), theFont, Brushes.Black, New Rectangle(205, TopMargin, 75, theFont.Height), rightformat)
                TopMargin += theFont.Height
                mCurrentEmployee += 1
            End While
            ' The inner cursor is reset only after a group is finished, so a page break keeps its
            ' position within the group.
            mCurrentEmployee = 0
            TopMargin += 5
            mCurrentGroup += 1
        End While

        e.Graphics.DrawLine(Pens.Black, 0, TopMargin, RightMargin, TopMargin)
        TopMargin += 10
        ' The footer text and the separator line are drawn only after all groups are done.
        e.Graphics.DrawString("Kontant, kreditt og parkerte ordre er med", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
    End Sub

    ''' <summary>
    ''' Builds the article count report as one fixed-width receipt string. Each row is the article
    ''' number padded or cut to 10 characters, the name padded or cut to RecLineChars − 15, and the
    ''' quantity padded to 5. With 42 characters that is 10 + 27 + 5. PadLeft does not shorten, so a
    ''' quantity longer than 5 characters makes that row wider.
    ''' </summary>
    Private Sub PrintArticles_OPOS(p As Microsoft.PointOfService.PosPrinter)
        Dim SpaceForNumbers As Integer = p.RecLineChars
        Dim printstring As New System.Text.StringBuilder

        'Start printing
        printstring.Append(OposPrinter.PrintTopLogo)
        Dim tlf As String = String.Empty
        If mSetup.Telephone <> String.Empty Then tlf = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If tlf <> String.Empty Then
                tlf &= " Fax: " & mSetup.Telefax
            Else
                tlf = "Fax: " & mSetup.Telefax
            End If
        End If

        If tlf <> String.Empty Then
            printstring.AppendLine(OposPrinter.AlignC & tlf)
        End If

        'Name and address
        printstring.AppendLine()

        'Date
        printstring.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mHeading)
        printstring.AppendLine()
        printstring.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & Now.ToString("g"))

        printstring.AppendLine(OposPrinter.AlignR & "Ant")
        printstring.Append(OposPrinter.Reset)
        printstring.AppendLine(StrDup(SpaceForNumbers, "-"))

        ' Iterates the sorted dictionaries directly, so groups and articles appear in the same
        ' order as in the page version.
        For Each mainGroupItem As KeyValuePair(Of String, SortedDictionary(Of String, Object())) In mGroups
            printstring.Append(OposPrinter.Bold)
            printstring.AppendLine(mainGroupItem.Key)
            printstring.Append(OposPrinter.Reset)

            For Each articleItem As KeyValuePair(Of String, Object()) In mainGroupItem.Value
                ' Padding before Substring makes sure there are at least 10 characters to cut, so
                ' short article numbers do not throw.
                printstring.Append(articleItem.Key.PadRight(10).Substring(0, 10))
                ' The same pad-then-cut gives the name exactly RecLineChars − 15 characters.
                printstring.Append(CType(articleItem.Value(0).ToString.PadRight(SpaceForNumbers - 15), String).Substring(0, SpaceForNumbers - 15))
                ' "0.###" shows up to three decimals with no trailing zeros, so 3 prints as "3"
                ' and 2.5 as "2.5".
                printstring.AppendLine(DirectCast(articleItem.Value(1), Decimal).ToString("0.###").PadLeft(5))
            Next
        Next

        printstring.AppendLine()
        printstring.AppendLine("Kontant, kreditt og parkerte ordre er med")

        printstring.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, printstring.ToString)
    End Sub

    ''' <summary>
    ''' Draws one page of the per-reference report, with only mCurrentGroup as its cursor. Rows show
    ''' the reference, its order count and its summed amount. The totals line uses mOrders.Count and
    ''' mTotal, so it matches the sums of the two columns.
    ''' </summary>
    Private Sub PrintReference_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim logo As Drawing.Image = mSetup.Logo
        Dim centerFormat As New Drawing.StringFormat
        centerFormat.Alignment = Drawing.StringAlignment.Center
        centerFormat.FormatFlags = Drawing.StringFormatFlags.NoWrap
        Dim rightformat As New Drawing.StringFormat
        rightformat.Alignment = Drawing.StringAlignment.Far
        rightformat.FormatFlags = 0
        Dim theFont As System.Drawing.Font = New Font("Arial", 10)
        Dim LeftMargin As Integer = 0
        Dim TopMargin As Integer = 0
        Dim RightMargin As Integer = 280
        Dim BottomMargin As Single = e.PageSettings.PrintableArea.Height
        Dim LogoHeight As Integer = 80
        If logo IsNot Nothing Then
            Dim LogoWidth As Integer = ((LogoHeight * logo.Width) / logo.Height)
            If LogoWidth > 280 Then
                LogoWidth = 260
                LogoHeight = ((LogoWidth * logo.Height) / logo.Width)
            End If
            Dim CenterLogo As Integer = ((RightMargin - LeftMargin) / 2 - LogoWidth / 2) + LeftMargin
            e.Graphics.DrawImage(logo, New Rectangle(CenterLogo, TopMargin, LogoWidth, LogoHeight))
            TopMargin += LogoHeight
        End If

        'Name and address
        e.Graphics.DrawString(mSetup.Name, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, theFont, Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, theFont.Height), centerFormat)
        TopMargin += theFont.Height
        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
        TopMargin += 1

        'Dato og kassenr
        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), theFont, Brushes.Black, 0, TopMargin)
        TopMargin += theFont.Height

        'Selvifen groupname
        If mSelviFenGroup IsNot Nothing AndAlso mSelviFenGroup.ID > 0 Then
            If mSelviFenGroup.ID > 0 Then
                TopMargin += 5
                e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFenGroup.ID & " (" & mSelviFenGroup.Name & ")", theFont, Brushes.Black, 0, TopMargin)
                TopMargin += theFont.Height
            End If
        End If

        TopMargin += 10
        'Heading
        e.Graphics.DrawString(mHeading, New Font("Arial", 13), Brushes.Black, New Rectangle(LeftMargin, TopMargin, RightMargin, New Font("Arial", 15).Height), centerFormat)
        TopMargin += New Font("Arial", 15).Height + 10

        ' Column titles: reference at the left, count at 100–190 and amount at 190–280.
        e.Graphics.DrawString("Merket", theFont, Brushes.Black, 0, TopMargin)
        e.Graphics.DrawString("Antall", theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
        e.Graphics.DrawString("Beløp", theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
        TopMargin += theFont.Height

        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
        TopMargin += 5

        ' The sorted references are copied so mCurrentGroup refers to the same row on every page.
        Dim list(mTotalPrReference.Count - 1) As String
        mTotalPrReference.Keys.CopyTo(list, 0)
        ' Compared with the dictionary count, which equals the array length copied just above.
        While mCurrentGroup < mTotalPrReference.Count
            ' Each row needs one line height plus 22 units, leaving room for the closing rules.
            If TopMargin + theFont.Height + 22 > BottomMargin Then
                e.HasMorePages = True
                Exit Sub
            End If

            e.Graphics.DrawString(list(mCurrentGroup), New Font("Arial", 10), Brushes.Black, New Rectangle(0, TopMargin, 100, theFont.Height))
            ' Element 1 is the order count and element 0 is the amount.
            e.Graphics.DrawString(mTotalPrReference(list(mCurrentGroup))(1), theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
            e.Graphics.DrawString(Format(mTotalPrReference(list(mCurrentGroup))(0), "n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
            TopMargin += 15
            mCurrentGroup += 1
        End While

        e.Graphics.DrawLine(Pens.Black, 0, TopMargin, RightMargin, TopMargin)
        TopMargin += 5
        e.Graphics.DrawString("Totalt", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
        ' This equals the sum of the count column because every valid order adds 1 to exactly one
        ' reference.
        e.Graphics.DrawString(mOrders.Count, theFont, Brushes.Black, New Rectangle(100, TopMargin, 90, theFont.Height), rightformat)
        e.Graphics.DrawString(Format(mTotal, "n"), theFont, Brushes.Black, New Rectangle(190, TopMargin, 90, theFont.Height), rightformat)
        TopMargin += theFont.Height
        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
        TopMargin += 2
        e.Graphics.DrawLine(Pens.Black, LeftMargin, TopMargin, RightMargin, TopMargin)
        TopMargin += 10
        e.Graphics.DrawString("Beløp er ordretotal ink.mva og ikke avrundet", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
        TopMargin += theFont.Height
        e.Graphics.DrawString("Parkerte ordre er ikke med", New Font("Arial", 10), Brushes.Black, 0, TopMargin)
    End Sub

    ''' <summary>
    ''' Builds the per-reference report as one receipt string. References are cut to RecLineChars −
    ''' 17, leaving room for a 5-character count and a 12-character amount.
    ''' </summary>
    Private Sub PrintReference_OPOS(p As Microsoft.PointOfService.PosPrinter)
        Dim SpaceForNumbers As Integer = p.RecLineChars
        Dim printstring As New System.Text.StringBuilder

        'Start printing
        printstring.Append(OposPrinter.PrintTopLogo)
        Dim tlf As String = String.Empty
        If mSetup.Telephone <> String.Empty Then tlf = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If tlf <> String.Empty Then
                tlf &= " Fax: " & mSetup.Telefax
            Else
                tlf = "Fax: " & mSetup.Telefax
            End If
        End If

        If tlf <> String.Empty Then
            printstring.AppendLine(OposPrinter.AlignC & tlf)
        End If

        'Name and address
        printstring.AppendLine()

        'Date
        printstring.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mHeading)
        printstring.AppendLine()
        printstring.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & Now.ToString("g"))
        ' Reset comes after the centered date, so the column titles start from default formatting.
        printstring.AppendLine(OposPrinter.Reset)
        printstring.Append("Merket")
        printstring.Append(OposPrinter.AlignR)
        printstring.Append("Antall".PadLeft(5))
        printstring.AppendLine("Beløp".PadLeft(12))
        printstring.Append(OposPrinter.Reset)
        printstring.AppendLine(StrDup(SpaceForNumbers, "-"))

        For Each group As KeyValuePair(Of String, Decimal()) In mTotalPrReference
            ' The Decimal count is formatted "0" so it prints as a whole number.
            printstring.AppendLine(OposPrinter.MakeLine(Left(group.Key, SpaceForNumbers - 17), Nothing, group.Value(1).ToString("0").PadLeft(5) & group.Value(0).ToString("n").PadLeft(12)))
        Next

        printstring.AppendLine(StrDup(SpaceForNumbers, "-"))
        ' The totals line has the same two columns, using the valid order count and mTotal.
        printstring.AppendLine(OposPrinter.MakeLine("Totalt", Nothing, mOrders.Count.ToString.PadLeft(5) & mTotal.ToString("n").PadLeft(12)))
        printstring.AppendLine()
        printstring.AppendLine("Beløp er ordretotal ink.mva og ikke avrundet")
        printstring.AppendLine("Parkerte ordre er ikke med")
        printstring.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, printstring.ToString)
    End Sub

    ''' <summary>
    ''' Adds one order line's quantity to Groups under its article's main group name and article
    ''' number. Lines of type 0 or 3 are counted. Any other type is not counted itself, and its
    ''' SubOrderLines are processed recursively, so nested lines at any depth add up. The article
    ''' name is stored from the first line seen for that article number. Example: two type-0 lines
    ''' of article 100 in group X with counts 2 and 3 give X → 100 → {name, 5}.
    ''' </summary>
    Private Sub CountOrderline(ByVal CurrentLine As OrderLine, ByRef Groups As System.Collections.Generic.SortedDictionary(Of String, System.Collections.Generic.SortedDictionary(Of String, Object())))

        ' Or evaluates both sides. Here that only costs reading LineType twice.
        If CurrentLine.LineType = 0 Or CurrentLine.LineType = 3 Then
            If Groups.ContainsKey(CurrentLine.Article.MainGroup.Name) Then
                'Already i group
                If Groups.Item(CurrentLine.Article.MainGroup.Name).ContainsKey(CurrentLine.Article.ArticleNo) Then
                    'Already i article
                    Dim x = Groups.Item(CurrentLine.Article.MainGroup.Name).Item(CurrentLine.Article.ArticleNo)
                    ' x is the array stored in the dictionary, so the late-bound addition to
                    ' element 1 changes the stored quantity directly.
                    x(1) += CurrentLine.Count
                Else
                    'New article
                    Groups.Item(CurrentLine.Article.MainGroup.Name).Add(CurrentLine.Article.ArticleNo, New Object() {CurrentLine.Article.Name, CurrentLine.Count})
                End If
            Else
                'New group
                Dim ArticleList As New SortedDictionary(Of String, Object())
                ' A new group starts its own sorted article dictionary, seeded with this line.
                ArticleList.Add(CurrentLine.Article.ArticleNo, New Object() {CurrentLine.Article.Name, CurrentLine.Count})
                Groups.Add(CurrentLine.Article.MainGroup.Name, ArticleList)
            End If
        Else
            ' Sub-lines are counted into the same Groups dictionary, so their quantities merge
            ' with top-level lines of the same article.
            For Each subLine As OrderLine In CurrentLine.SubOrderLines
                CountOrderline(subLine, Groups)
            Next
        End If


    End Sub

End Class
