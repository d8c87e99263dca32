' Holds one company's store configuration as an instance with a private field per setting, and
' also exposes class-level values that other code reads without creating an instance. The
' constructor calls Refresh right away, so every field initialiser below has already run when
' Refresh starts. Class-level values come from two places: Shared fields held in this class, and
' My.Settings entries that are read again on every access. A few Shared members compute their
' result rather than return a field: GiftCardName derives a display name from an Article,
' IsIllegalForm checks a form name against a fixed list, and the two SMS functions decrypt stored
' settings.
Imports System.ComponentModel
Imports PELLANOR
Imports DRANEVEX.ElectronicReminders
Imports DRANEVEX.SendToBooking

Partial Public Class Setup
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Declared to meet the INotifyPropertyChanged contract, so data-binding code such as Windows
    ''' Forms bindings can subscribe to it.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Class-level copies of selected settings, read by the Shared accessors further down so
    ''' callers need no Setup instance; they keep their .NET defaults (False, 0 or the first enum
    ''' value) until something in the class assigns them.
    ''' </summary>
    Private Shared mSharedProVersion As Boolean
    Private Shared mSharedWaiters As Integer
    Private Shared mSharedALTALIOService As Boolean
    Private Shared mSharedIncludeInvoiceCustomerDiscount As Boolean
    Private Shared mSharedCentralizedGiftCardId As Integer
    Private Shared mSharedPrePaymentArticleId As Integer
    Private Shared mSharedApproveSelvifens As Boolean
    Private Shared mSharedDeliveredOrderTemplateId As Integer
    Private Shared mSharedInitInvoiceDate As Boolean
    Private Shared mSharedGiftCardArticleID As Integer
    Private Shared mSharedStandardLabelType As ArticleLabelType
    Private Shared mSharedAlternativesInPlInfo As Boolean

    ''' <summary>
    ''' Text fields start as String.Empty rather than Nothing, so code that reads them before
    ''' Refresh assigns a value gets an empty string instead of a null reference.
    ''' </summary>
    Private mTelephone As String = String.Empty
    Private mMailingCity As String = String.Empty
    Private mName As String = String.Empty
    Private mName2 As String = String.Empty
    Private mProVersion As Boolean
    Private mWaiters As Integer
    Private mALTALIOService As Boolean
    Private mLocalLogo As Image
    Private mItuDriver As ITUForm.ItuDriverEnun
    Private mCustomerScreenImageCatalog As String = String.Empty
    Private mBestSellerPath As String = String.Empty
    Private mBestSellerCatalog As String = String.Empty
    Private mCashMachineType As CashMachine.CashMachineTypeEnum
    Private mCashMachineConString As String = String.Empty
    Private mMinNextArtNo As Integer
    Private mShippingMethodId As Integer
    Private mSMSNumbersSelviFenReport As String = String.Empty
    Private mSMSPasswordSelviFenReport As String = String.Empty
    Private mSMSPassword As String = String.Empty
    Private mAccountingJournalAgreementNo As String = String.Empty
    Private mAccountingJournalPassword As String = String.Empty
    Private mAccountingJournalUsername As String = String.Empty
    Private mPostDepartment As Boolean
    Private mITUOperator As Integer
    Private mNewSaveGetButton As Boolean
    Private mArticleLabelLayoutId As Integer
    Private mArticleLabelLayout As LabelLayout
    Private mRefundNoteLimit As Decimal
    Private mAskOrderCount As Boolean
    Private mAskOrderCountOnPark As Boolean
    Private mHideSelviFenPrintButton As Boolean
    Private mOrderClearPassword As String = String.Empty
    Private mPrePaymentArticleID As Integer
    Private mPrePaymentText As String = String.Empty
    Private mPrePayedText As String = String.Empty
    Private mDefaultAlternativeTax As Boolean
    Private mDoNotShowEmployeeButtons As Boolean
    Private mRequireFullPayment As Boolean
    Private mBackupFTPServer As String = String.Empty
    Private mBackupFTPCatalog As String = String.Empty
    Private mBackupFTPUser As String = String.Empty
    Private mBackupFTPPsw As String = String.Empty
    Private mBackupFTPPort As Integer
    Private mArticlesFromCashPassword As String = String.Empty
    Private mBackupAfterSelvifen As Boolean
    Private mAlternativesInPlInfo As Boolean
    Private mLabelsWithNetPrice As Boolean
    Private mVerifyUpdateDepProAcObj As Boolean
    Private mResourcesInUse As Boolean
    Private mGiftCardThreshold As Decimal
    Private mInvoiceFeeThreshold As Decimal
    Private mAutomaticInvoiceFee As Boolean
    Private mMainCompanyConString As String = String.Empty
    Private mReminderFormat As ReminderFormat
    Private mReminderEmail As String = String.Empty
    Private mReminderUsername As String = String.Empty
    Private mReminderPassword As String = String.Empty
    Private mKodabasPath As String = String.Empty
    Private mKadabasCustomerNo As String = String.Empty
    Private mKodabasPassword As String = String.Empty
    Private mShowPickingListComment As Boolean
    Private mHideFavourites As Boolean
    Private mArticleExportFileName As String = String.Empty
    Private mBookingCustomerNo As Integer
    Private mBookingSystem As BookingSystem
    Private mBookingEndOfDay As Boolean
    Private mBookingPath As String = String.Empty
    Private mBookingDescription As String = String.Empty
    Private mBookingTerminal As Integer
    ''' <summary>
    ''' Created with the instance, so the dictionary exists from the start even when no entries are
    ''' ever added; keys are Decimal and values Integer.
    ''' </summary>
    Private mBookingVatAccounts As New Dictionary(Of Decimal, Integer)
    Private mDefaultEmail As String = String.Empty
    Private mDataGridViewEnterKeyCashOrder As DataGridViewEnterKeyCashOrder
    Private mOrderTotalLayout As OrderTotalLayout
    Private mCompanyEmail As String = String.Empty
    Private mCompanyWeb As String = String.Empty
    Private mPostVat As Boolean
    Private mCurrencyInUse As Integer
    Private mCanEditOrderInfo As Boolean
    Private mFavouritesGroup As Integer
    Private mDistributorLogo As Byte()
    Private mDistributorName As String = String.Empty
    Private mDistributorEmail As String = String.Empty
    Private mDistributorWeb As String = String.Empty
    Private mDistributorPhone As String = String.Empty
    Private mStdOrderTemplateID As Integer
    Private mOrderTemplateID As Integer
    Private mEmployeeID As Integer
    Private mExternalUsers As Integer
    Private mReceiveArticles As Boolean
    Private mLicenceCode2 As String = String.Empty
    Private mLicenceCode3 As String = String.Empty
    Private mVoucherTypeCreditNote As String = String.Empty
    Private mLocationID As Integer
    Private mSelviFenPassword As String = String.Empty
    Private mVoucherTypeInvoice As String = String.Empty
    Private mVoucherTypeGeneral As String = String.Empty
    Private mRememberCashEmployee As Boolean
    Private mIBAN As String = String.Empty
    Private mBIC As String = String.Empty
    Private mInvoiceFeeVatID As Integer
    Private mInvoiceFeeAccount As Integer
    Private mInvoiceFeeAmount As Decimal
    Private mGiftCardArticleID As Integer
    Private mBackupEmail As String = String.Empty
    Private mDisplayWelcomeLine1 As String = String.Empty
    Private mDisplayWelcomeLine2 As String = String.Empty
    Private mField1OrderForm As String = String.Empty
    Private mWeightInUse As Boolean
    Private mWeightPort As String = String.Empty
    Private mWeightBaudRate As Integer
    Private mWeightParity As IO.Ports.Parity
    Private mWeightBits As Integer
    Private mWeightStopBits As IO.Ports.StopBits
    Private mWeightHandShake As IO.Ports.Handshake
    Private mWeightMinValue As Decimal
    Private mWeightStartPos As Integer
    Private mWeightLength As Integer
    Private mWeightDecimalSeparator As Char
    Private mWeightCommand As String = String.Empty
    ''' <summary>
    ''' Starts at 1, while the other numeric fields here start at zero.
    ''' </summary>
    Private mWeightFactor As Decimal = 1
    Private mOrderImportFileName As String = String.Empty
    Private mWebSyncLayout As WebSyncLayout
    Private mWebImages As Boolean
    Private mAskRecalc As Boolean
    Private mAutoOpenForm As Integer
    Private mDepartmentID As Integer
    Private mDepartment As Department
    Private mShowA4Button As Boolean
    Private mNextInvoiceJournalNo As Integer
    Private mNextCashJournalNo As Integer
    Private mDisplayHandshake As IO.Ports.Handshake
    Private mNextCashSpecificationNo As Integer
    Private mNextInvoiceNo As Integer
    Private mShowExVat As Boolean
    Private mMaxNextArtNo As Integer
    Private mDoNotMergeOrderLines As Boolean
    Private mHiddenSelviFen As Boolean
    Private mAdminPassword As String = String.Empty
    Private mStandardDepartmentID As Integer
    Private mStandardDepartment As Department
    Private mLicenceNo As String = String.Empty
    Private mUsers As Integer
    ''' <summary>
    ''' Set when the instance is created, before the constructor body calls Refresh, so without any
    ''' later assignment it holds the moment of construction rather than a stored date.
    ''' </summary>
    Private mExpireDate As Date = Date.Now
    Private mLicenceCode As String = String.Empty
    Private mCountedCashVerifyLimit As Integer
    Private mShowAlternativesButton As Boolean
    Private mCashMachineAccount As Integer
    Private mAccountingJournalType As AccountingJournalTypeEnum
    Private mAccountantEmail As String = String.Empty
    Private mAccountingJournalPath As String = String.Empty
    Private mDefaultAccountingJournalPath As String = String.Empty
    Private mLanguage As MessagesLanguage
    Private mShowAlternativePrice As Boolean
    Private mShowGiftAmount As Boolean
    Private mShowReturnAmount As Boolean
    Private mStandardAccountingBankAccount As Integer
    Private mSelviFenDifferenceAccount As Integer
    Private mShowCashOrdersOfTodayButton As Boolean
    Private mShowReducedVatButton As Boolean
    Private mWebFtpServer As String = String.Empty
    Private mWebFtpUser As String = String.Empty
    Private mWebFtpPassword As String = String.Empty
    Private mBackupPath As String = String.Empty
    Private mPickingListWhenParked As Boolean
    Private mAskReference As Boolean
    Private mShowAllParkedOrders As Boolean
    Private mMaintenancePassword As String = String.Empty
    Private mDisplayPort As String = String.Empty
    Private mDisplayBaudRate As Integer
    Private mDisplayInUse As Boolean
    Private mDisplayInitHexString As String = String.Empty
    Private mDisplayHomeHexString As String = String.Empty
    Private mITUPort As String = String.Empty
    Private mITUBaudRate As Integer
    Private mITUInUse As Boolean
    Private mBankAccount As String = String.Empty
    Private mAutoCompleteSale As Boolean
    Private mReturnAccount As Integer
    Private mGiftAccount As Integer
    Private mShowNetIncomeCashOrder As Boolean
    Private mShowEmployeeOnDailyStatistics As Boolean
    Private mCashWithdrawalAccount As Integer
    Private mCashCustomer As Integer
    Private mCashAccount As Integer
    Private mRoundingAccount As Integer
    Private mUserCashCustomer As Integer
    Private mVersion As Decimal
    Private mLogo As Image
    Private mMailingAddress As String = String.Empty
    Private mMailingZip As String = String.Empty
    Private mVisitingAddress As String = String.Empty
    Private mVisitingZip As String = String.Empty
    Private mVisitingCity As String = String.Empty
    Private mTelefax As String = String.Empty
    Private mCompanyNo As String = String.Empty
    Private mCashPrinter As String = String.Empty
    Private mInvoicePrinter As String = String.Empty
    Private mPickingListPrinter As String = String.Empty
    Private mOfficeSupplyUrl As String = String.Empty
    Private mID As Integer
    Private mRowVersion As Object
    ''' <summary>
    ''' Both serial defaults start as the same two-character string.
    ''' </summary>
    Private mWeightSendSuffix As String = "0d"
    Private mWeightReceiveTerminator As String = "0d"

    ''' <summary>
    ''' Form names blocked by IsIllegalForm when the light-version flag is set; List.Contains
    ''' compares strings exactly and case-sensitively, so a name must match an entry character for
    ''' character.
    ''' </summary>
    Private Shared IllegalForms As List(Of String) = New String() {"HqSetup", "SetupClientForm", "CurrenciesForm", "DepartmentForm", "ProjectForm", "ProjectsForm", "LocationForm", "AcObjectsForm", "ResourcesForm", "ResourceAllocationStatus1Form", "ResourceAllocationStatus2Form", "ResourceAllocationGroup1sForm", "ResourceAllocationGroup2sForm", "ShippingMethodsForm", "StockForm", "ComponentsForm", "OrderLineRulesForm", "ManufacturersForm", "ProductlinesForm", "ImportArticleDefinitionsForm", "WebArticleGroupsForm", "ArticleCategoriesForm", "CustomerForm", "CustomersForm", "CustomerDiscountForm", "PaymentTermForm", "CustomerGroupsForm", "VatRulesForm", "PrintRemindersForm", "SupplierForm", "SuppliersForm", "SupplierEDIForm", "ProjectStatisticsForm", "StockStatisticsForm", "PurchaseStatisticsForm", "PurchaseOrderForm", "RecieveOrderForm", "StockOrderForm", "PurchaseOrderProposalsForm", "PrintInvoiceForm", "InvoicesForm", "CreditOrdersForm", "ImportOrderForm", "OrderTemplatesForm", "HandheldOrdersForm", "WebshopOrdersForm", "WebshopDeliveredOrdersForm", "WebshopQueueForm", "CustomerStatisticsForm", "StockTransferForm", "InvoiceJournalForm", "WebJournalForm", "ArticleAnalysisForm", "GdprForm"}.ToList

    ''' <summary>
    ''' Class-level text values start as String.Empty, so their Shared readers never return Nothing
    ''' before an assignment.
    ''' </summary>
    Private Shared mSharedReducedVatName As String = String.Empty
    Private Shared mSharedName2 As String = String.Empty
    Private Shared mSharedLoginName As String = String.Empty
    Private Shared mSharedSizeName As String = String.Empty
    Private Shared mSharedColorName As String = String.Empty
    Private Shared mSharedLicenceNo As String = String.Empty
    Private Shared mSharedAlternativePriceName As String = String.Empty
    Private Shared mSharedName As String = String.Empty
    Private Shared mSharedMailingCity As String = String.Empty
    Private Shared mSharedTelephone As String = String.Empty
    Private Shared mSharedPrinter As String = String.Empty
    Private Shared mSharedLabelPrinter As String = String.Empty

    ''' <summary>
    ''' Every new instance loads itself at once; callers need no separate initialisation call.
    ''' </summary>
    Public Sub New()
        Refresh()
    End Sub

    ''' <summary>
    ''' Chooses the gift card display name: the centralized article takes priority over the local
    ''' gift card article, and a fixed fallback name is used when neither gives a usable name. A new
    ''' Article is built on every read and nothing is cached here, so repeated reads repeat that
    ''' work.
    ''' </summary>
    Public Shared ReadOnly Property GiftCardName As String
        Get
            ' Stays Nothing when neither id is above zero, which sends the method to the fallback
            ' name.
            Dim articleName As String = Nothing
            ' Only ids above zero count; once the centralized id is set, the local gift card id is
            ' never consulted, even when the centralized article's name turns out blank.
            If SharedCentralizedGiftCardId > 0 Then
                articleName = New Article(SharedCentralizedGiftCardId).Name
            ElseIf SharedGiftCardArticleId > 0 Then
                articleName = New Article(SharedGiftCardArticleId).Name
            End If
            ' Blank, whitespace-only or Nothing names fall back to the literal; any other name is
            ' cut to at most 20 characters, so a 25-character name returns its first 20 and an
            ' 8-character name is returned unchanged.
            If String.IsNullOrWhiteSpace(articleName) Then Return "Gavekort" Else Return Left(articleName, 20)
        End Get
    End Property

    ''' <summary>
    ''' Answers whether a form should be blocked. Outside the light version every name gives False;
    ''' in the light version a name gives True only when it appears in IllegalForms, so "GdprForm"
    ''' gives True while "gdprform" gives False.
    ''' </summary>
    Public Shared Function IsIllegalForm(ByVal name As String) As Boolean
        ' Checked first, so the list lookup happens only in the light version.
        If Not mSharedLightVersion Then Return False
        Return IllegalForms.Contains(name)
    End Function

    ''' <summary>
    ''' Returns the class-level template id directly; it gives 0 while that field has not been
    ''' assigned.
    ''' </summary>
    Public Shared Function GetDeliveredOrderTemplateId() As Integer
        Return mSharedDeliveredOrderTemplateId
    End Function

    Public Shared ReadOnly Property SharedProVersion() As Boolean
        Get
            Return mSharedProVersion
        End Get
    End Property

    Public Shared ReadOnly Property SharedWaiters() As Integer
        Get
            Return mSharedWaiters
        End Get
    End Property

    Public Shared ReadOnly Property SharedALTALIOService() As Boolean
        Get
            Return mSharedALTALIOService
        End Get
    End Property

    ''' <summary>
    ''' Declared here next to its accessor and explicitly False, so IsIllegalForm blocks nothing
    ''' until this flag is set to True.
    ''' </summary>
    Private Shared mSharedLightVersion As Boolean = False
    Public Shared ReadOnly Property SharedLightVersion() As Boolean
        Get
            Return mSharedLightVersion
        End Get
    End Property

    ''' <summary>
    ''' Each of the My.Settings-backed accessors below reads the setting on every call, so it
    ''' reflects the current application settings value rather than a snapshot stored in this class.
    ''' </summary>
    Public Shared ReadOnly Property SharedUseInternalEmail() As Boolean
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

    Public Shared ReadOnly Property SharedPrePaymentArticleId() As Integer
        Get
            Return mSharedPrePaymentArticleId
        End Get
    End Property

    ''' <summary>
    ''' The Exchange server address, user and password are returned exactly as stored in settings,
    ''' with no decryption, unlike the SMS passwords below.
    ''' </summary>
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

    ''' <summary>
    ''' CType converts the stored setting straight to the enum without a range check, so a stored
    ''' integer that matches no defined member still comes back as a value of that enum type.
    ''' </summary>
    Public Shared ReadOnly Property SharedWebRegisterVersion As WebRegisterVersionEnum
        Get
            Return CType(My.Settings.WebregisterVersion, WebRegisterVersionEnum)
        End Get
    End Property

    Public Shared ReadOnly Property SharedSelfServiceOrderForm As Boolean
        Get
            Return My.Settings.SelfServiceOrderForm
        End Get
    End Property

    ''' <summary>
    ''' The Boolean field is returned boxed as Object, so callers must cast or convert it before
    ''' using it as a flag.
    ''' </summary>
    Public Shared ReadOnly Property SharedApproveSelvifens As Object
        Get
            Return mSharedApproveSelvifens
        End Get
    End Property

    ''' <summary>
    ''' Decrypts the stored SMS password with a fixed key on every call; the plain text is returned
    ''' to the caller and never stored in this class.
    ''' </summary>
    Public Shared Function GetSMSPassword() As String
        Return Encrypting.Decrypt(My.Settings.SMSPassword, "8Hy4G")
    End Function

    ''' <summary>
    ''' Works like GetSMSPassword but decrypts the separate setting used for the day's-takings
    ''' report, with its own key, so the two passwords can differ.
    ''' </summary>
    Public Shared Function GetSMSPasswordSelviFenReport() As String
        Return Encrypting.Decrypt(My.Settings.SMSPasswordSelviFenReport, "6jFHy")
    End Function
End Class
