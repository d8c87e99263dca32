' The UBL 2 (EHF / PEPPOL BIS Billing 3) invoice and credit note object model that UBL.vb fills and
' serializes: the Invoice and CreditNote documents, the aggregate (cac) and basic (cbc) components
' they use, the unqualified data types and the qualified code types that UblDataTypes-2.vb derives
' from. Elements are declared in the schema's order, since XmlSerializer writes them in that order.
Imports System.Xml.Serialization

Namespace EHF

    ''' <summary>
    ''' Base of every money element below: currencyID becomes an unqualified attribute and Value the
    ''' element text, so a subclass holding currencyID NOK and Value 1250.00D writes
    ''' currencyID="NOK" with text 1250.00, while 1250D writes 1250, because the Decimal keeps its
    ''' own scale.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class AmountType
        ''' <summary>
        ''' Left as Nothing, the attribute is left out entirely rather than written empty.
        ''' </summary>
        <XmlAttribute()> Public currencyID As String
        ''' <summary>
        ''' Decimal is a value type, so an amount whose Value was never set is still written, as 0;
        ''' negatives keep their minus sign, as in -150.00.
        ''' </summary>
        <XmlText()> Public Value As Decimal
    End Class

    ''' <summary>
    ''' Base of InvoicedQuantity and CreditedQuantity: unitCode goes in the attribute and Value,
    ''' which may be fractional such as 2.5, in the text.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class QuantityType
        <XmlAttribute()> Public unitCode As String
        <XmlText()> Public Value As Decimal
    End Class

    ''' <summary>
    ''' Same shape as QuantityType: an optional unitCode attribute over decimal text.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class MeasureType
        <XmlAttribute()> Public unitCode As String
        <XmlText()> Public Value As Decimal
    End Class

    ''' <summary>
    ''' Plain decimal text with no attribute; MultiplierFactorNumericType derives from it, so a
    ''' factor stored as 10 is written as 10.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class NumericType
        <XmlText()> Public Value As Decimal
    End Class

    ''' <summary>
    ''' The value is written exactly as stored with no scaling, so through PercentType1 a tax rate
    ''' appears as 25 only if 25 is stored, and as 0.25 if that is stored.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class PercentType
        <XmlText()> Public Value As Decimal
    End Class

    ''' <summary>
    ''' Written as lower-case true or false; an instance whose Value is never set writes false.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class IndicatorType
        <XmlText()> Public Value As Boolean
    End Class

    ''' <summary>
    ''' DataType date writes only the calendar date and drops any time of day, so two Values on the
    ''' same day with different times serialize alike; an unset Value writes the date of
    ''' Date.MinValue.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class DateType
        <XmlText(DataType:="date")> Public Value As Date
    End Class

    ''' <summary>
    ''' Base of the identifier elements (ID, EndpointID, CompanyID, PaymentID, CustomizationID,
    ''' ProfileID and SalesOrderID); schemeID is written as an attribute only while it is not
    ''' Nothing.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class IdentifierType
        <XmlAttribute()> Public schemeID As String
        <XmlText()> Public Value As String
    End Class

    ''' <summary>
    ''' Base of the code elements; listID and listAgencyID are each omitted while Nothing, so the
    ''' same class writes either a bare code or a code tagged with its list.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class CodeType
        <XmlAttribute()> Public listID As String
        <XmlAttribute()> Public listAgencyID As String
        <XmlText()> Public Value As String
    End Class

    ''' <summary>
    ''' Base of the free-text elements such as Note, StreetName and ElectronicMail; languageID is
    ''' written only when set.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class TextType
        <XmlAttribute()> Public languageID As String
        <XmlText()> Public Value As String
    End Class

    ''' <summary>
    ''' Same shape as TextType without deriving from it; the Name fields in the aggregates below are
    ''' typed NameType1, which derives from TextType.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class NameType
        <XmlAttribute()> Public languageID As String
        <XmlText()> Public Value As String
    End Class

    ''' <summary>
    ''' Base of EmbeddedDocumentBinaryObjectType; mimeCode and filename become attributes and the
    ''' byte array is written as base64 text, where every 3 bytes take 4 characters, so a 30000-byte
    ''' file becomes 40000 characters inline.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>
    Public Class BinaryObjectType
        <XmlAttribute()> Public mimeCode As String
        <XmlAttribute()> Public filename As String
        <XmlText()> Public Value As Byte()
    End Class

    ''' <summary>
    ''' This and the next eleven classes derive straight from CodeType and add only a type
    ''' namespace; the fields that use them give their own element name and namespace, so what is
    ''' written comes from the field and the inherited CodeType members.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class TransportModeCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class TransportEquipmentTypeCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class SubstitutionStatusCodeType
        Inherits CodeType
    End Class

    ''' <summary>
    ''' Type of PaymentMeansType.PaymentMeansCode, written as plain text plus any list attributes
    ''' set on the instance.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class PaymentMeansCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class PackagingTypeCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class LongitudeDirectionCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class LineStatusCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class LatitudeDirectionCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class DocumentStatusCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class CurrencyCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class ChannelCodeType
        Inherits CodeType
    End Class

    ''' <summary>
    ''' Type of AllowanceChargeType.AllowanceChargeReasonCode, which is written before the free-text
    ''' AllowanceChargeReason elements of the same allowance or charge.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class AllowanceChargeReasonCodeType
        Inherits CodeType
    End Class

    ''' <summary>
    ''' Unlike the twelve classes above, this one and the next three derive from other named code
    ''' types rather than from CodeType directly.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class ConditionCodeType
        Inherits TransportationStatusCodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class MathematicOperatorCodeType
        Inherits OperatorCodeType
    End Class

    ''' <summary>
    ''' Type of CountryType.IdentificationCode, so this is the class that writes the country code
    ''' inside every AddressType that has a Country.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class IdentificationCodeType
        Inherits CountryIdentificationCodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>
    Public Class CardChipCodeType
        Inherits ChipCodeType
    End Class

    ''' <summary>
    ''' From here the CommonBasicComponents subclasses each only fix the XML type of one element;
    ''' attributes and text come unchanged from their base, so AccountingCost writes an optional
    ''' languageID and its text.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class AccountingCostType
        Inherits TextType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class ActualDeliveryDateType
        Inherits DateType
    End Class

    ''' <summary>
    ''' Free-text reason for an allowance or charge; AllowanceChargeType holds an array of them,
    ''' each written as its own AllowanceChargeReason element.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class AllowanceChargeReasonType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Document-level sum of allowances inside MonetaryTotalType; it is not computed from the
    ''' AllowanceCharge entries here, so whoever fills the model has to keep the two in agreement.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class AllowanceTotalAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Type of AllowanceChargeType.Amount, the amount a single allowance or charge adds or removes;
    ''' it derives from AmountType and so carries currencyID like every other amount.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class AmountType2
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Amount an allowance or charge is calculated from, paired with MultiplierFactorNumeric in
    ''' AllowanceChargeType.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class BaseAmountType
        Inherits AmountType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class BuyerReferenceType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Used only by AllowanceChargeType.ChargeIndicator, where true marks a charge and false an
    ''' allowance; because Value defaults to False, an indicator object created without setting
    ''' Value makes the entry an allowance.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class ChargeIndicatorType
        Inherits IndicatorType
    End Class

    ''' <summary>
    ''' Document-level sum of charges in MonetaryTotalType, filled independently of the
    ''' AllowanceCharge entries just as AllowanceTotalAmountType is.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class ChargeTotalAmountType
        Inherits AmountType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class CityNameType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Company identifier used both in PartyTaxSchemeType and PartyLegalEntityType; schemeID can
    ''' say which register the value comes from.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class CompanyIDType
        Inherits IdentifierType
    End Class

    ''' <summary>
    ''' Credit note counterpart of InvoiceTypeCodeType, written right after IssueDate in
    ''' CreditNoteType.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class CreditNoteTypeCodeType
        Inherits CodeType
    End Class

    ''' <summary>
    ''' Quantity on a credit note line, where InvoicedQuantityType plays that role on invoice lines;
    ''' both write unitCode and a decimal count.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class CreditedQuantityType
        Inherits QuantityType
    End Class

    ''' <summary>
    ''' Names the specification the document follows; together with ProfileIDType it opens both root
    ''' documents as their first two elements.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class CustomizationIDType
        Inherits IdentifierType
    End Class

    ''' <summary>
    ''' Currency of the document as a whole; it is separate from the currencyID on each amount, and
    ''' nothing in these classes keeps the two equal.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class DocumentCurrencyCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class DocumentDescriptionType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Code inside DocumentReferenceType describing what kind of document is referenced.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class DocumentTypeCodeType
        Inherits CodeType
    End Class

    ''' <summary>
    ''' Only InvoiceType has a DueDate field; CreditNoteType declares none, so a credit note built
    ''' from this model cannot carry one.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class DueDateType
        Inherits DateType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class ElectronicMailType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Holds an attachment's bytes inside AttachmentType; the whole array sits in memory and is
    ''' written inline as base64 within the document.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class EmbeddedDocumentBinaryObjectType
        Inherits BinaryObjectType
    End Class

    ''' <summary>
    ''' Electronic address of a party, first element of PartyType; schemeID names the identifier
    ''' scheme of the value and is omitted while Nothing.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class EndpointIDType
        Inherits IdentifierType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class IDType
        Inherits IdentifierType
    End Class

    ''' <summary>
    ''' Invoice counterpart of CreditNoteTypeCodeType, written after DueDate in InvoiceType.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class InvoiceTypeCodeType
        Inherits CodeType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class InvoicedQuantityType
        Inherits QuantityType
    End Class

    ''' <summary>
    ''' Issue date of either root document, written date-only like every DateType subclass.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class IssueDateType
        Inherits DateType
    End Class

    ''' <summary>
    ''' Shared by line and document levels: each line uses it for its net amount and
    ''' MonetaryTotalType for the sum over lines, which is not summed here; lines of 600.00 and
    ''' 400.00 need a total set to 1000.00 by the caller.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class LineExtensionAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Multiplier of an allowance or charge; it is written as stored, and nothing here applies it
    ''' to BaseAmount or derives Amount from it.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class MultiplierFactorNumericType
        Inherits NumericType
    End Class

    ''' <summary>
    ''' Used for every Name element in the aggregates (ContactType, ItemType, PartyNameType), in
    ''' place of the NameType class above.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class NameType1
        Inherits TextType
    End Class

    ''' <summary>
    ''' Note fields are arrays in both root documents and both line types, so each NoteType in the
    ''' array becomes a separate Note element.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class NoteType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Final amount due in MonetaryTotalType, written last in that aggregate.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class PayableAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Payment reference; PaymentMeansType holds an array of these, so two references produce two
    ''' consecutive PaymentID elements.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class PaymentIDType
        Inherits IdentifierType
    End Class

    ''' <summary>
    ''' Rate of a tax category, as TaxCategoryType.Percent; it reuses PercentType's decimal text.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class PercentType1
        Inherits PercentType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class PostalZoneType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Unit price inside PriceType; LineExtensionAmount is not derived from it, so 3 units at
    ''' 200.00 give 600.00 on the line only if both values are set to agree.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class PriceAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Identifies the business process profile; written second, straight after CustomizationID, in
    ''' both root documents.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class ProfileIDType
        Inherits IdentifierType
    End Class

    ''' <summary>
    ''' Legal name of a party inside PartyLegalEntityType, written before CompanyID.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class RegistrationNameType
        Inherits TextType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class SalesOrderIDType
        Inherits IdentifierType
    End Class

    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class StreetNameType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Used for TaxTotalType's overall tax and for each TaxSubtotalType; nothing here sums the
    ''' subtotals into the total, so subtotals of 250.00 and 30.00 need a TaxTotal amount of 280.00
    ''' set separately.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class TaxAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Optional second currency for tax reporting in both root documents, written after
    ''' DocumentCurrencyCode.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class TaxCurrencyCodeType
        Inherits CodeType
    End Class

    ''' <summary>
    ''' Net total after document-level allowances and charges; with lines of 1000.00, an allowance
    ''' of 100.00 and a charge of 50.00, a consistent value is 950.00, which the caller has to set
    ''' itself.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class TaxExclusiveAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Reason text for a tax exemption, held as an array in TaxCategoryType so each reason becomes
    ''' its own element.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class TaxExemptionReasonType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Total including tax in MonetaryTotalType; for a net 1000.00 with tax 250.00 a consistent
    ''' value is 1250.00, supplied by the caller.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class TaxInclusiveAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Base that a TaxSubtotalType's tax is computed from; 1000.00 taxed at 25 percent gives a
    ''' TaxAmount of 250.00, but neither value is derived here.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class TaxableAmountType
        Inherits AmountType
    End Class

    ''' <summary>
    ''' Telephone text of a ContactType, written between Name and ElectronicMail.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Class TelephoneType
        Inherits TextType
    End Class

    ''' <summary>
    ''' Address aggregate shared by PartyType.PostalAddress and LocationType1.Address; each member
    ''' left Nothing is omitted, so an address may consist of just a country.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class AddressType
        <XmlElement("StreetName", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public StreetName As StreetNameType
        <XmlElement("CityName", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public CityName As CityNameType
        <XmlElement("PostalZone", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public PostalZone As PostalZoneType
        ''' <summary>
        ''' Country is an aggregate, so its element goes in the CommonAggregateComponents namespace
        ''' while the three parts above are basic components.
        ''' </summary>
        <XmlElement("Country", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Country As CountryType
    End Class

    ''' <summary>
    ''' One allowance or charge, used at document level in both roots and per line in both line
    ''' types; ChargeIndicator decides which it is, and the parent's array writes one
    ''' AllowanceCharge element per entry.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class AllowanceChargeType
        <XmlElement("ChargeIndicator", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ChargeIndicator As ChargeIndicatorType
        <XmlElement("AllowanceChargeReasonCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public AllowanceChargeReasonCode As AllowanceChargeReasonCodeType
        ''' <summary>
        ''' An array: each reason text becomes a separate AllowanceChargeReason element after the
        ''' reason code.
        ''' </summary>
        <XmlElement("AllowanceChargeReason", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public AllowanceChargeReason As AllowanceChargeReasonType()
        ''' <summary>
        ''' Written as stored; in BIS Billing 3 the factor is a percentage of BaseAmount, so a
        ''' BaseAmount of 500.00 with factor 10 matches an Amount of 50.00, which the caller has to
        ''' set itself.
        ''' </summary>
        <XmlElement("MultiplierFactorNumeric", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public MultiplierFactorNumeric As MultiplierFactorNumericType
        <XmlElement("Amount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Amount As AmountType2
        <XmlElement("BaseAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public BaseAmount As BaseAmountType
        ''' <summary>
        ''' Array of tax categories for this entry; each is a full TaxCategoryType with its own ID,
        ''' rate and scheme.
        ''' </summary>
        <XmlElement("TaxCategory", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public TaxCategory As TaxCategoryType()
    End Class

    ''' <summary>
    ''' Wraps the embedded binary so a DocumentReferenceType can carry the attached file itself.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class AttachmentType
        <XmlElement("EmbeddedDocumentBinaryObject", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public EmbeddedDocumentBinaryObject As EmbeddedDocumentBinaryObjectType
    End Class

    ''' <summary>
    ''' Bank branch of a payee account, identified by one ID.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class BranchType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
    End Class

    ''' <summary>
    ''' Contact details of a party; each of the three parts is optional and omitted while Nothing.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class ContactType
        <XmlElement("Name", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Name As NameType1
        <XmlElement("Telephone", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Telephone As TelephoneType
        <XmlElement("ElectronicMail", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ElectronicMail As ElectronicMailType
    End Class

    ''' <summary>
    ''' Holds only the country's identification code; an AddressType with no Country writes no
    ''' country element at all.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class CountryType
        <XmlElement("IdentificationCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public IdentificationCode As IdentificationCodeType
    End Class

    ''' <summary>
    ''' Matches InvoiceLineType member for member and in the same order, except that the quantity
    ''' element is CreditedQuantity instead of InvoicedQuantity.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class CreditNoteLineType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("Note", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Note As NoteType()
        <XmlElement("CreditedQuantity", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public CreditedQuantity As CreditedQuantityType
        <XmlElement("LineExtensionAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public LineExtensionAmount As LineExtensionAmountType
        ''' <summary>
        ''' AccountingCost sits between LineExtensionAmount and the line's allowances and charges,
        ''' so the elements are written in that order.
        ''' </summary>
        <XmlElement("AccountingCost", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public AccountingCost As AccountingCostType
        <XmlElement("AllowanceCharge", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AllowanceCharge As AllowanceChargeType()
        <XmlElement("Item", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Item As ItemType
        <XmlElement("Price", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Price As PriceType
    End Class

    ''' <summary>
    ''' Root of a credit note, element CreditNote in the CreditNote-2 namespace; it shares the
    ''' invoice's header up to AccountingCustomerParty but has no DueDate, PayeeParty, Delivery or
    ''' PaymentMeans, and its lines are CreditNoteLine elements.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2"), XmlRoot("CreditNote", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2", IsNullable:=False)>
    Public Class CreditNoteType
        <XmlElement("CustomizationID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public CustomizationID As CustomizationIDType
        <XmlElement("ProfileID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ProfileID As ProfileIDType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("IssueDate", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public IssueDate As IssueDateType
        ''' <summary>
        ''' Written right after IssueDate; with no DueDate member here the type code follows the
        ''' issue date directly.
        ''' </summary>
        <XmlElement("CreditNoteTypeCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public CreditNoteTypeCode As CreditNoteTypeCodeType
        <XmlElement("Note", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Note As NoteType()
        <XmlElement("DocumentCurrencyCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public DocumentCurrencyCode As DocumentCurrencyCodeType
        <XmlElement("TaxCurrencyCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxCurrencyCode As TaxCurrencyCodeType
        <XmlElement("AccountingCost", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public AccountingCost As AccountingCostType
        <XmlElement("BuyerReference", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public BuyerReference As BuyerReferenceType
        <XmlElement("OrderReference", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public OrderReference As OrderReferenceType
        <XmlElement("AdditionalDocumentReference", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AdditionalDocumentReference As DocumentReferenceType()
        <XmlElement("AccountingSupplierParty", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AccountingSupplierParty As SupplierPartyType
        <XmlElement("AccountingCustomerParty", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AccountingCustomerParty As CustomerPartyType
        ''' <summary>
        ''' Document-level allowances and charges, written before TaxTotal; each array entry gives
        ''' one AllowanceCharge element.
        ''' </summary>
        <XmlElement("AllowanceCharge", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AllowanceCharge As AllowanceChargeType()
        ''' <summary>
        ''' TaxTotal is an array, so more than one TaxTotal element can be written, one per entry.
        ''' </summary>
        <XmlElement("TaxTotal", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public TaxTotal As TaxTotalType()
        <XmlElement("LegalMonetaryTotal", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public LegalMonetaryTotal As MonetaryTotalType
        ''' <summary>
        ''' Every credit note line in array order; Nothing writes a credit note with no line
        ''' elements.
        ''' </summary>
        <XmlElement("CreditNoteLine", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public CreditNoteLine As CreditNoteLineType()
    End Class

    ''' <summary>
    ''' Buyer wrapper: the whole party sits in one Party element inside AccountingCustomerParty.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class CustomerPartyType
        <XmlElement("Party", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Party As PartyType
    End Class

    ''' <summary>
    ''' Delivery details of an invoice; InvoiceType holds an array of these and CreditNoteType has
    ''' none.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class DeliveryType
        <XmlElement("ActualDeliveryDate", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ActualDeliveryDate As ActualDeliveryDateType
        <XmlElement("DeliveryLocation", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public DeliveryLocation As LocationType1
        ''' <summary>
        ''' DeliveryParty reuses the full PartyType, so the same party members, down to EndpointID
        ''' and Contact, are available here.
        ''' </summary>
        <XmlElement("DeliveryParty", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public DeliveryParty As PartyType
    End Class

    ''' <summary>
    ''' Reference to another document, with an optional embedded copy through Attachment;
    ''' DocumentDescription is an array and writes one element per entry.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class DocumentReferenceType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("DocumentTypeCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public DocumentTypeCode As DocumentTypeCodeType
        <XmlElement("DocumentDescription", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public DocumentDescription As DocumentDescriptionType()
        <XmlElement("Attachment", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Attachment As AttachmentType
    End Class

    ''' <summary>
    ''' Account the payment goes to; ID holds the account identifier and FinancialInstitutionBranch
    ''' the branch it is held at.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class FinancialAccountType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("FinancialInstitutionBranch", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public FinancialInstitutionBranch As BranchType
    End Class

    ''' <summary>
    ''' One invoice line: ID, notes, quantity, net amount, accounting cost, line allowances and
    ''' charges, then the item and its price, written in that order.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class InvoiceLineType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("Note", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Note As NoteType()
        <XmlElement("InvoicedQuantity", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public InvoicedQuantity As InvoicedQuantityType
        <XmlElement("LineExtensionAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public LineExtensionAmount As LineExtensionAmountType
        <XmlElement("AccountingCost", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public AccountingCost As AccountingCostType
        <XmlElement("AllowanceCharge", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AllowanceCharge As AllowanceChargeType()
        <XmlElement("Item", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Item As ItemType
        <XmlElement("Price", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Price As PriceType
    End Class

    ''' <summary>
    ''' Root of an invoice, element Invoice in the Invoice-2 namespace; the XmlElement namespaces
    ''' decide where each child goes, but prefixes such as cbc and cac are not fixed here, so the
    ''' serializer picks its own unless namespace declarations are passed to it.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"), XmlRoot("Invoice", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2", IsNullable:=False)>
    Public Class InvoiceType
        <XmlElement("CustomizationID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public CustomizationID As CustomizationIDType
        <XmlElement("ProfileID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ProfileID As ProfileIDType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("IssueDate", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public IssueDate As IssueDateType
        ''' <summary>
        ''' DueDate is a reference, so leaving it Nothing omits the element, while setting it with
        ''' an unset Value writes the date of Date.MinValue.
        ''' </summary>
        <XmlElement("DueDate", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public DueDate As DueDateType
        <XmlElement("InvoiceTypeCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public InvoiceTypeCode As InvoiceTypeCodeType
        <XmlElement("Note", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Note As NoteType()
        <XmlElement("DocumentCurrencyCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public DocumentCurrencyCode As DocumentCurrencyCodeType
        <XmlElement("TaxCurrencyCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxCurrencyCode As TaxCurrencyCodeType
        <XmlElement("AccountingCost", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public AccountingCost As AccountingCostType
        <XmlElement("BuyerReference", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public BuyerReference As BuyerReferenceType
        <XmlElement("OrderReference", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public OrderReference As OrderReferenceType
        <XmlElement("AdditionalDocumentReference", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AdditionalDocumentReference As DocumentReferenceType()
        <XmlElement("AccountingSupplierParty", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AccountingSupplierParty As SupplierPartyType
        <XmlElement("AccountingCustomerParty", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AccountingCustomerParty As CustomerPartyType
        ''' <summary>
        ''' PayeeParty is a bare PartyType, not wrapped like the supplier and customer, and is
        ''' omitted while Nothing.
        ''' </summary>
        <XmlElement("PayeeParty", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PayeeParty As PartyType
        <XmlElement("Delivery", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Delivery As DeliveryType()
        ''' <summary>
        ''' Each PaymentMeansType entry becomes one PaymentMeans element, placed after Delivery and
        ''' before the document-level AllowanceCharge.
        ''' </summary>
        <XmlElement("PaymentMeans", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PaymentMeans As PaymentMeansType()
        <XmlElement("AllowanceCharge", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public AllowanceCharge As AllowanceChargeType()
        <XmlElement("TaxTotal", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public TaxTotal As TaxTotalType()
        <XmlElement("LegalMonetaryTotal", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public LegalMonetaryTotal As MonetaryTotalType
        ''' <summary>
        ''' Invoice lines in array order, written last of all members.
        ''' </summary>
        <XmlElement("InvoiceLine", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public InvoiceLine As InvoiceLineType()
    End Class

    ''' <summary>
    ''' Wraps a single item ID; ItemType uses it twice, for the seller's own item number and for a
    ''' standard identification.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class ItemIdentificationType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
    End Class

    ''' <summary>
    ''' Item on a line; its ClassifiedTaxCategory array gives the line's tax category, each entry a
    ''' full TaxCategoryType.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class ItemType
        <XmlElement("Name", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Name As NameType1
        <XmlElement("SellersItemIdentification", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public SellersItemIdentification As ItemIdentificationType
        <XmlElement("StandardItemIdentification", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public StandardItemIdentification As ItemIdentificationType
        <XmlElement("ClassifiedTaxCategory", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public ClassifiedTaxCategory As TaxCategoryType()
    End Class

    ''' <summary>
    ''' Location holding only an address; DeliveryType uses it as DeliveryLocation.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class LocationType1
        <XmlElement("Address", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Address As AddressType
    End Class

    ''' <summary>
    ''' Document totals; each of the six amounts is set independently and all are optional
    ''' references, so any left Nothing simply does not appear.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class MonetaryTotalType
        <XmlElement("LineExtensionAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public LineExtensionAmount As LineExtensionAmountType
        <XmlElement("TaxExclusiveAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxExclusiveAmount As TaxExclusiveAmountType
        <XmlElement("TaxInclusiveAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxInclusiveAmount As TaxInclusiveAmountType
        <XmlElement("AllowanceTotalAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public AllowanceTotalAmount As AllowanceTotalAmountType
        <XmlElement("ChargeTotalAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ChargeTotalAmount As ChargeTotalAmountType
        <XmlElement("PayableAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public PayableAmount As PayableAmountType
    End Class

    ''' <summary>
    ''' Order reference of the buyer (ID) and of the seller (SalesOrderID), both optional and
    ''' written in that order.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class OrderReferenceType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("SalesOrderID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public SalesOrderID As SalesOrderIDType
    End Class

    ''' <summary>
    ''' Wraps one party identifier; PartyType holds an array of them.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class PartyIdentificationType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
    End Class

    ''' <summary>
    ''' Legal registration of a party: its registered name and company identifier.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class PartyLegalEntityType
        <XmlElement("RegistrationName", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public RegistrationName As RegistrationNameType
        <XmlElement("CompanyID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public CompanyID As CompanyIDType
    End Class

    ''' <summary>
    ''' Wraps one trading name; PartyType holds an array, one PartyName element per entry.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class PartyNameType
        <XmlElement("Name", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Name As NameType1
    End Class

    ''' <summary>
    ''' Tax registration of a party: CompanyID carries the tax number and TaxScheme says which tax
    ''' it is for.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class PartyTaxSchemeType
        <XmlElement("CompanyID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public CompanyID As CompanyIDType
        <XmlElement("TaxScheme", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public TaxScheme As TaxSchemeType
    End Class

    ''' <summary>
    ''' Party shared by supplier, customer, payee and delivery; members are written from EndpointID
    ''' through Contact in declaration order, and any left Nothing, array or not, is omitted.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class PartyType
        <XmlElement("EndpointID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public EndpointID As EndpointIDType
        ''' <summary>
        ''' Arrays from here to PartyLegalEntity: each entry becomes one element of that name, and
        ''' Nothing or an empty array writes none.
        ''' </summary>
        <XmlElement("PartyIdentification", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PartyIdentification As PartyIdentificationType()
        <XmlElement("PartyName", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PartyName As PartyNameType()
        <XmlElement("PostalAddress", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PostalAddress As AddressType
        <XmlElement("PartyTaxScheme", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PartyTaxScheme As PartyTaxSchemeType()
        <XmlElement("PartyLegalEntity", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PartyLegalEntity As PartyLegalEntityType()
        <XmlElement("Contact", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Contact As ContactType
    End Class

    ''' <summary>
    ''' One way of paying; PaymentID is an array of references and PayeeFinancialAccount the
    ''' receiving account.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class PaymentMeansType
        <XmlElement("PaymentMeansCode", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public PaymentMeansCode As PaymentMeansCodeType
        <XmlElement("PaymentID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public PaymentID As PaymentIDType()
        <XmlElement("PayeeFinancialAccount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public PayeeFinancialAccount As FinancialAccountType
    End Class

    ''' <summary>
    ''' Holds only the unit price amount of a line.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class PriceType
        <XmlElement("PriceAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public PriceAmount As PriceAmountType
    End Class

    ''' <summary>
    ''' Seller wrapper: the whole party sits in one Party element inside AccountingSupplierParty.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class SupplierPartyType
        <XmlElement("Party", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public Party As PartyType
    End Class

    ''' <summary>
    ''' Tax category shared by allowances, charges, items and tax subtotals: ID is the category
    ''' code, Percent its rate, TaxExemptionReason an array of texts, and TaxScheme the tax it
    ''' belongs to.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class TaxCategoryType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
        <XmlElement("Percent", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public Percent As PercentType1
        <XmlElement("TaxExemptionReason", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxExemptionReason As TaxExemptionReasonType()
        <XmlElement("TaxScheme", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public TaxScheme As TaxSchemeType
    End Class

    ''' <summary>
    ''' Names the tax by ID only.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class TaxSchemeType
        <XmlElement("ID", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public ID As IDType
    End Class

    ''' <summary>
    ''' One category's share of the tax, holding a single TaxCategory rather than the arrays used
    ''' for the same type elsewhere.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class TaxSubtotalType
        <XmlElement("TaxableAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxableAmount As TaxableAmountType
        <XmlElement("TaxAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxAmount As TaxAmountType
        <XmlElement("TaxCategory", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public TaxCategory As TaxCategoryType
    End Class

    ''' <summary>
    ''' Overall tax of a document with its breakdown by category; TaxSubtotal is an array written
    ''' after TaxAmount.
    ''' </summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
    Public Class TaxTotalType
        <XmlElement("TaxAmount", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")> Public TaxAmount As TaxAmountType
        <XmlElement("TaxSubtotal", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")> Public TaxSubtotal As TaxSubtotalType()
    End Class

    ''' <summary>An entry of KeyInfoType.Items: the element named by the matching ItemsElementName.</summary>
    <System.SerializableAttribute(), XmlType([Namespace]:="http://www.w3.org/2000/09/xmldsig#")>
    Public Class KeyInfoTypeItem
    End Class

End Namespace
