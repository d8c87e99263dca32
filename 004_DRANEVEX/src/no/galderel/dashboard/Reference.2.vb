' Wraps a dashboard SOAP web service in a client that reports turnover figures and fetches
' turnover against budget. Each operation is offered as a blocking call and as an event-based
' asynchronous call. Blocking calls go through Invoke and cast the first reply element.
' Asynchronous calls go through InvokeAsync with a cached callback that turns
' InvokeCompletedEventArgs into a typed CompletedEventArgs and raises the matching event. The
' endpoint comes from application settings, and the Url and UseDefaultCredentials properties share
' a flag. That flag lets default credentials turned on automatically for a local endpoint be
' turned off again when the URL moves elsewhere, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.dashboard
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DashboardSoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Partial Public Class Dashboard
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The assignment goes through the shadowing Url setter. Because MyBase.Url is still unset
        ''' at that point, the setter only stores the value, and the local-endpoint decision is made
        ''' here instead.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_dashboard_Dashboard
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint the flag becomes True even though credentials were not
                ' touched, which stops the Url setter from ever clearing them later for this
                ' instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows means this rule applies only through a Dashboard-typed reference; code holding
        ''' the object as SoapHttpClientProtocol reaches the base property directly and skips the
        ''' credential logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are cleared only when leaving a local endpoint for a non-local one
                ' while the current setting is still automatic. The write goes to
                ' MyBase.UseDefaultCredentials so the shadowing setter does not mark it as
                ' explicit.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' The old URL has to be tested before this line, because afterwards MyBase.Url
                ' already holds the new value.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment, even of the current value, marks the setting as explicit, which
                ' permanently disables the automatic clearing in the Url setter.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/ReportTurnover", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReportTurnover(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal OrderType As Integer, ByVal Turnover As Decimal, ByVal Discount As Decimal, ByVal NetIncome As Decimal, ByVal NoOfOrders As Integer, ByVal NoOfOrderLines As Integer, ByVal NoOfUnits As Integer, ByVal NetAmount As Decimal, ByVal NotInvoiced As Boolean) As String
            ' Invoke matches this array by position to this method's parameter list, so the order
            ' must stay the same as the signature if parameters are added or reordered.
            Dim results() As Object = Me.Invoke("ReportTurnover", New Object() {LicenceNo, DateTime, OrderType, Turnover, Discount, NetIncome, NoOfOrders, NoOfOrderLines, NoOfUnits, NetAmount, NotInvoiced})
            ' The single return value arrives as element 0; Nothing comes back if the reply
            ' carries no string.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ReportTurnoverAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal OrderType As Integer, ByVal Turnover As Decimal, ByVal Discount As Decimal, ByVal NetIncome As Decimal, ByVal NoOfOrders As Integer, ByVal NoOfOrderLines As Integer, ByVal NoOfUnits As Integer, ByVal NetAmount As Decimal, ByVal NotInvoiced As Boolean)
            ' Passes Nothing as the state, so the completion event carries no caller token to tell
            ' overlapping calls apart.
            Me.ReportTurnoverAsync(LicenceNo, DateTime, OrderType, Turnover, Discount, NetIncome, NoOfOrders, NoOfOrderLines, NoOfUnits, NetAmount, NotInvoiced, Nothing)
        End Sub
        
        Public Overloads Sub ReportTurnoverAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal OrderType As Integer, ByVal Turnover As Decimal, ByVal Discount As Decimal, ByVal NetIncome As Decimal, ByVal NoOfOrders As Integer, ByVal NoOfOrderLines As Integer, ByVal NoOfUnits As Integer, ByVal NetAmount As Decimal, ByVal NotInvoiced As Boolean, ByVal userState As Object)
            ' The callback delegate is created on first use and then reused by every later
            ' asynchronous call on this instance.
            If (Me.ReportTurnoverOperationCompleted Is Nothing) Then
                Me.ReportTurnoverOperationCompleted = AddressOf Me.OnReportTurnoverOperationCompleted
            End If
            ' InvokeAsync returns at once; the reply, error or cancellation is later delivered to
            ' the cached callback together with userState.
            Me.InvokeAsync("ReportTurnover", New Object() {LicenceNo, DateTime, OrderType, Turnover, Discount, NetIncome, NoOfOrders, NoOfOrderLines, NoOfUnits, NetAmount, NotInvoiced}, Me.ReportTurnoverOperationCompleted, userState)
        End Sub
        
        Private Sub OnReportTurnoverOperationCompleted(ByVal arg As Object)
            ' The event's backing delegate is Nothing while no handler is attached, so an
            ' unobserved reply is dropped without building event arguments.
            If (Not (Me.ReportTurnoverCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args check Error and Cancelled before their Result reads the results
                ' array.
                RaiseEvent ReportTurnoverCompleted(Me, New ReportTurnoverCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetTurnoverBudget", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTurnoverBudget(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal Code As String) As GetTurnoverBudgetResult
            ' Same positional mapping as ReportTurnover: the three values must stay in signature
            ' order.
            Dim results() As Object = Me.Invoke("GetTurnoverBudget", New Object() {LicenceNo, DateTime, Code})
            ' GetTurnoverBudgetResult has its own IsError and ErrorMessage, so a failure reported
            ' that way returns normally here. Only transport or SOAP faults throw from Invoke.
            Return CType(results(0),GetTurnoverBudgetResult)
        End Function
        
        Public Overloads Sub GetTurnoverBudgetAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal Code As String)
            Me.GetTurnoverBudgetAsync(LicenceNo, DateTime, Code, Nothing)
        End Sub
        
        Public Overloads Sub GetTurnoverBudgetAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal Code As String, ByVal userState As Object)
            ' Lazy, one-time creation of the completion delegate, as for ReportTurnover.
            If (Me.GetTurnoverBudgetOperationCompleted Is Nothing) Then
                Me.GetTurnoverBudgetOperationCompleted = AddressOf Me.OnGetTurnoverBudgetOperationCompleted
            End If
            ' userState is handed back unchanged in the completion event and is also the key that
            ' CancelAsync uses.
            Me.InvokeAsync("GetTurnoverBudget", New Object() {LicenceNo, DateTime, Code}, Me.GetTurnoverBudgetOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetTurnoverBudgetOperationCompleted(ByVal arg As Object)
            ' Skips all work when no handler listens to GetTurnoverBudgetCompleted.
            If (Not (Me.GetTurnoverBudgetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTurnoverBudgetCompleted(Me, New GetTurnoverBudgetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call started with the same userState, which then
        ''' completes with Cancelled set, so its Result getter throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as a local server only when its host is localhost, compared ignoring
        ''' case, and its port is 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL counts as not local rather than reaching the Uri constructor.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL throws UriFormatException here, which surfaces from the
            ' constructor or the Url setter.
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
    Partial Public Class GetTurnoverBudgetResult
        
        ''' <summary>
        ''' ErrorMessage is meaningful together with IsError; the type itself does not enforce that
        ''' one is set when the other is.
        ''' </summary>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Boolean and Decimal are value types, so when the reply omits them they read as False and
        ''' 0 rather than Nothing. A zero Budget alone does not show that the value was missing.
        ''' </summary>
        Public Property IsError() As Boolean
            Get
                Return Me.isErrorField
            End Get
            Set
                Me.isErrorField = value
            End Set
        End Property
        
        Public Property Turnover() As Decimal
            Get
                Return Me.turnoverField
            End Get
            Set
                Me.turnoverField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Turnover and Budget are independent Decimals; nothing here relates them, so any ratio or
        ''' difference is left to the caller, including the divide-by-zero case when Budget is 0.
        ''' </summary>
        Public Property Budget() As Decimal
            Get
                Return Me.budgetField
            End Get
            Set
                Me.budgetField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ReportTurnoverCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Built only by the ReportTurnover completion callback, from the fields of
        ''' InvokeCompletedEventArgs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Rethrows failure or cancellation, then casts slot 0 to the reply string.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetTurnoverBudgetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Built by the GetTurnoverBudget completion callback with the caller's userState passed
        ''' through.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the whole result object after the transport-level check. A service-side error
        ''' inside it, flagged by IsError, does not make this getter throw.
        ''' </summary>
        Public ReadOnly Property Result() As GetTurnoverBudgetResult
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),GetTurnoverBudgetResult)
            End Get
        End Property
    End Class
    
End Namespace
