' Holds one row of the Customers table as a business object built on ObjectBase's fetch, save,
' delete and clear cycle. Loading runs BaseSQL through FetchMe or GetList, and FillFromReader
' copies each column by position into the m-fields. Property setters route edits through
' ChangeProperty, ValidateMe and OnPropertyChange, and the validation messages kept in mRules
' answer IDataErrorInfo. Linked records such as payment term, groups, country and currency are
' each held as a stored ID plus an object created on first read, whose IdChanged event marks the
' customer changed. SaveMe writes every field in one INSERT or one row-version-checked UPDATE,
' then writes the picture separately. Shared helpers look for duplicates and sum open order
' balances, and a protobuf snapshot carries a customer with its links described by value.
Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports PELLANOR

''' <summary>
''' IDataErrorInfo is answered from mRules and mError, which ValidateMe keeps current. IComparable
''' orders customers by name. IDisposable detaches the IdChanged handlers this object attached to
''' its linked objects.
''' </summary>
<ALTALIOClass("CustomerNo,Name,MailingAddress,MailingAddress2,MailingZip,MailingCity,Telephone,Contact", "Name", "Kunde", "Kunder")>
Public Class Customer
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable, IActivePassive, IDisposable
#Region " Members "
    ''' <summary>
    ''' Shared, so every subscriber hears about a delete of any Customer. DeleteMe raises it after
    ''' the row is gone and discards any exception a handler throws.
    ''' </summary>
    Public Shared Event SharedDelete As EventHandler(Of DeletedEventArgs)
    ''' <summary>
    ''' Raised by SaveMe after a successful insert or update. It is also shared across all
    ''' instances, and any handler exception is swallowed so it cannot fail the save.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    Private mInvoiceWithVat As Boolean
    Private mReminderEmail As String
    Private mGln As String
    Private mEmailTracking As Boolean
    Private mReminderEmailTracking As Boolean
    Private mNoOfReminders As Int32
    Private mCreditLimit As Int32
    Private mExcludeReminders As Boolean
    Private mWebShopCustomerId As Int32
    Private mEHFInvoice As Boolean
    Private mInvoiceEmail As String
    Private mInvoiceMessage As String
    ''' <summary>
    ''' Each linked record is kept as a pair: the Int32 ID read from the database and an object that
    ''' stays Nothing until its property is first read. SaveMe passes both halves of the pair to
    ''' IsNullIDDB. After the object is created, its ID can be changed through it while the ID field
    ''' here stays as it was.
    ''' </summary>
    Private mEmployeeId As Int32
    Private mEmployee As Employee
    Private mVisitingAdrAsOrderDeliveryAdr As Boolean
    Private mFactoring As Boolean
    ''' <summary>
    ''' mImageFetched stops the Image getter from querying again once a load has been tried, even
    ''' when the stored picture was null. mImageChanged tells SaveMe to run SaveImage. FetchMe and
    ''' ClearMe reset both flags, so a newly loaded record reads its own picture.
    ''' </summary>
    Private mImageFetched, mImageChanged As Boolean
    Private mImage As Image
    Private mGender As Gender
    Private mBirthdate As DateTime?
    Private mOrderTemplateID As Int32
    Private mOrderTemplate As OrderTemplate
    Private mStatus As ActivePassivEnum
    Private mShowNotes As Boolean
    Private mInvoiceCustomer As Customer
    Private mInvoiceCustomerID As Int32
    Private mSmsMarketingConsent As Boolean
    Private mEmailMarketingConsent As Boolean
    Private mEmail2 As String
    Private mDepartment As Department
    Private mDepartmentID As Int32
    Private mProject As Project
    Private mProjectID As Int32
    Private mAcObject As AcObject
    Private mAcObjectID As Int32
    Private mCurrencyID As Int32
    Private mCurrency As Currency
    Private mExcludeTurnover As Boolean
    Private mInternalDepartmentID As Int32
    Private mInternalDepartment As Department
    Private mInternalAccount As Int32
    Private mGroupInvoiceWithoutLines As Boolean
    ''' <summary>
    ''' A pending renumbering, where zero means none. SaveMe checks that no other customer holds
    ''' this number, copies it into mCustomerNo before writing, and sets it back to zero when the
    ''' save ends.
    ''' </summary>
    Private mNewCustomerNo As Int32
    Private mElectronicInvoiceRef As String
    Private mPhone As String
    Private mMailingCountry As Country
    Private mMailingCountryId As Int32
    Private mInvoiceLayout As InvoiceLayout
    Private mLanguage As InvoiceLanguage
    Private mCompanyNo As String
    Private mInvoiceFee As Boolean
    Private mGroupInvoice As Boolean
    Private mContactOnInvoice As Boolean
    Private mContact As String
    Private mNotes As String
    Private mCustomerGroup As CustomerGroup
    Private mCustomerGroupID As Int32
    Private mCustomerGroup2 As CustomerGroup2
    Private mCustomerGroup2ID As Int32
    Private mShippingMethod As ShippingMethod
    Private mShippingMethodId As Int32
    Private mCustomerNo As Int32
    Private mName As String
    Private mMailingAddress As String
    Private mMailingAddress2 As String
    Private mMailingZip As String
    Private mMailingCity As String
    Private mVisitingAddress As String
    Private mVisitingZip As String
    Private mVisitingCity As String
    Private mVatTax As Boolean
    ''' <summary>
    ''' Holds all current rule messages joined by line breaks, or an empty string when the customer
    ''' is valid. Error returns it, and SaveMe appends it to the exception it throws for an invalid
    ''' customer.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Not stored in the table. When set, ValidateMe accepts a customer number of zero, and
    ''' SaveMe's insert asks the database for the next free number in the configured range instead
    ''' of using mCustomerNo. ClearMe leaves it unchanged.
    ''' </summary>
    Private mAutoNewNo As Boolean
    Private mPaymentTerm As PaymentTerm
    Private mPaymentTermID As Int32
    Private mTelephone As String
    Private mTelefax As String
    Private mEmail As String
    Private mPostingAccount As Int32
    Private mPostingAccount2 As Int32
    Private mPostingFreeAccount As Int32
    Private mPostingExtraAccount As Int32
    Private mInfo As String
    ''' <summary>
    ''' Maps a rule key to its message. The keys "CustomerNo" and "Name" match property names, so
    ''' IDataErrorInfo.Item can flag those fields. The EHF keys match no property and surface only
    ''' through Error.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
    ''' <summary>
    ''' The column order here is the contract with FillFromReader, which reads ordinals 0 to 66. A
    ''' column added or moved in this list must be read at the same position there.
    ''' AccountDepartmentID and Account land in mInternalDepartmentID and mInternalAccount. FetchMe
    ''' and GetList append " where " and a filter to this text.
    ''' </summary>
    Private Shared BaseSQL As String = "Select CustomerID, CustomerNo, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, " &
        "VisitingZip, VisitingCity, VatTax, PaymentTermID, Telephone, Telefax, Email, Contact, Notes, CustomerGroupID, " &
        "ContactOnInvoice, RowVersion, GroupInvoice, InvoiceFee, InvoiceLayout, MailingCountryId, Phone, CompanyNo, " &
        "MailingAddress2, ElectronicInvoiceRef, GroupInvoiceWithoutLines, ExcludeTurnover, AccountDepartmentID, " &
        "Account, CurrencyID, DepartmentID, ProjectID, AcObjectID, " &
        "SmsMarketingConsent, EmailMarketingConsent, Email2, InvoiceCustomerID, ShowNotes, Status, " &
        "OrderTemplateID, Gender, Birthdate, Factoring, " &
        "VisitingAdrAsOrderDeliveryAdr, EmployeeId, InvoiceEmail, InvoiceMessage, " &
        "Language, EHFInvoice, WebShopCustomerId, ExcludeReminders, NoOfReminders, CreditLimit, EmailTracking, " &
        "PostingAccount, PostingAccount2, PostingFreeAccount, PostingExtraAccount, Gln, Info, " &
        "CustomerGroup2ID, ShippingMethodId, ReminderEmail, ReminderEmailTracking, " &
        "InvoiceWithVat " &
        "from Customers"
#End Region

#Region " Objectinitiering "
    Public Sub New()
        ' mSqlId is set before MyBase.Init, naming the key column for the base class.
        mSqlId = "CustomerID"
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Loads the customer with this database ID. MyBase.Init is reached only when ID is zero or no
    ''' row matches, so a successful Fetch leaves the loaded values in place.
    ''' </summary>
    Public Sub New(ByVal ID As Int32)
        mSqlId = "CustomerID"
        'Hentes med kunder=id
        If ID = 0 OrElse Not Fetch("CustomerID=" & ID) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        ' The name goes through the Name setter rather than the field, so ValidateMe runs again.
        ' For a non-empty name, that drops the blank-name rule.
        MyBase.Init()
        Me.Name = Name
    End Sub

    'Constructor used by fetch
    Protected Sub New(ByVal FromSqlReader As SqlDataReader)
        ' Used by GetList for each row. The reader is already positioned, so FillFromReader copies
        ' the current row without calling Read, and no initialisation runs.
        FillFromReader(FromSqlReader)
        mSqlId = "CustomerID"

        'Account alltid gyldig neste gang
        mError = String.Empty
        mIsValid = True
    End Sub

    ''' <summary>
    ''' Copies the scalar fields, stored link IDs and RowVersion of another customer, so the copy
    ''' can be saved as an update of the same row. Linked objects are not copied, except the payment
    ''' term. mRules stays empty. The picture is not carried over, so the copy reads it from the
    ''' database when Image is first read.
    ''' </summary>
    Public Sub New(ByVal original As Customer)
        mSqlId = "CustomerID"

        'Account alltid gyldig neste gang
        mError = String.Empty
        mIsValid = True
        mID = original.ID
        mCustomerNo = original.mCustomerNo
        mName = original.mName
        mMailingAddress = original.mMailingAddress
        mMailingZip = original.mMailingZip
        mMailingCity = original.mMailingCity
        mVisitingAddress = original.mVisitingAddress
        mVisitingZip = original.mVisitingZip
        mVisitingCity = original.mVisitingCity
        mVatTax = original.mVatTax
        mPaymentTermID = original.mPaymentTermID
        mTelephone = original.mTelephone
        mTelefax = original.mTelefax
        mEmail = original.mEmail
        mContact = original.mContact
        mNotes = original.mNotes
        mCustomerGroupID = original.mCustomerGroupID
        mCustomerGroup2ID = original.mCustomerGroup2ID
        mShippingMethodId = original.mShippingMethodId
        mContactOnInvoice = original.mContactOnInvoice
        mRowVersion = original.mRowVersion
        mGroupInvoice = original.mGroupInvoice
        mInvoiceFee = original.mInvoiceFee
        mInvoiceLayout = original.mInvoiceLayout
        mMailingCountryId = original.mMailingCountryId
        mPhone = original.mPhone
        mCompanyNo = original.mCompanyNo
        mMailingAddress2 = original.mMailingAddress2
        mElectronicInvoiceRef = original.mElectronicInvoiceRef
        mGroupInvoiceWithoutLines = original.mGroupInvoiceWithoutLines
        mExcludeTurnover = original.mExcludeTurnover
        mInternalDepartmentID = original.mInternalDepartmentID
        mInternalAccount = original.mInternalAccount
        mCurrencyID = original.mCurrencyID
        mDepartmentID = original.mDepartmentID
        mProjectID = original.mProjectID
        mAcObjectID = original.mAcObjectID
        mSmsMarketingConsent = original.mSmsMarketingConsent
        mEmailMarketingConsent = original.mEmailMarketingConsent
        mEmail2 = original.mEmail2
        mInvoiceCustomerID = original.mInvoiceCustomerID
        mShowNotes = original.mShowNotes
        mStatus = original.mStatus
        mOrderTemplateID = original.mOrderTemplateID
        mGender = original.mGender
        mBirthdate = original.mBirthdate
        mFactoring = original.mFactoring
        mVisitingAdrAsOrderDeliveryAdr = original.mVisitingAdrAsOrderDeliveryAdr
        mEmployeeId = original.mEmployeeId
        mInvoiceEmail = original.mInvoiceEmail
        mInvoiceMessage = original.mInvoiceMessage
        mLanguage = original.mLanguage
        mEHFInvoice = original.mEHFInvoice
        mWebShopCustomerId = original.mWebShopCustomerId
        mExcludeReminders = original.mExcludeReminders
        mNoOfReminders = original.mNoOfReminders
        mCreditLimit = original.mCreditLimit
        mEmailTracking = original.mEmailTracking
        mReminderEmailTracking = original.mReminderEmailTracking
        mPostingAccount = original.mPostingAccount
        mPostingAccount2 = original.mPostingAccount2
        mPostingFreeAccount = original.mPostingFreeAccount
        mPostingExtraAccount = original.mPostingExtraAccount
        mGln = original.mGln
        mInfo = original.mInfo
        mReminderEmail = original.mReminderEmail
        mInvoiceWithVat = original.mInvoiceWithVat
        ' The copy shares the original's PaymentTerm instance instead of building its own, and
        ' attaches no IdChanged handler to it. When the original has no term and a PaymentTerm
        ' cache exists, one is built from the cache entry for the stored ID.
        If original.mPaymentTerm IsNot Nothing Then
            mPaymentTerm = original.mPaymentTerm
        ElseIf Cache(Of PaymentTerm).IsDefined Then
            mPaymentTerm = New PaymentTerm(Cache(Of PaymentTerm).GetID(mPaymentTermID))
        End If
    End Sub

    ''' <summary>
    ''' Sets the defaults for a new customer: empty strings for text, VatTax True and InvoiceLayout
    ''' NoGiro. These are the same defaults FillFromReader uses for null columns. ValidateMe at the
    ''' end registers the rules for a fresh object: with an empty name and number zero, Error holds
    ''' both the number and name messages until they are filled in, unless AutoNewNo is set.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mName = String.Empty
        mMailingAddress = string.Empty
        mEmail2 = string.Empty
        mMailingCity = String.Empty
        mMailingZip = String.Empty
        mVisitingAddress = String.Empty
        mVisitingCity = String.Empty
        mMailingAddress2 = String.Empty
        mVisitingZip = String.Empty
        mInvoiceEmail = String.Empty
        mInvoiceMessage = String.Empty
        mTelefax = String.Empty
        mTelephone = String.Empty
        mElectronicInvoiceRef = String.Empty
        mPhone = string.Empty
        mEmail = string.Empty
        mContact = string.Empty
        mNotes = string.Empty
        mInfo = string.Empty
        mVatTax = True
        mEmailTracking = false
        mReminderEmailTracking = false
        mCompanyNo = String.Empty
        mInvoiceLayout = InvoiceLayout.NoGiro
        mGln = String.Empty
        mReminderEmail = string.Empty

        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets every stored field to its empty value. Linked objects that already exist are cleared
    ''' in place rather than dropped, so the IdChanged handlers attached to them stay connected and
    ''' any binding holding them still points at the same instances. mID, mAutoNewNo and mRowVersion
    ''' are not touched here.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mCustomerNo = 0
        mCurrencyID = 0
        mInvoiceCustomerID = 0
        mNewCustomerNo = 0
        mVisitingAdrAsOrderDeliveryAdr = False
        mEmail2 = String.Empty
        ' Zero cast to the enum is the status value that Fill and GetList treat as an active
        ' customer.
        mStatus = CType(0, ActivePassivEnum)
        mEHFInvoice = False
        mWebShopCustomerId = 0
        mGln = String.Empty
        mEmployeeId = 0
        mShowNotes = False
        mEmailTracking = false
        mReminderEmailTracking = false
        mNoOfReminders = 0
        mCreditLimit = 0
        mExcludeReminders = False
        mBirthdate = Nothing
        mGender = Gender.NotSpecified
        mInvoiceMessage = String.Empty
        mInvoiceEmail = String.Empty
        mSmsMarketingConsent = False
        mEmailMarketingConsent = False
        mName = String.Empty
        mFactoring = False
        mCompanyNo = String.Empty
        mMailingAddress = string.Empty
        mElectronicInvoiceRef = String.Empty
        mMailingAddress2 = String.Empty
        mMailingCity = string.Empty
        mMailingZip = string.Empty
        mMailingCountryId = 0
        mVisitingAddress = string.Empty
        mVisitingCity = String.Empty
        mVisitingZip = String.Empty
        mTelefax = string.Empty
        mGroupInvoiceWithoutLines = False
        mTelephone = String.Empty
        mPhone = string.Empty
        mEmail = string.Empty
        mVatTax = True
        mGroupInvoice = False
        mContact = string.Empty
        mContactOnInvoice = False
        mNotes = string.Empty
        mInfo = String.Empty
        mCustomerGroupID = 0
        mCustomerGroup2ID = 0
        mShippingMethodId = 0
        mInvoiceLayout = InvoiceLayout.NoGiro
        mLanguage = InvoiceLanguage.RegionalInfo
        mPaymentTermID = 0
        mInternalAccount = 0
        mInternalDepartmentID = 0
        mInvoiceFee = false
        mDepartmentID = 0
        mProjectID = 0
        mAcObjectID = 0
        mOrderTemplateID = 0
        mPostingAccount = 0
        mPostingAccount2 = 0
        mPostingFreeAccount = 0
        mPostingExtraAccount = 0
        mReminderEmail = String.Empty
        mInvoiceWithVat = False
        mImage = Nothing
        mImageChanged = False
        mImageFetched = False

        If mEmployee IsNot Nothing Then mEmployee.Clear()
        If mMailingCountry IsNot Nothing Then mMailingCountry.Clear()
        If mInvoiceCustomer IsNot Nothing Then mInvoiceCustomer.Clear()
        If mDepartment IsNot Nothing Then mDepartment.Clear()
        If mProject IsNot Nothing Then mProject.Clear()
        If mAcObject IsNot Nothing Then mAcObject.Clear()
        If mPaymentTerm IsNot Nothing Then mPaymentTerm.Clear()
        If mCustomerGroup IsNot Nothing Then mCustomerGroup.Clear()
        If mCustomerGroup2 IsNot Nothing Then mCustomerGroup2.Clear()
        If mShippingMethod IsNot Nothing Then mShippingMethod.Clear()
        If mInternalDepartment IsNot Nothing Then mInternalDepartment.Clear()
        If mCurrency IsNot Nothing Then mCurrency.Clear()
        If mOrderTemplate IsNot Nothing Then mOrderTemplate.Clear()

        ' Rerun after the reset so the number and name rules come back for the now-empty customer.
        ValidateMe()
    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' Setting a different number doubles as a lookup. If a row with that number exists, Fetch
    ''' loads it into this object and nothing below runs. Otherwise DenyCreate decides: if set, the
    ''' setter throws; if not, the object becomes a new customer with that number. Example: an
    ''' object holding customer 100 (ID 7) is set to 250, which does not exist, so Clear empties it
    ''' and mCustomerNo becomes 250 on an unsaved record.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ReadWhenNew, "", 70, "Kundenr")> _
    Public Property CustomerNo() As Int32
        Get
            Return mCustomerNo
        End Get
        Set(ByVal value As Int32)
            If mCustomerNo <> value Then
                'Hvis ikke kunden er hentet på nummeret, må å sjekke om det
                'finnes et annet objekt med det nummeret
                If Not Fetch("CustomerNo=" & value) Then
                    If DenyCreate Then
                        Throw New WarningException(String.Format("Kunde {0} ikke funnet", value))
                    Else
                        'Hvis det er et annet objekt, og vi ikke har fått feilmelding arises
                        'nullstilles dette objektet og det nye objektet hentes
                        If mID <> 0 Then Clear()
                        ' Clear has already emptied the old record's fields when an ID was loaded,
                        ' so they are not saved under the new number.
                        ChangeProperty(mCustomerNo, value)
                        ValidateMe()
                        OnPropertyChange("CustomerNo")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only staged here. The duplicate check and the actual change of CustomerNo happen in SaveMe,
    ''' so no validation runs on assignment.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ReadWrite, "", 70, "Nytt kundenr")> _
    Public Property NewCustomerNo() As Int32
        Get
            Return mNewCustomerNo
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mNewCustomerNo, value) Then
                OnPropertyChange("NewCustomerNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 180, "Kundenavn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' The Boolean result gates both steps, so assigning the current name again skips
            ' validation and notification. ValidateMe runs because the blank-name rule depends on
            ' this field.
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 150, "Postadresse")> _
    Public Property MailingAddress() As String
        Get
            Return mMailingAddress
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mMailingAddress, value) Then
                OnPropertyChange("MailingAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 150, "Postadresse 2")> _
    Public Property MailingAddress2() As String
        Get
            Return mMailingAddress2
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mMailingAddress2, value) Then
                OnPropertyChange("MailingAddress2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 50, "Postnr")> _
    Public Property MailingZip() As String
        Get
            Return mMailingZip
        End Get
        Set(ByVal value As String)
            ' After a real change, the postal code table is searched for the trimmed zip, with
            ' single quotes doubled so the text can sit inside the SQL literal. A match sets
            ' MailingCity through its setter, overwriting any city entered earlier, and raises a
            ' second notification after the one for MailingZip. No match leaves the city as it
            ' was.
            If ChangeProperty(mMailingZip, value) Then
                OnPropertyChange("MailingZip")
                Dim cc As New PostalCode
                If cc.Fetch("PostalCode='" & mMailingZip.Trim.Replace("'", "''") & "'") Then MailingCity = cc.PostOffice
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Poststed")> _
    Public Property MailingCity() As String
        Get
            Return mMailingCity
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mMailingCity, value) Then
                OnPropertyChange("MailingCity")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 150, "Besøksadresse")> _
    Public Property VisitingAddress() As String
        Get
            Return mVisitingAddress
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mVisitingAddress, value) Then
                OnPropertyChange("VisitingAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Besøks postnr")> _
    Public Property VisitingZip() As String
        Get
            Return mVisitingZip
        End Get
        Set(ByVal value As String)
            ' The same lookup as MailingZip, but it fills VisitingCity, so the two address blocks
            ' resolve their cities independently.
            If ChangeProperty(mVisitingZip, value) Then
                OnPropertyChange("VisitingZip")
                Dim tt As New PostalCode
                If tt.Fetch("PostalCode='" & mVisitingZip.Trim.Replace("'", "''") & "'") Then VisitingCity = tt.PostOffice
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Besøks sted")> _
    Public Property VisitingCity() As String
        Get
            Return mVisitingCity
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mVisitingCity, value) Then
                OnPropertyChange("VisitingCity")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 40, "Mva pliktig")> _
    Public Property VatTax() As Boolean
        Get
            Return mVatTax
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mVatTax, value) Then
                ValidateMe()
                OnPropertyChange("VatTax")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 70, "Autonr")> _
    Public Property AutoNewNo() As Boolean
        Get
            Return mAutoNewNo
        End Get
        Set(ByVal value As Boolean)
            ' Plain assignment rather than ChangeProperty. ValidateMe reruns because the rule that
            ' rejects customer number zero is lifted while this flag is set.
            If mAutoNewNo <> value Then
                mAutoNewNo = value
                ValidateMe()
                OnPropertyChange("AutoNewNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Betalings bet.")> _
    Public ReadOnly Property PaymentTerm() As PaymentTerm
        Get
            ' Created on first read from mPaymentTermID. Attaching LinkedIdChanged means a later
            ' change of the term's ID marks this customer changed. FetchMe reassigns the ID on an
            ' existing instance instead of replacing it.
            If mPaymentTerm Is Nothing Then
                mPaymentTerm = New PaymentTerm(mPaymentTermID)
                AddHandler mPaymentTerm.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mPaymentTerm
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Telefon")> _
    Public Property Telephone() As String
        Get
            Return mTelephone
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mTelephone, value) Then OnPropertyChange("Telephone")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Telefaks")> _
    Public Property Telefax() As String
        Get
            Return mTelefax
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mTelefax, value) Then OnPropertyChange("Telefax")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "E-post")> _
    Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal value As String)
            ' The value is passed through Tools.RemoveUsStxCharacters before ChangeProperty
            ' compares it, so what is compared and stored is the filtered text. Email2,
            ' InvoiceEmail and ReminderEmail do the same.
            If ChangeProperty(mEmail, Tools.RemoveUsStxCharacters(value)) Then OnPropertyChange("Email")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Kontaktperson")> _
    Public Property Contact() As String
        Get
            Return mContact
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mContact, value) Then OnPropertyChange("Contact")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Kontaktperson ut på faktura")> _
    Public Property ContactOnInvoice() As Boolean
        Get
            Return mContactOnInvoice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mContactOnInvoice, value) Then OnPropertyChange("ContactOnInvoice")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 150, "Notater")> _
    Public Property Notes() As String
        Get
            Return mNotes
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mNotes, value) Then OnPropertyChange("Notes")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 150, "Info")> _
    Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInfo, value) Then OnPropertyChange("Info")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Kundegruppe")> _
    Public ReadOnly Property CustomerGroup() As CustomerGroup
        Get
            If mCustomerGroup Is Nothing Then
                mCustomerGroup = New CustomerGroup(mCustomerGroupID)
                ' SetDenyCreate(True) is applied only to the two customer-group objects created by
                ' their getters. The other linked objects are created without it.
                mCustomerGroup.SetDenyCreate(True)
                AddHandler mCustomerGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCustomerGroup
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Kundegruppe2")> _
    Public ReadOnly Property CustomerGroup2() As CustomerGroup2
        Get
            If mCustomerGroup2 Is Nothing Then
                mCustomerGroup2 = New CustomerGroup2(mCustomerGroup2ID)
                mCustomerGroup2.SetDenyCreate(True)
                AddHandler mCustomerGroup2.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCustomerGroup2
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Leveringsmåte")> _
    Public ReadOnly Property ShippingMethod() As ShippingMethod
        Get
            If mShippingMethod Is Nothing Then
                mShippingMethod = New ShippingMethod(mShippingMethodId)
                AddHandler mShippingMethod.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mShippingMethod
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Kundeansvarlig")> _
    Public ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeId)
                AddHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Samlefaktura")> _
    Public Property GroupInvoice() As Boolean
        Get
            Return mGroupInvoice
        End Get
        Set(ByVal value As Boolean)
            ' Revalidates because an EHF customer may not also be on group invoicing.
            If ChangeProperty(mGroupInvoice, value) Then
                ValidateMe()
                OnPropertyChange("GroupInvoice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Fakturagebyr")> _
    Public Property InvoiceFee() As Boolean
        Get
            Return mInvoiceFee
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mInvoiceFee, value) Then OnPropertyChange("InvoiceFee")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Fakturalayout")> _
    Public Property InvoiceLayout() As InvoiceLayout
        Get
            Return mInvoiceLayout
        End Get
        Set(ByVal value As InvoiceLayout)
            If ChangeProperty(mInvoiceLayout, value) Then OnPropertyChange("InvoiceLayout")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Ønsket språk")> _
    Public Property Language() As InvoiceLanguage
        Get
            Return mLanguage
        End Get
        Set(ByVal value As InvoiceLanguage)
            If ChangeProperty(mLanguage, value) Then OnPropertyChange("Language")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Priser ink. mva på faktura")> _
    Public Property InvoiceWithVat() As Boolean
        Get
            Return mInvoiceWithVat
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mInvoiceWithVat, value) Then OnPropertyChange("InvoiceWithVat")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Land")> _
    Public ReadOnly Property MailingCountry() As Country
        Get
            If mMailingCountry Is Nothing Then
                mMailingCountry = New Country(mMailingCountryId)
                AddHandler mMailingCountry.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mMailingCountry
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Telefon2")> _
    Public Property Phone() As String
        Get
            Return mPhone
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mPhone, value) Then OnPropertyChange("Phone")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Org.nr.")> _
    Public Property CompanyNo() As String
        Get
            Return mCompanyNo
        End Get
        Set(ByVal value As String)
            ' Revalidates because EHF requires at least nine digits in the company number.
            If ChangeProperty(mCompanyNo, value) Then
                ValidateMe()
                OnPropertyChange("CompanyNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Org.nr. (kun tall)")> _
    Public ReadOnly Property CompanyNoOnlyDigits As String
        Get
            ' Uses the same UBL.GetOnlyDigits value that ValidateMe measures for the EHF rule and
            ' that CheckDuplicateField compares.
            Return UBL.GetOnlyDigits(mCompanyNo)
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "E-Referanse")> _
    Public Property ElectronicInvoiceRef() As String
        Get
            Return mElectronicInvoiceRef
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mElectronicInvoiceRef, value) Then OnPropertyChange("ElectronicInvoiceRef")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 50, "Samlefaktura uten linjer")> _
    Public Property GroupInvoiceWithoutLines() As Boolean
        Get
            Return mGroupInvoiceWithoutLines
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mGroupInvoiceWithoutLines, value) Then OnPropertyChange("GroupInvoiceWithoutLines")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Unnta fra statistikk")> _
    Public Property ExcludeTurnover() As Boolean
        Get
            Return mExcludeTurnover
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mExcludeTurnover, value) Then OnPropertyChange("ExcludeTurnover")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 80, "Intern avdeling")> _
    Public ReadOnly Property InternalDepartment() As Department
        Get
            If mInternalDepartment Is Nothing Then
                mInternalDepartment = New Department(mInternalDepartmentID)
                AddHandler mInternalDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mInternalDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Intern konto")> _
    Public Property InternalAccount() As Int32
        Get
            Return mInternalAccount
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mInternalAccount, value) Then
                ValidateMe()
                OnPropertyChange("InternalAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Post.konto")> _
    Public Property PostingAccount() As Int32
        Get
            Return mPostingAccount
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mPostingAccount, value) Then OnPropertyChange("PostingAccount")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Post.alt.konto")> _
    Public Property PostingAccount2() As Int32
        Get
            Return mPostingAccount2
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mPostingAccount2, value) Then OnPropertyChange("PostingAccount2")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Post.fri.konto")> _
    Public Property PostingFreeAccount() As Int32
        Get
            Return mPostingFreeAccount
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mPostingFreeAccount, value) Then OnPropertyChange("PostingFreeAccount")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Post.extra.konto")> _
    Public Property PostingExtraAccount() As Int32
        Get
            Return mPostingExtraAccount
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mPostingExtraAccount, value) Then OnPropertyChange("PostingExtraAccount")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Valuta")> _
    Public ReadOnly Property Currency() As Currency
        Get
            If mCurrency Is Nothing Then
                mCurrency = New Currency(mCurrencyID)
                AddHandler mCurrency.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCurrency
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 60, "Avdeling")> _
    Public ReadOnly Property Department() As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = New Department(mDepartmentID)
                AddHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 50, "Prosjekt")> _
    Public ReadOnly Property Project() As Project
        Get
            If mProject Is Nothing Then
                mProject = New Project(mProjectID)
                AddHandler mProject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mProject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 60, "Objekt")> _
    Public ReadOnly Property AcObject() As AcObject
        Get
            If mAcObject Is Nothing Then
                mAcObject = New AcObject(mAcObjectID)
                AddHandler mAcObject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mAcObject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 60, "Ordremal")> _
    Public ReadOnly Property OrderTemplate() As OrderTemplate
        Get
            If mOrderTemplate Is Nothing Then
                mOrderTemplate = New OrderTemplate(mOrderTemplateID)
                AddHandler mOrderTemplate.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mOrderTemplate
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 60, "Samtykke SMS")> _
    Public Property SmsMarketingConsent() As Boolean
        Get
            Return mSmsMarketingConsent
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mSmsMarketingConsent, value) Then OnPropertyChange("SmsMarketingConsent")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 60, "Samtykke e-post")> _
    Public Property EmailMarketingConsent() As Boolean
        Get
            Return mEmailMarketingConsent
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mEmailMarketingConsent, value) Then OnPropertyChange("EmailMarketingConsent")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "E-post2")> _
    Public Property Email2() As String
        Get
            Return mEmail2
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mEmail2, Tools.RemoveUsStxCharacters(value)) Then OnPropertyChange("Email2")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadSingleObject, "", 100, "Faktureres kunde")> _
    Public ReadOnly Property InvoiceCustomer() As Customer
        Get
            If mInvoiceCustomer Is Nothing Then
                ' Unlike the other links, this builds another Customer, whose ID constructor
                ' queries the database at once for a non-zero ID. Creating it only on first read
                ' keeps loading a customer from also loading its invoice customer.
                mInvoiceCustomer = New Customer(mInvoiceCustomerID)
                AddHandler mInvoiceCustomer.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mInvoiceCustomer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Vis notater i ordrereg")> _
    Public Property ShowNotes() As Boolean
        Get
            Return mShowNotes
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mShowNotes, value) Then OnPropertyChange("ShowNotes")
        End Set
    End Property

    Public Property Status() As ActivePassivEnum Implements IActivePassive.Status
        Get
            Return mStatus
        End Get
        Set(ByVal value As ActivePassivEnum)
            If ChangeProperty(mStatus, value) Then OnPropertyChange("Status")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Bilde")> _
    Public Property Image() As Image
        Get
            ' Loads the picture at most once per record. A saved customer with no picture in
            ' memory queries on the first read, and mImageFetched stops further queries even when
            ' the stored value was null. An unsaved customer (ID zero) never queries.
            If mImage Is Nothing AndAlso Not mImageFetched AndAlso ID > 0 Then GetImage()
            Return mImage
        End Get
        Set(ByVal value As Image)
            ' No equality check. Any assignment, even of the same image or of Nothing, marks the
            ' object changed and makes SaveMe rewrite the picture. Nothing clears it in the
            ' database.
            mImage = value
            mImageChanged = True
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.IsChanged)
            OnPropertyChange("Image")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Kjønn")> _
    Public Property Gender() As Gender
        Get
            Return mGender
        End Get
        Set(ByVal value As Gender)
            If ChangeProperty(mGender, value) Then OnPropertyChange("Gender")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Fødselsdag")> _
    Public Property Birthdate() As DateTime?
        Get
            Return mBirthdate
        End Get
        Set(ByVal value As DateTime?)
            If ChangeProperty(mBirthdate, value) Then OnPropertyChange("Birthdate")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 50, "Factoring")> _
    Public Property Factoring() As Boolean
        Get
            Return mFactoring
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mFactoring, value) Then OnPropertyChange("Factoring")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 50, "Sett ordrens lev.adr til besøksadr.")> _
    Public Property VisitingAdrAsOrderDeliveryAdr() As Boolean
        Get
            Return mVisitingAdrAsOrderDeliveryAdr
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mVisitingAdrAsOrderDeliveryAdr, value) Then OnPropertyChange("VisitingAdrAsOrderDeliveryAdr")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Faktura e-post")> _
    Public Property InvoiceEmail() As String
        Get
            Return mInvoiceEmail
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInvoiceEmail, Tools.RemoveUsStxCharacters(value)) Then OnPropertyChange("InvoiceEmail")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Beskjed ved neste faktura")> _
    Public Property InvoiceMessage() As String
        Get
            Return mInvoiceMessage
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInvoiceMessage, value) Then OnPropertyChange("InvoiceMessage")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "EHF-faktura")> _
    Public Property EHFInvoice() As Boolean
        Get
            Return mEHFInvoice
        End Get
        Set(ByVal value As Boolean)
            ' Revalidates because turning EHF on or off adds or removes both EHF rules.
            If ChangeProperty(mEHFInvoice, value) Then
                ValidateMe()
                OnPropertyChange("EHFInvoice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only here. SetWebshopCustomerId is the only way to change it, so bindings cannot edit
    ''' it.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Webshop kundeId")> _
    Public ReadOnly Property WebshopCustomerId() As Int32
        Get
            Return mWebShopCustomerId
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Ingen purring")> _
    Public Property ExcludeReminders() As Boolean
        Get
            Return mExcludeReminders
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mExcludeReminders, value) Then OnPropertyChange("ExcludeReminders")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Kredittgrense")> _
    Public Property CreditLimit() As Int32
        Get
            Return mCreditLimit
        End Get
        Set(ByVal value As Int32)
            ' The limit is checked against open orders only when it changes to a positive value;
            ' zero or a negative value is stored without a query. Example: with an open balance of
            ' 12,500, setting 10,000 throws a WarningException quoting 12,500, while setting
            ' 15,000 or 0 is stored.
            If value <> mCreditLimit AndAlso value > 0 Then
                ' The second argument 0 excludes no order, so the whole balance for this
                ' customer's ID is summed. For an unsaved customer, the query runs with ID zero.
                Dim BalanceOfOrder As Decimal = GetBalanceOfOrders(ID, 0)
                If BalanceOfOrder > value Then
                    Throw New WarningException("Kan ikke sette kredittgrensen mindre enn åpne ordre pr dags dato (" & BalanceOfOrder & ")")
                End If
            End If
            If ChangeProperty(mCreditLimit, value) Then OnPropertyChange("CreditLimit")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Antall brev")> _
    Public Property NoOfReminders() As Int32
        Get
            Return mNoOfReminders
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mNoOfReminders, value) Then OnPropertyChange("NoOfReminders")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "E-postsporing")> _
    Public Property EmailTracking() As Boolean
        Get
            Return mEmailTracking
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mEmailTracking, value) Then OnPropertyChange("EmailTracking")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 80, "Purre e-postsporing")> _
    Public Property ReminderEmailTracking() As Boolean
        Get
            Return mReminderEmailTracking
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mReminderEmailTracking, value) Then OnPropertyChange("ReminderEmailTracking")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Gln")> _
    Public Property Gln() As String
        Get
            Return mGln
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mGln, value) Then OnPropertyChange("Gln")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.ReadWrite, "", 100, "Purre e-post")> _
    Public Property ReminderEmail() As String
        Get
            Return mReminderEmail
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mReminderEmail, Tools.RemoveUsStxCharacters(value)) Then OnPropertyChange("ReminderEmail")
        End Set
    End Property

    ''' <summary>
    ''' Uses ChangeProperty so the change is tracked, and bound controls see it through the
    ''' read-only WebshopCustomerId property.
    ''' </summary>
    Public Sub SetWebshopCustomerId(ByVal value As Int32)
        If ChangeProperty(mWebShopCustomerId, value) Then OnPropertyChange("WebshopCustomerId")
    End Sub
#End Region

#Region " Public metoder"
    ''' <summary>
    ''' Returns False for an unsaved customer without querying. Otherwise an EXISTS query on its own
    ''' connection, not SqlCon, reports whether the customer has an order of type 2 whose InvoiceNo
    ''' is null or zero.
    ''' </summary>
    Public Function HasCreditOrders() As Boolean
        If mId = 0 Then Return False
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using cm As New SqlClient.SqlCommand("select case when exists (select * from orders where CustomerID=" & mID & " and ordertype=2 and (InvoiceNo is null or InvoiceNo=0)) then 1 else 0 end", cn)
                cn.Open()
                Return CBool(cm.ExecuteScalar)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads the Picture column for this ID on the shared SqlCon, opening it when closed and
    ''' closing it at the end. Image.FromStream keeps reading from the MemoryStream it was given, so
    ''' the stream stays open for the life of the image.
    ''' </summary>
    Protected Sub GetImage()
        Dim cm As SqlClient.SqlCommand = SqlCon.CreateCommand
        cm.Parameters.AddWithValue("CustomerID", mID)
        cm.CommandText = "Select Picture from customers where CustomerID=@CustomerID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        ' A null Picture column comes back as DBNull. In that case mImage keeps its value, but the
        ' load is still marked as done.
        Dim o As Object = cm.ExecuteScalar
        If Not IsDBNull(o) Then
            Dim myArray() As Byte
            myArray = CType(o, Byte())
            mImage = Drawing.Image.FromStream(New MemoryStream(myArray), True)
        End If
        SqlCon.Close()
        mImageFetched = True
        mImageChanged = False
    End Sub

    ''' <summary>
    ''' Writes only the Picture column. Nothing writes DBNull and clears the stored picture;
    ''' otherwise the image is passed through Pellanor.Tools.ResizeImageAndReturnByteArray with 1000
    ''' by 1000 before being stored. It filters on mID, which is why SaveMe calls it after the
    ''' insert or update has set the ID.
    ''' </summary>
    Protected Sub SaveImage()
        Dim cm As SqlClient.SqlCommand = SqlCon.CreateCommand
        cm.Parameters.AddWithValue("CustomerID", mID)
        cm.Parameters.Add("Picture", SqlDbType.Image)
        If mImage Is Nothing Then
            cm.Parameters("Picture").Value = DBNull.Value
        Else
            cm.Parameters("Picture").Value = Pellanor.Tools.ResizeImageAndReturnByteArray(mImage, 1000, 1000, True, False)
        End If

        cm.CommandText = "update customers set picture=@picture where CustomerID=@CustomerID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        cm.ExecuteNonQuery()
        SqlCon.Close()
        mImageFetched = True
        mImageChanged = False
    End Sub

    ''' <summary>
    ''' Deletes the row on the shared connection, which the Finally closes whether or not the delete
    ''' succeeded.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim cm As SqlClient.SqlCommand = SqlCon.CreateCommand
        cm.Parameters.AddWithValue("CustomerID", mID)
        cm.CommandText = "delete from Customers where CustomerID=@CustomerID"
        Try
            cm.ExecuteNonQuery()
        Catch ex As SqlException
            ' 547 is the SQL Server error number for a statement that conflicts with a constraint
            ' such as a foreign key. It is turned into a WarningException naming the customer
            ' number and the table parsed from the error text. Any other SQL error is rethrown
            ' unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mCustomerNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

        Try
            ' The delete has already gone through, so an exception from a subscriber is discarded
            ' rather than reported as a failed delete.
            RaiseEvent SharedDelete(Me, New DeletedEventArgs())
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A filter that mentions status anywhere, in any letter case, is passed through as given. Any
    ''' other filter is wrapped in parentheses and prefixed with the active-status test, so an OR
    ''' inside it cannot escape. Example: "Name like 'A%'" becomes "(status is null or status=0) and
    ''' (Name like 'A%')", while "Status=1" is left alone and returns passive customers.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As SqlDataReader, ByVal Filter As String) As Boolean
        'Only select status=0
        If Filter <> "" Then
            'If filter does not contain status then filter inactives (soft deletes)
            If Not Filter.ToLower.Contains("status") Then Filter = "(status is null or status=0) and (" & Filter & ")"
        Else
            Filter = "status is null or status=0"
        End If
        Return MyBase.Fill(SqlReader, Filter)
    End Function

    ''' <summary>
    ''' Runs BaseSQL with the same status wrapping as Fill, on a connection of its own with a
    ''' 120-second timeout, and builds one Customer per row through the reader constructor. It then
    ''' creates the payment term and both group objects for every item up front when a cache for
    ''' that type already exists. It also does so when the list exceeds the threshold from
    ''' DbStatistics.GetThreshold, called with 5000. Below that threshold the links are left for
    ''' their getters.
    ''' </summary>
    Public Shared Function GetList(ByVal Filter As String) As List(Of Customer)
        'Only select status=0
        If Not String.IsNullOrEmpty(Filter) Then
            'If filter does not contain status then filter inactives (soft deletes)
            If Not Filter.ToLower.Contains("status") Then Filter = "(status=0 or status is null) and (" & Filter & ")"
        Else
            Filter = "status=0 or status is null"
        End If
        Dim list As New List(Of Customer)
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using cm As New SqlClient.SqlCommand(BaseSQL, cn)
                cm.CommandTimeout = 120
                ' Filter can no longer be empty here, since the status test is always present.
                If Not String.IsNullOrEmpty(Filter) Then cm.CommandText &= " where " & Filter
                cn.Open()

                Using cr As SqlClient.SqlDataReader = cm.ExecuteReader
                    While cr.Read
                        list.Add(New Customer(cr))
                    End While
                End Using
            End Using
        End Using

        'Populate embedded lists
        If Cache(Of PaymentTerm).IsDefined Then
            ' Each link is built from what Cache(Of PaymentTerm).GetID returns for the stored ID.
            ' LinkedIdChanged is attached just as the property getter would attach it.
            For Each item As DRANEVEX.Customer In list
                item.mPaymentTerm = New PaymentTerm(Cache(Of PaymentTerm).GetID(item.mPaymentTermID))
                AddHandler item.mPaymentTerm.IdChanged, AddressOf item.LinkedIdChanged
            Next
        ElseIf list.Count > DbStatistics.GetThreshold(GetType(Customer), 5000) Then
            Try
                Cache(Of PaymentTerm).FillCache(New PELLANOR.SmartList(Of PaymentTerm)(True))
                For Each item As DRANEVEX.Customer In list
                    item.mPaymentTerm = New PaymentTerm(Cache(Of PaymentTerm).GetID(item.mPaymentTermID))
                    AddHandler item.mPaymentTerm.IdChanged, AddressOf item.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of PaymentTerm).ClearCache()
            End Try
        End If
        ' The same pattern for CustomerGroup, built from the group cache.
        If Cache(Of CustomerGroup).IsDefined Then
            For Each item As DRANEVEX.Customer In list
                item.mCustomerGroup = New CustomerGroup(Cache(Of CustomerGroup).GetID(item.mCustomerGroupID))
                AddHandler item.mCustomerGroup.IdChanged, AddressOf item.LinkedIdChanged
            Next
        ElseIf list.Count > DbStatistics.GetThreshold(GetType(Customer), 5000) Then
            Try
                Cache(Of CustomerGroup).FillCache(New PELLANOR.SmartList(Of CustomerGroup)(True))
                For Each item As DRANEVEX.Customer In list
                    item.mCustomerGroup = New CustomerGroup(Cache(Of CustomerGroup).GetID(item.mCustomerGroupID))
                    AddHandler item.mCustomerGroup.IdChanged, AddressOf item.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of CustomerGroup).ClearCache()
            End Try
        End If

        ' The same pattern for CustomerGroup2. Shipping method, country, currency and the other
        ' links are left to their getters.
        If Cache(Of CustomerGroup2).IsDefined Then
            For Each item As DRANEVEX.Customer In list
                item.mCustomerGroup2 = New CustomerGroup2(Cache(Of CustomerGroup2).GetID(item.mCustomerGroup2ID))
                AddHandler item.mCustomerGroup2.IdChanged, AddressOf item.LinkedIdChanged
            Next
        ElseIf list.Count > DbStatistics.GetThreshold(GetType(Customer), 5000) Then
            Try
                Cache(Of CustomerGroup2).FillCache(New PELLANOR.SmartList(Of CustomerGroup2)(True))
                For Each item As DRANEVEX.Customer In list
                    item.mCustomerGroup2 = New CustomerGroup2(Cache(Of CustomerGroup2).GetID(item.mCustomerGroup2ID))
                    AddHandler item.mCustomerGroup2.IdChanged, AddressOf item.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of CustomerGroup2).ClearCache()
            End Try
        End If

        Return list
    End Function

    ''' <summary>
    ''' Each ordinal matches a column's position in BaseSQL, starting with CustomerID at 0, which is
    ''' cast without a null default, so the query must return the key. IsNull swaps a database null
    ''' for the default in its second argument. These are the same defaults InitMe and ClearMe use,
    ''' so nullable columns never reach the fields as DBNull.
    ''' </summary>
    Protected Sub FillFromReader(ByVal SqlReader As SqlDataReader)
        'Fylles med data fra databasen
        mID = CInt(SqlReader.Item(0))
        mCustomerNo = CInt(IsNull(SqlReader.Item(1), 0))
        mName = CStr(IsNull(SqlReader.Item(2), String.Empty))
        mMailingAddress = CStr(IsNull(SqlReader.Item(3), String.Empty))
        mMailingZip = CStr(IsNull(SqlReader.Item(4), String.Empty))
        mMailingCity = CStr(IsNull(SqlReader.Item(5), String.Empty))
        mVisitingAddress = CStr(IsNull(SqlReader.Item(6), String.Empty))
        mVisitingZip = CStr(IsNull(SqlReader.Item(7), String.Empty))
        mVisitingCity = CStr(IsNull(SqlReader.Item(8), String.Empty))
        mVatTax = CBool(IsNull(SqlReader.Item(9), True))
        mPaymentTermID = CInt(IsNull(SqlReader.Item(10), 0))
        mTelephone = CStr(IsNull(SqlReader.Item(11), String.Empty))
        mTelefax = CStr(IsNull(SqlReader.Item(12), String.Empty))
        mEmail = CStr(IsNull(SqlReader.Item(13), String.Empty))
        mContact = CStr(IsNull(SqlReader.Item(14), String.Empty))
        mNotes = CStr(IsNull(SqlReader.Item(15), String.Empty))
        mCustomerGroupID = CInt(IsNull(SqlReader.Item(16), 0))
        mContactOnInvoice = CBool(IsNull(SqlReader.Item(17), False))
        ' The row version is kept as the raw value so SaveMe can send it back in the UPDATE's
        ' WHERE clause.
        mRowVersion = SqlReader.Item(18)
        mGroupInvoice = CBool(IsNull(SqlReader.Item(19), False))
        mInvoiceFee = CBool(IsNull(SqlReader.Item(20), False))
        mInvoiceLayout = CType(IsNull(SqlReader.Item(21), InvoiceLayout.NoGiro), InvoiceLayout)
        mMailingCountryId = CInt(IsNull(SqlReader.Item(22), 0))
        mPhone = CStr(IsNull(SqlReader.Item(23), String.Empty))
        mCompanyNo = CStr(IsNull(SqlReader.Item(24), String.Empty))
        mMailingAddress2 = CStr(IsNull(SqlReader.Item(25), String.Empty))
        mElectronicInvoiceRef = CStr(IsNull(SqlReader.Item(26), String.Empty))
        mGroupInvoiceWithoutLines = CBool(IsNull(SqlReader.Item(27), False))
        mExcludeTurnover = CBool(IsNull(SqlReader.Item(28), False))
        ' AccountDepartmentID and Account are the database names for the internal department and
        ' internal account.
        mInternalDepartmentID = CInt(IsNull(SqlReader.Item(29), 0))
        mInternalAccount = CInt(IsNull(SqlReader.Item(30), 0))
        mCurrencyID = CInt(IsNull(SqlReader.Item(31), 0))
        mDepartmentID = CInt(IsNull(SqlReader.Item(32), 0))
        mProjectID = CInt(IsNull(SqlReader.Item(33), 0))
        mAcObjectID = CInt(IsNull(SqlReader.Item(34), 0))
        mSmsMarketingConsent = CBool(IsNull(SqlReader.Item(35), False))
        mEmailMarketingConsent = CBool(IsNull(SqlReader.Item(36), False))
        mEmail2 = CStr(IsNull(SqlReader.Item(37), String.Empty))
        mInvoiceCustomerID = CInt(IsNull(SqlReader.Item(38), 0))
        mShowNotes = CBool(IsNull(SqlReader.Item(39), False))
        ' A null status reads as Active, so rows with no status behave like the active rows Fill
        ' and GetList select.
        mStatus = CType(IsNull(SqlReader.Item(40), ActivePassivEnum.Active), ActivePassivEnum)
        mOrderTemplateID = CInt(IsNull(SqlReader.Item(41), 0))
        mGender = CType(IsNull(SqlReader.Item(42), Gender.NotSpecified), Gender)
        ' A null birthdate becomes an empty DateTime? rather than a default date.
        mBirthdate = CType(IsNull(SqlReader.Item(43), Nothing), DateTime?)
        mFactoring = CBool(IsNull(SqlReader.Item(44), False))
        mVisitingAdrAsOrderDeliveryAdr = CBool(IsNull(SqlReader.Item(45), False))
        mEmployeeId = CInt(IsNull(SqlReader.Item(46), 0))
        mInvoiceEmail = CStr(IsNull(SqlReader.Item(47), String.Empty))
        mInvoiceMessage = CStr(IsNull(SqlReader.Item(48), String.Empty))
        mLanguage = CType(IsNull(SqlReader.Item(49), InvoiceLanguage.RegionalInfo), InvoiceLanguage)
        mEHFInvoice = CBool(IsNull(SqlReader.Item(50), False))
        mWebShopCustomerId = CInt(IsNull(SqlReader.Item(51), 0))
        mExcludeReminders = CBool(IsNull(SqlReader.Item(52), False))
        mNoOfReminders = CInt(IsNull(SqlReader.Item(53), 0))
        mCreditLimit = CInt(IsNull(SqlReader.Item(54), 0))
        mEmailTracking = CBool(IsNull(SqlReader.Item(55), False))
        mPostingAccount = CInt(IsNull(SqlReader.Item(56), 0))
        mPostingAccount2 = CInt(IsNull(SqlReader.Item(57), 0))
        mPostingFreeAccount = CInt(IsNull(SqlReader.Item(58), 0))
        mPostingExtraAccount = CInt(IsNull(SqlReader.Item(59), 0))
        mGln = CStr(IsNull(SqlReader.Item(60), String.Empty))
        mInfo = CStr(IsNull(SqlReader.Item(61), String.Empty))
        mCustomerGroup2ID = CInt(IsNull(SqlReader.Item(62), 0))
        mShippingMethodId = CInt(IsNull(SqlReader.Item(63), 0))
        mReminderEmail = CStr(IsNull(SqlReader.Item(64), String.Empty))
        mReminderEmailTracking = CBool(IsNull(SqlReader.Item(65), False))
        ' Read with GetBoolean and no null default, so the InvoiceWithVat column must hold a value
        ' in every row.
        mInvoiceWithVat = SqlReader.GetBoolean(66)
    End Sub

    ''' <summary>
    ''' With no reader supplied, it runs BaseSQL plus the filter on SqlCon with
    ''' CommandBehavior.CloseConnection, so closing the reader also closes the connection. Only the
    ''' first row is used. When no row is found, the reader is closed and False returned, with this
    ''' object's values left as they were.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        'Kalles med SqlReader satt til nothing hvis den ikke allerede eksisterer
        If SqlReader Is Nothing Then
            Dim cm As SqlClient.SqlCommand = SqlCon.CreateCommand
            cm.CommandText = BaseSQL
            If Filter <> "" Then cm.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            cm.CommandTimeout = 60
            SqlReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            'Lagrer eksisterende ID for å sammenligne etterpå
            Dim oldID As Int32 = mID

            FillFromReader(SqlReader)

            'Lukkes hvis requested
            If CloseReader Then SqlReader.Close()

            ' Property notifications are held back while the linked objects are re-pointed and the
            ' state is reset. They are released afterwards with a single refresh for all
            ' properties.
            SetRaisePropertyChanged(False)
            ' Existing linked objects are kept and given the new IDs rather than replaced, so
            ' bindings and handlers on them survive. Any IdChanged these assignments raise reaches
            ' LinkedIdChanged and marks the customer changed. That is why SetIsChanged(False) and
            ' IsClean come after this block.
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeId
            If MailingCountry IsNot Nothing Then mMailingCountry.ID = mMailingCountryId
            If mPaymentTerm IsNot Nothing Then mPaymentTerm.ID = mPaymentTermID
            If mCustomerGroup IsNot Nothing Then mCustomerGroup.ID = mCustomerGroupID
            If mCustomerGroup2 IsNot Nothing Then mCustomerGroup2.ID = mCustomerGroup2ID
            If mShippingMethod IsNot Nothing Then mShippingMethod.ID = mShippingMethodId
            If mInternalDepartment IsNot Nothing Then mInternalDepartment.ID = mInternalDepartmentID
            If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentID
            If mProject IsNot Nothing Then mProject.ID = mProjectID
            If mAcObject IsNot Nothing Then mAcObject.ID = mAcObjectID
            If mCurrency IsNot Nothing Then mCurrency.ID = mCurrencyID
            If mInvoiceCustomer IsNot Nothing Then mInvoiceCustomer.ID = mInvoiceCustomerID
            If mOrderTemplate IsNot Nothing Then mOrderTemplate.ID = mOrderTemplateID

            ' Dropping the picture and both flags makes the next Image read load the picture of
            ' the record just fetched.
            If mImage IsNot Nothing Then mImage = Nothing
            mImageChanged = False
            mImageFetched = False
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.IsClean)
            ValidateMe()

            'Hvis dette objektet hadde en ID kalles objektendret
            If oldID <> mID Then OnIdChanged()

            'Kalles for å meddele eventuelle binding om endring
            SetRaisePropertyChanged(True)
            ' OnIdChanged has already fired just before, but only when a different record was
            ' loaded, not on a reload of the same one. The empty property name then tells bindings
            ' to reread every property.
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Saves only a valid customer; an invalid one throws a WarningException carrying mError. The
    ''' main row is written on the shared SqlCon, then the picture if it changed. Then the pending
    ''' renumbering is cleared and SharedSaved is raised.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        'Kun hvis objektet er gyldig
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cm As SqlClient.SqlCommand = SqlCon.CreateCommand

            'If the customer has been read by customerno and a new one is written, must first make sure that customerno is not used correctly
            If mNewCustomerNo <> 0 AndAlso mNewCustomerNo <> mCustomerNo Then
                ' A staged number equal to the current one is ignored. Otherwise a temporary
                ' Customer looks the number up. If any row already has it, the save stops; if not,
                ' the number is adopted before the parameters are built, so the UPDATE writes it.
                Dim cc As New Customer()
                If cc.Fetch("CustomerNo=" & mNewCustomerNo) Then
                    Throw New WarningException("Kunne ikke endre nr på " & mCustomerNo & " til " & mNewCustomerNo & vbCrLf & vbCrLf &
                                                "Nummeret eksisterer allerede")
                End If
                mCustomerNo = mNewCustomerNo
            End If

            'Parametre
            cm.Parameters.AddWithValue("CustomerNo", mCustomerNo)
            ' Size caps what is sent for each string parameter, so a 60-character name is stored
            ' as its first 50 characters. Email, Email2 and InvoiceEmail allow 200, and parameters
            ' without a Size are sent whole.
            cm.Parameters.AddWithValue("Name", mName).Size = 50
            cm.Parameters.AddWithValue("MailingAddress", mMailingAddress).Size = 50
            cm.Parameters.AddWithValue("MailingZip", mMailingZip).Size = 50
            cm.Parameters.AddWithValue("MailingCity", mMailingCity).Size = 50
            cm.Parameters.AddWithValue("VisitingAddress", mVisitingAddress).Size = 50
            cm.Parameters.AddWithValue("VisitingZip", mVisitingZip).Size = 50
            cm.Parameters.AddWithValue("VisitingCity", mVisitingCity).Size = 50
            cm.Parameters.AddWithValue("VatTax", mVatTax)
            ' Every foreign key goes through IsNullIDDB with both the linked object, which may
            ' still be Nothing, and the stored ID.
            cm.Parameters.AddWithValue("PaymentTermID", IsNullIDDB(mPaymentTerm, mPaymentTermID))
            cm.Parameters.AddWithValue("Telephone", mTelephone).Size = 50
            cm.Parameters.AddWithValue("Telefax", mTelefax).Size = 50
            cm.Parameters.AddWithValue("Email", mEmail).Size = 200
            cm.Parameters.AddWithValue("Contact", mContact).Size = 50
            cm.Parameters.AddWithValue("Notes", mNotes)
            cm.Parameters.AddWithValue("Info", mInfo)
            cm.Parameters.AddWithValue("CustomerGroupID", IsNullIDDB(mCustomerGroup, mCustomerGroupID))
            cm.Parameters.AddWithValue("CustomerGroup2ID", IsNullIDDB(mCustomerGroup2, mCustomerGroup2ID))
            cm.Parameters.AddWithValue("ShippingMethodId", IsNullIDDB(mShippingMethod, mShippingMethodId))
            cm.Parameters.AddWithValue("ContactOnInvoice", mContactOnInvoice)
            cm.Parameters.AddWithValue("GroupInvoice", mGroupInvoice)
            cm.Parameters.AddWithValue("InvoiceFee", mInvoiceFee)
            cm.Parameters.AddWithValue("InvoiceLayout", mInvoiceLayout)
            cm.Parameters.AddWithValue("MailingCountryId", IsNullIDDB(mMailingCountry, mMailingCountryId))
            cm.Parameters.AddWithValue("Phone", mPhone).Size = 50
            cm.Parameters.AddWithValue("CompanyNo", mCompanyNo).Size = 50
            cm.Parameters.AddWithValue("MailingAddress2", mMailingAddress2).Size = 50
            cm.Parameters.AddWithValue("ElectronicInvoiceRef", mElectronicInvoiceRef).Size = 50
            cm.Parameters.AddWithValue("GroupInvoiceWithoutLines", mGroupInvoiceWithoutLines)
            cm.Parameters.AddWithValue("ExcludeTurnover", mExcludeTurnover)
            cm.Parameters.AddWithValue("AccountDepartmentID", IsNullIDDB(mInternalDepartment, mInternalDepartmentID))
            cm.Parameters.AddWithValue("Account", mInternalAccount)
            cm.Parameters.AddWithValue("CurrencyID", IsNullIDDB(mCurrency, mCurrencyID))
            cm.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
            cm.Parameters.AddWithValue("ProjectID", IsNullIDDB(mProject, mProjectID))
            cm.Parameters.AddWithValue("AcObjectID", IsNullIDDB(mAcObject, mAcObjectID))
            cm.Parameters.AddWithValue("SmsMarketingConsent", mSmsMarketingConsent)
            cm.Parameters.AddWithValue("EmailMarketingConsent", mEmailMarketingConsent)
            cm.Parameters.AddWithValue("Email2", mEmail2).Size = 200
            cm.Parameters.AddWithValue("InvoiceCustomerID", IsNullIDDB(mInvoiceCustomer, mInvoiceCustomerID))
            cm.Parameters.AddWithValue("ShowNotes", ShowNotes)
            cm.Parameters.AddWithValue("Status", mStatus)
            cm.Parameters.AddWithValue("OrderTemplateID", IsNullIDDB(mOrderTemplate, mOrderTemplateID))
            cm.Parameters.AddWithValue("Gender", mGender)
            cm.Parameters.AddWithValue("Birthdate", NothingToDBNull(mBirthdate))
            cm.Parameters.AddWithValue("Factoring", mFactoring)
            cm.Parameters.AddWithValue("VisitingAdrAsOrderDeliveryAdr", mVisitingAdrAsOrderDeliveryAdr)
            cm.Parameters.AddWithValue("EmployeeId", IsNullIDDB(mEmployee, mEmployeeId))
            cm.Parameters.AddWithValue("InvoiceEmail", mInvoiceEmail).Size = 200
            cm.Parameters.AddWithValue("InvoiceMessage", mInvoiceMessage)
            cm.Parameters.AddWithValue("Language", mLanguage)
            cm.Parameters.AddWithValue("EHFInvoice", mEHFInvoice)
            cm.Parameters.AddWithValue("WebShopCustomerId", mWebShopCustomerId)
            cm.Parameters.AddWithValue("ExcludeReminders", mExcludeReminders)
            cm.Parameters.AddWithValue("NoOfReminders", mNoOfReminders)
            cm.Parameters.AddWithValue("CreditLimit", mCreditLimit)
            cm.Parameters.AddWithValue("EmailTracking", mEmailTracking)
            cm.Parameters.AddWithValue("PostingAccount", mPostingAccount)
            cm.Parameters.AddWithValue("PostingAccount2", mPostingAccount2)
            cm.Parameters.AddWithValue("PostingFreeAccount", mPostingFreeAccount)
            cm.Parameters.AddWithValue("PostingExtraAccount", mPostingExtraAccount)
            cm.Parameters.AddWithValue("Gln", mGln)
            cm.Parameters.AddWithValue("ReminderEmail", mReminderEmail)
            cm.Parameters.AddWithValue("ReminderEmailTracking", mReminderEmailTracking)
            cm.Parameters.AddWithValue("InvoiceWithVat", mInvoiceWithVat)

            ' A zero mID means the row does not exist yet, so one of two INSERTs runs. Both return
            ' the new CustomerID, RowVersion and CustomerNo through the OUTPUT clause.
            If mId = 0 Then
                'Hlver ikke vise at det tilhører med en ID allerede
                If mAutoNewNo Then
                    ' The number is computed inside the INSERT: the highest CustomerNo between
                    ' Start and Stop plus one, or Start when no customer falls in the range.
                    ' Example: with a range of 10000 to 19999 and a maximum of 10457, it inserts
                    ' 10458; an empty range inserts 10000. With a maximum of 19999, the HAVING
                    ' test fails (20000 > 19999), no row is inserted and the read below finds
                    ' nothing.
                    cm.CommandText = "Insert into Customers (Customerno, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, VatTax, PaymentTermID, Telephone, Telefax, " &
                    "Email, Contact, Notes, CustomerGroupID, ContactOnInvoice, GroupInvoice, InvoiceFee, InvoiceLayout, MailingCountryId, Phone, CompanyNo, MailingAddress2, ElectronicInvoiceRef, " &
                    "GroupInvoiceWithoutLines, ExcludeTurnover, AccountDepartmentID, Account, CurrencyID, DepartmentID, ProjectID, AcObjectID, SmsMarketingConsent, EmailMarketingConsent, Email2, InvoiceCustomerID, ShowNotes, Status, OrderTemplateID, " &
                    "Gender, Birthdate, Factoring, VisitingAdrAsOrderDeliveryAdr, EmployeeId, InvoiceEmail, InvoiceMessage, Language, EHFInvoice, " &
                    "WebShopCustomerId, ExcludeReminders, NoOfReminders, CreditLimit, EmailTracking, PostingAccount, PostingAccount2, PostingFreeAccount, PostingExtraAccount, Gln, Info, CustomerGroup2ID, ShippingMethodId, ReminderEmail, ReminderEmailTracking, InvoiceWithVat) " &
                    "output inserted.CustomerID, inserted.RowVersion, inserted.CustomerNo " &
                    "select isnull(max(customerno)+1,@start), @Name, @MailingAddress, @MailingZip, @MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @VatTax, @PaymentTermID, " &
                    "@Telephone, @Telefax, @Email, @Contact, @Notes, @CustomerGroupID, @ContactOnInvoice, @GroupInvoice, @InvoiceFee, @InvoiceLayout, @MailingCountryId, @Phone, @CompanyNo, " &
                    "@MailingAddress2, @ElectronicInvoiceRef, @GroupInvoiceWithoutLines, @ExcludeTurnover, @AccountDepartmentID, @Account, @CurrencyID, @DepartmentID, @ProjectID, @AcObjectID, @SmsMarketingConsent, @EmailMarketingConsent, @Email2, @InvoiceCustomerID, @ShowNotes, @Status, @OrderTemplateID, " &
                    "@Gender, @Birthdate, @Factoring, @VisitingAdrAsOrderDeliveryAdr, @EmployeeId, @InvoiceEmail, @InvoiceMessage, @Language, @EHFInvoice, " &
                    "@WebShopCustomerId, @ExcludeReminders, @NoOfReminders, @CreditLimit, @EmailTracking, @PostingAccount, @PostingAccount2, @PostingFreeAccount, @PostingExtraAccount, @Gln, @Info, @CustomerGroup2ID, @ShippingMethodId, @ReminderEmail, @ReminderEmailTracking, @InvoiceWithVat from customers where CustomerNo between @Start and @Stop having isnull(max(customerno)+1,@start)<=@stop"
                    ' The range limits come from SetupUI, so the numbering series is set up
                    ' elsewhere, not in this class.
                    cm.Parameters.AddWithValue("Start", SetupUI.GetCustomerNoStart())
                    cm.Parameters.AddWithValue("Stop", SetupUI.GetCustomerNoEnd())
                Else
                    ' Uses mCustomerNo as given, which ValidateMe has already required to be
                    ' non-zero when AutoNewNo is off.
                    cm.CommandText = "Insert into Customers (CustomerNo, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, VatTax, PaymentTermID, Telephone, Telefax, " &
                    "Email, Contact, Notes, CustomerGroupID, ContactOnInvoice, GroupInvoice, InvoiceFee, InvoiceLayout, MailingCountryId, Phone, CompanyNo, MailingAddress2, ElectronicInvoiceRef, " &
                    "GroupInvoiceWithoutLines, ExcludeTurnover, AccountDepartmentID, Account, CurrencyID, DepartmentID, ProjectID, AcObjectID, SmsMarketingConsent, EmailMarketingConsent, Email2, InvoiceCustomerID, ShowNotes, Status, OrderTemplateID, " &
                    "Gender, Birthdate, Factoring, VisitingAdrAsOrderDeliveryAdr, EmployeeId, InvoiceEmail, InvoiceMessage, " &
                    "Language, EHFInvoice, WebShopCustomerId, ExcludeReminders, NoOfReminders, CreditLimit, EmailTracking, PostingAccount, PostingAccount2, PostingFreeAccount, PostingExtraAccount, Gln, Info, CustomerGroup2ID, ShippingMethodId, ReminderEmail, ReminderEmailTracking, InvoiceWithVat) " &
                    "output inserted.CustomerID, inserted.RowVersion, inserted.CustomerNo " &
                    "values (@CustomerNo, @Name, @MailingAddress, @MailingZip, @MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @VatTax, @PaymentTermID, @Telephone, @Telefax, " &
                    "@Email, @Contact, @Notes, @CustomerGroupID, @ContactOnInvoice, @GroupInvoice, @InvoiceFee, @InvoiceLayout, @MailingCountryId, @Phone, @CompanyNo, @MailingAddress2, @ElectronicInvoiceRef, " &
                    "@GroupInvoiceWithoutLines, @ExcludeTurnover, @AccountDepartmentID, @Account, @CurrencyID, @DepartmentID, @ProjectID, @AcObjectID, @SmsMarketingConsent, @EmailMarketingConsent, @Email2, @InvoiceCustomerID, @ShowNotes, @Status, @OrderTemplateID, " &
                    "@Gender, @Birthdate, @Factoring, @VisitingAdrAsOrderDeliveryAdr, @EmployeeId, @InvoiceEmail, @InvoiceMessage, " &
                    "@Language, @EHFInvoice, @WebShopCustomerId, @ExcludeReminders, @NoOfReminders, @CreditLimit, @EmailTracking, @PostingAccount, @PostingAccount2, @PostingFreeAccount, @PostingExtraAccount, @Gln, @Info, @CustomerGroup2ID, @ShippingMethodId, @ReminderEmail, @ReminderEmailTracking, @InvoiceWithVat)"
                End If

                Dim customerNoChanged As Boolean
                Using cr As SqlDataReader = cm.ExecuteReader

                    ' An empty OUTPUT here means the auto-numbering range was full, hence the
                    ' message pointing to the number series in setup.
                    If cr.Read Then
                        'Endrer ID på dette objektet og setter verdiene
                        ChangeProperty(mID, cr.GetInt32(0))
                        mRowVersion = cr.GetValue(1)
                        ' True when the database assigned a number different from mCustomerNo, as
                        ' in auto numbering. The notification is raised after the reader is
                        ' disposed.
                        customerNoChanged = ChangeProperty(mCustomerNo, cr.GetInt32(2))
                    Else
                        Throw New WarningException("Kunne ikke lagre kunde. Sjekk kundenummerserien i oppsett")
                    End If
                End Using
                If customerNoChanged Then OnPropertyChange("CustomerNo")
                ' Raised for every insert, since the object moves from ID zero to its new key.
                OnIdChanged()

            Else
                'Dette eksisterende objektet oppdateres
                cm.Parameters.AddWithValue("CustomerID", mID)
                ' Optimistic concurrency: the UPDATE matches only while the row still has the row
                ' version read earlier, and OUTPUT returns the new one.
                cm.Parameters.AddWithValue("RowVersion", mRowVersion)
                cm.CommandText = "Update Customers set CustomerNo=@CustomerNo, Name=@Name, MailingAddress=@MailingAddress, MailingZip=@MailingZip, " &
                    "MailingCity=@MailingCity, VisitingAddress=@VisitingAddress, VisitingZip=@VisitingZip, VisitingCity=@VisitingCity, VatTax=@VatTax, PaymentTermID=@PaymentTermID, Telephone=@Telephone, " &
                    "Telefax=@Telefax, Email=@Email, Contact=@Contact, Notes=@Notes, CustomerGroupID=@CustomerGroupID, ContactOnInvoice=@ContactOnInvoice, " &
                    "GroupInvoice=@GroupInvoice, InvoiceFee=@InvoiceFee, InvoiceLayout=@InvoiceLayout, MailingCountryId=@MailingCountryId, Phone=@Phone, CompanyNo=@CompanyNo, MailingAddress2=@MailingAddress2, " &
                    "ElectronicInvoiceRef=@ElectronicInvoiceRef, GroupInvoiceWithoutLines=@GroupInvoiceWithoutLines, ExcludeTurnover=@ExcludeTurnover, " &
                    "AccountDepartmentID=@AccountDepartmentID, Account=@Account, CurrencyID=@CurrencyID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, SmsMarketingConsent=@SmsMarketingConsent, EmailMarketingConsent=@EmailMarketingConsent, Email2=@Email2, " &
                    "InvoiceCustomerID=@InvoiceCustomerID, ShowNotes=@ShowNotes, Status=@Status, OrderTemplateID=@OrderTemplateID, Gender=@Gender, Birthdate=@Birthdate, Factoring=@Factoring, " &
                    "VisitingAdrAsOrderDeliveryAdr=@VisitingAdrAsOrderDeliveryAdr, EmployeeId=@EmployeeId, InvoiceEmail=@InvoiceEmail, InvoiceMessage=@InvoiceMessage, Language=@Language, EHFInvoice=@EHFInvoice, " &
                    "WebShopCustomerId=@WebShopCustomerId, ExcludeReminders=@ExcludeReminders, NoOfReminders=@NoOfReminders, CreditLimit=@CreditLimit, " &
                    "EmailTracking=@EmailTracking, PostingAccount=@PostingAccount, PostingAccount2=@PostingAccount2, PostingFreeAccount=@PostingFreeAccount, PostingExtraAccount=@PostingExtraAccount, Gln=@Gln, Info=@Info, " &
                    "CustomerGroup2ID=@CustomerGroup2ID, ShippingMethodId=@ShippingMethodId, ReminderEmail=@ReminderEmail, ReminderEmailTracking=@ReminderEmailTracking, InvoiceWithVat=@InvoiceWithVat output inserted.RowVersion where CustomerID=@CustomerID and RowVersion=@RowVersion"

                Dim o As Object = cm.ExecuteScalar
                ' No returned value means no row matched, because another save changed the row
                ' version or the row is gone. The user gets the changed-by-other-user message, and
                ' the local values are kept.
                If o Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                Else
                    mRowVersion = o
                End If
            End If

            'Image
            If mImageChanged Then SaveImage()

            'if mNewCustomerNo is not zero and still the same as mCustomerNo then the same 
            'customer is saved again, and we must make sure the mnewcustomerno is set to zero
            SqlCon.Close()
            ' Reset only after a successful write. The refresh with an empty name tells bindings
            ' that several properties, including CustomerNo, may have changed.
            If mNewCustomerNo <> 0 Then
                mNewCustomerNo = 0
                OnPropertyChange(String.Empty)
            End If
        Else
            ' The rule messages are included so the caller sees why the save was refused.
            Throw New WarningException("Kunden er ikke gyldig " & vbCrLf & mError)
        End If

        Try
            ' Exceptions from SharedSaved subscribers are swallowed, so the save counts as done
            ' once the row is written.
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Public shared metoder "
    ''' <summary>
    ''' Rebuilds the rule messages from the current fields. The number rule applies only while
    ''' AutoNewNo is off. The two EHF rules apply only while EHFInvoice is on and are removed
    ''' otherwise. Example: with EHF on, group invoicing on and a company number that yields eight
    ''' digits, both EHF messages are set.
    ''' </summary>
    Protected Sub ValidateMe()
        If mCustomerNo = 0 AndAlso Not mAutoNewNo Then mRules("CustomerNo") = "Kundenr kan ikke være 0. " Else mRules.Remove("CustomerNo")
        If mName.Length = 0 Then mRules("Name") = "Navn kan ikke være blankt. " Else mRules.Remove("Name")

        'Business rule for EHF
        If mEHFInvoice Then
            If mGroupInvoice Then mRules("EHFGroupInvoice") = "Kan ikke samlefakturere med EHF" Else mRules.Remove("EHFGroupInvoice")
            ' Measured on UBL.GetOnlyDigits of the company number rather than its raw length.
            If UBL.GetOnlyDigits(mCompanyNo).Length < 9 Then mRules("EHFCompanyNo") = "EHF krever org.nr på mottaker" Else mRules.Remove("EHFCompanyNo")
        Else
            mRules.Remove("EHFGroupInvoice")
            mRules.Remove("EHFCompanyNo")
        End If

        ' The messages are joined with line breaks into mError. "Error" is announced only when
        ' that text actually changes, and validity follows whether any rule remains.
        If mRules.Count > 0 Then
            Dim lines(mRules.Count) As String
            mRules.Values.CopyTo(lines, 0)
            Dim tmp As String = Join(lines, vbCrLf)
            If mError <> tmp Then
                mError = tmp
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub

    ''' <summary>
    ''' The single handler for every linked object's IdChanged. It marks the customer changed and
    ''' refreshes all bindings with an empty property name, but copies no ID back into the matching
    ''' field.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.IsChanged)
        OnPropertyChange(String.Empty)
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the message stored under the property name, or an empty string. Only CustomerNo and
    ''' Name have rules keyed by their own names.
    ''' </summary>
    Public Overloads ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            End If
            Return String.Empty
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Compares by name with String.CompareTo, which is culture-sensitive. Passing anything other
    ''' than a Customer throws InvalidCastException, and Nothing leads to a NullReferenceException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return mName.CompareTo(CType(obj, Customer).mName)
    End Function

    ''' <summary>
    ''' Looks for another customer, other than CurrentId, holding the same value in the field chosen
    ''' by code: 1 name, 2 company number, 3 or 4 either phone column, 5 or 6 either e-mail column.
    ''' It returns that customer's number, or 0 when nothing matches, because CInt of Nothing is 0.
    ''' Any other code leaves CommandText empty, so the query fails. Pass 0 as CurrentId for an
    ''' unsaved customer.
    ''' </summary>
    Public Shared Function CheckDuplicateField(ByVal Field As Integer, ByVal Value As String, ByVal CurrentId As Integer) As Integer
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Dim cm As SqlCommand = cn.CreateCommand
            cm.Parameters.AddWithValue("CurrentId", CurrentId)
            Select Case Field
                Case 1
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and name=@name"
                    cm.Parameters.AddWithValue("Name", Value.Trim)
                Case 2
                    '2: Company no
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and substring(replace(substring(CompanyNo, PATINDEX('%[0-9]%',CompanyNo), 20),' ', ''),1,9)=@CompanyNo"
                    ' The stored value is normalised in SQL: start at its first digit, take 20
                    ' characters, remove spaces and keep the first nine. Example: "NO 987 654 321
                    ' MVA" becomes "987654321", which is compared with the digits taken from
                    ' Value.
                    cm.Parameters.AddWithValue("CompanyNo", UBL.GetOnlyDigits(Value))
                Case 3, 4
                    '3, 4: Telephone, Phone
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and (replace(Telephone,' ','')=@Telephone or replace(Phone,' ','')=@Telephone)"
                    ' Spaces are removed on both sides, and both Telephone and Phone are searched
                    ' whichever of codes 3 or 4 is passed.
                    cm.Parameters.AddWithValue("Telephone", Value.Trim.Replace(" ", ""))
                Case 5, 6
                    '5, 6: E-post, E-post2
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and (Email=@Email or Email2=@Email)"
                    ' Only the input is trimmed. Stored addresses are compared as they are,
                    ' against both e-mail columns.
                    cm.Parameters.AddWithValue("Email", Value.Trim)
            End Select
            cn.Open()
            Dim result As Integer = CInt(cm.ExecuteScalar)
            cn.Close()
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Returns the customer's open amount as a Decimal, 0 when nothing matches. Per order, it sums
    ''' the gross amounts of lines with linetype below 2 plus the invoice fee with its VAT, fee ×
    ''' (100 + VAT) / 100, so a fee of 50 at 25 becomes 62.5. Orders are grouped by invoice, and
    ''' each invoice's payments are subtracted. Orders of type 2 count when they are on invoices
    ''' with state null or below 2, or when uninvoiced with CanBeInvoiced set or no order template.
    ''' A positive WithOutOrderId leaves that order out.
    ''' </summary>
    Public Shared Function GetBalanceOfOrders(ByVal CustomerId As Integer, Optional ByVal WithOutOrderId As Integer = 0) As Decimal
        'Backorder (orderType=3) ikke med i saldo
        'Also orderlines that are not moved to invoice-orders
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Dim cm As SqlCommand = cn.CreateCommand
            If WithOutOrderId > 0 Then
                ' The SharedProVersion queries also count uninvoiced orders whose template has
                ' AffectsCreditLimit set. Otherwise the four texts differ only in the optional
                ' order exclusion.
                If Setup.SharedProVersion Then
                    ' avg(a.amount) is needed because the join to InvoicePayments repeats an
                    ' invoice's total once per payment. A total of 1000 with payments of 300 and
                    ' 200 gives two rows of 1000, so avg yields 1000 and the result is 500.
                    ' Uninvoiced orders share one null InvoiceId group and match no payment, so
                    ' their full amount counts.
                    cm.CommandText = "select isnull(sum(amount),0) from (select avg(a.amount)-isnull(sum(InvoicePayments.Amount),0) as amount from (select a.InvoiceId, sum(amount) as amount from (select orders.orderid, invoices.invoiceid, sum(orderlines.grossamount)+ isnull(orders.invoicefeeamount,0) * (100+isnull(orders.invoicefeevat,0))/100 as amount from orders inner join orderlines on orders.orderid=orderlines.orderid left join ordertemplates on orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join invoices on Invoices.InvoiceNo>0 and orders.invoiceno=invoices.invoiceno where orders.orderid<>@WithOutOrderId and orders.customerid=@CustomerId and linetype<2 and ordertype=2 and ((invoices.invoiceid>0 and (invoices.state is null or invoices.state<2)) or (invoices.invoiceid is null and (CanBeInvoiced=1 or AffectsCreditLimit=1 or orders.ordertemplateid is null))) group by orders.orderid, invoices.invoiceid, orders.invoicefeeamount, orders.invoicefeevat) as a group by a.InvoiceId) as a left join InvoicePayments on a.InvoiceId=InvoicePayments.InvoiceId group by a.invoiceid) as a"
                Else
                    cm.CommandText = "select isnull(sum(amount),0) from (select avg(a.amount)-isnull(sum(InvoicePayments.Amount),0) as amount from (select a.InvoiceId, sum(amount) as amount from (select orders.orderid, invoices.invoiceid, sum(orderlines.grossamount)+ isnull(orders.invoicefeeamount,0) * (100+isnull(orders.invoicefeevat,0))/100 as amount from orders inner join orderlines on orders.orderid=orderlines.orderid left join ordertemplates on orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join invoices on Invoices.InvoiceNo>0 and orders.invoiceno=invoices.invoiceno where orders.orderid<>@WithOutOrderId and orders.customerid=@CustomerId and linetype<2 and ordertype=2 and ((invoices.invoiceid>0 and (invoices.state is null or invoices.state<2)) or (invoices.invoiceid is null and (CanBeInvoiced=1 or orders.ordertemplateid is null))) group by orders.orderid, invoices.invoiceid, orders.invoicefeeamount, orders.invoicefeevat) as a group by a.InvoiceId) as a left join InvoicePayments on a.InvoiceId=InvoicePayments.InvoiceId group by a.invoiceid) as a"
                End If
                cm.Parameters.AddWithValue("WithOutOrderId", WithOutOrderId)
            Else
                If Setup.SharedProVersion Then
                    cm.CommandText = "select isnull(sum(amount),0) from (select avg(a.amount)-isnull(sum(InvoicePayments.Amount),0) as amount from (select a.InvoiceId, sum(amount) as amount from (select orders.orderid, invoices.invoiceid, sum(orderlines.grossamount)+ isnull(orders.invoicefeeamount,0) * (100+isnull(orders.invoicefeevat,0))/100 as amount from orders inner join orderlines on orders.orderid=orderlines.orderid left join ordertemplates on orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join invoices on Invoices.InvoiceNo>0 and orders.invoiceno=invoices.invoiceno where orders.customerid=@CustomerId and linetype<2 and ordertype=2 and ((invoices.invoiceid>0 and (invoices.state is null or invoices.state<2)) or (invoices.invoiceid is null and (CanBeInvoiced=1 or AffectsCreditLimit=1 or orders.ordertemplateid is null))) group by orders.orderid, invoices.invoiceid, orders.invoicefeeamount, orders.invoicefeevat) as a group by a.InvoiceId) as a left join InvoicePayments on a.InvoiceId=InvoicePayments.InvoiceId group by a.invoiceid) as a"
                Else
                    cm.CommandText = "select isnull(sum(amount),0) from (select avg(a.amount)-isnull(sum(InvoicePayments.Amount),0) as amount from (select a.InvoiceId, sum(amount) as amount from (select orders.orderid, invoices.invoiceid, sum(orderlines.grossamount)+ isnull(orders.invoicefeeamount,0) * (100+isnull(orders.invoicefeevat,0))/100 as amount from orders inner join orderlines on orders.orderid=orderlines.orderid left join ordertemplates on orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join invoices on Invoices.InvoiceNo>0 and orders.invoiceno=invoices.invoiceno where orders.customerid=@CustomerId and linetype<2 and ordertype=2 and ((invoices.invoiceid>0 and (invoices.state is null or invoices.state<2)) or (invoices.invoiceid is null and (CanBeInvoiced=1 or orders.ordertemplateid is null))) group by orders.orderid, invoices.invoiceid, orders.invoicefeeamount, orders.invoicefeevat) as a group by a.InvoiceId) as a left join InvoicePayments on a.InvoiceId=InvoicePayments.InvoiceId group by a.invoiceid) as a"
                End If
            End If
            cm.Parameters.AddWithValue("CustomerId", CustomerId)
            cn.Open()
            Dim result As Decimal = CDec(cm.ExecuteScalar)
            cn.Close()
            Return result
        End Using
    End Function

