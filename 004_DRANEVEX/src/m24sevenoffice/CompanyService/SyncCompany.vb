' Summarises one company with its id, external id, last change and registration times, and an
' active flag; PageOfSyncCompany carries arrays of these. CompanyId, ExternalId and DateChanged
' start at values equal to their declared defaults and are left out of the XML while unchanged.
' DateRegistered and Active have no default and are always written.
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
    Partial Public Class SyncCompany
        
        Inherits Object
        
        Private companyIdField As Integer = Integer.MinValue
        
        Private externalIdField As String = ""
        
        Private dateChangedField As Date = New Date(0) 
        
        ''' <summary>
        ''' Without an initializer this Date starts as zero ticks, 0001-01-01T00:00:00, the same
        ''' value DateChanged treats as unset. With no DefaultValueAttribute here, that value is
        ''' still written.
        ''' </summary>
        Private dateRegisteredField As Date
        
        ''' <summary>
        ''' Active is a plain Boolean that is always written, so a missing element in a reply reads
        ''' as False rather than as unknown.
        ''' </summary>
        Private activeField As Boolean
        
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
        Public Property ExternalId() As String
            Get
                Return Me.externalIdField
            End Get
            Set
                Me.externalIdField = value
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
        Public Property DateRegistered() As Date
            Get
                Return Me.dateRegisteredField
            End Get
            Set
                Me.dateRegisteredField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
            End Set
        End Property
    End Class
    
End Namespace
