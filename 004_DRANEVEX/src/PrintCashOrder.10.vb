' Builds and prints a cash-sale receipt on a Point of Service receipt printer, line by line
' through one StringBuilder. The method first measures the order lines to choose column widths and
' between a one-line or two-line item layout. It then writes the header, items, VAT and totals,
' payments, tips and change, and the trailing texts and ids. The buffer is sent to the printer
' with PrintNormal whenever a bar code or QR code must be printed between text, and printing
' continues in the cleared buffer. The mWidest* fields and mExtraLine are written here before they
' are read, so the measuring pass must run first.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Text
Imports PELLANOR
Imports JSWC
Imports C1.C1Excel
Imports Newtonsoft.Json
Imports System.Web
Imports MobilePayment
Imports DRANEVEX.ExternalObjects

Partial Public Class PrintCashOrder

    ''' <summary>
    ''' Callers create the receipt empty and then set Order; the order document part gets no order, so
    ''' it prints nothing of its own.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Formats the whole receipt for printer p from mOrder, mLines and the setup objects, and sends
    ''' it with a feed and cut at the end. Any text printed before a bar code is sent early so that
    ''' the bar code lands in its place in the sequence.
    ''' </summary>
    Private Sub CashReciept_OPOS(p As Microsoft.PointOfService.PosPrinter)
        ' Number format used for amounts and prices, giving group separators and the culture's
        ' decimals.
        Const aa As String = "n"

        Dim PrintDataWidth As Integer
        Dim NumberOfLineCharacters = p.RecLineChars
        ' These width fields are reset on every call, so widths from an earlier receipt never
        ' widen this one.
        mWidestDiscount = 0
        mWidestCount = 0
        mWidestAmount = 0
        For Each l In mLines
            ' The amount column fits the widest formatted amount; offer lines get one extra
            ' character for the "*" prefix printed before them.
            PrintDataWidth = l.Amount.ToString(aa, mCulture).Length
            If l.Offer Then
                PrintDataWidth += 1
            End If
            If PrintDataWidth > mWidestAmount Then
                mWidestAmount = PrintDataWidth
            End If
        Next


        If mSetupPrinting.SpecifyVatOnReceipt Then
            ' With VAT specified, the discount column is reused for the VAT rate, which is at most
            ' three characters wide, for example "25%".
            mWidestDiscount = 3
        End If
        ' mExtraLine selects the two-line layout, with the description and amount on the first
        ' line and "(count x price discount)" on the second.
        mExtraLine = mSetupPrinting.ExtraCashOrderLine
        If Not mExtraLine Then
            If mSetupPrinting.SpecifyVatOnReceipt Then
                For Each ol In mLines
                    ' In the one-line layout with VAT specified, the discount column shows VAT and
                    ' no discount at all, so any discounted line forces the two-line layout where
                    ' the discount can be shown.
                    If ol.Discount <> 0 Then
                        mExtraLine = True
                        Exit For
                    End If
                Next
            End If
            If Not mExtraLine Then
                For Each ol In mLines
                    PrintDataWidth = ol.Count.ToString("0.###", mCulture).Length
                    If PrintDataWidth > mWidestCount Then
                        mWidestCount = PrintDataWidth
                    End If
                Next
                ' Counts wider than five characters, such as "1234.5" (six characters), take too
                ' much of the line, so they move to the second line instead.
                If mWidestCount > 5 Then
                    mExtraLine = True
                End If
            End If
            If Not mExtraLine Then
                For Each ol In mLines
                    If ol.Discount <> 0 Then
                        ' Only reached in the one-line layout. The discount column widens to the
                        ' longest signed percentage, so "-12.5%" needs six characters.
                        PrintDataWidth = ol.Discount.ToString("+0.##'%';-0.##'%'", mCulture).Length
                        If PrintDataWidth > mWidestDiscount Then mWidestDiscount = PrintDataWidth
                    End If
                Next
            End If
        End If


        Dim DescriptionWidth As Integer
        ' Description width is what remains after the amount column and its space. For example,
        ' with 42 characters per line, amounts 8 wide, counts 2 wide and discounts 3 wide, this
        ' gives 42-8-1=33, then 33-3=30 for the count column and 30-4=26 for the discount column.
        DescriptionWidth = CInt(NumberOfLineCharacters - mWidestAmount - 1)
        If Not mExtraLine Then
            DescriptionWidth = CInt(DescriptionWidth - (mWidestCount + 1))
        End If
        If mWidestDiscount > 0 Then
            DescriptionWidth = CInt(DescriptionWidth - (mWidestDiscount + 1))
        End If

        Dim HeaderBuffer = New StringBuilder
        HeaderBuffer.Append(OposPrinter.PrintTopLogo)
        Dim associateText = String.Empty
        ' Phone and fax share one centred line, joined by a space when both are set and left out
        ' when both are empty.
        If mSetup.Telephone <> String.Empty Then
            associateText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If associateText <> String.Empty Then
                associateText = associateText & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                associateText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If associateText <> String.Empty Then
            HeaderBuffer.AppendLine(OposPrinter.AlignC & associateText)
        End If
        HeaderBuffer.AppendLine()
        ' A payout confirmation replaces the shop name heading with a fixed Norwegian heading.
        If mPayoutSignature Then
            HeaderBuffer.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Bekreftelse på utbetaling")
        ElseIf mName <> String.Empty Then
            HeaderBuffer.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mName)
        End If
        If mCopy = True Then
            HeaderBuffer.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture))
        End If
        If mNotValidAsReceipt = True Then
            HeaderBuffer.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture))
        End If
        If Order.RefundNote Then
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture))
            ' The centralised credit note number is looked up by order id and printed under the
            ' voucher heading, as an EAN-13 bar code where the printer can print one.
            Dim creditNoteCodeString = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
            If Not String.IsNullOrEmpty(creditNoteCodeString) Then
                If p.CapRecBarCode Then
                    ' The text so far is sent first and the buffer cleared, because PrintBarCode
                    ' prints immediately and would otherwise appear above the header.
                    p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, HeaderBuffer.ToString)
                    HeaderBuffer.Clear()
                    Try

                        ' The bar code height and width are twice the receipt line height, and the
                        ' text is printed below it; -2 is the UPOS value for centre alignment. If
                        ' the printer rejects the call, the number is printed as centred text
                        ' instead.
                        p.PrintBarCode(Microsoft.PointOfService.PrinterStation.Receipt, creditNoteCodeString, Microsoft.PointOfService.BarCodeSymbology.EanJan13, p.RecLineHeight * 2, p.RecLineHeight * 2, -2, Microsoft.PointOfService.BarCodeTextPosition.Below)
                    Catch ex As Exception
                        HeaderBuffer.AppendLine(OposPrinter.AlignC & creditNoteCodeString)
                    End Try
                Else
                    HeaderBuffer.AppendLine(OposPrinter.AlignC & creditNoteCodeString)
                End If
            End If
        End If
        ' Reset clears the alignment and size codes set for the headings above before the
        ' normal-size detail lines follow.
        HeaderBuffer.Append(OposPrinter.Reset)
        HeaderBuffer.AppendLine(StrDup(NumberOfLineCharacters, "-"))

        ' Date and time appear on the left and the order number on the right. An order without an
        ' invoice date shows the current time.
        HeaderBuffer.AppendLine(OposPrinter.MakeLine(mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g", mCulture), Nothing, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrder.ID))

        HeaderBuffer.Append(OposPrinter.Reset)
        ' The POS id combines the licence number and the days-taking group id, for example "PosId:
        ' 1234-5".
        HeaderBuffer.AppendLine(OposPrinter.MakeLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mSetup.LicenceNo & "-" & mOrder.SelviFenGroup.ID, Nothing, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptNo))
        HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & Me.Order.Customer.Name & " (" & Me.Order.Customer.CustomerNo & ")")
        If mSetupPrinting.AddressOnReceipt Then
            If Me.Order.Customer.MailingAddress.Trim <> String.Empty Then
                HeaderBuffer.AppendLine(Me.Order.Customer.MailingAddress)
            End If
            ' The zip and city line prints when either part is present, so one of them may print
            ' with only a leading or trailing space.
            If Me.Order.Customer.MailingZip.Trim <> String.Empty OrElse Me.Order.Customer.MailingCity.Trim <> String.Empty Then
                HeaderBuffer.AppendLine(Me.Order.Customer.MailingZip & " " & Me.Order.Customer.MailingCity)
            End If
            If Me.Order.Customer.Telephone.Trim <> String.Empty OrElse Me.Order.Customer.Phone.Trim <> String.Empty Then
                HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & DivideByComma(Me.Order.Customer.Telephone, Me.Order.Customer.Phone))
            End If
        End If
        HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & Me.Order.Employee.Name)
        If Me.Order.Reference.Trim <> String.Empty Then
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & Me.Order.Reference)
        End If
        If Me.Order.YourRef.Trim <> String.Empty Then
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture) & ": " & Me.Order.YourRef)
        End If
        HeaderBuffer.AppendLine(StrDup(NumberOfLineCharacters, "-"))
        ' The "VAT" heading is right-aligned to the end of the VAT column. In the one-line layout
        ' that column ends after count + space + description + space + VAT width, which is where
        ' the padding total of mWidestCount + DescriptionWidth + 2 + mWidestDiscount comes from.
        If mSetupPrinting.SpecifyVatOnReceipt Then
            If mExtraLine Then
                HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(CInt(DescriptionWidth + 1 + mWidestDiscount)))
            Else
                HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(CInt(mWidestCount + DescriptionWidth + 2 + mWidestDiscount)))
            End If
            HeaderBuffer.AppendLine(StrDup(NumberOfLineCharacters, "-"))
        End If
        If mOrder.Info.Trim <> String.Empty AndAlso Not mSetupPrinting.NoCashOrderInfo Then
            HeaderBuffer.AppendLine(mOrder.Info.Trim)
        End If
        ' TotalCash starts as the negated order total, rounded to two decimals away from zero.
        ' Payments are added to it and tips subtracted from it, so what is left is the change. For
        ' example, a total of 87.50 paid with 100 gives 12.50 in change, and with a tip of 5 it
        ' gives 7.50.
        Dim TotalCash As Decimal = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)
        For Each ol In mLines
            ' Articles hidden on invoices are still printed when their line has a non-zero amount.
            If Not ol.Article.HideOnInvoice OrElse ol.Amount <> 0 Then
                If mExtraLine Then
                    ' PadRight followed by Substring makes every description exactly
                    ' DescriptionWidth characters, cutting long descriptions and padding short
                    ' ones so that the columns after it line up.
                    HeaderBuffer.Append(ol.Description.PadRight(DescriptionWidth).Substring(0, DescriptionWidth))
                    HeaderBuffer.Append(" ")
                    If mSetupPrinting.SpecifyVatOnReceipt Then
                        HeaderBuffer.Append((ol.Vat.ToString("0'%'", mCulture).PadLeft(CInt(mWidestDiscount))).Substring(0, CInt(mWidestDiscount)))
                        HeaderBuffer.Append(" ")
                    End If
                    If ol.Offer Then
                        HeaderBuffer.AppendLine((("*" & ol.Amount.ToString("n", mCulture)).PadLeft(CInt(mWidestAmount))).Substring(0, CInt(mWidestAmount)))
                    Else
                        HeaderBuffer.AppendLine((ol.Amount.ToString("n", mCulture).PadLeft(CInt(mWidestAmount))).Substring(0, CInt(mWidestAmount)))
                    End If
                    ' Unless single-line receipts are set, the rest of a long description wraps in
                    ' chunks of DescriptionWidth. For example, with a width of 20 and 45
                    ' characters, the first line holds characters 0-19, then 20-39 and 40-44
                    ' follow on their own lines.
                    If Not mSetupPrinting.SingleLineReceipt Then
                        If ol.Description.Length > DescriptionWidth Then
                            For i As Integer = DescriptionWidth To ol.Description.Length Step DescriptionWidth
                                If (i + DescriptionWidth) > ol.Description.Length Then
                                    HeaderBuffer.AppendLine(ol.Description.Substring(i))
                                Else
                                    HeaderBuffer.AppendLine(ol.Description.Substring(i, DescriptionWidth))
                                End If
                            Next
                        End If
                    End If
                    ' The second line of the two-line layout shows count, unit price, an offer
                    ' star and the discount with its sign flipped, so a stored discount of 10
                    ' prints as "-10%".
                    HeaderBuffer.Append("(")
                    HeaderBuffer.Append(ol.Count.ToString("0.###", mCulture))
                    HeaderBuffer.Append(" x ")
                    HeaderBuffer.Append(ol.Price.ToString(aa, mCulture))
                    If ol.Offer Then
                        HeaderBuffer.Append("*")
                    End If
                    If ol.Discount <> 0 Then
                        HeaderBuffer.Append(" " & (-ol.Discount).ToString("+0.##'%';-0.##'%'", mCulture))
                    End If
                    HeaderBuffer.AppendLine(")")
                Else
                    ' One-line layout: count, description, then the VAT rate or discount column,
                    ' then the amount, all padded to the widths measured above.
                    HeaderBuffer.Append(ol.Count.ToString("0.###", mCulture).PadLeft(CInt(mWidestCount)).Substring(0, CInt(mWidestCount)))
                    HeaderBuffer.Append(" ")
                    HeaderBuffer.Append(ol.Description.PadRight(DescriptionWidth).Substring(0, DescriptionWidth))
                    HeaderBuffer.Append(" ")
                    If mSetupPrinting.SpecifyVatOnReceipt Then
                        HeaderBuffer.Append((ol.Vat.ToString("0'%'", mCulture).PadLeft(CInt(mWidestDiscount))).Substring(0, CInt(mWidestDiscount)) & " ")
                    Else
                        If ol.Discount <> 0 Then
                            HeaderBuffer.Append(((-ol.Discount).ToString("0.##'%'", mCulture).PadLeft(CInt(mWidestDiscount))).Substring(0, CInt(mWidestDiscount)) & " ")
                        Else
                            ' Lines without a discount get blanks in the discount column so that
                            ' their amounts stay aligned with the discounted lines.
                            If mWidestDiscount > 0 Then
                                HeaderBuffer.Append(Space(CInt(mWidestDiscount)) & " ")
                            End If
                        End If
                    End If
                    If ol.Offer Then
                        HeaderBuffer.AppendLine((("*" & ol.Amount.ToString("n", mCulture)).PadLeft(CInt(mWidestAmount))).Substring(0, CInt(mWidestAmount)))
                    Else
                        HeaderBuffer.AppendLine((ol.Amount.ToString("n", mCulture).PadLeft(CInt(mWidestAmount))).Substring(0, CInt(mWidestAmount)))
                    End If
                    If Not mSetupPrinting.SingleLineReceipt Then
                        If ol.Description.Length > DescriptionWidth Then
                            For i As Integer = DescriptionWidth To ol.Description.Length Step DescriptionWidth
                                If (i + DescriptionWidth) > ol.Description.Length Then
                                    ' Wrapped parts of the description are indented by the count
                                    ' column and its space so they sit under the description.
                                    HeaderBuffer.AppendLine(Space(CInt(mWidestCount + 1)) & ol.Description.Substring(i))
                                Else
                                    HeaderBuffer.AppendLine(Space(CInt(mWidestCount + 1)) & ol.Description.Substring(i, DescriptionWidth))
                                End If
                            Next
                        End If
                    End If
                End If
                If mSetupPrinting.SpecifyOfferPrice AndAlso ol.Offer Then
                    ' The earlier price and the offer-as-discount percentage are shown only when
                    ' the article was last updated before the invoice date.
                    If ol.Article.LastUpdate < mOrder.InvoiceDate Then
                        HeaderBuffer.AppendLine(String.Format("Før {0} ({1})", ol.Article.SalesPrice.ToString("n"), ol.Article.OfferAsDiscountPercent.ToString("0,#\%")))
                    End If
                End If
                If mSetupPrinting.LineWithArticleNo Then HeaderBuffer.AppendLine(ol.Article.ArticleNo)
                For Each s In ol.SerialNumbers
                    HeaderBuffer.AppendLine(s.SerialNumber)
                Next
                ' Lines for the centralised gift-card article list every gift card number stored
                ' for that order line.
                If ol.Article.ID = mSetup.CentralizedGiftCardId Then
                    Dim linesGiftCardNumbers = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, ol.OlId)
                    For Each g In linesGiftCardNumbers
                        HeaderBuffer.AppendLine(g)
                    Next
                End If
                If ol.Info <> String.Empty Then HeaderBuffer.AppendLine(ol.Info)
            End If
        Next

        Dim vatSpecifications = mOrder.VatSpecification
        'Footer
        HeaderBuffer.AppendLine(StrDup(NumberOfLineCharacters, "-"))
        ' A net receipt shows the net amount first. Any non-deductible VAT is added to it, then
        ' each VAT rate follows, and the total comes last.
        If mSetupPrinting.NetReceipt Then
            Dim notDeductible = Tph.VatSpecification.GetNotDecuctable(vatSpecifications)
            If notDeductible IsNot Nothing Then
                HeaderBuffer.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, (mOrder.NetAmount + notDeductible.Vat).ToString("n", mCulture)))
            Else
                HeaderBuffer.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, (mOrder.NetAmount).ToString("n", mCulture)))
            End If
            Dim lTotalLine As String = String.Empty
            ' The local currency symbol is placed before or after the total, or left out,
            ' according to the regional setting.
            Select Case RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                    lTotalLine = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back
                    lTotalLine = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front
                    lTotalLine = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select
            ' With a single VAT specification only the rate and VAT are printed. With several,
            ' each also shows its base in parentheses. Non-deductible entries print a VAT of zero.
            If vatSpecifications.Count = 1 Then
                If vatSpecifications(0).VatType = VatTypeEnum.Normal Then
                    HeaderBuffer.Append(OposPrinter.AlignR & vatSpecifications(0).Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture))
                    HeaderBuffer.AppendLine(vatSpecifications(0).Vat.ToString("n", mCulture))
                Else
                    HeaderBuffer.Append(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture))
                    HeaderBuffer.AppendLine((0).ToString("n", mCulture))
                End If
            Else
                For Each v In vatSpecifications
                    If v.VatType = VatTypeEnum.Normal Then
                        HeaderBuffer.Append(OposPrinter.AlignR & v.Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & v.Base.ToString("n", mCulture) & ")")
                        HeaderBuffer.AppendLine(v.Vat.ToString("n", mCulture))
                    Else
                        HeaderBuffer.Append(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & " (" & v.Amount.ToString("n", mCulture) & ")")
                        HeaderBuffer.AppendLine((0).ToString("n", mCulture))
                    End If
                Next
            End If
            HeaderBuffer.Append(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture))
            HeaderBuffer.AppendLine(lTotalLine)

        Else
            Dim lTotalLine As String = String.Empty
            Select Case RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                    lTotalLine = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back
                    lTotalLine = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front
                    lTotalLine = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select
            ' In gross mode the total comes first in bold, with the offer-price mark on the left
            ' when offers were marked.
            HeaderBuffer.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, OposPrinter.Bold & lTotalLine))
            HeaderBuffer.AppendLine(OposPrinter.Reset)
            ' The widths are measured over all specifications first so that the percentage, VAT
            ' and amount columns line up right-aligned across rows.
            Dim MaxVatWidth, MaxPercentageWidth, MaxAmountWidth As Integer
            For Each v In vatSpecifications
                PrintDataWidth = v.Vat.ToString("n", mCulture).Length
                If PrintDataWidth > MaxVatWidth Then MaxVatWidth = PrintDataWidth
                PrintDataWidth = v.Percentage.ToString("0.#\%", mCulture).Length
                If PrintDataWidth > MaxPercentageWidth Then MaxPercentageWidth = PrintDataWidth
                PrintDataWidth = v.Amount.ToString("n", mCulture).Length
                If PrintDataWidth > MaxAmountWidth Then MaxAmountWidth = PrintDataWidth
            Next
            For Each v In vatSpecifications
                HeaderBuffer.Append(OposPrinter.AlignR)
                If v.VatType = VatTypeEnum.Normal Then
                    HeaderBuffer.Append((v.Percentage.ToString("0.#\%", mCulture)).PadLeft(MaxPercentageWidth).Substring(0, MaxPercentageWidth))
                    HeaderBuffer.Append("  ")
                    HeaderBuffer.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture))
                    HeaderBuffer.Append("  ")
                    HeaderBuffer.Append((v.Vat.ToString("n", mCulture)).PadLeft(MaxVatWidth).Substring(0, MaxVatWidth))
                    HeaderBuffer.Append("  ")
                Else
                    HeaderBuffer.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture))
                End If
                HeaderBuffer.AppendLine((v.Amount.ToString("n", mCulture).PadLeft(MaxAmountWidth)).Substring(0, MaxAmountWidth))
            Next
        End If

        ' The sum of discounts is count × price − amount over discounted lines, printed negated.
        ' For example, 2 × 50.00 with an amount of 90.00 adds 10.00, shown as -10.00.
        If mSetupPrinting.SpecifyDiscounts AndAlso Setup.SharedProVersion Then
            Dim sumOfDiscounts As Decimal = 0
            For Each line In mOrder.OrderLines
                If line.Discount <> 0 Then
                    sumOfDiscounts += line.Count * line.Price - line.Amount
                End If
            Next
            If sumOfDiscounts <> 0 Then
                Dim discountString = String.Format("{0}: {1}", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SumOfDiscounts", mCulture), (-sumOfDiscounts).ToString("n", mCulture))
                HeaderBuffer.AppendLine()
                HeaderBuffer.AppendLine(OposPrinter.CenterSection(discountString))
            End If
        End If

        Dim CashMachine As Boolean
        If mOrder.CashPayments.Count > 0 Then
            ' Payments are sorted by descending CashPaymentType before listing, so the order on
            ' the receipt follows the type value, not the order of entry.
            Me.Order.CashPayments.ApplySort(TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), ListSortDirection.Descending)
            Dim Cash = mOrder.CashPayments
            HeaderBuffer.AppendLine()
            For Each payment In Cash
                ' A payment of type -7 switches the later change line to the cash-machine wording,
                ' even when that payment's amount is zero.
                If payment.CashPaymentType = -7 Then CashMachine = True
                If payment.Amount <> 0 Then
                    ' Payment amounts are right-aligned in an 11-character column, the same one
                    ' used for tips, change and the separator.
                    HeaderBuffer.AppendLine(OposPrinter.AlignR & payment.GetLocalizedName(mCulture) & payment.Amount.ToString("n", mCulture).PadLeft(11))
                    TotalCash += payment.Amount
                End If
            Next
        End If
        ' The separator is drawn only when payments exceed the total, meaning there is change or
        ' an amount owed to show under it.
        If TotalCash > 0 Then HeaderBuffer.AppendLine(OposPrinter.AlignR & StrDup(11, "-"))
        For Each payment In mOrder.CashPayments
            If payment.Tip <> 0 Then
                HeaderBuffer.AppendLine(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture) & payment.Tip.ToString("n", mCulture).PadLeft(11))
                TotalCash -= payment.Tip
            End If
        Next

        ' Change is printed only on normal sales; on a credit voucher a positive remainder is
        ' printed as an amount owed further down.
        If mOrder.RefundNote = False AndAlso TotalCash > 0 Then
            HeaderBuffer.Append(OposPrinter.AlignR)
            If CashMachine Then
                HeaderBuffer.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) & ")")
            Else
                HeaderBuffer.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture))
            End If
            HeaderBuffer.AppendLine(TotalCash.ToString("n", mCulture).PadLeft(11))
        End If
        HeaderBuffer.Append(OposPrinter.Reset)

        If mOrder.RefundNote AndAlso TotalCash > 0 Then
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture) & ": " & TotalCash.ToString("n", mCulture))
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine(StrDup(NumberOfLineCharacters, "-"))
            HeaderBuffer.AppendLine(Date.Today.ToShortDateString & ", " & Order.Employee.Name)
            ' mReceiptText is set here, before the shared receipt-text block below reads it, so a
            ' credit voucher always gets the refund note text with its field and date codes filled
            ' from the order.
            mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
        ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine(StrDup(NumberOfLineCharacters, "-"))
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture))
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ":")
        End If

        ' Loyalty text is printed only when the order carries an external loyalty value and a
        ' loyalty template is configured. Both are skipped on payout confirmations.
        If Not mPayoutSignature AndAlso Not (String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) OrElse (String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString))) Then
            Dim loyaltyText = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine(loyaltyText)
        End If

        If Not mPayoutSignature AndAlso mReceiptText <> String.Empty Then
            HeaderBuffer.AppendLine()
            HeaderBuffer.AppendLine(OposPrinter.CenterSection(mReceiptText))
        End If
        ' With picking lists for parked orders and this setting on, the last two digits of the
        ' order id print large, so order 12345 shows "45".
        If Not mPayoutSignature AndAlso (mSetup.PickingListWhenParked And mSetupPrinting.LastTwoOrderIdBold) Then
            HeaderBuffer.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHighWide & Right(mOrder.ID.ToString(), 2))
            HeaderBuffer.Append(OposPrinter.Reset)
        End If

        If Not mPayoutSignature AndAlso Order.RecieptText <> String.Empty Then
            'Append some advertisement
            HeaderBuffer.AppendLine()
            ' Form-feed and shift-out characters are removed from the order's receipt text before
            ' it is centred.
            HeaderBuffer.AppendLine(OposPrinter.CenterSection(Order.RecieptText.Replace(ChrW(12), String.Empty).Replace(ChrW(14), String.Empty)))
        End If


        'end footer

        If Not mPayoutSignature AndAlso SetupUI.GetUseCleanCash Then
            ' When the control-unit integration is active, the POS, receipt and unit ids are
            ' printed on their own lines after a reset.
            HeaderBuffer.AppendLine(OposPrinter.Reset)
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId)
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptId)
            HeaderBuffer.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId)
        End If
        'Here we add the OrderID in a bar code - if the printer has that
        If Not mPayoutSignature AndAlso p.CapRecBarCode Then
            ' The buffer is sent before the Code128 bar code of the order id. A printer that fails
            ' on the call just skips the bar code and printing goes on.
            p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, HeaderBuffer.ToString)
            HeaderBuffer.Clear()
            Try
                p.PrintBarCode(Microsoft.PointOfService.PrinterStation.Receipt, mOrder.ID, Microsoft.PointOfService.BarCodeSymbology.Code128, p.RecLineHeight * 2, p.RecLineHeight * 2, -2, Microsoft.PointOfService.BarCodeTextPosition.Below)

            Catch ex As Exception
                'Printer hasn't that sort of capabilities
            End Try
        End If
        ' The QR code is only added to temporary receipts that are not valid as receipts, for
        ' saved orders (id above zero), when the setting does not hide it and the printer supports
        ' bar codes.
        If Not mPayoutSignature AndAlso mNotValidAsReceipt AndAlso p.CapRecBarCode AndAlso Tph.SetupPrinting.SharedQrOnTempReceipt <> QrOnTempReceipt.Hide AndAlso mOrder.ID > 0 Then
            HeaderBuffer.AppendLine()
            If Tph.SetupPrinting.SharedQrOnTempReceipt = QrOnTempReceipt.ShowWithPaymentOption Then
                HeaderBuffer.AppendLine("Ønsker du å se status, betale eller se kvittering for ordren?")
            Else
                HeaderBuffer.AppendLine("Ønsker du å se status eller kvittering for ordren?")
            End If
            HeaderBuffer.AppendLine("Skann QR koden under på mobilen :)")
            p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, HeaderBuffer.ToString)
            HeaderBuffer.Clear()
            ' The QR content is a shortened link whose token encrypts the licence number, server
            ' and database name, and order id, separated by tabs. The code is half the receipt
            ' line width in both directions.
            p.PrintBarCode(Microsoft.PointOfService.PrinterStation.Receipt, Vipps.ShortUrl("http://orders.example/SettleOrder.aspx?code2=" & Encrypting.EncryptAsUrlToken(Tph.Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName & vbTab & mOrder.ID.ToString, "ENCRYPTION_KEY_PLACEHOLDER")), Microsoft.PointOfService.BarCodeSymbology.Qr, CInt(p.RecLineWidth / 2), CInt(p.RecLineWidth / 2), -2, Microsoft.PointOfService.BarCodeTextPosition.Below)

        End If
        ' The feed-and-cut code goes at the very end, so the last PrintNormal prints the remaining
        ' text and then cuts the paper.
        HeaderBuffer.Append(OposPrinter.FeedCut)


        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, HeaderBuffer.ToString)

    End Sub

End Class
