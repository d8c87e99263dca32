' Saves the company setup in two places: one row of the SQL Server setup table, and the values
' kept only for this installation in My.Settings. Save puts every column value on one SqlCommand.
' It then runs an INSERT when mID is 0, or an UPDATE that matches both SetupID and RowVersion.
' Each statement returns the new RowVersion through OUTPUT, and that value is kept in mRowVersion
' for the next save. If the stored RowVersion no longer matches, no row comes back and Save throws
' before any local setting is touched. After the database step, printer, device, booking and
' similar values go to My.Settings, which is saved, and UpdateSharedProperties runs last.
Imports System.Drawing
Imports System.ComponentModel

Partial Public Class Setup
    Implements INotifyPropertyChanged

#Region "Save"

    ''' <summary>
    ''' Writes the database row first and the local settings second. An exception from the database
    ''' step, including the concurrency warning, therefore leaves My.Settings unchanged. A failure
    ''' in the local part comes after the row is already committed. The fields read here must
    ''' already hold their final values, because nothing is re-read between the two steps.
    ''' </summary>
    Sub Save()
        ' The connection string comes from PELLANOR.Database.CurrentDatabase. One connection
        ' carries whichever of the two statements runs. It is closed after the statement or just
        ' before the concurrency exception is thrown.
        Dim cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
        cn.Open()
        ' A single command holds every parameter, and both SQL texts below use the same names. For
        ' that reason all parameters are added before the insert/update branch. A name used in the
        ' SQL but never added here makes SQL Server reject the statement, so a new column needs a
        ' parameter here plus entries in the INSERT column list, the VALUES list and the UPDATE
        ' SET list.
        Dim cm As SqlClient.SqlCommand = cn.CreateCommand

        ' Both image parameters get the Image type up front, so DBNull.Value can be sent to an
        ' image column. A parameter whose type is inferred only from DBNull would not carry the
        ' image type.
        cm.Parameters.Add("Logo", SqlDbType.Image)
        cm.Parameters.Add("DistributorLogo", SqlDbType.Image)

        ' A Nothing logo clears the Logo column instead of keeping the old picture.
        If mLogo Is Nothing Then
            cm.Parameters("Logo").Value = DBNull.Value
        Else
            ' The logo goes to the database as the byte array returned by
            ' ResizeImageAndReturnByteArray with 840 and 240. The local logo further down uses the
            ' same call and arguments, so both copies go through identical processing.
            cm.Parameters("Logo").Value = PELLANOR.Tools.ResizeImageAndReturnByteArray(mLogo, 840, 240, True, False)
        End If
        ' The distributor logo has no conversion step; whatever mDistributorLogo holds is the
        ' value the image parameter sends.
        If mDistributorLogo Is Nothing Then
            cm.Parameters("DistributorLogo").Value = DBNull.Value
        Else
            cm.Parameters("DistributorLogo").Value = mDistributorLogo
        End If
        ' From here on AddWithValue infers each SQL type from the .NET type of the value. For
        ' example, a String is sent as nvarchar and a Boolean as bit. Changing a field's .NET type
        ' therefore changes the type sent to the column.
        cm.Parameters.AddWithValue("Name", mName)
        cm.Parameters.AddWithValue("MailingAddress", mMailingAddress)
        cm.Parameters.AddWithValue("MailingZip", mMailingZip)
        cm.Parameters.AddWithValue("MailingCity", mMailingCity)
        ' Setting Size to 50 limits how much of the string SqlClient sends. A 63-character
        ' visiting address arrives as its first 50 characters, with no error.
        cm.Parameters.AddWithValue("VisitingAddress", mVisitingAddress).Size = 50
        cm.Parameters.AddWithValue("VisitingZip", mVisitingZip)
        cm.Parameters.AddWithValue("VisitingCity", mVisitingCity)
        cm.Parameters.AddWithValue("Telephone", mTelephone)
        cm.Parameters.AddWithValue("Telefax", mTelefax)
        cm.Parameters.AddWithValue("CompanyNo", mCompanyNo)
        cm.Parameters.AddWithValue("CashCustomer", mCashCustomer)
        cm.Parameters.AddWithValue("CashAccount", mCashAccount)
        cm.Parameters.AddWithValue("CashWithDrawalAccount", mCashWithdrawalAccount)
        cm.Parameters.AddWithValue("ShowEmployeeOnDailyStatistics", mShowEmployeeOnDailyStatistics)
        cm.Parameters.AddWithValue("RoundingAccount", mRoundingAccount)
        cm.Parameters.AddWithValue("ReturnAccount", mReturnAccount)
        cm.Parameters.AddWithValue("AutoCompleteSale", mAutoCompleteSale)
        cm.Parameters.AddWithValue("BankAccount", mBankAccount)
        cm.Parameters.AddWithValue("GiftAccount", mGiftAccount)
        cm.Parameters.AddWithValue("MaintenancePassword", mMaintenancePassword)
        cm.Parameters.AddWithValue("AskReference", mAskReference)
        ' A few values are read through properties such as ShowAllParkedOrders,
        ' AlternativePriceName and StandardLabelType rather than m-prefixed fields. Any logic in
        ' those getters applies to what gets stored.
        cm.Parameters.AddWithValue("ShowAllParkedOrders", ShowAllParkedOrders)
        cm.Parameters.AddWithValue("PickingListWhenParked", mPickingListWhenParked)
        cm.Parameters.AddWithValue("BackupPath", mBackupPath)
        cm.Parameters.AddWithValue("WebFtpServer", mWebFtpServer)
        cm.Parameters.AddWithValue("WebFtpUser", mWebFtpUser)
        cm.Parameters.AddWithValue("WebFtpPassword", mWebFtpPassword)
        cm.Parameters.AddWithValue("ShowReducedVatButton", mShowReducedVatButton)
        cm.Parameters.AddWithValue("ShowCashOrdersOfTodayButton", mShowCashOrdersOfTodayButton)
        cm.Parameters.AddWithValue("SelviFenDifferenceAccount", mSelviFenDifferenceAccount)
        cm.Parameters.AddWithValue("StandardAccountingBankAccount", mStandardAccountingBankAccount)
        cm.Parameters.AddWithValue("ShowGiftAmount", mShowGiftAmount)
        cm.Parameters.AddWithValue("ShowReturnAmount", mShowReturnAmount)
        cm.Parameters.AddWithValue("ShowAlternativePrice", mShowAlternativePrice)
        cm.Parameters.AddWithValue("AlternativePriceName", AlternativePriceName)
        cm.Parameters.AddWithValue("AccountingJournalType", mAccountingJournalType)
        cm.Parameters.AddWithValue("AccountantEmail", mAccountantEmail)
        ' The AccountingJournalPath column gets mDefaultAccountingJournalPath. The local
        ' AccountingJournalPath setting gets the separate mAccountingJournalPath, so the shared
        ' and per-installation paths can differ.
        cm.Parameters.AddWithValue("AccountingJournalPath", mDefaultAccountingJournalPath)
        ' The Email column is filled from mDefaultEmail, not from a field named like the column.
        cm.Parameters.AddWithValue("Email", mDefaultEmail)
        cm.Parameters.AddWithValue("ShowAlternativesButton", mShowAlternativesButton)
        cm.Parameters.AddWithValue("CountedCashVerifyLimit", mCountedCashVerifyLimit)
        cm.Parameters.AddWithValue("LicenceNo", mLicenceNo)
        cm.Parameters.AddWithValue("Users", mUsers)
        cm.Parameters.AddWithValue("ExpireDate", mExpireDate)
        cm.Parameters.AddWithValue("LicenceCode", mLicenceCode)
        cm.Parameters.AddWithValue("StandardLabelType", StandardLabelType)
        ' The department value is whatever ISNullID returns for the mStandardDepartment object and
        ' its ID field. In both statements @StandardDepartmentId feeds the column
        ' StandardDepartment, so the parameter name and column name differ.
        cm.Parameters.AddWithValue("StandardDepartmentID", PELLANOR.ObjectBase.ISNullID(mStandardDepartment, mStandardDepartmentID))

        cm.Parameters.AddWithValue("AdminPassword", mAdminPassword)
        cm.Parameters.AddWithValue("HiddenSelviFen", mHiddenSelviFen)
        cm.Parameters.AddWithValue("DoNotMergeOrderLines", mDoNotMergeOrderLines)
        cm.Parameters.AddWithValue("SizeName", SizeName)
        cm.Parameters.AddWithValue("ColorName", ColorName)
        cm.Parameters.AddWithValue("MaxNextArtNo", mMaxNextArtNo)
        cm.Parameters.AddWithValue("NextCashJournalNo", mNextCashJournalNo)
        cm.Parameters.AddWithValue("NextCashSpecificationNo", mNextCashSpecificationNo)
        cm.Parameters.AddWithValue("NextInvoiceJournalNo", mNextInvoiceJournalNo)
        cm.Parameters.AddWithValue("NextInvoiceNo", mNextInvoiceNo)
        cm.Parameters.AddWithValue("Version", mVersion)
        cm.Parameters.AddWithValue("AskRecalc", mAskRecalc)
        cm.Parameters.AddWithValue("WebSyncLayout", mWebSyncLayout)
        cm.Parameters.AddWithValue("WebImages", mWebImages)
        cm.Parameters.AddWithValue("Field1OrderForm", mField1OrderForm)
        cm.Parameters.AddWithValue("DisplayWelcomeLine1", mDisplayWelcomeLine1)
        cm.Parameters.AddWithValue("DisplayWelcomeLine2", mDisplayWelcomeLine2)
        cm.Parameters.AddWithValue("BackupEmail", mBackupEmail)
        cm.Parameters.AddWithValue("GiftCardArticleID", mGiftCardArticleID)
        cm.Parameters.AddWithValue("InvoiceFeeAmount", mInvoiceFeeAmount)
        cm.Parameters.AddWithValue("InvoiceFeeAccount", mInvoiceFeeAccount)
        ' Nothing is passed as the object argument, so only mInvoiceFeeVatID decides the value.
        ' The same pattern is used for PrePaymentArticleID, ShippingMethodId and
        ' CentralizedGiftCardArticleID.
        cm.Parameters.AddWithValue("InvoiceFeeVatID", IsNullIDDb(Nothing, mInvoiceFeeVatID))
        cm.Parameters.AddWithValue("IBAN", mIBAN)
        cm.Parameters.AddWithValue("BIC", mBIC)
        cm.Parameters.AddWithValue("VoucherTypeInvoice", mVoucherTypeInvoice)
        cm.Parameters.AddWithValue("VoucherTypeGeneral", mVoucherTypeGeneral)
        cm.Parameters.AddWithValue("SelviFenPassword", mSelviFenPassword)
        cm.Parameters.AddWithValue("VoucherTypeCreditNote", mVoucherTypeCreditNote)
        cm.Parameters.AddWithValue("ExternalUsers", mExternalUsers)
        cm.Parameters.AddWithValue("ReceiveArticles", mReceiveArticles)
        cm.Parameters.AddWithValue("LicenceCode2", mLicenceCode2)
        ' LoginName stores the result of CombineLoginNameAndColors, not a single field. Whatever
        ' that member builds is what the column holds.
        cm.Parameters.AddWithValue("LoginName", CombineLoginNameAndColors)
        ' OrderTemplateID in the database comes from mStdOrderTemplateID. The local
        ' OrderTemplateID setting further down comes from mOrderTemplateID; the two are separate
        ' values.
        cm.Parameters.AddWithValue("OrderTemplateID", mStdOrderTemplateID)
        cm.Parameters.AddWithValue("DistributorName", mDistributorName)
        cm.Parameters.AddWithValue("DistributorWeb", mDistributorWeb)
        cm.Parameters.AddWithValue("DistributorEmail", mDistributorEmail)
        cm.Parameters.AddWithValue("DistributorPhone", mDistributorPhone)
        cm.Parameters.AddWithValue("PostVat", mPostVat)
        cm.Parameters.AddWithValue("Name2", mName2)
        cm.Parameters.AddWithValue("CompanyEmail", mCompanyEmail)
        cm.Parameters.AddWithValue("CompanyWeb", mCompanyWeb)
        cm.Parameters.AddWithValue("KodabasCustomerNo", mKadabasCustomerNo)
        cm.Parameters.AddWithValue("KodabasPassword", mKodabasPassword)
        cm.Parameters.AddWithValue("KodabasPath", mKodabasPath)
        cm.Parameters.AddWithValue("ReminderFormat", mReminderFormat)
        cm.Parameters.AddWithValue("ReminderEmail", mReminderEmail)
        cm.Parameters.AddWithValue("MainCompanyConString", mMainCompanyConString)
        cm.Parameters.AddWithValue("AutomaticInvoiceFee", mAutomaticInvoiceFee)
        cm.Parameters.AddWithValue("InvoiceFeeThreshold", mInvoiceFeeThreshold)
        cm.Parameters.AddWithValue("GiftCardThreshold", mGiftCardThreshold)
        cm.Parameters.AddWithValue("ResourcesInUse", mResourcesInUse)
        cm.Parameters.AddWithValue("VerifyUpdateDepProAcObj", mVerifyUpdateDepProAcObj)
        cm.Parameters.AddWithValue("ReminderUsername", mReminderUsername)
        cm.Parameters.AddWithValue("OfficeSupplyUrl", mOfficeSupplyUrl)
        cm.Parameters.AddWithValue("AlternativesInPlInfo", mAlternativesInPlInfo)
        cm.Parameters.AddWithValue("BackupAfterSelvifen", mBackupAfterSelvifen)
        cm.Parameters.AddWithValue("ArticlesFromCashPassword", mArticlesFromCashPassword)
        cm.Parameters.AddWithValue("BackupFTPServer", mBackupFTPServer)
        cm.Parameters.AddWithValue("BackupFTPCatalog", mBackupFTPCatalog)
        cm.Parameters.AddWithValue("BackupFTPUser", mBackupFTPUser)
        cm.Parameters.AddWithValue("BackupFTPPsw", mBackupFTPPsw)
        cm.Parameters.AddWithValue("BackupFTPPort", mBackupFTPPort)

        cm.Parameters.AddWithValue("RequireFullPayment", mRequireFullPayment)
        cm.Parameters.AddWithValue("PrePaymentArticleID", IsNullIDDb(Nothing, mPrePaymentArticleID))
        cm.Parameters.AddWithValue("PrePaymentText", mPrePaymentText)
        cm.Parameters.AddWithValue("PrePayedText", mPrePayedText)
        cm.Parameters.AddWithValue("OrderClearPassword", mOrderClearPassword)
        cm.Parameters.AddWithValue("RefundNoteLimit", mRefundNoteLimit)
        ' Here the object mArticleLabelLayout is passed together with its ID, unlike the
        ' IsNullIDDb calls that pass Nothing, so the object can influence the stored ID.
        cm.Parameters.AddWithValue("ArticleLabelLayoutId", PELLANOR.ObjectBase.IsNullIDDB(mArticleLabelLayout, mArticleLabelLayoutId))
        cm.Parameters.AddWithValue("InitInvoiceDate", InitInvoiceDate)
        cm.Parameters.AddWithValue("NewSaveGetButton", mNewSaveGetButton)
        cm.Parameters.AddWithValue("ReducedVatName", ReducedVatName)

        cm.Parameters.AddWithValue("ITUOperator", mITUOperator)
        cm.Parameters.AddWithValue("ReminderPassword", mReminderPassword)
        cm.Parameters.AddWithValue("PostDepartment", mPostDepartment)
        cm.Parameters.AddWithValue("AccountingJournalPassword", mAccountingJournalPassword)
        cm.Parameters.AddWithValue("AccountingJournalUsername", mAccountingJournalUsername)
        cm.Parameters.AddWithValue("ShippingMethodId", IsNullIDDb(Nothing, mShippingMethodId))
        cm.Parameters.AddWithValue("AccountingJournalAgreementNo", mAccountingJournalAgreementNo)
        cm.Parameters.AddWithValue("MinNextArtNo", mMinNextArtNo)
        cm.Parameters.AddWithValue("CashMachineAccount", mCashMachineAccount)
        cm.Parameters.AddWithValue("BestsellerPath", BestsellerPath)
        cm.Parameters.AddWithValue("BestsellerServer", BestsellerServer)
        cm.Parameters.AddWithValue("BestSellerUsername", BestSellerUsername)
        cm.Parameters.AddWithValue("BestSellerPassword", BestSellerPassword)
        cm.Parameters.AddWithValue("BestSellerCatalog", BestSellerCatalog)
        cm.Parameters.AddWithValue("BestSellerPort", BestSellerPort)
        cm.Parameters.AddWithValue("NoOrderdocumentsCashOrder", NoOrderdocumentsCashOrder)
        cm.Parameters.AddWithValue("NextWebJournalNo", mNextWebJournalNo)
        cm.Parameters.AddWithValue("DashboardCode", DashboardCode)
        ' Restricted length (classification problems)
        cm.Parameters.AddWithValue("CompanyInfo", Left(CompanyInfo, 5000))
        cm.Parameters.AddWithValue("CentralizedGiftCardArticleID", IsNullIDDb(Nothing, CentralizedGiftCardId))
        cm.Parameters.AddWithValue("IncludeInvoiceCustomerDiscount", IncludeInvoiceCustomerDiscount)
        cm.Parameters.AddWithValue("InfoPageUrl", InfoPageUrl)
        cm.Parameters.AddWithValue("LightVersion", LightVersion)
        cm.Parameters.AddWithValue("NoEplToCount", NoEplToCount)
        cm.Parameters.AddWithValue("InvoiceFeeFreeAccount", InvoiceFeeFreeAccount)
        cm.Parameters.AddWithValue("DeliveredOrderTemplateId", DeliveredOrderTemplateId)
        cm.Parameters.AddWithValue("ALTALIOService", ALTALIOService)
        cm.Parameters.AddWithValue("Waiters", Waiters)
        cm.Parameters.AddWithValue("SentToBookingAccount", SentToBookingAccount)
        ' The literal mCash_Account is the parameter name and the column name in both statements.
        ' Renaming the VB field does not change the SQL, and the string must keep matching the
        ' column.
        cm.Parameters.AddWithValue("mCash_Account", mCash_Account)
        cm.Parameters.AddWithValue("Gln", Gln)
        cm.Parameters.AddWithValue("ExtraAccount", ExtraAccount)
        cm.Parameters.AddWithValue("BankInterimAccount", BankInterimAccount)

        ' These four parameters set their SQL type explicitly instead of letting AddWithValue
        ' infer it, so the three Boolean-style values are always sent as bit.
        cm.Parameters.Add("ApproveSelvifens", SqlDbType.Bit).Value = ApproveSelvifens
        cm.Parameters.Add("ProVersion", SqlDbType.Bit).Value = mProVersion
        ' VarChar sends LicenceCode3 as non-Unicode text, unlike the strings above, which
        ' AddWithValue sends as nvarchar.
        cm.Parameters.Add("LicenceCode3", SqlDbType.VarChar).Value = mLicenceCode3
        cm.Parameters.Add("AutoItuReconciliation", SqlDbType.Bit).Value = AutoItuReconciliation

        ' mID of 0 marks a setup not yet stored. Any other value is treated as the SetupID of an
        ' existing row to update.
        If mID = 0 Then ' new
            ' The column list and the VALUES list pair up by position, so a new column must sit at
            ' the same position in both. OUTPUT returns the generated SetupId and the starting
            ' RowVersion in the same round trip, and no separate select is needed.
            cm.CommandText = "Insert into setup (Name,MailingAddress,MailingZip,MailingCity,VisitingAddress,VisitingZip,VisitingCity" &
                ",Telephone,Telefax,CompanyNo,Logo,CashCustomer, CashAccount,CashWithDrawalAccount,ShowEmployeeOnDailyStatistics, " &
                "RoundingAccount, ReturnAccount, AutoCompleteSale, BankAccount, GiftAccount, MaintenancePassword, AskReference" &
                ", ShowAllParkedOrders, PickingListWhenParked, BackupPath, WebFtpServer, WebFtpUser, WebFtpPassword, ShowReducedVatButton" &
                ", ShowCashOrdersOfTodayButton, SelviFenDifferenceAccount, StandardAccountingBankAccount" &
                ",ShowGiftAmount, ShowReturnAmount, ShowAlternativePrice, AlternativePriceName, AccountingJournalType, AccountantEmail" &
                ", AccountingJournalPath, Email, ShowAlternativesButton, " &
                "CountedCashVerifyLimit, LicenceNo, Users, ExpireDate, LicenceCode, StandardLabelType, StandardDepartment, AdminPassword" &
                ", HiddenSelviFen, DoNotMergeOrderLines, SizeName, ColorName, MaxNextArtNo, NextCashJournalNo" &
                ", NextCashSpecificationNo, NextInvoiceJournalNo, NextInvoiceNo, Version, AskRecalc, WebSyncLayout, WebImages" &
                ", Field1OrderForm, DisplayWelcomeLine1, DisplayWelcomeLine2, BackupEmail, GiftCardArticleID, InvoiceFeeAmount, InvoiceFeeAccount" &
                ", InvoiceFeeVatID, IBAN, BIC, VoucherTypeInvoice, VoucherTypeGeneral, SelviFenPassword, VoucherTypeCreditNote" &
                ", ExternalUsers, ReceiveArticles, LicenceCode2, LoginName, OrderTemplateID, DistributorLogo, DistributorName, DistributorWeb, DistributorEmail, DistributorPhone" &
                ", PostVat, Name2, CompanyEmail, CompanyWeb, KodabasCustomerNo, KodabasPassword, KodabasPath, ReminderFormat" &
                ", ReminderEmail, MainCompanyConString, AutomaticInvoiceFee, InvoiceFeeThreshold, GiftCardThreshold, ResourcesInUse" &
                ", VerifyUpdateDepProAcObj, ReminderUsername, OfficeSupplyUrl, AlternativesInPlInfo, BackupAfterSelvifen, ArticlesFromCashPassword" &
                ", BackupFTPServer, BackupFTPCatalog, BackupFTPUser, BackupFTPPsw, BackupFTPPort, RequireFullPayment, " &
                "PrePaymentArticleID, PrePaymentText, PrePayedText, OrderClearPassword, RefundNoteLimit, ArticleLabelLayoutId, InitInvoiceDate, NewSaveGetButton, ReducedVatName" &
                ", ITUOperator, ReminderPassword, PostDepartment, AccountingJournalPassword, AccountingJournalUsername, ShippingMethodId, AccountingJournalAgreementNo" &
                ", MinNextArtNo, CashMachineAccount, BestsellerPath, BestsellerServer, BestSellerUsername, BestSellerPassword, BestSellerCatalog, BestSellerPort" &
                ", NoOrderdocumentsCashOrder, NextWebJournalNo, DashboardCode, CompanyInfo, CentralizedGiftCardArticleID, IncludeInvoiceCustomerDiscount" &
                ", InfoPageUrl, LightVersion, NoEplToCount, InvoiceFeeFreeAccount, DeliveredOrderTemplateId, ALTALIOService" &
                ", Waiters, SentToBookingAccount, mCash_Account, Gln, ExtraAccount, BankInterimAccount, ApproveSelvifens, ProVersion, LicenceCode3, AutoItuReconciliation) output inserted.SetupId, inserted.RowVersion values (@Name" &
                ",@MailingAddress,@MailingZip,@MailingCity,@VisitingAddress,@VisitingZip,@VisitingCity,@Telephone,@Telefax,@CompanyNo,@Logo,@CashCustomer,@CashAccount,@CashWithDrawalAccount" &
                ",@ShowEmployeeOnDailyStatistics, @RoundingAccount, @ReturnAccount, @AutoCompleteSale, @BankAccount, @GiftAccount, @MaintenancePassword, @AskReference, @ShowAllParkedOrders" &
                ", @PickingListWhenParked, @BackupPath, @WebFtpServer, @WebFtpUser, @WebFtpPassword, @ShowReducedVatButton, @ShowCashOrdersOfTodayButton" &
                ", @SelviFenDifferenceAccount, @StandardAccountingBankAccount, @ShowGiftAmount, @ShowReturnAmount, @ShowAlternativePrice" &
                ", @AlternativePriceName, @AccountingJournalType, @AccountantEmail, @AccountingJournalPath, @Email, @ShowAlternativesButton" &
                ", @CountedCashVerifyLimit, @LicenceNo, @Users, @ExpireDate, @LicenceCode, @StandardLabelType, @StandardDepartmentId, @AdminPassword" &
                ", @HiddenSelviFen, @DoNotMergeOrderLines, @SizeName, @ColorName, @MaxNextArtNo, @NextCashJournalNo, @NextCashSpecificationNo" &
                ", @NextInvoiceJournalNo, @NextInvoiceNo, @Version, @AskRecalc, @WebSyncLayout, @WebImages, @Field1OrderForm, @DisplayWelcomeLine1" &
                ", @DisplayWelcomeLine2, @BackupEmail, @GiftCardArticleID, @InvoiceFeeAmount, @InvoiceFeeAccount, @InvoiceFeeVatID, @IBAN, @BIC" &
                ", @VoucherTypeInvoice, @VoucherTypeGeneral, @SelviFenPassword, @VoucherTypeCreditNote, @ExternalUsers, @ReceiveArticles" &
                ", @LicenceCode2, @LoginName, @OrderTemplateID, @DistributorLogo, @DistributorName, @DistributorWeb, @DistributorEmail, @DistributorPhone, @PostVat" &
                ", @Name2, @CompanyEmail, @CompanyWeb, @KodabasCustomerNo, @KodabasPassword, @KodabasPath, @ReminderFormat" &
                ", @ReminderEmail, @MainCompanyConString, @AutomaticInvoiceFee, @InvoiceFeeThreshold, @GiftCardThreshold, @ResourcesInUse" &
                ", @VerifyUpdateDepProAcObj, @ReminderUsername, @OfficeSupplyUrl, @AlternativesInPlInfo, @BackupAfterSelvifen, @ArticlesFromCashPassword" &
                ", @BackupFTPServer, @BackupFTPCatalog, @BackupFTPUser, @BackupFTPPsw, @BackupFTPPort, @RequireFullPayment, @PrePaymentArticleID" &
                ", @PrepaymentText, @PrePayedText, @OrderClearPassword, @RefundNoteLimit, @ArticleLabelLayoutId, @InitInvoiceDate, @NewSaveGetButton, @ReducedVatName" &
                ", @ITUOperator, @ReminderPassword, @PostDepartment, @AccountingJournalPassword, @AccountingJournalUsername, @ShippingMethodId, @AccountingJournalAgreementNo" &
                ", @MinNextArtNo, @CashMachineAccount, @BestsellerPath, @BestsellerServer, @BestSellerUsername, @BestSellerPassword, @BestSellerCatalog, @BestSellerPort" &
                ", @NoOrderdocumentsCashOrder, @NextWebJournalNo, @DashboardCode, @CompanyInfo, @CentralizedGiftCardArticleID, @IncludeInvoiceCustomerDiscount" &
                ", @InfoPageUrl, @LightVersion, @NoEplToCount, @InvoiceFeeFreeAccount, @DeliveredOrderTemplateId, @ALTALIOService" &
                ", @Waiters, @SentToBookingAccount, @mCash_Account, @Gln, @ExtraAccount, @BankInterimAccount, @ApproveSelvifens, @ProVersion, @LicenceCode3, @AutoItuReconciliation)"
            ' ExecuteReader is used because the OUTPUT clause yields a row with two columns,
            ' SetupId and RowVersion.
            Using dr As SqlClient.SqlDataReader = cm.ExecuteReader
                ' Inserting one row produces one OUTPUT row, and Read moves onto it before the
                ' values are taken.
                dr.Read()
                ' Storing the new id sends the next Save call down the update branch. GetInt32
                ' expects SetupId to come back as an int.
                mID = dr.GetInt32(0)
                ' The RowVersion is kept as the object read from the reader and sent back
                ' unchanged as @RowVersion on the next update.
                mRowVersion = dr(1)
            End Using
        Else
            ' SetupID and RowVersion are added only in this branch, because the INSERT text does
            ' not reference them.
            cm.Parameters.AddWithValue("SetupID", mID)
            cm.Parameters.AddWithValue("RowVersion", mRowVersion)
            ' The WHERE clause matches only while the row still has the RowVersion this object
            ' last read or wrote. Example: this object holds version A, another client saves and
            ' the row becomes version B. This UPDATE then matches no row, so OUTPUT yields no row
            ' and nothing is changed.
            cm.CommandText = "update setup set Name=@name, MailingAddress=@MailingAddress, MailingZip=@MailingZip" &
                ", MailingCity=@MailingCity, VisitingAddress=@VisitingAddress, VisitingZip=@VisitingZip, VisitingCity=@VisitingCity" &
                ", Telephone=@Telephone, Telefax=@Telefax, CompanyNo=@CompanyNo, Logo=@Logo, CashCustomer=@CashCustomer" &
                ", CashAccount=@CashAccount, CashWithDrawalAccount=@CashWithDrawalAccount, ShowEmployeeOnDailyStatistics=@ShowEmployeeOnDailyStatistics" &
                ", RoundingAccount=@RoundingAccount, ReturnAccount=@ReturnAccount, AutoCompleteSale=@AutoCompleteSale" &
                ", BankAccount=@BankAccount, GiftAccount=@GiftAccount, MaintenancePassword=@Maintenancepassword, AskReference=@AskReference" &
                ", ShowAllParkedOrders=@ShowAllParkedOrders, PickingListWhenParked=@PickingListWhenParked, BackupPath=@BackupPath" &
                ", WebFtpServer=@WebFtpServer, WebFtpUser=@WebFtpUser, WebFtpPassword=@WebFtpPassword, ShowReducedVatButton=@ShowReducedVatButton" &
                ", ShowCashOrdersOfTodayButton=@ShowCashOrdersOfTodayButton, SelviFenDifferenceAccount=@SelviFenDifferenceAccount" &
                ", StandardAccountingBankAccount=@StandardAccountingBankAccount" &
                ", ShowGiftAmount=@ShowGiftAmount, ShowReturnAmount=@ShowReturnAmount, ShowAlternativePrice=@ShowAlternativePrice, AlternativePriceName=@AlternativePriceName" &
                ", AccountingJournalType=@AccountingJournalType, AccountantEmail=@AccountantEmail, AccountingJournalPath=@AccountingJournalPath, Email=@Email" &
                ", ShowAlternativesButton=@ShowAlternativesButton, " &
                "CountedCashVerifyLimit=@CountedCashVerifyLimit, LicenceNo=@LicenceNo, Users=@Users, ExpireDate=@ExpireDate, LicenceCode=@LicenceCode" &
                ", StandardLabelType=@StandardLabelType, StandardDepartment=@StandardDepartmentId" &
                ", AdminPassword=@AdminPassword, HiddenSelviFen=@HiddenSelviFen, DoNotMergeOrderLines=@DoNotMergeOrderLines" &
                ", SizeName=@SizeName, ColorName=@ColorName, MaxNextArtNo=@MaxNextArtNo, NextCashJournalNo=@NextCashJournalNo" &
                ", NextCashSpecificationNo=@NextCashSpecificationNo, NextInvoiceJournalNo=@NextInvoiceJournalNo, NextInvoiceNo=@NextInvoiceNo" &
                ", Version=@Version, AskRecalc=@AskRecalc, WebSyncLayout=@WebSyncLayout, WebImages=@WebImages, Field1OrderForm=@Field1OrderForm" &
                ", DisplayWelcomeLine1=@DisplayWelcomeLine1, DisplayWelcomeLine2=@DisplayWelcomeLine2, BackupEmail=@BackupEmail, GiftCardArticleID=@GiftCardArticleID" &
                ", InvoiceFeeAmount=@InvoiceFeeAmount, InvoiceFeeAccount=@InvoiceFeeAccount, InvoiceFeeVatID=@InvoiceFeeVatID" &
                ", IBAN=@IBAN, BIC=@BIC, VoucherTypeInvoice=@VoucherTypeInvoice, VoucherTypeGeneral=@VoucherTypeGeneral, SelviFenPassword=@SelviFenPassword, VoucherTypeCreditNote=@VoucherTypeCreditNote" &
                ", ExternalUsers=@ExternalUsers, ReceiveArticles=@ReceiveArticles, LicenceCode2=@LicenceCode2, LoginName=@loginName" &
                ", OrderTemplateID=@OrderTemplateID, DistributorLogo=@DistributorLogo, DistributorName=@DistributorName, DistributorWeb=@DistributorWeb" &
                ", DistributorEmail=@DistributorEmail, DistributorPhone=@DistributorPhone, PostVat=@PostVat, Name2=@Name2" &
                ", CompanyEmail=@CompanyEmail, CompanyWeb=@CompanyWeb, KodabasCustomerNo=@KodabasCustomerNo, KodabasPassword=@KodabasPassword" &
                ", KodabasPath=@KodabasPath, ReminderFormat=@ReminderFormat, ReminderEmail=@ReminderEmail, MainCompanyConString=@MainCompanyConString" &
                ", AutomaticInvoiceFee=@AutomaticInvoiceFee, InvoiceFeeThreshold=@InvoiceFeeThreshold, GiftCardThreshold=@GiftCardThreshold" &
                ", ResourcesInUse=@ResourcesInUse, VerifyUpdateDepProAcObj=@VerifyUpdateDepProAcObj" &
                ", ReminderUsername=@ReminderUsername, OfficeSupplyUrl=@OfficeSupplyUrl, AlternativesInPlInfo=@AlternativesInPlInfo" &
                ", BackupAfterSelvifen=@BackupAfterSelvifen, ArticlesFromCashPassword=@ArticlesFromCashPassword, BackupFTPServer=@BackupFTPServer" &
                ", BackupFTPCatalog=@BackupFTPCatalog, BackupFTPUser=@BackupFTPUser, BackupFTPPsw=@BackupFTPPsw, BackupFTPPort=@BackupFTPPort, RequireFullPayment=@RequireFullPayment" &
                ", PrePaymentArticleID=@PrePaymentArticleID, PrePaymentText=@PrePaymentText, PrePayedText=@PrePayedText, OrderClearPassword=@OrderClearPassword" &
                ", RefundNoteLimit=@RefundNoteLimit, ArticleLabelLayoutId=@ArticleLabelLayoutId, InitInvoiceDate=@InitInvoiceDate" &
                ", NewSaveGetButton=@NewSaveGetButton, ReducedVatName=@ReducedVatName" &
                ", ITUOperator=@ITUOperator, ReminderPassword=@ReminderPassword, PostDepartment=@PostDepartment" &
                ", AccountingJournalPassword=@AccountingJournalPassword, AccountingJournalUsername=@AccountingJournalUsername, ShippingMethodId=@ShippingMethodId" &
                ", AccountingJournalAgreementNo=@AccountingJournalAgreementNo, MinNextArtNo=@MinNextArtNo, CashMachineAccount=@CashMachineAccount" &
                ", BestsellerPath=@BestsellerPath, BestsellerServer=@BestsellerServer, BestSellerUsername=@BestSellerUsername, BestSellerPassword=@BestSellerPassword" &
                ", BestSellerCatalog=@BestSellerCatalog, BestSellerPort=@BestSellerPort, NoOrderdocumentsCashOrder=@NoOrderdocumentsCashOrder" &
                ", NextWebJournalNo=@NextWebJournalNo, DashboardCode=@DashboardCode, CompanyInfo=@CompanyInfo, CentralizedGiftCardArticleID=@CentralizedGiftCardArticleID" &
                ", IncludeInvoiceCustomerDiscount=@IncludeInvoiceCustomerDiscount, InfoPageUrl=@InfoPageUrl, LightVersion=@LightVersion" &
                ", NoEplToCount=@NoEplToCount, InvoiceFeeFreeAccount=@InvoiceFeeFreeAccount, DeliveredOrderTemplateId=@DeliveredOrderTemplateId, ALTALIOService=@ALTALIOService" &
                ", Waiters=@Waiters, SentToBookingAccount=@SentToBookingAccount, mCash_Account=@mCash_Account, Gln=@Gln, ExtraAccount=@ExtraAccount, BankInterimAccount=@BankInterimAccount, ApproveSelvifens=@ApproveSelvifens, ProVersion=@ProVersion, LicenceCode3=@LicenceCode3, AutoItuReconciliation=@AutoItuReconciliation" &
                " output inserted.RowVersion where SetupID=@SetupID and RowVersion=@RowVersion"

            ' ExecuteScalar returns the first column of the first result row, here the new
            ' RowVersion. It returns Nothing when the UPDATE matched no row.
            Dim n As Object = cm.ExecuteScalar
            If n Is Nothing Then
                ' The connection is closed here because the throw skips the Close that follows the
                ' branch.
                cn.Close()
                ' The WarningException takes the localized message with "Oppsett" as its format
                ' argument. The method exits here, so no local setting is written and
                ' UpdateSharedProperties is not called.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, "Oppsett"))
            Else
                ' The new RowVersion becomes the expected version for the next save. Without it,
                ' the next save from this object would match no row.
                mRowVersion = n
            End If
        End If

        ' Database work ends here; everything below changes only this installation's settings.
        cn.Close()
        ' mLocalLogo is separate from mLogo and is kept only on this installation, as Base64 text
        ' in the Logo setting. A Nothing value clears the setting.
        If mLocalLogo Is Nothing Then
            My.Settings.Logo = Nothing
        Else
            ' Uses the same ResizeImageAndReturnByteArray arguments as the database logo, then
            ' encodes the bytes as Base64 so they fit a text setting.
            My.Settings.Logo = Convert.ToBase64String(PELLANOR.Tools.ResizeImageAndReturnByteArray(mLocalLogo, 840, 240, True, False))
        End If

        ' Each assignment below changes My.Settings only in memory; the values persist when
        ' My.Settings.Save runs near the end.
        My.Settings.InactivityTimer = InactivityTimer
        My.Settings.UseInternalEmail = UseInternalEmail
        My.Settings.ITUPopup = ITUPopup
        My.Settings.ItuAskExtra = ItuAskExtra
        My.Settings.SelfServiceOrderForm = SelfServiceOrderForm
        My.Settings.WebRegisterUrl = WebRegisterUrl
        My.Settings.WebregisterVersion = WebRegisterVersion
        My.Settings.WeightFactor = mWeightFactor
        My.Settings.WeightStartPos = mWeightStartPos
        My.Settings.WeightLength = mWeightLength
        My.Settings.WeightDecimalSeparator = mWeightDecimalSeparator
        My.Settings.WeightCommand = mWeightCommand
        My.Settings.CurrencyInUse = mCurrencyInUse
        My.Settings.CanEditOrderInfo = mCanEditOrderInfo
        My.Settings.FavouritesGroup = mFavouritesGroup
        ' The local template id comes from mOrderTemplateID, distinct from mStdOrderTemplateID
        ' written to the database OrderTemplateID column.
        My.Settings.OrderTemplateID = mOrderTemplateID
        ' The setting names ExstraPrinter1 to ExstraPrinter3 and ExtraPrinter4 to ExtraPrinter6
        ' are used exactly as spelled, and each must match its declared setting name.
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
        My.Settings.ITUInUse = mITUInUse
        My.Settings.ITUPort = mITUPort
        My.Settings.ITUBaudRate = mITUBaudRate
        My.Settings.DisplayInUse = mDisplayInUse
        My.Settings.DisplayPort = mDisplayPort
        My.Settings.DisplayBaudRate = mDisplayBaudRate
        My.Settings.DisplayWidth = DisplayWidth
        My.Settings.DisplayInitHexString = mDisplayInitHexString
        My.Settings.DisplayHomeHexString = mDisplayHomeHexString
        My.Settings.ShowExVat = mShowExVat
        My.Settings.ShowA4Button = mShowA4Button
        ' The department is resolved with ISNullID from the object and its ID, the same way the
        ' standard department is resolved for the database.
        My.Settings.DepartmentID = PELLANOR.ObjectBase.ISNullID(mDepartment, mDepartmentID)
        My.Settings.AutoOpenForm = mAutoOpenForm
        My.Settings.OrderImportFileName = mOrderImportFileName
        My.Settings.DisplayHandshake = mDisplayHandshake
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
        ' Clearing first means pairs removed from mBookingVatAccounts disappear, and repeated
        ' saves do not add duplicates.
        My.Settings.BookingVatAccounts.Clear()
        For Each kvp As KeyValuePair(Of Decimal, Integer) In mBookingVatAccounts
            ' Each pair is stored as key text, a comma, then value text. A key of 25 with value
            ' 2710 becomes "25,2710". The key text follows the Decimal's string conversion in the
            ' current culture.
            My.Settings.BookingVatAccounts.Add(kvp.Key & "," & kvp.Value)
        Next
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
        ' Each SMS password is stored as the result of PELLANOR.Encrypting.Encrypt, and each uses
        ' its own key string argument.
        My.Settings.SMSPassword = PELLANOR.Encrypting.Encrypt(mSMSPassword, "<SMS_PASSWORD_KEY>")
        My.Settings.SMSPasswordSelviFenReport = PELLANOR.Encrypting.Encrypt(mSMSPasswordSelviFenReport, "<SMS_REPORT_PASSWORD_KEY>")
        My.Settings.SMSNumbersSelviFenReport = mSMSNumbersSelviFenReport
        My.Settings.CashMachineType = mCashMachineType
        My.Settings.CashMachineConnectString = mCashMachineConString
        My.Settings.CustomerScreenImageCatalog = CustomerScreenImageCatalog
        My.Settings.CustomerScreenInterval = CustomerScreenInterval
        My.Settings.CustomerScreenNo = CustomerScreenNo
        My.Settings.WeightReadTimeout = WeightReadTimeout
        My.Settings.WeightReadRetries = WeightReadRetries
        ' The terminator and suffix are stored only in the HEX-named settings. Their plain-named
        ' counterparts are cleared on every save, so only the HEX forms carry a value afterwards.
        My.Settings.WeightReceiveTerminatorHEX = WeightReceiveTerminator
        My.Settings.WeightReceiveTerminator = String.Empty
        My.Settings.WeightSendSuffixHEX = WeightSendSuffix
        My.Settings.WeightSendSuffix = String.Empty
        My.Settings.ItuDriver = ItuDriver
        My.Settings.ItuProtocol = ItuProtocol
        My.Settings.ItuPassword = ItuPassword
        ' The ExchangeServer setting receives the ExchangeWSUrl property.
        My.Settings.ExchangeServer = ExchangeWSUrl
        My.Settings.ExchangeUser = ExchangeUser
        My.Settings.ExchangePassword = ExchangePassword
        ' Persists all the assignments above in one call; until this point they existed only in
        ' memory.
        My.Settings.Save()
        ' Runs only when the database statement and My.Settings.Save both finished without an
        ' exception, so it sees both stores already written.
        UpdateSharedProperties()
    End Sub

#End Region

End Class
