' One button of a ButtonMap, pairing an ID and a name with a text value.
Namespace WaiterApp.Models
Public Class MapButton
    Public Property Id As Integer
    Public Property Name As String
    Public Property Value As String
End Class
End Namespace
