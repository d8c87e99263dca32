' Holds one line of a supplier packing list as plain data, with no database code. The long
' constructor sets nine properties; Size, Color and CurrencyCode can only be set through their
' setters after construction. Dates, discount and price are nullable, so a missing value stays
' Nothing instead of becoming zero.
Option Explicit On

Public Class PackingListLine

   Public Sub New()
   End Sub

   Public Sub New(ByVal OrderNo As String, ByVal OurId As Integer, ByVal OrderDate As Nullable(Of DateTime), ByVal DeliveryDate As Nullable(Of DateTime), ByVal ArticleNo As String, ByVal Count As Decimal, ByVal Discount As Nullable(Of Decimal), ByVal Price As Nullable(Of Decimal), ByVal SupplierArticleNo As String)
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

   Public Property OrderNo As String
   Public Property OurId As Integer
   Public Property OrderDate As Nullable(Of DateTime)
   Public Property DeliveryDate As Nullable(Of DateTime)
   Public Property ArticleNo As String
   Public Property Count As Decimal
   Public Property Discount As Nullable(Of Decimal)
   Public Property Price As Nullable(Of Decimal)
   Public Property SupplierArticleNo As String
   Public Property Size As String
   Public Property Color As String
   Public Property CurrencyCode As String
End Class
