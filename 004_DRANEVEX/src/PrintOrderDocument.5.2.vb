' Draws one page of an order printout each time the printing system raises its PrintPage callback.
' The page holds a company header, the order and customer details, the order lines in one of two
' column layouts, and then the footer sections: totals, VAT breakdown, document text, signature,
' barcode and status QR code. Progress is kept in fields between calls. mPageCount counts pages,
' mCurrentLine points at the next order line and mDocumentFooterPos at the next footer section.
' When something does not fit, the method sets HasMorePages and returns, and the next call resumes
' at that same item. Column widths and positions are measured on a call where mArticleNoWidth is 0
' and are kept in fields for later pages.
Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class PrintOrderDocument
    Inherits OrderDocument


#Region " Bong_PrintPage "

    Private Sub Bong_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        ' Hvis logo er tilgjengelig for ordremalen, må ordremalens logo prioriteres.
        Dim logo As Image = mSetup.Logo
        ' The order template's logo replaces the setup logo whenever one is set, so a template can
        ' override the company logo.
        If mOrder.OrderTemplate.Logo IsNot Nothing Then logo = mOrder.OrderTemplate.Logo


        ' StringFormatering for tekst som skal sentreres horisontalt
        Dim centeredHorizontallyStringFormat As New StringFormat
        centeredHorizontallyStringFormat.Alignment = StringAlignment.Center
        ' NoWrap keeps each header text on one line; text longer than pwidth is cut at the edge of
        ' its layout rectangle instead of spilling into the next line.
        centeredHorizontallyStringFormat.FormatFlags = StringFormatFlags.NoWrap


        ' StringFormatering for tekst som skal være justert til høyre 
        Dim rightAligned As New StringFormat
        ' StringAlignment.Far puts the text against the right edge of its rectangle; this is used
        ' for counts, prices, amounts and the order number.
        rightAligned.Alignment = StringAlignment.Far
        rightAligned.FormatFlags = 0

        ' String som trimmes med ...
        Dim cutStringFormat As New StringFormat
        ' The extra-field column is limited to 60 units, so its values are cut with an ellipsis
        ' instead of running into the description.
        cutStringFormat.Trimming = StringTrimming.EllipsisCharacter

        ' Y er pos vertikalt på utskriftsområdet der utskrift skal begynne.
        Dim y As Integer = 0

        ' logoheight er opprinnelige høyde på logo
        Dim logoheight As Integer = 80

        ' pheight er sideutskiftsområdets høyde
        ' pwidth er sideutskiftsområdets bredde
        ' lineDistance er linemellomrom i standardskriftstypen
        Dim pheight As Single = e.PageSettings.PrintableArea.Height
        ' PrintableArea is given in hundredths of an inch, so every position and width below is in
        ' those units. For example, a printable width of 280 is 2.8 inches.
        Dim pwidth As Single = e.PageSettings.PrintableArea.Width
        ' Vertical gap added after each complete order line, below its serial numbers and info
        ' texts.
        Dim lineDistance As Single = 5
        ' X offset for the serial-number label, taken from the column layout below; it holds 0
        ' unless the layout is computed during this call.
        Dim horizontalTabFromSerialNo As Single = 0

        ' A zero mArticleNoWidth triggers measuring; once it is set, later pages skip this block
        ' and reuse the positions and widths stored in the fields.
        If mArticleNoWidth = 0 Then
            Dim MinArticleNoWidth As Single = 60
            Dim articleNoSpace As Single = 5
            ' Beregn bredden det skal være til artikkelnummer
            mSerialNoTextWidth = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture), StdFont).Width
            ' The extra field is found by name among the order lines' item properties, ignoring
            ' case; if no property matches, Find returns Nothing and the extra column is left out.
            If mOrderDocument.ExtraField <> String.Empty Then mExtraField = mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.ExtraField, True)

            For Each l As OrderLine In mOrderLines
                ' The tiny margin makes the stored maximum slightly wider than the string that
                ' produced it, so re-measuring that same article number when drawing never counts
                ' as wider.
                Dim w As Single = e.Graphics.MeasureString(l.ArticleNo, LneFont).Width + 0.0001  ' TEMPFIX: For å unngå problem med avrunding av størrelse ved utskrift
                ' Only article numbers no wider than 60 units can widen the column. Wider ones
                ' keep the column narrow and are printed on a row of their own.
                If w <= MinArticleNoWidth AndAlso w > mArticleNoWidth Then mArticleNoWidth = w
                ' Count is measured as it will be shown, with up to three decimals and no trailing
                ' zeros. For example, 2.5 is measured as "2.5" and 3 as "3".
                w = e.Graphics.MeasureString(l.Count.ToString("0.###", mCulture), LneFont).Width
                If w > mCountWidth Then mCountWidth = w
                w = e.Graphics.MeasureString(l.Article.Unit.Name, LneFont).Width
                If w > mUnitWidth Then mUnitWidth = w
            Next

            ' Price width is measured only when prices are printed. A non-zero mPriceWidth later
            ' selects the two-row price layout, so an order with no lines falls back to the
            ' single-row layout.
            If mOrderDocument.PrintPrices Then
                ' Beregne estimert bredde for pris
                For Each l As OrderLine In mOrderLines
                    Dim w As Single = e.Graphics.MeasureString(l.Price.ToString("n", mCulture), LneFont).Width
                    If w > mPriceWidth Then mPriceWidth = w
                Next

                ' Amount and discount widths are measured only when amounts are shown, which
                ' leaves mDiscountWidth at 0 otherwise.
                If mOrderDocument.HideAmount = False Then
                    ' Beregner estimert bredde for beløp og prosent
                    For Each l As OrderLine In mOrderLines
                        Dim w As Single = e.Graphics.MeasureString(l.Amount.ToString("n", mCulture), LneFont).Width
                        If w > mAmountWidth Then mAmountWidth = w
                    Next
                    For Each l As OrderLine In mOrderLines
                        ' Only non-zero discounts are measured, so mDiscountWidth stays 0 when no
                        ' line has a discount and mDiscountPos is then never assigned.
                        If l.Discount <> 0 Then
                            ' The discount is negated for display, and the quoted '%' is a literal
                            ' character rather than the percent specifier that would multiply by
                            ' 100. For example, a discount of -12.5 is measured as "12.5%".
                            Dim w As Single = e.Graphics.MeasureString((-l.Discount).ToString("0.##'%'", mCulture), LneFont).Width
                            If w > mDiscountWidth Then mDiscountWidth = w
                        End If
                    Next
                End If
            End If

            ' Beregner estimert bredde for ekstrafelt
            If mExtraField IsNot Nothing Then
                For Each l As OrderLine In mOrderLines
                    ' Reads the extra field's value from each order line through the property
                    ' descriptor and measures its text, to find the widest value.
                    Dim w As Single = e.Graphics.MeasureString(mExtraField.GetValue(l).ToString, LneFont).Width
                    If w > mExtrafieldWidth Then mExtrafieldWidth = w
                Next
            End If

            ' Beregn posisjoner og estimer bredde for deler av tablen i bongen
            Dim pos As Single = 0
            ' Price layout puts the article number, extra field and description on the first row,
            ' and count, unit, price, discount and amount on a second row. For example, with
            ' article width 40, count 20, unit 15 and price 50: article at 0, count and
            ' description at 45, unit at 70, price at 90, discount at 145.
            If mPriceWidth > 0 Then
                ' Nullstill in-variablene utifra bongformatet som brukes, det er 2 forskjellige former. 
                ' Det er valgt ut av styringsparameteret om pris og rabatt skal vises

                mArticleNoPos = pos
                ' An article width of 0 means no article number measured 60 units or less; the
                ' description then starts at the left edge.
                If mArticleNoWidth > 0 Then
                    pos += mArticleNoWidth + articleNoSpace
                End If

                mCountPos = pos
                ' In the price layout, serial numbers line up with the count column.
                horizontalTabFromSerialNo = pos

                If mExtraField IsNot Nothing Then
                    ' Caps the extra column at 60 units; longer values are trimmed with an
                    ' ellipsis when drawn.
                    If mExtrafieldWidth > 60 Then mExtrafieldWidth = 60
                    mExtrafieldPos = pos
                    pos += mExtrafieldWidth + articleNoSpace
                End If

                ' The description shares its x with the count column because count moves to the
                ' second row in this layout.
                mDescriptionPos = pos

                ' pos restarts from the count column, so the second-row columns lie under the
                ' description horizontally rather than after it.
                pos = mCountPos + mCountWidth + articleNoSpace
                If mUnitWidth > 0 Then
                    mUnitPos = pos
                    pos += mUnitWidth + articleNoSpace
                End If

                ' The price column follows the count and unit, each separated by the 5-unit
                ' articleNoSpace gap.
                mPricePos = pos
                pos += mPriceWidth + articleNoSpace

                ' The discount column gets a position only when some line has a non-zero discount.
                If mDiscountWidth > 0 Then
                    mDiscountPos = pos
                End If
            Else
                ' Single-row layout without prices runs left to right: count, unit, then the
                ' shared start of article number and description, with the extra field in between
                ' when present.
                mCountPos = pos
                pos += mCountWidth + articleNoSpace
                If mUnitWidth > 0 Then
                    mUnitPos = pos
                    pos += mUnitWidth + articleNoSpace
                End If
                ' The article number takes the x where the description would start; it is drawn on
                ' the row below the description, so it does not add to pos.
                mArticleNoPos = pos

                ' Without prices, serial numbers line up with the article-number column.
                horizontalTabFromSerialNo = pos

                If mExtraField IsNot Nothing Then
                    ' Same 60-unit cap as in the price layout.
                    If mExtrafieldWidth > 60 Then mExtrafieldWidth = 60
                    mExtrafieldPos = pos
                    pos += mExtrafieldWidth + articleNoSpace
                End If

                ' The description follows the extra field, or starts at the article-number x when
                ' there is no extra field.
                mDescriptionPos = pos
            End If

        End If

        ' Øk antall sider for bongen
        mPageCount += 1

        ' The logo is scaled to 80 units high with its aspect ratio kept. If that would be wider
        ' than the page, it is fitted to the page width instead.
        If logo IsNot Nothing Then
            ' Tegne logo
            Dim width As Integer = logoheight * logo.Width / logo.Height
            ' If pwidth is 150, width drops to 150 and the height becomes 150×200/400 = 75.
            If width > pwidth Then
                width = pwidth
                logoheight = width * logo.Height / logo.Width
            End If
            ' Centers the logo horizontally. With pwidth 150 and width 150, x is 0.
            Dim x As Integer = pwidth / 2 - width / 2
            e.Graphics.DrawImage(logo, New RectangleF(x, y, width, logoheight))
            ' Later content starts under the logo, using the possibly reduced height.
            y += logoheight
        End If

        ' Skrive firmanavn.
        e.Graphics.DrawString(mSetup.Name,
                                        StdFont,
                                        Brushes.Black, New RectangleF(0, y, pwidth, StdFont.GetHeight(e.Graphics)), centeredHorizontallyStringFormat)
        ' Each centered header line moves y down by one StdFont line height for the page's
        ' Graphics.
        y += StdFont.GetHeight(e.Graphics)

        ' Skrive firmanavn. 2
        If mSetup.Name2 <> String.Empty Then
            ' The second company name is printed, and takes space, only when it is non-empty.
            e.Graphics.DrawString(mSetup.Name2,
                                            StdFont,
                                            Brushes.Black, New RectangleF(0, y, pwidth, StdFont.GetHeight(e.Graphics)), centeredHorizontallyStringFormat)
            y += StdFont.GetHeight(e.Graphics)
        End If

        ' Skrive addresse
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity,
                                        StdFont, Brushes.Black, New RectangleF(0, y, pwidth, StdFont.GetHeight(e.Graphics)), centeredHorizontallyStringFormat)

        ' The address line is always printed, even when its parts are empty.
        y += StdFont.GetHeight(e.Graphics)

        ' Phone and fax are combined into one line. Phone "123" and fax "456" give "Tlf: 123 Faks:
        ' 456", fax alone gives "Faks: 456", and when both are empty the line is skipped and y is
        ' not advanced.
        Dim phoneAndTelefaxPrint As String = String.Empty
        If mSetup.Telephone <> String.Empty Then phoneAndTelefaxPrint = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If phoneAndTelefaxPrint <> String.Empty Then
                phoneAndTelefaxPrint &= " Faks: " & mSetup.Telefax
            Else
                phoneAndTelefaxPrint = "Faks: " & mSetup.Telefax
            End If
        End If
        If phoneAndTelefaxPrint <> String.Empty Then
            e.Graphics.DrawString(phoneAndTelefaxPrint,
                                            StdFont, Brushes.Black, New RectangleF(0, y, pwidth, StdFont.GetHeight(e.Graphics)), centeredHorizontallyStringFormat)

            y += StdFont.GetHeight(e.Graphics)
        End If

        ' Skrive orgnr
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo,
                                        StdFont, Brushes.Black, New RectangleF(0, y, pwidth, StdFont.GetHeight(e.Graphics)), centeredHorizontallyStringFormat)
        ' Moves below the organisation number line.
        y += StdFont.Height

        ' Skrive dokumentnavn
        If mOrderDocument.Name <> String.Empty Then
            ' A 5-unit gap sets the document name, drawn in the large font, apart from the company
            ' block.
            y += 5
            e.Graphics.DrawString(mOrderDocument.Name, LrgFont, Brushes.Black, New RectangleF(0, y, pwidth, LrgFont.GetHeight(e.Graphics)), centeredHorizontallyStringFormat)

            y += LrgFont.GetHeight(e.Graphics)
        End If

        ' Horizontal rule across the full width under the header, followed by a 1-unit gap.
        e.Graphics.DrawLine(Pens.Black, 0, y, pwidth, y)
        y += 1

        ' Skrive dato og ordrenr
        If mPageCount = 1 Then
            ' The full order header appears only on the first page: date and time on the left, and
            ' the order number on the right on the same line.
            e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"),
                                            StdFont, Brushes.Black, 0, y)


            ' The order number is right-aligned in a box running from x 150 to the right edge, so
            ' it shares the date's line.
            e.Graphics.DrawString("O.nr: " & mOrder.ID,
                                            StdFont, Brushes.Black, New RectangleF(150, y, pwidth - 150, StdFont.GetHeight(e.Graphics)), rightAligned)


            ' The following detail rows have a label at x 0 and a value at x 80.
            y += StdFont.GetHeight(e.Graphics)

            Dim deliveryAddress As String = String.Empty
            Dim deliveryHead As String = String.Empty
            ' With DeliveryAsMainAddress and a non-blank delivery name, the delivery address
            ' becomes the main block. The customer's name, address and phones are then combined
            ' into one string and shown later under "Faktureres:".
            If mOrderDocument.DeliveryAsMainAddress AndAlso mOrder.DeliveryName.Trim <> String.Empty Then
                deliveryHead = "Faktureres:"
                deliveryAddress = DivideBy(", ",
                                                  mOrder.Customer.Name,
                                                  mOrder.Customer.MailingAddress,
                                                  mOrder.Customer.MailingAddress2,
                                                  DivideBy(" ",
                                                     mOrder.Customer.MailingZip,
                                                     mOrder.Customer.MailingCity),
                                                  Prefix("Tlf: ", DivideBy(", ", mOrder.Customer.Telephone, mOrder.Customer.Phone)))
                ' The main delivery block prints the name, then only the address lines that are
                ' non-empty, each taking one line.
                e.Graphics.DrawString("Leveres:", StdFont, Brushes.Black, 0, y)
                e.Graphics.DrawString(mOrder.DeliveryName, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)

                If mOrder.DeliveryAddress1 <> String.Empty Then
                    e.Graphics.DrawString(mOrder.DeliveryAddress1, StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                End If

                If mOrder.DeliveryAddress2 <> String.Empty Then
                    e.Graphics.DrawString(mOrder.DeliveryAddress2, StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                End If

                ' The postal line is printed when either zip or city is present.
                If mOrder.DeliveryZip <> String.Empty OrElse mOrder.DeliveryCity <> String.Empty Then
                    e.Graphics.DrawString(mOrder.DeliveryZip & " " & mOrder.DeliveryCity, StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                End If
            Else
                ' Otherwise the customer is the main block, and a delivery address, when a
                ' delivery name exists, is combined into one string and shown later under
                ' "Leveres:".
                If mOrder.DeliveryName <> String.Empty Then
                    deliveryHead = "Leveres:"
                    deliveryAddress = DivideBy(", ", mOrder.DeliveryName, mOrder.DeliveryAddress1, mOrder.DeliveryAddress2, DivideBy(" ", mOrder.DeliveryZip, mOrder.DeliveryCity), Prefix("Tlf: ", mOrder.DeliveryPhone))
                End If

                ' Customer name, then the mailing address, the postal line and the phones, each
                ' printed only when present.
                e.Graphics.DrawString("Kunde:", StdFont, Brushes.Black, 0, y)
                e.Graphics.DrawString(mOrder.Customer.Name, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)

                If mOrder.Customer.MailingAddress <> String.Empty Then
                    e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                End If

                If mOrder.Customer.MailingZip <> String.Empty OrElse mOrder.Customer.MailingCity <> String.Empty Then
                    e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                End If
                ' Telephone values are trimmed before testing and printing, so whitespace-only
                ' entries do not produce a "Tlf:" line.
                If mOrder.Customer.Telephone.Trim <> String.Empty OrElse mOrder.Customer.Phone.Trim <> String.Empty Then
                    e.Graphics.DrawString("Tlf: " & DivideByComma(mOrder.Customer.Telephone.Trim, mOrder.Customer.Phone.Trim), StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                End If
            End If

            ' The seller row is always printed; the rows that follow are optional and take space
            ' only when drawn.
            e.Graphics.DrawString("Selger:", StdFont, Brushes.Black, 0, y)
            e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black, 80, y)
            y += StdFont.GetHeight(e.Graphics)

            ' Merket
            If mOrder.Reference <> String.Empty Then
                e.Graphics.DrawString("Merket:", StdFont, Brushes.Black, 0, y)
                e.Graphics.DrawString(mOrder.Reference, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)
            End If

            ' Deres ref
            If mOrder.YourRef <> String.Empty Then
                e.Graphics.DrawString("Deres ref:", StdFont, Brushes.Black, 0, y)
                e.Graphics.DrawString(mOrder.YourRef, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)
            End If

            ' Avdeling
            If mOrder.Department.ID > 0 Then
                e.Graphics.DrawString("Avdeling", StdFont, Brushes.Black, 0, y)
                e.Graphics.DrawString(mOrder.Department.Name, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)
            End If

            ' Prosjekt
            If mOrder.Project.ID > 0 Then
                ' The project number and name take two lines; PrintExtraProjectInfo adds both
                ' description lines, even if they are empty.
                e.Graphics.DrawString("Prosjekt", StdFont, Brushes.Black, 0, y)
                e.Graphics.DrawString(mOrder.Project.ProjectNo, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)
                e.Graphics.DrawString(mOrder.Project.Name, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)

                If mOrderDocument.PrintExtraProjectInfo Then
                    e.Graphics.DrawString(mOrder.Project.Description, StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                    e.Graphics.DrawString(mOrder.Project.Description2, StdFont, Brushes.Black, 80, y)
                    y += StdFont.GetHeight(e.Graphics)
                End If
            End If


            ' Kunde

            e.Graphics.DrawString("Kundenr:", StdFont, Brushes.Black, 0, y)
            ' The customer number is always printed.
            e.Graphics.DrawString(mOrder.Customer.CustomerNo, StdFont, Brushes.Black, 80, y)
            y += StdFont.GetHeight(e.Graphics)

            ' Leveringsdato
            If mOrder.DeliveryDate IsNot Nothing Then
                e.Graphics.DrawString("Lev.dato:", StdFont, Brushes.Black, 0, y)
                ' The delivery date uses the format returned by CustomFormats for this order
                ' field, with "d" passed as the third argument, and is formatted with mCulture.
                e.Graphics.DrawString(mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture), StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)
            End If

            ' Leveringsmåte
            If mOrder.ShippingMethod.ID > 0 Then
                e.Graphics.DrawString("Lev.måte:", StdFont, Brushes.Black, 0, y)
                e.Graphics.DrawString(mOrder.ShippingMethod.Name, StdFont, Brushes.Black, 80, y)
                y += StdFont.GetHeight(e.Graphics)
            End If

            ' Lever/fakturer til
            If deliveryAddress <> String.Empty Then
                ' The combined billing or delivery address is wrapped to the width left of x 80. y
                ' moves down by its measured height, so a wrapped address pushes everything below
                ' it down.
                e.Graphics.DrawString(deliveryHead, StdFont, Brushes.Black, 0, y)
                Dim s As SizeF = e.Graphics.MeasureString(deliveryAddress, StdFont, CInt(pwidth - 80))
                e.Graphics.DrawString(deliveryAddress,
                                                StdFont, Brushes.Black, New RectangleF(80, y, s.Width, s.Height))
                y += s.Height
            End If
        Else
            ' Later pages get only a page number and the order number, so more room is left for
            ' lines.
            e.Graphics.DrawString("Side: " & mPageCount,
                                            StdFont, Brushes.Black, 0, y)


            e.Graphics.DrawString("O.nr: " & mOrder.ID,
                                            StdFont, Brushes.Black, New RectangleF(150, y, pwidth - 150, StdFont.GetHeight(e.Graphics)), rightAligned)

            y += StdFont.GetHeight(e.Graphics)
        End If

        ' Rule under the header block, followed by a 5-unit gap.
        e.Graphics.DrawLine(Pens.Black, 0, y, pwidth, y)
        y += 5

        ' Ordreinfo
        If mOrderDocument.PrintOrderInfo AndAlso mPageCount = 1 AndAlso mOrder.Info <> String.Empty Then
            ' The order info is printed only on the first page. It is wrapped to pwidth - 60 and
            ' drawn from x 30, which leaves a 30-unit margin on each side.
            Dim s As SizeF = e.Graphics.MeasureString(mOrder.Info, StdFont, CInt(pwidth - 60))
            e.Graphics.DrawString(mOrder.Info, StdFont, Brushes.Black, New RectangleF(New PointF(30, y), s))
            y += s.Height
            y += 5
        End If

        ' Print order PLInfo
        If mOrderDocument.PrintPlInfo AndAlso mPageCount = 1 AndAlso mOrder.PLInfo <> String.Empty Then
            Dim s As SizeF = e.Graphics.MeasureString(mOrder.PLInfo, StdFont, CInt(pwidth - 60))
            ' y first grows by whatever DrawDescriptionBox returns for the "Intern kommentar" box,
            ' so the PLInfo text is drawn below that box.
            y += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(30, y), s), Nothing, 0, 0)
            e.Graphics.DrawString(mOrder.PLInfo, StdFont, Brushes.Black, New RectangleF(New PointF(30, y), s))
            y += s.Height
            y += 5
        End If

        ' Skrive linjene
        Do While mCurrentLine < mOrderLines.Count
            ' A line is skipped when comment lines are hidden, its article is marked HideOnInvoice
            ' and its net amount is 0. The jump only advances the line index.
            If mOrderDocument.HideCommentLines AndAlso mOrderLines(mCurrentLine).Article.HideOnInvoice AndAlso mOrderLines(mCurrentLine).NetAmount = 0 Then GoTo NextRow

            ' Estimer høyden på info, PLInfo og beskrivelse
            Dim orderInfoSize As SizeF
            If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
                ' The line info is measured at the same width and x margin it is drawn with below,
                ' so the estimate matches the drawing.
                orderInfoSize = e.Graphics.MeasureString(mOrderLines(mCurrentLine).Info, InfoFont, CInt(pwidth - 60))
            Else
                orderInfoSize = New SizeF(0, 0)
            End If
            Dim orderPlInfoSize As SizeF
            If mOrderLines(mCurrentLine).PLInfo <> String.Empty AndAlso mOrderDocument.PrintPlInfo Then
                orderPlInfoSize = e.Graphics.MeasureString(mOrderLines(mCurrentLine).PLInfo, InfoFont, CInt(pwidth - 60))
            Else
                orderPlInfoSize = New SizeF(0, 0)
            End If
            ' The description wraps to the space from its column to the right edge. Its measured
            ' height decides how far the second row or the next line moves down.
            Dim descriptionSize As SizeF = e.Graphics.MeasureString(mOrderLines(mCurrentLine).Description, LneFont, CInt(pwidth - mDescriptionPos))

            ' The page-break test adds one line row, the description, one line per serial number
            ' and the two info blocks. For example, y 900, line height 12, description 24, two
            ' serials 24 and no info gives 960; with pheight 950 the page breaks.
            If y + LneFont.GetHeight(e.Graphics) + descriptionSize.Height + mOrderLines(mCurrentLine).SerialNumbers.Count * LneFont.GetHeight(e.Graphics) + orderInfoSize.Height + orderPlInfoSize.Height > pheight Then
                ' mCurrentLine is not advanced, so the next page starts with this same line.
                e.HasMorePages = True
                Return
            End If

            ' First row of the price layout: the article number at its column.
            If mPriceWidth > 0 Then
                ' Velger den utskriftstypen med kolonnene som brukes, det er 2 forskjellige former.
                ' Det er valgt ut at om pris og rabatt som skal printes

                ' ArtikkelNummer
                Dim articleNoSize As SizeF = e.Graphics.MeasureString(mOrderLines(mCurrentLine).ArticleNo, LneFont)
                ' An article number wider than the column (over 60 units when measured) gets its
                ' own row, and the description starts one line lower.
                If articleNoSize.Width > mArticleNoWidth Then
                    e.Graphics.DrawString(mOrderLines(mCurrentLine).ArticleNo, LneFont, Brushes.Black, mArticleNoPos, y)

                    y += LneFont.GetHeight(e.Graphics)
                Else
                    e.Graphics.DrawString(mOrderLines(mCurrentLine).ArticleNo, LneFont, Brushes.Black, mArticleNoPos, y)
                End If

            Else
                ' Antall
                e.Graphics.DrawString(mOrderLines(mCurrentLine).Count.ToString("0.###"),
                                                LneFont, Brushes.Black, New RectangleF(mCountPos, y, mCountWidth, LneFont.GetHeight(e.Graphics)), rightAligned)

                ' Enhet
                If mUnitWidth > 0 Then e.Graphics.DrawString(mOrderLines(mCurrentLine).Article.Unit.Name, LneFont, Brushes.Black, mUnitPos, y)
            End If


            ' Extrafelt
            If mExtraField IsNot Nothing Then e.Graphics.DrawString(CStr(mExtraField.GetValue(mOrderLines(mCurrentLine))), LneFont, Brushes.Black, New RectangleF(mExtrafieldPos, y, mExtrafieldWidth, LneFont.GetHeight(e.Graphics)), cutStringFormat)

            ' Skrive beskrivelse
            e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, LneFont, Brushes.Black, New RectangleF(New Point(mDescriptionPos, y), descriptionSize))

            ' After the description, y sits below its wrapped height, which is where the second
            ' row of the price layout, or the article number without prices, is drawn.
            y += descriptionSize.Height


            ' Second row of the price layout: the count right-aligned in its column, then the
            ' unit.
            If mPriceWidth > 0 Then
                ' Antall
                e.Graphics.DrawString(mOrderLines(mCurrentLine).Count.ToString("0.###"), LneFont, Brushes.Black, New RectangleF(mCountPos, y, mCountWidth, LneFont.GetHeight(e.Graphics)), rightAligned)

                ' Enhet
                If mUnitWidth > 0 Then e.Graphics.DrawString(mOrderLines(mCurrentLine).Article.Unit.Name, LneFont, Brushes.Black, mUnitPos, y)
            Else
                ' ArtikkelNummer
                e.Graphics.DrawString(mOrderLines(mCurrentLine).ArticleNo, LneFont, Brushes.Black, mArticleNoPos, y)
            End If


            ' PricesWithVat chooses between the gross and the net price and amount. The amount
            ' always sits in a fixed 70-unit column at the right edge.
            If mOrderDocument.PrintPrices Then
                ' Skrive pris
                If mOrderDocument.PricesWithVat = True Then
                    e.Graphics.DrawString(mOrderLines(mCurrentLine).Price.ToString("n"),
                                                    LneFont, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, LneFont.Height), rightAligned)
                Else
                    e.Graphics.DrawString(mOrderLines(mCurrentLine).NetPrice.ToString("n"),
                                                    LneFont, Brushes.Black, New RectangleF(mPricePos, y, mPriceWidth, LneFont.Height), rightAligned)
                End If

                If mOrderDocument.HideAmount = False Then
                    ' Skrive rabatt
                    If mOrderLines(mCurrentLine).Discount <> 0 Then
                        ' Negated and shown with a literal percent sign. For example, -10 prints
                        ' "10%"; with the "#" placeholder a value below 1, such as -0.5, prints
                        ' without a leading zero.
                        e.Graphics.DrawString((mOrderLines(mCurrentLine).Discount * -1).ToString("#.##'%'"),
                                                        LneFont, Brushes.Black, mDiscountPos, y)
                    End If


                    If mOrderDocument.PricesWithVat = True Then
                        e.Graphics.DrawString(mOrderLines(mCurrentLine).Amount.ToString("n"),
                                                        LneFont, Brushes.Black, New RectangleF(pwidth - 70, y, 70, LneFont.Height), rightAligned)
                    Else
                        e.Graphics.DrawString(mOrderLines(mCurrentLine).NetAmount.ToString("n"),
                                                        LneFont, Brushes.Black, New RectangleF(pwidth - 70, y, 70, LneFont.Height), rightAligned)
                    End If

                End If
            End If

            ' Advances past the count/price row, or past the article-number row in the single-row
            ' layout.
            y += LneFont.GetHeight(e.Graphics)

            ' The label sits on the same y as the first serial number. Each serial number is drawn
            ' after the label's measured width and takes one line.
            If mOrderLines(mCurrentLine).SerialNumbers.Count > 0 Then 'skriv serial number label
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture),
                                      InfoFont, Brushes.Black, horizontalTabFromSerialNo, y)
            End If

            For Each line In mOrderLines(mCurrentLine).SerialNumbers
                e.Graphics.DrawString(line.lv, LneFont, Brushes.Black, horizontalTabFromSerialNo + mSerialNoTextWidth, y)
                y += LneFont.GetHeight(e.Graphics)
            Next

            ' The line info is drawn at x 30 with the size measured for the page-break check, then
            ' y moves past it.
            If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
                e.Graphics.DrawString(mOrderLines(mCurrentLine).Info, InfoFont, Brushes.Black, New RectangleF(New PointF(30, y), orderInfoSize))
                y += orderInfoSize.Height
            End If

            ' Print order PLInfo
            If mOrderLines(mCurrentLine).PLInfo <> String.Empty AndAlso mOrderDocument.PrintPlInfo Then
                ' Same boxed "Intern kommentar" treatment as the order-level PLInfo, using the
                ' size measured earlier.
                y += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(30, y), orderPlInfoSize), Nothing, 0, 0)
                e.Graphics.DrawString(mOrderLines(mCurrentLine).PLInfo, InfoFont, Brushes.Black, New RectangleF(New PointF(30, y), orderPlInfoSize))
                y += orderPlInfoSize.Height
            End If

            ' The gap between order lines is added only for printed lines; skipped lines jump past
            ' it.
            y += lineDistance

