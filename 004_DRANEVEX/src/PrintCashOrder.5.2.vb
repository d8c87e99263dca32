' Produces a gift card balance slip in two forms and builds the plain-text cash receipt for the
' current order. The page version draws with GDI+ into a PrintPageEventArgs and moves a running y
' offset down the page. The OPOS version collects printer control codes and text in a
' StringBuilder and flushes it before each barcode. Both slip routines read store details from
' mSetup, look up the balance of mGiftCardNo through CheckBalance, and then lay out the header,
' card name and number, date, transactions, balance, expiry and a web-lookup section.
' GetCashReceipt fills in default setup objects if they are missing, then turns mOrder into lines
' joined with CRLF.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Text
Imports PELLANOR
Imports PELLANOR.Tools
Imports Microsoft.PointOfService
Imports DRANEVEX.no.galderel.GaldeRelGiftCard

Partial Public Class PrintCashOrder

    ''' <summary>
    ''' Handles a single page: HasMorePages is never set. The balance is fetched while drawing, so
    ''' every print run makes a live lookup, and a failed lookup stops the page.
    ''' </summary>
    Private Sub CentralizedGiftcard_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        'Lager fontobjekt
        Dim font As New System.Drawing.Font("Arial", 10, FontStyle.Regular)
        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center

        Dim sfRightNoWrap As New StringFormat()
        sfRightNoWrap.Alignment = System.Drawing.StringAlignment.Far
        ' Right-aligned format for the transaction amount column, with its flags cleared to zero.
        sfRightNoWrap.FormatFlags = CType(0, System.Drawing.StringFormatFlags)

        Dim fontTitle As New System.Drawing.Font("Arial", 12, FontStyle.Bold)
        Dim fontSmall As New System.Drawing.Font("Arial", 8, FontStyle.Regular)

        Dim y As Integer = 0
        Dim x As Integer = 0

        Dim width As Integer = CType(e.Graphics.VisibleClipBounds.Width, Integer)
        ' The logo is first fitted to a fixed height of 80, and its width is derived from the
        ' aspect ratio.
        Dim imgHight As Integer = 80

        If mImage IsNot Nothing Then
            ' Example: a 400x100 logo gives 80*400/100 = 320, which is over 280. Width is then
            ' capped at 260 and height becomes 260*100/400 = 65. VB "/" yields a Double that is
            ' rounded on assignment to Integer.
            Dim imgWidth As Integer = (imgHight * mImage.Width) / mImage.Height
            If imgWidth > 280 Then
                imgWidth = 260
                imgHight = (imgWidth * mImage.Height) / mImage.Width
            End If

            ' Centres the logo within the clip width. Example: width 280 and imgWidth 260 give 140
            ' - 130 = 10.
            Dim imgPoint As Integer = (width - x) / 2 - imgWidth / 2 + x
            e.Graphics.DrawImage(mImage, New RectangleF(imgPoint, y, imgWidth, imgHight))
            y = y + imgHight
        End If

        ' Each header line is centred in a rectangle one font height tall, and y moves down by
        ' that height.
        e.Graphics.DrawString(mSetup.Name, font, Brushes.Black, New RectangleF(x, y, width, font.Height), sf)
        y = y + font.Height

        If mSetup.Name2 <> String.Empty Then
            e.Graphics.DrawString(mSetup.Name2, font, Brushes.Black, New RectangleF(x, y, width, font.Height), sf)
            y = y + font.Height
        End If

        e.Graphics.DrawString(mSetup.MailingAddress + ", " + mSetup.MailingZip + " " + mSetup.MailingCity, font, Brushes.Black, New RectangleF(x, y, width, font.Height), sf)
        y = y + font.Height

        Dim phoneAndFax As String = String.Empty
        ' Phone and fax are combined onto one line. If only the fax is set, the line starts with
        ' the fax label, and if neither is set the line is skipped.
        If mSetup.Telephone <> String.Empty Then phoneAndFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If phoneAndFax <> String.Empty Then
                phoneAndFax = phoneAndFax & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                phoneAndFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If phoneAndFax <> String.Empty Then
            e.Graphics.DrawString(phoneAndFax, font, Brushes.Black, New RectangleF(x, y, width, font.Height), sf)
            y = y + font.Height
        End If

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, font, Brushes.Black, New RectangleF(x, y, width, font.Height), sf)
        y = y + font.Height

        y += 5

        Dim cg As New GaldeRelGiftCard
        Dim gd As GiftCardDetails = cg.CheckBalance(CInt(mSetup.LicenceNo), mGiftCardNo, My.Computer.Name & "\" & My.User.Name, Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "YOUR_ENCRYPTION_KEY"))

        e.Graphics.DrawString(gd.Name, fontTitle, Brushes.Black, New RectangleF(x, y, width, fontTitle.Height), sf)
        y = y + fontTitle.Height

        e.Graphics.DrawString(mGiftCardNo, fontTitle, Brushes.Black, New RectangleF(x, y, width, fontTitle.Height), sf)
        y = y + fontTitle.Height

        y += 5

        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y = y + 3

        sf.FormatFlags = CType(0, System.Drawing.StringFormatFlags)
        ' Drawn at a point rather than in a rectangle, so the date is left-aligned from x = 0 and
        ' does not wrap.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture), font, Brushes.Black, 0, y)
        y = y + font.Height

        e.Graphics.DrawLine(Pens.Black, x, y, width, y)
        y = y + 1

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Transactions", mCulture), font, Brushes.Black, 0, y)
        y = y + font.Height

        ' Each transaction row puts the date at x = 20 and the amount right-aligned in the column
        ' from 150 to 280.
        For Each g As GiftCardTransaction In gd.Transactions
            e.Graphics.DrawString(g.DateTime.ToString("g", mCulture), font, Brushes.Black, 20, y)
            e.Graphics.DrawString(g.Amount.ToString("n", mCulture), font, Brushes.Black, New RectangleF(150, y, 130, font.GetHeight(e.Graphics)), sfRightNoWrap)

            y = y + font.Height
        Next

        y = y + font.Height
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & gd.CurrentAmount.ToString("n", mCulture), fontTitle, Brushes.Black, New RectangleF(x, y, width, fontTitle.Height), sf)
        ' GetHeight returns a Single, and the sum is rounded back to Integer on assignment.
        y = y + (fontTitle.GetHeight(e.Graphics) + 10)

        Dim img As Bitmap
        ' On a custom resolution that is not a multiple of 100 dpi, the barcode is built with
        ' module scale DpiX/100 (203 dpi gives CInt(2.03) = 2). Its resolution is set to the
        ' device dpi, and the draw position is converted with the same factors.
        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim scale As Integer = CInt(e.Graphics.DpiX / 100)
            ' Uses EAN-13 when the card number is a valid GTIN-13 and Code 128 otherwise, with a
            ' bar height of 30 in both cases.
            If Ean.IsGTIN13(mGiftCardNo) Then
                img = Ean.GetEan13(mGiftCardNo, 30, scale)
            Else
                img = PELLANOR.Code128.GetCode128(mGiftCardNo, 30, scale, False, False)
            End If
            img.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(img, New PointF(100 / e.Graphics.DpiX * CInt((width - img.Width) / 2) * scale, 100 / e.Graphics.DpiY * y * scale))
        Else
            If Ean.IsGTIN13(mGiftCardNo) Then
                img = Ean.GetEan13(mGiftCardNo, 30, 1)
            Else
                img = PELLANOR.Code128.GetCode128(mGiftCardNo, 30, 1, False, False)
            End If
            ' On a standard resolution the barcode is drawn at module scale 1 and centred
            ' horizontally.
            e.Graphics.DrawImage(img, CInt((width - img.Width) / 2), y)
        End If

        ' y advances by the bitmap's pixel height in both branches.
        y = y + img.Height

        If gd.ValidUntil.HasValue = True Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ValidTo", mCulture) & " " & gd.ValidUntil.Value.ToString("d", mCulture), font, Brushes.Black, New RectangleF(x, y, width, font.Height), sf)
            y = y + font.Height
        End If

        y = y + 20

        e.Graphics.DrawLine(Pens.Black, 0, y, width, y)
        ' The scissor icon is 10 units tall with its width kept in proportion, and it is placed at
        ' y - 5 so that it straddles the cut line.
        e.Graphics.DrawImage(My.Resources.Scissor, New Rectangle(0, y - 5, CType(10 * My.Resources.Scissor.Width / My.Resources.Scissor.Height, Integer), 10))

        ' The text is measured at the wrapped width first, so the rectangle is tall enough for
        ' every wrapped line.
        Dim size As SizeF = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CheckGiftcardOnWeb", mCulture), font, width - 20)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CheckGiftcardOnWeb", mCulture), font, Brushes.Black, New RectangleF(10, y, width - 20, size.Height), sf)
        y = y + size.Height

        ' The QR code holds the web lookup address, carrying the card number and GiftCardTypeId. A
        ' resolution of 100 dpi makes one bitmap pixel about one hundredth of an inch on the page.
        Dim qrCode As Bitmap = (New QrCode).Encode("http://giftcards.example/gavekort/showcard.aspx?id=" & mGiftCardNo + "&id2=" & gd.GiftCardTypeId, 1, 0)
        qrCode.SetResolution(100, 100)
        e.Graphics.DrawImage(qrCode, CInt((width - qrCode.Width) / 2), y)


    End Sub

    ''' <summary>
    ''' The OPOS slip starts with the printer's top logo instead of the store name and address
    ''' lines. RecLineChars sets the length of the dash rules.
    ''' </summary>
    Private Sub CentralizedGiftcard_OPOS(ByVal p As PosPrinter)
        Dim width As Integer = p.RecLineChars

        Dim text2print As New StringBuilder

        text2print.Append(OposPrinter.PrintTopLogo)

        Dim phoneAndFax As String = String.Empty
        If mSetup.Telephone <> String.Empty Then phoneAndFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If phoneAndFax <> String.Empty Then
                phoneAndFax = phoneAndFax & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                phoneAndFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If phoneAndFax <> String.Empty Then
            text2print.AppendLine(OposPrinter.AlignC & phoneAndFax)
        End If

        Dim cg As New GaldeRelGiftCard
        ' This is the same balance lookup as the page version, with the same failure behaviour.
        Dim gd As GiftCardDetails = cg.CheckBalance(CInt(mSetup.LicenceNo), mGiftCardNo, My.Computer.Name & "\" & My.User.Name, Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "YOUR_ENCRYPTION_KEY"))

        text2print.AppendLine()
        text2print.AppendLine(OposPrinter.AlignC + OposPrinter.SizeHigh + gd.Name)
        text2print.AppendLine(OposPrinter.AlignC + OposPrinter.SizeHigh + mGiftCardNo)

        ' The order of control codes matters: normal size comes before the dash rules, and Reset
        ' after them clears the centring so the transactions print left-aligned.
        text2print.Append(OposPrinter.SizeNormal)
        text2print.AppendLine(StrDup(width, "-"))
        text2print.AppendLine(OposPrinter.AlignC & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture))
        text2print.AppendLine(StrDup(width, "-"))
        text2print.Append(OposPrinter.Reset)

        text2print.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Transactions", mCulture))

        For Each g As GiftCardTransaction In gd.Transactions
            ' MakeLine gets the date as the left text and the amount as the right text, with
            ' Nothing for the middle part.
            text2print.AppendLine(OposPrinter.MakeLine(g.DateTime.ToString("g", mCulture), Nothing, g.Amount.ToString("n", mCulture)))
        Next

        text2print.AppendLine(OposPrinter.SizeHigh + OposPrinter.AlignC + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & gd.CurrentAmount.ToString("n", mCulture))
        If gd.ValidUntil.HasValue = True Then
            text2print.AppendLine(OposPrinter.SizeNormal + OposPrinter.AlignC + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ValidTo", mCulture) & " " & gd.ValidUntil.Value.ToString("d", mCulture))
        End If

        ' When the printer can print receipt barcodes, the buffered text is sent first so it
        ' appears above the Code 128 barcode. The barcode is three receipt lines high, width 1,
        ' and centred (-2).
        If p.CapRecBarCode = True Then
            p.PrintNormal(PrinterStation.Receipt, text2print.ToString)
            p.PrintBarCode(PrinterStation.Receipt, mGiftCardNo, BarCodeSymbology.Code128, p.RecLineHeight * 3, 1, -2, BarCodeTextPosition.Below)

            ' The builder is reused for the section below the barcode, so nothing sent earlier is
            ' printed twice.
            text2print.Clear()
            text2print.AppendLine(StrDup(width, "-"))
            text2print.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CheckGiftcardOnWeb", mCulture))

            p.PrintNormal(PrinterStation.Receipt, text2print.ToString)
            ' The web lookup address is printed as a symbology 204 barcode, with height and width
            ' both half the receipt line width. The division yields a Double that is converted on
            ' the call.
            p.PrintBarCode(PrinterStation.Receipt, "http://giftcards.example/gavekort/showcard.aspx?id=" & mGiftCardNo & "&id2=" & gd.GiftCardTypeId, 204, p.RecLineWidth / 2, p.RecLineWidth / 2, -2, BarCodeTextPosition.Below)
            p.PrintNormal(PrinterStation.Receipt, OposPrinter.FeedCut)
        Else
            ' Without barcode support, the feed-and-cut code goes at the end of the buffer and
            ' everything is sent in one call, so the web-lookup section is left out.
            text2print.Append(OposPrinter.FeedCut)
            p.PrintNormal(PrinterStation.Receipt, text2print.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Builds the receipt as plain text with Norwegian labels written into the code and
    ''' 40-character dash rules. LogType chooses the heading line.
    ''' </summary>
    Private Function GetCashReceipt(ByVal LogType As LogTypeEnum) As String
        ' Missing setup objects are replaced with new defaults so the header and printing options
        ' can be read.
        If mSetup Is Nothing Then mSetup = New Setup

        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting
        End If

        Dim receiptBody As New List(Of String)

        receiptBody.Add(mSetup.Name)
        receiptBody.Add(mSetup.MailingAddress + ", " + mSetup.MailingZip + " " + mSetup.MailingCity)
        ' Unlike the gift card slip, phone and fax labels are always printed, even when the values
        ' are empty.
        receiptBody.Add("Tlf: " & mSetup.Telephone & " Faks: " & mSetup.Telefax)

        receiptBody.Add("Org.nr: " & mSetup.CompanyNo)
        receiptBody.Add(StrDup(40, "-"))

        Select Case LogType
            Case LogTypeEnum.CashReceipt
                ' A negative order amount marks the receipt as a return receipt, and a zero or
                ' positive amount marks it as a sales receipt.
                If mOrder.Amount < 0 Then
                    receiptBody.Add("Returkvittering")
                Else
                    receiptBody.Add("Salgskvittering")
                End If
            Case LogTypeEnum.TemporaryCashReceipt
                receiptBody.Add("Foreløpig kvittering")
                receiptBody.Add("IKKE KVITTERING FOR KJØP")
            Case LogTypeEnum.ManualCashReceipt
                receiptBody.Add("KOPI")
        End Select

        If mOrder.RefundNote = True Then
            receiptBody.Add("* Tilgodelapp *")
            ' The credit note number is looked up by order ID and printed only when it is not null
            ' or empty.
            Dim centralizedCreditNoteNo As String = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)
            If String.IsNullOrEmpty(centralizedCreditNoteNo) = False Then
                receiptBody.Add(centralizedCreditNoteNo)
            End If
        End If

        receiptBody.Add(StrDup(40, "-"))
        ' If InvoiceDate has no value, the current time is used.
        receiptBody.Add("Dato: " & mOrder.InvoiceDate.GetValueOrDefault(Now()).ToString("dd.MM.yy kl. HH.mm") & ", O.nr: " & mOrder.ID)
        receiptBody.Add("Kasse id: " & mSetup.LicenceNo & "-" & mOrder.SelviFenGroup.ID)
        receiptBody.Add("Kunde:" & mOrder.Customer.Name)
        If mSetupPrinting.AddressOnReceipt Then
            receiptBody.Add(DivideByComma(mOrder.Customer.MailingAddress, mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity))
        End If
        receiptBody.Add("Selger: " & mOrder.Employee.Name)
        If mOrder.Reference <> String.Empty Then receiptBody.Add("Merket: " & mOrder.Reference)
        If mOrder.YourRef <> String.Empty Then receiptBody.Add("Deres ref.:" & mOrder.YourRef)

        receiptBody.Add(StrDup(40, "-"))

        If mOrder.Info <> String.Empty AndAlso mSetupPrinting.NoCashOrderInfo = False Then
            receiptBody.Add(mOrder.Info)
        End If

        For Each orderLine As OrderLine In mOrder.OrderLines
            receiptBody.Add(orderLine.Count & " " & orderLine.Description & " = " & orderLine.Amount.ToString("n"))
            For Each sn As SerialNumber In orderLine.SerialNumbers
                receiptBody.Add("S.no: " & sn.lv)
            Next
            If orderLine.Info <> String.Empty Then receiptBody.Add(orderLine.Info)
        Next

        receiptBody.Add(StrDup(40, "-"))
        receiptBody.Add("Totalt " & mOrder.Amount.ToString("n"))
        For Each vs As VatSpecification In mOrder.VatSpecification
            If vs.VatType = VatTypeEnum.VatAccountable Then
                receiptBody.Add("Herav " & vs.Percentage & "% mva (" & vs.Amount.ToString("n") & ")  " & vs.Vat.ToString("n"))
            Else
                receiptBody.Add("Ikke fradragsberettiget " & vs.Amount.ToString("n"))
            End If
        Next

        ' Payments are sorted by CashPaymentType in descending order before they are listed and
        ' summed.
        mOrder.CashPayments.ApplySort(TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), ListSortDirection.Descending)

        ' total starts as the negated order amount, rounded to 2 decimals, and each payment is
        ' then added to it. Example: amount 245.50 and a 300 payment with 20 tip give total 54.50,
        ' printed as Tips 20.00 and Tilbake 34.50.
        Dim total As Decimal = Decimal.Round(Decimal.Negate(mOrder.Amount), 2, MidpointRounding.AwayFromZero)
        Dim tip As New Decimal
        For Each cashPayment As CashPayment In mOrder.CashPayments
            receiptBody.Add(cashPayment.Name & " " & cashPayment.Amount.ToString("n"))
            total += cashPayment.Amount
            tip += cashPayment.Tip
        Next

        ' Change is printed only for ordinary receipts with a positive remainder. A refund note
        ' shows the same figures as a credit balance after the receipt text.
        If mOrder.RefundNote = False AndAlso total > Decimal.Zero Then
            If tip > 0 Then
                receiptBody.Add("Tips " & tip.ToString("n"))
                receiptBody.Add("Tilbake " & (total - tip).ToString("n"))
            Else
                receiptBody.Add("Tilbake " & total.ToString("n"))
            End If
        End If

        ' The configured receipt text has its field and date codes filled from the order, using
        ' the invoice date or now.
        receiptBody.Add(ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now)))
        If mOrder.RefundNote = True AndAlso total > Decimal.Zero Then
            If tip > 0 Then
                receiptBody.Add("Tips " & tip.ToString("n"))
                receiptBody.Add("Beløp tilgode " & (total - tip).ToString("n"))
            Else
                receiptBody.Add("Beløp tilgode " & total.ToString("n"))
            End If
        End If

        If mOrder.RecieptText <> String.Empty Then receiptBody.Add(mOrder.RecieptText)

        ' Lines are joined with CRLF and no trailing line break.
        Return Join(receiptBody.ToArray, vbCrLf)
    End Function

End Class
