' Reloads the Setup object's shared configuration from the single row of the setup table on the
' current database, then loads per-machine values from My.Settings into the same object. Database
' columns are read by ordinal position, so the order of names in the SELECT and the index in each
' reader call must stay aligned; null placeholders hold the positions of columns that are no
' longer selected. NULL columns fall back to defaults, and a few defaults come from values read
' earlier in the same pass, so the read order matters. After both sources are loaded, shared
' properties are updated, related objects get their IDs, and an expire date may be taken from a
' main company database. Finally a PropertyChanged event with an empty name tells bound views that
' every property may have changed.
Imports System.IO
Imports System.Drawing
Imports PELLANOR
Imports System.Data.SqlClient


Partial Public Class Setup
    Implements ComponentModel.INotifyPropertyChanged

#Region "Readonly properties"

    ''' <summary>
    ''' Rebuilds the whole state in a fixed order: the database row first, then local settings, then
    ''' the derived steps that depend on both. The final PropertyChanged event comes last so
    ''' listeners see the finished state.
    ''' </summary>
    Public Sub Refresh()
        ' Database.CurrentDatabase is used as the connection string, so the row read comes from
        ' whichever database is current when Refresh is called.
        Dim lCon As New SqlConnection(Database.CurrentDatabase)
        lCon.Open()
        Dim lCmd As SqlCommand = lCon.CreateCommand()
        ' Each column's position in this list is its reader ordinal below. The "null" entries keep
        ' their slots so later ordinals do not shift: the placeholder at position 20 is why
        ' AutoCompleteSale, the 22nd name, is read as lReader(21). A column added anywhere but the
        ' end moves every later index.
        lCmd.CommandText = "select " &
            "Name, " &
            "MailingAddress, " &
            "MailingZip, " &
            "MailingCity, " &
            "VisitingAddress, " &
            "VisitingZip, " &
            "VisitingCity, " &
            "Telephone, " &
            "Telefax, " &
            "CompanyNo, " &
            "Logo, " &
            "ApproveSelvifens, " &
            "SetupID, " &
            "Version, " &
            "CashCustomer, " &
            "CashAccount, " &
            "CashWithDrawalAccount, " &
            "ShowEmployeeOnDailyStatistics, " &
            "RoundingAccount, " &
            "ReturnAccount, " &
            "null, " & 'Kolonne
            "AutoCompleteSale, " &
            "BankAccount, " &
            "null, " &
            "null, " &
            "GiftAccount, " &
            "MaintenancePassword, " &
            "AskReference, " &
            "ShowAllParkedOrders, " &
            "PickingListWhenParked, " &
            "null, " & 'Kolonne
            "null, " & 'Kolonne
            "BackupPath, " &
            "WebFtpServer, " &
            "WebFtpUser, " &
            "WebFtpPassword, " &
            "null, " & 'Kolonne
            "ShowReducedVatButton, " &
            "ShowCashOrdersOfTodayButton, " &
            "SelviFenDifferenceAccount, " &
            "StandardAccountingBankAccount, " &
            "ShowGiftAmount, " &
            "ShowReturnAmount, " &
            "ShowAlternativePrice, " &
            "AlternativePriceName, " &
            "AccountingJournalType, " &
            "AccountantEmail, " &
            "AccountingJournalPath, " &
            "Email, " &
            "SMTPServer, " &
            "ShowAlternativesButton, " &
            "CountedCashVerifyLimit, " &
            "LicenceNo, " &
            "Users, " &
            "ExpireDate, " &
            "LicenceCode, " &
            "StandardLabelType, " &
            "ShowLabelButton, " &
            "StandardDepartment, " &
            "AdminPassword, " &
            "HiddenSelviFen, " &
            "VerifyUpdateDepProAcObj , " &
            "DoNotMergeOrderLines, " &
            "SizeName, " & 'Ny 281006
            "ColorName, " & 'Ny 281006
            "MaxNextArtNo, " &
            "NextCashJournalNo, " &
            "NextCashSpecificationNo, " &
            "NextInvoiceJournalNo, " &
            "NextInvoiceNo, " &
            "ReminderPassword, " &
            "null, " & 'Ny 201008 NextReminderNo
            "RowVersion, " &
            "AskRecalc, " & '260709
            "WebSyncLayout, " &
            "WebImages, " &
            "Field1OrderForm, " &
            "DisplayWelcomeLine1, " &
            "DisplayWelcomeLine2, " &
            "BackupEmail, " &
            "GiftCardArticleID, " &
            "InvoiceFeeAmount, " &
            "InvoiceFeeAccount, " & 'Ny 231011
            "InvoiceFeeVatID, " & 'Ny 231011
            "IBAN, " & 'Ny 270612
            "BIC, " & 'Ny 270612
            "null, " & 'Ny GLN 05.02.2013
            "VoucherTypeInvoice, " & 'Ny 220219
            "VoucherTypeGeneral, " &   'Ny 260619
            "SelviFenPassword, " & 'Ny 200719
            "VoucherTypeCreditNote, " & 'Ny 110720
            "ExternalUsers, " &
            "ReceiveArticles, " & 'Ny 29.06.2020
            "LicenceCode2, " & 'Ny 21.02.2021
            "LoginName, " & 'Ny 12.06.2021
            "OrderTemplateID, " & 'Ny 12.06.2021
            "DistributorLogo, " & 'Ny 11.11.2021
            "DistributorName, " & 'Ny 11.11.2021
            "DistributorWeb, " & 'Ny 11.11.2021
            "DistributorEmail, " & 'Ny 11.11.2021
            "DistributorPhone, " & 'Ny 11.11.2021
            "PostVat, " & 'Ny 05.01.2022
            "Name2, " & 'Ny 16.02.2022
            "CompanyEmail, " & 'Ny 16.02.2022
            "CompanyWeb, " & 'Ny 16.02.2022
            "SmtpUser, " & 'Ny 16.02.2022
            "SmtpPassword, " & 'Ny 16.02.2022
            "KodabasCustomerNo, " & 'Ny 29.10.2023
            "KodabasPassword, " & 'Ny 29.10.2023
            "KodabasPath, " & 'Ny 29.10.2023
            "ReminderFormat, " & 'Ny 11.02.2024
            "ReminderEmail, " & 'Ny 06.05.2024
            "MainCompanyConString, " & 'Ny 29.01.2024
            "AutomaticInvoiceFee, " & 'Ny 03.02.2024
            "InvoiceFeeThreshold, " & 'Ny 03.02.2024
            "GiftCardThreshold, " & 'Ny 29.01.2024
            "ResourcesInUse, " &
            "ReminderUsername, " & 'Ny 11.02.2024
            "OfficeSupplyUrl, " & 'Ny 11.02.2024
            "AlternativesInPlInfo, " & 'Ny 09.12.2024
            "SmtpPort, " & 'Ny 20.02.2025
            "BackupAfterSelvifen, " &
            "ArticlesFromCashPassword, " &
            "BackupFTPServer, " & 'Ny 09.04.2025
            "BackupFTPCatalog, " & 'Ny 09.04.2025
            "BackupFTPUser, " & 'Ny 09.04.2025
            "BackupFTPPsw, " & 'Ny 09.04.2025
            "BackupFTPPort, " & 'Ny 09.04.2025
            "RequireFullPayment, " & 'Ny 05.08.2025
            "PrePaymentArticleID, " & 'Ny 05.08.2025
            "PrePaymentText, " & 'Ny 05.08.2025
            "PrePayedText, " & 'Ny 09.09.2025
            "OrderClearPassword, " & 'Ny 09.09.2025
            "RefundNoteLimit, " & 'Ny 28.09.2025
            "ArticleLabelLayoutId, " & 'Ny 28.09.2025
            "InitInvoiceDate, " & 'Ny 10.10.2025
            "null, " & 'Ny 07.11.2025
            "null, " & 'Ny 07.11.2025
            "NewSaveGetButton, " & 'Ny 08.01.2026
            "ReducedVatName, " &  'Ny 24.02.2026
            "ITUOperator, " 'Ny 24.02.2026
        ' The statement continues the same column list; each piece ends in ", " so the names join
        ' correctly. PostDepartment here is ordinal 141, one past ITUOperator at 140.
        lCmd.CommandText &= "PostDepartment, " & 'Ny 03.04.2026
            "AccountingJournalPassword, " & 'Ny 03.04.2026
            "AccountingJournalUsername, " & 'Ny 03.04.2026
            "WeightLabelsInUse, " & 'Ny 15.04.2026
            "ShippingMethodId, " & 'Ny 24.04.2026
            "AccountingJournalAgreementNo, " & 'Ny 24.04.2026
            "MinNextArtNo, " & 'Ny 27.05.2026
            "CashMachineAccount, " &  'Ny 03.06.2026
            "BestsellerPath, " &
            "BestsellerServer, " &
            "BestSellerUsername, " &
            "BestSellerPassword, " &
            "BestSellerCatalog, " &
            "BestSellerPort, " &
            "SmallestDenomination, " &
            "NoOrderdocumentsCashOrder, " & 'Ny 07.09.2026
            "NextWebJournalNo, " & 'Ny 08.09.2026
            "SmtpSSL, " & 'Ny 17.10.2026
            "DashboardCode, " & 'Ny 19.10.2026
            "CompanyInfo, "
        ' Appends one more column and keeps the trailing separator, as every name but the last one
        ' needs.
        lCmd.CommandText &=
            "CentralizedGiftCardArticleID, " 'Ny 25.11.2026
        lCmd.CommandText &=
            "IncludeInvoiceCustomerDiscount, " 'Ny 28.11.2026
        ' The last name, AutoItuReconciliation, has no comma, but it does have a trailing space.
        ' That space keeps it from running into "from" in the next piece.
        lCmd.CommandText &=
            "InfoPageUrl, " & 'Ny 03.12.2026
            "LightVersion, " & 'Ny 12.12.2026
            "NoEplToCount, " & 'Ny 17.12.2026
            "InvoiceFeeFreeAccount, " & 'Ny 25.02.2027
            "DeliveredOrderTemplateId, " & 'Ny 28.02.2027
            "ALTALIOService, " & 'Ny 02.11.2027
            "Waiters, " & 'Ny 03.11.2027
            "SentToBookingAccount, " & 'Ny 23.11.2027
            "mCash_Account, " & 'Ny 25.01.2027
            "Gln, " & 'Ny 23.02.2028
            "ExtraAccount, " & 'Ny 13.12.2029
            "BankInterimAccount, " &    'Ny 21.02.2030
            "ProVersion, " & 'Ny 23.02.2030
            "LicenceCode3, " & 'Ny 03.05.2030
            "AutoItuReconciliation " 'Ny 16.03.2032
        ' The query has no filter or ordering. Only the first row returned is read below.
        lCmd.CommandText &= "from setup"
        Dim lReader As SqlDataReader
        lReader = lCmd.ExecuteReader
        ' With no row, the else branch calls Clear and skips every column read. The local settings
        ' further down still load either way.
        If lReader.HasRows = True Then
            lReader.Read()
            ' The reads do not follow ordinal order; SetupID at position 12 is taken first. Every
            ' IsNull read uses its second argument as the value when the column is NULL.
            mID = IsNull(lReader(12), 0)
            ' mName is read before DisplayWelcomeLine2, which falls back to it further down.
            mName = IsNull(lReader(0), String.Empty)
            mMailingAddress = IsNull(lReader(1), String.Empty)
            mMailingZip = IsNull(lReader(2), String.Empty)
            mMailingCity = IsNull(lReader(3), String.Empty)
            mVisitingAddress = IsNull(lReader(4), String.Empty)
            mVisitingZip = IsNull(lReader(5), String.Empty)
            mVisitingCity = IsNull(lReader(6), String.Empty)
            mTelephone = IsNull(lReader(7), String.Empty)
            ' Telefax and CompanyNo are assigned through their properties rather than backing
            ' fields, so whatever those setters do also runs during the refresh.
            Telefax = IsNull(lReader(8), String.Empty)
            CompanyNo = IsNull(lReader(9), String.Empty)
            ' When Logo is NULL, mLogo is not assigned and keeps whatever image it held before
            ' this call.
            If Not IsDBNull(lReader(10)) Then
                Dim lByte() As Byte = CType(lReader(10), Byte())
                ' Image.FromStream needs its stream to stay open for the image's lifetime, so the
                ' MemoryStream is not disposed here. The True argument makes it validate the image
                ' data as it loads.
                mLogo = Image.FromStream(New MemoryStream(lByte), True)
            End If
            ' GetBoolean has no null handling, unlike the IsNull reads. A NULL in
            ' ApproveSelvifens throws and stops the whole refresh.
            ApproveSelvifens = lReader.GetBoolean(11)
            ' Numeric fields default to 0 on NULL unless another default is written out.
            mVersion = IsNull(lReader(13), 0)
            mCashCustomer = IsNull(lReader(14), 0)
            mCashAccount = IsNull(lReader(15), 0)
            mCashWithdrawalAccount = IsNull(lReader(16), 0)
            ' Some display flags default to True on NULL, so the feature stays shown: here,
            ' ShowCashOrdersOfTodayButton, ShowGiftAmount, ShowReturnAmount, WebImages and
            ' PostVat.
            mShowEmployeeOnDailyStatistics = IsNull(lReader(17), True)
            mRoundingAccount = IsNull(lReader(18), 0)
            mReturnAccount = IsNull(lReader(19), 0)
            mAutoCompleteSale = IsNull(lReader(21), False)
            mBankAccount = IsNull(lReader(22), String.Empty)
            mGiftAccount = IsNull(lReader(25), 0)
            mMaintenancePassword = IsNull(lReader(26), String.Empty)
            mAskReference = IsNull(lReader(27), False)
            ShowAllParkedOrders = IsNull(lReader(28), False)
            mPickingListWhenParked = IsNull(lReader(29), False)
            mBackupPath = IsNull(lReader(32), String.Empty)
            mWebFtpServer = IsNull(lReader(33), String.Empty)
            mWebFtpUser = IsNull(lReader(34), String.Empty)
            mWebFtpPassword = IsNull(lReader(35), String.Empty)
            mShowReducedVatButton = IsNull(lReader(37), False)
            mShowCashOrdersOfTodayButton = IsNull(lReader(38), True)
            mSelviFenDifferenceAccount = IsNull(lReader(39), 0)
            mStandardAccountingBankAccount = IsNull(lReader(40), 0)
            mShowGiftAmount = IsNull(lReader(41), True)
            mShowReturnAmount = IsNull(lReader(42), True)
            mShowAlternativePrice = IsNull(lReader(43), False)
            ' A NULL name falls back to a fixed display text instead of an empty string.
            AlternativePriceName = IsNull(lReader(44), "Kampanje")
            mAccountingJournalType = IsNull(lReader(45), 0)
            mAccountantEmail = IsNull(lReader(46), String.Empty)
            mDefaultAccountingJournalPath = IsNull(lReader(47), String.Empty)
            mDefaultEmail = IsNull(lReader(48), String.Empty)
            mShowAlternativesButton = IsNull(lReader(50), False)
            mCountedCashVerifyLimit = IsNull(lReader(51), 0)
            mLicenceNo = IsNull(lReader(52), String.Empty)
            mUsers = IsNull(lReader(53), 0)
            ' This fallback date can be overwritten at the end of Refresh when a main company
            ' connection string is set.
            mExpireDate = IsNull(lReader(54), New Date(1979, 1, 4))
            mLicenceCode = IsNull(lReader(55), String.Empty)
            ' A NULL label type falls back to the JewleryLabel enum member.
            StandardLabelType = IsNull(lReader(56), ArticleLabelType.JewleryLabel)
            mStandardDepartmentID = IsNull(lReader(58), 0)
            mAdminPassword = IsNull(lReader(59), String.Empty)
            mHiddenSelviFen = IsNull(lReader(60), False)
            mVerifyUpdateDepProAcObj = IsNull(lReader(61), False)
            mDoNotMergeOrderLines = IsNull(lReader(62), False)
            SizeName = IsNull(lReader(63), "Størrelse")
            ColorName = IsNull(lReader(64), "Farge")
            ' When the columns are NULL, the article number range defaults to 100000 through
            ' 199999; the lower bound is read from column 147.
            mMaxNextArtNo = IsNull(lReader(65), 199999)
            ' Counters for the next journal, specification and invoice numbers start at 1 when
            ' NULL.
            mNextCashJournalNo = IsNull(lReader(66), 1)
            mNextCashSpecificationNo = IsNull(lReader(67), 1)
            mNextInvoiceJournalNo = IsNull(lReader(68), 1)
            mNextInvoiceNo = IsNull(lReader(69), 1)
            mReminderPassword = IsNull(lReader(70), String.Empty)
            mRowversion = lReader(72)
            mAskRecalc = IsNull(lReader(73), False)
            mWebSyncLayout = IsNull(lReader(74), WebSyncLayout.PTech)
            mWebImages = IsNull(lReader(75), True) 'Ny 200508
            'Ny 010509
            mField1OrderForm = IsNull(lReader(76), String.Empty)
            mDisplayWelcomeLine1 = IsNull(lReader(77), "Velkommen til")
            ' A NULL second welcome line shows the company name read from column 0. For example,
            ' with Name "Shop A" and this column NULL, the line reads "Shop A".
            mDisplayWelcomeLine2 = IsNull(lReader(78), mName)
            mBackupEmail = IsNull(lReader(79), String.Empty)
            mGiftCardArticleID = IsNull(lReader(80), 0) '251009
            mInvoiceFeeAmount = IsNull(lReader(81), 0) '231011
            mInvoiceFeeAccount = IsNull(lReader(82), 0) '231011
            mInvoiceFeeVatID = IsNull(lReader(83), 0) '231011
            mIBAN = IsNull(lReader(84), "")
            mBIC = IsNull(lReader(85), "")
            mVoucherTypeInvoice = IsNull(lReader(87), String.Empty)
            mVoucherTypeGeneral = IsNull(lReader(88), String.Empty)
            mSelviFenPassword = IsNull(lReader(89), String.Empty)
            ' The credit note voucher type defaults to the invoice voucher type read two lines
            ' above. That read must stay before this one.
            mVoucherTypeCreditNote = IsNull(lReader(90), mVoucherTypeInvoice)
            mExternalUsers = IsNull(lReader(91), 0)
            mReceiveArticles = IsNull(lReader(92), False)
            mLicenceCode2 = IsNull(lReader(93), String.Empty)
            ' The raw LoginName string is not stored directly; SplitStringToLoginNameAndColors
            ' gets it, with an empty string when NULL.
            SplitStringToLoginNameAndColors(IsNull(lReader(94), String.Empty)) 'Ny 12.06.2021
            mStdOrderTemplateID = IsNull(lReader(95), 0) 'Ny da testversjon brukes 110721
            If Not lReader.IsDBNull(96) Then
                ' The distributor logo is kept as the raw column value, not turned into an Image.
                ' Unlike mLogo, it is reset to Nothing when the column is NULL.
                mDistributorLogo = lReader.GetValue(96)
            Else
                mDistributorLogo = Nothing
            End If
            mDistributorName = IsNull(lReader(97), String.Empty)
            mDistributorWeb = IsNull(lReader(98), String.Empty)
            mDistributorEmail = IsNull(lReader(99), String.Empty)
            mDistributorPhone = IsNull(lReader(100), String.Empty)
            mPostVat = IsNull(lReader(101), True) 'Ny 050122 Norske verserksjon sjekker moms
            mName2 = IsNull(lReader(102), String.Empty)
            mCompanyEmail = IsNull(lReader(103), String.Empty)
            mCompanyWeb = IsNull(lReader(104), String.Empty)
            'Ny Kodabas 291023
            mKadabasCustomerNo = IsNull(lReader(107), String.Empty)
            mKodabasPassword = IsNull(lReader(108), String.Empty)
            mKodabasPath = IsNull(lReader(109), String.Empty)
            'Ny Purrevarsel 060524
            mReminderFormat = IsNull(lReader(110), ElectronicReminders.ReminderFormat.None)
            mReminderEmail = IsNull(lReader(111), String.Empty)
            mMainCompanyConString = IsNull(lReader(112), String.Empty)
            mAutomaticInvoiceFee = IsNull(lReader(113), False)
            ' A NULL invoice fee threshold defaults to 999999.
            mInvoiceFeeThreshold = IsNull(lReader(114), 999999)
            mGiftCardThreshold = IsNull(lReader(115), 0)
            mResourcesInUse = IsNull(lReader(116), False)
            mReminderUsername = IsNull(lReader(117), String.Empty)
            mOfficeSupplyUrl = IsNull(lReader(118), String.Empty)
            mAlternativesInPlInfo = IsNull(lReader(119), False)
            mBackupAfterSelvifen = IsNull(lReader(121), False)
            mArticlesFromCashPassword = IsNull(lReader(122), String.Empty)
            mBackupFTPServer = IsNull(lReader(123), String.Empty)
            mBackupFTPCatalog = IsNull(lReader(124), String.Empty)
            mBackupFTPUser = IsNull(lReader(125), String.Empty)
            mBackupFTPPsw = IsNull(lReader(126), String.Empty)
            ' FTP ports default to 21, the standard FTP control port, here and for BestSellerPort.
            mBackupFTPPort = IsNull(lReader(127), 21)
            mRequireFullPayment = IsNull(lReader(128), False)
            mPrePaymentArticleID = IsNull(lReader(129), 0)
            mPrePaymentText = IsNull(lReader(130), "Forh.bet. av ordre")
            mPrePayedText = IsNull(lReader(131), "For.bet. på ordre")
            mOrderClearPassword = IsNull(lReader(132), String.Empty)
            mRefundNoteLimit = IsNull(lReader(133), 0)
            mArticleLabelLayoutId = IsNull(lReader(134), 0)
            ' InitInvoiceDate defaults to True when the column is NULL.
            InitInvoiceDate = IsNull(lReader(135), True)
            mNewSaveGetButton = IsNull(lReader(138), False)
            ReducedVatName = IsNull(lReader(139), "Alternativ MVA")
            mITUOperator = IsNull(lReader(140), 0)
            mPostDepartment = IsNull(lReader(141), False)
            mAccountingJournalPassword = IsNull(lReader(142), String.Empty)
            mAccountingJournalUsername = IsNull(lReader(143), String.Empty)
            mShippingMethodId = IsNull(lReader(145), 0)
            mAccountingJournalAgreementNo = IsNull(lReader(146), String.Empty)
            mMinNextArtNo = IsNull(lReader(147), 100000)
            ' A NULL cash machine account falls back to mCashAccount, read from column 15 above.
            mCashMachineAccount = IsNull(lReader(148), mCashAccount)
            BestsellerPath = IsNull(lReader(149), String.Empty)
            BestsellerServer = IsNull(lReader(150), String.Empty)
            BestSellerUsername = IsNull(lReader(151), String.Empty)
            BestSellerPassword = IsNull(lReader(152), String.Empty)
            BestSellerCatalog = IsNull(lReader(153), String.Empty)
            BestSellerPort = IsNull(lReader(154), 21)
            NoOrderdocumentsCashOrder = IsNull(lReader(156), False)
            mNextWebJournalNo = IsNull(lReader(157), 1)
            DashboardCode = IsNull(lReader(159), String.Empty)
            CompanyInfo = IsNull(lReader(160), String.Empty)
            CentralizedGiftCardId = IsNull(lReader(161), 0)
            IncludeInvoiceCustomerDiscount = IsNull(lReader(162), False)
            InfoPageUrl = IsNull(lReader(163), String.Empty)
            LightVersion = IsNull(lReader(164), False)
            NoEplToCount = IsNull(lReader(165), False)
            ' A NULL fee-free account is derived from the invoice fee account read from column 82.
            ' For example, fee account 3010 gives 3011.
            InvoiceFeeFreeAccount = IsNull(lReader(166), mInvoiceFeeAccount + 1)
            ' The fallback is the property's own current value, so a NULL column leaves
            ' DeliveredOrderTemplateId unchanged.
            DeliveredOrderTemplateId = IsNull(lReader(167), DeliveredOrderTemplateId)
            ' The default comes from ExternalUsers: a value of 2 gives True on NULL, and 0 gives
            ' False.
            mALTALIOService = IsNull(lReader(168), ExternalUsers > 0)
            mWaiters = IsNull(lReader(169), 0)
            SentToBookingAccount = IsNull(lReader(170), 0) '23.11.2027
            mCash_Account = IsNull(lReader(171), 0)
            GLN = IsNull(lReader(172), String.Empty)

            ' SqlDataReader.GetInt32 does no conversion, so these two columns must be SQL int. The
            ' IsDBNull check maps NULL to account 0.
            If Not lReader.IsDBNull(173) Then
                ExtraAccount = lReader.GetInt32(173)
            Else
                ExtraAccount = 0
            End If
            If Not lReader.IsDBNull(174) Then
                BankInterimAccount = lReader.GetInt32(174)
            Else
                BankInterimAccount = 0
            End If
            ' These three typed getters read their columns directly. Each one needs the column's
            ' SQL type to match the getter exactly.
            mProVersion = lReader.GetBoolean(175)
            mLicenceCode3 = lReader.GetString(176)
            AutoItuReconciliation = lReader.GetBoolean(177)


        Else
            ' No setup row exists, so Clear resets the object in place of the column reads.
            Clear()
        End If
        ' The reader and connection are closed before the local settings are read. No database
        ' resource stays open while settings load or while the main company query runs.
        lReader.Close()
        lCon.Close()
        'Finne og laste Local variabler her
        Try
            InactivityTimer = My.Settings.InactivityTimer
            UseInternalEmail = My.Settings.UseInternalEmail
            ITUPopup = My.Settings.ITUPopup
            ItuAskExtra = My.Settings.ItuAskExtra
            SelfServiceOrderForm = My.Settings.SelfServiceOrderForm
            WebRegisterUrl = My.Settings.WebRegisterUrl
            WebRegisterVersion = My.Settings.WebregisterVersion
            ' The Logo setting holds Base64 text of the image bytes. An empty setting clears the
            ' local logo.
            If String.IsNullOrEmpty(My.Settings.Logo) = True Then
                mLocalLogo = Nothing
            Else
                mLocalLogo = Image.FromStream(New MemoryStream(Convert.FromBase64String(My.Settings.Logo)), True)
            End If
            mCurrencyInUse = My.Settings.CurrencyInUse
            mCanEditOrderInfo = My.Settings.CanEditOrderInfo
            mFavouritesGroup = My.Settings.FavouritesGroup
            mOrderTemplateID = My.Settings.OrderTemplateID
            ExtraPrinter1 = My.Settings.ExstraPrinter1
            ExtraPrinter2 = My.Settings.ExstraPrinter2
            ExtraPrinter3 = My.Settings.ExstraPrinter3
            ExtraPrinter4 = My.Settings.ExtraPrinter4
            ExtraPrinter5 = My.Settings.ExtraPrinter5
            ExtraPrinter6 = My.Settings.ExtraPrinter6
            mLanguage = My.Settings.Language
            Printer = My.Settings.Printer
            mCashPrinter = My.Settings.CashPrinter
            LabelPrinter = My.Settings.LabelPrinter
            mUserCashCustomer = My.Settings.UserCashCustomer
            mInvoicePrinter = My.Settings.InvoicePrinter
            mPickingListPrinter = My.Settings.PickingListPrinter
            mITUInUse = My.Settings.ITUInUse
            mITUPort = My.Settings.ITUPort
            mITUBaudRate = My.Settings.ITUBaudRate
            mDisplayInUse = My.Settings.DisplayInUse
            mDisplayPort = My.Settings.DisplayPort
            mDisplayBaudRate = My.Settings.DisplayBaudRate
            DisplayWidth = My.Settings.DisplayWidth
            mDisplayInitHexString = My.Settings.DisplayInitHexString
            mDisplayHomeHexString = My.Settings.DisplayHomeHexString
            mShowExVat = My.Settings.ShowExVat
            mShowA4Button = My.Settings.ShowA4Button
            mDepartmentID = My.Settings.DepartmentID
            mAutoOpenForm = My.Settings.AutoOpenForm
            mOrderImportFileName = My.Settings.OrderImportFileName
            mWeightBaudRate = My.Settings.WeightBaudRate
            mWeightBits = My.Settings.WeightBits
            mWeightHandShake = My.Settings.WeightHandShake
            mDisplayHandshake = My.Settings.DisplayHandshake
            mWeightInUse = My.Settings.WeightInUse
            mWeightMinValue = My.Settings.WeightMinValue
            mWeightParity = My.Settings.WeightParity
            mWeightPort = My.Settings.WeightPort
            mWeightStopBits = My.Settings.WeightStopBits
            mWeightStartPos = My.Settings.WeightStartPos
            mWeightLength = My.Settings.WeightLength
            mWeightDecimalSeparator = My.Settings.WeightDecimalSeparator
            mWeightFactor = My.Settings.WeightFactor
            mWeightCommand = My.Settings.WeightCommand
            mRememberCashEmployee = My.Settings.RememberCashEmployee
            mLocationID = My.Settings.LocationID
            mEmployeeID = My.Settings.EmployeeID
            mOrderTotalLayout = My.Settings.OrderTotalLayout
            mDataGridViewEnterKeyCashOrder = My.Settings.DataGridViewEnterKeyCashOrder
            mAccountingJournalPath = My.Settings.AccountingJournalPath


            ' The dictionary of VAT rates to accounts is emptied and rebuilt on every refresh, so
            ' entries removed from settings do not linger.
            mBookingVatAccounts.Clear()
            ' A missing collection is replaced with an empty one, so the loop below has something
            ' to iterate.
            If My.Settings.BookingVatAccounts Is Nothing Then
                My.Settings.BookingVatAccounts = New Specialized.StringCollection
            End If
            For Each mAccountString As String In My.Settings.BookingVatAccounts
                ' Each entry is "rate,account". For example, "25,2700" adds key 25 with account
                ' 2700. CDec follows the current culture, so a decimal rate must use that
                ' culture's separator.
                Dim mAccount() As String = mAccountString.Split(","c)
                mBookingVatAccounts.Add(CDec(mAccount(0)), CInt(mAccount(1)))
            Next

            mBookingSystem = My.Settings.BookingSystem
            mBookingEndOfDay = My.Settings.BookingEndOfDay
            mBookingTerminal = My.Settings.BookingTerminal
            mBookingPath = My.Settings.BookingPath
            mBookingDescription = My.Settings.BookingDescription
            mBookingCustomerNo = My.Settings.BookingCustomerNo
            BookingEodSplitBank = My.Settings.BookingEodSplitBank
            mArticleExportFileName = My.Settings.ArticleExportFileName
            mHideFavourites = My.Settings.HideFavourites
            mShowPickingListComment = My.Settings.ShowPickingListComment
            mLabelsWithNetPrice = My.Settings.LabelsWithNetPrice
            mDoNotShowEmployeeButtons = My.Settings.DoNotShowEmployeeButtons
            mDefaultAlternativeTax = My.Settings.DefaultAlternativeTax
            mHideSelviFenPrintButton = My.Settings.HideSelviFenPrintButton
            mAskOrderCount = My.Settings.AskOrderCount
            mAskOrderCountOnPark = My.Settings.AskOrderCountOnPark
            ' Both SMS passwords are kept encrypted in settings and decrypted here with
            ' Encrypting.Decrypt.
            mSMSPassword = Encrypting.Decrypt(My.Settings.SMSPassword, "SMS_PASSWORD_KEY")
            mSMSPasswordSelviFenReport = Encrypting.Decrypt(My.Settings.SMSPasswordSelviFenReport, "SMS_REPORT_PASSWORD_KEY")
            mSMSNumbersSelviFenReport = My.Settings.SMSNumbersSelviFenReport
            mCashMachineType = My.Settings.CashMachineType
            mCashMachineConString = My.Settings.CashMachineConnectString
            CustomerScreenImageCatalog = My.Settings.CustomerScreenImageCatalog
            CustomerScreenInterval = My.Settings.CustomerScreenInterval
            CustomerScreenNo = My.Settings.CustomerScreenNo
            WeightReadTimeout = My.Settings.WeightReadTimeout
            WeightReadRetries = My.Settings.WeightReadRetries
            ' This inner Try keeps a bad terminator value from aborting the rest of the settings
            ' block.
            Try
                ' When no hex form is stored, the older plain-character setting is converted. Each
                ' character's code becomes two lowercase hex digits, so carriage return plus line
                ' feed (13, 10) becomes "0d0a".
                If String.IsNullOrEmpty(My.Settings.WeightReceiveTerminatorHEX) = True Then
                    'Oppdaterer WeightReceiveTerminatorHEX
                    Dim mWeightReceiveTerminatorHEX As String = String.Empty
                    For t As Integer = 0 To My.Settings.WeightReceiveTerminator.Length - 1
                        ' PadLeft keeps single-digit codes at two characters. Convert.ToString(13,
                        ' 16) gives "d", which becomes "0d".
                        mWeightReceiveTerminatorHEX &= Convert.ToString(Asc(My.Settings.WeightReceiveTerminator.Chars(t)), 16).PadLeft(2, "0"c)
                    Next
                    WeightReceiveTerminator = mWeightReceiveTerminatorHEX
                Else
                    WeightReceiveTerminator = My.Settings.WeightReceiveTerminatorHEX
                End If

            Catch ex As Exception
            End Try
            'WeightSendSuffix Hex codes. Kept for compability with older versions
            Try
                ' The conversion matches the receive terminator above: a single character with
                ' code 3 becomes "03". The inner Try again keeps a failure here from stopping the
                ' remaining assignments.
                If String.IsNullOrEmpty(My.Settings.WeightSendSuffixHEX) = True Then
                    'Oppdaterer WeightSendSuffixHEX
                    Dim mWeightSendSuffixHEX As String = String.Empty
                    For t As Integer = 0 To My.Settings.WeightSendSuffix.Length - 1
                        mWeightSendSuffixHEX &= Convert.ToString(Asc(My.Settings.WeightSendSuffix.Chars(t)), 16).PadLeft(2, "0"c)
                    Next
                    WeightSendSuffix = mWeightSendSuffixHEX
                Else
                    WeightSendSuffix = My.Settings.WeightSendSuffixHEX
                End If
            Catch ex As Exception
            End Try
            ItuDriver = My.Settings.ItuDriver
            ItuProtocol = My.Settings.ItuProtocol
            ItuPassword = My.Settings.ItuPassword
            ExchangePassword = My.Settings.ExchangePassword
            ExchangeUser = My.Settings.ExchangeUser
            ExchangeWSUrl = My.Settings.ExchangeServer
        Catch ex As Exception
            'Muligens ny software version
        End Try
        ' Called only after both the database row and the local settings are loaded, so it sees
        ' the complete state.
        UpdateSharedProperties()
        ' The department, standard department and label layout objects get their IDs only if they
        ' already exist. None are created here.
        If mDepartment IsNot Nothing Then
            mDepartment.ID = mDepartmentID
        End If
        If mStandardDepartment IsNot Nothing Then
            mStandardDepartment.ID = mStandardDepartmentID
        End If
        If mArticleLabelLayout IsNot Nothing Then
            mArticleLabelLayout.ID = mArticleLabelLayoutId
        End If
        'Lesing av Expiredate på hovedenhet for avdelingsenehter
        If Not String.IsNullOrEmpty(mMainCompanyConString) Then
            Try
                ' Using disposes the connection even when the query throws, since the catch below
                ' handles the exception.
                Using lMainCon As New SqlConnection(mMainCompanyConString)
                    ' The SQL isnull gives a fixed fallback date when the main row's ExpireDate is
                    ' NULL. ExecuteScalar returns the first column of the first row.
                    Dim lMainCmd As New SqlCommand("Select isnull(ExpireDate, '04/01/1979') from Setup", lMainCon)
                    lMainCon.Open()
                    mExpireDate = CDate(lMainCmd.ExecuteScalar)
                    lMainCon.Close()
                End Using
            Catch ex As Exception
                ' Any failure, such as an unreachable server or a bad connection string, sets a
                ' fixed early expire date instead of keeping the local value.
                mExpireDate = New Date(1979, 4, 1)
            End Try
        End If
        ' An empty property name in PropertyChangedEventArgs means all properties changed, so
        ' bindings re-read every value from this refresh.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(String.Empty))
    End Sub
#End Region

End Class
