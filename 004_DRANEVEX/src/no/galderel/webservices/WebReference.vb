' Declares parts of generated SOAP client proxies, split over two namespaces: event handler
' delegates for asynchronous call completions and an enum of outcomes for sending email. Each
' delegate is the signature of a completion event raised when its call finishes, with an event
' args type named after that call. The SendResult handler takes plain AsyncCompletedEventArgs, so
' that call carries no result value. XmlSerializer maps SendEmailReturn members to and from XML
' text by member name, in the service's own XML namespace.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.webservices
    
    ''' <summary>
    ''' SendEmail and SendEmailWithoutTracking each get their own handler type, so a subscriber can
    ''' tell the two completions apart by signature.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub SendEmailCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailCompletedEventArgs)
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://WebServices.GaldeRel.no/WebServices"),  _
     System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34230")>  _
    Public Enum SendEmailReturn
        
        '''<remarks/>
        Success
        
        '''<remarks/>
        WrongPassword
        
        '''<remarks/>
        NoEmailTracking
        
        '''<remarks/>
        EmailTrackingDeactivated
        
        '''<remarks/>
        EmptyFrom
        
        '''<remarks/>
        EmptyTo
        
        '''<remarks/>
        MalformedFrom
        
        '''<remarks/>
        MalformedTo
        
        '''<remarks/>
        SQLError
        
        '''<remarks/>
        SendingError
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub SendEmailWithoutTrackingCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailWithoutTrackingCompletedEventArgs)
    
End Namespace

Namespace no.galderel.webservices1
    
    ''' <summary>
    ''' These delegates sit in a second namespace, so their names cannot clash with those declared
    ''' above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ExecuteCommandCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteCommandCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub PlaceCommandCompletedEventHandler(ByVal sender As Object, ByVal e As PlaceCommandCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub SendResultCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
End Namespace
