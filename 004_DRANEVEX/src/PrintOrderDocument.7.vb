' Decides whether a document line should print for an order, summarises order-history lines into
' ordered, delivered and remaining quantities, and defines event data for text messages and
' signatures. CheckRule turns each of the two rule operands into a literal, a property of the
' order, or a property read from each order line. It then passes each pair to CheckFields, which
' maps a comparison result onto the rule operator. GetDeliveryInfo runs one grouped query and
' builds a DeliveryInfo for each history line. Each DeliveryInfo loads its article, size/colour
' and order-line lists lazily on first access and keeps them.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.ComponentModel

Partial Public Class PrintOrderDocument

  ''' <summary>
  ''' The result is True when RuleField1 is empty, when a named property cannot be found, or when
  ''' anything inside the Try throws, because the empty Catch falls through to the final Return
  ''' True.
  ''' </summary>
  Private Function CheckRule(l As OrderDocument, o As Order) As Boolean
    ' i is the mode for operand 2 and mirrors p1: 0 means a literal or an order property, 1
    ' means any order line, and 2 means all order lines.
    Dim i As Integer
    Dim value1 As Object
    Dim pd1 As PropertyDescriptor
    ' p1 is the mode for operand 1, with the same meanings as i.
    Dim p1 As Integer
    Dim value2 As Object
    Dim pd2 As PropertyDescriptor

    ' returnerer true hvis det er ok at udskrive linjen
    If l.RuleField1 <> String.Empty Then
      Try
        ' A leading "=" marks a literal, so "=5" compares against the string "5", not a number.
        If l.RuleField1(0) = "=" Then
          value1 = l.RuleField1.Substring(1)
        Else
          If l.RuleField1.StartsWith("Orderlines.", StringComparison.CurrentCultureIgnoreCase) Then
            ' Substring(11) drops the 11 characters of "Orderlines.", so "Orderlines.Count"
            ' looks up "Count" with a case-insensitive search on OrderLine.
            pd1 = ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField1.Substring(11), True)
            If pd1 Is Nothing Then Return True
            p1 = 1
          ElseIf l.RuleField1.StartsWith("OrderlinesAll.", StringComparison.CurrentCultureIgnoreCase) Then
            ' 14 is the length of "OrderlinesAll.", and the rest is an OrderLine property name.
            pd1 = ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField1.Substring(14), True)
            If pd1 Is Nothing Then Return True
            p1 = 2
          Else
            ' With no prefix, the name is an Order property and is read once from o.
            pd1 = ObjectBase.GetItemProperties(GetType(Order)).Find(l.RuleField1, True)
            If pd1 Is Nothing Then Return True
            value1 = pd1.GetValue(o)
          End If
        End If
        ' An empty RuleField2 makes this indexing throw, and the Catch then lets the line print.
        If l.RuleField2(0) = "=" Then
          value2 = l.RuleField2.Substring(1)
        Else
          If l.RuleField2.StartsWith("Orderlines.", StringComparison.CurrentCultureIgnoreCase) Then
            pd2 = ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField2.Substring(11), True)
            If pd2 Is Nothing Then Return True
            i = 1
          ElseIf l.RuleField2.StartsWith("OrderlinesAll.", StringComparison.CurrentCultureIgnoreCase) Then
            pd2 = ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField2.Substring(14), True)
            If pd2 Is Nothing Then Return True
            i = 2
          Else
            pd2 = ObjectBase.GetItemProperties(GetType(Order)).Find(l.RuleField2, True)
            If pd2 Is Nothing Then Return True
            value2 = pd2.GetValue(o)
          End If
        End If
        ' A line-level operand must be re-read for each order line, while an order-level or
        ' literal operand keeps the value set above.
        If p1 > 0 OrElse i > 0 Then
          ' der skal løbes igennem alle ordrelinjerne
          For Each ol As OrderLine In o.OrderLines
            If p1 > 0 Then value1 = pd1.GetValue(ol)
            If i > 0 Then value2 = pd2.GetValue(ol)
            ' If either side uses "OrderlinesAll.", every line must match; otherwise the first
            ' matching line is enough. For example, with "Orderlines.Count" > "=0" and line
            ' counts 0 and 3, the result is True at the second line.
            If p1 = 2 OrElse i = 2 Then
              ' alle linjer skal begge være "sande"
              If Not CheckFields(value1, value2, l.RuleOperator) Then Return False
            Else
              ' en linje er nok
              If CheckFields(value1, value2, l.RuleOperator) Then Return True
            End If
          Next
          ' When the loop ends, all-mode means no line failed, which includes an order with no
          ' lines, so the result is True. Any-mode means no line matched, so the result is
          ' False.
          If p1 = 2 OrElse i = 2 Then Return True Else Return False
        End If
        ' Both operands are order-level or literal, so a single comparison decides.
        Return CheckFields(value1, value2, l.RuleOperator)
      Catch
      End Try
    End If
    Return True
  End Function

  ''' <summary>
  ''' Compare's result is tested only for 0, -1 and 1. Any operator outside the four cases leaves
  ''' the Select without a Return, so the Boolean default of False is returned.
  ''' </summary>
  Private Function CheckFields(value1 As [Object], value2 As [Object], RuleOperator As RuleOperator) As Boolean
    ' 0 = "lig med"
    ' 1 = "ikke lig med"
    ' 2 = "mindre end"
    ' 3 = "større end"
    Dim i As Integer = Compare(value1, value2)
    Select Case RuleOperator
      Case Is = PELLANOR.RuleOperator.Equal
        If i = 0 Then Return True Else Return False
      Case Is = PELLANOR.RuleOperator.NotEqual
        If i = 0 Then Return False Else Return True
      Case Is = PELLANOR.RuleOperator.LessThen
        If i = -1 Then Return True Else Return False
      Case Is = PELLANOR.RuleOperator.GreaterThen
        If i = 1 Then Return True Else Return False
    End Select
  End Function

End Class

''' <summary>
''' Holds one order-history line with its ordered count, price, discount, and the delivered and
''' remaining quantities summed across all orders that share the history.
''' </summary>
<ALTALIOClass("Article.ArticleNo,Description,Price,Discount,OrderedCount,DeliveredCount,Remainder", "", "Levering", "Leveringer")> _
Public Class DeliveryInfo
  ''' <summary>
  ''' This is the id of the matching line in the order passed to GetDeliveryInfo, or 0 when that
  ''' order has no line for this history line.
  ''' </summary>
  Private mOrderLineId As Integer
  ''' <summary>
  ''' The ohlid key links this history line to its order lines through OrderHistoryOrderLine and
  ''' filters both order-line lists.
  ''' </summary>
  Private mOhlId As Integer
  Private mArticleId As Integer
  Private mArticle As Article
  Private mSizeColorId As Integer
  Private mSizeColor As SizeColor
  Private mDescription As String
  Private mDeliveredOrderLines As SmartList(Of OrderLine)
  Private mRemainderOrderLines As SmartList(Of OrderLine)

  ''' <summary>
  ''' Leaves every id at 0, so the lazy properties load with id 0.
  ''' </summary>
  Public Sub New()
  End Sub


  ''' <summary>
  ''' Called by GetDeliveryInfo with values read from the query's columns.
  ''' </summary>
  Public Sub New(ohlId As Integer, _
  articleId As Integer, _
  sizeColorId As Integer, _
  description As String, _
  orderedCount As Decimal, _
  price As Decimal, _
  discount As Decimal, _
  deliveredCount As Decimal, _
  remainder As Decimal, _
   orderLineId As Integer)

    mOhlId = ohlId
    mArticleId = articleId
    mSizeColorId = sizeColorId
    mDescription = description
    Me.OrderedCount = orderedCount
    Me.Price = price
    Me.Discount = discount
    Me.DeliveredCount = deliveredCount
    Me.Remainder = remainder
    mOrderLineId = orderLineId
  End Sub

  <ALTALIOAttribute(PropertyType.Object, "", 100, "Vare")> _
  Public ReadOnly Property Article() As Article
    Get
      ' Built on first access from mArticleId and reused after that.
      If mArticle Is Nothing Then
        mArticle = New Article(mArticleId)
      End If
      Return mArticle
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Object, "", 100, "Frg/Str)")> _
  Public ReadOnly Property SizeColor() As SizeColor
    Get
      If mSizeColor Is Nothing Then
        mSizeColor = New SizeColor(mSizeColorId)
      End If
      Return mSizeColor
    End Get
  End Property

  <ALTALIOAttribute(, "", 100, "Beskrivelse")> _
  Public ReadOnly Property Description() As String
    Get
      Return mDescription
    End Get
  End Property

  ''' <summary>
  ''' OrderedCount is the history line's own count, while DeliveredCount and Remainder are sums
  ''' computed in SQL.
  ''' </summary>
  <ALTALIOAttribute(, "0.###", 70, "Bestilt")> _
  Public Property OrderedCount() As Decimal

  <ALTALIOAttribute(, "n", 70, "Pris")> _
  Public Property Price() As Decimal

  <ALTALIOAttribute(, "0.#", 70, "Rabatt")> _
  Public Property Discount() As Decimal

  <ALTALIOAttribute(, "0.###", 70, "Levert")> _
  Public Property DeliveredCount() As Decimal

  <ALTALIOAttribute(, "0.###", 70, "Rest")> _
  Public Property Remainder() As Decimal

  <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Leveringer")> _
  Public ReadOnly Property DeliveredOrderLines() As SmartList(Of OrderLine)
    Get
      If mDeliveredOrderLines Is Nothing Then
        ' Lists order lines linked to this history line whose order is flagged delivered, has
        ' ordertype 1, has ordertype 2 with an invoice number, or uses the delivered-order
        ' template. These are the same conditions as the delivered sum in GetDeliveryInfo.
        mDeliveredOrderLines = New SmartList(Of OrderLine)("OrderId in (select orderid from orderhistoryorder where delivered=1 union select orderid from orders where ordertype=1 or (ordertype=2 and invoiceno>0) or ordertemplateid=" & Setup.GetDeliveredOrderTemplateId & ") and OrderLineId in (select orderlineid from OrderHistoryOrderLine where ohlid=" & mOhlId & ")")
        ' The list is read-only for the user: no edits, additions or removals.
        mDeliveredOrderLines.AllowEdit = False
        mDeliveredOrderLines.AllowNew = False
        mDeliveredOrderLines.AllowRemove = False
      End If
      Return mDeliveredOrderLines
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Leveringer")> _
  Public ReadOnly Property RemainderOrderLines() As SmartList(Of OrderLine)
    Get
      If mRemainderOrderLines Is Nothing Then
        ' Lists lines in orders flagged not delivered that match none of the delivered
        ' conditions above.
        mRemainderOrderLines = New SmartList(Of OrderLine)("OrderId in (select orderid from orderhistoryorder where delivered=0) and orderid not in (select orderid from orders where ordertype=1 or (ordertype=2 and invoiceno>0) or ordertemplateid=" & Setup.GetDeliveredOrderTemplateId & ") and  OrderLineId in (select orderlineid from OrderHistoryOrderLine where ohlid=" & mOhlId & ")")
        mRemainderOrderLines.AllowEdit = False
        mRemainderOrderLines.AllowNew = False
        mRemainderOrderLines.AllowRemove = False
      End If
      Return mRemainderOrderLines
    End Get
  End Property

  Public Function GetOrderLineId() As Integer
    Return mOrderLineId
  End Function

  ''' <summary>
  ''' Returns one entry per history line in the history group that contains orderId, ordered by
  ''' sortorder.
  ''' </summary>
  Public Shared Function GetDeliveryInfo(orderId As Integer) As List(Of DeliveryInfo)
    Dim l As New List(Of DeliveryInfo)
    Using cn As New SqlConnection(Database.CurrentDatabase)
      cn.Open()
      ' Every order line linked to a history line is joined across all orders, and the co join
      ' keeps only the line in the requested order, so min gives its id. For example, a history
      ' line with count 10 that is linked to 4 in a delivered order and 6 in an open ordertype-0
      ' order gives ordered 10, delivered 4 and remainder 6.
      Dim cm As New SqlCommand("select isnull(min(co.orderlineid),0), orderhistory.sortorder, orderhistory.articleid, isnull(orderhistory.sizecolorid,0), isnull(orderhistory.description,''), isnull(orderhistory.count,0), isnull(orderhistory.price,0), isnull(orderhistory.discount,0), isnull(sum(case when orderhistoryorder.delivered=1 or orders.ordertype=1 or (orders.ordertype=2 and invoiceno>0) or orders.ordertemplateid=@DelTempId then orderlines.count end),0), isnull(sum(case when orderhistoryorder.delivered=0 and (orders.ordertype=0 or (orders.ordertype=2 and invoiceno=0)) and (orders.ordertemplateid is null or orders.ordertemplateid<>@DelTempId) then orderlines.count end),0), orderhistory.ohlid " & _
                               "from orderhistory " & _
                               "inner join orderhistoryorderline " & _
                               "on orderhistory.ohlid=orderhistoryorderline.ohlid " & _
                               "left join orderlines " & _
                               "on orderhistoryorderline.orderlineid=orderlines.orderlineid " & _
                               "left join orderhistoryorder " & _
                               "on orderlines.orderid=orderhistoryorder.orderid " & _
                               "left join orderlines as co " & _
                               "on co.orderlineid=orderlines.orderlineid " & _
                               "and co.orderid=@OrderId " & _
                               "left join orders " & _
                               "on orders.orderid=orderlines.orderid " & _
                               "where orderhistory.ohid=(select ohid from orderhistoryorder where orderid=@OrderId) " & _
                               "group by orderhistory.sortorder, orderhistory.articleid, orderhistory.sizecolorid, orderhistory.description, orderhistory.count, orderhistory.price, orderhistory.discount, orderhistory.ohlid " & _
                               "order by sortorder", cn)
      cm.Parameters.AddWithValue("OrderId", orderId)
      cm.Parameters.AddWithValue("@DelTempId", Setup.GetDeliveredOrderTemplateId())
      Dim dr As SqlDataReader = cm.ExecuteReader
      Do While dr.Read
        ' Column 10 is ohlid, 2 is articleid, 3 is sizecolorid, 4 is description, 5 to 9 are
        ' count, price, discount, delivered and remainder, and 0 is the order line id. Column 1,
        ' sortorder, only sets the order.
        l.Add(New DeliveryInfo(dr.GetInt32(10), dr.GetInt32(2), dr.GetInt32(3), dr.GetString(4), dr.GetDecimal(5), dr.GetDecimal(6), dr.GetDecimal(7), dr.GetDecimal(8), dr.GetDecimal(9), dr.GetInt32(0)))
      Loop
      dr.Close()
      cn.Close()
    End Using
    Return l
  End Function

End Class

''' <summary>
''' Carries the recipient numbers and message text for a text-message request.
''' </summary>
Public Class SendSMSEventArgs
  Inherits EventArgs

  Private mNumbers As List(Of String)
  Private mMessage As String

  Public Sub New(Numbers As List(Of String), Message As String)
    mNumbers = Numbers
    mMessage = Message
  End Sub

  Public ReadOnly Property Numbers As List(Of String)
    Get
      ' Numbers never returns Nothing: a null list passed in is replaced by an empty one on
      ' first read, and later reads return that same list.
      If mNumbers Is Nothing Then
        mNumbers = New List(Of String)
      End If
      Return mNumbers
    End Get
  End Property

  Public ReadOnly Property Message As String
    Get
      Return mMessage
    End Get
  End Property

End Class

''' <summary>
''' The fields are public and writable, so a handler can set the signature image and its bytes for
''' the raiser to read back.
''' </summary>
Public Class AskSignatureEventArgs
  Inherits EventArgs
  Public Signature As Image
  Public SignatureData() As Byte
  Public Sub New()
    MyBase.New()
  End Sub
End Class
