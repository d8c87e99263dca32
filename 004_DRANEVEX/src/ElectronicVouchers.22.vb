' Signs the back office in to a REST accounting API and looks up company, account, VAT, project,
' department and dimension IDs; it also holds journal-entry data shapes for a second accounting
' service. Shared settings (client credentials, token endpoint, authorize templates, API base) are
' refreshed from a licence service before a login link is built or a token is renewed.
' GetAuthorizationLink builds the login address. GetAuthorizationToken trades the returned code
' for a refresh token, and Connect trades a refresh token for an access token that it hands to the
' instance's Authenticator. After Connect and SetCompanyKey, the lookup methods query the API
' through one lazily built RestClient and cache number-to-ID results per instance. Failures come
' back either through LastErrorMessage with sentinel return values or as a WarningException,
' depending on the method.
Imports System.IO
Imports RestSharp
Imports RestSharp.Serialization.Json
Imports System.Text
Imports System.ComponentModel
Imports System.Web
Imports System.Net
Imports System.Xml.Serialization
Imports System.IdentityModel.Tokens.Jwt
Imports Newtonsoft.Json.Linq
Imports PELLANOR
Partial Public Class ElectronicVouchers
    Partial Public Class Fiken
        ''' <summary>
        ''' One journal entry with its own lines; the date is kept as a string, so the caller
        ''' supplies it already in the format the receiving service expects. The lines list starts
        ''' empty, so callers can Add to it without creating it first.
        ''' </summary>
        Public Class JournalEntry
            Public Property transactionId As Long
            Public Property description As String
            Public Property [date] As String
            Public Property lines As New List(Of JournalEntryLine)
        End Class
        ''' <summary>
        ''' Groups several journal entries under one shared description; journalEntries starts as an
        ''' empty list for the same reason.
        ''' </summary>
        Public Class GeneralJournalEntryRequest
            Public Property description As String
            Public Property journalEntries As New List(Of JournalEntry)
        End Class

        ''' <summary>
        ''' Shape of an error body with snake-case error and error_description fields; being
        ''' Private, it can be used only by code inside this class.
        ''' </summary>
        Private Class ErrorResponse
            Public Property [error] As String
            Public Property error_description As String

        End Class
        ''' <summary>
        ''' Shape of an error body that carries a log reference and a message.
        ''' </summary>
        Private Class PostErrorResponse
            Public Property logref As String
            Public Property message As String
        End Class
    End Class

    Partial Public Class UniMicro
        ''' <summary>
        ''' One authenticator per instance, holding the bearer token and the company key; Client
        ''' attaches this same object, so later changes to Bearer or CompanyKey apply to every later
        ''' request.
        ''' </summary>
        Private mAuthenticator As New Authenticator
        Private mClient As RestClient
        ''' <summary>
        ''' Registered in Client for JSON content types, so typed Execute calls deserialize with
        ''' Newtonsoft.
        ''' </summary>
        Private mNewtonsoftJsonDeserializer As New NewtonsoftJsonDeserializer
        ''' <summary>
        ''' Set by Connect and by the lookup methods that return sentinels; it is never cleared on
        ''' success, so read it only right after a failed call.
        ''' </summary>
        Public LastErrorMessage As String
        ''' <summary>
        ''' Shared by all instances and both link overloads; RefreshConnectionInfo overwrites these.
        ''' The authorize templates take {0} client id, {1} URL-encoded redirect address and {2}
        ''' URL-encoded state.
        ''' </summary>
        Private Shared mClientId As String = "YOUR_UNI_CLIENT_ID"
        Private Shared mClientSecret As String = "YOUR_UNI_CLIENT_SECRET"
        Private Shared mRedirectUri As String = "http://127.0.0.1:43200"
        Private Shared mTokenUri As String = My.Settings.UniEconomyUrl & "connect/token"
        Private Shared mUniAuthPath As String = "https://login.unimicro.no/connect/authorize?client_id={0}&redirect_uri={1}&scope=profile+openid+offline_access+AppFramework+AppFramework.All&state={2}&response_type=code"
        Private Shared mDnbAuthPath As String = "https://login.dnbregnskap.dnb.no/connect/authorize?client_id={0}&redirect_uri={1}&scope=profile+openid+offline_access+AppFramework+AppFramework.All&state={2}&response_type=code"
        Private Shared mSrAuthPath As String = "https://login.regnskap.sparebank1.no/connect/authorize?client_id={0}&redirect_uri={1}&scope=profile+openid+offline_access+AppFramework+AppFramework.All&state={2}&response_type=code"
        Private Shared mEikaAuthPath As String = "https://login.eikaregnskap.no/connect/authorize?client_id={0}&redirect_uri={1}&scope=profile+openid+offline_access+AppFramework+AppFramework.All&state={2}&response_type=code"
        Private Shared mSbSorAuthPath As String = "https://login.regnskap.sor.no/connect/authorize?client_id={0}&redirect_uri={1}&scope=profile+openid+offline_access+AppFramework+AppFramework.All&state={2}&response_type=code"
        Private Shared mAzetsAuthPath As String = "https://login.complete.azets.no/connect/authorize?client_id={0}&redirect_uri={1}&scope=profile+openid+offline_access+AppFramework+AppFramework.All&state={2}&response_type=code"
        ''' <summary>
        ''' Replaced by RefreshConnectionInfo and again by Connect from the token's claim; Client
        ''' reads it only when mClient is first built.
        ''' </summary>
        Private Shared mApiBaseUrl As String = My.Settings.UniEconomyUrl & "api/"
        ''' <summary>
        ''' Redirect target used only by the email-based GetAuthorizationLink overload.
        ''' </summary>
        Private Shared mAltalioRedirectUri As String = "https://portal.example/UniEconomy.aspx"

        ''' <summary>
        ''' Fetches endpoints and credentials from the licence service. On any exception it returns
        ''' False before assigning anything, so the previous shared values stay in force.
        ''' </summary>
        Private Shared Function RefreshConnectionInfo() As Boolean
            Dim lic As New no.galderel.galderellicence.GaldeRelLicence
            Dim serverInfo As no.galderel.galderellicence.AccountingServerInfo
            Try
                serverInfo = lic.GetAccoutingServerInfo("YOUR_LICENCE_SERVICE_KEY")
            Catch ex As Exception
                Return False
            End Try
            ' Because Connect calls this before reading the new token, any API base taken from an
            ' earlier token is reset here and then derived again from the new one.
            mApiBaseUrl = serverInfo.UniApiBaseUrl
            mUniAuthPath = serverInfo.UniAuthPath
            mDnbAuthPath = serverInfo.DnbAuthPath
            mSrAuthPath = serverInfo.SrAuthPath
            mEikaAuthPath = serverInfo.EikaAuthPath
            mClientId = serverInfo.UniClient
            mRedirectUri = serverInfo.UniRedirectUri
            mAltalioRedirectUri = serverInfo.UniRedirectUriAltalio
            mClientSecret = serverInfo.UniSecret
            mTokenUri = serverInfo.UniTokenUri
            Return True
        End Function
        ''' <summary>
        ''' Picks the authorize template for the journal type, falling back to the main login for
        ''' any other value. The state parameter carries the return email, a random nonce and the
        ''' shared licence number, encrypted, so whoever receives the redirect can tell which user
        ''' and licence started the sign-in.
        ''' </summary>
        Public Shared Function GetAuthorizationLink(ByVal value As AccountingJournalTypeEnum, returnEmail As String) As String
            Dim templatePath As String
            RefreshConnectionInfo()
            Select Case value
                Case AccountingJournalTypeEnum.UniDNB : templatePath = mDnbAuthPath
                Case AccountingJournalTypeEnum.UniSR : templatePath = mSrAuthPath
                Case AccountingJournalTypeEnum.UniEika : templatePath = mEikaAuthPath
                Case AccountingJournalTypeEnum.UniSbSor : templatePath = mSbSorAuthPath
                Case AccountingJournalTypeEnum.UniAzetsComplete : templatePath = mAzetsAuthPath
                Case Else : templatePath = mUniAuthPath
            End Select
            ' Four random bytes from the cryptographic generator fill one Int32.
            Dim nonceBytes(3) As Byte
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                rng.GetBytes(nonceBytes)
            End Using
            ' Masking with Integer.MaxValue clears the sign bit, so the nonce is never negative;
            ' bytes FF FF FF FF read as -1 and become 2147483647.
            Dim nonce As Integer = BitConverter.ToInt32(nonceBytes, 0) And Integer.MaxValue
            ' Fields are tab-separated before encryption, e.g. email, then tab, then 12345, then
            ' tab, then the licence number, so none of them may itself contain a tab if it is to
            ' be split apart again.
            Dim stateString = Encrypting.Encrypt(returnEmail & vbTab & nonce & vbTab & Setup.SharedLicenceNo, "YOUR_STATE_KEY")
            ' Redirect address and state are URL-encoded because both sit inside the query string
            ' of the template.
            GetAuthorizationLink = String.Format(templatePath, mClientId, HttpUtility.UrlEncode(mAltalioRedirectUri), HttpUtility.UrlEncode(stateString))
        End Function

        ''' <summary>
        ''' Same template choice as the overload above, but it uses mRedirectUri and a fresh GUID as
        ''' state, so no email or licence number travels with the request.
        ''' </summary>
        Public Shared Function GetAuthorizationLink(ByVal value As AccountingJournalTypeEnum) As Uri
            Dim templatePath As String
            RefreshConnectionInfo()
            Select Case value
                Case AccountingJournalTypeEnum.UniDNB : templatePath = mDnbAuthPath
                Case AccountingJournalTypeEnum.UniSR : templatePath = mSrAuthPath
                Case AccountingJournalTypeEnum.UniEika : templatePath = mEikaAuthPath
                Case AccountingJournalTypeEnum.UniSbSor : templatePath = mSbSorAuthPath
                Case AccountingJournalTypeEnum.UniAzetsComplete : templatePath = mAzetsAuthPath
                Case Else : templatePath = mUniAuthPath
            End Select
            Return New Uri(String.Format(templatePath, mClientId, HttpUtility.UrlEncode(mRedirectUri), HttpUtility.UrlEncode(Guid.NewGuid.ToString)))
        End Function
        ''' <summary>
        ''' Posts an authorization_code grant as a form to the token endpoint, with redirect_uri
        ''' taken from mRedirectUri as in the Uri overload of GetAuthorizationLink. It never throws:
        ''' it returns the refresh token, or a string starting with "*Error* (" for a missing token,
        ''' an HTTP error or any other exception, so callers must test for that prefix.
        ''' </summary>
        Public Shared Function GetAuthorizationToken(ByVal value As AccountingJournalTypeEnum, ByVal code As String) As String
            Using client = New WebClient
                Try
                    client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                    Dim data = New Specialized.NameValueCollection
                    data.Add("grant_type", "authorization_code")
                    data.Add("redirect_uri", mRedirectUri)
                    data.Add("code", code)
                    data.Add("client_id", mClientId)
                    data.Add("client_secret", mClientSecret)
                    ' UploadValues blocks until the reply arrives; the bytes are decoded with the
                    ' system default encoding.
                    Dim returns = System.Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, data))
                    client.Headers.Clear()
                    ' DirectCast fails on a JSON reply that is not an object; the general Catch
                    ' below turns that into an "*Error*" string too.
                    Dim json = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(returns), Newtonsoft.Json.Linq.JObject)
                    Dim refresh As Newtonsoft.Json.Linq.JToken
                    If json.TryGetValue("refresh_token", refresh) Then
                        Return refresh.ToString
                    Else
                        Return "*Error* (no refresh_token)"
                    End If

                Catch webEx As WebException
                    ' The server's error body is preferred when a response exists; otherwise only
                    ' the exception message is available.
                    Dim errorResponse As String
                    If webEx.Response IsNot Nothing Then
                        Using reader As New StreamReader(webEx.Response.GetResponseStream)
                            errorResponse = reader.ReadToEnd()
                        End Using
                    Else
                        errorResponse = webEx.Message
                    End If
                    Return "*Error* (" & errorResponse & ")"
                Catch exAll As Exception
                    Return "*Error* (" & exAll.Message & ")"
                End Try
            End Using
        End Function
        ''' <summary>
        ''' Current access token; it is Nothing before Connect succeeds.
        ''' </summary>
        Friend ReadOnly Property Bearer As String
            Get
                Return mAuthenticator?.Bearer
            End Get
        End Property

        ''' <summary>
        ''' Built on first use and kept afterwards, so the base address is fixed then; Connect must
        ''' run before the first lookup for a token-derived base address to take effect.
        ''' </summary>
        Private ReadOnly Property Client As RestClient
            Get
                If mClient Is Nothing Then
                    mClient = New RestClient(mApiBaseUrl)
                    mClient.Authenticator = mAuthenticator
                    mClient.AddHandler("application/json", mNewtonsoftJsonDeserializer)
                    mClient.AddHandler("*+json", mNewtonsoftJsonDeserializer)
                End If
                Return mClient
            End Get
        End Property
        ''' <summary>
        ''' Renews access with a refresh_token grant. It returns the new refresh token for the
        ''' caller to store, an empty string if the reply holds none, or Nothing on failure with
        ''' LastErrorMessage set. Only a WebException from the upload is caught; other exceptions
        ''' propagate.
        ''' </summary>
        Public Function Connect(RefreshToken As String) As String
            RefreshConnectionInfo()
            Dim client = New WebClient
            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Dim data = New Specialized.NameValueCollection
            data.Add("grant_type", "refresh_token")
            data.Add("redirect_uri", mRedirectUri)
            data.Add("refresh_token", RefreshToken)
            data.Add("client_id", mClientId)
            data.Add("client_secret", mClientSecret)
            Dim responseString As String
            Try
                responseString = System.Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, data))
            Catch webEx As WebException
                ' Cleared first, so a failure without a readable body leaves an empty message
                ' rather than an older one.
                LastErrorMessage = String.Empty
                If webEx.Response IsNot Nothing Then
                    Using stream As Stream = webEx.Response.GetResponseStream
                        If stream IsNot Nothing Then
                            Using reader As New StreamReader(stream)
                                LastErrorMessage = reader.ReadToEnd()
                            End Using
                        End If
                    End Using
                End If
                Return Nothing
            End Try
            ' A reply that is not a JSON object makes this cast throw, and that exception is not
            ' caught here.
            Dim json = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(responseString), Newtonsoft.Json.Linq.JObject)
            Dim accessToken As Newtonsoft.Json.Linq.JToken
            If json.TryGetValue("access_token", accessToken) Then
                Try
                    ' Reads the access token as a JWT and takes its AppFramework claim as the API
                    ' host. "api/" or "/api/" is appended depending on a trailing slash, so both
                    ' forms end in ".../api/". Any parse failure is swallowed and leaves the base
                    ' address unchanged, and the token is still used.
                    Dim securityToken = New JwtSecurityToken(accessToken)
                    Dim tokenValue As String
                    If securityToken.Payload?.TryGetValue("AppFramework", tokenValue) Then
                        If Not String.IsNullOrWhiteSpace(tokenValue) Then
                            mApiBaseUrl = tokenValue & If(tokenValue.EndsWith("/"), "api/", "/api/")
                        End If
                    End If
                Catch ex As Exception
                End Try
                ' From here on every request through Client carries this token.
                mAuthenticator.Bearer = accessToken.ToString
                Dim refresh As Newtonsoft.Json.Linq.JToken
                If json.TryGetValue("refresh_token", refresh) Then
                    Return refresh.ToString
                Else
                    Return String.Empty
                End If
            Else
                ' Returned as Nothing with a message when the reply has no access_token.
                LastErrorMessage = "Ingen access_token mottatt"
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Lists the companies the signed-in user can reach; returns Nothing on any non-OK status,
        ''' with a separate message for 401.
        ''' </summary>
        Public Function GetCompanies() As List(Of Company)
            Dim request = New RestRequest("init/companies")
            Dim response = Client.Execute(Of List(Of Company))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                Return response.Data
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return Nothing
            Else
                LastErrorMessage = "Søk på firmaer returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Stored on the shared authenticator, so it applies to later requests. The ID caches are
        ''' not cleared here, so entries cached under one company stay in place after switching
        ''' keys.
        ''' </summary>
        Public Sub SetCompanyKey(companyKey As String)
            mAuthenticator.CompanyKey = companyKey
        End Sub


        ''' <summary>
        ''' Account number to ID; only single-hit results are stored, so misses and errors query
        ''' again next time.
        ''' </summary>
        Private AccountCache As New Dictionary(Of Integer, Integer)

        ''' <summary>
        ''' Returns the ID on exactly one hit, 0 when no account matches, and -1 for several hits,
        ''' an empty body, 401 or any other status; 0 and -1 both set LastErrorMessage. The function
        ''' name doubles as the TryGetValue output variable.
        ''' </summary>
        Public Function GetAccountId(accountNo As Integer) As Integer
            If AccountCache.TryGetValue(accountNo, GetAccountId) Then Return GetAccountId

            Dim request = New RestRequest("biz/accounts")
            ' The number is inserted into the filter unquoted, e.g. account 3000 gives
            ' "accountnumber eq 3000".
            request.AddQueryParameter("filter", "accountnumber eq " & accountNo)
            request.AddQueryParameter("select", "ID,AccountNumber")
            Dim response = Client.Execute(Of List(Of Account))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        AccountCache(accountNo) = response.Data(0).ID
                        Return response.Data(0).ID
                    ElseIf response.Data.Count = 0 Then
                        LastErrorMessage = String.Format("Fant ikke konto {0}", accountNo)
                        Return 0
                    Else
                        LastErrorMessage = String.Format("Søk på konto {0} fikk flere treff!", accountNo)
                        Return -1
                    End If
                Else
                    LastErrorMessage = "Søk på konto returnerte ingenting"
                    Return -1
                End If
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return -1
            Else
                LastErrorMessage = "Søk på konto returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return -1
            End If
        End Function
        ''' <summary>
        ''' Same return convention as GetAccountId, but nothing is cached, so each call queries the
        ''' API.
        ''' </summary>
        Public Function GetAccountIdForCustomer(customerId As Integer) As Integer

            Dim request = New RestRequest("biz/accounts")
            request.AddQueryParameter("filter", "CustomerId eq " & customerId)
            request.AddQueryParameter("select", "ID,AccountNumber")
            Dim response = Client.Execute(Of List(Of Account))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        Return response.Data(0).ID
                    ElseIf response.Data.Count = 0 Then
                        LastErrorMessage = String.Format("Fant ikke konto for kunde {0}", customerId)
                        Return 0
                    Else
                        LastErrorMessage = String.Format("Søk på konto for kunde {0} fikk flere treff!", customerId)
                        Return -1
                    End If
                Else
                    LastErrorMessage = "Søk på konto for kunde returnerte ingenting"
                    Return -1
                End If
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return -1
            Else
                LastErrorMessage = "Søk på konto for kunde returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return -1
            End If
        End Function
        ''' <summary>
        ''' Keyed by the code string as passed; "3" and " 3" are separate entries.
        ''' </summary>
        Private VatCache As New Dictionary(Of String, Integer)

        ''' <summary>
        ''' Same return convention and caching rule as GetAccountId; the code goes into the filter
        ''' unquoted, e.g. "VatCode eq 3".
        ''' </summary>
        Public Function GetVatId(vatCode As String) As Integer
            If VatCache.TryGetValue(vatCode, GetVatId) Then Return GetVatId

            Dim request = New RestRequest("biz/vattypes")
            request.AddQueryParameter("filter", "VatCode eq " & vatCode)
            request.AddQueryParameter("select", "ID,VatCode")
            Dim response = Client.Execute(Of List(Of Vat))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        VatCache(vatCode) = response.Data(0).ID
                        Return response.Data(0).ID
                    ElseIf response.Data.Count = 0 Then
                        LastErrorMessage = String.Format("Fant ikke mvakode {0}", vatCode)
                        Return 0
                    Else
                        LastErrorMessage = String.Format("Søk på mvakode {0} fikk flere treff!", vatCode)
                        Return -1
                    End If
                Else
                    LastErrorMessage = "Søk på mvakode returnerte ingenting"
                    Return -1
                End If
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return -1
            Else
                LastErrorMessage = "Søk på mvakode returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Project number to ID; only single hits are stored.
        ''' </summary>
        Private ProjectCache As New Dictionary(Of Long, Long)
        ''' <summary>
        ''' Unlike the account and VAT lookups, this throws a WarningException for no hit, several
        ''' hits, an empty body or a bad status, and leaves LastErrorMessage untouched.
        ''' </summary>
        Public Function GetProjectId(ByVal projectNumber As Long) As Long
            Dim id As Long
            If ProjectCache.TryGetValue(projectNumber, id) Then Return id

            Dim request = New RestRequest("biz/projects")
            request.AddQueryParameter("filter", "ProjectNumber eq " & projectNumber)
            request.AddQueryParameter("select", "ID,ProjectNumber")
            Dim response = Client.Execute(Of List(Of Project))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        ProjectCache(projectNumber) = response.Data(0).ID
                        Return response.Data(0).ID
                    ElseIf response.Data.Count = 0 Then
                        Throw New WarningException(String.Format("Fant ikke prosjekt {0} i Uni Economy", projectNumber))
                    Else
                        Throw New WarningException(String.Format("Søk på prosjekt {0} fikk flere treff i Uni Economy!", projectNumber))
                    End If
                Else
                    Throw New WarningException("Søk på prosjekt i Uni Economy returnerte ingenting")
                End If
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException("Feil brukernavn eller passord for Uni Eonomy")
            Else
                Throw New WarningException("Søk på prosjekt returnerte error: " & response.StatusCode & " " & response.StatusDescription)
            End If
        End Function

        ''' <summary>
        ''' Department number to ID, filled only on a single hit.
        ''' </summary>
        Private DepartmentCache As New Dictionary(Of Long, Long)
        ''' <summary>
        ''' Same throwing convention as GetProjectId, applied to departments.
        ''' </summary>
        Public Function GetDepartmentId(ByVal departmentNumber As Long) As Long
            Dim id As Long
            If DepartmentCache.TryGetValue(departmentNumber, id) Then Return id

            Dim request = New RestRequest("biz/departments")
            request.AddQueryParameter("filter", "DepartmentNumber eq " & departmentNumber)
            request.AddQueryParameter("select", "ID,DepartmentNumber")
            Dim response = Client.Execute(Of List(Of Department))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        DepartmentCache(departmentNumber) = response.Data(0).ID
                        Return response.Data(0).ID
                    ElseIf response.Data.Count = 0 Then
                        Throw New WarningException(String.Format("Fant ikke avdeling {0} i Uni Economy", departmentNumber))
                    Else
                        Throw New WarningException(String.Format("Søk på avdeling {0} fikk flere treff i Uni Economy!", departmentNumber))
                    End If
                Else
                    Throw New WarningException("Søk på avdeling i Uni Economy returnerte ingenting")
                End If
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException("Feil brukernavn eller passord for Uni Eonomy")
            Else
                Throw New WarningException("Søk på avdeling returnerte error: " & response.StatusCode & " " & response.StatusDescription)
            End If
        End Function
        ''' <summary>
        ''' Dimension-5 number to ID, filled only on a single hit.
        ''' </summary>
        Private Dimension5Cache As New Dictionary(Of Long, Long)
        ''' <summary>
        ''' Same throwing convention as GetProjectId, filtering the Dimension5 resource on its
        ''' Number field.
        ''' </summary>
        Public Function GetDimension5Id(ByVal number As Long) As Long
            Dim id As Long
            If Dimension5Cache.TryGetValue(number, id) Then Return id

            Dim request = New RestRequest("biz/Dimension5")
            request.AddQueryParameter("filter", "Number eq " & number)
            request.AddQueryParameter("select", "ID,Number")
            Dim response = Client.Execute(Of List(Of Dimension5))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        Dimension5Cache(number) = response.Data(0).ID
                        Return response.Data(0).ID
                    ElseIf response.Data.Count = 0 Then
                        Throw New WarningException(String.Format("Fant ikke dimensjon5 {0} i Uni Economy", number))
                    Else
                        Throw New WarningException(String.Format("Søk på dimensjon5 {0} fikk flere treff i Uni Economy!", number))
                    End If
                Else
                    Throw New WarningException("Søk på dimensjon5 i Uni Economy returnerte ingenting")
                End If
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException("Feil brukernavn eller passord for Uni Eonomy")
            Else
                Throw New WarningException("Søk på dimensjon5 returnerte error: " & response.StatusCode & " " & response.StatusDescription)
            End If
        End Function
        ''' <summary>
        ''' Sends a PUT with the action given in the resource's query string. Only 204 No Content
        ''' counts as success, so any other status, even 200, returns False with LastErrorMessage
        ''' set.
        ''' </summary>
        Public Function ActivateCustomInvoiceNo() As Boolean
            Dim request As New RestRequest("biz/companysettings?action=preset-customerInvoiceNumber", Method.PUT)
            Dim response = Client.Execute(request)
            If response.StatusCode = HttpStatusCode.NoContent Then
                Return True
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return False
            Else
                LastErrorMessage = "Kunne ikke sette egetvalgt fakturanummer: " & response.StatusCode & " " & response.StatusDescription
                Return False
            End If
        End Function
    End Class
End Class
