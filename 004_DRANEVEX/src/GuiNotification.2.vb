''' <summary>
''' An EventArgs describing a message box to show. The message, heading, buttons and icon are fixed
''' in the constructor and are read-only. When omitted, they default to an empty heading, an OK
''' button and no icon. Result is the only writable property, through which a handler passes a
''' DialogResult back to whoever raised the event. It holds the enum's default until set.
''' </summary>
Public Class GuiNotification
    Inherits EventArgs
    Private mMessage As String
    Private mHeading As String
    Private mButtons As Windows.Forms.MessageBoxButtons
    Private mIcon As Windows.Forms.MessageBoxIcon
    Public Sub New(message As String, Optional heading As String = "", Optional buttons As Windows.Forms.MessageBoxButtons = Windows.Forms.MessageBoxButtons.OK, Optional icon As Windows.Forms.MessageBoxIcon = Windows.Forms.MessageBoxIcon.None)

        Me.mMessage = message

        Me.mHeading = heading
        Me.mButtons = buttons
        Me.mIcon = icon
    End Sub

    Public ReadOnly Property Heading() As String
        Get
            Return Me.mHeading
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return Me.mMessage
        End Get
    End Property
    Public ReadOnly Property Buttons() As MessageBoxButtons
        Get
            Return Me.mButtons
        End Get
    End Property

    Public ReadOnly Property Icon() As MessageBoxIcon
        Get
            Return Me.mIcon
        End Get
    End Property

    Public Property Result As DialogResult
End Class
