' Pairs an Order with a text, using public fields rather than properties.
Namespace WaiterApp.Models
Public Class Message
    Public Order As Models.Order
    Public Text As String
End Class
End Namespace
