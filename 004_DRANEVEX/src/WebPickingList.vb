' Prints warehouse picking lists through Windows Forms printing. Print renders the open lines of
' one order, and PrintSummary merges the lines of many orders into one list sorted by location and
' article number. Each shared method builds a private PrintDocument subclass whose constructor
' picks the printer from Setup, creates fonts and string formats, and sorts the lines. Printing
' then runs without a progress dialog. On every page the document redraws the company and order
' header, then resumes a small state machine (section, line, sub-section and character offset)
' kept in fields between OnPrintPage calls. Pages narrower than 600 hundredths of an inch get a
' compact receipt layout, wider ones the A4 column layout, and column widths are measured only on
' the first page.
''' <summary>
''' Holds the two shared entry points. The document classes below are private, so a caller only
''' supplies the order or orders and an OrderDocumentPrinter target, and handles a WarningException
''' when printing cannot be done.
''' </summary>
Public Class WebPickingList

    ''' <summary>
    ''' Prints the picking list for one order. Only lines whose Count minus Delivered is non-zero
    ''' appear, ordered by the article's standard location, and the page layout is chosen per page
    ''' from the printable width.
    ''' </summary>
    Public Shared Sub Print(ByVal order As Order, ByVal printer As OrderDocumentPrinter)
        ' NoPrint means the caller has chosen not to print, so nothing is built and no printer is
        ' checked.
        If printer = OrderDocumentPrinter.NoPrint Then Return
        ' The constructor runs outside the Try block. An invalid printer name therefore reaches
        ' the caller as the constructor's own WarningException, without the wrapping message used
        ' below.
        Dim doc As New WebPickingListPrintDocument(printer, order)
        ' StandardPrintController sends the job straight to the printer without the status dialog
        ' that a Windows Forms PrintDocument shows by default, so printing does not pop up a
        ' window.
        doc.PrintController = New Printing.StandardPrintController()
        Try
            ' Any failure during the actual print run, such as a driver error or a null field met
            ' while drawing, is rethrown as a WarningException. The original message is shown in
            ' parentheses on a second line, and the exception is kept as the inner exception.
            doc.Print()
        Catch ex As Exception
            Throw New ComponentModel.WarningException("Kunne ikke skrive ut webplukkliste." & vbCrLf & "(" & ex.Message & ")", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one combined list for several orders. All their order lines go into one list sorted
    ''' by location and then article number, and each row carries its order number so the picked
    ''' goods can be split afterwards.
    ''' </summary>
    Public Shared Sub PrintSummary(ByVal orders As List(Of Order), ByVal printer As OrderDocumentPrinter)
        ' Same early exit as Print: NoPrint skips building the document and checking the printer.
        If printer = OrderDocumentPrinter.NoPrint Then Return
        ' As in Print, the constructor is outside the Try, so printer validation errors propagate
        ' unwrapped while errors during rendering get the summary-specific message.
        Dim doc As New WebPickingSummaryListPrintDocument(printer, orders)
        doc.PrintController = New Printing.StandardPrintController()
        Try
            doc.Print()
        Catch ex As Exception
            Throw New ComponentModel.WarningException("Kunne ikke skrive ut samlewebplukkliste." & vbCrLf & "(" & ex.Message & ")", ex)
        End Try
    End Sub

#Region "Printing"

    ''' <summary>
    ''' PrintDocument for a single order. The constructor prepares printer, fonts, formats and
    ''' sorted lines. OnBeginPrint resets the pagination state, and each OnPrintPage call draws one
    ''' page and sets HasMorePages when the content has not all fitted.
    ''' </summary>
    Private Class WebPickingListPrintDocument
        Inherits Printing.PrintDocument

        Public Sub New(ByVal printer As OrderDocumentPrinter, ByVal order As Order)
            MyBase.New()

            ' On a new instance mSetup is Nothing, so a Setup is created here. It supplies the
            ' printer names, the company header fields and the logo used on every page.
            If mSetup Is Nothing Then mSetup = New Setup()
            ' Maps the requested OrderDocumentPrinter to the printer name configured in Setup. For
            ' example, ExtraPrinter2 prints on whatever Setup.ExtraPrinter2 names.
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
                ' Any target not listed above falls back to the configured picking list printer.
                Case Else
                    Me.PrinterSettings.PrinterName = mSetup.PickingListPrinter
            End Select
            ' IsValid checks that the named printer exists on this machine. Failing early here
            ' gives a readable message with the printer name instead of an error deep inside
            ' Print.
            If Not Me.PrinterSettings.IsValid() Then Throw New ComponentModel.WarningException("Ugyldig skriver:" & Me.PrinterSettings.PrinterName)

            ' When a requested font family is not installed, GDI+ substitutes another family and
            ' the Font reports that name. The name check detects a missing Calibri and switches to
            ' Arial one point smaller, to keep roughly the same line height.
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

            ' Centered, non-wrapping format used for the header lines that span the full page
            ' width, so long names are clipped rather than pushed onto a second line.
            mCenter = New StringFormat()
            mCenter.Alignment = StringAlignment.Center
            mCenter.FormatFlags = StringFormatFlags.NoWrap

            ' Right-aligned format for the quantity columns, so numbers line up on their right
            ' edge under the "Antall"/"Leveres" headings.
            mRight = New StringFormat()
            mRight.Alignment = StringAlignment.Far
            mRight.FormatFlags = 0

            ' Ellipsis trimming for the description column: a name wider than its rectangle ends
            ' in "…" instead of being cut mid-character.
            mEllipsis = New StringFormat()
            mEllipsis.Trimming = StringTrimming.EllipsisCharacter

            mOrder = order
            ' Lines are sorted ascending by Article.StandardLocation through the PELLANOR SmartList
            ' sort descriptor, so the list follows the order of locations in the warehouse. Every
            ' later index (mCurrentLine) refers to this sorted list, not to order.OrderLines.
            mSortedOrderLines = order.OrderLines.GetSortedList(New PELLANOR.SmartList(Of OrderLine).SmartListSortDescriptor("Article.StandardLocation", ComponentModel.ListSortDirection.Ascending))
        End Sub
        ''' <summary>
        ''' The order whose header fields, info texts and lines are printed; set once in the
        ''' constructor.
        ''' </summary>
        Private mOrder As Order
        Private mSortedOrderLines As List(Of OrderLine)

        ''' <summary>
        ''' Top-level section being printed, kept across pages: 0 is the order's Info text, 1 is its
        ''' PLInfo text, 2 is the order lines, and 3 means everything is done.
        ''' </summary>
        Private mCurrentSection As Integer
        ''' <summary>
        ''' Index into mSortedOrderLines of the line being printed. It advances past fully delivered
        ''' lines without drawing them.
        ''' </summary>
        Private mCurrentLine As Integer
        ''' <summary>
        ''' Sub-part of the current line. On A4: 0 is the main row, 1 is Info and 2 is PLInfo. The
        ''' receipt layout adds an extra location/barcode row, so it counts 0 to 3.
        ''' </summary>
        Private mCurrentLineSection As Integer
        ''' <summary>
        ''' Character offset into a text that was cut at a page end. The next page continues with
        ''' Substring from here, and it goes back to 0 once the text is complete.
        ''' </summary>
        Private mCurrentLinePos As Integer
        ''' <summary>
        ''' Page counter, incremented at the start of every page. On the last page it is also the
        ''' total, which is why only that page prints "Side n av n".
        ''' </summary>
        Private mCurrentPageNo As Integer
        Private mSetup As Setup
        Private mStdFont, mBldFont, mLrgFont As Font
        Private mCenter, mRight, mEllipsis As StringFormat
        ''' <summary>
        ''' Column widths and left positions in page units. They are computed once on the first page
        ''' from the widest values of all lines. A width of 0 for location or barcode means that
        ''' column is left out of the layout.
        ''' </summary>
        Private mLocationWidth As Single
        Private mArticleNoWidth As Single
        Private mGtinWith As Single
        Private mGtinPos As Single
        Private mDescriptionWidth As Single
        Private mCountWidth As Single
        Private mLocationPos, mArticleNoPos, mDescriptionPos, mCountPos As Single
        Private mDeliverWidth As Single
        Private mDeliverPos As Single

        ''' <summary>
        ''' Resets the pagination state before the first page. Column widths are not reset, because
        ''' they are measured once per document instance, and each print call builds a new instance.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
            mCurrentPageNo = 0
            mCurrentLine = 0
            mCurrentLinePos = 0
            mCurrentSection = 0
        End Sub

        ''' <summary>
        ''' PrintableArea is in hundredths of an inch, so a width under 600 (under 6 inches) selects
        ''' the narrow receipt layout. An A4 sheet, about 827 wide minus margins, selects the A4
        ''' layout.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            If e.PageSettings.PrintableArea.Width < 600 Then
                BongPrintpage(e)
            Else
                A4PrintPage(e)
            End If
        End Sub

        ''' <summary>
        ''' Draws one A4 page. It increments the page number, lays out columns on the first call,
        ''' draws logo, company and order header and the column headings, and then continues the
        ''' section state machine until the page is full or all content is printed.
        ''' </summary>
        Private Sub A4PrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            mCurrentPageNo += 1
            Dim x As Integer = 0
            Dim pageWidth As Integer = e.PageSettings.PrintableArea.Width

            ' mArticleNoWidth is 0 only before the first page, because it is immediately set to at
            ' least the heading width. The expensive measuring loop over all lines therefore runs
            ' once per document.
            If mArticleNoWidth = 0 Then
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                mCountWidth = e.Graphics.MeasureString("Antall", mBldFont).Width

                Dim w As Single
                ' Each column starts at its heading width (or at 0 for location and barcode) and
                ' grows to the widest value across all lines, including fully delivered lines that
                ' are never drawn.
                For Each ol As OrderLine In mSortedOrderLines
                    w = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If w > mLocationWidth Then
                        mLocationWidth = w
                    End If
                    w = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If w > mArticleNoWidth Then
                        mArticleNoWidth = w
                    End If
                    ' The barcode text comes from the first source that has a value. The
                    ' size/color EAN comes first, then the article's first EAN, then the producer
                    ' article number ("Prod:"), then the size/color supplier number and finally
                    ' the article supplier number (both "Lev:"). The drawing code below uses the
                    ' same order, so the measured width matches what is printed.
                    Dim ean As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                    ' A code accepted by PELLANOR.Ean.IsGTIN13 is printed in 1-6-6 groups for easier
                    ' reading. For example, 1234567890128 becomes "1 234567 890128", and that
                    ' grouped form is what gets measured.
                    If PELLANOR.Ean.IsGTIN13(ean) Then
                        w = e.Graphics.MeasureString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf ean.Length > 0 Then
                        w = e.Graphics.MeasureString(ean, mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    End If
                    w = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If w > mDescriptionWidth Then mDescriptionWidth = w
                    ' The quantity shown is what is still to deliver, Count minus Delivered,
                    ' formatted with up to two decimals: 3 - 1 gives "2", and 2.5 - 0 gives "2.5".
                    w = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If w > mCountWidth Then mCountWidth = w
                Next

                ' The "Lok." heading only widens a location column that exists. If every location
                ' measured 0 wide, the column stays at 0 and is dropped instead of showing an
                ' empty heading.
                If mLocationWidth > 0 Then
                    w = e.Graphics.MeasureString("Lok.", mBldFont).Width
                    If w > mLocationWidth Then
                        mLocationWidth = w
                    End If
                End If

                ' Same rule for the barcode column: it is only widened to fit "Strekkode" when at
                ' least one line has some code to show.
                If mGtinWith > 0 Then
                    w = e.Graphics.MeasureString("Strekkode", mBldFont).Width
                    If w > mGtinWith Then
                        mGtinWith = w
                    End If
                End If

                ' Columns are placed from the right edge inward, with 10 units between columns.
                ' For example, with pageWidth 800 and a count width of 45, Leveres starts at 700
                ' and Antall at 645.
                mDeliverWidth = 100
                mDeliverPos = pageWidth - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                mLocationPos = 0
                ' From the left: with a location width of 40, Varenr starts at 50. Without
                ' locations it starts at 0.
                If mLocationWidth > 0 Then
                    mArticleNoPos = mLocationPos + mLocationWidth + 10
                Else
                    mArticleNoPos = 0
                End If
                ' Continuing the example: an article number width of 60 puts the barcode at 120,
                ' and a barcode width of 110 puts the description at 240. Without barcodes, the
                ' description follows the article number directly.
                If mGtinWith > 0 Then
                    mGtinPos = mArticleNoPos + mArticleNoWidth + 10
                    mDescriptionPos = mGtinPos + mGtinWith + 10
                Else
                    mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                End If
                ' The description gets all space left between its start and the Antall column. In
                ' the example that is 645 - 240 - 10 = 395, which replaces the longest-name width
                ' measured above.
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
            End If

            ' The page header is redrawn on every page. footerEnd is the bottom of the printable
            ' area, and every block below is checked against it before drawing.
            Dim logo As Image = mSetup.Logo
            Dim y As Integer = 0
            Dim footerEnd As Single = e.PageSettings.PrintableArea.Height
            Dim logoHeight As Integer = 80

            If Not logo Is Nothing Then
                ' The logo is scaled to 80 high, keeping its aspect ratio. A 400×100 logo gives
                ' 320 wide, which exceeds 280, so it is set to 260 wide and 260×100/400 = 65 high.
                Dim logoWidth As Integer = (logoHeight * logo.Width) / logo.Height
                If logoWidth > 280 Then
                    logoWidth = 260
                    logoHeight = (logoWidth * logo.Height) / logo.Width
                End If
                Dim margin As Integer = 0
                e.Graphics.DrawImage(logo, New RectangleF(margin, y, logoWidth, logoHeight))
            End If

            Dim br As SolidBrush = Brushes.Black
            ' Company name, address, contact line and organisation number are centered across the
            ' full width, each one standard line below the previous, so they can sit beside a logo
            ' on the left.
            e.Graphics.DrawString(mSetup.Name, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            ' Builds the contact line from the telephone and e-mail that are present. With both it
            ' reads "Tlf: … E-post: …", with one only that part, and with neither the line is
            ' skipped without taking vertical space.
            Dim s As String
            s = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then
                s = "Tlf: " + mSetup.Telephone
            End If
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(s) Then
                    s = "E-post: " + mSetup.CompanyEmail
                Else
                    s += "  E-post: " + mSetup.CompanyEmail
                End If
            End If
            If Not String.IsNullOrWhiteSpace(s) Then
                e.Graphics.DrawString(s, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            If logoHeight + 10 > y Then y = logoHeight + 10 ' øvre margin, så text kan skrives til siden hvis logoen er brei.
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 1

            ' The large title, web order number and order date are centered, while delivery name
            ' and address start at the same y on the left. The left column advances by
            ' standard-font lines only, independently of the centered block.
            e.Graphics.DrawString("Plukkliste ordrenr. " & mOrder.ID, mLrgFont, br, New RectangleF(x, y, pageWidth, mLrgFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString("Webordrenr. " & mOrder.ExternalRef, mStdFont, br, New RectangleF(x, y + mLrgFont.GetHeight(e.Graphics), pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString(String.Format("(O.dt: {0})", mOrder.OrderDate.ToString("g")), mStdFont, br, New RectangleF(x, y + mLrgFont.GetHeight(e.Graphics) + mStdFont.GetHeight(e.Graphics), pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            ' Today's date and time go at the right edge, 80 units from it. The row below them
            ' (yPrintPageNr) is kept for the page number, which can only be written once the page
            ' content is known.
            e.Graphics.DrawString(mOrder.DeliveryName, mStdFont, br, 10, y)
            e.Graphics.DrawString(Now.ToShortDateString, mStdFont, br, pageWidth - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mOrder.DeliveryAddress1, mStdFont, br, 10, y)
            e.Graphics.DrawString(Now.ToShortTimeString, mStdFont, br, pageWidth - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            Dim yPrintPageNr As Integer = y
            e.Graphics.DrawString(mOrder.DeliveryAddress2, mStdFont, br, 10, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mOrder.DeliveryZip & " " & mOrder.DeliveryCity, mStdFont, br, 10, y)
            y += mStdFont.GetHeight(e.Graphics) + 3

            If mOrder.DeliveryPhone <> String.Empty Then
                e.Graphics.DrawString("Tlf " & mOrder.DeliveryPhone, mStdFont, br, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            ' The requested delivery line appears when a shipping method is set (ID above 0) or a
            ' delivery date exists. The date is formatted by PELLANOR.Tools.FormatDateTime relative to
            ' now, followed by the method name.
            If mOrder.ShippingMethod.ID > 0 OrElse mOrder.DeliveryDate.HasValue Then
                If mOrder.DeliveryDate.HasValue Then
                    e.Graphics.DrawString("Ønsket levering: " + PELLANOR.Tools.FormatDateTime(mOrder.DeliveryDate.Value, Now) + " - " + mOrder.ShippingMethod.Name, mStdFont, br, 10, y)
                Else
                    e.Graphics.DrawString("Ønsket levering: " + mOrder.ShippingMethod.Name, mStdFont, br, 10, y)
                End If
                y += mStdFont.GetHeight(e.Graphics)
            End If


            ' The reference is printed as "Merket:" unless it is blank or equals "Webordre " plus
            ' the external reference. For example, Reference "Webordre 1042" on an order with
            ' ExternalRef 1042 is not repeated.
            If Not String.IsNullOrWhiteSpace(mOrder.Reference) AndAlso mOrder.Reference <> $"Webordre {mOrder.ExternalRef}" Then
                e.Graphics.DrawString("Merket: " + mOrder.Reference, mStdFont, br, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            ' Adds the customer name only when it differs from the delivery name. The customer
            ' telephone is added only when it differs from the delivery phone as compared through
            ' UBL.GetOnlyDigits, giving "Bestilt av: X (tlf: Y)" or just one of the two parts.
            s = Nothing
            If Not (mOrder.Customer.Name = mOrder.DeliveryName) Then
                s = String.Format("Bestilt av: {0}", mOrder.Customer.Name)
            End If
            If Not String.IsNullOrWhiteSpace(mOrder.Customer.Telephone) AndAlso UBL.GetOnlyDigits(mOrder.Customer.Telephone) <> UBL.GetOnlyDigits(mOrder.DeliveryPhone) Then
                If s Is Nothing Then
                    s = String.Format("Bestilt kundes tlf: {0}", mOrder.Customer.Telephone)
                Else
                    s += String.Format(" (tlf: {0})", mOrder.Customer.Telephone)
                End If
            End If
            If Not String.IsNullOrWhiteSpace(s) Then
                e.Graphics.DrawString(s, mStdFont, br, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            ' Column headings sit between two rules. Location and barcode headings appear only
            ' when their column width is above 0, and "Varenavn" uses ellipsis trimming so a
            ' narrow description column cannot overflow into Antall.
            y += 7
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 3
            If mLocationWidth > 0 Then e.Graphics.DrawString("Lok.", mBldFont, br, New RectangleF(mLocationPos, y, mLocationWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenr", mBldFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            If mGtinWith > 0 Then
                e.Graphics.DrawString("Strekkode", mBldFont, br, New RectangleF(mGtinPos, y, mGtinWith, mBldFont.GetHeight(e.Graphics)))
            End If
            e.Graphics.DrawString("Varenavn", mBldFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)), mEllipsis)
            e.Graphics.DrawString("Antall", mBldFont, br, New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Leveres", mBldFont, br, New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 5

            ' The section loop resumes where the previous page stopped. Every page break sets
            ' HasMorePages and jumps to PageEnd without advancing the section or line counters, so
            ' the interrupted item starts again, or continues from mCurrentLinePos, on the next
            ' page.
            While mCurrentSection < 3
                Select Case mCurrentSection
                    Case 0 ' order info
                        ' Order-level Info text is printed in the description column. An empty or
                        ' whitespace-only text costs no space and moves straight on to the next
                        ' section.
                        If Not String.IsNullOrWhiteSpace(mOrder.Info) Then
                            ' At least one standard line must fit above footerEnd. If not, the
                            ' page ends here and the text starts at the top of the next page's
                            ' content area.
                            If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                e.HasMorePages = True
                                GoTo PageEnd
                            End If

                            Dim s2 As String
                            ' A non-zero offset means the text was cut on the previous page, so
                            ' only the unprinted rest is measured and drawn.
                            If mCurrentLinePos = 0 Then
                                s2 = mOrder.Info
                            Else
                                s2 = mOrder.Info.Substring(mCurrentLinePos)
                            End If
                            Dim charsFitted As Integer
                            Dim linesFilled As Integer
                            ' LineLimit makes MeasureString count only whole lines that fit in the
                            ' given height. charsFitted then tells exactly how much of the text
                            ' landed on this page.
                            Dim info As New StringFormat(StringFormatFlags.LineLimit)
                            ' Tab stops are set every width of "0000000" in the standard font, so
                            ' tab-separated columns inside the info text line up in steps of seven
                            ' digit widths.
                            info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                            ' The text is measured in a box as wide as the description column and
                            ' as high as the space left on the page. The returned size is the area
                            ' actually used, and charsFitted is how many characters it holds.
                            Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mDescriptionWidth, footerEnd - y), info, charsFitted, linesFilled)
                            e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mDescriptionPos, y), size), info)
                            y += size.Height + 10

                            ' When not everything fitted, the offset moves forward by what was
                            ' printed. For example, with 500 characters of which 320 fitted, the
                            ' next page draws Substring(320). Otherwise the offset goes back to 0
                            ' for the next section.
                            If charsFitted < s2.Length Then
                                mCurrentLinePos += charsFitted
                                e.HasMorePages = True
                                GoTo PageEnd
                            Else
                                mCurrentLinePos = 0
                            End If
                        End If
                    Case 1 ' orderline warnings
                        ' Order-level PLInfo is paged exactly like Info above, sharing
                        ' mCurrentLinePos, which was reset to 0 when Info finished.
                        If Not String.IsNullOrWhiteSpace(mOrder.PLInfo) Then
                            If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                e.HasMorePages = True
                                GoTo PageEnd
                            End If

                            Dim s2 As String
                            If mCurrentLinePos = 0 Then
                                s2 = mOrder.PLInfo
                            Else
                                s2 = mOrder.PLInfo.Substring(mCurrentLinePos)
                            End If
                            Dim charsFitted As Integer
                            Dim linesFilled As Integer
                            Dim info As New StringFormat(StringFormatFlags.LineLimit)
                            info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                            Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mDescriptionWidth, footerEnd - y), info, charsFitted, linesFilled)
                            e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mDescriptionPos, y), size), info)
                            y += size.Height + 10

                            If charsFitted < s2.Length Then
                                mCurrentLinePos += charsFitted
                                e.HasMorePages = True
                                GoTo PageEnd
                            Else
                                mCurrentLinePos = 0
                            End If
                        End If
                    Case 2 ' orderlines
                        ' Walks the sorted lines from where the previous page stopped. Each line
                        ' runs through its sub-sections before mCurrentLine advances.
                        While mCurrentLine < mSortedOrderLines.Count
                            ' Lines with nothing left to deliver (Count equal to Delivered) are
                            ' skipped entirely, including their info texts.
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered <> 0 Then
                                ' Sub-sections of one line: the main row, then the line's Info,
                                ' then its PLInfo. A page break inside any of them resumes at that
                                ' same sub-section.
                                While mCurrentLineSection < 3
                                    Select Case mCurrentLineSection
                                        Case 0 ' orderline main

                                            Dim ol As OrderLine = mSortedOrderLines(mCurrentLine)
                                            ' The description may wrap to several lines within the
                                            ' description width. The row is at least one standard
                                            ' line high, and the whole row must fit or it moves to
                                            ' the next page as a unit.
                                            Dim body As SizeF = e.Graphics.MeasureString(ol.Description, mStdFont, mDescriptionWidth)
                                            If mStdFont.GetHeight(e.Graphics) > body.Height Then body.Height = mStdFont.GetHeight(e.Graphics)
                                            If y + body.Height > footerEnd Then
                                                e.HasMorePages = True
                                                GoTo PageEnd
                                            End If
                                            ' Odd indexes in the sorted list get a light grey band
                                            ' across the full width. The parity follows the list
                                            ' index, including skipped delivered lines, so two
                                            ' visible neighbours can share a shade.
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, body.Height)
                                            End If
                                            If mLocationWidth > 0 Then e.Graphics.DrawString(ol.Article.StandardLocation, mStdFont, br, New RectangleF(mLocationPos, y, mLocationWidth, mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(ol.ArticleNo, mStdFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mStdFont.GetHeight(e.Graphics)))
                                            If mGtinWith > 0 Then
                                                ' Same source order as in the measuring loop above,
                                                ' so each value fits the width reserved for it.
                                                Dim ean As String = ol.SizeColor.EanNoString
                                                If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                                                If PELLANOR.Ean.IsGTIN13(ean) Then
                                                    e.Graphics.DrawString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf ean.Length > 0 Then
                                                    e.Graphics.DrawString(ean, mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                End If
                                            End If
                                            e.Graphics.DrawString(ol.Description, mStdFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, body.Height), mEllipsis)
                                            e.Graphics.DrawString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont, br, New RectangleF(mCountPos, y, mCountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                                            ' The Leveres column gets only a rule under the row's
                                            ' first text line. Nothing is printed above it.
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos, y + mStdFont.GetHeight(e.Graphics), mDeliverPos + mDeliverWidth, y + mStdFont.GetHeight(e.Graphics))
                                            ' Five units of spacing separate consecutive line
                                            ' blocks on A4.
                                            y += body.Height + 5
                                        Case 1 ' orderline infos
                                            ' The line's Info text is drawn under its description,
                                            ' with the same band shading as the main row and the
                                            ' same split-and-resume rule as the order texts.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mDescriptionWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                ' The shading height is the measured text height, so
                                                ' a multi-line info text is banded over its full
                                                ' extent.
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mDescriptionPos, y), size), info)
                                                y += size.Height + 5

                                                ' When the text is cut, the offset advances and the
                                                ' page ends. The GoTo skips the reset at the end of
                                                ' the sub-section loop, so the offset survives into
                                                ' the next page.
                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If
                                            End If
                                        Case 2 ' Orderline PLInfo
                                            ' PLInfo of the line follows its Info and is paged the
                                            ' same way, starting from offset 0 because the reset
                                            ' below ran after Info completed.
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mDescriptionWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mDescriptionPos, y), size), info)
                                                y += size.Height + 5

                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If
                                            End If
                                    End Select
                                    ' Reached only when a sub-section finished on this page: the
                                    ' next sub-section starts at its first character.
                                    mCurrentLinePos = 0
                                    mCurrentLineSection += 1
                                End While
                            End If
                            ' Moving to the next line restarts at its main row. This also runs for
                            ' skipped delivered lines.
                            mCurrentLineSection = 0
                            mCurrentLine += 1
                        End While

                End Select
                mCurrentSection += 1
            End While
' Every page ends with a rule under the last printed content. The page number is written last,
' into the row reserved in the header.
PageEnd:
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)

            ' Only the last page knows the total, so earlier pages read "Side 2" and the final one
            ' "Side 3 av 3".
            If e.HasMorePages Then
                e.Graphics.DrawString("Side " & mCurrentPageNo, mStdFont, br, pageWidth - 80, yPrintPageNr)
            Else
                e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, mStdFont, br, pageWidth - 80, yPrintPageNr)
            End If

        End Sub

        ''' <summary>
        ''' Receipt layout for narrow paper. Location and barcode move to a second row under each
        ''' line, info texts span article number, description and count, and the page number's total
        ''' is appended only when the last page finishes.
        ''' </summary>
        Private Sub BongPrintpage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            mCurrentPageNo += 1
            Dim x As Integer = 0
            Dim pageWidth As Integer = e.PageSettings.PrintableArea.Width

            ' Same one-time measuring as on A4, but with the shorter "Ant." heading. Location and
            ' barcode widths later decide only whether the second row is printed, not the columns
            ' on the main row.
            If mArticleNoWidth = 0 Then
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                mCountWidth = e.Graphics.MeasureString("Ant.", mBldFont).Width

                Dim w As Single
                For Each ol As OrderLine In mSortedOrderLines
                    w = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If w > mLocationWidth Then
                        mLocationWidth = w
                    End If
                    w = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If w > mArticleNoWidth Then
                        mArticleNoWidth = w
                    End If
                    Dim ean As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                    If PELLANOR.Ean.IsGTIN13(ean) Then
                        w = e.Graphics.MeasureString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf ean.Length > 0 Then
                        w = e.Graphics.MeasureString(ean, mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    End If
                    w = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If w > mDescriptionWidth Then mDescriptionWidth = w
                    w = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If w > mCountWidth Then mCountWidth = w
                Next

                ' On the narrow page Leveres is only as wide as its "Lev." heading instead of a
                ' fixed 100, leaving more room for the description.
                mDeliverWidth = e.Graphics.MeasureString("Lev.", mBldFont).Width
                mDeliverPos = pageWidth - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                ' The main row starts at the left edge with the article number, and the
                ' description takes what remains. For example, with pageWidth 280, a "Lev." width
                ' of 30 and a count width of 25, Ant. starts at 225, and with a description
                ' starting at 60 it is 155 wide.
                mArticleNoPos = 0
                mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
                ' The second row puts the location at the left edge and the barcode 10 units to
                ' the right of the widest location.
                mLocationPos = 0
                If mGtinWith > 0 Then
                    mGtinPos = mLocationPos + mLocationWidth + 10
                End If

            End If

            ' The receipt header has no logo. Company lines, the title, the order number and the
            ' order date with the web order number are stacked, each on its own centered line.
            Dim y As Integer = 0
            Dim pageNoWidth As Single
            Dim footerEnd As Single = e.PageSettings.PrintableArea.Height

            Dim br As SolidBrush = Brushes.Black
            e.Graphics.DrawString(mSetup.Name, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            Dim s As String
            s = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then
                s = "Tlf: " + mSetup.Telephone
            End If
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(s) Then
                    s = "E-post: " + mSetup.CompanyEmail
                Else
                    s += "  E-post: " + mSetup.CompanyEmail
                End If
            End If
            If Not String.IsNullOrWhiteSpace(s) Then
                e.Graphics.DrawString(s, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)


            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 1
            ' The title and order number use the large font on separate lines, because the narrow
            ' width leaves no room for delivery details beside them.
            e.Graphics.DrawString("Plukkliste nettbutikk", mLrgFont, br, New RectangleF(x, y, pageWidth, mLrgFont.GetHeight(e.Graphics)), mCenter)
            y += mLrgFont.GetHeight(e.Graphics)
            e.Graphics.DrawString("Ordrenr. " & mOrder.ID, mLrgFont, br, New RectangleF(x, y, pageWidth, mLrgFont.GetHeight(e.Graphics)), mCenter)
            y += mLrgFont.GetHeight(e.Graphics)
            ' Order date and web order number share one centered line with the non-wrapping
            ' format, so a long pair is clipped at the page edge.
            e.Graphics.DrawString(String.Format("(O.dt: {0}  O.nr. på nett: {1})", mOrder.OrderDate.ToString("g"), mOrder.ExternalRef), mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 5

            e.Graphics.DrawString(mOrder.DeliveryName, mStdFont, br, 10, y)
            e.Graphics.DrawString(Now.ToShortDateString, mStdFont, br, pageWidth - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mOrder.DeliveryAddress1, mStdFont, br, 10, y)
            e.Graphics.DrawString(Now.ToShortTimeString, mStdFont, br, pageWidth - 80, y)
            y += mStdFont.GetHeight(e.Graphics)
            ' The page number goes on the row below the date and time. Its width is measured now
            ' so that the " av n" total can later be drawn just to its right.
            Dim yPrintPageNr As Integer = y

            ' GenericTypographic measures without the extra padding of the default format, so the
            ' appended " av n" sits close to the number.
            pageNoWidth = e.Graphics.MeasureString("Side " & mCurrentPageNo, mStdFont, New PointF(0, 0), StringFormat.GenericTypographic).Width

            e.Graphics.DrawString("Side " & mCurrentPageNo, mStdFont, br, pageWidth - 80, yPrintPageNr)
            e.Graphics.DrawString(mOrder.DeliveryAddress2, mStdFont, br, 10, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mOrder.DeliveryZip & " " & mOrder.DeliveryCity, mStdFont, br, 10, y)
            y += mStdFont.GetHeight(e.Graphics) + 3
            If mOrder.DeliveryPhone <> String.Empty Then
                e.Graphics.DrawString("Tlf " & mOrder.DeliveryPhone, mStdFont, br, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            ' The label and value are drawn side by side. The value wraps within the width left
            ' after the label (page width minus label minus 10), and y advances by its measured
            ' height, which can be several lines.
            If mOrder.ShippingMethod.ID > 0 OrElse mOrder.DeliveryDate.HasValue Then
                e.Graphics.DrawString("Ønsket levering:", mStdFont, br, 10, y)
                Dim last As Single = e.Graphics.MeasureString("Ønsket levering:", mStdFont).Width
                Dim s2 As String
                If mOrder.DeliveryDate.HasValue Then
                    s2 = PELLANOR.Tools.FormatDateTime(mOrder.DeliveryDate.Value, Now) + If(String.IsNullOrWhiteSpace(mOrder.ShippingMethod.Name), String.Empty, " - " + mOrder.ShippingMethod.Name)
                Else
                    s2 = mOrder.ShippingMethod.Name
                End If
                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, pageWidth - 10 - last)
                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(last + 10, y, size.Width, size.Height))
                y += size.Height
            End If

            If Not String.IsNullOrWhiteSpace(mOrder.Reference) AndAlso mOrder.Reference <> $"Webordre {mOrder.ExternalRef}" Then
                e.Graphics.DrawString("Merket: " + mOrder.Reference, mStdFont, br, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            s = Nothing
            If Not (mOrder.Customer.Name = mOrder.DeliveryName) Then
                s = String.Format("Bestilt av: {0}", mOrder.Customer.Name)
            End If
            If Not String.IsNullOrWhiteSpace(mOrder.Customer.Telephone) AndAlso UBL.GetOnlyDigits(mOrder.Customer.Telephone) <> UBL.GetOnlyDigits(mOrder.DeliveryPhone) Then
                If s Is Nothing Then
                    s = String.Format("Bestilt kundes tlf: {0}", mOrder.Customer.Telephone)
                Else
                    s += String.Format(" (tlf: {0})", mOrder.Customer.Telephone)
                End If
            End If
            If Not String.IsNullOrWhiteSpace(s) Then
                e.Graphics.DrawString(s, mStdFont, br, 10, y)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            y += 7
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 3
            e.Graphics.DrawString("Varenr", mBldFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenavn", mBldFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)), mEllipsis)
            e.Graphics.DrawString("Ant.", mBldFont, br, New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Lev.", mBldFont, br, New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 5

            ' Same section state machine as on A4, except that a page break leaves the method
            ' directly. The closing rule and " av n" are then drawn only on the page where
            ' everything has fitted.
            While mCurrentSection < 3
                Select Case mCurrentSection
                    Case 0 ' order info
                        If Not String.IsNullOrWhiteSpace(mOrder.Info) Then
                            If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            Dim s2 As String
                            If mCurrentLinePos = 0 Then
                                s2 = mOrder.Info
                            Else
                                s2 = mOrder.Info.Substring(mCurrentLinePos)
                            End If
                            Dim charsFitted As Integer
                            Dim linesFilled As Integer
                            Dim info As New StringFormat(StringFormatFlags.LineLimit)
                            info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                            ' Order texts use the combined width of article number, description
                            ' and count, starting 10 units in, since the narrow page has no room
                            ' for a separate description column.
                            Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mArticleNoWidth + mDescriptionWidth + mCountWidth, footerEnd - y), info, charsFitted, linesFilled)
                            e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mArticleNoPos + 10, y), size), info)
                            ' Here the offset is updated before y advances. On a split the page
                            ' ends at once, and on completion the offset goes back to 0 for the
                            ' next section.
                            If charsFitted < s2.Length Then
                                mCurrentLinePos += charsFitted
                                e.HasMorePages = True
                                Exit Sub
                            Else
                                mCurrentLinePos = 0
                            End If
                            y += size.Height + 5
                        End If
                    Case 1 ' orderline warnings
                        If Not String.IsNullOrWhiteSpace(mOrder.PLInfo) Then
                            If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                e.HasMorePages = True
                                Exit Sub
                            End If

                            Dim s2 As String
                            If mCurrentLinePos = 0 Then
                                s2 = mOrder.PLInfo
                            Else
                                s2 = mOrder.PLInfo.Substring(mCurrentLinePos)
                            End If
                            Dim charsFitted As Integer
                            Dim linesFilled As Integer
                            Dim info As New StringFormat(StringFormatFlags.LineLimit)
                            info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                            Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mArticleNoWidth + mDescriptionWidth + mCountWidth, footerEnd - y), info, charsFitted, linesFilled)
                            e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mArticleNoPos + 10, y), size), info)
                            If charsFitted < s2.Length Then
                                mCurrentLinePos += charsFitted
                                e.HasMorePages = True
                                Exit Sub
                            Else
                                mCurrentLinePos = 0
                            End If
                            y += size.Height + 5
                        End If
                    Case 2 ' orderlines
                        While mCurrentLine < mSortedOrderLines.Count
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered <> 0 Then
                                ' Four sub-sections per line: main row, location/barcode row, Info
                                ' and PLInfo. A page break resumes the interrupted one.
                                While mCurrentLineSection < 4
                                    Select Case mCurrentLineSection
                                        Case 0 ' orderline main

                                            Dim ol As OrderLine = mSortedOrderLines(mCurrentLine)
                                            Dim body As SizeF = e.Graphics.MeasureString(ol.Description, mStdFont, mDescriptionWidth)
                                            If mStdFont.GetHeight(e.Graphics) > body.Height Then body.Height = mStdFont.GetHeight(e.Graphics)
                                            If y + body.Height > footerEnd Then
                                                e.HasMorePages = True
                                                Exit Sub
                                            End If
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, body.Height)
                                            End If
                                            e.Graphics.DrawString(ol.ArticleNo, mStdFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(ol.Description, mStdFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, body.Height), mEllipsis)
                                            e.Graphics.DrawString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont, br, New RectangleF(mCountPos, y, mCountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos, y + mStdFont.GetHeight(e.Graphics), mDeliverPos + mDeliverWidth, y + mStdFont.GetHeight(e.Graphics))
                                            ' No spacing after the main row, so the
                                            ' location/barcode row reads as part of the same line.
                                            y += body.Height
                                        Case 1 ' location code
                                            ' The second row appears only when some line has a
                                            ' location or a barcode source. Its band matches the
                                            ' main row so both rows look like one item.
                                            If mLocationWidth > 0 OrElse mGtinWith > 0 Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, mStdFont.GetHeight(e.Graphics))
                                                End If
                                                Dim ol As OrderLine = mSortedOrderLines(mCurrentLine)
                                                If mLocationWidth > 0 Then e.Graphics.DrawString(ol.Article.StandardLocation, mStdFont, br, New RectangleF(mLocationPos, y, mLocationWidth, mStdFont.GetHeight(e.Graphics)))
                                                If mGtinWith > 0 Then
                                                    Dim ean As String = ol.SizeColor.EanNoString
                                                    If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                                                    If PELLANOR.Ean.IsGTIN13(ean) Then
                                                        e.Graphics.DrawString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf ean.Length > 0 Then
                                                        e.Graphics.DrawString(ean, mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    End If
                                                End If
                                                y += mStdFont.GetHeight(e.Graphics)
                                            End If
                                        Case 2 ' orderline infos
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                ' Info and PLInfo of a line wrap over article
                                                ' number, description and count widths, and split
                                                ' across pages through mCurrentLinePos like the
                                                ' order texts.
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mArticleNoWidth + mDescriptionWidth + mCountWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mArticleNoPos + 10, y), size), info)
                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                Else
                                                    mCurrentLinePos = 0
                                                End If
                                                y += size.Height + 5
                                            End If
                                        Case 3 ' Orderline PLInfo
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mArticleNoWidth + mDescriptionWidth + mCountWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mArticleNoPos + 10, y), size), info)
                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    Exit Sub
                                                Else
                                                    mCurrentLinePos = 0
                                                End If
                                                y += size.Height + 5
                                            End If
                                    End Select
                                    mCurrentLineSection += 1
                                End While
                            End If
                            ' After a line's last sub-section, or for a skipped line, the next
                            ' line starts at its main row.
                            mCurrentLineSection = 0
                            mCurrentLine += 1
                        End While

                End Select
                mCurrentSection += 1
            End While
            ' Reached only on the final page, since every break exits early. The closing rule
            ' therefore marks the end of the list.
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            ' Writes " av n" right after the "Side n" already drawn on this page, turning it into
            ' e.g. "Side 3 av 3". Earlier pages keep only "Side n".
            e.Graphics.DrawString(" av " & mCurrentPageNo, mStdFont, br, pageWidth - 80 + pageNoWidth, yPrintPageNr)
        End Sub
    End Class

    ''' <summary>
    ''' PrintDocument for the combined list. It uses the same printer, font and pagination setup as
    ''' the single-order document, but prints lines from many orders with an extra order number
    ''' column and without order-level Info or PLInfo texts.
    ''' </summary>
    Private Class WebPickingSummaryListPrintDocument
        Inherits Printing.PrintDocument

        Public Sub New(ByVal printer As OrderDocumentPrinter, ByVal orders As List(Of Order))
            MyBase.New()

            If mSetup Is Nothing Then mSetup = New Setup()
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
            If Not Me.PrinterSettings.IsValid() Then Throw New ComponentModel.WarningException("Ugyldig skriver:" & Me.PrinterSettings.PrinterName)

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

            mCenter = New StringFormat()
            mCenter.Alignment = StringAlignment.Center
            mCenter.FormatFlags = StringFormatFlags.NoWrap

            mRight = New StringFormat()
            mRight.Alignment = StringAlignment.Far
            mRight.FormatFlags = 0

            mEllipsis = New StringFormat()
            mEllipsis.Trimming = StringTrimming.EllipsisCharacter

            ' Collects the lines of every order into one list. Each line keeps its own Order,
            ' which the order number column reads back through ol.Order.ID.
            mSortedOrderLines = New List(Of OrderLine)
            For Each order As Order In orders
                mSortedOrderLines.AddRange(order.OrderLines)
            Next
            ' Sorts by the article's standard location and, for equal locations, by article
            ' number. Lines for the same article at the same place from different orders therefore
            ' end up next to each other.
            mSortedOrderLines.Sort(Function(x, y)
                                       Dim r As Integer
                                       Select Case x.Article.StandardLocation.CompareTo(y.Article.StandardLocation)
                                           Case -1
                                               r = -1
                                           Case 1
                                               r = 1
                                           Case 0
                                               r = x.ArticleNo.CompareTo(y.ArticleNo)
                                       End Select
                                       Return r
                                   End Function)
        End Sub
        ''' <summary>
        ''' The merged, sorted lines of all orders. mCurrentLine indexes this list across pages as
        ''' in the single-order document.
        ''' </summary>
        Private mSortedOrderLines As List(Of OrderLine)

        Private mCurrentSection As Integer
        Private mCurrentLine As Integer
        Private mCurrentLineSection As Integer
        Private mCurrentLinePos As Integer
        Private mCurrentPageNo As Integer
        Private mSetup As Setup
        Private mStdFont, mBldFont, mLrgFont As Font
        Private mCenter, mRight, mEllipsis As StringFormat
        Private mLocationWidth As Single
        Private mArticleNoWidth As Single
        Private mGtinWith As Single
        Private mGtinPos As Single
        Private mDescriptionWidth As Single
        ''' <summary>
        ''' Width and left position of the order number column, sized from its heading and the
        ''' widest order ID.
        ''' </summary>
        Private mOrderNoWidth As Single
        Private mDeliverWidth As Single
        Private mCountWidth As Single
        Private mLocationPos, mArticleNoPos, mDescriptionPos, mCountPos As Single
        Private mDeliverPos As Single
        Private mOrderNoPos As Single

        ''' <summary>
        ''' Resets page, line, offset and section before printing.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
            mCurrentPageNo = 0
            mCurrentLine = 0
            mCurrentLinePos = 0
            mCurrentSection = 0
        End Sub

        ''' <summary>
        ''' Same width rule as the single-order document: under 600 hundredths of an inch uses the
        ''' receipt layout, otherwise A4.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            If e.PageSettings.PrintableArea.Width < 600 Then
                BongPrintpage(e)
            Else
                A4PrintPage(e)
            End If
        End Sub

        Private Sub A4PrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            mCurrentPageNo += 1
            Dim x As Integer = 0
            Dim pageWidth As Integer = e.PageSettings.PrintableArea.Width

            ' One-time measuring as for a single order, plus the widest order ID, so every line's
            ' order number fits its column.
            If mArticleNoWidth = 0 Then
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                mCountWidth = e.Graphics.MeasureString("Antall", mBldFont).Width
                mOrderNoWidth = e.Graphics.MeasureString("O.Nr.", mBldFont).Width

                Dim w As Single
                For Each ol As OrderLine In mSortedOrderLines
                    w = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If w > mLocationWidth Then
                        mLocationWidth = w
                    End If
                    w = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If w > mArticleNoWidth Then
                        mArticleNoWidth = w
                    End If
                    Dim ean As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                    If PELLANOR.Ean.IsGTIN13(ean) Then
                        w = e.Graphics.MeasureString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf ean.Length > 0 Then
                        w = e.Graphics.MeasureString(ean, mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    End If
                    w = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If w > mDescriptionWidth Then mDescriptionWidth = w
                    w = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If w > mCountWidth Then mCountWidth = w
                    w = e.Graphics.MeasureString(ol.Order.ID, mStdFont).Width
                    If w > mOrderNoWidth Then mOrderNoWidth = w
                Next
                If mLocationWidth > 0 Then
                    w = e.Graphics.MeasureString("Lok.", mBldFont).Width
                    If w > mLocationWidth Then
                        mLocationWidth = w
                    End If
                End If
                If mGtinWith > 0 Then
                    w = e.Graphics.MeasureString("Strekkode", mBldFont).Width
                    If w > mGtinWith Then
                        mGtinWith = w
                    End If
                End If
                mDeliverWidth = 100
                mDeliverPos = pageWidth - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                mLocationPos = 0
                ' The order number column takes the place of the first column after location, and
                ' the article number moves right by its width plus 10. For example, location 40
                ' and order number 50 give Varenr at 110.
                If mLocationWidth > 0 Then
                    mOrderNoPos = mLocationPos + mLocationWidth + 10
                Else
                    mOrderNoPos = 0
                End If
                ' From the article number onward the layout is the same as for a single order:
                ' barcode if present, then a description filling the space up to Antall.
                mArticleNoPos = mOrderNoPos + mOrderNoWidth + 10
                If mGtinWith > 0 Then
                    mGtinPos = mArticleNoPos + mArticleNoWidth + 10
                    mDescriptionPos = mGtinPos + mGtinWith + 10
                Else
                    mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                End If
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
            End If

            Dim logo As Image = mSetup.Logo
            Dim y As Integer = 0
            Dim footerEnd As Single = e.PageSettings.PrintableArea.Height
            Dim logoHeight As Integer = 80

            If Not logo Is Nothing Then
                Dim logoWidth As Integer = (logoHeight * logo.Width) / logo.Height
                If logoWidth > 280 Then
                    logoWidth = 260
                    logoHeight = (logoWidth * logo.Height) / logo.Width
                End If
                Dim margin As Integer = 0
                e.Graphics.DrawImage(logo, New RectangleF(margin, y, logoWidth, logoHeight))
            End If

            Dim br As SolidBrush = Brushes.Black
            e.Graphics.DrawString(mSetup.Name, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            Dim s As String
            s = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then
                s = "Tlf: " + mSetup.Telephone
            End If
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(s) Then
                    s = "E-post: " + mSetup.CompanyEmail
                Else
                    s += "  E-post: " + mSetup.CompanyEmail
                End If
            End If
            If Not String.IsNullOrWhiteSpace(s) Then
                e.Graphics.DrawString(s, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            If logoHeight + 10 > y Then y = logoHeight + 10 ' øvre margin, så text kan skrives til siden hvis logoen er brei.
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 1

            ' The title is centered while the date is at the left on the same row. The time goes
            ' below, and the page number sits at the right of the time row.
            e.Graphics.DrawString("Samleplukkliste", mLrgFont, br, New RectangleF(x, y, pageWidth, mLrgFont.GetHeight(e.Graphics)), mCenter)
            e.Graphics.DrawString(Now.ToShortDateString, mStdFont, br, 0, y)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(Now.ToShortTimeString, mStdFont, br, 0, y)
            Dim yPrintPageNr As Integer = y
            y += mStdFont.GetHeight(e.Graphics)

            y += 5
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 3
            If mLocationWidth > 0 Then e.Graphics.DrawString("Lok.", mBldFont, br, New RectangleF(mLocationPos, y, mLocationWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("O.nr.", mBldFont, br, New RectangleF(mOrderNoPos, y, mOrderNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenr", mBldFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            If mGtinWith > 0 Then
                e.Graphics.DrawString("Strekkode", mBldFont, br, New RectangleF(mGtinPos, y, mGtinWith, mBldFont.GetHeight(e.Graphics)))
            End If
            e.Graphics.DrawString("Varenavn", mBldFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)), mEllipsis)
            e.Graphics.DrawString("Antall", mBldFont, br, New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Leveres", mBldFont, br, New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 5

            ' The section loop is kept in the same shape as for one order, but sections 0 and 1
            ' draw nothing, because a combined list has no single order whose texts apply.
            While mCurrentSection < 3
                Select Case mCurrentSection
                    ' Empty branches: the loop simply moves on to the lines section.
                    Case 0 ' order info
                    Case 1 ' orderline warnings
                    Case 2 ' orderlines
                        While mCurrentLine < mSortedOrderLines.Count
                            ' As for a single order, lines with nothing left to deliver are
                            ' skipped, whichever order they belong to.
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered <> 0 Then
                                While mCurrentLineSection < 3
                                    Select Case mCurrentLineSection
                                        Case 0 ' orderline main

                                            Dim ol As OrderLine = mSortedOrderLines(mCurrentLine)
                                            Dim body As SizeF = e.Graphics.MeasureString(ol.Description, mStdFont, mDescriptionWidth)
                                            If mStdFont.GetHeight(e.Graphics) > body.Height Then body.Height = mStdFont.GetHeight(e.Graphics)
                                            If y + body.Height > footerEnd Then
                                                e.HasMorePages = True
                                                GoTo PageEnd
                                            End If
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, body.Height)
                                            End If
                                            If mLocationWidth > 0 Then e.Graphics.DrawString(ol.Article.StandardLocation, mStdFont, br, New RectangleF(mLocationPos, y, mLocationWidth, mStdFont.GetHeight(e.Graphics)))
                                            ' The order number printed on each row lets the picker
                                            ' sort the goods back into their orders.
                                            e.Graphics.DrawString(ol.Order.ID, mStdFont, br, New RectangleF(mOrderNoPos, y, mOrderNoWidth, mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(ol.ArticleNo, mStdFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mStdFont.GetHeight(e.Graphics)))
                                            If mGtinWith > 0 Then
                                                Dim ean As String = ol.SizeColor.EanNoString
                                                If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                                                If PELLANOR.Ean.IsGTIN13(ean) Then
                                                    e.Graphics.DrawString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf ean.Length > 0 Then
                                                    e.Graphics.DrawString(ean, mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                                                    e.Graphics.DrawString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                End If
                                            End If
                                            e.Graphics.DrawString(ol.Description, mStdFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, body.Height), mEllipsis)
                                            e.Graphics.DrawString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont, br, New RectangleF(mCountPos, y, mCountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos, y + mStdFont.GetHeight(e.Graphics), mDeliverPos + mDeliverWidth, y + mStdFont.GetHeight(e.Graphics))
                                            y += body.Height + 5

                                        Case 1 ' orderline infos
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mDescriptionWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mDescriptionPos, y), size), info)
                                                y += size.Height + 5

                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If
                                            End If
                                        Case 2 ' Orderline PLInfo
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mDescriptionWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mDescriptionPos, y), size), info)
                                                y += size.Height + 5

                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If
                                            End If
                                    End Select
                                    ' A completed sub-section starts the next one at offset 0.
                                    ' Page breaks jump past this, so a cut text resumes at its
                                    ' saved offset.
                                    mCurrentLinePos = 0
                                    mCurrentLineSection += 1
                                End While
                            End If
                            mCurrentLineSection = 0
                            mCurrentLine += 1
                        End While

                End Select
                mCurrentSection += 1
            End While
