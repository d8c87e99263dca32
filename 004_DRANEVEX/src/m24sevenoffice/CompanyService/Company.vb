' Carries one company record in both directions: identity and names, address, phone and e-mail
' groups, bank and ledger settings, financial figures, relations to contacts and external id maps.
' Most scalar fields start at a marker equal to their DefaultValueAttribute, such as
' Integer.MinValue, Short.MinValue, Decimal.MinValue, an empty string or 0001-01-01T00:00:00, so
' the XML serializer leaves out any value never set. The three nullable Booleans instead depend on
' a paired Specified flag that must be True before the value is sent. Nested objects and arrays
' are held by reference and omitted while Nothing.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.CompanyService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class Company
        
        Inherits Object
        
        ''' <summary>
        ''' Has no default, so it is written only when not Nothing, and it stays Nothing after
        ''' reading XML that lacks the element.
        ''' </summary>
        Private aPIExceptionField As APIException
        
        ''' <summary>
        ''' Integer.MinValue means no id; at that value the DefaultValueAttribute makes the
        ''' serializer skip the Id element. Example: a Company built with New and given only Name is
        ''' written with a Name element and no Id element.
        ''' </summary>
        Private idField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' The string fields start as "" to match their declared default, so an empty value is not
        ''' sent. A string set to Nothing is not sent either, and after reading XML without the
        ''' element the field keeps its "" start value.
        ''' </summary>
        Private externalIdField As String = ""
        
        Private organizationNumberField As String = ""
        
        Private nameField As String = ""
        
        Private firstNameField As String = ""
        
        Private nickNameField As String = ""
        
        ''' <summary>
        ''' Addresses, PhoneNumbers and EmailAddresses have no initializer, so they start as Nothing
        ''' and are left out of the XML until a caller assigns an object.
        ''' </summary>
        Private addressesField As Addresses
        
        Private phoneNumbersField As PhoneNumbers
        
        Private emailAddressesField As EmailAddresses
        
        Private urlField As String = ""
        
        Private countryField As String = ""
        
        Private noteField As String = ""
        
        Private invoiceLanguageField As String = ""
        
        ''' <summary>
        ''' CompanyType.None is both the start value and the declared default, so Type is written
        ''' only when it is set to another member.
        ''' </summary>
        Private typeField As CompanyType = CompanyType.None
        
        Private usernameField As String = ""
        
        ''' <summary>
        ''' Held as plain text like every other string here and written into the XML as given
        ''' whenever it differs from "".
        ''' </summary>
        Private passwordField As String = ""
        
        ''' <summary>
        ''' New Date(0) is zero ticks, 0001-01-01T00:00:00, the value named in the
        ''' DefaultValueAttribute, so a date left unset is not sent; DateCreated and DateChanged
        ''' follow the same rule.
        ''' </summary>
        Private incorporationDateField As Date = New Date(0) 
        
        Private dateCreatedField As Date = New Date(0) 
        
        ''' <summary>
        ''' Status, PriceList and Owner share the Integer.MinValue marker, so a real value of
        ''' -2147483648 cannot be sent: the serializer treats it as the default and omits it.
        ''' </summary>
        Private statusField As Integer = Integer.MinValue
        
        Private priceListField As Integer = Integer.MinValue
        
        Private ownerField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' The four bank account strings are independent; nothing in this class checks that they
        ''' are filled together or follow any format.
        ''' </summary>
        Private bankAccountNoField As String = ""
        
        Private bankAccountTypeField As String = ""
        
        Private bankAccountCountryField As String = ""
        
        Private bankAccountBicField As String = ""
        
        Private termsOfDeliveryIdField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' AccountDebit and AccountCredit start at 0 and declare 0 as their default. Unlike the
        ''' other numeric fields, a zero here cannot be told apart from unset, and a zero is never
        ''' written.
        ''' </summary>
        Private accountDebitField As Short = 0
        
        Private accountCreditField As Short = 0
        
        ''' <summary>
        ''' New Decimal(0, 0, 0, False, 1) is zero with scale one, 0.0, which compares equal to the
        ''' "0.0" default. A discount of zero is therefore not sent, while a discount of 5 is
        ''' written.
        ''' </summary>
        Private discountField As Decimal = New Decimal(0, 0, 0, False, CType(1, Byte))
        
        Private typeGroupField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' New Decimal(-1, -1, -1, True, 0) sets all 96 mantissa bits with a negative sign and
        ''' scale zero, giving Decimal.MinValue, -79228162514264337593543950335, the value named in
        ''' the attribute. ShareCapital, Turnover and Profit use it as the unset marker, so any real
        ''' amount, including zero or a negative figure, is sent.
        ''' </summary>
        Private shareCapitalField As Decimal = New Decimal(-1, -1, -1, True, CType(0, Byte))
        
        Private numberOfEmployeesField As Integer = Integer.MinValue
        
        Private turnoverField As Decimal = New Decimal(-1, -1, -1, True, CType(0, Byte))
        
        Private profitField As Decimal = New Decimal(-1, -1, -1, True, CType(0, Byte))
        
        ''' <summary>
        ''' IndustryId, MemberNo, TypeGroup, NumberOfEmployees and TermsOfDeliveryId follow the same
        ''' Integer.MinValue rule, so zero employees is sent while Integer.MinValue is not.
        ''' </summary>
        Private industryIdField As Integer = Integer.MinValue
        
        Private memberNoField As Integer = Integer.MinValue
        
        Private dateChangedField As Date = New Date(0) 
        
        ''' <summary>
        ''' False is both the start value and the default, so only True is written and an explicit
        ''' False cannot be sent.
        ''' </summary>
        Private blockInvoiceField As Boolean = False
        
        ''' <summary>
        ''' Relations and Maps are arrays held by reference. Nothing omits the element, while an
        ''' empty array still produces an empty element.
        ''' </summary>
        Private relationsField() As Relation
        
        Private mapsField() As CompanyMap
        
        ''' <summary>
        ''' The type is qualified in full because inside this class the bare name DistributionMethod
        ''' binds to the property of that name. Unchanged is both the start value and the declared
        ''' default, so it is never written.
        ''' </summary>
        Private distributionMethodField As DRANEVEX.m24sevenoffice.CompanyService.DistributionMethod = DRANEVEX.m24sevenoffice.CompanyService.DistributionMethod.Unchanged
        
        ''' <summary>
        ''' CurrencyType.LOCAL is both the start value and the default, so the currency is sent only
        ''' when set to another member.
        ''' </summary>
        Private currencyIdField As CurrencyType = CurrencyType.LOCAL
        
        ''' <summary>
        ''' Short.MinValue, -32768, is the unset marker for PaymentTime and both ledger account
        ''' fields, so a value of 0 is still sent while -32768 cannot be.
        ''' </summary>
        Private paymentTimeField As Short = -32768
        
        Private glnNumberField As String = ""
        
        ''' <summary>
        ''' Factoring, Private and ExplicitlySpecifyNewCompanyId each pair a nullable Boolean with a
        ''' Specified flag. The serializer writes the element only when the flag is True, writing
        ''' xsi:nil="true" if the value is Nothing, and it sets the flag to True when the element is
        ''' present in incoming XML.
        ''' </summary>
        Private factoringField As System.Nullable(Of Boolean)
        
        ''' <summary>
        ''' Starts False, so assigning Factoring alone changes nothing in the XML. Example:
        ''' Factoring = True with the flag False sends nothing, and with the flag True it sends
        ''' true.
        ''' </summary>
        Private factoringFieldSpecified As Boolean
        
        Private ledgerCustomerAccountField As Short = -32768
        
        Private ledgerSupplierAccountField As Short = -32768
        
        Private vatNumberField As String = ""
        
        ''' <summary>
        ''' Backs the property [Private], which needs brackets because Private is a Visual Basic
        ''' keyword; the element name in the XML stays Private.
        ''' </summary>
        Private privateField As System.Nullable(Of Boolean)
        
        Private privateFieldSpecified As Boolean
        
        ''' <summary>
        ''' ExplicitlySpecifyNewCompanyId follows the same pattern and is sent only when
        ''' ExplicitlySpecifyNewCompanyIdSpecified is True.
        ''' </summary>
        Private explicitlySpecifyNewCompanyIdField As System.Nullable(Of Boolean)
        
        Private explicitlySpecifyNewCompanyIdFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property APIException() As APIException
            Get
                Return Me.aPIExceptionField
            End Get
            Set
                Me.aPIExceptionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property Id() As Integer
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property ExternalId() As String
            Get
                Return Me.externalIdField
            End Get
            Set
                Me.externalIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property OrganizationNumber() As String
            Get
                Return Me.organizationNumberField
            End Get
            Set
                Me.organizationNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property NickName() As String
            Get
                Return Me.nickNameField
            End Get
            Set
                Me.nickNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Addresses() As Addresses
            Get
                Return Me.addressesField
            End Get
            Set
                ' Assigns the reference, so the Addresses object stays shared between the caller
                ' and this Company.
                Me.addressesField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PhoneNumbers() As PhoneNumbers
            Get
                Return Me.phoneNumbersField
            End Get
            Set
                Me.phoneNumbersField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property EmailAddresses() As EmailAddresses
            Get
                Return Me.emailAddressesField
            End Get
            Set
                Me.emailAddressesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Url() As String
            Get
                Return Me.urlField
            End Get
            Set
                Me.urlField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Country() As String
            Get
                Return Me.countryField
            End Get
            Set
                Me.countryField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Note() As String
            Get
                Return Me.noteField
            End Get
            Set
                Me.noteField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property InvoiceLanguage() As String
            Get
                Return Me.invoiceLanguageField
            End Get
            Set
                Me.invoiceLanguageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(CompanyType.None)>  _
        Public Property Type() As CompanyType
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Username() As String
            Get
                Return Me.usernameField
            End Get
            Set
                Me.usernameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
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
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property Status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property PriceList() As Integer
            Get
                Return Me.priceListField
            End Get
            Set
                Me.priceListField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property Owner() As Integer
            Get
                Return Me.ownerField
            End Get
            Set
                Me.ownerField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property BankAccountNo() As String
            Get
                Return Me.bankAccountNoField
            End Get
            Set
                Me.bankAccountNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property BankAccountType() As String
            Get
                Return Me.bankAccountTypeField
            End Get
            Set
                Me.bankAccountTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property BankAccountCountry() As String
            Get
                Return Me.bankAccountCountryField
            End Get
            Set
                Me.bankAccountCountryField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property BankAccountBic() As String
            Get
                Return Me.bankAccountBicField
            End Get
            Set
                Me.bankAccountBicField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property TermsOfDeliveryId() As Integer
            Get
                Return Me.termsOfDeliveryIdField
            End Get
            Set
                Me.termsOfDeliveryIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "0")>  _
        Public Property AccountDebit() As Short
            Get
                Return Me.accountDebitField
            End Get
            Set
                Me.accountDebitField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "0")>  _
        Public Property AccountCredit() As Short
            Get
                Return Me.accountCreditField
            End Get
            Set
                Me.accountCreditField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "0.0")>  _
        Public Property Discount() As Decimal
            Get
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property TypeGroup() As Integer
            Get
                Return Me.typeGroupField
            End Get
            Set
                Me.typeGroupField = value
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
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property NumberOfEmployees() As Integer
            Get
                Return Me.numberOfEmployeesField
            End Get
            Set
                Me.numberOfEmployeesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "-79228162514264337593543950335")>  _
        Public Property Turnover() As Decimal
            Get
                Return Me.turnoverField
            End Get
            Set
                Me.turnoverField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Decimal), "-79228162514264337593543950335")>  _
        Public Property Profit() As Decimal
            Get
                Return Me.profitField
            End Get
            Set
                Me.profitField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property IndustryId() As Integer
            Get
                Return Me.industryIdField
            End Get
            Set
                Me.industryIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property MemberNo() As Integer
            Get
                Return Me.memberNoField
            End Get
            Set
                Me.memberNoField = value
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
        <System.ComponentModel.DefaultValueAttribute(False)>  _
        Public Property BlockInvoice() As Boolean
            Get
                Return Me.blockInvoiceField
            End Get
            Set
                Me.blockInvoiceField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Relations() As Relation()
            Get
                Return Me.relationsField
            End Get
            Set
                ' Stores the caller's array itself, so later edits to that array's elements show
                ' up here too.
                Me.relationsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Maps() As CompanyMap()
            Get
                Return Me.mapsField
            End Get
            Set
                Me.mapsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(DRANEVEX.m24sevenoffice.CompanyService.DistributionMethod.Unchanged)>  _
        Public Property DistributionMethod() As DRANEVEX.m24sevenoffice.CompanyService.DistributionMethod
            Get
                Return Me.distributionMethodField
            End Get
            Set
                Me.distributionMethodField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(CurrencyType.LOCAL)>  _
        Public Property CurrencyId() As CurrencyType
            Get
                Return Me.currencyIdField
            End Get
            Set
                Me.currencyIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "-32768")>  _
        Public Property PaymentTime() As Short
            Get
                Return Me.paymentTimeField
            End Get
            Set
                Me.paymentTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property GlnNumber() As String
            Get
                Return Me.glnNumberField
            End Get
            Set
                Me.glnNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Factoring() As System.Nullable(Of Boolean)
            Get
                ' Returns Nothing both when no element arrived and when it arrived as nil;
                ' FactoringSpecified tells the two apart.
                Return Me.factoringField
            End Get
            Set
                Me.factoringField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FactoringSpecified() As Boolean
            Get
                ' XmlIgnore keeps this flag itself out of the XML; it only decides whether
                ' Factoring is written.
                Return Me.factoringFieldSpecified
            End Get
            Set
                Me.factoringFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "-32768")>  _
        Public Property LedgerCustomerAccount() As Short
            Get
                Return Me.ledgerCustomerAccountField
            End Get
            Set
                Me.ledgerCustomerAccountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "-32768")>  _
        Public Property LedgerSupplierAccount() As Short
            Get
                Return Me.ledgerSupplierAccountField
            End Get
            Set
                Me.ledgerSupplierAccountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property VatNumber() As String
            Get
                Return Me.vatNumberField
            End Get
            Set
                Me.vatNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property [Private]() As System.Nullable(Of Boolean)
            Get
                Return Me.privateField
            End Get
            Set
                Me.privateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PrivateSpecified() As Boolean
            Get
                Return Me.privateFieldSpecified
            End Get
            Set
                Me.privateFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ExplicitlySpecifyNewCompanyId() As System.Nullable(Of Boolean)
            Get
                ' As with Factoring, Nothing here covers both an absent element and a nil one, so
                ' check the Specified flag to tell them apart.
                Return Me.explicitlySpecifyNewCompanyIdField
            End Get
            Set
                Me.explicitlySpecifyNewCompanyIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExplicitlySpecifyNewCompanyIdSpecified() As Boolean
            Get
                Return Me.explicitlySpecifyNewCompanyIdFieldSpecified
            End Get
            Set
                Me.explicitlySpecifyNewCompanyIdFieldSpecified = value
            End Set
        End Property
    End Class
    
End Namespace
