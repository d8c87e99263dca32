' Holds part of the program's setup: invoice fees, booking export, company and distributor
' details, serial device settings for a scale, display and ITU unit, licence data, accounting
' journal choices and running number series. Most properties just read and write a private
' m-prefixed field. A few setters also raise PropertyChanged so bound controls refresh. Several
' setters validate input and throw a WarningException before assigning, which leaves the stored
' value unchanged. The Next*No setters query the database named by
' PELLANOR.Database.CurrentDatabase whenever a counter is lowered, so those sets need a reachable
' database.
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Text.RegularExpressions

Partial Public Class Setup
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' InvoiceFeeThreshold, AutomaticInvoiceFee and the later InvoiceFeeVatID, InvoiceFeeAccount
    ''' and InvoiceFeeAmount are stored without any range check or cross-check, so a negative
    ''' threshold or amount is kept exactly as given.
    ''' </summary>
    Public Property InvoiceFeeThreshold As Decimal
        Get
            Return mInvoiceFeeThreshold
        End Get
        Set(value As Decimal)
            mInvoiceFeeThreshold = value
        End Set
    End Property

    Public Property AutomaticInvoiceFee As Boolean
        Get
            Return mAutomaticInvoiceFee
        End Get
        Set(value As Boolean)
            mAutomaticInvoiceFee = value
        End Set
    End Property

    ''' <summary>
    ''' The connection string is only stored here. The Next*No setters below do not use it; they
    ''' build their connections from PELLANOR.Database.CurrentDatabase.
    ''' </summary>
    Public Property MainCompanyConString As String
        Get
            Return mMainCompanyConString
        End Get
        Set(value As String)
            mMainCompanyConString = value
        End Set
    End Property

    ''' <summary>
    ''' Enum setters like this one store any value cast to the enum type, including integers outside
    ''' its defined members, because nothing here checks the value.
    ''' </summary>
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
        Set(value As String)
            mReminderEmail = value
        End Set
    End Property

    Public Property KodabasPath As String
        Get
            Return mKodabasPath
        End Get
        Set(value As String)
            mKodabasPath = value
            ' The event name is a literal string, so renaming the property without editing this
            ' string leaves bound controls listening for a name that is never raised. CompanyEmail
            ' uses NameOf to avoid that.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("KodabasPath"))
        End Set
    End Property

    Public Property KodabasCustomerNo As String
        Get
            ' The property is read and written through mKadabasCustomerNo. KodabasPassword below
            ' is stored the same way, and neither raises PropertyChanged.
            Return mKadabasCustomerNo
        End Get
        Set(value As String)
            mKadabasCustomerNo = value
        End Set
    End Property
    Public Property KodabasPassword As String
        Get
            Return mKodabasPassword
        End Get
        Set(value As String)
            mKodabasPassword = value
        End Set
    End Property
    Public Property ShowPickingListComment As Boolean
        Get
            Return mShowPickingListComment
        End Get
        Set(value As Boolean)
            mShowPickingListComment = value
        End Set
    End Property

    Public Property HideFavourites As Boolean
        Get
            Return mHideFavourites
        End Get
        Set(value As Boolean)
            mHideFavourites = value
        End Set
    End Property

    ''' <summary>
    '''  Set ArticleExportFileName to empty string to disable export
    ''' </summary>
    ''' <returns></returns>
    Public Property ArticleExportFileName As String
        Get
            Return mArticleExportFileName
        End Get
        Set(value As String)
            mArticleExportFileName = value
            ' The event is raised on every set, even when the new file name equals the old one.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ArticleExportFileName"))
        End Set
    End Property

    ''' <summary>
    ''' The booking settings from here to BookingTerminal are plain pass-throughs with no
    ''' notification and no validation between them.
    ''' </summary>
    Public Property BookingCustomerNo As Integer
        Get
            Return mBookingCustomerNo
        End Get
        Set(value As Integer)
            mBookingCustomerNo = value
        End Set
    End Property

    Public Property BookingSystem As SendToBooking.BookingSystem
        Get
            Return mBookingSystem
        End Get
        Set(value As SendToBooking.BookingSystem)
            mBookingSystem = value
        End Set
    End Property

    Public Property BookingEndOfDay As Boolean
        Get
            Return mBookingEndOfDay
        End Get
        Set(value As Boolean)
            mBookingEndOfDay = value
        End Set
    End Property

    Public Property BookingPath As String
        Get
            Return mBookingPath
        End Get
        Set(value As String)
            mBookingPath = value
        End Set
    End Property

    Public Property BookingDescription() As String
        Get
            Return mBookingDescription
        End Get
        Set(ByVal value As String)
            mBookingDescription = value
        End Set
    End Property

    Public Property BookingTerminal() As Integer
        Get
            Return mBookingTerminal
        End Get
        Set(ByVal value As Integer)
            mBookingTerminal = value
        End Set
    End Property

    Public ReadOnly Property BookingVatAccounts As Dictionary(Of Decimal, Integer)
        Get
            ' Only the dictionary reference is read-only. Callers can still add, change or remove
            ' entries in the returned dictionary, and such edits raise no PropertyChanged.
            Return mBookingVatAccounts
        End Get
    End Property

    Public Property DataGridViewEnterKeyCashOrder As DataGridViewEnterKeyCashOrder
        Get
            Return mDataGridViewEnterKeyCashOrder
        End Get
        Set(value As DataGridViewEnterKeyCashOrder)
            mDataGridViewEnterKeyCashOrder = value
        End Set
    End Property

    Public Property OrderTotalLayout As OrderTotalLayout
        Get
            Return mOrderTotalLayout
        End Get
        Set(value As OrderTotalLayout)
            mOrderTotalLayout = value
        End Set
    End Property

    Public Property CompanyEmail As String
        Get
            Return mCompanyEmail
        End Get
        Set(value As String)
            mCompanyEmail = value
            ' NameOf keeps the raised name in step with the property name if the property is
            ' renamed.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(CompanyEmail)))
        End Set
    End Property

    Public Property CompanyWeb As String
        Get
            Return mCompanyWeb
        End Get
        Set(value As String)
            mCompanyWeb = value
            ' CompanyWeb uses a literal name, unlike CompanyEmail just above.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CompanyWeb"))
        End Set
    End Property
    Public Property PostVat As Boolean
        Get
            Return mPostVat
        End Get
        Set(value As Boolean)
            mPostVat = value
        End Set
    End Property
    Public Property CurrencyInUse As Integer
        Get
            Return mCurrencyInUse
        End Get
        Set(value As Integer)
            mCurrencyInUse = value
        End Set
    End Property
    Public Property CanEditOrderInfo As Boolean
        Get
            Return mCanEditOrderInfo
        End Get
        Set(Value As Boolean)
            mCanEditOrderInfo = Value
        End Set
    End Property
    Public Property FavoutitesGroup As Integer
        Get
            ' The property is named FavoutitesGroup while its field is mFavouritesGroup, so
            ' bindings and callers must use the property name as spelled. DitributorName below
            ' follows the same pattern.
            Return mFavouritesGroup
        End Get
        Set(Value As Integer)
            mFavouritesGroup = Value
        End Set
    End Property
    Public Property DistributorLogo As Byte()
        Get
            ' The getter returns the same array the setter stored, with no copy. A caller that
            ' edits the returned bytes changes the stored logo directly.
            Return mDistributorLogo
        End Get
        Set(value As Byte())
            mDistributorLogo = value
        End Set
    End Property
    Public Property DitributorName As String
        Get
            Return mDistributorName
        End Get
        Set(Value As String)
            mDistributorName = Value
        End Set
    End Property

    Public Property DistributorEmail As String
        Get
            Return mDistributorEmail
        End Get
        Set(value As String)
            mDistributorEmail = value
        End Set
    End Property
    Public Property DistributorWeb As String
        Get
            Return mDistributorWeb
        End Get
        Set(Value As String)
            mDistributorWeb = Value
        End Set
    End Property
    Public Property DistributorPhone As String
        Get
            Return mDistributorPhone
        End Get
        Set(Value As String)
            mDistributorPhone = Value
        End Set
    End Property

    Public Property StdOrderTemplateID As Integer
        Get
            ' StdOrderTemplateID and OrderTemplateID are separate fields. Setting one never
            ' touches the other.
            Return mStdOrderTemplateID
        End Get
        Set(Value As Integer)
            mStdOrderTemplateID = Value
        End Set
    End Property

    Public Property OrderTemplateID As Integer
        Get
            Return mOrderTemplateID
        End Get
        Set(value As Integer)
            mOrderTemplateID = value
        End Set
    End Property

    ''' <summary>
    ''' ExtraPrinter1 to ExtraPrinter6 are auto-implemented. They stay Nothing until assigned and
    ''' raise no PropertyChanged.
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
        Set(value As Integer)
            mEmployeeID = value
        End Set
    End Property

    ''' <summary>
    ''' LoginName is auto-implemented and starts as Nothing. The two Color properties below are also
    ''' auto-implemented and start as Color.Empty, the structure's default.
    ''' </summary>
    Public Property LoginName As String

    ''' <summary>
    ''' CopyFrom setup to Employeeinfo in POSMain
    ''' </summary>
    Public Property LoginButtonForeColor As Color


    ''' <summary>
    ''' CopyFrom setup to Employeeinfo in POSMain
    ''' </summary>
    Public Property LoginButtonBackColor As Color


    Public Property LicenceCode2 As String
        Get
            ' LicenceCode2 and LicenceCode3 raise no PropertyChanged. LicenceNo, Users and
            ' ExpireDate further down do.
            Return mLicenceCode2
        End Get
        Set(value As String)
            mLicenceCode2 = value
        End Set
    End Property

    Public Property LicenceCode3 As String
        Get
            Return mLicenceCode3
        End Get
        Set(value As String)
            mLicenceCode3 = value
        End Set
    End Property

    Public Property ReceiveArticles As Boolean
        Get
            Return mReceiveArticles
        End Get
        Set(value As Boolean)
            mReceiveArticles = value
        End Set
    End Property

    Public Property ExternalUsers As Integer
        Get
            Return mExternalUsers
        End Get
        Set(value As Integer)
            mExternalUsers = value
            ' No range check is applied, so a negative user count is stored and announced like any
            ' other value.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ExternalUsers"))
        End Set
    End Property

    Public Property VoucherTypeCreditNote As String
        Get
            Return mVoucherTypeCreditNote
        End Get
        Set(value As String)
            mVoucherTypeCreditNote = value
        End Set
    End Property

    Public Property LocationID As Integer
        Get
            Return mLocationID
        End Get
        Set(value As Integer)
            mLocationID = value
        End Set
    End Property

    Public Property SelviFenPassword As String
        Get
            Return mSelviFenPassword
        End Get
        Set(value As String)
            mSelviFenPassword = value
        End Set
    End Property

    Public Property VoucherTypeInvoice As String
        Get
            Return mVoucherTypeInvoice
        End Get
        Set(Value As String)
            mVoucherTypeInvoice = Value
        End Set
    End Property

    Public Property VoucherTypeGeneral As String
        Get
            Return mVoucherTypeGeneral
        End Get
        Set(value As String)
            mVoucherTypeGeneral = value
        End Set
    End Property

    Public Property RememberCashEmployee As Boolean
        Get
            Return mRememberCashEmployee
        End Get
        Set(value As Boolean)
            mRememberCashEmployee = value
        End Set
    End Property

    ''' <summary>
    ''' Max length is 11 characters.
    ''' </summary>
    ''' <returns></returns>
    Public Property BIC As String
        Get
            Return mBIC
        End Get
        ' Set BankAccount.swift
        Set(value As String)
            ' The length check runs before the assignment, so a rejected value leaves mBIC
            ' unchanged. Exactly 11 characters is accepted and 12 throws. Only the length is
            ' tested, not the characters or their case. A Nothing value fails at value.Length with
            ' a NullReferenceException rather than the WarningException.
            If value.Length > 11 Then
                Throw New ComponentModel.WarningException("Max BIC(Swift) length is 11 characters")
            End If
            mBIC = value
        End Set
    End Property

    ''' <summary>
    ''' Max length is 34 characters.
    ''' </summary>
    ''' <returns></returns>
    Public Property IBAN As String
        Get
            Return mIBAN
        End Get
        'Set BankAccount.IBAN
        Set(value As String)
            ' The same pattern is used as for BIC, with a limit of 34. Spaces count toward the
            ' limit, so an IBAN typed in groups of four with separating spaces can exceed 34 even
            ' when its digits and letters alone would fit. As with BIC, a Nothing value fails on
            ' Length.
            If value.Length > 34 Then
                Throw New ComponentModel.WarningException("Max IBAN length is 34 characters")
            End If
            mIBAN = value
        End Set
    End Property

    Public Property InvoiceFeeVatID As Integer
        Get
            Return mInvoiceFeeVatID
        End Get
        Set(Value As Integer)
            mInvoiceFeeVatID = Value
        End Set
    End Property

    Public Property InvoiceFeeAccount As Integer
        Get
            Return mInvoiceFeeAccount
        End Get
        Set(Value As Integer)
            mInvoiceFeeAccount = Value
        End Set
    End Property

    Public Property InvoiceFeeAmount As Decimal
        Get
            Return mInvoiceFeeAmount
        End Get
        Set(value As Decimal)
            mInvoiceFeeAmount = value
        End Set
    End Property

    Public Property GiftCardArticleID As Integer
        Get
            Return mGiftCardArticleID
        End Get
        Set(value As Integer)
            mGiftCardArticleID = value
        End Set
    End Property

    Public Property BackupEmail As String
        Get
            Return mBackupEmail
        End Get
        Set(value As String)
            mBackupEmail = value
        End Set
    End Property

    ''' <summary>
    ''' CopyFrom setup to Employeeinfo in POSMain
    ''' </summary>
    Public Property DisplayWelcomeLine1 As String
        Get
            Return mDisplayWelcomeLine1
        End Get
        Set(value As String)
            ' The welcome lines are not trimmed or checked against DisplayWidth here, so text
            ' longer than the display is stored as given.
            mDisplayWelcomeLine1 = value
        End Set
    End Property


    ''' <summary>
    ''' CopyFrom setup to Employeeinfo in POSMain
    ''' </summary>
    Public Property DisplayWelcomeLine2 As String
        Get
            Return mDisplayWelcomeLine2
        End Get
        Set(value As String)
            mDisplayWelcomeLine2 = value
        End Set
    End Property


    Public Property Field1OrderForm As String
        Get
            Return mField1OrderForm
        End Get
        Set(value As String)
            mField1OrderForm = value
            ' The event name is a literal string, so it must be kept in step with the property
            ' name by hand.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Field1OrderForm"))
        End Set
    End Property

    Public Property WeightInUse As Boolean
        Get
            ' WeightInUse through WeightMinValue together describe the scale's serial link using
            ' System.IO.Ports enums. None of the setters validate, so a port name that does not
            ' exist or a baud rate of 0 is stored without complaint.
            Return mWeightInUse
        End Get
        Set(Value As Boolean)
            mWeightInUse = Value
        End Set
    End Property

    Public Property WeightPort As String
        Get
            Return mWeightPort
        End Get
        Set(value As String)
            mWeightPort = value
        End Set
    End Property

    Public Property WeightBaudRate As Integer
        Get
            Return mWeightBaudRate
        End Get
        Set(Value As Integer)
            mWeightBaudRate = Value
        End Set
    End Property

    Public Property WeightParity As IO.Ports.Parity
        Get
            Return mWeightParity
        End Get
        Set(value As IO.Ports.Parity)
            mWeightParity = value
        End Set
    End Property

    Public Property WeightBits As Integer
        Get
            Return mWeightBits
        End Get
        Set(Value As Integer)
            mWeightBits = Value
        End Set
    End Property

    Public Property WeightStopBits As IO.Ports.StopBits
        Get
            Return mWeightStopBits
        End Get
        Set(value As IO.Ports.StopBits)
            mWeightStopBits = value
        End Set
    End Property

    Public Property DisplayHandskake As IO.Ports.Handshake
        Get
            ' This handshake setting belongs to the display and is stored in mDisplayHandshake,
            ' although it sits among the weight settings. Use the property name as spelled,
            ' DisplayHandskake.
            Return mDisplayHandshake
        End Get
        Set(value As IO.Ports.Handshake)
            mDisplayHandshake = value
        End Set
    End Property

    Public Property WeightHandShake As IO.Ports.Handshake
        Get
            Return mWeightHandShake
        End Get
        Set(value As IO.Ports.Handshake)
            mWeightHandShake = value
        End Set
    End Property

    Public Property WeightMinValue As Decimal
        Get
            Return mWeightMinValue
        End Get
        Set(value As Decimal)
            mWeightMinValue = value
        End Set
    End Property

    Public Property OrderImportFileName As String
        Get
            Return mOrderImportFileName
        End Get
        Set(value As String)
            mOrderImportFileName = value
            ' A notification is raised on each set, using a literal property name.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OrderImportFileName"))
        End Set
    End Property

    ''' <summary>
    ''' 0=Sku,1=Barcode,2=Name,3=ActualSalespriceIncVat
    ''' </summary>
    ''' <returns></returns>
    Public Property WebSyncLayout As WebSyncLayout
        Get
            ' Only the enum value is stored here. The numeric meanings in the summary come from
            ' the WebSyncLayout enum itself.
            Return mWebSyncLayout
        End Get
        Set(value As WebSyncLayout)
            mWebSyncLayout = value
        End Set
    End Property

    ''' <summary>
    ''' Used by MIV
    ''' </summary>
    ''' <returns></returns>
    Public Property WebImages As Boolean
        Get
            Return mWebImages
        End Get
        Set(value As Boolean)
            mWebImages = value
        End Set
    End Property

    Public Property AskRecalc As Boolean
        Get
            Return mAskRecalc
        End Get
        Set(Value As Boolean)
            mAskRecalc = Value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            ' There is no setter, so ID changes only through mID inside the class.
            Return mID
        End Get
    End Property

    Public Property AutoOpenForm As Integer
        Get
            Return mAutoOpenForm
        End Get
        Set(Value As Integer)
            mAutoOpenForm = Value
        End Set
    End Property

    Public ReadOnly Property Department As Department
        Get
            ' The Department is created on the first read from the current mDepartmentID and then
            ' cached. Later reads return the same instance even if mDepartmentID has changed,
            ' because nothing in these properties resets mDepartment.
            If mDepartment Is Nothing Then mDepartment = New Department(mDepartmentID)
            Return mDepartment
        End Get
    End Property

    Public Property ShowA4Button As Boolean
        Get
            Return mShowA4Button
        End Get
        Set(Value As Boolean)
            mShowA4Button = Value
        End Set
    End Property

    Public Property ShowExVat As Boolean
        Get
            Return mShowExVat
        End Get
        Set(Value As Boolean)
            mShowExVat = Value
        End Set
    End Property

    Public Property MinNextArtNo As Integer
        Get
            ' MinNextArtNo and MaxNextArtNo are not checked against each other. For example, min
            ' 1000 with max 500 is accepted by both setters.
            Return mMinNextArtNo
        End Get
        Set(Value As Integer)
            mMinNextArtNo = Value
        End Set
    End Property

    Public Property MaxNextArtNo As Integer
        Get
            Return mMaxNextArtNo
        End Get
        Set(Value As Integer)
            mMaxNextArtNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Default size is "Str.: "
    ''' </summary>
    ''' <returns></returns>
    Public Property SizeName As String


    ''' <summary>
    ''' Default Color is "Farge: "
    ''' </summary>
    ''' <returns></returns>
    Public Property ColorName As String


    Public Property DoNotMergeOrderLines As Boolean
        Get
            ' DoNotMergeOrderLines, HiddenSelviFen and AdminPassword are plain pass-throughs with
            ' no notification.
            Return mDoNotMergeOrderLines
        End Get
        Set(Value As Boolean)
            mDoNotMergeOrderLines = Value
        End Set
    End Property

    Public Property HiddenSelviFen As Boolean
        Get
            Return mHiddenSelviFen
        End Get
        Set(Value As Boolean)
            mHiddenSelviFen = Value
        End Set
    End Property

    Public Property AdminPassword As String
        Get
            Return mAdminPassword
        End Get
        Set(Value As String)
            mAdminPassword = Value
        End Set
    End Property

    Public ReadOnly Property StandardDepartment As Department
        Get
            ' This uses the same lazy caching as Department, but with its own field and ID. Two
            ' different Department instances can exist even when both IDs are equal.
            If mStandardDepartment Is Nothing Then mStandardDepartment = New Department(mStandardDepartmentID)
            Return mStandardDepartment
        End Get
    End Property

    ''' <summary>
    '''  Default label type for new articles, 0=Bartender, 1=BarTenderA4, 2=Combiprint
    ''' </summary>
    ''' <returns></returns>
    Public Property StandardLabelType As ArticleLabelType

    Public Property LicenceNo As String
        Get
            Return mLicenceNo
        End Get
        Set(value As String)
            mLicenceNo = value
            ' LicenceNo raises PropertyChanged on each set. LicenceCode just below does not.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LicenceNo"))
        End Set
    End Property

    Public Property LicenceCode As String
        Get
            Return mLicenceCode
        End Get
        Set(value As String)
            mLicenceCode = value
        End Set
    End Property

    Public Property Users As Integer
        Get
            Return mUsers
        End Get
        Set(value As Integer)
            mUsers = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Users"))
        End Set
    End Property

    Public Property ExpireDate As DateTime
        Get
            Return mExpireDate
        End Get
        Set(value As DateTime)
            mExpireDate = value
            ' ExpireDate is stored and announced without any check against the current date, so a
            ' past date is accepted.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ExpireDate"))
        End Set
    End Property

    Public Property CountedCashVerifyLimit As Integer
        Get
            Return mCountedCashVerifyLimit
        End Get
        Set(value As Integer)
            ' Zero is accepted and any negative value throws, for example -1. The message says the
            ' value must be greater than or equal to 0. On rejection the previous limit stays in
            ' place.
            If value >= 0 Then
                mCountedCashVerifyLimit = value
            Else
                Throw New ComponentModel.WarningException("Verdi må være større eller lik 0")
            End If
        End Set
    End Property

    Public Property ShowAlternativesButton As Boolean
        Get
            Return mShowAlternativesButton
        End Get
        Set(value As Boolean)
            mShowAlternativesButton = value
        End Set
    End Property

    Public Property DefaultEmail As String
        Get
            Return mDefaultEmail
        End Get
        Set(value As String)
            mDefaultEmail = value
        End Set
    End Property

    ''' <summary>
    ''' 0=AJ,1=Kassejournal,2=Fakturajournal
    ''' </summary>
    ''' <returns></returns>
    Public Property AccountingJournalType As AccountingJournalTypeEnum
        ' Set In Accounting/CompanySetup
        Set(value As AccountingJournalTypeEnum)
            ' SharedProVersion is read at the moment of the set. WS_Voucher and BusinessNXT are
            ' refused unless it is True, and every other journal type is always accepted. A value
            ' accepted earlier stays stored even if SharedProVersion later turns False, because
            ' nothing here re-checks it.
            If value = AccountingJournalTypeEnum.WS_Voucher AndAlso Not SharedProVersion Then
                Throw New ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne velge Visma Enterprise (Ws_Voucher)")
            End If

            If value = AccountingJournalTypeEnum.BusinessNXT AndAlso Not SharedProVersion Then
                Throw New ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne velge Visma Business NXT")
            End If

            ' The assignment is reached only after both checks pass, so a refused type leaves the
            ' previous mAccountingJournalType intact.
            mAccountingJournalType = value
        End Set
        Get
            Return mAccountingJournalType
        End Get
    End Property

    Public Property AccountantEmail As String
        Get
            Return mAccountantEmail
        End Get
        Set(value As String)
            mAccountantEmail = value
        End Set
    End Property

    Public Property DefaultAccountingjournalPath As String
        Get
            Return mDefaultAccountingJournalPath
        End Get
        Set(value As String)
            mDefaultAccountingJournalPath = value
            ' DefaultAccountingjournalPath and AccountingJournalPath are independent fields. Each
            ' one announces only its own name.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(DefaultAccountingjournalPath)))
        End Set
    End Property

    Public Property AccountingJournalPath As String
        Get
            Return mAccountingJournalPath
        End Get
        Set(value As String)
            mAccountingJournalPath = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(AccountingJournalPath)))
        End Set
    End Property

    Public Property Language As MessagesLanguage
        Get
            Return mLanguage
        End Get
        Set(value As MessagesLanguage)
            ' The setter raises no PropertyChanged, so bindings on CultureSpecificLanguage do not
            ' refresh, even though that property is recomputed from mLanguage on every read.
            mLanguage = value
        End Set
    End Property

    Public ReadOnly Property CultureSpecificLanguage As String
        Get
            ' The culture name is derived on each call. For example, MessagesLanguage.SV gives
            ' "sv-SE", and AsWindows gives String.Empty, which leaves the culture choice to the
            ' caller.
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
                    ' Any enum value not listed above, including integers cast to
                    ' MessagesLanguage, falls back to "nb-NO", the same result as NO.
                    Return "nb-NO"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' AlternativePriceName is auto-implemented and starts as Nothing.
    ''' </summary>
    Public Property AlternativePriceName As String

    Public Property ShowAlternativePrice As Boolean
        Get
            Return mShowAlternativePrice
        End Get
        Set(Value As Boolean)
            mShowAlternativePrice = Value
        End Set
    End Property

    Public Property ShowReturnAmount As Boolean
        Get
            Return mShowReturnAmount
        End Get
        Set(Value As Boolean)
            mShowReturnAmount = Value
        End Set
    End Property

    Public Property ShowGiftAmount As Boolean
        Get
            Return mShowGiftAmount
        End Get
        Set(Value As Boolean)
            mShowGiftAmount = Value
        End Set
    End Property

    Public Property StandardAccountingBankAccount As Integer
        Get
            ' StandardAccountingBankAccount, SelviFenDifferenceAccount and the Return, Gift,
            ' Rounding and CashWithDrawal accounts further down are plain integers, with no check
            ' that they are positive or distinct.
            Return mStandardAccountingBankAccount
        End Get
        Set(Value As Integer)
            mStandardAccountingBankAccount = Value
        End Set
    End Property



    Public Property SelviFenDifferenceAccount As Integer
        Get
            Return mSelviFenDifferenceAccount
        End Get
        Set(Value As Integer)
            mSelviFenDifferenceAccount = Value
        End Set
    End Property


    ''' <summary>
    ''' Not use yet!
    ''' </summary>
    ''' <returns></returns>
    Public Property ShowCashOrdersOfTodayButton As Boolean
        Get
            Return mShowCashOrdersOfTodayButton
        End Get
        Set(Value As Boolean)
            mShowCashOrdersOfTodayButton = Value
        End Set
    End Property

    Public Property ShowReducedVatButton As Boolean
        Get
            Return mShowReducedVatButton
        End Get
        Set(Value As Boolean)
            mShowReducedVatButton = Value
        End Set
    End Property

    Public Property WebFtpServer As String
        Get
            ' WebFtpServer, WebFtpUser and WebFtpPassword are stored as given, with no format
            ' check on the server string.
            Return mWebFtpServer
        End Get
        Set(Value As String)
            mWebFtpServer = Value
        End Set
    End Property

    Public Property WebFtpUser As String
        Get
            Return mWebFtpUser
        End Get
        Set(Value As String)
            mWebFtpUser = Value
        End Set
    End Property

    Public Property WebFtpPassword As String
        Get
            Return mWebFtpPassword
        End Get
        Set(Value As String)
            mWebFtpPassword = Value
        End Set
    End Property

    Public Property BackupPath As String
        Get
            Return mBackupPath
        End Get
        Set(Value As String)
            mBackupPath = Value
        End Set
    End Property

    Public Property PickingListWhenParked As Boolean
        Get
            Return mPickingListWhenParked
        End Get
        Set(Value As Boolean)
            mPickingListWhenParked = Value
        End Set
    End Property

    Public Property AskReference As Boolean
        Get
            Return mAskReference
        End Get
        Set(Value As Boolean)
            mAskReference = Value
        End Set
    End Property

    Public Property ShowAllParkedOrders As Boolean
        Get
            Return mShowAllParkedOrders
        End Get
        Set(Value As Boolean)
            mShowAllParkedOrders = Value
        End Set
    End Property

    Public Property MaintenancePassword As String
        Get
            Return mMaintenancePassword
        End Get
        Set(Value As String)
            mMaintenancePassword = Value
        End Set
    End Property

    Public Property DisplayInUse As Boolean
        Get
            Return mDisplayInUse
        End Get
        Set(Value As Boolean)
            mDisplayInUse = Value
        End Set
    End Property
    Public Property DisplayComPort As String
        Get
            ' DisplayComPort reads and writes mDisplayPort. Like DisplayBaudRate and DisplayWidth,
            ' it is not validated.
            Return mDisplayPort
        End Get
        Set(Value As String)
            mDisplayPort = Value
        End Set
    End Property

    Public Property DisplayBaudRate As Integer
        Get
            Return mDisplayBaudRate
        End Get
        Set(Value As Integer)
            mDisplayBaudRate = Value
        End Set
    End Property

    Public Property DisplayWidth As Integer
        Get
            Return _DisplayWidth
        End Get
        Set(value As Integer)
            _DisplayWidth = value
        End Set
    End Property


    Public Property DisplayInitHexString As String
        Get
            Return mDisplayInitHexString
        End Get
        Set(Value As String)
            ' The pattern matches any single character outside 0-9, a-f and A-F, so one such
            ' character rejects the whole string. For example, "1B40" passes, while "1B 40" fails
            ' on the space and "1G" fails on G. Odd lengths such as "1B4" pass, and a string with
            ' no characters passes. A Nothing value makes Regex.IsMatch throw
            ' ArgumentNullException.
            Dim exp As New Text.RegularExpressions.Regex("[^0-9a-fA-F]")
            If exp.IsMatch(Value) Then
                Throw New ComponentModel.WarningException("Ugyldig HEX string (0-9 og A-F)")
            End If
            mDisplayInitHexString = Value
        End Set
    End Property

    Public Property DisplayHomeHexString As String
        Get
            Return mDisplayHomeHexString
        End Get
        Set(Value As String)
            ' This is the same character check as DisplayInitHexString. If the rule changes in one
            ' setter, change it in the other too.
            Dim exp As New Text.RegularExpressions.Regex("[^0-9a-fA-F]")
            If exp.IsMatch(Value) Then
                Throw New ComponentModel.WarningException("Ugyldig HEX string (0-9 og A-F)")
            End If
            mDisplayHomeHexString = Value
        End Set
    End Property

    Public Property ITUInUse As Boolean
        Get
            Return mITUInUse
        End Get
        Set(Value As Boolean)
            mITUInUse = Value
        End Set
    End Property
    Public Property ITUComPort As String
        Get
            Return mITUPort
        End Get
        Set(Value As String)
            mITUPort = Value
            ' Only the ITU port raises PropertyChanged. ITUInUse and ITUBaudRate change silently.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("ITUComPort"))
        End Set
    End Property

    Public Property ITUBaudRate As Integer
        Get
            Return mITUBaudRate
        End Get
        Set(Value As Integer)
            mITUBaudRate = Value
        End Set
    End Property

    Public Property BankAccount As String
        Get
            Return mBankAccount
        End Get
        Set(value As String)
            mBankAccount = value
            ' BankAccount is announced on set but is not linked to BIC or IBAN, so changing one
            ' does not update the others.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("BankAccount"))
        End Set
    End Property

    ''' <summary>
    ''' Default is True
    ''' </summary>
    ''' <remarks> This functionality is removed and PageUp work as CommitCashOrder end Enter as MovetoNextContol</remarks>
    ''' <returns></returns>
    Public Property AutoCompleteSale As Boolean
        Get
            Return mAutoCompleteSale
        End Get
        Set(value As Boolean)
            ' AutoCompleteSale is stored as given. Whether it still takes effect is decided by the
            ' code that reads it.
            mAutoCompleteSale = value
        End Set
    End Property

    ''' <summary>
    ''' The string is checked in two-character steps, each parsed as a base-16 number. This differs
    ''' from the regex in the display setters because it also requires an even length.
    ''' </summary>
    Private Function ValidHexString(Value As String) As Boolean

        Try
            ' For "1B40" the loop parses "1B" and then "40", so the result is True. For "1B4",
            ' Substring(2, 2) runs past the end and throws, so the result is False. A string of
            ' length zero never enters the loop.
            For i As Integer = 0 To Value.Length - 1 Step 2
                Convert.ToInt32(Value.Substring(i, 2), 16)
            Next
        Catch ex As Exception
            ' Any exception is treated as invalid. This covers a non-hex pair, a short final pair
            ' and a Nothing input.
            Return False
        End Try

        ' True is reached only when every pair parsed.
        Return True


    End Function


    Public Property ReturnAccount As Integer
        Get
            Return mReturnAccount
        End Get
        Set(Value As Integer)
            mReturnAccount = Value
        End Set
    End Property

    Public Property GiftAccount As Integer
        Get
            Return mGiftAccount
        End Get
        Set(Value As Integer)
            mGiftAccount = Value
        End Set
    End Property

    Public Property RoundingAccount As Integer
        Get
            Return mRoundingAccount
        End Get
        Set(Value As Integer)
            mRoundingAccount = Value
        End Set
    End Property

    Public Property CashWithDrawalAccount As Integer
        Get
            Return mCashWithdrawalAccount
        End Get
        Set(Value As Integer)
            mCashWithdrawalAccount = Value
        End Set
    End Property

    Public Property ShowEmployeeOnDailyStatistics As Boolean
        Get
            Return mShowEmployeeOnDailyStatistics
        End Get
        Set(Value As Boolean)
            mShowEmployeeOnDailyStatistics = Value
        End Set
    End Property

    Public Property NextInvoiceNo As Integer
        Get
            Return mNextInvoiceNo
        End Get
        Set(Value As Integer)
            ' The database is consulted only when lowering the counter. Raising it or setting the
            ' same value skips the queries and assigns directly.
            If Value < mNextInvoiceNo Then
                ' The check runs against PELLANOR.Database.CurrentDatabase as it is at the moment of
                ' the set.
                Dim Connection As New SqlConnection(PELLANOR.Database.CurrentDatabase)
                ' If the database cannot be opened, the SqlException propagates and mNextInvoiceNo
                ' keeps its old value.
                Connection.Open()
                Dim cmd As SqlCommand = Connection.CreateCommand
                ' isnull(max(...),0) yields 0 when there are no ordertype 2 orders, so in that
                ' case any positive value passes this first test.
                cmd.CommandText = "Select isnull(max(InvoiceNo),0) from orders where ordertype=2"
                Dim LastUsedInvoiceNo As Integer = CInt(cmd.ExecuteScalar)
                ' The comparison is strict, so setting the counter equal to the last used invoice
                ' number is refused.
                If Value > LastUsedInvoiceNo Then
                    ' The second check uses the highest number in freenos with numbertype 1. For
                    ' example, with current 500, last used 440 and highest free number 445: 450 is
                    ' accepted, 443 passes the first test but fails here, and 430 fails the first
                    ' test.
                    cmd.CommandText = "select isnull(max(number),0) from freenos where numbertype=1"
                    Dim LastFreeNoInUse As Integer = CInt(cmd.ExecuteScalar)
                    If Value > LastFreeNoInUse Then
                        ' The field changes only when both the used-number and the free-number
                        ' checks pass.
                        mNextInvoiceNo = Value
                    Else
                        Throw New ComponentModel.WarningException("Siste ledige hull i fakturanummerserien er " & LastFreeNoInUse.ToString & vbCrLf & "Du kan ikke sette til lavere enn det")
                    End If
                Else
                    Throw New ComponentModel.WarningException("Sist brukte fakturanr er " & LastUsedInvoiceNo.ToString & vbCrLf & "Du kan ikke sette til lavere enn det")
                End If
            Else
                ' This also covers a Value equal to the current counter, which is not lower.
                mNextInvoiceNo = Value
            End If
        End Set
    End Property

    Public Property NextCashSpecificationNo As Integer

        Get
            Return mNextCashSpecificationNo
        End Get
        Set(Value As Integer)
            ' This follows the same rule as NextInvoiceNo, but only the highest
            ' CashSpecificationNo in selvifens is checked. There is no free-number list for this
            ' series.
            If Value < mNextCashSpecificationNo Then
                Dim Connection As New SqlConnection(PELLANOR.Database.CurrentDatabase)
                ' A failure to open raises SqlException before anything is assigned.
                Connection.Open()
                Dim cmd As SqlCommand = Connection.CreateCommand
                ' With an empty selvifens table, ExecuteScalar returns Nothing and CInt turns that
                ' into 0. Any positive value then passes the check.
                cmd.CommandText = "Select top 1 CashSpecificationNo from selvifens order by CashSpecificationNo desc"
                Dim LastUsedCashSpecificationNo As Integer = CInt(cmd.ExecuteScalar)
                ' For example, with current 120 and last used 100, setting 110 is accepted,
                ' setting 100 is refused because the test is strict, and setting 90 is refused.
                If Value > LastUsedCashSpecificationNo Then
                    mNextCashSpecificationNo = Value
                Else
                    Throw New ComponentModel.WarningException("Sist brukte dagsoppgjørsnr er " & LastUsedCashSpecificationNo.ToString & vbCrLf & "Du kan ikke sette til lavere enn det")
                End If
            Else
                mNextCashSpecificationNo = Value
            End If
        End Set
    End Property

    Public Property NextWebJournalNo As Integer
        Get
            Return mNextWebJournalNo
        End Get
        Set(Value As Integer)
            ' This follows the same lowering-only rule, checked against the highest JournalNo in
            ' ordershipments.
            If Value < mNextWebJournalNo Then
                Dim Connection As New SqlConnection(PELLANOR.Database.CurrentDatabase)
                Connection.Open()
                Dim cmd As SqlCommand = Connection.CreateCommand
                ' Top 1 with descending order returns the largest journal number. An empty table
                ' gives Nothing, which CInt turns into 0.
                cmd.CommandText = "Select top 1 JournalNo from ordershipments order by JournalNo desc"
                Dim LastUsedWebJournalNo As Integer = CInt(cmd.ExecuteScalar)
                If Value > LastUsedWebJournalNo Then
                    mNextWebJournalNo = Value
                Else
                    Throw New ComponentModel.WarningException("Sist brukte webjournal er " & LastUsedWebJournalNo.ToString & vbCrLf & "Du kan ikke sette til lavere enn det")
                End If
            Else
                mNextWebJournalNo = Value
            End If
        End Set
    End Property

    Public Property NextCashJournalNo As Integer
        Get
            Return mNextCashJournalNo
        End Get
        Set(Value As Integer)
            ' The cash journal counter is lowered only when the new value is above every
            ' AccountingJournalNo already used by ordertype 1 orders.
            If Value < mNextCashJournalNo Then
                Dim Connection As New SqlConnection(PELLANOR.Database.CurrentDatabase)
                Connection.Open()
                Dim cmd As SqlCommand = Connection.CreateCommand
                ' The cash and invoice journal counters read the same column of orders, split by
                ' ordertype 1 and 2. Each series is therefore checked only against its own order
                ' type.
                cmd.CommandText = "Select top 1 AccountingJournalNo from orders where ordertype=1 order by AccountingJournalNo desc"
                Dim LastUsedCashJournalNo As Integer = CInt(cmd.ExecuteScalar)
                If Value > LastUsedCashJournalNo Then
                    mNextCashJournalNo = Value
                Else
                    Throw New ComponentModel.WarningException("Sist brukte Kassejournal er " & LastUsedCashJournalNo.ToString & vbCrLf & "Du kan ikke sette til lavere enn det")
                End If
            Else
                mNextCashJournalNo = Value
            End If
        End Set
    End Property

    Public Property NextInvoiceJournalNo As Integer
        Get
            Return mNextInvoiceJournalNo
        End Get
        Set(Value As Integer)
            If Value < mNextInvoiceJournalNo Then
                Dim Connection As New SqlConnection(PELLANOR.Database.CurrentDatabase)
                Connection.Open()
                Dim cmd As SqlCommand = Connection.CreateCommand
                ' This is the invoice side of the journal check, using ordertype 2 orders only.
                cmd.CommandText = "Select top 1 AccountingJournalNo from orders where ordertype=2 order by AccountingJournalNo desc"
                Dim LastUsedInvoiceJournalNo As Integer = CInt(cmd.ExecuteScalar)
                If Value > LastUsedInvoiceJournalNo Then
                    ' A strict greater-than means a value equal to the last used invoice journal
                    ' number is refused.
                    mNextInvoiceJournalNo = Value
                Else
                    Throw New ComponentModel.WarningException("Sist brukte fakturajournal er " & LastUsedInvoiceJournalNo.ToString & vbCrLf & "Du kan ikke sette til lavere enn det")
                End If
            Else
                mNextInvoiceJournalNo = Value
            End If
        End Set
    End Property

    Public Property Version As Decimal
        Get
            Return mVersion
        End Get
        Set(Value As Decimal)
            ' Version is stored as given, with no check that it only increases.
            mVersion = Value
        End Set
    End Property

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(Value As String)
            mName = Value

            ' The event is raised after the field is written, so handlers reading Name see the new
            ' value.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Name"))
        End Set
    End Property

End Class
