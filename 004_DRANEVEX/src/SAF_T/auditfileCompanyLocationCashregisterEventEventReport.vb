' Models a cash register's event report for XmlSerializer in the same cash-register namespace.
' Scalar counts and amounts sit beside nested report objects and wrapped collections. No Order is
' set, so elements follow field declaration order, and a new field must be placed where the schema
' sequence expects it. No field here has a ...Specified companion, so dates and decimal totals are
' always written. The caller has to fill them before serializing, or default values appear in the
' file.
Imports System.Xml.Serialization

Namespace SAF_T
    <System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO"), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    Public Class auditfileCompanyLocationCashregisterEventEventReport

        Public reportID As String

        Public reportType As auditfileCompanyLocationCashregisterEventEventReportReportType

        Public companyIdent As String

        Public companyName As String

        ''' <summary>
        ''' reportDate writes only its date part and reportTime only its time part. They therefore
        ''' come from separate Date values, and the date held in reportTime is discarded.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>
        Public reportDate As Date

        <System.Xml.Serialization.XmlElementAttribute(DataType:="time")>
        Public reportTime As Date

        Public registerID As String

        Public reportTotalCashSales As auditfileCompanyLocationCashregisterEventEventReportReportTotalCashSales

        ''' <summary>
        ''' XmlArrayItem creates a wrapper element named reportArtGroups that holds one
        ''' reportArtGroup per entry. With IsNullable False, a Nothing entry is skipped rather than
        ''' written with xsi:nil, and a Nothing array drops the wrapper too.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("reportArtGroup", IsNullable:=False)>
        Public reportArtGroups() As auditfileCompanyLocationCashregisterEventEventReportReportArtGroup

        <System.Xml.Serialization.XmlArrayItemAttribute("reportEmpArtGroup", IsNullable:=False)>
        Public reportEmpArtGroups() As auditfileCompanyLocationCashregisterEventEventReportReportEmpArtGroup

        <System.Xml.Serialization.XmlArrayItemAttribute("reportPayment", IsNullable:=False)>
        Public reportPayments() As auditfileCompanyLocationCashregisterEventEventReportReportPayment

        <System.Xml.Serialization.XmlArrayItemAttribute("reportEmpPayment", IsNullable:=False)>
        Public reportEmpPayments() As auditfileCompanyLocationCashregisterEventEventReportReportEmpPayment

        Public reportTip As auditfileCompanyLocationCashregisterEventEventReportReportTip

        <System.Xml.Serialization.XmlArrayItemAttribute("reportCashSaleVat", IsNullable:=False)>
        Public reportCashSalesVat() As auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat

        ''' <summary>
        ''' This decimal is emitted even when unset, as 0, unlike the per-employee floats in the
        ''' array below, which vanish when Nothing.
        ''' </summary>
        Public reportOpeningChangeFloat As Decimal

        <System.Xml.Serialization.XmlArrayItemAttribute("reportEmpOpeningChangeFloat", IsNullable:=False)>
        Public reportEmpOpeningChangeFloats() As auditfileCompanyLocationCashregisterEventEventReportReportEmpOpeningChangeFloat

        ''' <summary>
        ''' The report's counts are strings because XmlSerializer maps nonNegativeInteger to String.
        ''' Each count is set as digit text and sits next to a matching decimal amount, such as
        ''' reportReceiptCopyAmnt.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportReceiptNum As String

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportOpenCashBoxNum As String

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportReceiptCopyNum As String

        Public reportReceiptCopyAmnt As Decimal

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportReceiptProformaNum As String

        Public reportReceiptProformaAmnt As Decimal

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportReturnNum As String

        Public reportReturnAmnt As Decimal

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportDiscountNum As String

        Public reportDiscountAmnt As Decimal

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportVoidTransNum As String

        Public reportVoidTransAmnt As Decimal

        ''' <summary>
        ''' These follow the same wrapper pattern: reportCorrLines, reportPriceInquiries and
        ''' reportOtherCorrs each enclose their singular item elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("reportCorrLine", IsNullable:=False)>
        Public reportCorrLines() As auditfileCompanyLocationCashregisterEventEventReportReportCorrLine

        <System.Xml.Serialization.XmlArrayItemAttribute("reportPriceInquiry", IsNullable:=False)>
        Public reportPriceInquiries() As auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry

        <System.Xml.Serialization.XmlArrayItemAttribute("reportOtherCorr", IsNullable:=False)>
        Public reportOtherCorrs() As auditfileCompanyLocationCashregisterEventEventReportReportOtherCorr

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportReceiptDeliveryNum As String

        Public reportReceiptDeliveryAmnt As Decimal

        <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
        Public reportTrainingNum As String

        Public reportTrainingAmnt As Decimal

        ''' <summary>
        ''' These are single nested objects; a Nothing value leaves the element out.
        ''' </summary>
        Public reportCreditSales As auditfileCompanyLocationCashregisterEventEventReportReportCreditSales

        Public reportCreditMemos As auditfileCompanyLocationCashregisterEventEventReportReportCreditMemos

        <System.Xml.Serialization.XmlArrayItemAttribute("reportPayIn", IsNullable:=False)>
        Public reportPayIns() As auditfileCompanyLocationCashregisterEventEventReportReportPayIn

        <System.Xml.Serialization.XmlArrayItemAttribute("reportPayOut", IsNullable:=False)>
        Public reportPayOuts() As auditfileCompanyLocationCashregisterEventEventReportReportPayOut

        ''' <summary>
        ''' The three grand totals are independent decimals. Nothing in this class computes
        ''' reportGrandTotalSalesNet from reportGrandTotalSales and reportGrandTotalReturn.
        ''' </summary>
        Public reportGrandTotalSales As Decimal

        Public reportGrandTotalReturn As Decimal

        Public reportGrandTotalSalesNet As Decimal

    End Class

End Namespace
