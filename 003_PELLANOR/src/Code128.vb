' Turns a printable-ASCII string into a Code 128 bar code image. MakeCodedString first builds a
' list of symbol values, switching between character sets B and C as it scans and inserting switch
' symbols. GetCode128 then draws each value as 11 one-unit columns whose dark modules come from
' the bits GetEncoding returns. After the data it draws the weighted-sum check value from
' GetCheckDigit, the fixed value 106 and two closing bars. Scaling is applied through the Graphics
' transform, so all drawing happens in module units.
Option Infer On
Option Strict On

Imports System.Text
Imports System.Drawing

''' <summary>
''' Class to encode a bar code in Code 128
''' </summary>
Public Class Code128

    ''' <summary>
    ''' Returns a bitmap representation of the specific string
    ''' </summary>
    ''' <param name="Code">String to be encoded</param>
    ''' <param name="TotalHeight">Total height for the image</param>
    ''' <returns>Bitmap representation of the string</returns>
    Public Shared Function GetCode128(ByVal Code As String, ByVal TotalHeight As Integer, scale As Integer, Optional QuietZone As Boolean = False, Optional ByVal JustBarCode As Boolean = False) As Bitmap
        Dim CheckDigit As Integer
        Dim CodedString() As Integer = MakeCodedString(Code)
        ' MakeCodedString returns Nothing when a scanned character lies outside 32–126, and the
        ' caller then gets a blank 1×1 bitmap instead of an exception.
        If CodedString Is Nothing Then Return New Bitmap(1, 1)
        Dim bm As Bitmap
        If QuietZone Then
            ' Width in modules is 11 per coded entry plus 24 for the check symbol (11), value 106
            ' (11) and the two closing bars (2); the quiet zone adds 20. For "12345678" the list
            ' has 5 entries, so the width is 79 modules, or 158 pixels at scale 2.
            bm = New Bitmap(((CodedString.Length * 11) + 24 + 20) * scale, TotalHeight * scale)
        Else
            bm = New Bitmap(((CodedString.Length * 11) + 24) * scale, TotalHeight * scale)
        End If
        Dim g As Graphics = Graphics.FromImage(bm)
        If scale > 1 Then
            ' With the transform in place every later coordinate is in modules, so each one-unit
            ' line becomes a scale-wide bar that fits the bitmap sized above.
            g.ScaleTransform(scale, scale)
        End If
        Dim X As Integer = 0
        Dim height As Integer

        If QuietZone Then
            ' Only this path paints a white background; X then starts 11 modules in, which leaves
            ' the other 9 of the extra 20 on the right.
            g.FillRectangle(Brushes.White, g.VisibleClipBounds)
            X += 11
        End If

        If JustBarCode Then
            height = TotalHeight
        Else
            ' Unless JustBarCode is set, bars stop 10 units short of the full height, and nothing
            ' is drawn in that strip here.
            height = TotalHeight - 10
        End If

        For Each i As Integer In CodedString

            ' Each encoding is read as 11 bits, with 1024 as the leftmost module; a set bit draws
            ' a one-unit dark line at that offset and a clear bit leaves a gap, after which X
            ' advances by the fixed 11.
            If (GetEncoding(i) And 1024) = 1024 Then
                g.DrawLine(Pens.Black, X, 0, X, height)
            End If
            If (GetEncoding(i) And 512) = 512 Then
                g.DrawLine(Pens.Black, X + 1, 0, X + 1, height)
            End If
            If (GetEncoding(i) And 256) = 256 Then
                g.DrawLine(Pens.Black, X + 2, 0, X + 2, height)
            End If
            If (GetEncoding(i) And 128) = 128 Then
                g.DrawLine(Pens.Black, X + 3, 0, X + 3, height)
            End If
            If (GetEncoding(i) And 64) = 64 Then
                g.DrawLine(Pens.Black, X + 4, 0, X + 4, height)
            End If
            If (GetEncoding(i) And 32) = 32 Then
                g.DrawLine(Pens.Black, X + 5, 0, X + 5, height)
            End If
            If (GetEncoding(i) And 16) = 16 Then
                g.DrawLine(Pens.Black, X + 6, 0, X + 6, height)
            End If
            If (GetEncoding(i) And 8) = 8 Then
                g.DrawLine(Pens.Black, X + 7, 0, X + 7, height)
            End If
            If (GetEncoding(i) And 4) = 4 Then
                g.DrawLine(Pens.Black, X + 8, 0, X + 8, height)
            End If
            If (GetEncoding(i) And 2) = 2 Then
                g.DrawLine(Pens.Black, X + 9, 0, X + 9, height)
            End If
            If (GetEncoding(i) And 1) = 1 Then
                g.DrawLine(Pens.Black, X + 10, 0, X + 10, height)
            End If

            X += 11
        Next

        ' The check value is drawn with the same bit test, directly after the last data symbol,
        ' and the fixed value 106 follows it.
        CheckDigit = GetCheckDigit(CodedString)

        If (GetEncoding(CheckDigit) And 1024) = 1024 Then
            g.DrawLine(Pens.Black, X, 0, X, height)
        End If
        If (GetEncoding(CheckDigit) And 512) = 512 Then
            g.DrawLine(Pens.Black, X + 1, 0, X + 1, height)
        End If
        If (GetEncoding(CheckDigit) And 256) = 256 Then
            g.DrawLine(Pens.Black, X + 2, 0, X + 2, height)
        End If
        If (GetEncoding(CheckDigit) And 128) = 128 Then
            g.DrawLine(Pens.Black, X + 3, 0, X + 3, height)
        End If
        If (GetEncoding(CheckDigit) And 64) = 64 Then
            g.DrawLine(Pens.Black, X + 4, 0, X + 4, height)
        End If
        If (GetEncoding(CheckDigit) And 32) = 32 Then
            g.DrawLine(Pens.Black, X + 5, 0, X + 5, height)
        End If
        If (GetEncoding(CheckDigit) And 16) = 16 Then
            g.DrawLine(Pens.Black, X + 6, 0, X + 6, height)
        End If
        If (GetEncoding(CheckDigit) And 8) = 8 Then
            g.DrawLine(Pens.Black, X + 7, 0, X + 7, height)
        End If
        If (GetEncoding(CheckDigit) And 4) = 4 Then
            g.DrawLine(Pens.Black, X + 8, 0, X + 8, height)
        End If
        If (GetEncoding(CheckDigit) And 2) = 2 Then
            g.DrawLine(Pens.Black, X + 9, 0, X + 9, height)
        End If
        If (GetEncoding(CheckDigit) And 1) = 1 Then
            g.DrawLine(Pens.Black, X + 10, 0, X + 10, height)
        End If

        X += 11
        CheckDigit = 106
        If (GetEncoding(CheckDigit) And 1024) = 1024 Then
            g.DrawLine(Pens.Black, X, 0, X, height)
        End If
        If (GetEncoding(CheckDigit) And 512) = 512 Then
            g.DrawLine(Pens.Black, X + 1, 0, X + 1, height)
        End If
        If (GetEncoding(CheckDigit) And 256) = 256 Then
            g.DrawLine(Pens.Black, X + 2, 0, X + 2, height)
        End If
        If (GetEncoding(CheckDigit) And 128) = 128 Then
            g.DrawLine(Pens.Black, X + 3, 0, X + 3, height)
        End If
        If (GetEncoding(CheckDigit) And 64) = 64 Then
            g.DrawLine(Pens.Black, X + 4, 0, X + 4, height)
        End If
        If (GetEncoding(CheckDigit) And 32) = 32 Then
            g.DrawLine(Pens.Black, X + 5, 0, X + 5, height)
        End If
        If (GetEncoding(CheckDigit) And 16) = 16 Then
            g.DrawLine(Pens.Black, X + 6, 0, X + 6, height)
        End If
        If (GetEncoding(CheckDigit) And 8) = 8 Then
            g.DrawLine(Pens.Black, X + 7, 0, X + 7, height)
        End If
        If (GetEncoding(CheckDigit) And 4) = 4 Then
            g.DrawLine(Pens.Black, X + 8, 0, X + 8, height)
        End If
        If (GetEncoding(CheckDigit) And 2) = 2 Then
            g.DrawLine(Pens.Black, X + 9, 0, X + 9, height)
        End If
        If (GetEncoding(CheckDigit) And 1) = 1 Then
            g.DrawLine(Pens.Black, X + 10, 0, X + 10, height)
        End If

        X += 11

        ' These two one-module bars are the 2 extra modules counted in the width.
        g.DrawLine(Pens.Black, X, 0, X, height)
        g.DrawLine(Pens.Black, X + 1, 0, X + 1, height)

        bm.SetResolution(100, 100)
        Return bm

    End Function

    ''' <summary>
    ''' The first entry counts once and entry x counts x times, and the sum is taken mod 103. For
    ''' {105, 12, 34, 56, 78}: 105 + 12 + 68 + 168 + 312 = 665, and 665 mod 103 = 47. An empty input
    ''' gives {104}, so the check value is 1.
    ''' </summary>
    Private Shared Function GetCheckDigit(ByVal CodedString() As Integer) As Integer
        Dim Summ As Integer = CodedString(0)
        For x As Integer = 1 To CodedString.Length - 1
            Summ = Summ + (CodedString(x) * x)
        Next
        Return Summ Mod 103
    End Function

    ''' <summary>
    ''' Returns True when every character is an ASCII digit 48–57; an empty string also returns
    ''' True.
    ''' </summary>
    Private Shared Function CheckNumeric(ByVal Value As String) As Boolean
        For i As Integer = 0 To Value.Length - 1
            If Asc(Value(i)) < 48 Or Asc(Value(i)) > 57 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Makes the coded string to draw
    ''' </summary>
    ''' <param name="Code">String to get the coded string for</param>
    ''' <returns>Coded string</returns>
    Private Shared Function MakeCodedString(ByVal Code As String) As Integer()
        ' Null is treated as empty, which yields only the starting value 104.
        If Code Is Nothing Then Code = String.Empty
        Dim CharacterSet As Code128CharacterSet = Code128CharacterSet.SetB
        Dim Out As New ArrayList
        ' Set C is chosen at the start only when the first six characters are all digits. The
        ' first entry, 104 for set B or 105 for set C, records that choice.
        If Code.Length >= 6 Then
            If CheckNumeric(Left(Code, 6)) Then CharacterSet = Code128CharacterSet.SetC
        End If
        Out.Add(If(CharacterSet = Code128CharacterSet.SetB, 104, 105))
        For i As Integer = 0 To Code.Length - 1
            ' The range check runs on each position the loop visits; the second digit of a set C
            ' pair is covered by CheckNumeric.
            If Asc(Code(i)) < 32 OrElse Asc(Code(i)) > 126 Then Return Nothing
            ' ReSharper disable RedundantIfElseBlock
            If CharacterSet = Code128CharacterSet.SetB Then
                ' In set B the encoder switches to set C, adding 99, only when six digits follow,
                ' so shorter digit runs stay one character per symbol.
                If Code.Substring(i).Length >= 6 Then
                    If CheckNumeric(Code.Substring(i, 6)) Then
                        CharacterSet = Code128CharacterSet.SetC
                        Out.Add(99)
                    End If
                End If
            Else
                ' Set C returns to set B, adding 100, when the next two characters are not both
                ' digits or only one remains. For "1234567" this gives 105, 12, 34, 56, then 100
                ' and 23 for the final "7".
                If Code.Substring(i).Length >= 2 Then
                    If Not CheckNumeric(Code.Substring(i, 2)) Then
                        CharacterSet = Code128CharacterSet.SetB
                        Out.Add(100)
                    End If
                Else
                    CharacterSet = Code128CharacterSet.SetB
                    Out.Add(100)
                End If
            End If
            ' ReSharper restore RedundantIfElseBlock

            If CharacterSet = Code128CharacterSet.SetB Then
                Out.Add(GetValue(Code.Substring(i, 1), CharacterSet))
            Else
                ' A set C value consumes two characters, so i is advanced once here and once more
                ' by the For loop.
                Out.Add(GetValue(Code.Substring(i, 2), CharacterSet)) : i += 1
            End If

        Next

        Return DirectCast(Out.ToArray(GetType(Int32)), Int32())
    End Function
    ''' <summary>
    ''' Gets the value for the specific character
    ''' </summary>
    ''' <param name="Character">Value to find</param>
    ''' <param name="CharacterSet">Current character set</param>
    ''' <returns>Decimal value of string</returns>
    Private Shared Function GetValue(ByVal Character As String, ByVal CharacterSet As Code128CharacterSet) As Integer
        ' Set B maps a character to its code minus 32 ("A", 65, gives 33), covering 0–94; set C
        ' parses the two-digit pair, giving 0–99.
        Select Case CharacterSet
            Case Code128CharacterSet.SetB
                Return CInt(Asc(Character) - 32)
            Case Code128CharacterSet.SetC
                Return CInt(Character)
        End Select
    End Function
    ''' <summary>
    ''' Gets the integer representation of the encoding for the specific barcode index
    ''' </summary>
    ''' <param name="value">Value to find</param>
    ''' <returns>Encoding of the value</returns>
    Private Shared Function GetEncoding(ByVal value As Integer) As Integer
        ' Indexes 0 through 106 are valid; any other value throws IndexOutOfRangeException.
        Dim values() As Integer = New Integer(106) {1740, 1644, 1638, 1176, 1164, 1100, 1224, 1220, 1124, 1608, _
        1604, 1572, 1436, 1244, 1230, 1484, 1260, 1254, 1650, 1628, _
        1614, 1764, 1652, 1902, 1868, 1836, 1830, 1892, 1844, 1842, _
        1752, 1734, 1590, 1304, 1112, 1094, 1416, 1128, 1122, 1672, _
        1576, 1570, 1464, 1422, 1134, 1496, 1478, 1142, 1910, 1678, _
        1582, 1768, 1762, 1774, 1880, 1862, 1814, 1896, 1890, 1818, _
        1914, 1602, 1930, 1328, 1292, 1200, 1158, 1068, 1062, 1424, _
        1412, 1232, 1218, 1076, 1074, 1554, 1616, 1978, 1556, 1146, _
        1340, 1212, 1182, 1508, 1268, 1266, 1956, 1940, 1938, 1758, _
        1782, 1974, 1400, 1310, 1118, 1512, 1506, 1960, 1954, 1502, _
        1518, 1886, 1966, 1668, 1680, 1692, 1594}
        Return values(value)
    End Function
    ''' <summary>
    ''' Defines characters sets for use in the class for Code 128
    ''' </summary>
    Private Enum Code128CharacterSet
        ''' <summary>
        ''' Character set B
        ''' </summary>
        SetB = 0
        ''' <summary>
        ''' Character set C
        ''' </summary>
        SetC = 1
    End Enum
End Class
