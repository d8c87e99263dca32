' What the booking service reference names and no other file of it holds: the test enumeration of
' valueObject and the service client itself.
Namespace no.hiptime

    ''' <summary>
    ''' Its members serialise as their names, one or two; one is 0 and so is the default of an unset
    ''' field.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Enum eumThing
        one
        two
    End Enum


    ''' <summary>
    ''' The booking service client that HipTime.UpdateBasicData sends resources, opening hours and
    ''' services through (SOAP, document/literal); its address is a setting.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="BookingEndpointServiceSoapBinding", [Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class BookingEndpointService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The endpoint is read from the application settings when each client is created, so a
        ''' settings change reaches only clients built afterwards; Url may still be changed on an
        ''' instance.
        ''' </summary>
        Public Sub New()
            Me.Url = My.Settings.DRANEVEX_no_hiptime_BookingEndpointService
        End Sub

        ''' <summary>
        ''' The call uses document/literal wrapped with an empty SOAPAction. The request element
        ''' takes the method's name in the service namespace, and arg0, arg1 and arg2 become
        ''' unqualified child elements named after the parameters, so renaming the method or a
        ''' parameter changes the message.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.booking.obsatia.no/", ResponseNamespace:="http://webservice.booking.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function createOrUpdateResource(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg0 As credentials, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg1 As resource, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg2 As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> createOrUpdateItemResp
            ' Invoke sends the request and blocks until the answer arrives; a SOAP fault from the
            ' service comes back as a SoapException instead of a result.
            Dim results() As Object = Me.Invoke("createOrUpdateResource", New Object() {arg0, arg1, arg2})
            ' Element 0 is the deserialised return element; CType converts it to the declared
            ' response type.
            Return CType(results(0), createOrUpdateItemResp)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.booking.obsatia.no/", ResponseNamespace:="http://webservice.booking.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function createOrUpdateOpeningHours(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg0 As credentials, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg1 As openingHours, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg2 As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> createOrUpdateItemResp
            ' The message has the same shape as createOrUpdateResource, with an openingHours
            ' object as arg1 and the same response type.
            Dim results() As Object = Me.Invoke("createOrUpdateOpeningHours", New Object() {arg0, arg1, arg2})
            Return CType(results(0), createOrUpdateItemResp)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.booking.obsatia.no/", ResponseNamespace:="http://webservice.booking.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function createOrUpdateService(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg0 As credentials, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg1 As service, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg2 As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> createOrUpdateSerivceResp
            ' Unlike the other two calls, this one answers with createOrUpdateSerivceResp, so
            ' callers cannot treat all three results as one type.
            Dim results() As Object = Me.Invoke("createOrUpdateService", New Object() {arg0, arg1, arg2})
            Return CType(results(0), createOrUpdateSerivceResp)
        End Function
    End Class

End Namespace
