Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace Epas
    ''' <summary>
    ''' XmlSerializer reads and writes these public fields by name. A field left as Nothing is not
    ''' written as an element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class CardAcquisitionRequestType

        '''<summary>
        '''  All values required in SaleData not already known by sending POS system must be inside the  SaleData tag even though they were not sent earlier. The SaleData is passed to the SaleToPOIAcquirer at card acquisition in order to enable the SaleToPOIAcquirer to confirm or adjust the sale data. Sending merchandise lines is optional.
        '''</summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public SaleData As SaleDataType

        ''' <summary>
        ''' Unqualified form writes this element with no namespace, so renaming the field changes
        ''' the element name in the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardAcquisitionTransaction As CardAcquisitionTransactionType
    End Class

    ''' <summary>
    ''' CardAcquisitionReference points back at an earlier card acquisition by its transaction
    ''' identification.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LoyaltyAccountReqType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardAcquisitionReference As TransactionIdentificationType

        '''<summary>
        '''  Loyalty account from which to redeem. If the loyalty account is already known by the POI system, the field LoyaltyAccountID is used, otherwise the LoyaltyAccount is acquired by the SaleToPOIAcquirer and included in the field LoyaltyAccount of the CardAcquisitionResponse is returned to POI system.
        '''</summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyAccountID As LoyaltyAccountIDType
    End Class

    ''' <summary>
    ''' DefaultValue makes XmlSerializer leave out AccountType whenever it equals "Default". The
    ''' initializer keeps new objects at that value, so leaving it out loses nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class PaymentAccountReqType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public CardAcquisitionReference As TransactionIdentificationType

        '''<summary>
        '''  Payment instrument data as known by the POI system. This field can be used if Payment Token Service cannot be used or when communication with the SaleToPOIAcquirer only is being used.
        '''</summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PaymentInstrumentData As PaymentInstrumentDataType

        '''<summary>
        '''  Selection of bank account to excecute payment on when CardTransactionType in the BalanceInquiryRequest is Payment. Ignored if present in other CardTransactionTypes.
        '''</summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        <DefaultValue("Default")> _
        Public AccountType As String = "Default"
    End Class

    ''' <summary>
    ''' Each account kind is its own optional element, and any left as Nothing is omitted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class BalanceInquiryRequestType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public PaymentAccountReq As PaymentAccountReqType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public LoyaltyAccountReq As LoyaltyAccountReqType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public StoredValueAccountID As StoredValueAccountIDType
    End Class

    ''' <summary>
    ''' AbortReason is plain element text, and its content is not checked here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class AbortRequestType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public MessageReference As MessageReferenceType

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public AbortReason As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public DisplayOutput As DisplayOutputType
    End Class

End Namespace
