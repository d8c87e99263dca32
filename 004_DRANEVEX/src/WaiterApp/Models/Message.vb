' Pairs an order with a text, using public fields rather than properties.
Namespace WaiterApp.Models
Public Class Message
    Public Order As Order
    Public Text As String
End Class
End Namespace
