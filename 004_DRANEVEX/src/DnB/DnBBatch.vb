' The factoring batch file's root, invoice, order-detail, total and payment-terms elements
' (namespace http://www.dnbnorfinans.no/Factoring/2004), filled by ElectronicReminders and written
' with XmlSerializer beside the types in DnBTypes.vb and Faktura.vb.
Namespace DnB

   ''' <summary>
   ''' With no element name given to XmlRoot, the root element is named BatchCollection in the
   ''' factoring namespace; each entry of Batch becomes its own Batch child with no wrapper, and
   ''' Nothing or an empty array writes none.
   ''' </summary>
   <System.SerializableAttribute(), _
   System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.dnbnorfinans.no/Factoring/2004"), _
   System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004", IsNullable:=False)> _
   Public Class BatchCollection
      <System.Xml.Serialization.XmlElementAttribute("Batch")> _
      Public Batch() As Batch

      <System.Xml.Serialization.XmlAttributeAttribute()> _
      Public Version As String

      <System.Xml.Serialization.XmlAttributeAttribute()> _
      Public DefinedBy As String

      ''' <summary>
      ''' Being a Date, this attribute is always written, as an xs:dateTime whose ending follows the
      ''' value's Kind: Utc adds Z, Local adds the offset, Unspecified adds neither.
      ''' </summary>
      <System.Xml.Serialization.XmlAttributeAttribute()> _
      Public TransferDateTime As Date
   End Class

   <System.SerializableAttribute(), _
   System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class Invoice
      Public Debtor As Debtor

      Public InvoiceHeader As InvoiceHeader

      <System.Xml.Serialization.XmlElementAttribute("OrderDetails")> _
      Public Items() As OrderDetails

      Public Total As InvoiceTotal

      Public AssignClause As String

      <System.Xml.Serialization.XmlAttributeAttribute()> _
      Public InvType As InvoiceInvType

      <System.Xml.Serialization.XmlAttributeAttribute()> _
      Public InvCcy As String
   End Class

   <System.SerializableAttribute(), _
   System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class OrderDetails
      Public OrderNbr As String

      ''' <summary>
      ''' DataType date drops the time of day, so only the date part of OrderDate reaches the file.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
      Public OrderDate As Date

      Public OrderRefTxt As String

      <System.Xml.Serialization.XmlElementAttribute("ItemLine")> _
      Public Item() As ItemLine
   End Class

   ''' <summary>
   ''' All three are Decimal value types, so each is always written, as 0 when unset; nothing here
   ''' checks that NetAmt plus VATAmt equals TotalAmt, as 1000.00 plus 250.00 making 1250.00.
   ''' </summary>
   <System.SerializableAttribute(), _
   System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class InvoiceTotal
      Public NetAmt As Decimal

      Public VATAmt As Decimal

      Public TotalAmt As Decimal
   End Class

   <System.SerializableAttribute(), _
   System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class InvoiceHeaderPmtTerms
      Public PmtTermsText As String
   End Class

End Namespace
