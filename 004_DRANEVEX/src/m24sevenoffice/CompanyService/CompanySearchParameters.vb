' Gathers the filters for a company search: an external id, one id or a list of ids, a name, a
' change date, an e-mail, a phone number and an organization number. Each filter with a
' DefaultValueAttribute starts at that default, so a fresh object sends only the filters the
' caller sets. The class does not combine or check the filters; it only carries them into the XML.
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
    Partial Public Class CompanySearchParameters
        
        Inherits Object
        
        ''' <summary>
        ''' ExternalId alone has neither an initializer nor a default. It starts as Nothing, which
        ''' omits it, but an empty string set by a caller is written as an empty element.
        ''' </summary>
        Private externalIdField As String
        
        ''' <summary>
        ''' Integer.MinValue leaves CompanyId out, so a caller must set a real id to filter by it.
        ''' </summary>
        Private companyIdField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' CompanyIds starts as Nothing and is omitted. An array of three ids is written as three
        ''' entries inside one element, and it is sent whether or not CompanyId is also set.
        ''' </summary>
        Private companyIdsField() As Integer
        
        Private companyNameField As String = ""
        
        ''' <summary>
        ''' Zero ticks, 0001-01-01T00:00:00, matches the declared default, so ChangedAfter is sent
        ''' only once it is set to any later moment.
        ''' </summary>
        Private changedAfterField As Date = New Date(0) 
        
        ''' <summary>
        ''' The e-mail, phone and organization number strings start as "" to match their defaults,
        ''' so an empty filter is never sent.
        ''' </summary>
        Private companyEmailField As String = ""
        
        Private companyPhoneField As String = ""
        
        Private organizationNumberField As String = ""
        
        '''<remarks/>
        Public Property ExternalId() As String
            Get
                Return Me.externalIdField
            End Get
            Set
                Me.externalIdField = value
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
        Public Property CompanyIds() As Integer()
            Get
                Return Me.companyIdsField
            End Get
            Set
                Me.companyIdsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property CompanyName() As String
            Get
                Return Me.companyNameField
            End Get
            Set
                Me.companyNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property ChangedAfter() As Date
            Get
                Return Me.changedAfterField
            End Get
            Set
                Me.changedAfterField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property CompanyEmail() As String
            Get
                Return Me.companyEmailField
            End Get
            Set
                Me.companyEmailField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property CompanyPhone() As String
            Get
                Return Me.companyPhoneField
            End Get
            Set
                Me.companyPhoneField = value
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
    End Class
    
End Namespace
