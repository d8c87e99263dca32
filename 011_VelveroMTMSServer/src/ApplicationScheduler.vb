' Runs a background scheduler thread that collects jobs from registered scheduler clients and
' executes them when their time has passed. Clients are added with AddScheduleClient; the thread
' periodically asks each one for jobs due within the next ScheduleDelay seconds, and clients hand
' jobs back through their ScheduleJob event, which puts them into arrJobs. The thread runs Visible
' jobs whose time is past, then drops Clean or Finished jobs. ServerStart must run before anything
' is scheduled, and ServerStop clears the running flag and signals oSchedulerEvent so a sleeping
' thread wakes up and leaves its loop.
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo


#Region "Application Scheduler"

Public Class ApplicationScheduler : Implements IApplication, IStatProvider, ISettingsProvider, ISettings
#Region "Declaration"
  Public Event CommandConnection As Velvero.MTMSInterface.IApplication.CommandConnectionEventHandler Implements Velvero.MTMSInterface.IApplication.CommandConnection
  Public Event CommandConnectionNoResponse As Velvero.MTMSInterface.IApplication.CommandConnectionNoResponseEventHandler Implements Velvero.MTMSInterface.IApplication.CommandConnectionNoResponse
  Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect

  Private WithEvents oClientEventSink As ISchedulerClient

#Region "Setup"
  Private Const sShortName As String = "AppScheduler"
  ''' <summary>
  ''' Shared and ReadOnly, so the major.minor file version of the executing assembly is read once
  ''' per process.
  ''' </summary>
  Private Shared ReadOnly sLongName As String = "MTMSApplication Scheduler v" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
  Private bApplicationRunning As Boolean = False
  Private ReadOnly Log As New LogWriter("MTMSServerEng.AppScheduler", sShortName)
#End Region

#Region "Setting/Stats"
  Private ReadOnly Setting As New SettingPrivate
  Private Class SettingPrivate : Inherits SettingBase
    ''' <summary>
    ''' Counted in seconds: the scheduler multiplies it by 1000 for its waits and request horizon.
    ''' </summary>
    Protected Friend ScheduleDelay As Integer = 60
    Protected Friend DebugMode As Boolean = False
  End Class
  Private ReadOnly oStats As New StatsPrivate
  Private Class StatsPrivate : Inherits StatBagBase
    Protected Friend RequestJobs As Long
    Protected Friend AddJob As Long
    Protected Friend ExecuteJob As Long
    Protected Friend CleanJob As Long
    Protected Friend UnknownCommand As Long
  End Class
  Private oThreadScheduler As System.Threading.Thread
#End Region

#Region "Client/Job"
  Private ReadOnly arrClients As New SafeCollection
  Private ReadOnly arrJobs As New SafeCollection
  ''' <summary>
  ''' Lets ServerStop and newly added due jobs cut the scheduler thread's wait short.
  ''' </summary>
  Private oSchedulerEvent As New System.Threading.AutoResetEvent(False)
#End Region

#End Region

#Region "ISettingCollectionV2"
  Private Function ISettings_List() As String() Implements ISettings.List
    Return Setting.List()
  End Function

  Private Function ISettings_Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
    Return Setting.Write(sSetting, oValue)
  End Function

  Private Function ISettings_Read(ByVal sSetting As String) As Object Implements ISettings.Read
    Try
      ' Reserved keys are matched case-insensitively through LCase, and any other key goes to the
      ' settings bag. A read failure is logged and yields Nothing.
      Select Case LCase(sSetting)
        Case "shortname"
          Return sShortName
        Case "running"
          Return bApplicationRunning
        Case "stats"
          Return Stats2String()
        Case Else
          Return Setting.Read(sSetting)
      End Select
    Catch
      Log.AppError("SettingRead")
      Return Nothing
    End Try
  End Function

  Private Function ISettings_ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
    ' Settings are loaded into this same object, since it is its own ISettings.
    Return SettingBase.ReadXMLTo(oNodeSettings, Me)
  End Function

  Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
    Get
      Return Me
    End Get
  End Property
#End Region

