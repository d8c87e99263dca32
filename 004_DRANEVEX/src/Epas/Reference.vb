' Plain data classes that XmlSerializer maps to and from XML messages: each public field becomes
' either a child element (XmlElement, written without a namespace qualifier) or an attribute
' (XmlAttribute) of its class's element. Response classes such as PrintResponseType or
' LoginResponseType pair a ResponseType element with payload classes defined here, which nest
' further, for example LoginResponseType to POISystemDataType to POITerminalDataType to
' POIProfileType. Optional value-type members are paired with XmlIgnore'd Specified Booleans that
' decide whether the value is written and report whether it was read. The classes hold no logic;
' callers fill the fields before serializing and read them after deserializing.
Namespace Epas

    ''' <summary>
    ''' Serializable allows runtime serialization of the class, DebuggerStepThrough makes the
    ''' debugger step over it, and DesignerCategory("code") opens the file in the code editor rather
    ''' than a designer; the same attribute set heads every class below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SaleDataType

        ''' <summary>
        ''' XmlSerializer writes child elements in field declaration order, so moving fields in this
        ''' class reorders SaleTransactionID, SaleTerminalData and the rest in the output.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleTransactionID As TransactionIdentificationType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleTerminalData As SaleTerminalDataType

        ''' <summary>
        ''' A String element is written as text content; when the field is Nothing no SaleToPOIData
        ''' element is emitted at all, while an empty string still produces an empty element, so
        ''' absent and empty stay distinct.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleToPOIData As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleToAcquirerData As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleToIssuerData As SaleToIssuerDataType

        ''' <summary>
        ''' Attribute strings left as Nothing are omitted; these attributes are declared after the
        ''' child elements but are still written on the element's opening tag.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public OperatorID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public OperatorLanguage As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ShiftNumber As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public SaleReferenceID As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SaleTerminalDataType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleCapabilities As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleProfile As SaleProfileType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TerminalEnvironment As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TotalsGroupID As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SaleProfileType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ServiceProfiles As String

        ''' <summary>
        ''' DefaultValue and the initializer work together: XmlSerializer skips the attribute when
        ''' the field equals "Standard", and when reading XML without it the initializer leaves
        ''' "Standard" in place. Without the initializer a missing attribute would read back as
        ''' Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("Standard")> _
        Public GenericProfile As String = "Standard"

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class StoredValueDataType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public StoredValueAccountID As StoredValueAccountIDType

        ''' <summary>
        ''' OriginalTransaction is omitted when Nothing; when set, its own elements and attributes
        ''' are nested inside an OriginalTransaction element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public OriginalTransaction As OriginalTransactionType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public StoredValueProvider As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public StoredValueTransactionType As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ProductCode As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public EanUpc As String

        ''' <summary>
        ''' ItemAmount has no ItemAmountSpecified partner, so it is always written; an unset field
        ''' appears as ItemAmount="0" rather than being left out.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ItemAmount As Decimal

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Currency As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class StoredValueAccountIDType

        ''' <summary>
        ''' An array on an XmlAttribute is written as one attribute holding the items separated by
        ''' spaces, e.g. {"A", "B"} becomes EntryMethod="A B", and reading splits on whitespace, so
        ''' an item containing a space would not round-trip.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public EntryMethod() As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public IdentificationType As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public StoredValueID As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class OriginalTransactionType

        ''' <summary>
        ''' POITransactionID and ReferenceNumber share one class and are told apart only by element
        ''' name, so renaming either field changes which element the value lands in.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POITransactionID As TransactionIdentificationType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ApprovalCode As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ReferenceNumber As TransactionIdentificationType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public StorePay As StorePayReversalType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public WorkstationID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public POIID As String

        ''' <summary>
        ''' True is both initializer and DefaultValue, so the attribute appears only when the flag
        ''' is set to False; a message without it deserializes as True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute(True)> _
        Public ReuseCardDataFlag As Boolean = True

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class TransactionStatusResponseType

        ''' <summary>
        ''' Each of the three elements is omitted when its field is Nothing, so a status response
        ''' may carry only Response.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Response As ResponseType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public MessageReference As MessageReferenceType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public RepeatedMessageResponse As RepeatedMessageResponseType

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class MessageReferenceType

        ''' <summary>
        ''' All five identifiers are plain attributes with no defaults, so each one appears only
        ''' when assigned a non-Nothing value.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public MessageCategory As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ServiceID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public DeviceID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public WorkstationID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public POIID As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class StoredValueAccountStatusType

        ''' <summary>
        ''' StoredValueAccountStatusType reuses StoredValueAccountIDType, the same class
        ''' StoredValueDataType embeds, so a change to that class alters both messages.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public StoredValueAccountID As StoredValueAccountIDType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ReferenceNumber As TransactionIdentificationType

        ''' <summary>
        ''' CurrentBalance is written only when CurrentBalanceSpecified is True; setting the balance
        ''' alone leaves it out of the XML. After deserializing, CurrentBalanceSpecified tells
        ''' whether 0 was sent or the attribute was absent.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CurrentBalance As Decimal

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public CurrentBalanceSpecified As Boolean

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class StoredValueResponseType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Response As ResponseType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POIData As POIDataType

        ''' <summary>
        ''' With an element name on an array field, each item is written as its own
        ''' StoredValueResult sibling with no wrapping element; Nothing or an empty array writes
        ''' none, and reading gathers every StoredValueResult element into the array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("StoredValueResult", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public StoredValueResult() As StoredValueResultType

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class TransactionTotalsType

        ''' <summary>
        ''' PaymentTotals and LoyaltyTotals are repeated sibling elements in the same way, one per
        ''' array item, with all PaymentTotals items written before any LoyaltyTotals ones.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("PaymentTotals", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PaymentTotals() As PaymentTotalsType

        <System.Xml.Serialization.XmlElementAttribute("LoyaltyTotals", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyTotals() As LoyaltyTotalsType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public AcquirerID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ErrorCondition As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ReconciliationID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CardBrand As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public POIID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public WorkstationID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public OperatorID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ShiftNumber As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TotalsGroupID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PaymentCurrency As String

        ''' <summary>
        ''' LoyaltyUnit follows the same default pattern as GenericProfile: a value of "Point" is
        ''' not written, and an absent attribute reads back as "Point".
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("Point")> _
        Public LoyaltyUnit As String = "Point"

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public LoyaltyCurrency As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PaymentTotalsType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TransactionType As String

        ''' <summary>
        ''' DataType "integer" maps the schema integer type onto a String, which holds any number of
        ''' digits without overflow; code that needs arithmetic on TransactionCount must parse it.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> _
        Public TransactionCount As String

        ''' <summary>
        ''' TransactionAmount is a Decimal with no Specified partner, so it is always written, as 0
        ''' when unset.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TransactionAmount As Decimal

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LoyaltyTotalsType

        ''' <summary>
        ''' LoyaltyTotalsType has the same shape as PaymentTotalsType, but the two are separate
        ''' types, so a change to one does not carry over to the other.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TransactionType As String

        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> _
        Public TransactionCount As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TransactionAmount As Decimal

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ICCResetDataType

        ''' <summary>
        ''' DataType base64Binary writes the byte array as Base64 text inside the attribute and
        ''' decodes it on reading; a Nothing array leaves the attribute out.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="base64Binary")> _
        Public ATRValue() As Byte

        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="base64Binary")> _
        Public CardStatusWords() As Byte

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PrintResponseType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Response As ResponseType

        ''' <summary>
        ''' DocumentQualifier is an attribute beside the Response element and is omitted when
        ''' Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public DocumentQualifier As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PINResponseType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Response As ResponseType

        ''' <summary>
        ''' CardholderPIN is left out of the XML when Nothing, so a PINResponseType can carry only
        ''' the Response.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardholderPIN As CardholderPINType

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class CardholderPINType

        ''' <summary>
        ''' EncrPINBlock is a nested element, while PINFormat and AdditionalInput are attributes on
        ''' the CardholderPIN element itself.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public EncrPINBlock As ContentInformationType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PINFormat As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public AdditionalInput As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class POIProfileType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ServiceProfiles As String

        ''' <summary>
        ''' Same default handling as SaleProfileType.GenericProfile: "Standard" is suppressed on
        ''' write and restored by the initializer when absent on read.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("Standard")> _
        Public GenericProfile As String = "Standard"

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class POITerminalDataType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POICapabilities As String

        ''' <summary>
        ''' POIProfile links POITerminalDataType to POIProfileType; leaving it Nothing drops the
        ''' whole profile, including its GenericProfile.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POIProfile As POIProfileType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TerminalEnvironment As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public POISerialNumber As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class POISoftwareType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ManufacturerID As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public ApplicationName As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public SoftwareVersion As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CertificationCode As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class POISystemDataType

        ''' <summary>
        ''' DateTime is a Date with no Specified partner, so the element is always written; an unset
        ''' field serializes as Date.MinValue in xs:dateTime form.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DateTime As Date

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POISoftware As POISoftwareType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POITerminalData As POITerminalDataType

        ''' <summary>
        ''' POIStatus is optional; when present, each of its Boolean flags is written only if its
        ''' Specified partner is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POIStatus As POIStatusType

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class POIStatusType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public GlobalStatus As String

        ''' <summary>
        ''' Each flag is paired with the XmlIgnore'd Specified field after it; with Specified False
        ''' the flag is not written, so False and absent stay distinguishable. For example,
        ''' SecurityOKFlag = False with SecurityOKFlagSpecified = True writes
        ''' SecurityOKFlag="false".
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public SecurityOKFlag As Boolean

        ''' <summary>
        ''' XmlSerializer finds this partner by name (member name plus Specified) and sets it True
        ''' when the attribute is present on read; renaming either field breaks the pairing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public SecurityOKFlagSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PEDOKFlag As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public PEDOKFlagSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CardReaderOKFlag As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public CardReaderOKFlagSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public PrinterOKFlag As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public PrinterOKFlagSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CommunicationOKFlag As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public CommunicationOKFlagSpecified As Boolean

        ''' <summary>
        ''' FraudPreventionFlag uses the same Specified pairing as the OK flags above.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public FraudPreventionFlag As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public FraudPreventionFlagSpecified As Boolean

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LoginResponseType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Response As ResponseType

        ''' <summary>
        ''' POISystemData nests software, terminal and status details; LoginResponseType is the only
        ''' class here that contains POISystemDataType.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public POISystemData As POISystemDataType

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class InputAmountType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Currency As String

        ''' <summary>
        ''' RequestedAmount has no Specified partner and is always written, while CashBackAmount,
        ''' TipAmount and VatAmount appear only when their Specified field is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public RequestedAmount As Decimal

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public CashBackAmount As Decimal

        ''' <summary>
        ''' Example: CashBackAmount = 10.5 with CashBackAmountSpecified left False produces no
        ''' CashBackAmount attribute; setting it True writes CashBackAmount="10.5".
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public CashBackAmountSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public TipAmount As Decimal

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public TipAmountSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public VatAmount As Decimal

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public VatAmountSpecified As Boolean

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class InputType

        ''' <summary>
        ''' ConfirmedFlag is an element, not an attribute, but the Specified pairing works the same
        ''' way: the element is written only when ConfirmedFlagSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public ConfirmedFlag As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public ConfirmedFlagSpecified As Boolean

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public FunctionKey As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public TextInput As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DigitInput As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Password As ContentInformationType

        ''' <summary>
        ''' MenuEntryNumber is an xs:integer element held as a String, so its text is kept as-is and
        ''' any numeric use must parse it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="integer")> _
        Public MenuEntryNumber As String

        ''' <summary>
        ''' AmountsReq links InputType to InputAmountType and is omitted when Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AmountsReq As InputAmountType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public NonPciCardData As NonPciCardDataType

        ''' <summary>
        ''' InputCommand is an attribute, so it is placed on the Input element's opening tag even
        ''' though it is declared after the child elements.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public InputCommand As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class InputResultType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Response As ResponseType

        ''' <summary>
        ''' Input is omitted when Nothing, so an InputResultType may hold only Response plus the
        ''' Device and InfoQualify attributes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Input As InputType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Device As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public InfoQualify As String

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class InputResponseType

        ''' <summary>
        ''' OutputResult is declared before InputResult, so when both are set it is written first;
        ''' either may be Nothing and is then left out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public OutputResult As OutputResultType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public InputResult As InputResultType

    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class OutputResultType

        ''' <summary>
        ''' OutputResultType has the same Response, Device and InfoQualify members as
        ''' InputResultType but no Input payload.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public Response As ResponseType

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Device As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public InfoQualify As String

    End Class

End Namespace
