' Wraps two operations of a remote dashboard SOAP service: ReportTurnover, which sends one
' licence's sales figures and returns a string, and GetTurnoverBudget, which returns turnover and
' budget for a licence, date and code. Each operation has a blocking form, which calls Invoke and
' casts the first reply element. It also has an async pair, which calls InvokeAsync with a cached
' callback; the callback wraps the outcome in an operation-specific event args object and raises
' the matching Completed event. The shadowed Url and UseDefaultCredentials share a flag, so that
' credentials switched on automatically for a localhost endpoint are switched off when the URL
' moves elsewhere, unless the caller set them.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.dashboard
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DashboardSoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class Dashboard
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Built on the first async ReportTurnover call and reused by later calls, so each
        ''' operation keeps its own completion route.
        ''' </summary>
        Private ReportTurnoverOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTurnoverBudgetOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller assigns UseDefaultCredentials, or when the constructor found a
        ''' non-local URL; while it is false, moving Url away from localhost clears default
        ''' credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings and is assigned through the shadowed
            ' Url setter rather than straight to the base.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_dashboard_Dashboard
            ' For a localhost endpoint on port 1024 or above, default credentials are turned on
            ' but recorded as not chosen by the caller, so a later Url change can undo them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the assignment above, whose shadowed setter has just set the
                ' flag to true; without this reset the automatic credentials would count as chosen
                ' by the caller.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting URL counts as explicit, so later Url changes never touch
                ' credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Compares the old base URL with the new value. For example, moving from
                ' localhost:8080 to a remote host clears credentials, while moving from
                ' localhost:8080 to localhost:9000 keeps them.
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
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, marks the setting as caller-chosen,
                ' and from then on the Url setter stops resetting it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event ReportTurnoverCompleted As ReportTurnoverCompletedEventHandler
        
        Public Event GetTurnoverBudgetCompleted As GetTurnoverBudgetCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/ReportTurnover", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReportTurnover(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal OrderType As Integer, ByVal Turnover As Decimal, ByVal Discount As Decimal, ByVal NetIncome As Decimal, ByVal NoOfOrders As Integer, ByVal NoOfOrderLines As Integer, ByVal NoOfUnits As Integer, ByVal NetAmount As Decimal, ByVal NotInvoiced As Boolean) As String
            ' Arguments go in the exact order of the parameter list, matching the wrapped request;
            ' a SOAP fault surfaces as an exception from Invoke.
            Dim results() As Object = Me.Invoke("ReportTurnover", New Object() {LicenceNo, DateTime, OrderType, Turnover, Discount, NetIncome, NoOfOrders, NoOfOrderLines, NoOfUnits, NetAmount, NotInvoiced})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ReportTurnoverAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal OrderType As Integer, ByVal Turnover As Decimal, ByVal Discount As Decimal, ByVal NetIncome As Decimal, ByVal NoOfOrders As Integer, ByVal NoOfOrderLines As Integer, ByVal NoOfUnits As Integer, ByVal NetAmount As Decimal, ByVal NotInvoiced As Boolean)
            ' Starts the call with no userState.
            Me.ReportTurnoverAsync(LicenceNo, DateTime, OrderType, Turnover, Discount, NetIncome, NoOfOrders, NoOfOrderLines, NoOfUnits, NetAmount, NotInvoiced, Nothing)
        End Sub
        
        Public Overloads Sub ReportTurnoverAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal OrderType As Integer, ByVal Turnover As Decimal, ByVal Discount As Decimal, ByVal NetIncome As Decimal, ByVal NoOfOrders As Integer, ByVal NoOfOrderLines As Integer, ByVal NoOfUnits As Integer, ByVal NetAmount As Decimal, ByVal NotInvoiced As Boolean, ByVal userState As Object)
            ' The delegate is created once and cached, and concurrent calls share it; only
            ' userState tells their completions apart.
            If (Me.ReportTurnoverOperationCompleted Is Nothing) Then
                Me.ReportTurnoverOperationCompleted = AddressOf Me.OnReportTurnoverOperationCompleted
            End If
            Me.InvokeAsync("ReportTurnover", New Object() {LicenceNo, DateTime, OrderType, Turnover, Discount, NetIncome, NoOfOrders, NoOfOrderLines, NoOfUnits, NetAmount, NotInvoiced}, Me.ReportTurnoverOperationCompleted, userState)
        End Sub
        
        Private Sub OnReportTurnoverOperationCompleted(ByVal arg As Object)
            ' With no subscribers the outcome, including any error, is silently dropped.
            If (Not (Me.ReportTurnoverCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array is passed along unread; it is only cast when a handler reads
                ' Result.
                RaiseEvent ReportTurnoverCompleted(Me, New ReportTurnoverCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetTurnoverBudget", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTurnoverBudget(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal Code As String) As GetTurnoverBudgetResult
            Dim results() As Object = Me.Invoke("GetTurnoverBudget", New Object() {LicenceNo, DateTime, Code})
            ' The reply carries IsError and ErrorMessage alongside Turnover and Budget, so a
            ' returned object is not by itself a sign of success.
            Return CType(results(0),GetTurnoverBudgetResult)
        End Function
        
        Public Overloads Sub GetTurnoverBudgetAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal Code As String)
            Me.GetTurnoverBudgetAsync(LicenceNo, DateTime, Code, Nothing)
        End Sub
        
        Public Overloads Sub GetTurnoverBudgetAsync(ByVal LicenceNo As Integer, ByVal DateTime As Date, ByVal Code As String, ByVal userState As Object)
            If (Me.GetTurnoverBudgetOperationCompleted Is Nothing) Then
                ' Same lazy caching as for ReportTurnover, kept in a separate field so the two
                ' operations' completions never mix.
                Me.GetTurnoverBudgetOperationCompleted = AddressOf Me.OnGetTurnoverBudgetOperationCompleted
            End If
            Me.InvokeAsync("GetTurnoverBudget", New Object() {LicenceNo, DateTime, Code}, Me.GetTurnoverBudgetOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetTurnoverBudgetOperationCompleted(ByVal arg As Object)
            ' As with ReportTurnover, a completion nobody listens to is discarded.
            If (Not (Me.GetTurnoverBudgetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTurnoverBudgetCompleted(Me, New GetTurnoverBudgetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call started with the same userState; its Completed event then
        ''' reports Cancelled.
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
    ''' Each property maps to an XML element in the service namespace, and a missing element leaves
    ''' the default value, 0 for the decimals and False for IsError.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GetTurnoverBudgetResult
        
        Private errorMessageField As String
        
        Private isErrorField As Boolean
        
        Private turnoverField As Decimal
        
        Private budgetField As Decimal
        
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
        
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
    Public Class ReportTurnoverCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw Results from InvokeCompletedEventArgs; element 0 holds the operation's string reply.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled: a failure comes as
                ' TargetInvocationException wrapping Error, and a cancel as
                ' InvalidOperationException. Check Error and Cancelled before reading.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTurnoverBudgetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw reply array; element 0 is the deserialized GetTurnoverBudgetResult.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As GetTurnoverBudgetResult
            Get
                ' Same guard as ReportTurnover's Result, so a failed or cancelled call throws here
                ' instead of returning a partly filled result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),GetTurnoverBudgetResult)
            End Get
        End Property
    End Class
End Namespace