PageEnd:
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)

            ' Pages before the last read "Side n", and the final page "Side n av n".
            If e.HasMorePages Then
                e.Graphics.DrawString("Side " & mCurrentPageNo, mStdFont, br, pageWidth - 80, yPrintPageNr)
            Else
                e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, mStdFont, br, pageWidth - 80, yPrintPageNr)
            End If

        End Sub

        ''' <summary>
        ''' Receipt layout of the combined list: order number, article number, description, Ant. and
        ''' Lev. on the main row, with location and barcode on a second row as in the single-order
        ''' receipt.
        ''' </summary>
        Private Sub BongPrintpage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            mCurrentPageNo += 1
            Dim x As Integer = 0
            Dim pageWidth As Integer = e.PageSettings.PrintableArea.Width

            If mArticleNoWidth = 0 Then
                mArticleNoWidth = e.Graphics.MeasureString("Varenr", mBldFont).Width
                mDescriptionWidth = e.Graphics.MeasureString("Varenavn", mBldFont).Width
                mCountWidth = e.Graphics.MeasureString("Ant.", mBldFont).Width
                mOrderNoWidth = e.Graphics.MeasureString("O.Nr.", mBldFont).Width

                Dim w As Single
                For Each ol As OrderLine In mSortedOrderLines
                    w = e.Graphics.MeasureString(ol.Article.StandardLocation, mStdFont).Width
                    If w > mLocationWidth Then
                        mLocationWidth = w
                    End If
                    w = e.Graphics.MeasureString(ol.Article.ArticleNo, mStdFont).Width
                    If w > mArticleNoWidth Then
                        mArticleNoWidth = w
                    End If
                    Dim ean As String = ol.SizeColor.EanNoString
                    If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                    If PELLANOR.Ean.IsGTIN13(ean) Then
                        w = e.Graphics.MeasureString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf ean.Length > 0 Then
                        w = e.Graphics.MeasureString(ean, mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                        w = e.Graphics.MeasureString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont).Width
                        If w > mGtinWith Then
                            mGtinWith = w
                        End If
                    End If
                    w = e.Graphics.MeasureString(ol.Article.Name, mStdFont).Width
                    If w > mDescriptionWidth Then mDescriptionWidth = w
                    w = e.Graphics.MeasureString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont).Width
                    If w > mCountWidth Then mCountWidth = w
                    w = e.Graphics.MeasureString(ol.Order.ID, mStdFont).Width
                    If w > mOrderNoWidth Then mOrderNoWidth = w
                Next

                mDeliverWidth = e.Graphics.MeasureString("Lev.", mBldFont).Width
                mDeliverPos = pageWidth - mDeliverWidth
                mCountPos = mDeliverPos - mCountWidth - 10
                ' The main row starts with the order number at the left edge, then the article
                ' number, and the description fills the space up to Ant.
                mOrderNoPos = 0
                mArticleNoPos = mOrderNoPos + mOrderNoWidth + 10
                mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
                mDescriptionWidth = mCountPos - mDescriptionPos - 10
                mLocationPos = 0
                ' The barcode on the second row starts 10 units to the right of the widest
                ' location.
                If mGtinWith > 0 Then
                    mGtinPos = mLocationPos + mLocationWidth + 10
                End If

            End If

            Dim y As Integer = 0
            Dim footerEnd As Single = e.PageSettings.PrintableArea.Height

            Dim br As SolidBrush = Brushes.Black
            e.Graphics.DrawString(mSetup.Name, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            Dim s As String
            s = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then
                s = "Tlf: " + mSetup.Telephone
            End If
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(s) Then
                    s = "E-post: " + mSetup.CompanyEmail
                Else
                    s += "  E-post: " + mSetup.CompanyEmail
                End If
            End If
            If Not String.IsNullOrWhiteSpace(s) Then
                e.Graphics.DrawString(s, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
                y += mStdFont.GetHeight(e.Graphics)
            End If

            e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, mStdFont, br, New RectangleF(x, y, pageWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)

            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 1
            e.Graphics.DrawString("Samleplukkliste", mLrgFont, br, New RectangleF(x, y, pageWidth, mLrgFont.GetHeight(e.Graphics)), mCenter)

            ' Date and time are drawn at the left of the title rows, and the page number goes on
            ' the time row at the right.
            e.Graphics.DrawString(Now.ToShortDateString, mStdFont, br, 0, y)
            y += mStdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(Now.ToShortTimeString, mStdFont, br, 0, y)
            Dim yPrintPageNr As Integer = y
            y += mStdFont.GetHeight(e.Graphics)

            y += 5
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 3

            e.Graphics.DrawString("O.nr.", mBldFont, br, New RectangleF(mOrderNoPos, y, mOrderNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenr", mBldFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Varenavn", mBldFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)), mEllipsis)
            e.Graphics.DrawString("Ant.", mBldFont, br, New RectangleF(mCountPos, y, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Lev.", mBldFont, br, New RectangleF(mDeliverPos, y, mDeliverWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)
            y += 5

            While mCurrentSection < 3
                Select Case mCurrentSection
                    Case 0 ' order info
                    Case 1 ' orderline warnings
                    Case 2 ' orderlines
                        While mCurrentLine < mSortedOrderLines.Count
                            If mSortedOrderLines(mCurrentLine).Count - mSortedOrderLines(mCurrentLine).Delivered <> 0 Then
                                ' Four sub-sections per line as in the single-order receipt, but a
                                ' page break jumps to PageEnd, so every page gets its closing rule
                                ' and page number.
                                While mCurrentLineSection < 4
                                    Select Case mCurrentLineSection
                                        Case 0 ' orderline main

                                            Dim ol As OrderLine = mSortedOrderLines(mCurrentLine)
                                            Dim body As SizeF = e.Graphics.MeasureString(ol.Description, mStdFont, mDescriptionWidth)
                                            If mStdFont.GetHeight(e.Graphics) > body.Height Then body.Height = mStdFont.GetHeight(e.Graphics)
                                            If y + body.Height > footerEnd Then
                                                e.HasMorePages = True
                                                GoTo PageEnd
                                            End If
                                            If mCurrentLine Mod 2 <> 0 Then
                                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, body.Height)
                                            End If
                                            e.Graphics.DrawString(ol.Order.ID, mStdFont, br, New RectangleF(mOrderNoPos, y, mOrderNoWidth, mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(ol.ArticleNo, mStdFont, br, New RectangleF(mArticleNoPos, y, mArticleNoWidth, mStdFont.GetHeight(e.Graphics)))
                                            e.Graphics.DrawString(ol.Description, mStdFont, br, New RectangleF(mDescriptionPos, y, mDescriptionWidth, body.Height), mEllipsis)
                                            e.Graphics.DrawString((ol.Count - ol.Delivered).ToString("0.##"), mStdFont, br, New RectangleF(mCountPos, y, mCountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                                            e.Graphics.DrawLine(Pens.Black, mDeliverPos, y + mStdFont.GetHeight(e.Graphics), mDeliverPos + mDeliverWidth, y + mStdFont.GetHeight(e.Graphics))
                                            y += body.Height
                                        Case 1 ' location code
                                            ' The location/barcode row uses the same source order
                                            ' for the barcode text as the measuring loop, and the
                                            ' same band shading as its main row.
                                            If mLocationWidth > 0 OrElse mGtinWith > 0 Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, mStdFont.GetHeight(e.Graphics))
                                                End If
                                                Dim ol As OrderLine = mSortedOrderLines(mCurrentLine)
                                                If mLocationWidth > 0 Then e.Graphics.DrawString(ol.Article.StandardLocation, mStdFont, br, New RectangleF(mLocationPos, y, mLocationWidth, mStdFont.GetHeight(e.Graphics)))
                                                If mGtinWith > 0 Then
                                                    Dim ean As String = ol.SizeColor.EanNoString
                                                    If String.IsNullOrEmpty(ean) Then ean = ol.Article.FirstEanNo
                                                    If PELLANOR.Ean.IsGTIN13(ean) Then
                                                        e.Graphics.DrawString(String.Format("{0} {1} {2}", ean.Substring(0, 1), ean.Substring(1, 6), ean.Substring(7, 6)), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf ean.Length > 0 Then
                                                        e.Graphics.DrawString(ean, mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Prod: {0}", ol.Article.ProducerArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", ol.SizeColor.SupplierArtNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    ElseIf Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                                                        e.Graphics.DrawString(String.Format("Lev: {0}", ol.Article.SupplierArticleNo), mStdFont, br, New RectangleF(mGtinPos, y, mGtinWith, mStdFont.GetHeight(e.Graphics)))
                                                    End If
                                                End If
                                                y += mStdFont.GetHeight(e.Graphics)
                                            End If
                                        Case 2 ' orderline infos
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).Info) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).Info
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).Info.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mArticleNoWidth + mDescriptionWidth + mCountWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mArticleNoPos + 10, y), size), info)
                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                Else
                                                    mCurrentLinePos = 0
                                                End If
                                                y += size.Height + 5
                                            End If
                                        Case 3 ' Orderline PLInfo
                                            If Not String.IsNullOrWhiteSpace(mSortedOrderLines(mCurrentLine).PLInfo) Then
                                                If y + mStdFont.GetHeight(e.Graphics) > footerEnd Then
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                End If

                                                Dim s2 As String
                                                If mCurrentLinePos = 0 Then
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo
                                                Else
                                                    s2 = mSortedOrderLines(mCurrentLine).PLInfo.Substring(mCurrentLinePos)
                                                End If
                                                Dim charsFitted As Integer
                                                Dim linesFilled As Integer
                                                Dim info As New StringFormat(StringFormatFlags.LineLimit)
                                                info.SetTabStops(0, {e.Graphics.MeasureString("0000000", mStdFont).Width})
                                                Dim size As SizeF = e.Graphics.MeasureString(s2, mStdFont, New SizeF(mArticleNoWidth + mDescriptionWidth + mCountWidth, footerEnd - y), info, charsFitted, linesFilled)
                                                If mCurrentLine Mod 2 <> 0 Then
                                                    e.Graphics.FillRectangle(Brushes.WhiteSmoke, 0, y, pageWidth, size.Height)
                                                End If
                                                e.Graphics.DrawString(s2, mStdFont, br, New RectangleF(New PointF(mArticleNoPos + 10, y), size), info)
                                                If charsFitted < s2.Length Then
                                                    mCurrentLinePos += charsFitted
                                                    e.HasMorePages = True
                                                    GoTo PageEnd
                                                Else
                                                    mCurrentLinePos = 0
                                                End If
                                                y += size.Height + 5
                                            End If
                                    End Select
                                    mCurrentLineSection += 1
                                End While
                            End If
                            mCurrentLineSection = 0
                            mCurrentLine += 1
                        End While

                End Select
                mCurrentSection += 1
            End While
PageEnd:
            e.Graphics.DrawLine(Pens.Black, x, y, pageWidth, y)

            ' The total is shown only on the last page, since the page count is known only when
            ' printing ends.
            If e.HasMorePages Then
                e.Graphics.DrawString("Side " & mCurrentPageNo, mStdFont, br, pageWidth - 80, yPrintPageNr)
            Else
                e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, mStdFont, br, pageWidth - 80, yPrintPageNr)
            End If
        End Sub
    End Class

#End Region

End Class
