' Describes one customerSupplier entry inside the company's customersSuppliers list of the SAF-T
' audit file, as plain fields for XmlSerializer.
#Region "Edited for SAF-T"

Namespace SAF_T
#End Region
''' <summary>
''' eMail and website are declared as xsd token strings. taxRegistrationCountry stays out of the XML
''' unless taxRegistrationCountrySpecified is set to True. The two address arrays are written as
''' repeated streetAddress and postalAddress elements with no wrapper.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO")> _
Public Class auditfileCompanyCustomerSupplier

  '''<remarks/>
  Public custSupID As String

  '''<remarks/>
  Public custSupName As String

  '''<remarks/>
  Public custSupType As Custsuptype

  '''<remarks/>
  Public contact As String

  '''<remarks/>
  Public telephone As String

  '''<remarks/>
  Public fax As String

  '''<remarks/>
  <System.Xml.Serialization.XmlElementAttribute(DataType:="token")> _
  Public eMail As String

  '''<remarks/>
  <System.Xml.Serialization.XmlElementAttribute(DataType:="token")> _
  Public website As String

  '''<remarks/>
  Public taxRegistrationCountry As Countrycode

  '''<remarks/>
  <System.Xml.Serialization.XmlIgnoreAttribute()> _
  Public taxRegistrationCountrySpecified As Boolean

  '''<remarks/>
  Public taxRegIdent As String

  '''<remarks/>
  <System.Xml.Serialization.XmlElementAttribute("streetAddress")> _
  Public streetAddress() As auditfileCompanyCustomerSupplierStreetAddress

  '''<remarks/>
  <System.Xml.Serialization.XmlElementAttribute("postalAddress")> _
  Public postalAddress() As auditfileCompanyCustomerSupplierPostalAddress
End Class
End Namespace
