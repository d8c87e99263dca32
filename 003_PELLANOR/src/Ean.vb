' Draws EAN-13 barcodes into bitmaps, and checks or computes EAN check digits. GetEan13 first
' completes the code with AttachCheckDigit. It then takes the Odd/Even pattern for the six left
' digits from the first digit through GetEncoding, and GetNumber turns each digit into seven bar
' columns. Guard lines, bars and the printed digits are drawn last. CheckDigit and IsGTIN13 are
' standalone helpers that use the same 3-and-1 weighting.
Imports System.Text.RegularExpressions

Public Class Ean


#Region "Enums"

    ''' <summary>
    ''' Selects how GetNumber turns a digit's stored pattern into bars: Odd uses it as stored, Even
    ''' reverses and inverts it, Right only inverts it.
    ''' </summary>
    Private Enum Encoding
        Odd
        Even
        Right
    End Enum

#End Region

#Region "Methods"

    ''' <summary>
    ''' Genereert een EAN-13 barcode
    ''' </summary>
    ''' <param name="Code">De EAN-code, 13 nummers moeten zijn opgegeven of 12 nummer (controle digit wordt automatisch toegevoegd)</param>
    Public Shared Function GetEan13(ByVal Code As String, ByVal Height As Integer, ByVal scale As Integer) As Drawing.Bitmap
        ' Bitmap van de afbeelding aanmaken
        Dim Bitmap As New Drawing.Bitmap(102 * scale, Height * scale)

        ' Als de code is geldige EAN-12 code, dan controle digit toevoegen
        If IsNumeric(Code) Then
            ' The input is padded or cut to 12 digits and a freshly computed check digit is
            ' appended, so Code always has 13 characters from here on; a 13-digit input has its
            ' last digit replaced.
            Code = AttachCheckDigit(Code)
            Dim Graphics As Drawing.Graphics = Drawing.Graphics.FromImage(Bitmap)
            ' Drawing uses unscaled units: the bitmap is 102*scale by Height*scale pixels and the
            ' transform maps one unit to scale pixels, so Height and all x positions below refer
            ' to the 102-unit layout.
            If scale > 1 Then
                ' schalen naar gevraagde hoogte
                Graphics.ScaleTransform(scale, scale)
            End If

            ' Eerste schtrepen begin van de barcode tekenen
            Graphics.DrawLine(Drawing.Pens.Black, 7, 0, 7, Height - 10)
            Graphics.DrawLine(Drawing.Pens.Black, 9, 0, 9, Height - 10)

            ' Code linker deel van de barcode
            Dim Encode() As Encoding = GetEncoding(Code(0))
            ' Code(0) is never drawn as bars; it only picks the Odd/Even pattern for digits 1 to
            ' 6.
            Dim Draw() As Byte
            ' Each digit takes seven one-unit columns from x=10, so digit 1 covers 10..16 and
            ' digit 6 covers 45..51. A 1 draws a bar down to Height-15, leaving room for the text,
            ' while guard lines reach Height-10.
            For y As Integer = 1 To 6
                Draw = GetNumber(Code(y), Encode(y - 1))
                For x As Integer = 0 To 6
                    If Draw(x) = 1 Then
                        Graphics.DrawLine(Drawing.Pens.Black, (y - 1) * 7 + x + 10, 0, (y - 1) * 7 + x + 10, Height - 15)
                    End If
                Next
            Next

            ' Tweede stuk van de barcode tekenen
            Graphics.DrawLine(Drawing.Pens.Black, 53, 0, 53, Height - 10)
            Graphics.DrawLine(Drawing.Pens.Black, 55, 0, 55, Height - 10)

            ' Code rechter deel van de barcode
            For y As Integer = 7 To 12
                ' Offset 15 places the right half after the centre guard at 53 and 55: digit 7
                ' starts at x=57 and digit 12 ends at 98, just before the end guard at 99.
                Draw = GetNumber(Code(y), Encoding.Right)
                For x As Integer = 0 To 6
                    If Draw(x) = 1 Then
                        Graphics.DrawLine(Drawing.Pens.Black, (y - 1) * 7 + x + 15, 0, (y - 1) * 7 + x + 15, Height - 15)
                    End If
                Next
            Next

            ' Laatste stuk van de barcode
            Graphics.DrawLine(Drawing.Pens.Black, 99, 0, 99, Height - 10)
            Graphics.DrawLine(Drawing.Pens.Black, 101, 0, 101, Height - 10)

            ' Tekst
            If scale > 1 Then
                ' The first digit is printed left of the start guard, the next six under the left
                ' half and the last six under the right half; positions differ slightly between
                ' scaled and unscaled output.
                Graphics.DrawString(Code(0), New Drawing.Font("Arial", 10), Drawing.Brushes.Black, -3, Height - 15)
                Graphics.DrawString(Code.Substring(1, 6), New Drawing.Font("Arial", 10), Drawing.Brushes.Black, 7, Height - 15)
                Graphics.DrawString(Code.Substring(7, 6), New Drawing.Font("Arial", 10), Drawing.Brushes.Black, 53, Height - 15)
            Else
                Graphics.DrawString(Code(0), New Drawing.Font("Arial", 10), Drawing.Brushes.Black, -2, Height - 15)
                Graphics.DrawString(Code.Substring(1, 6), New Drawing.Font("Arial", 10), Drawing.Brushes.Black, 9, Height - 15)
                Graphics.DrawString(Code.Substring(7, 6), New Drawing.Font("Arial", 10), Drawing.Brushes.Black, 55, Height - 15)
                ' Only unscaled bitmaps get their resolution set; scaled ones keep the default.
                Bitmap.SetResolution(100, 100)
            End If

        End If
        ' For a non-numeric code, the bitmap is returned blank at its full size.
        Return Bitmap
    End Function

    ''' <summary>
    ''' Eindigcijfer berekenen
    ''' </summary>
    ''' <param name="Code">De EAN-code, de laatste cijfer wordt toegevoegd als eindcijfer</param>
    Private Shared Function AttachCheckDigit(ByVal Code As String) As String
        ' Ervoor zorgen dat er 12 karakters in de waarde zitten
        Code = Code.PadLeft(12, "0"c).Substring(0, 12)

        ' Waarde berekenen
        Dim X As Integer
        ' Counting from 0, even positions weigh 1 and odd positions 3. Input "1" becomes
        ' "000000000001", whose only non-zero digit sits at position 11 and adds 3, so the check
        ' digit is 10-3=7 and the result is "0000000000017".
        For y As Integer = 0 To 11
            If y Mod 2 = 0 Then
                X += CDbl(Code.Substring(y, 1))
            Else
                X += CDbl(Code.Substring(y, 1)) * 3
            End If
        Next
        ' A sum that is already a multiple of 10 gives check digit 0 rather than 10, so exactly
        ' one character is appended.
        If X Mod 10 = 0 Then
            X = 0
        Else
            X = 10 - (X Mod 10)
        End If
        ' Eindigcijfer toevoegen
        Code &= X
        Return Code
    End Function

    ''' <summary>
    ''' Berekent het laatste cijfer van een EAN-Code
    ''' </summary>
    Public Shared Function CheckDigit(ByVal Code As String) As String
        ' Null, empty or non-numeric input yields an empty string instead of a digit.
        If Code Is Nothing OrElse Code.Length = 0 OrElse Not IsNumeric(Code) Then Return String.Empty

        Dim Count As Integer
        Dim Multiply As Integer = 3
        ' Digits are weighed from the right, starting at 3 and alternating with 1, so for 12
        ' digits this matches AttachCheckDigit. For "12": 2*3 + 1*1 = 7, giving 10-7 = 3, which is
        ' returned as text.
        For x As Integer = Code.Length - 1 To 0 Step -1
            Count += Char.GetNumericValue(Code(x)) * Multiply
            ' Flips the weight between 3 and 1 on each step.
            Multiply = 4 - Multiply
        Next

        ' Result veranderen in 0 als het een veelvoud is van 10
        If Count Mod 10 = 0 Then
            Count = 0
        Else
            Count = 10 - Count Mod 10
        End If

        ' Resultaat teruggeven
        Return Count

    End Function

    ''' <summary>
    ''' Accepts only exactly 13 digits and compares the last with the digit computed from the first
    ''' twelve. For 4006381333931 the odd positions sum to 23, times 3 gives 69, and the even
    ''' positions add 20 for 89. Then 89 mod 10 is 9, and 10-9 = 1 matches the last digit, so the
    ''' result is True.
    ''' </summary>
    Public Shared Function IsGTIN13(ByVal Value As String) As Boolean
        ' Als het niet een EAN-13 code is, geheel overslaan
        If Value.Length <> 13 Then Return False

        ' Controleren op niet-toegestane tekens
        Dim X As New Regex("[^0-9]")
        ' Rejects any character outside 0-9, including signs, spaces or decimal points.
        If X.IsMatch(Value) Then Return False

        ' Checksum berekenen
        Dim Checksum As Integer
        Checksum = Char.GetNumericValue(Value(1)) + _
         Char.GetNumericValue(Value(3)) + _
         Char.GetNumericValue(Value(5)) + _
         Char.GetNumericValue(Value(7)) + _
         Char.GetNumericValue(Value(9)) + _
         Char.GetNumericValue(Value(11))
        Checksum *= 3
        Checksum += Char.GetNumericValue(Value(0)) + _
        Char.GetNumericValue(Value(2)) + _
        Char.GetNumericValue(Value(4)) + _
        Char.GetNumericValue(Value(6)) + _
        Char.GetNumericValue(Value(8)) + _
        Char.GetNumericValue(Value(10))
        Checksum = Checksum Mod 10
        If Checksum = 0 Then
            Return Char.GetNumericValue(Value(12)) = Checksum
        Else
            Return Char.GetNumericValue(Value(12)) = (10 - Checksum Mod 10)
        End If

    End Function

    ''' <summary>
    ''' The first element is Odd in every case; any character other than 0-9 gives Nothing.
    ''' </summary>
    Private Shared Function GetEncoding(ByVal Number As Char) As Encoding()
        Select Case Number
            Case "0"c
                Return New Encoding() {Encoding.Odd, Encoding.Odd, Encoding.Odd, Encoding.Odd, Encoding.Odd, Encoding.Odd}
            Case "1"c
                Return New Encoding() {Encoding.Odd, Encoding.Odd, Encoding.Even, Encoding.Odd, Encoding.Even, Encoding.Even}
            Case "2"c
                Return New Encoding() {Encoding.Odd, Encoding.Odd, Encoding.Even, Encoding.Even, Encoding.Odd, Encoding.Even}
            Case "3"c
                Return New Encoding() {Encoding.Odd, Encoding.Odd, Encoding.Even, Encoding.Even, Encoding.Even, Encoding.Odd}
            Case "4"c
                Return New Encoding() {Encoding.Odd, Encoding.Even, Encoding.Odd, Encoding.Odd, Encoding.Even, Encoding.Even}
            Case "5"c
                Return New Encoding() {Encoding.Odd, Encoding.Even, Encoding.Even, Encoding.Odd, Encoding.Odd, Encoding.Even}
            Case "6"c
                Return New Encoding() {Encoding.Odd, Encoding.Even, Encoding.Even, Encoding.Even, Encoding.Odd, Encoding.Odd}
            Case "7"c
                Return New Encoding() {Encoding.Odd, Encoding.Even, Encoding.Odd, Encoding.Even, Encoding.Odd, Encoding.Even}
            Case "8"c
                Return New Encoding() {Encoding.Odd, Encoding.Even, Encoding.Odd, Encoding.Even, Encoding.Even, Encoding.Odd}
            Case "9"c
                Return New Encoding() {Encoding.Odd, Encoding.Even, Encoding.Even, Encoding.Odd, Encoding.Even, Encoding.Odd}
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' A character other than 0-9 keeps the all-zero pattern, so no bars are drawn for it. Each
    ''' case builds a new array, so the in-place reverse and inversion below never alter a later
    ''' call's result.
    ''' </summary>
    Private Shared Function GetNumber(ByVal Number As Char, ByVal Encoding As Encoding) As Byte()
        Dim X() As Byte = New Byte() {0, 0, 0, 0, 0, 0, 0}
        Select Case Number
            Case "0"c : X = New Byte() {0, 0, 0, 1, 1, 0, 1}
            Case "1"c : X = New Byte() {0, 0, 1, 1, 0, 0, 1}
            Case "2"c : X = New Byte() {0, 0, 1, 0, 0, 1, 1}
            Case "3"c : X = New Byte() {0, 1, 1, 1, 1, 0, 1}
            Case "4"c : X = New Byte() {0, 1, 0, 0, 0, 1, 1}
            Case "5"c : X = New Byte() {0, 1, 1, 0, 0, 0, 1}
            Case "6"c : X = New Byte() {0, 1, 0, 1, 1, 1, 1}
            Case "7"c : X = New Byte() {0, 1, 1, 1, 0, 1, 1}
            Case "8"c : X = New Byte() {0, 1, 1, 0, 1, 1, 1}
            Case "9"c : X = New Byte() {0, 0, 0, 1, 0, 1, 1}
        End Select
        Select Case Encoding
            Case Encoding.Odd
                Return X
            ' For "1": stored {0,0,1,1,0,0,1} reversed is {1,0,0,1,1,0,0}, and inverted
            ' {0,1,1,0,0,1,1}; Right instead gives {1,1,0,0,1,1,0}.
            Case Encoding.Even
                Array.Reverse(X)
                For y As Integer = 0 To 6
                    X(y) = X(y) Xor 1
                Next
                Return X
            Case Encoding.Right
                For y As Integer = 0 To 6
                    X(y) = X(y) Xor 1
                Next
                Return X
        End Select
        Return X
    End Function

#End Region

End Class
