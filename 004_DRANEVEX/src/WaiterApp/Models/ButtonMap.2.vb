' A named collection of MapButton entries, starting empty, with an integer Id.
Namespace WaiterApp.Models
Public Class ButtonMap
    Public Property Id As Integer
    Public Property Name As String
    Public Property MapButtons As New List(Of MapButton)
End Class
End Namespace
