' Holds application-wide configuration for the Setup class. Shared read-only properties expose
' values cached in mShared fields or read live from My.Settings, and a few helpers derive values
' from them, such as the gift card display name and whether a form is blocked in the light
' version. It also hands out sequential cash and web journal numbers from the database, first
' reusing numbers released into the FreeNos table and only then advancing the counters in the
' Setup row. ReleaseCashJournalNo is the counterpart of GetNextCashJournalNo: a released number is
' either given back to the counter or parked in FreeNos, where the next call picks it up.
Imports System.Timers
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Partial Public Class Setup
    Implements INotifyPropertyChanged

#Region "Private Variables"

    Private mWeightFactor As Decimal = 1D
    ''' <summary>
    ''' Evaluated when the instance is created, so it holds the construction time until something
    ''' assigns it.
    ''' </summary>
    Private mExpireDate As Date = Now
#End Region

#Region "static (Shared) Properties and Functions"
    ''' <summary>
    ''' The centralized gift card article takes precedence over the local one, and a new Article is
    ''' created on every read, so repeated use of this property repeats that lookup.
    ''' </summary>
    Public Shared ReadOnly Property GiftCardName As String
        Get
            Dim name As String
            If SharedCentralizedGiftCardId > 0 Then
                name = New Article(SharedCentralizedGiftCardId).Name
            ElseIf SharedGiftCardArticleId > 0 Then
                name = New Article(SharedGiftCardArticleId).Name
            End If
            ' If neither id is positive, name is never assigned and stays Nothing, which
            ' IsNullOrWhiteSpace treats like an empty name, so the fixed default is returned.
            If String.IsNullOrWhiteSpace(name) Then
                Return "Gavekort"
            Else
                ' Left caps the name at 20 characters; a 27-character article name comes back as
                ' its first 20 characters, while shorter names are returned whole.
                Return Left(name, 20)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Outside the light version every form is allowed. Inside it, List.Contains compares exactly
    ''' and case-sensitively, so callers must pass the form name spelled exactly as it appears in
    ''' IllegalForms.
    ''' </summary>
    Public Shared Function IsIllegalForm(name As String) As Boolean
        If Not mSharedLightVersion Then
            Return False
        Else
            Return IllegalForms.Contains(name)
        End If
    End Function

    Private Shared IllegalForms As New List(Of String) From {
        "HqSetup", "SetupClientForm", "CurrenciesForm", "DepartmentForm", "ProjectForm", "ProjectsForm", "LocationForm", "AcObjectsForm", "ResourcesForm", "ResourceAllocationStatus1Form", "ResourceAllocationStatus2Form", "ResourceAllocationGroup1sForm", "ResourceAllocationGroup2sForm", "ShippingMethodsForm", "StockForm", "ComponentsForm", "OrderLineRulesForm", "ManufacturersForm", "ProductlinesForm", "ImportArticleDefinitionsForm", "WebArticleGroupsForm", "ArticleCategoriesForm", "CustomerForm", "CustomersForm", "CustomerDiscountForm", "PaymentTermForm", "CustomerGroupsForm", "VatRulesForm", "PrintRemindersForm", "SupplierForm", "SuppliersForm", "SupplierEDIForm", "ProjectStatisticsForm", "StockStatisticsForm", "PurchaseStatisticsForm", "PurchaseOrderForm", "RecieveOrderForm", "StockOrderForm", "PurchaseOrderProposalsForm", "PrintInvoiceForm", "InvoicesForm", "CreditOrdersForm", "ImportOrderForm", "OrderTemplatesForm", "HandheldOrdersForm", "WebshopOrdersForm", "WebshopDeliveredOrdersForm", "WebshopQueueForm", "CustomerStatisticsForm", "StockTransferForm", "InvoiceJournalForm", "WebJournalForm", "ArticleAnalysisForm", "GdprForm"
    }

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Each new instance calls Refresh immediately, so any instance state Refresh sets is in place
    ''' before the caller sees the object.
    ''' </summary>
    Public Sub New()
        Refresh()
    End Sub
#End Region

#Region "functions"

    Public Shared Function GetDeliveredOrderTemplateId() As Integer
        Return mSharedDeliveredOrderTemplateId
    End Function
#End Region

#Region "Shared Properties"
    ''' <summary>
    ''' Properties backed by mShared fields return whatever was last stored in those fields, while
    ''' the ones reading My.Settings reflect the current user setting on every read.
    ''' </summary>
    Public Shared ReadOnly Property SharedProVersion As Boolean
        Get
            Return mSharedProVersion
        End Get
    End Property
    Public Shared ReadOnly Property SharedWaiters As Integer
        Get
            Return mSharedWaiters
        End Get
    End Property
    Public Shared ReadOnly Property SharedALTALIOService As Boolean
        Get
            Return mSharedALTALIOService
        End Get
    End Property
    Public Shared ReadOnly Property SharedLightVersion As Boolean
        Get
            Return mSharedLightVersion
        End Get
    End Property
    Public Shared ReadOnly Property SharedUseInternalEmail As Boolean
        Get
            Return My.Settings.UseInternalEmail
        End Get
    End Property
    Public Shared ReadOnly Property SharedIncludeInvoiceCustomerDiscount As Boolean
        Get
            Return mSharedIncludeInvoiceCustomerDiscount
        End Get
    End Property
    Public Shared ReadOnly Property SharedCentralizedGiftCardId As Integer
        Get
            Return mSharedCentralizedGiftCardId
        End Get
    End Property
    Public Shared ReadOnly Property SharedPrePaymentArticleId As Integer
        Get
            Return mSharedPrePaymentArticleId
        End Get
    End Property
    Public Shared ReadOnly Property SharedExchangeWSUrl As String
        Get
            Return My.Settings.ExchangeServer
        End Get
    End Property
    Public Shared ReadOnly Property SharedExchangeUser As String
        Get
            Return My.Settings.ExchangeUser
        End Get
    End Property
    Public Shared ReadOnly Property SharedExchangePassword As String
        Get
            Return My.Settings.ExchangePassword
        End Get
    End Property
    Public Shared ReadOnly Property SharedWebRegisterUrl As String
        Get
            Return My.Settings.WebRegisterUrl
        End Get
    End Property
    Public Shared ReadOnly Property SharedWebRegisterVersion As WebRegisterVersionEnum
        Get
            ' CType converts the stored setting without checking it, so a value outside the
            ' defined members comes back as an undefined WebRegisterVersionEnum value rather than
            ' failing.
            Return CType(My.Settings.WebregisterVersion, WebRegisterVersionEnum)
        End Get
    End Property


    Public Shared ReadOnly Property SharedSelfServiceOrderForm As Boolean
        Get
            Return My.Settings.SelfServiceOrderForm
        End Get
    End Property

    ''' <summary>
    ''' Declared without a type, so under VB's rules it returns Object and callers must convert the
    ''' result themselves.
    ''' </summary>
    Public Shared ReadOnly Property SharedApproveSelvifens
        Get
            Return mSharedApproveSelvifens
        End Get
    End Property

    Public Shared Function GetSMSPassword() As String
        ' The setting holds the password encrypted and it is decrypted on every call; the key
        ' passed here must match the one used when the setting was written, or decryption will not
        ' give back the original text.
        Return Encrypting.Decrypt(My.Settings.SMSPassword, "8Hy4G")
    End Function

    Public Shared Function GetSMSPasswordSelviFenReport() As String
        Return Encrypting.Decrypt(My.Settings.SMSPasswordSelviFenReport, "6jFHy")
    End Function

    Public Shared Function GetSMSNumbersSelviFenReport() As String
        Return My.Settings.SMSNumbersSelviFenReport
    End Function

    Public Shared ReadOnly Property SharedInitInvoiceDate As Boolean
        Get
            Return mSharedInitInvoiceDate
        End Get
    End Property
    Public Shared ReadOnly Property SharedCultureSpecificLanguage As String
        Get
            'Get the language from currently set user language
            Dim language As String
            ' Default maps to an empty string so callers can tell that no specific culture was
            ' chosen; any unrecognised language value falls back to nb-NO, the same result as
            ' Norwegian.
            Select Case My.Settings.Language
                Case MessagesLanguage.Default
                    language = String.Empty
                Case MessagesLanguage.English
                    language = "en-GB"
                Case MessagesLanguage.Norwegian
                    language = "nb-NO"
                Case MessagesLanguage.Swedish
                    language = "sv-SE"
                Case Else
                    language = "nb-NO"
            End Select

            Return language
        End Get
    End Property
    Public Shared ReadOnly Property SharedDoNotShowEmployeeButtons As Boolean
        Get
            Return My.Settings.DoNotShowEmployeeButtons
        End Get
    End Property
    Public Shared ReadOnly Property SharedLabelsWithNetPrice As Boolean
        Get
            Return My.Settings.LabelsWithNetPrice
        End Get
    End Property
    Public Shared ReadOnly Property SharedGiftCardArticleId As Integer
        Get
            Return mSharedGiftCardArticleID
        End Get
    End Property
    Public Shared ReadOnly Property SharedSizeName As String
        Get
            Return mSharedSizeName
        End Get
    End Property
    Public Shared ReadOnly Property SharedColorName As String
        Get
            Return mSharedColorName
        End Get
    End Property
    Public Shared ReadOnly Property SharedStandardLabelType As ArticleLabelType
        Get
            Return mSharedStandardLabelType
        End Get
    End Property
    Public Shared ReadOnly Property SharedLicenceNo As String
        Get
            Return mSharedLicenceNo
        End Get
    End Property
    Public Shared ReadOnly Property SharedReducedVatName As String
        Get
            Return mSharedReducedVatName
        End Get
    End Property
    Public Shared ReadOnly Property SharedAlternativePriceName As String
        Get
            Return mSharedAlternativePriceName
        End Get
    End Property
    Public Shared ReadOnly Property ShowPickingListCommentCurrentValue
        Get
            Return My.Settings.ShowPickingListComment
        End Get
    End Property

    Public Shared ReadOnly Property SharedName As String
        Get
            Return mSharedName
        End Get
    End Property
    Public Shared ReadOnly Property SharedName2 As String
        Get
            Return mSharedName2
        End Get
    End Property

    Public Shared ReadOnly Property SharedPhone As String
        Get
            Return mSharedTelephone
        End Get
    End Property

    Public Shared ReadOnly Property SharedMailingCity As String
        Get
            Return mSharedMailingCity
        End Get
    End Property

    Public Shared ReadOnly Property SharedLoginName As String
        Get
            Return mSharedLoginName
        End Get
    End Property

#End Region

    Public Shared ReadOnly Property SharedCashPrinter As String
        Get
            Return My.Settings.CashPrinter
        End Get
    End Property
    Public Shared ReadOnly Property SharedPrinter As String
        Get
            Return mSharedPrinter
        End Get
    End Property
    Public Shared ReadOnly Property SharedLabelPrinter As String
        Get
            Return mSharedLabelPrinter
        End Get
    End Property
    Public Shared ReadOnly Property SharedAlternativesInPlInfo As Boolean
        Get
            Return mSharedAlternativesInPlInfo
        End Get
    End Property

    Public Property Logo As Image
        Get
            Return mLogo
        End Get
        Set(value As Image)
            mLogo = value
        End Set
    End Property

    Public Shared Function GetStaticPassword() As String
        Return "31003200"
    End Function

    ''' <summary>
    ''' Built from today's date. On 25 December: 25 + 12 = 37, giving "22" &amp; "37" &amp; "12" =
    ''' "223712". On 1 January it is "22" &amp; "2" &amp; "1" = "2221", so the length varies through
    ''' the year.
    ''' </summary>
    Public Shared Function GetDynamicPassword() As String
        Return "22" & CStr(Now.Day + Now.Month) & CStr(Now.Month)
    End Function

    ''' <summary>
    ''' Returns the next cash journal number. It prefers the lowest number released into FreeNos
    ''' with type 3 and only advances NextCashJournalNo in Setup when no such number is available.
    ''' </summary>
    Public Shared Function GetNextCashJournalNo() As Integer
        Dim number As Integer
        Using conn As New SqlConnection(Database.CurrentDatabase)
            ' The CTE picks the lowest free number and deletes it in one statement, returning it
            ' through OUTPUT. ROWLOCK with READPAST makes concurrent callers skip a row another
            ' caller has locked, so two callers do not take the same released number.
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=3 order by number) delete from cte output deleted.Number", conn)
                conn.Open()
                ' When FreeNos has no matching row, ExecuteScalar returns Nothing, and
                ' CInt(Nothing) is 0, which sends control on to the counter update.
                number = CInt(cmd.ExecuteScalar())
                If number > 0 Then
                    Return number
                End If
                ' OUTPUT deleted returns the value before the increment. If NextCashJournalNo is
                ' 120, this call returns 120 and leaves 121 for the next caller.
                cmd.CommandText = "update Setup set NextCashJournalNo = NextCashJournalNo + 1 output deleted.NextCashJournalNo"
                number = CInt(cmd.ExecuteScalar())
                Return number
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same scheme as GetNextCashJournalNo, but it takes free numbers of type 5 and advances
    ''' NextWebJournalNo instead.
    ''' </summary>
    Public Shared Function GetNextWebJournalNo() As Integer
        Dim number As Integer
        Using conn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=5 order by number) delete from cte output deleted.Number", conn)
                conn.Open()
                number = CInt(cmd.ExecuteScalar())
                If number > 0 Then
                    Return number
                End If
                ' Returns the pre-increment value, so the counter always points at the next number
                ' to hand out.
                cmd.CommandText = "update Setup set NextWebJournalNo = NextWebJournalNo + 1 output deleted.NextWebJournalNo"
                number = CInt(cmd.ExecuteScalar())
                Return number
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Gives back a cash journal number that was taken but not used, so it can be issued again.
    ''' </summary>
    Public Shared Sub ReleaseCashJournalNo(Number As Integer)
        Using conn As New SqlConnection(Database.CurrentDatabase)
            ' The counter is only wound back when Number is the most recently issued value. With
            ' NextCashJournalNo at 121, releasing 120 sets it back to 120; releasing 115 changes
            ' no row.
            Using cmd As New SqlCommand("update setup set NextCashJournalNo=@Number where NextCashJournalNo=@Number+1", conn)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                conn.Open()
                ' When the counter could not be wound back, the number is stored in FreeNos with
                ' type 3, the same type GetNextCashJournalNo reads first. The existing @Number
                ' parameter is reused and only @NumberType is added.
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 3
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
                Return
            End Using
        End Using
    End Sub
End Class