#Region "IStatProvider"
  Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
    Get
      Return oStats
    End Get
  End Property

  Private Function Stats2String() As String
    Dim sTemp As String
    Try
      ' Log statistics come first, prefixed "Log.", and the job list follows, one line per job.
      sTemp = Log.Stats.StatString("Log.")
      If Not arrJobs Is Nothing Then
        sTemp &= vbCrLf & "Job list:" & vbCrLf
        For Each oJobItem As ISchedulerJob In arrJobs
          ' The client's ApplicationID is shown only for IApplication or IServer clients. Any
          ' other client type gets no ID column.
          If TypeOf oJobItem.Client Is IApplication Then
            sTemp &= GeneralConvert.TeeLoppuMerkki(CType(oJobItem.Client, IApplication).ApplicationID, " ", 5) & " "
          ElseIf TypeOf oJobItem.Client Is IServer Then
            sTemp &= GeneralConvert.TeeLoppuMerkki(CType(oJobItem.Client, IServer).ApplicationID, " ", 5) & " "
          End If
          sTemp &= oJobItem.ExcutionDateTime & " " & oJobItem.JobID & " " & [Enum].GetName(GetType(ShedulerJobState), oJobItem.State) & vbCrLf
        Next
      End If
      Return sTemp
    Catch
      Log.AppError("Stats2String")
      ' On failure, whatever text was built before the exception is returned.
      Return sTemp
    End Try
  End Function
#End Region

#Region "IApplication"
  Public Property ApplicationID() As Integer Implements MTMSInterface.IApplication.ApplicationID
    Get
      ' Always reports 3, and assigning the property has no effect.
      Return 3
    End Get
    Set(ByVal Value As Integer)
    End Set
  End Property

  Public ReadOnly Property Name() As String Implements IApplication.Name
    Get
      If Setting.DebugMode Then
        Return sLongName & " (DebugMode)"
      Else
        Return sLongName
      End If
    End Get
  End Property

  Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand) As MTMSInterface.IMTMSResponse Implements MTMSInterface.IApplication.Command
    Try
      ' A stopped scheduler answers NotAvailable before the counter is touched. While it runs,
      ' every command is counted and answered as unknown.
      If bApplicationRunning = False Then Return MTMSResponse.Status_NotAvailable

      oStats.UnknownCommand += 1
      Log.Write("UnknownCommand " & oCommand.Command, lConnectionID)
      Return MTMSResponse.Status_UnknownCommand
    Catch
      Log.AppError("Command", lConnectionID)
      Return MTMSResponse.Status_FAILED
    End Try
  End Function

  Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements MTMSInterface.IApplication.NotifyConnectionClose
  End Sub

  Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
  End Sub

  Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements MTMSInterface.IApplication.AddClient
  End Function

  Public Function ServerStart() As Boolean Implements MTMSInterface.IApplication.ServerStart
    Try
      ' The flag guard keeps a second call from starting a second thread.
      If bApplicationRunning = False Then
        bApplicationRunning = True

        oThreadScheduler = New System.Threading.Thread(AddressOf ThreadScheduler)
        oThreadScheduler.Name = "MTMSServer.Scheduler"
        oThreadScheduler.Start()
      End If
      Return True
    Catch
      ' The flag is cleared again so a failed start does not look like a running scheduler.
      bApplicationRunning = False
      Log.AppError("ServerStart")
      Return False
    End Try
  End Function

  Public Function ServerStop() As Boolean Implements MTMSInterface.IApplication.ServerStop
    ' Clearing the flag first means the woken thread sees False at its While check and exits. The
    ' method does not wait for the thread to finish.
    bApplicationRunning = False
    Log.Write("Stop " & Name)
    Try
      oSchedulerEvent.Set()
    Catch
    End Try
    Return True
  End Function
#End Region

