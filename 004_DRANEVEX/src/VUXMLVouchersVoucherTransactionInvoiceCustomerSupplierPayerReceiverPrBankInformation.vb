' Carries bank details that XmlSerializer maps to unqualified child elements of an anonymous
' schema type.
Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Partial Public Class VUXMLVouchersVoucherTransactionInvoiceCustomerSupplierPayerReceiverPrBankInformation

    ''' <summary>
    ''' The element name defaults to the field name.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
    Public prBankName As String

    ''' <summary>
    ''' Each array item becomes its own prBankAddress element, so addresses may repeat; a Nothing
    ''' array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("prBankAddress", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
    Public prBankAddress() As String

    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
    Public prSwiftCode As String
End Class
