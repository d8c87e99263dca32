' Renders a stock order as one of three paginated A4 reports through a single PrintDocument, and
' can capture the pages as a PDF mail attachment instead of printing them. Print chooses the
' printer and wires one page handler for the requested layout. It also keeps a Location cache
' filled only while printing, so handlers can resolve location names. BeginPrint resets the paging
' index and running totals and forces A4 portrait before the first page. Each page handler draws
' the header, sizes its columns, draws rows until the footer limit and saves the next row index so
' the following page resumes there.
Imports PELLANOR
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports C1.C1Pdf

''' <summary>
''' Holds one order and its paging state between PrintPage calls. The fields below are reset by
''' BeginPrint, not by Print.
''' </summary>
Public Class PrintStockOrder
	''' <summary>
	''' Supplies the fallback printer name, the company name used as title and mail subject, the
	''' logo, and the settings passed to the footer helper.
	''' </summary>
	Private mSetup As Setup = New Setup()
	''' <summary>
	''' Index into mOrder.OrderLines of the first row the next page draws. A handler updates it
	''' only when a page runs out of room.
	''' </summary>
	Private mCurrentLine As Integer
	Private mOrder As StockOrder
	''' <summary>
	''' Counts pages drawn in the current job and is reset in BeginPrint.
	''' </summary>
	Private mPageCount As Integer
	''' <summary>
	''' Running totals for the summary layout, summed over every row drawn so far and printed
	''' under their columns only on the last page: StockChange goes into mTotalChangeCount,
	''' AmountChanged into mTotalChange and StockValue into mTotalValue.
	''' </summary>
	Private mTotalChangeCount As Decimal
	Private mTotalChange As Decimal
	Private mTotalValue As Decimal
    ''' <summary>
    ''' Declared WithEvents so BeginPrint is bound by Handles. The PrintPage handler is attached
    ''' at run time in Print according to the layout.
    ''' </summary>
    Private WithEvents mPrintDocument As New Printing.PrintDocument()
	''' <summary>
	''' Printer selects the target: Nothing means the printer stored in Setup, an empty string
	''' keeps the document's current printer, and any other value is used as the printer name.
	''' With SendAsMail the pages go to an in-memory preview instead of a printer and are then
	''' mailed as a PDF.
	''' </summary>
	Public Sub Print(ByVal Printer As String, ByVal Order As StockOrder, Layout As StockOrderLayout, SendAsMail As Boolean)
		Me.mOrder = Order
		If Printer Is Nothing Then
			Me.mPrintDocument.PrinterSettings.PrinterName = Me.mSetup.Printer
		ElseIf Printer <> String.Empty Then
			Me.mPrintDocument.PrinterSettings.PrinterName = Printer
		End If
		' An unknown name is replaced by Nothing, which makes PrinterSettings fall back to the
		' system default printer. Only if that is also invalid does the call fail, with a
		' WarningException naming the printer.
		If Not Me.mPrintDocument.PrinterSettings.IsValid Then
			Me.mPrintDocument.PrinterSettings.PrinterName = Nothing
		End If
		If Not Me.mPrintDocument.PrinterSettings.IsValid Then
			Throw New System.ComponentModel.WarningException(Me.mPrintDocument.PrinterSettings.PrinterName & " er ikke en gyldig skriver")
		End If
		' One handler is attached per call. Summary and any unlisted layout both use the stock
		' change report.
		Select Case Layout
			Case StockOrderLayout.Counting
				AddHandler Me.mPrintDocument.PrintPage, AddressOf Me.StockCounting_PrintPage
			Case StockOrderLayout.Summary
				AddHandler Me.mPrintDocument.PrintPage, AddressOf Me.StockChange_PrintPage
			Case StockOrderLayout.CountingWithStock
				AddHandler Me.mPrintDocument.PrintPage, AddressOf Me.StockCountingWithStock_PrintPage
			Case Else
				AddHandler Me.mPrintDocument.PrintPage, AddressOf Me.StockChange_PrintPage
		End Select
		' PreviewPrintController renders each page to an image kept in memory, so nothing
		' reaches a physical printer and the images can be read back after Print returns.
		If SendAsMail Then
			Me.mPrintDocument.PrintController = New PreviewPrintController()
		End If
		' The location cache must be filled before Print because both counting handlers look
		' up location names by ID on every row. Finally empties it even when printing throws,
		' and the bare Throw passes the original exception on unchanged.
		Try
			Cache(Of Location).FillCache(New SmartList(Of Location)(True))
			Me.mPrintDocument.Print()
		Catch ex As Exception
			Throw
		Finally
			Cache(Of Location).ClearCache()
		End Try
		If SendAsMail Then
			' GetTempFileName creates an empty file at once. When no preview pages exist, the
			' PDF is not saved and that empty file is what gets attached.
			Dim fName As String = System.IO.Path.GetTempFileName()
			Dim ctrl As System.Drawing.Printing.PreviewPrintController = Me.mPrintDocument.PrintController
			Dim pgInfo() As System.Drawing.Printing.PreviewPageInfo = ctrl.GetPreviewPageInfo()
			If pgInfo.Length > 0 Then
				' The PDF uses the paper kind and orientation of the printed job, which
				' BeginPrint has forced to A4 portrait. Each page image is stretched over a
				' full PDF page, so the PDF holds bitmaps rather than text.
				Dim pdf As New C1PdfDocument(Me.mPrintDocument.DefaultPageSettings.PaperSize.Kind, Me.mPrintDocument.DefaultPageSettings.Landscape)
				pdf.FontType = FontTypeEnum.Embedded
				pdf.DrawImage(pgInfo(0).Image, pdf.PageRectangle)
				' Page one goes on the page the document was created with; every further image
				' first opens a new PDF page.
				For pg As Integer = 1 To pgInfo.Length - 1
					pdf.NewPage()
					pdf.DrawImage(pgInfo(pg).Image, pdf.PageRectangle)
				Next
				pdf.Save(fName)
			End If
			' The attachment is named after the order ID (order 42 gives Telling_42.pdf) while
			' its content comes from the temporary path. The file is deleted once SendMail
			' returns.
			Dim file As PELLANOR.SimpleMapi.FileInfo
			file.FileName = "Telling_" & Order.ID & ".pdf"
			file.PathName = fName
			PELLANOR.SimpleMapi.SendMail(String.Empty, String.Empty, "Telleutskrift fra " & Me.mSetup.Name, "Her er telleutskriften", New SimpleMapi.FileInfo() {file})
			System.IO.File.Delete(fName)
		End If
	End Sub
	
	''' <summary>
	''' Joins two values with a comma and space only when both are non-blank after trimming;
	''' otherwise it returns whichever one is non-blank, trimmed, or an empty string if both are
	''' blank. The joined form keeps the untrimmed values, so (" A ", "B") gives " A , B" while
	''' (" A ", " ") gives "A".
	''' </summary>
	Private Function DivideByComma(ByVal value1 As String, ByVal value2 As String) As String
		If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
			Return String.Concat(value1, ", ", value2)
		End If
		Return Trim(value1) & Trim(value2)
	End Function
	
	''' <summary>
	''' Runs once per Print before the first page, so every job starts at row 0 with zero totals
	''' even when the instance has printed before.
	''' </summary>
	Private Sub mPrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles mPrintDocument.BeginPrint
		Me.mCurrentLine = 0
		Me.mPageCount = 0
		Me.mTotalChangeCount = 0
		Me.mTotalChange = 0
		Me.mTotalValue = 0
		Dim doc As Printing.PrintDocument = CType(sender, Printing.PrintDocument)
		' Prefers the printer's own A4 entry so its paper code matches the driver. Only if the
		' printer lists none is a custom 827 by 1169 size built, in hundredths of an inch,
		' with RawKind set so that Kind reports A4.
		If doc.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
			For Each size As PaperSize In doc.PrinterSettings.PaperSizes
				If size.Kind = Printing.PaperKind.A4 Then
					doc.DefaultPageSettings.PaperSize = size
					Exit For
				End If
			Next
			If doc.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
				doc.DefaultPageSettings.PaperSize = New System.Drawing.Printing.PaperSize("A4", 827, 1169)
				doc.DefaultPageSettings.PaperSize.RawKind = System.Drawing.Printing.PaperKind.A4
			End If
		End If
		' Portrait is forced because every column position is measured back from the printable
		' width.
		If doc.DefaultPageSettings.Landscape = True Then
			doc.DefaultPageSettings.Landscape = False
		End If
	End Sub
	
	''' <summary>
	''' Draws one page of the stock change report. Article number and description sit on the
	''' left, followed by five right-aligned 80-unit columns ending at the printable width: new
	''' balance, quantity change, average price, new value and value change. Totals accumulate
	''' row by row into the shared fields and are drawn under the last row only when no page
	''' follows.
	''' </summary>
	Private Sub StockChange_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
		Dim NormalFont As New Font("Arial", 10, FontStyle.Regular)
		Dim BoldFont As New System.Drawing.Font("Arial", 10, FontStyle.Bold)
		Dim titleFont As New System.Drawing.Font("Arial", 15, FontStyle.Regular)
		Dim CenterFormat As New StringFormat()
		CenterFormat.Alignment = StringAlignment.Center
		CenterFormat.FormatFlags = StringFormatFlags.NoWrap
		Dim RightFormat As New StringFormat()
		RightFormat.Alignment = StringAlignment.Far
		RightFormat.FormatFlags = 0
		Dim articleFont As New System.Drawing.Font("Arial", 12, FontStyle.Bold)
		Dim smallFont As New Font("Arial", 8, FontStyle.Regular)
		Dim lastYPosition As Integer = 10
		' The helper's return value is used as the lowest Y any row may reach, so rows stop
		' above the footer it draws.
		Dim maxY As Single = PrintHelper.PrintCompanyInfoAtBottom(e, Me.mSetup, Nothing)
		Dim pageWidth As Single = e.PageSettings.PrintableArea.Width
		Me.mPageCount += 1
		' Without a logo, the company name stands in as title text. The logo is drawn at the
		' left, 80 high, with its width taken from the aspect ratio and capped at 260; for
		' example, a 400 by 100 logo gives width 320, which is capped to 260, and the height
		' is recomputed to 65.
		If (Me.mSetup.Logo Is Nothing) Then
			e.Graphics.DrawString(Me.mSetup.Name, titleFont, Brushes.Black, 0, lastYPosition)
		Else
			Dim logoHeight As Integer = 80
			Dim logoWidth As Integer = CInt(((logoHeight * Me.mSetup.Logo.Width) / Me.mSetup.Logo.Height))
			If logoWidth > 260 Then
				logoWidth = 260
				logoHeight = CInt(((logoWidth * Me.mSetup.Logo.Height) / Me.mSetup.Logo.Width))
			End If
			Dim xPosition As Integer = 0
			e.Graphics.DrawImage(Me.mSetup.Logo, New RectangleF(xPosition, lastYPosition, logoWidth, logoHeight))
		End If
		' The header block sits in a 200-unit band at the right: labels at pageWidth-200,
		' values in 100-wide boxes at pageWidth-130, each line advancing by the font height.
		lastYPosition = 30
		e.Graphics.DrawString("Lagerendring " & Me.mOrder.ID, BoldFont, Brushes.Black, pageWidth - 200, lastYPosition)
		lastYPosition += BoldFont.Height
		e.Graphics.DrawString("Dato:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.OrderDate.ToShortDateString(), NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		e.Graphics.DrawString("Klokke:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.OrderDate.ToShortTimeString(), NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		e.Graphics.DrawString("Vår ref:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.Employee.Name, NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		lastYPosition += 5
		' At its tallest the logo spans y 10 to 90, so with a logo the table is pushed down to
		' at least 95. If both font heights were 16, the header would end at 30+16+48+5 = 99
		' and this clamp would have no effect.
		If Not Me.mSetup.Logo Is Nothing AndAlso lastYPosition < 95 Then
			lastYPosition = 95
		End If
		e.Graphics.FillRectangle(Brushes.Beige, 0, lastYPosition, pageWidth, NormalFont.Height)
		' The article number column starts as wide as its heading and widens to the longest
		' number among the rows expected on this page.
		Dim colYWidth As Single = (e.Graphics.MeasureString("Varenr", NormalFont).Width)
		' Estimates how many rows fit using a pitch of font height plus 10; with maxY 1000,
		' table top 95 and font height 16 this gives floor((1000-95-16-5)/26) = 34. The
		' estimate only bounds the width scan below. The draw loop decides page breaks on its
		' own, and this layout advances each row by the font height alone.
		Dim linesToPrint As Integer = CInt(Decimal.Floor((maxY - lastYPosition - NormalFont.GetHeight(e.Graphics) - 5) / (NormalFont.GetHeight(e.Graphics) + 10)))
		' Clamps the estimate on the last page so the scan never indexes past the final order
		' line.
		If mCurrentLine + linesToPrint > mOrder.OrderLines.Count Then
			linesToPrint = mOrder.OrderLines.Count - mCurrentLine
		End If
		For i As Integer = mCurrentLine To mCurrentLine + linesToPrint - 1
			Dim newWidth As Single = e.Graphics.MeasureString(mOrder.OrderLines(i).ArticleNo, NormalFont).Width
			If newWidth > colYWidth Then
				colYWidth = newWidth
			End If
		Next
		e.Graphics.DrawString("Varenr", NormalFont, Brushes.Black, 0, lastYPosition)
		e.Graphics.DrawString("Beskrivelse", NormalFont, Brushes.Black, colYWidth + 10, lastYPosition)
		e.Graphics.DrawString("Ny saldo", NormalFont, Brushes.Black, New Rectangle(pageWidth - 400, lastYPosition, 80, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Endring", NormalFont, Brushes.Black, New Rectangle(pageWidth - 320, lastYPosition, 80, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Snittpris", NormalFont, Brushes.Black, New Rectangle(pageWidth - 240, lastYPosition, 80, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Ny verdi", NormalFont, Brushes.Black, New Rectangle(pageWidth - 160, lastYPosition, 80, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Endring", NormalFont, Brushes.Black, New Rectangle(pageWidth - 80, lastYPosition, 80, NormalFont.Height), RightFormat)
		lastYPosition += NormalFont.Height
		e.Graphics.DrawLine(Pens.Black, 0, lastYPosition, pageWidth, lastYPosition)
		lastYPosition += 5
		' Stops before a row whose bottom would pass maxY, records that row as the resume
		' point and asks for another page. When the loop finishes without breaking,
		' HasMorePages stays false and the job ends.
		For i As Integer = mCurrentLine To mOrder.OrderLines.Count - 1
			If lastYPosition + NormalFont.Height > maxY Then
				e.HasMorePages = True
				Me.mCurrentLine = i
				Exit For
			End If
			' Totals are added only for rows actually drawn, so a row deferred to the next
			' page is counted once, on that page.
			Me.mTotalChange += mOrder.OrderLines(i).AmountChanged
			Me.mTotalValue += mOrder.OrderLines(i).StockValue
			Me.mTotalChangeCount += mOrder.OrderLines(i).StockChange
			
			e.Graphics.DrawString(mOrder.OrderLines(i).ArticleNo, NormalFont, Brushes.Black, 0, lastYPosition)
			' The description box ends at pageWidth-400, where the new-balance column begins,
			' so long descriptions are clipped instead of overlapping the numbers.
			e.Graphics.DrawString(mOrder.OrderLines(i).Description, NormalFont, Brushes.Black, New RectangleF(colYWidth + 10, lastYPosition, pageWidth - 410 - colYWidth, NormalFont.Height))
			' Count and StockChange are drawn without a format string. The three money columns
			' use "n", which gives culture-dependent grouping and two decimals; for example,
			' 1234.5 prints as 1,234.50 under en-US.
			e.Graphics.DrawString(mOrder.OrderLines(i).Count, NormalFont, Brushes.Black, New RectangleF(pageWidth - 400, lastYPosition, 80, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mOrder.OrderLines(i).StockChange, NormalFont, Brushes.Black, New RectangleF(pageWidth - 320, lastYPosition, 80, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mOrder.OrderLines(i).Price.ToString("n"), NormalFont, Brushes.Black, New RectangleF(pageWidth - 240, lastYPosition, 80, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mOrder.OrderLines(i).StockValue.ToString("n"), NormalFont, Brushes.Black, New RectangleF(pageWidth - 160, lastYPosition, 80, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mOrder.OrderLines(i).AmountChanged.ToString("n"), NormalFont, Brushes.Black, New RectangleF(pageWidth - 80, lastYPosition, 80, NormalFont.Height), RightFormat)
			lastYPosition += NormalFont.Height
		Next
		' Totals line up under the quantity change, new value and value change columns,
		' directly below the last row, and appear only on the final page.
		If Not e.HasMorePages Then
			e.Graphics.DrawString(mTotalChangeCount.ToString("n"), BoldFont, Brushes.Black, New RectangleF(pageWidth - 320, lastYPosition, 80, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mTotalValue.ToString("n"), BoldFont, Brushes.Black, New RectangleF(pageWidth - 160, lastYPosition, 80, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mTotalChange.ToString("n"), BoldFont, Brushes.Black, New RectangleF(pageWidth - 80, lastYPosition, 80, NormalFont.Height), RightFormat)
		End If
	End Sub
	
	''' <summary>
	''' Draws one page of the counting list. Each row shows an optional standard location,
	''' article number, description, location name, sales price and an underlined blank field
	''' for writing the counted quantity. Rows are spaced at font height plus 10 to leave room
	''' for handwriting, the same pitch the fit estimate assumes.
	''' </summary>
	Private Sub StockCounting_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
		Dim NormalFont As New Font("Arial", 10, FontStyle.Regular)
		Dim BoldFont As New System.Drawing.Font("Arial", 10, FontStyle.Bold)
		Dim titleFont As New System.Drawing.Font("Arial", 15, FontStyle.Regular)
		Dim CenterFormat As New StringFormat()
		CenterFormat.Alignment = StringAlignment.Center
		CenterFormat.FormatFlags = StringFormatFlags.NoWrap
		Dim RightFormat As New StringFormat()
		RightFormat.Alignment = StringAlignment.Far
		RightFormat.FormatFlags = 0
		Dim articleFont As New System.Drawing.Font("Arial", 12, FontStyle.Bold)
		Dim smallFont As New Font("Arial", 8, FontStyle.Regular)
		Dim lastYPosition As Integer = 10
		Dim maxY As Single = PrintHelper.PrintCompanyInfoAtBottom(e, Me.mSetup, Nothing)
		Dim pageWidth As Single = e.PageSettings.PrintableArea.Width
		Me.mPageCount += 1
		If (Me.mSetup.Logo Is Nothing) Then
			e.Graphics.DrawString(Me.mSetup.Name, titleFont, Brushes.Black, 0, lastYPosition)
		Else
			Dim logoHeight As Integer = 80
			Dim logoWidth As Integer = CInt((logoHeight * Me.mSetup.Logo.Width) / Me.mSetup.Logo.Height)
			If logoWidth > 260 Then
				logoWidth = 260
				logoHeight = CInt((logoWidth * Me.mSetup.Logo.Height) / Me.mSetup.Logo.Width)
			End If
			Dim xPosition As Integer = 0
			e.Graphics.DrawImage(Me.mSetup.Logo, New RectangleF(xPosition, lastYPosition, logoWidth, logoHeight))
		End If
		lastYPosition = 30
		e.Graphics.DrawString("Telleliste " & Me.mOrder.ID, BoldFont, Brushes.Black, pageWidth - 200, lastYPosition)
		lastYPosition += BoldFont.Height
		e.Graphics.DrawString("Dato:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.OrderDate.ToShortDateString(), NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		e.Graphics.DrawString("Klokke:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.OrderDate.ToShortTimeString(), NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		e.Graphics.DrawString("Vår ref:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.Employee.Name, NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		lastYPosition += 5
		If Not Me.mSetup.Logo Is Nothing AndAlso lastYPosition < 95 Then
			lastYPosition = 95
		End If
		e.Graphics.FillRectangle(Brushes.Beige, 0, lastYPosition, pageWidth, NormalFont.Height)
		' colXWidth stays 0 unless some row expected on this page has a standard location of
		' measurable width. Only then is a leading location column added, so that column can
		' appear or change width from page to page.
		Dim colXWidth As Single = 0
		Dim colYWidth As Single = e.Graphics.MeasureString("Varenr", NormalFont).Width
		Dim linesToPrint As Integer = CInt(Decimal.Floor((maxY - lastYPosition - NormalFont.GetHeight(e.Graphics) - 5) / (NormalFont.GetHeight(e.Graphics) + 10)))
		If mCurrentLine + linesToPrint > mOrder.OrderLines.Count Then
			linesToPrint = mOrder.OrderLines.Count - mCurrentLine
		End If
		For i As Integer = mCurrentLine To mCurrentLine + linesToPrint - 1
			Dim newWidth As Single = e.Graphics.MeasureString(mOrder.OrderLines(i).ArticleNo, NormalFont).Width
			If newWidth > colYWidth Then
				colYWidth = newWidth
			End If
			newWidth = e.Graphics.MeasureString(mOrder.OrderLines(i).Article.StandardLocation, NormalFont).Width
			If newWidth > colXWidth Then
				colXWidth = newWidth
			End If
		Next
		' With a location column, the article number shifts right by its width plus 10 and the
		' description by both widths plus 20. The row drawing below must use the same offsets.
		If colXWidth > 0 Then
			e.Graphics.DrawString("Varenr", NormalFont, Brushes.Black, colXWidth + 10, lastYPosition)
			e.Graphics.DrawString("Beskrivelse", NormalFont, Brushes.Black, colXWidth + colYWidth + 20, lastYPosition)
		Else
			e.Graphics.DrawString("Varenr", NormalFont, Brushes.Black, 0, lastYPosition)
			e.Graphics.DrawString("Beskrivelse", NormalFont, Brushes.Black, colYWidth + 10, lastYPosition)
		End If
		e.Graphics.DrawString("Lager", NormalFont, Brushes.Black, New Rectangle(pageWidth - 210, lastYPosition, 70, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Utpris", NormalFont, Brushes.Black, New Rectangle(pageWidth - 140, lastYPosition, 70, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Antall", NormalFont, Brushes.Black, New Rectangle(pageWidth - 70, lastYPosition, 70, NormalFont.Height), RightFormat)
		lastYPosition += NormalFont.Height
		e.Graphics.DrawLine(Pens.Black, 0, lastYPosition, pageWidth, lastYPosition)
		lastYPosition += 5
		For i As Integer = mCurrentLine To mOrder.OrderLines.Count - 1
			If lastYPosition + NormalFont.Height > maxY Then
				e.HasMorePages = True
				Me.mCurrentLine = i
				Exit For
			End If
			If colXWidth > 0 Then
				e.Graphics.DrawString(mOrder.OrderLines(i).Article.StandardLocation, NormalFont, Brushes.Black, 0, lastYPosition)
				e.Graphics.DrawString(mOrder.OrderLines(i).ArticleNo, NormalFont, Brushes.Black, colXWidth + 10, lastYPosition)
				' The description ends at pageWidth-210, the left edge of the location column,
				' in both branches; for example, colXWidth 50 and colYWidth 60 give start 130
				' and width pageWidth-340.
				e.Graphics.DrawString(mOrder.OrderLines(i).Description, NormalFont, Brushes.Black, New RectangleF(colXWidth + colYWidth + 20, lastYPosition, pageWidth - 230 - colXWidth - colYWidth, NormalFont.Height))
			Else
				e.Graphics.DrawString(mOrder.OrderLines(i).ArticleNo, NormalFont, Brushes.Black, 0, lastYPosition)
				e.Graphics.DrawString(mOrder.OrderLines(i).Description, NormalFont, Brushes.Black, New RectangleF(colYWidth + 10, lastYPosition, pageWidth - 220 - colYWidth, NormalFont.Height))
			End If
			' Relies on the location cache that Print fills before printing and clears
			' afterwards.
			e.Graphics.DrawString(Cache(Of Location).GetID(mOrder.OrderLines(i).LocationID).Name, NormalFont, Brushes.Black, New RectangleF(pageWidth - 210, lastYPosition, 70, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mOrder.OrderLines(i).Article.SalesPrice.ToString("n"), NormalFont, Brushes.Black, New RectangleF(pageWidth - 140, lastYPosition, 70, NormalFont.Height), RightFormat)
			' A 60-unit line under the right end of the row forms the entry field for the
			' counted quantity.
			e.Graphics.DrawLine(Pens.Black, pageWidth - 60, lastYPosition + NormalFont.Height, pageWidth, lastYPosition + NormalFont.Height)
			' The extra 10 per row matches the pitch in the linesToPrint estimate, while the
			' page-break test still checks only the font height.
			lastYPosition += (NormalFont.Height + 10)
		Next

	End Sub
	
	''' <summary>
	''' Draws the same counting list plus two right-aligned 70-unit columns, current stock and
	''' quantity on order. Every fixed column therefore shifts 140 further left, so location
	''' starts at pageWidth-350 instead of pageWidth-210.
	''' </summary>
	Private Sub StockCountingWithStock_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
		Dim NormalFont As New Font("Arial", 10, FontStyle.Regular)
		Dim BoldFont As New System.Drawing.Font("Arial", 10, FontStyle.Bold)
		Dim titleFont As New System.Drawing.Font("Arial", 15, FontStyle.Regular)
		Dim CenterFormat As New StringFormat()
		CenterFormat.Alignment = StringAlignment.Center
		CenterFormat.FormatFlags = StringFormatFlags.NoWrap
		Dim RightFormat As New StringFormat()
		RightFormat.Alignment = StringAlignment.Far
		RightFormat.FormatFlags = 0
		Dim articleFont As New System.Drawing.Font("Arial", 12, FontStyle.Bold)
		Dim smallFont As New Font("Arial", 8, FontStyle.Regular)
		Dim lastYPosition As Integer = 10
		Dim maxY As Single = PrintHelper.PrintCompanyInfoAtBottom(e, Me.mSetup, Nothing)
		Dim pageWidth As Single = e.PageSettings.PrintableArea.Width
		Me.mPageCount += 1
		If (Me.mSetup.Logo Is Nothing) Then
			e.Graphics.DrawString(Me.mSetup.Name, titleFont, Brushes.Black, 0, lastYPosition)
		Else
			Dim logoHeight As Integer = 80
			Dim logoWidth As Integer = CInt((logoHeight * Me.mSetup.Logo.Width) / Me.mSetup.Logo.Height)
			If logoWidth > 260 Then
				logoWidth = 260
				logoHeight = CInt((logoWidth * Me.mSetup.Logo.Height) / Me.mSetup.Logo.Width)
			End If
			Dim xPosition As Integer = 0
			e.Graphics.DrawImage(Me.mSetup.Logo, New RectangleF(xPosition, lastYPosition, logoWidth, logoHeight))
		End If
		lastYPosition = 30
		e.Graphics.DrawString("Telleliste " & Me.mOrder.ID, BoldFont, Brushes.Black, pageWidth - 200, lastYPosition)
		lastYPosition += BoldFont.Height
		e.Graphics.DrawString("Dato:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.OrderDate.ToShortDateString(), NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		e.Graphics.DrawString("Klokke:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.OrderDate.ToShortTimeString(), NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		e.Graphics.DrawString("Vår ref:", NormalFont, Brushes.Black, pageWidth - 200, lastYPosition)
		e.Graphics.DrawString(Me.mOrder.Employee.Name, NormalFont, Brushes.Black, New RectangleF(pageWidth - 130, lastYPosition, 100, NormalFont.Height))
		lastYPosition += NormalFont.Height
		lastYPosition += 5
		If Not Me.mSetup.Logo Is Nothing AndAlso lastYPosition < 95 Then
			lastYPosition = 95
		End If
		e.Graphics.FillRectangle(Brushes.Beige, 0, lastYPosition, pageWidth, NormalFont.Height)
		Dim colXWidth As Single = 0
		Dim colYWidth As Single = e.Graphics.MeasureString("Varenr", NormalFont).Width
		Dim linesToPrint As Integer = CInt(Decimal.Floor((maxY - lastYPosition - NormalFont.GetHeight(e.Graphics) - 5) / (NormalFont.GetHeight(e.Graphics) + 10)))
		If mCurrentLine + linesToPrint > mOrder.OrderLines.Count Then
			linesToPrint = mOrder.OrderLines.Count - mCurrentLine
		End If
		For i As Integer = mCurrentLine To mCurrentLine + linesToPrint - 1
			Dim newWidth As Single = e.Graphics.MeasureString(mOrder.OrderLines(i).ArticleNo, NormalFont).Width
			If newWidth > colYWidth Then
				colYWidth = newWidth
			End If
			newWidth = e.Graphics.MeasureString(mOrder.OrderLines(i).Article.StandardLocation, NormalFont).Width
			If newWidth > colXWidth Then
				colXWidth = newWidth
			End If
		Next
		If colXWidth > 0 Then
			e.Graphics.DrawString("Varenr", NormalFont, Brushes.Black, colXWidth + 10, lastYPosition)
			e.Graphics.DrawString("Beskrivelse", NormalFont, Brushes.Black, colXWidth + colYWidth + 20, lastYPosition)
		Else
			e.Graphics.DrawString("Varenr", NormalFont, Brushes.Black, 0, lastYPosition)
			e.Graphics.DrawString("Beskrivelse", NormalFont, Brushes.Black, colYWidth + 10, lastYPosition)
		End If
		e.Graphics.DrawString("Lager", NormalFont, Brushes.Black, New Rectangle(pageWidth - 350, lastYPosition, 70, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Utpris", NormalFont, Brushes.Black, New Rectangle(pageWidth - 280, lastYPosition, 70, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Saldo", NormalFont, Brushes.Black, New Rectangle(pageWidth - 210, lastYPosition, 70, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("I ordre", NormalFont, Brushes.Black, New Rectangle(pageWidth - 140, lastYPosition, 70, NormalFont.Height), RightFormat)
		e.Graphics.DrawString("Antall", NormalFont, Brushes.Black, New Rectangle(pageWidth - 70, lastYPosition, 70, NormalFont.Height), RightFormat)
		lastYPosition += NormalFont.Height
		e.Graphics.DrawLine(Pens.Black, 0, lastYPosition, pageWidth, lastYPosition)
		lastYPosition += 5
		For i As Integer = mCurrentLine To mOrder.OrderLines.Count - 1
			If lastYPosition + NormalFont.Height > maxY Then
				e.HasMorePages = True
				Me.mCurrentLine = i
				Exit For
			End If
			If colXWidth > 0 Then
				e.Graphics.DrawString(mOrder.OrderLines(i).Article.StandardLocation, NormalFont, Brushes.Black, 0, lastYPosition)
				e.Graphics.DrawString(mOrder.OrderLines(i).ArticleNo, NormalFont, Brushes.Black, colXWidth + 10, lastYPosition)
				' The description here ends at pageWidth-350, the left edge of the location
				' column, in both branches.
				e.Graphics.DrawString(mOrder.OrderLines(i).Description, NormalFont, Brushes.Black, New RectangleF(colXWidth + colYWidth + 20, lastYPosition, pageWidth - 370 - colXWidth - colYWidth, NormalFont.Height))
			Else
				e.Graphics.DrawString(mOrder.OrderLines(i).ArticleNo, NormalFont, Brushes.Black, 0, lastYPosition)
				e.Graphics.DrawString(mOrder.OrderLines(i).Description, NormalFont, Brushes.Black, New RectangleF(colYWidth + 10, lastYPosition, pageWidth - 360 - colYWidth, NormalFont.Height))
			End If
			e.Graphics.DrawString(Cache(Of Location).GetID(mOrder.OrderLines(i).LocationID).Name, NormalFont, Brushes.Black, New RectangleF(pageWidth - 350, lastYPosition, 70, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mOrder.OrderLines(i).Article.SalesPrice.ToString("n"), NormalFont, Brushes.Black, New RectangleF(pageWidth - 280, lastYPosition, 70, NormalFont.Height), RightFormat)
			' Stock and order quantities are looked up for each row with the line's LocationID
			' and SizeColorID and shown with "0.#"; for example, 12.34 prints as 12.3 and 5
			' prints as 5.
			e.Graphics.DrawString(mOrder.OrderLines(i).Article.GetStock(mOrder.OrderLines(i).LocationID, mOrder.OrderLines(i).SizeColorID).ToString("0.#"), NormalFont, Brushes.Black, New RectangleF(pageWidth - 210, lastYPosition, 70, NormalFont.Height), RightFormat)
			e.Graphics.DrawString(mOrder.OrderLines(i).Article.GetOrderCount(mOrder.OrderLines(i).LocationID, mOrder.OrderLines(i).SizeColorID).ToString("0.#"), NormalFont, Brushes.Black, New RectangleF(pageWidth - 140, lastYPosition, 70, NormalFont.Height), RightFormat)
			' As in the plain counting list, the short underline marks where the counted
			' quantity is written, and rows again advance by font height plus 10.
			e.Graphics.DrawLine(Pens.Black, pageWidth - 60, lastYPosition + NormalFont.Height, pageWidth, lastYPosition + NormalFont.Height)
			lastYPosition += (NormalFont.Height + 10)
		Next
	End Sub
End Class
