' Helpers the exports and the picture-saving classes call: the digit count of an account number,
' text cleaned of characters XML 1.0 can't carry, and a picture scaled into a box as bytes to store.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class Tools
    Public Shared Function GetNoOfDigits(ByVal value As Long) As Integer
        Return Math.Abs(value).ToString().Length
    End Function

    Public Shared Function RemoveIllegalXMLCharacters(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Dim sb As New System.Text.StringBuilder(value.Length)
        For i As Integer = 0 To value.Length - 1
            Dim c As Char = value(i)
            If Char.IsSurrogatePair(value, i) Then
                sb.Append(c).Append(value(i + 1))
                i += 1
            ElseIf c = ChrW(9) OrElse c = ChrW(10) OrElse c = ChrW(13) OrElse (c >= ChrW(&H20) AndAlso c <= ChrW(&HD7FF)) OrElse (c >= ChrW(&HE000) AndAlso c <= ChrW(&HFFFD)) Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The picture as PNG bytes, scaled down to fit maxWidth x maxHeight (keeping its proportions
    ''' when keepAspectRatio); a smaller picture is enlarged only when enlarge is set.
    ''' </summary>
    Public Shared Function ResizeImageAndReturnByteArray(ByVal image As Image, ByVal maxWidth As Integer, ByVal maxHeight As Integer, ByVal keepAspectRatio As Boolean, ByVal enlarge As Boolean) As Byte()
        If image Is Nothing Then Return Nothing
        Dim scaleX As Double = maxWidth / image.Width, scaleY As Double = maxHeight / image.Height
        If keepAspectRatio Then
            scaleX = Math.Min(scaleX, scaleY)
            scaleY = scaleX
        End If
        If Not enlarge Then
            scaleX = Math.Min(scaleX, 1)
            scaleY = Math.Min(scaleY, 1)
        End If
        Dim width As Integer = Math.Max(1, CInt(Math.Round(image.Width * scaleX)))
        Dim height As Integer = Math.Max(1, CInt(Math.Round(image.Height * scaleY)))
        Using bmp As New Bitmap(width, height), ms As New MemoryStream()
            Using g As Graphics = Graphics.FromImage(bmp)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(image, 0, 0, width, height)
            End Using
            bmp.Save(ms, ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function
End Class
