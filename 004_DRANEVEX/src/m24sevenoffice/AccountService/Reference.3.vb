' Calls a remote SOAP service over HTTP and defines the objects sent with it. The client class
' offers each remote operation as a blocking call and as an async call; the async call later
' raises a matching Completed event on the client. Outgoing data is a tree: a BundleList holds
' Bundle objects, each Bundle holds Voucher objects, each Voucher holds Entry lines, and an Entry
' can carry UserDefinedDimension pairs. XmlSerializer writes that tree as the request body. The
' client's Url and UseDefaultCredentials properties share one flag, which decides whether default
' credentials are turned off when the address moves away from a local port.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.AccountService
    
    ''' <summary>
    ''' Each of the six remote operations comes in three parts: a blocking function built on Invoke,
    ''' two async overloads built on InvokeAsync, and a private callback that turns the base class's
    ''' completion args into a typed event. The binding attribute gives every SoapDocumentMethod
    ''' below the same binding name and XML namespace, so a change there affects all operations
    ''' together.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AccountServiceSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class AccountService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one completion delegate per operation. Each is Nothing until the first async
        ''' call of that operation creates it, and it is reused by every later call on this
        ''' instance.
        ''' </summary>
        Private SaveBundleListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEntryIdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAccountListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTypeListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTaxCodeListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckAccountNoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on by the constructor for a local
        ''' address. Any explicit assignment, or a non-local starting address, sets it true. The Url
        ''' setter reads it before changing credentials on its own.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings, so the target address can change
            ' through configuration without changing this class.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_m24sevenoffice_AccountService_AccountService
            ' For a localhost address on port 1024 or higher, the constructor turns default
            ' credentials on by itself. For any other address it only marks the choice as
            ' explicit, so later Url changes leave credentials untouched.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the assignment above, because the shadowed
                ' UseDefaultCredentials setter has just set the flag to true. Swapping the two
                ' lines would make the automatic choice look explicit, and the Url setter would
                ' never undo it.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving from a local address to another host also drops
        ''' default credentials that were only chosen automatically.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current address is local, credentials were
                ' set automatically, and the new address is not local. Example: start at a
                ' localhost address on port 8080, then assign an address on another host; default
                ' credentials go off before the new URL is stored. AndAlso short-circuits, so the
                ' new value is parsed as a Uri only once the first two checks pass.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly, bypassing the shadowed setter, so
                    ' the flag stays false and the change still counts as automatic.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even of the value already in place, counts as a caller's decision and
        ''' stops the Url setter from ever changing credentials later.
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
        ''' Each Completed event is raised only from its private callback, and only if a handler is
        ''' attached when the call finishes. With no handler, the result of that async call is
        ''' dropped without notice.
        ''' </summary>
        Public Event SaveBundleListCompleted As SaveBundleListCompletedEventHandler
        
        Public Event GetEntryIdCompleted As GetEntryIdCompletedEventHandler
        
        Public Event GetAccountListCompleted As GetAccountListCompletedEventHandler
        
        Public Event GetTypeListCompleted As GetTypeListCompletedEventHandler
        
        Public Event GetTaxCodeListCompleted As GetTaxCodeListCompletedEventHandler
        
        Public Event CheckAccountNoCompleted As CheckAccountNoCompletedEventHandler
        
        ''' <summary>
        ''' Sends the whole bundle tree in one request. In wrapped literal style, the argument sits
        ''' inside an element named after the operation. A SOAP fault from the server comes back as
        ''' a SoapException thrown by Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveBundleList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveBundleList(ByVal bundlelist As BundleList) As SaveResponse
            Dim results() As Object = Me.Invoke("SaveBundleList", New Object() {bundlelist})
            ' Invoke returns the deserialized reply parts in order, and this operation has a
            ' single part at index 0.
            Return CType(results(0),SaveResponse)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as the user state, so callers cannot later
        ''' single out this call by its state object.
        ''' </summary>
        Public Overloads Sub SaveBundleListAsync(ByVal bundlelist As BundleList)
            Me.SaveBundleListAsync(bundlelist, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState is passed through unchanged to the Completed event args. Callers can use it to
        ''' tell overlapping calls apart, and pass the same object to CancelAsync.
        ''' </summary>
        Public Overloads Sub SaveBundleListAsync(ByVal bundlelist As BundleList, ByVal userState As Object)
            If (Me.SaveBundleListOperationCompleted Is Nothing) Then
                Me.SaveBundleListOperationCompleted = AddressOf Me.OnSaveBundleListOperationCompleted
            End If
            ' InvokeAsync returns at once; the delegate runs when the reply, an error or a
            ' cancellation arrives.
            Me.InvokeAsync("SaveBundleList", New Object() {bundlelist}, Me.SaveBundleListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs from the base class. It hands the Results array,
        ''' Error, Cancelled flag and UserState to the typed args, which expose the result to
        ''' handlers.
        ''' </summary>
        Private Sub OnSaveBundleListOperationCompleted(ByVal arg As Object)
            ' This tests the backing field that VB declares for the event, so args are built only
            ' when someone is listening.
            If (Not (Me.SaveBundleListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveBundleListCompleted(Me, New SaveBundleListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an EntryId and gets back an EntryId of the same type, so one call both carries the
        ''' request values and returns the server's answer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetEntryId", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEntryId(ByVal argEntryId As EntryId) As EntryId
            Dim results() As Object = Me.Invoke("GetEntryId", New Object() {argEntryId})
            Return CType(results(0),EntryId)
        End Function
        
        ''' <summary>
        ''' Same pattern as SaveBundleListAsync: a Nothing user state, then the two-argument
        ''' overload.
        ''' </summary>
        Public Overloads Sub GetEntryIdAsync(ByVal argEntryId As EntryId)
            Me.GetEntryIdAsync(argEntryId, Nothing)
        End Sub
        
        Public Overloads Sub GetEntryIdAsync(ByVal argEntryId As EntryId, ByVal userState As Object)
            If (Me.GetEntryIdOperationCompleted Is Nothing) Then
                Me.GetEntryIdOperationCompleted = AddressOf Me.OnGetEntryIdOperationCompleted
            End If
            ' The argument array holds the single EntryId in the position the operation's one
            ' parameter expects.
            Me.InvokeAsync("GetEntryId", New Object() {argEntryId}, Me.GetEntryIdOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Copies the completion data into GetEntryIdCompletedEventArgs, which handlers read to get
        ''' the returned EntryId.
        ''' </summary>
        Private Sub OnGetEntryIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetEntryIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEntryIdCompleted(Me, New GetEntryIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns an array of AccountData. The same AccountData type is
        ''' what CheckAccountNo accepts, so a fetched list can be sent straight back for checking.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetAccountList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccountList() As AccountData()
            ' New Object(-1) {} has upper bound -1 and so is a zero-length array, which matches a
            ' remote operation with no parameters.
            Dim results() As Object = Me.Invoke("GetAccountList", New Object(-1) {})
            Return CType(results(0),AccountData())
        End Function
        
        ''' <summary>
        ''' Starts the fetch without a user state; the list arrives through GetAccountListCompleted.
        ''' </summary>
        Public Overloads Sub GetAccountListAsync()
            Me.GetAccountListAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetAccountListAsync(ByVal userState As Object)
            If (Me.GetAccountListOperationCompleted Is Nothing) Then
                Me.GetAccountListOperationCompleted = AddressOf Me.OnGetAccountListOperationCompleted
            End If
            ' Sends the same empty argument array as the blocking form.
            Me.InvokeAsync("GetAccountList", New Object(-1) {}, Me.GetAccountListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAccountListOperationCompleted(ByVal arg As Object)
            ' Without a handler nothing is raised, and the fetched list is dropped.
            If (Not (Me.GetAccountListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetAccountListCompleted(Me, New GetAccountListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Parameterless like GetAccountList, but the single reply part is cast to an array of
        ''' TypeData.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetTypeList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTypeList() As TypeData()
            Dim results() As Object = Me.Invoke("GetTypeList", New Object(-1) {})
            Return CType(results(0),TypeData())
        End Function
        
        Public Overloads Sub GetTypeListAsync()
            Me.GetTypeListAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetTypeListAsync(ByVal userState As Object)
            ' The delegate is built on first use, like those of the other operations.
            If (Me.GetTypeListOperationCompleted Is Nothing) Then
                Me.GetTypeListOperationCompleted = AddressOf Me.OnGetTypeListOperationCompleted
            End If
            Me.InvokeAsync("GetTypeList", New Object(-1) {}, Me.GetTypeListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data in GetTypeListCompletedEventArgs for handlers.
        ''' </summary>
        Private Sub OnGetTypeListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTypeListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTypeListCompleted(Me, New GetTypeListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Parameterless. The reply part at index 0 is an array of TaxCodeElement.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetTaxCodeList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTaxCodeList() As TaxCodeElement()
            Dim results() As Object = Me.Invoke("GetTaxCodeList", New Object(-1) {})
            Return CType(results(0),TaxCodeElement())
        End Function
        
        Public Overloads Sub GetTaxCodeListAsync()
            Me.GetTaxCodeListAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetTaxCodeListAsync(ByVal userState As Object)
            ' Creates the callback once, then starts the call with an empty argument array.
            If (Me.GetTaxCodeListOperationCompleted Is Nothing) Then
                Me.GetTaxCodeListOperationCompleted = AddressOf Me.OnGetTaxCodeListOperationCompleted
            End If
            Me.InvokeAsync("GetTaxCodeList", New Object(-1) {}, Me.GetTaxCodeListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data in GetTaxCodeListCompletedEventArgs for handlers.
        ''' </summary>
        Private Sub OnGetTaxCodeListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTaxCodeListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTaxCodeListCompleted(Me, New GetTaxCodeListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the whole AccountData array as one parameter and receives an array of
        ''' AccountDataErrors in one round trip.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/CheckAccountNo", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckAccountNo(ByVal accountList() As AccountData) As AccountDataErrors()
            ' The array is wrapped as a single element of the argument array, not spread out,
            ' because the operation has exactly one parameter.
            Dim results() As Object = Me.Invoke("CheckAccountNo", New Object() {accountList})
            Return CType(results(0),AccountDataErrors())
        End Function
        
        Public Overloads Sub CheckAccountNoAsync(ByVal accountList() As AccountData)
            Me.CheckAccountNoAsync(accountList, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-delegate pattern; the account array travels as the single argument.
        ''' </summary>
        Public Overloads Sub CheckAccountNoAsync(ByVal accountList() As AccountData, ByVal userState As Object)
            If (Me.CheckAccountNoOperationCompleted Is Nothing) Then
                Me.CheckAccountNoOperationCompleted = AddressOf Me.OnCheckAccountNoOperationCompleted
            End If
            Me.InvokeAsync("CheckAccountNo", New Object() {accountList}, Me.CheckAccountNoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data in CheckAccountNoCompletedEventArgs for handlers.
        ''' </summary>
        Private Sub OnCheckAccountNoOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckAccountNoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckAccountNoCompleted(Me, New CheckAccountNoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which cancels a pending async call started with the same
        ''' userState object. A call started through an overload without a user state has Nothing as
        ''' its state.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only when the host is the name localhost, compared ignoring case, and the
        ''' port is 1024 or higher. A null address returns False before any parsing. Any other
        ''' string must be an absolute URI, or the Uri constructor throws.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: a localhost address on port 8080 gives True. A localhost address on port 80
            ' gives False, since 80 is below 1024. A numeric loopback address gives False, because
            ' only the host name is compared.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Top-level argument of SaveBundleList. Each DefaultValue attribute equals its field's initial
    ''' value, so XmlSerializer leaves out any of these members that still hold their starting
    ''' value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class BundleList
        
        ''' <summary>
        ''' Nothing until assigned. A null array produces no Bundles element in the request.
        ''' </summary>
        Private bundlesField() As Bundle
        
        ''' <summary>
        ''' AllowDifference and DirectLedger start false and DefaultCustomerId starts at 0. Each is
        ''' left out of the XML while it keeps that value, so the server's own handling of a missing
        ''' element applies.
        ''' </summary>
        Private allowDifferenceField As Boolean = false
        
        Private directLedgerField As Boolean = false
        
        ''' <summary>
        ''' The starting value 1 must stay equal to the DefaultValue on SaveOption. If only one of
        ''' them changed, a fresh object would either send the value on every call or leave out a
        ''' value the caller set.
        ''' </summary>
        Private saveOptionField As Byte = CType(1,Byte)
        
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
        
        ''' <summary>
        ''' The value is given as a type plus a string, which is turned into a Byte of 1 to compare
        ''' against the current value when serializing.
        ''' </summary>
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
    ''' One bundle inside a BundleList. It holds the Vouchers together with a year id, a sort order,
    ''' a name and a direct-accounting flag. Members still at 0, empty string or false are left out
    ''' of the request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Bundle
        
        Private yearIdField As Integer = 0
        
        ''' <summary>
        ''' A null Vouchers array is not written. Setting it to an empty array instead writes an
        ''' empty element.
        ''' </summary>
        Private vouchersField() As Voucher
        
        Private sortField As Integer = 0
        
        ''' <summary>
        ''' Starts empty to match its DefaultValue, so an unnamed bundle sends no Name element.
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
    ''' A voucher inside a Bundle. None of its members has a DefaultValue, so TransactionNo and Sort
    ''' are written even when they are 0, unlike the integer members of Bundle.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Voucher
        
        Private transactionNoField As Integer
        
        ''' <summary>
        ''' Holds the Entry lines of this voucher. A null array is not written.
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
    ''' One line within a Voucher. Most members start at 0, empty or 1 and are left out of the
    ''' request while unchanged. Date and LinkId have no DefaultValue, so they are written even when
    ''' never set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Entry
        
        ''' <summary>
        ''' Decimal zero to match the DefaultValue given as the string "0" with type Decimal, so an
        ''' unset sequence id is not sent.
        ''' </summary>
        Private sequenceIdField As Decimal = CType(0,Decimal)
        
        Private customerIdField As Integer = 0
        
        Private accountIdField As Integer = 0
        
        Private dateField As Date
        
        ''' <summary>
        ''' This value equals the start of the DateTime range, which is also the value of the
        ''' DefaultValue string on DueDate. A DueDate that is never set is therefore not sent, while
        ''' the plain Date field is always sent.
        ''' </summary>
        Private dueDateField As Date = New Date(1, 1, 1, 0, 0, 0)
        
        ''' <summary>
        ''' Zero Amount and zero CurrencyRate match their DefaultValue attributes and are not
        ''' written. A line whose amount really is zero therefore reaches the server with no Amount
        ''' element.
        ''' </summary>
        Private amountField As Decimal = 0
        
        Private currencyIdField As String = ""
        
        Private currencyRateField As Decimal = 0
        
        ''' <summary>
        ''' CurrencyUnit starts at 1, not 0, matching its DefaultValue. Only a unit other than 1 is
        ''' written.
        ''' </summary>
        Private currencyUnitField As Short = CType(1,Short)
        
        Private departmentIdField As Integer = 0
        
        Private projectIdField As Integer = 0
        
        ''' <summary>
        ''' A null array is not written. Each item pairs an integer type with a string value.
        ''' </summary>
        Private userDefinedDimensionsField() As UserDefinedDimension
        
        Private invoiceReferenceNoField As String = ""
        
        Private invoiceOcrField As String = ""
        
        Private taxNoField As String = ""
        
        ''' <summary>
        ''' A Short holding 0 matches its DefaultValue string "0", so a period of 0 is not written.
        ''' </summary>
        Private periodField As Short = 0
        
        Private commentField As String = ""
        
        Private stampNoField As Integer = 0
        
        Private bankAccountNoField As String = ""
        
        ''' <summary>
        ''' Has no initializer and no DefaultValue, so it is always written, whatever value it
        ''' holds.
        ''' </summary>
        Private linkIdField As System.Guid
        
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
        
        ''' <summary>
        ''' Brackets are needed because Date is a VB keyword. The serialized element name is still
        ''' Date.
        ''' </summary>
        Public Property [Date]() As Date
            Get
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The DefaultValue string is converted to a Date and compared with the current value to
        ''' decide whether to write the element.
        ''' </summary>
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
        
        ''' <summary>
        ''' The type and string form of DefaultValue gives a Short 1 to compare with the field.
        ''' </summary>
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
        
        ''' <summary>
        ''' A null Links array is not written.
        ''' </summary>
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
    ''' A single type and value pair attached to an Entry. Type 0 and an empty Value are left out of
    ''' the XML while unchanged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class UserDefinedDimension
        
        Private typeField As Integer = 0
        
        Private valueField As String = ""
        
        ''' <summary>
        ''' This property's name hides nothing in the base Object type. It serializes as an element
        ''' named Type holding an integer.
        ''' </summary>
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
