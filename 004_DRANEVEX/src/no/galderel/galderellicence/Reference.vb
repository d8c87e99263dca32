' Wraps a SOAP web service in a client class built on SoapHttpClientProtocol. Each remote
' operation has three entry points. The blocking method packs its arguments into an object array
' for Invoke and casts the first result. Two asynchronous overloads call InvokeAsync and route
' completion through a private callback that raises that operation's event. The constructor reads
' the endpoint from application settings. The shadowed Url and UseDefaultCredentials properties
' share one flag, so default credentials switched on for a localhost endpoint are dropped again
' when the address moves elsewhere, unless the caller set them on purpose.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.galderellicence
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GaldeRelLicenceSoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class GaldeRelLicence
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor must run first, because the Url and credential members used
            ' below are stored in the base protocol class.
            MyBase.New
            ' The assignment goes through the shadowing Url setter, not straight to the base. If
            ' the base address is still unset at this point, IsLocalFileSystemWebService returns
            ' False for it, so the setter's condition fails and only the address is stored. A
            ' malformed settings value makes the System.Uri parse in IsLocalFileSystemWebService
            ' throw here, during construction.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_galderellicence_GaldeRelLicence
            ' The True branch covers only a localhost endpoint on port 1024 or above. For example,
            ' a localhost address on port 8080 takes this branch, while one with no explicit port
            ' (default 80 or 443) takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowing UseDefaultCredentials setter, which also sets
                ' the explicit flag to True as a side effect.
                Me.UseDefaultCredentials = true
                ' This must come after the line above, because it resets the flag to False. That
                ' marks the credentials as switched on automatically rather than by the caller. If
                ' the two lines were swapped, the flag would end up True, and moving to a remote
                ' address would keep sending default credentials.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any non-local endpoint the flag starts as True. The Url setter's AndAlso
                ' chain then fails at its second test, so later address changes never touch the
                ' credential setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that every address change first checks whether automatically
        ''' enabled default credentials must be withdrawn. Callers holding a reference typed as the
        ''' base class bypass this check, because Shadows is not an override.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Reading needs no extra logic; the base value is the single store for the
                ' address.
                Return MyBase.Url
            End Get
            Set
                ' All three tests must hold: the current address is a local high-port one, the
                ' credentials were enabled by the constructor and not by a caller, and the new
                ' address is not local. For example, after construction on a localhost port 8080
                ' address (credentials on, flag False), switching to a remote host turns them off.
                ' Switching to another localhost high port leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly, so the explicit flag stays False.
                    ' Going through the shadowing setter would flip the flag to True and record
                    ' the withdrawal as a caller's decision.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The address is stored only after the check, because the check needs the old
                ' address in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment by outside code is recorded as
        ''' explicit. After that, the Url setter no longer changes the credential setting on its
        ''' own.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The value is stored first; the flag update below does not depend on it.
                MyBase.UseDefaultCredentials = value
                ' This is set even when the value is False. A caller who turns credentials off
                ' explicitly is treated the same as one who turns them on.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetRelayServerInfo", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRelayServerInfo(ByVal LicenceNo As String, ByVal Password As String) As RelayServerInfo
            ' Invoke sends the operation by name and serializes the array in order, so the element
            ' order must match the method's parameter order. A SOAP fault or transport error
            ' surfaces as an exception from this call.
            Dim results() As Object = Me.Invoke("GetRelayServerInfo", New Object() {LicenceNo, Password})
            ' The first element of the returned array is the operation's return value; a result of
            ' another type makes the cast throw InvalidCastException.
            Return CType(results(0),RelayServerInfo)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetRelayServerInfoAsync(ByVal LicenceNo As String, ByVal Password As String)
            ' Passes Nothing as the user state, so there is no token by which CancelAsync can
            ' single out this particular call.
            Me.GetRelayServerInfoAsync(LicenceNo, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetRelayServerInfoAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal userState As Object)
            ' The completion delegate is created on first use and then kept in a field, so every
            ' later asynchronous call of this operation reuses the same instance.
            If (Me.GetRelayServerInfoOperationCompleted Is Nothing) Then
                Me.GetRelayServerInfoOperationCompleted = AddressOf Me.OnGetRelayServerInfoOperationCompleted
            End If
            ' InvokeAsync returns at once. When the call finishes, the delegate receives an
            ' InvokeCompletedEventArgs carrying the results, any error, the cancelled state and
            ' the user state.
            Me.InvokeAsync("GetRelayServerInfo", New Object() {LicenceNo, Password}, Me.GetRelayServerInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an asynchronous GetRelayServerInfo call completes, and turns the base
        ''' completion data into the operation's typed event.
        ''' </summary>
        Private Sub OnGetRelayServerInfoOperationCompleted(ByVal arg As Object)
            ' The test reads the event's backing field. With no handler attached, the outcome is
            ' dropped, including any error.
            If (Not (Me.GetRelayServerInfoCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs, so this cast matches what
                ' InvokeAsync supplies.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is handed to the typed args class so that a handler can read the
                ' returned info. Handlers should check Error and Cancelled before reading the
                ' result.
                RaiseEvent GetRelayServerInfoCompleted(Me, New GetRelayServerInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetAccoutingServerInfo", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccoutingServerInfo(ByVal Password As String) As AccountingServerInfo
            ' The wire operation name keeps the spelling used in the SOAP action, and the sole
            ' argument is the password. Correcting the spelling in the string alone would no
            ' longer match the service's operation.
            Dim results() As Object = Me.Invoke("GetAccoutingServerInfo", New Object() {Password})
            ' The result is cast to AccountingServerInfo; Nothing from the service comes back as
            ' Nothing.
            Return CType(results(0),AccountingServerInfo)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAccoutingServerInfoAsync(ByVal Password As String)
            ' Starts the call with no user state, so it cannot be cancelled individually.
            Me.GetAccoutingServerInfoAsync(Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAccoutingServerInfoAsync(ByVal Password As String, ByVal userState As Object)
            ' The delegate is cached on first use, following the same pattern as the other
            ' operations.
            If (Me.GetAccoutingServerInfoOperationCompleted Is Nothing) Then
                Me.GetAccoutingServerInfoOperationCompleted = AddressOf Me.OnGetAccoutingServerInfoOperationCompleted
            End If
            ' The argument array holds only the password, matching the synchronous call above.
            Me.InvokeAsync("GetAccoutingServerInfo", New Object() {Password}, Me.GetAccoutingServerInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for the accounting-server lookup; it raises the typed event only
        ''' when a handler is attached.
        ''' </summary>
        Private Sub OnGetAccoutingServerInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAccoutingServerInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the results so that a handler gets the AccountingServerInfo along with
                ' error and cancellation data.
                RaiseEvent GetAccoutingServerInfoCompleted(Me, New GetAccoutingServerInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/RegisterALTALIOStatistics", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegisterALTALIOStatistics(ByVal uniqueKey As System.Guid, ByVal computerName As String, ByVal userName As String, ByVal databases() As String) As System.Guid
            ' Four values are sent in order: a Guid key, two strings and a string array. The array
            ' is serialized as a sequence of elements, and a Nothing array is passed to the
            ' serializer unchanged.
            Dim results() As Object = Me.Invoke("RegisterALTALIOStatistics", New Object() {uniqueKey, computerName, userName, databases})
            ' The return value is a Guid, a value type, so the cast unboxes the first result
            ' element.
            Return CType(results(0),System.Guid)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RegisterALTALIOStatisticsAsync(ByVal uniqueKey As System.Guid, ByVal computerName As String, ByVal userName As String, ByVal databases() As String)
            ' Convenience overload that passes Nothing as the user state.
            Me.RegisterALTALIOStatisticsAsync(uniqueKey, computerName, userName, databases, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterALTALIOStatisticsAsync(ByVal uniqueKey As System.Guid, ByVal computerName As String, ByVal userName As String, ByVal databases() As String, ByVal userState As Object)
            ' Lazily creates the shared completion delegate for the statistics registration.
            If (Me.RegisterALTALIOStatisticsOperationCompleted Is Nothing) Then
                Me.RegisterALTALIOStatisticsOperationCompleted = AddressOf Me.OnRegisterALTALIOStatisticsOperationCompleted
            End If
            ' The argument order is the same as the synchronous call; both must change together if
            ' the operation's parameters change.
            Me.InvokeAsync("RegisterALTALIOStatistics", New Object() {uniqueKey, computerName, userName, databases}, Me.RegisterALTALIOStatisticsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for the statistics registration; it raises the event with the
        ''' returned Guid wrapped in typed args.
        ''' </summary>
        Private Sub OnRegisterALTALIOStatisticsOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterALTALIOStatisticsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is passed along so that a handler can read the Guid the service
                ' returned.
                RaiseEvent RegisterALTALIOStatisticsCompleted(Me, New RegisterALTALIOStatisticsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/RegisterALTALIOTime", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterALTALIOTime(ByVal Server As String, ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String, ByVal EmployeeCount As Integer, ByVal NetworkDeployed As Boolean)
            ' The operation returns nothing, so Invoke's result array is ignored. The call still
            ' blocks until the response or a fault arrives.
            Me.Invoke("RegisterALTALIOTime", New Object() {Server, Database, ComputerName, UserName, EmployeeCount, NetworkDeployed})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterALTALIOTimeAsync(ByVal Server As String, ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String, ByVal EmployeeCount As Integer, ByVal NetworkDeployed As Boolean)
            ' Convenience overload for the time registration; it passes Nothing as the user state.
            Me.RegisterALTALIOTimeAsync(Server, Database, ComputerName, UserName, EmployeeCount, NetworkDeployed, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterALTALIOTimeAsync(ByVal Server As String, ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String, ByVal EmployeeCount As Integer, ByVal NetworkDeployed As Boolean, ByVal userState As Object)
            ' Lazily creates the completion delegate, which is then reused by every asynchronous
            ' time registration.
            If (Me.RegisterALTALIOTimeOperationCompleted Is Nothing) Then
                Me.RegisterALTALIOTimeOperationCompleted = AddressOf Me.OnRegisterALTALIOTimeOperationCompleted
            End If
            ' Six values go in order, with EmployeeCount as an Integer and NetworkDeployed as a
            ' Boolean.
            Me.InvokeAsync("RegisterALTALIOTime", New Object() {Server, Database, ComputerName, UserName, EmployeeCount, NetworkDeployed}, Me.RegisterALTALIOTimeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for an operation with no return value.
        ''' </summary>
        Private Sub OnRegisterALTALIOTimeOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterALTALIOTimeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Plain AsyncCompletedEventArgs is enough here, since there is no result to
                ' expose, only error, cancellation and user state.
                RaiseEvent RegisterALTALIOTimeCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/RegisterDIX", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterDIX(ByVal LicenceNo As String, ByVal Name As String, ByVal ComputerName As String, ByVal UserName As String, ByVal FTPServer As String, ByVal LastSettlement As Integer, ByVal LastShipment As Integer, ByVal LastOrder As Integer)
            ' Eight values are sent; the last three are integers and the first five are strings. A
            ' Nothing string is passed on to the serializer as is.
            Me.Invoke("RegisterDIX", New Object() {LicenceNo, Name, ComputerName, UserName, FTPServer, LastSettlement, LastShipment, LastOrder})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterDIXAsync(ByVal LicenceNo As String, ByVal Name As String, ByVal ComputerName As String, ByVal UserName As String, ByVal FTPServer As String, ByVal LastSettlement As Integer, ByVal LastShipment As Integer, ByVal LastOrder As Integer)
            ' Forwards to the full overload with no user state.
            Me.RegisterDIXAsync(LicenceNo, Name, ComputerName, UserName, FTPServer, LastSettlement, LastShipment, LastOrder, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterDIXAsync(ByVal LicenceNo As String, ByVal Name As String, ByVal ComputerName As String, ByVal UserName As String, ByVal FTPServer As String, ByVal LastSettlement As Integer, ByVal LastShipment As Integer, ByVal LastOrder As Integer, ByVal userState As Object)
            ' Lazily creates the completion delegate for this registration.
            If (Me.RegisterDIXOperationCompleted Is Nothing) Then
                Me.RegisterDIXOperationCompleted = AddressOf Me.OnRegisterDIXOperationCompleted
            End If
            ' The array mirrors the synchronous RegisterDIX call element for element.
            Me.InvokeAsync("RegisterDIX", New Object() {LicenceNo, Name, ComputerName, UserName, FTPServer, LastSettlement, LastShipment, LastOrder}, Me.RegisterDIXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback; with no handler attached, any error from the call is discarded.
        ''' </summary>
        Private Sub OnRegisterDIXOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterDIXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' No return value exists, so only error, cancellation and user state reach the
                ' handler.
                RaiseEvent RegisterDIXCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/RegisterAltalioService", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterAltalioService(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String)
            ' Here LicenceNo is an Integer, whereas the other operations take it as a String.
            ' Callers must pass the number form, and the type must match the service's schema for
            ' this operation.
            Me.Invoke("RegisterAltalioService", New Object() {LicenceNo, Version, Info})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterAltalioServiceAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String)
            ' Convenience overload with no user state.
            Me.RegisterAltalioServiceAsync(LicenceNo, Version, Info, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterAltalioServiceAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal userState As Object)
            ' Creates the completion delegate on first use.
            If (Me.RegisterAltalioServiceOperationCompleted Is Nothing) Then
                Me.RegisterAltalioServiceOperationCompleted = AddressOf Me.OnRegisterAltalioServiceOperationCompleted
            End If
            ' Three values go in order: the integer licence number, the version and the info text.
            Me.InvokeAsync("RegisterAltalioService", New Object() {LicenceNo, Version, Info}, Me.RegisterAltalioServiceOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for the single-service registration.
        ''' </summary>
        Private Sub OnRegisterAltalioServiceOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterAltalioServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event with no result payload.
                RaiseEvent RegisterAltalioServiceCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/RegisterAltalioServices", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterAltalioServices(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal Server As String, ByVal Db As String)
            ' Extends the previous operation with a server and database name. It is a separate
            ' remote operation with its own name, not an overload on the wire.
            Me.Invoke("RegisterAltalioServices", New Object() {LicenceNo, Version, Info, Server, Db})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterAltalioServicesAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal Server As String, ByVal Db As String)
            ' Forwards to the full overload with Nothing as the user state.
            Me.RegisterAltalioServicesAsync(LicenceNo, Version, Info, Server, Db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterAltalioServicesAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal Server As String, ByVal Db As String, ByVal userState As Object)
            ' Lazily creates the completion delegate for the multi-service registration.
            If (Me.RegisterAltalioServicesOperationCompleted Is Nothing) Then
                Me.RegisterAltalioServicesOperationCompleted = AddressOf Me.OnRegisterAltalioServicesOperationCompleted
            End If
            ' Five values are sent; the order must stay as declared above.
            Me.InvokeAsync("RegisterAltalioServices", New Object() {LicenceNo, Version, Info, Server, Db}, Me.RegisterAltalioServicesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback; it raises the event only when a handler is attached.
        ''' </summary>
        Private Sub OnRegisterAltalioServicesOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterAltalioServicesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' There is no return value, so the args carry only error, cancellation and user
                ' state.
                RaiseEvent RegisterAltalioServicesCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/ReportError", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ReportError(ByVal LicenceNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal CurrentForm As String, ByVal ErrorMessage As String, ByVal Details As String, ByVal TotalMem As Long, ByVal AvailMem As Long)
            ' Twelve values are sent. The last two are Long memory figures and the other ten are
            ' strings. A failure in the report call itself throws here, so callers reporting from
            ' an error path need their own handling.
            Me.Invoke("ReportError", New Object() {LicenceNo, ComputerName, UserName, Programversion, NetVersion, WindowsVersion, SQLVersion, CurrentForm, ErrorMessage, Details, TotalMem, AvailMem})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ReportErrorAsync(ByVal LicenceNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal CurrentForm As String, ByVal ErrorMessage As String, ByVal Details As String, ByVal TotalMem As Long, ByVal AvailMem As Long)
            ' Fire-and-forget style overload with no user state; the outcome is seen only if a
            ' ReportErrorCompleted handler is attached.
            Me.ReportErrorAsync(LicenceNo, ComputerName, UserName, Programversion, NetVersion, WindowsVersion, SQLVersion, CurrentForm, ErrorMessage, Details, TotalMem, AvailMem, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ReportErrorAsync(ByVal LicenceNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal CurrentForm As String, ByVal ErrorMessage As String, ByVal Details As String, ByVal TotalMem As Long, ByVal AvailMem As Long, ByVal userState As Object)
            ' Creates the completion delegate once and reuses it.
            If (Me.ReportErrorOperationCompleted Is Nothing) Then
                Me.ReportErrorOperationCompleted = AddressOf Me.OnReportErrorOperationCompleted
            End If
            ' The array order is identical to the synchronous ReportError call.
            Me.InvokeAsync("ReportError", New Object() {LicenceNo, ComputerName, UserName, Programversion, NetVersion, WindowsVersion, SQLVersion, CurrentForm, ErrorMessage, Details, TotalMem, AvailMem}, Me.ReportErrorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for the error report.
        ''' </summary>
        Private Sub OnReportErrorOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReportErrorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors from the report call reach only the event handler; without one, they are
                ' silently lost.
                RaiseEvent ReportErrorCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/UpdateVersionNo", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub UpdateVersionNo(ByVal LicenceNo As String, ByVal VersionNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetworkDeployed As Boolean, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal Processor As String, ByVal TotalMem As Long, ByVal ComputerGuid As System.Guid, ByVal SqlServerGuid As System.Guid, ByVal SqlServer As String, ByVal SqlDb As String, ByVal SqlDbGuid As System.Guid, ByVal updateLocation As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal language As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal ItuDriver As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal displayInUse As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal autoOpenForm As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal weightInUse As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal bookingSystem As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal cashMachineType As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal customerScreenNo As System.Nullable(Of Integer), ByVal customerScreenImageCatalog As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal webRegisterVersion As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal useInternalEmail As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal selfServiceOrderForm As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal displayWidth As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal displayHeight As System.Nullable(Of Integer))
            ' Sends 31 values in the declared order. Seventeen come first, ending with
            ' updateLocation, followed by the nullable settings, the image catalog string and the
            ' display size. Parameters marked with XmlElement IsNullable True are written as nil
            ' elements when Nothing, rather than left out. Adding a value means updating this
            ' array and both asynchronous overloads in the same position.
            Me.Invoke("UpdateVersionNo", New Object() {LicenceNo, VersionNo, ComputerName, UserName, Programversion, NetworkDeployed, NetVersion, WindowsVersion, SQLVersion, Processor, TotalMem, ComputerGuid, SqlServerGuid, SqlServer, SqlDb, SqlDbGuid, updateLocation, language, ItuDriver, displayInUse, autoOpenForm, weightInUse, bookingSystem, cashMachineType, customerScreenNo, customerScreenImageCatalog, webRegisterVersion, useInternalEmail, selfServiceOrderForm, displayWidth, displayHeight})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateVersionNoAsync(ByVal LicenceNo As String, ByVal VersionNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetworkDeployed As Boolean, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal Processor As String, ByVal TotalMem As Long, ByVal ComputerGuid As System.Guid, ByVal SqlServerGuid As System.Guid, ByVal SqlServer As String, ByVal SqlDb As String, ByVal SqlDbGuid As System.Guid, ByVal updateLocation As String, ByVal language As System.Nullable(Of Integer), ByVal ItuDriver As System.Nullable(Of Integer), ByVal displayInUse As System.Nullable(Of Boolean), ByVal autoOpenForm As System.Nullable(Of Integer), ByVal weightInUse As System.Nullable(Of Boolean), ByVal bookingSystem As System.Nullable(Of Integer), ByVal cashMachineType As System.Nullable(Of Integer), ByVal customerScreenNo As System.Nullable(Of Integer), ByVal customerScreenImageCatalog As String, ByVal webRegisterVersion As System.Nullable(Of Integer), ByVal useInternalEmail As System.Nullable(Of Boolean), ByVal selfServiceOrderForm As System.Nullable(Of Boolean), ByVal displayWidth As System.Nullable(Of Integer), ByVal displayHeight As System.Nullable(Of Integer))
            ' The asynchronous overloads carry no XmlElement attributes. They pass the same values
            ' to the operation named UpdateVersionNo, so its serialization shape applies.
            Me.UpdateVersionNoAsync(LicenceNo, VersionNo, ComputerName, UserName, Programversion, NetworkDeployed, NetVersion, WindowsVersion, SQLVersion, Processor, TotalMem, ComputerGuid, SqlServerGuid, SqlServer, SqlDb, SqlDbGuid, updateLocation, language, ItuDriver, displayInUse, autoOpenForm, weightInUse, bookingSystem, cashMachineType, customerScreenNo, customerScreenImageCatalog, webRegisterVersion, useInternalEmail, selfServiceOrderForm, displayWidth, displayHeight, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateVersionNoAsync(ByVal LicenceNo As String, ByVal VersionNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetworkDeployed As Boolean, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal Processor As String, ByVal TotalMem As Long, ByVal ComputerGuid As System.Guid, ByVal SqlServerGuid As System.Guid, ByVal SqlServer As String, ByVal SqlDb As String, ByVal SqlDbGuid As System.Guid, ByVal updateLocation As String, ByVal language As System.Nullable(Of Integer), ByVal ItuDriver As System.Nullable(Of Integer), ByVal displayInUse As System.Nullable(Of Boolean), ByVal autoOpenForm As System.Nullable(Of Integer), ByVal weightInUse As System.Nullable(Of Boolean), ByVal bookingSystem As System.Nullable(Of Integer), ByVal cashMachineType As System.Nullable(Of Integer), ByVal customerScreenNo As System.Nullable(Of Integer), ByVal customerScreenImageCatalog As String, ByVal webRegisterVersion As System.Nullable(Of Integer), ByVal useInternalEmail As System.Nullable(Of Boolean), ByVal selfServiceOrderForm As System.Nullable(Of Boolean), ByVal displayWidth As System.Nullable(Of Integer), ByVal displayHeight As System.Nullable(Of Integer), ByVal userState As Object)
            ' Lazily creates the completion delegate for version updates.
            If (Me.UpdateVersionNoOperationCompleted Is Nothing) Then
                Me.UpdateVersionNoOperationCompleted = AddressOf Me.OnUpdateVersionNoOperationCompleted
            End If
            ' Same 31 values in the same order as the synchronous call; a mismatch would pair
            ' values with the wrong elements.
            Me.InvokeAsync("UpdateVersionNo", New Object() {LicenceNo, VersionNo, ComputerName, UserName, Programversion, NetworkDeployed, NetVersion, WindowsVersion, SQLVersion, Processor, TotalMem, ComputerGuid, SqlServerGuid, SqlServer, SqlDb, SqlDbGuid, updateLocation, language, ItuDriver, displayInUse, autoOpenForm, weightInUse, bookingSystem, cashMachineType, customerScreenNo, customerScreenImageCatalog, webRegisterVersion, useInternalEmail, selfServiceOrderForm, displayWidth, displayHeight}, Me.UpdateVersionNoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for the version update, which has no return value.
        ''' </summary>
        Private Sub OnUpdateVersionNoOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateVersionNoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The handler receives only error, cancellation and user state.
                RaiseEvent UpdateVersionNoCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetLicence", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLicence(ByVal LicenceNo As String) As LicenceInfo
            ' Looks up a licence by its number and returns the first result element.
            Dim results() As Object = Me.Invoke("GetLicence", New Object() {LicenceNo})
            ' The cast yields LicenceInfo, or Nothing if the service returned none.
            Return CType(results(0),LicenceInfo)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetLicenceAsync(ByVal LicenceNo As String)
            ' Convenience overload with no user state.
            Me.GetLicenceAsync(LicenceNo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetLicenceAsync(ByVal LicenceNo As String, ByVal userState As Object)
            ' Creates the completion delegate once per client instance.
            If (Me.GetLicenceOperationCompleted Is Nothing) Then
                Me.GetLicenceOperationCompleted = AddressOf Me.OnGetLicenceOperationCompleted
            End If
            ' The single-element array matches the synchronous GetLicence call.
            Me.InvokeAsync("GetLicence", New Object() {LicenceNo}, Me.GetLicenceOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback that exposes the LicenceInfo through typed args.
        ''' </summary>
        Private Sub OnGetLicenceOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLicenceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is forwarded so that the handler can read the licence info after
                ' checking Error.
                RaiseEvent GetLicenceCompleted(Me, New GetLicenceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/RegisterAsPowerUser", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegisterAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid) As RegisterAsPowerUserResult
            ' Four values are sent: licence number, machine name, user name and a Guid. The same
            ' four also drive unregister, login and logout, so callers keep one consistent
            ' identity across those calls.
            Dim results() As Object = Me.Invoke("RegisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
            ' The result type RegisterAsPowerUserResult is shared with UnregisterAsPowerUser.
            Return CType(results(0),RegisterAsPowerUserResult)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RegisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            ' Convenience overload with no user state.
            Me.RegisterAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            ' Lazily creates the completion delegate for registration.
            If (Me.RegisterAsPowerUserOperationCompleted Is Nothing) Then
                Me.RegisterAsPowerUserOperationCompleted = AddressOf Me.OnRegisterAsPowerUserOperationCompleted
            End If
            ' The argument order matches the synchronous RegisterAsPowerUser call.
            Me.InvokeAsync("RegisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.RegisterAsPowerUserOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for registration.
        ''' </summary>
        Private Sub OnRegisterAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the results so that the handler gets the typed registration result.
                RaiseEvent RegisterAsPowerUserCompleted(Me, New RegisterAsPowerUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/UnregisterAsPowerUser", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UnregisterAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid) As RegisterAsPowerUserResult
            ' Uses the same argument shape as registration and returns the same result type, but
            ' calls the separate UnregisterAsPowerUser operation.
            Dim results() As Object = Me.Invoke("UnregisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
            ' The result is cast to RegisterAsPowerUserResult, as for registration.
            Return CType(results(0),RegisterAsPowerUserResult)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UnregisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            ' Convenience overload with no user state.
            Me.UnregisterAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UnregisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            ' Lazily creates the delegate for unregistering.
            If (Me.UnregisterAsPowerUserOperationCompleted Is Nothing) Then
                Me.UnregisterAsPowerUserOperationCompleted = AddressOf Me.OnUnregisterAsPowerUserOperationCompleted
            End If
            ' The same four identity values are sent, under the unregister operation name.
            Me.InvokeAsync("UnregisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.UnregisterAsPowerUserOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for unregistering.
        ''' </summary>
        Private Sub OnUnregisterAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.UnregisterAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args expose the shared result type to the handler.
                RaiseEvent UnregisterAsPowerUserCompleted(Me, New UnregisterAsPowerUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LoginAsPowerUser", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoginAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid) As LoginPowerUserResult
            ' Logs in with the same four identity values and returns a LoginPowerUserResult.
            Dim results() As Object = Me.Invoke("LoginAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
            ' A result of another type makes this cast throw.
            Return CType(results(0),LoginPowerUserResult)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LoginAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            ' Convenience overload with no user state.
            Me.LoginAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LoginAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            ' Lazily creates the delegate for login.
            If (Me.LoginAsPowerUserOperationCompleted Is Nothing) Then
                Me.LoginAsPowerUserOperationCompleted = AddressOf Me.OnLoginAsPowerUserOperationCompleted
            End If
            ' The argument array matches the synchronous login call.
            Me.InvokeAsync("LoginAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.LoginAsPowerUserOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for login.
        ''' </summary>
        Private Sub OnLoginAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoginAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is forwarded so that the handler can read the login result.
                RaiseEvent LoginAsPowerUserCompleted(Me, New LoginAsPowerUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/LogoutAsPowerUser", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub LogoutAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            ' Logout returns nothing; the call still blocks until the service answers or faults.
            Me.Invoke("LogoutAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LogoutAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            ' Convenience overload with no user state.
            Me.LogoutAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LogoutAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            ' Lazily creates the delegate for logout.
            If (Me.LogoutAsPowerUserOperationCompleted Is Nothing) Then
                Me.LogoutAsPowerUserOperationCompleted = AddressOf Me.OnLogoutAsPowerUserOperationCompleted
            End If
            ' The same four identity values are sent under the logout operation name.
            Me.InvokeAsync("LogoutAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.LogoutAsPowerUserOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for logout.
        ''' </summary>
        Private Sub OnLogoutAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' With no return value, only error, cancellation and user state are passed on.
                RaiseEvent LogoutAsPowerUserCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancellation is matched by the userState given when the call was started, so only
            ' calls started with a non-Nothing state can be targeted this way.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an address counts as a local test endpoint: the host must be the text
        ''' localhost in any letter case, and the port must be at least 1024. The constructor and
        ''' the Url setter rely on it to decide whether default credentials are switched on
        ''' automatically or withdrawn.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Returns False for Nothing before any parsing, so an unset address never counts as
            ' local.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws for relative or malformed text, so an invalid address fails here
            ' rather than returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host test compares text, not addresses, so a loopback IP with port 8080 returns
            ' False while a LOCALHOST host with port 8080 returns True. An address without an
            ' explicit port gets the scheme default (80 or 443), which is below 1024.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Every address that fails either test is treated as non-local.
            Return false
        End Function
    End Class
    
End Namespace
