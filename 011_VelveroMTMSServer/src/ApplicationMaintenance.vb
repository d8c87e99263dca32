' Implements the maintenance application of the MTMS server host. It answers numbered commands,
' keeps a list of registered update clients, and drives program and parameter updates by sending
' requests to other applications through the CommandRedirect event. Timed work starts in
' RequestJobs, which raises ScheduleJob with numbered jobs, and ExecuteJob later runs those jobs:
' status logging, status e-mail, update init, update check and program update. A program update
' downloads changed files into an Update folder, writes an Update.bat that copies them over the
' install folder and restarts the server, asks every registered client for permission, and then
' schedules job 3 to run the batch. ServerStart must be called first, because both Command and
' RequestJobs return early while the running flag is False.
Imports System.Xml
Imports System.Reflection.Assembly
Imports System.Diagnostics.FileVersionInfo
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.TCPTools

''' <summary>
''' Returns itself from the Settings property, so every setting read passes through SettingRead's
''' special keys before it falls back to the private SettingPrivate store.
''' </summary>
Friend Class ApplicationMaintenance
    Implements IApplication, ISchedulerClient, IStatProvider, ISettingsProvider, ISettings

    Private Shared ReadOnly sLongName As String = "MTMSApplication Maintenance v" & GetVersionInfo(GetExecutingAssembly.Location).FileMajorPart & "." & GetVersionInfo(GetExecutingAssembly.Location).FileMinorPart
    Private Const sShortName As String = "AppMaintenance"
    ''' <summary>
    ''' Set by ServerStart and cleared by ServerStop. While it is False, Command answers
    ''' Status_NotAvailable and RequestJobs schedules nothing. SettingRead also reports it under the
    ''' key "running".
    ''' </summary>
    Private bApplicationRunning As Boolean
    Private ReadOnly Log As New LogWriter("MTMSServerEng.AppMaintenance", sShortName)

    ''' <summary>
    ''' All outgoing traffic goes through CommandRedirect. The first argument is the application
    ''' being addressed, the second is this application's ID (2), and in every call here the reply
    ''' is read from the last argument after the event returns.
    ''' </summary>
    Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect
    Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse
    ''' <summary>
    ''' Each job raised here is a SchedulerJob pointing back at this object, carrying a numeric job
    ''' ID that ExecuteJob dispatches on.
    ''' </summary>
    Public Event ScheduleJob(ByRef oSchedulerJob As ISchedulerJob) Implements ISchedulerClient.ScheduleJob

    ''' <summary>
    ''' Declared WithEvents so that oSMTPClientEventSink_Message can use a Handles clause; the SMTP
    ''' clients created in ExecuteJob job 2 attach the same handler with AddHandler instead.
    ''' </summary>
    Private WithEvents oSMTPClientEventSink As SMTPClient

    Private ReadOnly Setting As New SettingPrivate
    Private ReadOnly oStats As New StatsPrivate

    ''' <summary>
    ''' Set when the object is constructed and never advanced here. Commands 9 and 10 add the
    ''' lifetimes to it, while commands 12 and 15 use the LastProgramUpdate and LastParameterUpdate
    ''' settings instead.
    ''' </summary>
    Private oMTMSUpdate_LastUpdate As Date = Now
    ''' <summary>
    ''' Registered update clients, at most one per ApplicationID, because Command5 updates an
    ''' existing entry instead of adding a duplicate. Every broadcast and every parameter update
    ''' iterates this collection.
    ''' </summary>
    Private arrMTMSUpdateClient As New SafeCollection

    'API, timed events
    Private oSchedule_StatTime As Date
    ''' <summary>
    ''' The next due times for status logging and status e-mail. RequestJobs raises a job when a
    ''' time falls before its request horizon, then moves the time forward by the configured rate in
    ''' minutes.
    ''' </summary>
    Private oSchedule_StatTimeEmail As Date
    Private oSchedule_MTMSUpdateTime As Date
    ''' <summary>
    ''' Set by ServerStart so that the first RequestJobs call schedules job 8 (update init) exactly
    ''' once; RequestJobs clears it before raising that job.
    ''' </summary>
    Private oSchedule_MTMSUpdateInit As Boolean

#Region "IApplication"
    ''' <summary>
    ''' Takes the entry assembly's file path, keeps the part after the last backslash or forward
    ''' slash, and compares it case-insensitively with "mtmsserver.exe". For "C:\Srv\MTMSServer.EXE"
    ''' the result is True. If anything throws, for example when there is no entry assembly, the
    ''' Catch falls through and the function returns the Boolean default, False.
    ''' </summary>
    Private Shared Function IsEngineHostEXE() As Boolean
        Try
            Dim oAssembly As Reflection.Assembly
            Dim sFilename As String
            oAssembly = Reflection.Assembly.GetEntryAssembly()
            sFilename = oAssembly.Location
            ' InStrRev returns 0 when a separator is absent, so Mid then starts at 1 and a bare
            ' file name is kept whole.
            sFilename = Mid(sFilename, Math.Max(InStrRev(sFilename, "\"), InStrRev(sFilename, "/")) + 1)
            Return LCase(sFilename) = "mtmsserver.exe"
        Catch
        End Try
    End Function

    Protected Function SettingList() As String() Implements ISettings.List
        Return Setting.List
    End Function

    Private Function ISettings_Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Return Setting.Write(sSetting, oValue)
    End Function

    ''' <summary>
    ''' Handles a few computed keys before the stored settings. Keys are lowercased, so "Running"
    ''' and "RUNNING" match the same case. Any key that is not special goes to Setting.Read.
    ''' </summary>
    Protected Function SettingRead(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname"
                    Return sShortName
                Case "running"
                    Return bApplicationRunning
                Case "stats"
                    Return Stats2String()
                Case "nextstatuslogging"
                    ' A rate of zero or less means the timed job is off, so Nothing is returned
                    ' instead of a stale time. The same rule applies to the two keys below.
                    If Setting.StatusLoggingRate <= 0 Then Return Nothing Else Return oSchedule_StatTime
                Case "nextstatusemail"
                    If Setting.EMailStatusLoggingRate <= 0 Then Return Nothing Else Return oSchedule_StatTimeEmail
                Case "nextmtmsupdate"
                    If Setting.MTMSUpdateRate <= 0 Then Return Nothing Else Return oSchedule_MTMSUpdateTime
                Case Else
                    Return Setting.Read(sSetting)
            End Select
        Catch
            ' After an exception the function ends without a Return, so the caller receives
            ' Nothing.
            Log.AppError("SettingRead")
        End Try
    End Function

    ''' <summary>
    ''' Passes this object, which implements ISettings, as the target of the XML load.
    ''' </summary>
    Private Function ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

    Public ReadOnly Property Settings() As ISettings Implements IApplication.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats() As IStatBag Implements IApplication.Stats
        Get
            Return oStats
        End Get
    End Property

    ''' <summary>
    ''' Builds the text returned for the "stats" setting. The log statistics come first, then the
    ''' update settings, then one line per registered client showing its ID, FirstCommand and
    ''' Version.
    ''' </summary>
    Private Function Stats2String() As String
        Dim sString As String
        Try
            sString = Log.Stats.StatString("Log.")
            sString &= vbCrLf & "MTMSUpdate:" & vbCrLf
            If Setting.ForceUpdate Then sString &= "ForceUpdate=True" & vbCrLf
            sString &= "EngineHostEXE=" & Setting.EngineHostEXE & vbCrLf
            sString &= "StartTime=" & Setting.StartTime & vbCrLf
            sString &= "NextCheckUpdate=" & Setting.NextCheckUpdate & vbCrLf
            ' An UpdateTime of midnight is the "disabled" marker, also used by Command11 and by
            ' the settings defaults, so the lifetime details are only printed when a real update
            ' time is set.
            If Setting.UpdateTime <> #12:00:00 AM# Then
                sString &= "UpdateTime=" & Setting.UpdateTime & vbCrLf
                sString &= "LastProgramUpdate=" & Setting.LastProgramUpdate & vbCrLf
                If Setting.ProgramLifeTime <= 0 Then
                    sString &= "NextProgramUpdate=Disabled" & vbCrLf
                Else
                    ' The next due time is the last update plus the lifetime in hours. With
                    ' ProgramLifeTime 1440 the next program update falls 60 days after
                    ' LastProgramUpdate.
                    sString &= "NextProgramUpdate=" & Setting.LastProgramUpdate.AddHours(Setting.ProgramLifeTime) & vbCrLf
                End If
                sString &= "LastParameterUpdate=" & Setting.LastParameterUpdate & vbCrLf
                If Setting.ParameterLifeTime <= 0 Then
                    sString &= "NextParameterUpdate=Disabled" & vbCrLf
                Else
                    sString &= "NextParameterUpdate=" & Setting.LastParameterUpdate.AddHours(Setting.ParameterLifeTime) & vbCrLf
                End If
            Else
                sString &= "UpdateTime=Disabled" & vbCrLf
            End If
            sString &= vbCrLf
            sString &= "MTMSUpdate Clients:" & vbCrLf
            Dim mtms As MTMSUpdateClient
            For Each mtms In arrMTMSUpdateClient
                sString &= mtms.ApplicationID & " FirstCMD=" & mtms.FirstCommand & " Version=" & mtms.Version & vbCrLf
            Next
            Return sString
        Catch
            Log.AppError("Stats2String")
            ' Returns whatever text was built before the failure, which is Nothing if even the log
            ' statistics call failed.
            Return sString
        End Try
    End Function

    Private Sub oSMTPClientEventSink_Message(ByVal sMessage As String) Handles oSMTPClientEventSink.Message
        Log.Write(sMessage)
    End Sub


    ''' <summary>
    ''' Always reports 2, and the setter discards any value. This 2 is also the sender ID in every
    ''' CommandRedirect call below, either through this property or as a literal.
    ''' </summary>
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            Return 2
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            ' DebugMode only changes the display name here; the suffix also appears in the Start
            ' and Stop log lines, which use Name.
            If Setting.DebugMode Then Return sLongName & " (DebugMode)" Else Return sLongName
        End Get
    End Property

    ''' <summary>
    ''' Dispatches an incoming command by number. A Nothing command gives Status_FAILED; once the
    ''' application is running, each known number goes to its handler. Handlers catch their own
    ''' exceptions and return a status, and the outer Catch turns anything else into Status_FAILED
    ''' with a log entry.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        If oCommand Is Nothing Then Return MTMSResponse.Status_FAILED
        Try
            ' Checked after the Nothing test and before any handler, so a stopped application
            ' refuses every command, including the descriptor requests below.
            If Not bApplicationRunning Then Return MTMSResponse.Status_NotAvailable

            Select Case oCommand.Command
                Case 5
                    Return Command5_RegisterMTMSUpdateClient(oCommand.Data)
                Case 6
                    Return Command6_UnRegisterMTMSUpdateClient(oCommand.Data)
                Case 7
                    Return Command7_MTMSApplicationParameterUpdate(oCommand.Data)
                Case 20
                    Return Command20_MTMSClientApplicationParameterUpdate(oCommand.Data)

                Case 9
                    Return Command9_ProgramLifeTimeCheck()
                Case 10
                    Return Command10_ParameterLifeTimeCheck()
                Case 11
                    Return Command11_MTMSUpdateInit()
                Case 12
                    Return Command12_MTMSCheckUpdate()
                Case 13
                    Return Command13_MTMSProgramUpdate()
                Case 14
                    Return Command14_MTMSParameterUpdate()
                Case 15
                    Return Command15_RequestLifeTimes()
                Case 16
                    Return Command16_RequestLastUpdateTimes()
                Case 17
                    Return Command17_MTMSProgramCheck()
                Case 18
                    Return Command18_MTMSProgramUpdateDone()
                Case 19
                    Return Command19_MTMSParameterUpdateDone()

                ' Replies with status 0 and a two-byte payload, 1 followed by 2, built with
                ' ByteArray.Append.
                Case -2147483647
                    Dim b As New ByteArray
                    b.Append(1)
                    b.Append(2)
                    Return New MTMSResponse(0, b.ArrayGet)
                Case Int32.MinValue
                    ' The payload must be exactly one 4-byte integer. Values 1 and 2 each return a
                    ' record holding a 1, a variable-length name, an empty variable string and two
                    ' zeros; any other value gives Status_InvalidParameter.
                    If oCommand.Data.Length <> 4 Then Return MTMSResponse.Status_InvalidParameter

                    Dim b As New ByteArray
                    Select Case GeneralConvert.Bytes2Int(oCommand.Data)
                        Case 1
                            b.Append(1)
                            b.AppendVar("CheckUpdate")
                            b.AppendVar("")
                            b.Append(0)
                            b.Append(0)
                            Return New MTMSResponse(0, b.ArrayGet)
                        Case 2
                            b.Append(1)
                            b.AppendVar("MTMSUpdate")
                            b.AppendVar("")
                            b.Append(0)
                            b.Append(0)
                            Return New MTMSResponse(0, b.ArrayGet)
                        Case Else
                            Return MTMSResponse.Status_InvalidParameter
                    End Select
                Case Else
                    ' Unknown numbers are counted in the statistics and logged with the connection
                    ' ID before Status_UnknownCommand is returned.
                    oStats.UnknownCommand += 1
                    Log.Write("UnknownCommand " & oCommand.Command, lConnectionID)
                    Return MTMSResponse.Status_UnknownCommand
            End Select
        Catch
            Log.AppError("Command", lConnectionID)
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
    End Sub

    Public Sub NotifyConnectionOpen(sConnectionName As String, lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
    End Sub

    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements IApplication.AddClient
    End Function

    ''' <summary>
    ''' Marks the application running, records StartTime, which Command11 later uses for the seconds
    ''' of the update time, and seeds the timers. It returns False and clears the running flag if
    ''' anything throws.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        Try
            bApplicationRunning = True

            Setting.StartTime = Now

            ' Ensures that the next RequestJobs call schedules job 8, which reads the update time
            ' and asks for lifetimes and last-update times.
            oSchedule_MTMSUpdateInit = True

            ' The first status log is one interval away; with the default rate of 10 minutes and a
            ' start at 08:00, RequestJobs will place job 1 at 08:10.
            oSchedule_StatTime = DateAdd(DateInterval.Minute, Setting.StatusLoggingRate, Now)
            ' The e-mail timer starts at the current time, so the first status e-mail becomes due
            ' on the first RequestJobs call whose horizon is later than the start.
            oSchedule_StatTimeEmail = Now
            oSchedule_MTMSUpdateTime = Now
            Log.Write("Start " & Name)
            Return True
        Catch
            bApplicationRunning = False
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only clears the running flag and logs. The registered client list and the timers are kept,
    ''' and ServerStart sets the timers again on the next start.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Try
            bApplicationRunning = False

            Log.Write("Stop " & Name)
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' A linear search that returns the first client with the given ID, or Nothing when there is
    ''' none. An exception is logged, and the function then ends without a value, giving Nothing.
    ''' </summary>
    Private Function FindMTMSUpdateClient(ByVal iApplicationID As Integer) As MTMSUpdateClient
        Dim mtms As MTMSUpdateClient
        Try
            For Each mtms In arrMTMSUpdateClient
                If mtms.ApplicationID = iApplicationID Then Return mtms
            Next
            Return Nothing
        Catch
            Log.AppError("FindMTMSUpdateClient")
        End Try
    End Function

    ''' <summary>
    ''' Expects exactly 12 bytes. The call is counted before validation, so invalid requests also
    ''' raise the counter. A known ID gets its FirstCommand and Version replaced in place and is
    ''' counted as a re-registration; a new ID is appended to the list.
    ''' </summary>
    Private Function Command5_RegisterMTMSUpdateClient(ByRef sData() As Byte) As IMTMSResponse
        Try
            Dim oClient As New MTMSUpdateClient
            Dim oOldClient As MTMSUpdateClient

            oStats.RegisterMTMSUpdateClient += 1

            If sData Is Nothing OrElse sData.Length <> 12 Then Return MTMSResponse.Status_InvalidParameter

            ' The three fields are 4-byte integers at offsets 0, 4 and 8, decoded with the same
            ' flag. A client that sends ID 7, first command 100 and version 3 gets command numbers
            ' 100 to 105 through MTMSUpdateClient.
            oClient.ApplicationID = GeneralConvert.Bytes2Int(sData, True, 0)
            oClient.FirstCommand = GeneralConvert.Bytes2Int(sData, True, 4)
            oClient.Version = GeneralConvert.Bytes2Int(sData, True, 8)

            oOldClient = FindMTMSUpdateClient(oClient.ApplicationID)
            ' Updating the existing object instead of adding a new one keeps the list at one entry
            ' per ApplicationID, which FindMTMSUpdateClient relies on when it returns the first
            ' match.
            If oOldClient IsNot Nothing Then
                oStats.ReRegisterMTMSUpdateClient += 1
                Log.Write("ReRegister MTMS Update Client " & oOldClient.ApplicationID & " CMD=" & oClient.FirstCommand)

                oOldClient.FirstCommand = oClient.FirstCommand
                oOldClient.Version = oClient.Version

                Return MTMSResponse.Status_OK
            End If

            arrMTMSUpdateClient.Add(oClient)
            Log.Write("Register MTMS Update Client " & oClient.ApplicationID & " CMD=" & oClient.FirstCommand)

            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command_RegisterMTMSUpdateClient")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Takes a single 4-byte ApplicationID. It answers Status_OK when that ID is registered and
    ''' Status_NotOK when it is not, and logs only the OK case.
    ''' </summary>
    Private Function Command6_UnRegisterMTMSUpdateClient(ByRef sData() As Byte) As IMTMSResponse
        Try
            oStats.UnRegisterMTMSUpdateClient += 1
            If sData Is Nothing OrElse sData.Length <> 4 Then Return MTMSResponse.Status_InvalidParameter
            Dim iApplicationID As Integer = GeneralConvert.Bytes2Int(sData)

            Dim oClient As MTMSUpdateClient = FindMTMSUpdateClient(iApplicationID)
            If oClient Is Nothing Then Return MTMSResponse.Status_NotOK

            Log.Write("UnRegister MTMS Update Client " & iApplicationID)
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command_UnRegisterMTMSUpdateClient")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Runs a parameter update for one registered application, given as a 4-byte ID. The client
    ''' must first accept its AllowParameterUpdate command with Status_OK. The application's own
    ''' files are updated next, and a failure there fails the command. Finally, each sub-application
    ''' ID that the client lists is updated as well.
    ''' </summary>
    Private Function Command7_MTMSApplicationParameterUpdate(ByRef sData() As Byte) As IMTMSResponse
        Dim oResponse As IMTMSResponse
        Try
            oStats.MTMSApplicationParameterUpdate += 1
            If sData Is Nothing OrElse sData.Length <> 4 Then Return MTMSResponse.Status_InvalidParameter
            Dim iApplicationID As Integer = GeneralConvert.Bytes2Int(sData)

            Dim oClient As MTMSUpdateClient
            oClient = FindMTMSUpdateClient(iApplicationID)
            If oClient Is Nothing Then Return MTMSResponse.Status_FAILED

            ' The permission request is sent to the client's own ApplicationID, using the command
            ' number FirstCommand + 2.
            RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandAllowParameterUpdate), oResponse)

            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then Return MTMSResponse.Status_FAILED
            If Not MTMSParameterUpdate(oClient, iApplicationID) Then Return MTMSResponse.Status_FAILED

            RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandQueryClients), oResponse)
            If Not oResponse Is Nothing AndAlso oResponse.Status = MTMSStatus.Status_OK Then
                Dim oBuffer As Buffer
                Dim iApplicationIDClient As Integer
                oBuffer = New Buffer(oResponse.Data)
                ' The QueryClients reply is a packed list of 4-byte IDs, and each Read(4) consumes
                ' one. A 12-byte reply therefore gives three sub-application updates, and failures
                ' of those updates are ignored.
                Do While oBuffer.Len > 0
                    iApplicationIDClient = GeneralConvert.Bytes2Int(oBuffer.Read(4))
                    MTMSParameterUpdate(oClient, iApplicationIDClient)
                Loop
            End If

            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command_MTMSApplicationParameterUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Like Command7, but for one named sub-application. The 8-byte payload holds the registered
    ''' client ID at offset 0 and the sub-application ID at offset 4, and only that sub-application
    ''' is updated, after the client grants permission.
    ''' </summary>
    Private Function Command20_MTMSClientApplicationParameterUpdate(ByRef sData() As Byte) As IMTMSResponse
        Dim oResponse As IMTMSResponse
        Try
            oStats.MTMSClientApplicationParameterUpdate += 1
            If sData Is Nothing OrElse sData.Length <> 8 Then Return MTMSResponse.Status_InvalidParameter
            Dim iApplicationID As Integer = GeneralConvert.Bytes2Int(sData)
            Dim iApplicationIDClient As Integer = GeneralConvert.Bytes2Int(sData, True, 4)

            Dim oClient As MTMSUpdateClient
            oClient = FindMTMSUpdateClient(iApplicationID)
            If oClient Is Nothing Then Return MTMSResponse.Status_FAILED

            RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandAllowParameterUpdate), oResponse)

            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then Return MTMSResponse.Status_FAILED
            If Not MTMSParameterUpdate(oClient, iApplicationIDClient) Then Return MTMSResponse.Status_FAILED

            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command20_MTMSClientApplicationParameterUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Copies one application's parameter files to a registered client. First it resolves a Keskus
    ''' application ID through application 130, command 4. Then it asks application 111 (command 21)
    ''' to generate the files and asks the client for the file list. For each listed file it reads
    ''' the content from application 111 and writes it to the client. The first failed step returns
    ''' False; files already written stay written.
    ''' </summary>
    Private Function MTMSParameterUpdate(ByRef oClient As MTMSUpdateClient, ByVal iApplicationID As Integer) As Boolean
        Try
            Log.Write("MTMSParameterUpdate " & oClient.ApplicationID & " CMD=" & oClient.FirstCommand & " APP=" & iApplicationID)
            Dim oResponse As IMTMSResponse
            Dim oResponseFile As IMTMSResponse
            Dim iKeskusApplicationID As Integer
            Dim b As New ByteArray
            b.Append(Setting.MTMSID)
            b.Append(iApplicationID)
            ' The request payload is MTMSID followed by the application ID, both appended as
            ' integers. A reply with status 0 carries the Keskus ID as a 4-byte integer.
            RaiseEvent CommandRedirect(130, ApplicationID, 0, New MTMSCommand(4, b.ArrayGet), oResponse)
            If Not oResponse Is Nothing AndAlso oResponse.Status = 0 Then
                iKeskusApplicationID = GeneralConvert.Bytes2Int(oResponse.Data)
            Else
                Log.Warning("Failed to resolve Keskus ApplicationID for MTMS Application " & iApplicationID)
                Return False
            End If

            ' Any non-zero status or missing reply stops the update before the client is asked for
            ' its file list.
            RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(21, iKeskusApplicationID), oResponse)
            If oResponse Is Nothing OrElse oResponse.Status <> 0 Then
                Log.Warning("Generate Application Parameter Files for Keskus AppID=" & iKeskusApplicationID & " FAILED")
                Return False
            End If

            ' The client's reply to CommandQueryParameterFilelist (FirstCommand) is a run of
            ' variable-length strings, one file name each.
            RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandQueryParameterFilelist, iApplicationID), oResponse)
            If oResponse Is Nothing OrElse oResponse.Status <> 0 Then
                Log.Warning("QueryParameterFilelist not supported AppID=" & oClient.ApplicationID)
                Return False
            End If

            Dim oBufferFileList As New ByteArray(oResponse.Data)
            Dim i As Integer = 0
            Dim sFilename As String
            Dim oBuffer As ByteArray
            ' ValueVarString takes i by reference and moves it past each string it reads; the loop
            ' ends only because of that.
            Do While i < oBufferFileList.Len
                sFilename = oBufferFileList.ValueVarString(i, True)
                Log.Write("Parameter file " & sFilename)

                oBuffer = New ByteArray
                oBuffer.Append(iKeskusApplicationID)
                ' The read request to application 111 (command 29) is the Keskus ID, the integer
                ' -1 and the file name; the reply data is the file content.
                oBuffer.Append(-1)
                oBuffer.AppendVar(sFilename)
                RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(29, oBuffer.ArrayGet), oResponseFile)
                If oResponseFile Is Nothing OrElse oResponseFile.Status <> 0 Then
                    Log.Warning("Unable to read parameter file " & sFilename)
                    Return False
                End If

                ' The same buffer is reused: its array is emptied, then the write request to the
                ' client is built from the MTMS application ID, the file name and the file
                ' content. It is sent as CommandWriteParameterFile (FirstCommand + 1).
                oBuffer.Array = Nothing
                oBuffer.Append(iApplicationID)
                oBuffer.AppendVar(sFilename)
                oBuffer.AppendVar(oResponseFile.Data)
                RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandWriteParameterFile, oBuffer.ArrayGet), oResponseFile)
                If oResponseFile Is Nothing OrElse oResponseFile.Status <> 0 Then
                    Log.Warning("Unable to write parameter file " & sFilename)
                    Return False
                End If
            Loop

            Log.Write("MTMSParameterUpdate OK " & oClient.ApplicationID & " CMD=" & oClient.FirstCommand)
            Return True
        Catch
            Log.AppError("MTMSParameterUpdate")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends MTMSID and the time of the object's creation plus the current program lifetime to
    ''' application 111, command 27. The reply must be a single 4-byte integer, which replaces
    ''' ProgramLifeTime; any other reply leaves the setting unchanged and returns Status_FAILED.
    ''' </summary>
    Private Function Command9_ProgramLifeTimeCheck() As IMTMSResponse
        'Keskus on kommunikoinut sovellukselle ja halutaan tarkistaa
        'ohjelmapäivitän tarve
        Dim oResponse As IMTMSResponse
        Try
            oStats.ProgramLifeTimeCheck += 1
            Log.Write("ProgramLifeTimeCheck")

            Dim b As New ByteArray
            b.Append(Setting.MTMSID)
            ' AddHours takes the lifetime in hours; with the default of 1440 the value sent lies
            ' 60 days after oMTMSUpdate_LastUpdate.
            b.Append(oMTMSUpdate_LastUpdate.AddHours(Setting.ProgramLifeTime))
            RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(27, b.ArrayGet), oResponse)

            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Log.Warning("ProgramLifeTimeCheck Failed")
                Return MTMSResponse.Status_FAILED
            End If
            If oResponse.Data Is Nothing OrElse oResponse.Data.Length <> 4 Then
                Log.Warning("ProgramLifeTimeCheck Invalid response")
                Return MTMSResponse.Status_FAILED
            End If

            Setting.ProgramLifeTime = GeneralConvert.Bytes2Int(oResponse.Data)
            Log.Write("ProgramLifeTime Set to " & Setting.ProgramLifeTime)
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command9_ProgramLifeTimeCheck")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' The parameter counterpart of Command9. It uses command 28 and ParameterLifeTime with the
    ''' same 4-byte reply rule; with the default of 720 the time sent lies 30 days after
    ''' oMTMSUpdate_LastUpdate.
    ''' </summary>
    Private Function Command10_ParameterLifeTimeCheck() As IMTMSResponse
        'Keskus on kommunikoinut sovellukselle ja halutaan tarkistaa
        'parametripäivitän tarve
        Dim oResponse As IMTMSResponse
        Try
            oStats.ParameterLifeTimeCheck += 1
            Log.Write("ParameterLifeTimeCheck")

            Dim b As New ByteArray
            b.Append(Setting.MTMSID)
            b.Append(oMTMSUpdate_LastUpdate.AddHours(Setting.ParameterLifeTime))
            RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(28, b.ArrayGet), oResponse)

            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Log.Warning("ParameterLifeTimeCheck Failed")
                Return MTMSResponse.Status_FAILED
            End If
            If oResponse.Data Is Nothing OrElse oResponse.Data.Length <> 4 Then
                Log.Warning("ParameterLifeTimeCheck Invalid response")
                Return MTMSResponse.Status_FAILED
            End If

            Setting.ParameterLifeTime = GeneralConvert.Bytes2Int(oResponse.Data)
            Log.Write("ParameterLifeTime Set to " & Setting.ParameterLifeTime)
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command10_ParameterLifeTimeCheck")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Prepares the daily update check: it fixes the seconds of UpdateTime, computes
    ''' NextCheckUpdate, then loads the lifetimes (Command15) and the last update times (Command16).
    ''' When no update time is set it returns OK with nothing changed, which leaves NextCheckUpdate
    ''' at midnight so that RequestJobs never schedules the check.
    ''' </summary>
    Private Function Command11_MTMSUpdateInit() As IMTMSResponse
        Try
            oStats.MTMSUpdateInit += 1

            Log.Write("MTMSUpdateInit")
            ' Two tests for "disabled": an exact midnight value, and any value whose hour and
            ' minute are both zero, even one with a date part or seconds.
            If Setting.UpdateTime = #12:00:00 AM# Then Return MTMSResponse.Status_OK
            If Setting.UpdateTime.Hour = 0 AndAlso Setting.UpdateTime.Minute = 0 Then Return MTMSResponse.Status_OK

            'Ohjelman tarkistus ja päivityshetki
            Setting.UpdateTime = Setting.UpdateTime.AddSeconds(-Setting.UpdateTime.Second)
            ' Replaces the seconds with those of StartTime. With an UpdateTime of 03:15:40 and a
            ' start at 08:00:27 the update time becomes 03:15:27, so different servers started at
            ' different seconds do not all check at the same instant.
            Setting.UpdateTime = Setting.UpdateTime.AddSeconds(Setting.StartTime.Second)

            Setting.NextCheckUpdate = Now
            Setting.NextCheckUpdate = New Date(Setting.NextCheckUpdate.Year, Setting.NextCheckUpdate.Month, Setting.NextCheckUpdate.Day, Setting.UpdateTime.Hour, Setting.UpdateTime.Minute, Setting.UpdateTime.Second)
            ' Today's date combined with the update time; if that moment has already passed it
            ' moves to tomorrow. Started at 08:00, a 03:15:27 update time gives tomorrow at
            ' 03:15:27.
            If Setting.NextCheckUpdate < Now Then Setting.NextCheckUpdate = Setting.NextCheckUpdate.AddDays(1)

            'Keskukselta04 kysytään lifetimet ja version yms
            Dim oResponse As IMTMSResponse
            ' The lifetimes are loaded first because Command16 can start a parameter update, and
            ' Stats2String shows next-update times derived from these values.
            oResponse = Command15_RequestLifeTimes()
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then Return MTMSResponse.Status_FAILED
            oResponse = Command16_RequestLastUpdateTimes()
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then Return MTMSResponse.Status_FAILED

            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command11_MTMSUpdateInit")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Runs on the daily check job (job 9). It refreshes both lifetimes, then starts a program
    ''' update if LastProgramUpdate plus ProgramLifeTime hours has passed, or else a parameter
    ''' update if the parameter lifetime has run out. It never starts both in one run.
    ''' </summary>
    Private Function Command12_MTMSCheckUpdate() As IMTMSResponse
        Try
            oStats.MTMSCheckUpdate += 1

            Log.Write("MTMSCheckUpdate")
            'Keskukselta04 kysytään lifetimet ja version yms
            Dim oResponse As IMTMSResponse
            oResponse = Command15_RequestLifeTimes()
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then Return MTMSResponse.Status_FAILED

            ' A program update takes precedence. With a last program update 61 days ago and a
            ' lifetime of 1440 hours (60 days), Command13 runs and the parameter test is skipped
            ' until a later check.
            If Setting.LastProgramUpdate.AddHours(Setting.ProgramLifeTime) < Now Then Return Command13_MTMSProgramUpdate()
            If Setting.LastParameterUpdate.AddHours(Setting.ParameterLifeTime) < Now Then Return Command14_MTMSParameterUpdate()

            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command12_MTMSCheckUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' True only when the file name, resolved against the folder, lands strictly inside that
    ''' folder. With folder C:\App, "Bin\a.dll" gives True, while "..\a.dll" resolves to C:\a.dll
    ''' and gives False. Also False for an empty name, for "." (which resolves to the root itself),
    ''' and for any path that GetFullPath rejects.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal sFolder As String, ByVal sFilename As String) As Boolean
        Try
            If String.IsNullOrEmpty(sFilename) Then Return False
            ' Trailing separators are trimmed and exactly one is added back, so C:\App and C:\App\
            ' both become C:\App\ and a sibling such as C:\AppX cannot pass the prefix test.
            Dim sRoot As String = IO.Path.GetFullPath(sFolder).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
            Dim sFull As String = IO.Path.GetFullPath(IO.Path.Combine(sRoot, sFilename))
            ' The comparison ignores case, matching Windows file names.
            Return sFull.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase) AndAlso sFull.Length > sRoot.Length
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the Update folder exists and then deletes the files in it, so that the folder
    ''' holds only this run's downloads. Each of the two phases logs and returns False on its first
    ''' exception.
    ''' </summary>
    Private Function CreateUpdateDirectory(ByVal sPathUpdate As String) As Boolean
        'Päivitystiedostohakemisto luodaan mikäli sitä ei ole
        Log.Write("Update directory " & sPathUpdate)
        Try
            If Dir(sPathUpdate, FileAttribute.Directory) = "" Then
                Log.Write("Create Update directory")
                MkDir(sPathUpdate)
            End If
        Catch
            Log.Write("Create Update directory failed")
            Return False
        End Try
        Try
            Dim sFilename As String
            ' Dir with FileAttribute.Normal lists files only, and calling Dir with no arguments
            ' returns the next match until it returns an empty string. Subfolders are left in
            ' place.
            sFilename = Dir(sPathUpdate & "\*.*", FileAttribute.Normal)
            If sFilename <> "" Then
                Log.Write("Clean Update directory")
                Do While sFilename <> ""
                    Kill(sPathUpdate & "\" & sFilename)
                    sFilename = Dir()
                Loop
            End If
        Catch
            Log.Write("Clean Update directory failed")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends CommandBeginProgramUpdate (FirstCommand + 4) to every registered client. Replies are
    ''' ignored, so the result is False only when an exception is thrown.
    ''' </summary>
    Private Function BroadcastBeginProgramUpdate() As Boolean
        Try
            Dim oClient As MTMSUpdateClient
            Dim oResponse As IMTMSResponse

            For Each oClient In arrMTMSUpdateClient
                RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandBeginProgramUpdate), oResponse)
            Next
            Return True
        Catch
            Log.AppError("BroadcastBeginProgramUpdate")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Asks each client in turn for CommandAllowProgramUpdate (FirstCommand + 3). A status 11 reply
    ''' counts as a denial: the method logs it, waits 5 seconds and restarts the round from the
    ''' first client. It returns True once a full round has no denial, or once more than 300 seconds
    ''' have passed, which is logged as a forced update. With no registered clients the first round
    ''' is already complete.
    ''' </summary>
    Private Function BroadcastAllowProgramUpdate() As Boolean
        Try
            Dim oClient As MTMSUpdateClient
            Dim oResponse As IMTMSResponse
            Dim bOK As Boolean
            Dim oDateTimeStart As Date = Now
            Do
                bOK = True

                For Each oClient In arrMTMSUpdateClient
                    RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandAllowProgramUpdate), oResponse)
                    ' A missing reply or any status other than 11 counts as consent, so a client
                    ' that does not answer cannot block the update.
                    If Not oResponse Is Nothing AndAlso oResponse.Status = 11 Then
                        bOK = False
                        Log.Write("Program update denied by " & oClient.ApplicationID)
                        Threading.Thread.Sleep(5000)
                        Exit For
                    End If

                    ' The elapsed time is checked only after a client that did not deny, and it is
                    ' measured from the first round, not from the latest retry.
                    If Math.Abs(DateDiff(DateInterval.Second, oDateTimeStart, Now)) > 300 Then
                        Log.Write("Force Program Update")
                        Return True
                    End If
                Next

            Loop Until bOK
            Return True
        Catch
            Log.AppError("BroadcastAllowProgramUpdate")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Performs a program update. It fetches the file list from application 130, prepares a clean
    ''' Update folder and compares each listed file with the installed copy, downloading any that
    ''' differ. While doing so it builds Update.bat, which stops the server, copies the downloads
    ''' into the base directory and starts the server again. The clients are then told to begin and
    ''' asked for permission, and job 3 is scheduled to run the batch. Every failure before the
    ''' scheduling returns Status_FAILED and leaves the installed files untouched.
    ''' </summary>
    Private Function Command13_MTMSProgramUpdate() As IMTMSResponse
        Dim oResponse As IMTMSResponse
        Try
            Dim bPatchSettings As Boolean = True
            oStats.MTMSProgramUpdate += 1

            Log.Write("MTMSProgramUpdate")
            Dim sPathUpdate As String = AppDomain.CurrentDomain.BaseDirectory & "Update"

            oStats.MTMSProgramUpdate += 1
            Log.Write("MTMSProgramUpdate")
            Log.Write("Query file list for " & Setting.MTMSID)

            ' Command 1 to application 130 with MTMSID returns the packed file list. An empty list
            ' is treated as a failure.
            RaiseEvent CommandRedirect(130, 2, 0, New MTMSCommand(1, Setting.MTMSID), oResponse)
            If oResponse.Status <> 0 OrElse oResponse.Data.Length <= 0 Then
                oStats.MTMSProgramUpdateFailed += 1
                Log.Write("Unable to query file list")
                Return MTMSResponse.Status_FAILED
            End If

            If Not CreateUpdateDirectory(sPathUpdate) Then
                oStats.MTMSProgramUpdateFailed += 1
                Return MTMSResponse.Status_FAILED
            End If

            Dim sBatch As String
            sBatch = ""
            ' When the server runs as a service, the batch stops it with NET STOP. When it runs as
            ' MTMSServer.exe, job 3 kills the process after starting the batch instead.
            If Not Setting.EngineHostEXE Then sBatch = "NET STOP MTMSServer" & vbCrLf
            ' The ping line is written before any COPY line, so it runs after the stop and before
            ' files are replaced.
            sBatch &= "ping 127.255.255.255 -n 1 -w 10000" & vbCrLf

            Dim oBuffer As New ByteArray(oResponse.Data)
            Dim i As Integer = 0

            Dim iVersion As Integer
            Dim sFileInfo As String
            Dim sFilename As String
            Dim oFileDateTime As Date
            Dim iFilelen As Integer
            Dim sFileVersion As String
            Dim bDownload As Boolean

            ' Each record holds, in order: a version integer, an info string, the file name, the
            ' length, the last-write time and the version string. The Value reads take i by
            ' reference and move it forward, so the fields must be read in exactly this order.
            Do While i < oBuffer.Len
                iVersion = oBuffer.ValueInt(i, True)
                sFileInfo = oBuffer.ValueVarString(i, True)
                sFilename = oBuffer.ValueVarString(i, True)
                iFilelen = oBuffer.ValueInt(i, True)
                oFileDateTime = oBuffer.ValueDateTime(i, True)
                sFileVersion = oBuffer.ValueVarString(i, True)

                ' The name must resolve inside both the base directory and the Update folder. One
                ' bad name aborts the whole update before anything is copied.
                If Not IsPathInsideFolder(AppDomain.CurrentDomain.BaseDirectory, sFilename) OrElse Not IsPathInsideFolder(sPathUpdate, sFilename) Then
                    oStats.MTMSProgramUpdateFailed += 1
                    Log.Write("Invalid file name " & sFilename)
                    Return MTMSResponse.Status_FAILED
                End If

                ' A file is downloaded if it is missing locally, has a different length, or has a
                ' different last-write time. For .EXE and .DLL files that match on all three, it
                ' is also downloaded when the file version string differs.
                bDownload = False
                If Dir(AppDomain.CurrentDomain.BaseDirectory & sFilename) = "" Then
                    bDownload = True
                ElseIf iFilelen <> FileLen(AppDomain.CurrentDomain.BaseDirectory & sFilename) Then
                    bDownload = True
                ElseIf oFileDateTime <> FileMisc.FileGetLastWriteTime(AppDomain.CurrentDomain.BaseDirectory & sFilename) Then
                    bDownload = True
                ElseIf UCase(Right(sFilename, 4)) = ".EXE" OrElse UCase(Right(sFilename, 4)) = ".DLL" Then
                    If GetVersionInfo(AppDomain.CurrentDomain.BaseDirectory & sFilename).FileVersion <> sFileVersion Then bDownload = True
                End If

                If bDownload Then
                    Log.Write("Download " & sFilename & " " & sFileVersion)

                    Dim oBufferSend As New ByteArray
                    oBufferSend.Append(iVersion)
                    oBufferSend.Append(Setting.MTMSID)
                    oBufferSend.AppendVar(sFilename)

                    RaiseEvent CommandRedirect(130, 5, 0, New MTMSCommand(2, oBufferSend.ArrayGet), oResponse)
                    If oResponse.Status <> 0 OrElse oResponse.Data.Length <= 0 Then
                        oStats.MTMSProgramUpdateFailed += 1
                        Log.Write("Unable to Read File " & iVersion)
                        Return MTMSResponse.Status_FAILED
                    End If

                    ' The downloaded file gets the server's timestamp as both its creation and
                    ' last-write time, so after the copy the next MTMSProgramCheck sees matching
                    ' times.
                    If Not FileMisc.FileWrite(sPathUpdate & "\" & sFilename, oResponse.Data) Then
                        Log.Write("Unable to Write File " & sPathUpdate & "\" & sFilename)
                        Return MTMSResponse.Status_FAILED
                    End If
                    If Not FileMisc.FileSetCreationTime(sPathUpdate & "\" & sFilename, oFileDateTime) Then
                        Log.Write("Unable to set file datetime " & sPathUpdate & "\" & sFilename)
                        Return MTMSResponse.Status_FAILED
                    End If
                    If Not FileMisc.FileSetLastWriteTime(sPathUpdate & "\" & sFilename, oFileDateTime) Then
                        Log.Write("Unable to set file datetime " & sPathUpdate & "\" & sFilename)
                        Return MTMSResponse.Status_FAILED
                    End If
                    ' If Settings.xml is in the downloaded set, the separate settings download
                    ' below is skipped.
                    If LCase(sFilename) = "settings.xml" Then bPatchSettings = False
                    ' Paths are quoted. For a base directory C:\Srv\ and the file a.dll, the line
                    ' reads COPY "C:\Srv\Update\a.dll" "C:\Srv\a.dll".
                    sBatch &= "COPY """ & sPathUpdate & "\" & sFilename & """ """ & AppDomain.CurrentDomain.BaseDirectory & sFilename & """" & vbCrLf
                End If
            Loop

            ' Even with no changed files, a fresh Settings.xml is fetched (application 130,
            ' command 3), saved in the Update folder and added to the batch. The result of that
            ' write is not checked, unlike the program files.
            If bPatchSettings Then
                Log.Write("Download Settings.xml")
                RaiseEvent CommandRedirect(130, 2, 0, New MTMSCommand(3, Setting.MTMSID), oResponse)
                If oResponse.Status <> 0 OrElse oResponse.Data.Length <= 0 Then
                    Log.Write("Failed to download settings.xml")
                    oStats.MTMSProgramUpdateFailed += 1
                    Return MTMSResponse.Status_FAILED
                End If

                Dim sSettings As String
                sSettings = GeneralConvert.Bytes2String(oResponse.Data)
                FileMisc.FileWrite(sPathUpdate & "\" & "Settings.xml", sSettings)
                sBatch &= "COPY """ & sPathUpdate & "\" & "Settings.xml"" """ & AppDomain.CurrentDomain.BaseDirectory & "Settings.xml""" & vbCrLf
            End If

            ' The restart line matches the way the server was stopped: START with -s for the
            ' executable host, NET START for the service.
            If Setting.EngineHostEXE Then
                sBatch &= "START MTMSServer -s" & vbCrLf
            Else
                sBatch &= "NET START MTMSServer" & vbCrLf
            End If

            'Päivityksen aloitus
            If Not FileMisc.FileWrite(sPathUpdate & "\Update.bat", sBatch) Then
                Log.Write("Failed to write UPDATE.BAT")
                oStats.MTMSProgramUpdateFailed += 1
                Return MTMSResponse.Status_FAILED
            End If

            ' Clients are told about the update only after Update.bat is written, so a failure
            ' before this point never notifies them.
            If Not BroadcastBeginProgramUpdate() Then
                Log.Write("BroadcastBeginProgramUpdate Failed")
                oStats.MTMSProgramUpdateFailed += 1
                Return MTMSResponse.Status_FAILED
            End If

            If Not BroadcastAllowProgramUpdate() Then
                Log.Write("BroadcastAllowProgramUpdate Failed")
                oStats.MTMSProgramUpdateFailed += 1
                Return MTMSResponse.Status_FAILED
            End If

            Log.Write("MTMS Update scheduled")
            ' Job 3 is scheduled for now. ExecuteJob then marks the update as done, notifies
            ' application 0 and runs Update.bat.
            RaiseEvent ScheduleJob(New SchedulerJob(Me, 3, Now, Nothing))
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command13_MTMSProgramUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Updates parameters for every registered client that accepts CommandAllowParameterUpdate with
    ''' status 0, covering the client itself and each sub-application ID listed by
    ''' CommandQueryClients.
    ''' </summary>
    Private Function Command14_MTMSParameterUpdate() As IMTMSResponse
        'Hae palvelimelta parametritiedostot ja välitä Keskus sovellukselle
        Try
            oStats.MTMSParameterUpdate += 1

            Dim oResponse As IMTMSResponse
            Dim oClient As MTMSUpdateClient
            For Each oClient In arrMTMSUpdateClient
                RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandAllowParameterUpdate), oResponse)
                If Not oResponse Is Nothing AndAlso oResponse.Status = 0 Then
                    MTMSParameterUpdate(oClient, oClient.ApplicationID)

                    RaiseEvent CommandRedirect(oClient.ApplicationID, ApplicationID, 0, New MTMSCommand(oClient.CommandQueryClients), oResponse)
                    If Not oResponse Is Nothing AndAlso oResponse.Status = 0 Then
                        Dim oBuffer As Buffer
                        Dim iApplicationID As Integer
                        oBuffer = New Buffer(oResponse.Data)
                        Do While oBuffer.Len > 0
                            iApplicationID = GeneralConvert.Bytes2Int(oBuffer.Read(4))
                            MTMSParameterUpdate(oClient, iApplicationID)
                        Loop
                    End If
                End If
            Next
            ' The completion time is reported through Command19 once the loop ends, whatever the
            ' individual update results were.
            Command19_MTMSParameterUpdateDone()
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command14_MTMSParameterUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Loads both lifetimes from application 111. Command 27 carries MTMSID and the current
    ''' next-program-update time, and command 28 carries MTMSID only. Each reply must be a single
    ''' 4-byte integer, which replaces ProgramLifeTime or ParameterLifeTime. If the program lifetime
    ''' fails, the parameter lifetime is not requested.
    ''' </summary>
    Private Function Command15_RequestLifeTimes() As IMTMSResponse
        'Sovellukselta pyydetan lifetimet jotka se on
        'lukenut keskus 04:ltä Poikkeusparametrit
        Dim oResponse As IMTMSResponse
        Try
            oStats.RequestLifeTimes += 1
            Log.Write("RequestLifeTimes")
            Dim b As New ByteArray
            b.Append(Setting.MTMSID)
            ' Unlike Command9, the time sent here comes from the LastProgramUpdate setting, not
            ' from the object's creation time.
            b.Append(Setting.LastProgramUpdate.AddHours(Setting.ProgramLifeTime))
            RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(27, b.ArrayGet), oResponse)

            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Log.Warning("QueryProgramLifetime Failed")
                Return MTMSResponse.Status_FAILED
            End If
            If oResponse.Data Is Nothing OrElse oResponse.Data.Length <> 4 Then
                Log.Warning("QueryProgramLifetime Invalid response")
                Return MTMSResponse.Status_FAILED
            End If
            Setting.ProgramLifeTime = GeneralConvert.Bytes2Int(oResponse.Data)

            b = New ByteArray
            b.Append(Setting.MTMSID)

            RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(28, b.ArrayGet), oResponse)
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Log.Warning("QueryParameterLifetime Failed")
                Return MTMSResponse.Status_FAILED
            End If
            If oResponse.Data Is Nothing OrElse oResponse.Data.Length <> 4 Then
                Log.Warning("QueryParameterLifetime Invalid response")
                Return MTMSResponse.Status_FAILED
            End If
            Setting.ParameterLifeTime = GeneralConvert.Bytes2Int(oResponse.Data)

            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command15_RequestLifeTimes")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Loads the last program and parameter update times from application 111 (commands 31 and 32,
    ''' payload MTMSID as 4 bytes). Each reply must be 9 bytes and is decoded as a date-time. A
    ''' midnight value is replaced by the fixed fallback date, so lifetime arithmetic never starts
    ''' from the minimum Date.
    ''' </summary>
    Private Function Command16_RequestLastUpdateTimes() As IMTMSResponse
        'Sovellukselta pyydetään viimeisen päivityksen aikaleimat jotka se on
        'lukenut keskus 04:ltä
        Dim oResponse As IMTMSResponse
        Try
            oStats.RequestLastUpdateTimes += 1
            Log.Write("RequestLastUpdateTimes")
            RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(31, GeneralConvert.Int2Bytes(Setting.MTMSID)), oResponse)
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Log.Warning("QueryLastProgramUpdate Failed")
                Return MTMSResponse.Status_FAILED
            End If
            ' A reply that is not 9 bytes stops the method before any further setting changes;
            ' LastProgramUpdate keeps whatever was set before the failure.
            If oResponse.Data Is Nothing OrElse oResponse.Data.Length <> 9 Then
                Log.Warning("QueryLastProgramUpdate Invalid response")
                Return MTMSResponse.Status_FAILED
            End If
            Setting.LastProgramUpdate = GeneralConvert.Bytes2DateTime(oResponse.Data)

            'Voi olla 0 koska perinteisesti last_program_update on SMALLDATETIME
            'joka ei pysty säilyttämään 0 arvoa.
            If Setting.LastProgramUpdate = #12:00:00 AM# Then Setting.LastProgramUpdate = #1/1/2000#

            RaiseEvent CommandRedirect(111, ApplicationID, 0, New MTMSCommand(32, GeneralConvert.Int2Bytes(Setting.MTMSID)), oResponse)
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Log.Warning("QueryLastParameterUpdate Failed")
                Return MTMSResponse.Status_FAILED
            End If
            If oResponse.Data Is Nothing OrElse oResponse.Data.Length <> 9 Then
                Log.Warning("QueryLastParameterUpdate Invalid response")
                Return MTMSResponse.Status_FAILED
            End If
            Setting.LastParameterUpdate = GeneralConvert.Bytes2DateTime(oResponse.Data)

            'Voi olla 0 koska perinteisesti last_parameter_update on SMALLDATETIME
            'joka ei pysty säilyttämään 0 arvoa.
            If Setting.LastParameterUpdate = #12:00:00 AM# Then Setting.LastParameterUpdate = #1/1/2000#
            ' A program update recorded later than the parameter update triggers a parameter
            ' update at once, inside this call; its result is not checked and this method still
            ' returns OK.
            If Setting.LastProgramUpdate > Setting.LastParameterUpdate Then
                'Mikäli olosuhteet ovat päivittyneet ohjelmistossa, on aloitettava parametripäivitys
                'Tätä tapausta ei pitäisi ikinä tapahtua
                Log.Write("MTMS Parameter update after program update")
                Command14_MTMSParameterUpdate()
            End If
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command16_RequestLastUpdateTimes")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Reports whether the installed files match the server's list, using the same record layout
    ''' and comparison as Command13, but without downloading anything. It returns on the first
    ''' difference. When every file matches, it records a completed program update through Command18
    ''' and returns that result.
    ''' </summary>
    Private Function Command17_MTMSProgramCheck() As IMTMSResponse
        Dim oResponse As IMTMSResponse
        Try
            oStats.MTMSProgramCheck += 1
            Log.Write("MTMSProgramCheck")
            Log.Write("Query file list for " & Setting.MTMSID)
            RaiseEvent CommandRedirect(130, 2, 0, New MTMSCommand(1, Setting.MTMSID), oResponse)
            If oResponse.Status <> 0 OrElse oResponse.Data.Length <= 0 Then
                oStats.MTMSProgramCheckFailed += 1
                Log.Write("Unable to query file list")
                Return MTMSResponse.Status_FAILED
            End If

            Dim oBuffer As New ByteArray(oResponse.Data)
            Dim i As Integer = 0
            Dim iVersion As Integer
            Dim sFileInfo As String
            Dim sFilename As String
            Dim oFileDateTime As Date
            Dim iFilelen As Integer
            Dim sFileVersion As String

            Do While i < oBuffer.Len
                iVersion = oBuffer.ValueInt(i, True)
                sFileInfo = oBuffer.ValueVarString(i, True)
                sFilename = oBuffer.ValueVarString(i, True)
                iFilelen = oBuffer.ValueInt(i, True)
                oFileDateTime = oBuffer.ValueDateTime(i, True)
                sFileVersion = oBuffer.ValueVarString(i, True)

                If Not IsPathInsideFolder(AppDomain.CurrentDomain.BaseDirectory, sFilename) Then
                    oStats.MTMSProgramCheckFailed += 1
                    Log.Write("Invalid file name " & sFilename)
                    Return MTMSResponse.Status_FAILED
                End If

                ' Missing files, length differences and time differences return Status_OK, while a
                ' version-string difference on an .EXE or .DLL returns Status_NotOK.
                If Dir(AppDomain.CurrentDomain.BaseDirectory & sFilename) = "" Then
                    'Update available
                    Log.Write("Update available for MTMS")
                    Return MTMSResponse.Status_OK
                ElseIf iFilelen <> FileLen(AppDomain.CurrentDomain.BaseDirectory & sFilename) Then
                    'Update available
                    Log.Write("Update available for MTMS")
                    Return MTMSResponse.Status_OK
                ElseIf oFileDateTime <> FileMisc.FileGetLastWriteTime(AppDomain.CurrentDomain.BaseDirectory & sFilename) Then
                    'Update available
                    Log.Write("Update available for MTMS")
                    Return MTMSResponse.Status_OK
                ElseIf UCase(Right(sFilename, 4)) = ".EXE" OrElse UCase(Right(sFilename, 4)) = ".DLL" Then
                    If GetVersionInfo(AppDomain.CurrentDomain.BaseDirectory & sFilename).FileVersion <> sFileVersion Then
                        'Update available
                        Log.Write("Update available for MTMS")
                        Return MTMSResponse.Status_NotOK
                    End If
                End If
            Loop

            Return Command18_MTMSProgramUpdateDone()

        Catch
            Log.AppError("Command17_MTMSProgramCheck")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Reports the current time to application 111 (command 33) as the moment of the last program
    ''' update. ExecuteJob job 3 calls it before running the batch, and Command17 calls it once all
    ''' files match.
    ''' </summary>
    Private Function Command18_MTMSProgramUpdateDone() As IMTMSResponse
        'Ohjelmapäivitys tehty onnistunesti, merkkaus
        Dim oResponse As IMTMSResponse
        Try
            oStats.MTMSProgramUpdateDone += 1
            Log.Write("MTMSProgramUpdateDone")
            Dim b As New ByteArray
            b.Append(Setting.MTMSID)
            b.Append(Now)
            RaiseEvent CommandRedirect(111, 2, 0, New MTMSCommand(33, b.ArrayGet), oResponse)
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Return MTMSResponse.Status_FAILED
            Else
                Return MTMSResponse.Status_OK
            End If
        Catch
            Log.AppError("Command18_MTMSProgramUpdateDone")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Reports the current time to application 111 (command 34) as the moment of the last parameter
    ''' update. Command14 calls it after each full pass over the clients.
    ''' </summary>
    Private Function Command19_MTMSParameterUpdateDone() As IMTMSResponse
        'Ohjelman parametripäivitys tehty onnistunesti, merkkaus
        Dim oResponse As IMTMSResponse
        Try
            oStats.MTMSParameterUpdateDone += 1
            Log.Write("MTMSParameterUpdateDone")
            Dim b As New ByteArray
            b.Append(Setting.MTMSID)
            b.Append(Now)
            RaiseEvent CommandRedirect(111, 2, 0, New MTMSCommand(34, b.ArrayGet), oResponse)
            If oResponse Is Nothing OrElse oResponse.Status <> MTMSStatus.Status_OK Then
                Return MTMSResponse.Status_FAILED
            Else
                Return MTMSResponse.Status_OK
            End If
        Catch
            Log.AppError("Command19_MTMSParameterUpdateDone")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

#Region "ISchedulerClient"

    ''' <summary>
    ''' Called by the scheduler with a horizon time. Any timer that falls before the horizon is
    ''' turned into a job, and the timer moves one interval forward, so each interval is scheduled
    ''' once. Returns False while stopped or after an exception.
    ''' </summary>
    Public Function RequestJobs(ByVal oNextRequest As Date) As Boolean Implements ISchedulerClient.RequestJobs
        If Not bApplicationRunning Then Return False

        Try
            ' Runs once after each ServerStart, because the flag is cleared before the job is
            ' raised.
            If oSchedule_MTMSUpdateInit Then
                oSchedule_MTMSUpdateInit = False
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 8, Now, Nothing))
            End If

            ' Status logging is on only when the rate is positive, and each call schedules at most
            ' one job per timer even if several intervals have passed.
            If Setting.StatusLoggingRate > 0 AndAlso oSchedule_StatTime < oNextRequest Then
                oStats.StatusLogging += 1

                ' An overdue time is pulled up to now before the job is raised. If the scheduler
                ' was idle until 09:47 with a rate of 10, job 1 runs at 09:47 and the next is due
                ' at 09:57, not at a missed slot.
                If oSchedule_StatTime < Now Then oSchedule_StatTime = Now
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 1, oSchedule_StatTime, Nothing))
                oSchedule_StatTime = DateAdd(DateInterval.Minute, Setting.StatusLoggingRate, oSchedule_StatTime)
            End If

            ' A status e-mail is scheduled only when the rate is positive and the recipient,
            ' sender and SMTP server are all non-empty.
            If Setting.EMailStatusLoggingRate > 0 AndAlso oSchedule_StatTimeEmail < oNextRequest AndAlso Setting.EMailAddress <> "" AndAlso Setting.EMailSender <> "" AndAlso Setting.EMailSMTPServer <> "" Then
                oStats.EmailStatusLogging += 1

                If oSchedule_StatTimeEmail < Now Then oSchedule_StatTimeEmail = Now
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 2, oSchedule_StatTimeEmail, Nothing))
                oSchedule_StatTimeEmail = DateAdd(DateInterval.Minute, Setting.EMailStatusLoggingRate, oSchedule_StatTimeEmail)
            End If

            ' A forced update takes precedence over the daily check and is cleared on first use.
            ' It raises job 10 (Command13) ten seconds from now, without checking lifetimes.
            If Setting.ForceUpdate Then
                Setting.ForceUpdate = False
                Log.Write("Schedule Forced Program Update")
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 10, Now.AddSeconds(10), Nothing))
            ElseIf Setting.NextCheckUpdate <> #12:00:00 AM# AndAlso oNextRequest >= Setting.NextCheckUpdate Then
                Log.Write("Schedule MTMS Update Check")
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 9, Setting.NextCheckUpdate, Nothing))
                ' NextCheckUpdate moves forward a day at a time until it lies after the horizon.
                ' With a check at 03:15 and a horizon at 03:20, it becomes 03:15 tomorrow, so the
                ' same check is not scheduled twice.
                Do While oNextRequest >= Setting.NextCheckUpdate
                    Setting.NextCheckUpdate = Setting.NextCheckUpdate.AddDays(1)
                Loop
            End If

            Return True
        Catch
            Log.AppError("RequestJobs")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a job raised earlier by RequestJobs or Command13. Unlisted job IDs do nothing and still
    ''' return True; False means the job was Nothing or an exception escaped.
    ''' </summary>
    Public Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean Implements ISchedulerClient.ExecuteJob
        If oJob Is Nothing Then Return False
        Try
            Log.Write("ExecuteJob TehtavaID=" & oJob.JobID)
            Select Case oJob.JobID
                Case 1 'Status logging
                    Dim oResponse As IMTMSResponse
                    ' Jobs 1 and 2 ask application 0 for command 1 and use the reply data, as
                    ' text, as the status report.
                    RaiseEvent CommandRedirect(0, 2, 0, New MTMSCommand(1), oResponse)
                    If oResponse.Status = 0 Then Log.Write(vbCrLf & GeneralConvert.Bytes2String(oResponse.Data))

                Case 2 'Status logging Email
                    Dim oResponse As IMTMSResponse
                    RaiseEvent CommandRedirect(0, 2, 0, New MTMSCommand(1), oResponse)
                    ' A new SMTP client is built for every e-mail, with its Message events routed
                    ' to the log. A failed send only raises the error counter and logs it.
                    If oResponse.Status = 0 Then
                        Dim oSMTPClient As New SMTPClient
                        AddHandler oSMTPClient.Message, AddressOf oSMTPClientEventSink_Message
                        oSMTPClient.MailTo = Setting.EMailAddress
                        oSMTPClient.MailSubject = "MTMSServer Status " & Now
                        oSMTPClient.SMTPHelo = Setting.EMailSMTPHelo
                        oSMTPClient.MailFrom = Setting.EMailSender
                        oSMTPClient.MailBody = GeneralConvert.Bytes2String(oResponse.Data)
                        oSMTPClient.SMTPServer = Setting.EMailSMTPServer

                        If Not oSMTPClient.Send Then
                            oStats.EmailStatusLoggingError += 1
                            Log.Write("Failed to send stats by EMail")
                        End If
                    End If

                ' Records the update as done before running the batch, then sends command 1001 to
                ' application 0. If starting the batch throws, command 1002 is sent to application
                ' 0.
                Case 3 'MTMS Update
                    Log.Info("MTMS UPDATE STARTED")
                    Command18_MTMSProgramUpdateDone()

                    Dim oResponse As IMTMSResponse
                    RaiseEvent CommandRedirect(0, 2, 0, New MTMSCommand(1001), oResponse)

                    Try
                        ' Update.bat runs hidden. For the executable host the current process is
                        ' then killed, because that batch restarts the server with START rather
                        ' than stopping it first.
                        Shell(AppDomain.CurrentDomain.BaseDirectory & "Update\update.bat", AppWinStyle.Hide)
                        If Setting.EngineHostEXE Then Diagnostics.Process.GetCurrentProcess.Kill()
                    Catch
                        Log.Error("Failed to execute update.bat")
                        'Mikäli päivitys batch ei saanut käynnistettyä eteenpän, se on merkittävä
                        'jotta parametri- ja ohjelmapäivityksiä ei enää yritetä
                        RaiseEvent CommandRedirect(0, 2, 0, New MTMSCommand(1002), oResponse)
                    End Try
                Case 4 'Cache Clean
                    Command(0, New MTMSCommand(2))

                ' Writes a batch that stops and restarts the MTMSServer service and runs it
                ' hidden. A failure to start it sends command 1002 to application 0, the same as
                ' job 3.
                Case 5
                    Dim sBatch As String
                    sBatch = "NET STOP MTMSServer" & vbCrLf & "NET START MTMSServer" & vbCrLf
                    FileMisc.FileWrite(AppDomain.CurrentDomain.BaseDirectory & "MTMSRestart.bat", sBatch)
                    Try
                        Shell(AppDomain.CurrentDomain.BaseDirectory & "MTMSRestart.bat", AppWinStyle.Hide)
                    Catch
                        Log.Error("Failed to execute MTMSRestart.bat")
                        'Mikäli päivitys batch ei saanut käynnistettyä eteenpän, se on merkittävä
                        'jotta parametri- ja ohjelmapäivityksiä ei enää yritetä
                        Dim oResponse As IMTMSResponse
                        RaiseEvent CommandRedirect(0, 2, 0, New MTMSCommand(1002), oResponse)
                    End Try

                ' Goes through Command, so it only has an effect while the application is running;
                ' command 9 is Command9_ProgramLifeTimeCheck.
                Case 7
                    Command(0, New MTMSCommand(9))

                Case 8
                    Command11_MTMSUpdateInit()
                Case 9
                    Command12_MTMSCheckUpdate()
                Case 10
                    Command13_MTMSProgramUpdate()
            End Select
            Return True
        Catch
            Log.AppError("ExecuteJob")
            Return False
        End Try
    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' Stored settings. The time-based rates are in minutes and the lifetimes are in hours,
    ''' matching the DateAdd and AddHours calls that use them.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase

        Protected Friend DebugMode As Boolean
        ''' <summary>
        ''' Defaults: status log every 10 minutes, status e-mail every 1440 minutes (once a day).
        ''' </summary>
        Protected Friend StatusLoggingRate As Integer = 10
        Protected Friend MTMSUpdateRate As Integer
        Protected Friend EMailStatusLoggingRate As Integer = 1440
        Protected Friend EMailAddress As String
        Protected Friend EMailSender As String
        Protected Friend EMailSMTPServer As String
        Protected Friend EMailSMTPHelo As String

        '2. MTMS Update asetukset
        Protected Friend MTMSID As Integer
        Protected Friend StartTime As Date
        ''' <summary>
        ''' Midnight acts as "not set" for these dates: no daily update when UpdateTime is midnight,
        ''' no scheduled check when NextCheckUpdate is midnight, and a last update at midnight is
        ''' replaced by the fixed fallback date in Command16.
        ''' </summary>
        Protected Friend UpdateTime As Date = #12:00:00 AM#
        Protected Friend NextCheckUpdate As Date = #12:00:00 AM#
        Protected Friend LastProgramUpdate As Date = #12:00:00 AM#
        Protected Friend LastParameterUpdate As Date = #12:00:00 AM#
        ''' <summary>
        ''' Default lifetimes: 1440 hours (60 days) for programs and 720 hours (30 days) for
        ''' parameters.
        ''' </summary>
        Protected Friend ProgramLifeTime As Integer = 1440
        Protected Friend ParameterLifeTime As Integer = 720
        Protected Friend ForceUpdate As Boolean
        ''' <summary>
        ''' Computed when the settings object is created from the entry assembly's file name. It
        ''' decides how Update.bat stops and restarts the server and whether job 3 kills the current
        ''' process.
        ''' </summary>
        Protected Friend EngineHostEXE As Boolean = ApplicationMaintenance.IsEngineHostEXE
    End Class

    ''' <summary>
    ''' Counters exposed through the Stats property. Each handler raises its own counter on entry,
    ''' before it validates the input.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase

        Protected Friend StatusLogging As Long
        Protected Friend EmailStatusLogging As Long
        Protected Friend EmailStatusLoggingError As Long

        Protected Friend UnknownCommand As Long
        Protected Friend RegisterMTMSUpdateClient As Long
        Protected Friend ReRegisterMTMSUpdateClient As Long
        Protected Friend UnRegisterMTMSUpdateClient As Long
        Protected Friend MTMSApplicationParameterUpdate As Long
        Protected Friend MTMSClientApplicationParameterUpdate As Long
        Protected Friend ProgramLifeTimeCheck As Long
        Protected Friend ParameterLifeTimeCheck As Long
        Protected Friend MTMSUpdateInit As Long
        Protected Friend MTMSCheckUpdate As Long
        Protected Friend MTMSProgramUpdate As Long
        Protected Friend MTMSProgramUpdateFailed As Long
        Protected Friend MTMSProgramUpdateDone As Long
        Protected Friend MTMSProgramCheck As Long
        Protected Friend MTMSProgramCheckFailed As Long
        Protected Friend MTMSParameterUpdate As Long
        Protected Friend MTMSParameterUpdateDone As Long
        Protected Friend RequestLifeTimes As Long
        Protected Friend RequestLastUpdateTimes As Long
    End Class

    ''' <summary>
    ''' One registered client. Its six consecutive command numbers all derive from FirstCommand, so
    ''' with FirstCommand 100 the file list query is 100, file write 101, parameter permission 102,
    ''' program permission 103, begin update 104 and sub-application query 105.
    ''' </summary>
    Private Class MTMSUpdateClient
        Protected Friend Version As Integer
        Protected Friend ApplicationID As Integer

        Protected Friend FirstCommand As Integer
        Protected Friend ReadOnly Property CommandQueryParameterFilelist() As Integer
            Get
                Return FirstCommand
            End Get
        End Property
        Protected Friend ReadOnly Property CommandWriteParameterFile() As Integer
            Get
                Return FirstCommand + 1
            End Get
        End Property
        Protected Friend ReadOnly Property CommandAllowParameterUpdate() As Integer
            Get
                Return FirstCommand + 2
            End Get
        End Property
        Protected Friend ReadOnly Property CommandAllowProgramUpdate() As Integer
            Get
                Return FirstCommand + 3
            End Get
        End Property
        Protected Friend ReadOnly Property CommandBeginProgramUpdate() As Integer
            Get
                Return FirstCommand + 4
            End Get
        End Property
        Protected Friend ReadOnly Property CommandQueryClients() As Integer
            Get
                Return FirstCommand + 5
            End Get
        End Property
    End Class

#End Region
End Class
