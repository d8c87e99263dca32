' Holds a loyalty reply for XmlSerializer. It groups the outcome, the POIData transaction details
' and any number of loyalty results, each written as an unqualified child element.
Imports System.Xml.Serialization

Namespace Epas
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class LoyaltyResponseType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Response As ResponseType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public POIData As POIDataType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("LoyaltyResult", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public LoyaltyResult() As LoyaltyResultType
End Class
End Namespace
