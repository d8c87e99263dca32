' Serializable data classes and enums for invoice XML in a factoring namespace: a note line's
' text, an invoice header's origin block, a block of repeatable references and a batch
' description. XmlSerializer maps each property by its attributes. An array property marked
' XmlElement becomes repeated sibling elements with no wrapper. An unmarked property becomes one
' element named after it. XmlText makes a property the element's own text. The classes only hold
' state, and nothing here validates or converts values beyond what the serializer does.
' ItemChoiceType and ItemChoiceType1 are excluded from the schema and list element names, the form
' the serializer uses for choice identifiers.
Option Strict Off

Imports System.Xml.Serialization

Namespace DnB


	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")>  _
	Partial Public Class InvoiceLineNoteText
		
		''' <summary>
		''' Holds the whole text content of the note element, since the property carries XmlText. On
		''' read the serializer fills it from the element's character data. On write it emits the
		''' string as that data, with XML escaping of characters such as &lt; and &amp;.
		''' </summary>
		Private valueField As String
		
		'''<remarks/>
		<System.Xml.Serialization.XmlTextAttribute()>  _
		Public Property Value() As String
			Get
				Return Me.valueField
			End Get
			Set
				' Stores the string as given. No trimming or length limit is applied here, so any
				' length rule of the receiving format is not kept by this class.
				Me.valueField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' '''<remarks/>
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")>  _
	Public Enum InvoiceHeaderPmtMethod
		
		'''<remarks/>
		<System.Xml.Serialization.XmlEnumAttribute("")>  _
		Item
		
		'''<remarks/>
		AutoGiro
	End Enum
	
	''' <summary>
	''' '''<remarks/>
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")>  _
	Public Enum InvoiceInvType
		
		'''<remarks/>
		Invoice
		
		'''<remarks/>
		CreditNote
	End Enum
	
	''' <summary>
	''' '''<remarks/>
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")>  _
	Partial Public Class InvoiceHeaderOrigin
		
		''' <summary>
		''' Each entry becomes one ClientDebtorNbr element, written in array order directly inside
		''' the origin element, and Nothing writes no such element. On read, every ClientDebtorNbr
		''' occurrence is collected into a new array, so two elements give a two-entry array.
		''' </summary>
		Private clientDebtorNbrField() As String
		
		''' <summary>
		''' Filled independently of the client debtor numbers. This class keeps no rule between the
		''' two arrays, so both, either or neither may hold entries, and their lengths need not
		''' match.
		''' </summary>
		Private factorDebtorNbrField() As String
		
		''' <summary>
		''' Free-text lines, one Info element per entry, written in the order of the array, entry 0
		''' first.
		''' </summary>
		Private infoField() As String
		
		''' <summary>
		''' A single Reference element, which the serializer leaves out when the field is Nothing.
		''' </summary>
		Private referenceField As String
		
		''' <summary>
		''' The three Original* strings are plain text elements, and no code list is checked here. A
		''' country, language or currency code is written exactly as assigned, case and spacing
		''' included.
		''' </summary>
		Private originalCountryField As String
		
		Private originalLanguageField As String
		
		Private originalCurrencyField As String
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("ClientDebtorNbr")>  _
		Public Property ClientDebtorNbr() As String()
			Get
				Return Me.clientDebtorNbrField
			End Get
			Set
				' Keeps a reference to the caller's array, not a copy. Entries changed through
				' that array after assignment therefore appear in the next serialization.
				Me.clientDebtorNbrField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("FactorDebtorNbr")>  _
		Public Property FactorDebtorNbr() As String()
			Get
				Return Me.factorDebtorNbrField
			End Get
			Set
				Me.factorDebtorNbrField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("Info")>  _
		Public Property Info() As String()
			Get
				Return Me.infoField
			End Get
			Set
				Me.infoField = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property Reference() As String
			Get
				' Returns Nothing when no Reference element was read or assigned.
				Return Me.referenceField
			End Get
			Set
				Me.referenceField = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property OriginalCountry() As String
			Get
				Return Me.originalCountryField
			End Get
			Set
				Me.originalCountryField = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property OriginalLanguage() As String
			Get
				Return Me.originalLanguageField
			End Get
			Set
				Me.originalLanguageField = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property OriginalCurrency() As String
			Get
				Return Me.originalCurrencyField
			End Get
			Set
				Me.originalCurrencyField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' '''<remarks/>
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")>  _
	Partial Public Class SingleRef
		
		''' <summary>
		''' Every member of this class is an array, so any of these references may occur zero or
		''' more times. On write the elements come out grouped by property: all SingleBuyerId
		''' elements, then all SingleBuyerName elements, and so on in the order the properties are
		''' declared.
		''' </summary>
		Private singleBuyerIdField() As String
		
		Private singleBuyerNameField() As String
		
		Private equipmentNumberField() As String
		
		''' <summary>
		''' The only numeric array here. Each value is written as an xs:long decimal. On read,
		''' DrillingRig text that is not a whole number within Long's range makes deserialization
		''' fail; it is not kept as text.
		''' </summary>
		Private drillingRigField() As Long
		
		Private wireField() As String
		
		Private equipmentLocationField() As String
		
		Private authorizationExtField() As String
		
		Private partNumberField() As String
		
		Private requestedByField() As String
		
		Private deliveredByField() As String
		
		Private customerAccountField() As String
		
		Private invoiceToAttentionField() As String
		
		Private contactNameField() As String
		
		''' <summary>
		''' Stored and written as plain text, with no e-mail format check.
		''' </summary>
		Private contactEmailField() As String
		
		Private deliveryTermLocationField() As String
		
		Private deliveryTermTypeField() As String
		
		Private customerReferenceField() As String
		
		''' <summary>
		''' SDDA bank keys and account IDs are strings, so leading zeros survive a round trip, which
		''' a numeric type would drop.
		''' </summary>
		Private sDDABankKeyField() As String
		
		Private sDDAAccountIDField() As String
		
		Private authorizedByField() As String
		
		''' <summary>
		''' Comment entries, one element per entry, coming last among this class's elements in
		''' declaration order.
		''' </summary>
		Private commentField() As String
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("SingleBuyerId")>  _
		Public Property SingleBuyerId() As String()
			Get
				Return Me.singleBuyerIdField
			End Get
			Set
				Me.singleBuyerIdField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("SingleBuyerName")>  _
		Public Property SingleBuyerName() As String()
			Get
				Return Me.singleBuyerNameField
			End Get
			Set
				Me.singleBuyerNameField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("EquipmentNumber")>  _
		Public Property EquipmentNumber() As String()
			Get
				Return Me.equipmentNumberField
			End Get
			Set
				Me.equipmentNumberField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("DrillingRig")>  _
		Public Property DrillingRig() As Long()
			Get
				' Returns the stored array itself. Nothing means no DrillingRig element was
				' present, read or assigned.
				Return Me.drillingRigField
			End Get
			Set
				Me.drillingRigField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("Wire")>  _
		Public Property Wire() As String()
			Get
				Return Me.wireField
			End Get
			Set
				Me.wireField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("EquipmentLocation")>  _
		Public Property EquipmentLocation() As String()
			Get
				Return Me.equipmentLocationField
			End Get
			Set
				Me.equipmentLocationField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("AuthorizationExt")>  _
		Public Property AuthorizationExt() As String()
			Get
				Return Me.authorizationExtField
			End Get
			Set
				Me.authorizationExtField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("PartNumber")>  _
		Public Property PartNumber() As String()
			Get
				Return Me.partNumberField
			End Get
			Set
				Me.partNumberField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("RequestedBy")>  _
		Public Property RequestedBy() As String()
			Get
				Return Me.requestedByField
			End Get
			Set
				Me.requestedByField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("DeliveredBy")>  _
		Public Property DeliveredBy() As String()
			Get
				Return Me.deliveredByField
			End Get
			Set
				Me.deliveredByField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("CustomerAccount")>  _
		Public Property CustomerAccount() As String()
			Get
				Return Me.customerAccountField
			End Get
			Set
				Me.customerAccountField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("InvoiceToAttention")>  _
		Public Property InvoiceToAttention() As String()
			Get
				Return Me.invoiceToAttentionField
			End Get
			Set
				Me.invoiceToAttentionField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("ContactName")>  _
		Public Property ContactName() As String()
			Get
				Return Me.contactNameField
			End Get
			Set
				Me.contactNameField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("ContactEmail")>  _
		Public Property ContactEmail() As String()
			Get
				Return Me.contactEmailField
			End Get
			Set
				Me.contactEmailField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("DeliveryTermLocation")>  _
		Public Property DeliveryTermLocation() As String()
			Get
				Return Me.deliveryTermLocationField
			End Get
			Set
				Me.deliveryTermLocationField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("DeliveryTermType")>  _
		Public Property DeliveryTermType() As String()
			Get
				Return Me.deliveryTermTypeField
			End Get
			Set
				Me.deliveryTermTypeField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("CustomerReference")>  _
		Public Property CustomerReference() As String()
			Get
				Return Me.customerReferenceField
			End Get
			Set
				Me.customerReferenceField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("SDDABankKey")>  _
		Public Property SDDABankKey() As String()
			Get
				Return Me.sDDABankKeyField
			End Get
			Set
				Me.sDDABankKeyField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("SDDAAccountID")>  _
		Public Property SDDAAccountID() As String()
			Get
				Return Me.sDDAAccountIDField
			End Get
			Set
				Me.sDDAAccountIDField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("AuthorizedBy")>  _
		Public Property AuthorizedBy() As String()
			Get
				Return Me.authorizedByField
			End Get
			Set
				Me.authorizedByField = value
			End Set
		End Property
		
		'''<remarks/>
		<System.Xml.Serialization.XmlElementAttribute("Comment")>  _
		Public Property Comment() As String()
			Get
				Return Me.commentField
			End Get
			Set
				Me.commentField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' '''<remarks/>
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004")>  _
	Partial Public Class BatchDescription
		
		''' <summary>
		''' A Long starts at 0 rather than Nothing, so a VendorNumber that was never set or never
		''' read holds 0.
		''' </summary>
		Private vendorNumberField As Long
		
		''' <summary>
		''' Text1, Text2 and Text3 are separate single elements, each left out when Nothing. They
		''' are interleaved with the two numbers in the order VendorNumber, Text1, DebtorTaxID,
		''' Text2, Text3.
		''' </summary>
		Private text1Field As String
		
		''' <summary>
		''' As a Long the tax ID loses leading zeros. The text 012345 reads back as 12345 and is
		''' written out as 12345, so an ID whose zeros matter cannot be compared as text after a
		''' round trip.
		''' </summary>
		Private debtorTaxIDField As Long
		
		Private text2Field As String
		
		Private text3Field As String
		
		'''<remarks/>
		Public Property VendorNumber() As Long
			Get
				Return Me.vendorNumberField
			End Get
			Set
				' Accepts any Long, including negative values and zero. No range is checked before
				' the value is serialized.
				Me.vendorNumberField = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property Text1() As String
			Get
				Return Me.text1Field
			End Get
			Set
				Me.text1Field = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property DebtorTaxID() As Long
			Get
				Return Me.debtorTaxIDField
			End Get
			Set
				Me.debtorTaxIDField = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property Text2() As String
			Get
				Return Me.text2Field
			End Get
			Set
				Me.text2Field = value
			End Set
		End Property
		
		'''<remarks/>
		Public Property Text3() As String
			Get
				Return Me.text3Field
			End Get
			Set
				Me.text3Field = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' '''<remarks/>
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004", IncludeInSchema:=false)>  _
	Public Enum ItemChoiceType1
		
		'''<remarks/>
		DiscAmount
		
		'''<remarks/>
		DiscPercent
	End Enum
	
	''' <summary>
	''' '''<remarks/>
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
	 System.SerializableAttribute(),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.dnbnorfinans.no/Factoring/2004", IncludeInSchema:=false)>  _
	Public Enum ItemChoiceType
		
		'''<remarks/>
		ClientDebtorNbr
		
		'''<remarks/>
		FactorDebtorNbr
	End Enum
	
End Namespace
