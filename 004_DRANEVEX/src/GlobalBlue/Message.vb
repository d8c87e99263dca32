' Defines classes that XmlSerializer maps to an XML message for tax-free cheque requests. Message
' is the root element and holds exactly one request, whose element name is picked by the request's
' class. MessageChequeRequest carries the cheque details, tourist info and shop fields as child
' elements. Its details hold arrays of payment methods and of detailed amounts. Each detailed
' amount keeps its values as two parallel arrays: Items holds the text, and ItemsElementName says
' which element each entry is written as.
Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization


Namespace GlobalBlue
''' <summary>
''' The root element takes the class name Message, with no XML namespace.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)> _
Public Class Message

  ''' <summary>
  ''' The element written for Item follows its runtime type; for example, a MessageVoidRequest
  ''' becomes a VoidRequest element. An object of any type not listed here makes serialization fail.
  ''' </summary>
  <System.Xml.Serialization.XmlElementAttribute("ChequeRequest", GetType(MessageChequeRequest)), _
   System.Xml.Serialization.XmlElementAttribute("EDRequest", GetType(MessageEDRequest)), _
   System.Xml.Serialization.XmlElementAttribute("ReissueRequest", GetType(MessageReissueRequest)), _
   System.Xml.Serialization.XmlElementAttribute("ReprintRequest", GetType(MessageReprintRequest)), _
   System.Xml.Serialization.XmlElementAttribute("VoidRequest", GetType(MessageVoidRequest))> _
  Public Item As Object
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class MessageChequeRequest

  ''' <summary>
  ''' The fields are written as child elements in declaration order, and fields left as Nothing are
  ''' omitted.
  ''' </summary>
  Public ChequeDetails As MessageChequeRequestChequeDetails
  Public TouristInfo As MessageChequeRequestTouristInfo

  ''' <summary>
  ''' The element name is taken from the field name as spelled, so renaming the field changes the
  ''' XML.
  ''' </summary>
  Public SalesAssistanCode As String

  Public ShopInvoiceNumber As String

  Public SaveCheque As String

  Public FolderCheque As String
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class MessageChequeRequestChequeDetails

  ''' <summary>
  ''' Written as a PurchasePaymentMethods wrapper element with one PaymentMethod child per array
  ''' entry. Entries of Nothing are not allowed.
  ''' </summary>
  <System.Xml.Serialization.XmlArrayItemAttribute("PaymentMethod", IsNullable:=False)> _
  Public PurchasePaymentMethods As MessageChequeRequestChequeDetailsPaymentMethod()

  ''' <summary>
  ''' Written as an Amounts wrapper element holding one DetailedAmount element per entry.
  ''' </summary>
  <System.Xml.Serialization.XmlArrayItemAttribute("DetailedAmount", IsNullable:=False)> _
  Public Amounts As MessageChequeRequestChequeDetailsDetailedAmount()
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class MessageChequeRequestChequeDetailsDetailedAmount

  ''' <summary>
  ''' Every value is a string, and Quantity is marked with the XML integer type, so its text has to
  ''' be a whole number.
  ''' </summary>
  <System.Xml.Serialization.XmlElementAttribute("DetailedGoodDescription", GetType(String)), _
   System.Xml.Serialization.XmlElementAttribute("GoodDescription", GetType(String)), _
   System.Xml.Serialization.XmlElementAttribute("GrossAmount", GetType(String)), _
   System.Xml.Serialization.XmlElementAttribute("ProductCode", GetType(String)), _
   System.Xml.Serialization.XmlElementAttribute("Quantity", GetType(String), DataType:="integer"), _
   System.Xml.Serialization.XmlElementAttribute("ReceiptDate", GetType(String)), _
   System.Xml.Serialization.XmlElementAttribute("ReceiptNumber", GetType(String)), _
   System.Xml.Serialization.XmlElementAttribute("UnitGrossAmount", GetType(String)), _
   System.Xml.Serialization.XmlElementAttribute("VATRate", GetType(String)), _
   System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")> _
  Public Items() As String

  ''' <summary>
  ''' Must have the same length as Items: entry i names the element that Items(i) is written as. For
  ''' example, a Quantity entry paired with "2" writes &lt;Quantity&gt;2&lt;/Quantity&gt;. The enum
  ''' member names have to match the element names listed on Items, and XmlIgnore keeps this array
  ''' itself out of the XML.
  ''' </summary>
  <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"), System.Xml.Serialization.XmlIgnoreAttribute()> _
  Public ItemsElementName() As ItemsChoiceType
End Class

End Namespace
