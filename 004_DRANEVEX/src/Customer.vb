' Represents one row of the Customers table and keeps it in step with the database. Constructors
' and FetchMe fill the fields through FillFromReader, property setters change them through
' ChangeProperty and rerun ValidateMe where a rule depends on them, and SaveMe writes them back
' with an insert or a row-version-checked update. Linked records such as payment term, groups,
' country and currency are held as an ID plus an object built on first read, and each such object
' reports ID changes back through LinkedIdChanged. GetBalanceOfOrders sums open orders in SQL for
' the credit-limit check. ToByteArray and FromByteArray carry a customer as a protobuf message
' that names its lookups by value, so the receiving database can match or create them.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Drawing


''' <summary>
''' Takes its connection, ID, row version and change tracking from ObjectBase and supplies the
''' FetchMe, SaveMe, DeleteMe, InitMe and ClearMe steps for the Customers table. Failing validation
''' rules held in mRules are exposed per column through IDataErrorInfo, and CompareTo and ToString
''' both work on the name.
''' </summary>
<ALTALIOClassAttribute("CustomerNo,Name,MailingAddress,MailingAddress2,MailingZip,MailingCity,Telephone,Contact", "Name", "Kunde", "Kunder")> _
Public Class Customer
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, IComparable, PELLANOR.IActivePassive, IDisposable

    ''' <summary>
    ''' Raised after DeleteMe has removed a row. Because the event is Shared, one handler receives
    ''' deletions from every instance and stays registered until it is removed explicitly.
    ''' </summary>
    Public Shared Event SharedDelete As EventHandler(Of DeletedEventArgs)
    ''' <summary>
    ''' Raised at the end of a successful SaveMe, after the row and any changed image are written.
    ''' Like SharedDelete it is Shared, so one subscription sees saves from all instances.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mDirectDebit As DirectDebitMode
    Private mInvoiceWithVat As Boolean
    Private mReminderEmail As String
    Private mGln As String
    Private mEmailTracking As Boolean
    Private mReminderEmailTracking As Boolean
    Private mNoOfReminders As Integer
    ''' <summary>
    ''' Whole-number limit. The CreditLimit setter refuses a positive value below the customer's
    ''' current open-order balance, while zero or a negative value skips that check.
    ''' </summary>
    Private mCreditLimit As Integer
    Private mExcludeReminders As Boolean
    ''' <summary>
    ''' Set only from the database row or through SetWebshopCustomerId, because the
    ''' WebshopCustomerId property has no setter.
    ''' </summary>
    Private mWebShopCustomerId As Integer
    Private mEHFInvoice As Boolean
    Private mInvoiceEmail As String
    Private mInvoiceMessage As String
    Private mEmployeeId As Integer
    ''' <summary>
    ''' Each linked record below is held as a pair. The ID field is read from the row and saved
    ''' back, while the object field stays Nothing until its property getter first builds it from
    ''' that ID.
    ''' </summary>
    Private mEmployee As Employee
    Private mVisitingAdrAsOrderDeliveryAdr As Boolean
    Private mFactoring As Boolean
    ''' <summary>
    ''' True once GetImage or SaveImage has run. It stops an empty Picture column from being queried
    ''' again on every read of Image.
    ''' </summary>
    Private mImageFetched As Boolean
    ''' <summary>
    ''' Marks an image assigned since the last load or save. SaveMe writes the Picture column only
    ''' while this is True.
    ''' </summary>
    Private mImageChanged As Boolean
    Private mImage As Image
    Private mGender As Gender
    Private mBirthdate As DateTime?
    Private mOrderTemplateID As Integer
    Private mOrderTemplate As OrderTemplate
    Private mStatus As ActivePassivEnum
    Private mShowNotes As Boolean
    ''' <summary>
    ''' Another Customer, built lazily from mInvoiceCustomerID. Dispose disposes it as well as
    ''' unhooking it, since the InvoiceCustomer getter created it.
    ''' </summary>
    Private mInvoiceCustomer As Customer
    Private mInvoiceCustomerID As Integer
    Private mSmsMarketingConsent As Boolean
    Private mEmailMarketingConsent As Boolean
    Private mEmail2 As String
    Private mDepartment As Department
    Private mDepartmentID As Integer
    Private mProject As Project
    Private mProjectID As Integer
    Private mAcObject As AcObject
    Private mAcObjectID As Integer
    Private mCurrencyID As Integer
    Private mCurrency As Currency
    Private mExcludeTurnover As Boolean
    ''' <summary>
    ''' Kept in the AccountDepartmentID column. mInternalAccount is kept in the Account column, as
    ''' BaseSQL, FillFromReader and SaveMe map them.
    ''' </summary>
    Private mInternalDepartmentID As Integer
    Private mInternalDepartment As Department
    Private mInternalAccount As Integer
    Private mGroupInvoiceWithoutLines As Boolean
    ''' <summary>
    ''' Pending renumbering target. When it is nonzero and no other customer uses it, SaveMe moves
    ''' mCustomerNo to this value and then resets it to 0.
    ''' </summary>
    Private mNewCustomerNo As Integer
    Private mElectronicInvoiceRef As String
    Private mPhone As String
    Private mMailingCountry As Country
    Private mMailingCountryId As Integer
    Private mInvoiceLayout As InvoiceLayout
    Private mLanguage As InvoiceLanguage
    Private mCompanyNo As String
    Private mInvoiceFee As Boolean
    Private mGroupInvoice As Boolean
    Private mContactOnInvoice As Boolean
    Private mContact As String
    Private mNotes As String
    Private mCustomerGroup As CustomerGroup
    Private mCustomerGroupID As Integer
    Private mCustomerGroup2 As CustomerGroup2
    Private mCustomerGroup2ID As Integer
    Private mShippingMethod As ShippingMethod
    Private mShippingMethodId As Integer
    Private mCustomerNo As Integer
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
    ''' Current validation text: the mRules messages joined by line breaks, or an empty string when
    ''' no rule fails.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' When True, ValidateMe accepts CustomerNo 0. The insert then takes the next free number in
    ''' the configured range instead of mCustomerNo.
    ''' </summary>
    Private mAutoNewNo As Boolean
    Private mPaymentTerm As PaymentTerm
    Private mPaymentTermID As Integer
    Private mTelephone As String
    Private mTelefax As String
    Private mEmail As String
    Private mPostingAccount As Integer
    Private mPostingAccount2 As Integer
    Private mPostingFreeAccount As Integer
    Private mPostingExtraAccount As Integer
    Private mInfo As String
    ''' <summary>
    ''' Failing rules, keyed either by a property name or by a rule name such as EHFCompanyNo.
    ''' ValidateMe adds and removes entries, and Item reads them by column.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
    ''' <summary>
    ''' Column list shared by GetList and FetchMe. FillFromReader reads the result by position, so a
    ''' column added or moved here must land at the same index there, and be added to both SaveMe
    ''' statements as well.
    ''' </summary>
    Private Shared BaseSQL As String = "Select CustomerID, CustomerNo, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, VatTax, PaymentTermID, Telephone, Telefax, Email, Contact, Notes, CustomerGroupID, ContactOnInvoice, RowVersion, GroupInvoice, InvoiceFee, InvoiceLayout, MailingCountryId, Phone, CompanyNo, MailingAddress2, ElectronicInvoiceRef, GroupInvoiceWithoutLines, ExcludeTurnover, AccountDepartmentID, Account, CurrencyID, DepartmentID, ProjectID, AcObjectID, SmsMarketingConsent, EmailMarketingConsent, Email2, InvoiceCustomerID, ShowNotes, Status, OrderTemplateID, Gender, Birthdate, Factoring, VisitingAdrAsOrderDeliveryAdr, EmployeeId, InvoiceEmail, InvoiceMessage, Language, EHFInvoice, WebShopCustomerId, ExcludeReminders, NoOfReminders, CreditLimit, EmailTracking, PostingAccount, PostingAccount2, PostingFreeAccount, PostingExtraAccount, Gln, Info, CustomerGroup2ID, ShippingMethodId, ReminderEmail, ReminderEmailTracking, InvoiceWithVat, DirectDebit from Customers"

    ''' <summary>
    ''' Blank customer ready for data entry. Its number and name start empty, so it is invalid until
    ''' both are filled.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mSqlId = "CustomerID"
        Init()
    End Sub

    ''' <summary>
    ''' Loads the customer with the given CustomerID. An ID of 0, or one that matches no row, leaves
    ''' a blank customer as from the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        mSqlId = "CustomerID"
        If ID = 0 OrElse Not Fetch("CustomerID=" & ID) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Name is assigned through its property, so ValidateMe runs and the blank-name rule clears for
    ''' a non-empty name.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.New()
        Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Used by GetList for each row of an open reader. The row is taken as valid, so ValidateMe is
    ''' not run and mRules stays empty.
    ''' </summary>
    Protected Sub New(ByVal FromSqlReader As SqlClient.SqlDataReader)
        MyBase.New()
        FillFromReader(FromSqlReader)
        mSqlId = "CustomerID"
        mError = String.Empty
        mIsValid = True
    End Sub

    ''' <summary>
    ''' Copies the stored values of another customer field by field, including ID and row version,
    ''' so a save from the copy updates the same row. Linked objects other than the payment term are
    ''' not copied and are rebuilt from the IDs on first access. The image, NewCustomerNo and
    ''' AutoNewNo are not copied either.
    ''' </summary>
    Public Sub New(ByVal original As Customer)
        MyBase.New()
        mSqlId = "CustomerID"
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
        mDirectDebit = original.mDirectDebit
        ' The payment term object is shared with the original, not duplicated. Without one, a
        ' defined PaymentTerm cache supplies the term for mPaymentTermID.
        If original.mPaymentTerm IsNot Nothing Then
            mPaymentTerm = original.mPaymentTerm
        ElseIf Cache(Of PaymentTerm).IsDefined Then
            mPaymentTerm = New PaymentTerm(Cache(Of PaymentTerm).GetID(mPaymentTermID))
        End If
    End Sub

<ALTALIOAttribute(PropertyType.readOnly, "", 70, "Kundenr")> _
Public Property CustomerNo() As Integer
        Get
            Return mCustomerNo
        End Get
        Set(ByVal Value As Integer)
            ' A new number first tries to load an existing customer with it, and the setter does
            ' nothing further when Fetch finds one. Only when no customer has the number does the
            ' object switch to a new customer with it. Assigning the current number again has no
            ' effect.
            If mCustomerNo <> Value AndAlso Not Fetch("CustomerNo=" & Value) Then
                ' With DenyCreate set, an unknown number is an error instead of the start of a new
                ' customer.
                If DenyCreate Then
                    Throw New WarningException(String.Format("Kunde {0} ikke funnet", Value))
                End If
                ' A loaded customer (mID not 0) is cleared first. Typing an unknown number on an
                ' existing record therefore starts a blank new record rather than renumbering it;
                ' NewCustomerNo is the way to renumber.
                If mID <> 0 Then
                    Clear()
                End If
                ChangeProperty(mCustomerNo, Value)
                ' Revalidates because the number-zero rule depends on this value.
                ValidateMe()
                OnPropertyChange("CustomerNo")
            End If
        End Set
    End Property

''' <summary>
''' Holds only the requested number. Nothing is checked until SaveMe, which refuses a number that
''' another customer already uses.
''' </summary>
<ALTALIOAttribute(PropertyType.readWrite, "", 70, "Nytt kundenr")> _
Public Property NewCustomerNo() As Integer
        Get
            Return mNewCustomerNo
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mNewCustomerNo, Value) Then
                OnPropertyChange("NewCustomerNo")
            End If
        End Set
    End Property

<ALTALIOAttribute(PropertyType.readWrite, "", 180, "Kundenavn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Validating setters rerun ValidateMe before raising PropertyChange, so the Error text
            ' already matches the new value when bound views react.
            If ChangeProperty(mName, Value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 150, "Postadresse")> _
    Public Property MailingAddress() As String
        Get
            Return mMailingAddress
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mMailingAddress, Value) Then
                OnPropertyChange("MailingAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 150, "Postadresse 2")> _
    Public Property MailingAddress2() As String
        Get
            Return mMailingAddress2
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mMailingAddress2, Value) Then
                OnPropertyChange("MailingAddress2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 50, "Postnr")> _
    Public Property MailingZip() As String
        Get
            Return mMailingZip
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mMailingZip, Value) Then
                OnPropertyChange("MailingZip")
                ' After a change, the postal code is looked up and MailingCity is filled from its
                ' post office. An unknown code leaves the city unchanged.
                Dim PostalCode As New PostalCode
                ' Single quotes are doubled so the code can sit inside the SQL literal, and the
                ' zip is trimmed first. For example, ' 0150' is searched as '0150'.
                If PostalCode.Fetch("PostalCode='" & mMailingZip.Trim().Replace("'", "''") & "'") Then
                    ' Assigned through the property, so MailingCity raises its own PropertyChange.
                    MailingCity = PostalCode.PostOffice
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Poststed")> _
    Public Property MailingCity() As String
        Get
            Return mMailingCity
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mMailingCity, Value) Then
                OnPropertyChange("MailingCity")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 150, "Besøksadresse")> _
    Public Property VisitingAddress() As String
        Get
            Return mVisitingAddress
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mVisitingAddress, Value) Then
                OnPropertyChange("VisitingAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Besøks postnr")> _
    Public Property VisitingZip() As String
        Get
            Return mVisitingZip
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mVisitingZip, Value) Then
                OnPropertyChange("VisitingZip")
                Dim PostalCode As New PostalCode
                ' Same postal-code lookup as MailingZip, filling VisitingCity instead.
                If PostalCode.Fetch("PostalCode='" & mVisitingZip.Trim().Replace("'", "''") & "'") Then
                    VisitingCity = PostalCode.PostOffice
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Besøks sted")>
    Public Property VisitingCity() As String
        Get
            Return mVisitingCity
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mVisitingCity, Value) Then
                OnPropertyChange("VisitingCity")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 40, "Mva pliktig")>
    Public Property VatTax() As Boolean
        Get
            Return mVatTax
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mVatTax, Value) Then
                ValidateMe()
                OnPropertyChange("VatTax")
            End If
        End Set
    End Property


<ALTALIOAttribute(PropertyType.readWrite, "", 70, "Autonr")> _
    Public Property AutoNewNo() As Boolean
        Get
            Return mAutoNewNo
        End Get
        Set(ByVal Value As Boolean)
            ' Compared and assigned directly rather than through ChangeProperty. ValidateMe runs
            ' because the CustomerNo rule depends on this flag.
            If mAutoNewNo <> Value Then
                mAutoNewNo = Value
                ValidateMe()
                OnPropertyChange("AutoNewNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Betalings bet.")> _
    Public ReadOnly Property PaymentTerm() As PaymentTerm
        Get
            ' Built on first read from mPaymentTermID. The handler makes a later change of the
            ' term's ID mark this customer as changed.
            If mPaymentTerm Is Nothing Then
                mPaymentTerm = New PaymentTerm(mPaymentTermID)
                AddHandler mPaymentTerm.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mPaymentTerm
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Telefon")> _
    Public Property Telephone() As String
        Get
            Return mTelephone
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mTelephone, Value) Then
                OnPropertyChange("Telephone")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Telefaks")> _
    Public Property Telefax() As String
        Get
            Return mTelefax
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mTelefax, Value) Then
                OnPropertyChange("Telefax")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "E-post")> _
    Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal Value As String)
            ' The value is passed through PELLANOR.Tools.RemoveUsStxCharacters before comparison. A
            ' string that differs from the current one only in the removed characters therefore
            ' counts as no change.
            If ChangeProperty(mEmail, PELLANOR.Tools.RemoveUsStxCharacters(Value)) Then
                OnPropertyChange("Email")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Kontaktperson")> _
    Public Property Contact() As String
        Get
            Return mContact
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mContact, Value) Then
                OnPropertyChange("Contact")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Kontaktperson ut på faktura")>
    Public Property ContactOnInvoice() As Boolean
        Get
            Return mContactOnInvoice
        End Get
        Set(ByVal Value As Boolean)
            If (ChangeProperty(mContactOnInvoice, Value)) Then
                OnPropertyChange("ContactOnInvoice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 150, "Notater")> _
    Public Property Notes() As String
        Get
            Return mNotes
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mNotes, Value) Then
                OnPropertyChange("Notes")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 150, "Info")> _
    Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mInfo, Value) Then
                OnPropertyChange("Info")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Kundegruppe")> _
    Public ReadOnly Property CustomerGroup() As CustomerGroup
        Get
            If mCustomerGroup Is Nothing Then
                mCustomerGroup = New CustomerGroup(mCustomerGroupID)
                ' SetDenyCreate(True) is applied to both customer group objects; the other linked
                ' objects are built without it.
                mCustomerGroup.SetDenyCreate(True)
                AddHandler mCustomerGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCustomerGroup
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Kundegruppe2")> _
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

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Leveringsmåte")> _
    Public ReadOnly Property ShippingMethod() As ShippingMethod
        Get
            If mShippingMethod Is Nothing Then
                mShippingMethod = New ShippingMethod(mShippingMethodId)
                AddHandler mShippingMethod.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mShippingMethod
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Kundeansvarlig")>
    Public ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeId)
                AddHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Samlefaktura")>
    Public Property GroupInvoice() As Boolean
        Get
            Return mGroupInvoice
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mGroupInvoice, Value) Then
                ' Revalidates because ValidateMe rejects group invoicing together with EHF
                ' invoicing.
                ValidateMe()
                OnPropertyChange("GroupInvoice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Fakturagebyr")> _
    Public Property InvoiceFee() As Boolean
        Get
            Return mInvoiceFee
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mInvoiceFee, Value) Then
                OnPropertyChange("InvoiceFee")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Fakturalayout")>
    Public Property InvoiceLayout() As DRANEVEX.InvoiceLayout
        Get
            Return mInvoiceLayout
        End Get
        Set(ByVal Value As DRANEVEX.InvoiceLayout)
            If ChangeProperty(mInvoiceLayout, Value) Then
                OnPropertyChange("InvoiceLayout")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Ønsket språk")>
    Public Property Language() As DRANEVEX.InvoiceLanguage
        Get
            Return mLanguage
        End Get
        Set(ByVal Value As DRANEVEX.InvoiceLanguage)
            If ChangeProperty(mLanguage, Value) Then
                OnPropertyChange("Language")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Priser ink. mva på faktura")>
    Public Property InvoiceWithVat() As Boolean
        Get
            Return mInvoiceWithVat
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mInvoiceWithVat, Value) Then
                OnPropertyChange("InvoiceWithVat")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Land")> _
    Public ReadOnly Property MailingCountry() As Country
        Get
            If mMailingCountry Is Nothing Then
                mMailingCountry = New Country(mMailingCountryId)
                AddHandler mMailingCountry.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mMailingCountry
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Telefon2")> _
    Public Property Phone() As String
        Get
            Return mPhone
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mPhone, Value) Then
                OnPropertyChange("Phone")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Org.nr.")> _
    Public Property CompanyNo() As String
        Get
            Return mCompanyNo
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mCompanyNo, Value) Then
                ' Revalidates because EHF invoicing requires a company number with at least nine
                ' digits.
                ValidateMe()
                OnPropertyChange("CompanyNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Org.nr. (kun tall)")>
    Public ReadOnly Property CompanyNoOnlyDigits() As String
        Get
            ' Digit-only form from UBL.GetOnlyDigits. ValidateMe and CheckDuplicateField compare
            ' company numbers in this same form.
            Return UBL.GetOnlyDigits(mCompanyNo)
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "E-Referanse")> _
    Public Property ElectronicInvoiceRef() As String
        Get
            Return mElectronicInvoiceRef
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mElectronicInvoiceRef, Value) Then
                OnPropertyChange("ElectronicInvoiceRef")
            End If
        End Set
    End Property

<ALTALIOAttribute(PropertyType.readWrite, "", 50, "Samlefaktura uten linjer")> _
    Public Property GroupInvoiceWithoutLines() As Boolean
        Get
            Return mGroupInvoiceWithoutLines
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mGroupInvoiceWithoutLines, Value) Then
                OnPropertyChange("GroupInvoiceWithoutLines")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Unnta fra statistikk")>
    Public Property ExcludeTurnover() As Boolean
        Get
            Return mExcludeTurnover
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mExcludeTurnover, Value) Then
                OnPropertyChange("ExcludeTurnover")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 80, "Intern avdeling")> _
    Public ReadOnly Property InternalDepartment() As Department
        Get
            If mInternalDepartment Is Nothing Then
                mInternalDepartment = New Department(mInternalDepartmentID)
                AddHandler mInternalDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mInternalDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Intern konto")> _
    Public Property InternalAccount() As Integer
        Get
            Return mInternalAccount
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mInternalAccount, Value) Then
                ValidateMe()
                OnPropertyChange("InternalAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Post.konto")>
    Public Property PostingAccount() As Integer
        Get
            Return mPostingAccount
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mPostingAccount, Value) Then
                OnPropertyChange("PostingAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Post.alt.konto")>
    Public Property PostingAccount2() As Integer
        Get
            Return mPostingAccount2
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mPostingAccount2, Value) Then
                OnPropertyChange("PostingAccount2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Post.fri.konto")>
    Public Property PostingFreeAccount() As Integer
        Get
            Return mPostingFreeAccount
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mPostingFreeAccount, Value) Then
                OnPropertyChange("PostingFreeAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Post.extra.konto")>
    Public Property PostingExtraAccount() As Integer
        Get
            Return mPostingExtraAccount
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mPostingExtraAccount, Value) Then
                OnPropertyChange("PostingExtraAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Valuta")>
    Public ReadOnly Property Currency() As Currency
        Get
            If mCurrency Is Nothing Then
                mCurrency = New Currency(mCurrencyID)
                AddHandler mCurrency.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCurrency
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 60, "Avdeling")>
    Public ReadOnly Property Department() As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = New Department(mDepartmentID)
                AddHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 50, "Prosjekt")>
    Public ReadOnly Property Project() As Project
        Get
            If mProject Is Nothing Then
                mProject = New Project(mProjectID)
                AddHandler mProject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mProject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 60, "Objekt")>
    Public ReadOnly Property AcObject() As AcObject
        Get
            If mAcObject Is Nothing Then
                mAcObject = New AcObject(mAcObjectID)
                AddHandler mAcObject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mAcObject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 60, "Ordremal")>
    Public ReadOnly Property OrderTemplate() As OrderTemplate
        Get
            If mOrderTemplate Is Nothing Then
                mOrderTemplate = New OrderTemplate(mOrderTemplateID)
                AddHandler mOrderTemplate.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mOrderTemplate
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 60, "Samtykke SMS")>
    Public Property SmsMarketingConsent() As Boolean
        Get
            Return mSmsMarketingConsent
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mSmsMarketingConsent, Value) Then
                OnPropertyChange("SmsMarketingConsent")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 60, "Samtykke e-post")>
    Public Property EmailMarketingConsent() As Boolean
        Get
            Return mEmailMarketingConsent
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mEmailMarketingConsent, Value) Then
                OnPropertyChange("EmailMarketingConsent")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "E-post2")>
    Public Property Email2() As String
        Get
            Return mEmail2
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mEmail2, PELLANOR.Tools.RemoveUsStxCharacters(Value)) Then
                OnPropertyChange("Email2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.objectRef, "", 100, "Faktureres kunde")> _
    Public ReadOnly Property InvoiceCustomer() As Customer
        Get
            If mInvoiceCustomer Is Nothing Then
                ' Another Customer, built through the ID constructor. An ID of 0 yields a blank
                ' customer.
                mInvoiceCustomer = New Customer(mInvoiceCustomerID)
                AddHandler mInvoiceCustomer.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mInvoiceCustomer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Vis notater i ordrereg")>
    Public Property ShowNotes() As Boolean
        Get
            Return mShowNotes
        End Get
        Set(value As Boolean)
            If ChangeProperty(mShowNotes, value) Then
                OnPropertyChange("ShowNotes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' GetList and Fill return only rows with status 0 or null, unless the filter itself mentions
    ''' status.
    ''' </summary>
    Public Property Status As ActivePassivEnum Implements IActivePassive.Status
        Get
            Return mStatus
        End Get
        Set(value As ActivePassivEnum)
            If ChangeProperty(mStatus, value) Then
                OnPropertyChange("Status")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Bilde")>
    Public Property Image() As Image
        Get
            ' Loaded lazily, and only for a saved customer (ID above 0). mImageFetched stops a
            ' missing picture from being queried again.
            If mImage Is Nothing AndAlso Not mImageFetched AndAlso ID > 0 Then
                GetImage()
            End If
            Return mImage
        End Get
        Set(ByVal Value As Image)
            ' Any assignment, even the same image or Nothing, marks the customer and image as
            ' changed so that SaveMe writes the Picture column. Assigning Nothing clears the
            ' picture in the database.
            mImage = Value
            mImageChanged = True
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Changed)
            OnPropertyChange("Image")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Kjønn")>
    Public Property Gender() As DRANEVEX.Gender
        Get
            Return mGender
        End Get
        Set(ByVal Value As DRANEVEX.Gender)
            If ChangeProperty(mGender, Value) Then
                OnPropertyChange("Gender")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Fødselsdag")>
    Public Property Birthdate() As DateTime?
        Get
            Return mBirthdate
        End Get
        Set(ByVal Value As DateTime?)
            If ChangeProperty(mBirthdate, Value) Then
                OnPropertyChange("Birthdate")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 50, "Factoring")> _
    Public Property Factoring() As Boolean
        Get
            Return mFactoring
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mFactoring, Value) Then
                OnPropertyChange("Factoring")
            End If
        End Set
    End Property

<ALTALIOAttribute(PropertyType.readWrite, "", 50, "Sett ordrens lev.adr til besøksadr.")> _
    Public Property VisitingAdrAsOrderDeliveryAdr() As Boolean
        Get
            Return mVisitingAdrAsOrderDeliveryAdr
        End Get
        Set(value As Boolean)
            If ChangeProperty(mVisitingAdrAsOrderDeliveryAdr, value) Then
                OnPropertyChange("VisitingAdrAsOrderDeliveryAdr")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Faktura e-post")>
    Public Property InvoiceEmail() As String
        Get
            Return mInvoiceEmail
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mInvoiceEmail, PELLANOR.Tools.RemoveUsStxCharacters(Value)) Then
                OnPropertyChange("InvoiceEmail")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Beskjed ved neste faktura")> _
    Public Property InvoiceMessage() As String
        Get
            Return mInvoiceMessage
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mInvoiceMessage, Value) Then
                OnPropertyChange("InvoiceMessage")
            End If
        End Set
    End Property

<ALTALIOAttribute(PropertyType.readWrite, "", 100, "EHF-faktura")>
    Public Property EHFInvoice() As Boolean
        Get
            Return mEHFInvoice
        End Get
        Set(value As Boolean)
            If ChangeProperty(mEHFInvoice, value) Then
                ' Revalidates because turning EHF on adds the group-invoice and company-number
                ' rules, and turning it off removes them.
                ValidateMe()
                OnPropertyChange("EHFInvoice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Webshop kundeId")>
    Public ReadOnly Property WebshopCustomerId As Integer
        Get
            ' Read-only; SetWebshopCustomerId changes the value.
            Return mWebShopCustomerId
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Ingen purring")>
    Public Property ExcludeReminders() As Boolean
        Get
            Return mExcludeReminders
        End Get
        Set(value As Boolean)
            If (ChangeProperty(mExcludeReminders, value)) Then
                OnPropertyChange("ExcludeReminders")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Kredittgrense")>
    Public Property CreditLimit() As Integer
        Get
            Return mCreditLimit
        End Get
        Set(value As Integer)
            ' Only a positive limit that differs from the current one is checked against open
            ' orders. Zero or a negative value is accepted without a query.
            If value <> mCreditLimit AndAlso value > 0 Then
                ' Balance of this customer's open orders from GetBalanceOfOrders. For example,
                ' with 12500 outstanding, setting 10000 throws and keeps the old limit, while
                ' 15000 is accepted.
                Dim balance = GetBalanceOfOrders(Me.ID)
                If balance > value Then
                    Throw New WarningException("Kan ikke sette kredittgrensen mindre enn åpne ordre pr dags dato (" & balance & ")")
                End If
            End If
            If ChangeProperty(mCreditLimit, value) Then
                OnPropertyChange("CreditLimit")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Antall brev")>
    Public Property NoOfReminders() As Integer
        Get
            Return mNoOfReminders
        End Get
        Set(value As Integer)
            If (ChangeProperty(mNoOfReminders, value)) Then
                OnPropertyChange("NoOfReminders")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "E-postsporing")>
    Public Property EmailTracking() As Boolean
        Get
            Return mEmailTracking
        End Get
        Set(value As Boolean)
            If (ChangeProperty(mEmailTracking, value)) Then
                OnPropertyChange("EmailTracking")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 80, "Purre e-postsporing")>
    Public Property ReminderEmailTracking() As Boolean
        Get
            Return mReminderEmailTracking
        End Get
        Set(value As Boolean)
            If (ChangeProperty(mReminderEmailTracking, value)) Then
                OnPropertyChange("ReminderEmailTracking")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Gln")> _
    Public Property Gln() As String
        Get
            Return mGln
        End Get
        Set(value As String)
            If ChangeProperty(mGln, value) Then
                OnPropertyChange("Gln")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Purre e-post")>
    Public Property ReminderEmail() As String
        Get
            Return mReminderEmail
        End Get
        Set(value As String)
            If (ChangeProperty(mReminderEmail, PELLANOR.Tools.RemoveUsStxCharacters(value))) Then
                OnPropertyChange("ReminderEmail")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.readWrite, "", 100, "Avtalegiro")>
    Public Property DirectDebit As DirectDebitMode
        Get
            ' Stored as an integer column. FillFromReader reads it with GetInt32 and no null
            ' fallback.
            Return mDirectDebit
        End Get
        Set(value As DirectDebitMode)
            If (ChangeProperty(mDirectDebit, value)) Then
                OnPropertyChange("DirectDebit")
            End If
        End Set
    End Property

#Region "Methods"
    ''' <summary>
    ''' Lets callers set the otherwise read-only webshop id, with the same change tracking and
    ''' notification as a property setter.
    ''' </summary>
    Public Sub SetWebshopCustomerId(value As Integer)
        If ChangeProperty(mWebShopCustomerId, value) Then
            OnPropertyChange("WebshopCustomerId")
        End If
    End Sub

    ''' <summary>
    ''' True when the customer has at least one order of ordertype 2 whose invoice number is null or
    ''' 0. An unsaved customer (mID 0) returns False without a query.
    ''' </summary>
    Public Function HasCreditOrders() As Boolean
        If mID = 0 Then
            Return False
        End If
        Dim retval As Boolean
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            ' EXISTS stops at the first matching order, and the CASE turns the result into 1 or 0,
            ' which CBool maps to True or False.
            Using com As New SqlClient.SqlCommand("select case when exists (select * from orders where CustomerID=" & mID & " and ordertype=2 and (InvoiceNo is null or InvoiceNo=0)) then 1 else 0 end", cn)
                cn.Open()
                retval = CBool(com.ExecuteScalar)
            End Using
        End Using
        Return retval
    End Function

    ''' <summary>
    ''' Reads the Picture column on the shared SqlCon, opening it only if it is closed and closing
    ''' it afterwards. A null column leaves mImage as it was.
    ''' </summary>
    Protected Sub GetImage()
        Dim c As SqlClient.SqlCommand = SqlCon.CreateCommand()
        c.Parameters.AddWithValue("CustomerID", mID)
        c.CommandText = "Select Picture from customers where CustomerID=@CustomerID"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim r As Object = c.ExecuteScalar
        If Not IsDBNull(r) Then
            Dim filebytes() As Byte = CType(r, Byte())
            Dim s As New System.IO.MemoryStream(filebytes)
            ' The MemoryStream is left open because an Image created by Image.FromStream needs its
            ' source stream for as long as the image is in use.
            mImage = Image.FromStream(s, True)
        End If
        SqlCon.Close()
        ' Both flags are set even when no picture exists, so the Image getter does not query
        ' again.
        mImageFetched = True
        mImageChanged = False
    End Sub


    ''' <summary>
    ''' Writes mImage to the Picture column of the row with mID. It needs the ID an insert assigns,
    ''' which is why SaveMe calls it only after the row write.
    ''' </summary>
    Protected Sub SaveImage()
        Dim c As SqlClient.SqlCommand = SqlCon.CreateCommand()
        c.Parameters.AddWithValue("CustomerID", mID)
        c.Parameters.Add("Picture", SqlDbType.Image)
        If mImage Is Nothing Then
            c.Parameters("Picture").Value = DBNull.Value
        Else
            ' Nothing is stored as DBNull. An image is passed through
            ' Tools.ResizeImageAndReturnByteArray with 1000 by 1000 before storage.
            c.Parameters("Picture").Value = Tools.ResizeImageAndReturnByteArray(mImage, 1000, 1000, True, False)
        End If
        c.CommandText = "update customers set picture=@picture where CustomerID=@CustomerID"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        c.ExecuteNonQuery()
        SqlCon.Close()
        mImageFetched = True
        mImageChanged = False
    End Sub

    ''' <summary>
    ''' Deletes the row and then announces it through SharedDelete. A delete blocked by a reference
    ''' from another table becomes a readable warning.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim c As SqlClient.SqlCommand = SqlCon.CreateCommand()
        c.Parameters.AddWithValue("CustomerID", mID)
        c.CommandText = "delete from Customers where CustomerID=@CustomerID"
        Try
            c.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error number. The message names the customer
            ' number and the table, which Database.GetTableNameFromError takes from the error
            ' text.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mCustomerNo, Database.GetTableNameFromError(ex.Message)))
            Else
                ' Other SQL errors are rethrown unchanged; the Finally still closes the
                ' connection.
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
        Try
            ' Reached only when the delete succeeded, since a failed delete has already thrown.
            RaiseEvent SharedDelete(Me, New DeletedEventArgs)
        Catch ex As Exception
            '(v3.1) no exception handling to avoid a buch of checks 
        End Try
    End Sub

    ''' <summary>
    ''' Fills a SmartList with instances of ObjectBase that matches the Filter
    ''' </summary>
    ''' <param name="SqlReader">Contains the returned records from a query</param>
    ''' <param name="Filter">Must be formatted as a valid sql WHERE statement</param>
    Public Overloads Overrides Function Fill(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        ' Adds a default active-only condition. For example, "Name like 'A%'" becomes "(status is
        ' null or status=0) and (Name like 'A%')", and an empty filter becomes the status test
        ' alone.
        If Filter <> "" Then
            ' The test is a case-insensitive substring match. Any filter text containing "status",
            ' whether in a column name or in a value, turns off the default.
            If Not Filter.ToLower.Contains("status") Then 'Assume active if not filtering for status
                Filter = "(status is null or status=0) and (" & Filter & ")"
            End If
        Else
            Filter = "status is null or status=0"
        End If
        ' The base Fill runs with the adjusted filter.
        Return MyBase.Fill(SqlReader, Filter)
    End Function

    ''' <summary>
    ''' Loads all matching customers in one query, with the same active-only default as Fill. It
    ''' then attaches a payment term, customer group and second customer group to each customer,
    ''' either from an existing cache or, for large lists, from a cache filled just for this call.
    ''' </summary>
    Public Shared Function GetList(ByVal Filter As String) As List(Of Customer)
        If Not String.IsNullOrEmpty(Filter) Then
            If Not Filter.ToLower.Contains("status") Then 'Assume active if not filtering for status
                Filter = "(status=0 or status is null) and (" & Filter & ")"
            End If
        Else
            Filter = "status=0 or status is null"
        End If
        Dim retval As New List(Of Customer)
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using cm As New SqlClient.SqlCommand(BaseSQL, cn)
                cm.CommandTimeout = 120
                If Not String.IsNullOrEmpty(Filter) Then
                    cm.CommandText &= " where " & Filter
                End If
                cn.Open()
                Using reader As SqlClient.SqlDataReader = cm.ExecuteReader
                    Do While reader.Read
                        ' Reader constructor: each row is taken as valid, and no linked object is
                        ' built yet.
                        retval.Add(New Customer(reader))
                    Loop
                End Using
            End Using
        End Using
        ' A cache defined by the caller is used for any list size and is left in place afterwards.
        If Cache(Of PaymentTerm).IsDefined Then
            For Each c In retval
                c.mPaymentTerm = New PaymentTerm(Cache(Of PaymentTerm).GetID(c.mPaymentTermID))
                AddHandler c.mPaymentTerm.IdChanged, AddressOf c.LinkedIdChanged
            Next
        ElseIf retval.Count > DbStatistics.GetThreshold(GetType(Customer), 5000) Then
            Try
                ' The SmartList(Of PaymentTerm)(True) supplies the entries for the temporary
                ' cache.
                Cache(Of PaymentTerm).FillCache(New SmartList(Of PaymentTerm)(True))
                For Each c In retval
                    c.mPaymentTerm = New PaymentTerm(Cache(Of PaymentTerm).GetID(c.mPaymentTermID))
                    AddHandler c.mPaymentTerm.IdChanged, AddressOf c.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                ' The temporary cache is cleared in Finally, on success or failure, so it never
                ' outlives this call.
                Cache(Of PaymentTerm).ClearCache()
            End Try
        End If
        ' Same choice for customer groups: use an existing cache, or fill a temporary one for
        ' lists above the threshold.
        If Cache(Of CustomerGroup).IsDefined Then
            For Each c In retval
                c.mCustomerGroup = New CustomerGroup(Cache(Of CustomerGroup).GetID(c.mCustomerGroupID))
                AddHandler c.mCustomerGroup.IdChanged, AddressOf c.LinkedIdChanged
            Next
        ElseIf retval.Count > DbStatistics.GetThreshold(GetType(Customer), 5000) Then
            Try
                Cache(Of CustomerGroup).FillCache(New SmartList(Of CustomerGroup)(True))
                For Each c In retval
                    c.mCustomerGroup = New CustomerGroup(Cache(Of CustomerGroup).GetID(c.mCustomerGroupID))
                    AddHandler c.mCustomerGroup.IdChanged, AddressOf c.LinkedIdChanged
                Next

            Catch ex As Exception
                Throw
            Finally
                Cache(Of CustomerGroup).ClearCache()
            End Try
        End If
        ' The same again for second customer groups. Shipping methods, countries and the other
        ' links are not preloaded here and are built lazily.
        If Cache(Of CustomerGroup2).IsDefined Then
            For Each c As Customer In retval
                c.mCustomerGroup2 = New CustomerGroup2(Cache(Of CustomerGroup2).GetID(c.mCustomerGroup2ID))
                AddHandler c.mCustomerGroup2.IdChanged, AddressOf c.LinkedIdChanged
            Next
        ElseIf retval.Count > DbStatistics.GetThreshold(GetType(Customer), 5000) Then
            Try
                Cache(Of CustomerGroup2).FillCache(New SmartList(Of CustomerGroup2)(True))
                For Each c As Customer In retval
                    c.mCustomerGroup2 = New CustomerGroup2(Cache(Of CustomerGroup2).GetID(c.mCustomerGroup2ID))
                    AddHandler c.mCustomerGroup2.IdChanged, AddressOf c.LinkedIdChanged
                Next

            Catch ex As Exception
                Throw
            Finally
                Cache(Of CustomerGroup2).ClearCache()
            End Try
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Copies one row into the fields, in BaseSQL column order, without raising change events.
    ''' Validation and notification are left to the callers.
    ''' </summary>
    Protected Sub FillFromReader(ByVal SqlReader As SqlClient.SqlDataReader)
        ' CustomerID is read without a null fallback. For the other columns, IsNull is given the
        ' value to use when the column is null.
        mID = SqlReader(0)
        mCustomerNo = IsNull(SqlReader(1), 0)
        mName = IsNull(SqlReader(2), String.Empty)
        mMailingAddress = IsNull(SqlReader(3), String.Empty)
        mMailingZip = IsNull(SqlReader(4), String.Empty)
        mMailingCity = IsNull(SqlReader(5), String.Empty)
        mVisitingAddress = IsNull(SqlReader(6), String.Empty)
        mVisitingZip = IsNull(SqlReader(7), String.Empty)
        mVisitingCity = IsNull(SqlReader(8), String.Empty)
        ' A null VatTax column reads as True, the same default that InitMe and ClearMe set.
        mVatTax = IsNull(SqlReader(9), True)
        mPaymentTermID = IsNull(SqlReader(10), 0)
        mTelephone = IsNull(SqlReader(11), String.Empty)
        mTelefax = IsNull(SqlReader(12), String.Empty)
        mEmail = IsNull(SqlReader(13), String.Empty)
        mContact = IsNull(SqlReader(14), String.Empty)
        mNotes = IsNull(SqlReader(15), String.Empty)
        mCustomerGroupID = IsNull(SqlReader(16), 0)
        mContactOnInvoice = IsNull(SqlReader(17), False)
        ' Kept as the raw value and sent back unchanged in the update's RowVersion check.
        mRowVersion = SqlReader(18)
        mGroupInvoice = IsNull(SqlReader(19), False)
        mInvoiceFee = IsNull(SqlReader(20), False)
        mInvoiceLayout = IsNull(SqlReader(21), InvoiceLayout.NoGiro)
        mMailingCountryId = IsNull(SqlReader(22), 0)
        mPhone = IsNull(SqlReader(23), String.Empty)
        mCompanyNo = IsNull(SqlReader(24), String.Empty)
        mMailingAddress2 = IsNull(SqlReader(25), String.Empty)
        mElectronicInvoiceRef = IsNull(SqlReader(26), String.Empty)
        mGroupInvoiceWithoutLines = IsNull(SqlReader(27), False)
        mExcludeTurnover = IsNull(SqlReader(28), False)
        mInternalDepartmentID = IsNull(SqlReader(29), 0)
        mInternalAccount = IsNull(SqlReader(30), 0)
        mCurrencyID = IsNull(SqlReader(31), 0)
        mDepartmentID = IsNull(SqlReader(32), 0)
        mProjectID = IsNull(SqlReader(33), 0)
        mAcObjectID = IsNull(SqlReader(34), 0)
        mSmsMarketingConsent = IsNull(SqlReader(35), False)
        mEmailMarketingConsent = IsNull(SqlReader(36), False)
        mEmail2 = IsNull(SqlReader(37), String.Empty)
        mInvoiceCustomerID = IsNull(SqlReader(38), 0)
        mShowNotes = IsNull(SqlReader(39), False)
        mStatus = IsNull(SqlReader(40), ActivePassivEnum.Active)
        mOrderTemplateID = IsNull(SqlReader(41), 0)
        mGender = IsNull(SqlReader(42), Gender.NotSpecified)
        ' A null birth date stays Nothing.
        mBirthdate = IsNull(SqlReader(43), Nothing)
        mFactoring = IsNull(SqlReader(44), False)
        mVisitingAdrAsOrderDeliveryAdr = IsNull(SqlReader(45), False)
        mEmployeeId = IsNull(SqlReader(46), 0)
        mInvoiceEmail = IsNull(SqlReader(47), String.Empty)
        mInvoiceMessage = IsNull(SqlReader(48), String.Empty)
        mLanguage = IsNull(SqlReader(49), InvoiceLanguage.RegionalInfo)
        mEHFInvoice = IsNull(SqlReader(50), False)
        mWebShopCustomerId = IsNull(SqlReader(51), 0)
        mExcludeReminders = IsNull(SqlReader(52), False)
        mNoOfReminders = IsNull(SqlReader(53), 0)
        mCreditLimit = IsNull(SqlReader(54), 0)
        mEmailTracking = IsNull(SqlReader(55), False)
        mPostingAccount = IsNull(SqlReader(56), 0)
        mPostingAccount2 = IsNull(SqlReader(57), 0)
        mPostingFreeAccount = IsNull(SqlReader(58), 0)
        mPostingExtraAccount = IsNull(SqlReader(59), 0)
        mGln = IsNull(SqlReader(60), String.Empty)
        mInfo = IsNull(SqlReader(61), String.Empty)
        mCustomerGroup2ID = IsNull(SqlReader(62), 0)
        mShippingMethodId = IsNull(SqlReader(63), 0)
        mReminderEmail = IsNull(SqlReader(64), String.Empty)
        mReminderEmailTracking = IsNull(SqlReader(65), False)
        ' The last two columns are read with typed getters and no null fallback, so they must hold
        ' non-null values in the database.
        mInvoiceWithVat = SqlReader.GetBoolean(66)
        mDirectDebit = DirectCast(SqlReader.GetInt32(67), DirectDebitMode)
    End Sub

    ''' <summary>
    ''' Loads the first row matching Filter into this object. When no reader is passed, it opens one
    ''' over BaseSQL on SqlCon with CommandBehavior.CloseConnection, so closing the reader also
    ''' closes the connection. It returns False, after closing the reader, when no row matches, and
    ''' the fields are then left as they were.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim c As SqlClient.SqlCommand = SqlCon.CreateCommand()
            c.CommandText = BaseSQL
            If Filter <> "" Then
                c.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            c.CommandTimeout = 60
            SqlReader = c.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Remembered so that OnIdChanged fires further down only when a different row was loaded.
        Dim oldID = mID
        If SqlReader.Read Then
            FillFromReader(SqlReader)
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Change notification is switched off while linked objects are updated, so bound views
            ' get one notification at the end.
            SetRaisePropertyChanged(False)
            ' Linked objects already built are pointed at the new IDs instead of being replaced,
            ' so their event subscriptions survive the reload.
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
            ' A picture from the previously loaded customer is dropped and the flags reset, so
            ' Image fetches the new customer's picture on its next read.
            If mImage IsNot Nothing Then
                mImage = Nothing
            End If
            mImageChanged = False
            mImageFetched = False
            ' Reset after the linked IDs are reassigned, because each reassignment can reach
            ' LinkedIdChanged, which marks the customer as changed.
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.NoChange)
            ValidateMe()
            ' IdChanged fires only when a different customer was loaded, not when the same row is
            ' refreshed.
            If oldID <> mID Then
                OnIdChanged()
            End If
            SetRaisePropertyChanged(True)
            ' An empty property name signals to bound views that every property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No matching row: the reader is closed and the current values are kept.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the customer when IsValid; an invalid customer throws with the mError text. The steps
    ''' run in this order: apply a requested renumbering, bind all values, insert or update, write
    ''' the image if it changed, close the connection, reset NewCustomerNo, and finally raise
    ''' SharedSaved.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim c As SqlClient.SqlCommand = SqlCon.CreateCommand()
            Dim NoChangeError As Boolean
            ' Renumbering example: CustomerNo 1005 with NewCustomerNo 2005 is refused when 2005
            ' already exists. Otherwise mCustomerNo becomes 2005 and the update below writes it.
            If mNewCustomerNo <> 0 AndAlso mNewCustomerNo <> mCustomerNo Then
                Dim customer As New Customer
                If customer.Fetch("CustomerNo=" & mNewCustomerNo) Then
                    Throw New WarningException("Kunne ikke endre nr på " & mCustomerNo & " til " & mNewCustomerNo & vbNewLine & vbNewLine &
                                               "Nummeret eksisterer allerede")
                End If
                mCustomerNo = mNewCustomerNo
            End If
            c.Parameters.AddWithValue("CustomerNo", mCustomerNo)
            ' Size caps a string parameter: ADO.NET sends only the first 50 characters of a longer
            ' value, or 200 for the e-mail fields.
            c.Parameters.AddWithValue("Name", mName).Size = 50
            c.Parameters.AddWithValue("MailingAddress", mMailingAddress).Size = 50
            c.Parameters.AddWithValue("MailingZip", mMailingZip).Size = 50
            c.Parameters.AddWithValue("MailingCity", mMailingCity).Size = 50
            c.Parameters.AddWithValue("VisitingAddress", mVisitingAddress).Size = 50
            c.Parameters.AddWithValue("VisitingZip", mVisitingZip).Size = 50
            c.Parameters.AddWithValue("VisitingCity", mVisitingCity).Size = 50
            c.Parameters.AddWithValue("VatTax", mVatTax)
            ' For each reference column, IsNullIDDB is given both the linked object, which may be
            ' Nothing, and the stored ID.
            c.Parameters.AddWithValue("PaymentTermID", IsNullIDDB(mPaymentTerm, mPaymentTermID))
            c.Parameters.AddWithValue("Telephone", mTelephone).Size = 50
            c.Parameters.AddWithValue("Telefax", mTelefax).Size = 50
            c.Parameters.AddWithValue("Email", mEmail).Size = 200
            c.Parameters.AddWithValue("Contact", mContact).Size = 50
            c.Parameters.AddWithValue("Notes", mNotes)
            c.Parameters.AddWithValue("Info", mInfo)
            c.Parameters.AddWithValue("CustomerGroupID", IsNullIDDB(mCustomerGroup, mCustomerGroupID))
            c.Parameters.AddWithValue("CustomerGroup2ID", IsNullIDDB(mCustomerGroup2, mCustomerGroup2ID))
            c.Parameters.AddWithValue("ShippingMethodId", IsNullIDDB(mShippingMethod, mShippingMethodId))
            c.Parameters.AddWithValue("ContactOnInvoice", mContactOnInvoice)
            c.Parameters.AddWithValue("GroupInvoice", mGroupInvoice)
            c.Parameters.AddWithValue("InvoiceFee", mInvoiceFee)
            c.Parameters.AddWithValue("InvoiceLayout", mInvoiceLayout)
            c.Parameters.AddWithValue("MailingCountryId", IsNullIDDB(mMailingCountry, mMailingCountryId))
            c.Parameters.AddWithValue("Phone", mPhone).Size = 50
            c.Parameters.AddWithValue("CompanyNo", mCompanyNo).Size = 50
            c.Parameters.AddWithValue("MailingAddress2", mMailingAddress2).Size = 50
            c.Parameters.AddWithValue("ElectronicInvoiceRef", mElectronicInvoiceRef).Size = 50
            c.Parameters.AddWithValue("GroupInvoiceWithoutLines", mGroupInvoiceWithoutLines)
            c.Parameters.AddWithValue("ExcludeTurnover", mExcludeTurnover)
            c.Parameters.AddWithValue("AccountDepartmentID", IsNullIDDB(mInternalDepartment, mInternalDepartmentID))
            c.Parameters.AddWithValue("Account", mInternalAccount)
            c.Parameters.AddWithValue("CurrencyID", IsNullIDDB(mCurrency, mCurrencyID))
            c.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
            c.Parameters.AddWithValue("ProjectID", IsNullIDDB(mProject, mProjectID))
            c.Parameters.AddWithValue("AcObjectID", IsNullIDDB(mAcObject, mAcObjectID))
            c.Parameters.AddWithValue("SmsMarketingConsent", mSmsMarketingConsent)
            c.Parameters.AddWithValue("EmailMarketingConsent", mEmailMarketingConsent)
            c.Parameters.AddWithValue("Email2", mEmail2).Size = 200
            c.Parameters.AddWithValue("InvoiceCustomerID", IsNullIDDB(mInvoiceCustomer, mInvoiceCustomerID))
            c.Parameters.AddWithValue("ShowNotes", ShowNotes)
            c.Parameters.AddWithValue("Status", mStatus)
            c.Parameters.AddWithValue("OrderTemplateID", IsNullIDDB(mOrderTemplate, mOrderTemplateID))
            c.Parameters.AddWithValue("Gender", mGender)
            ' A birth date of Nothing is sent as DBNull.
            c.Parameters.AddWithValue("Birthdate", ObjectBase.NothingToDBNull(mBirthdate))
            c.Parameters.AddWithValue("Factoring", mFactoring)
            c.Parameters.AddWithValue("VisitingAdrAsOrderDeliveryAdr", mVisitingAdrAsOrderDeliveryAdr)
            c.Parameters.AddWithValue("EmployeeId", IsNullIDDB(mEmployee, mEmployeeId))
            c.Parameters.AddWithValue("InvoiceEmail", mInvoiceEmail).Size = 200
            c.Parameters.AddWithValue("InvoiceMessage", mInvoiceMessage)
            c.Parameters.AddWithValue("Language", mLanguage)
            c.Parameters.AddWithValue("EHFInvoice", mEHFInvoice)
            c.Parameters.AddWithValue("WebShopCustomerId", mWebShopCustomerId)
            c.Parameters.AddWithValue("ExcludeReminders", mExcludeReminders)
            c.Parameters.AddWithValue("NoOfReminders", mNoOfReminders)
            c.Parameters.AddWithValue("CreditLimit", mCreditLimit)
            c.Parameters.AddWithValue("EmailTracking", mEmailTracking)
            c.Parameters.AddWithValue("PostingAccount", mPostingAccount)
            c.Parameters.AddWithValue("PostingAccount2", mPostingAccount2)
            c.Parameters.AddWithValue("PostingFreeAccount", mPostingFreeAccount)
            c.Parameters.AddWithValue("PostingExtraAccount", mPostingExtraAccount)
            c.Parameters.AddWithValue("Gln", mGln)
            c.Parameters.AddWithValue("ReminderEmail", mReminderEmail)
            c.Parameters.AddWithValue("ReminderEmailTracking", mReminderEmailTracking)
            c.Parameters.AddWithValue("InvoiceWithVat", mInvoiceWithVat)
            c.Parameters.AddWithValue("DirectDebit", mDirectDebit)
            ' mID 0 means the row does not exist yet, so one of two inserts runs. Both return the
            ' new CustomerID, RowVersion and CustomerNo through OUTPUT.
            If mID = 0 Then
                If mAutoNewNo Then
                    ' Auto-numbering computes the number inside the statement. With Start 10000
                    ' and Stop 19999: a highest number of 10041 in the range gives 10042. No
                    ' number in the range gives 10000, since the aggregate over no rows yields one
                    ' NULL row. A highest number of 19999 gives 20000, which HAVING rejects, so
                    ' nothing is inserted.
                    c.CommandText = "Insert into Customers (Customerno, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, VatTax, PaymentTermID, Telephone, Telefax, Email, Contact, Notes, CustomerGroupID, ContactOnInvoice, GroupInvoice, InvoiceFee, InvoiceLayout, MailingCountryId, Phone, CompanyNo, MailingAddress2, ElectronicInvoiceRef, GroupInvoiceWithoutLines, ExcludeTurnover, AccountDepartmentID, Account, CurrencyID, DepartmentID, ProjectID, AcObjectID, SmsMarketingConsent, EmailMarketingConsent, Email2, InvoiceCustomerID, ShowNotes, Status, OrderTemplateID, Gender, Birthdate, Factoring, VisitingAdrAsOrderDeliveryAdr, EmployeeId, InvoiceEmail, InvoiceMessage, Language, EHFInvoice, WebShopCustomerId, ExcludeReminders, NoOfReminders, CreditLimit, EmailTracking, PostingAccount, PostingAccount2, PostingFreeAccount, PostingExtraAccount, Gln, Info, CustomerGroup2ID, ShippingMethodId, ReminderEmail, ReminderEmailTracking, InvoiceWithVat, DirectDebit) output inserted.CustomerID, inserted.RowVersion, inserted.CustomerNo select isnull(max(customerno)+1,@start), @Name, @MailingAddress, @MailingZip, @MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @VatTax, @PaymentTermID, @Telephone, @Telefax, @Email, @Contact, @Notes, @CustomerGroupID, @ContactOnInvoice, @GroupInvoice, @InvoiceFee, @InvoiceLayout, @MailingCountryId, @Phone, @CompanyNo, @MailingAddress2, @ElectronicInvoiceRef, @GroupInvoiceWithoutLines, @ExcludeTurnover, @AccountDepartmentID, @Account, @CurrencyID, @DepartmentID, @ProjectID, @AcObjectID, @SmsMarketingConsent, @EmailMarketingConsent, @Email2, @InvoiceCustomerID, @ShowNotes, @Status, @OrderTemplateID, @Gender, @Birthdate, @Factoring, @VisitingAdrAsOrderDeliveryAdr, @EmployeeId, @InvoiceEmail, @InvoiceMessage, @Language, @EHFInvoice, @WebShopCustomerId, @ExcludeReminders, @NoOfReminders, @CreditLimit, @EmailTracking, @PostingAccount, @PostingAccount2, @PostingFreeAccount, @PostingExtraAccount, @Gln, @Info, @CustomerGroup2ID, @ShippingMethodId, @ReminderEmail, @ReminderEmailTracking, @InvoiceWithVat, @DirectDebit from customers where CustomerNo between @Start and @Stop having isnull(max(customerno)+1,@start)<=@stop"
                    ' The range bounds come from SetupUI.GetCustomerNoStart and
                    ' SetupUI.GetCustomerNoEnd.
                    c.Parameters.AddWithValue("Start", SetupUI.GetCustomerNoStart())
                    c.Parameters.AddWithValue("Stop", SetupUI.GetCustomerNoEnd())
                Else
                    ' Without auto-numbering, mCustomerNo is inserted as given, and @Start and
                    ' @Stop are not bound.
                    c.CommandText = "Insert into Customers (CustomerNo, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, VatTax, PaymentTermID, Telephone, Telefax, Email, Contact, Notes, CustomerGroupID, ContactOnInvoice, GroupInvoice, InvoiceFee, InvoiceLayout, MailingCountryId, Phone, CompanyNo, MailingAddress2, ElectronicInvoiceRef, GroupInvoiceWithoutLines, ExcludeTurnover, AccountDepartmentID, Account, CurrencyID, DepartmentID, ProjectID, AcObjectID, SmsMarketingConsent, EmailMarketingConsent, Email2, InvoiceCustomerID, ShowNotes, Status, OrderTemplateID, Gender, Birthdate, Factoring, VisitingAdrAsOrderDeliveryAdr, EmployeeId, InvoiceEmail, InvoiceMessage, Language, EHFInvoice, WebShopCustomerId, ExcludeReminders, NoOfReminders, CreditLimit, EmailTracking, PostingAccount, PostingAccount2, PostingFreeAccount, PostingExtraAccount, Gln, Info, CustomerGroup2ID, ShippingMethodId, ReminderEmail, ReminderEmailTracking, InvoiceWithVat, DirectDebit) output inserted.CustomerID, inserted.RowVersion, inserted.CustomerNo values (@CustomerNo, @Name, @MailingAddress, @MailingZip, @MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @VatTax, @PaymentTermID, @Telephone, @Telefax, @Email, @Contact, @Notes, @CustomerGroupID, @ContactOnInvoice, @GroupInvoice, @InvoiceFee, @InvoiceLayout, @MailingCountryId, @Phone, @CompanyNo, @MailingAddress2, @ElectronicInvoiceRef, @GroupInvoiceWithoutLines, @ExcludeTurnover, @AccountDepartmentID, @Account, @CurrencyID, @DepartmentID, @ProjectID, @AcObjectID, @SmsMarketingConsent, @EmailMarketingConsent, @Email2, @InvoiceCustomerID, @ShowNotes, @Status, @OrderTemplateID, @Gender, @Birthdate, @Factoring, @VisitingAdrAsOrderDeliveryAdr, @EmployeeId, @InvoiceEmail, @InvoiceMessage, @Language, @EHFInvoice, @WebShopCustomerId, @ExcludeReminders, @NoOfReminders, @CreditLimit, @EmailTracking, @PostingAccount, @PostingAccount2, @PostingFreeAccount, @PostingExtraAccount, @Gln, @Info, @CustomerGroup2ID, @ShippingMethodId, @ReminderEmail, @ReminderEmailTracking, @InvoiceWithVat, @DirectDebit)"
                End If
                Using r As SqlClient.SqlDataReader = c.ExecuteReader()
                    If r.Read Then
                        ' The ID and row version come from the OUTPUT clause.
                        ChangeProperty(mID, r.GetInt32(0))
                        mRowVersion = r.GetValue(1)
                        ' True only when the database stored a number other than mCustomerNo, as
                        ' with auto-numbering; the CustomerNo change is announced only in that
                        ' case.
                        NoChangeError = ChangeProperty(mCustomerNo, r.GetInt32(2))
                    Else
                        ' No output row occurs when HAVING rejected the next number in the range,
                        ' so the save stops with a message pointing at the number series setup.
                        Throw New WarningException("Kunne ikke lagre kunde. Sjekk kundenummerserien i oppsett")
                    End If
                End Using
                If NoChangeError Then OnPropertyChange("CustomerNo")
                ' Fires after each successful insert, because the object has just received its
                ' first ID.
                OnIdChanged()
            Else
                c.Parameters.AddWithValue("CustomerID", mID)
                c.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' Optimistic concurrency: the update matches only while the row still has the row
                ' version read at load time, and it returns the new version through OUTPUT.
                c.CommandText = "Update Customers set CustomerNo=@CustomerNo, Name=@Name, MailingAddress=@MailingAddress, MailingZip=@MailingZip, MailingCity=@MailingCity, VisitingAddress=@VisitingAddress, VisitingZip=@VisitingZip, VisitingCity=@VisitingCity, VatTax=@VatTax, PaymentTermID=@PaymentTermID, Telephone=@Telephone, Telefax=@Telefax, Email=@Email, Contact=@Contact, Notes=@Notes, CustomerGroupID=@CustomerGroupID, ContactOnInvoice=@ContactOnInvoice, GroupInvoice=@GroupInvoice, InvoiceFee=@InvoiceFee, InvoiceLayout=@InvoiceLayout, MailingCountryId=@MailingCountryId, Phone=@Phone, CompanyNo=@CompanyNo, MailingAddress2=@MailingAddress2, ElectronicInvoiceRef=@ElectronicInvoiceRef, GroupInvoiceWithoutLines=@GroupInvoiceWithoutLines, ExcludeTurnover=@ExcludeTurnover, AccountDepartmentID=@AccountDepartmentID, Account=@Account, CurrencyID=@CurrencyID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, SmsMarketingConsent=@SmsMarketingConsent, EmailMarketingConsent=@EmailMarketingConsent, Email2=@Email2, InvoiceCustomerID=@InvoiceCustomerID, ShowNotes=@ShowNotes, Status=@Status, OrderTemplateID=@OrderTemplateID, Gender=@Gender, Birthdate=@Birthdate, Factoring=@Factoring, VisitingAdrAsOrderDeliveryAdr=@VisitingAdrAsOrderDeliveryAdr, EmployeeId=@EmployeeId, InvoiceEmail=@InvoiceEmail, InvoiceMessage=@InvoiceMessage, Language=@Language, EHFInvoice=@EHFInvoice, WebShopCustomerId=@WebShopCustomerId, ExcludeReminders=@ExcludeReminders, NoOfReminders=@NoOfReminders, CreditLimit=@CreditLimit, EmailTracking=@EmailTracking, PostingAccount=@PostingAccount, PostingAccount2=@PostingAccount2, PostingFreeAccount=@PostingFreeAccount, PostingExtraAccount=@PostingExtraAccount, Gln=@Gln, Info=@Info, CustomerGroup2ID=@CustomerGroup2ID, ShippingMethodId=@ShippingMethodId, ReminderEmail=@ReminderEmail, ReminderEmailTracking=@ReminderEmailTracking, InvoiceWithVat=@InvoiceWithVat, DirectDebit=@DirectDebit output inserted.RowVersion where CustomerID=@CustomerID and RowVersion=@RowVersion"
                Dim s = c.ExecuteScalar()
                ' No result means the row was changed by another save, or deleted, since it was
                ' loaded. The connection is closed here because the throw skips the Close further
                ' down.
                If s Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                Else
                    ' The new version is kept so the next save from this object passes the check.
                    mRowVersion = s
                End If
            End If
            ' Runs after the insert or update, so mID is known.
            If mImageChanged Then
                SaveImage()
            End If
            SqlCon.Close()
            ' Renumbering is complete, so the request is cleared and all properties are announced
            ' as changed.
            If mNewCustomerNo <> 0 Then
                mNewCustomerNo = 0
                OnPropertyChange(String.Empty)
            End If
        Else
            Throw New WarningException("Kunden er ikke gyldig " & vbNewLine & mError)
        End If
        Try
            ' Reached only after a successful save, since every failure above throws.
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
            '(v3.1) no exception handling to avoid a buch of checks 
        End Try
    End Sub

    ''' <summary>
    ''' Gives a new customer empty strings for its text fields, VatTax True and the NoGiro layout,
    ''' then validates. A blank name and number 0 leave it invalid until they are filled.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mName = String.Empty
        mMailingAddress = String.Empty
        mEmail2 = String.Empty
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
        mPhone = String.Empty
        mEmail = String.Empty
        mContact = String.Empty
        mNotes = String.Empty
        mInfo = String.Empty
        mVatTax = True
        mEmailTracking = False
        mReminderEmailTracking = False
        mCompanyNo = String.Empty
        mInvoiceLayout = InvoiceLayout.NoGiro
        mGln = String.Empty
        mReminderEmail = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets every stored value to its blank default, including CustomerNo, NewCustomerNo and the
    ''' image flags.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mCustomerNo = 0
        mCurrencyID = 0
        mInvoiceCustomerID = 0
        mNewCustomerNo = 0
        mVisitingAdrAsOrderDeliveryAdr = False
        mEmail2 = String.Empty
        mStatus = ActivePassivEnum.Active
        mEHFInvoice = False
        mWebShopCustomerId = 0
        mGln = String.Empty
        mEmployeeId = 0
        mShowNotes = False
        mEmailTracking = False
        mReminderEmailTracking = False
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
        mMailingAddress = String.Empty
        mElectronicInvoiceRef = String.Empty
        mMailingAddress2 = String.Empty
        mMailingCity = String.Empty
        mMailingZip = String.Empty
        mMailingCountryId = 0
        mVisitingAddress = String.Empty
        mVisitingCity = String.Empty
        mVisitingZip = String.Empty
        mTelefax = String.Empty
        mGroupInvoiceWithoutLines = False
        mTelephone = String.Empty
        mPhone = String.Empty
        mEmail = String.Empty
        mVatTax = True
        mGroupInvoice = False
        mContact = String.Empty
        mContactOnInvoice = False
        mNotes = String.Empty
        mInfo = String.Empty
        mCustomerGroupID = 0
        mCustomerGroup2ID = 0
        mShippingMethodId = 0
        mInvoiceLayout = InvoiceLayout.NoGiro
        mLanguage = InvoiceLanguage.RegionalInfo
        mPaymentTermID = 0
        mInternalAccount = 0
        mInternalDepartmentID = 0
        mInvoiceFee = False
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
        mDirectDebit = DirectDebitMode.No
        mImage = Nothing
        mImageChanged = False
        mImageFetched = False
        ' Linked objects already built are cleared in place rather than dropped, so their
        ' IdChanged subscriptions stay attached for the next load.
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
        ' After the reset, the name rule fails, and so does the number rule unless AutoNewNo is
        ' set.
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Rebuilds mRules from the current fields and derives mError and IsValid from it.
    ''' </summary>
    Protected Sub ValidateMe()
        ' Number 0 is accepted only when AutoNewNo lets the insert assign a number.
        If mCustomerNo = 0 AndAlso Not mAutoNewNo Then
            mRules("CustomerNo") = "Kundenr kan ikke være 0. "
        Else
            mRules.Remove("CustomerNo")
        End If
        ' An empty name fails; a name made only of spaces has a length above 0 and passes.
        If mName.Length = 0 Then
            mRules("Name") = "Navn kan ikke være blankt. "
        Else
            mRules.Remove("Name")
        End If
        ' Both EHF rules apply only while EHFInvoice is set, and turning it off removes them.
        If mEHFInvoice Then
            If mGroupInvoice Then
                mRules("EHFGroupInvoice") = "Kan ikke samlefakturere med EHF"
            Else
                mRules.Remove("EHFGroupInvoice")
            End If
            ' A digit-only form of eight characters fails; nine or more passes.
            If UBL.GetOnlyDigits(mCompanyNo).Length < 9 Then
                mRules("EHFCompanyNo") = "EHF krever org.nr på mottaker"
            Else
                mRules.Remove("EHFCompanyNo")
            End If
        Else
            mRules.Remove("EHFGroupInvoice")
            mRules.Remove("EHFCompanyNo")
        End If
        ' Messages are joined with line breaks, so with two failing rules, Error holds both
        ' messages on separate lines.
        If mRules.Count > 0 Then
            Dim err(mRules.Count) As String
            mRules.Values.CopyTo(err, 0)
            Dim TmpMsg As String = Join(err, vbNewLine)
            ' The Error change is announced only when the joined text actually differs from the
            ' current one.
            If Not TmpMsg = mError Then
                mError = TmpMsg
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
    ''' Handler for IdChanged on every linked object. Pointing a payment term, group, country or
    ''' other link at a different record marks the customer as changed and refreshes all bindings.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            ' Summary of every failing rule; empty when the customer is valid.
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column message for IDataErrorInfo. EHFGroupInvoice and EHFCompanyNo are not
            ' property names, so those two rules appear only in Error.
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The display text is the name.
        Return mName
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by name with String.CompareTo, which uses the current culture. obj must be a
        ' Customer.
        Return mName.CompareTo(DirectCast(obj, Customer).mName)
    End Function

    ''' <summary>
    ''' Returns the CustomerNo of one other customer whose chosen field matches Value, or 0 when
    ''' none matches, since an empty scalar converts to 0. Field selects what is compared: 1 the
    ''' name, 2 the company number, 3 or 4 the telephone numbers, 5 or 6 the e-mail addresses.
    ''' </summary>
    Public Shared Function CheckDuplicateField(ByVal Field As Integer, ByVal Value As String, ByVal CurrentId As Integer) As Integer

        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim cm As SqlClient.SqlCommand = cn.CreateCommand
            ' CurrentId excludes the customer being edited, so it never matches itself; a new
            ' customer passes 0.
            cm.Parameters.AddWithValue("CurrentId", CurrentId)
            Select Case Field
                Case 1
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and name=@name"
                    cm.Parameters.AddWithValue("Name", Value.Trim)
                Case 2
                    ' Stored numbers are normalised in SQL before comparing with the digits of
                    ' Value. For example, 'NO 987 654 321 MVA' is cut from its first digit to '987
                    ' 654 321 MVA', loses its spaces to give '987654321MVA', and keeps the first
                    ' nine characters, '987654321'.
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and substring(replace(substring(CompanyNo, PATINDEX('%[0-9]%',CompanyNo), 20),' ', ''),1,9)=@CompanyNo"
                    cm.Parameters.AddWithValue("CompanyNo", UBL.GetOnlyDigits(Value))
                Case 3, 4
                    ' Fields 3 and 4 both search both phone columns and ignore spaces on both
                    ' sides, so '22 33 44 55' matches a stored '22334455'.
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and (replace(Telephone,' ','')=@Telephone or replace(Phone,' ','')=@Telephone)"
                    cm.Parameters.AddWithValue("Telephone", Value.Trim.Replace(" ", ""))
                Case 5, 6
                    ' Fields 5 and 6 search both e-mail columns with the trimmed value and no
                    ' space removal.
                    cm.CommandText = "Select CustomerNo from Customers where CustomerID<>@Currentid and (Email=@Email or Email2=@Email)"
                    cm.Parameters.AddWithValue("Email", Value.Trim)
            End Select

            cn.Open()
            Dim retval As Integer = cm.ExecuteScalar
            cn.Close()
            Return retval
        End Using

    End Function


    ''' <summary>
    ''' Sum of what the customer still owes on orders of ordertype 2, computed entirely in SQL,
    ''' optionally leaving out one order. The four query texts differ only in the excluded-order
    ''' condition and, when Setup.SharedProVersion is on, in also counting uninvoiced orders whose
    ''' template has AffectsCreditLimit=1.
    ''' </summary>
    Public Shared Function GetBalanceOfOrders(ByVal CustomerId As Integer, Optional ByVal WithOutOrderId As Integer = 0) As Decimal
        Dim retval As Decimal

        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim cm As SqlClient.SqlCommand = cn.CreateCommand
            ' A positive WithOutOrderId adds orders.orderid<>@WithOutOrderId, so an order being
            ' edited can be left out; 0 or less includes every order.
            If WithOutOrderId > 0 Then
                If Setup.SharedProVersion Then
                    ' Innermost level: one amount per order, the gross amount of its lines with
                    ' linetype below 2 plus its invoice fee with VAT. For example, a fee of 50 at
                    ' 25 gives 50*125/100 = 62.5. An order counts when its invoice has state null
                    ' or below 2, or when it has no invoice and its template allows invoicing or
                    ' it has no template.
                    cm.CommandText = "select isnull(sum(amount),0) from (select avg(a.amount)-isnull(sum(InvoicePayments.Amount),0) as amount from (select a.InvoiceId, sum(amount) as amount from (select orders.orderid, invoices.invoiceid, sum(orderlines.grossamount)+ isnull(orders.invoicefeeamount,0) * (100+isnull(orders.invoicefeevat,0))/100 as amount from orders inner join orderlines on orders.orderid=orderlines.orderid left join ordertemplates on orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join invoices on Invoices.InvoiceNo>0 and orders.invoiceno=invoices.invoiceno where orders.orderid<>@WithOutOrderId and orders.customerid=@CustomerId and linetype<2 and ordertype=2 and ((invoices.invoiceid>0 and (invoices.state is null or invoices.state<2)) or (invoices.invoiceid is null and (CanBeInvoiced=1 or AffectsCreditLimit=1 or orders.ordertemplateid is null))) group by orders.orderid, invoices.invoiceid, orders.invoicefeeamount, orders.invoicefeevat) as a group by a.InvoiceId) as a left join InvoicePayments on a.InvoiceId=InvoicePayments.InvoiceId group by a.invoiceid) as a"
                Else
                    ' Middle level: orders are summed per invoice, and all uninvoiced orders fall
                    ' into one group with a null InvoiceId that no payment matches. Outer level:
                    ' payments are joined and subtracted. avg is used because the join repeats the
                    ' invoice amount once per payment: 1000 with payments of 300 and 200 gives avg
                    ' 1000 minus 500 = 500.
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
            ' The isnull around the outer sum makes the result 0 when nothing is open.
            retval = cm.ExecuteScalar
            cn.Close()
        End Using

        Return retval
    End Function

