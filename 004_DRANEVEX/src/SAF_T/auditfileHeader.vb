' Holds the header of the SAF-T audit file, with the fiscal year span, currency, creation moment,
' software and sender details, for XmlSerializer.
#Region "Edited for SAF-T"

Namespace SAF_T
#End Region
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>  _
Public Class auditfileHeader
    
    Public fiscalYear As String
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public startDate As Date
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public endDate As Date
    
    Public curCode As Currencycode
    
    ''' <summary>
    ''' None of the Date fields here has a Specified flag, so each one is always written, and an
    ''' unset field goes out as the minimum Date value.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public dateCreated As Date
    
    ''' <summary>
    ''' Only the time of day is written for timeCreated, so the creation date and time need both
    ''' fields set.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="time")>  _
    Public timeCreated As Date
    
    Public softwareDesc As String
    
    Public softwareVersion As String
    
    Public softwareCompanyName As String
    
    Public auditfileVersion As String
    
    Public headerComment As String
    
    Public userID As String
    
    Public auditfileSender As auditfileHeaderAuditfileSender
End Class
End Namespace
