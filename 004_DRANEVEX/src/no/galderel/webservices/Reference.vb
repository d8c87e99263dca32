' Client proxy for a SOAP e-mail service, together with the XML types it exchanges, offering a
' send with tracking and a send without it. Each operation has a blocking call and an Async pair.
' The blocking call packs its arguments into an object array for Invoke and casts element 0 of the
' reply. The Async pair hands the same array to InvokeAsync with a callback cached on first use,
' and that callback wraps the library's completion data in a typed event argument whose Result
' rethrows any failure. The constructor reads the endpoint from application settings, and the Url
' and UseDefaultCredentials properties share a flag so that a local test endpoint's default
' credentials are dropped when the client is pointed elsewhere.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.webservices
    
    ''' <summary>
    ''' The URL, the credential flag and the cached callbacks all live on the instance and are
    ''' reused by every call made through it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EmailTrackingSoap", [Namespace]:="http://WebServices.GaldeRel.no/WebServices")>  _
    Public Class EmailTracking
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Delegate created on the first SendEmailWithoutTrackingAsync call and reused afterwards,
        ''' so later calls pass the same callback to InvokeAsync.
        ''' </summary>
        Private SendEmailWithoutTrackingOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached callback for SendEmailAsync, filled lazily in the same way.
        ''' </summary>
        Private SendEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has set credentials, or when the URL was not local at construction;
        ''' while False, moving the URL from a local endpoint to a remote one switches default
        ''' credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter, but the base URL is still unset here, so that
            ' setter's credential check cannot fire.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_webservices_EmailTracking
            ' For a localhost endpoint on port 1024 or above, default credentials are turned on
            ' and the flag is then reset, because the UseDefaultCredentials setter has just marked
            ' it explicit; if the reset came first, a later Url change would never clear the
            ' credentials.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local endpoint counts as explicitly configured, so later Url changes leave
                ' the credentials alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that every assignment passes through the credential check below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the client is built for localhost on port 8080, no caller touches
                ' credentials, and the URL is then set to a remote host; the old URL is local, the
                ' flag is False and the new URL is not local, so default credentials are switched
                ' off before the new URL is stored.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any caller's assignment also marks the choice as
        ''' explicit, which stops the Url setter from overriding it.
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
        
        '''<remarks/>
        Public Event SendEmailWithoutTrackingCompleted As SendEmailWithoutTrackingCompletedEventHandler
        
        '''<remarks/>
        Public Event SendEmailCompleted As SendEmailCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://WebServices.GaldeRel.no/WebServices/SendEmailWithoutTracking", RequestNamespace:="http://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="http://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendEmailWithoutTracking(ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment) As SendEmailReturn
            ' Blocks until the reply arrives; the array elements map to the request elements in
            ' the order listed, so the array must match the parameter list, and a SOAP fault
            ' surfaces here as an exception.
            Dim results() As Object = Me.Invoke("SendEmailWithoutTracking", New Object() {Password, From, Name, Recipient, Subject, Body, Attachments})
            ' The wrapped reply carries the return value as its only element, index 0.
            Return CType(results(0),SendEmailReturn)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SendEmailWithoutTrackingAsync(ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment)
            ' Starts the call without a userState, so the completed event reports UserState as
            ' Nothing.
            Me.SendEmailWithoutTrackingAsync(Password, From, Name, Recipient, Subject, Body, Attachments, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SendEmailWithoutTrackingAsync(ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment, ByVal userState As Object)
            ' Creates the callback only once per instance.
            If (Me.SendEmailWithoutTrackingOperationCompleted Is Nothing) Then
                Me.SendEmailWithoutTrackingOperationCompleted = AddressOf Me.OnSendEmailWithoutTrackingOperationCompleted
            End If
            ' Returns at once; the library runs the request and later calls the callback, passing
            ' userState through to the event.
            Me.InvokeAsync("SendEmailWithoutTracking", New Object() {Password, From, Name, Recipient, Subject, Body, Attachments}, Me.SendEmailWithoutTrackingOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendEmailWithoutTrackingOperationCompleted(ByVal arg As Object)
            ' SendEmailWithoutTrackingCompletedEvent is the event's hidden backing field; with no
            ' handler attached, the result, including any error, is discarded.
            If (Not (Me.SendEmailWithoutTrackingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies results, error, cancellation and user state into the typed argument,
                ' which postpones the failure check until Result is read.
                RaiseEvent SendEmailWithoutTrackingCompleted(Me, New SendEmailWithoutTrackingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://WebServices.GaldeRel.no/WebServices/SendEmail", RequestNamespace:="http://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="http://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendEmail(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment) As SendEmailReturn
            ' Same shape as SendEmailWithoutTracking, but the request carries a licence number and
            ' has no sender address or name.
            Dim results() As Object = Me.Invoke("SendEmail", New Object() {LicenceNo, Password, Recipient, Subject, Body, Attachments})
            Return CType(results(0),SendEmailReturn)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SendEmailAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment)
            Me.SendEmailAsync(LicenceNo, Password, Recipient, Subject, Body, Attachments, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SendEmailAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment, ByVal userState As Object)
            ' Same lazy, once-per-instance callback setup as the untracked send.
            If (Me.SendEmailOperationCompleted Is Nothing) Then
                Me.SendEmailOperationCompleted = AddressOf Me.OnSendEmailOperationCompleted
            End If
            Me.InvokeAsync("SendEmail", New Object() {LicenceNo, Password, Recipient, Subject, Body, Attachments}, Me.SendEmailOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendEmailOperationCompleted(ByVal arg As Object)
            ' As above, nothing is raised and the outcome is dropped when no handler is attached.
            If (Not (Me.SendEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendEmailCompleted(Me, New SendEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class; to cancel a call, pass the same userState object that
            ' was given to its Async method.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only for host localhost, compared ignoring case, on a port of 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or the empty string counts as not local and never reaches the Uri
            ' constructor.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes this constructor throw, and the exception comes
            ' out of the proxy constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost on port 8080 gives True, while localhost on port 80, or another
            ' host on port 8080, gives False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34230"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://WebServices.GaldeRel.no/WebServices")>  _
    Public Class EmailAttachment
        
        ''' <summary>
        ''' Raw attachment bytes, sent through the Data property as base64 text in the XML.
        ''' </summary>
        Private dataField() As Byte
        
        Private nameField As String
        
        ''' <summary>
        ''' Identifier sent with the attachment as a GUID-formatted string element.
        ''' </summary>
        Private guidField As System.Guid
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public Property Data() As Byte()
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Guid() As System.Guid
            Get
                Return Me.guidField
            End Get
            Set
                Me.guidField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SendEmailWithoutTrackingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply array handed over by the proxy's callback; only element 0 is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as the proxy callback, creates these
        ''' arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SendEmailReturn
            Get
                ' Throws if the call failed or was cancelled, wrapping a failure in a
                ' TargetInvocationException, so handlers should check Error and Cancelled before
                ' reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SendEmailReturn)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SendEmailCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply array for SendEmail, read the same way as in the untracked variant.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SendEmailReturn
            Get
                ' Same failure rule as above: reading Result after an error or a cancellation
                ' throws rather than returning Nothing.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SendEmailReturn)
            End Get
        End Property
    End Class
End Namespace
