' Result of GetNextPurchaseInfo; DateTime stays Nothing when no date is reported.
Public Class NextPurchaseInfo
    Public DateTime As System.Nullable(Of Date)
    Public Count As Decimal
    Public Confirmed As Boolean
End Class
