' Client proxy for a SOAP e-mail service with three operations: sending without tracking, sending
' with tracking, and resending an earlier message by id. Each operation has a blocking method that
' passes its arguments to Invoke in declared order and casts the first result to SendEmailReturn.
' Each also has two Async overloads that start InvokeAsync and later raise a matching Completed
' event through a callback delegate created on first use. The constructor takes the endpoint from
' application settings. The shadowed Url and UseDefaultCredentials properties share a flag that
' decides whether Windows credentials stay on when the address moves away from localhost.
' EmailAttachment is the serializable shape used for the attachment arrays.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.webservices
    
    ''' <summary>
    ''' The binding attribute sets the binding name and XML namespace; each method's
    ''' SoapDocumentMethod attribute adds the SOAPAction and wrapper namespaces for that call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EmailTrackingSoap", [Namespace]:="http://WebServices.GaldeRel.no/WebServices")>  _
    Public Class EmailTracking
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One callback delegate per operation, created on the first async call of that operation
        ''' and reused by later ones.
        ''' </summary>
        Private SendEmailWithoutTrackingOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReSendEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has set UseDefaultCredentials, or when the starting address is not
        ''' local. While it is False, moving Url off localhost switches default credentials back
        ''' off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigns through the shadowing Url property below, using the value the settings hold
            ' when the object is built.
            Me.Url = Global.PELLANOR.Settings.Default.PELLANOR_no_galderel_webservices_EmailTracking
            ' A localhost address on port 1024 or above turns Windows credentials on without
            ' counting as an explicit choice. Any other address marks the choice as already made,
            ' so later Url changes leave credentials alone.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides the base Url, so only assignments made through this class run the
        ''' credential check. Code holding the object as SoapHttpClientProtocol reaches the base
        ''' property and skips it.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment, even of the current value, counts as explicit and stops the Url
                ' setter from changing credentials.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event SendEmailWithoutTrackingCompleted As SendEmailWithoutTrackingCompletedEventHandler
        
        Public Event SendEmailCompleted As SendEmailCompletedEventHandler
        
        Public Event ReSendEmailCompleted As ReSendEmailCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://WebServices.GaldeRel.no/WebServices/SendEmailWithoutTracking", RequestNamespace:="http://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="http://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendEmailWithoutTracking(ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment, ByVal LicenceNo As String, ByVal cc As String, ByVal bcc As String) As SendEmailReturn
            ' Invoke finds this method by name and serializes the array as its parameters, so the
            ' array order must match the parameter list. results(0) holds the response
            ' deserialized as SendEmailReturn. SOAP faults and transport errors surface as
            ' exceptions from Invoke.
            Dim results() As Object = Me.Invoke("SendEmailWithoutTracking", New Object() {Password, From, Name, Recipient, Subject, Body, Attachments, LicenceNo, cc, bcc})
            Return CType(results(0),SendEmailReturn)
        End Function
        
        Public Overloads Sub SendEmailWithoutTrackingAsync(ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment, ByVal LicenceNo As String, ByVal cc As String, ByVal bcc As String)
            ' Starts the call with Nothing as userState.
            Me.SendEmailWithoutTrackingAsync(Password, From, Name, Recipient, Subject, Body, Attachments, LicenceNo, cc, bcc, Nothing)
        End Sub
        
        Public Overloads Sub SendEmailWithoutTrackingAsync(ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment, ByVal LicenceNo As String, ByVal cc As String, ByVal bcc As String, ByVal userState As Object)
            ' Created once, so every later call shares the same delegate instance.
            If (Me.SendEmailWithoutTrackingOperationCompleted Is Nothing) Then
                Me.SendEmailWithoutTrackingOperationCompleted = AddressOf Me.OnSendEmailWithoutTrackingOperationCompleted
            End If
            ' Returns at once; the outcome, including any error or cancellation, arrives only
            ' through SendEmailWithoutTrackingCompleted.
            Me.InvokeAsync("SendEmailWithoutTracking", New Object() {Password, From, Name, Recipient, Subject, Body, Attachments, LicenceNo, cc, bcc}, Me.SendEmailWithoutTrackingOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendEmailWithoutTrackingOperationCompleted(ByVal arg As Object)
            ' SendEmailWithoutTrackingCompletedEvent is the hidden backing field of the event;
            ' checking it skips building event arguments when nobody listens. arg is the
            ' InvokeCompletedEventArgs that InvokeAsync passes to the callback.
            If (Not (Me.SendEmailWithoutTrackingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendEmailWithoutTrackingCompleted(Me, New SendEmailWithoutTrackingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://WebServices.GaldeRel.no/WebServices/SendEmail", RequestNamespace:="http://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="http://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendEmail(ByVal LicenceNo As String, ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment) As SendEmailReturn
            ' Same pattern as SendEmailWithoutTracking, but LicenceNo comes first and there is no
            ' cc or bcc; the array follows this method's own parameter order.
            Dim results() As Object = Me.Invoke("SendEmail", New Object() {LicenceNo, Password, From, Name, Recipient, Subject, Body, Attachments})
            Return CType(results(0),SendEmailReturn)
        End Function
        
        Public Overloads Sub SendEmailAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment)
            Me.SendEmailAsync(LicenceNo, Password, From, Name, Recipient, Subject, Body, Attachments, Nothing)
        End Sub
        
        Public Overloads Sub SendEmailAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments() As EmailAttachment, ByVal userState As Object)
            ' Lazily created for the same reason as the other operations' callbacks.
            If (Me.SendEmailOperationCompleted Is Nothing) Then
                Me.SendEmailOperationCompleted = AddressOf Me.OnSendEmailOperationCompleted
            End If
            ' The result reaches callers only through SendEmailCompleted.
            Me.InvokeAsync("SendEmail", New Object() {LicenceNo, Password, From, Name, Recipient, Subject, Body, Attachments}, Me.SendEmailOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendEmailOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards results, error, cancellation flag and userState unchanged to
                ' SendEmailCompletedEventArgs.
                RaiseEvent SendEmailCompleted(Me, New SendEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://WebServices.GaldeRel.no/WebServices/ReSendEmail", RequestNamespace:="http://WebServices.GaldeRel.no/WebServices", ResponseNamespace:="http://WebServices.GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReSendEmail(ByVal UserId As Integer, ByVal Password As String, ByVal EmailId As Integer) As SendEmailReturn
            ' Sends the two integer ids with the password and casts the first result the same way
            ' as the send calls.
            Dim results() As Object = Me.Invoke("ReSendEmail", New Object() {UserId, Password, EmailId})
            Return CType(results(0),SendEmailReturn)
        End Function
        
        Public Overloads Sub ReSendEmailAsync(ByVal UserId As Integer, ByVal Password As String, ByVal EmailId As Integer)
            Me.ReSendEmailAsync(UserId, Password, EmailId, Nothing)
        End Sub
        
        Public Overloads Sub ReSendEmailAsync(ByVal UserId As Integer, ByVal Password As String, ByVal EmailId As Integer, ByVal userState As Object)
            ' Created on the first resend so repeated resends reuse one delegate.
            If (Me.ReSendEmailOperationCompleted Is Nothing) Then
                Me.ReSendEmailOperationCompleted = AddressOf Me.OnReSendEmailOperationCompleted
            End If
            ' The result reaches callers only through ReSendEmailCompleted.
            Me.InvokeAsync("ReSendEmail", New Object() {UserId, Password, EmailId}, Me.ReSendEmailOperationCompleted, userState)
        End Sub
        
        Private Sub OnReSendEmailOperationCompleted(ByVal arg As Object)
            ' Skips building event arguments when no handler is attached to ReSendEmailCompleted.
            If (Not (Me.ReSendEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReSendEmailCompleted(Me, New ReSendEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call that was started with the same userState; its Completed
        ''' event then reports it as cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Data holder that XmlSerializer writes as elements in the service namespace when an
    ''' attachment array is sent; its public properties are the serialized members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1064.2"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://WebServices.GaldeRel.no/WebServices")>  _
    Public Class EmailAttachment
        
        Private attachmentTypeField As AttachmentTypeEnum
        
        Private attachmentIdField As Integer
        
        Private dataField() As Byte
        
        Private nameField As String
        
        Private guidField As System.Guid
        
        Public Property AttachmentType() As AttachmentTypeEnum
            Get
                Return Me.attachmentTypeField
            End Get
            Set
                Me.attachmentTypeField = value
            End Set
        End Property
        
        Public Property AttachmentId() As Integer
            Get
                Return Me.attachmentIdField
            End Get
            Set
                Me.attachmentIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized as base64 text, so the bytes take about a third more space on the wire.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public Property Data() As Byte()
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
            End Set
        End Property
        
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property Guid() As System.Guid
            Get
                Return Me.guidField
            End Get
            Set
                Me.guidField = value
            End Set
        End Property
    End Class
    
End Namespace
