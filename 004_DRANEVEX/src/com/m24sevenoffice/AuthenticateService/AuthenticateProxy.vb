' Wraps a remote SOAP authentication service in a client class built on SoapHttpClientProtocol.
' Each operation has a blocking method that passes its arguments to Invoke in wire order and casts
' the first result, plus two Async overloads that pass the same arguments to InvokeAsync with a
' callback created on first use. That callback repackages the InvokeCompletedEventArgs into an
' operation-specific args object and raises the matching Completed event, but only when a handler
' is attached. The constructor takes the endpoint from application settings. The shadowing Url and
' UseDefaultCredentials properties share one flag, so default credentials switched on
' automatically for a localhost endpoint are switched off again when the URL moves elsewhere,
' unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace com.m24sevenoffice.AuthenticateService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AuthenticateSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class Authenticate
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' These nine callback fields, one per operation, stay Nothing until that operation's first
        ''' async call creates the delegate; later calls reuse it.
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
        ''' True once UseDefaultCredentials has been assigned through this class, or when the
        ''' constructor's endpoint was not local; False only while default credentials are the
        ''' constructor's automatic choice for a localhost endpoint.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The order in the local branch matters, because assigning UseDefaultCredentials through
        ''' the shadowing property also sets the flag to True.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Me.Url goes through the shadowing setter while the flag is still False, so that
            ' setter only drops default credentials if the base URL before this assignment was
            ' itself a localhost one.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_com_m24sevenoffice_api_Authenticate
            ' A localhost endpoint on a port of 1024 or higher gets the current Windows
            ' credentials automatically; any other endpoint leaves UseDefaultCredentials at the
            ' base class default.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the line above, whose property setter has just set the flag
                ' to True; resetting it marks the credential choice as automatic so the Url setter
                ' may undo it later.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local starting endpoint the flag is True, so no later Url change will
                ' ever alter UseDefaultCredentials on its own.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that changing the endpoint can also withdraw automatically granted
        ''' default credentials.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False; going through the
                    ' shadowing property would wrongly mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored whether or not credentials changed, and it takes effect
                ' for calls started after this point.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that every assignment, even one that repeats the current
        ''' value, records an explicit caller choice and protects it from the Url setter.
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
        ''' The nine Completed events are raised only for calls started through the Async methods;
        ''' blocking calls return their result directly and never raise them.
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
        
        ''' <summary>
        ''' The attribute fixes the SOAPAction header and the literal, wrapped document layout.
        ''' Invoke uses it together with the method name, so renaming this method or its parameter
        ''' changes the request on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/AuthenticateByToken", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AuthenticateByToken(ByVal token As Token) As Passport
            ' Invoke blocks until the response arrives and throws on SOAP faults or transport
            ' errors. results(0) holds the deserialized return value.
            Dim results() As Object = Me.Invoke("AuthenticateByToken", New Object() {token})
            Return CType(results(0),Passport)
        End Function
        
        ''' <summary>
        ''' Delegates with a Nothing user state, so the call can only be matched by
        ''' CancelAsync(Nothing).
        ''' </summary>
        Public Overloads Sub AuthenticateByTokenAsync(ByVal token As Token)
            Me.AuthenticateByTokenAsync(token, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState is passed through untouched and comes back in the event args, which lets a
        ''' handler tell overlapping calls apart.
        ''' </summary>
        Public Overloads Sub AuthenticateByTokenAsync(ByVal token As Token, ByVal userState As Object)
            If (Me.AuthenticateByTokenOperationCompleted Is Nothing) Then
                Me.AuthenticateByTokenOperationCompleted = AddressOf Me.OnAuthenticateByTokenOperationCompleted
            End If
            ' Returns at once; the callback later runs through the event-based async machinery,
            ' normally on the synchronization context that was current when this call was made.
            Me.InvokeAsync("AuthenticateByToken", New Object() {token}, Me.AuthenticateByTokenOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' When no handler is attached the outcome, including any error, is dropped silently.
        ''' </summary>
        Private Sub OnAuthenticateByTokenOperationCompleted(ByVal arg As Object)
            ' AuthenticateByTokenCompletedEvent is the hidden delegate field Visual Basic creates
            ' for the event, and it is Nothing while no handler is attached.
            If (Not (Me.AuthenticateByTokenCompletedEvent) Is Nothing) Then
                ' The event args object passed by the async machinery is always an
                ' InvokeCompletedEventArgs, so the cast holds.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AuthenticateByTokenCompleted(Me, New AuthenticateByTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the credential object and returns the string the service replies with; its meaning
        ''' is defined by the service, not by this client.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/Login", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal credential As Credential) As String
            Dim results() As Object = Me.Invoke("Login", New Object() {credential})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Same shape as the other Async pairs, with the credential as the only wire argument.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal credential As Credential)
            Me.LoginAsync(credential, Nothing)
        End Sub
        
        Public Overloads Sub LoginAsync(ByVal credential As Credential, ByVal userState As Object)
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            Me.InvokeAsync("Login", New Object() {credential}, Me.LoginOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises LoginCompleted only when a handler is attached; otherwise the result is
        ''' discarded.
        ''' </summary>
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments, so the reply depends only on the request itself and the protocol
        ''' settings of this client instance.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/HasSession", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasSession() As Boolean
            ' New Object(-1) {} is a zero-length array, the argument list for an operation without
            ' parameters.
            Dim results() As Object = Me.Invoke("HasSession", New Object(-1) {})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub HasSessionAsync()
            Me.HasSessionAsync(Nothing)
        End Sub
        
        Public Overloads Sub HasSessionAsync(ByVal userState As Object)
            If (Me.HasSessionOperationCompleted Is Nothing) Then
                Me.HasSessionOperationCompleted = AddressOf Me.OnHasSessionOperationCompleted
            End If
            Me.InvokeAsync("HasSession", New Object(-1) {}, Me.HasSessionOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasSessionOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasSessionCompleted(Me, New HasSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the service's single current Identity object, deserialized from the response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentity() As Identity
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
            Me.InvokeAsync("GetIdentity", New Object(-1) {}, Me.GetIdentityOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentityOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentityCompleted(Me, New GetIdentityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The reply is deserialized into an Identity array, and the cast converts results(0) to
        ''' that array type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentities", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentities() As Identity()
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
            Me.InvokeAsync("GetIdentities", New Object(-1) {}, Me.GetIdentitiesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesCompleted(Me, New GetIdentitiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The Identity object is serialized into the request, and the service's Boolean reply is
        ''' returned as is.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetIdentity(ByVal identity As Identity) As Boolean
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
        ''' The Guid is boxed into the argument array and serialized as the identityId element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SetIdentityById", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetIdentityById(ByVal identityId As System.Guid) As Boolean
            ' Selects an identity by its identifier instead of sending a whole Identity object.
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
            Me.InvokeAsync("SetIdentityById", New Object() {identityId}, Me.SetIdentityByIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetIdentityByIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetIdentityByIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetIdentityByIdCompleted(Me, New SetIdentityByIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike GetIdentities, the credential travels with the request, so the caller supplies it
        ''' per call.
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
        ''' The argument array order credential, serviceId must match the parameter order of this
        ''' method, because Invoke maps array entries to parameters by position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentitiesWithCredentialByService", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentitiesWithCredentialByService(ByVal credential As Credential, ByVal serviceId As Integer) As Identity()
            Dim results() As Object = Me.Invoke("GetIdentitiesWithCredentialByService", New Object() {credential, serviceId})
            Return CType(results(0),Identity())
        End Function
        
        Public Overloads Sub GetIdentitiesWithCredentialByServiceAsync(ByVal credential As Credential, ByVal serviceId As Integer)
            ' Passes Nothing as the user state, so only CancelAsync(Nothing) can target this call.
            Me.GetIdentitiesWithCredentialByServiceAsync(credential, serviceId, Nothing)
        End Sub
        
        Public Overloads Sub GetIdentitiesWithCredentialByServiceAsync(ByVal credential As Credential, ByVal serviceId As Integer, ByVal userState As Object)
            If (Me.GetIdentitiesWithCredentialByServiceOperationCompleted Is Nothing) Then
                Me.GetIdentitiesWithCredentialByServiceOperationCompleted = AddressOf Me.OnGetIdentitiesWithCredentialByServiceOperationCompleted
            End If
            ' serviceId is boxed as an Integer alongside the credential, in the same order as in
            ' the blocking call.
            Me.InvokeAsync("GetIdentitiesWithCredentialByService", New Object() {credential, serviceId}, Me.GetIdentitiesWithCredentialByServiceOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Like the other completion callbacks, it builds its args from Results, Error, Cancelled
        ''' and UserState in that order.
        ''' </summary>
        Private Sub OnGetIdentitiesWithCredentialByServiceOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesWithCredentialByServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesWithCredentialByServiceCompleted(Me, New GetIdentitiesWithCredentialByServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels a pending async call whose user state matches the given object; calls started
        ''' without a user state are matched by Nothing.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Answers True only for a localhost host with a port of 1024 or higher; it does no file
        ''' system check of any kind. A Nothing URL returns False before any parsing.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes the Uri constructor throw UriFormatException,
            ' which propagates to the constructor or the Url setter that called this function.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
