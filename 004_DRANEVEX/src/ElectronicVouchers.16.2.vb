' Writes vouchers and their customers to text files for import into another accounting program,
' and talks to a remote accounting REST API through the nested VismaEAccounting class. The file
' side writes a tab-separated customer file and a fixed-width voucher file next to a given file
' name, both in code page 1252. On the API side, an authorization link sends the user to the
' identity service. The returned code is exchanged for a refresh token, and Connect trades that
' refresh token for a bearer token kept on the instance. Connect has to run before the lazily
' built RestClient is first used, because the client takes the bearer when it is created. Lookups
' of customers, projects, cost-center items, fiscal years and accounts are cached per instance,
' and failures surface through LastError or a WarningException.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports PELLANOR
Imports System.Linq
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Security.Cryptography
Imports DRANEVEX.no.galderel.galderellicence
Imports RestSharp
Imports RestSharp.Authenticators
Imports RestSharp.Deserializers
Imports RestSharp.Serializers

Partial Public Class ElectronicVouchers

#Region " Multi-Soft "

    ''' <summary>
    ''' Writes one tab-separated line for each voucher that has a customer, so a customer on several
    ''' vouchers is written several times. ChangeExtension turns "exp.dat" into "exp.Cus.txt", which
    ''' keeps it apart from the voucher file. The file is created even when no voucher has a
    ''' customer, but Nothing is returned in that case instead of the name.
    ''' </summary>
    Private Shared Function MultiSoftCustomersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        FileName = Path.ChangeExtension(FileName, "Cus.txt")
        ' False overwrites any existing file. Code page 1252 keeps Norwegian letters as single
        ' bytes.
        Dim SW As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        Dim DataFound As Boolean
        For Each Voucher As Voucher In Vouchers
            If Voucher.Customer IsNot Nothing Then
                DataFound = True
                SW.Write(Voucher.Customer.CustomerNo)
                SW.Write(vbTab)
                SW.Write(Voucher.Customer.Name)
                SW.Write(vbTab)
                SW.Write(Voucher.Customer.MailingAddress)
                SW.Write(vbTab)
                SW.Write(Voucher.Customer.MailingZip)
                ' Zip and city share one column, separated by two spaces instead of a tab.
                SW.Write("  ")
                SW.Write(Voucher.Customer.MailingCity)
                SW.Write(vbTab)
                SW.Write(Voucher.Customer.Telephone)
                SW.Write(vbTab)
                SW.Write(Voucher.Customer.Telefax)
                SW.Write(vbTab)
                SW.Write(Voucher.Customer.Contact)
                SW.Write(vbTab)
                SW.Write(Voucher.Customer.Email)
                SW.WriteLine()
            End If
        Next
        SW.Close()
        If DataFound Then Return FileName
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one fixed-width record per voucher to the same base name with ".txt" (for example
    ''' "exp.dat" becomes "exp.txt"). Column positions depend on every field keeping its width, so
    ''' the padding below must not change.
    ''' </summary>
    Private Shared Function MultiSoftVouchersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        ' Setup supplies the configured voucher type codes. An empty code falls back to the
        ' built-in default for that case.
        Dim Setup As New Setup
        FileName = Path.ChangeExtension(FileName, ".txt")
        Dim SW As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        For Each Voucher As Voucher In Vouchers
            ' PadLeft only pads and never truncates, so a number longer than six digits pushes
            ' every later column to the right.
            SW.Write(Voucher.VoucherNo.ToString.PadLeft(6))
            SW.Write(Voucher.VoucherDate.ToString("ddMMyy")) 'Bokføringsdato
            ' The same voucher date fills both the posting-date field and the document-date field.
            SW.Write(Voucher.VoucherDate.ToString("ddMMyy")) 'Bilagsdato
            ' Customer vouchers with a negative amount count as credit notes (default "11"), other
            ' customer vouchers, including zero amounts, as invoices (default "12"), and every
            ' other account type as general vouchers (default "06").
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                If Voucher.Amount < 0 Then
                    If Setup.VoucherTypeCreditNote = String.Empty Then
                        SW.Write("11")
                    Else
                        ' A configured code is forced to exactly two characters: "5" becomes "05",
                        ' and "123" stays "123" after PadLeft and is then cut to "12".
                        SW.Write(Setup.VoucherTypeCreditNote.PadLeft(2, "0"c).Substring(0, 2))
                    End If
                Else
                    If Setup.VoucherTypeInvoice = String.Empty Then
                        SW.Write("12")
                    Else
                        SW.Write(Setup.VoucherTypeInvoice.PadLeft(2, "0"c).Substring(0, 2))
                    End If
                End If
            Else
                If Setup.VoucherTypeGeneral = String.Empty Then
                    SW.Write("06")
                Else
                    SW.Write(Setup.VoucherTypeGeneral.PadLeft(2, "0"c).Substring(0, 2))
                End If
            End If
            ' Strings.Left tolerates a missing description, so this field is always twelve
            ' characters, cut or space-padded.
            SW.Write(Strings.Left(Voucher.Description, 12).PadRight(12)) 'Evt. referanse mot faktura
            SW.Write(Voucher.Debit.ToString.PadLeft(7)) 'Debetkonto
            ' The lookup type is 1 for customer vouchers and 3 otherwise, and it is followed by a
            ' fixed lookup number of 0. The same pair is repeated for the credit account.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                SW.Write("1") 'Oppslagstype konto1
            Else
                SW.Write("3") 'Oppslagstype konto1
            End If
            SW.Write("0") 'Oppslagsnummer konto 1
            SW.Write(Voucher.Credit.ToString.PadLeft(7)) 'Kreditkonto
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                SW.Write("1") 'Oppslagstype konto2
            Else
                SW.Write("3") 'Oppslagstype konto2
            End If
            SW.Write("0") 'Oppslagsnummer konto2
            ' Three spaces and fifteen blanks keep the amount in its fixed position, since no
            ' balance account is written.
            SW.Write("   ")
            SW.Write(Space(15)) 'Balansekonto
            ' The "n" format follows the current culture, with group separators and two decimals:
            ' 1234.5 gives "1,234.50" under en-US and "1 234,50" under nb-NO, then right-aligned
            ' in 15.
            SW.Write(Voucher.AccountingAmount.ToString("n").PadLeft(15)) 'Beløp
            ' Department, object and project are each zero-filled to six digits, so 42 becomes
            ' "000042". Seven blanks follow them.
            SW.Write(Voucher.Department.ToString("000000"))
            SW.Write(Voucher.AcObject.ToString("000000"))
            SW.Write(Voucher.Project.ToString("000000"))
            SW.Write(Space(7)) 'Avdeling, prosjekt og objekt
            ' A missing due date is written as six spaces, so the later columns stay aligned.
            If Voucher.DueDate.HasValue Then
                SW.Write(Voucher.DueDate.Value.ToString("ddMMyy")) 'Forfallsdato
            Else
                SW.Write(Space(6)) 'Forfallsdato
            End If
            SW.Write(Space(5)) 'Evt. referanse mot fraktura utgår?
            ' The voucher number is written again, right-aligned in twelve characters, as the
            ' invoice or receipt number.
            SW.Write(Voucher.VoucherNo.ToString.PadLeft(12)) 'Faktura- eller kvitteringsnummer
            ' The KID code ends the record unpadded, so record length varies with it.
            SW.Write(Voucher.KidCode)
            SW.WriteLine()
        Next
        SW.Close()
        ' The name is returned even when the list is empty and the file holds no records.
        Return FileName
    End Function

#End Region

#Region " Visma.net eAccounting "

    Partial Public Class VismaEAccounting

#Region " Konstanter "

        ''' <summary>
        ''' OAuth client credentials, combined by mCredentials into the Basic header of token
        ''' requests. They are Shared, so RefreshConnectionInfo changes them for every instance.
        ''' </summary>
        Private Shared mClientId As String = "YOUR_CLIENT_ID"
        Private Shared mClientSecret As String = "YOUR_CLIENT_SECRET"

        ''' <summary>
        ''' Used only by the overload of GetAuthorizationLink that takes an e-mail, and never
        ''' replaced by RefreshConnectionInfo.
        ''' </summary>
        Private Shared mAltalioRedirectUri As String = "https://backoffice.example/eAccounting.aspx"
        ''' <summary>
        ''' Format template with {0} the client id, {1} the URL-encoded redirect URI and {2} the
        ''' URL-encoded state. The offline_access scope is what lets the token endpoint return a
        ''' refresh token.
        ''' </summary>
        Private Shared mAuthPath As String =
"https://identity.vismaonline.com/connect/authorize?client_id={0}&redirect_uri={1}" &
"&scope=ea:api+offline_access+ea:accounting+ea:sales" &
"&state={2}" &
"&response_type=code&acr_values=service:YOUR_SERVICE_ID+forceselectcompany:true"
        ''' <summary>
        ''' Redirect URI sent by the parameterless GetAuthorizationLink and by both token requests.
        ''' </summary>
        Private Shared mRedirectUri As String = "https://localhost:44300/callback"
        ''' <summary>
        ''' Both endpoints are built from an application setting when the type is initialized, and
        ''' RefreshConnectionInfo may overwrite them.
        ''' </summary>
        Private Shared mTokenUri As String = My.Settings.VismaEAccountingUrl & "connect/token"
        Private Shared mApiBaseUrl As String = My.Settings.VismaEAccountingUrl & "v2"
        Private mClient As RestClient
        ''' <summary>
        ''' Maps a local customer number to the remote customer Id. GetCustomerId fills it, and so
        ''' does UpdateCustomer when it creates a customer.
        ''' </summary>
        Private mCustomers As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' These lists stay Nothing until their Refresh method succeeds, and the Exists checks use
        ''' that to load them only once.
        ''' </summary>
        Private mFiscalYears() As FiscalYear
        Private mAccounts() As Account
        Private mTermsOfPayments() As TermsOfPaymentApi
        Private mVatCodes() As VatCode
        Private mBearer As String
        ''' <summary>
        ''' Holds the message of the most recent failure. A later success does not clear it.
        ''' </summary>
        Public LastError As String
        Private ProjectCache As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' Cost-center number mapped to a dictionary of item short name to item Id. It stays
        ''' Nothing until RefreshCostCenterItems loads it.
        ''' </summary>
        Private CostCenterItemCache As Dictionary(Of Integer, Dictionary(Of String, String))

#End Region

        ''' <summary>
        ''' Base64 of "id:secret" in ASCII, the HTTP Basic credential for the token endpoint. It is
        ''' recomputed on each read, so it picks up values changed by RefreshConnectionInfo.
        ''' </summary>
        Private Shared ReadOnly Property mCredentials() As String

            Get
                Return Convert.ToBase64String(Encoding.ASCII.GetBytes(mClientId & ":" & mClientSecret))
            End Get

        End Property

        Friend ReadOnly Property Bearer() As String
            Get
                Return mBearer
            End Get
        End Property

        ''' <summary>
        ''' Built once per instance on first use from the mApiBaseUrl and mBearer current at that
        ''' moment. A later Connect or RefreshConnectionInfo does not change an existing client.
        ''' Both plain and "+json" content types are deserialized with Newtonsoft.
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
        ''' Refresh client id and secret
        ''' </summary>
        Public Shared Function RefreshConnectionInfo() As Boolean
            ' Any exception from the lookup returns False and leaves all shared connection values
            ' as they were. On success, six shared values are replaced together.
            Dim Licence As New GaldeRelLicence
            Dim ConnectionInfo As AccountingServerInfo
            Try
                ConnectionInfo = Licence.GetAccoutingServerInfo("YOUR_LICENCE_SERVICE_KEY")
            Catch ex As Exception
                Return False
            End Try
            mClientId = ConnectionInfo.eAccountingClient
            mClientSecret = ConnectionInfo.eAccountingSecret
            mRedirectUri = ConnectionInfo.eAccountingRedirectUri
            mApiBaseUrl = ConnectionInfo.eAccountingApiBaseUrl
            mAuthPath = ConnectionInfo.eAccountingAuthPath
            mTokenUri = ConnectionInfo.eAccountingTokenUri
            Return True
        End Function

        ''' <summary>
        ''' Builds the state from the e-mail, a random nonce and the shared licence number, joined
        ''' by tabs and encrypted with PELLANOR.Encrypting.Encrypt. It uses the fixed redirect URI
        ''' mAltalioRedirectUri.
        ''' </summary>
        Public Shared Function GetAuthorizationLink(returnEmail As String) As String
            ' An upper bound of 3 gives four bytes, exactly what BitConverter.ToInt32 reads.
            Dim Nonce(3) As Byte
            Using Rng As New RNGCryptoServiceProvider
                Rng.GetBytes(Nonce)
            End Using
            ' Masking with Integer.MaxValue clears the sign bit, so the nonce is never negative.
            ' Bytes that read as -5 (0xFFFFFFFB) become 2147483643.
            Dim State As String = PELLANOR.Encrypting.Encrypt(returnEmail & vbTab & (BitConverter.ToInt32(Nonce, 0) And Integer.MaxValue) & vbTab & Setup.SharedLicenceNo, "YOUR_STATE_KEY")
            Return String.Format(mAuthPath,
                    mClientId,
                    HttpUtility.UrlEncode(mAltalioRedirectUri),
                    HttpUtility.UrlEncode(State))
        End Function

        ''' <summary>
        ''' Uses the configurable mRedirectUri and a fresh GUID as the state. The GUID is not kept
        ''' by this class.
        ''' </summary>
        Public Shared Function GetAuthorizationLink() As Uri
            Return New Uri(String.Format(mAuthPath,
                    mClientId,
                    HttpUtility.UrlEncode(mRedirectUri),
                    HttpUtility.UrlEncode(Guid.NewGuid.ToString)))
        End Function

        ''' <summary>
        ''' Exchanges an authorization code for tokens and returns only the refresh token, which
        ''' Connect later turns into a bearer. Every failure, whether a network error, a non-object
        ''' reply or a missing refresh_token, yields the string "* Error *" instead of an exception.
        ''' </summary>
        Public Shared Function GetAuthorizationToken(code As String) As String
            Using wc As New WebClient
                Try
                    wc.Headers(HttpRequestHeader.Authorization) = "Basic " & mCredentials
                    wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"

                    Dim values As New Specialized.NameValueCollection
                    values.Add("grant_type", "authorization_code")
                    values.Add("redirect_uri", mRedirectUri)
                    values.Add("code", code)
                    ' UploadValues posts the form, and the reply is decoded with the system's
                    ' default ANSI encoding.
                    Dim responseString = Encoding.Default.GetString(wc.UploadValues(mTokenUri, values))
                    wc.Headers.Clear()

                    Dim Json As JToken
                    ' A JSON reply that is not an object fails the CType and lands in the Catch.
                    If CType(JsonConvert.DeserializeObject(responseString), JObject).TryGetValue("refresh_token", Json) Then
                        Return Json.ToString
                    Else
                        Return "* Error *"
                    End If
                Catch ex As Exception
                    Return "* Error *"
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Trades a refresh token for an access token stored in mBearer. It returns the refresh
        ''' token from the reply, or an empty string if none came back, and the caller keeps that
        ''' for the next Connect. It returns Nothing with LastError set when the request fails or no
        ''' access_token arrives.
        ''' </summary>
        Public Function Connect(RefreshToken As String) As String
            ' The result is ignored, so a failed refresh leaves the previously stored shared
            ' endpoints and credentials in use.
            RefreshConnectionInfo()
            Dim wc As New WebClient()
            wc.Headers(HttpRequestHeader.Authorization) = "Basic " & mCredentials
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"

            Dim values As New Specialized.NameValueCollection()
            values.Add("grant_type", "refresh_token")
            values.Add("redirect_uri", mRedirectUri)
            values.Add("refresh_token", RefreshToken)
            Dim responseString As String
            Try
                responseString = Encoding.Default.GetString(wc.UploadValues(mTokenUri, values))
            Catch ex As WebException
                LastError = String.Empty
                If ex.Response IsNot Nothing Then
                    Using Stream As Stream = ex.Response.GetResponseStream()
                        If Stream IsNot Nothing Then
                            Using Reader As New StreamReader(Stream)
                                LastError = Reader.ReadToEnd
                            End Using
                        End If
                    End Using
                End If
                Return Nothing
            End Try

            Dim jOBJ As JObject = JsonConvert.DeserializeObject(responseString)
            Dim jToken As JToken
            If jOBJ.TryGetValue("access_token", jToken) Then
                ' The new bearer only reaches API calls if Client has not been built yet.
                mBearer = jToken.ToString
                If jOBJ.TryGetValue("refresh_token", jToken) Then Return jToken.ToString Else Return String.Empty
            Else
                LastError = "Ingen access_token mottatt"
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Maps a local Customer onto CustomerApi and creates it with POST or patches it with
        ''' PATCH. It returns True or False with LastError, and throws only when the terms of
        ''' payment cannot be loaded.
        ''' </summary>
        Public Function UpdateCustomer(c As Customer)
            ' Terms of payment are fetched once per instance and reused by later calls.
            If mTermsOfPayments Is Nothing AndAlso (Not RefreshTermsOfPayment()) Then Throw New Exception(LastError)

            Try
                Dim C2 As New CustomerApi
                C2.IsActive = True
                C2.Name = c.Name
                C2.CustomerNumber = c.CustomerNo
                If Not String.IsNullOrEmpty(c.Email2) Then C2.ContactPersonEmail = c.Email2

                If Not String.IsNullOrEmpty(c.Phone) Then C2.ContactPersonMobile = c.Phone
                If Not String.IsNullOrEmpty(c.CompanyNo) Then C2.CorporateIdentityNumber = c.CompanyNo
                ' A currency or country ID of 0 or less falls back to "NOK" and "NO".
                If c.Currency.ID > 0 Then C2.CurrencyCode = c.Currency.ISO Else C2.CurrencyCode = "NOK"

                If Not String.IsNullOrEmpty(c.VisitingAddress) Then C2.DeliveryAddress1 = c.VisitingAddress
                If Not String.IsNullOrEmpty(c.VisitingCity) Then C2.DeliveryCity = c.VisitingCity
                If Not String.IsNullOrEmpty(c.VisitingZip) Then C2.DeliveryPostalCode = c.VisitingZip

                If Not String.IsNullOrEmpty(c.Email) Then C2.EmailAddress = c.Email 'Epostadresse

                If Not String.IsNullOrEmpty(c.MailingAddress) Then C2.InvoiceAddress1 = c.MailingAddress
                If Not String.IsNullOrEmpty(c.MailingAddress2) Then C2.InvoiceAddress2 = c.MailingAddress2
                If Not String.IsNullOrEmpty(c.MailingCity) Then C2.InvoiceCity = c.MailingCity
                If c.MailingCountry.ID > 0 Then C2.InvoiceCountryCode = c.MailingCountry.Alpha2 Else C2.InvoiceCountryCode = "NO"
                If Not String.IsNullOrEmpty(c.MailingZip) Then C2.InvoicePostalCode = c.MailingZip
                ' Any customer without a company number is sent as a private person.
                C2.IsPrivatePerson = String.IsNullOrEmpty(c.CompanyNo)
                If Not String.IsNullOrEmpty(c.Notes) Then C2.Note = c.Notes
                ' The first term in the service's list order wins. A cash-on-delivery customer
                ' takes the first term with zero days, and other customers take the first term
                ' whose day count equals theirs (Days=14 matches a 14-day term). Terms without
                ' NumberOfDays never match.
                For Each TermOfPayment As TermsOfPaymentApi In mTermsOfPayments
                    If c.PaymentTerm.IsCOD AndAlso TermOfPayment.NumberOfDays.HasValue AndAlso TermOfPayment.NumberOfDays.Value = 0 Then
                        C2.TermsOfPaymentId = TermOfPayment.Id
                        Exit For
                    ElseIf TermOfPayment.NumberOfDays.HasValue AndAlso c.PaymentTerm.Days = TermOfPayment.NumberOfDays.Value Then
                        C2.TermsOfPaymentId = TermOfPayment.Id
                        Exit For
                    End If
                Next
                ' With no matching term the customer is not sent at all.
                If String.IsNullOrWhiteSpace(C2.TermsOfPaymentId) Then
                    LastError = String.Format(
                        "Oppdatering av kunde {0} til Visma EAccounting feilet ({1})",
                        c.CustomerNo,
                        "Betalingsbetingelse på " & c.PaymentTerm.Days & " dager eksisterer ikke i eAccounting"
                    )
                    Return False
                End If

                ' An empty result (not found) and Nothing (lookup error) both lead to a POST.
                Dim CustomerRef = GetCustomerId(c.CustomerNo)
                Dim Req As RestRequest
                If String.IsNullOrWhiteSpace(CustomerRef) Then
                    Req = New RestRequest("customers", Method.POST)
                Else
                    Req = New RestRequest("customers/" & CustomerRef, Method.PATCH)
                End If
                ' The Newtonsoft class serves here as the body serializer.
                Req.JsonSerializer = New NewtonsoftJsonDeserializer
                Req.AddJsonBody(C2)
                Dim response = Client.Execute(Of CustomerApi)(Req)
                ' Created caches the new Id, so the next update for this number goes out as a
                ' PATCH. OK means an existing customer was patched.
                If response.StatusCode = HttpStatusCode.Created Then
                    mCustomers(c.CustomerNo) = response.Data.Id
                    Return True
                ElseIf response.StatusCode = HttpStatusCode.OK Then
                    Return True
                Else
                    ' An empty or unparsable error body gives Nothing, and the message then falls
                    ' back to the HTTP status.
                    Dim Err As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(response.Content)
                    If Err IsNot Nothing Then
                        LastError = String.Format("Oppdatering av kunde {0} til Visma EAccounting feilet av ukjent årsak. ({1})", c.CustomerNo, Err.DeveloperErrorMessage)
                    Else
                        LastError = String.Format("Oppdatering av kunde {0} til Visma EAccounting feilet av ukjent årsak. ({1})", c.CustomerNo, response.StatusCode & " " & response.StatusDescription)
                    End If
                    Return False
                End If
            Catch ex As Exception
                LastError = String.Format("Oppdatering av kunde {0} til Visma EAccounting feilet av ukjent årsak. ({1})", c.CustomerNo, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The first call loads the accounts, which also reloads fiscal years, then scans linearly
        ''' by account number. A load failure returns False with LastError set.
        ''' </summary>
        Public Function AccountExists(Account As Integer) As Boolean
            If mAccounts Is Nothing AndAlso Not RefreshAccounts() Then Return False
            For Each aAccount As Account In mAccounts
                If aAccount.Number = Account Then Return True
            Next
            Return False
        End Function

        Public Function FiscalYearExists(value As Date) As Boolean
            If mFiscalYears Is Nothing AndAlso Not RefreshFiscalYears() Then Return False
            For Each FiscalYear As FiscalYear In mFiscalYears
                ' Both the start and end dates count as inside the fiscal year.
                If value >= FiscalYear.GetStartDate AndAlso value <= FiscalYear.GetEndDate Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Checks the cache first, then asks the API for customers whose CustomerNumber equals the
        ''' value, selecting only Id. It returns "" when none is found (not cached, so it is queried
        ''' again next time) and Nothing on an HTTP error.
        ''' </summary>
        Public Function GetCustomerId(value As Integer) As String
            Dim CustomerRef As String
            If mCustomers.TryGetValue(value, CustomerRef) Then Return CustomerRef
            Dim Req As New RestRequest("customers")
            Req.AddQueryParameter("$filter", "CustomerNumber eq '" & value & "'")
            Req.AddQueryParameter("$select", "Id")
            Dim Response = Client.Execute(Of PaginatedResponse(Of CustomerApi))(Req)
            If Response.StatusCode = HttpStatusCode.OK Then
                If Response.Data.Meta.TotalNumberOfResults > 0 Then
                    ' If several customers match, the first one returned is used and cached.
                    mCustomers(value) = Response.Data.Data(0).Id
                    Return Response.Data.Data(0).Id
                End If
                Return String.Empty
            Else
                Dim Err As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)
                If Err IsNot Nothing Then
                    LastError = Err.DeveloperErrorMessage
                Else
                    LastError = Response.StatusCode & " " & Response.StatusDescription
                End If
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Same lookup as GetCustomerId but for projects, except that not-found and HTTP errors
        ''' both throw WarningException. On an error, the message also includes LastError.
        ''' </summary>
        Public Function GetProjectId(value As Integer) As String
            Dim ProjectId As String
            If ProjectCache.TryGetValue(value, ProjectId) Then Return ProjectId

            Dim Req As New RestRequest("projects")
            Req.AddQueryParameter("$filter", "Number eq '" & value & "'")
            Req.AddQueryParameter("$select", "Id")
            Dim Response = Client.Execute(Of PaginatedResponse(Of ProjectApi))(Req)
            If Response.StatusCode = HttpStatusCode.OK Then
                If Response.Data.Meta.TotalNumberOfResults > 0 Then
                    ProjectCache(value) = Response.Data.Data(0).Id
                    Return Response.Data.Data(0).Id
                Else
                    Throw New WarningException(String.Format("Fant ikke prosjekt {0} i Visma eAccounting.", value))
                End If
            Else
                Dim Err As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)
                If Err IsNot Nothing Then
                    LastError = Err.DeveloperErrorMessage
                Else
                    LastError = Response.StatusCode & " " & Response.StatusDescription
                End If
                Throw New WarningException(String.Format("Fant ikke prosjekt {0} i Visma eAccounting." & vbNewLine & LastError, value))
            End If
        End Function

        ''' <summary>
        ''' Loads every cost center's number together with its expanded items (Id and ShortName)
        ''' into CostCenterItemCache. It throws WarningException when none exist or the request
        ''' fails.
        ''' </summary>
        Private Sub RefreshCostCenterItems()
            Dim Req As New RestRequest("costcenters")
            Req.AddQueryParameter("$select", "Number")
            Req.AddQueryParameter("$expand", "Items($select=Id,ShortName)")

            Dim Response = Client.Execute(Of PaginatedResponse(Of CostCenterApi))(Req)
            If Response.StatusCode = HttpStatusCode.OK Then
                If Response.Data.Meta.TotalNumberOfResults > 0 Then
                    CostCenterItemCache = New Dictionary(Of Integer, Dictionary(Of String, String))
                    For Each CostCenter As CostCenterApi In Response.Data.Data
                        Dim Items As New Dictionary(Of String, String)
                        For Each Item As CostCenterItemApi In CostCenter.Items
                            ' Add throws on a duplicate short name within one cost center.
                            Items.Add(Item.ShortName, Item.Id)
                        Next
                        CostCenterItemCache(CostCenter.Number) = Items
                    Next
                Else
                    Throw New WarningException("Det er ikke definert noen kostnadsbærere i Visma eAccounting men du benytter det i Galderel (Avdeling, Prosjekt eller objekt)")
                End If
            Else
                Dim Err As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)
                If Err IsNot Nothing Then
                    LastError = Err.DeveloperErrorMessage
                Else
                    LastError = Response.StatusCode & " " & Response.StatusDescription
                End If
                Throw New WarningException("Kunne ikke hente kostnadsbærere fra Visma eAccounting." & vbNewLine & LastError)
            End If
        End Sub

        ''' <summary>
        ''' The cache is loaded once per instance, so items added remotely later are not seen. The
        ''' item is matched by a short name equal to the decimal text of value: Costcenter 1 with
        ''' value 200 needs an item "200" under cost center 1.
        ''' </summary>
        Public Function GetCostCenterItem(Costcenter As Integer, value As Integer) As String
            If CostCenterItemCache Is Nothing Then RefreshCostCenterItems()
            Dim Items As Dictionary(Of String, String)
            Dim Item As String
            If CostCenterItemCache.TryGetValue(Costcenter, Items) AndAlso Items.TryGetValue(CStr(value), Item) Then Return Item
            Throw New WarningException(String.Format("Fant ikke kostnadsbærer{0} med forkortelse {1} i Visma eAccounting.", Costcenter, value))
        End Function

        Public Function RefreshFiscalYears() As Boolean
            Dim Req As New RestRequest("fiscalyears")
            Dim Response = Client.Execute(Of PaginatedResponse(Of FiscalYear))(Req)
            If Response.StatusCode = HttpStatusCode.OK Then
                ' Replaces the list with the Data of the single response page returned.
                mFiscalYears = Response.Data.Data
                Return True
            Else
                Dim Err As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)
                If Err IsNot Nothing Then
                    LastError = Err.DeveloperErrorMessage
                Else
                    LastError = Response.StatusCode & " " & Response.StatusDescription
                End If
                Return False
            End If
        End Function

        ''' <summary>
        ''' Always reloads fiscal years first, then loads the accounts of the last fiscal year in
        ''' the returned order. With three years listed, index 2 is used.
        ''' </summary>
        Public Function RefreshAccounts() As Boolean
            If Not RefreshFiscalYears() Then Return False

            Dim Req As New RestRequest("accounts/{FiscalYear}")
            Req.AddUrlSegment("FiscalYear", mFiscalYears(mFiscalYears.Count - 1).Id)
            ' Requests up to 1000 accounts, and only this one page is read.
            Req.AddQueryParameter("$pagesize", "1000")
            Dim Response = Client.Execute(Of PaginatedResponse(Of Account))(Req)
            If Response.StatusCode = HttpStatusCode.OK Then
                mAccounts = Response.Data.Data
                Return True
            Else
                Dim Err As ErrorResponce = JsonConvert.DeserializeObject(Of ErrorResponce)(Response.Content)
                If Err IsNot Nothing Then
                    LastError = Err.DeveloperErrorMessage
                Else
                    LastError = Response.StatusCode & " " & Response.StatusDescription
                End If
                Return False
            End If
        End Function

    End Class

#End Region

End Class
