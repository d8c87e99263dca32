' Describes one period of the SAF-T audit file, holding its number, description and start and end
' moments for XmlSerializer.
#Region "Edited for SAF-T"

Namespace SAF_T
#End Region
''' <summary>
''' Each moment is split into a date field and a time field, both typed Date. DataType date writes
''' only the calendar part and DataType time writes only the time of day. Each of the four is
''' written only when its matching Specified flag is True, so a period can leave out its times.
''' periodNumber is a String because XmlSerializer maps nonNegativeInteger to string, and the text
''' is written as given.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>  _
Public Class auditfileCompanyPeriod
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>  _
    Public periodNumber As String
    
    '''<remarks/>
    Public periodDesc As String
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public startDatePeriod As Date

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public startDatePeriodSpecified As Boolean

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="time")>  _
    Public startTimePeriod As Date

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public startTimePeriodSpecified As Boolean

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public endDatePeriod As Date

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public endDatePeriodSpecified As Boolean

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="time")>  _
    Public endTimePeriod As Date

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public endTimePeriodSpecified As Boolean
End Class
End Namespace
