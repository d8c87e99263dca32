' Wraps a remote SOAP company service so callers can read, save and delete companies, relations,
' maps, categories and customer categories, and read industries, statuses and CRM groups. Each
' operation comes in three forms. A blocking method sends its arguments through Invoke and casts
' the first returned value. Two Async overloads start the same call through InvokeAsync with a
' lazily cached completion callback, which turns the base class's InvokeCompletedEventArgs into
' the operation's own event-args type and raises the matching Completed event, but only if
' something is subscribed. The endpoint comes from a user-scoped setting at construction, and the
' Url and UseDefaultCredentials properties share a flag that decides whether changing the endpoint
' also turns default credentials off.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.CompanyService
    
    ''' <summary>
    ''' SoapHttpClientProtocol supplies the HTTP transport and XML serialization. The binding name
    ''' and namespace declared here, together with each method's SoapDocumentMethod attribute,
    ''' decide the element names and SOAPAction values the base class puts on the wire, so they must
    ''' match the service description exactly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CompanyServiceSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class CompanyService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks for the asynchronous calls, one per operation. Each stays Nothing
        ''' until its Async overload first runs. From then on it holds a delegate to the matching
        ''' private On...OperationCompleted method, so every later call of that operation on this
        ''' instance reuses that one delegate.
        ''' </summary>
        Private DeleteRelationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveRelationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteMapsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveMapsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCompanySyncListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCustomerCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIndustriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveCustomerCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteCustomerCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCustomerCategoryTreeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetStatusesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCRMGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has set UseDefaultCredentials through this class, or once the
        ''' constructor found a non-local endpoint. While it is False, the Url setter may turn
        ''' default credentials off when the endpoint moves away from a local development server.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Builds a client pointed at the endpoint stored in My.Settings. If the user-scoped
        ''' setting holds no value, Url stays Nothing until the caller assigns one.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowing Url setter. MyBase.Url is still Nothing at this point, so
            ' IsLocalFileSystemWebService returns False for it and the setter just stores the
            ' value without touching credentials.
            Me.Url = My.Settings.DRANEVEX_m24sevenoffice_CompanyService_CompanyService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' The line above wrote through the shadowing property, which set the flag to True,
                ' so it is reset here. Without this reset, a later switch to a remote Url would
                ' keep default credentials on.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Treats a remote endpoint as if credentials had been chosen explicitly. This
                ' stops the Url setter from ever clearing UseDefaultCredentials for this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Declared Shadows rather than Overrides, so the credential logic below runs only when the
        ''' client is reached through a variable typed as this class. Code holding it as
        ''' SoapHttpClientProtocol sets the base Url directly and skips this logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Uses MyBase so the explicit flag stays False. Going through
                    ' Me.UseDefaultCredentials would record this automatic change as the caller's
                    ' choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored only after the check, because the condition above has to read the old
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property for the same reason as Url. Any assignment made through this
        ''' class counts as an explicit caller choice, even one that writes the value already held.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter never changes UseDefaultCredentials for this
                ' instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' One event per operation, each raised only from its On...OperationCompleted method after
        ''' an Async call finishes, whether it succeeded, failed or was cancelled. Handlers run
        ''' where the base class posts the completion, which is the synchronization context current
        ''' when the Async method was called; in Windows Forms that is the UI thread that started
        ''' it.
        ''' </summary>
        Public Event DeleteRelationsCompleted As DeleteRelationsCompletedEventHandler
        
        Public Event DeleteCompaniesCompleted As DeleteCompaniesCompletedEventHandler
        
        Public Event SaveRelationsCompleted As SaveRelationsCompletedEventHandler
        
        Public Event DeleteMapsCompleted As DeleteMapsCompletedEventHandler
        
        Public Event SaveMapsCompleted As SaveMapsCompletedEventHandler
        
        Public Event GetCompanySyncListCompleted As GetCompanySyncListCompletedEventHandler
        
        Public Event GetCompaniesCompleted As GetCompaniesCompletedEventHandler
        
        Public Event GetCategoriesCompleted As GetCategoriesCompletedEventHandler
        
        Public Event SaveCategoriesCompleted As SaveCategoriesCompletedEventHandler
        
        Public Event GetCustomerCategoriesCompleted As GetCustomerCategoriesCompletedEventHandler
        
        Public Event GetIndustriesCompleted As GetIndustriesCompletedEventHandler
        
        Public Event SaveCustomerCategoriesCompleted As SaveCustomerCategoriesCompletedEventHandler
        
        Public Event DeleteCustomerCategoriesCompleted As DeleteCustomerCategoriesCompletedEventHandler
        
        Public Event GetCustomerCategoryTreeCompleted As GetCustomerCategoryTreeCompletedEventHandler
        
        Public Event SaveCompaniesCompleted As SaveCompaniesCompletedEventHandler
        
        Public Event GetStatusesCompleted As GetStatusesCompletedEventHandler
        
        Public Event GetCRMGroupsCompleted As GetCRMGroupsCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal, wrapped style: the base class puts the relations array inside an
        ''' element named DeleteRelations in the service namespace and sends the first string as the
        ''' SOAPAction header. The response is unwrapped the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteRelations", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteRelations(ByVal relations() As Relation) As Relation()
            ' Invoke finds this method's serialization metadata by the name passed in. The string
            ' must therefore equal the method's own name, and the object array must list the
            ' arguments in declaration order. A SOAP fault surfaces as an exception thrown from
            ' here, not as a return value.
            Dim results() As Object = Me.Invoke("DeleteRelations", New Object() {relations})
            ' The base class returns the response values as an object array whose first entry is
            ' the return value. CType only casts it, so if that entry is Nothing the caller gets
            ' Nothing, not an empty array.
            Return CType(results(0),Relation())
        End Function
        
        ''' <summary>
        ''' Starts the call with no user state. The outcome arrives only through
        ''' DeleteRelationsCompleted, whose args carry Nothing as UserState.
        ''' </summary>
        Public Overloads Sub DeleteRelationsAsync(ByVal relations() As Relation)
            Me.DeleteRelationsAsync(relations, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns as soon as the request is handed to the base class. userState comes back
        ''' unchanged in the completion event args, and it is the value CancelAsync takes to
        ''' identify this call, so concurrent calls that must be told apart need distinct state
        ''' objects.
        ''' </summary>
        Public Overloads Sub DeleteRelationsAsync(ByVal relations() As Relation, ByVal userState As Object)
            If (Me.DeleteRelationsOperationCompleted Is Nothing) Then
                Me.DeleteRelationsOperationCompleted = AddressOf Me.OnDeleteRelationsOperationCompleted
            End If
            ' Uses the same method name and argument order as the blocking call. When the call
            ' finishes, the base class calls the cached delegate with an InvokeCompletedEventArgs
            ' passed as Object.
            Me.InvokeAsync("DeleteRelations", New Object() {relations}, Me.DeleteRelationsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Does not inspect Error or Cancelled itself. Every outcome is forwarded, so subscribers
        ''' decide what to do on failure or cancellation.
        ''' </summary>
        Private Sub OnDeleteRelationsOperationCompleted(ByVal arg As Object)
            ' DeleteRelationsCompletedEvent is the hidden delegate field Visual Basic generates
            ' for the event. When nobody has subscribed it is Nothing, and the outcome, including
            ' any error, goes nowhere.
            If (Not (Me.DeleteRelationsCompletedEvent) Is Nothing) Then
                ' The cast matches what InvokeAsync passes to this method, since this method is
                ' registered only as that call's callback.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the four pieces of completion data into the operation-specific args type.
                ' Results is handed over as the whole array, not just its first entry.
                RaiseEvent DeleteRelationsCompleted(Me, New DeleteRelationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the array the service sends back. It is built by deserializing the response, so
        ''' its elements are new objects, not the ones passed in.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteCompanies", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteCompanies(ByVal companies() As Company) As Company()
            Dim results() As Object = Me.Invoke("DeleteCompanies", New Object() {companies})
            Return CType(results(0),Company())
        End Function
        
        Public Overloads Sub DeleteCompaniesAsync(ByVal companies() As Company)
            Me.DeleteCompaniesAsync(companies, Nothing)
        End Sub
        
        Public Overloads Sub DeleteCompaniesAsync(ByVal companies() As Company, ByVal userState As Object)
            If (Me.DeleteCompaniesOperationCompleted Is Nothing) Then
                Me.DeleteCompaniesOperationCompleted = AddressOf Me.OnDeleteCompaniesOperationCompleted
            End If
            Me.InvokeAsync("DeleteCompanies", New Object() {companies}, Me.DeleteCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteCompaniesOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Same forwarding as for DeleteRelations. Every operation below repeats this
                ' pattern, differing only in the args type and the event raised.
                RaiseEvent DeleteCompaniesCompleted(Me, New DeleteCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Passes the whole relations array as one argument. An empty array or Nothing is sent as
        ''' it is, and the service decides what that means.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveRelations", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveRelations(ByVal relations() As Relation) As Relation()
            Dim results() As Object = Me.Invoke("SaveRelations", New Object() {relations})
            Return CType(results(0),Relation())
        End Function
        
        Public Overloads Sub SaveRelationsAsync(ByVal relations() As Relation)
            Me.SaveRelationsAsync(relations, Nothing)
        End Sub
        
        Public Overloads Sub SaveRelationsAsync(ByVal relations() As Relation, ByVal userState As Object)
            If (Me.SaveRelationsOperationCompleted Is Nothing) Then
                Me.SaveRelationsOperationCompleted = AddressOf Me.OnSaveRelationsOperationCompleted
            End If
            Me.InvokeAsync("SaveRelations", New Object() {relations}, Me.SaveRelationsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveRelationsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveRelationsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveRelationsCompleted(Me, New SaveRelationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteMaps", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteMaps(ByVal maps() As CompanyMap) As CompanyMap()
            Dim results() As Object = Me.Invoke("DeleteMaps", New Object() {maps})
            Return CType(results(0),CompanyMap())
        End Function
        
        Public Overloads Sub DeleteMapsAsync(ByVal maps() As CompanyMap)
            Me.DeleteMapsAsync(maps, Nothing)
        End Sub
        
        Public Overloads Sub DeleteMapsAsync(ByVal maps() As CompanyMap, ByVal userState As Object)
            If (Me.DeleteMapsOperationCompleted Is Nothing) Then
                Me.DeleteMapsOperationCompleted = AddressOf Me.OnDeleteMapsOperationCompleted
            End If
            Me.InvokeAsync("DeleteMaps", New Object() {maps}, Me.DeleteMapsOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteMapsOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteMapsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteMapsCompleted(Me, New DeleteMapsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveMaps", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveMaps(ByVal maps() As CompanyMap) As CompanyMap()
            Dim results() As Object = Me.Invoke("SaveMaps", New Object() {maps})
            Return CType(results(0),CompanyMap())
        End Function
        
        Public Overloads Sub SaveMapsAsync(ByVal maps() As CompanyMap)
            Me.SaveMapsAsync(maps, Nothing)
        End Sub
        
        ''' <summary>
        ''' SaveMaps and DeleteMaps share the CompanyMap type but have separate callbacks and
        ''' events, so a handler on SaveMapsCompleted never receives DeleteMaps outcomes.
        ''' </summary>
        Public Overloads Sub SaveMapsAsync(ByVal maps() As CompanyMap, ByVal userState As Object)
            If (Me.SaveMapsOperationCompleted Is Nothing) Then
                Me.SaveMapsOperationCompleted = AddressOf Me.OnSaveMapsOperationCompleted
            End If
            Me.InvokeAsync("SaveMaps", New Object() {maps}, Me.SaveMapsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveMapsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveMapsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveMapsCompleted(Me, New SaveMapsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the other lookups, this returns a single PageOfSyncCompany object rather than an
        ''' array. The search parameters object is sent as the only argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCompanySyncList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCompanySyncList(ByVal syncSearchParameters As SyncSearchParameters) As PageOfSyncCompany
            Dim results() As Object = Me.Invoke("GetCompanySyncList", New Object() {syncSearchParameters})
            Return CType(results(0),PageOfSyncCompany)
        End Function
        
        Public Overloads Sub GetCompanySyncListAsync(ByVal syncSearchParameters As SyncSearchParameters)
            Me.GetCompanySyncListAsync(syncSearchParameters, Nothing)
        End Sub
        
        Public Overloads Sub GetCompanySyncListAsync(ByVal syncSearchParameters As SyncSearchParameters, ByVal userState As Object)
            ' Each operation checks only its own cached callback field. Starting this call
            ' therefore never initializes the callbacks of other operations.
            If (Me.GetCompanySyncListOperationCompleted Is Nothing) Then
                Me.GetCompanySyncListOperationCompleted = AddressOf Me.OnGetCompanySyncListOperationCompleted
            End If
            Me.InvokeAsync("GetCompanySyncList", New Object() {syncSearchParameters}, Me.GetCompanySyncListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCompanySyncListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCompanySyncListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCompanySyncListCompleted(Me, New GetCompanySyncListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCompanies", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCompanies(ByVal searchParams As CompanySearchParameters, ByVal returnProperties() As String) As Company()
            ' Two arguments, serialized in this order to match the service's parameter list.
            ' returnProperties is a plain string array passed through untouched.
            Dim results() As Object = Me.Invoke("GetCompanies", New Object() {searchParams, returnProperties})
            Return CType(results(0),Company())
        End Function
        
        Public Overloads Sub GetCompaniesAsync(ByVal searchParams As CompanySearchParameters, ByVal returnProperties() As String)
            Me.GetCompaniesAsync(searchParams, returnProperties, Nothing)
        End Sub
        
        ''' <summary>
        ''' Only this three-argument overload can attach user state; the two-argument form passes
        ''' Nothing.
        ''' </summary>
        Public Overloads Sub GetCompaniesAsync(ByVal searchParams As CompanySearchParameters, ByVal returnProperties() As String, ByVal userState As Object)
            If (Me.GetCompaniesOperationCompleted Is Nothing) Then
                Me.GetCompaniesOperationCompleted = AddressOf Me.OnGetCompaniesOperationCompleted
            End If
            Me.InvokeAsync("GetCompanies", New Object() {searchParams, returnProperties}, Me.GetCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCompaniesOperationCompleted(ByVal arg As Object)
            ' The subscriber check happens at completion time. A handler added to
            ' GetCompaniesCompleted after the call starts but before it finishes still receives
            ' the outcome.
            If (Not (Me.GetCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCompaniesCompleted(Me, New GetCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCategories() As Category()
            ' New Object(-1) {} is a zero-length array, because an upper bound of -1 gives no
            ' elements, so the request carries no parameters.
            Dim results() As Object = Me.Invoke("GetCategories", New Object(-1) {})
            Return CType(results(0),Category())
        End Function
        
        Public Overloads Sub GetCategoriesAsync()
            Me.GetCategoriesAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetCategoriesAsync(ByVal userState As Object)
            If (Me.GetCategoriesOperationCompleted Is Nothing) Then
                Me.GetCategoriesOperationCompleted = AddressOf Me.OnGetCategoriesOperationCompleted
            End If
            Me.InvokeAsync("GetCategories", New Object(-1) {}, Me.GetCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCategoriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCategoriesCompleted(Me, New GetCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCategories(ByVal categories() As Category) As Category()
            Dim results() As Object = Me.Invoke("SaveCategories", New Object() {categories})
            Return CType(results(0),Category())
        End Function
        
        Public Overloads Sub SaveCategoriesAsync(ByVal categories() As Category)
            Me.SaveCategoriesAsync(categories, Nothing)
        End Sub
        
        Public Overloads Sub SaveCategoriesAsync(ByVal categories() As Category, ByVal userState As Object)
            If (Me.SaveCategoriesOperationCompleted Is Nothing) Then
                Me.SaveCategoriesOperationCompleted = AddressOf Me.OnSaveCategoriesOperationCompleted
            End If
            Me.InvokeAsync("SaveCategories", New Object() {categories}, Me.SaveCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveCategoriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveCategoriesCompleted(Me, New SaveCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCustomerCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCustomerCategories(ByVal customerId As Integer) As Integer()
            ' results(0) is cast to Integer(), so the service answers this lookup with a plain
            ' integer array rather than Category objects.
            Dim results() As Object = Me.Invoke("GetCustomerCategories", New Object() {customerId})
            Return CType(results(0),Integer())
        End Function
        
        Public Overloads Sub GetCustomerCategoriesAsync(ByVal customerId As Integer)
            Me.GetCustomerCategoriesAsync(customerId, Nothing)
        End Sub
        
        Public Overloads Sub GetCustomerCategoriesAsync(ByVal customerId As Integer, ByVal userState As Object)
            If (Me.GetCustomerCategoriesOperationCompleted Is Nothing) Then
                Me.GetCustomerCategoriesOperationCompleted = AddressOf Me.OnGetCustomerCategoriesOperationCompleted
            End If
            ' The integer is boxed into the argument array before the call is handed off, so
            ' changing the caller's variable afterwards does not alter the request.
            Me.InvokeAsync("GetCustomerCategories", New Object() {customerId}, Me.GetCustomerCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCustomerCategoriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCustomerCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCustomerCategoriesCompleted(Me, New GetCustomerCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The XmlArrayItem attribute on the return type marks the array items as not nullable for
        ''' the serializer. KeyValuePair here resolves to a non-generic type, not the generic
        ''' framework structure, since it takes no type arguments.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIndustries", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIndustries() As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> KeyValuePair()
            Dim results() As Object = Me.Invoke("GetIndustries", New Object(-1) {})
            Return CType(results(0),KeyValuePair())
        End Function
        
        Public Overloads Sub GetIndustriesAsync()
            Me.GetIndustriesAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetIndustriesAsync(ByVal userState As Object)
            If (Me.GetIndustriesOperationCompleted Is Nothing) Then
                Me.GetIndustriesOperationCompleted = AddressOf Me.OnGetIndustriesOperationCompleted
            End If
            Me.InvokeAsync("GetIndustries", New Object(-1) {}, Me.GetIndustriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIndustriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetIndustriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIndustriesCompleted(Me, New GetIndustriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends customer-to-category pairs. With IsNullable:=False on the items, the serializer
        ''' writes no nil element for a Nothing entry in the array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveCustomerCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCustomerCategories(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal customerCategories() As KeyValuePair) As APIException()
            Dim results() As Object = Me.Invoke("SaveCustomerCategories", New Object() {customerCategories})
            ' Returns the service's APIException objects as data instead of throwing them. Only
            ' SOAP faults become exceptions in this method, so the caller must examine the
            ' returned array.
            Return CType(results(0),APIException())
        End Function
        
        Public Overloads Sub SaveCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair)
            Me.SaveCustomerCategoriesAsync(customerCategories, Nothing)
        End Sub
        
        Public Overloads Sub SaveCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair, ByVal userState As Object)
            If (Me.SaveCustomerCategoriesOperationCompleted Is Nothing) Then
                Me.SaveCustomerCategoriesOperationCompleted = AddressOf Me.OnSaveCustomerCategoriesOperationCompleted
            End If
            Me.InvokeAsync("SaveCustomerCategories", New Object() {customerCategories}, Me.SaveCustomerCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveCustomerCategoriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveCustomerCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveCustomerCategoriesCompleted(Me, New SaveCustomerCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as SaveCustomerCategories: problems the service reports in the returned
        ''' APIException array do not raise an exception here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteCustomerCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteCustomerCategories(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal customerCategories() As KeyValuePair) As APIException()
            Dim results() As Object = Me.Invoke("DeleteCustomerCategories", New Object() {customerCategories})
            Return CType(results(0),APIException())
        End Function
        
        Public Overloads Sub DeleteCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair)
            Me.DeleteCustomerCategoriesAsync(customerCategories, Nothing)
        End Sub
        
        Public Overloads Sub DeleteCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair, ByVal userState As Object)
            If (Me.DeleteCustomerCategoriesOperationCompleted Is Nothing) Then
                Me.DeleteCustomerCategoriesOperationCompleted = AddressOf Me.OnDeleteCustomerCategoriesOperationCompleted
            End If
            Me.InvokeAsync("DeleteCustomerCategories", New Object() {customerCategories}, Me.DeleteCustomerCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteCustomerCategoriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteCustomerCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteCustomerCategoriesCompleted(Me, New DeleteCustomerCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns KeyValuePair items, unlike GetCategories, which returns
        ''' Category objects.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCustomerCategoryTree", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCustomerCategoryTree() As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> KeyValuePair()
            Dim results() As Object = Me.Invoke("GetCustomerCategoryTree", New Object(-1) {})
            Return CType(results(0),KeyValuePair())
        End Function
        
        Public Overloads Sub GetCustomerCategoryTreeAsync()
            Me.GetCustomerCategoryTreeAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetCustomerCategoryTreeAsync(ByVal userState As Object)
            If (Me.GetCustomerCategoryTreeOperationCompleted Is Nothing) Then
                Me.GetCustomerCategoryTreeOperationCompleted = AddressOf Me.OnGetCustomerCategoryTreeOperationCompleted
            End If
            Me.InvokeAsync("GetCustomerCategoryTree", New Object(-1) {}, Me.GetCustomerCategoryTreeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCustomerCategoryTreeOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCustomerCategoryTreeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCustomerCategoryTreeCompleted(Me, New GetCustomerCategoryTreeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveCompanies", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCompanies(ByVal companies() As Company) As Company()
            Dim results() As Object = Me.Invoke("SaveCompanies", New Object() {companies})
            Return CType(results(0),Company())
        End Function
        
        Public Overloads Sub SaveCompaniesAsync(ByVal companies() As Company)
            Me.SaveCompaniesAsync(companies, Nothing)
        End Sub
        
        Public Overloads Sub SaveCompaniesAsync(ByVal companies() As Company, ByVal userState As Object)
            If (Me.SaveCompaniesOperationCompleted Is Nothing) Then
                Me.SaveCompaniesOperationCompleted = AddressOf Me.OnSaveCompaniesOperationCompleted
            End If
            Me.InvokeAsync("SaveCompanies", New Object() {companies}, Me.SaveCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveCompaniesOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveCompaniesCompleted(Me, New SaveCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Statuses, industries and the customer category tree all take no input and come back as
        ''' KeyValuePair arrays with non-nullable items.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetStatuses", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetStatuses() As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> KeyValuePair()
            Dim results() As Object = Me.Invoke("GetStatuses", New Object(-1) {})
            Return CType(results(0),KeyValuePair())
        End Function
        
        Public Overloads Sub GetStatusesAsync()
            Me.GetStatusesAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetStatusesAsync(ByVal userState As Object)
            If (Me.GetStatusesOperationCompleted Is Nothing) Then
                Me.GetStatusesOperationCompleted = AddressOf Me.OnGetStatusesOperationCompleted
            End If
            Me.InvokeAsync("GetStatuses", New Object(-1) {}, Me.GetStatusesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetStatusesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetStatusesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetStatusesCompleted(Me, New GetStatusesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCRMGroups", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCRMGroups() As Group()
            ' Cast straight from the first response value like every other operation. Group is the
            ' service's CRM group type as declared in this namespace.
            Dim results() As Object = Me.Invoke("GetCRMGroups", New Object(-1) {})
            Return CType(results(0),Group())
        End Function
        
        Public Overloads Sub GetCRMGroupsAsync()
            Me.GetCRMGroupsAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetCRMGroupsAsync(ByVal userState As Object)
            If (Me.GetCRMGroupsOperationCompleted Is Nothing) Then
                Me.GetCRMGroupsOperationCompleted = AddressOf Me.OnGetCRMGroupsOperationCompleted
            End If
            Me.InvokeAsync("GetCRMGroups", New Object(-1) {}, Me.GetCRMGroupsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCRMGroupsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCRMGroupsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCRMGroupsCompleted(Me, New GetCRMGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base method only to expose it on this class, and forwards the call
        ''' unchanged. The base class finds the pending call by the userState object that was passed
        ''' to its Async overload.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL names a development server on this machine: a URL whose host is
        ''' localhost and whose port is 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing is treated as not local, so the constructor and the Url setter can pass an
            ' unset endpoint without parsing it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' System.Uri throws UriFormatException for a relative or malformed string. A bad
            ' endpoint value therefore fails in the constructor or the Url setter rather than at
            ' the first service call.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                ' This is the only branch that reports local. Any other host, or a port below
                ' 1024, falls through to False.
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