#Region "IServerScheduler"
  Public Function AddScheduleClient(ByVal oClient As ISchedulerClient) As Boolean
    Try
      ' Each client's ScheduleJob event is routed to the same handler, so all clients feed the
      ' shared arrJobs list.
      AddHandler oClient.ScheduleJob, AddressOf oClientEventSink_ScheduleJob
      arrClients.Add(oClient)

      Return True
    Catch
      Log.AppError("AddScheduleClient")
      Return False
    End Try
  End Function

  Private Sub ThreadScheduler()
    ' The counter starts at ScheduleDelay so that jobs are requested on the very first pass.
    Dim iScheduleCounter As Integer = Setting.ScheduleDelay

    While bApplicationRunning
      Try
        '-----------------------------------------------------------------------
        'Joku herääkin...
        '-----------------------------------------------------------------------

        If iScheduleCounter >= Setting.ScheduleDelay Then
          iScheduleCounter = 0
          oStats.RequestJobs += 1
          Log.Debug("Schedule")

          ' Jobs are requested up to one ScheduleDelay ahead, for example 60 seconds past now with
          ' the default setting.
          Dim dtThisTime As Date = Now.AddMilliseconds(Setting.ScheduleDelay * 1000)
          For Each oClient As ISchedulerClient In arrClients
            oClient.RequestJobs(dtThisTime)
          Next
        End If

        If arrJobs.Count > 0 Then
          Log.Debug("Schedule Execute")

          '-----------------------------------------------------------------------
          'Suoritetaan joki jobi, jos sen aika on tuloillaan...
          '-----------------------------------------------------------------------
          For Each oJob As ISchedulerJob In arrJobs
            ' Only Visible jobs run, and only once their time is strictly earlier than now. Every
            ' other state is left for CleanJobs or a later pass.
            If oJob.State = ShedulerJobState.Visible AndAlso oJob.ExcutionDateTime < Now Then
              oStats.ExecuteJob += 1
              Log.Debug("Execute " & oJob.JobID & " " & oJob.ExcutionDateTime)
              oJob.Execute(True)
            End If
          Next

          ' Cleaning runs only after execution, so a job that finishes during this pass is removed
          ' in the same pass.
          CleanJobs()
        End If

        '-----------------------------------------------------------------------
        'Nukutaan hetki...
        '-----------------------------------------------------------------------
        If arrJobs.Count = 0 Then
          ' With no jobs the thread sleeps out the rest of the delay. With delay 60 and counter 0
          ' it waits 60000 ms and the counter becomes 60, so the next pass requests again. It also
          ' becomes 60 if the event wakes the thread early. If the counter was 30, the wait is 30
          ' s and the counter reaches 90, which still triggers a request.
          oSchedulerEvent.WaitOne((Setting.ScheduleDelay - iScheduleCounter) * 1000, False)
          iScheduleCounter += Setting.ScheduleDelay
        Else
          ' While jobs are pending, the thread polls once a second. After 60 such waits with the
          ' default delay, the counter reaches ScheduleDelay and clients are asked again.
          oSchedulerEvent.WaitOne(1000, False)
          iScheduleCounter += 1
        End If

      Catch
        ' Errors are logged and the loop carries on while the running flag stays set.
        Log.AppError("ThreadScheduler")
      End Try
    End While
  End Sub

  Private Sub CleanJobs()
    Try
      For Each oJob As ISchedulerJob In arrJobs
        ' Both Clean and Finished jobs are treated as done and removed from the list.
        If oJob.State = ShedulerJobState.Clean OrElse oJob.State = ShedulerJobState.Finished Then
          oStats.CleanJob += 1
          Log.Debug("Job Cleaned " & oJob.JobID & " " & oJob.ExcutionDateTime)
          arrJobs.Remove(oJob)
        End If
      Next
    Catch
      Log.AppError("CleanJobs")
    End Try
  End Sub

  Private Sub oClientEventSink_ScheduleJob(ByRef oJob As ISchedulerJob) Handles oClientEventSink.ScheduleJob
    Try
      oStats.AddJob += 1
      If TypeOf oJob.Client Is IApplication Then
        ' The log line names the client's ApplicationID when the client is an IApplication or
        ' IServer, and otherwise only the job ID and time.
        Log.Write("AddJob " & CType(oJob.Client, IApplication).ApplicationID & "/" & oJob.JobID & " " & oJob.ExcutionDateTime)
      ElseIf TypeOf oJob.Client Is IServer Then
        Log.Write("AddJob " & CType(oJob.Client, IServer).ApplicationID & "/" & oJob.JobID & " " & oJob.ExcutionDateTime)
      Else
        Log.Write("AddJob " & oJob.JobID & " " & oJob.ExcutionDateTime)
      End If

      arrJobs.Add(oJob)

      ' A job that is already due wakes the thread at once instead of waiting out the current
      ' sleep.
      If oJob.ExcutionDateTime <= Now Then oSchedulerEvent.Set()
    Catch
      Log.AppError("oClientEventSink_ScheduleJob")
    End Try
  End Sub
#End Region

End Class
#End Region
