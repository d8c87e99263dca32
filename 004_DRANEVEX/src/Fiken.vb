' Connects the program to an online accounting service through OAuth and REST. Shared members
' build authorization links and trade an authorization code for a refresh token. An instance
' trades that refresh token for an access token, then lists companies, looks up or creates
' customer contacts and posts general journal entries. The shared constructor first overwrites the
' endpoint and credential fields with values from a licence lookup. Instance calls must run in
' order: Connect must succeed so mClient sends the bearer token, and SetCompanySlug must run
' before any request whose path holds {companySlug}. REST failures are thrown as WarningException,
' with a Norwegian message built from the service's error body or the HTTP status.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Web

Partial Public Class ElectronicVouchers
 Partial Public Class Fiken
  ''' <summary>
  ''' Redirect address used by the e-mail overload of GetAuthorizationLink. It keeps this declared
  ''' value unless the shared constructor's licence lookup succeeds.
  ''' </summary>
  Private Shared mAltalioRedirectUri As String = "https://portal.posvendor.example/Fiken.aspx"
  
#Region "Public Shared"
  
  ''' <summary>
  ''' Runs once before the class is first used. If the licence lookup throws, every field keeps its
  ''' declared value; if it succeeds, all seven endpoint and credential fields are overwritten
  ''' together.
  ''' </summary>
  Shared Sub New()
    Dim licence As New no.galderel.galderellicence.GaldeRelLicence
    Dim info As no.galderel.galderellicence.AccountingServerInfo
    Try
     info = licence.GetAccoutingServerInfo("YOUR_LICENCE_SERVICE_KEY")
    Catch ex As Exception
     'Global defaults (see declaration) will be used
     Return
    End Try
    mClientId = info.FikenClient
    mClientSecret = info.FikenSecret
    mApiBaseUrl = info.FikenApiBaseUrl
    mAuthPath = info.FikenAuthPath
    mTokenUri = info.FikenTokenUri
    mRedirectUri = info.FikenRedirectUri
    mAltalioRedirectUri = info.FikenRedirectUriAltalio
   
  End Sub

  ''' <summary>
  ''' Builds an authorization link whose state holds the caller's e-mail, a random number and the
  ''' shared licence number, encrypted, and sends the user back to mAltalioRedirectUri.
  ''' </summary>
  Public Shared Function GetAuthorizationLink(returnEmail As String) As String
   
   ' The three fields are joined by tabs before encryption. The random number makes the state
   ' differ between repeated requests with the same e-mail.
   Dim state = PELLANOR.Encrypting.Encrypt(String.Concat(returnEmail, vbTab, New Random().Next(), vbTab, Setup.SharedLicenceNo), "YOUR_STATE_ENCRYPTION_KEY")
   ' mAuthPath is a format string: {0} receives the client id, {1} the URL-encoded redirect
   ' address and {2} the URL-encoded state. Encoding keeps any reserved characters in the
   ' encrypted text intact in the query string.
   Return String.Format(mAuthPath, mClientId, HttpUtility.UrlEncode(mAltalioRedirectUri), HttpUtility.UrlEncode(state))
   
  End Function
  
  ''' <summary>
  ''' Variant that returns a Uri using mRedirectUri and a fresh GUID as state. A GUID's text is only
  ''' hex digits and hyphens, so it is not URL-encoded.
  ''' </summary>
  Public Shared Function GetAuthorizationLink() As Uri
   Dim state As String = Guid.NewGuid.ToString
   
   Dim authorizationLink As Uri = New Uri(String.Format(mAuthPath, mClientId, HttpUtility.UrlEncode(mRedirectUri), state))
   Return authorizationLink
  End Function
  
  ''' <summary>
  ''' Exchanges an authorization code for a refresh token and returns it as text. Every failure is
  ''' returned rather than thrown, as a string starting with *Error*, so callers have to test for
  ''' that prefix.
  ''' </summary>
  Public Shared Function GetAuthorizationToken(code As String) As String
   Using client = New WebClient
    Try
     client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
     ' The token endpoint authenticates the client with HTTP Basic: the client id and secret are
     ' joined by a colon, ASCII-encoded, then Base64-encoded.
     client.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(mClientId & ":" & mClientSecret)))
     Dim dataSet As New NameValueCollection
     dataSet.Add("grant_type", "authorization_code")
     dataSet.Add("redirect_uri", mRedirectUri)
     dataSet.Add("code", code)
     ' UploadValues posts the collection form-encoded and returns raw bytes, which are decoded
     ' here with the system default encoding.
     Dim response As String = System.Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, dataSet))
     client.Headers.Clear()
     
     ' Only refresh_token is read from the reply. Access tokens are obtained later by Connect,
     ' using this refresh token.
     Dim jObject = DirectCast(JsonConvert.DeserializeObject(response), JObject)
     Dim outputAccessToken As JToken
     If jObject.TryGetValue("refresh_token", outputAccessToken) Then
      Return outputAccessToken.ToString()
     Else
      Return "*Error* (no refresh_token)"
     End If
     
    Catch ex As WebException
     ' With no response (for example, a connection failure), only the exception message is
     ' available. Otherwise the server's error body becomes the message.
     If ex.Response Is Nothing Then
      Return "*Error* (" & ex.Message & ")"
     End If
     Using reader = New IO.StreamReader(ex.Response.GetResponseStream)
      Return "*Error* (" & reader.ReadToEnd & ")"
     End Using
     
    Catch ex As Exception
     Return "*Error* (" & ex.Message & ")"
    
    End Try
   End Using
  End Function
