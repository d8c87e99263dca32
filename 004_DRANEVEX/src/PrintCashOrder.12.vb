' Turns an order into an HTML receipt string, and resets the print counters when a print job
' starts. GetCashOrderReceiptHtml fills in missing setup objects and picks the title, copy flag
' and footer text from the order type. It then calls MakePrintLines to fill mLines and appends, in
' order, the header, the customer block, the order lines, the VAT section, the payments with tips
' and change, and the footer texts to one StringBuilder. The payment section keeps a running
' amount that starts at the negated order total, so its sign decides whether change, an amount
' owed or nothing is printed. mPrintDocument_BeginPrint zeroes the page, section, line, position
' and widest-amount fields before a print run starts.
Imports System.Text
Imports PELLANOR
Imports JSWC
Imports C1.C1Pdf
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.ComponentModel

Partial Public Class PrintCashOrder

  Partial Private Class OrderLinePrintInfo
    ''' <summary>
    ''' Per-line values the receipt prints; Discount and Vat are percentages, since they are
    ''' formatted with a percent sign.
    ''' </summary>
    Public Article As Article
    Public Count As Decimal
    Public Price As Decimal
    Public Description As String
    Public Discount As Decimal
    Public Amount As Decimal
    Public Info As String
    ''' <summary>
    ''' Enumerated for every printed line, so it must be a list (possibly empty), not Nothing.
    ''' </summary>
    Public SerialNumbers As SmartList(Of SerialNumber)
    Public Offer As Boolean
    Public Vat As Decimal
    ''' <summary>
    ''' Order-line key used to fetch the centralized gift card numbers for that line.
    ''' </summary>
    Public OlId As Integer
  End Class

