' Posts orders, customers, products and contacts to the accounting service over REST, invoices
' posted orders, and resolves service ids for local numbers and codes. The nested classes mirror
' the JSON bodies, and a Newtonsoft-based adapter writes the request bodies. The public methods
' send RestSharp requests through Client and read either a single-entity "value" wrapper or a
' paginated "values" list. Each lookup checks its dictionary cache first and queries the service
' only on a miss, so repeated calls with the same key make no request. The caches are read without
' null checks, so they must be created before any method runs. On failure a method records
' LastErrorMessage through GenerateLastErrorMessage, then returns -1 or, for department, project
' and VAT lookups, throws WarningException.
Imports Microsoft.PointOfService
Imports RestSharp
Imports System.ComponentModel
Imports RestSharp.Serializers
Imports RestSharp.Deserializers
Imports System.Net

Partial Public Class ElectronicVouchers

    Partial Public Class Tripletex

        ''' <summary>
        ''' Shape used to deserialize a body whose "value" member holds an object with a "token"
        ''' field.
        ''' </summary>
        Private Class ResponseSessionToken
            Public value As SessionToken
        End Class

        Private Class SessionToken
            Public token As String
        End Class

        ''' <summary>
        ''' Shape for a JSON error payload. status and code are Nullable, so an absent field
        ''' stays Nothing instead of 0. validationMessages pairs each field with its message.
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
        ''' Envelope for one entity. Every POST and PUT here reads the created or updated entity
        ''' from value, for example response.Data.value.id.
        ''' </summary>
        Public Class ResponseWrapper(Of T)
            Public value As T
        End Class

        ''' <summary>
        ''' Envelope for GET queries. The lookups read only values: most take values(0) as the
        ''' match, while the department lookup walks every entry.
        ''' </summary>
        Public Class PaginatedResponse(Of T)
            Public fullResultSize As Integer
            Public [from] As Long
            Public count As Long
            Public versionDigest As String
            Public values As T()
        End Class

        ''' <summary>
        ''' id and version are Nullable, so a new entity has neither and, with null members
        ''' ignored, is serialized without them. A reference such as New Account With {.id = 5}
        ''' goes out as just {"id":5}.
        ''' </summary>
        Public Class TripletexBaseClass
            Public id As Long?
            Public version As Integer?
            Public url As String
        End Class

        Public Class Invoice
            Inherits TripletexBaseClass

            Public invoiceNumber As Integer?
            ''' <summary>
            ''' invoiceDate and invoiceDueDate are not Nullable, so they are always serialized,
            ''' as Date.MinValue when unset.
            ''' </summary>
            Public invoiceDate As Date
            Public invoiceDueDate As Date
            Public kid As String
            Public customer As CustomerSupplier
            Public comment As String
            ''' <summary>
            ''' Created empty so callers can Add directly. An empty list serializes as [] rather
            ''' than being left out.
            ''' </summary>
            Public orders As New List(Of Order)
        End Class

        Public Class Order
            Inherits TripletexBaseClass

            Public customer As CustomerSupplier
            Public contact As Contact
            Public ourContact As Contact
            Public reference As String
            Public orderDate As Date
            Public invoiceComment As String
            ''' <summary>
            ''' Only deliveryDate is Nullable, so it is the only date here that is omitted when
            ''' left unset. orderDate is always sent.
            ''' </summary>
            Public deliveryDate As Date?
            Public orderLines As New List(Of OrderLine)
            ''' <summary>
            ''' Every new Order starts with "CUSTOM", so this value is always sent. Each
            ''' OrderLine carries its own sortIndex.
            ''' </summary>
            Public orderLineSorting As String = "CUSTOM"
        End Class

        Public Class OrderLine
            Inherits TripletexBaseClass

            Public product As Product
            Public description As String
            ''' <summary>
            ''' count, discount and unitPriceIncludingVatCurrency are plain Decimal, so they are
            ''' always serialized, as 0 when unset.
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
            Public postings As New List(Of Posting)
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
            ''' Created with the Posting, so callers can set posting.account.id without creating
            ''' an Account first. An untouched Account serializes as {} under the ignore-null
            ''' setting.
            ''' </summary>
            Public account As New Account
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
        ''' Nearly every member is Nullable or a reference type, so PostCustomer sends only the
        ''' members it fills in.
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
            Public account As Account
            Public vatType As VatType
        End Class

        Public Class Department
            Inherits TripletexBaseClass

            Public name As String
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
        ''' Adapter that lets RestSharp use Newtonsoft.Json to serialize request bodies and
        ''' deserialize responses.
        ''' </summary>
        Private Class NewtonsoftJsonDeserializer
            Implements IDeserializer, ISerializer

            ''' <summary>
            ''' Used only by Serialize. Deserialize calls JsonConvert with its default settings
            ''' instead.
            ''' </summary>
            Private JsonSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings

            Sub New()
                ' Members that are Nothing are left out of request bodies. This is what lets a
                ' partial object, such as a product update or an id-only reference, send just
                ' the members that were set.
                JsonSerializerSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                ' Reported to RestSharp as the content type of the bodies this adapter writes.
                ContentType = "application/json"
            End Sub

            Public Function Deserialize(Of T)(response As IRestResponse) As T Implements IDeserializer.Deserialize
                ' Parses the raw response text into T. Newtonsoft matches member names without
                ' regard to case, so lowercase fields such as id and value bind to the JSON
                ' properties.
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            Public Function Serialize(obj As Object) As String Implements ISerializer.Serialize
                Return Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function

            ''' <summary>
            ''' These satisfy the two interfaces. Neither Serialize nor Deserialize reads them.
            ''' </summary>
            Public Property RootElement As String Implements IDeserializer.RootElement, ISerializer.RootElement
            Public Property [Namespace] As String Implements IDeserializer.Namespace, ISerializer.Namespace
            Public Property DateFormat As String Implements IDeserializer.DateFormat, ISerializer.DateFormat
            Public Property ContentType As String Implements ISerializer.ContentType
        End Class

        ''' <summary>
        ''' POSTs the order as JSON and returns the id of the created order, or -1 after
        ''' recording the error. The returned id is the kind of value InvoiceOrders expects in
        ''' its list.
        ''' </summary>
        Public Function PostOrder(value As Order) As Long
            Dim req = New RestRequest("order", Method.POST) With {
                .JsonSerializer = mNewtonsoftJsonDeserializer
            }

            req.AddJsonBody(value)

            Dim response = Client.Execute(Of ResponseWrapper(Of Order))(req)

            ' HttpStatusCode.OK is 200, so any status from 200 to 299 counts as success; 201,
            ' for example, passes. Any other status, including 0 when RestSharp got no HTTP
            ' response, goes to the error path.
            If response.StatusCode >= HttpStatusCode.OK AndAlso response.StatusCode <= 299 Then
                Return response.Data.value.id
            End If

            GenerateLastErrorMessage(response)

            Return -1
        End Function

        ''' <summary>
        ''' Invoices several already-posted orders in one PUT and returns the new invoice's id,
        ''' or -1 after recording the error. The request has no body, so it needs no
        ''' JsonSerializer.
        ''' </summary>
        Public Function InvoiceOrders(orders As List(Of Long), invoiceDate As DateTime) As Long
            Dim request = New RestRequest("order/:invoiceMultipleOrders", Method.PUT)
            ' The ids are sent as one comma-separated value: orders {101, 102} become
            ' id=101,102. An empty list sends an empty id.
            request.AddQueryParameter("id", String.Join(",", orders.ToArray))
            ' The date is sent in yyyy-MM-dd form, and the time of day is dropped.
            request.AddQueryParameter("invoiceDate", invoiceDate.ToString("yyyy-MM-dd"))
            request.AddQueryParameter("invoiceNumber", 38)
            request.AddQueryParameter("sendToCustomer", "false")
            Dim response As RestSharp.IRestResponse(Of ResponseWrapper(Of Invoice)) = Client.Execute(Of ResponseWrapper(Of Invoice))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data.value.id
            End If

            GenerateLastErrorMessage(response)

            Return -1
        End Function

        ''' <summary>
        ''' Returns the cached or found id, 0 when no customer matches, or -1 on an HTTP error.
        ''' A call with isInactive False that finds nothing retries once with True. For example,
        ''' GetCustomerId(1001, False) for an inactive customer misses on the first query, then
        ''' the second query finds the customer, caches it and returns its id. The recursion is
        ''' at most one level deep, because the second call already has isInactive True.
        ''' </summary>
        Public Function GetCustomerId(customerNo As Integer, isInactive As Boolean) As Long
            Dim result As Long
            If CustomerCache.TryGetValue(customerNo, result) Then
                Return result
            End If

            Dim request = New RestRequest("customer", Method.GET)
            request.AddQueryParameter("customerAccountNumber", customerNo)
            ' fields limits each returned record to id and customerNumber, which keeps the
            ' response small.
            request.AddQueryParameter("fields", "id,customerNumber")
            request.AddQueryParameter("isInactive", isInactive)

            Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of CustomerSupplier)) = Client.Execute(Of PaginatedResponse(Of CustomerSupplier))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    ' GetValueOrDefault turns a missing id into 0, and that 0 is cached like a
                    ' real id.
                    CustomerCache(customerNo) = response.Data.values(0).id.GetValueOrDefault
                    Return response.Data.values(0).id.GetValueOrDefault
                End If
                If isInactive Then
                    Return 0
                End If
                Return GetCustomerId(customerNo, True)
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Returns the cached or found id, 0 when no country matches the code, or -1 after
        ''' recording an HTTP error. Only found ids are cached.
        ''' </summary>
        Public Function GetCountryId(alpha2 As String) As Long
            Dim result As Long
            If CountryCache.TryGetValue(alpha2, result) Then
                Return result
            End If

            Dim request = New RestRequest("country", Method.GET)
            request.AddQueryParameter("code", alpha2)
            request.AddQueryParameter("fields", "id,isoAlpha2Code")

            Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of Country)) = Client.Execute(Of PaginatedResponse(Of Country))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    CountryCache(alpha2) = response.Data.values(0).id.GetValueOrDefault
                    Return response.Data.values(0).id.GetValueOrDefault
                End If
                Return 0
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Unlike the customer and country lookups, this never returns a failure code. Both a
        ''' miss and an HTTP error throw WarningException with the department number in the
        ''' message.
        ''' </summary>
        Public Function GetDepartmentId(departmentNo As Integer) As Long
            Dim result As Long
            If DepartmentCache.TryGetValue(departmentNo, result) Then
                Return result
            End If

            Dim request = New RestRequest("department", Method.GET)
            request.AddQueryParameter("departmentNumber", departmentNo)
            request.AddQueryParameter("fields", "id,departmentNumber")

            Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of Department)) = Client.Execute(Of PaginatedResponse(Of Department))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    'Cache all departments found
                    For Each Item In response.Data.values
                        Dim number As Integer
                        ' An entry is skipped when its number text is not an integer or it has
                        ' no id. If the results hold "10" with id 7 and "A1" with id 9, only
                        ' 10 maps to 7.
                        If Integer.TryParse(Item.departmentNumber, number) AndAlso Item.id.HasValue Then
                            DepartmentCache(number) = CLng(Item.id)
                        End If
                    Next

                    ' Every parsed entry was cached above, but only the requested number
                    ' decides the result. If it is absent from what came back, the method
                    ' throws even though other entries were stored.
                    If DepartmentCache.TryGetValue(departmentNo, result) Then
                        Return result
                    End If

                    'Selected one not found
                    Throw New WarningException($"Fant ikke avdeling {departmentNo} i Tripletex")
                Else
                    Throw New WarningException($"Fant ikke avdeling {departmentNo} i Tripletex")
                End If
            Else
                GenerateLastErrorMessage(response)
                Throw New WarningException($"Avdeling {departmentNo} mangler i Tripletex.{vbNewLine}" & LastErrorMessage)
            End If

        End Function

        ''' <summary>
        ''' Resolves a project number to its id through the cache or a GET filtered on number. A
        ''' miss or an HTTP error throws WarningException instead of returning a code.
        ''' </summary>
        Public Function GetProjectId(projectNo As Integer) As Long
            Dim result As Long
            If ProjectCache.TryGetValue(projectNo, result) Then
                Return result
            End If

            Dim request = New RestRequest("project", Method.GET)
            request.AddQueryParameter("number", projectNo)
            request.AddQueryParameter("fields", "id,number")

            Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of Project)) = Client.Execute(Of PaginatedResponse(Of Project))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    ' The id is Long?, and it is narrowed to Long both in the cache and in the
                    ' return value.
                    ProjectCache(projectNo) = response.Data.values(0).id
                    Return response.Data.values(0).id
                End If
                Throw New WarningException($"Fant ikke prosjekt {projectNo} i Tripletex")
            Else
                GenerateLastErrorMessage(response)
                Throw New WarningException($"Prosjekt {projectNo} mangler i Tripletex.{vbNewLine}" & LastErrorMessage)
            End If
        End Function

        ''' <summary>
        ''' Resolves a VAT code, sent as the number filter, to its id. A miss or an HTTP error
        ''' throws WarningException, and that exception also leaves EnsureProductId and reaches
        ''' its caller.
        ''' </summary>
        Public Function GetVatId(vatCode As String) As Long
            Dim result As Long
            If VatCache.TryGetValue(vatCode, result) Then
                Return result
            End If

            Dim request = New RestRequest("ledger/vatType", Method.GET)
            request.AddQueryParameter("number", vatCode)
            request.AddQueryParameter("fields", "id,number")

            Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of VatType)) = Client.Execute(Of PaginatedResponse(Of VatType))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                    VatCache(vatCode) = response.Data.values(0).id
                    Return response.Data.values(0).id
                End If
                Throw New WarningException($"Fant ikke mvakode {vatCode} i Tripletex")
            Else
                GenerateLastErrorMessage(response)
                Throw New WarningException($"Mvakode {vatCode} mangler i Tripletex.{vbNewLine}" & LastErrorMessage)
            End If
        End Function

        ''' <summary>
        ''' Looks the product up through the cache or a GET. It creates the product when none
        ''' exists, updates it when its account differs from accountId, and returns the product
        ''' id, or -1 when a request fails. The VAT code is resolved only on the create and
        ''' update paths.
        ''' </summary>
        Public Function EnsureProductId(productNo As String, name As String, accountId As Long, vatCode As String) As Long
            Dim prod As Product

            If Not ProductCache.TryGetValue(productNo, prod) Then
                Dim request = New RestRequest("product", Method.GET)
                request.AddQueryParameter("productNumber", productNo)
                ' vatType is not among the requested fields, so a product read here has no
                ' VAT, and the check further down compares only the account.
                request.AddQueryParameter("fields", "id,number,name,account")

                Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of Product)) = Client.Execute(Of PaginatedResponse(Of Product))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                        prod = response.Data.values(0)
                        ProductCache(productNo) = response.Data.values(0)
                    End If
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            End If

            ' prod is Nothing here only after a successful GET that returned no match, because
            ' the error path has already returned -1.
            If prod Is Nothing Then
                'Create
                prod = New Product() With {
                    .number = productNo, .name = name, .account = New Account With {.id = accountId}, .vatType = New VatType With {.id = GetVatId(vatCode)}
                }

                Dim request = New RestRequest("product", Method.POST) With {
                    .JsonSerializer = mNewtonsoftJsonDeserializer
                }
                request.AddJsonBody(prod)

                Dim response As RestSharp.IRestResponse(Of ResponseWrapper(Of Product)) = Client.Execute(Of ResponseWrapper(Of Product))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    prod = response.Data.value
                    ' The server's copy replaces the local object in the cache, so later calls
                    ' see the assigned id and account.
                    ProductCache(productNo) = prod
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            Else
                'Check
                If Not prod.account.id = accountId Then
                    ' The update body has no number, so with null members ignored the product
                    ' number is not sent. The name, account and VAT are always sent.
                    Dim u = New Product() With {
                        .id = prod.id, .name = name, .account = New Account With {.id = accountId}, .vatType = New VatType With {.id = GetVatId(vatCode)}
                    }

                    Dim request = New RestRequest("product/{id}", Method.PUT)
                    ' Fills the {id} placeholder in the "product/{id}" path with the existing
                    ' product's id.
                    request.AddUrlSegment("id", u.id.Value)
                    request.JsonSerializer = mNewtonsoftJsonDeserializer
                    request.AddJsonBody(u)

                    Dim response As RestSharp.IRestResponse(Of ResponseWrapper(Of Product)) = Client.Execute(Of ResponseWrapper(Of Product))(request)
                    If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                        prod = response.Data.value
                        ProductCache(productNo) = prod
                    Else
                        GenerateLastErrorMessage(response)
                        Return -1
                    End If
                End If
            End If

            Return prod.id
        End Function

        ''' <summary>
        ''' Finds a contact by first name, last name and customer id, creating it when none
        ''' exists, and returns its id or -1 when a request fails. Found and created contacts
        ''' are both cached under the customer.
        ''' </summary>
        Public Function EnsureContactId(firstName As String, lastName As String, customerId As Long) As Long
            Dim contacts As Dictionary(Of String, Contact)
            If Not ContactCache.TryGetValue(customerId, contacts) Then
                contacts = New Dictionary(Of String, Contact)
                ' The inner dictionary is added before any request is made, so it stays in the
                ' cache even if the lookup below fails.
                ContactCache.Add(customerId, contacts)
            End If

            Dim result As Contact
            ' The key is the plain concatenation of the two names: "Ann" and "Lee" give
            ' "AnnLee".
            If Not contacts.TryGetValue(firstName & lastName, result) Then
                Dim request = New RestRequest("contact", Method.GET)
                request.AddQueryParameter("firstName", firstName)
                request.AddQueryParameter("lastName", lastName)
                request.AddQueryParameter("customerId", customerId)
                request.AddQueryParameter("fields", "id,firstName,lastName,customer")

                Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of Contact)) = Client.Execute(Of PaginatedResponse(Of Contact))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    If response.Data IsNot Nothing AndAlso response.Data.values.Length > 0 Then
                        result = response.Data.values(0)
                        contacts(firstName & lastName) = response.Data.values(0)
                    End If
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            End If

            If result Is Nothing Then
                'Create
                result = New Contact() With {.firstName = firstName, .lastName = lastName, .customer = New CustomerSupplier With {.id = customerId}}

                Dim request = New RestRequest("contact", Method.POST) With {
                    .JsonSerializer = mNewtonsoftJsonDeserializer
                }
                request.AddJsonBody(result)

                Dim response As RestSharp.IRestResponse(Of ResponseWrapper(Of Contact)) = Client.Execute(Of ResponseWrapper(Of Contact))(request)
                If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                    result = response.Data.value
                    contacts(firstName & lastName) = response.Data.value
                Else
                    GenerateLastErrorMessage(response)
                    Return -1
                End If
            End If

            ' result is either a cached entry, the first GET match, or the created contact
            ' returned by the server.
            Return result.id
        End Function

        ''' <summary>
        ''' Maps the point-of-sale customer onto a CustomerSupplier, POSTs it, and returns the
        ''' new id or -1. The created customer is not added to CustomerCache, so a later
        ''' GetCustomerId for it queries the service.
        ''' </summary>
        Public Function PostCustomer(value As DRANEVEX.Customer) As Long
            Dim req = New RestRequest("customer", Method.POST)

            Dim cust = New CustomerSupplier
            cust.customerNumber = value.CustomerNo
            ' ?. leaves the value Nothing when the source is Nothing, so the member is omitted
            ' from the body. Otherwise surrounding spaces are trimmed.
            cust.email = value.Email?.Trim
            cust.invoiceEmail = value.InvoiceEmail?.Trim
            cust.name = value.Name
            cust.organizationNumber = UBL.GetOnlyDigits(value.CompanyNo)
            ' Every customer posted here is set to have invoices sent by email.
            cust.invoiceSendMethod = "EMAIL"
            cust.phoneNumber = value.Telephone
            cust.phoneNumberMobile = value.Phone

            ' Both address objects are always created, so both are sent even when every one of
            ' their members is Nothing.
            cust.physicalAddress = New Address
            cust.physicalAddress.addressLine1 = value.VisitingAddress
            cust.physicalAddress.city = value.VisitingCity
            cust.physicalAddress.postalCode = value.VisitingZip

            cust.postalAddress = New Address
            cust.postalAddress.addressLine1 = value.MailingAddress
            cust.postalAddress.addressLine2 = value.MailingAddress2
            cust.postalAddress.city = value.MailingCity
            cust.postalAddress.postalCode = value.MailingZip
            ' A country is attached only when the local country has a positive ID and a
            ' non-blank alpha-2 code. Whatever GetCountryId returns becomes the country id,
            ' and that call may make its own request and set LastErrorMessage before this POST
            ' is sent.
            If value.MailingCountry.ID > 0 AndAlso Not String.IsNullOrWhiteSpace(value.MailingCountry.Alpha2) Then
                cust.postalAddress.country = New Country
                cust.postalAddress.country.id = GetCountryId(value.MailingCountry.Alpha2)
            End If

            req.JsonSerializer = mNewtonsoftJsonDeserializer
            req.AddJsonBody(cust)

            Dim response = Me.Client.Execute(Of ResponseWrapper(Of CustomerSupplier))(req)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data.value.id
            End If
            GenerateLastErrorMessage(response)
            Return -1
        End Function

    End Class

End Class
