' Draws one A4 page of a cash receipt each time the print event fires, and resumes from where the
' previous page stopped. Every call redraws the page header, the customer and order details and
' the column headings. It then walks a sequence of thirteen numbered sections: info text, order
' lines, VAT, discounts, payments, change and tips, credit note, loyalty text, receipt texts,
' barcode, control code and QR code. Four class fields hold the position between calls:
' mCurrentSection, mCurrentLine, mCurrentPos and mCurrentPosCounter. When the next block does not
' fit above the footer, the method sets HasMorePages and returns with those fields left untouched,
' so the next call continues at the same section, line, sub-part or character offset.
Imports PELLANOR
Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class PrintCashOrder

    ''' <summary>
    ''' PrintPage handler for the A4 layout. It relies on the class state listed above, on fields
    ''' filled by the caller (mOrder, mSetup, mSetupPrinting, mImage, the receipt and control-code
    ''' fields and the mode flags) and on the column positions from CalculateColumnWidths. Text is
    ''' placed top-down by advancing a running y. Each section first works out the height it needs
    ''' and compares it with the top of the footer, so a block that does not fit is moved whole to
    ''' the next page.
    ''' </summary>
    Private Sub CashRecieptA4_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' Every font request names a face and size plus a second face and size; which of the two
        ' is used is decided inside GetFont. All fonts and formats are rebuilt on every page call.
        Dim mdSmall As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
        Dim mdSmallBold As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
        Dim mdLarge As Font = PrintOrderDocument.GetFont("Calibri", 16.5, FontStyle.Bold, "Arial", 15)
        Dim mdLargeNormal As Font = PrintOrderDocument.GetFont("Calibri", 15, FontStyle.Regular, "Arial", 15)
        ' The centred format is used for titles, notices, the signature text and the barcode
        ' caption. The right-aligned format is used for every numeric column.
        Dim mdCenter As New StringFormat()
        mdCenter.Alignment = StringAlignment.Center
        Dim mdRight As New StringFormat()
        mdRight.Alignment = StringAlignment.Far
        ' Clears all format flags on the right-aligned format so it only aligns and adds no
        ' wrapping or clipping options.
        mdRight.FormatFlags = 0
        Dim mdMedium As Font = PrintOrderDocument.GetFont("Calibri", 13, FontStyle.Bold, "Arial", 12)
        Dim mdExtraSmall As Font = PrintOrderDocument.GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)
        ' Fixed-pitch font, used only for the free-form receipt text in section 9, so that
        ' column-aligned text in it stays aligned.
        Dim mdReciept As Font = PrintOrderDocument.GetFont("Lucida Sans Typewriter", 8, FontStyle.Regular, "Lucida Console", 8)
        '
        Dim y As Integer = 10
        '
        Dim mnImgWidth As Integer
        Dim mnHeigh As Integer
        Dim mnPlaceX As Integer
        Dim mnTmpY As Integer
        Dim mnTmpY2 As Integer
        Dim mbCashAutomated As Boolean
        Dim mnPrintWidth As Single
        Dim mnRoundField As Decimal
        Dim mnHeighOfFooter As Single
        ' The printable width drives every right-hand and centred position below. For example, the
        ' header labels sit at mnPrintWidth - 250 and the totals values at mnPrintWidth - 100.
        Dim mdPrintArea As RectangleF = e.PageSettings.PrintableArea
        mnPrintWidth = mdPrintArea.Width
        ' Draws the company footer at the bottom of the page and returns the y where it begins.
        ' Every body section checks y plus its height against this value before drawing anything.
        mnHeighOfFooter = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, mCulture)

        ' Column headings, quantities, discounts and line prices use this fixed Norwegian culture.
        ' Totals formatted with "n" alone follow the thread's current culture, and some labels use
        ' mCulture instead.
        Dim mdItemCulture As New System.Globalization.CultureInfo("nb-NO")

        ' Column positions and widths are class fields. They are measured only while
        ' mArticleNoWidth is still zero, so the layout measured on the first page is reused on
        ' later pages and every page lines up.
        If mArticleNoWidth = 0 Then
            CalculateColumnWidths(mOrder, e, mdItemCulture, mnPrintWidth, mdSmall)
        End If

        ' Counts the pages produced. It is incremented once per call, because each call renders
        ' exactly one page.
        mPageCount += 1

        ' With no logo image, the company name is printed in its place at the top left.
        If mImage Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, mdLargeNormal, Brushes.Black, 0, y)
        Else
            ' The logo's drawn height starts at 80, and its width follows from the image's aspect
            ' ratio. mnHeigh holds the width and mnImgWidth holds the height, as the rectangle
            ' below shows.
            mnImgWidth = 80
            mnHeigh = ((mnImgWidth * mImage.Width) / mImage.Height)
            ' Wide logos are capped at 260 wide, and the height is recomputed to keep the ratio.
            ' For example, a 400 x 100 image gives 80 * 400 / 100 = 320, which is capped to 260,
            ' and the height becomes 260 * 100 / 400 = 65. Results are rounded when stored in the
            ' Integer variables.
            If (mnHeigh > 260) Then
                mnHeigh = 260
                mnImgWidth = ((mnHeigh * mImage.Height) / mImage.Width)
            End If
            mnPlaceX = 0
            e.Graphics.DrawImage(mImage, New RectangleF(mnPlaceX, y, mnHeigh, mnImgWidth))
        End If
        '
        y = 110
        e.Graphics.DrawString(mOrder.Customer.Name, mdSmallBold, Brushes.Black, 20, y)
        y += mdSmallBold.Height
        e.Graphics.DrawString(mOrder.Customer.MailingAddress, mdSmall, Brushes.Black, 20, y)
        y += mdSmall.Height
        e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, mdSmall, Brushes.Black, 20, y)
        y += mdSmall.Height
        ' Remembers where the customer block ends, plus 5. The body must not start above this
        ' point.
        mnTmpY2 = y + 5
        ' Jumps back up to draw the right-hand detail column from y = 20. Labels sit at width -
        ' 250, and values go in 100-wide boxes at width - 130, so long values are clipped or
        ' wrapped inside them.
        y = 20
        e.Graphics.DrawString("Dato:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        ' When the invoice date is unset, the current time is printed in both the date and the
        ' time rows.
        e.Graphics.DrawString(mOrder.InvoiceDate.GetValueOrDefault(Now).ToShortDateString, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        e.Graphics.DrawString("Klokke:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        e.Graphics.DrawString(mOrder.InvoiceDate.GetValueOrDefault(Now).ToShortTimeString, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        e.Graphics.DrawString("Ordrenr:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        e.Graphics.DrawString(mOrder.ID, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        e.Graphics.DrawString("Vår ref:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        e.Graphics.DrawString(mOrder.Employee.Name, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        e.Graphics.DrawString("Deres ref:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        e.Graphics.DrawString(mOrder.YourRef, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        e.Graphics.DrawString("Merket:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        e.Graphics.DrawString(mOrder.Reference, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        e.Graphics.DrawString("Kasseid:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        ' The till id is the licence number joined to the order's group id with a dash.
        e.Graphics.DrawString(mSetup.LicenceNo & "-" & mOrder.SelviFenGroup.ID, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        e.Graphics.DrawString("Kvitteringsid:", mdSmall, Brushes.Black, mnPrintWidth - 250, y)
        e.Graphics.DrawString(mReceiptNo, mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 130, y, 100, mdSmall.Height))
        y += mdSmall.Height
        ' Titles and notices are centred across the full width, starting 60 above the bottom of
        ' the detail column. For example, if the column ends at y = 182, the first title starts at
        ' 122 and overlaps the lower detail rows. mnTmpY is used only for this stacking; it does
        ' not move the body start.
        mnTmpY = y - 60
        ' A payout confirmation title takes priority over mName. In both branches the title
        ' advances by the large font height, even when the medium font was used, which leaves a
        ' fixed gap before any following notice.
        If mPayoutSignature Then
            e.Graphics.DrawString("Bekreftelse på utbetaling", mdMedium, Brushes.Black, New RectangleF(0, mnTmpY, mnPrintWidth, mdMedium.GetHeight(e.Graphics)), mdCenter)
            mnTmpY += mdLarge.GetHeight(e.Graphics)
        ElseIf mName <> String.Empty Then
            ' mName is printed larger when the receipt is marked as not valid, so that it matches
            ' the large notice printed beneath it.
            If mNotValidAsReceipt Then
                e.Graphics.DrawString(mName, mdLarge, Brushes.Black, New RectangleF(0, mnTmpY, mnPrintWidth, mdLarge.GetHeight(e.Graphics)), mdCenter)
            Else
                e.Graphics.DrawString(mName, mdMedium, Brushes.Black, New RectangleF(0, mnTmpY, mnPrintWidth, mdMedium.GetHeight(e.Graphics)), mdCenter)
            End If
            mnTmpY += mdLarge.GetHeight(e.Graphics)
        End If

        ' The copy and not-a-receipt notices stack under the title, each preceded by a 5-unit gap.
        If mCopy Then
            mnTmpY += 5
            e.Graphics.DrawString("KOPI", mdLarge, Brushes.Black, New RectangleF(0, mnTmpY, mnPrintWidth, mdLarge.GetHeight(e.Graphics)), mdCenter)
            mnTmpY += mdLarge.GetHeight(e.Graphics)
        End If

        If mNotValidAsReceipt Then
            mnTmpY += 5
            e.Graphics.DrawString("IKKE KVITTERING FOR KJØP", mdLarge, Brushes.Black, New RectangleF(0, mnTmpY, mnPrintWidth, mdLarge.GetHeight(e.Graphics)), mdCenter)
            mnTmpY += mdLarge.GetHeight(e.Graphics)
        End If

        ' For a credit note, a heading and a barcode of its external number are drawn below the
        ' detail column using the main y. These are skipped if no number is stored.
        If mOrder.RefundNote Then
            y += 5
            e.Graphics.DrawString("Tilgodelapp", mdMedium, Brushes.Black, New RectangleF(0, y, mnPrintWidth, mdMedium.Height), mdCenter)
            y += mdMedium.Height
            Dim refundNo = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
            If Not String.IsNullOrEmpty(refundNo) Then
                ' The scaled branch below is taken when the printer reports a custom resolution
                ' whose X value is not a multiple of 100.
                If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso Not e.PageSettings.PrinterResolution.X Mod 100 = 0 Then
                    'Windows XP version of Microsoft XP PostScript Language Printer Driver does not have a Draft resolution of 72 dpi.
                    'Instead the Custom 100x100 resolution is reported, which is very hard to select in Word etc.
                    'Use the resolution as the scale factor instead, replace with 72 dpi code otherwise.
                    Dim scaleFactor = CInt(e.Graphics.DpiX / 100)
                    ' An external number that passes the GTIN-13 check is drawn as an EAN-13
                    ' barcode; any other number is drawn as Code 128. In both cases the bar height
                    ' is 30 and the size is multiplied by scaleFactor.
                    Dim bmp As Bitmap
                    If Ean.IsGTIN13(refundNo) Then
                        bmp = Ean.GetEan13(refundNo, 30, scaleFactor)
                    Else
                        bmp = Code128.GetCode128(refundNo, 30, scaleFactor, False, False)
                    End If
                    ' Gives the bitmap the device DPI. The drawing point is then multiplied by 100
                    ' / DPI * scaleFactor. For example, at 300 DPI scaleFactor is 3 and 100 / 300
                    ' * 3 = 1, so the page coordinates are used unchanged.
                    bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                    e.Graphics.DrawImage(bmp, New PointF(100 / e.Graphics.DpiX * CInt((mnPrintWidth - bmp.Width) / 2.0F) * scaleFactor, (100 / e.Graphics.DpiY * y * scaleFactor)))
                    y += bmp.Height
                Else
                    Dim bmp As Bitmap
                    If Ean.IsGTIN13(refundNo) Then
                        bmp = Ean.GetEan13(refundNo, 30, 1)
                    Else
                        bmp = Code128.GetCode128(refundNo, 30, 1, False, False)
                    End If
                    ' On ordinary resolutions the barcode is drawn unscaled and centred
                    ' horizontally by its pixel width.
                    e.Graphics.DrawImage(bmp, CInt((mnPrintWidth - bmp.Width) / 2.0F), y)
                    y += bmp.Height
                End If
            End If
        End If

        ' The body starts below whichever is lower: the customer block or the right column plus
        ' any credit-note barcode.
        If y < mnTmpY2 Then
            y = mnTmpY2
        End If

        e.Graphics.DrawLine(Pens.Black, 0, y, mnPrintWidth, y)
        y += 1
        ' The column-heading band: a rule, a beige strip one small line tall holding the headings,
        ' and another rule. Every page gets it, because this code runs before the section loop.
        e.Graphics.FillRectangle(Brushes.Beige, 0, y, mnPrintWidth, mdSmall.Height)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", mdItemCulture), mdSmall, Brushes.Black, mArticleNoPos, y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", mdItemCulture), mdSmall, Brushes.Black, mDescriptionPos, y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mCountPos, y, mCountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
        ' The discount column heading appears only when CalculateColumnWidths gave the column a
        ' non-zero width.
        If mDiscountWidth > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mDiscountPos, y, mDiscountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
        End If

        ' With NetReceipt set, the price and amount headings drop the "with tax" wording, to match
        ' the net values printed in the lines.
        If Not mSetupPrinting.NetReceipt Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
        End If
        y += mdSmall.Height
        e.Graphics.DrawLine(Pens.Black, 0, y, mnPrintWidth, y)
        y += 5
        ' Works out the change owed: the order amount negated and rounded to 2 decimals, plus
        ' every cash payment. For example, an amount of 95.50 paid with 100 gives -95.50 + 100 =
        ' 4.50. The value is local, so it is recomputed on every page call.
        mnRoundField = Decimal.Round(Decimal.Negate(mOrder.Amount), 2, MidpointRounding.AwayFromZero)
        For Each mCashAutomate In mOrder.CashPayments
            ' The change label later says "Automat" if any payment came from a cash machine.
            If mCashAutomate.CashPaymentType = CashPayment.CashPaymentTypes.CashPaymentAutomat Then mbCashAutomated = True
            mnRoundField += mCashAutomate.Amount
        Next

        ' The section state machine. Each Case either finishes its section and falls through to
        ' the reset at the bottom, or returns early with HasMorePages set. An early return keeps
        ' mCurrentSection and the counters so the next page resumes inside the same section.
        While mCurrentSection < 13
            Select Case mCurrentSection
                Case 0               '*************************************'Print info
                    ' An empty or whitespace-only info text, or the NoCashOrderInfo setting, skips
                    ' the section without drawing anything.
                    If mOrder.Info.Trim = String.Empty OrElse mSetupPrinting.NoCashOrderInfo Then
                        'No info, proceed to next section
                    Else
                        If y + mdSmall.GetHeight(e.Graphics) > mnHeighOfFooter Then
                            e.HasMorePages = True
                            Return
                        Else
                            Dim s As String
                            ' mCurrentPosCounter is the character offset already printed on
                            ' earlier pages. Zero means the info text starts from its beginning.
                            If mCurrentPosCounter = 0 Then
                                s = mOrder.Info.Trim()
                            Else
                                s = mOrder.Info.Trim().Substring(mCurrentPosCounter)
                            End If

                            ' LineLimit makes the measurement count only lines that fit whole
                            ' inside the box. The tab stop is set to the width of seven zeros in
                            ' the small font.
                            Dim tabs As New StringFormat(StringFormatFlags.LineLimit)
                            tabs.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", mdSmall).Width})

                            Dim mCustomeristCounter As Integer
                            ' The box runs from the description column to the amount column and
                            ' down to the footer. mCustomeristCounter receives the number of
                            ' characters that fit. For example, if 180 of 250 characters fit, 180
                            ' are drawn and the offset becomes 180 for the next page.
                            Dim sz = e.Graphics.MeasureString(s, mdSmall, New SizeF(mAmountPos - mDescriptionPos, mnHeighOfFooter - y), tabs, mCustomeristCounter, Nothing)
                            e.Graphics.DrawString(s, mdSmall, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), sz), tabs)
                            If mCustomeristCounter < s.Length Then
                                'To much, print next page
                                mCurrentPosCounter += mCustomeristCounter
                                e.HasMorePages = True
                                Return
                            End If
                            ' Adds 5 units of spacing before the order lines.
                            y += sz.Height + 5
                        End If
                    End If
                Case 1 '*************************************************************OrderLines
                    ' Loops over the order lines from mCurrentLine. That index survives a page
                    ' break, so lines already printed are not repeated.
                    While mCurrentLine < mOrder.OrderLines.Count
                        ' A line is printed unless its article is hidden on invoices and its net
                        ' amount is zero. A hidden article that still carries an amount is always
                        ' shown.
                        If Not mOrder.OrderLines(mCurrentLine).Article.HideOnInvoice OrElse mOrder.OrderLines(mCurrentLine).NetAmount <> 0 Then
                            ' Each line has four sub-parts, numbered in mCurrentPos: the main row,
                            ' serial numbers, gift-card numbers and the line info. Each sub-part
                            ' can be resumed on its own.
                            While mCurrentPos < 4
                                Select Case mCurrentPos
                                    Case 0 'Line
                                        ' The description wraps at the column width. The row is
                                        ' moved to the next page unless both one text line and the
                                        ' full wrapped description fit above the footer.
                                        Dim szDescription = e.Graphics.MeasureString(mOrder.OrderLines(mCurrentLine).Description, mdSmall, CInt(mDescriptionWidth))
                                        If y + mdSmall.GetHeight(e.Graphics) > mnHeighOfFooter OrElse y + szDescription.Height > mnHeighOfFooter Then
                                            e.HasMorePages = True
                                            Return
                                        End If
                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).ArticleNo, mdSmall, Brushes.Black, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mdSmall.GetHeight(e.Graphics)))
                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Description, mdSmall, Brushes.Black, New RectangleF(mDescriptionPos, y, mDescriptionWidth, szDescription.Height))
                                        ' The quantity is shown with up to three decimals and no
                                        ' trailing zeros. For example, 2.5 prints as "2,5" in
                                        ' nb-NO.
                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Count.ToString("0.###", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mCountPos, y, mCountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
                                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Article.Unit.Name, mdSmall, Brushes.Black, New RectangleF(mUnitPos, y, mUnitWidth, mdSmall.GetHeight(e.Graphics)))
                                        ' A discount is printed only when its column exists and
                                        ' the line has a non-zero discount. The format adds a
                                        ' literal percent sign, so 12.5 prints as "12,5%".
                                        If mDiscountWidth > 0 AndAlso mOrder.OrderLines(mCurrentLine).Discount <> 0 Then
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Discount.ToString("#.##'%'", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mDiscountPos, y, mDiscountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
                                        End If
                                        ' Net receipts show net price and amount. Lines whose VAT
                                        ' base is a contribution still show the gross values.
                                        If Not mSetupPrinting.NetReceipt OrElse mOrder.OrderLines(mCurrentLine).VatBase = VatBase.Contribution Then
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Price.ToString("n", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Amount.ToString("n", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
                                        Else
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).NetPrice.ToString("n", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).NetAmount.ToString("n", mdItemCulture), mdSmall, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mdSmall.GetHeight(e.Graphics)), mdRight)
                                        End If
                                        ' Advances by the taller of the wrapped description and
                                        ' one small line.
                                        If szDescription.Height > mdSmall.GetHeight(e.Graphics) Then
                                            y += szDescription.Height
                                        Else
                                            y += mdSmall.GetHeight(e.Graphics)
                                        End If
                                    Case 1 'Serial numbers
                                        ' mCurrentPosCounter indexes the next serial number. It
                                        ' persists across a page break, so the list continues
                                        ' where it stopped.
                                        While mCurrentPosCounter < mOrder.OrderLines(mCurrentLine).SerialNumbers.Count
                                            If y + mdSmall.GetHeight(e.Graphics) > mnHeighOfFooter Then
                                                e.HasMorePages = True
                                                Return
                                            End If
                                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).SerialNumbers(mCurrentPosCounter).SerialNo, mdSmall, Brushes.Black, mDescriptionPos, y)
                                            y += mdSmall.GetHeight(e.Graphics)
                                            mCurrentPosCounter += 1
                                        End While
                                    Case 2 'Gift cards
                                        ' Gift-card numbers are listed only for the article
                                        ' configured as the centralized gift card. They are
                                        ' fetched again on each call and indexed by the same
                                        ' counter.
                                        If mOrder.OrderLines(mCurrentLine).Article.ID = mSetup.CentralizedGiftCardId Then
                                            Dim giftCardNumbers As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, mOrder.OrderLines(mCurrentLine).ID)
                                            While mCurrentPosCounter < giftCardNumbers.Count
                                                If y + mdSmall.GetHeight(e.Graphics) > mnHeighOfFooter Then
                                                    e.HasMorePages = True
                                                    Return
                                                End If
                                                e.Graphics.DrawString(giftCardNumbers(mCurrentPosCounter), mdSmall, Brushes.Black, mDescriptionPos, y)
                                                y += mdSmall.GetHeight(e.Graphics)
                                                mCurrentPosCounter += 1
                                            End While
                                        End If
                                    Case 3 'Line info
                                        If mOrder.OrderLines(mCurrentLine).Info <> String.Empty Then
                                            ' Line info needs at least one extra-small line of
                                            ' room before any of it is drawn.
                                            If y + mdExtraSmall.GetHeight(e.Graphics) > mnHeighOfFooter Then
                                                e.HasMorePages = True
                                                Return
                                            End If
                                            Dim sInfo As String
                                            ' As with the order info, a non-zero counter means
                                            ' part of this text was printed on an earlier page,
                                            ' and printing continues from that character offset.
                                            If mCurrentPosCounter = 0 Then
                                                sInfo = mOrder.OrderLines(mCurrentLine).Info
                                            Else
                                                sInfo = mOrder.OrderLines(mCurrentLine).Info.Substring(mCurrentPosCounter)
                                            End If

                                            Dim tabs As New StringFormat(StringFormatFlags.LineLimit)
                                            tabs.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", mdExtraSmall).Width})

                                            Dim mnCharsFitted As Integer
                                            Dim linesFilled As Integer
                                            ' Measured with LineLimit inside the
                                            ' description-to-amount box, down to the footer.
                                            ' Characters that do not fit are carried to the next
                                            ' page through mCurrentPosCounter.
                                            Dim sz = e.Graphics.MeasureString(sInfo, mdExtraSmall, New SizeF(mAmountPos - mDescriptionPos, mnHeighOfFooter - y), tabs, mnCharsFitted, linesFilled)
                                            e.Graphics.DrawString(sInfo, mdExtraSmall, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), sz), tabs)
                                            If mnCharsFitted < sInfo.Length Then
                                                mCurrentPosCounter += mnCharsFitted
                                                e.HasMorePages = True
                                                Return
                                            End If
                                            y += sz.Height
                                        End If
                                End Select
                                ' Moving to the next sub-part resets the per-sub-part counter.
                                ' This is why every sub-part can start counting from zero.
                                mCurrentPosCounter = 0
                                mCurrentPos += 1
                            End While
                        End If
                        ' Clears the sub-part state after each line, including hidden lines,
                        ' before moving to the next line.
                        mCurrentPos = 0
                        mCurrentPosCounter = 0
                        mCurrentLine += 1
                    End While

                Case 2 '*************************************************************Alle mva satser
                    ' The whole VAT block is kept on one page. It needs room for one row per VAT
                    ' rate plus three rows: a spacer, the sum and the total. If it does not fit,
                    ' it moves to the next page whole.
                    Dim mVatSpecifications As List(Of VatSpecification) = mOrder.VatSpecification
                    If y + mdSmall.GetHeight(e.Graphics) * (mVatSpecifications.Count + 3) > mnHeighOfFooter Then
                        e.HasMorePages = True
                        Return
                    Else
                        y += mdSmall.GetHeight(e.Graphics)
                        ' Net layout: the net sum first, then VAT per rate, then the bold total.
                        If mSetupPrinting.NetReceipt Then
                            e.Graphics.DrawString("Sum", mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 200, y, 100, mdSmall.Height), mdRight)

                            ' When a non-deductible VAT entry exists, its VAT is added to the net
                            ' sum. This shows that VAT as part of the cost.
                            Dim vatNotDeductable = VatSpecification.GetNotDecuctable(mOrder.VatSpecification)
                            If vatNotDeductable IsNot Nothing Then
                                e.Graphics.DrawString((mOrder.NetAmount + vatNotDeductable.Vat).ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                            Else
                                e.Graphics.DrawString(mOrder.NetAmount.ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                            End If
                            y += mdSmall.GetHeight(e.Graphics)
                            ' With a single rate, the VAT base is left out of the label. With
                            ' several rates, each label includes its own base in parentheses.
                            ' Non-standard entries show zero VAT.
                            If mVatSpecifications.Count = 1 Then
                                If mVatSpecifications(0).VatType = VatSpecification.VatTypes.Standard Then
                                    e.Graphics.DrawString(mVatSpecifications(0).Percentage.ToString("0.#") & "% mva", mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 400, y, 300, mdSmall.Height), mdRight)
                                    e.Graphics.DrawString((mVatSpecifications(0).Vat).ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                                Else
                                    e.Graphics.DrawString("Ikke fradragsberettiget", mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 400, y, 300, mdSmall.Height), mdRight)
                                    e.Graphics.DrawString((0).ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                                End If
                                y += mdSmall.GetHeight(e.Graphics)
                            Else
                                For Each m As VatSpecification In mVatSpecifications
                                    If m.VatType = VatSpecification.VatTypes.Standard Then
                                        e.Graphics.DrawString(m.Percentage.ToString("0.#") & "% mva (" & m.Base.ToString("n") & ")", mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 400, y, 300, mdSmall.Height), mdRight)
                                        e.Graphics.DrawString((m.Vat).ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                                    Else
                                        e.Graphics.DrawString("Ikke fradragsberettiget (" & m.Amount.ToString("n") & ")", mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 400, y, 300, mdSmall.Height), mdRight)
                                        e.Graphics.DrawString((0).ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                                    End If
                                    y += mdSmall.GetHeight(e.Graphics)
                                Next
                            End If

                            e.Graphics.DrawString("Totalt", mdSmallBold, Brushes.Black, New RectangleF(mnPrintWidth - 200, y, 100, mdSmall.Height), mdRight)
                            e.Graphics.DrawString(mOrder.Amount.ToString("n"), mdSmallBold, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                            y += mdSmallBold.GetHeight(e.Graphics)
                        Else
                            ' Gross layout: the bold total comes first, followed after a blank
                            ' line by "of which" rows showing each rate's VAT.
                            e.Graphics.DrawString("Totalt", mdSmallBold, Brushes.Black, New RectangleF(mnPrintWidth - 200, y, 100, mdSmall.Height), mdRight)
                            e.Graphics.DrawString(mOrder.Amount.ToString("n"), mdSmallBold, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                            y += mdSmall.GetHeight(e.Graphics) * 2
                            For Each m As VatSpecification In mVatSpecifications
                                If m.VatType = VatSpecification.VatTypes.Standard Then
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfWhich", mCulture) & " " & m.Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & m.Amount.ToString("n") & ")", mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 400, y, 300, mdSmall.Height), mdRight)
                                    e.Graphics.DrawString((m.Vat).ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                                Else
                                    e.Graphics.DrawString("Ikke fradragsberettiget " & m.Amount.ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 400, y, 300, mdSmall.Height), mdRight)
                                End If
                                y += mdSmall.GetHeight(e.Graphics)
                            Next
                        End If
                    End If

                Case 3
                    ' The discount summary appears only when the setting is enabled and the shared
                    ' pro-version flag is set.
                    If mSetupPrinting.SpecifyDiscounts AndAlso Setup.SharedProVersion Then
                        Dim nSumOfDiscounts As Decimal = 0D

                        For Each mOrderLine In mOrder.OrderLines
                            If mOrderLine.Discount <> 0 Then
                                ' The discount is the list value minus the charged amount. For
                                ' example, 2 x 100.00 charged 180.00 gives 20.00, which is printed
                                ' as -20.00.
                                nSumOfDiscounts += (mOrderLine.Count * mOrderLine.Price) - mOrderLine.Amount
                            End If
                        Next

                        If nSumOfDiscounts <> 0 Then
                            y += mdSmall.GetHeight(e.Graphics)
                            ' This section checks against the page's bottom bound
                            ' (PageBounds.Bottom) instead of the top of the footer.
                            If y + mdSmall.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Return
                            Else
                                ' The label is right-aligned to end at width - 100, and the value
                                ' to end at the full width, by passing those x positions with the
                                ' far-aligned format.
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SumOfDiscounts", mCulture), mdSmall, Brushes.Black, mnPrintWidth - 100, y, mdRight)
                                e.Graphics.DrawString((-nSumOfDiscounts).ToString("n", mCulture), mdSmall, Brushes.Black, mnPrintWidth, y, mdRight)
                            End If

                            y += mdSmall.GetHeight(e.Graphics)
                        End If
                    End If

                Case 4 '*************************************************************Cash payments

                    ' The reserved height is two blank lines plus the wrapped height of each
                    ' non-zero payment's name at 130 wide, so the whole payment list fits on one
                    ' page.
                    Dim mnCashSectionHeight As Single = mdSmall.GetHeight(e.Graphics) * 2
                    For Each mCash In mOrder.CashPayments
                        If (mCash.Amount <> 0) Then
                            Dim s = e.Graphics.MeasureString(mCash.GetLocalizedName(mCulture), mdSmall, 130)
                            mnCashSectionHeight += s.Height
                        End If
                    Next
                    If y + mnCashSectionHeight > mnHeighOfFooter Then
                        e.HasMorePages = True
                        Return
                    Else
                        ' Zero-amount payments are left out both here and in the height estimate
                        ' above, so the estimate matches what is drawn.
                        y += mdSmall.GetHeight(e.Graphics) * 2
                        For Each mCash In mOrder.CashPayments
                            If (mCash.Amount <> 0) Then
                                Dim s = e.Graphics.MeasureString(mCash.GetLocalizedName(mCulture), mdSmall, 130)
                                e.Graphics.DrawString(mCash.GetLocalizedName(mCulture), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 200, y, s.Width, s.Height))
                                e.Graphics.DrawString(mCash.Amount.ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                                If s.Height > mdSmall.GetHeight(e.Graphics) Then
                                    y += s.Height
                                Else
                                    y += mdSmall.GetHeight(e.Graphics)
                                End If
                            End If
                        Next
                    End If
                Case 5 '*************************************************************Tips og tilbake
                    ' The height starts at 2 for the divider. It grows by one label height for
                    ' each payment with a tip, and by one line when change will be shown.
                    Dim mnTipsAndBaekSectionHeight As Single = 2
                    Dim mnTipsAmount As Decimal = 0
                    For Each mCash In mOrder.CashPayments
                        If (mCash.Tip <> 0) Then
                            mnTipsAndBaekSectionHeight += e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), mdSmall, 100).Height
                            mnTipsAmount += mCash.Tip
                        End If
                    Next
                    ' The change row is reserved only if change remains after the tips are taken
                    ' off. For example, 4.50 change with a 2.00 tip leaves 2.50, so the row is
                    ' reserved.
                    If Not mOrder.RefundNote AndAlso mnRoundField - mnTipsAmount > 0 Then mnTipsAndBaekSectionHeight += mdSmall.GetHeight(e.Graphics)
                    If y + mnTipsAndBaekSectionHeight > mnHeighOfFooter Then
                        e.HasMorePages = True
                        Return
                    Else
                        ' The divider above the totals is drawn whenever change was positive
                        ' before the tips were subtracted.
                        If mnRoundField > 0 Then
                            e.Graphics.DrawLine(Pens.Black, mnPrintWidth - 200, y, mnPrintWidth, y)
                            y += 2
                        End If
                        For Each mCash In mOrder.CashPayments
                            If (mCash.Tip <> 0) Then
                                Dim s = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), mdSmall, 100)
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 200, y, s.Width, s.Height))
                                e.Graphics.DrawString(mCash.Tip.ToString("n", mCulture), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                                If s.Height > mdSmall.GetHeight(e.Graphics) Then
                                    y += s.Height
                                Else
                                    y += mdSmall.Height
                                End If
                                ' Each tip is taken out of the change, so the change row and
                                ' section 6 see only what is left.
                                mnRoundField -= mCash.Tip
                            End If
                        Next
                        ' Credit notes never show change. The remaining positive balance is
                        ' printed in section 6 as the amount due to the customer.
                        If Not mOrder.RefundNote AndAlso mnRoundField > 0 Then
                            If mbCashAutomated Then
                                e.Graphics.DrawString("Tilbake (Automat)", mdSmall, Brushes.Black, mnPrintWidth - 200, y)
                            Else
                                e.Graphics.DrawString("Tilbake", mdSmall, Brushes.Black, mnPrintWidth - 200, y)
                            End If
                            e.Graphics.DrawString(mnRoundField.ToString("n"), mdSmall, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdSmall.Height), mdRight)
                            y += mdSmall.Height
                        End If
                    End If
                Case 6 '*************************************************************BeløpTilgode
                    Dim mnPayoutSignatureSectionHeight As Single = 0
                    ' A credit note with a positive balance needs its amount, a signature gap and
                    ' a date line. A negative order needing a payout signature reserves space for
                    ' the signature and phone lines instead.
                    If mOrder.RefundNote AndAlso mnRoundField > 0 Then
                        mnPayoutSignatureSectionHeight += 10 + mdMedium.GetHeight(e.Graphics) + 35 + 5 + mdSmall.GetHeight(e.Graphics)
                    ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
                        mnPayoutSignatureSectionHeight += 40 + mdSmall.GetHeight(e.Graphics) * 3
                    End If
                    If y + mnPayoutSignatureSectionHeight > mnHeighOfFooter Then
                        e.HasMorePages = True
                        Return
                    Else
                        If mOrder.RefundNote AndAlso mnRoundField > 0 Then
                            y += 10
                            e.Graphics.DrawString("Beløp tilgode", mdMedium, Brushes.Black, mnPrintWidth - 200, y)
                            e.Graphics.DrawString(mnRoundField.ToString("n"), mdMedium, Brushes.Black, New RectangleF(mnPrintWidth - 100, y, 100, mdMedium.Height), mdRight)
                            y += mdMedium.GetHeight(e.Graphics)
                            y += 35
                            e.Graphics.DrawLine(Pens.Black, mnPrintWidth / 2 - 100, y, mnPrintWidth / 2 + 100, y)
                            y += 5
                            ' Under the signature rule it prints today's date, not the invoice
                            ' date, with the name of the order's employee.
                            e.Graphics.DrawString(Date.Today.ToShortDateString & ", " & Order.Employee.Name, mdSmall, Brushes.Black, New RectangleF(0, y, mnPrintWidth, mdSmall.Height), mdCenter)
                            y += mdSmall.GetHeight(e.Graphics)
                            ' Sets the receipt text to the credit-note text with its field and
                            ' date codes filled in. Section 8 prints mReceiptText, so this must
                            ' run before it.
                            mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
                        ElseIf mOrder.Amount < 0 AndAlso mPayoutSignature Then
                            ' The payout signature block is a 35-unit gap, a 200-wide centred
                            ' rule, the caption, a blank line and a line for the customer's phone
                            ' number.
                            y += 35
                            e.Graphics.DrawLine(Pens.Black, mnPrintWidth / 2 - 100, y, mnPrintWidth / 2 + 100, y)
                            y += 5
                            e.Graphics.DrawString("Kundens signatur", mdSmall, Brushes.Black, mnPrintWidth / 2 - 100, y)
                            y += mdSmall.GetHeight(e.Graphics) * 2
                            e.Graphics.DrawString("Kundens tlf:", mdSmall, Brushes.Black, mnPrintWidth / 2 - 100, y)
                            y += mdSmall.GetHeight(e.Graphics)
                        End If
                    End If

                Case 7 '*************************************************************ExternalLoyalty
                    ' A small line of spacing is added every time this section runs, even when
                    ' there is no loyalty text, and again if the section resumes after a page
                    ' break.
                    y += mdSmall.Height
                    ' Loyalty text is printed only outside payout mode, and only when the order
                    ' has a loyalty reference and a template is configured. The codes in the
                    ' template are filled in by ReplaceLoyaltyCodes.
                    If Not mPayoutSignature AndAlso Not String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) AndAlso Not String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) Then
                        Dim loyaltyString = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)
                        Dim tabs As New StringFormat()
                        ' Tab stops at 100 and then every 100 more. The text is measured at full
                        ' width and centred using its measured width.
                        tabs.SetTabStops(0, {100, 100})
                        Dim sz = e.Graphics.MeasureString(loyaltyString, mdSmall, CInt(mnPrintWidth), tabs)
                        If y + sz.Height > mnHeighOfFooter Then
                            e.HasMorePages = True
                            Return
                        Else
                            e.Graphics.DrawString(loyaltyString, mdSmall, Brushes.Black, New RectangleF((mnPrintWidth - sz.Width) / 2, y, sz.Width, sz.Height), tabs)
                            y += sz.Height + 10
                        End If
                    End If

                Case 8 '*************************************************************Kvitteringstekst
                    If Not mPayoutSignature AndAlso mReceiptText <> String.Empty Then
                        ' The receipt text is measured at full page width and printed centred. It
                        ' is never split, so a text taller than the remaining space moves to the
                        ' next page whole.
                        Dim sz = e.Graphics.MeasureString(mReceiptText, mdSmall, CInt(mnPrintWidth))
                        If y + sz.Height > mnHeighOfFooter Then
                            e.HasMorePages = True
                            Return
                        Else
                            e.Graphics.DrawString(mReceiptText, mdSmall, Brushes.Black, New RectangleF(0, y, mnPrintWidth, sz.Height), mdCenter)
                            y += sz.Height
                        End If
                    End If
                Case 9 '*************************************************************Kvitteringstekst
                    ' The order's own receipt text is printed in the fixed-pitch font. Within this
                    ' section mCurrentPos is reused as a character offset into it, and that offset
                    ' survives page breaks.
                    If Not mPayoutSignature AndAlso Order.RecieptText <> String.Empty Then
                        ' Needs 10 units plus two text lines free before starting. Less than that
                        ' would leave almost nothing on this page.
                        If y + 10 + mdReciept.GetHeight(e.Graphics) * 2 > mnHeighOfFooter Then
                            e.HasMorePages = True
                            Return
                        Else
                            y += 10
                            Dim mnCharsFitted As Integer
                            Dim linesFilled As Integer
                            ' Measures what fits between y and the footer, counting whole lines
                            ' only. The drawn block is centred by its measured width.
                            Dim sztmp = e.Graphics.MeasureString(Order.RecieptText.Substring(mCurrentPos), mdReciept, New SizeF(mnPrintWidth, mnHeighOfFooter - y), New StringFormat(StringFormatFlags.LineLimit), mnCharsFitted, linesFilled)
                            e.Graphics.DrawString(Order.RecieptText.Substring(mCurrentPos), mdReciept, Brushes.Black, New RectangleF((mnPrintWidth - sztmp.Width) / 2, y, sztmp.Width, sztmp.Height))

                            ' Whatever did not fit is carried to the next page by advancing the
                            ' offset. For example, 400 characters with 300 fitted leaves the
                            ' offset at 300.
                            If mnCharsFitted < Order.RecieptText.Substring(mCurrentPos).Length Then
                                mCurrentPos += mnCharsFitted
                                e.HasMorePages = True
                                Return
                            End If

                            y += sztmp.Height
                        End If
                    End If
                Case 10 '*************************************************************BarCode
                    If Not mPayoutSignature Then
                        ' Reserves 10 units of spacing, 30 for the bars and one caption line.
                        If y + 10 + 30 + mdExtraSmall.GetHeight(e.Graphics) > mnHeighOfFooter Then
                            e.HasMorePages = True
                            Return
                        Else
                            y += 10
                            Dim bmp As Bitmap
                            ' The same custom-resolution scaling used for the credit-note barcode,
                            ' applied here to a Code 128 barcode of the order id.
                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso Not e.PageSettings.PrinterResolution.X Mod 100 = 0 Then
                                Dim scaleFactor = CInt(e.Graphics.DpiX / 100)
                                bmp = Code128.GetCode128(mOrder.ID, 30, scaleFactor, False, False)
                                bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                e.Graphics.DrawImage(bmp, New PointF(100 / e.Graphics.DpiX * CInt((mnPrintWidth - bmp.Width) / 2) * scaleFactor, (100 / e.Graphics.DpiY * y * scaleFactor)))
                            Else
                                bmp = Code128.GetCode128(mOrder.ID, 30, 1, False, False)
                                e.Graphics.DrawImage(bmp, CInt((mnPrintWidth - bmp.Width) / 2), y)
                            End If
                            ' The caption is raised 10 units into the bitmap's lower margin, so it
                            ' sits tight under the bars.
                            y += bmp.Height - 10
                            e.Graphics.DrawString(mOrder.ID, mdExtraSmall, Brushes.Black, New RectangleF(0, y, mnPrintWidth, mdExtraSmall.Height), mdCenter)
                            y += mdExtraSmall.GetHeight(e.Graphics)
                        End If
                    End If
                Case 11
                    If Not mPayoutSignature Then
                        ' The control-unit block is printed only when GetUseCleanCash is on. It
                        ' needs four label lines plus the wrapped height of the control code.
                        If SetupUI.GetUseCleanCash() Then
                            Dim szCode = e.Graphics.MeasureString(mControlCode, mdSmall, CInt(mnPrintWidth))
                            If y + 10 + (mdSmall.GetHeight(e.Graphics) * 4) + szCode.Height > mnHeighOfFooter Then
                                e.HasMorePages = True
                                Return
                            Else
                                y += 10
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId, mdSmall, Brushes.Black, 0, y)
                                y += mdSmall.GetHeight(e.Graphics)
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptId, mdSmall, Brushes.Black, 0, y)
                                y += mdSmall.GetHeight(e.Graphics)
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId, mdSmall, Brushes.Black, 0, y)
                                y += mdSmall.GetHeight(e.Graphics)
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ControlCode", mCulture) & ":", mdSmall, Brushes.Black, 0, y)
                                y += mdSmall.GetHeight(e.Graphics)
                                ' The control code wraps at the full page width inside the box
                                ' measured above.
                                e.Graphics.DrawString(mControlCode, mdSmall, Brushes.Black, New RectangleF(0, y, mnPrintWidth, szCode.Height))
                            End If

                        End If
                    End If
                Case 12 '*************************************************************Bestilt i app.
                    ' The QR block applies only to receipts marked as not valid, when the shared
                    ' option is not Hide and the order has a positive id.
                    If Not mPayoutSignature AndAlso mNotValidAsReceipt AndAlso (SetupPrinting.SharedQrOnTempReceipt <> QrOnTempReceipt.Hide AndAlso mOrder.ID > 0) Then
                        ' Like section 3, this section checks against the page's bottom bound
                        ' instead of the footer. It reserves the same 10 + 30 + one caption line
                        ' as the barcode.
                        If y + 10 + 30 + mdExtraSmall.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                            e.HasMorePages = True
                            Return
                        Else
                            y += 10
                            ' The Url option adds "pay" to the prompt, naming payment as one of
                            ' the things the code can be used for.
                            If SetupPrinting.SharedQrOnTempReceipt = QrOnTempReceipt.Url Then
                                e.Graphics.DrawString("Ønsker du å se status, betale eller se kvittering for ordren?", mdExtraSmall, Brushes.Black, New RectangleF(0, y, mnPrintWidth, mdExtraSmall.Height), mdCenter)
                            Else
                                e.Graphics.DrawString("Ønsker du å se status eller kvittering for ordren?", mdExtraSmall, Brushes.Black, New RectangleF(0, y, mnPrintWidth, mdExtraSmall.Height), mdCenter)
                            End If
                            y += mdExtraSmall.GetHeight(e.Graphics)
                            e.Graphics.DrawString("Skann QR koden under på mobilen :)", mdExtraSmall, Brushes.Black, New RectangleF(0, y, mnPrintWidth, mdExtraSmall.Height), mdCenter)
                            y += mdExtraSmall.GetHeight(e.Graphics)
                            y += 5
                            'QR Code
                            Dim bmp = (New QrCode).Encode(MobilePayment.Vipps.ShortUrl("http://orders.example/SettleOrder.aspx?code2=" & PELLANOR.Encrypting.EncryptAsUrlToken(Setup.SharedLicenceNo & ControlChars.Tab & PELLANOR.Database.GetServerAndDbName() & ControlChars.Tab & mOrder.ID, "TOKEN_KEY_PLACEHOLDER")), 1, 0)
                            ' A fixed 100 DPI bitmap resolution sets the size the QR image is
                            ' drawn at, and it is then centred by its pixel width.
                            bmp.SetResolution(100, 100)
                            e.Graphics.DrawImage(bmp, CInt((mnPrintWidth - bmp.Width) / 2), y)
                            y += bmp.Height
                        End If
                    End If
            End Select
            ' Reached only when a section finishes. The counters are cleared and the next section
            ' starts from zero.
            mCurrentLine = 0
            mCurrentPos = 0
            mCurrentPosCounter = 0
            mCurrentSection += 1
        End While
        ' Every section has been printed. Resetting to zero means the next print run of this
        ' object starts at the info section, with HasMorePages left at its default.
        mCurrentSection = 0

    End Sub

End Class
