' The SAF-T Cash Register (urn:StandardAuditFile-Taxation-CashRegister:NO) elements that the
' other files of SAF_T/ name but don't hold: the auditfile root, the company's registers, addresses,
' master data and the transaction and report detail records, and the code lists. SignatureLog.MakeFile
' fills them and writes the year's file with XmlSerializer.
Imports System.Xml.Serialization

Namespace SAF_T

    ''' <summary>
    ''' XmlSerializer writes an instance of this class as the document element auditfile in the
    ''' SAF-T namespace. AnonymousType:=True makes this and the other classes map to unnamed schema
    ''' types, so an element's name comes from the field that holds it, not from the class name.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO"), System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO", IsNullable:=False)>
    Public Class auditfile
        ''' <summary>
        ''' Public fields are written as child elements in declaration order, so header comes out
        ''' before company, and moving a field moves its element in the file. A field left Nothing
        ''' writes no element at all.
        ''' </summary>
        Public header As auditfileHeader
        Public company As auditfileCompany
    End Class

    ''' <summary>
    ''' Sender block of the header. It reuses the company address classes rather than having its
    ''' own, so a change to auditfileCompanyStreetAddress or auditfileCompanyPostalAddress changes
    ''' the sender's addresses too.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileHeaderAuditfileSender
        Public companyIdent As String
        Public companyName As String
        ''' <summary>
        ''' Countrycode is a value type whose unset value is its first member, so this element can't
        ''' be left out by leaving the field alone.
        ''' </summary>
        Public taxRegistrationCountry As Countrycode
        ''' <summary>
        ''' XmlSerializer pairs a Boolean named &lt;field&gt;Specified with that field and writes
        ''' the country only when it is True. XmlIgnore keeps the flag itself out of the XML, and
        ''' assigning a country without setting the flag writes nothing.
        ''' </summary>
        <XmlIgnore()> Public taxRegistrationCountrySpecified As Boolean
        Public taxRegIdent As String
        ''' <summary>
        ''' XmlElement on an array writes one streetAddress element per item, with no wrapper
        ''' element around them. A Nothing or empty array writes none.
        ''' </summary>
        <XmlElement("streetAddress")> Public streetAddress() As auditfileCompanyStreetAddress
        <XmlElement("postalAddress")> Public postalAddress() As auditfileCompanyPostalAddress
    End Class

    ''' <summary>
    ''' Street address used by the sender and by a location. Every String member set to Nothing is
    ''' omitted, so only filled parts of the address appear.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyStreetAddress
        Public streetname As String
        Public number As String
        Public building As String
        Public additionalAddressDetails As String
        Public city As String
        Public postalCode As String
        Public region As String
        ''' <summary>
        ''' Left unset, this reads as AD, the first Countrycode member, and countrySpecified is what
        ''' keeps that unset value out of the file.
        ''' </summary>
        Public country As Countrycode
        <XmlIgnore()> Public countrySpecified As Boolean
    End Class

    ''' <summary>
    ''' Same members and rules as the street address, kept as a separate type so that it serializes
    ''' as its own postalAddress element.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyPostalAddress
        Public streetname As String
        Public number As String
        Public building As String
        Public additionalAddressDetails As String
        Public city As String
        Public postalCode As String
        Public region As String
        Public country As Countrycode
        <XmlIgnore()> Public countrySpecified As Boolean
    End Class

    ''' <summary>
    ''' Customer and supplier street address, shaped like the company one but a distinct type. A
    ''' value must be built as this type, not copied in as a company address object.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyCustomerSupplierStreetAddress
        Public streetname As String
        Public number As String
        Public building As String
        Public additionalAddressDetails As String
        Public city As String
        Public postalCode As String
        Public region As String
        Public country As Countrycode
        <XmlIgnore()> Public countrySpecified As Boolean
    End Class

    ''' <summary>
    ''' Customer and supplier postal address, with the same optional country rule through
    ''' countrySpecified.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyCustomerSupplierPostalAddress
        Public streetname As String
        Public number As String
        Public building As String
        Public additionalAddressDetails As String
        Public city As String
        Public postalCode As String
        Public region As String
        Public country As Countrycode
        <XmlIgnore()> Public countrySpecified As Boolean
    End Class

    ''' <summary>
    ''' General ledger account row; all four members are strings, so any left Nothing are simply not
    ''' written.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLedgerAccount
        Public accID As String
        Public accDesc As String
        Public accTp As String
        Public accIDCorrespondentGL As String
    End Class

    ''' <summary>
    ''' VAT code row. dateOfEntry has no Specified flag, so it is always written.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyVatCodeDetail
        Public vatCode As String
        ''' <summary>
        ''' DataType date writes only the calendar date of the Date value, for example 2021-03-04.
        ''' The time part is dropped, and an unassigned field is written as 0001-01-01.
        ''' </summary>
        <XmlElement(DataType:="date")> Public dateOfEntry As Date
        Public vatDesc As String
        Public standardVatCode As String
    End Class

    ''' <summary>
    ''' Employee row: the entry date is always written, while the entry time is optional.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyEmployee
        Public empID As String
        <XmlElement(DataType:="date")> Public dateOfEntry As Date
        ''' <summary>
        ''' DataType time writes only the time of day of this Date value, so the date part it
        ''' carries is ignored. It is written only while timeOfEntrySpecified is True.
        ''' </summary>
        <XmlElement(DataType:="time")> Public timeOfEntry As Date
        <XmlIgnore()> Public timeOfEntrySpecified As Boolean
        Public firstName As String
        Public surName As String
    End Class

    ''' <summary>
    ''' Article row, with the same always-written dateOfEntry rule as the VAT code and employee
    ''' rows.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyArticle
        Public artID As String
        <XmlElement(DataType:="date")> Public dateOfEntry As Date
        Public artGroupID As String
        Public artDesc As String
    End Class

    ''' <summary>
    ''' Basic code row; four strings, each omitted when Nothing.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyBasic
        Public basicType As String
        Public basicID As String
        Public predefinedBasicID As String
        Public basicDesc As String
    End Class

    ''' <summary>
    ''' A location holds at most one street and one postal address, unlike the sender's arrays,
    ''' followed by any number of cash registers.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocation
        Public name As String
        Public streetAddress As auditfileCompanyStreetAddress
        Public postalAddress As auditfileCompanyPostalAddress
        ''' <summary>
        ''' Repeated cashregister elements directly under the location with no wrapper; Nothing
        ''' writes none.
        ''' </summary>
        <XmlElement("cashregister")> Public cashregister() As auditfileCompanyLocationCashregister
    End Class

    ''' <summary>
    ''' Within a register, all event elements are written before all cashtransaction elements,
    ''' because that is the field order here. The order in which they were created does not change
    ''' this.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregister
        Public registerID As String
        Public regDesc As String
        ''' <summary>
        ''' The brackets let the Visual Basic keyword Event serve as a field name, and the
        ''' XmlElement name writes it as lowercase event.
        ''' </summary>
        <XmlElement("event")> Public [event]() As auditfileCompanyLocationCashregisterEvent
        <XmlElement("cashtransaction")> Public cashtransaction() As auditfileCompanyLocationCashregisterCashtransaction
    End Class

    ''' <summary>
    ''' One register event. Its date and time are two separate Date fields, each written with only
    ''' its own part, so both must be filled from the same moment for them to agree.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEvent
        Public eventID As String
        Public eventType As String
        Public transID As String
        Public empID As String
        ''' <summary>
        ''' Always written as a date only; an event whose date is never assigned appears as
        ''' 0001-01-01.
        ''' </summary>
        <XmlElement(DataType:="date")> Public eventDate As Date
        ''' <summary>
        ''' Always written as a time only; the date portion of this value is not written.
        ''' </summary>
        <XmlElement(DataType:="time")> Public eventTime As Date
        Public eventText As String
        ''' <summary>
        ''' When eventReport is Nothing the element is left out.
        ''' </summary>
        Public eventReport As auditfileCompanyLocationCashregisterEventEventReport
    End Class

    ''' <summary>
    ''' VAT on a whole cash transaction. vatAmnt is always written, 0 if unset, while percent, debit
    ''' or credit type and base amount each need their Specified flag set to appear.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionVat
        Public vatCode As String
        Public vatPerc As Decimal
        <XmlIgnore()> Public vatPercSpecified As Boolean
        Public vatAmnt As Decimal
        ''' <summary>
        ''' An unset Debitcredittype reads as C, its first member, which is why vatAmntTpSpecified
        ''' gates it.
        ''' </summary>
        Public vatAmntTp As Debitcredittype
        <XmlIgnore()> Public vatAmntTpSpecified As Boolean
        Public vatBasAmnt As Decimal
        <XmlIgnore()> Public vatBasAmntSpecified As Boolean
    End Class

    ''' <summary>
    ''' Line-level VAT with the same members and flags as the transaction-level class, but a
    ''' separate type, so objects of one can't be put where the other is expected.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionCtLineVat
        Public vatCode As String
        Public vatPerc As Decimal
        <XmlIgnore()> Public vatPercSpecified As Boolean
        Public vatAmnt As Decimal
        Public vatAmntTp As Debitcredittype
        <XmlIgnore()> Public vatAmntTpSpecified As Boolean
        Public vatBasAmnt As Decimal
        <XmlIgnore()> Public vatBasAmntSpecified As Boolean
    End Class

    ''' <summary>
    ''' Savings on a whole transaction. savingsAmnt has no Specified flag and is always written, 0
    ''' if unset.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionSavings
        Public savingsTp As String
        Public savingsAmnt As Decimal
        Public savingsRefID As String
    End Class

    ''' <summary>
    ''' Transaction discount. The amount is always written, while the type, employee and reference
    ''' strings drop out when Nothing.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionDiscount
        Public dscTp As String
        Public dscAmnt As Decimal
        Public empID As String
        Public dscRefID As String
    End Class

    ''' <summary>
    ''' Transaction raise, built the same way as the discount.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionRaise
        Public raiseType As String
        Public raiseAmnt As Decimal
        Public empID As String
        Public raiseRefID As String
    End Class

    ''' <summary>
    ''' Savings on a single transaction line, with the same members as the transaction-level class
    ''' but a distinct type.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionCtLineSavings
        Public savingsTp As String
        Public savingsAmnt As Decimal
        Public savingsRefID As String
    End Class

    ''' <summary>
    ''' Discount on a single line. Line-level and transaction-level discounts are separate types and
    ''' can't be swapped.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionCtLineDiscount
        Public dscTp As String
        Public dscAmnt As Decimal
        Public empID As String
        Public dscRefID As String
    End Class

    ''' <summary>
    ''' Raise on a single line, mirroring the transaction-level raise.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionCtLineRaise
        Public raiseType As String
        Public raiseAmnt As Decimal
        Public empID As String
        Public raiseRefID As String
    End Class

    ''' <summary>
    ''' Rounding record. The amount is written only when roundingAmntSpecified is True, while the
    ''' account ID is written whenever it is not Nothing.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionRounding
        Public roundingAmnt As Decimal
        <XmlIgnore()> Public roundingAmntSpecified As Boolean
        Public roundingAccID As String
    End Class

    ''' <summary>
    ''' A payment. paidAmnt is always written, while currency and exchange rate are optional through
    ''' their Specified flags.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterCashtransactionPayment
        Public paymentType As String
        Public paidAmnt As Decimal
        Public empID As String
        ''' <summary>
        ''' An unset Currencycode reads as AED, its first member, so curCodeSpecified must be True
        ''' for a chosen currency to be written.
        ''' </summary>
        Public curCode As Currencycode
        <XmlIgnore()> Public curCodeSpecified As Boolean
        ''' <summary>
        ''' Decimal exchange rate, written only when exchRtSpecified is True. A rate of 0 with the
        ''' flag set is still written as 0.
        ''' </summary>
        Public exchRt As Decimal
        <XmlIgnore()> Public exchRtSpecified As Boolean
        Public paymentRefID As String
    End Class

    ''' <summary>
    ''' Report total of cash sales, a single always-written Decimal.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportTotalCashSales
        Public totalCashSaleAmnt As Decimal
    End Class

    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportArtGroup
        Public artGroupID As String
        ''' <summary>
        ''' XmlSerializer maps the schema's nonNegativeInteger type to String members, so a count
        ''' goes in as its digits, for example "3", and the text is written as given.
        ''' </summary>
        <XmlElement(DataType:="nonNegativeInteger")> Public artGroupNum As String
        Public artGroupAmnt As Decimal
    End Class

    ''' <summary>
    ''' Article group totals split per employee. It has the same count rule as the plain article
    ''' group record, with empID added first.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportEmpArtGroup
        Public empID As String
        Public artGroupID As String
        <XmlElement(DataType:="nonNegativeInteger")> Public artGroupNum As String
        Public artGroupAmnt As Decimal
    End Class

    ''' <summary>
    ''' Report payment totals per payment type: a count as digit text and a Decimal amount.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportPayment
        Public paymentType As String
        <XmlElement(DataType:="nonNegativeInteger")> Public paymentNum As String
        Public paymentAmnt As Decimal
    End Class

    ''' <summary>
    ''' Payment totals per employee and payment type, with the same count-as-text rule.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportEmpPayment
        Public empID As String
        Public paymentType As String
        <XmlElement(DataType:="nonNegativeInteger")> Public paymentNum As String
        Public paymentAmnt As Decimal
    End Class

    ''' <summary>
    ''' Tip totals: tipNum is a count held as digit text, and tipAmnt is always written.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportTip
        <XmlElement(DataType:="nonNegativeInteger")> Public tipNum As String
        Public tipAmnt As Decimal
    End Class

    ''' <summary>
    ''' Cash sale totals per VAT code. cashSaleAmnt and vatAmnt are always written, while percent
    ''' and debit or credit type need their Specified flags.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat
        Public vatCode As String
        Public vatPerc As Decimal
        <XmlIgnore()> Public vatPercSpecified As Boolean
        Public cashSaleAmnt As Decimal
        Public vatAmnt As Decimal
        Public vatAmntTp As Debitcredittype
        <XmlIgnore()> Public vatAmntTpSpecified As Boolean
    End Class

    ''' <summary>
    ''' Opening change float per employee. Both members are written, and an unset amount appears as
    ''' 0.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportEmpOpeningChangeFloat
        Public empID As String
        Public openingChangeFloatAmnt As Decimal
    End Class

    ''' <summary>
    ''' Correction lines summed per type, with a count held as digit text.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
        Public corrLineType As String
        <XmlElement(DataType:="nonNegativeInteger")> Public corrLineNum As String
        Public corrLineAmnt As Decimal
    End Class

    ''' <summary>
    ''' Price inquiry totals per group, with the same count and amount pattern.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry
        Public priceInquiryGroup As String
        <XmlElement(DataType:="nonNegativeInteger")> Public priceInquiryNum As String
        Public priceInquiryAmnt As Decimal
    End Class

    ''' <summary>
    ''' Other corrections per type, with the same count and amount pattern.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportOtherCorr
        Public otherCorrType As String
        <XmlElement(DataType:="nonNegativeInteger")> Public otherCorrNum As String
        Public otherCorrAmnt As Decimal
    End Class

    ''' <summary>
    ''' Credit sales totals: one count as digit text and one amount.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportCreditSales
        <XmlElement(DataType:="nonNegativeInteger")> Public creditSalesNum As String
        Public creditSalesAmnt As Decimal
    End Class

    ''' <summary>
    ''' Credit memo totals, shaped like credit sales.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportCreditMemos
        <XmlElement(DataType:="nonNegativeInteger")> Public creditMemosNum As String
        Public creditMemosAmnt As Decimal
    End Class

    ''' <summary>
    ''' Pay-in totals per type, with the count held as digit text.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportPayIn
        Public payInType As String
        <XmlElement(DataType:="nonNegativeInteger")> Public payInNum As String
        Public payInAmnt As Decimal
    End Class

    ''' <summary>
    ''' Pay-out totals per type, mirroring pay-ins.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Class auditfileCompanyLocationCashregisterEventEventReportReportPayOut
        Public payOutType As String
        <XmlElement(DataType:="nonNegativeInteger")> Public payOutNum As String
        Public payOutAmnt As Decimal
    End Class

    ''' <summary>
    ''' Report type code list. Without AnonymousType it maps to a named schema type in the SAF-T
    ''' namespace.
    ''' </summary>
    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Enum auditfileCompanyLocationCashregisterEventEventReportReportType
        ''' <summary>
        ''' XmlEnum sets the written text, so Xreport is written as "X report", with a space, and
        ''' only that text reads back as Xreport.
        ''' </summary>
        <XmlEnum("X report")> Xreport
        <XmlEnum("Z report")> Zreport
    End Enum

    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Enum Custsuptype
        [Customer]
        [Supplier]
        [CustomerSupplier]
        [None]
    End Enum

    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Enum Debitcredittype
        [C]
        [D]
    End Enum

    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Enum Countrycode
        [AD]
        [AE]
        [AF]
        [AG]
        [AI]
        [AL]
        [AM]
        [AO]
        [AQ]
        [AR]
        [AS]
        [AT]
        [AU]
        [AW]
        [AX]
        [AZ]
        [BA]
        [BB]
        [BD]
        [BE]
        [BF]
        [BG]
        [BH]
        [BI]
        [BJ]
        [BL]
        [BM]
        [BN]
        [BO]
        [BQ]
        [BR]
        [BS]
        [BT]
        [BV]
        [BW]
        [BY]
        [BZ]
        [CA]
        [CC]
        [CD]
        [CF]
        [CG]
        [CH]
        [CI]
        [CK]
        [CL]
        [CM]
        [CN]
        [CO]
        [CR]
        [CU]
        [CV]
        [CW]
        [CX]
        [CY]
        [CZ]
        [DE]
        [DJ]
        [DK]
        [DM]
        [DO]
        [DZ]
        [EC]
        [EE]
        [EG]
        [EH]
        [ER]
        [ES]
        [ET]
        [FI]
        [FJ]
        [FK]
        [FM]
        [FO]
        [FR]
        [GA]
        [GB]
        [GD]
        [GE]
        [GF]
        [GG]
        [GH]
        [GI]
        [GL]
        [GM]
        [GN]
        [GP]
        [GQ]
        [GR]
        [GS]
        [GT]
        [GU]
        [GW]
        [GY]
        [HK]
        [HM]
        [HN]
        [HR]
        [HT]
        [HU]
        [ID]
        [IE]
        [IL]
        [IM]
        [IN]
        [IO]
        [IQ]
        [IR]
        [IS]
        [IT]
        [JE]
        [JM]
        [JO]
        [JP]
        [KE]
        [KG]
        [KH]
        [KI]
        [KM]
        [KN]
        [KP]
        [KR]
        [KW]
        [KY]
        [KZ]
        [LA]
        [LB]
        [LC]
        [LI]
        [LK]
        [LR]
        [LS]
        [LT]
        [LU]
        [LV]
        [LY]
        [MA]
        [MC]
        [MD]
        [ME]
        [MF]
        [MG]
        [MH]
        [MK]
        [ML]
        [MM]
        [MN]
        [MO]
        [MP]
        [MQ]
        [MR]
        [MS]
        [MT]
        [MU]
        [MV]
        [MW]
        [MX]
        [MY]
        [MZ]
        [NA]
        [NC]
        [NE]
        [NF]
        [NG]
        [NI]
        [NL]
        [NO]
        [NP]
        [NR]
        [NU]
        [NZ]
        [OM]
        [PA]
        [PE]
        [PF]
        [PG]
        [PH]
        [PK]
        [PL]
        [PM]
        [PN]
        [PR]
        [PS]
        [PT]
        [PW]
        [PY]
        [QA]
        [RE]
        [RO]
        [RS]
        [RU]
        [RW]
        [SA]
        [SB]
        [SC]
        [SD]
        [SE]
        [SG]
        [SH]
        [SI]
        [SJ]
        [SK]
        [SL]
        [SM]
        [SN]
        [SO]
        [SR]
        [SS]
        [ST]
        [SV]
        [SX]
        [SY]
        [SZ]
        [TC]
        [TD]
        [TF]
        [TG]
        [TH]
        [TJ]
        [TK]
        [TL]
        [TM]
        [TN]
        [TO]
        [TR]
        [TT]
        [TV]
        [TW]
        [TZ]
        [UA]
        [UG]
        [UM]
        [US]
        [UY]
        [UZ]
        [VA]
        [VC]
        [VE]
        [VG]
        [VI]
        [VN]
        [VU]
        [WF]
        [WS]
        [YE]
        [YT]
        [ZA]
        [ZM]
        [ZW]
    End Enum

    <System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>
    Public Enum Currencycode
        ''' <summary>
        ''' Currency code list written by member name. AED is member 0, so every unset Currencycode
        ''' field holds AED until assigned.
        ''' </summary>
        [AED]
        [AFN]
        [ALL]
        [AMD]
        [ANG]
        [AOA]
        [ARS]
        [AUD]
        [AWG]
        [AZN]
        [BAM]
        [BBD]
        [BDT]
        [BGN]
        [BHD]
        [BIF]
        [BMD]
        [BND]
        [BOB]
        [BOV]
        [BRL]
        [BSD]
        [BTN]
        [BWP]
        [BYN]
        [BZD]
        [CAD]
        [CDF]
        [CHE]
        [CHF]
        [CHW]
        [CLF]
        [CLP]
        [CNY]
        [COP]
        [COU]
        [CRC]
        [CUC]
        [CUP]
        [CVE]
        [CZK]
        [DJF]
        [DKK]
        [DOP]
        [DZD]
        [EGP]
        [ERN]
        [ETB]
        [EUR]
        [FJD]
        [FKP]
        [GBP]
        [GEL]
        [GHS]
        [GIP]
        [GMD]
        [GNF]
        [GTQ]
        [GYD]
        [HKD]
        [HNL]
        [HRK]
        [HTG]
        [HUF]
        [IDR]
        [ILS]
        [INR]
        [IQD]
        [IRR]
        [ISK]
        [JMD]
        [JOD]
        [JPY]
        [KES]
        [KGS]
        [KHR]
        [KMF]
        [KPW]
        [KRW]
        [KWD]
        [KYD]
        [KZT]
        [LAK]
        [LBP]
        [LKR]
        [LRD]
        [LSL]
        [LYD]
        [MAD]
        [MDL]
        [MGA]
        [MKD]
        [MMK]
        [MNT]
        [MOP]
        [MRU]
        [MUR]
        [MVR]
        [MWK]
        [MXN]
        [MXV]
        [MYR]
        [MZN]
        [NAD]
        [NGN]
        [NIO]
        [NOK]
        [NPR]
        [NZD]
        [OMR]
        [PAB]
        [PEN]
        [PGK]
        [PHP]
        [PKR]
        [PLN]
        [PYG]
        [QAR]
        [RON]
        [RSD]
        [RUB]
        [RWF]
        [SAR]
        [SBD]
        [SCR]
        [SDG]
        [SEK]
        [SGD]
        [SHP]
        [SLE]
        [SLL]
        [SOS]
        [SRD]
        [SSP]
        [STN]
        [SVC]
        [SYP]
        [SZL]
        [THB]
        [TJS]
        [TMT]
        [TND]
        [TOP]
        [TRY]
        [TTD]
        [TWD]
        [TZS]
        [UAH]
        [UGX]
        [USD]
        [USN]
        [UYI]
        [UYU]
        [UYW]
        [UZS]
        [VED]
        [VES]
        [VND]
        [VUV]
        [WST]
        [XAF]
        [XAG]
        [XAU]
        [XBA]
        [XBB]
        [XBC]
        [XBD]
        [XCD]
        [XDR]
        [XOF]
        [XPD]
        [XPF]
        [XPT]
        [XSU]
        [XTS]
        [XUA]
        [XXX]
        [YER]
        [ZAR]
        [ZMW]
        [ZWL]
    End Enum

End Namespace
