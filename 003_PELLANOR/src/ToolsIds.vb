' Ids that carry what kind of record they point at: the kind is put in front of the record's id as
' its first digit, so one list can hold ids of several tables (the waiter app's alternatives come
' from article groups, 1, and from articles, 2).
Partial Public Class Tools

    ''' <summary>
    ''' Puts prefix (1-9) in front of id as its first digit: PrependId(2, 35) is 235.
    ''' </summary>
    Public Shared Function PrependId(prefix As Integer, id As Integer) As Integer
        Return Integer.Parse(prefix.ToString(Globalization.CultureInfo.InvariantCulture) & id.ToString(Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Splits an id made by PrependId back into its prefix and the record's id: 235 gives (2, 35).
    ''' </summary>
    Public Shared Function GetPrependedValueAndId(value As Integer) As Tuple(Of Integer, Integer)
        Dim text As String = value.ToString(Globalization.CultureInfo.InvariantCulture)
        Return New Tuple(Of Integer, Integer)(Integer.Parse(text.Substring(0, 1)), If(text.Length > 1, Integer.Parse(text.Substring(1)), 0))
    End Function

End Class
