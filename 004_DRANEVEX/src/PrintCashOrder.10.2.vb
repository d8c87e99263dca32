' Builds a cash-order receipt as printer-coded text and prints it on a point-of-service receipt
' printer. The single method first measures the order lines to pick column widths and to decide
' whether each line gets a second row. It then adds the header, line items, VAT summary, payments,
' change and footer to one StringBuilder. Whenever a barcode or QR code must appear, the buffered
' text is sent with PrintNormal and the buffer is cleared, so text and codes print in the right
' order. Column widths and the two-row flag are class fields that are reset at the start of each
' call.
Imports C1.C1Pdf
Imports System.Drawing.Printing
Imports Microsoft.PointOfService

Partial Public Class PrintCashOrder
#Region "Methods"
    Private Sub CashReciept_OPOS(p As PosPrinter)
        ' Every separator and the description width come from the printer's receipt line width in
        ' characters, so the layout follows the connected printer.
        Dim TotalChars As Integer = p.RecLineChars
        ' These are class fields, so they are reset here; otherwise widths from a previous receipt
        ' would carry over.
        mWidestDiscount = 0
        mWidestCount = 0
        mWidestAmount = 0
        Dim TempLen As Integer
        Dim CashbackViaCashmachine As Boolean
        ' The amount column is as wide as the longest formatted amount, plus one for the "*"
        ' prefix on offer lines; for example 1,234.50 needs 8 characters, or 9 if it is an offer.
        For Each ol As OrderLinePrintInfo In mLines
            TempLen = ol.Amount.ToString("n", mCulture).Length
            If ol.Offer Then
                TempLen += 1
            End If
            If TempLen > mWidestAmount Then
                mWidestAmount = TempLen
            End If
        Next
        ' When VAT is shown, the third column holds a rate such as "25%", so it starts at width 3;
        ' the discount widths measured below can only widen it.
        If mSetupPrinting.SpecifyVatOnReceipt Then
            mWidestDiscount = 3
        End If
        ' mExtraLine selects the two-row layout: description, VAT and amount on the first row,
        ' "(count x price discount)" on the second. Besides the setup flag, it is switched on when
        ' VAT is shown and any line has a discount, or when a count is wider than 5 characters.
        mExtraLine = mSetupPrinting.ExtraCashOrderLine
        If Not mExtraLine Then
            If mSetupPrinting.SpecifyVatOnReceipt Then
                For Each ol In mLines
                    If ol.Discount <> 0 Then
                        mExtraLine = True
                        Exit For
                    End If
                Next
            End If
            If Not mExtraLine Then
                For Each ol In mLines
                    ' The "0.###" format drops trailing zeros: 2 gives "2" and 1.5 gives "1.5". A
                    ' count of 12.125 gives 6 characters, which forces the two-row layout.
                    TempLen = ol.Count.ToString("0.###", mCulture).Length
                    If TempLen > mWidestCount Then
                        mWidestCount = TempLen
                    End If
                Next
                If mWidestCount > 5 Then
                    mExtraLine = True
                End If
            End If
            ' The discount width is only measured for the single-row layout; the format adds an
            ' explicit sign and percent, so 10 gives "+10%" (4 characters).
            If Not mExtraLine Then
                For Each ol In mLines
                    If ol.Discount <> 0 Then
                        TempLen = ol.Discount.ToString("+0.##'%';-0.##'%'", mCulture).Length
                        If TempLen > mWidestDiscount Then
                            mWidestDiscount = TempLen
                        End If
                    End If
                Next
            End If
        End If
        ' Each column takes its width plus one separating space from the line. Example: 42
        ' characters, amount 8, count 3, discount 4 gives 42-9-4-5 = 24 for the description. In
        ' the two-row layout the count column is not subtracted.
        Dim DescriptionLen As Integer = TotalChars - mWidestAmount - 1
        If Not mExtraLine Then
            DescriptionLen -= mWidestCount + 1
        End If
        If mWidestDiscount > 0 Then
            DescriptionLen -= mWidestDiscount + 1
        End If

        ' Text and printer control sequences from OposPrinter are collected here and flushed at
        ' each barcode and at the end.
        Dim s As New Text.StringBuilder

        s.Append(OposPrinter.PrintTopLogo)

        ' Phone and fax share one centred line, and each part appears only when it is set.
        Dim tempStr = ""
        If mSetup.Telephone <> String.Empty Then
            tempStr = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone '"Telefon:"
        End If
        If mSetup.Telefax <> String.Empty Then
            If tempStr <> String.Empty Then
                tempStr += " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax '"Faks:"
            Else
                tempStr = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax '"Faks:"
            End If
        End If
        If tempStr <> "" Then
            s.AppendLine(OposPrinter.AlignC & tempStr)
        End If
        s.AppendLine()

        ' Payout-signature mode uses a fixed heading in place of the order name.
        If mPayoutSignature Then
            s.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Bekreftelse på utbetaling")
        ElseIf mName <> String.Empty Then
            s.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mName)
        End If

        ' The copy and not-valid banners are printed at double size so they stand out.
        If mCopy Then
            s.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture))
        End If
        If mNotValidAsReceipt Then
            s.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture))
        End If

        ' Refund notes print the centralized credit-note number as an EAN-13 barcode when the
        ' printer supports barcodes. The text so far is flushed first so the code lands under the
        ' heading. If PrintBarCode throws, the number is added to the buffer as centred text
        ' instead.
        If Order.RefundNote Then
            s.AppendLine()
            s.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture))
            Dim CentralNo = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
            If Not String.IsNullOrEmpty(CentralNo) Then
                If p.CapRecBarCode Then
                    p.PrintNormal(PrinterStation.Receipt, s.ToString)
                    s.Clear()
                    Try
                        p.PrintBarCode(PrinterStation.Receipt, CentralNo, BarCodeSymbology.EanJan13, p.RecLineHeight * 2, p.RecLineHeight * 2, -2, BarCodeTextPosition.Below)
                    Catch ex As Exception
                        s.AppendLine(OposPrinter.AlignC & CentralNo)
                    End Try
                Else
                    s.AppendLine(OposPrinter.AlignC & CentralNo)
                End If
            End If
        End If
        ' Resets the alignment and size set by the header lines before the body starts.
        s.Append(OposPrinter.Reset)

        s.AppendLine(StrDup(TotalChars, "-"))

        ' Uses the current time when the order has no invoice date.
        s.AppendLine(OposPrinter.MakeLine(mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g", mCulture), Nothing, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrder.ID)) '"Ordrenr:"
        s.Append(OposPrinter.Reset)
        ' The POS id is the licence number and the group ID joined by a hyphen.
        s.AppendLine(OposPrinter.MakeLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mSetup.LicenceNo & "-" & mOrder.SelviFenGroup.ID, Nothing, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptNo)) '"PosId:""ReceiptId:"

        s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & Order.Customer.Name & " (" & Order.Customer.CustomerNo & ")") '"Kunde:"

        ' The address block is printed only when the setup asks for it, and each blank part is
        ' skipped.
        If mSetupPrinting.AddressOnReceipt Then
            If Order.Customer.MailingAddress.Trim <> String.Empty Then
                s.AppendLine(Order.Customer.MailingAddress)
            End If
            If Order.Customer.MailingZip.Trim <> String.Empty OrElse Order.Customer.MailingCity.Trim <> String.Empty Then
                s.AppendLine(Order.Customer.MailingZip & " " & Order.Customer.MailingCity)
            End If
            If Order.Customer.Telephone.Trim <> String.Empty OrElse Order.Customer.Phone.Trim <> String.Empty Then
                s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & DivideByComma(Order.Customer.Telephone, Order.Customer.Phone))
            End If
        End If

        s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & Order.Employee.Name) '"Vår ref:"
        If Order.Reference.Trim <> String.Empty Then
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & Order.Reference) '"Referanse:"
        End If
        If Order.YourRef.Trim <> String.Empty Then
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture) & ": " & Order.YourRef) '"Deres ref:"
        End If

        s.AppendLine(StrDup(TotalChars, "-"))

        ' The VAT header is left-padded so it ends over the VAT column. In the two-row layout that
        ' column ends at DescriptionLen + 1 + mWidestDiscount; the single-row layout adds the
        ' count column and its space. Example: description 24 and discount 3 put the header's last
        ' letter at column 28.
        If mSetupPrinting.SpecifyVatOnReceipt Then
            If mExtraLine Then
                s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(DescriptionLen + 1 + mWidestDiscount))
            Else
                s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(mWidestCount + DescriptionLen + 2 + mWidestDiscount))
            End If
            s.AppendLine(StrDup(TotalChars, "-"))
        End If

        If mOrder.Info.Trim <> String.Empty AndAlso Not mSetupPrinting.NoCashOrderInfo Then
            s.AppendLine(mOrder.Info.Trim)
        End If

        ' Surplus starts as the negated, rounded order total. Payments are added and tips
        ' subtracted further down, so a positive remainder is change or an amount owed. Example:
        ' total 199.50 paid with 200 leaves 0.50.
        Dim Surplus = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)
        For Each ol In mLines
            ' Hidden articles are still printed when their amount is non-zero, so printed amounts
            ' still add up to the total.
            If ol.Article.HideOnInvoice = False OrElse ol.Amount <> 0 Then
                If mExtraLine Then
                    ' PadRight followed by Substring makes each cell exactly the column width,
                    ' padding short text and cutting long text; every cell below uses the same
                    ' pattern.
                    s.Append(ol.Description.PadRight(DescriptionLen).Substring(0, DescriptionLen))
                    s.Append(" ")
                    If mSetupPrinting.SpecifyVatOnReceipt Then
                        s.Append(ol.Vat.ToString("0'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount))
                        s.Append(" ")
                    End If
                    If ol.Offer Then
                        s.AppendLine(("*" & ol.Amount.ToString("n", mCulture)).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    Else
                        s.AppendLine(ol.Amount.ToString("n", mCulture).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    End If
                    ' Longer descriptions continue in chunks of DescriptionLen. Example: width 24
                    ' and 60 characters print 0-23 on the first row, 24-47 at i=24, and 48-59 at
                    ' i=48, the last chunk because 48+24 > 60.
                    If Not mSetupPrinting.SingleLineReceipt AndAlso ol.Description.Length > DescriptionLen Then
                        For i = DescriptionLen To ol.Description.Length Step DescriptionLen
                            If i + DescriptionLen > ol.Description.Length Then
                                s.AppendLine(ol.Description.Substring(i))
                            Else
                                s.AppendLine(ol.Description.Substring(i, DescriptionLen))
                            End If
                        Next
                    End If
                    ' The second row shows count times unit price, a star for offers, and the
                    ' discount with its sign flipped, so a stored 10 prints as "-10%".
                    s.Append("(")
                    s.Append(ol.Count.ToString("0.###", mCulture))
                    s.Append(" x ")
                    s.Append(ol.Price.ToString("n", mCulture))
                    If ol.Offer Then
                        s.Append("*")
                    End If
                    If ol.Discount <> 0 Then
                        s.Append(" " & (-ol.Discount).ToString("+0.##'%';-0.##'%'", mCulture))
                    End If
                    s.AppendLine(")")
                Else
                    ' In the single-row layout the count comes first, right-aligned in its own
                    ' column.
                    s.Append(ol.Count.ToString("0.###", mCulture).PadLeft(mWidestCount).Substring(0, mWidestCount))
                    s.Append(" ")
                    s.Append(ol.Description.PadRight(DescriptionLen).Substring(0, DescriptionLen))
                    s.Append(" ")
                    ' The third column shows the VAT rate when VAT is specified, otherwise the
                    ' discount without a sign. It is blank-filled when this line has no discount
                    ' but others do, so the amounts stay aligned.
                    If mSetupPrinting.SpecifyVatOnReceipt Then
                        s.Append(ol.Vat.ToString("0'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount) & " ")
                    ElseIf ol.Discount <> 0 Then
                        s.Append((-ol.Discount).ToString("0.##'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount) & " ")
                    ElseIf mWidestDiscount > 0 Then
                        s.Append(Space(mWidestDiscount) & " ")
                    End If
                    If ol.Offer Then
                        s.AppendLine(("*" & ol.Amount.ToString("n", mCulture)).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    Else
                        s.AppendLine(ol.Amount.ToString("n", mCulture).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    End If
                    If Not mSetupPrinting.SingleLineReceipt AndAlso ol.Description.Length > DescriptionLen Then
                        For i = DescriptionLen To ol.Description.Length Step DescriptionLen
                            If i + DescriptionLen > ol.Description.Length Then
                                ' Continuation rows are indented by the count column plus one
                                ' space so they stay under the description.
                                s.AppendLine(Space(mWidestCount + 1) & ol.Description.Substring(i))
                            Else
                                s.AppendLine(Space(mWidestCount + 1) & ol.Description.Substring(i, DescriptionLen))
                            End If
                        Next
                    End If
                End If
                ' Offer lines can also show the article's ordinary sales price and its offer as a
                ' discount percent.
                If mSetupPrinting.SpecifyOfferPrice AndAlso ol.Offer AndAlso ol.Article.LastUpdate < mOrder.InvoiceDate Then
                    s.AppendLine(String.Format("Før {0} ({1})", ol.Article.SalesPrice.ToString("n"), ol.Article.OfferAsDiscountPercent.ToString("0,#\%")))
                End If
                If mSetupPrinting.LineWithArticleNo Then
                    s.AppendLine(ol.Article.ArticleNo)
                End If
                ' Serial numbers, centralized gift-card numbers and line info each follow the item
                ' on their own lines.
                For Each sno In ol.SerialNumbers
                    s.AppendLine(sno.Serial)
                Next
                If ol.Article.ID = mSetup.CentralizedGiftCardId Then
                    ' A gift-card line can have several stored numbers, and each one is printed.
                    Dim CentralNo = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, ol.OlId)
                    For Each No In CentralNo
                        s.AppendLine(No)
                    Next
                End If
                If ol.Info <> String.Empty Then
                    s.AppendLine(ol.Info)
                End If
            End If
        Next

        Dim VatSpec = mOrder.VatSpecification

        s.AppendLine(StrDup(TotalChars, "-"))

        ' A net receipt prints the net amount first. Any non-deductible VAT is added to it. Then
        ' come one row per VAT entry and finally the total.
        If mSetupPrinting.NetReceipt Then
            Dim cvat = VatSpecification.GetNotDecuctable(VatSpec)
            If cvat IsNot Nothing Then
                s.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, (mOrder.NetAmount + cvat.Vat).ToString("n", mCulture)))
            Else
                s.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, mOrder.NetAmount.ToString("n", mCulture)))
            End If
            Dim amountStr As String = String.Empty
            ' The currency symbol goes before or after the total, or is left out, depending on the
            ' regional setting; any other value leaves amountStr empty.
            Select Case RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                    amountStr = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back
                    amountStr = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front
                    amountStr = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select

            ' With one VAT entry the base amount is omitted; with several, each row shows its base
            ' in parentheses. Non-deductible rows always show 0 as their VAT.
            If VatSpec.Count = 1 Then
                If VatSpec(0).VatType = PCEnums.VatType.Vat Then
                    s.Append(OposPrinter.AlignR & VatSpec(0).Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture))
                    s.AppendLine(VatSpec(0).Vat.ToString("n", mCulture))
                Else
                    s.Append(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture))
                    s.AppendLine((0).ToString("n", mCulture))
                End If
            Else
                For Each vs In VatSpec
                    If vs.VatType = PCEnums.VatType.Vat Then
                        s.Append(OposPrinter.AlignR & vs.Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & vs.Base.ToString("n", mCulture) & ")")
                        s.AppendLine(vs.Vat.ToString("n", mCulture))
                    Else
                        s.Append(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & " (" & vs.Amount.ToString("n", mCulture) & ")")
                        s.AppendLine((0).ToString("n", mCulture))
                    End If
                Next
            End If
            s.Append(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture))
            s.AppendLine(amountStr)
        Else
            Dim str As String = String.Empty
            Select Case RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                    str = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back
                    str = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front
                    str = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select
            s.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, OposPrinter.Bold & str))
            s.AppendLine(OposPrinter.Reset)

            ' These widths are local and separate from the line-item column fields.
            Dim WidestMoney As Integer = 0
            Dim WidestAmount As Integer = 0
            Dim WidestPercentage As Integer = 0
            For Each vs In VatSpec
                TempLen = vs.Vat.ToString("n", mCulture).Length
                If TempLen > WidestMoney Then
                    WidestMoney = TempLen
                End If
                TempLen = vs.Percentage.ToString("0.#\%", mCulture).Length
                If TempLen > WidestPercentage Then
                    WidestPercentage = TempLen
                End If
                TempLen = vs.Amount.ToString("n", mCulture).Length
                If TempLen > WidestAmount Then
                    WidestAmount = TempLen
                End If
            Next
            For Each vs In VatSpec
                s.Append(OposPrinter.AlignR)
                If vs.VatType = PCEnums.VatType.Vat Then
                    s.Append(vs.Percentage.ToString("0.#\%", mCulture).PadLeft(WidestPercentage).Substring(0, WidestPercentage))
                    s.Append("  ")
                    s.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture))
                    s.Append("  ")
                    s.Append(vs.Vat.ToString("n", mCulture).PadLeft(WidestMoney).Substring(0, WidestMoney))
                    s.Append("  ")
                Else
                    s.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture))
                End If
                s.AppendLine(vs.Amount.ToString("n", mCulture).PadLeft(WidestAmount).Substring(0, WidestAmount))
            Next
        End If
        ' Sum of discounts adds, for each discounted line, count times price minus the line
        ' amount. Example: 2 x 100 at 10% has amount 180, which adds 20, printed as -20.00.
        If mSetupPrinting.SpecifyDiscounts AndAlso Setup.SharedProVersion Then
            Dim Amount As Decimal = 0
            For Each ol As OrderLine In mOrder.OrderLines
                If ol.Discount <> 0 Then
                    Amount += ol.Count * ol.Price - ol.Amount
                End If
            Next
            If Amount <> 0 Then
                Dim DiscountText = String.Format("{0}: {1}", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SumOfDiscounts", mCulture), (-Amount).ToString("n", mCulture))
                s.AppendLine()
                s.AppendLine(OposPrinter.CenterSection(DiscountText))
            End If
        End If

        If mOrder.CashPayments.Count > 0 Then
            ' Payments are sorted by CashPaymentType in descending order before printing; a type
            ' of -7 marks cashback paid out through a cash machine.
            Order.CashPayments.ApplySort(ComponentModel.TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), ComponentModel.ListSortDirection.Descending)
            s.AppendLine()
            For Each py In mOrder.CashPayments
                If py.CashPaymentType = -7 Then
                    CashbackViaCashmachine = True
                End If
                If py.Amount <> 0 Then
                    ' Payment amounts are padded to 11 characters so they line up with the
                    ' separator and the change line below.
                    s.AppendLine(OposPrinter.AlignR & py.GetLocalizedName(mCulture) & py.Amount.ToString("n", mCulture).PadLeft(11))
                    Surplus += py.Amount
                End If
            Next
        End If
        ' The dash rule above the change line appears only when something is left over.
        If Surplus > 0 Then
            s.AppendLine(OposPrinter.AlignR & StrDup(11, "-"))
        End If
        ' Tips are printed and subtracted from Surplus so they are not paid out as change.
        ' Example: total 100, card 120, tip 20 gives Surplus 20, then 0, so no cashback line is
        ' printed.
        For Each py In mOrder.CashPayments
            If py.Tip <> 0 Then
                s.AppendLine(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture) & py.Tip.ToString("n", mCulture).PadLeft(11))
                Surplus -= py.Tip
            End If
        Next
        ' Only non-refund orders print a change line; for a refund note the same positive surplus
        ' becomes the amount owed below.
        If Not mOrder.RefundNote AndAlso Surplus > 0 Then
            s.Append(OposPrinter.AlignR)
            If CashbackViaCashmachine Then
                s.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) & ")")
            Else
                s.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture))
            End If
            s.AppendLine(Surplus.ToString("n", mCulture).PadLeft(11))
        End If
        s.Append(OposPrinter.Reset)
        If mOrder.RefundNote AndAlso Surplus > 0 Then
            s.AppendLine()
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture) & ": " & Surplus.ToString("n", mCulture))
            s.AppendLine()
            s.AppendLine()
            s.AppendLine(StrDup(TotalChars, "-"))
            s.AppendLine(Date.Today.ToShortDateString & ", " & Order.Employee.Name)
            ' For refund notes the receipt text is replaced with the refund-note template, with
            ' field and date codes filled in, and is printed in the footer further down.
            mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
        ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
            s.AppendLine()
            s.AppendLine()
            s.AppendLine(StrDup(TotalChars, "-"))
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture))
            s.AppendLine()
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ":")
        End If
        ' None of the footer sections below are printed in payout-signature mode.
        If Not mPayoutSignature AndAlso
            Not String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) AndAlso
            Not String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) Then
            Dim text = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
            s.AppendLine()
            s.AppendLine(text)
        End If
        If Not mPayoutSignature AndAlso mReceiptText <> String.Empty Then
            s.AppendLine()
            s.AppendLine(OposPrinter.CenterSection(mReceiptText))
        End If
        ' The last two digits of the order ID are printed large when both settings are on; And
        ' evaluates both operands.
        If Not mPayoutSignature AndAlso (mSetup.PickingListWhenParked And mSetupPrinting.LastTwoOrderIdBold) Then
            s.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & Microsoft.VisualBasic.Right(mOrder.ID.ToString, 2))
            s.Append(OposPrinter.Reset)
        End If
        If Not mPayoutSignature AndAlso Order.RecieptText <> String.Empty Then
            s.AppendLine()
            ' The order's own receipt text is stripped of these control characters before it is
            ' centred.
            s.AppendLine(OposPrinter.CenterSection(Order.RecieptText.Replace(Chr(&HC), String.Empty).Replace(Chr(&HE), String.Empty))) 'FF SO
        End If
        ' Adds the id lines and control code held in the class fields.
        If Not mPayoutSignature AndAlso SetupUI.GetUseCleanCash Then
            s.AppendLine(OposPrinter.Reset)
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId)
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptId)
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId)
            s.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ControlCode", mCulture) & ":")
            s.AppendLine(mControlCode)
        End If
        ' The buffer is flushed and the order ID is printed as a Code128 barcode; any exception is
        ' ignored, so the receipt still finishes.
        If Not mPayoutSignature AndAlso p.CapRecBarCode Then
            p.PrintNormal(PrinterStation.Receipt, s.ToString)
            s.Clear()
            Try
                p.PrintBarCode(PrinterStation.Receipt, mOrder.ID, BarCodeSymbology.Code128, p.RecLineHeight * 2, p.RecLineHeight * 2, -2, BarCodeTextPosition.Below)
            Catch ex As Exception
                ' Not supported bar code
            End Try
        End If
        ' Temporary receipts for saved orders can carry a QR code. It holds a shortened link
        ' containing an encrypted token of the licence number, the server and database name, and
        ' the order ID, separated by tabs. The code is sized to half the printer line width.
        If Not mPayoutSignature AndAlso mNotValidAsReceipt AndAlso p.CapRecBarCode AndAlso Not SetupPrinting.SharedQrOnTempReceipt = QrOnTempReceipt.Hide AndAlso mOrder.ID > 0 Then
            s.AppendLine()
            If SetupPrinting.SharedQrOnTempReceipt = QrOnTempReceipt.VippsOrWebKasse Then
                s.AppendLine("Ønsker du å se status, betale eller se kvittering for ordren?")
            Else
                s.AppendLine("Ønsker du å se status eller kvittering for ordren?")
            End If
            s.AppendLine("Skann QR koden under på mobilen :)")
            p.PrintNormal(PrinterStation.Receipt, s.ToString)
            s.Clear()
            p.PrintBarCode(PrinterStation.Receipt, MobilePayment.Vipps.ShortUrl("http://orders.pos.example/SettleOrder.aspx?code2=" & PELLANOR.Encrypting.EncryptAsUrlToken(
                Setup.SharedLicenceNo & Chr(9) & PELLANOR.Database.GetServerAndDbName() & Chr(9) & mOrder.ID, "YOUR_URL_TOKEN_KEY")), BarCodeSymbology.QRCode, p.RecLineWidth / 2, p.RecLineWidth / 2, -2, BarCodeTextPosition.Below)
        End If
        ' The feed-and-cut sequence goes at the end of the buffer, and the remaining text is sent
        ' in one final call.
        s.Append(OposPrinter.FeedCut)
        p.PrintNormal(PrinterStation.Receipt, s.ToString)
    End Sub
#End Region
End Class
