' Holds the data classes that XmlSerializer maps to and from an order-response message in the
' efonelfo XML namespace. OrderResponseType is the root: its attributes default to owner EFONELFO,
' type OrderRespons and version Item50, and it carries an OrderResponsHeaderType header, a
' line-detail array, a discount-and-charge block and a summary. The header links eight PartyType
' roles plus references, delivery terms and currency, and each PartyType nests AdressType,
' ContactInformationType, ContactPersonType and AccountInformationType. Every property passes
' straight through to its backing field, so nothing is checked on assignment, and a sub-object
' left Nothing is omitted on write.
Imports DRANEVEX.EfoNelfo
Imports System.Xml.Serialization
Namespace EfoNelfo
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(OrderResponseReferensesType)),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class ReferencesType
    
    ''' <summary>
    ''' Serves as the base of OrderResponseReferensesType; the XmlInclude on this class tells
    ''' XmlSerializer about that subtype, so an instance of it placed where a ReferencesType is
    ''' declared is written with an xsi:type marker and read back as the subtype.
    ''' </summary>
    Private buyersProjectCodeField As String
    
    ''' <summary>
    ''' Declares the element as xs:normalizedString, a schema type that excludes tabs and line
    ''' breaks; the setter does not strip them, so schema-valid output needs single-line text from
    ''' the caller.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property BuyersProjectCode() As String
        Get
            Return Me.buyersProjectCodeField
        End Get
        Set
            Me.buyersProjectCodeField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class OrderResponseReferensesType
    Inherits ReferencesType
    
    ''' <summary>
    ''' Serialized after the inherited BuyersProjectCode, since XmlSerializer writes base-class
    ''' members before those of a derived class.
    ''' </summary>
    Private buyersOrderNumberField As String
    
    ''' <summary>
    ''' Date is a value type, so an unset order date holds Date.MinValue rather than Nothing; only
    ''' buyersOrderDateFieldSpecified distinguishes a real date from that default.
    ''' </summary>
    Private buyersOrderDateField As Date
    
    ''' <summary>
    ''' XmlSerializer pairs a Boolean named after a property plus Specified with that property: the
    ''' date element is written only while this is True, and reading a document that contains the
    ''' element sets it to True.
    ''' </summary>
    Private buyersOrderDateFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property BuyersOrderNumber() As String
        Get
            Return Me.buyersOrderNumberField
        End Get
        Set
            Me.buyersOrderNumberField = value
        End Set
    End Property
    
    ''' <summary>
    ''' As xs:date only the calendar date is kept, so any time of day in the assigned value is
    ''' dropped on write and a value read back has a time of midnight.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property BuyersOrderDate() As Date
        Get
            ' Returns the stored value whether or not BuyersOrderDateSpecified is set, so code
            ' reading a deserialized response should check that flag first.
            Return Me.buyersOrderDateField
        End Get
        Set
            ' Assigning a date does not raise BuyersOrderDateSpecified; unless the caller also
            ' sets that flag to True, the date is left out of the XML without any error.
            Me.buyersOrderDateField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML; its link to BuyersOrderDate rests on the
    ''' name alone, so renaming either property breaks the pairing.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property BuyersOrderDateSpecified() As Boolean
        Get
            Return Me.buyersOrderDateFieldSpecified
        End Get
        Set
            Me.buyersOrderDateFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class AccountInformationType
    
    ''' <summary>
    ''' Bank details for a party: domestic account number, IBAN and SWIFT are independent, any
    ''' subset may be filled, and each one left Nothing is omitted.
    ''' </summary>
    Private accountNumberField As String
    
    Private ibanNumberField As String
    
    Private swiftNumberField As String
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property AccountNumber() As String
        Get
            Return Me.accountNumberField
        End Get
        Set
            Me.accountNumberField = value
        End Set
    End Property
    
    ''' <summary>
    ''' No length, country or check-digit test is applied to the IBAN; the string is written exactly
    ''' as assigned.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property IbanNumber() As String
        Get
            Return Me.ibanNumberField
        End Get
        Set
            Me.ibanNumberField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property SwiftNumber() As String
        Get
            Return Me.swiftNumberField
        End Get
        Set
            Me.swiftNumberField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class ContactPersonType
    
    ''' <summary>
    ''' Name and the FirstName/LastName pair are separate fields with no link between them, so
    ''' setting one neither fills nor clears the others.
    ''' </summary>
    Private nameField As String
    
    Private firstNameField As String
    
    Private lastNameField As String
    
    Private functionField As String
    
    Private departmentField As String
    
    ''' <summary>
    ''' Same ContactInformationType class that PartyType uses; the setter stores the reference it is
    ''' given, so one instance assigned to both a person and a party is shared between them.
    ''' </summary>
    Private contactInformationField As ContactInformationType
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property FirstName() As String
        Get
            Return Me.firstNameField
        End Get
        Set
            Me.firstNameField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property LastName() As String
        Get
            Return Me.lastNameField
        End Get
        Set
            Me.lastNameField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The brackets escape the Visual Basic keyword Function; XmlSerializer still names the element
    ''' after the property, giving an element called Function.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property [Function]() As String
        Get
            Return Me.functionField
        End Get
        Set
            Me.functionField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property Department() As String
        Get
            Return Me.departmentField
        End Get
        Set
            Me.departmentField = value
        End Set
    End Property
    
    Public Property ContactInformation() As ContactInformationType
        Get
            Return Me.contactInformationField
        End Get
        Set
            Me.contactInformationField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class ContactInformationType
    
    ''' <summary>
    ''' Phone, mobile and fax numbers are free text, so formatting such as spaces or a leading plus
    ''' sign is kept as assigned.
    ''' </summary>
    Private phoneNumberField As String
    
    Private mobileNumberField As String
    
    Private faxNumberField As String
    
    Private emailAddressField As String
    
    Private webAddressField As String
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property PhoneNumber() As String
        Get
            Return Me.phoneNumberField
        End Get
        Set
            Me.phoneNumberField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property MobileNumber() As String
        Get
            Return Me.mobileNumberField
        End Get
        Set
            Me.mobileNumberField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property FaxNumber() As String
        Get
            Return Me.faxNumberField
        End Get
        Set
            Me.faxNumberField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Declared as xs:anyURI, yet the setter accepts any string, so the value is validated neither
    ''' as a URI nor as an e-mail address before it is written.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")>  _
    Public Property EmailAddress() As String
        Get
            Return Me.emailAddressField
        End Get
        Set
            Me.emailAddressField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")>  _
    Public Property WebAddress() As String
        Get
            Return Me.webAddressField
        End Get
        Set
            Me.webAddressField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class AdressType
    
    ''' <summary>
    ''' AdressType backs both the street and the postal address of PartyType; the class itself does
    ''' not record which role an instance plays.
    ''' </summary>
    Private nameField As String
    
    Private address1Field As String
    
    Private address2Field As String
    
    Private postalCodeField As String
    
    Private postalDistrictField As String
    
    Private countryCodeField As CountryCodeType
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property Address1() As String
        Get
            Return Me.address1Field
        End Get
        Set
            Me.address1Field = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property Address2() As String
        Get
            Return Me.address2Field
        End Get
        Set
            Me.address2Field = value
        End Set
    End Property
    
    ''' <summary>
    ''' Postal code is held as text, not a number, so leading zeros survive exactly as entered.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property PostalCode() As String
        Get
            Return Me.postalCodeField
        End Get
        Set
            Me.postalCodeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property PostalDistrict() As String
        Get
            Return Me.postalDistrictField
        End Get
        Set
            Me.postalDistrictField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Carries no DataType hint, so how the code appears in XML is decided by the serialization
    ''' mapping of CountryCodeType itself.
    ''' </summary>
    Public Property CountryCode() As CountryCodeType
        Get
            Return Me.countryCodeField
        End Get
        Set
            Me.countryCodeField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class PartyType
    
    ''' <summary>
    ''' Party and location identifiers are free text, and nothing ties them to each other or to
    ''' Name.
    ''' </summary>
    Private partyIdField As String
    
    Private locationIdField As String
    
    Private nameField As String
    
    ''' <summary>
    ''' StreetAddress and PostalAddress are separate AdressType references; either can be Nothing,
    ''' and then only that address element is skipped.
    ''' </summary>
    Private streetAddressField As AdressType
    
    Private postalAddressField As AdressType
    
    Private contactInformationField As ContactInformationType
    
    Private contactPersonField As ContactPersonType
    
    Private orgNumberField As OrgNumberNationalType
    
    Private accountInformationField As AccountInformationType
    
    ''' <summary>
    ''' VAT identifier kept apart from OrgNumber; both may be filled, and neither is derived from
    ''' the other.
    ''' </summary>
    Private vatIdField As String
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property PartyId() As String
        Get
            Return Me.partyIdField
        End Get
        Set
            Me.partyIdField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property LocationId() As String
        Get
            Return Me.locationIdField
        End Get
        Set
            Me.locationIdField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    Public Property StreetAddress() As AdressType
        Get
            Return Me.streetAddressField
        End Get
        Set
            Me.streetAddressField = value
        End Set
    End Property
    
    Public Property PostalAddress() As AdressType
        Get
            Return Me.postalAddressField
        End Get
        Set
            Me.postalAddressField = value
        End Set
    End Property
    
    Public Property ContactInformation() As ContactInformationType
        Get
            Return Me.contactInformationField
        End Get
        Set
            Me.contactInformationField = value
        End Set
    End Property
    
    Public Property ContactPerson() As ContactPersonType
        Get
            Return Me.contactPersonField
        End Get
        Set
            Me.contactPersonField = value
        End Set
    End Property
    
    Public Property OrgNumber() As OrgNumberNationalType
        Get
            Return Me.orgNumberField
        End Get
        Set
            Me.orgNumberField = value
        End Set
    End Property
    
    Public Property AccountInformation() As AccountInformationType
        Get
            Return Me.accountInformationField
        End Get
        Set
            Me.accountInformationField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property VatId() As String
        Get
            Return Me.vatIdField
        End Get
        Set
            Me.vatIdField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class OrderResponsHeaderType
    
    ''' <summary>
    ''' New instances start with ConfirmationType Item231, and a document that lacks the element
    ''' leaves that value in place after reading; with no DefaultValue attribute the element is
    ''' always written, even when it still holds Item231.
    ''' </summary>
    Private confirmationTypeField As OrderResponsHeaderTypeConfirmationType = OrderResponsHeaderTypeConfirmationType.Item231
    
    Private confirmationNumberField As String
    
    ''' <summary>
    ''' XML element names come from property names, so the element is written and expected as
    ''' ConfimationStatus, spelled exactly as the property; renaming the property changes the
    ''' message format.
    ''' </summary>
    Private confimationStatusField As OrderConfirmationStatusType
    
    Private confirmationResponseField As OrderResponsHeaderTypeConfirmationResponse
    
    ''' <summary>
    ''' Eight party roles follow, each an independent PartyType reference: any left Nothing is not
    ''' written, and one instance may be placed in several roles, where it is written once per role.
    ''' </summary>
    Private supplierField As PartyType
    
    Private buyerField As PartyType
    
    Private invoiceeField As PartyType
    
    Private orderedByField As PartyType
    
    Private deliveryPartField As PartyType
    
    Private ultimateCustomerField As PartyType
    
    Private shippedFromField As PartyType
    
    Private carrierField As PartyType
    
    ''' <summary>
    ''' Typed as the derived OrderResponseReferensesType, so the References element can carry buyer
    ''' order number and date as well as the inherited project code.
    ''' </summary>
    Private referencesField As OrderResponseReferensesType
    
    Private buildingHeaderInformationField As BuildingHeaderInformationType
    
    Private deliveryTermsField As DeliveryTermsType
    
    Private currencyField As AlphabeticCodeType
    
    ''' <summary>
    ''' A Nothing array means the ReferenceGenericList wrapper is omitted; an empty array still
    ''' writes an empty wrapper element.
    ''' </summary>
    Private referenceGenericListField() As ReferenceGenericType
    
    Private freetextField As String
    
    Public Property ConfirmationType() As OrderResponsHeaderTypeConfirmationType
        Get
            Return Me.confirmationTypeField
        End Get
        Set
            Me.confirmationTypeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
    Public Property ConfirmationNumber() As String
        Get
            Return Me.confirmationNumberField
        End Get
        Set
            Me.confirmationNumberField = value
        End Set
    End Property
    
    Public Property ConfimationStatus() As OrderConfirmationStatusType
        Get
            Return Me.confimationStatusField
        End Get
        Set
            Me.confimationStatusField = value
        End Set
    End Property
    
    Public Property ConfirmationResponse() As OrderResponsHeaderTypeConfirmationResponse
        Get
            Return Me.confirmationResponseField
        End Get
        Set
            Me.confirmationResponseField = value
        End Set
    End Property
    
    Public Property Supplier() As PartyType
        Get
            Return Me.supplierField
        End Get
        Set
            Me.supplierField = value
        End Set
    End Property
    
    Public Property Buyer() As PartyType
        Get
            Return Me.buyerField
        End Get
        Set
            Me.buyerField = value
        End Set
    End Property
    
    Public Property Invoicee() As PartyType
        Get
            Return Me.invoiceeField
        End Get
        Set
            Me.invoiceeField = value
        End Set
    End Property
    
    Public Property OrderedBy() As PartyType
        Get
            Return Me.orderedByField
        End Get
        Set
            Me.orderedByField = value
        End Set
    End Property
    
    Public Property DeliveryPart() As PartyType
        Get
            Return Me.deliveryPartField
        End Get
        Set
            Me.deliveryPartField = value
        End Set
    End Property
    
    Public Property UltimateCustomer() As PartyType
        Get
            Return Me.ultimateCustomerField
        End Get
        Set
            Me.ultimateCustomerField = value
        End Set
    End Property
    
    Public Property ShippedFrom() As PartyType
        Get
            Return Me.shippedFromField
        End Get
        Set
            Me.shippedFromField = value
        End Set
    End Property
    
    Public Property Carrier() As PartyType
        Get
            Return Me.carrierField
        End Get
        Set
            Me.carrierField = value
        End Set
    End Property
    
    Public Property References() As OrderResponseReferensesType
        Get
            Return Me.referencesField
        End Get
        Set
            Me.referencesField = value
        End Set
    End Property
    
    Public Property BuildingHeaderInformation() As BuildingHeaderInformationType
        Get
            Return Me.buildingHeaderInformationField
        End Get
        Set
            Me.buildingHeaderInformationField = value
        End Set
    End Property
    
    Public Property DeliveryTerms() As DeliveryTermsType
        Get
            Return Me.deliveryTermsField
        End Get
        Set
            Me.deliveryTermsField = value
        End Set
    End Property
    
    Public Property Currency() As AlphabeticCodeType
        Get
            Return Me.currencyField
        End Get
        Set
            Me.currencyField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlArrayItem writes a ReferenceGenericList wrapper holding one ReferenceGeneric element per
    ''' entry; IsNullable false means no xsi:nil placeholder is emitted for a Nothing entry.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("ReferenceGeneric", IsNullable:=false)>  _
    Public Property ReferenceGenericList() As ReferenceGenericType()
        Get
            Return Me.referenceGenericListField
        End Get
        Set
            Me.referenceGenericListField = value
        End Set
    End Property
    
    ''' <summary>
    ''' No DataType hint, so Freetext maps to plain xs:string and, unlike the normalizedString
    ''' fields, may hold line breaks.
    ''' </summary>
    Public Property Freetext() As String
        Get
            Return Me.freetextField
        End Get
        Set
            Me.freetextField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class OrderResponseType
    
    ''' <summary>
    ''' Message number kept as a string, so digit sequences of any length fit without overflow.
    ''' </summary>
    Private messageNumberField As String
    
    ''' <summary>
    ''' Unlike BuyersOrderDate this timestamp has no Specified companion, so it is always written
    ''' and an unset value goes out as Date.MinValue.
    ''' </summary>
    Private messageTimeStampField As Date
    
    Private orderResponseHeaderField As OrderResponsHeaderType
    
    ''' <summary>
    ''' Order lines; the array is stored as given, so its order is the order of the BaseItemDetails
    ''' elements in the output.
    ''' </summary>
    Private orderResponseDetailsField() As BaseItemDetailsOrderResponseType
    
    Private orderDiscountChargesAndTaxField As OrderResponseTypeOrderDiscountChargesAndTax
    
    Private orderResponseSummaryField As OrderResponseSummaryType
    
    ''' <summary>
    ''' Owner, type and version start as EFONELFO, OrderRespons and Item50, so a freshly created
    ''' response already carries these three attributes and keeps them when a read document omits
    ''' them.
    ''' </summary>
    Private messageOwnerField As MessageOwnerType = MessageOwnerType.EFONELFO
    
    Private messageTypeField As MessageTypeType = MessageTypeType.OrderRespons
    
    Private messageVersionField As MessageVersionType = MessageVersionType.Item50
    
    ''' <summary>
    ''' Declared as xs:integer while the property is a String; the setter does no numeric check, so
    ''' a value that is not an integer is not caught on assignment.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property MessageNumber() As String
        Get
            Return Me.messageNumberField
        End Get
        Set
            Me.messageNumberField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Without a DataType hint a Date maps to xs:dateTime, so the time of day is kept, unlike the
    ''' xs:date order date.
    ''' </summary>
    Public Property MessageTimeStamp() As Date
        Get
            Return Me.messageTimeStampField
        End Get
        Set
            Me.messageTimeStampField = value
        End Set
    End Property
    
    Public Property OrderResponseHeader() As OrderResponsHeaderType
        Get
            Return Me.orderResponseHeaderField
        End Get
        Set
            Me.orderResponseHeaderField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Wrapped form: an OrderResponseDetails element encloses one BaseItemDetails element per
    ''' entry, and a Nothing entry produces no xsi:nil placeholder.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("BaseItemDetails", IsNullable:=false)>  _
    Public Property OrderResponseDetails() As BaseItemDetailsOrderResponseType()
        Get
            Return Me.orderResponseDetailsField
        End Get
        Set
            Me.orderResponseDetailsField = value
        End Set
    End Property
    
    Public Property OrderDiscountChargesAndTax() As OrderResponseTypeOrderDiscountChargesAndTax
        Get
            Return Me.orderDiscountChargesAndTaxField
        End Get
        Set
            Me.orderDiscountChargesAndTaxField = value
        End Set
    End Property
    
    Public Property OrderResponseSummary() As OrderResponseSummaryType
        Get
            Return Me.orderResponseSummaryField
        End Get
        Set
            Me.orderResponseSummaryField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlAttribute puts these three values on the root element as attributes instead of child
    ''' elements; without a DefaultValue attribute each is written every time.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MessageOwner() As MessageOwnerType
        Get
            Return Me.messageOwnerField
        End Get
        Set
            Me.messageOwnerField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MessageType() As MessageTypeType
        Get
            Return Me.messageTypeField
        End Get
        Set
            Me.messageTypeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MessageVersion() As MessageVersionType
        Get
            Return Me.messageVersionField
        End Get
        Set
            Me.messageVersionField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.efo.no/efonelfo")>  _
Partial Public Class OrderResponseTypeOrderDiscountChargesAndTax
    
    ''' <summary>
    ''' Order-level discount and charge lists; each array can be Nothing, in which case none of its
    ''' elements are written.
    ''' </summary>
    Private orderDiscountInfoField() As DiscountType
    
    Private orderChargesInfoField() As ChargesType
    
    ''' <summary>
    ''' XmlElement on an array gives the unwrapped form: each entry becomes its own
    ''' OrderDiscountInfo element directly inside OrderDiscountChargesAndTax, and on read all such
    ''' elements are gathered back into this array.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("OrderDiscountInfo")>  _
    Public Property OrderDiscountInfo() As DiscountType()
        Get
            Return Me.orderDiscountInfoField
        End Get
        Set
            Me.orderDiscountInfoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Same unwrapped form as OrderDiscountInfo, with one OrderChargesInfo element per entry and no
    ''' wrapper around them.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("OrderChargesInfo")>  _
    Public Property OrderChargesInfo() As ChargesType()
        Get
            Return Me.orderChargesInfoField
        End Get
        Set
            Me.orderChargesInfoField = value
        End Set
    End Property
End Class

End Namespace
