' Adds a DRANEVEX attribute derived from ALTALIOAttribute whose constructor forwards all six arguments
' unchanged to the base.
Imports PELLANOR

Public Class DRANEVEXAttribute
    Inherits ALTALIOAttribute

    Public Sub New(ByVal PropertyType As PELLANOR.PropertyType, Optional ByVal Format As String = "", Optional ByVal Width As Integer = 100, Optional ByVal Message As String = "", Optional ByVal MessageID As Integer = 0, Optional ByVal [Object] As String = "")
        MyBase.New(PropertyType, Format, Width, Message, MessageID, [Object])
    End Sub

End Class
