' Connects to a remote accounting service's GraphQL API with RestSharp and Newtonsoft.Json, to
' check for and create customers and to post vouchers into a new batch. Connect must run first: it
' trades the client id and secret for an access token and sets it on mClient, which every later
' request sends. Each operation builds a GraphQLQuery, posts it through mClient, deserializes into
' GraphQlResponse(Of T), and checks the HTTP status, then a missing body, then GraphQL errors or
' affectedRows. State shared across calls: mCompanyId as the $cid of every query,
' CustomerExistsCache for customer numbers known to exist, and LastErrorMessage for detail passed
' from CreateVoucher back to the public CreateBatch. Most failures surface as WarningException
' with a user-facing message.
Imports System.IO
Imports System.ComponentModel
Imports RestSharp

Partial Public Class ElectronicVouchers

    Partial Public Class BusinessNXT

        ''' <summary>
        ''' Uses the OAuth2 client-credentials grant: the id and secret go Base64-encoded as
        ''' "id:secret" in a Basic Authorization header, and the form body carries only grant_type.
        ''' On success the token is stored twice, as mClient's authenticator and in mBearer.
        ''' </summary>
        Public Sub Connect()
            Using client = New System.Net.WebClient()
                client.Headers(System.Net.HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(mClientId & ":" & mClientSecret))
                client.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Dim content As System.Collections.Specialized.NameValueCollection = New System.Collections.Specialized.NameValueCollection
                content.Add("grant_type", "client_credentials")
                Dim responseContent As String
                Try
                    ' Any transport failure, such as DNS, TLS, a 401 or a 5xx, is replaced by one
                    ' warning that hints at missing access for mClientId; the original exception
                    ' is not kept. The body is decoded with Encoding.Default, not the response's
                    ' declared charset.
                    responseContent = System.Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, content))
                Catch ex As Exception
                    Throw New WarningException($"Fikk ikke kontakt med Business NXT (Har du lagt inn tilgant for {mClientId} i Business NXT) ")
                End Try

                Dim data As Newtonsoft.Json.Linq.JObject
                Try
                    ' DeserializeObject returns Object; assigning it to a JObject also fails
                    ' inside this Try when the body is valid JSON but not an object, such as an
                    ' array, so that case gets the same "not JSON" warning.
                    data = Newtonsoft.Json.JsonConvert.DeserializeObject(responseContent)
                Catch ex As Exception
                    Throw New WarningException("Svaret fra Business NXT var ikke på JSON formatet")
                End Try

                Dim accessToken As Newtonsoft.Json.Linq.JToken
                If data.TryGetValue("access_token", accessToken) Then
                    ' JwtAuthenticator makes mClient send "Bearer <token>" on every later request,
                    ' so all the GraphQL calls below depend on this line having run.
                    mClient.Authenticator = New RestSharp.Authenticators.JwtAuthenticator(accessToken.ToString())
                    mBearer = accessToken.ToString()
                Else
                    Throw New WarningException("Business NXT returnerte ingen Access Token når vi prøvde å logge inn.")
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Returns True only when exactly one associate has the customer number, and False when
        ''' none do. A second match, GraphQL errors and any non-200 status all throw rather than
        ''' return. Only positive results are cached, so a number that was missing is queried again
        ''' each time, which lets a customer created since then be found.
        ''' </summary>
        Public Function CustomerExists(customerNo As Long) As Boolean
            ' The cache short-circuits with no request, so a customer deleted remotely after being
            ' cached is still reported as existing.
            If CustomerExistsCache.Contains(customerNo) Then
                Return True
            End If
            Dim request = New RestRequest(Method.POST)

            Dim payload As New GraphQLQuery
            payload.query = ("query getCustomers($cid : Int, $custId : Int) {useCompany(no: $cid) {associate (filter : {customerNo : {_eq: $custId}}) {items {customerNo}}}}")
            payload.variables = New Dictionary(Of String, Object)
            payload.variables.Add("cid", mCompanyId)
            payload.variables.Add("custId", customerNo)
            request.AddJsonBody(payload)

            Dim response = mClient.Execute(Of GraphQlResponse(Of AssociateList))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.errors Is Nothing Then
                        ' If items is Nothing, items?.Count is Nothing and the comparison gives
                        ' Nothing, which If treats as False; the next branch then maps Nothing to
                        ' 0 and returns False. Example: items with 2 entries is neither 1 nor 0,
                        ' so it throws.
                        If response.Data.data.useCompany.associate.items?.Count = 1 Then
                            CustomerExistsCache.Add(customerNo)
                            Return True
                        ElseIf If(response.Data.data.useCompany.associate.items?.Count, 0) = 0 Then
                            Return False
                        Else
                            Throw New WarningException($"Søk på kunde {customerNo} fikk flere treff!")
                        End If
                    Else
                        ' A present but empty errors array still means the call failed; it gets a
                        ' generic message, since there is no text to show.
                        If response.Data.errors.Count = 0 Then
                            Throw New WarningException($"Søk på kunde {customerNo} feilet")
                        Else
                            Dim errorMessages As New List(Of String)
                            For Each err As ErrorItem In response.Data.errors
                                If err.path Is Nothing Then
                                    errorMessages.Add(err.message)
                                Else
                                    ' Each error is shown with its path when it has one. Example:
                                    ' message "Invalid value" with path ["useCompany","associate"]
                                    ' becomes "Invalid value (useCompany, associate)".
                                    errorMessages.Add($"{err.message} ({Join(err.path, ", ")})")
                                End If
                            Next
                            Throw New WarningException($"Søk på kunde {customerNo} fikk feilmeldingene: {vbNewLine & Join(errorMessages.ToArray(), vbNewLine)}")
                        End If
                    End If
                Else
                    Throw New WarningException("Søk på kunde returnerte ingenting")
                End If
            Else
                ' 401 and 403 get their own messages; every other non-200 status falls through to
                ' a message quoting the status code and description.
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException($"Login feilet ved forsøk på å søke etter kunde")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException($"Ikke not rettigheter ved forsøk på å søke etter kunde")
                Else
                    Throw New WarningException($"Feil ved forsøk på å søke etter kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function


        ''' <summary>
        ''' Creates one associate and returns True when exactly one row was affected, also adding
        ''' its number to CustomerExistsCache so that a later CustomerExists call for it makes no
        ''' request. Zero rows returns False; more than one row throws and asks for a manual check.
        ''' </summary>
        Public Function CreateCustomer(customer As Associate) As Boolean
            Dim request = New RestRequest(Method.POST)

            Dim payload As New GraphQLQuery
            ' Each $name in this mutation must match a key added to payload.variables below; a
            ' missing or misspelled key leaves that GraphQL variable unset.
            payload.query = ("mutation CreateCust($cid: Int, $customerNo: Int, $name: String, $companyNo: String, $addressLine1: String, $addressLine2: String, $postCode: String, $postalArea: String, $phone: String, $mobilePhone: String, $emailAddress: String) {" &
"useCompany(no: $cid) {" &
"associate_create (values : {customerNo: $customerNo, name: $name, companyNo: $companyNo, addressLine1: $addressLine1, addressLine2: $addressLine2, postCode: $postCode, postalArea: $postalArea, phone: $phone, mobilePhone: $mobilePhone, emailAddress: $emailAddress}){" &
"affectedRows" &
"}" &
"}" &
"} ")
            payload.variables = New Dictionary(Of String, Object)
            payload.variables.Add("cid", mCompanyId)
            payload.variables.Add("customerNo", customer.customerNo)
            payload.variables.Add("name", customer.name)
            payload.variables.Add("companyNo", customer.companyNo)
            payload.variables.Add("addressLine1", customer.addressLine1)
            payload.variables.Add("addressLine2", customer.addressLine2)
            payload.variables.Add("postCode", customer.postCode)
            payload.variables.Add("postalArea", customer.postalArea)
            payload.variables.Add("phone", customer.phone)
            payload.variables.Add("mobilePhone", customer.mobilePhone)
            payload.variables.Add("emailAddress", customer.emailAddress)
            request.AddJsonBody(payload)

            Dim response = mClient.Execute(Of GraphQlResponse(Of AssociateCreation))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.errors Is Nothing Then
                        ' The affectedRows check is reached only when errors is Nothing, so any
                        ' reported error throws even if a row was written.
                        If response.Data.data.useCompany.associate_create.affectedRows = 1 Then
                            CustomerExistsCache.Add(customer.customerNo)
                            Return True
                        ElseIf response.Data.data.useCompany.associate_create.affectedRows = 0 Then
                            Return False
                        Else
                            Throw New WarningException($"Opprett kunde {customer.customerNo} opprettet flere enn 1. Sjekk opp manuelt!")
                        End If
                    Else
                        If response.Data.errors.Count = 0 Then
                            Throw New WarningException($"Opprett kunde {customer.customerNo} feilet")
                        Else
                            Dim errorMessages As New List(Of String)
                            For Each err As ErrorItem In response.Data.errors
                                If err.path Is Nothing Then
                                    errorMessages.Add(err.message)
                                Else
                                    errorMessages.Add($"{err.message} ({Join(err.path, ", ")})")
                                End If
                            Next
                            Throw New WarningException($"Opprett kunde {customer.customerNo} fikk feilmeldingene: {vbNewLine & Join(errorMessages.ToArray(), vbNewLine)}")
                        End If
                    End If
                Else
                    Throw New WarningException("Opprett kunde returnerte ingenting")
                End If
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException($"Login feilet ved forsøk på å opprette kunde")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException($"Ikke not rettigheter ved forsøk på å opprette kunde")
                Else
                    Throw New WarningException($"Feil ved forsøk på å opprette kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function

        ''' <summary>
        ''' Creates a batch, adds every voucher to it, and returns a summary text with the batch
        ''' number and any per-voucher errors. An exception from any voucher deletes the whole
        ''' batch, vouchers already added included, and rethrows as a warning. Per-voucher failures
        ''' delete the batch only when setup.PostVat is set; otherwise the batch is kept and the
        ''' failures are listed in the returned text.
        ''' </summary>
        Public Function CreateBatch(description As String, vouchers As List(Of Voucher), setup As Setup) As String
            ' The batch takes its value date from the first voucher only; an empty list fails
            ' here, before any batch exists, so nothing needs cleanup. This call binds to the
            ' private overload because the second argument is the valueDate, not a list.
            Dim batchNo As Integer = CreateBatch(description, vouchers(0).valueDate)
            Dim errorList As New List(Of String)
            Try
                For Each v In vouchers
                    ' A False result means the service reported errors for this voucher.
                    ' CreateVoucher has just put their text in LastErrorMessage, so it has to be
                    ' read here, before the next voucher clears it. Example entry: voucher 12
                    ' debiting 1920 and crediting 3000 becomes "-= Bilag 12 D1920 K3000 =-"
                    ' followed by that text.
                    If Not CreateVoucher(v, batchNo) Then
                        errorList.Add($"{vbNewLine}-= Bilag {v.voucherNo} D{v.debitAccountNo} K{v.creditAccountNo} =-{vbNewLine}{LastErrorMessage}")
                    End If
                Next
            Catch ex As Exception
                ' Deleting the batch can itself throw, for example on a non-200 status; that
                ' exception then replaces ex, and the warnings below are not reached.
                If Not DeleteBatch(batchNo) Then
                    Throw New WarningException($"Klarte ikke å slette bunt {batchNo} etter feilmeldinger: " & ex.Message)
                Else
                    Throw New WarningException($"Bunt slettet etter feilmeldinger: " & ex.Message)
                End If
            End Try
            ' Example: three vouchers where the second returns False leave one entry in errorList.
            ' With PostVat set the batch is deleted and that entry is thrown; without it the batch
            ' stays and the entry appears in the returned text.
            If errorList.Count > 0 AndAlso setup.PostVat Then
                If Not DeleteBatch(batchNo) Then
                    Throw New WarningException($"Klarte ikke å slette bunten etter feilmeldinger: " & vbNewLine & Join(errorList.ToArray, vbNewLine))
                Else
                    Throw New WarningException($"Bunten slettet etter feilmeldinger: " & vbNewLine & Join(errorList.ToArray, vbNewLine))
                End If
            End If

            ' Reached on full success too; errorList is then empty, so the text ends after the
            ' heading line.
            Return $"Bunt {batchNo} opprettet med feilmeldinger:" & vbNewLine & Join(errorList.ToArray(), vbNewLine)
        End Function

        ''' <summary>
        ''' Creates an empty batch and returns the batchNo the service assigned, read from the first
        ''' returned item. Anything other than exactly one affected row throws. Unlike the other
        ''' calls, affectedRows is checked before errors, so errors only decide the message after a
        ''' failure.
        ''' </summary>
        Private Function CreateBatch(description As String, valueDate As Integer) As Integer
            Dim request = New RestRequest(Method.POST)

            Dim payload As New GraphQLQuery
            ' values is a one-element list, so items holds at most the one created batch, and
            ' items(0) below is it.
            payload.query = ("mutation create_batch($cid: Int, $desc: String, $dt: Int) {" &
"useCompany(no: $cid) {" &
"batch_create(values:[{description : $desc, valueDate: $dt}]){" &
"affectedRows, items {batchNo}" &
"}" &
"}" &
"}")
            payload.variables = New Dictionary(Of String, Object)
            payload.variables.Add("cid", mCompanyId)
            payload.variables.Add("desc", description)
            payload.variables.Add("dt", valueDate)
            request.AddJsonBody(payload)

            Dim response = mClient.Execute(Of GraphQlResponse(Of BatchCreation))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.data.useCompany.batch_create.affectedRows = 1 Then
                        ' This path ignores errors entirely, so warnings returned alongside a
                        ' successful create are dropped.
                        Return response.Data.data.useCompany.batch_create.items(0).batchNo
                    Else
                        If response.Data.errors IsNot Nothing Then
                            If response.Data.errors.Count = 0 Then
                                Throw New WarningException("Oppretting av bunt feilet")
                            Else
                                Dim errorMessages As New List(Of String)
                                For Each err As ErrorItem In response.Data.errors
                                    If err.path Is Nothing Then
                                        errorMessages.Add(err.message)
                                    Else
                                        errorMessages.Add($"{err.message} ({Join(err.path, ", ")})")
                                    End If
                                Next
                                Throw New WarningException($"Oppretting av bunt fikk feilmeldingene: {vbNewLine & Join(errorMessages.ToArray(), vbNewLine)}")
                            End If
                        Else
                            Throw New WarningException("Oppretting av bunt feilet")
                        End If
                    End If
                Else
                    Throw New WarningException("Oppretting av bunt returnerte ingenting")
                End If
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException($"Login feilet ved forsøk på å opprette bunt")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException($"Ikke not rettigheter ved forsøk på å opprette bunt")
                Else
                    Throw New WarningException($"Feil ved forsøk på å opprette bunt. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function

        ''' <summary>
        ''' Deletes a batch by number and returns False instead of throwing when the service reports
        ''' GraphQL errors or deletes nothing. Transport failures, non-200 statuses and a missing
        ''' body still throw. It is used only on CreateBatch's cleanup paths, which branch on the
        ''' result to choose their message.
        ''' </summary>
        Private Function DeleteBatch(batchNo As Integer) As Boolean
            Dim request = New RestRequest(Method.POST)

            Dim payload As New GraphQLQuery
            payload.query = ("mutation deleteBatch($cid: Int, $bno: Int) {" &
"useCompany(no: $cid) {" &
"batch_delete (filter: {batchNo : {_eq: $bno}}){" &
"affectedRows" &
"}" &
"}" &
"}")
            payload.variables = New Dictionary(Of String, Object)
            payload.variables.Add("cid", mCompanyId)
            payload.variables.Add("bno", batchNo)
            request.AddJsonBody(payload)

            Dim response = mClient.Execute(Of GraphQlResponse(Of BatchDeletion))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.data.useCompany.batch_delete.affectedRows = 1 Then
                        Return True
                    Else
                        ' When errors is Nothing and no row was deleted, LastErrorMessage is left
                        ' as the previous call set it.
                        If response.Data.errors IsNot Nothing Then
                            If response.Data.errors.Count = 0 Then
                                LastErrorMessage = "Sletting av bunt feilet"
                            Else
                                Dim errorMessages As New List(Of String)
                                For Each err As ErrorItem In response.Data.errors
                                    If err.path Is Nothing Then
                                        errorMessages.Add(err.message)
                                    Else
                                        errorMessages.Add($"{err.message} ({Join(err.path, ", ")})")
                                    End If
                                Next
                                ' Overwrites any voucher error text held in LastErrorMessage.
                                ' CreateBatch has already copied that text into errorList, so
                                ' nothing is lost there.
                                LastErrorMessage = Join(errorMessages.ToArray(), vbNewLine)
                            End If
                        End If
                        Return False
                    End If
                Else
                    Throw New WarningException($"Sletting av bunt returnerte ingenting")
                End If
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException($"Login feilet ved forsøk på å slette bunt")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException($"Ikke not rettigheter ved forsøk på å slette bunt")
                Else
                    Throw New WarningException($"Feil ved forsøk på å slette bunt. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function

        ''' <summary>
        ''' Adds one voucher to a batch. It returns True only when exactly one row was written and
        ''' the response has no errors array; a written row with errors returns False, with their
        ''' text in LastErrorMessage. Zero rows, a missing body or a non-200 status throw, which
        ''' makes CreateBatch delete the batch.
        ''' </summary>
        Private Function CreateVoucher(v As Voucher, batchNo As Integer) As Boolean
            ' Cleared first, so that a voucher failing with an empty errors array does not show
            ' the previous voucher's text in CreateBatch's error list.
            LastErrorMessage = String.Empty
            Dim request = New RestRequest(Method.POST)

            Dim payload As New GraphQLQuery
            ' $cid is the company number used by useCompany, while $kid feeds the voucher field
            ' named cid; the two must not be swapped. $dt fills both voucherDate and valueDate, so
            ' a voucher's two dates are always the same.
            payload.query = ("mutation create_voucher($cid: Int, $bno: Int, $vno: Int, $vtp: Int, $txt: String, $dno: Int, $dtc: Int, $cno: Int, $ctc: Int, $am: Decimal, $dt: Int, $invNo: String, $kid: String, $agRef: String, $dueDt: Int, $R1: Int, $R2: Int, $R6: Int){" &
"useCompany(no : $cid){" &
"voucher_create(values: [{batchNo: $bno, voucherNo: $vno, voucherType: $vtp, text: $txt, debitAccountNo: $dno, debitTaxCode: $dtc, creditAccountNo: $cno, creditTaxCode: $ctc, amountDomestic: $am, voucherDate: $dt, valueDate: $dt, invoiceNo:$invNo, cid: $kid, crossReference: $agRef, dueDate: $dueDt, orgUnit1: $R1, orgUnit2: $R2, orgUnit6: $R6}]){" &
"affectedRows" &
"}" &
"}" &
"}")
            payload.variables = New Dictionary(Of String, Object)
            payload.variables.Add("cid", mCompanyId)
            payload.variables.Add("bno", batchNo)
            payload.variables.Add("vno", v.voucherNo)
            payload.variables.Add("vtp", v.voucherType)
            payload.variables.Add("txt", v.text)
            payload.variables.Add("dno", v.debitAccountNo)
            payload.variables.Add("dtc", v.debitTaxCode)
            payload.variables.Add("cno", v.creditAccountNo)
            payload.variables.Add("ctc", v.creditTaxCode)
            payload.variables.Add("am", v.amountDomestic)
            payload.variables.Add("dt", v.valueDate)
            payload.variables.Add("invNo", v.invoiceNo)
            payload.variables.Add("kid", v.cid)
            payload.variables.Add("agRef", v.crossReference)
            payload.variables.Add("dueDt", v.dueDate)
            payload.variables.Add("R1", v.orgUnit1)
            payload.variables.Add("R2", v.orgUnit2)
            payload.variables.Add("R6", v.orgUnit6)
            request.AddJsonBody(payload)

            Dim response = mClient.Execute(Of GraphQlResponse(Of VoucherCreation))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.data.useCompany.voucher_create.affectedRows = 1 Then
                        If response.Data.errors IsNot Nothing Then
                            ' An empty errors array still returns False below, with an empty
                            ' LastErrorMessage, so CreateBatch lists the voucher header with no
                            ' detail.
                            If response.Data.errors.Count = 0 Then
                                LastErrorMessage = String.Empty
                            Else
                                Dim errorMessages As New List(Of String)
                                For Each err As ErrorItem In response.Data.errors
                                    If err.path Is Nothing Then
                                        errorMessages.Add(err.message)
                                    Else
                                        errorMessages.Add($"{err.message} ({Join(err.path, ", ")})")
                                    End If
                                Next
                                LastErrorMessage = Join(errorMessages.ToArray(), vbNewLine)
                            End If
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        Throw New WarningException("Oppretting av bilag feilet")
                    End If
                Else
                    Throw New WarningException("Oppretting av bilag feilet (returnerte ingenting)")
                End If
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException("Oppretting av bilag feilet (Ikke logget inn)")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException("Oppretting av bilag feilet (Ikke not rettigheter)")
                Else
                    Throw New WarningException($"Oppretting av bilag feilet. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function

#Region "NewtonsoftJsonDeserializer"
        ''' <summary>
        ''' Implements both RestSharp contracts so one object can write request bodies and read
        ''' responses with Json.NET. Only Serialize uses JsonSerializerSettings, whose
        ''' NullValueHandling.Ignore omits properties whose value is Nothing; Deserialize uses
        ''' Json.NET's default settings.
        ''' </summary>
        Private Class NewtonsoftJsonDeserializer
            Implements RestSharp.Deserializers.IDeserializer, RestSharp.Serializers.ISerializer
            ''' <summary>
            ''' RootElement, Namespace and DateFormat exist only to satisfy the interfaces; neither
            ''' method in this class reads them.
            ''' </summary>
            Public Property RootElement As String Implements RestSharp.Deserializers.IDeserializer.RootElement, RestSharp.Serializers.ISerializer.RootElement
            Public Property [Namespace] As String Implements RestSharp.Deserializers.IDeserializer.Namespace, RestSharp.Serializers.ISerializer.Namespace
            Public Property DateFormat As String Implements RestSharp.Deserializers.IDeserializer.DateFormat, RestSharp.Serializers.ISerializer.DateFormat
            Public Property ContentType As String Implements RestSharp.Serializers.ISerializer.ContentType
            Private JsonSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings
            Public Sub New()
                JsonSerializerSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                ' ContentType is set here because RestSharp's ISerializer exposes it as a property
                ' for the request body's content type.
                ContentType = "application/json"
            End Sub
            Public Function Deserialize(Of T)(response As IRestResponse) As T Implements RestSharp.Deserializers.IDeserializer.Deserialize
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function
            Public Function Serialize(obj As Object) As String Implements RestSharp.Serializers.ISerializer.Serialize
                Return Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function
        End Class

        ''' <summary>
        ''' The JSON body sent to the GraphQL endpoint: the query text plus a map from each
        ''' $variable name, without the "$", to its value.
        ''' </summary>
        Private Class GraphQLQuery
            Public Property query As String
            Public Property variables As Dictionary(Of String, Object)
        End Class

#End Region

        ''' <summary>
        ''' The GraphQL response shape: data holds the operation result and errors the reported
        ''' problems. The code above treats errors being Nothing as "no errors" and an empty array
        ''' as failure with no message.
        ''' </summary>
        Public Class GraphQlResponse(Of T)
            Public Property data As Data(Of T)
            Public Property errors As ErrorItem()
        End Class

        ''' <summary>
        ''' Wraps the useCompany root field that every query here selects. T is the per-operation
        ''' type, such as AssociateList or BatchCreation, whose properties must match the field
        ''' names the query asks for.
        ''' </summary>
        Public Class Data(Of T)
            Public Property useCompany As T
        End Class

        Partial Public Class ErrorItem
        End Class

    End Class

End Class
