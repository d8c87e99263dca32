' Resets a retail back office's company settings object to its defaults. The Clear method walks
' every setting group in turn: identity and contact details, licence, accounting accounts and
' voucher types, backup and FTP, scale reading, card terminal, customer display and web shop. Most
' resets write the m-prefixed backing fields directly, so any logic in the matching property
' setters is bypassed for them; names without the prefix are assigned as written. Related objects
' such as the label layout and departments are cleared in place rather than replaced.
' UpdateSharedProperties runs only after all of these values have been set.
Imports System.ComponentModel
Imports System.Net.Mail
Imports JSWC.MessageBox
Imports PELLANOR
Imports DRANEVEX.LabelAPI
Imports RelayService

Partial Public Class Setup
    Implements INotifyPropertyChanged


#Region " Types "

    ''' <summary>
    ''' Defaults are not all zero or empty. For example, CustomerScreenInterval is 10, DisplayWidth
    ''' is 20, WeightReadTimeout is 5000, both FTP ports are 21, mNewSaveGetButton is True and the
    ''' article number range runs from 100000 to 199999. Code that checks for an uninitialised
    ''' object cannot rely on every numeric field being 0.
    ''' </summary>
    Public Sub Clear()
        mID = 0
        InvoiceFeeFreeAccount = 0
        LightVersion = False
        InfoPageUrl = String.Empty
        CustomerScreenNo = 0
        Gln = String.Empty
        SentToBookingAccount = 0
        ExtraAccount = 0
        BankInterimAccount = 0
        mCash_Account = 0
        mLocalLogo = Nothing
        IncludeInvoiceCustomerDiscount = False
        ApproveSelvifens = False
        AutoItuReconciliation = False
        mALTALIOService = False
        mWaiters = 0
        mProVersion = False
        CentralizedGiftCardId = 0
        DeliveredOrderTemplateId = 0
        WebRegisterUrl = String.Empty
        ' The web register version defaults to Version2, an explicit enum member, rather than
        ' whatever member holds the underlying zero.
        WebRegisterVersion = WebRegisterVersionEnum.Version2
        SelfServiceOrderForm = False
        ' The web journal counter starts at 1, while the cash, cash specification, invoice journal
        ' and invoice counters further down start at 0.
        mNextWebJournalNo = 1
        CustomerScreenImageCatalog = String.Empty
        CustomerScreenInterval = 10
        ' Only the id is reset here; the layout object it refers to is cleared separately further
        ' down.
        mArticleLabelLayoutId = 0
        mNewSaveGetButton = True
        DisplayWidth = 20
        NoEplToCount = False
        ' Naming NotSet explicitly keeps this default independent of which enum member has the
        ' value 0. The driver on the next line, by contrast, defaults to a specific member.
        ItuProtocol = ITUForm.ProtocolEnum.NotSet
        ItuPassword = String.Empty
        ItuDriver = ITUForm.ItuDriverEnun.ALTALIO
        ' The cash machine type and its connection string are reset together, so no stale
        ' connection string stays paired with a cleared type.
        mCashMachineType = CashMachine.CashMachineTypeEnum.None
        mCashMachineConString = String.Empty
        NoOrderdocumentsCashOrder = False
        mShippingMethodId = 0
        mSMSPasswordSelviFenReport = String.Empty
        mSMSNumbersSelviFenReport = String.Empty
        mAccountingJournalPassword = String.Empty
        CompanyInfo = String.Empty
        ' Together with mMaxNextArtNo = 199999, this gives a range of 199999 - 100000 + 1 = 100000
        ' article numbers. Changing one bound without the other can leave the lower bound above
        ' the upper.
        mMinNextArtNo = 100000
        mAccountingJournalUsername = String.Empty
        InitInvoiceDate = False
        DashboardCode = String.Empty
        ' The scale read settings are a 5000 timeout, 0 retries, and the two-character string "0D"
        ' for both the receive terminator and the send suffix.
        WeightReadTimeout = 5000
        WeightReadRetries = 0
        WeightReceiveTerminator = "0D"
        WeightSendSuffix = "0D"
        mCashMachineAccount = 0
        mAccountingJournalAgreementNo = String.Empty
        ' The null check lets Clear run before a layout has been loaded. Clearing in place keeps
        ' the same instance, so any other code holding a reference to it sees the cleared values.
        If mArticleLabelLayout IsNot Nothing Then mArticleLabelLayout.Clear()
        mBackupAfterSelvifen = False
        ReminderUsername = String.Empty
        mOrderClearPassword = String.Empty
        ' Unlike AlternativePriceName, SizeName and ColorName, which become empty, the reduced VAT
        ' label gets a non-empty literal default.
        ReducedVatName = "Alternativ MVA"
        mHideSelviFenPrintButton = False
        mDefaultAlternativeTax = False
        mAskOrderCount = False
        mAskOrderCountOnPark = False
        ExchangeWSUrl = String.Empty
        ExchangeUser = String.Empty
        ExchangePassword = String.Empty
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
        BestSellerCatalog = String.Empty
        BestSellerPassword = String.Empty
        BestsellerPath = String.Empty
        ' Both FTP port settings default to 21, the standard FTP control port.
        BestSellerPort = 21
        BestsellerServer = String.Empty
        BestSellerUsername = String.Empty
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
        ShowAllParkedOrders = False
        mPickingListWhenParked = False
        mWeightCommand = String.Empty
        ' These four weight parsing settings are reset as a group: separator '.', factor 1, length
        ' 5 and start position 6. Changing one default on its own can make the stored combination
        ' inconsistent.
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
        AlternativePriceName = String.Empty
        mAccountingJournalType = AccountingJournalTypeEnum.None
        mAccountantEmail = String.Empty
        mDefaultAccountingJournalPath = String.Empty
        mDefaultEmail = String.Empty
        mShowAlternativesButton = False
        mCountedCashVerifyLimit = 0
        mLicenceNo = String.Empty
        mUsers = 0
        ' The expiry gets a fixed early date rather than Nothing. Since Date is a value type, code
        ' comparing against it never has to handle a missing date.
        mExpireDate = New Date(1979, 4, 1)
        mLicenceCode = String.Empty
        StandardLabelType = ArticleLabelType.JewleryLabel
        mStandardDepartmentID = 0
        ' Each department id and its Department object are reset together, and the object is
        ' cleared in place under the same null guard as the label layout.
        If mStandardDepartment IsNot Nothing Then mStandardDepartment.Clear()
        mDepartmentID = 0
        If mDepartment IsNot Nothing Then mDepartment.Clear()
        mAdminPassword = String.Empty
        mHiddenSelviFen = False
        mVerifyUpdateDepProAcObj = False
        mDoNotMergeOrderLines = False
        SizeName = String.Empty
        ColorName = String.Empty
        mMaxNextArtNo = 199999
        mNextCashJournalNo = 0
        mNextCashSpecificationNo = 0
        mNextInvoiceJournalNo = 0
        mNextInvoiceNo = 0
        ' mRowVersion is declared As Object, so after Clear it holds a boxed Integer 0 rather than
        ' Nothing.
        mRowVersion = 0
        mAskRecalc = False
        ' The Global qualification makes the name resolve to the type in the DRANEVEX namespace,
        ' not to any class member that shares the name WebSyncLayout.
        mWebSyncLayout = Global.DRANEVEX.WebSyncLayout.PTech
        mWebImages = False
        mField1OrderForm = String.Empty
        mDisplayWelcomeLine1 = String.Empty
        mDisplayWelcomeLine2 = String.Empty
        mBackupEmail = String.Empty
        mGiftCardArticleID = 0
        SurchargeArticleID = 0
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
        LoginName = String.Empty
        ' Color.Empty means no colour is chosen; its IsEmpty is True. It is therefore
        ' distinguishable from an explicit Black or Transparent.
        LoginButtonForeColor = Color.Empty
        LoginButtonBackColor = Color.Empty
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
        ' As with the other enum defaults, an explicitly named None member is chosen.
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
        ' This is called last, so anything it reads or derives sees the defaults rather than the
        ' values Clear just replaced. Moving it earlier would let it act on partly reset state.
        UpdateSharedProperties()

    End Sub

#End Region


#Region " Variable declarations "

#End Region

End Class
