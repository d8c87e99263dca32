' Draws a cash-order receipt page by page for a System.Drawing print job: a shop header, order
' details, the order lines, VAT and totals, payments, change, signatures and a series of optional
' footers. One PrintPage handler runs once per physical page and keeps its place in class fields.
' When a page fills up, it sets HasMorePages and returns, and the next call resumes at the same
' section, order line, line part and item or character offset. Column widths are measured on the
' first call and reused on later pages, and the shop header is drawn only on the page where the
' page counter reaches one. When the last of the fourteen sections completes, the section index
' returns to zero and the job ends.
#If Not NETCF Then
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Text

Imports AltalioBackOffice

Partial Public Class PrintCashOrder

    ''' <summary>
    ''' Handler for the PrintPage event, run once per page. The header appears only if mPageCount is
    ''' zero when the first page is requested, and the column measurement runs only while
    ''' mWidestAmount is zero. Progress between calls is held in mCurrentSection, mCurrentLine,
    ''' mCurrentPos and mCurrentPosCounter, so these must be zero at the start of a job.
    ''' </summary>
    Private Sub CashReciept_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        ' Each GetFont call passes a preferred family, style and size, followed by a second family
        ' and size. The 8, 10, 12 and 15 point variants serve small labels, body text, the receipt
        ' number heading and the large heading text.
        Dim fontReceiptNameBig As Font = PrintOrderDocument.GetFont("Trebuchet MS", 8, FontStyle.Bold, "Arial", 8)
        Dim fontReceiptContent As Font = PrintOrderDocument.GetFont("Trebuchet MS", 10, FontStyle.Regular, "Arial", 10)
        Dim fontReceiptContentBold As Font = PrintOrderDocument.GetFont("Trebuchet MS", 10, FontStyle.Bold, "Arial", 10)
        Dim fontReceiptNameOther As Font = PrintOrderDocument.GetFont("Trebuchet MS", 15, FontStyle.Bold, "Arial", 15)
        ' Built directly at 50 points and used only for the large trailing digits of the order ID
        ' in section 9.
        Dim fontOrderId As Font = New Font("Arial", 50, FontStyle.Regular)
        ' The centred and far-aligned formats are shared by every section below. Right-aligned
        ' values are drawn either into a box ending at the column edge or at a single x
        ' coordinate, which then acts as the right edge.
        Dim drawFormatCenter As StringFormat = New StringFormat()
        drawFormatCenter.Alignment = StringAlignment.Center
        Dim drawFormatRight As StringFormat = New StringFormat()
        drawFormatRight.Alignment = StringAlignment.Far
        drawFormatRight.FormatFlags = CType(0, StringFormatFlags)
        Dim fontReceiptNumber As Font = PrintOrderDocument.GetFont("Trebuchet MS", 12, FontStyle.Bold, "Arial", 12)
        Dim fontAny As Font = PrintOrderDocument.GetFont("Trebuchet MS", 8, FontStyle.Regular, "Arial", 8)
        ' Fixed-pitch font used only for the order's receipt text in section 10.
        Dim fontTestText As Font = PrintOrderDocument.GetFont("Lucida Sans Typewriter", 8, FontStyle.Regular, "Lucida Console", 8)

        ' yPos is the top of the next row and restarts at zero on every page. xPos stays zero, so
        ' rows start at the left edge and full-width boxes run from 0 to width.
        Dim yPos As Integer = 0
        Dim xPos As Integer = 0
        ' Usable width in the graphics page units, taken from the visible clip. Every
        ' right-aligned column is measured back from this value.
        Dim width As Integer = CInt(e.Graphics.VisibleClipBounds.Width)

        ' Column measurement runs only while mWidestAmount is zero. The block always leaves
        ' mWidestAmount at 5 or more, because the padding is added even when mLines is empty.
        ' Later pages of the same job therefore skip the block and reuse the widths.
        If mWidestAmount = 0 Then
            'Finding column defaults
            'Widest count is only 0 if setting is to print counts on separate lines
            mWidestCount = 0
            ' mWidestDiscount stays zero unless the discount pass below runs, so no discount space
            ' is taken from the description width.
            mWidestDiscount = 0

            ' mExtraLine selects the order-line layout. When True, count, price and discount go on
            ' a second, indented row under each description. When False, each line is a single row
            ' with count, description, an optional discount or VAT column, and the amount.
            mExtraLine = mSetupPrinting.ExtraCashOrderLine
            For Each lineInfo As OrderLinePrintInfo In mLines
                ' Amounts are measured with the culture's "n" format, the same text drawn later,
                ' so the column fits every printed amount. Example: widths 42.3 and 55.8 give a
                ' maximum of 55.8, which becomes 60.8 after the padding below.
                Dim measuredSize As SizeF = e.Graphics.MeasureString(lineInfo.Amount.ToString("n", mCulture), fontReceiptContent)
                Dim width2 As Single = measuredSize.Width
                If width2 > mWidestAmount Then
                    mWidestAmount = width2
                End If
            Next
            mWidestAmount += 5

            ' The checks below can only switch to the two-row layout, never back. Each one runs
            ' only while the single-row layout is still possible.
            If mExtraLine = False Then
                ' With VAT printing on, the single-row layout uses its one extra strip for VAT. A
                ' discount would then have no column, so any discounted line forces the two-row
                ' layout.
                If mSetupPrinting.SpecifyVatOnReceipt Then
                    For Each line As OrderLinePrintInfo In mLines
                        If line.Discount <> 0 Then
                            mExtraLine = True
                            Exit For
                        End If
                    Next
                End If

                If mExtraLine = False Then
                    For Each lineInfo As OrderLinePrintInfo In mLines
                        ' Counts print with up to three decimals and no trailing zeros: 2 prints
                        ' as 2, 1.5 as 1.5 and 0.125 as 0.125.
                        Dim measuredSize As SizeF = e.Graphics.MeasureString(lineInfo.Count.ToString("0.###", mCulture), fontReceiptContent)
                        Dim width2 As Single = measuredSize.Width
                        If width2 > mWidestCount Then
                            mWidestCount = width2
                        End If
                    Next
                    mWidestCount += 5
                    ' A count column wider than 30 units after padding would squeeze the
                    ' description, so the layout switches to two rows; for example, a measured 26
                    ' becomes 31. The two-row branch does not use mWidestCount.
                    If mWidestCount > 30 Then mExtraLine = True
                End If


                ' Only discounted lines are measured. If none is discounted, mWidestDiscount stays
                ' zero and the description keeps that space. The value is measured with an
                ' explicit sign pattern, so the column allows for a leading sign.
                If mExtraLine = False Then
                    'Max discount is 100.00 % = 7 characters
                    For Each line As OrderLinePrintInfo In mLines
                        If line.Discount <> 0 Then
                            Dim measuredSize As SizeF = e.Graphics.MeasureString(line.Discount.ToString("+0.##'%';-0.##'%'", mCulture), fontReceiptContent)
                            Dim width2 As Single = measuredSize.Width
                            If width2 > mWidestDiscount Then mWidestDiscount = width2
                        End If
                    Next
                End If
            End If
        End If


        ' mPageCount counts calls within a job and is not reset in this method. The header block
        ' runs only on the call where it equals 1.
        mPageCount = mPageCount + 1

        If mPageCount = 1 Then
            'First page:
            Dim logoHeight As Integer = 80
            If Not mImage Is Nothing Then
                Dim logoWidth As Integer = CInt(logoHeight * mImage.Width / mImage.Height)
                If logoWidth > 280 Then
                    logoWidth = 260
                    logoHeight = CInt(logoWidth * mImage.Height / mImage.Width)
                End If
                ' Centres the logo in the span from xPos to width. With width 280 and a logo 260
                ' wide, the left edge is 140 - 130 = 10.
                Dim x As Integer = CInt((((width - xPos) / 2) - (logoWidth / 2)) + xPos)
                e.Graphics.DrawImage(mImage, New RectangleF(x, yPos, logoWidth, logoHeight))
                yPos += logoHeight
            End If
            'Navn
            e.Graphics.DrawString(mSetup.Name, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
            yPos += fontReceiptContent.Height
            If Not (mSetup.Name2 = String.Empty) Then
                e.Graphics.DrawString(mSetup.Name2, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
                yPos += fontReceiptContent.Height
            End If
            'Adresse
            Dim measuredSize As SizeF = e.Graphics.MeasureString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fontReceiptContent)
            ' If street address, post code and city do not fit on one line at the page width, the
            ' street goes on one line and post code with city on the next. In both branches, the
            ' step after End If moves past the last address line.
            If measuredSize.Width > width Then
                e.Graphics.DrawString(mSetup.MailingAddress, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                e.Graphics.DrawString(mSetup.MailingZip & " " & mSetup.MailingCity, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
            Else
                e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
            End If
            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
            'Telf
            Dim phoneString As String = String.Empty
            ' Phone and fax share one line. Each part appears only when its setup value is
            ' non-empty, and the whole line is skipped when both are empty. Labels come from the
            ' localized resources for mCulture.
            If mSetup.Telephone <> String.Empty Then
                phoneString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
            End If

            If Not mSetup.Telefax = String.Empty Then
                If Not (phoneString = String.Empty) Then
                    phoneString = phoneString & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
                Else
                    phoneString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
                End If
            End If
            If Not phoneString = String.Empty Then
                e.Graphics.DrawString(phoneString, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
                yPos += fontReceiptContent.Height
            End If
            ' An over-wide company number is drawn into a box two lines high so it can wrap, and
            ' yPos gets one extra line. A line that fits uses a single-line box.
            measuredSize = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, fontReceiptContent)
            If measuredSize.Width > width Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, (fontReceiptContent.GetHeight(e.Graphics) * 2)), drawFormatCenter)
                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
            End If
            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))


            ' Title selection: a payout confirmation gets a fixed heading. Otherwise mName is
            ' shown when it is set, in the 15 point font when the slip is not valid as a receipt
            ' and in the 12 point font when it is. A 5-unit gap precedes each title and each
            ' notice below.
            If mPayoutSignature Then
                yPos += 5
                e.Graphics.DrawString("Bekreftelse på utbetaling", fontReceiptNumber, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptNumber.GetHeight(e.Graphics)), drawFormatCenter)
                yPos += fontReceiptNumber.GetHeight(e.Graphics)
            ElseIf Not mName = String.Empty Then
                yPos += 5
                If mNotValidAsReceipt Then
                    e.Graphics.DrawString(mName, fontReceiptNameOther, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptNameOther.GetHeight(e.Graphics)), drawFormatCenter)
                    yPos += fontReceiptNameOther.GetHeight(e.Graphics)
                Else
                    e.Graphics.DrawString(mName, fontReceiptNumber, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptNumber.GetHeight(e.Graphics)), drawFormatCenter)
                    yPos += fontReceiptNumber.GetHeight(e.Graphics)
                End If
            End If
            If mCopy Then
                yPos += 5
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture), fontReceiptNameOther, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptNameOther.GetHeight(e.Graphics)), drawFormatCenter)
                yPos += fontReceiptNameOther.GetHeight(e.Graphics)
            End If
            If mNotValidAsReceipt Then
                yPos += 5
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture), fontReceiptNameOther, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptNameOther.GetHeight(e.Graphics)), drawFormatCenter)
                yPos += fontReceiptNameOther.GetHeight(e.Graphics)
            End If

            ' Credit notes get a heading. If an external reference holds a centralized credit note
            ' number for this order, a 30-high barcode of that number follows. The barcode is
            ' EAN-13 when the number passes the GTIN-13 check and Code 128 otherwise.
            If Order.RefundNote Then
                yPos += 5
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture), fontReceiptNumber, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptNumber.Height), drawFormatCenter)
                yPos += fontReceiptNumber.Height
                Dim noteNo As String = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
                If Not String.IsNullOrEmpty(noteNo) Then
                    ' A custom printer resolution whose X value is not a multiple of 100 gets a
                    ' barcode rendered at an integer scale of DpiX / 100. Other resolutions get a
                    ' scale-1 bitmap drawn directly. Example: DpiX 203 gives scale CInt(2.03) = 2.
                    If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                        'e.Graphics.DpiX is read from printer
                        Dim scale As Integer = CInt(e.Graphics.DpiX / 100)
                        Dim bitmap As Bitmap
                        If PELLANOR.Ean.IsGTIN13(noteNo) Then
                            bitmap = PELLANOR.Ean.GetEan13(noteNo, 30, scale)
                        Else
                            bitmap = PELLANOR.Code128.GetCode128(noteNo, 30, scale)
                        End If
                        ' Tagging the bitmap with the printer DPI makes DrawImage size it by
                        ' physical resolution. The left position is half the free width, times 100
                        ' / DpiX, times the scale. With width 280, bitmap width 180 and DpiX 203,
                        ' that is 50 * 0.4926 * 2, about 49.3.
                        bitmap.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                        e.Graphics.DrawImage(bitmap, New PointF(100 / e.Graphics.DpiX * CInt((width - bitmap.Width) / 2) * scale, 100 / e.Graphics.DpiY * yPos * scale))
                        yPos += bitmap.Height
                    Else
                        Dim barcode As Bitmap
                        If PELLANOR.Ean.IsGTIN13(noteNo) Then
                            barcode = PELLANOR.Ean.GetEan13(noteNo, 30, 1)
                        Else
                            barcode = PELLANOR.Code128.GetCode128(noteNo, 30, 1)
                        End If
                        e.Graphics.DrawImage(barcode, CInt((width - barcode.Width) / 2), yPos)
                        yPos += barcode.Height
                    End If
                End If
            End If

            'Line before info
            yPos += 5
            ' Rule between the shop header and the order details, with 5 units above and below.
            e.Graphics.DrawLine(Pens.Black, xPos, yPos, width, yPos)
            yPos += 5
            ' Pages narrower than 220 units use three rows: short date with order number, time
            ' with receipt id, then POS id. Wider pages use two rows: general date-time with order
            ' number, then POS id with receipt id. The invoice date is used when present and the
            ' current time otherwise. Left texts start at x 0, and right texts are right-aligned
            ' in a full-width box so both share a row.
            If width < 220 Then
                'DateTime Now
                e.Graphics.DrawString(mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("d", mCulture), fontReceiptContent, Brushes.Black, 0, yPos)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & CStr(mOrder.ID), fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatRight)
                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                e.Graphics.DrawString(mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("t", mCulture), fontReceiptContent, Brushes.Black, 0, yPos)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & CStr(mReceiptNo), fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatRight)
                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                ' The POS id is the licence number and the group ID joined by a hyphen.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mSetup.LicenceNo & "-" & CStr(mOrder.SelviFenGroup.ID), fontReceiptContent, Brushes.Black, 0, yPos)
                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
            Else
                'DateTime Now
                e.Graphics.DrawString(mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g", mCulture), fontReceiptContent, Brushes.Black, 0, yPos)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & CStr(mOrder.ID), fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatRight)
                yPos = CInt((yPos + fontReceiptContent.Height))
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mSetup.LicenceNo & "-" & CStr(mOrder.SelviFenGroup.ID), fontReceiptContent, Brushes.Black, 0, yPos)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & CStr(mReceiptNo), fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatRight)
                yPos = CInt((yPos + fontReceiptContent.Height))
            End If


            ' Customer name, followed by the customer number in parentheses.
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & Order.Customer.Name & " (" & Order.Customer.CustomerNo & ")", fontReceiptContent, Brushes.Black, 0, yPos)
            yPos = CInt((yPos + fontReceiptContent.Height))
            ' Customer address lines are indented 50 units. They print only when the setup asks
            ' for them, and each line only when it has non-blank content. The phone line joins
            ' Telephone and Phone through DivideByComma and appears when either is non-blank.
            If mSetupPrinting.AddressOnReceipt Then
                If Not Order.Customer.MailingAddress.Trim = String.Empty Then
                    e.Graphics.DrawString(Order.Customer.MailingAddress, fontReceiptContent, Brushes.Black, 50, yPos)
                    yPos = CInt((yPos + fontReceiptContent.Height))
                End If
                If Not Order.Customer.MailingZip.Trim = String.Empty OrElse Not Order.Customer.MailingCity.Trim = String.Empty Then
                    e.Graphics.DrawString(Order.Customer.MailingZip & " " & Order.Customer.MailingCity, fontReceiptContent, Brushes.Black, 50, yPos)
                    yPos = CInt((yPos + fontReceiptContent.Height))
                End If
                If Not Order.Customer.Telephone.Trim = String.Empty OrElse Not Order.Customer.Phone.Trim = String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & DivideByComma(Order.Customer.Telephone, Order.Customer.Phone), fontReceiptContent, Brushes.Black, 50, yPos)
                    yPos = CInt((yPos + fontReceiptContent.Height))
                End If
            End If
            ' The our-reference line always prints with the employee's name. The reference and
            ' your-reference lines print only when non-blank.
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & Order.Employee.Name, fontReceiptContent, Brushes.Black, 0, yPos)
            yPos = CInt((yPos + fontReceiptContent.Height))
            If Not Order.Reference.Trim = String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & Order.Reference, fontReceiptContent, Brushes.Black, 0, yPos)
                yPos = CInt((yPos + fontReceiptContent.Height))
            End If
            If Not Order.YourRef.Trim = String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture) & ": " & Order.YourRef, fontReceiptContent, Brushes.Black, 0, yPos)
                yPos = CInt((yPos + fontReceiptContent.Height))
            End If
            'Line before salesline
            yPos += 5
            ' Rule between the order details and the order lines.
            e.Graphics.DrawLine(Pens.Black, xPos, yPos, width, yPos)
            yPos += 1
            ' With VAT specification on, a VAT column heading is right-aligned in the 40-unit
            ' strip just left of the amount column, the same strip the order lines use. Another
            ' rule follows it.
            If mSetupPrinting.SpecifyVatOnReceipt Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontReceiptContent, Brushes.Black, New RectangleF((width - mWidestAmount - 40), yPos, 40, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                e.Graphics.DrawLine(Pens.Black, xPos, yPos, width, yPos)
                yPos += 1
            End If
            ' The 4-unit gap ends the header. On later pages, content starts at yPos 0.
            yPos += 4
        End If

        'Payments
        Dim amount As Decimal = Decimal.Round(Decimal.Negate(mOrder.Amount), 2, MidpointRounding.AwayFromZero)
        Dim isPurchaseWithCashout As Boolean
        ' amount starts as the order total negated and rounded to two decimals, halves away from
        ' zero. Adding each payment leaves what was paid beyond the total. Example: total 187.50
        ' with payments of 150 and 50 gives -187.50 + 200 = 12.50. It is rebuilt on every page
        ' call, and any Cashout payment sets isPurchaseWithCashout.
        For Each pay As CashPayment In mOrder.CashPayments
            If pay.CashPaymentType = CashPayment.CashPaymentTypeEnum.Cashout Then
                isPurchaseWithCashout = True
            End If
            amount = Decimal.Add(amount, pay.Amount)
        Next
        ' Each Case either finishes, so the counters below are cleared and the next section
        ' starts, or finds too little room before e.PageBounds.Bottom. In that case it sets
        ' HasMorePages and leaves mCurrentSection unchanged, so the next page retries it. The
        ' sections share mCurrentLine, mCurrentPos and mCurrentPosCounter, which is why those are
        ' cleared between sections.
        Do While mCurrentSection < 14
            Select Case mCurrentSection
                ' The order's info text prints unless it is blank or turned off in the printing
                ' setup. Room for one line must be left before any of it is drawn.
                Case 0
                    'Info - CashOrderInfo
                    If (Not mOrder.Info.Trim = String.Empty) AndAlso (Not mSetupPrinting.NoCashOrderInfo) Then
                        If (yPos + fontReceiptContent.GetHeight(e.Graphics)) > e.PageBounds.Bottom Then
                            e.HasMorePages = True : Exit Sub
                        Else
                            Dim temp As String
                            ' mCurrentPosCounter is the character offset already printed on
                            ' earlier pages. The rest is taken from the trimmed text.
                            If mCurrentPosCounter = 0 Then
                                temp = mOrder.Info.Trim
                            Else
                                temp = mOrder.Info.Trim.Substring(mCurrentPosCounter)
                            End If
                            ' LineLimit keeps partial lines out of the measurement, so charsFitted
                            ' counts only characters on whole lines. The box is 60 units narrower
                            ' than the page and as tall as the remaining space. The tab stop
                            ' equals the width of seven zeros.
                            Dim drawformat As StringFormat = New StringFormat(StringFormatFlags.LineLimit)
                            drawformat.SetTabStops(0, {e.Graphics.MeasureString("0000000", fontReceiptContent).Width})

                            Dim charsFitted, linesFilled As Integer
                            ' Example: if 320 of a 500-character note fit, mCurrentPosCounter
                            ' becomes 320 and a new page is requested. The next call prints from
                            ' character 320.
                            Dim measure As SizeF = e.Graphics.MeasureString(temp, fontReceiptContent, New SizeF(width - 60, e.PageBounds.Bottom - yPos), drawformat, charsFitted, linesFilled)
                            e.Graphics.DrawString(temp, fontReceiptContent, Brushes.Black, New RectangleF(New PointF(30, yPos), measure), drawformat)

                            If charsFitted < temp.Length Then
                                mCurrentPosCounter += charsFitted
                                e.HasMorePages = True
                                Return
                            Else
                                ' Once the text is fully printed, yPos moves past the measured
                                ' height plus a 5-unit gap.
                                yPos = CInt(yPos + measure.Height + 5)
                            End If
                        End If
                    End If
                Case 1
                    'Order lines
                    Do While mCurrentLine < mLines.Count
                        ' A line is skipped only when its article is hidden on invoices and its
                        ' amount is zero. A hidden article with a non-zero amount still prints.
                        If Not mLines(mCurrentLine).Article.HideOnInvoice OrElse mLines(mCurrentLine).Amount <> 0 Then
                            ' Each order line prints in six parts, chosen by mCurrentPos: main
                            ' row, offer price, article number, serial numbers, gift cards and
                            ' line info. A page break inside a part resumes that same part on the
                            ' next page. Parts 3 to 5 keep their item or character offset in
                            ' mCurrentPosCounter, and the other parts redraw from their start.
                            Do While mCurrentPos < 6
                                Select Case mCurrentPos
                                    Case 0
                                        'Description, count and amount
                                        Dim descriptionWidth As Integer = CInt(width - mWidestAmount)
                                        If mSetupPrinting.SpecifyVatOnReceipt Then
                                            descriptionWidth -= 40
                                        End If
                                        If mExtraLine Then
                                            ' Two-row layout with a single-line description. The
                                            ' description is clipped to one line, so two line
                                            ' heights must fit: the description row and the count
                                            ' row.
                                            If mSetupPrinting.SingleLineReceipt Then
                                                If yPos + (fontReceiptContent.GetHeight(e.Graphics) * 2) > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True : Exit Sub
                                                End If
                                                If mSetupPrinting.SpecifyVatOnReceipt Then
                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(xPos + descriptionWidth, yPos, 40, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                End If
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, descriptionWidth, fontReceiptContent.GetHeight(e.Graphics)))
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount, yPos, mWidestAmount, fontReceiptContent.Height), drawFormatRight)
                                                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                                            Else
                                                ' Two-row layout with a wrapped description. The
                                                ' description is measured at descriptionWidth, and
                                                ' the space check adds one line for the count row
                                                ' below it.
                                                Dim descriptionSize As SizeF = e.Graphics.MeasureString(mLines(mCurrentLine).Description, fontReceiptContent, descriptionWidth)
                                                If yPos + fontReceiptContent.GetHeight(e.Graphics) + descriptionSize.Height > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True : Exit Sub
                                                End If
                                                If mSetupPrinting.SpecifyVatOnReceipt Then
                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(descriptionWidth, yPos, 40, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                End If
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, descriptionSize.Width, descriptionSize.Height))
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount, yPos, mWidestAmount, fontReceiptContent.Height), drawFormatRight)
                                                yPos = CInt((yPos + descriptionSize.Height))
                                            End If
                                            ' The second row is indented 20 units and shows count
                                            ' x price, then a star for offer lines, then the
                                            ' negated discount with an explicit sign. Example:
                                            ' count 3, price 40.00 and discount 10 give (3 x 40.00
                                            ' -10%).
                                            Dim countText As New StringBuilder("(")
                                            countText.Append(mLines(mCurrentLine).Count.ToString("0.###", mCulture))
                                            countText.Append(" x ")
                                            countText.Append(mLines(mCurrentLine).Price.ToString("n", mCulture))
                                            If mLines(mCurrentLine).Offer Then
                                                countText.Append("*")
                                            End If
                                            If mLines(mCurrentLine).Discount <> 0 Then
                                                countText.Append(" " & (-mLines(mCurrentLine).Discount).ToString("+0.##'%';-0.##'%'", mCulture))
                                            End If
                                            countText.Append(")")
                                            e.Graphics.DrawString(countText.ToString(), fontReceiptContent, Brushes.Black, xPos + 20, yPos)
                                            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                                        Else
                                            ' Single-row layout: the count column sits at the left
                                            ' edge and the description starts after it, so the
                                            ' description loses both the count and discount
                                            ' widths. Example: 179 - (25 + 35) = 119.
                                            descriptionWidth = CInt(descriptionWidth - (mWidestCount + mWidestDiscount))
                                            ' In single-line mode, each part of the row is clipped
                                            ' to one line height, so one line height is enough for
                                            ' the space check.
                                            If mSetupPrinting.SingleLineReceipt Then
                                                If yPos + fontReceiptContent.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True : Exit Sub
                                                End If
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontReceiptContent, Brushes.Black, New RectangleF(xPos + mWidestCount, yPos, descriptionWidth, fontReceiptContent.GetHeight(e.Graphics)))
                                                e.Graphics.DrawString(mLines(mCurrentLine).Count.ToString("0.###", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, mWidestCount, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount, yPos, mWidestAmount, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                ' The strip left of the amount holds VAT when VAT is
                                                ' specified, and otherwise the line's negated
                                                ' discount when it is non-zero. The offer star is
                                                ' drawn at the left edge of the amount column.
                                                If mSetupPrinting.SpecifyVatOnReceipt Then
                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount - 40, yPos, 40, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                ElseIf mLines(mCurrentLine).Discount <> 0 Then
                                                    e.Graphics.DrawString((-mLines(mCurrentLine).Discount).ToString("0.##'%'", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount - mWidestDiscount, yPos, mWidestDiscount, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                End If
                                                If mLines(mCurrentLine).Offer Then
                                                    e.Graphics.DrawString("*", fontReceiptContent, Brushes.Black, width - mWidestAmount, yPos)
                                                End If
                                                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                                            Else
                                                ' The wrapped description's height sets both the
                                                ' space needed and the row advance. The count and
                                                ' amount stay on the description's first line.
                                                Dim descriptionSize As SizeF = e.Graphics.MeasureString(mLines(mCurrentLine).Description, fontReceiptContent, descriptionWidth)
                                                If yPos + descriptionSize.Height > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True : Exit Sub
                                                End If
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontReceiptContent, Brushes.Black, New RectangleF(xPos + mWidestCount, yPos, descriptionSize.Width, descriptionSize.Height))
                                                e.Graphics.DrawString(mLines(mCurrentLine).Count.ToString("0.###", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, mWidestCount, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount, yPos, mWidestAmount, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                If mSetupPrinting.SpecifyVatOnReceipt Then
                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount - 40, yPos, 40, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                ElseIf mLines(mCurrentLine).Discount <> 0 Then
                                                    e.Graphics.DrawString((-mLines(mCurrentLine).Discount).ToString("0.##'%'", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - mWidestAmount - mWidestDiscount, yPos, mWidestDiscount, fontReceiptContent.GetHeight(e.Graphics)), drawFormatRight)
                                                End If
                                                If mLines(mCurrentLine).Offer Then
                                                    e.Graphics.DrawString("*", fontReceiptContent, Brushes.Black, width - mWidestAmount, yPos)
                                                End If
                                                yPos = CInt((yPos + descriptionSize.Height))
                                            End If
                                        End If
                                    Case 1
                                        'Offer price
                                        If mSetupPrinting.SpecifyOfferPrice AndAlso mLines(mCurrentLine).Offer Then
                                            ' The previous price appears only when enabled, for
                                            ' offer lines whose article was last updated before
                                            ' the invoice date. The line uses fixed wording and
                                            ' formats its numbers with the thread's current
                                            ' culture rather than mCulture.
                                            If mLines(mCurrentLine).Article.LastUpdate < mOrder.InvoiceDate Then
                                                If yPos + fontReceiptContent.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True : Exit Sub
                                                End If
                                                e.Graphics.DrawString(String.Format("Før {0} ({1})", mLines(mCurrentLine).Article.SalesPrice.ToString("n"), mLines(mCurrentLine).Article.OfferAsDiscountPercent.ToString("0,#\%")), fontReceiptContent, Brushes.Black, xPos + 20, yPos)
                                                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                                            End If
                                        End If
                                    ' The space check runs even when the article number is not
                                    ' printed, so a full page can break here before anything in
                                    ' this part is drawn.
                                    Case 2
                                        'Article no
                                        If yPos + fontReceiptContent.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                            e.HasMorePages = True : Exit Sub
                                        End If
                                        If mSetupPrinting.LineWithArticleNo Then
                                            e.Graphics.DrawString(mLines(mCurrentLine).Article.ArticleNo, fontReceiptContent, Brushes.Black, xPos + 20, yPos)
                                            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                                        End If
                                    ' Serial numbers print one per row, indented 30 units.
                                    ' mCurrentPosCounter counts those already printed, so a page
                                    ' break resumes at the next unprinted one.
                                    Case 3
                                        'Serial numbers
                                        Do While mCurrentPosCounter < mLines(mCurrentLine).SerialNumbers.Count
                                            If yPos + fontReceiptContent.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                e.HasMorePages = True : Exit Sub
                                            End If
                                            e.Graphics.DrawString(mLines(mCurrentLine).SerialNumbers(mCurrentPosCounter).SerialNo, fontReceiptContent, Brushes.Black, New RectangleF(xPos + 30, yPos, xPos + 150, fontReceiptContent.GetHeight(e.Graphics)))
                                            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                                            mCurrentPosCounter += 1
                                        Loop
                                    ' For the article set up as the centralized gift card, the
                                    ' card numbers recorded against this order line's OlId are
                                    ' listed like serial numbers. mCurrentPosCounter again tracks
                                    ' how many are done.
                                    Case 4
                                        'Gift cards
                                        If mLines(mCurrentLine).Article.ID = mSetup.CentralizedGiftCardId Then
                                            ' The numbers are fetched again on every call that
                                            ' reaches this part, including resumed pages.
                                            Dim giftCardNumbers As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, mLines(mCurrentLine).OlId)
                                            Do While mCurrentPosCounter < giftCardNumbers.Count
                                                If yPos + fontReceiptContent.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True : Exit Sub
                                                End If
                                                e.Graphics.DrawString(giftCardNumbers(mCurrentPosCounter), fontReceiptContent, Brushes.Black, New RectangleF(xPos + 30, yPos, xPos + 150, fontReceiptContent.Height))
                                                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                                                mCurrentPosCounter += 1
                                            Loop
                                        End If
                                    ' Line info prints in the small 8 point font. It is split
                                    ' across pages by character offset, like the order info in
                                    ' section 0, but no gap follows it.
                                    Case 5
                                        'Line info
                                        If mLines(mCurrentLine).Info <> String.Empty Then
                                            If yPos + fontAny.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                e.HasMorePages = True : Exit Sub
                                            End If
                                            Dim lineInfoText As String
                                            If mCurrentPosCounter = 0 Then
                                                lineInfoText = mLines(mCurrentLine).Info
                                            Else
                                                lineInfoText = mLines(mCurrentLine).Info.Substring(mCurrentPosCounter)
                                            End If
                                            Dim infoFormat As StringFormat = New StringFormat(StringFormatFlags.LineLimit)
                                            infoFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", fontAny).Width})

                                            Dim infoCharsFitted, infoLinesFilled As Integer
                                            Dim infoSize As SizeF = e.Graphics.MeasureString(lineInfoText, fontAny, New SizeF(width - 60, e.PageBounds.Bottom - yPos), infoFormat, infoCharsFitted, infoLinesFilled)
                                            e.Graphics.DrawString(lineInfoText, fontAny, Brushes.Black, New RectangleF(New PointF(30, yPos), infoSize), infoFormat)

                                            If infoCharsFitted < lineInfoText.Length Then
                                                mCurrentPosCounter += infoCharsFitted
                                                e.HasMorePages = True
                                                Return
                                            End If
                                            yPos = CInt((yPos + infoSize.Height))
                                        End If
                                End Select
                                ' A finished part clears the item or character counter and moves
                                ' on to the next part.
                                mCurrentPosCounter = 0
                                mCurrentPos += 1
                            Loop
                        End If
                        ' After the last part, or for a skipped line, the part index and counter
                        ' reset for the next order line.
                        mCurrentPos = 0
                        mCurrentPosCounter = 0
                        mCurrentLine += 1
                    Loop
                Case 2
                    'Vat / Total
                    Dim vatList As List(Of VatSpecification) = mOrder.VatSpecification
                    ' The space check covers one row per VAT entry plus one, the bold total line
                    ' and 4 units. With two VAT entries that is three body lines, one bold line
                    ' and 4.
                    If yPos + ((1 + vatList.Count) * fontReceiptContent.GetHeight(e.Graphics)) + fontReceiptContentBold.GetHeight(e.Graphics) + 4 > e.PageBounds.Bottom Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawLine(Pens.Black, xPos, yPos, width, yPos)
                    yPos += 1

                    ' The offer-price note is drawn in the small bold font at the left of the
                    ' first total row.
                    If mOfferPriceMarked Then
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), fontReceiptNameBig, Brushes.Black, xPos, yPos)
                    End If

                    ' Net receipt layout: the net amount, then the VAT rows, then the bold total.
                    ' Labels are right-aligned to end where the total text begins (width -
                    ' width2), and values are right-aligned at the page edge.
                    If mSetupPrinting.NetReceipt Then
                        ' When a non-deductible VAT entry exists, its Vat is added to the printed
                        ' net amount.
                        Dim notDeductible As VatSpecification = VatSpecification.GetNotDecuctable(vatList)
                        If Not notDeductible Is Nothing Then
                            e.Graphics.DrawString((mOrder.NetAmount + notDeductible.Vat).ToString("n", mCulture), fontReceiptContent, Brushes.Black, width, yPos, drawFormatRight)
                        Else
                            e.Graphics.DrawString(mOrder.NetAmount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, width, yPos, drawFormatRight)
                        End If
                        yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))

                        Dim total As String = String.Empty
                        ' Currency placement puts the local currency before the total, after it,
                        ' or nowhere. A placement not listed leaves the text empty.
                        Select Case RegionalInfo.LocalCurrencyPlacement
                            Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                                total = mOrder.Amount.ToString("n", mCulture)
                            Case RegionalInfo.CurrencyPlacementEnum.Back
                                total = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                            Case RegionalInfo.CurrencyPlacementEnum.Front
                                total = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
                        End Select
                        Dim width2 As Single = e.Graphics.MeasureString(total, fontReceiptContentBold).Width

                        ' A single VAT entry prints only its rate label. Several entries also show
                        ' each base in parentheses, or the amount for non-deductible entries.
                        ' Non-deductible rows show a zero value.
                        If vatList.Count = 1 Then
                            If vatList(0).VatType = VatSpecification.VatTypeEnum.VatA Then
                                e.Graphics.DrawString(vatList(0).Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontReceiptContent, Brushes.Black, width - width2, yPos, drawFormatRight)
                                e.Graphics.DrawString(vatList(0).Vat.ToString("n", mCulture), fontReceiptContent, Brushes.Black, width, yPos, drawFormatRight)
                            Else
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture), fontReceiptContent, Brushes.Black, width - width2, yPos, drawFormatRight)
                                e.Graphics.DrawString((0).ToString("n", mCulture), fontReceiptContent, Brushes.Black, width, yPos, drawFormatRight)
                            End If
                            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                        Else
                            For Each vat As VatSpecification In vatList
                                If vat.VatType = VatSpecification.VatTypeEnum.VatA Then
                                    e.Graphics.DrawString(vat.Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & vat.Base.ToString("n", mCulture) & ")", fontReceiptContent, Brushes.Black, width - width2, yPos, drawFormatRight)
                                    e.Graphics.DrawString(vat.Vat.ToString("n", mCulture), fontReceiptContent, Brushes.Black, width, yPos, drawFormatRight)
                                Else
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & " (" & vat.Amount.ToString("n", mCulture) & ")", fontReceiptContent, Brushes.Black, width - width2, yPos, drawFormatRight)
                                    e.Graphics.DrawString((0).ToString("n", mCulture), fontReceiptContent, Brushes.Black, width, yPos, drawFormatRight)
                                End If
                                yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                            Next
                        End If
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture), fontReceiptContentBold, Brushes.Black, width - width2, yPos, drawFormatRight)
                        e.Graphics.DrawString(total, fontReceiptContentBold, Brushes.Black, width, yPos, drawFormatRight)
                        yPos = CInt((yPos + fontReceiptContentBold.GetHeight(e.Graphics)))
                    Else
                        'Total
                        Dim total1 As String = String.Empty
                        ' Gross receipt layout: the bold total is right-aligned at the page edge
                        ' and underlined twice across its own width, with the two rules 2 units
                        ' apart. A VAT table follows.
                        Select Case RegionalInfo.LocalCurrencyPlacement
                            Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                                total1 = mOrder.Amount.ToString("n", mCulture)
                            Case RegionalInfo.CurrencyPlacementEnum.Back
                                total1 = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency
                            Case RegionalInfo.CurrencyPlacementEnum.Front
                                total1 = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)
                        End Select
                        Dim width1 As Single = e.Graphics.MeasureString(total1, fontReceiptContentBold).Width
                        e.Graphics.DrawString(total1, fontReceiptContentBold, Brushes.Black, width, yPos, drawFormatRight)
                        yPos = CInt((yPos + (fontReceiptContentBold.GetHeight(e.Graphics) + 2)))
                        e.Graphics.DrawLine(Pens.Black, (width - width1), yPos, width, yPos)
                        yPos += 2
                        e.Graphics.DrawLine(Pens.Black, (width - width1), yPos, width, yPos)
                        yPos = CInt((yPos + fontReceiptContent.Height))

                        ' The table's columns come from the widest VAT amount, rate text and base
                        ' amount. These widths start at zero, so an empty VAT list draws no rows.
                        Dim widestVat As Single
                        Dim widestPercentage As Single
                        Dim widestAmount As Single
                        Dim width4 As Single
                        For Each vat As VatSpecification In vatList
                            width4 = e.Graphics.MeasureString(vat.Vat.ToString("n", mCulture), fontReceiptContent).Width
                            If width4 > widestVat Then widestVat = width4
                            width4 = e.Graphics.MeasureString(vat.Percentage.ToString("0.#\%", mCulture), fontReceiptContent).Width
                            If width4 > widestPercentage Then widestPercentage = width4
                            width4 = e.Graphics.MeasureString(vat.Amount.ToString("n", mCulture), fontReceiptContent).Width
                            If width4 > widestAmount Then widestAmount = width4
                        Next
                        Dim vatLength As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontReceiptContent).Width
                        ' lineWidth is the equal margin on each side of the table. Example: width
                        ' 280, rate 30, label 25, base 50 and VAT 40 give (280 - 30 - 25 - 50 - 40
                        ' - 20) / 2 = 57.5.
                        Dim lineWidth As Single = ((((width - widestPercentage) - vatLength) - widestAmount) - widestVat - 20) / 2
                        ' In each row, the rate is right-aligned to end at lineWidth +
                        ' widestPercentage (87.5 in the example), and the VAT label starts there.
                        ' The VAT amount is right-aligned at 87.5 + 25 + 10 + 40 = 162.5, and the
                        ' amount at width - lineWidth (222.5). Non-deductible entries print only a
                        ' label at the left margin and the amount.
                        For Each vat As VatSpecification In vatList
                            If vat.VatType = VatSpecification.VatTypeEnum.VatA Then
                                e.Graphics.DrawString(vat.Percentage.ToString("0.#\%", mCulture), fontReceiptContent, Brushes.Black, lineWidth + widestPercentage, yPos, drawFormatRight)
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontReceiptContent, Brushes.Black, lineWidth + widestPercentage, yPos)
                                e.Graphics.DrawString(vat.Vat.ToString("n", mCulture), fontReceiptContent, Brushes.Black, (lineWidth + widestPercentage + vatLength + 10 + widestVat), yPos, drawFormatRight)
                            Else
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture), fontReceiptContent, Brushes.Black, lineWidth, yPos)
                            End If
                            e.Graphics.DrawString(vat.Amount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, (width - lineWidth), yPos, drawFormatRight)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                        Next
                    End If

                ' The sum of discounts prints only when discount specification is on and the
                ' shared pro flag is set. Each discounted line adds count * price - amount.
                ' Example: 3 x 40 with amount 108 adds 12, which is printed negated and centred.
                Case 3
                    'Sumdiscount
                    If mSetupPrinting.SpecifyDiscounts AndAlso Setup.SharedProVersion Then
                        Dim sumDiscount As Decimal
                        For Each line As OrderLine In mOrder.OrderLines
                            If line.Discount <> 0 Then
                                sumDiscount += (line.Count * line.Price) - line.Amount
                            End If
                        Next
                        If sumDiscount <> 0 Then
                            ' The blank line above the sum is added before the space check, so a
                            ' retry on the next page adds it again at the new top.
                            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                            If (yPos + fontReceiptContent.GetHeight(e.Graphics) > e.PageBounds.Bottom) Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim sumString As String = String.Format("{0}: {1}", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SumOfDiscounts", mCulture), (-sumDiscount).ToString("n", mCulture))
                            Dim width2 As Single = e.Graphics.MeasureString(sumString, fontReceiptContent).Width
                            e.Graphics.DrawString(sumString, fontReceiptContent, Brushes.Black, (width - width2) / 2, yPos)
                            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                        End If
                    End If
                Case 4
                    'Cash payments
                    If mOrder.CashPayments.Count > 0 Then
                        ' On first entry to this section, the payments are sorted by
                        ' CashPaymentType in descending order and a blank line is added. A resumed
                        ' call skips both and continues from index mCurrentPos.
                        If mCurrentPos = 0 Then
                            mOrder.CashPayments.ApplySort(TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), ListSortDirection.Descending)
                            yPos = CInt((yPos + fontReceiptContent.GetHeight(e.Graphics)))
                        End If
                        Do While mCurrentPos < mOrder.CashPayments.Count
                            Dim pay As CashPayment = mOrder.CashPayments(mCurrentPos)
                            ' The payment name wraps in a width 120 less than the page, starting
                            ' at x 25. The amount sits in a 70-wide right-aligned box ending 25
                            ' units from the right.
                            Dim measure As SizeF = e.Graphics.MeasureString(pay.GetLocalizedName(mCulture), fontReceiptContent, width - 120)
                            If yPos + measure.Height > e.PageBounds.Bottom Then
                                e.HasMorePages = True : Exit Sub
                            Else
                                ' Zero-amount payments are not drawn, but they still advance
                                ' mCurrentPos.
                                If pay.Amount <> 0 Then
                                    e.Graphics.DrawString(pay.GetLocalizedName(mCulture), fontReceiptContent, Brushes.Black, New RectangleF(25, yPos, measure.Width, measure.Height))
                                    e.Graphics.DrawString(pay.Amount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - 95, yPos, 70, fontReceiptContent.Height), drawFormatRight)
                                    ' The row advances by the wrapped name height or by one line,
                                    ' whichever is larger.
                                    If measure.Height > fontReceiptContent.GetHeight(e.Graphics) Then
                                        yPos = CInt((yPos + measure.Height))
                                    Else
                                        yPos += fontReceiptContent.Height
                                    End If
                                End If
                                mCurrentPos += 1
                            End If
                        Loop
                    End If
                Case 5
                    ' length pre-computes this section's height. It is 2 for the rule, plus one
                    ' wrapped label per tipped payment, plus one line for change when the order is
                    ' not a refund note and the amount left after tips is positive.
                    Dim length As Single = 2
                    Dim sumExtraAmount As Decimal = 0
                    For Each pay As CashPayment In mOrder.CashPayments
                        If pay.Tip <> 0 Then
                            length += e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), fontReceiptContent, width - 120).Height
                            sumExtraAmount = sumExtraAmount + pay.Tip
                        End If
                    Next
                    If Not mOrder.RefundNote AndAlso (amount - sumExtraAmount > 0) Then
                        length += fontReceiptContent.GetHeight(e.Graphics)
                    End If

                    If yPos + length > e.PageBounds.Bottom Then
                        e.HasMorePages = True : Exit Sub
                    Else
                        ' The rule under the payments depends on amount before tips are taken off,
                        ' so it can appear even when no change line follows.
                        If amount > 0 Then
                            e.Graphics.DrawLine(Pens.Black, 25, yPos, width - 25, yPos)
                            yPos += 2
                        End If
                        ' Each tip is printed as an extra-amount row and subtracted from amount,
                        ' so what remains is the change. Example: total 187.50 paid with 220
                        ' including a 20 tip; amount 32.50 falls to 12.50.
                        For Each pay As CashPayment In mOrder.CashPayments
                            If pay.Tip <> 0 Then
                                Dim measure1 As SizeF = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), fontReceiptContent, width - 120)
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(25, yPos, measure1.Width, measure1.Height))
                                e.Graphics.DrawString(pay.Tip.ToString("n", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - 95, yPos, 70, fontReceiptContent.Height), drawFormatRight)
                                If measure1.Height > fontReceiptContent.GetHeight(e.Graphics) Then
                                    yPos = CInt((yPos + measure1.Height))
                                Else
                                    yPos += fontReceiptContent.Height
                                End If
                                amount -= pay.Tip
                            End If
                        Next

                        ' The change line uses the Cashback label, with the Cashmachine label in
                        ' parentheses when a cashout payment was found.
                        If Not mOrder.RefundNote AndAlso amount > 0 Then
                            If isPurchaseWithCashout = True Then
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) + " (" + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) + ")", fontReceiptContent, Brushes.Black, 25, yPos)
                            Else
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture), fontReceiptContent, Brushes.Black, 25, yPos)
                            End If
                            e.Graphics.DrawString(amount.ToString("n", mCulture), fontReceiptContent, Brushes.Black, New RectangleF(width - 95, yPos, 70, fontReceiptContent.Height), drawFormatRight)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                        End If
                    End If
                Case 6
                    'Utbetalingsbekreftelse + Credit voucher
                    Dim signatureLength As Single = 0
                    ' signatureLength reserves room for whichever block follows. A refund note
                    ' with a positive amount needs a 10 gap, the owed-amount row, 35 for signing,
                    ' 5 and a name line. A payout confirmation on a negative order needs 40 plus
                    ' three lines.
                    If mOrder.RefundNote AndAlso (amount > 0) Then
                        signatureLength += 10 + fontReceiptNumber.GetHeight(e.Graphics) + 35 + 5 + fontReceiptContent.GetHeight(e.Graphics)
                    ElseIf (mOrder.Amount < 0) AndAlso mPayoutSignature Then
                        signatureLength += 40 + (fontReceiptContent.GetHeight(e.Graphics) * 3)
                    End If

                    If yPos + signatureLength > e.PageBounds.Bottom Then
                        e.HasMorePages = True : Exit Sub
                    Else
                        ' Refund note: prints the amount owed and a signature rule with today's
                        ' date and the employee's name under it.
                        If mOrder.RefundNote AndAlso (amount > 0) Then
                            yPos += 10
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture), fontReceiptNumber, Brushes.Black, 25, yPos)
                            e.Graphics.DrawString(amount.ToString("n", mCulture), fontReceiptNumber, Brushes.Black, New RectangleF(width - 95, yPos, 70, fontReceiptNumber.Height), drawFormatRight)
                            yPos = CInt((yPos + fontReceiptNumber.Height))
                            yPos += 35
                            e.Graphics.DrawLine(Pens.Black, CInt(xPos + 20), yPos, CInt(width - 20), yPos)
                            yPos += 5
                            e.Graphics.DrawString(Date.Today.ToShortDateString() & ", " & Order.Employee.Name, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, fontReceiptContent.Height), drawFormatCenter)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                            ' mReceiptText is filled from the refund note text with its field and
                            ' date codes replaced for this order. Section 8 prints mReceiptText.
                            mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.RefundNoteText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
                        ElseIf (mOrder.Amount < 0) AndAlso mPayoutSignature Then
                            yPos += 35
                            e.Graphics.DrawLine(Pens.Black, CInt(xPos + 20), yPos, CInt(width - 20), yPos)
                            yPos += 5
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture), fontReceiptContent, Brushes.Black, CInt(xPos + 20), yPos)
                            yPos += (fontReceiptContent.Height * 2)
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ":", fontReceiptContent, Brushes.Black, CInt(xPos + 20), yPos)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                        End If
                    End If
                ' Sections 7 to 13 print nothing on payout confirmations. The loyalty section adds
                ' a blank line in every other case, then prints loyalty text only when both the
                ' order and the setup carry loyalty values.
                Case 7
                    'Loyalty
                    If Not mPayoutSignature Then
                        yPos += fontReceiptContent.Height
                        If String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) = False AndAlso String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) = False Then
                            ' The setup's loyalty text has its codes replaced. It is measured at
                            ' the page width with 60-unit tab stops and centred as a block.
                            Dim loyaltystring = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)

                            Dim drawformat As StringFormat = New StringFormat()
                            drawformat.SetTabStops(0, {60, 60})

                            Dim measure As SizeF = e.Graphics.MeasureString(loyaltystring, fontReceiptContent, width, drawformat)
                            If yPos + measure.Height > e.PageBounds.Bottom Then
                                e.HasMorePages = True : Exit Sub
                            Else
                                e.Graphics.DrawString(loyaltystring, fontReceiptContent, Brushes.Black, New RectangleF((width - measure.Width) / 2, yPos, measure.Width, measure.Height), drawformat)
                                yPos = CInt((yPos + measure.Height + 10))
                            End If
                        End If
                    End If
                Case 8
                    'User Defined 3 Receipt Text
                    If Not mPayoutSignature AndAlso (Not mReceiptText = String.Empty) Then
                        ' The receipt text must fit as a whole. It is measured wrapped at the page
                        ' width, and if it is too tall for the remaining space, it moves entirely
                        ' to the next page.
                        Dim measure As SizeF = e.Graphics.MeasureString(mReceiptText, fontReceiptContent, width)
                        If yPos + measure.Height > e.PageBounds.Bottom Then
                            e.HasMorePages = True : Exit Sub
                        Else
                            e.Graphics.DrawString(mReceiptText, fontReceiptContent, Brushes.Black, New RectangleF(xPos, yPos, width, measure.Height), drawFormatCenter)
                            yPos = CInt((yPos + measure.Height))
                        End If
                    End If
                Case 9
                    'Orderno bigfont
                    If Not mPayoutSignature AndAlso (mSetup.PickingListWhenParked And mSetupPrinting.LastTwoOrderIdBold) Then
                        ' This section prints only when both the picking-list-on-park and
                        ' bold-order-ID settings are on. Right takes the last two characters of
                        ' the ID: 1234 prints 34 and 7 prints 7.
                        If yPos + fontOrderId.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                            e.HasMorePages = True : Exit Sub
                        Else
                            e.Graphics.DrawString(Right(mOrder.ID.ToString, 2), fontOrderId, Brushes.Black, New RectangleF(xPos, yPos, width, fontOrderId.GetHeight(e.Graphics)), drawFormatCenter)
                            yPos = CInt((yPos + fontOrderId.GetHeight(e.Graphics)))
                        End If
                    End If
                Case 10
                    'CompanyExtraString
                    If Not mPayoutSignature AndAlso (Not Order.RecieptText = String.Empty) Then
                        ' The company receipt text needs a 10 gap and two lines free before it
                        ' starts. mCurrentPos doubles as its character offset across pages.
                        Dim length As Single = (yPos + 10) + (fontTestText.GetHeight(e.Graphics) * 2)
                        If length > e.PageBounds.Bottom Then
                            e.HasMorePages = True : Exit Sub
                        Else
                            yPos += 10

                            Dim charsFitted, linesFilled As Integer
                            ' The text is measured with LineLimit in the full width and the
                            ' remaining height, then centred horizontally as a block. Any
                            ' characters that did not fit carry over to the next page.
                            Dim measure As SizeF = e.Graphics.MeasureString(Order.RecieptText.Substring(mCurrentPos), fontTestText, New SizeF(width - xPos, e.PageBounds.Bottom - yPos), New StringFormat(StringFormatFlags.LineLimit), charsFitted, linesFilled)
                            e.Graphics.DrawString(Order.RecieptText.Substring(mCurrentPos), fontTestText, Brushes.Black, New RectangleF(((width + xPos) - measure.Width) / 2, yPos, measure.Width, measure.Height))

                            If charsFitted < Order.RecieptText.Substring(mCurrentPos).Length Then
                                mCurrentPos += charsFitted
                                e.HasMorePages = True
                                Return
                            Else
                                yPos = CInt((yPos + measure.Height))
                                mCurrentPos = 0
                            End If
                        End If
                    End If
                Case 11
                    'Order id barcode
                    'Handled in own section because the location of barcode depends on length
                    'and not just a string underneath
                    If Not mPayoutSignature Then
                        ' The space check reserves a 10 gap, a 30-unit barcode and a caption line.
                        If (yPos + 10 + 30 + fontAny.GetHeight(e.Graphics)) > e.PageBounds.Bottom Then
                            e.HasMorePages = True : Exit Sub
                        Else
                            yPos += 10
                            Dim barcode As Bitmap
                            ' On custom resolutions that are not a multiple of 100, the Code 128
                            ' image is rendered at DpiX / 100 scale and tagged with the printer
                            ' DPI. Its left edge is snapped to a whole multiple of 100 / DpiX.
                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                Dim scale As Integer = CInt(e.Graphics.DpiX / 100)
                                Dim sizeRelation As Single = 100 / e.Graphics.DpiX
                                barcode = PELLANOR.Code128.GetCode128(CStr(mOrder.ID), 30, scale)
                                barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                ' Example: DpiX 203, width 280 and a 300 px bitmap give 300 * 100
                                ' / 203, about 147.8 units wide. xPosition is CInt(66.1) = 66,
                                ' which snaps to CInt(66 / 0.4926) * 0.4926 = 134 * 0.4926, about
                                ' 66.01.
                                Dim xPosition As Integer = CInt((width - barcode.Width * 100 / barcode.HorizontalResolution) / 2)
                                e.Graphics.DrawImage(barcode, New PointF(CInt(xPosition / sizeRelation) * sizeRelation, yPos))
                            Else
                                barcode = PELLANOR.Code128.GetCode128(CStr(mOrder.ID), 30, 1)
                                e.Graphics.DrawImage(barcode, CInt((width - barcode.Width) / 2), yPos)
                            End If
                            'Murders vertical resolution here and "unscales" with regular resolution
                            yPos = CInt((yPos + (barcode.Height * 100 / barcode.VerticalResolution - 10)))
                            ' yPos has moved down by the barcode height in hundredths of an inch,
                            ' less 10, so the caption overlaps the image's bottom 10 units.
                            ' Example: 60 px at 200 dpi moves 30 - 10 = 20.
                            e.Graphics.DrawString(CStr(mOrder.ID), fontAny, Brushes.Black, New RectangleF(xPos, yPos, width, fontAny.Height), drawFormatCenter)
                            yPos = CInt((yPos + fontAny.GetHeight(e.Graphics)))
                        End If
                    End If
                Case 12
                    'Clean Cash
                    If Not mPayoutSignature AndAlso SetupUI.GetUseCleanCash() Then
                        ' Control-unit details print when the setup enables them: POS id, receipt
                        ' id, unit id and the control code label on four lines after a 10 gap,
                        ' then the control code wrapped at the page width. The whole block must
                        ' fit together.
                        Dim measure As SizeF = e.Graphics.MeasureString(mControlCode, fontReceiptContent, width)
                        If (yPos + 10) + (fontReceiptContent.GetHeight(e.Graphics) * 4) + measure.Height > e.PageBounds.Bottom Then
                            e.HasMorePages = True : Exit Sub
                        Else
                            yPos += 10
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId, fontReceiptContent, Brushes.Black, 0, yPos)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & CStr(mReceiptId), fontReceiptContent, Brushes.Black, 0, yPos)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId, fontReceiptContent, Brushes.Black, 0, yPos)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ControlCode", mCulture) & ":", fontReceiptContent, Brushes.Black, 0, yPos)
                            yPos = CInt((yPos + fontReceiptContent.Height))
                            e.Graphics.DrawString(mControlCode, fontReceiptContent, Brushes.Black, New RectangleF(0, yPos, width, measure.Height))
                        End If
                    End If
                Case 13
                    ' Print QR code
                    If Not mPayoutSignature AndAlso mNotValidAsReceipt AndAlso SetupPrinting.SharedQrOnTempReceipt <> QrOnTempReceipt.Hide AndAlso mOrder.ID > 0 Then
                        If (yPos + 10 + 30 + fontAny.GetHeight(e.Graphics)) > e.PageBounds.Bottom Then
                            e.HasMorePages = True : Exit Sub
                        End If
                        yPos += 10
                        ' The Advanced setting selects the longer first prompt line.
                        If SetupPrinting.SharedQrOnTempReceipt = PELLANOR.QrOnTempReceipt.Advanced Then
                            e.Graphics.DrawString("Ønsker du å se status, betale eller se kvittering for ordren?", fontAny, Brushes.Black, New RectangleF(xPos, yPos, width, fontAny.Height), drawFormatCenter)
                        Else
                            e.Graphics.DrawString("Ønsker du å se status eller kvittering for ordren?", fontAny, Brushes.Black, New RectangleF(xPos, yPos, width, fontAny.Height), drawFormatCenter)
                        End If
                        yPos = CInt(yPos + fontAny.GetHeight(e.Graphics))
                        e.Graphics.DrawString("Skann QR koden under på mobilen :)", fontAny, Brushes.Black, New RectangleF(xPos, yPos, width, fontAny.Height), drawFormatCenter)
                        yPos = CInt(yPos + fontAny.GetHeight(e.Graphics))
                        yPos += 5
                        ' Url length should be less than 134 chars, so the qr version will be max. version 5
                        Dim url As String = MobilePayment.Vipps.ShortUrl("http://min.example/SettleOrder.aspx?code2=" & PELLANOR.Encrypting.EncryptAsUrlToken(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName() & vbTab & mOrder.ID, "URL_TOKEN_KEY"))
                        Dim qrImage = (New PELLANOR.QrCode()).Encode(url, 1, 0)
                        'Set resolution to 100 dpi
                        qrImage.SetResolution(100, 100)
                        ' At 100 dpi, the image's pixel size is used directly as its page size, so
                        ' Width centres it against the page and Height advances yPos.
                        e.Graphics.DrawImage(qrImage, CInt((width - qrImage.Width) / 2), yPos)
                        yPos += qrImage.Height
                    End If
            End Select
            ' Cleared so the next section starts from its own beginning.
            mCurrentLine = 0
            mCurrentPos = 0
            mCurrentPosCounter = 0
            mCurrentSection += 1
        Loop
        ' All sections are finished. HasMorePages stays False, which ends the job, and the section
        ' index is ready for another job. mPageCount and the measured column widths are not
        ' cleared here.
        mCurrentSection = 0

    End Sub

End Class
#End If
