' Gives the back office two integration surfaces. Under BusinessNXT sit plain serializable shapes:
' operation wrappers such as batch_create hold an AffectedRows count plus an item array, and list
' wrappers hold an ItemList. Systima is an OAuth client for the online accounting service. Its
' static helpers build the login link and exchange the returned code for a refresh token. An
' instance's Connect then trades that refresh token for an access token, which authenticates the
' instance's RestClient. After SetCompanySlug picks a company, the customer lookup and creation
' calls address that company's contacts, and any response other than HTTP 200 becomes a
' WarningException.
Imports System.Net
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports System.Web

Partial Public Class ElectronicVouchers

    Partial Public Class BusinessNXT 'http://static.staffware.net/Files/documents/BlueEyeAPIGuide.pdf

        Partial Public Class AssociateCreation
            ''' <summary>
            ''' The property name is the JSON key this wrapper binds to, so a body shaped like
            ''' {associate_create: {affectedRows, items}} deserializes straight into it; the batch
            ''' and voucher wrappers below follow the same pattern.
            ''' </summary>
            Public Property associate_create As AffectedRows(Of Associate)
        End Class

        Public Class BatchCreation
            Public Property batch_create As AffectedRows(Of Batch)
        End Class

        Public Class BatchDeletion
            Public Property batch_delete As AffectedRows(Of Batch)
        End Class

        Public Class VoucherCreation
            Public Property voucher_create As AffectedRows(Of Voucher)
        End Class

        ''' <summary>
        ''' Generic result of a create or delete: affectedRows is the reported count and items holds
        ''' the returned rows, typed by T.
        ''' </summary>
        Public Class AffectedRows(Of T)
            Public Property affectedRows As Integer
            Public Property items As T()
        End Class

        Public Class AssociateList
            Public Property associate As ItemList(Of Associate)
        End Class

        ''' <summary>
        ''' List result holding only the items array; AssociateList nests it under the associate
        ''' key.
        ''' </summary>
        Public Class ItemList(Of T)
            Public Property items As T()
        End Class

        Public Class Batch
            Public Property batchNo As Integer
        End Class

        ''' <summary>
        ''' One voucher line posting amountDomestic between a debit and a credit account, each with
        ''' its own tax code. Dates are Integer rather than DateTime, so whatever builds a Voucher
        ''' must supply them already encoded.
        ''' </summary>
        Public Class Voucher
            Public Property batchNo As Integer
            Public Property voucherNo As Integer
            Public Property voucherType As Integer
            Public Property text As String
            Public Property debitAccountNo As Integer
            Public Property debitTaxCode As Integer
            Public Property creditAccountNo As Integer
            Public Property creditTaxCode As Integer
            Public Property amountDomestic As Decimal
            Public Property voucherDate As Integer
            Public Property valueDate As Integer
            Public Property invoiceNo As String
            Public Property cid As String
            Public Property crossReference As String
            Public Property dueDate As Integer
            Public Property orgUnit1 As Integer
            Public Property orgUnit2 As Integer
            Public Property orgUnit4 As Integer
        End Class

        ''' <summary>
        ''' customerNo is Long while the other numeric IDs are Integer, so customer numbers beyond
        ''' the Integer range still fit.
        ''' </summary>
        Public Class Associate
            Public Property customerNo As Long
            Public Property name As String
            Public Property companyNo As String
            Public Property addressLine1 As String
            Public Property addressLine2 As String
            Public Property postCode As String
            Public Property postalArea As String
            Public Property phone As String
            Public Property mobilePhone As String
            Public Property emailAddress As String
        End Class

    End Class

    Partial Public Class Systima

        ''' <summary>
        ''' Shared OAuth and endpoint settings used by every instance; the client id and secret go
        ''' into the JSON body of both token requests.
        ''' </summary>
        Private Shared mClientId As String = "<SYSTIMA_CLIENT_ID>"
        Private Shared mClientSecret As String = "<SYSTIMA_CLIENT_SECRET>"
        Private Shared mApiBaseUrl As String = "https://api-systima.azurewebsites.net/api-external"
        Private Shared mAuthPath As String = "https://app.systima.no/oauth/login?clientId={0}&redirect_uri={1}&state={2}"
        Private Shared mTokenUri As String = "https://api-systima.azurewebsites.net/api-external/token"
        Private Shared mRedirectUri As String = "https://portal.example/Systima"
        Private Shared mAltalioRedirectUri As String = "https://portal.example/Systima"

        ''' <summary>
        ''' Each instance owns its own RestClient, and Connect attaches the bearer authenticator to
        ''' it, so requests made before a successful Connect carry no token.
        ''' </summary>
        Private mClient As New RestClient(mApiBaseUrl)

        Shared Sub New()
            Dim ws As New no.galderel.galderellicence.GaldeRelLicence()
            Try
                Dim info = ws.GetAccoutingServerInfo("<LICENCE_SERVICE_KEY>")
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Builds the login link. Its state value joins the return email, a random number and the
        ''' shared licence number with tabs, then encrypts the result, so the redirect handler can
        ''' recover who started the flow. The random part makes two links for the same email differ,
        ''' and both the redirect URI and the state are URL-encoded because they travel as query
        ''' parameters.
        ''' </summary>
        Public Shared Function GetAuthorizationLink(returnEmail As String) As String
            Dim state As String = PELLANOR.Encrypting.Encrypt(returnEmail & vbTab & New Random().Next() & vbTab & Setup.SharedLicenceNo, "<STATE_ENCRYPTION_KEY>")
            Return String.Format(mAuthPath, mClientId, System.Web.HttpUtility.UrlEncode(mAltalioRedirectUri), System.Web.HttpUtility.UrlEncode(state))
        End Function

        ''' <summary>
        ''' Overload for a direct login: state is a fresh GUID instead of encrypted data, and the
        ''' redirect uses mRedirectUri.
        ''' </summary>
        Public Shared Function GetAuthorizationLink() As Uri
            Dim url As String = String.Format(mAuthPath, mClientId, System.Web.HttpUtility.UrlEncode(mRedirectUri), Guid.NewGuid.ToString())
            Return New Uri(url)
        End Function

        ''' <summary>
        ''' Exchanges an authorization code for a refresh token by posting JSON to the token
        ''' endpoint. Failures inside the Try come back as a string starting with *Error*, holding
        ''' the server's response body or the exception message. Callers must therefore check for
        ''' that prefix before storing the result as a token.
        ''' </summary>
        Public Shared Function GetAuthorizationToken(code As String) As String
            Using web As New WebClient
                Try
                    web.Headers(HttpRequestHeader.ContentType) = "application/json"

                    Dim payload As New Dictionary(Of String, String)
                    payload.Add("grantType", "authorization_code")
                    payload.Add("redirectUri", mRedirectUri)
                    payload.Add("code", code)
                    payload.Add("clientId", mClientId)
                    payload.Add("clientSecret", mClientSecret)

                    Dim body As String = JsonConvert.SerializeObject(payload)
                    Dim result As String = web.UploadString(mTokenUri, body)
                    web.Headers.Clear()

                    Dim o As JObject = JsonConvert.DeserializeObject(result)
                    Dim refreshToken As JToken
                    ' A successful response without refreshToken is also reported as an error
                    ' string rather than as an empty token.
                    If o.TryGetValue("refreshToken", refreshToken) Then
                        Return refreshToken.ToString
                    End If

                    Return "*Error* (no refreshToken)"

                Catch ex1 As WebException
                    Dim errorText As String
                    If ex1.Response Is Nothing Then
                        Return "*Error* (" & ex1.Message & ")"
                    End If
                    ' When the server answered, its response body is returned in place of the
                    ' generic WebException message.
                    Using reader As New IO.StreamReader(ex1.Response.GetResponseStream)
                        errorText = reader.ReadToEnd
                    End Using
                    Return "*Error* (" & errorText & ")"

                Catch ex As Exception
                    Return "*Error* (" & ex.Message & ")"

                End Try
            End Using
        End Function

        ''' <summary>
        ''' Set only on Connect's failure paths; a later successful Connect leaves the old text in
        ''' place, so read it only after Connect returns Nothing.
        ''' </summary>
        Public LastErrorMessage As String

        Private mBearer As String
        ''' <summary>
        ''' Exposes to the same assembly the access token that Connect stored.
        ''' </summary>
        Friend ReadOnly Property Bearer As String
            Get
                Return mBearer
            End Get
        End Property

        ''' <summary>
        ''' Trades a stored refresh token for an access token and must run before GetCompanies or
        ''' the customer calls. It returns the rotated refresh token, an empty string when an access
        ''' token arrived without a new refresh token, or Nothing on failure with LastErrorMessage
        ''' filled. Only WebException is caught, so an unparsable success body still throws.
        ''' </summary>
        Public Function Connect(RefreshToken As String) As String
            Using web As New WebClient
                web.Headers(HttpRequestHeader.ContentType) = "application/json"

                Dim payload As New Dictionary(Of String, String)
                payload.Add("grantType", "refresh_token")
                payload.Add("redirectUri", mRedirectUri)
                payload.Add("refreshToken", RefreshToken)
                payload.Add("clientId", mClientId)
                payload.Add("clientSecret", mClientSecret)

                Dim body As String = JsonConvert.SerializeObject(payload)
                Dim result As String

                Try
                    result = web.UploadString(mTokenUri, body)
                Catch ex As WebException
                    ' Cleared first so a failure without a readable body does not leave an older
                    ' message behind.
                    LastErrorMessage = String.Empty
                    If ex.Response IsNot Nothing Then
                        Using dataStream As System.IO.Stream = ex.Response.GetResponseStream()
                            If dataStream IsNot Nothing Then
                                Using reader As System.IO.StreamReader = New IO.StreamReader(dataStream)
                                    LastErrorMessage = reader.ReadToEnd()
                                End Using
                            End If
                        End Using
                    End If
                    Return Nothing
                End Try

                Dim o As JObject = JsonConvert.DeserializeObject(result)
                Dim accessToken As JToken
                If o.TryGetValue("accessToken", accessToken) Then
                    ' The token is wired into the RestClient, so every later request on this
                    ' instance sends it; a second Connect replaces it.
                    mClient.Authenticator = New RestSharp.Authenticators.JwtAuthenticator(accessToken.ToString)
                    mBearer = accessToken.ToString

                    Dim newRefreshToken As JToken
                    If o.TryGetValue("refreshToken", newRefreshToken) Then
                        Return newRefreshToken.ToString
                    Else
                        ' The empty string separates success without rotation from the Nothing
                        ' returned on failure.
                        Return String.Empty
                    End If

                Else
                    LastErrorMessage = "Ingen accessToken mottatt"
                    Return Nothing

                End If

            End Using
        End Function

        ''' <summary>
        ''' Returns the deserialized company list only on HTTP 200. A 401 or 403 gets a fixed
        ''' message. Any other status, including a transport failure with status 0, is explained
        ''' from the JSON error body if it parses, or otherwise from the HTTP status.
        ''' </summary>
        Public Function GetCompanies() As List(Of Company)
            Dim request As New RestRequest("companies", Method.GET)
            Dim response = mClient.Execute(Of List(Of Company))(request)

            If response.StatusCode = HttpStatusCode.OK Then
                Return response.Data
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException("Login feilet ved forsøk på å søke etter tilgjengelige firmaer")
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WarningException("Ikke not rettigheter ved forsøk på å søke etter tilgjengelige firmaer")
            End If

            Dim errorResult As ErrorResponse
            ' Parse failures are swallowed, leaving errorResult as Nothing, which selects the
            ' HTTP-status message below.
            Try
                errorResult = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
            Catch ex As Exception

            End Try

            If errorResult IsNot Nothing Then
                Throw New WarningException(String.Format("Feil ved forsøk på å søke etter tilgjengelige firmaer. Melding fra Systima: {0} - {1}", errorResult.status, errorResult.message))
            Else
                Throw New WarningException(String.Format("Feil ved forsøk på å søke etter tilgjengelige firmaer. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
            End If
        End Function

        ''' <summary>
        ''' No validation happens here, so an empty or wrong slug surfaces only as an error from the
        ''' contacts calls.
        ''' </summary>
        Public Sub SetCompanySlug(companySlug As String)

            Me.mCompanySlug = companySlug

        End Sub

        ''' <summary>
        ''' Looks up contacts by customerNumber in the selected company and returns the name field.
        ''' Exactly one hit returns that name, zero hits return Nothing, and more than one raises a
        ''' warning. For example, customerNumber 1001 matching two contacts throws with 1001 in the
        ''' message.
        ''' </summary>
        Public Function GetCustomerAccountCode(customerNumber As Long) As String
            Dim request As New RestRequest("/companies/{companySlug}/contacts", Method.GET)
            request.AddUrlSegment("companySlug", mCompanySlug)
            request.AddQueryParameter("customerNumber", customerNumber)
            Dim response = mClient.Execute(Of List(Of Customer))(request)

            If response.StatusCode = HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.Count = 1 Then
                        Return response.Data(0).name
                    ElseIf response.Data.Count = 0 Then
                        Return Nothing
                    Else
                        Throw New WarningException(String.Format("Søk på kunde med kundenr {0} fikk flere treff!", customerNumber))
                    End If
                Else
                    ' A 200 whose body did not deserialize into a list is treated as an error, not
                    ' as "no match".
                    Throw New WarningException("Søk på kunde returnerte ingenting")
                End If
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException("Login feilet ved forsøk på å søke etter kunde")
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WarningException("Ikke not rettigheter ved forsøk på å søke etter kunde")
            End If

            Dim errorResult As ErrorResponse
            Try
                errorResult = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
            Catch ex As Exception

            End Try

            If errorResult IsNot Nothing Then
                Throw New WarningException(String.Format("Feil ved forsøk på å søke etter kunde. Melding fra Systima: {0} - {1}", errorResult.status, errorResult.message))
            Else
                Throw New WarningException(String.Format("Feil ved forsøk på å søke etter kunde. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
            End If
        End Function

        ''' <summary>
        ''' Copies the back office customer onto the service's contact shape, flags it as a customer
        ''' and posts it to the selected company's contacts. Only HTTP 200 returns True and every
        ''' other outcome throws, so the result is never False.
        ''' </summary>
        Public Function CreateCustomer(value As DRANEVEX.Customer) As Boolean
            Dim newCustomer As New Systima.Customer

            newCustomer.name = value.Name
            newCustomer.organizationNumber = value.CompanyNo
            newCustomer.customerNumber = value.CustomerNo
            newCustomer.phone = value.Telephone
            newCustomer.email = value.Email
            newCustomer.addressLine1 = value.MailingAddress
            newCustomer.addressLine2 = value.MailingAddress2
            newCustomer.postalCode = value.MailingZip
            newCustomer.city = value.MailingCity
            ' Country is filled only when the country is unset (ID 0) or its alpha-2 code is NO;
            ' any other country leaves the field empty on the new contact.
            If value.MailingCountry.ID = 0 OrElse value.MailingCountry.Alpha2 = "NO" Then
                newCustomer.country = "Norway"
            End If
            newCustomer.isCustomer = True

            Dim request As New RestRequest("/companies/{companySlug}/contacts", Method.POST)
            request.AddUrlSegment("companySlug", mCompanySlug)
            request.AddJsonBody(newCustomer)

            Dim response = mClient.Execute(request)

            If response.StatusCode = HttpStatusCode.OK Then
                Return True
            ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
                Throw New WarningException("Login feilet ved forsøk på å opprette kunde")
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WarningException("Ikke not rettigheter ved forsøk på å opprette kunde")
            End If

            Dim errorResult As ErrorResponse
            Try
                errorResult = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
            Catch ex As Exception

            End Try

            If errorResult IsNot Nothing Then
                ' Field-level messages in params are appended one per line after status and
                ' message, so two invalid fields give two extra lines.
                If errorResult.params IsNot Nothing Then
                    Dim sb As New List(Of String)
                    For Each p In errorResult.params
                        sb.Add(p.message)
                    Next
                    Throw New WarningException(String.Format("Feil ved forsøk på å opprette kunde. Melding fra Systima: {0} - {1}" & vbNewLine & "{2}", errorResult.status, errorResult.message, Join(sb.ToArray, vbNewLine)))
                Else
                    Throw New WarningException(String.Format("Feil ved forsøk på å opprette kunde. Melding fra Systima: {0} - {1}", errorResult.status, errorResult.message))
                End If
            Else
                Throw New WarningException(String.Format("Feil ved forsøk på å opprette kunde. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
            End If
        End Function


        Private VatCache As New Dictionary(Of String, String)

    End Class

End Class
