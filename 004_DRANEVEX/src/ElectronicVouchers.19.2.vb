' Holds plain data classes for Tripletex records and a PowerOfficeGo client that calls an
' accounting REST API through RestSharp. A caller first constructs PowerOfficeGo, which builds the
' shared RestClient and tries to load the application key from a licence service. It then calls
' Connect with a client key to get an access token, which is attached to that client as its
' authenticator. Every later request relies on that authenticator. The lookup, create, list, post
' and reverse methods each send one request and unwrap a PaginatedResponse envelope, returning its
' data on success or throwing a WarningException with a Norwegian message. CustomerExists and
' CreateCustomer share a per-instance cache of customer numbers known to exist.
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators

Partial Public Class ElectronicVouchers

    Partial Public Class Tripletex

        ''' <summary>
        ''' Plain data holder that adds a name, number, description and type to whatever
        ''' TripletexBaseClass supplies.
        ''' </summary>
        Public Class CustomerSupplierCategory
            Inherits Tripletex.TripletexBaseClass
            Public name As String
            Public number As String
            ''' <summary>
            ''' Brackets let the field keep the plain name description, which is the name it is
            ''' serialized under.
            ''' </summary>
            Public [description] As String
            ''' <summary>
            ''' Nullable, so an absent type stays Nothing instead of becoming 0.
            ''' </summary>
            Public type As Int32?
        End Class

        ''' <summary>
        ''' Employment points to its EmploymentDetails through an array, and each EmploymentDetails
        ''' points back through its employment field, so the two classes reference each other.
        ''' </summary>
        Public Class Employment
            Inherits Tripletex.TripletexBaseClass
            Public employee As Tripletex.Employee
            Public employmentId As String
            ''' <summary>
            ''' Dates are kept as strings, so this class does no parsing or format checking; the
            ''' text is passed through exactly as given.
            ''' </summary>
            Public startDate As String
            Public endDate As String
            ''' <summary>
            ''' Nullable, like the other numeric codes in these classes, so a missing value can be
            ''' told apart from zero.
            ''' </summary>
            Public division As Int32?
            Public lastSalaryChangeDate As String
            Public employmentDetails As Tripletex.EmploymentDetails()
        End Class

        Public Class ProjectCategory
            Inherits Tripletex.TripletexBaseClass
            Public name As String
            Public number As String
            Public [description] As String
        End Class

        Public Class ProductUnit
            Inherits Tripletex.TripletexBaseClass
            Public name As String
            Public nameShort As String
            Public commonCode As String
        End Class

        ''' <summary>
        ''' Carries only a name on top of the base class.
        ''' </summary>
        Public Class Country
            Inherits Tripletex.TripletexBaseClass
            Public name As String
        End Class

        ''' <summary>
        ''' One dated record of terms for an Employment; the integer fields are nullable codes and
        ''' the money and percentage fields are Decimal.
        ''' </summary>
        Public Class EmploymentDetails
            Inherits Tripletex.TripletexBaseClass
            Public employment As Tripletex.Employment
            ''' <summary>
            ''' Date is a Visual Basic keyword, so the brackets are required to use it as a field
            ''' name.
            ''' </summary>
            Public [date] As String
            Public employmentType As Int32?
            Public remunerationType As Int32?
            Public workingHoursScheme As Int32?
            Public occupationCode As Int32?
            ''' <summary>
            ''' Decimal keeps values such as 80.5 exact, where a binary floating type could round
            ''' them.
            ''' </summary>
            Public percentageOfFullTimeEquivalent As Decimal?
            Public annualSalary As Decimal?
            Public hourlyWage As Decimal?
        End Class


    End Class

    Partial Public Class PowerOfficeGo
        ' Interesting Urls
        '  https://developer.poweroffice.net/
        '  https://demo.poweroffice.net/RestHelp
        Private mClient As RestClient
        ''' <summary>
        ''' Access token saved by Connect and exposed through Bearer; it stays Nothing until a
        ''' Connect call succeeds.
        ''' </summary>
        Private mBearer As String
        ''' <summary>
        ''' Shared across all instances and sent by Connect as the user part of the Basic
        ''' credentials; each constructor call may overwrite it through RefreshConnectionInfo.
        ''' </summary>
        Private Shared mApplicationKey As String = "YOUR_POWEROFFICE_APPLICATION_KEY"
        ''' <summary>
        ''' Read once from application settings when the class is first used; the RestClient of
        ''' every instance is rooted here.
        ''' </summary>
        Private Shared mApiBaseUrl As String = My.Settings.PowerOfficeGoApiUrl
        ''' <summary>
        ''' Built by plain string concatenation, so the setting needs its trailing slash: a base
        ''' ending in /api/ gives /api/OAuth/token, while one ending in /api gives /apiOAuth/token.
        ''' </summary>
        Private Shared mTokenUri As String = My.Settings.PowerOfficeGoApiUrl & "OAuth/token"

        ''' <summary>
        ''' One instance per client, assigned as the request serializer in PostCashJournalVoucher
        ''' and PostManualJournalVoucher so that their bodies leave out null members.
        ''' </summary>
        Private mNewtonsoftJsonDeserializer As NewtonsoftJsonDeserializer
        ' CACHES
        Private CustomerExistsCache As HashSet(Of Int64)

        ''' <summary>
        ''' Starts at Date.MinValue, so the first CustomerExists call never waits; afterwards it
        ''' marks when the previous lookup finished.
        ''' </summary>
        Private LastApiTime As Date

        ''' <summary>
        ''' Asks the licence web service for the accounting server details and copies the
        ''' application key into the shared field. Any exception from the call returns False and
        ''' leaves the key unchanged. Success replaces the key for every instance, including ones
        ''' already constructed.
        ''' </summary>
        Private Shared Function RefreshConnectionInfo() As Boolean

            Dim LicenceServer As New no.galderel.galderellicence.GaldeRelLicence
            Dim ServerInfo As no.galderel.galderellicence.AccountingServerInfo
            Try
                ServerInfo = LicenceServer.GetAccoutingServerInfo("YOUR_LICENCE_SERVER_KEY")
            Catch ex As Exception
                Return False
            End Try

            mApplicationKey = ServerInfo.PowerOfficeGoApplicationKey

            Return True

        End Function

        ''' <summary>
        ''' Creates the REST client and per-instance state, then calls the licence service
        ''' synchronously, so construction waits on that network call. The Boolean result is not
        ''' checked here, so a failed lookup leaves mApplicationKey at whatever value it already
        ''' had.
        ''' </summary>
        Public Sub New()
            mClient = New RestClient(mApiBaseUrl)
            mNewtonsoftJsonDeserializer = New NewtonsoftJsonDeserializer
            CustomerExistsCache = New HashSet(Of Long)
            RefreshConnectionInfo()
        End Sub

        Friend ReadOnly Property Bearer As String
            Get
                Return mBearer
            End Get
        End Property


        ''' <summary>
        ''' Performs an OAuth2 client-credentials token request. The shared application key and the
        ''' given client key go in a Basic Authorization header, and grant_type=client_credentials
        ''' goes in a form-encoded body. The access_token from the JSON reply is installed as a
        ''' JwtAuthenticator on mClient, which then adds it to every later request. The other API
        ''' methods need this call to have succeeded first. Each failure stage throws its own
        ''' WarningException.
        ''' </summary>
        Public Sub Connect(clientKey As String)
            Using WebClient As WebClient = New WebClient()

                ' The pair is joined with a colon and Base64-encoded; for example, key A and
                ' client key B give A:B, which encodes to QTpC. ASCII encoding turns any non-ASCII
                ' character into a question mark before encoding.
                WebClient.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(mApplicationKey & ":" & clientKey))

                WebClient.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Dim data As New Specialized.NameValueCollection()
                data.Add("grant_type", "client_credentials")

                Dim JsonString As String
                Dim JsonRoot As JObject
                Dim AccessToken As JToken

                Try
                    ' UploadValues sends a POST and throws on a network failure or a non-success
                    ' HTTP status, so all of these become the same wrong-client-key warning. The
                    ' reply bytes are decoded with the system default encoding.
                    JsonString = Text.Encoding.Default.GetString(WebClient.UploadValues(mTokenUri, data))
                Catch ex As Exception
                    Throw New ComponentModel.WarningException("Fikk ikke kontakt med PowerOffice Go (mest sannsynlig feil klientnøkkel) ")
                End Try

                Try
                    ' The untyped DeserializeObject returns a JSON object for an object body.
                    ' Because the conversion to JObject is inside the Try, a top-level array or
                    ' scalar is reported the same way as malformed text.
                    JsonRoot = JsonConvert.DeserializeObject(JsonString)
                Catch ex As Exception
                    Throw New ComponentModel.WarningException("Svaret fra PowerOffice Go var ikke på JSON formatet")
                End Try

                ' The same token text goes both to the authenticator and to mBearer. When
                ' access_token is missing, neither is changed, so an authenticator from an earlier
                ' Connect stays in place.
                If JsonRoot.TryGetValue("access_token", AccessToken) Then
                    mClient.Authenticator = New JwtAuthenticator(AccessToken.ToString)
                    mBearer = AccessToken.ToString
                Else
                    Throw New ComponentModel.WarningException("PowerOffice Go returnerte ingen Access Token når vi prøvde å logge inn.")
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Returns True at once when the number is cached, with no request sent. Otherwise it
        ''' queries customers filtered on Code. Exactly one hit is cached and returns True, no hits
        ''' returns False, and several hits throw. Any non-OK status, empty body or success=false
        ''' also throws, so False always means a confirmed absence.
        ''' </summary>
        Public Function CustomerExists(customerNo As Long) As Boolean

            If CustomerExistsCache.Contains(customerNo) Then
                Return True
            End If

            Dim request As New RestRequest("customer", Method.GET)
            ' For customerNo 1042 the filter sent is (Code eq 1042).
            request.AddQueryParameter("$filter", "(Code eq " & customerNo & ")")

            ' When under 100 ms have passed since the last lookup, it sleeps a full 100 ms rather
            ' than the remainder; a call 30 ms after the previous one therefore starts about 130
            ' ms after it.
            If (Now - LastApiTime).TotalMilliseconds < 100 Then Threading.Thread.Sleep(100)
            Dim response As IRestResponse(Of PaginatedResponse(Of List(Of Customer))) = mClient.Execute(Of PaginatedResponse(Of List(Of Customer)))(request)
            ' Stamped after the response arrives, so the spacing is measured from the end of one
            ' lookup to the start of the next.
            LastApiTime = Now

            ' Checks run in this order: HTTP status, then whether a body was parsed, then the
            ' envelope's success flag. Only a fully successful envelope reaches the count test.
            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        If response.Data.data.Count = 1 Then
                            CustomerExistsCache.Add(customerNo)
                            Return True
                        ElseIf response.Data.data.Count = 0 Then
                            Return False
                        Else
                            Throw New ComponentModel.WarningException($"Søk på kunde {customerNo} fikk flere treff!")
                        End If
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å søke etter kunde. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Søk på kunde returnerte ingenting")
                End If
            Else ' Some other status
                ' 401 is reported as a login failure and 403 as missing rights. Any other status
                ' uses the envelope's validation text when a body was parsed, or else the raw
                ' status code and description.
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å søke etter kunde")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke not rettigheter ved forsøk på å søke etter kunde")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å søke etter kunde. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å søke etter kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If

        End Function

        ''' <summary>
        ''' Copies a DRANEVEX.Customer into the API's Customer shape and POSTs it. On success the
        ''' number goes into CustomerExistsCache, so a later CustomerExists for it returns without a
        ''' request. Unlike CustomerExists, it neither waits nor updates LastApiTime. The reply is
        ''' read as a single Customer rather than a list.
        ''' </summary>
        Public Sub CreateCustomer(value As DRANEVEX.Customer)

            Dim newCustomer As New Customer
            newCustomer.code = value.CustomerNo
            newCustomer.emailAddress = value.Email
            newCustomer.mailAddress = New Address()
            newCustomer.mailAddress.address1 = value.MailingAddress
            newCustomer.mailAddress.address2 = value.MailingAddress2
            newCustomer.mailAddress.city = value.MailingCity
            ' MailingCountry is dereferenced here, so a customer without one fails with a
            ' NullReferenceException before any request is sent.
            newCustomer.mailAddress.countryCode = value.MailingCountry.Alpha2
            newCustomer.mailAddress.zipCode = value.MailingZip
            newCustomer.name = value.Name
            newCustomer.phoneNumber = value.Phone
            newCustomer.vatNumber = value.CompanyNo

            Dim request As New RestRequest("customer", Method.POST)
            request.AddJsonBody(newCustomer)

            Dim response As IRestResponse(Of PaginatedResponse(Of Customer)) = mClient.Execute(Of PaginatedResponse(Of Customer))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        ' The cache is only updated once the envelope reports success, so a
                        ' rejected create leaves later lookups going to the API.
                        CustomerExistsCache.Add(value.CustomerNo)
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å opprette kunde {value.CustomerNo}. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Forsøk på å opprette kunde {value.CustomerNo} returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å opprette kunde")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke not rettigheter ved forsøk på å opprette kunde")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å opprette kunde {value.CustomerNo}. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å opprette kunde {value.CustomerNo}. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Sends one GET with no filter or paging parameters and returns the envelope's data list
        ''' exactly as received. Errors are mapped the same way as in CustomerExists.
        ''' </summary>
        Public Function GetDepartments() As List(Of Department)

            Dim request As New RestRequest("Department", Method.GET)

            Dim response As IRestResponse(Of PaginatedResponse(Of List(Of Department))) = mClient.Execute(Of PaginatedResponse(Of List(Of Department)))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        Return response.Data.data
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved henting av avdelinger. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Henting av avdelinger returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å hente avdelinger")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke nok rettigheter ved forsøk på å hente avdelinger")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å hente avdelinger. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å hente avdelinger. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Same shape as GetDepartments: a single unfiltered GET whose data list is returned as
        ''' received.
        ''' </summary>
        Public Function GetProjects() As List(Of Project)

            Dim request As New RestRequest("Project", Method.GET)

            Dim response As IRestResponse(Of PaginatedResponse(Of List(Of Project))) = mClient.Execute(Of PaginatedResponse(Of List(Of Project)))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        Return response.Data.data
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved henting av prosjekter. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Henting av prosjekter returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å hente prosjekter")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke nok rettigheter ved forsøk på å hente prosjekter")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å hente prosjekter. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å hente prosjekter. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Sends only Code and Name from the DRANEVEX project. On success it returns without
        ''' touching any state, since projects have no cache. Failures throw as in the other create
        ''' method.
        ''' </summary>
        Public Sub CreateProject(value As DRANEVEX.Project)

            Dim proj As New Project
            proj.Code = value.ProjectNo
            proj.Name = value.Name

            Dim request As New RestRequest("Project", Method.POST)
            request.AddJsonBody(proj)

            Dim response As IRestResponse(Of PaginatedResponse(Of Project)) = mClient.Execute(Of PaginatedResponse(Of Project))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If Not response.Data.success Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å opprette prosjekt {value.ProjectNo}. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Forsøk på å opprette prosjekt {value.ProjectNo} returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å opprette prosjekt")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke not rettigheter ved forsøk på å opprette prosjekt")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å opprette prosjekt {value.ProjectNo}. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å opprette prosjekt {value.ProjectNo}. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If

        End Sub


        ' GeneralLedgerAccount tells you all your accounts
        Public Function GetGeneralLedgerAccounts() As List(Of GeneralLedgerAccount)

            ' A single unfiltered GET whose data list is returned as received; errors are mapped
            ' as in the other list methods.
            Dim request As New RestRequest("GeneralLedgerAccount", Method.GET)

            Dim response As IRestResponse(Of PaginatedResponse(Of List(Of GeneralLedgerAccount))) = mClient.Execute(Of PaginatedResponse(Of List(Of GeneralLedgerAccount)))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        Return response.Data.data
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved henting av hovedbokskontoer. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Henting av hovedbokskontoer returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å hente hovedbokskontoer")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke nok rettigheter ved forsøk på å hente hovedbokskontoer")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å hente hovedbokskontoer. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å hente hovedbokskontoer. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Posts a cash journal voucher and returns the id from the envelope's data, meaning the
        ''' voucher as echoed back by the API. The Newtonsoft-based serializer is assigned before
        ''' the body is added; its settings drop null members, so unset properties are left out of
        ''' the JSON instead of being sent as null.
        ''' </summary>
        Public Function PostCashJournalVoucher(value As CashJournalVoucher) As String
            Dim request As New RestRequest("Voucher/CashJournalVoucher", Method.POST)
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)

            Dim response As IRestResponse(Of PaginatedResponse(Of CashJournalVoucher)) = mClient.Execute(Of PaginatedResponse(Of CashJournalVoucher))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        Return response.Data.data.id
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Postering av bilag returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å postere bilag")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke not rettigheter ved forsøk på å postere bilag")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Same flow and serializer as PostCashJournalVoucher but sent to the ManualJournalVoucher
        ''' endpoint. It takes and reads back an OutgoingInvoiceVoucher, and returns the id of the
        ''' created voucher.
        ''' </summary>
        Public Function PostManualJournalVoucher(value As OutgoingInvoiceVoucher) As String

            Dim request As New RestRequest("Voucher/ManualJournalVoucher", Method.POST)
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)

            Dim response As IRestResponse(Of PaginatedResponse(Of OutgoingInvoiceVoucher)) = mClient.Execute(Of PaginatedResponse(Of OutgoingInvoiceVoucher))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        Return response.Data.data.id
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Postering av bilag returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å postere bilag")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke not rettigheter ved forsøk på å postere bilag")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' No JsonSerializer is assigned here, so RestSharp's default serializer writes the body
        ''' and its own null handling applies, unlike the two other post methods. It returns the id
        ''' from the envelope's data.
        ''' </summary>
        Public Function PostOutgoingInvoiceVoucher(value As OutgoingInvoiceVoucher) As String

            Dim request As New RestRequest("Voucher/OutgoingInvoiceVoucher", Method.POST)
            request.AddJsonBody(value)

            Dim response As IRestResponse(Of PaginatedResponse(Of OutgoingInvoiceVoucher)) = mClient.Execute(Of PaginatedResponse(Of OutgoingInvoiceVoucher))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If response.Data.success Then
                        Return response.Data.data.id
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Postering av bilag returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å postere bilag")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke not rettigheter ved forsøk på å postere bilag")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å postere bilag. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' The voucher id fills the {voucherId} placeholder, so the value abc posts to
        ''' Voucher/OutgoingInvoiceVoucher/Reverse/abc with no body. Success returns nothing; every
        ''' other outcome throws as in the post methods.
        ''' </summary>
        Public Sub ReverseOutgoingInvoiceVoucher(value As String)
            Dim request As New RestRequest("Voucher/OutgoingInvoiceVoucher/Reverse/{voucherId}", Method.POST)
            request.AddUrlSegment("voucherId", value) ' Id

            Dim response As IRestResponse(Of PaginatedResponse(Of OutgoingInvoiceVoucher)) = mClient.Execute(Of PaginatedResponse(Of OutgoingInvoiceVoucher))(request)

            If response.StatusCode = HttpStatusCode.OK Then ' OK
                If response.Data IsNot Nothing Then
                    If Not response.Data.success Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å reversere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    End If
                Else
                    Throw New ComponentModel.WarningException($"Reversering av bilag returnerte ingenting")
                End If
            Else ' Some other status
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException($"Login feilet ved forsøk på å reversere bilag")
                ElseIf response.StatusCode = HttpStatusCode.Forbidden Then
                    Throw New ComponentModel.WarningException($"Ikke not rettigheter ved forsøk på å reversere bilag")
                Else
                    ' Validation errors may be reported. If so, use it.
                    If response.Data IsNot Nothing Then
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å reversere bilag. Melding fra PoGo: {response.Data?.validation.summary} - {response.Data?.validation.exception}")
                    Else
                        Throw New ComponentModel.WarningException($"Feil ved forsøk på å reversere bilag. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                    End If
                End If
            End If
        End Sub

        Partial Private Class NewtonsoftJsonDeserializer
            Implements RestSharp.Deserializers.IDeserializer
            Implements RestSharp.Serializers.ISerializer

            ''' <summary>
            ''' Implements both the RestSharp serializer and deserializer interfaces, so one object
            ''' can serve either direction. The settings built here have NullValueHandling.Ignore,
            ''' which leaves null-valued members out when objects are written.
            ''' </summary>
            Public Sub New()
                JsonSerializerSettings = New JsonSerializerSettings
                JsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore

                ' Declares the JSON media type for bodies written through this serializer.
                ContentType = "application/json"
            End Sub

            ''' <summary>
            ''' Unused for JSON Serialization
            ''' </summary>
            Public Property RootElement As String Implements RestSharp.Deserializers.IDeserializer.RootElement, RestSharp.Serializers.ISerializer.RootElement

        End Class

    End Class

End Class
