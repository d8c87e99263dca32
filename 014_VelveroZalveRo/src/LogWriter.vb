' Log front end of one application: each line goes to the target log (ILog) with the application's
' short name as its source, or to Trace while no target is set; counts what it writes.
Public Class LogWriter

    Public Class StatBag
        Inherits StatBagBase
        Protected Friend Write As Long
        Protected Friend Debug As Long
        Protected Friend AppError As Long
    End Class

    Public ReadOnly Name As String
    Public ShortName As String
    Public DebugMode As Boolean
    Public TargetLog As ILog
    Public ReadOnly Stats As New StatBag

    Public Sub New(ByVal sName As String, ByVal sShortName As String)
        Name = sName : ShortName = sShortName
    End Sub

    Public Function Write(ByVal sMessage As String, Optional ByVal lConnectionID As Long = 0) As Boolean
        Threading.Interlocked.Increment(Stats.Write)
        Dim oTarget As ILog = TargetLog
        If oTarget Is Nothing Then
            Trace.WriteLine(ShortName & ": " & sMessage) : Return True
        End If
        Return oTarget.Write(sMessage, ShortName, lConnectionID)
    End Function

    Public Function Debug(ByVal sMessage As String, Optional ByVal lConnectionID As Long = 0) As Boolean
        If Not DebugMode Then Return True
        Threading.Interlocked.Increment(Stats.Debug)
        Return Write("DEBUG " & sMessage, lConnectionID)
    End Function

    Public Function Info(ByVal sMessage As String, Optional ByVal lConnectionID As Long = 0) As Boolean
        Return Write("INFO " & sMessage, lConnectionID)
    End Function

    Public Function Warning(ByVal sMessage As String, Optional ByVal lConnectionID As Long = 0) As Boolean
        Return Write("WARNING " & sMessage, lConnectionID)
    End Function

    Public Function [Error](ByVal sMessage As String, Optional ByVal lConnectionID As Long = 0) As Boolean
        Return Write("ERROR " & sMessage, lConnectionID)
    End Function

    ' Called from a Catch block: names the function and the exception being handled.
    Public Function AppError(ByVal sFunction As String, Optional ByVal lConnectionID As Long = 0) As Boolean
        Threading.Interlocked.Increment(Stats.AppError)
        Dim oEx As Exception = Microsoft.VisualBasic.Information.Err.GetException()
        Return Write("APPERROR " & sFunction & If(oEx Is Nothing, "", ": " & oEx.ToString), lConnectionID)
    End Function

End Class
