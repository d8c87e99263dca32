' Defines the data shapes for exchanging vouchers, ledger accounts, departments, projects and
' customers with the PowerOffice Go REST API, and a JSON adapter that lets RestSharp read and
' write those shapes through Newtonsoft.Json. Outgoing objects pass through Serialize with the
' shared JsonSerializerSettings. Incoming bodies are parsed by Deserialize into typed results such
' as a PaginatedResponse wrapping a list. The Fiken part gets a RestSharp client that is built
' from mApiBaseUrl when its instance is created.
Partial Public Class ElectronicVouchers

    Partial Public Class PowerOfficeGo

        'Documentation
        'https://developer.poweroffice.no
        'https://go.poweroffice.no/help

        Partial Private Class NewtonsoftJsonDeserializer

            Implements RestSharp.Deserializers.IDeserializer
            Implements RestSharp.Serializers.ISerializer

            ''' <summary>
            ''' Namespace and DateFormat exist only to satisfy both interfaces; neither method reads
            ''' them, so setting DateFormat does not change how dates are written or parsed.
            ''' </summary>
            Public Property [Namespace] As String Implements RestSharp.Deserializers.IDeserializer.Namespace, RestSharp.Serializers.ISerializer.Namespace
            Public Property DateFormat As String Implements RestSharp.Deserializers.IDeserializer.DateFormat, RestSharp.Serializers.ISerializer.DateFormat
            ''' <summary>
            ''' ContentType is never assigned here, so RestSharp sees only whatever value a caller
            ''' sets.
            ''' </summary>
            Public Property ContentType As String Implements RestSharp.Serializers.ISerializer.ContentType

            ''' <summary>
            ''' Deserialize reads only response.Content, ignoring status code and headers, and
            ''' passes no settings, so Newtonsoft's defaults apply to incoming JSON rather than
            ''' JsonSerializerSettings.
            ''' </summary>
            Public Function Deserialize(Of T)(response As RestSharp.IRestResponse) As T Implements RestSharp.Deserializers.IDeserializer.Deserialize
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            ''' <summary>
            ''' Serialize applies JsonSerializerSettings, so outgoing bodies follow its naming, null
            ''' and date handling, which may differ from how Deserialize reads them back.
            ''' </summary>
            Public Function Serialize(obj As Object) As String Implements RestSharp.Serializers.ISerializer.Serialize
                Return Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function

        End Class

        ''' <summary>
        ''' Envelope for API results: success reports the outcome, data holds the payload (for
        ''' example a List(Of Customer)), and validation carries error details.
        ''' </summary>
        Public Class PaginatedResponse(Of T)
            Public Property success As Boolean
            Public Property data As T
            Public Property validation As ValidationInfo
        End Class

        ''' <summary>
        ''' Error details returned alongside a failed response; summary is the readable message and
        ''' errorLogReference identifies the logged error.
        ''' </summary>
        Public Class ValidationInfo
            Public Property errorLogReference As String
            Public Property summary As String
            Public Property exception As String
        End Class

        'https://developer.poweroffice.no/common/object/generalledgeraccount/overview
        Public Class GeneralLedgerAccount
            ''' <summary>
            ''' Account Code is numeric here, while Department and Project codes are strings.
            ''' </summary>
            Public Property Code As Integer
            Public Property Name As String
            Public Property IsVatCodeLockedAfterPosting As Boolean
            Public Property VatCode As String
        End Class

        Public Class Department
            Public Property Code As String
            Public Property IsActive As Boolean
            Public Property Name As String
        End Class

        Public Class Project
            Public Property Code As String
            Public Property Name As String
        End Class

        Public Class Customer
            Public Property code As Long
            Public Property name As String
            Public Property emailAddress As String
            Public Property vatNumber As String
            Public Property phoneNumber As String
            Public Property mailAddress As Address
        End Class

        Public Class Address
            Public Property address1 As String
            Public Property address2 As String
            Public Property address3 As String
            Public Property zipCode As String
            Public Property city As String
            Public Property countryCode As String
        End Class

        Public Class CashJournalVoucher
            Public Property id As String
            Public Property currencyCode As String
            Public Property departmentCode As String
            Public Property description As String
            Public Property externalImportReference As String
            Public Property importedVoucherNo As Integer
            Public Property projectCode As String
            Public Property saftBatchId As String
            Public Property saftSourceId As String
            ''' <summary>
            ''' voucherDate defaults to the moment the object is constructed, including time of day,
            ''' so a voucher sent without setting it carries its creation time.
            ''' </summary>
            Public Property voucherDate As Date = Now
            ''' <summary>
            ''' lines starts as an empty list so callers can Add lines right away without creating
            ''' it.
            ''' </summary>
            Public Property lines As New List(Of CashJournalVoucherLine)
        End Class

        Public Class CashJournalVoucherLine
            Public Property accountCode As Integer
            Public Property amount As Decimal
            Public Property cid As String
            Public Property currencyCode As String
            Public Property currencyRate As Decimal
            Public Property customMatchingReference As String
            Public Property [date] As Date
            Public Property departmentCode As String
            Public Property description As String
            Public Property externalImportLineReference As String
            Public Property productCode As String
            Public Property projectCode As String
            Public Property puantity As Decimal
            Public Property vatCode As String
        End Class

        Public Class OutgoingInvoiceVoucher

            Public Property id As String
            Public Property cid As String
            Public Property currencyCode As String
            ''' <summary>
            ''' currencyRate is nullable, so Nothing means no rate given; whether it is sent as null
            ''' or left out depends on JsonSerializerSettings.
            ''' </summary>
            Public Property currencyRate As Decimal?
            Public Property customerCode As Integer
            Public Property departmentCode As String
            ''' <summary>
            ''' dueDate and voucherDate are not nullable and have no default, so if unset they stay
            ''' at Date.MinValue when sent.
            ''' </summary>
            Public Property dueDate As Date
            Public Property externalImportReference As String
            Public Property importedVoucherNo As Integer
            Public Property invoiceNo As Integer
            Public Property projectCode As String
            Public Property saftBatchId As String
            Public Property saftSourceId As String
            Public Property voucherDate As Date
            Public Property lines As New List(Of OutgoingInvoiceVoucherLine)
            Public Property description As String

        End Class

        Public Class OutgoingInvoiceVoucherLine

            Public Property accountCode As Integer
            Public Property amount As Decimal
            Public Property departmentCode As String
            Public Property description As String
            Public Property externalImportLineReference As String
            Public Property projectCode As String
            Public Property vatCode As String
            ''' <summary>
            ''' Unlike CashJournalVoucherLine.date, this date is nullable, so an unset line date is
            ''' Nothing rather than Date.MinValue.
            ''' </summary>
            Public Property [date] As Date?

        End Class

    End Class

    Partial Public Class Fiken

        ''' <summary>
        ''' The client is built once per Fiken instance from mApiBaseUrl as it stands at that
        ''' moment; later changes to mApiBaseUrl do not reach this client.
        ''' </summary>
        Private mClient As New RestSharp.RestClient(mApiBaseUrl)

    End Class

End Class
