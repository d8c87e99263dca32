' Prints a stock order on a PrintDocument in one of three layouts: a stock change summary with
' totals, a counting list, or a counting list that also shows current stock and quantity on order.
' Print picks and checks the printer, attaches the PrintPage handler for the chosen layout, fills
' the location cache for the length of the job and starts printing. BeginPrint then resets the
' paging state and forces A4 portrait. Each PrintPage handler draws the header and as many rows as
' fit above the company footer, and stores the next row in mCurrentLine before asking for another
' page. When mailing, the pages are captured as preview images, turned into a PDF and sent as an
' attachment.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports PELLANOR

Public Class PrintStockOrder

#Region "Members"
    ''' <summary>
    ''' Supplies the fallback printer name, the company name and the optional logo used in every
    ''' page header.
    ''' </summary>
    Private mSetup As New Setup
    ''' <summary>
    ''' Index into mOrder.OrderLines of the next row to draw. A PrintPage handler that runs out of
    ''' room stores the row it stopped at here, so the following page resumes there, and BeginPrint
    ''' sets it back to 0 for each job.
    ''' </summary>
    Private mCurrentLine As Int32
    ''' <summary>
    ''' Set by Print before printing starts; every page handler reads its rows from it.
    ''' </summary>
    Private mOrder As StockOrder
    ''' <summary>
    ''' Declared WithEvents so BeginPrint can be bound with Handles, while Print attaches the
    ''' PrintPage handler at run time to match the layout.
    ''' </summary>
    Private WithEvents mPrintDocument As New PrintDocument
    Private mPageCount As Integer
    ''' <summary>
    ''' Sum of StockChange over the summary rows drawn so far across pages. Like the two totals
    ''' below, it is zeroed in BeginPrint and printed only on the last page.
    ''' </summary>
    Private mTotalChangeCount As Decimal
    ''' <summary>
    ''' Sum of AmountChanged, printed under the last Endring column.
    ''' </summary>
    Private mTotalChange As Decimal
    ''' <summary>
    ''' Sum of StockValue, printed under the Ny verdi column.
    ''' </summary>
    Private mTotalValue As Decimal
#End Region

