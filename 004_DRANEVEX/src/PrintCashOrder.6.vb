' Prints a sales receipt or order slip one page per PrintPage event, using fields of the class as
' a resumable cursor. On the first call it measures the column widths and picks between a one-row
' and a two-row product layout. The shop header is drawn only on page one. Sections 0 to 13 then
' follow in a fixed order; before drawing, each checks the room left above e.PageBounds.Bottom.
' When a section does not fit, it sets HasMorePages and returns, leaving mCurrentSection,
' mCurrentLine, mCurrentPos and mCurrentPosCounter in place so the next call resumes there.
' mCurrentSection goes back to 0 once every section is done.
Imports System.ComponentModel
Imports System.Text
Imports System.Drawing.Printing
Imports System.Xml.Serialization

Partial Public Class PrintCashOrder


    ''' <summary>
    ''' Layout runs from top = 0 downward in the Graphics' page units, with left fixed at 0 and
    ''' right taken from the visible clip width. top is an Integer, so fractional font heights are
    ''' truncated by CInt each time it is advanced. Every section that can overflow returns early
    ''' with e.HasMorePages = True and keeps its counters. This means a page may end part way
    ''' through a product line, a note or a payment list.
    ''' </summary>
    Private Sub CashReciept_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)

        ' Despite its name, fontAmi10Bold is 8 pt bold; it is used only for the offer-price mark
        ' in the totals section. Each GetFont call names a family and size first and a second
        ' family and size after it.
        Dim fontAmi10Bold As Font = PrintOrderDocument.GetFont("Trebuchet MS", 8, FontStyle.Bold, "Arial", 8)
        Dim fontAmi10 As Font = PrintOrderDocument.GetFont("Trebuchet MS", 10, FontStyle.Regular, "Arial", 10)
        Dim fontAmi10Bold10 As Font = PrintOrderDocument.GetFont("Trebuchet MS", 10, FontStyle.Bold, "Arial", 10)

        Dim fontAmi15Bold As Font = PrintOrderDocument.GetFont("Trebuchet MS", 15, FontStyle.Bold, "Arial", 15)
        ' This large font prints the last two digits of the order ID in section 9; it is created
        ' directly, not through GetFont.
        Dim fontOrderIdBold As New Font("Arial", 50, FontStyle.Regular)

        ' Centred format, used for the header lines, the titles, the receipt text and the barcode
        ' caption.
        Dim stringFormatCenter As New StringFormat()
        stringFormatCenter.Alignment = StringAlignment.Center

        ' When Far alignment is used with a rectangle, the text is right-aligned inside it. When
        ' it is used with a point, as in the totals section, the string ends at that x, so x =
        ' right puts the right edge of the text on the paper edge.
        Dim stringFormatFar As New StringFormat()
        stringFormatFar.Alignment = StringAlignment.Far
        stringFormatFar.FormatFlags = 0

        Dim fontAmi12Bold As Font = PrintOrderDocument.GetFont("Trebuchet MS", 12, FontStyle.Bold, "Arial", 12)
        Dim fontAmi8 As Font = PrintOrderDocument.GetFont("Trebuchet MS", 8, FontStyle.Regular, "Arial", 8)
        ' Monospaced pair, used only for the order's extra message in section 10.
        Dim fontAmiOcrnn As Font = PrintOrderDocument.GetFont("Lucida Sans Typewriter", 8, FontStyle.Regular, "Lucida Console", 8)

        Dim left As Integer = 0
        Dim top As Integer = 0
        ' All horizontal positions are measured from 0 to right, the printable width reported by
        ' the clip bounds. For example, one narrow-paper branch below applies when right is under
        ' 220.
        Dim right As Integer = CInt(e.Graphics.VisibleClipBounds.Width)


        ' This runs only while mWidestAmount is 0. After the run it is at least 5 (the padding),
        ' so later pages of the same job skip the measuring and reuse the column widths and the
        ' layout choice. This method never resets mWidestAmount.
        If Me.mWidestAmount = 0 Then
            Me.mWidestCount = 0
            Me.mWidestDiscount = 0
            ' The setup option can force the two-row layout outright. The checks below can only
            ' turn it on, never off.
            Me.mExtraLine = Me.mSetupPrinting.ExtraCashOrderLine

            Dim X As Single

            ' Finner ut om vi trenger en ekstra linje for hvert produkt
            '
            For Each oderline As OrderLinePrintInfo In Me.mLines
                ' Each line amount is formatted exactly as it is printed later ("n" in mCulture),
                ' so the widest measured value fits the amount column. With an en-US style
                ' culture, 1234.5 becomes "1,234.50".
                X = e.Graphics.MeasureString(oderline.Amount.ToString("n", mCulture), fontAmi10).Width
                If X > Me.mWidestAmount Then
                    Me.mWidestAmount = X
                End If
            Next
            ' Five units of padding keep the amount column from touching the description or VAT
            ' text to its left.
            Me.mWidestAmount += 5

            If Not Me.mExtraLine Then
                ' When the VAT column is printed, it takes the place where the discount column
                ' would go. So any discounted line switches to the two-row layout, where the
                ' discount is shown on the count line instead.
                If Me.mSetupPrinting.SpecifyVatOnReceipt Then
                    For Each item As OrderLinePrintInfo In Me.mLines
                        If item.Discount <> 0 Then
                            Me.mExtraLine = True
                            Exit For
                        End If
                    Next
                End If
                If Not Me.mExtraLine Then
                    For Each oderline As OrderLinePrintInfo In Me.mLines
                        ' The count format "0.###" drops trailing zeros: 2 prints as "2" and 1.25
                        ' as "1.25". The widest result sizes the count column at the far left of
                        ' the one-row layout.
                        X = e.Graphics.MeasureString(oderline.Count.ToString("0.###", mCulture), fontAmi10).Width
                        If X > Me.mWidestCount Then
                            Me.mWidestCount = X
                        End If
                    Next
                    Me.mWidestCount += 5
                    ' After the 5-unit padding, a count column wider than 30 units would take too
                    ' much of the description width, so the two-row layout is used instead. For
                    ' example, a count measuring 27 becomes 32 and switches the layout.
                    If Me.mWidestCount > 30 Then
                        Me.mExtraLine = True
                    End If
                End If
                ' The discount width is needed only for the one-row layout, and only lines with a
                ' non-zero discount count. If no line has a discount, mWidestDiscount stays 0 and
                ' the description keeps that space.
                If Not Me.mExtraLine Then
                    For Each oderline As OrderLinePrintInfo In Me.mLines
                        If oderline.Discount <> 0 Then
                            ' The two-section format puts an explicit sign on either side: 10
                            ' gives "+10%" and -5 gives "-5%". The measured width therefore
                            ' includes a sign character, like the text drawn later.
                            X = e.Graphics.MeasureString(oderline.Discount.ToString("+0.##'%';-0.##'%'", mCulture), fontAmi10).Width
                            If X > Me.mWidestDiscount Then
                                Me.mWidestDiscount = X
                            End If
                        End If
                    Next
                End If
            End If

        End If

        ' Counts the pages of this job. Only page 1 gets the header, so a job that continues on
        ' later pages starts those pages straight at the resumed section.
        Me.mPageCount += 1


        If Me.mPageCount = 1 Then
            '
            '  TOPP Doching
            '
            Dim logoSize As Integer = 80
            ' The logo is scaled to 80 units high with its width taken from the aspect ratio. If
            ' that width passes 280, the width is set to 260 and the height is recomputed from the
            ' ratio. Example: a 400×100 image gives a width of 320, which becomes 260 wide by 65
            ' high.
            If Me.mImage IsNot Nothing Then
                Dim logoXSize = CInt(logoSize * mImage.Width / mImage.Height)
                If logoXSize > 280 Then
                    logoXSize = 260
                    logoSize = CInt(logoXSize * mImage.Height / mImage.Width)
                End If
                ' Centres the logo: half the printable width minus half the logo width, offset by
                ' left.
                Dim x As Integer = CInt((right - left) / 2 - logoXSize / 2 + left)
                e.Graphics.DrawImage(Me.mImage, New RectangleF(x, top, logoXSize, logoSize))
                top += logoSize
            End If

            e.Graphics.DrawString(mSetup.Name, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
            top += fontAmi10.Height

            If mSetup.Name2 <> String.Empty Then
                e.Graphics.DrawString(mSetup.Name2, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
                top += fontAmi10.Height
            End If
            ' The address, postcode and city go on one centred line when they fit the printable
            ' width. Otherwise the street address gets its own line, with postcode and city on the
            ' next.
            If e.Graphics.MeasureString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fontAmi10).Width > right Then
                e.Graphics.DrawString(mSetup.MailingAddress, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
                ' Font.Height is an integer line spacing, while GetHeight(e.Graphics) gives the
                ' spacing in the printer Graphics' units. Both are used in this method to move
                ' top, so line gaps can differ slightly between sections.
                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                e.Graphics.DrawString(mSetup.MailingZip & " " & mSetup.MailingCity, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
            Else
                e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
            End If
            ' This shared advance closes the address block in both branches: one line for the
            ' joined address, or a second line after the split address.
            top = CInt(top + fontAmi10.GetHeight(e.Graphics))

            ' Builds "Phone: …", "Fax: …" or both on one line with localized labels. The line is
            ' left out entirely when both numbers are empty.
            Dim strContact As String = String.Empty

            If mSetup.Telephone <> String.Empty Then
                strContact = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
            End If

            If mSetup.Telefax <> String.Empty Then
                If strContact <> String.Empty Then
                    strContact &= " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
                Else
                    strContact = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
                End If
            End If
            If strContact <> String.Empty Then
                e.Graphics.DrawString(strContact, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
                top += fontAmi10.Height
            End If

            ' A company number line wider than the paper is drawn into a rectangle two lines tall
            ' so it wraps. top then moves one extra line here, in addition to the common advance
            ' below.
            If e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, fontAmi10).Width > right Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.GetHeight(e.Graphics) * 2), stringFormatCenter)
                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
            End If

            ' A single advance shared by both branches. Together with the extra step above, a
            ' wrapped company number takes two lines.
            top = CInt(top + fontAmi10.GetHeight(e.Graphics))


            ' Skriver kjøpers navn etter tomt rom
            '
            If Me.mPayoutSignature Then
                ' A payout receipt gets a fixed heading in place of the customer name; this
                ' heading text is written in the code rather than read from the localized strings.
                top += 5
                e.Graphics.DrawString("Bekreftelse på utbetaling", fontAmi12Bold, Brushes.Black, New RectangleF(left, top, right, fontAmi12Bold.GetHeight(e.Graphics)), stringFormatCenter)
                top = CInt(top + fontAmi12Bold.GetHeight(e.Graphics))
            ElseIf Me.mName <> String.Empty Then
                top += 5
                ' On an order slip (mNotValidAsReceipt), the name is printed in the larger 15 pt
                ' bold font; on a normal receipt it uses 12 pt bold.
                If mNotValidAsReceipt Then
                    e.Graphics.DrawString(Me.mName, fontAmi15Bold, Brushes.Black, New RectangleF(left, top, right, fontAmi15Bold.GetHeight(e.Graphics)), stringFormatCenter)
                    top = CInt(top + fontAmi15Bold.GetHeight(e.Graphics))
                Else
                    e.Graphics.DrawString(Me.mName, fontAmi12Bold, Brushes.Black, New RectangleF(left, top, right, fontAmi12Bold.GetHeight(e.Graphics)), stringFormatCenter)
                    top = CInt(top + fontAmi12Bold.GetHeight(e.Graphics))
                End If
            End If

            ' Er det kopi utskrifta?
            '
            If mCopy Then
                top += 5
                ' Marks a reprint with the localized "Copy" title in large bold type.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Copy", mCulture), fontAmi15Bold, Brushes.Black, New RectangleF(left, top, right, fontAmi15Bold.GetHeight(e.Graphics)), stringFormatCenter)
                top = CInt(top + fontAmi15Bold.GetHeight(e.Graphics))
            End If

            ' Endre tittel dersom det er en ordreseddel
            '
            If mNotValidAsReceipt Then
                top += 5
                ' Order slips get a large title stating that they are not valid as a receipt.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotValidAsReceipt", mCulture), fontAmi15Bold, Brushes.Black, New RectangleF(left, top, right, fontAmi15Bold.GetHeight(e.Graphics)), stringFormatCenter)
                top = CInt(top + fontAmi15Bold.GetHeight(e.Graphics))
            End If

            ' Check for credit vouchers
            '
            If Me.Order.RefundNote Then
                top += 5
                ' A credit voucher gets its heading plus a barcode of the credit note number
                ' stored as an external reference for this order. When no reference exists, only
                ' the heading is printed.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditVoucher", mCulture), fontAmi12Bold, Brushes.Black, New RectangleF(left, top, right, fontAmi12Bold.Height), stringFormatCenter)
                top += fontAmi12Bold.Height
                Dim cardNoBarcode As String = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
                If Not String.IsNullOrEmpty(cardNoBarcode) Then
                    ' Printers with a custom resolution that is not a multiple of 100 dpi get a
                    ' barcode built with a module width of DpiX/100, rounded. Example: 203 dpi
                    ' gives 2. Its resolution is then set to the printer's. Position: x = 100/DpiX
                    ' × CInt((right − bitmap width)/2) × module width; y = 100/DpiY × top × module
                    ' width. So at 203 dpi, with right 280 and a 180-pixel-wide bitmap, x is about
                    ' 49.3.
                    If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                        Dim tempWidth = CInt(e.Graphics.DpiX / 100)
                        Dim tempBar As Bitmap
                        ' Codes that pass the GTIN-13 check are drawn as EAN-13; anything else is
                        ' drawn as Code 128.
                        If PELLANOR.Ean.IsGTIN13(cardNoBarcode) Then
                            tempBar = PELLANOR.Ean.GetEan13(cardNoBarcode, 30, tempWidth)
                        Else
                            tempBar = PELLANOR.Code128.GetCode128(cardNoBarcode, 30, tempWidth, False, False)
                        End If
                        tempBar.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                        e.Graphics.DrawImage(tempBar, New PointF(100 / e.Graphics.DpiX * CInt((right - tempBar.Width) / 2) * tempWidth, 100 / e.Graphics.DpiY * top * tempWidth))
                        ' top moves by the bitmap's pixel height in both branches.
                        top = top + tempBar.Height
                    Else
                        Dim tempBar As Bitmap
                        If PELLANOR.Ean.IsGTIN13(cardNoBarcode) Then
                            tempBar = PELLANOR.Ean.GetEan13(cardNoBarcode, 30, 1)
                        Else
                            tempBar = PELLANOR.Code128.GetCode128(cardNoBarcode, 30, 1, False, False)
                        End If
                        ' The default branch uses a module width of 1 and centres the bitmap by
                        ' its pixel width.
                        e.Graphics.DrawImage(tempBar, CInt((right - tempBar.Width) / 2), top)
                        top = top + tempBar.Height
                    End If
                End If
            End If

            top += 5
            ' A full-width rule separates the shop header from the order details.
            e.Graphics.DrawLine(Pens.Black, left, top, right, top)
            top += 5


            ' Ordrenr og dato
            '
            If right < 220 Then
                e.Graphics.DrawString(Me.mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("d", mCulture), fontAmi10, Brushes.Black, 0, top)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrder.ID, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatFar)
                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                e.Graphics.DrawString(Me.mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("t", mCulture), fontAmi10, Brushes.Black, 0, top)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptNo, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatFar)
                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                ' The POS ID joins the licence number and the day-takings group ID with a hyphen.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & Me.mSetup.LicenceNo & "-" & Me.mOrder.SelviFenGroup.ID, fontAmi10, Brushes.Black, 0, top)
                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
            Else
                e.Graphics.DrawString(Me.mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g", mCulture), fontAmi10, Brushes.Black, 0, top)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrder.ID, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatFar)
                top += fontAmi10.Height
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & Me.mSetup.LicenceNo & "-" & Me.mOrder.SelviFenGroup.ID, fontAmi10, Brushes.Black, 0, top)
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptNo, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatFar)
                top += fontAmi10.Height
            End If


            ' Selger og kjøper
            '
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & Me.Order.Customer.Name & " (" & Me.Order.Customer.CustomerNo & ")", fontAmi10, Brushes.Black, 0, top)
            top += fontAmi10.Height

            If mSetupPrinting.AddressOnReceipt Then
                If Me.Order.Customer.MailingAddress.Trim <> String.Empty Then
                    e.Graphics.DrawString(Me.Order.Customer.MailingAddress, fontAmi10, Brushes.Black, 50, top)
                    top += fontAmi10.Height
                End If

                ' Postcode and city share one line, printed when either is non-blank after
                ' trimming.
                If Me.Order.Customer.MailingZip.Trim <> String.Empty OrElse Me.Order.Customer.MailingCity.Trim <> String.Empty Then
                    e.Graphics.DrawString(Me.Order.Customer.MailingZip & " " & Me.Order.Customer.MailingCity, fontAmi10, Brushes.Black, 50, top)
                    top += fontAmi10.Height
                End If
                If Me.Order.Customer.Telephone.Trim <> String.Empty OrElse Me.Order.Customer.Phone.Trim <> String.Empty Then
                    ' The line is printed when either customer phone field is non-blank; both are
                    ' passed to DivideByComma.
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & DivideByComma(Me.Order.Customer.Telephone, Me.Order.Customer.Phone), fontAmi10, Brushes.Black, 50, top)
                    top += fontAmi10.Height
                End If
            End If

            ' "Our ref" is always the order's employee name. Reference and "your ref" lines appear
            ' only when non-blank.
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & Me.Order.Employee.Name, fontAmi10, Brushes.Black, 0, top)
            top += fontAmi10.Height
            If Me.Order.Reference.Trim <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & Me.Order.Reference, fontAmi10, Brushes.Black, 0, top)
                top += fontAmi10.Height
            End If
            If Me.Order.YourRef.Trim <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture) & ": " & Me.Order.YourRef, fontAmi10, Brushes.Black, 0, top)
                top += fontAmi10.Height
            End If

            ' Strek mellom header og produktlinjer
            '
            top += 5
            e.Graphics.DrawLine(Pens.Black, left, top, right, top)

            ' One unit below the rule, so the VAT header or the first product text does not
            ' overlap it.
            top += 1

            ' Topp
            '
            If mSetupPrinting.SpecifyVatOnReceipt Then
                ' The VAT column header sits in a 40-unit cell just left of the amount column.
                ' This matches where the VAT cells are drawn for each product line.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount - 40, top, 40, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                e.Graphics.DrawLine(Pens.Black, left, top, right, top)
                top += 1

            End If

            top += 4
        End If


        '
        'Produktlinjene skal i utskriften
        '
        Dim cashAmount = Decimal.Round(Decimal.Negate(mOrder.Amount), 2, MidpointRounding.AwayFromZero)

        ' refundToCard becomes True when any payment is of the card refund type. It only changes
        ' the change label in section 5.
        Dim refundToCard As Boolean

        For Each cp As CashPayment In mOrder.CashPayments
            If cp.CashPaymentType = CashPayment.CashPaymentTypeEnum.BamboraRefund Then
                refundToCard = True
            End If
            cashAmount += cp.Amount
        Next


        ' Sections 0 to 13 run in order. A section that completes falls through to the reset at
        ' the bottom of the loop and moves on. A section that runs out of room leaves the method
        ' with its counters kept, so the next page starts inside that same section.
        Do While Me.mCurrentSection < 14
            Select Case mCurrentSection

                Case 0 ' Barnehage navn (KundeInfo)


                    ' Prints the order's info text, unless it is blank or NoCashOrderInfo is set.
                    ' mCurrentPosCounter holds the character offset into the trimmed text that has
                    ' already been printed on earlier pages.
                    If Me.mOrder.Info.Trim <> String.Empty AndAlso Not mSetupPrinting.NoCashOrderInfo Then
                        If top + fontAmi10.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        Dim cashText As String
                        If mCurrentPosCounter = 0 Then
                            cashText = Me.mOrder.Info.Trim
                        Else
                            cashText = Me.mOrder.Info.Trim.Substring(mCurrentPosCounter)
                        End If

                        ' LineLimit makes MeasureString count only characters on lines that fit
                        ' completely. charsFitted is therefore a safe restart offset for the next
                        ' page. Tab stops are spaced by the width of seven zeros.
                        Dim stringFormat As New StringFormat(StringFormatFlags.LineLimit)
                        stringFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", fontAmi10).Width})

                        Dim textSize As SizeF
                        Dim charsFitted As Integer, linesFilled As Integer

                        ' The text is measured in a box 60 units narrower than the page and as
                        ' tall as the space left, then drawn at x = 30. This leaves a 30-unit
                        ' margin on each side.
                        textSize = e.Graphics.MeasureString(cashText, fontAmi10, New SizeF(right - 60, e.PageBounds.Bottom - top), stringFormat, charsFitted, linesFilled)
                        e.Graphics.DrawString(cashText, fontAmi10, Brushes.Black, New RectangleF(New PointF(30, top), textSize), stringFormat)

                        ' Any text left over is carried to the next page through the saved offset.
                        ' When the note fits, top moves past it plus a 5-unit gap.
                        If charsFitted < cashText.Length Then
                            ' Det er mer igjen av hele notatet som ikke kom på utskrift
                            mCurrentPosCounter += charsFitted
                            e.HasMorePages = True
                            Exit Sub
                        Else
                            top += textSize.Height + 5
                        End If

                    End If

                Case 1    ' Produktlinjene skal i utskriften

                    ' mCurrentLine walks mLines. Within each line, mCurrentPos steps through six
                    ' parts (text, offer price, article number, serial numbers, gift card numbers,
                    ' comment), and mCurrentPosCounter indexes items inside a part. After an
                    ' overflow, the part that overflowed is redone on the next page.
                    Do While mCurrentLine < mLines.Count


                        ' Denne linja kan man ikke skrive ut til kassa
                        '
                        If Not mLines(mCurrentLine).Article.HideOnInvoice OrElse mLines(mCurrentLine).Amount <> 0 Then

                            Do While mCurrentPos < 6

                                Select Case mCurrentPos


                                    Case 0 ' Tekst/beskrivelse, beløp MVA og Antall

                                        ' tempRight is the width left for the description: the
                                        ' page width minus the amount column, and minus a further
                                        ' 40 when the VAT column is shown.
                                        Dim tempRight As Integer = CInt(right - Me.mWidestAmount)

                                        If mSetupPrinting.SpecifyVatOnReceipt Then
                                            tempRight -= 40
                                        End If

                                        ' Two-row layout. Row one has the description, the VAT and
                                        ' the amount; row two is an indented "(count x price*
                                        ' discount)" line.
                                        If Me.mExtraLine Then

                                            ' Det vil bli en ekstra linje for antall og pris
                                            If mSetupPrinting.SingleLineReceipt Then

                                                ' SpecifyVatOnReceipt pleier å bruke denne
                                                ' Jeg vet ikke hvorfor SingleLineReceipt gjør forskjell, men SpecifyVatOnReceipt pleier å bruke denne

                                                If top + fontAmi10.GetHeight(e.Graphics) * 2 > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If

                                                If mSetupPrinting.SpecifyVatOnReceipt Then
                                                    ' The VAT cell is 40 wide and ends where the amount
                                                    ' column starts. The format "0'%'" prints a whole
                                                    ' percent, for example 25 as "25%".
                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontAmi10, Brushes.Black, New RectangleF(left + tempRight, top, 40, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                End If
                                                ' In this mode the description is cut to a single
                                                ' line height, so a long text is clipped rather than
                                                ' wrapped.
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontAmi10, Brushes.Black, New RectangleF(left, top, tempRight, fontAmi10.GetHeight(e.Graphics)))
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount, top, Me.mWidestAmount, fontAmi10.Height), stringFormatFar)
                                                top = CInt(top + fontAmi10.GetHeight(e.Graphics))


                                            Else

                                                ' Her er den normale (også multilinjeutskriftene)

                                                Dim descSize As SizeF = e.Graphics.MeasureString(mLines(mCurrentLine).Description, fontAmi10, tempRight)
                                                If top + fontAmi10.GetHeight(e.Graphics) + descSize.Height > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                If mSetupPrinting.SpecifyVatOnReceipt Then

                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontAmi10, Brushes.Black, New RectangleF(tempRight, top, 40, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                End If
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontAmi10, Brushes.Black, New RectangleF(left, top, descSize.Width, descSize.Height))
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount, top, Me.mWidestAmount, fontAmi10.Height), stringFormatFar)
                                                ' top moves by the wrapped description height, so
                                                ' the count line starts below the last description
                                                ' line.
                                                top = CInt(top + descSize.Height)

                                            End If

                                            ' Legger til linje med antall pris og rabatt
                                            Dim tempText As New StringBuilder("(")
                                            tempText.Append(mLines(mCurrentLine).Count.ToString("0.###", mCulture))
                                            tempText.Append(" x ")
                                            tempText.Append(mLines(mCurrentLine).Price.ToString("n", mCulture))
                                            If mLines(mCurrentLine).Offer Then
                                                tempText.Append("*")
                                            End If
                                            If mLines(mCurrentLine).Discount <> 0 Then
                                                tempText.Append(" " & (-mLines(mCurrentLine).Discount).ToString("+0.##'%';-0.##'%'", mCulture))
                                            End If
                                            tempText.Append(")")
                                            e.Graphics.DrawString(tempText.ToString, fontAmi10, Brushes.Black, left + 20, top)
                                            top = CInt(top + fontAmi10.GetHeight(e.Graphics))


                                        Else  ' Her er den utvida utskrifta

                                            ' One-row layout. The count column takes the far left
                                            ' and the discount column sits just left of the
                                            ' amount, so both widths come off the description.
                                            tempRight = CInt(tempRight - (mWidestCount + mWidestDiscount))

                                            If mSetupPrinting.SingleLineReceipt Then

                                                ' SpecifyVatOnReceipt pleier å bruke denne
                                                ' Jeg vet ikke hvorfor SingleLineReceipt gjør forskjell, men SpecifyVatOnReceipt pleier å bruke denne

                                                If top + fontAmi10.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontAmi10, Brushes.Black, New RectangleF(left + mWidestCount, top, tempRight, fontAmi10.GetHeight(e.Graphics)))
                                                ' The count is right-aligned within mWidestCount at
                                                ' the left edge; the description starts just after
                                                ' it.
                                                e.Graphics.DrawString(mLines(mCurrentLine).Count.ToString("0.###", mCulture), fontAmi10, Brushes.Black, New RectangleF(left, top, mWidestCount, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount, top, Me.mWidestAmount, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)

                                                If mSetupPrinting.SpecifyVatOnReceipt Then

                                                    ' Either VAT or discount fills the cell left of the
                                                    ' amount. With VAT on, this layout is reached only
                                                    ' when ExtraCashOrderLine is off and no line has a
                                                    ' discount, so no discount is lost here.
                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount - 40, top, 40, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                Else
                                                    If mLines(mCurrentLine).Discount <> 0 Then
                                                        ' The single-section format "0.##'%'" lets the
                                                        ' negated value carry its own minus: a discount of
                                                        ' 10 prints as "-10%", right-aligned in a cell
                                                        ' mWidestDiscount wide.
                                                        e.Graphics.DrawString((-mLines(mCurrentLine).Discount).ToString("0.##'%'", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount - Me.mWidestDiscount, top, Me.mWidestDiscount, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                    End If
                                                End If

                                                If mLines(mCurrentLine).Offer Then
                                                    ' The offer star is drawn at the left edge of the
                                                    ' amount column, just in front of the right-aligned
                                                    ' amount.
                                                    e.Graphics.DrawString("*", fontAmi10, Brushes.Black, right - Me.mWidestAmount, top)
                                                End If
                                                top = CInt(top + fontAmi10.GetHeight(e.Graphics))


                                            Else  ' Her er den andre utskriftsmåten

                                                ' Same columns as above, but the description wraps
                                                ' within tempRight. Count, amount and VAT or
                                                ' discount stay on its first line.
                                                Dim descSize As SizeF = e.Graphics.MeasureString(mLines(mCurrentLine).Description, fontAmi10, tempRight)
                                                ' Only the wrapped description height is checked,
                                                ' since the other cells share its first line.
                                                If top + descSize.Height > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                e.Graphics.DrawString(mLines(mCurrentLine).Description, fontAmi10, Brushes.Black, New RectangleF(left + Me.mWidestCount, top, descSize.Width, descSize.Height))
                                                e.Graphics.DrawString(mLines(mCurrentLine).Count.ToString("0.###", mCulture), fontAmi10, Brushes.Black, New RectangleF(left, top, mWidestCount, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                e.Graphics.DrawString(mLines(mCurrentLine).Amount.ToString("n", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount, top, Me.mWidestAmount, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)

                                                If mSetupPrinting.SpecifyVatOnReceipt Then

                                                    e.Graphics.DrawString(mLines(mCurrentLine).Vat.ToString("0'%'", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount - 40, top, 40, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                Else
                                                    If mLines(mCurrentLine).Discount <> 0 Then
                                                        e.Graphics.DrawString((-mLines(mCurrentLine).Discount).ToString("0.##'%'", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - Me.mWidestAmount - Me.mWidestDiscount, top, Me.mWidestDiscount, fontAmi10.GetHeight(e.Graphics)), stringFormatFar)
                                                    End If
                                                End If
                                                If mLines(mCurrentLine).Offer Then
                                                    e.Graphics.DrawString("*", fontAmi10, Brushes.Black, right - Me.mWidestAmount, top)
                                                End If
                                                top = CInt(top + descSize.Height)

                                            End If

                                        End If

                                    Case 1    ' Offer amount


                                        ' The before-offer price appears only when
                                        ' SpecifyOfferPrice is set, the line is an offer, and the
                                        ' article was last updated before the invoice date. A
                                        ' missing invoice date makes the comparison Nothing, which
                                        ' VB treats as False, so nothing is printed then.
                                        If Me.mSetupPrinting.SpecifyOfferPrice AndAlso mLines(mCurrentLine).Offer Then
                                            If mLines(mCurrentLine).Article.LastUpdate < Me.mOrder.InvoiceDate Then
                                                If top + fontAmi10.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                ' The prefix text is fixed in the code. The sales
                                                ' price and the offer percentage are formatted
                                                ' without mCulture, so they follow the current
                                                ' thread culture.
                                                e.Graphics.DrawString(String.Format("Før {0} ({1})", mLines(mCurrentLine).Article.SalesPrice().ToString("n"), mLines(mCurrentLine).Article.OfferAsDiscountPercent.ToString("0,#\%")), fontAmi10, Brushes.Black, left + 20, top)
                                                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                                            End If
                                        End If

                                    Case 2    ' Artikkelnr.

                                        If top + fontAmi10.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                            e.HasMorePages = True
                                            Exit Sub
                                        End If
                                        ' When the option is set, the article number goes on its
                                        ' own line, indented 20.
                                        If mSetupPrinting.LineWithArticleNo Then
                                            e.Graphics.DrawString(mLines(mCurrentLine).Article.ArticleNo, fontAmi10, Brushes.Black, left + 20, top)
                                            top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                                        End If

                                    Case 3    ' Serienr


                                        ' mCurrentPosCounter indexes the serial numbers. After a
                                        ' page break, printing resumes at the first number not yet
                                        ' printed, and each number takes one line indented 30.
                                        Do While mCurrentPosCounter < mLines(mCurrentLine).SerialNumbers.Count
                                            If top + fontAmi10.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            e.Graphics.DrawString(mLines(mCurrentLine).SerialNumbers(mCurrentPosCounter).SerialNumber, fontAmi10, Brushes.Black, New RectangleF(left + 30, top, left + 150, fontAmi10.GetHeight(e.Graphics)))
                                            top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                                            mCurrentPosCounter += 1
                                        Loop


                                    Case 4 ' Gavekortnr

                                        ' Only the configured centralized gift card article gets
                                        ' card numbers. These are read as external references for
                                        ' the order line ID and printed one per line. The list is
                                        ' fetched again on each resume, and the saved counter
                                        ' skips the numbers already printed.
                                        If mLines(mCurrentLine).Article.Id = mSetup.CentralizedGiftCardId Then
                                            Dim cardNos As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, mLines(mCurrentLine).OlId)
                                            Do While mCurrentPosCounter < cardNos.Count
                                                If top + fontAmi10.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                e.Graphics.DrawString(cardNos(mCurrentPosCounter), fontAmi10, Brushes.Black, New RectangleF(left + 30, top, left + 150, fontAmi10.Height))
                                                top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                                                mCurrentPosCounter += 1
                                            Loop
                                        End If

                                    Case 5 ' Kommentar

                                        ' The line comment is printed in 8 pt. It splits across
                                        ' pages with the same LineLimit and charsFitted offset as
                                        ' the order info in section 0, but without the extra
                                        ' 5-unit gap.
                                        If mLines(mCurrentLine).Info <> String.Empty Then

                                            If top + fontAmi8.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If

                                            Dim cashText As String
                                            If mCurrentPosCounter = 0 Then
                                                cashText = mLines(mCurrentLine).Info
                                            Else
                                                cashText = mLines(mCurrentLine).Info.Substring(mCurrentPosCounter)
                                            End If

                                            Dim stringFormat As New StringFormat(StringFormatFlags.LineLimit)
                                            stringFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", fontAmi8).Width})

                                            Dim textSize As SizeF
                                            Dim charsFitted As Integer, linesFilled As Integer
                                            textSize = e.Graphics.MeasureString(cashText, fontAmi8, New SizeF(right - 60, e.PageBounds.Bottom - top), stringFormat, charsFitted, linesFilled)
                                            e.Graphics.DrawString(cashText, fontAmi8, Brushes.Black, New RectangleF(New PointF(30, top), textSize), stringFormat)

                                            If charsFitted < cashText.Length Then
                                                ' Det er mer igjen av hele notatet som ikke kom på utskrift
                                                mCurrentPosCounter += charsFitted
                                                e.HasMorePages = True
                                                Exit Sub
                                            Else
                                                top = CInt(top + textSize.Height)
                                            End If

                                        End If

                                End Select

                                ' Moving to the next part resets the item counter. An overflow
                                ' returns before this point, so the part that overflowed keeps its
                                ' counter and is redone on the next page.
                                mCurrentPosCounter = 0
                                mCurrentPos += 1

                            Loop

                        End If

                        ' The whole line is done, so the part and counter go back to 0 for the
                        ' next line.
                        mCurrentPos = 0
                        mCurrentPosCounter = 0
                        mCurrentLine += 1

                    Loop

                Case 2 ' Bunnsum og moms

                    Dim orderVatLines As List(Of VatSpecification) = Me.mOrder.VatSpecification
                    ' The totals block is drawn whole or not at all. The space needed is one line
                    ' for each VAT entry plus one more, the bold total line and 4 units. Example:
                    ' with 2 VAT entries, a 16-unit line and a 17-unit bold line, it needs 3×16 +
                    ' 17 + 4 = 69.
                    If top + (1 + orderVatLines.Count) * fontAmi10.GetHeight(e.Graphics) + fontAmi10Bold10.GetHeight(e.Graphics) + 4 > e.PageBounds.Bottom Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    e.Graphics.DrawLine(Pens.Black, left, top, right, top)
                    top += 1

                    If Me.mOfferPriceMarked Then
                        ' The offer-price note is drawn at the left margin on the same row as the
                        ' first total figure.
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), fontAmi10Bold, Brushes.Black, left, top)
                    End If

                    ' Net layout. It has a net amount row, then one row per VAT rate, then the
                    ' bold total. The labels are right-aligned to end where the widest figure, the
                    ' total, begins.
                    If mSetupPrinting.NetReceipt Then

                        ' When GetNotDecuctable returns a non-deductible entry, its VAT is added
                        ' to the net figure. Otherwise the plain net amount is printed.
                        Dim vouchered As VatSpecification = VatSpecification.GetNotDecuctable(orderVatLines)

                        If vouchered IsNot Nothing Then
                            e.Graphics.DrawString((mOrder.NetAmount + vouchered.Vat).ToString("n", mCulture), fontAmi10, Brushes.Black, right, top, stringFormatFar)
                        Else
                            e.Graphics.DrawString(mOrder.NetAmount.ToString("n", mCulture), fontAmi10, Brushes.Black, right, top, stringFormatFar)
                        End If

                        top = CInt(top + fontAmi10.GetHeight(e.Graphics))

                        Dim sumString As String = String.Empty

                        ' The total carries the local currency symbol before it, after it, or not
                        ' at all, as RegionalInfo sets.
                        Select Case RegionalInfo.LocalCurrencyPlacement
                            Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                                sumString = mOrder.Amount.ToString("n", mCulture)

                            Case RegionalInfo.CurrencyPlacementEnum.Back
                                sumString = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency

                            Case RegionalInfo.CurrencyPlacementEnum.Front
                                sumString = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)

                        End Select

                        ' sumLength moves the label column's right edge left of the figures.
                        ' Example: with right 280 and a total 70 wide, labels end at 210 and the
                        ' amounts end at 280.
                        Dim sumLength As Single = e.Graphics.MeasureString(sumString, fontAmi10Bold10).Width


                        ' A single VAT entry prints its rate without the base. With several
                        ' entries, each shows its base (or its amount, for non-deductible ones) in
                        ' parentheses. Non-deductible entries always show 0.00 as VAT.
                        If orderVatLines.Count = 1 Then
                            If orderVatLines(0).VatType = VatTypeEnum.Normal Then
                                e.Graphics.DrawString(orderVatLines(0).Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontAmi10, Brushes.Black, right - sumLength, top, stringFormatFar)
                                e.Graphics.DrawString(orderVatLines(0).Vat.ToString("n", mCulture), fontAmi10, Brushes.Black, right, top, stringFormatFar)
                            Else
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture), fontAmi10, Brushes.Black, right - sumLength, top, stringFormatFar)
                                e.Graphics.DrawString((0).ToString("n", mCulture), fontAmi10, Brushes.Black, right, top, stringFormatFar)
                            End If
                            top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                        Else
                            For Each vatLine As VatSpecification In orderVatLines
                                If vatLine.VatType = VatTypeEnum.Normal Then
                                    e.Graphics.DrawString(vatLine.Percentage.ToString("0.#", mCulture) & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture) & " (" & vatLine.Base.ToString("n", mCulture) & ")", fontAmi10, Brushes.Black, right - sumLength, top, stringFormatFar)
                                    e.Graphics.DrawString(vatLine.Vat.ToString("n", mCulture), fontAmi10, Brushes.Black, right, top, stringFormatFar)
                                Else
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture) & " (" & vatLine.Amount.ToString("n", mCulture) & ")", fontAmi10, Brushes.Black, right - sumLength, top, stringFormatFar)
                                    e.Graphics.DrawString((0).ToString("n", mCulture), fontAmi10, Brushes.Black, right, top, stringFormatFar)
                                End If

                                top = CInt(top + fontAmi10.GetHeight(e.Graphics))


                            Next
                        End If
                        ' The bold "Total" label and amount close the net layout.
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture), fontAmi10Bold10, Brushes.Black, right - sumLength, top, stringFormatFar)
                        e.Graphics.DrawString(sumString, fontAmi10Bold10, Brushes.Black, right, top, stringFormatFar)
                        top = CInt(top + fontAmi10Bold10.GetHeight(e.Graphics))

                    Else
                        ' Gross layout. The bold total comes first, then a double rule under it as
                        ' wide as the total, then a VAT table.
                        Dim sumString As String = String.Empty

                        Select Case RegionalInfo.LocalCurrencyPlacement
                            Case RegionalInfo.CurrencyPlacementEnum.NotVisible
                                sumString = mOrder.Amount.ToString("n", mCulture)

                            Case RegionalInfo.CurrencyPlacementEnum.Back
                                sumString = mOrder.Amount.ToString("n", mCulture) & RegionalInfo.LocalCurrency

                            Case RegionalInfo.CurrencyPlacementEnum.Front
                                sumString = RegionalInfo.LocalCurrency & mOrder.Amount.ToString("n", mCulture)

                        End Select
                        Dim sumLength As Single = e.Graphics.MeasureString(sumString, fontAmi10Bold10).Width

                        e.Graphics.DrawString(sumString, fontAmi10Bold10, Brushes.Black, right, top, stringFormatFar)

                        top = CInt(top + fontAmi10Bold10.GetHeight(e.Graphics) + 2)

                        ' Two rules 2 units apart make the double underline below the total.
                        e.Graphics.DrawLine(Pens.Black, right - sumLength, top, right, top)

                        top += 2

                        e.Graphics.DrawLine(Pens.Black, right - sumLength, top, right, top)

                        top += fontAmi10.Height

                        Dim vatWidth As Single
                        Dim moneyWidth As Single
                        Dim amountWidth As Single
                        Dim percentWidth As Single

                        ' Finds the widest VAT amount, percentage and line amount across all
                        ' entries to size the table's four columns.
                        For Each line In orderVatLines
                            vatWidth = e.Graphics.MeasureString(line.Vat.ToString("n", mCulture), fontAmi10).Width
                            If vatWidth > moneyWidth Then moneyWidth = vatWidth

                            vatWidth = e.Graphics.MeasureString(line.Percentage.ToString("0.#\%", mCulture), fontAmi10).Width
                            If vatWidth > percentWidth Then percentWidth = vatWidth

                            vatWidth = e.Graphics.MeasureString(line.Amount.ToString("n", mCulture), fontAmi10).Width
                            If vatWidth > amountWidth Then amountWidth = vatWidth

                        Next

                        Dim vatTitleWidth As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontAmi10).Width

                        ' gapWidth is half of the width left after the four columns and 20 units
                        ' of spacing, giving an equal margin on each side. Example: right 280 with
                        ' percent 30, title 30, amount 60 and VAT 50 gives (280−30−30−60−50−20)/2
                        ' = 45. The percent then ends at 75, the title starts at 75, the VAT ends
                        ' at 165 and the line amount ends at 235.
                        Dim gapWidth As Single = ((((right - percentWidth) - vatTitleWidth) - amountWidth) - moneyWidth - 20) / 2

                        For Each line In orderVatLines
                            If line.VatType = VatTypeEnum.Normal Then
                                e.Graphics.DrawString(line.Percentage.ToString("0.#\%", mCulture), fontAmi10, Brushes.Black, gapWidth + percentWidth, top, stringFormatFar)
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), fontAmi10, Brushes.Black, gapWidth + percentWidth, top)
                                e.Graphics.DrawString(line.Vat.ToString("n", mCulture), fontAmi10, Brushes.Black, gapWidth + percentWidth + vatTitleWidth + 10 + moneyWidth, top, stringFormatFar)
                            Else
                                ' A non-deductible entry puts its label where the percent column
                                ' starts and shows no VAT figure, only its amount.
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture), fontAmi10, Brushes.Black, gapWidth, top)
                            End If
                            e.Graphics.DrawString(line.Amount.ToString("n", mCulture), fontAmi10, Brushes.Black, right - gapWidth, top, stringFormatFar)
                            top = CInt(top + fontAmi10.Height)
                        Next

                    End If
                Case 3 ' Sum av rabatter

                    ' The discount sum is shown only when SpecifyDiscounts is set and the shared
                    ' pro-version flag is on. It totals count × price − amount over every order
                    ' line with a non-zero discount. Example: 3 × 100 charged at 270 adds 30,
                    ' which prints as "-30.00". It reads mOrder.OrderLines, so lines hidden from
                    ' printing still count.
                    If Me.mSetupPrinting.SpecifyDiscounts AndAlso Setup.SharedProVersion Then
                        Dim orderDiscountTotal As Decimal = 0
                        For Each orderLine As OrderLine In mOrder.OrderLines
                            If orderLine.Discount <> 0 Then
                                orderDiscountTotal += CDec(orderLine.Count * orderLine.Price - orderLine.Amount)
                            End If
                        Next
                        If orderDiscountTotal <> 0 Then
                            ' A blank line is added before the room check. If the check fails, the
                            ' page ends and the blank line is added again on the next page.
                            top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                            If top + fontAmi10.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            Dim discountText = String.Format("{0}: {1}", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SumOfDiscounts", mCulture), (-orderDiscountTotal).ToString("n", mCulture))

                            Dim discountLength As Single = e.Graphics.MeasureString(discountText, fontAmi10).Width

                            ' The discount text is centred by its measured width.
                            e.Graphics.DrawString(discountText, fontAmi10, Brushes.Black, (right - discountLength) / 2, top)

                            top = CInt(top + fontAmi10.GetHeight(e.Graphics))

                        End If

                    End If

                Case 4 ' Utskrift av kontanter

                    If mOrder.CashPayments.Count > 0 Then

                        ' The sort by payment type (descending) and the blank line before the
                        ' payments happen only on first entry. A resumed page keeps the order
                        ' already applied and continues at mCurrentPos.
                        If mCurrentPos = 0 Then
                            mOrder.CashPayments.ApplySort(TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), System.ComponentModel.ListSortDirection.Descending)
                            top = CInt(top + fontAmi10.GetHeight(e.Graphics))
                        End If
                        Do While mCurrentPos < mOrder.CashPayments.Count

                            Dim cp = mOrder.CashPayments(mCurrentPos)

                            ' Payment names wrap within the page width less 120. The amount goes
                            ' in a 70-wide right-aligned cell ending 25 units from the right edge.
                            Dim textSize = e.Graphics.MeasureString(cp.GetLocalizedName(mCulture), fontAmi10, right - 120)

                            If top + textSize.Height > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            ' Payments with a zero amount take no space, but they still move
                            ' mCurrentPos on.
                            If cp.Amount <> 0 Then
                                e.Graphics.DrawString(cp.GetLocalizedName(mCulture), fontAmi10, Brushes.Black, New RectangleF(25, top, textSize.Width, textSize.Height))

                                e.Graphics.DrawString(cp.Amount.ToString("n", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - 95, top, 70, fontAmi10.Height), stringFormatFar)

                                ' Advances by the wrapped name height when it is taller than one
                                ' line, otherwise by one line.
                                If textSize.Height > fontAmi10.GetHeight(e.Graphics) Then
                                    top = CInt(top + textSize.Height)
                                Else
                                    top = top + fontAmi10.Height
                                End If
                            End If
                            mCurrentPos += 1
                        Loop

                    End If
                Case 5 ' Til rest/ekstra beløp


                    ' The room needed is 2 units, plus the height of the tip label for each
                    ' payment with a tip, plus one line for change. The change line counts only
                    ' when this is not a refund note and cashAmount minus the tips is above 0.
                    Dim signatureExtra As Single = 2

                    Dim totalTip As Decimal = 0D
                    For Each cp In mOrder.CashPayments
                        If cp.Tip <> 0 Then
                            signatureExtra += e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), fontAmi10, right - 120).Height
                            totalTip += cp.Tip
                        End If
                    Next

                    If Not mOrder.RefundNote AndAlso cashAmount - totalTip > 0 Then
                        signatureExtra += fontAmi10.GetHeight(e.Graphics)  ' Hvis vi kommer så langt så har vi plass til dette også
                    End If


                    If top + signatureExtra > e.PageBounds.Bottom Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    ' A rule indented 25 on each side separates payments from tips and change,
                    ' drawn only when cashAmount is above 0 before tips.
                    If cashAmount > 0 Then
                        e.Graphics.DrawLine(Pens.Black, 25, top, right - 25, top)
                        top += 2
                    End If


                    For Each cp In mOrder.CashPayments
                        If cp.Tip <> 0 Then
                            Dim textSize = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), fontAmi10, right - 120)

                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ExtraAmount", mCulture), fontAmi10, Brushes.Black, New RectangleF(25, top, textSize.Width, textSize.Height))

                            e.Graphics.DrawString(cp.Tip.ToString("n", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - 95, top, 70, fontAmi10.Height), stringFormatFar)

                            If textSize.Height > fontAmi10.GetHeight(e.Graphics) Then
                                top = CInt(top + textSize.Height)
                            Else
                                top = top + fontAmi10.Height
                            End If

                            ' Each tip is taken off cashAmount, so the change printed below
                            ' excludes tips. Example: 50 overpaid with a 20 tip shows change of
                            ' 30.
                            cashAmount -= cp.Tip

                        End If
                    Next

                    ' Change is printed only on a normal receipt with a positive remainder. The
                    ' label adds the localized cash-machine text when a card refund payment was
                    ' found.
                    If Not mOrder.RefundNote AndAlso cashAmount > 0 Then
                        If refundToCard Then
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashmachine", mCulture) & ")", fontAmi10, Brushes.Black, 25, top)
                        Else
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Cashback", mCulture), fontAmi10, Brushes.Black, 25, top)
                        End If

                        e.Graphics.DrawString(cashAmount.ToString("n", mCulture), fontAmi10, Brushes.Black, New RectangleF(right - 95, top, 70, fontAmi10.Height), stringFormatFar)

                        top = top + fontAmi10.Height
                    End If

                Case 6 ' Til tilbakebetaling

                    Dim returnNeed As Single = 0

                    ' The room reserved equals the steps drawn below. For a refund: 10 + the bold
                    ' line + 35 + 5 + one line. For a payout: 35 + 5 + three lines, which fits
                    ' within the 40 + three lines reserved.
                    If mOrder.RefundNote AndAlso cashAmount > 0 Then
                        returnNeed += 10 + fontAmi12Bold.GetHeight(e.Graphics) + 35 + 5 + fontAmi10.GetHeight(e.Graphics)
                    ElseIf mOrder.Amount < 0 AndAlso Me.mPayoutSignature Then
                        returnNeed += 40 + fontAmi10.GetHeight(e.Graphics) * 3
                    End If


                    If top + returnNeed > e.PageBounds.Bottom Then
                        e.HasMorePages = True
                        Exit Sub
                    End If


                    ' A refund note with a positive cashAmount prints the amount owed in bold, a
                    ' signature rule 35 units below, then today's date and the employee name
                    ' centred.
                    If mOrder.RefundNote AndAlso cashAmount > 0 Then

                        top += 10
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountOwed", mCulture), fontAmi12Bold, Brushes.Black, 25, top)
                        e.Graphics.DrawString(cashAmount.ToString("n", mCulture), fontAmi12Bold, Brushes.Black, New RectangleF(right - 95, top, 70, fontAmi12Bold.Height), stringFormatFar)

                        top = top + fontAmi12Bold.Height
                        top = top + 35
                        e.Graphics.DrawLine(Pens.Black, left + 20, top, right - 20, top)
                        top += 5
                        e.Graphics.DrawString(Date.Today.ToShortDateString & ", " & Me.Order.Employee.Name, fontAmi10, Brushes.Black, New RectangleF(left, top, right, fontAmi10.Height), stringFormatCenter)
                        top = top + fontAmi10.Height
                        ' Loads the refund note text with its field and date codes replaced.
                        ' Section 8 prints this text after the loyalty block.
                        mReceiptText = PELLANOR.Tools.ReplaceFieldAndDateCodes(Me.mSetupPrinting.RefundNoteText, Me.mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))

                    ElseIf mOrder.Amount < 0 AndAlso Me.mPayoutSignature Then

                        top = top + 35
                        e.Graphics.DrawLine(Pens.Black, left + 20, top, right - 20, top)
                        top += 5
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Signature", mCulture), fontAmi10, Brushes.Black, left + 20, top)
                        top = top + fontAmi10.Height * 2
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ":", fontAmi10, Brushes.Black, left + 20, top)
                        top = top + fontAmi10.Height

                    End If

                Case 7 ' Er orderlinjene ubetalte skal banken skrives ut

                    ' Sections 7 to 13 are skipped on payout receipts. Here a blank line is added,
                    ' and then the loyalty text is printed when both the order's external loyalty
                    ' value and the setup template are non-blank.
                    If Not mPayoutSignature Then
                        top = top + fontAmi10.Height

                        If Not String.IsNullOrWhiteSpace(mOrder.ExternalLoyalty) AndAlso Not String.IsNullOrWhiteSpace(mSetupPrinting.ExternalLoyaltyString) Then
                            Dim rtbText = ReplaceLoyaltyCodes(mSetupPrinting.ExternalLoyaltyString)

                            Dim stringFormatTabs As New StringFormat()
                            ' Tab stops sit 60 units apart, so tab-separated columns in the
                            ' loyalty template line up. The block is measured at full width and
                            ' centred by its measured width.
                            stringFormatTabs.SetTabStops(0, New Single() {60, 60})

                            Dim textSize = e.Graphics.MeasureString(rtbText, fontAmi10, right, stringFormatTabs)

                            If top + textSize.Height > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            e.Graphics.DrawString(rtbText, fontAmi10, Brushes.Black, New RectangleF((right - textSize.Width) / 2.0F, top, textSize.Width, textSize.Height), stringFormatTabs)

                            top = CInt(top + textSize.Height + 10.0)

                        End If
                    End If

                Case 8 ' Teksten for returnotaen og ved ordreseddel

                    If Not mPayoutSignature Then
                        ' mReceiptText (set by section 6 for refund notes, or possibly earlier) is
                        ' printed centred across the full width. It is drawn whole or moved whole
                        ' to the next page.
                        If Me.mReceiptText <> String.Empty Then
                            Dim textSize = e.Graphics.MeasureString(mReceiptText, fontAmi10, right)
                            If top + textSize.Height > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            Else
                                e.Graphics.DrawString(mReceiptText, fontAmi10, Brushes.Black, New RectangleF(0, top, right, textSize.Height), stringFormatCenter)
                                top = CInt(top + textSize.Height)
                            End If
                        End If
                    End If

                Case 9 ' Kjøkkentillegg

                    If Not mPayoutSignature Then
                        ' The last two digits of the order ID are printed in 50 pt when the setup
                        ' prints picking lists for parked orders and LastTwoOrderIdBold is set.
                        ' Strings.Right returns the whole text for short IDs: 4817 prints "17",
                        ' and 5 prints "5".
                        If Me.mSetup.PickingListWhenParked And Me.mSetupPrinting.LastTwoOrderIdBold Then

                            If top + fontOrderIdBold.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            e.Graphics.DrawString(Strings.Right(mOrder.ID.ToString, 2), fontOrderIdBold, Brushes.Black, New RectangleF(left, top, right, fontOrderIdBold.GetHeight(e.Graphics)), stringFormatCenter)
                            top = CInt(top + fontOrderIdBold.GetHeight(e.Graphics))
                        End If
                    End If

                Case 10 ' Ekstra melding

                    If Not mPayoutSignature Then
                        If Me.Order.RecieptText <> String.Empty Then


                            ' The order's extra message is printed in the monospaced font.
                            ' mCurrentPos is reused here as a character offset, so a long message
                            ' splits across pages the same way as the notes. The room check asks
                            ' for the 10-unit gap plus two lines.
                            If top + 10 + fontAmiOcrnn.GetHeight(e.Graphics) * 2 > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            top = top + 10
                            Dim extraNoteSize As SizeF
                            Dim numCharsFitted As Integer, linesFilled As Integer

                            extraNoteSize = e.Graphics.MeasureString(Me.Order.RecieptText.Substring(mCurrentPos), fontAmiOcrnn, New SizeF(right - left, e.PageBounds.Bottom - top), New StringFormat(StringFormatFlags.LineLimit), numCharsFitted, linesFilled)
                            ' The message is centred by its measured width inside the width from
                            ' left to right.
                            e.Graphics.DrawString(Me.Order.RecieptText.Substring(mCurrentPos), fontAmiOcrnn, Brushes.Black, New RectangleF(((right + left) - extraNoteSize.Width) / 2, top, extraNoteSize.Width, extraNoteSize.Height))

                            If numCharsFitted < Me.Order.RecieptText.Substring(mCurrentPos).Length Then
                                ' Det er mer igjen av hele ekstra meldingen som ikke kom på utskrift
                                mCurrentPos += numCharsFitted
                                e.HasMorePages = True
                                Exit Sub
                            Else
                                top = CInt(top + extraNoteSize.Height)
                                ' With the message complete, the offset is cleared before the
                                ' general reset.
                                mCurrentPos = 0
                            End If

                        End If
                    End If
                Case 11 ' Strekkoden

                    If Not mPayoutSignature Then
                        ' The order-ID barcode needs a 10-unit gap, 30 units for the bars and a
                        ' line of 8 pt caption.
                        If top + 10 + 30 + fontAmi8.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        top = top + 10
                        Dim barcode As Bitmap
                        ' For a custom resolution that is not a multiple of 100 dpi, the barcode
                        ' uses a module width of DpiX/100 and its own left edge is snapped to a
                        ' device pixel. Example: at 203 dpi the factor is about 0.4926. A
                        ' 400-pixel bitmap is about 197 units wide, so with right 280, tempLeft =
                        ' CInt(41.5) = 42, and CInt(42/0.4926) × 0.4926 is about 41.87.
                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                            Dim tempWidth = CInt(e.Graphics.DpiX / 100)
                            Dim tempFactor = 100 / e.Graphics.DpiX
                            barcode = PELLANOR.Code128.GetCode128(mOrder.ID, 30, tempWidth, False, False)
                            barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                            Dim tempLeft = CInt((right - barcode.Width * 100 / barcode.HorizontalResolution) / 2)
                            e.Graphics.DrawImage(barcode, New PointF(CInt(tempLeft / tempFactor) * tempFactor, top))
                        Else
                            barcode = PELLANOR.Code128.GetCode128(mOrder.ID, 30, 1, False, False)
                            e.Graphics.DrawImage(barcode, CInt((right - barcode.Width) / 2), top)
                        End If

                        ' Advances by the bitmap height converted to page units (pixels × 100 /
                        ' vertical resolution), minus 10, so the ID caption sits 10 units into the
                        ' bottom of the image. At 100 dpi, a 30-pixel image advances 20.
                        top = CInt(top + (barcode.Height * 100 / barcode.VerticalResolution) - 10)
                        e.Graphics.DrawString(mOrder.ID.ToString, fontAmi8, Brushes.Black, New RectangleF(left, top, right, fontAmi8.Height), stringFormatCenter)
                        top = CInt(top + fontAmi8.GetHeight(e.Graphics))
                    End If

                Case 12 ' Pos post for CleanCash

                    If Not mPayoutSignature Then
                        ' When the SetupUI flag checked here is on, the POS ID, receipt ID and
                        ' unit ID fields are printed on three left-aligned lines after a 10-unit
                        ' gap.
                        If SetupUI.GetUseCleanCash Then
                            If top + 10 + fontAmi10.GetHeight(e.Graphics) * 3 > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            top = top + 10
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) & ": " & mPosId, fontAmi10, Brushes.Black, left, top)
                            top = top + fontAmi10.Height
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) & ": " & mReceiptId, fontAmi10, Brushes.Black, left, top)
                            top = top + fontAmi10.Height
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) & ": " & mUnitId, fontAmi10, Brushes.Black, left, top)
                            top = top + fontAmi10.Height
                        End If
                    End If

                Case 13 ' Kode for å se kvittering eller status

                    If Not mPayoutSignature Then
                        ' The QR block appears only on order slips with a positive order ID when
                        ' the shared QR setting is not Hide. The first prompt line mentions
                        ' payment only for the ShowWithPaymentOption setting.
                        If mNotValidAsReceipt AndAlso SetupPrinting.SharedQrOnTempReceipt <> QrOnTempReceipt.Hide AndAlso mOrder.ID > 0 Then
                            If top + 10 + 30 + fontAmi8.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            top = top + 10
                            If SetupPrinting.SharedQrOnTempReceipt = QrOnTempReceipt.ShowWithPaymentOption Then
                                e.Graphics.DrawString("Ønsker du å se status, betale eller se kvittering for ordren?", fontAmi8, Brushes.Black, New RectangleF(left, top, right, fontAmi8.Height), stringFormatCenter)
                            Else
                                e.Graphics.DrawString("Ønsker du å se status eller kvittering for ordren?", fontAmi8, Brushes.Black, New RectangleF(left, top, right, fontAmi8.Height), stringFormatCenter)
                            End If
                            top = CInt(top + fontAmi8.GetHeight(e.Graphics))
                            e.Graphics.DrawString("Skann QR koden under på mobilen :)", fontAmi8, Brushes.Black, New RectangleF(left, top, right, fontAmi8.Height), stringFormatCenter)
                            top = CInt(top + fontAmi8.GetHeight(e.Graphics))
                            top = top + 5


                            Dim qrCode As New PELLANOR.QrCode
                            ' The QR content is a shortened link whose token encrypts the licence
                            ' number, the server and database name and the order ID, joined by
                            ' tabs. The encoded image is drawn at 100 dpi, so one pixel is one
                            ' page unit, and it is centred by its pixel width.
                            Dim qrCodeImage As Bitmap = qrCode.Encode(MobilePayment.Vipps.ShortUrl("http://min.shop.example/SettleOrder.aspx?code2=" & PELLANOR.Encrypting.EncryptAsUrlToken(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName() & vbTab & mOrder.ID, "URL_TOKEN_KEY_PLACEHOLDER")), CByte(1), 0)
                            qrCodeImage.SetResolution(100, 100)
                            e.Graphics.DrawImage(qrCodeImage, CInt((right - qrCodeImage.Width) / 2), top)
                            top = top + qrCodeImage.Height
                        End If
                    End If

            End Select

            ' Section complete. The line, part and counter values go back to 0 so the next section
            ' starts clean, since several sections reuse mCurrentPos for their own meaning.
            Me.mCurrentLine = 0
            Me.mCurrentPos = 0
            Me.mCurrentPosCounter = 0
            Me.mCurrentSection += 1

        Loop

        ' Every section has printed and HasMorePages was not set on this pass, so the job ends
        ' here. mPageCount and the measured column widths are not reset in this method.
        Me.mCurrentSection = 0

    End Sub


End Class
