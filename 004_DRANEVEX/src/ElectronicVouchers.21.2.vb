' Connects the program to a remote accounting API over OAuth and turns ledger numbers into the
' API's internal record IDs. Shared members load the base URL, client credentials and
' authorization path templates from a licence web service, build authorization links, and trade an
' authorization code for a refresh token. An instance then calls Connect with that refresh token
' to get a bearer token, which the lazily built RestClient sends through mAuthenticator. After
' SetCompanyKey picks a company, the Get…Id methods run filtered queries and cache single matches,
' and CreateCustomer posts new customers. Failures come back either as 0/-1 with LastErrorMessage
' set or as a thrown WarningException, depending on the method.
Option Explicit On

Imports RestSharp
Imports RestSharp.Authenticators
Imports RestSharp.Serializers
Imports RestSharp.Deserializers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports PELLANOR

Partial Public Class ElectronicVouchers
    Partial Public Class UniMicro

        ''' <summary>
        ''' Initial client credentials. RefreshConnectionInfo replaces them with the values from the
        ''' licence service whenever that call succeeds, so these only apply when it fails.
        ''' </summary>
        Private Shared mClientId As String = "<UNI-CLIENT-ID>"
        Private Shared mClientSecret As String = "<UNI-CLIENT-SECRET>"

        ''' <summary>
        ''' Redirect target for the portal authorization flow. Like the credentials above, it is
        ''' overwritten by a successful RefreshConnectionInfo.
        ''' </summary>
        Private Shared mAltalioRedirectUri As String = "https://portal.vendor.example/UniEconomy.aspx"

        ''' <summary>
        ''' Copies endpoint, credential and auth-path settings from the licence service into the
        ''' shared fields. If the service call throws, it returns False and leaves every field
        ''' unchanged, so callers keep whatever values were loaded last.
        ''' </summary>
        Private Shared Function RefreshConnectionInfo() As Boolean
            Dim l_GaldeRelServer As New no.galderel.galderellicence.GaldeRelLicence
            Dim l_ConnectionInfo As no.galderel.galderellicence.AccountingServerInfo

            ' Any exception from the web service call is swallowed here; the only sign of failure
            ' is the False result.
            Try
                l_ConnectionInfo = l_GaldeRelServer.GetAccoutingServerInfo("<LICENCE-SERVICE-KEY>")
            Catch ex As Exception
                Return False
            End Try

            ' This is a shared method, so these assignments change the settings for every
            ' instance. Connect may later replace mApiBaseUrl with a URL taken from the access
            ' token.
            mApiBaseUrl = l_ConnectionInfo.UniApiBaseUrl

            mUniAuthPath = l_ConnectionInfo.UniAuthPath
            mDnbAuthPath = l_ConnectionInfo.DnbAuthPath
            mSrAuthPath = l_ConnectionInfo.SrAuthPath
            mEikaAuthPath = l_ConnectionInfo.EikaAuthPath

            ' The client id, secret and token URI set here are the ones read later by
            ' GetAuthorizationToken and Connect.
            mClientId = l_ConnectionInfo.UniClient
            mRedirectUri = l_ConnectionInfo.UniRedirectUri
            mAltalioRedirectUri = l_ConnectionInfo.UniRedirectUriAltalio
            mClientSecret = l_ConnectionInfo.UniSecret
            mTokenUri = l_ConnectionInfo.UniTokenUri

            Return True
        End Function

        ''' <summary>
        ''' This overload is for the web portal flow. The portal redirects to mAltalioRedirectUri
        ''' and carries an encrypted state string. The Uri overload below uses the loopback redirect
        ''' instead.
        ''' </summary>
        Public Shared Function GetAuthorizationLink(value As AccountingJournalTypeEnum, returnEmail As String) As String
            Dim l_AuthPath As String
            Dim returnValue As String

            ' The Boolean result is ignored. If the refresh fails, the link is built from the
            ' values loaded previously.
            RefreshConnectionInfo()

            ' Picks the authorization path template for the selected journal type. Any type not
            ' listed falls back to the generic mUniAuthPath.
            Select Case value
                Case AccountingJournalTypeEnum.UniDNB
                    l_AuthPath = mDnbAuthPath
                Case AccountingJournalTypeEnum.UniSR
                    l_AuthPath = mSrAuthPath
                Case AccountingJournalTypeEnum.UniEika
                    l_AuthPath = mEikaAuthPath
                Case AccountingJournalTypeEnum.UniSbSor
                    l_AuthPath = mSbSorAuthPath
                Case Else
                    l_AuthPath = mUniAuthPath
            End Select

            ' A VB array declared with upper bound 3 holds four bytes, which is exactly what
            ' BitConverter.ToInt32 reads.
            Dim l_RandomBytes(3) As Byte
            Using l_Rng = Security.Cryptography.RandomNumberGenerator.Create()
                l_Rng.GetBytes(l_RandomBytes)
            End Using
            ' Masking with Integer.MaxValue clears the sign bit, so the nonce always lies between
            ' 0 and 2147483647. For example, bytes FF FF FF FF give -1, which becomes 2147483647.
            Dim l_Nonce As Integer = BitConverter.ToInt32(l_RandomBytes, 0) And Integer.MaxValue

            ' The state value is the return e-mail, the nonce and the licence number joined by
            ' tabs and then encrypted. Whoever decrypts it must split on the tab character, so an
            ' e-mail containing a tab would shift the fields.
            Dim l_Prm1 = Encrypting.Encrypt(returnEmail & vbTab & l_Nonce & vbTab & Setup.SharedLicenceNo, "<STATE-ENCRYPTION-KEY>")

            ' The template expects {0} for the client id, {1} for the URL-encoded redirect URI and
            ' {2} for the URL-encoded state. A template missing a placeholder drops that value,
            ' and a template with more than three placeholders makes String.Format throw.
            returnValue = String.Format(l_AuthPath, mClientId, HttpUtility.UrlEncode(mAltalioRedirectUri), HttpUtility.UrlEncode(l_Prm1))
            Return returnValue
        End Function

        ''' <summary>
        ''' Builds the same kind of link as the portal overload, but with mRedirectUri as the
        ''' redirect and a random GUID as the state. The result is returned as a Uri, so a malformed
        ''' template or base address throws UriFormatException.
        ''' </summary>
        Public Shared Function GetAuthorizationLink(value As AccountingJournalTypeEnum) As Uri
            Dim l_AuthPath As String
            Dim returnValue As String

            RefreshConnectionInfo()

            Select Case value
                Case AccountingJournalTypeEnum.UniDNB
                    l_AuthPath = mDnbAuthPath
                Case AccountingJournalTypeEnum.UniSR
                    l_AuthPath = mSrAuthPath
                Case AccountingJournalTypeEnum.UniEika
                    l_AuthPath = mEikaAuthPath
                Case AccountingJournalTypeEnum.UniSbSor
                    l_AuthPath = mSbSorAuthPath
                Case Else
                    l_AuthPath = mUniAuthPath
            End Select

            ' The GUID state is not stored anywhere in this code, so it is not checked when the
            ' redirect comes back.
            returnValue = String.Format(l_AuthPath, mClientId, HttpUtility.UrlEncode(mRedirectUri), HttpUtility.UrlEncode(Guid.NewGuid().ToString()))
            Return New Uri(returnValue)
        End Function
        ''' <summary>
        ''' Exchanges an authorization code for tokens and returns only the refresh token. It never
        ''' throws: every failure comes back as a string starting with "*Error* (", so callers must
        ''' test for that prefix before storing the result as a token.
        ''' </summary>
        Public Shared Function GetAuthorizationToken(value As AccountingJournalTypeEnum, code As String) As String
            Dim returnValue As String

            Using client = New System.Net.WebClient

                Try
                    client.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                    Dim values = New System.Collections.Specialized.NameValueCollection()

                    values.Add("grant_type", "authorization_code")
                    ' This sends mRedirectUri, the redirect used by the Uri overload of
                    ' GetAuthorizationLink. The call relies on mTokenUri and the credentials
                    ' already having been loaded by RefreshConnectionInfo, because this method
                    ' does not call it.
                    values.Add("redirect_uri", mRedirectUri)
                    values.Add("code", code)
                    values.Add("client_id", mClientId)
                    values.Add("client_secret", mClientSecret)

                    ' The response bytes are decoded with the system's default ANSI code page, not
                    ' UTF-8.
                    Dim response = System.Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, values))
                    client.Headers.Clear()

                    Dim token As JToken
                    ' An access token without a refresh token is treated as an error here, because
                    ' the refresh token is the only value this method returns.
                    If CType(JsonConvert.DeserializeObject(response), JObject).TryGetValue("refresh_token", token) Then returnValue = token.ToString() Else returnValue = "*Error* (no refresh_token)"

                Catch ex As System.Net.WebException
                    Dim responseText As String
                    ' When the server responded with an error status, its response body is used as
                    ' the error text. Without a response, for example when the connection fails,
                    ' the exception message is used instead.
                    If ex.Response IsNot Nothing Then
                        Using reader = New IO.StreamReader(ex.Response.GetResponseStream)
                            responseText = reader.ReadToEnd()
                        End Using
                    Else
                        responseText = ex.Message
                    End If

                    returnValue = "*Error* (" & responseText & ")"
                Catch ex As Exception
                    returnValue = "*Error* (" & ex.Message & ")"
                End Try
            End Using

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns Nothing when no authenticator has been assigned yet, rather than throwing.
        ''' </summary>
        Friend ReadOnly Property Bearer() As String
            Get
                Return mAuthenticator?.Bearer
            End Get
        End Property

        ''' <summary>
        ''' Builds the RestClient the first time it is used and then keeps it. Its base URL is fixed
        ''' at that moment, so a base URL change made later by Connect only takes effect if Connect
        ''' runs before the first request.
        ''' </summary>
        Private ReadOnly Property Client As RestClient
            Get
                If mClient Is Nothing Then
                    mClient = New RestClient(mApiBaseUrl)
                    mClient.Authenticator = mAuthenticator
                    ' Both the plain JSON content type and the "+json" suffix types are routed to
                    ' the Newtonsoft deserializer, so typed Execute calls can fill their Data from
                    ' either.
                    mClient.AddHandler("application/json", mNewtonsoftJsonDeserializer)
                    mClient.AddHandler("*+json", mNewtonsoftJsonDeserializer)
                End If
                Return mClient
            End Get
        End Property

        ''' <summary>
        ''' Trades a stored refresh token for a new access token and puts it on mAuthenticator as
        ''' the bearer. It returns the new refresh token, which the caller should persist in place
        ''' of the old one. It returns String.Empty if the server sent no new refresh token, and
        ''' Nothing on failure, with LastErrorMessage set.
        ''' </summary>
        Public Function Connect(RefreshToken As String) As String
            RefreshConnectionInfo()

            Dim client = New System.Net.WebClient

            client.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Dim values = New System.Collections.Specialized.NameValueCollection()

            ' The redirect_uri is sent with the refresh grant as well, using the same value as the
            ' code exchange.
            values.Add("grant_type", "refresh_token")
            values.Add("redirect_uri", mRedirectUri)
            values.Add("refresh_token", RefreshToken)
            values.Add("client_id", mClientId)
            values.Add("client_secret", mClientSecret)

            Dim response As String

            Try
                response = Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, values))
            Catch e As System.Net.WebException
                ' The message is cleared first, so a WebException without a readable response body
                ' leaves LastErrorMessage empty rather than showing an older error.
                LastErrorMessage = String.Empty
                If e.Response IsNot Nothing Then
                    Using errorResponse = e.Response.GetResponseStream()
                        If errorResponse IsNot Nothing Then
                            Using reader = New IO.StreamReader(errorResponse)
                                LastErrorMessage = reader.ReadToEnd()
                            End Using
                        End If
                    End Using
                End If
                Return Nothing
            End Try

            ' A response body that is not a JSON object makes this cast or parse throw; only the
            ' upload itself is inside the Try block.
            Dim jsonResponse As JObject = CType(JsonConvert.DeserializeObject(response), JObject)
            Dim token As JToken

            If jsonResponse.TryGetValue("access_token", token) Then
                Try
                    ' The access token is decoded as a JWT only to read its claims; no signature
                    ' check is done here. If decoding fails, the bearer is still set below.
                    Dim decoder = New System.IdentityModel.Tokens.Jwt.JwtSecurityToken(CType(token, String))
                    If decoder.Payload IsNot Nothing Then
                        Dim appFramework As String = Nothing
                        ' If the token carries a non-blank AppFramework claim, the API base
                        ' address is switched to that host.
                        If decoder.Payload.TryGetValue("AppFramework", appFramework) AndAlso Not String.IsNullOrWhiteSpace(appFramework) Then
                            mApiBaseUrl = appFramework & If(appFramework.EndsWith("/"), "api/", "/api/")
                        End If
                    End If
                Catch ex As Exception
                    'tror vi helst vil ignorere eventuelle feil her? burde egentlig logget også..
                End Try

                ' The bearer is set before the refresh token is read, so the instance is usable
                ' even when an empty string is returned.
                mAuthenticator.Bearer = token.ToString
                ' token is reused for the second lookup, so from this point it holds the refresh
                ' token rather than the access token.
                If jsonResponse.TryGetValue("refresh_token", token) Then Return token.ToString()
                Return String.Empty
            Else
                ' A successful HTTP call without an access_token is reported as a failure
                ' (Nothing), the same way as a transport error.
                LastErrorMessage = "Ingen access_token mottatt"
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Lists the companies the bearer can reach. It returns Nothing on any non-200 status, and
        ''' a 401 is reported as wrong credentials.
        ''' </summary>
        Public Function GetCompanies() As List(Of Company)
            Dim request As New RestRequest("init/companies")

            Dim response As IRestResponse(Of List(Of Company)) = Client.Execute(Of List(Of Company))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                Return response.Data
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return Nothing
            Else
                LastErrorMessage = "Søk på firmaer returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The company key is stored on the shared authenticator, so every later request through
        ''' Client is made in the context of that company.
        ''' </summary>
        Public Sub SetCompanyKey(companyKey As String)
            mAuthenticator.CompanyKey = companyKey
        End Sub

        ''' <summary>
        ''' Resolves a ledger account number to its internal ID. It returns 0 when no account
        ''' matches, and -1 for several matches, a missing body or an HTTP error. In each of these
        ''' cases LastErrorMessage explains why.
        ''' </summary>
        Public Function GetAccountId(accountNo As Integer) As Integer
            Dim CachedAccountId As Integer
            ' Only single, successful matches are cached. A lookup that found nothing is not
            ' remembered, so the next call queries the server again.
            If AccountCache.TryGetValue(accountNo, CachedAccountId) Then Return CachedAccountId

            Dim request As New RestRequest("biz/accounts")

            ' The number is placed in the filter without quotes. For example, 3000 produces
            ' "accountnumber eq 3000".
            request.AddQueryParameter("filter", "accountnumber eq " & accountNo)
            request.AddQueryParameter("select", "ID,AccountNumber")

            Dim response As IRestResponse(Of List(Of Account)) = Client.Execute(Of List(Of Account))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    ' Exactly one match is required, because an account number that is ambiguous
                    ' cannot be posted safely.
                    If response.Data.Count = 1 Then
                        AccountCache(accountNo) = CInt(response.Data(0).Id)
                        Return CInt(response.Data(0).Id)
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
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return -1
            Else
                LastErrorMessage = "Søk på konto returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Finds the ledger account linked to a customer ID. It uses the same 0/-1 convention as
        ''' GetAccountId but has no cache, so every call hits the server.
        ''' </summary>
        Public Function GetAccountIdForCustomer(customerId As Integer) As Integer
            Dim request As New RestRequest("biz/accounts")

            request.AddQueryParameter("filter", "CustomerId eq " & customerId)
            request.AddQueryParameter("select", "ID,AccountNumber")

            Dim response As IRestResponse(Of List(Of Account)) = Client.Execute(Of List(Of Account))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        Return CInt(response.Data(0).Id)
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
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return -1
            Else
                LastErrorMessage = "Søk på konto for kunde returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Resolves a VAT code to its internal ID and caches successful single matches in VatCache.
        ''' Not-found returns 0, and other failures return -1, with LastErrorMessage set.
        ''' </summary>
        Public Function GetVatId(vatCode As String) As Integer
            Dim request As New RestRequest("biz/vattypes")

            request.AddQueryParameter("filter", "VatCode eq " & vatCode)
            request.AddQueryParameter("select", "ID,VatCode")

            Dim retVal As Integer
            ' The request object above is built even on a cache hit, but it is only sent on a
            ' miss.
            If VatCache.TryGetValue(vatCode, retVal) Then
                Return retVal
            End If

            Dim response As IRestResponse(Of List(Of Vat)) = Client.Execute(Of List(Of Vat))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        VatCache(vatCode) = CInt(response.Data(0).Id)
                        Return CInt(response.Data(0).Id)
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
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return -1
            Else
                LastErrorMessage = "Søk på mvakode returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Resolves a project number to its ID and caches the result. Unlike the account and VAT
        ''' lookups, every failure here throws a WarningException instead of returning a sentinel,
        ''' so callers never receive 0 or -1.
        ''' </summary>
        Public Function GetProjectId(projectNumber As Long) As Long
            Dim CachedProjectId As Long
            If ProjectCache.TryGetValue(projectNumber, CachedProjectId) Then Return CachedProjectId

            Dim request As New RestRequest("biz/projects")

            request.AddQueryParameter("filter", "ProjectNumber eq " & projectNumber)
            request.AddQueryParameter("select", "ID,ProjectNumber")

            Dim response As IRestResponse(Of List(Of Project)) = Client.Execute(Of List(Of Project))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        ProjectCache(projectNumber) = response.Data(0).Id
                        Return response.Data(0).Id
                    ElseIf response.Data.Count = 0 Then
                        ' Not-found is treated as an error here, whereas the account lookups
                        ' return 0 for the same case.
                        Throw New ComponentModel.WarningException(String.Format("Fant ikke prosjekt {0} i Uni Economy", projectNumber))
                    Else
                        Throw New ComponentModel.WarningException(String.Format("Søk på prosjekt {0} fikk flere treff i Uni Economy!", projectNumber))
                    End If
                Else
                    Throw New ComponentModel.WarningException("Søk på prosjekt i Uni Economy returnerte ingenting")
                End If
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Throw New ComponentModel.WarningException("Feil brukernavn eller passord for Uni Eonomy")
            Else
                Throw New ComponentModel.WarningException("Søk på prosjekt returnerte error: " & response.StatusCode & " " & response.StatusDescription)
            End If
        End Function

        ''' <summary>
        ''' Department lookup following the same cache-then-query pattern as GetProjectId, and
        ''' throwing WarningException on every failure.
        ''' </summary>
        Public Function GetDepartmentId(departmentNumber As Long) As Long
            Dim cachedDepartmentid As Long
            If DepartmentCache.TryGetValue(departmentNumber, cachedDepartmentid) Then Return cachedDepartmentid

            Dim request As New RestRequest("biz/departments")

            request.AddQueryParameter("filter", "DepartmentNumber eq " & departmentNumber)
            request.AddQueryParameter("select", "ID,DepartmentNumber")

            Dim response As IRestResponse(Of List(Of Department)) = Client.Execute(Of List(Of Department))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        DepartmentCache(departmentNumber) = response.Data(0).Id
                        Return response.Data(0).Id
                    ElseIf response.Data.Count = 0 Then
                        Throw New ComponentModel.WarningException(String.Format("Fant ikke avdeling {0} i Uni Economy", departmentNumber))
                    Else
                        Throw New ComponentModel.WarningException(String.Format("Søk på avdeling {0} fikk flere treff i Uni Economy!", departmentNumber))
                    End If
                Else
                    Throw New ComponentModel.WarningException("Søk på avdeling i Uni Economy returnerte ingenting")
                End If
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Throw New ComponentModel.WarningException("Feil brukernavn eller passord for Uni Eonomy")
            Else
                Throw New ComponentModel.WarningException("Søk på avdeling returnerte error: " & response.StatusCode & " " & response.StatusDescription)
            End If

        End Function

        ''' <summary>
        ''' Looks up an entry of the fifth dimension by its Number and caches single matches. It
        ''' throws WarningException on zero matches, several matches, a missing body or an HTTP
        ''' error.
        ''' </summary>
        Public Function GetDimension5Id(number As Long) As Long
            Dim cachedId As Long
            If Dimension5Cache.TryGetValue(number, cachedId) Then Return cachedId

            Dim request As New RestRequest("biz/Dimension5")

            request.AddQueryParameter("filter", "Number eq " & number)
            request.AddQueryParameter("select", "ID,Number")

            Dim response As IRestResponse(Of List(Of Dimension5)) = Client.Execute(Of List(Of Dimension5))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        Dimension5Cache(number) = response.Data(0).Id
                        Return response.Data(0).Id
                    ElseIf response.Data.Count = 0 Then
                        Throw New ComponentModel.WarningException(String.Format("Fant ikke dimensjon5 {0} i Uni Economy", number))
                    Else
                        Throw New ComponentModel.WarningException(String.Format("Søk på dimensjon5 {0} fikk flere treff i Uni Economy!", number))
                    End If
                Else
                    Throw New ComponentModel.WarningException("Søk på dimensjon5 i Uni Economy returnerte ingenting")
                End If
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Throw New ComponentModel.WarningException("Feil brukernavn eller passord for Uni Eonomy")
            Else
                Throw New ComponentModel.WarningException("Søk på dimensjon5 returnerte error: " & response.StatusCode & " " & response.StatusDescription)
            End If

        End Function


        ''' <summary>
        ''' Resolves a customer number to its internal ID without caching. It returns 0 when the
        ''' customer is not found, which callers can use to decide whether to create it, and -1 on
        ''' other failures.
        ''' </summary>
        Public Function GetCustomerId(customerNo As Long) As Long
            Dim request As New RestRequest("biz/customers")

            request.AddQueryParameter("filter", "CustomerNumber eq " & customerNo)
            request.AddQueryParameter("select", "ID")

            Dim response As IRestResponse(Of List(Of Customer)) = Client.Execute(Of List(Of Customer))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        ' ID is read through .Value, so a matching record without an ID throws
                        ' InvalidOperationException instead of returning a sentinel.
                        Return response.Data(0).ID.Value
                    ElseIf response.Data.Count = 0 Then
                        LastErrorMessage = String.Format("Fant ikke kunde {0}", customerNo)
                        Return 0
                    Else
                        LastErrorMessage = String.Format("Søk på kunde {0} fikk flere treff!", customerNo)
                        Return -1
                    End If
                Else
                    LastErrorMessage = "Søk på kunde returnerte ingenting"
                    Return -1
                End If
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                LastErrorMessage = "Feil brukernavn eller passord"
                Return -1
            Else
                LastErrorMessage = "Søk på kunde feilet: " & response.StatusCode & " " & response.StatusDescription
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Posts a new customer and returns the record the server sends back. Every non-success
        ''' status throws WarningException: a 401 throws a short login message, and other errors
        ''' throw either the server's own messages or a generic status line.
        ''' </summary>
        Public Function CreateCustomer(value As Customer) As Customer
            Dim request As New RestRequest("biz/customers", Method.POST)
            ' Serializing the body with the same Newtonsoft instance that reads responses keeps
            ' the outgoing JSON consistent with how replies are parsed.
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)

            Dim response As IRestResponse(Of Customer) = Client.Execute(Of Customer)(request)
            ' Both 200 and 201 count as success, because a create call may answer with either.
            If response.StatusCode = Net.HttpStatusCode.OK OrElse
                    response.StatusCode = Net.HttpStatusCode.Created Then
                Return response.Data
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then Throw New ComponentModel.WarningException("Login feilet")
                Dim returnMessage As ErrorResponse
                ' A body that cannot be parsed as ErrorResponse is ignored here. The code then
                ' falls through to the generic status message below.
                Try
                    returnMessage = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Exception
                End Try

                ' The top-level Message comes first, followed by each line from Messages. If the
                ' combined list is empty, the generic status exception further down is thrown
                ' instead.
                If returnMessage IsNot Nothing Then
                    Dim MessageList As New List(Of String)
                    If Not String.IsNullOrWhiteSpace(returnMessage.Message) Then MessageList.Add(returnMessage.Message)
                    If returnMessage.Messages IsNot Nothing Then
                        For Each returnLine In returnMessage.Messages
                            MessageList.Add(returnLine.ln)
                        Next
                    End If
                    If MessageList.Count > 0 Then Throw New ComponentModel.WarningException("Feil ved oppretting av kunde: " & vbCrLf & Join(MessageList.ToArray(), vbCrLf))
                End If

                ' The fallback names the customer number and the numeric status. For example, a
                ' 400 Bad Request for customer 1001 gives "Feil ved oppretting av kunde 1001: 400
                ' Bad Request".
                Throw New ComponentModel.WarningException("Feil ved oppretting av kunde " & value.CustomerNumber & ": " & CInt(response.StatusCode) & " " & response.StatusDescription)
            End If

        End Function


    End Class

End Class
