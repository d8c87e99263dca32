''' <summary>
''' Carries an error message to event handlers, and a handler may set Cancel. CanCancel is fixed at
''' construction and reports whether cancelling was offered.
''' </summary>
Public Class ErrorMessageEventArgs
    Inherits EventArgs

    Private mMessage As String
    Private mCancel As Boolean
    Private mCanCancel As Boolean

    ''' <summary>
    ''' This constructor leaves CanCancel False.
    ''' </summary>
    Public Sub New(Message As String)
        mMessage = Message
    End Sub

    Public Sub New(Message As String, canCancel As Boolean)
        mMessage = Message
        mCanCancel = canCancel
    End Sub

    Public ReadOnly Property Message As String
        Get
            Return mMessage
        End Get
    End Property

    Public ReadOnly Property CanCancel As Boolean
        Get
            Return mCanCancel
        End Get
    End Property

    ''' <summary>
    ''' Cancel stays writable even when CanCancel is False, since nothing here checks it.
    ''' </summary>
    Public Property Cancel() As Boolean
        Get
            Return mCancel
        End Get
        Set(value As Boolean)
            mCancel = value
        End Set
    End Property

End Class
