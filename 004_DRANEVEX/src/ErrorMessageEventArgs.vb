' Carries an error message to event handlers, plus whether the user may be offered to stop seeing
' it and the user's answer.
Public Class ErrorMessageEventArgs
    Inherits EventArgs
    ' Summary:
    '     Creates a new instance of ErrorMessageEventArgs
    '
    ' Parameters:
    '   Message:
    '     The exception message
    Public Sub New(ByVal Message As String)
        ' CanCancel and Cancel keep their default False here, so this form offers no
        ' suppression.
        Me.mMessage = Message
    End Sub

    Public Sub New(ByVal Message As String, ByVal canCancel As Boolean)
        Me.mMessage = Message
        Me.mCanCancel = canCancel
    End Sub

    ' Summary:
    '     The exception message
    Public ReadOnly Property Message As String
        Get
            Return Me.mMessage
        End Get
    End Property
    Private mMessage As String

    Public ReadOnly Property CanCancel As Boolean
        Get
            Return Me.mCanCancel
        End Get
    End Property
    Private mCanCancel As Boolean

    'summary:
    ' Set Cancel to true to stop asking this question anymore
    Public Property Cancel As Boolean
        Get
            Return Me.mCancel
        End Get
        Set(value As Boolean)
            ' Cancel is the only writable member, so it is the one value a handler can pass
            ' back through the shared instance; nothing here ties it to CanCancel.
            Me.mCancel = value
        End Set
    End Property
    Private mCancel As Boolean
End Class
