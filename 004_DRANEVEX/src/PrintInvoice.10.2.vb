' Lays out and prints invoice pages for one order set, as handlers of a PrintDocument. BeginPrint
' resets the paging counters and column layout and forces A4 portrait paper. The page handlers
' then run the same sequence: offset for preview, count the page, draw the folding mark, compute
' column widths once, print the header and as many order lines as fit, and print the footer only
' when no lines remain. Each handler's return value from the footer decides whether another page
' follows. The giro variant fills a fixed-position payment slip at the bottom of the page, and the
' message variant prints a single free-text attachment page.
Imports System.Drawing.Printing
Imports PELLANOR


Partial Public Class PrintInvoice

    ''' <summary>
    ''' Draws the totals block and the fixed-position giro slip. It returns True only when the
    ''' footer text would run past the border; the caller then requests another page. Otherwise it
    ''' falls through and returns the Boolean default, False.
    ''' </summary>
    Private Function mPrintFooterWithGiro(e As Printing.PrintPageEventArgs, LastTextY As Integer, RightMargin As Single, Culture As Globalization.CultureInfo) As Boolean
        Dim mLastY As Integer
        ' The footer text ends on this y, and order lines on the giro page are limited to the same
        ' value by the caller, so the totals that start just below it do not overlap them.
        Dim mBorder As Integer = 590
        Dim mSumY As Integer

        ' With factoring, the general invoice text, when enabled and present, goes on its own line
        ' before the factoring text. Without factoring, only the general text is used.
        If mOrders(0).Factoring Then
            Dim mFooterMessage As String = String.Empty
            If mSetupFactoring.AddInvoiceText And mSetupPrinting.InvoiceText <> String.Empty Then
                mFooterMessage = mSetupPrinting.InvoiceText & vbNewLine
            End If
            mFooterMessage &= mSetupFactoring.InvoiceText
            If mFooterMessage <> String.Empty Then
                ' Measuring at the margin width wraps the text. The height decides the fit: with
                ' LastTextY 560 and a 40-unit block, 600 exceeds 590, so the page is left for the
                ' next one.
                Dim mMessageSize = e.Graphics.MeasureString(mFooterMessage, BldFont, RightMargin)
                If LastTextY + mMessageSize.Height > mBorder Then
                    Return True
                Else
                    ' The block is centred horizontally and bottom-aligned on the border, so it
                    ' grows upward toward the order lines.
                    e.Graphics.DrawString(mFooterMessage, BldFont, Brushes.Black, New RectangleF((RightMargin - mMessageSize.Width) / 2, mBorder - mMessageSize.Height, mMessageSize.Width, mMessageSize.Height))
                End If
            End If
        Else
            If mSetupPrinting.InvoiceText <> String.Empty Then
                Dim mMessageSize = e.Graphics.MeasureString(mSetupPrinting.InvoiceText, BldFont, RightMargin)
                If LastTextY + mMessageSize.Height > mBorder Then
                    Return True
                Else
                    e.Graphics.DrawString(mSetupPrinting.InvoiceText, BldFont, Brushes.Black, New RectangleF((RightMargin - mMessageSize.Width) / 2, mBorder - mMessageSize.Height, mMessageSize.Width, mMessageSize.Height))
                End If
            End If
        End If

        mSumY = mBorder + 10

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), LrgFont, Brushes.Black, RightMargin - 220, mSumY)
        ' A not-deductible entry moves its VAT out of the VAT line and into the Sum line. With net
        ' 1000 and VAT 250, of which 50 is not deductible, Sum shows 1050 and VAT 200, and the two
        ' lines still add up to the same 1250.
        Dim Decuctable = VatSpecification.GetNotDecuctable(mVatSpecification.Values)
        If Decuctable Is Nothing Then
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, mSumY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        Else
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + Decuctable.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, mSumY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        End If


        mSumY += LrgFont.GetHeight(e.Graphics)
        ' A single rate names its percentage in the label. "0.#" prints 25 as "25" and 12.5 as
        ' "12.5". With several rates, a generic label is used and the per-rate breakdown is drawn
        ' further down.
        If mVatSpecification.Count = 1 Then
            If mVatSpecification.Values(0).VatType = VatSpecification.VatSpecificationType.Vat Then
                e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, mSumY)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), LrgFont, Brushes.Black, RightMargin - 220, mSumY)
            End If
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, mSumY)
        End If
        If Decuctable Is Nothing Then
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, mSumY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        Else
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - Decuctable.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, mSumY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        End If

        mSumY += LrgFont.GetHeight(e.Graphics)
        ' A rule under Sum and VAT separates them from Total. The extra unit keeps the bold text
        ' off the line.
        e.Graphics.DrawLine(Pens.Black, RightMargin - 220, mSumY, RightMargin - 40, mSumY)
        mSumY += 1

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), LrgBldFont, Brushes.Black, RightMargin - 220, mSumY)
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), LrgBldFont, Brushes.Black, New RectangleF(RightMargin - 150, mSumY, 110, LrgFont.GetHeight(e.Graphics)), Right)
        ' An exchange rate of 0 is treated as the local currency. Its ISO code is shown only when
        ' the regional placement is positive; otherwise the order's own currency code is shown.
        If mOrders(0).ExchangeRate = 0 Then
            If RegionalInfo.LocalCurrencyPlacement > 0 Then e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, mSumY)
        Else
            e.Graphics.DrawString(mOrders(0).CurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, mSumY)
        End If

        ' Each rate gets one line at x 280. Each line starts on the Total row and moves up by one
        ' standard line, so the breakdown stacks upward beside the totals. Not-deductible entries
        ' always show 0 as their VAT.
        If mVatSpecification.Count > 1 Then
            For Each Specification As VatSpecification In mVatSpecification.Values
                If Specification.VatType = VatSpecification.VatSpecificationType.Vat Then
                    e.Graphics.DrawString(Specification.Percentage.ToString("0.#'%' ", Culture) & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) & " (" & mOrders(0).GetCurrencyValue(Specification.Amount).ToString("n", Culture) & ") " & mOrders(0).GetCurrencyValue(Specification.Vat).ToString("n", Culture), StdFont, Brushes.Black, 280, mSumY)
                Else
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) & " (" & mOrders(0).GetCurrencyValue(Specification.Amount).ToString("n", Culture) & ") " & 0.ToString("n", Culture), StdFont, Brushes.Black, 280, mSumY)
                End If
                mSumY -= StdFont.GetHeight(e.Graphics)
            Next
        End If



        ' The giro slip uses absolute page coordinates, independent of the order lines: account at
        ' 690, amount at 700, due date at 745, document number at 760, customer number at 785,
        ' address blocks at 880 and the coded line at 1030. The factoring account replaces the
        ' company account when the order is factored.
        If mOrders(0).Factoring Then
            e.Graphics.DrawString(mSetupFactoring.BankAccount, StdFont, Brushes.Black, 20, 690)
        Else
            e.Graphics.DrawString(mSetup.BankAccount, StdFont, Brushes.Black, 20, 690)
        End If
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), StdFont, Brushes.Black, 330, 700)
        ' DueDate is a Nullable, so an order without a due date throws here.
        e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), StdFont, Brushes.Black, 630, 745)

        e.Graphics.DrawString("Kundenr " & mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 20, 785)

        ' Customer and sender blocks both start at 880, in two columns at x 20 and x 410. Each
        ' optional line advances y only when it is printed.
        mLastY = 880
        e.Graphics.DrawString(mOrders(0).GetCustomer.Name, StdFont, Brushes.Black, 20, mLastY)
        mLastY += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.ContactOnInvoice AndAlso mOrders(0).GetCustomer.Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer.Contact, StdFont, Brushes.Black, 20, mLastY)
            mLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress, StdFont, Brushes.Black, 20, mLastY)
        mLastY += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress2, StdFont, Brushes.Black, 20, mLastY)
            mLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingZip & "  " & mOrders(0).GetCustomer.MailingCity, StdFont, Brushes.Black, 20, mLastY)

        mLastY = 880
        e.Graphics.DrawString(mSetup.Name, StdFont, Brushes.Black, 410, mLastY)
        mLastY += StdFont.GetHeight(e.Graphics)
        ' A factored invoice names the factoring party "Co/" under the company name and gives its
        ' address instead of the company's own mailing address.
        If mOrders(0).Factoring Then
            e.Graphics.DrawString("Co/" & mSetupFactoring.Name, StdFont, Brushes.Black, 410, mLastY)
            mLastY += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetupFactoring.Address, StdFont, Brushes.Black, 410, mLastY)
            mLastY += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetupFactoring.City, StdFont, Brushes.Black, 410, mLastY)
        Else
            e.Graphics.DrawString(mSetup.MailingAddress, StdFont, Brushes.Black, 410, mLastY)
            mLastY += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetup.MailingZip & "  " & mSetup.MailingCity, StdFont, Brushes.Black, 410, mLastY)
        End If

        ' The coded line appears only with a KidCode. The code is right-aligned in a box that ends
        ' at x 260, where the amount's integer box starts.
        If mOrders(0).KidCode <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).KidCode, OcrFont, Brushes.Black, New RectangleF(-50, 1030, 310, StdFont.GetHeight(e.Graphics)), Right)

            ' The check digit is computed over the absolute raw amount as integer digits plus two
            ' cent digits. For -123.45, Fix gives -123, so the string becomes "123" & "45" =
            ' "12345". The algorithm is chosen by the OCRMod11 setting.
            If mSetupPrinting.OCRMod11 Then
                e.Graphics.DrawString(CheckDigit11(Math.Abs(Fix(mAmount)) & Format(Math.Abs(mAmount - Fix(mAmount)) * 100, "00")), OcrFont, Brushes.Black, 420, 1030)
            Else
                e.Graphics.DrawString(CheckDigit10(Math.Abs(Fix(mAmount)) & Format(Math.Abs(mAmount - Fix(mAmount)) * 100, "00")), OcrFont, Brushes.Black, 420, 1030)
            End If
        End If

        ' This string is formatted with the current culture rather than Culture. The last three
        ' characters are taken as the separator plus two decimals: 1234.5 becomes "1234.50",
        ' printed as "1234" in a right-aligned box ending at 360 and "50" at 375.
        Dim mOCRBetrag As String = mOrders(0).GetCurrencyValue(mAmount).ToString("0.00")

        ' A negative amount selects the "Kreditnota" label instead of "Fakturanr".
        If mAmount < 0 Then
            e.Graphics.DrawString("Kreditnota " & mOrders(0).InvoiceNo, StdFont, Brushes.Black, 20, 760)
        Else
            e.Graphics.DrawString("Fakturanr " & mOrders(0).InvoiceNo, StdFont, Brushes.Black, 20, 760)
        End If
        e.Graphics.DrawString(Left(mOCRBetrag, mOCRBetrag.Length - 3), OcrFont, Brushes.Black, New RectangleF(260, 1030, 100, StdFont.GetHeight(e.Graphics)), Right)
        e.Graphics.DrawString(Strings.Right(mOCRBetrag, 2), OcrFont, Brushes.Black, 375, 1030)
        If mOrders(0).Factoring Then
            e.Graphics.DrawString(mSetupFactoring.BankAccount, OcrFont, Brushes.Black, 460, 1030)
        Else
            e.Graphics.DrawString(mSetup.BankAccount, OcrFont, Brushes.Black, 460, 1030)
        End If

    End Function


    ''' <summary>
    ''' Handler for the giro layout. Order lines stop at 590 so the fixed giro area below stays
    ''' free.
    ''' </summary>
    Private Sub mPrintDocument_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)

        Dim b = CType(sender, PrintDocument)

        ' Preview graphics start at the paper corner, while printer graphics start at the hard
        ' margin. Shifting by the hard margins makes the preview match printed output.
        If b.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        Dim mRightMargin As Single = e.MarginBounds.Width
        Dim mLastY As Integer

        ' The counter is reset in BeginPrint, so it counts the pages of the current job.
        mPageCount += 1

        mPrintFoldingMark(e, b.OriginAtMargins)

        ' BeginPrint zeroes the widths, so a zero width means they have not been computed yet in
        ' this job. They are computed on the first page and reused afterwards.
        If mArticleNoWidth = 0 Then
            CalculateColumnWidths(mOrders, e, mCulture, mRightMargin)
        End If

        mLastY = mPrintHeader(e, mRightMargin, mCulture)

        ' The footer is attempted only after all lines are printed. If it does not fit,
        ' HasMorePages stays True and the next page prints the header and footer again.
        e.HasMorePages = mPrintOrderLines(mLastY, mRightMargin, 590, e, mCulture)
        If Not e.HasMorePages Then
            e.HasMorePages = mPrintFooterWithGiro(e, mLastY, mRightMargin, mCulture)
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as the giro handler, but order lines may use the full margin height and the
    ''' footer has no slip.
    ''' </summary>
    Private Sub mPrintDocument_PrintPageNoGiro(sender As Object, e As Printing.PrintPageEventArgs)
        Dim b = CType(sender, PrintDocument)

        If b.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        Dim mRightMargin As Single = e.MarginBounds.Width
        Dim mLastY As Integer

        mPageCount += 1

        mPrintFoldingMark(e, b.OriginAtMargins)

        If mArticleNoWidth = 0 Then
            CalculateColumnWidths(mOrders, e, mCulture, mRightMargin)
        End If

        mLastY = mPrintHeader(e, mRightMargin, mCulture)

        ' The limit here is the margin height, not a fixed y, because no slip occupies the bottom
        ' of the page.
        e.HasMorePages = mPrintOrderLines(mLastY, mRightMargin, e.MarginBounds.Height, e, mCulture)
        If Not e.HasMorePages Then
            e.HasMorePages = mPrintFooterNoGiro(e, mLastY, mRightMargin, mCulture)
        End If
    End Sub

    ''' <summary>
    ''' In this variant the header routine returns the area left for content. Its top is where order
    ''' lines start, and its bottom limits both the lines and the footer.
    ''' </summary>
    Private Sub mPrintDocument_PrintPageNoGiro2(sender As Object, e As Printing.PrintPageEventArgs)
        Dim b = CType(sender, PrintDocument)

        If b.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        Dim mRightMargin As Integer = e.MarginBounds.Width
        Dim mContentArea As Rectangle
        Dim mLastY As Integer

        mPageCount += 1

        mPrintFoldingMark(e, b.OriginAtMargins)

        If mArticleNoWidth = 0 Then
            CalculateColumnWidths(mOrders, e, mCulture, mRightMargin)
        End If

        mContentArea = mPrintHeader2(e, mRightMargin, mCulture)
        mLastY = mContentArea.Top

        e.HasMorePages = mPrintOrderLines(mLastY, mRightMargin, mContentArea.Bottom, e, mCulture)
        If Not e.HasMorePages Then
            e.HasMorePages = mPrintFooterNoGiro2(e, mLastY, mContentArea.Bottom, mRightMargin, mCulture)
        End If
    End Sub

    ''' <summary>
    ''' Prints one attachment page with a logo, heading, customer block, the message text and a
    ''' company footer. It never sets HasMorePages, so the job ends after this page.
    ''' </summary>
    Private Sub mPrintDocument_PrintMessage(sender As Object, e As Printing.PrintPageEventArgs)
        Dim mCalcCulture = mCulture

        Dim mRightMargin As Single = e.MarginBounds.Width
        Dim mLastY As Integer = 0
        Dim mLogoHeight As Integer = 80
        Dim mLogo As Image = mSetup.Logo

        ' A logo on the order template overrides the company logo.
        If mOrders(0).OrderTemplate.Logo IsNot Nothing Then mLogo = mOrders(0).OrderTemplate.Logo

        If mLogo IsNot Nothing Then
            ' The logo is scaled to 80 high and capped at 260 wide, keeping its aspect ratio. A
            ' 400×100 image gives width 320, which is capped to 260, so the height becomes 65.
            Dim mLogowidth As Integer = mLogoHeight * mLogo.Width / mLogo.Height
            If mLogowidth > 260 Then
                mLogowidth = 260
                mLogoHeight = mLogowidth * mLogo.Height / mLogo.Width
            End If
            Dim mLogoX = 0
            e.Graphics.DrawImage(mLogo, New RectangleF(mLogoX, mLastY, mLogowidth, mLogoHeight))
        End If

        ' The heading goes at the top right (x 500) regardless of the logo's size.
        mLastY = 0
        If mAmount < 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AttachmentFor", mCalcCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", mCalcCulture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, mLastY)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AttachmentFor", mCalcCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", mCalcCulture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, mLastY)
        End If
        mLastY += LrgFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d. MMMM yyyy", mCalcCulture), StdFont, Brushes.Black, 500, mLastY)

        ' The customer number sits one line above y 117, so the address block that follows starts
        ' at 117.
        mLastY = 117 - StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 19, mLastY)
        mLastY += StdFont.GetHeight(e.Graphics)

        ' A positive subscription number adds a 1.5 cm × 0.8 cm image (about 59 × 31 hundredths of
        ' an inch) and a Code128 barcode of "2", the four-digit subscription number, the service
        ' level, "0" and the customer number.
        If mSetupPrinting.EASubscriptionNo > 0 Then
            e.Graphics.DrawImage(My.Resources.EA, 19, mLastY, 1.5 / 2.54 * 100, 0.8 / 2.54 * 100)
            ' On custom resolutions not divisible by 100, the barcode is rendered at a
            ' whole-number scale and drawn at device resolution. The position is converted back so
            ' it lands near x 85: at 360 dpi the factor is 4, giving x = 100/360·85·4 ≈ 94.
            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                Dim mDpiFactor As Integer = e.Graphics.DpiX / 100
                Dim mReversedBitmap = Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mOrders(0).Customer.CustomerNo, 31, mDpiFactor, False, False)
                mReversedBitmap.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                e.Graphics.DrawImage(mReversedBitmap, New PointF(100 / e.Graphics.DpiX * 85 * mDpiFactor, 100 / e.Graphics.DpiY * (mLastY + 9) * mDpiFactor))
            Else
                e.Graphics.DrawImage(Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mOrders(0).Customer.CustomerNo, 31, 1, False, False), 85, mLastY + 9)
            End If

            ' Moves below the 0.8 cm image, which is about 31.5 units tall, before printing the
            ' address.
            mLastY += 32
        End If

        e.Graphics.DrawString(mOrders(0).GetCustomer.Name, StdFont, Brushes.Black, 19, mLastY)
        mLastY += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.ContactOnInvoice AndAlso mOrders(0).GetCustomer.Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer.Contact, StdFont, Brushes.Black, 19, mLastY)
            mLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress, StdFont, Brushes.Black, 19, mLastY)
        mLastY += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress2, StdFont, Brushes.Black, 19, mLastY)
            mLastY += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingZip & "  " & mOrders(0).GetCustomer.MailingCity, StdFont, Brushes.Black, 19, mLastY)
        mLastY += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingCountry.Name, StdFont, Brushes.Black, 19, mLastY)

        ' A fixed band at y 250 holds two rules and a beige bar with the centred caption. The
        ' message text starts 10 units below it.
        mLastY = 250
        e.Graphics.DrawLine(Pens.Black, 0, mLastY, mRightMargin, mLastY)
        mLastY += 1
        e.Graphics.FillRectangle(Brushes.Beige, 0, mLastY, mRightMargin, LrgFont.Height)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceMessage", mCalcCulture), StdFont, Brushes.Black, New RectangleF(0, mLastY, mRightMargin, LrgFont.Height), Center)
        mLastY += LrgFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, 0, mLastY, mRightMargin, mLastY)
        mLastY += 10

        ' The footer bottom is the printable bottom, limited to 20 units above the page bottom
        ' minus the top margin. It is then raised by one bold and two normal lines for the three
        ' footer lines. For example, a 1169 page with a top margin of 100 caps the bottom at 1049.
        Dim mFooterY As Integer = e.PageSettings.PrintableArea.Bottom
        If mFooterY > e.PageBounds.Bottom - e.MarginBounds.Top - 20 Then
            mFooterY = e.PageBounds.Bottom - e.MarginBounds.Top - 20
        End If

        mFooterY -= FrmBldFont.GetHeight(e.Graphics) + (FrmFont.GetHeight(e.Graphics) * 2)
        Dim mSglLine As Integer = mFooterY
        e.Graphics.DrawLine(Pens.Black, 0, mSglLine, e.MarginBounds.Width, mSglLine)
        e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, mSglLine, mRightMargin, FrmBldFont.GetHeight(e.Graphics)), Center)

        mSglLine += FrmBldFont.GetHeight(e.Graphics)
        ' Optional address, visiting-address, phone and fax parts are joined with " - " on one
        ' centred line.
        Dim mFooterMessage As String = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
        If mSetup.VisitingAddress <> String.Empty Then
            mFooterMessage &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", mCalcCulture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
        End If
        If mSetup.Telephone <> String.Empty Then mFooterMessage &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCalcCulture) & ": " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then mFooterMessage &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCalcCulture) & ": " & mSetup.Telefax
        e.Graphics.DrawString(mFooterMessage, FrmFont, Brushes.Black, New RectangleF(0, mSglLine, mRightMargin, mSglLine), Center)
        mSglLine += FrmFont.GetHeight(e.Graphics)
        mFooterMessage = String.Empty

        If mSetup.CompanyEmail <> String.Empty Then mFooterMessage &= mSetup.CompanyEmail
        If mSetup.CompanyWeb <> String.Empty Then mFooterMessage &= " - " & mSetup.CompanyWeb
        If mSetup.CompanyNo <> String.Empty Then mFooterMessage &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCalcCulture) & ": " & mSetup.CompanyNo
        ' Bank identifiers are shown only for non-factored orders.
        If Not mOrders(0).Factoring Then
            If mSetup.IBAN <> String.Empty Then mFooterMessage &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", mCalcCulture) & ": " & mSetup.IBAN
            If mSetup.BIC <> String.Empty Then mFooterMessage &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", mCalcCulture) & ": " & mSetup.BIC
        End If
        e.Graphics.DrawString(mFooterMessage, FrmFont, Brushes.Black, New RectangleF(0, mSglLine, mRightMargin, mSglLine), Center)

        ' The message is measured within the width and the height left between the band and the
        ' footer, so longer text is cut to that box. It is then drawn centred horizontally.
        Dim mMessageSize = e.Graphics.MeasureString(mMessage, StdFont, New SizeF(mRightMargin, mFooterY - mLastY - 2))
        e.Graphics.DrawString(mMessage, StdFont, Brushes.Black, New RectangleF((mRightMargin - mMessageSize.Width) / 2, mLastY, mMessageSize.Width, mMessageSize.Height))
    End Sub

    ''' <summary>
    ''' Runs once per print job, before any page, including a preview followed by a real print. It
    ''' resets every paging counter and column measurement so the page handlers start from the first
    ''' order and line.
    ''' </summary>
    Private Sub mPrintDocument_BeginPrint(sender As Object, e As Printing.PrintEventArgs) Handles mPrintDocument.BeginPrint
        Dim mPaper As PaperSize

        mCurrentLine = 0
        mCurrentOrder = 0
        mPageCount = 0
        ' -1 matches no order id, so the first order is treated as not yet having a header
        ' printed.
        mLastHeaderOrderId = -1
        mInfoHeaderOrderId = -1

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

        ' A4 is taken from the printer's own list when available. The fallback is 827 × 1169
        ' hundredths of an inch, which is 8.27 × 11.69 inches.
        If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
            For Each mPaper In mPrintDocument.PrinterSettings.PaperSizes
                If mPaper.Kind = PaperKind.A4 Then
                    mPrintDocument.DefaultPageSettings.PaperSize = mPaper
                    Exit For
                End If
            Next
            '13-11-2020 Don't check RawKind, if the printer defines a similar paper with other size, we don't want that
            If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                mPrintDocument.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169) 'Custom size to ensure correctly configured on the printer and in the Windows subsystem (WMS) .
                '13-11-2020 The "AdjustPrinterPaperSize" function looks at the raw-kind.
                'If the printer defines a similarly named paper in another size, we take the wrong paper
                mPrintDocument.DefaultPageSettings.PaperSize.RawKind = PaperKind.A4
            End If
        End If
        ' Layout coordinates assume portrait, so landscape is switched off.
        If mPrintDocument.DefaultPageSettings.Landscape Then
            mPrintDocument.DefaultPageSettings.Landscape = False
        End If

    End Sub

End Class
