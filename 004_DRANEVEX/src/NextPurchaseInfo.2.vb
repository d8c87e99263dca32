''' <summary>
''' Result of GetNextPurchaseInfo: delivery date when known, open quantity, confirmed flag.
''' </summary>
Public Class NextPurchaseInfo
    Public DateTime As Date?
    Public Count As Decimal
    Public Confirmed As Boolean

End Class
