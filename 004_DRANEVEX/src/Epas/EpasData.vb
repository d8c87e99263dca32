' Plain data classes that System.Xml.Serialization.XmlSerializer maps to and from XML messages:
' requests for login, logout, payment, loyalty, PIN entry, printing, display, input, totals,
' diagnosis, service enabling and administration, plus the nested parts they share. None of the
' classes has methods; the attributes on each field alone decide the XML shape. Child objects are
' written as unqualified elements, scalars mostly as XML attributes. Value-type attributes come
' paired with an ignored Boolean "Specified" flag that decides whether the value is written.
' Fields carrying DefaultValueAttribute are left out of the output while they still hold that
' default. Option Strict Off lets callers assign these fields with implicit narrowing conversions
' and late-bound calls.
Option Strict Off

Namespace Epas

    ''' <summary>
    ''' Receipt content inside a print request, built wholly from child elements with no attributes.
    ''' Form Unqualified, used on every element in this file, writes each child without a namespace
    ''' prefix, so documents must carry these names unqualified for reading to succeed. A
    ''' reference-typed field left as Nothing is left out of the output, so a receipt with only
    ''' HeaderLine set serializes to a single child element. Serializable, DebuggerStepThrough and
    ''' DesignerCategory("code"), repeated on every class here, allow binary serialization, make the
    ''' debugger step over these members, and stop Visual Studio from opening the class in a
    ''' designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ReceiptOutputType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Transaction As TransactionTypeCode

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public HeaderLine As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public FooterLine As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Message As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public MerchantData As MerchantDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public BankAgentName As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AcquirerReference As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TerminalId As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public OperatorId As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TransactionData As TransactionDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AuthorisationData As AuthorisationDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardData As PrintCardDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public EmvData As EmvDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DCC As DccDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public StorePay As StorePayReceiptDataType
    End Class

    ''' <summary>
    ''' Pairs the print output settings with the receipt content above. Either member may be
    ''' Nothing, in which case its element is simply absent, so the receiving side decides what a
    ''' request with one part missing means.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PrintRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PrintOutput As PrintOutputType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ReceiptData As ReceiptOutputType
    End Class

    ''' <summary>
    ''' PIN entry request in which only the cardholder PIN is a child element and every other
    ''' setting is an attribute. The field PINRequestType1 is renamed to "PINRequestType" on the
    ''' wire because Visual Basic does not allow a member with the same name as its class.
    ''' MaxWaitingTime is held as a String but marked DataType "integer", so it must carry an
    ''' xs:integer lexical value such as "30", not free text. String attributes left as Nothing are
    ''' not written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PINRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardholderPIN As CardholderPINType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute("PINRequestType")> _
        Public PINRequestType1 As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PINVerifMethod As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public AdditionalInput As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PINEncAlgorithm As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PINFormat As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public KeyReference As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> _
        Public MaxWaitingTime As String
    End Class

    ''' <summary>
    ''' Payment details attached to a payment request. PaymentType starts as "Normal" and is written
    ''' only after it is changed, because DefaultValueAttribute tells the serializer to skip a value
    ''' equal to the default; setting "Refund" writes PaymentType="Refund". On reading, a missing
    ''' attribute leaves the field at "Normal" through the initializer. SplitPaymentFlag works the
    ''' same way and appears only when True. RequestedReservationTimePeriod is an xs:integer element
    ''' held as text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PaymentDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardAcquisitionReference As TransactionIdentificationType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public OriginalTransaction As OriginalTransactionType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="integer")> _
        Public RequestedReservationTimePeriod As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PaymentInstrumentData As PaymentInstrumentDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("Normal")> _
        Public PaymentType As String = "Normal"

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute(False)> _
        Public SplitPaymentFlag As Boolean = False
    End Class

    ''' <summary>
    ''' Amounts of a payment, all Decimal attributes. A Decimal can't be Nothing, so each one has an
    ''' XmlIgnore "Specified" partner that the serializer checks by naming convention. Setting
    ''' RequestedAmount = 125.5 without RequestedAmountSpecified = True writes no RequestedAmount
    ''' attribute at all. When reading, the serializer sets the flag True for each attribute it
    ''' finds, so a false flag means the value was absent, not zero. Currency is a plain String and
    ''' is written whenever it isn't Nothing. Values are written with the invariant culture, using
    ''' "." as the decimal separator.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class AmountsReqType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Currency As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public RequestedAmount As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public RequestedAmountSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CashBackAmount As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public CashBackAmountSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TipAmount As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public TipAmountSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PaidAmount As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public PaidAmountSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public MinimumAmountToDeliver As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public MinimumAmountToDeliverSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public MaximumCashBackAmount As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public MaximumCashBackAmountSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public MinimumSplitAmount As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public MinimumSplitAmountSpecified As Boolean
    End Class

    ''' <summary>
    ''' Transaction part of a payment request. SaleItem is an array mapped to repeated sibling
    ''' SaleItem elements with no wrapper element; an array of three items writes three SaleItem
    ''' children in array order, and Nothing writes none. Reading back collects every SaleItem child
    ''' into a new array, so order is kept but duplicates are not merged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PaymentTransactionType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AmountsReq As AmountsReqType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public OriginalTransaction As OriginalTransactionType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TransactionConditions As TransactionConditionsType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("SaleItem", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleItem() As SaleItemType
    End Class

    ''' <summary>
    ''' Conditions shared by payment and loyalty transactions. The three String arrays become
    ''' repeated elements named after each field, one per entry. AllowChipXpress, WaitCardRemoval,
    ''' DisableTip and DisableBankAxept hold Boolean-like text as Strings, so the default check is
    ''' an exact string comparison: "true" is omitted, while "True" differs from the default and is
    ''' written. ForceOnlineFlag is a real Boolean and appears only when True. LoyaltyHandling
    ''' starts at "Allowed" and is written only when changed. CustomerLanguage and
    ''' MerchantCategoryCode are written only when not Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class TransactionConditionsType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("AllowedPaymentBrand", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AllowedPaymentBrand() As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("AllowedLoyaltyBrand", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AllowedLoyaltyBrand() As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ForceEntryMethod", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ForceEntryMethod() As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("Allowed")> _
        Public LoyaltyHandling As String = "Allowed"

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("true")> _
        Public AllowChipXpress As String = "true"

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("true")> _
        Public WaitCardRemoval As String = "true"

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("false")> _
        Public DisableTip As String = "false"

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("false")> _
        Public DisableBankAxept As String = "false"

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CustomerLanguage As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute(False)> _
        Public ForceOnlineFlag As Boolean = False

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public MerchantCategoryCode As String
    End Class

    ''' <summary>
    ''' One line item of a sale. Quantity and UnitPrice are optional Decimal elements and are
    ''' written only when their Specified flags are True. ItemAmount has no such flag, so it is
    ''' always written as an attribute, as 0 if never assigned. ItemID is text typed xs:integer, so
    ''' a value like "1" is expected. ProductCode and EanUpc are attributes, while UnitOfMeasure,
    ''' TaxCode, SaleChannel and AdditionalProductInfo are child elements, so moving a field between
    ''' the two kinds changes the XML that peers must accept.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SaleItemType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public UnitOfMeasure As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Quantity As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public QuantitySpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public UnitPrice As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public UnitPriceSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TaxCode As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleChannel As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AdditionalProductInfo As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> _
        Public ItemID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ProductCode As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public EanUpc As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ItemAmount As Decimal
    End Class

    ''' <summary>
    ''' Top-level payment request holding sale data, the transaction with its amounts and items,
    ''' payment details and any number of LoyaltyData entries. LoyaltyData is written as repeated
    ''' sibling elements without a wrapper, and a Nothing array leaves them out entirely.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PaymentRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleData As SaleDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PaymentTransaction As PaymentTransactionType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PaymentData As PaymentDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("LoyaltyData", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyData() As LoyaltyDataType
    End Class

    ''' <summary>
    ''' Loyalty details that ride inside a payment or loyalty request, each part an optional child
    ''' element omitted when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LoyaltyDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardAcquisitionReference As TransactionIdentificationType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyAccountID As LoyaltyAccountIDType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyAmount As LoyaltyAmountType
    End Class

    ''' <summary>
    ''' Loyalty transaction body. The field LoyaltyTransactionType1 is written as the
    ''' "LoyaltyTransactionType" attribute because a member can't share its class's name.
    ''' TotalAmount is written only when TotalAmountSpecified is True, so a total of 0 still needs
    ''' the flag set to appear. SaleItem follows the same repeated-element rule as in
    ''' PaymentTransactionType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LoyaltyTransactionType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public OriginalTransaction As OriginalTransactionType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TransactionConditions As TransactionConditionsType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("SaleItem", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleItem() As SaleItemType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute("LoyaltyTransactionType")> _
        Public LoyaltyTransactionType1 As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Currency As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TotalAmount As Decimal

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public TotalAmountSpecified As Boolean
    End Class

    ''' <summary>
    ''' Top-level loyalty request, the loyalty counterpart of PaymentRequestType: same SaleData and
    ''' repeated LoyaltyData, with a loyalty transaction in place of the payment parts.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LoyaltyRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleData As SaleDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyTransaction As LoyaltyTransactionType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("LoyaltyData", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyData() As LoyaltyDataType
    End Class

    ''' <summary>
    ''' Logout request with no members; it serializes to an element with no attributes or children,
    ''' so the element's presence alone carries the request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LogoutRequestType

    End Class

    ''' <summary>
    ''' Addresses and file name used by a login request; each String is a child element, left out
    ''' when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ConfigDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TxnHostAddress As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ConfigHostAddress As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ConfigFile As String
    End Class

    ''' <summary>
    ''' ID and Password are both written as plain-text XML attributes whenever they are not Nothing,
    ''' so any serialized login request that includes this element carries them as readable text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class StorePayLoginType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Password As String
    End Class

    ''' <summary>
    ''' Describes the sale application to the other side through four optional String attributes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SaleSoftwareType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ManufacturerID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ApplicationName As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public SoftwareVersion As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CertificationCode As String
    End Class

    ''' <summary>
    ''' Login request. DateTime is a Date element with no Specified partner, so it is always written
    ''' as xs:dateTime; an unassigned Date is written as the minimum value, at midnight on the first
    ''' day of year 1. TrainingModeFlag appears only when True. The field named DateTime holds a
    ''' Date and shadows the type name inside this class only. Optional parts such as ConfigData or
    ''' StorePay are written only when set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LoginRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DateTime As Date

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleSoftware As SaleSoftwareType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public StorePay As StorePayLoginType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ConfigData As ConfigDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleTerminalData As SaleTerminalDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute(False)> _
        Public TrainingModeFlag As Boolean = False

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public OperatorLanguage As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public OperatorID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ShiftNumber As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public POISerialNumber As String
    End Class

    ''' <summary>
    ''' Asks for input while showing output; both parts are optional child elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class InputRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DisplayOutput As DisplayOutputType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public InputData As InputDataType
    End Class

    ''' <summary>
    ''' Selects which totals are wanted; every filter is an optional String attribute, and an unset
    ''' filter is simply not written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class TotalFilterType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public POIID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public WorkstationID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public OperatorID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ShiftNumber As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TotalsGroupID As String
    End Class

    ''' <summary>
    ''' Totals request. TotalDetails is a single String element here, so several details have to fit
    ''' in one text value rather than repeated elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class GetTotalsRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TotalDetails As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TotalFilter As TotalFilterType
    End Class

    ''' <summary>
    ''' Enables services on the other side. ServicesEnabled is one text element and
    ''' TransactionAction an attribute; DisplayOutput may be attached to show text at the same time.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class EnableServiceRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ServicesEnabled As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DisplayOutput As DisplayOutputType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TransactionAction As String
    End Class

    ''' <summary>
    ''' Input options for a prompt. The field is bracketed as [Option] because Option is a Visual
    ''' Basic keyword, and each entry becomes a repeated "Option" element. Type and Required are
    ''' attributes held as Strings, so Required compares as text, not as a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PromptInputType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Option", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public [Option]() As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Type As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Required As String
    End Class

    ''' <summary>
    ''' Display request carrying any number of DisplayOutput elements, repeated without a wrapper,
    ''' plus an optional prompt id and input description.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class DisplayRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("DisplayOutput", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DisplayOutput() As DisplayOutputType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PromptId As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Input As PromptInputType
    End Class

    ''' <summary>
    ''' Diagnosis request. HostDiagnosisFlag is written only when True, because of its default of
    ''' False, so a request with the flag False looks the same as one from code that never set it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class DiagnosisRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public POIID As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute(False)> _
        Public HostDiagnosisFlag As Boolean = False
    End Class

    ''' <summary>
    ''' Configuration location for an admin request, using the same two element names as
    ''' ConfigDataType but without the transaction host address.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class AdminDataType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ConfigHostAddress As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ConfigFile As String
    End Class

    ''' <summary>
    ''' Admin request holding a service identification, given as element text with date attributes,
    ''' and optional admin data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class AdminRequestType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ServiceIdentification As AdminRequestTypeServiceIdentification

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AdminData As AdminDataType
    End Class

    ''' <summary>
    ''' AnonymousType marks this as the element type declared inline within AdminRequestType in the
    ''' schema, so it has no XML type name of its own. Value is written as the element's text
    ''' content through XmlTextAttribute, and StartDate and EndDate as attributes on that element,
    ''' giving the shape ServiceIdentification StartDate EndDate with the text inside. StartDate and
    ''' EndDate are held as free Strings; no date format is enforced here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class AdminRequestTypeServiceIdentification

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public StartDate As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public EndDate As String

        '''<remarks/>
        <System.Xml.Serialization.XmlTextAttribute()> _
        Public Value As String
    End Class

End Namespace
