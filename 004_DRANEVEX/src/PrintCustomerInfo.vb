' Prints a customer's notes, either through the Windows print pipeline or directly to an OPOS
' receipt printer. The constructor picks the cash printer from Setup and prepares the fonts. It
' also decides once, from the printable width, whether the page gets the A4 layout or the receipt
' layout. OnPrintPage sends the page to PrintA4 or PrintReceipt, and both draw from the top down
' while moving a running vertical position. PrintOPOS is shared and does not use the document: it
' builds one escape-coded string and sends it to a PosPrinter.
Imports System.ComponentModel
Imports Microsoft.PointOfService

Public Class PrintCustomerInfo
    Inherits Printing.PrintDocument

    Dim mSmlFont As Font
    Dim mStdFont As Font
    Dim mBldFont As Font
    Dim mLrgFont As Font
    Dim mCenter As StringFormat
    Dim mRight As StringFormat
    Dim mSetup As Setup
    Dim mCulture As Globalization.CultureInfo

    Dim mCustomer As Customer
    ''' <summary>
    ''' Set only in the constructor, so changing printer settings after construction does not switch
    ''' the layout.
    ''' </summary>
    Dim mA4 As Boolean

    Public Sub New(ByVal customer As Customer)

        If mSetup Is Nothing Then mSetup = New Setup
        ' This parses as (CashPrinter = String.Empty) = False, so the default printer is replaced
        ' only when a cash printer name is configured.
        If mSetup.CashPrinter = String.Empty = False Then
            Me.PrinterSettings.PrinterName = mSetup.CashPrinter
        End If
        ' Checked after the name is assigned, so an unknown cash printer name makes construction
        ' fail with a WarningException instead of failing at print time.
        If Me.PrinterSettings.IsValid = False Then
            Throw New WarningException("Ugyldig skriver:" & Me.PrinterSettings.PrinterName)
        End If
        mSmlFont = PrintOrderDocument.GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)
        mStdFont = New Font("Calibri", 11, FontStyle.Regular)
        ' When the Calibri family is missing, GDI+ substitutes another font and Name no longer
        ' reads "Calibri". The check detects that and falls back to a slightly smaller Arial.
        If mStdFont.Name = "Calibri" = False Then
            mStdFont = New Font("Arial", 10, FontStyle.Regular)
        End If
        mBldFont = New Font("Calibri", 11, FontStyle.Bold)
        If mBldFont.Name = "Calibri" = False Then
            mBldFont = New Font("Arial", 10, FontStyle.Bold)
        End If
        mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
        If mLrgFont.Name = "Calibri" = False Then
            mLrgFont = New Font("Arial", 15, FontStyle.Regular)
        End If
        mCenter = New StringFormat
        mCenter.Alignment = StringAlignment.Center
        mCenter.FormatFlags = StringFormatFlags.NoWrap
        mRight = New StringFormat
        mRight.Alignment = StringAlignment.Far
        mRight.FormatFlags = 0
        mCulture = Globalization.CultureInfo.GetCultureInfo(1044)

        mCustomer = customer

        ' PrintableArea is measured in hundredths of an inch, so only paper wider than 5 inches
        ' gets the A4 layout with 40-unit margins. For example, a printable width of 283 selects
        ' the receipt layout.
        If Me.DefaultPageSettings.PrintableArea.Width > 500 Then
            mA4 = True
            Me.DefaultPageSettings.Margins = New Printing.Margins(40, 40, 40, 40)
            Me.OriginAtMargins = True ' Default is origin at printable area, this change the origin to Margins, so we can use negative values for printing outside margins.
        End If
    End Sub

    ''' <summary>
    ''' HasMorePages is never set, so every print job produces exactly one page.
    ''' </summary>
    Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        MyBase.OnPrintPage(e)

        ' Print preview draws from the paper corner, while a printer draws from its printable
        ' area. Shifting by the hard margins makes the preview match the printed output.
        If Me.PrintController.IsPreview = True Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If
        If mA4 Then
            PrintA4(e)
        Else
            PrintReceipt(e)
        End If
    End Sub

    Private Sub PrintReceipt(ByVal e As Printing.PrintPageEventArgs)
        ' Definer
        Dim logo As Image
        logo = mSetup.Logo

        Dim centerBound As New StringFormat
        centerBound.Alignment = StringAlignment.Center
        centerBound.FormatFlags = StringFormatFlags.NoWrap
        Dim rightBound As New StringFormat
        rightBound.Alignment = StringAlignment.Far
        rightBound.FormatFlags = 0
        Dim limitBound As New StringFormat
        limitBound.Trimming = StringTrimming.EllipsisCharacter

        Dim fontSmall As New Font("Arial", 10)
        Dim fontMedium As New Font("Arial", 15)

        ' Receipt coordinates use the printer Graphics' default unit of hundredths of an inch, so
        ' maxX = 280 is the drawing width of the receipt.
        Dim curTop As Integer = 0
        Dim minX As Integer = 0
        Dim maxX As Integer = 280
        Dim LogoHeight As Integer = 80
        Dim LogoWidth As Integer

        Dim printableHeight As Integer = e.PageSettings.PrintableArea.Height

        ' Print logo
        If logo IsNot Nothing Then
            ' The logo is scaled to a height of 80 while keeping its aspect ratio. For example, a
            ' 400×200 image gets width 80*400/200 = 160. For a 1000×100 image the width 800
            ' exceeds 280, so the width becomes 260 and the height 260*100/1000 = 26.
            LogoWidth = LogoHeight * logo.Width / logo.Height
            If LogoWidth > 280 Then
                LogoWidth = 260
                LogoHeight = LogoWidth * logo.Height / logo.Width
            End If
            ' Centers the logo in the 0..280 band. For a width of 160: 280/2 - 160/2 + 0 = 60.
            Dim fromLeft As Integer = (maxX - minX) / 2 - (LogoWidth / 2) + minX
            e.Graphics.DrawImage(logo, New RectangleF(fromLeft, curTop, LogoWidth, LogoHeight))
            curTop += LogoHeight
        End If

        e.Graphics.DrawString(mSetup.Name, fontSmall, Brushes.Black, New RectangleF(minX, curTop, maxX, fontSmall.Height), centerBound)
        curTop += fontSmall.Height
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fontSmall, Brushes.Black, New RectangleF(minX, curTop, maxX, fontSmall.Height), centerBound)
        curTop += fontSmall.Height
        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, fontSmall, Brushes.Black, New RectangleF(minX, curTop, maxX, fontSmall.Height), centerBound)
        curTop += fontSmall.Height
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, fontSmall, Brushes.Black, New RectangleF(minX, curTop, maxX, fontSmall.Height), centerBound)
        curTop += fontSmall.Height

        e.Graphics.DrawLine(Pens.Black, minX, curTop, maxX, curTop)
        curTop += 1
        ' The date is the only left-aligned line in the header, drawn at x = 0 without a bounding
        ' rectangle.
        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), fontSmall, Brushes.Black, 0, curTop)
        curTop += fontSmall.Height + 5

        e.Graphics.DrawString("Notater på kunde", fontMedium, Brushes.Black, New RectangleF(minX, curTop, maxX, fontMedium.GetHeight(e.Graphics)), centerBound)
        ' GetHeight returns a Single, so adding it to the Integer curTop rounds to a whole unit.
        curTop += fontMedium.GetHeight(e.Graphics)
        curTop += 5
        ' The rectangle uses the medium font's height, but the position then advances only by the
        ' small font's height plus 3.
        e.Graphics.DrawString(mCustomer.CustomerNo & " " & mCustomer.Name, fontSmall, Brushes.Black, New RectangleF(minX, curTop, maxX, fontMedium.GetHeight(e.Graphics)), centerBound)
        curTop += fontSmall.GetHeight(e.Graphics) + 3
        e.Graphics.DrawLine(Pens.Black, minX, curTop, maxX, curTop)
        curTop += 5
        ' The notes are measured with maxX as the wrap width and then centered. For example, notes
        ' measuring 200 wide start at x = (280 - 200)/2 = 40.
        Dim nSize As SizeF = e.Graphics.MeasureString(mCustomer.Notes, mStdFont, maxX)
        e.Graphics.DrawString(mCustomer.Notes, mStdFont, Brushes.Black, New RectangleF(New Point((maxX - nSize.Width) / 2, curTop), nSize))
    End Sub

    Private Sub PrintA4(ByVal e As Printing.PrintPageEventArgs) 'A4 
        ' Print bank info at receipt bottom
        Dim curBottom As Single
        ' The company footer is drawn before the header. Its returned position is kept in
        ' curBottom.
        curBottom = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, mCulture)
        If e.MarginBounds.Bottom < curBottom Then curBottom = e.MarginBounds.Height ' Hvis ikke der er plads til bankinfo på bagsiden, skal den på første side!

        Dim curTop As Single = 10
        If mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, mLrgFont, Brushes.Black, 0, curTop)
        Else
            Dim logoheight = 80
            Dim logowidth As Integer
            ' This uses the same proportional scaling as the receipt logo, capped at 260 wide.
            ' Because the logo is drawn at x = 0, the title and date at x = 400 share the top band
            ' with it.
            logowidth = logoheight * mSetup.Logo.Width / mSetup.Logo.Height
            If logowidth > 260 Then
                logowidth = 260
                logoheight = logowidth * mSetup.Logo.Height / mSetup.Logo.Width
            End If
            Dim curleft As Integer = 0
            e.Graphics.DrawImage(mSetup.Logo, New RectangleF(curleft, curTop, logowidth, logoheight))

        End If

        e.Graphics.DrawString("Notater på kunde", mLrgFont, Brushes.Black, 400, curTop)
        curTop += mLrgFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(Now.ToLongDateString(), mStdFont, Brushes.Black, 400, curTop)

        ' Resets to a fixed position so the customer number ends at y = 120 whatever the logo
        ' size. The logo starts at 10 and is at most 80 high, so it ends by 90.
        curTop = 120 - mStdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mCustomer.CustomerNo, mStdFont, Brushes.Black, 19, curTop)
        curTop += mStdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mCustomer.Name, mStdFont, Brushes.Black, 19, curTop)
        curTop += mStdFont.GetHeight(e.Graphics)

        curTop += 10
        e.Graphics.DrawLine(Pens.Black, 0, curTop, e.MarginBounds.Width, curTop)

        Dim textSize As SizeF

        ' The wrap width is the full margin width. OriginAtMargins puts x = 0 at the left margin,
        ' so the notes are centered between the margins.
        textSize = e.Graphics.MeasureString(mCustomer.Notes, mStdFont, e.MarginBounds.Width)
        e.Graphics.DrawString(mCustomer.Notes, mStdFont, Brushes.Black, New RectangleF(New Point((e.MarginBounds.Width - textSize.Width) / 2, curTop), textSize))
    End Sub
    ''' <summary>
    ''' Uses RecLineChars for the rule width, so the dashed line spans exactly one receipt line on
    ''' any printer model.
    ''' </summary>
    Public Shared Sub PrintOPOS(p As PosPrinter, c As Customer)

        Dim charCount As Integer = p.RecLineChars
        Dim oprint As New System.Text.StringBuilder

        oprint.Append(OposPrinter.PrintTopLogo)
        oprint.AppendLine()
        oprint.AppendLine(OposPrinter.SizeHigh & OposPrinter.AlignC & "Notater på kunde")
        oprint.AppendLine(OposPrinter.SizeNormal)
        oprint.AppendLine(OposPrinter.AlignC & Now.ToString("g"))
        oprint.AppendLine()
        oprint.AppendLine(OposPrinter.AlignC & c.CustomerNo & " " & c.Name)
        oprint.AppendLine(StrDup(charCount, "-"))
        ' Resets the formatting before the notes, so the notes print in the printer's default
        ' style; any line breaks in the notes pass through unchanged.
        oprint.Append(OposPrinter.Reset)
        oprint.AppendLine(c.Notes)
        oprint.Append(OposPrinter.FeedCut)

        ' The whole receipt, including the final feed and cut, goes out in one PrintNormal call to
        ' the receipt station.
        p.PrintNormal(PrinterStation.Receipt, oprint.ToString)

    End Sub

End Class
