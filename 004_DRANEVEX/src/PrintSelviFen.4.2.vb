' Prints two reports for a cash settlement held in mSelviFen: a bank terminal reconciliation and a
' list of orders that carry discounts. Each report has two renderers. One is a PrintPage handler
' that draws onto a PrintDocument page with GDI+. The other builds a single string of
' receipt-printer control codes and text and sends it to a PosPrinter in one call. The fields
' mPageCount, mReceiptTextCount and mCurrentPrintItem carry progress from one PrintPage call to
' the next, so each entry point resets them before Print. The PDF variant runs the same page
' handler through a preview controller and places each captured page image on its own PDF page.
Imports Microsoft.PointOfService
Imports C1.C1Pdf
Imports System.ComponentModel
Imports System.Drawing.Printing

Partial Public Class PrintSelviFen

    ''' <summary>
    ''' Uses the receipt printer only when the name is blank or matches the shared cash printer and
    ''' OPOS is active. In every other case, including a blank name with OPOS inactive, it falls
    ''' through to a PrintDocument aimed at that name.
    ''' </summary>
    Public Sub PrintITUReconciliation(Printer As String)

        ' Creates mSetup on first use, because both renderers read the logo, address and phone
        ' data from it.
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If

        If String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer Then
            If OposPrinter.IsActive Then
                ITUReconciliation_OPOS(OposPrinter.Printer)
                Exit Sub
            End If
        End If

        Using d As New PrintDocument
            AddHandler d.PrintPage, AddressOf ITUReconciliation_PrintPage
            d.PrinterSettings.PrinterName = Printer
            ' An unknown printer name makes IsValid false; throwing here stops the job before any
            ' page is produced.
            If Not d.PrinterSettings.IsValid Then
                Throw New WarningException("Skriveren " & Printer & " er ikke gyldig")
            End If

            ' The page handler resumes the receipt text at mReceiptTextCount and numbers pages
            ' from mPageCount. Values left over from an earlier run would skip text or misnumber
            ' the pages.
            mReceiptTextCount = 0
            mPageCount = 0
            d.Print()
        End Using
    End Sub


    ''' <summary>
    ''' Renders the reconciliation into memory instead of to paper. It returns a C1PdfDocument with
    ''' one image per rendered page, or Nothing when no pages came out.
    ''' </summary>
    Public Function GetITUReconciliationPdf() As C1PdfDocument

        If mSetup Is Nothing Then
            mSetup = New Setup
        End If

        Using d As New PrintDocument
            ' The configured printer supplies the page settings. If that name is invalid, setting
            ' PrinterName to Nothing falls back to the default printer.
            If mSetup.Printer <> String.Empty Then
                d.PrinterSettings.PrinterName = mSetup.Printer
            End If
            If Not d.PrinterSettings.IsValid Then
                d.PrinterSettings.PrinterName = Nothing
            End If

            ' Forces A4 pages. It first takes the printer's own A4 entry and otherwise builds an
            ' 827 by 1169 size, which is A4 in PaperSize's hundredths of an inch.
            If d.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                ' Ikke A4, prøv å finne A4 blant skriverens papirstørrelser
                For Each k As PaperSize In d.PrinterSettings.PaperSizes
                    If k.Kind = PaperKind.A4 Then
                        d.DefaultPageSettings.PaperSize = k
                        Exit For
                    End If
                Next

                ' Fikk vi ikke satt A4, lag en selv
                If d.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                    d.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
                    ' Setting RawKind makes Kind read A4 for the custom size, and the PDF
                    ' constructor below takes its page size from Kind.
                    d.DefaultPageSettings.PaperSize.RawKind = PaperKind.A4
                End If
            End If


            AddHandler d.PrintPage, AddressOf ITUReconciliation_PrintPage
            mReceiptTextCount = 0
            mPageCount = 0
            ' PreviewPrintController captures each printed page as an image rather than sending it
            ' to a printer.
            Dim tController As New PreviewPrintController
            d.PrintController = tController
            d.Print()

            Dim tPageInfo = tController.GetPreviewPageInfo
            If tPageInfo.Length > 0 Then
                ' Each page image is stretched over the whole PageRectangle, so the PDF has only
                ' the margins the handler itself drew.
                Dim tDocument As New C1PdfDocument(d.DefaultPageSettings.PaperSize.Kind, d.DefaultPageSettings.Landscape)
                tDocument.FontType = FontTypeEnum.Embedded

                ' The first image goes on the page the PDF starts with; each later image needs
                ' NewPage first.
                tDocument.DrawImage(tPageInfo(0).Image, tDocument.PageRectangle)

                For i As Integer = 1 To tPageInfo.Length - 1
                    tDocument.NewPage()
                    tDocument.DrawImage(tPageInfo(i).Image, tDocument.PageRectangle)
                Next

                Return tDocument
            Else
                Return Nothing
            End If

        End Using
    End Function


    ''' <summary>
    ''' Called once per page while HasMorePages stays True. It draws the shop header each time, then
    ''' as much of the remaining terminal text as fits in the space left.
    ''' </summary>
    Private Sub ITUReconciliation_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        Dim tLogo = mSetup.Logo

        Dim CenterFormat As New StringFormat
        CenterFormat.Alignment = StringAlignment.Center
        CenterFormat.FormatFlags = StringFormatFlags.NoWrap

        Dim RightFormat As New StringFormat
        RightFormat.Alignment = StringAlignment.Far
        RightFormat.FormatFlags = 0

        Dim tFontNormal = New Font("Arial", 10)
        ' A fixed-pitch typeface keeps the column alignment of the terminal's own receipt text.
        Dim tSquared = PrintOrderDocument.GetFont("Lucida Sans Typewriter", 8, FontStyle.Regular, "Lucida Console", 8)
        Dim tFontHeader = New Font("Arial", 15)

        Dim tVerticalPosition As Integer = 0
        Dim tLeftMargin As Integer = 0
        ' All drawing stays inside a fixed 280-unit column starting at x = 0, whatever the paper
        ' width.
        Dim tPrintWidth As Integer = 280
        Dim tMaxImageHeigh As Integer = 80


        Dim tPageHeight As Single = e.PageSettings.PrintableArea.Height
        mPageCount += 1

        If tLogo IsNot Nothing Then
            ' Scales the logo to 80 high. Example: a 400×100 logo gives width 320, which is over
            ' 280, so the width becomes 260 and the height 260×100/400 = 65.
            Dim tImageWidth As Integer = tMaxImageHeigh * tLogo.Width / tLogo.Height
            If tImageWidth > 280 Then
                tImageWidth = 260
                tMaxImageHeigh = tImageWidth * tLogo.Height / tLogo.Width
            End If

            ' Centres the logo in the column: with a margin of 0 and width 260, left = 140 − 130 =
            ' 10.
            Dim tImageLeft As Integer = (tPrintWidth - tLeftMargin) / 2 - tImageWidth / 2 + tLeftMargin
            e.Graphics.DrawImage(tLogo, New RectangleF(tImageLeft, tVerticalPosition, tImageWidth, tMaxImageHeigh))
            tVerticalPosition += tMaxImageHeigh
        End If

        e.Graphics.DrawString(mSetup.Name, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawLine(Pens.Black, tLeftMargin, tVerticalPosition, tPrintWidth, tVerticalPosition)
        tVerticalPosition += 1

        ' Remembers the date line's y so a page number can be added on page 1 later, once it is
        ' known that more pages follow.
        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), tFontNormal, Brushes.Black, 0, tVerticalPosition)
        Dim tPageNoHeight = tVerticalPosition

        ' Later pages are always numbered here. Page 1 gets its number only when the text
        ' overflows (see the HasMorePages branch).
        If mPageCount > 1 Then
            e.Graphics.DrawString("Side " & mPageCount, tFontNormal, Brushes.Black, New RectangleF(0, tVerticalPosition, tPrintWidth, tFontNormal.GetHeight(e.Graphics)), RightFormat)
        End If
        tVerticalPosition += tFontNormal.Height + 5

        e.Graphics.DrawString("Bankterminal oppgjør", tFontHeader, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontHeader.GetHeight(e.Graphics)), CenterFormat)
        tVerticalPosition += tFontHeader.GetHeight(e.Graphics)

        ' The group name is printed only when the group ID is positive.
        If mSelviFen.SelviFenGroup.ID > 0 Then
            e.Graphics.DrawString(mSelviFen.SelviFenGroup.Name, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.GetHeight(e.Graphics)), CenterFormat)
            tVerticalPosition += tFontNormal.GetHeight(e.Graphics)
        End If

        tVerticalPosition += 5

        e.Graphics.DrawLine(Pens.Black, tLeftMargin, tVerticalPosition, tPrintWidth, tVerticalPosition)
        tVerticalPosition += 5

        ' Empty or whitespace terminal text prints a centred notice instead and never asks for
        ' another page.
        If String.IsNullOrWhiteSpace(mSelviFen.RecieptText) Then
            Dim tText = "Vi har ikke mottatt data fra bankterminalen for dette oppgjøret."
            Dim tNullTextSize = e.Graphics.MeasureString(tText, tSquared, New SizeF(tPrintWidth - tLeftMargin, tPageHeight - tVerticalPosition))

            e.Graphics.DrawString(tText, tSquared, Brushes.Black, New RectangleF((tPrintWidth + tLeftMargin - tNullTextSize.Width) / 2, tVerticalPosition, tNullTextSize.Width, tNullTextSize.Height))
        Else
            Dim tCharsFitted As Integer
            Dim tLinesFitted As Integer
            ' With LineLimit, MeasureString counts only characters on whole lines that fit in the
            ' remaining width and height. tCharsFitted then becomes the step for the resume
            ' offset.
            Dim tReceiptSize = e.Graphics.MeasureString(mSelviFen.RecieptText.Substring(mReceiptTextCount), tSquared, New SizeF(tPrintWidth - tLeftMargin, tPageHeight - tVerticalPosition), New StringFormat(StringFormatFlags.LineLimit), tCharsFitted, tLinesFitted)

            ' The box is as wide as the measured text and centred. Example: a measured width of
            ' 200 gives x = (280 − 200) / 2 = 40.
            e.Graphics.DrawString(mSelviFen.RecieptText.Substring(mReceiptTextCount), tSquared, Brushes.Black, New RectangleF((tPrintWidth + tLeftMargin - tReceiptSize.Width) / 2, tVerticalPosition, tReceiptSize.Width, tReceiptSize.Height))

            ' Example: 1500 characters remain and 900 fit, so the offset grows by 900 and the next
            ' page starts drawing from that character.
            If tCharsFitted < mSelviFen.RecieptText.Substring(mReceiptTextCount).Length Then
                mReceiptTextCount += tCharsFitted

                e.HasMorePages = True
                If mPageCount = 1 Then
                    e.Graphics.DrawString("Side " & mPageCount, tFontNormal, Brushes.Black, New RectangleF(0, tPageNoHeight, tPrintWidth, tFontNormal.GetHeight(e.Graphics)), RightFormat)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the whole receipt in one StringBuilder and sends it in a single PrintNormal call. The
    ''' separator width comes from the printer's RecLineChars.
    ''' </summary>
    Private Sub ITUReconciliation_OPOS(p As PosPrinter)
        Dim tWidth As Integer = p.RecLineChars
        Dim tStringBuilder As New Text.StringBuilder

        tStringBuilder.Append(OposPrinter.PrintTopLogo)

        ' Joins phone and fax from their non-empty parts only; the line is left out when both are
        ' empty.
        Dim tPhoneString = String.Empty
        If mSetup.Telephone <> String.Empty Then
            tPhoneString = "Tlf: " & mSetup.Telephone
        End If

        If mSetup.Telefax <> String.Empty Then
            If tPhoneString <> String.Empty Then
                tPhoneString &= " Faks: " & mSetup.Telefax
            Else
                tPhoneString = "Faks: " & mSetup.Telefax
            End If
        End If

        If tPhoneString <> String.Empty Then
            tStringBuilder.AppendLine(OposPrinter.AlignC & tPhoneString)
        End If

        tStringBuilder.AppendLine()

        ' Reset clears the centre alignment set above before the left-aligned date.
        tStringBuilder.Append(OposPrinter.Reset)
        tStringBuilder.AppendLine("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"))
        tStringBuilder.AppendLine()

        ' SizeHigh enlarges the title; the group name below switches back with SizeNormal.
        tStringBuilder.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Bankterminal oppgjør")
        tStringBuilder.AppendLine()

        If mSelviFen.SelviFenGroup.ID > 0 Then
            tStringBuilder.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & mSelviFen.SelviFenGroup.Name)
        End If

        tStringBuilder.Append(OposPrinter.Reset)
        ' The dash rule spans exactly RecLineChars characters, one full receipt line.
        tStringBuilder.AppendLine(StrDup(tWidth, "-"))


        ' The form-feed (12) and shift-out (14) control characters are removed from the terminal
        ' text before it is centred and sent to the printer.
        tStringBuilder.AppendLine(OposPrinter.CenterSection(mSelviFen.RecieptText.Replace(Chr(12), String.Empty).Replace(Chr(14), String.Empty)))

        tStringBuilder.Append(OposPrinter.FeedCut)

        p.PrintNormal(PrinterStation.Receipt, tStringBuilder.ToString)
    End Sub


    ''' <summary>
    ''' Sets up a PrintDocument for the discount report on the named printer and throws
    ''' WarningException if the name is invalid.
    ''' </summary>
    Private Sub PrintDiscounts(Printer As String)
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        Dim tDocument As New PrintDocument
        AddHandler tDocument.PrintPage, AddressOf Discounts_PrintPage
        tDocument.PrinterSettings.PrinterName = Printer
        If Not tDocument.PrinterSettings.IsValid Then
            Throw New WarningException("Skriveren " & Printer & " er ikke gyldig")
        End If

        ' Discounts_PrintPage resumes at mCurrentPrintItem and numbers pages from mPageCount, so
        ' both must start at zero.
        mPageCount = 0
        mCurrentPrintItem = 0
        tDocument.Print()
    End Sub


    ''' <summary>
    ''' Draws the same header as the reconciliation, then column headings, then one row per
    ''' discounted order starting at mCurrentPrintItem. It stops and requests a new page when the
    ''' next row would pass the printable height.
    ''' </summary>
    Private Sub Discounts_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        Dim tLogo = mSetup.Logo

        Dim CenterFormat As New StringFormat
        CenterFormat.Alignment = StringAlignment.Center
        CenterFormat.FormatFlags = StringFormatFlags.NoWrap

        Dim RightFormat As New StringFormat
        RightFormat.Alignment = StringAlignment.Far
        RightFormat.FormatFlags = 0

        Dim EllipsisFormat As New StringFormat
        EllipsisFormat.Trimming = StringTrimming.EllipsisCharacter

        Dim tFontNormal = New Font("Arial", 10)
        Dim tFontHeader = New Font("Arial", 15)

        Dim tVerticalPosition As Integer = 0
        Dim tLeftMargin As Integer = 0
        Dim tPrintWidth As Integer = 280
        Dim tMaxImageHeigh As Integer = 80

        Dim tPageHeight As Single = e.PageSettings.PrintableArea.Height
        mPageCount += 1

        If tLogo IsNot Nothing Then
            Dim tImageWidth As Integer = tMaxImageHeigh * tLogo.Width / tLogo.Height
            If tImageWidth > 280 Then
                tImageWidth = 260
                tMaxImageHeigh = tImageWidth * tLogo.Height / tLogo.Width
            End If

            Dim tImageLeft As Integer = (tPrintWidth - tLeftMargin) / 2 - tImageWidth / 2 + tLeftMargin

            e.Graphics.DrawImage(tLogo, New RectangleF(tImageLeft, tVerticalPosition, tImageWidth, tMaxImageHeigh))
            tVerticalPosition += tMaxImageHeigh
        End If

        e.Graphics.DrawString(mSetup.Name, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.Height), CenterFormat)
        tVerticalPosition += tFontNormal.Height

        e.Graphics.DrawLine(Pens.Black, tLeftMargin, tVerticalPosition, tPrintWidth, tVerticalPosition)
        tVerticalPosition += 1

        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), tFontNormal, Brushes.Black, 0, tVerticalPosition)
        Dim tPageNoHeight = tVerticalPosition

        If mPageCount > 1 Then
            e.Graphics.DrawString("Side " & mPageCount, tFontNormal, Brushes.Black, New RectangleF(0, tVerticalPosition, tPrintWidth, tFontNormal.GetHeight(e.Graphics)), RightFormat)
        End If
        tVerticalPosition += tFontNormal.Height + 5

        e.Graphics.DrawString("Rabatter på oppgjør " & mSelviFen.CashSpecificationNo, tFontHeader, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontHeader.GetHeight(e.Graphics)), CenterFormat)
        tVerticalPosition += tFontHeader.GetHeight(e.Graphics)

        If mSelviFen.SelviFenGroup.ID > 0 Then
            e.Graphics.DrawString(mSelviFen.SelviFenGroup.Name, tFontNormal, Brushes.Black, New RectangleF(tLeftMargin, tVerticalPosition, tPrintWidth, tFontNormal.GetHeight(e.Graphics)), CenterFormat)
            tVerticalPosition += tFontNormal.GetHeight(e.Graphics)
        End If

        tVerticalPosition += 5

        e.Graphics.DrawLine(Pens.Black, tLeftMargin, tVerticalPosition, tPrintWidth, tVerticalPosition)

        ' Columns: order number at x 0, seller at x 70, and Rabatt and Beløp right-aligned in the
        ' 70-wide slots ending at 210 and 280.
        e.Graphics.DrawString("Ordernr.", tFontNormal, Brushes.Black, 0, tVerticalPosition)
        e.Graphics.DrawString("Selger", tFontNormal, Brushes.Black, 70, tVerticalPosition)
        e.Graphics.DrawString("Rabatt", tFontNormal, Brushes.Black, New RectangleF(tPrintWidth - 140, tVerticalPosition, 70, tFontNormal.GetHeight(e.Graphics)), RightFormat)
        e.Graphics.DrawString("Beløp", tFontNormal, Brushes.Black, New RectangleF(tPrintWidth - 70, tVerticalPosition, 70, tFontNormal.GetHeight(e.Graphics)), RightFormat)
        tVerticalPosition += tFontNormal.GetHeight(e.Graphics)

        e.Graphics.DrawLine(Pens.Black, tLeftMargin, tVerticalPosition, tPrintWidth, tVerticalPosition)
        tVerticalPosition += 5

        ' Kvitteringene
        For i As Integer = mCurrentPrintItem To mSelviFen.Orders.Count - 1

            ' The discount is the sum over lines with a non-zero Discount of list price × count
            ' minus line amount. Example: price 100, count 3, amount 270 gives 30.
            Dim tDiscountTotal As Decimal = 0
            For Each ol In mSelviFen.Orders(i).OrderLines
                If ol.Discount <> 0D Then
                    tDiscountTotal += ol.Price * ol.Count - ol.Amount
                End If
            Next

            ' Orders whose total discount is zero or negative get no row at all.
            If tDiscountTotal > 0 Then
                ' Checked before drawing, so the overflowing order is stored in mCurrentPrintItem
                ' and redrawn first on the next page. A printable height of 0 turns the page break
                ' off.
                If (tVerticalPosition + tFontNormal.GetHeight(e.Graphics)) > tPageHeight AndAlso tPageHeight <> 0 Then
                    e.HasMorePages = True
                    If mPageCount = 1 Then
                        e.Graphics.DrawString("Side " & mPageCount, tFontNormal, Brushes.Black, New RectangleF(0, tPageNoHeight, tPrintWidth, tFontNormal.GetHeight(e.Graphics)), RightFormat)
                    End If
                    mCurrentPrintItem = i
                    Exit For
                End If

                e.Graphics.DrawString(mSelviFen.Orders(i).ID, tFontNormal, Brushes.Black, 0, tVerticalPosition)
                ' The seller name is limited to a 70-wide box (280 − 210) and trimmed with an
                ' ellipsis.
                e.Graphics.DrawString(mSelviFen.Orders(i).Employee.Name, tFontNormal, Brushes.Black, New RectangleF(70, tVerticalPosition, tPrintWidth - 210, tFontNormal.GetHeight(e.Graphics)), EllipsisFormat)
                e.Graphics.DrawString(tDiscountTotal.ToString("n"), tFontNormal, Brushes.Black, New RectangleF(tPrintWidth - 140, tVerticalPosition, 70, tFontNormal.GetHeight(e.Graphics)), RightFormat)
                e.Graphics.DrawString(mSelviFen.Orders(i).Amount.ToString("n"), tFontNormal, Brushes.Black, New RectangleF(tPrintWidth - 70, tVerticalPosition, 70, tFontNormal.GetHeight(e.Graphics)), RightFormat)
                tVerticalPosition += tFontNormal.Height
            End If

        Next

    End Sub


    ''' <summary>
    ''' Lays out fixed-width text columns: an 8-character order number plus a space, the seller in
    ''' tWidth − 29 characters, and two 10-character amounts. Together they fill the line exactly;
    ''' with 42 characters per line the seller gets 13.
    ''' </summary>
    Private Sub Discounts_OPOS(p As PosPrinter)
        Dim tWidth As Integer = p.RecLineChars
        Dim tStringBuilder As New Text.StringBuilder

        tStringBuilder.Append(OposPrinter.PrintTopLogo)

        Dim tPhoneString = String.Empty
        If mSetup.Telephone <> String.Empty Then
            tPhoneString = "Tlf: " & mSetup.Telephone
        End If

        If mSetup.Telefax <> String.Empty Then
            If tPhoneString <> String.Empty Then
                tPhoneString &= " Faks: " & mSetup.Telefax
            Else
                tPhoneString = "Faks: " & mSetup.Telefax
            End If
        End If

        If tPhoneString <> String.Empty Then
            tStringBuilder.AppendLine(OposPrinter.AlignC & tPhoneString)
        End If

        tStringBuilder.AppendLine(OposPrinter.Reset)

        tStringBuilder.AppendLine("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"))

        tStringBuilder.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & "Rabatter på oppgjør " & mSelviFen.CashSpecificationNo)
        tStringBuilder.AppendLine()
        If mSelviFen.SelviFenGroup.ID > 0 Then
            tStringBuilder.AppendLine(OposPrinter.SizeNormal & OposPrinter.AlignC & mSelviFen.SelviFenGroup.Name)
        End If

        tStringBuilder.Append(OposPrinter.Reset)

        tStringBuilder.AppendLine(StrDup(tWidth, "-"))
        tStringBuilder.Append(OposPrinter.Bold)
        tStringBuilder.Append("Ordernr. ")
        ' The headings use the same widths as the rows: 9 + (tWidth − 29) + 10 + 10 = tWidth.
        tStringBuilder.Append("Selger".PadRight(tWidth - 29))
        tStringBuilder.Append("Rabatt".PadLeft(10))
        tStringBuilder.AppendLine("Beløp".PadLeft(10))
        tStringBuilder.Append(OposPrinter.Reset)


        ' Kvitteringene
        For i As Integer = 0 To mSelviFen.Orders.Count - 1

            Dim tDiscountTotal As Decimal = 0
            For Each ol In mSelviFen.Orders(i).OrderLines
                If ol.Discount <> 0D Then
                    tDiscountTotal += ol.Price * ol.Count - ol.Amount
                End If
            Next

            If tDiscountTotal > 0 Then
                ' PadLeft then Substring(0, 8) right-aligns short IDs and keeps only the first 8
                ' characters of longer ones.
                tStringBuilder.Append(mSelviFen.Orders(i).ID.ToString.PadLeft(8).Substring(0, 8) & " ")

                ' Pads and then cuts the seller name, so the amount columns always start at the
                ' same character position.
                tStringBuilder.Append(mSelviFen.Orders(i).Employee.Name.PadRight(tWidth - 29).Substring(0, tWidth - 29))
                tStringBuilder.Append(tDiscountTotal.ToString("n").PadLeft(10))
                tStringBuilder.AppendLine(mSelviFen.Orders(i).Amount.ToString("n").PadLeft(10))
            End If
        Next

        ' A blank line, then FeedCut ends the receipt.
        tStringBuilder.AppendLine()
        tStringBuilder.Append(OposPrinter.FeedCut)

        p.PrintNormal(PrinterStation.Receipt, tStringBuilder.ToString)
    End Sub

End Class
