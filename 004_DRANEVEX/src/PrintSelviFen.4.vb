' Prints two cash-up reports for one SelviFen: the bank-terminal reconciliation and a list of
' orders that carry discounts. Each report has a GDI+ PrintPage handler and an OPOS variant. The
' PrintPage handler draws a header 280 units wide with the logo, shop details, date, page number,
' title and group name, then the body. The handlers page through the body using the shared fields
' mPageCount, mReceiptTextCount and mCurrentPrintItem, which the entry methods reset before
' calling Print. The OPOS variant builds one string of text and OposPrinter control sequences and
' sends it in a single PrintNormal call. The reconciliation can also be captured through a
' PreviewPrintController and copied page by page into a C1 PDF.
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Printing
Imports C1.C1Pdf

Partial Public Class PrintSelviFen


#Region " ITUReconciliation "

  ''' <summary>
  ''' Uses the OPOS receipt printer only when it is active and the requested printer is blank or
  ''' is the shared cash printer. In every other case the report goes through a PrintDocument.
  ''' </summary>
  Public Sub PrintITUReconciliation(Printer As String)
    If mSetup Is Nothing Then mSetup = New Setup
    If (String.IsNullOrWhiteSpace(Printer) OrElse (Setup.SharedCashPrinter = Printer)) AndAlso OposPrinter.IsActive Then
      ITUReconciliation_OPOS(OposPrinter.Printer)
    Else
      Using PD As New Printing.PrintDocument()
        AddHandler PD.PrintPage, AddressOf ITUReconciliation_PrintPage
        PD.PrinterSettings.PrinterName = Printer
        ' Throws before the counters are reset when the name does not match a usable printer.
        If Not PD.PrinterSettings.IsValid Then Throw New WarningException("Skriveren " & Printer & " er ikke gyldig")
        ' Both counters are reset here so that a repeated print starts again at page 1 and
        ' character 0.
        mReceiptTextCount = 0
        mPageCount = 0
        PD.Print()
      End Using
    End If
  End Sub

  Public Function GetITUReconciliationPdf() As C1.C1Pdf.C1PdfDocument
    If mSetup Is Nothing Then mSetup = New Setup
    Using PD As New Printing.PrintDocument()
      ' The configured printer is tried first. If it is invalid, setting PrinterName to Nothing
      ' falls back to the default printer.
      If (mSetup.Printer <> String.Empty) Then PD.PrinterSettings.PrinterName = mSetup.Printer
      If (Not PD.PrinterSettings.IsValid) Then PD.PrinterSettings.PrinterName = Nothing
      ' Forces A4. The printer's own A4 entry is preferred; otherwise a custom 827×1169 size in
      ' hundredths of an inch is used. Setting RawKind makes Kind read A4, which is what the PDF
      ' constructor receives.
      If PD.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
        For Each PaperSize As PaperSize In PD.PrinterSettings.PaperSizes
          If PaperSize.Kind = PaperKind.A4 Then
            PD.DefaultPageSettings.PaperSize = PaperSize
            Exit For
          End If
        Next
        If PD.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
          PD.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
          PD.DefaultPageSettings.PaperSize.RawKind = CInt(PaperKind.A4)
        End If
      End If
      AddHandler PD.PrintPage, AddressOf ITUReconciliation_PrintPage
      mReceiptTextCount = 0
      mPageCount = 0
      ' generate preview (catching and re-using print output)...
      Dim ppc As New PreviewPrintController()
      PD.PrintController = ppc
      PD.Print()
      ' print to pdf...
      Dim pi() As PreviewPageInfo = ppc.GetPreviewPageInfo()
      If pi.Length > 0 Then
        ' The PDF takes its page size and orientation from the PrintDocument, so each captured
        ' image fills a whole PDF page. A new document already has its first page, so NewPage is
        ' called only for pages 2 and later.
        Dim pdf As New C1PdfDocument(PD.DefaultPageSettings.PaperSize.Kind,
                                     PD.DefaultPageSettings.Landscape)
        pdf.FontType = FontTypeEnum.Embedded
        pdf.DrawImage(pi(0).Image, pdf.PageRectangle)
        For i As Integer = 1 To pi.Length - 1
          ' add a new page for each page after the first!...
          pdf.NewPage()
          pdf.DrawImage(pi(i).Image, pdf.PageRectangle)
        Next
        Return pdf
      End If
    End Using
    ' Reached when the handler produced no pages.
    Return Nothing
  End Function

  ''' <summary>
  ''' Draws one page of the reconciliation. The layout is fixed at 280 units wide from X=0
  ''' whatever the paper size, and the page continues the receipt text from mReceiptTextCount.
  ''' </summary>
  Private Sub ITUReconciliation_PrintPage(sender As Object, e As PrintPageEventArgs)
    Dim logo As Image = mSetup.Logo
    Dim sfCenter As StringFormat = New StringFormat()
    sfCenter.Alignment = StringAlignment.Center
    sfCenter.FormatFlags = StringFormatFlags.NoWrap
    Dim sfRight As StringFormat = New StringFormat()
    sfRight.Alignment = StringAlignment.Far
    sfRight.FormatFlags = CType(0, StringFormatFlags)

    Dim f10 As Font = New Font("Arial", 10)
    Dim fCR10 As Font = PrintOrderDocument.GetFont("Lucida Sans Typewriter", 8, FontStyle.Regular, "Lucida Console", 8)
    Dim f15 As Font = New Font("Arial", 15)

    Dim X As Integer = 0
    Dim Y As Integer = 0
    Dim Width As Integer = 280
    Dim Height As Integer = 80
    ' The printable-area height is the lower limit for the text block measured below.
    Dim BottomMargin As Single = e.PageSettings.PrintableArea.Height
    Dim PrintTopY As Integer
    mPageCount += 1
    'logo
    If logo IsNot Nothing Then
      ' The logo is scaled to a height of 80. For example, a 400×200 logo gives a width of 160
      ' and LogoX = 140−80 = 60. A 1000×100 logo would be 800 wide, so it is capped at 260 with
      ' a height of 26.
      Dim LogoWidth As Integer = CInt(Height * logo.Width / logo.Height)
      If LogoWidth > 280 Then
        LogoWidth = 260
        Height = CInt(LogoWidth * logo.Height / logo.Width)
      End If
      Dim LogoX As Integer = CInt(((280 - X) / 2) - (LogoWidth / 2) + X)
      e.Graphics.DrawImage(logo, New RectangleF(LogoX, Y, LogoWidth, Height))

      Y += Height
    End If

    e.Graphics.DrawString(mSetup.Name, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawLine(Pens.Black, X, Y, Width, Y)
    Y += 1
    e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), f10, Brushes.Black, 0, Y)
    ' Remembers the date row so page 1 can get its page number later, once it is known that more
    ' pages follow.
    PrintTopY = Y
    ' From page 2 on, the page number goes on the right of the date row. A report that fits on
    ' one page shows no "Side" label at all.
    If mPageCount > 1 Then e.Graphics.DrawString("Side " & mPageCount, f10, Brushes.Black, New RectangleF(0, Y, 280, f10.GetHeight(e.Graphics)), sfRight)
    Y += f10.Height + 5

    e.Graphics.DrawString("Bankterminal oppgjør", f15, Brushes.Black, New RectangleF(X, Y, 280, f15.GetHeight(e.Graphics)), sfCenter)
    Y = CInt(Y + f15.GetHeight(e.Graphics))


    ' "> -0" is the same as "> 0", so the group name is printed only for positive group IDs.
    If mSelviFen.SelviFenGroup.ID > -0 Then
      e.Graphics.DrawString(mSelviFen.SelviFenGroup.Name, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.GetHeight(e.Graphics)), sfCenter)
      Y = CInt(Y + f10.GetHeight(e.Graphics))
    End If
    Y = Y + 5
    e.Graphics.DrawLine(Pens.Black, X, Y, Width, Y)
    Y = Y + 5

    ' With no terminal text, a placeholder message is measured against the space left below the
    ' header and centred.
    If String.IsNullOrWhiteSpace(mSelviFen.RecieptText) Then
      Dim str As String = "Vi har ikke mottatt data fra bankterminalen for dette oppgjøret."
      Dim sz As SizeF = e.Graphics.MeasureString(str, fCR10, New SizeF(Width - X, BottomMargin - Y))
      e.Graphics.DrawString(str, fCR10, Brushes.Black, New RectangleF((Width + X - sz.Width) / 2, Y, sz.Width, sz.Height))
    Else
      Dim chrs As Integer
      Dim lns As Integer
      ' LineLimit makes chrs count only the characters of whole lines that fit in the remaining
      ' height. Drawing into a rectangle of the measured size keeps the text to those lines,
      ' centred horizontally.
      Dim sz As SizeF = e.Graphics.MeasureString(mSelviFen.RecieptText.Substring(mReceiptTextCount), fCR10, New SizeF(Width - X, BottomMargin - Y), New StringFormat(StringFormatFlags.LineLimit), chrs, lns)
      e.Graphics.DrawString(mSelviFen.RecieptText.Substring(mReceiptTextCount), fCR10, Brushes.Black, New RectangleF((Width + X - sz.Width) / 2, Y, sz.Width, sz.Height))
      ' For example, if 1200 characters remain and 900 fit, the offset grows by 900 and the next
      ' page starts with the other 300.
      If chrs < mSelviFen.RecieptText.Substring(mReceiptTextCount).Length Then
        'Side full:
        mReceiptTextCount += chrs
        e.HasMorePages = True
        If mPageCount = 1 Then e.Graphics.DrawString("Side " & mPageCount, f10, Brushes.Black, New RectangleF(0, PrintTopY, Width, f10.GetHeight(e.Graphics)), sfRight)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Sends the reconciliation to the receipt station as one string. Only the phone and fax line
  ''' follows the top logo; the shop name and address are not written here.
  ''' </summary>
  Private Sub ITUReconciliation_OPOS(p As Microsoft.PointOfService.PosPrinter)
    Dim ReceiptWidth As Integer = p.RecLineChars
    Dim sb As New System.Text.StringBuilder()
    sb.Append(OposPrinter.PrintTopLogo)

    Dim TitleStr As String = String.Empty
    ' Phone and fax are joined when both exist. With only one, it is printed alone, and with
    ' neither, no title line is added.
    If mSetup.Telephone <> String.Empty Then TitleStr = "Tlf: " & mSetup.Telephone
    If mSetup.Telefax <> String.Empty Then
      If TitleStr <> String.Empty Then
        TitleStr = TitleStr & " Faks: " & mSetup.Telefax
      Else
        TitleStr = "Faks: " & mSetup.Telefax
      End If
    End If
    If TitleStr <> String.Empty Then sb.AppendLine(OposPrinter.AlignC & TitleStr)
    sb.AppendLine()

    sb.Append(OposPrinter.Reset)

    sb.AppendLine("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"))
    sb.AppendLine()
    sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Bankterminal oppgjør")
    sb.AppendLine()

    If mSelviFen.SelviFenGroup.ID > -0 Then
      sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & mSelviFen.SelviFenGroup.Name)
    End If

    sb.Append(OposPrinter.Reset)

    ' The separator is RecLineChars dashes, so it fills exactly one receipt line.
    sb.AppendLine(StrDup(ReceiptWidth, "-"))
    ' Form-feed and ChrW(14) characters are removed from the terminal text before it is centred,
    ' so neither reaches the printer.
    sb.AppendLine(OposPrinter.CenterSection(mSelviFen.RecieptText.Replace(vbFormFeed, String.Empty).Replace(ChrW(14), String.Empty)))

    sb.Append(OposPrinter.FeedCut)
    p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)

  End Sub

