' Prints a gift card slip in three ways: from locally stored records to an OPOS receipt printer,
' and from a web service balance lookup either to an OPOS receipt printer or as a page drawn with
' System.Drawing. All three read the shared fields for setup, printing setup, logo image, culture
' and card number, which must be set before any of them runs. The local receipt path rebuilds the
' balance from the card's sales, cash payments, deposit payments and returns. The central paths
' print the balance and transactions as the service returns them. Each receipt path collects
' escape-coded text in a buffer and sends it with PrintNormal, splitting the output around barcode
' calls only when the printer reports barcode support.
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Text
Imports Microsoft.PointOfService
Imports DRANEVEX.Enums
Imports PELLANOR
Imports System.Globalization

Partial Public Class PrintCashOrder

	''' <summary>
	''' Computes the balance from local records and prints the slip on the receipt station, with a
	''' Code 128 barcode when the printer supports it.
	''' </summary>
	Private Sub Giftcard_OPOS(ByVal p As PosPrinter)
		Dim maxChars As Integer = p.RecLineChars
		Dim sb As New StringBuilder
		sb.Append(OposPrinter.PrintTopLogo)
		Dim _exp As String = String.Empty
		' Phone and fax share one centered line; either part is left out when empty, and the line
		' is skipped when both are.
		If mSetup.Telephone <> String.Empty Then
			_exp = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
		End If
		If mSetup.Telefax <> String.Empty Then
			If _exp <> String.Empty Then
				_exp &= " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
			Else
				_exp = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
			End If
		End If
		If _exp <> String.Empty Then
			sb.AppendLine(OposPrinter.AlignC & _exp)
		End If
		sb.AppendLine()
		sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & Setup.GiftCardName)
		sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mGiftCardNo)
		' Resets the double-height heading so the divider prints at normal size.
		sb.Append(OposPrinter.Reset)
		sb.AppendLine(StrDup(maxChars, "-"))
		' Starts at zero; each sale adds its per-unit price, and each use and return subtracts.
		Dim bal As Decimal
		Dim orderLines As New SmartList(Of OrderLine)
		Dim payID As New List(Of String)
		' Serial numbers of this card under the shared gift card article; their IDs are the keys
		' for the cash payment lookup.
		Dim items As SmartList(Of SerialNumber) = New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and SerialNumber='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
		For Each item As SerialNumber In items
			payID.Add(item.ID)
			If item.OutType = SerialNumberOutType.SalesOrder Then
				Dim ol As New OrderLine(item.OutId)
				orderLines.Add(ol)
				' Per-unit value: a line of amount 500 with count 2 adds 250, since one line can
				' sell several cards and a serial number stands for one. A count of zero adds
				' nothing.
				If ol.Count <> 0 Then bal += ol.Amount / ol.Count
			End If
		Next
		Dim cashPayments As New SmartList(Of CashPayment)
		' Fills only when some serial number was found, so the IN list is never empty; cash
		' payments of type -3 referring to any of those IDs count as uses.
		If payID.Count > 0 Then cashPayments.Fill("CashPaymentType=-3 and RefID in (" & Join(payID.ToArray, ",") & ")")
		For Each item As CashPayment In cashPayments
			bal -= item.Amount
		Next
		' Deposit payments are matched on the card number text rather than on serial number IDs.
		Dim depositPayments As New SmartList(Of DepositPayment)("DepositPaymentType=-3 and StringRef='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
		For Each item As DepositPayment In depositPayments
			bal -= item.Amount
		Next
		Dim returns As New SmartList(Of OrderLine)
		' Serial numbers with InType 2 came back in; InID points to the order line of the return.
		For Each item As SerialNumber In New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and InType=2 and SerialNumber='" & mGiftCardNo.Replace("'", "''") & "'")
			Dim ol As New OrderLine(item.InID)
			returns.Add(ol)
			' Example: one sale of 500, a cash use of 200 and no returns leave a printed balance
			' of 300.
			If ol.Count <> 0 Then bal -= ol.Amount / ol.Count
		Next
		sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture))
		' Customer and employee come from the first sale line only, and are left out when the card
		' has no recorded sale.
		If orderLines.Count > 0 Then
			sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & orderLines(0).Order.Customer.Name)
			sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & orderLines(0).Order.Employee.Name)
		End If
		sb.AppendLine(StrDup(maxChars, "-"))
		' This setting hides the purchase, usage and return sections but not the balance line.
		If Not mSetupPrinting.DoNotPrintGiftCardSummary Then
			If orderLines.Count > 0 Then
				sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Purchase", mCulture))
				For Each item As OrderLine In orderLines
					sb.AppendLine(OposPrinter.MakeLine(item.OrderLineDate.ToString("g", mCulture), Nothing, (item.Amount / item.Count).ToString("n", mCulture)))
				Next
				sb.AppendLine()
			End If
			If cashPayments.Count > 0 OrElse depositPayments.Count > 0 Then
				sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Usage", mCulture))
				For Each item As CashPayment In cashPayments
					sb.AppendLine(OposPrinter.MakeLine(item.Order.InvoiceDate.Value.ToString("g", mCulture), Nothing, item.Amount.ToString("n", mCulture)))
				Next
				For Each item As DepositPayment In depositPayments
					sb.AppendLine(OposPrinter.MakeLine(item.Deposit.DepositDate.ToString("g", mCulture), Nothing, item.Amount.ToString("n", mCulture)))
				Next
				sb.AppendLine()
			End If
			If returns.Count > 0 Then
				sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnString", mCulture))
				For Each item As OrderLine In returns
					sb.AppendLine(OposPrinter.MakeLine(item.OrderLineDate.ToString("g", mCulture), Nothing, (item.Amount / item.Count).ToString("n", mCulture)))
				Next
				sb.AppendLine()
			End If
		End If
		sb.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & bal.ToString("n", mCulture))
		sb.AppendLine(OposPrinter.Reset)
		' With barcode support, the buffer is printed before PrintBarCode so the barcode lands
		' below the balance, and the closing text follows in its own call. Without it, the closing
		' text joins the same buffer and no barcode prints.
		If p.CapRecBarCode Then
			p.PrintNormal(PrinterStation.Receipt, sb.ToString)
			p.PrintBarCode(PrinterStation.Receipt, mGiftCardNo, BarCodeSymbology.Code128, p.RecLineHeight * 3, 1, PosPrinter.PrinterBarCodeCenter, BarCodeTextPosition.Below)
			If mSetupPrinting.GiftCardText <> String.Empty Then
				If orderLines.Count > 0 Then
					' Date codes in the closing text are filled from the latest invoice date among
					' the sale lines, with a missing invoice date counting as now; sales invoiced
					' on two dates use the later one.
					p.PrintNormal(PrinterStation.Receipt, OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, orderLines.Max(Function(item As OrderLine) item.Order.InvoiceDate.GetValueOrDefault(Now)))) & OposPrinter.FeedCut)
				Else
					p.PrintNormal(PrinterStation.Receipt, OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Now)) & OposPrinter.FeedCut)
				End If
			Else
				p.PrintNormal(PrinterStation.Receipt, OposPrinter.FeedCut)
			End If
		Else
			If mSetupPrinting.GiftCardText <> String.Empty Then
				If orderLines.Count > 0 Then
					sb.Append(OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, orderLines.Max(Function(item As OrderLine) item.Order.InvoiceDate.GetValueOrDefault(Now)))) & OposPrinter.FeedCut)
				Else
					sb.Append(OposPrinter.CenterSection(Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Now)) & OposPrinter.FeedCut)
				End If
			Else
				sb.Append(OposPrinter.FeedCut)
			End If
			p.PrintNormal(PrinterStation.Receipt, sb.ToString)
		End If
	End Sub

	''' <summary>
	''' Draws the slip top to bottom, moving the offsetY cursor down after each item; card data
	''' comes from the web service rather than from local records.
	''' </summary>
	Private Sub CentralizedGiftcard_PrintPage(ByVal sender As Object, e As PrintPageEventArgs)
		Dim font As New Drawing.Font("Arial", 10, FontStyle.Regular)
		Dim sf As New StringFormat()
		sf.Alignment = StringAlignment.Center
		Dim sfRight As New StringFormat
		sfRight.Alignment = StringAlignment.Far
		sfRight.FormatFlags = 0
		Dim fontHeader As New Drawing.Font("Arial", 12, FontStyle.Bold)
		Dim fontTrans As New Drawing.Font("Arial", 8, FontStyle.Regular)
		Dim offsetY As Integer = 0
		Dim offsetX As Integer = 0
		Dim LogoHeight As Integer = 80
		' The visible clip width serves as the page width for every centered item.
		Dim usableWidth As Integer = CInt(e.Graphics.VisibleClipBounds.Width)

		If mImage IsNot Nothing Then
			' Logo is scaled to 80 high with its aspect ratio kept; a 400x100 logo gives width
			' 320, which is over 280, so width becomes 260 and height 65.
			Dim LogoWidth As Integer = CInt(LogoHeight * mImage.Width / mImage.Height)
			If LogoWidth > 280 Then
				LogoWidth = 260
				LogoHeight = CInt(LogoWidth * mImage.Height / mImage.Width)
			End If
			' With offsetX at zero this reduces to centering the logo on the usable width.
			Dim logoX As Integer = CInt((usableWidth - offsetX) / 2 - (LogoWidth / 2) + offsetX)
			e.Graphics.DrawImage(mImage, New RectangleF(logoX, offsetY, LogoWidth, LogoHeight))
			offsetY += LogoHeight
		End If

		e.Graphics.DrawString(mSetup.Name, font, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, font.Height), sf)
		offsetY += font.Height
		If mSetup.Name2 <> String.Empty Then
			e.Graphics.DrawString(mSetup.Name2, font, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, font.Height), sf)
			offsetY += font.Height
		End If
		e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, font, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, font.Height), sf)
		offsetY += font.Height

		Dim html As String = String.Empty

		If mSetup.Telephone <> String.Empty Then
			html = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
		End If
		If mSetup.Telefax <> String.Empty Then
			If html <> String.Empty Then
				html &= " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
			Else
				html = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
			End If
		End If
		If html <> String.Empty Then
			e.Graphics.DrawString(html, font, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, font.Height), sf)
			offsetY += font.Height
		End If
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, font, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, font.Height), sf)
		offsetY += font.Height

		offsetY += 5

		Dim gcClient As New no.galderel.GaldeRelGiftCard.GaldeRelGiftCard
		Dim card As no.galderel.GaldeRelGiftCard.GiftCardDetails = gcClient.CheckBalance(CInt(mSetup.LicenceNo), mGiftCardNo, My.Computer.Name & "\" & My.User.Name, Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "ENCRYPTION_KEY_PLACEHOLDER"))
		e.Graphics.DrawString(card.Name, fontHeader, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, fontHeader.Height), sf)
		offsetY += fontHeader.Height
		e.Graphics.DrawString(mGiftCardNo, fontHeader, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, fontHeader.Height), sf)
		offsetY += fontHeader.Height

		offsetY += 5
		e.Graphics.DrawLine(Pens.Black, offsetX, offsetY, usableWidth, offsetY)
		offsetY += 3

		sf.FormatFlags = 0

		' Drawn at a point with no format, so the date line is left aligned unlike the heading
		' above.
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture), font, Brushes.Black, 0, offsetY)
		offsetY += font.Height

		e.Graphics.DrawLine(Pens.Black, offsetX, offsetY, usableWidth, offsetY)
		offsetY += 1

		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Transactions", mCulture), font, Brushes.Black, 0, offsetY)
		offsetY += font.Height

		For Each item As no.galderel.GaldeRelGiftCard.GiftCardTransaction In card.Transactions
			e.Graphics.DrawString(item.DateTime.ToString("g", mCulture), font, Brushes.Black, 20, offsetY)
			' Amounts are right aligned in a 130-wide box starting at x 150, so their right edges
			' line up at 280.
			e.Graphics.DrawString(item.Amount.ToString("n", mCulture), font, Brushes.Black, New RectangleF(150, offsetY, 130, font.GetHeight(e.Graphics)), sfRight)
			offsetY += font.Height
		Next

		offsetY += font.Height
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & card.CurrentAmount.ToString("n", mCulture), fontHeader, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, fontHeader.Height), sf)
		offsetY = CInt(offsetY + (fontHeader.GetHeight(e.Graphics) + 10))

		Dim img As Bitmap
		' On a custom resolution whose X is not a multiple of 100, the barcode is built with a
		' module width factor of DpiX/100, tagged with the device DPI, and positioned with
		' coordinates scaled by factor times 100/DPI; at 203 DPI the factor is 2 and positions
		' scale by about 0.99.
		If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
			Dim factor As Integer = CInt(e.Graphics.DpiX / 100)
			' A number that is a valid GTIN-13 gets an EAN-13 barcode; any other gets Code 128.
			If Ean.IsGTIN13(mGiftCardNo) Then
				img = Ean.GetEan13(mGiftCardNo, 30, factor)
			Else
				img = Code128.GetCode128(mGiftCardNo, 30, factor, False, False)
			End If
			img.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
			e.Graphics.DrawImage(img, New PointF((100 / e.Graphics.DpiX * CInt(((usableWidth - img.Width) / 2)) * factor), 100 / e.Graphics.DpiY * offsetY * factor))
		Else
			If Ean.IsGTIN13(mGiftCardNo) Then
				img = Ean.GetEan13(mGiftCardNo, 30, 1)
			Else
				img = Code128.GetCode128(mGiftCardNo, 30, 1, False, False)
			End If
			e.Graphics.DrawImage(img, CInt(((usableWidth - img.Width) / 2)), offsetY)
		End If
		' img is set on both branches, so its height always moves the cursor.
		offsetY += img.Height
		If card.ValidUntil.HasValue Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ValidTo", mCulture) & " " & card.ValidUntil.Value.ToString("d", mCulture), font, Brushes.Black, New RectangleF(offsetX, offsetY, usableWidth, font.Height), sf)
			offsetY += font.Height
		End If

		offsetY += 20
		e.Graphics.DrawLine(Pens.Black, 0, offsetY, usableWidth, offsetY)
		' The scissors icon is 10 high with its width kept to aspect ratio, and the -5 centers it
		' on the cut line.
		e.Graphics.DrawImage(My.Resources.Scissor, New Rectangle(0, offsetY - 5, CInt(10 * My.Resources.Scissor.Width / My.Resources.Scissor.Height), 10))

		Dim scissorSize As SizeF
		' Measured with wrapping at usableWidth - 20, so the text may span several lines and the
		' QR code starts below all of them.
		scissorSize = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CheckGiftcardOnWeb", mCulture), font, usableWidth - 20)
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CheckGiftcardOnWeb", mCulture), font, Brushes.Black, New RectangleF(10, offsetY, usableWidth - 20, scissorSize.Height), sf)
		offsetY = CInt(offsetY + scissorSize.Height)

		Dim qrCode As New PELLANOR.QrCode
		' The QR code holds the online balance check address with the card number and the card
		' type ID as query values.
		Dim qrCodeImg As Bitmap = qrCode.Encode("http://www.giftcards.example/gavekort/showcard.aspx?id=" & mGiftCardNo & "&id2=" & card.GiftCardTypeId, 1, 0)
		' At 100 DPI each pixel draws as one default printer page unit of 1/100 inch.
		qrCodeImg.SetResolution(100, 100)
		e.Graphics.DrawImage(qrCodeImg, CInt(((usableWidth - qrCodeImg.Width) / 2)), offsetY)

	End Sub

	''' <summary>
	''' Prints the service's card details on the receipt station, adding a Code 128 barcode and a QR
	''' code for the online check only when the printer supports barcodes.
	''' </summary>
	Private Sub CentralizedGiftcard_OPOS(ByVal p As PosPrinter)
		Dim maxChars As Integer = p.RecLineChars
		Dim sb As New StringBuilder
		sb.Append(OposPrinter.PrintTopLogo)
		Dim _exp As String = String.Empty
		If mSetup.Telephone <> String.Empty Then
			_exp = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
		End If
		If mSetup.Telefax <> String.Empty Then
			If _exp <> String.Empty Then
				_exp &= " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
			Else
				_exp = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
			End If
		End If
		If _exp <> String.Empty Then
			sb.AppendLine(OposPrinter.AlignC & _exp)
		End If

		Dim gcClient As New no.galderel.GaldeRelGiftCard.GaldeRelGiftCard
		' Same service call as the page print; the returned name, transactions, balance and expiry
		' fill the text below.
		Dim card As no.galderel.GaldeRelGiftCard.GiftCardDetails = gcClient.CheckBalance(CInt(mSetup.LicenceNo), mGiftCardNo, My.Computer.Name & "\" & My.User.Name, Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "ENCRYPTION_KEY_PLACEHOLDER"))

		sb.AppendLine()
		sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & card.Name)
		sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mGiftCardNo)
		sb.Append(OposPrinter.SizeNormal)
		sb.AppendLine(StrDup(maxChars, "-"))
		sb.AppendLine(OposPrinter.AlignC & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture))
		sb.AppendLine(StrDup(maxChars, "-"))
		sb.Append(OposPrinter.Reset)
		sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Transactions", mCulture))
		For Each item As no.galderel.GaldeRelGiftCard.GiftCardTransaction In card.Transactions
			sb.AppendLine(OposPrinter.MakeLine(item.DateTime.ToString("g", mCulture), Nothing, item.Amount.ToString("n", mCulture)))
		Next
		sb.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & card.CurrentAmount.ToString("n", mCulture))
		' Expiry prints only when the service gives a valid-until date, at normal size under the
		' double-height balance.
		If card.ValidUntil.HasValue Then
			sb.AppendLine(OposPrinter.SizeNormal & OposPrinter.AlignC & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ValidTo", mCulture) & " " & card.ValidUntil.Value.ToString("d", mCulture))
		End If

		' The buffer is printed first so the Code 128 barcode follows the expiry line; the buffer
		' is then cleared and reused for the divider and the online check text.
		If p.CapRecBarCode Then
			p.PrintNormal(PrinterStation.Receipt, sb.ToString)
			p.PrintBarCode(PrinterStation.Receipt, mGiftCardNo, BarCodeSymbology.Code128, p.RecLineHeight * 3, 1, PosPrinter.PrinterBarCodeCenter, BarCodeTextPosition.Below)
			sb.Clear()
			sb.AppendLine(StrDup(maxChars, "-"))
			sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CheckGiftcardOnWeb", mCulture))
			p.PrintNormal(PrinterStation.Receipt, sb.ToString)

			' The QR code's width and height parameters are both half the receipt line width.
			p.PrintBarCode(PrinterStation.Receipt, "http://www.giftcards.example/gavekort/showcard.aspx?id=" & mGiftCardNo & "&id2=" & card.GiftCardTypeId, BarCodeSymbology.QRCode, CInt(p.RecLineWidth / 2), CInt(p.RecLineWidth / 2), PosPrinter.PrinterBarCodeCenter, BarCodeTextPosition.Below)
			p.PrintNormal(PrinterStation.Receipt, OposPrinter.FeedCut)
		Else
			' Without barcode support, neither barcode, QR code nor online check text prints; the
			' slip ends after the balance and expiry.
			sb.Append(OposPrinter.FeedCut)
			p.PrintNormal(PrinterStation.Receipt, sb.ToString)
		End If
	End Sub

End Class
