' Wraps a remote SOAP web service that reads, saves and deletes company records, relations, maps,
' categories and related lookup lists. Each operation has three parts that work together. A
' blocking function sends the call through Invoke and casts the first result. An Async pair starts
' the same call through InvokeAsync with a callback delegate created on first use. A private
' handler turns the base class's InvokeCompletedEventArgs into the operation's Completed event.
' The constructor reads the endpoint from application settings, and one shared flag records
' whether the caller chose UseDefaultCredentials, so that moving Url from a localhost endpoint to
' a remote one can switch default credentials off.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.CompanyService
    
    ''' <summary>
    ''' Client proxy built on SoapHttpClientProtocol: the base class serializes arguments into a
    ''' document/literal, wrapped SOAP request named by each method's SoapDocumentMethodAttribute,
    ''' posts it over HTTP and deserializes the reply. The binding attribute ties the class to the
    ''' service's SOAP binding, so the SOAP action and namespace strings on the methods must match
    ''' what the server expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CompanyServiceSoap", [Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class CompanyService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for DeleteRelationsAsync. It stays Nothing until the first async
        ''' call, which stores a delegate to OnDeleteRelationsOperationCompleted; every later call
        ''' reuses the same delegate.
        ''' </summary>
        Private DeleteRelationsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Reused completion callback for DeleteCompaniesAsync, filled on first use just like the
        ''' other OperationCompleted fields below.
        ''' </summary>
        Private DeleteCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveRelationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteMapsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveMapsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Callback for GetCompanySyncListAsync; like its siblings, it is only read by the matching
        ''' Async method and never cleared.
        ''' </summary>
        Private GetCompanySyncListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCustomerCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIndustriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveCustomerCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteCustomerCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCustomerCategoryTreeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Callback for SaveCompaniesAsync, assigned on its first call.
        ''' </summary>
        Private SaveCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetStatusesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Callback for GetCRMGroupsAsync, the last of the seventeen per-operation delegates, one
        ''' for each remote operation in this class.
        ''' </summary>
        Private GetCRMGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has decided the credential choice, either by setting
        ''' UseDefaultCredentials or because the constructor started on a non-local endpoint. While
        ''' it is False, the Url setter may switch default credentials off when the endpoint leaves
        ''' localhost.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' Lets SoapHttpClientProtocol set up its defaults before the endpoint and credential
            ' logic below runs.
            MyBase.New
            ' Goes through the shadowing Url setter, not the base property. At this point the base
            ' Url has not been assigned yet, so the local-endpoint check in the setter sees no
            ' earlier local URL and changes no credentials.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_m24sevenoffice_CompanyService_CompanyService
            ' A localhost endpoint on a port of 1024 or higher, for example port 8080, gets the
            ' current Windows credentials by default. Any other endpoint leaves credentials as the
            ' base class set them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment runs the shadowing setter, which marks the flag True. The next
                ' line must come after it to put the flag back to False, so that the default is
                ' recorded as automatic rather than chosen by the caller.
                Me.UseDefaultCredentials = true
                ' Stays False, so a later Url change to a remote host can undo the automatic
                ' default.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting endpoint counts as an explicit choice, so later Url changes
                ' never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that changing the endpoint can also reset credentials that were
        ''' only switched on because the old endpoint was local.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' The check must read the old base URL before the assignment below replaces it.
                ' For example, a change from a localhost URL on port 8080 to a remote host, with
                ' no explicit credential choice, turns default credentials off. A change between
                ' two localhost URLs leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the explicit-choice flag stays False
                    ' and a later switch back to a local URL does not count as a caller decision.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored after the credential adjustment. A malformed URL makes the checks above
                ' throw from the Uri constructor before anything is stored, and the old endpoint
                ' remains.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property only to record that the caller made a choice. The value itself
        ''' lives in the base class.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any set, even to the current value, counts as an explicit decision.
                MyBase.UseDefaultCredentials = value
                ' Once True, this flag is never reset in this class, so the Url setter never
                ' overrides the caller's credential setting again.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event DeleteRelationsCompleted As DeleteRelationsCompletedEventHandler
        
        '''<remarks/>
        Public Event DeleteCompaniesCompleted As DeleteCompaniesCompletedEventHandler
        
        '''<remarks/>
        Public Event SaveRelationsCompleted As SaveRelationsCompletedEventHandler
        
        '''<remarks/>
        Public Event DeleteMapsCompleted As DeleteMapsCompletedEventHandler
        
        '''<remarks/>
        Public Event SaveMapsCompleted As SaveMapsCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCompanySyncListCompleted As GetCompanySyncListCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCompaniesCompleted As GetCompaniesCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCategoriesCompleted As GetCategoriesCompletedEventHandler
        
        '''<remarks/>
        Public Event SaveCategoriesCompleted As SaveCategoriesCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCustomerCategoriesCompleted As GetCustomerCategoriesCompletedEventHandler
        
        '''<remarks/>
        Public Event GetIndustriesCompleted As GetIndustriesCompletedEventHandler
        
        '''<remarks/>
        Public Event SaveCustomerCategoriesCompleted As SaveCustomerCategoriesCompletedEventHandler
        
        '''<remarks/>
        Public Event DeleteCustomerCategoriesCompleted As DeleteCustomerCategoriesCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCustomerCategoryTreeCompleted As GetCustomerCategoryTreeCompletedEventHandler
        
        '''<remarks/>
        Public Event SaveCompaniesCompleted As SaveCompaniesCompletedEventHandler
        
        '''<remarks/>
        Public Event GetStatusesCompleted As GetStatusesCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCRMGroupsCompleted As GetCRMGroupsCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteRelations", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteRelations(ByVal relations() As Relation) As Relation()
            ' Invoke blocks until the reply arrives and returns an array that holds the return
            ' value first and then any out values. A SOAP fault or a transport failure surfaces
            ' here as an exception, and nothing is returned.
            Dim results() As Object = Me.Invoke("DeleteRelations", New Object() {relations})
            ' The cast throws InvalidCastException if the reply holds another type. An empty or
            ' missing response element comes back as Nothing rather than as an empty array.
            Return CType(results(0),Relation())
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteRelationsAsync(ByVal relations() As Relation)
            ' Passes Nothing as userState. Several calls with the same userState cannot be pending
            ' at once, so concurrent calls need distinct state objects.
            Me.DeleteRelationsAsync(relations, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteRelationsAsync(ByVal relations() As Relation, ByVal userState As Object)
            ' The delegate is created once and kept in a field, so repeated async calls do not
            ' allocate a new callback each time.
            If (Me.DeleteRelationsOperationCompleted Is Nothing) Then
                ' Points at the private handler below, which turns the base class's completion
                ' data into the public DeleteRelationsCompleted event.
                Me.DeleteRelationsOperationCompleted = AddressOf Me.OnDeleteRelationsOperationCompleted
            End If
            ' Returns at once. The base class sends the request in the background and calls the
            ' delegate when it finishes, fails or is cancelled, passing userState back unchanged.
            Me.InvokeAsync("DeleteRelations", New Object() {relations}, Me.DeleteRelationsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the completion as Object because SendOrPostCallback has that signature. The
        ''' base class passes an InvokeCompletedEventArgs, which the cast below relies on.
        ''' </summary>
        Private Sub OnDeleteRelationsOperationCompleted(ByVal arg As Object)
            ' DeleteRelationsCompletedEvent is the hidden backing field that Visual Basic creates
            ' for the event. When no handler is attached, the result, any error and the
            ' cancellation flag are all dropped without notice.
            If (Not (Me.DeleteRelationsCompletedEvent) Is Nothing) Then
                ' Results holds the same array that Invoke would have returned. Error is set when
                ' the call failed, and Cancelled is set after CancelAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event with this proxy as sender. The four values are passed to the
                ' operation's own event-args type in the same order that the base completion data
                ' supplies them.
                RaiseEvent DeleteRelationsCompleted(Me, New DeleteRelationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteCompanies", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteCompanies(ByVal companies() As Company) As Company()
            ' Sends the companies array as the single wrapped parameter and blocks for the reply,
            ' whose first element is cast below.
            Dim results() As Object = Me.Invoke("DeleteCompanies", New Object() {companies})
            Return CType(results(0),Company())
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteCompaniesAsync(ByVal companies() As Company)
            ' One-argument overload. It forwards with no userState, so only one such call can be
            ' pending at a time without a state object.
            Me.DeleteCompaniesAsync(companies, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteCompaniesAsync(ByVal companies() As Company, ByVal userState As Object)
            ' First use creates the delegate to OnDeleteCompaniesOperationCompleted. Later calls
            ' skip this step.
            If (Me.DeleteCompaniesOperationCompleted Is Nothing) Then
                Me.DeleteCompaniesOperationCompleted = AddressOf Me.OnDeleteCompaniesOperationCompleted
            End If
            ' The operation name and the argument order in the array must match the SOAP method's
            ' parameter list, because the base class maps them by position.
            Me.InvokeAsync("DeleteCompanies", New Object() {companies}, Me.DeleteCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteCompaniesOperationCompleted(ByVal arg As Object)
            ' With no DeleteCompaniesCompleted handler attached, the reply is thrown away.
            If (Not (Me.DeleteCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Reads the Results, Error, Cancelled and UserState values out of the base
                ' completion data and raises DeleteCompaniesCompleted with them.
                RaiseEvent DeleteCompaniesCompleted(Me, New DeleteCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveRelations", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveRelations(ByVal relations() As Relation) As Relation()
            ' Sends the relations to be saved and returns the array found in the reply's first
            ' result slot.
            Dim results() As Object = Me.Invoke("SaveRelations", New Object() {relations})
            Return CType(results(0),Relation())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveRelationsAsync(ByVal relations() As Relation)
            ' Starts SaveRelations without a userState. The outcome only reaches
            ' SaveRelationsCompleted.
            Me.SaveRelationsAsync(relations, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveRelationsAsync(ByVal relations() As Relation, ByVal userState As Object)
            ' Lazily builds the shared completion delegate for this operation.
            If (Me.SaveRelationsOperationCompleted Is Nothing) Then
                Me.SaveRelationsOperationCompleted = AddressOf Me.OnSaveRelationsOperationCompleted
            End If
            ' Non-blocking. Errors do not throw here; they arrive later in the Error value of the
            ' completion data.
            Me.InvokeAsync("SaveRelations", New Object() {relations}, Me.SaveRelationsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveRelationsOperationCompleted(ByVal arg As Object)
            ' Skips the event when nobody listens, so a failed save can go unnoticed unless a
            ' handler is attached.
            If (Not (Me.SaveRelationsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the base completion data into SaveRelationsCompleted.
                RaiseEvent SaveRelationsCompleted(Me, New SaveRelationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteMaps", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteMaps(ByVal maps() As CompanyMap) As CompanyMap()
            ' Same request shape as SaveMaps: one CompanyMap array out and one CompanyMap array
            ' back.
            Dim results() As Object = Me.Invoke("DeleteMaps", New Object() {maps})
            Return CType(results(0),CompanyMap())
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteMapsAsync(ByVal maps() As CompanyMap)
            ' Forwards with Nothing as userState.
            Me.DeleteMapsAsync(maps, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteMapsAsync(ByVal maps() As CompanyMap, ByVal userState As Object)
            ' Reuses the DeleteMaps callback field once it has been set.
            If (Me.DeleteMapsOperationCompleted Is Nothing) Then
                Me.DeleteMapsOperationCompleted = AddressOf Me.OnDeleteMapsOperationCompleted
            End If
            ' Starts DeleteMaps in the background with the maps array as its only argument.
            Me.InvokeAsync("DeleteMaps", New Object() {maps}, Me.DeleteMapsOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteMapsOperationCompleted(ByVal arg As Object)
            ' The event runs only when the DeleteMapsCompleted backing field holds a handler.
            If (Not (Me.DeleteMapsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base completion data in the DeleteMaps event arguments and raises the
                ' event.
                RaiseEvent DeleteMapsCompleted(Me, New DeleteMapsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveMaps", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveMaps(ByVal maps() As CompanyMap) As CompanyMap()
            ' Blocks until the save reply arrives. The first result slot is cast to CompanyMap().
            Dim results() As Object = Me.Invoke("SaveMaps", New Object() {maps})
            Return CType(results(0),CompanyMap())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveMapsAsync(ByVal maps() As CompanyMap)
            ' Convenience overload that passes no state object.
            Me.SaveMapsAsync(maps, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveMapsAsync(ByVal maps() As CompanyMap, ByVal userState As Object)
            ' Creates the SaveMaps callback only once per proxy instance.
            If (Me.SaveMapsOperationCompleted Is Nothing) Then
                Me.SaveMapsOperationCompleted = AddressOf Me.OnSaveMapsOperationCompleted
            End If
            ' Queues SaveMaps. Completion is reported through OnSaveMapsOperationCompleted.
            Me.InvokeAsync("SaveMaps", New Object() {maps}, Me.SaveMapsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveMapsOperationCompleted(ByVal arg As Object)
            ' Drops the completion when SaveMapsCompleted has no handler.
            If (Not (Me.SaveMapsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Packs the completion data into the SaveMaps event arguments and raises the
                ' event.
                RaiseEvent SaveMapsCompleted(Me, New SaveMapsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCompanySyncList", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCompanySyncList(ByVal syncSearchParameters As SyncSearchParameters) As PageOfSyncCompany
            ' Unlike the array operations, this call sends a single search-parameter object and
            ' receives a single page object, not an array.
            Dim results() As Object = Me.Invoke("GetCompanySyncList", New Object() {syncSearchParameters})
            Return CType(results(0),PageOfSyncCompany)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCompanySyncListAsync(ByVal syncSearchParameters As SyncSearchParameters)
            ' Passes the search parameters through with no userState.
            Me.GetCompanySyncListAsync(syncSearchParameters, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCompanySyncListAsync(ByVal syncSearchParameters As SyncSearchParameters, ByVal userState As Object)
            ' Builds the GetCompanySyncList callback on the first async request.
            If (Me.GetCompanySyncListOperationCompleted Is Nothing) Then
                Me.GetCompanySyncListOperationCompleted = AddressOf Me.OnGetCompanySyncListOperationCompleted
            End If
            ' The search object is the only element of the argument array, matching the
            ' one-parameter signature.
            Me.InvokeAsync("GetCompanySyncList", New Object() {syncSearchParameters}, Me.GetCompanySyncListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCompanySyncListOperationCompleted(ByVal arg As Object)
            ' Raises nothing when GetCompanySyncListCompleted has no subscriber.
            If (Not (Me.GetCompanySyncListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Converts the completion data into the sync-list event arguments and raises the
                ' event.
                RaiseEvent GetCompanySyncListCompleted(Me, New GetCompanySyncListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCompanies", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCompanies(ByVal searchParams As CompanySearchParameters, ByVal returnProperties() As String) As Company()
            ' Two arguments go out in this order, the search parameters and then the list of
            ' property names. Swapping them in the array would send them under the wrong parameter
            ' names.
            Dim results() As Object = Me.Invoke("GetCompanies", New Object() {searchParams, returnProperties})
            Return CType(results(0),Company())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCompaniesAsync(ByVal searchParams As CompanySearchParameters, ByVal returnProperties() As String)
            ' Keeps both arguments and adds Nothing as the third, userState.
            Me.GetCompaniesAsync(searchParams, returnProperties, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCompaniesAsync(ByVal searchParams As CompanySearchParameters, ByVal returnProperties() As String, ByVal userState As Object)
            ' Creates the GetCompanies callback once and reuses it afterwards.
            If (Me.GetCompaniesOperationCompleted Is Nothing) Then
                Me.GetCompaniesOperationCompleted = AddressOf Me.OnGetCompaniesOperationCompleted
            End If
            ' The argument array mirrors the blocking call, searchParams first and
            ' returnProperties second.
            Me.InvokeAsync("GetCompanies", New Object() {searchParams, returnProperties}, Me.GetCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCompaniesOperationCompleted(ByVal arg As Object)
            ' GetCompaniesCompleted must have a handler for the result to be delivered.
            If (Not (Me.GetCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Hands Results, Error, Cancelled and UserState to the GetCompanies event
                ' arguments.
                RaiseEvent GetCompaniesCompleted(Me, New GetCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCategories() As Category()
            ' New Object(-1) {} is a zero-length array: an upper bound of -1 means no elements, so
            ' the request carries no parameters.
            Dim results() As Object = Me.Invoke("GetCategories", New Object(-1) {})
            Return CType(results(0),Category())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCategoriesAsync()
            ' Parameterless form that forwards to the userState overload with Nothing.
            Me.GetCategoriesAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCategoriesAsync(ByVal userState As Object)
            ' Lazily sets the GetCategories callback.
            If (Me.GetCategoriesOperationCompleted Is Nothing) Then
                Me.GetCategoriesOperationCompleted = AddressOf Me.OnGetCategoriesOperationCompleted
            End If
            ' Sends an empty argument array, just like the blocking call.
            Me.InvokeAsync("GetCategories", New Object(-1) {}, Me.GetCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCategoriesOperationCompleted(ByVal arg As Object)
            ' The category result is discarded if GetCategoriesCompleted has no handler.
            If (Not (Me.GetCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetCategoriesCompleted with the data the base class gathered.
                RaiseEvent GetCategoriesCompleted(Me, New GetCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCategories(ByVal categories() As Category) As Category()
            ' Sends the categories and returns the Category array from the reply's first slot.
            Dim results() As Object = Me.Invoke("SaveCategories", New Object() {categories})
            Return CType(results(0),Category())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveCategoriesAsync(ByVal categories() As Category)
            ' Forwards with no state object.
            Me.SaveCategoriesAsync(categories, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveCategoriesAsync(ByVal categories() As Category, ByVal userState As Object)
            ' Creates the SaveCategories callback on first use.
            If (Me.SaveCategoriesOperationCompleted Is Nothing) Then
                Me.SaveCategoriesOperationCompleted = AddressOf Me.OnSaveCategoriesOperationCompleted
            End If
            ' Starts SaveCategories in the background.
            Me.InvokeAsync("SaveCategories", New Object() {categories}, Me.SaveCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveCategoriesOperationCompleted(ByVal arg As Object)
            ' Raises nothing without a subscriber.
            If (Not (Me.SaveCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the completion data for SaveCategoriesCompleted.
                RaiseEvent SaveCategoriesCompleted(Me, New SaveCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCustomerCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCustomerCategories(ByVal customerId As Integer) As Integer()
            ' The Integer customerId is boxed into the argument array. The reply is expected to be
            ' an Integer array in the first slot.
            Dim results() As Object = Me.Invoke("GetCustomerCategories", New Object() {customerId})
            Return CType(results(0),Integer())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCustomerCategoriesAsync(ByVal customerId As Integer)
            ' Forwards customerId with Nothing as userState.
            Me.GetCustomerCategoriesAsync(customerId, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCustomerCategoriesAsync(ByVal customerId As Integer, ByVal userState As Object)
            ' Builds the GetCustomerCategories callback once.
            If (Me.GetCustomerCategoriesOperationCompleted Is Nothing) Then
                Me.GetCustomerCategoriesOperationCompleted = AddressOf Me.OnGetCustomerCategoriesOperationCompleted
            End If
            ' The boxed customerId is the single request parameter.
            Me.InvokeAsync("GetCustomerCategories", New Object() {customerId}, Me.GetCustomerCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCustomerCategoriesOperationCompleted(ByVal arg As Object)
            ' Skips delivery when GetCustomerCategoriesCompleted has no handler.
            If (Not (Me.GetCustomerCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event with the base completion data.
                RaiseEvent GetCustomerCategoriesCompleted(Me, New GetCustomerCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetIndustries", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIndustries() As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> KeyValuePair()
            ' The XmlArrayItemAttribute with IsNullable set to False on the return type tells the
            ' serializer that the array items are never written as nil elements. The request
            ' itself sends no parameters.
            Dim results() As Object = Me.Invoke("GetIndustries", New Object(-1) {})
            Return CType(results(0),KeyValuePair())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetIndustriesAsync()
            ' Parameterless async form that passes Nothing as userState.
            Me.GetIndustriesAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetIndustriesAsync(ByVal userState As Object)
            ' Creates the GetIndustries callback on first use.
            If (Me.GetIndustriesOperationCompleted Is Nothing) Then
                Me.GetIndustriesOperationCompleted = AddressOf Me.OnGetIndustriesOperationCompleted
            End If
            ' Sends GetIndustries with an empty argument list.
            Me.InvokeAsync("GetIndustries", New Object(-1) {}, Me.GetIndustriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIndustriesOperationCompleted(ByVal arg As Object)
            ' The result is lost if GetIndustriesCompleted has no handler.
            If (Not (Me.GetIndustriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the completion data on through GetIndustriesCompleted.
                RaiseEvent GetIndustriesCompleted(Me, New GetIndustriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveCustomerCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCustomerCategories(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal customerCategories() As KeyValuePair) As APIException()
            ' Because IsNullable is False on the parameter's array items, Nothing entries in
            ' customerCategories are left out of the request rather than sent as nil elements. The
            ' reply is read as an APIException array.
            Dim results() As Object = Me.Invoke("SaveCustomerCategories", New Object() {customerCategories})
            Return CType(results(0),APIException())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair)
            ' Forwards the pairs with no state object.
            Me.SaveCustomerCategoriesAsync(customerCategories, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair, ByVal userState As Object)
            ' Lazily creates the SaveCustomerCategories callback.
            If (Me.SaveCustomerCategoriesOperationCompleted Is Nothing) Then
                Me.SaveCustomerCategoriesOperationCompleted = AddressOf Me.OnSaveCustomerCategoriesOperationCompleted
            End If
            ' The async overload has no XmlArrayItemAttribute of its own, but the base class
            ' serializes from the blocking method's metadata by operation name, so the same item
            ' rules apply.
            Me.InvokeAsync("SaveCustomerCategories", New Object() {customerCategories}, Me.SaveCustomerCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveCustomerCategoriesOperationCompleted(ByVal arg As Object)
            ' Without a handler, the returned APIException array is never seen.
            If (Not (Me.SaveCustomerCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises SaveCustomerCategoriesCompleted with the completion data.
                RaiseEvent SaveCustomerCategoriesCompleted(Me, New SaveCustomerCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/DeleteCustomerCategories", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteCustomerCategories(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal customerCategories() As KeyValuePair) As APIException()
            ' Same shape as SaveCustomerCategories: pairs go out, and the APIException array in
            ' the first result slot comes back.
            Dim results() As Object = Me.Invoke("DeleteCustomerCategories", New Object() {customerCategories})
            Return CType(results(0),APIException())
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair)
            ' Forwards with Nothing as userState.
            Me.DeleteCustomerCategoriesAsync(customerCategories, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteCustomerCategoriesAsync(ByVal customerCategories() As KeyValuePair, ByVal userState As Object)
            ' Builds the DeleteCustomerCategories callback once.
            If (Me.DeleteCustomerCategoriesOperationCompleted Is Nothing) Then
                Me.DeleteCustomerCategoriesOperationCompleted = AddressOf Me.OnDeleteCustomerCategoriesOperationCompleted
            End If
            ' Queues the delete. Failures surface later in the Error value of the completion data.
            Me.InvokeAsync("DeleteCustomerCategories", New Object() {customerCategories}, Me.DeleteCustomerCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteCustomerCategoriesOperationCompleted(ByVal arg As Object)
            ' Does nothing when DeleteCustomerCategoriesCompleted has no handler.
            If (Not (Me.DeleteCustomerCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the completion data for the delete event.
                RaiseEvent DeleteCustomerCategoriesCompleted(Me, New DeleteCustomerCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCustomerCategoryTree", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCustomerCategoryTree() As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> KeyValuePair()
            ' Takes no parameters and returns an array whose items are never serialized as nil.
            Dim results() As Object = Me.Invoke("GetCustomerCategoryTree", New Object(-1) {})
            Return CType(results(0),KeyValuePair())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCustomerCategoryTreeAsync()
            ' Forwards to the userState overload with Nothing.
            Me.GetCustomerCategoryTreeAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCustomerCategoryTreeAsync(ByVal userState As Object)
            ' Creates the GetCustomerCategoryTree callback on first use.
            If (Me.GetCustomerCategoryTreeOperationCompleted Is Nothing) Then
                Me.GetCustomerCategoryTreeOperationCompleted = AddressOf Me.OnGetCustomerCategoryTreeOperationCompleted
            End If
            ' Sends the request with an empty argument array.
            Me.InvokeAsync("GetCustomerCategoryTree", New Object(-1) {}, Me.GetCustomerCategoryTreeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCustomerCategoryTreeOperationCompleted(ByVal arg As Object)
            ' The tree result is dropped without a handler.
            If (Not (Me.GetCustomerCategoryTreeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetCustomerCategoryTreeCompleted with the base completion data.
                RaiseEvent GetCustomerCategoryTreeCompleted(Me, New GetCustomerCategoryTreeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/SaveCompanies", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCompanies(ByVal companies() As Company) As Company()
            ' Sends the companies to be saved and returns the Company array in the reply's first
            ' slot. A SOAP fault throws here instead.
            Dim results() As Object = Me.Invoke("SaveCompanies", New Object() {companies})
            Return CType(results(0),Company())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveCompaniesAsync(ByVal companies() As Company)
            ' Forwards with no state object.
            Me.SaveCompaniesAsync(companies, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveCompaniesAsync(ByVal companies() As Company, ByVal userState As Object)
            ' Lazily creates the SaveCompanies callback.
            If (Me.SaveCompaniesOperationCompleted Is Nothing) Then
                Me.SaveCompaniesOperationCompleted = AddressOf Me.OnSaveCompaniesOperationCompleted
            End If
            ' Starts SaveCompanies in the background with the companies array as its single
            ' parameter.
            Me.InvokeAsync("SaveCompanies", New Object() {companies}, Me.SaveCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveCompaniesOperationCompleted(ByVal arg As Object)
            ' Skips the event when no handler is attached to SaveCompaniesCompleted.
            If (Not (Me.SaveCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises SaveCompaniesCompleted with Results, Error, Cancelled and UserState.
                RaiseEvent SaveCompaniesCompleted(Me, New SaveCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetStatuses", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetStatuses() As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> KeyValuePair()
            ' Parameterless call that returns an array of pairs whose items are never nil.
            Dim results() As Object = Me.Invoke("GetStatuses", New Object(-1) {})
            Return CType(results(0),KeyValuePair())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetStatusesAsync()
            ' Async form that passes no state.
            Me.GetStatusesAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetStatusesAsync(ByVal userState As Object)
            ' Creates the GetStatuses callback once.
            If (Me.GetStatusesOperationCompleted Is Nothing) Then
                Me.GetStatusesOperationCompleted = AddressOf Me.OnGetStatusesOperationCompleted
            End If
            ' Sends GetStatuses with no arguments.
            Me.InvokeAsync("GetStatuses", New Object(-1) {}, Me.GetStatusesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetStatusesOperationCompleted(ByVal arg As Object)
            ' The result is discarded if GetStatusesCompleted has no handler.
            If (Not (Me.GetStatusesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the completion data on through GetStatusesCompleted.
                RaiseEvent GetStatusesCompleted(Me, New GetStatusesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://24sevenOffice.com/webservices/GetCRMGroups", RequestNamespace:="http://24sevenOffice.com/webservices", ResponseNamespace:="http://24sevenOffice.com/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCRMGroups() As Group()
            ' Parameterless call whose reply is cast to a Group array.
            Dim results() As Object = Me.Invoke("GetCRMGroups", New Object(-1) {})
            Return CType(results(0),Group())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCRMGroupsAsync()
            ' Forwards to the userState overload with Nothing.
            Me.GetCRMGroupsAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCRMGroupsAsync(ByVal userState As Object)
            ' Creates the GetCRMGroups callback on its first call.
            If (Me.GetCRMGroupsOperationCompleted Is Nothing) Then
                Me.GetCRMGroupsOperationCompleted = AddressOf Me.OnGetCRMGroupsOperationCompleted
            End If
            ' Starts GetCRMGroups with an empty argument array.
            Me.InvokeAsync("GetCRMGroups", New Object(-1) {}, Me.GetCRMGroupsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCRMGroupsOperationCompleted(ByVal arg As Object)
            ' Delivers nothing without a GetCRMGroupsCompleted handler.
            If (Not (Me.GetCRMGroupsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetCRMGroupsCompleted with the base completion data.
                RaiseEvent GetCRMGroupsCompleted(Me, New GetCRMGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call that was started with this same userState object. Its
            ' Completed event then reports Cancelled as True, if a handler is attached.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint counts as a local development server. Only the constructor
        ''' and the Url setter use it, to choose the default credentials.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL returns False before the Uri constructor would throw on it. The
            ' empty-string test compares by reference against String.Empty.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Throws UriFormatException for a relative or malformed URL. That exception propagates
            ' out of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or a port below 1024, counts as remote.
            Return false
        End Function
    End Class
    
End Namespace