#End Region

  ''' <summary>
  ''' Always prints through a PrintDocument, with no OPOS branch. It resets the page and order
  ''' counters before Print.
  ''' </summary>
  Private Sub PrintDiscounts(Printer As String)
    If mSetup Is Nothing Then mSetup = New Setup
    Dim PD As New Printing.PrintDocument()
    AddHandler PD.PrintPage, AddressOf Discounts_PrintPage
    PD.PrinterSettings.PrinterName = Printer
    If Not PD.PrinterSettings.IsValid Then Throw New WarningException("Skriveren " & Printer & " er ikke gyldig")
    mPageCount = 0
    mCurrentPrintItem = 0
    PD.Print()
  End Sub

  ''' <summary>
  ''' Draws one page of the discount list. It uses the same header as the reconciliation, then
  ''' column headings, then one row per discounted order, starting at mCurrentPrintItem.
  ''' </summary>
  Private Sub Discounts_PrintPage(sender As Object, e As PrintPageEventArgs)
    Dim logo As Image = mSetup.Logo
    Dim sfCenter As StringFormat = New StringFormat()
    sfCenter.Alignment = StringAlignment.Center
    sfCenter.FormatFlags = StringFormatFlags.NoWrap
    Dim sfRight As StringFormat = New StringFormat()
    sfRight.Alignment = StringAlignment.Far
    sfRight.FormatFlags = CType(0, StringFormatFlags)
    Dim sfEllipsis As StringFormat = New StringFormat()
    sfEllipsis.Trimming = StringTrimming.EllipsisCharacter
    Dim f10 As Font = New Font("Arial", 10)
    Dim f15 As Font = New Font("Arial", 15)

    Dim X As Integer = 0
    Dim Y As Integer = 0
    Dim Width As Integer = 280
    Dim Height As Integer = 80
    Dim BottomMargin As Single = e.PageSettings.PrintableArea.Height
    Dim PrintTopY As Integer
    mPageCount += 1
    'logo
    If logo IsNot Nothing Then
      Dim LogoWidth As Integer = CInt(Height * logo.Width / logo.Height)
      If LogoWidth > 280 Then
        LogoWidth = 260
        Height = CInt(LogoWidth * logo.Height / logo.Width)
      End If
      Dim LogoX As Integer = CInt(((280 - X) / 2) - (LogoWidth / 2) + X)
      e.Graphics.DrawImage(logo, New RectangleF(LogoX, Y, LogoWidth, Height))

      Y += Height
    End If

    e.Graphics.DrawString(mSetup.Name, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.Height), sfCenter)
    Y += f10.Height
    e.Graphics.DrawLine(Pens.Black, X, Y, Width, Y)
    Y += 1
    e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), f10, Brushes.Black, 0, Y)
    PrintTopY = Y
    If mPageCount > 1 Then e.Graphics.DrawString("Side " & mPageCount, f10, Brushes.Black, New RectangleF(0, Y, 280, f10.GetHeight(e.Graphics)), sfRight)
    Y += f10.Height + 5
    e.Graphics.DrawString("Rabatter på oppgjør " & mSelviFen.CashSpecificationNo, f15, Brushes.Black, New RectangleF(X, Y, 280, f15.GetHeight(e.Graphics)), sfCenter)
    Y = CInt(Y + f15.GetHeight(e.Graphics))

    If mSelviFen.SelviFenGroup.ID > -0 Then
      e.Graphics.DrawString(mSelviFen.SelviFenGroup.Name, f10, Brushes.Black, New RectangleF(X, Y, 280, f10.GetHeight(e.Graphics)), sfCenter)
      Y = CInt(Y + f10.GetHeight(e.Graphics))
    End If
    Y = Y + 5
    e.Graphics.DrawLine(Pens.Black, X, Y, Width, Y)
    e.Graphics.DrawString("Ordernr.", f10, Brushes.Black, 0, Y)
    e.Graphics.DrawString("Selger", f10, Brushes.Black, 70, Y)
    ' The columns are: order number at 0, seller from 70 to 140 (Width−210 = 70 wide, ended with
    ' an ellipsis if too long), discount from 140 to 210 and amount from 210 to 280, both
    ' right-aligned.
    e.Graphics.DrawString("Rabatt", f10, Brushes.Black, New RectangleF(Width - 140, Y, 70, f10.GetHeight(e.Graphics)), sfRight)
    e.Graphics.DrawString("Beløp", f10, Brushes.Black, New RectangleF(Width - 70, Y, 70, f10.GetHeight(e.Graphics)), sfRight)
    Y = CInt(Y + f10.GetHeight(e.Graphics))
    e.Graphics.DrawLine(Pens.Black, X, Y, Width, Y)
    Y = Y + 5
    Dim i As Integer
    ' An order's discount is the sum of Price×Count−Amount over its lines with a non-zero
    ' Discount. For example, price 100, count 2 and amount 180 give 20. Orders whose total is
    ' zero or negative are skipped.
    For i = mCurrentPrintItem To mSelviFen.Orders.Count - 1
      Dim Disc As Decimal = 0
      For Each ol As OrderLine In mSelviFen.Orders(i).OrderLines
        If ol.Discount <> 0 Then
          Disc += ol.Price * ol.Count - ol.Amount
        End If
      Next
      If Disc > 0 Then
        ' Before each row, checks that it fits; a BottomMargin of 0 turns the check off. On
        ' overflow, i is stored so the next page starts again at this same order and recomputes
        ' its discount.
        If (Y + f10.GetHeight(e.Graphics) > BottomMargin) AndAlso (BottomMargin <> 0) Then
          e.HasMorePages = True
          If mPageCount = 1 Then e.Graphics.DrawString("Side " & mPageCount, f10, Brushes.Black, New RectangleF(0, PrintTopY, Width, f10.GetHeight(e.Graphics)), sfRight)
          mCurrentPrintItem = i
          Exit For
        End If
        e.Graphics.DrawString(CStr(mSelviFen.Orders(i).ID), f10, Brushes.Black, 0, Y)
        e.Graphics.DrawString(mSelviFen.Orders(i).Employee.Name, f10, Brushes.Black, New RectangleF(70, Y, Width - 210, f10.GetHeight(e.Graphics)), sfEllipsis)
        e.Graphics.DrawString(Disc.ToString("n"), f10, Brushes.Black, New RectangleF(Width - 140, Y, 70, f10.GetHeight(e.Graphics)), sfRight)
        e.Graphics.DrawString(mSelviFen.Orders(i).Amount.ToString("n"), f10, Brushes.Black, New RectangleF(Width - 70, Y, 70, f10.GetHeight(e.Graphics)), sfRight)
        ' The fit check uses GetHeight, but the row advance uses the integer Height.
        Y = Y + f10.Height
      End If
    Next
  End Sub

  ''' <summary>
  ''' Builds the discount list as fixed-width text. The widths are 9 + (RecLineChars−29) + 10 +
  ''' 10, which adds up to exactly one line. For example, 42 characters leaves 13 for the seller.
  ''' RecLineChars below 29 makes PadRight throw.
  ''' </summary>
  Private Sub Discounts_OPOS(p As Microsoft.PointOfService.PosPrinter)
    Dim ReceiptWidth As Integer = p.RecLineChars
    Dim sb As New System.Text.StringBuilder()
    sb.Append(OposPrinter.PrintTopLogo)

    Dim TitleStr As String = String.Empty
    If mSetup.Telephone <> String.Empty Then TitleStr = "Tlf: " & mSetup.Telephone
    If mSetup.Telefax <> String.Empty Then
      If TitleStr <> String.Empty Then
        TitleStr = TitleStr & " Faks: " & mSetup.Telefax
      Else
        TitleStr = "Faks: " & mSetup.Telefax
      End If
    End If
    If TitleStr <> String.Empty Then sb.AppendLine(OposPrinter.AlignC & TitleStr)
    sb.AppendLine(OposPrinter.Reset)

    sb.AppendLine("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"))

    sb.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & "Rabatter på oppgjør " & mSelviFen.CashSpecificationNo)
    sb.AppendLine()

    If mSelviFen.SelviFenGroup.ID > -0 Then
      sb.AppendLine(OposPrinter.SizeNormal & OposPrinter.AlignC & mSelviFen.SelviFenGroup.Name)
    End If

    sb.Append(OposPrinter.Reset)

    sb.AppendLine(StrDup(ReceiptWidth, "-"))


    sb.Append(OposPrinter.Bold)
    sb.Append("Ordernr. ")
    sb.Append("Selger".PadRight(ReceiptWidth - 29))
    sb.Append("Rabatt".PadLeft(10))
    sb.AppendLine("Beløp".PadLeft(10))
    sb.Append(OposPrinter.Reset)
    For i = 0 To mSelviFen.Orders.Count - 1
      Dim Disc As Decimal = 0
      For Each ol As OrderLine In mSelviFen.Orders(i).OrderLines
        If ol.Discount <> 0 Then
          Disc += ol.Price * ol.Count - ol.Amount
        End If
      Next
      If Disc > 0 Then
        ' The ID is left-padded to 8 and cut to its first 8 characters, so longer IDs lose their
        ' trailing digits. The seller name is padded or cut to its column, but the amounts are
        ' only padded to at least 10.
        sb.Append(mSelviFen.Orders(i).ID.ToString.PadLeft(8).Substring(0, 8) & " ")
        sb.Append(mSelviFen.Orders(i).Employee.Name.PadRight(ReceiptWidth - 29).Substring(0, ReceiptWidth - 29))
        sb.Append(Disc.ToString("n").PadLeft(10))
        sb.AppendLine(mSelviFen.Orders(i).Amount.ToString("n").PadLeft(10))
      End If
    Next
    ' Adds a blank line after the last row, before the feed-and-cut sequence.
    sb.AppendLine()

    sb.Append(OposPrinter.FeedCut)
    p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)
  End Sub

End Class
