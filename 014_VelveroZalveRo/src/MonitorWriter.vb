' Hands events of one application to the monitor that the settings give (TargetMonitor), when it has an AddEvent.
Public Class MonitorWriter

    Public ReadOnly ApplicationID As Int32
    Public ReadOnly Name As String
    Public TargetMonitor As Object

    Public Sub New(ByVal iApplicationID As Int32, ByVal sName As String)
        ApplicationID = iApplicationID : Name = sName
    End Sub

    Public Function AddEvent(ByVal sEvent As String, ByVal sSource As String, ByVal eStatus As MonitorEventStatus, ByVal oData As Object, ByVal sMessage As String) As Boolean
        Dim oTarget As Object = TargetMonitor
        If oTarget Is Nothing Then Return False
        Return CBool(oTarget.AddEvent(sEvent, sSource, eStatus, oData, sMessage))
    End Function

End Class
