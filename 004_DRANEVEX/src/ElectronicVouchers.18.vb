' Talks to two online accounting services, each through a nested client class, and defines the
' JSON shapes they exchange. In VismaEAccounting, RefreshVatCodes fills mVatCodes, and GetVatCode
' reads it to turn local VAT codes into remote ids, so a refresh must succeed first; PostVoucher
' and PostCustomerLedgerItem send JSON built with Newtonsoft and store readable failure text in
' LastError. In Tripletex, Connect opens a session and puts basic authentication on the lazily
' built client, so it must run before the other calls. GetAccountId loads the chart of accounts
' once into AccountCache, while PostVoucher and PostInvoice return a number or id, or -1 with
' LastErrorMessage filled in.
Option Strict Off
Imports System.Web
Imports PELLANOR
Imports System.Math
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Text
Imports DRANEVEX.ReportServiceWrapper

Partial Public Class ElectronicVouchers


    Partial Public Class VismaEAccounting


        ''' <summary>
        ''' Sends one GET with no paging parameters and keeps only the Data array of that response,
        ''' without reading Meta. Only 200 counts as success; on any other status the old mVatCodes
        ''' stays in place.
        ''' </summary>
        Public Function RefreshVatCodes() As Boolean
            Dim request As New RestSharp.RestRequest("vatcodes", RestSharp.Method.GET)
            Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of VatCode)) = Client.Execute(Of PaginatedResponse(Of VatCode))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                mVatCodes = response.Data.Data
                Return True
            Else
                ' An empty body deserializes to Nothing, which leads to the status-line fallback
                ' below.
                Dim errorResponce = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponce)(response.Content)
                If (errorResponce IsNot Nothing) Then
                    LastError = errorResponce.DeveloperErrorMessage
                Else
                    LastError = response.StatusCode & " " & response.StatusDescription
                End If
                Return False
            End If
        End Function

        ''' <summary>
        ''' Maps a local VAT reference to the Id of a remote VAT code, or returns an empty string
        ''' when nothing matches. A positive VatCode uses the ExternalVatCode of the locally cached
        ''' Vat, a negative one uses the code "04", and zero uses freeCode. A blank freeCode with
        ''' zero returns Nothing, meaning no VAT. For example, VatCode 0 with freeCode " 3 " trims
        ''' to "3", and the Id of the first entry whose Code is "3" is returned.
        ''' </summary>
        Public Function GetVatCode(VatCode As Integer, freeCode As String) As String
            Dim sCode As String
            If VatCode > 0 Then
                Dim v = Cache(Of Vat).GetID(VatCode)
                ' A Vat with no external code leaves sCode empty, which selects the rate search
                ' below instead of a code match.
                If String.IsNullOrWhiteSpace(v.ExternalVatCode) Then
                    sCode = String.Empty
                Else
                    sCode = v.ExternalVatCode.Trim()
                End If
            ElseIf VatCode < 0 Then
                sCode = "04"
            ElseIf String.IsNullOrWhiteSpace(freeCode) Then
                Return Nothing
            Else
                sCode = freeCode.Trim()
            End If
            ' An empty code falls back to the first remote entry whose rate is exactly 0.25. A
            ' Nothing rate compares as not equal and is skipped.
            If sCode = String.Empty Then
                For Each v In mVatCodes
                    If 0.25 = CType(v.VatRate, Double?) Then
                        Return v.Id
                    End If
                Next
            Else
                For Each v In mVatCodes
                    If v.Code = sCode Then
                        Return v.Id
                    End If
                Next
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' ByRef so that, on 201 Created, the caller's voucher is replaced by the one the service
        ''' returns. On any other result it returns False with LastError set, and the caller's
        ''' voucher is unchanged.
        ''' </summary>
        Public Function PostVoucher(ByRef v As VoucherApi) As Boolean
            Try
                Dim request As New RestSharp.RestRequest("vouchers", RestSharp.Method.POST)
                ' Asks the service to work out VAT from each row's VatCodeId instead of requiring
                ' separate VAT rows.
                request.AddQueryParameter("useAutomaticVatCalculation", "true")
                ' Uses the Newtonsoft serializer with null values omitted, so a row's unset
                ' DebitAmount or CreditAmount is left out of the JSON.
                request.JsonSerializer = New NewtonsoftJsonDeserializer
                request.AddJsonBody(v)
                Dim response As RestSharp.IRestResponse(Of VoucherApi) = Client.Execute(Of VoucherApi)(request)
                If response.StatusCode = Net.HttpStatusCode.Created Then
                    v = response.Data
                    Return True
                Else
                    Dim errorResponce = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponce)(response.Content)
                    If errorResponce IsNot Nothing Then
                        ' Includes the voucher's Id as the caller gave it, which may still be
                        ' empty before a first post.
                        LastError = String.Format("Opplasting av bilag {0} til Visma EAccounting feilet." & vbLf & vbLf & "{1}" & vbLf & "Error id {2}" & vbLf & "Error code {3}", v.Id, errorResponce.DeveloperErrorMessage, errorResponce.ErrorId, errorResponce.ErrorCode)
                    Else
                        LastError = String.Format("Opplasting av bilag {0} til Visma EAccounting feilet. ({1})", v.Id, response.StatusCode & " " & response.StatusDescription)
                    End If
                    ' Emails the error together with the serialized voucher. Any failure to send
                    ' is swallowed so that LastError stays the error that gets reported.
                    Try
                        Email.SendEmail(False, CStr(1066), "support@vendor.example", "Support", "support@vendor.example", "", "", "eAccounting feil", LastError & vbCrLf & vbCrLf & request.JsonSerializer.Serialize(v))
                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception
                ' Reached on any exception in the block, including transport errors or an error
                ' body that Newtonsoft cannot parse.
                LastError = String.Format("Opplasting av bilag til Visma EAccounting feilet av ukjent årsak. (" & ex.Message & ")")
            End Try
            Return False
        End Function


        ''' <summary>
        ''' No return type is declared, so under Option Strict Off it returns Object holding True or
        ''' False. Only 201 Created counts as success, and the response body is not used.
        ''' </summary>
        Public Function PostCustomerLedgerItem(v As CustomerLedgerItemApi)
            Try
                Dim request As New RestSharp.RestRequest("customerledgeritems", RestSharp.Method.POST)
                request.JsonSerializer = New NewtonsoftJsonDeserializer
                request.AddJsonBody(v)
                Dim response As RestSharp.IRestResponse(Of CustomerLedgerItemApi) = Client.Execute(Of CustomerLedgerItemApi)(request)
                If response.StatusCode = Net.HttpStatusCode.Created Then
                    Return True
                Else
                    Dim errorResponce = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponce)(response.Content)
                    If (errorResponce IsNot Nothing) Then
                        LastError = String.Format("Opplasting av kundepost {0} til Visma EAccounting feilet. ({1})", v.VoucherId, errorResponce.DeveloperErrorMessage)
                    Else
                        LastError = String.Format("Opplasting av kundepost {0} til Visma EAccounting feilet. ({1})", v.VoucherId, response.StatusCode & " " & response.StatusDescription)
                    End If
                End If
            Catch ex As Exception
                LastError = String.Format("Opplasting av kundepost til Visma EAccounting feilet av ukjent årsak. (" & ex.Message & ")")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' One class serves as both the RestSharp serializer and deserializer, so requests and
        ''' responses both go through Newtonsoft.
        ''' </summary>
        Private Class NewtonsoftJsonDeserializer
            Implements RestSharp.Deserializers.IDeserializer
            Implements RestSharp.Serializers.ISerializer

            Private JsonSerializerSettings As Newtonsoft.Json.JsonSerializerSettings

            Public Sub New()
                JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
                ' Omitting nulls keeps unset nullable fields out of request bodies.
                JsonSerializerSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                ContentType = "application/json"
            End Sub


            ''' <summary>
            ''' Required by both RestSharp interfaces; the methods here never read RootElement,
            ''' Namespace or DateFormat.
            ''' </summary>
            Public Property RootElement As String Implements RestSharp.Deserializers.IDeserializer.RootElement, RestSharp.Serializers.ISerializer.RootElement

            Public Property [Namespace] As String Implements RestSharp.Deserializers.IDeserializer.Namespace, RestSharp.Serializers.ISerializer.Namespace
            Public Property DateFormat As String Implements RestSharp.Deserializers.IDeserializer.DateFormat, RestSharp.Serializers.ISerializer.DateFormat
            Public Property ContentType As String Implements RestSharp.Deserializers.IDeserializer.ContentType, RestSharp.Serializers.ISerializer.ContentType

            Public Function Deserialize(Of T)(response As RestSharp.IRestResponse) As T Implements RestSharp.Deserializers.IDeserializer.Deserialize
                ' Parses the whole response body into T and ignores RootElement.
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            Public Function Serialize(obj As Object) As String Implements RestSharp.Serializers.ISerializer.Serialize
                Return Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function

        End Class

        ''' <summary>
        ''' Adds a bearer token header to outgoing requests.
        ''' </summary>
        Private Class Authenticator
            Implements RestSharp.Authenticators.IAuthenticator

            Private mBearer As String

            Public Sub New(bearer As String)
                mBearer = bearer
            End Sub

            Public Sub Authenticate(client As RestSharp.IRestClient, request As RestSharp.IRestRequest) Implements RestSharp.Authenticators.IAuthenticator.Authenticate
                ' Adds the header only on the first attempt, so running the same request again
                ' does not add a second Authorization header.
                If request.Attempts = 0 Then
                    request.AddHeader("Authorization", "Bearer " + mBearer)
                End If
            End Sub
        End Class

        Partial Public Class ErrorResponce
            ''' <summary>
            ''' Filled from an error body by Newtonsoft. Fields missing from the body stay Nothing
            ''' and format as empty text in LastError.
            ''' </summary>
            Public ErrorCode? As Integer
            Public DeveloperErrorMessage As String
            Public ErrorId As String
        End Class

        ''' <summary>
        ''' Shape of list responses: Meta describes the page, and Data holds the items of that page.
        ''' </summary>
        Public Class PaginatedResponse(Of T)

            Public Meta As PaginationMetadata
            Public Data() As T
        End Class

        Public Class PaginationMetadata
            Public CurrentPage? As Integer
            Public PageSize? As Integer
            Public TotalNumberOfPages? As Integer
            Public TotalNumberOfResults? As Integer
            Public ServerTimeUtc As String
        End Class

        ''' <summary>
        ''' Code is matched by GetVatCode, and Id is the value that voucher rows carry in VatCodeId.
        ''' </summary>
        Public Class VatCode
            Public Id As String
            Public Code As String
            Public Description As String
            Public VatRate As Decimal?
            Public RelatedAccounts As RelatedAccounts
        End Class

        Public Class RelatedAccounts
            Public AccountNumber1 As Integer?
            Public AccountNumber2 As Integer?
            Public AccountNumber3 As Integer?
        End Class

        Partial Public Class TermsOfPaymentApi
            Public Id As String
            Public Name As String
            Public NameEnglish As String
            Public NumberOfDays? As Integer
            Public TermsOfPaymentTypeId? As Integer
            Public TermsOfPaymentTypeText As String
            Public AvailableForSales? As Boolean
            Public AvailableForPurchase? As Boolean
        End Class

        Partial Public Class ProjectApi
            Public Id As String
            Public Number As Integer
        End Class

        Partial Public Class CostCenterApi
            Public Number As Integer
            Public CostCenterId As String
            Public Items() As CostCenterItemApi
        End Class

        Partial Public Class CostCenterItemApi
            Public Id As String
            Public ShortName As String
        End Class

        Partial Public Class CustomerApi
            Public Id As String
            Public CustomerNumber As String
            Public CorporateIdentityNumber As String
            Public ContactPersonEmail As String
            Public ContactPersonMobile As String
            Public ContactPersonName As String
            Public ContactPersonPhone As String
            Public CurrencyCode As String
            Public GLN As String
            Public EmailAddress As String
            Public InvoiceAddress1 As String
            Public InvoiceAddress2 As String
            Public InvoiceCity As String
            Public InvoiceCountryCode As String
            Public InvoicePostalCode As String
            Public DeliveryCustomerName As String
            Public DeliveryAddress1 As String
            Public DeliveryAddress2 As String
            Public DeliveryCity As String
            Public DeliveryCountryCode As String
            Public DeliveryPostalCode As String
            Public DeliveryMethodId As String
            Public DeliveryTermId As String
            Public Name As String
            Public Note As String
            Public ReverseChargeOnConstructionServices? As Boolean
            Public WebshopCustomerNumber? As Integer
            Public MobilePhone As String
            Public Telephone As String
            Public TermsOfPaymentId As String
            Public TermsOfPayment As TermsOfPaymentApi
            Public VatNumber As String
            Public WwwAddress As String
            Public LastInvoiceDate As String
            Public IsPrivatePerson As Boolean
            Public DiscountPercentage As Decimal?
            Public ChangedUtc As String
            Public IsActive As Boolean
            Public ForceBookkeepVat? As Boolean
            Public EdiGlnNumber As String
            Public SalesDocumentLanguage As String
            Public OrgNr As String
            Public ElectronicAddress As String
            Public ElectronicReference As String
            Public EdiServiceDelivererId As String
            Public AutoInvoiceActivationEmailSentDate As String
            Public AutoInvoiceRegistrationRequestSentDate As String
            Public EmailAddresses() As String
        End Class

        Partial Public Class VoucherApi
            Public Id As String
            Public VoucherDate As String
            Public VoucherText As String
            Public Rows() As VoucherRowApi
            Public NumberAndNumberSeries As String
        End Class

        Partial Public Class VoucherRowApi
            Public AccountNumber As Integer
            ''' <summary>
            ''' Both amounts are nullable, so a row can set only the side it uses and the other is
            ''' omitted when serialized.
            ''' </summary>
            Public DebitAmount As Decimal?
            Public CreditAmount As Decimal?
            Public TransactionText As String
            Public CostCenterItemId1 As String
            Public CostCenterItemId2 As String
            Public CostCenterItemId3 As String
            Public VatCodeId As String
            Public ProjectId As String
        End Class


        Public Class CustomerLedgerItemApi
            Public CurrencyCode As String
            Public CurrencyRate As Decimal?
            Public CurrencyRateUnit? As Integer
            Public CustomerId As String
            Public DueDate As String
            Public InvoiceDate As String
            Public InvoiceNumber As Integer
            Public IsCreditInvoice As Boolean
            Public PaymentReferenceNumber As String
            Public RemainingAmountInvoiceCurrency As Decimal
            Public RoundingsAmountInvoiceCurrency As Decimal
            Public TotalAmountInvoiceCurrency As Decimal
            Public VATAmountInvoiceCurrency As Decimal
            Public VoucherId As String
            Public ModifiedUtc As String
        End Class

        Partial Public Class FiscalYear
            Public Id As String
            Public StartDate As String
            Public EndDate As String

            ''' <summary>
            ''' Parsed dates, cached after the first call. Date.MinValue marks a string that failed
            ''' to parse, so parsing is not retried.
            ''' </summary>
            Private mStartDate? As Date
            Private mEndDate? As Date

            ''' <summary>
            ''' Returns Nothing when StartDate cannot be parsed, or parses to Date.MinValue.
            ''' </summary>
            Public Function GetStartDate() As Date?
                If mStartDate Is Nothing Then
                    Dim d As Date
                    If Date.TryParse(StartDate, d) Then
                        mStartDate = d
                    Else
                        mStartDate = Date.MinValue
                    End If
                End If
                If mStartDate = Date.MinValue Then
                    Return Nothing
                Else
                    Return mStartDate
                End If
            End Function

            Public Function GetEndDate() As Date?
                If mEndDate Is Nothing Then
                    Dim d As Date
                    If Date.TryParse(EndDate, d) Then
                        ' Moves the end to the last second of the end day: a parsed midnight
                        ' becomes 23:59:59 of that same day, so comparisons include the whole day.
                        mEndDate = d.AddDays(1).AddSeconds(-1)
                    Else
                        mEndDate = Date.MinValue
                    End If
                End If
                If mEndDate = Date.MinValue Then
                    Return Nothing
                Else
                    Return mEndDate
                End If
            End Function


        End Class

        Partial Public Class Account
            Public Name As String
            Public Number As Integer
        End Class

    End Class

    Partial Public Class Tripletex

        ''' <summary>
        ''' Built on first use of Client, and used directly by Connect once Client has created it.
        ''' </summary>
        Private mClient As RestSharp.RestClient
        Public LastErrorMessage As String

        Private Shared mConsumerName As String = "<TRIPLETEX_CONSUMER_NAME>"
        Private Shared mConsumerToken As String = "<TRIPLETEX_CONSUMER_TOKEN>"
        Private Shared mCredentials As String = System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(mConsumerName & ":" & mConsumerToken))
        Private Shared mApiBaseUrl As String = "https://tripletex.no/v2/"
        ''' <summary>
        ''' One shared instance, used both as the JSON response handler and as the request
        ''' serializer.
        ''' </summary>
        Private Shared mNewtonsoftJsonDeserializer As NewtonsoftJsonDeserializer = New NewtonsoftJsonDeserializer()

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Creates the client once, pointed at the API base URL. It registers the Newtonsoft
        ''' deserializer for plain JSON and for any "+json" media type, so typed Execute calls parse
        ''' with it.
        ''' </summary>
        Private ReadOnly Property Client() As RestSharp.RestClient
            Get
                If mClient Is Nothing Then
                    mClient = New RestSharp.RestClient(mApiBaseUrl)
                    mClient.AddHandler("application/json", mNewtonsoftJsonDeserializer)
                    mClient.AddHandler("*+json", mNewtonsoftJsonDeserializer)
                End If
                Return mClient
            End Get
        End Property

        ''' <summary>
        ''' Turns a failed response into LastErrorMessage. It is cleared first so text from an
        ''' earlier failure cannot carry over. The error body gives the message, one line per
        ''' validation entry as "field: message", and the request id. If none of that yields text,
        ''' it falls back to the HTTP status plus the transport error or the body.
        ''' </summary>
        Private Sub GenerateLastErrorMessage(response As RestSharp.IRestResponse)
            Me.LastErrorMessage = String.Empty
            Dim error_ As ErrorResponce = Nothing
            Try
                ' Parse failures are ignored, because a non-JSON body is handled by the fallback
                ' below.
                error_ = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponce)(response.Content)
            Catch ex As Exception

            End Try
            If error_ IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(error_.message) Then
                    Me.LastErrorMessage = error_.message & vbCrLf
                End If
                If error_.validationMessages IsNot Nothing Then
                    For Each vm In error_.validationMessages
                        Dim t = String.Empty
                        If Not String.IsNullOrWhiteSpace(vm.field) Then
                            t = vm.field & ": "
                        End If
                        If Not String.IsNullOrWhiteSpace(vm.message) Then
                            t = t & vm.message
                        End If
                        ' An entry with neither a field nor a message adds no line.
                        If Not String.IsNullOrWhiteSpace(t) Then
                            Me.LastErrorMessage &= t & vbCrLf
                        End If
                    Next
                End If
                If Not String.IsNullOrWhiteSpace(error_.requestId) Then
                    Me.LastErrorMessage &= "(Request id: " & error_.requestId & ")"
                End If
            End If
            If String.IsNullOrWhiteSpace(Me.LastErrorMessage) Then
                Me.LastErrorMessage = "Status: " & response.StatusCode & " " & response.StatusDescription
                If String.IsNullOrWhiteSpace(response.ErrorMessage) Then
                    If String.IsNullOrWhiteSpace(response.Content) Then
                        Me.LastErrorMessage &= vbCrLf & "Retur fra Tripletex var helt tom"
                    Else
                        ' Long bodies are cut to 50 characters: for a 120-character body only the
                        ' first 50 are shown, under "Start på innhold".
                        If response.Content.Length > 50 Then
                            Me.LastErrorMessage &= vbCrLf & "Start på innhold: " & response.Content.Substring(0, 50)
                        Else
                            Me.LastErrorMessage &= vbCrLf & "Innhold: " & response.Content
                        End If
                    End If
                Else
                    Me.LastErrorMessage &= vbCrLf & "Error: " & response.ErrorMessage
                End If
            End If
        End Sub

        Private mUsername As String
        ''' <summary>
        ''' Holds the session token stored by Connect; empty until Connect succeeds.
        ''' </summary>
        Friend ReadOnly Property Username() As String
            Get
                Return mUsername
            End Get
        End Property

        ''' <summary>
        ''' Creates a session token from the consumer and employee tokens. On success the token
        ''' becomes the basic-auth password for every later request, and the method returns True. A
        ''' 2xx response without a token returns False with its own message; other statuses go
        ''' through GenerateLastErrorMessage.
        ''' </summary>
        Public Function Connect(employeeToken As String) As Boolean
            Dim request As New RestSharp.RestRequest("token/session/:create")
            request.Method = RestSharp.Method.PUT
            request.AddQueryParameter("consumerToken", mConsumerToken)
            request.AddQueryParameter("employeeToken", employeeToken)
            ' The session expires at midnight tomorrow, sent in the sortable "s" format
            ' (yyyy-MM-ddTHH:mm:ss).
            request.AddQueryParameter("expirationDate", Today.AddDays(1).ToString("s"))
            Dim response = Client.Execute(Of ResponseSessionToken)(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If response.Data Is Nothing OrElse response.Data.value Is Nothing OrElse String.IsNullOrWhiteSpace(response.Data.value.token) Then
                    LastErrorMessage = "Login funksjonen returnerte ikke en token"
                    Return False
                Else
                    ' Uses mClient directly, which is safe only because the Client call above has
                    ' already created it. The user name is passed as "0" and the session token as
                    ' the password.
                    mClient.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator("0", response.Data.value.token)
                    mUsername = response.Data.value.token
                    Return True
                End If
            Else
                GenerateLastErrorMessage(response)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Nothing means the chart of accounts has not been loaded yet; GetAccountId uses that to
        ''' load it on first use.
        ''' </summary>
        Private AccountCache As Dictionary(Of Integer, Long)
        Private CustomerCache As Dictionary(Of Integer, Long) = New Dictionary(Of Integer, Long)
        Private CountryCache As Dictionary(Of String, Long) = New Dictionary(Of String, Long)
        Private DepartmentCache As Dictionary(Of Integer, Long) = New Dictionary(Of Integer, Long)
        Private ProjectCache As Dictionary(Of Integer, Long) = New Dictionary(Of Integer, Long)
        Private VatCache As Dictionary(Of String, Long) = New Dictionary(Of String, Long)
        Private ProductCache As Dictionary(Of String, Product) = New Dictionary(Of String, Product)
        Private ContactCache As Dictionary(Of Integer, Dictionary(Of String, Contact)) = New Dictionary(Of Integer, Dictionary(Of String, Contact))

        ''' <summary>
        ''' Looks up the remote id for an account number, loading the cache on the first call. An
        ''' unknown number throws a WarningException naming the account, rather than returning a
        ''' default.
        ''' </summary>
        Public Function GetAccountId(accountNo As Integer) As Integer
            If AccountCache Is Nothing Then
                RefreshAccountCache()
            End If
            Dim accountId As Long
            If Not AccountCache.TryGetValue(accountNo, accountId) Then
                Throw New WarningException(String.Format("Mangler konto {0} i Tripletex", accountNo))
            End If
            Return accountId
        End Function

        ''' <summary>
        ''' Replaces the whole account cache with the account list, requesting only the id and
        ''' number fields. A 2xx response with no parsed body leaves the previous cache as it was,
        ''' while a non-2xx response throws a WarningException that carries LastErrorMessage.
        ''' </summary>
        Public Sub RefreshAccountCache()
            Dim request As New RestSharp.RestRequest("ledger/account")
            request.Method = RestSharp.Method.GET
            request.AddQueryParameter("fields", "id,number")
            Dim response As RestSharp.IRestResponse(Of PaginatedResponse(Of Account)) = Client.Execute(Of PaginatedResponse(Of Account))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                If Not response.Data Is Nothing Then
                    AccountCache = New Dictionary(Of Integer, Long)
                    For Each v In response.Data.values
                        ' Accounts that lack a number or an id are skipped.
                        If v.number IsNot Nothing AndAlso v.id IsNot Nothing Then
                            ' Add throws ArgumentException if the response lists the same account
                            ' number twice.
                            AccountCache.Add(v.number, v.id)
                        End If
                    Next
                End If
            Else
                GenerateLastErrorMessage(response)
                Throw New WarningException($"Kunne ikke hente ned kontoplan fra Tripletex ({LastErrorMessage}")
            End If
        End Sub

        ''' <summary>
        ''' Posts a voucher with any extra query parameters the caller supplies, and returns the
        ''' number the service assigned. On a non-2xx status it sets LastErrorMessage and returns
        ''' -1.
        ''' </summary>
        Public Function PostVoucher(value As Voucher, queryParameters As Dictionary(Of String, String)) As Integer

            Dim request As New RestSharp.RestRequest("ledger/voucher")
            request.Method = RestSharp.Method.POST

            ' Serializing with the shared Newtonsoft instance keeps null fields out of the body.
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)
            If queryParameters IsNot Nothing Then
                For Each kvp In queryParameters
                    request.AddQueryParameter(kvp.Key, kvp.Value)
                Next
            End If
            Dim response = Client.Execute(Of ResponseWrapper(Of Voucher))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data?.value.number
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Creates an invoice and returns its remote id, or -1 with LastErrorMessage set when the
        ''' status is not 2xx.
        ''' </summary>
        Public Function PostInvoice(value As Invoice) As Long

            Dim request As New RestSharp.RestRequest("invoice")
            request.Method = RestSharp.Method.POST
            ' The invoice is created without being sent to the customer.
            request.AddQueryParameter("sendToCustomer", "false")

            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)
            Dim response = Client.Execute(Of ResponseWrapper(Of Invoice))(request)
            If response.StatusCode >= 200 AndAlso response.StatusCode <= 299 Then
                Return response.Data?.value.id
            Else
                GenerateLastErrorMessage(response)
                Return -1
            End If
        End Function


    End Class

End Class
