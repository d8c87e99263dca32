Imports System.Windows.Forms

''' <summary>
''' A small window that shows what a long task is doing, opened on the program's window thread.
''' GetStatusDialog returns Nothing when the program has no open window (a service or a test), and
''' the callers then run without one.
''' </summary>
Public Class StatusDialog
    Inherits Form

    Private mLabel As New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter}

    Public Shared Function GetStatusDialog(ByVal Text As String, ByVal Owner As IWin32Window) As Object
        If Application.OpenForms.Count = 0 Then Return Nothing
        Dim main As Form = Application.OpenForms(0)
        Return main.Invoke(Function()
                               Dim d As New StatusDialog
                               d.mLabel.Text = Text
                               d.Show(Owner)
                               Return d
                           End Function)
    End Function

    Private Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterScreen
        Size = New Drawing.Size(320, 90)
        Controls.Add(mLabel)
    End Sub

    Public Sub DisplayText(ByVal Text As String)
        Invoke(Sub() mLabel.Text = Text)
    End Sub

    Public Sub Unload()
        Invoke(Sub() Close())
    End Sub
End Class
