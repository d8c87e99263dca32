' Completion arguments for the three asynchronous power-user calls of the licence service proxy.
' Each class passes the error, cancel flag and caller state to AsyncCompletedEventArgs and keeps
' the raw results array. Its Result property first checks for failure or cancellation and then
' casts the array's first element. Registering and unregistering both yield
' RegisterAsPowerUserResult, while logging in yields LoginPowerUserResult.
Namespace no.galderel.galderellicence

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LoginAsPowerUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Friend limits construction to code in this assembly.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As LoginPowerUserResult
            Get
                ' RaiseExceptionIfNecessary throws, wrapping Error, when the call failed, and
                ' throws InvalidOperationException when it was cancelled. A failed or cancelled
                ' call therefore never reaches the cast.
                Me.RaiseExceptionIfNecessary
                ' Element 0 of the results array holds the call's return value; a value of another
                ' type makes CType throw InvalidCastException.
                Return CType(Me.results(0),LoginPowerUserResult)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RegisterAsPowerUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As RegisterAsPowerUserResult
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(CType(Me.results(0),RegisterAsPowerUserResult),RegisterAsPowerUserResult)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class UnregisterAsPowerUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As RegisterAsPowerUserResult
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(CType(Me.results(0),RegisterAsPowerUserResult),RegisterAsPowerUserResult)
            End Get
        End Property
    End Class

End Namespace