#End Region

#Region "Serialization"

    ''' <summary>
    ''' Serialises through CustomerInfo, which carries values and lookup descriptions but no
    ''' database IDs.
    ''' </summary>
    Public Shared Function ToByteArray(customer As Customer) As Byte()
        Using ms = New IO.MemoryStream()
            ProtoBuf.Serializer.Serialize(Of CustomerInfo)(ms, New CustomerInfo(customer))
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds a customer from ToByteArray output against the current database. Values go through
    ''' the public setters, so their side effects run: the zip setters may fill the cities, and
    ''' CreditLimit is checked against open orders for the resulting ID. Lookups are matched by
    ''' value to existing records, and an unsaved lookup object is prepared when none matches.
    ''' Nothing is saved here.
    ''' </summary>
    Public Shared Function FromByteArray(value As Byte()) As Customer
        Dim customerInfo As CustomerInfo
        Using ms = New IO.MemoryStream(value)
            customerInfo = ProtoBuf.Serializer.Deserialize(Of CustomerInfo)(ms)
        End Using

        ' Each SmartList(...)(True) provides the existing records that the incoming lookups are
        ' matched against.
        Dim paymentterms = New SmartList(Of PaymentTerm)(True)
        Dim customergroups = New SmartList(Of CustomerGroup)(True)
        Dim customergroups2 = New SmartList(Of CustomerGroup2)(True)
        Dim shippingmethods = New SmartList(Of ShippingMethod)(True)
        Dim countries = New SmartList(Of Country)(True)
        Dim currencies = New SmartList(Of Currency)(True)
        Dim rates As Dictionary(Of String, Tools.CurrencyRate) = Nothing

        Dim list = New List(Of Customer)()

        Dim tmp As New Customer
        ' Assigned first because this setter may load an existing customer with the number, or
        ' clear the object; any field set before it would be lost.
        tmp.CustomerNo = customerInfo.mCustomerNo
        tmp.Name = customerInfo.mName
        tmp.MailingAddress = customerInfo.mMailingAddress
        tmp.MailingAddress2 = customerInfo.mMailingAddress2
        tmp.MailingZip = customerInfo.mMailingZip
        tmp.MailingCity = customerInfo.mMailingCity
        tmp.VisitingAddress = customerInfo.mVisitingAddress
        tmp.VisitingZip = customerInfo.mVisitingZip
        tmp.VisitingCity = customerInfo.mVisitingCity
        tmp.VatTax = customerInfo.mVatTax
        tmp.Telephone = customerInfo.mTelephone
        tmp.Telefax = customerInfo.mTelefax
        tmp.Email = customerInfo.mEmail
        tmp.Email2 = customerInfo.mEmail2
        tmp.Contact = customerInfo.mContact
        tmp.Notes = customerInfo.mNotes
        tmp.InvoiceFee = customerInfo.mInvoiceFee
        tmp.GroupInvoice = customerInfo.mGroupInvoice
        tmp.ContactOnInvoice = customerInfo.mContactOnInvoice
        tmp.Phone = customerInfo.mPhone
        tmp.InvoiceLayout = customerInfo.mInvoiceLayout
        tmp.Language = customerInfo.mLanguage
        tmp.CompanyNo = customerInfo.mCompanyNo
        tmp.ElectronicInvoiceRef = customerInfo.mElectronicInvoiceRef
        tmp.GroupInvoiceWithoutLines = customerInfo.mGroupInvoiceWithoutLines
        tmp.ExcludeTurnover = customerInfo.mExcludeTurnover
        tmp.InternalAccount = customerInfo.mInternalAccount
        tmp.SmsMarketingConsent = customerInfo.mSmsMarketingConsent
        tmp.EmailMarketingConsent = customerInfo.mEmailMarketingConsent
        tmp.ShowNotes = customerInfo.mShowNotes
        tmp.Status = customerInfo.mStatus
        tmp.Gender = customerInfo.mGender
        tmp.Birthdate = customerInfo.mBirthdate
        tmp.Factoring = customerInfo.mFactoring
        tmp.VisitingAdrAsOrderDeliveryAdr = customerInfo.mVisitingAdrAsOrderDeliveryAdr
        tmp.InvoiceEmail = customerInfo.mInvoiceEmail
        tmp.InvoiceMessage = customerInfo.mInvoiceMessage
        tmp.EHFInvoice = customerInfo.mEHFInvoice
        tmp.ExcludeReminders = customerInfo.mExcludeReminders
        tmp.NoOfReminders = customerInfo.mNoOfReminders
        tmp.CreditLimit = customerInfo.mCreditLimit
        tmp.EmailTracking = customerInfo.mEmailTracking
        tmp.ReminderEmailTracking = customerInfo.mReminderEmailTracking
        tmp.Gln = customerInfo.mGln
        ' Info and ReminderEmail can arrive as Nothing when the message has no value for them, and
        ' are then stored as empty strings.
        tmp.Info = If(customerInfo.mInfo, String.Empty)
        tmp.ReminderEmail = If(customerInfo.mReminderEmail, String.Empty)
        tmp.InvoiceWithVat = customerInfo.mInvoiceWithVat

        ' A payment term is matched on days, months and the free-month flag together, not on name.
        ' For example, an incoming term with 30 days and 0 months picks any local term with 30
        ' days, 0 months and the same flag, whatever it is called.
        If customerInfo.mPaymentTerm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(customerInfo.mPaymentTerm.mName) Then
            For Each p In paymentterms
                If p.Days = customerInfo.mPaymentTerm.mDays AndAlso p.Months = customerInfo.mPaymentTerm.mMonths AndAlso p.FreeMonth = customerInfo.mPaymentTerm.mFreeMonth Then
                    tmp.PaymentTerm.ID = p.ID
                    Exit For
                End If
            Next
            ' An ID of 0 (Nothing) after the loop means no match. The term object is then filled
            ' with the incoming values and AcceptChanges is called on it, while its ID stays 0.
            If tmp.PaymentTerm.ID = Nothing Then
                tmp.PaymentTerm.Name = customerInfo.mPaymentTerm.mName
                tmp.PaymentTerm.Days = customerInfo.mPaymentTerm.mDays
                tmp.PaymentTerm.Months = customerInfo.mPaymentTerm.mMonths
                tmp.PaymentTerm.FreeMonth = customerInfo.mPaymentTerm.mFreeMonth
                tmp.PaymentTerm.AcceptChanges()
            End If
        Else
            ' A message with no term, or with a term that has no name, detaches the term.
            tmp.PaymentTerm.ID = Nothing
        End If


        ' Customer groups, second groups and shipping methods are matched by exact name. A missing
        ' name detaches the link, and an unknown name prepares a new object with that name.
        If customerInfo.mCustomerGroupName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(customerInfo.mCustomerGroupName) Then
            For Each c In customergroups
                If c.Name = customerInfo.mCustomerGroupName Then
                    tmp.CustomerGroup.ID = c.ID
                    Exit For
                End If
            Next
            If tmp.CustomerGroup.ID = Nothing Then
                tmp.CustomerGroup.Name = customerInfo.mCustomerGroupName
                tmp.CustomerGroup.AcceptChanges()
            End If
        Else
            tmp.CustomerGroup.ID = Nothing
        End If

        If customerInfo.mCustomerGroup2Name IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(customerInfo.mCustomerGroup2Name) Then
            For Each c As CustomerGroup2 In customergroups2
                If c.Name = customerInfo.mCustomerGroup2Name Then
                    tmp.CustomerGroup2.ID = c.ID
                    Exit For
                End If
            Next
            If tmp.CustomerGroup2.ID = Nothing Then
                tmp.CustomerGroup2.Name = customerInfo.mCustomerGroup2Name
                tmp.CustomerGroup2.AcceptChanges()
            End If
        Else
            tmp.CustomerGroup2.ID = Nothing
        End If

        If customerInfo.mShippingMethodName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(customerInfo.mShippingMethodName) Then
            For Each c As ShippingMethod In shippingmethods
                If c.Name = customerInfo.mShippingMethodName Then
                    tmp.ShippingMethod.ID = c.ID
                    Exit For
                End If
            Next
            If tmp.ShippingMethod.ID = Nothing Then
                tmp.ShippingMethod.Name = customerInfo.mShippingMethodName
                tmp.ShippingMethod.AcceptChanges()
            End If
        Else
            tmp.ShippingMethod.ID = Nothing
        End If

        ' A country must match on both its Alpha2 code and its name.
        If customerInfo.mMailingCountry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(customerInfo.mMailingCountry.mName) Then
            For Each c In countries
                If customerInfo.mMailingCountry.mAlpha2 = c.Alpha2 AndAlso customerInfo.mMailingCountry.mName = c.Name Then
                    tmp.MailingCountry.ID = c.ID
                    Exit For
                End If
            Next
            If tmp.MailingCountry.ID = Nothing Then
                tmp.MailingCountry.Name = customerInfo.mMailingCountry.mName
                tmp.MailingCountry.Alpha2 = customerInfo.mMailingCountry.mAlpha2
                tmp.MailingCountry.AcceptChanges()
            End If
        Else
            tmp.MailingCountry.ID = Nothing
        End If

        ' Currencies are matched by ISO code. An unknown code is looked up in
        ' Tools.ReadCurrencies, read at most once per call, and is taken with its name, rate and
        ' unit only when found there. A code found in neither place leaves the currency as it was.
        If customerInfo.mCurrencyISO IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(customerInfo.mCurrencyISO) Then
            For Each c In currencies
                If c.ISO = customerInfo.mCurrencyISO Then
                    tmp.Currency.ID = c.ID
                    Exit For
                End If
            Next
            If tmp.Currency.ID = Nothing Then
                If rates Is Nothing Then
                    rates = Tools.ReadCurrencies()
                End If
                Dim rate As Tools.CurrencyRate
                ' The lookup key is upper-cased, so 'eur' and 'EUR' find the same rate.
                If rates.TryGetValue(customerInfo.mCurrencyISO.ToUpper(), rate) Then
                    tmp.Currency.Name = rate.Name
                    tmp.Currency.ISO = rate.ISO
                    tmp.Currency.ExchangeRate = rate.Rate
                    tmp.Currency.ExchangeUnit = rate.Unit
                    tmp.Currency.AcceptChanges()
                End If
            End If
        Else
            tmp.Currency.ID = Nothing
        End If

        ' The invoice customer is set by number, through the load-or-create CustomerNo setter.
        ' This happens when the message names one, or when the loaded customer already had one; in
        ' that second case, a message number of 0 resets the link.
        If customerInfo.mInvoiceCustomerNo > 0 OrElse ObjectBase.ISNullID(tmp.mInvoiceCustomer, tmp.mInvoiceCustomerID) > 0 Then
            tmp.InvoiceCustomer.CustomerNo = customerInfo.mInvoiceCustomerNo
        End If

        Return tmp
    End Function

    ''' <summary>
    ''' Wire form of a customer for protobuf-net. The ProtoMember numbers are the field tags in the
    ''' byte stream, so reusing a number for a different field would make existing byte arrays
    ''' decode into the wrong member; new fields take the next free number.
    ''' </summary>
    <ProtoBuf.ProtoContract()> _
    Private Class CustomerInfo
        <ProtoBuf.ProtoMember(1)> Public mCustomerNo As Integer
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
        <ProtoBuf.ProtoMember(27)> Public mInternalAccount As Integer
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
        <ProtoBuf.ProtoMember(40)> Public mNoOfReminders As Integer
        <ProtoBuf.ProtoMember(41)> Public mCreditLimit As Integer
        <ProtoBuf.ProtoMember(42)> Public mEmailTracking As Boolean
        ''' <summary>
        ''' Lookups travel as descriptive values for FromByteArray to match on: the payment term's
        ''' name, days, months and flag, the group names, the country name and Alpha2, the currency
        ''' ISO code and the invoice customer number.
        ''' </summary>
        <ProtoBuf.ProtoMember(43)> Public mPaymentTerm As PaymentTermInfo
        <ProtoBuf.ProtoMember(44)> Public mCustomerGroupName As String
        <ProtoBuf.ProtoMember(45)> Public mMailingCountry As CountryInfo
        <ProtoBuf.ProtoMember(46)> Public mCurrencyISO As String
        <ProtoBuf.ProtoMember(47)> Public mInvoiceCustomerNo As Integer
        <ProtoBuf.ProtoMember(48)> Public mPostingAccount As Integer
        <ProtoBuf.ProtoMember(49)> Public mPostingAccount2 As Integer
        <ProtoBuf.ProtoMember(50)> Public mPostingFreeAccount As Integer
        <ProtoBuf.ProtoMember(51)> Public mPostingExtraAccount As Integer
        <ProtoBuf.ProtoMember(52)> Public mGln As String
        <ProtoBuf.ProtoMember(53)> Public mInfo As String
        <ProtoBuf.ProtoMember(54)> Public mCustomerGroup2Name As String
        <ProtoBuf.ProtoMember(55)> Public mShippingMethodName As String
        <ProtoBuf.ProtoMember(56)> Public mReminderEmail As String
        <ProtoBuf.ProtoMember(57)> Public mReminderEmailTracking As Boolean
        <ProtoBuf.ProtoMember(58)> Public mInvoiceWithVat As Boolean

        ''' <summary>
        ''' Parameterless constructor that protobuf-net uses to create instances when deserialising.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the customer's stored values. Linked records are read through the customer's
        ''' properties, which may build the linked objects and so query the database.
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

            ' A lookup is included when the linked object already has a positive ID, or when the
            ' stored ID is positive. With neither, the member stays Nothing and FromByteArray
            ' detaches that lookup.
            If (c.mPaymentTerm IsNot Nothing AndAlso c.mPaymentTerm.ID > 0) OrElse c.mPaymentTermID > 0 Then
                mPaymentTerm = New PaymentTermInfo()
                mPaymentTerm.mDays = c.PaymentTerm.Days
                mPaymentTerm.mFreeMonth = c.PaymentTerm.FreeMonth
                mPaymentTerm.mMonths = c.PaymentTerm.Months
                mPaymentTerm.mName = c.PaymentTerm.Name
            End If

            If (c.mCustomerGroup IsNot Nothing AndAlso c.mCustomerGroup.ID > 0) OrElse c.mCustomerGroupID > 0 Then
                mCustomerGroupName = c.CustomerGroup.Name
            End If

            If (c.mCustomerGroup2 IsNot Nothing AndAlso c.mCustomerGroup2.ID > 0) OrElse c.mCustomerGroup2ID > 0 Then
                mCustomerGroup2Name = c.CustomerGroup2.Name
            End If

            If (c.mShippingMethod IsNot Nothing AndAlso c.mShippingMethod.ID > 0) OrElse c.mShippingMethodId > 0 Then
                mShippingMethodName = c.ShippingMethod.Name
            End If

            If (c.mMailingCountry IsNot Nothing AndAlso c.mMailingCountry.ID > 0) OrElse c.mMailingCountryId > 0 Then
                mMailingCountry = New CountryInfo()
                mMailingCountry.mName = c.MailingCountry.Name
                mMailingCountry.mAlpha2 = c.MailingCountry.Alpha2
            End If
            If (c.mCurrency IsNot Nothing AndAlso c.Currency.ID > 0) OrElse c.mCurrencyID > 0 Then
                mCurrencyISO = c.Currency.ISO
            End If
            ' Only the invoice customer's number is sent; reading it through InvoiceCustomer loads
            ' that customer.
            If (c.mInvoiceCustomer IsNot Nothing AndAlso c.mInvoiceCustomer.ID > 0) OrElse c.mInvoiceCustomerID > 0 Then
                mInvoiceCustomerNo = c.InvoiceCustomer.CustomerNo
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Payment term values used for matching: name, free-month flag, months and days.
    ''' </summary>
    <ProtoBuf.ProtoContract()> _
    Private Class PaymentTermInfo
        <ProtoBuf.ProtoMember(1)> Public mName As String
        <ProtoBuf.ProtoMember(2)> Public mFreeMonth As Boolean
        <ProtoBuf.ProtoMember(3)> Public mMonths As Integer
        <ProtoBuf.ProtoMember(4)> Public mDays As Integer

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Country values used for matching: name and two-letter code.
    ''' </summary>
    <ProtoBuf.ProtoContract()> _
    Private Class CountryInfo
        <ProtoBuf.ProtoMember(1)> Public mName As String
        <ProtoBuf.ProtoMember(2)> Public mAlpha2 As String

        Public Sub New()
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Unhooks this customer from every linked object it subscribed to, so those objects no longer
    ''' call LinkedIdChanged, and then drops the references. The invoice customer, which this object
    ''' created, is also disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mPaymentTerm IsNot Nothing Then
                    RemoveHandler mPaymentTerm.IdChanged, AddressOf LinkedIdChanged
                End If
                If mCustomerGroup IsNot Nothing Then
                    RemoveHandler mCustomerGroup.IdChanged, AddressOf LinkedIdChanged
                End If
                If mCustomerGroup2 IsNot Nothing Then
                    RemoveHandler mCustomerGroup2.IdChanged, AddressOf LinkedIdChanged
                End If
                If mShippingMethod IsNot Nothing Then
                    RemoveHandler mShippingMethod.IdChanged, AddressOf LinkedIdChanged
                End If
                If mEmployee IsNot Nothing Then
                    RemoveHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
                End If
                If mMailingCountry IsNot Nothing Then
                    RemoveHandler mMailingCountry.IdChanged, AddressOf LinkedIdChanged
                End If
                If mInternalDepartment IsNot Nothing Then
                    RemoveHandler mInternalDepartment.IdChanged, AddressOf LinkedIdChanged
                End If
                If mCurrency IsNot Nothing Then
                    RemoveHandler mCurrency.IdChanged, AddressOf LinkedIdChanged
                End If
                If mDepartment IsNot Nothing Then
                    RemoveHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
                End If
                If mProject IsNot Nothing Then
                    RemoveHandler mProject.IdChanged, AddressOf LinkedIdChanged
                End If
                If mAcObject IsNot Nothing Then
                    RemoveHandler mAcObject.IdChanged, AddressOf LinkedIdChanged
                End If
                If mOrderTemplate IsNot Nothing Then
                    RemoveHandler mOrderTemplate.IdChanged, AddressOf LinkedIdChanged
                End If
                If mInvoiceCustomer IsNot Nothing Then
                    RemoveHandler mInvoiceCustomer.IdChanged, AddressOf LinkedIdChanged
                    ' InvoiceCustomer is the only linked object of this class's own type, so its
                    ' Dispose unhooks its own linked objects in turn.
                    mInvoiceCustomer.Dispose()
                End If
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
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
