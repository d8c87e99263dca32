Imports System

''' <summary>
''' Members take numbers from 0 in declaration order, Stadion 0 up to Stand013 9. A member
''' inserted above another renumbers every later one, so any value already held as a number
''' would then read as a different format.
''' </summary>
<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum EdiFormatEnum
    Stadion
    EFO_NELFO
    Malorama
    WELROZO
    Forlagssentralen
    SentralDistribusjon
    YVL
    ALTALIO
    Panduro
    Stand013
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum PaddingEnum
    None
    Left
    Right
    LeftClip
    RightClip
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum PickingListLayout
    ''' <summary>
    ''' Value 1 is not used, so Standard is 0 and the next member is 2. An Integer of 1 cast to
    ''' this type is still accepted but names no member.
    ''' </summary>
    Standard = 0
    IncludeOthers = 2
    IncludeSameGroup = 3
    IncludeSameGroupKitchen = 4
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumPrinterConverter))>
Public Enum OrderDocumentPrinter
    ''' <summary>
    ''' Numbering starts at 1, so a field of this type left at its default of 0 matches no
    ''' member until it is set.
    ''' </summary>
    NoPrint = 1
    CashPrinter = 2
    PickingListPrinter = 3
    Printer = 4
    ExtraPrinter1 = 5
    ExtraPrinter2 = 6
    ExtraPrinter3 = 7
    LabelPrinter = 8
    ExtraPrinter4 = 9
    ExtraPrinter5 = 10
    ExtraPrinter6 = 11
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumPrinterConverter))>
Public Enum MainGroupPickingListPrinterType
    ''' <summary>
    ''' The names repeat those of OrderDocumentPrinter in another order (Printer comes last here,
    ''' LabelPrinter is absent), so the numbers differ: ExtraPrinter1 is 4 here and 5 there, and 4
    ''' there is Printer. Convert between the two types by name, never by number.
    ''' </summary>
    NoPrint = 1
    CashPrinter = 2
    PickingListPrinter = 3
    ExtraPrinter1 = 4
    ExtraPrinter2 = 5
    ExtraPrinter3 = 6
    ExtraPrinter4 = 7
    ExtraPrinter5 = 8
    ExtraPrinter6 = 9
    Printer = 10
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum EAServiceLevel
    ' What to do with output
    ReturnToSender
    ShredIfAddressUnknown
    ShredAlways
End Enum

' Invoice frequency on regular customers
<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum InvoiceFrequencyEnum
    Month
    Week
    Day
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum OrderTotalLayout
    ' Which numbers to show in sale total
    OnlyTotal ' Just show total
    ShowVat    ' Show VAT base
    ShowContribution ' Show Contribution, VAT base and VAT Percentage
    ShowCombo ' Show Total and Contribution percentage
    ShowCount ' Show item count
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum StockOrderLayout
    Counting
    Summary
    CountingWithStock
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum CustomerMatchEnum
    NoMatch
    Custom
    ByWebshopId
    ByCompanyNo
    ByNameAddress
End Enum

Public Enum InputWantedValueType
    Text
    Password
    Confirmation
    ''' <summary>
    ''' Brackets escape the keyword Option; the member is still named Option.
    ''' </summary>
    [Option]
End Enum

''' <summary>
''' Each day is its own bit, so a set of days is the sum: Saturday Or Sunday is 96, and all
''' seven days are 127. UseFromToHours at 128 sits above the day bits, so testing it with And
''' never touches a day.
''' </summary>
<Flags()>
<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum LimitOfferPrice
    Monday = 1
    Tuesday = 2
    Wednesday = 4
    Thursday = 8
    Friday = 16
    Saturday = 32
    Sunday = 64
    UseFromToHours = 128
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum PriceToRound
    SalesPrice
    NetPrice
    OfferPriceWithVat
    OfferPrice
    AlternativePrice
    AlternativePriceWithVat
    AlternativePrice2
    AlternativePrice2WithVat
    WebPrice
End Enum

Public Enum OLPriceType
    Unknown
    Manual
    Offer
    Alternative
    CustomerDiscount
    AlternativeVat
End Enum

