' Conversions between strings, bytes and hex used by CryptMisc (one byte per character, Latin-1).
Public NotInheritable Class GeneralConvert

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Code page 28591 is ISO-8859-1: each character U+0000 to U+00FF maps to the byte of the same
    ''' value and back, so byte arrays pass through strings unchanged.
    ''' </summary>
    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    Public Shared Function String2Bytes(ByVal sData As String) As Byte()
        Return Latin1.GetBytes(sData)
    End Function

    Public Shared Function Int2Hex(ByVal iValue As Int32) As String
        ' Always eight uppercase digits, with two's complement for negatives: 255 gives "000000FF"
        ' and -1 gives "FFFFFFFF".
        Return iValue.ToString("X8")
    End Function

    Public Shared Function Bytes2Hex(ByVal sData As Byte()) As String
        ' BitConverter gives "0A-FF", which becomes "0AFF", the form Hex2Bytes reads back.
        Return BitConverter.ToString(sData).Replace("-", "")
    End Function

    ' Returns the text before sDelimiter and leaves in sData what follows it (all of sData when it is not found).
    Public Shared Function CutString(ByRef sData As String, ByVal sDelimiter As String) As String
        ' Ordinal, so the culture cannot change matches: "a;b;c" with ";" returns "a" and leaves
        ' "b;c". An empty delimiter matches at 0, returning "" with sData unchanged.
        Dim iPos As Int32 = sData.IndexOf(sDelimiter, StringComparison.Ordinal)
        If iPos < 0 Then
            CutString = sData : sData = ""
        Else
            CutString = sData.Substring(0, iPos) : sData = sData.Substring(iPos + sDelimiter.Length)
        End If
    End Function

    Public Shared Function Bytes2String(ByVal sData As Byte()) As String
        If sData Is Nothing Then Return ""
        Return Latin1.GetString(sData)
    End Function

    ' Numbers travel big-endian (as MTMSCommand sends an Integer); Bytes2* read any length.
    Private Shared Function Number2Bytes(ByVal lValue As Long, ByVal iLen As Int32) As Byte()
        ' Filled from the end so the lowest byte lands last: 258 with iLen 2 gives {01, 02}.
        ' Higher bytes are dropped, and -2 as Int16, sign-extended, gives {FF, FE}.
        Dim sData(iLen - 1) As Byte
        For i As Int32 = iLen - 1 To 0 Step -1
            sData(i) = CByte(lValue And &HFF) : lValue >>= 8
        Next
        Return sData
    End Function

    Public Shared Function Bytes2Long(ByVal sData As Byte()) As Long
        Dim lValue As Long
        For Each b As Byte In sData
            ' Bytes are read unsigned and shifted in: {01, 00} gives 256 and an empty array gives
            ' 0. Of a longer array only the last eight bytes count.
            lValue = (lValue << 8) Or b
        Next
        Return lValue
    End Function

    Public Shared Function Byte2Bytes(ByVal iValue As Byte) As Byte()
        Return New Byte() {iValue}
    End Function

    Public Shared Function Short2Bytes(ByVal iValue As Int16) As Byte()
        Return Number2Bytes(iValue, 2)
    End Function

    Public Shared Function Int2Bytes(ByVal iValue As Int32) As Byte()
        Return Number2Bytes(iValue, 4)
    End Function

    Public Shared Function Long2Bytes(ByVal lValue As Long) As Byte()
        Return Number2Bytes(lValue, 8)
    End Function

    Public Shared Function Bytes2Short(ByVal sData As Byte()) As Int16
        ' The mask keeps 0 to 65535, and ToInt16 rereads the low two bytes as signed: {FF, FE}
        ' gives 65534, then -2.
        Return BitConverter.ToInt16(BitConverter.GetBytes(CInt(Bytes2Long(sData) And &HFFFF)), 0)
    End Function

    Public Shared Function Bytes2Int(ByVal sData As Byte()) As Int32
        Return BitConverter.ToInt32(BitConverter.GetBytes(Bytes2Long(sData) And &HFFFFFFFFL), 0)
    End Function

    ' Four bytes at iPos, big-endian (bBigEndian) or little-endian.
    Public Shared Function Bytes2Int(ByVal sData As Byte(), ByVal bBigEndian As Boolean, ByVal iPos As Int32) As Int32
        Dim sTmp(3) As Byte
        System.Buffer.BlockCopy(sData, iPos, sTmp, 0, 4)
        ' Reversing puts a little-endian value into the big-endian order that Bytes2Int reads.
        If Not bBigEndian Then Array.Reverse(sTmp)
        Return Bytes2Int(sTmp)
    End Function

    ' A date travels as its ticks (8 bytes).
    Public Shared Function Bytes2DateTime(ByVal sData As Byte()) As Date
        Return New Date(Bytes2Long(sData))
    End Function

    Public Shared Function Hex2Bytes(ByVal sHex As String) As Byte()
        ' Integer halving ignores an odd last character, and an empty string gives an empty array;
        ' a non-hex pair makes Convert.ToByte throw.
        Dim sData(sHex.Length \ 2 - 1) As Byte
        For i As Int32 = 0 To sData.Length - 1
            sData(i) = Convert.ToByte(sHex.Substring(2 * i, 2), 16)
        Next
        Return sData
    End Function

    Public Shared Function Byte2Hex(ByVal iValue As Byte) As String
        Return iValue.ToString("X2")
    End Function

    Public Shared Function BytesCat(ByVal sData1 As Byte(), ByVal sData2 As Byte()) As Byte()
        Dim sData(sData1.Length + sData2.Length - 1) As Byte
        System.Buffer.BlockCopy(sData1, 0, sData, 0, sData1.Length)
        System.Buffer.BlockCopy(sData2, 0, sData, sData1.Length, sData2.Length)
        Return sData
    End Function

    ' Pads sText with sFill at its end (Loppu) or its start (Etu) up to iLen characters.
    Public Shared Function TeeLoppuMerkki(ByVal sText As String, ByVal sFill As Char, ByVal iLen As Int32) As String
        ' PadRight never cuts: "AB" with "0" and 5 gives "AB000" here and "000AB" in TeeEtuMerkki;
        ' Nothing counts as "".
        Return If(sText, "").PadRight(iLen, sFill)
    End Function

    Public Shared Function TeeEtuMerkki(ByVal sText As String, ByVal sFill As Char, ByVal iLen As Int32) As String
        Return If(sText, "").PadLeft(iLen, sFill)
    End Function

End Class
