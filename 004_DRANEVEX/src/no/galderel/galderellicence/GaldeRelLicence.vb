' Wraps a SOAP licensing service in a proxy class where every operation can be called blocking or
' in the background. A blocking call packs its arguments into an object array in declaration order
' and hands them, with the operation name, to the inherited Invoke. For operations that return
' data, it then casts the first element of the returned array to the result type. A background
' call does the same through InvokeAsync, passing a completion delegate cached in a per-operation
' field; that delegate unwraps the outcome and raises the matching Completed event only when a
' handler is attached. The endpoint comes from application settings, and the Url and
' UseDefaultCredentials properties share a flag that decides whether automatically enabled
' credentials are switched off when the endpoint moves away from localhost.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.galderellicence
    
    ''' <summary>
    ''' Each operation appears in three forms: a blocking method, an Async overload without user
    ''' state that forwards Nothing, and an Async overload with user state that does the work. The
    ''' binding attribute ties the class to the service's SOAP binding, and each SoapDocumentMethod
    ''' attribute supplies the action and namespaces used to build that operation's request.
    ''' DebuggerStepThrough makes the debugger step over these members instead of into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GaldeRelLicenceSoap", [Namespace]:="http://GaldeRel.example/WebServices")>  _
    Public Class GaldeRelLicence
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks, one per operation, each created the first time its Async overload
        ''' runs and reused afterwards, so every InvokeAsync call for that operation gets the same
        ''' delegate. Each stays Nothing until its operation is first started in the background.
        ''' </summary>
        Private GetRelayServerInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAccoutingServerInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterALTALIOStatisticsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterALTALIOTimeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterDIXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterAltalioServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterAltalioServicesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReportErrorOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateVersionNoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLicenceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterAsPowerUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UnregisterAsPowerUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoginAsPowerUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogoutAsPowerUserOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials was chosen by the caller (True) or switched on
        ''' automatically for a localhost endpoint (False). The Url setter clears credentials only
        ''' while this is False, so a value assigned through this class's UseDefaultCredentials
        ''' property is not overridden by a later URL change.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Starts from the endpoint stored in application settings and picks the credential mode
        ''' from it.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowed setter below rather than only the base
            ' property; at this moment the explicit-credentials flag still holds its default of
            ' False.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_galderellicence_GaldeRelLicence
            ' A URL naming localhost on port 1024 or higher counts as local; see
            ' IsLocalFileSystemWebService at the end of the class.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Going through the shadowed property sets the explicit flag to True as a side
                ' effect, so the next line must come after this one to put it back to False.
                ' Swapping them would leave the automatic choice marked as explicit, and the Url
                ' setter would then never clear it.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote endpoint the current credential setting is treated as chosen, so
                ' later Url changes leave UseDefaultCredentials untouched.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving from a localhost endpoint to another host can drop
        ''' credentials that were switched on automatically. Because the property shadows rather
        ''' than overrides, code that sets Url through a SoapHttpClientProtocol reference skips this
        ''' check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the old URL is local, credentials were enabled
                ' automatically, and the new URL is not local. Example: old URL localhost port
                ' 8080, flag False, new URL on another host gives credentials off; new URL
                ' localhost port 5000 leaves them on. AndAlso stops early, so the new value is
                ' parsed as a URI only when the first two conditions already hold.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays False; going
                    ' through Me.UseDefaultCredentials would mark this automatic change as a
                    ' caller's choice. Nothing here turns credentials back on if the URL later
                    ' returns to localhost.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored only after the check, because the check must read the old
                ' value still held in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment made through this class, True or False,
        ''' marks the choice as explicit and stops the Url setter from changing it later.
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
        ''' One event per operation, raised from the matching On...OperationCompleted callback after
        ''' an Async call finishes, fails or is cancelled. Operations that return data use their own
        ''' event-args types built from the results array; those without a return value pass a plain
        ''' AsyncCompletedEventArgs. When the call is started on a thread with a synchronization
        ''' context, such as the Windows Forms UI thread, handlers run back on that thread.
        ''' </summary>
        Public Event GetRelayServerInfoCompleted As GetRelayServerInfoCompletedEventHandler
        
        Public Event GetAccoutingServerInfoCompleted As GetAccoutingServerInfoCompletedEventHandler
        
        Public Event RegisterALTALIOStatisticsCompleted As RegisterALTALIOStatisticsCompletedEventHandler
        
        Public Event RegisterALTALIOTimeCompleted As RegisterALTALIOTimeCompletedEventHandler
        
        Public Event RegisterDIXCompleted As RegisterDIXCompletedEventHandler
        
        Public Event RegisterAltalioServiceCompleted As RegisterAltalioServiceCompletedEventHandler
        
        Public Event RegisterAltalioServicesCompleted As RegisterAltalioServicesCompletedEventHandler
        
        Public Event ReportErrorCompleted As ReportErrorCompletedEventHandler
        
        Public Event UpdateVersionNoCompleted As UpdateVersionNoCompletedEventHandler
        
        Public Event GetLicenceCompleted As GetLicenceCompletedEventHandler
        
        Public Event RegisterAsPowerUserCompleted As RegisterAsPowerUserCompletedEventHandler
        
        Public Event UnregisterAsPowerUserCompleted As UnregisterAsPowerUserCompletedEventHandler
        
        Public Event LoginAsPowerUserCompleted As LoginAsPowerUserCompletedEventHandler
        
        Public Event LogoutAsPowerUserCompleted As LogoutAsPowerUserCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal wrapped style: the parameters become child elements of one request
        ''' element named after the operation, in the order they are declared.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/GetRelayServerInfo", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRelayServerInfo(ByVal LicenceNo As String, ByVal Password As String) As RelayServerInfo
            ' Blocks until the reply arrives or the request times out. A SOAP fault from the
            ' service surfaces as a SoapException and a transport failure as a WebException, so
            ' callers must be ready to catch these; nothing here retries.
            Dim results() As Object = Me.Invoke("GetRelayServerInfo", New Object() {LicenceNo, Password})
            ' The return value is the first element of the array Invoke hands back.
            Return CType(results(0),RelayServerInfo)
        End Function
        
        ''' <summary>
        ''' Starts the call with no user state, so its completion can be told apart from other
        ''' pending calls only by which event fires.
        ''' </summary>
        Public Overloads Sub GetRelayServerInfoAsync(ByVal LicenceNo As String, ByVal Password As String)
            Me.GetRelayServerInfoAsync(LicenceNo, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once; the request runs in the background and its outcome arrives through
        ''' GetRelayServerInfoCompleted. The userState object comes back unchanged in the event args
        ''' and is the key CancelAsync uses to find this call.
        ''' </summary>
        Public Overloads Sub GetRelayServerInfoAsync(ByVal LicenceNo As String, ByVal Password As String, ByVal userState As Object)
            ' Creates the callback delegate once and keeps it in the field, so repeated calls do
            ' not build a new delegate each time.
            If (Me.GetRelayServerInfoOperationCompleted Is Nothing) Then
                Me.GetRelayServerInfoOperationCompleted = AddressOf Me.OnGetRelayServerInfoOperationCompleted
            End If
            ' The argument array must keep the same order as the blocking method's parameters. The
            ' request is serialized by position using the description of the blocking method,
            ' which is found through the operation name passed here.
            Me.InvokeAsync("GetRelayServerInfo", New Object() {LicenceNo, Password}, Me.GetRelayServerInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the background call ends, with arg holding the results, any error, the cancel
        ''' flag and the user state.
        ''' </summary>
        Private Sub OnGetRelayServerInfoOperationCompleted(ByVal arg As Object)
            ' GetRelayServerInfoCompletedEvent is the hidden delegate field Visual Basic creates
            ' for the event. When nobody has subscribed it is Nothing, and the outcome, including
            ' any error, is dropped silently.
            If (Not (Me.GetRelayServerInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is passed on as received; on error or cancellation it carries no usable
                ' value, so handlers should check Error and Cancelled before reading the result.
                RaiseEvent GetRelayServerInfoCompleted(Me, New GetRelayServerInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike GetRelayServerInfo, this operation takes only a password and no licence number.
        ''' The operation name string in the attribute, in Invoke and in InvokeAsync must stay
        ''' identical to the service's operation name, because the request is routed by it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/GetAccoutingServerInfo", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccoutingServerInfo(ByVal Password As String) As AccountingServerInfo
            Dim results() As Object = Me.Invoke("GetAccoutingServerInfo", New Object() {Password})
            ' Same unpacking as GetRelayServerInfo: the first array element is cast to
            ' AccountingServerInfo.
            Return CType(results(0),AccountingServerInfo)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as user state.
        ''' </summary>
        Public Overloads Sub GetAccoutingServerInfoAsync(ByVal Password As String)
            Me.GetAccoutingServerInfoAsync(Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same pattern as the relay request: a lazily created callback, then a background call
        ''' keyed by userState.
        ''' </summary>
        Public Overloads Sub GetAccoutingServerInfoAsync(ByVal Password As String, ByVal userState As Object)
            If (Me.GetAccoutingServerInfoOperationCompleted Is Nothing) Then
                Me.GetAccoutingServerInfoOperationCompleted = AddressOf Me.OnGetAccoutingServerInfoOperationCompleted
            End If
            Me.InvokeAsync("GetAccoutingServerInfo", New Object() {Password}, Me.GetAccoutingServerInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAccoutingServerInfoOperationCompleted(ByVal arg As Object)
            ' Raises GetAccoutingServerInfoCompleted only if a handler is attached; with none, the
            ' reply is discarded.
            If (Not (Me.GetAccoutingServerInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetAccoutingServerInfoCompleted(Me, New GetAccoutingServerInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a client key together with computer, user and database names, and returns the Guid
        ''' the service sends back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/RegisterALTALIOStatistics", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegisterALTALIOStatistics(ByVal uniqueKey As System.Guid, ByVal computerName As String, ByVal userName As String, ByVal databases() As String) As System.Guid
            Dim results() As Object = Me.Invoke("RegisterALTALIOStatistics", New Object() {uniqueKey, computerName, userName, databases})
            ' Guid is a value type, so CType unboxes the first result element here.
            Return CType(results(0),System.Guid)
        End Function
        
        Public Overloads Sub RegisterALTALIOStatisticsAsync(ByVal uniqueKey As System.Guid, ByVal computerName As String, ByVal userName As String, ByVal databases() As String)
            Me.RegisterALTALIOStatisticsAsync(uniqueKey, computerName, userName, databases, Nothing)
        End Sub
        
        ''' <summary>
        ''' The databases array is placed in the argument array as one element, in the same position
        ''' it holds in the blocking method's parameter list.
        ''' </summary>
        Public Overloads Sub RegisterALTALIOStatisticsAsync(ByVal uniqueKey As System.Guid, ByVal computerName As String, ByVal userName As String, ByVal databases() As String, ByVal userState As Object)
            If (Me.RegisterALTALIOStatisticsOperationCompleted Is Nothing) Then
                Me.RegisterALTALIOStatisticsOperationCompleted = AddressOf Me.OnRegisterALTALIOStatisticsOperationCompleted
            End If
            Me.InvokeAsync("RegisterALTALIOStatistics", New Object() {uniqueKey, computerName, userName, databases}, Me.RegisterALTALIOStatisticsOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterALTALIOStatisticsOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterALTALIOStatisticsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterALTALIOStatisticsCompleted(Me, New RegisterALTALIOStatisticsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Has no return value, so the blocking call only waits for the reply; the array Invoke
        ''' returns is not used. EmployeeCount travels as an integer element and NetworkDeployed as
        ''' a boolean element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/RegisterALTALIOTime", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterALTALIOTime(ByVal Server As String, ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String, ByVal EmployeeCount As Integer, ByVal NetworkDeployed As Boolean)
            Me.Invoke("RegisterALTALIOTime", New Object() {Server, Database, ComputerName, UserName, EmployeeCount, NetworkDeployed})
        End Sub
        
        Public Overloads Sub RegisterALTALIOTimeAsync(ByVal Server As String, ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String, ByVal EmployeeCount As Integer, ByVal NetworkDeployed As Boolean)
            Me.RegisterALTALIOTimeAsync(Server, Database, ComputerName, UserName, EmployeeCount, NetworkDeployed, Nothing)
        End Sub
        
        Public Overloads Sub RegisterALTALIOTimeAsync(ByVal Server As String, ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String, ByVal EmployeeCount As Integer, ByVal NetworkDeployed As Boolean, ByVal userState As Object)
            If (Me.RegisterALTALIOTimeOperationCompleted Is Nothing) Then
                Me.RegisterALTALIOTimeOperationCompleted = AddressOf Me.OnRegisterALTALIOTimeOperationCompleted
            End If
            ' Six arguments, in the order the blocking method declares them.
            Me.InvokeAsync("RegisterALTALIOTime", New Object() {Server, Database, ComputerName, UserName, EmployeeCount, NetworkDeployed}, Me.RegisterALTALIOTimeOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterALTALIOTimeOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterALTALIOTimeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' With nothing to return, completion uses a plain AsyncCompletedEventArgs carrying
                ' only the error, the cancel flag and the user state.
                RaiseEvent RegisterALTALIOTimeCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Eight values are sent in this order, the last three as integers.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/RegisterDIX", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterDIX(ByVal LicenceNo As String, ByVal Name As String, ByVal ComputerName As String, ByVal UserName As String, ByVal FTPServer As String, ByVal LastSettlement As Integer, ByVal LastShipment As Integer, ByVal LastOrder As Integer)
            Me.Invoke("RegisterDIX", New Object() {LicenceNo, Name, ComputerName, UserName, FTPServer, LastSettlement, LastShipment, LastOrder})
        End Sub
        
        Public Overloads Sub RegisterDIXAsync(ByVal LicenceNo As String, ByVal Name As String, ByVal ComputerName As String, ByVal UserName As String, ByVal FTPServer As String, ByVal LastSettlement As Integer, ByVal LastShipment As Integer, ByVal LastOrder As Integer)
            Me.RegisterDIXAsync(LicenceNo, Name, ComputerName, UserName, FTPServer, LastSettlement, LastShipment, LastOrder, Nothing)
        End Sub
        
        Public Overloads Sub RegisterDIXAsync(ByVal LicenceNo As String, ByVal Name As String, ByVal ComputerName As String, ByVal UserName As String, ByVal FTPServer As String, ByVal LastSettlement As Integer, ByVal LastShipment As Integer, ByVal LastOrder As Integer, ByVal userState As Object)
            If (Me.RegisterDIXOperationCompleted Is Nothing) Then
                Me.RegisterDIXOperationCompleted = AddressOf Me.OnRegisterDIXOperationCompleted
            End If
            ' Nine-parameter overload: the eight values plus userState, which is not sent to the
            ' service but only handed back in the completion event.
            Me.InvokeAsync("RegisterDIX", New Object() {LicenceNo, Name, ComputerName, UserName, FTPServer, LastSettlement, LastShipment, LastOrder}, Me.RegisterDIXOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterDIXOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterDIXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterDIXCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Here the licence number is an Integer, whereas most other operations take it as a
        ''' String, so callers must convert before calling.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/RegisterAltalioService", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterAltalioService(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String)
            Me.Invoke("RegisterAltalioService", New Object() {LicenceNo, Version, Info})
        End Sub
        
        Public Overloads Sub RegisterAltalioServiceAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String)
            Me.RegisterAltalioServiceAsync(LicenceNo, Version, Info, Nothing)
        End Sub
        
        Public Overloads Sub RegisterAltalioServiceAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal userState As Object)
            If (Me.RegisterAltalioServiceOperationCompleted Is Nothing) Then
                Me.RegisterAltalioServiceOperationCompleted = AddressOf Me.OnRegisterAltalioServiceOperationCompleted
            End If
            Me.InvokeAsync("RegisterAltalioService", New Object() {LicenceNo, Version, Info}, Me.RegisterAltalioServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterAltalioServiceOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterAltalioServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterAltalioServiceCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the same three values as RegisterAltalioService plus a server and a database name; the
        ''' two are separate service operations, selected by the operation name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/RegisterAltalioServices", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RegisterAltalioServices(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal Server As String, ByVal Db As String)
            Me.Invoke("RegisterAltalioServices", New Object() {LicenceNo, Version, Info, Server, Db})
        End Sub
        
        Public Overloads Sub RegisterAltalioServicesAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal Server As String, ByVal Db As String)
            Me.RegisterAltalioServicesAsync(LicenceNo, Version, Info, Server, Db, Nothing)
        End Sub
        
        Public Overloads Sub RegisterAltalioServicesAsync(ByVal LicenceNo As Integer, ByVal Version As String, ByVal Info As String, ByVal Server As String, ByVal Db As String, ByVal userState As Object)
            If (Me.RegisterAltalioServicesOperationCompleted Is Nothing) Then
                Me.RegisterAltalioServicesOperationCompleted = AddressOf Me.OnRegisterAltalioServicesOperationCompleted
            End If
            Me.InvokeAsync("RegisterAltalioServices", New Object() {LicenceNo, Version, Info, Server, Db}, Me.RegisterAltalioServicesOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterAltalioServicesOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterAltalioServicesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterAltalioServicesCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an error report with program, platform and memory details and receives no data
        ''' back. TotalMem and AvailMem are Long, so values above 2,147,483,647 fit, which an
        ''' Integer could not hold.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/ReportError", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ReportError(ByVal LicenceNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal CurrentForm As String, ByVal ErrorMessage As String, ByVal Details As String, ByVal TotalMem As Long, ByVal AvailMem As Long)
            ' Twelve values, packed in declaration order.
            Me.Invoke("ReportError", New Object() {LicenceNo, ComputerName, UserName, Programversion, NetVersion, WindowsVersion, SQLVersion, CurrentForm, ErrorMessage, Details, TotalMem, AvailMem})
        End Sub
        
        Public Overloads Sub ReportErrorAsync(ByVal LicenceNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal CurrentForm As String, ByVal ErrorMessage As String, ByVal Details As String, ByVal TotalMem As Long, ByVal AvailMem As Long)
            Me.ReportErrorAsync(LicenceNo, ComputerName, UserName, Programversion, NetVersion, WindowsVersion, SQLVersion, CurrentForm, ErrorMessage, Details, TotalMem, AvailMem, Nothing)
        End Sub
        
        Public Overloads Sub ReportErrorAsync(ByVal LicenceNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal CurrentForm As String, ByVal ErrorMessage As String, ByVal Details As String, ByVal TotalMem As Long, ByVal AvailMem As Long, ByVal userState As Object)
            If (Me.ReportErrorOperationCompleted Is Nothing) Then
                Me.ReportErrorOperationCompleted = AddressOf Me.OnReportErrorOperationCompleted
            End If
            ' Any failure to deliver the report surfaces only through ReportErrorCompleted; if no
            ' handler is attached it goes unnoticed.
            Me.InvokeAsync("ReportError", New Object() {LicenceNo, ComputerName, UserName, Programversion, NetVersion, WindowsVersion, SQLVersion, CurrentForm, ErrorMessage, Details, TotalMem, AvailMem}, Me.ReportErrorOperationCompleted, userState)
        End Sub
        
        Private Sub OnReportErrorOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReportErrorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReportErrorCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Reports a full version and configuration snapshot of an installation, 31 parameters in
        ''' all. Every Nullable parameter carries an XmlElement attribute with IsNullable set to
        ''' True, so Nothing is sent as an element marked xsi:nil rather than left out. The String
        ''' parameters have no such attribute, so a String that is Nothing is simply omitted from
        ''' the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/UpdateVersionNo", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub UpdateVersionNo(ByVal LicenceNo As String, ByVal VersionNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetworkDeployed As Boolean, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal Processor As String, ByVal TotalMem As Long, ByVal ComputerGuid As System.Guid, ByVal SqlServerGuid As System.Guid, ByVal SqlServer As String, ByVal SqlDb As String, ByVal SqlDbGuid As System.Guid, ByVal updateLocation As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal language As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal ItuDriver As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal displayInUse As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal autoOpenForm As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal weightInUse As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal bookingSystem As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal cashMachineType As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal customerScreenNo As System.Nullable(Of Integer), ByVal customerScreenImageCatalog As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal webRegisterVersion As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal useInternalEmail As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal selfServiceOrderForm As System.Nullable(Of Boolean), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal displayWidth As System.Nullable(Of Integer), <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal displayHeight As System.Nullable(Of Integer))
            ' The array order must match the parameter list exactly; with 31 positional values, a
            ' swapped pair of same-typed entries such as displayWidth and displayHeight would
            ' still serialize and send the values under the wrong names.
            Me.Invoke("UpdateVersionNo", New Object() {LicenceNo, VersionNo, ComputerName, UserName, Programversion, NetworkDeployed, NetVersion, WindowsVersion, SQLVersion, Processor, TotalMem, ComputerGuid, SqlServerGuid, SqlServer, SqlDb, SqlDbGuid, updateLocation, language, ItuDriver, displayInUse, autoOpenForm, weightInUse, bookingSystem, cashMachineType, customerScreenNo, customerScreenImageCatalog, webRegisterVersion, useInternalEmail, selfServiceOrderForm, displayWidth, displayHeight})
        End Sub
        
        Public Overloads Sub UpdateVersionNoAsync(ByVal LicenceNo As String, ByVal VersionNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetworkDeployed As Boolean, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal Processor As String, ByVal TotalMem As Long, ByVal ComputerGuid As System.Guid, ByVal SqlServerGuid As System.Guid, ByVal SqlServer As String, ByVal SqlDb As String, ByVal SqlDbGuid As System.Guid, ByVal updateLocation As String, ByVal language As System.Nullable(Of Integer), ByVal ItuDriver As System.Nullable(Of Integer), ByVal displayInUse As System.Nullable(Of Boolean), ByVal autoOpenForm As System.Nullable(Of Integer), ByVal weightInUse As System.Nullable(Of Boolean), ByVal bookingSystem As System.Nullable(Of Integer), ByVal cashMachineType As System.Nullable(Of Integer), ByVal customerScreenNo As System.Nullable(Of Integer), ByVal customerScreenImageCatalog As String, ByVal webRegisterVersion As System.Nullable(Of Integer), ByVal useInternalEmail As System.Nullable(Of Boolean), ByVal selfServiceOrderForm As System.Nullable(Of Boolean), ByVal displayWidth As System.Nullable(Of Integer), ByVal displayHeight As System.Nullable(Of Integer))
            ' Forwards all 31 values unchanged and adds Nothing as user state.
            Me.UpdateVersionNoAsync(LicenceNo, VersionNo, ComputerName, UserName, Programversion, NetworkDeployed, NetVersion, WindowsVersion, SQLVersion, Processor, TotalMem, ComputerGuid, SqlServerGuid, SqlServer, SqlDb, SqlDbGuid, updateLocation, language, ItuDriver, displayInUse, autoOpenForm, weightInUse, bookingSystem, cashMachineType, customerScreenNo, customerScreenImageCatalog, webRegisterVersion, useInternalEmail, selfServiceOrderForm, displayWidth, displayHeight, Nothing)
        End Sub
        
        ''' <summary>
        ''' These parameters carry no XmlElement attributes, yet the nil handling still applies,
        ''' because InvokeAsync serializes by the blocking method's description, found through the
        ''' operation name.
        ''' </summary>
        Public Overloads Sub UpdateVersionNoAsync(ByVal LicenceNo As String, ByVal VersionNo As String, ByVal ComputerName As String, ByVal UserName As String, ByVal Programversion As String, ByVal NetworkDeployed As Boolean, ByVal NetVersion As String, ByVal WindowsVersion As String, ByVal SQLVersion As String, ByVal Processor As String, ByVal TotalMem As Long, ByVal ComputerGuid As System.Guid, ByVal SqlServerGuid As System.Guid, ByVal SqlServer As String, ByVal SqlDb As String, ByVal SqlDbGuid As System.Guid, ByVal updateLocation As String, ByVal language As System.Nullable(Of Integer), ByVal ItuDriver As System.Nullable(Of Integer), ByVal displayInUse As System.Nullable(Of Boolean), ByVal autoOpenForm As System.Nullable(Of Integer), ByVal weightInUse As System.Nullable(Of Boolean), ByVal bookingSystem As System.Nullable(Of Integer), ByVal cashMachineType As System.Nullable(Of Integer), ByVal customerScreenNo As System.Nullable(Of Integer), ByVal customerScreenImageCatalog As String, ByVal webRegisterVersion As System.Nullable(Of Integer), ByVal useInternalEmail As System.Nullable(Of Boolean), ByVal selfServiceOrderForm As System.Nullable(Of Boolean), ByVal displayWidth As System.Nullable(Of Integer), ByVal displayHeight As System.Nullable(Of Integer), ByVal userState As Object)
            If (Me.UpdateVersionNoOperationCompleted Is Nothing) Then
                Me.UpdateVersionNoOperationCompleted = AddressOf Me.OnUpdateVersionNoOperationCompleted
            End If
            Me.InvokeAsync("UpdateVersionNo", New Object() {LicenceNo, VersionNo, ComputerName, UserName, Programversion, NetworkDeployed, NetVersion, WindowsVersion, SQLVersion, Processor, TotalMem, ComputerGuid, SqlServerGuid, SqlServer, SqlDb, SqlDbGuid, updateLocation, language, ItuDriver, displayInUse, autoOpenForm, weightInUse, bookingSystem, cashMachineType, customerScreenNo, customerScreenImageCatalog, webRegisterVersion, useInternalEmail, selfServiceOrderForm, displayWidth, displayHeight}, Me.UpdateVersionNoOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateVersionNoOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateVersionNoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Plain completion args again: the service returns nothing for this operation.
                RaiseEvent UpdateVersionNoCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Looks up a licence by its number and returns the service's LicenceInfo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/GetLicence", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLicence(ByVal LicenceNo As String) As LicenceInfo
            Dim results() As Object = Me.Invoke("GetLicence", New Object() {LicenceNo})
            ' The first result element, cast to LicenceInfo.
            Return CType(results(0),LicenceInfo)
        End Function
        
        Public Overloads Sub GetLicenceAsync(ByVal LicenceNo As String)
            Me.GetLicenceAsync(LicenceNo, Nothing)
        End Sub
        
        Public Overloads Sub GetLicenceAsync(ByVal LicenceNo As String, ByVal userState As Object)
            If (Me.GetLicenceOperationCompleted Is Nothing) Then
                Me.GetLicenceOperationCompleted = AddressOf Me.OnGetLicenceOperationCompleted
            End If
            ' The one-element array matches the single parameter of the blocking method.
            Me.InvokeAsync("GetLicence", New Object() {LicenceNo}, Me.GetLicenceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLicenceOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLicenceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLicenceCompleted(Me, New GetLicenceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Register, Unregister, Login and Logout all send the same four values: licence number,
        ''' machine name, user name and a Guid. Register and Unregister return the same result type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/RegisterAsPowerUser", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegisterAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid) As RegisterAsPowerUserResult
            Dim results() As Object = Me.Invoke("RegisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
            ' Cast to RegisterAsPowerUserResult from the first result element.
            Return CType(results(0),RegisterAsPowerUserResult)
        End Function
        
        Public Overloads Sub RegisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            Me.RegisterAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        Public Overloads Sub RegisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            If (Me.RegisterAsPowerUserOperationCompleted Is Nothing) Then
                Me.RegisterAsPowerUserOperationCompleted = AddressOf Me.OnRegisterAsPowerUserOperationCompleted
            End If
            ' The Guid is boxed into the object array and serialized as the service's Guid
            ' element.
            Me.InvokeAsync("RegisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.RegisterAsPowerUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterAsPowerUserCompleted(Me, New RegisterAsPowerUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns RegisterAsPowerUserResult, the same type as RegisterAsPowerUser, so code reading
        ''' the result can treat both calls alike.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/UnregisterAsPowerUser", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UnregisterAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid) As RegisterAsPowerUserResult
            Dim results() As Object = Me.Invoke("UnregisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
            Return CType(results(0),RegisterAsPowerUserResult)
        End Function
        
        Public Overloads Sub UnregisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            Me.UnregisterAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        Public Overloads Sub UnregisterAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            If (Me.UnregisterAsPowerUserOperationCompleted Is Nothing) Then
                Me.UnregisterAsPowerUserOperationCompleted = AddressOf Me.OnUnregisterAsPowerUserOperationCompleted
            End If
            Me.InvokeAsync("UnregisterAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.UnregisterAsPowerUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnUnregisterAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.UnregisterAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Uses its own event-args type even though the result type matches
                ' RegisterAsPowerUser's.
                RaiseEvent UnregisterAsPowerUserCompleted(Me, New UnregisterAsPowerUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns LoginPowerUserResult, a type distinct from the one Register and Unregister
        ''' return.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/LoginAsPowerUser", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoginAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid) As LoginPowerUserResult
            Dim results() As Object = Me.Invoke("LoginAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
            Return CType(results(0),LoginPowerUserResult)
        End Function
        
        Public Overloads Sub LoginAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            Me.LoginAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        Public Overloads Sub LoginAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            If (Me.LoginAsPowerUserOperationCompleted Is Nothing) Then
                Me.LoginAsPowerUserOperationCompleted = AddressOf Me.OnLoginAsPowerUserOperationCompleted
            End If
            Me.InvokeAsync("LoginAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.LoginAsPowerUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoginAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoginAsPowerUserCompleted(Me, New LoginAsPowerUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the same four values as login but returns nothing, so success shows only as the
        ''' absence of an exception, or for the Async form, of an Error in the event args.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.example/WebServices/LogoutAsPowerUser", RequestNamespace:="http://GaldeRel.example/WebServices", ResponseNamespace:="http://GaldeRel.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub LogoutAsPowerUser(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            Me.Invoke("LogoutAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID})
        End Sub
        
        Public Overloads Sub LogoutAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid)
            Me.LogoutAsPowerUserAsync(LicenceNo, MachineName, UserName, GUID, Nothing)
        End Sub
        
        Public Overloads Sub LogoutAsPowerUserAsync(ByVal LicenceNo As String, ByVal MachineName As String, ByVal UserName As String, ByVal GUID As System.Guid, ByVal userState As Object)
            If (Me.LogoutAsPowerUserOperationCompleted Is Nothing) Then
                Me.LogoutAsPowerUserOperationCompleted = AddressOf Me.OnLogoutAsPowerUserOperationCompleted
            End If
            Me.InvokeAsync("LogoutAsPowerUser", New Object() {LicenceNo, MachineName, UserName, GUID}, Me.LogoutAsPowerUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogoutAsPowerUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutAsPowerUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Completion carries only error, cancel flag and user state.
                RaiseEvent LogoutAsPowerUserCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Exposes the base class's protected CancelAsync publicly. Passing the same userState
        ''' given to an Async call cancels that pending call, and its Completed event then reports
        ''' Cancelled as True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only when the URL's host is localhost, compared without regard to case, and
        ''' its port is 1024 or higher. Example: localhost on port 8080 gives True; localhost with
        ''' no port uses the scheme's default of 80 and gives False; any other host gives False
        ''' whatever the port.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
            ' Returning False for Nothing avoids handing it to the Uri constructor below.
            If ((serviceUrl Is Nothing)  _
                        OrElse (serviceUrl Is String.Empty)) Then
                Return false
            End If
            ' Throws UriFormatException for a string that is not an absolute URI, so a malformed
            ' settings value fails here, including during construction.
            Dim wsUri As System.Uri = New System.Uri(serviceUrl)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
