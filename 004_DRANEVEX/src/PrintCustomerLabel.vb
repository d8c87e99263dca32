' Prints one customer card or label per call. Print stores the customer and the extra text in
' shared fields, picks a PrintPage handler by label type and starts the print job; during the job
' the handler reads those fields to draw text, Code 128 barcodes and images. Employee and season
' card backgrounds are read from the Images table on first use and kept in shared fields for later
' calls. Each handler that draws a barcode has two branches. One handles custom printer
' resolutions whose X value is not a multiple of 100 and rescales by a DPI-based multiplier; the
' other handles all other printers.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

Public Class PrintCustomerLabel

    ''' <summary>
    ''' The customer being printed. Print sets it before the job starts, and every PrintPage handler
    ''' reads it.
    ''' </summary>
    Private Shared mCustomer As Customer
    ''' <summary>
    ''' Extra text appended to the barcode data; only the order template label uses it.
    ''' </summary>
    Private Shared mExtraInfo As String
    ''' <summary>
    ''' Cached employee card background. It stays Nothing when the database has no image, so the
    ''' lookup runs again on the next employee card.
    ''' </summary>
    Private Shared mEmployeeImage As Image
    Private Shared mSeasonImage As Image

    ''' <summary>
    ''' An empty Printer string keeps the system default printer. An invalid printer name raises a
    ''' WarningException before anything prints. A label type not listed in the Select Case prints
    ''' nothing.
    ''' </summary>
    Public Shared Sub Print(LabelType As CustomerLabelType, Customer As Customer, Printer As String, ExtraInfo As String)
        mCustomer = Customer
        mExtraInfo = ExtraInfo

        Dim pd As New Printing.PrintDocument
        If Printer <> String.Empty Then pd.PrinterSettings.PrinterName = Printer
        If Not pd.PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver")

        pd.DocumentName = "Kundeetikett"

        Select Case LabelType
            Case Is = CustomerLabelType.PlasticCard
                AddHandler pd.PrintPage, AddressOf PlasticCard_PrintPage
                pd.Print()
            Case Is = CustomerLabelType.PlasticCard2
                AddHandler pd.PrintPage, AddressOf PlasticCard2_PrintPage
                pd.Print()
            Case Is = CustomerLabelType.SetCustomerAndSaveToOrderTemplate
                AddHandler pd.PrintPage, AddressOf SetCustomerAndSaveToOrderTemplate_PrintPage
                pd.Print()
            Case Is = CustomerLabelType.NumberNameBarcode
                AddHandler pd.PrintPage, AddressOf NumberNameBarcode_PrintPage
                pd.Print()
            Case Is = CustomerLabelType.Barcode
                AddHandler pd.PrintPage, AddressOf Barcode_PrintPage
                pd.Print()
            Case Is = CustomerLabelType.AddressLabel
                AddHandler pd.PrintPage, AddressOf AddressLabel_PrintPage
                pd.Print()
            Case Is = CustomerLabelType.EmployeeCard
                If mEmployeeImage Is Nothing Then
                    ' Reads the image for image type 1. ExecuteScalar returns Nothing when no row
                    ' matches and DBNull when the column is null; in both cases the card prints
                    ' without a background.
                    Using Sqlcon As New SqlConnection(Database.CurrentDatabase)
                        Dim sqlCmd As SqlCommand = Sqlcon.CreateCommand
                        sqlCmd.Parameters.AddWithValue("ImageTypeId", 1)
                        sqlCmd.CommandText = "Select [Image] from Images where ImageTypeId=@ImageTypeId"
                        Sqlcon.Open()
                        Dim result As Object = sqlCmd.ExecuteScalar
                        If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                            Dim b() As Byte = CType(result, Byte())
                            ' The stream is not disposed because an Image created with FromStream
                            ' needs its stream kept open for the image's lifetime.
                            Dim MemStream As New System.IO.MemoryStream(b)
                            mEmployeeImage = System.Drawing.Image.FromStream(MemStream, True)
                        End If
                        Sqlcon.Close()
                    End Using
                End If

                AddHandler pd.PrintPage, AddressOf EmployeeCard_PrintPage
                pd.Print()
            Case Is = CustomerLabelType.SeasonCard
                ' Same lookup as the employee card, using image type 2 and its own cache.
                If mSeasonImage Is Nothing Then
                    Using Sqlcon As New SqlConnection(Database.CurrentDatabase)
                        Dim sqlCmd As SqlCommand = Sqlcon.CreateCommand
                        sqlCmd.Parameters.AddWithValue("ImageTypeId", 2)
                        sqlCmd.CommandText = "Select [Image] from Images where ImageTypeId=@ImageTypeId"
                        Sqlcon.Open()
                        Dim result As Object = sqlCmd.ExecuteScalar
                        If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                            Dim b() As Byte = CType(result, Byte())
                            Dim MemStream As New System.IO.MemoryStream(b)
                            mSeasonImage = System.Drawing.Image.FromStream(MemStream, True)
                        End If
                        Sqlcon.Close()
                    End Using
                End If

                AddHandler pd.PrintPage, AddressOf SeasonCard_PrintPage
                pd.Print()

        End Select
    End Sub

    ''' <summary>
    ''' Draws only the barcode, placed so its bottom-right corner sits at the point given by the two
    ''' constants, in the page units of the print Graphics (hundredths of an inch).
    ''' </summary>
    Private Shared Sub PlasticCard_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        ' A custom resolution such as 203 takes this branch; standard resolutions such as 300 or
        ' 600 use the plain drawing below.
        If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            ' DPI over 100, rounded to an integer: 203 dpi gives 2 and 300 dpi gives 3.
            Dim sizemultiplyer As Integer = CInt(e.Graphics.DpiX / 100)
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, sizemultiplyer, False, False)
            ' Setting the bitmap resolution to the printer DPI makes each barcode pixel map to one
            ' device pixel instead of being scaled from the bitmap's default resolution.
            cb.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            ' The corner offset is computed in bitmap pixels, then scaled by 100/DPI times the
            ' multiplier. At 203 dpi with a 150-pixel-wide barcode, CInt(314.96 - 150) = 165
            ' becomes 165 * 100 / 203 * 2, about 162.6.
            e.Graphics.DrawImage(cb, New PointF(100 / e.Graphics.DpiX * CInt(314.96062992125985 - cb.Width) * sizemultiplyer, 100 / e.Graphics.DpiY * CInt(196.8503937007874 - cb.Height) * sizemultiplyer))
        Else
            ' With multiplier 1 the bitmap is drawn at its own size, using the same bottom-right
            ' alignment.
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, 1, False, False)
            e.Graphics.DrawImage(cb, CInt(314.96062992125985 - cb.Width), CInt(196.8503937007874 - cb.Height))
        End If
    End Sub

    ''' <summary>
    ''' Prints number, name and telephone right-aligned, above the same bottom-right barcode as the
    ''' plain plastic card.
    ''' </summary>
    Private Shared Sub PlasticCard2_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        Dim Font As New Font("Arial", 12)
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Far
        sf.FormatFlags = 0

        ' Each line is a one-line box from x 0 to 315 (3.5 * 90), so right-aligned text ends near
        ' the barcode's right edge. Rows start at 5, 5 + Font.Height and 5 + 2 * Font.Height.
        e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, New Rectangle(0, 5, 3.5 * 90, Font.Height), sf)
        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, New Rectangle(0, 5 + Font.Height, 3.5 * 90, Font.Height), sf)
        e.Graphics.DrawString(mCustomer.Telephone, Font, Brushes.Black, New Rectangle(0, 5 + Font.Height * 2, 3.5 * 90, Font.Height), sf)
        If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim sizemultiplyer As Integer = CInt(e.Graphics.DpiX / 100)
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, sizemultiplyer, False, False)
            cb.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(cb, New PointF(100 / e.Graphics.DpiX * CInt(314.96062992125985 - cb.Width) * sizemultiplyer, 100 / e.Graphics.DpiY * CInt(196.8503937007874 - cb.Height) * sizemultiplyer))
        Else
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 40, 1, False, False)
            e.Graphics.DrawImage(cb, CInt(314.96062992125985 - cb.Width), CInt(196.8503937007874 - cb.Height))
        End If
    End Sub

    ''' <summary>
    ''' Prints number and name, then a barcode whose data is the customer number followed by the
    ''' extra info passed to Print.
    ''' </summary>
    Private Shared Sub SetCustomerAndSaveToOrderTemplate_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        Dim Font As New Font("Arial", 12)

        e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, 5, 5)
        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, 5, 5 + Font.GetHeight(e.Graphics))
        If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim sizemultiplyer As Integer = CInt(e.Graphics.DpiX / 100)
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo & mExtraInfo, 40, sizemultiplyer, False, False)
            cb.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            ' The barcode starts at x 5, two text lines below the top margin, scaled the same way
            ' as the other custom-resolution barcodes.
            e.Graphics.DrawImage(cb, New PointF(100 / e.Graphics.DpiX * 5 * sizemultiplyer, 100 / e.Graphics.DpiY * (CInt(5 + Font.GetHeight(e.Graphics) * 2)) * sizemultiplyer))
        Else
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo & mExtraInfo, 40, 1, False, False)
            e.Graphics.DrawImage(cb, 5, 5 + CInt(Font.GetHeight(e.Graphics)) * 2)
        End If
    End Sub

    ''' <summary>
    ''' Stacks number, name and a barcode down the left margin.
    ''' </summary>
    Private Shared Sub NumberNameBarcode_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        Dim Font As New Font("Arial", 12)

        ' rowoffset is an Integer, so each Single line height added to it is rounded. With a
        ' height of 18.4, the rows start at 5, 23 and 41.
        Dim rowoffset As Integer = 5 'Start nedenfor 
        e.Graphics.DrawString(mCustomer.CustomerNo, Font, Brushes.Black, 5, rowoffset)
        rowoffset += Font.GetHeight(e.Graphics)

        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, 5, rowoffset)
        rowoffset += Font.GetHeight(e.Graphics)

        If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim sizemultiplyer As Integer = CInt(e.Graphics.DpiX / 100)
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, sizemultiplyer, False, False)
            cb.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(cb, New PointF(100 / e.Graphics.DpiX * 5 * sizemultiplyer, 100 / e.Graphics.DpiY * rowoffset * sizemultiplyer))
        Else
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, 1, False, False)
            e.Graphics.DrawImage(cb, 5, rowoffset)
        End If
    End Sub

    ''' <summary>
    ''' Prints only a barcode, at the top-left margin of 5,5.
    ''' </summary>
    Private Shared Sub Barcode_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim sizemultiplyer As Integer = CInt(e.Graphics.DpiX / 100)
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, sizemultiplyer, False, False)
            cb.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(cb, New PointF(100 / e.Graphics.DpiX * 5 * sizemultiplyer, 100 / e.Graphics.DpiY * 5 * sizemultiplyer))
        Else
            Dim cb As Bitmap = Code128.GetCode128("%K" & mCustomer.CustomerNo, 30, 1, False, False)
            e.Graphics.DrawImage(cb, 5, 5)
        End If
    End Sub

    ''' <summary>
    ''' Prints the name, up to two address lines, zip with city, and country, each on its own line.
    ''' </summary>
    Private Shared Sub AddressLabel_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        Dim Font As New Font("Arial", 12)
        Dim rowoffset As Single = 5
        Dim left As Single = 5
        e.Graphics.DrawString(mCustomer.Name, Font, Brushes.Black, left, rowoffset)
        rowoffset += Font.GetHeight(e.Graphics)

        ' Blank address lines are skipped so no empty gap appears on the label.
        If mCustomer.MailingAddress.Trim <> String.Empty Then
            e.Graphics.DrawString(mCustomer.MailingAddress, Font, Brushes.Black, left, rowoffset)
            rowoffset += Font.GetHeight(e.Graphics)
        End If

        If mCustomer.MailingAddress2.Trim <> String.Empty Then
            e.Graphics.DrawString(mCustomer.MailingAddress2, Font, Brushes.Black, left, rowoffset)
            rowoffset += Font.GetHeight(e.Graphics)
        End If

        e.Graphics.DrawString(mCustomer.MailingZip & "  " & mCustomer.MailingCity, Font, Brushes.Black, left, rowoffset)
        rowoffset += Font.GetHeight(e.Graphics)

        ' A country ID of 0 or less prints no country line.
        If mCustomer.MailingCountry.ID > 0 Then
            e.Graphics.DrawString(mCustomer.MailingCountry.Name, Font, Brushes.Black, left, rowoffset)
            rowoffset += Font.GetHeight(e.Graphics)
        End If
    End Sub

    ''' <summary>
    ''' Draws the background image, the customer name centred vertically on the left, and a barcode
    ''' with the customer number centred near the bottom.
    ''' </summary>
    Private Shared Sub EmployeeCard_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        If mEmployeeImage IsNot Nothing Then
            Dim r As RectangleF
            ' The image is stretched one unit past every edge of the printable area so no
            ' unprinted border shows along its edges.
            r = New RectangleF(-1, -1, e.Graphics.VisibleClipBounds.Width + 2, e.Graphics.VisibleClipBounds.Height + 2)
            e.Graphics.DrawImage(mEmployeeImage, r)
        End If

        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        Dim namefont As New Font("Times New Roman", 20)
        ' The name wraps within width / 1.8, about 55% of the page width, and its box is centred
        ' on the vertical middle.
        Dim namesize As SizeF = e.Graphics.MeasureString(mCustomer.Name, namefont, CInt(e.Graphics.VisibleClipBounds.Width / 1.8))
        e.Graphics.DrawString(mCustomer.Name, namefont, Brushes.Black, New RectangleF(7, e.Graphics.VisibleClipBounds.Height / 2 - namesize.Height / 2, namesize.Width, namesize.Height), sf)

        Dim font As New Font("Arial", 10)
        ' Both branches double the barcode multiplier compared with the plastic cards. Both leave
        ' a 20-unit strip under the barcode for the customer number text.
        If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim sizemultiplyer As Integer = CInt(e.Graphics.DpiX / 100)
            Dim cb As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, sizemultiplyer * 2, True, True)
            cb.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            ' cb.Width * 100 / HorizontalResolution converts bitmap pixels to page units. A
            ' 400-pixel barcode at 200 dpi is 200 units wide, so its left edge sits 100 units left
            ' of centre before the 100/DPI times multiplier scaling.
            e.Graphics.DrawImage(cb, New PointF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - (cb.Width * 100) / cb.HorizontalResolution / 2) * sizemultiplyer, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20 - (cb.Height * 100) / cb.VerticalResolution) * sizemultiplyer))
            e.Graphics.DrawString(mCustomer.CustomerNo, font, Brushes.Black, New RectangleF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - (cb.Width * 100) / cb.HorizontalResolution / 2) * sizemultiplyer, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20) * sizemultiplyer, (cb.Width * 100) / cb.HorizontalResolution, font.GetHeight(e.Graphics)), sf)
        Else
            Dim cb As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, 2, True, True)
            ' Centres the barcode horizontally, with its bottom 20 units above the bottom of the
            ' printable area.
            e.Graphics.DrawImage(cb, CInt(e.Graphics.VisibleClipBounds.Width / 2 - cb.Width / 2), e.Graphics.VisibleClipBounds.Height - 20 - cb.Height)
            ' The number is centred in a box as wide as the barcode, in the 20-unit strip below
            ' it.
            e.Graphics.DrawString(mCustomer.CustomerNo, font, Brushes.Black, New RectangleF(e.Graphics.VisibleClipBounds.Width / 2 - cb.Width / 2, e.Graphics.VisibleClipBounds.Height - 20, cb.Width, font.GetHeight(e.Graphics)), sf)
        End If
    End Sub

    ''' <summary>
    ''' Same layout as the employee card, except the name is raised 30 units above the middle and
    ''' the customer photo fills a column at the top right.
    ''' </summary>
    Private Shared Sub SeasonCard_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        If mSeasonImage IsNot Nothing Then
            Dim r As RectangleF
            r = New RectangleF(-1, -1, e.Graphics.VisibleClipBounds.Width + 2, e.Graphics.VisibleClipBounds.Height + 2)
            e.Graphics.DrawImage(mSeasonImage, r)
        End If

        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        Dim namefont As New Font("Times New Roman", 20)
        ' The name's width limit leaves out the photo column (width / 3.5) and two 7-unit margins.
        Dim namesize As SizeF = e.Graphics.MeasureString(mCustomer.Name, namefont, CInt(e.Graphics.VisibleClipBounds.Width - e.Graphics.VisibleClipBounds.Width / 3.5 - 7 - 7))
        e.Graphics.DrawString(mCustomer.Name, namefont, Brushes.Black, New RectangleF(7, e.Graphics.VisibleClipBounds.Height / 2 - 30 - namesize.Height / 2, namesize.Width, namesize.Height), sf)

        Dim font As New Font("Arial", 10)
        If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim sizemultiplyer As Integer = CInt(e.Graphics.DpiX / 100)
            Dim cb As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, sizemultiplyer * 2, True, True)
            cb.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(cb, New PointF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - (cb.Width * 100) / cb.HorizontalResolution / 2) * sizemultiplyer, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20 - (cb.Height * 100) / cb.VerticalResolution) * sizemultiplyer))
            e.Graphics.DrawString(mCustomer.CustomerNo, font, Brushes.Black, New RectangleF(100 / e.Graphics.DpiX * (e.Graphics.VisibleClipBounds.Width / 2 - (cb.Width * 100) / cb.HorizontalResolution / 2) * sizemultiplyer, 100 / e.Graphics.DpiY * (e.Graphics.VisibleClipBounds.Height - 20) * sizemultiplyer, (cb.Width * 100) / cb.HorizontalResolution, font.GetHeight(e.Graphics)), sf)
        Else
            Dim cb As Bitmap = Code128.GetCode128(mCustomer.CustomerNo, 20, 2, True, True)
            e.Graphics.DrawImage(cb, CInt(e.Graphics.VisibleClipBounds.Width / 2 - cb.Width / 2), e.Graphics.VisibleClipBounds.Height - 20 - cb.Height)
            e.Graphics.DrawString(mCustomer.CustomerNo, font, Brushes.Black, New RectangleF(e.Graphics.VisibleClipBounds.Width / 2 - cb.Width / 2, e.Graphics.VisibleClipBounds.Height - 20, cb.Width, font.GetHeight(e.Graphics)), sf)
        End If

        If mCustomer.Image IsNot Nothing Then
            ' The photo box is width / 3.5 wide and half the page high, 7 units from the top and
            ' right edges. On a 315 by 197 area it is 90 by 98.5, at x 218.
            Dim imageline As New RectangleF(e.Graphics.VisibleClipBounds.Width - e.Graphics.VisibleClipBounds.Width / 3.5 - 7, 7, e.Graphics.VisibleClipBounds.Width / 3.5, e.Graphics.VisibleClipBounds.Height / 2)
            Dim imagelinescale As Single = mCustomer.Image.Width / mCustomer.Image.Height
            'Bildet er smalere en tillatt, juster bredden
            If imagelinescale < imageline.Width / imageline.Height Then
                Dim newwith As Single = imageline.Height * imagelinescale
                Dim change As Single = imageline.Width - newwith
                imageline.Width = newwith
                imageline.X += change / 2
            Else
                ' A photo that is wide for the box keeps the full column width and shrinks its
                ' height instead, staying top-aligned at y 7.
                Dim newheight As Single = imageline.Width / imagelinescale
                imageline.Height = newheight
            End If

            e.Graphics.DrawImage(mCustomer.Image, imageline)
        End If
    End Sub
End Class
