' Two nested client classes wrap REST calls to two accounting services using RestSharp, with
' Newtonsoft.Json handling the bodies. Each call builds a RestRequest and runs it through the
' instance's client. On a non-success status it turns the JSON error body, or else the status code
' and description, into an error string kept on the instance, and the caller checks a Boolean or
' sentinel return before reading that string. The first class loads reference lists such as VAT
' codes into fields that later lookups like GetVatCode scan, so a refresh must succeed first. The
' second class needs Connect to obtain a session token before its ledger calls are authorized, and
' fills its account cache on first use.
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports RestSharp
Imports RestSharp.Authenticators
Imports RestSharp.Deserializers
Imports RestSharp.Serializers
Imports PELLANOR
Imports System.ComponentModel

Partial Public Class ElectronicVouchers

	Partial Public Class VismaEAccounting

		''' <summary>
		''' Issues a single GET and stores only the Data array of that response; Meta is not read,
		''' so no further pages are requested. On failure, the developer message from the error body
		''' is preferred, with "code description" as a fallback.
		''' </summary>
		Public Function RefreshTermsOfPayment() As Boolean
			Dim Request As New RestRequest("termsofpayments", Method.GET)

			Dim Response As IRestResponse(Of PaginatedResponse(Of TermsOfPaymentApi)) = Client.Execute(Of PaginatedResponse(Of TermsOfPaymentApi))(Request)

			If Response.StatusCode = HttpStatusCode.OK Then
				mTermsOfPayments = Response.Data.Data
				Return True
			Else
				Dim er As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)

				If er IsNot Nothing Then
					LastError = er.DeveloperErrorMessage
				Else
					LastError = CInt(Response.StatusCode) & " " & Response.StatusDescription
				End If

				Return False
			End If
		End Function

		''' <summary>
		''' Same pattern as RefreshTermsOfPayment. GetVatCode scans the stored list, so this must
		''' have succeeded before GetVatCode is called.
		''' </summary>
		Public Function RefreshVatCodes() As Boolean
			Dim Request As New RestRequest("vatcodes", Method.GET)

			Dim Response As IRestResponse(Of PaginatedResponse(Of VatCode)) = Client.Execute(Of PaginatedResponse(Of VatCode))(Request)

			If Response.StatusCode = HttpStatusCode.OK Then
				mVatCodes = Response.Data.Data
				Return True
			Else
				Dim er As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)

				If er IsNot Nothing Then
					LastError = er.DeveloperErrorMessage
				Else
					LastError = CInt(Response.StatusCode) & " " & Response.StatusDescription
				End If

				Return False
			End If
		End Function

		''' <summary>
		''' Resolves a code in three steps: a positive ID takes the external code of the cached Vat,
		''' a negative ID takes a fixed code, and zero takes the trimmed free code. It returns
		''' Nothing when zero comes with a blank free code, the matching entry's Id when one is
		''' found, and String.Empty when none matches.
		''' </summary>
		Public Function GetVatCode(VatCode As Integer, freeCode As String) As String
			Dim code As String

			If VatCode > 0 Then
				Dim vatItem As Vat = Cache(Of Vat).GetID(VatCode)

				If String.IsNullOrWhiteSpace(vatItem.ExternalVatCode) = True Then
					code = String.Empty
				Else
					code = vatItem.ExternalVatCode.Trim
				End If
			ElseIf VatCode < 0 Then
				code = "04"
			Else
				If String.IsNullOrWhiteSpace(freeCode) = True Then
					Return Nothing
				End If

				code = freeCode.Trim
			End If

			' An empty code falls back to the first entry whose rate is 0.25. An entry with a null
			' VatRate makes the comparison Nothing, which If treats as False, so that entry is
			' skipped.
			If code = String.Empty Then
				For Each vc As ElectronicVouchers.VismaEAccounting.VatCode In mVatCodes
					If vc.VatRate = 0.25 Then
						Return vc.Id
					End If
				Next
			Else
				For Each vc As ElectronicVouchers.VismaEAccounting.VatCode In mVatCodes
					' Exact, case-sensitive match against the trimmed code. The first match wins,
					' so duplicate codes resolve to the earliest entry in the list.
					If vc.Code = code Then
						Return vc.Id
					End If
				Next
			End If

			Return String.Empty
		End Function

		''' <summary>
		''' ByRef so that on success the caller's voucher is replaced by the server's copy,
		''' including its assigned Id. Every failure returns False with LastError set.
		''' </summary>
		Public Function PostVoucher(ByRef v As VoucherApi) As Boolean
			Try
				Dim Request As New RestRequest("vouchers", Method.POST)

				' The server is asked to calculate VAT itself from the rows' VatCodeId values.
				Request.AddQueryParameter("useAutomaticVatCalculation", "true")
				' Swaps in the Newtonsoft serializer, which leaves out Nothing fields, so unset
				' nullable amounts and IDs are never sent as explicit nulls.
				Request.JsonSerializer = New NewtonsoftJsonDeserializer
				Request.AddJsonBody(v)

				Dim Response As IRestResponse(Of VoucherApi) = Client.Execute(Of VoucherApi)(Request)

				' Only 201 Created counts as success, so any other 2xx status is handled as a
				' failure.
				If Response.StatusCode = HttpStatusCode.Created Then
					v = Response.Data
					Return True
				End If

				Dim er As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)

				If er IsNot Nothing Then
					LastError = String.Format("Opplasting av bilag {0} til Visma EAccounting feilet." & vbNewLine & vbNewLine & "{1}" & vbNewLine & "Error id {2}" & vbNewLine & "Error code {3}", v.Id, er.DeveloperErrorMessage, er.ErrorId, er.ErrorCode)
				Else
					LastError = String.Format("Opplasting av bilag {0} til Visma EAccounting feilet. ({1})", v.Id, CInt(Response.StatusCode) & " " & Response.StatusDescription)
				End If

				' Mails the error together with the serialized voucher. Any failure while sending
				' is swallowed so that the False result and LastError stay as set.
				Try
					Email.SendEmail(False, CStr(1066), "dev@vendor.example", "Dev Support", "dev@vendor.example", "", "", "eAccounting feil", LastError & vbNewLine & vbNewLine & Request.JsonSerializer.Serialize(v))
				Catch ex As Exception

				End Try

				Return False
			Catch ex As Exception
				LastError = String.Format("Opplasting av bilag til Visma EAccounting feilet av ukjent årsak. (" & ex.Message & ")")
				Return False
			End Try
		End Function

		''' <summary>
		''' Returns a boxed Boolean: True only on 201 Created. On any other status or an exception
		''' it returns False, with LastError naming the item's VoucherId where one is available.
		''' </summary>
		Public Function PostCustomerLedgerItem(v As CustomerLedgerItemApi) As Object
			Try
				Dim Request As New RestRequest("customerledgeritems", Method.POST)

				Request.JsonSerializer = New NewtonsoftJsonDeserializer
				Request.AddJsonBody(v)

				Dim Response As IRestResponse(Of CustomerLedgerItemApi) = Client.Execute(Of CustomerLedgerItemApi)(Request)

				If Response.StatusCode = HttpStatusCode.Created Then
					Return True
				End If

				Dim er As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)

				If er IsNot Nothing Then
					LastError = String.Format("Opplasting av kundepost {0} til Visma EAccounting feilet. ({1})", v.VoucherId, er.DeveloperErrorMessage)
				Else
					LastError = String.Format("Opplasting av kundepost {0} til Visma EAccounting feilet. ({1})", v.VoucherId, CInt(Response.StatusCode) & " " & Response.StatusDescription)
				End If

				Return False
			Catch ex As Exception
				LastError = String.Format("Opplasting av kundepost til Visma EAccounting feilet av ukjent årsak. (" & ex.Message & ")")
				Return False
			End Try
		End Function

		''' <summary>
		''' Serves RestSharp as both serializer and deserializer. Outgoing bodies drop null members,
		''' while incoming content is parsed with Newtonsoft defaults. RootElement, Namespace and
		''' DateFormat exist only to satisfy the interfaces and are ignored.
		''' </summary>
		Private Class NewtonsoftJsonDeserializer
			Implements IDeserializer, ISerializer

			Private JsonSerializerSettings As JsonSerializerSettings

			Public Sub New()
				JsonSerializerSettings = New JsonSerializerSettings

				JsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore

				ContentType = "application/json"
			End Sub

			Public Property RootElement As String Implements ISerializer.RootElement, IDeserializer.RootElement
			Public Property [Namespace] As String Implements ISerializer.Namespace, IDeserializer.Namespace
			Public Property DateFormat As String Implements ISerializer.DateFormat, IDeserializer.DateFormat
			Public Property ContentType As String Implements ISerializer.ContentType

			Public Function Deserialize(Of T)(response As IRestResponse) As T Implements IDeserializer.Deserialize
				Return JsonConvert.DeserializeObject(Of T)(response.Content)
			End Function

			Public Function Serialize(obj As Object) As String Implements ISerializer.Serialize
				Return JsonConvert.SerializeObject(obj, JsonSerializerSettings)
			End Function

		End Class

		Private Class Authenticator
			Implements IAuthenticator
			Private mBearer As String

			Public Sub New(bearer As String)
				mBearer = bearer
			End Sub

			''' <summary>
			''' The header is added only while Attempts is zero, so executing the same request
			''' object again does not add a second Authorization header.
			''' </summary>
			Public Sub Authenticate(client As IRestClient, request As IRestRequest) Implements IAuthenticator.Authenticate
				If (request.Attempts = 0) Then
					request.AddHeader("Authorization", "Bearer " & mBearer)
				End If
			End Sub

		End Class

