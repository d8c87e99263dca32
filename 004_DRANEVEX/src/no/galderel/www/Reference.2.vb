' Provides a SOAP client for a remote SMS service. The SMS class turns each remote operation into
' a blocking method and a pair of asynchronous overloads, and the other classes carry the replies
' through XML serialization. A blocking call packs its arguments into an object array in parameter
' order, sends it through the inherited Invoke, and casts element 0 of the reply. An asynchronous
' call caches one completion delegate per operation and passes it to InvokeAsync; the callback
' then wraps the outcome in a matching CompletedEventArgs class, whose Result getter rethrows any
' error or cancellation. The Url and UseDefaultCredentials properties share a flag, so default
' credentials that were switched on automatically for a localhost endpoint on a high port are
' switched off again when the address moves elsewhere, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace no.galderel.www
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SMSSoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class SMS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Builds a client aimed at the endpoint stored in application settings. The credential
        ''' choice depends on whether IsLocalFileSystemWebService counts that address as local.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigns through the shadowed Url setter, so the local-to-remote credential check
            ' runs here as well as on later assignments.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_www_SMS
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which marks the flag true. The next line
                ' must follow it to put the flag back to false, recording that the credentials
                ' were enabled automatically and not by the caller. If the two lines were swapped,
                ' the flag would stay true and a later move to a remote address would keep sending
                ' default credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the base credential setting is left as it is. The flag
                ' is set so the Url setter never turns credentials off on its own for this
                ' instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that a change of address can undo credentials that were enabled
        ''' automatically for a local endpoint.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three tests must hold: the current address is local, the caller never set
                ' credentials, and the new address is not local. Example: with the flag false,
                ' moving from localhost port 8080 to localhost port 80 clears default credentials,
                ' because port 80 fails the local test. Moving from port 8080 to port 9000 leaves
                ' them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays false. Going
                    ' through Me.UseDefaultCredentials would mark the change as the caller's.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored only after the check, because the check reads the old
                ' address from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property to record that the caller made the credential choice, which
        ''' stops the Url setter from overriding it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once true, the flag is reset only in the constructor, so an explicit choice
                ' survives every later change of Url.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' The attribute sets the SOAP action and wraps the parameters in one literal document
        ''' element named after the operation. Invoke finds this method by the name string passed to
        ''' it, so that string and the method name must stay identical.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckCount", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckCount(ByVal LicenceNo As String) As Integer
            ' Invoke blocks until the reply arrives and throws on a SOAP fault or transport error.
            ' The returned array holds the return value at index 0.
            Dim results() As Object = Me.Invoke("CheckCount", New Object() {LicenceNo})
            ' Element 0 is the count from the reply, converted to Integer.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Starts the call without a user state, so the completion event cannot tell this call
        ''' apart from others started the same way.
        ''' </summary>
        Public Overloads Sub CheckCountAsync(ByVal LicenceNo As String)
            Me.CheckCountAsync(LicenceNo, Nothing)
        End Sub
        
        Public Overloads Sub CheckCountAsync(ByVal LicenceNo As String, ByVal userState As Object)
            ' The delegate is created on first use and reused by every later CheckCount call on
            ' this instance.
            If (Me.CheckCountOperationCompleted Is Nothing) Then
                Me.CheckCountOperationCompleted = AddressOf Me.OnCheckCountOperationCompleted
            End If
            ' InvokeAsync returns at once. When the call ends, the cached delegate receives the
            ' results, any error, the cancel flag and the user state.
            Me.InvokeAsync("CheckCount", New Object() {LicenceNo}, Me.CheckCountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an asynchronous CheckCount finishes and forwards its outcome to the
        ''' CheckCountCompleted handlers.
        ''' </summary>
        Private Sub OnCheckCountOperationCompleted(ByVal arg As Object)
            ' If no handler is attached, the outcome, including any error, is dropped without
            ' notice.
            If (Not (Me.CheckCountCompletedEvent) Is Nothing) Then
                ' The argument arrives typed as Object and is cast to the library's completion
                ' type to reach its fields.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results are passed through unchanged. Reading Result on the new args throws
                ' first if the call failed or was cancelled.
                RaiseEvent CheckCountCompleted(Me, New CheckCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same binding style as CheckCount, with two string arguments. The reply deserializes into
        ''' a MakePaymentResult.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/MakePayment", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MakePayment(ByVal LicenceNo As String, ByVal EmailToSendPassword As String) As MakePaymentResult
            ' Arguments go in parameter order. Swapping the two strings would send the licence
            ' number in place of the email address.
            Dim results() As Object = Me.Invoke("MakePayment", New Object() {LicenceNo, EmailToSendPassword})
            Return CType(results(0),MakePaymentResult)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub MakePaymentAsync(ByVal LicenceNo As String, ByVal EmailToSendPassword As String)
            Me.MakePaymentAsync(LicenceNo, EmailToSendPassword, Nothing)
        End Sub
        
        Public Overloads Sub MakePaymentAsync(ByVal LicenceNo As String, ByVal EmailToSendPassword As String, ByVal userState As Object)
            ' The delegate is cached the same way as for CheckCount, one per operation per
            ' instance.
            If (Me.MakePaymentOperationCompleted Is Nothing) Then
                Me.MakePaymentOperationCompleted = AddressOf Me.OnMakePaymentOperationCompleted
            End If
            ' Both strings travel in the asynchronous request in the same order as in the blocking
            ' call.
            Me.InvokeAsync("MakePayment", New Object() {LicenceNo, EmailToSendPassword}, Me.MakePaymentOperationCompleted, userState)
        End Sub
        
        Private Sub OnMakePaymentOperationCompleted(ByVal arg As Object)
            ' Without MakePaymentCompleted handlers, the finished call is ignored.
            If (Not (Me.MakePaymentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the outcome so that Result yields a MakePaymentResult only after a
                ' successful call.
                RaiseEvent MakePaymentCompleted(Me, New MakePaymentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns an array of strings from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetValidRegex", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetValidRegex() As String()
            ' New Object(-1) {} is a zero-length array, the argument list for an operation with no
            ' parameters.
            Dim results() As Object = Me.Invoke("GetValidRegex", New Object(-1) {})
            Return CType(results(0),String())
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub GetValidRegexAsync()
            Me.GetValidRegexAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetValidRegexAsync(ByVal userState As Object)
            ' The delegate is created once and then shared by all GetValidRegex calls on this
            ' instance.
            If (Me.GetValidRegexOperationCompleted Is Nothing) Then
                Me.GetValidRegexOperationCompleted = AddressOf Me.OnGetValidRegexOperationCompleted
            End If
            ' Sends the same empty argument array as the blocking call.
            Me.InvokeAsync("GetValidRegex", New Object(-1) {}, Me.GetValidRegexOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetValidRegexOperationCompleted(ByVal arg As Object)
            ' If nothing listens to GetValidRegexCompleted, the reply is discarded.
            If (Not (Me.GetValidRegexCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string array stays inside results until Result is read.
                RaiseEvent GetValidRegexCompleted(Me, New GetValidRegexCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the licence, password, recipient list and text in one request body. The reply
        ''' carries totals and per-message results in a SendResult.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/Send", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Send(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal VerificationEMail As String) As SendResult
            ' Recipients is placed as a single array element of the argument list; the serializer
            ' writes its items inside that one parameter.
            Dim results() As Object = Me.Invoke("Send", New Object() {LicenceNo, Password, Recipients, Message, VerificationEMail})
            Return CType(results(0),SendResult)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub SendAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal VerificationEMail As String)
            Me.SendAsync(LicenceNo, Password, Recipients, Message, VerificationEMail, Nothing)
        End Sub
        
        Public Overloads Sub SendAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal VerificationEMail As String, ByVal userState As Object)
            ' The delegate is cached on first use, as for the other operations.
            If (Me.SendOperationCompleted Is Nothing) Then
                Me.SendOperationCompleted = AddressOf Me.OnSendOperationCompleted
            End If
            ' The argument order must match the blocking Send, because both map onto the same
            ' parameter list.
            Me.InvokeAsync("Send", New Object() {LicenceNo, Password, Recipients, Message, VerificationEMail}, Me.SendOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendOperationCompleted(ByVal arg As Object)
            ' A finished Send with no SendCompleted handler is not reported anywhere.
            If (Not (Me.SendCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Result on the new args rethrows any failure before casting to SendResult.
                RaiseEvent SendCompleted(Me, New SendCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' BatchId is an Integer, the same type as SendV2Result.BatchId. The reply describes the
        ''' batch's send time and its receivers.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckBatchStatus", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckBatchStatus(ByVal LicenceNo As String, ByVal Password As String, ByVal BatchId As Integer) As CheckBatchStatusResult
            ' The Integer BatchId is boxed as the third element of the argument array.
            Dim results() As Object = Me.Invoke("CheckBatchStatus", New Object() {LicenceNo, Password, BatchId})
            Return CType(results(0),CheckBatchStatusResult)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub CheckBatchStatusAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal BatchId As Integer)
            Me.CheckBatchStatusAsync(LicenceNo, Password, BatchId, Nothing)
        End Sub
        
        Public Overloads Sub CheckBatchStatusAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal BatchId As Integer, ByVal userState As Object)
            ' The delegate is created once per instance for this operation.
            If (Me.CheckBatchStatusOperationCompleted Is Nothing) Then
                Me.CheckBatchStatusOperationCompleted = AddressOf Me.OnCheckBatchStatusOperationCompleted
            End If
            ' Sends the same three arguments as the blocking call.
            Me.InvokeAsync("CheckBatchStatus", New Object() {LicenceNo, Password, BatchId}, Me.CheckBatchStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckBatchStatusOperationCompleted(ByVal arg As Object)
            ' With no CheckBatchStatusCompleted handler, the reply is dropped.
            If (Not (Me.CheckBatchStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The batch status stays in results until a handler reads Result.
                RaiseEvent CheckBatchStatusCompleted(Me, New CheckBatchStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SendTime is a nullable Date. Because IsNullable is set, Nothing is written as an element
        ''' marked nil rather than left out of the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/SendV2", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendV2(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal SendTime As Global.System.Nullable(Of Date)) As SendV2Result
            ' A SendTime of Nothing is boxed as Nothing in the array, which the serializer then
            ' writes as nil.
            Dim results() As Object = Me.Invoke("SendV2", New Object() {LicenceNo, Password, Recipients, Message, SendTime})
            Return CType(results(0),SendV2Result)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub SendV2Async(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal SendTime As Global.System.Nullable(Of Date))
            Me.SendV2Async(LicenceNo, Password, Recipients, Message, SendTime, Nothing)
        End Sub
        
        Public Overloads Sub SendV2Async(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal SendTime As Global.System.Nullable(Of Date), ByVal userState As Object)
            ' The delegate is cached on first use, as for the other operations.
            If (Me.SendV2OperationCompleted Is Nothing) Then
                Me.SendV2OperationCompleted = AddressOf Me.OnSendV2OperationCompleted
            End If
            ' The nullable SendTime passes through unchanged to the asynchronous request.
            Me.InvokeAsync("SendV2", New Object() {LicenceNo, Password, Recipients, Message, SendTime}, Me.SendV2OperationCompleted, userState)
        End Sub
        
        Private Sub OnSendV2OperationCompleted(ByVal arg As Object)
            ' Without SendV2Completed handlers, the outcome is dropped.
            If (Not (Me.SendV2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Result on these args yields the SendV2Result only after a successful call.
                RaiseEvent SendV2Completed(Me, New SendV2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which cancels the pending asynchronous call started with the
        ''' same userState object. That call then completes with Cancelled set, so reading its
        ''' Result throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Counts an address as local when its host is localhost in any letter case and its port is
        ''' 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing address counts as not local, so the checks in the constructor and the Url
            ' setter can run before any address is set.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed string. A
            ' bad address therefore fails here, during construction or during the Url assignment.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class MakePaymentResult
        
        ''' <summary>
        ''' The serializer fills this from the reply element of the same name.
        ''' </summary>
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The serializer maps the reply text to a MakePaymentResultEnum member by name; text that
        ''' matches no member makes deserialization fail.
        ''' </summary>
        Public Property Result() As MakePaymentResultEnum
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class SendV2Result
        
        ''' <summary>
        ''' Identifier of the batch created by SendV2. Its type matches the BatchId argument of
        ''' CheckBatchStatus.
        ''' </summary>
        Public Property BatchId() As Integer
            Get
                Return Me.batchIdField
            End Get
            Set
                Me.batchIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer taken from the reply. If the element is absent, it stays 0.
        ''' </summary>
        Public Property SMSCountFactor() As Integer
            Get
                Return Me.sMSCountFactorField
            End Get
            Set
                Me.sMSCountFactorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer count from the reply; it defaults to 0 when the element is missing.
        ''' </summary>
        Public Property SMSCount() As Integer
            Get
                Return Me.sMSCountField
            End Get
            Set
                Me.sMSCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer count from the reply. SendV2Result has no failure count, unlike SendResult.
        ''' </summary>
        Public Property OKCount() As Integer
            Get
                Return Me.oKCountField
            End Get
            Set
                Me.oKCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Text of a failure reported in the reply. It is Nothing when the element is absent.
        ''' </summary>
        Public Property ExceptionMessage() As String
            Get
                Return Me.exceptionMessageField
            End Get
            Set
                Me.exceptionMessageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The reply text is mapped to a SendV2ResultEnum member by name.
        ''' </summary>
        Public Property Result() As SendV2ResultEnum
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class Receiver
        
        ''' <summary>
        ''' One item of CheckBatchStatusResult.Receivers, holding a number as a string.
        ''' </summary>
        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Status is kept as free text, not as an enum, so any value the reply sends is accepted.
        ''' </summary>
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class CheckBatchStatusResult
        
        ''' <summary>
        ''' Text from the batch status reply.
        ''' </summary>
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nullable, so a reply element marked nil becomes Nothing instead of a default date.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property SendTime() As Global.System.Nullable(Of Date)
            Get
                Return Me.sendTimeField
            End Get
            Set
                Me.sendTimeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' One Receiver is created per matching item element in the reply. The array is Nothing if
        ''' the reply has no Receivers element.
        ''' </summary>
        Public Property Receivers() As Receiver()
            Get
                Return Me.receiversField
            End Get
            Set
                Me.receiversField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class SMSResult
        
        ''' <summary>
        ''' A plain Date, not nullable, so if the element is missing the value stays at the default
        ''' Date.
        ''' </summary>
        Public Property DateTime() As Date
            Get
                Return Me.dateTimeField
            End Get
            Set
                Me.dateTimeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Number for this single message, as a string.
        ''' </summary>
        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Text of this single message as echoed in the reply.
        ''' </summary>
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Free-text status, kept separate from the SendOK flag.
        ''' </summary>
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Boolean success flag for this one message; it is False when the element is absent.
        ''' </summary>
        Public Property SendOK() As Boolean
            Get
                Return Me.sendOKField
            End Get
            Set
                Me.sendOKField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class SendResult
        
        ''' <summary>
        ''' Integer from the reply. If the element is missing it stays 0.
        ''' </summary>
        Public Property SMSCountFactor() As Integer
            Get
                Return Me.sMSCountFactorField
            End Get
            Set
                Me.sMSCountFactorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Total count reported by the service for this send.
        ''' </summary>
        Public Property SMSCount() As Integer
            Get
                Return Me.sMSCountField
            End Get
            Set
                Me.sMSCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Count of successes. FailCount beside it is the only failure total among these result
        ''' classes.
        ''' </summary>
        Public Property OKCount() As Integer
            Get
                Return Me.oKCountField
            End Get
            Set
                Me.oKCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Present in SendResult only; SendV2Result has no such field.
        ''' </summary>
        Public Property FailCount() As Integer
            Get
                Return Me.failCountField
            End Get
            Set
                Me.failCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Failure text from the reply, or Nothing.
        ''' </summary>
        Public Property ExceptionMessage() As String
            Get
                Return Me.exceptionMessageField
            End Get
            Set
                Me.exceptionMessageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The reply text is mapped to a SendResultEnum member by name.
        ''' </summary>
        Public Property Result() As SendResultEnum
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
        
        ''' <summary>
        ''' One SMSResult per item element in the reply, or Nothing if the element is absent.
        ''' </summary>
        Public Property SMSResults() As SMSResult()
            Get
                Return Me.sMSResultsField
            End Get
            Set
                Me.sMSResultsField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CheckCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Keeps the raw results array and passes the error, cancel flag and user state to
        ''' AsyncCompletedEventArgs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stored without checks; element 0 is read only through Result.
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws TargetInvocationException wrapping Error after a
        ''' failure, or InvalidOperationException after a cancel. Element 0 is therefore read only
        ''' after success.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class MakePaymentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same construction as the other completion args, keeping the results array for Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on failure or cancel before casting element 0 to MakePaymentResult.
        ''' </summary>
        Public ReadOnly Property Result() As MakePaymentResult
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),MakePaymentResult)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetValidRegexCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Keeps the reply array and forwards the error, cancel flag and user state to the base
        ''' class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Yields the string array from element 0 only after the base class check passes.
        ''' </summary>
        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SendCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores the results array for the Send operation.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Rethrows a failure or cancel first, then casts element 0 to SendResult.
        ''' </summary>
        Public ReadOnly Property Result() As SendResult
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SendResult)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CheckBatchStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores the results array for the CheckBatchStatus operation.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Element 0 is read only when the call neither failed nor was cancelled.
        ''' </summary>
        Public ReadOnly Property Result() As CheckBatchStatusResult
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CheckBatchStatusResult)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SendV2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores the results array for the SendV2 operation.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Rethrows any failure or cancel, then returns element 0 as a SendV2Result.
        ''' </summary>
        Public ReadOnly Property Result() As SendV2Result
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SendV2Result)
            End Get
        End Property
    End Class
    
End Namespace
