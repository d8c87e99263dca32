' Renders invoices through a PrintDocument whose PrintPage handlers print one page per call. Each
' giro or no-giro page handler measures the order-line columns on the first page of a job, prints
' a header, fills order lines down to a bottom limit, and prints its footer only after every line
' has fit. The handlers set HasMorePages when the lines or the footer text run out of room. All of
' them share the counters, totals, VAT breakdown, fonts and column positions held in fields, and
' BeginPrint resets these and forces A4 portrait before the first page. A separate message handler
' draws a single cover page with a logo, the customer address, an optional postal barcode, the
' message text and a company footer.
Imports PELLANOR 'Used for Code128 barcode
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Globalization
Partial Public Class PrintInvoice

    ''' <summary>
    ''' mPrintDocument_PrintPage is the event handler for the recurring event PrintPage for printing a page containing a message, one or more orders and a giro.
    ''' </summary>
    ''' <param name="sender">Standard placeholder argument</param>
    ''' <param name="e">Instance of PrintPageEventArgs that we use for printing</param>
    Private Sub mPrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' In print preview the graphics origin is the physical page corner, while on a printer it
        ' is the corner of the printable area. Shifting by the hard margins makes the preview
        ' place everything where the printer would.
        Dim DocumentSender As System.Drawing.Printing.PrintDocument = CType(sender, Drawing.Printing.PrintDocument)
        If DocumentSender.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        Dim LastTextY As Integer
        Dim RightMargin As Single = e.MarginBounds.Width
        mPageCount += 1
        mPrintFoldingMark(e, DocumentSender.OriginAtMargins)

        ' BeginPrint zeroes the widths, so the columns are measured once on the first page of each
        ' job and then reused on every later page.
        If mArticleNoWidth = 0 Then CalculateColumnWidths(mOrders, e, mCulture, RightMargin)

        LastTextY = mPrintHeader(e, RightMargin, mCulture)

        ' 590 is the bottom limit for order lines on giro pages, and it equals VerticalMargin
        ' (1164 - 574) in mPrintFooterWithGiro. Order lines therefore never run into the area
        ' reserved for the totals and the giro.
        e.HasMorePages = mPrintOrderLines(LastTextY, RightMargin, 590, e, mCulture) 'Print the orderlines until out of space or there is no more orderlines.
        ' The footer is attempted only after all lines are printed. If the footer returns True
        ' because its invoice text does not fit, another page is requested and this same handler
        ' runs again.
        If e.HasMorePages = False Then e.HasMorePages = mPrintFooterWithGiro(e, LastTextY, RightMargin, mCulture)

    End Sub

    ''' <summary>
    ''' Prints the part of the invoice containing the payment giro
    ''' It is done in two steps:
    '''   Print the Giro form with codeline.
    '''   Print the address part and print it OCR printable
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="LastTextY"></param>
    ''' <param name="RightMargin"></param>
    ''' <param name="Culture"></param> 
    ''' <returns>Print status, true if there is not enough space for the bottom part of the invoice on the page</returns>
    ''' <remarks>Printed Giro specifics:
    ''' Dimensions for giro:
    '''   Height : 104mm ~ 11,4cm ~ 1146
    '''   Width  : 65mm ~ 6.5 cm ~ 716
    ''' Giro: A Giroform intended for both manual payment and OCR reading
    ''' iGiro: Both invoce and OCR line is printed on the same form, the giro is intended for both manual and OCR reading
    ''' iGiro2: Both invoce and OCR line is printed on the same form, the giro is intended for OCR reading combined with GiroNord
    ''' iGiro3: Both invoce and OCR line is printed on the same form, the giro is intended for OCR reading combined with GiroNord
    ''' </remarks>
    Private Function mPrintFooterWithGiro(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal LastTextY As Integer, ByVal RightMargin As Single, ByVal Culture As CultureInfo) As Boolean
        'Draw the giro form
        Const VerticalMargin As Integer = 1164 - 574
        ' VerticalMargin is 590. The invoice text is drawn so that its bottom edge sits on that
        ' line, and the totals block starts 10 units below it.
        Dim BodyLastY As Integer
        Dim VatSpec As VatSpecification
        ' For factoring orders the general invoice text comes first, followed by a newline, when
        ' AddInvoiceText is set. The factoring text is then appended, so either part may be empty.
        If mOrders(0).Factoring Then
            Dim FactoringInvoiceText As String = String.Empty
            If mSetupFactoring.AddInvoiceText And mSetupPrinting.InvoiceText <> String.Empty Then FactoringInvoiceText = mSetupPrinting.InvoiceText & vbNewLine
            FactoringInvoiceText &= mSetupFactoring.InvoiceText
            If FactoringInvoiceText <> String.Empty Then 'Print the invoice text in the bottom if one exist
                Dim InvoiceTextSize As SizeF = e.Graphics.MeasureString(FactoringInvoiceText, BldFont, RightMargin)
                ' The fit check runs before anything is drawn on this page. A True return
                ' therefore leaves the whole footer for the next page.
                If LastTextY + InvoiceTextSize.Height > VerticalMargin Then Return True 'Not enough height for the final text, so return True
                ' The text is centred horizontally by offsetting it half of the spare width,
                ' (RightMargin - width) / 2.
                e.Graphics.DrawString(FactoringInvoiceText, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - InvoiceTextSize.Width) / 2, VerticalMargin - InvoiceTextSize.Height), InvoiceTextSize))
            End If
        Else
            If mSetupPrinting.InvoiceText <> String.Empty Then 'Print the invoice text in the bottom if one exist
                Dim InvoiceTextSize As SizeF = e.Graphics.MeasureString(mSetupPrinting.InvoiceText, BldFont, RightMargin)
                If LastTextY + InvoiceTextSize.Height > VerticalMargin Then Return True 'Not enough height for the final text, so return True
                e.Graphics.DrawString(mSetupPrinting.InvoiceText, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - InvoiceTextSize.Width) / 2, VerticalMargin - InvoiceTextSize.Height), InvoiceTextSize))
            End If
        End If
        BodyLastY = VerticalMargin + 10

        'Draw the header for the total order amount
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), LrgFont, Brushes.Black, RightMargin - 220, BodyLastY)
        ' When a non-deductible VAT entry exists, its VAT is moved from the VAT line into the Sum
        ' line. With net 100 and a non-deductible VAT of 25, Sum shows 125 and VAT shows
        ' mVatAmount - 25, so the two lines still add up to mNetAmount + mVatAmount.
        VatSpec = VatSpecification.GetNotDecuctable(mVatSpecification.Values)
        If VatSpec Is Nothing Then
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, BodyLastY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        Else
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + VatSpec.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, BodyLastY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        End If
        ' Labels sit at RightMargin - 220. Amounts are right-aligned in a box 110 wide starting at
        ' RightMargin - 150, which leaves the last 40 units for the currency code.
        BodyLastY += LrgFont.GetHeight(e.Graphics)
        'Draw the Vat if only one is it shows the VAT rate otherwise it shows the text Vat
        If mVatSpecification.Count = 1 Then
            ' A single normal rate is shown with at most one decimal, so 25 prints as "25%" and
            ' 12.5 prints as "12.5%".
            If mVatSpecification.Values(0).VatType = VatTypeEnum.Normal Then
                e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, BodyLastY)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), LrgFont, Brushes.Black, RightMargin - 220, BodyLastY)
            End If
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, BodyLastY)
        End If
        If VatSpec Is Nothing Then
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, BodyLastY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        Else
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - VatSpec.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, BodyLastY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        End If

        BodyLastY += LrgFont.GetHeight(e.Graphics)

        'Print the Line for the totals.
        e.Graphics.DrawLine(Pens.Black, RightMargin - 220, BodyLastY, RightMargin - 40, BodyLastY)
        ' The extra unit keeps the total from touching the rule drawn just above it.
        BodyLastY += 1 'Covering newline

        'Print the total amount
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), LrgBldFont, Brushes.Black, RightMargin - 220, BodyLastY)
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), LrgBldFont, Brushes.Black, New RectangleF(RightMargin - 150, BodyLastY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        ' An exchange rate of zero is treated as the local currency. Its ISO code is printed only
        ' when LocalCurrencyPlacement is positive, whereas a foreign order always shows its own
        ' code.
        If mOrders(0).ExchangeRate = 0 Then
            If RegionalInfo.LocalCurrencyPlacement > 0 Then e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, BodyLastY)
        Else
            e.Graphics.DrawString(mOrders(0).CurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, BodyLastY)
        End If
        ' With several VAT entries, each one is printed at x = 280 as "rate VAT (base) vat". The
        ' first entry sits on the total line and each later entry goes one StdFont line higher, so
        ' the list grows upward. Non-deductible entries show 0 as their VAT.
        If mVatSpecification.Count > 1 Then
            For Each VSpec As VatSpecification In mVatSpecification.Values
                If VSpec.VatType = VatTypeEnum.Normal Then
                    e.Graphics.DrawString(VSpec.Percentage.ToString("0.#'%' ", Culture) & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) & " (" & mOrders(0).GetCurrencyValue(VSpec.Amount).ToString("n", Culture) & ") " & mOrders(0).GetCurrencyValue(VSpec.Vat).ToString("n", Culture), StdFont, Brushes.Black, 280, BodyLastY)
                Else
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) & " (" & mOrders(0).GetCurrencyValue(VSpec.Amount).ToString("n", Culture) & ") " & CDec(0).ToString("n", Culture), StdFont, Brushes.Black, 280, BodyLastY)
                End If
                BodyLastY = CInt(BodyLastY - StdFont.GetHeight(e.Graphics))
            Next VSpec
        End If

        'Print the first part of the giro form
        If mOrders(0).Factoring Then
            ' From here on the giro is drawn at fixed page positions rather than positions
            ' relative to the body. The bank account comes from the factoring setup when the order
            ' is factored.
            e.Graphics.DrawString(mSetupFactoring.BankAccount, StdFont, Brushes.Black, 20, 690)
        Else
            e.Graphics.DrawString(mSetup.BankAccount, StdFont, Brushes.Black, 20, 690)
        End If

        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), StdFont, Brushes.Black, 330, 700)

        ' The order must carry a due date here, because .Value on an empty Nullable throws.
        e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), StdFont, Brushes.Black, 630, 745)
        e.Graphics.DrawString("Kundenr " & mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 20, 785)

        ' The payer and payee blocks both start at y = 880, the payer at x = 20 and the payee at x
        ' = 410, and each advances by one StdFont line per printed row.
        BodyLastY = 880
        'Print the customers mailing address
        e.Graphics.DrawString(mOrders(0).GetCustomer.Name, StdFont, Brushes.Black, 20, BodyLastY)
        BodyLastY += StdFont.GetHeight(e.Graphics)
        ' The contact line appears only when the customer wants it on invoices and has a contact
        ' name. Both optional rows push the zip and city line down.
        If mOrders(0).GetCustomer.ContactOnInvoice = True AndAlso mOrders(0).GetCustomer.Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer.Contact, StdFont, Brushes.Black, 20, BodyLastY)
            BodyLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress, StdFont, Brushes.Black, 20, BodyLastY)
        BodyLastY += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress2, StdFont, Brushes.Black, 20, BodyLastY)
            BodyLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingZip & "  " & mOrders(0).GetCustomer.MailingCity, StdFont, Brushes.Black, 20, BodyLastY)

        'Print the payee address
        BodyLastY = 880
        e.Graphics.DrawString(mSetup.Name, StdFont, Brushes.Black, 410, BodyLastY)
        BodyLastY += StdFont.GetHeight(e.Graphics)
        ' A factored invoice names the company and then the factoring party's name, address and
        ' city. Otherwise the company's own mailing address is used.
        If mOrders(0).Factoring Then
            e.Graphics.DrawString("Co/" & mSetupFactoring.Name, StdFont, Brushes.Black, 410, BodyLastY)
            BodyLastY += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetupFactoring.Address, StdFont, Brushes.Black, 410, BodyLastY)
            BodyLastY += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetupFactoring.City, StdFont, Brushes.Black, 410, BodyLastY)
        Else
            e.Graphics.DrawString(mSetup.MailingAddress, StdFont, Brushes.Black, 410, BodyLastY)
            BodyLastY += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetup.MailingZip & "  " & mSetup.MailingCity, StdFont, Brushes.Black, 410, BodyLastY)
        End If

        ' The reference and its amount check digit are printed on the OCR line at y = 1030 only
        ' when the order has a KidCode. The reference is right-aligned in a box that ends at x =
        ' 260.
        If mOrders(0).KidCode <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).KidCode, OcrFont, Brushes.Black, New RectangleF(-50, 1030, 310, StdFont.GetHeight(e.Graphics)), Right)

            'Print the check digit for the amount
            If mSetupPrinting.OCRMod11 Then
                ' The check digit is computed over the absolute amount as whole units followed by
                ' a two-digit fraction. For 1234.50 the input is "123450", and for -12.30 it is
                ' "1230". OCRMod11 selects which of the two digit routines is used.
                e.Graphics.DrawString(CheckDigit11(Math.Abs(Fix(mAmount)) & Format(Math.Abs(mAmount - Fix(mAmount)) * 100, "00")), OcrFont, Brushes.Black, 420, 1030)
            Else
                e.Graphics.DrawString(CheckDigit10(Math.Abs(Fix(mAmount)) & Format(Math.Abs(mAmount - Fix(mAmount)) * 100, "00")), OcrFont, Brushes.Black, 420, 1030)
            End If
        End If

        'Print the invoice number and amount in the codeline at the bottom
        Dim Amount As String = mOrders(0).GetCurrencyValue(mAmount).ToString("0.00")
        ' A negative total labels the giro as a credit note instead of an invoice.
        If mAmount < 0 Then
            e.Graphics.DrawString("Kreditnota " & mOrders(0).InvoiceNo, StdFont, Brushes.Black, 20, 760)
        Else
            e.Graphics.DrawString("Fakturanr " & mOrders(0).InvoiceNo, StdFont, Brushes.Black, 20, 760)
        End If

        e.Graphics.DrawString(Microsoft.VisualBasic.Left(Amount, Amount.Length - 3), OcrFont, Brushes.Black, New RectangleF(260, 1030, 100, StdFont.GetHeight(e.Graphics)), Right)
        e.Graphics.DrawString(Microsoft.VisualBasic.Right(Amount, 2), OcrFont, Brushes.Black, 375, 1030)

        'Print the bank account at the bottom-middle of the giro
        If mOrders(0).Factoring Then
            e.Graphics.DrawString(mSetupFactoring.BankAccount, OcrFont, Brushes.Black, 460, 1030)
        Else
            e.Graphics.DrawString(mSetup.BankAccount, OcrFont, Brushes.Black, 460, 1030)
        End If
        ' Returning False signals that the footer fit and the invoice is complete.
        Return False
    End Function

    ''' <summary>
    ''' Standard pageprintevent for invoices without giro
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mPrintDocument_PrintPageNoGiro(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' This handler follows the same page flow as the giro handler. The differences are that
        ' order lines may use the full margin height and the footer is the no-giro variant.
        Dim DocumentSender As System.Drawing.Printing.PrintDocument = CType(sender, Drawing.Printing.PrintDocument)
        If DocumentSender.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        Dim LastTextY As Integer
        Dim RightMargin As Single = e.MarginBounds.Width
        mPageCount += 1
        mPrintFoldingMark(e, DocumentSender.OriginAtMargins)

        If mArticleNoWidth = 0 Then CalculateColumnWidths(mOrders, e, mCulture, RightMargin)
        LastTextY = mPrintHeader(e, RightMargin, mCulture)
        e.HasMorePages = mPrintOrderLines(LastTextY, RightMargin, e.MarginBounds.Height, e, mCulture)
        If e.HasMorePages = False Then e.HasMorePages = mPrintFooterNoGiro(e, LastTextY, RightMargin, mCulture)
    End Sub

    ''' <summary>
    ''' Standard pageprintevent for invoices without giro
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mPrintDocument_PrintPageNoGiro2(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' This variant lets mPrintHeader2 define a box. Order lines start at the box top and stop
        ' at the box bottom, and the footer is placed against that same bottom.
        Dim DocumentSender As System.Drawing.Printing.PrintDocument = CType(sender, Drawing.Printing.PrintDocument)
        If DocumentSender.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        Dim LastTextY As Integer
        Dim RightMargin As Integer = e.MarginBounds.Width
        mPageCount += 1
        mPrintFoldingMark(e, DocumentSender.OriginAtMargins)

        If mArticleNoWidth = 0 Then CalculateColumnWidths(mOrders, e, mCulture, RightMargin)

        Dim BoxArea As Rectangle
        BoxArea = mPrintHeader2(e, RightMargin, mCulture)
        LastTextY = BoxArea.Top
        e.HasMorePages = mPrintOrderLines(LastTextY, RightMargin, BoxArea.Bottom, e, mCulture)
        If e.HasMorePages = False Then e.HasMorePages = mPrintFooterNoGiro2(e, LastTextY, BoxArea.Bottom, RightMargin, mCulture)
    End Sub

    ''' <summary>
    ''' Draws a single cover page and never sets HasMorePages. It relies on fields such as mOrders,
    ''' mAmount and mMessage being filled before printing starts.
    ''' </summary>
    Private Sub mPrintDocument_PrintMessage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim Culture As CultureInfo = mCulture

        Dim RightMargin As Single = e.MarginBounds.Width
        Dim BodyLastY As Integer = 0
        Dim MaxLogoHeight As Integer = 80
        ' The order template's logo takes precedence over the company logo. The variable holds an
        ' image despite its name.
        Dim OrderTemplate = mSetup.Logo
        If mOrders(0).OrderTemplate.Logo IsNot Nothing Then OrderTemplate = mOrders(0).OrderTemplate.Logo

        If OrderTemplate IsNot Nothing Then
            ' The logo is scaled to a height of 80 and keeps its aspect ratio. If that makes it
            ' wider than 260, the width is capped and the height recomputed, so a 600x100 logo
            ' becomes 260 by about 43.
            Dim ThumbWidth As Integer = (MaxLogoHeight * OrderTemplate.Width / OrderTemplate.Height)
            If ThumbWidth > 260 Then
                ThumbWidth = 260
                MaxLogoHeight = (ThumbWidth * OrderTemplate.Height / OrderTemplate.Width)
            End If

            Dim X As Integer = 0

            e.Graphics.DrawImage(OrderTemplate, New RectangleF(X, BodyLastY, ThumbWidth, MaxLogoHeight))
        End If

        BodyLastY = 60

        BodyLastY = 0

        If mAmount < 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AttachmentFor", Culture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", Culture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, BodyLastY)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AttachmentFor", Culture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", Culture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, BodyLastY)
        End If

        BodyLastY += LrgFont.GetHeight(e.Graphics)

        ' The date is spelled out with the culture's month name.
        e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d. MMMM yyyy", Culture), StdFont, Brushes.Black, 500, BodyLastY)

        ' Places the customer number so that its line ends at y = 117, with the optional barcode
        ' and the address following below.
        BodyLastY = 117 - StdFont.GetHeight(e.Graphics)

        e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 19, BodyLastY)

        BodyLastY += StdFont.GetHeight(e.Graphics)

        ' The postal barcode block appears only when a subscription number is configured, and it
        ' shifts the address down by 32. The barcode data is "2", the subscription number padded
        ' to four digits, the service level, "0" and the customer number, so 12, 3 and "4711" give
        ' "20012304711".
        If mSetupPrinting.EASubscriptionNo > 0 Then
            ' The mark is drawn about 59 by 31.5 page units.
            e.Graphics.DrawImage(My.Resources.EA, 19, BodyLastY, CSng(2.0833333 * 28.346457), CSng(1.1111111 * 28.346457))
            ' On custom resolutions that are not multiples of 100, the barcode is generated with
            ' bars Scale pixels wide and given the device DPI. Its position is multiplied by
            ' Scale*100/DPI, which equals 1 at 300 or 600 DPI. At 360 DPI, Scale rounds to 4 and
            ' the x offset becomes about 94.4.
            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                Dim Scale As Integer = (e.Graphics.DpiX / 100)
                Dim CodeBarBmp As Bitmap = Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CInt(mSetupPrinting.EAServiceLevel) & "0" & mOrders(0).Customer.CustomerNo, 31, Scale, False, False)
                CodeBarBmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                e.Graphics.DrawImage(CodeBarBmp, New PointF(100 / e.Graphics.DpiX * 85 * Scale, 100 / e.Graphics.DpiY * (BodyLastY + 9) * Scale))
            Else
                e.Graphics.DrawImage(Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CInt(mSetupPrinting.EAServiceLevel) & "0" & mOrders(0).Customer.CustomerNo, 31, 1, False, False), 85, BodyLastY + 9)
            End If
            BodyLastY += 32
        End If

        'Print the customers mailing address
        e.Graphics.DrawString(mOrders(0).GetCustomer.Name, StdFont, Brushes.Black, 19, BodyLastY)

        BodyLastY += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.ContactOnInvoice = True AndAlso mOrders(0).GetCustomer.Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer.Contact, StdFont, Brushes.Black, 19, BodyLastY)
            BodyLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress, StdFont, Brushes.Black, 19, BodyLastY)
        BodyLastY += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress2, StdFont, Brushes.Black, 19, BodyLastY)
            BodyLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingZip & "  " & mOrders(0).GetCustomer.MailingCity, StdFont, Brushes.Black, 19, BodyLastY)
        BodyLastY += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingCountry.Name, StdFont, Brushes.Black, 19, BodyLastY)

        ' The message banner starts at the fixed y = 250, which is below the address block in
        ' normal layouts. It has rules above and below and a beige band one large-font line high.
        BodyLastY = 250
        e.Graphics.DrawLine(Pens.Black, 0, BodyLastY, RightMargin, BodyLastY)
        BodyLastY += 1 'Covering newline
        e.Graphics.FillRectangle(Brushes.Beige, 0, BodyLastY, RightMargin, LrgFont.Height)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceMessage", Culture), StdFont, Brushes.Black, New RectangleF(0, BodyLastY, RightMargin, LrgFont.Height), Center)

        BodyLastY += LrgFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, 0, BodyLastY, RightMargin, BodyLastY)

        BodyLastY += 10

        'Print the message and setup info
        Dim MessageMaxY As Integer = e.PageSettings.PrintableArea.Bottom
        If MessageMaxY > e.PageBounds.Bottom - e.MarginBounds.Top - 20 Then MessageMaxY = e.PageBounds.Bottom - e.MarginBounds.Top - 20
        MessageMaxY -= FrmBldFont.GetHeight(e.Graphics) + FrmFont.GetHeight(e.Graphics) * 2
        Dim SetupY As Integer = MessageMaxY
        e.Graphics.DrawLine(Pens.Black, 0, SetupY, e.MarginBounds.Width, SetupY)
        e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, SetupY, RightMargin, FrmBldFont.GetHeight(e.Graphics)), Center)
        SetupY += FrmBldFont.GetHeight(e.Graphics)

        Dim SetupInformation As String = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
        If mSetup.VisitingAddress <> String.Empty Then SetupInformation &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", Culture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
        If mSetup.Telephone <> String.Empty Then SetupInformation &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture) & ": " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then SetupInformation &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture) & ": " & mSetup.Telefax
        e.Graphics.DrawString(SetupInformation, FrmFont, Brushes.Black, New RectangleF(0, SetupY, RightMargin, SetupY), Center)

        SetupY += FrmFont.GetHeight(e.Graphics)
        SetupInformation = String.Empty
        If mSetup.CompanyEmail <> String.Empty Then SetupInformation &= mSetup.CompanyEmail
        If mSetup.CompanyWeb <> String.Empty Then SetupInformation &= " - " & mSetup.CompanyWeb
        If mSetup.CompanyNo <> String.Empty Then SetupInformation &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", Culture) & ": " & mSetup.CompanyNo
        ' IBAN and BIC are left out for factored invoices.
        If Not mOrders(0).Factoring Then
            If mSetup.IBAN <> String.Empty Then SetupInformation &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture) & ": " & mSetup.IBAN
            If mSetup.BIC <> String.Empty Then SetupInformation &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture) & ": " & mSetup.BIC
        End If
        e.Graphics.DrawString(SetupInformation, FrmFont, Brushes.Black, New RectangleF(0, SetupY, RightMargin, SetupY), Center)

        ' The message is measured within the full width and the height left between the banner and
        ' the company footer, then centred horizontally in that measured box.
        Dim InvoiceMessageSize As SizeF = e.Graphics.MeasureString(mMessage, StdFont, New SizeF(RightMargin, MessageMaxY - BodyLastY - 2))
        e.Graphics.DrawString(mMessage, StdFont, Brushes.Black, New RectangleF(New PointF((RightMargin - InvoiceMessageSize.Width) / 2, BodyLastY), InvoiceMessageSize))
    End Sub

    Private Sub mPrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles mPrintDocument.BeginPrint
        ' Resets the per-job state so that a reused document starts at the first order and line
        ' with no header printed yet.
        mCurrentLine = 0
        mCurrentOrder = 0
        mPageCount = 0
        mLastHeaderOrderId = -1
        mInfoHeaderOrderId = -1

        ' Zero widths make the first page recompute the column layout, including the price and
        ' amount header texts.
        mArticleNoWidth = 0
        mArticleNoPos = 0
        mDescriptionWidth = 0
        mDescriptionPos = 0
        mCountWidth = 0
        mCountPos = 0
        mUnitWidth = 0
        mUnitPos = 0
        mPriceWidth = 0
        mPricePos = 0
        mPriceText = 0
        mDiscountWidth = 0
        mDiscountPos = 0
        mAmountWidth = 0
        mAmountPos = 0
        mAmountText = 0
        mVatWidth = 0
        mVatPos = 0
        mOfferPriceMarked = False

        'There is an issue on some printers where the A4 size might not be detected. It is normally just a fluke on the Windows print setup.
        'These lines will reassure that if the paper size is set to A4, it will be so regardless.
        If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
            For Each ThisPaperSize As PaperSize In mPrintDocument.PrinterSettings.PaperSizes
                If ThisPaperSize.Kind = PaperKind.A4 Then
                    mPrintDocument.DefaultPageSettings.PaperSize = ThisPaperSize
                    Exit For
                End If
            Next
            If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                mPrintDocument.DefaultPageSettings.PaperSize = New System.Drawing.Printing.PaperSize("A4", 827, 1169)
                mPrintDocument.DefaultPageSettings.PaperSize.RawKind = PaperKind.A4
            End If
        End If

        ' All page layouts assume portrait, so landscape is switched off for every job.
        If mPrintDocument.DefaultPageSettings.Landscape Then mPrintDocument.DefaultPageSettings.Landscape = False

    End Sub

End Class
