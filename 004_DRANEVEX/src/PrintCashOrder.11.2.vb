' Builds the text of a cash-register receipt as fixed-width lines for a printer of LineLength
' characters, and returns it as one string. GetCashOrderReceipt first sets the heading fields for
' the order type and calls MakePrintLines. It then scans mLines to measure the count, discount/VAT
' and amount columns, and picks a one-row or two-row layout per order line. The receipt is written
' top to bottom into a StringBuilder: company header, order facts, article lines, VAT and totals,
' payments with change, then the footer texts. Many class fields (mName, mCopy, mWidest*,
' mExtraLine, mReceiptText) are overwritten on each call and are read again later in the same
' call.
Imports System.ComponentModel
Imports System.Text

Partial Public Class PrintCashOrder

#Region "GetCashOrderReceipt"
    ''' <summary>
    ''' Returns a message string instead of a receipt when LineLength is under 20. Otherwise it
    ''' returns the full receipt with lines separated by AppendLine, and leaves the layout fields
    ''' set from this order.
    ''' </summary>
    Public Function GetCashOrderReceipt(LineLength As Integer) As String

        If LineLength < 20 Then
            Return "Utskriften må være 20 tegn eller mer i bredden"
        End If

        ' Setup objects are created only if absent, so a caller may inject prepared instances
        ' before calling.
        If mSetup Is Nothing Then mSetup = New Setup()
        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting()

        mPayoutSignature = False

        If mOrder.OrderType = OrderType.Cash Then
            ' The receipt footer template gets its field and date codes filled from the order,
            ' using the invoice date or the current time if none is set.
            mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
            ' A negative order amount selects the return-receipt heading; zero or positive selects
            ' the sales-receipt heading.
            If mOrder.Amount < 0 Then
                mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
            Else
                mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
            End If

            mReceiptNo = SignatureLog.GetReceiptNo(mOrder)
            mNotValidAsReceipt = False
            ' Assumed to be a copy. It is cleared only when Log.ReadLog, filtered by {5} and this
            ' order's ID, returns no entries, so a receipt with a matching log entry is headed as
            ' a copy.
            mCopy = True
            If Log.ReadLog(Nothing, Nothing, {5}, 0, String.Empty, 0, 0, String.Empty, Nothing, CType(-1, OrderType), mOrder.ID, Nothing, Nothing).Count = 0 Then
                mCopy = False
            End If
        Else
            ' Foreløpig kvittering
            mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now)
            ' Any order type other than Cash prints as a preliminary receipt. It uses its own
            ' template and heading, is flagged not valid as a receipt, and is never marked as a
            ' copy.
            mName = "Foreløpig kvittering"
            mCopy = False
            mNotValidAsReceipt = True
        End If

        ' MakePrintLines is called before any use of mLines in this method, so the width scans
        ' below read the lines it leaves.
        MakePrintLines()


        Dim Width As Integer
        ' The widths are fields that persist between calls, so they are reset here before being
        ' measured again.
        mWidestDiscount = 0
        mWidestCount = 0
        mWidestAmount = 0

        For Each line In mLines
            ' Amount width is the formatted length, plus one for the "*" prefix that offer lines
            ' get. For example, 1234.5 formatted as "1,234.50" is 8 wide, or 9 if it is an offer.
            Width = line.Amount.ToString("n", mCulture).Length
            If line.Offer Then
                Width += 1
            End If
            If Width > mWidestAmount Then mWidestAmount = Width
        Next

        If mSetupPrinting.SpecifyVatOnReceipt Then
            ' With VAT specified, the discount column is reused for the VAT rate and reserved at 3
            ' characters, enough for a value such as "25%".
            mWidestDiscount = 3
        End If

        mExtraLine = mSetupPrinting.ExtraCashOrderLine

        ' The two-row layout is used when setup asks for it. It is also chosen when VAT is shown
        ' and any line has a discount, since one column cannot hold both. Otherwise the count
        ' column decides.
        If mExtraLine = False Then
            If mSetupPrinting.SpecifyVatOnReceipt Then
                '
                'kvittering med mva og rabatt, men uten timer, kroner, rabattsats
                'sjekk om det finnes rabatt på noen av linjene, hvis ja, skriv på annen linje
                '
                For Each line In mLines
                    If line.Discount <> 0 Then
                        mExtraLine = True
                        Exit For
                    End If
                Next
            End If
            If mExtraLine = False Then
                '
                'Hvis det finnes desimaler i antall med mer enn 2 desimaler, så skriv på annen linje
                '
                For Each line In mLines
                    ' The decision is based on formatted width, not on decimals as such: 12.375
                    ' gives "12.375", 6 characters, which is over 5 and forces the two-row layout.
                    Width = line.Count.ToString("0.###", mCulture).Length
                    If Width > mWidestCount Then mWidestCount = Width
                Next
                If mWidestCount > 5 Then mExtraLine = True
            End If
            If mExtraLine = False Then
                For Each line In mLines
                    If line.Discount <> 0 Then
                        ' Only discounted lines are measured. For example, 15 formats as "+15%" (4
                        ' wide); if VAT is shown, the 3 reserved above is the minimum.
                        Width = line.Discount.ToString("+0.##'%';-0.##'%'", mCulture).Length
                        If Width > mWidestDiscount Then mWidestDiscount = Width
                    End If
                Next
            End If
        End If

        ' The description column gets what is left after the amount and its separating space. For
        ' example, LineLength 40 and amount width 8 leave 31; with count width 3 it is 27; with
        ' discount width 3 it is 23.
        Dim DescriptionLength As Integer = LineLength - mWidestAmount - 1

        ' In the two-row layout the count moves to the second row, so its width is not taken from
        ' the description here.
        If mExtraLine = False Then
            'extra line with antall, description amount
            DescriptionLength = DescriptionLength - (mWidestCount + 1)
        End If
        'dersom det er rabatt delen skal bli bredere
        If mWidestDiscount > 0 Then DescriptionLength = DescriptionLength - (mWidestDiscount + 1)

        Dim tmp As New StringBuilder
        ' Header lines are centred to LineLength; the second name line is skipped when it is
        ' blank.
        tmp.AppendLine(PELLANOR.Tools.CenterSection(mSetup.Name, LineLength))
        If String.IsNullOrWhiteSpace(mSetup.Name2) = False Then
            tmp.AppendLine(PELLANOR.Tools.CenterSection(mSetup.Name2, LineLength))
        End If
        tmp.AppendLine(PELLANOR.Tools.CenterSection(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, LineLength))
        tmp.AppendLine(PELLANOR.Tools.CenterSection(mSetup.CompanyNo, LineLength))

        ' Phone and fax share one centred line. Fax is appended after phone when both exist, and
        ' the line is left out when neither exists.
        Dim FoneFaxLine As String = String.Empty
        If mSetup.Telephone <> String.Empty Then FoneFaxLine = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If FoneFaxLine <> String.Empty Then
                FoneFaxLine = FoneFaxLine + " " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                FoneFaxLine = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If FoneFaxLine <> String.Empty Then tmp.AppendLine(PELLANOR.Tools.CenterSection(FoneFaxLine, LineLength))
        tmp.AppendLine()

        ' The payout-confirmation heading takes precedence over the receipt name chosen above.
        If mPayoutSignature Then
            tmp.AppendLine(PELLANOR.Tools.CenterSection("Bekreftelse på utbetaling", LineLength))
        ElseIf mName <> String.Empty Then
            tmp.AppendLine(PELLANOR.Tools.CenterSection(mName, LineLength))
        End If

        If mCopy Then tmp.AppendLine(PELLANOR.Tools.CenterSection(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture), LineLength))

        If mNotValidAsReceipt Then tmp.AppendLine(PELLANOR.Tools.CenterSection(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture), LineLength))

        ' Refund-note orders get a credit voucher heading, followed by the centralized credit note
        ' number when one is stored for this order ID.
        If Order.RefundNote Then
            tmp.AppendLine()
            tmp.AppendLine(PELLANOR.Tools.CenterSection(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture), LineLength))
            Dim creditNoteNo = DRANEVEX.ExternalReferences.GetReference(DRANEVEX.ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
            If Not String.IsNullOrEmpty(creditNoteNo) Then
                tmp.AppendLine(PELLANOR.Tools.CenterSection(creditNoteNo, LineLength))
            End If
        End If

        tmp.AppendLine(StrDup(LineLength, "-"))
        ' MakeLine places the date on the left and the order number on the right within
        ' LineLength.
        tmp.AppendLine(PELLANOR.Tools.MakeLine(mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g", mCulture), Nothing, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrder.ID, LineLength))
        ' The POS id is the licence number joined by "-" to the group ID; the receipt number from
        ' SignatureLog goes on the right.
        tmp.AppendLine(PELLANOR.Tools.MakeLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mSetup.LicenceNo & "-" & mOrder.SelviFenGroup.ID, Nothing, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptNo, LineLength))
        tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & Order.Customer.Name & " (" & Order.Customer.CustomerNo & ")")
        If mSetupPrinting.AddressOnReceipt Then
            ' Each customer address and phone part is printed only when non-blank; both phone
            ' fields are joined through DivideByComma.
            If Order.Customer.MailingAddress.Trim <> String.Empty Then tmp.AppendLine(Order.Customer.MailingAddress)
            If Order.Customer.MailingZip.Trim <> String.Empty OrElse Order.Customer.MailingCity.Trim <> String.Empty Then tmp.AppendLine(Order.Customer.MailingZip & " " & Order.Customer.MailingCity)
            If Order.Customer.Telephone.Trim <> String.Empty OrElse Order.Customer.Phone.Trim <> String.Empty Then
                tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & DivideByComma(Order.Customer.Telephone, Order.Customer.Phone))
            End If
        End If
        tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & Order.Employee.Name)
        If Order.Reference.Trim <> String.Empty Then tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & Order.Reference)
        If Order.YourRef.Trim <> String.Empty Then tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture) & ": " & Order.YourRef)
        tmp.AppendLine(StrDup(LineLength, "-"))
        If mSetupPrinting.SpecifyVatOnReceipt Then
            If mExtraLine Then
                ' The VAT header is right-padded to end exactly where the VAT column ends. In the
                ' two-row layout that is after the description and one space; otherwise the count
                ' column and one more space come first.
                tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(DescriptionLength + 1 + mWidestDiscount))
            Else
                tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(mWidestCount + DescriptionLength + 2 + mWidestDiscount))
            End If
            tmp.AppendLine(StrDup(LineLength, "-"))
        End If
        ' Order info is printed trimmed, and only when it is non-blank and setup does not suppress
        ' it.
        If mOrder.Info.Trim <> String.Empty AndAlso mSetupPrinting.NoCashOrderInfo = False Then tmp.AppendLine(mOrder.Info.Trim)

#Region "Print the lines in mLines"

        ' tendred starts as minus the order total, rounded to 2 decimals away from zero. Payments
        ' are added and tips subtracted, so a positive result is the change. For example, total
        ' 95.50 paid with 100 gives 4.50.
        Dim tendred As Decimal = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)

        For Each line In mLines

            ' A line is skipped only when its article is hidden on invoices and its amount is
            ' zero; hidden articles with a non-zero amount still print.
            If Not line.Article.HideOnInvoice OrElse line.Amount <> 0 Then

                If mExtraLine Then
                    'all text on one line, amount on description line 
                    tmp.Append(line.Description.PadRight(DescriptionLength).Substring(0, DescriptionLength))
                    tmp.Append(" ")
                    If mSetupPrinting.SpecifyVatOnReceipt Then
                        tmp.Append(line.Vat.ToString("0'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount))
                        tmp.Append(" ")
                    End If
                    If line.Offer Then
                        tmp.AppendLine(("*" & line.Amount.ToString("n", mCulture)).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    Else
                        tmp.AppendLine(line.Amount.ToString("n", mCulture).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    End If
                    ' Unless setup wants single-line output, the rest of a long description wraps
                    ' onto further rows of DescriptionLength characters. For example, length 50
                    ' with width 20 prints 0–19 on the main row, then 20–39, then 40–49.
                    If mSetupPrinting.SingleLineReceipt = False AndAlso line.Description.Length > DescriptionLength Then
                        For SecondLine As Integer = DescriptionLength To line.Description.Length Step DescriptionLength
                            If SecondLine + DescriptionLength > line.Description.Length Then
                                tmp.AppendLine(line.Description.Substring(SecondLine))
                            Else
                                tmp.AppendLine(line.Description.Substring(SecondLine, DescriptionLength))
                            End If
                        Next
                    End If
                    ' The second row of the two-row layout shows count x unit price, "*" for
                    ' offers and the discount. The discount's sign is inverted for display, so a
                    ' stored 10 prints as "-10%".
                    tmp.Append("(")
                    tmp.Append(line.Count.ToString("0.###", mCulture))
                    tmp.Append(" x ")
                    tmp.Append(line.Price.ToString("n", mCulture))
                    If line.Offer Then
                        tmp.Append("*")
                    End If
                    If line.Discount <> 0 Then
                        tmp.Append(" " & (-CDec(line.Discount)).ToString("+0.##'%';-0.##'%'", mCulture))
                    End If
                    tmp.AppendLine(")")
                Else
                    ' One-row layout: count column, description, then either VAT rate, negated
                    ' discount or blanks of the same width, then amount.
                    tmp.Append(line.Count.ToString("0.###", mCulture).PadLeft(mWidestCount).Substring(0, mWidestCount))
                    tmp.Append(" ")
                    tmp.Append(line.Description.PadRight(DescriptionLength).Substring(0, DescriptionLength))
                    tmp.Append(" ")
                    If mSetupPrinting.SpecifyVatOnReceipt Then
                        tmp.Append((line.Vat.ToString("0'%'", mCulture)).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount) & " ")
                    ElseIf line.Discount <> 0 Then
                        tmp.Append((-CDec(line.Discount)).ToString("0.##'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount) & " ")
                    ElseIf mWidestDiscount > 0 Then
                        ' Lines without a discount still get blanks in the discount column when
                        ' any line has one, keeping the amounts aligned.
                        tmp.Append(Space(mWidestDiscount) & " ")
                    End If

                    If line.Offer Then
                        tmp.AppendLine(("*" & line.Amount.ToString("n", mCulture)).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    Else
                        tmp.AppendLine(line.Amount.ToString("n", mCulture).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                    End If
                    If mSetupPrinting.SingleLineReceipt = False AndAlso line.Description.Length > DescriptionLength Then
                        For SecondLine As Integer = DescriptionLength To line.Description.Length Step DescriptionLength
                            If SecondLine + DescriptionLength > line.Description.Length Then
                                ' Wrapped text is indented by the count column plus its space so
                                ' it lines up under the description column.
                                tmp.AppendLine(Space(mWidestCount + 1) & line.Description.Substring(SecondLine))
                            Else
                                tmp.AppendLine(Space(mWidestCount + 1) & line.Description.Substring(SecondLine, DescriptionLength))
                            End If
                        Next
                    End If
                End If

                If mSetupPrinting.SpecifyOfferPrice AndAlso line.Offer Then
                    ' For offer lines whose article was last updated before the invoice date, the
                    ' article's sales price and offer percentage are shown as a "Før" line.
                    If line.Article.LastUpdate < mOrder.InvoiceDate Then tmp.AppendLine(String.Format("Før {0} ({1})", line.Article.SalesPrice.ToString("n"), line.Article.OfferAsDiscountPercent.ToString("0,#\%")))
                End If

                If mSetupPrinting.LineWithArticleNo Then tmp.AppendLine(line.Article.ArticleNo)
                For Each sn In line.SerialNumbers
                    tmp.AppendLine(sn.SerialNo)
                Next

                ' Lines for the centralized gift card article list every gift card number stored
                ' for that order line's OlId.
                If line.Article.ID = mSetup.CentralizedGiftCardId Then
                    Dim cgcrs = DRANEVEX.ExternalReferences.GetMultipleReference(DRANEVEX.ReferenceType.CentralizedGiftCardNo, line.OlId)
                    For Each cgcr In cgcrs
                        tmp.AppendLine(cgcr)
                    Next
                End If
                ' Trailing CR/LF characters are stripped from line info so AppendLine does not
                ' leave empty rows.
                If line.Info <> String.Empty Then tmp.AppendLine(line.Info.TrimEnd(vbNewLine.ToCharArray))
            End If
        Next
#End Region

        Dim VatSpecs = mOrder.VatSpecification
        tmp.AppendLine(StrDup(LineLength, "-"))

        ' Net layout: net amount first, with any non-deductible VAT added, then VAT rows, then the
        ' total. The other layout prints the total first, followed by an aligned VAT table.
        If mSetupPrinting.NetReceipt Then
            Dim billVat = VatSpecification.GetNotDecuctable(VatSpecs)
            If billVat IsNot Nothing Then
                tmp.AppendLine(PELLANOR.Tools.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, (mOrder.NetAmount + billVat.Vat).ToString("n", mCulture), LineLength))
            Else
                tmp.AppendLine(PELLANOR.Tools.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, mOrder.NetAmount.ToString("n", mCulture), LineLength))
            End If

            Dim TotalAmount As String = String.Empty
            ' The currency symbol goes before or after the amount, or is left out, according to
            ' the regional setting.
            Select Case DRANEVEX.RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible : TotalAmount = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back : TotalAmount = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front : TotalAmount = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select

            ' With one VAT specification only the rate and VAT are shown. With several, each VAT
            ' row also shows its base in parentheses, and non-deductible rows show their amount
            ' with zero VAT.
            If VatSpecs.Count = 1 Then
                If VatSpecs(0).VatType = VatSpecification.VatTypeEnum.Vat Then
                    tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, VatSpecs(0).Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & VatSpecs(0).Vat.ToString("n", mCulture).PadLeft(11), LineLength))
                Else
                    tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & 0.ToString("n", mCulture).PadLeft(11), LineLength))
                End If
            Else
                For Each VS In VatSpecs
                    If VS.VatType = VatSpecification.VatTypeEnum.Vat Then
                        tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, VS.Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & VS.Base.ToString("n", mCulture) & ")" & VS.Vat.ToString("n", mCulture).PadLeft(11), LineLength))
                    Else
                        tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & " (" & VS.Amount.ToString("n", mCulture) & ")" & 0.ToString("n", mCulture).PadLeft(11), LineLength))
                    End If
                Next
            End If


            ' Amounts in these rows are right-padded to 11 characters so that totals and VAT
            ' values line up on the right.
            tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture) & TotalAmount.PadLeft(11), LineLength))

        Else
            Dim TotalAmount As String = String.Empty
            Select Case DRANEVEX.RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible : TotalAmount = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back : TotalAmount = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front : TotalAmount = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select

            tmp.AppendLine(PELLANOR.Tools.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, TotalAmount, LineLength))
            Dim VatLength As Integer
            Dim PercentageLength As Integer
            Dim AmountLength As Integer

            ' Column widths are taken as the maximum over all VAT specifications so the table
            ' columns align. For example, VAT values 25.00 and 125.00 give width 6.
            For Each VS In VatSpecs
                Width = VS.Vat.ToString("n", mCulture).Length
                If Width > VatLength Then VatLength = Width

                Width = VS.Percentage.ToString("0.#\%", mCulture).Length
                If Width > PercentageLength Then PercentageLength = Width

                Width = VS.Amount.ToString("n", mCulture).Length
                If Width > AmountLength Then AmountLength = Width
            Next

            For Each VS In VatSpecs
                If VS.VatType = VatSpecification.VatTypeEnum.Vat Then
                    tmp.Append(VS.Percentage.ToString("0.#\%", mCulture).PadLeft(PercentageLength).Substring(0, PercentageLength))
                    tmp.Append("  ")
                    tmp.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture))
                    tmp.Append("  ")
                    tmp.Append(VS.Vat.ToString("n", mCulture).PadLeft(VatLength).Substring(0, VatLength))
                    tmp.Append("  ")
                Else
                    ' Non-deductible rows print only the label before the amount, with no rate or
                    ' VAT column.
                    tmp.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture))
                End If
                tmp.AppendLine(VS.Amount.ToString("n", mCulture).PadLeft(AmountLength).Substring(0, AmountLength))
            Next
        End If

        Dim FoundCashMachine As Boolean
        If mOrder.CashPayments.Count > 0 Then
            ' Payments are sorted by CashPaymentType in descending order before printing, so their
            ' order on the receipt follows that value.
            Order.CashPayments.ApplySort(TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), ListSortDirection.Descending)

            tmp.AppendLine()

            For Each cp In mOrder.CashPayments
                ' A payment of type -7 anywhere in the list switches the change label to include
                ' the Cashmachine text.
                If cp.CashPaymentType = -7 Then FoundCashMachine = True
                ' Zero-amount payments are neither printed nor counted toward tendred.
                If cp.Amount <> 0 Then
                    tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, cp.GetLocalizedName(mCulture) & cp.Amount.ToString("n", mCulture).PadLeft(11), LineLength))
                    tendred = tendred + cp.Amount
                End If
            Next

        End If

        ' A rule line is drawn above the tip and change rows only when the payments exceed the
        ' total.
        If CDec(tendred) > 0 Then tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, StrDup(11, "-"), LineLength))

        ' Each tip is printed and subtracted from tendred, so change shrinks by the tip. For
        ' example, 4.50 minus a 2.00 tip gives 2.50.
        For Each cp In mOrder.CashPayments
            If cp.Tip <> 0 Then
                tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture) & cp.Tip.ToString("n", mCulture).PadLeft(11), LineLength))
                tendred = tendred - cp.Tip
            End If
        Next

        ' On normal receipts a positive remainder prints as change; on refund notes the same
        ' remainder is printed below as the amount owed.
        If mOrder.RefundNote = False AndAlso CDec(tendred) > 0 Then
            Dim tmpString As String
            If FoundCashMachine Then
                tmpString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) & ")"
            Else
                tmpString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture)
            End If
            tmpString = tmpString & tendred.ToString("n", mCulture).PadLeft(11)
            tmp.AppendLine(PELLANOR.Tools.MakeLine(String.Empty, String.Empty, tmpString, LineLength))
        End If

        If mOrder.RefundNote AndAlso CDec(tendred) > 0 Then
            tmp.AppendLine()
            tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture) & ": " & tendred.ToString("n", mCulture))
            tmp.AppendLine()
            tmp.AppendLine()
            tmp.AppendLine(StrDup(LineLength, "-"))
            tmp.AppendLine(Date.Today.ToShortDateString() & ", " & Order.Employee.Name)
            ' The receipt text is swapped for the refund-note template here, before the footer
            ' block that prints mReceiptText reads it.
            mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
        ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
            tmp.AppendLine()
            tmp.AppendLine()
            tmp.AppendLine(StrDup(LineLength, "-"))
            tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture))
            tmp.AppendLine()
            tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ":")
        End If

        If mPayoutSignature = False AndAlso String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) = False AndAlso String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) = False Then
            ' This block must be placed before the receipt text, as the receipt text may contain -- used as a lineseparator.
            Dim elStr = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
            tmp.AppendLine()
            tmp.AppendLine(elStr)
        End If

        If mPayoutSignature = False AndAlso mReceiptText <> String.Empty Then
            tmp.AppendLine()
            tmp.AppendLine(PELLANOR.Tools.CenterSection(mReceiptText, LineLength))
        End If

        ' The last two digits of the order ID are printed large-framed, e.g. ID 12345 gives "-= 45
        ' =-". Right returns the whole ID when it has fewer than two digits.
        If mPayoutSignature = False AndAlso (mSetup.PickingListWhenParked And mSetupPrinting.LastTwoOrderIdBold) Then
            tmp.AppendLine()
            tmp.AppendLine(PELLANOR.Tools.CenterSection(String.Format("-= {0} =-", Right(mOrder.ID.ToString(), 2)), LineLength))
        End If

        If mPayoutSignature = False AndAlso Order.RecieptText <> String.Empty Then
            tmp.AppendLine()
            ' Form-feed and Chr(14) characters are removed from the order's own receipt text
            ' before it is centred.
            tmp.AppendLine(PELLANOR.Tools.CenterSection(Order.RecieptText.Replace(vbFormFeed, String.Empty).Replace(Chr(14), String.Empty), LineLength))
        End If

        ' When SetupUI.GetUseCleanCash() is true, the ids and control code held in the class
        ' fields are appended at the very end of the receipt.
        If mPayoutSignature = False AndAlso SetupUI.GetUseCleanCash() Then
            tmp.AppendLine()
            tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId)
            tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptId)
            tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId)
            tmp.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ControlCode", mCulture) & ":")
            tmp.AppendLine(mControlCode)
        End If

        Return tmp.ToString

    End Function
#End Region

End Class
