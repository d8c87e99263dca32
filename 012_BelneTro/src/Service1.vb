' Starts and stops a service that hosts several listeners. OnStart reads optional key=value lines
' from setup.ini for the PayOnSite port and key, logs the database settings, and points the shared
' database connection at them when a server is set. It then starts four listeners, the relay
' server and the webshop. OnStop ends each listener that was created, then stops the relay server
' and webshop. Failures reading setup.ini, loading Setup or activating the webshop are caught so
' the remaining steps still run.
Imports DRANEVEX

Public Class Service1

    ''' <summary>
    ''' Listener instances are kept in fields so OnStop can end the same objects; OnStop skips any
    ''' that are still Nothing.
    ''' </summary>
    Private mNets As Nets
    Private mAltalio As WaiterService
    Private mPaypointConnect As PaypointConnect
    Private mPayOnSite As PayOnSite

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' These defaults stay in force when setup.ini is missing or unreadable, or lacks the key.
        Dim payOnSitePort As Integer = 8080
        Dim authKey As String = String.Empty
        Try
            Using reader As New System.IO.StreamReader(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "setup.ini"))
                While reader.EndOfStream = False
                    ' Splitting "PayOnSitePort = 9000" gives "PayOnSitePort " and " 9000", which
                    ' trim to the key and 9000; any text after a second "=" is dropped.
                    Dim values As String() = reader.ReadLine().Split("="c)
                    If values.Count > 1 And Not values(0).StartsWith("#") Then
                        Select Case values(0).Trim()
                            Case "PayOnSitePort"
                                Dim intValue As Integer
                                ' A non-numeric value leaves the port at 8080.
                                If Integer.TryParse(values(1).Trim(), intValue) Then
                                    payOnSitePort = intValue
                                End If
                            Case "PayOnSiteKey"
                                authKey = values(1).Trim()
                        End Select
                    End If
                End While
            End Using
        Catch ex As Exception
            'no need to do anything
        End Try


        EventLog.WriteEntry("Current config: Server:" & My.Settings.Server & " Database:" & My.Settings.Database & " SelvifenGroupId: " & My.Settings.SelvifenGroupId)
        ' With no server configured, neither the connection string nor Setup is set up here.
        If Not String.IsNullOrEmpty(My.Settings.Server) Then
            PELLANOR.Database.CurrentDatabase = "Server=" & My.Settings.Server & ";Database=" & My.Settings.Database & ";User=" & My.Settings.DbUser & ";Password=" & My.Settings.DbPassword & ";Connection Timeout=5"
            Try
                Dim currentSetup = New Setup()
            Catch ex As Exception
                EventLog.WriteEntry("Could not load setup! " & ex.Message)
            End Try

        End If
        mNets = New Nets()
        mNets.Listen()
        mAltalio = New WaiterService()
        mAltalio.Listen()
        mPaypointConnect = New PaypointConnect()
        mPaypointConnect.Listen()
        mPayOnSite = New PayOnSite()
        mPayOnSite.Listen(payOnSitePort, authKey)
        EventLog.WriteEntry(Setup.SharedLicenceNo & " - " & Setup.SharedName)

        DRANEVEX.RelayServer.Start()

        Try
            DRANEVEX.WebShop.Activate()
        Catch ex As Exception
            EventLog.WriteEntry("Could not start webshop! " & ex.Message)
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        If Not mNets Is Nothing Then
            mNets.EndListen()
        End If
        If Not mAltalio Is Nothing Then
            mAltalio.EndListen()
        End If
        If Not mPaypointConnect Is Nothing Then
            mPaypointConnect.EndListen()
        End If
        If Not mPayOnSite Is Nothing Then
            mPayOnSite.EndListen()
        End If
        ' The relay server and webshop are stopped after all listeners have ended.
        DRANEVEX.RelayServer.StopServer()

        Try
            ' Deactivation errors are swallowed so shutdown still completes.
            DRANEVEX.WebShop.Deactivate()
        Catch ex As Exception

        End Try


    End Sub
End Class
