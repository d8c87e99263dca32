' Holds the XML data shapes a webshop web service exchanges: insert-or-update and delta-creation
' replies, a company record, status counters, order lines and line changes, and customer info with
' group and discount rules. Each class only stores values in private fields behind public
' properties, and XmlSerializer maps each property to an unqualified child element in the
' service's XML namespace. Some value-type members pair a value property with an XmlIgnore'd
' ...Specified Boolean, which the serializer checks before writing and sets on reading. Classes
' nest by reference: createDeltasWebshopResponse holds an insertUpdateResponse, changeLine holds
' two orderLine objects, and customerInfo holds a customerGroup and a discount array.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.obsatia.webshop
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class insertUpdateResponse
        
        ''' <summary>
        ''' An Integer with no ...Specified partner, so XmlSerializer always writes deltaId. A reply
        ''' that lacks the element leaves it at 0, which reads the same as a real 0.
        ''' </summary>
        Private deltaIdField As Integer
        
        ''' <summary>
        ''' A String without IsNullable, so Nothing makes the serializer leave the errorHelpLink
        ''' element out entirely. A reply without that element leaves this field Nothing.
        ''' </summary>
        Private errorHelpLinkField As String
        
        ''' <summary>
        ''' Kept apart from humanErrorMessage as its own element. Nothing here fills one from the
        ''' other, so either may be Nothing while the other is set.
        ''' </summary>
        Private errorMessageField As String
        
        Private humanErrorMessageField As String
        
        ''' <summary>
        ''' Always written, unlike status.operationResult, which has a Specified flag. Here an unset
        ''' result and a result of 0 look the same on the wire.
        ''' </summary>
        Private operationResultField As Integer
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deltaId() As Integer
            Get
                ' Returns the stored value untouched. No property in this class validates or
                ' converts, so callers see exactly what the serializer read.
                Return Me.deltaIdField
            End Get
            Set
                ' Stores any Integer, negatives included, with no range check before the value
                ' goes into the XML.
                Me.deltaIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property errorHelpLink() As String
            Get
                ' Returns Nothing when the reply carried no errorHelpLink element.
                Return Me.errorHelpLinkField
            End Get
            Set
                ' Any string is kept as given. XmlSerializer escapes XML special characters such
                ' as & and < when it writes the value.
                Me.errorHelpLinkField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property errorMessage() As String
            Get
                ' Is Nothing, not an empty string, when the reply had no errorMessage element.
                Return Me.errorMessageField
            End Get
            Set
                ' Setting Nothing drops the element from the next serialized output rather than
                ' writing an empty one.
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property humanErrorMessage() As String
            Get
                ' Is Nothing when the element was absent. An empty humanErrorMessage element reads
                ' back as an empty string instead.
                Return Me.humanErrorMessageField
            End Get
            Set
                Me.humanErrorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property operationResult() As Integer
            Get
                ' Reads 0 both when the reply sent 0 and when it sent no operationResult element.
                Return Me.operationResultField
            End Get
            Set
                Me.operationResultField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class createDeltasWebshopResponse
        
        ''' <summary>
        ''' Stored and written exactly as set. Nothing leaves the adminUserName element out.
        ''' </summary>
        Private adminUserNameField As String
        
        ''' <summary>
        ''' Written as plain element text exactly as set. Nothing leaves the element out.
        ''' </summary>
        Private adminUserPasswordField As String
        
        ''' <summary>
        ''' obsatiaId has no Specified flag, so it is always written, and it reads back as 0 when
        ''' missing.
        ''' </summary>
        Private obsatiaIdField As Integer
        
        ''' <summary>
        ''' A nested object: the serializer writes it as one insertUpdate element holding
        ''' insertUpdateResponse's own child elements. It leaves the element out when this is
        ''' Nothing.
        ''' </summary>
        Private insertUpdateField As insertUpdateResponse
        
        ''' <summary>
        ''' A separate element from adminUserPassword. The two are never copied into each other
        ''' here.
        ''' </summary>
        Private passwordField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property adminUserName() As String
            Get
                ' Returns Nothing when no adminUserName element was read.
                Return Me.adminUserNameField
            End Get
            Set
                Me.adminUserNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property adminUserPassword() As String
            Get
                ' Returns Nothing when no adminUserPassword element was read; an empty element
                ' gives an empty string.
                Return Me.adminUserPasswordField
            End Get
            Set
                Me.adminUserPasswordField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property obsatiaId() As Integer
            Get
                Return Me.obsatiaIdField
            End Get
            Set
                ' Takes any Integer with no check. The value is serialized as given, 0 included.
                Me.obsatiaIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property insertUpdate() As insertUpdateResponse
            Get
                ' Returns the held object itself, not a copy, so edits made through it change this
                ' response.
                Return Me.insertUpdateField
            End Get
            Set
                ' Replacing or clearing the reference drops the old nested object from this
                ' response. With Nothing, no insertUpdate element is written.
                Me.insertUpdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property password() As String
            Get
                ' Returns Nothing when the reply had no password element.
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class webCompany
        
        ''' <summary>
        ''' The three address groups (delivery, invoice, post) are four independent strings each.
        ''' Nothing here copies one group into another when it is empty.
        ''' </summary>
        Private deliveryAddressLine1Field As String
        
        Private deliveryAddressLine2Field As String
        
        Private deliveryCityField As String
        
        ''' <summary>
        ''' Zip codes are Strings in all three groups, so leading zeros and any spacing are kept
        ''' exactly as given.
        ''' </summary>
        Private deliveryZipCodeField As String
        
        ''' <summary>
        ''' Nullable Boolean with IsNullable on its property, giving three wire states: the element
        ''' is left out, sent with xsi:nil, or sent with a true or false value.
        ''' </summary>
        Private demoField As System.Nullable(Of Boolean)
        
        '''<remarks/>
        Private demoFieldSpecified As Boolean
        
        ''' <summary>
        ''' Sent as text. Nothing ties it to demo, so it may be set whatever demo holds.
        ''' </summary>
        Private demoWebshopNoField As String
        
        ''' <summary>
        ''' email and emailWebshopInfo are two separate elements, and each is left out when Nothing.
        ''' </summary>
        Private emailField As String
        
        Private emailWebshopInfoField As String
        
        Private faxField As String
        
        Private invoiceAddressLine1Field As String
        
        Private invoiceAddressLine2Field As String
        
        Private invoiceCityField As String
        
        Private invoiceZipCodeField As String
        
        ''' <summary>
        ''' legalName and name are separate elements; neither falls back to the other when unset.
        ''' </summary>
        Private legalNameField As String
        
        Private licenseNoField As String
        
        Private nameField As String
        
        ''' <summary>
        ''' Kept as String, so leading zeros and punctuation survive the round trip unchanged.
        ''' </summary>
        Private orgNoField As String
        
        Private passwordField As String
        
        Private phoneField As String
        
        Private postAddressLine1Field As String
        
        Private postAddressLine2Field As String
        
        Private postCityField As String
        
        Private postZipCodeField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deliveryAddressLine1() As String
            Get
                ' Returns Nothing when no deliveryAddressLine1 element was read.
                Return Me.deliveryAddressLine1Field
            End Get
            Set
                Me.deliveryAddressLine1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deliveryAddressLine2() As String
            Get
                Return Me.deliveryAddressLine2Field
            End Get
            Set
                Me.deliveryAddressLine2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deliveryCity() As String
            Get
                Return Me.deliveryCityField
            End Get
            Set
                Me.deliveryCityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deliveryZipCode() As String
            Get
                Return Me.deliveryZipCodeField
            End Get
            Set
                Me.deliveryZipCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property demo() As System.Nullable(Of Boolean)
            Get
                ' Returns Nothing when no demo value was read. Check demoSpecified to see whether
                ' the element was present at all.
                Return Me.demoField
            End Get
            Set
                ' Setting demo does not touch demoSpecified. For example, with demo = True and
                ' demoSpecified still False, the serializer writes no demo element at all.
                Me.demoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property demoSpecified() As Boolean
            Get
                ' XmlSerializer finds this flag by name (demo plus Specified) to decide whether to
                ' emit demo. Renaming either property breaks that link.
                Return Me.demoFieldSpecified
            End Get
            Set
                ' The serializer sets this to True when a demo element appears on read. Callers
                ' writing a demo value must set it themselves.
                Me.demoFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property demoWebshopNo() As String
            Get
                ' Returns Nothing when no demoWebshopNo element was read.
                Return Me.demoWebshopNoField
            End Get
            Set
                Me.demoWebshopNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property email() As String
            Get
                ' Returns Nothing when the reply had no email element; an empty element gives an
                ' empty string.
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property emailWebshopInfo() As String
            Get
                Return Me.emailWebshopInfoField
            End Get
            Set
                Me.emailWebshopInfoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property fax() As String
            Get
                Return Me.faxField
            End Get
            Set
                Me.faxField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceAddressLine1() As String
            Get
                Return Me.invoiceAddressLine1Field
            End Get
            Set
                Me.invoiceAddressLine1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceAddressLine2() As String
            Get
                Return Me.invoiceAddressLine2Field
            End Get
            Set
                Me.invoiceAddressLine2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceCity() As String
            Get
                Return Me.invoiceCityField
            End Get
            Set
                Me.invoiceCityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceZipCode() As String
            Get
                Return Me.invoiceZipCodeField
            End Get
            Set
                Me.invoiceZipCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property legalName() As String
            Get
                Return Me.legalNameField
            End Get
            Set
                Me.legalNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property licenseNo() As String
            Get
                Return Me.licenseNoField
            End Get
            Set
                Me.licenseNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                ' Returns Nothing when no name element was read.
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orgNo() As String
            Get
                ' Returns the orgNo text exactly as received, with no reformatting.
                Return Me.orgNoField
            End Get
            Set
                Me.orgNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postAddressLine1() As String
            Get
                Return Me.postAddressLine1Field
            End Get
            Set
                Me.postAddressLine1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postAddressLine2() As String
            Get
                Return Me.postAddressLine2Field
            End Get
            Set
                Me.postAddressLine2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postCity() As String
            Get
                Return Me.postCityField
            End Get
            Set
                Me.postCityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postZipCode() As String
            Get
                Return Me.postZipCodeField
            End Get
            Set
                Me.postZipCodeField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class status
        
        ''' <summary>
        ''' Each Integer counter here has a Specified flag. A counter the reply leaves out reads as
        ''' 0 with its flag False, which tells "not sent" apart from a real 0.
        ''' </summary>
        Private creditApplicantsField As Integer
        
        '''<remarks/>
        Private creditApplicantsFieldSpecified As Boolean
        
        ''' <summary>
        ''' The only member in status without a Specified flag. As a reference type, it is left out
        ''' only when it is Nothing.
        ''' </summary>
        Private messageField As String
        
        Private onlineCustomersField As Integer
        
        '''<remarks/>
        Private onlineCustomersFieldSpecified As Boolean
        
        ''' <summary>
        ''' Has a Specified flag, unlike operationResult in insertUpdateResponse, so callers can
        ''' tell whether a result was sent at all.
        ''' </summary>
        Private operationResultField As Integer
        
        '''<remarks/>
        Private operationResultFieldSpecified As Boolean
        
        ''' <summary>
        ''' For example, reading a status that holds only &lt;orders&gt;3&lt;/orders&gt; gives
        ''' orders = 3 and ordersSpecified = True. The other three counters stay 0 with their flags
        ''' False.
        ''' </summary>
        Private ordersField As Integer
        
        '''<remarks/>
        Private ordersFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property creditApplicants() As Integer
            Get
                Return Me.creditApplicantsField
            End Get
            Set
                ' Setting a counter alone does not send it; the matching ...Specified property
                ' must also be True.
                Me.creditApplicantsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property creditApplicantsSpecified() As Boolean
            Get
                ' Kept out of the XML by XmlIgnore. It only decides whether creditApplicants is
                ' written.
                Return Me.creditApplicantsFieldSpecified
            End Get
            Set
                Me.creditApplicantsFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property onlineCustomers() As Integer
            Get
                ' Reads 0 when onlineCustomers was absent; onlineCustomersSpecified shows whether
                ' it was sent.
                Return Me.onlineCustomersField
            End Get
            Set
                Me.onlineCustomersField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property onlineCustomersSpecified() As Boolean
            Get
                ' The serializer sets this to True when an onlineCustomers element is read, and
                ' leaves it False otherwise.
                Return Me.onlineCustomersFieldSpecified
            End Get
            Set
                Me.onlineCustomersFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property operationResult() As Integer
            Get
                ' Reads 0 both when the reply sent 0 and when it omitted the element. Check
                ' operationResultSpecified first.
                Return Me.operationResultField
            End Get
            Set
                Me.operationResultField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property operationResultSpecified() As Boolean
            Get
                ' Kept out of the XML itself; it decides only whether operationResult is written.
                Return Me.operationResultFieldSpecified
            End Get
            Set
                Me.operationResultFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orders() As Integer
            Get
                ' Returns 0 when orders was absent or zero; ordersSpecified separates the two.
                Return Me.ordersField
            End Get
            Set
                Me.ordersField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ordersSpecified() As Boolean
            Get
                ' The serializer sets this to True when an orders element arrives.
                Return Me.ordersFieldSpecified
            End Get
            Set
                Me.ordersFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class changeLine
        
        ''' <summary>
        ''' Either line may be Nothing, and each absent one is left out of the XML. Nothing here
        ''' requires one or both to be set.
        ''' </summary>
        Private addLineField As orderLine
        
        ''' <summary>
        ''' Holds a full orderLine, so all its always-written members, such as price and discount,
        ''' go out with it.
        ''' </summary>
        Private removeLineField As orderLine
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property addLine() As orderLine
            Get
                ' Returns the held orderLine itself, so edits made through it change this change
                ' record.
                Return Me.addLineField
            End Get
            Set
                Me.addLineField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property removeLine() As orderLine
            Get
                ' Returns Nothing when no removeLine element was read.
                Return Me.removeLineField
            End Get
            Set
                Me.removeLineField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class orderLine
        
        ''' <summary>
        ''' articleId, orderLineId and sizeColorId are plain Integers. They are always written, and
        ''' are 0 when unset or absent in the XML.
        ''' </summary>
        Private articleIdField As Integer
        
        ''' <summary>
        ''' count (Integer, always written) and qty (optional Decimal) are separate elements.
        ''' Nothing here keeps them equal.
        ''' </summary>
        Private countField As Integer
        
        ''' <summary>
        ''' Decimal values are written through XmlConvert, so the separator is '.' whatever the
        ''' thread culture. For example, 12.5 goes out as 12.5.
        ''' </summary>
        Private discountField As Decimal
        
        ''' <summary>
        ''' Marked IsNullable, so Nothing is written as an empty info element with xsi:nil instead
        ''' of being left out.
        ''' </summary>
        Private infoField As String
        
        Private orderLineIdField As Integer
        
        ''' <summary>
        ''' Always written, so an unset price goes out as 0.
        ''' </summary>
        Private priceField As Decimal
        
        ''' <summary>
        ''' Optional Decimal, written only when qtySpecified is True. If qty is Nothing at that
        ''' point, the element carries xsi:nil.
        ''' </summary>
        Private qtyField As System.Nullable(Of Decimal)
        
        '''<remarks/>
        Private qtyFieldSpecified As Boolean
        
        Private sizeColorIdField As Integer
        
        ''' <summary>
        ''' Same optional pattern as qty, for an Integer: warehouseIdSpecified decides whether the
        ''' element is sent at all.
        ''' </summary>
        Private warehouseIdField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private warehouseIdFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleId() As Integer
            Get
                Return Me.articleIdField
            End Get
            Set
                Me.articleIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property count() As Integer
            Get
                ' Returns 0 when count was never set or read.
                Return Me.countField
            End Get
            Set
                Me.countField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property discount() As Decimal
            Get
                ' Returns 0 when no discount was set or read; the type gives no way to tell the
                ' two apart.
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property info() As String
            Get
                ' Returns Nothing both for an info element marked nil and when no info element was
                ' read.
                Return Me.infoField
            End Get
            Set
                Me.infoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orderLineId() As Integer
            Get
                ' Returns 0 when no orderLineId was set or read.
                Return Me.orderLineIdField
            End Get
            Set
                Me.orderLineIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property price() As Decimal
            Get
                Return Me.priceField
            End Get
            Set
                Me.priceField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property qty() As System.Nullable(Of Decimal)
            Get
                ' Reads Nothing when no qty was received; qtySpecified shows whether the element
                ' was in the XML.
                Return Me.qtyField
            End Get
            Set
                ' For example, qty = 2.5 with qtySpecified False sends no qty. Set qtySpecified =
                ' True to send <qty>2.5</qty>.
                Me.qtyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property qtySpecified() As Boolean
            Get
                ' Kept out of the XML by XmlIgnore; the serializer reads it only by its name.
                Return Me.qtyFieldSpecified
            End Get
            Set
                Me.qtyFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property sizeColorId() As Integer
            Get
                ' Returns 0 when no sizeColorId was set or read.
                Return Me.sizeColorIdField
            End Get
            Set
                Me.sizeColorIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property warehouseId() As System.Nullable(Of Integer)
            Get
                Return Me.warehouseIdField
            End Get
            Set
                Me.warehouseIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property warehouseIdSpecified() As Boolean
            Get
                ' Returns False unless a warehouseId element was read or a caller set it.
                Return Me.warehouseIdFieldSpecified
            End Get
            Set
                ' Set this to True when sending warehouseId, including when sending it as nil.
                Me.warehouseIdFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class customerInfo
        
        ''' <summary>
        ''' address1 and address2 are left out when Nothing. postCity and welcomeMessage differ:
        ''' they are marked IsNullable and go out as xsi:nil.
        ''' </summary>
        Private address1Field As String
        
        Private address2Field As String
        
        ''' <summary>
        ''' Optional Integer: countryCodeSpecified decides whether it is sent, and a sent Nothing
        ''' becomes xsi:nil.
        ''' </summary>
        Private countryCodeField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private countryCodeFieldSpecified As Boolean
        
        ''' <summary>
        ''' Always written. Since it defaults to False, an instance where it was never set sends
        ''' creditApproved as false.
        ''' </summary>
        Private creditApprovedField As Boolean
        
        ''' <summary>
        ''' IsNullable on the property makes a Nothing group go out as an xsi:nil customerGroup
        ''' element rather than being left out.
        ''' </summary>
        Private customerGroupField As customerGroup
        
        Private deltaCustomerIdField As Integer
        
        Private emailField As String
        
        ''' <summary>
        ''' Flattened array: each item becomes its own listDiscounts sibling element with no
        ''' wrapper, so two discounts give two &lt;listDiscounts&gt; elements. A Nothing item is
        ''' written as xsi:nil.
        ''' </summary>
        Private listDiscountsField() As discount
        
        ''' <summary>
        ''' name, orgNo, email and phoneNo are left out when Nothing.
        ''' </summary>
        Private nameField As String
        
        Private orgNoField As String
        
        ''' <summary>
        ''' altalioCustomerId and deltaCustomerId are both always written, as 0 when unset. An incoming
        ''' 0 may mean the value was missing.
        ''' </summary>
        Private altalioCustomerIdField As Integer
        
        Private phoneNoField As String
        
        ''' <summary>
        ''' postCity is marked IsNullable but postNo is not. With both Nothing, the XML has an
        ''' xsi:nil postCity and no postNo.
        ''' </summary>
        Private postCityField As String
        
        Private postNoField As String
        
        ''' <summary>
        ''' Marked IsNullable, so Nothing is sent as xsi:nil rather than dropped.
        ''' </summary>
        Private welcomeMessageField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property address1() As String
            Get
                ' Returns Nothing when no address1 element was read.
                Return Me.address1Field
            End Get
            Set
                Me.address1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property address2() As String
            Get
                Return Me.address2Field
            End Get
            Set
                Me.address2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property countryCode() As System.Nullable(Of Integer)
            Get
                ' Returns Nothing when countryCode was absent or nil; countryCodeSpecified shows
                ' whether it was sent.
                Return Me.countryCodeField
            End Get
            Set
                Me.countryCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property countryCodeSpecified() As Boolean
            Get
                ' The serializer sets this to True on read when a countryCode element is present.
                Return Me.countryCodeFieldSpecified
            End Get
            Set
                Me.countryCodeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property creditApproved() As Boolean
            Get
                ' Returns False both for a sent false and for a reply with no creditApproved
                ' element.
                Return Me.creditApprovedField
            End Get
            Set
                Me.creditApprovedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property customerGroup() As customerGroup
            Get
                ' Returns the held customerGroup itself, so edits made through it change this
                ' customer info.
                Return Me.customerGroupField
            End Get
            Set
                Me.customerGroupField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deltaCustomerId() As Integer
            Get
                Return Me.deltaCustomerIdField
            End Get
            Set
                Me.deltaCustomerIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("listDiscounts", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property listDiscounts() As discount()
            Get
                ' Returns the array itself, so replacing an item in it changes what this object
                ' serializes.
                Return Me.listDiscountsField
            End Get
            Set
                ' Stores the given array reference, so later changes the caller makes to that
                ' array show here too.
                Me.listDiscountsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                ' Returns Nothing when no name element was read.
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orgNo() As String
            Get
                Return Me.orgNoField
            End Get
            Set
                Me.orgNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property altalioCustomerId() As Integer
            Get
                Return Me.altalioCustomerIdField
            End Get
            Set
                Me.altalioCustomerIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property phoneNo() As String
            Get
                ' Returns Nothing when no phoneNo element was read.
                Return Me.phoneNoField
            End Get
            Set
                Me.phoneNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property postCity() As String
            Get
                ' Returns Nothing both for an xsi:nil postCity and for a missing one.
                Return Me.postCityField
            End Get
            Set
                Me.postCityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postNo() As String
            Get
                Return Me.postNoField
            End Get
            Set
                Me.postNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property welcomeMessage() As String
            Get
                ' Returns Nothing both for an xsi:nil welcomeMessage and for a missing one.
                Return Me.welcomeMessageField
            End Get
            Set
                Me.welcomeMessageField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class customerGroup
        
        ''' <summary>
        ''' Always written, and 0 when unset. Inside customerInfo, this whole object may still be
        ''' sent as xsi:nil.
        ''' </summary>
        Private customerGroupIdField As Integer
        
        Private nameField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property customerGroupId() As Integer
            Get
                Return Me.customerGroupIdField
            End Get
            Set
                Me.customerGroupIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                ' Returns Nothing when no name element was read; it is left out on write when
                ' Nothing.
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Partial Public Class discount
        
        ''' <summary>
        ''' Eleven members of this class are nullable values, each with its own ...Specified flag.
        ''' Only deleteDiscount and discountId are always written. A member whose flag is False is
        ''' left out even when it holds a value.
        ''' </summary>
        Private articleIdField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private articleIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' category2Id and categoryId are separate optional elements. Nothing here requires one to
        ''' be set with the other.
        ''' </summary>
        Private category2IdField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private category2IdFieldSpecified As Boolean
        
        Private categoryIdField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private categoryIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' Nullable Integer here, while orderLine.count is a plain always-written Integer, so the
        ''' same element name follows different rules in the two classes.
        ''' </summary>
        Private countField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private countFieldSpecified As Boolean
        
        ''' <summary>
        ''' customerGroupId and customerId are optional elements. Either, both or neither may be
        ''' sent, and nothing here checks which.
        ''' </summary>
        Private customerGroupIdField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private customerGroupIdFieldSpecified As Boolean
        
        Private customerIdField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private customerIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' Always written, so a discount built without setting it sends deleteDiscount as false.
        ''' </summary>
        Private deleteDiscountField As Boolean
        
        ''' <summary>
        ''' Serialized under the element name discount, taken from the attribute string. Changing
        ''' that string changes the wire name; the property name discount1 never appears in the XML.
        ''' </summary>
        Private discount1Field As System.Nullable(Of Decimal)
        
        '''<remarks/>
        Private discount1FieldSpecified As Boolean
        
        ''' <summary>
        ''' Always written, so an unset id goes out as 0.
        ''' </summary>
        Private discountIdField As Integer
        
        Private manufacturerIdField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private manufacturerIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' priceAdjustment and discount1 are separate optional Decimals, and each is sent only when
        ''' its own flag is True.
        ''' </summary>
        Private priceAdjustmentField As System.Nullable(Of Decimal)
        
        '''<remarks/>
        Private priceAdjustmentFieldSpecified As Boolean
        
        Private priceTypeField As System.Nullable(Of Integer)
        
        '''<remarks/>
        Private priceTypeFieldSpecified As Boolean
        
        ''' <summary>
        ''' Written as xs:dateTime. The Date's Kind decides whether an offset, a Z or nothing
        ''' follows the time.
        ''' </summary>
        Private validUntilField As System.Nullable(Of Date)
        
        '''<remarks/>
        Private validUntilFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property articleId() As System.Nullable(Of Integer)
            Get
                Return Me.articleIdField
            End Get
            Set
                Me.articleIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property articleIdSpecified() As Boolean
            Get
                ' The serializer sets this to True on read when an articleId element is present.
                Return Me.articleIdFieldSpecified
            End Get
            Set
                Me.articleIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property category2Id() As System.Nullable(Of Integer)
            Get
                ' Returns Nothing when category2Id was absent or nil; category2IdSpecified shows
                ' which.
                Return Me.category2IdField
            End Get
            Set
                Me.category2IdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property category2IdSpecified() As Boolean
            Get
                Return Me.category2IdFieldSpecified
            End Get
            Set
                Me.category2IdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property categoryId() As System.Nullable(Of Integer)
            Get
                Return Me.categoryIdField
            End Get
            Set
                Me.categoryIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property categoryIdSpecified() As Boolean
            Get
                Return Me.categoryIdFieldSpecified
            End Get
            Set
                Me.categoryIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property count() As System.Nullable(Of Integer)
            Get
                Return Me.countField
            End Get
            Set
                Me.countField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property countSpecified() As Boolean
            Get
                Return Me.countFieldSpecified
            End Get
            Set
                Me.countFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property customerGroupId() As System.Nullable(Of Integer)
            Get
                ' Returns Nothing when customerGroupId was absent or nil; customerGroupIdSpecified
                ' shows whether it was sent.
                Return Me.customerGroupIdField
            End Get
            Set
                Me.customerGroupIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property customerGroupIdSpecified() As Boolean
            Get
                Return Me.customerGroupIdFieldSpecified
            End Get
            Set
                Me.customerGroupIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property customerId() As System.Nullable(Of Integer)
            Get
                Return Me.customerIdField
            End Get
            Set
                Me.customerIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property customerIdSpecified() As Boolean
            Get
                Return Me.customerIdFieldSpecified
            End Get
            Set
                Me.customerIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deleteDiscount() As Boolean
            Get
                Return Me.deleteDiscountField
            End Get
            Set
                Me.deleteDiscountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("discount", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property discount1() As System.Nullable(Of Decimal)
            Get
                ' Returns Nothing if no discount element was read, even though the property here
                ' is named discount1.
                Return Me.discount1Field
            End Get
            Set
                Me.discount1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property discount1Specified() As Boolean
            Get
                ' The flag must stay named discount1Specified, matching the property name rather
                ' than the element name discount, for the serializer to use it.
                Return Me.discount1FieldSpecified
            End Get
            Set
                Me.discount1FieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property discountId() As Integer
            Get
                ' Returns 0 when no discountId was set or read.
                Return Me.discountIdField
            End Get
            Set
                Me.discountIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property manufacturerId() As System.Nullable(Of Integer)
            Get
                ' Returns Nothing when manufacturerId was absent or nil.
                Return Me.manufacturerIdField
            End Get
            Set
                Me.manufacturerIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property manufacturerIdSpecified() As Boolean
            Get
                Return Me.manufacturerIdFieldSpecified
            End Get
            Set
                Me.manufacturerIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property priceAdjustment() As System.Nullable(Of Decimal)
            Get
                ' Returns Nothing when priceAdjustment was absent or nil; priceAdjustmentSpecified
                ' shows which.
                Return Me.priceAdjustmentField
            End Get
            Set
                Me.priceAdjustmentField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property priceAdjustmentSpecified() As Boolean
            Get
                Return Me.priceAdjustmentFieldSpecified
            End Get
            Set
                Me.priceAdjustmentFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property priceType() As System.Nullable(Of Integer)
            Get
                ' Returns Nothing when priceType was absent or nil.
                Return Me.priceTypeField
            End Get
            Set
                Me.priceTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property priceTypeSpecified() As Boolean
            Get
                ' The serializer sets this to True when a priceType element is read.
                Return Me.priceTypeFieldSpecified
            End Get
            Set
                Me.priceTypeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property validUntil() As System.Nullable(Of Date)
            Get
                ' Returns Nothing when no validUntil was read; validUntilSpecified shows whether
                ' the element appeared.
                Return Me.validUntilField
            End Get
            Set
                ' Setting a date alone sends nothing; validUntilSpecified must also be True.
                Me.validUntilField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property validUntilSpecified() As Boolean
            Get
                Return Me.validUntilFieldSpecified
            End Get
            Set
                Me.validUntilFieldSpecified = value
            End Set
        End Property
    End Class
    
End Namespace
