' Completion delegates of the authentication service proxy that no other file of the reference holds.
Namespace com.m24sevenoffice.AuthenticateService

    ''' <summary>
    ''' Each delegate has the sender-and-arguments shape of a .NET event handler. A handler for one
    ''' completed call checks Error and Cancelled, then reads the answer from the arguments' Result.
    ''' </summary>
    Public Delegate Sub AuthenticateByTokenCompletedEventHandler(ByVal sender As Object, ByVal e As AuthenticateByTokenCompletedEventArgs)
    Public Delegate Sub LoginCompletedEventHandler(ByVal sender As Object, ByVal e As LoginCompletedEventArgs)
    Public Delegate Sub HasSessionCompletedEventHandler(ByVal sender As Object, ByVal e As HasSessionCompletedEventArgs)
    Public Delegate Sub GetIdentityCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentityCompletedEventArgs)
    Public Delegate Sub GetIdentitiesCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentitiesCompletedEventArgs)
    Public Delegate Sub SetIdentityCompletedEventHandler(ByVal sender As Object, ByVal e As SetIdentityCompletedEventArgs)
    Public Delegate Sub SetIdentityByIdCompletedEventHandler(ByVal sender As Object, ByVal e As SetIdentityByIdCompletedEventArgs)
    Public Delegate Sub GetIdentitiesWithCredentialCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentitiesWithCredentialCompletedEventArgs)
    Public Delegate Sub GetIdentitiesWithCredentialByServiceCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentitiesWithCredentialByServiceCompletedEventArgs)

    ''' <summary>
    ''' Carries a finished asynchronous login's answer. The base class holds the error, the cancel
    ''' flag and the caller's state object passed to the constructor.
    ''' </summary>
    Public Class LoginCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                ' Throws instead of returning when the call failed or was cancelled, so reading
                ' Result is only valid on success.
                Me.RaiseExceptionIfNecessary
                ' The first entry of results is the call's return value; an empty array would
                ' throw here.
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class


End Namespace
