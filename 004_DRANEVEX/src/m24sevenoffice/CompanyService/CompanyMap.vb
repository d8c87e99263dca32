' Links one company id to an external id, tagged with an integer map type; Company holds an array
' of these in its Maps member. Unlike Company, these fields have no marker defaults. MapType and
' CompanyId are always written, as 0 when never set, and ExternalId is written only when not
' Nothing.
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
    Partial Public Class CompanyMap
        
        Inherits Object
        
        ''' <summary>
        ''' Any integer is accepted and passed through unchecked, and 0 is sent when the caller
        ''' never sets it.
        ''' </summary>
        Private mapTypeField As Integer
        
        Private externalIdField As String
        
        Private companyIdField As Integer
        
        '''<remarks/>
        Public Property MapType() As Integer
            Get
                Return Me.mapTypeField
            End Get
            Set
                Me.mapTypeField = value
            End Set
        End Property
        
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
        Public Property CompanyId() As Integer
            Get
                Return Me.companyIdField
            End Get
            Set
                Me.companyIdField = value
            End Set
        End Property
    End Class
    
End Namespace
