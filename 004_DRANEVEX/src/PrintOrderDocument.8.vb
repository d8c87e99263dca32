' Evaluates an order document's print rule against an order and its lines, builds per-line
' delivery summaries for the order history an order belongs to, and defines two event-argument
' carriers. CheckRule turns each side of a rule into a literal, an order property or an order-line
' property, then hands each pair of values to CheckFields, which maps a comparison result onto the
' rule operator. GetDeliveryInfo runs one grouped query and creates a DeliveryInfo per history
' line. Each DeliveryInfo loads its article, size/color and its delivered and remaining order
' lines on first access, then reuses them. The delivered/remaining split uses order flags, order
' types, invoice numbers and Setup.GetDeliveredOrderTemplateId.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR
Imports System.Drawing.Printing
Imports TPH.EZPosSDK
Imports System.Text

Partial Public Class PrintOrderDocument

#Region "CheckRule"
    ''' <summary>
    ''' Returns whether the rule stored on l holds for o. It also returns True when there is no
    ''' rule, when a named property cannot be found, or when any step throws, so a faulty rule
    ''' yields True rather than False.
    ''' </summary>
    Private Function CheckRule(ByVal l As OrderDocument, ByVal o As Order) As Boolean
        Dim ftype As Integer
        Dim ptype As Integer
        Dim fvalue As Object
        Dim pvalue As Object
        Dim pd As ComponentModel.PropertyDescriptor
        Dim pd1 As ComponentModel.PropertyDescriptor

        ' In Visual Basic, Nothing compares equal to String.Empty, so a missing rule also skips
        ' evaluation.
        If l.RuleField1 <> String.Empty Then
            Try
                ' A leading "=" makes the rest of the text a literal string; for example, "=5" is
                ' compared against the string "5".
                If l.RuleField1(0) = "=" Then
                    fvalue = l.RuleField1.Substring(1)
                Else
                    ' "Orderlines." is 11 characters long and "OrderlinesAll." is 14, which is why
                    ' Substring(11) and Substring(14) leave only the property name. ftype 1 means
                    ' any line may satisfy the rule; ftype 2 means every line must.
                    If l.RuleField1.StartsWith("Orderlines.", StringComparison.CurrentCultureIgnoreCase) Then
                        pd = PELLANOR.ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField1.Substring(11), True)
                        If pd Is Nothing Then Return True
                        ftype = 1
                    ElseIf l.RuleField1.StartsWith("OrderlinesAll.", StringComparison.CurrentCultureIgnoreCase) Then
                        pd = PELLANOR.ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField1.Substring(14), True)
                        If pd Is Nothing Then Return True
                        ftype = 2
                    Else
                        pd = PELLANOR.ObjectBase.GetItemProperties(GetType(Order)).Find(l.RuleField1, True)
                        If pd Is Nothing Then Return True
                        ' A plain name is an order property, read once here and not per line.
                        fvalue = pd.GetValue(o)
                    End If
                End If

                ' An empty or missing RuleField2 makes this index throw, and the Catch then turns
                ' the whole rule into True.
                If l.RuleField2(0) = "=" Then
                    pvalue = l.RuleField2.Substring(1)
                Else
                    If l.RuleField2.StartsWith("Orderlines.", StringComparison.CurrentCultureIgnoreCase) Then
                        pd1 = PELLANOR.ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField2.Substring(11), True)
                        If pd1 Is Nothing Then Return True
                        ptype = 1
                    ElseIf l.RuleField2.StartsWith("OrderlinesAll.", StringComparison.CurrentCultureIgnoreCase) Then
                        pd1 = PELLANOR.ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.RuleField2.Substring(14), True)
                        If pd1 Is Nothing Then Return True
                        ptype = 2
                    Else
                        pd1 = PELLANOR.ObjectBase.GetItemProperties(GetType(Order)).Find(l.RuleField2, True)
                        If pd1 Is Nothing Then Return True
                        pvalue = pd1.GetValue(o)
                    End If
                End If

                ' Inside the loop only the per-line side is re-read for each line; a literal or
                ' order-level side keeps the value set above.
                If ftype > 0 OrElse ptype > 0 Then
                    For Each ol As OrderLine In o.OrderLines
                        If ftype > 0 Then fvalue = pd.GetValue(ol)
                        If ptype > 0 Then pvalue = pd1.GetValue(ol)
                        ' If either side is "all", the whole rule is all-mode; for example, ftype
                        ' 1 with ptype 2 requires every line to match.
                        If ftype = 2 OrElse ptype = 2 Then
                            'All must be true
                            If CheckFields(fvalue, pvalue, l.RuleOperator) Then
                                Continue For
                            Else
                                Return False
                            End If
                        Else
                            'Any orderline must be true
                            If CheckFields(fvalue, pvalue, l.RuleOperator) Then
                                Return True
                            End If
                        End If
                    Next
                    ' The loop ended without an early return. In all-mode that means no line
                    ' failed, so the result is True, even for an order with no lines. In any-mode
                    ' no line matched, so the result is False.
                    If ftype = 2 OrElse ptype = 2 Then Return True
                    Return False
                Else

                    Return CheckFields(fvalue, pvalue, l.RuleOperator)
                End If

            Catch ex As Exception
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only the exact Compare results -1, 0 and 1 are recognised, so for LessThan a result of -2
    ''' gives False. An operator not listed falls through to Return Nothing, which converts to
    ''' False.
    ''' </summary>
    Private Function CheckFields(ByVal value1 As Object, _
                                 ByVal value2 As Object, _
                                 ByVal RuleOperator As PELLANOR.RuleOperator) As Boolean

        Dim cr As Integer

        cr = Compare(value1, value2)
        Select Case RuleOperator
            Case PELLANOR.RuleOperator.Equals
                If cr = 0 Then Return True Else Return False
            Case PELLANOR.RuleOperator.NotEquals
                If cr = 0 Then Return False Else Return True
            Case PELLANOR.RuleOperator.LessThan
                If cr = -1 Then Return True Else Return False
            Case PELLANOR.RuleOperator.GreatherThan
                If cr = 1 Then Return True Else Return False
        End Select
        Return Nothing

    End Function
