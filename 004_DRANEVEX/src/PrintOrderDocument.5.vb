' Draws one page of a narrow order slip each time the print system raises the PrintPage event, and
' keeps its progress in class fields so that the next call continues where the last one stopped.
' On the first call, Bong_PrintPage measures every order line to fix the column widths and x
' positions, and later pages reuse them. Each page starts with the logo and the shop header. The
' first page then adds the customer, delivery, seller and reference details, and later pages add a
' page number row instead. Order lines are drawn from mCurrentLine onward, then the footer
' sections are drawn in DIF order from mDocumentFooterPos. Whenever the next block would not fit,
' HasMorePages is set and the handler returns, so that same block is drawn first on the next page.
Imports System.Drawing.Printing

Partial Public Class PrintOrderDocument

    ''' <summary>
    ''' Progress lives in mPageCount, mCurrentLine and mDocumentFooterPos, which only ever count
    ''' upward here. An early Return with HasMorePages set to True makes the print system call this
    ''' handler again for a fresh page. Falling through to the end leaves HasMorePages False, which
    ''' ends the print job.
    ''' </summary>
    Private Sub Bong_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        'Logo
        Dim logo As Image = mSetup.Logo
        ' A logo on the order template replaces the one from the shop setup; when neither exists,
        ' no logo area is reserved.
        If mOrder.OrderTemplate.Logo IsNot Nothing Then
            logo = mOrder.OrderTemplate.Logo
        End If

        ' Header lines are centred and kept to a single line, so overlong shop details are clipped
        ' rather than wrapped.
        Dim formatCenter As New StringFormat
        formatCenter.Alignment = StringAlignment.Center
        formatCenter.FormatFlags = StringFormatFlags.NoWrap

        ' Right-aligned and allowed to wrap; used for the order number and all money columns.
        Dim formatRight As New StringFormat
        formatRight.Alignment = StringAlignment.Far
        formatRight.FormatFlags = 0

        ' Only used for the extra field column, which is clipped to its width with an ellipsis
        ' instead of spilling into the description.
        Dim AmountFmt As New StringFormat
        AmountFmt.Trimming = StringTrimming.EllipsisCharacter

        ' Vertical cursor in page units. Because it is an Integer, each added font height is
        ' rounded, so a 14.6-unit line moves it by 15.
        Dim ypos As Integer = 0
        ' Target logo height before the width check below may shrink it.
        Dim logoheight As Integer = 80

        ' Shared by the barcode section and the QR section when checking whether they fit.
        Const barcodeheight As Integer = 30
        ' Page-break checks compare ypos with this printable height, in the same units as the
        ' Graphics drawing.
        Dim pageheight As Single = e.PageSettings.PrintableArea.Height
        Dim pagewidth As Single = e.PageSettings.PrintableArea.Width
        Dim spacefrombottom As Single = 5
        Dim serialnoleftpos As Single = 0.0
        ' Runs only while mArticleNoWidth is still zero. Once any article number narrow enough is
        ' measured, it stays above zero and later pages skip the measuring. The widths and
        ' positions set here are read by every later page.
        If mArticleNoWidth = 0 Then
            Dim maxArticleNoWidth As Single = 60
            Dim spaceBetweenColumns As Single = 5

            ' Measure length of text to print
            ' Store a few values for the other print-pages
            ' Serialnolen

            mSerialNoTextWidth = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture), StdFont).Width

            If mOrderDocument.ExtraField <> String.Empty Then
                ' Looks up the property named by ExtraField on the order line type, ignoring case.
                ' If no property matches, mExtraField stays Nothing and no extra column is laid
                ' out or drawn.
                mExtraField = mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.ExtraField, True)
            End If

            ' Evaluate artile no
            ' Evaluate count
            ' Evaluate unit
            Dim l As Single
            For Each line As OrderLine In mOrderLines
                ' The tiny addition keeps the width above zero even for an empty article number,
                ' which is what marks the measuring as done.
                l = e.Graphics.MeasureString(line.ArticleNo, LneFont).Width + 0.0001
                ' Article numbers wider than 60 units are left out of the column width. In the
                ' price layout they are printed on a row of their own instead.
                If (l <= maxArticleNoWidth) AndAlso (l > mArticleNoWidth) Then mArticleNoWidth = l
                ' The count keeps up to three decimals and drops trailing zeros, so 2.500 prints
                ' as 2.5 with mCulture's decimal separator.
                l = e.Graphics.MeasureString(line.Count.ToString("0.###", mCulture), LneFont).Width
                If l > mCountWidth Then mCountWidth = l
                l = e.Graphics.MeasureString(line.Article.Unit.Name, LneFont).Width
                If l > mUnitWidth Then mUnitWidth = l
            Next
            ' Price widths are only measured when prices are printed. mPriceWidth staying zero
            ' later selects the layout without prices.
            If mOrderDocument.PrintPrices Then
                ' Evaluate price
                ' Evaluate amount
                ' Evaluate discount
                For Each line As OrderLine In mOrderLines
                    l = e.Graphics.MeasureString(line.Price.ToString("n", mCulture), LneFont).Width
                    If l > mPriceWidth Then mPriceWidth = l
                Next
                If mOrderDocument.HideAmount = False Then
                    For Each line As OrderLine In mOrderLines
                        l = e.Graphics.MeasureString(line.Amount.ToString("n", mCulture), LneFont).Width
                        If l > mAmountWidth Then mAmountWidth = l
                    Next
                    For Each line As OrderLine In mOrderLines
                        ' Lines without a discount are skipped, so the discount column is only
                        ' placed when at least one line has a discount.
                        If line.Discount = 0 Then Continue For
                        ' The discount is stored as a negative number and printed negated, so -10
                        ' becomes 10%.
                        l = e.Graphics.MeasureString((-line.Discount).ToString("0.##'%'", mCulture), LneFont).Width
                        If l > mDiscountWidth Then mDiscountWidth = l
                    Next
                End If
            End If
            'Evaluate extra field
            If mExtraField IsNot Nothing Then
                For Each oL As OrderLine In mOrderLines
                    ' Each line's extra field value is turned into text and measured, so the
                    ' widest value sets the column width before the 60-unit cap is applied.
                    l = e.Graphics.MeasureString(mExtraField.GetValue(oL).ToString, LneFont).Width
                    If l > mExtrafieldWidth Then mExtrafieldWidth = l
                Next

            End If
            ' Calculate positions not to overflow from the page width
            ' Start from the right
            '   Discount
            '   Amount
            '   Price
            '   Unit
            '   Articelno and count vary place
            Dim posLeft As Single = 0
            ' Price layout: the first row holds the article number, extra field and description,
            ' and the second row holds count, unit, price, discount and amount. For example,
            ' article width 40 puts count at 45; count width 20 puts unit at 70; unit width 25
            ' puts price at 100; price width 40 puts discount at 145.
            If mPriceWidth > 0 Then
                ' Price-positions are printed
                mArticleNoPos = posLeft
                ' When no article number fitted in the column, the count column starts at the left
                ' edge.
                If MArticleNoWidth > 0 Then posLeft += mArticleNoWidth + spaceBetweenColumns
                ' Serial numbers are indented to the count column, so they line up under the
                ' second row.
                mCountPos = posLeft
                'Get beginning of serialnos.
                serialnoleftpos = posLeft
                'Get beginning of serialnos. END
                If mExtraField IsNot Nothing Then
                    ' The cap applies before the column is placed, so a long extra value cannot
                    ' push the description far to the right.
                    If mExtrafieldWidth > 60 Then mExtrafieldWidth = 60 ' Extra field should not jump too far
                    mExtrafieldPos = posLeft
                    posLeft += mExtrafieldWidth + spaceBetweenColumns
                End If
                ' The description follows the article number and the optional extra field on the
                ' first row.
                mDescriptionPos = posLeft
                ' posLeft restarts from the count column because unit, price and discount sit on
                ' the second row, under the first-row columns.
                posLeft = mCountPos + mCountWidth + spaceBetweenColumns
                If mUnitWidth > 0 Then
                    mUnitPos = posLeft
                    posLeft += mUnitWidth + spaceBetweenColumns
                End If
                ' In this layout the price column always exists, because mPriceWidth is above
                ' zero.
                mPricePos = posLeft
                posLeft += mPriceWidth + spaceBetweenColumns
                ' Only placed when some line has a discount. Otherwise mDiscountPos keeps whatever
                ' value it already had and is never drawn.
                If mDiscountWidth > 0 Then
                    mDiscountPos = posLeft
                End If
            Else
                ' No prices, number should be printed sooner in the string
                mCountPos = posLeft
                posLeft += mCountWidth + spaceBetweenColumns
                If mUnitWidth > 0 Then
                    mUnitPos = posLeft
                    posLeft += mUnitWidth + spaceBetweenColumns
                End If
                mArticleNoPos = posLeft
                'Get beginning of serialnos. 
                serialnoleftpos = posLeft
                'Get beginning of serialnos. END
                If mExtraField IsNot Nothing Then
                    If mExtrafieldWidth > 60 Then mExtrafieldWidth = 60 ' Extra field should not jump too far
                    mExtrafieldPos = posLeft
                    posLeft += mExtrafieldWidth + spaceBetweenColumns
                End If
                mDescriptionPos = posLeft
            End If
        End If

        ' Counts the pages drawn so far; the first call makes it 1, which selects the customer
        ' block and the order info.
        mPageCount += 1

        ' Check that logo is not bigger than page
        If logo IsNot Nothing Then
            ' Scales the logo to 80 units high and keeps its aspect ratio. A 300×100 image gets a
            ' width of 240. If that width exceeds the page, the width is set to the page width and
            ' the height is recomputed: a 600×100 image on a 280-wide page gives 280 by about 47.
            Dim partW As Integer = (logoheight * logo.Width) / logo.Height
            If partW > pagewidth Then
                partW = pagewidth
                logoheight = (partW * logo.Height) / logo.Width
            End If
            ' Centres the logo horizontally.
            Dim StartX As Integer = pagewidth / 2 - partW / 2

            e.Graphics.DrawImage(logo, New RectangleF(StartX, ypos, partW, logoheight))
            ypos += logoheight
        End If

        ' Print company name, adresse and property number (If it is requested)
        e.Graphics.DrawString(mSetup.Name, StdFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, StdFont.GetHeight(e.Graphics)), formatCenter)
        ' Every header row advances ypos by the measured font height, so the rows stack without
        ' gaps.
        ypos += StdFont.GetHeight(e.Graphics)
        ' Line 2 on company info if necessary
        If mSetup.Name2 <> String.Empty Then
            e.Graphics.DrawString(mSetup.Name2, StdFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, StdFont.GetHeight(e.Graphics)), formatCenter)
            ypos += StdFont.GetHeight(e.Graphics)
        End If
        ' Addresse at øverste linje
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, StdFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, StdFont.GetHeight(e.Graphics)), formatCenter)
        ypos += StdFont.GetHeight(e.Graphics)
        ' Telephone/ and fax No.
        Dim information As String = String.Empty
        ' Builds the phone and fax line. When both exist they share one row, and the whole row is
        ' skipped when both are empty.
        If mSetup.Telephone <> String.Empty Then information = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If information <> String.Empty Then
                information = information & " Faks: " & mSetup.Telefax
            Else
                information = "Faks: " & mSetup.Telefax
            End If
        End If
        If information <> String.Empty Then
            e.Graphics.DrawString(information, StdFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, StdFont.GetHeight(e.Graphics)), formatCenter)
            ypos += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, StdFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, StdFont.GetHeight(e.Graphics)), formatCenter)
        ypos += StdFont.Height
        ' The document name is printed in the large font after a 5-unit gap, and only when it is
        ' set.
        If mOrderDocument.Name <> String.Empty Then
            ypos += 5
            e.Graphics.DrawString(mOrderDocument.Name, LrgFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, LrgFont.GetHeight(e.Graphics)), formatCenter)
            ypos += LrgFont.GetHeight(e.Graphics)
        End If

        ' A separator line below the header, repeated on every page.
        e.Graphics.DrawLine(Pens.Black, 0, ypos, pagewidth, ypos)
        ypos += 1

        ' Print lines with information about customer and delivery information
        If (mPageCount = 1) Then
            ' Print date
            e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), StdFont, Brushes.Black, 0, ypos)
            ' The order number is right-aligned in the space from x = 150 to the page edge, on the
            ' same row as the date.
            e.Graphics.DrawString("O.nr: " & mOrder.ID, StdFont, Brushes.Black, New RectangleF(150, ypos, pagewidth - 150, StdFont.GetHeight(e.Graphics)), formatRight)
            ypos += StdFont.GetHeight(e.Graphics)

            Dim DelAddress As String = String.Empty
            Dim CustAddress As String = String.Empty
            ' With DeliveryAsMainAddress and a non-blank delivery name, the delivery address is
            ' printed at the top under "Leveres:". The customer's own address then goes into the
            ' bottom box labelled "Faktureres:". Otherwise the customer is printed at the top, and
            ' any delivery address goes into the bottom box labelled "Leveres:".
            If mOrderDocument.DeliveryAsMainAddress AndAlso mOrder.DeliveryName.Trim <> String.Empty Then
                CustAddress = "Faktureres:"
                DelAddress = DivideBy(", ", mOrder.Customer.Name, mOrder.Customer.MailingAddress, mOrder.Customer.MailingAddress2, DivideBy(" ", mOrder.Customer.MailingZip, mOrder.Customer.MailingCity), Prefix("Tlf: ", DivideBy(", ", mOrder.Customer.Telephone, mOrder.Customer.Phone)))
                e.Graphics.DrawString("Leveres:", StdFont, Brushes.Black, 0, ypos)
                ' Labels are drawn at x = 0 and values at x = 80 throughout the customer block.
                e.Graphics.DrawString(mOrder.DeliveryName, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
                If mOrder.DeliveryAddress1 <> String.Empty Then
                    e.Graphics.DrawString(mOrder.DeliveryAddress1, StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                End If
                If mOrder.DeliveryAddress2 <> String.Empty Then
                    e.Graphics.DrawString(mOrder.DeliveryAddress2, StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                End If
                If mOrder.DeliveryZip <> String.Empty OrElse mOrder.DeliveryCity <> String.Empty Then
                    e.Graphics.DrawString(mOrder.DeliveryZip & " " & mOrder.DeliveryCity, StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                End If

            Else
                ' DelAddress stays empty when there is no delivery name, which suppresses the
                ' bottom address box at the end of this block.
                If mOrder.DeliveryName <> String.Empty Then
                    CustAddress = "Leveres:"
                    DelAddress = DivideBy(", ", mOrder.DeliveryName, mOrder.DeliveryAddress1, mOrder.DeliveryAddress2, DivideBy(" ", mOrder.DeliveryZip, mOrder.DeliveryCity), Prefix("Tlf: ", mOrder.DeliveryPhone))
                End If
                e.Graphics.DrawString("Kunde:", StdFont, Brushes.Black, 0, ypos)
                e.Graphics.DrawString(mOrder.Customer.Name, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
                If mOrder.Customer.MailingAddress <> String.Empty Then
                    e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                End If
                If mOrder.Customer.MailingZip <> String.Empty OrElse mOrder.Customer.MailingCity <> String.Empty Then
                    e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                End If
                ' The phone row appears when either number is non-blank after trimming, and both
                ' numbers are passed to DivideByComma.
                If mOrder.Customer.Telephone.Trim <> String.Empty OrElse mOrder.Customer.Phone.Trim <> String.Empty Then
                    e.Graphics.DrawString("Tlf: " & DivideByComma(mOrder.Customer.Telephone.Trim, mOrder.Customer.Phone.Trim), StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                End If
            End If

            ' Print the employer's name (The seller)
            e.Graphics.DrawString("Selger:", StdFont, Brushes.Black, 0, ypos)
            e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black, 80, ypos)
            ypos += StdFont.GetHeight(e.Graphics)

            ' Print reference and your ref
            If mOrder.Reference <> String.Empty Then
                e.Graphics.DrawString("Merket:", StdFont, Brushes.Black, 0, ypos)
                e.Graphics.DrawString(mOrder.Reference, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
            End If
            If mOrder.YourRef <> String.Empty Then
                e.Graphics.DrawString("Deres ref:", StdFont, Brushes.Black, 0, ypos)
                e.Graphics.DrawString(mOrder.YourRef, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
            End If
            ' An ID above zero is taken to mean that a department is set; projects and shipping
            ' methods below follow the same rule.
            If mOrder.Department.ID > 0 Then
                e.Graphics.DrawString("Avdeling", StdFont, Brushes.Black, 0, ypos)
                e.Graphics.DrawString(mOrder.Department.Name, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
            End If
            ' Print Project name and ref
            If mOrder.Project.ID > 0 Then
                e.Graphics.DrawString("Prosjekt", StdFont, Brushes.Black, 0, ypos)
                e.Graphics.DrawString(mOrder.Project.ProjectNo, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
                e.Graphics.DrawString(mOrder.Project.Name, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
                ' The two extra project description rows are printed only when the document asks
                ' for them, even if they are empty.
                If mOrderDocument.PrintExtraProjectInfo Then
                    e.Graphics.DrawString(mOrder.Project.Description, StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                    e.Graphics.DrawString(mOrder.Project.Description2, StdFont, Brushes.Black, 80, ypos)
                    ypos += StdFont.GetHeight(e.Graphics)
                End If
            End If

            e.Graphics.DrawString("Kundenr:", StdFont, Brushes.Black, 0, ypos)
            e.Graphics.DrawString(mOrder.Customer.CustomerNo, StdFont, Brushes.Black, 80, ypos)
            ypos += StdFont.GetHeight(e.Graphics)

            ' DeliveryDate can be Nothing, in which case the row is skipped. The date format comes
            ' from CustomFormats, with "d" passed in.
            If mOrder.DeliveryDate IsNot Nothing Then
                e.Graphics.DrawString("Lev.dato:", StdFont, Brushes.Black, 0, ypos)
                e.Graphics.DrawString(mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture), StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
            End If

            If mOrder.ShippingMethod.ID > 0 Then
                e.Graphics.DrawString("Lev.måte:", StdFont, Brushes.Black, 0, ypos)
                e.Graphics.DrawString(mOrder.ShippingMethod.Name, StdFont, Brushes.Black, 80, ypos)
                ypos += StdFont.GetHeight(e.Graphics)
            End If

            ' The bottom address box wraps inside the width from x = 80 to the page edge. The
            ' measured height of the wrapped text moves ypos down by the right number of rows.
            If DelAddress <> String.Empty Then
                e.Graphics.DrawString(CustAddress, StdFont, Brushes.Black, 0, ypos)
                Dim sze As SizeF = e.Graphics.MeasureString(DelAddress, StdFont, pagewidth - 80)
                e.Graphics.DrawString(DelAddress, StdFont, Brushes.Black, New RectangleF(80, ypos, sze.Width, sze.Height))
                ypos += sze.Height
            End If

        Else
            ' Pages after the first replace the whole customer block with one row showing the page
            ' number and the order number.
            e.Graphics.DrawString("Side: " & CStr(mPageCount), StdFont, Brushes.Black, 0, ypos)
            e.Graphics.DrawString("O.nr: " & CStr(mOrder.ID), StdFont, Brushes.Black, New RectangleF(150, ypos, pagewidth - 150, StdFont.GetHeight(e.Graphics)), formatRight)
            ypos += StdFont.GetHeight(e.Graphics)
        End If

        ' A second separator line, followed by a 5-unit gap before the body.
        e.Graphics.DrawLine(Pens.Black, 0, ypos, pagewidth, ypos)
        ypos += 5

        ' Info on first page
        If mOrderDocument.PrintOrderInfo AndAlso mPageCount = 1 AndAlso mOrder.Info <> String.Empty Then
            ' The order info appears on the first page only. It is indented 30 units and wrapped
            ' to the page width minus 60, so it keeps a 30-unit margin on each side.
            Dim sze As SizeF = e.Graphics.MeasureString(mOrder.Info, StdFont, pagewidth - 60)
            e.Graphics.DrawString(mOrder.Info, StdFont, Brushes.Black, New RectangleF(New PointF(30, ypos), sze))
            ypos += sze.Height
            ypos += 5
        End If

        '*** Interne kommentar ***
        If mOrderDocument.PrintPlInfo AndAlso mPageCount = 1 AndAlso mOrder.PLInfo <> String.Empty Then
            Dim sze As SizeF = e.Graphics.MeasureString(mOrder.PLInfo, StdFont, pagewidth - 60)
            ' DrawDescriptionBox's return value is added to ypos before the text is drawn, so the
            ' comment text starts below whatever it draws.
            ypos += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(30, ypos), sze), Nothing, 0, 0)
            e.Graphics.DrawString(mOrder.PLInfo, StdFont, Brushes.Black, New RectangleF(New PointF(30, ypos), sze))
            ypos += sze.Height
            ypos += 5
        End If
        '*** Interne kommentar ***

        While mCurrentLine < mOrderLines.Count
            ' A line is skipped only when HideCommentLines is on, its article is hidden on
            ' invoices and its net amount is zero. A skipped line still advances mCurrentLine.
            If Not (mOrderDocument.HideCommentLines AndAlso mOrderLines.Item(mCurrentLine).Article.HideOnInvoice) OrElse mOrderLines.Item(mCurrentLine).NetAmount <> 0 Then
                Dim mInfoSize As SizeF
                Dim mPlInfoSize As SizeF
                ' Both info texts are measured before anything is drawn, so the fit check below
                ' covers the whole order line.
                If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
                    mInfoSize = e.Graphics.MeasureString(mOrderLines.Item(mCurrentLine).info, InfoFont, CInt(pagewidth - 60))
                Else
                    mInfoSize = New SizeF(0, 0)
                End If
                If mOrderLines(mCurrentLine).PLInfo <> String.Empty AndAlso mOrderDocument.PrintPlInfo Then
                    mPlInfoSize = e.Graphics.MeasureString(mOrderLines.Item(mCurrentLine).PlInfo, InfoFont, CInt(pagewidth - 60))
                Else
                    mPlInfoSize = New SizeF(0, 0)
                End If

                ' The description wraps within the space from mDescriptionPos to the right edge of
                ' the page.
                Dim descriptionsize As SizeF = e.Graphics.MeasureString(mOrderLines.Item(mCurrentLine).Description, LneFont, CInt(pagewidth - mDescriptionPos))
                ' The fit check adds one row, the wrapped description, one row per serial number
                ' and both info heights. For example, with ypos 900 and 15-unit rows, a one-row
                ' description and two serials need 960; on a 950-high page this breaks. Returning
                ' before mCurrentLine moves on means this line is printed first on the next page.
                If ypos + LneFont.GetHeight(e.Graphics) + descriptionsize.Height + mOrderLines.Item(mCurrentLine).SerialNumbers.Count * LneFont.GetHeight(e.Graphics) + mInfoSize.Height + mPlInfoSize.Height > pageheight Then
                    e.HasMorePages = True
                    Return
                End If

                If mPriceWidth > 0 Then
                    ' An article number wider than its column is printed alone, and ypos steps
                    ' down so the description starts on the row below it.
                    If e.Graphics.MeasureString(mOrderLines.Item(mCurrentLine).ArticleNo, LneFont).Width > mArticleNoWidth Then
                        ' Extra long articleno, write articleno before the description on the first line
                        e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).ArticleNo, LneFont, Brushes.Black, mArticleNoPos, ypos)
                        ypos += LneFont.GetHeight(e.Graphics)
                    Else
                        e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).ArticleNo, LneFont, Brushes.Black, mArticleNoPos, ypos)
                    End If
                Else
                    ' In the layout without prices, the count is right-aligned inside its measured
                    ' column so the decimals line up.
                    e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Count.ToString("0.###"), LneFont, Brushes.Black, New RectangleF(mCountPos, ypos, mCountWidth, LneFont.GetHeight(e.Graphics)), formatRight)
                    If mUnitWidth > 0 Then
                        e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Article.Unit.Name, LneFont, Brushes.Black, mUnitPos, ypos)
                    End If
                End If
                If mExtraField IsNot Nothing Then
                    ' The extra field value is clipped to its capped column width with an
                    ' ellipsis.
                    e.Graphics.DrawString(mExtraField.GetValue(mOrderLines.Item(mCurrentLine)), LneFont, Brushes.Black, New RectangleF(mExtrafieldPos, ypos, mExtrafieldWidth, LneFont.GetHeight(e.Graphics)), AmountFmt)
                End If

                e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Description, LneFont, Brushes.Black, New RectangleF(New Point(mDescriptionPos, ypos), descriptionsize))
                ' After the description, ypos points at the second row, where counts or article
                ' numbers go.
                ypos += descriptionsize.Height
                ' In the price layout, count and unit go on the second row, under the article
                ' number.
                If mPriceWidth > 0 Then
                    e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Count.ToString("0.###"), LneFont, Brushes.Black, New RectangleF(mCountPos, ypos, mCountWidth, LneFont.GetHeight(e.Graphics)), formatRight)
                    If mUnitWidth > 0 Then
                        e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Article.Unit.Name, LneFont, Brushes.Black, mUnitPos, ypos)
                    End If
                Else
                    e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).ArticleNo, LneFont, Brushes.Black, mArticleNoPos, ypos)
                End If

                If mOrderDocument.PrintPrices Then
                    ' Only print price if needed, else only print line description and description, article No and count

                    If mOrderDocument.PricesWithVat Then
                        ' PricesWithVat chooses between Price and Amount on one side and NetPrice
                        ' and NetAmount on the other, for both the unit price and the line amount.
                        e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Price.ToString("n"), LneFont, Brushes.Black, New RectangleF(mPricePos, ypos, mPriceWidth, LneFont.Height), formatRight)
                    Else
                        e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).NetPrice.ToString("n"), LneFont, Brushes.Black, New RectangleF(mPricePos, ypos, mPriceWidth, LneFont.Height), formatRight)
                    End If

                    If mOrderDocument.HideAmount = False Then
                        ' The discount is drawn only for lines that have one, at the shared
                        ' discount column position.
                        If mOrderLines.Item(mCurrentLine).Discount <> 0 Then e.Graphics.DrawString((mOrderLines.Item(mCurrentLine).Discount * -1).ToString("#.##'%'"), LneFont, Brushes.Black, mDiscountPos, ypos)

                        If mOrderDocument.PricesWithVat Then
                            ' The line amount is right-aligned in the last 70 units of the page,
                            ' whatever width was measured for amounts.
                            e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).Amount.ToString("n"), LneFont, Brushes.Black, New RectangleF(pagewidth - 70, ypos, 70, LneFont.Height), formatRight)
                        Else
                            e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).NetAmount.ToString("n"), LneFont, Brushes.Black, New RectangleF(pagewidth - 70, ypos, 70, LneFont.Height), formatRight)
                        End If


                    End If

                End If
                ' Moves past the second row whether or not any prices were drawn on it.
                ypos += LneFont.GetHeight(e.Graphics)
                ' The serial number label shares the row of the first serial number.
                If mOrderLines.Item(mCurrentLine).SerialNumbers.Count > 0 Then e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", mCulture), InfoFont, Brushes.Black, serialnoleftpos, ypos)

                For Each Sn As SerialNumber In mOrderLines.Item(mCurrentLine).SerialNumbers

                    ' Each serial number is drawn to the right of the label, indented
                    ' by the label's measured width, one per row.
                    e.Graphics.DrawString(Sn.SerialNumber, LneFont, Brushes.Black, serialnoleftpos + mSerialNoTextWidth, ypos)
                    ypos += LneFont.GetHeight(e.Graphics)
                Next


                ' The same condition used when measuring the info is repeated here, so mInfoSize
                ' is only used when it was actually measured.
                If mOrderLines.Item(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
                    e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).info, InfoFont, Brushes.Black, New RectangleF(New PointF(30, ypos), mInfoSize))
                    ypos += mInfoSize.Height
                End If

                '*** Interne kommentar ***
                If mOrderLines.Item(mCurrentLine).PLInfo <> String.Empty AndAlso mOrderDocument.PrintPlInfo Then
                    ypos += DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(30, ypos), mPlInfoSize), Nothing, 0, 0)
                    e.Graphics.DrawString(mOrderLines.Item(mCurrentLine).PLInfo, InfoFont, Brushes.Black, New RectangleF(New PointF(30, ypos), mPlInfoSize))
                    ypos += mPlInfoSize.Height
                End If
                '*** Interne kommentar ***


                ypos += spacefrombottom
            End If
            ' Moves to the next order line after it is printed, and also after it is skipped.
            mCurrentLine += 1
        End While

        ' The footer sections run in the numeric order of the DIF values, starting from
        ' mDocumentFooterPos. A section that does not fit returns without advancing, so it is
        ' repeated in full on the next page. Sections finished earlier are never drawn again. This
        ' loop is only reached once all order lines are printed.
        While mDocumentFooterPos < DIF.DifCount
            Select Case mDocumentFooterPos

                Case DIF.Count
                    'Antall enheter
                    If mOrderLines.Count > 1 Then
                        If ypos + BldFont.GetHeight(e.Graphics) > pageheight Then
                            e.HasMorePages = True
                            Return
                        End If
                        e.Graphics.DrawString("Antall enheter: " & mOrderLines.Sum(Function(o) o.Count).ToString("0.###", mCulture), BldFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, BldFont.Height))
                        ypos += BldFont.Height + 10
                    Else
                        ypos += 10
                    End If

                ' Without VAT, this section prints the optional invoice fee and then a "Sum" row
                ' with the net amount. With VAT, it prints only the fee, including VAT.
                Case DIF.TotalAmount
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
                        If Not mOrderDocument.PricesWithVat Then
                            ' Reserves one row for "Sum", plus one more when there is an invoice
                            ' fee.
                            If ypos + (1 + If(mOrder.InvoiceFeeAmount <> 0, 1, 0)) * StdFont.GetHeight(e.Graphics) > pageheight Then
                                e.HasMorePages = True
                                Return
                            End If
                            If mOrder.InvoiceFeeAmount <> 0 Then
                                ' The printing setup is created the first time it is needed and
                                ' then kept in the field for the fee name.
                                If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                                e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(0, ypos, pagewidth - 100, StdFont.Height), formatRight)
                                e.Graphics.DrawString(mOrder.InvoiceFeeAmount.ToString("n"), StdFont, Brushes.Black, New RectangleF(pagewidth - 100, ypos, 100, StdFont.Height), formatRight)
                                ypos += StdFont.GetHeight(e.Graphics)
                            End If
                            e.Graphics.DrawString("Sum", StdFont, Brushes.Black, New RectangleF(pagewidth - 200, ypos, 100, StdFont.Height), formatRight)
                            e.Graphics.DrawString(mOrder.NetAmount.ToString("n"), StdFont, Brushes.Black, New RectangleF(pagewidth - 100, ypos, 100, StdFont.Height), formatRight)
                            ypos += StdFont.GetHeight(e.Graphics)

                        Else ' Prices with VAT
                            If mOrder.InvoiceFeeAmount <> 0 Then
                                If ypos + StdFont.GetHeight(e.Graphics) > pageheight Then
                                    e.HasMorePages = True
                                    Return
                                End If
                                If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                                e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(0, ypos, pagewidth - 100, StdFont.Height), formatRight)
                                ' The fee is shown including VAT: a fee of 50 at 25 percent VAT
                                ' prints 62.50.
                                e.Graphics.DrawString((mOrder.InvoiceFeeAmount * (1 + mOrder.InvoiceFeeVat / 100)).ToString("n"), StdFont, Brushes.Black, New RectangleF(pagewidth - 100, ypos, 100, StdFont.Height), formatRight)
                                ypos += StdFont.GetHeight(e.Graphics)
                            End If
                        End If
                    End If
                Case DIF.VatAmount
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
                        ' The separate VAT row is only needed when prices are shown without VAT;
                        ' with VAT the specification below covers it.
                        If Not mOrderDocument.PricesWithVat Then
                            'mva sum
                            If ypos + StdFont.GetHeight(e.Graphics) > pageheight Then
                                e.HasMorePages = True
                                Return
                            End If

                            e.Graphics.DrawString("mva", StdFont, Brushes.Black, New RectangleF(pagewidth - 200, ypos, 100, StdFont.Height), formatRight)
                            e.Graphics.DrawString(mOrder.VatAmount.ToString("n"), StdFont, Brushes.Black, New RectangleF(pagewidth - 100, ypos, 100, StdFont.Height), formatRight)
                            ypos += StdFont.GetHeight(e.Graphics)

                        End If
                    End If
                Case DIF.Amount
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
                        'Totalt
                        If ypos + StdFont.GetHeight(e.Graphics) > pageheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        ' The total is drawn in bold, but its fit check and row height use the
                        ' standard font's height.
                        e.Graphics.DrawString("Totalt", BldFont, Brushes.Black, New RectangleF(pagewidth - 200, ypos, 100, StdFont.Height), formatRight)
                        e.Graphics.DrawString(mOrder.Amount.ToString("n"), BldFont, Brushes.Black, New RectangleF(pagewidth - 100, ypos, 100, StdFont.Height), formatRight)
                        ypos += StdFont.GetHeight(e.Graphics) + 10
                    End If
                Case DIF.VatSpecification
                    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
                        Dim vatSpecList As List(Of VatSpecification) = mOrder.VatSpecification
                        'Print VatSpecification
                        If ypos + vatSpecList.Count * StdFont.GetHeight(e.Graphics) > pageheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        For Each vs As VatSpecification In vatSpecList
                            ' Normal VAT rows show the rate and the base amount. Every other VAT
                            ' type is shown as a non-deductible row, and both kinds show the VAT
                            ' amount on the right.
                            If vs.VatType = VatTypeEnum.Normal Then
                                e.Graphics.DrawString("Herav " & vs.Percentage.ToString("0.#") & "% mva (" & vs.Amount.ToString("n") & ")", StdFont, Brushes.Black, New RectangleF(pagewidth - 400, ypos, 300, StdFont.Height), formatRight)
                                e.Graphics.DrawString(vs.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(pagewidth - 100, ypos, 100, StdFont.Height), formatRight)

                            Else
                                e.Graphics.DrawString("Herav ikke fradragsberretiget (" & vs.Amount.ToString("n") & ")", StdFont, Brushes.Black, New RectangleF(pagewidth - 400, ypos, 300, StdFont.Height), formatRight)
                                e.Graphics.DrawString(vs.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(pagewidth - 100, ypos, 100, StdFont.Height), formatRight)

                            End If
                            ypos += StdFont.GetHeight(e.Graphics)
                        Next
                        ypos += 10
                    End If
                Case DIF.DocumentText
                    If mOrderDocument.DocumentText <> String.Empty Then
                        ' Field codes are replaced before measuring, so the measured height
                        ' matches the text that is actually printed.
                        Dim doctext As String = ReplaceFieldCodes(mOrderDocument.DocumentText)
                        ' Print text at the end of the document
                        Dim sze As SizeF = e.Graphics.MeasureString(doctext, StdFont, pagewidth)

                        If ypos + sze.Height > pageheight Then
                            e.HasMorePages = True
                            Return
                        End If

                        e.Graphics.DrawString(doctext, StdFont, Brushes.Black, New RectangleF(New PointF(0, ypos), sze))
                        ypos += sze.Height
                    End If

                Case DIF.Signature
                    If mSignature IsNot Nothing Then
                        ' Converts the signature's pixel size to hundredths of an inch using its
                        ' own resolution: 300 pixels at 150 dpi become 200 units.
                        Dim dest As New SizeF(100 * mSignature.Width / mSignature.HorizontalResolution, 100 * mSignature.Height / mSignature.VerticalResolution)
                        If ypos + dest.Height > pageheight Then
                            e.HasMorePages = True
                            Return
                        End If
                        ' The signature is centred horizontally at its physical size.
                        e.Graphics.DrawImage(mSignature, (pagewidth - dest.Width) / 2, ypos)
                        ypos += dest.Height
                    End If


                Case DIF.OrderIdCode 'Printing of barcode of orderID
                    ' Reserves the barcode height plus a 5-unit gap above it.
                    If ypos + barcodeheight + 5 > pageheight Then
                        e.HasMorePages = True
                        Return
                    End If

                    Dim barcodeImg As Bitmap
                    ypos += 5
                    ' For printers with a custom resolution that is not a multiple of 100 dpi, the
                    ' barcode is built with a whole-number scale factor and given the device's
                    ' resolution. The drawing position is converted with the same factor, so the
                    ' barcode stays centred. Converting to Integer rounds the factor, so 203 dpi
                    ' gives 2.
                    If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso (e.PageSettings.PrinterResolution.X Mod 100) <> 0 Then
                        Dim mult As Integer = e.Graphics.DpiX / 100
                        barcodeImg = PELLANOR.Code128.GetCode128(mOrder.ID, barcodeheight, mult, False, False)
                        barcodeImg.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)

                        e.Graphics.DrawImage(barcodeImg, New PointF(100 / e.Graphics.DpiX * ((pagewidth - barcodeImg.Width * 100 / e.Graphics.DpiX) / 2) * mult, 100 / e.Graphics.DpiY * ypos * mult))
                    Else
                        ' At normal resolutions the barcode is built at scale 1 and centred using
                        ' its pixel width.
                        barcodeImg = PELLANOR.Code128.GetCode128(mOrder.ID, barcodeheight, 1, False, False)
                        e.Graphics.DrawImage(barcodeImg, (pagewidth - barcodeImg.Width) / 2, ypos)
                    End If
                    ' Together with the 5 units added before drawing, the barcode section takes
                    ' barcodeheight plus 10.
                    ypos += barcodeheight + 5

                Case DIF.StatusQR
                    If mOrderDocument.StatusQR Then
                        ' The check reserves 10 units, barcodeheight and one InfoFont row, and
                        ' compares them against the bottom of the page bounds.
                        If (ypos + 10 + barcodeheight) + InfoFont.GetHeight(e.Graphics) > e.PageBounds.Bottom Then
                            e.HasMorePages = True
                            Return
                        End If

                        ypos += 10
                        e.Graphics.DrawString("Ønsker du å se status ordren?", InfoFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, InfoFont.Height), formatCenter)
                        ypos += InfoFont.GetHeight(e.Graphics)

                        e.Graphics.DrawString("Skann QR koden under med kamera på mobilen :)", InfoFont, Brushes.Black, New RectangleF(0, ypos, pagewidth, InfoFont.Height), formatCenter)
                        ypos += InfoFont.GetHeight(e.Graphics)

                        ypos += 5

                        Dim qrcode = New PELLANOR.QrCode()
                        ' The QR code holds a status address whose code parameter is the
                        ' URL-encoded, encrypted text made of the licence number, the server and
                        ' database name, and the order ID, separated by tabs.
                        Dim barcodePngStream As Bitmap = qrcode.Encode("http://status.orderportal.example/OrderStatus.aspx?code=" + Web.HttpUtility.UrlEncode(PELLANOR.Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName & vbTab & mOrder.ID, "<ENCRYPTION_KEY>")), PELLANOR.QrCode.Level.level4, 0)
                        'Set resolution to 100 dpi
                        barcodePngStream.SetResolution(100, 100)
                        ' Because the image is set to 100 dpi, its pixel width equals its width in
                        ' hundredths of an inch, so centring with the pixel width works.
                        e.Graphics.DrawImage(barcodePngStream, CInt((pagewidth - barcodePngStream.Width) / 2), ypos)
                        ypos += barcodePngStream.Height
                    End If

            End Select
            ' Moves to the next footer section once this one is drawn or has nothing to draw. When
            ' all sections are done, the loop ends and HasMorePages stays False.
            mDocumentFooterPos += 1
        End While

    End Sub

End Class
