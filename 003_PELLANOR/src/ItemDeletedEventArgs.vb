''' <summary>
''' Carries one DoNotLog flag, False unless passed, for item-deleted handlers.
''' </summary>
Public Class ItemDeletedEventArgs
    Public DoNotLog As Boolean
    Public Sub New(Optional ByVal doNotLog As Boolean = False)
        Me.DoNotLog = doNotLog
    End Sub
End Class