#Region "Methods"
    ''' <summary>
    ''' Printer selects the target: Nothing uses the printer from the setup, an empty string keeps
    ''' the document's current printer, and any other value is taken as a printer name. Layout picks
    ''' the page handler, and SendAsMail routes the pages into a PDF attachment instead of to a
    ''' printer.
    ''' </summary>
    Public Sub Print(Printer As String, Order As StockOrder, Layout As StockOrderLayout, SendAsMail As Boolean)
        mOrder = Order
        If Printer Is Nothing Then
            mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
        ElseIf Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = Printer
        End If
        ' An unknown printer name is replaced by Nothing, which makes PrinterSettings fall back to
        ' the system default printer. The warning below stops the job only if that default is
        ' invalid as well.
        If mPrintDocument.PrinterSettings.IsValid = False Then
            mPrintDocument.PrinterSettings.PrinterName = Nothing
        End If
        If mPrintDocument.PrinterSettings.IsValid = False Then
            Throw New WarningException(mPrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
        End If
        ' Summary and any unlisted layout value both use the stock change handler.
        Select Case Layout
            Case StockOrderLayout.Counting
                AddHandler mPrintDocument.PrintPage, AddressOf StockCounting_PrintPage
            Case StockOrderLayout.Summary
                AddHandler mPrintDocument.PrintPage, AddressOf StockChange_PrintPage
            Case StockOrderLayout.CountingWithStock
                AddHandler mPrintDocument.PrintPage, AddressOf StockCountingWithStock_PrintPage
            Case Else
                AddHandler mPrintDocument.PrintPage, AddressOf StockChange_PrintPage
        End Select
        ' The preview controller renders pages to images in memory instead of sending them to the
        ' printer, so the PDF below can be built from them.
        If SendAsMail Then mPrintDocument.PrintController = New PreviewPrintController
        Try
            ' The counting layouts turn each row's LocationID into a location name through this
            ' cache, so it must be filled before Print raises the first PrintPage. The Finally
            ' clears it whether printing succeeds or throws, and the exception is passed on
            ' unchanged.
            Cache(Of Location).FillCache(New SmartList(Of Location)(True))
            mPrintDocument.Print()
        Catch ex As Exception
            Throw
        Finally
            Cache(Of Location).ClearCache()
        End Try
        If SendAsMail Then
            ' GetTempFileName creates an empty file on disk. The PDF is saved over it, and the
            ' file is deleted after the mail call returns.
            Dim FileName = System.IO.Path.GetTempFileName()
            Dim MFI As New SimpleMapi.FileInfo

            Dim Image() As System.Drawing.Printing.PreviewPageInfo
            ' This cast holds because the controller was set to PreviewPrintController earlier
            ' whenever SendAsMail is true.
            Image = DirectCast(mPrintDocument.PrintController, System.Drawing.Printing.PreviewPrintController).GetPreviewPageInfo

            ' The PDF takes the document's paper kind and orientation, which BeginPrint set to A4
            ' portrait. Each captured page image is stretched over a full PDF page, with NewPage
            ' called before every page after the first. If no page was captured, nothing is
            ' written to the temp file.
            If Image.Length > 0 Then
                Dim Document As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                Document.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                Document.DrawImage(Image(0).Image, Document.PageRectangle)
                For i As Integer = 1 To Image.Length - 1
                    Document.NewPage()
                    Document.DrawImage(Image(i).Image, Document.PageRectangle)
                Next
                Document.Save(FileName)
            End If
            ' The attachment gets a readable name built from the order ID, while PathName points
            ' at the temp file that holds the data. For example, order 1042 is attached as
            ' Telling_1042.pdf.
            MFI.FileName = "Telling_" & Order.ID & ".pdf"
            MFI.PathName = FileName
            SimpleMapi.SendMail(String.Empty, String.Empty, "Telleutskrift fra " & mSetup.Name, "Her er telleutskriften", {MFI})
            IO.File.Delete(FileName)
        End If
    End Sub

    ''' <summary>
    ''' Joins two parts with ", " only when both are non-blank after trimming, and then keeps them
    ''' untrimmed. Otherwise it returns the trimmed parts run together, which gives the one
    ''' non-blank part or an empty string. For example, ("Storgata 1", "Oslo") gives "Storgata 1,
    ''' Oslo" and (" ", "Oslo ") gives "Oslo".
    ''' </summary>
    Private Function DivideByComma(value1 As String, value2 As String) As String
        Return If(Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty, value1 & ", " & value2, Trim(value1) & Trim(value2))
    End Function

    ''' <summary>
    ''' Runs once per print job before the first page, so every job starts at the first order line
    ''' with zero totals, whatever a previous job left behind.
    ''' </summary>
    Private Sub mPrintDocument_BeginPrint(sender As Object, e As PrintEventArgs) Handles mPrintDocument.BeginPrint
        mCurrentLine = 0
        mPageCount = 0
        mTotalChangeCount = 0
        mTotalChange = 0
        mTotalValue = 0
        Dim Doc As PrintDocument = DirectCast(sender, PrintDocument)
        ' When the current paper is not A4, the first A4 entry the printer offers is used. Failing
        ' that, a custom size of 827 by 1169 hundredths of an inch is set, with RawKind 9 so that
        ' its Kind reads as A4.
        If Doc.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
            For Each ps In Doc.PrinterSettings.PaperSizes
                If (DirectCast(ps, PaperSize).Kind = PaperKind.A4) Then
                    Doc.DefaultPageSettings.PaperSize = DirectCast(ps, PaperSize)
                    Exit For
                End If
            Next

            'I tilfelle A4 ikke er i listen over papirstørreder
            If Doc.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                Doc.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
                Doc.DefaultPageSettings.PaperSize.RawKind = 9
                'A4
            End If
        End If
        ' All three layouts place their columns for portrait width, so landscape is switched off.
        If Doc.DefaultPageSettings.Landscape Then Doc.DefaultPageSettings.Landscape = False
    End Sub

    ''' <summary>
    ''' Draws one page of the stock change summary. The header, BodyLimit and column widths are
    ''' worked out again on every call, while the row position and the totals carry over in fields.
    ''' </summary>
    Private Sub StockChange_PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim FontNormal As New Font("Arial", 10, FontStyle.Regular)
        Dim FontBold As New Font("Arial", 10, FontStyle.Bold)
        Dim FontHeader As New Font("Arial", 15, FontStyle.Regular)
        Dim LeftCenterFormat As New StringFormat With {.Alignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
        ' Far alignment makes each numeric value end at the right edge of its column rectangle.
        Dim RightCenterFormat As New StringFormat With {.Alignment = StringAlignment.Far, .FormatFlags = 0}
        Dim FontInfo As New Font("Arial", 12, FontStyle.Bold)
        Dim AddInfoFont As New Font("Arial", 8, FontStyle.Regular)
        Dim Y As Integer = 10
        'Skriv ut info
        Dim BodyLimit As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, Nothing)
        Dim PageDimensions = e.PageSettings.PrintableArea
        Dim PrintableWidth = PageDimensions.Width
        mPageCount += 1
        ' Without a logo, the company name is printed as text at the top left.
        If mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, FontHeader, System.Drawing.Brushes.Black, 0, Y)
        Else
            'Tegn logo
            Dim ImageHeight As Int32 = 80
            ' The logo is scaled to 80 high, keeping its aspect ratio. If that makes it wider than
            ' 260, the width is capped and the height recomputed. For a 400 by 100 logo, the width
            ' comes to 80*400/100 = 320, which is over the cap, so it is drawn 260 wide and
            ' 260*100/400 = 65 high.
            Dim ImageWidth As Int32 = (ImageHeight * mSetup.Logo.Width) / mSetup.Logo.Height
            If ImageWidth > 260 Then
                ImageWidth = 260
                ImageHeight = (ImageWidth * mSetup.Logo.Height) / mSetup.Logo.Width
            End If
            Dim ImageTop As Int32 = 0
            e.Graphics.DrawImage(mSetup.Logo, New RectangleF(ImageTop, Y, ImageWidth, ImageHeight))
        End If
        ' The order header block always starts at 30 on the right-hand side, beside the logo
        ' rather than below it. Labels sit at PrintableWidth - 200, and values go in 100-wide
        ' boxes from PrintableWidth - 130.
        Y = 30
        'Info om kundens selskap og ordren
        e.Graphics.DrawString("Lagerendring " & CStr(mOrder.ID), FontBold, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        Y += FontBold.Height
        e.Graphics.DrawString("Dato:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.OrderDate.ToShortDateString, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height
        e.Graphics.DrawString("Klokke:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.OrderDate.ToShortTimeString, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height
        e.Graphics.DrawString("Vår ref:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.Employee.Name, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height

        Y += 5
        ' At its tallest the logo covers Y 10 to 90, so when there is a logo the table starts no
        ' higher than 95 to clear it.
        If mSetup.Logo IsNot Nothing AndAlso Y < 95 Then Y = 95
        'Tegn bakgrunnsfint rektangel
        e.Graphics.FillRectangle(System.Drawing.Brushes.Beige, 0, Y, PrintableWidth, FontNormal.Height)
        'Skriv ut ordrelinjer
        Dim ArticleNoWidth As Single = e.Graphics.MeasureString("Varenr", FontNormal).Width
        Dim MeasureWidth As Single
        'Finn kolonnebredder
        Dim RecordsPerPage As Integer = Decimal.Floor((BodyLimit - Y - FontNormal.GetHeight(e.Graphics) - 5) / (FontNormal.GetHeight(e.Graphics) + 10))
        If mCurrentLine + RecordsPerPage > mOrder.OrderLines.Count Then RecordsPerPage = mOrder.OrderLines.Count - mCurrentLine
        For Index As Int32 = mCurrentLine To mCurrentLine + RecordsPerPage - 1
            MeasureWidth = e.Graphics.MeasureString(mOrder.OrderLines(Index).ArticleNo, FontNormal).Width
            If MeasureWidth > ArticleNoWidth Then ArticleNoWidth = MeasureWidth
        Next

        e.Graphics.DrawString("Varenr", FontNormal, System.Drawing.Brushes.Black, 0, Y)
        e.Graphics.DrawString("Beskrivelse", FontNormal, System.Drawing.Brushes.Black, ArticleNoWidth + 10, Y)
        ' The five numeric columns are 80 wide and right-aligned, running from PrintableWidth -
        ' 400 to the right edge. The description fills the gap between the article numbers and
        ' PrintableWidth - 400.
        e.Graphics.DrawString("Ny saldo", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 400, Y, 80, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Endring", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 320, Y, 80, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Snittpris", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 240, Y, 80, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Ny verdi", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 160, Y, 80, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Endring", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 80, Y, 80, FontNormal.Height), RightCenterFormat)

        Y += FontNormal.Height
        e.Graphics.DrawLine(System.Drawing.Pens.Black, 0, Y, PrintableWidth, Y)
        Y += 5
        ' Each row first checks that it fits above BodyLimit. If it does not, the page ends,
        ' mCurrentLine keeps this row, and HasMorePages makes the PrintDocument raise PrintPage
        ' again. Totals are added only after the check, so a row moved to the next page is counted
        ' once.
        For Index As Int32 = mCurrentLine To mOrder.OrderLines.Count - 1
            If Y + FontNormal.Height > BodyLimit Then
                e.HasMorePages = True
                mCurrentLine = Index
                Exit For
            End If
            mTotalChange += mOrder.OrderLines(Index).AmountChanged
            mTotalValue += mOrder.OrderLines(Index).StockValue
            mTotalChangeCount += mOrder.OrderLines(Index).StockChange
            e.Graphics.DrawString(mOrder.OrderLines(Index).ArticleNo, FontNormal, System.Drawing.Brushes.Black, 0, Y)
            ' The description box ends 10 before the Ny saldo column. With PrintableWidth 800 and
            ' ArticleNoWidth 60, it starts at 70 and is 330 wide, reaching 400.
            e.Graphics.DrawString(mOrder.OrderLines(Index).Description, FontNormal, System.Drawing.Brushes.Black, New RectangleF(ArticleNoWidth + 10, Y, PrintableWidth - 410 - ArticleNoWidth, FontNormal.Height))
            e.Graphics.DrawString(mOrder.OrderLines(Index).Count, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 400, Y, 80, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mOrder.OrderLines(Index).StockChange, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 320, Y, 80, FontNormal.Height), RightCenterFormat)
            ' The "n" format adds group separators and two decimals according to the current
            ' culture, for example 1,234.50 in an English culture.
            e.Graphics.DrawString(mOrder.OrderLines(Index).Price.ToString("n"), FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 240, Y, 80, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mOrder.OrderLines(Index).StockValue.ToString("n"), FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 160, Y, 80, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mOrder.OrderLines(Index).AmountChanged.ToString("n"), FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 80, Y, 80, FontNormal.Height), RightCenterFormat)
            Y += FontNormal.Height
        Next

        ' HasMorePages is still false only when the loop reached the last order line, so the
        ' totals line appears once, under the final row of the last page.
        If Not e.HasMorePages Then
            e.Graphics.DrawString(mTotalChangeCount.ToString("n"), FontBold, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 320, Y, 80, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mTotalValue.ToString("n"), FontBold, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 160, Y, 80, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mTotalChange.ToString("n"), FontBold, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 80, Y, 80, FontNormal.Height), RightCenterFormat)
        End If

    End Sub

    ''' <summary>
    ''' Draws one page of the counting list: each article row shows its location name, its sales
    ''' price and a short ruled line on the right where the counted quantity can be written by hand.
    ''' Rows are spaced font height plus 10 apart to leave room for writing.
    ''' </summary>
    Private Sub StockCounting_PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim FontNormal As New Font("Arial", 10, FontStyle.Regular)
        Dim FontBold As New Font("Arial", 10, FontStyle.Bold)
        Dim FontHeader As New Font("Arial", 15, FontStyle.Regular)
        Dim LeftCenterFormat As New StringFormat With {.Alignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
        Dim RightCenterFormat As New StringFormat With {.Alignment = StringAlignment.Far, .FormatFlags = 0}
        Dim FontInfo As New Font("Arial", 12, FontStyle.Bold)
        Dim AddInfoFont As New Font("Arial", 8, FontStyle.Regular)

        Dim Y As Integer = 10
        'Skriv ut info
        Dim BodyLimit As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, Nothing)

        Dim PageDimensions = e.PageSettings.PrintableArea
        Dim PrintableWidth = PageDimensions.Width

        mPageCount += 1

        If mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, FontHeader, System.Drawing.Brushes.Black, 0, Y)
        Else
            'Tegn logo
            Dim ImageHeight As Int32 = 80
            Dim ImageWidth As Int32 = (ImageHeight * mSetup.Logo.Width) / mSetup.Logo.Height
            If ImageWidth > 260 Then
                ImageWidth = 260
                ImageHeight = (ImageWidth * mSetup.Logo.Height) / mSetup.Logo.Width
            End If
            Dim ImageTop As Int32 = 0
            e.Graphics.DrawImage(mSetup.Logo, New RectangleF(ImageTop, Y, ImageWidth, ImageHeight))
        End If

        Y = 30
        'Info om kundens selskap og ordren
        e.Graphics.DrawString("Telleliste " & CStr(mOrder.ID), FontBold, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        Y += FontBold.Height
        e.Graphics.DrawString("Dato:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.OrderDate.ToShortDateString, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height
        e.Graphics.DrawString("Klokke:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.OrderDate.ToShortTimeString, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height
        e.Graphics.DrawString("Vår ref:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.Employee.Name, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height

        Y += 5
        If mSetup.Logo IsNot Nothing AndAlso Y < 95 Then Y = 95
        'Tegn bakgrunnsfint rektangel
        e.Graphics.FillRectangle(System.Drawing.Brushes.Beige, 0, Y, PrintableWidth, FontNormal.Height)
        'Skriv ut ordrelinjer
        Dim ArticleNoWidth As Single = 0
        ' In this layout, ArticleNoWidth ends up holding the widest StandardLocation among the
        ' page's rows, and LocationWidth holds the widest article number, at least as wide as the
        ' "Varenr" heading.
        Dim LocationWidth As Single = e.Graphics.MeasureString("Varenr", FontNormal).Width
        Dim MeasureWidth As Single
        'Finn kolonnebredder
        Dim RecordsPerPage As Integer = Decimal.Floor((BodyLimit - Y - FontNormal.GetHeight(e.Graphics) - 5) / (FontNormal.GetHeight(e.Graphics) + 10))

        If mCurrentLine + RecordsPerPage > mOrder.OrderLines.Count Then RecordsPerPage = mOrder.OrderLines.Count - mCurrentLine
        For Index As Int32 = mCurrentLine To mCurrentLine + RecordsPerPage - 1
            MeasureWidth = e.Graphics.MeasureString(mOrder.OrderLines(Index).ArticleNo, FontNormal).Width
            If MeasureWidth > LocationWidth Then LocationWidth = MeasureWidth
            MeasureWidth = e.Graphics.MeasureString(mOrder.OrderLines(Index).Article.StandardLocation, FontNormal).Width
            If MeasureWidth > ArticleNoWidth Then ArticleNoWidth = MeasureWidth
        Next


        ' The choice is made page by page, so pages of one list can differ in whether the leftmost
        ' column appears. When it does, article numbers move right by ArticleNoWidth + 10 and
        ' descriptions by a further LocationWidth + 10.
        If ArticleNoWidth > 0 Then 'Ha den kolonnen hvis en eller flere av linjene har lagerplass registrert
            e.Graphics.DrawString("Varenr", FontNormal, System.Drawing.Brushes.Black, ArticleNoWidth + 10, Y)
            e.Graphics.DrawString("Beskrivelse", FontNormal, System.Drawing.Brushes.Black, ArticleNoWidth + LocationWidth + 20, Y)
        Else
            e.Graphics.DrawString("Varenr", FontNormal, System.Drawing.Brushes.Black, 0, Y)
            e.Graphics.DrawString("Beskrivelse", FontNormal, System.Drawing.Brushes.Black, LocationWidth + 10, Y)
        End If

        ' Three 70-wide right-aligned columns take the last 210 units: location name, sales price
        ' and the blank Antall column.
        e.Graphics.DrawString("Lager", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 210, Y, 70, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Utpris", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 140, Y, 70, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Antall", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 70, Y, 70, FontNormal.Height), RightCenterFormat)

        Y += FontNormal.Height
        e.Graphics.DrawLine(System.Drawing.Pens.Black, 0, Y, PrintableWidth, Y)
        Y += 5
        ' Unlike the summary, running out of room returns at once, because nothing follows the
        ' rows on this layout.
        For Index As Int32 = mCurrentLine To mOrder.OrderLines.Count - 1
            If Y + FontNormal.Height > BodyLimit Then
                e.HasMorePages = True
                mCurrentLine = Index
                Return
            End If
            If ArticleNoWidth > 0 Then 'Ha den kolonnen hvis en eller flere av linjene har lagerplass registrert
                e.Graphics.DrawString(mOrder.OrderLines(Index).Article.StandardLocation, FontNormal, System.Drawing.Brushes.Black, 0, Y)
                e.Graphics.DrawString(mOrder.OrderLines(Index).ArticleNo, FontNormal, System.Drawing.Brushes.Black, ArticleNoWidth + 10, Y)
                ' The description box ends at PrintableWidth - 210, where the Lager column begins.
                ' Its start, ArticleNoWidth + LocationWidth + 20, plus its width, PrintableWidth -
                ' 230 - ArticleNoWidth - LocationWidth, add up to that point.
                e.Graphics.DrawString(mOrder.OrderLines(Index).Description, FontNormal, System.Drawing.Brushes.Black, New RectangleF(ArticleNoWidth + LocationWidth + 20, Y, PrintableWidth - 230 - ArticleNoWidth - LocationWidth, FontNormal.Height))
            Else
                e.Graphics.DrawString(mOrder.OrderLines(Index).ArticleNo, FontNormal, System.Drawing.Brushes.Black, 0, Y)
                e.Graphics.DrawString(mOrder.OrderLines(Index).Description, FontNormal, System.Drawing.Brushes.Black, New RectangleF(LocationWidth + 10, Y, PrintableWidth - 220 - LocationWidth, FontNormal.Height))
            End If
            ' The name comes from the location cache filled in Print, looked up by the row's
            ' LocationID.
            e.Graphics.DrawString(Cache(Of Location).GetID(mOrder.OrderLines(Index).LocationID).Name, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 210, Y, 70, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mOrder.OrderLines(Index).Article.SalesPrice.ToString("n"), FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 140, Y, 70, FontNormal.Height), RightCenterFormat)
            ' Draws a 60-wide line along the bottom of the Antall cell as the field for the
            ' counted amount.
            e.Graphics.DrawLine(System.Drawing.Pens.Black, PrintableWidth - 60, Y + FontNormal.Height, PrintableWidth, Y + FontNormal.Height)
            Y += FontNormal.Height + 10
        Next

    End Sub
    ''' <summary>
    ''' Draws the counting list with two extra columns: the current stock and the quantity on order
    ''' for the row's location and size/colour. The header, paging and location-column logic match
    ''' the plain counting layout; only the right-hand columns shift left to make room.
    ''' </summary>
    Private Sub StockCountingWithStock_PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim FontNormal As New Font("Arial", 10, FontStyle.Regular)
        Dim FontBold As New Font("Arial", 10, FontStyle.Bold)
        Dim FontHeader As New Font("Arial", 15, FontStyle.Regular)
        Dim LeftCenterFormat As New StringFormat With {.Alignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
        Dim RightCenterFormat As New StringFormat With {.Alignment = StringAlignment.Far, .FormatFlags = 0}
        Dim FontInfo As New Font("Arial", 12, FontStyle.Bold)
        Dim AddInfoFont As New Font("Arial", 8, FontStyle.Regular)

        Dim Y As Integer = 10
        'Skriv ut info
        Dim BodyLimit As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, Nothing)

        Dim PageDimensions = e.PageSettings.PrintableArea
        Dim PrintableWidth = PageDimensions.Width

        mPageCount += 1

        If mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, FontHeader, System.Drawing.Brushes.Black, 0, Y)
        Else
            'Tegn logo
            Dim ImageHeight As Int32 = 80
            Dim ImageWidth As Int32 = (ImageHeight * mSetup.Logo.Width) / mSetup.Logo.Height
            If ImageWidth > 260 Then
                ImageWidth = 260
                ImageHeight = (ImageWidth * mSetup.Logo.Height) / mSetup.Logo.Width
            End If
            Dim ImageTop As Int32 = 0
            e.Graphics.DrawImage(mSetup.Logo, New RectangleF(ImageTop, Y, ImageWidth, ImageHeight))
        End If

        Y = 30
        'Info om kundens selskap og ordren
        e.Graphics.DrawString("Telleliste " & CStr(mOrder.ID), FontBold, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        Y += FontBold.Height
        e.Graphics.DrawString("Dato:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.OrderDate.ToShortDateString, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height
        e.Graphics.DrawString("Klokke:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.OrderDate.ToShortTimeString, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height
        e.Graphics.DrawString("Vår ref:", FontNormal, System.Drawing.Brushes.Black, PrintableWidth - 200, Y)
        e.Graphics.DrawString(mOrder.Employee.Name, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 130, Y, 100, FontNormal.Height))
        Y += FontNormal.Height

        Y += 5
        If mSetup.Logo IsNot Nothing AndAlso Y < 95 Then Y = 95
        'Tegn bakgrunnsfint rektangel
        e.Graphics.FillRectangle(System.Drawing.Brushes.Beige, 0, Y, PrintableWidth, FontNormal.Height)
        'Skriv ut ordrelinjer
        Dim ArticleNoWidth As Single = 0
        Dim LocationWidth As Single = e.Graphics.MeasureString("Varenr", FontNormal).Width
        Dim MeasureWidth As Single
        'Finn kolonnebredder
        Dim RecordsPerPage As Integer = Decimal.Floor((BodyLimit - Y - FontNormal.GetHeight(e.Graphics) - 5) / (FontNormal.GetHeight(e.Graphics) + 10))

        If mCurrentLine + RecordsPerPage > mOrder.OrderLines.Count Then RecordsPerPage = mOrder.OrderLines.Count - mCurrentLine
        For Index As Int32 = mCurrentLine To mCurrentLine + RecordsPerPage - 1
            MeasureWidth = e.Graphics.MeasureString(mOrder.OrderLines(Index).ArticleNo, FontNormal).Width
            If MeasureWidth > LocationWidth Then LocationWidth = MeasureWidth
            MeasureWidth = e.Graphics.MeasureString(mOrder.OrderLines(Index).Article.StandardLocation, FontNormal).Width
            If MeasureWidth > ArticleNoWidth Then ArticleNoWidth = MeasureWidth
        Next


        If ArticleNoWidth > 0 Then 'Ha den kolonnen hvis en eller flere av linjene har lagerplass registrert
            e.Graphics.DrawString("Varenr", FontNormal, System.Drawing.Brushes.Black, ArticleNoWidth + 10, Y)
            e.Graphics.DrawString("Beskrivelse", FontNormal, System.Drawing.Brushes.Black, ArticleNoWidth + LocationWidth + 20, Y)
        Else
            e.Graphics.DrawString("Varenr", FontNormal, System.Drawing.Brushes.Black, 0, Y)
            e.Graphics.DrawString("Beskrivelse", FontNormal, System.Drawing.Brushes.Black, LocationWidth + 10, Y)
        End If

        ' Five 70-wide columns now fill the last 350 units, so descriptions end at PrintableWidth
        ' - 350 instead of PrintableWidth - 210.
        e.Graphics.DrawString("Lager", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 350, Y, 70, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Utpris", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 280, Y, 70, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("Saldo", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 210, Y, 70, FontNormal.Height), RightCenterFormat)
        e.Graphics.DrawString("I ordre", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 140, Y, 70, FontNormal.Height), RightCenterFormat)


        e.Graphics.DrawString("Antall", FontNormal, System.Drawing.Brushes.Black, New Rectangle(PrintableWidth - 70, Y, 70, FontNormal.Height), RightCenterFormat)


        Y += FontNormal.Height
        e.Graphics.DrawLine(System.Drawing.Pens.Black, 0, Y, PrintableWidth, Y)
        Y += 5
        For Index As Int32 = mCurrentLine To mOrder.OrderLines.Count - 1
            If Y + FontNormal.Height > BodyLimit Then
                e.HasMorePages = True
                mCurrentLine = Index
                Return
            End If
            If ArticleNoWidth > 0 Then 'Ha den kolonnen hvis en eller flere av linjene har lagerplass registrert
                e.Graphics.DrawString(mOrder.OrderLines(Index).Article.StandardLocation, FontNormal, System.Drawing.Brushes.Black, 0, Y)
                e.Graphics.DrawString(mOrder.OrderLines(Index).ArticleNo, FontNormal, System.Drawing.Brushes.Black, ArticleNoWidth + 10, Y)
                e.Graphics.DrawString(mOrder.OrderLines(Index).Description, FontNormal, System.Drawing.Brushes.Black, New RectangleF(ArticleNoWidth + LocationWidth + 20, Y, PrintableWidth - 370 - ArticleNoWidth - LocationWidth, FontNormal.Height))
            Else
                e.Graphics.DrawString(mOrder.OrderLines(Index).ArticleNo, FontNormal, System.Drawing.Brushes.Black, 0, Y)
                e.Graphics.DrawString(mOrder.OrderLines(Index).Description, FontNormal, System.Drawing.Brushes.Black, New RectangleF(LocationWidth + 10, Y, PrintableWidth - 360 - LocationWidth, FontNormal.Height))
            End If
            e.Graphics.DrawString(Cache(Of Location).GetID(mOrder.OrderLines(Index).LocationID).Name, FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 350, Y, 70, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mOrder.OrderLines(Index).Article.SalesPrice.ToString("n"), FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 280, Y, 70, FontNormal.Height), RightCenterFormat)
            ' Stock and on-order figures use "0.#", which shows at most one decimal. So 12 prints
            ' as "12", 2.5 as "2.5", and longer fractions are rounded to one decimal.
            e.Graphics.DrawString(mOrder.OrderLines(Index).Article.GetStock(mOrder.OrderLines(Index).LocationID, mOrder.OrderLines(Index).SizeColorID).ToString("0.#"), FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 210, Y, 70, FontNormal.Height), RightCenterFormat)
            e.Graphics.DrawString(mOrder.OrderLines(Index).Article.GetOrderCount(mOrder.OrderLines(Index).LocationID, mOrder.OrderLines(Index).SizeColorID).ToString("0.#"), FontNormal, System.Drawing.Brushes.Black, New RectangleF(PrintableWidth - 140, Y, 70, FontNormal.Height), RightCenterFormat)
            ' Same handwriting line as in the plain counting list, under the Antall cell.
            e.Graphics.DrawLine(System.Drawing.Pens.Black, PrintableWidth - 60, Y + FontNormal.Height, PrintableWidth, Y + FontNormal.Height)
            Y += FontNormal.Height + 10
        Next

    End Sub


#End Region

End Class
