' Carries a loyalty account for XML serialization. The account identifier is written as an
' unqualified child element, and the brand is written as a plain text attribute on the enclosing
' element.
Imports System.Xml.Serialization

Namespace Epas
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class LoyaltyAccountType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public LoyaltyAccountID As LoyaltyAccountIDType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public LoyaltyBrand As String
End Class
End Namespace
