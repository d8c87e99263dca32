' Groups four addresses of a company, for post, delivery, visit and invoice, each an Address
' object held by reference. The properties return and replace the stored object itself, so
' changing a returned Address changes what this Addresses holds. A slot left Nothing is left out
' when the object is written to XML, and a missing element reads back as Nothing.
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
    Partial Public Class Addresses
        
        Inherits Object
        
        ''' <summary>
        ''' No field here has an initializer, so a fresh Addresses has all four slots Nothing and
        ''' any code reading a nested value must guard against a missing address.
        ''' </summary>
        Private postField As Address
        
        Private deliveryField As Address
        
        Private visitField As Address
        
        Private invoiceField As Address
        
        '''<remarks/>
        Public Property Post() As Address
            Get
                Return Me.postField
            End Get
            Set
                Me.postField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Delivery() As Address
            Get
                Return Me.deliveryField
            End Get
            Set
                Me.deliveryField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Visit() As Address
            Get
                Return Me.visitField
            End Get
            Set
                Me.visitField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Invoice() As Address
            Get
                Return Me.invoiceField
            End Get
            Set
                Me.invoiceField = value
            End Set
        End Property
    End Class
    
End Namespace
