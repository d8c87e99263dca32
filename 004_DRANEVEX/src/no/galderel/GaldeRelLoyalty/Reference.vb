' Wraps the loyalty service's six SOAP operations in a SoapHttpClientProtocol subclass. Each
' operation has a blocking method that calls Invoke and casts the first element of the reply
' array. Each also has async overloads that call InvokeAsync with a per-operation callback, and
' that callback raises a matching Completed event. The endpoint comes from application settings at
' construction. A private flag records whether the caller set UseDefaultCredentials, so moving the
' Url off a localhost high port can clear credentials that only the constructor turned on.
' LoyaltyReturn and Program are the XML reply shapes, and the CompletedEventArgs classes carry
' async results and rethrow any stored error when Result is read.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.GaldeRelLoyalty
    
    ''' <summary>
    ''' The binding attribute names the SOAP binding that every SoapDocumentMethod below belongs to,
    ''' and DebuggerStepThrough makes the debugger step over these members instead of into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GalderelLoyaltySoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GalderelLoyalty
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback passed to InvokeAsync for LoyaltySale. It stays Nothing until the first
        ''' LoyaltySaleAsync call creates it, and that one delegate is then reused for the life of
        ''' this proxy instance.
        ''' </summary>
        Private LoyaltySaleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyUpdateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyUseDiscountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyVerifyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoyaltyCancelOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The five fields above follow the same lazy pattern, one per operation, so each
        ''' operation's completion goes to its own handler and raises only its own event.
        ''' </summary>
        Private CheckLoyaltyCardOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has assigned UseDefaultCredentials, or when the constructor saw a
        ''' non-local endpoint. While it is False, the Url setter is allowed to switch default
        ''' credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint is read from the application's settings, so it can change without a
            ' code change. Me.Url goes through the shadowing setter below rather than straight to
            ' the base property.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_GaldeRelLoyalty_GalderelLoyalty
            ' For a localhost endpoint on port 1024 or above, default credentials of the current
            ' user are turned on automatically. The flag stays False to mark them as implicit, so
            ' a later Url change may undo them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint, credentials are treated as the caller's choice, so later
                ' Url changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that leaving a local endpoint drops default credentials the
        ''' constructor enabled implicitly.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears credentials only when all three conditions hold: the old Url is localhost
                ' on port 1024 or higher, the credentials were not set by the caller, and the new
                ' Url is not local. Example: built against localhost port 8080 and then pointed at
                ' a remote host, UseDefaultCredentials becomes False. Pointed instead at localhost
                ' port 9090, it stays True.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False. Going through the
                    ' shadowing setter would wrongly mark the value as the caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base Url is replaced only after the check, because the check needs the
                ' previous address.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller chose a value, which stops the
        ''' Url setter from overriding that choice later.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Set after the base write. From then on, moving the Url away from localhost
                ' leaves the caller's credential setting as it is.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event LoyaltySaleCompleted As LoyaltySaleCompletedEventHandler
        
        '''<remarks/>
        Public Event LoyaltyUpdateCompleted As LoyaltyUpdateCompletedEventHandler
        
        '''<remarks/>
        Public Event LoyaltyUseDiscountCompleted As LoyaltyUseDiscountCompletedEventHandler
        
        '''<remarks/>
        Public Event LoyaltyVerifyCompleted As LoyaltyVerifyCompletedEventHandler
        
        '''<remarks/>
        Public Event LoyaltyCancelCompleted As LoyaltyCancelCompletedEventHandler
        
        '''<remarks/>
        Public Event CheckLoyaltyCardCompleted As CheckLoyaltyCardCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltySale", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltySale(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal loyaltyProgram As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long) As LoyaltyReturn
            ' Invoke sends these values, in this array order, as the wrapped request elements and
            ' blocks until the reply arrives. A SOAP fault or transport failure comes out of
            ' Invoke as an exception. On success, index 0 holds the single return value.
            Dim results() As Object = Me.Invoke("LoyaltySale", New Object() {licenceNo, cardNo, loyaltyProgram, count, user, password, computerSession, orderSession})
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LoyaltySaleAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal loyaltyProgram As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long)
            ' Convenience overload that supplies Nothing as userState, so the Completed event's
            ' UserState is Nothing for this call.
            Me.LoyaltySaleAsync(licenceNo, cardNo, loyaltyProgram, count, user, password, computerSession, orderSession, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LoyaltySaleAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal loyaltyProgram As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long, ByVal userState As Object)
            ' The delegate is built on first use and cached in the field, so repeated async calls
            ' do not allocate a new callback each time.
            If (Me.LoyaltySaleOperationCompleted Is Nothing) Then
                Me.LoyaltySaleOperationCompleted = AddressOf Me.OnLoyaltySaleOperationCompleted
            End If
            ' Returns at once. The base class later calls OnLoyaltySaleOperationCompleted with an
            ' InvokeCompletedEventArgs, posted through the synchronization context captured when
            ' the call started. userState identifies this call in the event and for CancelAsync.
            Me.InvokeAsync("LoyaltySale", New Object() {licenceNo, cardNo, loyaltyProgram, count, user, password, computerSession, orderSession}, Me.LoyaltySaleOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoyaltySaleOperationCompleted(ByVal arg As Object)
            ' LoyaltySaleCompletedEvent is the hidden delegate field that VB declares for the
            ' event. With no handler attached, the result or error of the call is simply dropped.
            If (Not (Me.LoyaltySaleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied across unchanged. Results is
                ' not read here, so a failure only throws later, when a handler reads Result.
                RaiseEvent LoyaltySaleCompleted(Me, New LoyaltySaleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyUpdate", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyUpdate(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long) As LoyaltyReturn
            ' Identifies the target by a Reference number instead of a card number and programme.
            ' The argument array must keep the service's element order, since the values are
            ' matched by position to the parameter names.
            Dim results() As Object = Me.Invoke("LoyaltyUpdate", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession})
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LoyaltyUpdateAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long)
            ' Same userState-less shortcut as LoyaltySaleAsync, with the seven LoyaltyUpdate
            ' values in the same order as the blocking call.
            Me.LoyaltyUpdateAsync(licenceNo, Reference, count, user, password, computerSession, orderSession, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LoyaltyUpdateAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long, ByVal userState As Object)
            If (Me.LoyaltyUpdateOperationCompleted Is Nothing) Then
                Me.LoyaltyUpdateOperationCompleted = AddressOf Me.OnLoyaltyUpdateOperationCompleted
            End If
            ' Completion is routed to OnLoyaltyUpdateOperationCompleted, which raises
            ' LoyaltyUpdateCompleted with a LoyaltyUpdateCompletedEventArgs.
            Me.InvokeAsync("LoyaltyUpdate", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession}, Me.LoyaltyUpdateOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoyaltyUpdateOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyUpdateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers receive the reply as LoyaltyUpdateCompletedEventArgs.Result, which is a
                ' LoyaltyReturn, the same shape the blocking call returns.
                RaiseEvent LoyaltyUpdateCompleted(Me, New LoyaltyUpdateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyUseDiscount", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyUseDiscount(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long) As LoyaltyReturn
            ' Sends the same seven values, in the same order, as LoyaltyUpdate. Only the SOAP
            ' action and operation name differ, so a swapped call would still serialize without
            ' error.
            Dim results() As Object = Me.Invoke("LoyaltyUseDiscount", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession})
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LoyaltyUseDiscountAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long)
            Me.LoyaltyUseDiscountAsync(licenceNo, Reference, count, user, password, computerSession, orderSession, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LoyaltyUseDiscountAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal count As Integer, ByVal user As String, ByVal password As String, ByVal computerSession As Long, ByVal orderSession As Long, ByVal userState As Object)
            If (Me.LoyaltyUseDiscountOperationCompleted Is Nothing) Then
                Me.LoyaltyUseDiscountOperationCompleted = AddressOf Me.OnLoyaltyUseDiscountOperationCompleted
            End If
            ' The cached LoyaltyUseDiscountOperationCompleted delegate keeps discount completions
            ' apart from update completions, even though both send identical arguments.
            Me.InvokeAsync("LoyaltyUseDiscount", New Object() {licenceNo, Reference, count, user, password, computerSession, orderSession}, Me.LoyaltyUseDiscountOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoyaltyUseDiscountOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyUseDiscountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' As with the other operations, the event fires only when at least one handler is
                ' attached.
                RaiseEvent LoyaltyUseDiscountCompleted(Me, New LoyaltyUseDiscountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyVerify", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyVerify(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String) As Boolean
            ' The reply is a Boolean, not a LoyaltyReturn, so this call returns no error message,
            ' counters or session values. It also takes no count or session arguments.
            Dim results() As Object = Me.Invoke("LoyaltyVerify", New Object() {licenceNo, Reference, user, password})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LoyaltyVerifyAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String)
            Me.LoyaltyVerifyAsync(licenceNo, Reference, user, password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LoyaltyVerifyAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String, ByVal userState As Object)
            If (Me.LoyaltyVerifyOperationCompleted Is Nothing) Then
                Me.LoyaltyVerifyOperationCompleted = AddressOf Me.OnLoyaltyVerifyOperationCompleted
            End If
            ' The result for this operation arrives through LoyaltyVerifyCompletedEventArgs, whose
            ' Result is read as a Boolean.
            Me.InvokeAsync("LoyaltyVerify", New Object() {licenceNo, Reference, user, password}, Me.LoyaltyVerifyOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoyaltyVerifyOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyVerifyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoyaltyVerifyCompleted(Me, New LoyaltyVerifyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoyaltyCancel", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoyaltyCancel(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String) As Boolean
            ' Same four arguments and Boolean reply shape as LoyaltyVerify, sent under the
            ' LoyaltyCancel action.
            Dim results() As Object = Me.Invoke("LoyaltyCancel", New Object() {licenceNo, Reference, user, password})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LoyaltyCancelAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String)
            Me.LoyaltyCancelAsync(licenceNo, Reference, user, password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LoyaltyCancelAsync(ByVal licenceNo As Integer, ByVal Reference As Integer, ByVal user As String, ByVal password As String, ByVal userState As Object)
            If (Me.LoyaltyCancelOperationCompleted Is Nothing) Then
                Me.LoyaltyCancelOperationCompleted = AddressOf Me.OnLoyaltyCancelOperationCompleted
            End If
            ' Completion is raised through LoyaltyCancelCompleted. The event's Result is a
            ' Boolean, as in the blocking call.
            Me.InvokeAsync("LoyaltyCancel", New Object() {licenceNo, Reference, user, password}, Me.LoyaltyCancelOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoyaltyCancelOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoyaltyCancelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoyaltyCancelCompleted(Me, New LoyaltyCancelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckLoyaltyCard", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckLoyaltyCard(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal user As String, ByVal password As String) As LoyaltyReturn
            ' Looks up by card number with no count or session values. The reply uses the same
            ' LoyaltyReturn shape as the write operations.
            Dim results() As Object = Me.Invoke("CheckLoyaltyCard", New Object() {licenceNo, cardNo, user, password})
            Return CType(results(0),LoyaltyReturn)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CheckLoyaltyCardAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal user As String, ByVal password As String)
            Me.CheckLoyaltyCardAsync(licenceNo, cardNo, user, password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CheckLoyaltyCardAsync(ByVal licenceNo As Integer, ByVal cardNo As Long, ByVal user As String, ByVal password As String, ByVal userState As Object)
            If (Me.CheckLoyaltyCardOperationCompleted Is Nothing) Then
                Me.CheckLoyaltyCardOperationCompleted = AddressOf Me.OnCheckLoyaltyCardOperationCompleted
            End If
            ' The four arguments keep the order of the blocking CheckLoyaltyCard, and the reply is
            ' delivered through CheckLoyaltyCardCompleted.
            Me.InvokeAsync("CheckLoyaltyCard", New Object() {licenceNo, cardNo, user, password}, Me.CheckLoyaltyCardOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckLoyaltyCardOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckLoyaltyCardCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckLoyaltyCardCompleted(Me, New CheckLoyaltyCardCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending call started with this same
            ' userState. That call's Completed event then reports Cancelled as True, and reading
            ' Result throws.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for an absolute URL whose host name is localhost, in any letter case,
        ''' and whose port is 1024 or higher. Example: localhost on port 8080 gives True. Localhost
        ''' with no port uses the scheme default of 80 and gives False. A loopback IP literal gives
        ''' False, because only the host name text is compared.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' An unset setting returns False before parsing, so Nothing never reaches the Uri
                ' constructor.
                Return false
            End If
            ' A relative or malformed string throws UriFormatException here, and the exception
            ' propagates out of the proxy constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class LoyaltyReturn
        
        ''' <summary>
        ''' Backing fields for the serialized properties below. XmlSerializer fills the public
        ''' properties from reply elements of the same names, and any element missing from a reply
        ''' leaves its default of 0, False or Nothing.
        ''' </summary>
        Private resultField As Integer
        
        ''' <summary>
        ''' Stays Nothing when the reply carries no ErrorMessage element, so check for Nothing
        ''' before using it.
        ''' </summary>
        Private errorMessageField As String
        
        Private referenceField As Integer
        
        Private discountPossibleField As Boolean
        
        Private autoDiscountField As Boolean
        
        Private cardNoField As Long
        
        Private currentCounterField As Integer
        
        Private freeCountField As Integer
        
        Private changedCountField As Integer
        
        ''' <summary>
        ''' Stays Nothing if the reply omits OtherPrograms, so callers must check for Nothing before
        ''' looping over the array.
        ''' </summary>
        Private otherProgramsField() As Program
        
        ''' <summary>
        ''' ComputerSession and OrderSession are Long, matching the session arguments of
        ''' LoyaltySale, LoyaltyUpdate and LoyaltyUseDiscount.
        ''' </summary>
        Private computerSessionField As Long
        
        Private orderSessionField As Long
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Reference() As Integer
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DiscountPossible() As Boolean
            Get
                Return Me.discountPossibleField
            End Get
            Set
                Me.discountPossibleField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property AutoDiscount() As Boolean
            Get
                Return Me.autoDiscountField
            End Get
            Set
                Me.autoDiscountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CardNo() As Long
            Get
                Return Me.cardNoField
            End Get
            Set
                Me.cardNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CurrentCounter() As Integer
            Get
                Return Me.currentCounterField
            End Get
            Set
                Me.currentCounterField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FreeCount() As Integer
            Get
                Return Me.freeCountField
            End Get
            Set
                Me.freeCountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ChangedCount() As Integer
            Get
                Return Me.changedCountField
            End Get
            Set
                Me.changedCountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property OtherPrograms() As Program()
            Get
                Return Me.otherProgramsField
            End Get
            Set
                Me.otherProgramsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ComputerSession() As Long
            Get
                Return Me.computerSessionField
            End Get
            Set
                Me.computerSessionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property OrderSession() As Long
            Get
                Return Me.orderSessionField
            End Get
            Set
                Me.orderSessionField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class Program
        
        ''' <summary>
        ''' Backing fields for one entry of LoyaltyReturn.OtherPrograms. Name is Nothing and
        ''' FreeCount is 0 when their elements are absent.
        ''' </summary>
        Private nameField As String
        
        Private freeCountField As Integer
        
        ''' <summary>
        ''' Nullable so that a nil CurrentCount in the reply maps to Nothing instead of 0. Because
        ''' of the IsNullable attribute, a Nothing value is written as a nil element rather than
        ''' left out.
        ''' </summary>
        Private currentCountField As System.Nullable(Of Integer)
        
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
        Public Property FreeCount() As Integer
            Get
                Return Me.freeCountField
            End Get
            Set
                Me.freeCountField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltySaleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply values handed over from InvokeCompletedEventArgs. It is only meaningful
        ''' when the call succeeded, which is why Result checks for an error first.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, here the proxy's completion handler, can create
        ''' it. exception, cancelled and userState go to AsyncCompletedEventArgs, which exposes them
        ''' as Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As LoyaltyReturn
            Get
                ' Throws before results is indexed: a TargetInvocationException wrapping Error if
                ' the call failed, or InvalidOperationException if it was cancelled.
                Me.RaiseExceptionIfNecessary
                ' Index 0 is the single return value, the same element the blocking LoyaltySale
                ' casts.
                Return CType(Me.results(0),LoyaltyReturn)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltyUpdateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Same construction as LoyaltySaleCompletedEventArgs. The reply array is kept as given and
        ''' read only through Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As LoyaltyReturn
            Get
                ' Reading Result after a failed or cancelled LoyaltyUpdate throws here. Handlers
                ' should test Error and Cancelled first if they want to avoid the exception.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LoyaltyReturn)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltyUseDiscountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Receives the values copied from InvokeCompletedEventArgs in
        ''' OnLoyaltyUseDiscountOperationCompleted.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As LoyaltyReturn
            Get
                ' Same guard as the other Result properties. A stored error is rethrown before the
                ' LoyaltyReturn is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LoyaltyReturn)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoyaltyVerifyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Carries LoyaltyVerify's outcome. Its Result returns a Boolean instead of a
        ''' LoyaltyReturn.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Checks for an error or cancellation first, so a failed verify throws on reading
                ' Result rather than appearing as False.
                Me.RaiseExceptionIfNecessary
                ' Unboxes the first reply value as Boolean, matching the blocking LoyaltyVerify's
                ' return type.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
End Namespace
