''' <summary>
''' Holds one line of a packing list: order number, an integer id, optional order and delivery
''' dates, article number, quantity, optional discount and price, supplier article number, size,
''' colour and currency code. It has no behaviour of its own. The nine-argument constructor sets
''' every property except Size, Color and CurrencyCode, which stay Nothing until assigned.
''' </summary>
Public Class PackingListLine

    Public Property OrderNo As String
    Public Property OurId As Integer
    Public Property OrderDate As Date?
    Public Property DeliveryDate As Date?
    Public Property ArticleNo As String
    Public Property Count As Decimal
    Public Property Discount As Decimal?
    Public Property Price As Decimal?
    Public Property SupplierArticleNo As String
    Public Property Size As String
    Public Property Color As String
    Public Property CurrencyCode As String

    Public Sub New()
    End Sub
    Public Sub New(OrderNo As String,
            OurId As Integer,
            OrderDate As Date?,
            DeliveryDate As Date?,
            ArticleNo As String,
            Count As Decimal,
            Discount As Decimal?,
            Price As Decimal?,
            SupplierArticleNo As String)
        Me.OrderNo = OrderNo
        Me.OurId = OurId
        Me.OrderDate = OrderDate
        Me.DeliveryDate = DeliveryDate
        Me.ArticleNo = ArticleNo
        Me.Count = Count
        Me.Discount = Discount
        Me.Price = Price
        Me.SupplierArticleNo = SupplierArticleNo
    End Sub

End Class
