' Describes a batch of invoices as .NET classes for XmlSerializer, with every type in the same XML
' namespace. Batch holds client and batch details and an array of invoices. Debtor, ItemLine and
' InvoiceHeader describe the parties, lines and header data that make up such a file. Each field's
' name and declaration order set the element name and the order in which elements are written. The
' choice fields in Debtor and ItemLine work together with a companion enum field, and PmtMethod
' works together with a Specified flag.
Namespace DnB
   <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class Batch

      ''' <summary>
      ''' The schema type is nonNegativeInteger, but the value is held as a String, so the digits
      ''' are written exactly as stored.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")> _
      Public ClientId As String

      Public ClientName As String

      ''' <summary>
      ''' DataType "date" makes the serializer write only the calendar date; any time part of the
      ''' Date is dropped.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
      Public BatchDate As Date

      <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
      Public BatchNbr As String

      Public InvSys As String

      Public InvSysVer As String

      ''' <summary>
      ''' Each array entry is written as a separate Invoice element directly under Batch, with no
      ''' wrapping element around the list.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute("Invoice")> _
      Public Invoice() As Invoice
   End Class

   <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class Debtor

      Public DebtorName As String

      Public DebtorMarketName As String

      ''' <summary>
      ''' One field carries either of two element names. The serializer takes the name from
      ''' ItemElementName, so that field must be set before writing; on reading, it is filled in
      ''' from whichever element was found.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute("ClientDebtorNbr", GetType(String)), _
       System.Xml.Serialization.XmlElementAttribute("FactorDebtorNbr", GetType(String), DataType:="nonNegativeInteger"), _
       System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
      Public Item As String

      ''' <summary>
      ''' XmlIgnore keeps this field out of the XML itself. It only tells the serializer which
      ''' element name Item uses.
      ''' </summary>
      <System.Xml.Serialization.XmlIgnoreAttribute()> _
      Public ItemElementName As ItemChoiceType

      Public DebtorVATNbr As String

      Public DebtorPostalAddr As String

      Public DebtorSuplAddr As String

      Public DebtorPostalCode As String

      Public DebtorCity As String

      Public DebtorCtryCode As String

      Public DebtorPhone As String

      Public DebtorFax As String

      Public DebtorMobile As String

      Public DebtorEmail As String

      Public DebtorRef As String

      Public DebtorMisc1 As String

      Public DebtorProcessCode As String
   End Class

   <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class ItemLine

      Public ItemId As String

      Public ItemDescr As String

      ''' <summary>
      ''' Decimal fields here have no Specified companion, so they are always written, as 0 when
      ''' never set.
      ''' </summary>
      Public NbrOfUnits As Decimal

      Public UnitsDelivered As String

      Public Unit As String

      Public UnitPrice As Decimal

      Public MiscAmount1 As String

      Public MiscAmount2 As String

      Public MiscTxt1 As String

      Public MiscTxt2 As String

      ''' <summary>
      ''' This is the same choice pattern as Debtor.Item, but the element is either DiscAmount or
      ''' DiscPercent, selected by the ItemChoiceType1 value below.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute("DiscAmount", GetType(String)), _
       System.Xml.Serialization.XmlElementAttribute("DiscPercent", GetType(String)), _
       System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
      Public Item As String

      <System.Xml.Serialization.XmlIgnoreAttribute()> _
      Public ItemElementName As ItemChoiceType1

      Public Amt As Decimal

      Public VATPct As Decimal

      Public Txt As String

      Public Ean As String
   End Class

   <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")> _
   Public Class InvoiceHeader

      Public InvRef As String

      Public InvNbr As String

      <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
      Public InvDate As Date

      <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
      Public DueDate As Date

      ''' <summary>
      ''' ValueDate is plain text, unlike InvDate and DueDate, so the serializer neither formats nor
      ''' checks it as a date.
      ''' </summary>
      Public ValueDate As String

      Public PmtMethod As InvoiceHeaderPmtMethod

      ''' <summary>
      ''' This follows the serializer's Specified convention: PmtMethod is written only when this
      ''' flag is True, and reading sets the flag when the element is present.
      ''' </summary>
      <System.Xml.Serialization.XmlIgnoreAttribute()> _
      Public PmtMethodSpecified As Boolean

      Public PmtTerms As InvoiceHeaderPmtTerms

      Public OrderRef As String

      Public SellerNbr As String

      Public SellerRef As String

      Public Kid As String
   End Class

End Namespace
