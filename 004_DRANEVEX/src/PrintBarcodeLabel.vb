' Prints one or more Code128 barcodes, each with an optional caption under it, stacked down one
' page on a printer chosen by name. Both Print overloads store their data in shared fields, check
' the printer name and start a PrintDocument. Its PrintPage handler then reads those fields, so
' they hold the data of the latest call.
Imports System.Drawing
Imports System.Drawing.Printing
Public Class PrintBarcodeLabel
    ''' <summary>
    ''' Captions are matched to barcodes by index; when this array is shorter than mBarCode, the
    ''' remaining barcodes print without text.
    ''' </summary>
    Private Shared mValue() As String
    Private Shared mBarCode() As String

    Public Shared Sub Print(BarCode As String, Printer As String, Value As String)
        Dim dc As New Printing.PrintDocument
        mValue = New String() {Value}
        mBarCode = New String() {BarCode}
        dc.PrinterSettings.PrinterName = Printer

        ' An unknown printer name fails here with a WarningException before any printing starts.
        If Not dc.PrinterSettings.IsValid Then Throw New System.ComponentModel.WarningException("Ugyldig skriver")

        dc.DocumentName = "Etikett"
        AddHandler dc.PrintPage, AddressOf PrintPage
        dc.Print()

    End Sub
    Public Shared Sub Print(BarCode() As String, Printer As String, Value() As String)
        Dim dc As New Printing.PrintDocument
        mValue = Value
        mBarCode = BarCode
        dc.PrinterSettings.PrinterName = Printer

        If Not dc.PrinterSettings.IsValid Then Throw New System.ComponentModel.WarningException("Ugyldig skriver")

        dc.DocumentName = "Etikett"
        AddHandler dc.PrintPage, AddressOf PrintPage
        dc.Print()

    End Sub

    ''' <summary>
    ''' Everything goes on one page, since HasMorePages is never set; Y is an Integer, so each
    ''' advance is rounded.
    ''' </summary>
    Private Shared Sub PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim im As Bitmap
        Dim sf As New System.Drawing.StringFormat
        sf.Alignment = StringAlignment.Center
        sf.FormatFlags = StringFormatFlags.NoWrap
        Dim font As Font = New Font("Arial", 10)
        Dim Y As Integer = 10
        For i As Integer = 0 To mBarCode.Length - 1

            ' Custom resolutions that are not a multiple of 100 dpi take a scaled path: the
            ' barcode is rendered larger and its positions are converted back to page units.
            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then


                ' For example, DpiX 203 gives fakt 2, and the left edge lands at 100/203*2*10,
                ' about 9.9, close to the 10 used in the other branch.
                Dim fakt As Integer = e.Graphics.DpiX / 100

                im = PELLANOR.Code128.GetCode128(mBarCode(i), 50, fakt, False, False)

                im.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                e.Graphics.DrawImage(im, New PointF(100 / e.Graphics.DpiX * fakt * 10, 100 / e.Graphics.DpiY * fakt * Y))

                Y += (im.Height - 10) / fakt
                If mValue.Length > i Then
                    ' Captions wider than the barcode are drawn from its left edge; narrower ones
                    ' are centred, on one line, within the barcode's width.
                    If e.Graphics.MeasureString(mValue(i), font).Width > im.Width / fakt Then
                        e.Graphics.DrawString(mValue(i), font, Brushes.Black, 100 / e.Graphics.DpiX * fakt * 10, 100 / e.Graphics.DpiY * fakt * Y)
                    Else
                        e.Graphics.DrawString(mValue(i), font, Brushes.Black, New RectangleF(100 / e.Graphics.DpiX * fakt * 10, 100 / e.Graphics.DpiY * fakt * Y, im.Width / fakt, font.GetHeight(e.Graphics)), sf)
                    End If
                    Y += font.GetHeight(e.Graphics)
                End If

            Else
                im = PELLANOR.Code128.GetCode128(mBarCode(i), 50, 1, False, False)

                e.Graphics.DrawImage(im, 10, Y)
                ' The caption starts 10 units above the image's bottom edge, and a further 10
                ' units separate one label from the next.
                Y += im.Height - 10
                If mValue.Length > i Then
                    If e.Graphics.MeasureString(mValue(i), font).Width > im.Width Then
                        e.Graphics.DrawString(mValue(i), font, Brushes.Black, 10, Y)
                    Else
                        e.Graphics.DrawString(mValue(i), font, Brushes.Black, New RectangleF(10, Y, im.Width, font.GetHeight(e.Graphics)), sf)
                    End If
                    Y += font.GetHeight(e.Graphics)
                End If
            End If
            Y += 10
        Next
    End Sub
End Class
