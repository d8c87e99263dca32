' Wraps the online accounting service's REST API: OAuth authorization links and token exchange,
' then lookups and customer create-or-update calls. Shared fields hold the client credentials and
' endpoint URLs, which RefreshConnectionInfo can replace from a licence web service. Connect calls
' it, trades a refresh token for a bearer token and returns the new refresh token. Instance calls
' go through Client, which takes mBearer when it is first built, so Connect must succeed before
' the first lookup. Accounts, fiscal years, terms of payment, customer ids, project ids and
' cost-centre items are cached per instance; failures set LastError or throw WarningException.
Imports System.IO
Imports System.Net
Imports System.Text
Imports DRANEVEX.ElectronicVouchers.VismaEAccounting
Imports RestSharp
Imports RestSharp.Deserializers
Imports RestSharp.Serializers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.ComponentModel

Partial Public Class ElectronicVouchers
    Partial Public Class VismaEAccounting

        ''' <summary>
        ''' These defaults stay until RefreshConnectionInfo replaces them. mAltalioRedirectUri is never
        ''' replaced and is used only by the e-mail overload of GetAuthorizationLink.
        ''' </summary>
        Private Shared mClientId As String = "<CLIENT_ID>"
        Private Shared mClientSecret As String = "<CLIENT_SECRET>"
        Private Shared mRedirectUri As String = "https://localhost:44300/callback"
        Private Shared mAltalioRedirectUri As String = "https://portal.example/eAccounting.aspx"
        Private Shared mTokenUri As String = "https://identity.vismaonline.com/connect/token"
        ''' <summary>
        ''' Format placeholders are {0} for the client id, {1} for the URL-encoded redirect URI and
        ''' {2} for the URL-encoded state.
        ''' </summary>
        Private Shared mAuthPath As String = "https://identity.vismaonline.com/connect/authorize?client_id={0}&redirect_uri={1}&scope=ea:api+offline_access+ea:accounting+ea:sales&state={2}&response_type=code&acr_values=service:<SERVICE_ID>+forceselectcompany:true"
        Private Shared mApiBaseUrl As String = "https://eaccountingapi.vismaonline.com/v2"


        ''' <summary>
        ''' Client id and secret joined by a colon and Base64-encoded for HTTP Basic authentication
        ''' at the token endpoint. It is recomputed on each read, so refreshed credentials take
        ''' effect.
        ''' </summary>
        Private Shared ReadOnly Property mCredentials As String
            Get
                Return Convert.ToBase64String(Encoding.ASCII.GetBytes(mClientId + ":" + mClientSecret))
            End Get
        End Property

        Private mClient As RestClient
        ''' <summary>
        ''' Maps a customer number to the service's customer id. GetCustomerId fills it on lookups
        ''' and UpdateCustomer fills it on successful creates.
        ''' </summary>
        Private mCustomers As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' These arrays stay Nothing until the matching Refresh method succeeds. Callers test for
        ''' Nothing to trigger the first fetch.
        ''' </summary>
        Private mFiscalYears() As FiscalYear
        Private mAccounts() As Account
        Private mTermsOfPayments() As TermsOfPaymentApi
        Private mVatCodes() As VatCode
        Private mBearer As String

        Friend ReadOnly Property Bearer As String
            Get
                Return mBearer
            End Get
        End Property

        ''' <summary>
        ''' Built once, on first use, from the bearer token current at that moment. A later Connect
        ''' changes mBearer but not this client's authenticator. JSON replies, including "+json"
        ''' media types, go through the Newtonsoft-based handler.
        ''' </summary>
        Private ReadOnly Property Client As RestClient
            Get
                If mClient Is Nothing Then
                    mClient = New RestClient(mApiBaseUrl)
                    mClient.Authenticator = New Authenticator(mBearer)
                    mClient.AddHandler("application/json", New NewtonsoftJsonDeserializer)
                    mClient.AddHandler("*+json", New NewtonsoftJsonDeserializer)
                End If
                Return mClient
            End Get
        End Property

        ''' <summary>
        ''' Fetches credentials and endpoint URLs from the licence web service and overwrites the
        ''' shared fields. Any exception from that call returns False and keeps the previous values.
        ''' </summary>
        Public Shared Function RefreshConnectionInfo() As Boolean
            Dim ls As New no.galderel.galderellicence.GaldeRelLicence
            Dim si As no.galderel.galderellicence.AccountingServerInfo
            Try
                si = ls.GetAccoutingServerInfo("<LICENCE_SERVICE_KEY>")
            Catch ex As Exception
                Return False
            End Try

            mClientId = si.eAccountingClient
            mClientSecret = si.eAccountingSecret
            mRedirectUri = si.eAccountingRedirectUri
            mApiBaseUrl = si.eAccountingApiBaseUrl
            mAuthPath = si.eAccountingAuthPath
            mTokenUri = si.eAccountingTokenUri
            Return True
        End Function

        ''' <summary>
        ''' Builds the authorization URL that points at the external redirect page. The state is the
        ''' return e-mail, a random number from four bytes and the licence number, tab-separated and
        ''' then encrypted. Masking with Integer.MaxValue clears the sign bit, so -1 becomes
        ''' 2147483647 and the number is never negative.
        ''' </summary>
        Public Shared Function GetAuthorizationLink(ReturnEmail As String) As String
            Dim State As String
            Dim Nonce(3) As Byte
            Using Rng As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create()
                Rng.GetBytes(Nonce)
            End Using
            State = PELLANOR.Encrypting.Encrypt(ReturnEmail & vbTab & (BitConverter.ToInt32(Nonce, 0) And Integer.MaxValue) & vbTab & Setup.SharedLicenceNo, "<ENCRYPTION_KEY>")

            Return String.Format(mAuthPath, mClientId, HttpUtility.UrlEncode(mAltalioRedirectUri), HttpUtility.UrlEncode(State))
        End Function
        ''' <summary>
        ''' Overload for the local callback URI, with a fresh GUID as the state value.
        ''' </summary>
        Public Shared Function GetAuthorizationLink() As Uri
            Return New Uri(String.Format(mAuthPath, mClientId, HttpUtility.UrlEncode(mRedirectUri), HttpUtility.UrlEncode(Guid.NewGuid().ToString)))
        End Function

        ''' <summary>
        ''' Exchanges an authorization code for tokens using Basic client credentials and a
        ''' form-encoded body, and returns only the refresh token. It sends mRedirectUri, the URI
        ''' used by the parameterless GetAuthorizationLink. A reply without a refresh token, or any
        ''' exception, returns the marker "* Error *".
        ''' </summary>
        Public Shared Function GetAuthorizationToken(code As String) As String
            Using Client As New WebClient
                Try
                    Client.Headers(HttpRequestHeader.Authorization) = "Basic " + mCredentials
                    Client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                    Dim data As New Specialized.NameValueCollection()
                    data.Add("grant_type", "authorization_code")
                    data.Add("redirect_uri", mRedirectUri)
                    data.Add("code", code)

                    Dim AccessTokenResponce = Encoding.Default.GetString(Client.UploadValues(mTokenUri, data))
                    Client.Headers.Clear()

                    Dim AT As JObject = JsonConvert.DeserializeObject(AccessTokenResponce)

                    Dim Value As JToken
                    If AT.TryGetValue("refresh_token", Value) Then
                        Return Value.ToString
                    End If
                    Return "* Error *"
                Catch ex As Exception
                    Return "* Error *"
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Message from the most recent failure of an instance method. Successful calls never clear
        ''' it.
        ''' </summary>
        Public LastError As String

        ''' <summary>
        ''' Refreshes connection info first; its result is ignored, so the current values stay if it
        ''' fails. Then it trades the refresh token for an access token. On success mBearer is set
        ''' and the new refresh token is returned, or an empty string if none came back. On failure
        ''' it returns Nothing with LastError set. Exceptions other than WebException, such as an
        ''' unparsable body, propagate.
        ''' </summary>
        Public Function Connect(RefreshToken As String) As String
            RefreshConnectionInfo()

            Dim Client As New WebClient
            Client.Headers(HttpRequestHeader.Authorization) = "Basic " + mCredentials
            Client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Dim data As New Specialized.NameValueCollection()
            data.Add("grant_type", "refresh_token")
            data.Add("redirect_uri", mRedirectUri)
            data.Add("refresh_token", RefreshToken)

            Dim AccessTokenResponce As String
            Try
                AccessTokenResponce = Encoding.Default.GetString(Client.UploadValues(mTokenUri, data))
            Catch ex As WebException
                ' Reset first, so a failure with no readable response leaves an empty message
                ' instead of an older one.
                LastError = String.Empty
                If ex.Response IsNot Nothing Then
                    Using Stream = ex.Response.GetResponseStream
                        If Stream IsNot Nothing Then
                            Using Reader = New StreamReader(Stream)
                                LastError = Reader.ReadToEnd
                            End Using
                        End If
                    End Using
                End If
                Return Nothing
            End Try

            Dim AT As JObject = JsonConvert.DeserializeObject(AccessTokenResponce)

            Dim Value As JToken
            If AT.TryGetValue("access_token", Value) Then
                mBearer = Value.ToString
                If AT.TryGetValue("refresh_token", Value) Then
                    Return Value.ToString
                Else
                    Return String.Empty
                End If
            Else
                ' Stores a Norwegian message saying that no access token was received.
                LastError = "Ingen access_token mottatt"
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Creates or updates the customer in the service and returns True on success, or False
        ''' with LastError set. A failure while first loading terms of payment is thrown instead.
        ''' Optional text fields are sent only when non-empty. Currency defaults to NOK and country
        ''' to NO when the local record's id is not above zero. A customer without a company number
        ''' is marked as a private person.
        ''' </summary>
        Public Function UpdateCustomer(ByVal c As Customer)
            If mTermsOfPayments Is Nothing Then
                If Not RefreshTermsOfPayment() Then Throw New Exception(LastError)
            End If

            Try

                Dim Customer As New CustomerApi
                Customer.IsActive = True
                Customer.Name = c.Name
                Customer.CustomerNumber = c.CustomerNo
                If Not String.IsNullOrEmpty(c.Email2) Then
                    Customer.ContactPersonEmail = c.Email2
                End If
                If Not String.IsNullOrEmpty(c.Phone) Then
                    Customer.ContactPersonMobile = c.Phone
                End If
                If Not String.IsNullOrEmpty(c.CompanyNo) Then
                    Customer.CorporateIdentityNumber = c.CompanyNo
                End If
                If c.Currency.ID > 0 Then
                    Customer.CurrencyCode = c.Currency.ISO
                Else
                    Customer.CurrencyCode = "NOK"
                End If
                If Not String.IsNullOrEmpty(c.VisitingAddress) Then
                    Customer.DeliveryAddress1 = c.VisitingAddress
                End If
                If Not String.IsNullOrEmpty(c.VisitingCity) Then
                    Customer.DeliveryCity = c.VisitingCity
                End If
                If Not String.IsNullOrEmpty(c.VisitingZip) Then
                    Customer.DeliveryPostalCode = c.VisitingZip
                End If

                If Not String.IsNullOrEmpty(c.Email) Then
                    Customer.EmailAddress = c.Email
                End If

                If Not String.IsNullOrEmpty(c.MailingAddress) Then
                    Customer.InvoiceAddress1 = c.MailingAddress
                End If
                If Not String.IsNullOrEmpty(c.MailingAddress2) Then
                    Customer.InvoiceAddress2 = c.MailingAddress2
                End If
                If Not String.IsNullOrEmpty(c.MailingCity) Then
                    Customer.InvoiceCity = c.MailingCity
                End If
                If c.MailingCountry.ID > 0 Then
                    Customer.InvoiceCountryCode = c.MailingCountry.Alpha2
                Else
                    Customer.InvoiceCountryCode = "NO"
                End If
                If Not String.IsNullOrEmpty(c.MailingZip) Then
                    Customer.InvoicePostalCode = c.MailingZip
                End If

                Customer.IsPrivatePerson = String.IsNullOrEmpty(c.CompanyNo)

                If Not String.IsNullOrEmpty(c.Notes) Then
                    Customer.Note = c.Notes
                End If

                Dim req As RestRequest

                ' Picks the first service term, in list order, that either has zero days when the
                ' local term is cash on delivery, or has the same day count. A local 14-day term
                ' therefore matches a service term with NumberOfDays 14. Terms without a day count
                ' never match.
                For Each t In mTermsOfPayments
                    If c.PaymentTerm.IsCOD AndAlso t.NumberOfDays.HasValue AndAlso t.NumberOfDays.Value = 0 Then
                        Customer.TermsOfPaymentId = t.Id
                        Exit For
                    End If
                    If t.NumberOfDays.HasValue AndAlso c.PaymentTerm.Days = t.NumberOfDays.Value Then
                        Customer.TermsOfPaymentId = t.Id
                        Exit For
                    End If
                Next t

                ' With no matching term, it returns False before any request is sent.
                If String.IsNullOrWhiteSpace(Customer.TermsOfPaymentId) Then
                    LastError = String.Format("Oppdatering av kunde {0} til Visma EAccounting feilet ({1})", c.CustomerNo, "Betalingsbetingelse på " & c.PaymentTerm.Days & " dager eksisterer ikke i eAccounting")
                    Return False
                End If

                ' An empty id means the customer number is unknown to the service, so a POST
                ' creates it; otherwise a PUT updates by id. A Nothing id from a failed lookup
                ' also counts as empty and leads to a POST.
                Dim CustomerId As String = GetCustomerId(c.CustomerNo)

                If String.IsNullOrWhiteSpace(CustomerId) Then
                    req = New RestRequest("customers", Method.POST)
                Else
                    req = New RestRequest("customers/" & CustomerId, Method.PUT)
                End If

                ' NewtonsoftJsonDeserializer also serializes the request body.
                req.JsonSerializer = New NewtonsoftJsonDeserializer
                req.AddJsonBody(Customer)

                Dim CustomerResponse = Client.Execute(Of CustomerApi)(req)

                ' Status 201 means a new customer was created, so its id is cached for later
                ' lookups; 200 is the reply to an update. Any other status parses the body as an
                ' error response, falling back to the status code and description.
                If CustomerResponse.StatusCode = HttpStatusCode.Created Then
                    mCustomers(c.CustomerNo) = CustomerResponse.Data.Id

                    Return True
                ElseIf CustomerResponse.StatusCode = HttpStatusCode.OK Then
                    Return True
                Else
                    Dim err = JsonConvert.DeserializeObject(Of ErrorResponce)(CustomerResponse.Content)

                    If err IsNot Nothing Then
                        LastError = String.Format("Oppdatering av kunde {0} til Visma EAccounting feilet av ukjent årsak. ({1})", c.CustomerNo, err.DeveloperErrorMessage)
                    Else
                        LastError = String.Format("Oppdatering av kunde {0} til Visma EAccounting feilet av ukjent årsak. ({1})", c.CustomerNo, CustomerResponse.StatusCode & " " & CustomerResponse.StatusDescription)
                    End If
                    Return False
                End If
            Catch ex As Exception
                LastError = String.Format("Oppdatering av kunde {0} til Visma EAccounting feilet av ukjent årsak. ({1})", c.CustomerNo, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads accounts on first use, which also reloads fiscal years, then scans them in a
        ''' linear search. A failed load returns False, the same answer as an unknown account.
        ''' </summary>
        Public Function AccountExists(Account As Integer) As Boolean
            If mAccounts Is Nothing Then
                If Not RefreshAccounts() Then Return False
            End If
            For Each a In mAccounts
                If a.Number = Account Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Matches when the date lies inclusively between a year's start and end, so a date equal
        ''' to the end date counts.
        ''' </summary>
        Public Function FiscalYearExists(value As Date) As Boolean
            If mFiscalYears Is Nothing Then
                If Not RefreshFiscalYears() Then Return False
            End If
            For Each fy In mFiscalYears
                If value >= fy.GetStartDate() AndAlso value <= fy.GetEndDate() Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Checks mCustomers first, then queries the service. It returns and caches the first
        ''' match's id. When no customer matches, it returns an empty string without caching, so the
        ''' next call queries again. A failed request returns Nothing with LastError set.
        ''' </summary>
        Public Function GetCustomerId(value As Integer) As String
            Dim CustomerId As String
            If mCustomers.TryGetValue(value, CustomerId) Then Return CustomerId
            Dim req = New RestRequest("customers", Method.GET)
            ' OData-style query that filters on the number as quoted text and returns only Id, so
            ' 1001 gives CustomerNumber eq '1001'.
            req.AddQueryParameter("$filter", "CustomerNumber eq '" & value & "'")
            req.AddQueryParameter("$select", "Id")
            Dim res = Client.Execute(Of PaginatedResponse(Of CustomerApi))(req)
            If res.StatusCode = HttpStatusCode.OK Then
                If res.Data.Meta.TotalNumberOfResults.GetValueOrDefault > 0 Then
                    mCustomers(value) = res.Data.Data(0).Id
                    Return res.Data.Data(0).Id
                Else
                    Return String.Empty
                End If
            Else
                Dim err = JsonConvert.DeserializeObject(Of ErrorResponce)(res.Content)

                If err IsNot Nothing Then
                    LastError = err.DeveloperErrorMessage
                Else
                    LastError = res.StatusCode & " " & res.StatusDescription
                End If

                Return Nothing

            End If
        End Function

        Private ProjectCache As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' Same lookup pattern as GetCustomerId, keyed on project number. A missing project or a
        ''' failed request throws WarningException with the number, plus the error text for
        ''' failures.
        ''' </summary>
        Public Function GetProjectId(value As Integer) As String
            Dim ProjectId As String
            If ProjectCache.TryGetValue(value, ProjectId) Then Return ProjectId
            Dim req = New RestRequest("projects", Method.GET)
            req.AddQueryParameter("$filter", "Number eq '" & value & "'")
            req.AddQueryParameter("$select", "Id")
            Dim res = Client.Execute(Of PaginatedResponse(Of ProjectApi))(req)
            If res.StatusCode = HttpStatusCode.OK Then
                If res.Data.Meta.TotalNumberOfResults.GetValueOrDefault > 0 Then
                    ProjectCache(value) = res.Data.Data(0).Id
                    Return res.Data.Data(0).Id
                Else
                    Throw New WarningException(String.Format("Fant ikke prosjekt {0} i Visma eAccounting.", value))
                End If
            Else
                Dim err = JsonConvert.DeserializeObject(Of ErrorResponce)(res.Content)

                If err IsNot Nothing Then
                    LastError = err.DeveloperErrorMessage
                Else
                    LastError = res.StatusCode & " " & res.StatusDescription
                End If

                Throw New WarningException(String.Format("Fant ikke prosjekt {0} i Visma eAccounting." & vbNewLine & LastError, value))

            End If
        End Function


        ''' <summary>
        ''' Maps a cost-centre number to a map from item short name to item id. It stays Nothing
        ''' until RefreshCostCenterItems succeeds.
        ''' </summary>
        Private CostCenterItemCache As Dictionary(Of Integer, Dictionary(Of String, String))

        ''' <summary>
        ''' Loads every cost centre in one request, expanding Items with only Id and ShortName. The
        ''' cache is assigned only when at least one cost centre exists. No cost centres, or a
        ''' failed request, throws WarningException and leaves the cache Nothing, so the next call
        ''' retries. A duplicate short name within one cost centre makes Add throw.
        ''' </summary>
        Private Sub RefreshCostCenterItems()
            Dim req = New RestRequest("costcenters", Method.GET)
            req.AddQueryParameter("$select", "Number")
            req.AddQueryParameter("$expand", "Items($select=Id,ShortName)")
            Dim res = Client.Execute(Of PaginatedResponse(Of CostCenterApi))(req)
            If res.StatusCode = HttpStatusCode.OK Then
                If res.Data.Meta.TotalNumberOfResults.GetValueOrDefault > 0 Then
                    CostCenterItemCache = New Dictionary(Of Integer, Dictionary(Of String, String))
                    For Each cc In res.Data.Data
                        Dim CC2 = New Dictionary(Of String, String)
                        For Each ccl In cc.Items
                            CC2.Add(ccl.ShortName, ccl.Id)
                        Next
                        CostCenterItemCache(cc.Number) = CC2
                    Next
                Else
                    Throw New WarningException("Det er ikke definert noen kostnadsbærere i Visma eAccounting men du benytter det i Galderel (Avdeling, Prosjekt eller objekt)")
                End If
            Else
                Dim err = JsonConvert.DeserializeObject(Of ErrorResponce)(res.Content)

                If err IsNot Nothing Then
                    LastError = err.DeveloperErrorMessage
                Else
                    LastError = res.StatusCode & " " & res.StatusDescription
                End If

                Throw New WarningException("Kunne ikke hente kostnadsbærere fra Visma eAccounting." & vbNewLine & LastError)

            End If

        End Sub


        ''' <summary>
        ''' The integer value is looked up as text against short names, so 7 finds "7" but not "07".
        ''' An unknown cost centre or item throws WarningException.
        ''' </summary>
        Public Function GetCostCenterItem(Costcenter As Integer, value As Integer) As String
            If CostCenterItemCache Is Nothing Then RefreshCostCenterItems()

            Dim C1 As Dictionary(Of String, String)
            If CostCenterItemCache.TryGetValue(Costcenter, C1) Then
                Dim ItemId As String
                If C1.TryGetValue(value, ItemId) Then
                    Return ItemId
                End If
            End If
            Throw New WarningException(String.Format("Fant ikke kostnadsbærer{0} med forkortelse {1} i Visma eAccounting.", Costcenter, value))
        End Function

        ''' <summary>
        ''' Replaces the cache with the response's Data array. On failure the previous cache stays
        ''' and LastError is set.
        ''' </summary>
        Public Function RefreshFiscalYears() As Boolean
            Dim req = New RestRequest("fiscalyears", Method.GET)
            Dim res = Client.Execute(Of PaginatedResponse(Of FiscalYear))(req)
            If res.StatusCode = HttpStatusCode.OK Then
                mFiscalYears = res.Data.Data
                Return True
            Else
                Dim err = JsonConvert.DeserializeObject(Of ErrorResponce)(res.Content)

                If err IsNot Nothing Then
                    LastError = err.DeveloperErrorMessage
                Else
                    LastError = res.StatusCode & " " & res.StatusDescription
                End If
                Return False
            End If
        End Function

        ''' <summary>
        ''' Always reloads fiscal years first. Then it fetches up to 1000 accounts for the fiscal
        ''' year in the last position of the returned array, through the accounts/{FiscalYear}
        ''' segment.
        ''' </summary>
        Public Function RefreshAccounts() As Boolean
            If Not RefreshFiscalYears() Then Return False
            Dim req = New RestRequest("accounts/{FiscalYear}", Method.GET)
            req.AddUrlSegment("FiscalYear", mFiscalYears(mFiscalYears.Count - 1).Id)
            req.AddQueryParameter("$pagesize", "1000")

            Dim res = Client.Execute(Of PaginatedResponse(Of Account))(req)
            If res.StatusCode = HttpStatusCode.OK Then
                mAccounts = res.Data.Data
                Return True
            Else
                Dim err = JsonConvert.DeserializeObject(Of ErrorResponce)(res.Content)

                If err IsNot Nothing Then
                    LastError = err.DeveloperErrorMessage
                Else
                    LastError = res.StatusCode & " " & res.StatusDescription
                End If


                Return False
            End If

        End Function

        ''' <summary>
        ''' Loads the terms that UpdateCustomer uses to map day counts to term ids. On failure the
        ''' old cache stays and LastError is set.
        ''' </summary>
        Public Function RefreshTermsOfPayment() As Boolean
            Dim req = New RestRequest("termsofpayments", Method.GET)
            Dim res = Client.Execute(Of PaginatedResponse(Of TermsOfPaymentApi))(req)
            If res.StatusCode = HttpStatusCode.OK Then
                mTermsOfPayments = res.Data.Data
                Return True
            Else
                Dim err = JsonConvert.DeserializeObject(Of ErrorResponce)(res.Content)

                If err IsNot Nothing Then
                    LastError = err.DeveloperErrorMessage
                Else
                    LastError = res.StatusCode & " " & res.StatusDescription
                End If

                Return False
            End If
        End Function

    End Class

End Class
