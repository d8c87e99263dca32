' Reloads every shop setting on this Setup object in a fixed sequence. It reads the single row of
' the setup table through one SqlDataReader, then per-user values from My.Settings, then updates
' shared state and dependent objects. Last, it reads the licence expiry from a main company
' database when a connection string for it was loaded. Database columns are read by ordinal, so
' the select list and the index in each assignment must stay in step. Several defaults reuse
' fields filled earlier in the same pass, so the order of assignments matters.
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Text
Imports GlobalCashMachine
Imports PELLANOR.Database
Imports PELLANOR.IO
Imports PELLANOR.Security
Imports TPHEZPosSDK.SDK.Enums
Imports TPHEZPosSDK.SDK.Models

Partial Public Class Setup
  Implements INotifyPropertyChanged

  Public Sub Refresh()

#Region " Setup: All Object "
    ' The connection is opened here and closed explicitly after the reader at the end of the
    ' region, not by a Using block.
    Dim CN As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
    CN.Open()
    Dim CMD As SqlClient.SqlCommand

    CMD = CN.CreateCommand
    ' Each selected column is read back by its position, so the literal null entries hold places
    ' and keep the later ordinals fixed. Adding or removing a name in this list shifts every index
    ' used below it.
    CMD.CommandText = "select Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, Telephone, Telefax, CompanyNo, Logo, ApproveSelvifens, SetupID, Version, CashCustomer, CashAccount, CashWithDrawalAccount, ShowEmployeeOnDailyStatistics, RoundingAccount, ReturnAccount, null, AutoCompleteSale, BankAccount, null, null, GiftAccount, " &
                      "MaintenancePassword, AskReference, ShowAllParkedOrders, PickingListWhenParked, null, null, BackupPath, WebFtpServer, WebFtpUser, WebFtpPassword, null, ShowReducedVatButton, ShowCashOrdersOfTodayButton, SelviFenDifferenceAccount, StandardAccountingBankAccount, ShowGiftAmount, ShowReturnAmount, ShowAlternativePrice, AlternativePriceName, " &
                      "AccountingJournalType, AccountantEmail, AccountingJournalPath, Email, SMTPServer, ShowAlternativesButton, CountedCashVerifyLimit, LicenceNo, Users, ExpireDate, LicenceCode, StandardLabelType, ShowLabelButton, StandardDepartment, AdminPassword, HiddenSelviFen, VerifyUpdateDepProAcObj , DoNotMergeOrderLines, SizeName, ColorName, MaxNextArtNo, NextCashJournalNo, NextCashSpecificationNo, NextInvoiceJournalNo, NextInvoiceNo, ReminderPassword, null, RowVersion, AskRecalc, WebSyncLayout, WebImages, Field1OrderForm, DisplayWelcomeLine1, DisplayWelcomeLine2, " &
                      "BackupEmail, GiftCardArticleID, InvoiceFeeAmount, InvoiceFeeAccount, InvoiceFeeVatID, IBAN, BIC, null, VoucherTypeInvoice, VoucherTypeGeneral, SelviFenPassword, VoucherTypeCreditNote, ExternalUsers, ReceiveArticles, LicenceCode2, LoginName, OrderTemplateID, DistributorLogo, DistributorName, DistributorWeb, DistributorEmail, DistributorPhone, PostVat, Name2, CompanyEmail, CompanyWeb, SmtpUser, SmtpPassword, KodabasCustomerNo, KodabasPassword, KodabasPath, ReminderFormat, ReminderEmail, MainCompanyConString, AutomaticInvoiceFee, InvoiceFeeThreshold, GiftCardThreshold, ResourcesInUse, ReminderUsername, OfficeSupplyUrl, AlternativesInPlInfo, SmtpPort, BackupAfterSelvifen, ArticlesFromCashPassword, BackupFTPServer, BackupFTPCatalog, BackupFTPUser, BackupFTPPsw, BackupFTPPort, RequireFullPayment, PrePaymentArticleID, PrePaymentText, PrePayedText, OrderClearPassword, RefundNoteLimit, ArticleLabelLayoutId, InitInvoiceDate, null, null, NewSaveGetButton, ReducedVatName, ITUOperator, PostDepartment, AccountingJournalPassword, AccountingJournalUsername, WeightLabelsInUse, ShippingMethodId, AccountingJournalAgreementNo, MinNextArtNo, CashMachineAccount, BestsellerPath, BestsellerServer, BestSellerUsername, BestSellerPassword, BestSellerCatalog, BestSellerPort, SmallestDenomination, NoOrderdocumentsCashOrder, NextWebJournalNo, SmtpSSL, DashboardCode, CompanyInfo, CentralizedGiftCardArticleID, IncludeInvoiceCustomerDiscount, InfoPageUrl, LightVersion, NoEplToCount, InvoiceFeeFreeAccount, " &
                      "DeliveredOrderTemplateId, ALTALIOService, Waiters, SentToBookingAccount, mCash_Account, Gln, ExtraAccount, BankInterimAccount, ProVersion, LicenceCode3, AutoItuReconciliation, SurchargeArticleID " &
                      "from setup"

    Dim oReader As SqlClient.SqlDataReader
    oReader = CMD.ExecuteReader
    ' Only the first row is read, since the setup table is expected to hold one. With no rows at
    ' all, Clear resets the object instead.
    If oReader.HasRows Then
      oReader.Read()
      mID = IsNull(oReader(12), 0)
      mName = IsNull(oReader(0), String.Empty)
      mMailingAddress = IsNull(oReader(1), String.Empty)
      mMailingZip = IsNull(oReader(2), String.Empty)
      mMailingCity = IsNull(oReader(3), String.Empty)
      mVisitingAddress = IsNull(oReader(4), String.Empty)
      mVisitingZip = IsNull(oReader(5), String.Empty)
      mVisitingCity = IsNull(oReader(6), String.Empty)
      mTelephone = IsNull(oReader(7), String.Empty)
      Telefax = IsNull(oReader(8), String.Empty)
      CompanyNo = IsNull(oReader(9), String.Empty)
      ' The MemoryStream is not disposed because an Image built by FromStream needs its stream
      ' open for the image's lifetime. The True argument makes GDI+ validate the image data.
      If Not IsDBNull(oReader(10)) Then
        Dim b As Byte() = DirectCast(oReader(10), Byte())
        Me.mLogo = Image.FromStream(New MemoryStream(b), True)
      End If
      ' GetBoolean has no null fallback, so this column must hold a value or the read throws.
      ApproveSelvifens = oReader.GetBoolean(11)
      mVersion = IsNull(oReader(13), 0)
      mCashCustomer = IsNull(oReader(14), 0)
      mCashAccount = IsNull(oReader(15), 0)
      mCashWithdrawalAccount = IsNull(oReader(16), 0)
      ' The second argument of each IsNull call is the value used when the column is null. A few
      ' flags, such as this one, default to True rather than False.
      mShowEmployeeOnDailyStatistics = IsNull(oReader(17), True)
      mRoundingAccount = IsNull(oReader(18), 0)
      mReturnAccount = IsNull(oReader(19), 0)
      mAutoCompleteSale = IsNull(oReader(21), False)
      mBankAccount = IsNull(oReader(22), String.Empty)
      mGiftAccount = IsNull(oReader(25), 0)
      mMaintenancePassword = IsNull(oReader(26), String.Empty)
      mAskReference = IsNull(oReader(27), False)
      Me.ShowAllParkedOrders = IsNull(oReader(28), False)
      mPickingListWhenParked = IsNull(oReader(29), False)
      mBackupPath = IsNull(oReader(32), String.Empty)
      mWebFtpServer = IsNull(oReader(33), String.Empty)
      mWebFtpUser = IsNull(oReader(34), String.Empty)
      mWebFtpPassword = IsNull(oReader(35), String.Empty)
      mShowReducedVatButton = IsNull(oReader(37), False)
      mShowCashOrdersOfTodayButton = IsNull(oReader(38), True)
      mSelviFenDifferenceAccount = IsNull(oReader(39), 0)
      mStandardAccountingBankAccount = IsNull(oReader(40), 0)
      mShowGiftAmount = IsNull(oReader(41), True)
      mShowReturnAmount = IsNull(oReader(42), True)
      Me.mShowAlternativePrice = IsNull(oReader(43), False)
      Me.AlternativePriceName = IsNull(oReader(44), "Kampanje")
      ' The stored integer is cast straight to the enum. A null gives member 0, and an unknown
      ' number becomes an undefined enum value without error.
      mAccountingJournalType = CType(IsNull(oReader(45), 0), AccountingJournalTypeEnum)
      Me.mAccountantEmail = IsNull(oReader(46), String.Empty)
      Me.mDefaultAccountingJournalPath = IsNull(oReader(47), String.Empty)
      Me.mDefaultEmail = IsNull(oReader(48), String.Empty)
      Me.mShowAlternativesButton = IsNull(oReader(50), False)
      mCountedCashVerifyLimit = IsNull(oReader(51), 0)
      mLicenceNo = IsNull(oReader(52), String.Empty)
      mUsers = IsNull(oReader(53), 0)
      ' This fixed fallback is replaced later by the main company database's expiry date whenever
      ' a main connection string is set.
      mExpireDate = IsNull(oReader(54), New Date(1979, 1, 4))
      mLicenceCode = IsNull(oReader(55), String.Empty)
      StandardLabelType = CType(IsNull(oReader(56), ArticleLabelType.JewleryLabel), ArticleLabelType)
      mStandardDepartmentID = IsNull(oReader(58), 0)
      mAdminPassword = IsNull(oReader(59), String.Empty)
      mHiddenSelviFen = IsNull(oReader(60), False)
      mVerifyUpdateDepProAcObj = IsNull(oReader(61), False)
      mDoNotMergeOrderLines = IsNull(oReader(62), False)
      SizeName = IsNull(oReader(63), "Størrelse")
      ColorName = IsNull(oReader(64), "Farge")
      ' With nulls, the article number range defaults to 100000 up to 199999, together with the
      ' minimum read at ordinal 147.
      mMaxNextArtNo = IsNull(oReader(65), 199999)
      ' Document counters start at 1 when they have never been set.
      mNextCashJournalNo = IsNull(oReader(66), 1)
      mNextCashSpecificationNo = IsNull(oReader(67), 1)
      mNextInvoiceJournalNo = IsNull(oReader(68), 1)
      mNextInvoiceNo = IsNull(oReader(69), 1)
      mReminderPassword = IsNull(oReader(70), String.Empty)
      ' RowVersion is kept as the raw reader value, with no null fallback.
      mRowVersion = oReader(72)
      mAskRecalc = IsNull(oReader(73), False)
      mWebSyncLayout = CType(IsNull(oReader(74), WebSyncLayout.PTech), WebSyncLayout)
      mWebImages = IsNull(oReader(75), True)
      mField1OrderForm = IsNull(oReader(76), String.Empty)
      Me.mDisplayWelcomeLine1 = IsNull(oReader(77), "Velkommen til")
      ' This depends on mName being loaded above, so a null second welcome line shows the company
      ' name instead.
      Me.mDisplayWelcomeLine2 = IsNull(oReader(78), Me.mName)
      mBackupEmail = IsNull(oReader(79), String.Empty)
      mGiftCardArticleID = IsNull(oReader(80), 0)
      mInvoiceFeeAmount = IsNull(oReader(81), 0)
      mInvoiceFeeAccount = IsNull(oReader(82), 0)
      mInvoiceFeeVatID = IsNull(oReader(83), 0)
      mIBAN = IsNull(oReader(84), "")
      mBIC = IsNull(oReader(85), "")
      Me.mVoucherTypeInvoice = IsNull(oReader(87), String.Empty)
      mVoucherTypeGeneral = IsNull(oReader(88), String.Empty)
      Me.mSelviFenPassword = IsNull(oReader(89), String.Empty)
      ' This falls back to the invoice voucher type read at ordinal 87, so it must stay after that
      ' assignment.
      mVoucherTypeCreditNote = IsNull(oReader(90), mVoucherTypeInvoice)
      Me.mExternalUsers = IsNull(oReader(91), 0)
      Me.mReceiveArticles = IsNull(oReader(92), False)
      Me.mLicenceCode2 = IsNull(oReader(93), String.Empty)
      SplitStringToLoginNameAndColors(IsNull(oReader(94), String.Empty))
      mStdOrderTemplateID = IsNull(oReader(95), 0)
      'From Distributor DB
      If Not oReader.IsDBNull(96) Then mDistributorLogo = DirectCast(oReader.GetValue(96), Byte()) Else mDistributorLogo = Nothing
      mDistributorName = IsNull(oReader(97), String.Empty)
      mDistributorWeb = IsNull(oReader(98), String.Empty)
      mDistributorEmail = IsNull(oReader(99), String.Empty)
      mDistributorPhone = IsNull(oReader(100), String.Empty)
      mPostVat = IsNull(oReader(101), True)
      mName2 = IsNull(oReader(102), String.Empty)
      mCompanyEmail = IsNull(oReader(103), String.Empty)
      mCompanyWeb = IsNull(oReader(104), String.Empty)
      mKadabasCustomerNo = IsNull(oReader(107), String.Empty)
      mKodabasPassword = IsNull(oReader(108), String.Empty)
      mKodabasPath = IsNull(oReader(109), String.Empty)
      mReminderFormat = CType(IsNull(oReader(110), ElectronicReminders.ReminderFormat.None), ElectronicReminders.ReminderFormat)
      mReminderEmail = IsNull(oReader(111), String.Empty)
      mMainCompanyConString = IsNull(oReader(112), String.Empty)
      mAutomaticInvoiceFee = IsNull(oReader(113), False)
      mInvoiceFeeThreshold = IsNull(oReader(114), 999999)
      mGiftCardThreshold = IsNull(oReader(115), 0)
      mResourcesInUse = IsNull(oReader(116), False)
      mReminderUsername = IsNull(oReader(117), String.Empty)
      mOfficeSupplyUrl = IsNull(oReader(118), String.Empty)
      mAlternativesInPlInfo = IsNull(oReader(119), False)
      mBackupAfterSelvifen = IsNull(oReader(121), False)
      mArticlesFromCashPassword = IsNull(oReader(122), String.Empty)
      mBackupFTPServer = IsNull(oReader(123), String.Empty)
      mBackupFTPCatalog = IsNull(oReader(124), String.Empty)
      mBackupFTPUser = IsNull(oReader(125), String.Empty)
      mBackupFTPPsw = IsNull(oReader(126), String.Empty)
      ' 21 is the standard FTP control port, used when no backup port is stored; the same default
      ' applies at ordinal 154.
      mBackupFTPPort = IsNull(oReader(127), 21)
      mRequireFullPayment = IsNull(oReader(128), False)
      mPrePaymentArticleID = IsNull(oReader(129), 0)
      mPrePaymentText = IsNull(oReader(130), "Forh.bet. av ordre")
      mPrePayedText = IsNull(oReader(131), "For.bet. på ordre")
      mOrderClearPassword = IsNull(oReader(132), String.Empty)
      mRefundNoteLimit = IsNull(oReader(133), 0)
      mArticleLabelLayoutId = IsNull(oReader(134), 0)
      Me.InitInvoiceDate = IsNull(oReader(135), True)
      mNewSaveGetButton = IsNull(oReader(138), False)
      ReducedVatName = IsNull(oReader(139), "Alternativ MVA")
      mITUOperator = IsNull(oReader(140), 0)
      mPostDepartment = IsNull(oReader(141), False)
      mAccountingJournalPassword = IsNull(oReader(142), String.Empty)
      mAccountingJournalUsername = IsNull(oReader(143), String.Empty)
      mShippingMethodId = IsNull(oReader(145), 0)
      mAccountingJournalAgreementNo = IsNull(oReader(146), String.Empty)
      mMinNextArtNo = IsNull(oReader(147), 100000)
      'set cashMachineAccount to be the same as cashAccount if it doesn't exist
      mCashMachineAccount = IsNull(oReader(148), mCashAccount)
      BestsellerPath = IsNull(oReader(149), String.Empty)
      BestsellerServer = IsNull(oReader(150), String.Empty)
      BestSellerUsername = IsNull(oReader(151), String.Empty)
      BestSellerPassword = IsNull(oReader(152), String.Empty)
      BestSellerCatalog = IsNull(oReader(153), String.Empty)
      BestSellerPort = IsNull(oReader(154), 21)
      NoOrderdocumentsCashOrder = IsNull(oReader(156), False)
      mNextWebJournalNo = IsNull(oReader(157), 1)
      DashboardCode = IsNull(oReader(159), String.Empty)
      CompanyInfo = IsNull(oReader(160), String.Empty)
      CentralizedGiftCardId = IsNull(oReader(161), 0)
      IncludeInvoiceCustomerDiscount = IsNull(oReader(162), False)
      InfoPageUrl = IsNull(oReader(163), String.Empty)
      LightVersion = IsNull(oReader(164), False)
      NoEplToCount = IsNull(oReader(165), False)
      ' Example: with an invoice fee account of 3000 and a null column, the fee-free account
      ' becomes 3001.
      InvoiceFeeFreeAccount = IsNull(oReader(166), mInvoiceFeeAccount + 1)
      ' Using the property as its own default means a null column leaves DeliveredOrderTemplateId
      ' at whatever value it already held.
      DeliveredOrderTemplateId = IsNull(oReader(167), DeliveredOrderTemplateId)
      ' The default derives from ExternalUsers, set at ordinal 91 above. For example, 2 external
      ' users with a null column gives True, and 0 gives False.
      mALTALIOService = IsNull(oReader(168), ExternalUsers > 0)
      mWaiters = IsNull(oReader(169), 0)
      SentToBookingAccount = IsNull(oReader(170), 0)
      mCash_Account = IsNull(oReader(171), 0)
      Gln = IsNull(oReader(172), String.Empty)
      ' These columns are read with GetInt32, so a non-null value must be a SQL int. A null gives
      ' 0.
      ExtraAccount = If(Not oReader.IsDBNull(173), oReader.GetInt32(173), 0)
      BankInterimAccount = If(Not oReader.IsDBNull(174), oReader.GetInt32(174), 0)
      ' Unlike the IsNull reads, these three use typed getters with no null check. The columns
      ' must be non-null, or the exception leaves Refresh at this point.
      mProVersion = oReader.GetBoolean(175)
      mLicenceCode3 = oReader.GetString(176)
      AutoItuReconciliation = oReader.GetBoolean(177)
      SurchargeArticleID = If(Not oReader.IsDBNull(178), oReader.GetInt32(178), 0)

    Else
      'No Setup
      Me.Clear()
    End If

    ' The reader is closed before the connection it runs on.
    oReader.Close()
    CN.Close()
