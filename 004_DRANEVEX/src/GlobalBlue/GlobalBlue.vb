Namespace GlobalBlue


#Region "Message"
    'Nytt GB Refund format
    'xsd gb_tours.xsd /classes
    '''<remarks/>
    <System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
    System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
    Partial Public Class Message

    End Class

    '''<remarks/>
    <System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
    Partial Public Class MessageChequeRequest

    End Class

    '''<remarks/>
    <System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
    Partial Public Class MessageChequeRequestChequeDetails

    End Class

    '''<remarks/>
    <System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
    Partial Public Class MessageChequeRequestChequeDetailsDetailedAmount

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"), _
         System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public ItemsElementName() As ItemsChoiceType

    End Class

#End Region
#Region "Response"
#End Region
End Namespace
