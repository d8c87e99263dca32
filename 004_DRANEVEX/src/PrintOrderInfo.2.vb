''' <summary>
''' Prints an information slip for one order, either as escape-coded text to an OPOS receipt printer
''' or by drawing on a Windows print job. Print uses the OPOS route only when no printer or the
''' shared cash printer is named and the OPOS printer is active. Otherwise it creates a
''' PrintDocument, records the order against it in the shared table, and picks the narrow receipt or
''' the A4 page handler by printable width. It then prints and drops the record again. The page
''' handlers find their order through the sender, and DivideByComma joins two optional text parts.
''' </summary>
Public Class PrintOrderInfo
  ''' <summary>
  ''' Maps each PrintDocument to the Order it prints, because the PrintPage handlers receive only
  ''' the document as sender. An entry lives only from just before Print to just after it.
  ''' </summary>
  Private Shared mOrders As New Hashtable

  Shared Sub Print(Order As Order, Printer As String)

    ' A named printer other than the shared cash printer, or an inactive OPOS device, falls
    ' through to Windows printing.
    If String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer Then
      If OposPrinter.IsActive Then
        OrderInfo_OPOS(OposPrinter.Printer, Order)
        Return
      End If
    End If

    Dim pDoc As New Drawing.Printing.PrintDocument
    ' Must be registered before Print, since the handlers look the order up while Print is
    ' running.
    mOrders.Add(pDoc, Order)
    pDoc.DocumentName = "GaldeRel ordreinfo"
    ' Leaving PrinterName untouched keeps the system default printer.
    If Printer <> String.Empty Then
      pDoc.PrinterSettings.PrinterName = Printer
    End If
    ' IsValid is false when the named printer is not installed, so the user gets a warning and
    ' nothing is printed.
    If Not pDoc.PrinterSettings.IsValid Then
      Throw New ComponentModel.WarningException("Ugyldig skriver")
    End If
    ' PrintableArea is in hundredths of an inch. A roll with 280 printable units takes the receipt
    ' layout, while an A4 sheet of about 800 takes the A4 layout.
    If pDoc.DefaultPageSettings.PrintableArea.Width < 500 Then
      AddHandler pDoc.PrintPage, AddressOf OrderInfo_PrintPage
    Else
      AddHandler pDoc.PrintPage, AddressOf OrderInfoA4_PrintPage
    End If
    ' Print raises PrintPage and returns when the job is spooled. Neither handler sets
    ' HasMorePages, so each job is one page.
    pDoc.Print()
    mOrders.Remove(pDoc)
  End Sub

  ''' <summary>
  ''' Draws a receipt in a fixed 280-unit-wide column from the top of the page. currentY moves down
  ''' by each row's font height, so the order of the blocks below is the printed order.
  ''' </summary>
  Private Shared Sub OrderInfo_PrintPage(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
    Dim setup As New Setup
    Dim setupPrint As New SetupPrinting

    Dim Order As Order
    Order = mOrders.Item(sender)

    Dim fontLine As New Drawing.Font("Arial", 8, Drawing.FontStyle.Regular)
    Dim fontHeader As New Drawing.Font("Arial", 10, Drawing.FontStyle.Regular)
    Dim fontHeaderBold As New Drawing.Font("Arial", 10, Drawing.FontStyle.Bold)
    Dim fontHeaderSize As New Drawing.Font("Arial", 12, Drawing.FontStyle.Bold)
    Dim myLogo As Image
    myLogo = setup.Logo

    Dim formatStringCenter As New StringFormat
    Dim formatStringRight As New StringFormat
    formatStringCenter.Alignment = StringAlignment.Center
    formatStringCenter.FormatFlags = StringFormatFlags.NoWrap
    formatStringRight.Alignment = StringAlignment.Far
    formatStringRight.FormatFlags = 0

    Dim currentY As Integer = 0
    Dim leftMargin As Integer = 0
    ' With leftMargin at 0, rightMargin serves both as the right edge and as the width of each
    ' centred rectangle.
    Dim rightMargin As Integer = 280
    Dim headerHeight As Integer = 80
    If Not myLogo Is Nothing Then
      ' The logo is scaled to 80 units high, keeping its aspect ratio. A 400x100 image would give
      ' width 320, which is over 280, so width becomes 260 and height becomes 65.
      Dim headerWith As Integer = CInt((headerHeight * myLogo.Width) / myLogo.Height)
      If headerWith > 280 Then
        headerWith = 260
        headerHeight = CInt((headerWith * myLogo.Height) / myLogo.Width)
      End If
      ' Centres the logo in the column. A 160-wide logo gets xPos 140 - 80 = 60.
      Dim xPos As Integer = (((rightMargin - leftMargin) / 2) - (headerWith / 2)) + leftMargin
      e.Graphics.DrawImage(myLogo, New Drawing.RectangleF(xPos, currentY, headerWith, headerHeight))
      currentY += headerHeight
    End If

    e.Graphics.DrawString(setup.Name, fontHeader, Brushes.Black, New Drawing.RectangleF(leftMargin, currentY, rightMargin, fontHeader.Height), formatStringCenter)
    currentY += fontHeader.Height

    If setup.Name2 <> String.Empty Then
      e.Graphics.DrawString(setup.Name2, fontHeader, Brushes.Black, New Drawing.RectangleF(leftMargin, currentY, rightMargin, fontHeader.Height), formatStringCenter)
      currentY += fontHeader.Height
    End If

    e.Graphics.DrawString(setup.MailingAddress & ", " & setup.MailingZip & " " & setup.MailingCity, fontHeader, Brushes.Black, New Drawing.RectangleF(leftMargin, currentY, rightMargin, fontHeader.Height), formatStringCenter)
    currentY += fontHeader.Height

    ' Telephone and fax share one line. Either one appears alone when the other is empty, and the
    ' line is skipped when both are empty.
    Dim companyInfo As String
    companyInfo = String.Empty
    If setup.Telephone <> String.Empty Then
      companyInfo = "Tlf: " & setup.Telephone
    End If
    If setup.Telefax <> String.Empty Then
      If companyInfo <> String.Empty Then
        companyInfo += " Faks: " & setup.Telefax
      Else
        companyInfo = "Faks: " & setup.Telefax
      End If
    End If
    If companyInfo <> String.Empty Then
      e.Graphics.DrawString(companyInfo, fontHeader, Brushes.Black, New Drawing.RectangleF(leftMargin, currentY, rightMargin, fontHeader.Height), formatStringCenter)
      currentY += fontHeader.Height
    End If

    e.Graphics.DrawString("Org.nr: " & setup.CompanyNo, fontHeader, Brushes.Black, New Drawing.RectangleF(leftMargin, currentY, rightMargin, fontHeader.Height), formatStringCenter)
    currentY += fontHeader.Height

    e.Graphics.DrawLine(Pens.Black, leftMargin, currentY, rightMargin, currentY)
    currentY += 1

    ' An order without an InvoiceDate shows the current time instead.
    e.Graphics.DrawString("Dato: " + Order.InvoiceDate.GetValueOrDefault(Now).ToString("dd.MM.yy kl. HH.mm"), fontHeader, Brushes.Black, 0, currentY)
    ' Right-aligned in the 150–280 band, so the order number ends at the column edge on the same
    ' line as the date.
    e.Graphics.DrawString("O.nr: " & Order.ID, fontHeader, Brushes.Black, New Drawing.RectangleF(150, currentY, 130, fontHeader.Height), formatStringRight)
    currentY += fontHeader.Height

    e.Graphics.DrawString("Kunde:", fontHeader, Brushes.Black, 0, currentY)
    e.Graphics.DrawString(Order.Customer.Name, fontHeader, Brushes.Black, 50, currentY)
    currentY += fontHeader.Height

    ' The customer's address and phone rows appear only when the print setup asks for an address
    ' on the receipt.
    If setupPrint.AddressOnReceipt Then
      If Order.Customer.MailingAddress <> String.Empty Then
        e.Graphics.DrawString(Order.Customer.MailingAddress, fontHeader, Brushes.Black, 50, currentY)
        currentY += fontHeader.Height
      End If
      If (Order.Customer.MailingZip <> String.Empty) OrElse (Order.Customer.MailingCity <> String.Empty) Then
        e.Graphics.DrawString(Order.Customer.MailingZip & " " & Order.Customer.MailingCity, fontHeader, Brushes.Black, 50, currentY)
        currentY += fontHeader.Height
      End If
      If (Order.Customer.Telephone <> String.Empty) OrElse (Order.Customer.Phone <> String.Empty) Then
        e.Graphics.DrawString("Tlf: " & DivideByComma(Order.Customer.Telephone, Order.Customer.Phone), fontHeader, Brushes.Black, 50, currentY)
        currentY += fontHeader.Height
      End If
    End If

    e.Graphics.DrawString("Selger:", fontHeader, Brushes.Black, 0, currentY)
    e.Graphics.DrawString(Order.Employee.Name, fontHeader, Brushes.Black, 50, currentY)
    currentY += fontHeader.Height

    If Order.Reference <> String.Empty Then
      e.Graphics.DrawString("Merket:", fontHeader, Brushes.Black, 0, currentY)
      e.Graphics.DrawString(Order.Reference, fontHeader, Brushes.Black, 50, currentY)
      currentY += fontHeader.Height
    End If

    e.Graphics.DrawLine(Pens.Black, leftMargin, currentY, rightMargin, currentY)
    currentY += 1

    If Order.Info <> String.Empty Then
      ' Measuring with a 220-unit width makes the info text wrap. The measured height then moves
      ' currentY past the whole block.
      Dim size As SizeF = e.Graphics.MeasureString(Order.Info, fontHeader, rightMargin - 60)
      e.Graphics.DrawString(Order.Info, fontHeader, Brushes.Black, New Drawing.RectangleF(New PointF(30, currentY), size))
      currentY = CInt(currentY + size.Height)
      currentY += 5
    End If

    e.Graphics.DrawLine(Pens.Black, leftMargin, currentY, rightMargin, currentY)
    currentY += 1
  End Sub

  ''' <summary>
  ''' Builds the whole slip as one string and sends it to the receipt station in a single
  ''' PrintNormal call. Alignment, reset and cut are OposPrinter codes embedded in the text.
  ''' </summary>
  Private Shared Sub OrderInfo_OPOS(p As Microsoft.PointOfService.PosPrinter, o As DRANEVEX.Order)
    Dim setup As New DRANEVEX.Setup
    Dim setupPrint As New SetupPrinting

    ' The printer's characters per line sets the length of the dashed rules, so they span the
    ' paper exactly.
    Dim cpl As Integer = p.RecLineChars

    Dim b As New Text.StringBuilder
    b.Append(OposPrinter.PrintTopLogo)
    Dim companyInfo As String = String.Empty
    If setup.Telephone <> String.Empty Then
      companyInfo = "Tlf: " & setup.Telephone
    End If
    If setup.Telefax <> String.Empty Then
      If (companyInfo <> String.Empty) Then
        companyInfo = companyInfo & " Fax: " & setup.Telefax
      Else
        companyInfo = "Fax: " & setup.Telefax
      End If
    End If
    If (companyInfo <> String.Empty) Then
      b.AppendLine(OposPrinter.AlignC & companyInfo)
    End If
    ' Reset follows the centred phone line so that the rest of the slip is not centred.
    b.AppendLine(OposPrinter.Reset)
    b.AppendLine(StrDup(cpl, "-"))
    ' Format "g" follows the current culture's short date and time, unlike the fixed pattern in
    ' the drawn receipt.
    b.AppendLine(OposPrinter.MakeLine("Dato: " & o.InvoiceDate.GetValueOrDefault(Now).ToString("g"), Nothing, "O.nr: " & o.ID))
    b.AppendLine("Kunde: " & o.Customer.Name)
    If setupPrint.AddressOnReceipt Then
      If (o.Customer.MailingAddress <> String.Empty) Then b.AppendLine(o.Customer.MailingAddress)
      If (o.Customer.MailingZip <> String.Empty) OrElse (o.Customer.MailingCity <> String.Empty) Then b.AppendLine(o.Customer.MailingZip & " " & o.Customer.MailingCity)
      If (o.Customer.Telephone <> String.Empty) OrElse (o.Customer.Phone <> String.Empty) Then
        b.AppendLine("Tlf: " & DivideByComma(o.Customer.Telephone, o.Customer.Phone))
      End If
    End If
    b.AppendLine("Selger:" & o.Employee.Name)
    If o.Reference <> String.Empty Then
      b.AppendLine("Merket: " & o.Reference)
    End If
    b.AppendLine(StrDup(cpl, "-"))
    If o.Info <> String.Empty Then
      b.AppendLine(o.Info)
    End If

    b.AppendLine(StrDup(cpl, "-"))

    ' FeedCut ends the text, so the paper is fed and cut after the last rule.
    b.Append(OposPrinter.FeedCut)
    p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, b.ToString)
  End Sub
  ''' <summary>
  ''' When both values are non-blank, they are joined with ", " untrimmed, so ("1", "2") gives "1,
  ''' 2". Otherwise the trimmed values are concatenated: ("22 33", " ") gives "22 33", and two
  ''' blanks give "".
  ''' </summary>
  Private Shared Function DivideByComma(ByVal value1 As String, ByVal value2 As String) As String
    If Not Trim(value1) = String.Empty AndAlso Not Trim(value2) = String.Empty Then
      Return value1 & ", " & value2
    Else
      Return Trim(value1) & Trim(value2)
    End If
  End Function

  ''' <summary>
  ''' Draws an A4 cash note. It has company rows, a logo, a customer block on the left, order
  ''' details on the right, a yellow column header and the order info. Positions are fixed offsets
  ''' from the page's printable area.
  ''' </summary>
  Private Shared Sub OrderInfoA4_PrintPage(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
    Dim setup As New Setup
    Dim setupPrint As New SetupPrinting
    Dim o As Order = mOrders.Item(sender)

    Dim fontText As New Drawing.Font("Arial", 10, Drawing.FontStyle.Regular)
    Dim fontTextBold As New Drawing.Font("Arial", 10, Drawing.FontStyle.Bold)
    Dim myLogo As Image
    myLogo = setup.Logo

    Dim formatStringCenter As New StringFormat
    formatStringCenter.Alignment = StringAlignment.Center
    formatStringCenter.FormatFlags = StringFormatFlags.NoWrap

    Dim formatStringRight As New StringFormat
    formatStringRight.Alignment = StringAlignment.Far
    formatStringRight.FormatFlags = 0

    Dim fontHeader As New Drawing.Font("Arial", 12, Drawing.FontStyle.Bold)
    Dim fontHead As New Drawing.Font("Arial", 8, Drawing.FontStyle.Regular)

    Dim currentY As Integer = 0

    Dim headerHeight As Integer = 80
    ' The bottom of the printable area is used as the base for the company footer when there is a
    ' logo.
    Dim currentFooterY As Single = e.PageSettings.PrintableArea.Height
    Dim pageWidth As Single = e.PageSettings.PrintableArea.Width

    Dim rows As New List(Of String)

    rows.Add(setup.Name)

    ' An empty zip and city become " ", which DivideByComma trims away. The address then stands
    ' alone, and the row is dropped when everything is empty.
    Dim line As String = DivideByComma(setup.MailingAddress, setup.MailingZip & " " & setup.MailingCity)
    If line <> String.Empty Then rows.Add(line)

    line = DivideByComma(setup.VisitingAddress, setup.VisitingZip & " " & setup.VisitingCity)
    If line <> String.Empty Then rows.Add(line)

    line = String.Empty
    If setup.Telephone <> String.Empty Then
      line = "Tlf: " & setup.Telephone
    End If
    If setup.Telefax <> String.Empty Then
      If line <> String.Empty Then
        line &= ", "
      End If
      line &= "Faks: " & setup.Telefax
    End If
    If line <> String.Empty Then rows.Add(line)

    ' The A4 layout omits the org. number row when it is empty, while the narrow receipt always
    ' prints it.
    If setup.CompanyNo <> String.Empty Then
      rows.Add("Org.Nr: " & setup.CompanyNo)
    End If

    If Not myLogo Is Nothing Then
      Dim headerWith As Integer = CInt((headerHeight * myLogo.Width) / myLogo.Height)
      If headerWith > 280 Then
        headerWith = 260
        headerHeight = CInt((headerWith * myLogo.Height) / myLogo.Width)
      End If
      e.Graphics.DrawImage(myLogo, New Drawing.RectangleF(0, 30, headerWith, headerHeight))

      ' With a logo, the company rows are stacked upward from the page bottom. Row i sits (Count -
      ' i) line heights up, so with 4 rows, 16-unit lines and a bottom of 1100, rows 3..1 land at
      ' 1084, 1068 and 1052. The bold name row then lands at 1036.
      For i As Integer = rows.Count - 1 To 1 Step -1
        e.Graphics.DrawString(rows(i), fontText, Brushes.Black, 0, currentFooterY - ((rows.Count - i) * fontText.Height))
      Next
      e.Graphics.DrawString(rows(0), fontTextBold, Brushes.Black, 0, currentFooterY - (rows.Count * fontText.Height))
    Else
      ' Without a logo, the company rows go at the top left instead, with the name in bold first.
      e.Graphics.DrawString(rows(0), fontTextBold, Brushes.Black, 0, 10)
      For i As Integer = 1 To rows.Count - 1
        e.Graphics.DrawString(rows(i), fontText, Brushes.Black, 0, 10 + (fontText.Height * (i)))
      Next
    End If

    currentY = 100
    ' The customer block starts at 100, or below the scaled logo plus 40 when the image's own
    ' height plus 30 exceeds 100. For example, a scaled height of 80 gives 120.
    If Not myLogo Is Nothing AndAlso (myLogo.Height + 30) > 100 Then
      currentY = headerHeight + 40
    End If

    ' kunde info
    e.Graphics.DrawString(o.Customer.Name, fontTextBold, Brushes.Black, 20, currentY)
    currentY += fontTextBold.Height
    e.Graphics.DrawString(o.Customer.MailingAddress, fontText, Brushes.Black, 20, currentY)
    currentY += fontText.Height
    e.Graphics.DrawString(o.Customer.MailingZip & " " & o.Customer.MailingCity, fontText, Brushes.Black, 20, currentY)
    currentY += fontText.Height

    ' ordre info
    Dim rightSide As Integer = 60
    ' rightSide is the running y of the right-hand column. It starts at 60 on its own, independent
    ' of currentY, and 200 units in from the right edge.
    e.Graphics.DrawString("Kontantnota " & o.ID, fontTextBold, Brushes.Black, pageWidth - 200, rightSide)
    rightSide += fontTextBold.Height
    e.Graphics.DrawString("Dato:", fontText, Brushes.Black, pageWidth - 200, rightSide)
    e.Graphics.DrawString(o.InvoiceDate.GetValueOrDefault(Now).ToShortDateString, fontText, Brushes.Black, New Drawing.RectangleF(pageWidth - 130, rightSide, 100, fontText.Height))
    rightSide += fontText.Height
    e.Graphics.DrawString("Klokke:", fontText, Brushes.Black, pageWidth - 200, rightSide)
    e.Graphics.DrawString(o.InvoiceDate.GetValueOrDefault(Now).ToShortTimeString, fontText, Brushes.Black, New Drawing.RectangleF(pageWidth - 130, rightSide, 100, fontText.Height))
    rightSide += fontText.Height

    e.Graphics.DrawString("Vår ref:", fontText, Brushes.Black, pageWidth - 200, rightSide)
    e.Graphics.DrawString(o.Employee.Name, fontText, Brushes.Black, New Drawing.RectangleF(pageWidth - 130, rightSide, 100, fontText.Height))
    rightSide += fontText.Height
    e.Graphics.DrawString("Deres ref:", fontText, Brushes.Black, pageWidth - 200, rightSide)
    e.Graphics.DrawString(o.YourRef, fontText, Brushes.Black, New Drawing.RectangleF(pageWidth - 130, rightSide, 100, fontText.Height))
    rightSide += fontText.Height
    e.Graphics.DrawString("Merket:", fontText, Brushes.Black, pageWidth - 200, rightSide)
    e.Graphics.DrawString(o.Reference, fontText, Brushes.Black, New Drawing.RectangleF(pageWidth - 130, rightSide, 100, fontText.Height))
    rightSide += fontText.Height
    ' A full-width rule closes the order details, and the yellow header band starts just below it.
    e.Graphics.DrawLine(Pens.Black, 0, rightSide, pageWidth, rightSide)
    rightSide += 1


    ' linjer
    e.Graphics.FillRectangle(Brushes.Yellow, 0, rightSide, pageWidth, fontText.Height)
    ' A yellow band one text line high sits behind these headers. The numeric headers are
    ' right-aligned in 100-wide boxes ending 300, 200, 100 and 0 units from the right edge.
    e.Graphics.DrawString("Varenr", fontText, Brushes.Black, 0, rightSide)
    e.Graphics.DrawString("Beskrivelse", fontText, Brushes.Black, 100, rightSide)
    e.Graphics.DrawString("Antall", fontText, Brushes.Black, New Drawing.Rectangle(pageWidth - 400, rightSide, 100, fontText.Height), formatStringRight)
    e.Graphics.DrawString("Pris", fontText, Brushes.Black, New Drawing.Rectangle(pageWidth - 300, rightSide, 100, fontText.Height), formatStringRight)
    e.Graphics.DrawString("Rabatt", fontText, Brushes.Black, New Drawing.Rectangle(pageWidth - 200, rightSide, 100, fontText.Height), formatStringRight)
    e.Graphics.DrawString("Beløp", fontText, Brushes.Black, New Drawing.Rectangle(pageWidth - 100, rightSide, 100, fontText.Height), formatStringRight)
    rightSide += fontText.Height
    e.Graphics.DrawLine(Pens.Black, 0, rightSide, pageWidth, rightSide)
    rightSide += 5

    If o.Info <> String.Empty Then
      ' The info is wrapped to the page width less 250 and indented 50 units below the header
      ' rule.
      Dim size As SizeF = e.Graphics.MeasureString(o.Info, fontText, pageWidth - 250)
      e.Graphics.DrawString(o.Info, fontText, Brushes.Black, New Drawing.RectangleF(New PointF(50, rightSide), size))
      rightSide = CInt(rightSide + size.Height)
      rightSide += 5
    End If

  End Sub

End Class
