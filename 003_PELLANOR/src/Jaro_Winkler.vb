''' <summary>
''' Scores how alike two strings are, from 0 to 1. Either string shorter than 3 characters scores 0.
''' Both strings are lowercased, and each character of the shorter one counts as a match at the same
''' index or at the first equal character within half the longer length minus one. Window matches
''' are also counted in halfVal. The score averages matches over each length with the share of
''' same-index matches, so "abc" against "abc" gives (1+1+1)/3 = 1.
''' </summary>
public Class Jaro_Winkler
    Public Shared Function GetDistance(ByRef str1 As String, ByRef str2 As String) As Single
        'Essa correcao e necessaria (Versao compativel - http://en.wikipedia.org/wiki/Jaro-Winkler_distance)

        Dim len1 As Integer = str1.Length, len2 As Integer = str2.Length, halfMatchRange As Integer
        Dim matchCount As Integer, shortStr As String, longStr As String
        If len1 < 3 OrElse len2 < 3 Then Return 0

        If len1 < len2 Then
            shortStr = str1.ToLower()
            longStr = str2.ToLower()
        Else
            shortStr = str2.ToLower()
            longStr = str1.ToLower()
            len1 = len2 : len2 = longStr.Length
        End If

        halfMatchRange = CInt(Math.Max(len1, len2) / 2 - 1)
        Dim low As Integer, hi As Integer, halfVal As Integer
        For i As Integer = 0 To len1 - 1
            If i < len2 AndAlso shortStr(i) = longStr(i) Then matchCount += 1 : Continue For
            low = i - halfMatchRange : If low < 0 Then low = 0
            hi = i + halfMatchRange : If hi > len2 - 1 Then hi = len2 - 1

            For j As Integer = low To hi
                If shortStr(i) = longStr(j) Then matchCount += 1 : halfVal += 1 : Exit For
            Next
        Next
        If matchCount = 0 Then Return 0.0F
        Return (matchCount / len1 + matchCount / len2 + (matchCount - halfVal) / matchCount) / 3.0
    End Function

End Class
