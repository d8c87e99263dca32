' A4_PrintPage draws one page of an order document each time it is called with that page's event
' arguments, and it keeps its progress in class fields that persist between calls. On the first
' call it measures the contents of every column and stores column positions and widths for later
' pages to reuse. Each page then redraws the logo or company block, the addresses, the reference
' block and the column header, and continues the body where the previous page stopped.
' mOrderDocPosition selects the body section, mCurrentLine and mOrderLinePosition track the order
' line and which part of it is being drawn, and mOrderLinePositionCounter holds a character offset
' or item index inside that part. A section that does not fit sets HasMorePages and returns
' without advancing, so the next call retries the same section.
Option Explicit On

Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.ComponentModel

Partial Public Class PrintOrderDocument

	''' <summary>
	''' Runs once per page and reads everything that must survive between pages from class fields;
	''' only the page header is rebuilt from scratch on each call, before the section loop resumes.
	''' </summary>
	Private Sub A4_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

		' The sender is cast to PrintDocument only to ask its PrintController whether this pass is
		' a preview.
		Dim Doc As Printing.PrintDocument = CType(sender, Printing.PrintDocument)

		If Doc.PrintController.IsPreview Then
			' Preview graphics start at the corner of the paper while a printer starts at its
			' printable area, so shifting by the hard margins makes the preview line up with the
			' printed page.
			e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
		End If

		' Drawing x runs from 0 to the margin width, so this width is the right edge of every
		' full-width rule and the anchor for the right-hand columns.
		Dim RightMargin As Single = e.MarginBounds.Width
		Dim XPos, YPos As Single
		Dim LogoHeight As Integer

		' A zero article-number width marks the first page; this block measures all column
		' contents with the page's Graphics and fixes every column position, and later pages skip
		' it and reuse the stored values.
		If mArticleNoWidth = 0 Then

			'Tekstbredder og posisjoner. Gjøres bare én gang
			mSerialNoTextWidth = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture), StdFont).Width

			' The configured extra field is looked up by name, ignoring case, among the order
			' lines' item properties; its header is the Name of an attached ALTALIOAttribute, else the
			' property name. A name that matches nothing leaves the field Nothing, and then no
			' extra column is placed.
			If mOrderDocument.ExtraField <> String.Empty Then
				mExtraField = mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.ExtraField, True)
				If Not mExtraField Is Nothing Then
					Dim attr As PELLANOR.ALTALIOAttribute = CType(mExtraField.Attributes(GetType(PELLANOR.ALTALIOAttribute)), PELLANOR.ALTALIOAttribute)
					If Not attr Is Nothing Then
						mExtraFieldName = attr.Name
					Else
						mExtraFieldName = mExtraField.Name
					End If
				End If
			End If
			If mOrderDocument.GroupField <> String.Empty Then
				' Same lookup for the group field, whose changing value triggers a bold heading
				' above order lines.
				mGroupField = mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.GroupField, True)
				If Not mGroupField Is Nothing Then
					Dim attr As PELLANOR.ALTALIOAttribute = CType(mGroupField.Attributes(GetType(PELLANOR.ALTALIOAttribute)), PELLANOR.ALTALIOAttribute)
					If Not attr Is Nothing Then
						mGroupFieldName = attr.Name
					Else
						mGroupFieldName = mGroupField.Name
					End If
				End If
			End If

			' Each column width is the widest text it will hold, header included, measured with
			' the same format strings the drawing code uses so that measured and drawn text match.
			For Each ol As OrderLine In mOrderLines
				' The tiny addition keeps the article-number width above zero once anything has
				' been measured, which the zero test guarding this block relies on to run it only
				' once.
				XPos = CSng(e.Graphics.MeasureString(ol.ArticleNo, LneFont).Width + 0.0001)
				If XPos > mArticleNoWidth Then mArticleNoWidth = XPos
				XPos = e.Graphics.MeasureString(ol.Count.ToString("0.###", mCulture), LneFont).Width
				If XPos > mCountWidth Then mCountWidth = XPos
				XPos = e.Graphics.MeasureString(ol.Article.Unit.Name, LneFont).Width
				If XPos > mUnitWidth Then mUnitWidth = XPos
			Next
			If mOrderDocument.PrintComponentLines Then
				For Each ol As OrderLine In mOrderLines
					For Each sol As OrderLine In ol.SubOrderLines
						' Component article numbers are measured with the leading space they are
						' drawn with, so the indented value still fits its column.
						XPos = e.Graphics.MeasureString(" " & sol.ArticleNo, LneFont).Width
						If XPos > mArticleNoWidth Then mArticleNoWidth = XPos
						XPos = e.Graphics.MeasureString(sol.Count.ToString("0.###", mCulture), LneFont).Width
						If XPos > mCountWidth Then mCountWidth = XPos
						XPos = e.Graphics.MeasureString(sol.Article.Unit.Name, LneFont).Width
						If XPos > mUnitWidth Then mUnitWidth = XPos
					Next
				Next
			End If
			XPos = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", mCulture), LneFont).Width
			If XPos > mArticleNoWidth Then mArticleNoWidth = XPos

			' Ordered, delivered and remaining widths are only measured in same-line mode, so in
			' other modes mOrderedWidth stays zero and those columns are never placed.
			If mOrderDocument.SpecifyQuantities = SpecifyQuantitiesEnum.SpecifySameLine Then
				For Each de As DeliveryInfo In mDeliveryInfo.Values
					XPos = e.Graphics.MeasureString(de.DeliveredCount.ToString("0.###", mCulture), LneFont).Width
					If XPos > mDeliveredWidth Then mDeliveredWidth = XPos
					XPos = e.Graphics.MeasureString(de.OrderedCount.ToString("0.###", mCulture), LneFont).Width
					If XPos > mOrderedWidth Then mOrderedWidth = XPos
					XPos = e.Graphics.MeasureString(de.Remainder.ToString("0.###", mCulture), LneFont).Width
					If XPos > mRemainderWidth Then mRemainderWidth = XPos
				Next
			End If

			XPos = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", mCulture), LneFont).Width
			If XPos > mCountWidth Then mCountWidth = XPos

			If mOrderDocument.PrintPrices Then

				' The texts chosen here also serve as the price and amount column titles on every
				' page.
				If mOrderDocument.PricesWithVat Then
					mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", mCulture)
					mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", mCulture)
				Else
					mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", mCulture)
					mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", mCulture)
				End If

				For Each ol As OrderLine In mOrderLines
					' In estimate mode the estimated currency values are measured, matching what
					' the drawing code prints in that mode.
					If mOrderDocument.EstimateCurrency Then
						XPos = e.Graphics.MeasureString(ol.EstimatedCurrencyPrice.ToString("n", mCulture), LneFont).Width
					Else
						XPos = e.Graphics.MeasureString(ol.Price.ToString("n", mCulture), LneFont).Width
					End If
					If XPos > mPriceWidth Then mPriceWidth = XPos
				Next
				' The column is at least as wide as its own title.
				XPos = e.Graphics.MeasureString(mPriceText, LneFont).Width
				If XPos > mPriceWidth Then mPriceWidth = XPos

				If Not mOrderDocument.HideAmount Then
					For Each ol As OrderLine In mOrderLines
						If mOrderDocument.EstimateCurrency Then
							XPos = e.Graphics.MeasureString(ol.EstimatedCurrencyAmount.ToString("n", mCulture), LneFont).Width
						Else
							XPos = e.Graphics.MeasureString(ol.Amount.ToString("n", mCulture), LneFont).Width
						End If
						If XPos > mAmountWidth Then mAmountWidth = XPos
					Next
					XPos = e.Graphics.MeasureString(mAmountText, LneFont).Width
					If XPos > mAmountWidth Then mAmountWidth = XPos

					' A discount column exists only when discounts are not summarized and some
					' line has a nonzero discount; the title is measured only then, so a width of
					' zero means no column.
					If Not mOrderDocument.SummarizeDiscounts Then
						For Each ol As OrderLine In mOrderLines
							If ol.Discount <> 0 Then
								' The quoted percent sign is a literal, so the value is not
								' multiplied by 100: 12.5 becomes "12.5%".
								XPos = e.Graphics.MeasureString(ol.Discount.ToString("0.##'%'", mCulture), LneFont).Width
								If XPos > mDiscountWidth Then mDiscountWidth = XPos
							End If
						Next
						If mDiscountWidth > 0 Then
							XPos = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), LneFont).Width
							If XPos > mDiscountWidth Then mDiscountWidth = XPos
						End If
					End If
				End If

			End If

			' Extra field values become text through ToString on whatever GetValue returns, for
			' main lines and, when printed, component lines.
			If mExtraField IsNot Nothing Then
				For Each ol As OrderLine In mOrderLines
					XPos = e.Graphics.MeasureString(mExtraField.GetValue(ol).ToString, LneFont).Width
					If XPos > mExtrafieldWidth Then mExtrafieldWidth = XPos
				Next
				If mOrderDocument.PrintComponentLines Then
					For Each ol As OrderLine In mOrderLines
						For Each sol As OrderLine In ol.SubOrderLines
							XPos = e.Graphics.MeasureString(mExtraField.GetValue(sol).ToString, LneFont).Width
							If XPos > mExtrafieldWidth Then mExtrafieldWidth = XPos
						Next
					Next
				End If
				XPos = e.Graphics.MeasureString(mExtraFieldName, LneFont).Width
				If XPos > mExtrafieldWidth Then mExtrafieldWidth = XPos
			End If

			' Standard location is the leftmost column and is measured only when the option is on.
			If mOrderDocument.ShowStandardLocation Then
				For Each ol As OrderLine In mOrderLines
					XPos = e.Graphics.MeasureString(ol.Article.StandardLocation, LneFont).Width
					If XPos > mStandardLocationWidth Then mStandardLocationWidth = XPos
				Next
				If mOrderDocument.PrintComponentLines Then
					For Each ol As OrderLine In mOrderLines
						For Each sol As OrderLine In ol.SubOrderLines
							XPos = e.Graphics.MeasureString(sol.Article.StandardLocation, LneFont).Width
							If XPos > mStandardLocationWidth Then mStandardLocationWidth = XPos
						Next
					Next
				End If
			End If

			' Left-hand columns are placed from x 0 with a 10-unit gap after each: optional
			' location, extra field at place 1, article number, extra field at place 2, then the
			' description. With location width 40, article width 60 and an extra field 30 wide at
			' place 2, the article number starts at 50, the extra field at 120 and the description
			' at 160.
			XPos = 0
			If mOrderDocument.ShowStandardLocation AndAlso mStandardLocationWidth > 0 Then
				XPos = mStandardLocationWidth + 10
			End If
			If mExtraField IsNot Nothing AndAlso mOrderDocument.ExtraFieldPos = 1 Then 'Extra felt 1 plassering
				mExtrafieldPos = XPos
				XPos += mExtrafieldWidth + 10
			End If
			mArticleNoPos = XPos
			XPos += mArticleNoWidth + 10
			If mExtraField IsNot Nothing AndAlso mOrderDocument.ExtraFieldPos = 2 Then 'Extra felt 2 plassering
				mExtrafieldPos = XPos
				XPos += mExtrafieldWidth + 10
			End If
			mDescriptionPos = XPos

			' Right-hand columns are placed leftward from the right edge, each start being the
			' running x minus its width followed by a 10-unit gap. From the right: extra place 7,
			' amount, extra place 6, discount, extra place 5, price, extra place 4, unit, count,
			' then remainder, delivered, ordered and extra place 3.
			XPos = RightMargin

			If mOrderDocument.PrintPrices Then

				' Extra places 5 to 7 and the amount and discount columns are laid out only when
				' prices print and amounts are not hidden.
				If Not mOrderDocument.HideAmount Then

					If mExtraField IsNot Nothing AndAlso mOrderDocument.ExtraFieldPos = 7 Then 'Extra felt 7 plassering
						mExtrafieldPos = XPos - mExtrafieldWidth
						XPos = mExtrafieldPos - 10
					End If

					mAmountPos = XPos - mAmountWidth
					XPos = mAmountPos - 10

					If mExtraField IsNot Nothing AndAlso mOrderDocument.ExtraFieldPos = 6 Then 'Extra felt 6 plassering
						mExtrafieldPos = XPos - mExtrafieldWidth
						XPos = mExtrafieldPos - 10
					End If

					' The discount column takes space only when the measuring step found a
					' discount to show.
					If mDiscountWidth > 0 Then
						mDiscountPos = XPos - mDiscountWidth
						XPos = mDiscountPos - 10
					End If

					If mExtraField IsNot Nothing AndAlso mOrderDocument.ExtraFieldPos = 5 Then 'Extra felt 5 plassering
						mExtrafieldPos = XPos - mExtrafieldWidth
						XPos = mExtrafieldPos - 10
					End If
				End If

				' With a right edge of 700, an amount width of 60, a price width of 50 and no
				' discount, the amount starts at 640, the price at 580, and x is left at 570 for
				' the next column.
				mPricePos = XPos - mPriceWidth
				XPos = mPricePos - 10
			End If

			If mExtraField IsNot Nothing AndAlso mOrderDocument.ExtraFieldPos = 4 Then 'Extra felt 4 plassering
				mExtrafieldPos = XPos - mExtrafieldWidth
				XPos = mExtrafieldPos - 10
			End If
			' The unit column is skipped when no unit name has any width.
			If mUnitWidth > 0 Then
				mUnitPos = XPos - mUnitWidth
				XPos = mUnitPos - 10
			End If
			' Count always gets a column; continuing the example with unit 20 and count 30, the
			' unit starts at 550 and the count at 510, leaving x at 500.
			mCountPos = XPos - mCountWidth
			XPos = mCountPos - 10

			' The three delivery columns appear together, right to left, and only when the ordered
			' counts were measured.
			If mOrderDocument.SpecifyQuantities = SpecifyQuantitiesEnum.SpecifySameLine AndAlso mOrderedWidth > 0 Then
				mRemainderPos = XPos - mRemainderWidth
				XPos = mRemainderPos - 10

				mDeliveredPos = XPos - mDeliveredWidth
				XPos = mDeliveredPos - 10

				mOrderedPos = XPos - mOrderedWidth
				XPos = mOrderedPos - 10
			End If

			If mExtraField IsNot Nothing AndAlso mOrderDocument.ExtraFieldPos = 3 Then 'Extra felt 3 plassering
				mExtrafieldPos = XPos - mExtrafieldWidth
				XPos = mExtrafieldPos - 10
			End If

			' The description takes everything between its start and the gap left of the innermost
			' right-hand column; in the running example 500 minus 160 gives 340.
			mDescriptionWidth = XPos - mDescriptionPos

		End If

		' A logo on the order's template replaces the setup logo.
		Dim Img As Image = mSetup.Logo
		If mOrder.OrderTemplate.Logo IsNot Nothing Then
			Img = mOrder.OrderTemplate.Logo
		End If

		' SF centres single-line text, SF2 right-aligns numbers and titles within their cells, and
		' SF3 cuts overlong cell text with an ellipsis instead of wrapping it.
		Dim SF As New StringFormat()
		SF.Alignment = StringAlignment.Center
		SF.FormatFlags = StringFormatFlags.NoWrap

		Dim SF2 As New StringFormat()
		SF2.Alignment = StringAlignment.Far
		SF2.FormatFlags = 0

		Dim SF3 As New StringFormat()
		SF3.Trimming = StringTrimming.EllipsisCharacter

		YPos = 0
		' The logo is drawn at a nominal height of 80, with its width taken from the aspect ratio.
		LogoHeight = 80

		' RemainingRoom is the lowest y the body may reach; it starts as the margin height and
		' shrinks when the company footer is placed at the bottom.
		Dim RemainingRoom As Single = e.MarginBounds.Height

		mPageCount += 1   'Må tilordnes her etter at Return er inne

		If Not Img Is Nothing Then
			' Too wide a logo is capped at 260 and its height rescaled: a 400 × 100 image gives
			' 320, which is over 280, so it becomes 260 wide and 65 high.
			Dim LogoWidth As Integer = CInt(LogoHeight * Img.Width / Img.Height)
			If LogoWidth > 280 Then
				LogoWidth = 260
				LogoHeight = CInt(LogoWidth * Img.Height / Img.Width)
			End If
			e.Graphics.DrawImage(Img, New RectangleF(0, YPos, LogoWidth, LogoHeight))

			' With a logo at the top, the company details move to a footer one bold line and two
			' regular lines tall, reserved by lowering the body's limit.
			RemainingRoom -= CSng(FrmBldFont.GetHeight(e.Graphics)) + CSng(FrmFont.GetHeight(e.Graphics) * 2)

			Dim LineSposY As Integer = CInt(RemainingRoom)
			' The footer rule sits exactly at the new limit, so body content stops above it.
			e.Graphics.DrawLine(Pens.Black, 0, LineSposY, RightMargin, LineSposY)

			e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, LineSposY, RightMargin, FrmBldFont.GetHeight(e.Graphics)), SF)
			LineSposY += FrmBldFont.GetHeight(e.Graphics)

			' The address line is joined with " - " separators and extended only with the parts
			' that are non-empty.
			Dim adress As String = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
			If mSetup.VisitingAddress <> String.Empty Then
				adress &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", mCulture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
			End If
			If mSetup.Telephone <> String.Empty Then adress &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
			If mSetup.Telefax <> String.Empty Then adress &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
			e.Graphics.DrawString(adress, FrmFont, Brushes.Black, New RectangleF(0, LineSposY, RightMargin, LineSposY), SF)
			LineSposY += FrmFont.GetHeight(e.Graphics)

			Dim l As String = String.Empty
			If mSetup.CompanyEmail <> String.Empty Then l &= mSetup.CompanyEmail
			If mSetup.CompanyWeb <> String.Empty Then l &= " - " & mSetup.CompanyWeb
			If mSetup.CompanyNo <> String.Empty Then l &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo
			If mSetup.IBAN <> String.Empty Then l &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", mCulture) & ": " & mSetup.IBAN
			If mSetup.BIC <> String.Empty Then l &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", mCulture) & ": " & mSetup.BIC
			e.Graphics.DrawString(l, FrmFont, Brushes.Black, New RectangleF(0, LineSposY, RightMargin, LineSposY), SF)

		Else
			' Without a logo, the company details are stacked at top left: the name in bold, then
			' each non-empty address, phone or fax and company-number line in the standard font.
			Dim lines As New List(Of String)
			lines.Add(mSetup.Name)

			Dim adress As String = DivideByComma(mSetup.MailingAddress, mSetup.MailingZip & " " & mSetup.MailingCity)
			If adress <> String.Empty Then lines.Add(adress)
			adress = DivideByComma(mSetup.VisitingAddress, mSetup.VisitingZip & " " & mSetup.VisitingCity)
			If adress <> String.Empty Then lines.Add(adress)

			adress = String.Empty
			If mSetup.Telephone <> String.Empty Then adress = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & " " & mSetup.Telephone
			If mSetup.Telefax <> String.Empty Then
				If adress <> String.Empty Then adress &= ", "
				adress &= My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & " " & mSetup.Telefax
			End If
			If adress <> String.Empty Then lines.Add(adress)

			If mSetup.CompanyNo <> String.Empty Then
				lines.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & " " & mSetup.CompanyNo)
			End If

			' The name is always the first list entry, so lines(0) exists; entry i sits i
			' standard-font heights below the top.
			e.Graphics.DrawString(lines(0), BldFont, Brushes.Black, 0, YPos)
			For i As Integer = 1 To lines.Count - 1
				e.Graphics.DrawString(lines(i), StdFont, Brushes.Black, 0, YPos + StdFont.Height * i)
			Next
		End If

		' The address block has a fixed place measured from the page edge, and subtracting the
		' margins turns it into drawing coordinates. With margins of 100 it starts at y 57.48 and
		' x CInt(-40.94), which is -41, left of the margin line.
		YPos = CSng(157.48031496062993 - e.MarginBounds.Top)
		XPos = CInt(59.05511811023622 - e.MarginBounds.Left)

		' InvoiceTo gathers the secondary address as one line, printed in small type below the
		' header block.
		Dim InvoiceTo As String = String.Empty

		' When delivery is the main address and a delivery name exists, the large block shows the
		' delivery address and the customer's billing details go into the small labelled line;
		' otherwise the customer fills the large block and a named delivery address goes into the
		' small line.
		If mOrderDocument.DeliveryAsMainAddress AndAlso mOrder.DeliveryName <> String.Empty Then
			InvoiceTo = DivideBy(", ",
							 My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_InvoiceTo", mCulture) & ": " & mOrder.Customer.Name,
							 mOrder.Customer.MailingAddress, mOrder.Customer.MailingAddress2,
							 DivideBy(" ", mOrder.Customer.MailingZip, mOrder.Customer.MailingCity),
							 Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone)))

			e.Graphics.DrawString(mOrder.DeliveryName, BldFont, Brushes.Black, XPos, YPos)
			YPos += BldFont.Height
			e.Graphics.DrawString(mOrder.DeliveryAddress1, StdFont, Brushes.Black, XPos, YPos)
			YPos += StdFont.Height
			If mOrder.DeliveryAddress2 <> String.Empty Then
				e.Graphics.DrawString(mOrder.DeliveryAddress2, StdFont, Brushes.Black, XPos, YPos)
				YPos += StdFont.Height
			End If
			e.Graphics.DrawString(mOrder.DeliveryZip & " " & mOrder.DeliveryCity, StdFont, Brushes.Black, XPos, YPos)
			YPos += StdFont.Height

		Else

			If mOrder.DeliveryName <> String.Empty Then
				InvoiceTo = DivideBy(", ",
							 My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_DeliverTo", mCulture) & ": " & mOrder.DeliveryName,
							 mOrder.DeliveryAddress1, mOrder.DeliveryAddress2,
							 DivideBy(" ", mOrder.DeliveryZip, mOrder.DeliveryCity),
							 Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", mOrder.DeliveryPhone))
			End If

			e.Graphics.DrawString(mOrder.Customer.Name, BldFont, Brushes.Black, XPos, YPos)
			YPos += BldFont.Height
			e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, XPos, YPos)
			YPos += StdFont.Height
			If mOrder.Customer.MailingAddress2 <> String.Empty Then
				e.Graphics.DrawString(mOrder.Customer.MailingAddress2, StdFont, Brushes.Black, XPos, YPos)
				YPos += StdFont.Height
			End If
			e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, StdFont, Brushes.Black, XPos, YPos)
			YPos += StdFont.Height
		End If

		' The bottom of the address block is kept so that the header can end below whichever of
		' the two columns is taller.
		Dim MaxY As Integer = CInt(YPos)

		YPos = 0
		' Document name and order number head the right-hand block; labels start 340 units in from
		' the right edge, and values sit in 230-wide single-line boxes.
		e.Graphics.DrawString(mOrderDocument.Name & " " & mOrder.ID, ExlFont, Brushes.Black, RightMargin - 340, YPos)

		YPos += LrgFont.Height + 5

		' Rental contracts skip the date row because the rental-period line below prints the
		' current date and time itself.
		If Not mOrderDocument.RentContract Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			' The date shown is the moment of printing, in the document culture's general format.
			e.Graphics.DrawString(Now.ToString("g", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		End If

		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
		e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
		YPos += StdFont.Height

		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
		e.Graphics.DrawString(mOrder.YourRef, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
		YPos += StdFont.Height

		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
		e.Graphics.DrawString(mOrder.Reference, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
		YPos += StdFont.Height

		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
		e.Graphics.DrawString(mOrder.Customer.CustomerNo, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
		YPos += StdFont.Height

		' The phone row appears only if either customer number is set.
		If mOrder.Customer.Telephone <> String.Empty OrElse mOrder.Customer.Phone <> String.Empty Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerPhone", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone), StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		End If

		If Not mOrderDocument.RentContract AndAlso mOrder.DeliveryDate IsNot Nothing Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveryDate", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		End If

		' Shipping method, department and project rows appear only when their ID is above zero.
		If mOrder.ShippingMethod.ID > 0 Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ShippingMethod", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(mOrder.ShippingMethod.Name, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		End If

		' Payment term precedence: an order due date prints the "as agreed" text, otherwise the
		' order's own term, otherwise the customer's term from GetCustomer, so at most one row
		' prints.
		If mOrder.DueDate IsNot Nothing Then 'Egendefinert forfallsdato
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTermAsAgreed", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		ElseIf mOrder.PaymentTerm.ID > 0 Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(mOrder.PaymentTerm.Name, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		ElseIf mOrder.GetCustomer.PaymentTerm.ID > 0 Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(mOrder.GetCustomer.PaymentTerm.Name, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		End If

		If mOrder.Department.ID > 0 Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(mOrder.Department.Name, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
		End If

		' Project rows put the number and then the name in the value column, plus two description
		' lines when extra project info is enabled.
		If mOrder.Project.ID > 0 Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Project", mCulture), StdFont, Brushes.Black, RightMargin - 340, YPos)
			e.Graphics.DrawString(mOrder.Project.ProjectNo, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
			e.Graphics.DrawString(mOrder.Project.Name, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
			YPos += StdFont.Height
			If mOrderDocument.PrintExtraProjectInfo Then
				e.Graphics.DrawString(mOrder.Project.Description, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
				YPos += StdFont.Height
				e.Graphics.DrawString(mOrder.Project.Description2, StdFont, Brushes.Black, New RectangleF(RightMargin - 230, YPos, 230, StdFont.Height))
				YPos += StdFont.Height
			End If
		End If

		' The next part starts below the lower of the address block and the reference block.
		If YPos < MaxY Then YPos = MaxY

		' It also starts no higher than a fixed page position less 20; with a top margin of 100
		' that floor is about 155.59.
		YPos = CSng(Math.Max((275.59055118110234 - e.MarginBounds.Top) - 20, CDbl(YPos)))
		' The secondary address line starts 20 units in, so it is slightly indented from the
		' margin.
		If InvoiceTo <> String.Empty Then e.Graphics.DrawString(InvoiceTo, SmlFont, Brushes.Black, 20, YPos)

		' Rental contracts add a period line: from now at x 0, and to the delivery date at x 250,
		' or a prompt to fill it in when no date is set.
		If mOrderDocument.RentContract Then
			YPos += 5
			e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractFrom", mCulture), Now.ToString("d", mCulture), Now.ToString("t", mCulture)), LrBFont, Brushes.Black, 0, YPos)
			If mOrder.DeliveryDate IsNot Nothing Then
				e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractToDate", mCulture), mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture)), LrBFont, Brushes.Black, 250, YPos)
			Else
				e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractSpecify", mCulture), LrBFont, Brushes.Black, 250, YPos)
			End If
			YPos += LrBFont.Height + 3
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractWhat", mCulture), BldFont, Brushes.Black, 0, YPos)
			YPos += BldFont.Height
		Else
			YPos += 20
		End If

		' The page number is right-aligned in a 120-wide box resting on the rule drawn below it.
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", mCulture) & " " & mPageCount, SmlFont, Brushes.Black, New RectangleF(RightMargin - 120, YPos - CSng(SmlFont.GetHeight(e.Graphics)), 120, SmlFont.GetHeight(e.Graphics)), SF2)
		e.Graphics.DrawLine(Pens.Black, 0, YPos, RightMargin, YPos)
		YPos += 1
		' A beige band one line-font tall carries the column titles at the positions fixed by the
		' layout block.
		e.Graphics.FillRectangle(Brushes.Beige, 0, YPos, RightMargin, LneFont.Height)
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", mCulture), LneFont, Brushes.Black, mArticleNoPos, YPos)
		If mExtrafieldWidth > 0 Then e.Graphics.DrawString(mExtraFieldName, LneFont, Brushes.Black, mExtrafieldPos, YPos)
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", mCulture), LneFont, Brushes.Black, mDescriptionPos, YPos)

		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", mCulture), LneFont, Brushes.Black, mCountPos, YPos)
		' These titles print only for columns whose start is above zero; the layout block sets
		' these starts only when the column is in use.
		If mPricePos > 0 Then
			e.Graphics.DrawString(mPriceText, LneFont, Brushes.Black, New RectangleF(mPricePos, YPos, mPriceWidth, LneFont.Height), SF2)
		End If
		If mDiscountPos > 0 Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), LneFont, Brushes.Black, New RectangleF(mDiscountPos, YPos, mDiscountWidth, LneFont.Height), SF2)
		End If
		If mAmountPos > 0 Then
			e.Graphics.DrawString(mAmountText, LneFont, Brushes.Black, New RectangleF(mAmountPos, YPos, mAmountWidth, LneFont.Height), SF2)
		End If

		If mOrderedPos > 0 Then
			' Only the first character of each localized word is drawn, because these columns are
			' sized from their numbers alone.
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Ordered", mCulture)(0), LneFont, Brushes.Black, New RectangleF(mOrderedPos, YPos, mOrderedWidth, LneFont.Height), SF2)
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Delivered", mCulture)(0), LneFont, Brushes.Black, New RectangleF(mDeliveredPos, YPos, mDeliveredWidth, LneFont.Height), SF2)
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Remainder", mCulture)(0), LneFont, Brushes.Black, New RectangleF(mRemainderPos, YPos, mRemainderWidth, LneFont.Height), SF2)
		End If
		YPos += LneFont.Height

		e.Graphics.DrawLine(Pens.Black, 0, YPos, RightMargin, YPos)
		YPos += 5

		' Body sections run in enum order under mOrderDocPosition, which survives between pages. A
		' section that runs out of room sets HasMorePages and returns without advancing, so the
		' next page re-enters it; mOrderLinePositionCounter then holds the offset or index to
		' resume from and is reset to zero when the section completes.
		Do While mOrderDocPosition < OrderDocPositionsEnum.Lastpos
			Select Case mOrderDocPosition
				Case OrderDocPositionsEnum.OpIInfo
					If mOrder.Info <> String.Empty AndAlso mOrderDocument.PrintOrderInfo Then
						' At least one line must fit before the section starts; otherwise the
						' whole section moves to the next page.
						If YPos + InfoFont.GetHeight(e.Graphics) > RemainingRoom Then
							e.HasMorePages = True
							Return
						End If
						Dim s As String

						' A non-zero counter means the previous page cut this text, so only the
						' unprinted rest is drawn.
						If mOrderLinePositionCounter = 0 Then
							s = mOrder.Info
						Else
							s = mOrder.Info.Substring(mOrderLinePositionCounter)
						End If
						' LineLimit makes the measurement count only lines that fit whole, so
						' CharsEtc reports exactly how much of the text was drawn; tab stops are
						' set at the width of seven zeros.
						Dim myStringFormat As New StringFormat(StringFormatFlags.LineLimit)
						myStringFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})

						Dim NewRectangleF As SizeF
						Dim CharsEtc, LinesFilled As Integer

						' The box spans from the description start to 100 short of the right edge
						' and is as tall as the room left. For a 500-character note of which 320
						' characters fit, the counter becomes 320 and the next page draws from
						' there.
						NewRectangleF = e.Graphics.MeasureString(s, InfoFont, New SizeF(RightMargin - 100 - mDescriptionPos, RemainingRoom - YPos), myStringFormat, CharsEtc, LinesFilled)

						e.Graphics.DrawString(s, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, YPos), NewRectangleF), myStringFormat)

						If CharsEtc < s.Length Then
							mOrderLinePositionCounter += CharsEtc
							e.HasMorePages = True
							Return
						Else
							mOrderLinePositionCounter = 0
						End If
						YPos += NewRectangleF.Height + 5
					End If

				Case OrderDocPositionsEnum.OpIIntern
					' The internal note behaves like the order info, but first draws a captioned
					' box through DrawDescriptionBox and adds the returned height to YPos before
					' drawing the text.
					If mOrder.PLInfo <> String.Empty AndAlso mOrderDocument.PrintPlInfo Then
						If YPos + StdFont.GetHeight(e.Graphics) > RemainingRoom Then
							e.HasMorePages = True
							Return
						End If
						Dim s As String

						If mOrderLinePositionCounter = 0 Then
							s = mOrder.PLInfo
						Else
							s = mOrder.PLInfo.Substring(mOrderLinePositionCounter)
						End If
						Dim myStringFormat As New StringFormat(StringFormatFlags.LineLimit)
						myStringFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})

						Dim NewRectangleF As SizeF
						Dim CharsEtc, LinesFilled As Integer

						NewRectangleF = e.Graphics.MeasureString(s, InfoFont, New SizeF(RightMargin - 100 - mDescriptionPos, RemainingRoom - YPos), myStringFormat, CharsEtc, LinesFilled)

						YPos += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, YPos), NewRectangleF))

						e.Graphics.DrawString(s, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, YPos), NewRectangleF), myStringFormat)

						If CharsEtc < s.Length Then
							mOrderLinePositionCounter += CharsEtc
							e.HasMorePages = True
							Return
						Else
							mOrderLinePositionCounter = 0
						End If
						YPos += NewRectangleF.Height + 5
					End If

				Case OrderDocPositionsEnum.OrderLines
					' mCurrentLine carries across pages, so a page break resumes at the same order
					' line and, through mOrderLinePosition, at the same part of that line.
					Do While mCurrentLine < mOrderLines.Count
						' When comment lines are hidden, a line whose article is hidden on
						' invoices and whose net amount is zero draws nothing, but it still
						' advances mCurrentLine.
						If mOrderDocument.HideCommentLines AndAlso mOrderLines.Item(mCurrentLine).Article.HideOnInvoice AndAlso mOrderLines.Item(mCurrentLine).NetAmount = 0 Then
						Else

							' Each line's parts are drawn in turn, and mOrderLinePosition advances
							' after each one, so a page break inside a part repeats only that
							' part.
							Do While mOrderLinePosition < OrderLinePositions.OLLastpos
								Select Case mOrderLinePosition

									Case OrderLinePositions.OLGroupText
										' A bold heading is drawn before the first line and
										' whenever the text of the group value differs from the
										' previous line's.
										If mGroupField IsNot Nothing AndAlso (mCurrentLine = 0 OrElse mGroupField.GetValue(mOrderLines(mCurrentLine)).ToString <> mGroupField.GetValue(mOrderLines(mCurrentLine - 1)).ToString) Then
											e.Graphics.DrawString(mGroupFieldName & ": " & mGroupField.GetValue(mOrderLines(mCurrentLine)).ToString, BldFont, Brushes.Black, 0, YPos)
											YPos += BldFont.GetHeight(e.Graphics)
										End If

									Case OrderLinePositions.OLMain
										' The description wraps within its column; its measured
										' height sets the row height, and the row moves to the
										' next page whole rather than splitting.
										Dim MeasuredValue As SizeF = e.Graphics.MeasureString(mOrderLines.Item(mCurrentLine).Description, LneFont, CInt(mDescriptionWidth))

										If YPos + MeasuredValue.Height > RemainingRoom Then
											e.HasMorePages = True
											Return
										End If

										' Odd line indices are shaded when raster is on; every
										' part of the same line uses this test, so all its parts
										' share the shade.
										If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then e.Graphics.FillRectangle(Brushes.Gainsboro, 0, YPos, RightMargin, MeasuredValue.Height)

										' Cells other than the description are one line tall with
										' ellipsis trimming, so long values are cut off rather
										' than wrapped.
										If mOrderDocument.ShowStandardLocation AndAlso mStandardLocationWidth > 0 Then e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Article.StandardLocation, LneFont, Brushes.Black, New RectangleF(0, YPos, mStandardLocationWidth, LneFont.Height), SF3)

										e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).ArticleNo, LneFont, Brushes.Black, New RectangleF(mArticleNoPos, YPos, mArticleNoWidth, LneFont.GetHeight(e.Graphics)), SF3)

										If mExtrafieldWidth > 0 Then e.Graphics.DrawString(mExtraField.GetValue(mOrderLines.Item(mCurrentLine)).ToString, LneFont, Brushes.Black, New RectangleF(mExtrafieldPos, YPos, mExtrafieldWidth, LneFont.Height), SF3)

										e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Description, LneFont, Brushes.Black, New RectangleF(mDescriptionPos, YPos, mDescriptionWidth, MeasuredValue.Height))

										e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Count.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mCountPos, YPos, mCountWidth, LneFont.Height), SF2)
										e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Article.Unit.Name, LneFont, Brushes.Black, New RectangleF(mUnitPos, YPos, mUnitWidth, LneFont.Height))

										' The price shown is the estimated currency price in that
										' mode, otherwise Price when prices include VAT and
										' NetPrice when they do not.
										If mPricePos > 0 Then
											If mOrderDocument.EstimateCurrency Then
												e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).EstimatedCurrencyPrice.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mPricePos, YPos, mPriceWidth, LneFont.Height), SF2)
											Else
												If mOrderDocument.PricesWithVat Then
													e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Price.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mPricePos, YPos, mPriceWidth, LneFont.Height), SF2)
												Else
													e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).NetPrice.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mPricePos, YPos, mPriceWidth, LneFont.Height), SF2)
												End If
											End If
										End If

										If mDiscountPos > 0 AndAlso mOrderLines.Item(mCurrentLine).Discount <> 0 Then
											' The discount prints negated with "#.##'%'", so a
											' discount of 12.5 shows as -12.5%.
											e.Graphics.DrawString((mOrderLines.Item(mCurrentLine).Discount * -1).ToString("#.##'%'", mCulture), LneFont, Brushes.Black, New RectangleF(mDiscountPos, YPos, mDiscountWidth, LneFont.Height), SF2)
										End If

										If mAmountPos > 0 Then
											If mOrderDocument.EstimateCurrency Then
												e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).EstimatedCurrencyAmount.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, YPos, mAmountWidth, LneFont.Height), SF2)
											Else
												' When discounts are summarized, the line shows
												' count times unit price before discount, and the
												' discount appears once in the totals; a line of 3
												' at 100 shows 300.00 whatever its discount.
												If mOrderDocument.SummarizeDiscounts Then
													If mOrderDocument.PricesWithVat Then
														e.Graphics.DrawString((mOrderLines.Item(mCurrentLine).Count * mOrderLines.Item(mCurrentLine).Price).ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, YPos, mAmountWidth, LneFont.Height), SF2)
													Else
														e.Graphics.DrawString((mOrderLines.Item(mCurrentLine).Count * mOrderLines.Item(mCurrentLine).NetPrice).ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, YPos, mAmountWidth, LneFont.Height), SF2)
													End If
												Else
													If mOrderDocument.PricesWithVat Then
														e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Amount.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, YPos, mAmountWidth, LneFont.Height), SF2)
													Else
														e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).NetAmount.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, YPos, mAmountWidth, LneFont.Height), SF2)
													End If
												End If
											End If
										End If

										' Same-line delivery figures print only when those columns
										' exist and the delivery info has an entry keyed by this
										' line's ID.
										If mOrderedPos > 0 AndAlso mDeliveryInfo.ContainsKey(mOrderLines.Item(mCurrentLine).ID) Then
											e.Graphics.DrawString(mDeliveryInfo(mOrderLines.Item(mCurrentLine).ID).OrderedCount.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mOrderedPos, YPos, mOrderedWidth, LneFont.Height), SF2)
											e.Graphics.DrawString(mDeliveryInfo(mOrderLines.Item(mCurrentLine).ID).DeliveredCount.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mDeliveredPos, YPos, mDeliveredWidth, LneFont.Height), SF2)
											e.Graphics.DrawString(mDeliveryInfo(mOrderLines.Item(mCurrentLine).ID).Remainder.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mRemainderPos, YPos, mRemainderWidth, LneFont.Height), SF2)
										End If

										YPos += MeasuredValue.Height

									Case OrderLinePositions.OLDeliveryInfo
										' Current-order mode prints the ordered, delivered and
										' remaining counts as one text line under the description
										' instead of in columns.
										If mOrderDocument.SpecifyQuantities = SpecifyQuantitiesEnum.SpecifyCurrentOrder AndAlso mDeliveryInfo.ContainsKey(mOrderLines.Item(mCurrentLine).ID) Then
											If YPos + LneFont.GetHeight(e.Graphics) > RemainingRoom Then
												e.HasMorePages = True
												Return
											End If
											Dim s As String = " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Ordered", mCulture)
											s &= ": " & mDeliveryInfo(mOrderLines.Item(mCurrentLine).ID).OrderedCount.ToString("0.###", mCulture)
											s &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Delivered", mCulture)
											s &= ": " & mDeliveryInfo(mOrderLines.Item(mCurrentLine).ID).DeliveredCount.ToString("0.###", mCulture)
											s &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Remainder", mCulture)
											s &= ": " & mDeliveryInfo(mOrderLines.Item(mCurrentLine).ID).Remainder.ToString("0.###", mCulture)
											' Under raster the delivery line gets the same shade
											' as its order line.
											If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then e.Graphics.FillRectangle(Brushes.Gainsboro, 0, YPos, RightMargin, LneFont.GetHeight(e.Graphics))
											e.Graphics.DrawString(s, LneFont, Brushes.Black, mDescriptionPos, YPos)
											YPos += LneFont.GetHeight(e.Graphics)
										End If

									Case OrderLinePositions.OLEAN
										If mOrderLines.Item(mCurrentLine).SerialNumbers.LongCount(Function(item) Not String.IsNullOrWhiteSpace(item.SerialNumber)) > 0 Then 'Hvis ingen serienr skal man ikke printe noen ting
											If YPos + LneFont.GetHeight(e.Graphics) > RemainingRoom Then
												e.HasMorePages = True
												Return
											End If
											' The label is drawn at the top of each page the list
											' occupies; serial numbers sit to its right, one per
											' row.
											e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture), LneFont, Brushes.Black, mDescriptionPos, YPos)
											' The counter indexes SerialNumbers, so a page break
											' resumes at the next unprinted serial; blank entries
											' are skipped but still counted.
											Do While mOrderLinePositionCounter < mOrderLines.Item(mCurrentLine).SerialNumbers.Count
												If Not String.IsNullOrWhiteSpace(mOrderLines.Item(mCurrentLine).SerialNumbers.Item(mOrderLinePositionCounter).SerialNumber) Then 'Hopper over tomme serienr uansett
													If YPos + LneFont.GetHeight(e.Graphics) > RemainingRoom Then
														e.HasMorePages = True
														Return
													End If
													e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).SerialNumbers.Item(mOrderLinePositionCounter).SerialNumber, LneFont, Brushes.Black, New RectangleF(mDescriptionPos + mSerialNoTextWidth + 10, YPos, mDescriptionWidth - mSerialNoTextWidth, LneFont.GetHeight(e.Graphics)))
													YPos += LneFont.GetHeight(e.Graphics)
												End If
												mOrderLinePositionCounter += 1
											Loop
											mOrderLinePositionCounter = 0
										End If

									Case OrderLinePositions.OLInfo
										' Line info splits across pages the same way as the order
										' info, resuming at the saved character offset.
										If mOrderLines.Item(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
											If YPos + InfoFont.GetHeight(e.Graphics) > RemainingRoom Then
												e.HasMorePages = True
												Return
											End If
											Dim s As String
											If mOrderLinePositionCounter = 0 Then
												s = mOrderLines.Item(mCurrentLine).Info
											Else
												s = mOrderLines.Item(mCurrentLine).Info.Substring(mOrderLinePositionCounter)
											End If
											Dim myStringFormat As New StringFormat(StringFormatFlags.LineLimit)
											myStringFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})

											Dim NewRectangleF As SizeF
											Dim CharsEtc, LinesFilled As Integer

											' The available height is the room left on the page,
											' so a long note fills the page before the rest moves
											' on.
											NewRectangleF = e.Graphics.MeasureString(s, InfoFont, New SizeF(RightMargin - 100 - mDescriptionPos, RemainingRoom - YPos), myStringFormat, CharsEtc, LinesFilled)

											If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then e.Graphics.FillRectangle(Brushes.Gainsboro, 0, YPos, RightMargin, NewRectangleF.Height)

											e.Graphics.DrawString(s, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, YPos), NewRectangleF), myStringFormat)

											If CharsEtc < s.Length Then
												mOrderLinePositionCounter += CharsEtc
												e.HasMorePages = True
												Return
											Else
												mOrderLinePositionCounter = 0
											End If
											YPos += NewRectangleF.Height
										End If

									Case OrderLinePositions.OLIntern
										If mOrderLines.Item(mCurrentLine).PLInfo <> String.Empty AndAlso mOrderDocument.PrintPlInfo Then
											If YPos + InfoFont.GetHeight(e.Graphics) > RemainingRoom Then
												e.HasMorePages = True
												Return
											End If
											Dim s As String
											If mOrderLinePositionCounter = 0 Then
												s = mOrderLines.Item(mCurrentLine).PLInfo
											Else
												s = mOrderLines.Item(mCurrentLine).PLInfo.Substring(mOrderLinePositionCounter)
											End If

											Dim myStringFormat As New StringFormat(StringFormatFlags.LineLimit)
											myStringFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})

											Dim NewRectangleF As SizeF
											Dim CharsEtc, LinesFilled As Integer

											NewRectangleF = e.Graphics.MeasureString(s, InfoFont, New SizeF(RightMargin - 100 - mDescriptionPos, RemainingRoom - YPos), myStringFormat, CharsEtc, LinesFilled)

											' With raster shading, the box call gets the shade
											' brush and the full row span so that the note's
											' background matches its line.
											If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then
												YPos += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, YPos), NewRectangleF), Brushes.Gainsboro, 0, RightMargin)
											Else
												YPos += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, YPos), NewRectangleF))
											End If

											e.Graphics.DrawString(s, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, YPos), NewRectangleF), myStringFormat)

											If CharsEtc < s.Length Then
												mOrderLinePositionCounter += CharsEtc
												e.HasMorePages = True
												Return
											Else
												mOrderLinePositionCounter = 0
											End If
											YPos += NewRectangleF.Height
											' The 5-unit gap below the note is shaded too, so
											' odd-line shading has no break.
											If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then e.Graphics.FillRectangle(Brushes.Gainsboro, 0, YPos, RightMargin, 5)
											YPos += 5
										End If

									Case OrderLinePositions.OLComponents
										' Component lines print in grey italics under their
										' parent, with the article number indented by a space; the
										' counter indexes SubOrderLines and is reset after the
										' last one.
										If mOrderDocument.PrintComponentLines AndAlso mOrderLines.Item(mCurrentLine).SubOrderLines.Count > 0 Then
											Do While mOrderLinePositionCounter < mOrderLines.Item(mCurrentLine).SubOrderLines.Count
												If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then e.Graphics.FillRectangle(Brushes.Gainsboro, 0, YPos, RightMargin, ItlFont.GetHeight(e.Graphics))
												If mOrderDocument.ShowStandardLocation AndAlso mStandardLocationWidth > 0 Then e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).SubOrderLines(mOrderLinePositionCounter).Article.StandardLocation, ItlFont, Brushes.Gray, New RectangleF(0, YPos, mStandardLocationWidth, ItlFont.Height), SF3)
												e.Graphics.DrawString(" " & mOrderLines.Item(mCurrentLine).SubOrderLines(mOrderLinePositionCounter).ArticleNo, ItlFont, Brushes.Gray, New RectangleF(mArticleNoPos, YPos, mArticleNoWidth, ItlFont.Height), SF3)
												If mExtrafieldWidth > 0 Then e.Graphics.DrawString(mExtraField.GetValue(mOrderLines.Item(mCurrentLine).SubOrderLines(mOrderLinePositionCounter)).ToString, ItlFont, Brushes.Gray, New RectangleF(mExtrafieldPos, YPos, mExtrafieldWidth, ItlFont.Height), SF3)
												e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).SubOrderLines(mOrderLinePositionCounter).Description, ItlFont, Brushes.Gray, New RectangleF(mDescriptionPos, YPos, mDescriptionWidth, ItlFont.Height), SF3)
												e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).SubOrderLines(mOrderLinePositionCounter).Count.ToString("0.###", mCulture), ItlFont, Brushes.Gray, New RectangleF(mCountPos, YPos, mCountWidth, ItlFont.Height), SF2)
												e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).SubOrderLines(mOrderLinePositionCounter).Article.Unit.Name, ItlFont, Brushes.Gray, New RectangleF(mUnitPos, YPos, mUnitWidth, ItlFont.Height))
												YPos += ItlFont.GetHeight(e.Graphics)
												mOrderLinePositionCounter += 1
											Loop
											mOrderLinePositionCounter = 0
										End If
								End Select
								mOrderLinePosition += 1
							Loop
						End If
						' Moving to the next line restarts its parts at position 0.
						mCurrentLine += 1
						mOrderLinePosition = 0
					Loop

					' The unit total appears only with more than one line; it is right-aligned to
					' the count column's right edge in a box stretched 400 units to the left.
					If mOrderLines.Count > 1 Then
						' With comment lines hidden, counts are summed only for lines that were
						' drawn, the complement of the skip rule above; counts of 2, 1.5 and 3
						' give 6.5.
						If mOrderDocument.HideCommentLines Then
							Dim Tount As Decimal = 0
							For Each ol As OrderLine In mOrderLines
								If ol.NetAmount <> 0 OrElse Not ol.Article.HideOnInvoice Then
									Tount += ol.Count
								End If
							Next
							e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NumberOfUnits", mCulture) & ": " & Tount.ToString("0.###", mCulture), BldFont, Brushes.Black, New RectangleF(mCountPos - 400, YPos, mCountWidth + 400, BldFont.Height), SF2)
						Else
							e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NumberOfUnits", mCulture) & ": " & mOrderLines.Sum(Function(o) o.Count).ToString("0.###", mCulture), BldFont, Brushes.Black, New RectangleF(mCountPos - 400, YPos, mCountWidth + 400, BldFont.Height), SF2)
						End If
						YPos += BldFont.Height
					End If

				Case OrderDocPositionsEnum.VoI 'Vat i valuta
					' Totals need both prices and amounts; otherwise the section draws nothing.
					If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
						YPos += 10

						Dim vs As List(Of VatSpecification) = mOrder.VatSpecification

						' Without VAT in prices the block shows optional before-discount and
						' discount rows, then the invoice fee, the net sum, a VAT row and the
						' total.
						If Not mOrderDocument.PricesWithVat Then
							'Summen med moms
							If mOrderDocument.SummarizeDiscounts Then
								Dim Totdis As Decimal = 0
								For Each ol As OrderLine In mOrder.OrderLines
									' The discount total adds, for each discounted line, count ×
									' net price minus net amount: 3 × 100 with a net amount of 270
									' adds 30.
									If ol.Discount <> 0 Then Totdis += (ol.Count * ol.NetPrice) - ol.NetAmount
								Next
								' The whole block must fit or it moves to the next page. The check
								' reserves 6 standard-font lines, or 7 with an invoice fee, plus
								' one per VAT spec and 5 units; two specs without a fee reserve 8
								' lines.
								If YPos + StdFont.GetHeight(e.Graphics) * ((If(mOrder.InvoiceFeeAmount <> 0, 7, 6)) + vs.Count) + 5 > RemainingRoom Then
									e.HasMorePages = True
									Return
								End If
								If Totdis <> 0 Then
									e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_BeforeDiscount", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
									e.Graphics.DrawString((mOrder.NetAmount + Totdis).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									YPos += StdFont.GetHeight(e.Graphics)
									e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
									e.Graphics.DrawString((Totdis * -1).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									YPos += StdFont.GetHeight(e.Graphics)
									e.Graphics.DrawLine(Pens.Black, RightMargin - 150, YPos, RightMargin, YPos)
									YPos += 5
								End If
							Else
								' Without summarized discounts the reservation drops to 4 lines,
								' or 5 with a fee, plus one per VAT spec.
								If YPos + StdFont.GetHeight(e.Graphics) * (If(mOrder.InvoiceFeeAmount <> 0, 5, 4) + vs.Count) + 5 > RemainingRoom Then
									e.HasMorePages = True
									Return
								End If
							End If

							If mOrder.InvoiceFeeAmount <> 0 Then
								' SetupPrinting is created on first use and kept for later calls.
								If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting()
								e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
								If mOrderDocument.EstimateCurrency Then
									' In estimate mode amounts pass through GetCurrencyValue
									' before printing.
									e.Graphics.DrawString(GetCurrencyValue(mOrder.InvoiceFeeAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
								Else
									e.Graphics.DrawString(mOrder.InvoiceFeeAmount.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
								End If
								YPos += StdFont.GetHeight(e.Graphics)
							End If

							e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 200, YPos, 100, StdFont.Height), SF2)
							If mOrderDocument.EstimateCurrency Then
								e.Graphics.DrawString(GetCurrencyValue(mOrder.NetAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
							Else
								e.Graphics.DrawString(mOrder.NetAmount.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
							End If
							YPos += StdFont.Height

							' With one VAT spec the label names its rate, or says not deductible
							' for a non-normal type; with several specs a general VAT label is
							' used and each rate is itemized after the total.
							If vs.Count = 1 Then
								If vs(0).VatType = VatTypeEnum.Normal Then
									e.Graphics.DrawString(String.Format(mCulture, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_VatSPec", mCulture), vs(0).Percentage), StdFont, Brushes.Black, New RectangleF(RightMargin - 200, YPos, 100, StdFont.Height), SF2)
								Else
									e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 200, YPos, 100, StdFont.Height), SF2)
								End If
							Else
								e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 200, YPos, 100, StdFont.Height), SF2)
							End If
							If mOrderDocument.EstimateCurrency Then
								e.Graphics.DrawString(GetCurrencyValue(mOrder.VatAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
							Else
								e.Graphics.DrawString(mOrder.VatAmount.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
							End If
							YPos += StdFont.Height
						Else
							'Summen uten moms
							If mOrderDocument.SummarizeDiscounts Then
								Dim Totdis As Decimal = 0
								For Each ol As OrderLine In mOrder.OrderLines
									If ol.Discount <> 0 Then Totdis += (ol.Count * ol.Price) - ol.Amount
								Next
								If YPos + StdFont.GetHeight(e.Graphics) * ((If(mOrder.InvoiceFeeAmount <> 0, 7, 6)) + vs.Count) + 5 > RemainingRoom Then
									e.HasMorePages = True
									Return
								End If
								If Totdis <> 0 Then
									e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_BeforeDiscount", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
									e.Graphics.DrawString((mOrder.Amount + Totdis).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									YPos += StdFont.GetHeight(e.Graphics)
									e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
									e.Graphics.DrawString((Totdis * -1).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									YPos += StdFont.GetHeight(e.Graphics)
									e.Graphics.DrawLine(Pens.Black, RightMargin - 150, YPos, RightMargin, YPos)
									YPos += 5
								End If
							Else
								If YPos + StdFont.GetHeight(e.Graphics) * ((If(mOrder.InvoiceFeeAmount <> 0, 5, 4)) + vs.Count) + 5 > RemainingRoom Then
									e.HasMorePages = True
									Return
								End If
							End If

							If mOrder.InvoiceFeeAmount <> 0 Then
								If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting()
								e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
								' The fee gets its VAT added by percentage: 50 at 25 prints 62.50.
								e.Graphics.DrawString((mOrder.InvoiceFeeAmount * (1 + mOrder.InvoiceFeeVat / 100)).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
								YPos += StdFont.GetHeight(e.Graphics)
							End If

						End If

						If mOrderDocument.EstimateCurrency Then
							' In estimate mode the total label carries the customer's currency
							' code, or the local one when the customer has none.
							e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture) & " " & If(mOrder.Customer.Currency.ISO <> String.Empty, mOrder.Customer.Currency.ISO, RegionalInfo.LocalCurrencyISO), BldFont, Brushes.Black, New RectangleF(RightMargin - 200, YPos, 100, StdFont.Height), SF2)
							e.Graphics.DrawString(GetCurrencyValue(mOrder.Amount).ToString("n", mCulture), BldFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
						Else
							e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture), BldFont, Brushes.Black, New RectangleF(RightMargin - 200, YPos, 100, StdFont.Height), SF2)
							e.Graphics.DrawString(mOrder.Amount.ToString("n", mCulture), BldFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
						End If
						' Two lines of space separate the total from the per-rate breakdown.
						YPos += StdFont.Height * 2

						' The per-rate breakdown is shown with several specs, or with
						' VAT-inclusive prices, where no VAT row was printed above the total.
						If vs.Count > 1 OrElse mOrderDocument.PricesWithVat Then
							For Each VatSpec As VatSpecification In vs
								If VatSpec.VatType = VatTypeEnum.Normal Then
									e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfWhichVat", mCulture), VatSpec.Percentage, VatSpec.Amount), StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
									If mOrderDocument.EstimateCurrency Then
										e.Graphics.DrawString(GetCurrencyValue(VatSpec.Vat).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									Else
										e.Graphics.DrawString(VatSpec.Vat.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									End If
								Else
									e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfWhichNotDeductible", mCulture), VatSpec.Amount), StdFont, Brushes.Black, New RectangleF(RightMargin - 400, YPos, 300, StdFont.Height), SF2)
									If mOrderDocument.EstimateCurrency Then
										e.Graphics.DrawString(GetCurrencyValue(VatSpec.Vat).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									Else
										e.Graphics.DrawString(VatSpec.Vat.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(RightMargin - 100, YPos, 100, StdFont.Height), SF2)
									End If
								End If
								YPos += StdFont.Height
							Next
						End If
					End If

				Case OrderDocPositionsEnum.DocText 'Footer tekst
					If mOrderDocument.DocumentText <> String.Empty Then
						YPos += 10
						If YPos + StdFont.GetHeight(e.Graphics) > RemainingRoom Then
							e.HasMorePages = True
							Return
						End If
						' Field codes are replaced on every call and the saved offset indexes the
						' replaced text, so each call must produce the same string.
						Dim s As String = ReplaceFieldCodes(mOrderDocument.DocumentText)

						Dim CharsEtc, LinesFilled As Integer

						Dim myStringFormat As New StringFormat(StringFormatFlags.LineLimit)
						myStringFormat.Trimming = StringTrimming.None
						myStringFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", StdFont).Width})

						' The text is measured and drawn from the saved offset in a box 100
						' narrower than the full width, starting 50 in so that it sits centred.
						Dim NewRectangleF As SizeF = e.Graphics.MeasureString(s.Substring(mOrderLinePositionCounter), StdFont, New SizeF(RightMargin - 100, RemainingRoom - YPos), myStringFormat, CharsEtc, LinesFilled)

						e.Graphics.DrawString(s.Substring(mOrderLinePositionCounter), StdFont, Brushes.Black, New RectangleF(50, YPos, NewRectangleF.Width, NewRectangleF.Height), myStringFormat)
						If CharsEtc < s.Substring(mOrderLinePositionCounter).Length Then
							mOrderLinePositionCounter += CharsEtc
							e.HasMorePages = True
							Return
						End If
						YPos += NewRectangleF.Height
						mOrderLinePositionCounter = 0
					End If

				Case OrderDocPositionsEnum.Barcode 'Strekkode på ordrenr
					' Room for a 10-unit gap, a bar 30 high and its caption line is required
					' before the barcode starts.
					If YPos + 10 + 30 + InfoFont.GetHeight(e.Graphics) > RemainingRoom Then
						e.HasMorePages = True
						Return
					End If
					YPos += 10
					Dim bm As Bitmap
					' At custom resolutions whose X value is not a multiple of 100, the bar image
					' is scaled by f, the rounded DpiX/100, and tagged with the device DPI. The
					' position formula multiplies by f and by 100/DPI, which cancel when f equals
					' DpiX/100: at 300 DPI f is 3, and the image lands at the centred x and at
					' YPos.
					If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
						'Tegner ikke robust på over 100 dpi. Denne håndterer en vidresolution
						Dim f As Integer = CInt(e.Graphics.DpiX / 100)
						bm = PELLANOR.Code128.GetCode128(mOrder.ID.ToString, 30, f)
						bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
						e.Graphics.DrawImage(bm, New PointF(((100 / e.Graphics.DpiX) * CInt(((RightMargin - bm.Width) / 2)) * f), ((100 / e.Graphics.DpiY) * YPos) * f))
					Else
						bm = PELLANOR.Code128.GetCode128(mOrder.ID.ToString, 30, 1)
						' Centred by half the spare width, rounded to a whole unit.
						e.Graphics.DrawImage(bm, CSng(CInt((RightMargin - bm.Width) / 2)), YPos)
					End If
					' The caption starts 10 units above the image's bottom edge.
					YPos += bm.Height - 10
					e.Graphics.DrawString(mOrder.ID, InfoFont, Brushes.Black, New RectangleF(0, YPos, RightMargin, InfoFont.Height), SF)
					YPos += InfoFont.GetHeight(e.Graphics)

				Case OrderDocPositionsEnum.Signature
					If mSignature IsNot Nothing Then
						' The size in drawing units is pixels divided by resolution times 100: 600
						' × 200 pixels at 300 DPI gives 200 × about 66.7, and the image is drawn
						' centred.
						Dim size As SizeF = New SizeF(100 * mSignature.Width / mSignature.HorizontalResolution, 100 * mSignature.Height / mSignature.VerticalResolution)
						If YPos + size.Height > RemainingRoom Then
							e.HasMorePages = True
							Return
						End If
						e.Graphics.DrawImage(mSignature, (RightMargin - size.Width) / 2, YPos)
						YPos += size.Height
					End If

				Case OrderDocPositionsEnum.StatusPrint
					' The QR section needs its gap, two centred text lines and the code; its room
					' check measures against the bottom of the page bounds.
					If mOrderDocument.StatusQR Then
						If YPos + 10 + 30 + InfoFont.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
							e.HasMorePages = True
							Return
						End If
						YPos += 10
						e.Graphics.DrawString("Ønsker du å se status ordren?", InfoFont, Brushes.Black, New RectangleF(0, YPos, RightMargin, InfoFont.Height), SF)
						YPos += InfoFont.GetHeight(e.Graphics)
						e.Graphics.DrawString("Skann QR koden under med kamera på mobilen :)", InfoFont, Brushes.Black, New RectangleF(0, YPos, RightMargin, InfoFont.Height), SF)
						YPos += InfoFont.GetHeight(e.Graphics)
						YPos += 5

						Dim q As New PELLANOR.QrCode()
						' The encoded text is a status address whose query is the licence number,
						' the server and database name and the order ID, joined by tabs, then
						' encrypted and URL-encoded.
						Dim bm As Bitmap = q.Encode("http://status.example/OrderStatus.aspx?code=" & Web.HttpUtility.UrlEncode(PELLANOR.Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName() & vbTab & mOrder.ID, "<ENCRYPTION-KEY>")), CByte(1), 0)
						' A resolution of 100 makes the code draw at one pixel per drawing unit,
						' so its pixel width centres it.
						bm.SetResolution(100, 100)
						e.Graphics.DrawImage(bm, CSng(CInt((RightMargin - bm.Width) / 2)), YPos)
						YPos += bm.Height
					End If

			End Select

			' This is reached only when the section finished on this page; when the loop ends,
			' HasMorePages stays false and printing stops.
			mOrderDocPosition += 1

		Loop

	End Sub

End Class
