' Prints a single customer label or card on a chosen or default printer, with one page layout for
' each supported CustomerLabelType. Print stores the customer and extra text in shared fields,
' attaches one PrintPage handler and calls PrintDocument.Print, which raises that handler to draw
' the page. The handlers read those shared fields instead of parameters, so they always see the
' values stored by the most recent Print call. The two card layouts that need a background image
' load it from the Images table on first use and keep it in a shared field for later calls. Each
' barcode handler repeats the same printer-resolution test to choose between a pixel-scaled path
' and an unscaled path.
Imports PELLANOR, System.Drawing, System.Drawing.Printing, System.ComponentModel

Public Class PrintCustomerLabel

    Private Shared mCustomer As Customer
    Private Shared mExtraInfo As String
    ''' <summary>
    ''' Background images are cached across calls. They stay Nothing until a query returns a
    ''' non-null image, so a missing row is queried again on the next Print.
    ''' </summary>
    Private Shared mEmployeeImage As Drawing.Image
    Private Shared mSeasonImage As Drawing.Image

    ''' <summary>
    ''' An unknown LabelType returns before anything is printed. An invalid printer throws
    ''' WarningException before any handler is attached or any image query runs.
    ''' </summary>
    Public Shared Sub Print(LabelType As CustomerLabelType, Customer As Customer, Printer As String, ExtraInfo As String)

        mCustomer = Customer
        mExtraInfo = ExtraInfo
        Dim PD As New Drawing.Printing.PrintDocument

        ' An empty Printer leaves PrinterSettings on the system default printer.
        If Printer <> String.Empty Then
            PD.PrinterSettings.PrinterName = Printer
        End If

        ' IsValid is false when the named printer is not installed, so the job stops here.
        If Not PD.PrinterSettings.IsValid Then
            Throw New WarningException("Ugyldig skriver")
        End If

        PD.DocumentName = "Kundeetikett"

        Select Case LabelType
            Case CustomerLabelType.PlasticCard
                AddHandler PD.PrintPage, AddressOf PlasticCard_PrintPage
            Case CustomerLabelType.PlasticCard2
                AddHandler PD.PrintPage, AddressOf PlasticCard2_PrintPage
            Case CustomerLabelType.SetCustomerAndSaveToOrderTemplate
                AddHandler PD.PrintPage, AddressOf SetCustomerAndSaveToOrderTemplate_PrintPage
            Case CustomerLabelType.NumberNameBarcode
                AddHandler PD.PrintPage, AddressOf NumberNameBarcode_PrintPage
            Case CustomerLabelType.Barcode
                AddHandler PD.PrintPage, AddressOf Barcode_PrintPage
            Case CustomerLabelType.AddressLabel
                AddHandler PD.PrintPage, AddressOf AddressLabel_PrintPage
            Case CustomerLabelType.EmployeeCard
                ' Image type 1 supplies the employee card background. The query runs only while
                ' the cached image is still Nothing.
                If mEmployeeImage Is Nothing Then
                    'Hent bildet ned fra sql serveren
                    Using Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
                        Dim cmd As SqlClient.SqlCommand = Con.CreateCommand
                        cmd.Parameters.AddWithValue("ImageTypeId", 1)
                        cmd.CommandText = "Select [Image] from Images where ImageTypeId=@ImageTypeId"
                        Con.Open()
                        ' ExecuteScalar gives Nothing when no row matches and DBNull when the
                        ' column is null. Either case leaves the cache empty, and the card then
                        ' prints without a background.
                        Dim bi As Object = cmd.ExecuteScalar
                        If bi IsNot Nothing AndAlso Not IsDBNull(bi) Then
                            ' The MemoryStream is not disposed because GDI+ keeps reading from the
                            ' source stream for the lifetime of an image created by FromStream.
                            mEmployeeImage = Drawing.Image.FromStream(New System.IO.MemoryStream(CType(bi, Byte())), True)
                        End If
                        Con.Close()
                    End Using
                End If
                AddHandler PD.PrintPage, AddressOf EmployeeCard_PrintPage
            Case CustomerLabelType.SeasonCard
                ' Same lookup as for the employee card, using image type 2 for the season card
                ' background.
                If mSeasonImage Is Nothing Then
                    'Hent bildet ned fra sql serveren
                    Using Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
                        Dim cmd As SqlClient.SqlCommand = Con.CreateCommand
                        cmd.Parameters.AddWithValue("ImageTypeId", 2)
                        cmd.CommandText = "Select [Image] from Images where ImageTypeId=@ImageTypeId"
                        Con.Open()
                        Dim bi As Object = cmd.ExecuteScalar
                        If bi IsNot Nothing AndAlso Not IsDBNull(bi) Then
                            mSeasonImage = Drawing.Image.FromStream(New System.IO.MemoryStream(CType(bi, Byte())), True)
                        End If
                        Con.Close()
                    End Using
                End If
                AddHandler PD.PrintPage, AddressOf SeasonCard_PrintPage
            Case Else
                Exit Sub
        End Select

        ' Print raises PrintPage for the attached handler. No handler sets HasMorePages, so each
        ' job is one page.
        PD.Print()


    End Sub

    ''' <summary>
    ''' Draws only a barcode of "%K" followed by the customer number, placed so its bottom-right
    ''' corner sits at the point (314.96, 196.85) in page units.
    ''' </summary>
    Private Shared Sub PlasticCard_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Dim Scale As Integer

        ' The scaled path is taken only for a Custom printer resolution whose X value is not a
        ' multiple of 100. For example, a 203 dpi printer takes it with Scale = CInt(2.03) = 2,
        ' while a 300 dpi custom resolution or any standard resolution kind uses the unscaled
        ' path.
        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Scale = CInt(e.Graphics.DpiX / 100)

            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, Scale, False, False)
            ' Setting the bitmap resolution to the printer DPI makes DrawImage at a point render
            ' one bitmap pixel per printer dot instead of resizing the image.
            Barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            ' Offsets are multiplied by 100/Dpi and then by Scale. At 203 dpi with Scale 2 that
            ' factor is about 0.985, so the position lands close to the unscaled one.
            e.Graphics.DrawImage(Barcode, New PointF(100 / e.Graphics.DpiX * CInt(314.96062992125985 - Barcode.Width) * Scale, 100 / e.Graphics.DpiY * CInt(196.8503937007874 - Barcode.Height) * Scale))
        Else
            ' The unscaled path passes 1 as the third argument and draws the bitmap at its own
            ' resolution in page units.
            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, 1, False, False)
            e.Graphics.DrawImage(Barcode, CInt(314.96062992125985 - Barcode.Width), CInt(196.8503937007874 - Barcode.Height))
        End If

    End Sub
    ''' <summary>
    ''' Uses the same barcode and placement as PlasticCard_PrintPage, with number, name and
    ''' telephone printed right-aligned above it.
    ''' </summary>
    Private Shared Sub PlasticCard2_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Dim Font As New Drawing.Font("Arial", 12)
        Dim Format As New Drawing.StringFormat

        Format.Alignment = StringAlignment.Far
        ' Clearing FormatFlags lets long values wrap inside the 315-wide rectangles. Each
        ' rectangle is only one Font.Height tall, so any wrapped second line is clipped.
        Format.FormatFlags = CType(0, StringFormatFlags)

        ' Rows start at y = 5 and step down by Font.Height, the line spacing of the font in
        ' pixels.
        e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, New Rectangle(0, 5, 315, Font.Height), Format)
        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, New Rectangle(0, 5 + Font.Height, 315, Font.Height), Format)
        e.Graphics.DrawString(mCustomer.Telephone, Font, Brushes.Black, New Rectangle(0, 5 + Font.Height * 2, 315, Font.Height), Format)

        Dim Scale As Integer

        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Scale = CInt(e.Graphics.DpiX / 100)

            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, Scale, False, False)
            Barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(Barcode, New PointF(100 / e.Graphics.DpiX * CInt(314.96062992125985 - Barcode.Width) * Scale, 100 / e.Graphics.DpiY * CInt(196.8503937007874 - Barcode.Height) * Scale))
        Else
            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, 1, False, False)
            e.Graphics.DrawImage(Barcode, CInt(314.96062992125985 - Barcode.Width), CInt(196.8503937007874 - Barcode.Height))
        End If

    End Sub
    ''' <summary>
    ''' Prints number and name, then a barcode whose payload appends mExtraInfo to "%K" and the
    ''' customer number. This is the only layout that encodes the extra text passed to Print.
    ''' </summary>
    Private Shared Sub SetCustomerAndSaveToOrderTemplate_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Dim Font As New Drawing.Font("Arial", 12)
        e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, 5, 5)
        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, 5, 5 + Font.GetHeight(e.Graphics))

        Dim Scale As Integer

        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Scale = CInt(e.Graphics.DpiX / 100)

            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo & mExtraInfo, 40, Scale, False, False)
            Barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(Barcode, New PointF(100 / e.Graphics.DpiX * 5 * Scale, 100 / e.Graphics.DpiY * CInt(5 + Font.GetHeight(e.Graphics) * 2) * Scale))
        Else
            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo & mExtraInfo, 40, 1, False, False)
            ' The barcode starts below two text lines. With a line height of 18.4, this path puts
            ' it at 5 + 18 * 2 = 41, while the scaled path rounds once and uses CInt(5 + 36.8) =
            ' 42.
            e.Graphics.DrawImage(Barcode, 5, 5 + CInt(Font.GetHeight(e.Graphics)) * 2)
        End If

    End Sub

    ''' <summary>
    ''' Stacks number and name from y = 5, then draws the "%K" barcode, built with 30 instead of 40
    ''' as the second argument.
    ''' </summary>
    Private Shared Sub NumberNameBarcode_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Dim Font As New Drawing.Font("Arial", 12)
        Dim y As Integer = 5

        'Skriv ut informasjon om kunden

        e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, 5, y)
        ' y is an Integer, so each added Single line height is rounded. With 18.4 per line, y goes
        ' 5, 23, 41, and the barcode starts at 41.
        y += Font.GetHeight(e.Graphics)
        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, 5, y)
        y += Font.GetHeight(e.Graphics)

        Dim Scale As Integer

        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Scale = CInt(e.Graphics.DpiX / 100)

            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, Scale, False, False)
            Barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(Barcode, New PointF(100 / e.Graphics.DpiX * 5 * Scale, 100 / e.Graphics.DpiY * y * Scale))
        Else
            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, 1, False, False)
            e.Graphics.DrawImage(Barcode, 5, y)
        End If

    End Sub
    ''' <summary>
    ''' Draws only the "%K" barcode at (5, 5), using the same arguments as
    ''' NumberNameBarcode_PrintPage.
    ''' </summary>
    Private Shared Sub Barcode_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Dim Scale As Integer

        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Scale = CInt(e.Graphics.DpiX / 100)

            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, Scale, False, False)
            Barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(Barcode, New PointF(100 / e.Graphics.DpiX * 5 * Scale, 100 / e.Graphics.DpiY * 5 * Scale))
        Else
            Dim Barcode As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, 1, False, False)
            e.Graphics.DrawImage(Barcode, 5, 5)
        End If

    End Sub
    ''' <summary>
    ''' Prints an address block with no barcode: name, non-blank address lines, zip and city
    ''' separated by two spaces, then the country only when its ID is positive. Each printed line
    ''' advances y by one line height, so skipped lines leave no gap.
    ''' </summary>
    Private Shared Sub AddressLabel_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Dim Font As New Drawing.Font("Arial", 12)
        Dim x As Single = 5
        Dim y As Single = 5

        'Skriv ut informasjon om kunden
        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, x, y)
        y += Font.GetHeight(e.Graphics)

        ' Trim makes a whitespace-only address count as empty, so that line is skipped.
        If mCustomer.MailingAddress.Trim <> String.Empty Then
            e.Graphics.DrawString(mCustomer.MailingAddress, Font, Brushes.Black, x, y)
            y += Font.GetHeight(e.Graphics)
        End If

        If mCustomer.MailingAddress2.Trim <> String.Empty Then
            e.Graphics.DrawString(mCustomer.MailingAddress2, Font, Brushes.Black, x, y)
            y += Font.GetHeight(e.Graphics)
        End If

        e.Graphics.DrawString(mCustomer.MailingZip & "  " & mCustomer.MailingCity, Font, Brushes.Black, x, y)
        y += Font.GetHeight(e.Graphics)

        If mCustomer.MailingCountry.ID > 0 Then
            e.Graphics.DrawString(mCustomer.MailingCountry.Name, Font, Brushes.Black, x, y)
            y += Font.GetHeight(e.Graphics)
        End If

    End Sub
    ''' <summary>
    ''' Employee card layout: the background is stretched over the page, the name is centred
    ''' vertically at the left, and the customer number is drawn as a barcode near the bottom with
    ''' the number printed beneath it.
    ''' </summary>
    Private Shared Sub EmployeeCard_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        If mEmployeeImage IsNot Nothing Then
            ' The rectangle reaches one unit past each edge of VisibleClipBounds, so the stretched
            ' image covers the whole visible area.
            Dim Rect As New RectangleF(-1, -1, e.Graphics.VisibleClipBounds.Width + 2, e.Graphics.VisibleClipBounds.Height + 2)
            e.Graphics.DrawImage(mEmployeeImage, Rect)
        End If

        Dim Format As New StringFormat
        Format.Alignment = StringAlignment.Center
        Dim nameFont As New Font("Times New Roman", 20)
        Dim nameSize As Drawing.SizeF
        ' The name wraps at the page width divided by 1.8, which is CInt(175) = 175 units for a
        ' width of 315. The measured height then centres the block on half the page height.
        nameSize = e.Graphics.MeasureString(mCustomer.Name, nameFont, CInt(e.Graphics.VisibleClipBounds.Width / 1.8))

        ' The drawing rectangle is exactly the measured size starting at x = 7, so centre
        ' alignment only centres each wrapped line within the name block, not on the page.
        e.Graphics.DrawString(mCustomer.Name, nameFont, Brushes.Black, New RectangleF(7, e.Graphics.VisibleClipBounds.Height / 2 - nameSize.Height / 2, nameSize.Width, nameSize.Height), Format)

        Dim Font As New Font("Arial", 10)

        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim scale As Integer = CInt(e.Graphics.DpiX / 100)
            ' This barcode encodes the bare customer number without the "%K" prefix and passes
            ' scale * 2 as the third argument.
            Dim Barcode As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, scale * 2, True, True)
            Barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            ' Barcode.Width * 100 / HorizontalResolution turns pixels into hundredths of an inch.
            ' At 203 dpi a 406-pixel barcode gives 200, so it is centred by subtracting 100 from
            ' half the width, and its bottom sits 20 units above the page bottom.
            e.Graphics.DrawImage(Barcode, New PointF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width * 100 / Barcode.HorizontalResolution / 2) * scale, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20 - Barcode.Height * 100 / Barcode.VerticalResolution) * scale))

            ' The customer number is centred in a band as wide as the barcode, starting 20 units
            ' above the bottom, directly under the barcode.
            e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, New RectangleF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width * 100 / Barcode.HorizontalResolution / 2) * scale, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20) * scale, Barcode.Width * 100 / Barcode.HorizontalResolution, Font.GetHeight(e.Graphics)), Format)
        Else
            Dim Barcode As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, 2, True, True)
            ' In the unscaled path the centred X is rounded to a whole unit, and the same 20-unit
            ' band below the barcode holds the number.
            e.Graphics.DrawImage(Barcode, CSng(CInt(e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width / 2)), e.Graphics.VisibleClipBounds.Height - 20 - Barcode.Height)

            e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, New RectangleF(CSng(e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width / 2), e.Graphics.VisibleClipBounds.Height - 20, Barcode.Width, Font.GetHeight(e.Graphics)), Format)
        End If


    End Sub
    ''' <summary>
    ''' Season card layout: background, name centred 30 units above the middle, and barcode plus
    ''' number at the bottom as on the employee card. The customer's own image goes in a box at the
    ''' top right.
    ''' </summary>
    Private Shared Sub SeasonCard_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        If mSeasonImage IsNot Nothing Then
            Dim Rect As New RectangleF(-1, -1, e.Graphics.VisibleClipBounds.Width + 2, e.Graphics.VisibleClipBounds.Height + 2)
            e.Graphics.DrawImage(mSeasonImage, Rect)
        End If

        Dim Format As New StringFormat
        Format.Alignment = StringAlignment.Center
        Dim nameFont As New Font("Times New Roman", 20)
        Dim nameSize As Drawing.SizeF
        ' The wrap width leaves room for the image column: page width minus a 3.5th of it minus 7
        ' on each side. For a width of 315 that is 315 - 90 - 14 = 211.
        nameSize = e.Graphics.MeasureString(mCustomer.Name, nameFont, CInt(e.Graphics.VisibleClipBounds.Width - e.Graphics.VisibleClipBounds.Width / 3.5 - 7 - 7))

        e.Graphics.DrawString(mCustomer.Name, nameFont, Brushes.Black, New RectangleF(7, e.Graphics.VisibleClipBounds.Height / 2 - 30 - nameSize.Height / 2, nameSize.Width, nameSize.Height), Format)

        Dim Font As New Font("Arial", 10)

        If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim scale As Integer = CInt(e.Graphics.DpiX / 100)
            Dim Barcode As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, scale * 2, True, True)
            Barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(Barcode, New PointF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width * 100 / Barcode.HorizontalResolution / 2) * scale, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20 - Barcode.Height * 100 / Barcode.VerticalResolution) * scale))

            e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, New RectangleF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width * 100 / Barcode.HorizontalResolution / 2) * scale, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20) * scale, Barcode.Width * 100 / Barcode.HorizontalResolution, Font.GetHeight(e.Graphics)), Format)
        Else
            Dim Barcode As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, 2, True, True)
            e.Graphics.DrawImage(Barcode, CSng(CInt(e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width / 2)), e.Graphics.VisibleClipBounds.Height - 20 - Barcode.Height)

            e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, New RectangleF(CSng(e.Graphics.VisibleClipBounds.Width / 2 - Barcode.Width / 2), e.Graphics.VisibleClipBounds.Height - 20, CSng(Barcode.Width), Font.GetHeight(e.Graphics)), Format)
        End If

        If mCustomer.Image IsNot Nothing Then

            ' The image box is W/3.5 wide at the right with a 7-unit margin, 7 units from the top,
            ' and half the page height tall. For a 315 by 200 page it is 90 by 100 at x = 218.
            Dim Size As New RectangleF(CSng(e.Graphics.VisibleClipBounds.Width - e.Graphics.VisibleClipBounds.Width / 3.5 - 7), 7, CSng(e.Graphics.VisibleClipBounds.Width / 3.5), e.Graphics.VisibleClipBounds.Height / 2)

            'Juster orginalstørrelsen på bildet om det er nødvendig
            Dim ImageScale As Single = CSng(mCustomer.Image.Width / mCustomer.Image.Height)
            ' Fits the image inside the box while keeping its aspect ratio. A narrower image, such
            ' as 300 by 600 (ratio 0.5) in a 90 by 100 box (ratio 0.9), gets width 50 and moves
            ' right by 20 to stay centred. A wider image keeps the full width, gets a reduced
            ' height and stays top-aligned at y = 7.
            If ImageScale < Size.Width / Size.Height Then
                Dim newWidth As Single = Size.Height * ImageScale
                Dim Dif As Single = Size.Width - newWidth
                Size.Width = newWidth
                Size.X = Size.X + (Dif / 2)
            Else
                Dim newHeight As Single = Size.Width / ImageScale
                Size.Height = newHeight
            End If


            e.Graphics.DrawImage(mCustomer.Image, Size)

        End If

    End Sub


End Class
