' Holds the data records and the asynchronous completion results for a company-related XML web
' service client. The record classes are field-backed property bags that XmlSerializer reads and
' writes under one XML namespace. Many of their fields start at the same value their
' DefaultValueAttribute declares, so a member left untouched is left out of outgoing XML. Each
' completion class keeps the object array from a finished asynchronous call together with its
' error, cancel flag and user state. Its Result getter rethrows any recorded failure before
' casting element 0, so Error or Cancelled should be checked first. Option Strict On forbids
' implicit narrowing from Object, which is why each Result getter converts with an explicit CType.
Option Strict On
Option Explicit On


Namespace m24sevenoffice.CompanyService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1064.2"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class Status
        Inherits Object
        
        ''' <summary>
        ''' No initializer and no DefaultValueAttribute, so this starts at 0 and nothing in this
        ''' class stops it from being written when the object is serialized, even if it was never
        ''' assigned.
        ''' </summary>
        Private idField As Integer
        
        ''' <summary>
        ''' Starts as Nothing; XmlSerializer writes no element for a null string, so an unset name
        ''' is absent from the XML rather than sent as an empty element.
        ''' </summary>
        Private nameField As String
        
        '''<remarks/>
        Public Property Id() As Integer
            Get
                ' Plain read of the backing field; no lookup or conversion happens here.
                Return Me.idField
            End Get
            Set
                ' Accepts any Integer, including zero and negatives, with no range check.
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                ' Can return Nothing when the incoming XML had no element for this member.
                Return Me.nameField
            End Get
            Set
                ' Stores the reference as given; assigning Nothing makes the member disappear from
                ' the next serialized form.
                Me.nameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1064.2"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class NoteData
        Inherits Object
        
        ''' <summary>
        ''' The initializer matches the DefaultValue(0) on Id, so a note whose Id is still 0 carries
        ''' no Id element, while any nonzero Id is written.
        ''' </summary>
        Private idField As Integer = 0
        
        ''' <summary>
        ''' No default here, so only a null subject is suppressed; an empty string is still written
        ''' as an element.
        ''' </summary>
        Private subjectField As String
        
        ''' <summary>
        ''' Starts equal to the declared default, so a description that is never assigned is not
        ''' sent; a null one is not sent either.
        ''' </summary>
        Private descriptionField As String = ""
        
        ''' <summary>
        ''' A fresh note holds -1, which equals DefaultValue(-1), so no EmployeeId element is
        ''' produced; assigning 0 or any other number makes the element appear, for example
        ''' EmployeeId = 0 is written as 0.
        ''' </summary>
        Private employeeIdField As Integer = -1
        
        ''' <summary>
        ''' New Date(0L) is zero ticks, midnight on 1 January of year 1, the same instant as the
        ''' DefaultValue string "0001-01-01T00:00:00" on DateAdded; an unset DateAdded therefore
        ''' equals the default and is skipped.
        ''' </summary>
        Private dateAddedField As Date = New Date(0L)
        
        ''' <summary>
        ''' Same zero-tick start as DateAdded; assigning Date.MinValue later also suppresses the
        ''' element, because only equality with the default is tested.
        ''' </summary>
        Private dateField As Date = New Date(0L)
        
        ''' <summary>
        ''' Long with neither initializer nor DefaultValueAttribute: it starts at 0 and is written
        ''' even when never assigned.
        ''' </summary>
        Private customerIdField As Long
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property Id() As Integer
            Get
                ' Reads whatever the last setter or the deserializer stored; 0 here cannot be told
                ' apart from an Id that was absent in the XML.
                Return Me.idField
            End Get
            Set
                ' Because XmlSerializer compares against the default at write time, setting Id
                ' back to 0 after another value removes it from the next serialized form.
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Subject() As String
            Get
                ' Returns Nothing when the XML carried no subject element.
                Return Me.subjectField
            End Get
            Set
                ' No trimming or length limit is applied to the subject before it is stored.
                Me.subjectField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Description() As String
            Get
                ' Returns the empty string for a note that was created here and never given a
                ' description.
                Return Me.descriptionField
            End Get
            Set
                ' Storing Nothing or the empty string both lead to no Description element being
                ' written.
                Me.descriptionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-1)>  _
        Public Property EmployeeId() As Integer
            Get
                ' A value of -1 read back means the EmployeeId element was absent or was
                ' explicitly -1; the two cases are indistinguishable.
                Return Me.employeeIdField
            End Get
            Set
                ' Any Integer is stored; only -1 is treated specially, and only by the serializer.
                Me.employeeIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property DateAdded() As Date
            Get
                ' Returns the zero-tick date when DateAdded was missing from incoming XML.
                Return Me.dateAddedField
            End Get
            Set
                ' The stored Date keeps its Kind; no conversion to or from UTC is done in this
                ' setter.
                Me.dateAddedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property [Date]() As Date
            Get
                ' The brackets in the declaration escape the Date keyword so the property can be
                ' named Date; it reads its own field, independent of DateAdded.
                Return Me.dateField
            End Get
            Set
                ' Setting this does not touch DateAdded; the two dates are kept separately.
                Me.dateField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CustomerId() As Long
            Get
                ' Returns 0 for a note whose XML had no CustomerId element.
                Return Me.customerIdField
            End Get
            Set
                ' Long widens the range beyond the Integer used for the note's own Id and
                ' EmployeeId.
                Me.customerIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1064.2"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class DeliveryTerm
        Inherits Object
        
        ''' <summary>
        ''' Starts as Nothing and is left out of the XML until a string is assigned.
        ''' </summary>
        Private descriptionField As String
        
        ''' <summary>
        ''' Integer with no default attribute, so it is written as 0 when unset.
        ''' </summary>
        Private idField As Integer
        
        ''' <summary>
        ''' Held as a string, so leading zeros or non-digit characters survive a round trip
        ''' unchanged.
        ''' </summary>
        Private noField As String
        
        '''<remarks/>
        Public Property Description() As String
            Get
                ' Returns Nothing when the XML had no Description element for this term.
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Id() As Integer
            Get
                ' 0 is returned both for a missing element and for an explicit 0.
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property No() As String
            Get
                ' Returns the number text exactly as it was deserialized or assigned.
                Return Me.noField
            End Get
            Set
                ' No format check; any string, including an empty one, is stored and later
                ' written.
                Me.noField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1064.2"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class Contact
        Inherits Object
        
        ''' <summary>
        ''' No initializer or default attribute, so this is written as 0 when never assigned.
        ''' </summary>
        Private contactIdField As Integer
        
        ''' <summary>
        ''' Each string member of Contact starts as Nothing and is omitted from the XML until set.
        ''' </summary>
        Private emailField As String
        
        Private faxField As String
        
        ''' <summary>
        ''' First and last names are separate fields; nothing here joins or splits them.
        ''' </summary>
        Private firstNameField As String
        
        Private lastNameField As String
        
        Private mobileField As String
        
        Private phoneField As String
        
        ''' <summary>
        ''' The role text and RoleId are stored independently; setting one never updates the other.
        ''' </summary>
        Private roleField As String
        
        ''' <summary>
        ''' Like ContactId, this integer is serialized even when it still holds 0.
        ''' </summary>
        Private roleIdField As Integer
        
        '''<remarks/>
        Public Property ContactId() As Integer
            Get
                ' Returns 0 when the ContactId element was missing from the response.
                Return Me.contactIdField
            End Get
            Set
                Me.contactIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Email() As String
            Get
                ' No address format is checked on read or write.
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Fax() As String
            Get
                Return Me.faxField
            End Get
            Set
                Me.faxField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                ' Stores the value as given, so whitespace is kept.
                Me.firstNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Mobile() As String
            Get
                Return Me.mobileField
            End Get
            Set
                Me.mobileField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Role() As String
            Get
                Return Me.roleField
            End Get
            Set
                ' Changing Role leaves RoleId as it was.
                Me.roleField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property RoleId() As Integer
            Get
                Return Me.roleIdField
            End Get
            Set
                ' Any Integer is accepted; nothing checks it against Role.
                Me.roleIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1064.2"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class Country
        Inherits Object
        
        ''' <summary>
        ''' Starts as Nothing and is omitted from the XML until assigned.
        ''' </summary>
        Private codeField As String
        
        ''' <summary>
        ''' Also Nothing by default; Code and Name are filled independently by the deserializer.
        ''' </summary>
        Private nameField As String
        
        '''<remarks/>
        Public Property Code() As String
            Get
                ' Returns the code exactly as received; no case folding is done.
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                ' Returns Nothing if the response held a code without a name.
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1064.2"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class CompanyItem
        Inherits Object
        
        ''' <summary>
        ''' Starts equal to its DefaultValue(""), so an unassigned credit account is not sent; the
        ''' debit account below follows the same rule.
        ''' </summary>
        Private accountCreditField As String = ""
        
        ''' <summary>
        ''' Only a value other than the default is written out.
        ''' </summary>
        Private accountDebetField As String = ""
        
        ''' <summary>
        ''' Nothing by default, which produces no Addresses element; the setter keeps the caller's
        ''' array reference, so later edits to that array show through this property.
        ''' </summary>
        Private addressesField() As Address
        
        ''' <summary>
        ''' Initialized to its declared default, so it appears in the XML only once given another
        ''' value.
        ''' </summary>
        Private altCustomerNoField As String = ""
        
        ''' <summary>
        ''' No initializer: Nothing until set, and omitted while Nothing.
        ''' </summary>
        Private bankAccountNrField As String
        
        ''' <summary>
        ''' Starts at the none member of TriState; the property's attribute states its default as
        ''' the integer 0.
        ''' </summary>
        Private blockedForInvoicingField As TriState = TriState.none
        
        Private commentField As String
        
        Private consumerCompanyNoField As String
        
        Private countryField As String
        
        ''' <summary>
        ''' Zero ticks matches the DefaultValue string on DateChanged, so an untouched value is not
        ''' sent; DateCreated below works the same way.
        ''' </summary>
        Private dateChangedField As Date = New Date(0L)
        
        Private dateCreatedField As Date = New Date(0L)
        
        ''' <summary>
        ''' False equals the declared default, so only True is ever written for this flag.
        ''' </summary>
        Private disableOrgNoCheckField As Boolean = False
        
        ''' <summary>
        ''' New Decimal(0, 0, 0, false, 1) is zero with scale 1, that is 0.0, matching the "0.0"
        ''' default; since Decimal equality ignores scale, a Discount of 0 or 0.00 also counts as
        ''' default and is omitted.
        ''' </summary>
        Private discountField As Decimal = New Decimal(0, 0, 0, false, CType(1,Byte))
        
        ''' <summary>
        ''' Nothing by default, giving no EmailAddresses element until an array is assigned.
        ''' </summary>
        Private emailAddressesField() As EmailAddress
        
        ''' <summary>
        ''' -32768 is Short.MinValue and matches the DefaultValue on Employees, so an untouched
        ''' count is not sent while a real count, even 0, is written.
        ''' </summary>
        Private employeesField As Short = -32768
        
        Private externalNoField As String
        
        Private firstNameField As String
        
        ''' <summary>
        ''' 0 matches DefaultValue(GetType(Long), "0"), so a record whose Id was never set carries
        ''' no Id element.
        ''' </summary>
        Private idField As Long = 0
        
        ''' <summary>
        ''' Zero ticks, equal to the declared default, so an unset IncorporationDate is skipped.
        ''' </summary>
        Private incorporationDateField As Date = New Date(0L)
        
        ''' <summary>
        ''' -2147483648 is Integer.MinValue and equals the DefaultValue on IndustryId; assigning any
        ''' other value, 0 included, makes it appear in the XML.
        ''' </summary>
        Private industryIdField As Integer = -2147483648
        
        Private invoiceEmailField As String
        
        ''' <summary>
        ''' Starts at the Default member of InvoiceMethodType; the property's attribute gives its
        ''' default as the integer 0.
        ''' </summary>
        Private invoiceMethodField As InvoiceMethodType = InvoiceMethodType.Default
        
        ''' <summary>
        ''' No initializer or default attribute, so it is False until set and nothing in this class
        ''' stops it from being written as False.
        ''' </summary>
        Private isCompanyField As Boolean
        
        Private languageField As String
        
        ''' <summary>
        ''' Integer.MinValue again, matching the DefaultValue on MemberNo; a member number of 0 is
        ''' therefore sent, an untouched one is not.
        ''' </summary>
        Private memberNoField As Integer = -2147483648
        
        Private nameField As String
        
        Private nickNameField As String
        
        Private organizationNumberField As String
        
        ''' <summary>
        ''' Equal to the declared Long default of 0, so Owner is left out until given another value.
        ''' </summary>
        Private ownerField As Long = 0
        
        ''' <summary>
        ''' Starts at the Unchanged member of PaymentOptions; the property's attribute lists the
        ''' integer 0 as its default.
        ''' </summary>
        Private paymentOptionsField As PaymentOptions = PaymentOptions.Unchanged
        
        ''' <summary>
        ''' Nothing by default; as with the other arrays, the setter stores the caller's array
        ''' reference.
        ''' </summary>
        Private phoneNumbersField() As PhoneNumber
        
        ''' <summary>
        ''' Zero matches DefaultValue(0), so a price list id of 0 is never written.
        ''' </summary>
        Private priceListIdField As Integer = 0
        
        ''' <summary>
        ''' New Decimal(-1, -1, -1, true, 0) sets all 96 mantissa bits, which gives
        ''' 79228162514264337593543950335; the sign flag and scale 0 turn it into Decimal.MinValue,
        ''' the same number as the DefaultValue string, so a profit of 0 is sent while an untouched
        ''' one is not.
        ''' </summary>
        Private profitField As Decimal = New Decimal(-1, -1, -1, true, CType(0,Byte))
        
        ''' <summary>
        ''' Zero is the declared default, so this id is only sent when nonzero.
        ''' </summary>
        Private saleTypeGroupIdField As Integer = 0
        
        ''' <summary>
        ''' Decimal.MinValue, built the same way as profitField, so only an assigned share capital
        ''' reaches the XML.
        ''' </summary>
        Private shareCapitalField As Decimal = New Decimal(-1, -1, -1, true, CType(0,Byte))
        
        ''' <summary>
        ''' Zero matches DefaultValue(0); this Integer is separate from the Status class declared
        ''' above.
        ''' </summary>
        Private statusField As Integer = 0
        
        ''' <summary>
        ''' Like isCompanyField, this has no default attribute and is written even while False.
        ''' </summary>
        Private supplierField As Boolean
        
        ''' <summary>
        ''' Zero is the declared default, so a terms-of-delivery id of 0 is not sent.
        ''' </summary>
        Private termsOfDeliveryIdField As Integer = 0
        
        ''' <summary>
        ''' Decimal.MinValue, matching the Turnover default, so a turnover of 0 is sent while an
        ''' untouched one is not.
        ''' </summary>
        Private turnoverField As Decimal = New Decimal(-1, -1, -1, true, CType(0,Byte))
        
        Private urlField As String
        
        ''' <summary>
        ''' False equals DefaultValue(False), so this flag appears in the XML only when True.
        ''' </summary>
        Private useNewNullBehaviourField As Boolean = false
        
        ''' <summary>
        ''' Starts at its declared default and is omitted until another value is stored.
        ''' </summary>
        Private vatNoField As String = ""
        
        Private webPasswordField As String
        
        Private webUserNameField As String
        
        ''' <summary>
        ''' Initialized to its declared default, so a delivery name is sent only once something else
        ''' is assigned.
        ''' </summary>
        Private deliveryNameField As String = ""
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property AccountCredit() As String
            Get
                ' Returns the empty string, not Nothing, for a record created here and never given
                ' a credit account.
                Return Me.accountCreditField
            End Get
            Set
                Me.accountCreditField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property AccountDebet() As String
            Get
                Return Me.accountDebetField
            End Get
            Set
                Me.accountDebetField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Addresses() As Address()
            Get
                ' Returns the stored array itself, so a caller changing its elements changes this
                ' record.
                Return Me.addressesField
            End Get
            Set
                Me.addressesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property AltCustomerNo() As String
            Get
                Return Me.altCustomerNoField
            End Get
            Set
                Me.altCustomerNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property BankAccountNr() As String
            Get
                Return Me.bankAccountNrField
            End Get
            Set
                Me.bankAccountNrField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property BlockedForInvoicing() As TriState
            Get
                ' Reads back the TriState stored by the setter or the deserializer.
                Return Me.blockedForInvoicingField
            End Get
            Set
                Me.blockedForInvoicingField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Comment() As String
            Get
                Return Me.commentField
            End Get
            Set
                Me.commentField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ConsumerCompanyNo() As String
            Get
                Return Me.consumerCompanyNoField
            End Get
            Set
                Me.consumerCompanyNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Country() As String
            Get
                ' Returns a String; inside CompanyItem the name Country refers to this property,
                ' not to the Country class declared above.
                Return Me.countryField
            End Get
            Set
                Me.countryField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property DateChanged() As Date
            Get
                Return Me.dateChangedField
            End Get
            Set
                Me.dateChangedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property DateCreated() As Date
            Get
                Return Me.dateCreatedField
            End Get
            Set
                Me.dateCreatedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(False)>  _
        Public Property DisableOrgNoCheck() As Boolean
            Get
                Return Me.disableOrgNoCheckField
            End Get
            Set
                Me.disableOrgNoCheckField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "0.0")>  _
        Public Property Discount() As Decimal
            Get
                ' Scale is kept on the stored value, so a discount read back may print as 0.0 even
                ' though it compares equal to 0.
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property EmailAddresses() As EmailAddress()
            Get
                Return Me.emailAddressesField
            End Get
            Set
                Me.emailAddressesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "-32768")>  _
        Public Property Employees() As Short
            Get
                ' A result of -32768 means the count was never set or arrived as that value.
                Return Me.employeesField
            End Get
            Set
                Me.employeesField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ExternalNo() As String
            Get
                Return Me.externalNoField
            End Get
            Set
                Me.externalNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Long), "0")>  _
        Public Property Id() As Long
            Get
                ' 0 is returned both for a record without an Id element and for one whose Id was
                ' explicitly 0.
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property IncorporationDate() As Date
            Get
                Return Me.incorporationDateField
            End Get
            Set
                Me.incorporationDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property IndustryId() As Integer
            Get
                ' Integer.MinValue read back means no industry id was supplied.
                Return Me.industryIdField
            End Get
            Set
                Me.industryIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property InvoiceEmail() As String
            Get
                Return Me.invoiceEmailField
            End Get
            Set
                Me.invoiceEmailField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property InvoiceMethod() As InvoiceMethodType
            Get
                Return Me.invoiceMethodField
            End Get
            Set
                Me.invoiceMethodField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsCompany() As Boolean
            Get
                ' Returns False for a record deserialized without an IsCompany element.
                Return Me.isCompanyField
            End Get
            Set
                Me.isCompanyField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Language() As String
            Get
                Return Me.languageField
            End Get
            Set
                Me.languageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property MemberNo() As Integer
            Get
                ' Integer.MinValue here marks a member number that was never supplied.
                Return Me.memberNoField
            End Get
            Set
                Me.memberNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property NickName() As String
            Get
                Return Me.nickNameField
            End Get
            Set
                Me.nickNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property OrganizationNumber() As String
            Get
                Return Me.organizationNumberField
            End Get
            Set
                Me.organizationNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Long), "0")>  _
        Public Property Owner() As Long
            Get
                Return Me.ownerField
            End Get
            Set
                Me.ownerField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property PaymentOptions() As PaymentOptions
            Get
                ' The property shares its name with its PaymentOptions type; it returns the enum
                ' value last stored.
                Return Me.paymentOptionsField
            End Get
            Set
                Me.paymentOptionsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PhoneNumbers() As PhoneNumber()
            Get
                Return Me.phoneNumbersField
            End Get
            Set
                Me.phoneNumbersField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property PriceListId() As Integer
            Get
                Return Me.priceListIdField
            End Get
            Set
                Me.priceListIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "-79228162514264337593543950335")>  _
        Public Property Profit() As Decimal
            Get
                ' Decimal.MinValue read back means no profit figure was supplied.
                Return Me.profitField
            End Get
            Set
                Me.profitField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property SaleTypeGroupId() As Integer
            Get
                Return Me.saleTypeGroupIdField
            End Get
            Set
                Me.saleTypeGroupIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "-79228162514264337593543950335")>  _
        Public Property ShareCapital() As Decimal
            Get
                Return Me.shareCapitalField
            End Get
            Set
                Me.shareCapitalField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property Status() As Integer
            Get
                ' Returns an Integer code, not an instance of the Status class.
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Supplier() As Boolean
            Get
                Return Me.supplierField
            End Get
            Set
                Me.supplierField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property TermsOfDeliveryId() As Integer
            Get
                Return Me.termsOfDeliveryIdField
            End Get
            Set
                Me.termsOfDeliveryIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "-79228162514264337593543950335")>  _
        Public Property Turnover() As Decimal
            Get
                ' As with Profit and ShareCapital, Decimal.MinValue read back means no turnover
                ' was supplied.
                Return Me.turnoverField
            End Get
            Set
                Me.turnoverField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Url() As String
            Get
                Return Me.urlField
            End Get
            Set
                Me.urlField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(False)>  _
        Public Property UseNewNullBehaviour() As Boolean
            Get
                ' Returns False unless the caller set it or the XML carried True.
                Return Me.useNewNullBehaviourField
            End Get
            Set
                Me.useNewNullBehaviourField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property VatNo() As String
            Get
                Return Me.vatNoField
            End Get
            Set
                ' Assigning the empty string or Nothing leaves VatNo out of the next serialized
                ' form.
                Me.vatNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property WebPassword() As String
            Get
                Return Me.webPasswordField
            End Get
            Set
                Me.webPasswordField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property WebUserName() As String
            Get
                Return Me.webUserNameField
            End Get
            Set
                Me.webUserNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property DeliveryName() As String
            Get
                Return Me.deliveryNameField
            End Get
            Set
                ' Assigning Nothing or the declared default both suppress the DeliveryName
                ' element.
                Me.deliveryNameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCustomerIdsByUsernameCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the return values of the finished call; only element 0 is read below.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code inside the same assembly can build these event arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class records the error, cancel flag and user state that
            ' RaiseExceptionIfNecessary checks later.
            MyBase.New(exception, cancelled, userState)
            ' Keeps the caller's array reference without copying it.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer()
            Get
                ' Throws a TargetInvocationException wrapping Error when the call failed, or an
                ' InvalidOperationException when it was cancelled, before any result is read.
                Me.RaiseExceptionIfNecessary
                ' A direct array cast: Nothing in element 0 yields Nothing, while any object that
                ' is not an Integer array throws InvalidCastException.
                Return CType(Me.results(0),Integer())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCompanyIdCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Same contract as the other completion classes: the results array is stored, the rest
        ''' goes to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Long
            Get
                ' Reading Result on a failed or cancelled call throws here, so Error and Cancelled
                ' should be checked first.
                Me.RaiseExceptionIfNecessary
                ' CType from Object to Long goes through the Visual Basic conversion rules, so
                ' Nothing becomes 0 and a boxed value of another numeric type is converted rather
                ' than rejected.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCompanyIdFromConsumerCompanyNoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the array as handed over; a Nothing or empty array only fails later, when Result
        ''' indexes it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Long
            Get
                ' No value is produced for a cancelled call; the getter throws instead.
                Me.RaiseExceptionIfNecessary
                ' Yields a Long; a missing element 0 reads as 0, which looks the same as a real 0
                ' result.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SaveCompanyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' The base constructor runs first so the error state exists before the results are
        ''' attached.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Long
            Get
                ' Guards the read so a failed save is reported as an exception rather than as a
                ' default id.
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Long; a boxed Integer in that slot is widened rather than
                ' refused.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CheckCompanyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the results array for the Boolean answer read by Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' A failed check throws here instead of looking like a False answer.
                Me.RaiseExceptionIfNecessary
                ' Nothing in element 0 converts to False, so an absent value reads the same as a
                ' negative answer.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCompaniesDetailedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' The array reference is kept as given, so changes to it after construction affect Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CompanyItem()
            Get
                ' Throws before the cast when the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                ' Returns the CompanyItem array itself; Nothing in element 0 gives Nothing, not an
                ' empty array.
                Return CType(Me.results(0),CompanyItem())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCountryListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Constructed once per completed call; no instance here changes after this constructor.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Country()
            Get
                ' Error and cancellation are checked before element 0 is touched.
                Me.RaiseExceptionIfNecessary
                ' Any element type other than a Country array in element 0 throws
                ' InvalidCastException.
                Return CType(Me.results(0),Country())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetContactListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the results; the base class keeps the user state so concurrent calls can be told
        ''' apart.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Contact()
            Get
                ' Throws when the call ended with an error or a cancellation.
                Me.RaiseExceptionIfNecessary
                ' A reference cast to a Contact array; elements are not copied.
                Return CType(Me.results(0),Contact())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetTermsOfDeliveryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Same storage pattern as the other completion classes in this namespace.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DeliveryTerm()
            Get
                ' A failed call surfaces here, with the original exception as the inner exception.
                Me.RaiseExceptionIfNecessary
                ' Returns the DeliveryTerm array from element 0, or Nothing if that slot held
                ' Nothing.
                Return CType(Me.results(0),DeliveryTerm())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the results array for the notes returned by the call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As NoteData()
            Get
                ' Guard against reading results from a failed or cancelled call.
                Me.RaiseExceptionIfNecessary
                ' Casts element 0 to a NoteData array; the notes are the same objects the
                ' deserializer produced.
                Return CType(Me.results(0),NoteData())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetAllNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Identical in shape to the GetNotes completion class, but a separate type so each call
        ''' has its own event signature.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As NoteData()
            Get
                ' Throws for a failed or cancelled call before any notes are returned.
                Me.RaiseExceptionIfNecessary
                ' Nothing in element 0 gives Nothing; callers iterating the result should allow
                ' for that.
                Return CType(Me.results(0),NoteData())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class AddNoteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the array whose first element is the Integer answer of the add call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' An exception here means the add did not report success; no default number is
                ' returned.
                Me.RaiseExceptionIfNecessary
                ' Nothing in element 0 converts to 0 under the Visual Basic rules instead of
                ' throwing.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCompanyStatusListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Keeps the status list results for the Result getter.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Status()
            Get
                ' Checks error and cancel state first, like every completion class here.
                Me.RaiseExceptionIfNecessary
                ' Casts to an array of the Status class declared at the top of this namespace.
                Return CType(Me.results(0),Status())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetDiscountMatrixCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the results for the discount matrix call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Discount()
            Get
                ' Throws on error or cancellation before the array is read.
                Me.RaiseExceptionIfNecessary
                ' Returns a Discount array; this type is distinct from CompanyItem's Discount
                ' property, which is a Decimal.
                Return CType(Me.results(0),Discount())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetFullDiscountMatrixCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Same storage as the plain discount matrix class; the two differ only in which call
        ''' raises them.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Discount()
            Get
                ' Failure and cancellation become exceptions here rather than an empty result.
                Me.RaiseExceptionIfNecessary
                ' A reference cast, so the array returned is the one the call produced.
                Return CType(Me.results(0),Discount())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SaveCategoryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the array whose first element is the Integer answer of the category save.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' A failed save throws here instead of returning a number.
                Me.RaiseExceptionIfNecessary
                ' A missing value converts to 0 rather than raising an error.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCategoryListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the category list results.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Category()
            Get
                ' Guard against reading a result that was never produced.
                Me.RaiseExceptionIfNecessary
                ' Returns the Category array from element 0, or Nothing.
                Return CType(Me.results(0),Category())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCustomerCategoryListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the results whose first element is an Integer array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer()
            Get
                ' Throws when the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                ' The same Integer array cast as the username lookup; an empty array and Nothing
                ' are both possible results.
                Return CType(Me.results(0),Integer())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCompanyNoListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the results for the company number list call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CompanyNo()
            Get
                ' Error state is checked before the array is read.
                Me.RaiseExceptionIfNecessary
                ' Casts element 0 to a CompanyNo array; a different element type throws
                ' InvalidCastException.
                Return CType(Me.results(0),CompanyNo())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DeleteCompanyNoListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the array whose first element is the Integer answer of the delete call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' Throws for a failed or cancelled delete before any count is read.
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Integer; Nothing becomes 0, the same as a real 0 answer.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
End Namespace