#Region "class"

		''' <summary>
		''' Filled by JsonConvert, which matches JSON property names to these fields
		''' case-insensitively. Fields missing from the body stay Nothing.
		''' </summary>
		Public Class ErrorResponce
			Public ErrorCode As Integer?
			Public DeveloperErrorMessage As String
			Public ErrorId As String
		End Class

		''' <summary>
		''' Generic wrapper for list endpoints. The refresh methods read only Data.
		''' </summary>
		Public Class PaginatedResponse(Of T)
			Public Meta As PaginationMetadata
			Public Data As T()
		End Class

		Public Class PaginationMetadata
			Public CurrentPage As Integer?
			Public PageSize As Integer?
			Public TotalNumberOfPages As Integer?
			Public TotalNumberOfResults As Integer?
			Public ServerTimeUtc As String
		End Class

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

		Public Class TermsOfPaymentApi
			Public Id As String
			Public Name As String
			Public NameEnglish As String
			Public NumberOfDays As Integer?
			Public TermsOfPaymentTypeId As Integer?
			Public TermsOfPaymentTypeText As String
			Public AvailableForSales As Boolean?
			Public AvailableForPurchase As Boolean?
		End Class

		Public Class ProjectApi
			Public Id As String
			Public Number As Integer
		End Class

		Public Class CostCenterApi
			Public Number As Integer
			Public CostCenterId As String
			Public Items As CostCenterItemApi()
		End Class

		Public Class CostCenterItemApi
			Public Id As String
			Public ShortName As String
		End Class

		Public Class CustomerApi
			Public Id As String
			Public CustomerNumber As String
			Public CorporateIdentityNumber As String
			Public ContactPersonEmail As String 'Epostadressen til kontaktpersonen
			Public ContactPersonMobile As String 'Eller IC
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
			Public ReverseChargeOnConstructionServices As Boolean?
			Public WebshopCustomerNumber As Integer?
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
			Public ForceBookkeepVat As Boolean?
			Public EdiGlnNumber As String
			Public SalesDocumentLanguage As String
			Public OrgNr As String
			Public ElectronicAddress As String
			Public ElectronicReference As String
			Public EdiServiceDelivererId As String
			Public AutoInvoiceActivationEmailSentDate As String
			Public AutoInvoiceRegistrationRequestSentDate As String
			Public EmailAddresses As String()
		End Class

		Public Class VoucherApi
			Public Id As String
			Public VoucherDate As String
			Public VoucherText As String
			Public Rows As VoucherRowApi()
			Public NumberAndNumberSeries As String
		End Class

		Public Class VoucherRowApi
			Public AccountNumber As Integer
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
			Public CurrencyRateUnit As Integer?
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

		Public Class FiscalYear
			Public Id As String
			Public StartDate As String
			Public EndDate As String

			Private mStartDate As Date?
			Private mEndDate As Date?

			''' <summary>
			''' Parses StartDate once and caches the result. A failed parse is stored as
			''' Date.MinValue, so later calls neither reparse nor try again, and both cases report
			''' Nothing.
			''' </summary>
			Public Function GetStartDate() As Date?
				If mStartDate Is Nothing = True Then
					Dim d As Date

					If Date.TryParse(StartDate, d) = True Then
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
				If mEndDate Is Nothing = True Then
					Dim d As Date

					If Date.TryParse(EndDate, d) = True Then
						' Moves the end to the last second of the day, so an EndDate of day D
						' becomes D at 23:59:59 and a time on D still falls inside the year.
						' Parsing follows the current culture.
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

		Public Class Account
			Public Name As String
			Public Number As Integer
		End Class

