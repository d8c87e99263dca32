' Builds an HTML receipt for the current order (mOrder) as one string, using the class's shared
' fields as working state. The method first lazily creates the setup objects. It then picks the
' receipt title, the copy and not-valid markers and the footer text from the order type. After
' that it calls MakePrintLines and chooses between a one-row and a two-row line layout. Finally it
' appends, in order, the company header, order and customer details, the order lines, a VAT
' summary, payments with change or tip, footer texts and CleanCash data. Refund notes swap
' mReceiptText for the refund text before the footer reads it, so that order of steps matters.
Imports BaxiCloud
Imports C1.C1Pdf
Imports C1.C1PdfSecurity
Imports C1.C1Pdf.Graphics
Imports PELLANOR
Imports System.Drawing.Printing
Imports System.Text
Imports DRANEVEX.Receipt
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class PrintCashOrder

    ''' <summary>
    ''' Returns an HTML fragment of center, table, br and hr tags with no html or body wrapper. All
    ''' labels are looked up in LocalizedPrintingStrings for mCulture, and all numbers are formatted
    ''' with mCulture.
    ''' </summary>
    Public Function GetCashOrderReceiptHtml() As String

        ' The setup objects are created on first use, so every later read of mSetup or
        ' mSetupPrinting in this method has an instance to work with.
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If

        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting
        End If

        ' Cleared on every call, so a value left by an earlier receipt does not leak into the
        ' title, signature or footer checks below.
        mPayoutSignature = False

        ' Cash orders get the regular receipt text, a sales or return title and a receipt number.
        ' Other order types get the temporary receipt text, a fixed title and the not-valid
        ' marker.
        If mOrder.OrderType = OrderType.Cash Then
            ' If(mOrder.InvoiceDate, Now) falls back to the current time when the nullable invoice
            ' date is Nothing. The same fallback is used for the printed date further down.
            mReceiptText = ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, If(mOrder.InvoiceDate, Now))
            ' A negative order amount selects the return title. Zero or a positive amount selects
            ' the sales title.
            If mOrder.Amount < 0 Then
                mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
            Else
                mName =  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
            End If
            mReceiptNo = SignatureLog.GetReceiptNo(mOrder)
            mNotValidAsReceipt = False
            mCopy = True
            ' The receipt is marked as a copy unless the print-log query filtered on this order's
            ' ID returns no entries. In practice, the first print is the original and any later
            ' print shows the Copy label.
            If Log.ReadLog(Nothing, Nothing, {LogType.Print}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, mOrder.ID, Nothing, Nothing).Count = 0 Then
                mCopy = False
            End If
        Else
            mReceiptText = ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now)
            mName = "Foreløpig kvittering"
            mCopy = False
            mNotValidAsReceipt = True
        End If

        ' MakePrintLines runs before mLines is read by the discount scan and the line table below.
        MakePrintLines()

        ' Two-row layout is on when the setup asks for it. It is also forced when VAT is specified
        ' and any line carries a discount. The one-row layout has a single percent column, which
        ' shows VAT instead of discount in that case. The two-row layout has room for both.
        mExtraLine = mSetupPrinting.ExtraCashOrderLine

        If Not mExtraLine Then
            If mSetupPrinting.SpecifyVatOnReceipt Then
                For Each printLine In mLines
                    If printLine.Discount <> 0 Then
                        mExtraLine = True
                        Exit For
                    End If
                Next

            End If
        End If

        Dim s As New StringBuilder

        ' The company header is name in bold, then optional Name2, then "address, zip city", then
        ' company number. Each part is centred on its own line.
        s.Append(String.Format("<center><b>{0}</b></center>", mSetup.Name))
        If Not String.IsNullOrWhiteSpace(mSetup.Name2) Then
            s.Append(String.Format("<center>{0}</center>", mSetup.Name2))
        End If
        s.Append(String.Format("<center>{0}</center>", mSetup.MailingAddress + ", " + mSetup.MailingZip + " " + mSetup.MailingCity))
        s.Append(String.Format("<center>{0}</center>", mSetup.CompanyNo))

        Dim s2 As String = String.Empty

        ' Phone and fax share one centred line, for example "Phone: 123 Fax: 456". Either part is
        ' left out when empty, and the line is skipped when both are empty.
        If mSetup.Telephone <> String.Empty Then
            s2 =  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) + ": " + mSetup.Telephone
        End If

        If mSetup.Telefax <> String.Empty Then
            If s2 <> String.Empty Then
                s2 = s2 + " " +  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) + ": " + mSetup.Telefax
            Else
                s2 =  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) + ": " + mSetup.Telefax
            End If
        End If

        If s2 <> String.Empty Then
            s.Append(String.Format("<center>{0}</center>", s2))
        End If

        s.Append("<br>")

        ' The title line prints the payout confirmation text when mPayoutSignature is set.
        ' Otherwise it prints mName when that is not empty.
        If mPayoutSignature Then
            s.Append("<center>" +  "Bekreftelse på utbetaling" + "</center>")
        ElseIf mName <> String.Empty Then
            s.Append(String.Format("<center>{0}</center>", mName))
        End If

        If mCopy Then
            s.Append(String.Format("<center>{0}</center>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture)))
        End If

        If mNotValidAsReceipt Then
            s.Append(String.Format("<center>{0}</center>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture)))
        End If

        ' For refund notes, a credit voucher heading is added. The centralized credit note number
        ' stored as an external reference for this order ID is printed only when it is non-empty.
        If Order.RefundNote Then
            s.Append("<br>")
            s.Append(String.Format("<center>{0}</center>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture)))

            Dim credNo as String = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)

            If Not String.IsNullOrEmpty(credNo) then
                s.Append(string.Format("<center>{0}</center>", credNo))
            End If

        End If

        s.Append("<hr>")

        'Tid, Orderno
        s.Append("<table width='100%'><tr>")
        ' "g" is the general short date plus short time pattern of mCulture.
        s.Append(String.Format("<td>{0}</td>", (If(mOrder.InvoiceDate, Now)).ToString("g", mCulture)))
        s.Append(String.Format("<td align='right'>{0}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) + ": " + CStr(mOrder.ID)))
        s.Append("</tr><tr>")
        ' The POS id is LicenceNo, a dash, then the order's SelviFenGroup ID. For example, licence
        ' "1001" with group 3 prints "1001-3".
        s.Append(String.Format("<td>{0}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) + ": " + mSetup.LicenceNo + "-" + CStr(mOrder.SelviFenGroup.ID)))
        s.Append(String.Format("<td align='right'>{0}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) + ": " + CStr(mReceiptNo)))
        s.Append("</tr><tr>")

        s.Append(String.Format("<td colspan='2'>{0}:  {1} ({2})</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture), Order.Customer.Name, Order.Customer.CustomerNo))

        'add customer info from cash order setup
        If mSetupPrinting.AddressOnReceipt Then
            If Order.Customer.MailingAddress.Trim <> String.Empty Then
                s.Append("</tr><tr>")
                s.Append(String.Format("<td colspan='2'>{0}</td>", Order.Customer.MailingAddress))
            End If
            If Order.Customer.MailingZip.Trim <> String.Empty OrElse Order.Customer.MailingCity.Trim <> String.Empty Then
                s.Append("</tr><tr>")
                s.Append(String.Format("<td colspan='2'>{0} {1}</td>", Order.Customer.MailingZip, Order.Customer.MailingCity))
            End If

            If Order.Customer.Telephone.Trim <> String.Empty OrElse Order.Customer.Phone.Trim <> String.Empty Then
                s.Append("</tr><tr>")
                s.Append(String.Format("<td colspan='2'>{0}: {1}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture), DivideByComma(Order.Customer.Telephone, Order.Customer.Phone)))
            End If
        End If

        s.Append("</tr><tr>")
        s.Append(String.Format("<td colspan='2'>{0}: {1}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture), Order.Employee.Name))
        If Order.Reference.Trim <> String.Empty Then
            s.Append("</tr><tr>")
            s.Append(String.Format("<td colspan='2'>{0}: {1}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture), Order.Reference))
        End If
        If Order.YourRef.Trim <> String.Empty Then
            s.Append("</tr><tr>")
            s.Append(String.Format("<td colspan='2'>{0}: {1}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture), Order.YourRef))
        End If
        s.Append("</tr></table>")

        'Info tekst
        s.Append("<hr>")
        ' Order info is shown unless NoCashOrderInfo suppresses it. CRLF is turned into br tags
        ' because HTML collapses plain line breaks.
        If mOrder.Info.Trim <> String.Empty AndAlso Not mSetupPrinting.NoCashOrderInfo Then
            s.Append(String.Format("<p>{0}</p>", mOrder.Info.Trim.Replace(vbCrLf, "<br>")))
        End If

        ' sum starts at the order total, negated and rounded to 2 decimals away from zero (100.005
        ' becomes 100.01). Payments are added to it and tips subtracted, so a positive result is
        ' the amount to give back. For example, a total of 249.50 paid with 300 cash leaves 50.50.
        Dim sum As Decimal = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)

        'Ordrelinjer
        s.Append("<table width='100%'>")
        For Each line In mLines
            ' Articles hidden on invoices are skipped only when the line amount is zero. Hidden
            ' articles with a non-zero amount still print.
            If line.Article.HideOnInvoice AndAlso line.Amount = 0 Then
                Continue For
            End If
            s.Append("<tr>")

            ' Two-row layout: the first row is description, optional VAT and amount. The second
            ' row is "(count x price)", with an asterisk for offers and the discount when it is
            ' non-zero.
            If mExtraLine Then

                If mSetupPrinting.SingleLineReceipt Then
                    ' max-width:0 with nowrap and ellipsis keeps long descriptions to one
                    ' truncated line. The cell takes the remaining width while the width:1% cells
                    ' shrink to their content.
                    s.Append(String.Format("<td style='max-width:0;white-space:nowrap;overflow:hidden;text-overflow:ellipsis'>{0}</td>", line.Description))
                Else
                    s.Append(String.Format("<td>{0}</td>", line.Description))
                End If

                If mSetupPrinting.SpecifyVatOnReceipt Then
                    ' The VAT rate is shown as a whole percent, for example 25 prints "25%".
                    s.Append(String.Format("<td style='width:1%'>{0}</td>", line.Vat.ToString("0'%'", mCulture)))
                End If

                ' Offer lines get an asterisk in front of the amount.
                If line.Offer Then
                    s.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>*{0}</td>", line.Amount.ToString("n", mCulture)))
                Else
                    s.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", line.Amount.ToString("n", mCulture)))
                End If
                s.Append("</tr><tr>")
                ' Count uses up to three decimals without trailing zeros, so 2.5 prints "2.5" and
                ' 3 prints "3", with mCulture's decimal separator.
                s.Append(String.Format("<td>({0} x {1}", line.Count.ToString("0.###", mCulture), line.Price.ToString("n", mCulture)))
                If line.Offer Then
                    s.Append("*")
                End If
                If line.Discount <> 0 Then
                    ' The discount is negated and shown with an explicit sign. A Discount of 10
                    ' prints "-10%", and a Discount of -5 prints "+5%".
                    s.Append(" " & (-line.Discount).ToString("+0.##'%';-0.##'%'", mCulture))
                End If
                s.Append(")</td>")
                s.Append("</tr>")
            Else
                ' One-row layout: count, description, one percent column and amount. The percent
                ' column holds VAT when specified, otherwise the negated discount (10 prints
                ' "-10%"), otherwise an empty cell that keeps the columns aligned.
                s.Append(String.Format("<td align='right' style='width:1%'>{0}</td>", line.Count.ToString("0.###", mCulture)))
                If mSetupPrinting.SingleLineReceipt Then
                    s.Append(String.Format("<td style='max-width:0;white-space:nowrap;overflow:hidden;text-overflow:ellipsis'>{0}</td>", line.Description))
                Else
                    s.Append(String.Format("<td>{0}</td>", line.Description))
                End If

                If mSetupPrinting.SpecifyVatOnReceipt Then
                    s.Append(String.Format("<td style='width:1%'>{0}</td>", line.Vat.ToString("0'%'", mCulture)))
                ElseIf line.Discount <> 0 Then
                    s.Append(String.Format("<td style='width:1%'>{0}</td>", (-line.Discount).ToString("0.##'%'", mCulture)))
                Else
                    s.Append("<td style='width:1%'></td>")
                End If

                If line.Offer Then
                    s.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>*{0}</td>", line.Amount.ToString("n", mCulture)))
                Else
                    s.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", line.Amount.ToString("n", mCulture)))
                End If
                s.Append("</tr>")
            End If

            ' With SpecifyOfferPrice, offer lines whose article was last updated before the
            ' invoice date get an extra row with the article's sales price and its offer discount
            ' percentage.
            If mSetupPrinting.SpecifyOfferPrice AndAlso line.Offer Then
                If line.Article.LastUpdate < mOrder.InvoiceDate Then
                    s.AppendLine(String.Format("<tr><td colspan='2'>Før {0} ({1})</td></tr>", line.Article.SalesPrice.ToString("n"), line.Article.OfferAsDiscountPercent.ToString("0,#\%")))
                End If
            End If
            If mSetupPrinting.LineWithArticleNo Then
                s.Append(String.Format("<tr><td colspan='2'>{0}</td></tr>", line.Article.ArticleNo))
            End If
            ' Each serial number of the line gets its own row, taken from serial.lv.
            For Each serial As SerialNumber In line.SerialNumbers
                s.Append(String.Format("<tr><td colspan='2'>{0}</td></tr>", serial.lv))
            Next
            ' Lines for the centralized gift card article list every card number stored as an
            ' external reference under the line's OlId.
            If line.Article.ID = mSetup.CentralizedGiftCardId Then

                Dim cardNos = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, line.OlId)

                For Each giftCard as String In cardNos
                    s.Append(string.Format("<tr><td colspan='2'>{0}</td></tr>", giftCard))
                Next

            End If
            If line.Info <> String.Empty Then
                ' Trailing CR and LF characters are trimmed first, so line info does not end with
                ' empty br tags.
                s.Append(String.Format("<tr><td colspan='2'>{0}</td></tr>", line.Info.TrimEnd(vbCrLf.ToCharArray).Replace(vbCrLf, "<br>")))
            End If
        Next
        s.Append("</table>")

        'mva spesifisering
        Dim vatSpecs = mOrder.VatSpecification

        s.Append("<hr>")
        s.Append("<table width='100%'>")

        ' Net receipts print the net amount first, then VAT rows, then the bold total. Otherwise
        ' the total comes first, followed by a nested rate/base/VAT/total table.
        If mSetupPrinting.NetReceipt Then

            ' A non-deductible VAT entry, when present, is folded into the net figure. For
            ' example, net 100 with non-deductible VAT 5 prints 105.
            Dim notDecuctable = VatSpecification.GetNotDecuctable(vatSpecs)

            If notDecuctable IsNot Nothing Then
                s.Append(String.Format("<tr><td>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>", If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), (mOrder.NetAmount + notDecuctable.Vat).ToString("n", mCulture)))
            Else
                s.Append(String.Format("<tr><td>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>", If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), (mOrder.NetAmount).ToString("n", mCulture)))
            End If

            Dim amount = String.Empty

            ' The currency symbol is placed by RegionalInfo with no space between symbol and
            ' amount. A placement value matching none of the three cases leaves amount empty.
            Select Case RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                    amount = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back
                    amount = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front
                    amount =  RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select

            ' A single VAT entry shows only "rate% VAT". Several entries also show each base in
            ' parentheses. Entries that are not normal VAT print the NotDeductible label with a
            ' VAT of 0.
            If vatSpecs.Count = 1 Then
                If vatSpecs(0).VatType = VatType.NormaltVat Then
                    s.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>", vatSpecs(0).Percentage.ToString("0.#", mCulture) + "% " +  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), vatSpecs(0).Vat.ToString("n", mCulture)))
                Else
                    s.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture), (0).ToString("n", mCulture)))
                End If
            Else
                For Each vs In vatSpecs
                    If vs.VatType = VatType.NormaltVat Then
                        s.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>", vs.Percentage.ToString("0.#", mCulture) & "% " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & vs.Base.ToString("n", mCulture) & ")", vs.Vat.ToString("n", mCulture)))
                    Else
                        s.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & " (" & vs.Amount.ToString("n", mCulture) & ")", (0).ToString("n", mCulture)))
                    End If
                Next
            End If

            s.Append(String.Format("<tr><td align='right'><b>{0}</b></td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'><b>{1}</b></td></tr>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture), amount))
        Else
            Dim amount = String.Empty

            Select Case RegionalInfo.LocalCurrencyPlacement
                Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                    amount = mOrder.Amount.ToString("n", mCulture)
                Case RegionalInfo.CurrencyPlacementEnum.Back
                    amount = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                Case RegionalInfo.CurrencyPlacementEnum.Front
                    amount =  RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
            End Select

            s.Append(String.Format("<tr><td>{0}</td><td style='text-align:right;padding-left:1ch;white-space:nowrap'><b>{1}</b></td></tr>", If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing), amount))

            s.Append("<tr><td align='center' colspan='2'>")
            s.Append("<table>")
            ' The header row uses literal column labels except the VAT column, which is localized.
            s.Append(String.Format("<tr><td align='right'>Sats</td><td align='right'>Grunnlag</td><td align='right'>{0}</td><td align='right'>Totalt</td></tr>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture)))
            For Each vs In vatSpecs
                s.Append("<tr>")
                ' Non-normal VAT rows span the rate, base and VAT columns with the NotDeductible
                ' label. The Amount cell appended after the If gives every row its fourth column.
                If vs.VatType = VatType.NormaltVat Then
                    s.Append(String.Format("<td style='text-align:right;white-space:nowrap'>{0}</td>", vs.Percentage.ToString("0.#\%", mCulture)))
                    s.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", vs.Base.ToString("n", mCulture)))
                    s.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", vs.Vat.ToString("n", mCulture)))
                Else
                    s.Append(String.Format("<td colspan='3'>{0}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture)))
                End If
                s.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", vs.Amount.ToString("n", mCulture)))
                s.Append("</tr>")
            Next
            s.Append("</table>")
            s.Append("</td>")
        End If

        s.Append("</table>")

        'Innbetalinger og utbetalinger
        s.Append("<br>")
        s.Append("<table align='center'>")
        Dim hasCashBack = False
        If mOrder.CashPayments.Count > 0 Then
            ' The payments are sorted by CashPaymentType descending before they are listed. The
            ' property is looked up by name through TypeDescriptor.
            Order.CashPayments.ApplySort(System.ComponentModel.TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), System.ComponentModel.ListSortDirection.Descending)
            For Each payment In mOrder.CashPayments
                s.Append("<tr>")
                ' A payment of type -7 sets hasCashBack, which adds the Cashmachine suffix to the
                ' change label further down.
                If payment.CashPaymentType = -7 Then
                    hasCashBack = True
                End If
                ' Only non-zero payments are printed and added to sum. A zero payment still leaves
                ' an empty row.
                If payment.Amount <> 0 Then
                    s.Append(String.Format("<td>{0}</td>", payment.GetLocalizedName(mCulture)))
                    s.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", payment.Amount.ToString("n", mCulture)))
                    sum += payment.Amount
                End If
                s.Append("</tr>")
            Next
        End If
        ' A divider goes under the payments only when payments exceed the total before tips are
        ' taken off.
        If sum > 0 Then
            s.Append("<tr><td colspan='2'><hr></td>")
        End If
        ' Tips are listed separately and subtracted from sum. For example, total 200 paid by card
        ' with 220 including a 20 tip leaves sum at 0, so no change row is printed.
        For Each payment In mOrder.CashPayments
            If payment.Tip <> 0 Then
                s.Append("<tr>")
                s.Append(String.Format("<td>{0}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture)))
                s.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", payment.Tip.ToString("n", mCulture)))
                sum -= payment.Tip
                s.Append("</tr>")
            End If
        Next

        ' The change row appears only for non-refund orders with a positive remainder.
        If Not mOrder.RefundNote AndAlso sum > 0 Then
            s.Append("<tr>")
            If hasCashBack Then
                s.Append(String.Format("<td>{0}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) + " (" +  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) + ")"))
            Else
                s.Append(String.Format("<td>{0}</td>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture)))
            End If
            s.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", sum.ToString("n", mCulture)))
        End If
        s.Append("</table>")

        ' A refund note with a positive remainder prints the amount owed and a signature line with
        ' today's date and the employee name. mReceiptText is then replaced with RefundNoteText,
        ' so the footer below prints the refund text instead.
        If mOrder.RefundNote AndAlso sum > 0 Then
            s.Append("<br>")
            s.Append(String.Format("<b>{0}: {1}</b>",  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture), sum.ToString("n", mCulture)))
            s.Append("<br>")
            s.Append("<br>")
            s.Append("<br>")
            s.Append("<hr>")
            s.Append(Date.Today.ToShortDateString() & ", " & Order.Employee.Name)
            s.Append("<br>")
            mReceiptText = ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, If(mOrder.InvoiceDate, Now))
        ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
            s.Append("<br>")
            s.Append("<br>")
            s.Append("<hr>")
            s.Append( My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) + " " +  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture))
            s.Append("<br>")
            s.Append("<br>")
            s.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) + " " +  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) + ":")
            s.Append("<br>")
        End If


        'Replace loyalty codes
        If Not mPayoutSignature AndAlso Not String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) AndAlso Not String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) Then
            ' Loyalty text is added only when the order has an external loyalty value and the
            ' setup has a loyalty template. Its codes are filled in by ReplaceLoyaltyCodes.
            Dim loyaltyText As String
            loyaltyText = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
            s.Append("<br>")
            s.Append(String.Format("<center>{0}</center>", loyaltyText.Trim.Replace(vbCrLf, "<br>")))
        End If

        ' Prints the receipt text chosen at the top, or the refund note text set just above.
        If Not mPayoutSignature AndAlso mReceiptText <> String.Empty Then
            s.Append("<br>")
            s.Append(String.Format("<center>{0}</center>", mReceiptText.Trim.Replace(vbCrLf, "<br>")))
        End If

        ' When both setup flags are on, the last two digits of the order ID are shown, so ID 10457
        ' prints "-= 57 =-". A one-digit ID prints as it is.
        If Not mPayoutSignature AndAlso (mSetup.PickingListWhenParked And mSetupPrinting.LastTwoOrderIdBold) Then
            s.Append("<br>")
            s.Append(String.Format("<center>-= {0} =-</center>", Right(mOrder.ID.ToString(), 2)))
        End If

        If Not mPayoutSignature AndAlso Order.RecieptText <> String.Empty Then
            s.Append("<br>")
            ' Control characters 12 and 14 are removed. CRLF is replaced before lone CR and LF, so
            ' each Windows line break becomes one br tag instead of two.
            s.Append(String.Format("<center>{0}</center>", Order.RecieptText.Replace(ChrW(12), String.Empty).Replace(ChrW(14), String.Empty).Trim.Replace(vbCrLf, "<br>").Replace(vbCr, "<br>").Replace(vbLf, "<br>")))
        End If

        ' Add CleanCash info
        If Not mPayoutSignature AndAlso SetupUI.GetUseCleanCash() Then
            ' With CleanCash in use, the POS id, receipt id, unit id and control code are printed
            ' from mPosId, mReceiptId, mUnitId and mControlCode. None of these fields is assigned
            ' in this method.
            s.Append("<br>")
            s.Append( My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) + ": " + mPosId)
            s.Append("<br>")
            s.Append( My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) + ": " + CStr(mReceiptId))
            s.Append("<br>")
            s.Append( My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) + ": " + mUnitId)
            s.Append("<br>")
            s.Append( My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ControlCode", mCulture) + ":")
            s.Append("<br>")
            s.Append(mControlCode)
            s.Append("<br>")
        End If

        ' The caller gets the accumulated fragment as it stands.
        Return s.ToString

    End Function


End Class
