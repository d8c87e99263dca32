' Holds one page of SyncCompany entries together with the paging counters: current page, total
' pages, total items and items per page. The counters are plain Long values with no defaults, so
' all four are always written and read as 0 when absent. Nothing in the class keeps them
' consistent with each other or with the length of Items.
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
    Partial Public Class PageOfSyncCompany
        
        Inherits Object
        
        ''' <summary>
        ''' TotalPages is stored as received and is not derived from TotalItems and ItemsPerPage.
        ''' The arithmetic that would give 3 pages for 45 items at 20 per page does not happen in
        ''' this class.
        ''' </summary>
        Private currentPageField As Long
        
        Private totalPagesField As Long
        
        Private totalItemsField As Long
        
        Private itemsPerPageField As Long
        
        Private itemsField() As SyncCompany
        
        ''' <summary>
        ''' Typed as Object, so its XML form depends on the runtime type of whatever is assigned.
        ''' </summary>
        Private contextField As Object
        
        '''<remarks/>
        Public Property CurrentPage() As Long
            Get
                Return Me.currentPageField
            End Get
            Set
                Me.currentPageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TotalPages() As Long
            Get
                Return Me.totalPagesField
            End Get
            Set
                Me.totalPagesField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TotalItems() As Long
            Get
                Return Me.totalItemsField
            End Get
            Set
                Me.totalItemsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ItemsPerPage() As Long
            Get
                Return Me.itemsPerPageField
            End Get
            Set
                Me.itemsPerPageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Items() As SyncCompany()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Context() As Object
            Get
                Return Me.contextField
            End Get
            Set
                Me.contextField = value
            End Set
        End Property
    End Class
    
End Namespace
