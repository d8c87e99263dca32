' Wraps the accounting service's REST API through a RestSharp client and a company slug held in
' private fields. PostVouchers serialises a Vouchers graph to JSON and posts it. GetVatId maps a
' VAT code to the service's id from a lazily filled dictionary, calling RefreshVatCodes the first
' time it finds the cache empty. Failures surface as WarningException with a user-facing message.
' The nested classes mirror the request and error JSON shapes, and their property names are the
' JSON keys.
Imports System.ComponentModel
Imports Newtonsoft.Json

Partial Public Class ElectronicVouchers

        Partial Public Class Systima

            ' API spesifikert her: https://systima.freshdesk.com/support/solutions/articles/36000240723-mottakssl%C3%B8yfe-systima-artifakt-verifakt-mv

            ''' <summary>
            ''' Substituted into the {companySlug} path segment of both requests, so every call is
            ''' scoped to one company.
            ''' </summary>
            Private mCompanySlug As String

            ''' <summary>
            ''' Hent mvakoder fra Systima og legg dem i VatCache
            ''' </summary>
            Private Sub RefreshVatCodes()

                Dim Request As New RestSharp.RestRequest("/companies/{companySlug}/vats")
                Request.AddUrlSegment("companySlug", mCompanySlug)

                ' RestSharp deserialises the JSON array into Vat objects. A transport failure
                ' leaves StatusCode other than OK, which the check below turns into an exception.
                Dim Response As RestSharp.IRestResponse(Of List(Of Vat)) = mClient.Execute(Of List(Of Vat))(Request)

                ' An empty list counts as failure too. This stops a normal return from leaving the
                ' cache empty, which would make GetVatId refetch on every lookup.
                If Response.StatusCode = Net.HttpStatusCode.OK AndAlso Response.Data IsNot Nothing AndAlso Response.Data.Count > 0 Then
                    For Each Buffer In Response.Data
                        ' Dictionary.Add throws ArgumentException if the response repeats a code.
                        ' Entries added before the duplicate stay in the cache, so later GetVatId
                        ' calls will not reload.
                        VatCache.Add(Buffer.code, Buffer.id)
                    Next
                Else
                    Throw New WarningException($"Henting av mvakoder feilet. HTTP Status: {Response.StatusCode} - {Response.StatusDescription}")
                End If

            End Sub

            ''' <summary>
            ''' Get Systima's guid for a vat
            ''' </summary>
            Public Function GetVatId(vatCode As String) As String

                ' Only an empty cache is refreshed. Codes added on the service after the first
                ' fetch are not seen, and a missing code raises the exception below rather than a
                ' reload.
                If VatCache.Count = 0 Then RefreshVatCodes()

                Dim VatId As String = Nothing
                If VatCache.TryGetValue(vatCode, VatId) Then
                    Return VatId
                Else
                    ' An unknown code fails here instead of returning Nothing. Otherwise
                    ' NullValueHandling.Ignore in JsonSerializer would silently drop vatId from
                    ' the posted line.
                    Throw New WarningException($"Fant ikke mvasats med kode {vatCode} i Systima")
                End If

            End Function

            ''' <summary>
            ''' Returns True only on 204 No Content. Every other status throws WarningException, so
            ''' the function never returns False and callers must catch the exception to learn why a
            ''' batch was rejected.
            ''' </summary>
            Public Function PostVouchers(value As Vouchers) As Boolean

                Dim Request As New RestSharp.RestRequest("/companies/{companySlug}/vouchers", RestSharp.Method.POST)
                Request.AddUrlSegment("companySlug", mCompanySlug)
                ' Replaces RestSharp's default serializer so the body is written by Newtonsoft
                ' with the settings of the nested JsonSerializer class.
                Request.JsonSerializer = New JsonSerializer
                Request.AddJsonBody(value)

                Dim Response As RestSharp.IRestResponse = mClient.Execute(Request)
                If Response.StatusCode = Net.HttpStatusCode.NoContent Then
                    Return True
                Else
                    ' 401 and 403 get fixed messages, and the response body is not read for them.
                    If Response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                        Throw New WarningException("Login feilet ved forsøk på å opprette bunt")
                    ElseIf Response.StatusCode = Net.HttpStatusCode.Forbidden Then
                        Throw New WarningException("Ikke nok rettigheter ved forsøk på å opprette bunt")
                    Else
                        Dim ErrorResponse As ErrorResponse = Nothing
                        ' A body that is not valid JSON makes DeserializeObject throw. The
                        ' exception is swallowed, so the raw content is reported instead.
                        Try
                            ErrorResponse = JsonConvert.DeserializeObject(Of ErrorResponse)(Response.Content)
                        Catch ex As Exception

                        End Try
                        If ErrorResponse IsNot Nothing Then
                            ' VB does not treat \n as an escape, so the literal backslash-n is
                            ' replaced with Environment.NewLine to split the message over two
                            ' lines. Only status and message go into the text; params are not
                            ' shown.
                            Throw New WarningException($"Feil ved forsøk på å opprette bunt. Melding fra Systima:\n{ErrorResponse.status} ({ErrorResponse.message})".Replace("\n", Environment.NewLine))
                        Else
                            Throw New WarningException($"Feil ved forsøk på å opprette bunt. Retur fra Systima:\n{Response.Content}".Replace("\n", Environment.NewLine))
                        End If
                    End If
                End If

            End Function

            ''' <summary>
            ''' RestSharp ISerializer backed by Newtonsoft. Serialize reads only
            ''' JsonSerializerSettings, not the RootElement, Namespace or DateFormat properties.
            ''' </summary>
            Private Class JsonSerializer
                Implements RestSharp.Serializers.ISerializer

                Private JsonSerializerSettings As Newtonsoft.Json.JsonSerializerSettings

                Public Sub New()
                    JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
                    ' Properties that are Nothing, such as an unset vatId or fileId, are left out
                    ' of the JSON rather than sent as null. Value-type properties like sum,
                    ' customerNumber and the Booleans are always written, as 0 or false when
                    ' unset.
                    JsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore
                    ' Dates go out as date only, so a VoucherLine.date of 1 Jan 2020 14:30 becomes
                    ' "2020-01-01": the time part is dropped rather than rejected.
                    JsonSerializerSettings.DateFormatString = "yyyy-MM-dd"
                    ' The content type RestSharp sends with the serialised body.
                    ContentType = "application/json"
                End Sub

                Public Property RootElement As String Implements RestSharp.Serializers.ISerializer.RootElement
                Public Property [Namespace] As String Implements RestSharp.Serializers.ISerializer.[Namespace]
                Public Property DateFormat As String Implements RestSharp.Serializers.ISerializer.DateFormat
                Public Property ContentType As String Implements RestSharp.Serializers.ISerializer.ContentType

                Public Function Serialize(obj As Object) As String Implements RestSharp.Serializers.ISerializer.Serialize
                    Return JsonConvert.SerializeObject(obj, JsonSerializerSettings)
                End Function
            End Class

            ''' <summary>
            ''' Only id and code are mapped from each VAT entry; other JSON fields in the response
            ''' are ignored during deserialisation.
            ''' </summary>
            Private Class Vat
                Public Property id As String
                Public Property code As String
            End Class

            Public Class Customer
                ''' <summary>
                ''' The customer name.
                ''' Must be between 1 and 250 characters.
                ''' Example: Kummunale avgifter UBW
                ''' </summary>
                Public Property name As String
                ''' <summary>
                ''' The customer organization number.
                ''' Must be between 0 and 19 characters.
                ''' Example: 12345678
                ''' </summary>
                Public Property organizationNumber As String
                ''' <summary>
                ''' The customer number.
                ''' Must be less or equal to 32767.
                ''' Example: 500123
                ''' </summary>
                Public Property customerNumber As Long
                ''' <summary>
                ''' The customer phone number.
                ''' Must be between 0 and 12 characters.
                ''' Example: +4722222222
                ''' </summary>
                Public Property phone As String
                ''' <summary>
                ''' The customer email address.
                ''' Must be between 1 and 150 characters.
                ''' Example: example@example.no
                ''' </summary>
                Public Property email As String
                ''' <summary>
                ''' The customer address line 1.
                ''' Must be between 1 and 50 characters.
                ''' Example: Storgaten 1
                ''' </summary>
                Public Property addressLine1 As String
                ''' <summary>
                ''' The customer address line 2.
                ''' Must be between 0 and 50 characters.
                ''' </summary>
                Public Property addressLine2 As String
                ''' <summary>
                ''' The customer postal code.
                ''' Must be between 1 and 10 characters.
                ''' Example: 0000
                ''' </summary>
                Public Property postalCode As String
                ''' <summary>
                ''' The customer city.
                ''' Must be between 1 and 50 characters.
                ''' Example: Oslo
                ''' </summary>
                Public Property city As String
                ''' <summary>
                ''' The customer country.
                ''' Must be between 1 and 50 characters.
                ''' Example: Norge
                ''' </summary>
                Public Property country As String
                ''' <summary>
                ''' Boolean indicating if company is supplier.
                ''' Example: True
                ''' </summary>
                Public Property isSupplier As Boolean
                ''' <summary>
                ''' Boolean indicating if company is customer.
                ''' Example: False
                ''' </summary>
                Public Property isCustomer As Boolean
            End Class

            Public Class Company
                ''' <summary>
                ''' The company name.
                ''' Must be between 1 and 250 characters.
                ''' Example: Kummunale avgifter UBW
                ''' </summary>
                Public Property name As String
                ''' <summary>
                ''' The company workspace identifier/ slug.
                ''' Must be between 1 and 150 characters.
                ''' Example: workspace-identifier-slug
                ''' </summary>
                Public Property id As String
                ''' <summary>
                ''' The company organization number.
                ''' Must be between 0 and 19 characters.
                ''' Example: 12345678
                ''' </summary>
                Public Property organizationNumber As String
            End Class

            Public Class VoucherLine
                ''' <summary>
                ''' The account number to book on.
                ''' Must be between 1 and 25 characters.
                ''' Example: 3000
                ''' </summary>
                Public Property accountNumber As String
                ''' <summary>
                ''' Description for the row.
                ''' Example: Musca 13 gm 11, fast avgift
                ''' </summary>
                Public Property description As String
                ''' <summary>
                ''' DateTime of the transaction that the voucher line refers to at yyyy-MM-dd.
                ''' Cannot contain time values different from 0 and milliseconds different from 0
                ''' Example: 2020-01-01
                ''' </summary>
                Public Property [date] As DateTime
                ''' <summary>
                ''' Column to add sums of positive values. There can only be data in this column or row for each line.
                ''' The sum needs to be between between -2147483647 and 2147483647.
                ''' Example: 250000
                ''' </summary>
                Public Property sum As Long
                ''' <summary>
                ''' For exception, may be omitted if no exception 
                ''' The id of the vat met must be between 1 and 150 characters.
                ''' Example: BJSVG53G21uyfgysvfs
                ''' </summary>
                Public Property vatId As String
            End Class

            ''' <summary>
            ''' lines starts as an empty list, so it is never Nothing and a voucher without lines
            ''' posts an empty array instead of omitting the key.
            ''' </summary>
            Public Class Voucher
                ''' <summary>
                ''' Voucher number must have minimum one character, text allowed.
                ''' Example: 2020/9999
                ''' </summary>
                Public Property voucherNumber As String
                ''' <summary>
                ''' Id of the file attached to the voucher.
                ''' </summary>
                Public Property fileId As String
                ''' <summary>
                ''' List of lines associated with the voucher.
                ''' </summary>
                Public Property lines As New List(Of VoucherLine)
            End Class

            ''' <summary>
            ''' Root of the POST body, serialised as {"vouchers": [...]}.
            ''' </summary>
            Public Class Vouchers
                ''' <summary>
                ''' The vouchers to be created. The whole array of vouchers
                ''' will only be persisted after successful validation of
                ''' all vouchers. If one voucher within the array has a
                ''' validation error none of them will be created. If the
                ''' creation goes well all of the vouchers will be created.
                ''' </summary>
                Public Property vouchers As New List(Of Voucher)
            End Class

            ''' <summary>
            ''' One entry of ErrorResponse.params. It is deserialised but plays no part in the
            ''' message PostVouchers builds.
            ''' </summary>
            Private Class Param
                Public Property key As String
                Public Property type As String
                Public Property message As String
                Public Property path As List(Of String)
            End Class

            ''' <summary>
            ''' Shape of the error JSON that PostVouchers tries to read for statuses other than 204,
            ''' 401 and 403.
            ''' </summary>
            Private Class ErrorResponse
                Public Property code As String
                Public Property message As String
                Public Property status As Integer
                Public Property params As List(Of Param)
            End Class

        End Class

End Class
