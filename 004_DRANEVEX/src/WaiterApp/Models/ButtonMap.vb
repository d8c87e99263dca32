' Named group of MapButton entries; the constructor starts MapButtons as an empty list, not
' Nothing.
Namespace WaiterApp.Models
Public Class ButtonMap
    Public Property Id As Integer
    Public Property Name As String
    Public Property MapButtons As List(Of MapButton)
    Public Sub New()
        MapButtons = New List(Of MapButton)
    End Sub

End Class
End Namespace
