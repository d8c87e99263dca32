' Defines the XML message classes and the asynchronous completion data used by a web shop's XML
' web service calls: order lists, order updates, customer lists, payment types and mail templates.
' Each message class is a set of private fields behind plain public properties, and XmlSerializer
' maps every property not marked XmlIgnore to an unqualified child element of a type placed in the
' service's schema namespace. The list replies share one shape: an insertUpdateResponse part plus
' a repeated array of records. Optional value-type members are paired with XmlIgnore'd
' ...Specified flags that decide whether their element is written at all. The CompletedEventArgs
' classes hold the result array of a finished asynchronous call and hand back its first item,
' typed, after rethrowing any error or cancellation recorded for the call.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.obsatia.webshop
    
    ''' <summary>
    ''' Reply to a payment-types request, made of an insertUpdateResponse part and the list of
    ''' paymentType records. XmlType puts the schema type in the service namespace, while the
    ''' unqualified Form on each member keeps its child elements in no namespace. Child elements
    ''' that arrive with a namespace prefix do not bind to these properties, and the properties are
    ''' then left at Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class getPaymentTypesResponse
        
        ''' <summary>
        ''' Left at Nothing when the reply has no insertUpdate element, so callers should test it
        ''' before reading its members.
        ''' </summary>
        Private insertUpdateField As insertUpdateResponse
        
        Private paymentsField() As paymentType
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property insertUpdate() As insertUpdateResponse
            Get
                Return Me.insertUpdateField
            End Get
            Set
                Me.insertUpdateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlElement on an array makes each paymentType its own repeated payments element, with no
        ''' wrapping parent element. IsNullable writes a Nothing entry as an xsi:nil element instead
        ''' of dropping it, so a received array can contain Nothing entries that a loop must skip.
        ''' Callers should handle both a Nothing array and an empty one when no payments elements
        ''' arrive.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("payments", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property payments() As paymentType()
            Get
                Return Me.paymentsField
            End Get
            Set
                Me.paymentsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the footer, header and body text of a mail template as three independent strings. None
    ''' of them is marked IsNullable, so a member left at Nothing is omitted from the XML rather
    ''' than sent as nil.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class mailTemplate
        
        Private footerField As String
        
        Private headerField As String
        
        Private mesageField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property footer() As String
            Get
                Return Me.footerField
            End Get
            Set
                Me.footerField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property header() As String
            Get
                Return Me.headerField
            End Get
            Set
                Me.headerField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The property name is also the XML element name, so this member binds only to an element
        ''' spelled mesage. Renaming the property changes the wire name unless the old name is kept
        ''' as ElementName in its XmlElement attribute.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property mesage() As String
            Get
                Return Me.mesageField
            End Get
            Set
                Me.mesageField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One customer record, as returned inside creditApplicantsReturn. contactId and invoiceOnEmail
    ''' are value types with no matching Specified flag, so they are always written. When their
    ''' element is missing on read they stay at 0 and False, which cannot be told apart from a sent
    ''' 0 or False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class customer
        
        ''' <summary>
        ''' Plain Integer, unlike the Nullable(Of Integer) contactId on order, so this record cannot
        ''' express "no contact". Copying from order.contactId needs a decision on how to handle
        ''' Nothing.
        ''' </summary>
        Private contactIdField As Integer
        
        Private emailField As String
        
        Private faxField As String
        
        Private invoiceAddressField As String
        
        Private invoiceAddress2Field As String
        
        ''' <summary>
        ''' Always serialized. For example, a customer object built without setting this field sends
        ''' invoiceOnEmail as false.
        ''' </summary>
        Private invoiceOnEmailField As Boolean
        
        Private invoicePostCityField As String
        
        Private invoicePostNoField As String
        
        Private nameField As String
        
        Private orgNoField As String
        
        Private phone1Field As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property contactId() As Integer
            Get
                Return Me.contactIdField
            End Get
            Set
                Me.contactIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property fax() As String
            Get
                Return Me.faxField
            End Get
            Set
                Me.faxField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceAddress() As String
            Get
                Return Me.invoiceAddressField
            End Get
            Set
                Me.invoiceAddressField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceAddress2() As String
            Get
                Return Me.invoiceAddress2Field
            End Get
            Set
                Me.invoiceAddress2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceOnEmail() As Boolean
            Get
                Return Me.invoiceOnEmailField
            End Get
            Set
                Me.invoiceOnEmailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoicePostCity() As String
            Get
                Return Me.invoicePostCityField
            End Get
            Set
                Me.invoicePostCityField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoicePostNo() As String
            Get
                Return Me.invoicePostNoField
            End Get
            Set
                Me.invoicePostNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orgNo() As String
            Get
                Return Me.orgNoField
            End Get
            Set
                Me.orgNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property phone1() As String
            Get
                Return Me.phone1Field
            End Get
            Set
                Me.phone1Field = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply carrying an insertUpdateResponse part and the listCustomers array. The array follows
    ''' the same repeated-element, nil-capable layout as payments on getPaymentTypesResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class creditApplicantsReturn
        
        Private insertUpdateField As insertUpdateResponse
        
        Private listCustomersField() As customer
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property insertUpdate() As insertUpdateResponse
            Get
                Return Me.insertUpdateField
            End Get
            Set
                Me.insertUpdateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each customer becomes one listCustomers element with no wrapper. A Nothing entry is
        ''' written as xsi:nil and read back as a Nothing slot, so code walking the array must check
        ''' each item.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("listCustomers", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property listCustomers() As customer()
            Get
                Return Me.listCustomersField
            End Get
            Set
                Me.listCustomersField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply to an order update that reports the payment figures. amount, extraCost and freightCost
    ''' each have an XmlIgnore'd ...Specified flag. XmlSerializer writes each Decimal only when its
    ''' flag is True, and sets the flag to True when it reads the element, so a reader must check
    ''' the flag before trusting a 0 value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class updateOrderResponse
        
        Private amountField As Decimal
        
        ''' <summary>
        ''' Backing store for amountSpecified. It starts as False, so a newly built object writes no
        ''' amount element even after amount has been assigned, because setting amount does not
        ''' change this flag.
        ''' </summary>
        Private amountFieldSpecified As Boolean
        
        Private authorzationIdField As String
        
        Private extraCostField As Decimal
        
        Private extraCostFieldSpecified As Boolean
        
        Private freightCostField As Decimal
        
        Private freightCostFieldSpecified As Boolean
        
        Private insertUpdateField As insertUpdateResponse
        
        ''' <summary>
        ''' Typed as String here while order.paymentMethod is an Integer, so moving a value between
        ''' the two types needs an explicit conversion.
        ''' </summary>
        Private paymentMethodField As String
        
        ''' <summary>
        ''' Worked case: with amount = 125.50 and amountSpecified = False, the written XML has no
        ''' amount element. On reading that XML, amount is 0 and amountSpecified is False. With the
        ''' flag set to True, the element carries 125.50 and both values come back as sent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. XmlSerializer links the flag to amount
        ''' only through the member-name-plus-Specified naming pattern, so renaming either property
        ''' silently breaks the link.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property amountSpecified() As Boolean
            Get
                Return Me.amountFieldSpecified
            End Get
            Set
                Me.amountFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Element name taken from the property name exactly as spelled. The same spelling appears
        ''' on deliveredItemsAndCapturedPaymentInfo, so the two types stay consistent only if both
        ''' keep it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property authorzationId() As String
            Get
                Return Me.authorzationIdField
            End Get
            Set
                Me.authorzationIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same write-only-when-flagged rule as amount, governed by extraCostSpecified.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property extraCost() As Decimal
            Get
                Return Me.extraCostField
            End Get
            Set
                Me.extraCostField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property extraCostSpecified() As Boolean
            Get
                Return Me.extraCostFieldSpecified
            End Get
            Set
                Me.extraCostFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same rule, governed by freightCostSpecified. A caller that fills all three
        ''' Decimals must also set all three flags, or the unflagged values are dropped without
        ''' error.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property freightCost() As Decimal
            Get
                Return Me.freightCostField
            End Get
            Set
                Me.freightCostField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property freightCostSpecified() As Boolean
            Get
                Return Me.freightCostFieldSpecified
            End Get
            Set
                Me.freightCostFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Not a value type, so it has no Specified flag. A Nothing value is omitted from the XML
        ''' rather than written as nil.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property insertUpdate() As insertUpdateResponse
            Get
                Return Me.insertUpdateField
            End Get
            Set
                Me.insertUpdateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property paymentMethod() As String
            Get
                Return Me.paymentMethodField
            End Get
            Set
                Me.paymentMethodField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One line change inside an updateOrder request, keyed by orderLineId. amount is an Integer
    ''' here, unlike the Decimal amounts on the other types, so fractional values cannot be carried
    ''' in it and assigning a Decimal needs a conversion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class orderLineUpdate
        
        Private amountField As Integer
        
        Private infoField As String
        
        Private orderLineIdField As Integer
        
        ''' <summary>
        ''' qty has three wire states driven by two members. With qtySpecified False, no element is
        ''' written. With qtySpecified True and qty Nothing, an xsi:nil element is written. With
        ''' qtySpecified True and qty 3.5, the element carries 3.5.
        ''' </summary>
        Private qtyField As System.Nullable(Of Decimal)
        
        Private qtyFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property amount() As Integer
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' IsNullable makes a Nothing info go out as an xsi:nil element instead of being left out,
        ''' so the element is present in every serialized line.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property info() As String
            Get
                Return Me.infoField
            End Get
            Set
                Me.infoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Plain Integer with no Specified flag, so it is always written. An unassigned line goes
        ''' out with orderLineId 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orderLineId() As Integer
            Get
                Return Me.orderLineIdField
            End Get
            Set
                Me.orderLineIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property qty() As System.Nullable(Of Decimal)
            Get
                Return Me.qtyField
            End Get
            Set
                Me.qtyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be set to True by the caller whenever qty is to be sent, including when sending
        ''' nil. Assigning qty alone leaves this flag False, and the quantity is dropped without any
        ''' error.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property qtySpecified() As Boolean
            Get
                Return Me.qtyFieldSpecified
            End Get
            Set
                Me.qtyFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Request body for changing an order. It names the order by deltaOrderId and carries the new
    ''' status id, shipping details, a message, a timestamp and per-line changes. None of its
    ''' value-type members has a Specified flag, so deltaOrderId, orderStatusId, sendId and
    ''' timestamp are always written, as 0 when never assigned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class updateOrder
        
        Private deltaOrderIdField As Integer
        
        Private messageField As String
        
        Private orderLinesField() As orderLineUpdate
        
        Private orderStatusIdField As Integer
        
        Private packageNoField As String
        
        Private packtrackURLField As String
        
        Private sendIdField As Integer
        
        ''' <summary>
        ''' Held as a Long, so it can carry values beyond the Integer range used by the id fields of
        ''' this class.
        ''' </summary>
        Private timestampField As Long
        
        Private transporterNameField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deltaOrderId() As Integer
            Get
                Return Me.deltaOrderIdField
            End Get
            Set
                Me.deltaOrderIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each non-Nothing orderLineUpdate becomes one repeated orderLines element with no
        ''' wrapper. Because IsNullable is not set, Nothing entries are skipped rather than sent as
        ''' nil, and a Nothing array produces no orderLines elements at all.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("orderLines", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orderLines() As orderLineUpdate()
            Get
                Return Me.orderLinesField
            End Get
            Set
                Me.orderLinesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orderStatusId() As Integer
            Get
                Return Me.orderStatusIdField
            End Get
            Set
                Me.orderStatusIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property packageNo() As String
            Get
                Return Me.packageNoField
            End Get
            Set
                Me.packageNoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Nothing string is omitted rather than sent as nil, as with every String member of
        ''' updateOrder, because none of them sets IsNullable.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property packtrackURL() As String
            Get
                Return Me.packtrackURLField
            End Get
            Set
                Me.packtrackURLField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property sendId() As Integer
            Get
                Return Me.sendIdField
            End Get
            Set
                Me.sendIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property timestamp() As Long
            Get
                Return Me.timestampField
            End Get
            Set
                Me.timestampField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property transporterName() As String
            Get
                Return Me.transporterNameField
            End Get
            Set
                Me.transporterNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Payment figures nested inside an order. It uses the same member names as updateOrderResponse
    ''' but has no Specified flags, so all three Decimals are always written, and any that is
    ''' missing on read stays at 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class deliveredItemsAndCapturedPaymentInfo
        
        ''' <summary>
        ''' For example, an instance with only amount set to 200 serializes extraCost and
        ''' freightCost as 0, not as absent elements.
        ''' </summary>
        Private amountField As Decimal
        
        Private authorzationIdField As String
        
        Private extraCostField As Decimal
        
        Private freightCostField As Decimal
        
        Private paymentMethodField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property authorzationId() As String
            Get
                Return Me.authorzationIdField
            End Get
            Set
                Me.authorzationIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property extraCost() As Decimal
            Get
                Return Me.extraCostField
            End Get
            Set
                Me.extraCostField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property freightCost() As Decimal
            Get
                Return Me.freightCostField
            End Get
            Set
                Me.freightCostField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property paymentMethod() As String
            Get
                Return Me.paymentMethodField
            End Get
            Set
                Me.paymentMethodField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A single web order as listed in webOrdersReturn. Nullable members marked IsNullable can
    ''' arrive as nil and then read as Nothing, so callers should use HasValue or GetValueOrDefault
    ''' instead of reading Value directly. deltaOrderId, extraCost and freightCost are plain value
    ''' types, so they always hold a value after a read and default to 0 when absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class order
        
        ''' <summary>
        ''' Nullable(Of Boolean) combined with IsNullable: a Nothing value is written as an xsi:nil
        ''' element. The same holds for storePickup and taxExempt. None of the three has a Specified
        ''' flag, so none of them can be omitted entirely.
        ''' </summary>
        Private alternativeTaxField As System.Nullable(Of Boolean)
        
        Private contactAddressline1Field As String
        
        Private contactAddressline2Field As String
        
        ''' <summary>
        ''' Can be Nothing, unlike the Integer contactId on customer. An order without a contact
        ''' sends a nil element here.
        ''' </summary>
        Private contactIdField As System.Nullable(Of Integer)
        
        Private contactNameField As String
        
        Private contactPostCityField As String
        
        Private contactPostNoField As String
        
        ''' <summary>
        ''' Reference to the nested payment figures. Its element is nullable, so an order with no
        ''' captured payment data may carry a nil element, and the property then reads as Nothing.
        ''' </summary>
        Private deliveredItemsAndCapturedPaymentInfoField As deliveredItemsAndCapturedPaymentInfo
        
        Private deliveryAddressLine1Field As String
        
        Private deliveryAddressLine2Field As String
        
        Private deliveryEmailField As String
        
        Private deliveryNameField As String
        
        Private deliveryPhoneField As String
        
        Private deliveryPostCityField As String
        
        Private deliveryPostNoField As String
        
        Private deltaOrderIdField As Integer
        
        Private emailField As String
        
        Private extraCostField As Decimal
        
        Private extraCostDescriptionField As String
        
        Private freightCostField As Decimal
        
        Private freightCostDescriptionField As String
        
        Private messageField As String
        
        ''' <summary>
        ''' Each orderLine is written as its own repeated orderLines element. Without IsNullable,
        ''' Nothing entries are skipped on write.
        ''' </summary>
        Private orderLinesField() As orderLine
        
        ''' <summary>
        ''' Integer guarded by paymentMethodSpecified. With the flag False no element is written,
        ''' and after a read without the element this value reads 0 and the flag reads False.
        ''' </summary>
        Private paymentMethodField As Integer
        
        Private paymentMethodFieldSpecified As Boolean
        
        Private phoneField As String
        
        Private referenceField As String
        
        Private storePickupField As System.Nullable(Of Boolean)
        
        Private taxExemptField As System.Nullable(Of Boolean)
        
        ''' <summary>
        ''' Nullable Date guarded by wantedDeliveryTimeSpecified, giving the same three states as
        ''' qty on orderLineUpdate: omitted, nil, or a dateTime value.
        ''' </summary>
        Private wantedDeliveryTimeField As System.Nullable(Of Date)
        
        Private wantedDeliveryTimeFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property alternativeTax() As System.Nullable(Of Boolean)
            Get
                Return Me.alternativeTaxField
            End Get
            Set
                Me.alternativeTaxField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property contactAddressline1() As String
            Get
                Return Me.contactAddressline1Field
            End Get
            Set
                Me.contactAddressline1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property contactAddressline2() As String
            Get
                Return Me.contactAddressline2Field
            End Get
            Set
                Me.contactAddressline2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property contactId() As System.Nullable(Of Integer)
            Get
                Return Me.contactIdField
            End Get
            Set
                Me.contactIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property contactName() As String
            Get
                Return Me.contactNameField
            End Get
            Set
                Me.contactNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property contactPostCity() As String
            Get
                Return Me.contactPostCityField
            End Get
            Set
                Me.contactPostCityField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property contactPostNo() As String
            Get
                Return Me.contactPostNoField
            End Get
            Set
                Me.contactPostNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property deliveredItemsAndCapturedPaymentInfo() As deliveredItemsAndCapturedPaymentInfo
            Get
                Return Me.deliveredItemsAndCapturedPaymentInfoField
            End Get
            Set
                Me.deliveredItemsAndCapturedPaymentInfoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Unlike deliveryAddressLine2, this member is not marked IsNullable, so a Nothing value is
        ''' omitted instead of written as nil. deliveryName, phone, message and the two cost
        ''' descriptions behave the same way.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deliveryAddressLine1() As String
            Get
                Return Me.deliveryAddressLine1Field
            End Get
            Set
                Me.deliveryAddressLine1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property deliveryAddressLine2() As String
            Get
                Return Me.deliveryAddressLine2Field
            End Get
            Set
                Me.deliveryAddressLine2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property deliveryEmail() As String
            Get
                Return Me.deliveryEmailField
            End Get
            Set
                Me.deliveryEmailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deliveryName() As String
            Get
                Return Me.deliveryNameField
            End Get
            Set
                Me.deliveryNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property deliveryPhone() As String
            Get
                Return Me.deliveryPhoneField
            End Get
            Set
                Me.deliveryPhoneField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property deliveryPostCity() As String
            Get
                Return Me.deliveryPostCityField
            End Get
            Set
                Me.deliveryPostCityField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property deliveryPostNo() As String
            Get
                Return Me.deliveryPostNoField
            End Get
            Set
                Me.deliveryPostNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deltaOrderId() As Integer
            Get
                Return Me.deltaOrderIdField
            End Get
            Set
                Me.deltaOrderIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property extraCost() As Decimal
            Get
                Return Me.extraCostField
            End Get
            Set
                Me.extraCostField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property extraCostDescription() As String
            Get
                Return Me.extraCostDescriptionField
            End Get
            Set
                Me.extraCostDescriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property freightCost() As Decimal
            Get
                Return Me.freightCostField
            End Get
            Set
                Me.freightCostField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property freightCostDescription() As String
            Get
                Return Me.freightCostDescriptionField
            End Get
            Set
                Me.freightCostDescriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("orderLines", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orderLines() As orderLine()
            Get
                Return Me.orderLinesField
            End Get
            Set
                Me.orderLinesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Always emitted by XmlSerializer only together with paymentMethodSpecified = True.
        ''' Setting 3 here without the flag sends no payment method.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property paymentMethod() As Integer
            Get
                Return Me.paymentMethodField
            End Get
            Set
                Me.paymentMethodField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property paymentMethodSpecified() As Boolean
            Get
                Return Me.paymentMethodFieldSpecified
            End Get
            Set
                Me.paymentMethodFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property reference() As String
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property storePickup() As System.Nullable(Of Boolean)
            Get
                Return Me.storePickupField
            End Get
            Set
                Me.storePickupField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property taxExempt() As System.Nullable(Of Boolean)
            Get
                Return Me.taxExemptField
            End Get
            Set
                Me.taxExemptField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property wantedDeliveryTime() As System.Nullable(Of Date)
            Get
                Return Me.wantedDeliveryTimeField
            End Get
            Set
                Me.wantedDeliveryTimeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like every Specified flag in these classes, this one is set by the serializer on read
        ''' only when the element appears. A nil element counts as appearing, so the flag can be
        ''' True while wantedDeliveryTime is Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property wantedDeliveryTimeSpecified() As Boolean
            Get
                Return Me.wantedDeliveryTimeFieldSpecified
            End Get
            Set
                Me.wantedDeliveryTimeFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply carrying an insertUpdateResponse part and the listWebOrders array of order records.
    ''' The array uses the same repeated, nil-capable element layout as the other list replies.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class webOrdersReturn
        
        Private insertUpdateField As insertUpdateResponse
        
        Private listWebOrdersField() As order
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property insertUpdate() As insertUpdateResponse
            Get
                Return Me.insertUpdateField
            End Get
            Set
                Me.insertUpdateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each order becomes one listWebOrders element. A nil entry leaves a Nothing slot in the
        ''' received array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("listWebOrders", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property listWebOrders() As order()
            Get
                Return Me.listWebOrdersField
            End Get
            Set
                Me.listWebOrdersField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Event data for a finished asynchronous call whose return value is an insertUpdateResponse.
    ''' The error and cancel state go to the AsyncCompletedEventArgs base class, and the call's
    ''' return values are held in results.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendImageColorCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in the same assembly can create it. The array reference is
        ''' stored as given, and index 0 is the only slot that Result reads.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                ' Rethrows before the result is read. If the call failed, the recorded error
                ' surfaces wrapped in a TargetInvocationException, and if it was cancelled an
                ' InvalidOperationException is thrown. A completion handler should check Error and
                ' Cancelled first, or wrap the read in a Try block.
                Me.RaiseExceptionIfNecessary
                ' CType raises InvalidCastException if the first item is of another type. A
                ' Nothing item passes through as Nothing.
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same layout as sendImageColorCompletedEventArgs. Result is the insertUpdateResponse from the
    ''' call this class reports on.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendColorCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                ' Any failure or cancellation is raised here on every read of Result, not only the
                ' first, so repeated reads throw repeatedly.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern again: results is stored by the constructor, and Result returns its first item
    ''' as an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendSizeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data whose Result is an insertUpdateResponse. It follows the same check-then-cast
    ''' sequence as the other insertUpdateResponse variants.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class updatePackageInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data whose Result is a webOrdersReturn. Its listWebOrders array may contain
    ''' Nothing entries, and its insertUpdate part may be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getOrdersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As webOrdersReturn
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast targets webOrdersReturn rather than insertUpdateResponse, so this class
                ' cannot be swapped with the others without changing the Result type.
                Return CType(Me.results(0),webOrdersReturn)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data whose Result is an insertUpdateResponse. Reading Result on a failed or
    ''' cancelled call throws instead of returning Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendImageCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data whose Result is an updateOrderResponse. Callers should read the
    ''' amountSpecified, extraCostSpecified and freightCostSpecified flags on that result before
    ''' using its Decimal values.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class updateOrderStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As updateOrderResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the first item of results cast to updateOrderResponse. Any error or
                ' cancellation has already been raised by the previous statement.
                Return CType(Me.results(0),updateOrderResponse)
            End Get
        End Property
    End Class
    
End Namespace
