' Holds data record classes for the Tripletex service and a PowerOfficeGo client that calls that
' service's REST API through RestSharp. A PowerOfficeGo instance first refreshes its application
' key from a licence web service. Connect then trades the application key and a client key for an
' access token, which it attaches to the instance's RestClient, and every later call relies on
' that authenticator. Customer and project methods check or create records, the Get methods read
' lists, and the voucher methods post journals and return the new voucher id, which
' ReverseOutgoingInvoiceVoucher accepts. Failures reported by Connect or by the service are raised
' as WarningException.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports DRANEVEX.ElectronicVouchers.Tripletex
Imports RestSharp

Partial Public Class ElectronicVouchers
  Partial Public Class Tripletex

    ''' <summary>
    ''' Tripletex address record; employee and country hold whole nested records rather than plain
    ''' ids.
    ''' </summary>
    Public Class Address
      Inherits TripletexBaseClass
      Public employee As Employee
      Public addressLine1 As String
      Public addressLine2 As String
      Public postalCode As String
      Public city As String
      Public country As Country
      Public name As String

    End Class
    Public Class CustomerSupplierCategory
      Inherits TripletexBaseClass
      Public name As String
      Public number As String
      Public description As String
      ''' <summary>
      ''' Nullable, so an unset type stays Nothing instead of becoming 0.
      ''' </summary>
      Public type As Integer?
    End Class

    ''' <summary>
    ''' Employment record that points back to its employee and holds its detail rows in
    ''' employmentDetails, while each EmploymentDetails points back to its Employment. Dates are
    ''' kept as text, so the caller chooses their format.
    ''' </summary>
    Public Class Employment
      Inherits TripletexBaseClass
      Public employee As Employee
      Public employmentId As String
      Public startDate As String
      Public endDate As String
      Public division As Integer?
      Public lastSalaryChangeDate As String
      Public employmentDetails As EmploymentDetails()
    End Class

    Public Class ProjectCategory
      Inherits TripletexBaseClass
      Public name As String
      Public number As String
      Public description As String
    End Class

    Public Class ProductUnit
      Inherits TripletexBaseClass
      Public name As String
      Public nameShort As String
      Public commonCode As String
    End Class
    Public Class Country
      Inherits TripletexBaseClass
      Public name As String
      Public isoAlpha2Code As String
      Public isoAlpha3Code As String
    End Class
    ''' <summary>
    ''' One dated row of employment terms. Every numeric term is nullable, so a row can carry only
    ''' hourlyWage while annualSalary stays Nothing.
    ''' </summary>
    Public Class EmploymentDetails
      Inherits TripletexBaseClass
      Public employment As Employment
      Public [date] As String
      Public employmentType As Integer?
      Public remunerationType As Integer?
      Public workingHoursScheme As Integer?
      Public occupationCode As Integer?
      Public percentageOfFullTimeEquivalent As Decimal?
      Public annualSalary As Decimal?
      Public hourlyWage As Decimal?
    End Class
  End Class
  Partial Public Class PowerOfficeGo
#Region "Private variables"
    ''' <summary>
    ''' REST client used by every API call of this instance; Connect adds the bearer authenticator
    ''' to it. The Shared base address is already set when this instance field is initialized,
    ''' because Shared fields are initialized before any instance is built.
    ''' </summary>
    Private mClient As New RestClient(mApiBaseUrl)
#If DEBUG Then
    ''' <summary>
    ''' #If DEBUG picks which compiled-in application key is used. The field is Shared, so
    ''' RefreshConnectionInfo replaces it for every instance at once.
    ''' </summary>
    Private Shared mApplicationKey As String = "<POWEROFFICE-TEST-APPLICATION-KEY>"
#Else
    Private Shared mApplicationKey As String = "<POWEROFFICE-APPLICATION-KEY>"
#End If
#If DEBUG Then
    ''' <summary>
    ''' Both build configurations use the same API address.
    ''' </summary>
    Private Shared mApiBaseUrl As String = "https://api.poweroffice.net/"
