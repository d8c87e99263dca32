' Acts as a SOAP client proxy for a remote authentication web service, exposing nine operations
' such as logging in, checking a session and reading or choosing identities. Each operation has a
' blocking method that hands the operation name and an argument array to the base Invoke and casts
' element 0 of the reply. Each also has a pair of asynchronous overloads that start InvokeAsync
' with a cached callback, which later wraps the completion data in a typed event-args object and
' raises the matching Completed event. The endpoint address and the default-credentials setting
' are shared state, linked through a flag so that credentials switched on automatically for a
' localhost endpoint are switched off again when the address moves away from it.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.m24sevenoffice.AuthenticateService
    
    ''' <summary>
    ''' Proxy class whose SOAP binding name and XML namespace come from the WebServiceBinding
    ''' attribute; DebuggerStepThrough makes the debugger step over its members, and
    ''' DesignerCategory "code" opens it in the code view rather than a designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AuthenticateSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Authenticate
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion callback for the asynchronous form of one operation; like the eight
        ''' fields after it, it starts as Nothing, is filled on the first async call for its
        ''' operation and is reused for every later call.
        ''' </summary>
        Private AuthenticateByTokenOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasSessionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentityOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentitiesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetIdentityOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetIdentityByIdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentitiesWithCredentialOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIdentitiesWithCredentialByServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once UseDefaultCredentials has been set through this class's property, or when the
        ''' constructor found a non-local endpoint; false only while default credentials were
        ''' switched on automatically for a localhost endpoint, which is the one case the Url setter
        ''' undoes.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Takes the endpoint from the application settings, then turns on default credentials only
        ''' for a localhost endpoint on port 1024 or higher.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_com_m24sevenoffice_api_Authenticate
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowing property, which sets the flag to
                ' True, so the next line must run afterwards to mark the setting as automatic
                ' rather than chosen by the caller.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that a change of address can drop credentials that were only
        ''' enabled because the old address was local; code holding a reference typed as the base
        ''' class calls the base property and skips this check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False and the change is
                    ' not counted as an explicit choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment through this property counts as the caller's decision, so a later Url
        ''' change never overrides it.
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
        ''' Each event fires once per finished asynchronous call of its operation, carrying the
        ''' result, any error, the cancelled state and the caller's userState; if no handler is
        ''' attached at completion time, the outcome is discarded.
        ''' </summary>
        Public Event AuthenticateByTokenCompleted As AuthenticateByTokenCompletedEventHandler
        
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        Public Event HasSessionCompleted As HasSessionCompletedEventHandler
        
        Public Event GetIdentityCompleted As GetIdentityCompletedEventHandler
        
        Public Event GetIdentitiesCompleted As GetIdentitiesCompletedEventHandler
        
        Public Event SetIdentityCompleted As SetIdentityCompletedEventHandler
        
        Public Event SetIdentityByIdCompleted As SetIdentityByIdCompletedEventHandler
        
        Public Event GetIdentitiesWithCredentialCompleted As GetIdentitiesWithCredentialCompletedEventHandler
        
        Public Event GetIdentitiesWithCredentialByServiceCompleted As GetIdentitiesWithCredentialByServiceCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/AuthenticateByToken", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AuthenticateByToken(ByVal token As Token) As Passport
            ' Invoke finds the SoapDocumentMethod attribute on this method by name, sends the
            ' token as the single wrapped, literal parameter, and returns the reply values with
            ' the return value at index 0; a SOAP fault surfaces as an exception from this call
            ' rather than as a Nothing result.
            Dim results() As Object = Me.Invoke("AuthenticateByToken", New Object() {token})
            Return CType(results(0),Passport)
        End Function
        
        ''' <summary>
        ''' Convenience overload that starts the call with no userState.
        ''' </summary>
        Public Overloads Sub AuthenticateByTokenAsync(ByVal token As Token)
            Me.AuthenticateByTokenAsync(token, Nothing)
        End Sub
        
        Public Overloads Sub AuthenticateByTokenAsync(ByVal token As Token, ByVal userState As Object)
            ' Creates the delegate once and keeps it in the field, so repeated async calls share
            ' one callback instead of allocating a new one each time.
            If (Me.AuthenticateByTokenOperationCompleted Is Nothing) Then
                Me.AuthenticateByTokenOperationCompleted = AddressOf Me.OnAuthenticateByTokenOperationCompleted
            End If
            ' Returns at once; the base class runs the request and later calls the cached callback
            ' with an InvokeCompletedEventArgs, passing userState through so the handler can tell
            ' concurrent calls apart.
            Me.InvokeAsync("AuthenticateByToken", New Object() {token}, Me.AuthenticateByTokenOperationCompleted, userState)
        End Sub
        
        Private Sub OnAuthenticateByTokenOperationCompleted(ByVal arg As Object)
            ' Tests the hidden backing field that Visual Basic creates for the event, which is
            ' Nothing while no handler is attached.
            If (Not (Me.AuthenticateByTokenCompletedEvent) Is Nothing) Then
                ' The base class always passes an InvokeCompletedEventArgs here, which is why a
                ' plain cast is enough.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole Results array is passed on, so the Passport stays at index 0; when
                ' Error is set or Cancelled is True, that array cannot be relied on.
                RaiseEvent AuthenticateByTokenCompleted(Me, New AuthenticateByTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/Login", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal credential As Credential) As String
            ' The credential is serialized as the single request parameter, and the reply's first
            ' value comes back as a String.
            Dim results() As Object = Me.Invoke("Login", New Object() {credential})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub LoginAsync(ByVal credential As Credential)
            Me.LoginAsync(credential, Nothing)
        End Sub
        
        Public Overloads Sub LoginAsync(ByVal credential As Credential, ByVal userState As Object)
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            ' Same pattern as the token call: one argument, a cached callback, and userState
            ' carried through to LoginCompleted.
            Me.InvokeAsync("Login", New Object() {credential}, Me.LoginOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' Without a LoginCompleted handler the result of LoginAsync, including any failure, is
            ' silently dropped.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/HasSession", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasSession() As Boolean
            ' New Object(-1) {} is a zero-length array (an upper bound of -1 gives 0 elements),
            ' because this operation sends no parameters.
            Dim results() As Object = Me.Invoke("HasSession", New Object(-1) {})
            ' Option Strict Off lets this CType convert the first reply value to Boolean; a value
            ' that cannot be converted would throw here.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub HasSessionAsync()
            Me.HasSessionAsync(Nothing)
        End Sub
        
        Public Overloads Sub HasSessionAsync(ByVal userState As Object)
            If (Me.HasSessionOperationCompleted Is Nothing) Then
                Me.HasSessionOperationCompleted = AddressOf Me.OnHasSessionOperationCompleted
            End If
            ' Also sends an empty argument array; only the operation name and the callback
            ' distinguish this request.
            Me.InvokeAsync("HasSession", New Object(-1) {}, Me.HasSessionOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasSessionOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasSessionCompleted(Me, New HasSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentity() As Identity
            ' Parameterless call whose single reply value is cast to Identity.
            Dim results() As Object = Me.Invoke("GetIdentity", New Object(-1) {})
            Return CType(results(0),Identity)
        End Function
        
        Public Overloads Sub GetIdentityAsync()
            Me.GetIdentityAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetIdentityAsync(ByVal userState As Object)
            If (Me.GetIdentityOperationCompleted Is Nothing) Then
                Me.GetIdentityOperationCompleted = AddressOf Me.OnGetIdentityOperationCompleted
            End If
            ' Completion is reported through GetIdentityCompleted with the same Results, Error,
            ' Cancelled and UserState fields as the other operations.
            Me.InvokeAsync("GetIdentity", New Object(-1) {}, Me.GetIdentityOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentityOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentityCompleted(Me, New GetIdentityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentities", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentities() As Identity()
            ' The reply's first value is a whole array of identities, which is why the cast below
            ' targets Identity() rather than Identity.
            Dim results() As Object = Me.Invoke("GetIdentities", New Object(-1) {})
            Return CType(results(0),Identity())
        End Function
        
        Public Overloads Sub GetIdentitiesAsync()
            Me.GetIdentitiesAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetIdentitiesAsync(ByVal userState As Object)
            If (Me.GetIdentitiesOperationCompleted Is Nothing) Then
                Me.GetIdentitiesOperationCompleted = AddressOf Me.OnGetIdentitiesOperationCompleted
            End If
            ' Started with no arguments; the identity array arrives at index 0 of the completion
            ' results.
            Me.InvokeAsync("GetIdentities", New Object(-1) {}, Me.GetIdentitiesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesCompleted(Me, New GetIdentitiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetIdentity(ByVal identity As Identity) As Boolean
            ' Sends one Identity object and returns the service's Boolean answer from the first
            ' reply value.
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
            ' Passes the identity and caller state on unchanged; the Boolean outcome is read from
            ' SetIdentityCompleted.
            Me.InvokeAsync("SetIdentity", New Object() {identity}, Me.SetIdentityOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetIdentityOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetIdentityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetIdentityCompleted(Me, New SetIdentityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SetIdentityById", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetIdentityById(ByVal identityId As System.Guid) As Boolean
            ' The Guid is boxed into the argument array and serialized as the single parameter.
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
            ' Asynchronous form of the by-id call; a Guid is a value type, so the array holds its
            ' own copy at the moment of the call.
            Me.InvokeAsync("SetIdentityById", New Object() {identityId}, Me.SetIdentityByIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetIdentityByIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetIdentityByIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetIdentityByIdCompleted(Me, New SetIdentityByIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentitiesWithCredential", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentitiesWithCredential(ByVal credential As Credential) As Identity()
            ' Sends a credential and returns the array of identities found in the first reply
            ' value.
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
            ' One-argument async form; its callback raises GetIdentitiesWithCredentialCompleted.
            Me.InvokeAsync("GetIdentitiesWithCredential", New Object() {credential}, Me.GetIdentitiesWithCredentialOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesWithCredentialOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesWithCredentialCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesWithCredentialCompleted(Me, New GetIdentitiesWithCredentialCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentitiesWithCredentialByService", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentitiesWithCredentialByService(ByVal credential As Credential, ByVal serviceId As Integer) As Identity()
            ' Arguments are matched to the method's parameters by position, so the array order
            ' credential then serviceId must match the signature above.
            Dim results() As Object = Me.Invoke("GetIdentitiesWithCredentialByService", New Object() {credential, serviceId})
            Return CType(results(0),Identity())
        End Function
        
        Public Overloads Sub GetIdentitiesWithCredentialByServiceAsync(ByVal credential As Credential, ByVal serviceId As Integer)
            ' Forwards both arguments and Nothing as userState.
            Me.GetIdentitiesWithCredentialByServiceAsync(credential, serviceId, Nothing)
        End Sub
        
        Public Overloads Sub GetIdentitiesWithCredentialByServiceAsync(ByVal credential As Credential, ByVal serviceId As Integer, ByVal userState As Object)
            If (Me.GetIdentitiesWithCredentialByServiceOperationCompleted Is Nothing) Then
                Me.GetIdentitiesWithCredentialByServiceOperationCompleted = AddressOf Me.OnGetIdentitiesWithCredentialByServiceOperationCompleted
            End If
            ' Uses the same two-element argument order as the blocking call.
            Me.InvokeAsync("GetIdentitiesWithCredentialByService", New Object() {credential, serviceId}, Me.GetIdentitiesWithCredentialByServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesWithCredentialByServiceOperationCompleted(ByVal arg As Object)
            ' As in the other handlers, nothing is raised when no listener is attached.
            If (Not (Me.GetIdentitiesWithCredentialByServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesWithCredentialByServiceCompleted(Me, New GetIdentitiesWithCredentialByServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call started with this userState; its completion event
        ''' still fires, with Cancelled set to True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an address points at a local development server, which drives the
        ''' automatic default-credentials behaviour in the constructor and the Url setter.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or an empty string counts as not local, so that no Uri is built from it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Building the Uri throws for a relative or malformed address, so an invalid Url stops
            ' both the constructor and the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
