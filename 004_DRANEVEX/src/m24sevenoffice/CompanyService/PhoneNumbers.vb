' Groups up to five phone numbers for one party, keyed by kind: home, fax, mobile, primary and
' work, each a PhoneNumber object. Both Company and Relation hold one of these. The properties
' store and return references, and a slot left Nothing is omitted from the XML.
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
    Partial Public Class PhoneNumbers
        
        Inherits Object
        
        ''' <summary>
        ''' All five slots start as Nothing, so a reader must check each one before use; a reply
        ''' without a Mobile element, for instance, leaves Mobile as Nothing.
        ''' </summary>
        Private homeField As PhoneNumber
        
        Private faxField As PhoneNumber
        
        Private mobileField As PhoneNumber
        
        ''' <summary>
        ''' Primary is a separate slot with no link to the other four, so setting Work does not
        ''' change Primary, or the reverse.
        ''' </summary>
        Private primaryField As PhoneNumber
        
        Private workField As PhoneNumber
        
        '''<remarks/>
        Public Property Home() As PhoneNumber
            Get
                Return Me.homeField
            End Get
            Set
                Me.homeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Fax() As PhoneNumber
            Get
                Return Me.faxField
            End Get
            Set
                Me.faxField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Mobile() As PhoneNumber
            Get
                Return Me.mobileField
            End Get
            Set
                Me.mobileField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Primary() As PhoneNumber
            Get
                Return Me.primaryField
            End Get
            Set
                Me.primaryField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Work() As PhoneNumber
            Get
                Return Me.workField
            End Get
            Set
                Me.workField = value
            End Set
        End Property
    End Class
    
End Namespace
