' Conversions between strings, bytes and hex used by CryptMisc (one byte per character, Latin-1).
Public NotInheritable Class GeneralConvert

    Private Sub New()
    End Sub

    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    Public Shared Function String2Bytes(ByVal sData As String) As Byte()
        Return Latin1.GetBytes(sData)
    End Function

    Public Shared Function Int2Hex(ByVal iValue As Int32) As String
        Return iValue.ToString("X8")
    End Function

    Public Shared Function Bytes2Hex(ByVal sData As Byte()) As String
        Return BitConverter.ToString(sData).Replace("-", "")
    End Function

    ' Returns the text before sDelimiter and leaves in sData what follows it (all of sData when it is not found).
    Public Shared Function CutString(ByRef sData As String, ByVal sDelimiter As String) As String
        Dim iPos As Int32 = sData.IndexOf(sDelimiter, StringComparison.Ordinal)
        If iPos < 0 Then
            CutString = sData : sData = ""
        Else
            CutString = sData.Substring(0, iPos) : sData = sData.Substring(iPos + sDelimiter.Length)
        End If
    End Function

End Class
