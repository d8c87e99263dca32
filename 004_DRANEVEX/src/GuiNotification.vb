' Event data asking the user interface to show a message box. Text, heading, buttons and icon are
' fixed at construction and exposed read-only, while Result is left for the handler to set with
' the user's answer.
Imports System.Windows.Forms

Public Class GuiNotification
    Inherits EventArgs

    Private mMessage As String
    Private mHeading As String
    Private mButtons As MessageBoxButtons
    Private mIcon As MessageBoxIcon

    ''' <summary>
    ''' Only message is required: heading defaults to empty, buttons to OK alone and icon to none.
    ''' </summary>
    Public Sub New(ByVal message As String, Optional ByVal heading As String = "", Optional ByVal buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.None)
        mMessage = message
        mHeading = heading
        mButtons = buttons
        mIcon = icon
    End Sub

    Public ReadOnly Property Heading() As String
        Get
            Return mHeading
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

    Public ReadOnly Property Buttons() As MessageBoxButtons
        Get
            Return mButtons
        End Get
    End Property

    Public ReadOnly Property Icon() As MessageBoxIcon
        Get
            Return mIcon
        End Get
    End Property

    Public Property Result As DialogResult

End Class