#End Region

End Class

''' <summary>
''' Holds one order-history line with its ordered, delivered and remaining quantities, as built by
''' GetDeliveryInfo.
''' </summary>
<ALTALIOClassAttribute("Article.ArticleNo,Description,Price,Discount,OrderedCount,DeliveredCount,Remainder", , "Levering", "Leveringer")> _
Public Class DeliveryInfo

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The argument order differs from the query's column order; GetDeliveryInfo maps each column
    ''' explicitly.
    ''' </summary>
    Public Sub New(ByVal ohlId As Integer, ByVal articleId As Integer, ByVal sizeColorId As Integer, ByVal description As String, ByVal orderedCount As Decimal,
                   ByVal price As Decimal, ByVal discount As Decimal, ByVal deliveredCount As Decimal, ByVal remainder As Decimal,
                   ByVal orderLineId As Integer)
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

    <ALTALIOAttribute(PropertyType.ComplexType, , 100, "Vare")> _
    Public ReadOnly Property Article As Article
        Get
            ' The article is loaded by id on first access and then reused for this instance.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleId)
            End If
            Return mArticle
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ComplexType, , 100, "Frg/Str)")> _
    Public ReadOnly Property SizeColor As SizeColor
        Get
            If mSizeColor Is Nothing Then
                mSizeColor = New SizeColor(mSizeColorId)
            End If
            Return mSizeColor
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SimpleType, , 100, "Beskrivelse")> _
    Public ReadOnly Property Description As String
        Get
            Return mDescription
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SimpleType, "0.###", 70, "Bestilt")> _
    Public Property OrderedCount As Decimal

    <ALTALIOAttribute(PropertyType.SimpleType, "n", 70, "Pris")> _
    Public Property Price As Decimal

    <ALTALIOAttribute(PropertyType.SimpleType, "0.#", 70, "Rabatt")> _
    Public Property Discount As Decimal

    <ALTALIOAttribute(PropertyType.SimpleType, "0.###", 70, "Levert")> _
    Public Property DeliveredCount As Decimal

    <ALTALIOAttribute(PropertyType.SimpleType, "0.###", 70, "Rest")> _
    Public Property Remainder As Decimal

    <ALTALIOAttribute(PropertyType.ComplexTypes, , 100, "Leveringer")>
    Public ReadOnly Property DeliveredOrderLines As SmartList(Of OrderLine)
        Get
            If mDeliveredOrderLines Is Nothing Then
                ' Selects the order lines tied to this history line (mOhlId) whose orders count as
                ' delivered: flagged delivered in the history, order type 1, type 2 with an
                ' invoice number above 0, or the delivered template. The list is read-only and
                ' built once, so later changes are not seen by this instance.
                mDeliveredOrderLines = New SmartList(Of OrderLine)("OrderId in (select orderid from orderhistoryorder where delivered=1 union select orderid from orders where ordertype=1 or (ordertype=2 and invoiceno>0) or ordertemplateid=" & Setup.GetDeliveredOrderTemplateId & ") and OrderLineId in (select orderlineid from OrderHistoryOrderLine where ohlid=" & mOhlId & ")")
                mDeliveredOrderLines.AllowEdit = False
                mDeliveredOrderLines.AllowNew = False
                mDeliveredOrderLines.AllowRemove = False
            End If
            Return mDeliveredOrderLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ComplexTypes, , 100, "Leveringer")>
    Public ReadOnly Property RemainderOrderLines As SmartList(Of OrderLine)
        Get
            If mRemainderOrderLines Is Nothing Then
                ' Selects the lines tied to this history line whose orders are flagged not
                ' delivered and match none of the delivered conditions used above. Like the
                ' delivered list, it is read-only and cached.
                mRemainderOrderLines = New SmartList(Of OrderLine)("OrderId in (select orderid from orderhistoryorder where delivered=0) and orderid not in (select orderid from orders where ordertype=1 or (ordertype=2 and invoiceno>0) or ordertemplateid=" & Setup.GetDeliveredOrderTemplateId & ") and  OrderLineId in (select orderlineid from OrderHistoryOrderLine where ohlid=" & mOhlId & ")")
                mRemainderOrderLines.AllowEdit = False
                mRemainderOrderLines.AllowNew = False
                mRemainderOrderLines.AllowRemove = False
            End If
            Return mRemainderOrderLines
        End Get
    End Property

    Private mOrderLineId As Integer
    Private mOhlId As Integer
    Private mArticleId As Integer
    Private mArticle As Article
    Private mSizeColorId As Integer
    Private mSizeColor As SizeColor
    Private mDescription As String
    Private mDeliveredOrderLines As SmartList(Of OrderLine)
    Private mRemainderOrderLines As SmartList(Of OrderLine)

    ''' <summary>
    ''' Returns the linked order line belonging to the order passed to GetDeliveryInfo, or 0 when
    ''' that order has no line for this history entry.
    ''' </summary>
    Public Function GetOrderLineId() As Integer
        Return mOrderLineId
    End Function

    ''' <summary>
    ''' Returns one DeliveryInfo per line of the order history that contains orderId, in sort order.
    ''' If the order is not in any history, the list is empty.
    ''' </summary>
    Public Shared Function GetDeliveryInfo(ByVal orderId As Integer) As List(Of DeliveryInfo)
        Dim res As New List(Of DeliveryInfo)
        Using cn As New SqlConnection(Database.CurrentDatabase)
            cn.Open()
            ' Each history line is joined to all its linked order lines. Their counts are summed
            ' into a delivered total and a pending total, using the same order conditions as the
            ' two lists above. For example, a line ordered as 10 with linked lines of 4 (invoiced)
            ' and 6 (pending) gives 4 delivered and 6 remaining. The co join only matches lines of
            ' the requested order, so min(co.orderlineid) picks that order's line or 0.
            Dim cmd As New SqlCommand("select isnull(min(co.orderlineid),0), orderhistory.sortorder, orderhistory.articleid, isnull(orderhistory.sizecolorid,0), isnull(orderhistory.description,''), isnull(orderhistory.count,0), isnull(orderhistory.price,0), isnull(orderhistory.discount,0), isnull(sum(case when orderhistoryorder.delivered=1 or orders.ordertype=1 or (orders.ordertype=2 and invoiceno>0) or orders.ordertemplateid=@DelTempId then orderlines.count end),0), isnull(sum(case when orderhistoryorder.delivered=0 and (orders.ordertype=0 or (orders.ordertype=2 and invoiceno=0)) and (orders.ordertemplateid is null or orders.ordertemplateid<>@DelTempId) then orderlines.count end),0), orderhistory.ohlid from orderhistory inner join orderhistoryorderline on orderhistory.ohlid=orderhistoryorderline.ohlid left join orderlines on orderhistoryorderline.orderlineid=orderlines.orderlineid left join orderhistoryorder on orderlines.orderid=orderhistoryorder.orderid left join orderlines as co on co.orderlineid=orderlines.orderlineid and co.orderid=@OrderId left join orders on orders.orderid=orderlines.orderid where orderhistory.ohid=(select ohid from orderhistoryorder where orderid=@OrderId) group by orderhistory.sortorder, orderhistory.articleid, orderhistory.sizecolorid, orderhistory.description, orderhistory.count, orderhistory.price, orderhistory.discount, orderhistory.ohlid order by sortorder", cn)
            cmd.Parameters.AddWithValue("OrderId", orderId)
            cmd.Parameters.AddWithValue("@DelTempId", Setup.GetDeliveredOrderTemplateId)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Do While dr.Read
                ' Column 10 is the history line id and column 0 is the order line id of the
                ' requested order. Column 1 (sortorder) is used only for ordering.
                res.Add(New DeliveryInfo(dr.GetInt32(10), dr.GetInt32(2), dr.GetInt32(3), dr.GetString(4), dr.GetDecimal(5), dr.GetDecimal(6), dr.GetDecimal(7), dr.GetDecimal(8), dr.GetDecimal(9), dr.GetInt32(0)))
            Loop
            dr.Close()
            cn.Close()
        End Using
        Return res
    End Function

End Class

Public Class SendSMSEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The caller's list is stored by reference, not copied.
    ''' </summary>
    Public Sub New(ByVal Numbers As List(Of String), ByVal Message As String)
        Me.mNumbers = Numbers
        Me.mMessage = Message
    End Sub

    Public ReadOnly Property Numbers As List(Of String)
        Get
            ' Numbers never returns Nothing, even when the constructor received Nothing; an empty
            ' list is created and kept instead.
            If mNumbers Is Nothing Then mNumbers = New List(Of String)
            Return mNumbers
        End Get
    End Property
    Private mNumbers As List(Of String)

    Public ReadOnly Property Message As String
        Get
            Return mMessage
        End Get
    End Property
    Private mMessage As String

End Class

Public Class AskSignatureEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Both fields are public and writable, and they stay Nothing until something assigns them.
    ''' </summary>
    Public Signature As System.Drawing.Image
    Public SignatureData() As Byte

End Class
