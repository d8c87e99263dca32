' Holds one machine's setup as a single object. Most members are get/set pairs over private
' m-prefixed fields, read by whatever code needs a setting. A subset of setters raises
' PropertyChanged with the property's own name after storing the new value, so bound controls can
' refresh; all other setters change their value silently. A few setters check their input first
' and throw System.ComponentModel.WarningException, which leaves the old value in place: BIC and
' IBAN lengths, a negative cash verify limit, non-hex display strings, and the accounting journal
' types that need SharedProVersion. The two Department properties build their object lazily from a
' stored ID and then cache it, and CultureSpecificLanguage derives a culture name from Language on
' every read.
Imports System.IO.Ports

Partial Public Class Setup
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Public properties"

    ''' <summary>
    ''' Plain properties like this one store the value exactly as given. The setter does no range
    ''' check and raises no change notification, so a bound control does not see changes made from
    ''' code. For example, a negative RefundNoteLimit is accepted and kept.
    ''' </summary>
    Public Property RefundNoteLimit As Decimal
        Get
            Return mRefundNoteLimit
        End Get
        Set(ByVal value As Decimal)
            mRefundNoteLimit = value
        End Set
    End Property

    Public Property AskOrderCount As Boolean
        Get
            Return mAskOrderCount
        End Get
        Set(ByVal value As Boolean)
            mAskOrderCount = value
        End Set
    End Property

    Public Property AskOrderCountOnPark As Boolean
        Get
            Return mAskOrderCountOnPark
        End Get
        Set(ByVal value As Boolean)
            mAskOrderCountOnPark = value
        End Set
    End Property

    Public Property HideSelviFenPrintButton As Boolean
        Get
            Return mHideSelviFenPrintButton
        End Get
        Set(ByVal value As Boolean)
            mHideSelviFenPrintButton = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other password properties here (ArticlesFromCashPassword, SelviFenPassword,
    ''' AdminPassword, MaintenancePassword, ReminderPassword and the FTP passwords), this returns
    ''' the same String it was given, untransformed. No code in this class compares anything against
    ''' it.
    ''' </summary>
    Public Property OrderClearPassword As String
        Get
            Return mOrderClearPassword
        End Get
        Set(ByVal value As String)
            mOrderClearPassword = value
        End Set
    End Property

    Public Property PrePayedText As String
        Get
            Return mPrePayedText
        End Get
        Set(ByVal value As String)
            mPrePayedText = value
        End Set
    End Property

    Public Property PrePaymentText As String
        Get
            Return mPrePaymentText
        End Get
        Set(ByVal value As String)
            mPrePaymentText = value
        End Set
    End Property

    Public Property PrePaymentArticleID As Integer
        Get
            Return mPrePaymentArticleID
        End Get
        Set(ByVal value As Integer)
            mPrePaymentArticleID = value
        End Set
    End Property

    Public Property DefaultAlternativeTax As Boolean
        Get
            Return mDefaultAlternativeTax
        End Get
        Set(ByVal value As Boolean)
            mDefaultAlternativeTax = value
        End Set
    End Property

    Public Property DoNotShowEmployeeButtons As Boolean
        Get
            Return mDoNotShowEmployeeButtons
        End Get
        Set(ByVal value As Boolean)
            mDoNotShowEmployeeButtons = value
        End Set
    End Property

    Public Property RequireFullPayment As Boolean
        Get
            Return mRequireFullPayment
        End Get
        Set(ByVal value As Boolean)
            mRequireFullPayment = value
        End Set
    End Property

    ''' <summary>
    ''' The FTP backup values are stored independently of each other. Nothing here checks that
    ''' server, catalog, user, password and port are filled in together, and BackupFTPPort accepts
    ''' any Integer, including 0 or a negative number.
    ''' </summary>
    Public Property BackupFTPServer As String
        Get
            Return mBackupFTPServer
        End Get
        Set(ByVal value As String)
            mBackupFTPServer = value
        End Set
    End Property

    Public Property BackupFTPCatalog As String
        Get
            Return mBackupFTPCatalog
        End Get
        Set(ByVal value As String)
            mBackupFTPCatalog = value
        End Set
    End Property

    Public Property BackupFTPUser As String
        Get
            Return mBackupFTPUser
        End Get
        Set(ByVal value As String)
            mBackupFTPUser = value
        End Set
    End Property

    Public Property BackupFTPPsw As String
        Get
            Return mBackupFTPPsw
        End Get
        Set(ByVal value As String)
            mBackupFTPPsw = value
        End Set
    End Property

    Public Property BackupFTPPort As Integer
        Get
            Return mBackupFTPPort
        End Get
        Set(ByVal value As Integer)
            mBackupFTPPort = value
        End Set
    End Property

    Public Property ArticlesFromCashPassword As String
        Get
            Return mArticlesFromCashPassword
        End Get
        Set(ByVal value As String)
            mArticlesFromCashPassword = value
        End Set
    End Property

    Public Property BackupAfterSelvifen As Boolean
        Get
            Return mBackupAfterSelvifen
        End Get
        Set(ByVal value As Boolean)
            mBackupAfterSelvifen = value
        End Set
    End Property

    ''' <summary>
    ''' WeightStartPos and WeightLength are kept as given, with no check that they are non-negative
    ''' or consistent with each other. A start of -1 or a length of 0 is stored unchanged.
    ''' </summary>
    Public Property WeightStartPos As Integer
        Get
            Return mWeightStartPos
        End Get
        Set(ByVal value As Integer)
            mWeightStartPos = value
        End Set
    End Property

    Public Property WeightLength As Integer
        Get
            Return mWeightLength
        End Get
        Set(ByVal value As Integer)
            mWeightLength = value
        End Set
    End Property

    Public Property WeightDecimalSeparator As Char
        Get
            Return mWeightDecimalSeparator
        End Get
        Set(ByVal value As Char)
            mWeightDecimalSeparator = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal, so fractional factors such as 0.001 are held exactly, without binary rounding.
    ''' </summary>
    Public Property WeightFactor As Decimal
        Get
            Return mWeightFactor
        End Get
        Set(ByVal value As Decimal)
            mWeightFactor = value
        End Set
    End Property

    ''' <summary>
    ''' One of the notifying properties: the setter stores the value first and then raises
    ''' PropertyChanged.
    ''' </summary>
    Public Property WeightCommand As String
        Get
            Return mWeightCommand
        End Get
        Set(ByVal value As String)
            mWeightCommand = value
            ' The event fires after the field is assigned, so a handler that reads WeightCommand
            ' back sees the new value. It fires on every set, even when the same string is
            ' assigned again. The name is a string literal, so renaming the property without
            ' changing this string would leave bindings to it stale.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("WeightCommand"))
        End Set
    End Property

    Public Property AlternativesInPlInfo As Boolean
        Get
            Return mAlternativesInPlInfo
        End Get
        Set(ByVal value As Boolean)
            mAlternativesInPlInfo = value
        End Set
    End Property

    Public Property OfficeSupplyUrl As String
        Get
            Return mOfficeSupplyUrl
        End Get
        Set(ByVal value As String)
            mOfficeSupplyUrl = value
        End Set
    End Property

    Public Property ReminderUsername As String
        Get
            Return mReminderUsername
        End Get
        Set(ByVal value As String)
            mReminderUsername = value
        End Set
    End Property

    Public Property ReminderPassword As String
        Get
            Return mReminderPassword
        End Get
        Set(ByVal value As String)
            mReminderPassword = value
        End Set
    End Property

    Public Property LabelsWithNetPrice As Boolean
        Get
            Return mLabelsWithNetPrice
        End Get
        Set(ByVal value As Boolean)
            mLabelsWithNetPrice = value
        End Set
    End Property

    Public Property VerifyUpdateDepProAcObj As Boolean
        Get
            Return mVerifyUpdateDepProAcObj
        End Get
        Set(ByVal value As Boolean)
            mVerifyUpdateDepProAcObj = value
        End Set
    End Property

    Public Property ResourcesInUse As Boolean
        Get
            Return mResourcesInUse
        End Get
        Set(ByVal value As Boolean)
            mResourcesInUse = value
        End Set
    End Property

    Public Property GiftCardThreshold As Decimal
        Get
            Return mGiftCardThreshold
        End Get
        Set(ByVal value As Decimal)
            mGiftCardThreshold = value
        End Set
    End Property

    Public Property InvoiceFeeThreshold As Decimal
        Get
            Return mInvoiceFeeThreshold
        End Get
        Set(ByVal value As Decimal)
            mInvoiceFeeThreshold = value
        End Set
    End Property

    Public Property AutomaticInvoiceFee As Boolean
        Get
            Return mAutomaticInvoiceFee
        End Get
        Set(ByVal value As Boolean)
            mAutomaticInvoiceFee = value
        End Set
    End Property

    Public Property MainCompanyConString As String
        Get
            Return mMainCompanyConString
        End Get
        Set(ByVal value As String)
            mMainCompanyConString = value
        End Set
    End Property

    Public Property ReminderFormat As ElectronicReminders.ReminderFormat
        Get
            Return mReminderFormat
        End Get
        Set(ByVal value As ElectronicReminders.ReminderFormat)
            mReminderFormat = value
        End Set
    End Property

    Public Property ReminderEmail As String
        Get
            Return mReminderEmail
        End Get
        Set(ByVal value As String)
            mReminderEmail = value
        End Set
    End Property

    ''' <summary>
    ''' Notifies like WeightCommand. The two Kodabas properties that follow change silently.
    ''' </summary>
    Public Property KodabasPath As String
        Get
            Return mKodabasPath
        End Get
        Set(ByVal value As String)
            mKodabasPath = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("KodabasPath"))
        End Set
    End Property

    ''' <summary>
    ''' The backing field is spelled mKadabasCustomerNo, unlike the property, so search for that
    ''' spelling when tracing where this value is written.
    ''' </summary>
    Public Property KodabasCustomerNo As String
        Get
            Return mKadabasCustomerNo
        End Get
        Set(ByVal value As String)
            mKadabasCustomerNo = value
        End Set
    End Property

    Public Property KodabasPassword As String
        Get
            Return mKodabasPassword
        End Get
        Set(ByVal value As String)
            mKodabasPassword = value
        End Set
    End Property

    Public Property ShowPickingListComment As Boolean
        Get
            Return mShowPickingListComment
        End Get
        Set(ByVal value As Boolean)
            mShowPickingListComment = value
        End Set
    End Property

    Public Property HideFavourites As Boolean
        Get
            Return mHideFavourites
        End Get
        Set(ByVal value As Boolean)
            mHideFavourites = value
        End Set
    End Property

    Public Property ArticleExportFileName As String
        Get
            Return mArticleExportFileName
        End Get
        Set(ByVal value As String)
            mArticleExportFileName = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ArticleExportFileName"))
        End Set
    End Property

    ''' <summary>
    ''' BookingCustomerNo and BookingTerminal are Integers stored without checks. BookingSystem
    ''' takes a value of the SendToBooking.BookingSystem enum, and the setter accepts even an
    ''' undefined number cast to that enum.
    ''' </summary>
    Public Property BookingCustomerNo As Integer
        Get
            Return mBookingCustomerNo
        End Get
        Set(ByVal value As Integer)
            mBookingCustomerNo = value
        End Set
    End Property

    Public Property BookingSystem As SendToBooking.BookingSystem
        Get
            Return mBookingSystem
        End Get
        Set(ByVal value As SendToBooking.BookingSystem)
            mBookingSystem = value
        End Set
    End Property

    Public Property BookingEndOfDay As Boolean
        Get
            Return mBookingEndOfDay
        End Get
        Set(ByVal value As Boolean)
            mBookingEndOfDay = value
        End Set
    End Property

    Public Property BookingPath As String
        Get
            Return mBookingPath
        End Get
        Set(ByVal value As String)
            mBookingPath = value
        End Set
    End Property

    Public Property BookingDescription As String
        Get
            Return mBookingDescription
        End Get
        Set(ByVal value As String)
            mBookingDescription = value
        End Set
    End Property

    Public Property BookingTerminal As Integer
        Get
            Return mBookingTerminal
        End Get
        Set(ByVal value As Integer)
            mBookingTerminal = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only only in that outside code cannot replace the dictionary. The getter hands out the
    ''' same Dictionary instance every time, so callers add, change and remove entries directly on
    ''' this setup's data. Decimal key equality ignores trailing zeros, so the keys 25 and 25.00
    ''' address the same entry.
    ''' </summary>
    Public ReadOnly Property BookingVatAccounts As Dictionary(Of Decimal, Integer)
        Get
            Return mBookingVatAccounts
        End Get
    End Property

    Public Property DataGridViewEnterKeyCashOrder As DataGridViewEnterKeyCashOrder
        Get
            Return mDataGridViewEnterKeyCashOrder
        End Get
        Set(ByVal value As DataGridViewEnterKeyCashOrder)
            mDataGridViewEnterKeyCashOrder = value
        End Set
    End Property

    Public Property OrderTotalLayout As OrderTotalLayout
        Get
            Return mOrderTotalLayout
        End Get
        Set(ByVal value As OrderTotalLayout)
            mOrderTotalLayout = value
        End Set
    End Property

    ''' <summary>
    ''' CompanyEmail and CompanyWeb notify listeners. The Distributor contact properties further
    ''' down do not.
    ''' </summary>
    Public Property CompanyEmail As String
        Get
            Return mCompanyEmail
        End Get
        Set(ByVal value As String)
            mCompanyEmail = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CompanyEmail"))
        End Set
    End Property

    Public Property CompanyWeb As String
        Get
            Return mCompanyWeb
        End Get
        Set(ByVal value As String)
            mCompanyWeb = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CompanyWeb"))
        End Set
    End Property

    Public Property PostVat As Boolean
        Get
            Return mPostVat
        End Get
        Set(ByVal value As Boolean)
            mPostVat = value
        End Set
    End Property

    Public Property CurrencyInUse As Integer
        Get
            Return mCurrencyInUse
        End Get
        Set(ByVal value As Integer)
            mCurrencyInUse = value
        End Set
    End Property

    Public Property CanEditOrderInfo As Boolean
        Get
            Return mCanEditOrderInfo
        End Get
        Set(ByVal value As Boolean)
            mCanEditOrderInfo = value
        End Set
    End Property

    ''' <summary>
    ''' The public spelling is FavoutitesGroup while the field is mFavouritesGroup. Bindings and
    ''' reflection must use the property's spelling. The same applies to DitributorName.
    ''' </summary>
    Public Property FavoutitesGroup As Integer
        Get
            Return mFavouritesGroup
        End Get
        Set(ByVal value As Integer)
            mFavouritesGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored array reference itself, not a copy, so a caller that edits the bytes
    ''' changes the logo held here without going through the setter.
    ''' </summary>
    Public Property DistributorLogo As Byte()
        Get
            Return mDistributorLogo
        End Get
        Set(ByVal value As Byte())
            mDistributorLogo = value
        End Set
    End Property

    Public Property DitributorName As String
        Get
            Return mDistributorName
        End Get
        Set(ByVal value As String)
            mDistributorName = value
        End Set
    End Property

    Public Property DistributorEmail As String
        Get
            Return mDistributorEmail
        End Get
        Set(ByVal value As String)
            mDistributorEmail = value
        End Set
    End Property

    Public Property DistributorWeb As String
        Get
            Return mDistributorWeb
        End Get
        Set(ByVal value As String)
            mDistributorWeb = value
        End Set
    End Property

    Public Property DistributorPhone As String
        Get
            Return mDistributorPhone
        End Get
        Set(ByVal value As String)
            mDistributorPhone = value
        End Set
    End Property

    Public Property StdOrderTemplateID As Integer
        Get
            Return mStdOrderTemplateID
        End Get
        Set(ByVal value As Integer)
            mStdOrderTemplateID = value
        End Set
    End Property

    Public Property OrderTemplateID As Integer
        Get
            Return mOrderTemplateID
        End Get
        Set(ByVal value As Integer)
            mOrderTemplateID = value
        End Set
    End Property

    ''' <summary>
    ''' ExtraPrinter1 to ExtraPrinter6 are auto-implemented properties. They have no m-prefixed
    ''' field, no checks and no notification, and each reads Nothing until it is assigned.
    ''' </summary>
    Public Property ExtraPrinter1 As String
    Public Property ExtraPrinter2 As String
    Public Property ExtraPrinter3 As String
    Public Property ExtraPrinter4 As String
    Public Property ExtraPrinter5 As String
    Public Property ExtraPrinter6 As String

    Public Property EmployeeID As Integer
        Get
            Return mEmployeeID
        End Get
        Set(ByVal value As Integer)
            mEmployeeID = value
        End Set
    End Property

    ''' <summary>
    ''' LicenceCode, LicenceCode2 and LicenceCode3 are stored independently and raise no event. Only
    ''' LicenceNo, Users, ExternalUsers and ExpireDate in the licence values notify listeners.
    ''' </summary>
    Public Property LicenceCode2 As String
        Get
            Return mLicenceCode2
        End Get
        Set(ByVal value As String)
            mLicenceCode2 = value
        End Set
    End Property

    Public Property LicenceCode3 As String
        Get
            Return mLicenceCode3
        End Get
        Set(ByVal value As String)
            mLicenceCode3 = value
        End Set
    End Property

    Public Property ReceiveArticles As Boolean
        Get
            Return mReceiveArticles
        End Get
        Set(ByVal value As Boolean)
            mReceiveArticles = value
        End Set
    End Property

    Public Property ExternalUsers As Integer
        Get
            Return mExternalUsers
        End Get
        Set(ByVal value As Integer)
            mExternalUsers = value
            ' Raised on each assignment, so a form that reacts to the user count hears about
            ' repeated sets of the same number as well.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ExternalUsers"))
        End Set
    End Property

    Public Property VoucherTypeCreditNote As String
        Get
            Return mVoucherTypeCreditNote
        End Get
        Set(ByVal value As String)
            mVoucherTypeCreditNote = value
        End Set
    End Property

    Public Property LocationID As Integer
        Get
            Return mLocationID
        End Get
        Set(ByVal value As Integer)
            mLocationID = value
        End Set
    End Property

    Public Property SelviFenPassword As String
        Get
            Return mSelviFenPassword
        End Get
        Set(ByVal value As String)
            mSelviFenPassword = value
        End Set
    End Property

    Public Property VoucherTypeInvoice As String
        Get
            Return mVoucherTypeInvoice
        End Get
        Set(ByVal value As String)
            mVoucherTypeInvoice = value
        End Set
    End Property

    Public Property VoucherTypeGeneral As String
        Get
            Return mVoucherTypeGeneral
        End Get
        Set(ByVal value As String)
            mVoucherTypeGeneral = value
        End Set
    End Property

    Public Property RememberCashEmployee As Boolean
        Get
            Return mRememberCashEmployee
        End Get
        Set(ByVal value As Boolean)
            mRememberCashEmployee = value
        End Set
    End Property

    ''' <summary>
    ''' Enforces a maximum length only; the setter checks neither format nor content.
    ''' </summary>
    Public Property BIC() As String
        Get
            Return mBIC
        End Get
        Set(ByVal value As String)
            ' The length is checked before assignment, so a rejected value leaves the previous BIC
            ' in place. For example, an 11-character code is stored, while a 12-character one
            ' throws. Assigning Nothing fails on .Length with a NullReferenceException rather than
            ' the WarningException.
            If value.Length > 11 Then
                Throw New System.ComponentModel.WarningException("Max BIC(Swift) length is 11 characters")
            End If
            mBIC = value
        End Set
    End Property

    Public Property IBAN() As String
        Get
            Return mIBAN
        End Get
        Set(ByVal value As String)
            ' Same pattern as BIC, with a limit of 34. A 34-character IBAN is stored and a
            ' 35-character one throws, keeping the old value. Spaces count toward the length
            ' because the string is not normalised first.
            If value.Length > 34 Then
                Throw New System.ComponentModel.WarningException("Max IBAN length is 34 characters")
            End If
            mIBAN = value
        End Set
    End Property

    Public Property InvoiceFeeVatID As Integer
        Get
            Return mInvoiceFeeVatID
        End Get
        Set(ByVal value As Integer)
            mInvoiceFeeVatID = value
        End Set
    End Property

    Public Property InvoiceFeeAccount As Integer
        Get
            Return mInvoiceFeeAccount
        End Get
        Set(ByVal value As Integer)
            mInvoiceFeeAccount = value
        End Set
    End Property

    Public Property InvoiceFeeAmount As Decimal
        Get
            Return mInvoiceFeeAmount
        End Get
        Set(ByVal value As Decimal)
            mInvoiceFeeAmount = value
        End Set
    End Property

    Public Property GiftCardArticleID As Integer
        Get
            Return mGiftCardArticleID
        End Get
        Set(ByVal value As Integer)
            mGiftCardArticleID = value
        End Set
    End Property

    Public Property BackupEmail As String
        Get
            Return mBackupEmail
        End Get
        Set(ByVal value As String)
            mBackupEmail = value
        End Set
    End Property

    Public Property DisplayWelcomeLine1 As String
        Get
            Return mDisplayWelcomeLine1
        End Get
        Set(ByVal value As String)
            mDisplayWelcomeLine1 = value
        End Set
    End Property

    Public Property DisplayWelcomeLine2 As String
        Get
            Return mDisplayWelcomeLine2
        End Get
        Set(ByVal value As String)
            mDisplayWelcomeLine2 = value
        End Set
    End Property

    Public Property Field1OrderForm As String
        Get
            Return mField1OrderForm
        End Get
        Set(ByVal value As String)
            mField1OrderForm = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Field1OrderForm"))
        End Set
    End Property

    Public Property WeightInUse As Boolean
        Get
            Return mWeightInUse
        End Get
        Set(ByVal value As Boolean)
            mWeightInUse = value
        End Set
    End Property

    Public Property WeightPort As String
        Get
            Return mWeightPort
        End Get
        Set(ByVal value As String)
            mWeightPort = value
        End Set
    End Property

    ''' <summary>
    ''' Baud rates are plain Integers. Nothing checks them against the rates a serial port supports,
    ''' so an unusual number is only rejected, if at all, when a port is configured with it.
    ''' </summary>
    Public Property WeightBaudRate As Integer
        Get
            Return mWeightBaudRate
        End Get
        Set(ByVal value As Integer)
            mWeightBaudRate = value
        End Set
    End Property

    ''' <summary>
    ''' Parity, StopBits and Handshake are the System.IO.Ports enums imported at the top, so these
    ''' values can be assigned directly to the matching properties of a SerialPort.
    ''' </summary>
    Public Property WeightParity As Parity
        Get
            Return mWeightParity
        End Get
        Set(ByVal value As Parity)
            mWeightParity = value
        End Set
    End Property

    Public Property WeightBits As Integer
        Get
            Return mWeightBits
        End Get
        Set(ByVal value As Integer)
            mWeightBits = value
        End Set
    End Property

    Public Property WeightStopBits As StopBits
        Get
            Return mWeightStopBits
        End Get
        Set(ByVal value As StopBits)
            mWeightStopBits = value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled DisplayHandskake while its field is mDisplayHandshake. Code and
    ''' bindings must use the property's spelling.
    ''' </summary>
    Public Property DisplayHandskake As Handshake
        Get
            Return mDisplayHandshake
        End Get
        Set(ByVal value As Handshake)
            mDisplayHandshake = value
        End Set
    End Property

    Public Property WeightHandShake As Handshake
        Get
            Return mWeightHandShake
        End Get
        Set(ByVal value As Handshake)
            mWeightHandShake = value
        End Set
    End Property

    Public Property WeightMinValue As Decimal
        Get
            Return mWeightMinValue
        End Get
        Set(ByVal value As Decimal)
            mWeightMinValue = value
        End Set
    End Property

    Public Property OrderImportFileName As String
        Get
            Return mOrderImportFileName
        End Get
        Set(ByVal value As String)
            mOrderImportFileName = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("OrderImportFileName"))
        End Set
    End Property

    Public Property WebSyncLayout As WebSyncLayout
        Get
            Return mWebSyncLayout
        End Get
        Set(ByVal value As WebSyncLayout)
            mWebSyncLayout = value
        End Set
    End Property

    Public Property WebImages As Boolean
        Get
            Return mWebImages
        End Get
        Set(ByVal value As Boolean)
            mWebImages = value
        End Set
    End Property

    Public Property AskRecalc As Boolean
        Get
            Return mAskRecalc
        End Get
        Set(ByVal value As Boolean)
            mAskRecalc = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Id of the setup record in table Setup
    ''' </summary>
    Public ReadOnly Property ID As Integer
        Get
            Return mID
        End Get
    End Property

    Public Property AutoOpenForm As Integer
        Get
            Return mAutoOpenForm
        End Get
        Set(ByVal value As Integer)
            mAutoOpenForm = value
        End Set
    End Property

    ''' <summary>
    ''' The attribute carries metadata for the PELLANOR.ALTALIOAttribute type. The property logic is all in
    ''' the getter.
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectType, "", 100, "Avdeling denne maskin")> _
    Public ReadOnly Property Department As Department
        Get
            ' Lazy creation: the first read builds a Department from mDepartmentID and caches it,
            ' and later reads return that same instance. If mDepartmentID changes afterwards, this
            ' property keeps returning the cached object until mDepartment is set back to Nothing.
            If mDepartment Is Nothing Then mDepartment = New Department(mDepartmentID)
            Return mDepartment
        End Get
    End Property

    Public Property ShowA4Button As Boolean
        Get
            Return mShowA4Button
        End Get
        Set(ByVal value As Boolean)
            mShowA4Button = value
        End Set
    End Property

    Public Property ShowExVat As Boolean
        Get
            Return mShowExVat
        End Get
        Set(ByVal value As Boolean)
            mShowExVat = value
        End Set
    End Property

    ''' <summary>
    ''' MinNextArtNo and MaxNextArtNo are set independently, with no check that the minimum stays at
    ''' or below the maximum. Setting the minimum to 500 while the maximum is 100 is accepted.
    ''' </summary>
    Public Property MinNextArtNo As Integer
        Get
            Return mMinNextArtNo
        End Get
        Set(ByVal value As Integer)
            mMinNextArtNo = value
        End Set
    End Property

    Public Property MaxNextArtNo As Integer
        Get
            Return mMaxNextArtNo
        End Get
        Set(ByVal value As Integer)
            mMaxNextArtNo = value
        End Set
    End Property

    ''' <summary>
    ''' SizeName and ColorName are auto-implemented, with no field or checks. Each reads Nothing
    ''' until set.
    ''' </summary>
    Public Property SizeName As String
    Public Property ColorName As String

    Public Property DoNotMergeOrderLines As Boolean
        Get
            Return mDoNotMergeOrderLines
        End Get
        Set(ByVal value As Boolean)
            mDoNotMergeOrderLines = value
        End Set
    End Property

    Public Property HiddenSelviFen As Boolean
        Get
            Return mHiddenSelviFen
        End Get
        Set(ByVal value As Boolean)
            mHiddenSelviFen = value
        End Set
    End Property

    Public Property AdminPassword As String
        Get
            Return mAdminPassword
        End Get
        Set(ByVal value As String)
            mAdminPassword = value
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectType, "", 100, "Standard avdeling")> _
    Public ReadOnly Property StandardDepartment As Department
        Get
            ' Same lazy pattern as Department, keyed on mStandardDepartmentID. The cached object
            ' does not follow later changes to that ID.
            If mStandardDepartment Is Nothing Then mStandardDepartment = New Department(mStandardDepartmentID)
            Return mStandardDepartment
        End Get
    End Property

    Public Property StandardLabelType As ArticleLabelType

    ''' <summary>
    ''' LicenceNo, Users and ExpireDate notify after storing, so a licence display bound to them
    ''' refreshes when any one of them is assigned.
    ''' </summary>
    Public Property LicenceNo As String
        Get
            Return mLicenceNo
        End Get
        Set(ByVal value As String)
            mLicenceNo = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LicenceNo"))
        End Set
    End Property

    Public Property LicenceCode As String
        Get
            Return mLicenceCode
        End Get
        Set(ByVal value As String)
            mLicenceCode = value
        End Set
    End Property

    Public Property Users As Integer
        Get
            Return mUsers
        End Get
        Set(ByVal value As Integer)
            mUsers = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Users"))
        End Set
    End Property

    ''' <summary>
    ''' A Date structure, so before assignment it holds Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property ExpireDate As Date
        Get
            Return mExpireDate
        End Get
        Set(ByVal value As Date)
            mExpireDate = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ExpireDate"))
        End Set
    End Property

    Public Property CountedCashVerifyLimit As Integer
        Get
            Return mCountedCashVerifyLimit
        End Get
        Set(ByVal value As Integer)
            ' Zero is allowed and only negative values are refused. Assigning 0 stores 0, while
            ' assigning -1 throws and keeps the previous limit.
            If value >= 0 Then
                mCountedCashVerifyLimit = value
            Else
                Throw New System.ComponentModel.WarningException("Verdi må være større eller lik 0")
            End If
        End Set
    End Property

    Public Property ShowAlternativesButton As Boolean
        Get
            Return mShowAlternativesButton
        End Get
        Set(ByVal value As Boolean)
            mShowAlternativesButton = value
        End Set
    End Property

    Public Property DefaultEmail As String
        Get
            Return mDefaultEmail
        End Get
        Set(ByVal value As String)
            mDefaultEmail = value
        End Set
    End Property

    Public Property AccountingJournalType As AccountingJournalTypeEnum
        Get
            Return mAccountingJournalType
        End Get
        Set(ByVal value As AccountingJournalTypeEnum)
            ' The check runs only when the setter is called, reading SharedProVersion at that
            ' moment. Only WS_Voucher, BusinessNXT and Systima are gated. For example, with
            ' SharedProVersion False, assigning BusinessNXT reaches the second branch and throws
            ' before the assignment, so the old journal type remains. With SharedProVersion True,
            ' or for any other enum member, the value is stored. A value stored earlier is not
            ' re-checked if SharedProVersion later changes.
            If value = AccountingJournalTypeEnum.WS_Voucher AndAlso Not SharedProVersion Then
                Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne velge Visma Enterprise (Ws_Voucher)")
            ElseIf value = AccountingJournalTypeEnum.BusinessNXT AndAlso Not SharedProVersion Then
                Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne velge Visma Business NXT")
            ElseIf value = AccountingJournalTypeEnum.Systima AndAlso Not SharedProVersion Then
                Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne velge Systima")
            End If
            mAccountingJournalType = value
        End Set
    End Property

    Public Property AccountantEmail As String
        Get
            Return mAccountantEmail
        End Get
        Set(ByVal value As String)
            mAccountantEmail = value
        End Set
    End Property

    Public Property DefaultAccountingjournalPath As String
        Get
            Return mDefaultAccountingJournalPath
        End Get
        Set(ByVal value As String)
            ' The literal "DefaultAccountingjournalPath" keeps the property's lowercase j, so a
            ' listener comparing names must use exactly this spelling.
            mDefaultAccountingJournalPath = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DefaultAccountingjournalPath"))
        End Set
    End Property

    Public Property AccountingJournalPath As String
        Get
            Return mAccountingJournalPath
        End Get
        Set(ByVal value As String)
            mAccountingJournalPath = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AccountingJournalPath"))
        End Set
    End Property

    Public Property Language As MessagesLanguage
        Get
            Return mLanguage
        End Get
        Set(ByVal value As MessagesLanguage)
            mLanguage = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read from mLanguage alone. It raises no event of its own, so listeners
    ''' must re-read it after Language changes.
    ''' </summary>
    Public ReadOnly Property CultureSpecificLanguage As String
        Get
            ' Each explicit member maps to a fixed culture name, and AsWindows returns
            ' String.Empty. The Case Else branch also returns "nb-NO", so an undefined number cast
            ' to MessagesLanguage reads the same as NO.
            Select Case mLanguage
                Case MessagesLanguage.AsWindows
                    Return String.Empty
                Case MessagesLanguage.EN
                    Return "en-GB"
                Case MessagesLanguage.NO
                    Return "nb-NO"
                Case MessagesLanguage.SV
                    Return "sv-SE"
                Case Else
                    Return "nb-NO"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Auto-implemented, with no field or notification, like SizeName.
    ''' </summary>
    Public Property AlternativePriceName As String

    Public Property ShowAlternativePrice As Boolean
        Get
            Return mShowAlternativePrice
        End Get
        Set(ByVal value As Boolean)
            mShowAlternativePrice = value
        End Set
    End Property

    Public Property ShowReturnAmount As Boolean
        Get
            Return mShowReturnAmount
        End Get
        Set(ByVal value As Boolean)
            mShowReturnAmount = value
        End Set
    End Property

    Public Property ShowGiftAmount As Boolean
        Get
            Return mShowGiftAmount
        End Get
        Set(ByVal value As Boolean)
            mShowGiftAmount = value
        End Set
    End Property

    Public Property StandardAccountingBankAccount As Integer
        Get
            Return mStandardAccountingBankAccount
        End Get
        Set(ByVal value As Integer)
            mStandardAccountingBankAccount = value
        End Set
    End Property

    Public Property SelviFenDifferenceAccount As Integer
        Get
            Return mSelviFenDifferenceAccount
        End Get
        Set(ByVal value As Integer)
            mSelviFenDifferenceAccount = value
        End Set
    End Property


    Public Property ShowCashOrdersOfTodayButton As Boolean
        Get
            Return mShowCashOrdersOfTodayButton
        End Get
        Set(ByVal value As Boolean)
            mShowCashOrdersOfTodayButton = value
        End Set
    End Property

    Public Property ShowReducedVatButton As Boolean
        Get
            Return mShowReducedVatButton
        End Get
        Set(ByVal value As Boolean)
            mShowReducedVatButton = value
        End Set
    End Property

    ''' <summary>
    ''' WebFtpServer, WebFtpUser and WebFtpPassword are kept separately from the BackupFTP values,
    ''' so changing one FTP group does not affect the other.
    ''' </summary>
    Public Property WebFtpServer As String
        Get
            Return mWebFtpServer
        End Get
        Set(ByVal value As String)
            mWebFtpServer = value
        End Set
    End Property

    Public Property WebFtpUser As String
        Get
            Return mWebFtpUser
        End Get
        Set(ByVal value As String)
            mWebFtpUser = value
        End Set
    End Property

    Public Property WebFtpPassword As String
        Get
            Return mWebFtpPassword
        End Get
        Set(ByVal value As String)
            mWebFtpPassword = value
        End Set
    End Property

    Public Property BackupPath As String
        Get
            Return mBackupPath
        End Get
        Set(ByVal value As String)
            mBackupPath = value
        End Set
    End Property

    Public Property PickingListWhenParked As Boolean
        Get
            Return mPickingListWhenParked
        End Get
        Set(ByVal value As Boolean)
            mPickingListWhenParked = value
        End Set
    End Property

    Public Property AskReference As Boolean
        Get
            Return mAskReference
        End Get
        Set(ByVal value As Boolean)
            mAskReference = value
        End Set
    End Property

    Public Property ShowAllParkedOrders As Boolean
        Get
            Return mShowAllParkedOrders
        End Get
        Set(ByVal value As Boolean)
            mShowAllParkedOrders = value
        End Set
    End Property

    Public Property MaintenancePassword As String
        Get
            Return mMaintenancePassword
        End Get
        Set(ByVal value As String)
            mMaintenancePassword = value
        End Set
    End Property

    Public Property DisplayInUse As Boolean
        Get
            Return mDisplayInUse
        End Get
        Set(ByVal value As Boolean)
            mDisplayInUse = value
        End Set
    End Property

    ''' <summary>
    ''' DisplayComPort is backed by mDisplayPort, and ITUComPort by mITUPort. Only ITUComPort raises
    ''' PropertyChanged.
    ''' </summary>
    Public Property DisplayComPort As String
        Get
            Return mDisplayPort
        End Get
        Set(ByVal value As String)
            mDisplayPort = value
        End Set
    End Property

    Public Property DisplayBaudRate As Integer
        Get
            Return mDisplayBaudRate
        End Get
        Set(ByVal value As Integer)
            mDisplayBaudRate = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented and unchecked, so a width of 0 or a negative number is stored as given.
    ''' </summary>
    Public Property DisplayWidth As Integer

    ''' <summary>
    ''' The setter checks only the characters in the string, not its length.
    ''' </summary>
    Public Property DisplayInitHexString As String
        Get
            Return mDisplayInitHexString
        End Get
        Set(ByVal value As String)
            ' A new Regex is built on each assignment. The pattern matches any single character
            ' outside 0-9, a-f and A-F.
            Dim hexRegex As New System.Text.RegularExpressions.Regex("[^0-9a-fA-F]")
            ' IsMatch is True when at least one character falls outside the allowed set. For
            ' example, "1B40" passes, while "1B 40" throws because of the space. An odd-length
            ' string such as "1B4" also passes this test. Assigning Nothing makes IsMatch throw
            ' ArgumentNullException instead of the WarningException.
            If hexRegex.IsMatch(value) Then
                Throw New System.ComponentModel.WarningException("Ugyldig HEX string (0-9 og A-F)")
            End If
            mDisplayInitHexString = value
        End Set
    End Property

    Public Property DisplayHomeHexString As String
        Get
            Return mDisplayHomeHexString
        End Get
        Set(ByVal value As String)
            ' Same character-only check as DisplayInitHexString, with the same behaviour for
            ' spaces, odd lengths and Nothing.
            Dim hexRegex As New System.Text.RegularExpressions.Regex("[^0-9a-fA-F]")
            If hexRegex.IsMatch(value) Then
                Throw New System.ComponentModel.WarningException("Ugyldig HEX string (0-9 og A-F)")
            End If
            mDisplayHomeHexString = value
        End Set
    End Property

    Public Property ITUInUse As Boolean
        Get
            Return mITUInUse
        End Get
        Set(ByVal value As Boolean)
            mITUInUse = value
        End Set
    End Property

    Public Property ITUComPort As String
        Get
            Return mITUPort
        End Get
        Set(ByVal value As String)
            mITUPort = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ITUComPort"))
        End Set
    End Property

    Public Property ITUBaudRate As Integer
        Get
            Return mITUBaudRate
        End Get
        Set(ByVal value As Integer)
            mITUBaudRate = value
        End Set
    End Property

    ''' <summary>
    ''' Notifies listeners on each set, unlike BIC and IBAN, which validate their input but raise no
    ''' event.
    ''' </summary>
    Public Property BankAccount As String
        Get
            Return mBankAccount
        End Get
        Set(ByVal value As String)
            mBankAccount = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("BankAccount"))
        End Set
    End Property

    Public Property AutoCompleteSale As Boolean
        Get
            Return mAutoCompleteSale
        End Get
        Set(ByVal value As Boolean)
            mAutoCompleteSale = value
        End Set
    End Property

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Returns True only if the whole string splits into two-character pairs that each parse as
    ''' base-16. Any exception during parsing is turned into False.
    ''' </summary>
    Private Function ValidHexString(ByVal Value As String) As Boolean
        Try
            Dim i As Integer
            ' Steps through the string two characters at a time. For "1B40", i is 0 and then 2,
            ' parsing "1B" and then "40", and the method returns True. For "1B4", the call
            ' Substring(2, 2) runs past the end and throws, so the method returns False. A pair
            ' such as "1G" fails in Convert.ToInt32, and Nothing fails on .Length; both end in the
            ' Catch and return False. Unlike the regex in the display setters, this rejects odd
            ' lengths.
            For i = 0 To Value.Length - 1 Step 2
                System.Convert.ToInt32(Value.Substring(i, 2), 16)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' The account properties that follow (ReturnAccount, GiftAccount, RoundingAccount and
    ''' CashWithDrawalAccount) are Integers stored without checks, so 0 or a negative account number
    ''' is accepted.
    ''' </summary>
    Public Property ReturnAccount As Integer
        Get
            Return mReturnAccount
        End Get
        Set(ByVal value As Integer)
            mReturnAccount = value
        End Set
    End Property

    Public Property GiftAccount As Integer
        Get
            Return mGiftAccount
        End Get
        Set(ByVal value As Integer)
            mGiftAccount = value
        End Set
    End Property

    Public Property RoundingAccount As Integer
        Get
            Return mRoundingAccount
        End Get
        Set(ByVal value As Integer)
            mRoundingAccount = value
        End Set
    End Property

    ''' <summary>
    ''' The public name is CashWithDrawalAccount, with a capital D, while the field is
    ''' mCashWithdrawalAccount. Code that refers to it by name must use the property's spelling.
    ''' </summary>
    Public Property CashWithDrawalAccount As Integer
        Get
            Return mCashWithdrawalAccount
        End Get
        Set(ByVal value As Integer)
            mCashWithdrawalAccount = value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag like the others. Changing it raises no event, so a screen already built from it
    ''' does not update by itself.
    ''' </summary>
    Public Property ShowEmployeeOnDailyStatistics As Boolean
        Get
            Return mShowEmployeeOnDailyStatistics
        End Get
        Set(ByVal value As Boolean)
            mShowEmployeeOnDailyStatistics = value
        End Set
    End Property

End Class
