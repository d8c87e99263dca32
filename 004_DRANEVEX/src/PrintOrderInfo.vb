' Prints an order information slip with company details, date and order number, customer, seller,
' reference and the order's info text. Print chooses the output path: with no printer name or the
' shared cash printer, and an active OPOS printer, the slip is built as one text block and sent to
' the receipt station. Otherwise a PrintDocument is created and, by printable width, a narrow
' receipt layout or a full-page layout is drawn in its PrintPage handler. The handlers are Shared
' and receive only the document as sender, so the shared mOrders table maps each document to its
' order for the length of the Print call.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports Microsoft.PointOfService

Public Class PrintOrderInfo
    ''' <summary>
    ''' Keyed by PrintDocument, with the Order as value; an entry lives only from the Add before
    ''' Doc.Print until the Remove after it.
    ''' </summary>
    Private Shared mOrders As New Hashtable()

    Public Sub New()
    End Sub

    Public Shared Sub Print(Order As Order, Printer As String)
        ' A blank printer name also counts as the cash printer, so the default with an active OPOS
        ' printer goes to the receipt printer.
        If (String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer) AndAlso OposPrinter.IsActive Then
            OrderInfo_OPOS(OposPrinter.Printer, Order)
        Else
            Dim Doc As New Printing.PrintDocument()
            ' Registered before Print so the PrintPage handler can look up the order from its
            ' sender.
            mOrders.Add(Doc, Order)
            Doc.DocumentName = "GaldeRel ordreinfo"
            ' With an empty name the PrintDocument keeps the system default printer.
            If Printer <> String.Empty Then
                Doc.PrinterSettings.PrinterName = Printer
            End If
            If Not Doc.PrinterSettings.IsValid Then
                Throw New WarningException("Ugyldig skriver")
            End If
            ' PrintableArea is in hundredths of an inch, so anything under 5 inches wide gets the
            ' narrow receipt layout and wider paper gets the full-page layout.
            If Doc.DefaultPageSettings.PrintableArea.Width < 500 Then
                AddHandler Doc.PrintPage, AddressOf OrderInfo_PrintPage
            Else
                AddHandler Doc.PrintPage, AddressOf OrderInfoA4_PrintPage
            End If
            ' PrintDocument.Print raises the PrintPage events before it returns, so the order can
            ' be removed right afterwards; neither handler sets HasMorePages, so one page is
            ' printed.
            Doc.Print()
            mOrders.Remove(Doc)
        End If
    End Sub

    Private Shared Sub OrderInfo_PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim CompanySetup As New Setup()
        Dim PrintSetup As New SetupPrinting()
        Dim CurrentOrder As Order = CType(mOrders(sender), Order)
        Dim NormalFont As New Font("Arial", 10, FontStyle.Regular)
        Dim Logo As Image = CompanySetup.Logo
        Dim CenterFormat As New StringFormat()
        CenterFormat.Alignment = StringAlignment.Center
        CenterFormat.FormatFlags = StringFormatFlags.NoWrap
        Dim RightFormat As New StringFormat()
        RightFormat.Alignment = StringAlignment.Far
        RightFormat.FormatFlags = 0
        Dim Top As Integer = 0
        Dim PageLeft As Integer = 0
        ' A fixed 280-unit column, at hundredths of an inch, is used whatever the paper's real
        ' width.
        Dim PageWidth As Integer = 280
        Dim LogoHeight As Integer = 80
        Dim Line As String

        If Logo IsNot Nothing Then
            ' Logo is scaled to 80 units high with its aspect kept; a 400 x 100 image gives width
            ' 320, which is over 280, so the width becomes 260 and the height 65.
            Dim LogoWidth As Integer = CInt(LogoHeight * Logo.Width / Logo.Height)
            If LogoWidth > 280 Then
                LogoWidth = 260
                LogoHeight = CInt(LogoWidth * Logo.Height / Logo.Width)
            End If
            ' Centres the logo in the column; for width 260, (280 - 0) / 2 - 130 + 0 = 10.
            Dim LogoLeft As Integer = CInt((PageWidth - PageLeft) / 2 - LogoWidth / 2 + PageLeft)
            e.Graphics.DrawImage(Logo, New RectangleF(LogoLeft, Top, LogoWidth, LogoHeight))
            Top += LogoHeight
        End If

        e.Graphics.DrawString(CompanySetup.Name, NormalFont, Brushes.Black, New RectangleF(PageLeft, Top, PageWidth, NormalFont.Height), CenterFormat)
        Top += NormalFont.Height
        If CompanySetup.Name2 <> String.Empty Then
            e.Graphics.DrawString(CompanySetup.Name2, NormalFont, Brushes.Black, New RectangleF(PageLeft, Top, PageWidth, NormalFont.Height), CenterFormat)
            Top += NormalFont.Height
        End If
        e.Graphics.DrawString(CompanySetup.MailingAddress & ", " & CompanySetup.MailingZip & " " & CompanySetup.MailingCity, NormalFont, Brushes.Black, New RectangleF(PageLeft, Top, PageWidth, NormalFont.Height), CenterFormat)
        Top += NormalFont.Height
        ' Phone and fax share one line, with either part left out when empty, and the line is
        ' skipped when both are empty.
        Line = String.Empty
        If CompanySetup.Telephone <> String.Empty Then
            Line = "Tlf: " & CompanySetup.Telephone
        End If
        If CompanySetup.Telefax <> String.Empty Then
            If Line <> String.Empty Then
                Line = Line & " Faks: " & CompanySetup.Telefax
            Else
                Line = "Faks: " & CompanySetup.Telefax
            End If
        End If
        If Line <> String.Empty Then
            e.Graphics.DrawString(Line, NormalFont, Brushes.Black, New RectangleF(PageLeft, Top, PageWidth, NormalFont.Height), CenterFormat)
            Top += NormalFont.Height
        End If
        e.Graphics.DrawString("Org.nr: " & CompanySetup.CompanyNo, NormalFont, Brushes.Black, New RectangleF(PageLeft, Top, PageWidth, NormalFont.Height), CenterFormat)
        Top += NormalFont.Height
        e.Graphics.DrawLine(Pens.Black, PageLeft, Top, PageWidth, Top)
        Top += 1

        e.Graphics.DrawString("Dato: " & CurrentOrder.InvoiceDate.GetValueOrDefault(Now).ToString("dd.MM.yy kl. HH.mm"), NormalFont, Brushes.Black, 0, Top)
        ' Drawn right-aligned in the box from x 150 to 280, so the order number ends at the
        ' column's right edge on the same line as the date.
        e.Graphics.DrawString("O.nr: " & CurrentOrder.ID, NormalFont, Brushes.Black, New RectangleF(150, Top, 130, NormalFont.Height), RightFormat)
        Top += NormalFont.Height
        e.Graphics.DrawString("Kunde:", NormalFont, Brushes.Black, 0, Top)
        e.Graphics.DrawString(CurrentOrder.Customer.Name, NormalFont, Brushes.Black, 50, Top)
        Top += NormalFont.Height
        ' Customer address and phone lines are printed only when the printing setup asks for them,
        ' each skipped when its fields are empty.
        If PrintSetup.AddressOnReceipt Then
            If CurrentOrder.Customer.MailingAddress <> String.Empty Then
                e.Graphics.DrawString(CurrentOrder.Customer.MailingAddress, NormalFont, Brushes.Black, 50, Top)
                Top += NormalFont.Height
            End If
            If CurrentOrder.Customer.MailingZip <> String.Empty OrElse CurrentOrder.Customer.MailingCity <> String.Empty Then
                e.Graphics.DrawString(CurrentOrder.Customer.MailingZip & " " & CurrentOrder.Customer.MailingCity, NormalFont, Brushes.Black, 50, Top)
                Top += NormalFont.Height
            End If
            If CurrentOrder.Customer.Telephone <> String.Empty OrElse CurrentOrder.Customer.Phone <> String.Empty Then
                e.Graphics.DrawString("Tlf: " & DivideByComma(CurrentOrder.Customer.Telephone, CurrentOrder.Customer.Phone), NormalFont, Brushes.Black, 50, Top)
                Top += NormalFont.Height
            End If
        End If
        e.Graphics.DrawString("Selger:", NormalFont, Brushes.Black, 0, Top)
        e.Graphics.DrawString(CurrentOrder.Employee.Name, NormalFont, Brushes.Black, 50, Top)
        Top += NormalFont.Height
        If CurrentOrder.Reference <> String.Empty Then
            e.Graphics.DrawString("Merket:", NormalFont, Brushes.Black, 0, Top)
            e.Graphics.DrawString(CurrentOrder.Reference, NormalFont, Brushes.Black, 50, Top)
            Top += NormalFont.Height
        End If
        e.Graphics.DrawLine(Pens.Black, PageLeft, Top, PageWidth, Top)
        Top += 1
        If CurrentOrder.Info <> String.Empty Then
            ' The info text is measured with a 220-unit width so it wraps, drawn from x 30, and
            ' Top is moved down by its measured height plus a 5-unit gap before the closing rule.
            Dim InfoSize As SizeF = e.Graphics.MeasureString(CurrentOrder.Info, NormalFont, PageWidth - 60)
            e.Graphics.DrawString(CurrentOrder.Info, NormalFont, Brushes.Black, New RectangleF(New PointF(30, Top), InfoSize))
            Top = CInt(Top + InfoSize.Height)
            Top += 5
        End If
        e.Graphics.DrawLine(Pens.Black, PageLeft, Top, PageWidth, Top)
        Top += 1
    End Sub

    Private Shared Sub OrderInfo_OPOS(Printer As PosPrinter, CurrentOrder As Order)
        Dim CompanySetup As New Setup()
        Dim PrintSetup As New SetupPrinting()
        ' The receipt's characters per line sets the length of each dashed separator.
        Dim LineChars As Integer = Printer.RecLineChars
        Dim Text As New System.Text.StringBuilder()
        ' The OPOS text begins with the printer's top logo content; no company name or address
        ' lines are added after it, unlike the page layouts.
        Text.Append(OposPrinter.PrintTopLogo)
        Dim Line As String = String.Empty
        If CompanySetup.Telephone <> String.Empty Then
            Line = "Tlf: " & CompanySetup.Telephone
        End If
        If CompanySetup.Telefax <> String.Empty Then
            If Line <> String.Empty Then
                Line = Line & " Fax: " & CompanySetup.Telefax
            Else
                Line = "Fax: " & CompanySetup.Telefax
            End If
        End If
        If Line <> String.Empty Then
            ' Only the phone/fax line gets the AlignC prefix, and Reset is appended right after
            ' it.
            Text.AppendLine(OposPrinter.AlignC & Line)
        End If
        Text.AppendLine(OposPrinter.Reset)
        Text.AppendLine(StrDup(LineChars, "-"))
        ' MakeLine receives the date text, Nothing and the order-number text.
        Text.AppendLine(OposPrinter.MakeLine("Dato: " & CurrentOrder.InvoiceDate.GetValueOrDefault(Now).ToString("g"), Nothing, "O.nr: " & CurrentOrder.ID))
        Text.AppendLine("Kunde: " & CurrentOrder.Customer.Name)
        If PrintSetup.AddressOnReceipt Then
            If CurrentOrder.Customer.MailingAddress <> String.Empty Then
                Text.AppendLine(CurrentOrder.Customer.MailingAddress)
            End If
            If CurrentOrder.Customer.MailingZip <> String.Empty OrElse CurrentOrder.Customer.MailingCity <> String.Empty Then
                Text.AppendLine(CurrentOrder.Customer.MailingZip & " " & CurrentOrder.Customer.MailingCity)
            End If
            If CurrentOrder.Customer.Telephone <> String.Empty OrElse CurrentOrder.Customer.Phone <> String.Empty Then
                Text.AppendLine("Tlf: " & DivideByComma(CurrentOrder.Customer.Telephone, CurrentOrder.Customer.Phone))
            End If
        End If
        Text.AppendLine("Selger:" & CurrentOrder.Employee.Name)
        If CurrentOrder.Reference <> String.Empty Then
            Text.AppendLine("Merket: " & CurrentOrder.Reference)
        End If
        Text.AppendLine(StrDup(LineChars, "-"))
        If CurrentOrder.Info <> String.Empty Then
            Text.AppendLine(CurrentOrder.Info)
        End If
        Text.AppendLine(StrDup(LineChars, "-"))
        Text.Append(OposPrinter.FeedCut)
        ' The whole slip, ending with FeedCut, is sent to the receipt station in a single
        ' PrintNormal call.
        Printer.PrintNormal(PrinterStation.Receipt, Text.ToString())
    End Sub

    Private Shared Function DivideByComma(value1 As String, value2 As String) As String
        ' Blank checks use trimmed values: when both values are non-blank they are joined with ",
        ' " as given; otherwise the trimmed values are concatenated, giving the one present value
        ' or an empty string. For example, an empty address with zip and city both empty passes "
        ' " as the second value, which trims to "", so the caller skips the line.
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            Return value1 & ", " & value2
        Else
            Return Trim(value1) & Trim(value2)
        End If
    End Function

    Private Shared Sub OrderInfoA4_PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim CompanySetup As New Setup()
        Dim CurrentOrder As Order = CType(mOrders(sender), Order)
        Dim NormalFont As New Font("Arial", 10, FontStyle.Regular)
        Dim BoldFont As New Font("Arial", 10, FontStyle.Bold)
        Dim Logo As Image = CompanySetup.Logo
        Dim RightFormat As New StringFormat()
        RightFormat.Alignment = StringAlignment.Far
        RightFormat.FormatFlags = 0
        Dim Top As Integer = 0
        Dim LogoHeight As Integer = 80
        Dim PageHeight As Single = e.PageSettings.PrintableArea.Height
        Dim PageWidth As Single = e.PageSettings.PrintableArea.Width

        ' Company lines are collected first because their position depends on whether a logo is
        ' printed; the name is always entry 0.
        Dim CompanyLines As New List(Of String)
        CompanyLines.Add(CompanySetup.Name)
        Dim Line As String = DivideByComma(CompanySetup.MailingAddress, CompanySetup.MailingZip & " " & CompanySetup.MailingCity)
        If Line <> String.Empty Then
            CompanyLines.Add(Line)
        End If
        Line = DivideByComma(CompanySetup.VisitingAddress, CompanySetup.VisitingZip & " " & CompanySetup.VisitingCity)
        If Line <> String.Empty Then
            CompanyLines.Add(Line)
        End If
        Line = String.Empty
        If CompanySetup.Telephone <> String.Empty Then
            Line = "Tlf: " & CompanySetup.Telephone
        End If
        ' Unlike the receipt layouts, phone and fax are joined with ", ".
        If CompanySetup.Telefax <> String.Empty Then
            If Line <> String.Empty Then
                Line &= ", "
            End If
            Line = Line & "Faks: " & CompanySetup.Telefax
        End If
        If Line <> String.Empty Then
            CompanyLines.Add(Line)
        End If
        If CompanySetup.CompanyNo <> String.Empty Then
            CompanyLines.Add("Org.Nr: " & CompanySetup.CompanyNo)
        End If

        If Logo IsNot Nothing Then
            Dim LogoWidth As Integer = CInt(LogoHeight * Logo.Width / Logo.Height)
            If LogoWidth > 280 Then
                LogoWidth = 260
                LogoHeight = CInt(LogoWidth * Logo.Height / Logo.Width)
            End If
            ' With a logo, the logo sits at the top left from y 30 and the company lines move to
            ' the bottom of the printable area.
            e.Graphics.DrawImage(Logo, New RectangleF(0, 30, LogoWidth, LogoHeight))
            For Index As Integer = CompanyLines.Count - 1 To 1 Step -1
                e.Graphics.DrawString(CompanyLines(Index), NormalFont, Brushes.Black, 0, PageHeight - (CompanyLines.Count - Index) * NormalFont.Height)
            Next
            e.Graphics.DrawString(CompanyLines(0), BoldFont, Brushes.Black, 0, PageHeight - CompanyLines.Count * NormalFont.Height)
        Else
            e.Graphics.DrawString(CompanyLines(0), BoldFont, Brushes.Black, 0, 10)
            For Index As Integer = 1 To CompanyLines.Count - 1
                e.Graphics.DrawString(CompanyLines(Index), NormalFont, Brushes.Black, 0, 10 + NormalFont.Height * Index)
            Next
        End If

        ' The customer block starts at 100, or below the logo when the image is taller; the test
        ' uses the image's own height while the offset uses the scaled height, so a scaled height
        ' of 80 gives Top 120.
        Top = 100
        If Logo IsNot Nothing AndAlso Logo.Height + 30 > 100 Then
            Top = LogoHeight + 40
        End If
        e.Graphics.DrawString(CurrentOrder.Customer.Name, BoldFont, Brushes.Black, 20, Top)
        Top += BoldFont.Height
        e.Graphics.DrawString(CurrentOrder.Customer.MailingAddress, NormalFont, Brushes.Black, 20, Top)
        Top += NormalFont.Height
        e.Graphics.DrawString(CurrentOrder.Customer.MailingZip & " " & CurrentOrder.Customer.MailingCity, NormalFont, Brushes.Black, 20, Top)
        Top += NormalFont.Height

        ' The order details column on the right always starts at 60, independent of the customer
        ' block on the left, and the rule under it is drawn where this column ends.
        Top = 60
        ' Labels start 200 units from the right edge; values go in 100-unit boxes starting 130
        ' from the edge.
        e.Graphics.DrawString("Kontantnota " & CurrentOrder.ID, BoldFont, Brushes.Black, PageWidth - 200, Top)
        Top += BoldFont.Height
        e.Graphics.DrawString("Dato:", NormalFont, Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(CurrentOrder.InvoiceDate.GetValueOrDefault(Now).ToShortDateString(), NormalFont, Brushes.Black, New RectangleF(PageWidth - 130, Top, 100, NormalFont.Height))
        Top += NormalFont.Height
        e.Graphics.DrawString("Klokke:", NormalFont, Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(CurrentOrder.InvoiceDate.GetValueOrDefault(Now).ToShortTimeString(), NormalFont, Brushes.Black, New RectangleF(PageWidth - 130, Top, 100, NormalFont.Height))
        Top += NormalFont.Height
        e.Graphics.DrawString("Vår ref:", NormalFont, Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(CurrentOrder.Employee.Name, NormalFont, Brushes.Black, New RectangleF(PageWidth - 130, Top, 100, NormalFont.Height))
        Top += NormalFont.Height
        e.Graphics.DrawString("Deres ref:", NormalFont, Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(CurrentOrder.YourRef, NormalFont, Brushes.Black, New RectangleF(PageWidth - 130, Top, 100, NormalFont.Height))
        Top += NormalFont.Height
        e.Graphics.DrawString("Merket:", NormalFont, Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(CurrentOrder.Reference, NormalFont, Brushes.Black, New RectangleF(PageWidth - 130, Top, 100, NormalFont.Height))
        Top += NormalFont.Height
        e.Graphics.DrawLine(Pens.Black, 0, Top, PageWidth, Top)
        Top += 1

        ' A yellow band carries column captions, with the four numeric captions right-aligned in
        ' 100-unit boxes ending at the right edge.
        e.Graphics.FillRectangle(Brushes.Yellow, 0, Top, PageWidth, NormalFont.Height)
        e.Graphics.DrawString("Varenr", NormalFont, Brushes.Black, 0, Top)
        e.Graphics.DrawString("Beskrivelse", NormalFont, Brushes.Black, 100, Top)
        e.Graphics.DrawString("Antall", NormalFont, Brushes.Black, New Rectangle(CInt(PageWidth - 400), Top, 100, NormalFont.Height), RightFormat)
        e.Graphics.DrawString("Pris", NormalFont, Brushes.Black, New Rectangle(CInt(PageWidth - 300), Top, 100, NormalFont.Height), RightFormat)
        e.Graphics.DrawString("Rabatt", NormalFont, Brushes.Black, New Rectangle(CInt(PageWidth - 200), Top, 100, NormalFont.Height), RightFormat)
        e.Graphics.DrawString("Beløp", NormalFont, Brushes.Black, New Rectangle(CInt(PageWidth - 100), Top, 100, NormalFont.Height), RightFormat)
        Top += NormalFont.Height
        e.Graphics.DrawLine(Pens.Black, 0, Top, PageWidth, Top)
        Top += 5

        If CurrentOrder.Info <> String.Empty Then
            ' The info text is wrapped to the page width less 250, drawn from x 50, and Top is
            ' moved below it.
            Dim InfoSize As SizeF = e.Graphics.MeasureString(CurrentOrder.Info, NormalFont, CInt(PageWidth - 250))
            e.Graphics.DrawString(CurrentOrder.Info, NormalFont, Brushes.Black, New RectangleF(New PointF(50, Top), InfoSize))
            Top = CInt(Top + InfoSize.Height)
            Top += 5
        End If
    End Sub
End Class
