' Writes the company setup to the shared SQL Server table "setup" and then writes this
' workstation's own settings to the application's user settings. Save first loads every shared
' value into one SqlCommand's parameter collection. It then picks an INSERT when mID is 0, or an
' UPDATE guarded by the row's RowVersion otherwise, and reads back the identity and rowversion the
' database produced. Only after the database write succeeds does it copy the local fields
' (printers, scale, display, card terminal, bookkeeping, passwords) into My.Settings, call
' My.Settings.Save, and finally call UpdateSharedProperties. mID and mRowVersion are the state
' shared between calls: each Save leaves them set so the next Save takes the update branch with a
' current rowversion.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports PELLANOR
Imports PELLANOR.Database
Imports PELLANOR.Encrypting
Imports DRANEVEX.My.Resources

Partial Public Class Setup
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Saves the shared row and then the local settings, in that order, so a failed or rejected
    ''' database write throws before any local setting is touched. Needs CurrentDatabase to hold a
    ''' usable connection string and the fields to be loaded beforehand; on the update branch
    ''' mRowVersion must be the value last read from or written to the row.
    ''' </summary>
    Public Sub Save()
        ' One connection and one command serve the whole database part; the connection is closed
        ' explicitly both on the conflict path and after a successful write, not by a Using block.
        Dim connection As New SqlConnection(CurrentDatabase)
        connection.Open()
        Dim command As SqlCommand = connection.CreateCommand
        ' The two image parameters get an explicit SqlDbType.Image before any value is set, so a
        ' DBNull.Value goes to the binary columns as a typed null instead of a type inferred from
        ' the value.
        command.Parameters.Add("Logo", SqlDbType.Image)
        command.Parameters.Add("DistributorLogo", SqlDbType.Image)
        ' A missing logo is stored as NULL; otherwise the image is turned into a byte array by
        ' Tools.ResizeImageAndReturnByteArray with the bounds 840 by 240 before it is sent.
        If mLogo Is Nothing Then
            command.Parameters("Logo").Value = DBNull.Value
        Else
            'Göm begränsning av loggan
            command.Parameters("Logo").Value = Tools.ResizeImageAndReturnByteArray(mLogo, 840, 240, True, False)
        End If

        ' The distributor logo follows the same NULL rule as the company logo.
        If mDistributorLogo Is Nothing Then
            command.Parameters("DistributorLogo").Value = DBNull.Value
        Else
            ' The distributor logo value is passed as it stands, with no resizing step, unlike the
            ' company logo above.
            command.Parameters("DistributorLogo").Value = mDistributorLogo
        End If

        ' Every shared parameter is added before the branch on mID, so the INSERT and the UPDATE
        ' use one and the same parameter set. Each name here must match a placeholder in both SQL
        ' texts. Some placeholders are spelled with other casing, such as @name, @loginName,
        ' @Maintenancepassword and @PrepaymentText, so the binding relies on names matching
        ' without regard to case. Renaming a parameter means changing both statements.
        command.Parameters.AddWithValue("Name", mName)
        command.Parameters.AddWithValue("MailingAddress", mMailingAddress)
        command.Parameters.AddWithValue("MailingZip", mMailingZip)
        command.Parameters.AddWithValue("MailingCity", mMailingCity)
        ' Size fixes the parameter length at 50 instead of letting AddWithValue size it from the
        ' string, so SqlClient sends at most 50 characters; a 60-character visiting address
        ' reaches the column as its first 50.
        command.Parameters.AddWithValue("VisitingAddress", mVisitingAddress).Size = 50
        command.Parameters.AddWithValue("VisitingZip", mVisitingZip)
        command.Parameters.AddWithValue("VisitingCity", mVisitingCity)
        command.Parameters.AddWithValue("Telephone", mTelephone)
        command.Parameters.AddWithValue("Telefax", mTelefax)
        command.Parameters.AddWithValue("CompanyNo", mCompanyNo)
        command.Parameters.AddWithValue("CashCustomer", mCashCustomer)
        command.Parameters.AddWithValue("CashAccount", mCashAccount)
        command.Parameters.AddWithValue("CashWithDrawalAccount", mCashWithdrawalAccount)
        command.Parameters.AddWithValue("ShowEmployeeOnDailyStatistics", mShowEmployeeOnDailyStatistics)
        command.Parameters.AddWithValue("RoundingAccount", mRoundingAccount)
        command.Parameters.AddWithValue("ReturnAccount", mReturnAccount)
        command.Parameters.AddWithValue("AutoCompleteSale", mAutoCompleteSale)
        command.Parameters.AddWithValue("BankAccount", mBankAccount)
        command.Parameters.AddWithValue("GiftAccount", mGiftAccount)
        command.Parameters.AddWithValue("MaintenancePassword", mMaintenancePassword)
        command.Parameters.AddWithValue("AskReference", mAskReference)
        ' Several values, including this one, are read through the property rather than its
        ' backing field; whatever the getter returns is what gets stored.
        command.Parameters.AddWithValue("ShowAllParkedOrders", ShowAllParkedOrders)
        command.Parameters.AddWithValue("PickingListWhenParked", mPickingListWhenParked)
        command.Parameters.AddWithValue("BackupPath", mBackupPath)
        command.Parameters.AddWithValue("WebFtpServer", mWebFtpServer)
        command.Parameters.AddWithValue("WebFtpUser", mWebFtpUser)
        command.Parameters.AddWithValue("WebFtpPassword", mWebFtpPassword)
        command.Parameters.AddWithValue("ShowReducedVatButton", mShowReducedVatButton)
        command.Parameters.AddWithValue("ShowCashOrdersOfTodayButton", mShowCashOrdersOfTodayButton)
        command.Parameters.AddWithValue("SelviFenDifferenceAccount", mSelviFenDifferenceAccount)
        command.Parameters.AddWithValue("StandardAccountingBankAccount", mStandardAccountingBankAccount)
        command.Parameters.AddWithValue("ShowGiftAmount", mShowGiftAmount)
        command.Parameters.AddWithValue("ShowReturnAmount", mShowReturnAmount)
        command.Parameters.AddWithValue("ShowAlternativePrice", mShowAlternativePrice)
        ' AlternativePriceName is also read through its property, like SizeName, ColorName,
        ' StandardLabelType and ReducedVatName further down.
        command.Parameters.AddWithValue("AlternativePriceName", AlternativePriceName)
        command.Parameters.AddWithValue("AccountingJournalType", mAccountingJournalType)
        command.Parameters.AddWithValue("AccountantEmail", mAccountantEmail)
        command.Parameters.AddWithValue("AccountingJournalPath", mDefaultAccountingJournalPath)
        command.Parameters.AddWithValue("Email", mDefaultEmail)
        command.Parameters.AddWithValue("ShowAlternativesButton", mShowAlternativesButton)
        command.Parameters.AddWithValue("CountedCashVerifyLimit", mCountedCashVerifyLimit)
        command.Parameters.AddWithValue("LicenceNo", mLicenceNo)
        command.Parameters.AddWithValue("Users", mUsers)
        ' ExpireDate goes in with the type AddWithValue infers from the field, so the column
        ' receives the field's value as it is.
        command.Parameters.AddWithValue("ExpireDate", mExpireDate)
        command.Parameters.AddWithValue("LicenceCode", mLicenceCode)
        command.Parameters.AddWithValue("StandardLabelType", StandardLabelType)
        ' The value comes from ISNullID on mStandardDepartment given the stored ID. It is bound to
        ' the column StandardDepartment through the placeholder @StandardDepartmentId; the column
        ' name and the parameter name differ.
        command.Parameters.AddWithValue("StandardDepartmentID", ObjectBase.ISNullID(mStandardDepartment, mStandardDepartmentID))
        command.Parameters.AddWithValue("AdminPassword", mAdminPassword)
        command.Parameters.AddWithValue("HiddenSelviFen", mHiddenSelviFen)
        command.Parameters.AddWithValue("DoNotMergeOrderLines", mDoNotMergeOrderLines)
        command.Parameters.AddWithValue("SizeName", SizeName)
        command.Parameters.AddWithValue("ColorName", ColorName)
        command.Parameters.AddWithValue("MaxNextArtNo", mMaxNextArtNo)
        command.Parameters.AddWithValue("NextCashJournalNo", mNextCashJournalNo)
        command.Parameters.AddWithValue("NextCashSpecificationNo", mNextCashSpecificationNo)
        command.Parameters.AddWithValue("NextInvoiceJournalNo", mNextInvoiceJournalNo)
        command.Parameters.AddWithValue("NextInvoiceNo", mNextInvoiceNo)
        command.Parameters.AddWithValue("Version", mVersion)
        command.Parameters.AddWithValue("AskRecalc", mAskRecalc)
        command.Parameters.AddWithValue("WebSyncLayout", mWebSyncLayout)
        command.Parameters.AddWithValue("WebImages", mWebImages)
        command.Parameters.AddWithValue("Field1OrderForm", mField1OrderForm)
        command.Parameters.AddWithValue("DisplayWelcomeLine1", mDisplayWelcomeLine1)
        command.Parameters.AddWithValue("DisplayWelcomeLine2", mDisplayWelcomeLine2)
        command.Parameters.AddWithValue("BackupEmail", mBackupEmail)
        command.Parameters.AddWithValue("GiftCardArticleID", mGiftCardArticleID)
        command.Parameters.AddWithValue("InvoiceFeeAmount", mInvoiceFeeAmount)
        command.Parameters.AddWithValue("InvoiceFeeAccount", mInvoiceFeeAccount)
        ' IsNullIDDb(Nothing, id) supplies the value for this and the other optional references
        ' (PrePaymentArticleID, ShippingMethodId, CentralizedGiftCardArticleID,
        ' SurchargeArticleID). Each of these columns receives whatever that helper returns for the
        ' given ID.
        command.Parameters.AddWithValue("InvoiceFeeVatID", IsNullIDDb(Nothing, mInvoiceFeeVatID))
        command.Parameters.AddWithValue("IBAN", mIBAN)
        command.Parameters.AddWithValue("BIC", mBIC)
        command.Parameters.AddWithValue("VoucherTypeInvoice", mVoucherTypeInvoice)
        command.Parameters.AddWithValue("VoucherTypeGeneral", mVoucherTypeGeneral)
        command.Parameters.AddWithValue("SelviFenPassword", mSelviFenPassword)
        command.Parameters.AddWithValue("VoucherTypeCreditNote", mVoucherTypeCreditNote)
        command.Parameters.AddWithValue("ExternalUsers", mExternalUsers)
        command.Parameters.AddWithValue("ReceiveArticles", mReceiveArticles)
        command.Parameters.AddWithValue("LicenceCode2", mLicenceCode2)
        ' The LoginName column does not get a plain field; it receives the value built by
        ' CombineLoginNameAndColors at the moment of saving.
        command.Parameters.AddWithValue("LoginName", CombineLoginNameAndColors)
        command.Parameters.AddWithValue("OrderTemplateID", mStdOrderTemplateID)
        command.Parameters.AddWithValue("DistributorName", mDistributorName)
        command.Parameters.AddWithValue("DistributorWeb", mDistributorWeb)
        command.Parameters.AddWithValue("DistributorEmail", mDistributorEmail)
        command.Parameters.AddWithValue("DistributorPhone", mDistributorPhone)
        command.Parameters.AddWithValue("PostVat", mPostVat)
        command.Parameters.AddWithValue("Name2", mName2)
        command.Parameters.AddWithValue("CompanyEmail", mCompanyEmail)
        command.Parameters.AddWithValue("CompanyWeb", mCompanyWeb)
        command.Parameters.AddWithValue("KodabasCustomerNo", mKadabasCustomerNo)
        command.Parameters.AddWithValue("KodabasPassword", mKodabasPassword)
        command.Parameters.AddWithValue("KodabasPath", mKodabasPath)
        command.Parameters.AddWithValue("ReminderFormat", mReminderFormat)
        command.Parameters.AddWithValue("ReminderEmail", mReminderEmail)
        command.Parameters.AddWithValue("MainCompanyConString", mMainCompanyConString)
        command.Parameters.AddWithValue("AutomaticInvoiceFee", mAutomaticInvoiceFee)
        command.Parameters.AddWithValue("InvoiceFeeThreshold", mInvoiceFeeThreshold)
        command.Parameters.AddWithValue("GiftCardThreshold", mGiftCardThreshold)
        command.Parameters.AddWithValue("ResourcesInUse", mResourcesInUse)
        command.Parameters.AddWithValue("VerifyUpdateDepProAcObj", mVerifyUpdateDepProAcObj)
        command.Parameters.AddWithValue("ReminderUsername", mReminderUsername)
        command.Parameters.AddWithValue("OfficeSupplyUrl", mOfficeSupplyUrl)
        command.Parameters.AddWithValue("AlternativesInPlInfo", mAlternativesInPlInfo)
        command.Parameters.AddWithValue("BackupAfterSelvifen", mBackupAfterSelvifen)
        command.Parameters.AddWithValue("ArticlesFromCashPassword", mArticlesFromCashPassword)
        command.Parameters.AddWithValue("BackupFTPServer", mBackupFTPServer)
        command.Parameters.AddWithValue("BackupFTPCatalog", mBackupFTPCatalog)
        command.Parameters.AddWithValue("BackupFTPUser", mBackupFTPUser)
        command.Parameters.AddWithValue("BackupFTPPsw", mBackupFTPPsw)
        command.Parameters.AddWithValue("BackupFTPPort", mBackupFTPPort)
        command.Parameters.AddWithValue("RequireFullPayment", mRequireFullPayment)
        command.Parameters.AddWithValue("PrePaymentArticleID", IsNullIDDb(Nothing, mPrePaymentArticleID))
        command.Parameters.AddWithValue("PrePaymentText", mPrePaymentText)
        command.Parameters.AddWithValue("PrePayedText", mPrePayedText)
        command.Parameters.AddWithValue("OrderClearPassword", mOrderClearPassword)
        command.Parameters.AddWithValue("RefundNoteLimit", mRefundNoteLimit)
        ' The label layout ID is produced by IsNullIDDB on mArticleLabelLayout, following the same
        ' pattern as the standard department above.
        command.Parameters.AddWithValue("ArticleLabelLayoutId", ObjectBase.IsNullIDDB(mArticleLabelLayout, mArticleLabelLayoutId))
        command.Parameters.AddWithValue("InitInvoiceDate", InitInvoiceDate)
        command.Parameters.AddWithValue("NewSaveGetButton", mNewSaveGetButton)
        command.Parameters.AddWithValue("ReducedVatName", ReducedVatName)
        command.Parameters.AddWithValue("ITUOperator", mITUOperator)
        command.Parameters.AddWithValue("ReminderPassword", mReminderPassword)
        command.Parameters.AddWithValue("PostDepartment", mPostDepartment)
        command.Parameters.AddWithValue("AccountingJournalPassword", mAccountingJournalPassword)
        command.Parameters.AddWithValue("AccountingJournalUsername", mAccountingJournalUsername)
        command.Parameters.AddWithValue("ShippingMethodId", IsNullIDDb(Nothing, mShippingMethodId))
        command.Parameters.AddWithValue("AccountingJournalAgreementNo", mAccountingJournalAgreementNo)
        command.Parameters.AddWithValue("MinNextArtNo", mMinNextArtNo)
        command.Parameters.AddWithValue("CashMachineAccount", mCashMachineAccount)
        command.Parameters.AddWithValue("BestsellerPath", BestsellerPath)
        command.Parameters.AddWithValue("BestsellerServer", BestsellerServer)
        command.Parameters.AddWithValue("BestSellerUsername", BestSellerUsername)
        command.Parameters.AddWithValue("BestSellerPassword", BestSellerPassword)
        command.Parameters.AddWithValue("BestSellerCatalog", BestSellerCatalog)
        command.Parameters.AddWithValue("BestSellerPort", BestSellerPort)
        command.Parameters.AddWithValue("NoOrderdocumentsCashOrder", NoOrderdocumentsCashOrder)
        command.Parameters.AddWithValue("NextWebJournalNo", mNextWebJournalNo)
        command.Parameters.AddWithValue("DashboardCode", DashboardCode)
        ' Left limits the company info to its first 5000 characters; a 6000-character text is
        ' saved as characters 1 to 5000 and the rest is dropped.
        command.Parameters.AddWithValue("CompanyInfo", Left(CompanyInfo, 5000))
        command.Parameters.AddWithValue("CentralizedGiftCardArticleID", IsNullIDDb(Nothing, CentralizedGiftCardId))
        command.Parameters.AddWithValue("IncludeInvoiceCustomerDiscount", IncludeInvoiceCustomerDiscount)
        command.Parameters.AddWithValue("InfoPageUrl", InfoPageUrl)
        command.Parameters.AddWithValue("LightVersion", LightVersion)
        command.Parameters.AddWithValue("NoEplToCount", NoEplToCount)
        command.Parameters.AddWithValue("InvoiceFeeFreeAccount", InvoiceFeeFreeAccount)
        command.Parameters.AddWithValue("DeliveredOrderTemplateId", DeliveredOrderTemplateId)
        command.Parameters.AddWithValue("ALTALIOService", ALTALIOService)
        command.Parameters.AddWithValue("Waiters", Waiters)
        command.Parameters.AddWithValue("SentToBookingAccount", SentToBookingAccount)
        ' The parameter and the column are both literally named mCash_Account, and both SQL texts
        ' use that name, so it must stay spelled this way on all three places.
        command.Parameters.AddWithValue("mCash_Account", mCash_Account)
        command.Parameters.AddWithValue("Gln", Gln)
        command.Parameters.AddWithValue("ExtraAccount", ExtraAccount)
        command.Parameters.AddWithValue("BankInterimAccount", BankInterimAccount)
        ' The last five parameters are created with an explicit SqlDbType (Bit, VarChar, Int)
        ' instead of AddWithValue, so SqlClient converts each value to that type rather than
        ' inferring a type from the value.
        command.Parameters.Add("ApproveSelvifens", SqlDbType.Bit).Value = ApproveSelvifens
        command.Parameters.Add("ProVersion", SqlDbType.Bit).Value = mProVersion
        command.Parameters.Add("LicenceCode3", SqlDbType.VarChar).Value = mLicenceCode3
        command.Parameters.Add("AutoItuReconciliation", SqlDbType.Bit).Value = AutoItuReconciliation
        ' SurchargeArticleID is typed Int, so the value IsNullIDDb returns must be something
        ' SqlClient can send as an int or a database null.
        command.Parameters.Add("SurchargeArticleID", SqlDbType.Int).Value = IsNullIDDb(Nothing, SurchargeArticleID)


        ' mID = 0 marks a setup that has no row yet, so a new row is inserted; any other value is
        ' taken as the SetupID of an existing row to update.
        If mID = 0 Then
            ' The column list and the VALUES list are paired by position, so a column added to one
            ' list must be added at the same place in the other. OUTPUT inserted.SetupId,
            ' inserted.RowVersion returns the new identity and rowversion in the same round trip,
            ' which spares a second query. The logo and distributor logo columns are bound to the
            ' typed image parameters made at the top.
            command.CommandText = "Insert into setup " &
                                  "(Name,MailingAddress,MailingZip,MailingCity,VisitingAddress,VisitingZip,VisitingCity," &
                                  "Telephone,Telefax,CompanyNo,Logo,CashCustomer, CashAccount,CashWithDrawalAccount," &
                                  "ShowEmployeeOnDailyStatistics, RoundingAccount, ReturnAccount, AutoCompleteSale, " &
                                  "BankAccount, GiftAccount, MaintenancePassword, AskReference, ShowAllParkedOrders, PickingListWhenParked, " &
                                  "BackupPath, WebFtpServer, WebFtpUser, WebFtpPassword, ShowReducedVatButton, ShowCashOrdersOfTodayButton, " &
                                  "SelviFenDifferenceAccount, StandardAccountingBankAccount," &
                                  "ShowGiftAmount, ShowReturnAmount, ShowAlternativePrice, AlternativePriceName, AccountingJournalType, " &
                                  "AccountantEmail, AccountingJournalPath, Email, ShowAlternativesButton, CountedCashVerifyLimit, " &
                                  "LicenceNo, Users, ExpireDate, LicenceCode, StandardLabelType, StandardDepartment, AdminPassword, " &
                                  "HiddenSelviFen, DoNotMergeOrderLines, SizeName, ColorName, " &
                                  "MaxNextArtNo, NextCashJournalNo, NextCashSpecificationNo, NextInvoiceJournalNo, NextInvoiceNo, Version, AskRecalc, " &
                                  "WebSyncLayout, WebImages, Field1OrderForm, DisplayWelcomeLine1, DisplayWelcomeLine2, BackupEmail, GiftCardArticleID, " &
                                  "InvoiceFeeAmount, InvoiceFeeAccount, InvoiceFeeVatID, IBAN, BIC, VoucherTypeInvoice, VoucherTypeGeneral, " &
                                  "SelviFenPassword, VoucherTypeCreditNote, ExternalUsers, ReceiveArticles, LicenceCode2, LoginName, OrderTemplateID, " &
                                  "DistributorLogo, DistributorName, DistributorWeb, DistributorEmail, DistributorPhone, PostVat, Name2, CompanyEmail, CompanyWeb, " &
                                  "KodabasCustomerNo, KodabasPassword, KodabasPath, ReminderFormat, ReminderEmail, " &
                                  "MainCompanyConString, AutomaticInvoiceFee, InvoiceFeeThreshold, GiftCardThreshold, ResourcesInUse, VerifyUpdateDepProAcObj, " &
                                  "ReminderUsername, OfficeSupplyUrl, AlternativesInPlInfo, BackupAfterSelvifen, ArticlesFromCashPassword, " &
                                  "BackupFTPServer, BackupFTPCatalog, BackupFTPUser, BackupFTPPsw, BackupFTPPort, RequireFullPayment, PrePaymentArticleID, " &
                                  "PrePaymentText, PrePayedText, OrderClearPassword, RefundNoteLimit, ArticleLabelLayoutId, InitInvoiceDate, NewSaveGetButton, ReducedVatName, " &
                                  "ITUOperator, ReminderPassword, PostDepartment, AccountingJournalPassword, " &
                                  "AccountingJournalUsername, ShippingMethodId, AccountingJournalAgreementNo, MinNextArtNo, " &
                                  "CashMachineAccount, BestsellerPath, BestsellerServer, BestSellerUsername, BestSellerPassword, BestSellerCatalog, BestSellerPort, " &
                                  "NoOrderdocumentsCashOrder, NextWebJournalNo, DashboardCode, CompanyInfo, CentralizedGiftCardArticleID, IncludeInvoiceCustomerDiscount, InfoPageUrl, LightVersion, NoEplToCount, InvoiceFeeFreeAccount, DeliveredOrderTemplateId, ALTALIOService, Waiters, " &
                                  "SentToBookingAccount, mCash_Account, Gln, ExtraAccount, BankInterimAccount, ApproveSelvifens, ProVersion, LicenceCode3, AutoItuReconciliation, SurchargeArticleID) " &
                                  "output inserted.SetupId, inserted.RowVersion " &
                                  "values " &
                                  "(@Name,@MailingAddress,@MailingZip,@MailingCity,@VisitingAddress,@VisitingZip,@VisitingCity," &
                                  "@Telephone,@Telefax,@CompanyNo,@Logo,@CashCustomer,@CashAccount,@CashWithDrawalAccount," &
                                  "@ShowEmployeeOnDailyStatistics, @RoundingAccount, @ReturnAccount, @AutoCompleteSale, " &
                                  "@BankAccount, @GiftAccount, @MaintenancePassword, @AskReference, @ShowAllParkedOrders, @PickingListWhenParked, " &
                                  "@BackupPath, @WebFtpServer, @WebFtpUser, @WebFtpPassword, @ShowReducedVatButton, @ShowCashOrdersOfTodayButton, " &
                                  "@SelviFenDifferenceAccount, @StandardAccountingBankAccount, " &
                                  "@ShowGiftAmount, @ShowReturnAmount, @ShowAlternativePrice, @AlternativePriceName, " &
                                  "@AccountingJournalType, @AccountantEmail, @AccountingJournalPath, @Email, @ShowAlternativesButton, @CountedCashVerifyLimit, " &
                                  "@LicenceNo, @Users, @ExpireDate, @LicenceCode, @StandardLabelType, @StandardDepartmentId, @AdminPassword, " &
                                  "@HiddenSelviFen, @DoNotMergeOrderLines, @SizeName, @ColorName, @MaxNextArtNo, @NextCashJournalNo, @NextCashSpecificationNo, @NextInvoiceJournalNo, @NextInvoiceNo, @Version, @AskRecalc, " &
                                  "@WebSyncLayout, @WebImages, @Field1OrderForm, @DisplayWelcomeLine1, @DisplayWelcomeLine2, @BackupEmail, @GiftCardArticleID, " &
                                  "@InvoiceFeeAmount, @InvoiceFeeAccount, @InvoiceFeeVatID, @IBAN, @BIC, @VoucherTypeInvoice, @VoucherTypeGeneral, " &
                                  "@SelviFenPassword, @VoucherTypeCreditNote, @ExternalUsers, @ReceiveArticles, @LicenceCode2, @LoginName, @OrderTemplateID, " &
                                  "@DistributorLogo, @DistributorName, @DistributorWeb, @DistributorEmail, @DistributorPhone, @PostVat, @Name2, @CompanyEmail, @CompanyWeb, " &
                                  "@KodabasCustomerNo, @KodabasPassword, @KodabasPath, @ReminderFormat, @ReminderEmail, " &
                                  "@MainCompanyConString, @AutomaticInvoiceFee, @InvoiceFeeThreshold, @GiftCardThreshold, @ResourcesInUse, @VerifyUpdateDepProAcObj, " &
                                  "@ReminderUsername, @OfficeSupplyUrl, @AlternativesInPlInfo, @BackupAfterSelvifen, @ArticlesFromCashPassword, " &
                                  "@BackupFTPServer, @BackupFTPCatalog, @BackupFTPUser, @BackupFTPPsw, @BackupFTPPort, @RequireFullPayment, @PrePaymentArticleID, " &
                                  "@PrepaymentText, @PrePayedText, @OrderClearPassword, @RefundNoteLimit, @ArticleLabelLayoutId, @InitInvoiceDate, @NewSaveGetButton, @ReducedVatName, " &
                                  "@ITUOperator, @ReminderPassword, @PostDepartment, @AccountingJournalPassword, " &
                                  "@AccountingJournalUsername, @ShippingMethodId, @AccountingJournalAgreementNo, @MinNextArtNo, " &
                                  "@CashMachineAccount, @BestsellerPath, @BestsellerServer, @BestSellerUsername, @BestSellerPassword, @BestSellerCatalog, @BestSellerPort, " &
                                  "@NoOrderdocumentsCashOrder, @NextWebJournalNo, @DashboardCode, @CompanyInfo, @CentralizedGiftCardArticleID, @IncludeInvoiceCustomerDiscount, @InfoPageUrl, @LightVersion, @NoEplToCount, @InvoiceFeeFreeAccount, @DeliveredOrderTemplateId, @ALTALIOService, @Waiters, " &
                                  "@SentToBookingAccount, @mCash_Account, @Gln, @ExtraAccount, @BankInterimAccount, @ApproveSelvifens, @ProVersion, @LicenceCode3, @AutoItuReconciliation, @SurchargeArticleID)"

            ' The OUTPUT clause yields one row. Column 0 is read as the new SetupID and column 1
            ' as the rowversion. The rowversion is kept as an Object so it can be sent back
            ' unchanged as @RowVersion on the next save.
            Using result As SqlDataReader = command.ExecuteReader
                ' A single Read is enough because an INSERT of one row produces exactly one OUTPUT
                ' row.
                result.Read()
                ' Setting mID here makes every later Save on this object take the update branch
                ' instead of inserting a second row.
                mID = result.GetInt32(0)
                mRowVersion = result(1)
            End Using
        Else
            ' SetupID and RowVersion are added only in this branch because the INSERT text has no
            ' placeholders for them.
            command.Parameters.AddWithValue("SetupID", mID)
            ' mRowVersion is the rowversion this object last saw for the row; the UPDATE below
            ' matches it against the stored value.
            command.Parameters.AddWithValue("RowVersion", mRowVersion)
            ' Optimistic concurrency check: the WHERE clause needs both the ID and the rowversion
            ' this object last saw. If any other save has changed the row since then, its
            ' rowversion no longer matches, no row is updated, and OUTPUT inserted.RowVersion
            ' returns no row. When the update succeeds, OUTPUT returns the fresh rowversion that
            ' SQL Server gave the changed row.
            command.CommandText =
                "update setup set " &
                "Name=@name, " &
                "MailingAddress=@MailingAddress, " &
                "MailingZip=@MailingZip, " &
                "MailingCity=@MailingCity, " &
                "VisitingAddress=@VisitingAddress, " &
                "VisitingZip=@VisitingZip, " &
                "VisitingCity=@VisitingCity, " &
                "Telephone=@Telephone, " &
                "Telefax=@Telefax, " &
                "CompanyNo=@CompanyNo, " &
                "Logo=@Logo, " &
                "CashCustomer=@CashCustomer, " &
                "CashAccount=@CashAccount, " &
                "CashWithDrawalAccount=@CashWithDrawalAccount, " &
                "ShowEmployeeOnDailyStatistics=@ShowEmployeeOnDailyStatistics, " &
                "RoundingAccount=@RoundingAccount, " &
                "ReturnAccount=@ReturnAccount, " &
                "AutoCompleteSale=@AutoCompleteSale, " &
                "BankAccount=@BankAccount, " &
                "GiftAccount=@GiftAccount, " &
                "MaintenancePassword=@Maintenancepassword, " &
                "AskReference=@AskReference, " &
                "ShowAllParkedOrders=@ShowAllParkedOrders, " &
                "PickingListWhenParked=@PickingListWhenParked, " &
                "BackupPath=@BackupPath, " &
                "WebFtpServer=@WebFtpServer, " &
                "WebFtpUser=@WebFtpUser, " &
                "WebFtpPassword=@WebFtpPassword, " &
                "ShowReducedVatButton=@ShowReducedVatButton, " &
                "ShowCashOrdersOfTodayButton=@ShowCashOrdersOfTodayButton, " &
                "SelviFenDifferenceAccount=@SelviFenDifferenceAccount, " &
                "StandardAccountingBankAccount=@StandardAccountingBankAccount, " &
                "ShowGiftAmount=@ShowGiftAmount, " &
                "ShowReturnAmount=@ShowReturnAmount, " &
                "ShowAlternativePrice=@ShowAlternativePrice, " &
                "AlternativePriceName=@AlternativePriceName, " &
                "AccountingJournalType=@AccountingJournalType, " &
                "AccountantEmail=@AccountantEmail, " &
                "AccountingJournalPath=@AccountingJournalPath, " &
                "Email=@Email, " &
                "ShowAlternativesButton=@ShowAlternativesButton, " &
                "CountedCashVerifyLimit=@CountedCashVerifyLimit, " &
                "LicenceNo=@LicenceNo, " &
                "Users=@Users, " &
                "ExpireDate=@ExpireDate, " &
                "LicenceCode=@LicenceCode, " &
                "StandardLabelType=@StandardLabelType, " &
                "StandardDepartment=@StandardDepartmentId, " &
                "AdminPassword=@AdminPassword, " &
                "HiddenSelviFen=@HiddenSelviFen, " &
                "DoNotMergeOrderLines=@DoNotMergeOrderLines, " &
                "SizeName=@SizeName, " &
                "ColorName=@ColorName, " &
                "MaxNextArtNo=@MaxNextArtNo, " &
                "NextCashJournalNo=@NextCashJournalNo, " &
                "NextCashSpecificationNo=@NextCashSpecificationNo, " &
                "NextInvoiceJournalNo=@NextInvoiceJournalNo, " &
                "NextInvoiceNo=@NextInvoiceNo, " &
                "Version=@Version, " &
                "AskRecalc=@AskRecalc, " &
                "WebSyncLayout=@WebSyncLayout, " &
                "WebImages=@WebImages, " &
                "Field1OrderForm=@Field1OrderForm, " &
                "DisplayWelcomeLine1=@DisplayWelcomeLine1, " &
                "DisplayWelcomeLine2=@DisplayWelcomeLine2, " &
                "BackupEmail=@BackupEmail, " &
                "GiftCardArticleID=@GiftCardArticleID, " &
                "InvoiceFeeAmount=@InvoiceFeeAmount, " &
                "InvoiceFeeAccount=@InvoiceFeeAccount, " &
                "InvoiceFeeVatID=@InvoiceFeeVatID, " &
                "IBAN=@IBAN, " &
                "BIC=@BIC, " &
                "VoucherTypeInvoice=@VoucherTypeInvoice, " &
                "VoucherTypeGeneral=@VoucherTypeGeneral, " &
                "SelviFenPassword=@SelviFenPassword, " &
                "VoucherTypeCreditNote=@VoucherTypeCreditNote, " &
                "ExternalUsers=@ExternalUsers, " &
                "ReceiveArticles=@ReceiveArticles, " &
                "LicenceCode2=@LicenceCode2, " &
                "LoginName=@loginName, " &
                "OrderTemplateID=@OrderTemplateID, " &
                "DistributorLogo=@DistributorLogo, " &
                "DistributorName=@DistributorName, " &
                "DistributorWeb=@DistributorWeb, " &
                "DistributorEmail=@DistributorEmail, " &
                "DistributorPhone=@DistributorPhone, " &
                "PostVat=@PostVat, " &
                "Name2=@Name2, " &
                "CompanyEmail=@CompanyEmail, " &
                "CompanyWeb=@CompanyWeb, " &
                "KodabasCustomerNo=@KodabasCustomerNo, " &
                "KodabasPassword=@KodabasPassword, " &
                "KodabasPath=@KodabasPath, " &
                "ReminderFormat=@ReminderFormat, " &
                "ReminderEmail=@ReminderEmail, " &
                "MainCompanyConString=@MainCompanyConString, " &
                "AutomaticInvoiceFee=@AutomaticInvoiceFee, " &
                "InvoiceFeeThreshold=@InvoiceFeeThreshold, " &
                "GiftCardThreshold=@GiftCardThreshold, " &
                "ResourcesInUse=@ResourcesInUse, " &
                "VerifyUpdateDepProAcObj=@VerifyUpdateDepProAcObj, " &
                "ReminderUsername=@ReminderUsername, " &
                "OfficeSupplyUrl=@OfficeSupplyUrl, " &
                "AlternativesInPlInfo=@AlternativesInPlInfo, " &
                "BackupAfterSelvifen=@BackupAfterSelvifen, " &
                "ArticlesFromCashPassword=@ArticlesFromCashPassword, " &
                "BackupFTPServer=@BackupFTPServer, " &
                "BackupFTPCatalog=@BackupFTPCatalog, " &
                "BackupFTPUser=@BackupFTPUser, " &
                "BackupFTPPsw=@BackupFTPPsw, " &
                "BackupFTPPort=@BackupFTPPort, " &
                "RequireFullPayment=@RequireFullPayment, " &
                "PrePaymentArticleID=@PrePaymentArticleID, " &
                "PrePaymentText=@PrePaymentText, " &
                "PrePayedText=@PrePayedText, " &
                "OrderClearPassword=@OrderClearPassword, " &
                "RefundNoteLimit=@RefundNoteLimit, " &
                "ArticleLabelLayoutId=@ArticleLabelLayoutId, " &
                "InitInvoiceDate=@InitInvoiceDate, " &
                "NewSaveGetButton=@NewSaveGetButton, " &
                "ReducedVatName=@ReducedVatName, " &
                "ITUOperator=@ITUOperator, " &
                "ReminderPassword=@ReminderPassword, " &
                "PostDepartment=@PostDepartment, " &
                "AccountingJournalPassword=@AccountingJournalPassword, " &
                "AccountingJournalUsername=@AccountingJournalUsername, " &
                "ShippingMethodId=@ShippingMethodId, " &
                "AccountingJournalAgreementNo=@AccountingJournalAgreementNo, " &
                "MinNextArtNo=@MinNextArtNo, " &
                "CashMachineAccount=@CashMachineAccount, " &
                "BestsellerPath=@BestsellerPath, " &
                "BestsellerServer=@BestsellerServer, " &
                "BestSellerUsername=@BestSellerUsername, " &
                "BestSellerPassword=@BestSellerPassword, " &
                "BestSellerCatalog=@BestSellerCatalog, " &
                "BestSellerPort=@BestSellerPort, " &
                "NoOrderdocumentsCashOrder=@NoOrderdocumentsCashOrder, " &
                "NextWebJournalNo=@NextWebJournalNo, " &
                "DashboardCode=@DashboardCode, " &
                "CompanyInfo=@CompanyInfo, " &
                "CentralizedGiftCardArticleID=@CentralizedGiftCardArticleID, " &
                "IncludeInvoiceCustomerDiscount=@IncludeInvoiceCustomerDiscount, " &
                "InfoPageUrl=@InfoPageUrl, " &
                "LightVersion=@LightVersion, " &
                "NoEplToCount=@NoEplToCount, " &
                "InvoiceFeeFreeAccount=@InvoiceFeeFreeAccount, " &
                "DeliveredOrderTemplateId=@DeliveredOrderTemplateId, " &
                "ALTALIOService=@ALTALIOService, " &
                "Waiters=@Waiters, " &
                "SentToBookingAccount=@SentToBookingAccount, " &
                "mCash_Account=@mCash_Account, " &
                "Gln=@Gln, " &
                "ExtraAccount=@ExtraAccount, " &
                "BankInterimAccount=@BankInterimAccount, " &
                "ApproveSelvifens=@ApproveSelvifens, " &
                "ProVersion=@ProVersion, " &
                "LicenceCode3=@LicenceCode3, " &
                "AutoItuReconciliation=@AutoItuReconciliation, " &
                "SurchargeArticleID=@SurchargeArticleID " &
                "output inserted.RowVersion where SetupID=@SetupID and RowVersion=@RowVersion"
            ' ExecuteScalar returns the first column of the first OUTPUT row, or Nothing when the
            ' UPDATE matched no row. For example, if another workstation saved after this object
            ' was loaded, the stored rowversion differs from mRowVersion and the result is
            ' Nothing.
            Dim theNewRowVersion As Object = command.ExecuteScalar()
            ' Nothing here means the row was changed or removed by someone else since it was read;
            ' it is treated as a conflict, not as a successful save.
            If theNewRowVersion Is Nothing Then
                ' The connection is closed here because the Throw below skips the Close after the
                ' branch.
                connection.Close()
                ' A WarningException carries the localized "changed by other user" text, formatted
                ' with the label passed in. Because mRowVersion is left unchanged, saving again
                ' from the same object hits the same mismatch until the setup is reloaded from the
                ' database.
                Throw New WarningException(String.Format(LocalizedStrings.SharedStrings_ChangedByOtherUser, "Oppsett"))
            Else
                ' Keeping the new rowversion lets the next Save from this object pass the WHERE
                ' check; without it, a second save in a row would be reported as a conflict.
                mRowVersion = theNewRowVersion
            End If
        End If

        ' This point is reached only after a successful INSERT or UPDATE, so local settings are
        ' never written for a shared save that failed or was rejected.
        connection.Close()

        ' Local settings
        If mLocalLogo Is Nothing Then
            ' The workstation's own logo is kept in the user settings, not in the database;
            ' Nothing clears it.
            My.Settings.Logo = Nothing
        Else
            'Göm begränsning av loggan
            My.Settings.Logo = Convert.ToBase64String(Tools.ResizeImageAndReturnByteArray(mLocalLogo, 840, 240, True, False))
        End If

        ' From here on, values go to My.Settings, which is per user on this machine and is not
        ' shared through the setup table. Changes are held in memory until My.Settings.Save runs
        ' at the end.
        My.Settings.InactivityTimer = InactivityTimer
        My.Settings.UseInternalEmail = UseInternalEmail
        My.Settings.ITUPopup = ITUPopup
        My.Settings.ItuAskExtra = ItuAskExtra
        My.Settings.SelfServiceOrderForm = SelfServiceOrderForm
        My.Settings.WebRegisterUrl = WebRegisterUrl
        ' The settings key is spelled WebregisterVersion while the property is WebRegisterVersion;
        ' the key must match the name defined in the settings file.
        My.Settings.WebregisterVersion = WebRegisterVersion
        ' Scale reading settings (factor, start position, length, decimal separator, command) are
        ' stored per workstation because each workstation may have its own scale.
        My.Settings.WeightFactor = mWeightFactor
        My.Settings.WeightStartPos = mWeightStartPos
        My.Settings.WeightLength = mWeightLength
        My.Settings.WeightDecimalSeparator = mWeightDecimalSeparator
        My.Settings.WeightCommand = mWeightCommand
        My.Settings.CurrencyInUse = mCurrencyInUse
        My.Settings.CanEditOrderInfo = mCanEditOrderInfo
        My.Settings.FavouritesGroup = mFavouritesGroup
        ' This local OrderTemplateID setting comes from mOrderTemplateID, which is a different
        ' field from mStdOrderTemplateID, the one sent to the shared row as OrderTemplateID.
        My.Settings.OrderTemplateID = mOrderTemplateID

        ' The first three extra printer keys are spelled ExstraPrinter and the last three
        ' ExtraPrinter; each assignment must use the exact key defined in the settings.
        My.Settings.ExstraPrinter1 = ExtraPrinter1
        My.Settings.ExstraPrinter2 = ExtraPrinter2
        My.Settings.ExstraPrinter3 = ExtraPrinter3
        My.Settings.ExtraPrinter4 = ExtraPrinter4
        My.Settings.ExtraPrinter5 = ExtraPrinter5
        My.Settings.ExtraPrinter6 = ExtraPrinter6
        My.Settings.Language = mLanguage
        My.Settings.Printer = Printer
        My.Settings.CashPrinter = mCashPrinter
        My.Settings.LabelPrinter = LabelPrinter
        My.Settings.UserCashCustomer = mUserCashCustomer
        My.Settings.InvoicePrinter = mInvoicePrinter
        My.Settings.PickingListPrinter = mPickingListPrinter
        ' Card terminal port settings: whether it is in use, which port, and at what baud rate.
        My.Settings.ITUInUse = mITUInUse
        My.Settings.ITUPort = mITUPort
        My.Settings.ITUBaudRate = mITUBaudRate
        ' Customer display port settings, followed by its width and the init and home strings
        ' stored in the form the fields hold.
        My.Settings.DisplayInUse = mDisplayInUse
        My.Settings.DisplayPort = mDisplayPort
        My.Settings.DisplayBaudRate = mDisplayBaudRate
        My.Settings.DisplayWidth = DisplayWidth
        My.Settings.DisplayInitHexString = mDisplayInitHexString
        My.Settings.DisplayHomeHexString = mDisplayHomeHexString
        My.Settings.ShowExVat = mShowExVat
        My.Settings.ShowA4Button = mShowA4Button
        ' The local department ID comes from ISNullID on mDepartment, in the same way as the
        ' shared standard department, but it is kept on this workstation only.
        My.Settings.DepartmentID = ObjectBase.ISNullID(mDepartment, mDepartmentID)
        My.Settings.AutoOpenForm = mAutoOpenForm
        My.Settings.OrderImportFileName = mOrderImportFileName
        My.Settings.DisplayHandshake = mDisplayHandshake
        ' Serial line settings for the scale: baud rate, data bits, handshake, parity, port and
        ' stop bits, plus whether it is in use and its minimum value.
        My.Settings.WeightBaudRate = mWeightBaudRate
        My.Settings.WeightBits = mWeightBits
        My.Settings.WeightHandShake = mWeightHandShake
        My.Settings.WeightInUse = mWeightInUse
        My.Settings.WeightMinValue = mWeightMinValue
        My.Settings.WeightParity = mWeightParity
        My.Settings.WeightPort = mWeightPort
        My.Settings.WeightStopBits = mWeightStopBits
        My.Settings.RememberCashEmployee = mRememberCashEmployee
        My.Settings.LocationID = mLocationID
        My.Settings.EmployeeID = mEmployeeID
        My.Settings.OrderTotalLayout = mOrderTotalLayout
        My.Settings.DataGridViewEnterKeyCashOrder = mDataGridViewEnterKeyCashOrder
        My.Settings.AccountingJournalPath = mAccountingJournalPath
        ' Clearing first is needed because Add appends; without it every Save would add the
        ' VAT-account pairs again and the collection would grow with duplicates.
        My.Settings.BookingVatAccounts.Clear()
        For Each theBookingVatAccount As KeyValuePair(Of Decimal, Integer) In mBookingVatAccounts
            ' Each pair is stored as one "key,value" string built with CStr; a VAT rate of 25
            ' mapped to account 2611 becomes "25,2611". The code that reads this collection back
            ' has to split these strings in the same way.
            My.Settings.BookingVatAccounts.Add(CStr(theBookingVatAccount.Key) & "," & CStr(theBookingVatAccount.Value))
        Next
        ' Bookkeeping export settings for this workstation: terminal, system, end-of-day choice,
        ' path, description, customer number and whether end of day splits bank.
        My.Settings.BookingTerminal = mBookingTerminal
        My.Settings.BookingSystem = mBookingSystem
        My.Settings.BookingEndOfDay = mBookingEndOfDay
        My.Settings.BookingPath = mBookingPath
        My.Settings.BookingDescription = mBookingDescription
        My.Settings.BookingCustomerNo = mBookingCustomerNo
        My.Settings.BookingEodSplitBank = BookingEodSplitBank

        My.Settings.ArticleExportFileName = mArticleExportFileName

        My.Settings.HideFavourites = mHideFavourites

        My.Settings.ShowPickingListComment = mShowPickingListComment

        My.Settings.LabelsWithNetPrice = mLabelsWithNetPrice

        My.Settings.DoNotShowEmployeeButtons = mDoNotShowEmployeeButtons

        My.Settings.DefaultAlternativeTax = mDefaultAlternativeTax

        My.Settings.HideSelviFenPrintButton = mHideSelviFenPrintButton

        My.Settings.AskOrderCount = mAskOrderCount
        My.Settings.AskOrderCountOnPark = mAskOrderCountOnPark
        ' Both SMS passwords pass through Encrypt before storing, each with its own fixed second
        ' argument. Whatever reads them back has to use the matching argument for the matching
        ' setting.
        My.Settings.SMSPassword = PELLANOR.Encrypting.Encrypt(mSMSPassword, "8Hy4G")
        My.Settings.SMSPasswordSelviFenReport = PELLANOR.Encrypting.Encrypt(mSMSPasswordSelviFenReport, "6jFHy")
        My.Settings.SMSNumbersSelviFenReport = mSMSNumbersSelviFenReport

        ' Cash machine type and connection string are stored per workstation, separate from the
        ' shared CashMachineAccount sent above.
        My.Settings.CashMachineType = mCashMachineType
        My.Settings.CashMachineConnectString = mCashMachineConString

        ' Customer screen settings: image catalog, interval and screen number.
        My.Settings.CustomerScreenImageCatalog = CustomerScreenImageCatalog
        My.Settings.CustomerScreenInterval = CustomerScreenInterval
        My.Settings.CustomerScreenNo = CustomerScreenNo

        ' Scale read timeout and retry count are kept beside the other scale settings.
        My.Settings.WeightReadTimeout = WeightReadTimeout
        My.Settings.WeightReadRetries = WeightReadRetries
        ' The terminator and suffix are written to the HEX-named keys, while the keys without HEX
        ' are set to String.Empty, so after a save only the HEX form holds a value.
        My.Settings.WeightReceiveTerminatorHEX = WeightReceiveTerminator
        My.Settings.WeightReceiveTerminator = String.Empty
        My.Settings.WeightSendSuffixHEX = WeightSendSuffix
        My.Settings.WeightSendSuffix = String.Empty


        ' Card terminal driver, protocol and password are kept per workstation, together with the
        ' port settings above.
        My.Settings.ItuDriver = ItuDriver
        My.Settings.ItuProtocol = ItuProtocol
        My.Settings.ItuPassword = ItuPassword

        ' The setting key ExchangeServer receives the property ExchangeWSUrl; the key and the
        ' property have different names.
        My.Settings.ExchangeServer = ExchangeWSUrl
        My.Settings.ExchangeUser = ExchangeUser
        My.Settings.ExchangePassword = ExchangePassword

        ' Persists all user-scoped setting changes made above; without this call they would last
        ' only for the running process.
        My.Settings.Save()

        ' Runs only after both the database row and the local settings have been written.
        UpdateSharedProperties()
    End Sub


End Class
