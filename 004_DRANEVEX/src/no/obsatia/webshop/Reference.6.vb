' Wraps a SOAP web service as a .NET client. Each remote operation has a blocking method that
' sends its arguments through SoapHttpClientProtocol.Invoke and casts the first returned value. It
' also has a pair of Async overloads that queue the same request through InvokeAsync and report
' back through that operation's Completed event. The endpoint URL comes from application settings
' in the constructor. Url and UseDefaultCredentials share the useDefaultCredentialsSetExplicitly
' flag, so default credentials switched on for a localhost endpoint are switched off again when
' the URL moves elsewhere. Every operation except createWebshop takes an integer login and a
' password string first.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.obsatia.webshop
    
    ''' <summary>
    ''' The binding attribute ties this class to a named WSDL binding and its XML namespace, which
    ''' the base class uses for every message. DebuggerStepThrough makes the debugger step over
    ''' these members, so a breakpoint is needed to stop inside one. The inherited
    ''' SoapHttpClientProtocol supplies Invoke, InvokeAsync, Timeout, Credentials and proxy
    ''' handling. This class only adds the per-operation methods and the Shadows members for Url,
    ''' UseDefaultCredentials and CancelAsync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WebshopWSServiceSoapBinding", [Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class WebshopWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each operation has one SendOrPostCallback field like this. It stays Nothing until that
        ''' operation's full Async overload first runs, which sets it to the matching private
        ''' On...OperationCompleted method and reuses it afterwards. Operations never called
        ''' asynchronously therefore never build a delegate. The fields from here down to
        ''' sendManufacturerOperationCompleted all follow this rule.
        ''' </summary>
        Private sendImageColorOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendColorOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendSizeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updatePackageInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getOrdersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendImageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateOrderStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getCreditApplicantsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getWelcomeMailTemplateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAllPaymentTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private greetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendArticleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getReceiptURLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateStockCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeAricleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendDiscountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private creditOrderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendArticleGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendProductLineOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getArticleURLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getOrderInfoURLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendCustomerGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendCustomerInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private changeOrderLineOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendSizeColorOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private createWebshopOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeArticleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendManufacturerOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor itself turned UseDefaultCredentials on because the
        ''' endpoint is a localhost service. True after the constructor saw a non-local URL or after
        ''' any assignment through the UseDefaultCredentials property. The Url setter reads it to
        ''' decide whether it may switch the default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Picks the endpoint from the project settings entry and decides the initial credential
        ''' mode. A localhost URL on port 1024 or above turns on the caller's default credentials
        ''' and marks them as not explicitly chosen. The order of the two assignments inside the If
        ''' matters: the property setter forces the flag to True, so the flag must be set to False
        ''' after it. Swapping them would make the credentials look caller-chosen, and the Url
        ''' setter would never undo them.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' The assignment goes through the shadowed Url setter, whose reset check compares
            ' against the URL held before this assignment. A non-empty settings value that is not
            ' an absolute URI makes the Uri constructor in IsLocalFileSystemWebService throw, so
            ' construction fails at the next line.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_obsatia_webshop_WebshopWSService
            ' Example: a settings URL for localhost on port 8080 takes this branch. The same host
            ' on port 80, or any other host name on any port, takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assigns through the shadowed property, which also sets
                ' useDefaultCredentialsSetExplicitly to True. The next line reverses that.
                Me.UseDefaultCredentials = true
                ' Recording False means the Url setter may later clear these credentials, because
                ' the caller never asked for them.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the base class's credential setting is left untouched.
                ' The flag is set to True so that no later Url change alters it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides the base Url only when the object is used through a WebshopWSService
        ''' reference. Code holding it as a SoapHttpClientProtocol sets the base property directly
        ''' and skips the credential check below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when all three conditions hold: the current
                ' URL is a localhost service, the credentials came from the constructor rather
                ' than the caller, and the new URL is not local. Example: built with a localhost
                ' port 8080 URL and then pointed at another host, UseDefaultCredentials becomes
                ' False. If the caller had set UseDefaultCredentials to True beforehand, the same
                ' change keeps it True. AndAlso short-circuits, so the new value is parsed only
                ' when the first two tests pass.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly. Going through
                    ' Me.UseDefaultCredentials would flip the flag to True and stop any later
                    ' reset from happening.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored only after the check, because the check needs the old
                ' value still in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like Url, this shadows the base property, so only assignments made through this type
        ''' update the flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment marks the credentials as caller-chosen, even one that repeats the
                ' current value. Nothing sets the flag back to False after construction, so from
                ' then on the Url setter never changes the credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each operation has one completed event like this, raised from its
        ''' On...OperationCompleted method once the matching Async call finishes, fails or is
        ''' cancelled. A handler attached after the call has already finished misses it. With no
        ''' handler attached, the outcome of the call, including any error, is discarded.
        ''' </summary>
        Public Event sendImageColorCompleted As sendImageColorCompletedEventHandler
        
        Public Event sendColorCompleted As sendColorCompletedEventHandler
        
        Public Event sendSizeCompleted As sendSizeCompletedEventHandler
        
        Public Event updatePackageInfoCompleted As updatePackageInfoCompletedEventHandler
        
        Public Event getOrdersCompleted As getOrdersCompletedEventHandler
        
        Public Event sendImageCompleted As sendImageCompletedEventHandler
        
        Public Event updateOrderStatusCompleted As updateOrderStatusCompletedEventHandler
        
        Public Event getCreditApplicantsCompleted As getCreditApplicantsCompletedEventHandler
        
        Public Event getWelcomeMailTemplateCompleted As getWelcomeMailTemplateCompletedEventHandler
        
        Public Event getAllPaymentTypesCompleted As getAllPaymentTypesCompletedEventHandler
        
        Public Event greetCompleted As greetCompletedEventHandler
        
        Public Event sendArticleCompleted As sendArticleCompletedEventHandler
        
        Public Event getReceiptURLCompleted As getReceiptURLCompletedEventHandler
        
        Public Event updateStockCountCompleted As updateStockCountCompletedEventHandler
        
        Public Event removeAricleCompleted As removeAricleCompletedEventHandler
        
        Public Event sendDiscountCompleted As sendDiscountCompletedEventHandler
        
        Public Event creditOrderCompleted As creditOrderCompletedEventHandler
        
        Public Event sendArticleGroupCompleted As sendArticleGroupCompletedEventHandler
        
        Public Event sendProductLineCompleted As sendProductLineCompletedEventHandler
        
        Public Event getArticleURLCompleted As getArticleURLCompletedEventHandler
        
        Public Event getOrderInfoURLCompleted As getOrderInfoURLCompletedEventHandler
        
        Public Event sendCustomerGroupCompleted As sendCustomerGroupCompletedEventHandler
        
        Public Event sendCustomerInfoCompleted As sendCustomerInfoCompletedEventHandler
        
        Public Event changeOrderLineCompleted As changeOrderLineCompletedEventHandler
        
        Public Event sendSizeColorCompleted As sendSizeColorCompletedEventHandler
        
        Public Event getStatusCompleted As getStatusCompletedEventHandler
        
        Public Event createWebshopCompleted As createWebshopCompletedEventHandler
        
        Public Event removeArticleCompleted As removeArticleCompletedEventHandler
        
        Public Event sendManufacturerCompleted As sendManufacturerCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call that sends an image byte array with article, colour and image ids and
        ''' returns the service's insertUpdateResponse. DataType base64Binary makes the bytes travel
        ''' as base64 text inside the SOAP body. Each id has a Boolean companion marked XmlIgnore,
        ''' which is never sent itself. Under the XmlSerializer Specified convention, passing False
        ''' omits that id element rather than sending 0. SOAP faults surface as exceptions thrown
        ''' from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendImageColor(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> ByVal image() As Byte, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal colorid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal coloridSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal imageid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal imageidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Invoke finds the method description by this name string, so it must match this
            ' method's own name. The array must list arguments in signature order, including the
            ' Specified flags, because the base class pairs them with parameters by position.
            Dim results() As Object = Me.Invoke("sendImageColor", New Object() {login, password, image, articleid, articleidSpecified, colorid, coloridSpecified, imageid, imageidSpecified})
            ' The wrapped response yields one value, the element named return. CType passes
            ' Nothing through unchanged rather than throwing.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload that passes Nothing as userState. The completed event then reports
        ''' Nothing in its UserState, so overlapping calls cannot be told apart by state.
        ''' </summary>
        Public Overloads Sub sendImageColorAsync(ByVal login As Integer, ByVal password As String, ByVal image() As Byte, ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal colorid As Integer, ByVal coloridSpecified As Boolean, ByVal imageid As Integer, ByVal imageidSpecified As Boolean)
            Me.sendImageColorAsync(login, password, image, articleid, articleidSpecified, colorid, coloridSpecified, imageid, imageidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns as soon as the request is queued. sendImageColorCompleted fires later with the
        ''' outcome. userState comes back unchanged in the event args and is the key CancelAsync
        ''' uses to find this pending call.
        ''' </summary>
        Public Overloads Sub sendImageColorAsync(ByVal login As Integer, ByVal password As String, ByVal image() As Byte, ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal colorid As Integer, ByVal coloridSpecified As Boolean, ByVal imageid As Integer, ByVal imageidSpecified As Boolean, ByVal userState As Object)
            ' If two threads race past this check, each may build a delegate. Both target the same
            ' method, so the callback behaves the same either way.
            If (Me.sendImageColorOperationCompleted Is Nothing) Then
                Me.sendImageColorOperationCompleted = AddressOf Me.OnsendImageColorOperationCompleted
            End If
            Me.InvokeAsync("sendImageColor", New Object() {login, password, image, articleid, articleidSpecified, colorid, coloridSpecified, imageid, imageidSpecified}, Me.sendImageColorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs through the SendOrPostCallback given to InvokeAsync, so it executes on the
        ''' synchronization context current when the call started, such as the UI thread of a forms
        ''' application. sendImageColorCompletedEvent is the backing field Visual Basic declares
        ''' implicitly for the event. It is Nothing when no handler is attached.
        ''' </summary>
        Private Sub OnsendImageColorOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendImageColorCompletedEvent) Is Nothing) Then
                ' The base class hands its InvokeCompletedEventArgs to the callback as a plain
                ' Object, hence the cast.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is the same object array whose first element the blocking method
                ' returns. Error and Cancelled tell the handler whether that array holds a usable
                ' response.
                RaiseEvent sendImageColorCompleted(Me, New sendImageColorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one color object and returns insertUpdateResponse.
        ''' XmlSerializer writes the object's public members as children of an unqualified color
        ''' element inside the wrapper element, which carries the request namespace. Passing Nothing
        ''' for color leaves that element out of the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendColor(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal color As color) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The three arguments are listed in signature order for the wrapped request element.
            Dim results() As Object = Me.Invoke("sendColor", New Object() {login, password, color})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendColorAsync(ByVal login As Integer, ByVal password As String, ByVal color As color)
            Me.sendColorAsync(login, password, color, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the color request and returns at once. sendColorCompleted is raised from
        ''' OnsendColorOperationCompleted when the reply, a fault or a cancellation arrives.
        ''' </summary>
        Public Overloads Sub sendColorAsync(ByVal login As Integer, ByVal password As String, ByVal color As color, ByVal userState As Object)
            If (Me.sendColorOperationCompleted Is Nothing) Then
                Me.sendColorOperationCompleted = AddressOf Me.OnsendColorOperationCompleted
            End If
            Me.InvokeAsync("sendColor", New Object() {login, password, color}, Me.sendColorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises nothing unless a handler is attached to sendColorCompleted.
        ''' </summary>
        Private Sub OnsendColorOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendColorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the raw result array and status values unchanged into
                ' sendColorCompletedEventArgs.
                RaiseEvent sendColorCompleted(Me, New sendColorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one size object and returns insertUpdateResponse. It has the
        ''' same shape as sendColor: credentials first, then a single object serialized under an
        ''' unqualified element named after the parameter.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendSize(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal size As size) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            Dim results() As Object = Me.Invoke("sendSize", New Object() {login, password, size})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendSizeAsync(ByVal login As Integer, ByVal password As String, ByVal size As size)
            Me.sendSizeAsync(login, password, size, Nothing)
        End Sub
        
        ''' <summary>
        ''' Builds the completion delegate on first use, then queues the size request. The caller's
        ''' thread is not blocked.
        ''' </summary>
        Public Overloads Sub sendSizeAsync(ByVal login As Integer, ByVal password As String, ByVal size As size, ByVal userState As Object)
            If (Me.sendSizeOperationCompleted Is Nothing) Then
                Me.sendSizeOperationCompleted = AddressOf Me.OnsendSizeOperationCompleted
            End If
            Me.InvokeAsync("sendSize", New Object() {login, password, size}, Me.sendSizeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Invoked by the base class when the size request ends. It wraps the results for
        ''' sendSizeCompleted only if that event has subscribers.
        ''' </summary>
        Private Sub OnsendSizeOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendSizeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendSizeCompleted(Me, New sendSizeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends five strings and a sent id and returns insertUpdateResponse.
        ''' The strings are packageNo, transporterName, packtrackURL, message and another before
        ''' them in the signature. XmlSerializer leaves out elements for string arguments that are
        ''' Nothing. sentidSpecified set to False likewise omits sentid, so the server receives no
        ''' element rather than a zero.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function updatePackageInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal packageNo As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal transporterName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal packtrackURL As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal message As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal sentid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal sentidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Eight arguments here, with sentidSpecified directly after sentid. Reordering the
            ' parameters means reordering this array too.
            Dim results() As Object = Me.Invoke("updatePackageInfo", New Object() {login, password, packageNo, transporterName, packtrackURL, message, sentid, sentidSpecified})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub updatePackageInfoAsync(ByVal login As Integer, ByVal password As String, ByVal packageNo As String, ByVal transporterName As String, ByVal packtrackURL As String, ByVal message As String, ByVal sentid As Integer, ByVal sentidSpecified As Boolean)
            Me.updatePackageInfoAsync(login, password, packageNo, transporterName, packtrackURL, message, sentid, sentidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the package-info request with the same eight arguments the blocking method sends.
        ''' </summary>
        Public Overloads Sub updatePackageInfoAsync(ByVal login As Integer, ByVal password As String, ByVal packageNo As String, ByVal transporterName As String, ByVal packtrackURL As String, ByVal message As String, ByVal sentid As Integer, ByVal sentidSpecified As Boolean, ByVal userState As Object)
            If (Me.updatePackageInfoOperationCompleted Is Nothing) Then
                Me.updatePackageInfoOperationCompleted = AddressOf Me.OnupdatePackageInfoOperationCompleted
            End If
            Me.InvokeAsync("updatePackageInfo", New Object() {login, password, packageNo, transporterName, packtrackURL, message, sentid, sentidSpecified}, Me.updatePackageInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises updatePackageInfoCompleted on the captured context when the request ends, if
        ''' anyone subscribed.
        ''' </summary>
        Private Sub OnupdatePackageInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.updatePackageInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updatePackageInfoCompleted(Me, New updatePackageInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends the credentials and a computerName string. It returns a
        ''' webOrdersReturn, a different response type from the insertUpdateResponse the send
        ''' operations use, so the cast on the return line is to that type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getOrders(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal computerName As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> webOrdersReturn
            ' A Nothing computerName is omitted from the request rather than sent as an empty
            ' element.
            Dim results() As Object = Me.Invoke("getOrders", New Object() {login, password, computerName})
            Return CType(results(0),webOrdersReturn)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getOrdersAsync(ByVal login As Integer, ByVal password As String, ByVal computerName As String)
            Me.getOrdersAsync(login, password, computerName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the orders request. getOrdersCompleted delivers the webOrdersReturn inside its
        ''' event args.
        ''' </summary>
        Public Overloads Sub getOrdersAsync(ByVal login As Integer, ByVal password As String, ByVal computerName As String, ByVal userState As Object)
            If (Me.getOrdersOperationCompleted Is Nothing) Then
                Me.getOrdersOperationCompleted = AddressOf Me.OngetOrdersOperationCompleted
            End If
            Me.InvokeAsync("getOrders", New Object() {login, password, computerName}, Me.getOrdersOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completed results for getOrdersCompleted. Without a subscriber the fetched
        ''' orders are discarded.
        ''' </summary>
        Private Sub OngetOrdersOperationCompleted(ByVal arg As Object)
            If (Not (Me.getOrdersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getOrdersCompleted(Me, New getOrdersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends image bytes for one article id and returns
        ''' insertUpdateResponse. The bytes are base64 encoded as in sendImageColor, and
        ''' articleidSpecified set to False omits the article id. The whole array is encoded into
        ''' the request body in one piece, so large images enlarge the message accordingly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendImage(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> ByVal image() As Byte, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Five arguments in signature order.
            Dim results() As Object = Me.Invoke("sendImage", New Object() {login, password, image, articleid, articleidSpecified})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendImageAsync(ByVal login As Integer, ByVal password As String, ByVal image() As Byte, ByVal articleid As Integer, ByVal articleidSpecified As Boolean)
            Me.sendImageAsync(login, password, image, articleid, articleidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the image upload and returns before it is sent. The caller must not change the
        ''' byte array until sendImageCompleted has fired, because serialization reads it later.
        ''' </summary>
        Public Overloads Sub sendImageAsync(ByVal login As Integer, ByVal password As String, ByVal image() As Byte, ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal userState As Object)
            If (Me.sendImageOperationCompleted Is Nothing) Then
                Me.sendImageOperationCompleted = AddressOf Me.OnsendImageOperationCompleted
            End If
            Me.InvokeAsync("sendImage", New Object() {login, password, image, articleid, articleidSpecified}, Me.sendImageOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendImageCompleted with the wrapped outcome when a handler is attached.
        ''' </summary>
        Private Sub OnsendImageOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendImageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendImageCompleted(Me, New sendImageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends an updateOrder object and returns an updateOrderResponse
        ''' instead of insertUpdateResponse. The parameter and its type share the name updateOrder,
        ''' so the element in the request is also called updateOrder.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function updateOrderStatus(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal updateOrder As updateOrder) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> updateOrderResponse
            ' The cast here must name updateOrderResponse. Changing the return type in the
            ' signature without changing this line fails at run time, not at build time, because
            ' Option Strict is off.
            Dim results() As Object = Me.Invoke("updateOrderStatus", New Object() {login, password, updateOrder})
            Return CType(results(0),updateOrderResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub updateOrderStatusAsync(ByVal login As Integer, ByVal password As String, ByVal updateOrder As updateOrder)
            Me.updateOrderStatusAsync(login, password, updateOrder, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the order-status update. updateOrderStatusCompleted reports the
        ''' updateOrderResponse.
        ''' </summary>
        Public Overloads Sub updateOrderStatusAsync(ByVal login As Integer, ByVal password As String, ByVal updateOrder As updateOrder, ByVal userState As Object)
            If (Me.updateOrderStatusOperationCompleted Is Nothing) Then
                Me.updateOrderStatusOperationCompleted = AddressOf Me.OnupdateOrderStatusOperationCompleted
            End If
            Me.InvokeAsync("updateOrderStatus", New Object() {login, password, updateOrder}, Me.updateOrderStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called back by the base class when the request ends. It raises the event only when it
        ''' has subscribers.
        ''' </summary>
        Private Sub OnupdateOrderStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateOrderStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateOrderStatusCompleted(Me, New updateOrderStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends only the credentials. The service replies with a
        ''' creditApplicantsReturn, which is cast from the first result element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getCreditApplicants(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> creditApplicantsReturn
            ' The argument array holds just login and password.
            Dim results() As Object = Me.Invoke("getCreditApplicants", New Object() {login, password})
            Return CType(results(0),creditApplicantsReturn)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getCreditApplicantsAsync(ByVal login As Integer, ByVal password As String)
            Me.getCreditApplicantsAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. getCreditApplicantsCompleted fires with the outcome on the captured
        ''' context.
        ''' </summary>
        Public Overloads Sub getCreditApplicantsAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getCreditApplicantsOperationCompleted Is Nothing) Then
                Me.getCreditApplicantsOperationCompleted = AddressOf Me.OngetCreditApplicantsOperationCompleted
            End If
            Me.InvokeAsync("getCreditApplicants", New Object() {login, password}, Me.getCreditApplicantsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the base class completion data for getCreditApplicantsCompleted when a handler
        ''' is attached.
        ''' </summary>
        Private Sub OngetCreditApplicantsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getCreditApplicantsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getCreditApplicantsCompleted(Me, New getCreditApplicantsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends only the credentials and returns a mailTemplate object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getWelcomeMailTemplate(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> mailTemplate
            ' The argument array holds just login and password.
            Dim results() As Object = Me.Invoke("getWelcomeMailTemplate", New Object() {login, password})
            Return CType(results(0),mailTemplate)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getWelcomeMailTemplateAsync(ByVal login As Integer, ByVal password As String)
            Me.getWelcomeMailTemplateAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request and returns. getWelcomeMailTemplateCompleted carries the mailTemplate
        ''' result.
        ''' </summary>
        Public Overloads Sub getWelcomeMailTemplateAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getWelcomeMailTemplateOperationCompleted Is Nothing) Then
                Me.getWelcomeMailTemplateOperationCompleted = AddressOf Me.OngetWelcomeMailTemplateOperationCompleted
            End If
            Me.InvokeAsync("getWelcomeMailTemplate", New Object() {login, password}, Me.getWelcomeMailTemplateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getWelcomeMailTemplateCompleted when a handler exists. Otherwise the template is
        ''' dropped.
        ''' </summary>
        Private Sub OngetWelcomeMailTemplateOperationCompleted(ByVal arg As Object)
            If (Not (Me.getWelcomeMailTemplateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getWelcomeMailTemplateCompleted(Me, New getWelcomeMailTemplateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends only the credentials. Although named getAllPaymentTypes on the
        ''' wire, it returns an object of type getPaymentTypesResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getAllPaymentTypes(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> getPaymentTypesResponse
            ' The operation name string must stay getAllPaymentTypes to match this method. The
            ' response type name differs from it and plays no part in the lookup.
            Dim results() As Object = Me.Invoke("getAllPaymentTypes", New Object() {login, password})
            Return CType(results(0),getPaymentTypesResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getAllPaymentTypesAsync(ByVal login As Integer, ByVal password As String)
            Me.getAllPaymentTypesAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. getAllPaymentTypesCompleted reports the response.
        ''' </summary>
        Public Overloads Sub getAllPaymentTypesAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getAllPaymentTypesOperationCompleted Is Nothing) Then
                Me.getAllPaymentTypesOperationCompleted = AddressOf Me.OngetAllPaymentTypesOperationCompleted
            End If
            Me.InvokeAsync("getAllPaymentTypes", New Object() {login, password}, Me.getAllPaymentTypesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data for getAllPaymentTypesCompleted if subscribed.
        ''' </summary>
        Private Sub OngetAllPaymentTypesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAllPaymentTypesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getAllPaymentTypesCompleted(Me, New getAllPaymentTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends the credentials and an echoString and returns a plain String
        ''' taken from the return element. This makes it a simple round trip for checking that the
        ''' endpoint URL and credentials are accepted.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function greet(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal echoString As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' The three arguments are login, password and echoString.
            Dim results() As Object = Me.Invoke("greet", New Object() {login, password, echoString})
            ' The first result element is cast to String. A missing value comes back as Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub greetAsync(ByVal login As Integer, ByVal password As String, ByVal echoString As String)
            Me.greetAsync(login, password, echoString, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the greet request. greetCompleted reports the returned string.
        ''' </summary>
        Public Overloads Sub greetAsync(ByVal login As Integer, ByVal password As String, ByVal echoString As String, ByVal userState As Object)
            If (Me.greetOperationCompleted Is Nothing) Then
                Me.greetOperationCompleted = AddressOf Me.OngreetOperationCompleted
            End If
            Me.InvokeAsync("greet", New Object() {login, password, echoString}, Me.greetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises greetCompleted with the wrapped result when a handler is attached.
        ''' </summary>
        Private Sub OngreetOperationCompleted(ByVal arg As Object)
            If (Not (Me.greetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent greetCompleted(Me, New greetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one article object and returns insertUpdateResponse. The
        ''' object's public members become the children of the article element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendArticle(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal article As article) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("sendArticle", New Object() {login, password, article})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendArticleAsync(ByVal login As Integer, ByVal password As String, ByVal article As article)
            Me.sendArticleAsync(login, password, article, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the article request. Changes made to the article object before the request is
        ''' serialized can end up in the message, so leave it unchanged until sendArticleCompleted
        ''' fires.
        ''' </summary>
        Public Overloads Sub sendArticleAsync(ByVal login As Integer, ByVal password As String, ByVal article As article, ByVal userState As Object)
            If (Me.sendArticleOperationCompleted Is Nothing) Then
                Me.sendArticleOperationCompleted = AddressOf Me.OnsendArticleOperationCompleted
            End If
            Me.InvokeAsync("sendArticle", New Object() {login, password, article}, Me.sendArticleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendArticleCompleted on the captured context when subscribed.
        ''' </summary>
        Private Sub OnsendArticleOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendArticleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendArticleCompleted(Me, New sendArticleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends an order id and returns a String taken from the return element.
        ''' orderid has no Specified companion, so it is always sent, and 0 goes out as an explicit
        ''' element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getReceiptURL(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderid As Integer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' login, password and orderid, in that order.
            Dim results() As Object = Me.Invoke("getReceiptURL", New Object() {login, password, orderid})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getReceiptURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer)
            Me.getReceiptURLAsync(login, password, orderid, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. getReceiptURLCompleted carries the string result.
        ''' </summary>
        Public Overloads Sub getReceiptURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer, ByVal userState As Object)
            If (Me.getReceiptURLOperationCompleted Is Nothing) Then
                Me.getReceiptURLOperationCompleted = AddressOf Me.OngetReceiptURLOperationCompleted
            End If
            Me.InvokeAsync("getReceiptURL", New Object() {login, password, orderid}, Me.getReceiptURLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getReceiptURLCompleted only if a handler is attached.
        ''' </summary>
        Private Sub OngetReceiptURLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getReceiptURLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getReceiptURLCompleted(Me, New getReceiptURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends an updateStock object and returns insertUpdateResponse. The
        ''' element name updateStock comes from the parameter name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function updateStockCount(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal updateStock As updateStock) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("updateStockCount", New Object() {login, password, updateStock})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub updateStockCountAsync(ByVal login As Integer, ByVal password As String, ByVal updateStock As updateStock)
            Me.updateStockCountAsync(login, password, updateStock, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the stock-count update and returns immediately.
        ''' </summary>
        Public Overloads Sub updateStockCountAsync(ByVal login As Integer, ByVal password As String, ByVal updateStock As updateStock, ByVal userState As Object)
            If (Me.updateStockCountOperationCompleted Is Nothing) Then
                Me.updateStockCountOperationCompleted = AddressOf Me.OnupdateStockCountOperationCompleted
            End If
            Me.InvokeAsync("updateStockCount", New Object() {login, password, updateStock}, Me.updateStockCountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises updateStockCountCompleted with the outcome when a handler exists.
        ''' </summary>
        Private Sub OnupdateStockCountOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateStockCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateStockCountCompleted(Me, New updateStockCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends an article id to the operation named removeAricle and returns
        ''' insertUpdateResponse. It has the same parameters as removeArticle further down, but the
        ''' two send different operation names, so the server receives whichever spelling is called.
        ''' articleidSpecified set to False omits the id.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function removeAricle(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The name string must stay exactly removeAricle to match this method's own name.
            Dim results() As Object = Me.Invoke("removeAricle", New Object() {login, password, articleid, articleidSpecified})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeAricleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean)
            Me.removeAricleAsync(login, password, articleid, articleidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the removeAricle request. Its completion goes to removeAricleCompleted, not
        ''' removeArticleCompleted.
        ''' </summary>
        Public Overloads Sub removeAricleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal userState As Object)
            If (Me.removeAricleOperationCompleted Is Nothing) Then
                Me.removeAricleOperationCompleted = AddressOf Me.OnremoveAricleOperationCompleted
            End If
            Me.InvokeAsync("removeAricle", New Object() {login, password, articleid, articleidSpecified}, Me.removeAricleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeAricleCompleted when subscribed.
        ''' </summary>
        Private Sub OnremoveAricleOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeAricleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeAricleCompleted(Me, New removeAricleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one discount object and returns insertUpdateResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendDiscount(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal discount As discount) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("sendDiscount", New Object() {login, password, discount})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendDiscountAsync(ByVal login As Integer, ByVal password As String, ByVal discount As discount)
            Me.sendDiscountAsync(login, password, discount, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the discount request. sendDiscountCompleted reports back.
        ''' </summary>
        Public Overloads Sub sendDiscountAsync(ByVal login As Integer, ByVal password As String, ByVal discount As discount, ByVal userState As Object)
            If (Me.sendDiscountOperationCompleted Is Nothing) Then
                Me.sendDiscountOperationCompleted = AddressOf Me.OnsendDiscountOperationCompleted
            End If
            Me.InvokeAsync("sendDiscount", New Object() {login, password, discount}, Me.sendDiscountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendDiscountCompleted with the wrapped outcome if a handler is attached.
        ''' </summary>
        Private Sub OnsendDiscountOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendDiscountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendDiscountCompleted(Me, New sendDiscountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends an order id, order lines, a Decimal amount and a reason, and
        ''' returns an updateOrderResponse. XmlElement on the orderLine array writes each item as
        ''' its own repeated orderLine element with no surrounding wrapper element. A Nothing or
        ''' empty array sends no lines. orderIdSpecified and amountSpecified set to False omit their
        ''' values instead of sending 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function creditOrder(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderId As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal orderIdSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute("orderLine", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderLine() As orderLineUpdate, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal amount As Decimal, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal amountSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal reason As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> updateOrderResponse
            ' Eight arguments. Each Specified flag directly follows its value, matching the
            ' signature.
            Dim results() As Object = Me.Invoke("creditOrder", New Object() {login, password, orderId, orderIdSpecified, orderLine, amount, amountSpecified, reason})
            Return CType(results(0),updateOrderResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub creditOrderAsync(ByVal login As Integer, ByVal password As String, ByVal orderId As Integer, ByVal orderIdSpecified As Boolean, ByVal orderLine() As orderLineUpdate, ByVal amount As Decimal, ByVal amountSpecified As Boolean, ByVal reason As String)
            Me.creditOrderAsync(login, password, orderId, orderIdSpecified, orderLine, amount, amountSpecified, reason, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the credit request with the same eight arguments. creditOrderCompleted later
        ''' reports the updateOrderResponse.
        ''' </summary>
        Public Overloads Sub creditOrderAsync(ByVal login As Integer, ByVal password As String, ByVal orderId As Integer, ByVal orderIdSpecified As Boolean, ByVal orderLine() As orderLineUpdate, ByVal amount As Decimal, ByVal amountSpecified As Boolean, ByVal reason As String, ByVal userState As Object)
            If (Me.creditOrderOperationCompleted Is Nothing) Then
                Me.creditOrderOperationCompleted = AddressOf Me.OncreditOrderOperationCompleted
            End If
            Me.InvokeAsync("creditOrder", New Object() {login, password, orderId, orderIdSpecified, orderLine, amount, amountSpecified, reason}, Me.creditOrderOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises creditOrderCompleted when a handler is attached. Otherwise the response is lost.
        ''' </summary>
        Private Sub OncreditOrderOperationCompleted(ByVal arg As Object)
            If (Not (Me.creditOrderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent creditOrderCompleted(Me, New creditOrderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one articleGroup object and returns insertUpdateResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendArticleGroup(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleGroup As articleGroup) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("sendArticleGroup", New Object() {login, password, articleGroup})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendArticleGroupAsync(ByVal login As Integer, ByVal password As String, ByVal articleGroup As articleGroup)
            Me.sendArticleGroupAsync(login, password, articleGroup, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the article-group request and returns.
        ''' </summary>
        Public Overloads Sub sendArticleGroupAsync(ByVal login As Integer, ByVal password As String, ByVal articleGroup As articleGroup, ByVal userState As Object)
            If (Me.sendArticleGroupOperationCompleted Is Nothing) Then
                Me.sendArticleGroupOperationCompleted = AddressOf Me.OnsendArticleGroupOperationCompleted
            End If
            Me.InvokeAsync("sendArticleGroup", New Object() {login, password, articleGroup}, Me.sendArticleGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendArticleGroupCompleted if subscribed.
        ''' </summary>
        Private Sub OnsendArticleGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendArticleGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendArticleGroupCompleted(Me, New sendArticleGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends a productLine object and returns insertUpdateResponse. The
        ''' parameter is named size, and in the wrapped style the element takes the parameter name,
        ''' so the request carries a size element holding a productLine. Renaming the parameter
        ''' would change the XML the server receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendProductLine(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal size As productLine) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The productLine value travels in the third slot.
            Dim results() As Object = Me.Invoke("sendProductLine", New Object() {login, password, size})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendProductLineAsync(ByVal login As Integer, ByVal password As String, ByVal size As productLine)
            Me.sendProductLineAsync(login, password, size, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the product-line request. sendProductLineCompleted reports back.
        ''' </summary>
        Public Overloads Sub sendProductLineAsync(ByVal login As Integer, ByVal password As String, ByVal size As productLine, ByVal userState As Object)
            If (Me.sendProductLineOperationCompleted Is Nothing) Then
                Me.sendProductLineOperationCompleted = AddressOf Me.OnsendProductLineOperationCompleted
            End If
            Me.InvokeAsync("sendProductLine", New Object() {login, password, size}, Me.sendProductLineOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendProductLineCompleted with the wrapped outcome when a handler exists.
        ''' </summary>
        Private Sub OnsendProductLineOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendProductLineCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendProductLineCompleted(Me, New sendProductLineCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends the integer pckid and returns a String taken from the return
        ''' element. pckid has no Specified companion and is always sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getArticleURL(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal pckid As Integer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' login, password and pckid, in that order.
            Dim results() As Object = Me.Invoke("getArticleURL", New Object() {login, password, pckid})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getArticleURLAsync(ByVal login As Integer, ByVal password As String, ByVal pckid As Integer)
            Me.getArticleURLAsync(login, password, pckid, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. getArticleURLCompleted carries the string.
        ''' </summary>
        Public Overloads Sub getArticleURLAsync(ByVal login As Integer, ByVal password As String, ByVal pckid As Integer, ByVal userState As Object)
            If (Me.getArticleURLOperationCompleted Is Nothing) Then
                Me.getArticleURLOperationCompleted = AddressOf Me.OngetArticleURLOperationCompleted
            End If
            Me.InvokeAsync("getArticleURL", New Object() {login, password, pckid}, Me.getArticleURLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getArticleURLCompleted only when subscribed.
        ''' </summary>
        Private Sub OngetArticleURLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getArticleURLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getArticleURLCompleted(Me, New getArticleURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call with the same shape as getReceiptURL: an always-sent integer orderid and a
        ''' String result, under a different operation name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getOrderInfoURL(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderid As Integer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' login, password and orderid, in that order.
            Dim results() As Object = Me.Invoke("getOrderInfoURL", New Object() {login, password, orderid})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getOrderInfoURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer)
            Me.getOrderInfoURLAsync(login, password, orderid, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. getOrderInfoURLCompleted reports the string.
        ''' </summary>
        Public Overloads Sub getOrderInfoURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer, ByVal userState As Object)
            If (Me.getOrderInfoURLOperationCompleted Is Nothing) Then
                Me.getOrderInfoURLOperationCompleted = AddressOf Me.OngetOrderInfoURLOperationCompleted
            End If
            Me.InvokeAsync("getOrderInfoURL", New Object() {login, password, orderid}, Me.getOrderInfoURLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getOrderInfoURLCompleted when a handler is attached.
        ''' </summary>
        Private Sub OngetOrderInfoURLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getOrderInfoURLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getOrderInfoURLCompleted(Me, New getOrderInfoURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one customerGroup object and returns insertUpdateResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendCustomerGroup(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal customerGroup As customerGroup) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("sendCustomerGroup", New Object() {login, password, customerGroup})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendCustomerGroupAsync(ByVal login As Integer, ByVal password As String, ByVal customerGroup As customerGroup)
            Me.sendCustomerGroupAsync(login, password, customerGroup, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the customer-group request and returns.
        ''' </summary>
        Public Overloads Sub sendCustomerGroupAsync(ByVal login As Integer, ByVal password As String, ByVal customerGroup As customerGroup, ByVal userState As Object)
            If (Me.sendCustomerGroupOperationCompleted Is Nothing) Then
                Me.sendCustomerGroupOperationCompleted = AddressOf Me.OnsendCustomerGroupOperationCompleted
            End If
            Me.InvokeAsync("sendCustomerGroup", New Object() {login, password, customerGroup}, Me.sendCustomerGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendCustomerGroupCompleted if subscribed.
        ''' </summary>
        Private Sub OnsendCustomerGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendCustomerGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendCustomerGroupCompleted(Me, New sendCustomerGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one customerInfo object and returns insertUpdateResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendCustomerInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal customerInfo As customerInfo) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("sendCustomerInfo", New Object() {login, password, customerInfo})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendCustomerInfoAsync(ByVal login As Integer, ByVal password As String, ByVal customerInfo As customerInfo)
            Me.sendCustomerInfoAsync(login, password, customerInfo, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the customer-info request. sendCustomerInfoCompleted reports back.
        ''' </summary>
        Public Overloads Sub sendCustomerInfoAsync(ByVal login As Integer, ByVal password As String, ByVal customerInfo As customerInfo, ByVal userState As Object)
            If (Me.sendCustomerInfoOperationCompleted Is Nothing) Then
                Me.sendCustomerInfoOperationCompleted = AddressOf Me.OnsendCustomerInfoOperationCompleted
            End If
            Me.InvokeAsync("sendCustomerInfo", New Object() {login, password, customerInfo}, Me.sendCustomerInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendCustomerInfoCompleted with the wrapped outcome when a handler exists.
        ''' </summary>
        Private Sub OnsendCustomerInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendCustomerInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendCustomerInfoCompleted(Me, New sendCustomerInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends a changeLine object and returns insertUpdateResponse, not the
        ''' updateOrderResponse that updateOrderStatus and creditOrder return.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function changeOrderLine(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal changeLine As changeLine) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("changeOrderLine", New Object() {login, password, changeLine})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub changeOrderLineAsync(ByVal login As Integer, ByVal password As String, ByVal changeLine As changeLine)
            Me.changeOrderLineAsync(login, password, changeLine, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the order-line change and returns.
        ''' </summary>
        Public Overloads Sub changeOrderLineAsync(ByVal login As Integer, ByVal password As String, ByVal changeLine As changeLine, ByVal userState As Object)
            If (Me.changeOrderLineOperationCompleted Is Nothing) Then
                Me.changeOrderLineOperationCompleted = AddressOf Me.OnchangeOrderLineOperationCompleted
            End If
            Me.InvokeAsync("changeOrderLine", New Object() {login, password, changeLine}, Me.changeOrderLineOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises changeOrderLineCompleted only when subscribed.
        ''' </summary>
        Private Sub OnchangeOrderLineOperationCompleted(ByVal arg As Object)
            If (Not (Me.changeOrderLineCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent changeOrderLineCompleted(Me, New changeOrderLineCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one sizeColor object and returns insertUpdateResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendSizeColor(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal sizeColor As sizeColor) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("sendSizeColor", New Object() {login, password, sizeColor})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendSizeColorAsync(ByVal login As Integer, ByVal password As String, ByVal sizeColor As sizeColor)
            Me.sendSizeColorAsync(login, password, sizeColor, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. sendSizeColorCompleted reports back on the captured context.
        ''' </summary>
        Public Overloads Sub sendSizeColorAsync(ByVal login As Integer, ByVal password As String, ByVal sizeColor As sizeColor, ByVal userState As Object)
            If (Me.sendSizeColorOperationCompleted Is Nothing) Then
                Me.sendSizeColorOperationCompleted = AddressOf Me.OnsendSizeColorOperationCompleted
            End If
            Me.InvokeAsync("sendSizeColor", New Object() {login, password, sizeColor}, Me.sendSizeColorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendSizeColorCompleted when a handler is attached.
        ''' </summary>
        Private Sub OnsendSizeColorOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendSizeColorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendSizeColorCompleted(Me, New sendSizeColorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends only the credentials and returns a status object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getStatus(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> status
            ' The argument array holds just login and password.
            Dim results() As Object = Me.Invoke("getStatus", New Object() {login, password})
            Return CType(results(0),status)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getStatusAsync(ByVal login As Integer, ByVal password As String)
            Me.getStatusAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the status request. getStatusCompleted carries the status result.
        ''' </summary>
        Public Overloads Sub getStatusAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getStatusOperationCompleted Is Nothing) Then
                Me.getStatusOperationCompleted = AddressOf Me.OngetStatusOperationCompleted
            End If
            Me.InvokeAsync("getStatus", New Object() {login, password}, Me.getStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getStatusCompleted if subscribed.
        ''' </summary>
        Private Sub OngetStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.getStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getStatusCompleted(Me, New getStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only operation sent without login and password: its single argument is a webCompany
        ''' object, and it returns a createDeltasWebshopResponse. The parameter name webcompany
        ''' becomes the element name, so its casing matters for the request XML.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function createWebshop(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal webcompany As webCompany) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> createDeltasWebshopResponse
            ' A one-element argument array.
            Dim results() As Object = Me.Invoke("createWebshop", New Object() {webcompany})
            Return CType(results(0),createDeltasWebshopResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub createWebshopAsync(ByVal webcompany As webCompany)
            Me.createWebshopAsync(webcompany, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. createWebshopCompleted reports the response.
        ''' </summary>
        Public Overloads Sub createWebshopAsync(ByVal webcompany As webCompany, ByVal userState As Object)
            If (Me.createWebshopOperationCompleted Is Nothing) Then
                Me.createWebshopOperationCompleted = AddressOf Me.OncreateWebshopOperationCompleted
            End If
            Me.InvokeAsync("createWebshop", New Object() {webcompany}, Me.createWebshopOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises createWebshopCompleted when a handler exists.
        ''' </summary>
        Private Sub OncreateWebshopOperationCompleted(ByVal arg As Object)
            If (Not (Me.createWebshopCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent createWebshopCompleted(Me, New createWebshopCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call to the operation named removeArticle, with the same parameters and return
        ''' type as removeAricle. articleidSpecified set to False omits the article id from the
        ''' request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function removeArticle(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
            System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The name string must stay removeArticle to match this method.
            Dim results() As Object = Me.Invoke("removeArticle", New Object() {login, password, articleid, articleidSpecified})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeArticleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean)
            Me.removeArticleAsync(login, password, articleid, articleidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the request. Completion goes to removeArticleCompleted.
        ''' </summary>
        Public Overloads Sub removeArticleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal userState As Object)
            If (Me.removeArticleOperationCompleted Is Nothing) Then
                Me.removeArticleOperationCompleted = AddressOf Me.OnremoveArticleOperationCompleted
            End If
            Me.InvokeAsync("removeArticle", New Object() {login, password, articleid, articleidSpecified}, Me.removeArticleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeArticleCompleted when subscribed.
        ''' </summary>
        Private Sub OnremoveArticleOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeArticleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeArticleCompleted(Me, New removeArticleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends one manufacturer object and returns insertUpdateResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendManufacturer(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal manufacturer As manufacturer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in signature order.
            Dim results() As Object = Me.Invoke("sendManufacturer", New Object() {login, password, manufacturer})
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Shorthand overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub sendManufacturerAsync(ByVal login As Integer, ByVal password As String, ByVal manufacturer As manufacturer)
            Me.sendManufacturerAsync(login, password, manufacturer, Nothing)
        End Sub
        
        ''' <summary>
        ''' Queues the manufacturer request and returns.
        ''' </summary>
        Public Overloads Sub sendManufacturerAsync(ByVal login As Integer, ByVal password As String, ByVal manufacturer As manufacturer, ByVal userState As Object)
            If (Me.sendManufacturerOperationCompleted Is Nothing) Then
                Me.sendManufacturerOperationCompleted = AddressOf Me.OnsendManufacturerOperationCompleted
            End If
            Me.InvokeAsync("sendManufacturer", New Object() {login, password, manufacturer}, Me.sendManufacturerOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendManufacturerCompleted with the wrapped outcome if a handler is attached.
        ''' </summary>
        Private Sub OnsendManufacturerOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendManufacturerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendManufacturerCompleted(Me, New sendManufacturerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base CancelAsync. It cancels the pending async call that was started
        ''' with this same userState object, and that operation's completed event then reports
        ''' Cancelled. Calls started through the shorthand overloads carry Nothing as their state.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing or empty URL counts as not local, so the Uri constructor below never sees
            ' Nothing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A non-empty string that is not an absolute URI makes this constructor throw
            ' UriFormatException, which reaches the caller of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri.Port returns the scheme's default port when the URL names none, so a plain http
            ' URL is treated as port 80 and fails the test.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
