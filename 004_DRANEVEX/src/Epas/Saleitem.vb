' Defines plain data classes that the XmlSerializer maps to and from payment-terminal protocol
' messages: display and diagnosis responses, card acquisition, balance inquiry, transaction
' status, reversal, display output, card reader commands and receipt data blocks. The classes nest
' by holding one another in public fields, so an object graph the caller builds becomes nested XML
' elements, while scalar fields become XML attributes. An optional attribute with a value type is
' paired with a Specified flag that the serializer ignores; that flag decides whether the
' attribute is written at all. Fields marked DefaultValue are left out of the output when they
' equal that default. No class has methods or validation, so every rule comes from the serializer
' attributes.
Imports System.ComponentModel

Namespace Epas
''' <summary>
''' Carries the results of a display request. Each OutputResult array entry is written as its own
''' OutputResult element directly inside this element, with no wrapping list element. A Nothing
''' array writes no OutputResult elements. DebuggerStepThrough on this and every class below makes
''' the debugger step over their code.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class DisplayResponseType
    <System.Xml.Serialization.XmlElementAttribute("OutputResult", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public OutputResult() As OutputResultType
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class HostStatusType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public AcquirerID As String
    ''' <summary>
    ''' The initializer and DefaultValue must agree. The serializer omits IsReachableFlag when it is
    ''' True, and a reader that finds no attribute keeps the initializer's True. A host therefore
    ''' counts as reachable unless the XML says IsReachableFlag="false".
    ''' </summary>
    <System.ComponentModel.DefaultValue(True), System.Xml.Serialization.XmlAttributeAttribute()> Public IsReachableFlag As Boolean = True
End Class


