' Calls a remote SOAP service about a licence number, and carries the results back as typed
' objects. WebShop is the proxy: each of its three operations has a blocking form that returns the
' decoded result, and an asynchronous form that raises a Completed event with an event-args
' object. The event-args classes hold the raw results array and turn it into the typed result only
' when Result is read. WebshopInfo and CheckLicenceResult are the payload shapes that XML
' serialization fills from responses. A private flag is shared between the constructor and the Url
' and UseDefaultCredentials properties, and it decides whether moving off a localhost endpoint
' clears default credentials.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel
    
    ''' <summary>
    ''' The binding name and namespace in this attribute must match the service description, because
    ''' the base protocol uses them to build each SOAP request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WebShopSoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class WebShop
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these three callbacks is created on the first asynchronous call of its operation
        ''' and then reused, so later calls allocate no new delegate.
        ''' </summary>
        Private ReportTurnoverOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetWebshopInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckLicenceOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has set UseDefaultCredentials through this class. While it stays
        ''' False, the Url setter may clear the credentials that were switched on automatically for
        ''' a local endpoint.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The URL comes from application settings and passes through the shadowed Url setter
        ''' below. The base URL is still empty at that point, so that setter leaves the credentials
        ''' unchanged.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_WebShop
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Setting the shadowed property marks the credentials as explicit, so the next
                ' line must reset the flag. Without that reset, a later switch to a remote URL
                ' would keep sending default credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that every assignment passes through the credential check,
        ''' including the one in the constructor.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears default credentials only for a move from a local endpoint to a non-local
                ' one, and only when the caller never set them. For example, a switch from
                ' localhost on port 8080 to a remote host clears them, but a switch between two
                ' localhost ports keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes to the base property so the explicit flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any write here, even one that repeats the current value, counts as an explicit choice
        ''' and stops the Url setter from changing the credentials later.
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
        
        Public Event ReportTurnoverCompleted As ReportTurnoverCompletedEventHandler
        
        Public Event GetWebshopInfoCompleted As GetWebshopInfoCompletedEventHandler
        
        Public Event CheckLicenceCompleted As CheckLicenceCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/ReportTurnover", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReportTurnover(ByVal LicenceNo As Integer, ByVal Turnover As Decimal) As Decimal
            ' The base Invoke finds this method by the name given in the string and reads its SOAP
            ' attribute. The string must therefore stay equal to the method name, and the argument
            ' array must follow the parameter order.
            Dim results() As Object = Me.Invoke("ReportTurnover", New Object() {LicenceNo, Turnover})
            Return CType(results(0),Decimal)
        End Function
        
        Public Overloads Sub ReportTurnoverAsync(ByVal LicenceNo As Integer, ByVal Turnover As Decimal)
            Me.ReportTurnoverAsync(LicenceNo, Turnover, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState tells concurrent calls apart in the Completed handler, and CancelAsync uses it
        ''' to choose the call to cancel. The overload without it passes Nothing.
        ''' </summary>
        Public Overloads Sub ReportTurnoverAsync(ByVal LicenceNo As Integer, ByVal Turnover As Decimal, ByVal userState As Object)
            If (Me.ReportTurnoverOperationCompleted Is Nothing) Then
                Me.ReportTurnoverOperationCompleted = AddressOf Me.OnReportTurnoverOperationCompleted
            End If
            ' Returns at once. When the call finishes, the base class invokes the stored callback
            ' with an InvokeCompletedEventArgs.
            Me.InvokeAsync("ReportTurnover", New Object() {LicenceNo, Turnover}, Me.ReportTurnoverOperationCompleted, userState)
        End Sub
        
        Private Sub OnReportTurnoverOperationCompleted(ByVal arg As Object)
            ' The hidden event field is Nothing when no handler is attached, so in that case the
            ' result, and any error, is dropped.
            If (Not (Me.ReportTurnoverCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The error, the cancelled flag and the raw results are passed through unchecked.
                ' Only the Result property of the args object checks them.
                RaiseEvent ReportTurnoverCompleted(Me, New ReportTurnoverCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetWebshopInfo", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetWebshopInfo(ByVal LicenceNo As Integer) As WebshopInfo
            ' The response is cast straight to WebshopInfo, so a response that the serializer
            ' cannot map to that type fails here.
            Dim results() As Object = Me.Invoke("GetWebshopInfo", New Object() {LicenceNo})
            Return CType(results(0),WebshopInfo)
        End Function
        
        Public Overloads Sub GetWebshopInfoAsync(ByVal LicenceNo As Integer)
            Me.GetWebshopInfoAsync(LicenceNo, Nothing)
        End Sub
        
        Public Overloads Sub GetWebshopInfoAsync(ByVal LicenceNo As Integer, ByVal userState As Object)
            If (Me.GetWebshopInfoOperationCompleted Is Nothing) Then
                Me.GetWebshopInfoOperationCompleted = AddressOf Me.OnGetWebshopInfoOperationCompleted
            End If
            Me.InvokeAsync("GetWebshopInfo", New Object() {LicenceNo}, Me.GetWebshopInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetWebshopInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetWebshopInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetWebshopInfoCompleted(Me, New GetWebshopInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckLicence", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckLicence(ByVal LicenceNo As Integer, ByVal wsUrl As String) As CheckLicenceResult
            ' wsUrl is sent as given, with no check. A null or empty value goes to the service
            ' unchanged.
            Dim results() As Object = Me.Invoke("CheckLicence", New Object() {LicenceNo, wsUrl})
            Return CType(results(0),CheckLicenceResult)
        End Function
        
        Public Overloads Sub CheckLicenceAsync(ByVal LicenceNo As Integer, ByVal wsUrl As String)
            Me.CheckLicenceAsync(LicenceNo, wsUrl, Nothing)
        End Sub
        
        Public Overloads Sub CheckLicenceAsync(ByVal LicenceNo As Integer, ByVal wsUrl As String, ByVal userState As Object)
            If (Me.CheckLicenceOperationCompleted Is Nothing) Then
                Me.CheckLicenceOperationCompleted = AddressOf Me.OnCheckLicenceOperationCompleted
            End If
            Me.InvokeAsync("CheckLicence", New Object() {LicenceNo, wsUrl}, Me.CheckLicenceOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckLicenceOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckLicenceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckLicenceCompleted(Me, New CheckLicenceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which cancels the pending asynchronous call started with the
        ''' same userState object.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL is a local development service. Only a localhost host on a port of
        ''' 1024 or above counts: localhost on port 8080 returns True, while localhost on the
        ''' default HTTP port 80 returns False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' The comparison with String.Empty is by reference, so a null URL returns False before
            ' any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor needs an absolute URL and throws on a relative or malformed one,
            ' so the Url setter and the constructor pass that exception on.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Holds the two values that GetWebshopInfo returns. XML serialization fills the public
    ''' properties by name, so renaming a property changes the element it reads.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class WebshopInfo
        
        Private wsInfoUrlField As String
        
        Private wsUrlField As String
        
        Public Property WsInfoUrl() As String
            Get
                Return Me.wsInfoUrlField
            End Get
            Set
                Me.wsInfoUrlField = value
            End Set
        End Property
        
        Public Property WsUrl() As String
            Get
                Return Me.wsUrlField
            End Get
            Set
                Me.wsUrlField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class CheckLicenceResult
        
        ''' <summary>
        ''' Valid and Warning are separate flags, so a response can carry a warning either with or
        ''' without a valid licence.
        ''' </summary>
        Private validField As Boolean
        
        ''' <summary>
        ''' InvoiceDate and DueDate are value types, so a caller cannot tell an absent date from
        ''' Date.MinValue.
        ''' </summary>
        Private invoiceDateField As Date
        
        Private dueDateField As Date
        
        Private accountField As String
        
        Private kidCodeField As String
        
        Private amountField As Decimal
        
        Private invoiceNoField As Integer
        
        Private warningField As Boolean
        
        Private messageField As String
        
        Public Property Valid() As Boolean
            Get
                Return Me.validField
            End Get
            Set
                Me.validField = value
            End Set
        End Property
        
        Public Property InvoiceDate() As Date
            Get
                Return Me.invoiceDateField
            End Get
            Set
                Me.invoiceDateField = value
            End Set
        End Property
        
        Public Property DueDate() As Date
            Get
                Return Me.dueDateField
            End Get
            Set
                Me.dueDateField = value
            End Set
        End Property
        
        Public Property Account() As String
            Get
                Return Me.accountField
            End Get
            Set
                Me.accountField = value
            End Set
        End Property
        
        Public Property KidCode() As String
            Get
                Return Me.kidCodeField
            End Get
            Set
                Me.kidCodeField = value
            End Set
        End Property
        
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        Public Property InvoiceNo() As Integer
            Get
                Return Me.invoiceNoField
            End Get
            Set
                Me.invoiceNoField = value
            End Set
        End Property
        
        Public Property Warning() As Boolean
            Get
                Return Me.warningField
            End Get
            Set
                Me.warningField = value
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
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ReportTurnoverCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw array from the protocol layer. Only its first element is read, and only after
        ''' the error and cancellation checks have passed.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Decimal
            Get
                ' Throws if the call failed or was cancelled, so the cast below runs only on a
                ' successful result. When the call fails, the array may hold no usable value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Decimal)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetWebshopInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As WebshopInfo
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),WebshopInfo)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckLicenceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As CheckLicenceResult
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CheckLicenceResult)
            End Get
        End Property
    End Class
    
End Namespace

Namespace no.galderel.GaldeRelLoyalty
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckLoyaltyCardCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As LoyaltyReturn
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LoyaltyReturn)
            End Get
        End Property
    End Class
    
End Namespace
