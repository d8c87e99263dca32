' Wraps a remote SOAP authentication service as a client class whose methods each send one named
' operation over HTTP and turn the reply into typed values. Every operation comes in three forms:
' a blocking function that calls the base Invoke and casts the first returned element, a pair of
' Async subs that start InvokeAsync with a lazily created callback, and a private completion
' handler that wraps the base result in an operation-specific event-args object and raises a
' matching event. The endpoint address is read from application settings at construction. The Url
' and UseDefaultCredentials properties share a flag. Through that flag, default network
' credentials that were turned on automatically for a localhost endpoint are switched off when the
' address moves to a non-local one, unless the caller set them deliberately.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.Authenticate
    
    ''' <summary>
    ''' Client proxy for the binding named in the attribute. The base SoapHttpClientProtocol does
    ''' the XML serialization, the HTTP transport and the async bookkeeping, so this class only maps
    ''' each method to its SOAP action and parameter list. DebuggerStepThrough makes the debugger
    ''' step over its members, and the DesignerCategory value opens the class in the code editor
    ''' rather than a design surface.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AuthenticateSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Authenticate
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion delegates, one per operation, each created on that operation's first
        ''' async call and reused afterwards. InvokeAsync posts the finished call to this delegate
        ''' through the synchronization context captured when the call started, so the matching
        ''' event is raised on that context, for example a UI thread.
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
        ''' False only while default credentials were turned on automatically for a localhost
        ''' endpoint. Any write through the public UseDefaultCredentials property, or a non-local
        ''' endpoint at construction, sets it true, and from then on the Url setter never touches
        ''' credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from the project's settings entry, so pointing the client at
            ' another server means changing that setting or assigning Url afterwards. This
            ' assignment runs through the shadowing Url setter below.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_m24sevenoffice_Authenticate_Authenticate
            ' Example: a localhost URL on port 8080 passes the check (port 8080 is at least 1024,
            ' and the host is localhost), so default credentials are enabled. A remote host, or
            ' localhost on the default port 80, takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must follow the previous line. Assigning through the public
                ' UseDefaultCredentials setter sets the flag to true, so this line resets it to
                ' mark the credentials as automatic rather than caller-chosen.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local endpoint counts as explicitly configured, so later Url changes on
                ' this instance leave UseDefaultCredentials as it is.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that leaving an automatic localhost setup for another host also
        ''' drops the default credentials.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are cleared only when the current address is local, the credentials
                ' were enabled automatically, and the new address is not local. Example: the old
                ' address is localhost:8080 and the flag is false; a remote new address clears
                ' them, while localhost:9000 leaves them on. The new value is parsed only when the
                ' first two conditions hold, and a malformed value then throws before the base Url
                ' changes.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays false, because the
                    ' public setter would mark the value as explicit. Moving back to a local
                    ' address later does not switch credentials on again, since only the
                    ' constructor enables them.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any caller assignment, even of the value already in
        ''' place, is recorded as explicit and survives later Url changes.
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
        ''' One completion event per operation. Each fires only for calls started with the matching
        ''' Async method, and its args are built from the base InvokeCompletedEventArgs: the Results
        ''' array, any Error, the Cancelled flag and the userState the caller passed in.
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
        ''' Document/literal, wrapped: the request body is one element named after the operation in
        ''' the service namespace, with each parameter as a child element, and the first attribute
        ''' argument is sent as the SOAPAction header. Every operation below follows the same
        ''' pattern.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/Login", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal credential As Credential) As String
            ' Invoke serializes the parameter array in order and blocks until the reply arrives.
            ' It throws a SoapException when the server returns a fault, and a WebException on
            ' transport failure. Element 0 of the result holds the single return value.
            Dim results() As Object = Me.Invoke("Login", New Object() {credential})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as the state. The string result is delivered
        ''' only through LoginCompleted, never returned.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal credential As Credential)
            Me.LoginAsync(credential, Nothing)
        End Sub
        
        Public Overloads Sub LoginAsync(ByVal credential As Credential, ByVal userState As Object)
            ' Binds the completion delegate once per instance, on the first async Login. Every
            ' later call reuses the same delegate.
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            ' Returns at once; the base class runs the request in the background and later calls
            ' OnLoginOperationCompleted with an InvokeCompletedEventArgs.
            Me.InvokeAsync("Login", New Object() {credential}, Me.LoginOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' LoginCompletedEvent is the hidden backing field that VB declares for the
            ' LoginCompleted event. Testing it skips the cast and the args allocation when nobody
            ' has subscribed, so a call with no handler ends silently, even when it failed.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                ' The base class hands over its own completion args as Object, so this cast
                ' recovers Results, Error, Cancelled and UserState.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole Results array is passed on, in the same shape the synchronous Invoke
                ' returns.
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/HasSession", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasSession() As Boolean
            ' New Object(-1) {} is a zero-length array, because VB takes the upper bound and -1
            ' means no elements. The request element is therefore sent with no children.
            Dim results() As Object = Me.Invoke("HasSession", New Object(-1) {})
            ' Unboxes the deserialized flag from the reply's first element.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub HasSessionAsync()
            Me.HasSessionAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy delegate binding as LoginAsync, kept in its own field so that each operation
        ''' routes to its own handler and event.
        ''' </summary>
        Public Overloads Sub HasSessionAsync(ByVal userState As Object)
            If (Me.HasSessionOperationCompleted Is Nothing) Then
                Me.HasSessionOperationCompleted = AddressOf Me.OnHasSessionOperationCompleted
            End If
            Me.InvokeAsync("HasSession", New Object(-1) {}, Me.HasSessionOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasSessionOperationCompleted(ByVal arg As Object)
            ' Checks the backing field of HasSessionCompleted; without a subscriber the result of
            ' the async call is dropped.
            If (Not (Me.HasSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasSessionCompleted(Me, New HasSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentity() As Identity
            ' Parameterless call whose reply is deserialized into a new Identity instance on each
            ' invocation.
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
                ' Results is wrapped as-is; GetIdentityCompletedEventArgs decides how the Identity
                ' in element 0 is exposed to handlers.
                RaiseEvent GetIdentityCompleted(Me, New GetIdentityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentities", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentities() As Identity()
            ' Cast to an Identity array, whose length is whatever the reply contains.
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
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SetIdentity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetIdentity(ByVal identity As Identity) As Boolean
            ' Sends the whole Identity object, serialized by the XmlSerializer, as the only child
            ' of the request element.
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
            ' The single-element argument array must hold the same value as the synchronous form
            ' so that both paths send the same request.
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
            ' The XmlSerializer writes a Guid parameter in its standard hyphenated string form.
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
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentitiesWithCredential", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentitiesWithCredential(ByVal credential As Credential) As Identity()
            ' Combines a credential with an identity lookup in one call, returning an array like
            ' GetIdentities.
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
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIdentitiesWithCredentialByService", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIdentitiesWithCredentialByService(ByVal credential As Credential, ByVal serviceId As Integer) As Identity()
            ' The order of the argument array must match the method signature and the wrapped
            ' element order: credential first, then serviceId.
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
            ' Same two-element array, in the same order, as the synchronous form.
            Me.InvokeAsync("GetIdentitiesWithCredentialByService", New Object() {credential, serviceId}, Me.GetIdentitiesWithCredentialByServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIdentitiesWithCredentialByServiceOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIdentitiesWithCredentialByServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIdentitiesWithCredentialByServiceCompleted(Me, New GetIdentitiesWithCredentialByServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/AuthenticateClient", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AuthenticateClient(ByVal auth As AuthenticationItem) As Boolean
            ' Sends an AuthenticationItem and returns the server's Boolean answer. A SOAP fault is
            ' thrown, not returned as False.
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
            ' Only the auth item goes into the array; userState stays on the client for
            ' correlation and is never sent.
            Me.InvokeAsync("AuthenticateClient", New Object() {auth}, Me.AuthenticateClientOperationCompleted, userState)
        End Sub
        
        Private Sub OnAuthenticateClientOperationCompleted(ByVal arg As Object)
            If (Not (Me.AuthenticateClientCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AuthenticateClientCompleted(Me, New AuthenticateClientCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/HaveSession", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HaveSession() As Boolean
            ' A separate server operation from HasSession with the same shape; on the client they
            ' are two distinct SOAP actions, not aliases.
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
            Me.InvokeAsync("HaveSession", New Object(-1) {}, Me.HaveSessionOperationCompleted, userState)
        End Sub
        
        Private Sub OnHaveSessionOperationCompleted(ByVal arg As Object)
            If (Not (Me.HaveSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HaveSessionCompleted(Me, New HaveSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/AuthenticateCommunity", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AuthenticateCommunity(ByVal auth As AuthenticationItem) As Boolean
            ' Same parameter type and return shape as AuthenticateClient, but it posts to a
            ' different SOAP action.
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
            Me.InvokeAsync("AuthenticateCommunity", New Object() {auth}, Me.AuthenticateCommunityOperationCompleted, userState)
        End Sub
        
        Private Sub OnAuthenticateCommunityOperationCompleted(ByVal arg As Object)
            If (Not (Me.AuthenticateCommunityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AuthenticateCommunityCompleted(Me, New AuthenticateCommunityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetPassportList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPassportList() As PassportItem()
            ' Returns a PassportItem array deserialized from the reply.
            Dim results() As Object = Me.Invoke("GetPassportList", New Object(-1) {})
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
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/ChoosePassport", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChoosePassport(ByVal pi As PassportItem) As Boolean
            ' Sends the pi item back to the server as the single parameter and returns its Boolean
            ' reply.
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
            ' The pi argument is captured in the array now, so changes made to that object after
            ' this call may or may not reach the request, depending on when the background send
            ' serializes it.
            Me.InvokeAsync("ChoosePassport", New Object() {pi}, Me.ChoosePassportOperationCompleted, userState)
        End Sub
        
        Private Sub OnChoosePassportOperationCompleted(ByVal arg As Object)
            If (Not (Me.ChoosePassportCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ChoosePassportCompleted(Me, New ChoosePassportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/MyPassport", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MyPassport() As PassportItem
            ' Parameterless call returning one PassportItem, deserialized fresh on each call.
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
            Me.InvokeAsync("MyPassport", New Object(-1) {}, Me.MyPassportOperationCompleted, userState)
        End Sub
        
        Private Sub OnMyPassportOperationCompleted(ByVal arg As Object)
            If (Not (Me.MyPassportCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MyPassportCompleted(Me, New MyPassportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base, which finds the pending async call started with this same
        ''' userState object and cancels it. That call's completion handler then runs with Cancelled
        ''' set, so its event still fires when it has a subscriber.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as local when its host name is localhost in any letter case and its
        ''' port is 1024 or above. Both the constructor and the Url setter depend on this test.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing returns False before any parsing is attempted.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri requires an absolute URI string and throws UriFormatException otherwise, so
            ' a relative or malformed address makes the calling constructor or Url setter throw.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
