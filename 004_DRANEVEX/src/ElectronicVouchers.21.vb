' Wraps the remote accounting service's OAuth sign-in and REST API, and declares the JSON shapes
' exchanged with it and the line shape of another service's outgoing invoice vouchers. A shared
' constructor first tries to load client credentials and endpoints from a licence web service,
' keeping the built-in defaults if that call fails. Sign-in has two steps: an authorization link
' sends the user to the provider, and the code that comes back is exchanged for a refresh token.
' An instance then calls Connect with that refresh token to put an access token on its RestClient,
' and SetCompanySlug must be called before the contact and journal-entry calls, which put the slug
' into their paths. Each REST method maps 401 and 403 to fixed messages and otherwise tries to
' read the service's error body, raising a WarningException either way.
Imports System.IO
Imports System.Net
Imports System.Text
Imports DRANEVEX.Utility
Imports PELLANOR
Imports C1.C1Excel
Imports RestSharp
Imports RestSharp.Authenticators
Imports DRANEVEX.Setup
Imports System.Collections.Specialized
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel


Partial Public Class ElectronicVouchers

    Partial Public Class PowerOfficeGo
        Partial Public Class OutgoingInvoiceVoucher

            Public Property lines As List(Of OutgoingInvoiceVoucherLine)
            Public Property description As String
        End Class

        Public Class OutgoingInvoiceVoucherLine
            Public Property accountCode As Integer

            Public Property amount As Decimal

            Public Property departmentCode As String

            Public Property description As String

            Public Property externalImportLineReference As String

            Public Property projectCode As String
            Public Property vatCode As String

            ''' <summary>
            ''' Escaped in brackets because Date is a Visual Basic keyword; nullable so a line can
            ''' be left without a date of its own.
            ''' </summary>
            Public Property [date] As Date?

        End Class

    End Class

    Partial Public Class Fiken
        ''' <summary>
        ''' Defaults used when the licence lookup in the shared constructor fails; a successful
        ''' lookup replaces all seven of these fields.
        ''' </summary>
        Private Shared mClientId As String = "YOUR_FIKEN_CLIENT_ID"
        Private Shared mClientSecret As String = "YOUR_FIKEN_CLIENT_SECRET"
        Private Shared mApiBaseUrl As String = My.Settings.FikenUrl & "api/v2"
        ''' <summary>
        ''' Format string filled by both GetAuthorizationLink overloads: {0} client id, {1}
        ''' URL-encoded redirect URI, {2} URL-encoded state.
        ''' </summary>
        Private Shared mAuthPath As String = "https://fiken.no/oauth/authorize?response_type=code&client_id={0}&redirect_uri={1}&state={2}"
        Private Shared mTokenUri As String = My.Settings.FikenUrl & "oauth/token"
        Private Shared mRedirectUri As String = "https://127.0.0.1"
        Private Shared mAltalioRedirectUri As String = "https://portal.example/Fiken.aspx"

        ''' <summary>
        ''' Built per instance from mApiBaseUrl; the shared constructor runs before the first
        ''' instance is created, so this client gets any base URL loaded from the licence service.
        ''' </summary>
        Private mClient As New RestClient(mApiBaseUrl)
        ''' <summary>
        ''' Set only by SetCompanySlug and substituted into the {companySlug} path segment of the
        ''' contact and journal-entry requests, so it must be set before those calls.
        ''' </summary>
        Private mCompanySlug As String
        ''' <summary>
        ''' Filled by Connect when the token request fails; the REST methods report their errors by
        ''' throwing instead.
        ''' </summary>
        Public LastErrorMessage As String

        Shared Sub New()
            With New no.galderel.galderellicence.GaldeRelLicence
                Dim accServerInfo As no.galderel.galderellicence.AccountingServerInfo
                ' Any failure here, network errors included, leaves every default in place,
                ' because the Return skips all the assignments below.
                Try
                    accServerInfo = .GetAccoutingServerInfo("LICENCE_SERVICE_KEY")
                Catch ex As Exception
                    'No need to handle or log in this case, we will just use default values
                    Return
                End Try
                mClientId = accServerInfo.FikenClient
                mClientSecret = accServerInfo.FikenSecret
                mApiBaseUrl = accServerInfo.FikenApiBaseUrl
                mAuthPath = accServerInfo.FikenAuthPath
                mTokenUri = accServerInfo.FikenTokenUri
                mRedirectUri = accServerInfo.FikenRedirectUri
                mAltalioRedirectUri = accServerInfo.FikenRedirectUriAltalio
            End With
        End Sub


        Public Shared Function GetAuthorizationLink(returnEmail As String) As String
            ' Joins the return email, a random number and the shared licence number with tabs and
            ' encrypts the result; the random part makes two links for the same email differ.
            Dim state = PELLANOR.Encrypting.Encrypt(returnEmail & vbTab & New Random().[Next]() & vbTab & Setup.SharedLicenceNo, "STATE_ENCRYPTION_KEY")
            ' Uses the portal redirect URI, whereas the parameterless overload redirects to the
            ' local address.
            Dim link = String.Format(mAuthPath, mClientId, System.Web.HttpUtility.UrlEncode(mAltalioRedirectUri), System.Web.HttpUtility.UrlEncode(state))
            Return link
        End Function

        Public Shared Function GetAuthorizationLink() As Uri
            ' State is a fresh GUID instead of encrypted data, and the link comes back as a Uri
            ' rather than a string.
            Dim link = String.Format(mAuthPath, mClientId, System.Web.HttpUtility.UrlEncode(mRedirectUri), Guid.NewGuid().ToString())
            Return New Uri(link)
        End Function


        ''' <summary>
        ''' Exchanges an authorization code for a refresh token and discards the access token in the
        ''' response. Failures do not throw: the result is a string starting with *Error* holding
        ''' the server's error body or the exception message, so callers must test for that prefix
        ''' before storing the result.
        ''' </summary>
        Public Shared Function GetAuthorizationToken(code As String) As String
            Using client = New WebClient()
                Try

                    client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"

                    ' HTTP Basic credentials are the Base64 of clientId:clientSecret in ASCII; for
                    ' example, id a with secret b gives YTpi.
                    client.Headers.Add(HttpRequestHeader.Authorization,
                                       "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes((mClientId & (":" & mClientSecret)))))

                    Dim values As New NameValueCollection()
                    values.Add("grant_type", "authorization_code")
                    values.Add("redirect_uri", mRedirectUri)
                    values.Add("code", code)

                    ' The response bytes are decoded with the system's default ANSI code page.
                    Dim json As String = Encoding.Default.GetString(client.UploadValues(mTokenUri, values))
                    client.Headers.Clear()

                    Dim resp As JObject = JsonConvert.DeserializeObject(json)

                    Dim val As JToken
                    ' A successful body without refresh_token yields the fixed error string, not
                    ' an exception.
                    If resp.TryGetValue("refresh_token", val) Then
                        Return val.ToString
                    End If

                    Return "*Error* (no refresh_token)"

                Catch ex As WebException
                    ' Uses the error response body when the server answered, and keeps the
                    ' exception text when no response arrived, such as on a connection failure.
                    Dim jsonError As String = ex.Message
                    If ex.Response IsNot Nothing Then
                        Using reader = New StreamReader(ex.Response.GetResponseStream())
                            jsonError = reader.ReadToEnd()
                        End Using
                    End If
                    Return "*Error* (" & jsonError & ")"

                Catch ex As Exception
                    Return "*Error* (" & ex.Message & ")"

                End Try
            End Using
        End Function


        ''' <summary>
        ''' Raw access token stored by the last successful Connect; Nothing until then.
        ''' </summary>
        Private mBearer As String
        Friend ReadOnly Property Bearer As String
            Get
                Return mBearer
            End Get
        End Property

        ''' <summary>
        ''' Trades a refresh token for a new access token and installs it on mClient, so Connect
        ''' must succeed before any REST method here. Returns the refresh token sent back for the
        ''' next call, an empty string if the response has none, or Nothing on failure with
        ''' LastErrorMessage set. Only WebException is caught; other errors propagate to the caller.
        ''' </summary>
        Public Function Connect(RefreshToken As String) As String
            Dim client = New WebClient

            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"

            client.Headers.Add(HttpRequestHeader.Authorization,
                               "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes((mClientId & (":" & mClientSecret)))))

            Dim values = New NameValueCollection()
            values.Add("grant_type", "refresh_token")
            values.Add("redirect_uri", mRedirectUri)
            values.Add("refresh_token", RefreshToken)

            Dim json As String
            Try
                json = Encoding.Default.GetString(client.UploadValues(mTokenUri, values))
            Catch ex As WebException
                ' Cleared first so that a failure without a readable body leaves an empty message
                ' rather than an older one.
                LastErrorMessage = String.Empty
                If ex.Response IsNot Nothing Then
                    Using stream = ex.Response.GetResponseStream
                        If stream IsNot Nothing Then
                            Using reader As New StreamReader(stream)
                                LastErrorMessage = reader.ReadToEnd()
                            End Using
                        End If
                    End Using
                End If
                Return Nothing
            End Try

            Dim resp As JObject = JsonConvert.DeserializeObject(json)

            Dim val As JToken
            If resp.TryGetValue("access_token", val) Then

                ' JwtAuthenticator adds an Authorization Bearer header to every later request made
                ' through mClient.
                mClient.Authenticator = New JwtAuthenticator(val.ToString)
                mBearer = val.ToString

                If resp.TryGetValue("refresh_token", val) Then
                    Return val.ToString
                End If
                Return String.Empty
            Else
                LastErrorMessage = "Ingen access_token mottatt"
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' Lists the companies the token can reach. Only status 200 returns data; 401 and 403 throw
        ''' fixed messages, and any other status throws with the service's error and description if
        ''' the body parses, or else with the HTTP status.
        ''' </summary>
        Public Function GetCompanies() As List(Of Company)
            Dim request As New RestRequest("companies", Method.GET)
            Dim response = mClient.Execute(Of List(Of Company))(request)

            If response.StatusCode = HttpStatusCode.OK Then
                Return response.Data
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException($"Login feilet ved forsøk på å søke etter tilgjengelige firmaer")
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WarningException($"Ikke not rettigheter ved forsøk på å søke etter tilgjengelige firmaer")

            Else
                Dim errorResp As ErrorResponse
                ' A body that is not valid JSON is ignored so the status message below is used; an
                ' empty body, as when no response arrived and StatusCode is 0, deserializes to
                ' Nothing with the same outcome.
                Try
                    errorResp = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Exception
                End Try
                If errorResp IsNot Nothing Then
                    Throw New WarningException($"Feil ved forsøk på å søke etter tilgjengelige firmaer. Melding fra Fiken: {errorResp.error} - {errorResp.error_description}")
                End If

                Throw New WarningException($"Feil ved forsøk på å søke etter tilgjengelige firmaer. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
            End If
        End Function

        ''' <summary>
        ''' Stores the slug for the company-scoped paths without any check on its value.
        ''' </summary>
        Public Sub SetCompanySlug(companySlug As String)
            mCompanySlug = companySlug
        End Sub

        ''' <summary>
        ''' Searches customer contacts by member number. Exactly one match returns its
        ''' customerAccountCode, no match returns an empty string, and two or more matches throw, so
        ''' with member number 1001 matching two contacts the caller gets an exception, not a code.
        ''' </summary>
        Public Function GetCustomerAccountCode(memberNumber As Long) As String
            Dim request As New RestRequest("/companies/{companySlug}/contacts", Method.GET)
            request.AddUrlSegment("companySlug", mCompanySlug)
            request.AddQueryParameter("memberNumber", memberNumber)
            request.AddQueryParameter("customer", "true")
            Dim response = mClient.Execute(Of List(Of Customer))(request)

            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        Return response.Data(0).customerAccountCode
                    ElseIf response.Data.Count = 0 Then
                        Return String.Empty
                    Else
                        Throw New WarningException($"Søk på kunde med medlemsnr {memberNumber} fikk flere treff!")
                    End If
                Else
                    ' When a 200 body yields no list, Data is Nothing and this branch throws.
                    Throw New WarningException("Søk på kunde returnerte ingenting")
                End If

            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException($"Login feilet ved forsøk på å søke etter kunde")
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WarningException($"Ikke not rettigheter ved forsøk på å søke etter kunde")
            Else
                Dim errorResp As ErrorResponse
                Try
                    errorResp = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Exception
                End Try
                If errorResp IsNot Nothing Then
                    Throw New WarningException($"Feil ved forsøk på å søke etter kunde. Melding fra Fiken: {errorResp.error} - {errorResp.error_description}")
                End If

                Throw New WarningException($"Feil ved forsøk på å søke etter kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
            End If
        End Function


        ''' <summary>
        ''' Maps a local customer onto a contact flagged as customer and posts it. It returns True
        ''' on 201 Created and throws a WarningException on every other status, so it never returns
        ''' False. value.MailingCountry must not be Nothing, because its Name is read.
        ''' </summary>
        Public Function CreateCustomer(value As DRANEVEX.Customer) As Boolean
            Dim fikenCustomer As New Fiken.Customer
            fikenCustomer.customer = True
            ' The local customer number becomes the memberNumber that GetCustomerAccountCode
            ' searches on.
            fikenCustomer.memberNumber = value.CustomerNo
            fikenCustomer.name = value.Name
            fikenCustomer.email = value.Email
            fikenCustomer.organizationNumber = value.CompanyNo
            fikenCustomer.phoneNumber = value.Telephone
            ' address needs no creation here, because Customer initializes it with a new Address.
            fikenCustomer.address.streetAddress = value.MailingAddress
            fikenCustomer.address.streetAddressLine2 = value.MailingAddress2
            fikenCustomer.address.postCode = value.MailingZip
            fikenCustomer.address.city = value.MailingCity
            fikenCustomer.address.country = value.MailingCountry.Name

            Dim request As New RestRequest("/companies/{companySlug}/contacts", Method.POST)
            request.AddUrlSegment("companySlug", mCompanySlug)
            request.AddJsonBody(fikenCustomer)

            Dim response = mClient.Execute(request)

            If response.StatusCode = HttpStatusCode.Created Then
                Return True

            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException($"Login feilet ved forsøk på å opprette kunde")
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WarningException($"Ikke not rettigheter ved forsøk på å opprette kunde")
            Else
                Dim errorResp As ErrorResponse
                Try
                    errorResp = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Exception
                End Try
                If errorResp IsNot Nothing Then
                    Throw New WarningException($"Feil ved forsøk på å opprette kunde. Melding fra Fiken: {errorResp.error} - {errorResp.error_description}")
                End If

                Throw New WarningException($"Feil ved forsøk på å opprette kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
            End If


        End Function

        ''' <summary>
        ''' Posts one journal entry request to the company's generalJournalEntries path; it returns
        ''' True only on 201 Created and throws for every other status.
        ''' </summary>
        Public Function PostVouchers(value As GeneralJournalEntryRequest) As Boolean
            Dim request As New RestRequest("/companies/{companySlug}/generalJournalEntries", Method.POST)
            request.AddUrlSegment("companySlug", mCompanySlug)
            request.AddJsonBody(value)
            Dim response = mClient.Execute(request)

            If response.StatusCode = HttpStatusCode.Created Then
                Return True

            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException($"Login feilet ved forsøk på å opprette bunt")
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WarningException($"Ikke nok rettigheter ved forsøk på å opprette bunt")
            Else
                Dim errorResp As List(Of PostErrorResponse)
                Dim errorResp2 As ErrorResponse
                Try
                    ' The error body is first read as a list of messages with log references. If
                    ' that parse throws, it is read as a single error object, and if that fails
                    ' too the raw body is shown. For example, a body that is one JSON object makes
                    ' the list parse throw and is reported through error and error_description.
                    errorResp = JsonConvert.DeserializeObject(Of List(Of PostErrorResponse))(response.Content)
                Catch ex As Exception
                    Try
                        errorResp2 = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                    Catch ex2 As Exception
                    End Try

                    If errorResp2 IsNot Nothing Then
                        ' Visual Basic strings have no escape sequences, so the literal
                        ' backslash-n text is swapped for Environment.NewLine.
                        Throw New WarningException(
                            $"Feil ved forsøk på å opprette bunt. Melding fra Fiken:\n{errorResp2.error} ({errorResp2.error_description})".Replace(
                                "\n", Environment.NewLine))
                    End If
                    Throw New WarningException(
                        $"Feil ved forsøk på å opprette bunt. Retur fra Fiken:\n{response.Content}".Replace("\n",
                                                                                                            Environment.
                                                                                                                NewLine))
                End Try
                ' A list that parsed but is empty, or a Nothing result, falls through to the
                ' status-based message.
                If errorResp IsNot Nothing AndAlso errorResp.Count > 0 Then
                    If errorResp.Count = 1 Then
                        Throw New WarningException(
                            $"Feil ved forsøk på å opprette bunt. Melding fra Fiken:\n{errorResp(0).message} ({errorResp(0).logref})".Replace(
                                "\n",
                                Environment.
                                    NewLine))
                    Else
                        Dim s As String = String.Empty
                        For Each er In errorResp
                            ' Each entry is prefixed with a line break, so the combined text after
                            ' the colon starts on a new line and lists one message per line.
                            s &= $"\n{er.message} ({er.logref})".Replace("\n", Environment.NewLine)
                        Next
                        Throw New WarningException($"Feil ved forsøk på å opprette bunt. Meldinger fra Fiken: {s}")
                    End If
                End If

                Throw New WarningException(
                    $"Feil ved forsøk på å opprette bunt. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
            End If
        End Function

        ''' <summary>
        ''' Serialized as the nested address of a contact, so these lowercase property names become
        ''' the JSON field names.
        ''' </summary>
        Public Class Address
            Public Property streetAddress As String
            Public Property streetAddressLine2 As String
            Public Property city As String
            Public Property postCode As String
            Public Property country As String
        End Class

        ''' <summary>
        ''' Used both to read search results and to post new contacts; CreateCustomer leaves
        ''' contactId and customerAccountCode unset.
        ''' </summary>
        Public Class Customer
            Public Property contactId As Long?
            Public Property name As String
            Public Property email As String
            Public Property organizationNumber As String
            Public Property phoneNumber As String
            Public Property memberNumber As Long?
            Public Property customerAccountCode As String
            Public Property customer As Boolean
            Public Property address As Address = New Address
        End Class

        ''' <summary>
        ''' slug identifies the company in the companies/{companySlug} paths once it is passed to
        ''' SetCompanySlug.
        ''' </summary>
        Public Class Company
            Public Property name As String
            Public Property slug As String
            Public Property organizationNumber As String
            Public Property hasApiAccess As Boolean
        End Class

        ''' <summary>
        ''' amount is a whole 64-bit number and the VAT codes are nullable integers, while both
        ''' accounts are strings.
        ''' </summary>
        Public Class JournalEntryLine
            Public Property amount As Int64
            Public Property debitAccount As String
            Public Property debitVatCode As Int32?
            Public Property creditAccount As String
            Public Property creditVatCode As Int32?
        End Class

    End Class

End Class