''' <summary>
''' Answer to a diagnosis request. LoggedWorkstationID and HostStatus are arrays written as repeated
''' sibling elements, so two HostStatusType entries produce two HostStatus elements, each with its
''' own AcquirerID attribute.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class DiagnosisResponseType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Response As ResponseType
    <System.Xml.Serialization.XmlElementAttribute("LoggedWorkstationID", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public LoggedWorkstationID() As String
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public POIStatus As POIStatusType
    <System.Xml.Serialization.XmlElementAttribute("HostStatus", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public HostStatus() As HostStatusType
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class CardAcquisitionResponseType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Response As ResponseType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public POIData As POIDataType
    ''' <summary>
    ''' PaymentBrand, LoyaltyBrand and EntryMethod each write one element per string, with the
    ''' string as element text. For example, a PaymentBrand array of two names gives two
    ''' PaymentBrand elements in array order.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("PaymentBrand", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public PaymentBrand() As String
    <System.Xml.Serialization.XmlElementAttribute("LoyaltyBrand", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public LoyaltyBrand() As String
    <System.Xml.Serialization.XmlElementAttribute("EntryMethod", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public EntryMethod() As String
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public PaymentInstrumentData As PaymentInstrumentDataType
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class PaymentAccountStatusType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public PaymentInstrumentData As PaymentInstrumentDataType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public PaymentAcquirerData As PaymentAcquirerDataType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Currency As String
    ''' <summary>
    ''' CurrentBalance is a Decimal and cannot be Nothing, so absence is expressed through
    ''' CurrentBalanceSpecified rather than through this field.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CurrentBalance As Decimal
    ''' <summary>
    ''' The serializer writes CurrentBalance only when this flag is True, and sets the flag to True
    ''' when a read message contains the attribute. Assigning CurrentBalance = 250 without setting
    ''' the flag sends no balance at all.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public CurrentBalanceSpecified As Boolean
End Class

''' <summary>
''' The three account status blocks are independent child elements. Any of them left as Nothing is
''' omitted, so a response may carry only a payment status, only a loyalty status, or several of
''' them.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class BalanceInquiryResponseType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Response As ResponseType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public PaymentAccountStatus As PaymentAccountStatusType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public LoyaltyAccountStatus As LoyaltyAccountStatusType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public StoredValueAccountStatus As StoredValueAccountStatusType
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class TransactionStatusRequestType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public MessageReference As MessageReferenceType
    ''' <summary>
    ''' When ReceiptReprintFlag is False it matches the default and is not written, so the attribute
    ''' only appears in the XML as ReceiptReprintFlag="true".
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute(False), System.Xml.Serialization.XmlAttributeAttribute()> Public ReceiptReprintFlag As Boolean = False
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class ReversalRequestType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public OriginalTransaction As OriginalTransactionType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public SaleReferenceID As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ReversalReason As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ReversedAmount As Decimal
    ''' <summary>
    ''' ReversedAmount goes out only when this is True. For example, ReversedAmount = 12.50 with the
    ''' flag False sends a reversal without an amount; with the flag True it adds
    ''' ReversedAmount="12.50".
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public ReversedAmountSpecified As Boolean
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class DisplayOutputType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public OutputContent As OutputContentType
    ''' <summary>
    ''' The bytes are written as base64 text inside an OutputSignature element. A Nothing array
    ''' produces no element, and a read fills the array by decoding that text.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> Public OutputSignature() As Byte
    <System.ComponentModel.DefaultValueAttribute(True), System.Xml.Serialization.XmlAttributeAttribute()> Public ResponseRequiredFlag As Boolean = True
    ''' <summary>
    ''' MinimumDisplayTime is kept as a String although the XML type is integer, so callers must
    ''' supply digit text themselves. The value "0" equals the default and is omitted, while "5" is
    ''' written as MinimumDisplayTime="5".
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute("0"), System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> Public MinimumDisplayTime As String = "0"
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Device As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public InfoQualify As String
End Class

''' <summary>
''' Describes one piece of displayed or printed text. Value becomes the element's text content and
''' every other field becomes an attribute. The integer-typed CharacterSet, StartRow and StartColumn
''' are Strings, so they are written as given and left out when Nothing.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class OutputTextType
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="integer")> Public CharacterSet As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Font As String
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="integer")> Public StartRow As String
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="integer")> Public StartColumn As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Color As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CharacterWidth As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CharacterHeight As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CharacterStyle As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Alignment As String
    ''' <summary>
    ''' True is the default and is not written. Only EndOfLineFlag="false" appears in the output,
    ''' and a missing attribute reads back as True.
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute(True), System.Xml.Serialization.XmlAttributeAttribute()> Public EndOfLineFlag As Boolean = True
    <System.Xml.Serialization.XmlTextAttribute()> Public Value As String
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class MenuEntryType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public TextLine As String
    ''' <summary>
    ''' MenuEntryTag is omitted when it equals "Selectable". A reader that finds no MenuEntryTag
    ''' therefore gets "Selectable" from the initializer, not Nothing.
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute("Selectable"), System.Xml.Serialization.XmlAttributeAttribute()> Public MenuEntryTag As String = "Selectable"
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class OutputBarcodeType

    ''' <summary>
    ''' The barcode kind defaults to "EAN13" both when serializing, where it is omitted, and when
    ''' reading, where a missing attribute keeps the initializer.
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute("EAN13"), System.Xml.Serialization.XmlAttributeAttribute()> Public BarcodeType As String = "EAN13"

    <System.Xml.Serialization.XmlAttributeAttribute()> Public BarcodeValue As String

    ''' <summary>
    ''' Value is the element's text content, separate from the BarcodeValue attribute; both can be
    ''' present in one element.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()> Public Value As String
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class BitmapType

    ''' <summary>
    ''' ImageData is base64-encoded into an attribute rather than an element, so the whole image
    ''' becomes one attribute value whose length grows by about four characters for every three
    ''' bytes.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="base64Binary")> Public ImageData() As Byte

    <System.Xml.Serialization.XmlTextAttribute()> Public Value As String
End Class

''' <summary>
''' APDUData is a base64 child element, while class, instruction, both parameters and expected
''' length are separate base64 attributes. Each byte array is encoded on its own, so a one-byte
''' array becomes a four-character attribute ending in "==".
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class CardReaderAPDURequestType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> Public APDUData() As Byte
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="base64Binary")> Public APDUClass() As Byte
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="base64Binary")> Public APDUInstruction() As Byte
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="base64Binary")> Public APDUPar1() As Byte
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="base64Binary")> Public APDUPar2() As Byte
    <System.Xml.Serialization.XmlAttributeAttribute(dataType:="base64Binary")> Public APDUExpectedLength() As Byte
End Class

''' <summary>
''' Each of the five Decimal attributes has its own Specified flag. For example, MonthlyFee = 29
''' with MonthlyFeeSpecified True and StartFeeSpecified False writes MonthlyFee="29" and no
''' StartFee. DurationInMonths and NumberOfPaymentFreeMonths are integer-typed Strings written as
''' given.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class StorePayPaymentPlanType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Id As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public StartFee As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public StartFeeSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public MonthlyFee As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public MonthlyFeeSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> Public DurationInMonths As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public MonthlyCost As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public MonthlyCostSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public InterestRate As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public InterestRateSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public InterestRateEffective As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public InterestRateEffectiveSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> Public NumberOfPaymentFreeMonths As String
End Class

''' <summary>
''' Every field is a String attribute, and fields left as Nothing are simply not written.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class StorePayCustomerType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Name As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public SecurityNumber As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Address As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public PostalCode As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public PostArea As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public PhoneNumber As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Email As String
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class StorePayContractType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ContractId As String
    ''' <summary>
    ''' Confirmed and Approved are Strings, not Booleans, so whatever text is assigned is sent
    ''' unchanged and nothing here interprets it.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Confirmed As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Approved As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ApprovedAmount As Decimal
    ''' <summary>
    ''' ApprovedAmount is written only when this flag is True; a zero amount with the flag False and
    ''' a missing amount look the same in the XML.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public ApprovedAmountSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ReferenceNumber As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ContractResponseInformation As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public LegalContractName As String
End Class

''' <summary>
''' Groups contract, customer and payment plan as three optional child elements of a receipt data
''' block, each omitted when Nothing.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class StorePayReceiptDataType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Contract As StorePayContractType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Customer As StorePayCustomerType
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public PaymentPlan As StorePayPaymentPlanType
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class DccDataType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Provider As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Rate As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public RateSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Source As String
    ''' <summary>
    ''' The brackets escape DateTime because it is also a type name. The XML attribute is still
    ''' named DateTime and is written in XML dateTime form only when DateTimeSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> Public [DateTime] As Date
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public DateTimeSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Amount As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public AmountSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CurrencyNum As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CurrencyCode As String
    ''' <summary>
    ''' Exponent, CurrencyNum and CurrencyCode are free Strings; nothing in this class links them to
    ''' Amount or Rate.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Exponent As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public MarkUp As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public MarkUpSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Gratuity As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public GratuitySpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Scheme As String
End Class

''' <summary>
''' Holds three String attributes exactly as provided, with no parsing or checks.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class EmvDataType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ApplicationId As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Tvr As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Tsi As String
End Class

''' <summary>
''' All four card fields are String attributes, written only when set.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class PrintCardDataType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public MaskedPan As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Name As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CreditDebit As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public PaymentCode As String
End Class

''' <summary>
''' Every authorisation field is a String attribute passed through unchanged, including ResponseCode
''' and ApprovalCode.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class AuthorisationDataType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public PosEntryMode As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public IdMethod As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public VerifiedByDevice As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Channel As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Responder As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ResponseCode As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public FinancialInstitution As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public BatchNumber As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ApprovalCode As String
End Class

''' <summary>
''' Six Decimal attributes each carry their own Specified flag, and Total is an independent field.
''' Nothing computes Total: with Amount 100 and CashBack 20, Total stays 0 and is not written until
''' it is assigned and TotalSpecified is True.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class TransactionDataType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Type As String
    ''' <summary>
    ''' Written as the DateTime attribute only when DateTimeSpecified is True; an unset Date would
    ''' otherwise be sent as its minimum value.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> Public [DateTime] As Date
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public DateTimeSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CurrencyCode As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CurrencyNum As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Amount As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public AmountSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CashBack As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public CashBackSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Gratuity As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public GratuitySpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Vat As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public VatSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public CashAdvanceCharge As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public CashAdvanceChargeSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Total As Decimal
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public TotalSpecified As Boolean
    <System.Xml.Serialization.XmlAttributeAttribute()> Public ReferenceNumber As String
End Class

''' <summary>
''' Merchant details are all String attributes; an address spread over Address1 to Address3 keeps
''' each line as a separate attribute.
''' </summary>
<System.Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategory("code")> Public Class MerchantDataType
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Name As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Address1 As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Address2 As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public Address3 As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public PhoneNumber As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public OrganisationNumber As String
    <System.Xml.Serialization.XmlAttributeAttribute()> Public HelplineNumber As String
End Class

End Namespace
