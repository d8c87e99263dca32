' Wraps the SMS web service's SOAP endpoint in a client class, with serializable data classes for
' its replies and event-argument classes for its asynchronous calls. SMS inherits
' SoapHttpClientProtocol. Each synchronous method passes its arguments to Invoke and casts the
' first returned element to the reply type. Each Async method passes the same arguments to
' InvokeAsync with a cached callback, which wraps the outcome in a typed CompletedEventArgs and
' raises the matching event. The Url and UseDefaultCredentials properties share one flag, so
' credentials switched on for a local endpoint are switched off again when the client moves to a
' remote one.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.www
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SMSSoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class SMS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each ...OperationCompleted field stays Nothing until the first Async call of its
        ''' operation creates the delegate. Later calls reuse that same delegate instead of
        ''' allocating a new one.
        ''' </summary>
        Private CheckCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MakePaymentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetValidRegexOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckBatchStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendV2OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once a caller sets UseDefaultCredentials through this class. While it is
        ''' False, the Url setter may clear default credentials on its own when the endpoint moves
        ''' from a local to a remote address.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The endpoint address comes from application settings. Default credentials are switched
        ''' on only when that address is a localhost endpoint on port 1024 or above.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This goes through the shadowed Url setter. At this point the flag is still False and
            ' the base Url is not yet a local address, so the setter only stores the value.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_www_SMS
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Setting the property through this class also sets the flag to True, so the next
                ' line must run after it. Otherwise the switch to default credentials would count
                ' as a caller's explicit choice.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote endpoint the flag is set to True, so later Url changes never alter
                ' credentials by themselves.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Because this is Shadows and not Overrides, code that assigns Url through a
        ''' SoapHttpClientProtocol reference reaches the base property directly and skips the
        ''' credential check below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: built with a localhost URL on port 8080, the client has default
                ' credentials on and the flag False. Assigning a remote host then turns them off.
                ' Assigning another localhost URL on port 9000 leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' MyBase is used so that this automatic change does not set the explicit flag,
                    ' which the shadowed setter would do.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment through this property, even of the current value, marks the credentials
        ''' as chosen by the caller and stops the Url setter from changing them later.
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
        ''' These events are raised only through the matching Async methods. Handlers should check
        ''' Error and Cancelled before reading Result, because Result throws in those cases.
        ''' </summary>
        Public Event CheckCountCompleted As CheckCountCompletedEventHandler
        
        Public Event MakePaymentCompleted As MakePaymentCompletedEventHandler
        
        Public Event GetValidRegexCompleted As GetValidRegexCompletedEventHandler
        
        Public Event SendCompleted As SendCompletedEventHandler
        
        Public Event CheckBatchStatusCompleted As CheckBatchStatusCompletedEventHandler
        
        Public Event SendV2Completed As SendV2CompletedEventHandler
        
        ''' <summary>
        ''' The attribute sets the SOAPAction header and the document/literal wrapped style. The
        ''' request body is one element named after the operation, with each parameter as a child
        ''' element named after the parameter, so renaming a parameter changes the XML sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckCount", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckCount(ByVal LicenceNo As String) As Integer
            ' Invoke finds this method by the given name to read its SOAP attribute and
            ' parameters. The string must therefore match the method name, and the argument array
            ' must follow the parameter order.
            Dim results() As Object = Me.Invoke("CheckCount", New Object() {LicenceNo})
            ' Element 0 of the returned array is the operation's return value. The cast expects
            ' the reply to hold an Integer.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the completion cannot be told apart from other pending
        ''' CheckCount calls by its state object.
        ''' </summary>
        Public Overloads Sub CheckCountAsync(ByVal LicenceNo As String)
            Me.CheckCountAsync(LicenceNo, Nothing)
        End Sub
        
        Public Overloads Sub CheckCountAsync(ByVal LicenceNo As String, ByVal userState As Object)
            ' The delegate is created once per client instance and then reused for every later
            ' CheckCount call.
            If (Me.CheckCountOperationCompleted Is Nothing) Then
                Me.CheckCountOperationCompleted = AddressOf Me.OnCheckCountOperationCompleted
            End If
            ' userState is passed through to the completion unchanged. The same object is the key
            ' that CancelAsync uses to find this call.
            Me.InvokeAsync("CheckCount", New Object() {LicenceNo}, Me.CheckCountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the asynchronous call finishes. The argument it receives is an
        ''' InvokeCompletedEventArgs holding the results array, any error, the cancelled flag and
        ''' the caller's userState.
        ''' </summary>
        Private Sub OnCheckCountOperationCompleted(ByVal arg As Object)
            ' CheckCountCompletedEvent is the hidden field behind the event in Visual Basic. When
            ' no handler is attached, no event arguments are built and the outcome is dropped.
            If (Not (Me.CheckCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array is passed on unread. Casting happens only when a handler
                ' reads Result.
                RaiseEvent CheckCountCompleted(Me, New CheckCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the licence number and the e-mail address as two wrapped elements, in that order.
        ''' It returns the reply deserialized as MakePaymentResult.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/MakePayment", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MakePayment(ByVal LicenceNo As String, ByVal EmailToSendPassword As String) As MakePaymentResult
            Dim results() As Object = Me.Invoke("MakePayment", New Object() {LicenceNo, EmailToSendPassword})
            Return CType(results(0),MakePaymentResult)
        End Function
        
        Public Overloads Sub MakePaymentAsync(ByVal LicenceNo As String, ByVal EmailToSendPassword As String)
            Me.MakePaymentAsync(LicenceNo, EmailToSendPassword, Nothing)
        End Sub
        
        Public Overloads Sub MakePaymentAsync(ByVal LicenceNo As String, ByVal EmailToSendPassword As String, ByVal userState As Object)
            If (Me.MakePaymentOperationCompleted Is Nothing) Then
                Me.MakePaymentOperationCompleted = AddressOf Me.OnMakePaymentOperationCompleted
            End If
            ' Follows the same completion path as CheckCount, but uses its own callback field and
            ' event.
            Me.InvokeAsync("MakePayment", New Object() {LicenceNo, EmailToSendPassword}, Me.MakePaymentOperationCompleted, userState)
        End Sub
        
        Private Sub OnMakePaymentOperationCompleted(ByVal arg As Object)
            If (Not (Me.MakePaymentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MakePaymentCompleted(Me, New MakePaymentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetValidRegex", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetValidRegex() As String()
            ' New Object(-1) {} is an empty array, because an upper bound of -1 gives zero
            ' elements. The operation therefore takes no arguments.
            Dim results() As Object = Me.Invoke("GetValidRegex", New Object(-1) {})
            ' The reply is cast to a String array. Its contents are whatever pattern strings the
            ' service returns.
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub GetValidRegexAsync()
            Me.GetValidRegexAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetValidRegexAsync(ByVal userState As Object)
            If (Me.GetValidRegexOperationCompleted Is Nothing) Then
                Me.GetValidRegexOperationCompleted = AddressOf Me.OnGetValidRegexOperationCompleted
            End If
            Me.InvokeAsync("GetValidRegex", New Object(-1) {}, Me.GetValidRegexOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetValidRegexOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetValidRegexCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetValidRegexCompleted(Me, New GetValidRegexCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Recipients is serialized as one array element holding one child per number. The reply
        ''' combines counts, an overall result and per-message SMSResult entries.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/Send", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Send(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal VerificationEMail As String) As SendResult
            Dim results() As Object = Me.Invoke("Send", New Object() {LicenceNo, Password, Recipients, Message, VerificationEMail})
            Return CType(results(0),SendResult)
        End Function
        
        Public Overloads Sub SendAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal VerificationEMail As String)
            Me.SendAsync(LicenceNo, Password, Recipients, Message, VerificationEMail, Nothing)
        End Sub
        
        Public Overloads Sub SendAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal VerificationEMail As String, ByVal userState As Object)
            If (Me.SendOperationCompleted Is Nothing) Then
                Me.SendOperationCompleted = AddressOf Me.OnSendOperationCompleted
            End If
            ' The argument array must stay in the same order as the synchronous Send signature,
            ' because the serializer matches values to parameters by position.
            Me.InvokeAsync("Send", New Object() {LicenceNo, Password, Recipients, Message, VerificationEMail}, Me.SendOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendCompleted(Me, New SendCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' BatchId is sent as an Integer. SendV2Result carries an Integer BatchId of the same type,
        ''' while SendResult has no batch identifier.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckBatchStatus", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckBatchStatus(ByVal LicenceNo As String, ByVal Password As String, ByVal BatchId As Integer) As CheckBatchStatusResult
            Dim results() As Object = Me.Invoke("CheckBatchStatus", New Object() {LicenceNo, Password, BatchId})
            Return CType(results(0),CheckBatchStatusResult)
        End Function
        
        Public Overloads Sub CheckBatchStatusAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal BatchId As Integer)
            Me.CheckBatchStatusAsync(LicenceNo, Password, BatchId, Nothing)
        End Sub
        
        Public Overloads Sub CheckBatchStatusAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal BatchId As Integer, ByVal userState As Object)
            If (Me.CheckBatchStatusOperationCompleted Is Nothing) Then
                Me.CheckBatchStatusOperationCompleted = AddressOf Me.OnCheckBatchStatusOperationCompleted
            End If
            Me.InvokeAsync("CheckBatchStatus", New Object() {LicenceNo, Password, BatchId}, Me.CheckBatchStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckBatchStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckBatchStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckBatchStatusCompleted(Me, New CheckBatchStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike Send, this operation takes an optional SendTime instead of a verification e-mail.
        ''' Because IsNullable is True, a SendTime of Nothing is sent as an element marked xsi:nil
        ''' rather than being left out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/SendV2", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendV2(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal SendTime As System.Nullable(Of Date)) As SendV2Result
            Dim results() As Object = Me.Invoke("SendV2", New Object() {LicenceNo, Password, Recipients, Message, SendTime})
            Return CType(results(0),SendV2Result)
        End Function
        
        Public Overloads Sub SendV2Async(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal SendTime As System.Nullable(Of Date))
            Me.SendV2Async(LicenceNo, Password, Recipients, Message, SendTime, Nothing)
        End Sub
        
        Public Overloads Sub SendV2Async(ByVal LicenceNo As String, ByVal Password As String, ByVal Recipients() As String, ByVal Message As String, ByVal SendTime As System.Nullable(Of Date), ByVal userState As Object)
            If (Me.SendV2OperationCompleted Is Nothing) Then
                Me.SendV2OperationCompleted = AddressOf Me.OnSendV2OperationCompleted
            End If
            ' SendTime is boxed into the argument array as a Nullable. Nothing stays Nothing here
            ' and reaches the serializer as the nil element described above.
            Me.InvokeAsync("SendV2", New Object() {LicenceNo, Password, Recipients, Message, SendTime}, Me.SendV2OperationCompleted, userState)
        End Sub
        
        Private Sub OnSendV2OperationCompleted(ByVal arg As Object)
            If (Not (Me.SendV2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendV2Completed(Me, New SendV2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Passes the userState given to an Async call to the base class, which cancels the pending
        ''' call started with that state object.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint counts as local for the credential handling above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Returns False for Nothing before any Uri parsing is attempted.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The System.Uri constructor throws UriFormatException for a relative or malformed
            ' address, so any such URL reaching this method fails here.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Holds the MakePayment reply. The serializer fills it through the implicit parameterless
    ''' constructor and the public read/write properties, so both must stay. Element names follow
    ''' the property names, so renaming a property stops it from matching the reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class MakePaymentResult
        
        Private messageField As String
        
        ''' <summary>
        ''' Holds a member of MakePaymentResultEnum. A reply whose text matches no member of the
        ''' enum makes deserialization fail.
        ''' </summary>
        Private resultField As MakePaymentResultEnum
        
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        Public Property Result() As MakePaymentResultEnum
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the SendV2 reply. Unlike SendResult, it has a BatchId but no FailCount and no
    ''' per-message results.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class SendV2Result
        
        ''' <summary>
        ''' The Integer batch identifier that CheckBatchStatus takes as its BatchId argument.
        ''' </summary>
        Private batchIdField As Integer
        
        Private sMSCountFactorField As Integer
        
        Private sMSCountField As Integer
        
        Private oKCountField As Integer
        
        ''' <summary>
        ''' A String left Nothing when the reply has no such element.
        ''' </summary>
        Private exceptionMessageField As String
        
        Private resultField As SendV2ResultEnum
        
        Public Property BatchId() As Integer
            Get
                Return Me.batchIdField
            End Get
            Set
                Me.batchIdField = value
            End Set
        End Property
        
        Public Property SMSCountFactor() As Integer
            Get
                Return Me.sMSCountFactorField
            End Get
            Set
                Me.sMSCountFactorField = value
            End Set
        End Property
        
        Public Property SMSCount() As Integer
            Get
                Return Me.sMSCountField
            End Get
            Set
                Me.sMSCountField = value
            End Set
        End Property
        
        Public Property OKCount() As Integer
            Get
                Return Me.oKCountField
            End Get
            Set
                Me.oKCountField = value
            End Set
        End Property
        
        Public Property ExceptionMessage() As String
            Get
                Return Me.exceptionMessageField
            End Get
            Set
                Me.exceptionMessageField = value
            End Set
        End Property
        
        Public Property Result() As SendV2ResultEnum
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One entry in a batch status reply. Number and Status are kept as plain strings and nothing
    ''' in this client parses them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class Receiver
        
        Private numberField As String
        
        Private statusField As String
        
        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the CheckBatchStatus reply. Receivers holds one Receiver for each element the reply
    ''' lists.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class CheckBatchStatusResult
        
        Private messageField As String
        
        ''' <summary>
        ''' This is a Nullable, so a batch reply without a time can be told apart from one with a
        ''' real time.
        ''' </summary>
        Private sendTimeField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' The array may be Nothing when the reply has no Receivers element. Callers should check
        ''' for that before iterating.
        ''' </summary>
        Private receiversField() As Receiver
        
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' IsNullable lets the serializer read an element marked xsi:nil into Nothing instead of
        ''' failing on empty content.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property SendTime() As System.Nullable(Of Date)
            Get
                Return Me.sendTimeField
            End Get
            Set
                Me.sendTimeField = value
            End Set
        End Property
        
        Public Property Receivers() As Receiver()
            Get
                Return Me.receiversField
            End Get
            Set
                Me.receiversField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One per-message entry in a Send reply. DateTime is a plain Date, so if the element is
    ''' missing it stays at Date.MinValue instead of Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class SMSResult
        
        Private dateTimeField As Date
        
        Private numberField As String
        
        Private messageField As String
        
        Private statusField As String
        
        ''' <summary>
        ''' A Boolean that is False both when the service reports failure and when the element is
        ''' missing from the reply.
        ''' </summary>
        Private sendOKField As Boolean
        
        Public Property DateTime() As Date
            Get
                Return Me.dateTimeField
            End Get
            Set
                Me.dateTimeField = value
            End Set
        End Property
        
        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        Public Property SendOK() As Boolean
            Get
                Return Me.sendOKField
            End Get
            Set
                Me.sendOKField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the Send reply. It combines totals (SMSCount, OKCount, FailCount and SMSCountFactor),
    ''' an overall Result enum, an optional exception text and one SMSResult per message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class SendResult
        
        Private sMSCountFactorField As Integer
        
        Private sMSCountField As Integer
        
        Private oKCountField As Integer
        
        Private failCountField As Integer
        
        Private exceptionMessageField As String
        
        Private resultField As SendResultEnum
        
        ''' <summary>
        ''' Stays Nothing if the reply has no SMSResults element, so callers should check before
        ''' iterating.
        ''' </summary>
        Private sMSResultsField() As SMSResult
        
        Public Property SMSCountFactor() As Integer
            Get
                Return Me.sMSCountFactorField
            End Get
            Set
                Me.sMSCountFactorField = value
            End Set
        End Property
        
        Public Property SMSCount() As Integer
            Get
                Return Me.sMSCountField
            End Get
            Set
                Me.sMSCountField = value
            End Set
        End Property
        
        Public Property OKCount() As Integer
            Get
                Return Me.oKCountField
            End Get
            Set
                Me.oKCountField = value
            End Set
        End Property
        
        Public Property FailCount() As Integer
            Get
                Return Me.failCountField
            End Get
            Set
                Me.failCountField = value
            End Set
        End Property
        
        Public Property ExceptionMessage() As String
            Get
                Return Me.exceptionMessageField
            End Get
            Set
                Me.exceptionMessageField = value
            End Set
        End Property
        
        Public Property Result() As SendResultEnum
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
        
        Public Property SMSResults() As SMSResult()
            Get
                Return Me.sMSResultsField
            End Get
            Set
                Me.sMSResultsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Event arguments for CheckCountCompleted. They keep the raw results array and cast element 0
    ''' only when Result is read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend restricts construction to this assembly, where the completion callback above
        ''' creates the instances. The array is stored by reference, not copied.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result when the call failed or was cancelled throws instead of returning a
        ''' value.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
                ' cancelled. If it ended with an error, it throws TargetInvocationException
                ' wrapping that error, so the cast below never runs on a failed call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Follows the same pattern as CheckCountCompletedEventArgs, with Result typed as
    ''' MakePaymentResult.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class MakePaymentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As MakePaymentResult
            Get
                ' Checks for an error or cancellation first, the same way as the CheckCount
                ' arguments, before casting the stored reply.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),MakePaymentResult)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event arguments for GetValidRegexCompleted. Result gives the String array from element 0 of
    ''' the reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetValidRegexCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String()
            Get
                ' Throws here if the call failed or was cancelled, so an error is never mistaken
                ' for an empty pattern list.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event arguments for SendCompleted. Result gives the full SendResult with its totals and
    ''' per-message entries.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SendCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As SendResult
            Get
                ' A failed or cancelled Send surfaces here as an exception when Result is read,
                ' not through SendResult.ExceptionMessage.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SendResult)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event arguments for CheckBatchStatusCompleted. They keep the results array until Result
    ''' casts element 0 to CheckBatchStatusResult.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckBatchStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As CheckBatchStatusResult
            Get
                ' Checks for an error or cancellation before the cast, as in the other
                ' CompletedEventArgs classes.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CheckBatchStatusResult)
            End Get
        End Property
    End Class
    
End Namespace