#End Region

    ' Local user settings load inside one Try. An exception at any line stops the rest of this
    ' block and leaves later fields at their previous values. Execution then continues with
    ' UpdateSharedProperties.
    Try
      Me.InactivityTimer = My.Settings.InactivityTimer
      Me.UseInternalEmail = My.Settings.UseInternalEmail
      Me.ITUPopup = My.Settings.ITUPopup
      Me.ItuAskExtra = My.Settings.ItuAskExtra
      Me.SelfServiceOrderForm = My.Settings.SelfServiceOrderForm
      Me.WebRegisterUrl = My.Settings.WebRegisterUrl
      ' Settings store these choices as integers, which are cast to their enums without range
      ' checks, here and for the language, layout, booking, cash machine and terminal settings
      ' below.
      Me.WebRegisterVersion = CType(My.Settings.WebregisterVersion, WebRegisterVersionEnum)
      If String.IsNullOrEmpty(My.Settings.Logo) Then
        Me.mLocalLogo = Nothing
      Else
        ' The logo setting holds the image bytes as Base64 text. An invalid string throws and ends
        ' this block as described above.
        Me.mLocalLogo = Image.FromStream(New MemoryStream(Convert.FromBase64String(My.Settings.Logo)), True)
      End If
      Me.mCurrencyInUse = My.Settings.CurrencyInUse
      mCanEditOrderInfo = My.Settings.CanEditOrderInfo
      mFavouritesGroup = My.Settings.FavouritesGroup
      mOrderTemplateID = My.Settings.OrderTemplateID
      ExtraPrinter1 = My.Settings.ExstraPrinter1
      ExtraPrinter2 = My.Settings.ExstraPrinter2
      ExtraPrinter3 = My.Settings.ExstraPrinter3
      ExtraPrinter4 = My.Settings.ExtraPrinter4
      ExtraPrinter5 = My.Settings.ExtraPrinter5
      ExtraPrinter6 = My.Settings.ExtraPrinter6
      mLanguage = CType(My.Settings.Language, MessagesLanguage)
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
      mOrderTotalLayout = CType(My.Settings.OrderTotalLayout, OrderTotalLayout)
      mDataGridViewEnterKeyCashOrder = CType(My.Settings.DataGridViewEnterKeyCashOrder, DataGridViewEnterKeyCashOrder)
      mAccountingJournalPath = My.Settings.AccountingJournalPath
      ' The map is cleared first so repeated Refresh calls rebuild it instead of adding to it.
      mBookingVatAccounts.Clear()
      ' A missing collection is replaced by an empty one and written back to the settings, so the
      ' loop below has something to enumerate.
      If My.Settings.BookingVatAccounts Is Nothing Then My.Settings.BookingVatAccounts = New Specialized.StringCollection
      For Each s As String In My.Settings.BookingVatAccounts
        ' Each entry is a rate and an account joined by a comma, so "25,2700" becomes key 25 and
        ' account 2700. CDec follows the current culture, and an entry without a comma throws on
        ' items(1).
        Dim items As String() = s.Split(CChar(","))
        mBookingVatAccounts.Add(CDec(items(0)), CInt(items(1)))
      Next
      mBookingSystem = CType(My.Settings.BookingSystem, SendToBooking.BookingSystem)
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
      ' Both SMS passwords are kept encrypted in the settings and held in decrypted form in these
      ' fields.
      mSMSPassword = PELLANOR.Encrypting.Decrypt(My.Settings.SMSPassword, "8Hy4G")
      mSMSPasswordSelviFenReport = PELLANOR.Encrypting.Decrypt(My.Settings.SMSPasswordSelviFenReport, "6jFHy")
      mSMSNumbersSelviFenReport = My.Settings.SMSNumbersSelviFenReport

      'Cash Machine
      mCashMachineType = CType(My.Settings.CashMachineType, CashMachine.CashMachineTypeEnum)
      mCashMachineConString = My.Settings.CashMachineConnectString


      'Customer Screen
      CustomerScreenImageCatalog = My.Settings.CustomerScreenImageCatalog
      CustomerScreenInterval = My.Settings.CustomerScreenInterval
      CustomerScreenNo = My.Settings.CustomerScreenNo

      'Assume the Database is in ANSI always.
      'HEX is not saved in ANSI (some characters always replaced by ?, and when read back it is not the same string)
      'If the HEX property is empty, convert the old string value to HEX and use it.
      'If the HEX property is not empty, use it.

      WeightReadTimeout = My.Settings.WeightReadTimeout
      WeightReadRetries = My.Settings.WeightReadRetries
      ' An inner Try makes a conversion failure skip only the terminator, so the settings after it
      ' still load.
      Try
        If String.IsNullOrEmpty(My.Settings.WeightReceiveTerminatorHEX) Then
          Dim s As String = String.Empty
          ' Each character becomes its ANSI code as two lowercase hex digits. For example, a
          ' carriage return followed by a line feed yields "0d0a".
          For i As Integer = 0 To My.Settings.WeightReceiveTerminator.Length - 1
            s &= System.Convert.ToString(Asc(My.Settings.WeightReceiveTerminator(i)), 16).PadLeft(2, CChar("0"))
          Next
          Me.WeightReceiveTerminator = s
        Else
          Me.WeightReceiveTerminator = My.Settings.WeightReceiveTerminatorHEX
        End If
      Catch ex As Exception
      End Try

      ' The send suffix gets the same conversion as the terminator, inside its own Try for the
      ' same reason.
      Try
        If String.IsNullOrEmpty(My.Settings.WeightSendSuffixHEX) Then
          Dim s As String = String.Empty
          For i As Integer = 0 To My.Settings.WeightSendSuffix.Length - 1
            s &= System.Convert.ToString(Asc(My.Settings.WeightSendSuffix(i)), 16).PadLeft(2, CChar("0"))
          Next
          Me.WeightSendSuffix = s
        Else
          Me.WeightSendSuffix = My.Settings.WeightSendSuffixHEX
        End If
      Catch ex As Exception
      End Try


      ItuDriver = CType(My.Settings.ItuDriver, ITUForm.ItuDriverEnun)
      ItuProtocol = CType(My.Settings.ItuProtocol, ITUForm.ProtocolEnum)
      ItuPassword = My.Settings.ItuPassword
      'Exchange webservice
      ExchangePassword = My.Settings.ExchangePassword
      ExchangeUser = My.Settings.ExchangeUser
      ExchangeWSUrl = My.Settings.ExchangeServer
    Catch ex As Exception
    End Try


    ' This runs after both the database values and the local settings are in place, so it sees
    ' this pass's values.
    UpdateSharedProperties()

    ' The department, standard department and label layout objects are updated only when they
    ' already exist. Their IDs come from values loaded above.
    If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentID
    If mStandardDepartment IsNot Nothing Then mStandardDepartment.ID = mStandardDepartmentID
    If mArticleLabelLayout IsNot Nothing Then mArticleLabelLayout.ID = mArticleLabelLayoutId

    'Get expire date from main-db if it exists
    If Not String.IsNullOrEmpty(mMainCompanyConString) Then
      ' When a main company connection string was read, its expiry date overrides the one from the
      ' local setup row.
      Try
        Using cnCFW As New SqlClient.SqlConnection(mMainCompanyConString)
          ' ExecuteScalar returns the first column of the first row. With no row it returns
          ' Nothing, which CDate turns into the default Date value.
          Dim CMDCFW As New SqlClient.SqlCommand("Select isnull(ExpireDate, '04/01/1979') from Setup", cnCFW)
          cnCFW.Open()
          mExpireDate = CDate(CMDCFW.ExecuteScalar)
          cnCFW.Close()
        End Using
      Catch ex As Exception
        ' Any connection or query failure sets a fixed early date rather than keeping the local
        ' value.
        mExpireDate = New Date(1979, 4, 1)
      End Try
    End If

    ' An empty property name tells listeners that every property may have changed, so bound
    ' controls re-read all of them.
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
  End Sub

End Class
