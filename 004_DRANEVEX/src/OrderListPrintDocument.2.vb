' Lays out a multi-page list of orders, and can also save it as a PDF and mail it. For each order
' it prints a header, its Info text, its PLInfo text under a box, and its order lines, and it can
' end with a per-article count summary. OnBeginPrint resets a set of cursor fields. OnPrintPage
' computes column positions on the first page, then walks orders, sections, lines and sub-steps,
' and returns with HasMorePages whenever the next piece would pass the footer limit. Because the
' cursors survive between calls, the next page redraws its header and resumes at the same order,
' section, line and character offset.
Imports PELLANOR
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.Drawing

Public Class OrderListPrintDocument
    Inherits PrintDocument

    ''' <summary>
    ''' Every date, number and resource string in the output is formatted with this Norwegian Bokmål
    ''' culture, whatever the thread culture is.
    ''' </summary>
    Private mCulture As CultureInfo = CultureInfo.GetCultureInfo("NB-no")

    Private mStdFont As Font
    Private mBldFont As Font
    Private mItlFont As Font
    Private mLrgFont As Font

    Private mRightAlign As StringFormat
    Private mCenterAlign As StringFormat

    ''' <summary>
    ''' Incremented once per OnPrintPage call, so it gives the "Side" number; OnBeginPrint resets it
    ''' to zero.
    ''' </summary>
    Private mPageCount As Integer


    ''' <summary>
    ''' Index into mOrderList of the order being printed, paired with its section step: 0 is the
    ''' header, 2 is Info, 3 is PLInfo and 4 is the lines. Step 1 has no case and just passes
    ''' through.
    ''' </summary>
    Private mCurrentOrder As Integer
    Private mCurrentOrderPos As Integer

    ''' <summary>
    ''' Index of the order line being printed, paired with its sub-step: 0 is the main row, 1 is
    ''' Info and 2 is PLInfo. After the orders are done, the summary reuses mCurrentLine as its row
    ''' index.
    ''' </summary>
    Private mCurrentLine As Integer
    Private mCurrentLinePos As Integer


    ''' <summary>
    ''' Character offset reached in the one text block that is split across pages. Only one block
    ''' can be split at a time, and it goes back to 0 once a block finishes, so the next block
    ''' starts from its first character.
    ''' </summary>
    Private mCurrentSubPosition As Integer

    ''' <summary>
    ''' Its Name or Logo is drawn at the top of each page, and it is passed to the footer helper.
    ''' </summary>
    Private mSetup As New Setup

    Private mOrderList As SmartList(Of Order)

    Private mFromDate As Date
    Private mToDate As Date

    Public Property IncludeSummary As Boolean
    ''' <summary>
    ''' When True, odd-indexed rows (the second, fourth and so on) get a WhiteSmoke background in
    ''' the order lines and in the summary.
    ''' </summary>
    Public Property Raster As Boolean = True

    ''' <summary>
    ''' Builds the fonts and alignment formats once per instance. The margins set here are in
    ''' hundredths of an inch, as PrintDocument uses.
    ''' </summary>
    Public Sub New(orderList As SmartList(Of Order), fromDate As Date, toDate As Date, includeSummary As Boolean)
        MyBase.New()

        mStdFont = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
        mBldFont = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
        mItlFont = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Italic, "Arial", 10)
        mLrgFont = PrintOrderDocument.GetFont("Calibri", 15, FontStyle.Regular, "Arial", 15)

        mOrderList = orderList
        mFromDate = fromDate
        mToDate = toDate
        Me.IncludeSummary = includeSummary

        ' FormatFlags is set to 0 so that no default flags are left on these formats; only the
        ' horizontal alignment differs between them.
        mRightAlign = New StringFormat
        mRightAlign.Alignment = StringAlignment.Far
        mRightAlign.FormatFlags = 0

        mCenterAlign = New StringFormat
        mCenterAlign.Alignment = StringAlignment.Center
        mCenterAlign.FormatFlags = 0

        ' With OriginAtMargins set, drawing coordinate 0,0 is the top-left of the 40-unit margin.
        ' That is why every position in OnPrintPage starts from 0.
        OriginAtMargins = True
        DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)

        DocumentName = "Leveringsoversikt"
    End Sub

    ''' <summary>
    ''' Renders every page into memory, puts the pages into a PDF temp file, hands that file to
    ''' SendMail as an attachment, and then tries to delete it.
    ''' </summary>
    Public Sub SendPdfInEmail()
        ' The preview controller keeps each page as an image instead of sending it to a printer;
        ' Print then runs OnBeginPrint and OnPrintPage as usual.
        Dim p As New PreviewPrintController()
        PrintController = p

        Print()

        ' GetTempFileName creates an empty file on disk. If there are no pages, nothing is written
        ' into it before it is attached.
        Dim FileName = System.IO.Path.GetTempFileName

        Dim info() As PreviewPageInfo = p.GetPreviewPageInfo()

        Dim file As SimpleMapi.FileInfo

        If info.Length > 0 Then
            ' The PDF takes the paper kind and orientation from the print settings. The first page
            ' image goes onto the page the document starts with, and each later image gets a
            ' NewPage first.
            Dim pdfDoc As New C1.C1Pdf.C1PdfDocument(DefaultPageSettings.PaperSize.Kind, DefaultPageSettings.Landscape)
            pdfDoc.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            pdfDoc.DrawImage(info(0).Image, pdfDoc.PageRectangle)
            For i = 1 To info.Length - 1
                pdfDoc.NewPage()
                pdfDoc.DrawImage(info(i).Image, pdfDoc.PageRectangle)
            Next
            pdfDoc.Save(FileName)
        End If
        ' Example name: DocumentName_20240131_0915.pdf, built from the current time. This is only
        ' the name shown for the attachment; PathName points at the temp file that was actually
        ' written.
        file.FileName = DocumentName & "_" & Now.ToString("yyyyMMdd_HHmm") & ".pdf"
        file.PathName = FileName

        ' Characters that are not allowed in file names, which can only come from DocumentName,
        ' are replaced with spaces.
        For Each Ch In IO.Path.GetInvalidFileNameChars()
            file.FileName = file.FileName.Replace(Ch, " ")
        Next

        SimpleMapi.SendMail(String.Empty, String.Empty, DocumentName, "Her er utskriften...", {file})
        ' Deleting the temp file is best effort, and any exception is dropped, so a locked file
        ' does not fail the send.
        Try
            IO.File.Delete(FileName)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resets every cursor before a print run, so that each Print call, including the one in
    ''' SendPdfInEmail, starts at the first order. Column widths and summary totals are not reset
    ''' here.
    ''' </summary>
    Protected Overrides Sub OnBeginPrint(e As System.Drawing.Printing.PrintEventArgs)
        mPageCount = 0

        mCurrentOrder = 0
        mCurrentLine = 0
        mCurrentOrderPos = 0
        mCurrentLinePos = 0

        mCurrentSubPosition = 0

        MyBase.OnBeginPrint(e)
    End Sub

    ''' <summary>
    ''' Draws one page. It draws the company logo or name, the title and date range, the page number
    ''' and the column header, and then continues the order walk from the saved cursors until it
    ''' reaches the end or the bottom limit.
    ''' </summary>
    Protected Overrides Sub OnPrintPage(e As System.Drawing.Printing.PrintPageEventArgs)
        ' Only preview rendering is shifted by the printer's hard margins; output sent to a real
        ' printer is not translated.
        If Me.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        MyBase.OnPrintPage(e)

        ' lBottom is the y limit above the footer block. Every fit check below compares against it
        ' before anything is drawn.
        Dim lBottom As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, Nothing)

        Dim lPageWidth As Single = e.MarginBounds.Width

        ' mArticleNoWidth is 0 only before the first layout, so the widths are measured once from
        ' all orders. The page width is passed to an Integer parameter, so it is rounded.
        If mArticleNoWidth = 0 Then CalculateColumnWidths(mOrderList, e, mCulture, lPageWidth)

        mPageCount += 1

        ' lTopPosition is an Integer, so each Single height added to it is rounded to whole units.
        Dim lTopPosition As Integer

        'Det første vi gjør, er å skrive selskapets navn.
        lTopPosition = 10

        If mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, mLrgFont, Brushes.Black, 0, lTopPosition)
        Else
            ' The logo is scaled to 40 units high, for example 400x100 becomes 160x40. If that
            ' width passes 260, the width is set to 260 and the height is recomputed: 1000x100
            ' gives 260x26.
            Dim logoheight As Integer = 40
            Dim logoWidth As Integer = CInt(logoHeight * mSetup.Logo.Width / mSetup.Logo.Height)
            If logoWidth > 260 Then
                logoWidth = 260
                logoHeight = CInt(logoWidth * mSetup.Logo.Height / mSetup.Logo.Width)
            End If
            Dim logoLeft As Integer = 0
            e.Graphics.DrawImage(mSetup.Logo, New RectangleF(logoLeft, lTopPosition, logoWidth, logoHeight))
        End If

        ' The title block starts at the top again, in a column that starts 350 units from the
        ' right edge, beside the logo.
        lTopPosition = 0

        e.Graphics.DrawString("Leveringsoversikt " & Now.ToString("g"), mBldFont, Brushes.Black, lPageWidth - 350, lTopPosition)
        lTopPosition += mBldFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(String.Format("Fra {0:g} til {1:g}", mFromDate, mToDate), mStdFont, Brushes.Black, lPageWidth - 350, lTopPosition)
        lTopPosition += mStdFont.GetHeight(e.Graphics)

        lTopPosition += 5

        e.Graphics.DrawString("Side " & mPageCount, mStdFont, Brushes.Black, New RectangleF(lPageWidth - 200, lTopPosition, 200, mStdFont.GetHeight(e.Graphics)), mRightAlign)
        lTopPosition += mStdFont.GetHeight(e.Graphics)

        ' A beige band as tall as one line sits behind the column captions. The unit caption is
        ' drawn only if some unit name has a non-zero width.
        e.Graphics.FillRectangle(Brushes.Beige, 0, lTopPosition, lPageWidth, mStdFont.GetHeight(e.Graphics))

        e.Graphics.DrawString("Varenr", mStdFont, Brushes.Black, mArticleNoPos, lTopPosition)
        e.Graphics.DrawString("Beskrivelse", mStdFont, Brushes.Black, mDescriptionPos, lTopPosition)
        e.Graphics.DrawString("Antall", mStdFont, Brushes.Black, mCountPos, lTopPosition)
        If mUnitWidth > 0 Then e.Graphics.DrawString("Enhet", mStdFont, Brushes.Black, mUnitPos, lTopPosition)

        lTopPosition += mStdFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, 0, lTopPosition, lPageWidth, lTopPosition)
        lTopPosition += 5

        ' Outer loop over orders, inner loop over section steps 0 to 4. Each Return leaves the
        ' step unchanged, so a section that did not fit is started again on the next page.
        While mCurrentOrder < mOrderList.Count
            While mCurrentOrderPos < 5
                Select Case mCurrentOrderPos
                    Case 0
                        ' Reserves bold-line heights for the order header before drawing any of
                        ' it: 2, plus 1 if there is a shipping method, plus 1 if there is a
                        ' delivery name. With both present and a line height of 18, it needs 72
                        ' units.
                        If lTopPosition + mBldFont.GetHeight(e.Graphics) * (2 + (If(mOrderList(mCurrentOrder).ShippingMethod.ID > 0, 1, 0)) + (If(String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).DeliveryName), 0, 1))) > lBottom Then
                            e.HasMorePages = True
                            Return
                        End If

                        ' First line: the delivery date on the left (nothing if it is Nothing),
                        ' the customer name with YourRef in parentheses if set, and the amount
                        ' right-aligned at the page's right edge.
                        e.Graphics.DrawString(mOrderList(mCurrentOrder).DeliveryDate?.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "g"), mCulture), mBldFont, Brushes.Black, 0, lTopPosition)
                        Dim lSubject As String = mOrderList(mCurrentOrder).Customer.Name
                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).YourRef) Then lSubject &= " (" & mOrderList(mCurrentOrder).YourRef & ")"
                        e.Graphics.DrawString(lSubject, mBldFont, Brushes.Black, mOrderHeadInfoPos, lTopPosition)
                        e.Graphics.DrawString(mOrderList(mCurrentOrder).Amount.ToString("n"), mBldFont, Brushes.Black, lPageWidth, lTopPosition, mRightAlign)
                        lTopPosition += mBldFont.GetHeight(e.Graphics)

                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & " " & mOrderList(mCurrentOrder).ID, mBldFont, Brushes.Black, 0, lTopPosition)
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & mOrderList(mCurrentOrder).Employee.Name & Space(4) & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & mOrderList(mCurrentOrder).Reference, mBldFont, Brushes.Black, mOrderHeadInfoPos, lTopPosition)
                        lTopPosition += mBldFont.GetHeight(e.Graphics)

                        ' Address choice: use the delivery address if a delivery name is set, else
                        ' the customer's visiting address if that is not blank, else the mailing
                        ' address. DivideBy drops empty parts, and Prefix drops the phone label
                        ' when there is no phone.
                        If Not (String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).DeliveryName)) Then
                            e.Graphics.DrawString(DivideBy(", ", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_DeliverTo", mCulture) & ": " & mOrderList(mCurrentOrder).DeliveryName, mOrderList(mCurrentOrder).DeliveryAddress1, mOrderList(mCurrentOrder).DeliveryAddress2, DivideBy(" ", mOrderList(mCurrentOrder).DeliveryZip, mOrderList(mCurrentOrder).DeliveryCity), Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", mOrderList(mCurrentOrder).DeliveryPhone)), mBldFont, Brushes.Black, mOrderHeadInfoPos, lTopPosition)
                        ElseIf Not (String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).Customer.VisitingAddress)) Then
                            e.Graphics.DrawString(DivideBy(", ", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_OrderedByAddress", mCulture) & ": " & mOrderList(mCurrentOrder).Customer.VisitingAddress, DivideBy(" ", mOrderList(mCurrentOrder).Customer.VisitingZip, mOrderList(mCurrentOrder).Customer.VisitingCity), Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", DivideBy(", ", mOrderList(mCurrentOrder).Customer.Phone, mOrderList(mCurrentOrder).Customer.Telephone))), mBldFont, Brushes.Black, mOrderHeadInfoPos, lTopPosition)
                        Else
                            e.Graphics.DrawString(DivideBy(", ", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_OrderedByAddress", mCulture) & ": " & mOrderList(mCurrentOrder).Customer.MailingAddress, mOrderList(mCurrentOrder).Customer.MailingAddress2, DivideBy(" ", mOrderList(mCurrentOrder).Customer.MailingZip, mOrderList(mCurrentOrder).Customer.MailingCity), Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", DivideBy(", ", mOrderList(mCurrentOrder).Customer.Phone, mOrderList(mCurrentOrder).Customer.Telephone))), mBldFont, Brushes.Black, mOrderHeadInfoPos, lTopPosition)
                        End If
                        lTopPosition += mBldFont.GetHeight(e.Graphics)

                        ' The shipping method line is printed only for an ID above 0. This matches
                        ' the extra line counted in the fit check.
                        If mOrderList(mCurrentOrder).ShippingMethod.ID > 0 Then
                            e.Graphics.DrawString(DivideBy(": ", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ShippingMethod", mCulture), mOrderList(mCurrentOrder).ShippingMethod.Name), mBldFont, Brushes.Black, mOrderHeadInfoPos, lTopPosition)
                            lTopPosition += mBldFont.GetHeight(e.Graphics)
                        End If
                    ' The Info text wraps in the span from the description column to the amount
                    ' column. If it overruns the page, the rest continues on the next page from
                    ' mCurrentSubPosition.
                    Case 2
                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).Info) Then
                            ' The check only needs room for one italic line; the measurement below
                            ' then limits the text to the space that is left.
                            If lTopPosition + mItlFont.GetHeight(e.Graphics) > lBottom Then
                                e.HasMorePages = True

                                Return
                            End If

                            Dim lText As String

                            ' On a resumed page, Substring skips the characters already printed.
                            ' For example, a 500-character text that fitted 320 characters resumes
                            ' at index 320.
                            If mCurrentSubPosition = 0 Then
                                lText = mOrderList(mCurrentOrder).Info
                            Else
                                lText = mOrderList(mCurrentOrder).Info.Substring(mCurrentSubPosition)
                            End If

                            ' LineLimit keeps MeasureString and DrawString to whole lines inside
                            ' the height, so lChars counts exactly the characters that were drawn.
                            Dim lPrintFormat As New StringFormat(StringFormatFlags.LineLimit)

                            ' The tab stop width is the width of seven zero digits in the italic
                            ' font, so tabbed text lines up in columns.
                            lPrintFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})

                            Dim lChars, lLines As Integer

                            Dim lSize As SizeF = e.Graphics.MeasureString(lText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, lBottom - lTopPosition), lPrintFormat, lChars, lLines)
                            e.Graphics.DrawString(lText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, lTopPosition), lSize), lPrintFormat)

                            ' If lChars is smaller than the length, the offset moves forward by
                            ' lChars and the page ends. Once a remainder fits completely, the
                            ' offset goes back to 0 and the section is finished.
                            If lChars < lText.Length Then
                                mCurrentSubPosition += lChars
                                e.HasMorePages = True

                                Return
                            Else
                                mCurrentSubPosition = 0
                            End If

                            lTopPosition += lSize.Height
                        End If

                    ' Same splitting as Info, but the description box helper draws first and its
                    ' returned height moves the text down. The box is drawn again above each
                    ' continued part.
                    Case 3
                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).PLInfo) Then
                            If lTopPosition + mItlFont.GetHeight(e.Graphics) > lBottom Then
                                e.HasMorePages = True

                                Return
                            End If

                            Dim lText As String

                            If mCurrentSubPosition = 0 Then
                                lText = mOrderList(mCurrentOrder).PLInfo
                            Else
                                lText = mOrderList(mCurrentOrder).PLInfo.Substring(mCurrentSubPosition)
                            End If

                            Dim lPrintFormat As New StringFormat(StringFormatFlags.LineLimit)
                            lPrintFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})
                            Dim lChars, lLines As Integer

                            Dim lSize As SizeF = e.Graphics.MeasureString(lText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, lBottom - lTopPosition), lPrintFormat, lChars, lLines)

                            lTopPosition += PrintOrderDocument.DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, lTopPosition), lSize), Nothing, 0, 0)

                            e.Graphics.DrawString(lText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, lTopPosition), lSize), lPrintFormat)

                            If lChars < lText.Length Then
                                mCurrentSubPosition += lChars
                                e.HasMorePages = True

                                Return
                            Else
                                mCurrentSubPosition = 0
                            End If

                            lTopPosition += lSize.Height + 5
                        End If

                    ' Walks the order's lines. When the lines are done, mCurrentLine goes back to
                    ' 0 so that the next order starts at its first line.
                    Case 4
                        While mCurrentLine < mOrderList(mCurrentOrder).OrderLines.Count
                            While mCurrentLinePos < 2
                                Select Case mCurrentLinePos
                                    Case 0
                                        ' The row height comes from the description wrapped to the
                                        ' description column width. If it does not fit, the whole
                                        ' row moves to the next page.
                                        Dim lSize As SizeF = e.Graphics.MeasureString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Description, mStdFont, CInt(mDescriptionWidth))

                                        If lTopPosition + lSize.Height > lBottom Then
                                            e.HasMorePages = True
                                            Return
                                        End If

                                        If Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                            e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0.0F, lTopPosition, lPageWidth, lSize.Height)
                                        End If

                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).ArticleNo, mStdFont, Brushes.Black, mArticleNoPos, lTopPosition)
                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Description, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, lTopPosition, mDescriptionWidth, lSize.Height))
                                        ' The count is formatted with up to three decimals and a
                                        ' comma decimal separator: 2.5 prints as 2,5 and 3 prints
                                        ' as 3. It is right-aligned in the count column.
                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Count.ToString("0.###", mCulture), mStdFont, Brushes.Black, New RectangleF(mCountPos, lTopPosition, mCountWidth, mStdFont.Height), mRightAlign)
                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Article.Unit.Name, mStdFont, Brushes.Black, mUnitPos, lTopPosition)

                                        lTopPosition += lSize.Height

                                    ' Line Info is shaded like its own row, so an odd row and its
                                    ' note share one background band.
                                    Case 1
                                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Info) Then
                                            If lTopPosition + mItlFont.GetHeight(e.Graphics) > lBottom Then
                                                e.HasMorePages = True

                                                Return
                                            End If

                                            Dim lText As String

                                            If mCurrentSubPosition = 0 Then
                                                lText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Info
                                            Else
                                                lText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Info.Substring(mCurrentSubPosition)
                                            End If

                                            Dim lPrintFormat As New StringFormat(StringFormatFlags.LineLimit)
                                            lPrintFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})
                                            Dim lChars, lLines As Integer

                                            Dim lSize As SizeF = e.Graphics.MeasureString(lText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, lBottom - lTopPosition), lPrintFormat, lChars, lLines)

                                            If Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0.0F, lTopPosition, lPageWidth, lSize.Height)
                                            End If

                                            e.Graphics.DrawString(lText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, lTopPosition), lSize), lPrintFormat)

                                            If lChars < lText.Length Then
                                                mCurrentSubPosition += lChars
                                                e.HasMorePages = True

                                                Return
                                            Else
                                                mCurrentSubPosition = 0
                                            End If

                                            lTopPosition += lSize.Height
                                        End If

                                    ' Line PLInfo is drawn under the description box without the
                                    ' row shading, and a 5-unit gap follows it.
                                    Case 2
                                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).PLInfo) Then
                                            If lTopPosition + mItlFont.GetHeight(e.Graphics) > lBottom Then
                                                e.HasMorePages = True

                                                Return
                                            End If

                                            Dim lText As String

                                            If mCurrentSubPosition = 0 Then
                                                lText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).PLInfo
                                            Else
                                                lText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).PLInfo.Substring(mCurrentSubPosition)
                                            End If

                                            Dim lPrintFormat As New StringFormat(StringFormatFlags.LineLimit)
                                            lPrintFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})
                                            Dim lChars, lLines As Integer

                                            Dim lSize As SizeF = e.Graphics.MeasureString(lText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, lBottom - lTopPosition), lPrintFormat, lChars, lLines)

                                            lTopPosition += PrintOrderDocument.DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, lTopPosition), lSize), Nothing, 0, 0)

                                            e.Graphics.DrawString(lText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, lTopPosition), lSize), lPrintFormat)

                                            If lChars < lText.Length Then
                                                mCurrentSubPosition += lChars
                                                e.HasMorePages = True

                                                Return
                                            Else
                                                mCurrentSubPosition = 0
                                            End If

                                            lTopPosition += lSize.Height + 5
                                        End If
                                End Select

                                mCurrentLinePos += 1
                            End While

                            ' Moves to the next line's main row. mCurrentLinePos must go back to
                            ' 0, or the next line would skip its row.
                            mCurrentLinePos = 0
                            mCurrentLine += 1
                        End While

                        mCurrentLine = 0
                End Select

                mCurrentOrderPos += 1
            End While

            ' The next order starts at its header step, 20 units below the previous order.
            mCurrentOrderPos = 0
            mCurrentOrder += 1

            lTopPosition += 20
        End While

        ' At this point both mCurrentOrderPos and mCurrentLine are 0 again, so the summary uses
        ' them as its own step and row cursors. A summary that runs across pages resumes correctly
        ' because the order loop no longer runs.
        If IncludeSummary Then
            CalculateSummary()

            ' Step 0 is the summary caption and step 1 is the rows. The caption is only redrawn on
            ' a later page if it did not fit the first time.
            While mCurrentOrderPos < 2
                Select Case mCurrentOrderPos
                    Case 0
                        If lTopPosition + mBldFont.GetHeight(e.Graphics) > lBottom Then
                            e.HasMorePages = True
                            Return
                        End If

                        e.Graphics.DrawString("Antall pr vare", mBldFont, Brushes.Black, 0, lTopPosition)
                        lTopPosition += mBldFont.GetHeight(e.Graphics)

                    Case 1
                        ' Copies the totals into an array on each page so that mCurrentLine can
                        ' index the rows in the same order each time.
                        Dim lList(mArticleCounts.Count - 1) As ArticleCount
                        mArticleCounts.Values.CopyTo(lList, 0)

                        ' Each article row is laid out like an order line. The height comes from
                        ' the article name wrapped to the description width, and a row that does
                        ' not fit moves to the next page.
                        While mCurrentLine < mArticleCounts.Count
                            Dim lSize As SizeF = e.Graphics.MeasureString(lList(mCurrentLine).article.Name, mStdFont, CInt(mDescriptionWidth))

                            If lTopPosition + lSize.Height > lBottom Then
                                e.HasMorePages = True
                                Return
                            End If

                            If Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0.0F, lTopPosition, lPageWidth, lSize.Height)
                            End If

                            e.Graphics.DrawString(lList(mCurrentLine).article.ArticleNo, mStdFont, Brushes.Black, mArticleNoPos, lTopPosition)
                            e.Graphics.DrawString(lList(mCurrentLine).article.Name, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, lTopPosition, mDescriptionWidth, lSize.Height))
                            e.Graphics.DrawString(lList(mCurrentLine).count.ToString("0.###", mCulture), mStdFont, Brushes.Black, New RectangleF(mCountPos, lTopPosition, mCountWidth, mStdFont.Height), mRightAlign)
                            e.Graphics.DrawString(lList(mCurrentLine).article.Unit.Name, mStdFont, Brushes.Black, mUnitPos, lTopPosition)

                            lTopPosition += lSize.Height

                            mCurrentLine += 1
                        End While
                End Select

                mCurrentOrderPos += 1
            End While
        End If
    End Sub

    ''' <summary>
    ''' The column layout fields below are set by CalculateColumnWidths and read by OnPrintPage.
    ''' They all grow as running maximums, starting from 0.
    ''' </summary>
    Private mAmountWidth As Single

    Private mArticleNoWidth As Single
    Private mArticleNoPos As Single

    Private mDescriptionWidth As Single
    Private mDescriptionPos As Single

    Private mCountWidth As Single
    Private mCountPos As Single

    Private mUnitWidth As Single
    Private mUnitPos As Single

    Private mAmountPos As Single
    Private mAmountText As String

    Private mDeliveryDateWidth As Single
    Private mOrderHeadInfoPos As Single

    ''' <summary>
    ''' Measures the widest amount, delivery date, article number, count and unit across all orders,
    ''' and the column caption strings, and then sets the column positions. Article number and
    ''' description are placed from the left; amount, unit and count are placed leftwards from
    ''' rightMargin.
    ''' </summary>
    Private Sub CalculateColumnWidths(ByVal orders As SmartList(Of Order), ByVal e As PrintPageEventArgs, ByVal Culture As CultureInfo, ByVal rightMargin As Integer)
        mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture)

        ' The unit cache is filled while lines are measured and is cleared in Finally, even if
        ' measuring throws. The exception is rethrown as it is.
        Cache(Of Unit).FillCache(New SmartList(Of Unit)(True))

        Dim lWidth As Single

        Try
            Dim lSize As SizeF

            For Each lOrder In orders
                lSize = e.Graphics.MeasureString(lOrder.Amount.ToString("n", Culture), mStdFont)
                lWidth = lSize.Width
                If lWidth > mAmountWidth Then mAmountWidth = lWidth

                If lOrder.DeliveryDate IsNot Nothing Then
                    lSize = e.Graphics.MeasureString(lOrder.DeliveryDate?.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "g"), mCulture), mBldFont)
                    lWidth = lSize.Width
                    If lWidth > mDeliveryDateWidth Then mDeliveryDateWidth = lWidth
                End If

                For Each lLine In lOrder.OrderLines
                    lSize = e.Graphics.MeasureString(lLine.ArticleNo, mStdFont)
                    lWidth = lSize.Width
                    If lWidth > mArticleNoWidth Then mArticleNoWidth = lWidth

                    lSize = e.Graphics.MeasureString(lLine.Count.ToString("0.###", Culture), mStdFont)
                    lWidth = lSize.Width
                    If lWidth > mCountWidth Then mCountWidth = lWidth

                    lSize = e.Graphics.MeasureString(lLine.Article.Unit.Name, mStdFont)
                    lWidth = lSize.Width
                    If lWidth > mUnitWidth Then mUnitWidth = lWidth
                Next
            Next
        Catch ex As Exception
            Throw
        Finally
            Cache(Of Unit).ClearCache()
        End Try

        Dim lSize1 As SizeF

        lSize1 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), mStdFont)
        lWidth = lSize1.Width
        If lWidth > mArticleNoWidth Then mArticleNoWidth = lWidth

        lSize1 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), mStdFont)
        lWidth = lSize1.Width
        If lWidth > mDescriptionWidth Then mDescriptionWidth = lWidth

        lSize1 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), mStdFont)
        lWidth = lSize1.Width
        If lWidth > mCountWidth Then mCountWidth = lWidth

        lSize1 = e.Graphics.MeasureString(mAmountText, mStdFont)
        lWidth = lSize1.Width
        If lWidth > mAmountWidth Then mAmountWidth = lWidth

        ' Order header text starts 20 units to the right of the widest delivery date.
        mOrderHeadInfoPos = mDeliveryDateWidth + 20

        Dim lPosition As Single = 0

        mArticleNoPos = lPosition
        lPosition += mArticleNoWidth + 10
        mDescriptionPos = lPosition

        ' Example with rightMargin 747: an amount width of 60 gives amount at 687. A unit width of
        ' 30 gives unit at 637, a count width of 40 gives count at 587, and with an article number
        ' width of 50 the description column runs from 60 to 577, 517 wide.
        lPosition = rightMargin

        mAmountPos = lPosition - mAmountWidth
        lPosition = mAmountPos - 20

        ' With no measurable unit names, the unit column takes no space, and count sits 20 units
        ' left of the amount.
        If mUnitWidth > 0 Then
            mUnitPos = lPosition - mUnitWidth
            lPosition = mUnitPos - 10
        End If
        mCountPos = lPosition - mCountWidth
        lPosition = mCountPos - 10

        ' This overwrites the maximum taken from the caption, so the description gets whatever
        ' width is left between the article number and the count.
        mDescriptionWidth = lPosition - mDescriptionPos
    End Sub

    ''' <summary>
    ''' Maps Article.ID to the total count over all orders. It stays Nothing until the summary is
    ''' first printed.
    ''' </summary>
    Private mArticleCounts As Dictionary(Of Integer, ArticleCount)

    ''' <summary>
    ''' Builds the totals only once per instance, so later print runs reuse the same totals.
    ''' Example: article 7 on two lines with counts 2 and 3.5 gives a total of 5.5.
    ''' </summary>
    Private Sub CalculateSummary()
        If mArticleCounts Is Nothing Then
            mArticleCounts = New Dictionary(Of Integer, ArticleCount)

            For Each lOrder In mOrderList
                For Each lLine In lOrder.OrderLines
                    ' Because ArticleCount is a class, the indexer returns the stored object, and
                    ' += updates it in place.
                    If mArticleCounts.ContainsKey(lLine.Article.ID) Then
                        mArticleCounts(lLine.Article.ID).count += lLine.Count
                    Else
                        mArticleCounts(lLine.Article.ID) = New ArticleCount With {.article = lLine.Article, .count = lLine.Count}
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' A mutable holder for an article and its summed count, which lets totals be added to while
    ''' stored in the dictionary.
    ''' </summary>
    Private Class ArticleCount
        Public article As Article
        Public count As Decimal
    End Class

    ''' <summary>
    ''' Joins the non-empty values with Divider. For example, DivideBy(", ", "A", "", Nothing, "B")
    ''' gives "A, B". Whitespace-only values are kept, and if no values are left the result is an
    ''' empty string.
    ''' </summary>
    Private Function DivideBy(Divider As String, ParamArray value() As String) As String
        Dim list As New List(Of String)

        For Each s As String In value
            If Not String.IsNullOrEmpty(s) Then
                list.Add(s)
            End If
        Next

        Return Join(list.ToArray, Divider)
    End Function

    ''' <summary>
    ''' Returns value unchanged when it is null or empty, so a missing phone number adds no label
    ''' and DivideBy then drops it.
    ''' </summary>
    Private Function Prefix(Pre As String, value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return Pre & value
    End Function
End Class
