' Prints picking lists for web orders, either for a single order or as a combined list built from
' the lines of several orders. The shared entry methods build one of two nested PrintDocument
' types, force a StandardPrintController, and rewrap any printing failure as a WarningException.
' Each document resolves its printer name from Setup in its constructor. On every PrintPage event
' it picks a narrow receipt layout when the printable width is under 600 hundredths of an inch,
' and a full-page layout otherwise. Both layouts fix their column widths on the first page, draw a
' header, then walk order texts and undelivered order lines through counters kept in fields. When
' the page fills they set HasMorePages, and the next PrintPage call resumes at the same section,
' line, sub-part and character offset; OnBeginPrint resets the page, section, line and offset
' counters before a job.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports PELLANOR

''' <summary>
''' Holds only Shared entry points and two private nested PrintDocument types; all paging state
''' lives in the document instances, so each call prints with fresh counters and freshly measured
''' columns.
''' </summary>
Public Class WebPickingList
    ''' <summary>
    ''' Prints the picking list for one order on the printer slot named by printer, and does nothing
    ''' for NoPrint. The document is constructed before the Try, so an unusable printer name reaches
    ''' the caller as the constructor's own WarningException. Any exception raised while printing is
    ''' rethrown as a WarningException whose Norwegian message carries the original message in
    ''' brackets, with the original kept as the inner exception.
    ''' </summary>
    Public Shared Sub Print(ByVal order As Order, ByVal printer As OrderDocumentPrinter)
        If printer <> OrderDocumentPrinter.NoPrint Then
            Dim pd As New WebPickingListPrintDocument(printer, order)
            ' An explicit StandardPrintController sends the pages straight to the printer, without
            ' the progress dialog that the default controller can wrap around the job.
            pd.PrintController = New Printing.StandardPrintController()
            Try
                pd.Print()
            Catch ex As Exception
                Throw New WarningException("Kunne ikke skrive ut webplukkliste." + vbCrLf + "(" + ex.Message + ")", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Print, but passes the whole list of orders to the summary document, which
    ''' merges all their lines into one sorted table. An empty list still gives one page with the
    ''' header, the column headings and no rows, numbered "Side 1 av 1".
    ''' </summary>
    Public Shared Sub PrintSummary(ByVal orders As List(Of Order), ByVal printer As OrderDocumentPrinter)
        If printer <> OrderDocumentPrinter.NoPrint Then
            Dim pd As New WebPickingSummaryListPrintDocument(printer, orders)
            pd.PrintController = New Printing.StandardPrintController()
            Try
                pd.Print()
            Catch ex As Exception
                Throw New WarningException("Kunne ikke skrive ut samlewebplukkliste." + vbCrLf + "(" + ex.Message + ")", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Print document for a single order. The constructor fixes the printer, fonts, string formats
    ''' and sorted lines. The first printed page fills the column geometry fields. The m-Current
    ''' counters carry the paging position from one PrintPage call to the next, so the object must
    ''' not be shared between two jobs running at once.
    ''' </summary>
    Private Class WebPickingListPrintDocument
        Inherits PrintDocument
        Private mOrder As Order
        ''' <summary>
        ''' Order lines sorted ascending by Article.StandardLocation, built once in the constructor.
        ''' Every page reads from this list by index through mCurrentLine, never from the order
        ''' directly.
        ''' </summary>
        Private mSortedOrderLines As List(Of OrderLine)
        ''' <summary>
        ''' Top-level stage of the page body: 0 prints the order's Info text, 1 its PLInfo text, 2
        ''' the order lines, and 3 means everything has been printed and the loop ends.
        ''' </summary>
        Private mCurrentSection As Integer
        ''' <summary>
        ''' Index into mSortedOrderLines of the line being printed. Odd values shade the row and its
        ''' texts, so shading follows list position, skipped fully delivered lines included.
        ''' </summary>
        Private mCurrentLine As Integer
        ''' <summary>
        ''' Sub-part of the current order line. The full-page layout uses 0 for the table row, 1 for
        ''' Info and 2 for PLInfo. The receipt layout adds a location and barcode row, giving 0 row,
        ''' 1 location/barcode, 2 Info and 3 PLInfo. OnBeginPrint leaves this value alone, so it
        ''' depends on the previous job ending at 0.
        ''' </summary>
        Private mCurrentLineSection As Integer
        ''' <summary>
        ''' Character offset into the text that is being split over pages. A value of 0 means the
        ''' text starts from its beginning, and every text block that finishes sets it back to 0.
        ''' </summary>
        Private mCurrentLinePos As Integer
        ''' <summary>
        ''' Page counter, raised at the start of each page and printed in the header. The total
        ''' count is only printed on the page that finishes the body, as "Side N av N".
        ''' </summary>
        Private mCurrentPageNo As Integer
        ''' <summary>
        ''' Settings object that supplies printer names, company name, address, contact details,
        ''' organisation number and logo for the header.
        ''' </summary>
        Private mSetup As Setup
        Private mStdFont As Font
        Private mBldFont As Font
        Private mLrgFont As Font
        ''' <summary>
        ''' String formats built once: mCenter for the centred header lines, mRight for the quantity
        ''' and delivery columns, mEllipsis for descriptions.
        ''' </summary>
        Private mCenter As StringFormat
        Private mRight As StringFormat
        Private mEllipsis As StringFormat
        ''' <summary>
        ''' Column widths and left edges, in the page's drawing units, which are hundredths of an
        ''' inch here. They are measured on the first page and then reused, so all pages of a job
        ''' share one column layout.
        ''' </summary>
        Private mLocationWidth As Single
        Private mArticleNoWidth As Single
        ''' <summary>
        ''' Width of the barcode column. It stays 0 when no line has a barcode or any fallback
        ''' number, and a width of 0 hides the column and its heading.
        ''' </summary>
        Private mGtinWith As Single
        Private mGtinPos As Single
        Private mDescriptionWidth As Single
        Private mCountWidth As Single
        Private mLocationPos As Single
        Private mArticleNoPos As Single
        Private mDescriptionPos As Single
        Private mCountPos As Single
        ''' <summary>
        ''' The delivery column is a fixed 100 units wide in the full-page layout, and as wide as
        ''' its "Lev." heading in the receipt layout. Nothing is printed in it except an underline
        ''' per row.
        ''' </summary>
        Private mDeliverWidth As Single
        Private mDeliverPos As Single

        ''' <summary>
        ''' Maps the printer slot to a printer name from Setup, rejects a name the system cannot
        ''' use, builds the fonts and string formats, and sorts the order's lines by location. All
        ''' of this happens before printing, so an invalid printer fails before any page is
        ''' produced.
        ''' </summary>
        Public Sub New(ByVal printer As OrderDocumentPrinter, ByVal order As Order)
            ' A field of a new instance is always Nothing here, so every document reads its own
            ' Setup object.
            If mSetup Is Nothing Then
                mSetup = New Setup()
            End If
            Select Case printer
                Case OrderDocumentPrinter.CashPrinter
                    Me.PrinterSettings.PrinterName = mSetup.CashPrinter
                Case OrderDocumentPrinter.PickingListPrinter
                    Me.PrinterSettings.PrinterName = mSetup.PickingListPrinter
                Case OrderDocumentPrinter.Printer
                    Me.PrinterSettings.PrinterName = mSetup.Printer
                Case OrderDocumentPrinter.ExtraPrinter1
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter1
                Case OrderDocumentPrinter.ExtraPrinter2
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter2
                Case OrderDocumentPrinter.ExtraPrinter3
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter3
                Case OrderDocumentPrinter.LabelPrinter
                    Me.PrinterSettings.PrinterName = mSetup.LabelPrinter
                Case OrderDocumentPrinter.ExtraPrinter4
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter4
                Case OrderDocumentPrinter.ExtraPrinter5
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter5
                Case OrderDocumentPrinter.ExtraPrinter6
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter6
                ' Any slot not listed above goes to the picking-list printer.
                Case Else
                    Me.PrinterSettings.PrinterName = mSetup.PickingListPrinter
            End Select
            ' PrinterSettings.IsValid is False when no installed printer has this name, for
            ' example when the Setup entry for the chosen slot is empty or names a printer that
            ' has been removed.
            If Not Me.PrinterSettings.IsValid Then
                Throw New WarningException("Ugyldig skriver:" & Me.PrinterSettings.PrinterName)
            End If

            ' GDI+ substitutes another family when Calibri is not installed, so a Name other than
            ' "Calibri" shows that substitution took place. In that case each font falls back to
            ' Arial one point smaller: 10 for the standard and bold fonts, and 15 for the large
            ' title font.
            mStdFont = New Font("Calibri", 11, FontStyle.Regular)
            If mStdFont.Name <> "Calibri" Then
                mStdFont = New Font("Arial", 10, FontStyle.Regular)
            End If
            mBldFont = New Font("Calibri", 11, FontStyle.Bold)
            If mBldFont.Name <> "Calibri" Then
                mBldFont = New Font("Arial", 10, FontStyle.Bold)
            End If
            mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
            If mLrgFont.Name <> "Calibri" Then
                mLrgFont = New Font("Arial", 15, FontStyle.Regular)
            End If

            ' Centred and kept on a single line, so a long company or address line is clipped at
            ' the page width rather than wrapping into the line below.
            mCenter = New StringFormat
            mCenter.Alignment = StringAlignment.Center
            mCenter.FormatFlags = StringFormatFlags.NoWrap

            ' Right alignment puts quantities against the right edge of their box. FormatFlags 0
            ' clears all flags, which leaves wrapping allowed.
            mRight = New StringFormat
            mRight.Alignment = StringAlignment.Far
            mRight.FormatFlags = 0

            ' Long descriptions and the description heading end in an ellipsis when they do not
            ' fit their box.
            mEllipsis = New StringFormat
            mEllipsis.Trimming = StringTrimming.EllipsisCharacter

            mOrder = order
            ' Lines come out in ascending order of the article's standard location. The string
            ' names the property path that the sort descriptor reads from each line.
            mSortedOrderLines = order.OrderLines.GetSortedList(
                New SmartList(Of OrderLine).SmartListSortDescriptor("Article.StandardLocation",
                                                                    ComponentModel.ListSortDirection.Ascending))
        End Sub

        ''' <summary>
        ''' Runs once per print job before the first page. It restarts the page count, the section,
        ''' the line index and the text offset, so the body begins again with the order's Info text.
        ''' Column widths are not reset, so printing the same instance a second time reuses the
        ''' layout measured on the first job's first page.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
            mCurrentPageNo = 0
            mCurrentLine = 0
            mCurrentLinePos = 0
            mCurrentSection = 0
        End Sub

        ''' <summary>
        ''' PrintableArea is given in hundredths of an inch, so the threshold is six inches. A
        ''' narrow roll of about three inches reports roughly 280 and goes to BongPrintpage, while
        ''' an A4 sheet reports roughly 800 and goes to A4PrintPage.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            If e.PageSettings.PrintableArea.Width < 600 Then
                BongPrintpage(e)
            Else
                A4PrintPage(e)
            End If
        End Sub

        ''' <summary>
        ''' Draws one full-width page. On the first call it fixes the column layout. It then draws
        ''' the logo and company header, the order and delivery block, the column headings, and as
        ''' much of the body as fits above the printable height. When something does not fit it sets
        ''' HasMorePages and leaves the section, line, sub-part and offset counters where they
        ''' stopped, so the next call continues at that point.
        ''' </summary>
        Private Sub A4PrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            Dim lx, lw As Integer
            Dim printSize As Single
            ' y is an Integer, so each Single height added to it is rounded. For example y = 100
            ' plus a font height of 18.4 gives 118, and the small rounding differences add up down
            ' the page.
            Dim y As Integer
            Dim boxBottom As Integer
            ' Holds the printable area's height and serves as the bottom limit for every fit test
            ' on this page.
            Dim outerLogoHeight As Single

            'Find kolonnebredder
            mCurrentPageNo += 1
            lx = 0
            lw = CType(e.PageSettings.PrintableArea.Width, Integer)
            ' mArticleNoWidth is 0 only before the first page, because here it becomes at least
            ' the width of its "Varenr" heading. This makes the measuring run once per instance,
            ' on whichever layout prints first.
            If mArticleNoWidth = 0 Then
                ' Each column starts at the width of its bold heading and grows to the widest
                ' value over all lines, including lines with nothing left to deliver that the body
                ' later skips.
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                mCountWidth = e.Graphics.MeasureString("Antall", mBldFont).Width
                For Each ol As OrderLine In mSortedOrderLines
                    ' The location width starts from 0 rather than from its heading, so it stays 0
                    ' when every line's location measures empty.
                    printSize = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If printSize > mLocationWidth Then mLocationWidth = printSize
                    printSize = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If printSize > mArticleNoWidth Then mArticleNoWidth = printSize
                    ' The barcode candidate is the size/colour variant's EAN string, and when that
                    ' is empty the article's first EAN is used instead. The drawing code picks its
                    ' text in the same order, so the measured width fits what is printed.
                    Dim gtinNo As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(gtinNo) Then gtinNo = ol.Article.FirstEanNo
                    ' Values accepted by PELLANOR.Ean.IsGTIN13 are printed as 1 + 6 + 6 characters
                    ' separated by spaces, so the width is measured on that grouped form. For
                    ' example, 5012345678900 prints as "5 012345 678900". The Substring calls need
                    ' at least 13 characters.
                    If PELLANOR.Ean.IsGTIN13(gtinNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("{0} {1} {2}",
                                                                           gtinNo.Substring(0, 1),
                                                                           gtinNo.Substring(1, 6),
                                                                           gtinNo.Substring(7, 6)),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf gtinNo.Length > 0 Then
                        ' Any other non-empty code is measured exactly as it will be printed,
                        ' without grouping.
                        printSize = e.Graphics.MeasureString(gtinNo, mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        ' With no barcode at all, the column shows the producer article number
                        ' prefixed "Prod:", else the variant's supplier number, else the article's
                        ' supplier number, both prefixed "Lev:". The first non-blank one is used,
                        ' and a line with none of them leaves the width unchanged.
                        printSize = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    End If
                    ' The measured name width only serves as a starting value here, because the
                    ' final description width is set further down from the space left between the
                    ' other columns.
                    printSize = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If printSize > mDescriptionWidth Then mDescriptionWidth = printSize
                    ' Measures the outstanding quantity, Count minus Delivered, formatted with at
                    ' most two decimals. For example 5 - 1.5 prints as 3.5, 2 - 0 prints as 2, and
                    ' 1.256 prints as 1.26, with the decimal separator of the current culture.
                    printSize = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If printSize > mCountWidth Then mCountWidth = printSize
                Next
                ' The "Lok." heading width is only taken into account when some line has a
                ' location. With all locations empty the width stays 0, and both the column and
                ' its heading are left out of the page.
                If mLocationWidth > 0 Then
                    printSize = e.Graphics.MeasureString("Lok.", mBldFont).Width
                    If printSize > mLocationWidth Then mLocationWidth = printSize
                End If
                ' Same rule for the "Strekkode" heading: the barcode column only widens to its
                ' heading when at least one line supplies a value for it.
                If mGtinWith > 0 Then
                    printSize = e.Graphics.MeasureString("Strekkode", mBldFont).Width
                    If printSize > mGtinWith Then mGtinWith = printSize
                End If
                mDeliverWidth = 100
                ' Columns are placed from the right edge inward, with 10 units between them. With
                ' lw = 800 and a count width of 40, delivery starts at 700 and count at 650. On
                ' the left, a location width of 50 puts the article number at 60, an article width
                ' of 70 puts the barcode at 140, and a barcode width of 110 puts the description
                ' at 260.
                mDeliverPos = lw - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                mLocationPos = 0
                ' Without a location column the article number moves to the left edge.
                If mLocationWidth > 0 Then
                    mArticleNoPos = mLocationPos + mLocationWidth + 10
                Else
                    mArticleNoPos = 0
                End If
                ' Without a barcode column mGtinPos is left unset, and the description follows the
                ' article number directly.
                If mGtinWith > 0 Then
                    mGtinPos = mArticleNoPos + mArticleNoWidth + 10
                    mDescriptionPos = mGtinPos + mGtinWith + 10
                Else
                    mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                End If
                ' The description takes all remaining space between its left edge and the count
                ' column: in the example above 650 - 260 - 10 = 380. This makes it the only column
                ' whose width follows the paper width.
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
            End If

            'Header
            'Logo
            Dim logo As Image = mSetup.Logo
            ' The logo height starts at 80 units, and the width follows from the image's aspect
            ' ratio.
            Dim logoWidth, logoHeight As Integer
            y = 0
            ' The bottom limit for this page is read fresh on each call from the current page
            ' settings.
            outerLogoHeight = e.PageSettings.PrintableArea.Height
            logoHeight = 80
            If logo IsNot Nothing Then
                logoWidth = (logoHeight * logo.Width / logo.Height)
                ' Keeps wide logos from crowding the header. A 300 x 200 image gives 120 x 80,
                ' while a 600 x 100 image would be 480 wide, so it is drawn 260 wide and 260 x 100
                ' / 600 = 43 high.
                If logoWidth > 280 Then
                    logoWidth = 260
                    logoHeight = (logoWidth * logo.Height / logo.Width)
                End If
                ' Drawn at the top left. The centred company lines start at the same y on top of
                ' it, because nothing moves them past the logo.
                e.Graphics.DrawImage(logo, New RectangleF(0, y, logoWidth, logoHeight))
            End If

            'Firmanavn
            e.Graphics.DrawString(mSetup.Name, mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            ' Each header line advances y by one standard-font line height.
            y += mStdFont.GetHeight(e.Graphics)

            'Adresse
            e.Graphics.DrawString(String.Concat(mSetup.MailingAddress, ", ",
                                                mSetup.MailingZip, " ", mSetup.MailingCity),
                                  mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            'Tlf/Mail
            Dim telMail As String = Nothing
            ' Builds one contact line. A phone alone gives "Tlf: ...", an e-mail alone gives
            ' "E-post: ...", and both are joined with two spaces between them. With neither, the
            ' line is skipped and takes no height.
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then telMail = "Tlf: " & mSetup.Telephone
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(telMail) Then telMail = "E-post: " & mSetup.CompanyEmail Else telMail = telMail & "  E-post: " & mSetup.CompanyEmail
            End If
            If Not String.IsNullOrWhiteSpace(telMail) Then
                e.Graphics.DrawString(telMail, mStdFont, Brushes.Black,
                                      New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            'Linje
            e.Graphics.DrawString(String.Concat("Org.nr: ", mSetup.CompanyNo), mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            ' Moves the separator below the logo when the logo is taller than the text block. With
            ' an 80-high logo and four 18-unit text lines (y = 72), y becomes 90; with a shorter
            ' logo y stays where the text ended.
            If logoHeight + 10 > y Then y = logoHeight + 10

            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 1
            ' The centred title, web order number and order date are placed at fixed offsets from
            ' this y without advancing it. They therefore share their vertical band with the
            ' left-hand delivery block and the right-hand print date and time, which are drawn
            ' from the same y.
            e.Graphics.DrawString(String.Concat("Plukkliste ordrenr. ", mOrder.ID), mLrgFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mLrgFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString(String.Concat("Webordrenr. ", mOrder.ExternalRef), mStdFont, Brushes.Black,
                                  New RectangleF(lx, y + mLrgFont.GetHeight(e.Graphics), lw,
                                                 mStdFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString(String.Format("(O.dt: {0})", mOrder.OrderDate.ToString("g")), mStdFont, Brushes.Black,
                                  New RectangleF(lx, y + mLrgFont.GetHeight(e.Graphics) + mStdFont.GetHeight(e.Graphics),
                                                 lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString(mOrder.DeliveryName, mStdFont, Brushes.Black, 10, y)
            ' Print date and time sit 80 units from the right edge, in the same rows as the
            ' delivery name and first address line.
            e.Graphics.DrawString(DateAndTime.Now.ToShortDateString(), mStdFont, Brushes.Black, lw - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mOrder.DeliveryAddress1, mStdFont, Brushes.Black, 10, y)
            e.Graphics.DrawString(DateAndTime.Now.ToShortTimeString(), mStdFont, Brushes.Black, lw - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            ' boxBottom marks the third row of the right-hand column. The page number is written
            ' there at the end of the method, once it is known whether more pages follow.
            boxBottom = y
            e.Graphics.DrawString(mOrder.DeliveryAddress2, mStdFont, Brushes.Black, 10, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(String.Concat(mOrder.DeliveryZip, " ", mOrder.DeliveryCity), mStdFont, Brushes.Black,
                                  10, y)
            ' A 3-unit gap separates the postal address from the phone and delivery details.
            y += mStdFont.GetHeight(e.Graphics) + 3
            ' VB string comparison treats Nothing as equal to an empty string, so a missing phone
            ' skips this line just as an empty one does.
            If mOrder.DeliveryPhone <> String.Empty Then
                e.Graphics.DrawString(String.Concat("Tlf ", mOrder.DeliveryPhone), mStdFont, Brushes.Black, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If
            ' The requested-delivery line appears when a shipping method with a positive ID is set
            ' or a delivery date exists. With a date it reads the formatted date, " - " and the
            ' method name; without a date it gives only the method name.
            If mOrder.ShippingMethod.ID > 0 OrElse mOrder.DeliveryDate.HasValue Then
                If mOrder.DeliveryDate.HasValue Then
                    e.Graphics.DrawString(
                        "Ønsket levering: " & Tools.FormatDateTime(mOrder.DeliveryDate.Value, DateAndTime.Now) & " - " &
                        mOrder.ShippingMethod.Name, mStdFont, Brushes.Black, 10, y)
                Else
                    e.Graphics.DrawString("Ønsket levering: " & mOrder.ShippingMethod.Name, mStdFont, Brushes.Black, 10,
                                          y)
                End If
                y += mStdFont.GetHeight(e.Graphics)
            End If
            ' Prints the order reference only when it carries information of its own. If
            ' ExternalRef is 1234, a reference of "Webordre 1234" is left out, while any other
            ' non-blank reference is printed after "Merket: ".
            If Not String.IsNullOrWhiteSpace(mOrder.Reference) AndAlso
               mOrder.Reference <> String.Format("Webordre {0}", mOrder.ExternalRef) Then
                e.Graphics.DrawString(String.Concat("Merket: ", mOrder.Reference), mStdFont, Brushes.Black, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If
            Dim kundeTxt As String = Nothing
            ' The orderer is named only when the customer name differs from the delivery name.
            If mOrder.Customer.Name <> mOrder.DeliveryName Then
                kundeTxt = String.Format("Bestilt av: {0}", mOrder.Customer.Name)
            End If
            ' The orderer's phone is added only when it is non-blank and UBL.GetOnlyDigits returns
            ' different values for it and for the delivery phone.
            If Not String.IsNullOrWhiteSpace(mOrder.Customer.Telephone) AndAlso
               UBL.GetOnlyDigits(mOrder.Customer.Telephone) <> UBL.GetOnlyDigits(mOrder.DeliveryPhone) Then
                ' With customer name A and delivery name B, the line becomes "Bestilt av: A (tlf:
                ' ...)". When the names match but the phones differ, it becomes "Bestilt kundes
                ' tlf: ...". When neither differs, no line is printed.
                If kundeTxt Is Nothing Then
                    kundeTxt = String.Format("Bestilt kundes tlf: {0}", mOrder.Customer.Telephone)
                Else
                    kundeTxt &= String.Format(" (tlf: {0})", mOrder.Customer.Telephone)
                End If
            End If
            If Not String.IsNullOrWhiteSpace(kundeTxt) Then
                e.Graphics.DrawString(kundeTxt, mStdFont, Brushes.Black, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If
            ' A 7-unit gap, a rule, then the column headings. Each heading uses the same position
            ' and width as the values printed below it.
            y += 7
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 3
            ' Headings for optional columns appear only when their column has a width, so the
            ' heading row matches the rows under it.
            If mLocationWidth > 0 Then
                e.Graphics.DrawString("Lok.", mBldFont, Brushes.Black,
                                      New RectangleF(mLocationPos, y, mLocationWidth, mBldFont.GetHeight(e.Graphics)))
            End If
            e.Graphics.DrawString("Varenr", mBldFont, Brushes.Black,
                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            If mGtinWith > 0 Then
                e.Graphics.DrawString("Strekkode", mBldFont, Brushes.Black,
                                      New RectangleF(mGtinPos, y, mGtinWith, mBldFont.GetHeight(e.Graphics)))
            End If
            e.Graphics.DrawString("Varenavn", mBldFont, Brushes.Black,
                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)),
                                  mEllipsis)
            e.Graphics.DrawString("Antall", mBldFont, Brushes.Black,
                                  New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Leveres", mBldFont, Brushes.Black,
                                  New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            ' The heading row is one bold line high, and a 5-unit gap follows the rule under it.
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 5

            'Det skrives ut følgende linjer
            'mSortedOrderLines...
            While mCurrentSection < 3
                ' Body state machine. Leaving with Exit While, from any depth, skips the counter
                ' increments at the end of each loop, so the current section, line, sub-part and
                ' text offset survive until the next PrintPage call. Reaching the end of a branch
                ' instead moves on to the next item.
                Select Case mCurrentSection
                    Case 0
                        ' Order-level Info text, printed only when non-blank. The page must have
                        ' room for at least one text line before any of it is drawn; otherwise the
                        ' page ends here and the whole text moves to the next page.
                        If Not String.IsNullOrWhiteSpace(mOrder.Info) Then
                            'Tekst
                            If y + mStdFont.GetHeight(e.Graphics) > outerLogoHeight Then
                                e.HasMorePages = True
                                Exit While
                            End If
                            Dim s As String
                            ' Resumes after the characters already printed on earlier pages. For a
                            ' 500-character text of which 320 fitted, the next page starts at
                            ' Substring(320) and has 180 characters left.
                            If mCurrentLinePos = 0 Then
                                s = mOrder.Info
                            Else
                                s = mOrder.Info.Substring(mCurrentLinePos)
                            End If
                            ' LineLimit lays out only the lines that fit completely in the box, so
                            ' no line is cut through at the page bottom. The tab stops repeat
                            ' every width of "0000000", which keeps tabbed text aligned.
                            Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                            Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                            sf.SetTabStops(0, New Single() {tabSize})

                            Dim lineChars, lineLines As Integer
                            ' Measures within the description column's width and the height left
                            ' on the page. lineChars returns how many characters fit in that box,
                            ' and lineLines how many lines they take.
                            Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                         New SizeF(mDescriptionWidth,
                                                                                   outerLogoHeight - y),
                                                                         sf,
                                                                         lineChars,
                                                                         lineLines)
                            ' Drawn at the description column in a box of exactly the measured
                            ' size, so the characters that are drawn are the ones that were
                            ' counted.
                            e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                  New RectangleF(New PointF(mDescriptionPos, y), size), sf)

                            ' Order-level texts are followed by a 10-unit gap.
                            y += size.Height + 10
                            ' Fewer characters fitted than remain, so the new offset is stored and
                            ' the page ends with the section unchanged. The next page then
                            ' continues the same text from that point.
                            If lineChars < s.Length Then
                                mCurrentLinePos += lineChars
                                e.HasMorePages = True
                                Exit While
                            Else
                                ' The whole text fitted: the offset is cleared and control falls
                                ' through to the next section.
                                mCurrentLinePos = 0
                                Exit Select 'Denne er fortig
                            End If
                        End If
                    Case 1
                        ' PLInfo is handled exactly like Info above, including the one-line fit
                        ' check and continuation across pages, and shares the same offset counter.
                        If Not String.IsNullOrWhiteSpace(mOrder.PLInfo) Then
                            'Tekst
                            If y + mStdFont.GetHeight(e.Graphics) > outerLogoHeight Then
                                e.HasMorePages = True
                                Exit While
                            End If
                            Dim s As String
                            If mCurrentLinePos = 0 Then
                                s = mOrder.PLInfo
                            Else
                                s = mOrder.PLInfo.Substring(mCurrentLinePos)
                            End If
                            Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                            Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                            sf.SetTabStops(0, New Single() {tabSize})

                            Dim lineChars, lineLines As Integer
                            Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                         New SizeF(mDescriptionWidth,
                                                                                   outerLogoHeight - y),
                                                                         sf,
                                                                         lineChars,
                                                                         lineLines)
                            e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                  New RectangleF(New PointF(mDescriptionPos, y), size), sf)

                            y += size.Height + 10
                            If lineChars < s.Length Then
                                mCurrentLinePos += lineChars
                                e.HasMorePages = True
                                Exit While
                            Else
                                mCurrentLinePos = 0
                                Exit Select 'Denne er fortig
                            End If
                        End If
                    Case 2
                        ' Walks the order lines, starting from the line where the previous page
                        ' stopped.
                        Do While mCurrentLine < mSortedOrderLines.Count
                            ' Lines with nothing outstanding (Count equals Delivered) are skipped
                            ' without printing. The sub-part loop is not entered for them, and the
                            ' sub-part value set here is reset to 0 before the next line.
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered = 0 Then
                                mCurrentLineSection = 99
                            Else
                                ' Sub-parts of one line: 0 for the table row, 1 for the line's
                                ' Info text, 2 for its PLInfo text.
                                Do While mCurrentLineSection < 3
                                    Select Case mCurrentLineSection
                                        Case 0
                                            ' Measures the description wrapped to the description
                                            ' column's width to get the row height, with a minimum
                                            ' of one text line. A description that wraps to two
                                            ' lines makes the whole row two lines high.
                                            Dim descriptionSize = e.Graphics.MeasureString(
                                                mSortedOrderLines(mCurrentLine).Description,
                                                mStdFont, CType(mDescriptionWidth, Integer))
                                            If mStdFont.GetHeight(e.Graphics) > descriptionSize.Height Then _
                                                descriptionSize.Height =
                                                mStdFont.GetHeight(e.Graphics)
                                            ' A row that would cross the printable bottom is not
                                            ' drawn at all. The page ends with the sub-part still
                                            ' 0, so the entire row appears at the top of the next
                                            ' page's body.
                                            If y + descriptionSize.Height > outerLogoHeight Then
                                                e.HasMorePages = True
                                                Exit While
                                            End If
                                            ' Odd list indexes get a light background across the
                                            ' full width and row height, and the line's texts
                                            ' below get the same shading.
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                         descriptionSize.Height)
                                            End If
                                            ' The location is drawn in a single-line box. Its
                                            ' width was measured to fit the widest location, so no
                                            ' wrapping is needed.
                                            If mLocationWidth > 0 Then
                                                e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Article.
                                                                          StandardLocation,
                                                                      mStdFont, Brushes.Black,
                                                                      New RectangleF(mLocationPos, y,
                                                                                     mLocationWidth,
                                                                                     mStdFont.GetHeight(
                                                                                         e.Graphics)))
                                            End If
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).ArticleNo,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth,
                                                                                 mStdFont.GetHeight(e.Graphics)))
                                            ' The barcode cell uses the same candidate and
                                            ' fallback order that was used when measuring the
                                            ' column width.
                                            If mGtinWith > 0 Then
                                                Dim eanNo As String = mSortedOrderLines(mCurrentLine).SizeColor.EanNoString
                                                If String.IsNullOrEmpty(eanNo) Then eanNo = mSortedOrderLines(mCurrentLine).Article.FirstEanNo
                                                ' A number that passes the GTIN-13 check is drawn in
                                                ' the grouped form that the width was measured on.
                                                If PELLANOR.Ean.IsGTIN13(eanNo) Then
                                                    e.Graphics.DrawString(String.Format("{0} {1} {2}",
                                                                                        eanNo.Substring(0, 1),
                                                                                        eanNo.Substring(1, 6),
                                                                                        eanNo.Substring(7, 6)),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf eanNo.Length > 0 Then
                                                    e.Graphics.DrawString(eanNo,
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Prod: {0}", mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                End If
                                            End If
                                            ' The description box is as tall as the measured row,
                                            ' so wrapped text fills it, and anything that still
                                            ' does not fit ends in an ellipsis.
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Description,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth,
                                                                                 descriptionSize.Height),
                                                                  mEllipsis)
                                            ' Outstanding quantity, right-aligned in the count
                                            ' column with the same "0.##" format used for
                                            ' measuring.
                                            e.Graphics.DrawString(
                                                (mSortedOrderLines(mCurrentLine).Count -
                                                 mSortedOrderLines(mCurrentLine).Delivered).ToString("0.##"),
                                                mStdFont,
                                                Brushes.Black, New RectangleF(mCountPos, y, mCountWidth,
                                                                              mStdFont.GetHeight(e.Graphics)), mRight)
                                            ' Draws only an underline across the delivery column,
                                            ' at the bottom of the row's first text line; no value
                                            ' is printed there.
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos,
                                                                y + mStdFont.GetHeight(e.Graphics),
                                                                mDeliverPos + mDeliverWidth,
                                                                y + mStdFont.GetHeight(e.Graphics))

                                            ' Advances by the row height plus a 5-unit gap. For a
                                            ' two-line description of 36 units, the next item
                                            ' starts 41 units lower.
                                            y += descriptionSize.Height + 5
                                        Case 1
                                            ' The line's own Info text, printed under the row in
                                            ' the description column. It must have room for at
                                            ' least one line, otherwise the page ends before it.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > outerLogoHeight Then
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If

                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                ' Measured in the description column's width against
                                                ' the space left on the page, with the same
                                                ' LineLimit format as the order-level texts.
                                                Dim stringSize = e.Graphics.MeasureString(s,
                                                                                          mStdFont,
                                                                                          New SizeF(mDescriptionWidth,
                                                                                                    outerLogoHeight - y),
                                                                                          sf,
                                                                                          lineChars,
                                                                                          lineLines)
                                                ' Shaded like its row so that the row and its texts
                                                ' read as one block.
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             stringSize.Height)
                                                End If

                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mDescriptionPos, y), stringSize),
                                                                      sf)
                                                y += stringSize.Height + 5
                                                ' If only part of the text fitted, the offset is
                                                ' kept and the sub-part stays at 1. The next page
                                                ' then prints the rest of this text without
                                                ' repeating the table row above it.
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If

                                            End If
                                        Case 2
                                            ' PLInfo follows Info under the same row and continues
                                            ' across pages the same way, this time with the
                                            ' sub-part staying at 2.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > outerLogoHeight Then
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If

                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                Dim stringSize = e.Graphics.MeasureString(s,
                                                                                          mStdFont,
                                                                                          New SizeF(mDescriptionWidth,
                                                                                                    outerLogoHeight - y),
                                                                                          sf,
                                                                                          lineChars,
                                                                                          lineLines)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             stringSize.Height)
                                                End If

                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mDescriptionPos, y), stringSize),
                                                                      sf)
                                                y += stringSize.Height + 5
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If

                                            End If
                                    End Select
                                    ' Reached only when a sub-part has finished. It clears the
                                    ' text offset and moves on to the next sub-part of the same
                                    ' line.
                                    mCurrentLinePos = 0
                                    mCurrentLineSection += 1
                                Loop
                            End If
                            ' After the last sub-part, or a skipped line, the sub-part goes back
                            ' to the row and the line index moves on.
                            mCurrentLineSection = 0
                            mCurrentLine += 1
                        Loop
                End Select
                ' Runs after a section has completed, moving to the next section; reaching 3 ends
                ' the body loop.
                mCurrentSection += 1
            End While
            ' Closes the body with a rule at the current y, whether the page ended early or the
            ' body finished.
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            ' While more pages follow, only "Side N" is printed. The page that finishes the body
            ' prints "Side N av N", since only then is the total known.
            If e.HasMorePages Then
                e.Graphics.DrawString(
                    String.Concat("Side ", mCurrentPageNo), mStdFont, Brushes.Black,
                    lw - 80, boxBottom)
            Else
                e.Graphics.DrawString(
                    String.Concat("Side ", mCurrentPageNo, " av ", mCurrentPageNo), mStdFont, Brushes.Black,
                    lw - 80, boxBottom)
            End If
        End Sub

        ''' <summary>
        ''' Draws one page in the narrow receipt layout. Location and barcode do not get columns on
        ''' the main row; they go on a second row under each article row. Overflow leaves the page
        ''' with Exit Sub, because the line loops here are While loops and Exit While would only
        ''' leave the innermost one; the counters stay where they stopped.
        ''' </summary>
        Private Sub BongPrintpage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            Dim lx, lw As Integer
            Dim printSize As Single
            Dim y As Integer
            Dim boxBottom As Integer
            ' pageWidth holds the printable height and is the bottom limit for fit tests.
            ' pageNoWidth is the width of "Side N", used to append the total on the last page.
            Dim pageWidth, pageNoWidth As Single

            'Find kolonnebredder
            mCurrentPageNo += 1
            lx = 0
            lw = CType(e.PageSettings.PrintableArea.Width, Integer)
            ' Measuring runs once per instance, as in the full-page layout, and the result is
            ' reused for all later pages.
            If mArticleNoWidth = 0 Then
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                ' The receipt heading is the shorter "Ant.", so the count column starts at that
                ' width.
                mCountWidth = e.Graphics.MeasureString("Ant.", mBldFont).Width
                For Each ol As OrderLine In mSortedOrderLines
                    printSize = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If printSize > mLocationWidth Then mLocationWidth = printSize
                    printSize = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If printSize > mArticleNoWidth Then mArticleNoWidth = printSize
                    Dim gtinNo As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(gtinNo) Then gtinNo = ol.Article.FirstEanNo
                    If PELLANOR.Ean.IsGTIN13(gtinNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("{0} {1} {2}",
                                                                           gtinNo.Substring(0, 1),
                                                                           gtinNo.Substring(1, 6),
                                                                           gtinNo.Substring(7, 6)),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf gtinNo.Length > 0 Then
                        printSize = e.Graphics.MeasureString(gtinNo, mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    End If
                    printSize = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If printSize > mDescriptionWidth Then mDescriptionWidth = printSize
                    printSize = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If printSize > mCountWidth Then mCountWidth = printSize
                Next
                ' The delivery column here is only as wide as its "Lev." heading.
                mDeliverWidth = e.Graphics.MeasureString("Lev.", mBldFont).Width
                mDeliverPos = lw - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                ' Main row: article number at 0, description 10 units after it, count and delivery
                ' at the right edge. With lw = 280, a delivery width of 25 and a count width of
                ' 20, delivery starts at 255 and count at 225. An article width of 50 puts the
                ' description at 60, with width 225 - 60 - 10 = 155.
                mArticleNoPos = 0
                mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
                ' The second row puts the location at 0 and the barcode 10 units past the location
                ' width; with no locations the barcode starts at 10. mGtinPos is only set when the
                ' barcode column exists.
                mLocationPos = 0
                If mGtinWith > 0 Then
                    mGtinPos = mLocationPos + mLocationWidth + 10
                End If
            End If


            ' The receipt header has no logo, and each title line below advances y instead of
            ' sharing a row with the delivery block.
            y = 0
            pageWidth = e.PageSettings.PrintableArea.Height
            e.Graphics.DrawString(mSetup.Name, mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(String.Concat(mSetup.MailingAddress, ", ",
                                                mSetup.MailingZip, " ", mSetup.MailingCity),
                                  mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            'Tlf/Mail
            Dim telMail As String = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then telMail = "Tlf: " & mSetup.Telephone
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(telMail) Then telMail = "E-post: " & mSetup.CompanyEmail Else telMail = telMail & "  E-post: " & mSetup.CompanyEmail
            End If
            If Not String.IsNullOrWhiteSpace(telMail) Then
                e.Graphics.DrawString(telMail, mStdFont, Brushes.Black,
                                      New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            'Linje
            e.Graphics.DrawString(String.Concat("Org.nr: ", mSetup.CompanyNo), mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            ' A rule separates the company block from the picking-list title.
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)

            y += 1
            e.Graphics.DrawString("Plukkliste nettbutikk", mLrgFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mLrgFont.GetHeight(e.Graphics)), mCenter)
            y += mLrgFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(String.Concat("Ordrenr. ", mOrder.ID), mLrgFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mLrgFont.GetHeight(e.Graphics)), mCenter)
            y += mLrgFont.GetHeight(e.Graphics)
            ' Order date and web order number share one centred line here, to save height on the
            ' narrow paper.
            e.Graphics.DrawString(String.Format("(O.dt: {0}  O.nr. på nett: {1})", mOrder.OrderDate.ToString("g"), mOrder.ExternalRef), mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 5
            e.Graphics.DrawString(mOrder.DeliveryName, mStdFont, Brushes.Black, 10, y)
            e.Graphics.DrawString(DateAndTime.Now.ToShortDateString(), mStdFont, Brushes.Black, lw - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mOrder.DeliveryAddress1, mStdFont, Brushes.Black, 10, y)
            e.Graphics.DrawString(DateAndTime.Now.ToShortTimeString(), mStdFont, Brushes.Black, lw - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            ' boxBottom is the row under the time. The page number is drawn there immediately,
            ' because an early Exit Sub would skip any drawing at the end of the method.
            boxBottom = y
            ' GenericTypographic leaves out the padding that the default format adds, so " av N"
            ' drawn at lw - 80 plus this width follows the page number directly. With a width of
            ' 35, " av 3" starts at lw - 45.
            pageNoWidth = e.Graphics.MeasureString("Side " & CStr(mCurrentPageNo), mStdFont, New PointF(0, 0), StringFormat.GenericTypographic).Width
            e.Graphics.DrawString(String.Concat("Side ", mCurrentPageNo), mStdFont, Brushes.Black, lw - 80, boxBottom)

            e.Graphics.DrawString(mOrder.DeliveryAddress2, mStdFont, Brushes.Black, 10, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(String.Concat(mOrder.DeliveryZip, " ", mOrder.DeliveryCity), mStdFont, Brushes.Black,
                                  10, y)
            y += mStdFont.GetHeight(e.Graphics) + 3
            If mOrder.DeliveryPhone <> String.Empty Then
                e.Graphics.DrawString(String.Concat("Tlf ", mOrder.DeliveryPhone), mStdFont, Brushes.Black, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If
            ' The requested-delivery block is shown when a shipping method with a positive ID is
            ' set or a delivery date exists. The value is printed beside its label and may wrap.
            If mOrder.ShippingMethod.ID > 0 OrElse mOrder.DeliveryDate.HasValue Then
                e.Graphics.DrawString("Ønsket levering:", mStdFont, Brushes.Black, 10, y)
                Dim lbl = e.Graphics.MeasureString("Ønsket levering:", mStdFont)
                Dim value As String
                If mOrder.DeliveryDate.HasValue Then
                    ' With a date, the value is the formatted date followed by " - " and the
                    ' method name, with the name part added only when that name is non-blank.
                    value = String.Concat(Tools.FormatDateTime(mOrder.DeliveryDate.Value, DateAndTime.Now),
                                          If(String.IsNullOrWhiteSpace(mOrder.ShippingMethod.Name), String.Empty,
                                             String.Concat(" - ", mOrder.ShippingMethod.Name)))
                Else
                    value = mOrder.ShippingMethod.Name
                End If
                ' Wraps the value into the width left beside the label, for example 280 - 10 - 90
                ' = 180 for a 90-wide label, and advances y by the wrapped height so a two-line
                ' value takes two lines.
                Dim vSize = e.Graphics.MeasureString(value, mStdFont, CType(lw - 10 - lbl.Width, Integer))
                e.Graphics.DrawString(value, mStdFont, Brushes.Black, New RectangleF(lbl.Width + 10, y, vSize.Width, vSize.Height))
                y += vSize.Height
            End If
            If Not String.IsNullOrWhiteSpace(mOrder.Reference) AndAlso
               mOrder.Reference <> String.Format("Webordre {0}", mOrder.ExternalRef) Then
                e.Graphics.DrawString(String.Concat("Merket: ", mOrder.Reference), mStdFont, Brushes.Black, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If
            Dim kundeTxt As String = Nothing
            If mOrder.Customer.Name <> mOrder.DeliveryName Then
                kundeTxt = String.Format("Bestilt av: {0}", mOrder.Customer.Name)
            End If
            If Not String.IsNullOrWhiteSpace(mOrder.Customer.Telephone) AndAlso
               UBL.GetOnlyDigits(mOrder.Customer.Telephone) <> UBL.GetOnlyDigits(mOrder.DeliveryPhone) Then
                If kundeTxt Is Nothing Then
                    kundeTxt = String.Format("Bestilt kundes tlf: {0}", mOrder.Customer.Telephone)
                Else
                    kundeTxt &= String.Format(" (tlf: {0})", mOrder.Customer.Telephone)
                End If
            End If
            If Not String.IsNullOrWhiteSpace(kundeTxt) Then
                e.Graphics.DrawString(kundeTxt, mStdFont, Brushes.Black, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If
            y += 7
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 3
            e.Graphics.DrawString("Varenr", mBldFont, Brushes.Black,
                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenavn", mBldFont, Brushes.Black,
                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)),
                                  mEllipsis)
            e.Graphics.DrawString("Ant.", mBldFont, Brushes.Black,
                                  New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Lev.", mBldFont, Brushes.Black,
                                  New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 5

            'Det skrives ut følgende linjer
            'mSortedOrderLines...
            While mCurrentSection < 3
                ' Same body stages as the full-page layout. Because every overflow leaves with
                ' Exit Sub, the closing rule and the " av N" suffix are drawn only on the page
                ' that finishes the body.
                Select Case mCurrentSection
                    Case 0
                        If Not String.IsNullOrWhiteSpace(mOrder.Info) Then
                            'Tekst
                            If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim s As String
                            If mCurrentLinePos = 0 Then
                                s = mOrder.Info
                            Else
                                s = mOrder.Info.Substring(mCurrentLinePos)
                            End If

                            Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                            Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                            sf.SetTabStops(0, New Single() {tabSize})

                            Dim lineChars, lineLines As Integer
                            ' Order and line texts here span the combined article, description and
                            ' count widths. They are drawn starting 10 units right of the article
                            ' column, and go as far down as the page allows.
                            Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                         New SizeF(mArticleNoWidth + mDescriptionWidth +
                                                                                   mCountWidth, pageWidth - y), sf,
                                                                         lineChars, lineLines)
                            e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                  New RectangleF(New PointF(mArticleNoPos + 10, y), size), sf)
                            ' Partial fit: the offset is stored and the page ends, with the
                            ' section unchanged for the next call.
                            If lineChars < s.Length Then
                                mCurrentLinePos += lineChars
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            ' The text is finished, so the offset is cleared and y moves past it
                            ' with a 5-unit gap.
                            mCurrentLinePos = 0
                            y += size.Height + 5
                            Exit Select
                        End If
                    Case 1
                        ' PLInfo works like Info above, sharing the same offset counter and
                        ' page-break handling.
                        If Not String.IsNullOrWhiteSpace(mOrder.PLInfo) Then
                            'Tekst
                            If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim s As String
                            If mCurrentLinePos = 0 Then
                                s = mOrder.PLInfo
                            Else
                                s = mOrder.PLInfo.Substring(mCurrentLinePos)
                            End If

                            Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                            Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                            sf.SetTabStops(0, New Single() {tabSize})

                            Dim lineChars, lineLines As Integer
                            Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                         New SizeF(mArticleNoWidth + mDescriptionWidth +
                                                                                   mCountWidth, pageWidth - y), sf,
                                                                         lineChars, lineLines)
                            e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                  New RectangleF(New PointF(mArticleNoPos + 10, y), size), sf)
                            If lineChars < s.Length Then
                                mCurrentLinePos += lineChars
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            mCurrentLinePos = 0
                            y += size.Height + 5
                            Exit Select
                        End If
                    Case 2
                        While mCurrentLine < mSortedOrderLines.Count
                            ' Only lines with an outstanding quantity are printed. Fully delivered
                            ' lines skip the whole block and only advance the line index.
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered <> 0 Then
                                ' Four sub-parts per line: 0 for the main row, 1 for the location
                                ' and barcode row, 2 for Info, 3 for PLInfo.
                                While mCurrentLineSection < 4
                                    Select Case mCurrentLineSection
                                        Case 0
                                            ' The row height comes from the description wrapped to
                                            ' its column width, with a minimum of one text line.
                                            Dim descriptionSize = e.Graphics.MeasureString(
                                                mSortedOrderLines(mCurrentLine).Description,
                                                mStdFont, CType(mDescriptionWidth, Integer))
                                            If mStdFont.GetHeight(e.Graphics) > descriptionSize.Height Then _
                                                descriptionSize.Height =
                                                mStdFont.GetHeight(e.Graphics)
                                            ' A main row that does not fit moves whole to the next
                                            ' page, with the sub-part still 0.
                                            If y + descriptionSize.Height > pageWidth Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            ' Odd list indexes are shaded, and the second row and
                                            ' texts of the same line are shaded the same way.
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                         descriptionSize.Height)
                                            End If
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).ArticleNo,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth,
                                                                                 mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Description,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth,
                                                                                 descriptionSize.Height),
                                                                  mEllipsis)
                                            e.Graphics.DrawString(
                                                (mSortedOrderLines(mCurrentLine).Count -
                                                 mSortedOrderLines(mCurrentLine).Delivered).ToString("0.##"),
                                                mStdFont,
                                                Brushes.Black, New RectangleF(mCountPos, y, mCountWidth,
                                                                              mStdFont.GetHeight(e.Graphics)), mRight)
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos,
                                                                y + mStdFont.GetHeight(e.Graphics),
                                                                mDeliverPos + mDeliverWidth,
                                                                y + mStdFont.GetHeight(e.Graphics))

                                            ' No gap after the main row, so the location and
                                            ' barcode row sits directly beneath it.
                                            y += descriptionSize.Height
                                        Case 1
                                            ' The second row is printed only when at least one
                                            ' line has a location or a barcode, and it is one text
                                            ' line high. If it does not fit, the next page starts
                                            ' with it and the main row is not repeated.
                                            If mLocationWidth > 0 OrElse mGtinWith > 0 Then
                                                If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             mStdFont.GetHeight(e.Graphics))
                                                End If
                                                If mLocationWidth > 0 Then
                                                    e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Article.
                                                                          StandardLocation,
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mLocationPos, y,
                                                                                         mLocationWidth,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                End If
                                                If mGtinWith > 0 Then
                                                    ' The barcode text follows the same candidate and
                                                    ' fallback order as the width measurement above.
                                                    Dim eanNo As String = mSortedOrderLines(mCurrentLine).SizeColor.EanNoString
                                                    If String.IsNullOrEmpty(eanNo) Then eanNo = mSortedOrderLines(mCurrentLine).Article.FirstEanNo
                                                    If PELLANOR.Ean.IsGTIN13(eanNo) Then
                                                        e.Graphics.DrawString(String.Format("{0} {1} {2}",
                                                                                            eanNo.Substring(0, 1),
                                                                                            eanNo.Substring(1, 6),
                                                                                            eanNo.Substring(7, 6)),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf eanNo.Length > 0 Then
                                                        e.Graphics.DrawString(eanNo,
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Prod: {0}", mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    End If
                                                End If
                                                ' The second row always advances one standard line,
                                                ' even if its location and barcode are both empty
                                                ' for this line.
                                                y += mStdFont.GetHeight(e.Graphics)
                                            End If
                                        Case 2
                                            ' The line's Info text, continued across pages through
                                            ' the stored offset with the sub-part held at 2.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If
                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                                             New SizeF(mArticleNoWidth +
                                                                                                       mDescriptionWidth +
                                                                                                       mCountWidth,
                                                                                                       pageWidth - y), sf,
                                                                                             lineChars, lineLines)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             size.Height)
                                                End If
                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mArticleNoPos + 10, y), size), sf)
                                                ' Partial fit ends the page and keeps the offset.
                                                ' The next page resumes inside this text, without
                                                ' the row above it.
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                mCurrentLinePos = 0
                                                y += size.Height + 5
                                            End If
                                            ' Exit Select leaves only the Select block; the
                                            ' sub-part counter below still advances.
                                            Exit Select
                                        Case 3
                                            ' PLInfo is the last sub-part and is handled like
                                            ' Info, with the sub-part held at 3 while it
                                            ' continues.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If
                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                                             New SizeF(mArticleNoWidth +
                                                                                                       mDescriptionWidth +
                                                                                                       mCountWidth,
                                                                                                       pageWidth - y), sf,
                                                                                             lineChars, lineLines)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             size.Height)
                                                End If
                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mArticleNoPos + 10, y), size), sf)
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                mCurrentLinePos = 0
                                                y += size.Height + 5
                                            End If
                                    End Select
                                    ' Moves on to the next sub-part once the current one is
                                    ' complete.
                                    mCurrentLineSection += 1
                                End While
                                ' All four sub-parts are done, so the next line starts again with
                                ' its main row.
                                mCurrentLineSection = 0
                            End If
                            ' Reached for printed and skipped lines alike, advancing through the
                            ' sorted list.
                            mCurrentLine += 1
                        End While
                End Select
                ' Reached only when a section has completed, because every overflow leaves the
                ' method before this point.
                mCurrentSection += 1
            End While
            ' Reached only when all sections have finished, so the closing rule and " av N" appear
            ' on the last page only, completing "Side N av N" next to the page number drawn
            ' earlier.
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            e.Graphics.DrawString(
                String.Concat(" av ", mCurrentPageNo), mStdFont, Brushes.Black,
                lw - 80 + pageNoWidth, boxBottom)
        End Sub
    End Class


    ''' <summary>
    ''' Print document for several orders at once. All their lines are merged into one list and
    ''' sorted, and each row shows the order it belongs to. Order-level Info and PLInfo texts are
    ''' not printed. Otherwise the paging, column measuring and line texts work as in the
    ''' single-order document.
    ''' </summary>
    Private Class WebPickingSummaryListPrintDocument
        Inherits PrintDocument
        Private mSortedOrderLines As List(Of OrderLine)
        Private mCurrentSection As Integer
        Private mCurrentLine As Integer
        Private mCurrentLineSection As Integer
        Private mCurrentLinePos As Integer
        Private mCurrentPageNo As Integer
        Private mSetup As Setup
        Private mStdFont As Font
        Private mBldFont As Font
        Private mLrgFont As Font
        Private mCenter As StringFormat
        Private mRight As StringFormat
        Private mEllipsis As StringFormat
        Private mLocationWidth As Single
        Private mArticleNoWidth As Single
        Private mGtinWith As Single
        Private mGtinPos As Single
        Private mDescriptionWidth As Single
        ''' <summary>
        ''' Width of the order-number column, from the "O.Nr." heading or the widest order ID among
        ''' all merged lines.
        ''' </summary>
        Private mOrderNoWidth As Single
        Private mDeliverWidth As Single
        Private mCountWidth As Single
        Private mLocationPos As Single
        Private mArticleNoPos As Single
        Private mDescriptionPos As Single
        Private mCountPos As Single
        Private mDeliverPos As Single
        ''' <summary>
        ''' Left edge of the order-number column: after the location in the full-page layout, at 0
        ''' in the receipt layout.
        ''' </summary>
        Private mOrderNoPos As Single

        Public Sub New(ByVal printer As OrderDocumentPrinter, ByVal orders As List(Of Order))
            If mSetup Is Nothing Then
                mSetup = New Setup()
            End If
            ' Same printer-slot mapping as the single-order document: unlisted slots fall back to
            ' the picking-list printer, and an invalid name is rejected before any other work.
            Select Case printer
                Case OrderDocumentPrinter.CashPrinter
                    Me.PrinterSettings.PrinterName = mSetup.CashPrinter
                Case OrderDocumentPrinter.PickingListPrinter
                    Me.PrinterSettings.PrinterName = mSetup.PickingListPrinter
                Case OrderDocumentPrinter.Printer
                    Me.PrinterSettings.PrinterName = mSetup.Printer
                Case OrderDocumentPrinter.ExtraPrinter1
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter1
                Case OrderDocumentPrinter.ExtraPrinter2
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter2
                Case OrderDocumentPrinter.ExtraPrinter3
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter3
                Case OrderDocumentPrinter.LabelPrinter
                    Me.PrinterSettings.PrinterName = mSetup.LabelPrinter
                Case OrderDocumentPrinter.ExtraPrinter4
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter4
                Case OrderDocumentPrinter.ExtraPrinter5
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter5
                Case OrderDocumentPrinter.ExtraPrinter6
                    Me.PrinterSettings.PrinterName = mSetup.ExtraPrinter6
                Case Else
                    Me.PrinterSettings.PrinterName = mSetup.PickingListPrinter
            End Select
            If Not Me.PrinterSettings.IsValid Then
                Throw New WarningException("Ugyldig skriver:" & Me.PrinterSettings.PrinterName)
            End If

            ' Calibri is used where available; otherwise GDI+ substitutes a family, and the code
            ' switches to Arial one point smaller.
            mStdFont = New Font("Calibri", 11, FontStyle.Regular)
            If mStdFont.Name <> "Calibri" Then
                mStdFont = New Font("Arial", 10, FontStyle.Regular)
            End If
            mBldFont = New Font("Calibri", 11, FontStyle.Bold)
            If mBldFont.Name <> "Calibri" Then
                mBldFont = New Font("Arial", 10, FontStyle.Bold)
            End If
            mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
            If mLrgFont.Name <> "Calibri" Then
                mLrgFont = New Font("Arial", 15, FontStyle.Regular)
            End If

            mCenter = New StringFormat
            mCenter.Alignment = StringAlignment.Center
            mCenter.FormatFlags = StringFormatFlags.NoWrap

            mRight = New StringFormat
            mRight.Alignment = StringAlignment.Far
            mRight.FormatFlags = 0

            mEllipsis = New StringFormat
            mEllipsis.Trimming = StringTrimming.EllipsisCharacter

            ' Collects the lines of all orders in the order the orders were given. Each line's
            ' Order is later read to print its order number.
            mSortedOrderLines = New List(Of OrderLine)
            For Each o As Order In orders
                mSortedOrderLines.AddRange(o.OrderLines)
            Next
            ' Sorts by the article's standard location and, for equal locations, by the line's
            ' article number. For example, locations B2, A1 and A1 with article numbers 300, 200
            ' and 100 end up in the order A1/100, A1/200, B2/300.
            mSortedOrderLines.Sort(Function(x, y)
                                       Select Case x.Article.StandardLocation.CompareTo(y.Article.StandardLocation)
                                           Case -1
                                               Return -1
                                           Case 1
                                               Return 1
                                           Case 0
                                               Return x.ArticleNo.CompareTo(y.ArticleNo)
                                       End Select
                                   End Function)
        End Sub


        ''' <summary>
        ''' Restarts the page count and the body state for a new job. The section starts at 0
        ''' although sections 0 and 1 print nothing in this document.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
            mCurrentPageNo = 0
            mCurrentLine = 0
            mCurrentLinePos = 0
            mCurrentSection = 0
        End Sub

        ''' <summary>
        ''' Chooses the receipt layout below 600 hundredths of an inch of printable width, and the
        ''' full-page layout otherwise.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            If e.PageSettings.PrintableArea.Width < 600 Then
                BongPrintpage(e)
            Else
                A4PrintPage(e)
            End If
        End Sub

        ''' <summary>
        ''' Full-page summary layout. It adds an order-number column between location and article
        ''' number, uses a shorter header without delivery details, and prints only the line rows
        ''' and their texts. Overflow handling matches the single-order full-page layout: Exit While
        ''' leaves the body and keeps the counters.
        ''' </summary>
        Private Sub A4PrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            Dim lx, lw As Integer
            Dim printSize As Single
            Dim y As Integer
            Dim boxBottom As Integer
            Dim outerLogoHeight As Single

            'Find kolonnebredder
            mCurrentPageNo += 1
            lx = 0
            lw = CType(e.PageSettings.PrintableArea.Width, Integer)
            ' Measuring runs once per instance, on the first page, and covers every merged line
            ' including fully delivered ones.
            If mArticleNoWidth = 0 Then
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                mCountWidth = e.Graphics.MeasureString("Antall", mBldFont).Width
                ' Heading width for the order-number column; the value is then widened by the
                ' widest order ID measured in the loop.
                mOrderNoWidth = e.Graphics.MeasureString("O.Nr.", mBldFont).Width
                For Each ol As OrderLine In mSortedOrderLines
                    printSize = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If printSize > mLocationWidth Then mLocationWidth = printSize
                    printSize = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If printSize > mArticleNoWidth Then mArticleNoWidth = printSize
                    Dim gtinNo As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(gtinNo) Then gtinNo = ol.Article.FirstEanNo
                    If PELLANOR.Ean.IsGTIN13(gtinNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("{0} {1} {2}",
                                                                           gtinNo.Substring(0, 1),
                                                                           gtinNo.Substring(1, 6),
                                                                           gtinNo.Substring(7, 6)),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf gtinNo.Length > 0 Then
                        printSize = e.Graphics.MeasureString(gtinNo, mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    End If
                    printSize = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If printSize > mDescriptionWidth Then mDescriptionWidth = printSize
                    printSize = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If printSize > mCountWidth Then mCountWidth = printSize
                    ' Order IDs are measured as plain strings, the same form in which they are
                    ' printed in the rows.
                    printSize = e.Graphics.MeasureString(CStr(ol.Order.ID), mStdFont).Width
                    If printSize > mOrderNoWidth Then mOrderNoWidth = printSize
                Next
                If mLocationWidth > 0 Then
                    printSize = e.Graphics.MeasureString("Lok.", mBldFont).Width
                    If printSize > mLocationWidth Then mLocationWidth = printSize
                End If
                If mGtinWith > 0 Then
                    printSize = e.Graphics.MeasureString("Strekkode", mBldFont).Width
                    If printSize > mGtinWith Then mGtinWith = printSize
                End If
                ' Layout from the right as in the single-order page, then from the left: with a
                ' location width of 50 the order number starts at 60. An order-number width of 40
                ' puts the article number at 110, and an article width of 70 puts the barcode, or
                ' the description if there is no barcode, at 190.
                mDeliverWidth = 100
                mDeliverPos = lw - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                mLocationPos = 0
                If mLocationWidth > 0 Then
                    mOrderNoPos = mLocationPos + mLocationWidth + 10
                Else
                    mOrderNoPos = 0
                End If
                mArticleNoPos = mOrderNoPos + mOrderNoWidth + 10
                If mGtinWith > 0 Then
                    mGtinPos = mArticleNoPos + mArticleNoWidth + 10
                    mDescriptionPos = mGtinPos + mGtinWith + 10
                Else
                    mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                End If
                ' The description takes the space left between its left edge and the count column.
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
            End If

            'Header
            'Logo
            Dim logo As Image = mSetup.Logo
            Dim logoWidth, logoHeight As Integer
            y = 0
            outerLogoHeight = e.PageSettings.PrintableArea.Height
            ' Same logo sizing as the single-order page: 80 high, proportional width, and capped
            ' to 260 wide when the width would exceed 280.
            logoHeight = 80
            If logo IsNot Nothing Then
                logoWidth = (logoHeight * logo.Width / logo.Height)
                If logoWidth > 280 Then
                    logoWidth = 260
                    logoHeight = (logoWidth * logo.Height / logo.Width)
                End If
                e.Graphics.DrawImage(logo, New RectangleF(0, y, logoWidth, logoHeight))
            End If

            'Firmanavn
            e.Graphics.DrawString(mSetup.Name, mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            'Adresse
            e.Graphics.DrawString(String.Concat(mSetup.MailingAddress, ", ",
                                                mSetup.MailingZip, " ", mSetup.MailingCity),
                                  mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            'Tlf/Mail
            Dim telMail As String = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then telMail = "Tlf: " & mSetup.Telephone
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(telMail) Then telMail = "E-post: " & mSetup.CompanyEmail Else telMail = telMail & "  E-post: " & mSetup.CompanyEmail
            End If
            If Not String.IsNullOrWhiteSpace(telMail) Then
                e.Graphics.DrawString(telMail, mStdFont, Brushes.Black,
                                      New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            'Linje
            e.Graphics.DrawString(String.Concat("Org.nr: ", mSetup.CompanyNo), mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            ' Pushes the separator below the logo when the logo is taller than the company text
            ' block.
            If logoHeight + 10 > y Then y = logoHeight + 10

            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 1
            ' The title is centred, with the print date at the left on the same y and the time on
            ' the next line. The page number is later written at the right on that time line.
            e.Graphics.DrawString("Samleplukkliste", mLrgFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mLrgFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString(DateAndTime.Now.ToShortDateString(), mStdFont, Brushes.Black, 0, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(DateAndTime.Now.ToShortTimeString(), mStdFont, Brushes.Black, 0, y)
            ' boxBottom is the time line; the page number goes there once the page's body is done.
            boxBottom = y
            y += mStdFont.GetHeight(e.Graphics)


            y += 5
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 3
            ' Column headings, with optional columns shown only when they have a width.
            If mLocationWidth > 0 Then
                e.Graphics.DrawString("Lok.", mBldFont, Brushes.Black,
                                      New RectangleF(mLocationPos, y, mLocationWidth, mBldFont.GetHeight(e.Graphics)))
            End If
            e.Graphics.DrawString("O.nr.", mBldFont, Brushes.Black,
                                  New RectangleF(mOrderNoPos, y, mOrderNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenr", mBldFont, Brushes.Black,
                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            If mGtinWith > 0 Then
                e.Graphics.DrawString("Strekkode", mBldFont, Brushes.Black,
                                      New RectangleF(mGtinPos, y, mGtinWith, mBldFont.GetHeight(e.Graphics)))
            End If
            e.Graphics.DrawString("Varenavn", mBldFont, Brushes.Black,
                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)),
                                  mEllipsis)
            e.Graphics.DrawString("Antall", mBldFont, Brushes.Black,
                                  New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Leveres", mBldFont, Brushes.Black,
                                  New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 5

            'Det skrives ut følgende linjer
            'mSortedOrderLines...
            While mCurrentSection < 3
                ' Sections 0 and 1 are empty here, so the first pass steps straight through them
                ' into the line rows while the counter still moves through 0, 1 and 2.
                Select Case mCurrentSection
                    Case 0
                        'Tekst samleplukkliste fjernes
                    Case 1
                        'Tekst plukklistene fjernes
                    Case 2
                        Do While mCurrentLine < mSortedOrderLines.Count
                            ' Lines with nothing outstanding are skipped without printing.
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered = 0 Then
                                mCurrentLineSection = 99
                            Else
                                ' Sub-parts of one line: 0 for the row, 1 for Info, 2 for PLInfo.
                                Do While mCurrentLineSection < 3
                                    Select Case mCurrentLineSection
                                        Case 0
                                            Dim descriptionSize = e.Graphics.MeasureString(
                                                mSortedOrderLines(mCurrentLine).Description,
                                                mStdFont, CType(mDescriptionWidth, Integer))
                                            If mStdFont.GetHeight(e.Graphics) > descriptionSize.Height Then _
                                                descriptionSize.Height =
                                                mStdFont.GetHeight(e.Graphics)
                                            ' A row that would cross the bottom moves whole to the
                                            ' next page.
                                            If y + descriptionSize.Height > outerLogoHeight Then
                                                e.HasMorePages = True
                                                Exit While
                                            End If
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                         descriptionSize.Height)
                                            End If
                                            If mLocationWidth > 0 Then
                                                e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Article.
                                                                          StandardLocation,
                                                                      mStdFont, Brushes.Black,
                                                                      New RectangleF(mLocationPos, y,
                                                                                     mLocationWidth,
                                                                                     mStdFont.GetHeight(
                                                                                         e.Graphics)))
                                            End If
                                            ' Prints the ID of the order this line came from,
                                            ' which tells apart lines merged from different
                                            ' orders.
                                            e.Graphics.DrawString(CStr(mSortedOrderLines(mCurrentLine).Order.ID),
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mOrderNoPos, y, mOrderNoWidth,
                                                                                 mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).ArticleNo,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth,
                                                                                 mStdFont.GetHeight(e.Graphics)))
                                            If mGtinWith > 0 Then
                                                Dim eanNo As String = mSortedOrderLines(mCurrentLine).SizeColor.EanNoString
                                                If String.IsNullOrEmpty(eanNo) Then eanNo = mSortedOrderLines(mCurrentLine).Article.FirstEanNo
                                                If PELLANOR.Ean.IsGTIN13(eanNo) Then
                                                    e.Graphics.DrawString(String.Format("{0} {1} {2}",
                                                                                        eanNo.Substring(0, 1),
                                                                                        eanNo.Substring(1, 6),
                                                                                        eanNo.Substring(7, 6)),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf eanNo.Length > 0 Then
                                                    e.Graphics.DrawString(eanNo,
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Prod: {0}", mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo),
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mGtinPos, y, mGtinWith,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                End If
                                            End If
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Description,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth,
                                                                                 descriptionSize.Height),
                                                                  mEllipsis)
                                            e.Graphics.DrawString(
                                                (mSortedOrderLines(mCurrentLine).Count -
                                                 mSortedOrderLines(mCurrentLine).Delivered).ToString("0.##"),
                                                mStdFont,
                                                Brushes.Black, New RectangleF(mCountPos, y, mCountWidth,
                                                                              mStdFont.GetHeight(e.Graphics)), mRight)
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos,
                                                                y + mStdFont.GetHeight(e.Graphics),
                                                                mDeliverPos + mDeliverWidth,
                                                                y + mStdFont.GetHeight(e.Graphics))

                                            ' The row height plus a 5-unit gap.
                                            y += descriptionSize.Height + 5
                                        Case 1
                                            ' The line's Info text in the description column,
                                            ' continued across pages through the stored offset.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > outerLogoHeight Then
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If

                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                Dim stringSize = e.Graphics.MeasureString(s,
                                                                                          mStdFont,
                                                                                          New SizeF(mDescriptionWidth,
                                                                                                    outerLogoHeight - y),
                                                                                          sf,
                                                                                          lineChars,
                                                                                          lineLines)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             stringSize.Height)
                                                End If

                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mDescriptionPos, y), stringSize),
                                                                      sf)
                                                y += stringSize.Height + 5
                                                ' A partial fit ends the page with the sub-part and
                                                ' offset kept for the next page.
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If

                                            End If
                                        Case 2
                                            ' PLInfo follows Info in the same way.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > outerLogoHeight Then
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If

                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                Dim stringSize = e.Graphics.MeasureString(s,
                                                                                          mStdFont,
                                                                                          New SizeF(mDescriptionWidth,
                                                                                                    outerLogoHeight - y),
                                                                                          sf,
                                                                                          lineChars,
                                                                                          lineLines)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             stringSize.Height)
                                                End If

                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mDescriptionPos, y), stringSize),
                                                                      sf)
                                                y += stringSize.Height + 5
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If

                                            End If
                                    End Select
                                    ' Clears the offset after a finished sub-part and moves on.
                                    mCurrentLinePos = 0
                                    mCurrentLineSection += 1
                                Loop
                            End If
                            ' Back to the row for the next line.
                            mCurrentLineSection = 0
                            mCurrentLine += 1
                        Loop
                End Select
                ' Next section; reaching 3 ends the body loop.
                mCurrentSection += 1
            End While
            ' Closing rule under the body, then "Side N" or, on the page that finishes, "Side N av
            ' N".
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            If e.HasMorePages Then
                e.Graphics.DrawString(
                    String.Concat("Side ", mCurrentPageNo), mStdFont, Brushes.Black,
                    lw - 80, boxBottom)
            Else
                e.Graphics.DrawString(
                    String.Concat("Side ", mCurrentPageNo, " av ", mCurrentPageNo), mStdFont, Brushes.Black,
                    lw - 80, boxBottom)
            End If
        End Sub

        ''' <summary>
        ''' Receipt layout for the summary. Order number, article number, description, count and
        ''' delivery share the main row, and location and barcode go on a second row. Its line loops
        ''' are Do loops, so Exit While leaves the whole body loop, and the footer is still drawn on
        ''' every page: "Side N" while more pages follow, "Side N av N" on the last.
        ''' </summary>
        Private Sub BongPrintpage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            Dim lx, lw As Integer
            Dim printSize As Single
            Dim y As Integer
            Dim boxBottom As Integer
            Dim pageWidth As Single

            'Find kolonnebredder
            mCurrentPageNo += 1
            lx = 0
            lw = CType(e.PageSettings.PrintableArea.Width, Integer)
            ' Measures once per instance, starting from the bold heading widths and the widest
            ' values over all merged lines.
            If mArticleNoWidth = 0 Then
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                mCountWidth = e.Graphics.MeasureString("Ant.", mBldFont).Width
                mOrderNoWidth = e.Graphics.MeasureString("O.Nr.", mBldFont).Width
                For Each ol As OrderLine In mSortedOrderLines
                    printSize = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If printSize > mLocationWidth Then mLocationWidth = printSize
                    printSize = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If printSize > mArticleNoWidth Then mArticleNoWidth = printSize
                    Dim gtinNo As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(gtinNo) Then gtinNo = ol.Article.FirstEanNo
                    If PELLANOR.Ean.IsGTIN13(gtinNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("{0} {1} {2}",
                                                                           gtinNo.Substring(0, 1),
                                                                           gtinNo.Substring(1, 6),
                                                                           gtinNo.Substring(7, 6)),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf gtinNo.Length > 0 Then
                        printSize = e.Graphics.MeasureString(gtinNo, mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        printSize = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo),
                                                             mStdFont).Width
                        If printSize > mGtinWith Then mGtinWith = printSize
                    End If
                    printSize = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If printSize > mDescriptionWidth Then mDescriptionWidth = printSize
                    printSize = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If printSize > mCountWidth Then mCountWidth = printSize
                    printSize = e.Graphics.MeasureString(CStr(ol.Order.ID), mStdFont).Width
                    If printSize > mOrderNoWidth Then mOrderNoWidth = printSize
                Next
                ' The delivery column is as wide as its "Lev." heading.
                mDeliverWidth = e.Graphics.MeasureString("Lev.", mBldFont).Width
                mDeliverPos = lw - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                ' Main row from the left: order number at 0, article number 10 units after it,
                ' description 10 units after that. For example an order width of 40 and an article
                ' width of 50 put the article number at 50 and the description at 110, which then
                ' takes the space up to the count column minus 10.
                mOrderNoPos = 0
                mArticleNoPos = mOrderNoPos + mOrderNoWidth + 10
                mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
                ' Second row: location at 0 and barcode 10 units past the location width, set only
                ' when the barcode column exists.
                mLocationPos = 0
                If mGtinWith > 0 Then
                    mGtinPos = mLocationPos + mLocationWidth + 10
                End If
            End If


            y = 0
            ' Holds the printable height, used as the bottom limit for this page.
            pageWidth = e.PageSettings.PrintableArea.Height
            e.Graphics.DrawString(mSetup.Name, mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(String.Concat(mSetup.MailingAddress, ", ",
                                                mSetup.MailingZip, " ", mSetup.MailingCity),
                                  mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            'Tlf/Mail
            Dim telMail As String = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then telMail = "Tlf: " & mSetup.Telephone
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(telMail) Then telMail = "E-post: " & mSetup.CompanyEmail Else telMail = telMail & "  E-post: " & mSetup.CompanyEmail
            End If
            If Not String.IsNullOrWhiteSpace(telMail) Then
                e.Graphics.DrawString(telMail, mStdFont, Brushes.Black,
                                      New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            'Linje
            e.Graphics.DrawString(String.Concat("Org.nr: ", mSetup.CompanyNo), mStdFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)

            y += 1
            ' Title centred, with the print date at the left on the same y and the time below it.
            e.Graphics.DrawString("Samleplukkliste", mLrgFont, Brushes.Black,
                                  New RectangleF(lx, y, lw, mLrgFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString(DateAndTime.Now.ToShortDateString(), mStdFont, Brushes.Black, 0, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(DateAndTime.Now.ToShortTimeString(), mStdFont, Brushes.Black, 0, y)
            ' Row where the page number is written at the end of the page.
            boxBottom = y
            y += mStdFont.GetHeight(e.Graphics)

            y += 5
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 3
            e.Graphics.DrawString("O.nr.", mBldFont, Brushes.Black,
                                  New RectangleF(mOrderNoPos, y, mOrderNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenr", mBldFont, Brushes.Black,
                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenavn", mBldFont, Brushes.Black,
                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)),
                                  mEllipsis)
            e.Graphics.DrawString("Ant.", mBldFont, Brushes.Black,
                                  New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Lev.", mBldFont, Brushes.Black,
                                  New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            y += 5

            'Det skrives ut følgende linjer
            'mSortedOrderLines...
            While mCurrentSection < 3
                ' The first two sections print nothing in the summary, so the body goes straight
                ' to the lines.
                Select Case mCurrentSection
                    Case 0
                        'Tekst samleplukkliste fjernes
                    Case 1
                        'Plukklistenoter fjernes
                    Case 2
                        Do While mCurrentLine < mSortedOrderLines.Count
                            ' Only lines with an outstanding quantity are printed; the rest only
                            ' advance the index.
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered <> 0 Then
                                ' Four sub-parts: 0 for the main row, 1 for the location and
                                ' barcode row, 2 for Info, 3 for PLInfo.
                                Do While mCurrentLineSection < 4
                                    Select Case mCurrentLineSection
                                        Case 0
                                            Dim descriptionSize = e.Graphics.MeasureString(
                                                mSortedOrderLines(mCurrentLine).Description,
                                                mStdFont, CType(mDescriptionWidth, Integer))
                                            If mStdFont.GetHeight(e.Graphics) > descriptionSize.Height Then _
                                                descriptionSize.Height =
                                                mStdFont.GetHeight(e.Graphics)
                                            ' A main row that does not fit moves whole to the next
                                            ' page.
                                            If y + descriptionSize.Height > pageWidth Then
                                                e.HasMorePages = True
                                                Exit While
                                            End If
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                         descriptionSize.Height)
                                            End If
                                            e.Graphics.DrawString(CStr(mSortedOrderLines(mCurrentLine).Order.ID),
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mOrderNoPos, y, mOrderNoWidth,
                                                                                 mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).ArticleNo,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mArticleNoPos, y, mArticleNoWidth,
                                                                                 mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Description,
                                                                  mStdFont, Brushes.Black,
                                                                  New RectangleF(mDescriptionPos, y, mDescriptionWidth,
                                                                                 descriptionSize.Height),
                                                                  mEllipsis)
                                            e.Graphics.DrawString(
                                                (mSortedOrderLines(mCurrentLine).Count -
                                                 mSortedOrderLines(mCurrentLine).Delivered).ToString("0.##"),
                                                mStdFont,
                                                Brushes.Black, New RectangleF(mCountPos, y, mCountWidth,
                                                                              mStdFont.GetHeight(e.Graphics)), mRight)
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos,
                                                                y + mStdFont.GetHeight(e.Graphics),
                                                                mDeliverPos + mDeliverWidth,
                                                                y + mStdFont.GetHeight(e.Graphics))

                                            ' No gap, so the location and barcode row sits
                                            ' directly under the main row.
                                            y += descriptionSize.Height
                                        Case 1
                                            ' The second row is printed only when some line has a
                                            ' location or barcode. Its shading matches the main
                                            ' row above.
                                            If mLocationWidth > 0 OrElse mGtinWith > 0 Then
                                                If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             mStdFont.GetHeight(e.Graphics))
                                                End If
                                                If mLocationWidth > 0 Then
                                                    e.Graphics.DrawString(mSortedOrderLines(mCurrentLine).Article.
                                                                          StandardLocation,
                                                                          mStdFont, Brushes.Black,
                                                                          New RectangleF(mLocationPos, y,
                                                                                         mLocationWidth,
                                                                                         mStdFont.GetHeight(
                                                                                             e.Graphics)))
                                                End If
                                                If mGtinWith > 0 Then
                                                    Dim eanNo As String = mSortedOrderLines(mCurrentLine).SizeColor.EanNoString
                                                    If String.IsNullOrEmpty(eanNo) Then eanNo = mSortedOrderLines(mCurrentLine).Article.FirstEanNo
                                                    If PELLANOR.Ean.IsGTIN13(eanNo) Then
                                                        e.Graphics.DrawString(String.Format("{0} {1} {2}",
                                                                                            eanNo.Substring(0, 1),
                                                                                            eanNo.Substring(1, 6),
                                                                                            eanNo.Substring(7, 6)),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf eanNo.Length > 0 Then
                                                        e.Graphics.DrawString(eanNo,
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Prod: {0}", mSortedOrderLines(mCurrentLine).Article.ProducerArticleNo),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).SizeColor.SupplierArtNo),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", mSortedOrderLines(mCurrentLine).Article.SupplierArticleNo),
                                                                              mStdFont, Brushes.Black,
                                                                              New RectangleF(mGtinPos, y, mGtinWith,
                                                                                             mStdFont.GetHeight(
                                                                                                 e.Graphics)))
                                                    End If
                                                End If
                                                ' Advances one standard line past the second row.
                                                y += mStdFont.GetHeight(e.Graphics)
                                            End If
                                        Case 2
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If
                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                ' Texts span the article, description and count
                                                ' widths and start 10 units right of the article
                                                ' column.
                                                Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                                             New SizeF(mArticleNoWidth +
                                                                                                       mDescriptionWidth +
                                                                                                       mCountWidth,
                                                                                                       pageWidth - y), sf,
                                                                                             lineChars, lineLines)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             size.Height)
                                                End If
                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mArticleNoPos + 10, y), size), sf)
                                                ' A partial fit stores the offset and ends the page
                                                ' with this sub-part pending.
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                mCurrentLinePos = 0
                                                y += size.Height + 5
                                            End If
                                        Case 3
                                            ' PLInfo is handled like Info and is the last sub-part
                                            ' of each line.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                'Tekst
                                                If y + mStdFont.GetHeight(e.Graphics) > pageWidth Then
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                Dim s As String
                                                If mCurrentLinePos = 0 Then
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If
                                                Dim sf = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.LineLimit)
                                                Dim tabSize As Single = e.Graphics.MeasureString("0000000", mStdFont).Width
                                                sf.SetTabStops(0, New Single() {tabSize})

                                                Dim lineChars, lineLines As Integer
                                                Dim size As SizeF = e.Graphics.MeasureString(s, mStdFont,
                                                                                             New SizeF(mArticleNoWidth +
                                                                                                       mDescriptionWidth +
                                                                                                       mCountWidth,
                                                                                                       pageWidth - y), sf,
                                                                                             lineChars, lineLines)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, lw,
                                                                             size.Height)
                                                End If
                                                e.Graphics.DrawString(s, mStdFont, Brushes.Black,
                                                                      New RectangleF(
                                                                          New PointF(mArticleNoPos + 10, y), size), sf)
                                                If lineChars < s.Length Then
                                                    mCurrentLinePos += lineChars
                                                    e.HasMorePages = True
                                                    Exit While
                                                End If
                                                mCurrentLinePos = 0
                                                y += size.Height + 5
                                            End If
                                    End Select
                                    ' Advances to the next sub-part after one completes.
                                    mCurrentLineSection += 1
                                Loop
                                ' Resets to the main row for the next line.
                                mCurrentLineSection = 0
                            End If
                            ' Moves to the next line, whether it was printed or skipped.
                            mCurrentLine += 1
                        Loop
                End Select
                mCurrentSection += 1
            End While
            ' Closing rule under the body.
            e.Graphics.DrawLine(Pens.Black, lx, y, lw, y)
            ' While more pages follow, only "Side N" is printed; the last page prints "Side N av
            ' N".
            If e.HasMorePages Then
                e.Graphics.DrawString(
                    String.Concat("Side ", mCurrentPageNo), mStdFont, Brushes.Black,
                    lw - 80, boxBottom)
            Else
                e.Graphics.DrawString(
                    String.Concat("Side ", mCurrentPageNo, " av ", mCurrentPageNo), mStdFont, Brushes.Black,
                    lw - 80, boxBottom)
            End If
        End Sub
    End Class

End Class
