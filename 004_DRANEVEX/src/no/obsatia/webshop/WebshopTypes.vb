' Message types and completion delegates of the web shop service that WebshopWSService and
' article name but that no other file of the reference holds: the article group and category
' links, an article alternative, the stock update with its per-warehouse details, and the size,
' colour, size/colour (with its stock per warehouse), manufacturer and product line records, and
' the result codes of an insert or update.
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace no.obsatia.webshop

    ' The result codes of an insert or update (insertUpdateResponse.operationResult): 0 is done,
    ' the others say whether to send again and when.
    Public Enum operationResult
        ''' <summary>
        ''' ok and success share the value 0, so comparing a result with either name gives the same
        ''' answer. Enum.ToString or GetName for 0 may return either name, so code must not depend
        ''' on that text.
        ''' </summary>
        ok = 0
        success = 0
        error_permanent = 1
        ''' <summary>
        ''' The temporary codes run from 2 to 4, so a test such as result &gt;=
        ''' error_temporary_tryAgainSoon catches every retry case, while 1 alone is the permanent
        ''' failure: a result of 3 passes that test, 1 does not.
        ''' </summary>
        error_temporary_tryAgainSoon = 2
        error_temporary_tryAgainLater = 3
        error_temporary_tryAgainTomorrow = 4
    End Enum

    ''' <summary>
    ''' Each property is written as an unqualified child element named after the property, so
    ''' property names are the names in the message.
    ''' </summary>
    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class articleGroup
        ''' <summary>
        ''' arcileGroupId and articleGroupId are separate elements; both are Integers with no
        ''' Specified companion, so each is always sent, as 0 when unset.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property arcileGroupId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property articleGroupId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property groupNumber As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property name As String
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property description As String
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property sortOrder As Integer
        ''' <summary>
        ''' XmlSerializer writes sortOrder only when sortOrderSpecified is True and sets the flag
        ''' when it reads the element, so sortOrder = 5 with the flag left False sends no sortOrder
        ''' at all.
        ''' </summary>
        <XmlIgnore> Public Property sortOrderSpecified As Boolean
        ''' <summary>
        ''' timestamp is a Long with no Specified flag, so it is always sent, as 0 when never
        ''' assigned.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property timestamp As Long
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class articleCategory
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property articleCategoryId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property categoryLevel As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property name As String
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class alternative
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property description As String
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property amountChange As Decimal
        ''' <summary>
        ''' amountChange follows the same Specified rule: even a change of 0 must set
        ''' amountChangeSpecified to reach the service, or the element is left out.
        ''' </summary>
        <XmlIgnore> Public Property amountChangeSpecified As Boolean
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class stockDetail
        ''' <summary>
        ''' Both fields are always written; a stockDetail with only count set sends warehouseId 0.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property warehouseId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property count As Integer
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class updateStock
        ''' <summary>
        ''' articleId, sizeColorId, count and timestamp have no Specified flag and are always sent,
        ''' as 0 when unset.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property articleId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property sizeColorId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property count As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property timestamp As Long
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property expectedDeliveryAmount As Integer
        ''' <summary>
        ''' The two expected-delivery values are optional: each reaches the XML only when its
        ''' Specified flag is True, and after reading, a False flag means the service sent no such
        ''' element.
        ''' </summary>
        <XmlIgnore> Public Property expectedDeliveryAmountSpecified As Boolean
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property expectedDeliveryDate As Date
        ''' <summary>
        ''' Setting expectedDeliveryDateSpecified without assigning a date sends Date's default
        ''' value, Date.MinValue.
        ''' </summary>
        <XmlIgnore> Public Property expectedDeliveryDateSpecified As Boolean
        ''' <summary>
        ''' confirmedDelivery has no Specified flag, so False is sent whenever it is not set.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property confirmedDelivery As Boolean
        ''' <summary>
        ''' The array is flattened: each entry becomes its own stockDetails element directly inside
        ''' updateStock, with no wrapper element, and a Nothing array writes none.
        ''' </summary>
        <XmlElement("stockDetails", Form:=XmlSchemaForm.Unqualified)> Public Property stockDetails As stockDetail()
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class size
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property sizeId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property name As String
        ''' <summary>
        ''' size, color and manufacturer each carry a Long timestamp that is always written.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property timestamp As Long
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class color
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property colorId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property code As String
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property name As String
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property timestamp As Long
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class manufacturer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property manufacturerId As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property name As String
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property timestamp As Long
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class productLine
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property id As Integer
        ''' <summary>
        ''' Unlike the other records, productLine makes id and number optional through their
        ''' Specified flags, so a productLine can be sent with neither of them, carrying only name.
        ''' </summary>
        <XmlIgnore> Public Property idSpecified As Boolean
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property number As Integer
        <XmlIgnore> Public Property numberSpecified As Boolean
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property name As String
    End Class

    <XmlType([Namespace]:="http://webservice.webshop.obsatia.no/")>
    Public Class sizeColor
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property sizeColorId As Integer
        ''' <summary>
        ''' size and color nest as child elements carrying their own fields; a size or color left
        ''' Nothing is left out of the element.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property size As size
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property color As color
        ''' <summary>
        ''' sizeColorInUse, stockCount and confirmedDelivery are value types without Specified flags
        ''' and are always sent.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property sizeColorInUse As Boolean
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property stockCount As Integer
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property info As String
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property timestamp As Long
        ''' <summary>
        ''' eans is flattened like stockDetails: one eans element per string, with no wrapper.
        ''' </summary>
        <XmlElement("eans", Form:=XmlSchemaForm.Unqualified)> Public Property eans As String()
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property expectedDeliveryAmount As Integer
        ''' <summary>
        ''' This is the same optional expected-delivery pair as in updateStock, governed by the two
        ''' Specified flags.
        ''' </summary>
        <XmlIgnore> Public Property expectedDeliveryAmountSpecified As Boolean
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property expectedDeliveryDate As Date
        <XmlIgnore> Public Property expectedDeliveryDateSpecified As Boolean
        <XmlElement(Form:=XmlSchemaForm.Unqualified)> Public Property confirmedDelivery As Boolean
        <XmlElement("stockDetails", Form:=XmlSchemaForm.Unqualified)> Public Property stockDetails As stockDetail()
    End Class

    ''' <summary>
    ''' There is one handler type per asynchronous web shop operation, each taking the sender and
    ''' that operation's own completion-argument type.
    ''' </summary>
    Public Delegate Sub sendImageColorCompletedEventHandler(ByVal sender As Object, ByVal e As sendImageColorCompletedEventArgs)
    Public Delegate Sub sendColorCompletedEventHandler(ByVal sender As Object, ByVal e As sendColorCompletedEventArgs)
    Public Delegate Sub sendSizeCompletedEventHandler(ByVal sender As Object, ByVal e As sendSizeCompletedEventArgs)
    Public Delegate Sub updatePackageInfoCompletedEventHandler(ByVal sender As Object, ByVal e As updatePackageInfoCompletedEventArgs)
    Public Delegate Sub getOrdersCompletedEventHandler(ByVal sender As Object, ByVal e As getOrdersCompletedEventArgs)
    Public Delegate Sub sendImageCompletedEventHandler(ByVal sender As Object, ByVal e As sendImageCompletedEventArgs)
    Public Delegate Sub updateOrderStatusCompletedEventHandler(ByVal sender As Object, ByVal e As updateOrderStatusCompletedEventArgs)
    Public Delegate Sub getCreditApplicantsCompletedEventHandler(ByVal sender As Object, ByVal e As getCreditApplicantsCompletedEventArgs)
    Public Delegate Sub getWelcomeMailTemplateCompletedEventHandler(ByVal sender As Object, ByVal e As getWelcomeMailTemplateCompletedEventArgs)
    Public Delegate Sub getAllPaymentTypesCompletedEventHandler(ByVal sender As Object, ByVal e As getAllPaymentTypesCompletedEventArgs)
    Public Delegate Sub greetCompletedEventHandler(ByVal sender As Object, ByVal e As greetCompletedEventArgs)
    Public Delegate Sub sendArticleCompletedEventHandler(ByVal sender As Object, ByVal e As sendArticleCompletedEventArgs)
    Public Delegate Sub getReceiptURLCompletedEventHandler(ByVal sender As Object, ByVal e As getReceiptURLCompletedEventArgs)
    Public Delegate Sub updateStockCountCompletedEventHandler(ByVal sender As Object, ByVal e As updateStockCountCompletedEventArgs)
    ''' <summary>
    ''' removeAricle and removeArticle are two distinct delegates tied to two different argument
    ''' types, so a handler must use the one that matches the event it is attached to.
    ''' </summary>
    Public Delegate Sub removeAricleCompletedEventHandler(ByVal sender As Object, ByVal e As removeAricleCompletedEventArgs)
    Public Delegate Sub sendDiscountCompletedEventHandler(ByVal sender As Object, ByVal e As sendDiscountCompletedEventArgs)
    Public Delegate Sub creditOrderCompletedEventHandler(ByVal sender As Object, ByVal e As creditOrderCompletedEventArgs)
    Public Delegate Sub sendArticleGroupCompletedEventHandler(ByVal sender As Object, ByVal e As sendArticleGroupCompletedEventArgs)
    Public Delegate Sub sendProductLineCompletedEventHandler(ByVal sender As Object, ByVal e As sendProductLineCompletedEventArgs)
    Public Delegate Sub getArticleURLCompletedEventHandler(ByVal sender As Object, ByVal e As getArticleURLCompletedEventArgs)
    Public Delegate Sub getOrderInfoURLCompletedEventHandler(ByVal sender As Object, ByVal e As getOrderInfoURLCompletedEventArgs)
    Public Delegate Sub sendCustomerGroupCompletedEventHandler(ByVal sender As Object, ByVal e As sendCustomerGroupCompletedEventArgs)
    Public Delegate Sub sendCustomerInfoCompletedEventHandler(ByVal sender As Object, ByVal e As sendCustomerInfoCompletedEventArgs)
    Public Delegate Sub changeOrderLineCompletedEventHandler(ByVal sender As Object, ByVal e As changeOrderLineCompletedEventArgs)
    Public Delegate Sub sendSizeColorCompletedEventHandler(ByVal sender As Object, ByVal e As sendSizeColorCompletedEventArgs)
    Public Delegate Sub getStatusCompletedEventHandler(ByVal sender As Object, ByVal e As getStatusCompletedEventArgs)
    Public Delegate Sub createWebshopCompletedEventHandler(ByVal sender As Object, ByVal e As createWebshopCompletedEventArgs)
    Public Delegate Sub removeArticleCompletedEventHandler(ByVal sender As Object, ByVal e As removeArticleCompletedEventArgs)
    Public Delegate Sub sendManufacturerCompletedEventHandler(ByVal sender As Object, ByVal e As sendManufacturerCompletedEventArgs)

End Namespace
