' Wraps several accounting REST back ends with RestSharp and holds the data shapes each one sends
' or receives. UniMicro posts journal-entry drafts as JSON through a Newtonsoft serializer that
' leaves out null members, and it reads products and customers. A failed post becomes a
' WarningException built from the server's error body, while a failed read returns Nothing and
' sets LastErrorMessage. AltalioApi posts a Bundle of master data and vouchers with Basic
' authentication and signals failure through a False result plus LastErrorResponse. WS_Voucher
' posts a VUXML document as XML and checks the error flags in the document that comes back, and
' BusinessNXT sets up its JSON client when constructed.
Imports RestSharp

Partial Public Class ElectronicVouchers

    Partial Public Class UniMicro

        ''' <summary>
        ''' Sends the whole list as one JSON array to biz/journalentries and returns True on 200 or
        ''' 204. It never returns False: a 401 and every other status end in a WarningException, so
        ''' callers must catch that exception rather than test the result.
        ''' </summary>
        Function PostVouchers(value As List(Of VoucherEntry), queryParameters As Dictionary(Of String, String)) As Boolean
            Dim request = New RestRequest("biz/journalentries", Method.POST)

            ' Nothing means no query string; otherwise every pair is added to the URL as a query
            ' parameter.
            If queryParameters IsNot Nothing Then
                For Each entry In queryParameters
                    request.AddQueryParameter(entry.Key, entry.Value)
                Next
            End If

            ' Set before AddJsonBody so the body is written by the Newtonsoft serializer and its
            ' settings, e.g. a DraftLine whose VatTypeID is Nothing is sent with no VatTypeID key
            ' at all.
            request.JsonSerializer = Me.mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)

            Dim response As IRestResponse = Me.Client.Execute(request)

            ' 204 also counts as success, for a post that is answered without a body.
            If response.StatusCode = Net.HttpStatusCode.OK OrElse response.StatusCode = Net.HttpStatusCode.NoContent Then
                Return True
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Throw New ComponentModel.WarningException("Login feilet")
            Else
                ' errorResult stays Nothing when the content cannot be read as an ErrorResponse,
                ' because that exception is swallowed and control falls through to the generic
                ' warning.
                Dim errorResult As ErrorResponse
                Try
                    errorResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Exception
                    'Just ignore
                End Try
                ' Example: a body with Message "X" and Messages holding one entry with ln "A"
                ' throws a warning whose text lists "X" and "A" on separate lines after the
                ' heading.
                If errorResult IsNot Nothing Then
                    Dim errors As New List(Of String)
                    If Not String.IsNullOrWhiteSpace(errorResult.Message) Then
                        errors.Add(errorResult.Message)
                    End If
                    If errorResult.Messages IsNot Nothing Then
                        For Each errorMessage In errorResult.Messages
                            ' Each ln is taken as sent, without the blank check that is applied to
                            ' Message.
                            errors.Add(errorMessage.ln)
                        Next
                    End If
                    ' The detailed warning is thrown only when at least one text was collected; a
                    ' parsed body with no texts reaches the generic warning below.
                    If errors.Count > 0 Then
                        Throw New ComponentModel.WarningException("Feil ved oppretting av kladd: " & vbNewLine & Join(errors.ToArray, vbNewLine))
                    End If
                End If
                ' Reached when the body did not parse or held no messages, so the status code and
                ' description are the only detail given.
                Throw New ComponentModel.WarningException("Ukjent feil ed oppretting av kladd: " & response.StatusCode & " " & response.StatusDescription)
            End If
        End Function

        ''' <summary>
        ''' Runs a typed Execute and returns the deserialized list on 200. On any other status,
        ''' including a request that got no answer, it sets LastErrorMessage and returns Nothing, so
        ''' callers must test for Nothing before using the result.
        ''' </summary>
        Function GetProducts() As List(Of Product)
            Dim request = New RestRequest("biz/products", Method.GET)
            Dim response As IRestResponse(Of List(Of Product)) = Me.Client.Execute(Of List(Of Product))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                ' Data is whatever the client's deserializer built from the body.
                Return response.Data
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Me.LastErrorMessage = "Feil brukernavn eller passord"
                Return Nothing
            Else
                Me.LastErrorMessage = "Hent produkter returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return Nothing
            End If
        End Function

        Function GetCustomers() As List(Of Customer)
            ' The expand query asks the server to include each customer's Info and its
            ' InvoiceAddress, which fill Customer.Info and BusinessRelation.InvoiceAddress.
            Dim request = New RestRequest("biz/customers?expand=Info,Info.InvoiceAddress", Method.GET)
            Dim response As IRestResponse(Of List(Of Customer)) = Me.Client.Execute(Of List(Of Customer))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                Return response.Data
            ElseIf response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Me.LastErrorMessage = "Feil brukernavn eller passord"
                Return Nothing
            Else
                ' Same outcome as GetProducts: Nothing plus a message that quotes the status code
                ' and description.
                Me.LastErrorMessage = "Hent kunder returnerte error: " & response.StatusCode & " " & response.StatusDescription
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' One object serves both directions for RestSharp. Serialize writes request bodies with
        ''' the settings below, and Deserialize reads response content with Newtonsoft defaults, so
        ''' null-skipping applies only to outgoing JSON.
        ''' </summary>
        Private Class NewtonsoftJsonDeserializer
            Implements RestSharp.Serializers.ISerializer
            Implements RestSharp.Deserializers.IDeserializer

            ''' <summary>
            ''' Ignore leaves null members out of the written JSON instead of writing them as null,
            ''' e.g. a Dimensions with only ProjectID set is sent with just that key.
            ''' </summary>
            Private JsonSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings With {
                .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            }

            Public Sub New()
                ' RestSharp reads ContentType from the serializer to label the request body.
                ContentType = "application/json"
            End Sub

            Public Function Deserialize(Of T)(response As RestSharp.IRestResponse) As T Implements RestSharp.Deserializers.IDeserializer.Deserialize
                ' RootElement, Namespace and DateFormat are not consulted; the whole content
                ' string goes to JsonConvert.
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            Public Function Serialize(obj As Object) As String Implements RestSharp.Serializers.ISerializer.Serialize
                Return Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function

            ''' <summary>
            ''' These properties satisfy the two interfaces; nothing in this class reads them.
            ''' </summary>
            Public Property RootElement As String Implements RestSharp.Deserializers.IDeserializer.RootElement, RestSharp.Serializers.ISerializer.RootElement
            Public Property [Namespace] As String Implements RestSharp.Deserializers.IDeserializer.Namespace, RestSharp.Serializers.ISerializer.Namespace
            Public Property DateFormat As String Implements RestSharp.Serializers.ISerializer.DateFormat, RestSharp.Deserializers.IDeserializer.DateFormat
            Public Property ContentType As String Implements RestSharp.Serializers.ISerializer.ContentType

        End Class

        ''' <summary>
        ''' Adds the bearer token and company key as headers on each request it authenticates;
        ''' Bearer and CompanyKey must be filled before the first request runs.
        ''' </summary>
        Private Class Authenticator
            Implements RestSharp.Authenticators.IAuthenticator

            Public Bearer As String
            Public CompanyKey As String

            Public Sub Authenticate(client As IRestClient, request As IRestRequest) Implements RestSharp.Authenticators.IAuthenticator.Authenticate
                ' Attempts is 0 only before the first execution, so a request that is executed
                ' again does not get the two headers a second time.
                If request.Attempts = 0 Then
                    request.AddHeader("Authorization", "Bearer " & Me.Bearer)
                    request.AddHeader("CompanyKey", Me.CompanyKey)
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Carries the credentials as public fields so they can be serialized; the constructor only
        ''' copies its arguments.
        ''' </summary>
        Private Class Login
            Public Sub New(userName As String, password As String)
                Me.UserName = userName
                Me.Password = password
            End Sub
            Public UserName As String
            Public Password As String
        End Class

        Public Class Company
            Public Name As String
            Public Key As String
            Public OrganizationNumber As String
        End Class

        ''' <summary>
        ''' Pairs the server's internal ID with the visible number, the same shape used by Vat,
        ''' Project, Department and Dimension5.
        ''' </summary>
        Private Class Account
            Public ID As Long
            Public AccountNumber As Long
        End Class

        Private Class Vat
            Public ID As Long
            Public VatCode As String
        End Class

        Private Class Project
            Public ID As Long
            Public ProjectNumber As Long
        End Class

        Private Class Department
            Public ID As Long
            Public DepartmentNumber As Long
        End Class

        Private Class Dimension5
            Public ID As Long
            Public Number As Long
        End Class

        Public Class Email
            Public EmailAddress As String
        End Class

        Public Class Phone
            Public Number As String
        End Class

        Public Class Address
            Public AddressLine1 As String
            Public AddressLine2 As String
            Public PostalCode As String
            Public City As String
            Public Country As String
            Public CountryCode As String
            Public ShippingAddress As String
        End Class

        Public Class BusinessRelation
            Public Name As String
            Public InvoiceAddress As Address
            Public DefaultPhone As Phone
            Public DefaultEmail As Email
        End Class

        Public Class Customer
            ''' <summary>
            ''' Both numbers are nullable, so a value missing from the JSON reads as Nothing rather
            ''' than 0.
            ''' </summary>
            Public ID As Long?
            Public CustomerNumber As Long?
            Public OrgNumber As String
            Public Info As BusinessRelation
            ''' <summary>
            ''' The field name matches the JSON key, leading underscore included, so Newtonsoft can
            ''' map it by name; values stay as raw Object.
            ''' </summary>
            Public _validationResults As Dictionary(Of String, Object)
        End Class

        Public Class ValidationResult
            Public Message As String
        End Class

        ''' <summary>
        ''' Error body shape read by PostVouchers: a single Message, a Messages array, or both,
        ''' taken in that order.
        ''' </summary>
        Public Class ErrorResponse
            Public Messages As Message()
            Public Message As String
        End Class

        Public Class Message
            ''' <summary>
            ''' ln is the member name as the JSON uses it, and PostVouchers takes only this text
            ''' from each entry.
            ''' </summary>
            Public ln As String

        End Class

        ''' <summary>
        ''' AccountId and Amount are value types and are always written, as 0 when unset, while
        ''' VatTypeID and Dimensions are left out of the body when they are Nothing.
        ''' </summary>
        Public Class DraftLine
            Public AccountId As Long
            Public Amount As Decimal
            Public Description As String
            ''' <summary>
            ''' The dates travel as strings, so their format is whatever the caller puts in.
            ''' </summary>
            Public DueDate As String
            Public PaymentID As String
            Public FinancialDate As String
            Public InvoiceNumber As String
            Public VatTypeID As Integer?
            Public Dimensions As Dimensions
        End Class

        ''' <summary>
        ''' Each ID is nullable, so an unused dimension is omitted from the body rather than sent as
        ''' 0.
        ''' </summary>
        Public Class Dimensions
            Public DepartmentID As Long?
            Public ProjectID As Long?
            Public Dimension5ID As Long?
        End Class

        ''' <summary>
        ''' DraftLines starts as an empty list, so lines can be added right away without creating it
        ''' first.
        ''' </summary>
        Public Class VoucherEntry
            Public Description As String
            Public DraftLines As New List(Of DraftLine)
        End Class

        ''' <summary>
        ''' Every member is nullable or a reference type, so fields missing from the server's JSON
        ''' read as Nothing instead of 0 or False.
        ''' </summary>
        Public Class Product
            Public StatusCode As Long?
            Public AverageCost As Decimal?
            Public [Type] As String
            Public Unit As String
            Public ID As Long?
            Public CreatedBy As String
            Public DefaultProductCategoryID As Long?
            Public UpdatedAt As Date?
            Public ImageFileID As Long?
            Public VariansParentID As Long?
            Public PartName As String
            Public PriceIncVat As Decimal?
            Public Deleted As Boolean?
            Public DimensionsID As Long?
            Public UpdatedBy As String
            Public Description As String
            Public Name As String
            Public PriceExVat As Decimal?
            Public ListPrice As Decimal?
            Public VatTypeID As Long?
            Public CreatedAt As DateTime?
            Public CostPrice As Decimal?
            Public AccountID As Long?
            Public CalculateGrossPriceBasedOnNetPrice As Boolean?
            Public Dimensions As Dimensions
        End Class

    End Class

    ''' <summary>
    ''' Posts voucher bundles with Basic authentication. A call never throws for HTTP errors;
    ''' failures come back as False, with details in LastErrorResponse.
    ''' </summary>
    Public Class AltalioApi
        Private Client As RestClient

        ''' <summary>
        ''' Lower-case property names match the keys of the server's JSON error body.
        ''' </summary>
        Public Class ErrorResponse

            Public Property developerMessage As String

            Public Property userMessage As String

            Public Property errorCode As Integer

            Public Property moreInfo As String

        End Class

        ''' <summary>
        ''' PostVouchers clears this at the start of each call and fills it on each failure path, so
        ''' it describes only the latest call.
        ''' </summary>
        Public LastErrorResponse As ErrorResponse

        Public Sub New(baseUrl As String, username As String, password As String)
            Me.Client = New RestClient(baseUrl)
            Me.Client.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(username, password)
        End Sub

        ''' <summary>
        ''' endpoint is resolved against the base URL given to the constructor. The result is True
        ''' only for a 200 that carried no read error.
        ''' </summary>
        Public Function PostVouchers(value As Bundle, endpoint As String) As Boolean
            ' Cleared first so an error from an earlier call is not reported for this one.
            Me.LastErrorResponse = Nothing

            Dim request = New RestRequest(endpoint, Method.POST)
            ' The Bundle is written by the client's default JSON serializer; no Newtonsoft
            ' serializer is set on this request.
            request.AddJsonBody(value)

            ' The response is typed as ErrorResponse because only failure bodies are read; on 200
            ' the Data is ignored.
            Dim response As IRestResponse(Of ErrorResponse) = Me.Client.Execute(Of ErrorResponse)(request)

            ' ErrorException is set when the request failed or the body could not be deserialized
            ' into ErrorResponse; in either case the status switch is skipped.
            If response.ErrorException Is Nothing Then
                Select Case response.StatusCode
                    Case Net.HttpStatusCode.OK
                        Return True
                    Case Net.HttpStatusCode.BadRequest
                        ' Each failure case prefers the server's own error body and builds a local
                        ' userMessage only when none was parsed, e.g. a 400 with an empty body
                        ' gets a text quoting the status code and description.
                        If response.Data IsNot Nothing Then
                            Me.LastErrorResponse = response.Data
                        Else
                            Me.LastErrorResponse = New ErrorResponse
                            Me.LastErrorResponse.userMessage = "ALTALIO regnskap api server returnerte " & response.StatusCode & "-" & response.StatusDescription & ", men ikke noe mer info enn det. Kanskje loggen på websiden for ALTALIO regnskap api har mer info."
                        End If
                        Return False
                    ' 401 and 407 fall back to different texts: the 401 text points to the API
                    ' credentials, the 407 text to the accounting-system settings in the program.
                    Case Net.HttpStatusCode.Unauthorized
                        If response.Data IsNot Nothing Then
                            Me.LastErrorResponse = response.Data
                        Else
                            Me.LastErrorResponse = New ErrorResponse
                            Me.LastErrorResponse.userMessage = "Ugyldig brukernavn/passord for tilgang til ALTALIO regnskap api. Kontakt din forhandler."
                        End If
                        Return False
                    Case Net.HttpStatusCode.ProxyAuthenticationRequired
                        If response.Data IsNot Nothing Then
                            Me.LastErrorResponse = response.Data
                        Else
                            Me.LastErrorResponse = New ErrorResponse
                            Me.LastErrorResponse.userMessage = "Ugyldig brukernavn/passord for tilgang til regnskapssystemet. Gå inn i programinnstillinger - regnskap og klikk på knappen for å konfigurere regnskapsinstillinger for ALTALIO regnskap api"
                        End If
                        Return False
                    Case Net.HttpStatusCode.InternalServerError
                        If response.Data IsNot Nothing Then
                            Me.LastErrorResponse = response.Data
                        Else
                            Me.LastErrorResponse = New ErrorResponse
                            Me.LastErrorResponse.userMessage = "ALTALIO regnskap api serveren feilet. Forsøk igjen om en liten stund."
                        End If
                        Return False
                    Case Else
                        If response.Data IsNot Nothing Then
                            Me.LastErrorResponse = response.Data
                        Else
                            Me.LastErrorResponse = New ErrorResponse
                            Me.LastErrorResponse.userMessage = "ALTALIO regnskap api server returnerte " & response.StatusCode & "-" & response.StatusDescription & ", men ikke noe mer info enn det. Kontakt din forhandler dersom feilen vedvarer."
                        End If
                        Return False
                End Select
            End If
            ' Reached only when ErrorException was set; the client's ErrorMessage is embedded in
            ' the userMessage.
            Me.LastErrorResponse = New ErrorResponse
            Me.LastErrorResponse.userMessage = "ALTALIO regnskap api server returnerte en feilmelding: " & response.ErrorMessage & ". Kontakt din forhandler dersom feilen vedvarer."
        End Function

        ''' <summary>
        ''' All lists start empty, so callers can add to them directly and a list left untouched is
        ''' sent as an empty array.
        ''' </summary>
        Public Class Bundle
            Public JournalNo As Integer
            Public VoucherOrigin As Integer
            Public Customers As New List(Of Customer)
            Public Projects As New List(Of Project)
            Public Departments As New List(Of Department)
            Public AcObjects As New List(Of AcObject)
            Public Currencies As New List(Of Currency)
            Public Vouchers As New List(Of Voucher)
        End Class

        Public Class Voucher
            Public VoucherType As Integer
            Public VoucherNo As Integer
            Public InvoiceNo As Integer
            ''' <summary>
            ''' DueDate is the only optional member here; the other value types are always sent, as
            ''' 0 when unset.
            ''' </summary>
            Public VoucherDate As DateTime
            Public CurrencyISO As String
            Public CurrencyAmount As Decimal
            Public Description As String
            Public Account As Integer
            Public Amount As Decimal
            Public VatAmount As Decimal
            Public BrtoAmount As Decimal
            Public VatCode As Integer
            Public VatPercentage As Decimal
            Public ExternalVatCode As String
            Public AccountType As Integer
            Public KidCode As String
            Public DueDate As DateTime?
            Public Project As Integer
            Public Department As Integer
            Public AcObject As Integer
        End Class

        Public Class Customer
            Implements IComparable(Of Customer)

            Public CustomerNo As Integer
            Public Name As String
            Public MailingAddress As String
            Public MailingAddress2 As String
            Public MailingZip As String
            Public MailingCity As String
            Public CountryCode As String
            Public VisitingAddress As String
            Public VisitingZip As String
            Public VisitingCity As String
            Public CompanyNo As String
            Public Phone As String
            Public Email As String
            Public Contact As String
            Public Phone2 As String
            Public Email2 As String
            Public PaymentTermMonths As Integer
            Public PaymentTermDays As Integer
            Public InvoiceEmail As String
            Public ReminderEmail As String
            Public Telefax As String

            Public Overloads Function CompareTo(other As Customer) As Integer Implements IComparable(Of Customer).CompareTo
                Return If(Me.CustomerNo = other.CustomerNo, -1, 0)
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                ' Equality depends only on CustomerNo; obj must be a Customer for the cast to
                ' succeed.
                Return Me.CustomerNo = CType(obj, Customer).CustomerNo
            End Function
        End Class

        Public Class Project
            Implements IComparable(Of Project)

            Public ProjectNo As Integer
            Public Name As String
            Public Description As String
            Public StartDate As DateTime
            Public StopDate As DateTime?

            Public Overloads Function CompareTo(other As Project) As Integer Implements IComparable(Of Project).CompareTo
                Return If(Me.ProjectNo = other.ProjectNo, -1, 0)
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                ' Equality depends only on ProjectNo; obj must be a Project.
                Return Me.ProjectNo = CType(obj, Project).ProjectNo
            End Function
        End Class

        Public Class Department
            Implements IComparable(Of Department)

            Public DepartmentNo As Integer
            Public Name As String

            Public Overloads Function CompareTo(other As Department) As Integer Implements IComparable(Of Department).CompareTo
                Return If(Me.DepartmentNo = other.DepartmentNo, -1, 0)
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                ' Equality depends only on DepartmentNo; obj must be a Department.
                Return Me.DepartmentNo = CType(obj, Department).DepartmentNo
            End Function
        End Class

        Public Class AcObject
            Implements IComparable(Of AcObject)

            Public AcObjectNo As Integer
            Public Name As String

            Public Overloads Function CompareTo(other As AcObject) As Integer Implements IComparable(Of AcObject).CompareTo
                Return If(Me.AcObjectNo = other.AcObjectNo, -1, 0)
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                ' Equality depends only on AcObjectNo; obj must be an AcObject.
                Return Me.AcObjectNo = CType(obj, AcObject).AcObjectNo
            End Function
        End Class

        Public Class Currency
            Implements IComparable(Of Currency)

            Public ISO As String
            Public Name As String
            Public ExchangeRate As Decimal
            Public ExchangeUnit As Integer
            Public AccountingCurrencyCode As String

            Public Overloads Function CompareTo(other As Currency) As Integer Implements IComparable(Of Currency).CompareTo
                Return If(Me.ISO = other.ISO, -1, 0)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Posts VUXML documents with Basic authentication. Results come back as a Boolean, with the
    ''' reason in LastErrorMessage.
    ''' </summary>
    Public Class WS_Voucher
        Private Client As RestClient

        Public Sub New(baseUrl As String, username As String, password As String)
            Me.Client = New RestClient(baseUrl)
            Me.Client.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(username, password)
            ' Registering the .NET XML deserializer for application/xml lets Execute(Of VUXML)
            ' fill response.Data from the reply.
            Me.Client.AddHandler("application/xml", New RestSharp.Deserializers.DotNetXmlDeserializer())
        End Sub

        Public LastErrorMessage As String

        Function PostVouchers(value As VUXML) As Boolean

            ' No resource is given, so the document is posted to the base URL itself.
            Dim request = New RestRequest(Method.POST)

            ' The body is written by the .NET XmlSerializer, the same mechanism that reads the
            ' reply.
            request.XmlSerializer = New RestSharp.Serializers.DotNetXmlSerializer()
            request.AddXmlBody(value)

            Dim response As IRestResponse(Of VUXML) = Me.Client.Execute(Of VUXML)(request)

            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(VUXML))
            Dim xml As VUXML = CType(serializer.Deserialize(New System.IO.StringReader(response.Content)), VUXML)

            ' Only 200 is examined in detail; every other status is treated as failure.
            Select Case response.StatusCode
                Case Net.HttpStatusCode.OK
                    ' The checks run from coarse to fine: no document, no vouchers element, an
                    ' empty voucher array, then the batch-level error flag. Only a document that
                    ' passes all four returns True.
                    If response.Data Is Nothing Then
                        Me.LastErrorMessage = "Vi fikk sendt data til Visma, men Visma returnerte blankt svar. Sjekk opp manuelt."
                        Return False
                    ElseIf response.Data.vouchers Is Nothing Then
                        Me.LastErrorMessage = "Vi fikk sendt data til Visma, men Visma returnerte ikke et vouchers objekt. Sjekk opp manuelt."
                        Return False
                    ElseIf response.Data.vouchers.voucher.Length = 0 Then
                        Me.LastErrorMessage = "Vi fikk sendt data til Visma, men Visma returnerte ingen bilag. Sjekk opp manuelt."
                        Return False
                    ElseIf response.Data.vouchers.errorFlag = errorFlagTYPE.ERROR Then
                        Dim errors As New List(Of String)
                        For Each voucher In response.Data.vouchers.voucher
                            ' Only vouchers flagged ERROR are searched; both their own messages
                            ' and those of every transaction are collected, and blank texts are
                            ' skipped.
                            If voucher.errorFlag = errorFlagTYPE.ERROR Then
                                If voucher.errorMessages IsNot Nothing Then
                                    For Each message In voucher.errorMessages
                                        If Not String.IsNullOrWhiteSpace(message) Then
                                            ' Example: voucher 12 with the message "X" adds the
                                            ' line "Bilag 12: X".
                                            errors.Add(String.Format("Bilag {0}: {1}", voucher.voucherNo, message))
                                        End If
                                    Next
                                End If
                                For Each trans In voucher.transaction
                                    If trans.errorMessages IsNot Nothing Then
                                        For Each message In trans.errorMessages
                                            If Not String.IsNullOrWhiteSpace(message) Then
                                                ' A transaction line quotes its first Items entry
                                                ' and its voucherText next to the voucher number, so
                                                ' the user can locate the line.
                                                errors.Add(String.Format("Bilag {0}, trans {1} {2}: {3}", voucher.voucherNo, trans.Items(0), trans.voucherText, message))
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                        ' An ERROR flag with no texts still fails, with a message asking for a
                        ' manual check.
                        If errors.Count = 0 Then
                            Me.LastErrorMessage = "Visma markerte sendingen med ERROR, men vi fant ingen feilmeldinger. Sjekk opp manuelt."
                            Return False
                        Else
                            Me.LastErrorMessage = String.Format("Visma returnerte noen feilmeldinger.{0}{1}", vbNewLine, Join(errors.ToArray, vbNewLine))
                            Return False
                        End If
                    End If
                    Return True
                Case Else
                    ' A positive status means the server answered, so its content is quoted;
                    ' otherwise the full exception text is used.
                    If response.StatusCode > 0 Then
                        Me.LastErrorMessage = String.Format("{0}-{1} ({2})", response.StatusCode, response.StatusDescription, response.Content)
                        Return False
                    ElseIf response.ErrorException IsNot Nothing Then
                        Me.LastErrorMessage = String.Format("Feilmelding: {0}", response.ErrorException.ToString)
                        Return False
                    End If
            End Select
        End Function

    End Class

    Partial Public Class BusinessNXT

        ''' <summary>
        ''' Field initializers run before the constructor body, so mApiBaseUrl must already hold its
        ''' value when an instance is created.
        ''' </summary>
        Private mClient As New RestSharp.RestClient(mApiBaseUrl)
        Private mNewtonsoftJsonDeserializer As New NewtonsoftJsonDeserializer

        ''' <summary>
        ''' A HashSet keeps each Long once; adding a value that is already present leaves the set
        ''' unchanged.
        ''' </summary>
        Private CustomerExistsCache As New HashSet(Of Long)

        ''' <summary>
        ''' Any exception from the licence call is caught and reported as False; True means the call
        ''' completed.
        ''' </summary>
        Private Shared Function RefreshConnectionInfo() As Boolean
            Dim licence As New DRANEVEX.no.galderel.galderellicence.GaldeRelLicence

            Try
                licence.GetAccoutingServerInfo("YOUR_LICENCE_USER_ID")
            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Calls RefreshConnectionInfo before storing the company id, then makes the client parse
        ''' application/json replies with Newtonsoft.
        ''' </summary>
        Public Sub New(companyId As Long)
            RefreshConnectionInfo()
            Me.mCompanyId = companyId
            mClient.AddHandler("application/json", New NewtonsoftJsonDeserializer)
        End Sub

        ''' <summary>
        ''' Gives code in the same assembly read-only access to the bearer token held in mBearer.
        ''' </summary>
        Friend ReadOnly Property Bearer As String
            Get
                Return Me.mBearer
            End Get
        End Property

    End Class

End Class
