' Turns the current order into one fixed-width receipt string in a single pass. It first picks the
' title, copy and validity markers from the order type, then sizes the line-item columns from the
' widest formatted values before writing anything. Those widths (mWidestAmount, mWidestCount,
' mWidestDiscount and the derived description width) are shared by the VAT header and every item
' row, so the measuring loops must run first and in this order. After the items it writes the
' totals and the VAT summary, then walks the cash payments and tips while keeping a running
' balance that decides whether change or an amount owed is printed. The trailing sections
' (loyalty, free text, order-number marker, reference text, fiscal identifiers) are each printed
' only while mPayoutSignature is False.
Imports System.Text
Imports PELLANOR

Partial Public Class PrintCashOrder

#Region "Print Receipt"
    ''' <summary>
    ''' Widths under 20 return a fixed message as the result instead of a receipt, so callers get
    ''' printable text rather than an exception; every other width is built in the Else branch.
    ''' </summary>
    Public Function GetCashOrderReceipt(ByVal LineLength As Integer) As String
        If LineLength < 20 Then
            Return "Utskriften må være 20 tegn eller mer i bredden"
        Else
            ' Falls back to default setup objects when none were assigned, so the header and the
            ' printing switches below can be read without null checks.
            If mSetup Is Nothing Then mSetup = New Setup
            If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

            ' Reset on every call; the title, signature block and every trailing section read this
            ' value.
            mPayoutSignature = False

            ' Cash orders get a sales or return title from the sign of the order amount, a receipt
            ' number and a copy marker; any other order type prints as a provisional receipt
            ' flagged as not valid and never marked as a copy.
            If mOrder.OrderType = OrderType.Cash Then 'ikke kvitteingsbillett
                ' Field and date codes in the configured receipt text are filled from the order,
                ' using the invoice date or the current time when the order has none.
                mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
                ' Ny bokføringsforskrift
                If mOrder.Amount < 0 Then
                    mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
                Else
                    mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
                End If

                ' Only cash orders take a receipt number here, although the header's receipt id
                ' line prints mReceiptNo for every order type.
                mReceiptNo = SignatureLog.GetReceiptNo(mOrder)

                mNotValidAsReceipt = False
                ' Assumes a copy, then clears the flag when the log query filtered to this order's
                ' ID returns no entries, so only an order with matching log entries is marked as a
                ' copy.
                mCopy = True
                If Log.ReadLog(Nothing, Nothing, {5}, 0, String.Empty, 0, 0, String.Empty, Nothing, CType(-1, OrderType), mOrder.ID, Nothing, Nothing).Count = 0 Then mCopy = False
            Else
                mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now)
                mName = "Foreløpig kvittering"
                mCopy = False
                mNotValidAsReceipt = True
            End If

            ' Runs before the width scans, which all iterate mLines.
            MakePrintLines()

            ' Widths are recomputed on each call so a previous receipt's column sizes never carry
            ' over.
            mWidestDiscount = 0
            mWidestCount = 0
            mWidestAmount = 0

            Dim Count As Integer

            ' The amount column fits the longest formatted amount; e.g. an offer amount of 6
            ' characters counts as 7, so next to an 8-character amount the column stays 8.
            For Each OrderLine As OrderLinePrintInfo In mLines
                Count = OrderLine.Amount.ToString("n", mCulture).Length
                If OrderLine.Offer Then Count += 1 ' Add one for the * sign on the offer.
                If Count > mWidestAmount Then
                    mWidestAmount = Count
                End If
            Next


            ' With VAT specified, the discount column is reused for the VAT rate and starts at 3
            ' characters, enough for a rate such as 25%.
            If mSetupPrinting.SpecifyVatOnReceipt Then
                mWidestDiscount = 3
            End If

            ' Extra-line layout moves count, price and discount to a second line under each item
            ' instead of into columns; the setting can ask for it, or the checks below force it.
            mExtraLine = mSetupPrinting.ExtraCashOrderLine

            If Not mExtraLine Then
                ' Because the shared column can show VAT or a discount but not both, one
                ' discounted line switches every line to the extra-line layout.
                If mSetupPrinting.SpecifyVatOnReceipt Then
                    For Each ol In mLines
                        If ol.Discount Then  ' can not have both discount and vat on the same line
                            mExtraLine = True
                            Exit For
                        End If
                    Next
                End If

                If Not mExtraLine Then
                    For Each ol As OrderLinePrintInfo In mLines
                        ' Counts use up to three decimals, e.g. 1.5 formats to 3 characters and
                        ' 12.125 to 6; any count wider than 5 characters switches to the
                        ' extra-line layout.
                        Count = ol.Count.ToString("0.###", mCulture).Length
                        If Count > mWidestCount Then
                            mWidestCount = Count
                        End If
                    Next

                    If mWidestCount > 5 Then
                        mExtraLine = True
                    End If
                End If

                ' Only reached in the compact layout. Widths are measured with an explicit sign in
                ' both format sections so the column fits either sign; when VAT is shown no line
                ' has a discount by now, so the width stays 3.
                If Not mExtraLine Then
                    For Each ol In mLines
                        If ol.Discount Then
                            Count = ol.Discount.ToString("+0.##'%';-0.##'%'", mCulture).Length
                            If Count > mWidestDiscount Then
                                mWidestDiscount = Count
                            End If
                        End If
                    Next
                End If
            End If


            ' The description column gets what is left after the other columns and their
            ' separating spaces; e.g. width 40, amount 8, count 2 and discount or VAT 3 leave 40 -
            ' 9 - 3 - 4 = 24 characters.
            Dim WidestOpt As Integer = LineLength - mWidestAmount - 1
            ' The extra-line layout has no count column, so its width is only taken off in the
            ' compact layout.
            If Not mExtraLine Then
                WidestOpt -= mWidestCount + 1
            End If
            ' A zero discount width means no discount column and no separator space.
            If mWidestDiscount > 0 Then
                WidestOpt -= mWidestDiscount + 1
            End If

            Dim ReceiptString As New StringBuilder
            ' Store header lines are centered to the full width; the second name line is only
            ' added when it is not blank.
            ReceiptString.AppendLine(OposPrinter.CenterSection(mSetup.Name, LineLength))
            If Not String.IsNullOrWhiteSpace(mSetup.Name2) Then
                ReceiptString.AppendLine(OposPrinter.CenterSection(mSetup.Name2, LineLength))
            End If
            ReceiptString.AppendLine(OposPrinter.CenterSection(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, LineLength))
            ReceiptString.AppendLine(OposPrinter.CenterSection(mSetup.CompanyNo, LineLength))
            Dim PhoneString As String = String.Empty

            ' Phone and fax share one line, each included only when set, and the line is skipped
            ' when both are empty.
            If mSetup.Telephone <> String.Empty Then PhoneString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
            If mSetup.Telefax <> String.Empty Then
                If PhoneString <> String.Empty Then
                    PhoneString = PhoneString & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
                Else
                    PhoneString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
                End If
            End If

            If PhoneString <> String.Empty Then ReceiptString.AppendLine(OposPrinter.CenterSection(PhoneString, LineLength))
            ReceiptString.AppendLine()
            ' The payout heading takes precedence over the receipt title, and an empty title
            ' prints no line.
            If mPayoutSignature Then
                ReceiptString.AppendLine(OposPrinter.CenterSection("Bekreftelse på utbetaling", LineLength))
            ElseIf mName <> String.Empty Then
                ReceiptString.AppendLine(OposPrinter.CenterSection(mName, LineLength))
            End If

            If mCopy Then
                ReceiptString.AppendLine(OposPrinter.CenterSection(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture), LineLength))
            End If

            If mNotValidAsReceipt Then
                ReceiptString.AppendLine(OposPrinter.CenterSection(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture), LineLength))
            End If

            ' Credit vouchers add a heading and, when an external reference exists for this order,
            ' its centralized credit note number.
            If Order.RefundNote Then
                ReceiptString.AppendLine()
                ReceiptString.AppendLine(OposPrinter.CenterSection(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture), LineLength))
                Dim creditNoteNo = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
                If Not String.IsNullOrEmpty(creditNoteNo) Then
                    ReceiptString.AppendLine(OposPrinter.CenterSection(creditNoteNo, LineLength))
                End If
            End If

            ReceiptString.AppendLine(StrDup(LineLength, "-"))
            ' Date and time use the culture's general short format, falling back to the current
            ' time when the order has no invoice date.
            ReceiptString.AppendLine(OposPrinter.MakeLine(mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g", mCulture), _
                                                    Nothing, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrder.ID, _
                                                    LineLength))
            ' The POS id joins the licence number and the ID of the order's days-taking group.
            ReceiptString.AppendLine(OposPrinter.MakeLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mSetup.LicenceNo & "-" & mOrder.SelviFenGroup.ID, _
                                                    Nothing, _
                                                    My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptNo, _
                                                    LineLength))
            ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & Order.Customer.Name & " (" & Order.Customer.CustomerNo & ")")
            ' Address and phone lines print only when enabled, and each is skipped when its fields
            ' are blank after trimming; both phone numbers are combined through DivideByComma.
            If mSetupPrinting.AddressOnReceipt Then
                If Order.Customer.MailingAddress.Trim <> String.Empty Then ReceiptString.AppendLine(Order.Customer.MailingAddress)
                If Order.Customer.MailingZip.Trim <> String.Empty OrElse Order.Customer.MailingCity.Trim <> String.Empty Then ReceiptString.AppendLine(Order.Customer.MailingZip & " " & Order.Customer.MailingCity)
                If Order.Customer.Telephone.Trim <> String.Empty OrElse Order.Customer.Phone.Trim <> String.Empty Then ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & DivideByComma(Order.Customer.Telephone, Order.Customer.Phone))
            End If
            ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & Order.Employee.Name)
            If Order.Reference.Trim <> String.Empty Then ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & Order.Reference)
            If Order.YourRef.Trim <> String.Empty Then ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture) & ": " & Order.YourRef)
            ReceiptString.AppendLine(StrDup(LineLength, "-"))
            ' The VAT heading is right-aligned to end where the VAT column ends: description,
            ' space and VAT column in the extra-line layout, plus the count column and its space
            ' in the compact one; e.g. 2 + 24 + 2 + 3 = 31 characters.
            If mSetupPrinting.SpecifyVatOnReceipt Then
                If mExtraLine Then
                    ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(WidestOpt + 1 + mWidestDiscount))
                Else
                    ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture).PadLeft(mWidestCount + WidestOpt + 2 + mWidestDiscount))
                End If

                ReceiptString.AppendLine(StrDup(LineLength, "-"))
            End If

            ' Order info is printed trimmed unless the setup suppresses it.
            If mOrder.Info.Trim <> String.Empty AndAlso Not mSetupPrinting.NoCashOrderInfo Then
                ReceiptString.AppendLine(mOrder.Info.Trim)
            End If

            ' Balance for change: starts at the negated order total rounded to two decimals,
            ' payments are added and tips subtracted below; e.g. a total of 95.50 paid with 100.00
            ' leaves 4.50.
            Dim LinesSum As Decimal = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)

            For Each ol As OrderLinePrintInfo In mLines

                ' Hidden articles are skipped only when their amount is zero, and then their
                ' serial numbers, article number and info are skipped too.
                If ol.Article.HideOnInvoice AndAlso ol.Amount = 0 Then
                    ' Do not print this line
                Else

                    If mExtraLine Then
                        ' PadRight followed by Substring(0, WidestOpt) makes every description
                        ' exactly the column width, padding short ones and cutting long ones.
                        ReceiptString.Append(ol.Description.PadRight(WidestOpt).Substring(0, WidestOpt))
                        ReceiptString.Append(" ")

                        If mSetupPrinting.SpecifyVatOnReceipt Then
                            ReceiptString.Append(ol.Vat.ToString("0'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount))
                            ReceiptString.Append(" ")
                        End If
                        If ol.Offer Then
                            ReceiptString.AppendLine(("*" & ol.Amount.ToString("n", mCulture)).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                        Else
                            ReceiptString.AppendLine(ol.Amount.ToString("n", mCulture).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                        End If

                        ' The cut-off tail prints in WidestOpt-sized chunks unless single-line
                        ' receipts are set; e.g. a 50-character description with width 24 prints
                        ' 24 more characters and then the last 2.
                        If mSetupPrinting.SingleLineReceipt = False AndAlso ol.Description.Length > WidestOpt Then
                            For ContinuousLines As Integer = WidestOpt To ol.Description.Length Step WidestOpt
                                If ContinuousLines + WidestOpt > ol.Description.Length Then
                                    ReceiptString.AppendLine(ol.Description.Substring(ContinuousLines))
                                Else
                                    ReceiptString.AppendLine(ol.Description.Substring(ContinuousLines, WidestOpt))
                                End If
                            Next
                        End If
                        ' The second line shows count x unit price, a * on offers, and the
                        ' discount negated with an explicit sign.
                        ReceiptString.Append("(")
                        ReceiptString.Append(ol.Count.ToString("0.###", mCulture))
                        ReceiptString.Append(" x ")
                        ReceiptString.Append(ol.Price.ToString("n", mCulture))
                        If ol.Offer Then ReceiptString.Append("*")
                        If ol.Discount Then ReceiptString.Append(" " & (-ol.Discount).ToString("+0.##'%';-0.##'%'", mCulture))
                        ReceiptString.AppendLine(")")
                    Else
                        ' Compact row: the count right-aligned, the description, then the VAT
                        ' rate, the negated discount, or blank padding that keeps amounts aligned
                        ' when other lines have discounts.
                        ReceiptString.Append(ol.Count.ToString("0.###", mCulture).PadLeft(mWidestCount).Substring(0, mWidestCount))
                        ReceiptString.Append(" ")
                        ReceiptString.Append(ol.Description.PadRight(WidestOpt).Substring(0, WidestOpt))
                        ReceiptString.Append(" ")


                        If mSetupPrinting.SpecifyVatOnReceipt Then
                            ReceiptString.Append(ol.Vat.ToString("0'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount) & " ")
                        Else
                            If ol.Discount Then
                                ReceiptString.Append((-ol.Discount).ToString("0.##'%'", mCulture).PadLeft(mWidestDiscount).Substring(0, mWidestDiscount) & " ")
                            Else
                                If mWidestDiscount > 0 Then
                                    ReceiptString.Append(Space(mWidestDiscount) & " ")
                                End If
                            End If
                        End If

                        If ol.Offer Then
                            ReceiptString.AppendLine(("*" & ol.Amount.ToString("n", mCulture)).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                        Else
                            ReceiptString.AppendLine(ol.Amount.ToString("n", mCulture).PadLeft(mWidestAmount).Substring(0, mWidestAmount))
                        End If
                        ' Continuation chunks are indented by the count column and its space so
                        ' they line up under the description.
                        If mSetupPrinting.SingleLineReceipt = False AndAlso ol.Description.Length > WidestOpt Then
                            For ContinuousLines As Integer = WidestOpt To ol.Description.Length Step WidestOpt
                                If ContinuousLines + WidestOpt > ol.Description.Length Then
                                    ReceiptString.AppendLine(Space(mWidestCount + 1) & ol.Description.Substring(ContinuousLines))
                                Else
                                    ReceiptString.AppendLine(Space(mWidestCount + 1) & ol.Description.Substring(ContinuousLines, WidestOpt))
                                End If
                            Next
                        End If
                    End If

                    ' Offer lines can show the article's sales price and offer percentage, but
                    ' only when the article was last updated before the invoice date.
                    If mSetupPrinting.SpecifyOfferPrice AndAlso ol.Offer AndAlso ol.Article.LastUpdate < mOrder.InvoiceDate Then
                        ReceiptString.AppendLine(String.Format("Før {0} ({1})", ol.Article.SalesPrice.ToString("n"), ol.Article.OfferAsDiscountPercent.ToString("0,#\%")))
                    End If

                    If mSetupPrinting.LineWithArticleNo Then
                        ReceiptString.AppendLine(ol.Article.ArticleNo)
                    End If

                    ' Serial numbers, gift card numbers and line info follow their item, each on
                    ' its own line.
                    For Each SerialNumber As SerialNumber In ol.SerialNumbers
                        ReceiptString.AppendLine(SerialNumber.SerialNumber)
                    Next

                    If ol.Article.ID = mSetup.CentralizedGiftCardId Then
                        ' Gift card numbers come from external references keyed by the line's OlId
                        ' and are only looked up for the configured centralized gift card article.
                        For Each giftCardNo In ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, ol.OlId)
                            ReceiptString.AppendLine(giftCardNo)
                        Next
                    End If

                    ' Trailing CR and LF characters are stripped so AppendLine doesn't leave blank
                    ' lines after the info.
                    If ol.Info <> String.Empty Then ReceiptString.AppendLine(ol.Info.TrimEnd(vbCrLf.ToCharArray))
                End If
            Next

            Dim mVatList As List(Of VatSpecification) = mOrder.VatSpecification

            ReceiptString.AppendLine(StrDup(LineLength, "-"))

            ' Net receipts print the net amount first, adding the VAT of the not-deductible
            ' specification when one exists, then a line per VAT specification and the total last.
            If mSetupPrinting.NetReceipt Then
                Dim nonCentralizedVatSpec = VatSpecification.GetNotDecuctable(mVatList)
                If nonCentralizedVatSpec IsNot Nothing Then
                    ReceiptString.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, (mOrder.NetAmount + nonCentralizedVatSpec.Vat).ToString("n", mCulture), LineLength))
                Else
                    ReceiptString.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, mOrder.NetAmount.ToString("n", mCulture), LineLength))
                End If

                Dim LocalCurrencyString As String = String.Empty
                ' The currency symbol goes before or after the amount as the regional setting
                ' says, or is left out; any other placement leaves the total string empty.
                Select Case RegionalInfo.LocalCurrencyPlacement
                    Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                        LocalCurrencyString = mOrder.Amount.ToString("n", mCulture)
                    Case RegionalInfo.CurrencyPlacementEnum.Back
                        LocalCurrencyString = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                    Case RegionalInfo.CurrencyPlacementEnum.Front
                        LocalCurrencyString = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
                End Select

                ' A single VAT specification prints without its base, while several print each
                ' base in parentheses; not-deductible entries show zero VAT. Values are
                ' right-aligned in 11 characters, so an 8-character amount gets 3 leading spaces.
                If mVatList.Count = 1 Then
                    If mVatList(0).VatType = VatTypeEnum.Normal Then
                        ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, mVatList(0).Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & mVatList(0).Vat.ToString("n", mCulture).PadLeft(11), LineLength))
                    Else
                        ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & Decimal.Zero.ToString("n", mCulture).PadLeft(11), LineLength))
                    End If
                Else
                    For Each vs In mVatList
                        If vs.VatType = VatTypeEnum.Normal Then
                            ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, vs.Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & vs.Base.ToString("n", mCulture) & ")" & vs.Vat.ToString("n", mCulture).PadLeft(11), LineLength))
                        Else
                            ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & " (" & vs.Amount.ToString("n", mCulture) & ")" & Decimal.Zero.ToString("n", mCulture).PadLeft(11), LineLength))
                        End If
                    Next
                End If

                ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture) & LocalCurrencyString.PadLeft(11), LineLength))
            Else
                ' Gross receipts print the total first and then a VAT table whose columns are
                ' sized from all specifications.
                Dim LocalCurrencyString As String = String.Empty
                Select Case RegionalInfo.LocalCurrencyPlacement
                    Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                        LocalCurrencyString = mOrder.Amount.ToString("n", mCulture)
                    Case RegionalInfo.CurrencyPlacementEnum.Back
                        LocalCurrencyString = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                    Case RegionalInfo.CurrencyPlacementEnum.Front
                        LocalCurrencyString = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
                End Select

                ReceiptString.AppendLine(OposPrinter.MakeLine(If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), Nothing, LocalCurrencyString, LineLength))

                Dim VatColumnWidth As Integer = 0
                Dim AmountColumnWidth As Integer = 0
                Dim PercentColumnWidth As Integer = 0

                ' Each column width is the longest formatted value among all specifications, so
                ' every row lines up.
                For Each s As VatSpecification In mVatList
                    Count = s.Vat.ToString("n", mCulture).Length
                    If Count > VatColumnWidth Then VatColumnWidth = Count
                    Count = s.Percentage.ToString("0.#\%", mCulture).Length
                    If Count > PercentColumnWidth Then PercentColumnWidth = Count
                    Count = s.Amount.ToString("n", mCulture).Length
                    If Count > AmountColumnWidth Then AmountColumnWidth = Count
                Next

                For Each VatSpecification As VatSpecification In mVatList
                    If VatSpecification.VatType = VatTypeEnum.Normal Then
                        ' The backslash makes % a literal, so the value is not scaled: a
                        ' Percentage of 25 prints as 25%.
                        ReceiptString.Append(VatSpecification.Percentage.ToString("0.#\%", mCulture).PadLeft(PercentColumnWidth).Substring(0, PercentColumnWidth)) 'Percentage*100
                        ReceiptString.Append("  ")
                        ReceiptString.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture))
                        ReceiptString.Append("  ")
                        ReceiptString.Append(VatSpecification.Vat.ToString("n", mCulture).PadLeft(VatColumnWidth).Substring(0, VatColumnWidth))

                        ReceiptString.Append("  ")
                    Else
                        ' Not-deductible rows have no rate or VAT column, only the label followed
                        ' by the amount.
                        ReceiptString.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture))
                    End If
                    ReceiptString.AppendLine(VatSpecification.Amount.ToString("n", mCulture).PadLeft(AmountColumnWidth).Substring(0, AmountColumnWidth))
                Next
            End If

            ' Set when any payment is of the Cashback type; it changes the label of the change
            ' line below.
            Dim CashBack As Boolean = False
            ' Output value of cash payments
            If mOrder.CashPayments.Count > 0 Then

                ' Change sort
                Me.Order.CashPayments.ApplySort( _
                    System.ComponentModel.TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", _
                    False), System.ComponentModel.ListSortDirection.Descending)

                ReceiptString.AppendLine()
                ' Payments print in the descending CashPaymentType order set by the sort above;
                ' zero amounts are neither printed nor added to the balance.
                For Each CP As CashPayment In mOrder.CashPayments
                    If CP.CashPaymentType = PaymentTypeEnum.CashMachine Then CashBack = True
                    If CP.Amount <> 0 Then
                        ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, CP.GetLocalizedName(mCulture) & CP.Amount.ToString("n", mCulture).PadLeft(11), LineLength))
                        LinesSum += CP.Amount
                    End If
                Next

            End If

            ' The rule under the payments appears only when payments exceed the total, checked
            ' before tips are taken off.
            If LinesSum > 0 Then ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, StrDup(11, "-"), LineLength))

            ' Each tip is printed and subtracted, so a 2.00 tip in the example above leaves 2.50
            ' of change.
            For Each GP As CashPayment In mOrder.CashPayments
                If GP.Tip <> 0 Then
                    ReceiptString.AppendLine(OposPrinter.MakeLine(String.Empty, String.Empty, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture) & GP.Tip.ToString("n", mCulture).PadLeft(11), LineLength))
                    LinesSum -= GP.Tip
                End If
            Next

            Dim creditVoucherValueString As String

            ' On ordinary receipts a positive balance is change, and the cash machine note is
            ' added when a cash machine payment was recorded.
            If mOrder.RefundNote = False AndAlso LinesSum > 0 Then

                If CashBack Then
                    creditVoucherValueString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) & ")"
                Else
                    creditVoucherValueString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture)
                End If
                creditVoucherValueString = creditVoucherValueString & LinesSum.ToString("n", mCulture).PadLeft(11)
                Dim LineString As String = OposPrinter.MakeLine(String.Empty, String.Empty, creditVoucherValueString, LineLength)
                ReceiptString.AppendLine(LineString)
            End If

            ' On credit vouchers a positive balance is the amount owed, followed by a signature
            ' line with today's date and the employee name; the free text is swapped for the
            ' refund note text, which prints further down.
            If mOrder.RefundNote = True AndAlso LinesSum > 0 Then
                ReceiptString.AppendLine()
                ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture) & ": " + LinesSum.ToString("n", mCulture))
                ReceiptString.AppendLine()
                ReceiptString.AppendLine()
                ReceiptString.AppendLine(StrDup(LineLength, "-"))
                ReceiptString.AppendLine(Date.Today.ToShortDateString() & ", " & Order.Employee.Name)
                mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
            Else
                ' Payout receipts for negative amounts end with room for the customer's signature
                ' and phone number.
                If mOrder.Amount < 0 AndAlso mPayoutSignature Then
                    ReceiptString.AppendLine()
                    ReceiptString.AppendLine()
                    ReceiptString.AppendLine(StrDup(LineLength, "-"))
                    ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture))
                    ReceiptString.AppendLine()
                    ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ":")

                End If
            End If


            ' Loyalty status
            If mPayoutSignature = False Then
                ' Uses a setting to replace codes with alternative values
                If String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) = False _
                              AndAlso String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) = False Then

                    ' Loyalty text is added only when both the order's external loyalty value and
                    ' the configured template are non-blank; ReplaceLoyaltyCodes fills the
                    ' template's codes.
                    Dim LoyaltyString As String = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
                    ReceiptString.AppendLine()
                    ReceiptString.AppendLine(LoyaltyString)

                End If
            End If


            ' Print free text
            If mPayoutSignature = False Then
                ' mReceiptText holds either the text chosen at the start or the refund note text
                ' set above.
                If mReceiptText <> String.Empty Then
                    ReceiptString.AppendLine()
                    ReceiptString.AppendLine(OposPrinter.CenterSection(mReceiptText, LineLength))
                End If
            End If


            If mPayoutSignature = False Then
                ' The last two digits of the order ID print as a marker, e.g. order 12345 prints
                ' -= 45 =-, and only when both settings are on.
                If mSetup.PickingListWhenParked And mSetupPrinting.LastTwoOrderIdBold Then
                    ReceiptString.AppendLine()
                    ReceiptString.AppendLine(OposPrinter.CenterSection(String.Format("-= {0} =-", Right(mOrder.ID.ToString, 2)), LineLength))
                End If
            End If

            ' Print reference orderID
            If mPayoutSignature = False Then
                If Order.RecieptText <> String.Empty Then
                    ReceiptString.AppendLine()
                    ' Form feed and Chr(14) characters are removed from the order's receipt text
                    ' before it is centered.
                    ReceiptString.AppendLine(OposPrinter.CenterSection(Order.RecieptText.Replace(vbFormFeed, String.Empty).Replace(Chr(14), String.Empty), LineLength))
                End If
            End If


            ' Print Clean Cash identifiers
            If mPayoutSignature = False Then
                ' These lines print the stored mPosId, mReceiptId and mUnitId, which are separate
                ' from the header's POS id and receipt number.
                If SetupUI.GetUseCleanCash() Then
                    ReceiptString.AppendLine()
                    ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId)
                    ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptId)
                    ReceiptString.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId)
                End If
            End If
            Return ReceiptString.ToString
        End If


    End Function


#End Region ' Print Receipt

End Class
