Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Xml.Serialization

Namespace Stand013

    '''<remarks/>
    <GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://www.ean-nor.no/schemas/eannor"), _
     XmlRootAttribute("Buyer", [Namespace]:="http://www.ean-nor.no/schemas/eannor", IsNullable:=False)> _
    Public Class PartyType

        '''<remarks/>
        Public LocationId As String

        '''<remarks/>
        Public Name As String

        '''<remarks/>
        Public ContactInformation As ContactInformationType

        '''<remarks/>
        Public PostalAddress As AddressType

        '''<remarks/>
        <XmlElementAttribute("ContactPerson")> _
        Public ContactPerson() As ContactPersonType

        '''<remarks/>
        Public OrgNumber As String

        '''<remarks/>
        Public VatId As String

        '''<remarks/>
        <XmlElementAttribute("Ref")> _
        Public Ref() As RefWithCodeType
    End Class

    '''<remarks/>
    <GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://www.ean-nor.no/schemas/eannor")> _
    Public Class Envelope

        '''<remarks/>
        Public InterchangeId As String

        '''<remarks/>
        Public From As String

        '''<remarks/>
        Public [To] As String

        '''<remarks/>
        <XmlElementAttribute(DataType:="date")> _
        Public [Date] As Date

        '''<remarks/>
        <XmlElementAttribute(DataType:="integer")> _
        Public NumberOfMessages As String

        '''<remarks/>
        <XmlElementAttribute(DataType:="integer")> _
        Public TestIndicator As String
    End Class

    '''<remarks/>
    <GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://www.ean-nor.no/schemas/eannor")> _
    Public Class OrderItemsType

        '''<remarks/>
        <XmlElementAttribute(DataType:="integer")> _
        Public LineItemNum As String

        '''<remarks/>
        Public ProductIdentification As ProductIdentificationType

        '''<remarks/>
        Public PackageUnitType As String

        '''<remarks/>
        Public Description As String

        '''<remarks/>
        Public QuantityOrdered As Decimal

        '''<remarks/>
        Public UnitOfMeasure As String

        '''<remarks/>
        <XmlElementAttribute("Ref")> _
        Public Ref() As RefWithCodeType

        '''<remarks/>
        <XmlElementAttribute("FreeText")> _
        Public FreeText() As FreeTextType
    End Class

    '''<remarks/>
    <GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://www.ean-nor.no/schemas/eannor")> _
    Public Class DateType

        '''<remarks/>
        Public DateCode As String

        '''<remarks/>
        <XmlElementAttribute(DataType:="date")> _
        Public [Date] As Date

        '''<remarks/>
        <XmlElementAttribute(DataType:="time")> _
        Public Time As Date

        '''<remarks/>
        <XmlIgnoreAttribute()> _
        Public TimeSpecified As Boolean
    End Class

    '''<remarks/>
    <GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://www.ean-nor.no/schemas/eannor")> _
    Public Class OrderHeaderType

        '''<remarks/>
        Public OrderType As OrderHeaderTypeOrderType = OrderHeaderTypeOrderType.Item220

        '''<remarks/>
        Public OrderNumber As String

        '''<remarks/>
        Public OrderResponse As MessageResponseType

        '''<remarks/>
        Public RequestedDeliveryDate As DateType

        '''<remarks/>
        Public TransportInstruction As TransportInstructionType

        '''<remarks/>
        Public Supplier As PartyType

        '''<remarks/>
        Public Buyer As PartyType

        '''<remarks/>
        Public Invoicee As PartyType

        '''<remarks/>
        Public OrderedBy As PartyType

        '''<remarks/>
        Public DeliveryPart As PartyType

        '''<remarks/>
        Public UltimateCustomer As PartyType

        '''<remarks/>
        Public ShippedFrom As PartyType

        '''<remarks/>
        Public Carrier As PartyType

        '''<remarks/>
        Public BuyersAgent As PartyType

        '''<remarks/>
        <XmlElementAttribute("Ref")> _
        Public Ref() As RefWithCodeType
    End Class

    '''<remarks/>
    <GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://www.ean-nor.no/schemas/eannor"), _
     XmlRootAttribute("Order", [Namespace]:="http://www.ean-nor.no/schemas/eannor", IsNullable:=False)> _
    Public Class OrderType

        '''<remarks/>
        Public MessageNumber As String

        '''<remarks/>
        Public MessageTimestamp As Date

        '''<remarks/>
        <XmlIgnoreAttribute()> _
        Public MessageTimestampSpecified As Boolean

        '''<remarks/>
        Public OrderHeader As OrderHeaderType

        '''<remarks/>
        <XmlArrayItemAttribute("BaseItemDetails", IsNullable:=False)> _
        Public OrderDetails() As OrderItemsType

        '''<remarks/>
        Public OrderSummary As EanSummaryType

        '''<remarks/>
        <XmlAttributeAttribute()> _
        Public MessageOwner As String = "GS1NOR"

        '''<remarks/>
        <XmlAttributeAttribute()> _
        Public MessageType As String = "ORDERS"

        '''<remarks/>
        <XmlAttributeAttribute()> _
        Public MessageVersion As String
    End Class

    '''<remarks/>
    <GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ean-nor.no/schemas/eannor"), _
     XmlRootAttribute([Namespace]:="http://www.ean-nor.no/schemas/eannor", IsNullable:=False)> _
    Public Class Interchange

        '''<remarks/>
        Public Envelope As Envelope

        '''<remarks/>
        <XmlElementAttribute("Order")> _
        Public Order() As OrderType
    End Class
End Namespace
