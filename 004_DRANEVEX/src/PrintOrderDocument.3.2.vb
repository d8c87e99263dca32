' Draws one A4 page of an order document each time the print engine raises PrintPage, and each
' call carries on from where the previous page stopped. On the first call it measures the widest
' value and header of every column and lays the columns out, keeping the widths and positions in
' fields for later pages. Each page then repeats the letterhead, the address block, the reference
' box and the column headers. After them comes a section loop driven by mOrderDocPosition, with
' mCurrentLine, mOrderLinePosition and mOrderLinePositionCounter marking progress inside the order
' lines and long texts. When a part does not fit, the handler sets HasMorePages and returns; these
' fields are only advanced here, so a fresh run relies on their starting at zero.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports PELLANOR
Imports System.Drawing.Printing
Imports System.Math
Imports System.Web
Imports c1.C1Pdf

Partial Public Class PrintOrderDocument

#Region " PrintFunctions "

    ''' <summary>
    ''' Renders a single page. PrintDocument calls it again for as long as it returns with
    ''' HasMorePages set. Everything above the section loop (letterhead, addresses, reference box,
    ''' headers) is drawn again on every call. The body below it resumes from the position fields
    ''' saved by the previous call, so the page header repeats while the content continues.
    ''' </summary>
    Private Sub A4_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        ' The graphics origin of a print preview sits at the paper corner, while a printer's
        ' origin sits at its hard margin. Shifting the preview by the hard margins makes both
        ' outputs put the content at the same place on the sheet.
        If CType(sender, PrintDocument).PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If
        ' Every x coordinate below is an offset from the drawing origin inside this width, in the
        ' page units of the print Graphics (hundredths of an inch by default). The millimetre
        ' conversions further down depend on that unit.
        Dim pw = CType(e.MarginBounds.Width, Single) 'Paper width
        ' mArticleNoWidth is zero only before the first measurement, because the ArticleNo header
        ' alone makes it positive. The whole layout block therefore runs once per print run, and
        ' later pages reuse the stored widths and positions.
        If mArticleNoWidth = 0 Then
            'First time
            mSerialNoTextWidth = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture), StdFont).Width

            'Extra field
            If Not mOrderDocument.ExtraField = String.Empty Then
                ' The order-line property is looked up case-insensitively by the configured name.
                ' If no property matches, Find yields Nothing, mExtraField stays Nothing, and
                ' every extra-field column step below is skipped.
                mExtraField = CType(mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.ExtraField, True), PropertyDescriptor)
                If Not mExtraField Is Nothing Then
                    ' The heading is the ALTALIOAttribute name when the property has one; otherwise it
                    ' is the property name.
                    Dim extraFieldName = CType(mExtraField.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
                    If Not extraFieldName Is Nothing Then
                        mExtraFieldName = extraFieldName.Name
                    Else
                        mExtraFieldName = mExtraField.Name
                    End If
                End If
            End If

            'Group field
            If Not mOrderDocument.GroupField = String.Empty Then
                ' The group field is resolved the same way. When it is found, a bold header row is
                ' printed whenever its value changes between consecutive order lines.
                mGroupField = CType(mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.GroupField, True), PropertyDescriptor)
                If Not mGroupField Is Nothing Then
                    Dim groupFieldName = CType(mGroupField.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
                    If Not groupFieldName Is Nothing Then
                        mGroupFieldName = groupFieldName.Name
                    Else
                        mGroupFieldName = mGroupField.Name
                    End If
                End If
            End If

            'Set Maximum widths with data
            Dim stringWidth As Single
            Dim stringSize As SizeF
            ' Each width is a running maximum over all lines. The fields must start at zero,
            ' because they are only ever raised here, never reset.
            For Each ol As OrderLine In mOrderLines
                stringSize = e.Graphics.MeasureString(ol.ArticleNo, LneFont)
                ' The tiny addition keeps mArticleNoWidth above zero even if every article number
                ' measures zero width. That keeps the first-time test from rerunning this block on
                ' the next page.
                stringWidth = CType(stringSize.Width + 0.0001, Single)
                If stringWidth > mArticleNoWidth Then mArticleNoWidth = stringWidth
                ' "0.###" shows up to three decimals and drops trailing zeros. For example, 2.5
                ' prints as "2.5", 3 as "3" and 1.23456 as "1.235", all in mCulture's decimal
                ' separator.
                stringSize = e.Graphics.MeasureString(ol.Count.ToString("0.###", mCulture), LneFont)
                stringWidth = stringSize.Width
                If stringWidth > mCountWidth Then mCountWidth = stringWidth
                stringSize = e.Graphics.MeasureString(ol.Article.Unit.Name, LneFont)
                stringWidth = stringSize.Width
                If stringWidth > mUnitWidth Then mUnitWidth = stringWidth
            Next
            ' Component sub-lines are measured only when they will be printed, so that hidden
            ' components cannot widen the columns.
            If mOrderDocument.PrintComponentLines Then
                For Each ol As OrderLine In mOrderLines
                    For Each olSub As OrderLine In ol.SubOrderLines
                        ' The leading space matches the indented article number drawn for
                        ' sub-lines, so the indented text still fits the column.
                        stringSize = e.Graphics.MeasureString(" " & olSub.ArticleNo, LneFont)
                        stringWidth = stringSize.Width
                        If stringWidth > mArticleNoWidth Then mArticleNoWidth = stringWidth
                        stringSize = e.Graphics.MeasureString(olSub.Count.ToString("0.###", mCulture), LneFont)
                        stringWidth = stringSize.Width
                        If stringWidth > mCountWidth Then mCountWidth = stringWidth
                        stringSize = e.Graphics.MeasureString(olSub.Article.Unit.Name, LneFont)
                        stringWidth = stringSize.Width
                        If stringWidth > mUnitWidth Then mUnitWidth = stringWidth
                    Next
                Next
            End If
            ' The header text sets a lower bound, so the ArticleNo column is never narrower than
            ' its own heading.
            Dim stringSize2 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", mCulture), LneFont)
            Dim stringWidth2 = stringSize2.Width
            If stringWidth2 > mArticleNoWidth Then mArticleNoWidth = stringWidth2

            ' The three delivery columns are sized from the numbers only. Their headers print just
            ' the first letter of each localized word, so a header never widens them.
            If mOrderDocument.SpecifyQuantities = SpecifyQuantitiesEnum.SpecifySameLine Then
                For Each di As DeliveryInfo In mDeliveryInfo.Values
                    stringSize = e.Graphics.MeasureString(di.DeliveredCount.ToString("0.###", mCulture), LneFont)
                    stringWidth = stringSize.Width
                    If stringWidth > mDeliveredWidth Then mDeliveredWidth = stringWidth

                    stringSize = e.Graphics.MeasureString(di.OrderedCount.ToString("0.###", mCulture), LneFont)
                    stringWidth = stringSize.Width
                    If stringWidth > mOrderedWidth Then mOrderedWidth = stringWidth

                    stringSize = e.Graphics.MeasureString(di.Remainder.ToString("0.###", mCulture), LneFont)
                    stringWidth = stringSize.Width
                    If stringWidth > mRemainderWidth Then mRemainderWidth = stringWidth
                Next
            End If

            ' The Count header sets a lower bound for the quantity column, like ArticleNo above.
            stringSize = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", mCulture), LneFont)
            stringWidth = stringSize.Width
            If stringWidth > mCountWidth Then mCountWidth = stringWidth

            ' Price and amount headers and widths are set up only when prices print. Otherwise
            ' mPricePos, mAmountPos and mDiscountPos stay zero, and the header and row drawing
            ' skips those columns through their "> 0" checks.
            If mOrderDocument.PrintPrices Then
                If mOrderDocument.PricesWithVat Then
                    mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", mCulture)
                    mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", mCulture)
                Else
                    mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", mCulture)
                    mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", mCulture)
                End If

                For Each ol As OrderLine In mOrderLines
                    If mOrderDocument.EstimateCurrency Then
                        ' The "n" format groups thousands and uses the culture's default number of
                        ' decimals. In en-US, 1234.5 becomes "1,234.50".
                        stringSize = e.Graphics.MeasureString(ol.EstimatedCurrencyPrice.ToString("n", mCulture), LneFont)
                        stringWidth = stringSize.Width
                    Else
                        stringSize = e.Graphics.MeasureString(ol.Price.ToString("n", mCulture), LneFont)
                        stringWidth = stringSize.Width
                    End If
                    If stringWidth > mPriceWidth Then mPriceWidth = stringWidth
                Next
                stringSize = e.Graphics.MeasureString(mPriceText, LneFont)
                stringWidth = stringSize.Width
                If stringWidth > mPriceWidth Then mPriceWidth = stringWidth

                ' Amount and discount columns exist only when the amount is not hidden. With
                ' HideAmount set, the price column is the rightmost priced column.
                If Not mOrderDocument.HideAmount Then
                    For Each ol As OrderLine In mOrderLines
                        If mOrderDocument.EstimateCurrency Then
                            stringSize = e.Graphics.MeasureString(ol.EstimatedCurrencyAmount.ToString("n", mCulture), LneFont)
                            stringWidth = stringSize.Width
                        Else
                            stringSize = e.Graphics.MeasureString(ol.Amount.ToString("n", mCulture), LneFont)
                            stringWidth = stringSize.Width
                        End If
                        If stringWidth > mAmountWidth Then mAmountWidth = stringWidth
                    Next
                    stringSize = e.Graphics.MeasureString(mAmountText, LneFont)
                    stringWidth = stringSize.Width
                    If stringWidth > mAmountWidth Then mAmountWidth = stringWidth

                    ' A separate per-line discount column is sized only when discounts are not
                    ' summarized in the totals. Only lines with a non-zero discount count toward
                    ' it.
                    If Not mOrderDocument.SummarizeDiscounts Then
                        For Each ol As OrderLine In mOrderLines
                            If ol.Discount <> 0 Then
                                ' The quoted '%' is a literal character, so the value is not
                                ' multiplied by 100. A discount of 12.5 measures as "12.5%".
                                stringSize = e.Graphics.MeasureString(ol.Discount.ToString("0.##'%'", mCulture), LneFont)
                                stringWidth = stringSize.Width
                                If stringWidth > mDiscountWidth Then mDiscountWidth = stringWidth
                            End If
                        Next
                        ' The Discount heading is measured only if some line has a discount. With
                        ' no discounts mDiscountWidth stays zero, and the layout leaves the
                        ' discount column out.
                        If mDiscountWidth > 0 Then
                            stringSize = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), LneFont)
                            stringWidth = stringSize.Width
                            If stringWidth > mDiscountWidth Then mDiscountWidth = stringWidth
                        End If
                    End If
                End If

            End If

            If Not mExtraField Is Nothing Then
                For Each ol As OrderLine In mOrderLines
                    ' Extra-field values are measured as text from the same PropertyDescriptor
                    ' used when drawing, and they include component lines only when those are
                    ' printed.
                    stringSize = e.Graphics.MeasureString(mExtraField.GetValue(ol).ToString, LneFont)
                    stringWidth = stringSize.Width
                    If stringWidth > mExtrafieldWidth Then mExtrafieldWidth = stringWidth
                Next
                If mOrderDocument.PrintComponentLines Then
                    For Each ol As OrderLine In mOrderLines
                        For Each olSub As OrderLine In ol.SubOrderLines
                            stringSize = e.Graphics.MeasureString(mExtraField.GetValue(olSub).ToString, LneFont)
                            stringWidth = stringSize.Width
                            If stringWidth > mExtrafieldWidth Then mExtrafieldWidth = stringWidth
                        Next
                    Next
                End If
                stringSize = e.Graphics.MeasureString(mExtraFieldName, LneFont)
                stringWidth = stringSize.Width
                If stringWidth > mExtrafieldWidth Then mExtrafieldWidth = stringWidth
            End If

            ' The standard-location column sits at the far left. It exists only when enabled and
            ' when some article has a non-blank location.
            If mOrderDocument.ShowStandardLocation Then
                For Each ol As OrderLine In mOrderLines
                    stringSize = e.Graphics.MeasureString(ol.Article.StandardLocation, LneFont)
                    stringWidth = stringSize.Width
                    If stringWidth > mStandardLocationWidth Then mStandardLocationWidth = stringWidth
                Next
                If mOrderDocument.PrintComponentLines Then
                    For Each ol As OrderLine In mOrderLines
                        For Each olSub As OrderLine In ol.SubOrderLines
                            stringSize = e.Graphics.MeasureString(olSub.Article.StandardLocation, LneFont)
                            stringWidth = stringSize.Width
                            If stringWidth > mStandardLocationWidth Then mStandardLocationWidth = stringWidth
                        Next
                    Next
                End If

            End If

            ' The variable description serves as a running x cursor. It first walks left to right,
            ' then is reset to pw and walks right to left, and a 10-unit gap separates every pair
            ' of columns.
            Dim description As Single = 0

            If mOrderDocument.ShowStandardLocation AndAlso mStandardLocationWidth > 0 Then
                description = mStandardLocationWidth + 10
            End If

            ' ExtraFieldPos chooses a slot for the extra column. Slot 1 is before the article
            ' number and slot 2 is after it; slots 3 to 7 are in the right-hand chain below, and
            ' only those values place it.
            If Not mExtraField Is Nothing AndAlso mOrderDocument.ExtraFieldPos = 1 Then
                mExtrafieldPos = description
                description += mExtrafieldWidth + 10
            End If
            ' The article number column starts after any location and slot-1 columns, or at 0 when
            ' neither is present.
            mArticleNoPos = description
            description += mArticleNoWidth + 10

            If Not mExtraField Is Nothing AndAlso mOrderDocument.ExtraFieldPos = 2 Then
                mExtrafieldPos = description
                description += mExtrafieldWidth + 10
            End If

            ' The description starts where the left block ends. The cursor then jumps to the right
            ' edge so the numeric columns can be packed from there toward it.
            mDescriptionPos = description
            description = pw
            ' Each right-hand column ends at the cursor and the cursor moves 10 units past its
            ' left edge. With pw 650 and an amount width of 60, the amount sits at 590 and the
            ' cursor at 580; a price width of 50 then puts the price at 530 and the cursor at 520.
            If mOrderDocument.PrintPrices Then
                If Not mOrderDocument.HideAmount Then
                    ' Slots 7, 6 and 5 lie among the amount and discount columns, so they take
                    ' effect only when prices print and the amount is shown.
                    If Not mExtraField Is Nothing AndAlso mOrderDocument.ExtraFieldPos = 7 Then
                        mExtrafieldPos = description - mExtrafieldWidth
                        description = mExtrafieldPos - 10
                    End If
                    mAmountPos = description - mAmountWidth
                    description = mAmountPos - 10
                    If Not mExtraField Is Nothing AndAlso mOrderDocument.ExtraFieldPos = 6 Then
                        mExtrafieldPos = description - mExtrafieldWidth
                        description = mExtrafieldPos - 10
                    End If
                    ' The discount column is placed only when it was sized, which means
                    ' non-summarized discounts and at least one discounted line.
                    If mDiscountWidth > 0 Then
                        mDiscountPos = description - mDiscountWidth
                        description = mDiscountPos - 10
                    End If
                    If Not mExtraField Is Nothing AndAlso mOrderDocument.ExtraFieldPos = 5 Then
                        mExtrafieldPos = description - mExtrafieldWidth
                        description = mExtrafieldPos - 10
                    End If
                End If
                ' The price column is placed whenever prices print, whether or not the amount is
                ' hidden.
                mPricePos = description - mPriceWidth
                description = mPricePos - 10
            End If
            If Not mExtraField Is Nothing AndAlso mOrderDocument.ExtraFieldPos = 4 Then
                mExtrafieldPos = description - mExtrafieldWidth
                description = mExtrafieldPos - 10
            End If
            ' The unit column is placed only when some unit name has width. Without it, Count is
            ' packed directly against the column to its right.
            If mUnitWidth > 0 Then
                mUnitPos = description - mUnitWidth
                description = mUnitPos - 10
            End If
            ' Count is always placed. It is the last right-hand column before the optional
            ' delivery columns and extra slot 3.
            mCountPos = description - mCountWidth
            description = mCountPos - 10
            ' Ordered, Delivered and Remainder are placed only for same-line delivery quantities
            ' with measured data. They are packed right to left, so Ordered ends up leftmost.
            If mOrderDocument.SpecifyQuantities = SpecifyQuantitiesEnum.SpecifySameLine AndAlso mOrderedWidth > 0 Then
                mRemainderPos = description - mRemainderWidth
                description = mRemainderPos - 10
                mDeliveredPos = description - mDeliveredWidth
                description = mDeliveredPos - 10
                mOrderedPos = description - mOrderedWidth
                description = mOrderedPos - 10
            End If
            ' Slot 3 is the leftmost right-hand position, next to the description.
            If Not mExtraField Is Nothing AndAlso mOrderDocument.ExtraFieldPos = 3 Then
                mExtrafieldPos = description - mExtrafieldWidth
                description = mExtrafieldPos - 10
            End If
            ' The description takes whatever space is left between its start and the leftmost
            ' right-hand column. Continuing the example, a cursor at 450 and a description start
            ' of 120 give a width of 330.
            mDescriptionWidth = description - mDescriptionPos
        End If

        ' A logo on the order's template takes precedence over the general setup logo.
        Dim logo = mSetup.Logo
        If Not mOrder.OrderTemplate.Logo Is Nothing Then
            logo = mOrder.OrderTemplate.Logo
        End If

        ' CenterAlign does not wrap, so centered footer and barcode texts stay on a single line.
        ' RightAlign is used for numbers so they line up at the right edge of their column.
        Dim CenterAlign As New StringFormat
        CenterAlign.Alignment = StringAlignment.Center
        CenterAlign.FormatFlags = StringFormatFlags.NoWrap
        Dim RightAlign As New StringFormat
        RightAlign.Alignment = StringAlignment.Far
        RightAlign.FormatFlags = 0
        Dim leftAlignEllipsis As New StringFormat
        leftAlignEllipsis.Trimming = StringTrimming.EllipsisCharacter

        Dim y As Single = 0 'vertical position
        Dim TmpX As Integer 'horizontal position
        ' The nominal logo height in page units. It can be reduced below when the logo is very
        ' wide.
        Dim logoHeigth As Integer = 80 'logo height
        Dim TmpString As String 'Temp string
        ' pl is the lowest y that body content may reach. With a logo it is lowered further to
        ' leave room for the footer.
        Dim pl As Single = e.MarginBounds.Height

        ' The page number is counted here, once per call, and it is printed in the column-header
        ' band further down.
        mPageCount += 1

        If Not logo Is Nothing Then
            ' The logo is scaled to 80 units high, keeping its aspect ratio. If the result is
            ' wider than 280, the width becomes 260 and the height is recomputed. A 400×100 logo
            ' gives 320 wide, so it becomes 260×65.
            Dim logoWidth = CType((logoHeigth * logo.Width) / logo.Height, Integer)
            If logoWidth > 280 Then
                logoWidth = 260
                logoHeigth = CType((logoWidth * logo.Height) / logo.Width, Integer)
            End If
            e.Graphics.DrawImage(logo, New RectangleF(0, y, logoWidth, logoHeigth))

            'Mailing address
            pl -= FrmBldFont.GetHeight(e.Graphics) + FrmFont.GetHeight(e.Graphics) * 2
            Dim bottomDrawPos = CType(pl, Integer)
            e.Graphics.DrawLine(Pens.Black, 0, bottomDrawPos, pw, bottomDrawPos)

            e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, bottomDrawPos, pw, FrmBldFont.GetHeight(e.Graphics)), CenterAlign)
            bottomDrawPos = CType(bottomDrawPos + FrmBldFont.GetHeight(e.Graphics), Integer)
            ' The first regular footer line joins the mailing address with the optional visiting
            ' address, phone and fax, using " - " between parts.
            TmpString = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
            If Not mSetup.VisitingAddress = String.Empty Then
                TmpString += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", mCulture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
            End If
            If Not mSetup.Telephone = String.Empty Then
                TmpString += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
            End If
            If Not mSetup.Telefax = String.Empty Then
                TmpString += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
            e.Graphics.DrawString(TmpString, FrmFont, Brushes.Black, New RectangleF(0, bottomDrawPos, pw, bottomDrawPos), CenterAlign)
            bottomDrawPos = CType(bottomDrawPos + FrmFont.GetHeight(e.Graphics), Integer)
            TmpString = String.Empty
            ' The second regular footer line holds the email, web, company number, IBAN and BIC,
            ' each included only when it is set.
            If Not mSetup.CompanyEmail = String.Empty Then
                TmpString += mSetup.CompanyEmail
            End If
            If Not mSetup.CompanyWeb = String.Empty Then
                TmpString += " - " & mSetup.CompanyWeb
            End If
            If Not mSetup.CompanyNo = String.Empty Then
                TmpString += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo
            End If
            If Not mSetup.IBAN = String.Empty Then
                TmpString += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", mCulture) & ": " & mSetup.IBAN
            End If
            If Not mSetup.BIC = String.Empty Then
                TmpString += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", mCulture) & ": " & mSetup.BIC
            End If
            e.Graphics.DrawString(TmpString, FrmFont, Brushes.Black, New RectangleF(0, bottomDrawPos, pw, bottomDrawPos), CenterAlign)
        Else
            ' Without a logo, the company details are stacked top-left instead of in a footer, so
            ' pl keeps the full margin height.
            Dim companyInfo As New List(Of String)
            companyInfo.Add(mSetup.Name)
            ' Address parts are combined through DivideByComma, and a result that comes back empty
            ' adds no line.
            TmpString = DivideByComma(mSetup.MailingAddress, mSetup.MailingZip & " " & mSetup.MailingCity)
            If TmpString <> String.Empty Then companyInfo.Add(TmpString)
            TmpString = DivideByComma(mSetup.VisitingAddress, mSetup.VisitingZip & " " & mSetup.VisitingCity)
            If TmpString <> String.Empty Then companyInfo.Add(TmpString)
            TmpString = String.Empty
            If Not mSetup.Telephone = String.Empty Then
                TmpString = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & " " & mSetup.Telephone
            End If
            If Not mSetup.Telefax = String.Empty Then
                If Not TmpString = String.Empty Then TmpString += ", "
                TmpString += My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & " " & mSetup.Telefax
            End If
            If TmpString <> String.Empty Then
                companyInfo.Add(TmpString)
            End If
            If Not mSetup.CompanyNo = String.Empty Then
                companyInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & " " & mSetup.CompanyNo)
            End If
            ' companyInfo always holds the company name first, so Item(0) exists. That line is
            ' bold, and the remaining lines follow at StdFont.Height intervals.
            e.Graphics.DrawString(companyInfo.Item(0), BldFont, Brushes.Black, CType(0, Single), CType(y, Single))
            For i = 1 To companyInfo.Count - 1
                e.Graphics.DrawString(companyInfo.Item(i), StdFont, Brushes.Black, 0, y + StdFont.Height * i)
            Next
        End If

        ' 40/0.254 turns 40 mm into hundredths of an inch (about 157.5). Subtracting the top
        ' margin makes the position measured from the paper edge. With a 100-unit margin, y
        ' becomes about 57.5.
        y = CType(40 / 0.254 - e.MarginBounds.Top, Single)

        ' The address block starts 15 mm from the paper's left edge. That is about 59.1 units, so
        ' with a 100-unit left margin TmpX is -41.
        TmpX = CType(15 / 0.254 - e.MarginBounds.Left, Integer)
        TmpString = String.Empty
        ' When the delivery address is the main address, it is printed large, and TmpString keeps
        ' a one-line invoice-to summary of the customer. Otherwise the customer is printed large,
        ' and TmpString keeps a deliver-to summary when a delivery name exists. TmpString is not
        ' reassigned again until it is printed below the reference box.
        If mOrderDocument.DeliveryAsMainAddress AndAlso mOrder.DeliveryName <> String.Empty Then
            TmpString = DivideBy(", ", New String() {My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_InvoiceTo", mCulture) & ": " & mOrder.Customer.Name, mOrder.Customer.MailingAddress, mOrder.Customer.MailingAddress2, DivideBy(" ", New String() {mOrder.Customer.MailingZip, mOrder.Customer.MailingCity}), Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone))})

            e.Graphics.DrawString(mOrder.DeliveryName, BldFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
            y += BldFont.Height

            e.Graphics.DrawString(mOrder.DeliveryAddress1, StdFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
            y += StdFont.Height
            If Not mOrder.DeliveryAddress2 = String.Empty Then
                e.Graphics.DrawString(mOrder.DeliveryAddress2, StdFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
                y += StdFont.Height
            End If
            e.Graphics.DrawString(mOrder.DeliveryZip & " " & mOrder.DeliveryCity, StdFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
            y += StdFont.Height
        Else
            ' If there is no delivery name, TmpString stays empty and no summary line is printed.
            If mOrder.DeliveryName <> String.Empty Then
                TmpString = DivideBy(", ", New String() {My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_DeliverTo", mCulture) & ": " & mOrder.DeliveryName, mOrder.DeliveryAddress1, mOrder.DeliveryAddress2, DivideBy(" ", New String() {mOrder.DeliveryZip, mOrder.DeliveryCity}), Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", mOrder.DeliveryPhone)})

            End If

            e.Graphics.DrawString(mOrder.Customer.Name, BldFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
            y += BldFont.Height
            e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
            y += StdFont.Height
            If Not mOrder.Customer.MailingAddress2 = String.Empty Then
                e.Graphics.DrawString(mOrder.Customer.MailingAddress2, StdFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
                y += StdFont.Height
            End If
            e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, StdFont, Brushes.Black, CType(TmpX, Single), CType(y, Single))
            y += StdFont.Height
        End If

        ' The bottom of the address block is saved because the reference box on the right restarts
        ' at y = 0. The body must start below whichever of the two ends lower.
        Dim afterInfoBoxPosition As Integer = CType(y, Integer)
        y = 0 'Reset y position
        ' The reference box uses labels at pw-340 and values in 230-wide rectangles at pw-230.
        ' Each value rectangle is one StdFont line high, so long values are cut off instead of
        ' wrapping into the next row.
        e.Graphics.DrawString(mOrderDocument.Name & " " & CStr(mOrder.ID), ExlFont, Brushes.Black, pw - 340, y)
        y += LrgFont.Height + 5

        ' Rent contracts omit the print date and the delivery date here, because the rent-contract
        ' line below prints the period instead.
        If Not mOrderDocument.RentContract Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture), StdFont, Brushes.Black, pw - 340, y)
            ' "g" is the culture's short date with short time.
            e.Graphics.DrawString(Now.ToString("g", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
        End If
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture), StdFont, Brushes.Black, pw - 340, y)
        e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
        y += StdFont.Height
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", mCulture), StdFont, Brushes.Black, pw - 340, y)
        e.Graphics.DrawString(mOrder.YourRef, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
        y += StdFont.Height
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture), StdFont, Brushes.Black, pw - 340, y)
        e.Graphics.DrawString(mOrder.Reference, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
        y += StdFont.Height

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", mCulture), StdFont, Brushes.Black, pw - 340, y)
        e.Graphics.DrawString(CStr(mOrder.Customer.CustomerNo), StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
        y += StdFont.Height
        ' The phone row appears only when at least one customer number is present. Both numbers
        ' are combined with DivideByComma.
        If mOrder.Customer.Telephone <> String.Empty OrElse mOrder.Customer.Phone <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerPhone", mCulture), StdFont, Brushes.Black, pw - 340, y)
            e.Graphics.DrawString(DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone), StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
        End If
        If Not mOrderDocument.RentContract Then
            If mOrder.DeliveryDate.HasValue Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveryDate", mCulture), StdFont, Brushes.Black, pw - 340, y)
                e.Graphics.DrawString(mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture), StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
                y += StdFont.Height
            End If
        End If
        ' An ID of 0 or less is treated as unset for shipping method, payment term, department and
        ' project alike.
        If mOrder.ShippingMethod.ID > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ShippingMethod", mCulture), StdFont, Brushes.Black, pw - 340, y)
            e.Graphics.DrawString(mOrder.ShippingMethod.Name, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
        End If
        ' A due date on the order replaces the term name with the "as agreed" text. Otherwise the
        ' order's payment term is used, and if that is unset, the customer's term.
        If Not mOrder.DueDate Is Nothing Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", mCulture), StdFont, Brushes.Black, pw - 340, y)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTermAsAgreed", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
        ElseIf mOrder.PaymentTerm.ID > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", mCulture), StdFont, Brushes.Black, pw - 340, y)
            e.Graphics.DrawString(mOrder.PaymentTerm.Name, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
        ElseIf mOrder.GetCustomer.PaymentTerm.ID > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", mCulture), StdFont, Brushes.Black, pw - 340, y)
            e.Graphics.DrawString(mOrder.GetCustomer.PaymentTerm.Name, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
        End If
        If mOrder.Department.ID > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", mCulture), StdFont, Brushes.Black, pw - 340, y)
            e.Graphics.DrawString(mOrder.Department.Name, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
        End If
        If mOrder.Project.ID > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Project", mCulture), StdFont, Brushes.Black, pw - 340, y)
            e.Graphics.DrawString(CStr(mOrder.Project.ProjectNo), StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
            e.Graphics.DrawString(mOrder.Project.Name, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
            y += StdFont.Height
            ' The project's two description rows are printed only when extra project info is
            ' requested, below the project number and name.
            If mOrderDocument.PrintExtraProjectInfo Then
                e.Graphics.DrawString(mOrder.Project.Description, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
                y += StdFont.Height
                e.Graphics.DrawString(mOrder.Project.Description2, StdFont, Brushes.Black, New RectangleF(pw - 230, y, 230, StdFont.Height))
                y += StdFont.Height
            End If
        End If
        ' y becomes the lower end of the address block and the reference box.
        If y < afterInfoBoxPosition Then y = CType(afterInfoBoxPosition, Integer)
        ' The body also starts no higher than 70 mm from the paper top, less 20 units. With a top
        ' margin of 100, that is about 275.6 - 100 - 20 = 155.6.
        y = CType(Max(70 / 0.254 - e.MarginBounds.Top - 20, y), Single)

        ' The small summary line is drawn at the current y without advancing it. The 5 or 20 units
        ' added next provide its space.
        If TmpString <> String.Empty Then
            e.Graphics.DrawString(TmpString, SmlFont, Brushes.Black, CType(20, Single), CType(y, Single))
        End If

        'Rent contract
        If mOrderDocument.RentContract Then
            ' A rent contract prints the start date and time on the left and the end date on the
            ' right at x = 250. When no delivery date exists, a request-to-specify text takes the
            ' end date's place.
            y += 5
            e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractFrom", mCulture), Now.ToString("d", mCulture), Now.ToString("t", mCulture)), LrBFont, Brushes.Black, CType(0, Single), CType(y, Single))

            If mOrder.DeliveryDate.HasValue Then
                e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractToDate", mCulture), mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture)), LrBFont, Brushes.Black, CType(250, Single), CType(y, Single))
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractSpecify", mCulture), LrBFont, Brushes.Black, CType(250, Single), CType(y, Single))
            End If

            y += LrBFont.Height + 3
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractWhat", mCulture), BldFont, Brushes.Black, CType(0, Single), CType(y, Single))
            y += BldFont.Height
        Else
            ' Ordinary documents just leave a 20-unit gap before the column headers.
            y += 20
        End If

        'Page (Needs fix if landscape printout on a4 is implemented)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", mCulture) & " " & CStr(mPageCount), SmlFont, Brushes.Black, New RectangleF(pw - 120, y - SmlFont.GetHeight(e.Graphics), 120, SmlFont.GetHeight(e.Graphics)), RightAlign)

        'Column headers
        e.Graphics.DrawLine(Pens.Black, 0, y, pw, y)
        ' The header band starts one unit below the rule and is filled beige, one LneFont line
        ' high. Each header is drawn at its column's stored position.
        y = y + 1
        e.Graphics.FillRectangle(Brushes.Beige, 0, y, pw, LneFont.Height)

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", mCulture), LneFont, Brushes.Black, mArticleNoPos, y)

        ' mExtrafieldWidth is positive only when the extra field was found, because its heading is
        ' measured into the width.
        If mExtrafieldWidth > 0 Then
            e.Graphics.DrawString(mExtraFieldName, LneFont, Brushes.Black, mExtrafieldPos, y)
        End If

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", mCulture), LneFont, Brushes.Black, mDescriptionPos, y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", mCulture), LneFont, Brushes.Black, mCountPos, y)

        ' Price, discount and amount headers are drawn right-aligned within their column widths so
        ' they line up with the numbers. A zero position means the layout left that column out.
        If mPricePos > 0 Then
            e.Graphics.DrawString(mPriceText, LneFont, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, LneFont.Height), RightAlign)
        End If
        If mDiscountPos > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), LneFont, Brushes.Black, New RectangleF(mDiscountPos, y, mDiscountWidth, LneFont.Height), RightAlign)
        End If
        If mAmountPos > 0 Then
            e.Graphics.DrawString(mAmountText, LneFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, LneFont.Height), RightAlign)
        End If

        If mOrderedPos > 0 Then
            ' Only the first character of each localized word is printed, because these columns
            ' were sized to their numbers alone.
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Ordered", mCulture)(0), LneFont, Brushes.Black, New RectangleF(mOrderedPos, y, mOrderedWidth, LneFont.Height), RightAlign)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Delivered", mCulture)(0), LneFont, Brushes.Black, New RectangleF(mDeliveredPos, y, mDeliveredWidth, LneFont.Height), RightAlign)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Remainder", mCulture)(0), LneFont, Brushes.Black, New RectangleF(mRemainderPos, y, mRemainderWidth, LneFont.Height), RightAlign)
        End If

        ' After the band, a closing rule and a 5-unit gap come before the body starts.
        y += LneFont.Height
        e.Graphics.DrawLine(Pens.Black, 0, y, pw, y)
        y += 5 * 1

        ' mOrderDocPosition is the section index: 0 order info, 1 internal info, 2 order lines, 3
        ' totals, 4 document text, 5 barcode, 6 signature, 7 status QR. A section that runs out of
        ' room exits with HasMorePages set and is re-entered from its start on the next call.
        ' After section 7 the loop ends, HasMorePages stays false, and printing finishes.
        Do While mOrderDocPosition < 8
            Select Case mOrderDocPosition
                Case 0 'Printing Order info
                    ' mOrderLinePositionCounter is shared by every section. In the text sections
                    ' it is the character offset already printed, and it is set back to 0 when a
                    ' text completes so the next section starts clean.
                    If mOrder.Info <> String.Empty AndAlso mOrderDocument.PrintOrderInfo Then
                        ' At least one info line must fit before any of the text is started.
                        ' Otherwise the whole section moves to the next page.
                        If y + InfoFont.GetHeight(e.Graphics) > pl Then
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        Dim drawText As String
                        If mOrderLinePositionCounter = 0 Then
                            drawText = mOrder.Info
                        Else
                            drawText = mOrder.Info.Substring(mOrderLinePositionCounter)
                        End If
                        Dim charsFitted, linesFilled As Integer
                        Dim descriptionFormat As New StringFormat(StringFormatFlags.LineLimit)
                        ' Tab stops fall every width of "0000000" in InfoFont, so tabbed text
                        ' lines up in fixed columns.
                        descriptionFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
                        ' With LineLimit, the measurement counts only whole lines that fit within
                        ' the width pw-100-mDescriptionPos and the height remaining to pl. For
                        ' example, if 120 of 300 characters fit, the next page prints from
                        ' Substring(120).
                        Dim drawBounds As SizeF = e.Graphics.MeasureString(drawText, InfoFont, New SizeF(pw - 100 - mDescriptionPos, pl - y), descriptionFormat, charsFitted, linesFilled)
                        ' The text is drawn into the measured bounds, so only the characters that
                        ' fit appear on this page.
                        e.Graphics.DrawString(drawText, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), drawBounds), descriptionFormat)
                        If charsFitted < drawText.Length Then
                            mOrderLinePositionCounter += charsFitted

                            e.HasMorePages = True
                            Exit Sub
                        Else
                            mOrderLinePositionCounter = 0
                        End If
                        y += drawBounds.Height + 5
                    End If

                Case 1 'Printing PLmark info
                    ' The internal info text follows the same split-and-resume rules as order
                    ' info. The difference is that it is framed by DrawDescriptionBox, whose
                    ' returned height is added to y before the text is drawn.
                    If Not mOrder.PLInfo = String.Empty AndAlso mOrderDocument.PrintPlInfo Then
                        If y + StdFont.GetHeight(e.Graphics) > pl Then
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        Dim drawText As String
                        If mOrderLinePositionCounter = 0 Then
                            drawText = mOrder.PLInfo
                        Else
                            drawText = mOrder.PLInfo.Substring(mOrderLinePositionCounter)
                        End If
                        Dim charsFitted, linesFilled As Integer
                        Dim descriptionFormat As New StringFormat(StringFormatFlags.LineLimit)
                        descriptionFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
                        Dim drawBounds As SizeF = e.Graphics.MeasureString(drawText, InfoFont, New SizeF(pw - 100 - mDescriptionPos, pl - y), descriptionFormat, charsFitted, linesFilled)
                        y += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, y), drawBounds), Nothing, 0, 0)
                        e.Graphics.DrawString(drawText, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), drawBounds), descriptionFormat)
                        If charsFitted < drawText.Length Then
                            mOrderLinePositionCounter += charsFitted

                            e.HasMorePages = True
                            Exit Sub
                        Else
                            mOrderLinePositionCounter = 0
                        End If
                        y += drawBounds.Height + 5
                    End If
                Case 2 'Order lines
                    ' mCurrentLine persists across pages, so an order line interrupted by a page
                    ' break is resumed rather than printed again. mOrderLinePosition picks the
                    ' part of that line to continue with.
                    Do While mCurrentLine < mOrderLines.Count
                        ' A line is skipped only when comment lines are hidden, its article is
                        ' hidden on invoices and its net amount is zero. Skipped lines still use
                        ' up an index, which affects the odd/even raster shading.
                        If Not (mOrderDocument.HideCommentLines AndAlso mOrderLines(mCurrentLine).Article.HideOnInvoice AndAlso mOrderLines(mCurrentLine).NetAmount = 0) Then
                            ' Each order line has seven parts: 0 group header, 1 main row, 2
                            ' delivery text, 3 serial numbers, 4 line info, 5 internal info, 6
                            ' component lines. A break re-enters the interrupted part on the next
                            ' page.
                            Do While mOrderLinePosition < 7
                                Select Case mOrderLinePosition
                                    Case 0 'Group header
                                        If Not mGroupField Is Nothing Then
                                            ' A group header is printed for the first line and
                                            ' whenever the group value's text differs from the
                                            ' previous line's. The previous line is compared even
                                            ' if it was skipped.
                                            If mCurrentLine = 0 OrElse mGroupField.GetValue(mOrderLines(mCurrentLine)).ToString <> mGroupField.GetValue(mOrderLines(mCurrentLine - 1)).ToString Then
                                                e.Graphics.DrawString(mGroupFieldName & ": " & mGroupField.GetValue(mOrderLines(mCurrentLine)).ToString, BldFont, Brushes.Black, 0, y)
                                                y += BldFont.GetHeight(e.Graphics)
                                            End If
                                        End If
                                    Case 1 'Order line
                                        ' The description is wrapped to the description column's
                                        ' width. If its full height does not fit, the whole row
                                        ' moves to the next page, so a main row is never split
                                        ' across pages.
                                        Dim descriptionSize As SizeF = e.Graphics.MeasureString(mOrderLines(mCurrentLine).Description, LneFont, CInt(mDescriptionWidth))
                                        If y + descriptionSize.Height > pl Then
                                            e.HasMorePages = True
                                            Exit Sub
                                        End If
                                        ' With Raster enabled, lines at odd indexes get a
                                        ' Gainsboro band across the full width. The band is as
                                        ' tall as the wrapped description.
                                        If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                            e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, pw, descriptionSize.Height)
                                        End If
                                        ' Fixed-width cells use ellipsis trimming, so over-long
                                        ' values end in "…" instead of spilling into the next
                                        ' column.
                                        If mOrderDocument.ShowStandardLocation AndAlso mStandardLocationWidth > 0 Then
                                            e.Graphics.DrawString(mOrderLines(mCurrentLine).Article.StandardLocation, LneFont, Brushes.Black, New RectangleF(0, y, mStandardLocationWidth, LneFont.Height), leftAlignEllipsis)
                                        End If
                                        e.Graphics.DrawString(mOrderLines(mCurrentLine).ArticleNo, LneFont, Brushes.Black, New RectangleF(mArticleNoPos, y, mArticleNoWidth, LneFont.GetHeight(e.Graphics)), leftAlignEllipsis)
                                        If mExtrafieldWidth > 0 Then
                                            e.Graphics.DrawString(mExtraField.GetValue(mOrderLines(mCurrentLine)).ToString, LneFont, Brushes.Black, New RectangleF(mExtrafieldPos, y, mExtrafieldWidth, LneFont.Height), leftAlignEllipsis)
                                        End If
                                        e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, LneFont, Brushes.Black, New RectangleF(mDescriptionPos, y, mDescriptionWidth, descriptionSize.Height))
                                        e.Graphics.DrawString(mOrderLines(mCurrentLine).Count.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mCountPos, y, mCountWidth, LneFont.Height), RightAlign)
                                        e.Graphics.DrawString(mOrderLines(mCurrentLine).Article.Unit.Name, LneFont, Brushes.Black, New RectangleF(mUnitPos, y, mUnitWidth, LneFont.Height))
                                        ' The price shown is the estimated-currency price if
                                        ' requested. Otherwise it is Price when prices include
                                        ' VAT, and NetPrice when they do not.
                                        If mPricePos > 0 Then
                                            If mOrderDocument.EstimateCurrency Then
                                                e.Graphics.DrawString(mOrderLines(mCurrentLine).EstimatedCurrencyPrice.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, LneFont.Height), RightAlign)
                                            ElseIf mOrderDocument.PricesWithVat Then
                                                e.Graphics.DrawString(mOrderLines(mCurrentLine).Price.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, LneFont.Height), RightAlign)
                                            Else
                                                e.Graphics.DrawString(mOrderLines(mCurrentLine).NetPrice.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, LneFont.Height), RightAlign)
                                            End If
                                        End If
                                        ' Discounts are printed negated with "#.##'%'". A discount
                                        ' of 12.5 appears as "-12.5%".
                                        If mDiscountPos > 0 AndAlso mOrderLines(mCurrentLine).Discount <> 0 Then
                                            e.Graphics.DrawString((mOrderLines(mCurrentLine).Discount * -1).ToString("#.##'%'", mCulture), LneFont, Brushes.Black, New RectangleF(mDiscountPos, y, mDiscountWidth, LneFont.Height), RightAlign)
                                        End If
                                        ' When discounts are summarized, the amount shown is count
                                        ' × price before discount, and the discount appears only
                                        ' in the totals block. For example, 3 × 100 with 10% off
                                        ' prints 300.00 here, and the 30 is shown as the discount
                                        ' in the totals.
                                        If mAmountPos > 0 Then
                                            If mOrderDocument.EstimateCurrency Then
                                                e.Graphics.DrawString(mOrderLines(mCurrentLine).EstimatedCurrencyAmount.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, LneFont.Height), RightAlign)
                                            ElseIf Not mOrderDocument.SummarizeDiscounts Then
                                                If mOrderDocument.PricesWithVat Then
                                                    e.Graphics.DrawString(mOrderLines(mCurrentLine).Amount.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, LneFont.Height), RightAlign)
                                                Else
                                                    e.Graphics.DrawString(mOrderLines(mCurrentLine).NetAmount.ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, LneFont.Height), RightAlign)
                                                End If
                                            ElseIf mOrderDocument.PricesWithVat Then
                                                e.Graphics.DrawString((mOrderLines(mCurrentLine).Count * mOrderLines(mCurrentLine).Price).ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, LneFont.Height), RightAlign)
                                            Else
                                                e.Graphics.DrawString((mOrderLines(mCurrentLine).Count * mOrderLines(mCurrentLine).NetPrice).ToString("n", mCulture), LneFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, LneFont.Height), RightAlign)
                                            End If
                                        End If
                                        ' The same-line delivery figures print only for lines with
                                        ' a DeliveryInfo entry keyed by the line's ID. Other lines
                                        ' leave those columns blank.
                                        If mOrderedPos > 0 AndAlso mDeliveryInfo.ContainsKey(mOrderLines(mCurrentLine).ID) Then
                                            e.Graphics.DrawString(mDeliveryInfo(mOrderLines(mCurrentLine).ID).OrderedCount.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mOrderedPos, y, mOrderedWidth, LneFont.Height), RightAlign)
                                            e.Graphics.DrawString(mDeliveryInfo(mOrderLines(mCurrentLine).ID).DeliveredCount.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mDeliveredPos, y, mDeliveredWidth, LneFont.Height), RightAlign)
                                            e.Graphics.DrawString(mDeliveryInfo(mOrderLines(mCurrentLine).ID).Remainder.ToString("0.###", mCulture), LneFont, Brushes.Black, New RectangleF(mRemainderPos, y, mRemainderWidth, LneFont.Height), RightAlign)
                                        End If
                                        y += descriptionSize.Height
                                    Case 2 'Delivery quantities
                                        ' For SpecifyCurrentOrder, the ordered, delivered and
                                        ' remainder figures go on a separate text row under the
                                        ' main row instead of in columns.
                                        If mOrderDocument.SpecifyQuantities = SpecifyQuantitiesEnum.SpecifyCurrentOrder AndAlso mDeliveryInfo.ContainsKey(mOrderLines(mCurrentLine).ID) Then
                                            If y + LneFont.GetHeight(e.Graphics) > pl Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            Dim deliveryText As String = " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Ordered", mCulture)
                                            deliveryText = deliveryText & ": " & mDeliveryInfo(mOrderLines(mCurrentLine).ID).OrderedCount.ToString("0.###", mCulture)
                                            deliveryText = deliveryText & "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Delivered", mCulture)
                                            deliveryText = deliveryText & ": " & mDeliveryInfo(mOrderLines(mCurrentLine).ID).DeliveredCount.ToString("0.###", mCulture)
                                            deliveryText = deliveryText & "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Remainder", mCulture)
                                            deliveryText = deliveryText & ": " & mDeliveryInfo(mOrderLines(mCurrentLine).ID).Remainder.ToString("0.###", mCulture)
                                            If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, pw, LneFont.GetHeight(e.Graphics))
                                            End If
                                            e.Graphics.DrawString(deliveryText, LneFont, Brushes.Black, mDescriptionPos, y)
                                            y += LneFont.GetHeight(e.Graphics)
                                        End If
                                    Case 3 'Serial numbers
                                        ' Serial numbers print only when at least one is
                                        ' non-blank. The label starts at the description column
                                        ' and the numbers are placed to its right, each on its own
                                        ' row.
                                        If mOrderLines(mCurrentLine).SerialNumbers.LongCount(Function(item) Not String.IsNullOrWhiteSpace(item.SerialNo)) > 0 Then
                                            If y + LneFont.GetHeight(e.Graphics) > pl Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture), LneFont, Brushes.Black, mDescriptionPos, y)
                                            ' mOrderLinePositionCounter indexes SerialNumbers
                                            ' here. After a page break the label is drawn again,
                                            ' and the list continues from the first serial not yet
                                            ' printed.
                                            Do While mOrderLinePositionCounter < mOrderLines(mCurrentLine).SerialNumbers.Count
                                                If Not String.IsNullOrWhiteSpace(mOrderLines(mCurrentLine).SerialNumbers(mOrderLinePositionCounter).SerialNo) Then
                                                    If y + LneFont.GetHeight(e.Graphics) > pl Then
                                                        e.HasMorePages = True
                                                        Exit Sub
                                                    End If
                                                    e.Graphics.DrawString(mOrderLines(mCurrentLine).SerialNumbers(mOrderLinePositionCounter).SerialNo, LneFont, Brushes.Black, New RectangleF(mDescriptionPos + mSerialNoTextWidth + 10, y, mDescriptionWidth - mSerialNoTextWidth, LneFont.GetHeight(e.Graphics)))
                                                    y += LneFont.GetHeight(e.Graphics)
                                                End If
                                                ' Blank serial numbers are stepped over without
                                                ' using a row.
                                                mOrderLinePositionCounter += 1
                                            Loop
                                            mOrderLinePositionCounter = 0
                                        End If
                                    Case 4 'Line info
                                        ' Line info is split across pages with the same
                                        ' character-offset mechanism as order info. The raster
                                        ' band covers only the part that fits on this page.
                                        If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
                                            If y + InfoFont.GetHeight(e.Graphics) > pl Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            Dim infoText As String
                                            If mOrderLinePositionCounter = 0 Then
                                                infoText = mOrderLines(mCurrentLine).Info
                                            Else
                                                infoText = mOrderLines(mCurrentLine).Info.Substring(mOrderLinePositionCounter)
                                            End If
                                            Dim charsFitted, linesFilled As Integer
                                            Dim infoFormat As New StringFormat(StringFormatFlags.LineLimit)
                                            infoFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
                                            Dim infoBounds As SizeF = e.Graphics.MeasureString(infoText, InfoFont, New SizeF(pw - 100 - mDescriptionPos, pl - y), infoFormat, charsFitted, linesFilled)
                                            If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, pw, infoBounds.Height)
                                            End If
                                            e.Graphics.DrawString(infoText, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), infoBounds), infoFormat)
                                            ' The counter keeps the offset while the line is
                                            ' unfinished. It is cleared only after the text
                                            ' completes, so the next part does not inherit it.
                                            If charsFitted < infoText.Length Then
                                                mOrderLinePositionCounter += charsFitted
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            mOrderLinePositionCounter = 0
                                            y += infoBounds.Height
                                        End If
                                    Case 5 'Line PL info
                                        ' Internal line info is framed by DrawDescriptionBox. With
                                        ' raster shading on, the call also gets the Gainsboro
                                        ' brush and the page width so the band covers the full
                                        ' row.
                                        If mOrderLines(mCurrentLine).PLInfo <> String.Empty AndAlso mOrderDocument.PrintPlInfo Then
                                            If y + InfoFont.GetHeight(e.Graphics) > pl Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            Dim plText As String
                                            If mOrderLinePositionCounter = 0 Then
                                                plText = mOrderLines(mCurrentLine).PLInfo
                                            Else
                                                plText = mOrderLines(mCurrentLine).PLInfo.Substring(mOrderLinePositionCounter)
                                            End If
                                            Dim charsFitted, linesFilled As Integer
                                            Dim plFormat As New StringFormat(StringFormatFlags.LineLimit)
                                            plFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
                                            Dim plBounds As SizeF = e.Graphics.MeasureString(plText, InfoFont, New SizeF(pw - 100 - mDescriptionPos, pl - y), plFormat, charsFitted, linesFilled)
                                            If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                                y += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, y), plBounds), Brushes.Gainsboro, 0, pw)
                                            Else
                                                y += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, y), plBounds), Nothing, 0, 0)
                                            End If
                                            e.Graphics.DrawString(plText, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), plBounds), plFormat)
                                            If charsFitted < plText.Length Then
                                                mOrderLinePositionCounter += charsFitted
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            mOrderLinePositionCounter = 0
                                            y += plBounds.Height
                                            ' The 5-unit gap after the internal info is shaded
                                            ' too, so the band of an odd line stays continuous.
                                            If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, pw, 5)
                                            End If
                                            y += 5
                                        End If
                                    Case 6 'Component lines
                                        ' Component lines are drawn in gray italic below their
                                        ' parent. mOrderLinePositionCounter indexes the next
                                        ' sub-line, so the list can continue from there.
                                        If mOrderDocument.PrintComponentLines AndAlso mOrderLines(mCurrentLine).SubOrderLines.Count > 0 Then
                                            Do While mOrderLinePositionCounter < mOrderLines(mCurrentLine).SubOrderLines.Count
                                                Dim subLine As OrderLine = mOrderLines(mCurrentLine).SubOrderLines(mOrderLinePositionCounter)
                                                ' Sub-lines share the parent's raster shading,
                                                ' because the parity comes from mCurrentLine and not
                                                ' from the sub-line index.
                                                If mOrderDocument.Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, pw, ItlFont.GetHeight(e.Graphics))
                                                End If
                                                If mOrderDocument.ShowStandardLocation AndAlso mStandardLocationWidth > 0 Then
                                                    e.Graphics.DrawString(subLine.Article.StandardLocation, ItlFont, Brushes.Gray, New RectangleF(0, y, mStandardLocationWidth, ItlFont.Height), leftAlignEllipsis)
                                                End If
                                                e.Graphics.DrawString(" " & subLine.ArticleNo, ItlFont, Brushes.Gray, New RectangleF(mArticleNoPos, y, mArticleNoWidth, ItlFont.Height), leftAlignEllipsis)
                                                If mExtrafieldWidth > 0 Then
                                                    e.Graphics.DrawString(mExtraField.GetValue(subLine).ToString, ItlFont, Brushes.Gray, New RectangleF(mExtrafieldPos, y, mExtrafieldWidth, ItlFont.Height), leftAlignEllipsis)
                                                End If
                                                e.Graphics.DrawString(subLine.Description, ItlFont, Brushes.Gray, New RectangleF(mDescriptionPos, y, mDescriptionWidth, ItlFont.Height), leftAlignEllipsis)
                                                e.Graphics.DrawString(subLine.Count.ToString("0.###", mCulture), ItlFont, Brushes.Gray, New RectangleF(mCountPos, y, mCountWidth, ItlFont.Height), RightAlign)
                                                e.Graphics.DrawString(subLine.Article.Unit.Name, ItlFont, Brushes.Gray, New RectangleF(mUnitPos, y, mUnitWidth, ItlFont.Height))
                                                y += ItlFont.GetHeight(e.Graphics)
                                                mOrderLinePositionCounter += 1
                                            Loop
                                            mOrderLinePositionCounter = 0
                                        End If
                                End Select
                                mOrderLinePosition += 1
                            Loop
                        End If
                        ' Moving to the next line resets the part index, so every line starts at
                        ' its group-header check.
                        mCurrentLine += 1
                        mOrderLinePosition = 0
                    Loop
                    ' The total-units row is printed only when there is more than one line. Its
                    ' rectangle ends at the right edge of the Count column and reaches 400 units
                    ' left of it, so the right-aligned total sits under the quantities.
                    If mOrderLines.Count > 1 Then
                        If mOrderDocument.HideCommentLines Then
                            Dim unitCount As Decimal = 0
                            For Each ol In mOrderLines
                                ' This condition is the exact opposite of the skip test above, so
                                ' the total counts only the lines that were actually printed.
                                If ol.NetAmount <> 0 OrElse Not ol.Article.HideOnInvoice Then
                                    unitCount += ol.Count
                                End If
                            Next
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NumberOfUnits", mCulture) & ": " & unitCount.ToString("0.###", mCulture), BldFont, Brushes.Black, New RectangleF(mCountPos - 400, y, mCountWidth + 400, BldFont.Height), RightAlign)
                        Else
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NumberOfUnits", mCulture) & ": " & mOrderLines.Sum(Function(o) o.Count).ToString("0.###", mCulture), BldFont, Brushes.Black, New RectangleF(mCountPos - 400, y, mCountWidth + 400, BldFont.Height), RightAlign)
                        End If
                        y += BldFont.Height
                    End If
                Case 3 'Total
                    ' The totals block appears only when prices print and the amount is not
                    ' hidden. Sections 4 to 7 follow either way.
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
                        y += 10
                        Dim vatSpecifications = mOrder.VatSpecification
                        If Not mOrderDocument.PricesWithVat Then
                            If mOrderDocument.SummarizeDiscounts Then
                                ' Nothing for a Decimal is 0, so the sum starts from zero.
                                Dim discountAmount As Decimal = Nothing
                                For Each discountLine In mOrder.OrderLines
                                    If discountLine.Discount <> 0 Then
                                        ' The discount per line is what the line would cost at the
                                        ' undiscounted net price, minus its net amount. For
                                        ' example, 3 × 100 with a net amount of 270 adds 30.
                                        discountAmount += (discountLine.Count * discountLine.NetPrice) - discountLine.NetAmount
                                    End If
                                Next
                                ' The whole block is kept on one page. It reserves six StdFont
                                ' lines (seven with an invoice fee), one more per VAT
                                ' specification, and 5 units. With a fee and two specifications,
                                ' that is nine lines plus 5.
                                If y + StdFont.GetHeight(e.Graphics) * (If(mOrder.InvoiceFeeAmount <> 0, 7, 6) + vatSpecifications.Count) + 5 > pl Then
                                    e.HasMorePages = True
                                    Exit Sub
                                End If
                                If discountAmount <> 0 Then
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_BeforeDiscount", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                    ' The before-discount figure adds the summed discount back
                                    ' onto the net amount, and the discount line shows it negated.
                                    e.Graphics.DrawString((mOrder.NetAmount + discountAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    y += StdFont.GetHeight(e.Graphics)
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                    e.Graphics.DrawString((-discountAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    y += StdFont.GetHeight(e.Graphics)
                                    e.Graphics.DrawLine(Pens.Black, pw - 150, y, pw, y)
                                    y += 5
                                End If
                            Else
                                ' Without summarized discounts the two discount rows are absent,
                                ' so the reserve shrinks by two lines.
                                If y + StdFont.GetHeight(e.Graphics) * (If(mOrder.InvoiceFeeAmount <> 0, 5, 4) + vatSpecifications.Count) + 5 > pl Then
                                    e.HasMorePages = True
                                    Exit Sub
                                End If
                            End If
                            If mOrder.InvoiceFeeAmount <> 0 Then
                                ' SetupPrinting is created only on first need, when an invoice fee
                                ' has to be printed.
                                If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                                e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                If mOrderDocument.EstimateCurrency Then
                                    e.Graphics.DrawString(GetCurrencyValue(mOrder.InvoiceFeeAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                Else
                                    e.Graphics.DrawString(mOrder.InvoiceFeeAmount.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                End If
                                y += StdFont.GetHeight(e.Graphics)
                            End If

                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 200, y, 100, StdFont.Height), RightAlign)
                            If mOrderDocument.EstimateCurrency Then
                                e.Graphics.DrawString(GetCurrencyValue(mOrder.NetAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                            Else
                                e.Graphics.DrawString(mOrder.NetAmount.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                            End If
                            y += StdFont.Height

                            ' With a single VAT specification, its percentage is formatted into
                            ' the VAT label, or a not-deductible label is used. With several
                            ' specifications, a generic VAT label is used and the breakdown
                            ' follows below the total.
                            If vatSpecifications.Count = 1 Then
                                If vatSpecifications(0).VatType = VatType.Vat Then
                                    e.Graphics.DrawString(String.Format(mCulture, My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_VatSPec", mCulture), vatSpecifications(0).Percentage), StdFont, Brushes.Black, New RectangleF(pw - 200, y, 100, StdFont.Height), RightAlign)
                                Else
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 200, y, 100, StdFont.Height), RightAlign)
                                End If
                            Else
                                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 200, y, 100, StdFont.Height), RightAlign)
                            End If

                            If mOrderDocument.EstimateCurrency Then
                                e.Graphics.DrawString(GetCurrencyValue(mOrder.VatAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                            Else
                                e.Graphics.DrawString(mOrder.VatAmount.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                            End If
                            y += StdFont.Height
                        Else
                            ' The VAT-inclusive branch does the same work from gross values, with
                            ' Price and Amount in place of NetPrice and NetAmount.
                            If mOrderDocument.SummarizeDiscounts Then
                                Dim discountAmount As Decimal = Nothing
                                For Each discountLine In mOrder.OrderLines
                                    If discountLine.Discount <> 0 Then
                                        discountAmount += (discountLine.Count * discountLine.Price) - discountLine.Amount
                                    End If
                                Next
                                If y + StdFont.GetHeight(e.Graphics) * (If(mOrder.InvoiceFeeAmount <> 0, 7, 6) + vatSpecifications.Count) + 5 > pl Then
                                    e.HasMorePages = True
                                    Exit Sub
                                End If
                                If discountAmount <> 0 Then
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_BeforeDiscount", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                    e.Graphics.DrawString((mOrder.Amount + discountAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    y += StdFont.GetHeight(e.Graphics)
                                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                    e.Graphics.DrawString((-discountAmount).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    y += StdFont.GetHeight(e.Graphics)
                                    e.Graphics.DrawLine(Pens.Black, pw - 150, y, pw, y)
                                    y += 5
                                End If
                            Else
                                If y + StdFont.GetHeight(e.Graphics) * (If(mOrder.InvoiceFeeAmount <> 0, 5, 4) + vatSpecifications.Count) + 5 > pl Then
                                    e.HasMorePages = True
                                    Exit Sub
                                End If
                            End If
                            If mOrder.InvoiceFeeAmount <> 0 Then
                                If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                                e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                ' The fee is shown with its VAT added: fee × (1 + rate/100). A fee
                                ' of 50 at 25 becomes 62.50.
                                e.Graphics.DrawString((mOrder.InvoiceFeeAmount * (1 + (mOrder.InvoiceFeeVat / 100))).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                y += StdFont.GetHeight(e.Graphics)
                            End If
                        End If

                        ' In estimated currency, the total label names the customer's currency ISO
                        ' code, or the local currency code when the customer has none.
                        If mOrderDocument.EstimateCurrency Then
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture) & " " & If(mOrder.Customer.Currency.ISO <> String.Empty, mOrder.Customer.Currency.ISO, RegionalInfo.LocalCurrencyISO), BldFont, Brushes.Black, New RectangleF(pw - 200, y, 100, StdFont.Height), RightAlign)

                            e.Graphics.DrawString(GetCurrencyValue(mOrder.Amount).ToString("n", mCulture), BldFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)

                        Else
                            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", mCulture), BldFont, Brushes.Black, New RectangleF(pw - 200, y, 100, StdFont.Height), RightAlign)
                            e.Graphics.DrawString(mOrder.Amount.ToString("n", mCulture), BldFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                        End If
                        ' Two lines are advanced, which leaves a blank line between the total and
                        ' the VAT breakdown.
                        y += StdFont.Height * 2

                        ' The per-rate breakdown is listed when there are several VAT
                        ' specifications or when prices include VAT. In those cases the single VAT
                        ' row above does not show a per-rate split.
                        If vatSpecifications.Count > 1 OrElse mOrderDocument.PricesWithVat Then
                            For Each vs In vatSpecifications
                                ' VAT-type entries show the rate and base amount in the label with
                                ' the VAT on the right. Other entries use the not-deductible label
                                ' with their base amount.
                                If vs.VatType = VatType.Vat Then
                                    e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfWhichVat", mCulture), vs.Percentage, vs.Amount), StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                    If mOrderDocument.EstimateCurrency Then
                                        e.Graphics.DrawString(GetCurrencyValue(vs.Vat).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    Else
                                        e.Graphics.DrawString(vs.Vat.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    End If
                                Else
                                    e.Graphics.DrawString(String.Format(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfWhichNotDeductible", mCulture), vs.Amount), StdFont, Brushes.Black, New RectangleF(pw - 400, y, 300, StdFont.Height), RightAlign)
                                    If mOrderDocument.EstimateCurrency Then
                                        e.Graphics.DrawString(GetCurrencyValue(vs.Vat).ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    Else
                                        e.Graphics.DrawString(vs.Vat.ToString("n", mCulture), StdFont, Brushes.Black, New RectangleF(pw - 100, y, 100, StdFont.Height), RightAlign)
                                    End If
                                End If
                                y += StdFont.Height
                            Next
                        End If
                    End If
                Case 4 'Document text at bottom
                    ' The document text is drawn at x = 50 with width pw-100, and it is split
                    ' across pages by the shared character offset.
                    If Not mOrderDocument.DocumentText = String.Empty Then

                        y += 10

                        If y + StdFont.GetHeight(e.Graphics) > pl Then
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        ' Field codes are replaced again on every page. The saved offset assumes
                        ' ReplaceFieldCodes returns the same text each time.
                        Dim drawText As String = ReplaceFieldCodes(mOrderDocument.DocumentText)
                        Dim charsFitted, linesFilled As Integer
                        ' Trimming is turned off so the last fitted line is not shortened or ended
                        ' with an ellipsis.
                        Dim documentFormat As New StringFormat(StringFormatFlags.LineLimit) With {.Trimming = StringTrimming.None}
                        documentFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", StdFont).Width})

                        ' The measurement and drawing both start from the offset already printed.
                        ' charsFitted is counted relative to that substring, which is why it is
                        ' added to the counter.
                        Dim drawBounds As SizeF = e.Graphics.MeasureString(drawText.Substring(mOrderLinePositionCounter), StdFont, New SizeF(pw - 100, pl - y), documentFormat, charsFitted, linesFilled)
                        e.Graphics.DrawString(drawText.Substring(mOrderLinePositionCounter), StdFont, Brushes.Black, New RectangleF(50, y, drawBounds.Width, drawBounds.Height), documentFormat)

                        If charsFitted < drawText.Substring(mOrderLinePositionCounter).Length Then
                            mOrderLinePositionCounter += charsFitted
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        y += drawBounds.Height

                        mOrderLinePositionCounter = 0
                    End If
                Case 5 'Order barcode
                    ' The barcode is placed only if a 10-unit gap, 30 units of bars and one text
                    ' line fit. Otherwise it moves to the next page.
                    If y + 10 + 30 + InfoFont.GetHeight(e.Graphics) > pl Then
                        e.HasMorePages = True
                        Exit Sub
                    End If

                    y += 10
                    Dim picImage As Bitmap
                    ' This branch is for custom printer resolutions whose X value is not a
                    ' multiple of 100. xDpi is the device DPI divided by 100, rounded.
                    If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                        'If modulo <> 0 Code128 will resize to match DPI without distorting it
                        Dim xDpi = CInt(e.Graphics.DpiX / 100)
                        picImage = Code128.GetCode128(CStr(mOrder.ID), 30, xDpi, False, False)
                        picImage.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                        ' The position is scaled by 100/DpiX × xDpi to make up for the rounding.
                        ' At 360 DPI, xDpi is 4, and coordinates are multiplied by about 1.11.
                        e.Graphics.DrawImage(picImage, New PointF(100 / e.Graphics.DpiX * CInt((pw - picImage.Width) / 2) * xDpi, 100 / e.Graphics.DpiY * y * xDpi))
                    Else
                        ' On other resolutions the barcode is drawn unscaled and centered
                        ' horizontally by half the free width.
                        picImage = Code128.GetCode128(CStr(mOrder.ID), 30, 1, False, False)
                        'OK as long as the horizontal resolution is 100 DPI 
                        e.Graphics.DrawImage(picImage, CType(CInt((pw - picImage.Width) / 2), Single), CType(y, Single))
                    End If
                    ' y moves below the bars, less 10 units, before the order ID is printed
                    ' centered beneath them.
                    y += picImage.Height - 10
                    e.Graphics.DrawString(CStr(mOrder.ID), InfoFont, Brushes.Black, New RectangleF(0, y, pw, InfoFont.Height), CenterAlign)
                    y += InfoFont.GetHeight(e.Graphics)
                Case 6
                    If Not mSignature Is Nothing Then
                        ' The signature's size converts pixels and DPI into hundredths of an inch.
                        ' A 300-pixel width at 150 DPI gives 200 units. The image is centered, and
                        ' it moves to the next page if it does not fit.
                        Dim imageSize As New SizeF(100 * mSignature.Width / mSignature.HorizontalResolution, 100 * mSignature.Height / mSignature.VerticalResolution)
                        If y + imageSize.Height > pl Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawImage(mSignature, (pw - imageSize.Width) / 2, y)
                        y += imageSize.Height
                    End If
                Case 7 'Status QR Kode
                    ' When enabled, two fixed centered lines of text are printed, followed by a
                    ' centered QR code linking to the order-status page.
                    If mOrderDocument.StatusQR Then
                        If y + 10 + 30 + InfoFont.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        y += 10
                        e.Graphics.DrawString("Ønsker du å se status ordren?", InfoFont, Brushes.Black, New RectangleF(0, y, pw, InfoFont.Height), CenterAlign)
                        y += InfoFont.GetHeight(e.Graphics)
                        e.Graphics.DrawString("Skann QR koden under med kamera på mobilen :)", InfoFont, Brushes.Black, New RectangleF(0, y, pw, InfoFont.Height), CenterAlign)
                        y += InfoFont.GetHeight(e.Graphics)
                        y += 5
                        ' The status link's code parameter is the licence number, server and
                        ' database name, and order ID, joined by tabs. The combined string is
                        ' encrypted with Encrypting.Encrypt and URL-encoded so it survives in the
                        ' query string.
                        Dim statusUrl = "http://orderstatus.example/OrderStatus.aspx?code=" & HttpUtility.UrlEncode(Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & Database.GetServerAndDbName & vbTab & CStr(mOrder.ID), "ENCRYPTION_KEY_PLACEHOLDER"))

                        Dim qrImage = (New QrCode).Encode(statusUrl, QrCode.ErrorCorrectionLevel.Low, 0)
                        ' Setting 100 DPI makes one QR pixel one page unit, so the image width can
                        ' be used directly for centering and for advancing y.
                        qrImage.SetResolution(100, 100)
                        e.Graphics.DrawImage(qrImage, CType(CInt((pw - qrImage.Width) / 2), Single), y)
                        y += qrImage.Height
                    End If
            End Select
            ' The section index advances only when a section completes. Every early Exit Sub
            ' leaves it unchanged, so the interrupted section is re-entered on the next page.
            mOrderDocPosition += 1
        Loop
    End Sub

#End Region

 End Class
