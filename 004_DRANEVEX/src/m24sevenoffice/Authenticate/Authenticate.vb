' Wraps one SOAP endpoint as a client proxy: each remote operation has a blocking function that
' calls the base Invoke and casts the first element of the returned array, and a pair of Async
' overloads that start InvokeAsync and route completion through a lazily cached callback into a
' public Completed event. The constructor takes the endpoint URL from application settings. The
' shadowed Url and UseDefaultCredentials properties share one private flag. Default credentials
' are switched on only when the configured endpoint is on localhost, and they are switched off
' again when the URL later moves off localhost, unless the caller has set them directly.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.Authenticate
    
    ''' <summary>
    ''' The binding name and XML namespace here must match the namespace in every
    ''' SoapDocumentMethodAttribute below, or request and response elements will not line up with
    ''' the service's messages. DebuggerStepThrough makes the debugger step over these members
    ''' instead of into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AuthenticateSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Authenticate
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The completion callbacks, one per operation, stay Nothing until the first Async call of
        ''' that operation creates them. Later calls reuse the same delegate, so many concurrent
        ''' calls of one operation share a single callback and are told apart only by their
        ''' userState.
        ''' </summary>
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasSessionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentityOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentitiesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetIdentityOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetIdentityByIdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentitiesWithCredentialOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentitiesWithCredentialByServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AuthenticateClientOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HaveSessionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AuthenticateCommunityOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPassportListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ChoosePassportOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MyPassportOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This flag records whether the caller chose the credential mode. The Url setter reads it
        ''' to decide whether it may turn default credentials off on its own.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Construction is the only place the settings URL is read. Changing the setting later does
        ''' not affect an instance that already exists.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This assignment goes through the shadowed Url setter below, which compares the old
            ' base URL with the new value before storing it.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_m24sevenoffice_Authenticate_Authenticate
            ' The URL counts as local only for host localhost on port 1024 or higher. A malformed
            ' URL in settings makes the Uri parse inside the check throw, so construction fails.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which sets the flag to true. The next
                ' line must come after it to mark the choice as automatic, because the Url setter
                ' only undoes automatic choices.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set as if the caller had chosen. Later Url
                ' changes then never touch the credential mode.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving from a local endpoint to a remote one can also drop
        ''' default credentials. Code that holds the object as the base type bypasses this logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly so that the flag stays false. Going
                    ' through the shadowed setter would mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The URL is stored only after the check, because the check has to read the old
                ' URL from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller has made a choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once this is true, the Url setter leaves credentials alone for the rest of the
                ' object's life. Nothing in this class sets the flag back to false after
                ' construction.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Only the private completion handlers raise these events, and only for calls started
        ''' through the Async overloads. Blocking calls return their result directly and raise
        ''' nothing.
        ''' </summary>
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        Public Event HasSessionCompleted As HasSessionCompletedEventHandler
        
        Public Event GetIdentityCompleted As GetIdentityCompletedEventHandler
        
        Public Event GetIdentitiesCompleted As GetIdentitiesCompletedEventHandler
        
        Public Event SetIdentityCompleted As SetIdentityCompletedEventHandler
        
        Public Event SetIdentityByIdCompleted As SetIdentityByIdCompletedEventHandler
        
        Public Event GetIdentitiesWithCredentialCompleted As GetIdentitiesWithCredentialCompletedEventHandler
        
        Public Event GetIdentitiesWithCredentialByServiceCompleted As GetIdentitiesWithCredentialByServiceCompletedEventHandler
        
        Public Event AuthenticateClientCompleted As AuthenticateClientCompletedEventHandler
        
        Public Event HaveSessionCompleted As HaveSessionCompletedEventHandler
        
        Public Event AuthenticateCommunityCompleted As AuthenticateCommunityCompletedEventHandler
        
        Public Event GetPassportListCompleted As GetPassportListCompletedEventHandler
        
        Public Event ChoosePassportCompleted As ChoosePassportCompletedEventHandler
        
        Public Event MyPassportCompleted As MyPassportCompletedEventHandler
        
        ''' <summary>
        ''' Invoke finds the operation's SOAP metadata by the method name given as a string. That
        ''' string must stay equal to this function's name, or the call fails at run time.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/Login", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal credential As Credential) As String
            ' A SOAP fault or transport error comes back from Invoke as an exception; it is not
            ' turned into a return value. On success, element 0 holds the deserialized return
            ' value.
            Dim results() As Object = Me.Invoke("Login", New Object() {credential})
            ' The session value the service returns arrives as a String. It may be Nothing if the
            ' response element is empty.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState. A call started this way cannot be singled out later through
        ''' CancelAsync.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal credential As Credential)
            Me.LoginAsync(credential, Nothing)
        End Sub
        
        Public Overloads Sub LoginAsync(ByVal credential As Credential, ByVal userState As Object)
            ' The delegate is created on the first call and then kept. Checking for Nothing avoids
            ' allocating a new delegate on every call.
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            ' InvokeAsync returns at once. The base class rejects a userState that is still in use
            ' by a pending call, so concurrent calls with their own state objects need distinct
            ' ones.
            Me.InvokeAsync("Login", New Object() {credential}, Me.LoginOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The base class calls this through the SendOrPostCallback on the synchronization context
        ''' captured when InvokeAsync ran, so handlers of a UI thread run on that thread.
        ''' </summary>
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' LoginCompletedEvent is the hidden backing field of the LoginCompleted event. It is
            ' Nothing when no handler is attached, and then the result is dropped.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error, Cancelled and UserState are passed through unchanged. Handlers should
                ' look at Error before using Results, because a failed call still reaches this
                ' point.
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments; whether a session exists is decided by the service from the request
        ''' alone.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/HasSession", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasSession() As Boolean
            ' New Object(-1) {} is a zero-length array, which is how a parameterless operation is
            ' sent.
            Dim results() As Object = Me.Invoke("HasSession", New Object(-1) {})
            ' Converting with CType under Option Strict Off turns a Nothing element into False, so
            ' an empty response reads the same as no session.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub HasSessionAsync()
            Me.HasSessionAsync(Nothing)
        End Sub
        
        Public Overloads Sub HasSessionAsync(ByVal userState As Object)
            If (Me.HasSessionOperationCompleted Is Nothing) Then
                Me.HasSessionOperationCompleted = AddressOf Me.OnHasSessionOperationCompleted
            End If
            ' Same shape as LoginAsync, but the argument array is empty.
            Me.InvokeAsync("HasSession", New Object(-1) {}, Me.HasSessionOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasSessionOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, the Boolean result of the async call is discarded.
            If (Not (Me.HasSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasSessionCompleted(Me, New HasSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns a single Identity, not an array. The cast yields Nothing if the response carries
        ''' no identity.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentity() As Identity
            Dim results() As Object = Me.Invoke("GetIdentity", New Object(-1) {})
            ' A direct CType to Identity throws InvalidCastException if the deserialized element
            ' has a different type.
            Return CType(results(0),Identity)
        End Function
        
        Public Overloads Sub GetIdentityAsync()
            Me.GetIdentityAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetIdentityAsync(ByVal userState As Object)
            If (Me.GetIdentityOperationCompleted Is Nothing) Then
                Me.GetIdentityOperationCompleted = AddressOf Me.OnGetIdentityOperationCompleted
            End If
            Me.InvokeAsync("GetIdentity", New Object(-1) {}, Me.GetIdentityOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentityOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentityCompleted(Me, New GetIdentityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the whole list with no arguments, unlike the Credential-based variants further
        ''' down.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentities", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentities() As Identity()
            Dim results() As Object = Me.Invoke("GetIdentities", New Object(-1) {})
            ' The array cast keeps an empty array as empty and a missing list as Nothing, so
            ' callers should check both before indexing.
            Return CType(results(0),Identity())
        End Function
        
        Public Overloads Sub GetIdentitiesAsync()
            Me.GetIdentitiesAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetIdentitiesAsync(ByVal userState As Object)
            If (Me.GetIdentitiesOperationCompleted Is Nothing) Then
                Me.GetIdentitiesOperationCompleted = AddressOf Me.OnGetIdentitiesOperationCompleted
            End If
            Me.InvokeAsync("GetIdentities", New Object(-1) {}, Me.GetIdentitiesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesCompleted(Me, New GetIdentitiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The whole Identity object is serialized into the request. The Boolean reply is the
        ''' service's own success flag and is separate from any fault exception.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetIdentity(ByVal identity As Identity) As Boolean
            ' The identity is wrapped in a one-element array. The element order in this array must
            ' follow the parameter order of the declared function.
            Dim results() As Object = Me.Invoke("SetIdentity", New Object() {identity})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub SetIdentityAsync(ByVal identity As Identity)
            Me.SetIdentityAsync(identity, Nothing)
        End Sub
        
        Public Overloads Sub SetIdentityAsync(ByVal identity As Identity, ByVal userState As Object)
            If (Me.SetIdentityOperationCompleted Is Nothing) Then
                Me.SetIdentityOperationCompleted = AddressOf Me.OnSetIdentityOperationCompleted
            End If
            Me.InvokeAsync("SetIdentity", New Object() {identity}, Me.SetIdentityOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetIdentityOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetIdentityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetIdentityCompleted(Me, New SetIdentityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Selects an identity by its Guid alone, so callers can use an Id from GetIdentities
        ''' without sending the full object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SetIdentityById", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetIdentityById(ByVal identityId As System.Guid) As Boolean
            ' The Guid is a value type and is boxed when it is put into the Object array.
            Dim results() As Object = Me.Invoke("SetIdentityById", New Object() {identityId})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub SetIdentityByIdAsync(ByVal identityId As System.Guid)
            Me.SetIdentityByIdAsync(identityId, Nothing)
        End Sub
        
        Public Overloads Sub SetIdentityByIdAsync(ByVal identityId As System.Guid, ByVal userState As Object)
            If (Me.SetIdentityByIdOperationCompleted Is Nothing) Then
                Me.SetIdentityByIdOperationCompleted = AddressOf Me.OnSetIdentityByIdOperationCompleted
            End If
            ' The boxed Guid is what InvokeAsync serializes, so changing identityId after this
            ' call does not affect the request.
            Me.InvokeAsync("SetIdentityById", New Object() {identityId}, Me.SetIdentityByIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetIdentityByIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetIdentityByIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetIdentityByIdCompleted(Me, New SetIdentityByIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a Credential along with the request, so it can list identities as part of the
        ''' sign-in exchange instead of through GetIdentities.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentitiesWithCredential", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentitiesWithCredential(ByVal credential As Credential) As Identity()
            Dim results() As Object = Me.Invoke("GetIdentitiesWithCredential", New Object() {credential})
            Return CType(results(0),Identity())
        End Function
        
        Public Overloads Sub GetIdentitiesWithCredentialAsync(ByVal credential As Credential)
            Me.GetIdentitiesWithCredentialAsync(credential, Nothing)
        End Sub
        
        Public Overloads Sub GetIdentitiesWithCredentialAsync(ByVal credential As Credential, ByVal userState As Object)
            If (Me.GetIdentitiesWithCredentialOperationCompleted Is Nothing) Then
                Me.GetIdentitiesWithCredentialOperationCompleted = AddressOf Me.OnGetIdentitiesWithCredentialOperationCompleted
            End If
            Me.InvokeAsync("GetIdentitiesWithCredential", New Object() {credential}, Me.GetIdentitiesWithCredentialOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesWithCredentialOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesWithCredentialCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesWithCredentialCompleted(Me, New GetIdentitiesWithCredentialCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same as GetIdentitiesWithCredential, narrowed by an integer service id.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentitiesWithCredentialByService", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentitiesWithCredentialByService(ByVal credential As Credential, ByVal serviceId As Integer) As Identity()
            ' The array must list credential before serviceId, matching the parameter order.
            ' Swapping them breaks serialization of the request.
            Dim results() As Object = Me.Invoke("GetIdentitiesWithCredentialByService", New Object() {credential, serviceId})
            Return CType(results(0),Identity())
        End Function
        
        Public Overloads Sub GetIdentitiesWithCredentialByServiceAsync(ByVal credential As Credential, ByVal serviceId As Integer)
            Me.GetIdentitiesWithCredentialByServiceAsync(credential, serviceId, Nothing)
        End Sub
        
        Public Overloads Sub GetIdentitiesWithCredentialByServiceAsync(ByVal credential As Credential, ByVal serviceId As Integer, ByVal userState As Object)
            If (Me.GetIdentitiesWithCredentialByServiceOperationCompleted Is Nothing) Then
                Me.GetIdentitiesWithCredentialByServiceOperationCompleted = AddressOf Me.OnGetIdentitiesWithCredentialByServiceOperationCompleted
            End If
            ' The async form keeps the same two-element order and adds userState only as a
            ' separate argument.
            Me.InvokeAsync("GetIdentitiesWithCredentialByService", New Object() {credential, serviceId}, Me.GetIdentitiesWithCredentialByServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesWithCredentialByServiceOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesWithCredentialByServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesWithCredentialByServiceCompleted(Me, New GetIdentitiesWithCredentialByServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an AuthenticationItem and returns the service's Boolean verdict. A false result is
        ''' not an exception.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/AuthenticateClient", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AuthenticateClient(ByVal auth As AuthenticationItem) As Boolean
            ' A rejected authentication shows up as False in results(0). Transport or SOAP faults
            ' still throw from Invoke.
            Dim results() As Object = Me.Invoke("AuthenticateClient", New Object() {auth})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub AuthenticateClientAsync(ByVal auth As AuthenticationItem)
            Me.AuthenticateClientAsync(auth, Nothing)
        End Sub
        
        Public Overloads Sub AuthenticateClientAsync(ByVal auth As AuthenticationItem, ByVal userState As Object)
            If (Me.AuthenticateClientOperationCompleted Is Nothing) Then
                Me.AuthenticateClientOperationCompleted = AddressOf Me.OnAuthenticateClientOperationCompleted
            End If
            Me.InvokeAsync("AuthenticateClient", New Object() {auth}, Me.AuthenticateClientOperationCompleted, userState)
        End Sub
        
        Private Sub OnAuthenticateClientOperationCompleted(ByVal arg As Object)
            If (Not (Me.AuthenticateClientCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AuthenticateClientCompleted(Me, New AuthenticateClientCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' A separate SOAP action from HasSession with the same shape: no arguments and a Boolean
        ''' reply. The two have distinct events and callbacks, so their handlers do not mix.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/HaveSession", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HaveSession() As Boolean
            Dim results() As Object = Me.Invoke("HaveSession", New Object(-1) {})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub HaveSessionAsync()
            Me.HaveSessionAsync(Nothing)
        End Sub
        
        Public Overloads Sub HaveSessionAsync(ByVal userState As Object)
            If (Me.HaveSessionOperationCompleted Is Nothing) Then
                Me.HaveSessionOperationCompleted = AddressOf Me.OnHaveSessionOperationCompleted
            End If
            ' Runs independently of HasSessionAsync. A pending call of one does not block the
            ' other.
            Me.InvokeAsync("HaveSession", New Object(-1) {}, Me.HaveSessionOperationCompleted, userState)
        End Sub
        
        Private Sub OnHaveSessionOperationCompleted(ByVal arg As Object)
            If (Not (Me.HaveSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HaveSessionCompleted(Me, New HaveSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the same AuthenticationItem type as AuthenticateClient but calls a different SOAP
        ''' action, so one item can be sent to either.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/AuthenticateCommunity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AuthenticateCommunity(ByVal auth As AuthenticationItem) As Boolean
            Dim results() As Object = Me.Invoke("AuthenticateCommunity", New Object() {auth})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub AuthenticateCommunityAsync(ByVal auth As AuthenticationItem)
            Me.AuthenticateCommunityAsync(auth, Nothing)
        End Sub
        
        Public Overloads Sub AuthenticateCommunityAsync(ByVal auth As AuthenticationItem, ByVal userState As Object)
            If (Me.AuthenticateCommunityOperationCompleted Is Nothing) Then
                Me.AuthenticateCommunityOperationCompleted = AddressOf Me.OnAuthenticateCommunityOperationCompleted
            End If
            ' The AuthenticationItem reference is handed to InvokeAsync. Mutating it before the
            ' request is serialized can change what is sent.
            Me.InvokeAsync("AuthenticateCommunity", New Object() {auth}, Me.AuthenticateCommunityOperationCompleted, userState)
        End Sub
        
        Private Sub OnAuthenticateCommunityOperationCompleted(ByVal arg As Object)
            If (Not (Me.AuthenticateCommunityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AuthenticateCommunityCompleted(Me, New AuthenticateCommunityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the list of PassportItem entries from which ChoosePassport takes its argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetPassportList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPassportList() As PassportItem()
            Dim results() As Object = Me.Invoke("GetPassportList", New Object(-1) {})
            ' As with the other array results, both an empty array and Nothing are possible.
            Return CType(results(0),PassportItem())
        End Function
        
        Public Overloads Sub GetPassportListAsync()
            Me.GetPassportListAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetPassportListAsync(ByVal userState As Object)
            If (Me.GetPassportListOperationCompleted Is Nothing) Then
                Me.GetPassportListOperationCompleted = AddressOf Me.OnGetPassportListOperationCompleted
            End If
            Me.InvokeAsync("GetPassportList", New Object(-1) {}, Me.GetPassportListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPassportListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPassportListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPassportListCompleted(Me, New GetPassportListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one PassportItem, typically an entry from GetPassportList, and returns the
        ''' service's Boolean acceptance.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/ChoosePassport", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChoosePassport(ByVal pi As PassportItem) As Boolean
            Dim results() As Object = Me.Invoke("ChoosePassport", New Object() {pi})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub ChoosePassportAsync(ByVal pi As PassportItem)
            Me.ChoosePassportAsync(pi, Nothing)
        End Sub
        
        Public Overloads Sub ChoosePassportAsync(ByVal pi As PassportItem, ByVal userState As Object)
            If (Me.ChoosePassportOperationCompleted Is Nothing) Then
                Me.ChoosePassportOperationCompleted = AddressOf Me.OnChoosePassportOperationCompleted
            End If
            ' The passport item is wrapped exactly like the blocking call's argument array.
            Me.InvokeAsync("ChoosePassport", New Object() {pi}, Me.ChoosePassportOperationCompleted, userState)
        End Sub
        
        Private Sub OnChoosePassportOperationCompleted(ByVal arg As Object)
            If (Not (Me.ChoosePassportCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ChoosePassportCompleted(Me, New ChoosePassportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the single PassportItem the service reports for the current caller. The cast
        ''' gives Nothing if none is returned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/MyPassport", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MyPassport() As PassportItem
            Dim results() As Object = Me.Invoke("MyPassport", New Object(-1) {})
            Return CType(results(0),PassportItem)
        End Function
        
        Public Overloads Sub MyPassportAsync()
            Me.MyPassportAsync(Nothing)
        End Sub
        
        Public Overloads Sub MyPassportAsync(ByVal userState As Object)
            If (Me.MyPassportOperationCompleted Is Nothing) Then
                Me.MyPassportOperationCompleted = AddressOf Me.OnMyPassportOperationCompleted
            End If
            ' Parameterless, like GetPassportListAsync. Each of these operations has its own
            ' callback field.
            Me.InvokeAsync("MyPassport", New Object(-1) {}, Me.MyPassportOperationCompleted, userState)
        End Sub
        
        Private Sub OnMyPassportOperationCompleted(ByVal arg As Object)
            If (Not (Me.MyPassportCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MyPassportCompleted(Me, New MyPassportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class. Only a pending call started with the same userState object
        ''' is cancelled, and its Completed event still fires, with Cancelled set to True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Checks whether a URL points at localhost on a port of 1024 or higher. The constructor
        ''' and the Url setter use this to decide the credential mode.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the empty-string case return False before any parsing, so an unset URL
            ' is treated as not local.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes this constructor throw UriFormatException, and the
            ' exception passes on to the constructor or the Url setter that called this method.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