#End Region

	End Class

	Partial Public Class Tripletex

		Private Shared mConsumerName As String = "<consumer-name>" 'Brukes til henvendelser til Tripletex og ved tilkobling til det enkelte firma.

		Private Shared mConsumerToken As String = "<consumer-token>" 'Api nøkkel til Kassen. Brukes til henvendelser til Tripletex og ved tilkobling til det enkelte firma. Denne nøkkelen skal ikke deles med en kunde.

		''' <summary>
		''' Base64 of ASCII "name:token", the form used for HTTP Basic credentials. It is computed
		''' once per process from the two shared values above.
		''' </summary>
		Private Shared mCredentials As String = Convert.ToBase64String(Encoding.ASCII.GetBytes(mConsumerName & ":" & mConsumerToken))

		Private Shared mApiBaseUrl As String = My.Settings.TripletexApiUrl
		Private mClient As RestClient
		Public LastErrorMessage As String
		Private mUsername As String
		Private AccountCache As Dictionary(Of Integer, Long)

		''' <summary>
		''' One shared instance serves every client and request; it keeps no per-request state apart
		''' from its settings.
		''' </summary>
		Private Shared mNewtonsoftJsonDeserializer As New NewtonsoftJsonDeserializer

		'Cache av ID-er, så vi slipper gjentatte spørringer mot Tripletex
		Private CustomerCache As New Dictionary(Of Integer, Long)
		Private DepartmentCache As New Dictionary(Of Integer, Long)
		Private ProjectCache As New Dictionary(Of Integer, Long)
		Private VatCache As New Dictionary(Of String, Long)
		Private ProductCache As New Dictionary(Of String, Tripletex.Product)
		Private ContactCache As New Dictionary(Of Integer, Dictionary(Of String, Tripletex.Contact))

		''' <summary>
		''' Creates the client lazily on first use and registers the Newtonsoft deserializer for
		''' plain and "+json" content types, so responses of either type are parsed the same way.
		''' </summary>
		Private ReadOnly Property Client As RestClient
			Get
				If mClient Is Nothing Then
					mClient = New RestClient(mApiBaseUrl)

					mClient.AddHandler("application/json", mNewtonsoftJsonDeserializer)
					mClient.AddHandler("*+json", mNewtonsoftJsonDeserializer)
				End If

				Return mClient
			End Get
		End Property

		''' <summary>
		''' Rebuilds LastErrorMessage from scratch. Parse errors are swallowed, and each validation
		''' entry becomes "field: message" on its own line.
		''' </summary>
		Private Sub GenerateLastErrorMessage(response As IRestResponse)
			'Eksempel
			' Feil i forespørsel 
			' Ugyldig verdi for feltet: logo Logoen kan være op til 2 MB.
			'Request-Id: e60b2846-4678-4d6f-80d9-772a05932df2 
			LastErrorMessage = String.Empty
			Dim er As ErrorResponce = Nothing

			Try
				er = JsonConvert.DeserializeObject(Of ErrorResponce)(response.Content)
			Catch ex As Exception

			End Try

			If er IsNot Nothing = True Then
				If String.IsNullOrWhiteSpace(er.message) = False Then
					LastErrorMessage = er.message & vbNewLine
				End If

				If er.validationMessages Is Nothing = False Then
					For Each vm As validationMessage In er.validationMessages
						Dim s As String = String.Empty
						If String.IsNullOrWhiteSpace(vm.field) = False Then
							s = vm.field & ": "
						End If

						If String.IsNullOrWhiteSpace(vm.message) = False Then
							s &= vm.message
						End If

						If String.IsNullOrWhiteSpace(s) = False Then
							LastErrorMessage &= s & vbNewLine
						End If
					Next
				End If

				If String.IsNullOrWhiteSpace(er.requestId) = False Then
					LastErrorMessage &= "(Request id: " & er.requestId & ")"
				End If
			End If

			' Used when the body gave nothing usable. A transport error message takes priority,
			' then the content itself: for example, 120 characters of HTML are cut to their first
			' 50.
			If String.IsNullOrWhiteSpace(LastErrorMessage) = True Then
				LastErrorMessage = "Status: " & response.StatusCode & " " & response.StatusDescription
				If String.IsNullOrWhiteSpace(response.ErrorMessage) = True Then
					If String.IsNullOrWhiteSpace(response.Content) = True Then
						LastErrorMessage &= vbNewLine & "Retur fra Tripletex var helt tom"
					Else
						If response.Content.Length > 50 Then
							LastErrorMessage &= vbNewLine & "Start på innhold: " & response.Content.Substring(0, 50)
						Else
							LastErrorMessage &= vbNewLine & "Innhold: " & response.Content
						End If
					End If
				Else
					LastErrorMessage &= vbNewLine & "Error: " & response.ErrorMessage
				End If
			End If
		End Sub

		Friend ReadOnly Property Username As String
			Get
				Return mUsername
			End Get
		End Property

		''' <summary>
		''' Creates a session that expires at the coming midnight, because Today has a zero time and
		''' "s" yields a sortable timestamp. This must succeed before other calls carry credentials.
		''' </summary>
		Public Function Connect(employeeToken As String) As Boolean
			Dim Request As New RestRequest("token/session/:create", Method.PUT)

			Request.AddQueryParameter("consumerToken", mConsumerToken)
			Request.AddQueryParameter("employeeToken", employeeToken)
			Request.AddQueryParameter("expirationDate", Today.AddDays(1).ToString("s")) 'Setter utløpstid til 1 dag.

			Dim Response As IRestResponse(Of ResponseSessionToken) = Client.Execute(Of ResponseSessionToken)(Request)

			' The status enum is compared as an integer, so any 2xx counts as success.
			If Response.StatusCode >= 200 AndAlso Response.StatusCode <= 299 Then
				If Response.Data Is Nothing = True OrElse Response.Data.value Is Nothing = True OrElse String.IsNullOrWhiteSpace(Response.Data.value.token) = True Then
					LastErrorMessage = "Login funksjonen returnerte ikke en token"

					Return False
				Else
					' mClient is already set here because the Client getter ran on the Execute
					' line above. Later requests send Basic auth with user "0" and the session
					' token as password.
					mClient.Authenticator = New HttpBasicAuthenticator("0", Response.Data.value.token)
					mUsername = Response.Data.value.token
					Return True
				End If
			Else
				GenerateLastErrorMessage(Response)
				Return False
			End If
		End Function

		''' <summary>
		''' Loads the account cache on the first call. Any account number not in the chart throws a
		''' WarningException rather than returning a sentinel.
		''' </summary>
		Public Function GetAccountId(accountNo As Integer) As Integer
			If AccountCache Is Nothing = True Then RefreshAccountCache()

			Dim id As Long

			If AccountCache.TryGetValue(accountNo, id) = False Then
				Throw New WarningException(String.Format("Mangler konto {0} i Tripletex", accountNo))
			Else
				Return CInt(id)
			End If
		End Function

		''' <summary>
		''' Requests only id and number to keep the response small. A successful response replaces
		''' the whole cache, skipping entries that lack either value. A repeated account number
		''' makes Dictionary.Add throw, and a non-2xx status throws with the built error text.
		''' </summary>
		Public Sub RefreshAccountCache()
			Dim Request As New RestRequest("ledger/account", Method.GET)

			Request.AddQueryParameter("fields", "id,number")

			Dim Response As IRestResponse(Of PaginatedResponse(Of Account)) = Client.Execute(Of PaginatedResponse(Of Account))(Request)

			If Response.StatusCode >= 200 AndAlso Response.StatusCode <= 299 Then
				If Response.Data Is Nothing = False Then
					AccountCache = New Dictionary(Of Integer, Long)

					For Each a As Account In Response.Data.values
						If a.number Is Nothing = False AndAlso a.id Is Nothing = False Then
							AccountCache.Add(a.number, a.id)
						End If
					Next

				End If
			Else
				GenerateLastErrorMessage(Response)

				Throw New WarningException(String.Format("Kunne ikke hente ned kontoplan fra Tripletex ({0})", LastErrorMessage))
			End If
		End Sub

		''' <summary>
		''' Each query parameter is added unchanged. Returns the created voucher's number on 2xx, or
		''' -1 with LastErrorMessage set on failure. A 2xx with no parsed body yields Nothing, which
		''' the Integer return turns into 0.
		''' </summary>
		Public Function PostVoucher(value As Voucher, queryParameters As Dictionary(Of String, String)) As Integer
			Dim Request As New RestRequest("ledger/voucher", Method.POST)

			Request.JsonSerializer = mNewtonsoftJsonDeserializer
			Request.AddJsonBody(value)

			If queryParameters Is Nothing = False Then
				For Each kv As KeyValuePair(Of String, String) In queryParameters
					Request.AddQueryParameter(kv.Key, kv.Value)
				Next
			End If

			Dim Response As IRestResponse(Of ResponseWrapper(Of DRANEVEX.ElectronicVouchers.Tripletex.Voucher)) = Client.Execute(Of ResponseWrapper(Of DRANEVEX.ElectronicVouchers.Tripletex.Voucher))(Request)

			If Response.StatusCode >= 200 AndAlso Response.StatusCode <= 299 Then
				Return Response.Data?.value.number
			Else
				GenerateLastErrorMessage(Response)
				Return -1
			End If
		End Function

	End Class
End Class