NextRow:
            ' The index is kept in a field, so on the next page the loop resumes after the last
            ' line printed.
            mCurrentLine += 1
        Loop

        ' Footer sections 1 to 9 run in order. mDocumentFooterPos is advanced only after a section
        ' finishes, so a section that does not fit returns with HasMorePages and is retried in
        ' full on the next page. By then mCurrentLine already equals the line count, so the line
        ' loop is skipped.
        While mDocumentFooterPos < 10
            Select Case mDocumentFooterPos
                Case 1
                    ' Skriv antall enheter.
                    If mOrderLines.Count > 1 Then
                        ' The total count is printed only when the order has more than one line; a
                        ' single-line order just gets the 10-unit gap.
                        If y + BldFont.GetHeight(e.Graphics) > pheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        ' Sums the counts of all order lines, including lines skipped above. For
                        ' example, counts 2, 1.5 and 3 print "Antall enheter: 6.5".
                        e.Graphics.DrawString("Antall enheter: " & mOrderLines.Sum(Function(o) o.Count).ToString("0.###", mCulture),
                                                    BldFont, Brushes.Black, New RectangleF(0, y, pwidth, BldFont.Height))
                        y += BldFont.Height + 10
                    Else
                        y += 10
                    End If

                Case 2
                    ' Skrive sum og fraktsum
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then

                        ' Gå til neste hvis det ikke er med Print prices
                        ' Gå til neste hvis HideAmount = true

                        If mOrderDocument.PricesWithVat = False Then
                            ' Without VAT, room is needed for the Sum line plus one more line when
                            ' there is an invoice fee. For example, a fee of 50 requires two
                            ' StdFont lines.
                            If y + StdFont.GetHeight(e.Graphics) * (1 + CInt(If(0 = mOrder.InvoiceFeeAmount, 0, 1))) > pheight Then
                                e.HasMorePages = True
                                Return
                            End If

                            If mOrder.InvoiceFeeAmount <> 0 Then
                                ' The setup holding the fee label is created on first use and kept
                                ' in the field for later sections and pages.
                                If mSetupPrinting Is Nothing Then
                                    mSetupPrinting = New SetupPrinting
                                End If
                                e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName,
                                                            StdFont, Brushes.Black, New RectangleF(0, y, pwidth - 100, StdFont.Height), rightAligned)
                                e.Graphics.DrawString(mOrder.InvoiceFeeAmount.ToString("n"),
                                                            StdFont, Brushes.Black, New RectangleF(pwidth - 100, y, 100, StdFont.Height), rightAligned)
                                y += StdFont.GetHeight(e.Graphics)
                            End If

                            ' Sum
                            e.Graphics.DrawString("Sum",
                                                        StdFont, Brushes.Black, New RectangleF(pwidth - 200, y, 100, StdFont.Height), rightAligned)
                            ' With net prices, the net invoice fee line comes first, then the net
                            ' Sum. VAT and the total follow in sections 3 and 4.
                            e.Graphics.DrawString(mOrder.NetAmount.ToString("n"),
                                                        StdFont, Brushes.Black, New RectangleF(pwidth - 100, y, 100, StdFont.Height), rightAligned)

                            y += StdFont.GetHeight(e.Graphics)
                        Else
                            ' Legge faktureringsgebyret inn i totalpris iforhold til MVA
                            If mOrder.InvoiceFeeAmount <> 0 Then
                                If y + StdFont.GetHeight(e.Graphics) > pheight Then
                                    e.HasMorePages = True
                                    Return
                                End If
                                If mSetupPrinting Is Nothing Then
                                    mSetupPrinting = New SetupPrinting
                                End If
                                e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName,
                                                            StdFont, Brushes.Black, New RectangleF(0, y, pwidth - 100, StdFont.Height), rightAligned)
                                ' With VAT-inclusive prices, only the invoice fee line is printed,
                                ' grossed up by its VAT rate. For example, a fee of 50 at 25%
                                ' prints 62.50. No Sum line is printed in this case.
                                e.Graphics.DrawString((mOrder.InvoiceFeeAmount * (1 + mOrder.InvoiceFeeVat / 100)).ToString("n"),
                                                            StdFont, Brushes.Black, New RectangleF(pwidth - 100, y, 100, StdFont.Height), rightAligned)
                                y += StdFont.GetHeight(e.Graphics)
                            End If
                        End If
                    End If

                Case 3
                    ' Skrive MVA
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount AndAlso Not mOrderDocument.PricesWithVat Then
                        If y + StdFont.GetHeight(e.Graphics) > pheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        ' mva
                        e.Graphics.DrawString("mva",
                                                    StdFont, Brushes.Black, New RectangleF(pwidth - 200, y, 100, StdFont.Height), rightAligned)
                        e.Graphics.DrawString(mOrder.VatAmount.ToString("n"),
                                                    StdFont, Brushes.Black, New RectangleF(pwidth - 100, y, 100, StdFont.Height), rightAligned)
                        y += StdFont.GetHeight(e.Graphics)
                    End If

                Case 4
                    ' Skrive total
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
                        If y + StdFont.GetHeight(e.Graphics) > pheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        ' "Totalt" and the amount are drawn in bold, but the space check and the
                        ' row height use StdFont.
                        e.Graphics.DrawString("Totalt",
                                                    BldFont, Brushes.Black, New RectangleF(pwidth - 200, y, 100, StdFont.Height), rightAligned)
                        e.Graphics.DrawString(mOrder.Amount.ToString("n"),
                                                    BldFont, Brushes.Black, New RectangleF(pwidth - 100, y, 100, StdFont.Height), rightAligned)

                        y += StdFont.GetHeight(e.Graphics) + 10
                    End If

                Case 5
                    ' Skrive ut MVA spesifikasjon
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
                        ' The whole VAT breakdown must fit on the page, one line per
                        ' specification; otherwise the page breaks before any of it is drawn.
                        Dim vatSpecs As List(Of VatSpecification) = mOrder.VatSpecification

                        If y + vatSpecs.Count * StdFont.GetHeight(e.Graphics) > pheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        For Each s As VatSpecification In vatSpecs
                            ' VAT-type entries show the rate and the base amount; other entries
                            ' are labelled as non-deductible. Both print their Vat value in the
                            ' right-hand 100-unit column.
                            If s.VatType = VatType.VAT Then
                                ' Herav 25,0% mva (120,00)           40,00
                                e.Graphics.DrawString("Herav " & s.Percentage.ToString("0.#") & "% mva (" & s.Amount.ToString("n") & ")", StdFont, Brushes.Black, New RectangleF(pwidth - 400, y, 300, StdFont.Height), rightAligned)
                                e.Graphics.DrawString(s.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(pwidth - 100, y, 100, StdFont.Height), rightAligned)
                            Else
                                e.Graphics.DrawString("Herav ikke fradragsberretiget (" & s.Amount.ToString("n") & ")", StdFont, Brushes.Black, New RectangleF(pwidth - 400, y, 300, StdFont.Height), rightAligned)
                                e.Graphics.DrawString(s.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(pwidth - 100, y, 100, StdFont.Height), rightAligned)
                            End If

                            y += StdFont.GetHeight(e.Graphics)
                        Next

                        ' Vise tommelinje
                        y += 10
                    End If

                Case 6
                    ' Print DocumentText
                    If mOrderDocument.DocumentText <> String.Empty Then
                        ' Field codes in the document text are replaced before measuring, so the
                        ' measured height matches the text that is drawn.
                        Dim documentText As String = ReplaceFieldCodes(mOrderDocument.DocumentText)
                        Dim durSize As SizeF = e.Graphics.MeasureString(documentText, StdFont, CInt(pwidth))

                        If y + durSize.Height > pheight Then
                            e.HasMorePages = True
                            Return
                        End If
                        e.Graphics.DrawString(documentText, StdFont, Brushes.Black, New RectangleF(New PointF(0, y), durSize))
                        y += durSize.Height
                    End If

                Case 7
                    If mSignature IsNot Nothing Then
                        ' Converts the signature from pixels to hundredths of an inch using its
                        ' own resolution. For example, 300 pixels at 300 dpi is 100 units, which
                        ' is one inch.
                        Dim signatureSize As New SizeF(100 * mSignature.Width / mSignature.HorizontalResolution, 100 * mSignature.Height / mSignature.VerticalResolution)
                        If y + signatureSize.Height > pheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        ' The signature is centered horizontally at its natural size.
                        e.Graphics.DrawImage(mSignature, (pwidth - signatureSize.Width) / 2, y)
                        y += signatureSize.Height
                    End If

                Case 8
                    ' The barcode section needs 35 units of room.
                    If y + 35 > pheight Then
                        e.HasMorePages = True
                        Return
                    End If

                    y += 5

                    ' For a custom printer resolution whose X is not a multiple of 100, the
                    ' barcode is generated at an integer scale of DpiX/100 and pinned to the
                    ' device resolution. For example, DpiX 203 gives xdpi 2.
                    If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                        Dim xdpi As Integer = CInt(e.Graphics.DpiX / 100)

                        Dim barcode As Bitmap = PELLANOR.Code128.GetCode128(mOrder.ID, 30, xdpi, False, False)

                        ' Giving the bitmap the device resolution makes each barcode pixel map to
                        ' one printer dot when drawn.
                        barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)

                        'Printer strekkoden
                        e.Graphics.DrawImage(barcode, New PointF(100 / e.Graphics.DpiX * ((pwidth - barcode.Width * 100 / e.Graphics.DpiX) / 2) * xdpi, 100 / e.Graphics.DpiY * y * xdpi))
                    Else
                        ' In the default case the barcode is generated at scale 1 and centered
                        ' using its pixel width as page units.
                        Dim barcode As Bitmap = PELLANOR.Code128.GetCode128(mOrder.ID, 30, 1, False, False)
                        e.Graphics.DrawImage(barcode, (pwidth - barcode.Width) / 2, y)
                    End If

                    ' Moves past the barcode area before the QR section.
                    y += CInt(35)

                Case 9
                    If mOrderDocument.StatusQR Then
                        'Skrive QR-kode for OrderStatus
                        If y + 10 + 30 + InfoFont.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                            e.HasMorePages = True
                            Return
                        End If
                        y += 10

                        e.Graphics.DrawString("Ønsker du å se status ordren?",
                                    InfoFont, Brushes.Black, New RectangleF(0, y, pwidth, InfoFont.Height), centeredHorizontallyStringFormat)
                        y += InfoFont.GetHeight(e.Graphics)
                        e.Graphics.DrawString("Skann QR koden under med kamera på mobilen :)",
                                    InfoFont, Brushes.Black, New RectangleF(0, y, pwidth, InfoFont.Height), centeredHorizontallyStringFormat)
                        y += InfoFont.GetHeight(e.Graphics)

                        ' Gap above the QR code. The QR encodes the order-status address, whose
                        ' query carries an encrypted, URL-encoded, tab-separated string of the
                        ' shared licence number, the server and database name, and the order ID.
                        y += 5
                        ' Generere QR-kode
                        Dim qrCode As Bitmap = New PELLANOR.QrCode().Encode("http://orderstatus.example/OrderStatus.aspx?code=" &
                                                                    Web.HttpUtility.UrlEncode(PELLANOR.Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName() & vbTab & mOrder.ID, "YOUR_ENCRYPTION_KEY")), 1, 0)
                        ' At 100 dpi, one QR pixel is one hundredth of an inch, so its pixel width
                        ' and height can be used directly for centering and for advancing y.
                        qrCode.SetResolution(100, 100)
                        e.Graphics.DrawImage(qrCode, CInt((pwidth - qrCode.Width) / 2), y)
                        y += qrCode.Height
                    End If
            End Select

            ' A section is marked done only when it completes without returning; the loop ends
            ' once position 10 is reached.
            mDocumentFooterPos += 1
        End While
    End Sub

#End Region


End Class
