' Holds the company section of a Norwegian cash-register SAF-T audit file as public fields that
' XmlSerializer writes and reads in the urn:StandardAuditFile-Taxation-CashRegister:NO namespace.
' Nested sections are typed as further auditfileCompany classes, so one object graph rooted here
' becomes the whole company element tree. Callers fill the fields and pass the object to the
' serializer, and nothing here checks or orders the data.
#Region "Edited for SAF-T"

Imports System.Xml.Serialization

Namespace SAF_T
#End Region
''' <summary>
''' Fields with XmlElementAttribute, such as streetAddress and location, become repeated sibling
''' elements with no wrapper. Fields with XmlArrayItemAttribute, such as generalLedger, get a
''' wrapper element named after the field, with one child per item. An array left as Nothing writes
''' no element in either case. Because Countrycode is a value type that cannot be Nothing,
''' taxRegistrationCountry is written only when taxRegistrationCountrySpecified is True.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")>  _
Public Class auditfileCompany
    
    '''<remarks/>
    Public companyIdent As String
    
    '''<remarks/>
    Public companyName As String
    
    '''<remarks/>
    Public taxRegistrationCountry As Countrycode
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public taxRegistrationCountrySpecified As Boolean
    
    '''<remarks/>
    Public taxRegIdent As String
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("streetAddress")> _
    Public streetAddress() As auditfileCompanyStreetAddress
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("postalAddress")> _
    Public postalAddress() As auditfileCompanyPostalAddress
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("customerSupplier", IsNullable:=false)> _
    Public customersSuppliers() As auditfileCompanyCustomerSupplier
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("ledgerAccount", IsNullable:=false)> _
    Public generalLedger() As auditfileCompanyLedgerAccount
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("vatCodeDetail", IsNullable:=false)> _
    Public vatCodeDetails() As auditfileCompanyVatCodeDetail
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("period", IsNullable:=false)> _
    Public periods() As auditfileCompanyPeriod
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("employee", IsNullable:=false)> _
    Public employees() As auditfileCompanyEmployee
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("article", IsNullable:=false)> _
    Public articles() As auditfileCompanyArticle
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("basic", IsNullable:=false)> _
    Public basics() As auditfileCompanyBasic
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("location")>
    Public location() As auditfileCompanyLocation
End Class
End Namespace
