''' <summary>
''' Forwards every argument unchanged to PELLANOR.ALTALIOAttribute.
''' </summary>
Public Class DRANEVEXAttribute
    Inherits PELLANOR.ALTALIOAttribute

    ''' <summary>
    ''' [Object] is bracketed because Object is a Visual Basic keyword; all six values keep the base
    ''' constructor's positional order.
    ''' </summary>
    Public Sub New(ByVal PropertyType As PELLANOR.PropertyType, ByVal Format As String, ByVal Width As Integer, ByVal Message As String, ByVal MessageID As Integer, ByVal [Object] As String)
        MyBase.New(PropertyType, Format, Width, Message, MessageID, [Object])
    End Sub
End Class