#End Region

  ''' <summary>
  ''' Access token stored by the last successful Connect.
  ''' </summary>
  Friend ReadOnly Property Bearer As String
   Get
    Return mBearer
   End Get
  End Property

  ''' <summary>
  ''' Trades a refresh token for an access token and installs it on mClient for all later REST
  ''' calls. Returns the refresh token found in the reply, String.Empty if the reply has none, or
  ''' Nothing on failure with the reason in LastErrorMessage.
  ''' </summary>
  Public Function Connect(RefreshToken As String) As String
   Dim client As New WebClient
   client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
   client.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(mClientId & ":" & mClientSecret)))
   Dim dataSet As New NameValueCollection
   dataSet.Add("grant_type", "refresh_token")
   dataSet.Add("redirect_uri", mRedirectUri)
   dataSet.Add("refresh_token", RefreshToken)
   
   Dim response As String
   Try
    ' Only WebException is caught here; any other exception from the upload reaches the caller.
    response = System.Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, dataSet))
   Catch ex As WebException
    ' Finner auth-feilen vi mistenker at forekommer ved 
    ' uoppdatert token settes Errorkode og rutine avslutter
    LastErrorMessage = String.Empty
    ' LastErrorMessage was cleared first, so it stays empty when the failure carries no readable
    ' body.
    If ex.Response IsNot Nothing Then
     Using responseStream As IO.Stream = ex.Response.GetResponseStream()
      If responseStream IsNot Nothing Then
       Using reader = New IO.StreamReader(responseStream)
        LastErrorMessage = reader.ReadToEnd()
       End Using
      End If
     End Using
    End If
    Return Nothing
   End Try
   
   ' A reply that is not a JSON object makes this cast, or the lookup after it, throw to the
   ' caller.
   Dim jObject = DirectCast(JsonConvert.DeserializeObject(response), JObject)
   Dim outputAccessToken As JToken
   If jObject.TryGetValue("access_token", outputAccessToken) Then
    ' JwtAuthenticator adds the token as a Bearer Authorization header to every request mClient
    ' sends. GetCompanies and the other REST methods depend on this line.
    mClient.Authenticator = New JwtAuthenticator(outputAccessToken.ToString())
    mBearer = outputAccessToken.ToString
    If jObject.TryGetValue("refresh_token", outputAccessToken) Then
     Return outputAccessToken.ToString()
    Else
     Return String.Empty
    End If
   Else
    LastErrorMessage="Ingen access_token mottatt"
    Return Nothing
   End If
  End Function
  
  ''' <summary>
  ''' Lists the companies reachable with the current access token. Only 200 OK returns data; every
  ''' other status throws WarningException.
  ''' </summary>
  Public Function GetCompanies() As List(Of Company)
   Dim request As New RestRequest("companies")

   Dim response As IRestResponse(Of List(Of Company)) = mClient.Execute(Of List(Of Company))(request)
   
   If response.StatusCode = HttpStatusCode.OK Then
    Return response.Data
   Else
			' 401 and 403 get fixed messages. Any other status tries to read the service's
			' error/error_description body.
			If response.StatusCode = HttpStatusCode.Unauthorized Then
				Throw New ComponentModel.WarningException("Login feilet ved forsøk på å søke etter tilgjengelige firmaer")
			ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
				Throw New ComponentModel.WarningException("Ikke not rettigheter ved forsøk på å søke etter tilgjengelige firmaer")
			Else
				Dim msg As ErrorResponse = Nothing
				Try
					' A body that is not valid JSON is ignored, and the status-code message is
					' used instead. An empty body deserializes to Nothing and takes the same path.
					msg = JsonConvert.DeserializeObject (Of ErrorResponse) (response.Content)
				Catch ex As Exception
        'JSON Parse error
       End Try
				If msg IsNot Nothing Then
					Throw New ComponentModel.WarningException ( $"Feil ved forsøk på å søke etter tilgjengelige firmaer. Melding fra Fiken: {msg.error} - {msg.error_description}")
				Else
     Throw New ComponentModel.WarningException($"Feil ved forsøk på å søke etter tilgjengelige firmaer. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
    End If
   End If
   End If
  End Function

  ''' <summary>
  ''' Stores the value that fills the {companySlug} segment in every contact and journal request, so
  ''' it must be set before those calls.
  ''' </summary>
  Public Sub SetCompanySlug(companySlug As String)
   mCompanySlug = companySlug
  End Sub

  ''' <summary>
  ''' Returns the customer account code of the single customer contact with this member number, or
  ''' String.Empty when none matches. More than one match throws, because the code would be
  ''' ambiguous.
  ''' </summary>
  Public Function GetCustomerAccountCode(memberNumber As Long) As String
   Dim request As New RestRequest("/companies/{companySlug}/contacts")
   request.AddUrlSegment("companySlug", mCompanySlug)
   ' Filtering is done by the server through these two query parameters.
   request.AddQueryParameter("memberNumber", memberNumber)
   request.AddQueryParameter("customer", "true")
   
   Dim response As IRestResponse(Of List(Of Customer)) = mClient.Execute(Of List(Of Customer))(request)

   If response.StatusCode = HttpStatusCode.OK Then
     If response.Data IsNot Nothing Then
       If response.Data.Count = 1 Then
         Return response.Data(0).customerAccountCode
       ElseIf response.Data.Count = 0 Then
         Return String.Empty
       Else
         Throw New ComponentModel.WarningException ( $"Søk på kunde med medlemsnr {memberNumber} fikk flere treff!")
       End If
     Else
      ' A 200 reply whose body could not be turned into a list also ends here.
      Throw New ComponentModel.WarningException($"Søk på kunde returnerte ingenting")
     End If
   Else
			If response.StatusCode = HttpStatusCode.Unauthorized Then
				Throw New ComponentModel.WarningException ("Login feilet ved forsøk på å søke etter kunde")
			ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
				Throw New ComponentModel.WarningException ("Ikke not rettigheter ved forsøk på å søke etter kunde")
			Else
				Dim msg As ErrorResponse = Nothing
   Try
    msg = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
   Catch ex As Exception
    'JSON Parse error
   End Try
   If msg IsNot Nothing Then
					Throw New ComponentModel.WarningException ( $"Feil ved forsøk på å søke etter kunde. Melding fra Fiken: {msg.error} - {msg.error_description}")
				Else
					Throw New ComponentModel.WarningException ( $"Feil ved forsøk på å søke etter kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
				End If
			End If
   End If
  End Function
  
  ''' <summary>
  ''' Maps a program customer onto the contact shape and posts it. Only 201 Created counts as
  ''' success; any other status throws WarningException.
  ''' </summary>
  Public Function CreateCustomer(value As Global.DRANEVEX.Customer) As Boolean
			
   Dim re As New Fiken.Customer
   re.customer = True
   ' CustomerNo becomes memberNumber, the key that GetCustomerAccountCode searches by.
   re.memberNumber = value.CustomerNo
   re.name = value.Name
   re.email = value.Email
   re.organizationNumber = value.CompanyNo
   re.phoneNumber = value.Telephone
   ' re.address already exists, because Customer creates it with New Address.
   re.address.streetAddress = value.MailingAddress
   re.address.streetAddressLine2 = value.MailingAddress2
   re.address.postCode = value.MailingZip
   re.address.city = value.MailingCity
   ' Only the country's name is sent, and MailingCountry must not be Nothing here.
   re.address.country = value.MailingCountry.Name
   
   Dim request As New RestRequest("/companies/{companySlug}/contacts", Method.POST)
   request.AddUrlSegment("companySlug", mCompanySlug)
   request.AddJsonBody(re)
   
   Dim response As IRestResponse = mClient.Execute(request)
   
   If response.StatusCode = HttpStatusCode.Created Then
     Return True      
   Else
			If response.StatusCode = HttpStatusCode.Unauthorized Then
				Throw New ComponentModel.WarningException ("Login feilet ved forsøk på å opprette kunde")
			ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
				Throw New ComponentModel.WarningException ("Ikke not rettigheter ved forsøk på å opprette kunde")
			Else					
				Dim msg As ErrorResponse = Nothing
				Try
					msg = JsonConvert.DeserializeObject (Of ErrorResponse) (response.Content)
				Catch ex As Exception
         'JSON Parse error
       End Try
				If msg IsNot Nothing Then
					Throw New ComponentModel.WarningException ( $"Feil ved forsøk på å opprette kunde. Melding fra Fiken: {msg.error} - {msg.error_description}")
				Else
					Throw New ComponentModel.WarningException ( $"Feil ved forsøk på å opprette kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
				End If
			End If
   End If
  End Function
  
  ''' <summary>
  ''' Posts a batch of journal entries for the current company. Success is 201 Created; any failure
  ''' throws WarningException listing the service's messages.
  ''' </summary>
  Public Function PostVouchers(value As GeneralJournalEntryRequest) As Boolean
			Dim request As New RestRequest("/companies/{companySlug}/generalJournalEntries", Method.POST)
			request.AddUrlSegment("companySlug", mCompanySlug)
			request.AddJsonBody(value)
   
			Dim response As IRestResponse = mClient.Execute(request)
   
			If response.StatusCode = HttpStatusCode.Created Then
				Return True      
			Else
     If response.StatusCode = HttpStatusCode.Unauthorized Then
      Throw New ComponentModel.WarningException("Login feilet ved forsøk på å opprette bunt")
     ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
      Throw New ComponentModel.WarningException("Ikke nok rettigheter ved forsøk på å opprette bunt")
     Else					
							' Error bodies come in two shapes: a JSON list of message/logref
							' items, or a single error/error_description object.
							Dim rc As List(Of PostErrorResponse) = Nothing
							Dim msg As ErrorResponse = Nothing
							Try
        ' If the body is not a list, this parse throws. The Catch then tries the object shape and
        ' falls back to the raw body, and every path there throws, so code after End Try runs only
        ' when the list parse succeeded.
        rc = JsonConvert.DeserializeObject (Of List(Of PostErrorResponse)) (response.Content)
							Catch ex As Exception
         'JSON Parse error
         Try
          msg = JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
         Catch ex2 As Exception
          'JSON Parse error
         End Try
         If msg IsNot Nothing Then
          ' "\n" in a VB string is two literal characters, not a line break. Replace turns them
          ' into Environment.NewLine after formatting.
          Throw New ComponentModel.WarningException(String.Format("Feil ved forsøk på å opprette bunt. Melding fra Fiken:\n{0} ({1})", msg.error, msg.error_description).Replace("\n", Environment.NewLine))
         Else
          Throw New ComponentModel.WarningException(String.Format("Feil ved forsøk på å opprette bunt. Retur fra Fiken:\n{0}", response.Content).Replace("\n", Environment.NewLine))
         End If
       End Try
       ' A null or empty list, as from an empty body, falls through to the HTTP status message.
       If rc IsNot Nothing AndAlso rc.Count > 0 Then
        If rc.Count = 1 Then
          Throw New ComponentModel.WarningException(String.Format("Feil ved forsøk på å opprette bunt. Melding fra Fiken:\n{0} ({1})", rc(0).message, rc(0).logref).Replace("\n", Environment.NewLine))
        Else
          Dim res As String = String.Empty
          For Each r In rc
            ' Each item gets its own line; two errors give the heading followed by two lines, each
            ' of the form "message (logref)".
            res &= String.Format("\n{0} ({1})", r.message, r.logref).Replace ("\n", Environment.NewLine)
          Next
          Throw New ComponentModel.WarningException(String.Format ("Feil ved forsøk på å opprette bunt. Meldinger fra Fiken: {0}", res))
        End if
			 Else
				 Throw New ComponentModel.WarningException ( $"Feil ved forsøk på å opprette bunt. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
			 End If
		 End If
	 End If
  End Function
  
#Region "DTOs"
  
  ''' <summary>
  ''' Error body with error and error_description. [error] is bracketed because Error is a VB
  ''' keyword.
  ''' </summary>
  Private Class ErrorResponse
   
   Public Property [error] As String
   Public Property error_description As String
   
  End Class
  
  ''' <summary>
  ''' One item of the list-shaped error body returned by the journal endpoint.
  ''' </summary>
  Private Class PostErrorResponse
   Public Property logref As String
   Public Property message As String
  End Class
  
  Public Class Address
   Public Property streetAddress As String
   Public Property streetAddressLine2 As String
   Public Property city As String
   Public Property postCode As String
   Public Property country As String
  End Class
  
  Public Class Customer
   ''' <summary>
   ''' Nullable, so an absent value can be told apart from zero.
   ''' </summary>
   Public Property contactId As Nullable(Of Long)
   Public Property name As String
   Public Property email As String
   Public Property organizationNumber As String
   Public Property phoneNumber As String
   Public Property memberNumber As Nullable(Of Long)
   Public Property customerAccountCode As String
   Public Property customer As Boolean
   ''' <summary>
   ''' Created together with the object, so callers can set address fields directly, as
   ''' CreateCustomer does.
   ''' </summary>
   Public Property address As New Address
   
  End Class
  
  ''' <summary>
  ''' One entry of the companies list. slug is the kind of value SetCompanySlug stores for request
  ''' paths.
  ''' </summary>
  Public Class Company
   Public Property name As String
   Public Property slug As String
   Public Property organizationNumber As String
   Public Property hasApiAccess As Boolean
   
  End Class
  
  Public Class JournalEntryLine
   Public Property amount As Long
   Public Property debitAccount As String
   Public Property debitVatCode As Nullable(Of Integer)
   Public Property creditAccount As String
   Public Property creditVatCode As Nullable(Of Integer)
   
  End Class
  
  ''' <summary>
  ''' Lines start as an empty list, so callers can Add to it without creating it first.
  ''' </summary>
  Public Class JournalEntry
   Public Property transactionId As Long
   Public Property description As String
   Public Property [date] As String
   Public Property lines As New List(Of JournalEntryLine)
   
  End Class
  
  ''' <summary>
  ''' A batch: one description plus its entries, each entry holding its own lines.
  ''' </summary>
  Public Class GeneralJournalEntryRequest
   Public Property description As String
   Public Property journalEntries As New List(Of JournalEntry)
   
  End Class
#End Region
 End Class
End Class