#Region " Public functions"

  Public Function GetCashOrderReceiptHtml() As String
    If mSetup Is Nothing Then
      mSetup = New Setup
    End If
    If mSetupPrinting Is Nothing Then
      mSetupPrinting = New SetupPrinting
    End If
    ' Reset on every call, so the payout-signature branches further down use the value set here.
    mPayoutSignature = False

    ' Cash orders get a real receipt title and number, and the copy check; any other order type
    ' becomes a provisional receipt with a hard-coded Norwegian title.
    If mOrder.OrderType = OrderType.Cash Then
      mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))

      ' A negative order total means goods were returned, so the return-receipt title is used
      ' instead of the sales-receipt title.
      If mOrder.Amount < 0 Then
        mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
      Else
        mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
      End If

      mReceiptNo = SignatureLog.GetReceiptNo(mOrder)

      mNotValidAsReceipt = False
      mCopy = True
      ' The receipt counts as a copy if this log lookup for the order ID returns any entry; zero
      ' entries mean it has not been printed before.
      If Log.ReadLog(Nothing, Nothing, New Integer() {5}, 0, String.Empty, 0, 0, String.Empty, Nothing, CType(-1, OrderType), mOrder.ID, Nothing, Nothing).Count = 0 Then
        mCopy = False
      End If
    Else
      mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now())

      mName = "Foreløpig kvittering"
      mCopy = False
      mNotValidAsReceipt = True
    End If
    ' Must run before the discount scan below, which reads mLines.
    MakePrintLines()

    mExtraLine = mSetupPrinting.ExtraCashOrderLine
    ' With VAT shown, the one-row layout puts the VAT rate in the column the discount would use,
    ' so any discounted line forces the two-row layout to keep the discount visible.
    If Not mExtraLine Then
      If mSetupPrinting.SpecifyVatOnReceipt Then
        For Each oli As OrderLinePrintInfo In mLines
          If oli.Discount <> 0 Then
            mExtraLine = True
            Exit For
          End If
        Next
      End If
    End If

    Dim sb As New StringBuilder
    sb.Append(String.Format("<center><b>{0}</b></center>", mSetup.Name))
    If Not String.IsNullOrWhiteSpace(mSetup.Name2) Then
      sb.Append(String.Format("<center>{0}</center>", mSetup.Name2))
    End If
    sb.Append(String.Format("<center>{0}</center>", mSetup.MailingAddress + ", " + mSetup.MailingZip + " " + mSetup.MailingCity))
    sb.Append(String.Format("<center>{0}</center>", mSetup.CompanyNo))
    Dim phoneFax As String = String.Empty
    ' Builds "Phone: x Fax: y", or just one part, or leaves the row out when both numbers are
    ' empty.
    If mSetup.Telephone <> String.Empty Then phoneFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) + ": " + mSetup.Telephone
    If mSetup.Telefax <> String.Empty Then
      If phoneFax <> String.Empty Then
        phoneFax += " " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) + ": " + mSetup.Telefax
      Else
        phoneFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) + ": " + mSetup.Telefax
      End If
    End If
    If phoneFax <> String.Empty Then
      sb.Append(String.Format("<center>{0}</center>", phoneFax))
    End If
    sb.Append("<br>")

    If mPayoutSignature Then
      sb.Append("<center>Bekreftelse på utbetaling</center>")
    Else
      If mName <> String.Empty Then
        sb.Append(String.Format("<center>{0}</center>", mName))
      End If
    End If
    If mCopy Then
      sb.Append(String.Format("<center>{0}</center>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture)))
    End If
    If mNotValidAsReceipt Then
      sb.Append(String.Format("<center>{0}</center>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture)))
    End If
    ' Credit vouchers get an extra title line, plus the centralized credit note number when one is
    ' stored for this order.
    If Order.RefundNote Then
      sb.Append("<br>")
      sb.Append(String.Format("<center>{0}</center>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture)))
      Dim centralizedCreditNoteNo As String = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
      If Not String.IsNullOrEmpty(centralizedCreditNoteNo) Then
        sb.Append(String.Format("<center>{0}</center>", centralizedCreditNoteNo))
      End If
    End If
    sb.Append("<hr>")

    sb.Append("<table width='100%'><tr>")
    sb.Append(String.Format("<td>{0}</td>", mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g", mCulture)))
    sb.Append(String.Format("<td align='right'>{0}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) + ": " & mOrder.ID))
    sb.Append("</tr><tr>")
    sb.Append(String.Format("<td>{0}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) + ": " + mSetup.LicenceNo + "-" & mOrder.SelviFenGroup.ID))
    sb.Append(String.Format("<td align='right'>{0}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) + ": " & mReceiptNo))
    sb.Append("</tr><tr>")
    sb.Append(String.Format("<td colspan='2'>{0}:  {1} ({2})</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture), Order.Customer.Name, Order.Customer.CustomerNo))
    If mSetupPrinting.AddressOnReceipt Then
      ' Each address and phone row is added only when its trimmed text is non-empty, so blank
      ' customer fields leave no empty rows.
      If Order.Customer.MailingAddress.Trim <> String.Empty Then
        sb.Append("</tr><tr>")
        sb.Append(String.Format("<td colspan='2'>{0}</td>", Order.Customer.MailingAddress))
      End If
      If Order.Customer.MailingZip.Trim <> String.Empty OrElse Order.Customer.MailingCity.Trim <> String.Empty Then
        sb.Append("</tr><tr>")
        sb.Append(String.Format("<td colspan='2'>{0} {1}</td>", Order.Customer.MailingZip, Order.Customer.MailingCity))
      End If
      If Order.Customer.Telephone.Trim <> String.Empty OrElse Order.Customer.Phone.Trim <> String.Empty Then
        sb.Append("</tr><tr>")
        sb.Append(String.Format("<td colspan='2'>{0}: {1}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture), DivideByComma(Order.Customer.Telephone, Order.Customer.Phone)))
      End If
    End If
    sb.Append("</tr><tr>")
    sb.Append(String.Format("<td colspan='2'>{0}: {1}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture), Order.Employee.Name))
    If Order.Reference.Trim <> String.Empty Then
      sb.Append("</tr><tr>")
      sb.Append(String.Format("<td colspan='2'>{0}: {1}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture), Order.Reference))
    End If
    If Order.YourRef.Trim <> String.Empty Then
      sb.Append("</tr><tr>")
      sb.Append(String.Format("<td colspan='2'>{0}: {1}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture), Order.YourRef))
    End If
    sb.Append("</tr></table>")
    sb.Append("<hr>")

    ' Order info is skipped when the setup turns it off; line breaks become <br> so multi-line
    ' notes keep their shape.
    If mOrder.Info.Trim <> String.Empty AndAlso Not mSetupPrinting.NoCashOrderInfo Then
      sb.Append(String.Format("<p>{0}</p>", mOrder.Info.Trim.Replace(vbCrLf, "<br>")))
    End If

    ' Running balance for the payment section, starting at minus the order total. Example: a total
    ' of 187.50 gives -187.50; a cash payment of 200 brings it to 12.50, which is printed as
    ' change.
    Dim amount As Decimal = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)

    sb.Append("<table width='100%'>")

    For Each oli As OrderLinePrintInfo In mLines
      ' Articles hidden on invoices still appear when their amount is non-zero, so nothing that is
      ' charged drops off the receipt.
      If Not oli.Article.HideOnInvoice OrElse oli.Amount <> 0 Then
        sb.Append("<tr>")

        If mExtraLine Then
          ' Single-line mode clips long descriptions with an ellipsis; max-width:0 lets the cell
          ' shrink to what the narrow columns leave over.
          If mSetupPrinting.SingleLineReceipt Then
            sb.Append(String.Format("<td style='max-width:0;white-space:nowrap;overflow:hidden;text-overflow:ellipsis'>{0}</td>", oli.Description))
          Else
            sb.Append(String.Format("<td>{0}</td>", oli.Description))
          End If

          If mSetupPrinting.SpecifyVatOnReceipt Then
            ' VAT is formatted with "0'%'", so 25 prints as "25%".
            sb.Append(String.Format("<td style='width:1%'>{0}</td>", oli.Vat.ToString("0'%'", mCulture)))
          End If

          If oli.Offer Then
            sb.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>*{0}</td>", oli.Amount.ToString("n", mCulture)))
          Else
            sb.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", oli.Amount.ToString("n", mCulture)))
          End If

          sb.Append("</tr><tr>")
          ' Count uses "0.###", so 3 prints as "3" and 2.5 as "2.5" with the culture's decimal
          ' sign.
          sb.Append(String.Format("<td>({0} x {1}", oli.Count.ToString("0.###", mCulture), oli.Price.ToString("n", mCulture)))
          If oli.Offer Then sb.Append("*")
          ' The sign is flipped before formatting. Example: a discount of 10 prints as "-10%", and
          ' a discount of -5 as "+5%".
          If oli.Discount <> 0 Then sb.Append(" " & (-oli.Discount).ToString("+0.##'%';-0.##'%'", mCulture))
          sb.Append(")</td>")
          sb.Append("</tr>")

        Else
          sb.Append(String.Format("<td align='right' style='width:1%'>{0}</td>", oli.Count.ToString("0.###", mCulture)))

          If mSetupPrinting.SingleLineReceipt Then
            sb.Append(String.Format("<td style='max-width:0;white-space:nowrap;overflow:hidden;text-overflow:ellipsis'>{0}</td>", oli.Description))
          Else
            sb.Append(String.Format("<td>{0}</td>", oli.Description))
          End If

          ' In the one-row layout the third column shows the VAT rate when VAT is specified, else
          ' the negated discount, else stays empty so the columns still line up.
          If mSetupPrinting.SpecifyVatOnReceipt Then
            sb.Append(String.Format("<td style='width:1%'>{0}</td>", oli.Vat.ToString("0'%'", mCulture)))
          ElseIf oli.Discount <> 0 Then
            sb.Append(String.Format("<td style='width:1%'>{0}</td>", (-oli.Discount).ToString("0.##'%'", mCulture)))
          Else
            sb.Append("<td style='width:1%'></td>")
          End If

          If oli.Offer Then
            sb.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>*{0}</td>", oli.Amount.ToString("n", mCulture)))
          Else
            sb.Append(String.Format("<td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", oli.Amount.ToString("n", mCulture)))
          End If
          sb.Append("</tr>")
        End If

        If mSetupPrinting.SpecifyOfferPrice Then
          ' The former price row is printed only for offer lines whose article was last updated
          ' before the invoice date; it formats the sales price with the current thread culture,
          ' not mCulture.
          If oli.Offer AndAlso oli.Article.LastUpdate < mOrder.InvoiceDate Then
            sb.AppendLine(String.Format("<tr><td colspan='2'>Før {0} ({1})</td></tr>", oli.Article.SalesPrice.ToString("n"), oli.Article.OfferAsDiscountPercent.ToString("0,#\%")))
          End If
        End If

        If mSetupPrinting.LineWithArticleNo Then
          sb.Append(String.Format("<tr><td colspan='2'>{0}</td></tr>", oli.Article.ArticleNo))
        End If

        For Each snr As SerialNumber In oli.SerialNumbers
          sb.Append(String.Format("<tr><td colspan='2'>{0}</td></tr>", snr.SerialNumber))
        Next

        ' Lines for the centralized gift card article list every card number stored for that order
        ' line.
        If oli.Article.ID = mSetup.CentralizedGiftCardId Then
          Dim cardNos As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, oli.OlId)
          For Each cardNo As String In cardNos
            sb.Append(String.Format("<tr><td colspan='2'>{0}</td></tr>", cardNo))
          Next
        End If

        If oli.Info <> String.Empty Then
          ' Trailing CR and LF characters are trimmed first so the line info does not end in empty
          ' <br> breaks.
          sb.Append(String.Format("<tr><td colspan='2'>{0}</td></tr>", oli.Info.TrimEnd(vbCrLf.ToCharArray).Replace(vbCrLf, "<br>")))
        End If

      End If
    Next

    sb.Append("</table>")

    Dim oVats As List(Of VatSpecification) = mOrder.VatSpecification
    Dim oNotDeductible As VatSpecification

    Dim ss As String

    sb.Append("<hr>")
    sb.Append("<table width='100%'>")
    ' Net layout: net total on top, VAT rows, then the gross total; otherwise the gross total
    ' comes first, followed by a rate/base/VAT/total table.
    If mSetupPrinting.NetReceipt Then
      oNotDeductible = VatSpecification.GetNotDecuctable(oVats)
      If oNotDeductible IsNot Nothing Then
        ' When a non-deductible VAT entry exists, its VAT is added to the net amount shown in the
        ' top row.
        sb.Append(String.Format("<tr><td>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>",
                                If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing),
                                (mOrder.NetAmount + oNotDeductible.Vat).ToString("n", mCulture)))
      Else
        sb.Append(String.Format("<tr><td>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>",
                                If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing),
                                mOrder.NetAmount.ToString("n", mCulture)))
      End If
      ' The total string puts the local currency symbol before or after the amount, or leaves it
      ' out, as RegionalInfo says; the other branch builds it the same way.
      ss = String.Empty
      Select Case RegionalInfo.LocalCurrencyPlacement
        Case RegionalInfo.CurrencyPlacementEnum.NotVisible
          ss = mOrder.Amount.ToString("n", mCulture)
        Case RegionalInfo.CurrencyPlacementEnum.Back
          ss = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
        Case RegionalInfo.CurrencyPlacementEnum.Front
          ss = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
      End Select
      ' With one VAT entry its base is not printed, since it equals the net row; with several
      ' entries each Normal row shows its base in parentheses.
      If oVats.Count = 1 Then
        If oVats(0).VatType = VatTypeEnum.Normal Then
          sb.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>",
                                  oVats(0).Percentage.ToString("0.#", mCulture) + "% " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture),
                                  oVats(0).Vat.ToString("n", mCulture)))
        Else 'if NotDeductible
          ' A non-deductible entry is printed with a VAT of 0.
          sb.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>",
                                  My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture),
                                  0.ToString("n", mCulture)))
        End If
      Else
        For Each oVat In oVats
          If oVat.VatType = VatTypeEnum.Normal Then
            sb.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>",
                                    oVat.Percentage.ToString("0.#", mCulture) + "% " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) + " (" + oVat.Base.ToString("n", mCulture) + ")",
                                    oVat.Vat.ToString("n", mCulture)))
          Else 'if NotDeductible
            sb.Append(String.Format("<tr><td align='right'>{0}</td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'>{1}</td></tr>",
                                    My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) + " (" + oVat.Amount.ToString("n", mCulture) + ")",
                                    0.ToString("n", mCulture)))
          End If
        Next
      End If
      sb.Append(String.Format("<tr><td align='right'><b>{0}</b></td><td style='width:1%;text-align:right;padding-left:1ch;white-space:nowrap'><b>{1}</b></td></tr>",
                              My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture),
                              ss))
    Else
      ss = String.Empty
      Select Case RegionalInfo.LocalCurrencyPlacement
        Case RegionalInfo.CurrencyPlacementEnum.NotVisible
          ss = mOrder.Amount.ToString("n", mCulture)
        Case RegionalInfo.CurrencyPlacementEnum.Back
          ss = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
        Case RegionalInfo.CurrencyPlacementEnum.Front
          ss = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
      End Select

      sb.Append(String.Format("<tr><td>{0}</td><td style='text-align:right;padding-left:1ch;white-space:nowrap'><b>{1}</b></td></tr>",
                              If(mOfferPriceMarked, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), Nothing),
                              ss))

      sb.Append("<tr><td align='center' colspan='2'>")
      sb.Append("<table>")
      ' The column headers Sats, Grunnlag and Totalt are hard-coded Norwegian; only the VAT header
      ' comes from resources.
      sb.Append(String.Format("<tr><td align='right'>Sats</td><td align='right'>Grunnlag</td><td align='right'>{0}</td><td align='right'>Totalt</td></tr>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture)))
      For Each oSpec In oVats
        sb.Append("<tr>")
        If oSpec.VatType = VatTypeEnum.Normal Then
          sb.Append(String.Format("<td style='text-align:right;white-space:nowrap'>{0}</td>", oSpec.Percentage.ToString("0.#\%", mCulture)))
          sb.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", oSpec.Base.ToString("n", mCulture)))
          sb.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", oSpec.Vat.ToString("n", mCulture)))
        Else
          ' A non-deductible row spans the rate, base and VAT columns with its label and only
          ' fills the total column.
          sb.Append(String.Format("<td colspan='3'>{0}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture)))
        End If
        sb.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", oSpec.Amount.ToString("n", mCulture)))
        sb.Append("</tr>")
      Next
      sb.Append("</table>")
      sb.Append("</td>")
    End If
    sb.Append("</table>")
    sb.Append("<br>")
    sb.Append("<table align='center'>")
    Dim hasCashPayment As Boolean = False
    If mOrder.CashPayments.Count > 0 Then
      ' Sorts Me.Order.CashPayments in place, descending by payment type; the loop then reads
      ' mOrder.CashPayments and prints in that order.
      Me.Order.CashPayments.ApplySort(TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), ListSortDirection.Descending)
      For Each cp As CashPayment In mOrder.CashPayments
        sb.Append("<tr>")
        ' The cash-machine flag is set even when that payment's amount is zero, which still
        ' changes the change label below.
        If cp.CashPaymentType = CashPayment.CashPaymentTypeEnum.CashMachine Then hasCashPayment = True
        ' Zero-amount payments are neither printed nor added, though their row tags are still
        ' emitted.
        If cp.Amount <> 0 Then
          sb.Append(String.Format("<td>{0}</td>", cp.GetLocalizedName(mCulture)))
          sb.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", cp.Amount.ToString("n", mCulture)))
          amount += cp.Amount
        End If
        sb.Append("</tr>")
      Next
    End If

    If amount > 0 Then
      ' A rule is drawn when payments exceed the total, before tips are taken off.
      sb.Append("<tr><td colspan='2'><hr></td>")
    End If

    For Each cp As CashPayment In mOrder.CashPayments
      If cp.Tip <> 0 Then
        sb.Append("<tr>")
        sb.Append(String.Format("<td>{0}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture)))
        sb.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", cp.Tip.ToString("n", mCulture)))
        ' Tips come out of the balance. Example: total 187.50 paid with 197.50 including a tip of
        ' 10 gives 10 - 10 = 0, so no change row follows.
        amount -= cp.Tip
        sb.Append("</tr>")
      End If
    Next

    ' Change is printed only for a positive balance on an order that is not a refund note; a zero
    ' or negative balance prints nothing here.
    If Not mOrder.RefundNote AndAlso amount > 0 Then
      sb.Append("<tr>")
      If hasCashPayment Then
        sb.Append(String.Format("<td>{0}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) + " (" + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) + ")"))
      Else
        sb.Append(String.Format("<td>{0}</td>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture)))
      End If
      sb.Append(String.Format("<td style='text-align:right;padding-left:1ch;white-space:nowrap'>{0}</td>", amount.ToString("n", mCulture)))
    End If
    sb.Append("</table>")

    ' On a refund note a positive balance is owed to the customer, so it prints the amount owed, a
    ' date and employee signature line, and swaps the footer text for the refund-note text. This
    ' has to happen before the footer block below prints mReceiptText.
    If mOrder.RefundNote AndAlso amount > 0 Then
      sb.Append("<br>")
      sb.Append(String.Format("<b>{0}: {1}</b>", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture), amount.ToString("n", mCulture)))
      sb.Append("<br>")
      sb.Append("<br>")
      sb.Append("<br>")
      sb.Append("<hr>")
      sb.Append(Date.Today.ToShortDateString + ", " + Me.Order.Employee.Name)
      sb.Append("<br>")
      mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
    Else
      ' A negative total with the payout flag set adds signature and phone lines for the customer.
      If mOrder.Amount < 0 AndAlso mPayoutSignature Then
        sb.Append("<br>")
        sb.Append("<br>")
        sb.Append("<hr>")
        sb.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) + " " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture))
        sb.Append("<br>")
        sb.Append("<br>")
        sb.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) + " " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) + ":")
        sb.Append("<br>")
      End If
    End If

    If Not mPayoutSignature Then
      If Not String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) AndAlso Not String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) Then
        ' The loyalty text is printed only when the order has an external loyalty value and the
        ' setup defines a text for it; codes in it are replaced first.
        Dim s As String = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
        sb.Append("<br>")
        sb.Append(String.Format("<center>{0}</center>", s.Trim.Replace(vbCrLf, "<br>")))
      End If
    End If

    If Not mPayoutSignature Then
      If mReceiptText <> String.Empty Then
        sb.Append("<br>")
        sb.Append(String.Format("<center>{0}</center>", mReceiptText.Trim.Replace(vbCrLf, "<br>")))
      End If
    End If

    'jeśli mod post i w konfgu flaga że ostatnie dw orderid mają być pogrubione i wyśrodkowane
    If Not mPayoutSignature Then
      If mSetup.PickingListWhenParked And mSetupPrinting.LastTwoOrderIdBold Then
        sb.Append("<br>")
        ' Right of the ID string prints its last two digits: ID 1234 gives "-= 34 =-", while ID 7
        ' gives "-= 7 =-".
        sb.Append(String.Format("<center>-= {0} =-</center>", Right(mOrder.ID.ToString, 2)))
      End If
    End If

    If Not mPayoutSignature Then
      If Me.Order.RecieptText <> String.Empty Then
        sb.Append("<br>")
        ' Two control characters are removed, then CRLF, CR and LF are each turned into <br>. CRLF
        ' is handled first so it yields one break, not two.
        sb.Append(String.Format("<center>{0}</center>", Me.Order.RecieptText.Replace(Chr(12), String.Empty).Replace(Chr(14), String.Empty).Trim.Replace(vbCrLf, "<br>").Replace(vbCr, "<br>").Replace(vbLf, "<br>")))
      End If
    End If

    If Not mPayoutSignature Then
      ' With the clean-cash setting on, the receipt ends with POS, receipt and unit identifiers.
      If SetupUI.GetUseCleanCash Then
        sb.Append("<br>")
        sb.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) + ": " + mPosId)
        sb.Append("<br>")
        sb.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) + ": " & mReceiptId)
        sb.Append("<br>")
        sb.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) + ": " + mUnitId)
        sb.Append("<br>")
      End If
    End If

    Return sb.ToString
  End Function
#End Region


  Private Sub mPrintDocument_BeginPrint(sender As Object, e As PrintEventArgs) Handles mPrintDocument.BeginPrint
    ' Zeroing these at the start of each print run makes a reprint restart from the first page and
    ' position instead of continuing from the previous run.
    mPageCount = 0
    mCurrentSection = 0
    mCurrentLine = 0
    mCurrentPos = 0
    mCurrentPosCounter = 0
    mWidestAmount = 0

  End Sub

End Class
