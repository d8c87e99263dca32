' Holds one logged order line; its VAT figures are derived from the gross Amount minus NetAmount,
' and its article is looked up by ArticleId only when first asked for.
Imports PELLANOR
Public Class LogOrderLine
    Public Id As Integer
    Public ArticleId As Integer
    Public Count As Decimal
    Public Amount As Decimal
    Public NetAmount As Decimal
    Public EmployeeId As Integer
    Public Description As String
    Public VatPercentage As Decimal
    Public DiscountAmount As Decimal
    Private mArticle As Article
    Public Function GetVatBase() As Decimal
        If VatPercentage = 0 Then Return NetAmount
        ' Back-calculates the base from the VAT: Amount 125, NetAmount 100 at 25 percent gives 25
        ' / 25 * 100 = 100; a zero rate returns NetAmount and avoids dividing by zero.
        Return ((Amount - NetAmount) / VatPercentage) * 100
    End Function
    Public Function GetArticle() As Article
        ' Reused after the first lookup; a Nothing result is looked up again on the next call.
        If mArticle Is Nothing Then mArticle = Cache(Of Article).GetID(ArticleId)
        Return mArticle
    End Function
    Public Function GetVatAmount() As Decimal
        Return Amount - NetAmount
    End Function
End Class