#End Region

#Region " Prototype serializing"

    ''' <summary>
    ''' The protobuf message for ToByteArray and FromByteArray. The ProtoMember numbers are the wire
    ''' tags, so existing ones must not be renumbered or reused. It holds no database IDs, row
    ''' version or picture. Linked records travel as descriptive values that FromByteArray matches
    ''' against existing records: payment term fields, group and shipping method names, country name
    ''' and code, currency ISO, invoice customer number. Department, project, object, employee,
    ''' order template and web shop ID are not carried.
    ''' </summary>
    <ProtoBuf.ProtoContract()> _
    Private Class CustomerInfo
        <ProtoBuf.ProtoMember(1)> Public mCustomerNo As Int32
        <ProtoBuf.ProtoMember(2)> Public mName As String
        <ProtoBuf.ProtoMember(3)> Public mMailingAddress As String
        <ProtoBuf.ProtoMember(4)> Public mMailingAddress2 As String
        <ProtoBuf.ProtoMember(5)> Public mMailingZip As String
        <ProtoBuf.ProtoMember(6)> Public mMailingCity As String
        <ProtoBuf.ProtoMember(7)> Public mVisitingAddress As String
        <ProtoBuf.ProtoMember(8)> Public mVisitingZip As String
        <ProtoBuf.ProtoMember(9)> Public mVisitingCity As String
        <ProtoBuf.ProtoMember(10)> Public mVatTax As Boolean
        <ProtoBuf.ProtoMember(11)> Public mTelephone As String
        <ProtoBuf.ProtoMember(12)> Public mTelefax As String
        <ProtoBuf.ProtoMember(13)> Public mEmail As String
        <ProtoBuf.ProtoMember(14)> Public mEmail2 As String
        <ProtoBuf.ProtoMember(15)> Public mContact As String
        <ProtoBuf.ProtoMember(16)> Public mNotes As String
        <ProtoBuf.ProtoMember(17)> Public mInvoiceFee As Boolean
        <ProtoBuf.ProtoMember(18)> Public mGroupInvoice As Boolean
        <ProtoBuf.ProtoMember(19)> Public mContactOnInvoice As Boolean
        <ProtoBuf.ProtoMember(20)> Public mPhone As String
        <ProtoBuf.ProtoMember(21)> Public mInvoiceLayout As InvoiceLayout
        <ProtoBuf.ProtoMember(22)> Public mLanguage As InvoiceLanguage
        <ProtoBuf.ProtoMember(23)> Public mCompanyNo As String
        <ProtoBuf.ProtoMember(24)> Public mElectronicInvoiceRef As String
        <ProtoBuf.ProtoMember(25)> Public mGroupInvoiceWithoutLines As Boolean
        <ProtoBuf.ProtoMember(26)> Public mExcludeTurnover As Boolean
        <ProtoBuf.ProtoMember(27)> Public mInternalAccount As Int32
        <ProtoBuf.ProtoMember(28)> Public mSmsMarketingConsent As Boolean
        <ProtoBuf.ProtoMember(29)> Public mEmailMarketingConsent As Boolean
        <ProtoBuf.ProtoMember(30)> Public mShowNotes As Boolean
        <ProtoBuf.ProtoMember(31)> Public mStatus As ActivePassivEnum
        <ProtoBuf.ProtoMember(32)> Public mGender As Gender
        <ProtoBuf.ProtoMember(33)> Public mBirthdate As DateTime?
        <ProtoBuf.ProtoMember(34)> Public mFactoring As Boolean
        <ProtoBuf.ProtoMember(35)> Public mVisitingAdrAsOrderDeliveryAdr As Boolean
        <ProtoBuf.ProtoMember(36)> Public mInvoiceEmail As String
        <ProtoBuf.ProtoMember(37)> Public mInvoiceMessage As String
        <ProtoBuf.ProtoMember(38)> Public mEHFInvoice As Boolean
        <ProtoBuf.ProtoMember(39)> Public mExcludeReminders As Boolean
        <ProtoBuf.ProtoMember(40)> Public mNoOfReminders As Int32
        <ProtoBuf.ProtoMember(41)> Public mCreditLimit As Int32
        <ProtoBuf.ProtoMember(42)> Public mEmailTracking As Boolean
        <ProtoBuf.ProtoMember(43)> Public mPaymentTerm As PaymentTermInfo
        <ProtoBuf.ProtoMember(44)> Public mCustomerGroupName As String
        <ProtoBuf.ProtoMember(45)> Public mMailingCountry As CountryInfo
        <ProtoBuf.ProtoMember(46)> Public mCurrencyISO As String
        <ProtoBuf.ProtoMember(47)> Public mInvoiceCustomerNo As Int32
        <ProtoBuf.ProtoMember(48)> Public mPostingAccount As Int32
        <ProtoBuf.ProtoMember(49)> Public mPostingAccount2 As Int32
        <ProtoBuf.ProtoMember(50)> Public mPostingFreeAccount As Int32
        <ProtoBuf.ProtoMember(51)> Public mPostingExtraAccount As Int32
        <ProtoBuf.ProtoMember(52)> Public mGln As String
        <ProtoBuf.ProtoMember(53)> Public mInfo As String
        <ProtoBuf.ProtoMember(54)> Public mCustomerGroup2Name As String
        <ProtoBuf.ProtoMember(55)> Public mShippingMethodName As String
        <ProtoBuf.ProtoMember(56)> Public mReminderEmail As String
        <ProtoBuf.ProtoMember(57)> Public mReminderEmailTracking As Boolean
        <ProtoBuf.ProtoMember(58)> Public mInvoiceWithVat As Boolean

        'needed by protobuf
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the plain fields directly, then describes each linked record only when one is
        ''' set, either as a created object with an ID or as a stored ID.
        ''' </summary>
        Public Sub New(c As Customer)
            mCustomerNo = c.mCustomerNo
            mName = c.mName
            mMailingAddress = c.mMailingAddress
            mMailingAddress2 = c.mMailingAddress2
            mMailingZip = c.mMailingZip
            mMailingCity = c.mMailingCity
            mVisitingAddress = c.mVisitingAddress
            mVisitingZip = c.mVisitingZip
            mVisitingCity = c.mVisitingCity
            mVatTax = c.mVatTax
            mTelephone = c.mTelephone
            mTelefax = c.mTelefax
            mEmail = c.mEmail
            mEmail2 = c.mEmail2
            mContact = c.mContact
            mNotes = c.mNotes
            mInvoiceFee = c.mInvoiceFee
            mGroupInvoice = c.mGroupInvoice
            mContactOnInvoice = c.mContactOnInvoice
            mPhone = c.mPhone
            mInvoiceLayout = c.mInvoiceLayout
            mLanguage = c.mLanguage
            mCompanyNo = c.mCompanyNo
            mElectronicInvoiceRef = c.mElectronicInvoiceRef
            mGroupInvoiceWithoutLines = c.mGroupInvoiceWithoutLines
            mExcludeTurnover = c.mExcludeTurnover
            mInternalAccount = c.mInternalAccount
            mSmsMarketingConsent = c.mSmsMarketingConsent
            mEmailMarketingConsent = c.mEmailMarketingConsent
            mShowNotes = c.mShowNotes
            mStatus = c.mStatus
            mGender = c.mGender
            mBirthdate = c.mBirthdate
            mFactoring = c.mFactoring
            mVisitingAdrAsOrderDeliveryAdr = c.mVisitingAdrAsOrderDeliveryAdr
            mInvoiceEmail = c.mInvoiceEmail
            mInvoiceMessage = c.mInvoiceMessage
            mEHFInvoice = c.mEHFInvoice
            mExcludeReminders = c.mExcludeReminders
            mNoOfReminders = c.mNoOfReminders
            mCreditLimit = c.mCreditLimit
            mEmailTracking = c.mEmailTracking
            mReminderEmailTracking = c.mReminderEmailTracking
            mPostingAccount = c.mPostingAccount
            mPostingAccount2 = c.mPostingAccount2
            mPostingFreeAccount = c.mPostingFreeAccount
            mPostingExtraAccount = c.mPostingExtraAccount
            mGln = c.mGln
            mInfo = c.mInfo
            mReminderEmail = c.mReminderEmail
            mInvoiceWithVat = c.mInvoiceWithVat

            ' AndAlso binds tighter than OrElse, so the test reads as (object exists with ID > 0)
            ' or (stored ID > 0). The values are then read through the PaymentTerm property, which
            ' creates and loads the term when it was still Nothing.
            If c.mPaymentTerm IsNot Nothing AndAlso c.mPaymentTerm.ID > 0 OrElse c.mPaymentTermID > 0 Then
                mPaymentTerm = New PaymentTermInfo
                mPaymentTerm.mDays = c.PaymentTerm.Days
                mPaymentTerm.mFreeMonth = c.PaymentTerm.FreeMonth
                mPaymentTerm.mMonths = c.PaymentTerm.Months
                mPaymentTerm.mName = c.PaymentTerm.Name
            End If

            If c.mCustomerGroup IsNot Nothing AndAlso c.mCustomerGroup.ID > 0 OrElse c.mCustomerGroupID > 0 Then
                mCustomerGroupName = c.CustomerGroup.Name
            End If

            If c.mCustomerGroup2 IsNot Nothing AndAlso c.mCustomerGroup2.ID > 0 OrElse c.mCustomerGroup2ID > 0 Then
                mCustomerGroup2Name = c.CustomerGroup2.Name
            End If

            If c.mShippingMethod IsNot Nothing AndAlso c.mShippingMethod.ID > 0 OrElse c.mShippingMethodId > 0 Then
                mShippingMethodName = c.ShippingMethod.Name
            End If

            If c.mMailingCountry IsNot Nothing AndAlso c.mMailingCountry.ID > 0 OrElse c.mMailingCountryId > 0 Then
                mMailingCountry = New CountryInfo
                mMailingCountry.mName = c.MailingCountry.Name
                mMailingCountry.mAlpha2 = c.MailingCountry.Alpha2
            End If

            If c.mCurrency IsNot Nothing AndAlso c.Currency.ID > 0 OrElse c.mCurrencyID > 0 Then
                mCurrencyISO = c.Currency.ISO
            End If

            ' Reading InvoiceCustomer may construct and load that customer from the database just
            ' to get its number.
            If c.mInvoiceCustomer IsNot Nothing AndAlso c.mInvoiceCustomer.ID > 0 OrElse c.mInvoiceCustomerID > 0 Then
                mInvoiceCustomerNo = c.InvoiceCustomer.CustomerNo
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Describes a payment term by its name and its day, month and free-month values. FromByteArray
    ''' matches on the three values, not the name.
    ''' </summary>
    <ProtoBuf.ProtoContract()>
    Private Class PaymentTermInfo
        <ProtoBuf.ProtoMember(1)> Public mName As String
        <ProtoBuf.ProtoMember(2)> Public mFreeMonth As Boolean
        <ProtoBuf.ProtoMember(3)> Public mMonths As Int32
        <ProtoBuf.ProtoMember(4)> Public mDays As Int32

        'needed by protobuf
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' The country name and two-letter code, both of which must match an existing country in
    ''' FromByteArray.
    ''' </summary>
    <ProtoBuf.ProtoContract()>
    Private Class CountryInfo
        <ProtoBuf.ProtoMember(1)> Public mName As String
        <ProtoBuf.ProtoMember(2)> Public mAlpha2 As String

        'needed by protobuf
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Snapshots the customer into CustomerInfo and returns the protobuf bytes. Reading linked
    ''' properties while building the snapshot may query the database.
    ''' </summary>
    Public Shared Function ToByteArray(customer As Customer) As Byte()
        Using ms As New MemoryStream
            ProtoBuf.Serializer.Serialize(ms, New CustomerInfo(customer))
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds a customer through the public setters, so their side effects apply: lookups,
    ''' validation and change tracking. Linked records are then resolved by matching the imported
    ''' descriptions against existing ones, or filled in from the message when no match is found.
    ''' </summary>
    Public Shared Function FromByteArray(value As Byte()) As Customer
        Dim ci As CustomerInfo
        Using ms As New MemoryStream(value)
            ci = ProtoBuf.Serializer.Deserialize(Of CustomerInfo)(ms)
        End Using

        ' These lists are enumerated below to find existing records that match the imported
        ' descriptions.
        Dim paymentTerms As New SmartList(Of PaymentTerm)(True)
        Dim customerGroups As New SmartList(Of CustomerGroup)(True)
        Dim customerGroups2 As New SmartList(Of CustomerGroup2)(True)
        Dim shippingMethods As New SmartList(Of ShippingMethod)(True)
        Dim countries As New SmartList(Of Country)(True)
        Dim currencies As New SmartList(Of Currency)(True)
        ' Read only when an imported currency matches no existing currency.
        Dim rates As Dictionary(Of String, PELLANOR.Tools.CurrencyRate)
        Dim customers As New List(Of Customer)

        Dim result As New Customer()
        ' Assigned first because the CustomerNo setter loads an existing customer with that number
        ' into result when one exists. The setters that follow then overwrite its fields; without
        ' such a record, result stays an unsaved customer.
        result.CustomerNo = ci.mCustomerNo
        result.Name = ci.mName
        result.MailingAddress = ci.mMailingAddress
        result.MailingAddress2 = ci.mMailingAddress2
        result.MailingZip = ci.mMailingZip
        ' MailingZip's postal lookup may already have filled MailingCity, and this line then
        ' replaces it with the imported city.
        result.MailingCity = ci.mMailingCity
        result.VisitingAddress = ci.mVisitingAddress
        result.VisitingZip = ci.mVisitingZip
        result.VisitingCity = ci.mVisitingCity
        result.VatTax = ci.mVatTax
        result.Telephone = ci.mTelephone
        result.Telefax = ci.mTelefax
        result.Email = ci.mEmail
        result.Email2 = ci.mEmail2
        result.Contact = ci.mContact
        result.Notes = ci.mNotes
        result.InvoiceFee = ci.mInvoiceFee
        result.GroupInvoice = ci.mGroupInvoice
        result.ContactOnInvoice = ci.mContactOnInvoice
        result.Phone = ci.mPhone
        result.InvoiceLayout = ci.mInvoiceLayout
        result.Language = ci.mLanguage
        result.CompanyNo = ci.mCompanyNo
        result.ElectronicInvoiceRef = ci.mElectronicInvoiceRef
        result.GroupInvoiceWithoutLines = ci.mGroupInvoiceWithoutLines
        result.ExcludeTurnover = ci.mExcludeTurnover
        result.InternalAccount = ci.mInternalAccount
        result.SmsMarketingConsent = ci.mSmsMarketingConsent
        result.EmailMarketingConsent = ci.mEmailMarketingConsent
        result.ShowNotes = ci.mShowNotes
        result.Status = ci.mStatus
        result.Gender = ci.mGender
        result.Birthdate = ci.mBirthdate
        result.Factoring = ci.mFactoring
        result.VisitingAdrAsOrderDeliveryAdr = ci.mVisitingAdrAsOrderDeliveryAdr
        result.InvoiceEmail = ci.mInvoiceEmail
        result.InvoiceMessage = ci.mInvoiceMessage
        result.EHFInvoice = ci.mEHFInvoice
        result.ExcludeReminders = ci.mExcludeReminders
        result.NoOfReminders = ci.mNoOfReminders
        ' The setter checks the open balance for whatever ID result holds at this point, zero
        ' unless an existing customer was loaded by number.
        result.CreditLimit = ci.mCreditLimit
        result.EmailTracking = ci.mEmailTracking
        result.ReminderEmailTracking = ci.mReminderEmailTracking
        result.Gln = ci.mGln
        ' Info and ReminderEmail are coalesced to empty strings because the message may deliver
        ' Nothing for them.
        result.Info = If(ci.mInfo, String.Empty)
        result.ReminderEmail = If(ci.mReminderEmail, String.Empty)
        result.InvoiceWithVat = ci.mInvoiceWithVat

        If ci.mPaymentTerm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ci.mPaymentTerm.mName) Then
            'tries to find an allready existing paymentTerm but if none is found a new will be created
            For Each existingTerm As PaymentTerm In paymentTerms
                ' A term matches on days, months and free month, and the first such term wins. The
                ' imported name plays no part in the match.
                If existingTerm.Days = ci.mPaymentTerm.mDays AndAlso
                    existingTerm.Months = ci.mPaymentTerm.mMonths AndAlso
                    existingTerm.FreeMonth = ci.mPaymentTerm.mFreeMonth Then
                    result.PaymentTerm.ID = existingTerm.ID
                    Exit For
                End If
            Next
            'if no paymentTerm with this paymentTermId has been found, create a new one
            If result.PaymentTerm.ID = 0 Then
                ' No match left the term's ID at zero, so the imported values are put on the
                ' linked object and AcceptChanges is called on it.
                result.PaymentTerm.Name = ci.mPaymentTerm.mName
                result.PaymentTerm.Days = ci.mPaymentTerm.mDays
                result.PaymentTerm.Months = ci.mPaymentTerm.mMonths
                result.PaymentTerm.FreeMonth = ci.mPaymentTerm.mFreeMonth
                result.PaymentTerm.AcceptChanges()
            End If
        Else
            ' No term in the message sets the linked term's ID to zero.
            result.PaymentTerm.ID = 0
        End If

        If ci.mCustomerGroupName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ci.mCustomerGroupName) Then
            For Each existingGroup As CustomerGroup In customerGroups
                ' Groups, CustomerGroup2 entries and shipping methods match on exact name, and the
                ' first match wins.
                If existingGroup.Name = ci.mCustomerGroupName Then
                    result.CustomerGroup.ID = existingGroup.ID
                    Exit For
                End If
            Next
            'if no customerGroup with this CustomerGroupId has been found create a new one.
            If result.CustomerGroup.ID = 0 Then
                result.CustomerGroup.Name = ci.mCustomerGroupName
                result.CustomerGroup.AcceptChanges()
            End If
        Else
            result.CustomerGroup.ID = 0
        End If

        If ci.mCustomerGroup2Name IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ci.mCustomerGroup2Name) Then
            For Each existingGroup2 As CustomerGroup2 In customerGroups2
                If existingGroup2.Name = ci.mCustomerGroup2Name Then
                    result.CustomerGroup2.ID = existingGroup2.ID
                    Exit For
                End If
            Next
            'if no customerGroup with this CustomerGroupId has been found create a new one.
            If result.CustomerGroup2.ID = 0 Then
                result.CustomerGroup2.Name = ci.mCustomerGroup2Name
                result.CustomerGroup2.AcceptChanges()
            End If
        Else
            result.CustomerGroup2.ID = 0
        End If

        If ci.mShippingMethodName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ci.mShippingMethodName) Then
            For Each existingMethod As ShippingMethod In shippingMethods
                If existingMethod.Name = ci.mShippingMethodName Then
                    result.ShippingMethod.ID = existingMethod.ID
                    Exit For
                End If
            Next
            'if no shippingMethod with this shippingMethodId has been found create a new one.
            If result.ShippingMethod.ID = 0 Then
                result.ShippingMethod.Name = ci.mShippingMethodName
                result.ShippingMethod.AcceptChanges()
            End If
        Else
            result.ShippingMethod.ID = 0
        End If

        If ci.mMailingCountry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ci.mMailingCountry.mName) Then
            For Each existingCountry As Country In countries
                ' A country matches only when both its two-letter code and its name equal the
                ' imported ones.
                If ci.mMailingCountry.mAlpha2 = existingCountry.Alpha2 AndAlso ci.mMailingCountry.mName = existingCountry.Name Then
                    result.MailingCountry.ID = existingCountry.ID
                    Exit For
                End If
            Next
            'if no country with this countryId has been found create a new one.
            If result.MailingCountry.ID = 0 Then
                result.MailingCountry.Name = ci.mMailingCountry.mName
                result.MailingCountry.Alpha2 = ci.mMailingCountry.mAlpha2
                result.MailingCountry.AcceptChanges()
            End If
        Else
            result.MailingCountry.ID = 0
        End If

        If ci.mCurrencyISO IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ci.mCurrencyISO) Then
            For Each existingCurrency As Currency In currencies
                If existingCurrency.ISO = ci.mCurrencyISO Then
                    result.Currency.ID = existingCurrency.ID
                    Exit For
                End If
            Next

            If result.Currency.ID = 0 Then
                If rates Is Nothing Then
                    rates = Tools.ReadCurrencies()
                End If

                Dim rate As Tools.CurrencyRate
                ' New currency details come from Tools.ReadCurrencies, keyed by upper-case ISO. An
                ' ISO missing there leaves the currency with ID zero and no values.
                If rates.TryGetValue(ci.mCurrencyISO.ToUpper, rate) Then
                    result.Currency.Name = rate.Name
                    result.Currency.ISO = rate.ISO
                    result.Currency.ExchangeRate = rate.Rate
                    result.Currency.ExchangeUnit = rate.Unit

                    result.Currency.AcceptChanges()
                End If
            End If

        Else
            result.Currency.ID = 0
        End If
        ' Setting CustomerNo on the linked customer runs its lookup setter, so the link resolves
        ' to whichever customer holds that number in the current database.
        If ci.mInvoiceCustomerNo > 0 OrElse ISNullID(result.mInvoiceCustomer, result.mInvoiceCustomerID) > 0 Then
            result.InvoiceCustomer.CustomerNo = ci.mInvoiceCustomerNo
        End If
        Return result
    End Function

#End Region

#Region "IDisposable"
    ''' <summary>
    ''' Detaches LinkedIdChanged from each linked object that was created, so an object that
    ''' outlives this customer, such as one built from a cache, no longer references it. Only the
    ''' invoice customer, which this object created itself, is disposed. disposedValue is set even
    ''' when called with False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If mPaymentTerm IsNot Nothing Then RemoveHandler mPaymentTerm.IdChanged, AddressOf LinkedIdChanged
                If mCustomerGroup IsNot Nothing Then RemoveHandler mCustomerGroup.IdChanged, AddressOf LinkedIdChanged
                If mCustomerGroup2 IsNot Nothing Then RemoveHandler mCustomerGroup2.IdChanged, AddressOf LinkedIdChanged
                If mShippingMethod IsNot Nothing Then RemoveHandler mShippingMethod.IdChanged, AddressOf LinkedIdChanged
                If mEmployee IsNot Nothing Then RemoveHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
                If mMailingCountry IsNot Nothing Then RemoveHandler mMailingCountry.IdChanged, AddressOf LinkedIdChanged
                If mInternalDepartment IsNot Nothing Then RemoveHandler mInternalDepartment.IdChanged, AddressOf LinkedIdChanged
                If mCurrency IsNot Nothing Then RemoveHandler mCurrency.IdChanged, AddressOf LinkedIdChanged
                If mDepartment IsNot Nothing Then RemoveHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
                If mProject IsNot Nothing Then RemoveHandler mProject.IdChanged, AddressOf LinkedIdChanged
                If mAcObject IsNot Nothing Then RemoveHandler mAcObject.IdChanged, AddressOf LinkedIdChanged
                If mOrderTemplate IsNot Nothing Then RemoveHandler mOrderTemplate.IdChanged, AddressOf LinkedIdChanged
                If mInvoiceCustomer IsNot Nothing Then RemoveHandler mInvoiceCustomer.IdChanged, AddressOf LinkedIdChanged
                If mInvoiceCustomer IsNot Nothing Then mInvoiceCustomer.Dispose()

                mPaymentTerm = Nothing
                mCustomerGroup = Nothing
                mCustomerGroup2 = Nothing
                mShippingMethod = Nothing
                mEmployee = Nothing
                mMailingCountry = Nothing
                mInternalDepartment = Nothing
                mCurrency = Nothing
                mDepartment = Nothing
                mProject = Nothing
                mAcObject = Nothing
                mOrderTemplate = Nothing
                mInvoiceCustomer = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Always passes True, so the linked objects are detached and released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region
End Class
