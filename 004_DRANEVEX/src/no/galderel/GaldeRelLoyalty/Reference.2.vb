' A SOAP client for a loyalty-card web service, built on SoapHttpClientProtocol. It offers six
' remote operations, each in two forms. The synchronous form calls Invoke and casts the first
' reply element. The asynchronous form calls InvokeAsync, and its completion callback raises a
' matching Completed event with a typed event-args object. LoyaltyReturn and Program are the
' XML-serialized reply shapes. The endpoint comes from application settings at construction. The
' shadowed Url and UseDefaultCredentials properties share one flag, so default Windows credentials
' used against a local test endpoint are dropped when the client is pointed at a remote one.
Option Strict Off
Option Explicit On


Namespace no.galderel.GaldeRelLoyalty
    
    ''' <summary>
    ''' Proxy for the service binding. One instance holds one endpoint and one credential setting
    ''' for all six operations, and it tracks its own pending asynchronous calls through the base
    ''' class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GalderelLoyaltySoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GalderelLoyalty
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate for the asynchronous sale call. It stays Nothing until the first
        ''' LoyaltySaleAsync call, which creates it; every later call reuses it. The five fields
        ''' below follow the same pattern for their operations.
        ''' </summary>
        Private LoyaltySaleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyUpdateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyUseDiscountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyVerifyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyCancelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckLoyaltyCardOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Whether the credential choice is settled. While it is False, the Url setter may turn
        ''' default credentials off again. Once True, by the constructor for a non-local endpoint or
        ''' by any use of the UseDefaultCredentials setter, URL changes leave credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Builds a client aimed at the endpoint stored in settings. Default credentials are
        ''' enabled automatically only when that endpoint counts as local.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This assignment runs through the shadowed Url setter below, not straight into the
            ' base property.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_GaldeRelLoyalty_GalderelLoyalty
            ' Setting UseDefaultCredentials through the shadowed property marks the flag True. The
            ' next line must therefore come after it, to reset the flag to False. That reset lets
            ' a later move to a remote URL clear the credentials again.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote endpoint, credentials are treated as already decided, so the Url
                ' setter never changes them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the endpoint can also undo automatically enabled
        ''' default credentials.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears credentials only in one case: the old URL was local, the credentials were
                ' enabled automatically, and the new URL is not local. Example: moving from
                ' localhost on port 8080 to a remote host clears them; moving from one localhost
                ' port to another keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes through MyBase rather than Me, so the flag stays False and does not
                    ' read as an explicit caller choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment, True or False, marks the credential
        ''' choice as explicit and stops the Url setter from overriding it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from the private completion callbacks, on the context captured by InvokeAsync. It
        ''' is raised only for calls started through LoyaltySaleAsync.
        ''' </summary>
        Public Event LoyaltySaleCompleted As LoyaltySaleCompletedEventHandler
        
        Public Event LoyaltyUpdateCompleted As LoyaltyUpdateCompletedEventHandler
        
        Public Event LoyaltyUseDiscountCompleted As LoyaltyUseDiscountCompletedEventHandler
        
        Public Event LoyaltyVerifyCompleted As LoyaltyVerifyCompletedEventHandler
        
        Public Event LoyaltyCancelCompleted As LoyaltyCancelCompletedEventHandler
        
        Public Event CheckLoyaltyCardCompleted As CheckLoyaltyCardCompletedEventHandler
        
        ''' <summary>
        ''' The attribute sets the SOAP action and a document/literal wrapped message. Invoke reads
        ''' it to name the request wrapper element and to place each parameter as a child element in
        ''' its declared order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltySale", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltySale(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal loyaltyProgram As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long) As LoyaltyReturn
            ' The object array must match this method's parameters in count and order, because
            ' Invoke serializes it positionally against this method's signature. A SOAP fault or
            ' transport error surfaces here as an exception, and no result is returned.
            Dim results() As Object = Me.Invoke("LoyaltySale", New Object() {licenceNo, cardNo, loyaltyProgram, count, user, password, computerSession, orderSession})
            ' Element 0 is the deserialized return value. An empty reply element comes back as
            ' Nothing rather than an empty LoyaltyReturn.
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        ''' <summary>
        ''' Convenience overload: passes Nothing as the user state, so the completion event carries
        ''' no caller token.
        ''' </summary>
        Public Overloads Sub LoyaltySaleAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal loyaltyProgram As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long)
            Me.LoyaltySaleAsync(licenceNo, cardNo, loyaltyProgram, count, user, password, computerSession, orderSession, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call without blocking. The reply, error or cancellation arrives later through
        ''' OnLoyaltySaleOperationCompleted. userState is handed back in the event args, and
        ''' CancelAsync uses it to pick which pending call to cancel.
        ''' </summary>
        Public Overloads Sub LoyaltySaleAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal loyaltyProgram As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long, ByVal userState As Object)
            ' Lazily creates the completion delegate once, so repeated asynchronous calls share a
            ' single delegate instance.
            If (Me.LoyaltySaleOperationCompleted Is Nothing) Then
                Me.LoyaltySaleOperationCompleted = AddressOf Me.OnLoyaltySaleOperationCompleted
            End If
            Me.InvokeAsync("LoyaltySale", New Object() {licenceNo, cardNo, loyaltyProgram, count, user, password, computerSession, orderSession}, Me.LoyaltySaleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for every LoyaltySaleAsync call. If no handler is attached, the
        ''' reply and any error are silently dropped. An exception from the call is not thrown here;
        ''' it is stored in the event args and rethrown only when the handler reads Result.
        ''' </summary>
        Private Sub OnLoyaltySaleOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltySaleCompletedEvent) Is Nothing) Then
                ' InvokeAsync always passes an InvokeCompletedEventArgs here, so the cast cannot
                ' fail.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoyaltySaleCompleted(Me, New LoyaltySaleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same wrapped document/literal shape as LoyaltySale. This operation takes an integer
        ''' Reference where the sale takes a card number and program.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyUpdate", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyUpdate(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long) As LoyaltyReturn
            ' Seven arguments in signature order; swapping Reference and count would send each
            ' value under the wrong element name.
            Dim results() As Object = Me.Invoke("LoyaltyUpdate", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession})
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        ''' <summary>
        ''' Overload with no user state; forwards Nothing.
        ''' </summary>
        Public Overloads Sub LoyaltyUpdateAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long)
            Me.LoyaltyUpdateAsync(licenceNo, Reference, count, user, password, computerSession, orderSession, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form of LoyaltyUpdate. The result arrives through LoyaltyUpdateCompleted,
        ''' built in OnLoyaltyUpdateOperationCompleted.
        ''' </summary>
        Public Overloads Sub LoyaltyUpdateAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long, ByVal userState As Object)
            If (Me.LoyaltyUpdateOperationCompleted Is Nothing) Then
                Me.LoyaltyUpdateOperationCompleted = AddressOf Me.OnLoyaltyUpdateOperationCompleted
            End If
            Me.InvokeAsync("LoyaltyUpdate", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession}, Me.LoyaltyUpdateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the base-class completion data into LoyaltyUpdateCompletedEventArgs. The event is
        ''' raised only when a handler is attached.
        ''' </summary>
        Private Sub OnLoyaltyUpdateOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyUpdateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoyaltyUpdateCompleted(Me, New LoyaltyUpdateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same parameter list as LoyaltyUpdate, but a distinct SOAP action, so the server
        ''' dispatches it separately.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyUseDiscount", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyUseDiscount(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long) As LoyaltyReturn
            ' The reply is unpacked the same way as the other LoyaltyReturn operations: element 0
            ' cast to the payload type.
            Dim results() As Object = Me.Invoke("LoyaltyUseDiscount", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession})
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        ''' <summary>
        ''' Overload with no user state; forwards Nothing.
        ''' </summary>
        Public Overloads Sub LoyaltyUseDiscountAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long)
            Me.LoyaltyUseDiscountAsync(licenceNo, Reference, count, user, password, computerSession, orderSession, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form of LoyaltyUseDiscount, with the same lazy-delegate and user-state
        ''' behaviour as LoyaltySaleAsync.
        ''' </summary>
        Public Overloads Sub LoyaltyUseDiscountAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long, ByVal userState As Object)
            If (Me.LoyaltyUseDiscountOperationCompleted Is Nothing) Then
                Me.LoyaltyUseDiscountOperationCompleted = AddressOf Me.OnLoyaltyUseDiscountOperationCompleted
            End If
            Me.InvokeAsync("LoyaltyUseDiscount", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession}, Me.LoyaltyUseDiscountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises LoyaltyUseDiscountCompleted when a handler is attached; the error, if any,
        ''' travels inside the event args.
        ''' </summary>
        Private Sub OnLoyaltyUseDiscountOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyUseDiscountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoyaltyUseDiscountCompleted(Me, New LoyaltyUseDiscountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes only licence, reference and login data, and returns a plain Boolean instead of a
        ''' LoyaltyReturn.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyVerify", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyVerify(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String) As Boolean
            Dim results() As Object = Me.Invoke("LoyaltyVerify", New Object() {licenceNo, Reference, user, password})
            ' With Option Strict Off, CType of Nothing to Boolean yields False. A missing return
            ' element therefore reads as False, not as an error.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Overload with no user state; forwards Nothing.
        ''' </summary>
        Public Overloads Sub LoyaltyVerifyAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String)
            Me.LoyaltyVerifyAsync(licenceNo, Reference, user, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form of LoyaltyVerify; its Boolean result is read from
        ''' LoyaltyVerifyCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub LoyaltyVerifyAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String, ByVal userState As Object)
            If (Me.LoyaltyVerifyOperationCompleted Is Nothing) Then
                Me.LoyaltyVerifyOperationCompleted = AddressOf Me.OnLoyaltyVerifyOperationCompleted
            End If
            Me.InvokeAsync("LoyaltyVerify", New Object() {licenceNo, Reference, user, password}, Me.LoyaltyVerifyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises LoyaltyVerifyCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnLoyaltyVerifyOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyVerifyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoyaltyVerifyCompleted(Me, New LoyaltyVerifyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same four-argument shape and Boolean reply as LoyaltyVerify, under its own SOAP action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyCancel", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyCancel(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String) As Boolean
            Dim results() As Object = Me.Invoke("LoyaltyCancel", New Object() {licenceNo, Reference, user, password})
            ' As with LoyaltyVerify, an absent return element converts to False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Overload with no user state; forwards Nothing.
        ''' </summary>
        Public Overloads Sub LoyaltyCancelAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String)
            Me.LoyaltyCancelAsync(licenceNo, Reference, user, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form of LoyaltyCancel. It is distinct from CancelAsync: this sends a
        ''' request to the service, while CancelAsync only abandons a pending local call.
        ''' </summary>
        Public Overloads Sub LoyaltyCancelAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String, ByVal userState As Object)
            If (Me.LoyaltyCancelOperationCompleted Is Nothing) Then
                Me.LoyaltyCancelOperationCompleted = AddressOf Me.OnLoyaltyCancelOperationCompleted
            End If
            Me.InvokeAsync("LoyaltyCancel", New Object() {licenceNo, Reference, user, password}, Me.LoyaltyCancelOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises LoyaltyCancelCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnLoyaltyCancelOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyCancelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoyaltyCancelCompleted(Me, New LoyaltyCancelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Looks up a card by licence and card number, and returns the same LoyaltyReturn payload
        ''' as the sale and update calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckLoyaltyCard", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckLoyaltyCard(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal user As String, ByVal password As String) As LoyaltyReturn
            ' Four arguments in signature order; the card number is a Long, so the element carries
            ' a 64-bit value.
            Dim results() As Object = Me.Invoke("CheckLoyaltyCard", New Object() {licenceNo, cardNo, user, password})
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        ''' <summary>
        ''' Overload with no user state; forwards Nothing.
        ''' </summary>
        Public Overloads Sub CheckLoyaltyCardAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal user As String, ByVal password As String)
            Me.CheckLoyaltyCardAsync(licenceNo, cardNo, user, password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form of CheckLoyaltyCard, with the same lazy-delegate pattern as the other
        ''' operations.
        ''' </summary>
        Public Overloads Sub CheckLoyaltyCardAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal user As String, ByVal password As String, ByVal userState As Object)
            If (Me.CheckLoyaltyCardOperationCompleted Is Nothing) Then
                Me.CheckLoyaltyCardOperationCompleted = AddressOf Me.OnCheckLoyaltyCardOperationCompleted
            End If
            Me.InvokeAsync("CheckLoyaltyCard", New Object() {licenceNo, cardNo, user, password}, Me.CheckLoyaltyCardOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data in CheckLoyaltyCardCompletedEventArgs and raises the event
        ''' when a handler is attached.
        ''' </summary>
        Private Sub OnCheckLoyaltyCardOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckLoyaltyCardCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckLoyaltyCardCompleted(Me, New CheckLoyaltyCardCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call started with this userState. Its Completed event
        ''' still fires, with Cancelled set, so reading Result there throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL, or the String.Empty instance itself, is treated as not local instead
            ' of reaching the Uri constructor.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Requires an absolute URL; a relative or malformed string makes the Uri constructor
            ' throw, in the constructor or the Url setter alike.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Reply payload shared by the sale, update, discount and card-check calls. XmlSerializer fills
    ''' it through the public properties, each mapped to a child element in the service namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class LoyaltyReturn
        
        ''' <summary>
        ''' Backing field for Result. Its meaning is set by the service; a value type, so it reads 0
        ''' when the element is absent.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        Private referenceField As Integer
        
        Private discountPossibleField As Boolean
        
        Private autoDiscountField As Boolean
        
        Private cardNoField As Long
        
        Private currentCounterField As Integer
        
        Private freeCountField As Integer
        
        Private changedCountField As Integer
        
        ''' <summary>
        ''' Stays Nothing when the reply carries no such element; callers should check before
        ''' looping over OtherPrograms.
        ''' </summary>
        Private otherProgramsField() As Program
        
        Private computerSessionField As Long
        
        Private orderSessionField As Long
        
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
        
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
        
        Public Property Reference() As Integer
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property
        
        Public Property DiscountPossible() As Boolean
            Get
                Return Me.discountPossibleField
            End Get
            Set
                Me.discountPossibleField = value
            End Set
        End Property
        
        Public Property AutoDiscount() As Boolean
            Get
                Return Me.autoDiscountField
            End Get
            Set
                Me.autoDiscountField = value
            End Set
        End Property
        
        Public Property CardNo() As Long
            Get
                Return Me.cardNoField
            End Get
            Set
                Me.cardNoField = value
            End Set
        End Property
        
        Public Property CurrentCounter() As Integer
            Get
                Return Me.currentCounterField
            End Get
            Set
                Me.currentCounterField = value
            End Set
        End Property
        
        Public Property FreeCount() As Integer
            Get
                Return Me.freeCountField
            End Get
            Set
                Me.freeCountField = value
            End Set
        End Property
        
        Public Property ChangedCount() As Integer
            Get
                Return Me.changedCountField
            End Get
            Set
                Me.changedCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Exposes the stored array itself, so changes to its elements are seen by every holder of
        ''' this LoyaltyReturn.
        ''' </summary>
        Public Property OtherPrograms() As Program()
            Get
                Return Me.otherProgramsField
            End Get
            Set
                Me.otherProgramsField = value
            End Set
        End Property
        
        Public Property ComputerSession() As Long
            Get
                Return Me.computerSessionField
            End Get
            Set
                Me.computerSessionField = value
            End Set
        End Property
        
        Public Property OrderSession() As Long
            Get
                Return Me.orderSessionField
            End Get
            Set
                Me.orderSessionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One entry of LoyaltyReturn.OtherPrograms, deserialized by XmlSerializer from the service
    ''' reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class Program
        
        Private nameField As String
        
        Private freeCountField As Integer
        
        ''' <summary>
        ''' Nullable, unlike FreeCount, so a reply can mark this count as absent instead of forcing
        ''' a 0.
        ''' </summary>
        Private currentCountField As System.Nullable(Of Integer)
        
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property FreeCount() As Integer
            Get
                Return Me.freeCountField
            End Get
            Set
                Me.freeCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' IsNullable makes the serializer read and write an xsi:nil element, so a nil CurrentCount
        ''' comes back as Nothing rather than 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property CurrentCount() As System.Nullable(Of Integer)
            Get
                Return Me.currentCountField
            End Get
            Set
                Me.currentCountField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for LoyaltySaleAsync. It holds the raw reply array alongside the error,
    ''' cancellation flag and user state kept by AsyncCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltySaleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The reply array from InvokeCompletedEventArgs. Element 0 is meaningful only when the
        ''' call neither failed nor was cancelled.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only the proxy's completion callback creates these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Guards against reading a reply that does not exist.
        ''' </summary>
        Public ReadOnly Property Result() As LoyaltyReturn
            Get
                ' Throws first if the call failed or was cancelled, so a handler must check Error
                ' and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Cast from the first reply element, like the synchronous LoyaltySale method.
                Return CType(Me.results(0),LoyaltyReturn)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for LoyaltyUpdateAsync, built the same way as the sale args.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltyUpdateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on error or cancellation; otherwise returns the LoyaltyReturn from reply element
        ''' 0.
        ''' </summary>
        Public ReadOnly Property Result() As LoyaltyReturn
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LoyaltyReturn)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for LoyaltyUseDiscountAsync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltyUseDiscountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same guard-then-cast pattern: exception first, then element 0 as a LoyaltyReturn.
        ''' </summary>
        Public ReadOnly Property Result() As LoyaltyReturn
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LoyaltyReturn)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for LoyaltyVerifyAsync, whose reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltyVerifyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' After the error and cancellation check, a Nothing element converts to False under Option
        ''' Strict Off.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for LoyaltyCancelAsync, whose reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltyCancelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on error or cancellation; otherwise converts element 0 to Boolean, where Nothing
        ''' becomes False.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
End Namespace
