' Adds a private helper to the PrintCashOrder class that merges two text values into one string.
Imports System.Data.SqlClient

Imports RestSharp
Imports Newtonsoft.Json


Partial Public Class PrintCashOrder

    Private Function DivideByComma(ByVal value1 As String, ByVal value2 As String) As String

        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            ' Both inputs keep their surrounding spaces here, so " a" and "b " give " a, b ".
            Return value1 & ", " & value2
        End If

        ' If both values are blank, this returns an empty string.
        Return Trim(value1) & Trim(value2)

    End Function

End Class
