' Maps a voucher-import XML message onto classes that System.Xml.Serialization.XmlSerializer reads
' and writes, nested from the VUXML root through vouchers, voucher and transaction down to
' invoice, customer/supplier and payer/receiver details. A caller either builds the tree from a
' VUXML instance downward and serializes it, or deserializes a document into it. Each class is one
' element; its public fields become attributes or child elements, and child elements are written
' in the order the fields are declared. Optional value-type fields are paired with an XmlIgnore'd
' ...Specified flag that decides whether they are written. Numbers the schema types as integers
' are held as strings.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

''' <summary>
''' Root element VUXML with an empty namespace. MessageOwner and MessageType start with fixed
''' default strings, so a new instance writes them without being set, and a document lacking those
''' attributes deserializes with the defaults kept.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=false)>  _
Public Class VUXML
	
	''' <summary>
	''' The single vouchers child. When it is Nothing, XmlSerializer omits the element.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public vouchers As VUXMLVouchers
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public MessageOwner As String = "VismaEnterprise"
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public MessageType As String = "Vouchers"
	
	''' <summary>
	''' This enum attribute has no Specified flag, so it is written on every serialize; if it was
	''' never assigned, it holds the enum value 0.
	''' </summary>
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public MessageVersion As MessageVersionType
End Class

''' <summary>
''' Holds the voucher list plus batch-wide switches, all written as attributes on the vouchers
''' element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchers
	
	''' <summary>
	''' XmlElement on an array writes each entry as a repeated voucher element directly under
	''' vouchers, with no wrapper element. When the array is Nothing, no voucher elements are
	''' written.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("voucher", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public voucher() As VUXMLVouchersVoucher
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public allowDifference As Boolean
	
	''' <summary>
	''' Each ...Specified Boolean controls the field declared just before it. XmlSerializer writes
	''' that field only when the flag is True, and sets the flag to True when it reads the field.
	''' For example, allowDifference = False with the flag unset writes nothing, while the same
	''' value with the flag set writes allowDifference="false". Every other ...Specified field in
	''' these classes follows the same rule.
	''' </summary>
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public allowDifferenceSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public allowIllegalAccount As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public allowIllegalAccountSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public checkCsNo As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public checkCsNoSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public checkVoucherNo As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public checkVoucherNoSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public checkExternalId As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public checkExternalIdSpecified As Boolean
	
	''' <summary>
	''' This is a reference-type attribute, so Nothing simply omits it from the output.
	''' </summary>
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public errorAccount As String
	
	''' <summary>
	''' Declared positiveInteger but held as a String, so this class checks neither sign nor size.
	''' The value is written as given, for example "90", and Nothing omits the attribute.
	''' </summary>
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="positiveInteger")>  _
	Public errorVoucherType As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public accumulateEqualVouchers As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public accumulateEqualVouchersSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public approveVoucher As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public approveVoucherSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public updateVoucher As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public updateVoucherSpecified As Boolean
	
	''' <summary>
	''' The enum is written only when errorFlagSpecified below is True.
	''' </summary>
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public errorFlag As errorFlagTYPE
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public errorFlagSpecified As Boolean
End Class

''' <summary>
''' One voucher. Its header elements come first in the declared order, then its transactions.
''' company, division, year, voucherNo and externalId are attributes of the voucher element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucher
	
	''' <summary>
	''' XmlArray with XmlArrayItem nests the files as an attachments wrapper holding attachment
	''' elements. Nothing omits the wrapper, and because IsNullable is false, Nothing entries inside
	''' the array are skipped.
	''' </summary>
	<System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlArrayItemAttribute("attachment", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
	Public attachments() As VUXMLVouchersVoucherAttachment
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="positiveInteger")>  _
	Public voucherType As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="positiveInteger")>  _
	Public period As String
	
	''' <summary>
	''' DataType date writes only the calendar part in yyyy-MM-dd form, so any time of day set here
	''' is lost on a round trip. With no Specified flag the element is always written, as 0001-01-01
	''' when never set.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="date")>  _
	Public voucherDate As Date
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public responsible As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public accountant As String
	
	''' <summary>
	''' Written as an errorMessages wrapper with one errorMessage element per string.
	''' </summary>
	<System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlArrayItemAttribute("errorMessage", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
	Public errorMessages() As String
	
	''' <summary>
	''' Each entry becomes a repeated transaction element. Because element order follows declaration
	''' order, transactions follow errorMessages in the output.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("transaction", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public transaction() As VUXMLVouchersVoucherTransaction
	
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="positiveInteger")>  _
	Public company As String
	
	''' <summary>
	''' division and voucherNo are typed as schema integer, unlike the positiveInteger fields around
	''' them, so values such as "0" or "-5" fit their declared type.
	''' </summary>
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>  _
	Public division As String
	
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="positiveInteger")>  _
	Public year As String
	
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>  _
	Public voucherNo As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public errorFlag As errorFlagTYPE
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public errorFlagSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public externalId As String
End Class

