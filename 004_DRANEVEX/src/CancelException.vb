''' <summary>
''' Thrown when the user cancels a choice the code asked for (such as picking an article), so the
''' caller can end quietly instead of showing an error.
''' </summary>
Public Class CancelException
    Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
