' Records a link between a contact and a company. It holds the contact's first and last name, a
' role given both as text and as a numeric id, and the contact's phone numbers, e-mail addresses
' and a fax number. Company keeps these in its Relations array. Scalar fields start at markers
' equal to their DefaultValueAttribute, so the XML serializer omits any value never set.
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
    Partial Public Class Relation
        
        Inherits Object
        
        ''' <summary>
        ''' ContactId and CompanyId both start at Integer.MinValue, which is never written. A
        ''' relation built with New and given only FirstName is sent with a single FirstName
        ''' element.
        ''' </summary>
        Private contactIdField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' CompanyId here is stored apart from the Id of any Company whose Relations array holds
        ''' this object, and nothing copies one to the other.
        ''' </summary>
        Private companyIdField As Integer = Integer.MinValue
        
        Private firstNameField As String = ""
        
        Private lastNameField As String = ""
        
        ''' <summary>
        ''' Role and RoleId are stored separately and nothing keeps them in step, so either can be
        ''' sent without the other.
        ''' </summary>
        Private roleField As String = ""
        
        Private roleIdField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' PhoneNumbers and EmailAddresses have no initializer, so they stay Nothing and are
        ''' omitted until assigned.
        ''' </summary>
        Private phoneNumbersField As PhoneNumbers
        
        Private emailAddressesField As EmailAddresses
        
        ''' <summary>
        ''' Fax is a plain string beside PhoneNumbers, which has its own Fax slot. The two are not
        ''' linked, so setting one does not fill the other.
        ''' </summary>
        Private faxField As String = ""
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property ContactId() As Integer
            Get
                Return Me.contactIdField
            End Get
            Set
                Me.contactIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property CompanyId() As Integer
            Get
                Return Me.companyIdField
            End Get
            Set
                Me.companyIdField = value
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
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Role() As String
            Get
                Return Me.roleField
            End Get
            Set
                Me.roleField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property RoleId() As Integer
            Get
                Return Me.roleIdField
            End Get
            Set
                Me.roleIdField = value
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
        Public Property Fax() As String
            Get
                Return Me.faxField
            End Get
            Set
                Me.faxField = value
            End Set
        End Property
    End Class
    
End Namespace
