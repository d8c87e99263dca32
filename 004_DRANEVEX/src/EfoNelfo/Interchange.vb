' Maps the root element of an order-response interchange for XmlSerializer. The root pairs one
' envelope with a list of order responses, and both are exposed as plain get/set properties over
' private fields.
Imports System.Xml.Serialization

Namespace EfoNelfo
   <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.efo.no/efonelfo"), System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.efo.no/efonelfo", IsNullable:=False)> _
   Public Class Interchange

      Private envelopeField As EnvelopeType

      Private orderResponseField() As OrderResponseType


      Public Property Envelope() As EnvelopeType
         Get
            Return Me.envelopeField
         End Get
         Set(ByVal value As EnvelopeType)
            Me.envelopeField = value
         End Set
      End Property

      ''' <summary>
      ''' Each array entry becomes its own OrderResponse element at root level, with no wrapping
      ''' list element.
      ''' </summary>
      <System.Xml.Serialization.XmlElementAttribute("OrderResponse")> _
      Public Property OrderResponse() As OrderResponseType()
         Get
            Return Me.orderResponseField
         End Get
         Set(ByVal value As OrderResponseType())
            Me.orderResponseField = value
         End Set
      End Property
   End Class


End Namespace
