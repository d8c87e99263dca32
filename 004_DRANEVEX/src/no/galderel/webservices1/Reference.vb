' Client proxy for a relay web service that moves Command objects, identified by a licence number
' and a GUID key, together with the XML types it uses. ExecuteCommand returns a Command,
' PlaceCommand submits one and gets bytes back, and SendResult posts a Command and receives no
' payload. Each operation has a blocking form built on Invoke and Async forms built on InvokeAsync
' with a callback cached on first use. The callbacks wrap the library's completion data in typed
' arguments whose Result rethrows a failure; SendResult is the exception and raises plain
' AsyncCompletedEventArgs. As with the e-mail client, the constructor reads the endpoint from
' settings, and a shared flag lets the Url setter drop default credentials when the client leaves
' a local endpoint.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.webservices1
    
    ''' <summary>
    ''' Instance state (URL, credential flag, three cached callbacks) is shared by every call made
    ''' through one object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="RelayServerSoap", [Namespace]:="https://WebServices.GaldeRel.no/WebServices")>  _
    Public Class RelayServer
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback for ExecuteCommandAsync, created on first use and reused afterwards.
        ''' </summary>
        Private ExecuteCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Callback for SendResultAsync, created lazily in the same way.
        ''' </summary>
        Private SendResultOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Callback for PlaceCommandAsync, created lazily in the same way.
        ''' </summary>
        Private PlaceCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on automatically for a local endpoint;
        ''' any caller assignment or a non-local start sets it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The base URL is still unset at this point, so the shadowed setter's credential check
            ' cannot trigger.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_webservices1_RelayServer
            ' The flag is reset after setting UseDefaultCredentials, because that setter marks it
            ' explicit; reversing the two lines would stop the Url setter from ever clearing the
            ' credentials.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote endpoint at construction is treated as explicitly configured.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when all three hold: the old URL is local,
                ' the credentials were never set by a caller, and the new URL is not local.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment here marks the setting as explicit, protecting it from the Url setter.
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
        Public Event ExecuteCommandCompleted As ExecuteCommandCompletedEventHandler
        
        '''<remarks/>
        Public Event SendResultCompleted As SendResultCompletedEventHandler
        
        '''<remarks/>
        Public Event PlaceCommandCompleted As PlaceCommandCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://WebServices.GaldeRel.no/WebServices/ExecuteCommand", RequestNamespace:="https://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="https://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteCommand(ByVal licenceNo As String, ByVal key As System.Guid) As Command
            ' Blocks until the reply arrives; the key travels as a GUID string, and a SOAP fault
            ' surfaces here as an exception.
            Dim results() As Object = Me.Invoke("ExecuteCommand", New Object() {licenceNo, key})
            ' Element 0 of the wrapped reply holds the deserialized Command.
            Return CType(results(0),Command)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ExecuteCommandAsync(ByVal licenceNo As String, ByVal key As System.Guid)
            ' No userState is given, so the completed event reports UserState as Nothing.
            Me.ExecuteCommandAsync(licenceNo, key, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ExecuteCommandAsync(ByVal licenceNo As String, ByVal key As System.Guid, ByVal userState As Object)
            ' Creates the callback once per instance, then reuses it.
            If (Me.ExecuteCommandOperationCompleted Is Nothing) Then
                Me.ExecuteCommandOperationCompleted = AddressOf Me.OnExecuteCommandOperationCompleted
            End If
            ' Returns immediately; the result arrives later through the callback.
            Me.InvokeAsync("ExecuteCommand", New Object() {licenceNo, key}, Me.ExecuteCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteCommandOperationCompleted(ByVal arg As Object)
            ' With no ExecuteCommandCompleted handler attached, the reply and any error are
            ' dropped.
            If (Not (Me.ExecuteCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteCommandCompleted(Me, New ExecuteCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://WebServices.GaldeRel.no/WebServices/SendResult", RequestNamespace:="https://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="https://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SendResult(ByVal command As Command)
            ' The returned array is ignored because the operation has no return value, but a
            ' failure still throws.
            Me.Invoke("SendResult", New Object() {command})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SendResultAsync(ByVal command As Command)
            Me.SendResultAsync(command, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SendResultAsync(ByVal command As Command, ByVal userState As Object)
            ' Same lazy callback setup as the other operations.
            If (Me.SendResultOperationCompleted Is Nothing) Then
                Me.SendResultOperationCompleted = AddressOf Me.OnSendResultOperationCompleted
            End If
            Me.InvokeAsync("SendResult", New Object() {command}, Me.SendResultOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendResultOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendResultCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' There is no result to carry, so the base AsyncCompletedEventArgs is enough, and
                ' its Error and Cancelled still report the outcome.
                RaiseEvent SendResultCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://WebServices.GaldeRel.no/WebServices/PlaceCommand", RequestNamespace:="https://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="https://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlaceCommand(ByVal licenceNo As String, ByVal key As System.Guid, ByVal Command As Command) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Argument order matches the request elements: licence number, key, then the Command.
            Dim results() As Object = Me.Invoke("PlaceCommand", New Object() {licenceNo, key, Command})
            ' Element 0 is base64Binary in the reply and reaches this line already decoded into a
            ' byte array.
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub PlaceCommandAsync(ByVal licenceNo As String, ByVal key As System.Guid, ByVal Command As Command)
            Me.PlaceCommandAsync(licenceNo, key, Command, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PlaceCommandAsync(ByVal licenceNo As String, ByVal key As System.Guid, ByVal Command As Command, ByVal userState As Object)
            ' Callback created on first use and reused afterwards.
            If (Me.PlaceCommandOperationCompleted Is Nothing) Then
                Me.PlaceCommandOperationCompleted = AddressOf Me.OnPlaceCommandOperationCompleted
            End If
            ' Passes userState through so the completed handler can match the reply to this call.
            Me.InvokeAsync("PlaceCommand", New Object() {licenceNo, key, Command}, Me.PlaceCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnPlaceCommandOperationCompleted(ByVal arg As Object)
            ' Nothing is raised and the outcome is discarded when no handler is attached.
            If (Not (Me.PlaceCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlaceCommandCompleted(Me, New PlaceCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class; only a call started with the same userState object is
            ' affected.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Same test as in the e-mail client: host localhost, ignoring case, on a port of 1024 or
        ''' higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Throws on a relative or malformed URL, so a bad settings value fails while the proxy
            ' is being constructed.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost on port 5000 gives True, and localhost on port 443 gives False.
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
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://WebServices.GaldeRel.no/WebServices")>  _
    Public Class Command
        
        ''' <summary>
        ''' Sent as an integer element; this class places no range or meaning on the value.
        ''' </summary>
        Private commandTypeField As Integer
        
        ''' <summary>
        ''' Payload bytes, written as base64 text by the Data property.
        ''' </summary>
        Private dataField() As Byte
        
        ''' <summary>
        ''' Identifier carried with the command as a GUID-formatted string element.
        ''' </summary>
        Private guidField As System.Guid
        
        '''<remarks/>
        Public Property CommandType() As Integer
            Get
                Return Me.commandTypeField
            End Get
            Set
                Me.commandTypeField = value
            End Set
        End Property
        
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
    Public Class ExecuteCommandCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply array from the proxy callback; only element 0, the Command, is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly builds these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Command
            Get
                ' Throws a TargetInvocationException if the call failed, and throws if it was
                ' cancelled, before any cast is tried.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Command)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PlaceCommandCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply array for PlaceCommand; element 0 holds the decoded bytes.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Byte()
            Get
                ' Same rule: reading Result after an error or a cancellation throws instead of
                ' returning Nothing.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
End Namespace
