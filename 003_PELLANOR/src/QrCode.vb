' Draws a QR code for a text (a web address on a label, receipt or order document) as a bitmap with
' one pixel per module and a quiet zone, black on white; callers set the bitmap's resolution to
' size it on the page. The encoding is done by the QRCoder package.
Imports QRCoder

Public Class QrCode

    ''' <summary>
    ''' Error correction, from level1 (about 7 % of the code may be lost) to level4 (about 30 %).
    ''' </summary>
    Public Enum Level
        level1 = 1
        level2 = 2
        level3 = 3
        level4 = 4
    End Enum

    ''' <summary>
    ''' The QR code of data at the given error correction level (a Level); version 0 takes the smallest
    ''' version (size) that holds the text, 1 to 40 asks for that version.
    ''' </summary>
    Public Function Encode(ByVal data As String, ByVal errorCorrection As Integer, ByVal version As Integer) As Drawing.Bitmap
        Dim ecc As QRCodeGenerator.ECCLevel
        Select Case errorCorrection
            Case Level.level2 : ecc = QRCodeGenerator.ECCLevel.M
            Case Level.level3 : ecc = QRCodeGenerator.ECCLevel.Q
            Case Level.level4 : ecc = QRCodeGenerator.ECCLevel.H
            Case Else : ecc = QRCodeGenerator.ECCLevel.L
        End Select
        Using generator As New QRCodeGenerator
            Using code As QRCodeData = generator.CreateQrCode(data, ecc, False, False, QRCodeGenerator.EciMode.Default, If(version > 0, version, -1))
                Using image As New QRCoder.QRCode(code)
                    Return image.GetGraphic(1, Drawing.Color.Black, Drawing.Color.White, True)
                End Using
            End Using
        End Using
    End Function
End Class
