' Describes one order line with its article and size-colour ids, its count and optional price,
' discount and amount, free text, alternatives and an optional line rule.
Namespace WaiterApp.Models
Public Class OrderLine
    Public Property Id As Integer?
    Public Property ArticleId As Integer
    Public Property SizeColorId As Integer

    Public Property ArticleNo As String
    Public Property Description As String
    Public Property Count As Decimal
    ''' <summary>
    ''' Price, Discount and Amount are nullable and set separately; no code here derives Amount from
    ''' Count, Price or Discount.
    ''' </summary>
    Public Property Price As Decimal?
    Public Property Discount As Decimal?
    Public Property Amount As Decimal?

    Public Property Info As String

    Public Property Alternatives As List(Of Alternative)

    Public Property RowVersion As String

    Public Property ExternalRef As String

    ''' <summary>
    ''' Nullable, so a line can have no OrderLineRule.
    ''' </summary>
    Public Property OrderLineRuleId As Integer?
End Class
End Namespace
