-- Tables of the DRANEVEX business classes (004_DRANEVEX), in SQL Server form, as the classes'
-- own Fetch/Save/Insert/Update SQL names them; loaded after db/003_pellanor.sql, whose Setup
-- table gets the columns of the setup screens here. Plainest working form: an IDENTITY key where
-- the classes read the new id back, every other column nullable.
CREATE TABLE [AcObjects] (
    [AcObjectID] int IDENTITY(1,1) PRIMARY KEY,
    [AcObjectNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ALTALIOLink] (
    [ALTALIOLinkId] int IDENTITY(1,1) PRIMARY KEY,
    [LicenceNo] int NULL DEFAULT 0,
    [Server] nvarchar(255) NULL,
    [Db] nvarchar(255) NULL,
    [GetCustomers] bit NULL DEFAULT 0,
    [LookupStock] bit NULL DEFAULT 0,
    [CustomerVersion] nvarchar(255) NULL
);
CREATE TABLE [ArticleAdditionLines] (
    [ArticleAdditionLineId] int IDENTITY(1,1) PRIMARY KEY,
    [ArticleAdditionId] int NULL,
    [ArticleId] int NULL,
    [ArticleGroup2Id] int NULL,
    [Price] decimal(18,4) NULL DEFAULT 0,
    [PriceType] int NULL DEFAULT 0,
    [Count] decimal(18,4) NULL DEFAULT 0,
    [ApplyFactor] bit NULL DEFAULT 0
);
CREATE TABLE [ArticleAdditions] (
    [ArticleAdditionId] int IDENTITY(1,1) PRIMARY KEY,
    [ArticleId] int NULL,
    [AdditionType] int NULL DEFAULT 0,
    [Info] nvarchar(max) NULL,
    [SortOrder] int NULL DEFAULT 0
);
CREATE TABLE [ArticleAlternatives] (
    [ArticleAlternativeID] int IDENTITY(1,1) PRIMARY KEY,
    [Alternative] nvarchar(255) NULL,
    [PriceChange] decimal(18,4) NULL DEFAULT 0,
    [ArticleID] int NULL
);
CREATE TABLE [ArticleCategories1] (
    [ArticleCategory1ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories10] (
    [ArticleCategory10ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories11] (
    [ArticleCategory11ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories12] (
    [ArticleCategory12ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories13] (
    [ArticleCategory13ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories2] (
    [ArticleCategory2ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories3] (
    [ArticleCategory3ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories4] (
    [ArticleCategory4ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories5] (
    [ArticleCategory5ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories6] (
    [ArticleCategory6ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories7] (
    [ArticleCategory7ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories8] (
    [ArticleCategory8ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleCategories9] (
    [ArticleCategory9ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ArticleGroup2s] (
    [ArticleGroup2ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [OrderLineRuleID] int NULL,
    [ArticleGroup2No] int NULL DEFAULT 0
);
CREATE TABLE [ArticleGroup3s] (
    [ArticleGroup3ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [ArticleGroup3No] int NULL DEFAULT 0
);
CREATE TABLE [ArticleGroupAlternatives] (
    [ArticleGroupAlternativeID] int IDENTITY(1,1) PRIMARY KEY,
    [Alternative] nvarchar(255) NULL,
    [PriceChange] decimal(18,4) NULL DEFAULT 0,
    [ArticleGroupID] int NULL
);
CREATE TABLE [ArticleImages] (
    [ArticleImageId] int IDENTITY(1,1) PRIMARY KEY,
    [ArticleId] int NULL,
    [ColorId] int NULL,
    [Picture] varbinary(max) NULL
);
CREATE TABLE [Articles] (
    [ArticleID] int IDENTITY(1,1) PRIMARY KEY,
    [ArticleNo] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [MainGroupID] int NULL,
    [SalesPrice] decimal(18,4) NULL DEFAULT 0,
    [PurchasePrice] decimal(18,4) NULL DEFAULT 0,
    [OfferPrice] decimal(18,4) NULL DEFAULT 0,
    [StartOfferPrice] datetime NULL,
    [StopOfferPrice] datetime NULL,
    [PackingCount] int NULL DEFAULT 0,
    [PurchaseCount] decimal(18,4) NULL DEFAULT 0,
    [SupplierID] int NULL,
    [SupplierArticleNo] nvarchar(255) NULL,
    [PostingGroupID] int NULL,
    [Freight] decimal(18,4) NULL DEFAULT 0,
    [AveragePurchasePrice] decimal(18,4) NULL DEFAULT 0,
    [SerialNumbers] int NULL DEFAULT 0,
    [NobbNo] nvarchar(255) NULL,
    [ProducerArticleNo] nvarchar(255) NULL,
    [StockControl] bit NULL DEFAULT 0,
    [UpdateOutPrice] bit NULL DEFAULT 0,
    [DoNotAskForPrice] bit NULL DEFAULT 0,
    [ExtraArticleID] int NULL,
    [Description] nvarchar(max) NULL,
    [WebStockLimit] decimal(18,4) NULL DEFAULT 0,
    [VisibleOnWeb] bit NULL DEFAULT 0,
    [SellAsComponents] bit NULL DEFAULT 0,
    [ArticleGroup2ID] int NULL,
    [PickingListPrinterType] int NULL DEFAULT 0,
    [AlternativePrice] decimal(18,4) NULL DEFAULT 0,
    [NoDiscount] bit NULL DEFAULT 0,
    [VatBase] int NULL DEFAULT 0,
    [LastUpdate] datetime NULL,
    [RowVersion] rowversion NULL,
    [SuggestedPrice] decimal(18,4) NULL DEFAULT 0,
    [ShowOrderLineInfo] bit NULL DEFAULT 0,
    [UseSizeColor] bit NULL DEFAULT 0,
    [Weight] decimal(18,4) NULL DEFAULT 0,
    [CountFromScale] bit NULL DEFAULT 0,
    [ReplacementArticleID] int NULL,
    [AlternativePrice2] decimal(18,4) NULL DEFAULT 0,
    [PrintLabels] int NULL DEFAULT 0,
    [ExcludeTurnover] bit NULL DEFAULT 0,
    [Status] int NULL DEFAULT 0,
    [ArticleGroup3ID] int NULL,
    [Coverage] decimal(18,4) NULL DEFAULT 0,
    [AskCostPrice] bit NULL DEFAULT 0,
    [AutoAlternatives] bit NULL DEFAULT 0,
    [ManufacturerID] int NULL,
    [ProductLineID] int NULL,
    [DepartmentID] int NULL,
    [ProjectID] int NULL,
    [AcObjectID] int NULL,
    [CurrencyID] int NULL,
    [CurrencyPurchasePrice] decimal(18,4) NULL DEFAULT 0,
    [StandardLocation] nvarchar(255) NULL,
    [DutyPercentage] decimal(18,4) NULL DEFAULT 0,
    [UnitID] int NULL,
    [ExternalLink] nvarchar(255) NULL,
    [FreightPercentage] decimal(18,4) NULL DEFAULT 0,
    [MinimumStock] decimal(18,4) NULL DEFAULT 0,
    [MaximumStock] decimal(18,4) NULL DEFAULT 0,
    [UsePrognosis] bit NULL DEFAULT 0,
    [TareWeight] decimal(18,4) NULL DEFAULT 0,
    [ExtraArticlePrice] nvarchar(255) NULL,
    [DescriptionToInfo] bit NULL DEFAULT 0,
    [ListPurchasePrice] decimal(18,4) NULL DEFAULT 0,
    [Name2] nvarchar(255) NULL,
    [Recommended] bit NULL DEFAULT 0,
    [Factor] decimal(18,4) NULL DEFAULT 0,
    [WebPurchaseType] int NULL DEFAULT 0,
    [WebArticleGroup1Id] int NULL,
    [WebArticleGroup2Id] int NULL,
    [WebArticleGroup3Id] int NULL,
    [PriceUnit] nvarchar(255) NULL,
    [PriceUnitAmount] decimal(18,4) NULL DEFAULT 0,
    [Volume] decimal(18,4) NULL DEFAULT 0,
    [HideWebIfEmpty] bit NULL DEFAULT 0,
    [WebShopPrice] decimal(18,4) NULL DEFAULT 0,
    [ArticleCategory1ID] int NULL,
    [ArticleCategory2ID] int NULL,
    [ArticleCategory3ID] int NULL,
    [ArticleCategory4ID] int NULL,
    [ArticleCategory5ID] int NULL,
    [ArticleCategory6ID] int NULL,
    [ArticleCategory7ID] int NULL,
    [ArticleCategory8ID] int NULL,
    [ArticleCategory9ID] int NULL,
    [ArticleCategory10ID] int NULL,
    [ArticleCategory11ID] int NULL,
    [ArticleCategory12ID] int NULL,
    [ArticleCategory13ID] int NULL,
    [Info1] nvarchar(max) NULL,
    [Info2] nvarchar(max) NULL,
    [Info3] nvarchar(max) NULL,
    [SplitComponent] bit NULL DEFAULT 0,
    [LimitOfferPrice] int NULL DEFAULT 0,
    [LoyaltyProgramId] int NULL,
    [NonStockItem] bit NULL DEFAULT 0,
    [PurchaseLeadTime] int NULL DEFAULT 0,
    [Price1] decimal(18,4) NULL DEFAULT 0,
    [Price2] decimal(18,4) NULL DEFAULT 0,
    [Price3] decimal(18,4) NULL DEFAULT 0,
    [Price4] decimal(18,4) NULL DEFAULT 0,
    [Price5] decimal(18,4) NULL DEFAULT 0,
    [Price6] decimal(18,4) NULL DEFAULT 0,
    [Price7] decimal(18,4) NULL DEFAULT 0,
    [Price8] decimal(18,4) NULL DEFAULT 0,
    [Price9] decimal(18,4) NULL DEFAULT 0,
    [Price10] decimal(18,4) NULL DEFAULT 0,
    [LoyaltyCardType] int NULL DEFAULT 0,
    [ShipmentType] int NULL DEFAULT 0,
    [ShipmentAmount] decimal(18,4) NULL DEFAULT 0,
    [Length] decimal(18,4) NULL DEFAULT 0,
    [Width] decimal(18,4) NULL DEFAULT 0,
    [Height] decimal(18,4) NULL DEFAULT 0,
    [HideOnInvoice] bit NULL DEFAULT 0,
    [CoverageWarning] decimal(18,4) NULL DEFAULT 0,
    [LocationId] int NULL,
    [HSArticleNo] nvarchar(255) NULL,
    [picture] varbinary(max) NULL
);
CREATE TABLE [ArticleStockLookups] (
    [ArticleStockLookupID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Phone] nvarchar(255) NULL,
    [Svr] nvarchar(255) NULL,
    [Db] nvarchar(255) NULL
);
CREATE TABLE [BookingAccountMappings] (
    [BookingAccountMappingId] int IDENTITY(1,1) PRIMARY KEY,
    [Account1] int NULL DEFAULT 0,
    [Account2] int NULL DEFAULT 0,
    [FreeAccount] int NULL DEFAULT 0,
    [PostingGroupId] int NULL
);
CREATE TABLE [ButtonMaps] (
    [ButtonMapID] int IDENTITY(1,1) PRIMARY KEY,
    [Text] nvarchar(max) NULL
);
CREATE TABLE [CashDeposits] (
    [CashDepositID] int IDENTITY(1,1) PRIMARY KEY,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [EmployeeID] int NULL,
    [AccountingJournalNo] int NULL DEFAULT 0,
    [CashDepositDate] datetime NULL,
    [BankReference] nvarchar(255) NULL,
    [SelviFenGroupID] int NULL
);
CREATE TABLE [CashPayments] (
    [CashPaymentID] int IDENTITY(1,1) PRIMARY KEY,
    [CashPaymentType] int NULL DEFAULT 0,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [OrderID] int NULL,
    [RefID] int NULL,
    [CurrencyID] int NULL,
    [CurrencyAmount] decimal(18,4) NULL DEFAULT 0,
    [CreditNoteID] int NULL,
    [IntRef] int NULL DEFAULT 0,
    [StringRef] nvarchar(255) NULL,
    [Tip] decimal(18,4) NULL DEFAULT 0,
    [Surcharge] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [CashWithdrawals] (
    [CashWithdrawalID] int IDENTITY(1,1) PRIMARY KEY,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [EmployeeID] int NULL,
    [InvoiceNo] int NULL DEFAULT 0,
    [CashWithdrawalDate] datetime NULL,
    [SelviFenGroupID] int NULL,
    [OrderID] int NULL
);
CREATE TABLE [CleanCash] (
    [ReceiptId] int NULL,
    [OrderId] int NULL,
    [PosId] nvarchar(255) NULL,
    [UnitId] nvarchar(255) NULL,
    [ControlCode] nvarchar(255) NULL,
    [CopyPrinted] bit NULL DEFAULT 0
);
CREATE TABLE [ClientRules] (
    [ClientRuleID] int IDENTITY(1,1) PRIMARY KEY,
    [ArticleGroupID] int NULL,
    [ArticleID] int NULL,
    [DoNotImportPrice] bit NULL DEFAULT 0,
    [DoNotImportPurchasePrice] bit NULL DEFAULT 0
);
CREATE TABLE [Colors] (
    [ColorID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Code] nvarchar(255) NULL
);
CREATE TABLE [ComboDiscountArticles] (
    [ComboDiscountID] int NULL,
    [ArticleID] int NULL
);
CREATE TABLE [ComboDiscounts] (
    [ComboDiscountID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [ArticleID] int NULL,
    [Count] decimal(18,4) NULL DEFAULT 0,
    [DiscountLimit] decimal(18,4) NULL DEFAULT 0,
    [DiscountType] int NULL DEFAULT 0,
    [Amount] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [Commissions] (
    [CommissionID] int IDENTITY(1,1) PRIMARY KEY,
    [EmployeeID] int NULL,
    [MainGroupID] int NULL,
    [Percentage] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [Components] (
    [ComponentID] int IDENTITY(1,1) PRIMARY KEY,
    [MainArticleID] int NULL,
    [ArticleID] int NULL,
    [Count] decimal(18,4) NULL DEFAULT 0,
    [RowVersion] rowversion NULL
);
CREATE TABLE [Countries] (
    [CountryId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Alpha2] nvarchar(255) NULL,
    [Alpha3] nvarchar(255) NULL,
    [Numeric] int NULL DEFAULT 0,
    [AskGB] bit NULL DEFAULT 0
);
CREATE TABLE [Currencies] (
    [CurrencyID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [ISO] nvarchar(255) NULL,
    [ExchangeRate] decimal(18,4) NULL DEFAULT 0,
    [ExchangeUnit] int NULL DEFAULT 0,
    [SmallestDenomination] decimal(18,4) NULL DEFAULT 0,
    [Account] int NULL DEFAULT 0,
    [IBAN] nvarchar(255) NULL,
    [BIC] nvarchar(255) NULL,
    [AccountingCurrencyCode] nvarchar(255) NULL
);
CREATE TABLE [CustomEnumNames] (
    [EnumNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [EnumType] int NULL DEFAULT 0
);
CREATE TABLE [CustomerDiscounts] (
    [CustomerDiscountID] int IDENTITY(1,1) PRIMARY KEY,
    [CustomerID] int NULL,
    [Discount] decimal(18,4) NULL DEFAULT 0,
    [CustomerGroupID] int NULL,
    [ArticleGroupID] int NULL,
    [ArticleID] int NULL,
    [PriceType] int NULL DEFAULT 0,
    [PriceAdjustment] decimal(18,4) NULL DEFAULT 0,
    [ValidUntil] datetime NULL,
    [ManufacturerId] int NULL,
    [Count] decimal(18,4) NULL DEFAULT 0,
    [ArticleGroup2ID] int NULL
);
CREATE TABLE [CustomerGroup2s] (
    [CustomerGroup2ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [CustomerGroup2No] int NULL DEFAULT 0
);
CREATE TABLE [CustomerGroups] (
    [CustomerGroupID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [CustomerGroupNo] int NULL DEFAULT 0
);
CREATE TABLE [Customers] (
    [CustomerID] int IDENTITY(1,1) PRIMARY KEY,
    [CustomerNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [MailingAddress] nvarchar(255) NULL,
    [MailingZip] nvarchar(255) NULL,
    [MailingCity] nvarchar(255) NULL,
    [VisitingAddress] nvarchar(255) NULL,
    [VisitingZip] nvarchar(255) NULL,
    [VisitingCity] nvarchar(255) NULL,
    [VatTax] bit NULL DEFAULT 0,
    [PaymentTermID] int NULL,
    [Telephone] nvarchar(255) NULL,
    [Telefax] nvarchar(255) NULL,
    [Email] nvarchar(255) NULL,
    [Contact] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [CustomerGroupID] int NULL,
    [ContactOnInvoice] bit NULL DEFAULT 0,
    [RowVersion] rowversion NULL,
    [GroupInvoice] bit NULL DEFAULT 0,
    [InvoiceFee] bit NULL DEFAULT 0,
    [InvoiceLayout] int NULL DEFAULT 0,
    [MailingCountryId] int NULL,
    [Phone] nvarchar(255) NULL,
    [CompanyNo] nvarchar(255) NULL,
    [MailingAddress2] nvarchar(255) NULL,
    [ElectronicInvoiceRef] nvarchar(255) NULL,
    [GroupInvoiceWithoutLines] bit NULL DEFAULT 0,
    [ExcludeTurnover] bit NULL DEFAULT 0,
    [AccountDepartmentID] int NULL,
    [Account] int NULL DEFAULT 0,
    [CurrencyID] int NULL,
    [DepartmentID] int NULL,
    [ProjectID] int NULL,
    [AcObjectID] int NULL,
    [SmsMarketingConsent] bit NULL DEFAULT 0,
    [EmailMarketingConsent] bit NULL DEFAULT 0,
    [Email2] nvarchar(255) NULL,
    [InvoiceCustomerID] int NULL,
    [ShowNotes] bit NULL DEFAULT 0,
    [Status] int NULL DEFAULT 0,
    [OrderTemplateID] int NULL,
    [Gender] int NULL DEFAULT 0,
    [Birthdate] datetime NULL,
    [Factoring] bit NULL DEFAULT 0,
    [VisitingAdrAsOrderDeliveryAdr] bit NULL DEFAULT 0,
    [EmployeeId] int NULL,
    [InvoiceEmail] nvarchar(255) NULL,
    [InvoiceMessage] nvarchar(max) NULL,
    [Language] int NULL DEFAULT 0,
    [EHFInvoice] bit NULL DEFAULT 0,
    [WebShopCustomerId] int NULL,
    [ExcludeReminders] bit NULL DEFAULT 0,
    [NoOfReminders] int NULL DEFAULT 0,
    [CreditLimit] int NULL DEFAULT 0,
    [EmailTracking] bit NULL DEFAULT 0,
    [PostingAccount] int NULL DEFAULT 0,
    [PostingAccount2] int NULL DEFAULT 0,
    [PostingFreeAccount] int NULL DEFAULT 0,
    [PostingExtraAccount] int NULL DEFAULT 0,
    [Gln] nvarchar(255) NULL,
    [Info] nvarchar(max) NULL,
    [CustomerGroup2ID] int NULL,
    [ShippingMethodId] int NULL,
    [ReminderEmail] nvarchar(255) NULL,
    [ReminderEmailTracking] bit NULL DEFAULT 0,
    [InvoiceWithVat] bit NULL DEFAULT 0,
    [DirectDebit] int NULL DEFAULT 0,
    [Picture] varbinary(max) NULL
);
CREATE TABLE [CustomFormats] (
    [ClassName] nvarchar(255) NULL,
    [Membername] nvarchar(255) NULL,
    [Format] nvarchar(255) NULL
);
CREATE TABLE [CustomMessages] (
    [CustomMessageNo] int NULL DEFAULT 0,
    [Message] nvarchar(max) NULL,
    [Object] nvarchar(255) NULL,
    [Standard] nvarchar(255) NULL
);
CREATE TABLE [CustomPaymentMethods] (
    [CustomPaymentMethodId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Active] bit NULL DEFAULT 0,
    [Provider] nvarchar(255) NULL,
    [Settings] nvarchar(255) NULL,
    [Account] int NULL DEFAULT 0,
    [RequestAmount] bit NULL DEFAULT 0
);
CREATE TABLE [dashboard] (
    [SendTurnover] bit NULL DEFAULT 0,
    [DashboardRESTUrl] nvarchar(255) NULL
);
CREATE TABLE [dashboardqueue] (
    [dashboardqueueid] int IDENTITY(1,1) PRIMARY KEY,
    [returnmessage] nvarchar(max) NULL,
    [ordertype] int NULL DEFAULT 0,
    [datetime] datetime NULL
);
CREATE TABLE [Denominations] (
    [Value] decimal(18,4) NULL DEFAULT 0,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [Departments] (
    [DepartmentID] int IDENTITY(1,1) PRIMARY KEY,
    [DepartmentNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [DepositPayments] (
    [DepositPaymentID] int IDENTITY(1,1) PRIMARY KEY,
    [DepositPaymentType] int NULL DEFAULT 0,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [DepositID] int NULL,
    [IntRef] int NULL DEFAULT 0,
    [StringRef] nvarchar(255) NULL,
    [Tip] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [Deposits] (
    [DepositID] int IDENTITY(1,1) PRIMARY KEY,
    [SelviFenID] int NULL,
    [DepositDate] datetime NULL,
    [EmployeeID] int NULL,
    [CustomerID] int NULL,
    [InvoiceNo] int NULL DEFAULT 0,
    [Kid] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [SelviFenGroupID] int NULL,
    [DepartmentID] int NULL,
    [ReceiptText] nvarchar(max) NULL,
    [OrderID] int NULL
);
CREATE TABLE [EanNos] (
    [EanNoId] int IDENTITY(1,1) PRIMARY KEY,
    [EanNo] nvarchar(255) NULL,
    [ArticleID] int NULL,
    [SizeColorID] int NULL
);
CREATE TABLE [Employees] (
    [EmployeeID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [CanChangePrice] bit NULL DEFAULT 0,
    [CanChangeDiscount] bit NULL DEFAULT 0,
    [Active] bit NULL DEFAULT 0,
    [DepartmentID] int NULL,
    [Password] nvarchar(255) NULL,
    [Field1OrderForm] nvarchar(255) NULL,
    [Field2OrderForm] nvarchar(255) NULL,
    [Phone] nvarchar(255) NULL,
    [Email] nvarchar(255) NULL,
    [LoginCode] nvarchar(255) NULL,
    [DenyDelete] int NULL DEFAULT 0,
    [DenyReturn] bit NULL DEFAULT 0,
    [SocialSecurityNumber] nvarchar(255) NULL,
    [EmploymentStatus] int NULL DEFAULT 0,
    [FullName] nvarchar(255) NULL,
    [DenyOpen] int NULL DEFAULT 0
);
CREATE TABLE [ExternalLogins] (
    [ExternalLoginId] int IDENTITY(1,1) PRIMARY KEY,
    [Email] nvarchar(255) NULL
);
CREATE TABLE [ExternalReferences] (
    [ReferenceType] int NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [ObjectId] int NULL
);
CREATE TABLE [FavouriteArticles] (
    [FavouriteArticleId] int IDENTITY(1,1) PRIMARY KEY,
    [EmployeeId] int NULL,
    [ArticleID] int NULL
);
CREATE TABLE [FreeNos] (
    [number] int NULL DEFAULT 0,
    [numbertype] int NULL DEFAULT 0
);
CREATE TABLE [HandheldStockOrderLines] (
    [HandheldStockOrderLineID] int IDENTITY(1,1) PRIMARY KEY,
    [HandheldStockOrderId] int NULL,
    [ArticleId] int NULL,
    [Count] decimal(18,4) NULL DEFAULT 0,
    [DateTime] datetime NULL,
    [SizeColorId] int NULL
);
CREATE TABLE [HandheldStockOrders] (
    [HandheldStockOrderId] int IDENTITY(1,1) PRIMARY KEY,
    [EmployeeID] int NULL,
    [OrderType] int NULL DEFAULT 0,
    [DateTime] datetime NULL,
    [Comment] nvarchar(max) NULL,
    [DeviceFriendlyName] nvarchar(255) NULL,
    [Status] int NULL DEFAULT 0,
    [DeviceId] int NULL
);
CREATE TABLE [HqClients] (
    [HqClientID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [CustomerID] int NULL,
    [Ftp] bit NULL DEFAULT 0,
    [FileName] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Password] nvarchar(255) NULL,
    [Server] nvarchar(255) NULL,
    [SuggestedPrices] bit NULL DEFAULT 0,
    [Active] bit NULL DEFAULT 0
);
CREATE TABLE [Images] (
    [ImageTypeId] int IDENTITY(1,1) PRIMARY KEY,
    [Image] varbinary(max) NULL
);
CREATE TABLE [IntegratedUnits] (
    [VensafeServer] nvarchar(255) NULL,
    [VensafePort] int NULL DEFAULT 0
);
CREATE TABLE [InvoicePayments] (
    [InvoicePaymentID] int IDENTITY(1,1) PRIMARY KEY,
    [InvoiceId] int NULL,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [DateTime] datetime NULL,
    [PaymentType] int NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL
);
CREATE TABLE [Invoices] (
    [invoiceid] int IDENTITY(1,1) PRIMARY KEY,
    [InvoiceNo] int NULL DEFAULT 0,
    [state] int NULL DEFAULT 0,
    [CustomerID] int NULL
);
CREATE TABLE [ITUCards] (
    [ITUCardID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [BBSID] int NULL,
    [Account] int NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [ShowOnCashSpesification] bit NULL DEFAULT 0,
    [SpecifyNameOnCashJournal] bit NULL DEFAULT 0
);
CREATE TABLE [KeyValues] (
    [Value] nvarchar(255) NULL,
    [ProgramGuid] uniqueidentifier NULL,
    [Key] nvarchar(255) NULL
);
CREATE TABLE [LabelLayoutFields] (
    [LabelLayoutFieldId] int IDENTITY(1,1) PRIMARY KEY,
    [LabelLayoutId] int NULL,
    [Field] nvarchar(255) NULL,
    [fLeft] nvarchar(255) NULL,
    [fTop] nvarchar(255) NULL,
    [fBottom] nvarchar(255) NULL,
    [fRight] nvarchar(255) NULL,
    [RuleField1] nvarchar(255) NULL,
    [RuleField2] nvarchar(255) NULL,
    [RuleOperator] int NULL DEFAULT 0,
    [FontName] nvarchar(255) NULL,
    [Size] real NULL DEFAULT 0,
    [FontStyle] int NULL DEFAULT 0,
    [Format] nvarchar(255) NULL,
    [Align] int NULL DEFAULT 0,
    [Color] int NULL DEFAULT 0,
    [Padding] int NULL DEFAULT 0,
    [TotalLength] int NULL DEFAULT 0,
    [PaddingChar] nchar(1) NULL,
    [SplitString] nvarchar(255) NULL,
    [SplitField] int NULL DEFAULT 0,
    [Vertical] bit NULL DEFAULT 0
);
CREATE TABLE [LabelLayouts] (
    [LabelLayoutId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Width] decimal(18,4) NULL DEFAULT 0,
    [Height] decimal(18,4) NULL DEFAULT 0,
    [MarginX] decimal(18,4) NULL DEFAULT 0,
    [MarginY] decimal(18,4) NULL DEFAULT 0,
    [Landscape] bit NULL DEFAULT 0,
    [MultiPage] bit NULL DEFAULT 0,
    [LabelWidth] decimal(18,4) NULL DEFAULT 0,
    [LabelHeight] decimal(18,4) NULL DEFAULT 0,
    [LabelCountX] decimal(18,4) NULL DEFAULT 0,
    [LabelCountY] decimal(18,4) NULL DEFAULT 0,
    [LabelGapX] decimal(18,4) NULL DEFAULT 0,
    [LabelGapY] decimal(18,4) NULL DEFAULT 0,
    [Description] nvarchar(max) NULL
);
CREATE TABLE [Locations] (
    [locationid] int IDENTITY(1,1) PRIMARY KEY,
    [ExemptAvailability] bit NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Gln] nvarchar(255) NULL
);
CREATE TABLE [Log] (
    [LogId] int IDENTITY(1,1) PRIMARY KEY,
    [DateTime] datetime NULL,
    [LogType] int NULL DEFAULT 0,
    [MachineName] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [RefId] int NULL,
    [EmployeeId] int NULL,
    [EmployeeName] nvarchar(255) NULL,
    [CustomerId] int NULL,
    [CustomerNo] int NULL DEFAULT 0,
    [Info] nvarchar(max) NULL,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [DtgId] int NULL,
    [XmlData] nvarchar(max) NULL
);
CREATE TABLE [LogReminderInvoices] (
    [LogReminderId] int NULL,
    [InvoiceId] int NULL,
    [Amount] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [LogReminders] (
    [LogReminderId] int IDENTITY(1,1) PRIMARY KEY,
    [CustomerID] int NULL,
    [PrintDate] datetime NULL,
    [ReminderNo] int NULL DEFAULT 0
);
CREATE TABLE [MachineGroups] (
    [MachineGroupId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [DoNotDownloadWebOrders] bit NULL DEFAULT 0,
    [ALTALIOMobileGroup] int NULL DEFAULT 0
);
CREATE TABLE [MainGroups] (
    [MainGroupId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [MainGroupNo] int NULL DEFAULT 0,
    [PickingListPrinterType] int NULL DEFAULT 0,
    [DepartmentId] int NULL
);
CREATE TABLE [Manufacturers] (
    [ManufacturerID] int IDENTITY(1,1) PRIMARY KEY,
    [ManufacturerNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Commission] decimal(18,4) NULL DEFAULT 0,
    [CountryId] int NULL
);
CREATE TABLE [MapButtons] (
    [MapButtonID] int IDENTITY(1,1) PRIMARY KEY,
    [ButtonMapID] int NULL,
    [Text] nvarchar(max) NULL,
    [Value] nvarchar(255) NULL
);
CREATE TABLE [Metadata] (
    [Metadata] nvarchar(max) NULL,
    [ObjectType] int NULL DEFAULT 0,
    [ObjectId] int NULL
);
CREATE TABLE [NutritionFacts] (
    [NutritionFactId] int IDENTITY(1,1) PRIMARY KEY,
    [ArticleId] int NULL,
    [Energy] decimal(18,4) NULL DEFAULT 0,
    [Carbs] decimal(18,4) NULL DEFAULT 0,
    [Sugars] decimal(18,4) NULL DEFAULT 0,
    [Proteins] decimal(18,4) NULL DEFAULT 0,
    [Fats] decimal(18,4) NULL DEFAULT 0,
    [Saturates] decimal(18,4) NULL DEFAULT 0,
    [Salt] decimal(18,4) NULL DEFAULT 0,
    [Ingredients] nvarchar(255) NULL,
    [StorageInstructions] nvarchar(255) NULL,
    [UsageInstructions] nvarchar(255) NULL,
    [ShelfLifeDays] int NULL DEFAULT 0,
    [ShelfLifeType] int NULL DEFAULT 0,
    [Allergens] int NULL DEFAULT 0,
    [Diet] int NULL DEFAULT 0,
    [Spiciness] int NULL DEFAULT 0
);
CREATE TABLE [ObjectVerifications] (
    [ObjectID] int NOT NULL,
    [ObjectType] int NOT NULL,
    [RowVersion] varbinary(8) NULL,
    PRIMARY KEY (ObjectType, ObjectID)
);
CREATE TABLE [OpeningHours] (
    [OpeningHourId] int IDENTITY(1,1) PRIMARY KEY,
    [Weekday] int NULL DEFAULT 0,
    [StartTime] time NULL,
    [StopTime] time NULL
);
CREATE TABLE [OrderDocuments] (
    [OrderDocumentID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [PrintOrderInfo] bit NULL DEFAULT 0,
    [PrintLineInfo] bit NULL DEFAULT 0,
    [PrintExtraProjectInfo] bit NULL DEFAULT 0,
    [PrintPrices] bit NULL DEFAULT 0,
    [LineSortField] nvarchar(255) NULL,
    [LineFontSize] int NULL DEFAULT 0,
    [OrderTemplateID] int NULL,
    [Printer] int NULL DEFAULT 0,
    [Copies] int NULL DEFAULT 0,
    [DocumentText] nvarchar(max) NULL,
    [DocumentText2] nvarchar(max) NULL,
    [A5Size] bit NULL DEFAULT 0,
    [PrintDocumentID] int NULL,
    [HideAmount] bit NULL DEFAULT 0,
    [DeliveryAsMainAddress] bit NULL DEFAULT 0,
    [ExtraField] nvarchar(255) NULL,
    [PricesWithVat] bit NULL DEFAULT 0,
    [SendAsEmail] bit NULL DEFAULT 0,
    [SendAsSMS] bit NULL DEFAULT 0,
    [LabelLayoutId] int NULL,
    [LabelCount] int NULL DEFAULT 0,
    [RentContract] bit NULL DEFAULT 0,
    [SummarizeDiscounts] bit NULL DEFAULT 0,
    [ExtraFieldPos] int NULL DEFAULT 0,
    [DefaultDocument] bit NULL DEFAULT 0,
    [AttachXML] bit NULL DEFAULT 0,
    [Signature] bit NULL DEFAULT 0,
    [Raster] bit NULL DEFAULT 0,
    [RuleField1] nvarchar(255) NULL,
    [RuleField2] nvarchar(255) NULL,
    [RuleOperator] int NULL DEFAULT 0,
    [PrintPlInfo] bit NULL DEFAULT 0,
    [SpecifyQuantities] int NULL DEFAULT 0,
    [EstimateCurrency] bit NULL DEFAULT 0,
    [GroupField] nvarchar(255) NULL,
    [ShowStandardLocation] bit NULL DEFAULT 0,
    [PrintComponentLines] bit NULL DEFAULT 0,
    [HideCommentLines] bit NULL DEFAULT 0,
    [StatusQR] bit NULL DEFAULT 0
);
CREATE TABLE [orderhistory] (
    [sortorder] int NULL DEFAULT 0,
    [articleid] int NULL,
    [ohlid] int NULL,
    [sizecolorid] int NULL,
    [description] nvarchar(max) NULL,
    [count] decimal(18,4) NULL DEFAULT 0,
    [price] decimal(18,4) NULL DEFAULT 0,
    [discount] decimal(18,4) NULL DEFAULT 0,
    [ohid] int NULL
);
CREATE TABLE [orderhistoryorder] (
    [orderid] int NULL,
    [delivered] bit NULL DEFAULT 0,
    [ohid] int NULL
);
CREATE TABLE [OrderHistoryOrderLine] (
    [orderlineid] int NULL,
    [ohlid] int NULL
);
CREATE TABLE [OrderLineArticleNoSearchOrders] (
    [OrderLineArticleNoSearchOrderId] int IDENTITY(1,1) PRIMARY KEY,
    [SearchField] int NULL DEFAULT 0
);
CREATE TABLE [OrderLineRules] (
    [OrderLineRuleID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [UseAlternativePrice] bit NULL DEFAULT 0,
    [CheckValidity] bit NULL DEFAULT 0,
    [ReducedVat] bit NULL DEFAULT 0,
    [SortOrder] int NULL DEFAULT 0
);
CREATE TABLE [OrderLines] (
    [orderlineid] int IDENTITY(1,1) PRIMARY KEY,
    [orderid] int NULL,
    [locationid] int NULL,
    [articleid] int NULL,
    [grossamount] decimal(18,4) NULL DEFAULT 0,
    [count] decimal(18,4) NULL DEFAULT 0,
    [NetAmount] decimal(18,4) NULL DEFAULT 0,
    [cost] decimal(18,4) NULL DEFAULT 0,
    [GrossPrice] decimal(18,4) NULL DEFAULT 0,
    [linetype] tinyint NULL DEFAULT 0,
    [VatPercentage] decimal(18,4) NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [Price] decimal(18,4) NULL DEFAULT 0,
    [Discount] decimal(18,4) NULL DEFAULT 0,
    [info] nvarchar(max) NULL,
    [EmployeeID] int NULL,
    [PickingListCount] decimal(18,4) NULL DEFAULT 0,
    [OrderLineRuleID] int NULL,
    [MainOrderLineID] int NULL,
    [RowVersion] rowversion NULL,
    [ProjectID] int NULL,
    [DepartmentID] int NULL,
    [SizeColorID] int NULL,
    [VatBase] int NULL DEFAULT 0,
    [OrderLineDate] datetime NULL,
    [PLInfo] nvarchar(max) NULL,
    [AcObjectID] int NULL,
    [Protected] bit NULL DEFAULT 0,
    [SortOrder] int NULL DEFAULT 0,
    [ExternalRef] nvarchar(255) NULL,
    [Delivered] decimal(18,4) NULL DEFAULT 0,
    [DiscountType] int NULL DEFAULT 0,
    [PriceType] int NULL DEFAULT 0
);
CREATE TABLE [OrderNotificationPrograms] (
    [ProgramId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Url] nvarchar(255) NULL,
    [Headers] nvarchar(255) NULL,
    [Email] nvarchar(255) NULL,
    [Filter] nvarchar(255) NULL,
    [LogRetentionDays] int NULL DEFAULT 0
);
CREATE TABLE [OrderNotificationQueue] (
    [OrderNotificationQueueId] int IDENTITY(1,1) PRIMARY KEY,
    [returnmessage] nvarchar(max) NULL,
    [retrytime] datetime NULL,
    [OkTime] datetime NULL,
    [OrderId] int NULL,
    [ProgramId] int NULL
);
CREATE TABLE [Orders] (
    [orderid] int IDENTITY(1,1) PRIMARY KEY,
    [OrderTemplateID] int NULL,
    [invoicedate] datetime NULL,
    [OrderType] int NULL DEFAULT 0,
    [InvoiceNo] int NULL DEFAULT 0,
    [CustomerID] int NULL,
    [invoicefeeamount] decimal(18,4) NULL DEFAULT 0,
    [invoicefeevat] decimal(18,4) NULL DEFAULT 0,
    [OrderDate] datetime NULL,
    [EmployeeID] int NULL,
    [InvoicedCustomerID] int NULL,
    [AccountingJournalNo] int NULL DEFAULT 0,
    [ReducedTax] bit NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [YourRef] nvarchar(255) NULL,
    [DueDate] datetime NULL,
    [RecieptText] nvarchar(max) NULL,
    [RowVersion] rowversion NULL,
    [KidCode] nvarchar(255) NULL,
    [LocationID] int NULL,
    [ProjectID] int NULL,
    [DepartmentID] int NULL,
    [RefundNote] bit NULL DEFAULT 0,
    [DeliveryDate] datetime NULL,
    [Info] nvarchar(max) NULL,
    [SelviFenGroupID] int NULL,
    [IdxGroup] int NULL DEFAULT 0,
    [IdxStart] decimal(18,4) NULL DEFAULT 0,
    [IdxStop] decimal(18,4) NULL DEFAULT 0,
    [NoOfInvoices] int NULL DEFAULT 0,
    [UseAlternativePrice] bit NULL DEFAULT 0,
    [DeliveryName] nvarchar(255) NULL,
    [DeliveryAddress1] nvarchar(255) NULL,
    [DeliveryAddress2] nvarchar(255) NULL,
    [DeliveryZip] nvarchar(255) NULL,
    [DeliveryCity] nvarchar(255) NULL,
    [PLInfo] nvarchar(max) NULL,
    [CurrencyID] int NULL,
    [CurrencyISO] nvarchar(255) NULL,
    [ExchangeRate] decimal(18,4) NULL DEFAULT 0,
    [ExchangeUnit] int NULL DEFAULT 0,
    [AcObjectID] int NULL,
    [DeliveryPhone] nvarchar(255) NULL,
    [AllDelivered] bit NULL DEFAULT 0,
    [NoOfCust] int NULL DEFAULT 0,
    [ExternalRef] nvarchar(255) NULL,
    [PaymentTermId] int NULL,
    [NotGroupInvoice] bit NULL DEFAULT 0,
    [TaxExemption] bit NULL DEFAULT 0,
    [Factoring] bit NULL DEFAULT 0,
    [ShippingMethodId] int NULL,
    [ExcludeReminders] bit NULL DEFAULT 0,
    [ExternalLoyalty] nvarchar(255) NULL
);
CREATE TABLE [OrderShipmentLines] (
    [OrderShipmentLineID] int IDENTITY(1,1) PRIMARY KEY,
    [Count] decimal(18,4) NULL DEFAULT 0,
    [OrderLineId] int NULL,
    [OrderShipmentId] int NULL
);
CREATE TABLE [OrderShipMents] (
    [OrderShipMentID] int IDENTITY(1,1) PRIMARY KEY,
    [OrderID] int NULL,
    [EmployeeID] int NULL,
    [ShipmentDateTime] datetime NULL,
    [Message] nvarchar(max) NULL,
    [TransporterID] int NULL,
    [PackageNo] nvarchar(255) NULL,
    [JournalNo] int NULL DEFAULT 0,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [WebPaymentTypeId] int NULL,
    [TransactionRef] nvarchar(255) NULL
);
CREATE TABLE [OrderTemplateAutoFields] (
    [OrderTemplateAutoFieldID] int IDENTITY(1,1) PRIMARY KEY,
    [OrderTemplateID] int NULL,
    [Field] nvarchar(255) NULL,
    [Value] nvarchar(255) NULL,
    [UpdateType] int NULL DEFAULT 0,
    [UpdateCondition] int NULL DEFAULT 0
);
CREATE TABLE [OrderTemplates] (
    [OrderTemplateID] int IDENTITY(1,1) PRIMARY KEY,
    [ExcludeTurnover] bit NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [AffectsAvailability] bit NULL DEFAULT 0,
    [CanBeInvoiced] bit NULL DEFAULT 0,
    [PrintPickingList] bit NULL DEFAULT 0,
    [PrintInvoice] bit NULL DEFAULT 0,
    [PrintOrderInfoInvoice] bit NULL DEFAULT 0,
    [InvoiceFrequency] int NULL DEFAULT 0,
    [RequireFullDelivery] bit NULL DEFAULT 0,
    [Sortorder] int NULL DEFAULT 0,
    [ChooseDocuments] bit NULL DEFAULT 0,
    [SetDateOnExit] bit NULL DEFAULT 0,
    [InvoiceFrequencyType] int NULL DEFAULT 0,
    [HideFromSearch] bit NULL DEFAULT 0,
    [AffectsCreditLimit] bit NULL DEFAULT 0,
    [OptionalInSearch] bit NULL DEFAULT 0,
    [Logo] varbinary(max) NULL
);
CREATE TABLE [PaymentTerms] (
    [PaymentTermID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [FreeMonth] bit NULL DEFAULT 0,
    [Months] int NULL DEFAULT 0,
    [Days] int NULL DEFAULT 0
);
CREATE TABLE [PostalCodes] (
    [PostalCodeID] int IDENTITY(1,1) PRIMARY KEY,
    [PostalCode] nvarchar(255) NULL,
    [PostOffice] nvarchar(255) NULL,
    [MunicipalityName] nvarchar(255) NULL,
    [CountyName] nvarchar(255) NULL
);
CREATE TABLE [PostingGroupLines] (
    [PostingGroupLineID] int IDENTITY(1,1) PRIMARY KEY,
    [PostingGroupID] int NULL,
    [AmountField] int NULL DEFAULT 0,
    [Debit] int NULL DEFAULT 0,
    [Credit] int NULL DEFAULT 0,
    [Factor] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [PostingGroups] (
    [PostingGroupId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [VatTax] bit NULL DEFAULT 0,
    [Vat1ID] int NULL,
    [Account] int NULL DEFAULT 0,
    [Vat2ID] int NULL,
    [Account2] int NULL DEFAULT 0,
    [FreeAccount] int NULL DEFAULT 0,
    [FreeVatCode] nvarchar(255) NULL,
    [PredefinedBasicID] nvarchar(255) NULL
);
CREATE TABLE [PostingTemplateLines] (
    [PostingTemplateLineID] int IDENTITY(1,1) PRIMARY KEY,
    [PostingTemplateID] int NULL,
    [AmountField] nvarchar(255) NULL,
    [Debit] int NULL DEFAULT 0,
    [Credit] int NULL DEFAULT 0,
    [Factor] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [PostingTemplates] (
    [PostingTemplateID] int IDENTITY(1,1) PRIMARY KEY,
    [VatAccount] int NULL DEFAULT 0,
    [FreeAccount] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [FreeVatCode] nvarchar(255) NULL
);
CREATE TABLE [PrintFields] (
    [PrintFieldID] int IDENTITY(1,1) PRIMARY KEY,
    [Field] nvarchar(255) NULL,
    [PrintListID] int NULL,
    [fLeft] nvarchar(255) NULL,
    [fTop] nvarchar(255) NULL,
    [fBottom] nvarchar(255) NULL,
    [fRight] nvarchar(255) NULL,
    [RuleField1] nvarchar(255) NULL,
    [RuleField2] nvarchar(255) NULL,
    [RuleOperator] int NULL DEFAULT 0,
    [Section] int NULL DEFAULT 0,
    [FontName] nvarchar(255) NULL,
    [Size] int NULL DEFAULT 0,
    [FontStyle] int NULL DEFAULT 0,
    [Format] nvarchar(255) NULL,
    [Align] int NULL DEFAULT 0,
    [Color] int NULL DEFAULT 0,
    [Padding] int NULL DEFAULT 0,
    [TotalLength] int NULL DEFAULT 0,
    [PaddingChar] nchar(1) NULL
);
CREATE TABLE [ProductLines] (
    [ProductLineID] int IDENTITY(1,1) PRIMARY KEY,
    [ProductLineNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [Projects] (
    [ProjectID] int IDENTITY(1,1) PRIMARY KEY,
    [ProjectNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Description2] nvarchar(max) NULL,
    [Description3] nvarchar(max) NULL,
    [Description4] nvarchar(max) NULL,
    [Description5] nvarchar(max) NULL,
    [StartDate] datetime NULL,
    [StopDate] datetime NULL,
    [Status] int NULL DEFAULT 0,
    [AgreedPrice] decimal(18,4) NULL DEFAULT 0,
    [AgreedEndDate] datetime NULL,
    [AdditionalPrice] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [PurchaseOrderLines] (
    [PurchaseOrderLineID] int IDENTITY(1,1) PRIMARY KEY,
    [locationid] int NULL,
    [count] decimal(18,4) NULL DEFAULT 0,
    [articleid] int NULL,
    [purchasedate] datetime NULL,
    [linetype] tinyint NULL DEFAULT 0,
    [ToRecieveAverage] decimal(18,4) NULL DEFAULT 0,
    [purchaseorderid] int NULL,
    [LineID] int NULL,
    [Description] nvarchar(max) NULL,
    [Price] decimal(18,4) NULL DEFAULT 0,
    [Freight] decimal(18,4) NULL DEFAULT 0,
    [RowVersion] rowversion NULL,
    [SizeColorID] int NULL,
    [Discount] decimal(18,4) NULL DEFAULT 0,
    [Info] nvarchar(max) NULL,
    [EPLCount] decimal(18,4) NULL DEFAULT 0,
    [PackingListNo] int NULL DEFAULT 0
);
CREATE TABLE [PurchaseOrders] (
    [purchaseorderid] int IDENTITY(1,1) PRIMARY KEY,
    [deliverydate] datetime NULL,
    [confirmeddelivery] bit NULL DEFAULT 0,
    [orderdate] datetime NULL,
    [SupplierID] int NULL,
    [AllRecieved] bit NULL DEFAULT 0,
    [EmployeeID] int NULL,
    [OrderType] int NULL DEFAULT 0,
    [RowVersion] rowversion NULL,
    [Reference] nvarchar(255) NULL,
    [SentToSupplier] bit NULL DEFAULT 0,
    [LocationId] int NULL
);
CREATE TABLE [RegionalInfo] (
    [LocalCurrency] nvarchar(255) NULL,
    [LocalCurrencyPlacement] int NULL DEFAULT 0,
    [LargestCoin] decimal(18,4) NULL DEFAULT 0,
    [SmallestCoin] decimal(18,4) NULL DEFAULT 0,
    [PrintCulture] int NULL DEFAULT 0,
    [LocalCurrencyISO] nvarchar(255) NULL,
    [MobileNumberLength] int NULL DEFAULT 0,
    [CountryCallingCode] nvarchar(255) NULL
);
CREATE TABLE [Reminders] (
    [ReminderId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [text] nvarchar(max) NULL,
    [days] int NULL DEFAULT 0
);
CREATE TABLE [ResourceAllocationGroup1s] (
    [ResourceAllocationGroup1ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ResourceAllocationGroup2s] (
    [ResourceAllocationGroup2ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ResourceAllocations] (
    [ResourceAllocationID] int IDENTITY(1,1) PRIMARY KEY,
    [CustomerID] int NULL,
    [ResourceID] int NULL,
    [Description1] nvarchar(max) NULL,
    [Description2] nvarchar(max) NULL,
    [ResourceAllocationStatus1ID] int NULL,
    [ResourceAllocationStatus2ID] int NULL,
    [Info] nvarchar(max) NULL,
    [StartDateTime] datetime NULL,
    [StopDateTime] datetime NULL,
    [ProjectID] int NULL,
    [ReminderDateTime] datetime NULL,
    [Description3] nvarchar(max) NULL,
    [ResourceAllocationGroup1ID] int NULL,
    [ResourceAllocationGroup2ID] int NULL,
    [Count] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [ResourceAllocationStatus1] (
    [ResourceAllocationStatus1ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [ResourceAllocationStatus2] (
    [ResourceAllocationStatus2ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [Resources] (
    [ResourceID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Quantity] int NULL DEFAULT 0
);
CREATE TABLE [RoundingRules] (
    [RoundingRuleID] int IDENTITY(1,1) PRIMARY KEY,
    [FromValue] decimal(18,4) NULL DEFAULT 0,
    [ToValue] decimal(18,4) NULL DEFAULT 0,
    [RoundingType] int NULL DEFAULT 0,
    [Value] decimal(18,4) NULL DEFAULT 0,
    [Adjustment] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [SelviFenCashCounts] (
    [SelviFenCashCountID] int IDENTITY(1,1) PRIMARY KEY,
    [SelviFenID] int NULL,
    [Denomination] decimal(18,4) NULL DEFAULT 0,
    [Count] int NULL DEFAULT 0
);
CREATE TABLE [SelviFenCurrencies] (
    [SelviFenCurrencyID] int IDENTITY(1,1) PRIMARY KEY,
    [SelviFenID] int NULL,
    [CurrencyID] int NULL,
    [Amount] decimal(18,4) NULL DEFAULT 0,
    [CurrencyAmount] decimal(18,4) NULL DEFAULT 0,
    [CountedCurrency] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [SelviFenGroups] (
    [SelviFenGroupID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [UseCalculatedValues] bit NULL DEFAULT 0,
    [Change] decimal(18,4) NULL DEFAULT 0,
    [CashBalance] decimal(18,4) NULL DEFAULT 0,
    [UseCashDeposit] bit NULL DEFAULT 0,
    [CashAccount] int NULL DEFAULT 0,
    [MachineId] nvarchar(255) NULL,
    [MachineType] int NULL DEFAULT 0,
    [Status] int NULL DEFAULT 0,
    [DepartmentId] int NULL,
    [MachineGroupId] int NULL
);
CREATE TABLE [SelviFenLines] (
    [SelviFenLineID] int IDENTITY(1,1) PRIMARY KEY,
    [SelviFenID] int NULL,
    [BBSID] int NULL,
    [Amount] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [SelviFens] (
    [SelvifenId] int IDENTITY(1,1) PRIMARY KEY,
    [CashSpecificationNo] int NULL DEFAULT 0,
    [AccountingJournalNo] int NULL DEFAULT 0,
    [datetime] datetime NULL,
    [SelviFenGroupID] int NULL,
    [postingdate] datetime NULL,
    [Change] decimal(18,4) NULL DEFAULT 0,
    [SalesBank] decimal(18,4) NULL DEFAULT 0,
    [SalesCash] decimal(18,4) NULL DEFAULT 0,
    [CountedCash] decimal(18,4) NULL DEFAULT 0,
    [ReceiptText] nvarchar(max) NULL,
    [Balance] decimal(18,4) NULL DEFAULT 0,
    [GiftAmount] decimal(18,4) NULL DEFAULT 0,
    [ReturnAmount] decimal(18,4) NULL DEFAULT 0,
    [EmployeeID] int NULL,
    [CreditAmount] decimal(18,4) NULL DEFAULT 0,
    [RoundingAmount] decimal(18,4) NULL DEFAULT 0,
    [CheckAmount] decimal(18,4) NULL DEFAULT 0,
    [UseCalculatedValues] bit NULL DEFAULT 0,
    [LoadEPurseCards] decimal(18,4) NULL DEFAULT 0,
    [CashMachineAmount] decimal(18,4) NULL DEFAULT 0,
    [RowVersion] rowversion NULL,
    [SentToBooking] decimal(18,4) NULL DEFAULT 0,
    [Mobile_mCash] decimal(18,4) NULL DEFAULT 0,
    [Comment] nvarchar(max) NULL,
    [ExtraAmount] decimal(18,4) NULL DEFAULT 0,
    [ExtraAmountCash] decimal(18,4) NULL DEFAULT 0,
    [ExtraAmountIntegrated] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [SerialNumbers] (
    [serialnumberid] int IDENTITY(1,1) PRIMARY KEY,
    [outid] int NULL,
    [outtype] int NULL DEFAULT 0,
    [inid] int NULL,
    [intype] int NULL DEFAULT 0,
    [articleid] int NULL,
    [serialnumber] nvarchar(255) NULL,
    [RowVersion] rowversion NULL
);
ALTER TABLE Setup ADD [minnextartno] int NULL;
ALTER TABLE Setup ADD [maxnextartno] int NULL;
ALTER TABLE Setup ADD [LicenceNo] nvarchar(100) NULL;
ALTER TABLE Setup ADD [Name] nvarchar(100) NULL;
ALTER TABLE Setup ADD [giftcardarticleid] int NULL;
ALTER TABLE Setup ADD [Users] int NULL;
ALTER TABLE Setup ADD [MainCompanyConString] nvarchar(100) NULL;
ALTER TABLE Setup ADD [email] nvarchar(100) NULL;
ALTER TABLE Setup ADD [NextCashJournalNo] int NULL;
ALTER TABLE Setup ADD [NextWebJournalNo] int NULL;
ALTER TABLE Setup ADD [NextCashSpecificationNo] int NULL;
ALTER TABLE Setup ADD [NextInvoiceJournalNo] int NULL;
ALTER TABLE Setup ADD [NextInvoiceNo] int NULL;
ALTER TABLE Setup ADD [AccountingJournalUsername] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ArticleLabelLayoutId] int NULL;
ALTER TABLE Setup ADD [MailingAddress] nvarchar(100) NULL;
ALTER TABLE Setup ADD [MailingZip] nvarchar(100) NULL;
ALTER TABLE Setup ADD [MailingCity] nvarchar(100) NULL;
ALTER TABLE Setup ADD [VisitingAddress] nvarchar(100) NULL;
ALTER TABLE Setup ADD [VisitingZip] nvarchar(100) NULL;
ALTER TABLE Setup ADD [VisitingCity] nvarchar(100) NULL;
ALTER TABLE Setup ADD [Telephone] nvarchar(100) NULL;
ALTER TABLE Setup ADD [Telefax] nvarchar(100) NULL;
ALTER TABLE Setup ADD [CompanyNo] nvarchar(100) NULL;
ALTER TABLE Setup ADD [Logo] varbinary(max) NULL;
ALTER TABLE Setup ADD [ApproveSelvifens] bit NULL;
ALTER TABLE Setup ADD [Version] decimal(18,4) NULL;
ALTER TABLE Setup ADD [CashCustomer] int NULL;
ALTER TABLE Setup ADD [CashAccount] int NULL;
ALTER TABLE Setup ADD [CashWithDrawalAccount] int NULL;
ALTER TABLE Setup ADD [ShowEmployeeOnDailyStatistics] bit NULL;
ALTER TABLE Setup ADD [RoundingAccount] int NULL;
ALTER TABLE Setup ADD [ReturnAccount] int NULL;
ALTER TABLE Setup ADD [AutoCompleteSale] bit NULL;
ALTER TABLE Setup ADD [BankAccount] nvarchar(100) NULL;
ALTER TABLE Setup ADD [GiftAccount] int NULL;
ALTER TABLE Setup ADD [MaintenancePassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [AskReference] bit NULL;
ALTER TABLE Setup ADD [ShowAllParkedOrders] bit NULL;
ALTER TABLE Setup ADD [PickingListWhenParked] bit NULL;
ALTER TABLE Setup ADD [BackupPath] nvarchar(100) NULL;
ALTER TABLE Setup ADD [WebFtpServer] nvarchar(100) NULL;
ALTER TABLE Setup ADD [WebFtpUser] nvarchar(100) NULL;
ALTER TABLE Setup ADD [WebFtpPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ShowReducedVatButton] bit NULL;
ALTER TABLE Setup ADD [ShowCashOrdersOfTodayButton] bit NULL;
ALTER TABLE Setup ADD [SelviFenDifferenceAccount] int NULL;
ALTER TABLE Setup ADD [StandardAccountingBankAccount] int NULL;
ALTER TABLE Setup ADD [ShowGiftAmount] bit NULL;
ALTER TABLE Setup ADD [ShowReturnAmount] bit NULL;
ALTER TABLE Setup ADD [ShowAlternativePrice] bit NULL;
ALTER TABLE Setup ADD [AlternativePriceName] nvarchar(100) NULL;
ALTER TABLE Setup ADD [AccountingJournalType] int NULL;
ALTER TABLE Setup ADD [AccountantEmail] nvarchar(100) NULL;
ALTER TABLE Setup ADD [AccountingJournalPath] nvarchar(100) NULL;
ALTER TABLE Setup ADD [SMTPServer] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ShowAlternativesButton] bit NULL;
ALTER TABLE Setup ADD [CountedCashVerifyLimit] int NULL;
ALTER TABLE Setup ADD [ExpireDate] datetime NULL;
ALTER TABLE Setup ADD [LicenceCode] nvarchar(100) NULL;
ALTER TABLE Setup ADD [StandardLabelType] int NULL;
ALTER TABLE Setup ADD [ShowLabelButton] bit NULL;
ALTER TABLE Setup ADD [StandardDepartment] int NULL;
ALTER TABLE Setup ADD [AdminPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [HiddenSelviFen] bit NULL;
ALTER TABLE Setup ADD [VerifyUpdateDepProAcObj] bit NULL;
ALTER TABLE Setup ADD [DoNotMergeOrderLines] bit NULL;
ALTER TABLE Setup ADD [SizeName] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ColorName] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ReminderPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [RowVersion] rowversion NULL;
ALTER TABLE Setup ADD [AskRecalc] bit NULL;
ALTER TABLE Setup ADD [WebSyncLayout] int NULL;
ALTER TABLE Setup ADD [WebImages] bit NULL;
ALTER TABLE Setup ADD [Field1OrderForm] nvarchar(100) NULL;
ALTER TABLE Setup ADD [DisplayWelcomeLine1] nvarchar(100) NULL;
ALTER TABLE Setup ADD [DisplayWelcomeLine2] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BackupEmail] nvarchar(100) NULL;
ALTER TABLE Setup ADD [InvoiceFeeAmount] decimal(18,4) NULL;
ALTER TABLE Setup ADD [InvoiceFeeAccount] int NULL;
ALTER TABLE Setup ADD [InvoiceFeeVatID] int NULL;
ALTER TABLE Setup ADD [IBAN] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BIC] nvarchar(100) NULL;
ALTER TABLE Setup ADD [VoucherTypeInvoice] nvarchar(100) NULL;
ALTER TABLE Setup ADD [VoucherTypeGeneral] nvarchar(100) NULL;
ALTER TABLE Setup ADD [SelviFenPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [VoucherTypeCreditNote] nvarchar(max) NULL;
ALTER TABLE Setup ADD [ExternalUsers] int NULL;
ALTER TABLE Setup ADD [ReceiveArticles] bit NULL;
ALTER TABLE Setup ADD [LicenceCode2] nvarchar(100) NULL;
ALTER TABLE Setup ADD [LoginName] nvarchar(100) NULL;
ALTER TABLE Setup ADD [OrderTemplateID] int NULL;
ALTER TABLE Setup ADD [DistributorLogo] varbinary(max) NULL;
ALTER TABLE Setup ADD [DistributorName] nvarchar(100) NULL;
ALTER TABLE Setup ADD [DistributorWeb] nvarchar(100) NULL;
ALTER TABLE Setup ADD [DistributorEmail] nvarchar(100) NULL;
ALTER TABLE Setup ADD [DistributorPhone] nvarchar(100) NULL;
ALTER TABLE Setup ADD [PostVat] bit NULL;
ALTER TABLE Setup ADD [Name2] nvarchar(100) NULL;
ALTER TABLE Setup ADD [CompanyEmail] nvarchar(100) NULL;
ALTER TABLE Setup ADD [CompanyWeb] nvarchar(100) NULL;
ALTER TABLE Setup ADD [SmtpUser] nvarchar(100) NULL;
ALTER TABLE Setup ADD [SmtpPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [KodabasCustomerNo] nvarchar(100) NULL;
ALTER TABLE Setup ADD [KodabasPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [KodabasPath] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ReminderFormat] int NULL;
ALTER TABLE Setup ADD [ReminderEmail] nvarchar(100) NULL;
ALTER TABLE Setup ADD [AutomaticInvoiceFee] bit NULL;
ALTER TABLE Setup ADD [InvoiceFeeThreshold] decimal(18,4) NULL;
ALTER TABLE Setup ADD [GiftCardThreshold] decimal(18,4) NULL;
ALTER TABLE Setup ADD [ResourcesInUse] bit NULL;
ALTER TABLE Setup ADD [ReminderUsername] nvarchar(100) NULL;
ALTER TABLE Setup ADD [OfficeSupplyUrl] nvarchar(100) NULL;
ALTER TABLE Setup ADD [AlternativesInPlInfo] bit NULL;
ALTER TABLE Setup ADD [SmtpPort] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BackupAfterSelvifen] bit NULL;
ALTER TABLE Setup ADD [ArticlesFromCashPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BackupFTPServer] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BackupFTPCatalog] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BackupFTPUser] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BackupFTPPsw] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BackupFTPPort] int NULL;
ALTER TABLE Setup ADD [RequireFullPayment] bit NULL;
ALTER TABLE Setup ADD [PrePaymentArticleID] int NULL;
ALTER TABLE Setup ADD [PrePaymentText] nvarchar(max) NULL;
ALTER TABLE Setup ADD [PrePayedText] nvarchar(max) NULL;
ALTER TABLE Setup ADD [OrderClearPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [RefundNoteLimit] decimal(18,4) NULL;
ALTER TABLE Setup ADD [InitInvoiceDate] bit NULL;
ALTER TABLE Setup ADD [NewSaveGetButton] bit NULL;
ALTER TABLE Setup ADD [ReducedVatName] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ITUOperator] int NULL;
ALTER TABLE Setup ADD [PostDepartment] bit NULL;
ALTER TABLE Setup ADD [AccountingJournalPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [WeightLabelsInUse] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ShippingMethodId] int NULL;
ALTER TABLE Setup ADD [AccountingJournalAgreementNo] nvarchar(100) NULL;
ALTER TABLE Setup ADD [CashMachineAccount] int NULL;
ALTER TABLE Setup ADD [BestsellerPath] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BestsellerServer] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BestSellerUsername] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BestSellerPassword] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BestSellerCatalog] nvarchar(100) NULL;
ALTER TABLE Setup ADD [BestSellerPort] int NULL;
ALTER TABLE Setup ADD [SmallestDenomination] decimal(18,4) NULL;
ALTER TABLE Setup ADD [NoOrderdocumentsCashOrder] bit NULL;
ALTER TABLE Setup ADD [SmtpSSL] nvarchar(100) NULL;
ALTER TABLE Setup ADD [DashboardCode] nvarchar(100) NULL;
ALTER TABLE Setup ADD [CompanyInfo] nvarchar(max) NULL;
ALTER TABLE Setup ADD [CentralizedGiftCardArticleID] int NULL;
ALTER TABLE Setup ADD [IncludeInvoiceCustomerDiscount] bit NULL;
ALTER TABLE Setup ADD [InfoPageUrl] nvarchar(max) NULL;
ALTER TABLE Setup ADD [LightVersion] bit NULL;
ALTER TABLE Setup ADD [NoEplToCount] bit NULL;
ALTER TABLE Setup ADD [InvoiceFeeFreeAccount] int NULL;
ALTER TABLE Setup ADD [DeliveredOrderTemplateId] int NULL;
ALTER TABLE Setup ADD [ALTALIOService] bit NULL;
ALTER TABLE Setup ADD [Waiters] int NULL;
ALTER TABLE Setup ADD [SentToBookingAccount] int NULL;
ALTER TABLE Setup ADD [mCash_Account] int NULL;
ALTER TABLE Setup ADD [Gln] nvarchar(100) NULL;
ALTER TABLE Setup ADD [ExtraAccount] int NULL;
ALTER TABLE Setup ADD [BankInterimAccount] int NULL;
ALTER TABLE Setup ADD [ProVersion] bit NULL;
ALTER TABLE Setup ADD [LicenceCode3] nvarchar(100) NULL;
ALTER TABLE Setup ADD [AutoItuReconciliation] bit NULL;
ALTER TABLE Setup ADD [SurchargeArticleID] int NULL;
CREATE TABLE [SetupClient] (
    [SetupClientId] int IDENTITY(1,1) PRIMARY KEY,
    [Ftp] bit NULL DEFAULT 0,
    [FileName] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Password] nvarchar(255) NULL,
    [Server] nvarchar(255) NULL,
    [IncludeFavorites] int NULL DEFAULT 0,
    [SkipFields] int NULL DEFAULT 0,
    [ImportOptions] int NULL DEFAULT 0
);
CREATE TABLE [SetupFactoring] (
    [SetupFactoringID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Address] nvarchar(255) NULL,
    [City] nvarchar(255) NULL,
    [InvoiceText] nvarchar(max) NULL,
    [BankAccount] nvarchar(255) NULL,
    [KIDLayout] nvarchar(max) NULL,
    [ClientNo] nvarchar(255) NULL,
    [CustomerNo] int NULL DEFAULT 0,
    [Email] nvarchar(255) NULL,
    [AddInvoiceText] bit NULL DEFAULT 0,
    [FactoringLayout] int NULL DEFAULT 0,
    [Username] nvarchar(255) NULL,
    [Password] nvarchar(255) NULL
);
CREATE TABLE [SetupHq] (
    [SetupHqId] int IDENTITY(1,1) PRIMARY KEY,
    [LastUpdate] datetime NULL,
    [SendStatus] bit NULL DEFAULT 0,
    [NoPictures] bit NULL DEFAULT 0,
    [SendOptions] int NULL DEFAULT 0
);
CREATE TABLE [SetupMobilePayment] (
    [SetupMobilePaymentId] int IDENTITY(1,1) PRIMARY KEY,
    [VippsClientId] nvarchar(255) NULL,
    [VippsClientSecret] nvarchar(255) NULL,
    [VippsSubscriptionKey] nvarchar(255) NULL,
    [VippsMerchantSerialNumber] nvarchar(255) NULL,
    [AskMobileNumber] bit NULL DEFAULT 0
);
CREATE TABLE [SetupPrinting] (
    [SetupPrintingID] int IDENTITY(1,1) PRIMARY KEY,
    [TelreToring] int NULL DEFAULT 0,
    [DoNotPrintGiftCardSummary] bit NULL DEFAULT 0,
    [DoNotPrintReceipt] bit NULL DEFAULT 0,
    [QrOnTempReceipt] int NULL DEFAULT 0,
    [PackingListText] nvarchar(max) NULL,
    [PickingListName] nvarchar(255) NULL,
    [PickingListSort] bit NULL DEFAULT 0,
    [PickingListGroup] int NULL DEFAULT 0,
    [SelviFenText] nvarchar(max) NULL,
    [PurchaseOrderText] nvarchar(max) NULL,
    [PurchaseOrderShowPrices] bit NULL DEFAULT 0,
    [SelviFenA4] bit NULL DEFAULT 0,
    [CashOrdersOfTodayWithSelviFen] bit NULL DEFAULT 0,
    [RefundNoteCount] int NULL DEFAULT 0,
    [PackingListA4] bit NULL DEFAULT 0,
    [InvoiceLineFontSize] real NULL DEFAULT 0,
    [PickingListAskPrint] bit NULL DEFAULT 0,
    [PackingListNoPrice] bit NULL DEFAULT 0,
    [ExtraCashOrderLine] bit NULL DEFAULT 0,
    [MarkOfferPrice] bit NULL DEFAULT 0,
    [MoveInvoiceNo] bit NULL DEFAULT 0,
    [InvoiceFeeName] nvarchar(255) NULL,
    [TempCashReceiptText] nvarchar(max) NULL,
    [AddressOnReceipt] bit NULL DEFAULT 0,
    [SpecifyArticleGroup] bit NULL DEFAULT 0,
    [SpecifyArticleGroup2] bit NULL DEFAULT 0,
    [SpecifySupplierArticleNo] bit NULL DEFAULT 0,
    [PickinglistLayout] int NULL DEFAULT 0,
    [InvoiceWithVat] bit NULL DEFAULT 0,
    [RefundNoteText] nvarchar(max) NULL,
    [NoCashOrderInfo] bit NULL DEFAULT 0,
    [InvoiceText] nvarchar(max) NULL,
    [InvoiceCopies] int NULL DEFAULT 0,
    [MergeLinesReceipt] bit NULL DEFAULT 0,
    [InvoiceFoldingMark] bit NULL DEFAULT 0,
    [PackingListExtraLine] bit NULL DEFAULT 0,
    [COOTAWDT] bit NULL DEFAULT 0,
    [InvoiceZeroDiscountString] nvarchar(255) NULL,
    [LineWithArticleNo] bit NULL DEFAULT 0,
    [NetReceipt] bit NULL DEFAULT 0,
    [PickingListText] nvarchar(max) NULL,
    [PrintOrderReferencesWithSelviFen] bit NULL DEFAULT 0,
    [EmailInvoiceSubject] nvarchar(255) NULL,
    [EmailInvoiceText] nvarchar(max) NULL,
    [EmailPurchaseSubject] nvarchar(255) NULL,
    [EmailPurchaseText] nvarchar(max) NULL,
    [InvoiceArchivePath] nvarchar(255) NULL,
    [EmailFirstTimeInvoiceText] nvarchar(max) NULL,
    [LastTwoOrderIdBold] bit NULL DEFAULT 0,
    [SpecifyVatOnReceipt] bit NULL DEFAULT 0,
    [SingleLineReceipt] bit NULL DEFAULT 0,
    [NoInvoiceProjectInfo] bit NULL DEFAULT 0,
    [InvoiceToNormalPrinter] bit NULL DEFAULT 0,
    [ReturnNoteText] nvarchar(max) NULL,
    [PrintCashCounts] bit NULL DEFAULT 0,
    [SmallestDenominationInvoice] decimal(18,4) NULL DEFAULT 0,
    [EHFInvoicePath] nvarchar(255) NULL,
    [SignaturePdfPath] nvarchar(max) NULL,
    [ReturnNoteType] int NULL DEFAULT 0,
    [EHFInvoiceName] nvarchar(255) NULL,
    [PickingListLineSize] real NULL DEFAULT 0,
    [PickingListFullBongOnChange] bit NULL DEFAULT 0,
    [PickingListSpecifyPrice] bit NULL DEFAULT 0,
    [SelvifenDiscountCheck] bit NULL DEFAULT 0,
    [GiftCardText] nvarchar(max) NULL,
    [PhoneOnInvoice] bit NULL DEFAULT 0,
    [ReceiptText] nvarchar(max) NULL,
    [KidCode] nvarchar(255) NULL,
    [OCRMod11] bit NULL DEFAULT 0,
    [EAServiceLevel] int NULL DEFAULT 0,
    [EASubscriptionNo] int NULL DEFAULT 0,
    [ExternalLoyaltyString] nvarchar(255) NULL,
    [EHFDeliveryMethod] int NULL DEFAULT 0,
    [EHFUserName] nvarchar(255) NULL,
    [EHFPassword] nvarchar(255) NULL,
    [EHFPrivateKey] nvarchar(255) NULL,
    [PickingListSplitGroup] bit NULL DEFAULT 0,
    [PickingListTotalPrint1] int NULL DEFAULT 0,
    [PickingListTotalPrint2] int NULL DEFAULT 0,
    [PickingListTotalPrint3] int NULL DEFAULT 0,
    [PickingListTotalPrint4] int NULL DEFAULT 0,
    [InvoiceArchiveUser] nvarchar(255) NULL,
    [InvoiceArchivePsw] nvarchar(255) NULL,
    [SpecifyOfferPrice] bit NULL DEFAULT 0,
    [SpecifyDiscounts] bit NULL DEFAULT 0,
    [PrioritizeNobb] bit NULL DEFAULT 0,
    [DirectDebitCustomerUnitId] int NULL
);
CREATE TABLE [SetupReminders] (
    [SetupReminderId] int IDENTITY(1,1) PRIMARY KEY,
    [NoticeName] nvarchar(255) NULL,
    [NoticeDays] int NULL DEFAULT 0,
    [NoticeText] nvarchar(max) NULL,
    [ExternalCollection] bit NULL DEFAULT 0,
    [SkipCollectionNotice] bit NULL DEFAULT 0
);
CREATE TABLE [SetupUI] (
    [SetupUIID] int IDENTITY(1,1) PRIMARY KEY,
    [adminemail] nvarchar(255) NULL,
    [ShowColorCode] bit NULL DEFAULT 0,
    [UseCleanCash] bit NULL DEFAULT 0,
    [CashJournalType] int NULL DEFAULT 0,
    [InvoiceJournalType] int NULL DEFAULT 0,
    [WebJournalType] int NULL DEFAULT 0,
    [CashJournalCompact] bit NULL DEFAULT 0,
    [InvoiceJournalSpecified] bit NULL DEFAULT 0,
    [CustomerNoStart] int NULL DEFAULT 0,
    [CustomerNoEnd] int NULL DEFAULT 0,
    [DisableGtin98] bit NULL DEFAULT 0,
    [CashJournalWithSelvifens] bit NULL DEFAULT 0,
    [FlagAsCustomerVoucherIfCustomerMissing] bit NULL DEFAULT 0,
    [UseLiveCurrencyRateForGoodsReceipt] bit NULL DEFAULT 0,
    [CashJournalDescription] nvarchar(max) NULL,
    [ShowSCMatrix] bit NULL DEFAULT 0,
    [DoNotShowGiftCardSummary] bit NULL DEFAULT 0,
    [HideBankPaymentButton] bit NULL DEFAULT 0,
    [DisableCountTimesArticleNo] bit NULL DEFAULT 0,
    [ALTALIOLinkOnStartup] bit NULL DEFAULT 0,
    [PostAcObject] bit NULL DEFAULT 0,
    [PostDepartment] bit NULL DEFAULT 0,
    [PostProject] bit NULL DEFAULT 0
);
CREATE TABLE [ShippingMethods] (
    [ShippingMethodId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL
);
CREATE TABLE [Signatures] (
    [SignatureId] int IDENTITY(1,1) PRIMARY KEY,
    [Signature] nvarchar(max) NULL,
    [ReceiptNo] int NULL DEFAULT 0,
    [SignatureType] int NULL DEFAULT 0,
    [SelviFenGroupId] int NULL,
    [OrderId] int NULL,
    [KeyVersion] nvarchar(255) NULL,
    [LogId] int NULL
);
CREATE TABLE [SizeColors] (
    [SizeColorID] int IDENTITY(1,1) PRIMARY KEY,
    [ArticleID] int NULL,
    [SizeId] int NULL,
    [ColorId] int NULL,
    [Discontinued] bit NULL DEFAULT 0,
    [SizeInfo] nvarchar(max) NULL,
    [SupplierArtNo] nvarchar(255) NULL,
    [MinimumStock] decimal(18,4) NULL DEFAULT 0,
    [MaximumStock] decimal(18,4) NULL DEFAULT 0
);
CREATE TABLE [Sizes] (
    [SizeId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Code] nvarchar(255) NULL
);
CREATE TABLE [snseries] (
    [serialnumber] nvarchar(255) NULL,
    [numbertype] int NULL DEFAULT 0,
    [articleid] int NULL
);
CREATE TABLE [Suppliers] (
    [SupplierID] int IDENTITY(1,1) PRIMARY KEY,
    [SupplierNo] int NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [MailingAddress] nvarchar(255) NULL,
    [MailingZip] nvarchar(255) NULL,
    [MailingCity] nvarchar(255) NULL,
    [VisitingAddress] nvarchar(255) NULL,
    [VisitingZip] nvarchar(255) NULL,
    [VisitingCity] nvarchar(255) NULL,
    [Telephone] nvarchar(255) NULL,
    [Telefax] nvarchar(255) NULL,
    [Email] nvarchar(255) NULL,
    [Contact] nvarchar(255) NULL,
    [WebAddress] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [BankAccount] nvarchar(255) NULL,
    [ContactTelephone] nvarchar(255) NULL,
    [RowVersion] rowversion NULL,
    [GLN] nvarchar(255) NULL,
    [PurchaseOrderLayout] int NULL DEFAULT 0,
    [CustomerNo] nvarchar(255) NULL,
    [AttachXML] bit NULL DEFAULT 0,
    [CompanyNo] nvarchar(255) NULL,
    [CountryId] int NULL,
    [DefaultDiscount] decimal(18,4) NULL DEFAULT 0,
    [Status] int NULL DEFAULT 0
);
CREATE TABLE [Transporters] (
    [TransporterID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [TrackingUrl] nvarchar(255) NULL,
    [PackageNoRequired] bit NULL DEFAULT 0
);
CREATE TABLE [Units] (
    [UnitID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [UnitNo] int NULL DEFAULT 0,
    [UNECERec20] nvarchar(255) NULL
);
CREATE TABLE [Users] (
    [UserId] int IDENTITY(1,1) PRIMARY KEY,
    [ComputerName] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [InDate] datetime NULL
);
CREATE TABLE [ValidCustomerArticleGroup2s] (
    [ValidCustomerArticleGroup2ID] int IDENTITY(1,1) PRIMARY KEY,
    [CustomerID] int NULL,
    [ArticleGroup2ID] int NULL
);
CREATE TABLE [ValidGiftCards] (
    [ValidGiftCardId] int IDENTITY(1,1) PRIMARY KEY,
    [GiftCardNo] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [CustomerId] int NULL
);
CREATE TABLE [VatRules] (
    [VatRuleId] int IDENTITY(1,1) PRIMARY KEY,
    [CustomerID] int NULL,
    [VatType] int NULL DEFAULT 0,
    [CustomerGroupID] int NULL,
    [ArticleGroupID] int NULL,
    [ArticleID] int NULL
);
CREATE TABLE [Vats] (
    [VatID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Percentage] decimal(18,4) NULL DEFAULT 0,
    [AccountSale] int NULL DEFAULT 0,
    [SalesAccount] int NULL DEFAULT 0,
    [ExternalVatCode] nvarchar(255) NULL
);
CREATE TABLE [WebArticleGroup1s] (
    [WebArticleGroup1ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [SortOrder] int NULL DEFAULT 0
);
CREATE TABLE [WebArticleGroup2s] (
    [WebArticleGroup2ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [SortOrder] int NULL DEFAULT 0
);
CREATE TABLE [WebArticleGroup3s] (
    [WebArticleGroup3ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [SortOrder] int NULL DEFAULT 0
);
CREATE TABLE [WebPaymentTypes] (
    [WebPaymentTypeId] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Account] int NULL DEFAULT 0
);
CREATE TABLE [webshop] (
    [CustomerID] int NULL,
    [WsUrl] nvarchar(255) NULL,
    [ObsatiaId] int NULL,
    [Password] nvarchar(255) NULL,
    [FreightArticleId] int NULL,
    [ExtraCostArticleId] int NULL,
    [EmployeeId] int NULL,
    [PickingListMode] int NULL DEFAULT 0,
    [UseWebArticleGroups] bit NULL DEFAULT 0,
    [CreateCustomers] bit NULL DEFAULT 0,
    [CustomerGroupId] int NULL,
    [OrderTemplateId] int NULL,
    [AutoDelivery] bit NULL DEFAULT 0,
    [LocationId] int NULL,
    [PickingListPrinter] int NULL DEFAULT 0,
    [QueueGetOrders] int NULL DEFAULT 0
);
CREATE TABLE [WebshopQueue] (
    [webshopqueueid] int IDENTITY(1,1) PRIMARY KEY,
    [ot] int NULL DEFAULT 0,
    [oid] int NULL,
    [returnmessage] nvarchar(max) NULL,
    [retrytime] datetime NULL,
    [info] nvarchar(max) NULL,
    [IDX_WebshopQueue_Sort] int NULL DEFAULT 0
);
-- Stock figures per article (aid) that Article and RelayServer join, as SizeColor.RefreshStock
-- computes them per size/colour: received purchase lines (LineType 2), delivered order lines
-- (cash, credit and invoiced orders), quantities still to receive, open order lines, and the same
-- at locations exempt from availability or for order templates that don't affect it.
CREATE VIEW Received AS
SELECT ArticleID AS aid, SUM([Count]) AS c FROM PurchaseOrderLines WHERE LineType=2 GROUP BY ArticleID;
CREATE VIEW ReceivedExempt AS
SELECT PurchaseOrderLines.ArticleID AS aid, SUM([Count]) AS c FROM PurchaseOrderLines INNER JOIN Locations ON PurchaseOrderLines.LocationID=Locations.LocationID
WHERE Locations.ExemptAvailability=1 AND LineType=2 GROUP BY PurchaseOrderLines.ArticleID;
CREATE VIEW Sold AS
SELECT OrderLines.ArticleID AS aid, SUM([Count]) AS c FROM OrderLines INNER JOIN Orders ON OrderLines.OrderID=Orders.OrderID
WHERE (OrderType=1 OR OrderType=3 OR (OrderType=2 AND InvoiceNo>0)) AND (LineType=0 OR LineType=3) GROUP BY OrderLines.ArticleID;
CREATE VIEW SoldExempt AS
SELECT OrderLines.ArticleID AS aid, SUM([Count]) AS c FROM OrderLines INNER JOIN Orders ON OrderLines.OrderID=Orders.OrderID INNER JOIN Locations ON OrderLines.LocationID=Locations.LocationID
WHERE Locations.ExemptAvailability=1 AND (OrderType=1 OR OrderType=3 OR (OrderType=2 AND InvoiceNo>0)) AND (LineType=0 OR LineType=3) GROUP BY OrderLines.ArticleID;
CREATE VIEW InPurchase AS
SELECT PurchaseOrderLines.ArticleID AS aid, SUM(ToRecieveAverage) AS c FROM PurchaseOrderLines INNER JOIN PurchaseOrders ON PurchaseOrders.PurchaseOrderID=PurchaseOrderLines.PurchaseOrderID
WHERE OrderType=0 AND AllRecieved=0 AND LineType<>2 GROUP BY PurchaseOrderLines.ArticleID;
CREATE VIEW InOrder AS
SELECT OrderLines.ArticleID AS aid, SUM([Count]) AS c FROM OrderLines INNER JOIN Orders ON OrderLines.OrderID=Orders.OrderID
WHERE (OrderType=0 OR (OrderType=2 AND ISNULL(InvoiceNo,0)=0)) AND (LineType=0 OR LineType=3) GROUP BY OrderLines.ArticleID;
CREATE VIEW InOrderExempt AS
SELECT OrderLines.ArticleID AS aid, SUM([Count]) AS c FROM OrderLines INNER JOIN Orders ON OrderLines.OrderID=Orders.OrderID INNER JOIN Locations ON OrderLines.LocationID=Locations.LocationID
WHERE Locations.ExemptAvailability=1 AND (OrderType=0 OR (OrderType=2 AND ISNULL(InvoiceNo,0)=0)) AND (LineType=0 OR LineType=3) GROUP BY OrderLines.ArticleID;
CREATE VIEW InOrderNotAffects AS
SELECT OrderLines.ArticleID AS aid, SUM([Count]) AS c FROM OrderLines INNER JOIN Orders ON OrderLines.OrderID=Orders.OrderID INNER JOIN OrderTemplates ON Orders.OrderTemplateID=OrderTemplates.OrderTemplateID
WHERE OrderTemplates.AffectsAvailability=0 AND (OrderType=0 OR (OrderType=2 AND ISNULL(InvoiceNo,0)=0)) AND (LineType=0 OR LineType=3) GROUP BY OrderLines.ArticleID;
CREATE VIEW InOrderExemptNotAffects AS
SELECT OrderLines.ArticleID AS aid, SUM([Count]) AS c FROM OrderLines INNER JOIN Orders ON OrderLines.OrderID=Orders.OrderID INNER JOIN OrderTemplates ON Orders.OrderTemplateID=OrderTemplates.OrderTemplateID INNER JOIN Locations ON OrderLines.LocationID=Locations.LocationID
WHERE Locations.ExemptAvailability=1 AND OrderTemplates.AffectsAvailability=0 AND (OrderType=0 OR (OrderType=2 AND ISNULL(InvoiceNo,0)=0)) AND (LineType=0 OR LineType=3) GROUP BY OrderLines.ArticleID;

-- The one setup row: Setup.Refresh reads ApproveSelvifens, ProVersion, LicenceCode3 and
-- AutoItuReconciliation without a null check (its other columns stay NULL, which the reader turns
-- into its own defaults); the services refuse a database below version 2; the number series start
-- at 1; cash sales go to the cash customer, number 1. No licence key.
INSERT INTO Setup (DbVersion, ApproveSelvifens, ProVersion, LicenceCode3, AutoItuReconciliation, ALTALIOService, CashCustomer,
    NextCashJournalNo, NextWebJournalNo, NextCashSpecificationNo, NextInvoiceJournalNo, NextInvoiceNo)
SELECT '2.0', 0, 0, '', 0, 0, 1, 1, 1, 1, 1, 1 WHERE NOT EXISTS (SELECT * FROM Setup);
INSERT INTO Customers (CustomerNo, Name, VatTax, Status)
SELECT 1, 'Kontantkunde', 1, 0 WHERE NOT EXISTS (SELECT * FROM Customers WHERE CustomerNo = 1);
