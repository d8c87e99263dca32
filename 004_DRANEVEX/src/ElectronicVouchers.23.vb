' Wraps an accounting REST API behind five calls: look up one customer's ID by customer number,
' fetch all customers with their invoice address, fetch all products, create a customer, and post
' journal-entry drafts. Each call builds a RestSharp request, runs it through Client and judges
' the outcome by HTTP status. Request bodies can go through a Newtonsoft-based serializer that
' leaves out null fields, and an Authenticator class, when attached to a client, adds the bearer
' token and company key headers. The lookups and fetches report failure by returning 0, -1 or
' Nothing and setting LastErrorMessage, while CreateCustomer and PostVouchers throw a
' WarningException whose text gathers the server's messages when the body reads as an
' ErrorResponse. The nested model classes mirror the API's JSON objects field by field.
Partial Public Class ElectronicVouchers

    Partial Public Class UniMicro

        ''' <summary>
        ''' Joins RestSharp's serializer and deserializer interfaces to Newtonsoft.Json, so one
        ''' instance can serve as a request's JsonSerializer and can also read response bodies.
        ''' </summary>
        Private Class NewtonsoftJsonDeserializer
            Implements RestSharp.Deserializers.IDeserializer, RestSharp.Serializers.ISerializer

            ''' <summary>
            ''' With NullValueHandling.Ignore, any field or property that is Nothing is left out of
            ''' the JSON; for example a Customer whose ID and CustomerNumber are Nothing is sent
            ''' with no ID or CustomerNumber keys at all. Only Serialize uses these settings.
            ''' </summary>
            Private JsonSerializerSettings As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}

            Public Function Deserialize(Of T)(ByVal response As RestSharp.IRestResponse) As T Implements RestSharp.Deserializers.IDeserializer.Deserialize
                ' Reads the raw response text straight into T with default Newtonsoft settings, so
                ' nulls are not filtered on the way in.
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            Public Function Serialize(ByVal obj As Object) As String Implements RestSharp.Serializers.ISerializer.Serialize
                Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
                Return json
            End Function

            ''' <summary>
            ''' These three properties exist only to meet the interfaces; neither Serialize nor
            ''' Deserialize reads them.
            ''' </summary>
            Public Property RootElement As String Implements RestSharp.Deserializers.IDeserializer.RootElement, RestSharp.Serializers.ISerializer.RootElement
            Public Property [Namespace] As String Implements RestSharp.Deserializers.IDeserializer.Namespace, RestSharp.Serializers.ISerializer.Namespace
            Public Property DateFormat As String Implements RestSharp.Deserializers.IDeserializer.DateFormat, RestSharp.Serializers.ISerializer.DateFormat

            Public Sub New()
                ' RestSharp takes a JSON body's content type from its serializer, so this value is
                ' what goes out with bodies written by this class.
                ContentType = "application/json"
            End Sub

            Public Property ContentType As String Implements RestSharp.Serializers.ISerializer.ContentType
        End Class

        ''' <summary>
        ''' Puts the bearer token and company key on outgoing requests as headers; Bearer and
        ''' CompanyKey must be set before the first request is sent, because they are read at that
        ''' moment.
        ''' </summary>
        Private Class Authenticator
            Implements RestSharp.Authenticators.IAuthenticator

            Public Bearer As String
            Public CompanyKey As String

            Public Sub Authenticate(client As RestSharp.IRestClient, request As RestSharp.IRestRequest) Implements RestSharp.Authenticators.IAuthenticator.Authenticate
                ' Attempts counts earlier executions of this same request object, so the headers
                ' are added only the first time it is sent and a resent request does not get them
                ' twice.
                If request.Attempts = 0 Then
                    request.AddHeader("Authorization", "Bearer " & Bearer)
                    request.AddHeader("CompanyKey", CompanyKey)
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Hjelpeklasse for å lage json for login-request til UniMicro APIet.
        ''' </summary>
        Private Class Login
            Public UserName As String
            Public Password As String

            Public Sub New(userName As String, password As String)
                Me.UserName = userName
                Me.Password = password
            End Sub
        End Class

        Public Class Company

            'https://go.unimicro.no/Home/api/documentation/Models/API.Controller.Auth.CompanyInfo

            Public Name As String
            Public Key As String
            Public OrganizationNumber As String
        End Class

        Private Class Account

            'https://go.unimicro.no/Home/api/documentation/Models/API.Controller.Biz.Account/

            Public ID As Long
            Public AccountNumber As Long
        End Class

        Private Class Vat

            'https://go.unimicro.no/Home/api/documentation/Models/API.Controller.Biz.Vat/

            Public ID As Long
            Public VatCode As String
        End Class

        Private Class Project

            'https://go.unimicro.no/Home/api/documentation/Models/API.Controller.Biz.Project/

            Public ID As Long
            Public ProjectNumber As Long
        End Class


        Private Class Department

            'https://go.unimicro.no/Home/api/documentation/Models/API.Controller.Biz.Department/

            Public ID As Long
            Public DepartmentNumber As Long
        End Class

        Private Class Dimension5

            'https://go.unimicro.no/Home/api/documentation/Models/API.Controller.Biz.Dimension5/

            Public ID As Long
            Public Number As Long
        End Class

        Public Class Email

            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.Email/

            Public EmailAddress As String
        End Class

        Public Class Phone

            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.Phone/

            Public Number As String
        End Class

        Public Class Address

            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.Address/

            Public AddressLine1 As String
            Public AddressLine2 As String
            Public PostalCode As String
            Public City As String
            Public Country As String
            Public CountryCode As String
            Public ShippingAddress As String
        End Class

        Public Class BusinessRelation

            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.BusinessRelation/

            Public Name As String
            ''' <summary>
            ''' Filled only when the request expands Info.InvoiceAddress, as GetCustomers does.
            ''' </summary>
            Public InvoiceAddress As UniMicro.Address
            Public DefaultPhone As UniMicro.Phone
            Public DefaultEmail As UniMicro.Email
        End Class

        Public Class Customer

            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.Customer/

            Public ID As Long?
            Public CustomerNumber As Long?
            Public OrgNumber As String
            ''' <summary>
            ''' GetCustomers asks for Info through expand; GetCustomerId selects only ID, so Info is
            ''' not requested there.
            ''' </summary>
            Public Info As UniMicro.BusinessRelation

            Public _validationResults As Dictionary(Of String, Object)
        End Class

        Public Class ValidationResult

            'https://go.unimicro.no/Home/api/documentation/Models/BusObjects.ValidationResult
            Public Message As String
        End Class

        ''' <summary>
        ''' Holds either of the error shapes shown below, the single Message or the Messages array;
        ''' CreateCustomer and PostVouchers read both and put them into one text.
        ''' </summary>
        Public Class ErrorResponse
            '   JSONErrorResponse som kan være t.ex:
            '  {
            '  "Code": 100,
            '  "Message": "Cache object has not correct format!",
            '  "MoreInfo": null,
            '  "StackTrace": null,
            '  "Data": null,
            '  "Errors": null,
            '  "ExceptionType": null,
            '  "TraceId": null
            '}

            '   eller
            '  "Messages": [
            '            {
            '                "Message": "Invalid customer"
            '            },
            '            {
            '                "Message": "TextErrorTwo"
            '            }
            '        ]
            Public Messages As Message()
            Public Message As String
        End Class

        Public Class Message
            Public mz As String 'Den fant ikke å sette Message som forventa, fekk den andre verdien.
        End Class

        Public Class DraftLine

            'https://go.unimicro.no/Home/api/documentation/Models/API.Controller.Biz.JournalEntryLineDraft
            Public AccountId As Long
            Public Amount As Decimal
            Public Description As String
            ''' <summary>
            ''' Dates are kept as text, so the caller decides their format; nothing here converts
            ''' them.
            ''' </summary>
            Public DueDate As String
            Public PaymentID As String
            Public FinancialDate As String
            Public InvoiceNumber As String
            ''' <summary>
            ''' Nullable so a line without a VAT type can leave the key out when written with null
            ''' values ignored.
            ''' </summary>
            Public VatTypeID As Integer?
            Public Dimensions As Dimensions
        End Class
        Public Class Dimensions

            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.Dimensions
            Public DepartmentID As Long?
            Public ProjectID As Long?
            Public Dimension5ID As Long?
        End Class
        Public Class VoucherEntry
            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.VoucherEntry
            Public Description As String
            ''' <summary>
            ''' Created empty so callers can Add lines straight away; an entry with no lines goes
            ''' out as an empty array.
            ''' </summary>
            Public DraftLines As New List(Of DraftLine)
        End Class

        Public Class Product
            'https://go.unimicro.no/Home/api/documentation/Models/V2.Models.Product/
            Public StatusCode As Long?
            Public AverageCost As Decimal?
            Public Type As String
            Public Unit As String
            Public ID As Long?
            Public CreatedBy As String
            Public DefaultProductCategoryID As Long?
            Public UpdatedAt As DateTime?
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

        ''' <summary>
        ''' Returns the customer's ID when exactly one customer has this number, 0 when none has it,
        ''' and -1 for several matches, an unreadable body, a 401 or any other non-OK status, with
        ''' LastErrorMessage explaining each case other than a single match.
        ''' </summary>
        Public Function GetCustomerId(customerNo As Long) As Long

            'Med select for å hente trimma respons - https://kb.unimicro.no/1904017-tilpasse-responsen/
            'https://kb.unimicro.no/2827980-finne-leverandoer-kunde-ansatt-mv-som-har-numeriske-verdier-i-felt-som-skal-vaere-tekst/
            ' But you can use the operator eq to match it against strings with like ? : customerNumber eq '10304'. 
            ' It is not the most intutive but it does the trick. 
            ' Or use like: customerNumber like [%]10304[%]

            Dim request As New RestSharp.RestRequest("biz/customers")
            ' The number goes in unquoted; for customer 10304 the query becomes
            ' filter=CustomerNumber eq 10304.
            request.AddQueryParameter("filter", "CustomerNumber eq " & customerNo)
            ' Asks the API for only the ID of each match, which is all this method returns.
            request.AddQueryParameter("select", "ID")
            Dim resp = Client.Execute(Of List(Of Customer))(request)

            If resp.StatusCode = Net.HttpStatusCode.OK Then
                If resp.Data IsNot Nothing Then
                    If resp.Data.Count = 1 Then
                        Return resp.Data(0).ID.Value
                    Else
                        ' 0 is used only for the no-match case, so callers can tell a missing
                        ' customer apart from the -1 results.
                        If resp.Data.Count = 0 Then 'Fant ikke kunden
                            LastErrorMessage = $"Fant ikke kunde {customerNo}"
                            Return 0
                        Else

                            LastErrorMessage = $"Søk på kunde {customerNo} fikk flere treff!"
                            Return -1
                        End If
                    End If
                Else

                    ' Reached when the status is OK but the body could not be read as a list of
                    ' customers.
                    LastErrorMessage = "Søk på kunde returnerte ingenting"
                    Return -1
                End If
            Else

                If resp.StatusCode = Net.HttpStatusCode.Unauthorized Then

                    LastErrorMessage = "Feil brukernavn eller passord"
                    Return -1
                Else
                    LastErrorMessage = "Søk på kunde feilet: " & resp.StatusCode & " " & resp.StatusDescription
                    Return -1
                End If
            End If

        End Function

        ''' <summary>
        ''' Posts the customer and returns the created record read from the response on 200 or 201;
        ''' a 401 and every other status end in a WarningException instead of a return value.
        ''' </summary>
        Public Function CreateCustomer(value As Customer) As Customer

            Dim request As New RestSharp.RestRequest("biz/customers", RestSharp.Method.POST)
            ' Routes the body through the serializer field, so when it holds a
            ' NewtonsoftJsonDeserializer any Nothing field is left out of the posted JSON.
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)
            Dim resp = Client.Execute(Of Customer)(request)

            If resp.StatusCode = Net.HttpStatusCode.OK OrElse resp.StatusCode = Net.HttpStatusCode.Created Then 'OK eller Created
                Return resp.Data
            Else
                If resp.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException("Login feilet")
                Else
                    Dim errResp As ErrorResponse
                    ' A body that is not JSON makes DeserializeObject throw; the exception is
                    ' swallowed, errResp stays Nothing and the generic message below is used.
                    Try
                        errResp = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(resp.Content)
                    Catch ex As Exception
                    End Try

                    If errResp IsNot Nothing Then
                        Dim errorMessages As New List(Of String)
                        If Not String.IsNullOrWhiteSpace(errResp.Message) Then _
                            errorMessages.Add(errResp.Message)
                        If errResp.Messages IsNot Nothing Then
                            For Each msg In errResp.Messages
                                errorMessages.Add(msg.mz)
                            Next
                        End If
                        ' For a body such as {"Code":100,"Message":"Cache object has not correct
                        ' format!"} the exception text is the heading, a line break and that
                        ' message.
                        If errorMessages.Count > 0 Then Throw New ComponentModel.WarningException("Feil ved oppretting av kunde: " & vbNewLine & Join(errorMessages.ToArray, vbNewLine))
                    End If

                    ' Reached when the body gave no messages; a 500 for customer 10304 reads "Feil
                    ' ved oppretting av kunde 10304: 500 Internal Server Error", because VB writes
                    ' the status enum as its number.
                    Throw New ComponentModel.WarningException("Feil ved oppretting av kunde " & value.CustomerNumber & ": " & resp.StatusCode & " " & resp.StatusDescription)
                End If
            End If

        End Function

        ''' <summary>
        ''' Posts all entries in one request and returns True on 200 or 204; it never returns False,
        ''' since every other status ends in a WarningException.
        ''' </summary>
        Public Function PostVouchers(value As List(Of VoucherEntry), queryParameters As Dictionary(Of String, String)) As Boolean

            Dim request As New RestSharp.RestRequest("biz/journalentries", RestSharp.Method.POST)
            ' Nothing means no extra query parameters; each pair is added as key=value on the URL.
            If queryParameters IsNot Nothing Then
                For Each queryParameter In queryParameters
                    request.AddQueryParameter(queryParameter.Key, queryParameter.Value)
                Next
            End If
            request.JsonSerializer = mNewtonsoftJsonDeserializer
            request.AddJsonBody(value)

            ' Runs without a result type because a successful post's body is not read.
            Dim resp = Client.Execute(request)

            If resp.StatusCode = Net.HttpStatusCode.OK OrElse resp.StatusCode = Net.HttpStatusCode.NoContent Then 'OK eller NoContent
                Return True
            Else
                If resp.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New ComponentModel.WarningException("Login feilet")
                Else

                    Dim errResp As ErrorResponse
                    Try
                        errResp = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(resp.Content)
                    Catch ex As Exception
                    End Try

                    If errResp IsNot Nothing Then
                        Dim errorMessages As New List(Of String)
                        If Not String.IsNullOrWhiteSpace(errResp.Message) Then _
                            errorMessages.Add(errResp.Message)
                        If errResp.Messages IsNot Nothing Then
                            For Each msg In errResp.Messages
                                errorMessages.Add(msg.mz)
                            Next
                        End If
                        If errorMessages.Count > 0 Then Throw New ComponentModel.WarningException("Feil ved oppretting av kladd: " & vbNewLine & Join(errorMessages.ToArray, vbNewLine))
                    End If

                    ' Same fallback as in CreateCustomer, used when the error body carried no
                    ' message text.
                    Throw New ComponentModel.WarningException("Ukjent feil ed oppretting av kladd: " & resp.StatusCode & " " & resp.StatusDescription)
                End If
            End If

        End Function

        ''' <summary>
        ''' Fetches every product in one request; returns the list on 200 and Nothing on any other
        ''' status, with LastErrorMessage set.
        ''' </summary>
        Public Function GetProducts() As List(Of Product)

            'https://go.unimicro.no/api/biz/products

            Dim request As New RestSharp.RestRequest("biz/products")
            Dim resp = Client.Execute(Of List(Of Product))(request)

            Select Case resp.StatusCode
                Case Net.HttpStatusCode.OK
                    ' May still be Nothing when the OK body could not be read as a list of
                    ' products.
                    Return resp.Data

                Case Net.HttpStatusCode.Unauthorized
                    LastErrorMessage = "Feil brukernavn eller passord"
                    Return Nothing

                Case Else
                    LastErrorMessage = "Hent produkter returnerte error: " & resp.StatusCode & " " & resp.StatusDescription
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Vi bruker denne til å hente hele listen på en gang slik at vi ikke gjør flere oppslag.
        ''' </summary>
        ''' <returns></returns>
        Public Function GetCustomers() As List(Of Customer)

            'https://go.unimicro.no/api/biz/customers?expand=Info%2CInfo.InvoiceAddress

            Dim request As New RestSharp.RestRequest("biz/customers?expand=Info,Info.InvoiceAddress")
            Dim resp = Client.Execute(Of List(Of Customer))(request)

            Select Case resp.StatusCode
                Case Net.HttpStatusCode.OK
                    ' May be Nothing when the OK body could not be read as a list of customers.
                    Return resp.Data

                Case Net.HttpStatusCode.Unauthorized
                    LastErrorMessage = "Feil brukernavn eller passord"
                    Return Nothing

                Case Else
                    LastErrorMessage = "Hent kunder returnerte error: " & resp.StatusCode & " " & resp.StatusDescription
                    Return Nothing
            End Select

        End Function


    End Class

End Class