#Else
    Private Shared mApiBaseUrl As String = "https://api.poweroffice.net/"
#End If
#If DEBUG Then
    ''' <summary>
    ''' OAuth token endpoint used by Connect; it is the same in both build configurations.
    ''' </summary>
    Private Shared mTokenUri As String = "https://api.poweroffice.net/OAuth/token"
#Else
    Private Shared mTokenUri As String = "https://api.poweroffice.net/OAuth/token"
#End If
    ''' <summary>
    ''' Access token from the last successful Connect; Nothing until then.
    ''' </summary>
    Private mBearer As String
    ''' <summary>
    ''' One serializer instance reused by the journal voucher posts.
    ''' </summary>
    Private mNewtonsoftJsonDeserializer As New NewtonsoftJsonDeserializer()
    ''' <summary>
    ''' Customer numbers known to exist. CustomerExists adds a number on a single match and
    ''' CreateCustomer adds one on success, so it never records a "not found" result. It lives as
    ''' long as this instance.
    ''' </summary>
    Private CustomerExistsCache As New HashSet(Of Long)
    ''' <summary>
    ''' Time of the last customer lookup, used by CustomerExists to space out requests. It starts at
    ''' DateTime.MinValue, so the first lookup never waits.
    ''' </summary>
    Private LastApiTime As DateTime

