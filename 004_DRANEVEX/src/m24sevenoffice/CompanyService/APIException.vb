' Holds an error report carried inside a service payload: a type name, a message and a stack
' trace, each a plain string. None of the strings has a default, so the serializer writes each one
' only when it is not Nothing. The public properties store and return the backing fields
' unchanged, and Company exposes one of these as its APIException member.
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
    Partial Public Class APIException
        
        Inherits Object
        
        ''' <summary>
        ''' Starts as Nothing, and reading XML without a Type element leaves it Nothing, so callers
        ''' must check it before use.
        ''' </summary>
        Private typeField As String
        
        Private messageField As String
        
        Private stackTraceField As String
        
        '''<remarks/>
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property StackTrace() As String
            Get
                Return Me.stackTraceField
            End Get
            Set
                Me.stackTraceField = value
            End Set
        End Property
    End Class
    
End Namespace