''' <summary>
''' One embedded file. The content is an element and the descriptive fields are attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherAttachment
	
	''' <summary>
	''' base64Binary turns the byte array into base64 text inside fileContent; for example, bytes 1,
	''' 2, 3 become "AQID".
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
	Public fileContent() As Byte
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public fileName As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public fileType As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public mimeCode As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public description As String
End Class

''' <summary>
''' One posting line of a voucher. It holds the account and dimension codes, amounts, optional
''' currency and invoice data, and any error messages.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransaction
	
	''' <summary>
	''' A choice list: each Items(i) is written under the element name chosen by
	''' ItemsElementName(i). For example, Items {"3000", "10"} paired with the ItemsChoiceType
	''' values for account and dimension2 writes account 3000 followed by dimension2 10. Reading a
	''' document fills both arrays in the order the elements appear.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("account", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("accountingCode", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension10", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension2", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension3", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension4", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension5", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension6", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension7", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension8", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlElementAttribute("dimension9", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>  _
	Public Items() As String
	
	''' <summary>
	''' XmlIgnore keeps this array out of the XML itself; it only names the elements for Items.
	''' XmlSerializer needs an entry here for every Items entry, in the same order.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
	 System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public ItemsElementName() As ItemsChoiceType
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public voucherText As String
	
	''' <summary>
	''' baseAmount has no Specified flag, so it is always written, as 0 when unset.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public baseAmount As Decimal
	
	''' <summary>
	''' An optional child element; Nothing omits it.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public currency As VUXMLVouchersVoucherTransactionCurrency
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="integer")>  _
	Public taxCode As String
	
	''' <summary>
	''' Written only when quantitySpecified below is True. Otherwise a quantity of 0 and a missing
	''' quantity cannot be told apart.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public quantity As Decimal
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public quantitySpecified As Boolean
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public invoice As VUXMLVouchersVoucherTransactionInvoice
	
	<System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
	 System.Xml.Serialization.XmlArrayItemAttribute("errorMessage", GetType(String), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
	Public errorMessages() As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public externalId As String
End Class

''' <summary>
''' Foreign-currency part of a transaction. currencyAmount is an element, while currencyCode and
''' currencyRate are attributes. currencyRate has no flag, so an unset rate is written as
''' currencyRate="0".
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransactionCurrency
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public currencyAmount As Decimal
	
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="token")>  _
	Public currencyCode As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public currencyRate As Decimal
End Class

''' <summary>
''' Invoice details of a transaction. Its dates and the dunning/interest attributes are optional
''' through their Specified flags.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransactionInvoice
	
	''' <summary>
	''' The date is written as yyyy-MM-dd only when invoiceDateSpecified is True; dueDate below
	''' works the same way.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="date")>  _
	Public invoiceDate As Date
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public invoiceDateSpecified As Boolean
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="date")>  _
	Public dueDate As Date
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public dueDateSpecified As Boolean
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="positiveInteger")>  _
	Public orderNo As String
	
	''' <summary>
	''' KID has no DataType, so any text is written unchanged.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public KID As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="positiveInteger")>  _
	Public csID As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public customerSupplier As VUXMLVouchersVoucherTransactionInvoiceCustomerSupplier
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public autogiroRef As String
	
	''' <summary>
	''' Each entry becomes a repeated textLines element placed after autogiroRef.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("textLines", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public textLines() As VUXMLVouchersVoucherTransactionInvoiceTextLines
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public invoiceNo As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public dunning As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public dunningSpecified As Boolean
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public interest As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public interestSpecified As Boolean
End Class

''' <summary>
''' The customer or supplier on an invoice: contact, address, payment and bank details, plus an
''' optional nested payerReceiver. prId and temporaryCS are attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransactionInvoiceCustomerSupplier
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csName As String
	
	''' <summary>
	''' Each address line becomes its own csAddress element; for example, {"Street 1", "Floor 2"}
	''' writes two csAddress elements in that order.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("csAddress", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csAddress() As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csPostalAddress As VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierCsPostalAddress
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csEmail As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csWWW As String
	
	''' <summary>
	''' The enum is written only when csModeOfPaymentSpecified is True.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csModeOfPayment As modeOfPaymentTYPE
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public csModeOfPaymentSpecified As Boolean
	
	''' <summary>
	''' csCurrency and csLanguage are typed as xs:token in the output, but are held as plain strings
	''' here.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="token")>  _
	Public csCurrency As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csBankAccount As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csBankInformation As VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierCsBankInformation
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csOrgNo As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csPhone As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csFax As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="token")>  _
	Public csLanguage As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public payerReceiver As VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierPayerReceiver
	
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="positiveInteger")>  _
	Public prId As String
	
	<System.Xml.Serialization.XmlAttributeAttribute()>  _
	Public temporaryCS As Boolean
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public temporaryCSSpecified As Boolean
End Class

''' <summary>
''' Postal part of the customer/supplier address, written as country code, zip code and city, in
''' that order.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierCsPostalAddress
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="token")>  _
	Public csCountryCode As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csZipCode As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csCity As String
End Class

''' <summary>
''' Bank name, any number of repeated csBankAddress lines, and the SWIFT code.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierCsBankInformation
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csBankName As String
	
	<System.Xml.Serialization.XmlElementAttribute("csBankAddress", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csBankAddress() As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public csSwiftCode As String
End Class

''' <summary>
''' Payer/receiver details. They mirror the customer/supplier fields with a pr prefix, but this
''' class has no nested party and no attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierPayerReceiver
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prName As String
	
	<System.Xml.Serialization.XmlElementAttribute("prAddress", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prAddress() As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prPostalAddress As VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierPayerReceiverPrPostalAddress
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prEmail As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prWWW As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prModeOfPayment As modeOfPaymentTYPE
	
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public prModeOfPaymentSpecified As Boolean
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="token")>  _
	Public prCurrency As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prBankAccount As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prBankInformation As VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierPayerReceiverPrBankInformation
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prOrgNo As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prPhone As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prFax As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="token")>  _
	Public prLanguage As String
End Class

''' <summary>
''' Postal part of the payer/receiver address, written as country code, zip code and city, in that
''' order.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierPayerReceiverPrPostalAddress
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="token")>  _
	Public prCountryCode As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prZipCode As String
	
	<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
	Public prCity As String
End Class
