' Prints one or more Code 128 barcode labels on a named printer, each optionally followed by a
' caption. Both Print overloads store the barcodes and captions in shared arrays, reject a printer
' whose settings are not valid, and start a PrintDocument whose PrintPage handler reads those
' arrays. PrintPage draws every label top to bottom on a single page, choosing between a
' resolution-scaled layout and a plain one. Because the arrays are shared, PrintPage draws
' whatever the latest Print call stored.
Imports System.Drawing.Printing
Imports System.Drawing

Public Class PrintBarcodeLabel
    Private Shared mValue() As String
    Private Shared mBarCode() As String

    Public Shared Sub Print(ByVal BarCode As String, ByVal Printer As String, ByVal Value As String)
        Dim PrintDoc As New PrintDocument
        ReDim mValue(0), mBarCode(0)
        mValue(0) = Value
        mBarCode(0) = BarCode
        PrintDoc.PrinterSettings.PrinterName = Printer
        If Not PrintDoc.PrinterSettings.IsValid Then Throw New ComponentModel.WarningException("Ugyldig skriver")
        PrintDoc.DocumentName = "Etikett"
        AddHandler PrintDoc.PrintPage, AddressOf PrintPage
        PrintDoc.Print()
    End Sub

    ''' <summary>
    ''' Captions pair with barcodes by index; a shorter caption array leaves the extra barcodes
    ''' without text, and extra captions are never drawn.
    ''' </summary>
    Public Shared Sub Print(ByVal BarCode() As String, ByVal Printer As String, ByVal Value() As String)
        Dim PrintDoc As New PrintDocument
        mValue = Value
        mBarCode = BarCode
        PrintDoc.PrinterSettings.PrinterName = Printer
        If Not PrintDoc.PrinterSettings.IsValid Then Throw New ComponentModel.WarningException("Ugyldig skriver")
        PrintDoc.DocumentName = "Etikett"
        AddHandler PrintDoc.PrintPage, AddressOf PrintPage
        PrintDoc.Print()
    End Sub

    Private Shared Sub PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim Code128 As Bitmap
        Dim StringFormat As New StringFormat
        StringFormat.Alignment = StringAlignment.Center
        StringFormat.FormatFlags = StringFormatFlags.NoWrap
        Dim Font As Font
        Font = New Font("Arial", 10)
        Dim LineY As Integer = 10

        For n As Integer = 0 To mBarCode.Length - 1
            ' A custom resolution whose X is not a multiple of 100 takes the scaled path: BarWidth
            ' is DpiX / 100 rounded, so 203 dpi gives CInt(2.03) = 2, and the bitmap's sizes are
            ' divided by it when advancing LineY. Other printers get BarWidth 1 and plain
            ' coordinates.
            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                Dim BarWidth As Integer = CInt(e.Graphics.DpiX / 100)
                Code128 = PELLANOR.Code128.GetCode128(mBarCode(n), 50, BarWidth, False, False)
                ' Giving the bitmap the device resolution makes DrawImage place its pixels one to
                ' one on the printer.
                Code128.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                e.Graphics.DrawImage(Code128, New Drawing.PointF(100 / e.Graphics.DpiX * BarWidth * 10.0F, 100 / e.Graphics.DpiY * BarWidth * LineY))
                LineY += (Code128.Height - 10) / BarWidth
                If mValue.Length > n Then
                    Dim size As SizeF = e.Graphics.MeasureString(mValue(n), Font)
                    ' A caption wider than the barcode is drawn left-aligned from the barcode's
                    ' left edge; a narrower one is centered in a box as wide as the barcode, with
                    ' wrapping off.
                    If size.Width > Code128.Width / BarWidth Then
                        e.Graphics.DrawString(mValue(n), Font, Brushes.Black, 100 / e.Graphics.DpiX * BarWidth * 10.0F, 100 / e.Graphics.DpiY * BarWidth * LineY)
                    Else
                        e.Graphics.DrawString(mValue(n), Font, Brushes.Black, New RectangleF(100 / e.Graphics.DpiX * BarWidth * 10.0F, 100 / e.Graphics.DpiY * BarWidth * LineY, CSng(Code128.Width / BarWidth), Font.GetHeight(e.Graphics)), StringFormat)
                    End If
                    LineY += Font.GetHeight(e.Graphics)
                End If
            Else
                Code128 = PELLANOR.Code128.GetCode128(mBarCode(n), 50, 1, False, False)
                e.Graphics.DrawImage(Code128, 10, LineY)
                LineY += Code128.Height - 10
                If mValue.Length > n Then
                    Dim size As SizeF = e.Graphics.MeasureString(mValue(n), Font)
                    If size.Width > Code128.Width Then
                        e.Graphics.DrawString(mValue(n), Font, Brushes.Black, 10, LineY)
                    Else
                        e.Graphics.DrawString(mValue(n), Font, Brushes.Black, New RectangleF(10, LineY, Code128.Width, Font.GetHeight(e.Graphics)), StringFormat)
                    End If
                    LineY += Font.GetHeight(e.Graphics)
                End If
            End If

            ' Leaves a 10-unit gap before the next label; all labels share one page because
            ' HasMorePages is never set.
            LineY += 10
        Next
    End Sub
End Class
