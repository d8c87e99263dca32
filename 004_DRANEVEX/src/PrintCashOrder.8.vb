' Prints a cash order as an A4 receipt that may span several pages, one page per call of its
' PrintPage handler. Every call redraws the page header first: the logo or shop name, the customer
' address, the order details block and the column headings. It then works through thirteen
' numbered body sections, checking before each block that it fits above the bottom limit. When a
' block does not fit, the handler sets HasMorePages and returns, leaving the fields
' mCurrentSection, mCurrentLine, mCurrentPos and mCurrentPosCounter where they are, so the next
' call resumes at the same section, line, sub-step or character offset. After the last section
' these fields return to zero, so the next print job starts from the top.
Option Strict On

Imports System.Math
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Globalization
Imports System.Net.Mail
Imports System.Management
Imports System.Management.ManagementObjectSearcher
Imports PELLANOR.Database
Imports MobilePayment

Partial Public Class PrintCashOrder
    Inherits PrintOrderDocument

    ''' <summary>
    ''' Runs once per printed page. Its only memory between pages is the m-prefixed fields, so any
    ''' new page break must leave them pointing at the unfinished block, and any new section must
    ''' reset them once it completes. vPageMargine is not a margin at all: it is the running y
    ''' position in page units, and it is moved down after each block is drawn.
    ''' </summary>
    Private Sub CashRecieptA4_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        ' GetFont receives two family and size pairs for each style. The fonts are created on
        ' every page because the handler keeps no font fields.
        Dim DefaultFont As Font = GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
        Dim BoldFont As Font = GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
        Dim LargeFont As Font = GetFont("Calibri", 16.5F, FontStyle.Bold, "Arial", 15)
        Dim HeadingFont As Font = GetFont("Calibri", 15, FontStyle.Regular, "Arial", 15)
        ' Centres text across a full-width rectangle. It is used for titles, signature captions,
        ' barcode captions and the QR prompts.
        Dim MiddleStringFormat As New StringFormat With {.Alignment = StringAlignment.Center}
        ' Right-aligns text at the far edge of its rectangle, so amounts and counts line up on the
        ' right of their columns. Casting 0 to StringFormatFlags clears every format flag.
        Dim DefaultStringFormat As New StringFormat With {.Alignment = StringAlignment.Far, .FormatFlags = CType(0, StringFormatFlags)}
        Dim RestorationVoucherFont As Font = GetFont("Calibri", 13, FontStyle.Bold, "Arial", 12)
        Dim Font_EAN As Font = GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)
        Dim FontReceiptId As Font = GetFont("Lucida Sans Typewriter", 8, FontStyle.Regular, "Lucida Console", 8)

        ' Starts at 10 so the logo or shop name sits near the top of the page. It is reused as the
        ' y cursor for the rest of the page.
        Dim vPageMargine As Integer = 10
        Dim vPageHeight As Single
        ' The printable width drives every right-anchored position below, such as labels at
        ' width-250, values at width-130 and amounts in the last 100 units.
        Dim vPageWidht As Single = e.PageSettings.PrintableArea.Width
        Dim vCompanyInfo As Integer
        ' The returned value is the lowest y that body content may reach. Every section compares
        ' its planned height against it before drawing.
        Dim vPageBottumMargine As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, mCulture)
        ' Column headings and the per-line numbers are formatted with this fixed Norwegian
        ' culture. The later labels and amounts use mCulture or the thread culture instead.
        Dim vCulture = New CultureInfo("nb-NO")


        ' Column positions and widths are computed from the order's content and the page width
        ' only while mArticleNoWidth is still zero. Later pages reuse whatever layout the field
        ' values already hold.
        If mArticleNoWidth = 0 Then
            CalculateColumnWidths(mOrder, e, vCulture, CInt(vPageWidht), DefaultFont)
        End If

        ' Counts how many times this handler has started a page. The count survives between calls
        ' because it is a field.
        mPageCount += 1
        If mImage Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, HeadingFont, Brushes.Black, 0, vPageMargine)
        Else
            ' The logo is scaled to a height of 80 with its aspect ratio kept, then capped at a
            ' width of 260. For example, a 200×100 image becomes 160×80, while a 400×100 image
            ' would be 320 wide, so it is clamped to 260×65.
            Dim vImageHeight As Integer = 80
            Dim vImageWidth As Integer = CInt((vImageHeight * mImage.Width) / mImage.Height)
            If vImageWidth > 260 Then
                vImageWidth = 260
                vImageHeight = CInt((vImageWidth * mImage.Height) / mImage.Width)
            End If
            Dim ImageX As Integer = 0

            e.Graphics.DrawImage(mImage, New RectangleF(ImageX, vPageMargine, vImageWidth, vImageHeight))
        End If
        ' The customer block always starts at y = 110, below the logo area, whatever size the logo
        ' actually had.
        vPageMargine = 110

        e.Graphics.DrawString(mOrder.Customer.Name, BoldFont, Brushes.Black, 20, vPageMargine)
        vPageMargine += BoldFont.Height
        e.Graphics.DrawString(mOrder.Customer.MailingAddress, DefaultFont, Brushes.Black, 20, vPageMargine)
        vPageMargine += DefaultFont.Height
        e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, DefaultFont, Brushes.Black, 20, vPageMargine)
        vPageMargine += DefaultFont.Height
        ' Remembers where the customer block ends, plus a 5-unit gap. The table later starts below
        ' whichever ends lower, this block or the right-hand details column.
        vPageHeight = vPageMargine + 5


        ' The details column restarts near the top of the page and runs beside the logo and
        ' address. Labels go at width-250 and values in 100-wide boxes at width-130, one line
        ' each.
        vPageMargine = 20
        e.Graphics.DrawString("Dato:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        ' InvoiceDate is nullable. Before an invoice date exists, the receipt shows the current
        ' date and time.
        e.Graphics.DrawString(mOrder.InvoiceDate.GetValueOrDefault(Now).ToShortDateString(), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        e.Graphics.DrawString("Klokke:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        e.Graphics.DrawString(mOrder.InvoiceDate.GetValueOrDefault(Now).ToShortTimeString(), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        e.Graphics.DrawString("Ordrenr:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        e.Graphics.DrawString(CStr(mOrder.ID), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        e.Graphics.DrawString("Vår ref:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        e.Graphics.DrawString(mOrder.Employee.Name, DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        e.Graphics.DrawString("Deres ref:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        e.Graphics.DrawString(mOrder.YourRef, DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        e.Graphics.DrawString("Merket:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        e.Graphics.DrawString(mOrder.Reference, DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        e.Graphics.DrawString("Kasseid:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        ' The till id is built as the licence number, a hyphen and the id of the order's
        ' day-takings group.
        e.Graphics.DrawString(mSetup.LicenceNo & "-" & CStr(mOrder.SelviFenGroup.ID), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        e.Graphics.DrawString("Kvitteringsid:", DefaultFont, Brushes.Black, vPageWidht - 250, vPageMargine)
        e.Graphics.DrawString(CStr(mReceiptNo), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 130, vPageMargine, 100, DefaultFont.Height))
        vPageMargine += DefaultFont.Height

        ' The centred titles below start 60 units above the end of the details column. They stack
        ' downward in vCompanyInfo, which is tracked separately from vPageMargine, so they never
        ' push the table down.
        vCompanyInfo = vPageMargine - 60

        ' Only one leading title is drawn. The payout confirmation title wins over mName. mName
        ' uses the large font on a temporary receipt and the voucher font otherwise, but the
        ' cursor always advances by the large font's height.
        If mPayoutSignature Then
            e.Graphics.DrawString("Bekreftelse på utbetaling", RestorationVoucherFont, Brushes.Black, New RectangleF(0, vCompanyInfo, vPageWidht, RestorationVoucherFont.GetHeight(e.Graphics)), MiddleStringFormat)
            vCompanyInfo = CInt(vCompanyInfo + LargeFont.GetHeight(e.Graphics))
        ElseIf mName <> String.Empty Then
            If mNotValidAsReceipt Then
                e.Graphics.DrawString(mName, LargeFont, Brushes.Black, New RectangleF(0, vCompanyInfo, vPageWidht, LargeFont.GetHeight(e.Graphics)), MiddleStringFormat)
            Else
                e.Graphics.DrawString(mName, RestorationVoucherFont, Brushes.Black, New RectangleF(0, vCompanyInfo, vPageWidht, RestorationVoucherFont.GetHeight(e.Graphics)), MiddleStringFormat)
            End If
            vCompanyInfo = CInt(vCompanyInfo + LargeFont.GetHeight(e.Graphics))
        End If

        ' The copy marker and the not-a-receipt warning can both appear. Each adds a 5-unit gap
        ' and one large-font line below the previous title.
        If mCopy Then
            vCompanyInfo += 5
            e.Graphics.DrawString("KOPI", LargeFont, Brushes.Black, New RectangleF(0, vCompanyInfo, vPageWidht, LargeFont.GetHeight(e.Graphics)), MiddleStringFormat)
            vCompanyInfo = CInt(vCompanyInfo + LargeFont.GetHeight(e.Graphics))
        End If

        If mNotValidAsReceipt Then
            vCompanyInfo += 5
            e.Graphics.DrawString("IKKE KVITTERING FOR KJØP", LargeFont, Brushes.Black, New RectangleF(0, vCompanyInfo, vPageWidht, LargeFont.GetHeight(e.Graphics)), MiddleStringFormat)
            vCompanyInfo = CInt(vCompanyInfo + LargeFont.GetHeight(e.Graphics))
        End If

        ' For a refund voucher, the heading and the credit-note barcode go under the details
        ' column and do move vPageMargine. This can push the start of the table further down.
        If mOrder.RefundNote Then
            vPageMargine += 5
            e.Graphics.DrawString("Tilgodelapp", RestorationVoucherFont, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, RestorationVoucherFont.Height), MiddleStringFormat)
            vPageMargine += RestorationVoucherFont.Height

            ' The barcode carries the centralized credit-note number stored for this order. With
            ' no stored reference, only the heading is printed.
            Dim vReference As String = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
            If Not String.IsNullOrEmpty(vReference) Then

                ' The scaled path is taken for printers whose custom resolution is not a multiple
                ' of 100 dpi. The bar pattern is generated UpScale times wider, marked with the
                ' device DPI so each bitmap pixel maps to one printer dot, and its position is
                ' rescaled by 100 / DPI × UpScale. For example, at 300 dpi UpScale is 3 and the
                ' factor is exactly 1.
                If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                    Dim vUpScaleEan As Integer = CInt(e.Graphics.DpiX / 100)
                    Dim Image As Bitmap
                    ' A value that passes the GTIN-13 check is printed as EAN-13. Any other value
                    ' is printed as Code 128. Both are 30 units high.
                    If PELLANOR.Ean.IsGTIN13(vReference) Then
                        Image = PELLANOR.Ean.GetEan13(vReference, 30, vUpScaleEan)
                    Else
                        Image = PELLANOR.Code128.GetCode128(vReference, 30, vUpScaleEan, False, False)
                    End If

                    Image.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)

                    e.Graphics.DrawImage(Image, New PointF(100 / e.Graphics.DpiX * CInt((vPageWidht - Image.Width) / 2) * vUpScaleEan, 100 / e.Graphics.DpiY * vPageMargine * vUpScaleEan))
                    vPageMargine = CInt(vPageMargine + Image.Height)

                Else

                    Dim Image As Bitmap
                    If PELLANOR.Ean.IsGTIN13(vReference) Then
                        Image = PELLANOR.Ean.GetEan13(vReference, 30, 1)
                    Else
                        Image = PELLANOR.Code128.GetCode128(vReference, 30, 1, False, False)
                    End If
                    ' At standard resolutions the barcode is drawn at scale 1, centred
                    ' horizontally, and the cursor moves down by the bitmap height.
                    e.Graphics.DrawImage(Image, CInt((vPageWidht - Image.Width) / 2), vPageMargine)
                    vPageMargine = CInt(vPageMargine + Image.Height)
                End If

            End If
        End If


        ' The table must start below both the address block and the details column. For example,
        ' if the address ends at 169 and the details end at 164, the rule is drawn at 169.
        If vPageMargine < vPageHeight Then vPageMargine = CInt(vPageHeight)

        e.Graphics.DrawLine(Pens.Black, 0, vPageMargine, vPageWidht, vPageMargine)

        vPageMargine += 1
        ' The heading row sits on a beige band exactly one line high, between two black rules.
        e.Graphics.FillRectangle(Brushes.Beige, 0, vPageMargine, vPageWidht, DefaultFont.Height)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", vCulture), DefaultFont, Brushes.Black, mArticleNoPos, vPageMargine)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", vCulture), DefaultFont, Brushes.Black, mDescriptionPos, vPageMargine)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mCountPos), vPageMargine, CSng(mCountWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)

        ' The discount heading appears only when the column layout gave the discount column a
        ' width.
        If mDiscountWidth > 0 Then e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mDiscountPos), vPageMargine, CSng(mDiscountWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)

        ' In net mode the price and amount headings switch to their tax-exclusive labels, matching
        ' the values printed on each line below.
        If Not mSetupPrinting.NetReceipt Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mPricePos), vPageMargine, CSng(mPriceWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mAmountPos), vPageMargine, CSng(mAmountWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mPricePos), vPageMargine, CSng(mPriceWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mAmountPos), vPageMargine, CSng(mAmountWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
        End If


        vPageMargine = CInt(vPageMargine + DefaultFont.Height)

        e.Graphics.DrawLine(Pens.Black, 0, vPageMargine, vPageWidht, vPageMargine)

        vPageMargine += 5

        ' This is the surplus the customer handed over: the negated order amount, rounded to two
        ' decimals with midpoints away from zero, plus every payment amount. For example, an
        ' amount of 249.50 paid with 300 gives 50.50. It is recomputed on every page, and the loop
        ' also notes whether any payment went through the cash machine.
        Dim vSumToPay As Decimal = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)
        Dim vHasCashback As Boolean
        For Each vCashPayment As CashPayment In mOrder.CashPayments
            If vCashPayment.CashPaymentType = PaymentTypeEnum.CashMachine Then
                vHasCashback = True
            End If
            vSumToPay += vCashPayment.Amount
        Next


        ' Body sections run in order from 0 to 12. A section either finishes, in which case the
        ' counters are reset at the loop bottom and the next section starts, or it returns early
        ' with HasMorePages set and is re-entered on the next page.
        While mCurrentSection < 13
            Dim vLineHeigt As Single
            Select Case mCurrentSection
                Case 0
                    'legg til info denne til kasse ordren
                    If mOrder.Info.Trim <> String.Empty AndAlso mSetupPrinting.NoCashOrderInfo = False Then
                        ' At least one line must fit before any info is printed. Otherwise the
                        ' whole block moves to the next page.
                        If vPageMargine + DefaultFont.GetHeight(e.Graphics) > vPageBottumMargine Then
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        Dim vInfo As String
                        ' mCurrentPosCounter is the number of characters of the trimmed info
                        ' already printed on earlier pages. Printing resumes at that offset.
                        If mCurrentPosCounter = 0 Then
                            vInfo = mOrder.Info.Trim
                        Else
                            vInfo = mOrder.Info.Trim.Substring(mCurrentPosCounter)
                        End If

                        ' LineLimit lays out only whole lines inside the box. The charsFilled
                        ' count returned by MeasureString therefore marks exactly where the next
                        ' page must resume.
                        Dim vPrintOrderFormat As New StringFormat(StringFormatFlags.LineLimit)
                        ' One tab stop, as wide as seven zeros, lets tab-separated info text line
                        ' up in a column.
                        vPrintOrderFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", DefaultFont).Width})

                        Dim vCharsFilled As Integer
                        Dim vLinesFilled As Integer
                        ' The box spans from the description column to the start of the amount
                        ' column, and from the cursor down to the bottom limit. charsFilled
                        ' reports how much of the text fits.
                        Dim vPrintOrderInfoPrintingLaout As SizeF = e.Graphics.MeasureString(vInfo, DefaultFont, New SizeF(mAmountPos - mDescriptionPos, vPageBottumMargine - vPageMargine), vPrintOrderFormat, vCharsFilled, vLinesFilled)

                        e.Graphics.DrawString(vInfo, DefaultFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, vPageMargine), vPrintOrderInfoPrintingLaout), vPrintOrderFormat)

                        ' When the text was cut, the offset grows by the number of characters
                        ' drawn and the page ends. The next call redraws the header and continues
                        ' the text from that offset.
                        If vCharsFilled < vInfo.Length Then
                            mCurrentPosCounter += vCharsFilled
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        vPageMargine = CInt(vPageMargine + (vPrintOrderInfoPrintingLaout.Height + 5))
                    End If

                Case 1
                    ' mCurrentLine survives page breaks, so lines already printed are not repeated
                    ' on the next page.
                    While mCurrentLine < mOrder.OrderLines.Count
                        ' The skip compares the net amount with exactly zero, so a hidden article
                        ' that still has a value is printed.
                        If mOrder.OrderLines(mCurrentLine).Article.HideOnInvoice AndAlso mOrder.OrderLines(mCurrentLine).NetAmount = 0 Then
                            'hidden article without amount is not printed
                        Else
                            ' Each order line has four sub-steps, tracked in mCurrentPos: 0 prints
                            ' the main row, 1 the serial numbers, 2 the gift card numbers and 3
                            ' the line's info text. A page break inside one resumes that sub-step
                            ' on the next page.
                            While mCurrentPos < 4
                                Select Case mCurrentPos
                                    Case 0
                                        ' The description wraps at the description column width.
                                        ' Its measured height decides both whether the row fits
                                        ' and how far the cursor moves afterwards.
                                        Dim vDescriptionHeight As SizeF = e.Graphics.MeasureString(mOrder.OrderLines(mCurrentLine).Description, DefaultFont, CInt(mDescriptionWidth))

                                        ' The whole row, including a wrapped description, must fit
                                        ' on the page. Nothing is drawn before this check, so
                                        ' redrawing the row on the next page duplicates nothing.
                                        If vPageMargine + DefaultFont.GetHeight(e.Graphics) > vPageBottumMargine OrElse vPageMargine + vDescriptionHeight.Height > vPageBottumMargine Then
                                            e.HasMorePages = True
                                            Exit Sub
                                        End If


                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).ArticleNo, DefaultFont, Brushes.Black, New RectangleF(mArticleNoPos, vPageMargine, mArticleNoWidth, CSng(DefaultFont.GetHeight(e.Graphics))))
                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Description, DefaultFont, Brushes.Black, New RectangleF(mDescriptionPos, vPageMargine, mDescriptionWidth, vDescriptionHeight.Height))
                                        ' The format 0.### drops trailing zeros. With the
                                        ' Norwegian culture, 2 prints as "2" and 1.5 as "1,5".
                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Count.ToString("0.###", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mCountPos), vPageMargine, CSng(mCountWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Article.Unit.Name, DefaultFont, Brushes.Black, New RectangleF(mUnitPos, vPageMargine, mUnitWidth, CSng(DefaultFont.GetHeight(e.Graphics))))
                                        If mDiscountWidth > 0 Then
                                            If mOrder.OrderLines(mCurrentLine).Discount <> 0 Then
                                                ' The format #.##'%' prints up to two decimals
                                                ' followed by a literal percent sign. With the
                                                ' Norwegian culture, 12.5 prints as "12,5%". A zero
                                                ' discount is left blank.
                                                e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Discount.ToString("#.##'%'", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mDiscountPos), vPageMargine, mDiscountWidth, CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
                                            End If
                                        End If

                                        If Not mSetupPrinting.NetReceipt OrElse mOrder.OrderLines(mCurrentLine).VatBase = VatBase.Contribution Then 'Vat_bases (Contribution) could not be decuctible
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Price.ToString("n", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mPricePos), vPageMargine, CSng(mPriceWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Amount.ToString("n", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mAmountPos), vPageMargine, CSng(mAmountWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
                                        Else
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).NetPrice.ToString("n", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mPricePos), vPageMargine, CSng(mPriceWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).NetAmount.ToString("n", vCulture), DefaultFont, Brushes.Black, New RectangleF(CSng(mAmountPos), vPageMargine, CSng(mAmountWidth), CSng(DefaultFont.GetHeight(e.Graphics))), DefaultStringFormat)
                                        End If

                                        ' The row advances by the taller of the wrapped
                                        ' description and a single line, so the next row never
                                        ' overlaps a multi-line description.
                                        If vDescriptionHeight.Height > DefaultFont.GetHeight(e.Graphics) Then
                                            vPageMargine = CInt(vPageMargine + vDescriptionHeight.Height)
                                        Else
                                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                                        End If
                                    Case 1
                                        ' Each serial number takes one line under the description.
                                        ' mCurrentPosCounter is the index of the next serial to
                                        ' print, so a page break resumes after the last one
                                        ' printed.
                                        While mCurrentPosCounter < mOrder.OrderLines(mCurrentLine).SerialNumbers.Count
                                            If vPageMargine + DefaultFont.GetHeight(e.Graphics) > vPageBottumMargine Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).SerialNumbers(mCurrentPosCounter).SerialNumber, DefaultFont, Brushes.Black, mDescriptionPos, vPageMargine)
                                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                                            mCurrentPosCounter += 1
                                        End While
                                    Case 2
                                        ' Only the configured centralized gift card article has
                                        ' stored card numbers. The list is fetched again on every
                                        ' call, and mCurrentPosCounter indexes into it.
                                        If mOrder.OrderLines(mCurrentLine).Article.ID = mSetup.CentralizedGiftCardId Then
                                            Dim vItems As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, mOrder.OrderLines(mCurrentLine).ID)
                                            While mCurrentPosCounter < vItems.Count
                                                If vPageMargine + DefaultFont.GetHeight(e.Graphics) > vPageBottumMargine Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                e.Graphics.DrawString(vItems(mCurrentPosCounter), DefaultFont, Brushes.Black, mDescriptionPos, vPageMargine)
                                                vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                                                mCurrentPosCounter += 1
                                            End While
                                        End If
                                    Case 3
                                        If mOrder.OrderLines(mCurrentLine).Info <> String.Empty Then
                                            ' The line info uses the smaller barcode-caption font.
                                            ' It needs at least one such line of room before it
                                            ' starts.
                                            If vPageMargine + Font_EAN.GetHeight(e.Graphics) > vPageBottumMargine Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            Dim vInfo As String
                                            ' As with the order info, mCurrentPosCounter holds the
                                            ' character offset reached on the previous page.
                                            ' LineLimit and charsFilled decide where the next page
                                            ' continues.
                                            If mCurrentPosCounter = 0 Then
                                                vInfo = mOrder.OrderLines(mCurrentLine).Info
                                            Else
                                                vInfo = mOrder.OrderLines(mCurrentLine).Info.Substring(mCurrentPosCounter)
                                            End If

                                            Dim vInfoFormat As New StringFormat(StringFormatFlags.LineLimit)
                                            vInfoFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", Font_EAN).Width})

                                            Dim vCharsFilled, vLinesFilled As Integer
                                            Dim vInfoSizeF As SizeF = e.Graphics.MeasureString(vInfo, Font_EAN, New SizeF(mAmountPos - mDescriptionPos, vPageBottumMargine - vPageMargine), vInfoFormat, vCharsFilled, vLinesFilled)

                                            e.Graphics.DrawString(vInfo, Font_EAN, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, vPageMargine), vInfoSizeF), vInfoFormat)

                                            If vCharsFilled < vInfo.Length Then
                                                mCurrentPosCounter += vCharsFilled
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If

                                            vPageMargine = CInt(vPageMargine + vInfoSizeF.Height)
                                        End If

                                End Select
                                ' When a sub-step completes, its counter is cleared so the next
                                ' sub-step starts from zero.
                                mCurrentPosCounter = 0
                                mCurrentPos += 1
                            End While
                        End If

                        ' Once all four sub-steps finish, or the line is skipped, the line index
                        ' moves on and the sub-step state is cleared.
                        mCurrentPos = 0
                        mCurrentPosCounter = 0
                        mCurrentLine += 1
                    End While

                ' The VAT block is kept together on one page.
                Case 2 'Calculate VAT
                    Dim vVatSpecifications As List(Of VatSpecification) = mOrder.VatSpecification

                    ' The fit test reserves one line per VAT specification plus three: a gap, the
                    ' sum and the total. For example, two rates need five lines of room.
                    If vPageMargine + (DefaultFont.GetHeight(e.Graphics) * (vVatSpecifications.Count + 3)) > vPageBottumMargine Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                    ' Net mode shows the net sum first, then the VAT amounts, and then the gross
                    ' total. Gross mode shows the total first and then lists the VAT each rate
                    ' includes.
                    If mSetupPrinting.NetReceipt Then
                        e.Graphics.DrawString("Sum", DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 200, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                        ' When a non-deductible VAT entry exists, its VAT is added to the net sum,
                        ' because that part is not shown as deductible VAT below.
                        Dim vNotDecuctable As VatSpecification = VatSpecification.GetNotDecuctable(mOrder.VatSpecification)
                        If vNotDecuctable IsNot Nothing Then
                            e.Graphics.DrawString((mOrder.NetAmount + vNotDecuctable.Vat).ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                        Else
                            e.Graphics.DrawString(mOrder.NetAmount.ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                        End If
                        vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))

                        ' With a single rate, only the percentage is shown. With several rates,
                        ' each line also gives its base or amount in brackets. Non-deductible
                        ' entries print a VAT amount of 0.
                        If vVatSpecifications.Count = 1 Then
                            If vVatSpecifications(0).VatType = VatTypeEnum.Normal Then
                                ' The format 0.# prints at most one decimal, so 25 shows as "25"
                                ' and 11.11 as "11.1", using the current thread culture's
                                ' separator.
                                e.Graphics.DrawString(vVatSpecifications(0).Percentage.ToString("0.#") & "% mva", DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 400, vPageMargine, 300, DefaultFont.Height), DefaultStringFormat)
                                e.Graphics.DrawString(vVatSpecifications(0).Vat.ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                            Else
                                e.Graphics.DrawString("Ikke fradragsberettiget", DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 400, vPageMargine, 300, DefaultFont.Height), DefaultStringFormat)
                                e.Graphics.DrawString((0).ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                            End If
                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                        Else
                            For Each vVatSpecification As VatSpecification In vVatSpecifications
                                If vVatSpecification.VatType = VatTypeEnum.Normal Then
                                    e.Graphics.DrawString(vVatSpecification.Percentage.ToString("0.#") & "% mva (" & vVatSpecification.Base.ToString("n") & ")", DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 400, vPageMargine, 300, DefaultFont.Height), DefaultStringFormat)
                                    e.Graphics.DrawString(vVatSpecification.Vat.ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                                Else
                                    e.Graphics.DrawString("Ikke fradragsberettiget (" & vVatSpecification.Amount.ToString("n") & ")", DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 400, vPageMargine, 300, DefaultFont.Height), DefaultStringFormat)
                                    e.Graphics.DrawString((0).ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                                End If
                                vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                            Next
                        End If

                        e.Graphics.DrawString("Totalt", BoldFont, Brushes.Black, New RectangleF(vPageWidht - 200, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                        e.Graphics.DrawString(mOrder.Amount.ToString("n"), BoldFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                        vPageMargine = CInt(vPageMargine + BoldFont.GetHeight(e.Graphics))
                    Else
                        e.Graphics.DrawString("Totalt", BoldFont, Brushes.Black, New RectangleF(vPageWidht - 200, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                        e.Graphics.DrawString(mOrder.Amount.ToString("n"), BoldFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)

                        ' Two line heights are skipped after the total, leaving a blank line
                        ' before the VAT breakdown.
                        vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics) * 2)

                        For Each vVatSpecification As VatSpecification In vVatSpecifications
                            If vVatSpecification.VatType = VatTypeEnum.Normal Then
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfWhich", mCulture) & " " & vVatSpecification.Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & vVatSpecification.Amount.ToString("n") & ")", DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 400, vPageMargine, 300, DefaultFont.Height), DefaultStringFormat)
                                e.Graphics.DrawString(vVatSpecification.Vat.ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)
                            Else
                                ' In gross mode the non-deductible entry prints only its text and
                                ' amount in the label column. The value column is left empty.
                                e.Graphics.DrawString("Ikke fradragsberettiget " & vVatSpecification.Amount.ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 400, vPageMargine, 300, DefaultFont.Height), DefaultStringFormat)
                            End If
                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                        Next
                    End If

                Case 3
                    'print total discount
                    If mSetupPrinting.SpecifyDiscounts AndAlso Setup.SharedProVersion Then

                        Dim vTotalDiscount As Decimal
                        For Each OrderLine As OrderLine In mOrder.OrderLines
                            If OrderLine.Discount <> 0 Then
                                ' The discount per line is the list value minus the charged
                                ' amount. For example, 2 × 100.00 at 10% with an amount of 180.00
                                ' adds 20.00, which is printed as -20.00.
                                vTotalDiscount += OrderLine.Count * OrderLine.Price - OrderLine.Amount
                            End If
                        Next

                        If vTotalDiscount <> 0 Then
                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))


                            ' This check measures against the page's bottom bound,
                            ' e.PageBounds.Bottom.
                            If vPageMargine + DefaultFont.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            ' Both strings are drawn at a point with far alignment, so each ends
                            ' at its x. The label ends at width-100 and the amount ends at the
                            ' page width.
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SumOfDiscounts", mCulture), DefaultFont, Brushes.Black, vPageWidht - 100, vPageMargine, DefaultStringFormat)
                            e.Graphics.DrawString((-vTotalDiscount).ToString("n", mCulture), DefaultFont, Brushes.Black, vPageWidht, vPageMargine, DefaultStringFormat)

                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                        End If
                    End If

                Case 4
                    'print Cash payments
                    Dim vContainerHeight As Single = DefaultFont.GetHeight(e.Graphics) * 2

                    For Each vCashPayment As CashPayment In mOrder.CashPayments
                        If vCashPayment.Amount <> 0 Then
                            vContainerHeight += e.Graphics.MeasureString(vCashPayment.GetLocalizedName(mCulture), DefaultFont, 130).Height
                        End If
                    Next

                    If vPageMargine + vContainerHeight > vPageBottumMargine Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics) * 2)

                    For Each vCashPayment As CashPayment In mOrder.CashPayments
                        If vCashPayment.Amount <> 0 Then
                            ' The size used for the name's box is measured from Name. The text
                            ' drawn inside it is the localized name.
                            Dim vCashPaymentNameSize As SizeF = e.Graphics.MeasureString(vCashPayment.Name, DefaultFont, 130)

                            e.Graphics.DrawString(vCashPayment.GetLocalizedName(mCulture), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 200, vPageMargine, vCashPaymentNameSize.Width, vCashPaymentNameSize.Height))
                            e.Graphics.DrawString(vCashPayment.Amount.ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)

                            ' Each payment row advances by the taller of its wrapped name and one
                            ' line.
                            If vCashPaymentNameSize.Height > DefaultFont.GetHeight(e.Graphics) Then
                                vPageMargine = CInt(vPageMargine + vCashPaymentNameSize.Height)
                            Else
                                vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                            End If
                        End If
                    Next

                Case 5 'TipReport
                    ' The 2 covers the rule drawn above the tip and change rows. Each tip adds one
                    ' label height, and a change row adds one more line.
                    vLineHeigt = 2

                    Dim vTipTotal As Decimal
                    For Each vCashPayment As CashPayment In mOrder.CashPayments
                        If vCashPayment.Tip <> 0 Then
                            vLineHeigt += e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), DefaultFont, 100).Height
                            vTipTotal += vCashPayment.Tip
                        End If
                    Next
                    If mOrder.RefundNote = False Then
                        ' The change row is planned only when the surplus is still positive after
                        ' tips. Refund vouchers never get a change row, because their surplus is
                        ' printed as a voucher amount in section 6.
                        If vSumToPay - vTipTotal > 0 Then
                            vLineHeigt += DefaultFont.GetHeight(e.Graphics)
                        End If
                    End If

                    If vPageMargine + vLineHeigt > vPageBottumMargine Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    ' The short rule over the right 200 units appears whenever there is a positive
                    ' surplus before tips.
                    If vSumToPay > 0 Then
                        e.Graphics.DrawLine(Pens.Black, CSng(vPageWidht - 200), vPageMargine, vPageWidht, vPageMargine)
                        vPageMargine += 2
                    End If

                    For Each vCashPayment As CashPayment In mOrder.CashPayments

                        If vCashPayment.Tip <> 0 Then
                            Dim vPrintOrderTipSizeF As SizeF = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), DefaultFont, 100)

                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 200, vPageMargine, vPrintOrderTipSizeF.Width, vPrintOrderTipSizeF.Height))
                            e.Graphics.DrawString(vCashPayment.Tip.ToString("n", mCulture), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)

                            If vPrintOrderTipSizeF.Height > DefaultFont.GetHeight(e.Graphics) Then
                                vPageMargine = CInt(vPageMargine + vPrintOrderTipSizeF.Height)
                            Else
                                vPageMargine += DefaultFont.Height
                            End If
                            ' Each tip is removed from the surplus, so what remains is the change.
                            ' For example, an amount of 200 with payments of 250 gives 50, and a
                            ' tip of 20 leaves 30 printed as change.
                            vSumToPay -= vCashPayment.Tip
                        End If
                    Next

                    If mOrder.RefundNote = False AndAlso vSumToPay > 0 Then

                        ' When any payment was a cashback, the change label notes that the money
                        ' is paid out by a machine.
                        If vHasCashback Then
                            e.Graphics.DrawString("Tilbake (Automat)", DefaultFont, Brushes.Black, vPageWidht - 200, vPageMargine)
                        Else
                            e.Graphics.DrawString("Tilbake", DefaultFont, Brushes.Black, vPageWidht - 200, vPageMargine)
                        End If
                        e.Graphics.DrawString(vSumToPay.ToString("n"), DefaultFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, DefaultFont.Height), DefaultStringFormat)

                        vPageMargine += DefaultFont.Height
                    End If

                Case 6  'Print refund note or Signature line

                    Dim vSignatureLineHeight As Single = 0
                    ' The reserved height matches what is drawn below. The voucher needs 10 + one
                    ' voucher-font line + 35 + 5 + one line. The payout needs 35 + 5, two lines
                    ' for the signature caption and gap, and one line for the phone prompt.
                    If mOrder.RefundNote AndAlso vSumToPay > 0 Then
                        vSignatureLineHeight = 10 + RestorationVoucherFont.GetHeight(e.Graphics) + 35 + 5 + DefaultFont.GetHeight(e.Graphics)
                    ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
                        vSignatureLineHeight = 40 + DefaultFont.GetHeight(e.Graphics) * 3
                    End If

                    If vPageMargine + vSignatureLineHeight > vPageBottumMargine Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    ' The voucher prints the surplus as the amount owed to the customer. A
                    ' 200-wide line centred on the page is left for signing, with today's date and
                    ' the employee's name centred beneath it.
                    If mOrder.RefundNote AndAlso vSumToPay > 0 Then
                        vPageMargine += 10
                        e.Graphics.DrawString("Beløp tilgode", RestorationVoucherFont, Brushes.Black, vPageWidht - 200, vPageMargine)
                        e.Graphics.DrawString(vSumToPay.ToString("n"), RestorationVoucherFont, Brushes.Black, New RectangleF(vPageWidht - 100, vPageMargine, 100, RestorationVoucherFont.Height), DefaultStringFormat)
                        vPageMargine = CInt(vPageMargine + RestorationVoucherFont.GetHeight(e.Graphics))

                        vPageMargine += 35
                        e.Graphics.DrawLine(Pens.Black, vPageWidht / 2 - 100, vPageMargine, vPageWidht / 2 + 100, vPageMargine)
                        vPageMargine += 5
                        e.Graphics.DrawString(Date.Today.ToShortDateString & ", " & Order.Employee.Name, DefaultFont, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, DefaultFont.Height), MiddleStringFormat)
                        vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))

                        ' Field and date codes in the setup's refund note template are filled from
                        ' the order. The result becomes mReceiptText, which section 8 prints.
                        mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
                    ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
                        'signature lines
                        vPageMargine += 35
                        e.Graphics.DrawLine(Pens.Black, vPageWidht / 2 - 100, vPageMargine, vPageWidht / 2 + 100, vPageMargine)
                        vPageMargine += 5
                        e.Graphics.DrawString("Kundens signatur", DefaultFont, Brushes.Black, vPageWidht / 2 - 100, vPageMargine)
                        vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics) * 2)
                        e.Graphics.DrawString("Kundens tlf:", DefaultFont, Brushes.Black, vPageWidht / 2 - 100, vPageMargine)
                        vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                    End If

                Case 7 'Loyality Text
                    ' A one-line gap is added here on every pass, including payouts and pages that
                    ' stop here, before any loyalty text.
                    vPageMargine += DefaultFont.Height
                    If mPayoutSignature = False Then
                        ' The loyalty text prints only when the order carries an external loyalty
                        ' value and the setup has a template for it.
                        If Not String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) AndAlso Not String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) Then
                            Dim vExtralLoyalityText As String = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
                            Dim vStringFormat As New StringFormat
                            ' Tab stops at 100 and then 100 further let the filled-in template
                            ' align its values in columns.
                            vStringFormat.SetTabStops(0, New Single() {100, 100})
                            Dim vExtralLoyalityLayout As SizeF = e.Graphics.MeasureString(vExtralLoyalityText, DefaultFont, CInt(vPageWidht), vStringFormat)

                            If vPageMargine + vExtralLoyalityLayout.Height > vPageBottumMargine Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            ' The text is measured at full page width and centred by its measured
                            ' width. It is kept whole, moving to the next page as one block, and
                            ' followed by a 10-unit gap.
                            e.Graphics.DrawString(vExtralLoyalityText, DefaultFont, Brushes.Black, New RectangleF((vPageWidht - vExtralLoyalityLayout.Width) / 2, vPageMargine, vExtralLoyalityLayout.Width, vExtralLoyalityLayout.Height), vStringFormat)

                            vPageMargine = CInt(vPageMargine + (vExtralLoyalityLayout.Height + 10))
                        End If
                    End If

                Case 8 'signaturetestmal on the bottom
                    If mPayoutSignature = False Then
                        ' This reads as "mReceiptText is not empty". The centred text block is
                        ' never split, so either it all fits or it all moves to the next page.
                        If mReceiptText = String.Empty = False Then
                            Dim vPrintOrderSignatureLayout As SizeF = e.Graphics.MeasureString(mReceiptText, DefaultFont, CInt(vPageWidht))
                            If vPageMargine + vPrintOrderSignatureLayout.Height > vPageBottumMargine Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            e.Graphics.DrawString(mReceiptText, DefaultFont, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, vPrintOrderSignatureLayout.Height), MiddleStringFormat)
                            vPageMargine = CInt(vPageMargine + vPrintOrderSignatureLayout.Height)
                        End If
                    End If

                Case 9 ' receipt text
                    If mPayoutSignature = False Then
                        If Order.RecieptText = String.Empty = False Then
                            ' At least the 10-unit gap and two lines of the small fixed-pitch font
                            ' must fit before the receipt text starts.
                            If vPageMargine + 10 + FontReceiptId.GetHeight(e.Graphics) * 2 > vPageBottumMargine Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            vPageMargine += 10
                            Dim vCharsFilled, vLinesFilled As Integer
                            Dim CSNLayout As SizeF
                            ' mCurrentPos holds the character offset into the receipt text here,
                            ' because section 1 is the only other section that uses it and it is
                            ' reset between sections. The visible part is centred by its measured
                            ' width.
                            CSNLayout = e.Graphics.MeasureString(Order.RecieptText.Substring(mCurrentPos), FontReceiptId, New SizeF(vPageWidht, vPageBottumMargine - vPageMargine), New StringFormat(StringFormatFlags.LineLimit), vCharsFilled, vLinesFilled)
                            e.Graphics.DrawString(Order.RecieptText.Substring(mCurrentPos), FontReceiptId, Brushes.Black, New RectangleF((vPageWidht - CSNLayout.Width) / 2, vPageMargine, CSNLayout.Width, CSNLayout.Height))

                            ' When the text is cut, the offset advances by the characters drawn
                            ' and printing resumes on the next page.
                            If vCharsFilled < Order.RecieptText.Substring(mCurrentPos).Length Then
                                mCurrentPos += vCharsFilled
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            vPageMargine = CInt(vPageMargine + CSNLayout.Height)
                        End If
                    End If

                Case 10 'Bar code
                    If mPayoutSignature = False Then
                        ' The room reserved is the gap, the 30-unit bar height and one caption
                        ' line.
                        If vPageMargine + 10 + 30 + Font_EAN.GetHeight(e.Graphics) > vPageBottumMargine Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        vPageMargine += 10
                        Dim Image As Bitmap
                        ' The order id barcode uses the same DPI scaling as the credit-note
                        ' barcode above. The caption is placed 10 units up into the bottom of the
                        ' barcode image rather than below it.
                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                            Dim vUpScaleEan As Integer = CInt(e.Graphics.DpiX / 100)
                            Image = PELLANOR.Code128.GetCode128(CStr(mOrder.ID), 30, vUpScaleEan, False, False)

                            Image.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                            e.Graphics.DrawImage(Image, New PointF(100 / e.Graphics.DpiX * CInt((vPageWidht - Image.Width) / 2) * vUpScaleEan, 100 / e.Graphics.DpiY * vPageMargine * vUpScaleEan))

                            vPageMargine = CInt(vPageMargine + (Image.Height - 10))
                            e.Graphics.DrawString(CStr(mOrder.ID), Font_EAN, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, Font_EAN.Height), MiddleStringFormat)
                            vPageMargine = CInt(vPageMargine + Font_EAN.GetHeight(e.Graphics))
                        Else
                            Image = PELLANOR.Code128.GetCode128(CStr(mOrder.ID), 30, 1, False, False)

                            e.Graphics.DrawImage(Image, CInt((vPageWidht - Image.Width) / 2), vPageMargine)
                            vPageMargine = CInt(vPageMargine + (Image.Height - 10))
                            e.Graphics.DrawString(CStr(mOrder.ID), Font_EAN, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, Font_EAN.Height), MiddleStringFormat)
                            vPageMargine = CInt(vPageMargine + Font_EAN.GetHeight(e.Graphics))
                        End If
                    End If

                Case 11 'Cleancash
                    If mPayoutSignature = False Then
                        ' The section prints only when the control-unit setting is on. Its three
                        ' lines give the POS id, the receipt id and the unit id.
                        If SetupUI.GetUseCleanCash Then
                            If vPageMargine + 10 + DefaultFont.GetHeight(e.Graphics) * 3 > vPageBottumMargine Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            vPageMargine += 10
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId, DefaultFont, Brushes.Black, 0, vPageMargine)
                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & CStr(mReceiptId), DefaultFont, Brushes.Black, 0, vPageMargine)
                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId, DefaultFont, Brushes.Black, 0, vPageMargine)
                            vPageMargine = CInt(vPageMargine + DefaultFont.GetHeight(e.Graphics))
                        End If
                    End If

                Case 12 'Temporary receipt QR code
                    If mPayoutSignature = False Then
                        ' The QR link appears only on a temporary receipt, when the setting is not
                        ' Hide, and only for an order that already has an id.
                        If mNotValidAsReceipt AndAlso SetupPrinting.SharedQrOnTempReceipt <> QrOnTempReceipt.Hide AndAlso mOrder.ID > 0 Then
                            ' This check measures against the page's bottom bound,
                            ' e.PageBounds.Bottom.
                            If vPageMargine + 10 + 30 + Font_EAN.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            vPageMargine += 10
                            ' The first prompt line mentions payment only when the setting
                            ' includes the payment option.
                            If SetupPrinting.SharedQrOnTempReceipt = QrOnTempReceipt.ShowWithPaymentOption Then
                                e.Graphics.DrawString("Ønsker du å se status, betale eller se kvittering for ordren?", Font_EAN, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, Font_EAN.Height), MiddleStringFormat)
                            Else
                                e.Graphics.DrawString("Ønsker du å se status eller kvittering for ordren?", Font_EAN, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, Font_EAN.Height), MiddleStringFormat)
                            End If

                            vPageMargine = CInt(vPageMargine + Font_EAN.GetHeight(e.Graphics))
                            e.Graphics.DrawString("Skann QR koden under på mobilen :)", Font_EAN, Brushes.Black, New RectangleF(0, vPageMargine, vPageWidht, Font_EAN.Height), MiddleStringFormat)
                            vPageMargine = CInt(vPageMargine + Font_EAN.GetHeight(e.Graphics))
                            vPageMargine += 5
                            Dim Qr As New PELLANOR.QrCode
                            ' The QR code encodes a shortened link. The link carries an encrypted
                            ' token of the licence number, the server and database name and the
                            ' order id, joined by tabs.
                            Dim Image As Bitmap = Qr.Encode(Vipps.ShortUrl("http://portal.example/SettleOrder.aspx?code2=" & PELLANOR.Encrypting.EncryptAsUrlToken(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName() & vbTab & CStr(mOrder.ID), "<url-token-key>")), CByte(1), 0)
                            ' At 100 dpi, each QR pixel is drawn as one hundredth of an inch on
                            ' the page before the image is centred.
                            Image.SetResolution(100, 100)
                            e.Graphics.DrawImage(Image, CInt((vPageWidht - Image.Width) / 2), vPageMargine)

                            vPageMargine = CInt(vPageMargine + Image.Height)
                        End If
                    End If

            End Select

            ' The section finished without a page break, so every resume counter is cleared before
            ' the next section begins.
            mCurrentLine = 0
            mCurrentPos = 0
            mCurrentPosCounter = 0
            mCurrentSection += 1
        End While

        ' All sections are done. The section index returns to zero so a later print starts from
        ' the top, and HasMorePages is left unset so the job ends.
        mCurrentSection = 0

    End Sub

End Class
