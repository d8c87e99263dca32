' Types that the tax-free cheque message (Message.vb) names and the first commit lacks: the
' element names of a detailed amount's values, and the payment-method entry of the cheque details.
Namespace GlobalBlue

''' <summary>
''' Choice identifier of MessageChequeRequestChequeDetailsDetailedAmount.Items: the member names are
''' the element names listed on Items.
''' </summary>
<System.SerializableAttribute(), _
 System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema:=False)> _
Public Enum ItemsChoiceType
    DetailedGoodDescription
    GoodDescription
    GrossAmount
    ProductCode
    Quantity
    ReceiptDate
    ReceiptNumber
    UnitGrossAmount
    VATRate
End Enum

<System.SerializableAttribute(), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class MessageChequeRequestChequeDetailsPaymentMethod
End Class

End Namespace
