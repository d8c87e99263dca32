' Sends orders and accounting vouchers to a remote accounting service over REST, and obtains an
' OAuth bearer token for a GraphQL API. WS_Invoicing.PostOrder maps an Order into the private
' Invoice, Customer and OrderLine shapes, posts them as JSON and reads back a list of status
' messages. WS_Voucher.PostVouchers posts a VUXML document as XML and inspects the error flags on
' the vouchers that come back. Both methods report failure by returning False and leaving a
' Norwegian explanation in LastErrorMessage, so callers read that field after a False result.
' BusinessNXT needs Connect called before mClient is used, because Connect installs the JWT
' authenticator and stores the token.
Imports System.Net
Imports System.Xml.Serialization
Imports System.IO
Imports RestSharp
Imports RestSharp.Authenticators
Imports RestSharp.Deserializers
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Partial Public Class ElectronicVouchers
    Partial Public Class WS_Invoicing
        Private Client As RestClient
        Public LastErrorMessage As String
        ''' <summary>
        ''' Returns True only when the server answers 200 OK and the first returned status has
        ''' status 0. Every other path returns False with LastErrorMessage set. Reference-length
        ''' failures return before any request is sent.
        ''' </summary>
        Public Function PostOrder(ByVal value As Order) As Boolean
            Dim we As Invoice = New Invoice With {
               .externalSystem = mExternalSystem,
               .company = mCompany,
               .division = mDivision,
               .orderId = value.ID,
               .customer = New Customer With {
                  .customerNumber = value.Customer.CompanyNoOnlyDigits,
                  .name = value.Customer.Name,
                  .address1 = value.Customer.MailingAddress,
                  .address2 = value.Customer.MailingAddress2
               }
            }
            Dim mailingZip As String = value.Customer.MailingZip
            ' TryParse writes 0 when the zip is Nothing or not numeric. A valid zip loses leading
            ' zeros because it is stored as an integer, so "0150" is sent as 150.
            Integer.TryParse(mailingZip, we.customer.zipCode)
            ' Priority is a valid mobile number in Telephone, then in Phone, then any non-blank
            ' Telephone, then any non-blank Phone. If both are blank, cellPhone stays Nothing.
            If SMS.MobileNo.IsValid(value.Customer.Telephone) Then
                we.customer.cellPhone = value.Customer.Telephone
            ElseIf SMS.MobileNo.IsValid(value.Customer.Phone) Then
                we.customer.cellPhone = value.Customer.Phone
            ElseIf Not String.IsNullOrWhiteSpace(value.Customer.Telephone) Then
                we.customer.cellPhone = value.Customer.Telephone
            ElseIf Not String.IsNullOrWhiteSpace(value.Customer.Phone) Then
                we.customer.cellPhone = value.Customer.Phone
            End If
            ' The pattern is not anchored, so any address-like substring counts as a match. Fields
            ' are tried in the order Email, Email2, InvoiceEmail, ReminderEmail. Regex.Match
            ' throws on a Nothing input, so each field tested must be non-null.
            If Regex.Match(value.Customer.Email, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*").Success Then
                we.customer.emailAddress = value.Customer.Email
            ElseIf Regex.Match(value.Customer.Email2, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*").Success Then
                we.customer.emailAddress = value.Customer.Email2
            ElseIf Regex.Match(value.Customer.InvoiceEmail, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*").Success Then
                we.customer.emailAddress = value.Customer.InvoiceEmail
            ElseIf Regex.Match(value.Customer.ReminderEmail, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*").Success Then
                we.customer.emailAddress = value.Customer.ReminderEmail

            End If
            ' A blank Alpha2 falls back to "NO". MailingCountry itself must not be Nothing.
            If String.IsNullOrWhiteSpace(value.Customer.MailingCountry.Alpha2) Then
                we.customer.nationCode = "NO"
            Else
                we.customer.nationCode = value.Customer.MailingCountry.Alpha2
            End If
            we.orderLines = New List(Of OrderLine)
            For Each l In value.OrderLines
                Dim el = New OrderLine With {
                     .principalNumber = mPrincipalNumber
                }
                ' The commodity number is chosen by VAT rate. 25 uses the high number and 15 uses
                ' the middle number, each falling back to ArticleNo when the configured value is
                ' not positive. Any other rate leaves commodityNumber at 0.
                If l.VatPercentage = 25 Then
                    If mCommodityNumberHigh > 0 Then
                        el.commodityNumber = mCommodityNumberHigh
                    Else
                        el.commodityNumber = l.ArticleNo
                    End If
                ElseIf l.VatPercentage = 15 Then
                    If mCommodityNumberMiddle > 0 Then
                        el.commodityNumber = mCommodityNumberMiddle
                    Else
                        el.commodityNumber = l.ArticleNo
                    End If
                End If
                ' Only the last four digits of the line ID are kept, so ID 123456 gives serial
                ' 3456. Two lines whose IDs share their last four digits get the same serial.
                el.serialNumber = l.ID Mod 10000
                ' Unit price is derived from the line total, so NetAmount 300 with Count 4 gives
                ' price 75.
                el.price = l.NetAmount / l.Count
                el.quantity = l.Count
                el.amount = l.NetAmount
                ' internalInvoice is a per-line flag, but it is set from the customer, so every
                ' line of one order gets the same value.
                If (value.Customer.InternalAccount > 0) Then
                    el.internalInvoice = True
                End If
                ' These checks run inside the line loop, so an order with no lines is posted
                ' without them. YourRef and Reference must not be Nothing here.
                If (value.YourRef.Length > 40) Then
                    LastErrorMessage = "Deres ref kan ikke være mer enn 40 tegn. Gjør den kortere og forsøk igjen"
                    Return False
                End If
                el.yourRef = value.YourRef
                If (value.Reference.Length > 20) Then
                    LastErrorMessage = "Merket kan ikke være mer enn 20 tegn. Gjør den kortere og forsøk igjen"
                    Return False
                End If
                el.orderRef = value.Reference
                el.lineText = New List(Of String)

                ' Dele opp tekst som er over 60 tegn bort i flere linjer
                If l.Description.Length > 60 Then
                    Dim count As Integer = 0
                    While count + 60 <= l.Description.Length
                        Dim lastSpace As Integer = l.Description.Substring(count, 60).LastIndexOf(" ")
                        If lastSpace = -1 Then
                            el.lineText.Add(l.Description.Substring(count, 60))
                            count += 60
                        Else
                            ' If the window starts with a space, lastSpace is 0, so an empty
                            ' string is added and scanning advances by one character.
                            el.lineText.Add(l.Description.Substring(count, lastSpace))
                            count = count + lastSpace + 1
                        End If
                    End While
                    el.lineText.Add(l.Description.Substring(count))
                Else
                    el.lineText.Add(l.Description)
                End If
                If Not String.IsNullOrWhiteSpace(l.Info) Then
                    ' vbCrLf is listed before vbLf and vbCr, so a CRLF pair counts as one break
                    ' and not two. StringSplitOptions.None keeps blank rows, so they become empty
                    ' lineText entries.
                    Dim InfoRows = l.Info.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
                    For Each InfoRow In InfoRows
                        ' Each info row is wrapped with the same 60-character, break-at-space rule
                        ' used for the description.
                        If InfoRow.Length > 60 Then
                            Dim count As Integer = 0
                            While count + 60 <= InfoRow.Length
                                Dim lastSpace As Integer = InfoRow.Substring(count, 60).LastIndexOf(" ")
                                If lastSpace = -1 Then
                                    el.lineText.Add(InfoRow.Substring(count, 60))
                                    count += 60
                                Else
                                    el.lineText.Add(InfoRow.Substring(count, lastSpace))
                                    count = count + lastSpace + 1
                                End If
                            End While
                            el.lineText.Add(InfoRow.Substring(count))
                        Else
                            el.lineText.Add(InfoRow)
                        End If
                    Next
                End If
                we.orderLines.Add(el)
            Next
            ' The request has no resource path, so it posts to the client's base URL.
            Dim request = New RestRequest(Method.POST)
            request.AddJsonBody(we)
            ' The response body is deserialized as a JSON list of StatusMessage objects.
            Dim r = Client.Execute(Of List(Of StatusMessage))(request)
            If r.StatusCode = HttpStatusCode.OK Then
                If r.Data Is Nothing OrElse r.Data.Count = 0 Then
                    LastErrorMessage = "Vi fikk sendt data til Visma, men Visma returnerte blankt svar. Sjekk opp manuelt."
                    Return False
                End If
                ' Only the first entry's status decides success. On failure, the messages of all
                ' entries are joined with CRLF.
                If r.Data(0).status = 0 Then
                    Return True
                Else
                    Dim MFailed As List(Of String) = New List(Of String)
                    For Each me2 In r.Data
                        MFailed.Add(me2.message)
                    Next
                    LastErrorMessage = String.Format("Visma returnerte noen feilmeldinger.{0}{1}", vbCrLf, Join(MFailed.ToArray, vbCrLf))
                    Return False
                End If
            Else
                ' A positive StatusCode means the server answered with a non-OK code. Zero means
                ' no HTTP response was received, so the transport exception is reported instead.
                If r.StatusCode > 0 Then
                    LastErrorMessage = String.Format("Vismaserver returnerte feilkode {0}-{1} ({2})", r.StatusCode, r.StatusDescription, r.Content)
                ElseIf r.ErrorException IsNot Nothing Then
                    LastErrorMessage = String.Format("Vismaserver returnerte feilmelding: {0}", r.ErrorException.ToString)
                Else
                    LastErrorMessage = "Vismaserver returnerte en ukjent feilmelding!"
                End If
                Return False
            End If
        End Function
        ''' <summary>
        ''' This is the JSON request body. Its property names become the keys of the posted object.
        ''' </summary>
        Private Class Invoice
            Public Property externalSystem As String
            Public Property company As Integer
            Public Property division As Integer
            Public Property orderId As String
            Public Property customer As Customer
            Public Property orderLines As List(Of OrderLine)
        End Class
        Private Class Customer
            Public Property customerNumber As String
            Public Property name As String
            Public Property address1 As String
            Public Property address2 As String
            Public Property zipCode As Integer
            Public Property cellPhone As String
            Public Property emailAddress As String
            Public Property nationCode As String
        End Class
        Private Class OrderLine
            Public Property principalNumber As Integer
            Public Property commodityNumber As Integer
            Public Property serialNumber As Integer
            Public Property price As Decimal
            Public Property quantity As Decimal
            Public Property amount As Decimal
            ''' <summary>
            ''' The default of False means only lines for customers with a positive InternalAccount
            ''' carry True.
            ''' </summary>
            Public Property internalInvoice As Boolean = False
            Public Property yourRef As String
            Public Property orderRef As String
            Public Property lineText As List(Of String)
        End Class
        ''' <summary>
        ''' One entry of the server's reply. Status 0 in the first entry is treated as success.
        ''' </summary>
        Private Class StatusMessage
            Public Property status As Integer
            Public Property message As String
        End Class
    End Class
    Public Class WS_Voucher
        Private Client As RestClient
        Public LastErrorMessage As String
        ''' <summary>
        ''' Every request carries HTTP Basic credentials. The XML handler makes Execute(Of VUXML)
        ''' fill r.Data with XmlSerializer semantics for application/xml responses, matching the
        ''' serializer used for the request body.
        ''' </summary>
        Public Sub New(ByVal baseUrl As String, ByVal username As String, ByVal password As String)
            Client = New RestClient(baseUrl)
            Client.Authenticator = New HttpBasicAuthenticator(username, password)
            Client.AddHandler("application/xml", New DotNetXmlDeserializer())
        End Sub
        ''' <summary>
        ''' Returns True only on 200 OK with a non-empty voucher array whose collection-level
        ''' errorFlag is not ERROR.
        ''' </summary>
        Public Function PostVouchers(ByVal value As VUXML) As Boolean
            Dim request As RestRequest = New RestRequest(Method.POST)
            request.XmlSerializer = New RestSharp.Serializers.DotNetXmlSerializer()
            request.AddXmlBody(value)
            Dim r = Client.Execute(Of VUXML)(request)
            Dim serializer As XmlSerializer = New XmlSerializer(GetType(VUXML))
            Dim rv As VUXML
            rv = serializer.Deserialize(New StringReader(r.Content))
            Select Case r.StatusCode
                Case HttpStatusCode.OK
                    If r.Data Is Nothing Then
                        LastErrorMessage = "Vi fikk sendt data til Visma, men Visma returnerte blankt svar. Sjekk opp manuelt."
                        Return False
                    End If
                    If r.Data.vouchers Is Nothing Then
                        LastErrorMessage = "Vi fikk sendt data til Visma, men Visma returnerte ikke et vouchers objekt. Sjekk opp manuelt."
                        Return False
                    End If
                    If r.Data.vouchers.voucher.Length = 0 Then
                        LastErrorMessage = "Vi fikk sendt data til Visma, men Visma returnerte ingen bilag. Sjekk opp manuelt."
                        Return False
                    End If
                    ' The collection-level flag decides the result. Messages are then gathered
                    ' only from vouchers flagged ERROR, both from the voucher itself and from each
                    ' of its transactions. Blank messages are skipped.
                    If r.Data.vouchers.errorFlag = errorFlagTYPE.ERROR Then
                        Dim MFailed As List(Of String) = New List(Of String)
                        For Each voucher As VUXMLVouchersVoucher In r.Data.vouchers.voucher
                            If voucher.errorFlag = errorFlagTYPE.ERROR Then
                                'Her kan det være feilmeldinger både på voucher collection, voucher og transaction
                                If voucher.errorMessages IsNot Nothing Then
                                    For Each errorMessage In voucher.errorMessages
                                        If Not String.IsNullOrWhiteSpace(errorMessage) Then
                                            MFailed.Add(String.Format("Bilag {0}: {1}", voucher.voucherNo, errorMessage))
                                        End If
                                    Next
                                End If
                                For Each transaction In voucher.transaction
                                    If transaction.errorMessages IsNot Nothing Then
                                        For Each errorMessage In transaction.errorMessages
                                            If Not String.IsNullOrWhiteSpace(errorMessage) Then
                                                ' Each transaction message is prefixed with the
                                                ' voucher number, the first Items entry and the
                                                ' voucher text.
                                                MFailed.Add(String.Format("Bilag {0}, trans {1} {2}: {3}", voucher.voucherNo, transaction.Items(0), transaction.voucherText, errorMessage))
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                        ' When the collection is flagged ERROR but no non-blank message was found,
                        ' a generic message is set instead.
                        If MFailed.Count = 0 Then
                            LastErrorMessage = "Visma markerte sendingen med ERROR, men vi fant ingen feilmeldinger. Sjekk opp manuelt."
                            Return False
                        Else
                            LastErrorMessage = String.Format("Visma returnerte noen feilmeldinger.{0}{1}", vbCrLf, Join(MFailed.ToArray, vbCrLf))
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Case Else
                    ' With StatusCode 0 and no exception, the Select ends without a Return, so the
                    ' function yields its default False and LastErrorMessage keeps its previous
                    ' value.
                    If r.StatusCode > 0 Then
                        LastErrorMessage = String.Format("{0}-{1} ({2})", r.StatusCode, r.StatusDescription, r.Content)
                        Return False
                    Else
                        If r.ErrorException IsNot Nothing Then
                            LastErrorMessage = String.Format("Feilmelding: {0}", r.ErrorException.ToString)
                            Return False
                        End If
                    End If
            End Select
        End Function
    End Class
    Partial Public Class BusinessNXT
        Private Shared mClientId As String = "YOUR_CLIENT_ID"
        Private Shared mClientSecret As String = "YOUR_CLIENT_SECRET"
        Private Shared mApiBaseUrl As String = "https://business.visma.net/api/graphql-service"
        Private Shared mTokenUri As String = "https://connect.visma.com/connect/token"
        ''' <summary>
        ''' Returns False only when the licence call throws. The response is not stored.
        ''' </summary>
        Private Shared Function RefreshConnectionInfo() As Boolean
            Dim S As No.galderel.galderellicence.GaldeRelLicence = New DRANEVEX.no.galderel.galderellicence.GaldeRelLicence
            Try
                Dim AccountingTokenResponse = S.GetAccoutingServerInfo("YOUR_LICENCE_SERVICE_KEY")
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Each instance has its own client, but all of them share the same base URL field.
        ''' </summary>
        Private mClient As RestSharp.RestClient = New RestClient(mApiBaseUrl)
        Private mCompanyId As Long
        Private mBearer As String
        Private mNewtonsoftJsonDeserializer As NewtonsoftJsonDeserializer = New NewtonsoftJsonDeserializer
        Private CustomerExistsCache As HashSet(Of Long) = New HashSet(Of Long)
        Private LastErrorMessage As String
        ''' <summary>
        ''' The constructor does not authenticate. Connect must be called before mClient sends any
        ''' authorized request.
        ''' </summary>
        Public Sub New(ByVal companyId As Long)
            RefreshConnectionInfo()
            mCompanyId = companyId
            mClient.AddHandler("application/json", New NewtonsoftJsonDeserializer())
        End Sub
        Friend ReadOnly Property Bearer As String
            Get
                Return mBearer
            End Get
        End Property

        ''' <summary>
        ''' Performs an OAuth2 client-credentials exchange. The client id and secret go in a Basic
        ''' header, and grant_type is sent as a form body. On success, access_token becomes the JWT
        ''' authenticator for mClient and is exposed through Bearer. Every failure is rethrown as a
        ''' WarningException with a Norwegian message, and the original exception is not attached.
        ''' </summary>
        Public Sub Connect()
            Using client As WebClient = New WebClient()
                client.Headers(HttpRequestHeader.Authorization) = "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(mClientId + ":" + mClientSecret))
                client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Dim nameVal As System.Collections.Specialized.NameValueCollection
                nameVal = New System.Collections.Specialized.NameValueCollection
                nameVal.Add("grant_type", "client_credentials")
                Dim str As String
                Try
                    ' UploadValues posts the form and returns raw bytes, which are decoded with
                    ' the system default encoding.
                    str = System.Text.Encoding.Default.GetString(client.UploadValues(mTokenUri, nameVal))
                Catch ex As Exception
                    Throw New System.ComponentModel.WarningException($"Fikk ikke kontakt med Business NXT (Har du lagt inn tilgant for {mClientId} i Business NXT) ")
                End Try
                Dim json As Newtonsoft.Json.Linq.JObject
                Try
                    ' A body that parses as JSON but not as an object makes DirectCast throw, and
                    ' that exception is caught here as well.
                    json = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(str), Newtonsoft.Json.Linq.JObject)
                Catch ex As Exception
                    Throw New System.ComponentModel.WarningException("Svaret fra Business NXT var ikke på JSON formatet")
                End Try
                Dim Token As Newtonsoft.Json.Linq.JToken
                ' A response without access_token leaves both mClient's authenticator and mBearer
                ' unchanged before throwing.
                If json.TryGetValue("access_token", Token) Then
                    mClient.Authenticator = New JwtAuthenticator(Token.ToString)
                    mBearer = Token.ToString
                Else
                    Throw New System.ComponentModel.WarningException("Business NXT returnerte ingen Access Token når vi prøvde å logge inn.")
                End If
            End Using
        End Sub
    End Class

End Class
