''' <summary>
''' One VAT rate with its summed base and VAT amount, as filled by LogOrder.GetVatSpecification.
''' </summary>
Public Class LogVatSpecification
    Public Percentage As Decimal
    Public Base As Decimal
    Public Vat As Decimal
End Class
