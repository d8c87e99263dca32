' Wraps a remote SOAP shop service in one client class. Each remote operation is offered three
' ways. A blocking function calls Invoke and casts the first result. Two ...Async overloads call
' InvokeAsync with a callback delegate that is created once and then cached in a field. A private
' completion handler turns the library's InvokeCompletedEventArgs into that operation's typed
' ...Completed event. Every operation except createWebshop sends a numeric login and a password
' string first. The constructor, the Url setter and the UseDefaultCredentials setter share one
' flag, which decides whether default Windows credentials are turned off again when the endpoint
' moves away from localhost.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.obsatia.webshop
    
    ''' <summary>
    ''' The binding attribute ties the class to the named SOAP binding and XML namespace that every
    ''' method's SoapDocumentMethod attribute repeats. DebuggerStepThrough makes the debugger step
    ''' over these bodies when stepping. The designer category "code" stops Visual Studio from
    ''' opening the class as a designable component. SoapHttpClientProtocol supplies Invoke,
    ''' InvokeAsync, CancelAsync, Url and the credential properties that every member below builds
    ''' on.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WebshopWSServiceSoapBinding", [Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class WebshopWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the delegate that InvokeAsync calls when a sendImageColor call finishes. It stays
        ''' Nothing until the first sendImageColorAsync call creates it, and that same delegate is
        ''' reused for every later call. Each ...OperationCompleted field below follows this lazy
        ''' pattern for its own operation and points at the matching On...OperationCompleted
        ''' handler.
        ''' </summary>
        Private sendImageColorOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendColorAsync, bound to OnsendColorOperationCompleted on first use.
        ''' </summary>
        Private sendColorOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendSizeAsync, created by that method the first time it runs.
        ''' </summary>
        Private sendSizeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for updatePackageInfoAsync, bound to
        ''' OnupdatePackageInfoOperationCompleted.
        ''' </summary>
        Private updatePackageInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getOrdersAsync; only that method assigns it.
        ''' </summary>
        Private getOrdersOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendImageAsync, bound to OnsendImageOperationCompleted on first use.
        ''' </summary>
        Private sendImageOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for updateOrderStatusAsync, created lazily and then reused.
        ''' </summary>
        Private updateOrderStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getCreditApplicantsAsync, bound to
        ''' OngetCreditApplicantsOperationCompleted.
        ''' </summary>
        Private getCreditApplicantsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getWelcomeMailTemplateAsync, created on that method's first call.
        ''' </summary>
        Private getWelcomeMailTemplateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getAllPaymentTypesAsync, bound to
        ''' OngetAllPaymentTypesOperationCompleted.
        ''' </summary>
        Private getAllPaymentTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for greetAsync, created lazily by that method.
        ''' </summary>
        Private greetOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendArticleAsync, bound to OnsendArticleOperationCompleted on first
        ''' use.
        ''' </summary>
        Private sendArticleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getReceiptURLAsync, created once and reused.
        ''' </summary>
        Private getReceiptURLOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for updateStockCountAsync, bound to
        ''' OnupdateStockCountOperationCompleted.
        ''' </summary>
        Private updateStockCountOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for removeAricleAsync. It is kept apart from
        ''' removeArticleOperationCompleted because the two names are separate remote operations.
        ''' </summary>
        Private removeAricleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendDiscountAsync, created on that method's first call.
        ''' </summary>
        Private sendDiscountOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for creditOrderAsync, bound to OncreditOrderOperationCompleted.
        ''' </summary>
        Private creditOrderOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendArticleGroupAsync, created lazily by that method.
        ''' </summary>
        Private sendArticleGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendProductLineAsync, bound to OnsendProductLineOperationCompleted.
        ''' </summary>
        Private sendProductLineOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getArticleURLAsync, created once and reused.
        ''' </summary>
        Private getArticleURLOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getOrderInfoURLAsync, bound to OngetOrderInfoURLOperationCompleted.
        ''' </summary>
        Private getOrderInfoURLOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendCustomerGroupAsync, created on that method's first call.
        ''' </summary>
        Private sendCustomerGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendCustomerInfoAsync, bound to
        ''' OnsendCustomerInfoOperationCompleted.
        ''' </summary>
        Private sendCustomerInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for changeOrderLineAsync, created lazily by that method.
        ''' </summary>
        Private changeOrderLineOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendSizeColorAsync, bound to OnsendSizeColorOperationCompleted.
        ''' </summary>
        Private sendSizeColorOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for getStatusAsync, created once and reused.
        ''' </summary>
        Private getStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for createWebshopAsync, bound to OncreateWebshopOperationCompleted.
        ''' </summary>
        Private createWebshopOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for removeArticleAsync. It is kept apart from the removeAricle callback
        ''' because each serves its own operation name.
        ''' </summary>
        Private removeArticleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for sendManufacturerAsync, created on that method's first call.
        ''' </summary>
        Private sendManufacturerOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials was chosen deliberately. The constructor leaves it
        ''' False only when it switched default credentials on itself for a localhost URL. Any
        ''' assignment through the UseDefaultCredentials property sets it True. The Url setter reads
        ''' it, so it undoes only the constructor's automatic choice and never a caller's.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Reads the endpoint from application settings and chooses credentials by where it points.
        ''' Example: a settings URL on localhost port 8080 passes IsLocalFileSystemWebService, so
        ''' default credentials are switched on and the flag is left False. A URL on another host,
        ''' or on localhost port 80, takes the Else branch. There the base class's credential
        ''' setting is marked as chosen and left as it is.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowing setter below, so its credential check
            ' also applies to this first assignment.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_obsatia_webshop_WebshopWSService
            ' Tests the URL just stored. The result decides both the credential default and
            ' whether the flag marks that default as automatic.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowing property, whose setter also sets the
                ' flag to True. The next line therefore has to follow this one, to mark the choice
                ' as automatic again.
                Me.UseDefaultCredentials = true
                ' Leaves the choice marked as automatic, so that a later move to a non-local Url
                ' can turn default credentials off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the current credential setting counts as chosen, so the
                ' Url setter will not change it later.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that a change of endpoint can also undo the automatic default
        ''' credentials. Because this is Shadows and not Overrides, code that holds the object as
        ''' SoapHttpClientProtocol sets the base property directly and skips this check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the old URL was local, the constructor (not a
                ' caller) turned credentials on, and the new URL is not local. Example: moving
                ' from localhost port 8080 to a remote host turns default credentials off. Moving
                ' from localhost 8080 to localhost 9090 keeps them. After any explicit
                ' UseDefaultCredentials assignment nothing changes here.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the flag stays False. Going through
                    ' Me.UseDefaultCredentials would mark this automatic change as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored only after the test above, because the test has to read the old URL from
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that every assignment made through this class marks the
        ''' credential choice as explicit, which stops the Url setter from overriding it later.
        ''' Assignments made through a base-class reference bypass this setter and leave the flag
        ''' unchanged.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' The flag is set even when the value equals the current setting, so assigning
                ' True again after the constructor still fixes the choice against later Url
                ' changes.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised by OnsendImageColorOperationCompleted when a sendImageColorAsync call finishes,
        ''' fails or is cancelled. Visual Basic keeps each event's handlers in a hidden field named
        ''' after the event with an Event suffix, such as sendImageColorCompletedEvent. The
        ''' completion handlers test that field, so nothing is raised when no handler is attached.
        ''' </summary>
        Public Event sendImageColorCompleted As sendImageColorCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendColorAsync call, carrying the error and cancelled flag
        ''' along with any result.
        ''' </summary>
        Public Event sendColorCompleted As sendColorCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendSizeAsync call, whether it succeeded, failed or was
        ''' cancelled.
        ''' </summary>
        Public Event sendSizeCompleted As sendSizeCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished updatePackageInfoAsync call, with the userState that started
        ''' it.
        ''' </summary>
        Public Event updatePackageInfoCompleted As updatePackageInfoCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getOrdersAsync call; handlers read the orders response from its
        ''' event args.
        ''' </summary>
        Public Event getOrdersCompleted As getOrdersCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendImageAsync call, carrying the error and cancelled flag from
        ''' the call.
        ''' </summary>
        Public Event sendImageCompleted As sendImageCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished updateOrderStatusAsync call, with the userState that started
        ''' it.
        ''' </summary>
        Public Event updateOrderStatusCompleted As updateOrderStatusCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getCreditApplicantsAsync call, whether it succeeded or not.
        ''' </summary>
        Public Event getCreditApplicantsCompleted As getCreditApplicantsCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getWelcomeMailTemplateAsync call, carrying the error and
        ''' cancelled flag.
        ''' </summary>
        Public Event getWelcomeMailTemplateCompleted As getWelcomeMailTemplateCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getAllPaymentTypesAsync call, with the userState that started
        ''' it.
        ''' </summary>
        Public Event getAllPaymentTypesCompleted As getAllPaymentTypesCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished greetAsync call, whether it succeeded, failed or was cancelled.
        ''' </summary>
        Public Event greetCompleted As greetCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendArticleAsync call, carrying the error and cancelled flag
        ''' with any result.
        ''' </summary>
        Public Event sendArticleCompleted As sendArticleCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getReceiptURLAsync call, with the userState that started it.
        ''' </summary>
        Public Event getReceiptURLCompleted As getReceiptURLCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished updateStockCountAsync call, whether it succeeded or not.
        ''' </summary>
        Public Event updateStockCountCompleted As updateStockCountCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished removeAricleAsync call; it is separate from
        ''' removeArticleCompleted.
        ''' </summary>
        Public Event removeAricleCompleted As removeAricleCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendDiscountAsync call, carrying the error and cancelled flag.
        ''' </summary>
        Public Event sendDiscountCompleted As sendDiscountCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished creditOrderAsync call, with the userState that started it.
        ''' </summary>
        Public Event creditOrderCompleted As creditOrderCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendArticleGroupAsync call, whether it succeeded, failed or was
        ''' cancelled.
        ''' </summary>
        Public Event sendArticleGroupCompleted As sendArticleGroupCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendProductLineAsync call, carrying the error and cancelled
        ''' flag.
        ''' </summary>
        Public Event sendProductLineCompleted As sendProductLineCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getArticleURLAsync call, with the userState that started it.
        ''' </summary>
        Public Event getArticleURLCompleted As getArticleURLCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getOrderInfoURLAsync call, whether it succeeded or not.
        ''' </summary>
        Public Event getOrderInfoURLCompleted As getOrderInfoURLCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendCustomerGroupAsync call, carrying the error and cancelled
        ''' flag.
        ''' </summary>
        Public Event sendCustomerGroupCompleted As sendCustomerGroupCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendCustomerInfoAsync call, with the userState that started it.
        ''' </summary>
        Public Event sendCustomerInfoCompleted As sendCustomerInfoCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished changeOrderLineAsync call, whether it succeeded, failed or was
        ''' cancelled.
        ''' </summary>
        Public Event changeOrderLineCompleted As changeOrderLineCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendSizeColorAsync call, carrying the error and cancelled flag.
        ''' </summary>
        Public Event sendSizeColorCompleted As sendSizeColorCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished getStatusAsync call, with the userState that started it.
        ''' </summary>
        Public Event getStatusCompleted As getStatusCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished createWebshopAsync call, whether it succeeded or not.
        ''' </summary>
        Public Event createWebshopCompleted As createWebshopCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished removeArticleAsync call; it is separate from
        ''' removeAricleCompleted.
        ''' </summary>
        Public Event removeArticleCompleted As removeArticleCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished sendManufacturerAsync call, carrying the error and cancelled
        ''' flag.
        ''' </summary>
        Public Event sendManufacturerCompleted As sendManufacturerCompletedEventHandler
        
        ''' <summary>
        ''' Sends image bytes tied to an article, a colour and an image id, and blocks until the
        ''' service replies. The three ...Specified parameters are XmlIgnore, so they are never sent
        ''' as elements. Each one tells the serializer whether to write its id, so passing False for
        ''' coloridSpecified leaves colorid out even if it holds a value. The image is
        ''' base64-encoded, which grows it by a third: 30,000 bytes become 40,000 characters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendImageColor(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> ByVal image As Byte(), <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal colorid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal coloridSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal imageid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal imageidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Invoke finds the operation by this name and serializes the array in the order of the
            ' method's parameters. It throws on a SOAP fault or a transport failure, so callers of
            ' the blocking form need their own exception handling.
            Dim results() As Object = Me.Invoke("sendImageColor", New Object() {login, password, image, articleid, articleidSpecified, colorid, coloridSpecified, imageid, imageidSpecified})
            ' Element 0 of the result array is the deserialized "return" element, cast to the
            ' declared response type.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Overload without userState. The result arrives only through sendImageColorCompleted, so
        ''' a handler must be attached before the call completes or the reply is dropped.
        ''' </summary>
        Public Overloads Sub sendImageColorAsync(ByVal login As Integer, ByVal password As String, ByVal image As Byte(), ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal colorid As Integer, ByVal coloridSpecified As Boolean, ByVal imageid As Integer, ByVal imageidSpecified As Boolean)
            Me.sendImageColorAsync(login, password, image, articleid, articleidSpecified, colorid, coloridSpecified, imageid, imageidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the request and returns at once. userState travels to InvokeAsync and comes back
        ''' in the event args, and it is the token CancelAsync uses to pick this call out from
        ''' others.
        ''' </summary>
        Public Overloads Sub sendImageColorAsync(ByVal login As Integer, ByVal password As String, ByVal image As Byte(), ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal colorid As Integer, ByVal coloridSpecified As Boolean, ByVal imageid As Integer, ByVal imageidSpecified As Boolean, ByVal userState As Object)
            ' The delegate is built only once, so repeated calls do not allocate a new callback.
            If (Me.sendImageColorOperationCompleted Is Nothing) Then
                Me.sendImageColorOperationCompleted = AddressOf Me.OnsendImageColorOperationCompleted
            End If
            ' Uses the same argument order as the blocking method, so both forms send identical
            ' requests.
            Me.InvokeAsync("sendImageColor", New Object() {login, password, image, articleid, articleidSpecified, colorid, coloridSpecified, imageid, imageidSpecified}, Me.sendImageColorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs through the synchronization context captured when the call began. A call started on
        ''' the Windows Forms UI thread therefore reports back on that thread, and handlers may
        ''' touch controls.
        ''' </summary>
        Private Sub OnsendImageColorOperationCompleted(ByVal arg As Object)
            ' Checks the hidden handler field, so a completion with no subscribers is silently
            ' ignored.
            If (Not (Me.sendImageColorCompletedEvent) Is Nothing) Then
                ' The cast holds because InvokeAsync hands its own completion arguments to this
                ' callback.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes results, error, cancelled flag and user state unchanged into this
                ' operation's own event args type.
                RaiseEvent sendImageColorCompleted(Me, New sendImageColorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one colour object and waits for the reply. There are no Specified flags here: the
        ''' whole colour object becomes one unqualified child of the wrapper element, and how its
        ''' contents are written depends on the color type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendColor(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal color As color) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Argument order must match the parameter list: login, password, colour.
            Dim results() As Object = Me.Invoke("sendColor", New Object() {login, password, color})
            ' Casts the first result to the shared insert/update response type that most send
            ' operations return.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form: passes Nothing as userState, so the caller has no distinct token to hand to
        ''' CancelAsync later.
        ''' </summary>
        Public Overloads Sub sendColorAsync(ByVal login As Integer, ByVal password As String, ByVal color As color)
            Me.sendColorAsync(login, password, color, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback on first use, then starts the colour request without blocking.
        ''' </summary>
        Public Overloads Sub sendColorAsync(ByVal login As Integer, ByVal password As String, ByVal color As color, ByVal userState As Object)
            If (Me.sendColorOperationCompleted Is Nothing) Then
                Me.sendColorOperationCompleted = AddressOf Me.OnsendColorOperationCompleted
            End If
            ' The operation name here must equal the one in sendColor, or the two forms would
            ' address different remote operations.
            Me.InvokeAsync("sendColor", New Object() {login, password, color}, Me.sendColorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendColorCompleted on the caller's captured context, and only when a handler is
        ''' attached.
        ''' </summary>
        Private Sub OnsendColorOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendColorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the base completion arguments into sendColorCompletedEventArgs unchanged.
                RaiseEvent sendColorCompleted(Me, New sendColorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one size object and blocks until the service answers with an insert/update
        ''' response. A SOAP fault surfaces as an exception from Invoke, not as a value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendSize(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal size As size) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Parameters are wrapped in a sendSize element, one unqualified child per argument in
            ' this order.
            Dim results() As Object = Me.Invoke("sendSize", New Object() {login, password, size})
            ' The first and only result element is the response object.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; results reach only sendSizeCompleted handlers.
        ''' </summary>
        Public Overloads Sub sendSizeAsync(ByVal login As Integer, ByVal password As String, ByVal size As size)
            Me.sendSizeAsync(login, password, size, Nothing)
        End Sub
        
        ''' <summary>
        ''' Reuses one cached callback for all sendSize calls. Concurrent calls are told apart only
        ''' by their userState.
        ''' </summary>
        Public Overloads Sub sendSizeAsync(ByVal login As Integer, ByVal password As String, ByVal size As size, ByVal userState As Object)
            If (Me.sendSizeOperationCompleted Is Nothing) Then
                Me.sendSizeOperationCompleted = AddressOf Me.OnsendSizeOperationCompleted
            End If
            ' Same argument order as the blocking sendSize, so both produce the same request.
            Me.InvokeAsync("sendSize", New Object() {login, password, size}, Me.sendSizeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to sendSizeCompleted handlers on the captured context, and does
        ''' nothing when there are none.
        ''' </summary>
        Private Sub OnsendSizeOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendSizeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancelled flag and state are passed through unchanged.
                RaiseEvent sendSizeCompleted(Me, New sendSizeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends shipping details for one shipment: package number, carrier name, tracking URL and
        ''' a message. It blocks until the reply arrives. sentid is written only when
        ''' sentidSpecified is True. With False the request carries no sentid element, whatever
        ''' value sentid holds.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function updatePackageInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal packageNo As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal transporterName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal packtrackURL As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal message As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal sentid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal sentidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Eight values in parameter order; sentidSpecified sits in the array but is not
            ' serialized as an element.
            Dim results() As Object = Me.Invoke("updatePackageInfo", New Object() {login, password, packageNo, transporterName, packtrackURL, message, sentid, sentidSpecified})
            ' Returns the insert/update response that the service sends back for the update.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome is seen only through
        ''' updatePackageInfoCompleted.
        ''' </summary>
        Public Overloads Sub updatePackageInfoAsync(ByVal login As Integer, ByVal password As String, ByVal packageNo As String, ByVal transporterName As String, ByVal packtrackURL As String, ByVal message As String, ByVal sentid As Integer, ByVal sentidSpecified As Boolean)
            Me.updatePackageInfoAsync(login, password, packageNo, transporterName, packtrackURL, message, sentid, sentidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback on first use, then sends the shipping update without waiting.
        ''' </summary>
        Public Overloads Sub updatePackageInfoAsync(ByVal login As Integer, ByVal password As String, ByVal packageNo As String, ByVal transporterName As String, ByVal packtrackURL As String, ByVal message As String, ByVal sentid As Integer, ByVal sentidSpecified As Boolean, ByVal userState As Object)
            If (Me.updatePackageInfoOperationCompleted Is Nothing) Then
                Me.updatePackageInfoOperationCompleted = AddressOf Me.OnupdatePackageInfoOperationCompleted
            End If
            ' Keeps sentid and sentidSpecified adjacent, as in the blocking call, so the flag
            ' still governs the id.
            Me.InvokeAsync("updatePackageInfo", New Object() {login, password, packageNo, transporterName, packtrackURL, message, sentid, sentidSpecified}, Me.updatePackageInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises updatePackageInfoCompleted when handlers exist, through the context captured at
        ''' call start.
        ''' </summary>
        Private Sub OnupdatePackageInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.updatePackageInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Event args receive the raw results and error unchanged.
                RaiseEvent updatePackageInfoCompleted(Me, New updatePackageInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Fetches orders and blocks until the service returns them. Besides the login and password
        ''' it sends a computerName string, so the caller decides which machine name identifies the
        ''' request. The result is the orders-return type, not the insert/update response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getOrders(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal computerName As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> webOrdersReturn
            ' Three arguments in order: login, password, computerName.
            Dim results() As Object = Me.Invoke("getOrders", New Object() {login, password, computerName})
            ' Casts the first result to the orders-return type that this operation declares.
            Return CType(results(0),webOrdersReturn)
        End Function
        
        ''' <summary>
        ''' Short form without userState; orders arrive only through getOrdersCompleted.
        ''' </summary>
        Public Overloads Sub getOrdersAsync(ByVal login As Integer, ByVal password As String, ByVal computerName As String)
            Me.getOrdersAsync(login, password, computerName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the order fetch in the background, with the lazily cached callback and the
        ''' caller's userState.
        ''' </summary>
        Public Overloads Sub getOrdersAsync(ByVal login As Integer, ByVal password As String, ByVal computerName As String, ByVal userState As Object)
            If (Me.getOrdersOperationCompleted Is Nothing) Then
                Me.getOrdersOperationCompleted = AddressOf Me.OngetOrdersOperationCompleted
            End If
            ' The argument order matches getOrders, so both forms send the same request.
            Me.InvokeAsync("getOrders", New Object() {login, password, computerName}, Me.getOrdersOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getOrdersCompleted on the captured context. With no handler attached, the fetched
        ''' orders are discarded.
        ''' </summary>
        Private Sub OngetOrdersOperationCompleted(ByVal arg As Object)
            If (Not (Me.getOrdersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The orders response stays inside the results array handed to the event args.
                RaiseEvent getOrdersCompleted(Me, New getOrdersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one image for an article and blocks for the reply. The bytes are base64-encoded,
        ''' so a 3 MB picture becomes about 4 MB of XML text plus the envelope. articleid is written
        ''' only when articleidSpecified is True.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendImage(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> ByVal image As Byte(), <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Five values in parameter order; articleidSpecified is not sent as an element.
            Dim results() As Object = Me.Invoke("sendImage", New Object() {login, password, image, articleid, articleidSpecified})
            ' Returns the insert/update response for the uploaded image.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the upload result is visible only through
        ''' sendImageCompleted.
        ''' </summary>
        Public Overloads Sub sendImageAsync(ByVal login As Integer, ByVal password As String, ByVal image As Byte(), ByVal articleid As Integer, ByVal articleidSpecified As Boolean)
            Me.sendImageAsync(login, password, image, articleid, articleidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the image upload without blocking, using the callback cached on the first call.
        ''' </summary>
        Public Overloads Sub sendImageAsync(ByVal login As Integer, ByVal password As String, ByVal image As Byte(), ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal userState As Object)
            If (Me.sendImageOperationCompleted Is Nothing) Then
                Me.sendImageOperationCompleted = AddressOf Me.OnsendImageOperationCompleted
            End If
            ' Passes the same five values as the blocking sendImage, in the same order.
            Me.InvokeAsync("sendImage", New Object() {login, password, image, articleid, articleidSpecified}, Me.sendImageOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to sendImageCompleted handlers, and only if any are attached.
        ''' </summary>
        Private Sub OnsendImageOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendImageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results and error in sendImageCompletedEventArgs.
                RaiseEvent sendImageCompleted(Me, New sendImageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one updateOrder object and blocks until the service returns an
        ''' updateOrderResponse, which differs from the insert/update response most send calls use.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function updateOrderStatus(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal updateOrder As updateOrder) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> updateOrderResponse
            ' The updateOrder object becomes a single unqualified child of the wrapper element.
            Dim results() As Object = Me.Invoke("updateOrderStatus", New Object() {login, password, updateOrder})
            ' Casts the first result to updateOrderResponse.
            Return CType(results(0),updateOrderResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the result arrives through updateOrderStatusCompleted.
        ''' </summary>
        Public Overloads Sub updateOrderStatusAsync(ByVal login As Integer, ByVal password As String, ByVal updateOrder As updateOrder)
            Me.updateOrderStatusAsync(login, password, updateOrder, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback once, then sends the status update in the background.
        ''' </summary>
        Public Overloads Sub updateOrderStatusAsync(ByVal login As Integer, ByVal password As String, ByVal updateOrder As updateOrder, ByVal userState As Object)
            If (Me.updateOrderStatusOperationCompleted Is Nothing) Then
                Me.updateOrderStatusOperationCompleted = AddressOf Me.OnupdateOrderStatusOperationCompleted
            End If
            ' The argument order matches updateOrderStatus.
            Me.InvokeAsync("updateOrderStatus", New Object() {login, password, updateOrder}, Me.updateOrderStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises updateOrderStatusCompleted on the context captured at call start, and only when
        ''' handlers are attached.
        ''' </summary>
        Private Sub OnupdateOrderStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateOrderStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancelled flag and state pass through unchanged.
                RaiseEvent updateOrderStatusCompleted(Me, New updateOrderStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Requests the credit applicants with only the login and password, and blocks for the
        ''' reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getCreditApplicants(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> creditApplicantsReturn
            ' Only the two credential values are sent.
            Dim results() As Object = Me.Invoke("getCreditApplicants", New Object() {login, password})
            ' Casts the first result to the credit-applicants return type.
            Return CType(results(0),creditApplicantsReturn)
        End Function
        
        ''' <summary>
        ''' Short form without userState; results arrive through getCreditApplicantsCompleted.
        ''' </summary>
        Public Overloads Sub getCreditApplicantsAsync(ByVal login As Integer, ByVal password As String)
            Me.getCreditApplicantsAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the request in the background, with the callback created on first use.
        ''' </summary>
        Public Overloads Sub getCreditApplicantsAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getCreditApplicantsOperationCompleted Is Nothing) Then
                Me.getCreditApplicantsOperationCompleted = AddressOf Me.OngetCreditApplicantsOperationCompleted
            End If
            ' The argument order matches the blocking getCreditApplicants.
            Me.InvokeAsync("getCreditApplicants", New Object() {login, password}, Me.getCreditApplicantsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to getCreditApplicantsCompleted, doing nothing when no handler is
        ''' attached.
        ''' </summary>
        Private Sub OngetCreditApplicantsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getCreditApplicantsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base arguments in getCreditApplicantsCompletedEventArgs.
                RaiseEvent getCreditApplicantsCompleted(Me, New getCreditApplicantsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Fetches the welcome mail template using only the credentials, and blocks until a
        ''' mailTemplate object comes back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getWelcomeMailTemplate(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> mailTemplate
            ' The request carries the login and password only.
            Dim results() As Object = Me.Invoke("getWelcomeMailTemplate", New Object() {login, password})
            ' Casts the first result to mailTemplate.
            Return CType(results(0),mailTemplate)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the template arrives through
        ''' getWelcomeMailTemplateCompleted.
        ''' </summary>
        Public Overloads Sub getWelcomeMailTemplateAsync(ByVal login As Integer, ByVal password As String)
            Me.getWelcomeMailTemplateAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback once, then requests the template without waiting.
        ''' </summary>
        Public Overloads Sub getWelcomeMailTemplateAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getWelcomeMailTemplateOperationCompleted Is Nothing) Then
                Me.getWelcomeMailTemplateOperationCompleted = AddressOf Me.OngetWelcomeMailTemplateOperationCompleted
            End If
            ' Same two arguments, in the same order as the blocking call.
            Me.InvokeAsync("getWelcomeMailTemplate", New Object() {login, password}, Me.getWelcomeMailTemplateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getWelcomeMailTemplateCompleted on the captured context, and only when
        ''' subscribed.
        ''' </summary>
        Private Sub OngetWelcomeMailTemplateOperationCompleted(ByVal arg As Object)
            If (Not (Me.getWelcomeMailTemplateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results and error are passed through unchanged.
                RaiseEvent getWelcomeMailTemplateCompleted(Me, New getWelcomeMailTemplateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Fetches all payment types using only the credentials, and blocks for the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getAllPaymentTypes(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> getPaymentTypesResponse
            ' The request carries the login and password only.
            Dim results() As Object = Me.Invoke("getAllPaymentTypes", New Object() {login, password})
            ' Casts the first result to the payment-types response type.
            Return CType(results(0),getPaymentTypesResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; payment types arrive through getAllPaymentTypesCompleted.
        ''' </summary>
        Public Overloads Sub getAllPaymentTypesAsync(ByVal login As Integer, ByVal password As String)
            Me.getAllPaymentTypesAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the request in the background, reusing the callback cached on the first call.
        ''' </summary>
        Public Overloads Sub getAllPaymentTypesAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getAllPaymentTypesOperationCompleted Is Nothing) Then
                Me.getAllPaymentTypesOperationCompleted = AddressOf Me.OngetAllPaymentTypesOperationCompleted
            End If
            ' The argument order matches getAllPaymentTypes.
            Me.InvokeAsync("getAllPaymentTypes", New Object() {login, password}, Me.getAllPaymentTypesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to getAllPaymentTypesCompleted handlers, if any are attached.
        ''' </summary>
        Private Sub OngetAllPaymentTypesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAllPaymentTypesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results and error in getAllPaymentTypesCompletedEventArgs.
                RaiseEvent getAllPaymentTypesCompleted(Me, New getAllPaymentTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the credentials plus an echoString and blocks until a plain String comes back. It
        ''' is one of the few operations that return a String rather than a structured response
        ''' object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function greet(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal echoString As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Three arguments in order: login, password, echoString.
            Dim results() As Object = Me.Invoke("greet", New Object() {login, password, echoString})
            ' The "return" element is deserialized as a String and cast directly.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the reply string arrives through greetCompleted.
        ''' </summary>
        Public Overloads Sub greetAsync(ByVal login As Integer, ByVal password As String, ByVal echoString As String)
            Me.greetAsync(login, password, echoString, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback on first use, then sends the greet request without blocking.
        ''' </summary>
        Public Overloads Sub greetAsync(ByVal login As Integer, ByVal password As String, ByVal echoString As String, ByVal userState As Object)
            If (Me.greetOperationCompleted Is Nothing) Then
                Me.greetOperationCompleted = AddressOf Me.OngreetOperationCompleted
            End If
            ' The argument order matches the blocking greet.
            Me.InvokeAsync("greet", New Object() {login, password, echoString}, Me.greetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises greetCompleted on the captured context, and does nothing when no handler is
        ''' attached.
        ''' </summary>
        Private Sub OngreetOperationCompleted(ByVal arg As Object)
            If (Not (Me.greetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancelled flag and state pass through unchanged.
                RaiseEvent greetCompleted(Me, New greetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one article object and blocks until the insert/update response returns. A failure
        ''' on the service side surfaces as an exception from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendArticle(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal article As article) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The article becomes one unqualified child element after the two credential elements.
            Dim results() As Object = Me.Invoke("sendArticle", New Object() {login, password, article})
            ' Returns the insert/update response for the article.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives only through sendArticleCompleted.
        ''' </summary>
        Public Overloads Sub sendArticleAsync(ByVal login As Integer, ByVal password As String, ByVal article As article)
            Me.sendArticleAsync(login, password, article, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the article upload in the background, with the lazily cached callback.
        ''' </summary>
        Public Overloads Sub sendArticleAsync(ByVal login As Integer, ByVal password As String, ByVal article As article, ByVal userState As Object)
            If (Me.sendArticleOperationCompleted Is Nothing) Then
                Me.sendArticleOperationCompleted = AddressOf Me.OnsendArticleOperationCompleted
            End If
            ' Same operation name and argument order as sendArticle.
            Me.InvokeAsync("sendArticle", New Object() {login, password, article}, Me.sendArticleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to sendArticleCompleted handlers on the captured context.
        ''' </summary>
        Private Sub OnsendArticleOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendArticleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base arguments in sendArticleCompletedEventArgs.
                RaiseEvent sendArticleCompleted(Me, New sendArticleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Asks for a receipt URL for one order and blocks until a String comes back. orderid here
        ''' is a plain Integer with no Specified flag, so it is always written, including the value
        ''' 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getReceiptURL(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderid As Integer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Three arguments in order: login, password, orderid.
            Dim results() As Object = Me.Invoke("getReceiptURL", New Object() {login, password, orderid})
            ' The returned URL arrives as the String "return" element.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the URL arrives through getReceiptURLCompleted.
        ''' </summary>
        Public Overloads Sub getReceiptURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer)
            Me.getReceiptURLAsync(login, password, orderid, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback once, then requests the receipt URL without waiting.
        ''' </summary>
        Public Overloads Sub getReceiptURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer, ByVal userState As Object)
            If (Me.getReceiptURLOperationCompleted Is Nothing) Then
                Me.getReceiptURLOperationCompleted = AddressOf Me.OngetReceiptURLOperationCompleted
            End If
            ' The argument order matches the blocking getReceiptURL.
            Me.InvokeAsync("getReceiptURL", New Object() {login, password, orderid}, Me.getReceiptURLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getReceiptURLCompleted when handlers exist, through the context captured at call
        ''' start.
        ''' </summary>
        Private Sub OngetReceiptURLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getReceiptURLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The URL stays in the results array passed to the event args.
                RaiseEvent getReceiptURLCompleted(Me, New getReceiptURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one updateStock object and blocks for the insert/update response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function updateStockCount(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal updateStock As updateStock) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The updateStock object is serialized as a single child after the credentials.
            Dim results() As Object = Me.Invoke("updateStockCount", New Object() {login, password, updateStock})
            ' Casts the first result to the insert/update response.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through updateStockCountCompleted.
        ''' </summary>
        Public Overloads Sub updateStockCountAsync(ByVal login As Integer, ByVal password As String, ByVal updateStock As updateStock)
            Me.updateStockCountAsync(login, password, updateStock, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the stock update in the background, using the callback cached on the first call.
        ''' </summary>
        Public Overloads Sub updateStockCountAsync(ByVal login As Integer, ByVal password As String, ByVal updateStock As updateStock, ByVal userState As Object)
            If (Me.updateStockCountOperationCompleted Is Nothing) Then
                Me.updateStockCountOperationCompleted = AddressOf Me.OnupdateStockCountOperationCompleted
            End If
            ' Same argument order as the blocking updateStockCount.
            Me.InvokeAsync("updateStockCount", New Object() {login, password, updateStock}, Me.updateStockCountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to updateStockCountCompleted handlers, and only if any are attached.
        ''' </summary>
        Private Sub OnupdateStockCountOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateStockCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results and error are passed through unchanged.
                RaiseEvent updateStockCountCompleted(Me, New updateStockCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Calls the remote operation named removeAricle, which is distinct from removeArticle
        ''' further down; each name reaches its own remote operation. articleid is written only when
        ''' articleidSpecified is True.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function removeAricle(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The operation name string must stay exactly as written, because Invoke addresses the
            ' service by it.
            Dim results() As Object = Me.Invoke("removeAricle", New Object() {login, password, articleid, articleidSpecified})
            ' Returns the insert/update response for the removal.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives only through removeAricleCompleted.
        ''' </summary>
        Public Overloads Sub removeAricleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean)
            Me.removeAricleAsync(login, password, articleid, articleidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches its own callback, separate from removeArticle's, then starts the call without
        ''' blocking.
        ''' </summary>
        Public Overloads Sub removeAricleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal userState As Object)
            If (Me.removeAricleOperationCompleted Is Nothing) Then
                Me.removeAricleOperationCompleted = AddressOf Me.OnremoveAricleOperationCompleted
            End If
            ' Four values in order, with articleidSpecified right after articleid.
            Me.InvokeAsync("removeAricle", New Object() {login, password, articleid, articleidSpecified}, Me.removeAricleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeAricleCompleted on the captured context, and only when subscribed.
        ''' </summary>
        Private Sub OnremoveAricleOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeAricleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base arguments in removeAricleCompletedEventArgs.
                RaiseEvent removeAricleCompleted(Me, New removeAricleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one discount object and blocks until the insert/update response returns.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendDiscount(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal discount As discount) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The discount object becomes one unqualified child element after the credentials.
            Dim results() As Object = Me.Invoke("sendDiscount", New Object() {login, password, discount})
            ' Casts the first result to the insert/update response.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through sendDiscountCompleted.
        ''' </summary>
        Public Overloads Sub sendDiscountAsync(ByVal login As Integer, ByVal password As String, ByVal discount As discount)
            Me.sendDiscountAsync(login, password, discount, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the discount upload in the background, with the callback created on first use.
        ''' </summary>
        Public Overloads Sub sendDiscountAsync(ByVal login As Integer, ByVal password As String, ByVal discount As discount, ByVal userState As Object)
            If (Me.sendDiscountOperationCompleted Is Nothing) Then
                Me.sendDiscountOperationCompleted = AddressOf Me.OnsendDiscountOperationCompleted
            End If
            ' The argument order matches sendDiscount.
            Me.InvokeAsync("sendDiscount", New Object() {login, password, discount}, Me.sendDiscountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to sendDiscountCompleted handlers on the captured context.
        ''' </summary>
        Private Sub OnsendDiscountOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendDiscountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancelled flag and state pass through unchanged.
                RaiseEvent sendDiscountCompleted(Me, New sendDiscountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Issues a credit against one order and blocks for an updateOrderResponse. orderId and
        ''' amount are written only when their Specified flags are True. The orderLine array is
        ''' written as repeated orderLine elements with no wrapper, so an array of two entries
        ''' produces two sibling orderLine elements, and an empty array produces none.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function creditOrder(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderId As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal orderIdSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute("orderLine", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderLine() As orderLineUpdate, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal amount As Decimal, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal amountSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal reason As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> updateOrderResponse
            ' Eight values in parameter order. Each Specified flag must sit right after its value,
            ' matching the signature.
            Dim results() As Object = Me.Invoke("creditOrder", New Object() {login, password, orderId, orderIdSpecified, orderLine, amount, amountSpecified, reason})
            ' Casts the first result to updateOrderResponse, as updateOrderStatus does.
            Return CType(results(0),updateOrderResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the credit result arrives only through
        ''' creditOrderCompleted.
        ''' </summary>
        Public Overloads Sub creditOrderAsync(ByVal login As Integer, ByVal password As String, ByVal orderId As Integer, ByVal orderIdSpecified As Boolean, ByVal orderLine() As orderLineUpdate, ByVal amount As Decimal, ByVal amountSpecified As Boolean, ByVal reason As String)
            Me.creditOrderAsync(login, password, orderId, orderIdSpecified, orderLine, amount, amountSpecified, reason, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback on first use, then sends the credit request without waiting.
        ''' </summary>
        Public Overloads Sub creditOrderAsync(ByVal login As Integer, ByVal password As String, ByVal orderId As Integer, ByVal orderIdSpecified As Boolean, ByVal orderLine() As orderLineUpdate, ByVal amount As Decimal, ByVal amountSpecified As Boolean, ByVal reason As String, ByVal userState As Object)
            If (Me.creditOrderOperationCompleted Is Nothing) Then
                Me.creditOrderOperationCompleted = AddressOf Me.OncreditOrderOperationCompleted
            End If
            ' Same eight values, in the same order as the blocking creditOrder.
            Me.InvokeAsync("creditOrder", New Object() {login, password, orderId, orderIdSpecified, orderLine, amount, amountSpecified, reason}, Me.creditOrderOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises creditOrderCompleted on the context captured at call start, and only when
        ''' handlers are attached.
        ''' </summary>
        Private Sub OncreditOrderOperationCompleted(ByVal arg As Object)
            If (Not (Me.creditOrderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results and error in creditOrderCompletedEventArgs.
                RaiseEvent creditOrderCompleted(Me, New creditOrderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one articleGroup object and blocks for the insert/update response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendArticleGroup(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleGroup As articleGroup) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The group object is serialized as a single child element after the credentials.
            Dim results() As Object = Me.Invoke("sendArticleGroup", New Object() {login, password, articleGroup})
            ' Returns the insert/update response for the group.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through sendArticleGroupCompleted.
        ''' </summary>
        Public Overloads Sub sendArticleGroupAsync(ByVal login As Integer, ByVal password As String, ByVal articleGroup As articleGroup)
            Me.sendArticleGroupAsync(login, password, articleGroup, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the group upload in the background, reusing the callback cached on the first
        ''' call.
        ''' </summary>
        Public Overloads Sub sendArticleGroupAsync(ByVal login As Integer, ByVal password As String, ByVal articleGroup As articleGroup, ByVal userState As Object)
            If (Me.sendArticleGroupOperationCompleted Is Nothing) Then
                Me.sendArticleGroupOperationCompleted = AddressOf Me.OnsendArticleGroupOperationCompleted
            End If
            ' The argument order matches the blocking sendArticleGroup.
            Me.InvokeAsync("sendArticleGroup", New Object() {login, password, articleGroup}, Me.sendArticleGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to sendArticleGroupCompleted handlers, if any are attached.
        ''' </summary>
        Private Sub OnsendArticleGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendArticleGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results and error pass through unchanged.
                RaiseEvent sendArticleGroupCompleted(Me, New sendArticleGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one productLine object and blocks for the insert/update response. The parameter is
        ''' named size, and that name becomes the element name in the request, so renaming it would
        ''' change what is sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendProductLine(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal size As productLine) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in order: login, password, the productLine value.
            Dim results() As Object = Me.Invoke("sendProductLine", New Object() {login, password, size})
            ' Casts the first result to the insert/update response.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through sendProductLineCompleted.
        ''' </summary>
        Public Overloads Sub sendProductLineAsync(ByVal login As Integer, ByVal password As String, ByVal size As productLine)
            Me.sendProductLineAsync(login, password, size, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback once, then sends the product line without blocking.
        ''' </summary>
        Public Overloads Sub sendProductLineAsync(ByVal login As Integer, ByVal password As String, ByVal size As productLine, ByVal userState As Object)
            If (Me.sendProductLineOperationCompleted Is Nothing) Then
                Me.sendProductLineOperationCompleted = AddressOf Me.OnsendProductLineOperationCompleted
            End If
            ' Same argument order as sendProductLine.
            Me.InvokeAsync("sendProductLine", New Object() {login, password, size}, Me.sendProductLineOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendProductLineCompleted on the captured context, and only when subscribed.
        ''' </summary>
        Private Sub OnsendProductLineOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendProductLineCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base arguments in sendProductLineCompletedEventArgs.
                RaiseEvent sendProductLineCompleted(Me, New sendProductLineCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Asks for an article URL for one pckid and blocks until a String returns. pckid has no
        ''' Specified flag, so it is always written.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getArticleURL(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal pckid As Integer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Three arguments in order: login, password, pckid.
            Dim results() As Object = Me.Invoke("getArticleURL", New Object() {login, password, pckid})
            ' The URL comes back as the String "return" element.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the URL arrives through getArticleURLCompleted.
        ''' </summary>
        Public Overloads Sub getArticleURLAsync(ByVal login As Integer, ByVal password As String, ByVal pckid As Integer)
            Me.getArticleURLAsync(login, password, pckid, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the URL request in the background, with the callback created on first use.
        ''' </summary>
        Public Overloads Sub getArticleURLAsync(ByVal login As Integer, ByVal password As String, ByVal pckid As Integer, ByVal userState As Object)
            If (Me.getArticleURLOperationCompleted Is Nothing) Then
                Me.getArticleURLOperationCompleted = AddressOf Me.OngetArticleURLOperationCompleted
            End If
            ' The argument order matches getArticleURL.
            Me.InvokeAsync("getArticleURL", New Object() {login, password, pckid}, Me.getArticleURLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to getArticleURLCompleted handlers on the captured context.
        ''' </summary>
        Private Sub OngetArticleURLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getArticleURLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancelled flag and state pass through unchanged.
                RaiseEvent getArticleURLCompleted(Me, New getArticleURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Asks for an order information URL for one orderid and blocks for the String reply. It
        ''' takes the same parameters as getReceiptURL but calls a different operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getOrderInfoURL(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal orderid As Integer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' The operation name decides which URL the service returns; the arguments match
            ' getReceiptURL's.
            Dim results() As Object = Me.Invoke("getOrderInfoURL", New Object() {login, password, orderid})
            ' Casts the "return" element to String.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the URL arrives through getOrderInfoURLCompleted.
        ''' </summary>
        Public Overloads Sub getOrderInfoURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer)
            Me.getOrderInfoURLAsync(login, password, orderid, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback once, then requests the URL without waiting.
        ''' </summary>
        Public Overloads Sub getOrderInfoURLAsync(ByVal login As Integer, ByVal password As String, ByVal orderid As Integer, ByVal userState As Object)
            If (Me.getOrderInfoURLOperationCompleted Is Nothing) Then
                Me.getOrderInfoURLOperationCompleted = AddressOf Me.OngetOrderInfoURLOperationCompleted
            End If
            ' Same argument order as the blocking getOrderInfoURL.
            Me.InvokeAsync("getOrderInfoURL", New Object() {login, password, orderid}, Me.getOrderInfoURLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getOrderInfoURLCompleted when handlers exist, through the context captured at
        ''' call start.
        ''' </summary>
        Private Sub OngetOrderInfoURLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getOrderInfoURLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results and error in getOrderInfoURLCompletedEventArgs.
                RaiseEvent getOrderInfoURLCompleted(Me, New getOrderInfoURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one customerGroup object and blocks for the insert/update response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendCustomerGroup(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal customerGroup As customerGroup) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The customer group is serialized as a single child after the credentials.
            Dim results() As Object = Me.Invoke("sendCustomerGroup", New Object() {login, password, customerGroup})
            ' Returns the insert/update response for the group.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through sendCustomerGroupCompleted.
        ''' </summary>
        Public Overloads Sub sendCustomerGroupAsync(ByVal login As Integer, ByVal password As String, ByVal customerGroup As customerGroup)
            Me.sendCustomerGroupAsync(login, password, customerGroup, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the upload in the background, reusing the callback cached on the first call.
        ''' </summary>
        Public Overloads Sub sendCustomerGroupAsync(ByVal login As Integer, ByVal password As String, ByVal customerGroup As customerGroup, ByVal userState As Object)
            If (Me.sendCustomerGroupOperationCompleted Is Nothing) Then
                Me.sendCustomerGroupOperationCompleted = AddressOf Me.OnsendCustomerGroupOperationCompleted
            End If
            ' The argument order matches sendCustomerGroup.
            Me.InvokeAsync("sendCustomerGroup", New Object() {login, password, customerGroup}, Me.sendCustomerGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to sendCustomerGroupCompleted handlers, and only if any are
        ''' attached.
        ''' </summary>
        Private Sub OnsendCustomerGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendCustomerGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results and error pass through unchanged.
                RaiseEvent sendCustomerGroupCompleted(Me, New sendCustomerGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one customerInfo object and blocks until the insert/update response returns.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendCustomerInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal customerInfo As customerInfo) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The customer object becomes one unqualified child element after the credentials.
            Dim results() As Object = Me.Invoke("sendCustomerInfo", New Object() {login, password, customerInfo})
            ' Casts the first result to the insert/update response.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives only through
        ''' sendCustomerInfoCompleted.
        ''' </summary>
        Public Overloads Sub sendCustomerInfoAsync(ByVal login As Integer, ByVal password As String, ByVal customerInfo As customerInfo)
            Me.sendCustomerInfoAsync(login, password, customerInfo, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback on first use, then sends the customer data without waiting.
        ''' </summary>
        Public Overloads Sub sendCustomerInfoAsync(ByVal login As Integer, ByVal password As String, ByVal customerInfo As customerInfo, ByVal userState As Object)
            If (Me.sendCustomerInfoOperationCompleted Is Nothing) Then
                Me.sendCustomerInfoOperationCompleted = AddressOf Me.OnsendCustomerInfoOperationCompleted
            End If
            ' Same argument order as the blocking sendCustomerInfo.
            Me.InvokeAsync("sendCustomerInfo", New Object() {login, password, customerInfo}, Me.sendCustomerInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendCustomerInfoCompleted on the captured context, and only when subscribed.
        ''' </summary>
        Private Sub OnsendCustomerInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendCustomerInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base arguments in sendCustomerInfoCompletedEventArgs.
                RaiseEvent sendCustomerInfoCompleted(Me, New sendCustomerInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one changeLine object for an order line and blocks for the insert/update response.
        ''' Unlike updateOrderStatus and creditOrder, it returns the general insert/update type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function changeOrderLine(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal changeLine As changeLine) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The changeLine object is serialized as a single child after the credentials.
            Dim results() As Object = Me.Invoke("changeOrderLine", New Object() {login, password, changeLine})
            ' Casts the first result to the insert/update response.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through changeOrderLineCompleted.
        ''' </summary>
        Public Overloads Sub changeOrderLineAsync(ByVal login As Integer, ByVal password As String, ByVal changeLine As changeLine)
            Me.changeOrderLineAsync(login, password, changeLine, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the line change in the background, with the callback created on first use.
        ''' </summary>
        Public Overloads Sub changeOrderLineAsync(ByVal login As Integer, ByVal password As String, ByVal changeLine As changeLine, ByVal userState As Object)
            If (Me.changeOrderLineOperationCompleted Is Nothing) Then
                Me.changeOrderLineOperationCompleted = AddressOf Me.OnchangeOrderLineOperationCompleted
            End If
            ' The argument order matches changeOrderLine.
            Me.InvokeAsync("changeOrderLine", New Object() {login, password, changeLine}, Me.changeOrderLineOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to changeOrderLineCompleted handlers on the captured context.
        ''' </summary>
        Private Sub OnchangeOrderLineOperationCompleted(ByVal arg As Object)
            If (Not (Me.changeOrderLineCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancelled flag and state pass through unchanged.
                RaiseEvent changeOrderLineCompleted(Me, New changeOrderLineCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one sizeColor object and blocks for the insert/update response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendSizeColor(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal sizeColor As sizeColor) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Three arguments in order: login, password, the sizeColor value.
            Dim results() As Object = Me.Invoke("sendSizeColor", New Object() {login, password, sizeColor})
            ' Returns the insert/update response for the size and colour combination.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through sendSizeColorCompleted.
        ''' </summary>
        Public Overloads Sub sendSizeColorAsync(ByVal login As Integer, ByVal password As String, ByVal sizeColor As sizeColor)
            Me.sendSizeColorAsync(login, password, sizeColor, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback once, then sends the combination without blocking.
        ''' </summary>
        Public Overloads Sub sendSizeColorAsync(ByVal login As Integer, ByVal password As String, ByVal sizeColor As sizeColor, ByVal userState As Object)
            If (Me.sendSizeColorOperationCompleted Is Nothing) Then
                Me.sendSizeColorOperationCompleted = AddressOf Me.OnsendSizeColorOperationCompleted
            End If
            ' Same argument order as the blocking sendSizeColor.
            Me.InvokeAsync("sendSizeColor", New Object() {login, password, sizeColor}, Me.sendSizeColorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendSizeColorCompleted when handlers exist, through the context captured at call
        ''' start.
        ''' </summary>
        Private Sub OnsendSizeColorOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendSizeColorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results and error in sendSizeColorCompletedEventArgs.
                RaiseEvent sendSizeColorCompleted(Me, New sendSizeColorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Fetches a status object using only the credentials, and blocks until the reply is
        ''' deserialized.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getStatus(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> status
            ' The request carries the login and password only.
            Dim results() As Object = Me.Invoke("getStatus", New Object() {login, password})
            ' Casts the first result to status.
            Return CType(results(0),status)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the status arrives through getStatusCompleted.
        ''' </summary>
        Public Overloads Sub getStatusAsync(ByVal login As Integer, ByVal password As String)
            Me.getStatusAsync(login, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the status request in the background, reusing the callback cached on the first
        ''' call.
        ''' </summary>
        Public Overloads Sub getStatusAsync(ByVal login As Integer, ByVal password As String, ByVal userState As Object)
            If (Me.getStatusOperationCompleted Is Nothing) Then
                Me.getStatusOperationCompleted = AddressOf Me.OngetStatusOperationCompleted
            End If
            ' The argument order matches getStatus.
            Me.InvokeAsync("getStatus", New Object() {login, password}, Me.getStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to getStatusCompleted handlers, and only if any are attached.
        ''' </summary>
        Private Sub OngetStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.getStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results and error pass through unchanged.
                RaiseEvent getStatusCompleted(Me, New getStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Creates a shop from one webCompany object. It is the only operation here that sends no
        ''' login or password: the company object is the whole request. It blocks until the service
        ''' returns its own response type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function createWebshop(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal webcompany As webCompany) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> createDeltasWebshopResponse
            ' The single argument is the webCompany object, wrapped in a createWebshop element.
            Dim results() As Object = Me.Invoke("createWebshop", New Object() {webcompany})
            ' Casts the first result to the operation's dedicated response type.
            Return CType(results(0),createDeltasWebshopResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the result arrives through createWebshopCompleted.
        ''' </summary>
        Public Overloads Sub createWebshopAsync(ByVal webcompany As webCompany)
            Me.createWebshopAsync(webcompany, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback on first use, then sends the creation request without waiting.
        ''' </summary>
        Public Overloads Sub createWebshopAsync(ByVal webcompany As webCompany, ByVal userState As Object)
            If (Me.createWebshopOperationCompleted Is Nothing) Then
                Me.createWebshopOperationCompleted = AddressOf Me.OncreateWebshopOperationCompleted
            End If
            ' One-element argument array, matching the blocking createWebshop.
            Me.InvokeAsync("createWebshop", New Object() {webcompany}, Me.createWebshopOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises createWebshopCompleted on the captured context, and only when subscribed.
        ''' </summary>
        Private Sub OncreateWebshopOperationCompleted(ByVal arg As Object)
            If (Not (Me.createWebshopCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base arguments in createWebshopCompletedEventArgs.
                RaiseEvent createWebshopCompleted(Me, New createWebshopCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Calls the remote operation named removeArticle, a separate operation from removeAricle
        ''' above even though the parameters match. articleid is written only when
        ''' articleidSpecified is True; with False the request has no id element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function removeArticle(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal articleid As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal articleidSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' Four values in order, with the flag right after the id it governs.
            Dim results() As Object = Me.Invoke("removeArticle", New Object() {login, password, articleid, articleidSpecified})
            ' Returns the insert/update response for the removal.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives only through removeArticleCompleted.
        ''' </summary>
        Public Overloads Sub removeArticleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean)
            Me.removeArticleAsync(login, password, articleid, articleidSpecified, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the removal in the background, using its own cached callback rather than
        ''' removeAricle's.
        ''' </summary>
        Public Overloads Sub removeArticleAsync(ByVal login As Integer, ByVal password As String, ByVal articleid As Integer, ByVal articleidSpecified As Boolean, ByVal userState As Object)
            If (Me.removeArticleOperationCompleted Is Nothing) Then
                Me.removeArticleOperationCompleted = AddressOf Me.OnremoveArticleOperationCompleted
            End If
            ' Same operation name and argument order as the blocking removeArticle.
            Me.InvokeAsync("removeArticle", New Object() {login, password, articleid, articleidSpecified}, Me.removeArticleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion to removeArticleCompleted handlers on the captured context.
        ''' </summary>
        Private Sub OnremoveArticleOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeArticleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancelled flag and state pass through unchanged.
                RaiseEvent removeArticleCompleted(Me, New removeArticleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one manufacturer object and blocks until the insert/update response returns.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://webservice.webshop.obsatia.no/", ResponseNamespace:="http://webservice.webshop.obsatia.no/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendManufacturer(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal login As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal password As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal manufacturer As manufacturer) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> insertUpdateResponse
            ' The manufacturer is serialized as a single child after the credentials.
            Dim results() As Object = Me.Invoke("sendManufacturer", New Object() {login, password, manufacturer})
            ' Casts the first result to the insert/update response.
            Return CType(results(0),insertUpdateResponse)
        End Function
        
        ''' <summary>
        ''' Short form without userState; the outcome arrives through sendManufacturerCompleted.
        ''' </summary>
        Public Overloads Sub sendManufacturerAsync(ByVal login As Integer, ByVal password As String, ByVal manufacturer As manufacturer)
            Me.sendManufacturerAsync(login, password, manufacturer, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the callback once, then sends the manufacturer without blocking.
        ''' </summary>
        Public Overloads Sub sendManufacturerAsync(ByVal login As Integer, ByVal password As String, ByVal manufacturer As manufacturer, ByVal userState As Object)
            If (Me.sendManufacturerOperationCompleted Is Nothing) Then
                Me.sendManufacturerOperationCompleted = AddressOf Me.OnsendManufacturerOperationCompleted
            End If
            ' The argument order matches sendManufacturer.
            Me.InvokeAsync("sendManufacturer", New Object() {login, password, manufacturer}, Me.sendManufacturerOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises sendManufacturerCompleted when handlers exist, through the context captured at
        ''' call start.
        ''' </summary>
        Private Sub OnsendManufacturerOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendManufacturerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results and error in sendManufacturerCompletedEventArgs.
                RaiseEvent sendManufacturerCompleted(Me, New sendManufacturerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call that was started with this userState, whichever operation
        ''' it was, because all operations share the base class's tracking. Calls started through
        ''' the short overloads carry Nothing as state, so they cannot be singled out here. A
        ''' cancelled call still raises its ...Completed event, with Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint counts as a local service: the host must be localhost,
        ''' compared ordinally and ignoring case, and the port must be 1024 or higher. Examples:
        ''' localhost port 8080 gives True; localhost with no port (80 for http) gives False; a
        ''' numeric loopback address gives False, because only the host name is compared.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing is caught here and returns False, so no Uri is built for an unset URL.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Parsing requires an absolute URI; a relative or malformed string makes the Uri
            ' constructor throw, and the exception reaches the constructor or the Url setter that
            ' called this.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both tests must pass. Checking the port keeps privileged ports below 1024 out, even
            ' on localhost.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or a localhost port below 1024, counts as remote.
            Return false
        End Function
    End Class
    
End Namespace
