' Declares plain XML-serializable request message classes: tourist details, a card field, reissue
' and void requests that carry an amount and a document identifier, and an empty reprint request.
' None of them has behaviour; they are public fields that XmlSerializer writes out element by
' element, and each is marked as an anonymous schema type. The two dates are each paired with a
' Boolean flag that decides whether the serializer writes the date at all.
Namespace GlobalBlue

#Region "Messages"

<Serializable()> _
<System.Xml.Serialization.XmlType(AnonymousType:=True)> _
<System.ComponentModel.DesignerCategoryAttribute("code")> _
<System.Diagnostics.DebuggerStepThroughAttribute()> _
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
Public Class MessageChequeRequestTouristInfo

    Public Identifier As String
    Public Zip As String
    Public PassportNumber As String

    Public LastName As String

    Public FirstName As String

    ''' <summary>
    ''' XmlSerializer writes DepartureDate only when DepartureDateSpecified is True, and the flag is
    ''' itself XmlIgnore'd, so it never shows up in the XML.
    ''' </summary>
    Public DepartureDate As Date

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public DepartureDateSpecified As Boolean

    ''' <summary>
    ''' EmailAddress is declared as Object, so the serializer records the runtime type of whatever
    ''' value is assigned, not just its text.
    ''' </summary>
    Public EmailAddress As Object

    Public CountryCode As String

    Public City As String

    ''' <summary>
    ''' ArrivalDate follows the same rule as DepartureDate and is written only when
    ''' ArrivalDateSpecified is True.
    ''' </summary>
    Public ArrivalDate As Date

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public ArrivalDateSpecified As Boolean

    Public Address As String

    Public CountryName As String

    Public PassportIssuedBy As String

    Public PassportNumISOCode As String

    Public FinalDestinationCountryCode As String
End Class

<Serializable()> _
<System.Xml.Serialization.XmlType(AnonymousType:=True)> _
<System.ComponentModel.DesignerCategoryAttribute("code")> _
<System.Diagnostics.DebuggerStepThroughAttribute()> _
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
Public Class MessageEDRequest
    Public CreditCard As String

End Class

<Serializable()> _
<System.Xml.Serialization.XmlType(AnonymousType:=True)> _
<System.ComponentModel.DesignerCategoryAttribute("code")> _
<System.Diagnostics.DebuggerStepThroughAttribute()> _
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
Public Class MessageReissueRequest

    ''' <summary>
    ''' GrossAmount is a String, so the amount is sent exactly as the caller formats it.
    ''' </summary>
    Public GrossAmount As String

    Public DocID As String

    Public SaveCheque As String

    Public FolderCheque As String

End Class

''' <summary>
''' MessageReprintRequest has no fields, so it serializes to an empty element.
''' </summary>
<Serializable()> _
<System.Xml.Serialization.XmlType(AnonymousType:=True)> _
<System.ComponentModel.DesignerCategoryAttribute("code")> _
<System.Diagnostics.DebuggerStepThroughAttribute()> _
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
Public Class MessageReprintRequest
End Class

<Serializable()> _
<System.Xml.Serialization.XmlType(AnonymousType:=True)> _
<System.ComponentModel.DesignerCategoryAttribute("code")> _
<System.Diagnostics.DebuggerStepThroughAttribute()> _
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
Public Class MessageVoidRequest
    Public GrossAmount As String

    Public DocID As String
End Class

#End Region

End Namespace
