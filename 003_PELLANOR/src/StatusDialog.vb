Imports System.Windows.Forms

''' <summary>
''' The small window that shows what a long task is doing: the JSWC progress window (JSWC.Status,
''' opened on the program's window thread). GetStatusDialog returns Nothing when the program has no
''' open window (a service or a test), and the callers then run without one.
''' </summary>
Public Class StatusDialog
    Inherits JSWC.Status

    Public Shared Function GetStatusDialog(ByVal Text As String, ByVal Owner As IWin32Window) As StatusDialog
        If Application.OpenForms.Count = 0 Then Return Nothing
        Return New StatusDialog(Text)
    End Function

    Private Sub New(ByVal Text As String)
        MyBase.New(Text)
    End Sub
End Class
