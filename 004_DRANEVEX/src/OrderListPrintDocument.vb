' Lays out a list of orders as a paginated delivery overview and can turn that output into a PDF
' that is mailed as an attachment. OnBeginPrint resets a set of cursor fields. Each OnPrintPage
' call draws a page header, then resumes drawing orders, their parts, their order lines and
' comment text from where the cursor stopped. It returns with HasMorePages set whenever the next
' piece would pass the bottom limit. Column positions are measured once from the data on the first
' page and shared by all later pages. An optional per-article summary is built once from all order
' lines and printed after the last order.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports C1.C1Pdf
Imports PELLANOR

''' <summary>
''' Derives from PrintDocument so the standard print and preview controllers drive it page by
''' page through OnBeginPrint and OnPrintPage.
''' </summary>
Public Class OrderListPrintDocument
    Inherits Printing.PrintDocument

    ''' <summary>
    ''' Fixed culture used for resource strings, dates and counts, independent of the current
    ''' thread's culture.
    ''' </summary>
    Private mCulture As System.Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("NB-no")
    ''' <summary>
    ''' Fonts are built once per document: standard for column text, bold for order headings and
    ''' the page title, italic for comment text, and large for the company name when no logo is
    ''' set.
    ''' </summary>
    Private mStdFont As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
    Private mBldFont As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
    Private mItlFont As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Italic, "Arial", 10)
    Private mLrgFont As Font = PrintOrderDocument.GetFont("Calibri", 15, FontStyle.Regular, "Arial", 15)
    Private mRightAlign As StringFormat 'For right aligned printing
    Private mCenterAlign As StringFormat 'For center aligned printing
    ''' <summary>
    ''' Page number shown in the header; incremented at the top of every OnPrintPage and reset
    ''' in OnBeginPrint.
    ''' </summary>
    Private mPageCount As Integer
    ''' <summary>
    ''' Print cursor kept between OnPrintPage calls: index into mOrderList of the order being
    ''' drawn.
    ''' </summary>
    Private mCurrentOrder As Integer
    ''' <summary>
    ''' Which part of the current order is next: 0 heading, 1 reference, 2 comment, 3 internal
    ''' comment, 4 order lines; during the summary it is reused as 0 heading, 1 rows.
    ''' </summary>
    Private mCurrentOrderPos As Integer
    ''' <summary>
    ''' Index of the next order line in the current order, or of the next summary row once all
    ''' orders are done.
    ''' </summary>
    Private mCurrentLine As Integer
    ''' <summary>
    ''' Part of the current order line that is next: 0 the line itself, 1 its comment.
    ''' </summary>
    Private mCurrentLinePos As Integer
    ''' <summary>
    ''' Character offset into the comment text being printed; non-zero only while a comment is
    ''' split across pages, and set back to 0 once that comment is finished.
    ''' </summary>
    Private mCurrentSubPosition As Integer

    ''' <summary>
    ''' Company settings that supply the logo and name for the header and are passed to
    ''' PrintHelper for the footer.
    ''' </summary>
    Private mSetup As Setup = New Setup()
    Private mOrderList As SmartList(Of Order)
    Private mFromDate As Date
    Private mToDate As Date
    ''' <summary>
    ''' When True, a per-article count list follows the last order.
    ''' </summary>
    Public Property IncludeSummary As Boolean
    ''' <summary>
    ''' When True, odd-indexed order lines and summary rows get a WhiteSmoke background band.
    ''' </summary>
    Public Property Raster As Boolean = True

    ''' <summary>
    ''' Column widths and x positions, all relative to the left margin. CalculateColumnWidths
    ''' fills them on the first page and nothing resets them, so later prints of the same
    ''' instance reuse them.
    ''' </summary>
    Private mArticleNoWidth As Single
    Private mArticleNoPos As Single
    Private mDescriptionWidth As Single
    Private mDescriptionPos As Single
    Private mCountWidth As Single
    Private mCountPos As Single
    Private mUnitWidth As Single
    Private mUnitPos As Single
    Private mAmountWidth As Single
    Private mAmountPos As Single
    Private mAmountText As String
    Private mDeliveryDateWidth As Single
    ''' <summary>
    ''' x where the second column of the order heading starts.
    ''' </summary>
    Private mOrderHeadInfoPos As Single

    ''' <summary>
    ''' Article ID mapped to its accumulated count; Nothing until CalculateSummary first runs.
    ''' </summary>
    Private mArticleCounts As Dictionary(Of Integer, ArticleCount)

    ''' <summary>
    ''' Pairs the first Article seen for an ID with the sum of its line counts.
    ''' </summary>
    Private Class ArticleCount
        Public article As Article
        Public count As Decimal
    End Class

    ''' <summary>
    ''' Keeps the caller's order list by reference and reads it while pages are drawn. Margins
    ''' are 40 hundredths of an inch on every side, and OriginAtMargins makes (0,0) the top-left
    ''' of the margin area, which is why OnPrintPage can use MarginBounds.Width as the right
    ''' edge.
    ''' </summary>
    Public Sub New(ByVal orderList As SmartList(Of Order), ByVal fromDate As Date, ByVal toDate As Date, ByVal includeSummary As Boolean)
        mOrderList = orderList
        mFromDate = fromDate
        mToDate = toDate
        Me.IncludeSummary = includeSummary
        mRightAlign = New StringFormat()
        mRightAlign.Alignment = StringAlignment.Far
        ' No format flags, so text drawn in a rectangle may wrap; when drawn at a point, Far
        ' alignment makes the text end at the given x.
        mRightAlign.FormatFlags = 0
        mCenterAlign = New StringFormat()
        mCenterAlign.Alignment = StringAlignment.Center
        mCenterAlign.FormatFlags = 0
        OriginAtMargins = True
        DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
        DocumentName = "Leveringsoversikt"
    End Sub

    ''' <summary>
    ''' Runs the whole print into memory, converts the pages to a PDF and opens a mail with it
    ''' attached. Because it calls Print, OnBeginPrint resets the cursor first, so it also works
    ''' after a normal print of the same instance.
    ''' </summary>
    Public Sub SendPdfInEmail()

        Dim printController As PreviewPrintController = New PreviewPrintController()
        Dim Filename As String
        Dim attachment As SimpleMapi.FileInfo
        Dim pdfDoc As C1PdfDocument
        ' A PreviewPrintController keeps each page as an image instead of sending it to a
        ' printer.
        Me.PrintController = printController

        Me.Print()

        ' GetTempFileName creates an empty file and returns its path; the PDF is saved over it
        ' below.
        Filename = Path.GetTempFileName()

        Dim pageInfo As PreviewPageInfo() = printController.GetPreviewPageInfo()

        ' When no pages were produced no PDF is saved, and the empty temporary file is what
        ' gets attached.
        If pageInfo.Length > 0 Then
            ' PDF page size and orientation follow the document's default page settings, and
            ' each page image is stretched to fill the whole PDF page.
            pdfDoc = New C1PdfDocument(Me.DefaultPageSettings.PaperSize.Kind, Me.DefaultPageSettings.Landscape)
            pdfDoc.FontType = FontTypeEnum.Embedded

            pdfDoc.DrawImage(pageInfo(0).Image, pdfDoc.PageRectangle)
            For I As Integer = 1 To pageInfo.Length - 1
                pdfDoc.NewPage()
                pdfDoc.DrawImage(pageInfo(I).Image, pdfDoc.PageRectangle)
            Next

            pdfDoc.Save(Filename)
        End If

        ' Attachment name is the document name plus a minute-resolution timestamp in
        ' yyyyMMdd_HHmm form; characters not allowed in file names are then replaced with
        ' spaces.
        attachment.FileName = Me.DocumentName & "_" & Now.ToString("yyyyMMdd_HHmm") & ".pdf"
        attachment.PathName = Filename
        For Each ch As Char In Path.GetInvalidFileNameChars()
            attachment.FileName = attachment.FileName.Replace(ch, " ")
        Next
        ' Empty strings are passed as the first two arguments, the document name is used as
        ' the subject, and the PDF is the single attachment.
        SimpleMapi.SendMail(String.Empty, String.Empty, Me.DocumentName, "Her er utskriften...", New SimpleMapi.FileInfo() {attachment})
        ' The temporary file is removed after SendMail returns; any failure to delete it is
        ' ignored.
        Try
            File.Delete(Filename)
        Catch ex As System.Exception
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Resets every cursor field so each Print call starts at the first order on page 1.
    ''' mArticleCounts and the column widths are not reset here.
    ''' </summary>
    Protected Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
        mPageCount = 0
        mCurrentOrder = 0
        mCurrentLine = 0
        mCurrentOrderPos = 0
        mCurrentLinePos = 0
        mCurrentSubPosition = 0
        MyBase.OnBeginPrint(e)
    End Sub

    ''' <summary>
    ''' Draws one page. Every piece first checks that it fits above bottomArea; if not, it sets
    ''' HasMorePages and returns without advancing the cursor, so the next call redraws the
    ''' header and retries that same piece. A piece that was drawn moves the cursor on.
    ''' </summary>
    Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)

        ' Only when rendering to a preview controller, as SendPdfInEmail does, the origin is
        ' shifted further by the printer's hard margins.
        If Me.PrintController.IsPreview = True Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        MyBase.OnPrintPage(e)
        Dim bottomArea As Single
        Dim rightMargin As Single
        Dim y As Single

        ' PrintHelper draws the company footer; its return value is used as the lowest y any
        ' content may reach on this page.
        bottomArea = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, Nothing)
        ' With OriginAtMargins, x = 0 is the left margin, so the margin width is the x of the
        ' right margin.
        rightMargin = e.MarginBounds.Width

        ' Zero only before the first measurement, so columns are calculated on the first page
        ' and shared by the rest.
        If mArticleNoWidth = 0 Then
            CalculateColumnWidths(mOrderList, e, mCulture, rightMargin)
        End If

        '************************************************
        'Print header
        '************************************************
        mPageCount += 1
        y = 10
        If mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, mLrgFont, Brushes.Black, 0, y)
        Else
            ' Logo is scaled to 40 units high with its aspect ratio kept; if that makes it
            ' wider than 260, width is clamped and height recomputed. Example: an 800x100 logo
            ' gives w = 320, so w becomes 260 and h = 260*100\800 = 32 with integer division.
            Dim h As Integer = 40
            Dim w As Integer
            w = (h * mSetup.Logo.Width) \ mSetup.Logo.Height
            If w > 260 Then
                w = 260
                h = (w * mSetup.Logo.Height) \ mSetup.Logo.Width
            End If
            Dim x As Integer = 0
            e.Graphics.DrawImage(mSetup.Logo, New RectangleF(x, y, w, h))
        End If
        ' Title block starts again at the top, 350 units left of the right margin, independent
        ' of the logo height.
        y = 0
        e.Graphics.DrawString("Leveringsoversikt " & Now.ToString("g"), mBldFont, Brushes.Black, rightMargin - 350, y)
        y += mBldFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(String.Format("Fra {0:g} til {1:g}", mFromDate, mToDate), mStdFont, Brushes.Black, rightMargin - 350, y)
        y += mStdFont.GetHeight(e.Graphics)
        y += 5
        ' Page number is right-aligned in a 200-wide box ending at the right margin.
        e.Graphics.DrawString("Side " & mPageCount, mStdFont, Brushes.Black, New RectangleF(rightMargin - 200, y, 200, mStdFont.GetHeight(e.Graphics)), mRightAlign)
        y = y + mStdFont.GetHeight(e.Graphics)
        ' Beige band behind the column headings, one standard line high.
        e.Graphics.FillRectangle(Brushes.Beige, 0, y, rightMargin, mStdFont.GetHeight(e.Graphics))
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", mCulture), mStdFont, Brushes.Black, mArticleNoPos, y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", mCulture), mStdFont, Brushes.Black, mDescriptionPos, y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", mCulture), mStdFont, Brushes.Black, mCountPos, y)
        ' The Unit heading only appears when some order line had a unit name with measurable
        ' width.
        If mUnitWidth > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Unit", mCulture), mStdFont, Brushes.Black, mUnitPos, y)
        End If
        y = y + mStdFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, 0, y, rightMargin, y)
        ' Half a line of space below the rule; backslash is integer division, so the gap is a
        ' whole number.
        y = y + mStdFont.GetHeight(e.Graphics) \ 2


        ' Outer loop over orders, inner loop over the five order parts; each part either
        ' finishes and advances mCurrentOrderPos or returns for a new page.
        Do While mCurrentOrder < mOrderList.Count
            Do While mCurrentOrderPos < 5
                Select Case mCurrentOrderPos

                    Case 0 'Print order info
                        ' The heading is kept together: it needs 2 bold lines, plus one if
                        ' there is a shipping method and one if DeliveryName is filled.
                        ' Example: shipping ID 3 with an empty DeliveryName needs 3 lines.
                        If y + mBldFont.GetHeight(e.Graphics) * (2 + If(mOrderList(mCurrentOrder).ShippingMethod.ID > 0, 1, 0) +
                            If(String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).DeliveryName), 0, 1)) > bottomArea Then
                            e.HasMorePages = True
                            Return
                        End If
                        ' Date uses the custom format configured for Order.DeliveryDate, with
                        ' g as the default; ?. yields Nothing when the order has no delivery
                        ' date.
                        e.Graphics.DrawString(mOrderList(mCurrentOrder).DeliveryDate?.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "g"), mCulture), mBldFont, Brushes.Black, 0, y)
                        Dim s As String = mOrderList(mCurrentOrder).Customer.Name
                        ' YourRef, when present, is appended in parentheses after the customer
                        ' name.
                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).YourRef) Then s &= " (" & mOrderList(mCurrentOrder).YourRef & ")"
                        e.Graphics.DrawString(s, mBldFont, Brushes.Black, mOrderHeadInfoPos, y)
                        ' Order amount uses the n format and is right-aligned so it ends at
                        ' the right margin.
                        e.Graphics.DrawString(mOrderList(mCurrentOrder).Amount.ToString("n"), mBldFont, Brushes.Black, rightMargin, y, mRightAlign)
                        y += mBldFont.GetHeight(e.Graphics)
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & " " & mOrderList(mCurrentOrder).ID, mBldFont, Brushes.Black, 0, y)
                        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & mOrderList(mCurrentOrder).Employee.Name & Space(4) & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", mCulture) & ": " & mOrderList(mCurrentOrder).Reference, mBldFont, Brushes.Black, mOrderHeadInfoPos, y)
                        y += mBldFont.GetHeight(e.Graphics)
                        ' Address line choice: a filled DeliveryName gives the delivery
                        ' address; otherwise the customer's visiting address if present;
                        ' otherwise the mailing address. DivideBy drops empty parts, and
                        ' Prefix adds the phone label only when a phone exists.
                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).DeliveryName) Then
                            e.Graphics.DrawString(
                                DivideBy(", ",
                                    My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_DeliverTo", mCulture) & ": " & mOrderList(mCurrentOrder).DeliveryName,
                                    mOrderList(mCurrentOrder).DeliveryAddress1,
                                    mOrderList(mCurrentOrder).DeliveryAddress2,
                                    DivideBy(" ", mOrderList(mCurrentOrder).DeliveryZip, mOrderList(mCurrentOrder).DeliveryCity),
                                    Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ", mOrderList(mCurrentOrder).DeliveryPhone)),
                                mBldFont, Brushes.Black, mOrderHeadInfoPos, y)
                        ElseIf Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).Customer.VisitingAddress) Then
                            ' Phone and Telephone are joined first, so a customer with both
                            ' shows them separated by a comma after a single label.
                            e.Graphics.DrawString(
                                DivideBy(", ",
                                    My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_OrderedByAddress", mCulture) & ": " & mOrderList(mCurrentOrder).Customer.VisitingAddress,
                                    DivideBy(" ", mOrderList(mCurrentOrder).Customer.VisitingZip, mOrderList(mCurrentOrder).Customer.VisitingCity),
                                    Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ",
                                        DivideBy(", ", mOrderList(mCurrentOrder).Customer.Phone, mOrderList(mCurrentOrder).Customer.Telephone))),
                                mBldFont, Brushes.Black, mOrderHeadInfoPos, y)
                        Else
                            e.Graphics.DrawString(
                                DivideBy(", ",
                                    My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_OrderedByAddress", mCulture) & ": " & mOrderList(mCurrentOrder).Customer.MailingAddress,
                                    mOrderList(mCurrentOrder).Customer.MailingAddress2,
                                    DivideBy(" ", mOrderList(mCurrentOrder).Customer.MailingZip, mOrderList(mCurrentOrder).Customer.MailingCity),
                                    Prefix(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": ",
                                        DivideBy(", ", mOrderList(mCurrentOrder).Customer.Phone, mOrderList(mCurrentOrder).Customer.Telephone))),
                                mBldFont, Brushes.Black, mOrderHeadInfoPos, y)
                        End If
                        y += mBldFont.GetHeight(e.Graphics)
                        ' A shipping method line is only printed for IDs above 0.
                        If mOrderList(mCurrentOrder).ShippingMethod.ID > 0 Then
                            e.Graphics.DrawString(
                                DivideBy(": ",
                                    My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ShippingMethod", mCulture),
                                    mOrderList(mCurrentOrder).ShippingMethod.Name),
                                mBldFont, Brushes.Black, mOrderHeadInfoPos, y)
                            y += mBldFont.GetHeight(e.Graphics)
                        End If


                    ' Reference is already printed in the heading, so this part draws nothing
                    ' and only advances the cursor.
                    Case 1 'Print reference

                    ' The comment wraps in the space from the description column to the amount
                    ' column.
                    Case 2 'Print order comment
                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).Info) Then
                            ' At least one italic line must fit before starting; beyond that,
                            ' the comment may be split across pages.
                            If y + mItlFont.GetHeight(e.Graphics) > bottomArea Then
                                e.HasMorePages = True
                                Return
                            End If
                            Dim infoText As String
                            Dim charsFitted As Integer
                            Dim linesFilled As Integer
                            ' On a continued page, only the text after the characters already
                            ' printed is used.
                            If mCurrentSubPosition = 0 Then
                                infoText = mOrderList(mCurrentOrder).Info
                            Else
                                infoText = mOrderList(mCurrentOrder).Info.Substring(mCurrentSubPosition)
                            End If
                            ' LineLimit keeps MeasureString from counting a partly visible
                            ' last line, so charsFitted covers only whole lines that fit above
                            ' bottomArea.
                            Dim strFormat As StringFormat = New StringFormat(StringFormatFlags.LineLimit)
                            ' Tab stops are set one seven-zero width apart in the italic font.
                            strFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})
                            Dim SizeF As SizeF = e.Graphics.MeasureString(infoText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, bottomArea - y),
                                                  strFormat, charsFitted, linesFilled)

                            e.Graphics.DrawString(infoText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), SizeF), strFormat)
                            ' Example: a 500-character comment of which 320 fit sets
                            ' mCurrentSubPosition to 320 and breaks the page; the next page
                            ' prints from character 320. When the rest fits, the offset goes
                            ' back to 0 so the next comment starts at its beginning.
                            If charsFitted < infoText.Length Then
                                mCurrentSubPosition += charsFitted
                                e.HasMorePages = True
                                Return
                            Else
                                mCurrentSubPosition = 0
                                y += SizeF.Height
                            End If
                        End If

                    Case 3 'Print internal order comment
                        ' Internal comment follows the same split-and-resume scheme as the
                        ' order comment, but sits under a labelled box and leaves 5 extra
                        ' units below.
                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).PLInfo) Then
                            If y + mItlFont.GetHeight(e.Graphics) > bottomArea Then
                                e.HasMorePages = True
                                Return
                            End If
                            Dim infoText As String
                            Dim charsFitted As Integer
                            Dim linesFilled As Integer
                            If mCurrentSubPosition = 0 Then
                                infoText = mOrderList(mCurrentOrder).PLInfo
                            Else
                                infoText = mOrderList(mCurrentOrder).PLInfo.Substring(mCurrentSubPosition)
                            End If
                            Dim strFormat As StringFormat = New StringFormat(StringFormatFlags.LineLimit)
                            strFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})
                            Dim SizeF As SizeF = e.Graphics.MeasureString(infoText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, bottomArea - y),
                                                    strFormat, charsFitted, linesFilled)
                            ' y moves down by the height DrawDescriptionBox returns, and the
                            ' text is drawn below the box; the box rectangle is the measured
                            ' text size at the old y.
                            y += PrintOrderDocument.DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, y), SizeF), Nothing, 0, 0)
                            e.Graphics.DrawString(infoText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), SizeF), strFormat)
                            If charsFitted < infoText.Length Then
                                mCurrentSubPosition += charsFitted
                                e.HasMorePages = True
                                Return
                            Else
                                mCurrentSubPosition = 0
                                y += SizeF.Height + 5
                            End If
                        End If

                    Case 4 'Print line info
                        ' Iterates the order's lines; mCurrentLine and mCurrentLinePos survive
                        ' page breaks, so an order split across pages continues at the same
                        ' line and part.
                        Do While mCurrentLine < mOrderList(mCurrentOrder).OrderLines.Count
                            Do While mCurrentLinePos < 2
                                Select Case mCurrentLinePos
                                    Case 0
                                        ' Row height is the description's height when wrapped
                                        ' to the description column; the whole row must fit or
                                        ' it moves to the next page.
                                        Dim currentLineSize As SizeF = e.Graphics.MeasureString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Description, mStdFont, CType(mDescriptionWidth, Integer))
                                        If y + currentLineSize.Height > bottomArea Then
                                            e.HasMorePages = True
                                            Return
                                        End If
                                        ' Striping is by line index within the order, so the
                                        ' first line (index 0) is plain and the second is
                                        ' shaded.
                                        If Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                            e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, rightMargin, currentLineSize.Height)
                                        End If
                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).ArticleNo, mStdFont, Brushes.Black, mArticleNoPos, y)
                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Description, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, y, mDescriptionWidth, currentLineSize.Height))
                                        ' Count shows up to three decimals without trailing
                                        ' zeros, using the culture's separator: 2.500 becomes
                                        ' 2,5 and 4 becomes 4.
                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Count.ToString("0.###", mCulture), mStdFont, Brushes.Black, New RectangleF(mCountPos, y, mCountWidth, mStdFont.Height), mRightAlign)
                                        e.Graphics.DrawString(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Article.Unit.Name, mStdFont, Brushes.Black, mUnitPos, y)
                                        ' Advances by the wrapped description height, so
                                        ' multi-line descriptions push the next row down.
                                        y += currentLineSize.Height

                                    Case 1 'print line comment
                                        ' The line comment uses the same parity test as its
                                        ' line, so it shares that line's background band.
                                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Info) Then
                                            If y + mItlFont.GetHeight(e.Graphics) > bottomArea Then
                                                e.HasMorePages = True
                                                Return
                                            End If
                                            Dim infoText As String
                                            Dim charsFitted As Integer
                                            Dim linesFilled As Integer
                                            If mCurrentSubPosition = 0 Then
                                                infoText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Info
                                            Else
                                                infoText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).Info.Substring(mCurrentSubPosition)
                                            End If
                                            Dim strFormat As StringFormat = New StringFormat(StringFormatFlags.LineLimit)
                                            strFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})
                                            Dim SizeF As SizeF = e.Graphics.MeasureString(infoText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, bottomArea - y),
                                                                        strFormat, charsFitted, linesFilled)
                                            If Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, rightMargin, SizeF.Height)
                                            End If
                                            e.Graphics.DrawString(infoText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), SizeF), strFormat)
                                            If charsFitted < infoText.Length Then
                                                mCurrentSubPosition += charsFitted
                                                e.HasMorePages = True
                                                Return
                                            Else
                                                mCurrentSubPosition = 0
                                                y += SizeF.Height
                                            End If
                                        End If

                                    Case 2 'print internal line comment
                                        If Not String.IsNullOrWhiteSpace(mOrderList(mCurrentOrder).OrderLines(mCurrentLine).PLInfo) Then
                                            If y + mItlFont.GetHeight(e.Graphics) > bottomArea Then
                                                e.HasMorePages = True
                                                Return
                                            End If
                                            Dim infoText As String
                                            Dim charsFitted As Integer
                                            Dim linesFilled As Integer
                                            If mCurrentSubPosition = 0 Then
                                                infoText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).PLInfo
                                            Else
                                                infoText = mOrderList(mCurrentOrder).OrderLines(mCurrentLine).PLInfo.Substring(mCurrentSubPosition)
                                            End If
                                            Dim strFormat As StringFormat = New StringFormat(StringFormatFlags.LineLimit)
                                            strFormat.SetTabStops(0, {e.Graphics.MeasureString("0000000", mItlFont).Width})
                                            Dim SizeF As SizeF = e.Graphics.MeasureString(infoText, mItlFont, New SizeF(mAmountPos - mDescriptionPos, bottomArea - y),
                                                                        strFormat, charsFitted, linesFilled)
                                            y += PrintOrderDocument.DrawDescriptionBox(e.Graphics, "Intern kommentar", New RectangleF(New PointF(mDescriptionPos, y), SizeF), Nothing, 0, 0)
                                            e.Graphics.DrawString(infoText, mItlFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, y), SizeF), strFormat)
                                            If charsFitted < infoText.Length Then
                                                mCurrentSubPosition += charsFitted
                                                e.HasMorePages = True
                                                Return
                                            Else
                                                mCurrentSubPosition = 0
                                                y += SizeF.Height + 5
                                            End If
                                        End If

                                End Select
                                ' Part done; move to the next part of this line.
                                mCurrentLinePos += 1
                            Loop
                            ' Line done; reset the part counter before the next line.
                            mCurrentLinePos = 0
                            mCurrentLine += 1
                        Loop
                        ' Reset so the next order, or the summary, starts from index 0.
                        mCurrentLine = 0
                End Select
                mCurrentOrderPos += 1
            Loop
            ' Order done; reset its part counter, move to the next order and leave 20 units of
            ' space.
            mCurrentOrderPos = 0
            mCurrentOrder += 1
            y = y + 20
        Loop

        ' Reached only after every order is printed. The summary reuses mCurrentOrderPos and
        ' mCurrentLine, both 0 at this point, as its own cursor.
        If IncludeSummary Then
            ' Builds the totals only on the first call, so later pages and later prints reuse
            ' the same dictionary.
            CalculateSummary()
            Do While mCurrentOrderPos < 2
                Select Case mCurrentOrderPos
                    Case 0 'Print header
                        ' The heading needs one bold line; if it doesn't fit, the next page
                        ' retries it.
                        If y + mBldFont.GetHeight(e.Graphics) > bottomArea Then
                            e.HasMorePages = True
                            Return
                        End If
                        e.Graphics.DrawString("Antall pr vare", mBldFont, Brushes.Black, 0, y)
                        y += mBldFont.GetHeight(e.Graphics)
                    Case 1 'Print line info
                        ' Values are copied into an array on every page so rows can be indexed
                        ' by mCurrentLine; an empty dictionary yields an empty array and no
                        ' rows.
                        Dim sArticleCounts(mArticleCounts.Count - 1) As ArticleCount
                        mArticleCounts.Values.CopyTo(sArticleCounts, 0)
                        Do While mCurrentLine < mArticleCounts.Count
                            ' Rows are laid out like order lines, with the article name
                            ' wrapped to the description column setting the height.
                            Dim currentLineSize As SizeF = e.Graphics.MeasureString(sArticleCounts(mCurrentLine).article.Name, mStdFont, CType(mDescriptionWidth, Integer))
                            If y + currentLineSize.Height > bottomArea Then
                                e.HasMorePages = True
                                Return
                            End If
                            If Raster AndAlso mCurrentLine Mod 2 <> 0 Then
                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, rightMargin, currentLineSize.Height)
                            End If
                            e.Graphics.DrawString(sArticleCounts(mCurrentLine).article.ArticleNo, mStdFont, Brushes.Black, mArticleNoPos, y)
                            e.Graphics.DrawString(sArticleCounts(mCurrentLine).article.Name, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, y, mDescriptionWidth, currentLineSize.Height))
                            e.Graphics.DrawString(sArticleCounts(mCurrentLine).count.ToString("0.###", mCulture), mStdFont, Brushes.Black, New RectangleF(mCountPos, y, mCountWidth, mStdFont.Height), mRightAlign)
                            e.Graphics.DrawString(sArticleCounts(mCurrentLine).article.Unit.Name, mStdFont, Brushes.Black, mUnitPos, y)
                            y += currentLineSize.Height
                            mCurrentLine += 1
                        Loop
                End Select
                ' When both summary parts are done, HasMorePages stays False and printing
                ' ends.
                mCurrentOrderPos += 1
            Loop

        End If

    End Sub

    ''' <summary>
    ''' Measures the widest amount, delivery date, article number, count and unit over all
    ''' orders and lines, raises columns to at least their heading width, then lays the columns
    ''' out from both edges so the description gets whatever width is left.
    ''' </summary>
    Private Sub CalculateColumnWidths(orders As PELLANOR.SmartList(Of Order), e As Printing.PrintPageEventArgs, Culture As Globalization.CultureInfo, rightMargin As Integer)
        Dim w As Single

        mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture)

        'Ta alle enheter fra databasen og legge dem i cache for å unngå flere spørringer i løkken
        PELLANOR.Cache(Of Unit).FillCache(New SmartList(Of Unit)(True))

        ' The unit cache is filled before the loop and emptied in Finally, even when a
        ' measurement throws; the exception is rethrown unchanged.
        Try
            For Each line As Order In orders
                ' Amounts are measured in the n format of the passed culture; the widest one
                ' sets the amount column.
                w = e.Graphics.MeasureString(line.Amount.ToString("n", Culture), mStdFont).Width
                If w > mAmountWidth Then mAmountWidth = w
                ' Orders without a delivery date don't affect the date width.
                If line.DeliveryDate IsNot Nothing Then
                    w = e.Graphics.MeasureString(line.DeliveryDate?.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "g"), mCulture), mBldFont).Width
                    If w > mDeliveryDateWidth Then mDeliveryDateWidth = w
                End If

                For Each orderLine As OrderLine In line.OrderLines
                    w = e.Graphics.MeasureString(orderLine.ArticleNo, mStdFont).Width
                    If w > mArticleNoWidth Then
                        mArticleNoWidth = w
                    End If
                    w = e.Graphics.MeasureString(orderLine.Count.ToString("0.###", Culture), mStdFont).Width
                    If w > mCountWidth Then
                        mCountWidth = w
                    End If
                    ' Unit width stays 0 if every unit name is empty, which hides the Unit
                    ' heading and leaves no unit column in the layout.
                    w = e.Graphics.MeasureString(orderLine.Article.Unit.Name, mStdFont).Width
                    If w > mUnitWidth Then
                        mUnitWidth = w
                    End If
                Next
            Next
        Catch ex As System.Exception
            Throw
        Finally
            'Tømme cache for enheter
            PELLANOR.Cache(Of Unit).ClearCache()
        End Try

        w = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), mStdFont).Width
        If w > mArticleNoWidth Then
            mArticleNoWidth = w
        End If
        w = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), mStdFont).Width
        If w > mDescriptionWidth Then
            mDescriptionWidth = w
        End If
        w = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), mStdFont).Width
        If w > mCountWidth Then
            mCountWidth = w
        End If
        w = e.Graphics.MeasureString(mAmountText, mStdFont).Width
        If w > mAmountWidth Then
            mAmountWidth = w
        End If

        ' The heading's second column starts 20 after the widest delivery date.
        mOrderHeadInfoPos = mDeliveryDateWidth + 20

        ' Layout works inward: article number at 0, description 10 after it, amount against
        ' the right margin, then a 20 gap, unit and a 10 gap if any, then count and a 10 gap.
        ' Example: rightMargin 747 and widths article 60, amount 70, unit 30, count 40 give
        ' positions 0, 70, 677, 627, 577 and a description width of 567 - 70 = 497.
        Dim pos As Single = 0
        mArticleNoPos = pos
        pos += mArticleNoWidth + 10
        mDescriptionPos = pos
        pos = rightMargin
        mAmountPos = pos - mAmountWidth
        pos = mAmountPos - 20
        If mUnitWidth > 0 Then
            mUnitPos = pos - mUnitWidth
            pos = mUnitPos - 10
        End If
        mCountPos = pos - mCountWidth
        pos = mCountPos - 10
        mDescriptionWidth = pos - mDescriptionPos

    End Sub

    ''' <summary>
    ''' Sums line counts per Article.ID across all orders, keeping the Article from the first
    ''' line seen. Returns at once when the dictionary already exists. Example: lines for
    ''' article 7 with counts 2 and 3.5 in two orders give one entry with 5.5.
    ''' </summary>
    Private Sub CalculateSummary()
        If mArticleCounts IsNot Nothing Then Return
        mArticleCounts = New Dictionary(Of Integer, ArticleCount)
        For Each ol As Order In mOrderList
            For Each line As OrderLine In ol.OrderLines
                If mArticleCounts.ContainsKey(line.Article.ID) Then
                    mArticleCounts(line.Article.ID).count += line.Count
                Else
                    mArticleCounts(line.Article.ID) = New ArticleCount() With {.article = line.Article, .count = line.Count}
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Joins the non-empty values with divider, so missing parts leave no stray separators.
    ''' Example: DivideBy(", ", "A", "", Nothing, "B") gives "A, B". Whitespace-only strings are
    ''' kept.
    ''' </summary>
    Private Function DivideBy(ByVal divider As String, ByVal ParamArray value As String()) As String
        Dim res As New List(Of String)
        For Each s As String In value
            If Not String.IsNullOrEmpty(s) Then res.Add(s)
        Next
        Return Join(res.ToArray(), divider)
    End Function

    ''' <summary>
    ''' Adds Pre only to a non-empty value; Nothing or empty comes back unchanged, so DivideBy
    ''' then drops it entirely.
    ''' </summary>
    Private Function Prefix(ByVal Pre As String, ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return Pre & value
    End Function

End Class
