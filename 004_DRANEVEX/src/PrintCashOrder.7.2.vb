' Joins two text values with ", " only when neither is blank after trimming.
Imports C1.C1Pdf


Partial Public Class PrintCashOrder

    Private Function DivideByComma(value1 As String, value2 As String) As String

        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            DivideByComma = value1 + ", " + value2
        Else
            ' With one side blank, the result is the other side trimmed: "A " and "" give "A".
            DivideByComma = Trim(value1) + Trim(value2)
        End If

    End Function

End Class
