' Declares XML-serialised types for the licence web-service proxy: result enums for power-user
' login and logout, delegate types for each asynchronous call's completion event, and the
' event-argument class that carries an asynchronous logout's result. The Licence class switches on
' LoginPowerUserResult after a power-user login. The serializer matches enum members by name
' against the service's reply, so renaming or removing a member breaks reading replies that use
' it.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.galderellicence
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.licence-service.example/licence")>  _
    Public Enum LoginPowerUserResult
        
        '''<remarks/>
        OK
        
        '''<remarks/>
        NoFreePowerUsers
        
        '''<remarks/>
        LicenceHasNoPowerUsers
        
        '''<remarks/>
        Problem
        
        '''<remarks/>
        YouAreNotAPowerUser
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.licence-service.example/licence")>  _
    Public Enum LogoutPowerUserResult
        
        '''<remarks/>
        LicenceHasNoPowerUsers
        
        '''<remarks/>
        Problem
        
        '''<remarks/>
        UserNotLoggedInAsPowerUser
        
        '''<remarks/>
        OK
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")>  _
    Public Delegate Sub LoginAsPowerUserCompletedEventHandler(ByVal sender As Object, ByVal e As LoginAsPowerUserCompletedEventArgs)
    
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")>  _
    Public Delegate Sub LogoutAsPowerUserCompletedEventHandler(ByVal sender As Object, ByVal e As LogoutAsPowerUserCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LogoutAsPowerUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw reply values from the service. Element 0 holds the logout result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so instances can be created only inside this assembly. The base
        ''' constructor keeps the error, the cancellation flag and the caller's state object.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As LogoutPowerUserResult
            Get
                ' Raises an exception when the call failed or was cancelled, so reading Result
                ' never hands back a value from a failed call.
                Me.RaiseExceptionIfNecessary
                ' Unboxes element 0 of the reply as the logout result.
                Return CType(CType(Me.results(0),LogoutPowerUserResult),LogoutPowerUserResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")>  _
    Public Delegate Sub RegisterAsPowerUserCompletedEventHandler(ByVal sender As Object, ByVal e As RegisterAsPowerUserCompletedEventArgs)
    
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")>  _
    Public Delegate Sub UnregisterAsPowerUserCompletedEventHandler(ByVal sender As Object, ByVal e As UnregisterAsPowerUserCompletedEventArgs)
    
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")>  _
    Public Delegate Sub GetLicenceCompletedEventHandler(ByVal sender As Object, ByVal e As GetLicenceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")>  _
    Public Delegate Sub UpdateVersionNoCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")>  _
    Public Delegate Sub ReportErrorCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
End Namespace
