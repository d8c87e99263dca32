' Maps a delivery file for XmlSerializer. A DeliveryInformation root holds a flat list of
' DeliveryInformationRecord entries, and each record describes one delivered item line for a
' store. Every record value is kept as text. Callers must therefore parse numbers such as price,
' quantity, weight and volume themselves. The serializer reads and writes the public properties,
' and each property simply stores to and returns its private backing field.
Imports System.Xml.Serialization

Namespace WELROZO

   ''' <summary>
   ''' Root element of a delivery file, in the WELROZO Delivery 1.2 namespace.
   ''' </summary>
   <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://WELROZO/POP/Delivery/1.2/"), System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://WELROZO/POP/Delivery/1.2/", IsNullable:=False)> _
   Public Class DeliveryInformation

      ''' <summary>
      ''' Backing array for Record. It is Nothing until it is assigned or deserialized.
      ''' </summary>
      Private recordField() As DeliveryInformationRecord

      ''' <summary>
      ''' XmlElement("Record") writes each record as a repeated Record element directly under the
      ''' root, with no wrapper element.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute("Record")> _
      Public Property Record() As DeliveryInformationRecord()
         Get
            Return Me.recordField
         End Get
         Set(ByVal value() As DeliveryInformationRecord)
            Me.recordField = value
         End Set
      End Property
   End Class

   ''' <summary>
   ''' The type is anonymous, so it has no named schema type of its own and exists only as the
   ''' content of Record elements under the same namespace.
   ''' </summary>
   <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://WELROZO/POP/Delivery/1.2/")> _
   Public Class DeliveryInformationRecord

      ''' <summary>
      ''' All backing fields are Strings. A property left as Nothing is not written at all, rather
      ''' than written as an empty element.
      ''' </summary>
      Private storeIDField As String

      Private packingListField As String

      Private pickingNoField As String

      Private itemIDField As String

      Private itemNameField As String

      Private colorField As String

      Private sizeField As String

      Private barcodeField As String

      Private priceField As String

      Private currencyCodeField As String

      Private quantityField As String

      Private commodityCodeField As String

      Private totalWeightField As String

      Private volumeField As String

      Private countryOfOriginField As String

      Private receiverCountryField As String

      ''' <summary>
      ''' Property declaration order is the order in which the serializer writes the child elements
      ''' of a record.
      ''' </summary>
      Public Property StoreID() As String
         Get
            Return Me.storeIDField
         End Get
         Set(ByVal value As String)
            Me.storeIDField = value
         End Set
      End Property

      Public Property PackingList() As String
         Get
            Return Me.packingListField
         End Get
         Set(ByVal value As String)
            Me.packingListField = value
         End Set
      End Property

      Public Property PickingNo() As String
         Get
            Return Me.pickingNoField
         End Get
         Set(ByVal value As String)
            Me.pickingNoField = value
         End Set
      End Property

      Public Property ItemID() As String
         Get
            Return Me.itemIDField
         End Get
         Set(ByVal value As String)
            Me.itemIDField = value
         End Set
      End Property

      Public Property ItemName() As String
         Get
            Return Me.itemNameField
         End Get
         Set(ByVal value As String)
            Me.itemNameField = value
         End Set
      End Property

      Public Property Color() As String
         Get
            Return Me.colorField
         End Get
         Set(ByVal value As String)
            Me.colorField = value
         End Set
      End Property

      ''' <summary>
      ''' Size and Color are free text here, with no link to any code table.
      ''' </summary>
      Public Property Size() As String
         Get
            Return Me.sizeField
         End Get
         Set(ByVal value As String)
            Me.sizeField = value
         End Set
      End Property

      ''' <summary>
      ''' Barcode is text, so leading zeros survive a round trip through the file.
      ''' </summary>
      Public Property Barcode() As String
         Get
            Return Me.barcodeField
         End Get
         Set(ByVal value As String)
            Me.barcodeField = value
         End Set
      End Property

      ''' <summary>
      ''' Price is kept as text, so the decimal separator and format are whatever the file contains.
      ''' It is meaningful only together with CurrencyCode.
      ''' </summary>
      Public Property Price() As String
         Get
            Return Me.priceField
         End Get
         Set(ByVal value As String)
            Me.priceField = value
         End Set
      End Property

      Public Property CurrencyCode() As String
         Get
            Return Me.currencyCodeField
         End Get
         Set(ByVal value As String)
            Me.currencyCodeField = value
         End Set
      End Property

      ''' <summary>
      ''' Quantity is text and must be converted before any arithmetic. An empty or non-numeric
      ''' value is passed through unchanged.
      ''' </summary>
      Public Property Quantity() As String
         Get
            Return Me.quantityField
         End Get
         Set(ByVal value As String)
            Me.quantityField = value
         End Set
      End Property

      Public Property CommodityCode() As String
         Get
            Return Me.commodityCodeField
         End Get
         Set(ByVal value As String)
            Me.commodityCodeField = value
         End Set
      End Property

      ''' <summary>
      ''' TotalWeight and Volume are unparsed text, so their unit and number format come entirely
      ''' from the file.
      ''' </summary>
      Public Property TotalWeight() As String
         Get
            Return Me.totalWeightField
         End Get
         Set(ByVal value As String)
            Me.totalWeightField = value
         End Set
      End Property

      Public Property Volume() As String
         Get
            Return Me.volumeField
         End Get
         Set(ByVal value As String)
            Me.volumeField = value
         End Set
      End Property

      ''' <summary>
      ''' CountryOfOrigin and ReceiverCountry are stored exactly as read. No country code list is
      ''' checked.
      ''' </summary>
      Public Property CountryOfOrigin() As String
         Get
            Return Me.countryOfOriginField
         End Get
         Set(ByVal value As String)
            Me.countryOfOriginField = value
         End Set
      End Property

      Public Property ReceiverCountry() As String
         Get
            Return Me.receiverCountryField
         End Get
         Set(ByVal value As String)
            Me.receiverCountryField = value
         End Set
      End Property
   End Class

End Namespace
