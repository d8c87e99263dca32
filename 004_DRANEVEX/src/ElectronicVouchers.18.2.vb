' Wraps a REST accounting API through RestSharp: it posts invoices, orders and customers, resolves
' internal ids for customers, departments, projects and VAT codes, and finds or creates products
' and contacts, while the nested classes model the JSON bodies. Each method builds a RestRequest,
' runs it on the shared Client and treats any 2xx status as success. On failure, most methods call
' GenerateLastErrorMessage and return -1, but the department, project and VAT lookups throw
' WarningException instead. Lookups check a per-key cache before the network and fill it after a
' hit, so each key is fetched at most once while it stays cached.
Imports DRANEVEX.ElectronicVouchers.Tripletex
Imports RestSharp
Imports Newtonsoft.Json
Imports RestSharp.Serializers
Imports RestSharp.Deserializers
Imports System.ComponentModel
Imports System.Web

Partial Public Class ElectronicVouchers

    Partial Public Class Tripletex

        ''' <summary>
        ''' Sends the invoice as a JSON body and returns the id the server assigned to it, or -1
        ''' after recording the error when the status is outside 200–299.
        ''' </summary>
        Public Function PostInvoice(ByVal value As Invoice) As Long
            Dim request = New RestRequest("invoice", Method.POST)
            ' The flag travels as a query parameter, not inside the JSON body.
            request.AddQueryParameter("sendToCustomer", "false")
            ' Assigned before AddJsonBody so the body is written by this serializer rather than
            ' RestSharp's default one.
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)
            Dim response = Client.Execute(Of ResponseWrapper(Of Invoice))(request)
            ' StatusCode is an enum compared against integers. A transport failure yields status
            ' 0, which also falls into the error branch.
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data?.value.id
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Same flow as PostInvoice without the query flag: the created order's id on 2xx,
        ''' otherwise -1 after the error is recorded.
        ''' </summary>
        Public Function PostOrder(ByVal value As Order) As Long
            Dim request = New RestRequest("order", Method.POST)
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)
            Dim response = Client.Execute(Of ResponseWrapper(Of Order))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data.value.id
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Turns several existing orders into one invoice and returns the invoice id, or -1. No
        ''' body is sent, so no serializer is assigned.
        ''' </summary>
        Public Function InvoiceOrders(ByVal orders As List(Of Long), ByVal invoiceDate As Date) As Long
            ' The colon is part of the literal path. RestSharp only substitutes segments written
            ' in braces, as in "product/{id}" below.
            Dim request = New RestRequest("order/:invoiceMultipleOrders", Method.PUT)
            ' Ids are joined with commas, so orders 101 and 102 are sent as "101,102". An empty
            ' list sends an empty id parameter.
            request.AddQueryParameter("id", String.Join(",", orders.ToArray))
            ' The invariant culture is not passed, but the format string fixes the date as
            ' year-month-day digits with dashes.
            request.AddQueryParameter("invoiceDate", invoiceDate.ToString("yyyy-MM-dd"))
            request.AddQueryParameter("invoiceNumber", 38)
            request.AddQueryParameter("sendToCustomer", "false")
            Dim response = Client.Execute(Of ResponseWrapper(Of Invoice))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data.value.id
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Returns a customer's internal id for a customer number: the cached id, the found id (0
        ''' if the match has no id), 0 when nothing matches, or -1 on an HTTP failure. Callers must
        ''' tell 0 and -1 apart.
        ''' </summary>
        Public Function GetCustomerId(ByVal customerNo As Integer, ByVal isInactive As Boolean) As Long
            Dim value As Long
            ' The cache is keyed by customerNo only, so an id found through the inactive search is
            ' later returned for either flag value.
            If CustomerCache.TryGetValue(customerNo, value) Then
                Return value
            End If
            Dim request = New RestRequest("customer", Method.GET)
            request.AddQueryParameter("customerAccountNumber", customerNo)
            ' The fields filter limits the reply to id and customerNumber, which keeps it small.
            ' Only the id is read.
            request.AddQueryParameter("fields", "id,customerNumber")
            request.AddQueryParameter("isInactive", isInactive)
            Dim response = Client.Execute(Of PaginatedResponse(Of CustomerSupplier))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                ' Only the first match is used when several customers are returned.
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    CustomerCache(customerNo) = response.Data.values(0).id.GetValueOrDefault
                    Return response.Data.values(0).id.GetValueOrDefault
                ElseIf Not isInactive Then
                    Return GetCustomerId(customerNo, True)
                End If
                ' Misses are not cached, so an unknown number costs one or two requests on every
                ' call.
                Return 0
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Resolves a department number to its internal id and throws WarningException whenever it
        ''' cannot, so it never returns a sentinel value.
        ''' </summary>
        Public Function GetDepartmentId(ByVal departmentNo As Integer) As Long
            Dim value As Long
            If DepartmentCache.TryGetValue(departmentNo, value) Then
                Return value
            End If
            Dim request = New RestRequest("department", Method.GET)
            request.AddQueryParameter("departmentNumber", departmentNo)
            request.AddQueryParameter("fields", "id,departmentNumber")
            Dim response = Client.Execute(Of PaginatedResponse(Of Department))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    ' Every department in the reply is cached, not only the requested one. This
                    ' lets later lookups for other numbers skip the network.
                    For Each department In response.Data.values
                        Dim departmentId As Integer
                        ' departmentNumber is a string, so it is parsed first. Entries with a
                        ' non-numeric number or no id are skipped. For example, a reply holding
                        ' "10" with id 55 and "X1" caches 10→55 and ignores "X1".
                        If Integer.TryParse(department.departmentNumber, departmentId) AndAlso department.id.HasValue Then
                            DepartmentCache(departmentId) = department.id.Value
                        End If
                    Next
                    ' The cache is checked again because the reply may hold departments that were
                    ' parsed without the requested number among them.
                    If DepartmentCache.TryGetValue(departmentNo, value) Then
                        Return value
                    Else
                        Throw New WarningException(String.Format("Fant ikke avdeling {0} i Tripletex", departmentNo))
                    End If
                Else
                    Throw New WarningException(String.Format("Fant ikke avdeling {0} i Tripletex", departmentNo))
                End If
            Else
                GenerateLastErrorMessage(response)
                ' GenerateLastErrorMessage runs first so that LastErrorMessage, appended on a new
                ' line, describes this failed request.
                Throw New WarningException(String.Format("Avdeling {0} mangler i Tripletex." + vbCrLf + LastErrorMessage, departmentNo))
            End If
        End Function

        ''' <summary>
        ''' Project number to internal id, using the first match. It throws WarningException for
        ''' both "not found" and HTTP failure, and only successful lookups are cached.
        ''' </summary>
        Public Function GetProjectId(ByVal projectNo As Integer) As Long
            Dim value As Long
            If ProjectCache.TryGetValue(projectNo, value) Then
                Return value
            End If
            Dim request = New RestRequest("project", Method.GET)
            request.AddQueryParameter("number", projectNo)
            request.AddQueryParameter("fields", "id,number")
            Dim response = Client.Execute(Of PaginatedResponse(Of Project))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    ProjectCache(projectNo) = response.Data.values(0).id
                    Return response.Data.values(0).id
                Else
                    Throw New WarningException(String.Format("Fant ikke prosjekt {0} i Tripletex", projectNo))
                End If
            Else
                GenerateLastErrorMessage(response)
                Throw New WarningException(String.Format("Prosjekt {0} mangler i Tripletex." + vbCrLf + LastErrorMessage, projectNo))
            End If
        End Function

        ''' <summary>
        ''' VAT code to internal id, cached by the code string. EnsureProductId calls this, so its
        ''' WarningException passes through that method instead of becoming -1.
        ''' </summary>
        Public Function GetVatId(ByVal vatCode As String) As Long
            Dim value As Long
            If VatCache.TryGetValue(vatCode, value) Then
                Return value
            End If
            Dim request = New RestRequest("ledger/vatType", Method.GET)
            request.AddQueryParameter("number", vatCode)
            request.AddQueryParameter("fields", "id,number")
            Dim response = Client.Execute(Of PaginatedResponse(Of VatType))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    VatCache(vatCode) = response.Data.values(0).id
                    Return response.Data.values(0).id
                Else
                    Throw New WarningException(String.Format("Fant ikke mvakode {0} i Tripletex", vatCode))
                End If
            Else
                GenerateLastErrorMessage(response)
                Throw New WarningException(String.Format("Mvakode {0} mangler i Tripletex." + vbCrLf + LastErrorMessage, vatCode))
            End If
        End Function

        ''' <summary>
        ''' Find-or-create for a product, keyed by product number. The phases are: lookup (cache,
        ''' then a GET), a POST if nothing exists, otherwise a PUT when the stored account differs.
        ''' Returns the product id, or -1 after an HTTP failure.
        ''' </summary>
        Public Function EnsureProductId(ByVal productNo As String, ByVal name As String, ByVal accountId As Long, ByVal vatCode As String) As Long
            Dim value As Product
            ' A cache hit skips the GET but still goes through the account comparison below, so
            ' the cache must mirror the server's last known state.
            If Not ProductCache.TryGetValue(productNo, value) Then
                Dim request = New RestRequest("product", Method.GET)
                request.AddQueryParameter("productNumber", productNo)
                request.AddQueryParameter("fields", "id,number,name,account")
                Dim response = Client.Execute(Of PaginatedResponse(Of Product))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    ' An empty result leaves value as Nothing, which sends control into the create
                    ' branch.
                    If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                        value = response.Data.values(0)
                        ProductCache(productNo) = response.Data.values(0)
                    End If
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            End If
            If value Is Nothing Then
                ' GetVatId runs while the object is being built, so an unknown VAT code throws
                ' before any POST is sent.
                value = New Product With {.number = productNo, .name = name, .account = New Account With {.id = accountId}, .vatType = New VatType With {.id = GetVatId(vatCode)}}
                Dim request = New RestRequest("product", Method.POST)
                request.JsonSerializer = mNewtonsoftJsonDeserializer
                request.AddJsonBody(value)
                Dim response = Client.Execute(Of ResponseWrapper(Of Product))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    ' The cache stores the server's returned product, with its id, rather than the
                    ' local object.
                    value = response.Data.value
                    ProductCache(productNo) = value
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            Else
                ' Only a changed account id triggers the update. For example, cached account 3000
                ' and accountId 3010 cause a PUT, while a new name or VAT code alone does not.
                If value.account.id <> accountId Then
                    ' The update body carries id, name, account and VAT type but no product
                    ' number.
                    Dim updated As New Product With {.id = value.id, .name = name, .account = New Account With {.id = accountId}, .vatType = New VatType With {.id = GetVatId(vatCode)}}
                    Dim request = New RestRequest("product/{id}", Method.PUT)
                    ' Fills the {id} placeholder in "product/{id}" with the existing product's id.
                    request.AddUrlSegment("id", updated.id.Value)
                    request.JsonSerializer = mNewtonsoftJsonDeserializer
                    request.AddJsonBody(updated)
                    Dim response = Client.Execute(Of ResponseWrapper(Of Product))(request)
                    If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                        value = response.Data.value
                        ProductCache(productNo) = value
                    Else
                        GenerateLastErrorMessage(response)
                        Return -1
                    End If
                End If
            End If
            Return value.id
        End Function

        ''' <summary>
        ''' Find-or-create for a contact under one customer. It returns the contact id, or -1 after
        ''' an HTTP failure, and caches per customer by name.
        ''' </summary>
        Public Function EnsureContactId(ByVal firstName As String, ByVal lastName As String, ByVal customerId As Long) As Long
            Dim cache As Dictionary(Of String, Contact)
            ' Two-level cache: customerId maps to a dictionary of that customer's contacts. The
            ' inner dictionary is registered before any request, so even a failed lookup leaves an
            ' empty entry behind.
            If Not ContactCache.TryGetValue(customerId, cache) Then
                cache = New Dictionary(Of String, Contact)
                ContactCache.Add(customerId, cache)
            End If
            Dim value As Contact
            ' The inner key is the two names joined with no separator, so "A" and "B" give "AB".
            If Not cache.TryGetValue(firstName & lastName, value) Then
                Dim request = New RestRequest("contact", Method.GET)
                request.AddQueryParameter("firstName", firstName)
                request.AddQueryParameter("lastName", lastName)
                request.AddQueryParameter("customerId", customerId)
                request.AddQueryParameter("fields", "id,firstName,lastName,customer")
                Dim response = Client.Execute(Of PaginatedResponse(Of Contact))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    ' The query filters by both names and the customer, and the first match wins.
                    If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                        value = response.Data.values(0)
                        cache(firstName & lastName) = response.Data.values(0)
                    End If
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            End If
            If value Is Nothing Then
                ' The new contact references its customer by id only.
                value = New Contact With {.firstName = firstName, .lastName = lastName, .customer = New CustomerSupplier With {.id = customerId}}
                Dim request = New RestRequest("contact", Method.POST)
                request.JsonSerializer = mNewtonsoftJsonDeserializer
                request.AddJsonBody(value)
                Dim response = Client.Execute(Of ResponseWrapper(Of Contact))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    value = response.Data.value
                    cache(firstName & lastName) = response.Data.value
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            End If
            Return value.id
        End Function

        ''' <summary>
        ''' Maps the Customer fields onto a CustomerSupplier body, posts it, and returns the new id
        ''' or -1.
        ''' </summary>
        Public Function PostCustomer(ByVal value As Customer) As Long
            Dim request = New RestRequest("customer", Method.POST)
            Dim newCustomer = New CustomerSupplier
            newCustomer.customerNumber = value.CustomerNo
            newCustomer.email = value.Email
            newCustomer.invoiceEmail = value.InvoiceEmail
            newCustomer.name = value.Name
            ' The company number passes through UBL.GetOnlyDigits before it is sent.
            newCustomer.organizationNumber = UBL.GetOnlyDigits(value.CompanyNo)
            ' Every customer created here gets the fixed send method "EMAIL".
            newCustomer.invoiceSendMethod = "EMAIL"
            ' Telephone fills the regular phone field and Phone fills the mobile field.
            newCustomer.phoneNumber = value.Telephone
            newCustomer.phoneNumberMobile = value.Phone
            ' Both address objects are always created, so they are sent even when all their fields
            ' are empty.
            newCustomer.physicalAddress = New Address
            newCustomer.physicalAddress.addressLine1 = value.VisitingAddress
            newCustomer.physicalAddress.city = value.VisitingCity
            newCustomer.physicalAddress.postalCode = value.VisitingZip
            newCustomer.postalAddress = New Address
            newCustomer.postalAddress.addressLine1 = value.MailingAddress
            newCustomer.postalAddress.addressLine2 = value.MailingAddress2
            newCustomer.postalAddress.city = value.MailingCity
            newCustomer.postalAddress.postalCode = value.MailingZip
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(newCustomer)
            Dim response = Client.Execute(Of ResponseWrapper(Of CustomerSupplier))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data.value.id
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Despite its name, this class implements both RestSharp's serializer and deserializer
        ''' interfaces, so one instance can serve as a request's JsonSerializer.
        ''' </summary>
        Private Class NewtonsoftJsonDeserializer
            Implements IDeserializer, ISerializer

            ''' <summary>
            ''' These settings are used only when serializing. Deserialize uses JsonConvert's
            ''' defaults.
            ''' </summary>
            Private JsonSerializerSettings As JsonSerializerSettings

            Public Sub New()
                JsonSerializerSettings = New JsonSerializerSettings
                ' Ignoring nulls means that Nullable fields and references left as Nothing are
                ' left out of request bodies. Non-nullable fields such as dates and Decimals are
                ' always written, as zero or the minimum date when unset.
                JsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore
                ' Reported to RestSharp as the content type of serialized bodies.
                ContentType = "application/json"
            End Sub

            ''' <summary>
            ''' These properties only satisfy the interfaces. Neither method reads RootElement,
            ''' Namespace or DateFormat.
            ''' </summary>
            Public Property RootElement As String Implements IDeserializer.RootElement, ISerializer.RootElement
            Public Property [Namespace] As String Implements IDeserializer.Namespace, ISerializer.Namespace
            Public Property DateFormat As String Implements IDeserializer.DateFormat, ISerializer.DateFormat
            Public Property ContentType As String Implements ISerializer.ContentType

            Public Function Deserialize(Of T)(ByVal response As IRestResponse) As T Implements IDeserializer.Deserialize
                ' Parses the raw response text directly into T. An empty or invalid body gives
                ' Nothing or throws, as JsonConvert does.
                Return JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            Public Function Serialize(ByVal obj As Object) As String Implements ISerializer.Serialize
                Return JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function
        End Class

        ''' <summary>
        ''' Shape of a reply that carries a token object under "value", like ResponseWrapper.
        ''' </summary>
        Private Class ResponseSessionToken
            Public value As SessionToken
        End Class

        Private Class SessionToken
            Public token As String
        End Class

        ''' <summary>
        ''' Shape of an error reply. The status and code fields are nullable so that missing fields
        ''' stay Nothing, and validationMessages lists problems per field.
        ''' </summary>
        Public Class ErrorResponce
            Public status As Integer?
            Public code As Integer?
            Public message As String
            Public link As String
            Public developerMessage As String
            Public validationMessages As validationMessage()
            Public requestId As String
        End Class

        Public Class validationMessage
            Public field As String
            Public message As String
        End Class

        ''' <summary>
        ''' Single-object replies nest the object under "value", which is why the methods read
        ''' Data.value.
        ''' </summary>
        Public Class ResponseWrapper(Of T)
            Public value As T
        End Class

        ''' <summary>
        ''' Shape of list replies. The methods here read only values and check Length before
        ''' indexing, because a search with no match returns an empty array.
        ''' </summary>
        Public Class PaginatedResponse(Of T)
            Public fullResultSize As Integer
            Public [from] As Long
            Public count As Long
            Public versionDigest As String
            Public values As T()
        End Class

        ''' <summary>
        ''' id and version are nullable, so a new object without an id is serialized without them. A
        ''' reference such as New Account With {.id = 5} becomes an object with just that id.
        ''' </summary>
        Public Class TripletexBaseClass
            Public id As Long?
            Public version As Integer?
            Public url As String
        End Class

        Public Class Invoice
            Inherits TripletexBaseClass
            Public invoiceNumber As Integer?
            Public invoiceDate As Date
            Public invoiceDueDate As Date
            Public kid As String
            Public customer As CustomerSupplier
            Public comment As String
            ''' <summary>
            ''' Initialized to an empty list so callers can add orders without creating the list
            ''' first.
            ''' </summary>
            Public orders As List(Of Order) = New List(Of Order)
        End Class

        Public Class Order
            Inherits TripletexBaseClass
            Public customer As CustomerSupplier
            Public contact As Contact
            Public ourContact As Contact
            Public reference As String
            Public orderDate As Date
            Public invoiceComment As String
            Public deliveryDate As Date?
            Public orderLines As List(Of OrderLine) = New List(Of OrderLine)
            ''' <summary>
            ''' Defaults to "CUSTOM" so that every serialized order carries this sorting value
            ''' unless a caller changes it.
            ''' </summary>
            Public orderLineSorting As String = "CUSTOM"
        End Class

        Public Class OrderLine
            Inherits TripletexBaseClass
            Public product As Product
            Public description As String
            ''' <summary>
            ''' Non-nullable Decimals are always sent, with 0 when they are not set.
            ''' </summary>
            Public count As Decimal
            Public discount As Decimal
            Public unitPriceIncludingVatCurrency As Decimal
            Public vatType As VatType
            Public sortIndex As Integer
        End Class

        Public Class Voucher
            Inherits TripletexBaseClass
            Public [date] As Date?
            Public number As Integer?
            Public year As Integer?
            Public description As String
            Public voucherType As VoucherType
            Public postings As List(Of Posting) = New List(Of Posting)
        End Class

        Public Class VoucherType
            Inherits TripletexBaseClass
            Public name As String
        End Class

        Public Class Posting
            Inherits TripletexBaseClass
            Public voucher As Voucher
            Public [date] As Date?
            Public description As String
            ''' <summary>
            ''' Created eagerly so callers can set account.id directly. The other references start
            ''' as Nothing and are omitted from the body.
            ''' </summary>
            Public account As Account = New Account
            Public customer As CustomerSupplier
            Public supplier As CustomerSupplier
            Public employee As Employee
            Public project As Project
            Public product As Product
            Public department As Department
            Public vatType As VatType
            Public amount As Decimal?
            Public amountCurrency As Decimal?
            Public amountGross As Decimal?
            Public amountGrossCurrency As Decimal?
            Public currency As Currency
            Public closeGroup As CloseGroup
            Public invoiceNumber As String
            Public termOfPayment As String
            Public row As Integer?
            Public externalRef As String
            Public systemGenerated As Boolean?
        End Class

        Public Class Account
            Inherits TripletexBaseClass
            Public number As Integer?
            Public name As String
            Public description As String
            Public vatType As VatType
            Public vatLocked As Boolean?
            Public currency As Currency
            Public isCloseable As Boolean?
        End Class

        ''' <summary>
        ''' One model serves both customers and suppliers. Orders, invoices and contacts use it to
        ''' refer to a customer, often with only id set.
        ''' </summary>
        Public Class CustomerSupplier
            Inherits TripletexBaseClass
            Public name As String
            Public organizationNumber As String
            Public supplierNumber As Integer?
            Public customerNumber As Integer?
            Public isSupplier As Boolean?
            Public isCustomer As Boolean?
            Public isInactive As Boolean?
            Public accountManager As Employee
            Public email As String
            Public invoiceEmail As String
            Public bankAccounts As String()
            Public phoneNumber As String
            Public phoneNumberMobile As String
            Public description As String
            Public isPrivateIndividual As Boolean?
            Public invoiceSendMethod As String
            Public postalAddress As Address
            Public physicalAddress As Address
            Public deliveryAddress As Address
            Public category1 As CustomerSupplierCategory
            Public category2 As CustomerSupplierCategory
            Public category3 As CustomerSupplierCategory
        End Class

        Public Class Employee
            Inherits TripletexBaseClass
            Public firstName As String
            Public lastName As String
            Public employeeNumber As String
            Public dateOfBirth As String
            Public email As String
            Public phoneNumberMobile As String
            Public nationalIdentityNumber As String
            Public dnumber As String
            Public bankAccountNumber As String
            Public userType As String
            Public address As Address
            Public department As Department
            Public employments As Employment()
        End Class

        Public Class Contact
            Inherits TripletexBaseClass
            Public firstName As String
            Public lastName As String
            Public customer As CustomerSupplier
        End Class

        Public Class Project
            Inherits TripletexBaseClass
            Public name As String
            ''' <summary>
            ''' Stored as a string, while GetProjectId queries it with an integer parameter.
            ''' </summary>
            Public number As String
            Public projectManager As Employee
            Public startDate As String
            Public endDate As String
            Public customer As Customer
            Public isClosed As Boolean?
            Public projectCategory As ProjectCategory
        End Class

        Public Class Product
            Inherits TripletexBaseClass
            Public number As String
            Public name As String
            ''' <summary>
            ''' EnsureProductId compares account.id against the requested account to decide whether
            ''' to send an update.
            ''' </summary>
            Public account As Account
            Public vatType As VatType
        End Class

        Public Class Department
            Inherits TripletexBaseClass
            Public name As String
            ''' <summary>
            ''' A string on the wire, which is why GetDepartmentId parses it before using it as a
            ''' cache key.
            ''' </summary>
            Public departmentNumber As String
            Public departmentManager As Employee
        End Class

        Public Class VatType
            Inherits TripletexBaseClass
            Public name As String
            Public number As String
            Public percentage As Decimal?
        End Class

        Public Class Currency
            Inherits TripletexBaseClass
            Public code As String
            Public description As String
        End Class

        Public Class CloseGroup
            Inherits TripletexBaseClass
            Public [date] As String
            Public postings As Posting()
        End Class

        ''' <summary>
        ''' Used for both the postal and physical addresses of a customer. It inherits id and
        ''' version, which are left unset when PostCustomer creates one.
        ''' </summary>
        Public Class Address
            Inherits TripletexBaseClass
            Public employee As Employee
            Public addressLine1 As String
            Public addressLine2 As String
            Public postalCode As String
            Public city As String
            Public country As Country
            Public name As String
        End Class

    End Class

End Class
