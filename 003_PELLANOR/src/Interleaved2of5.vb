' Renders a digit string as an Interleaved 2 of 5 barcode bitmap. Get2of5 checks and pads the
' input, and GetBars wraps the per-pair patterns from GetEncoding in start and stop patterns. The
' result is a list of one-module flags, where True means black, and each flag is drawn as one
' vertical line.
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Collections.Generic

Public Class Interleaved2of5

    Public Shared Function Get2of5(ByVal Code As String, ByVal Height As Integer, ByVal scale As Integer) As Bitmap


        Code = code.Trim
        Dim reg As New Regex("[^0-9]")
        If reg.IsMatch(Code) Then Return New Bitmap(1, 1)   'Retorna 1 pixel caso o "codigo" contenha valores invalidos

        'Completa com zero a esquerda para q o codigo fique par
        If Code.Length Mod 2 <> 0 Then Code = "0" & Code

        ' For "12" the list holds 4 start flags, 14 for the pair and 4 stop flags, 22 in all.
        Dim Barras As List(Of Boolean) = GetBars(Code)

        ' Width is one pixel per flag times scale plus 8, so "12" at scale 2 gives 52 pixels.
        Dim Img As New Bitmap(Barras.Count * scale + 8, Height * scale)
        Dim G As Graphics = Graphics.FromImage(Img)
        ' Scaling lets the loop work in module units: line i sits at x = i and stops at Height -
        ' 10, leaving 10 units blank at the bottom.
        If scale > 1 Then G.ScaleTransform(scale, scale)

        For i As Integer = 0 To Barras.Count - 1
            If Barras(i) = True Then
                G.DrawLine(Pens.Black, i, 0, i, Height - 10)
            End If
        Next

        Img.SetResolution(100, 100)

        Return Img

    End Function

    Private Shared Function GetBars(ByVal code As String) As List(Of Boolean)

        Dim bars As New List(Of Boolean)

        'Start
        bars.Add(True)
        bars.Add(False)
        bars.Add(True)
        bars.Add(False)

        ' Digits are read two at a time, which is why Get2of5 pads odd-length codes.
        For index As Integer = 0 To code.Length - 1 Step 2
            bars.AddRange(GetEncoding(code.Substring(index, 2)))
        Next

        'end
        bars.Add(True)
        bars.Add(True)
        bars.Add(False)
        bars.Add(True)


        Return bars
    End Function

    Private Shared Function GetEncoding(ByVal Chars As String) As List(Of Boolean)
        Dim encoding As New Dictionary(Of Char, Boolean())
        encoding.Add("0"c, New Boolean() {False, False, True, True, False})
        encoding.Add("1"c, New Boolean() {True, False, False, False, True})
        encoding.Add("2"c, New Boolean() {False, True, False, False, True})
        encoding.Add("3"c, New Boolean() {True, True, False, False, False})
        encoding.Add("4"c, New Boolean() {False, False, True, False, True})
        encoding.Add("5"c, New Boolean() {True, False, True, False, False})
        encoding.Add("6"c, New Boolean() {False, True, True, False, False})
        encoding.Add("7"c, New Boolean() {False, False, False, True, True})
        encoding.Add("8"c, New Boolean() {True, False, False, True, False})
        encoding.Add("9"c, New Boolean() {False, True, False, True, False})

        Dim Bars As New List(Of Boolean)

        ' At each of the five positions the first digit sets a bar and the second a space. A True
        ' flag adds an extra module, so that element is two wide instead of one.
        For index = 0 To 4

            Bars.Add(True)
            If encoding.Item(Chars.Substring(0, 1))(index) Then Bars.Add(True)
            Bars.Add(False)
            If encoding.Item(Chars.Substring(1, 1))(index) Then Bars.Add(False)

        Next

        Return bars

    End Function

End Class
