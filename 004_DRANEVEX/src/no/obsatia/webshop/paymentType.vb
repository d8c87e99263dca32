' Declares an XML-serializable data type carrying a payment's name and integer id. The type
' belongs to the web service's XML namespace, while its two child elements are written
' unqualified, without a namespace prefix. The property pair is only a plain getter and setter
' over its backing field, so the type holds no logic of its own.
Imports System.Xml.Serialization

Namespace no.obsatia.webshop

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class paymentType

        Private nameField As String

        ''' <summary>
        ''' Stays 0 when a deserialized message has no paymentId element, because Integer fields
        ''' start at zero.
        ''' </summary>
        Private paymentIdField As Integer

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property paymentId() As Integer
            Get
                Return Me.paymentIdField
            End Get
            Set
                Me.paymentIdField = value
            End Set
        End Property
    End Class

End Namespace
