' Sends ledger bundles to an accounting web service over SOAP and reads accounts, account types,
' tax codes and entry numbers back from it. Each operation has a blocking method that passes its
' arguments to Invoke and casts the first result. It also has an asynchronous pair: the first call
' creates the operation's completion callback once, starts InvokeAsync, and the callback raises
' the matching Completed event only if a handler is attached. The shadowed Url and
' UseDefaultCredentials properties share a flag that decides whether moving off a local endpoint
' turns default credentials back off. The data classes nest BundleList, Bundle, Voucher and Entry;
' their field initializers match their DefaultValue attributes, so XmlSerializer leaves untouched
' values out of the request.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.AccountService
    
    ''' <summary>
    ''' One instance holds the endpoint URL, the credential flag and one cached completion callback
    ''' per operation; every call, blocking or asynchronous, goes through the base protocol's Invoke
    ''' or InvokeAsync using the SOAP binding named in the attribute.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AccountServiceSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class AccountService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' These callback fields stay Nothing until the first asynchronous call of their operation;
        ''' after that the same delegate is reused for every later call of that operation.
        ''' </summary>
        Private SaveBundleListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEntryIdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAccountListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTypeListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTaxCodeListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckAccountNoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once a caller assigns UseDefaultCredentials, or in the constructor when the
        ''' configured URL is not local; while False, the Url setter may switch default credentials
        ''' off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The endpoint comes from the application settings and is assigned through the shadowed
        ''' Url property, so its setter logic runs here too.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_m24sevenoffice_AccountService_AccountService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Because the property is declared Shadows and not Overrides, this logic only runs when
        ''' the proxy is used through a variable of this class; code that sets Url through a
        ''' SoapHttpClientProtocol reference reaches the base property directly.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are dropped only when all three parts hold. For example, if
                ' the current URL is localhost on port 8080, no caller has set credentials, and
                ' the new URL names a remote host, credentials are turned off; from localhost to
                ' another localhost port they stay on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even one that repeats the current value, marks the choice as explicit,
        ''' so the Url setter never changes credentials after that.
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
        
        Public Event SaveBundleListCompleted As SaveBundleListCompletedEventHandler
        
        Public Event GetEntryIdCompleted As GetEntryIdCompletedEventHandler
        
        Public Event GetAccountListCompleted As GetAccountListCompletedEventHandler
        
        Public Event GetTypeListCompleted As GetTypeListCompletedEventHandler
        
        Public Event GetTaxCodeListCompleted As GetTaxCodeListCompletedEventHandler
        
        Public Event CheckAccountNoCompleted As CheckAccountNoCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal, wrapped: bundlelist is serialized as the single child of the request
        ''' element, and the call blocks until the response arrives. A SOAP fault from the service
        ''' surfaces as a SoapException thrown by Invoke, not as a field of the result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveBundleList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveBundleList(ByVal bundlelist As BundleList) As SaveResponse
            Dim results() As Object = Me.Invoke("SaveBundleList", New Object() {bundlelist})
            Return CType(results(0),SaveResponse)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as the user state, so the completed event cannot tell this call apart
        ''' from others started the same way.
        ''' </summary>
        Public Overloads Sub SaveBundleListAsync(ByVal bundlelist As BundleList)
            Me.SaveBundleListAsync(bundlelist, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState travels unchanged to the completed event and is the key that CancelAsync
        ''' matches, so concurrent calls each need their own distinct state object.
        ''' </summary>
        Public Overloads Sub SaveBundleListAsync(ByVal bundlelist As BundleList, ByVal userState As Object)
            If (Me.SaveBundleListOperationCompleted Is Nothing) Then
                Me.SaveBundleListOperationCompleted = AddressOf Me.OnSaveBundleListOperationCompleted
            End If
            ' Returns at once. When the call is started from a Windows Forms UI thread, the
            ' captured synchronization context posts the callback back to that thread, so handlers
            ' may touch controls.
            Me.InvokeAsync("SaveBundleList", New Object() {bundlelist}, Me.SaveBundleListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Checks the implicit delegate field behind the SaveBundleListCompleted event. With no
        ''' handler attached, the result and any error are dropped without notice.
        ''' </summary>
        Private Sub OnSaveBundleListOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveBundleListCompletedEvent) Is Nothing) Then
                ' The argument is the InvokeCompletedEventArgs built by the base class; its
                ' results, error, cancel flag and user state are forwarded unchanged into the
                ' typed event arguments.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveBundleListCompleted(Me, New SaveBundleListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one EntryId object and returns the EntryId object the service replies with.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetEntryId", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEntryId(ByVal argEntryId As EntryId) As EntryId
            Dim results() As Object = Me.Invoke("GetEntryId", New Object() {argEntryId})
            Return CType(results(0),EntryId)
        End Function
        
        ''' <summary>
        ''' Same pattern as SaveBundleListAsync: a null user state, then the shared callback.
        ''' </summary>
        Public Overloads Sub GetEntryIdAsync(ByVal argEntryId As EntryId)
            Me.GetEntryIdAsync(argEntryId, Nothing)
        End Sub
        
        Public Overloads Sub GetEntryIdAsync(ByVal argEntryId As EntryId, ByVal userState As Object)
            If (Me.GetEntryIdOperationCompleted Is Nothing) Then
                Me.GetEntryIdOperationCompleted = AddressOf Me.OnGetEntryIdOperationCompleted
            End If
            Me.InvokeAsync("GetEntryId", New Object() {argEntryId}, Me.GetEntryIdOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetEntryIdCompleted only when a handler is attached; otherwise the reply is
        ''' discarded.
        ''' </summary>
        Private Sub OnGetEntryIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetEntryIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEntryIdCompleted(Me, New GetEntryIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' New Object(-1) {} is a zero-length array (upper bound -1), which Invoke needs for an
        ''' operation that takes no parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetAccountList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccountList() As AccountData()
            Dim results() As Object = Me.Invoke("GetAccountList", New Object(-1) {})
            Return CType(results(0),AccountData())
        End Function
        
        ''' <summary>
        ''' Starts the account list request without a user state.
        ''' </summary>
        Public Overloads Sub GetAccountListAsync()
            Me.GetAccountListAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback is created once per proxy instance and shared by all pending GetAccountList
        ''' calls.
        ''' </summary>
        Public Overloads Sub GetAccountListAsync(ByVal userState As Object)
            If (Me.GetAccountListOperationCompleted Is Nothing) Then
                Me.GetAccountListOperationCompleted = AddressOf Me.OnGetAccountListOperationCompleted
            End If
            Me.InvokeAsync("GetAccountList", New Object(-1) {}, Me.GetAccountListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards the base completion data to GetAccountListCompleted handlers, if any are
        ''' attached.
        ''' </summary>
        Private Sub OnGetAccountListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAccountListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetAccountListCompleted(Me, New GetAccountListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no parameters, like GetAccountList, and casts the first result to a TypeData
        ''' array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetTypeList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTypeList() As TypeData()
            Dim results() As Object = Me.Invoke("GetTypeList", New Object(-1) {})
            Return CType(results(0),TypeData())
        End Function
        
        Public Overloads Sub GetTypeListAsync()
            Me.GetTypeListAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-callback, then InvokeAsync sequence as the other asynchronous operations.
        ''' </summary>
        Public Overloads Sub GetTypeListAsync(ByVal userState As Object)
            If (Me.GetTypeListOperationCompleted Is Nothing) Then
                Me.GetTypeListOperationCompleted = AddressOf Me.OnGetTypeListOperationCompleted
            End If
            Me.InvokeAsync("GetTypeList", New Object(-1) {}, Me.GetTypeListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Drops the result when no GetTypeListCompleted handler is attached.
        ''' </summary>
        Private Sub OnGetTypeListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTypeListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTypeListCompleted(Me, New GetTypeListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no parameters and casts the first result to a TaxCodeElement array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetTaxCodeList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTaxCodeList() As TaxCodeElement()
            Dim results() As Object = Me.Invoke("GetTaxCodeList", New Object(-1) {})
            Return CType(results(0),TaxCodeElement())
        End Function
        
        Public Overloads Sub GetTaxCodeListAsync()
            Me.GetTaxCodeListAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the tax code completion callback on first use, then starts the request.
        ''' </summary>
        Public Overloads Sub GetTaxCodeListAsync(ByVal userState As Object)
            If (Me.GetTaxCodeListOperationCompleted Is Nothing) Then
                Me.GetTaxCodeListOperationCompleted = AddressOf Me.OnGetTaxCodeListOperationCompleted
            End If
            Me.InvokeAsync("GetTaxCodeList", New Object(-1) {}, Me.GetTaxCodeListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the base completion data into GetTaxCodeListCompletedEventArgs for any attached
        ''' handlers.
        ''' </summary>
        Private Sub OnGetTaxCodeListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTaxCodeListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTaxCodeListCompleted(Me, New GetTaxCodeListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' New Object() {accountList} wraps the whole array as one argument; passing the array
        ''' itself would spread its elements as separate SOAP parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/CheckAccountNo", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckAccountNo(ByVal accountList() As AccountData) As AccountDataErrors()
            Dim results() As Object = Me.Invoke("CheckAccountNo", New Object() {accountList})
            Return CType(results(0),AccountDataErrors())
        End Function
        
        Public Overloads Sub CheckAccountNoAsync(ByVal accountList() As AccountData)
            Me.CheckAccountNoAsync(accountList, Nothing)
        End Sub
        
        ''' <summary>
        ''' The account array is wrapped into a single argument here too, for the same reason as in
        ''' the blocking call.
        ''' </summary>
        Public Overloads Sub CheckAccountNoAsync(ByVal accountList() As AccountData, ByVal userState As Object)
            If (Me.CheckAccountNoOperationCompleted Is Nothing) Then
                Me.CheckAccountNoOperationCompleted = AddressOf Me.OnCheckAccountNoOperationCompleted
            End If
            Me.InvokeAsync("CheckAccountNo", New Object() {accountList}, Me.CheckAccountNoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises CheckAccountNoCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnCheckAccountNoOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckAccountNoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckAccountNoCompleted(Me, New CheckAccountNoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base, which stops the pending call whose user state matches; that call's
        ''' completed event then reports Cancelled as True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Is compares references, so only Nothing or the String.Empty instance take the early
        ''' exit. Any other string goes to New Uri, which throws for text that is not an absolute
        ''' URI.
        ''' </summary>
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
    ''' Root object for SaveBundleList: carries the bundles plus posting options for the whole save.
    ''' Each flag or option left at its initializer value is omitted from the request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class BundleList
        
        ''' <summary>
        ''' Nothing by default; XmlSerializer writes no element for a Nothing array.
        ''' </summary>
        Private bundlesField() As Bundle
        
        ''' <summary>
        ''' AllowDifference and DirectLedger start False, matching their attributes, so they are
        ''' only sent when set to True.
        ''' </summary>
        Private allowDifferenceField As Boolean = false
        
        Private directLedgerField As Boolean = false
        
        ''' <summary>
        ''' Starts at 1 to match the typed DefaultValue attribute. If the initializer and the
        ''' attribute ever differ, an untouched value is sent, or an element missing from the XML
        ''' leaves a value unlike the documented default.
        ''' </summary>
        Private saveOptionField As Byte = 1
        
        ''' <summary>
        ''' Sent only when not 0.
        ''' </summary>
        Private defaultCustomerIdField As Integer = 0
        
        Public Property Bundles() As Bundle()
            Get
                Return Me.bundlesField
            End Get
            Set
                Me.bundlesField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(false)>  _
        Public Property AllowDifference() As Boolean
            Get
                Return Me.allowDifferenceField
            End Get
            Set
                Me.allowDifferenceField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(false)>  _
        Public Property DirectLedger() As Boolean
            Get
                Return Me.directLedgerField
            End Get
            Set
                Me.directLedgerField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(GetType(Byte), "1")>  _
        Public Property SaveOption() As Byte
            Get
                Return Me.saveOptionField
            End Get
            Set
                Me.saveOptionField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property DefaultCustomerId() As Integer
            Get
                Return Me.defaultCustomerIdField
            End Get
            Set
                Me.defaultCustomerIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Groups vouchers under a year, sort order and name; every member except Vouchers is omitted
    ''' while it keeps its initial value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Bundle
        
        Private yearIdField As Integer = 0
        
        Private vouchersField() As Voucher
        
        Private sortField As Integer = 0
        
        ''' <summary>
        ''' Starts as the empty string, so an unnamed bundle sends no Name element; Nothing is
        ''' omitted as well.
        ''' </summary>
        Private nameField As String = ""
        
        Private bundleDirectAccountingField As Boolean = false
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property YearId() As Integer
            Get
                Return Me.yearIdField
            End Get
            Set
                Me.yearIdField = value
            End Set
        End Property
        
        Public Property Vouchers() As Voucher()
            Get
                Return Me.vouchersField
            End Get
            Set
                Me.vouchersField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property Sort() As Integer
            Get
                Return Me.sortField
            End Get
            Set
                Me.sortField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(false)>  _
        Public Property BundleDirectAccounting() As Boolean
            Get
                Return Me.bundleDirectAccountingField
            End Get
            Set
                Me.bundleDirectAccountingField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Unlike the other classes, no member has a DefaultValue attribute, so TransactionNo and Sort
    ''' are always written, including 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Voucher
        
        Private transactionNoField As Integer
        
        ''' <summary>
        ''' An entries array left as Nothing is simply omitted from the voucher element.
        ''' </summary>
        Private entriesField() As Entry
        
        Private sortField As Integer
        
        Private differenceOptionsField As DifferenceOptions
        
        Public Property TransactionNo() As Integer
            Get
                Return Me.transactionNoField
            End Get
            Set
                Me.transactionNoField = value
            End Set
        End Property
        
        Public Property Entries() As Entry()
            Get
                Return Me.entriesField
            End Get
            Set
                Me.entriesField = value
            End Set
        End Property
        
        Public Property Sort() As Integer
            Get
                Return Me.sortField
            End Get
            Set
                Me.sortField = value
            End Set
        End Property
        
        Public Property DifferenceOptions() As DifferenceOptions
            Get
                Return Me.differenceOptionsField
            End Get
            Set
                Me.differenceOptionsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One ledger line inside a voucher. Most members are omitted while they equal their
    ''' DefaultValue, so a 0 or "" here means "not sent", not an explicit zero.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Entry
        
        Private sequenceIdField As Decimal = 0
        
        Private customerIdField As Integer = 0
        
        Private accountIdField As Integer = 0
        
        ''' <summary>
        ''' Has neither an initializer nor a DefaultValue attribute, so it is always serialized, as
        ''' the minimum Date when never set.
        ''' </summary>
        Private dateField As Date
        
        ''' <summary>
        ''' New Date(0) is zero ticks, 0001-01-01 00:00:00, the same value the DueDate attribute
        ''' names, so an unset due date is left out of the request.
        ''' </summary>
        Private dueDateField As Date = New Date(0)
        
        ''' <summary>
        ''' An Amount of exactly 0 equals the default and is therefore not written.
        ''' </summary>
        Private amountField As Decimal = 0
        
        Private currencyIdField As String = ""
        
        ''' <summary>
        ''' CurrencyRate starts at 0 and CurrencyUnit at 1; each is sent only when changed from
        ''' those values.
        ''' </summary>
        Private currencyRateField As Decimal = 0
        
        Private currencyUnitField As Short = 1
        
        Private departmentIdField As Integer = 0
        
        Private projectIdField As Integer = 0
        
        ''' <summary>
        ''' A Nothing array of dimensions is omitted from the entry element.
        ''' </summary>
        Private userDefinedDimensionsField() As UserDefinedDimension
        
        Private invoiceReferenceNoField As String = ""
        
        Private invoiceOcrField As String = ""
        
        Private taxNoField As String = ""
        
        ''' <summary>
        ''' Period is a Short defaulting to 0, matched by the typed Short attribute.
        ''' </summary>
        Private periodField As Short = 0
        
        Private commentField As String = ""
        
        Private stampNoField As Integer = 0
        
        Private bankAccountNoField As String = ""
        
        ''' <summary>
        ''' Has no DefaultValue attribute, so a Guid value is always written for this member, set or
        ''' not.
        ''' </summary>
        Private linkIdField As System.Guid
        
        ''' <summary>
        ''' Omitted when Nothing.
        ''' </summary>
        Private linksField() As LinkModel
        
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "0")>  _
        Public Property SequenceId() As Decimal
            Get
                Return Me.sequenceIdField
            End Get
            Set
                Me.sequenceIdField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property CustomerId() As Integer
            Get
                Return Me.customerIdField
            End Get
            Set
                Me.customerIdField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property AccountId() As Integer
            Get
                Return Me.accountIdField
            End Get
            Set
                Me.accountIdField = value
            End Set
        End Property
        
        Public Property [Date]() As Date
            Get
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property DueDate() As Date
            Get
                Return Me.dueDateField
            End Get
            Set
                Me.dueDateField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "0")>  _
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property CurrencyId() As String
            Get
                Return Me.currencyIdField
            End Get
            Set
                Me.currencyIdField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "0")>  _
        Public Property CurrencyRate() As Decimal
            Get
                Return Me.currencyRateField
            End Get
            Set
                Me.currencyRateField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "1")>  _
        Public Property CurrencyUnit() As Short
            Get
                Return Me.currencyUnitField
            End Get
            Set
                Me.currencyUnitField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property DepartmentId() As Integer
            Get
                Return Me.departmentIdField
            End Get
            Set
                Me.departmentIdField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property ProjectId() As Integer
            Get
                Return Me.projectIdField
            End Get
            Set
                Me.projectIdField = value
            End Set
        End Property
        
        Public Property UserDefinedDimensions() As UserDefinedDimension()
            Get
                Return Me.userDefinedDimensionsField
            End Get
            Set
                Me.userDefinedDimensionsField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property InvoiceReferenceNo() As String
            Get
                Return Me.invoiceReferenceNoField
            End Get
            Set
                Me.invoiceReferenceNoField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property InvoiceOcr() As String
            Get
                Return Me.invoiceOcrField
            End Get
            Set
                Me.invoiceOcrField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property TaxNo() As String
            Get
                Return Me.taxNoField
            End Get
            Set
                Me.taxNoField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "0")>  _
        Public Property Period() As Short
            Get
                Return Me.periodField
            End Get
            Set
                Me.periodField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Comment() As String
            Get
                Return Me.commentField
            End Get
            Set
                Me.commentField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property StampNo() As Integer
            Get
                Return Me.stampNoField
            End Get
            Set
                Me.stampNoField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property BankAccountNo() As String
            Get
                Return Me.bankAccountNoField
            End Get
            Set
                Me.bankAccountNoField = value
            End Set
        End Property
        
        Public Property LinkId() As System.Guid
            Get
                Return Me.linkIdField
            End Get
            Set
                Me.linkIdField = value
            End Set
        End Property
        
        Public Property Links() As LinkModel()
            Get
                Return Me.linksField
            End Get
            Set
                Me.linksField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Type and value pair attached to an entry through UserDefinedDimensions; 0 and "" match the
    ''' attributes, so an untouched pair serializes to an empty element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class UserDefinedDimension
        
        Private typeField As Integer = 0
        
        Private valueField As String = ""
        
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property Type() As Integer
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
End Namespace
