' Prints a gift card receipt either by drawing on a GDI+ print page or by sending escape-coded
' text to a UnifiedPOS receipt printer. Both paths work out the card balance the same way. They
' add the unit price of each sales order line the card was sold on, then subtract gift card cash
' payments, deposit payments and returned lines. Both read the class fields for the setup,
' printing setup, culture, logo and card number, and the footer and barcode depend on the same
' settings, so the two routines must be changed together.
Imports System.Drawing.Printing
Imports PELLANOR
Imports Microsoft.PointOfService

Partial Public Class PrintCashOrder

#Region "Gift Card"
    ''' <summary>
    ''' PrintPage handler that lays out the whole receipt top-down on one page, moving the running y
    ''' offset past each row it draws. Page units are the printing default of hundredths of an inch
    ''' unless the custom-resolution barcode branch rescales them.
    ''' </summary>
    Private Sub Giftcard_PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim font6 As New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)
        Dim center10 As New System.Drawing.StringFormat
        center10.Alignment = System.Drawing.StringAlignment.Center
        Dim right10 As New System.Drawing.StringFormat
        right10.Alignment = System.Drawing.StringAlignment.Far
        right10.FormatFlags = 0
        Dim font10B As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
        Dim font8 As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)

        Dim y As Integer = 0
        Dim x As Integer = 0

        ' The printable width, converted to an integer, is used for centering and for the
        ' full-width separator lines.
        Dim pWidth As Integer = e.Graphics.VisibleClipBounds.Width
        Dim yLogo As Integer = 80
        Dim wLogo As Integer
        Dim x2Logo As Integer
        If mImage IsNot Nothing Then
            ' The logo is scaled to a height of 80 with its aspect ratio kept. If that makes it
            ' wider than 280, the width is fixed at 260 and the height is recomputed; a 400x100
            ' image gives 320, then 260 wide and 65 high.
            wLogo = yLogo * mImage.Width / mImage.Height
            If wLogo > 280 Then
                wLogo = 260
                yLogo = wLogo * mImage.Height / mImage.Width
            End If
            ' Centers the logo; with x at 0 and pWidth 280, a 260-wide logo starts at 140 - 130 =
            ' 10.
            x2Logo = (pWidth - x) / 2 - (wLogo / 2) + x
            e.Graphics.DrawImage(mImage, New RectangleF(x2Logo, y, wLogo, yLogo))
            y = y + yLogo
        End If
        e.Graphics.DrawString(mSetup.Name, font6, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font6.Height), center10)
        y = y + font6.Height

        If mSetup.Name2 <> String.Empty Then
            e.Graphics.DrawString(mSetup.Name2, font6, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font6.Height), center10)
            y = y + font6.Height
        End If

        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, font6, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font6.Height), center10)
        y = y + font6.Height
        ' Phone and fax share one row when both are set, and the row is left out entirely when
        ' neither is.
        Dim PhoneRow As String = String.Empty
        If mSetup.Telephone <> String.Empty Then
            PhoneRow = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If PhoneRow <> String.Empty Then
                PhoneRow = PhoneRow & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                PhoneRow = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If PhoneRow <> String.Empty Then
            e.Graphics.DrawString(PhoneRow, font6, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font6.Height), center10)
            y = y + font6.Height
        End If

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, font6, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font6.Height), center10)
        y = y + font6.Height

        y = y + 5
        e.Graphics.DrawString(Setup.GiftCardName, font10B, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font10B.Height), center10)
        y = y + font10B.Height

        e.Graphics.DrawString(mGiftCardNo, font10B, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font10B.Height), center10)
        y = y + font10B.Height
        y = y + 5

        e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, pWidth, y)
        y = y + 3

        ' Purchases are the serial number rows of the shared gift card article that carry this
        ' card number. Every row ID is kept for the payment lookup, and only rows issued out to a
        ' sales order add value. Each adds the line's unit price, so a line of 500 for 2 cards
        ' adds 250, and lines with a zero count add nothing.
        Dim linesList As New SmartList(Of OrderLine)
        Dim sernumList As New List(Of String)
        Dim curValue As Decimal
        ' Single quotes are doubled so the card number can sit inside a quoted literal in the
        ' filter text.
        For Each sn As SerialNumber In New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and SerialNumber='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
            sernumList.Add(sn.ID)
            If sn.OutType = SerialNumberOutType.SalesOrder Then
                Dim ol As New OrderLine(sn.OutId)
                linesList.Add(ol)
                If ol.Count <> 0 Then
                    curValue = curValue + ol.Amount / ol.Count
                End If
            End If
        Next

        Dim cashpaymentslist As New SmartList(Of CashPayment)
        ' The fill runs only when serial numbers were found, so the filter never gets an empty
        ' in-list. Cash payments are matched by serial number ID, not by card number.
        If sernumList.Count > 0 Then cashpaymentslist.Fill("CashPaymentType=" & CInt(CashPaymentType.GiftCard) & " and RefID in (" & Join(sernumList.ToArray, ",") & ")")
        For Each cp As CashPayment In cashpaymentslist
            curValue = curValue - cp.Amount
        Next

        ' Deposit payments, unlike cash payments, are matched on the card number text in
        ' StringRef.
        Dim paymentslist As New SmartList(Of DepositPayment)("DepositPaymentType=" & DepositPaymentType.GiftCard & " and StringRef='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
        For Each cp As DepositPayment In paymentslist
            curValue = curValue - cp.Amount
        Next
        Dim returnlinesList As New SmartList(Of OrderLine)
        ' Returns are serial number rows that came back in through a sales order line, and each
        ' subtracts its line's unit price. Bought for 250, then 100 paid in cash and 50 by
        ' deposit, leaves a balance of 100.
        For Each sn As SerialNumber In New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and InType=" & CInt(SerialNumberInType.SalesOrderLine) & " and SerialNumber='" & mGiftCardNo.Replace("'", "''") & "'")
            Dim ol As New OrderLine(sn.InID)
            returnlinesList.Add(ol)
            If ol.Count <> 0 Then
                curValue = curValue - ol.Amount / ol.Count
            End If
        Next


        ' The printed date is the time of printing, not the date of the sale.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture), font6, System.Drawing.Brushes.Black, 0, y)
        y = y + font6.Height

        ' Customer and our reference come from the order of the first purchase line only.
        If linesList.Count > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & linesList.Item(0).Order.Customer.Name, font6, System.Drawing.Brushes.Black, 0, y)
            y = y + font6.Height
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & linesList.Item(0).Order.Employee.Name, font6, System.Drawing.Brushes.Black, 0, y)
            y = y + font6.Height
        End If

        e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, pWidth, y)
        y = y + 1

        ' The setting hides the purchase, usage and return listings, but the balance below is
        ' printed either way.
        If Not mSetupPrinting.DoNotPrintGiftCardSummary Then

            If linesList.Count > 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Purchase", mCulture), font6, System.Drawing.Brushes.Black, 0, y)
                y = y + font6.Height

                For Each ol As OrderLine In linesList
                    e.Graphics.DrawString(ol.OrderLineDate.ToString("g", mCulture), font6, System.Drawing.Brushes.Black, 20, y)
                    ' Amounts are right-aligned in a fixed box from 150 to 280, independent of the
                    ' page width.
                    e.Graphics.DrawString((ol.Amount / ol.Count).ToString("n", mCulture), font6, System.Drawing.Brushes.Black, New RectangleF(150, y, 130, font6.GetHeight(e.Graphics)), right10)
                    y = y + font6.Height
                Next

                y = y + font6.Height
            End If

            If cashpaymentslist.Count > 0 OrElse paymentslist.Count > 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Usage", mCulture), font6, System.Drawing.Brushes.Black, 0, y)
                y = y + font6.Height
                For Each cp As CashPayment In cashpaymentslist
                    ' A cash payment's date is its order's invoice date; Value expects that date
                    ' to be present, and an empty nullable throws.
                    e.Graphics.DrawString(cp.Order.InvoiceDate.Value.ToString("g", mCulture), font6, System.Drawing.Brushes.Black, 20, y)
                    e.Graphics.DrawString(cp.Amount.ToString("n", mCulture), font6, System.Drawing.Brushes.Black, New RectangleF(150, y, 130, font6.GetHeight(e.Graphics)), right10)
                    y = y + font6.Height
                Next
                For Each cp As DepositPayment In paymentslist
                    e.Graphics.DrawString(cp.Deposit.DepositDate.ToString("g", mCulture), font6, System.Drawing.Brushes.Black, 20, y)
                    e.Graphics.DrawString(cp.Amount.ToString("n", mCulture), font6, System.Drawing.Brushes.Black, New RectangleF(150, y, 130, font6.GetHeight(e.Graphics)), right10)
                    y = y + font6.Height
                Next
                y = y + font6.Height
            End If

            If returnlinesList.Count > 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnString", mCulture), font6, System.Drawing.Brushes.Black, 0, y)
                y = y + font6.Height

                For Each ol As OrderLine In returnlinesList
                    e.Graphics.DrawString(ol.OrderLineDate.ToString("g", mCulture), font6, System.Drawing.Brushes.Black, 20, y)
                    e.Graphics.DrawString((ol.Amount / ol.Count).ToString("n", mCulture), font6, System.Drawing.Brushes.Black, New RectangleF(150, y, 130, font6.GetHeight(e.Graphics)), right10)
                    y = y + font6.Height
                Next
                y = y + font6.Height
            End If

        End If

        ' The balance is printed after any listings, and 10 extra units are left before the
        ' barcode.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & curValue.ToString("n", mCulture), font10B, System.Drawing.Brushes.Black, New RectangleF(x, y, pWidth, font10B.Height), center10)
        y = y + (font10B.GetHeight(e.Graphics) + 10)

        ' On a custom printer resolution whose X is not a multiple of 100, the barcode is rendered
        ' at an integer scale of the device dpi over 100. At 203 dpi, f is 2 because 2.03 is
        ' rounded on conversion.
        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then

            Dim f As Integer = e.Graphics.DpiX / 100
            Dim bmp As Bitmap

            ' A valid GTIN-13 card number gets an EAN-13 barcode and anything else gets Code 128,
            ' both built with the same arguments.
            If Ean.IsGTIN13(mGiftCardNo) Then
                bmp = Ean.GetEan13(mGiftCardNo, 30, f)
            Else
                bmp = Code128.GetCode128(mGiftCardNo, 30, f, False, False)
            End If
            ' Giving the bitmap the device dpi makes GDI+ draw it at its physical size, so each
            ' bitmap pixel lands on one printer dot. The position is then converted to page units.
            ' With pWidth 280, a 200-wide bitmap, f 2 and 203 dpi, x is 100/203 * 40 * 2, about
            ' 39.4.
            bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(bmp, New PointF(100 / e.Graphics.DpiX * CInt((pWidth - bmp.Width) / 2) * f, 100 / e.Graphics.DpiY * y * f))
        Else
            Dim bmp As Bitmap
            If Ean.IsGTIN13(mGiftCardNo) Then
                bmp = Ean.GetEan13(mGiftCardNo, 30, 1)
            Else
                bmp = Code128.GetCode128(mGiftCardNo, 30, 1, False, False)
            End If
            ' On standard resolutions the barcode is built at scale 1 and centered at the current
            ' y.
            e.Graphics.DrawImage(bmp, CInt((pWidth - bmp.Width) / 2), y)
        End If

        ' The barcode height is never added to y, so the fixed 25-unit step is the only space
        ' between barcode and footer.
        If mSetupPrinting.GiftCardText <> String.Empty Then
            y = y + 25

            Dim printText As String
            If linesList.Count > 0 Then
                ' Date codes in the footer are replaced using the latest invoice date among the
                ' purchase orders, with orders lacking one counted as now. With no purchases, now
                ' is used.
                printText = Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Aggregate item In linesList Into Max(item.Order.InvoiceDate.GetValueOrDefault(Now)))
            Else
                printText = Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Now)
            End If

            Dim stringSize As SizeF

            ' Measuring with the wrap width gives a rectangle tall enough for the wrapped footer,
            ' with a 10-unit margin on each side.
            stringSize = e.Graphics.MeasureString(printText, font6, pWidth - 20)

            e.Graphics.DrawString(printText, font6, System.Drawing.Brushes.Black, New RectangleF(10, y, pWidth - 20, stringSize.Height), center10)
        End If
    End Sub

    ''' <summary>
    ''' Builds the receipt as one text buffer of OposPrinter control codes and sends it with
    ''' PrintNormal. The header is shorter than the page version: a stored top logo and the phone
    ''' row, without name, address or company number.
    ''' </summary>
    Private Sub Giftcard_OPOS(ByVal p As PosPrinter)
        ' The printer's characters per receipt line size the dashed separators to the full paper
        ' width.
        Dim RecLineChars As Integer = p.RecLineChars

        Dim sb As New System.Text.StringBuilder()

        sb.Append(OposPrinter.PrintTopLogo)

        Dim PhoneRow As String = String.Empty
        If mSetup.Telephone <> String.Empty Then
            PhoneRow = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If PhoneRow <> String.Empty Then
                PhoneRow = PhoneRow & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                PhoneRow = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If PhoneRow <> String.Empty Then
            sb.AppendLine(OposPrinter.AlignC & PhoneRow)
        End If

        sb.AppendLine()

        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & Setup.GiftCardName)
        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mGiftCardNo)
        ' Reset follows the double-height lines so that the separator and everything after it
        ' print at normal size.
        sb.Append(OposPrinter.Reset)

        sb.AppendLine(StrDup(RecLineChars, "-"))

        ' Same balance calculation as the page version, including the zero-count guard and the
        ' skipped lookup on no serial numbers; both must stay in step.
        Dim curValue As Decimal
        Dim linesList As New SmartList(Of OrderLine)
        Dim sernumList As New List(Of String)

        For Each sn As SerialNumber In New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and SerialNumber='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
            sernumList.Add(sn.ID)
            If sn.OutType = SerialNumberOutType.SalesOrder Then
                Dim ol As New OrderLine(sn.OutId)
                linesList.Add(ol)
                If ol.Count <> 0 Then
                    curValue = curValue + ol.Amount / ol.Count
                End If
            End If
        Next

        Dim cashpaymentslist As New SmartList(Of CashPayment)
        If sernumList.Count > 0 Then cashpaymentslist.Fill("CashPaymentType=" & CInt(CashPaymentType.GiftCard) & " and RefID in (" & Join(sernumList.ToArray, ",") & ")")
        For Each cp As CashPayment In cashpaymentslist
            curValue = curValue - cp.Amount
        Next

        Dim paymentslist As New SmartList(Of DepositPayment)("DepositPaymentType=" & DepositPaymentType.GiftCard & " and StringRef='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
        For Each cp As DepositPayment In paymentslist
            curValue = curValue - cp.Amount
        Next

        Dim returnlinesList As New SmartList(Of OrderLine)
        For Each sn As SerialNumber In New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and InType=" & CInt(SerialNumberInType.SalesOrderLine) & " and SerialNumber='" & mGiftCardNo.Replace("'", "''") & "'")
            Dim ol As New OrderLine(sn.InID)
            returnlinesList.Add(ol)
            If ol.Count <> 0 Then
                curValue = curValue - ol.Amount / ol.Count
            End If
        Next

        sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture))

        If linesList.Count > 0 Then
            sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & linesList.Item(0).Order.Customer.Name)
            sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & linesList.Item(0).Order.Employee.Name)
        End If

        sb.AppendLine(StrDup(RecLineChars, "-"))

        If Not mSetupPrinting.DoNotPrintGiftCardSummary Then
            If linesList.Count > 0 Then
                sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Purchase", mCulture))
                For Each ol As OrderLine In linesList
                    ' Each purchase becomes one row from MakeLine, given the date and the unit
                    ' price with Nothing between them.
                    sb.AppendLine(OposPrinter.MakeLine(ol.OrderLineDate.ToString("g", mCulture), Nothing, (ol.Amount / ol.Count).ToString("n", mCulture)))
                Next
                sb.AppendLine()
            End If

            If cashpaymentslist.Count > 0 OrElse paymentslist.Count > 0 Then
                sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Usage", mCulture))

                For Each cp As CashPayment In cashpaymentslist
                    sb.AppendLine(OposPrinter.MakeLine(cp.Order.InvoiceDate.Value.ToString("g", mCulture), Nothing, cp.Amount.ToString("n", mCulture)))
                Next

                For Each cp As DepositPayment In paymentslist
                    sb.AppendLine(OposPrinter.MakeLine(cp.Deposit.DepositDate.ToString("g", mCulture), Nothing, cp.Amount.ToString("n", mCulture)))
                Next

                sb.AppendLine()
            End If

            If returnlinesList.Count > 0 Then
                sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnString", mCulture))
                For Each ol As OrderLine In returnlinesList
                    sb.AppendLine(OposPrinter.MakeLine(ol.OrderLineDate.ToString("g", mCulture), Nothing, (ol.Amount / ol.Count).ToString("n", mCulture)))
                Next
                sb.AppendLine()
            End If
        End If

        ' The balance is printed double height and centered, then reset back to normal.
        sb.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & curValue.ToString("n", mCulture))
        sb.AppendLine(OposPrinter.Reset)

        ' When the printer can print barcodes itself, the buffered text goes out first, followed
        ' by a native Code 128 barcode. It is three receipt lines high, width 1, with alignment
        ' -2, the UnifiedPOS centered value, and the text printed below. Unlike the page version
        ' there is no EAN-13 choice here.
        If p.CapRecBarCode Then
            p.PrintNormal(PrinterStation.Receipt, sb.ToString)
            p.PrintBarCode(PrinterStation.Receipt, mGiftCardNo, BarCodeSymbology.Code128, p.RecLineHeight * 3, 1, -2, BarCodeTextPosition.Below)

            ' The footer and the feed-and-cut follow the barcode in a separate PrintNormal call;
            ' without footer text, only the cut is sent.
            If mSetupPrinting.GiftCardText <> String.Empty Then

                If linesList.Count > 0 Then
                    p.PrintNormal(PrinterStation.Receipt, OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Aggregate item In linesList Into Max(item.Order.InvoiceDate.GetValueOrDefault(Now)))) & OposPrinter.FeedCut)
                Else
                    p.PrintNormal(PrinterStation.Receipt, OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Now)) & OposPrinter.FeedCut)
                End If

            Else
                p.PrintNormal(PrinterStation.Receipt, OposPrinter.FeedCut)
            End If


        Else


            ' Without barcode support, no barcode is printed. The footer and cut are appended to
            ' the same buffer so the receipt goes out in a single call.
            If mSetupPrinting.GiftCardText <> String.Empty Then

                If linesList.Count > 0 Then
                    sb.Append(OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Aggregate item In linesList Into Max(item.Order.InvoiceDate.GetValueOrDefault(Now)))) & OposPrinter.FeedCut)
                Else
                    sb.Append(OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Now)) & OposPrinter.FeedCut)
                End If

            Else
                sb.Append(OposPrinter.FeedCut)
            End If

            p.PrintNormal(PrinterStation.Receipt, sb.ToString)

        End If

    End Sub

#End Region


End Class