#End Region

    ''' <summary>
    ''' Asks the licence web service for connection info and copies its application key into the
    ''' Shared field. Any exception from that call returns False and leaves the compiled-in key in
    ''' place.
    ''' </summary>
    Private Shared Function RefreshConnectionInfo() As Boolean
      Dim Client As New no.galderel.galderellicence.GaldeRelLicence
      Dim CInfo As no.galderel.galderellicence.AccountingServerInfo
      Try
        CInfo = Client.GetAccoutingServerInfo("<LICENCE-SERVICE-KEY>")
      Catch ex As Exception
        Return False
      End Try
      
      mApplicationKey = CInfo.PowerOfficeGoApplicationKey

      Return True
    End Function

    ''' <summary>
    ''' Refreshes the application key before Connect uses it. The Boolean result is not checked, so
    ''' construction completes even when the licence service cannot be reached.
    ''' </summary>
    Public Sub New()
      RefreshConnectionInfo()
    End Sub

    ''' <summary>
    ''' Gives other code in the assembly the raw access token; it is Nothing until Connect succeeds.
    ''' </summary>
    Friend ReadOnly Property Bearer As String
      Get
        Return mBearer
      End Get
    End Property


    ''' <summary>
    ''' Connect to PowerOffice Go API using the given clientKey as Basic Auth and obtain the access_token
    ''' </summary>
    ''' <param name="clientKey"></param>
    Public Sub Connect(clientKey As String)
      Using client As New WebClient
        ' Basic credentials are the application key and the client key joined by a colon,
        ' ASCII-encoded, then Base64-encoded. For example, keys "a" and "b" give "Basic YTpi".
        client.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(mApplicationKey & ":" & clientKey))
        client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"

        Dim values As New System.Collections.Specialized.NameValueCollection
        ' Client-credentials grant: the form body is only grant_type=client_credentials, and
        ' UploadValues sends it as a POST.
        values.Add("grant_type", "client_credentials")
        Dim response As String

        Try
          ' WebClient throws on a transport error or on a non-success HTTP status. Either case is
          ' reported as a likely wrong client key.
          response = Encoding.Default.GetString(client.UploadValues(mTokenUri, values))
        Catch ex As Exception
          Throw New WarningException("Fikk ikke kontakt med PowerOffice Go (mest sannsynlig feil klientnøkkel) ")
        End Try

        Dim json As Newtonsoft.Json.Linq.JObject
        Try
          ' DirectCast fails when the body is valid JSON but not an object, such as an array. That
          ' case is reported the same way as text that cannot be parsed.
          json = DirectCast(JsonConvert.DeserializeObject(response), Newtonsoft.Json.Linq.JObject)
        Catch ex As Exception
          Throw New WarningException("Svaret fra PowerOffice Go var ikke på JSON formatet")
        End Try

        Dim accessToken As Newtonsoft.Json.Linq.JToken = Nothing
        ' The token goes to the RestClient authenticator, which sends it as a bearer header on
        ' later requests, and to mBearer for the Bearer property.
        If json.TryGetValue("access_token", accessToken) Then
          mClient.Authenticator = New RestSharp.Authenticators.JwtAuthenticator(accessToken.ToString)
          mBearer = accessToken.ToString
        Else
          Throw New WarningException("PowerOffice Go returnerte ingen Access Token når vi prøvde å logge inn.")
        End If
      End Using

    End Sub

    ''' <summary>
    ''' Looks up a customer by its Code. A cached number returns True with no request. Otherwise one
    ''' match caches the number and returns True. No match returns False without caching, so the
    ''' next call asks the service again. More than one match throws.
    ''' </summary>
    Public Function CustomerExists(customerNo As Long) As Boolean
      If CustomerExistsCache.Contains(customerNo) Then
        Return True
      Else
        Dim request As New RestRequest("customer", Method.GET)
        ' The filter compares Code with the number unquoted; for example, 1042 gives (Code eq
        ' 1042).
        request.AddQueryParameter("$filter", "(Code eq " & customerNo & ")")
        ' Simple pacing: if the previous lookup was under 100 ms ago, the thread sleeps a full 100
        ' ms. For example, 30 ms since the last call still waits 100 ms, not 70.
        If (Now - LastApiTime).TotalMilliseconds < 100 Then System.Threading.Thread.Sleep(100)
        Dim response As IRestResponse(Of PaginatedResponse(Of List(Of Customer))) = mClient.Execute(Of PaginatedResponse(Of List(Of Customer)))(request)
        LastApiTime = Now
        ' Error ladder repeated by the methods below. On HTTP 200 with a body, the service's
        ' success flag decides, and a False flag throws with its validation summary. No body
        ' throws. Statuses 401 and 403 get their own messages. Any other status reports the body's
        ' validation text when there is a body, else the HTTP status and description.
        If response.StatusCode = HttpStatusCode.OK Then
          If response.Data IsNot Nothing Then
            If response.Data.success Then
              If response.Data.data.Count = 1 Then
                CustomerExistsCache.Add(customerNo)
                Return True
              End If
              If response.Data.data.Count = 0 Then Return False
              Throw New WarningException(String.Format("Søk på kunde {0} fikk flere treff!", customerNo))
            End If
            Throw New WarningException(String.Format("Feil ved forsøk på å søke etter kunde. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
          End If
          Throw New WarningException("Søk på kunde returnerte ingenting")
        End If
        If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å søke etter kunde")
        If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke not rettigheter ved forsøk på å søke etter kunde")
        If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å søke etter kunde. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        Throw New WarningException(String.Format("Feil ved forsøk på å søke etter kunde. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
      End If
    End Function

    ''' <summary>
    ''' Maps the back-office customer onto the service's Customer model (the unqualified type, not
    ''' the Global.DRANEVEX.Customer argument) and posts it. On success the number is added to
    ''' CustomerExistsCache, so a later CustomerExists for it returns True without a request.
    ''' </summary>
    Public Sub CreateCustomer(value As Global.DRANEVEX.Customer)
      Dim newCustomer As New Customer
      newCustomer.code = value.CustomerNo
      newCustomer.emailAddress = value.Email
      newCustomer.mailAddress = New Address
      newCustomer.mailAddress.address1 = value.MailingAddress
      newCustomer.mailAddress.address2 = value.MailingAddress2
      newCustomer.mailAddress.city = value.MailingCity
      ' The country code is set only when Alpha2 has text; otherwise the field stays unset.
      ' MailingCountry itself is dereferenced here.
      If Not String.IsNullOrWhiteSpace(value.MailingCountry.Alpha2) Then newCustomer.mailAddress.countryCode = value.MailingCountry.Alpha2
      newCustomer.mailAddress.zipCode = value.MailingZip
      newCustomer.name = value.Name
      newCustomer.phoneNumber = value.Phone
      ' The company number is sent as the VAT number.
      newCustomer.vatNumber = value.CompanyNo
      Dim request As New RestRequest("customer", Method.POST)
      request.AddJsonBody(newCustomer)
      ' Unlike CustomerExists, this call is not paced by LastApiTime.
      Dim response As IRestResponse(Of PaginatedResponse(Of Customer)) = mClient.Execute(Of PaginatedResponse(Of Customer))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If response.Data.success Then
            CustomerExistsCache.Add(value.CustomerNo)
          Else
            Throw New WarningException(String.Format("Feil ved forsøk på å opprette kunde {0}. Melding fra PoGo: {1} - {2}", value.CustomerNo, response.Data?.validation.summary, response.Data?.validation.exception))
          End If
        Else
          Throw New WarningException(String.Format("Forsøk på å opprette kunde {0} returnerte ingenting", value.CustomerNo))
        End If
      Else
        If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å opprette kunde")
        If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke not rettigheter ved forsøk på å opprette kunde")
        If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å opprette kunde {0}. Melding fra PoGo: {1} - {2}", value.CustomerNo, response.Data?.validation.summary, response.Data?.validation.exception))
        Throw New WarningException(String.Format("Feil ved forsøk på å opprette kunde {0}. HTTP Status: {1} - {2}", value.CustomerNo, response.StatusCode, response.StatusDescription))
      End If
    End Sub

    ''' <summary>
    ''' Reads departments with one GET and no query parameters. The result is the data list of that
    ''' single response, and errors follow the ladder described in CustomerExists.
    ''' </summary>
    Public Function GetDepartments() As List(Of Department)
      Dim request As New RestRequest("Department", Method.GET)
      Dim response As IRestResponse(Of PaginatedResponse(Of List(Of Department))) = mClient.Execute(Of PaginatedResponse(Of List(Of Department)))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If response.Data.success Then Return response.Data.data
          Throw New WarningException(String.Format("Feil ved henting av avdelinger. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        End If
        Throw New WarningException("Henting av avdelinger returnerte ingenting")
      End If
      If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å hente avdelinger")
      If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke nok rettigheter ved forsøk på å hente avdelinger")
      If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å hente avdelinger. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
      Throw New WarningException(String.Format("Feil ved forsøk på å hente avdelinger. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
    End Function

    ''' <summary>
    ''' Reads projects with one GET and no query parameters, returning the data list of that
    ''' response and throwing by the same ladder.
    ''' </summary>
    Public Function GetProjects() As List(Of Project)
      Dim request As New RestRequest("Project", Method.GET)
      Dim response As IRestResponse(Of PaginatedResponse(Of List(Of Project))) = mClient.Execute(Of PaginatedResponse(Of List(Of Project)))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If response.Data.success Then Return response.Data.data
          Throw New WarningException(String.Format("Feil ved henting av prosjekter. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        End If
        Throw New WarningException("Henting av prosjekter returnerte ingenting")
      End If
      If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å hente prosjekter")
      If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke nok rettigheter ved forsøk på å hente prosjekter")
      If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å hente prosjekter. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
      Throw New WarningException(String.Format("Feil ved forsøk på å hente prosjekter. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
    End Function

    ''' <summary>
    ''' Posts a project whose Code is the project number as text; for example, 17 becomes "17".
    ''' Nothing is cached and the response data is not read, so success shows only in the absence of
    ''' an exception.
    ''' </summary>
    Public Sub CreateProject(value As Global.DRANEVEX.Project)
      Dim newProject As New Project
      newProject.Code = CStr(value.ProjectNo)
      newProject.Name = value.Name
      Dim request As New RestRequest("Project", Method.POST)
      request.AddJsonBody(newProject)
      Dim response As IRestResponse(Of PaginatedResponse(Of Project)) = mClient.Execute(Of PaginatedResponse(Of Project))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If Not response.Data.success Then
            Throw New WarningException(String.Format("Feil ved forsøk på å opprette prosjekt {0}. Melding fra PoGo: {1} - {2}", value.ProjectNo, response.Data?.validation.summary, response.Data?.validation.exception))
          End If
        Else
          Throw New WarningException(String.Format("Forsøk på å opprette prosjekt {0} returnerte ingenting", value.ProjectNo))
        End If
      Else
        If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å opprette prosjekt")
        If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke not rettigheter ved forsøk på å opprette prosjekt")
        If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å opprette prosjekt {0}. Melding fra PoGo: {1} - {2}", value.ProjectNo, response.Data?.validation.summary, response.Data?.validation.exception))
        Throw New WarningException(String.Format("Feil ved forsøk på å opprette prosjekt {0}. HTTP Status: {1} - {2}", value.ProjectNo, response.StatusCode, response.StatusDescription))
      End If
    End Sub

    ''' <summary>
    ''' Reads general ledger accounts with one GET and returns that response's data list, throwing
    ''' by the same error ladder.
    ''' </summary>
    Public Function GetGeneralLedgerAccounts() As List(Of GeneralLedgerAccount)
      Dim request As New RestRequest("GeneralLedgerAccount", Method.GET)
      Dim response As IRestResponse(Of PaginatedResponse(Of List(Of GeneralLedgerAccount))) = mClient.Execute(Of PaginatedResponse(Of List(Of GeneralLedgerAccount)))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If response.Data.success Then Return response.Data.data
          Throw New WarningException(String.Format("Feil ved henting av hovedbokskontoer. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        End If
        Throw New WarningException("Henting av hovedbokskontoer returnerte ingenting")
      End If
      If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å hente hovedbokskontoer")
      If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke nok rettigheter ved forsøk på å hente hovedbokskontoer")
      If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å hente hovedbokskontoer. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
      Throw New WarningException(String.Format("Feil ved forsøk på å hente hovedbokskontoer. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
    End Function

    ''' <summary>
    ''' Posts a cash journal voucher and returns the id the service gives the new voucher. The body
    ''' is written by mNewtonsoftJsonDeserializer, whose settings ignore null values, instead of
    ''' RestSharp's default serializer.
    ''' </summary>
    Public Function PostCashJournalVoucher(value As CashJournalVoucher) As String
      Dim request As New RestRequest("Voucher/CashJournalVoucher", Method.POST)
      request.JsonSerializer = mNewtonsoftJsonDeserializer
      request.AddJsonBody(value)
      Dim response As IRestResponse(Of PaginatedResponse(Of CashJournalVoucher)) = mClient.Execute(Of PaginatedResponse(Of CashJournalVoucher))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If response.Data.success Then Return response.Data.data.id
          Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        End If
        Throw New WarningException("Postering av bilag returnerte ingenting")
      End If
      If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å postere bilag")
      If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke not rettigheter ved forsøk på å postere bilag")
      If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
      Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
    End Function

    ''' <summary>
    ''' Takes the same OutgoingInvoiceVoucher model as PostOutgoingInvoiceVoucher but posts it to
    ''' the manual journal endpoint, also through the shared serializer, and returns the new voucher
    ''' id.
    ''' </summary>
    Public Function PostManualJournalVoucher(value As OutgoingInvoiceVoucher) As String
      Dim request As New RestRequest("Voucher/ManualJournalVoucher", Method.POST)
      request.JsonSerializer = mNewtonsoftJsonDeserializer
      request.AddJsonBody(value)
      Dim response As IRestResponse(Of PaginatedResponse(Of OutgoingInvoiceVoucher)) = mClient.Execute(Of PaginatedResponse(Of OutgoingInvoiceVoucher))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If response.Data.success Then Return response.Data.data.id
          Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        End If
        Throw New WarningException("Postering av bilag returnerte ingenting")
      End If
      If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å postere bilag")
      If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke not rettigheter ved forsøk på å postere bilag")
      If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
      Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
    End Function

    ''' <summary>
    ''' No JsonSerializer is set here, so RestSharp's default JSON serializer writes the body. The
    ''' returned voucher id is the value ReverseOutgoingInvoiceVoucher expects.
    ''' </summary>
    Public Function PostOutgoingInvoiceVoucher(value As OutgoingInvoiceVoucher) As String
      Dim request As New RestRequest("Voucher/OutgoingInvoiceVoucher", Method.POST)
      request.AddJsonBody(value)
      Dim response As IRestResponse(Of PaginatedResponse(Of OutgoingInvoiceVoucher)) = mClient.Execute(Of PaginatedResponse(Of OutgoingInvoiceVoucher))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If response.Data.success Then Return response.Data.data.id
          Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        End If
        Throw New WarningException("Postering av bilag returnerte ingenting")
      End If
      If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å postere bilag")
      If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke not rettigheter ved forsøk på å postere bilag")
      If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
      Throw New WarningException(String.Format("Feil ved forsøk på å postere bilag. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
    End Function

    ''' <summary>
    ''' Reverses a voucher by id. The id fills the {voucherId} segment, so id abc gives
    ''' Voucher/OutgoingInvoiceVoucher/Reverse/abc. Success returns nothing, and every other outcome
    ''' throws.
    ''' </summary>
    Public Sub ReverseOutgoingInvoiceVoucher(value As String)
      Dim request As New RestRequest("Voucher/OutgoingInvoiceVoucher/Reverse/{voucherId}", Method.POST)
      request.AddUrlSegment("voucherId", value)
      Dim response As IRestResponse(Of PaginatedResponse(Of OutgoingInvoiceVoucher)) = mClient.Execute(Of PaginatedResponse(Of OutgoingInvoiceVoucher))(request)
      If response.StatusCode = HttpStatusCode.OK Then
        If response.Data IsNot Nothing Then
          If Not response.Data.success Then Throw New WarningException(String.Format("Feil ved forsøk på å reversere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        Else
          Throw New WarningException("Reversering av bilag returnerte ingenting")
        End If
      Else
        If response.StatusCode = HttpStatusCode.Unauthorized Then Throw New WarningException("Login feilet ved forsøk på å reversere bilag")
        If response.StatusCode = HttpStatusCode.Forbidden Then Throw New WarningException("Ikke not rettigheter ved forsøk på å reversere bilag")
        If response.Data IsNot Nothing Then Throw New WarningException(String.Format("Feil ved forsøk på å reversere bilag. Melding fra PoGo: {0} - {1}", response.Data?.validation.summary, response.Data?.validation.exception))
        Throw New WarningException(String.Format("Feil ved forsøk på å reversere bilag. HTTP Status: {0} - {1}", response.StatusCode, response.StatusDescription))
      End If
    End Sub

    Partial Private Class NewtonsoftJsonDeserializer
      Implements RestSharp.Deserializers.IDeserializer, RestSharp.Serializers.ISerializer

      ''' <summary>
      ''' Settings built once in the constructor. NullValueHandling.Ignore leaves null members out
      ''' wherever these settings are applied.
      ''' </summary>
      Private JsonSerializerSettings As Newtonsoft.Json.JsonSerializerSettings

      Public Sub New()
        JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings()
        JsonSerializerSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        ContentType = "application/json"
      End Sub

      ''' <summary>
      ''' RootElement and Namespace each implement the matching member of both RestSharp interfaces
      ''' at once, so one instance can act as a request serializer and a response deserializer.
      ''' </summary>
      Public Property RootElement As String Implements RestSharp.Deserializers.IDeserializer.RootElement, RestSharp.Serializers.ISerializer.RootElement

      Public Property [Namespace] As String Implements RestSharp.Deserializers.IDeserializer.[Namespace], RestSharp.Serializers.ISerializer.[Namespace]
    End Class
  End Class
End Class
