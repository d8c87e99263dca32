' Plain data holder for one order line: the article and size/colour it refers to, the count,
' optional price, discount and amount, and its alternatives.
Namespace WaiterApp.Models
    Public Class OrderLine

        ''' <summary>
        ''' Nullable, so a line can exist without an Id.
        ''' </summary>
        Property Id As Integer?
        Public Property ArticleId As Integer
        Property SizeColorId As Integer
        Property ArticleNo As String
        Property Description As String

        ''' <summary>
        ''' Decimal rather than Integer, so the count can be fractional.
        ''' </summary>
        Property Count As Decimal
        Property Price As Decimal?

        Property Discount As Decimal?

        Property Amount As Decimal?

        Property Info As String

        Property Alternatives As List(Of Alternative)
        Public Property RowVersion As String
        Public Property ExternalRef As String
        Public Property OrderLineRuleId As Integer?
    End Class

End Namespace
