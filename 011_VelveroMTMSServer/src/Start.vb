' The start of the MTMS server: creates MTMSServer, reads its settings XML and starts it.
' Usage: Velvero.MTMS.Server.exe [settings.xml]  (default: Settings.xml beside the exe);
' it runs until Enter is pressed or the process is ended.
Module Start
    Function Main(ByVal args As String()) As Integer
        Dim oServer As New MTMSServer
        Dim sFile As String = If(args.Length > 0, args(0), AppDomain.CurrentDomain.BaseDirectory & "Settings.xml")
        If Not oServer.Settings(sFile) OrElse Not oServer.ServerStart() Then
            Console.Error.WriteLine("MTMS server failed to start with " & sFile)
            Return 1
        End If
        Console.WriteLine("MTMS server started")
        If Console.ReadLine() Is Nothing Then System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
        oServer.ServerStop()
        Return 0
    End Function
End Module
