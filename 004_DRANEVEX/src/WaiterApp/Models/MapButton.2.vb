' A single entry with an Id, a display Name and a string Value.
Namespace WaiterApp.Models
Public Class MapButton
    Public Property Id As Integer
    Public Property Name As String
    Public Property Value As String
End Class
End Namespace
