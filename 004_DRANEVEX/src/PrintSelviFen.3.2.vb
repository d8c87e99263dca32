' Builds an X- or Z-report for a register settlement as one formatted text and prints it on an
' OPOS receipt printer. Bong_OPOS fills a StringBuilder with a header of logo, phone and fax,
' report title and register ID. It then steps the class field mCurrentPrintItem up to 35 and
' appends the section whose Rapport value matches each step. Sections take totals from mSelviFen,
' settings from mSetup and mSetupPrinting, and counts from Log.ReadLog over one shared time
' window. The whole text, ended by a feed-and-cut code, goes to the printer in a single
' PrintNormal call.
Imports Microsoft.PointOfService
Imports System.Text
Imports System.ComponentModel

Partial Public Class PrintSelviFen

    ''' <summary>
    ''' Nothing here opens, claims or enables p, so the caller must hand over a printer that is
    ''' ready for PrintNormal on the receipt station. Which section prints first depends on the
    ''' value mCurrentPrintItem holds on entry. The Z/X choice comes from mZReport, which must be
    ''' set before the call.
    ''' </summary>
    Private Sub Bong_OPOS(ByVal p As PosPrinter)

        ' RecLineChars is the receipt station's width in characters. It sets the length of every
        ' dashed rule built with StrDup, so the rules span the paper whatever printer model is
        ' attached.
        Dim LineChars As Integer = p.RecLineChars

        Dim Bong As New StringBuilder
        ' Append, not AppendLine, is used here, so whatever the logo code leaves on the current
        ' line is followed directly by the first address text or the blank line.
        Bong.Append(OposPrinter.PrintTopLogo)

        ' Adresselinjer
        Dim AddressLine As String = String.Empty

        ' The address line is built from whichever numbers are filled in. With both, it reads
        ' "Tlf: 123 Faks: 456". With only the fax, it reads "Faks: 456" with no leading space.
        ' With neither, no line is printed at all.
        If mSetup.Telephone <> String.Empty Then AddressLine = "Tlf: " + mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            ' The separator space is added only when a phone part already exists, so a fax-only
            ' line does not start with a blank.
            If AddressLine <> String.Empty Then AddressLine += " Faks: " + mSetup.Telefax Else AddressLine = "Faks: " + mSetup.Telefax
        End If

        If AddressLine <> String.Empty Then Bong.AppendLine(OposPrinter.AlignC + AddressLine)

        Bong.AppendLine()

        ' A Z-report carries the settlement number, the posting date and the time the settlement
        ' was made. An X-report carries only the current clock time, since it is printed from the
        ' running figures.
        If mZReport Then
            Bong.AppendLine(OposPrinter.AlignC + OposPrinter.SizeHigh + "Z-rapport " & mSelviFen.CashSpecificationNo)
            ' Reset goes on its own line here so the double-height title ends before the date
            ' lines. In the X branch below, Reset is appended without a newline, so the time text
            ' shares that line.
            Bong.AppendLine(OposPrinter.Reset)
            Bong.AppendLine("Posteringsdato: " + mSelviFen.PostingDate.ToString("d"))
            Bong.AppendLine("Oppgjort: " + mSelviFen.DateTime.ToString("dd.MM.yy kl. HH.mm"))
        Else
            Bong.AppendLine(OposPrinter.AlignC + OposPrinter.SizeHigh + "X-rapport")
            Bong.Append(OposPrinter.Reset)
            Bong.AppendLine(Now.ToString("d. MMM yyyy kl. HH.mm"))
        End If

        ' The register ID line is only printed for a group ID above zero. It joins licence number,
        ' group ID and group name, e.g. licence 123, group 4 named Bar gives "KasseId: 123-4
        ' (Bar)".
        If mSelviFen.SelviFenGroup.ID > 0 Then
            Bong.AppendLine("KasseId: " + mSetup.LicenceNo + "-" + mSelviFen.SelviFenGroup.ID.ToString + " (" + mSelviFen.SelviFenGroup.Name + ")")
        End If

        ' LastDateTime and mSelviFen.DateTime bound every log query below, so all log-based
        ' sections cover the same window. When LastDateTime is Nothing it is passed through as is,
        ' and the drawer section then prints only the end time.
        Dim LastDateTime As Date? = mSelviFen.GetLastSelviFenDateTime

        ' The loop resumes from whatever mCurrentPrintItem already holds and ends once it passes
        ' 35. Section order is the numeric order of the Rapport values. A value that matches no
        ' Case prints nothing but is still stepped over. The field is left at 36 afterwards, so a
        ' repeat call without resetting it prints only the header and the cut.
        Do While mCurrentPrintItem <= 35
            Select Case mCurrentPrintItem
                ' In a Z-report this section prints the cash settlement and a signature line for
                ' the person who counted. Both report types then get the heading that opens the
                ' block of statutory receipt figures.
                Case Rapport.ForPeriod
                    If mZReport Then
                        Bong.AppendLine(StrDup(LineChars, "-"))

                        ' Opening change is shown only when non-zero. The cash movement and the
                        ' resulting calculated holding are always shown, so the counted amount and
                        ' the difference below can be compared against them.
                        If mSelviFen.Balance <> 0 Then
                            Bong.AppendLine(OposPrinter.MakeLine("Veksel", Nothing, mSelviFen.Balance.ToString("n")))
                        End If
                        Bong.AppendLine(OposPrinter.MakeLine("Inn/ut kontanter", Nothing, (mSelviFen.CorrectSalesCash).ToString("n")))

                        If mSelviFen.ExtraAmountCash <> 0 Then
                            ' Cash tips appear in the middle column of MakeLine instead of the
                            ' right one. That sets them apart as a part of the cash movement
                            ' above, not a separate amount to add.
                            Bong.AppendLine(OposPrinter.MakeLine("Herav kontanttips", mSelviFen.ExtraAmountCash.ToString("n"), Nothing))
                        End If

                        Bong.AppendLine(OposPrinter.MakeLine("Kontantbeholdning", Nothing, (mSelviFen.CalculatedNewBalance).ToString("n")))
                        Bong.AppendLine()
                        Bong.AppendLine(OposPrinter.MakeLine("Opptalte kontanter", Nothing, mSelviFen.CountedCash.ToString("n")))
                        Bong.AppendLine(StrDup(LineChars, "-"))
                        Bong.AppendLine(OposPrinter.MakeLine("Diff i kasse", Nothing, mSelviFen.Difference.ToString("n")))
                        Bong.AppendLine(StrDup(LineChars, "-"))

                        If Not String.IsNullOrWhiteSpace(mSelviFen.Comment) Then
                            Bong.AppendLine("Kommentar:")
                            Bong.AppendLine(mSelviFen.Comment)
                        End If
                        ' Three empty lines come before the rule that precedes "Opptalt av",
                        ' giving space above the counter's name on the slip.
                        Bong.AppendLine()
                        Bong.AppendLine()
                        Bong.AppendLine()
                        Bong.AppendLine(StrDup(LineChars, "-"))
                        Bong.AppendLine("Opptalt av " + mSelviFen.Employee.GetFullNameOrName())
                        Bong.AppendLine()
                    End If

                    Bong.AppendLine(StrDup(LineChars, "-"))
                    Bong.AppendLine(OposPrinter.Bold + "Lovpålagt informasjon fra dagens kvitteringer")
                    Bong.AppendLine(OposPrinter.Reset)

                Case Rapport.TotalCashSales
                    ' Lines for the prepayment, gift card and centralized gift card articles are
                    ' left out here. The same three-way article filter recurs in the posting group
                    ' and VAT sections, so those totals cover the same lines.
                    Dim TotalCashSales As Decimal = 0

                    For Each Order As Order In mSelviFen.Orders
                        For Each OrderLine As OrderLine In Order.OrderLines
                            If OrderLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso OrderLine.Article.ID <> mSetup.GiftCardArticleID AndAlso OrderLine.Article.ID <> mSetup.CentralizedGiftCardId Then
                                TotalCashSales += OrderLine.Amount
                            End If
                        Next
                    Next

                    Bong.AppendLine(OposPrinter.MakeLine("Totalt kontantsalg", Nothing, TotalCashSales.ToString("n")))
                    Bong.AppendLine()

                Case Rapport.SalesPerPostingGroup
                    ' The outer key is the posting group ID and the inner key is the order ID.
                    ' Each inner value is the sum of that order's lines in the group. As a result,
                    ' the inner Count is the number of receipts touching the group, not the number
                    ' of lines.
                    Dim DictVatGroups As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))

                    ' dict with posting groups, with innermost dict containing orderline-amounts pr Order
                    For Each Order As Order In mSelviFen.Orders
                        For Each OrderLine As OrderLine In Order.OrderLines
                            ' No PrePaid lines
                            If OrderLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso OrderLine.Article.ID <> mSetup.GiftCardArticleID AndAlso OrderLine.Article.ID <> mSetup.CentralizedGiftCardId Then

                                Dim dict As Dictionary(Of Integer, Decimal) = Nothing
                                ' For example, order 7 has lines of 50 and 30 in group 2, and
                                ' order 9 has 20 in group 2. Group 2 then holds {7: 80, 9: 20} and
                                ' prints a count of 2 and a sum of 100.00.
                                If DictVatGroups.TryGetValue(OrderLine.Article.PostingGroup.ID, dict) Then
                                    If dict.ContainsKey(Order.ID) Then
                                        dict(Order.ID) += OrderLine.Amount
                                    Else
                                        dict.Add(Order.ID, OrderLine.Amount)
                                    End If
                                Else
                                    dict = New Dictionary(Of Integer, Decimal)
                                    dict.Add(Order.ID, OrderLine.Amount)
                                    DictVatGroups.Add(OrderLine.Article.PostingGroup.ID, dict)
                                End If

                            End If
                        Next
                    Next

                    If DictVatGroups.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Pr. hovedgruppe")
                        Bong.Append(OposPrinter.Reset)

                        For Each kvp As KeyValuePair(Of Integer, Dictionary(Of Integer, Decimal)) In DictVatGroups
                            ' Count and sum share MakeLine's right column. The count digits come
                            ' first and the sum follows, padded to 12 characters. A count of 2 and
                            ' sum of 100 therefore becomes "2" followed by "100.00" right-aligned
                            ' in 12 places. The "n" format uses the current culture's separators.
                            Bong.AppendLine(OposPrinter.MakeLine(New PostingGroup(kvp.Key).Name, Nothing, kvp.Value.Values.Count & kvp.Value.Values.Sum.ToString("n").PadLeft(12)))
                        Next
                    Else
                        ' With no qualifying lines, a single placeholder row with a zero count and
                        ' zero sum keeps the section visible on the report.
                        Bong.AppendLine(OposPrinter.MakeLine("Pr .hovedgruppe", Nothing, "0" & 0.ToString("n").PadLeft(12)))
                    End If

                    Bong.AppendLine()

                Case Rapport.CashInDrawerPerPaymentMethod
                    ' Keys are payment type values. Each list entry is one amount: one per payment
                    ' for types other than cash and credit, but one per order for cash and credit.
                    ' For those two, an order's payments are merged and adjusted below before
                    ' being added.
                    Dim DictPaymMethod As New Dictionary(Of Integer, List(Of Decimal))

                    For Each Order As Order In mSelviFen.Orders
                        ' OrderBalance starts at the order amount and each payment is subtracted.
                        ' What remains is the unpaid part (positive) or the overpayment (negative)
                        ' that the adjustment below moves into bank or cash.
                        Dim OrderBalance As Decimal = Order.Amount
                        Dim OrderCashSale As Decimal = 0
                        Dim OrderBankSale As Decimal = 0
                        Dim OrderTip As Decimal = 0

                        For Each CashPayment As CashPayment In Order.CashPayments
                            OrderBalance -= CashPayment.Amount

                            Select Case CashPayment.CashPaymentType
                                Case PaymentTypeEnum.Cash
                                    OrderCashSale += CashPayment.Amount
                                Case PaymentTypeEnum.Credit
                                    OrderBankSale += CashPayment.Amount
                                Case Else

                                    Dim list As List(Of Decimal) = Nothing
                                    If DictPaymMethod.TryGetValue(CashPayment.CashPaymentType, list) Then
                                        list.Add(CashPayment.Amount)
                                    Else
                                        list = New List(Of Decimal)
                                        list.Add(CashPayment.Amount)
                                        DictPaymMethod.Add(CashPayment.CashPaymentType, list)
                                    End If

                                    ' Tips are only collected from payments outside the cash and
                                    ' credit types. They are added back to bank or cash in the
                                    ' adjustment below.
                                    If CashPayment.Tip <> 0 Then
                                        OrderTip += CashPayment.Tip
                                    End If
                            End Select
                        Next

                        ' Check for overpayment
                        If Not Order.RefundNote Then
                            ' For orders that are not refund notes, the remainder plus the
                            ' collected tip is folded into bank if the order had any credit
                            ' payment, and into cash otherwise. Example: amount 100 paid with 120
                            ' by credit leaves balance -20, so bank becomes 100. Example: amount
                            ' 100 paid with 200 in cash leaves balance -100, so cash becomes 100.
                            ' Example: amount 100 paid 100 by another type with tip 10 leaves
                            ' balance 0, so cash becomes 10.
                            If OrderBankSale <> 0 Then
                                OrderBankSale += OrderBalance + OrderTip
                            Else
                                OrderCashSale += OrderBalance + OrderTip
                            End If
                        End If

                        ' Add Bank to dict:
                        If OrderBankSale <> 0 Then
                            Dim list As List(Of Decimal) = Nothing
                            If DictPaymMethod.TryGetValue(PaymentTypeEnum.Credit, list) Then
                                list.Add(OrderBankSale)
                            Else
                                list = New List(Of Decimal)
                                list.Add(OrderBankSale)
                                DictPaymMethod.Add(PaymentTypeEnum.Credit, list)
                            End If
                        End If

                        ' Add Cash to dict:
                        If OrderCashSale <> 0 Then
                            Dim list As List(Of Decimal) = Nothing
                            If DictPaymMethod.TryGetValue(PaymentTypeEnum.Cash, list) Then
                                list.Add(OrderCashSale)
                            Else
                                list = New List(Of Decimal)
                                list.Add(OrderCashSale)
                                DictPaymMethod.Add(PaymentTypeEnum.Cash, list)
                            End If
                        End If
                    Next


                    If DictPaymMethod.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Betalingsmidler")
                        Bong.Append(OposPrinter.Reset)

                        For Each kvp As KeyValuePair(Of Integer, List(Of Decimal)) In DictPaymMethod

                            Dim DrawerName As String
                            ' Keys above zero are looked up as ITUCard entries by ID. Zero and
                            ' negative keys are turned into text with the PaymentTypeEnum type
                            ' converter.
                            If kvp.Key > 0 Then
                                DrawerName = New ITUCard(kvp.Key, True).Name
                            Else
                                DrawerName = TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(kvp.Key)
                            End If

                            Bong.AppendLine(OposPrinter.MakeLine(DrawerName, Nothing, kvp.Value.Count & kvp.Value.Sum.ToString("n").PadLeft(12)))
                        Next
                    Else
                        Bong.AppendLine(OposPrinter.MakeLine("Betalingsmidler", Nothing, 0 & 0.ToString("n").PadLeft(12)))
                    End If

                    Bong.AppendLine()

                Case Rapport.TotalDrawerPerEmployee
                    ' This repeats the payment method calculation, including the overpayment and
                    ' tip adjustment, but groups first by the order's employee ID and then by
                    ' payment type. The per-type sums across all employees equal the totals in the
                    ' section above.
                    Dim DictPaymMethod As New Dictionary(Of Integer, Dictionary(Of Integer, List(Of Decimal)))

                    For Each Order As Order In mSelviFen.Orders
                        Dim OrderBalance As Decimal = Order.Amount
                        Dim OrderCashSale As Decimal = 0
                        Dim OrderBankSale As Decimal = 0
                        Dim OrderTip As Decimal = 0

                        For Each CashPayment As CashPayment In Order.CashPayments
                            OrderBalance -= CashPayment.Amount

                            Select Case CashPayment.CashPaymentType
                                Case PaymentTypeEnum.Cash
                                    OrderCashSale += CashPayment.Amount
                                Case PaymentTypeEnum.Credit
                                    OrderBankSale += CashPayment.Amount
                                Case Else

                                    Dim dict As Dictionary(Of Integer, List(Of Decimal)) = Nothing
                                    Dim list As List(Of Decimal) = Nothing
                                    ' The employee dictionary is created on that employee's first
                                    ' payment of any kind. Later payments then only add lists for
                                    ' new payment types or append to existing ones.
                                    If DictPaymMethod.TryGetValue(Order.Employee.ID, dict) Then
                                        If dict.TryGetValue(CashPayment.CashPaymentType, list) Then
                                            list.Add(CashPayment.Amount)
                                        Else
                                            list = New List(Of Decimal)
                                            list.Add(CashPayment.Amount)
                                            dict.Add(CashPayment.CashPaymentType, list)
                                        End If
                                    Else
                                        list = New List(Of Decimal)
                                        list.Add(CashPayment.Amount)

                                        dict = New Dictionary(Of Integer, List(Of Decimal))
                                        dict.Add(CashPayment.CashPaymentType, list)

                                        DictPaymMethod.Add(Order.Employee.ID, dict)
                                    End If

                                    If CashPayment.Tip <> 0 Then
                                        OrderTip += CashPayment.Tip
                                    End If
                            End Select

                        Next

                        ' Check for overpayment
                        If Not Order.RefundNote Then
                            If OrderBankSale <> 0 Then
                                OrderBankSale += OrderBalance + OrderTip
                            Else
                                OrderCashSale += OrderBalance + OrderTip
                            End If
                        End If

                        ' Add Bank to dict:
                        If OrderBankSale <> 0 Then

                            Dim dict As Dictionary(Of Integer, List(Of Decimal)) = Nothing
                            Dim list As List(Of Decimal) = Nothing

                            If DictPaymMethod.TryGetValue(Order.Employee.ID, dict) Then
                                If dict.TryGetValue(PaymentTypeEnum.Credit, list) Then
                                    list.Add(OrderBankSale)
                                Else
                                    list = New List(Of Decimal)
                                    list.Add(OrderBankSale)
                                    dict.Add(PaymentTypeEnum.Credit, list)
                                End If
                            Else
                                list = New List(Of Decimal)
                                list.Add(OrderBankSale)

                                dict = New Dictionary(Of Integer, List(Of Decimal))
                                dict.Add(PaymentTypeEnum.Credit, list)

                                DictPaymMethod.Add(Order.Employee.ID, dict)
                            End If
                        End If

                        ' Add Cash to dict:
                        If OrderCashSale <> 0 Then

                            Dim dict As Dictionary(Of Integer, List(Of Decimal)) = Nothing
                            Dim list As List(Of Decimal) = Nothing

                            If DictPaymMethod.TryGetValue(Order.Employee.ID, dict) Then
                                If dict.TryGetValue(PaymentTypeEnum.Cash, list) Then
                                    list.Add(OrderCashSale)
                                Else
                                    list = New List(Of Decimal)
                                    list.Add(OrderCashSale)
                                    dict.Add(PaymentTypeEnum.Cash, list)
                                End If
                            Else
                                list = New List(Of Decimal)
                                list.Add(OrderCashSale)

                                dict = New Dictionary(Of Integer, List(Of Decimal))
                                dict.Add(PaymentTypeEnum.Cash, list)

                                DictPaymMethod.Add(Order.Employee.ID, dict)
                            End If

                        End If
                    Next

                    If DictPaymMethod.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Betalingsmidler pr ansatt")
                        Bong.Append(OposPrinter.Reset)

                        For Each kvp As KeyValuePair(Of Integer, Dictionary(Of Integer, List(Of Decimal))) In DictPaymMethod
                            ' Each employee gets a "- name" line followed by one indented
                            ' breakdown line per payment type, in the same count-and-sum layout as
                            ' the overall section.
                            Dim e As New Employee(kvp.Key)
                            Bong.AppendLine("- " + e.Name)

                            For Each bet As KeyValuePair(Of Integer, List(Of Decimal)) In kvp.Value

                                Dim DrawerName As String
                                If bet.Key > 0 Then
                                    DrawerName = New ITUCard(bet.Key, True).Name
                                Else
                                    DrawerName = TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(bet.Key)
                                End If

                                Bong.AppendLine(OposPrinter.MakeLine(DrawerName, Nothing, bet.Value.Count & bet.Value.Sum.ToString("n").PadLeft(12)))
                            Next

                        Next
                    Else
                        Bong.AppendLine(OposPrinter.MakeLine("Betalingsmidler pr ansatt", Nothing, 0 & 0.ToString("n").PadLeft(12)))
                    End If

                    Bong.AppendLine()

                Case Rapport.RegisteredTips
                    ' Every non-zero tip on any payment type is listed here, including cash and
                    ' credit. The payment method sections above add only the tips of other types
                    ' into cash or bank.
                    Dim ListTip As New List(Of Decimal)
                    For Each Order As Order In mSelviFen.Orders
                        For Each CashPayment As CashPayment In Order.CashPayments
                            If CashPayment.Tip <> 0 Then
                                ListTip.Add(CashPayment.Tip)
                            End If
                        Next
                    Next

                    Bong.AppendLine(OposPrinter.MakeLine("Tips", Nothing, ListTip.Count & ListTip.Sum.ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.CashInDrawerPerVat
                    ' The SortedList keeps VAT rates in ascending order, so the special key -1
                    ' used for contribution-based lines prints first, then 0%, then the ordinary
                    ' rates.
                    Dim DictVat As New SortedList(Of Decimal, VatSpecification)

                    For Each Order As Order In mSelviFen.Orders
                        For Each OrderLine As OrderLine In Order.OrderLines
                            ' No PrePaid lines

                            If OrderLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso OrderLine.Article.ID <> mSetup.GiftCardArticleID AndAlso OrderLine.Article.ID <> mSetup.CentralizedGiftCardId Then
                                ' GetVatBase takes the net amount, the cost and the line's VatBase
                                ' setting and returns the part of the line that carries VAT. That
                                ' part goes under the line's rate, and any rest of the net amount
                                ' goes to the 0% bucket below.
                                Dim LineVatBase As Decimal = PostingGroup.GetVatBase(OrderLine.NetAmount, OrderLine.Cost, OrderLine.VatBase)

                                ' Lines whose VatBase is Contribution are pooled under key -1
                                ' regardless of their own rate. The pool is created with the first
                                ' such line's percentage and marked not deductible, so it prints
                                ' as "Ikke fradragsberettiget" with zero VAT.
                                If OrderLine.VatBase = VatBase.Contribution Then
                                    If DictVat.ContainsKey(-1) Then
                                        DictVat.Item(-1).Base += LineVatBase
                                        DictVat.Item(-1).Vat += OrderLine.VatAmount
                                        DictVat.Item(-1).Net += OrderLine.NetAmount
                                    Else
                                        DictVat.Item(-1) = New VatSpecification(OrderLine.VatPercentage, LineVatBase, OrderLine.VatAmount, VatTypeEnum.NotDecuctable, OrderLine.NetAmount)
                                    End If
                                Else
                                    If LineVatBase <> 0 Then
                                        If DictVat.ContainsKey(OrderLine.VatPercentage) Then
                                            DictVat.Item(OrderLine.VatPercentage).Base += LineVatBase
                                            DictVat.Item(OrderLine.VatPercentage).Vat += OrderLine.VatAmount
                                            DictVat.Item(OrderLine.VatPercentage).Net += OrderLine.NetAmount
                                        Else
                                            DictVat.Item(OrderLine.VatPercentage) = New VatSpecification(OrderLine.VatPercentage, LineVatBase, OrderLine.VatAmount, VatTypeEnum.Normal, OrderLine.NetAmount)
                                        End If
                                    End If

                                    ' Discount Amount will never fall unter a specific Vat Percentage, we therefore tread it like a 0% (because we do not need any vat declaration for the discount)
                                    If OrderLine.NetAmount <> LineVatBase Then
                                        If DictVat.ContainsKey(0) Then
                                            DictVat.Item(0).Base += OrderLine.NetAmount - LineVatBase
                                            DictVat.Item(0).Net += OrderLine.NetAmount - LineVatBase
                                        Else
                                            DictVat.Item(0) = New VatSpecification(0, OrderLine.NetAmount - LineVatBase, 0, VatTypeEnum.Normal, OrderLine.NetAmount - LineVatBase)
                                        End If
                                    End If
                                End If

                            End If
                        Next

                        ' An order's invoice fee is added under its own VAT rate, with VAT taken
                        ' as fee × rate / 100. For example, a fee of 50 at 25 adds 12.50 VAT. A
                        ' fee at rate 0 merges into the 0% bucket.
                        If Order.InvoiceFeeAmount <> 0 Then
                            If DictVat.ContainsKey(Order.InvoiceFeeVat) Then
                                DictVat.Item(Order.InvoiceFeeVat).Base += Order.InvoiceFeeAmount
                                DictVat.Item(Order.InvoiceFeeVat).Vat += (Order.InvoiceFeeAmount * Order.InvoiceFeeVat) / 100
                                DictVat.Item(Order.InvoiceFeeVat).Net += Order.InvoiceFeeAmount
                            Else
                                DictVat.Item(Order.InvoiceFeeVat) = New VatSpecification(Order.InvoiceFeeVat,
                                                                          Order.InvoiceFeeAmount,
                                                                          (Order.InvoiceFeeAmount * Order.InvoiceFeeVat) / 100,
                                                                          VatTypeEnum.Normal, Order.InvoiceFeeAmount)
                            End If
                        End If
                    Next

                    If DictVat.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Kontantsalg pr mva sats")
                        Bong.Append(OposPrinter.Reset)

                        For Each kvp As KeyValuePair(Of Decimal, VatSpecification) In DictVat
                            If kvp.Value.VatType = VatTypeEnum.Normal Then
                                ' The rate is printed with format "0.#", so 25 shows as "25% mva"
                                ' and 12.5 as "12.5% mva" with the culture's decimal sign. The VAT
                                ' sum comes first and the Amount is padded to 12.
                                Bong.AppendLine(OposPrinter.MakeLine(kvp.Value.Percentage.ToString("0.#") + "% mva", Nothing, kvp.Value.Vat.ToString("n") + kvp.Value.Amount.ToString("n").PadLeft(12)))
                            Else
                                Bong.AppendLine(OposPrinter.MakeLine("Ikke fradragsberettiget", Nothing, 0.ToString("n") + kvp.Value.Amount.ToString("n").PadLeft(12)))
                            End If
                        Next
                    Else
                        Bong.AppendLine(OposPrinter.MakeLine("Kontantsalg pr mva sats", Nothing, 0.ToString("n") + 0.ToString("n").PadLeft(12)))
                    End If

                    Bong.AppendLine()

                Case Rapport.InitialExchangeCashBox
                    Bong.AppendLine(OposPrinter.MakeLine("Inngående vekselkasse", Nothing, mSelviFen.Balance.ToString("n")))
                    Bong.AppendLine()

                Case Rapport.NumberOfOrders
                    ' Orders with an amount of zero or more are counted, so zero-amount receipts
                    ' count as sales while negative-amount orders do not.
                    Bong.AppendLine(OposPrinter.MakeLine("Antall salgskvitteringer", Nothing, mSelviFen.Orders.LongCount(Function(item As Order) item.Amount >= 0)))
                    Bong.AppendLine()

                Case Rapport.CountOpenedDrawers
                    ' Only the number of drawer-opening log entries is printed here. The same
                    ' query is repeated further down for the per-employee breakdown.
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.CashDrawerOpened, LogTypeEnum.CashDrawerOpenedWithCashier}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    Bong.AppendLine(OposPrinter.MakeLine("Åpning av kasseskuff", Nothing, logitems.Count))
                    Bong.AppendLine()

                Case Rapport.CountCopyReceipts
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ReceiptCopy}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    Bong.AppendLine(OposPrinter.MakeLine("Kopikvitteringer", Nothing, logitems.Count & logitems.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.ProvisionalReceipt
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ProvisionalReceipt}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    Bong.AppendLine(OposPrinter.MakeLine("Foreløpig kvitt.", Nothing, logitems.Count & logitems.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.ReturnOrders
                    Dim ListReturnReceipts As New List(Of Decimal)
                    For Each Order As Order In mSelviFen.Orders
                        Dim ReturnAmount As Decimal = 0

                        For Each OrderLine As OrderLine In Order.OrderLines
                            ' Only lines with a negative Count are summed, and only the prepayment
                            ' article is excluded; gift card articles are not filtered here. Each
                            ' order with a non-zero return sum counts once, e.g. lines of -50 and
                            ' -30 make one receipt of -80.
                            If OrderLine.Count < 0 AndAlso OrderLine.Article.ID <> mSetup.PrePaymentArticleID Then
                                ReturnAmount += OrderLine.Amount
                            End If
                        Next

                        If ReturnAmount <> 0 Then
                            ListReturnReceipts.Add(ReturnAmount)
                        End If
                    Next

                    Bong.AppendLine(OposPrinter.MakeLine("Retur kvitt.", Nothing, ListReturnReceipts.Count & ListReturnReceipts.Sum.ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.Discounts
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ResetDiscount, LogTypeEnum.DiscountChanged, LogTypeEnum.DiscountPercentChanged}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    ' DiscountChanged entries add their amount, while ResetDiscount and
                    ' DiscountPercentChanged entries subtract theirs. For example, a change of 20
                    ' and a reset of 5 give a count of 2 and a sum of 15.00.
                    Bong.AppendLine(OposPrinter.MakeLine("Rabatter", Nothing, logitems.Count & logitems.Sum(Function(item As Log.LogItem) If(item.LogType = LogTypeEnum.DiscountChanged, item.Amount, -item.Amount)).ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.CanceledCash
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderCanceled}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    Bong.AppendLine(OposPrinter.MakeLine("Avbrutte kontantsalg", Nothing, logitems.Count & logitems.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.LineCorrection
                    ' The three line-correction groups read the same log window with different
                    ' type lists and arguments. Feilslag passes 0 where most queries pass -1. The
                    ' Korr query passes -2. The Meny query passes OrderType.Cash. The
                    ' OrderLineCounted queries also pass the text "<0".
                    Dim logitemsFeilslag As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLineCanceled, LogTypeEnum.OrderLineDeleted}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), 0, Nothing, Nothing)
                    logitemsFeilslag.AddRange(Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLineCounted}, 0, String.Empty, 0, 0, "<0", mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), 0, Nothing, Nothing))
                    Dim logitemsKorr As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLineDeleted}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -2, Nothing, Nothing)
                    Dim logitemsMeny As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLineCanceled}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.Cash, -1, Nothing, Nothing)
                    logitemsMeny.AddRange(Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.OrderLineCounted}, 0, String.Empty, 0, 0, "<0", mSelviFen.SelviFenGroup.ID, OrderType.Cash, -1, Nothing, Nothing))

                    ' The heading and the non-empty groups print only when at least one group has
                    ' entries. Otherwise a single zero row takes the section's place.
                    If logitemsFeilslag.Count > 0 OrElse logitemsKorr.Count > 0 OrElse logitemsMeny.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Linjekorreksjoner")
                        Bong.Append(OposPrinter.Reset)

                        If logitemsFeilslag.Count > 0 Then
                            Bong.AppendLine(OposPrinter.MakeLine("Feilslag", Nothing, logitemsFeilslag.Count & logitemsFeilslag.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                        End If

                        If logitemsKorr.Count > 0 Then
                            Bong.AppendLine(OposPrinter.MakeLine("Parkert linje slettet", Nothing, logitemsKorr.Count & logitemsKorr.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                        End If

                        If logitemsMeny.Count > 0 Then
                            Bong.AppendLine(OposPrinter.MakeLine("Parkert linje endra", Nothing, logitemsMeny.Count & logitemsMeny.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                        End If
                    Else
                        Bong.AppendLine(OposPrinter.MakeLine("Linjekorreksjoner", Nothing, 0 & 0.ToString("n").PadLeft(12)))
                    End If
                    Bong.AppendLine()

                Case Rapport.Surveys
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ReceiptSurveySaved}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    If logitems.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Prisundersøkelser")
                        Bong.Append(OposPrinter.Reset)

                        'Group Surveys by Article
                        Dim dict1 As New Dictionary(Of Integer, List(Of Decimal))
                        ' Survey entries are grouped first by RefId, which is then used to build
                        ' an Article. Each article's amounts are then merged into its main group's
                        ' list, so the printed count is per main group.
                        For Each item As Log.LogItem In logitems
                            Dim list As List(Of Decimal) = Nothing
                            If dict1.TryGetValue(item.RefId, list) Then
                                list.Add(item.Amount)
                            Else
                                list = New List(Of Decimal)
                                list.Add(item.Amount)
                                dict1.Add(item.RefId, list)
                            End If
                        Next

                        'Group Surveys by Main Group
                        Dim dict2 As New Dictionary(Of Integer, List(Of Decimal))
                        For Each kvp As KeyValuePair(Of Integer, List(Of Decimal)) In dict1
                            Dim article As New Article(kvp.Key)

                            Dim list As List(Of Decimal) = Nothing
                            If dict2.TryGetValue(article.MainGroup.ID, list) Then
                                list.AddRange(kvp.Value)
                            Else
                                ' The first list for a main group is a copy of the article's list.
                                ' Later AddRange calls for other articles in the group therefore
                                ' do not change dict1's lists.
                                list = New List(Of Decimal)(kvp.Value)
                                dict2.Add(article.MainGroup.ID, list)
                            End If
                        Next

                        'Print  Dictionary by Main Group
                        For Each kvp As KeyValuePair(Of Integer, List(Of Decimal)) In dict2
                            Dim mg As New MainGroup(kvp.Key)
                            Bong.AppendLine(OposPrinter.MakeLine(mg.Name, Nothing, kvp.Value.Count & kvp.Value.Sum.ToString("n").PadLeft(12)))
                        Next
                    Else
                        Bong.AppendLine(OposPrinter.MakeLine("Prisundersøkelser", Nothing, 0 & 0.ToString("n").PadLeft(12)))
                    End If

                    Bong.AppendLine()

                Case Rapport.OtherCorrections
                    ' Other corrections and training receipts always print a zero count and zero
                    ' sum. No data is read for them.
                    Bong.AppendLine(OposPrinter.MakeLine("Andre korreksjoner", Nothing, 0 & 0.ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.ShippingReceipts
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ReceiptShipping}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    Bong.AppendLine(OposPrinter.MakeLine("Utleveringskvitteringer", Nothing, logitems.Count & logitems.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.ReportTraningReceipts
                    Bong.AppendLine(OposPrinter.MakeLine("Treningskvitteringer", Nothing, 0 & 0.ToString("n").PadLeft(12)))
                    Bong.AppendLine()

                Case Rapport.GrandTotal
                    ' Grand totals come from the signature log for this register group up to the
                    ' settlement time. They print in three columns: sales, returns and net.
                    Dim gt As SignatureLog.GrandTotal = SignatureLog.GetGrandTotal(mSelviFen.SelviFenGroup.ID, mSelviFen.DateTime)

                    Bong.AppendLine(OposPrinter.MakeLine("", "Grand total", ""))
                    Bong.AppendLine(OposPrinter.MakeLine("salg", "retur", "netto"))
                    Bong.AppendLine(OposPrinter.MakeLine(gt.Sales.ToString("n"), gt.Credit.ToString("n"), gt.Total.ToString("n")))
                    Bong.AppendLine()

                Case Rapport.TerminalSaleSums

                Case Rapport.ApprovedInvoices
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.ApprovedInvoice}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)
                    ' Approved invoices, gift card sales and prepayments each print nothing when
                    ' there is nothing to report, unlike the statutory rows above, which print
                    ' zeros.
                    If logitems.Count > 0 Then
                        Bong.AppendLine(OposPrinter.MakeLine("Godkjente fakturaer", Nothing, logitems.Count & logitems.Sum(Function(item As Log.LogItem) item.Amount).ToString("n").PadLeft(12)))
                        Bong.AppendLine()
                    End If

                Case Rapport.GiftCardSales
                    If mSelviFen.GiftCardSales <> 0 Then
                        Bong.AppendLine(OposPrinter.MakeLine("Salg gavekort", Nothing, mSelviFen.GiftCardSales.ToString("n")))
                        Bong.AppendLine()
                    End If

                Case Rapport.PrePayments
                    Dim PrePaySales As Decimal = 0

                    For Each Order As Order In mSelviFen.Orders
                        For Each OrderLine As OrderLine In Order.OrderLines
                            ' This is the counterpart of the earlier article filter, but it
                            ' matches only the prepayment article. Gift card lines are covered by
                            ' GiftCardSales instead.
                            If OrderLine.Article.ID = mSetup.PrePaymentArticleID Then
                                PrePaySales += OrderLine.Amount
                            End If
                        Next
                    Next

                    If PrePaySales <> 0 Then
                        Bong.AppendLine(OposPrinter.MakeLine("Forhåndsbetaling", Nothing, PrePaySales.ToString("n")))
                        Bong.AppendLine()
                    End If

                Case Rapport.InvoicePaying
                    If mSelviFen.Deposits.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Betaling av faktura")
                        Bong.Append(OposPrinter.Reset)

                        For Each item As Deposit In mSelviFen.Deposits
                            ' Each invoice payment row is labelled with customer and invoice
                            ' number, e.g. customer 1002 and invoice 55 give "K1002, F55".
                            Bong.AppendLine(OposPrinter.MakeLine("K" & item.Customer.CustomerNo & ", F" & item.InvoiceNo, Nothing, item.Amount.ToString("n")))
                        Next

                        Bong.AppendLine()
                    End If

                Case Rapport.WithdrawAndDepositInDrawer
                    If mSelviFen.CashWithDrawals.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Uttak og innskudd(-) i kasse")
                        Bong.Append(OposPrinter.Reset)

                        For Each item As CashWithdrawal In mSelviFen.CashWithDrawals
                            Bong.AppendLine(OposPrinter.MakeLine(item.Employee.Name & ", " & item.Description, Nothing, item.Amount.ToString("n")))
                        Next

                        ' The total row is added only when there are at least two entries, since
                        ' with one entry it would repeat that entry's amount.
                        If mSelviFen.CashWithDrawals.Count > 1 Then
                            Dim sum As Decimal = 0
                            For Each item As CashWithdrawal In mSelviFen.CashWithDrawals
                                sum += item.Amount
                            Next

                            Bong.AppendLine(OposPrinter.MakeLine(OposPrinter.Bold + "Totalt uttak", Nothing, sum.ToString("n")))
                        End If

                        Bong.AppendLine()
                    End If

                Case Rapport.ExtraInfoHeader
                    Bong.AppendLine(StrDup(LineChars, "-"))
                    Bong.AppendLine(OposPrinter.Bold + "Ekstra informasjon")
                    Bong.AppendLine(OposPrinter.Reset)

                Case Rapport.BankSales
                    ' With calculated values, only the computed bank turnover is shown. Otherwise
                    ' the register's line amounts are shown with each non-zero line, the tip
                    ' share, and any difference against the computed figure. For example, lines
                    ' summing to 1000 against a computed 980 print "(Diff kvitteringer 20.00)".
                    If mSelviFen.UseCalculatedValues Then
                        If mSelviFen.SalesBank <> 0 Then
                            Bong.AppendLine(OposPrinter.MakeLine("Beregnet omsetning bank", Nothing, mSelviFen.SalesBank.ToString("n")))
                        End If
                    Else
                        If mSelviFen.SumLineAmounts <> 0 Then
                            Bong.AppendLine(OposPrinter.MakeLine("Omsetning bank", Nothing, mSelviFen.SumLineAmounts.ToString("n")))

                            For Each item As SelviFenLine In mSelviFen.SelviFenLines
                                If item.Amount <> 0 Then
                                    Bong.AppendLine(OposPrinter.MakeLine(item.Name, Nothing, item.Amount.ToString("n")))
                                End If
                            Next

                            If mSelviFen.ExtraAmount <> 0 Then
                                ' Lines that open with "(" in the label get the closing ")"
                                ' appended to the value, so the parentheses wrap the whole row.
                                Bong.AppendLine(OposPrinter.MakeLine("(Herav tips", Nothing, (mSelviFen.ExtraAmount.ToString("n") + ")")))
                            End If
                            If mSelviFen.SumLineAmounts <> mSelviFen.SalesBank Then
                                Bong.AppendLine(OposPrinter.MakeLine("(Diff kvitteringer", Nothing, (mSelviFen.SumLineAmounts - mSelviFen.SalesBank).ToString("n") + ")"))
                            End If
                        End If
                    End If

                    ' E-purse top-ups are checked after either branch, so they can print even when
                    ' no bank turnover line was printed.
                    If mSelviFen.LoadEPurseCards <> 0 Then
                        Bong.AppendLine(OposPrinter.MakeLine("(Herav påfylling", Nothing, (mSelviFen.LoadEPurseCards.ToString("n") + ")")))
                    End If

                    Bong.AppendLine()

                Case Rapport.VoucherDiff

                    Dim VoucherDiff As Decimal = 0

                    For Each order As Order In mSelviFen.Orders
                        ' Only refund-note orders count. Each one adds the negated order amount
                        ' plus its payments. For example, an amount of -200 with payments
                        ' totalling -150 adds 50.
                        If order.RefundNote Then
                            VoucherDiff -= order.Amount
                            For Each cp As CashPayment In order.CashPayments
                                VoucherDiff += cp.Amount
                            Next
                        End If
                    Next

                    If VoucherDiff <> 0 Then
                        Bong.AppendLine(OposPrinter.MakeLine("Utskrevne tilgodelapper", Nothing, VoucherDiff.ToString("n")))
                        Bong.AppendLine()
                    End If

                ' VB evaluates the Case expression as a bitwise And with the Boolean, which is -1
                ' when True and 0 when False. When mZReport is True the Rapport value is
                ' unchanged; when False the expression is 0, so it no longer matches this
                ' section's own step. The same applies to the other And mZReport cases.
                Case Rapport.CurrencyVat And mZReport
                    If mSelviFen.Currencies.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Betaling med valuta")
                        Bong.Append(OposPrinter.Reset)

                        For Each currencyItem As SelviFenCurrency In mSelviFen.Currencies

                            Bong.AppendLine(OposPrinter.MakeLine(currencyItem.CurrencyAmount.ToString("n") + " " + currencyItem.Currency.ISO, Nothing, currencyItem.Amount.ToString("n").PadLeft(12)))

                            ' The counted line is added only for currencies where the counted and
                            ' registered figures differ.
                            If currencyItem.CurrencyDifference <> 0 Then
                                Bong.AppendLine("  (Opptalt " + currencyItem.CountedCurrency.ToString("n") + " " + currencyItem.Currency.ISO + " = " + currencyItem.CountedAmount.ToString("n") + ")")
                            End If

                        Next

                        Bong.AppendLine()
                    End If

                Case Rapport.TerminalSaleSums And mZReport
                    If mSelviFen.UseCalculatedValues AndAlso mSelviFen.SumLineAmounts > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Tall fra bankterminal")
                        Bong.Append(OposPrinter.Reset)

                        Bong.AppendLine(OposPrinter.MakeLine("Omsetning bank", Nothing, mSelviFen.SumLineAmounts.ToString("n")))

                        For Each item As SelviFenLine In mSelviFen.SelviFenLines
                            Bong.AppendLine(OposPrinter.MakeLine(item.Name, Nothing, item.Amount.ToString("n")))
                        Next

                        Bong.AppendLine()
                    End If

                Case Rapport.CashCounts And mZReport
                    If mSetupPrinting.PrintCashCounts AndAlso mSelviFen.CashCounts.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Opptalte valører")
                        Bong.Append(OposPrinter.Reset)

                        ' Denominations found in the regional table print with their name. Others
                        ' fall back to the denomination value turned into text. Counts are
                        ' right-aligned in five characters.
                        Dim coins As Dictionary(Of Decimal, String) = RegionalInfo.Denominations
                        For Each selviFenCashCount As SelviFenCashCount In mSelviFen.CashCounts
                            Dim typeName As String
                            If coins.ContainsKey(selviFenCashCount.Denomination) Then
                                typeName = coins.Item(selviFenCashCount.Denomination)
                            Else
                                typeName = selviFenCashCount.Denomination
                            End If

                            Bong.Append(selviFenCashCount.Count.ToString().PadLeft(5))
                            Bong.Append(" ")
                            Bong.AppendLine(typeName)
                        Next

                        Dim coinsCount As Integer = 0
                        Dim coinsValue As Decimal = 0
                        Dim billsCount As Integer = 0
                        Dim billsValue As Decimal = 0
                        For Each selviFenCashCount As SelviFenCashCount In mSelviFen.CashCounts
                            ' Denominations above LargestCoin count as bills and the rest as
                            ' coins, so a denomination equal to the largest coin is a coin. For
                            ' example, with a largest coin of 20, three 50s give 3 bills worth 150
                            ' and four 20s give 4 coins worth 80.
                            If selviFenCashCount.Denomination > RegionalInfo.LargestCoin Then
                                billsCount += selviFenCashCount.Count
                                billsValue += selviFenCashCount.Count * selviFenCashCount.Denomination
                            Else
                                coinsCount += selviFenCashCount.Count
                                coinsValue += selviFenCashCount.Count * selviFenCashCount.Denomination
                            End If
                        Next

                        If billsCount > 0 Then
                            Bong.AppendLine(billsCount & " sedler, tilsammen " & billsValue.ToString("n"))
                        End If

                        If coinsCount > 0 Then
                            Bong.AppendLine(coinsCount & " mynter, tilsammen " & coinsValue.ToString("n"))
                        End If

                        Bong.AppendLine()
                    End If

                Case Rapport.CashDrawerOpenedByCashier
                    Dim logitems As List(Of Log.LogItem) = Log.ReadLog(LastDateTime, mSelviFen.DateTime, New Integer() {LogTypeEnum.CashDrawerOpened, LogTypeEnum.CashDrawerOpenedWithCashier}, 0, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, CType(-1, OrderType), -1, Nothing, Nothing)

                    If logitems.Count > 0 Then
                        Bong.AppendLine(OposPrinter.Bold + "Åpning av kasseskuff")
                        Bong.Append(OposPrinter.Reset)

                        ' With no previous settlement time, only the end of the window is printed.
                        ' Otherwise both ends are printed in day.month and hour:minute form.
                        If LastDateTime Is Nothing Then
                            Bong.AppendLine("Fram til " & mSelviFen.DateTime.ToString("d.M kl. HH:mm"))
                        Else
                            Bong.AppendLine(LastDateTime.Value.ToString("d.M kl. HH:mm") + " til " & mSelviFen.DateTime.ToString("d.M kl. HH:mm"))
                        End If

                        ' The SortedDictionary keys on employee ID, so the per-employee rows print
                        ' in ascending ID order. Entries of type CashDrawerOpenedByKey are counted
                        ' on a separate row and are not given to any employee.
                        Dim dictItems As New SortedDictionary(Of Integer, Integer)
                        Dim countWithKey As Integer = 0
                        For Each logItem As Log.LogItem In logitems

                            If logItem.LogType = LogTypeEnum.CashDrawerOpenedByKey Then
                                countWithKey += 1
                                Continue For
                            End If

                            If dictItems.ContainsKey(logItem.EmployeeId) Then
                                dictItems(logItem.EmployeeId) += 1
                            Else
                                dictItems.Add(logItem.EmployeeId, 1)
                            End If
                        Next

                        If countWithKey > 0 Then
                            Bong.AppendLine(OposPrinter.MakeLine("*Med nøkkel*", Nothing, countWithKey))
                        End If

                        For Each item As KeyValuePair(Of Integer, Integer) In dictItems
                            Bong.AppendLine(OposPrinter.MakeLine((New Employee(item.Key)).Name, Nothing, item.Value))
                        Next
                        Bong.AppendLine()
                    End If

                Case Rapport.SelviFenText And mZReport
                    ' The configured free text is printed as is, and only when it contains
                    ' something other than whitespace.
                    If Not String.IsNullOrWhiteSpace(mSetupPrinting.SelviFenText) Then
                        Bong.AppendLine(mSetupPrinting.SelviFenText)
                        Bong.AppendLine()
                    End If

            End Select

            ' The field itself is advanced, not a local copy, so the class sees how far the report
            ' has got after the call.
            mCurrentPrintItem += 1
        Loop

        ' The feed-and-cut code is appended last, so the paper is cut only after every section has
        ' been sent in the same print job.
        Bong.Append(OposPrinter.FeedCut)
        p.PrintNormal(PrinterStation.Receipt, Bong.ToString())

    End Sub

End Class
