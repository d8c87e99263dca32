' Checks PELLANOR's database-free tools: the three barcode encoders and EAN check digits,
' SmartList filtering and restoring, Jaro_Winkler scores, and Encrypting round trips. Barcodes are
' judged by DarkColumns, which counts dark bars along the image's middle row.
Imports System.ComponentModel
Imports System.Drawing
Imports PELLANOR
Imports Xunit

''' <summary>PELLANOR's tools that need no database: barcodes, list filtering, fuzzy matching, encryption.</summary>
Public Class ToolTests
    ''' <summary>
    ''' Only opaque pixels darker than half brightness count. A blank image gives 0 and a solid one
    ''' gives the full width, and both fall outside the range the test allows.
    ''' </summary>
    Private Shared Function DarkColumns(bmp As Bitmap) As Integer
        Dim count = 0
        For x = 0 To bmp.Width - 1
            Dim pixel = bmp.GetPixel(x, bmp.Height \ 2)
            If pixel.A > 0 AndAlso pixel.GetBrightness() < 0.5 Then count += 1
        Next
        Return count
    End Function

    <Fact>
    Public Sub EachBarcodeKindIsDrawnFromItsValue()
        Dim short128 As Bitmap = Code128.GetCode128("ABC-123", 40, 1)
        ' All three encoders get height 40 and module width 1, and each image must keep that
        ' height.
        For Each bmp As Bitmap In {short128, Ean.GetEan13("400638133393", 40, 1), Interleaved2of5.Get2of5("12345678", 40, 1)}
            Assert.Equal(40, bmp.Height)
            Assert.InRange(DarkColumns(bmp), 10, bmp.Width - 10)
        Next
        ' Three more characters must give a wider image.
        Assert.True(Code128.GetCode128("ABC-123456", 40, 1).Width > short128.Width)
        ' Weights 1 and 3 alternate from the left: 4+0+0+18+3+24+1+9+3+9+9+9 = 89, and (10 - 89
        ' mod 10) mod 10 = 1.
        Assert.Equal("1", Ean.CheckDigit("400638133393"))
        Assert.True(Ean.IsGTIN13("4006381333931"))
        ' The same digits with a wrong check digit must be rejected.
        Assert.False(Ean.IsGTIN13("4006381333932"))
    End Sub

    Public Class Row
        Public Property Name As String
        Public Property Amount As Integer
    End Class

    <Fact>
    Public Sub SmartListFiltersByExpressionAndRestores()
        Dim list As New SmartList(Of Row)
        For Each n In {"Apple", "Banana", "Cherry", "Grape", "Pineapple"}
            list.Add(New Row With {.Name = n, .Amount = n.Length})
        Next
        Dim name = TypeDescriptor.GetProperties(GetType(Row))("Name")
        Dim amount = TypeDescriptor.GetProperties(GetType(Row))("Amount")
        ' Alternatives are separated by ";" and "*" is a wildcard. "Apple" matching "*apple" shows
        ' the match ignores case.
        list.SetFilter({New FilterExpression(FilterOperation.And, name, "*apple;Cherry")})
        Assert.Equal({"Apple", "Cherry", "Pineapple"}, list.Select(Function(r) r.Name))
        ' The lengths are Apple 5, Banana 6, Cherry 6, Grape 5 and Pineapple 9. Banana fits "6-9"
        ' but is still missing, so the new filter applies on top of the first: {Apple, Cherry,
        ' Pineapple} narrowed to {Cherry, Pineapple}.
        list.SetFilter({New FilterExpression(FilterOperation.And, amount, "6-9")})
        Assert.Equal({"Cherry", "Pineapple"}, list.Select(Function(r) r.Name))
        ' Removing the filter brings back all five rows.
        list.RemoveFilter()
        Assert.Equal(5, list.Count)
    End Sub

    <Fact>
    Public Sub JaroWinklerScoresSimilarNamesHigh()
        ' Equal apart from case scores a full 1.
        Assert.Equal(1.0F, Jaro_Winkler.GetDistance("Hansen", "HANSEN"))
        ' Two of three characters match with no transpositions, so the Jaro score is (2/3 + 2/3 +
        ' 1) / 3 ≈ 0.778, and the range allows no prefix bonus on top.
        Assert.InRange(Jaro_Winkler.GetDistance("abc", "abd"), 0.77F, 0.78F)
        Assert.True(Jaro_Winkler.GetDistance("Martha", "Marhta") > Jaro_Winkler.GetDistance("Martha", "Olsen"))
        Assert.Equal(0F, Jaro_Winkler.GetDistance("ab", "ab"))
    End Sub

    <Fact>
    Public Sub EncryptedValueDecryptsOnlyWithItsKey()
        Dim secret = Encrypting.Encrypt("Kontonummer 1234.56.78901", "nøkkel")
        Assert.NotEqual("Kontonummer 1234.56.78901", secret)
        Assert.Equal("Kontonummer 1234.56.78901", Encrypting.Decrypt(secret, "nøkkel"))
        ' An empty input decrypts to an empty string.
        Assert.Equal(String.Empty, Encrypting.Decrypt(String.Empty, "nøkkel"))
        ' A different key must fail with an exception rather than return text.
        Assert.ThrowsAny(Of Exception)(Function() Encrypting.Decrypt(secret, "annen"))
    End Sub
End Class
