' Describes a category with an id, a name and two flags for whether it shows on contacts and on
' companies. Each field starts at the same value its DefaultValueAttribute names, so a freshly
' built Category matches all its defaults. The XML serializer therefore omits every element until
' a caller changes one.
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
    Partial Public Class Category
        
        Inherits Object
        
        ''' <summary>
        ''' Integer.MinValue marks an unset id; because it equals the declared default of
        ''' -2147483648, an id left at this value is not sent, and a reply without an Id element
        ''' leaves it here.
        ''' </summary>
        Private idField As Integer = Integer.MinValue
        
        Private nameField As String = ""
        
        ''' <summary>
        ''' Both flags start and default to False, so only True is ever written, and the XML cannot
        ''' tell a False that was set from one never set.
        ''' </summary>
        Private showContactField As Boolean = False
        
        Private showCompanyField As Boolean = False
        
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
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(False)>  _
        Public Property ShowContact() As Boolean
            Get
                Return Me.showContactField
            End Get
            Set
                Me.showContactField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(False)>  _
        Public Property ShowCompany() As Boolean
            Get
                Return Me.showCompanyField
            End Get
            Set
                Me.showCompanyField = value
            End Set
        End Property
    End Class
    
End Namespace
