' Prints a pro forma customs invoice for one web-order shipment on a named or configured printer.
' The shared Print method builds a private PrintDocument subclass and turns any printing failure
' into a WarningException. The subclass works out its column layout once, on its first page, by
' measuring every printed line, and keeps it in fields. Each page then draws the company header,
' addresses and table header, and as many article rows as fit. A row index and a running total
' carry over from page to page until the last page draws the total.
Imports PELLANOR
Imports System.Drawing.Printing
Imports System.ComponentModel

Public Class WebProforma

    ''' <summary>
    ''' Printing is synchronous. Any exception, including an invalid printer raised from the
    ''' constructor, reaches the caller as a WarningException with a user-facing message and the
    ''' original exception as inner exception.
    ''' </summary>
    Public Shared Sub Print(orderShipment As OrderShipment, printer As String)
        Dim pd As New WebProformaPrintDocument(printer, orderShipment)
        Try
            pd.Print()
        Catch ex As Exception
            Throw New WarningException("Kunne ikke skrive ut proformafaktura." & vbCrLf & "(" + ex.Message + ")", ex)
        End Try
    End Sub


    ''' <summary>
    ''' A PrintDocument whose page events draw the invoice. Fields hold both the per-run paging
    ''' state and the column layout that is reused on every page.
    ''' </summary>
    Private Class WebProformaPrintDocument
        Inherits Printing.PrintDocument

        Private mOrderShipment As OrderShipment
        ''' <summary>
        ''' Index into OrderShipmentLines of the next line to print. It carries across page events,
        ''' so each page resumes where the previous one stopped.
        ''' </summary>
        Private mCurrentPos As Integer
        Private mCurrentPageNo As Integer
        ''' <summary>
        ''' Running sum of Count times DiscountedNetPrice for the rows printed so far. It is shown
        ''' only on the final page.
        ''' </summary>
        Private mTotalAmount As Decimal
        Private mSetup As Setup
        Private mStdFont As Font
        Private mBldFont As Font
        Private mLrgFont As Font
        Private mCenter As StringFormat
        Private mRight As StringFormat
        Private mEllipsis As StringFormat

        ''' <summary>
        ''' Column widths in page units. A width of zero for the barcode or HS column means no line
        ''' has that value, so the column is left out.
        ''' </summary>
        Private mArticleNoWidth As Single
        Private mGtinWith As Single
        Private mGtinPos As Single
        Private mDescriptionWidth As Single
        Private mCountWidth As Single
        Private mPriceWidth As Single
        Private mAmountWidth As Single

        ''' <summary>
        ''' Left X positions of the columns. They are computed right to left from the printable
        ''' width.
        ''' </summary>
        Private mLocationPos As Single
        Private mArticleNoPos As Single
        Private mDescriptionPos As Single
        Private mCountPos As Single
        Private mPricePos As Single
        Private mAmountPos As Single

        Private mCountryWidth As Single
        Private mCountryPos As Single

        ''' <summary>
        ''' Distinct origin country codes of the printed lines. With more than one code an Origin
        ''' column is added, and with exactly one code a single "Origin:" note goes under the total
        ''' instead.
        ''' </summary>
        Private mCountries As HashSet(Of String) = New HashSet(Of String)

        Private mHsWidth As Single
        Private mHsPos As Single

        Public Sub New(printer As String, orderShipment As OrderShipment)
            If mSetup Is Nothing Then mSetup = New Setup()
            ' An explicit printer name wins; otherwise the setup may supply one. Validity is
            ' checked either way, so a bad name fails here, before any page is rendered.
            If (Not (printer = String.Empty)) Then
                Me.PrinterSettings.PrinterName = printer
            ElseIf (mSetup.PickingListPrinter <> String.Empty) Then
                Me.PrinterSettings.PrinterName = mSetup.Printer
            End If
            If (Not (PrinterSettings.IsValid)) Then Throw New WarningException("Ugyldig skriver:" + Me.PrinterSettings.PrinterName)

            mStdFont = New Font("Calibri", 11, FontStyle.Regular)
            ' If Calibri is not installed, GDI+ substitutes another family and Name no longer
            ' matches. Arial one point smaller is used instead, and the same check repeats for the
            ' bold and large fonts.
            If (mStdFont.Name <> "Calibri") Then mStdFont = New Font("Arial", 10, FontStyle.Regular)
            mBldFont = New Font("Calibri", 11, FontStyle.Bold)
            If (mBldFont.Name <> "Calibri") Then mBldFont = New Font("Arial", 10, FontStyle.Bold)
            mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
            If (mLrgFont.Name <> "Calibri") Then mLrgFont = New Font("Arial", 15, FontStyle.Regular)

            mCenter = New StringFormat
            mCenter.Alignment = StringAlignment.Center
            mCenter.FormatFlags = StringFormatFlags.NoWrap

            mRight = New StringFormat
            mRight.Alignment = StringAlignment.Far
            ' Clearing the flags leaves wrapping enabled for right-aligned text.
            mRight.FormatFlags = Nothing

            mEllipsis = New StringFormat
            ' Used for description cells, so text too long for the cell's rectangle ends in an
            ' ellipsis instead of spilling into the next column.
            mEllipsis.Trimming = StringTrimming.EllipsisCharacter

            mOrderShipment = orderShipment
        End Sub

        ''' <summary>
        ''' Resets page number, row index and total at the start of each print run. Layout widths
        ''' and the country set are not reset, so they are computed only once per instance.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
            mCurrentPageNo = 0
            mCurrentPos = 0
            mTotalAmount = 0
        End Sub

        ''' <summary>
        ''' Renders one page: header, addresses, table header, then rows from mCurrentPos until the
        ''' page is full. It sets HasMorePages so the framework keeps calling it until the total has
        ''' been drawn.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)

            ' The page counter is bumped first, so it is 1 on the first page.
            mCurrentPageNo += 1

            Dim curPos As New Point(0, 0)
            Dim pw As Integer = e.PageSettings.PrintableArea.Width

            Dim lastY As Integer

            With e.Graphics

                ' The header widths measured below are never zero, so this layout pass runs only
                ' on the first page. Later pages reuse the same columns.
                If (mArticleNoWidth = 0) Then
                    mArticleNoWidth = .MeasureString("Article no", mBldFont).Width
                    mDescriptionWidth = .MeasureString("Article name", mBldFont).Width
                    mCountWidth = .MeasureString("Count", mBldFont).Width
                    mPriceWidth = .MeasureString("Price", mBldFont).Width
                    mAmountWidth = .MeasureString("Amount", mBldFont).Width
                    mCountryWidth = .MeasureString("Origin", mBldFont).Width

                    For Each line As OrderShipmentLine In mOrderShipment.OrderShipmentLines
                        ' Zero-count lines are skipped here just as the row loop skips them, so
                        ' they don't widen columns or add countries.
                        If (line.Count > 0) Then
                            Dim curWidth As Single
                            curWidth = .MeasureString(line.OrderLine.Article.ArticleNo, mStdFont).Width
                            If (curWidth > mArticleNoWidth) Then mArticleNoWidth = curWidth

                            Dim gtinNo As String = line.OrderLine.SizeColor.EanNoString
                            If (String.IsNullOrEmpty(gtinNo)) Then gtinNo = line.OrderLine.Article.FirstEanNo
                            If (Ean.IsGTIN13(gtinNo)) Then
                                ' A GTIN-13 is shown grouped 1+6+6 with spaces, so "1234567890128"
                                ' becomes "1 234567 890128". It is measured in the same form it is
                                ' drawn in.
                                curWidth = .MeasureString(String.Format("{0} {1} {2}", gtinNo.Substring(0, 1), gtinNo.Substring(1, 6), gtinNo.Substring(7, 6)), mStdFont).Width
                                If (curWidth > mGtinWith) Then mGtinWith = curWidth
                            ElseIf (gtinNo.Length > 0) Then
                                curWidth = .MeasureString(gtinNo, mStdFont).Width
                                If (curWidth > mGtinWith) Then mGtinWith = curWidth
                            End If

                            curWidth = .MeasureString(line.OrderLine.Article.Name, mStdFont).Width
                            If (curWidth > mDescriptionWidth) Then mDescriptionWidth = curWidth
                            curWidth = .MeasureString(line.Count.ToString("0.#"), mStdFont).Width
                            If (curWidth > mCountWidth) Then mCountWidth = curWidth
                            curWidth = .MeasureString(line.OrderLine.DiscountedNetPrice.ToString("n"), mStdFont).Width
                            If (curWidth > mPriceWidth) Then mPriceWidth = curWidth
                            curWidth = .MeasureString((line.Count * line.OrderLine.DiscountedNetPrice).ToString("n"), mStdFont).Width
                            If (curWidth > mAmountWidth) Then mAmountWidth = curWidth

                            mCountries.Add(line.OrderLine.Article.Manufacturer.Country.Alpha2)

                            If (Not String.IsNullOrWhiteSpace(line.OrderLine.Article.HSArticleNo)) Then
                                curWidth = .MeasureString(FormatHsNo(line.OrderLine.Article.HSArticleNo), mStdFont).Width
                                If (curWidth > mHsWidth) Then mHsWidth = curWidth
                            End If
                        End If
                    Next

                    ' The Barcode column exists only if some line has a code. It is then made at
                    ' least as wide as its header.
                    If mGtinWith > 0 Then
                        Dim w = .MeasureString("Barcode", mBldFont).Width
                        If w > mGtinWith Then mGtinWith = w
                    End If

                    ' Columns are packed from the right edge with 10-unit gaps. For example, with
                    ' pw 800, amount width 60, price 50 and count 40, the positions are 740, 680
                    ' and 630.
                    mAmountPos = pw - mAmountWidth
                    mPricePos = mAmountPos - 10 - mPriceWidth
                    mCountPos = mPricePos - 10 - mCountWidth
                    mArticleNoPos = 0
                    If mGtinWith > 0 Then
                        mGtinPos = mArticleNoPos + mArticleNoWidth + 10
                        mDescriptionPos = mGtinPos + mGtinWith + 10
                    Else
                        mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                    End If

                    ' The description takes whatever width remains between its left edge and the
                    ' next column to its right. Origin sits left of Count only when countries
                    ' differ.
                    If mCountries.Count > 1 Then
                        mCountryPos = mCountPos - 10 - mCountryWidth
                        mDescriptionWidth = mCountryPos - mDescriptionPos - 10
                    Else
                        mDescriptionWidth = mCountPos - mDescriptionPos - 10
                    End If

                    If mHsWidth > 0 Then
                        Dim w = .MeasureString("HS", mBldFont).Width
                        If w > mHsWidth Then mHsWidth = w
                        ' The HS column is carved out of the description width and placed 10 units
                        ' after the shortened description.
                        mDescriptionWidth -= (mHsWidth - 10)
                        mHsPos = mDescriptionPos + mDescriptionWidth + 10
                    End If
                End If

                ' The logo is scaled to 80 high with its aspect ratio kept. If that gives more
                ' than 280 wide, it is capped at 260 wide and the height recomputed: a 400x100
                ' logo gives 320, so it is drawn 260x65.
                Dim logo As Image = mSetup.Logo
                Dim lw As Integer
                Dim lh As Integer = 80
                If Not (logo Is Nothing) Then
                    lw = CInt(lh * logo.Width / logo.Height)
                    If (lw > 280) Then
                        lw = 260
                        lh = CInt(lw * logo.Height / logo.Width)
                    End If
                    .DrawImage(logo, New RectangleF(curPos.X, curPos.Y, lw, lh))
                End If

                ' The company lines are centred across the full width from the top. They share
                ' their vertical space with the logo at the left.
                .DrawString(mSetup.Name, mStdFont, Brushes.Black, New RectangleF(curPos.X, curPos.Y, pw, mStdFont.GetHeight(e.Graphics)), mCenter)
                curPos.Y += mStdFont.GetHeight(e.Graphics)
                .DrawString(mSetup.MailingAddress + ", " + mSetup.MailingZip + " " + mSetup.MailingCity, mStdFont, Brushes.Black, New RectangleF(curPos.X, curPos.Y, pw, mStdFont.GetHeight(e.Graphics)), mCenter)
                curPos.Y += mStdFont.GetHeight(e.Graphics)

                Dim s As String = Nothing
                ' If neither phone nor fax is set, s stays Nothing and the centred line is blank.
                If Not String.IsNullOrEmpty(mSetup.Telephone) Then s = "Phone: " + mSetup.Telephone
                If Not String.IsNullOrEmpty(mSetup.Telefax) Then
                    If String.IsNullOrEmpty(s) Then
                        s = "Fax: " + mSetup.Telefax
                    Else
                        s += "  Fax: " + mSetup.Telefax
                    End If
                End If
                .DrawString(s, mStdFont, Brushes.Black, New RectangleF(curPos.X, curPos.Y, pw, mStdFont.GetHeight(e.Graphics)), mCenter)
                curPos.Y += mStdFont.GetHeight(e.Graphics)

                .DrawString("Company no: " + mSetup.CompanyNo, mStdFont, Brushes.Black, New RectangleF(curPos.X, curPos.Y, pw, mStdFont.GetHeight(e.Graphics)), mCenter)
                curPos.Y += mStdFont.GetHeight(e.Graphics)

                ' This pushes the rule below the logo when the logo is taller than the four
                ' company lines.
                If lh + 10 > curPos.Y Then curPos.Y = lh + 10

                .DrawLine(Pens.Black, curPos.X, curPos.Y, pw, curPos.Y)
                curPos.Y += 1

                ' The title, order number and customs note are centred on three rows below the
                ' rule. curPos.Y is not advanced, so the delivery address block starts on the same
                ' rows at the left.
                .DrawString("Pro forma invoice", mLrgFont, Brushes.Black, New RectangleF(curPos.X, curPos.Y, pw, mLrgFont.GetHeight(e.Graphics)), mCenter)
                .DrawString("WEB order no. " & mOrderShipment.Order.ID, mLrgFont, Brushes.Black, New RectangleF(curPos.X, curPos.Y + mLrgFont.GetHeight(e.Graphics), pw, mLrgFont.GetHeight(e.Graphics)), mCenter)

                .DrawString("No charge. Value for customs purposes only.", mBldFont, Brushes.Black, New RectangleF(curPos.X, curPos.Y + mLrgFont.GetHeight(e.Graphics) + mLrgFont.GetHeight(e.Graphics), pw, mBldFont.GetHeight(e.Graphics)), mCenter)

                .DrawString(mOrderShipment.Order.DeliveryName, mStdFont, Brushes.Black, 10, curPos.Y)
                ' Print date and time go at the right edge, 80 units in from the printable width.
                .DrawString(Now.ToShortDateString, mStdFont, Brushes.Black, pw - 80, curPos.Y)
                curPos.Y += mStdFont.GetHeight(e.Graphics)
                .DrawString(mOrderShipment.Order.DeliveryAddress1, mStdFont, Brushes.Black, 10, curPos.Y)
                .DrawString(Now.ToShortTimeString, mStdFont, Brushes.Black, pw - 80, curPos.Y)
                curPos.Y += mStdFont.GetHeight(e.Graphics)
                ' Remembers the row below the time. The page number is drawn there at the end of
                ' the page, once the final-page state is known.
                lastY = curPos.Y
                .DrawString(mOrderShipment.Order.DeliveryAddress2, mStdFont, Brushes.Black, 10, curPos.Y)
                curPos.Y += mStdFont.GetHeight(e.Graphics)
                .DrawString(mOrderShipment.Order.DeliveryZip + " " + mOrderShipment.Order.DeliveryCity, mStdFont, Brushes.Black, 10, curPos.Y)
                curPos.Y += mStdFont.GetHeight(e.Graphics) + 3

                If Not (mOrderShipment.Order.DeliveryPhone = String.Empty) Then
                    .DrawString("Phone " + mOrderShipment.Order.DeliveryPhone, mStdFont, Brushes.Black, 10, curPos.Y)
                    curPos.Y += mStdFont.GetHeight(e.Graphics)
                End If

                ' The delivery method line is printed only when the shipping method has a positive
                ' ID.
                If (mOrderShipment.Order.ShippingMethod.ID > 0) Then
                    .DrawString("Deliverymethod: " + mOrderShipment.Order.ShippingMethod.Name, mStdFont, Brushes.Black, 10, curPos.Y)
                    curPos.Y += mStdFont.GetHeight(e.Graphics)
                End If

                curPos.Y += 7

                .DrawLine(Pens.Black, curPos.X, curPos.Y, pw, curPos.Y)
                curPos.Y += 3

                ' Header cells use the same positions and widths as the data rows, so headings
                ' line up with their columns.
                .DrawString("Article no", mBldFont, Brushes.Black, New RectangleF(mArticleNoPos, curPos.Y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))

                If mGtinWith > 0 Then .DrawString("Barcode", mBldFont, Brushes.Black, New RectangleF(mGtinPos, curPos.Y, mGtinWith, mBldFont.GetHeight(e.Graphics)))
                .DrawString("Article name", mBldFont, Brushes.Black, New RectangleF(mDescriptionPos, curPos.Y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)), mEllipsis)
                ' The HS and Origin positions stay at their default zero unless the layout pass
                ' created those columns, so a non-zero position marks the column as present.
                If (mHsPos > 0) Then .DrawString("HS", mBldFont, Brushes.Black, New RectangleF(mHsPos, curPos.Y, mHsWidth, mBldFont.GetHeight(e.Graphics)))
                If mCountryPos > 0 Then .DrawString("Origin", mBldFont, Brushes.Black, New RectangleF(mCountryPos, curPos.Y, mCountryWidth, mBldFont.GetHeight(e.Graphics)), mRight)
                .DrawString("Count", mBldFont, Brushes.Black, New RectangleF(mCountPos, curPos.Y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
                .DrawString("Price", mBldFont, Brushes.Black, New RectangleF(mPricePos, curPos.Y, mPriceWidth, mBldFont.GetHeight(e.Graphics)), mRight)
                .DrawString("Amount", mBldFont, Brushes.Black, New RectangleF(mAmountPos, curPos.Y, mAmountWidth, mBldFont.GetHeight(e.Graphics)), mRight)

                curPos.Y += mBldFont.GetHeight(e.Graphics)

                .DrawLine(Pens.Black, curPos.X, curPos.Y, pw, curPos.Y)
                curPos.Y += 5

                ' Order info is printed only on page 1, wrapped to the description width and
                ' placed in the description column.
                If mCurrentPageNo = 1 AndAlso mOrderShipment.Order.Info <> String.Empty Then
                    Dim sz As SizeF = .MeasureString(mOrderShipment.Order.Info, mStdFont, CInt(mDescriptionWidth))
                    .DrawString(mOrderShipment.Order.Info, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, curPos.Y, sz.Width, sz.Height), mEllipsis)
                    curPos.Y += sz.Height + 10
                End If

                While mCurrentPos < mOrderShipment.OrderShipmentLines.Count
                    If mOrderShipment.OrderShipmentLines(mCurrentPos).Count <> 0 Then
                        Dim sz As SizeF

                        sz = .MeasureString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Description, mStdFont, CInt(mDescriptionWidth))
                        ' Row height is the wrapped description height, but never less than one
                        ' bold line. Single-line rows therefore keep a uniform height.
                        If mBldFont.GetHeight(e.Graphics) > sz.Height Then sz.Height = mBldFont.GetHeight(e.Graphics)

                        ' A row that would cross the bottom of the printable area is not drawn.
                        ' The loop exits with mCurrentPos unchanged, so that row starts the next
                        ' page.
                        If curPos.Y + sz.Height < e.PageSettings.PrintableArea.Height Then

                            ' Shading follows the list index, not the count of printed rows, so
                            ' skipped zero-count lines can make two neighbouring rows share a
                            ' shade.
                            If mCurrentPos Mod 2 <> 0 Then
                                .FillRectangle(Brushes.Gainsboro, 0, curPos.Y, pw, sz.Height)
                            End If

                            .DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.ArticleNo, mStdFont, Brushes.Black, New RectangleF(mArticleNoPos, curPos.Y, mArticleNoWidth, mStdFont.GetHeight(e.Graphics)))

                            If mGtinWith > 0 Then
                                Dim gtinNo As String = mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.SizeColor.EanNoString
                                If (String.IsNullOrEmpty(gtinNo)) Then gtinNo = mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Article.FirstEanNo
                                If (Ean.IsGTIN13(gtinNo)) Then
                                    .DrawString(String.Format("{0} {1} {2}", gtinNo.Substring(0, 1), gtinNo.Substring(1, 6), gtinNo.Substring(7, 6)), mStdFont, Brushes.Black, New RectangleF(mGtinPos, curPos.Y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                ElseIf (gtinNo.Length > 0) Then
                                    .DrawString(gtinNo, mStdFont, Brushes.Black, New RectangleF(mGtinPos, curPos.Y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                End If
                            End If

                            .DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Description, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, curPos.Y, mDescriptionWidth, sz.Height), mEllipsis)
                            If (mHsPos > 0) Then .DrawString(FormatHsNo(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Article.HSArticleNo), mStdFont, Brushes.Black, New RectangleF(mHsPos, curPos.Y, mHsWidth, mStdFont.GetHeight(e.Graphics)))
                            If (mCountryPos > 0) Then .DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Article.Manufacturer.Country.Alpha2, mStdFont, Brushes.Black, New RectangleF(mCountryPos, curPos.Y, mCountryWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                            .DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).Count.ToString("0.#"), mStdFont, Brushes.Black, New RectangleF(mCountPos, curPos.Y, mCountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                            .DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.DiscountedNetPrice.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mPricePos, curPos.Y, mPriceWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                            .DrawString((mOrderShipment.OrderShipmentLines(mCurrentPos).Count * mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.DiscountedNetPrice).ToString("n"), mStdFont, Brushes.Black, New RectangleF(mAmountPos, curPos.Y, mAmountWidth, mStdFont.GetHeight(e.Graphics)), mRight)

                            ' The total adds only rows actually drawn, each exactly once, because
                            ' mCurrentPos advances right after.
                            mTotalAmount += (mOrderShipment.OrderShipmentLines(mCurrentPos).Count * mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.DiscountedNetPrice)

                            curPos.Y += (sz.Height + 5)

                            mCurrentPos += 1
                        Else
                            Exit While
                        End If

                    Else
                        ' Zero-count lines are passed over without drawing or totalling.
                        mCurrentPos += 1
                    End If

                End While

                .DrawLine(Pens.Black, curPos.X, curPos.Y, pw, curPos.Y)
                curPos.Y += 5

                ' Every line has been printed. The total still needs one bold line of room; if it
                ' doesn't fit, another page is requested. That page repeats the header and rule
                ' and then carries the total.
                If mCurrentPos >= mOrderShipment.OrderShipmentLines.Count Then

                    If curPos.Y + mBldFont.GetHeight(e.Graphics) < e.PageSettings.PrintableArea.Height Then
                        ' The page count is known only on the last page, so "of n" appears only
                        ' here.
                        .DrawString("Page " & mCurrentPageNo & " of " & mCurrentPageNo, mStdFont, Brushes.Black, pw - 80, lastY)
                        e.HasMorePages = False
                        .DrawString("Total amount NOK: " & mTotalAmount.ToString("n"), mBldFont, Brushes.Black, New RectangleF(mDescriptionPos, curPos.Y, pw - mDescriptionPos, mBldFont.GetHeight(e.Graphics)), mRight)
                        ' With a single origin country there is no Origin column, so the country
                        ' is stated once at the left of the total row.
                        If (mCountries.Count = 1) Then
                            .DrawString("Origin: " + mCountries.First(), mBldFont, Brushes.Black, 0, curPos.Y)
                        End If
                    Else
                        e.HasMorePages = True
                    End If

                Else
                    ' On a page that ended early, only the current page number is shown, and
                    ' another page is requested.
                    .DrawString("Page" & mCurrentPageNo, mStdFont, Brushes.Black, pw - 80, lastY)
                    e.HasMorePages = True
                End If

            End With
        End Sub

        ''' <summary>
        ''' Formats an HS tariff number as two digits, two digits and the rest, so "85171200"
        ''' becomes "85.17.1200". Values shorter than six characters are returned unchanged.
        ''' </summary>
        Private Function FormatHsNo(value As String) As String
            If value.Length < 6 Then Return value
            Return String.Format("{0}.{1}.{2}", value.Substring(0, 2), value.Substring(2, 2), value.Substring(4))
        End Function

    End Class

End Class
