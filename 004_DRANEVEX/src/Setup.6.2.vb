' Resets a Setup instance to its default settings in one call. Clear assigns each value it covers
' either through the public property or straight to its m-prefixed backing field. It clears the
' article label layout and the two department objects in place when they exist. It ends by calling
' UpdateSharedProperties, so that step runs only after every value has its default. The class
' declares INotifyPropertyChanged, and any setter logic runs only for values assigned through Me,
' never for the direct field writes.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Partial Public Class Setup : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Declared Overloads, so it shares the name Clear with other members of that name by
    ''' signature. Apart from the nested Clear calls and the final UpdateSharedProperties, the
    ''' assignments do not depend on each other's order.
    ''' </summary>
    Public Overloads Sub Clear()
        mID = 0
        Me.InvoiceFeeFreeAccount = 0
        Me.LightVersion = False
        Me.InfoPageUrl = String.Empty
        Me.CustomerScreenNo = 0
        Me.Gln = String.Empty
        Me.SentToBookingAccount = 0
        Me.ExtraAccount = 0
        Me.BankInterimAccount = 0
        mCash_Account = 0
        mLocalLogo = Nothing
        Me.IncludeInvoiceCustomerDiscount = False
        Me.ApproveSelvifens = False
        Me.AutoItuReconciliation = False
        mALTALIOService = False
        mWaiters = 0
        mProVersion = False
        Me.CentralizedGiftCardId = 0
        Me.DeliveredOrderTemplateId = 0
        Me.WebRegisterUrl = String.Empty
        ' These enum defaults are chosen explicitly rather than left to the enum's default value,
        ' and the same holds for the ITU protocol, ITU driver and cash machine type below.
        Me.WebRegisterVersion = WebRegisterVersionEnum.Version2
        Me.SelfServiceOrderForm = False
        ' The web journal counter restarts at 1, while the cash journal, cash specification,
        ' invoice journal and invoice counters further down restart at 0.
        Me.mNextWebJournalNo = 1
        Me.CustomerScreenImageCatalog = String.Empty
        ' Unlike most numeric settings, which return to 0, the customer screen interval and
        ' display width get non-zero defaults of 10 and 20.
        Me.CustomerScreenInterval = 10
        Me.mArticleLabelLayoutId = 0
        Me.mNewSaveGetButton = True
        Me.DisplayWidth = 20
        Me.NoEplToCount = False
        Me.ItuProtocol = ITUForm.ProtocolEnum.NotSet
        Me.ItuPassword = String.Empty
        Me.ItuDriver = ITUForm.ItuDriverEnun.ALTALIO
        mCashMachineType = CashMachine.CashMachineTypeEnum.None
        mCashMachineConString = String.Empty
        Me.NoOrderdocumentsCashOrder = False
        mShippingMethodId = 0
        mSMSPasswordSelviFenReport = String.Empty
        mSMSNumbersSelviFenReport = String.Empty
        mAccountingJournalPassword = String.Empty
        Me.CompanyInfo = String.Empty
        ' The lower article-number limit goes to 100000 here and mMaxNextArtNo goes to 199999
        ' further down, so both limits are reset together by one Clear call.
        mMinNextArtNo = 100000
        mAccountingJournalUsername = String.Empty
        Me.InitInvoiceDate = False
        Me.DashboardCode = String.Empty
        ' The weight read defaults are a timeout of 5000 and 0 retries.
        Me.WeightReadTimeout = 5000
        Me.WeightReadRetries = 0
        ' Terminator and suffix are both stored as the two-character text "0D", not as a single
        ' character value.
        Me.WeightReceiveTerminator = "0D"
        Me.WeightSendSuffix = "0D"
        mCashMachineAccount = 0
        mAccountingJournalAgreementNo = String.Empty
        ' The layout object is kept and cleared in place only if it exists; a Nothing reference
        ' stays Nothing, and mArticleLabelLayoutId is zeroed separately above.
        If Not mArticleLabelLayout Is Nothing Then mArticleLabelLayout.Clear()
        mBackupAfterSelvifen = False
        Me.ReminderUsername = String.Empty
        mOrderClearPassword = String.Empty
        ' Unlike most text settings, which become String.Empty, the reduced VAT name gets a
        ' non-empty default label.
        Me.ReducedVatName = "Alternativ MVA"
        mHideSelviFenPrintButton = False
        mDefaultAlternativeTax = False
        mAskOrderCount = False
        mAskOrderCountOnPark = False
        Me.ExchangeWSUrl = String.Empty
        Me.ExchangeUser = String.Empty
        Me.ExchangePassword = String.Empty
        mName = String.Empty
        mMailingAddress = String.Empty
        mMailingZip = String.Empty
        mMailingCity = String.Empty
        mReminderPassword = String.Empty
        mReminderUsername = String.Empty
        mDoNotShowEmployeeButtons = False
        mVisitingAddress = String.Empty
        mVisitingZip = String.Empty
        mPostDepartment = False
        mSMSPassword = String.Empty
        mAlternativesInPlInfo = False
        mVisitingCity = String.Empty
        mTelephone = String.Empty
        mTelefax = String.Empty
        mOfficeSupplyUrl = String.Empty
        mRequireFullPayment = False
        Me.BestSellerCatalog = String.Empty
        Me.BestSellerPassword = String.Empty
        Me.BestsellerPath = String.Empty
        ' This port and mBackupFTPPort at the end both default to 21, the standard FTP control
        ' port.
        Me.BestSellerPort = 21
        Me.BestsellerServer = String.Empty
        Me.BestSellerUsername = String.Empty
        mITUOperator = 0
        mCompanyNo = String.Empty
        mLogo = Nothing
        mVersion = 0
        mCashCustomer = 0
        mRefundNoteLimit = 0
        mCashAccount = 0
        mCashWithdrawalAccount = 0
        mPrePaymentArticleID = 0
        mPrePaymentText = String.Empty
        mPrePayedText = String.Empty
        mShowEmployeeOnDailyStatistics = False
        mRoundingAccount = 0
        mReturnAccount = 0
        mAutoCompleteSale = False
        mBankAccount = String.Empty
        mGiftAccount = 0
        mMaintenancePassword = String.Empty
        mAskReference = False
        Me.ShowAllParkedOrders = False
        mPickingListWhenParked = False
        mWeightCommand = String.Empty
        ' A Char literal. Together with a factor of 1, a length of 5 and a start position of 6, it
        ' forms the default weight parsing settings.
        mWeightDecimalSeparator = "."c
        mWeightFactor = 1
        mWeightLength = 5
        mWeightStartPos = 6
        mBackupPath = String.Empty
        mWebFtpServer = String.Empty
        mWebFtpUser = String.Empty
        mWebFtpPassword = String.Empty
        mShowReducedVatButton = False
        mShowCashOrdersOfTodayButton = False
        mSelviFenDifferenceAccount = 0
        mStandardAccountingBankAccount = 0
        mShowGiftAmount = False
        mShowReturnAmount = False
        mShowAlternativePrice = False
        Me.AlternativePriceName = String.Empty
        mAccountingJournalType = AccountingJournalTypeEnum.None
        mAccountantEmail = String.Empty
        mDefaultAccountingJournalPath = String.Empty
        mDefaultEmail = String.Empty
        mShowAlternativesButton = False
        mCountedCashVerifyLimit = 0
        mLicenceNo = String.Empty
        mUsers = 0
        ' The expiry is reset to a fixed date literal rather than to the Date type's default
        ' value.
        mExpireDate = #4/1/1979#
        mLicenceCode = String.Empty
        Me.StandardLabelType = ArticleLabelType.JewleryLabel
        mStandardDepartmentID = 0
        ' Both department objects follow the layout pattern: each is cleared in place only when
        ' present, and its ID field is zeroed on its own line.
        If Not mStandardDepartment Is Nothing Then mStandardDepartment.Clear()
        mDepartmentID = 0
        If Not mDepartment Is Nothing Then mDepartment.Clear()
        mAdminPassword = String.Empty
        mHiddenSelviFen = False
        mVerifyUpdateDepProAcObj = False
        mDoNotMergeOrderLines = False
        Me.SizeName = String.Empty
        Me.ColorName = String.Empty
        ' Upper partner of mMinNextArtNo, which is reset earlier.
        mMaxNextArtNo = 199999
        mNextCashJournalNo = 0
        mNextCashSpecificationNo = 0
        mNextInvoiceJournalNo = 0
        mNextInvoiceNo = 0
        mRowVersion = 0
        mAskRecalc = False
        mWebSyncLayout = WebSyncLayout.PTech
        mWebImages = False
        mField1OrderForm = String.Empty
        mDisplayWelcomeLine1 = String.Empty
        mDisplayWelcomeLine2 = String.Empty
        mBackupEmail = String.Empty
        mGiftCardArticleID = 0
        mInvoiceFeeAmount = 0
        mInvoiceFeeAccount = 0
        mInvoiceFeeVatID = 0
        mIBAN = String.Empty
        mBIC = String.Empty
        mVoucherTypeInvoice = String.Empty
        mVoucherTypeGeneral = String.Empty
        mSelviFenPassword = String.Empty
        mVoucherTypeCreditNote = String.Empty
        mExternalUsers = 0
        mReceiveArticles = False
        mLicenceCode2 = String.Empty
        mLicenceCode3 = String.Empty
        Me.LoginName = String.Empty
        ' Assigning Nothing gives each login button color its type's default value.
        Me.LoginButtonForeColor = Nothing
        Me.LoginButtonBackColor = Nothing
        mStdOrderTemplateID = 0
        mDistributorLogo = Nothing
        mDistributorName = String.Empty
        mDistributorWeb = String.Empty
        mDistributorEmail = String.Empty
        mDistributorPhone = String.Empty
        mPostVat = False
        mName2 = String.Empty
        mCompanyEmail = String.Empty
        mCompanyWeb = String.Empty
        mKadabasCustomerNo = String.Empty
        mKodabasPassword = String.Empty
        mKodabasPath = String.Empty
        mReminderFormat = ElectronicReminders.ReminderFormat.None
        mReminderEmail = String.Empty
        mMainCompanyConString = String.Empty
        mAutomaticInvoiceFee = False
        mInvoiceFeeThreshold = 0
        mGiftCardThreshold = 0
        mResourcesInUse = False
        mBackupFTPServer = String.Empty
        mBackupFTPCatalog = String.Empty
        mBackupFTPUser = String.Empty
        mBackupFTPPsw = String.Empty
        mBackupFTPPort = 21

        ' Called last, so it works from the fully reset values rather than from a mix of old and
        ' new ones.
        UpdateSharedProperties()

    End Sub

#Region " Members and properties"

#End Region


End Class
