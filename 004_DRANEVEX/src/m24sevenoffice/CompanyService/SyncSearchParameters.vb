' Carries the filters for a search: a page number, an optional active filter and two lower time
' bounds, one on change and one on registration. Page and both dates start at their declared
' defaults, so they are omitted until set. Active is nullable without a Specified flag, so it is
' always written, as xsi:nil when Nothing.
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
    Partial Public Class SyncSearchParameters
        
        Inherits Object
        
        ''' <summary>
        ''' Integer.MinValue omits Page; this class does not fix whether pages are counted from 0 or
        ''' 1.
        ''' </summary>
        Private pageField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' Nothing sends a nil Active element, and True or False sends that value, so the three
        ''' states stay distinct in the XML.
        ''' </summary>
        Private activeField As System.Nullable(Of Boolean)
        
        Private changedAfterField As Date = New Date(0) 
        
        ''' <summary>
        ''' Zero ticks matches the default, so RegisteredAfter and ChangedAfter are sent only when
        ''' set later than 0001-01-01T00:00:00.
        ''' </summary>
        Private registeredAfterField As Date = New Date(0) 
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property Page() As Integer
            Get
                Return Me.pageField
            End Get
            Set
                Me.pageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Active() As System.Nullable(Of Boolean)
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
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
        <System.ComponentModel.DefaultValueAttribute(GetType(Date), "0001-01-01T00:00:00")>  _
        Public Property RegisteredAfter() As Date
            Get
                Return Me.registeredAfterField
            End Get
            Set
                Me.registeredAfterField = value
            End Set
        End Property
    End Class
    
End Namespace
