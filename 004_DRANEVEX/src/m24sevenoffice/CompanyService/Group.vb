' Describes a group as a tree: each Group has an id, a name, an optional type, its members and its
' child groups, and Children holds further Group objects of the same shape. Nothing in the class
' limits depth, so code that walks Children recursively relies on the data forming a tree.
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
    Partial Public Class Group
        
        Inherits Object
        
        ''' <summary>
        ''' Id and Name carry no defaults: Id is always written, as 0 if never set, and Name is
        ''' written only when not Nothing.
        ''' </summary>
        Private idField As Integer
        
        Private nameField As String
        
        ''' <summary>
        ''' Type is written only when TypeSpecified is True, as xsi:nil when the value is Nothing,
        ''' and reading XML that contains the element sets TypeSpecified to True.
        ''' </summary>
        Private typeField As System.Nullable(Of Integer)
        
        Private typeFieldSpecified As Boolean
        
        ''' <summary>
        ''' Members and Children start as Nothing, so code reading them should treat Nothing like an
        ''' empty list.
        ''' </summary>
        Private membersField() As GroupMember
        
        Private childrenField() As Group
        
        '''<remarks/>
        Public Property Id() As Integer
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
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
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Type() As System.Nullable(Of Integer)
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TypeSpecified() As Boolean
            Get
                Return Me.typeFieldSpecified
            End Get
            Set
                Me.typeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Members() As GroupMember()
            Get
                Return Me.membersField
            End Get
            Set
                Me.membersField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Children() As Group()
            Get
                Return Me.childrenField
            End Get
            Set
                Me.childrenField = value
            End Set
        End Property
    End Class
    
End Namespace