Public Enum OLDiscountType
    Unknown
    Manual
    CustomerDiscount
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum AltalioMobileGroup
    Standard
    Group1
    Group2
    Group3
    Group4
    Group5
    Group6
    Group7
    Group8
    Group9

    ''' <summary>
    ''' Groups run from 0 to 9 and None stands alone at 99, leaving 10 to 98 for further groups
    ''' without moving None.
    ''' </summary>
    None = 99
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum OrderType
    ''' <summary>
    ''' All (-1) is no order type of its own: a filter of every type (Log.ReadLog's default).
    ''' </summary>
    All = -1
    None
    Cash
    Credit
    Webshop
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum DenyDeleteEnum
    Allowed
    Denied
    DeniedButLast
    DeniedButUnsaved
End Enum

Public Enum VoucherOriginEnum
    NotSpecified
    CashJournal
    InvoiceJournal
    WebJournal
End Enum

Public Enum VoucherTypeEnum
    NotSpecified
    InvoicePaidCash
    SelviFenLine
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum JournalType
    Manual
    Daily
    Weekly
    Monthly
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum CustDiscPriceType
    DiscountOnly
    NetPrice
    CostPrice
    AlternativePrice2
    PurchasePrice
    SuggestedPrice
    AlternativePrice
    AveragePurchasePrice
    Price1
    Price2
    Price3
    Price4
    Price5
    Price6
    Price7
    Price8
    Price9
    Price10
End Enum

''' <summary>
''' Bits for Or-combining which events get printed. The names overlap LogTypeEnum but the
''' numbers do not line up: OrderDeleted is 8 here and 12 there, and CashDrawerOpenedByKey is 16
''' here and 20 there. Map between the two by name.
''' </summary>
<Flags()>
<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum TelreTorEnum
    OrderCanceled = 1 ' A whole order was canceled. All lines were canceled as having been purchased as cash
    OrderLineDeleted = 2 ' One item was deleted from order as having been purchased as cash
    CashDrawerOpened = 4 ' As reported by the Cash drawer
    OrderDeleted = 8 ' When admin delete an order
    CashDrawerOpenedByKey = 16 ' An extra open for cash removal, manually initiated
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum LogTypeEnum
    ''' <summary>
    ''' Every number is set explicitly and runs without a gap from 0 to 47. Declaration order
    ''' does not matter, but an existing number must keep its meaning; new entries go after 47.
    ''' </summary>
    OrderCanceled = 0 ' A whole order was canceled. All lines were canceled as having been purchased as cash
    OrderLineDeleted = 1 ' One item was deleted from order as having been purchased as cash
    CashDrawerOpened = 2 ' As reported by the Cash drawer
    ITU = 3
    CashWithdrawal = 4 ' Moved from cash drawer
    CashReceipt = 5
    TemporaryCashReceipt = 6
    DepositReceipt = 7
    PackingList = 8
    SMS = 9
    Backup = 10
    OrderLineChanged = 11
    OrderDeleted = 12 ' When admin delete an order
    WebShop = 13 ' Webshop message
    ManualCashReceipt = 14 ' FP printer used to print receipts
    NoPrintCashReceipt = 15 ' No Printer were used to print receipts
    CanceledReceive = 16 'When a receive stock order is canceled
    AdminEmail = 17 ' Send by email instead of printed document
    Selvifen = 18
    CashDrawerOpenedByReceipt = 19 ' An extra open for cash removal, automatic in pos
    CashDrawerOpenedByKey = 20 ' An extra open for cash removal, manually initiated
    Login = 21
    Logout = 22
    ProgramUpdated = 23
    ArticleChanged = 24
    PriceQuery = 25
    InvoicePrinted = 26
    InvoiceAccepted = 27
    CountReduced = 28
    Xreport = 29
    Zreport = 30
    PriceReduced = 31
    AmountReduced = 32
    PriceIncreased = 33
    AmountIncreased = 34
    CountIncreased = 35
    DiscountChanged = 36
    BalanceVerified = 37
    PickingListPrinted = 38
    CashJournal = 39
    InvoiceJournal = 40
    WebJournal = 41
    Split = 42
    InvoiceErrors = 43
    SelvifenChanges = 44
    InvoiceCanceled = 45
    PickingListMessagePrinted = 46
    OrderTemplateChanged = 47
    ParkOnRoomSettleOrder = 48
    ErrorMessage = 49
    OrderAborted = 50
    CashReceiptPaid = 51
    ReprintCashReceipt = 52
    OrderCreated = 53
    Action = 54
    ArticleCancelUnSaved = 55
    CollectingOrderClosed = 56
    Credit = 57
    ForeignReceiptNo = 58
    OrderLineAdjusted = 59
    OrderLinePartReturned = 60
    OrderStatusChanged = 61
    ReceiptRetrievedOverCounter = 62
    RemovedUnsavedLine = 63
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum LoyaltyCardTypeEnum
    Scan
    Enter
    MobileNo
    CustomerNo
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum WebPurchaseType
    Normal
    ContactToPurchase
    ContactForPrice
    PromotionalItem
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum PickingListGroupEnum
    None = 0
    ByGroup = 1
    ByRule = 2
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum OrderLineArticleSearchOrderEnum
    NotSet
    ArticleNo
    EanNo
    Name
    NobbNo
    SupplierArticleNo
    ManufacturerArticleNo
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum EmploymentStatusEnum
    Active
    Terminated
    Sick
    SickWithoutPay
    Leave
    LeaveWithoutPay
    LaidOff
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum ReturnNoteTypeEnum
    ByOrderLineRef
    WithArticleNoAndPrice
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum RoundingRuleType
    Nearest
    Up
    Down
    Fixed
End Enum

Public Enum BarCodeType
    Code128
    Ean
    Interleaved2of5
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum EdiTypeEnum
    SendPurchaseOrder
    ReadPurchaseOrder
    ReadPackingList
End Enum

''' <summary>
''' Numbers are implicit from 0 in this order, and the value is persisted. Reordering or
''' inserting members would change how existing invoices read.
''' </summary>
<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum InvoiceState ' Stores in SalesDocumentInvoice.AccountingInvoiceState
    Open
    PartlyPayed
    Settled
    AutoSettled
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum InvoiceStatus ' Stores in SalesDocument. 10 = Normal is 0!
    Normal
    Postponed
    Dispute
    NoReminders
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum InvoicePaymentType
    Bank ' Paid through bank
    OCRPayment ' Paid OCR by OCR
    Cash ' Paid with cash
    CreditNote ' Paid with a CreditNoteCustomer
    BalanceFromAccounting ' Should be balanced from Accounting
End Enum

Public Enum ITUFormAccumulatorUpdateEnum
    ''' <summary>
    ''' These share names with ITUAccumulatorUpdateEnum but not numbers or order. Standard is
    ''' &amp;H20 here and 0 there, while 0 here is NotDefined. NoUpdate is &amp;H30 here but 3
    ''' there, where ReservedForFutureUse is 4. Map between the two by name.
    ''' </summary>
    NotDefined = 0
    Standard = &H20
    ManualOfflineBackupSolution = &H21
    Offline = &H22
    ReservedForFutureUse = &H23
    NoUpdate = &H30
End Enum

Public Enum ITUReconciliationEnum
    NoContactWithTerminal = 0
    TransactionOK = 1
    TransactionRejected = 2
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum Host2TErrorCodesEnum
    ''' <summary>
    ''' The hundreds digit groups the codes: 1xx are connection and device faults, 2xx card and
    ''' transaction refusals, and 3xx internal faults.
    ''' </summary>
    ERR_100 = 100 ' Connection to acquirer temporarily down – commit/reversal stored. Try again in a few minutes.
    ERR_101 = 101 ' Device error
    ERR_102 = 102 ' Connection to acquirer down – commit/reversal stored. Contact supplier.
    ERR_103 = 103 ' Common failure or incorrect parameter
    ERR_104 = 104 ' Stored Reversal Unsuccessful – contact supplier
    ERR_105 = 105 ' Credit Unsuccessful Contact supplier
    ERR_106 = 106 ' Stored Reconciliation and Reversals Unsuccessful – contact supplier
    ERR_107 = 107 ' Not ready – pending transactions causing invalid state
    ERR_108 = 108 ' Sending and writing to EFT journal failed. No transaction performed
    ERR_200 = 200 ' Not valid card
    ERR_201 = 201 ' PIN counter exceeded (smart card)
    ERR_202 = 202 ' Illegal transaction (e.g. refund above max amount, deposit not switched on, etc.)
    ERR_203 = 203 ' PIN tries exceeded
    ERR_204 = 204 ' Request denied, missing cardholder authentication
    ERR_205 = 205 ' Incorrect PIN
    ERR_206 = 206 ' Session number does not match (ITL local session number vs. tag 57 received by commit message), try again
    ERR_207 = 207 ' Failed: Not allowed to load an equal or lower transaction sequence no to the EMV kernel DB. Try again
    ERR_208 = 208 ' Transaction cancelled by user
    ERR_209 = 209 ' Transaction type Refund is not supported (Payment terminal does not support this transaction type)
    ERR_210 = 210 ' Transaction type is not supported (A generic return code)
    ERR_211 = 211 ' Amount exceeds the maximum amount (For example transfer or withdrawal amount)
    ERR_212 = 212 ' Transaction is not allowed for this card
    ERR_213 = 213 ' The enrollment procedure failed.
    ERR_214 = 214 ' Illegal Master-Pin
    ERR_215 = 215 ' Sion not open
    ERR_216 = 216 ' HSM error
    ERR_217 = 217 ' HSM Mac compare error
    ERR_218 = 218 ' Central system compare mac error
    ERR_300 = 300 ' Internal error. Contact supplier
    ERR_301 = 301 ' PTID update failure, Contact supplier.
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum SerialNumberType
    None
    Sales
    SalesAndPurchase
    MatchOnSale ' Will check for identical dates  in sales and purchases and fail if multiple dates are discovered
    MatchOnReturn ' Will check for identical dates  in sales and returns (best before and use by)
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum VatType
    Normal
    Alternative
    None
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum VatTypeEnum
    Normal
    NotDecuctable
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum FactoringLayoutEnum
    None
    SGFinans
    SveaFinans
    GothiaFinans
    DnB
    NordeaFinans
End Enum

Public Enum ITUVerificationMethod
    PinBased = &H30 '            '0'
    SignatureBased = &H31 '      '1'
    ePurseTransaction = &H32 '   '2'
    LoyaltyTransaction = &H33    ' '3'
End Enum

Public Enum ITUFormVerificationMethodEnum
    NotDefined = 0
    ''' <summary>
    ''' The four shared names carry the same numbers as in ITUVerificationMethod, plus
    ''' NotDefined at 0. A cast between the two types keeps the meaning for those four.
    ''' </summary>
    PinBased = &H30
    SignatureBased = &H31
    ePurseTransaction = &H32
    LoyaltyTransaction = &H33
End Enum

Public Enum ITUAccumulatorUpdateEnum
    Standard
    ManualOfflineBackupSolution
    Offline
    NoUpdate
    ReservedForFutureUse
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum InvoiceLanguage
    RegionalInfo
    Norwegian_Nynorsk
    English
    Spanish
    Norwegian
    Swedish
    EnglishIsoDate
    Chinese
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum Gender
    NotSpecified
    Male
    Female
    NonBinary
End Enum

Public Enum SendAmountType
    ''' <summary>
    ''' Declaration order is not numeric order here. Deposit (56) is listed after
    ''' Cash_Withdrawal (57), and 51 to 53 and 55 are unused. Enum.GetValues returns members
    ''' sorted by value, so there Deposit comes before Cash_Withdrawal.
    ''' </summary>
    EFT_Authorisation = 48
    Refund = 49
    Reversal = 50
    Balance_Inquiry = 54
    Cash_Withdrawal = 57
    Deposit = 56
    Load_Epurse_card = 58
End Enum

Public Enum ITUSendAmountEnum
    NoContactWithTerminal = 0
    TransactionOK = 1
    TransactionNotOK = 2
End Enum

Public Enum WebshopOrderStatus
    FullyDelivered = 3
    ReceivedALTALIO = 4
    PartlyDelivered = 5
    FailMessageToAdmin = 7
    FailMessageToCustomer = 8
    ResendCreditApplicant = 11
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum PaymentTypeEnum
    ' Negative numbers are reserved for Predefined defaults values in database
    ' which can not be saved locally without error
    ' another reason is that foreign key dissapear if zero is used
    ' so value zero and negative numbers in tblPaymentType must be used
    ' for system default values only (not deletable and not changeable)
    BankCard = 0
    ''' <summary>
    ''' -8 has no member, so Rounding is -9 and the list continues downward from there.
    ''' </summary>
    Cash = -1
    CreditVoucher = -2
    GiftCard = -3
    Check = -4
    Currency = -5
    EGiftCard = -6
    CashMachine = -7
    Rounding = -9
    ALTALIOGiftCard = -10
    ALTALIOCreditNote = -11
    Booking = -12
    mCash = -13
    CustomPaymentMethod = -14
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum ShelfLifeTypeEnum
    UseBy
    BestBefore
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum InvoiceLayout
    NoGiro
    NoGiro2 ' Different stocking
    WithGiro
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum DiscountTypeEnum
    CheapestDiscount
    PackagePrice
    DiscountAmount
    Discount
End Enum

Public Enum ItuFormResultEnum
    NotDefined = 0
    Approved = &H20
    Rejected = &H21
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum QrOnTempReceipt
    ShowWithPaymentOption
    Show
    Hide
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum CustomerLabelType
    PlasticCard
    PlasticCard2
    SetCustomerAndSaveToOrderTemplate
    NumberNameBarcode
    Barcode
    AddressLabel
    EmployeeCard
    SeasonCard
End Enum

Public Enum ItuFormOperationEnum
    Connecting
    Purchase
    Reversal
    Deposit
    Reconciliation
    BalanceInquiry
    PrintStoredReports
    Refund
    ReportLastThree
    PrintConfig
    XReport
    ZReport
    PrintLastReceipt
    ManualEntryOfPAN
End Enum

Public Enum ReferenceType
    ''' <summary>
    ''' A class with this same name exists in DRANEVEX.EHF. Code inside that namespace gets the
    ''' class, not this enum, unless it writes DRANEVEX.ReferenceType.
    ''' </summary>
    TaxFreeDocumentId = 0
    CentralizedGiftCardNo = 1
    CentralizedCreditNoteNo = 2
    WebShopOrderId = 3
    LoyaltyCard = 4
    LoyaltyDiscount = 5
    ItuOptionalData = 6
    WaiterAppOrderRef = 7      'Reference to Order in the WaiterApp
    WaiterAppOrderlineRef = 8  'Reference to OrderLine in the WaiterApp
    WaiterAppPaymentRef = 9    'Reference to PaymentLine in the WaiterApp
    WaiterAppRequestId = 10    'Reference to Request Answer in the WaiterApp
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum SelviFenGroupStatus
    Idle
    InUse
    Settled
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum SpecifyQuantitiesEnum
    DoNotSpecify
    SpecifyCurrentOrder
    SpecifySameLine
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum HandHeldStockOrderStatusEnum
    InUse
    Ready
    Finished
    Deleted
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum HandHeldStockOrderTypeEnum
    SalesOrder
    PurchaseOrder
    ReceiveOrder
    StockOrder
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum MachineType
    NotInUse
    CashDrawer
    NoCash
    Mobile
    Admin
    Employee
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum WebRegisterVersionEnum
    NotInUse
    Version1
    Version2
    Version3
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum DataGridViewEnterKeyCashOrder
    Normal
    AsTab
    ToInputLine
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum EHFDeliveryMethodEnum
    SaveLocally
    FTP
    SFTP
    SCP
    ALTALIO
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum MessagesLanguage
    AsWindows = 0
    ''' <summary>
    ''' 2 has no member; the numbers in use are 0, 1, 3 and 4.
    ''' </summary>
    NO = 1
    EN = 3
    SV = 4
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum PaypointErrorCodesEnum
    ''' <summary>
    ''' These numbers overlap Host2TErrorCodesEnum, since both start at 100, but mean different
    ''' things. 100 is ERR_COM_NOT_FOUND here and ERR_100 there, so a bare code must be read
    ''' together with the terminal type it came from. Above 128 the codes are sparse: 144, 147,
    ''' 150 to 153, 155 and 156.
    ''' </summary>
    ERR_COM_NOT_FOUND = 100
    ERR_COM_OPEN = 101
    ERR_COM_SETUP = 102
    ERR_COM_DCB = 103
    ERR_COM_STATE = 104
    ERR_COM_MASK = 105
    ERR_COM_THREAD = 106
    ERR_COM_NOT_INITED = 107
    ERR_APP_VERSION = 108
    ERR_COM_INIT_BEFORE = 109
    ERR_CLOSE_IN_BANK_MODE = 110
    ERR_ILLEGAL_TRANS_TYPE = 111
    ERR_ILLEGAL_MODE = 112
    ERR_ILLEGAL_AMOUNT = 113
    ERR_IN_BANK_MODE = 114
    ERR_ILLEGAL_ADMIN_CODE = 115
    ERR_CANCEL_SENT_BEFORE = 116
    ERR_NO_RESP_ON_PREVIOUS = 117
    ERR_ILLEGAL_COM_PORT = 118
    ERR_PROT_NOT_INITED = 119
    ERR_COM_SEND = 120
    ERR_COM_OVERL_RES = 121
    ERR_COM_READ = 122
    ERR_COM_BREAK = 123
    ERR_ACK_TIMEOUT = 124
    ERR_NACK_MAX_RETRIES = 125
    ERR_TECH_ERROR = 126
    ERR_IO_ERROR = 127
    ERR_NOT_IN_BANK_MODE = 128
    ERR_TERMINAL_BUSY = 144
    ERR_IP_ADDRESS = 147
    ERR_ADD_TRANS_DATA = 150
    ERR_DELAUTH_ADD_TRDATA = 151
    ERR_MAN_CARD_DATA = 152
    ERR_ILLEGAL_INPUT_FORMAT = 153
    ERR_USB_COM_NOT_FOUND = 155
    ERR_COMPONENT_IS_OPEN = 156
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum PrintSizeColor
    No
    All
    Specify
End Enum

Public Enum SerialNumberInType
    None
    PurchaseOrder
    SalesOrder
    StockOrder
    PaymentGift
    StockTransfer
End Enum

Public Enum SerialNumberOutType
    None
    SalesOrder
    StockOrder
    PurchaseOrder
    StockTransfer
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum VatBase
    SalesAmount
    Contribution
    Cost
End Enum

Public Enum WebSyncLayout
    PTech
    Emagine
    Novita
    ALTALIO
End Enum

''' <summary>
''' Every member is a Sub, so the outcome of a terminal operation is never the return value of
''' the call.
''' </summary>
Public Interface IItu
    Event Display As EventHandler(Of ItuDisplayEventArgs)
    Event Result As EventHandler(Of ItuResultEventArgs)
    Event Print As EventHandler(Of ItuPrintEventArgs)
    Event InputWanted As EventHandler(Of InputWantedEventArgs)
    Property Host As String
    Property PoiId As String
    Property Ip As Boolean
    Property BaudRate As Integer
    Property ComPort As Integer
    Property OperatorId As Integer
    Sub Connect()
    Sub Disconnect()
    Sub Purchase(ByVal amount As Decimal, ByVal cashBackAmount As Decimal)
    Sub Reversal(ByVal transactionId As String, ByVal amount As Decimal)
    Sub Reconciliation()
    Sub Abort()
    Sub Refund(ByVal amount As Decimal)
    Sub Deposit(ByVal amount As Decimal)
    Sub BalanceInquiry()
    Sub XReport()
    Sub ZReport()
    Sub LastReceipt()
End Interface

'''<remarks/>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
 System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema:=False)> _
Public Enum ItemsChoiceType
    ''' <summary>
    ''' With IncludeInSchema False this serves the serializer as a choice identifier, so member
    ''' names must match element names exactly. Implicit numbers follow the listed order, so
    ''' dimension10 is 2 and dimension2 is 3; never derive a dimension from the number. Another
    ''' enum of this name lives in DRANEVEX.EHF, and code in that namespace gets that one.
    ''' </summary>
    account
    accountingCode
    dimension10
    dimension2
    dimension3
    dimension4
    dimension5
    dimension6
    dimension7
    dimension8
    dimension9
End Enum

'''<remarks/>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
Public Enum MessageVersionType
    '''<remarks/>
    <System.Xml.Serialization.XmlEnumAttribute("1.5")> _
    Item15
End Enum

'''<remarks/>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
Public Enum errorFlagTYPE
    ''' <summary>
    ''' Brackets escape the keyword Error. The member name, and the text written to XML, is
    ''' ERROR.
    ''' </summary>
    OK
    WARNING
    [ERROR]
End Enum

'''<remarks/>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
Public Enum modeOfPaymentTYPE
    ''' <summary>
    ''' XmlSerializer writes the member name as the element text. Renaming a member changes the
    ''' XML produced and stops the old text from being read.
    ''' </summary>
    BBS
    TELEPAY
    TP01
    TP02
    TP03
    TP04
    TP05
    TP06
    TP07
    TP08
    TP09
    TP10
    TP11
    TP12
    TP13
    TP14
    TP15
    TP16
    TP17
    TP18
    TP19
    TP20
    AVTGIRO
    EFAKTURA
End Enum

''' <summary>
''' Whether the customer pays invoices by direct debit (Customers.DirectDebit; above 0 means yes).
''' </summary>
Public Enum DirectDebitMode
    No = 0
    Yes = 1
End Enum

''' <summary>
''' OrderLine.LineType: 0 an ordinary line, 1 a kit (article sold as its components), 2 a kit
''' within a kit, 3 a component line of a kit; a text line (4) is not written by this version.
''' </summary>
Public Enum OrderLineTypeEnum
    Normal = 0
    Kit = 1
    SubKit = 2
    ComponentLine = 3
    CommentLine = 4
End Enum

''' <summary>
''' Debit or credit of a posting group line that stands for the order's customer (1) or the
''' article's supplier (2) instead of an account number.
''' </summary>
Public Enum PostAccountEnum
    Customer = 1
    Supplier = 2
End Enum
