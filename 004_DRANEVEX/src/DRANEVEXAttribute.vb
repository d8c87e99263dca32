' Adds a DRANEVEX attribute derived from ALTALIOAttribute whose constructor forwards all six arguments
' unchanged to the base.
Imports PELLANOR

Public Class DRANEVEXAttribute
    Inherits ALTALIOAttribute

    Public Sub New(ByVal PropertyType As PELLANOR.PropertyType, ByVal Format As String, ByVal Width As Integer, ByVal Message As String, ByVal MessageID As Integer, ByVal [Object] As String)
        MyBase.New(PropertyType, Format, Width, Message, MessageID, [Object])
    End Sub

End Class
