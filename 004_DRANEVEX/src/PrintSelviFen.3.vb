' Builds the whole X or Z cash report as one string of text and printer control codes, then sends
' it to the receipt station in a single print call. Bong_OPOS writes a header and then steps the
' class member mCurrentPrintItem from 0 to 35, and each Case appends one section in that fixed
' order. Most sections recompute totals from mSelviFen.Orders. Others count entries returned by
' Log.ReadLog for the window that starts at the previous days-taking time and ends at
' mSelviFen.DateTime. The fields mZReport, mSetup and mSetupPrinting decide which sections
' appear, and the buffer always ends with the feed-and-cut code.
Imports Microsoft.PointOfService

Partial Public Class PrintSelviFen

#Region " OPOS Printer"

    ''' <summary>
    ''' p is used for PrintNormal without being opened, claimed or enabled here, so the caller must
    ''' pass a printer that is already ready to print. The method only reads state and appends text;
    ''' it changes nothing in mSelviFen.
    ''' </summary>
    Private Sub Bong_OPOS(ByVal p As PosPrinter)

        ' Used only to draw the dashed separator rows across the full paper width. For example, a
        ' printer reporting 42 characters per receipt line gets rows of 42 dashes.
        Dim _charWidth As Integer = p.RecLineChars

        ' Every section writes into this one buffer, with OposPrinter codes for alignment, size,
        ' bold and reset placed inline. Nothing reaches the printer until the single PrintNormal
        ' call at the end.
        Dim _board As New System.Text.StringBuilder

        ' Append rather than AppendLine, so the logo code runs straight into the centred contact
        ' line that follows.
        _board.Append(OposPrinter.PrintTopLogo)

        ' Builds the contact line from whichever numbers are set. Phone only gives "Tlf: X", fax
        ' only gives "Faks: Y", both give "Tlf: X Faks: Y", and neither prints no line. VB string
        ' comparison treats Nothing as empty, so a missing value is skipped the same way as "".
        Dim s As String = String.Empty
        If mSetup.Telephone <> String.Empty Then
            s = "Tlf: " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If s <> String.Empty Then
                s &= " Faks: " & mSetup.Telefax
            Else
                s = "Faks: " & mSetup.Telefax
            End If
        End If
        If s <> String.Empty Then
            _board.AppendLine(OposPrinter.AlignC & s)
        End If
        ' The blank line after the contact block is written even when no contact line was printed.
        _board.AppendLine()

        ' In a Z report the heading is tall and carries the cash specification number. Reset is
        ' written with AppendLine here, so an extra visually empty row follows the heading.
        If mZReport Then
            _board.AppendLine(OposPrinter.AlignC _
                           & OposPrinter.SizeHigh _
                           & "Z-rapport " & mSelviFen.CashSpecificationNo)
            _board.AppendLine(OposPrinter.Reset)
            ' The "d" short-date pattern follows the current culture, so its layout depends on the
            ' machine's regional settings.
            _board.AppendLine("Posteringsdato: " & mSelviFen.PostingDate.ToString("d"))
            ' The custom pattern gives two-digit day, month and year, then "kl." and the hour and
            ' minute separated by a period.
            _board.AppendLine("Oppgjort: " & mSelviFen.DateTime.ToString("dd.MM.yy kl. HH.mm"))
        Else
            ' The X heading carries no number.
            _board.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "X-rapport")
            ' Unlike the Z branch, Reset is appended without a line break, so the timestamp prints
            ' on the row straight after the heading.
            _board.Append(OposPrinter.Reset)
            ' The X report is stamped with the clock time at printing.
            _board.AppendLine(Now.ToString("d. MMM yyyy kl. HH.mm"))
        End If

        ' The register line is printed only for a positive group ID. For example, licence 1234 and
        ' group 2 named Bar give "KasseId: 1234-2 (Bar)".
        If mSelviFen.SelviFenGroup.ID > 0 Then
            _board.AppendLine("KasseId: " & mSetup.LicenceNo & "-" & mSelviFen.SelviFenGroup.ID _
                              & " (" & mSelviFen.SelviFenGroup.Name & ")")
        End If

        ' This is the start of every Log.ReadLog window below, while mSelviFen.DateTime is the
        ' end. It may be Nothing; case 34 then prints only the end time.
        Dim lastZDateTime As DateTime? = mSelviFen.GetLastSelviFenDateTime

        ' The loop index selects one section per pass, so the Case numbers are the print order. An
        ' index with no matching Case adds nothing. To insert or move a section, renumber the
        ' Cases and keep the upper bound in step with the highest Case.
        For mCurrentPrintItem = 0 To 35

            Select Case mCurrentPrintItem

                ' Only the Z report gets the counted-cash block. The legal-information heading at
                ' the end of this Case prints for both report types.
                Case 0

                    If mZReport Then

                        ' The amounts in this block are read as stored on mSelviFen; none of
                        ' them is computed in this method.
                        _board.AppendLine(StrDup(_charWidth, "-"))

                        'Veksel
                        If mSelviFen.Balance <> 0 Then
                            ' The incoming float row is left out when it is zero, while case 8
                            ' prints it unconditionally.
                            _board.AppendLine(OposPrinter.MakeLine("Veksel", Nothing, mSelviFen.Balance.ToString("n")))
                        End If

                        'Kontantsalg
                        _board.AppendLine(OposPrinter.MakeLine("Inn/ut kontanter", Nothing, mSelviFen.CorrectSalesCash.ToString("n")))

                        'Kontanttips
                        If mSelviFen.ExtraAmountCash <> 0 Then
                            ' The cash tip goes in MakeLine's second argument instead of the third
                            ' used by the surrounding rows, so it prints in a different column as
                            ' a part of the cash total above it.
                            _board.AppendLine(OposPrinter.MakeLine("Herav kontanttips", mSelviFen.ExtraAmountCash.ToString("n"), Nothing))
                        End If

                        ' The expected drawer total, shown above the counted amount and the
                        ' difference so the three can be compared on paper.
                        _board.AppendLine(OposPrinter.MakeLine("Kontantbeholdning", Nothing, mSelviFen.CalculatedNewBalance.ToString("n")))
                        _board.AppendLine()

                        'Opptalte kontanter ved slutten av dagen hvis kassen er avstemt.
                        _board.AppendLine(OposPrinter.MakeLine("Opptalte kontanter", Nothing, mSelviFen.CountedCash.ToString("n")))
                        _board.AppendLine(StrDup(_charWidth, "-"))
                        ' The difference is taken from mSelviFen.Difference as it is, framed by
                        ' dashed rows on both sides.
                        _board.AppendLine(OposPrinter.MakeLine("Diff i kasse", Nothing, mSelviFen.Difference.ToString("n")))
                        _board.AppendLine(StrDup(_charWidth, "-"))

                        ' IsNullOrWhiteSpace skips a comment that is Nothing, empty or only
                        ' spaces, so no bare "Kommentar:" heading appears.
                        If Not String.IsNullOrWhiteSpace(mSelviFen.Comment) Then
                            _board.AppendLine("Kommentar:")
                            _board.AppendLine(mSelviFen.Comment)
                        End If

                        ' Three empty rows leave blank space above the dashed line and the name of
                        ' the employee who counted the cash.
                        _board.AppendLine()
                        _board.AppendLine()
                        _board.AppendLine()
                        _board.AppendLine(StrDup(_charWidth, "-"))
                        _board.AppendLine("Opptalt av " & mSelviFen.Employee.GetFullNameOrName)
                        _board.AppendLine()

                    End If

                    ' This separator and heading print in both report types and open the block of
                    ' sections 2 to 27.
                    _board.AppendLine(StrDup(_charWidth, "-"))
                    _board.AppendLine(OposPrinter.Bold & "Lovpålagt informasjon fra dagens kvitteringer")
                    _board.AppendLine(OposPrinter.Reset)

                ' Sums the Amount of every order line except the prepayment, gift-card and
                ' centralized gift-card articles. For example, lines of 100 and 50 plus a 200
                ' gift-card line give 150. Cases 3 and 7 use the same three-way exclusion, so
                ' change them together.
                Case 2

                    'Totalt kontantsalg
                    Dim totalCashSales As Decimal = Nothing
                    For Each order In mSelviFen.Orders
                        For Each ol In order.OrderLines
                            If ol.Article.ID <> mSetup.PrePaymentArticleID AndAlso ol.Article.ID <> mSetup.GiftCardArticleID AndAlso ol.Article.ID <> mSetup.CentralizedGiftCardId Then
                                totalCashSales += ol.Amount
                            End If
                        Next
                    Next
                    _board.AppendLine(OposPrinter.MakeLine("Totalt kontantsalg", Nothing, totalCashSales.ToString("n")))
                    _board.AppendLine()

                ' The outer key is the posting group ID and the inner key is the order ID, so each
                ' order contributes one summed value per group. For example, order 7 with lines of
                ' 40 and 60 in group 3 and order 8 with 25 in group 3 give {7: 100, 8: 25}. The
                ' row then shows a count of 2 and a sum of 125.
                Case 3

                    'Pr gruppe
                    Dim hovedgruppeSales As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
                    For Each order In mSelviFen.Orders
                        For Each ol In order.OrderLines
                            If ol.Article.ID <> mSetup.PrePaymentArticleID AndAlso ol.Article.ID <> mSetup.GiftCardArticleID AndAlso ol.Article.ID <> mSetup.CentralizedGiftCardId Then
                                Dim d As Dictionary(Of Integer, Decimal)
                                If hovedgruppeSales.TryGetValue(ol.Article.PostingGroup.ID, d) Then
                                    If d.ContainsKey(order.ID) Then
                                        d(order.ID) += ol.Amount
                                    Else
                                        d.Add(order.ID, ol.Amount)
                                    End If
                                Else
                                    d = New Dictionary(Of Integer, Decimal)
                                    d.Add(order.ID, ol.Amount)
                                    hovedgruppeSales.Add(ol.Article.PostingGroup.ID, d)
                                End If
                            End If
                        Next
                    Next
                    ' With no qualifying lines at all, a single zero row is printed under the
                    ' section label, so the section is never missing from the report.
                    If hovedgruppeSales.Count > 0 Then
                        _board.AppendLine(OposPrinter.Bold & "Pr. hovedgruppe")
                        _board.Append(OposPrinter.Reset)
                        For Each hovedsalg In hovedgruppeSales
                            ' Each key is turned back into a PostingGroup only to print its Name.
                            Dim gruppe As New PostingGroup(hovedsalg.Key)
                            ' The third column is the count joined to the sum padded left to 12
                            ' characters. For example, 2 and 125 become "2" followed by "125,00"
                            ' right-aligned in 12 characters. The exact text depends on the
                            ' culture's "n" format.
                            _board.AppendLine(OposPrinter.MakeLine(gruppe.Name, Nothing _
                                                                  , hovedsalg.Value.Values.Count _
                                                                  & hovedsalg.Value.Values.Sum.ToString("n").PadLeft(12)))
                        Next
                    Else
                        _board.AppendLine(OposPrinter.MakeLine("Pr .hovedgruppe", Nothing _
                                                              , 0 _
                                                              & 0.ToString("n").PadLeft(12)))
                    End If
                    _board.AppendLine()

                ' Builds one list of amounts per payment type, where the list length is the count
                ' printed and its sum the total. Case 5 repeats this per-order logic grouped by
                ' employee, so the two must be changed together.
                Case 4

                    Dim per_type_OpenPosts As New Dictionary(Of Integer, List(Of Decimal))
                    'Pr. type
                    For Each order In mSelviFen.Orders

                        'Ekstra sjekk med linjesummer
                        Dim totalLineAmount As Decimal = order.Amount 'sum av alle salglinjer på kvitteringen før ev betalinger

                        ' Cash and AdditionalCharge payments are totalled per order and added once
                        ' after the payment loop. Every other type adds one entry per payment.
                        Dim totalChangeAmount As Decimal = 0

                        'Kontanter
                        Dim totalCashAmount As Decimal = 0

                        'Ansattes tips
                        Dim totalTipAmount As Decimal = 0

                        ' For each payment, totalLineAmount drops by its amount, so after the loop
                        ' it holds the part of order.Amount that no payment covered.
                        For Each cp In order.CashPayments

                            totalLineAmount -= cp.Amount

                            ' Continue For leaves this payment here for Cash and AdditionalCharge.
                            ' Those payments therefore never reach the per-type list or the tip
                            ' total below.
                            Select Case cp.CashPaymentType

                                Case CashPayment.CashPaymentTypeEnum.Cash
                                    totalCashAmount += cp.Amount
                                    Continue For

                                Case CashPayment.CashPaymentTypeEnum.AdditionalCharge
                                    totalChangeAmount += cp.Amount
                                    Continue For

                            End Select

                            Dim olist As List(Of Decimal)
                            If per_type_OpenPosts.TryGetValue(cp.CashPaymentType, olist) Then
                                olist.Add(cp.Amount)
                            Else
                                olist = New List(Of Decimal)
                                olist.Add(cp.Amount)
                                per_type_OpenPosts.Add(cp.CashPaymentType, olist)
                            End If

                            ' Only tips on payments of the other types are summed here. Case 6
                            ' counts tips on all payments.
                            If cp.Tip <> 0 Then
                                totalTipAmount += cp.Tip
                            End If

                        Next

                        ' For an order that is not a refund note, the uncovered remainder plus
                        ' those tips is folded into AdditionalCharge if the order had any, and
                        ' otherwise into cash. For example, an order of 300 paid with 250 by card
                        ' carrying a 20 tip and 30 in cash leaves a remainder of 20. Card then
                        ' gets 250 and cash gets 30 + 20 + 20 = 70.
                        If Not order.RefundNote Then
                            If totalChangeAmount <> 0 Then
                                totalChangeAmount += totalLineAmount + totalTipAmount
                            Else
                                totalCashAmount += totalLineAmount + totalTipAmount
                            End If
                        End If

                        ' Only a nonzero per-order total adds an entry, so an order whose cash
                        ' nets to zero adds nothing to the count.
                        If totalChangeAmount <> 0 Then
                            Dim olist As List(Of Decimal)
                            If per_type_OpenPosts.TryGetValue(CashPayment.CashPaymentTypeEnum.AdditionalCharge, olist) Then
                                olist.Add(totalChangeAmount)
                            Else
                                olist = New List(Of Decimal)
                                olist.Add(totalChangeAmount)
                                per_type_OpenPosts.Add(CashPayment.CashPaymentTypeEnum.AdditionalCharge, olist)
                            End If
                        End If

                        If totalCashAmount <> 0 Then
                            Dim olist As List(Of Decimal)
                            If per_type_OpenPosts.TryGetValue(CashPayment.CashPaymentTypeEnum.Cash, olist) Then
                                olist.Add(totalCashAmount)
                            Else
                                olist = New List(Of Decimal)
                                olist.Add(totalCashAmount)
                                per_type_OpenPosts.Add(CashPayment.CashPaymentTypeEnum.Cash, olist)
                            End If
                        End If

                    Next

                    ' With no entries at all, a single zero row is printed under the section
                    ' label.
                    If per_type_OpenPosts.Count > 0 Then
                        _board.AppendLine(OposPrinter.Bold & "Betalingsmidler")
                        _board.Append(OposPrinter.Reset)
                        ' Keys are payment type values stored as Integer. GetLocalizedName turns
                        ' each one back into the printed type name.
                        For Each item In per_type_OpenPosts
                            Dim Type As String = CashPayment.GetLocalizedName(item.Key, Nothing)
                            _board.AppendLine(OposPrinter.MakeLine(Type, Nothing _
                                                                   , item.Value.Count _
                                                                   & item.Value.Sum.ToString("n").PadLeft(12)))
                        Next
                    Else
                        _board.AppendLine(OposPrinter.MakeLine("Betalingsmidler", Nothing _
                                                               , 0 _
                                                               & 0.ToString("n").PadLeft(12)))
                    End If
                    _board.AppendLine()

                ' Same per-order calculation as case 4, with the outer dictionary keyed by
                ' order.Employee.ID. Payments are credited to the employee on the order, whoever
                ' took the payment.
                Case 5

                    Dim per_employee_per_type_OpenPosts As New Dictionary(Of Integer, Dictionary(Of Integer, List(Of Decimal)))
                    'Pr. type
                    For Each order In mSelviFen.Orders

                        'Ekstra sjekk med linjesummer
                        Dim totalLineAmount As Decimal = order.Amount 'sum av alle salglinjer på kvitteringen før ev betalinger

                        Dim totalChangeAmount As Decimal = 0

                        'Kontanter
                        Dim totalCashAmount As Decimal = 0

                        'Ansattes tips
                        Dim totalTipAmount As Decimal = 0

                        ' The subtraction and the Continue For rules match case 4. A remainder on
                        ' a refund-note order is never folded into cash or AdditionalCharge.
                        For Each cp In order.CashPayments

                            totalLineAmount -= cp.Amount

                            Select Case cp.CashPaymentType

                                Case CashPayment.CashPaymentTypeEnum.Cash
                                    totalCashAmount += cp.Amount
                                    Continue For

                                Case CashPayment.CashPaymentTypeEnum.AdditionalCharge
                                    totalChangeAmount += cp.Amount
                                    Continue For

                            End Select

                            ' Creates the employee's inner dictionary the first time that employee
                            ' is seen, then adds the payment to the list for its type.
                            Dim c_list As List(Of Decimal)
                            Dim per_type_OpenPosts As Dictionary(Of Integer, List(Of Decimal))
                            If per_employee_per_type_OpenPosts.TryGetValue(order.Employee.ID, per_type_OpenPosts) Then
                                If per_type_OpenPosts.TryGetValue(cp.CashPaymentType, c_list) Then
                                    c_list.Add(cp.Amount)
                                Else
                                    c_list = New List(Of Decimal)
                                    c_list.Add(cp.Amount)
                                    per_type_OpenPosts.Add(cp.CashPaymentType, c_list)
                                End If
                            Else
                                c_list = New List(Of Decimal)
                                c_list.Add(cp.Amount)
                                per_type_OpenPosts = New Dictionary(Of Integer, List(Of Decimal))
                                per_type_OpenPosts.Add(cp.CashPaymentType, c_list)
                                per_employee_per_type_OpenPosts.Add(order.Employee.ID, per_type_OpenPosts)
                            End If

                            If cp.Tip <> 0 Then
                                totalTipAmount += cp.Tip
                            End If

                        Next

                        ' For an order that is not a refund note, the remainder plus tips goes to
                        ' AdditionalCharge if the order had such payments, and to cash otherwise.
                        If Not order.RefundNote Then
                            If totalChangeAmount <> 0 Then
                                totalChangeAmount += totalLineAmount + totalTipAmount
                            Else
                                totalCashAmount += totalLineAmount + totalTipAmount
                            End If
                        End If

                        ' Adds the order's AdditionalCharge total under the order's employee,
                        ' creating the inner dictionary or list as needed.
                        If totalChangeAmount <> 0 Then

                            Dim c_list As List(Of Decimal)
                            Dim per_type_OpenPosts As Dictionary(Of Integer, List(Of Decimal))
                            If per_employee_per_type_OpenPosts.TryGetValue(order.Employee.ID, per_type_OpenPosts) Then
                                If per_type_OpenPosts.TryGetValue(CashPayment.CashPaymentTypeEnum.AdditionalCharge, c_list) Then
                                    c_list.Add(totalChangeAmount)
                                Else
                                    c_list = New List(Of Decimal)
                                    c_list.Add(totalChangeAmount)
                                    per_type_OpenPosts.Add(CashPayment.CashPaymentTypeEnum.AdditionalCharge, c_list)
                                End If
                            Else
                                c_list = New List(Of Decimal)
                                c_list.Add(totalChangeAmount)
                                per_type_OpenPosts = New Dictionary(Of Integer, List(Of Decimal))
                                per_type_OpenPosts.Add(CashPayment.CashPaymentTypeEnum.AdditionalCharge, c_list)
                                per_employee_per_type_OpenPosts.Add(order.Employee.ID, per_type_OpenPosts)
                            End If

                        End If

                        ' The order's cash total is added under the order's employee in the same
                        ' way.
                        If totalCashAmount <> 0 Then

                            Dim c_list As List(Of Decimal)
                            Dim per_type_OpenPosts As Dictionary(Of Integer, List(Of Decimal))
                            If per_employee_per_type_OpenPosts.TryGetValue(order.Employee.ID, per_type_OpenPosts) Then
                                If per_type_OpenPosts.TryGetValue(CashPayment.CashPaymentTypeEnum.Cash, c_list) Then
                                    c_list.Add(totalCashAmount)
                                Else
                                    c_list = New List(Of Decimal)
                                    c_list.Add(totalCashAmount)
                                    per_type_OpenPosts.Add(CashPayment.CashPaymentTypeEnum.Cash, c_list)
                                End If
                            Else
                                c_list = New List(Of Decimal)
                                c_list.Add(totalCashAmount)
                                per_type_OpenPosts = New Dictionary(Of Integer, List(Of Decimal))
                                per_type_OpenPosts.Add(CashPayment.CashPaymentTypeEnum.Cash, c_list)
                                per_employee_per_type_OpenPosts.Add(order.Employee.ID, per_type_OpenPosts)
                            End If

                        End If

                    Next

                    ' Each employee is printed as a "- name" row followed by one row per payment
                    ' type with count and sum.
                    If per_employee_per_type_OpenPosts.Count > 0 Then
                        _board.AppendLine(OposPrinter.Bold & "Betalingsmidler pr ansatt")
                        _board.Append(OposPrinter.Reset)
                        For Each ve In per_employee_per_type_OpenPosts
                            ' The employee is loaded from the stored ID only to print its Name.
                            Dim emp As New Employee(ve.Key)
                            _board.AppendLine("- " & emp.Name)
                            For Each item In ve.Value
                                Dim Type As String = CashPayment.GetLocalizedName(item.Key, Nothing)
                                _board.AppendLine(OposPrinter.MakeLine(Type, Nothing _
                                                                       , item.Value.Count _
                                                                       & item.Value.Sum.ToString("n").PadLeft(12)))
                            Next
                        Next
                    Else
                        _board.AppendLine(OposPrinter.MakeLine("Betalingsmidler pr ansatt", Nothing _
                                                               , 0 _
                                                               & 0.ToString("n").PadLeft(12)))
                    End If

                    _board.AppendLine()

                ' Collects every nonzero tip from every payment of every order, including cash and
                ' AdditionalCharge payments. The count is therefore the number of payments that
                ' carried a tip. For example, tips of 20 and 15 print 2 and 35.
                Case 6

                    'Tips
                    Dim toalTips As List(Of Decimal) = New List(Of Decimal)
                    For Each order In mSelviFen.Orders
                        For Each cp In order.CashPayments
                            If cp.Tip <> 0 Then
                                toalTips.Add(cp.Tip)
                            End If
                        Next
                    Next
                    _board.AppendLine(OposPrinter.MakeLine("Tips", Nothing _
                                                         , toalTips.Count _
                                                         & toalTips.Sum.ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' The SortedList is keyed by VAT percentage, so rows print in ascending rate
                ' order. Key -1 sorts before every non-negative rate and holds Contribution lines.
                ' Key 0 holds net amounts that fall outside the VAT base.
                Case 7

                    'Kontantsalg pr. mva sats
                    Dim salesPerVat As New SortedList(Of Decimal, VatSpecification)
                    For Each order In mSelviFen.Orders
                        For Each ol In order.OrderLines

                            If ol.Article.ID <> mSetup.PrePaymentArticleID _
                                    AndAlso ol.Article.ID <> mSetup.GiftCardArticleID _
                                    AndAlso ol.Article.ID <> mSetup.CentralizedGiftCardId Then

                                'obs GetVatBase kan returnere 0 hvis stederegning = false
                                Dim baseAmount As Decimal = PostingGroup.GetVatBase(ol.NetAmount, ol.Cost, ol.VatBase)
                                ' Base, VAT and net of Contribution lines are pooled under key -1
                                ' with the NotDecuctable type, whatever their rate. The stored
                                ' Percentage comes from the first such line.
                                If ol.VatBase = VatBase.Contribution Then

                                    ' The += updates through the indexer change the stored entry
                                    ' only because VatSpecification is a class; a structure would
                                    ' not compile here.
                                    If salesPerVat.ContainsKey(-1) Then
                                        salesPerVat(-1).Base += baseAmount
                                        salesPerVat(-1).Vat += ol.VatAmount
                                        salesPerVat(-1).Net += ol.NetAmount
                                    Else
                                        salesPerVat(-1) = New VatSpecification(ol.VatPercentage, baseAmount, ol.VatAmount, VatTypeEnum.NotDecuctable, ol.NetAmount)
                                    End If

                                Else

                                    ' A nonzero base is added under the line's own rate. A line
                                    ' with a 0% rate and a nonzero base therefore shares key 0
                                    ' with the remainders below.
                                    If baseAmount <> 0 Then

                                        If salesPerVat.ContainsKey(ol.VatPercentage) Then
                                            salesPerVat(ol.VatPercentage).Base += baseAmount
                                            salesPerVat(ol.VatPercentage).Vat += ol.VatAmount
                                            salesPerVat(ol.VatPercentage).Net += ol.NetAmount
                                        Else
                                            salesPerVat(ol.VatPercentage) = New VatSpecification(ol.VatPercentage, baseAmount, ol.VatAmount, VatTypeEnum.Normal, ol.NetAmount)
                                        End If

                                    End If

                                    ' The part of NetAmount outside the base goes to key 0 with no
                                    ' VAT. For example, net 100, base 80, VAT 20 at 25% puts Base
                                    ' 80, Vat 20 and Net 100 under key 25, and Base 20 and Net 20
                                    ' under key 0.
                                    If ol.NetAmount <> baseAmount Then
                                        If salesPerVat.ContainsKey(0) Then
                                            salesPerVat(0).Base += ol.NetAmount - baseAmount
                                            salesPerVat(0).Net += ol.NetAmount - baseAmount
                                        Else
                                            salesPerVat(0) = New VatSpecification(0, ol.NetAmount - baseAmount, 0, VatTypeEnum.Normal, ol.NetAmount - baseAmount)
                                        End If
                                    End If

                                End If

                            End If

                        Next

                        ' A nonzero invoice fee is added once per order under its own rate, with
                        ' the VAT worked out here as fee times rate divided by 100. For example, a
                        ' fee of 50 at 25 gives 12.5.
                        If order.InvoiceFeeAmount <> 0 Then
                            If salesPerVat.ContainsKey(order.InvoiceFeeVat) Then
                                salesPerVat(order.InvoiceFeeVat).Base += order.InvoiceFeeAmount
                                salesPerVat(order.InvoiceFeeVat).Vat += order.InvoiceFeeAmount * order.InvoiceFeeVat / 100
                                salesPerVat(order.InvoiceFeeVat).Net += order.InvoiceFeeAmount
                            Else
                                salesPerVat(order.InvoiceFeeVat) = New VatSpecification(order.InvoiceFeeVat, order.InvoiceFeeAmount, order.InvoiceFeeAmount * order.InvoiceFeeVat / 100, VatTypeEnum.Normal, order.InvoiceFeeAmount)
                            End If
                        End If

                    Next

                    If salesPerVat.Count > 0 Then
                        _board.AppendLine(OposPrinter.Bold & "Kontantsalg pr mva sats")
                        _board.Append(OposPrinter.Reset)
                        ' Normal entries print their rate and VAT. The NotDecuctable entry prints
                        ' a fixed label and a zero VAT column. Both print the entry's Amount on
                        ' the right.
                        For Each item As KeyValuePair(Of Decimal, VatSpecification) In salesPerVat
                            If item.Value.VatType = VatTypeEnum.Normal Then
                                ' The "0.#" pattern drops a zero fraction, so 25 prints as "25"
                                ' and 12.5 prints with one decimal in the culture's separator.
                                _board.AppendLine(OposPrinter.MakeLine(item.Value.Percentage.ToString("0.#") & "% mva", Nothing _
                                                                       , item.Value.Vat.ToString("n") _
                                                                       & item.Value.Amount.ToString("n").PadLeft(12)))
                            Else
                                _board.AppendLine(OposPrinter.MakeLine("Ikke fradragsberettiget", Nothing _
                                                          , 0.ToString("n") _
                                                          & item.Value.Amount.ToString("n").PadLeft(12)))
                            End If
                        Next
                    Else
                        ' With no VAT entries at all, a single zero row is printed under the
                        ' section label.
                        _board.AppendLine(OposPrinter.MakeLine("Kontantsalg pr mva sats", Nothing _
                                                               , 0.ToString("n") _
                                                               & 0.ToString("n").PadLeft(12)))
                    End If
                    _board.AppendLine()

                ' Printed in both report types and even when zero, unlike the conditional float
                ' row in case 0.
                Case 8

                    'Inngående veksel (skal ligge under salg pr mva sats)
                    _board.AppendLine(OposPrinter.MakeLine("Inngående vekselkasse", Nothing, mSelviFen.Balance.ToString("n")))
                    _board.AppendLine()

                ' LongCount counts orders with Amount of zero or more. Zero-amount orders are
                ' included and negative-amount orders are left out.
                Case 9

                    'Antall salgskvitteringer.
                    _board.AppendLine(OposPrinter.MakeLine("Antall salgskvitteringer", Nothing, mSelviFen.Orders.LongCount(Function(item) item.Amount >= 0)))
                    _board.AppendLine()

                ' Only the number of drawer-open log entries is printed here. Case 34 runs the
                ' same query and splits it by key and employee.
                Case 10

                    ' Every ReadLog call in this method passes the same window and register group.
                    ' The calls differ in the log types and in a few of the fixed arguments.
                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime,
                        New Integer() {LogTypeEnum.CashDrawerOpenedByKey},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)

                    '2. Åpning av kasseskuff (de kvalifiserte linjene med antall og totalt beløp, alle kvitteringer)
                    _board.AppendLine(OposPrinter.MakeLine("Åpning av kasseskuff", Nothing _
                                                           , _logs.Count))
                    _board.AppendLine()

                ' Copy-receipt logs are printed as a count plus the sum of each log's Amount.
                Case 11

                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ReprintCashReceipt},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)

                    '3. Kopikvitteringer (linje med antall og totalt beløp)
                    _board.AppendLine(OposPrinter.MakeLine("Kopikvitteringer", Nothing _
                                                           , _logs.Count _
                                                           & _logs.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' OrderStatusChanged logs are counted and summed under the provisional-receipt
                ' label.
                Case 12

                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderStatusChanged},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)

                    '4. Foreløpige kvitteringer (linje med antall og totalt beløp)
                    _board.AppendLine(OposPrinter.MakeLine("Foreløpig kvitt.", Nothing _
                                                           , _logs.Count _
                                                           & _logs.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' Per order, sums the lines with a negative Count, leaving out only the prepayment
                ' article; gift cards are not excluded here, unlike case 2. Each order with a
                ' nonzero credit total adds one entry. For example, lines of -50 and -30 on one
                ' order give one entry of -80.
                Case 13

                    'Retur kvitteringer
                    Dim retur_list As New List(Of Decimal) 'salg inkludert refusjon
                    For Each order In mSelviFen.Orders
                        Dim totalCreditAmount As Decimal = 0
                        For Each line In order.OrderLines
                            If line.Count < 0 AndAlso line.Article.ID <> mSetup.PrePaymentArticleID Then
                                totalCreditAmount += line.Amount
                            End If
                        Next
                        If totalCreditAmount <> 0 Then
                            retur_list.Add(totalCreditAmount)
                        End If
                    Next
                    _board.AppendLine(OposPrinter.MakeLine("Retur kvitt.", Nothing _
                                                           , retur_list.Count _
                                                           & retur_list.Sum.ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' DiscountChanged logs add their Amount, while DiscountTypeChanged and
                ' DiscountReset logs subtract it. For example, one change of 30 and one reset of
                ' 10 print a count of 2 and a sum of 20.
                Case 14

                    'Noen type korreksjoner direkte etter kontantsalg
                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime,
                                            New Integer() {LogTypeEnum.DiscountChanged},
                                            0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)
                    _board.AppendLine(OposPrinter.MakeLine("Rabatter", Nothing _
                                                           , _logs.Count _
                                                           & _logs.Sum(Function(item) If(item.LogType = LogTypeEnum.DiscountChanged, item.Amount, -item.Amount)).ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' OrderCanceled logs are counted and summed as cancelled sales.
                Case 15

                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderCanceled},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)

                    '5.	Korreksjoner før salg
                    _board.AppendLine(OposPrinter.MakeLine("Avbrutte kontantsalg", Nothing _
                                                           , _logs.Count _
                                                           & _logs.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                    _board.AppendLine()

                Case 16

                    ' This query and the next use 0 in the argument before the two Nothing values.
                    ' The queries for _logs3 and _logs4 pass -2 and -1 there.
                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime,
                                            New Integer() {LogTypeEnum.OrderLineDeleted, LogTypeEnum.OrderLinePartReturned},
                                            0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, 0, Nothing, Nothing)

                    Dim _logs2 = Log.ReadLog(lastZDateTime, mSelviFen.DateTime,
                                            New Integer() {LogTypeEnum.OrderLineAdjusted},
                                            0, String.Empty, 0, 0, "<0", mSelviFen.SelviFenGroup.ID, OrderType.All, 0, Nothing, Nothing)

                    ' Merging adjusted-line logs into _logs makes the "Feilslag" row count and sum
                    ' both queries together.
                    _logs.AddRange(_logs2)

                    ' The only source of the "Parkert linje slettet" row.
                    Dim _logs3 = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLinePartReturned},
                                             0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -2, Nothing, Nothing)

                    'Park og slett.
                    Dim _logs4 = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLineDeleted},
                                             0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.Cash, -1, Nothing, Nothing)
                    'Park og endre
                    _logs4.AddRange(Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLineAdjusted},
                                                0, String.Empty, 0, 0, "<0", mSelviFen.SelviFenGroup.ID, OrderType.Cash, -1, Nothing, Nothing))

                    '-	Linje fjernet
                    '-	Parkert linje slettet
                    If _logs.Count > 0 OrElse _logs3.Count > 0 OrElse _logs4.Count > 0 Then
                        ' Only rows whose list has entries are printed. When all three are empty,
                        ' a single zero row stands for the whole section.
                        _board.AppendLine(OposPrinter.Bold & "Linjekorreksjoner")
                        _board.Append(OposPrinter.Reset)
                        If _logs.Count > 0 Then
                            _board.AppendLine(OposPrinter.MakeLine("Feilslag", Nothing _
                                                                   , _logs.Count _
                                                                   & _logs.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                        End If
                        If _logs3.Count > 0 Then
                            _board.AppendLine(OposPrinter.MakeLine("Parkert linje slettet", Nothing _
                                                                   , _logs3.Count _
                                                                   & _logs3.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                        End If
                        If _logs4.Count > 0 Then
                            _board.AppendLine(OposPrinter.MakeLine("Parkert linje endra", Nothing _
                                                                   , _logs4.Count _
                                                                   & _logs4.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                        End If
                    Else
                        _board.AppendLine(OposPrinter.MakeLine("Linjekorreksjoner", Nothing _
                                                               , 0 _
                                                               & 0.ToString("n").PadLeft(12)))
                    End If
                    _board.AppendLine()

                ' Groups price-research logs first by RefId and then by the main group of the
                ' Article that RefId loads. Each Article is therefore constructed once per
                ' distinct RefId, not once per log. For example, three logs for article 10 and one
                ' for article 11, both in main group 2, give one row with count 4.
                Case 17

                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.PriceQuery},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)

                    '6.	Prisundersøkelser
                    '1.	Pr type kat
                    If _logs.Count > 0 Then
                        _board.AppendLine(OposPrinter.Bold & "Prisundersøkelser")
                        _board.Append(OposPrinter.Reset)
                        Dim dict As New Dictionary(Of Integer, List(Of Decimal))
                        For Each item In _logs
                            Dim c_list As List(Of Decimal)
                            If dict.TryGetValue(item.RefId, c_list) Then
                                c_list.Add(item.Amount)
                            Else
                                c_list = New List(Of Decimal)
                                c_list.Add(item.Amount)
                                dict.Add(item.RefId, c_list)
                            End If
                        Next

                        Dim per_mainGroup As New Dictionary(Of Integer, List(Of Decimal))
                        For Each item In dict
                            Dim art As New Article(item.Key)
                            Dim c_list As List(Of Decimal)
                            If per_mainGroup.TryGetValue(art.MainGroup.ID, c_list) Then
                                c_list.AddRange(item.Value)
                            Else
                                ' The list is copied rather than stored directly, so later
                                ' AddRange calls for the same main group do not change the
                                ' per-article lists in dict.
                                c_list = New List(Of Decimal)(item.Value)
                                per_mainGroup.Add(art.MainGroup.ID, c_list)
                            End If
                        Next
                        For Each pg In per_mainGroup
                            Dim m As New MainGroup(pg.Key)
                            _board.AppendLine(OposPrinter.MakeLine(m.Name, Nothing _
                                                                   , pg.Value.Count _
                                                                   & pg.Value.Sum.ToString("n").PadLeft(12)))
                        Next
                    Else
                        _board.AppendLine(OposPrinter.MakeLine("Prisundersøkelser", Nothing _
                                                               , 0 _
                                                               & 0.ToString("n").PadLeft(12)))
                    End If
                    _board.AppendLine()

                ' Always prints a zero row; no data is read for this section.
                Case 18

                    _board.AppendLine(OposPrinter.MakeLine("Andre korreksjoner", Nothing _
                                                           , 0 _
                                                           & 0.ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' Each ReceiptRetrievedOverCounter log adds one to the count and its Amount to the
                ' sum.
                Case 19

                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ReceiptRetrievedOverCounter},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)

                    '8.	Utleveringskvitteringer (alle logger av type ReceiptRetrievedOverCounter)
                    _board.AppendLine(OposPrinter.MakeLine("Utleveringskvitteringer", Nothing _
                                                           , _logs.Count _
                                                           & _logs.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' Always prints a zero row; no data is read for this section.
                Case 20

                    '9.	Treningskviteringer
                    _board.AppendLine(OposPrinter.MakeLine("Treningskvitteringer", Nothing _
                                         , 0 _
                                         & 0.ToString("n").PadLeft(12)))
                    _board.AppendLine()

                ' Grand totals come from SignatureLog for this register group up to
                ' mSelviFen.DateTime. They are printed as a title row in the middle column, a
                ' header row, and a row with sales, credit and net.
                Case 21

                    'Grand total
                    Dim t = SignatureLog.GetGrandTotal(mSelviFen.SelviFenGroup.ID, mSelviFen.DateTime)
                    _board.AppendLine(OposPrinter.MakeLine("", "Grand total", ""))
                    _board.AppendLine(OposPrinter.MakeLine("salg", "retur", "netto"))
                    _board.AppendLine(OposPrinter.MakeLine(t.Sales.ToString("n"), t.Credit.ToString("n"), t.Total.ToString("n")))

                    _board.AppendLine()

                ' This Case adds no text to the receipt.
                Case 22

                    'New line
                    Dim _hasEject As Boolean = False

                ' Closed collecting-order logs print a row and a blank line only when there is at
                ' least one.
                Case 23

                    'Godkjente fakturaer
                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.CollectingOrderClosed},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)
                    If _logs.Count > 0 Then
                        _board.AppendLine(OposPrinter.MakeLine("Godkjente fakturaer", Nothing _
                                                               , _logs.Count _
                                                               & _logs.Sum(Function(item) item.Amount).ToString("n").PadLeft(12)))
                        _board.AppendLine()
                    End If

                ' The gift-card sales amount is read from mSelviFen and printed only when
                ' nonzero.
                Case 24

                    'Salg av gavekort
                    If mSelviFen.GiftCardSales <> 0 Then
                        _board.AppendLine(OposPrinter.MakeLine("Salg gavekort", Nothing, mSelviFen.GiftCardSales.ToString("n")))
                        _board.AppendLine()
                    End If

                ' Sums exactly the prepayment-article lines that cases 2, 3 and 7 leave out. The
                ' row is printed only when the sum is nonzero.
                Case 25

                    'Forhåndsbetaling
                    Dim forhandsbetaling As Decimal
                    For Each order In mSelviFen.Orders
                        For Each ol In order.OrderLines
                            If ol.Article.ID = mSetup.PrePaymentArticleID Then
                                forhandsbetaling += ol.Amount
                            End If
                        Next
                    Next
                    If forhandsbetaling <> 0 Then
                        _board.AppendLine(OposPrinter.MakeLine("Forhåndsbetaling", Nothing, forhandsbetaling.ToString("n")))
                        _board.AppendLine()
                    End If

                ' Each deposit prints as "K" plus customer number and ", F" plus invoice number.
                ' For example, customer 501 and invoice 9002 give "K501, F9002" with the amount on
                ' the right.
                Case 26

                    '2.	Betaling av faktura (linje med antall og totalt beløp, ingen detaljer)
                    If mSelviFen.Deposits.Count > 0 Then
                        _board.AppendLine(OposPrinter.Bold & "Betaling av faktura")
                        _board.Append(OposPrinter.Reset)
                        For Each fakturaBetaling In mSelviFen.Deposits
                            _board.AppendLine(OposPrinter.MakeLine("K" & fakturaBetaling.Customer.CustomerNo _
                                                                   & ", F" & fakturaBetaling.InvoiceNo _
                                                                   , Nothing, fakturaBetaling.Amount.ToString("n")))
                        Next
                        _board.AppendLine()
                    End If

                ' Each withdrawal row shows the employee name and description. The total row
                ' appears only when there are two or more rows. Amounts are summed with their
                ' sign, so a withdrawal of 500 and a deposit of -200 total 300.
                Case 27

                    'Uttak og innskudd i kasse, med total hvis flere enn ett

                    If mSelviFen.CashWithDrawals.Count > 0 Then
                        _board.AppendLine(OposPrinter.Bold & "Uttak og innskudd(-) i kasse")
                        _board.Append(OposPrinter.Reset)
                        For Each w In mSelviFen.CashWithDrawals
                            _board.AppendLine(OposPrinter.MakeLine(w.Employee.Name & ", " & w.Description, Nothing, w.Amount.ToString("n")))
                        Next
                        If mSelviFen.CashWithDrawals.Count > 1 Then
                            Dim total As Decimal
                            For Each w In mSelviFen.CashWithDrawals
                                total += w.Amount
                            Next
                            _board.AppendLine(OposPrinter.MakeLine(OposPrinter.Bold & "Totalt uttak", Nothing, total.ToString("n")))
                        End If
                        _board.AppendLine()
                    End If

                ' Separator and heading for the informational sections that follow.
                Case 28

                    'Ekstra informasjon (ingen tall)
                    _board.AppendLine(StrDup(_charWidth, "-"))
                    _board.AppendLine(OposPrinter.Bold & "Ekstra informasjon")
                    _board.AppendLine(OposPrinter.Reset)

                ' UseCalculatedValues picks the source. When it is set, only the calculated
                ' SalesBank is printed, if nonzero. Otherwise the counted terminal lines are
                ' printed, each line only if nonzero, with the tip amount and any gap to SalesBank
                ' in parentheses. For example, lines summing to 1200 against SalesBank 1150 add a
                ' diff row of 50.
                Case 29

                    'Omsetning bank
                    'ekstra informasjon hvis ikke avstemt

                    If mSelviFen.UseCalculatedValues Then
                        'Ikke avstemt kasse: Bruk beregnet omsetning
                        If mSelviFen.SalesBank <> 0 Then
                            _board.AppendLine(OposPrinter.MakeLine("Beregnet omsetning bank", Nothing, mSelviFen.SalesBank.ToString("n")))
                        End If
                    Else
                        'Avstemt kasse: Bruk opptalte verdier. Sjekk om det blir forskjell i de to summene.
                        If mSelviFen.SumLineAmounts <> 0 Then
                            _board.AppendLine(OposPrinter.MakeLine("Omsetning bank", Nothing, mSelviFen.SumLineAmounts.ToString("n")))
                            For Each line In mSelviFen.SelviFenLines
                                If line.Amount <> 0 Then
                                    _board.AppendLine(OposPrinter.MakeLine(line.Name, Nothing, line.Amount.ToString("n")))
                                End If
                            Next
                            If mSelviFen.ExtraAmount <> 0 Then
                                ' The opening parenthesis is in the label and the closing one is
                                ' appended to the amount, so the pair wraps the whole row.
                                _board.AppendLine(OposPrinter.MakeLine("(Herav tips", Nothing, mSelviFen.ExtraAmount.ToString("n") & ")"))
                            End If
                            If mSelviFen.SumLineAmounts <> mSelviFen.SalesBank Then
                                _board.AppendLine(OposPrinter.MakeLine("(Diff kvitteringer", Nothing, (mSelviFen.SumLineAmounts - mSelviFen.SalesBank).ToString("n") & ")"))
                            End If
                        End If
                    End If

                    'herav påfylling på kort
                    If mSelviFen.LoadEPurseCards <> 0 Then
                        _board.AppendLine(OposPrinter.MakeLine("(Herav påfylling", Nothing, mSelviFen.LoadEPurseCards.ToString("n") & ")"))
                    End If
                    _board.AppendLine()

                ' For each refund-note order, subtracts order.Amount and adds each of its
                ' payments. For example, Amount -200 with one payment of -50 gives 200 - 50 = 150.
                ' The row is printed only when the total is nonzero.
                Case 30

                    'Utskrevne tilgodelapper: Sum av refusjoner i dagens kvitteringer 
                    Dim totalOutMashineRefundAmount As Decimal
                    For Each order In mSelviFen.Orders
                        If order.RefundNote Then
                            totalOutMashineRefundAmount -= order.Amount
                            For Each cp In order.CashPayments
                                totalOutMashineRefundAmount += cp.Amount
                            Next
                        End If
                    Next
                    If totalOutMashineRefundAmount <> 0 Then
                        _board.AppendLine(OposPrinter.MakeLine("Utskrevne tilgodelapper", Nothing, totalOutMashineRefundAmount.ToString("n")))
                        _board.AppendLine()
                    End If

                ' Z report only. Each currency row shows the foreign amount with its ISO code on
                ' the left and the local amount on the right. A counted-value row follows only
                ' when CurrencyDifference is nonzero.
                Case 31

                    'Betaling med valuta
                    If mZReport Then

                        If mSelviFen.Currencies.Count > 0 Then
                            _board.AppendLine(OposPrinter.Bold & "Betaling med valuta")
                            _board.Append(OposPrinter.Reset)
                            For Each dtCurrency In mSelviFen.Currencies
                                _board.AppendLine(OposPrinter.MakeLine(dtCurrency.CurrencyAmount.ToString("n") & " " & dtCurrency.Currency.ISO,
                                                  Nothing, dtCurrency.Amount.ToString("n").PadLeft(12)))
                                If dtCurrency.CurrencyDifference <> 0 Then
                                    _board.AppendLine("  (Opptalt " & dtCurrency.CountedCurrency.ToString("n") & " " & dtCurrency.Currency.ISO & " = " & dtCurrency.CountedAmount.ToString("n") & ")")
                                End If
                            Next
                            _board.AppendLine()
                        End If

                    End If

                ' Z report only, and only in calculated mode with a positive terminal sum. Case 29
                ' prints terminal lines only in the other mode, so the two never both appear. Here
                ' lines with a zero amount are printed too.
                Case 32

                    'Tall fra bankterminal
                    If mZReport Then

                        If mSelviFen.UseCalculatedValues AndAlso mSelviFen.SumLineAmounts > 0 Then
                            _board.AppendLine(OposPrinter.Bold & "Tall fra bankterminal")
                            _board.Append(OposPrinter.Reset)
                            _board.AppendLine(OposPrinter.MakeLine("Omsetning bank", Nothing, mSelviFen.SumLineAmounts.ToString("n")))
                            For Each line In mSelviFen.SelviFenLines
                                _board.AppendLine(OposPrinter.MakeLine(line.Name, Nothing, line.Amount.ToString("n")))
                            Next
                            _board.AppendLine()
                        End If

                    End If

                ' Z report only. It also needs the PrintCashCounts setting and at least one
                ' counted denomination.
                Case 33

                    'Opptalte valører
                    If mZReport Then

                        If mSetupPrinting.PrintCashCounts _
                            AndAlso mSelviFen.CashCounts.Count > 0 Then

                            _board.AppendLine(OposPrinter.Bold & "Opptalte valører")
                            _board.Append(OposPrinter.Reset)

                            'List of denominations
                            Dim _denominations = RegionalInfo.Denominations

                            For Each x In mSelviFen.CashCounts
                                'check if denomination is acknowledged
                                Dim value As String

                                ' A denomination found in RegionalInfo.Denominations prints with
                                ' the mapped text; any other denomination prints as its own value
                                ' converted to a string.
                                If _denominations.ContainsKey(x.Denomination) Then
                                    value = _denominations(x.Denomination)
                                Else
                                    value = x.Denomination
                                End If

                                ' The count is right-aligned in five characters before the
                                ' denomination text.
                                _board.Append(x.Count.ToString.PadLeft(5))

                                _board.Append(" ")
                                _board.AppendLine(value)

                            Next

                            Dim totalCoins As Integer
                            Dim totalCoinAmount As Decimal
                            Dim totalNotes As Integer
                            Dim totalNoteAmount As Decimal
                            For Each k In mSelviFen.CashCounts
                                ' A denomination above LargestCoin counts as a note, and one equal
                                ' to or below it as a coin. For example, with LargestCoin 20,
                                ' three 20s and two 100s give 3 coins totalling 60 and 2 notes
                                ' totalling 200.
                                If k.Denomination > RegionalInfo.LargestCoin Then
                                    totalNotes += k.Count
                                    totalNoteAmount += k.Count * k.Denomination
                                Else
                                    totalCoins += k.Count
                                    totalCoinAmount += k.Count * k.Denomination
                                End If
                            Next
                            If totalNotes > 0 Then
                                _board.AppendLine(totalNotes & " sedler, tilsammen " & totalNoteAmount.ToString("n"))
                            End If
                            If totalCoins > 0 Then
                                _board.AppendLine(totalCoins & " mynter, tilsammen " & totalCoinAmount.ToString("n"))
                            End If
                            _board.AppendLine()
                        End If

                    End If

                ' Prints only when there are drawer-open logs, unlike case 10, which always prints
                ' the count. Openings by key are counted together. Openings by button are counted
                ' per EmployeeId in a SortedDictionary, so employee rows print in ascending ID
                ' order.
                Case 34
                    '2. 	Åpning av kasseskuff
                    'Periode siden forrige dagsoppgjør, antall med nøkkel og antall pr ansatt
                    'Motivasjon: Vi kan spore hvem som åpner kassen først om dagen, og vi kan holde øye med om noen har brukt altfor mye penger og på feil tid, og dette kan også føre til konfliktløsning senere

                    Dim _logs = Log.ReadLog(lastZDateTime, mSelviFen.DateTime,
                        New Integer() {LogTypeEnum.CashDrawerOpenedByKey},
                        0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.All, -1, Nothing, Nothing)

                    If _logs.Count > 0 Then

                        _board.AppendLine(OposPrinter.Bold & "Åpning av kasseskuff")
                        _board.Append(OposPrinter.Reset)

                        'print since
                        If lastZDateTime.HasValue Then
                            ' With a previous days-taking time the period shows both ends. Without
                            ' one only the end time is printed.
                            _board.AppendLine(lastZDateTime.Value.ToString("d.M kl. HH:mm") & " til " & mSelviFen.DateTime.ToString("d.M kl. HH:mm"))
                        Else
                            _board.AppendLine("Fram til " & mSelviFen.DateTime.ToString("d.M kl. HH:mm"))
                        End If


                        Dim ownDrawerCount As Integer
                        Dim per_employee As New SortedDictionary(Of Integer, Integer)
                        For Each item In _logs
                            If item.LogType = LogTypeEnum.CashDrawerOpenedByKey Then
                                ownDrawerCount += 1
                            Else
                                If per_employee.ContainsKey(item.EmployeeId) Then
                                    per_employee(item.EmployeeId) += 1
                                Else
                                    per_employee.Add(item.EmployeeId, 1)
                                End If
                            End If
                        Next

                        If ownDrawerCount > 0 Then
                            _board.AppendLine(OposPrinter.MakeLine("*Med nøkkel*", Nothing, ownDrawerCount))
                        End If

                        For Each item In per_employee
                            _board.AppendLine(OposPrinter.MakeLine(New Employee(item.Key).Name, Nothing, item.Value))
                        Next

                        _board.AppendLine()

                    End If

                ' Z report only. The closing text from the print setup is printed when it is not
                ' blank.
                Case 35

                    'Kundetekst
                    If mZReport Then

                        If Not String.IsNullOrWhiteSpace(mSetupPrinting.SelviFenText) Then
                            _board.AppendLine(mSetupPrinting.SelviFenText)
                            _board.AppendLine()
                        End If

                    End If

            End Select

        Next


        ' The feed-and-cut code is appended last, so the paper is cut only after every section.
        _board.Append(OposPrinter.FeedCut)

        ' The whole report goes out in one PrintNormal call to the receipt station. Errors raised
        ' there are not handled in this method and reach the caller.
        p.PrintNormal(PrinterStation.Receipt, _board.ToString)

    End Sub

#End Region

End Class
