' Defines the JSON shapes exchanged with PowerOfficeGo and the adapter that lets RestSharp read
' and write them through Newtonsoft.Json. Response bodies go through Deserialize into a
' PaginatedResponse whose data holds the requested type, such as a list of Customer. Outgoing
' vouchers are built as CashJournalVoucher or OutgoingInvoiceVoucher objects and turned into
' request text by Serialize. The JsonSerializerSettings field is the only state the adapter holds,
' and it affects only the outgoing direction.
Imports System.Drawing.Imaging
Imports BambOra
Imports Bambora.Connect2T
Imports Ebinterface
Imports IniClass
Imports LogLib
Imports Microsoft.PointOfService
Imports ModernReportLib
Imports OpenPop.Mime.Header
Imports DRANEVEX.ElectronicVouchers.PowerOfficeGo
Imports RestSharp
Imports RestSharp.Deserializers
Imports RestSharp.Serializers
Imports TPH.EZPay.Common
Imports TPH.EZPosSDK
Imports Verifone.Vim
Partial Public Class ElectronicVouchers
    Partial Public Class PowerOfficeGo
        Partial Private Class NewtonsoftJsonDeserializer
            Implements RestSharp.Deserializers.IDeserializer
            Implements RestSharp.Serializers.ISerializer

            ''' <summary>
            ''' Passed to every Serialize call; if it is Nothing, Newtonsoft falls back to its
            ''' default settings.
            ''' </summary>
            Private JsonSerializerSettings As Newtonsoft.Json.JsonSerializerSettings
            ''' <summary>
            ''' Stored to satisfy both RestSharp interfaces, but neither method here reads it, so
            ''' date text follows Newtonsoft's handling.
            ''' </summary>
            Public Property [Namespace] As String Implements IDeserializer.Namespace, ISerializer.Namespace
            Public Property DateFormat As String Implements IDeserializer.DateFormat, ISerializer.DateFormat
            Public Property ContentType As String Implements ISerializer.ContentType

            ''' <summary>
            ''' Parses only the response body with default settings, ignoring
            ''' JsonSerializerSettings; Newtonsoft matches JSON names to properties regardless of
            ''' case, so both the lower-case and Pascal-case classes below bind.
            ''' </summary>
            Public Function Deserialize(Of T)(response As IRestResponse) As T Implements IDeserializer.Deserialize
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
            End Function

            ''' <summary>
            ''' Property names are written exactly as declared, e.g. "accountCode" or "Code", unless
            ''' the settings supply a contract resolver that renames them.
            ''' </summary>
            Public Function Serialize(obj As Object) As String Implements ISerializer.Serialize
                Return Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
            End Function
        End Class
        ''' <summary>
        ''' T is the payload type, for example List(Of GeneralLedgerAccount) for an account lookup.
        ''' </summary>
        Public Class PaginatedResponse(Of T)
            Public Property success As Boolean
            Public Property data As T
            ''' <summary>
            ''' Carries the error details that accompany an unsuccessful call.
            ''' </summary>
            Public Property validation As ValidationInfo
        End Class

        Public Class ValidationInfo
            Public Property errorLogReference As String
            Public Property summary As String
            Public Property exception As String
        End Class

#Region " General Ledger API "
        ''' <summary>
        ''' https://api.poweroffice.net/v3/Api#/General%20Ledger/GetGeneralLedgerAccounts
        ''' </summary>
        Public Class GeneralLedgerAccount
            ''' <summary>
            ''' Numeric account code, which CashJournalVoucherLine.accountCode takes in the same
            ''' Integer form.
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
#End Region

#Region " Sales API "
        ''' <remarks>
        ''' https://api.poweroffice.net/v3/Api#/Sales/GetCustomers
        ''' </remarks>
        Public Class Customer
            Public Property code As Long
            Public Property name As String
            Public Property emailAddress As String
            Public Property vatNumber As String
            Public Property phoneNumber As String
            Public Property mailAddress As PowerOfficeGo.Address
        End Class
        Public Class Address
            Public Property address1 As String
            Public Property address2 As String
            Public Property address3 As String
            Public Property zipCode As String
            Public Property city As String
            Public Property countryCode As String
        End Class
#End Region

#Region " Vouchers API "
        ''' <summary>
        ''' https://api.poweroffice.net/v3/Api#/Vouchers/PostCashJournalVoucher
        ''' </summary>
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
            ''' Set to the local time at construction, so a voucher built and sent later keeps its
            ''' creation time unless reassigned.
            ''' </summary>
            Public Property voucherDate As Date = Now
            ''' <summary>
            ''' Starts as an empty list so lines can be added without creating one first.
            ''' </summary>
            Public Property lines As New List(Of CashJournalVoucherLine)
        End Class
        Public Class CashJournalVoucherLine
            Public Property accountCode As Integer
            Public Property amount As Decimal
            Public Property cid As String
            Public Property currencyCode As String
            ''' <summary>
            ''' Being a non-nullable Decimal, an unset rate is sent as 0 rather than omitted.
            ''' </summary>
            Public Property currencyRate As Decimal
            Public Property customMatchingReference As String
            ''' <summary>
            ''' Bracketed because Date is a Visual Basic keyword; it is still serialized under the
            ''' name "date".
            ''' </summary>
            Public Property [date] As Date
            Public Property departmentCode As String
            Public Property description As String
            Public Property externalImportLineReference As String
            Public Property productCode As String
            Public Property projectCode As String
            Public Property puantity As Decimal
            Public Property vatCode As String
        End Class
        ''' <summary>
        ''' https://api.poweroffice.net/v3/Api#/Vouchers/PostOutgoingInvoiceVoucher
        ''' </summary>
        Partial Public Class OutgoingInvoiceVoucher
            ''' <summary>
            ''' Gives each new invoice an empty lines list ready for Add.
            ''' </summary>
            Public Sub New()
                lines = New List(Of OutgoingInvoiceVoucherLine)
            End Sub
            Public Property id As String
            Public Property cid As String
            Public Property currencyCode As String
            ''' <summary>
            ''' Nullable, so an unset rate is sent as null with default settings instead of 0.
            ''' </summary>
            Public Property currencyRate As Decimal?
            ''' <summary>
            ''' Integer, while Customer.code is Long; converting a code above Integer.MaxValue
            ''' (2147483647) throws OverflowException.
            ''' </summary>
            Public Property customerCode As Integer
            Public Property customMatchingReference As String
            Public Property departmentCode As String
            ''' <summary>
            ''' As a value type, an unassigned due date holds Date's default of 1 January year 1 and
            ''' is sent as that.
            ''' </summary>
            Public Property dueDate As Date
            Public Property externalImportReference As String
            Public Property importedVoucherNo As Integer
            Public Property invoiceNo As Integer
            Public Property projectCode As String
            Public Property saftBatchId As String
            Public Property saftSourceId As String
            ''' <summary>
            ''' Unlike CashJournalVoucher.voucherDate this has no initializer, so it also defaults
            ''' to 1 January year 1.
            ''' </summary>
            Public Property voucherDate As Date
        End Class
#End Region
    End Class
End Class
