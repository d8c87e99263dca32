' Talks to a GraphQL endpoint through a RestSharp client. Each operation builds a query or
' mutation string, binds its values as named variables scoped by the company number, posts it as a
' JSON body, and maps the typed reply to a Boolean, a number or a WarningException. CustomerExists
' and CreateCustomer share a cache of customer numbers known to exist, so a customer found or
' created once is not searched for again. The public CreateBatch creates a batch first and then
' each voucher in it, collecting per-voucher errors through the shared LastErrorMessage field. It
' calls DeleteBatch to remove the batch when a call throws or, with PostVat set, when any voucher
' was rejected.
Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json
Imports PCLS
Imports RestSharp
Imports RestSharp.Deserializers
Imports RestSharp.Serializers

Partial Public Class ElectronicVouchers

    Partial Public Class BusinessNXT

        ''' <summary>
        ''' Checks the cache first and otherwise searches associates whose customerNo equals the
        ''' given number. Exactly one hit is cached and gives True, and no hit gives False. More
        ''' than one hit, server errors, an empty body or any non-200 status throw a
        ''' WarningException. Only positive results are cached, so a customer reported missing is
        ''' searched for again on the next call.
        ''' </summary>
        Public Function CustomerExists(customerNo As Long) As Boolean
            If CustomerExistsCache.Contains(customerNo) Then
                Return True
            End If

            Dim request = New RestRequest(Method.POST)
            Dim q = New GraphQLQuery
            q.query = "query getCustomers($cid : Int, $custId : Int) {useCompany(no: $cid) {associate (filter : {customerNo : {_eq: $custId}}) {items {customerNo}}}}"
            q.variables = New Collections.Generic.Dictionary(Of String, Object)
            q.variables.Add("cid", mCompanyId)
            q.variables.Add("custId", customerNo)
            request.AddJsonBody(q)
            Dim response As IRestResponse(Of GraphQlResponse(Of AssociateList)) = mClient.Execute(Of GraphQlResponse(Of AssociateList))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.errors Is Nothing Then
                        ' Søk på kunde gikk bra
                        If response.Data.data.useCompany.associate.items?.Count = 1 Then
                            ' Her finnes det akkurat 1 kunde
                            CustomerExistsCache.Add(customerNo)
                            Return True
                        ElseIf If(response.Data.data.useCompany.associate.items?.Count, 0) = 0 Then
                            ' When items is Nothing, items?.Count is Nothing, so the single-hit
                            ' test above does not pass, and If(…, 0) turns it into 0; a reply
                            ' without items therefore means no customer rather than an error.
                            Return False
                        Else
                            Throw New WarningException($"Søk på kunde {customerNo} fikk flere treff!")
                        End If
                    Else
                        ' An errors array that is present but empty still counts as a failure,
                        ' with only a generic message.
                        If response.Data.errors.Count = 0 Then
                            Throw New WarningException($"Søk på kunde {customerNo} feilet")
                        Else
                            Dim errorMessages As List(Of String) = New List(Of String)
                            For Each Err As ErrorItem In response.Data.errors
                                If Err.path Is Nothing Then
                                    errorMessages.Add(Err.message)
                                Else
                                    ' Each error becomes its message followed by its path joined
                                    ' with commas, e.g. message X with path useCompany, associate
                                    ' gives "X (useCompany, associate)"; the same formatting is
                                    ' repeated in every method below.
                                    errorMessages.Add($"{Err.message} ({String.Join(", ", Err.path)})")
                                End If
                            Next
                            Throw New WarningException($"Søk på kunde {customerNo} fikk feilmeldingene: {vbCrLf}{String.Join(vbCrLf, errorMessages.ToArray)}")
                        End If
                    End If
                Else
                    Throw New WarningException("Søk på kunde returnerte ingenting")
                End If
            Else
                ' Non-200 statuses are split into 401, 403 and the rest, and the last case quotes
                ' the status code and its description.
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException("Login feilet ved forsøk på å søke etter kunde")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException("Ikke not rettigheter ved forsøk på å søke etter kunde")
                Else
                    Throw New WarningException($"Feil ved forsøk på å søke etter kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function

        ''' <summary>
        ''' Creates one associate from the given fields through associate_create. An affected-row
        ''' count of 1 adds the number to the cache and returns True, 0 returns False, and more than
        ''' 1 throws and asks for a manual check. Errors, an empty body and non-200 statuses throw
        ''' as in CustomerExists. It does not search for the customer first.
        ''' </summary>
        Public Function CreateCustomer(customer As Associate) As Boolean
            Dim request = New RestRequest(Method.POST)
            Dim q = New GraphQLQuery
            ' Every field travels as a GraphQL variable rather than being spliced into the query
            ' text, so names and addresses that contain quotes or braces need no escaping.
            q.query = "mutation CreateCust($cid: Int, $customerNo: Int, $name: String, $companyNo: String, $addressLine1: String, $addressLine2: String, $postCode: String, $postalArea: String, $phone: String, $mobilePhone: String, $emailAddress: String) {useCompany(no: $cid) {associate_create (values : {customerNo: $customerNo, name: $name, companyNo: $companyNo, addressLine1: $addressLine1, addressLine2: $addressLine2, postCode: $postCode, postalArea: $postalArea, phone: $phone, mobilePhone: $mobilePhone, emailAddress: $emailAddress}){affectedRows}}} "
            q.variables = New Collections.Generic.Dictionary(Of String, Object)
            q.variables.Add("cid", mCompanyId)
            q.variables.Add("customerNo", customer.customerNo)
            q.variables.Add("name", customer.name)
            q.variables.Add("companyNo", customer.companyNo)
            q.variables.Add("addressLine1", customer.addressLine1)
            q.variables.Add("addressLine2", customer.addressLine2)
            q.variables.Add("postCode", customer.postCode)
            q.variables.Add("postalArea", customer.postalArea)
            q.variables.Add("phone", customer.phone)
            q.variables.Add("mobilePhone", customer.mobilePhone)
            q.variables.Add("emailAddress", customer.emailAddress)

            request.AddJsonBody(q)
            Dim response As IRestResponse(Of GraphQlResponse(Of AssociateCreation)) = mClient.Execute(Of GraphQlResponse(Of AssociateCreation))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.errors Is Nothing Then
                        ' Oppretting gikk bra
                        If response.Data.data.useCompany.associate_create.affectedRows = 1 Then
                            ' Caching here means a following CustomerExists for the same number
                            ' answers without a request.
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
                            Dim errorMessages As List(Of String) = New List(Of String)
                            For Each Err As ErrorItem In response.Data.errors
                                If Err.path Is Nothing Then
                                    errorMessages.Add(Err.message)
                                Else
                                    errorMessages.Add($"{Err.message} ({String.Join(", ", Err.path)})")
                                End If
                            Next
                            Throw New WarningException($"Opprett kunde {customer.customerNo} fikk feilmeldingene: {vbCrLf}{String.Join(vbCrLf, errorMessages.ToArray)}")
                        End If
                    End If
                Else
                    Throw New WarningException($"Opprett kunde returnerte ingenting")
                End If
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException("Login feilet ved forsøk på å opprette kunde")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException("Ikke not rettigheter ved forsøk på å opprette kunde")
                Else
                    Throw New WarningException($"Feil ved forsøk på å opprette kunde. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function





        ''' <summary>
        ''' Creates the batch dated by the first voucher's valueDate, then each voucher in list
        ''' order, and returns a summary text. It throws a WarningException whenever the batch ends
        ''' up deleted or could not be deleted. An empty list throws at vouchers(0) before any
        ''' request is sent.
        ''' </summary>
        Public Function CreateBatch(description As String, vouchers As List(Of Voucher), setup As Setup) As String
            ' Kaster WarningException ved feil
            Dim batchNo As Integer
            ' If this throws, no batch exists yet, so the exception leaves the method without any
            ' cleanup.
            batchNo = CreateBatch(description, vouchers(0).valueDate)
            Dim returnMessages As List(Of String) = New List(Of String)
            ' Any exception from CreateVoucher stops the loop at that voucher and leads to
            ' deleting the whole batch; the original message is carried into the new
            ' WarningException.
            Try
                For Each v As Voucher In vouchers
                    Dim created As Boolean = CreateVoucher(v, batchNo)
                    ' LastErrorMessage must be read right here, since the next CreateVoucher
                    ' clears it. For example, voucher 12 debiting 1920 and crediting 3000 yields
                    ' "-= Bilag 12 D1920 K3000 =-" followed by the server messages.
                    If Not created Then returnMessages.Add($"{vbCrLf}-= Bilag {v.voucherNo} D{v.debitAccountNo} K{v.creditAccountNo} =-{vbCrLf}{LastErrorMessage}")
                Next
            Catch ex As Exception
                ' Rydd opp, slett bunt
                If Not DeleteBatch(batchNo) Then
                    ' DeleteBatch can itself throw inside this Catch, and its exception then
                    ' replaces the original one.
                    Throw New WarningException($"Klarte ikke å slette bunt {batchNo} etter feilmeldinger: " & ex.Message)
                Else
                    Throw New WarningException($"Bunt slettet etter feilmeldinger: " & ex.Message)
                End If
            End Try
            ' Rejected vouchers cause deletion only when setup.PostVat is set; without it, the
            ' batch is kept with the vouchers that were accepted.
            If returnMessages.Count > 0 AndAlso setup.PostVat Then
                ' Vi hadde feilmeldinger - Rydd opp, slett bunt
                If Not DeleteBatch(batchNo) Then
                    Throw New WarningException($"Klarte ikke å slette bunten etter feilmeldinger: {vbCrLf}{String.Join(vbCrLf, returnMessages.ToArray)}")
                Else
                    Throw New WarningException($"Bunten slettet etter feilmeldinger: {vbCrLf}{String.Join(vbCrLf, returnMessages.ToArray)}")
                End If
            Else
                ' Reached both when PostVat is off and when no voucher was rejected; in the latter
                ' case the joined list is empty and the text ends after the colon and line break.
                Return $"Bunt {batchNo} opprettet med feilmeldinger:{vbCrLf}{String.Join(vbCrLf, returnMessages.ToArray)}"
            End If
        End Function

        ''' <summary>
        ''' Creates a single batch with the given description and an integer value date passed
        ''' straight through, and returns the batchNo the server assigned, read from the first
        ''' returned item. A row count other than 1 throws, including the server's error messages
        ''' when there are any.
        ''' </summary>
        Private Function CreateBatch(description As String, valueDate As Integer) As Integer
            ' Returnerer et nytt batchNo, eller kaster en WarningException dersom noe er galt
            Dim request = New RestRequest(Method.POST)
            Dim q = New GraphQLQuery
            q.query = "mutation create_batch($cid: Int, $desc: String, $dt: Int) {useCompany(no: $cid) {batch_create(values:[{description : $desc, valueDate: $dt}]){affectedRows, items {batchNo}}}}"
            q.variables = New Collections.Generic.Dictionary(Of String, Object)
            q.variables.Add("cid", mCompanyId)
            q.variables.Add("desc", description)
            q.variables.Add("dt", valueDate)

            request.AddJsonBody(q)
            Dim response As IRestResponse(Of GraphQlResponse(Of BatchCreation)) = mClient.Execute(Of GraphQlResponse(Of BatchCreation))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    ' Returns before errors are looked at, so any errors that arrive with a
                    ' successful single-row creation are not reported.
                    If response.Data.data.useCompany.batch_create.affectedRows = 1 Then
                        ' Oppretting gikk bra - Vi henter tilbake batchNo fra returdataene
                        Return response.Data.data.useCompany.batch_create.items(0).batchNo
                    Else
                        ' Data is already known to be non-null here; a missing errors array gives
                        ' only a generic failure message.
                        If response.Data?.errors Is Nothing Then
                            Throw New WarningException("Oppretting av bunt feilet")
                        Else
                            If response.Data.errors.Count = 0 Then
                                Throw New WarningException("Oppretting av bunt feilet")
                            Else
                                Dim errorMessages As List(Of String) = New List(Of String)
                                For Each Err As ErrorItem In response.Data.errors
                                    If Err.path Is Nothing Then
                                        errorMessages.Add(Err.message)
                                    Else
                                        errorMessages.Add($"{Err.message} ({String.Join(", ", Err.path)})")
                                    End If
                                Next
                                Throw New WarningException($"Oppretting av bunt fikk feilmeldingene: {vbCrLf}{String.Join(vbCrLf, errorMessages.ToArray)}")
                            End If
                        End If
                    End If
                Else
                    Throw New WarningException("Oppretting av bunt returnerte ingenting")
                End If
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException("Login feilet ved forsøk på å opprette bunt")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException("Ikke not rettigheter ved forsøk på å opprette bunt")
                Else
                    Throw New WarningException($"Feil ved forsøk på å opprette bunt. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If

        End Function

        ''' <summary>
        ''' Deletes the batch whose batchNo equals the given number and reports True only when
        ''' exactly one row was affected. Server-side errors do not throw: they are stored in
        ''' LastErrorMessage and False is returned, while an empty body or a non-200 status throws.
        ''' If no errors array came back, LastErrorMessage keeps whatever it held before.
        ''' </summary>
        Private Function DeleteBatch(batchNo As Integer) As Boolean
            ' Returnerer en Boolean for success, kaster WarningException ved alvorlige feil
            Dim request = New RestRequest(Method.POST)
            Dim q = New GraphQLQuery
            q.query = "mutation deleteBatch($cid: Int, $bno: Int) {useCompany(no: $cid) {batch_delete (filter: {batchNo : {_eq: $bno}}){affectedRows}}}"
            q.variables = New Collections.Generic.Dictionary(Of String, Object)
            q.variables.Add("cid", mCompanyId)
            q.variables.Add("bno", batchNo)

            request.AddJsonBody(q)
            Dim response As IRestResponse(Of GraphQlResponse(Of BatchDeletion)) = mClient.Execute(Of GraphQlResponse(Of BatchDeletion))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    ' Only exactly one deleted row counts as success; for instance, 0 rows for a
                    ' batch that is already gone returns False.
                    If response.Data.data.useCompany.batch_delete.affectedRows = 1 Then
                        ' Sletting gikk bra
                        Return True
                    Else
                        If response.Data?.errors IsNot Nothing Then
                            If response.Data.errors.Count = 0 Then
                                LastErrorMessage = "Sletting av bunt feilet"
                            Else
                                Dim errorMessages As List(Of String) = New List(Of String)
                                For Each Err As ErrorItem In response.Data.errors
                                    If Err.path Is Nothing Then
                                        errorMessages.Add(Err.message)
                                    Else
                                        errorMessages.Add($"{Err.message} ({String.Join(", ", Err.path)})")
                                    End If
                                Next
                                LastErrorMessage = String.Join(vbCrLf, errorMessages.ToArray)
                            End If
                        End If
                        Return False
                    End If
                Else
                    Throw New WarningException($"Sletting av bunt returnerte ingenting")
                End If
            Else
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Throw New WarningException("Login feilet ved forsøk på å slette bunt")
                ElseIf response.StatusCode = Net.HttpStatusCode.Forbidden Then
                    Throw New WarningException("Ikke not rettigheter ved forsøk på å slette bunt")
                Else
                    Throw New WarningException($"Feil ved forsøk på å slette bunt. HTTP Status: {response.StatusCode} - {response.StatusDescription}")
                End If
            End If
        End Function

        ''' <summary>
        ''' Posts one voucher into the given batch and returns True when one row was created with no
        ''' errors. One row created together with an errors array returns False, with the joined
        ''' messages in LastErrorMessage for the public CreateBatch to report. Any other row count,
        ''' an empty body or a non-200 status throws instead.
        ''' </summary>
        Private Function CreateVoucher(v As Voucher, batchNo As Integer) As Boolean
            ' Returnerer en Boolean for success, kaster WarningException ved alvorlige feil
            LastErrorMessage = String.Empty
            Dim request = New RestRequest(Method.POST)
            Dim q = New GraphQLQuery
            ' $dt fills both voucherDate and valueDate, so each voucher is dated by its valueDate
            ' alone; R1, R2 and R4 map to orgUnit1, orgUnit2 and orgUnit4.
            q.query = "mutation create_voucher($cid: Int, $bno: Int, $vno: Int, $vtp: Int, $txt: String, $dno: Int, $dtc: Int, $cno: Int, $ctc: Int, $am: Decimal, $dt: Int, $invNo: String, $kid: String, $agRef: String, $dueDt: Int, $R1: Int, $R2: Int, $R4: Int){useCompany(no : $cid){voucher_create(values: [{batchNo: $bno, voucherNo: $vno, voucherType: $vtp, text: $txt, debitAccountNo: $dno, debitTaxCode: $dtc, creditAccountNo: $cno, creditTaxCode: $ctc, amountDomestic: $am, voucherDate: $dt, valueDate: $dt, invoiceNo:$invNo, cid: $kid, crossReference: $agRef, dueDate: $dueDt, orgUnit1: $R1, orgUnit2: $R2, orgUnit4: $R4}]){affectedRows}}}"
            q.variables = New Collections.Generic.Dictionary(Of String, Object)
            q.variables.Add("cid", mCompanyId)
            q.variables.Add("bno", batchNo)
            q.variables.Add("vno", v.voucherNo)
            q.variables.Add("vtp", v.voucherType)
            q.variables.Add("txt", v.text)
            q.variables.Add("dno", v.debitAccountNo)
            q.variables.Add("dtc", v.debitTaxCode)
            q.variables.Add("cno", v.creditAccountNo)
            q.variables.Add("ctc", v.creditTaxCode)
            q.variables.Add("am", v.amountDomestic)
            q.variables.Add("dt", v.valueDate)
            q.variables.Add("invNo", v.invoiceNo)
            q.variables.Add("kid", v.cid)
            q.variables.Add("agRef", v.crossReference)
            q.variables.Add("dueDt", v.dueDate)
            q.variables.Add("R1", v.orgUnit1)
            q.variables.Add("R2", v.orgUnit2)
            q.variables.Add("R4", v.orgUnit4)

            request.AddJsonBody(q)
            Dim response As IRestResponse(Of GraphQlResponse(Of VoucherCreation)) = mClient.Execute(Of GraphQlResponse(Of VoucherCreation))(request)
            If response.StatusCode = Net.HttpStatusCode.OK Then
                If response.Data IsNot Nothing Then
                    If response.Data.data.useCompany.voucher_create.affectedRows = 1 Then
                        ' Oppretting gikk bra
                        If response.Data?.errors Is Nothing Then
                            Return True
                        Else
                            If response.Data.errors.Count = 0 Then
                                ' An empty errors array still leads to False but with an empty
                                ' message, so the report entry for that voucher shows only its
                                ' header.
                                LastErrorMessage = String.Empty
                            Else
                                Dim errorMessages As List(Of String) = New List(Of String)
                                For Each Err As ErrorItem In response.Data.errors
                                    If Err.path Is Nothing Then
                                        errorMessages.Add(Err.message)
                                    Else
                                        errorMessages.Add($"{Err.message} ({String.Join(", ", Err.path)})")
                                    End If
                                Next
                                LastErrorMessage = String.Join(vbCrLf, errorMessages.ToArray)
                            End If
                            Return False
                        End If
                    Else
                        ' Throwing here instead of returning False makes the public CreateBatch
                        ' delete the batch regardless of PostVat.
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


        ''' <summary>
        ''' Lets RestSharp use Json.NET both for writing request bodies and for reading responses,
        ''' through the ISerializer and IDeserializer interfaces.
        ''' </summary>
        Private Class NewtonsoftJsonDeserializer
            Implements IDeserializer, ISerializer

            Private JsonSerializerSettings As JsonSerializerSettings

            Public Sub New()
                ' Hvis vi har null, skal vi ikke ta med. (Skal ikke være null)
                JsonSerializerSettings = New JsonSerializerSettings
                ' Null properties are left out of serialized bodies; for example, a GraphQLQuery
                ' whose variables is Nothing is sent with only its query.
                JsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore

                ContentType = "application/json"

            End Sub

            Public Function Deserialize(Of T)(response As IRestResponse) As T Implements IDeserializer.Deserialize
                ' Reading uses Json.NET's default settings rather than the field above, whose null
                ' handling applies only when writing.
                Return JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            Public Function Serialize(obj As Object) As String Implements ISerializer.Serialize
                Return JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function

            ''' <summary>
            ''' RootElement, Namespace and DateFormat exist to satisfy the interfaces; neither
            ''' Serialize nor Deserialize reads them.
            ''' </summary>
            Public Property RootElement As String Implements ISerializer.RootElement, IDeserializer.RootElement

            Public Property [Namespace] As String Implements ISerializer.Namespace, IDeserializer.Namespace

            Public Property DateFormat As String Implements ISerializer.DateFormat, IDeserializer.DateFormat

            ''' <summary>
            ''' Set to application/json in the constructor, as the content type for the serialized
            ''' body.
            ''' </summary>
            Public Property ContentType As String Implements ISerializer.ContentType

        End Class

        ''' <summary>
        ''' The request body shape, serialized as an object with a query string and a variables map,
        ''' which is the form a GraphQL endpoint takes over POST.
        ''' </summary>
        Private Class GraphQLQuery
            Public Property query As String
            Public Property variables As Collections.Generic.Dictionary(Of String, Object)

        End Class

        ' Grunnleggende respons over GraphQL 
        Public Class GraphQlResponse(Of T)
            ''' <summary>
            ''' T is the per-operation payload type, e.g. BatchCreation for batch_create, reached
            ''' through data.useCompany.
            ''' </summary>
            Public Property data As Data(Of T)
            ''' <summary>
            ''' Nothing when the reply has no errors key. How a present array is treated varies by
            ''' method; CreateVoucher, for example, turns it into False even after one row was
            ''' created.
            ''' </summary>
            Public Property errors As ErrorItem()

        End Class

        Public Class Data(Of T)
            Public Property useCompany As T
        End Class

        Public Class ErrorItem
            Public Property message As String
            Public Property locations As Location()
            ''' <summary>
            ''' Path segments of the failing field, joined with commas in the messages built above;
            ''' when it is Nothing, the message is used on its own.
            ''' </summary>
            Public Property path As String()
        End Class

        ''' <summary>
        ''' Line and column in the query text where an error was reported; they are deserialized but
        ''' left out of the messages built above.
        ''' </summary>
        Public Class Location
            Public Property line As Integer
            Public Property column As Integer
        End Class


        ' ===================================================================================================================
        ' CUSTOMER CREATION
        ' ===================================================================================================================
        Partial Public Class AssociateCreation
        End Class

    End Class


End Class
