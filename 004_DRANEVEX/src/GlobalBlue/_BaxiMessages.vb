' Defines plain data classes for tax-free cheque request messages, shaped for XmlSerializer. Each
' public field becomes a child element when a message is serialized, and the matching field is
' filled when one is read back. Amounts, document IDs and card data are all held as strings, so
' their text is passed through exactly as set. The two boolean flags marked XmlIgnore decide
' whether the tourist's DateTime fields are written at all.
Imports System.Xml.Serialization

Namespace GlobalBlue

    ''' <summary>
    ''' AnonymousType:=True gives this class no named schema type of its own, so it only describes
    ''' the content of the element that uses it. GrossAmount is a string, so the amount goes out
    ''' exactly as the caller formatted it, with no number formatting applied.
    ''' </summary>
    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class MessageReissueRequest
        Public GrossAmount As String
        Public DocID As String
        Public SaveCheque As String
        Public FolderCheque As String
    End Class


    ''' <summary>
    ''' Holds only an amount and a document ID. Both are plain strings, like those in the reissue
    ''' message.
    ''' </summary>
    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class MessageVoidRequest
        Public GrossAmount As String
        Public DocID As String
    End Class


    ''' <summary>
    ''' With no fields, this class serializes as an empty element, so the element name alone carries
    ''' the request.
    ''' </summary>
    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class MessageReprintRequest
    End Class

    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class MessageEDRequest
        ''' <summary>
        ''' Carried as text, so any masking or formatting must be done before the value is assigned.
        ''' </summary>
        Public CreditCard As String
    End Class


    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class MessageChequeRequestTouristInfo

        Public Identifier As System.String
        Public Zip As System.String
        Public PassportNumber As System.String
        Public LastName As System.String
        Public FirstName As System.String
        ''' <summary>
        ''' DepartureDate is written only when DepartureDateSpecified is True, because XmlSerializer
        ''' pairs a field with a public Boolean named after it plus "Specified". Leaving the flag
        ''' False leaves the date out rather than writing DateTime's default value.
        ''' </summary>
        Public DepartureDate As System.DateTime
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public DepartureDateSpecified As Boolean
        ''' <summary>
        ''' Declared as Object, so XmlSerializer records the runtime type of whatever value is
        ''' assigned alongside the element.
        ''' </summary>
        Public EmailAddress As System.Object
        Public CountryCode As System.String
        Public City As System.String
        ''' <summary>
        ''' Like DepartureDate, this date is only written when ArrivalDateSpecified is True.
        ''' </summary>
        Public ArrivalDate As System.DateTime
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public ArrivalDateSpecified As Boolean
        Public Address As System.String
        Public CountryName As System.String
        Public PassportIssuedBy As System.String
        Public PassportNumISOCode As System.String
        Public FinalDestinationCountryCode As System.String
    End Class

End Namespace
