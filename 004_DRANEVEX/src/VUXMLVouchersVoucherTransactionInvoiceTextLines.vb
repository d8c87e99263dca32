' Maps a list of text lines and a type marker to XML through XmlSerializer.
Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Partial Public Class VUXMLVouchersVoucherTransactionInvoiceTextLines

    ''' <summary>
    ''' Each item becomes its own unqualified textLine element, in array order.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("textLine", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
    Public textLine() As String

    ''' <summary>
    ''' Written as an xs:token attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="token")> _
    Public textType As String
End Class
