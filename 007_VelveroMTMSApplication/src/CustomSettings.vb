' Implements a host application that keeps SettingsCustom.xml in the base directory and fills in
' its values by asking the operator through GUI dialogs. The host calls ServerStart first, which
' prepares the application folder, loads the language messages into arrMessages and can run a
' start-up installation. Command then routes numbered requests to handlers that read the file with
' LoadCustomSettings, prompt for values in DoInstallation and save them with WriteCustomSettings.
' Each dialog is sent to another application by raising CommandRedirect, and the code relies on
' the handler filling in the response argument. After a successful installation a command script
' is written and launched, and ThreadKiller ends the current process after a wait.
Imports System.IO
Imports Velvero.ZalveRo
Imports Velvero.MTMSInterface
Imports Velvero.MTMSClientTools
Imports System.Xml

''' <summary>
''' One instance answers four host interfaces: application, settings provider, stat provider and
''' settings object. The Settings property returns Me, so the settings calls also land on this
''' class, and the shared Setting structure holds the configuration for all of them.
''' </summary>
Public Class CustomSettings
    Implements IApplication
    Implements ISettingsProvider
    Implements IStatProvider
    Implements ISettings

    ''' <summary>
    ''' ApplicationID the instance starts with. The ApplicationID setter compares new values against
    ''' it to choose between the plain log short name and one with the ID appended.
    ''' </summary>
    Private Const iDefaultApplicationID As Integer = 13
    ''' <summary>
    ''' Used as the log short name while the application ID is the default one, and as the log
    ''' writer's initial short name.
    ''' </summary>
    Private Const sDefaultShortName As String = "AppCustomSettings"

    ''' <summary>
    ''' Of the three events only CommandRedirect is raised in this class. The other two are declared
    ''' because IApplication requires them.
    ''' </summary>
    Public Event CommandConnection As MTMSInterface.IApplication.CommandConnectionEventHandler Implements MTMSInterface.IApplication.CommandConnection
    Public Event CommandConnectionNoResponse As MTMSInterface.IApplication.CommandConnectionNoResponseEventHandler Implements MTMSInterface.IApplication.CommandConnectionNoResponse
    ''' <summary>
    ''' Every dialog helper raises this with a target application, this application's ID, 0 and a
    ''' built command, then reads the Status and Data of the response the handler supplies.
    ''' </summary>
    Public Event CommandRedirect As MTMSInterface.IApplication.CommandRedirectEventHandler Implements MTMSInterface.IApplication.CommandRedirect

    ''' <summary>
    ''' Created with the instance but started only at the end of a successful DoInstallation. A .NET
    ''' Thread can be started only once, so it runs at most once per instance, sleeping
    ''' KillProcessWaitTime and then ending the process.
    ''' </summary>
    Private ReadOnly oKiller As New Threading.Thread(AddressOf ThreadKiller)


    ''' <summary>
    ''' The ApplicationID setter changes this writer's ShortName, so log lines from non-default
    ''' instances carry their ID.
    ''' </summary>
    Private Log As New LogWriter("AppCustomSettings.Application", sDefaultShortName)

    ''' <summary>
    ''' Holds this application's configuration. Its field names are listed through
    ''' StructureMisc.Fields into Settings_List, which is what List reports to the host.
    ''' </summary>
    Private Structure SettingPrivate
        Friend ApplicationID As Integer
        Friend Broadcast As String
        Friend MTMSID As Integer
        Friend GUIApplicationID As Integer
        Friend ShowRestartMsg As Boolean
        Friend InstallOnFirstStartup As Boolean
        Friend InstallType As Integer
        Friend RestartMsgWaitTime As Integer
        Friend ApplicationFolder As String
        Friend Language As String
        Friend SleepCommand As String
        Friend StartMTMSCommand As String
        Friend KillProcessWaitTime As Integer
        Friend CustomFileName As String
        Friend DialogTimeout As Integer


        ''' <summary>
        ''' Called from the constructor, so every instance starts from these values. Times are in
        ''' milliseconds because they go straight to Thread.Sleep or into a dialog Timeout
        ''' attribute.
        ''' </summary>
        Friend Sub SetDefaults()
            ApplicationID = iDefaultApplicationID
            Broadcast = "CustomSettings"
            ' Target application for dialogs when a command arrives without data. GetConfirmList
            ' always sends to this ID, whatever the caller's iApp is.
            GUIApplicationID = &H51AE
            ShowRestartMsg = True
            InstallOnFirstStartup = False
            RestartMsgWaitTime = 2000
            ' Ends in a backslash so that callers can append a file name directly. For example, a
            ' BaseDirectory of C:\App\ gives C:\App\ApplicationData_13\, and ServerStart then
            ' looks for C:\App\ApplicationData_13\Language.xml.
            ApplicationFolder = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_13\"
            ' Must equal one of the three values tested in DoStartUpInstall. Any other value is
            ' only logged, and no installation runs.
            InstallType = &H4E22
            Language = "en"
            ' Written as the first line of the generated restart script, ahead of
            ' StartMTMSCommand, so it runs before the server start command.
            SleepCommand = "ping 127.255.255.255 -n 1 -w 12000"
            StartMTMSCommand = "start MTMSServer.exe -s"
            ' Milliseconds that ThreadKiller sleeps before it kills the current process. With the
            ' default of 5000, the process ends about five seconds after the restart script is
            ' launched.
            KillProcessWaitTime = 5000
            CustomFileName = "SettingsCustom.xml"
            ' Copied into the Timeout attribute of the extended-list dialog XML built in
            ' DoInstallation.
            DialogTimeout = 60000
        End Sub
    End Structure

    ''' <summary>
    ''' A value-type field, so SetDefaults and the ApplicationID setter change it in place. Reading
    ''' Setting elsewhere always sees the current values.
    ''' </summary>
    Private Setting As SettingPrivate

    ''' <summary>
    ''' Returned by Stats. LoadMessagesFailed is the only counter this class adds.
    ''' </summary>
    Private oStats As New StatsPrivate

    Private bApplicationRunning As Boolean = False

    ''' <summary>
    ''' Message entries for Setting.Language, filled by ServerStart. It stays Nothing when no
    ''' language file exists or it yields no entries, and GetTextByEnum then falls back to enum
    ''' names.
    ''' </summary>
    Private arrMessages As SafeCollection

    ''' <summary>
    ''' Defaults must be in place before ServerStart, because it reads ApplicationFolder and
    ''' InstallOnFirstStartup.
    ''' </summary>
    Public Sub New()
        Setting.SetDefaults()
    End Sub

    Private Class StatsPrivate
        Inherits StatBagBase

        ''' <summary>
        ''' Incremented once per ServerStart in which arrMessages ends up Nothing, whether the
        ''' language file was missing, unreadable or empty.
        ''' </summary>
        Protected Friend LoadMessagesFailed As Long

    End Class


    ''' <summary>
    ''' One Setting element of SettingsCustom.xml, with one field per attribute read by
    ''' LoadCustomSettings. Missing string attributes stay Nothing, and DoInstallation reads Nothing
    ''' as "not configured". MinInputLen and MaxInputLen are kept as strings and converted
    ''' implicitly when they are compared with input lengths.
    ''' </summary>
    Private Class CustomSetting
        Protected Friend Name As String
        Protected Friend Value As String
        Protected Friend Type As String
        ''' <summary>
        ''' The install modes filter on these two flags: mode 1 asks when AskOnInstall is set and
        ''' Installed is not, and mode 2 asks whenever AskOnInstall is set. Mode 3 ignores both.
        ''' </summary>
        Protected Friend AskOnInstall As Boolean
        Protected Friend Installed As Boolean
        Protected Friend MsgID As String
        Protected Friend MinInputLen As String
        Protected Friend MaxInputLen As String
        ''' <summary>
        ''' For a "list" setting, the ChoiceN value is what gets stored when button N is pressed.
        ''' ChoiceNText, when present, is shown on the button instead.
        ''' </summary>
        Protected Friend Choice1 As String
        Protected Friend Choice2 As String
        Protected Friend Choice3 As String
        Protected Friend Choice4 As String
        Protected Friend Choice1Text As String
        Protected Friend Choice2Text As String
        Protected Friend Choice3Text As String
        Protected Friend Choice4Text As String

        ''' <summary>
        ''' Message ID of the "retry?" question asked after the operator cancels this setting's
        ''' dialog. When it is absent, a fallback question is logged and asked.
        ''' </summary>
        Protected Friend RetryMsgId As String

        ''' <summary>
        ''' Makes this setting depend on an earlier answer in the same run. ConnectToSetting names
        ''' the other setting, and ConnectToValue or ConnectToID hold ';'-separated alternatives to
        ''' match against its value or selected Id.
        ''' </summary>
        Protected Friend ConnectToSetting As String
        Protected Friend ConnectToValue As String
        Protected Friend ConnectToID As String
        ''' <summary>
        ''' Id of the Selection picked in an extended list. WriteCustomSettings stores it back only
        ''' where the element already has a SelectedID attribute.
        ''' </summary>
        Protected Friend SelectedID As String

        ''' <summary>
        ''' Name of nothing to match: this setting is not prompted for. Its value is copied from the
        ''' attribute named after this setting on the Selection the connected setting picked.
        ''' </summary>
        Protected Friend ReadFromID As String

    End Class

    ''' <summary>
    ''' One language entry. ID is compared with eMessages values in GetMessageByID.
    ''' </summary>
    Private Class Message
        Public ID As Integer
        Public Value As String
    End Class

    ''' <summary>
    ''' Id and Value of one Selection in an extended list. The dialog returns the Id, and the Value
    ''' is what gets stored.
    ''' </summary>
    Private Class Choice
        Public ID As String
        Public Value As String
    End Class

    ''' <summary>
    ''' The numeric values are the message Ids looked up in the language file, counting up from 1:
    ''' RestartMTMSServer is 1, Yes is 3 and FalseMsg is 8. Each name is also the fallback display
    ''' text.
    ''' </summary>
    Private Enum eMessages
        RestartMTMSServer = 1
        RetryMsgIDMissing
        Yes
        No
        [Continue]
        Cancel
        TrueMsg
        FalseMsg
    End Enum

    ''' <summary>
    ''' Setting the ID also renames the log. For example, 13 keeps "AppCustomSettings", while 27
    ''' gives "AppCustomSettings.27".
    ''' </summary>
    Private Property ApplicationID() As Integer Implements MTMSInterface.IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal value As Integer)
            Setting.ApplicationID = value
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "AppCustomSettings." & Setting.ApplicationID
            End If
        End Set
    End Property

    Private ReadOnly Property Name() As String Implements MTMSInterface.IApplication.Name
        Get
            Return sLongName
        End Get
    End Property

    Private Shared ReadOnly sLongName As String = "Application CustomSettings v" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart

    ''' <summary>
    ''' Computed once per type from the field names of SettingPrivate. List hands back this same
    ''' array on every call, so every caller shares it.
    ''' </summary>
    Private Shared ReadOnly Settings_List As String() = StructureMisc.Fields(GetType(SettingPrivate))

    Private Function List() As String() Implements MTMSInterface.ISettings.List
        Return Settings_List
    End Function

    Private Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements MTMSInterface.ISettings.ReadXML

    End Function

    ''' <summary>
    ''' Returns the instance itself, so ISettings.List and ReadXML are served by the members above.
    ''' </summary>
    Private ReadOnly Property Settings() As MTMSInterface.ISettings Implements MTMSInterface.ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats() As MTMSInterface.IStatBag Implements MTMSInterface.IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property

    Private Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements MTMSInterface.IApplication.NotifyConnectionClose

    End Sub

    Private Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements MTMSInterface.IApplication.AddClient

    End Function

    Private Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements MTMSInterface.IApplication.NotifyConnectionOpen

    End Sub

    ''' <summary>
    ''' Runs in order: ensure ApplicationFolder exists, seed Language.xml, load messages, then
    ''' optionally install. The folder must exist before File.Copy writes into it. The method
    ''' returns True whenever it reaches the end, and exceptions are not caught here.
    ''' </summary>
    Private Function ServerStart() As Boolean Implements MTMSInterface.IApplication.ServerStart
        bApplicationRunning = True
        If Not Directory.Exists(Setting.ApplicationFolder) Then
            Directory.CreateDirectory(Setting.ApplicationFolder)
        End If
        ' Copies only when no Language.xml is present yet, so a language file already in
        ' ApplicationFolder is kept across restarts.
        If Not File.Exists(Setting.ApplicationFolder & "Language.xml") Then
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "13_Language.xml") Then
                File.Copy(AppDomain.CurrentDomain.BaseDirectory & "13_Language.xml", Setting.ApplicationFolder & "Language.xml")
            End If
        End If
        If File.Exists(Setting.ApplicationFolder & "Language.xml") Then
            arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
        End If
        ' A missing file and a failed or empty load both leave arrMessages Nothing, so both count
        ' as one failure.
        If arrMessages Is Nothing Then
            oStats.LoadMessagesFailed += 1
        End If

        ' Installs at start-up only when CheckInstallStatus returns False. It returns True when
        ' the installstatus setting's Value is "True" or when no such setting exists.
        If Setting.InstallOnFirstStartup Then
            If CheckInstallStatus() = False Then
                DoStartUpInstall()
            End If
        End If

        Log.Write("Start " & sLongName)
        Return True
    End Function

    Private Function ServerStop() As Boolean Implements MTMSInterface.IApplication.ServerStop
        Log.Write("Stop " & sLongName)
        Return True
    End Function

    ''' <summary>
    ''' Dispatches on the command number. 10 merges settings XML into the file, and 20002, 20003 and
    ''' 20004 run DoInstallation in modes 1, 2 and 3. Other numbers are logged and answered with
    ''' Status_UnknownCommand, and an exception is logged and answered with Status_FAILED.
    ''' </summary>
    Private Function Command(ByVal lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand) As MTMSInterface.IMTMSResponse Implements MTMSInterface.IApplication.Command
        Try
            Select Case oCommand.Command

                Case 10
                    Return Command10_HandleMessage(oCommand.Data)

                Case 20002
                    Return Command20002_StartInstallation(oCommand.Data)

                Case 20003
                    Return Command20003_DoReInstall(oCommand.Data)

                Case 20004
                    Return Command20004_DoReInstallAll(oCommand.Data)

            End Select
            Log.Write("UnknownCommand " & oCommand.Command, lConnectionID)
            Return MTMSResponse.Status_UnknownCommand
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name, lConnectionID)
        End Try
        Return MTMSResponse.Status_FAILED
    End Function

    ''' <summary>
    ''' Takes an XML string from one TLV tag of the message. When SettingsCustom.xml does not exist
    ''' yet, the received document is saved as that file unchanged. Otherwise the parsed settings
    ''' are merged into the existing file with bCheckNewRows set, so names not yet in the file are
    ''' appended as new Setting elements.
    ''' </summary>
    Private Function Command10_HandleMessage(ByVal oData As Byte()) As MTMSInterface.IMTMSResponse
        Try
            Dim arrCustomSettings As SafeCollection
            Dim bTLV_M10 As New BER_TLV()
            bTLV_M10.MessagePut(oData)
            Dim sXml As String = bTLV_M10.ReadTAG_String(GeneralConvert.Byte2Hex(148))
            Dim xmlDoc As XmlDocument
            Try
                xmlDoc = New XmlDocument()
                ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
                ' received XML.
                xmlDoc.XmlResolver = Nothing
                xmlDoc.LoadXml(sXml)
            Catch
                Log.Write("Failed to load XML")
            End Try
            ' Parses the same string separately into CustomSetting objects, which is the form
            ' WriteCustomSettings needs for merging.
            arrCustomSettings = LoadCustomSettings(sXml)
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml") = False Then
                xmlDoc.Save(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml")
                Return New MTMSResponse(MTMSStatus.Success)
            End If
            ' WholeInstallationDone is False here, so an InstallationDone element is set to
            ' "False" when any settings are merged.
            If WriteCustomSettings(FileMisc.FileRead(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml"), arrCustomSettings, False, True) Then
                Return New MTMSResponse(MTMSStatus.Success)
            Else
                Return New MTMSResponse(MTMSStatus.DatabaseError)
            End If
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return MTMSResponse.Status_FAILED
    End Function

    ''' <summary>
    ''' The optional data is the ID of the application that shows the dialogs, for example one sent
    ''' as 4 bytes. Without data, dialogs go to GUIApplicationID. Mode 1 prompts only for settings
    ''' marked AskOnInstall that are not yet Installed.
    ''' </summary>
    Private Function Command20002_StartInstallation(ByVal oData As Byte()) As MTMSInterface.IMTMSResponse
        Try
            Dim iApplication As Integer
            If oData IsNot Nothing Then
                iApplication = GeneralConvert.Bytes2Int(oData)
            Else
                iApplication = Setting.GUIApplicationID
            End If
            Dim arrCustomSettings As SafeCollection
            ' If the file is absent, arrCustomSettings stays Nothing. The For Each in
            ' DoInstallation then throws, DoInstallation catches it and returns False, and this
            ' command answers DatabaseError.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml") Then
                arrCustomSettings = LoadCustomSettings(FileMisc.FileRead("SettingsCustom.xml"))
            End If
            If DoInstallation(arrCustomSettings, 1, iApplication) Then
                Return New MTMSResponse(MTMSStatus.Success)
            Else
                Return New MTMSResponse(MTMSStatus.DatabaseError)
            End If
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return MTMSResponse.Status_FAILED
    End Function

    ''' <summary>
    ''' Same flow as Command20002_StartInstallation with mode 2, which prompts again for every
    ''' AskOnInstall setting, installed or not.
    ''' </summary>
    Private Function Command20003_DoReInstall(ByVal oData As Byte()) As MTMSInterface.IMTMSResponse
        Try
            Dim iApplication As Integer
            If oData IsNot Nothing Then
                iApplication = GeneralConvert.Bytes2Int(oData)
            Else
                iApplication = Setting.GUIApplicationID
            End If
            Dim arrCustomSettings As SafeCollection
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml") Then
                arrCustomSettings = LoadCustomSettings(FileMisc.FileRead("SettingsCustom.xml"))
            End If
            If DoInstallation(arrCustomSettings, 2, iApplication) Then
                Return New MTMSResponse(MTMSStatus.Success)
            Else
                Return New MTMSResponse(MTMSStatus.DatabaseError)
            End If
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return MTMSResponse.Status_FAILED
    End Function

    ''' <summary>
    ''' Same flow with mode 3, which goes through every setting in the file whatever its
    ''' AskOnInstall and Installed flags say.
    ''' </summary>
    Private Function Command20004_DoReInstallAll(ByVal oData As Byte()) As MTMSInterface.IMTMSResponse
        Try
            Dim iApplication As Integer
            If oData IsNot Nothing Then
                iApplication = GeneralConvert.Bytes2Int(oData)
            Else
                iApplication = Setting.GUIApplicationID
            End If
            Dim arrCustomSettings As SafeCollection
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml") Then
                arrCustomSettings = LoadCustomSettings(FileMisc.FileRead("SettingsCustom.xml"))
            End If
            If DoInstallation(arrCustomSettings, 3, iApplication) Then
                Return New MTMSResponse(MTMSStatus.Success)
            Else
                Return New MTMSResponse(MTMSStatus.DatabaseError)
            End If
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return MTMSResponse.Status_FAILED
    End Function

    ''' <summary>
    ''' The first setting whose Type is "installstatus", in any letter case, decides the result. Its
    ''' Value must be exactly "True", so "true" gives False. With no such setting the result is
    ''' True. If the file is missing, iterating Nothing throws, and the Catch returns False, which
    ''' makes ServerStart run an installation.
    ''' </summary>
    Private Function CheckInstallStatus() As Boolean
        Try
            Dim arrCustomSettings As SafeCollection
            If File.Exists("SettingsCustom.xml") Then
                arrCustomSettings = LoadCustomSettings(FileMisc.FileRead("SettingsCustom.xml"))
            End If
            For Each oSetting As CustomSetting In arrCustomSettings
                Dim sType As String
                sType = LCase(oSetting.Type)
                If sType = "installstatus" Then
                    If oSetting.Value = "True" Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
            Return True
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Maps Setting.InstallType to an install mode, and dialogs go to GUIApplicationID. The result
    ''' of DoInstallation is not passed on, so this returns True unless an exception escapes the
    ''' Select.
    ''' </summary>
    Private Function DoStartUpInstall() As Boolean
        Try
            Dim arrCustomSettings As SafeCollection
            If File.Exists("SettingsCustom.xml") Then
                arrCustomSettings = LoadCustomSettings(FileMisc.FileRead("SettingsCustom.xml"))
            End If
            Select Case Setting.InstallType
                Case &H4E22
                    DoInstallation(arrCustomSettings, 1, Setting.GUIApplicationID) '1=InstallOnly
                Case &H4E23
                    DoInstallation(arrCustomSettings, 2, Setting.GUIApplicationID) '2=ReInstall
                Case &H4E24
                    DoInstallation(arrCustomSettings, 3, Setting.GUIApplicationID) '3=ReInstallAll
                Case Else
                    Log.Write("Unknown Setting.InstallType:  " & Setting.InstallType)
            End Select
            Return True
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Goes through the settings in file order. A setting that passes the mode filter and any
    ''' dependency checks is prompted for according to its Type, and each answer is added to
    ''' ChangedSettings. Later dependent settings look only at ChangedSettings, so a setting must
    ''' come after the one it depends on in the file. If every setting completes, the file is saved
    ''' with InstallationDone set, and the process restarts through a script. A cancel without retry
    ''' saves the partial answers and returns False.
    ''' </summary>
    Private Function DoInstallation(ByVal arrCustomSettings As SafeCollection, ByVal iType As Integer, ByVal iApp As Integer) As Boolean
        Try
            Dim ChangedSettings As New SafeCollection
            Dim sInputString As String

            For Each oSetting As CustomSetting In arrCustomSettings
                ' Mode filter. For example, a setting with AskOnInstall True and Installed True is
                ' skipped in mode 1 but prompted in modes 2 and 3. The non-short-circuit And and
                ' Or are harmless here because every operand is a plain field read.
                If (iType = 1 And oSetting.AskOnInstall = True And oSetting.Installed = False) Or (iType = 2 And oSetting.AskOnInstall = True) Or (iType = 3) Then
                    Dim bCheckConnects As Boolean
                    bCheckConnects = False
                    ' bCheckConnects starts True, meaning "do not prompt", and is cleared once the
                    ' dependency is met. Every ';'-terminated piece of ConnectToValue is compared
                    ' with the Value of an earlier-answered setting named ConnectToSetting. A
                    ' piece that comes back empty or Nothing equals "" in VB, so the whole string
                    ' is compared instead, and a single value such as "A" still matches.
                    If oSetting.ConnectToSetting IsNot Nothing AndAlso oSetting.ConnectToValue IsNot Nothing Then
                        bCheckConnects = True
                        For Each oSettingX As CustomSetting In ChangedSettings
                            Dim e As Integer = 0
                            Dim sValue As String
                            While e < oSetting.ConnectToValue.Length
                                sValue = ReadToSeparator(oSetting.ConnectToValue, e, ";")
                                If sValue = "" Then
                                    sValue = oSetting.ConnectToValue
                                End If
                                If oSetting.ConnectToSetting = oSettingX.Name AndAlso sValue = oSettingX.Value Then
                                    bCheckConnects = False
                                    GoTo ConnectOk
                                End If
                            End While
                        Next
' Target for leaving both loops at once after a match.
ConnectOk:
                        If bCheckConnects = True Then
                            ' Fallback when no answer from this run matched. It looks for a
                            ' setting in the file with that name, a Value equal to the entire
                            ' ConnectToValue string and Installed set, so a dependency answered in
                            ' an earlier run also counts.
                            For Each oSettingX As CustomSetting In arrCustomSettings
                                If oSetting.ConnectToSetting = oSettingX.Name AndAlso oSetting.ConnectToValue = oSettingX.Value Then
                                    If oSettingX.Installed = True Then
                                        bCheckConnects = False
                                        GoTo ConnectOk2
                                    End If
                                End If
                            Next
                        End If
                    End If
ConnectOk2:
                    ' Sets bCheckConnects back to True, so when a setting has both ConnectToValue
                    ' and ConnectToID, only this check decides. It re-reads SettingsCustom.xml,
                    ' finds the Setting element of the earlier answer, and clears the flag when a
                    ' ConnectToID piece equals that answer's SelectedID and its Value equals one
                    ' of the element's Selection Values.
                    If oSetting.ConnectToSetting IsNot Nothing AndAlso oSetting.ConnectToID IsNot Nothing Then
                        bCheckConnects = True
                        For Each oSettingX As CustomSetting In ChangedSettings
                            Dim e As Integer = 0
                            Dim sValue As String
                            While e < oSetting.ConnectToID.Length
                                sValue = ReadToSeparator(oSetting.ConnectToID, e, ";")
                                If sValue = "" Then
                                    sValue = oSetting.ConnectToID
                                End If
                                If oSetting.ConnectToSetting = oSettingX.Name Then
                                    Dim sXML As String
                                    sXML = FileMisc.FileRead("SettingsCustom.xml")
                                    Dim xmlDoc As XmlDocument
                                    Try
                                        ' Drops any characters before the first '<' so that
                                        ' LoadXml starts at markup. The same loop is used wherever
                                        ' this file is parsed.
                                        While LCase(Left(sXML, 1)) <> "<"
                                            sXML = Right(sXML, Len(sXML) - 1)
                                        End While
                                        xmlDoc = New XmlDocument()
                                        xmlDoc.XmlResolver = Nothing
                                        xmlDoc.LoadXml(sXML)
                                    Catch
                                        Log.Write("Failed to load CustomSettings.xml file")
                                        Return False
                                    End Try
                                    Dim oNode As XmlNode
                                    oNode = xmlDoc.SelectSingleNode("SettingsCustom")
                                    If oNode Is Nothing Then
                                        Log.Write("LoadCustomSettings: SettingsCustom node not found")
                                        Return False
                                    End If
                                    For Each oChild As XmlNode In oNode.ChildNodes
                                        oNode = oChild
                                        Select Case LCase(oNode.Name)

                                            Case "#comment"

                                            Case "setting"
                                                If oNode.Attributes("Setting") IsNot Nothing Then
                                                    If oNode.Attributes("Setting").Value = oSettingX.Name Then
                                                        Dim oXMLSelection As XmlNode
                                                        ' Selections are the children of the Setting
                                                        ' element's first child node, and each Selection
                                                        ' carries Id and Value attributes.
                                                        oXMLSelection = oNode.FirstChild
                                                        For Each oXMLSUBSelection As XmlNode In oXMLSelection.ChildNodes
                                                            oXMLSelection = oXMLSUBSelection
                                                            If oXMLSelection.Attributes("Id") IsNot Nothing Then
                                                                If sValue = oSettingX.SelectedID Then
                                                                    If oSettingX.Value = oXMLSelection.Attributes("Value").Value Then
                                                                        bCheckConnects = False
                                                                        GoTo ConnectOk3
                                                                    End If
                                                                End If
                                                            End If
                                                            oXMLSelection = oXMLSelection.NextSibling
                                                        Next
                                                    End If
                                                End If

                                            Case Else
                                                Log.Write("LoadCustomSettings: Unknown node " & oNode.Name)

                                        End Select
                                    Next
                                End If
                            End While
' The label sits just before Next, so the GoTo moves on to the next changed setting instead of
' leaving the loop.
ConnectOk3:
                        Next
                    End If

                    ' Settings with ReadFromID are never prompted, because bCheckConnects stays
                    ' True. For example, if the earlier setting "Region" has SelectedID "2" and
                    ' the Selection with Id="2" carries Port="8080", the setting named Port gets
                    ' Value "8080" and is added to ChangedSettings. Without that attribute nothing
                    ' is copied.
                    If oSetting.ConnectToSetting IsNot Nothing AndAlso oSetting.ReadFromID IsNot Nothing Then
                        bCheckConnects = True
                        For Each oSettingX As CustomSetting In ChangedSettings
                            Dim e As Integer = 0
                            Dim sValue As String
                            sValue = oSetting.ReadFromID
                            If oSetting.ConnectToSetting = oSettingX.Name Then
                                Dim sXML As String
                                sXML = FileMisc.FileRead("SettingsCustom.xml")
                                Dim xmlDoc As XmlDocument
                                Try
                                    While LCase(Left(sXML, 1)) <> "<"
                                        sXML = Right(sXML, Len(sXML) - 1)
                                    End While
                                    xmlDoc = New XmlDocument()
                                    xmlDoc.XmlResolver = Nothing
                                    xmlDoc.LoadXml(sXML)
                                Catch
                                    Log.Write("Failed to load CustomSettings.xml file")
                                    Return False
                                End Try
                                Dim oNode As XmlNode
                                oNode = xmlDoc.SelectSingleNode("SettingsCustom")
                                If oNode Is Nothing Then
                                    Log.Write("LoadCustomSettings: SettingsCustom node not found")
                                    Return False
                                End If
                                For Each oChild As XmlNode In oNode.ChildNodes
                                    oNode = oChild
                                    Select Case LCase(oNode.Name)

                                        Case "#comment"

                                        Case "setting"
                                            If oNode.Attributes("Setting") IsNot Nothing Then
                                                If oNode.Attributes("Setting").Value = oSettingX.Name Then
                                                    Dim oXMLSelection As XmlNode
                                                    oXMLSelection = oNode.FirstChild
                                                    For Each oXMLSUBSelection As XmlNode In oXMLSelection.ChildNodes
                                                        oXMLSelection = oXMLSUBSelection
                                                        If oXMLSelection.Attributes("Id").Value = oSettingX.SelectedID Then
                                                            If oXMLSelection.Attributes(oSetting.Name) Is Nothing Then
                                                                Exit For
                                                            Else
                                                                oSetting.Value = oXMLSelection.Attributes(oSetting.Name).Value
                                                                ChangedSettings.Add(oSetting)
                                                            End If
                                                            Exit For
                                                        End If
                                                        oXMLSelection = oXMLSelection.NextSibling
                                                    Next

                                                End If
                                            End If

                                        Case Else
                                            Log.Write("LoadCustomSettings: Unknown node " & oNode.Name)

                                    End Select
                                Next
                                ' Only the first changed setting with the connected name is used.
                                GoTo ConnectOk4
                            End If
                        Next
                    End If
ConnectOk4:

                    ' Reached with False only when the setting has no dependency fields, or when
                    ' its ConnectToValue or ConnectToID dependency was met.
                    If bCheckConnects = False Then
                        Select Case LCase(oSetting.Type)

                            ' Free-text input. MaxInputLen defaults to 99 characters when absent.
                            ' Any failed check jumps back to WholeInput and asks again: input too
                            ' short, too long, not numeric for "number", or IP2Long of 0 or less
                            ' for "ip". For example, MinInputLen "3" and input "ab" gives 2 < 3,
                            ' so the dialog repeats.
                            Case "text", "number", "ip"
WholeInput:
                                Dim iInputLen As Integer = 99
                                If oSetting.MaxInputLen IsNot Nothing Then
                                    ' The string attribute is converted to Integer implicitly. A
                                    ' non-numeric MaxInputLen throws, and DoInstallation then
                                    ' returns False from its Catch.
                                    iInputLen = oSetting.MaxInputLen
                                End If
                                If GetInputString("msgid:" & oSetting.MsgID & " name:" & oSetting.Name, sInputString, iApp, iInputLen) Then
                                    If oSetting.MinInputLen IsNot Nothing Then
                                        If Len(sInputString) < oSetting.MinInputLen Then
                                            GoTo WholeInput
                                        End If
                                    End If
                                    If oSetting.MaxInputLen IsNot Nothing Then
                                        If Len(sInputString) > oSetting.MaxInputLen Then
                                            GoTo WholeInput
                                        End If
                                    End If
                                    Select Case LCase(oSetting.Type)
                                        Case "number"
                                            If IsNumeric(sInputString) = False Then
                                                GoTo WholeInput
                                            End If

                                        Case "ip"
                                            If GeneralConvert.IP2Long(sInputString) <= 0 Then
                                                Log.Write("Not a valid IP address: " & sInputString)
                                                GoTo WholeInput
                                            End If

                                    End Select
                                    ' Only a value that passed every check is stored and queued
                                    ' for writing.
                                    oSetting.Value = sInputString
                                    ChangedSettings.Add(oSetting)
                                    sInputString = ""
                                    ' Skips the remaining blocks and continues with the next
                                    ' setting.
                                    GoTo WholeLoopExit
                                Else
                                    ' Reached when the input dialog failed or was cancelled. The
                                    ' operator can retry. Otherwise the answers collected so far
                                    ' are saved, InstallationDone is written as False, and the
                                    ' method returns False whatever the write result, so no
                                    ' restart happens.
                                    If oSetting.RetryMsgId IsNot Nothing Then
                                        If GetConfirm("msgid:" & oSetting.RetryMsgId, iApp) Then
                                            GoTo WholeInput
                                        End If
                                    Else
                                        Log.Write(oSetting.Name & " : RetryMsgId missing")
                                        If GetConfirm("RetryMsgId missing! Retry parameter?", iApp) Then
                                            GoTo WholeInput
                                        End If
                                    End If
                                    If WriteCustomSettings(FileMisc.FileRead(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml"), ChangedSettings, False) Then
                                        Return False
                                    Else
                                        Return False
                                    End If
                                End If

                            ' Multiple choice. The dialog size depends on which choices exist,
                            ' tested in order. With four choices there are four buttons and no
                            ' Cancel. With three, two or one, Cancel takes the next slot. For
                            ' example, Choice1 and Choice2 give buttons s1, s2 and Cancel, and
                            ' pressing 3 means cancel. If Choice1 is absent, no dialog is shown
                            ' and iPressed stays 0.
                            Case "list"
                                Dim iPressed As Integer
MultipleChoise:
                                Dim s1 As String
                                Dim s2 As String
                                Dim s3 As String
                                Dim s4 As String

                                ' Each button shows ChoiceNText when present and ChoiceN
                                ' otherwise. The stored value is always ChoiceN.
                                If oSetting.Choice1 IsNot Nothing AndAlso oSetting.Choice1Text IsNot Nothing Then
                                    s1 = oSetting.Choice1Text
                                ElseIf oSetting.Choice1 IsNot Nothing Then
                                    s1 = oSetting.Choice1
                                End If

                                If oSetting.Choice2 IsNot Nothing AndAlso oSetting.Choice2Text IsNot Nothing Then
                                    s2 = oSetting.Choice2Text
                                ElseIf oSetting.Choice2 IsNot Nothing Then
                                    s2 = oSetting.Choice2
                                End If

                                If oSetting.Choice3 IsNot Nothing AndAlso oSetting.Choice3Text IsNot Nothing Then
                                    s3 = oSetting.Choice3Text
                                ElseIf oSetting.Choice3 IsNot Nothing Then
                                    s3 = oSetting.Choice3
                                End If

                                If oSetting.Choice4 IsNot Nothing AndAlso oSetting.Choice4Text IsNot Nothing Then
                                    s4 = oSetting.Choice4Text
                                ElseIf oSetting.Choice4 IsNot Nothing Then
                                    s4 = oSetting.Choice4
                                End If
                                ' Set only when the pressed button is the added Cancel slot.
                                Dim bGoTo As Boolean = False
                                If oSetting.Choice1 IsNot Nothing And oSetting.Choice2 IsNot Nothing And oSetting.Choice3 IsNot Nothing And oSetting.Choice4 IsNot Nothing Then
                                    iPressed = GetConfirmMultiple(iApp, "msgid:" & oSetting.MsgID & " name:" & oSetting.Name, 4, s1, s2, s3, s4)
                                ElseIf oSetting.Choice1 IsNot Nothing And oSetting.Choice2 IsNot Nothing And oSetting.Choice3 IsNot Nothing Then
                                    iPressed = GetConfirmMultiple(iApp, "msgid:" & oSetting.MsgID & " name:" & oSetting.Name, 4, s1, s2, s3, GetTextByEnum(eMessages.Cancel))
                                    If iPressed = 4 Then
                                        bGoTo = True
                                    End If
                                ElseIf oSetting.Choice1 IsNot Nothing And oSetting.Choice2 IsNot Nothing Then
                                    iPressed = GetConfirmMultiple(iApp, "msgid:" & oSetting.MsgID & " name:" & oSetting.Name, 3, s1, s2, GetTextByEnum(eMessages.Cancel), "")
                                    If iPressed = 3 Then
                                        bGoTo = True
                                    End If
                                ElseIf oSetting.Choice1 IsNot Nothing Then
                                    iPressed = GetConfirmMultiple(iApp, "msgid:" & oSetting.MsgID & " name:" & oSetting.Name, 2, s1, GetTextByEnum(eMessages.Cancel), "", "")
                                    If iPressed = 2 Then
                                        bGoTo = True
                                    End If
                                End If
                                If bGoTo = True Then
                                    If oSetting.RetryMsgId IsNot Nothing Then
                                        If GetConfirm("msgid:" & oSetting.RetryMsgId, iApp) Then
                                            GoTo MultipleChoise
                                        End If
                                    Else
                                        Log.Write(oSetting.Name & " : RetryMsgId missing")
                                        If GetConfirm("RetryMsgId missing! Retry parameter?", iApp) Then
                                            GoTo MultipleChoise
                                        End If
                                    End If
                                    If WriteCustomSettings(FileMisc.FileRead(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml"), ChangedSettings, False) Then
                                        Return False
                                    Else
                                        Return False
                                    End If
                                End If
                                ' Maps the button to its ChoiceN value. -1 (request failed), 0 (no
                                ' valid selection) or any other number returns False at once
                                ' without saving anything.
                                Select Case iPressed

                                    Case 1
                                        oSetting.Value = oSetting.Choice1

                                    Case 2
                                        oSetting.Value = oSetting.Choice2

                                    Case 3
                                        oSetting.Value = oSetting.Choice3

                                    Case 4
                                        oSetting.Value = oSetting.Choice4

                                    Case Else
                                        Return False

                                End Select
                                ChangedSettings.Add(oSetting)

                            ' Type must be spelled "extentedlist" in the file, in any letter case.
                            ' The Selections of this setting's element are read and turned into a
                            ' DialogRq XML dialog. The answer's Id picks the Choice whose Value
                            ' and Id are stored, and the setting is queued even when no selection
                            ' came back, keeping its old Value.
                            Case "extentedlist"
                                Dim sXML As String
                                sXML = FileMisc.FileRead("SettingsCustom.xml")
                                Dim xmlDoc As XmlDocument
                                Try
                                    While LCase(Left(sXML, 1)) <> "<"
                                        sXML = Right(sXML, Len(sXML) - 1)
                                    End While
                                    xmlDoc = New XmlDocument()
                                    xmlDoc.XmlResolver = Nothing
                                    xmlDoc.LoadXml(sXML)
                                Catch
                                    Log.Write("Failed to load CustomSettings.xml file")
                                    Return False
                                End Try
                                Dim oNode As XmlNode
                                oNode = xmlDoc.SelectSingleNode("SettingsCustom")
                                If oNode Is Nothing Then
                                    Log.Write("LoadCustomSettings: SettingsCustom node not found")
                                    Return False
                                End If
                                For Each oChild As XmlNode In oNode.ChildNodes
                                    oNode = oChild
                                    Select Case LCase(oNode.Name)

                                        Case "#comment"

                                        Case "setting"
                                            If oNode.Attributes("Setting") IsNot Nothing Then
                                                If oNode.Attributes("Setting").Value = oSetting.Name Then
                                                    Dim oXMLSelection As XmlNode
                                                    Dim sSelections As String
                                                    Dim sDisplayText As String
                                                    sSelections = ""
                                                    Dim arrSelectedId As New SafeCollection
                                                    oXMLSelection = oNode.FirstChild

                                                    For Each oXMLSUBSelection As XmlNode In oXMLSelection.ChildNodes
                                                        oXMLSelection = oXMLSUBSelection
                                                        If oXMLSelection.Attributes("Id") IsNot Nothing Then
                                                            ' Id and Text are escaped with
                                                            ' SecurityElement.Escape, so quotes, ampersands and
                                                            ' angle brackets in the file cannot break the
                                                            ' attribute markup of the dialog XML.
                                                            sSelections = sSelections & vbCrLf & "<Selection Id=""" & System.Security.SecurityElement.Escape(oXMLSelection.Attributes("Id").Value)
                                                            Dim o As New Choice
                                                            o.ID = oXMLSelection.Attributes("Id").Value
                                                            ' Every Selection with an Id must also carry a Value
                                                            ' attribute, or this line throws and DoInstallation
                                                            ' returns False.
                                                            o.Value = oXMLSelection.Attributes("Value").Value
                                                            arrSelectedId.Add(o)
                                                        End If
                                                        If oXMLSelection.Attributes("Text") IsNot Nothing Then
                                                            sSelections = sSelections & """ Text=""" & (System.Security.SecurityElement.Escape(oXMLSelection.Attributes("Text").Value) & """ />")
                                                        End If
                                                        oXMLSelection = oXMLSelection.NextSibling
                                                    Next
                                                    sDisplayText = ""
                                                    ' TerminalId comes from Setting.MTMSID and Timeout
                                                    ' from Setting.DialogTimeout. The selections string
                                                    ' already starts with a line break, because each
                                                    ' Selection is prefixed with vbCrLf.
                                                    sDisplayText = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<DialogRq>" & vbCrLf & vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & Setting.MTMSID & """ DisplayText=""msgid:" & System.Security.SecurityElement.Escape(oSetting.MsgID) & """ Timeout=""" & Setting.DialogTimeout & """>" & vbCrLf & vbTab & vbTab & sSelections & vbCrLf & vbTab & "</Data>" & vbCrLf & "</DialogRq>"
                                                    Dim iPressed As String
                                                    ' Sent to GUIApplicationID rather than iApp. An
                                                    ' empty string means the request failed or no
                                                    ' selection Id came back.
                                                    iPressed = GetConfirmList(sDisplayText)
                                                    If iPressed <> "" Then
                                                        For Each oChoise As Choice In arrSelectedId
                                                            ' The answer is expected as an Id followed by a tab.
                                                            ' For example, "2" + vbTab + "Second" yields "2",
                                                            ' which is matched against the Choice Ids.
                                                            If Left(iPressed, InStr(iPressed, vbTab) - 1) = oChoise.ID Then
                                                                oSetting.Value = oChoise.Value
                                                                oSetting.SelectedID = oChoise.ID
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If

                                        Case Else
                                            Log.Write("LoadCustomSettings: Unknown node " & oNode.Name)

                                    End Select
                                Next
                                ChangedSettings.Add(oSetting)

                            ' The Value is stored as the strings "True" and "False", which is the
                            ' form CheckInstallStatus and LoadCustomSettings' Boolean conversion
                            ' expect. Any other result, including Cancel (3), -1 and 0, goes to
                            ' the retry question.
                            Case "boolean"
[Boolean]:
                                Dim iPressed As Integer
                                iPressed = GetConfirmMultiple(iApp, "msgid:" & oSetting.MsgID & " name:" & oSetting.Name, 3, GetTextByEnum(eMessages.TrueMsg), GetTextByEnum(eMessages.FalseMsg), GetTextByEnum(eMessages.Cancel))
                                Select Case iPressed

                                    Case 1
                                        oSetting.Value = "True"

                                    Case 2
                                        oSetting.Value = "False"

                                    Case Else
                                        If oSetting.RetryMsgId IsNot Nothing Then
                                            If GetConfirm("msgid:" & oSetting.RetryMsgId, iApp) Then
                                                GoTo [Boolean]
                                            End If
                                        Else
                                            Log.Write(oSetting.Name & " : RetryMsgId missing")
                                            ' Unlike the text and list branches, the fallback
                                            ' retry question here comes from the language file
                                            ' (RetryMsgIDMissing), or is the enum name when there
                                            ' is none.
                                            If GetConfirm(GetTextByEnum(eMessages.RetryMsgIDMissing), iApp) Then
                                                GoTo [Boolean]
                                            End If
                                        End If
                                        If WriteCustomSettings(FileMisc.FileRead(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml"), ChangedSettings, False) Then
                                            Return False
                                        Else
                                            Return False
                                        End If

                                End Select
                                ChangedSettings.Add(oSetting)

                            ' Not prompted. It is queued with its current Value so that
                            ' WriteCustomSettings marks its element Installed where that attribute
                            ' exists.
                            Case "installstatus"
                                ChangedSettings.Add(oSetting)

                            Case Else
                                Log.Write("DoInstallation Unknown Custom_Setting_Type: " & oSetting.Type)

                        End Select
                    End If
                End If

' Label just before Next, used to finish the current setting and go on to the next one.
WholeLoopExit:

            Next

            ' Final save with WholeInstallationDone True. The script is two lines joined by CRLF:
            ' SleepCommand, then StartMTMSCommand. If the file or the script cannot be written,
            ' the method returns False and no restart happens.
            If WriteCustomSettings(FileMisc.FileRead(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml"), ChangedSettings, True) Then
                Dim sFile As String
                sFile = Setting.SleepCommand & vbCrLf & Setting.StartMTMSCommand
                If FileMisc.FileWrite(AppDomain.CurrentDomain.BaseDirectory & "Start_MTMSServerAfterDelay.cmd", GeneralConvert.String2Bytes(sFile)) = False Then
                    Log.Write("Unable to Write File:" & AppDomain.CurrentDomain.BaseDirectory & "Start_MTMSServerAfterDelay.cmd")
                    Return False
                End If
                ' The restart message is shown and held for RestartMsgWaitTime milliseconds before
                ' the kill countdown starts.
                If Setting.ShowRestartMsg Then
                    ShowGuiWindow(iApp)
                    SetDisplayTextAndWait(GetTextByEnum(eMessages.RestartMTMSServer), iApp)
                    Threading.Thread.Sleep(Setting.RestartMsgWaitTime)
                End If
                ' The killer is started before the script so that its KillProcessWaitTime
                ' countdown overlaps the script's own delay. The script runs in a hidden window as
                ' a separate process, so it keeps running after this process is killed.
                oKiller.Start()
                Shell(AppDomain.CurrentDomain.BaseDirectory & "Start_MTMSServerAfterDelay.cmd", AppWinStyle.Hide)
                Log.Write("Start_MTMSServerAfterDelay.cmd started")
                Return True
            Else
                Return False
            End If
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Scans from iPos for the separator byte and returns the bytes between the start position and
    ''' the separator, leaving iPos just past it. For example, "AB;C" from 0 returns "AB" with iPos
    ''' 3. With no separator it returns Nothing and iPos ends at the data length, which ends the
    ''' caller's While loop. A separator at iPos gives an empty array.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As Byte(), ByRef iPos As Integer, ByVal iSeparator As Integer) As Byte()
        Try
            Dim iStartPos As Integer = iPos
            Dim bChar As Byte
            For i As Integer = iPos To UBound(sData)
                bChar = sData(iPos)
                If bChar = CByte(iSeparator) Then
                    Dim bytesOUT(iPos - iStartPos - 1) As Byte
                    Array.Copy(sData, iStartPos, bytesOUT, 0, iPos - iStartPos)
                    iPos = iPos + 1
                    Return bytesOUT
                End If
                iPos = iPos + 1
            Next
            Return Nothing
        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Byte-converting wrapper. Any exception is logged and gives Nothing, which callers compare as
    ''' "".
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As String, ByRef iPos As Integer, ByVal iSeparator As Integer) As String
        Try
            Return GeneralConvert.Bytes2String(ReadToSeparator(GeneralConvert.String2Bytes(sData), iPos, iSeparator))
        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only the first character of sSeparator is used, taken as its character code through Asc.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As Byte(), ByRef iPos As Integer, ByVal sSeparator As String) As String
        Try
            Return GeneralConvert.Bytes2String(ReadToSeparator(sData, iPos, Asc(sSeparator)))
        Catch
            Log.AppError("ReadToSeparator")
        End Try
    End Function

    ''' <summary>
    ''' The overload DoInstallation uses: string data, string separator. Any exception is logged and
    ''' returns Nothing.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As String, ByRef iPos As Integer, ByVal sSeparator As String) As String
        Try
            Return GeneralConvert.Bytes2String(ReadToSeparator(GeneralConvert.String2Bytes(sData), iPos, Asc(sSeparator)))
        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the target application to show its window before the restart message. The response is
    ''' not checked.
    ''' </summary>
    Private Sub ShowGuiWindow(ByVal iApp As Integer)
        Try
            Dim oCommand As New MTMSCommand(eMTMSCommand.M6_GUIShow)
            Dim oResponse As MTMSInterface.IMTMSResponse
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oCommand, oResponse)
        Catch
            Log.AppError("ShowGuiWindow")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the selection Id string from the dialog response, or "" on a failed request, an
    ''' empty selection or an exception. DoInstallation treats "" as "nothing chosen".
    ''' </summary>
    Private Function GetConfirmList(ByVal sXml As String) As String
        Try
            Dim oCommand As New MTMSCommand(eMTMSCommand.M7_DialogSelectMultiple)
            oCommand.Data = GeneralConvert.String2Bytes(sXml)
            Dim oResponse As MTMSInterface.IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GUIApplicationID, Setting.ApplicationID, 0, oCommand, oResponse)
            If oResponse.Status <> MTMSInterface.MTMSStatus.Success Then
                Log.Write("GetConfirmList: User request failed")
                Return ""
            End If
            Dim iSelection As String
            iSelection = DialogMessage.ReadSelectionIdString(oResponse.Data)
            If iSelection = "" Then
                Log.Write("GetConfirm: Not valid selection id")
                Return ""
            End If
            Return iSelection
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Shows a text with no timeout. A failed status is only logged, and the caller carries on
    ''' either way.
    ''' </summary>
    Private Sub SetDisplayTextAndWait(ByVal sDisplayText As String, ByVal iApp As Integer)
        Try
            Dim s As String = DialogMessage.DialogTextAndNoTimeout(sDisplayText, Setting.MTMSID)
            Dim oCommand As New MTMSCommand(eMTMSCommand.M4_DialogText)
            oCommand.Data = GeneralConvert.String2Bytes(s)
            Dim oResponse As MTMSInterface.IMTMSResponse
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oCommand, oResponse)
            If oResponse.Status <> MTMSInterface.MTMSStatus.Success Then
                Log.Write("SetDisplayTextAndWait: User request failed")
            End If
        Catch
            Log.AppError("SetDisplayTextAndWait")
        End Try
    End Sub

    ''' <summary>
    ''' Builds an input dialog with Continue as selection 1 and Cancel as 2, limited to inputLen
    ''' characters. ReadInput fills sInput through the ByRef parameter. The result is True only when
    ''' ReadInput reports ConfirmEnum.Yes, and every other outcome gives False, which DoInstallation
    ''' treats as a cancel.
    ''' </summary>
    Private Function GetInputString(ByVal sDisplayText As String, ByRef sInput As String, ByVal iApp As Integer, inputLen As Integer) As Boolean
        Try
            Dim s As String = DialogMessage.DialogInput_YesNo(sDisplayText, inputLen, Setting.MTMSID, 1, GetTextByEnum(eMessages.Continue), 2, GetTextByEnum(eMessages.Cancel))
            Dim oCommand As New MTMSCommand(eMTMSCommand.M1_DialogInput)
            oCommand.Data = GeneralConvert.String2Bytes(s)
            Dim oResponse As MTMSInterface.IMTMSResponse
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oCommand, oResponse)
            If oResponse.Status <> MTMSInterface.MTMSStatus.Success Then
                Log.Write("GetInputString: User request failed")
                Return False
            End If
            Dim iConfirm As Integer
            iConfirm = DialogMessage.ReadInput(oResponse.Data, sInput)
            If iConfirm = ConfirmEnum.SelectionFailed Then
                Log.Write("GetInputString: Not valid selection id")
                Return False
            End If
            If iConfirm <> ConfirmEnum.Yes Then
                Log.Write("GetInputString: User cancelled")
                Return False
            End If
            Return True
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Yes/No question with Yes as selection 1 and No as 2. The result is True only for
    ''' ConfirmEnum.Yes, so a failed request, an invalid answer or an exception all count as "no".
    ''' </summary>
    Private Function GetConfirm(ByVal sDisplayText As String, ByVal iApp As Integer) As Boolean
        Try
            Dim s As String = DialogMessage.DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), 2, GetTextByEnum(eMessages.No))
            Dim oCommand As New MTMSCommand(eMTMSCommand.M2_DialogSelect)
            oCommand.Data = GeneralConvert.String2Bytes(s)
            Dim oResponse As MTMSInterface.IMTMSResponse
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oCommand, oResponse)
            If oResponse.Status <> MTMSInterface.MTMSStatus.Success Then
                Log.Write("GetConfirm: User request failed")
                Return False
            End If
            Dim iConfirm As Integer
            iConfirm = DialogMessage.ReadSelectionId(oResponse.Data)
            If iConfirm = ConfirmEnum.SelectionFailed Then
                Log.Write("GetConfirm: Not valid selection id")
                Return False
            End If
            If iConfirm <> ConfirmEnum.Yes Then
                Log.Write("GetConfirm: User declined")
                Return False
            End If
            Return True
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the selected slot number (1–4 as labelled), -1 when the request failed, and 0 for an
    ''' invalid selection or an exception. iChoices tells the dialog how many slots to use, and
    ''' unused labels default to "".
    ''' </summary>
    Private Function GetConfirmMultiple(ByVal iApp As Integer, ByVal sDisplayText As String, ByVal iChoices As Integer, Optional ByVal s1 As String = "", Optional ByVal s2 As String = "", Optional ByVal s3 As String = "", Optional ByVal s4 As String = "") As Integer
        Try
            Dim s As String = DialogMessage.DialogSelectList_MultipleChoises(sDisplayText, Setting.MTMSID, 1, s1, 2, s2, 3, s3, 4, s4, iChoices)
            Dim oCommand As New MTMSCommand(eMTMSCommand.M2_DialogSelect)
            oCommand.Data = GeneralConvert.String2Bytes(s)
            Dim oResponse As MTMSInterface.IMTMSResponse
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oCommand, oResponse)
            If oResponse.Status <> MTMSInterface.MTMSStatus.Success Then
                Log.Write("GetConfirmMultiple: User request failed")
                Return -1
            End If
            Dim iConfirm As Integer
            iConfirm = DialogMessage.ReadSelectionId(oResponse.Data)
            If iConfirm = ConfirmEnum.SelectionFailed Then
                Log.Write("GetConfirm: Not valid selection id")
                Return 0
            End If
            Return iConfirm
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns one CustomSetting per Setting element under the SettingsCustom root, in document
    ''' order. It returns Nothing when the text does not parse, the root is missing or an exception
    ''' occurs. Comments are skipped and other elements are logged and skipped. Attribute names are
    ''' case-sensitive, so the file must say "RetryMsgID" exactly.
    ''' </summary>
    Private Function LoadCustomSettings(ByVal sXML As String) As SafeCollection
        Try
            Dim xmlDoc As XmlDocument
            Try
                ' If the text contains no '<', the string shrinks to empty and Right is then
                ' called with a negative length. That throws, and the Catch below returns Nothing.
                While LCase(Left(sXML, 1)) <> "<"
                    sXML = Right(sXML, Len(sXML) - 1)
                End While
                xmlDoc = New XmlDocument()
                xmlDoc.XmlResolver = Nothing
                xmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load CustomSettings.xml file")
                Return Nothing
            End Try
            Dim oRet As New SafeCollection
            Dim oNode As XmlNode
            oNode = xmlDoc.SelectSingleNode("SettingsCustom")
            If oNode Is Nothing Then
                Log.Write("LoadCustomSettings: SettingsCustom node not found")
                Return Nothing
            End If
            For Each oChild As XmlNode In oNode.ChildNodes
                oNode = oChild
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "setting"
                        Dim oSetting As New CustomSetting
                        If oNode.Attributes("Setting") IsNot Nothing Then
                            oSetting.Name = oNode.Attributes("Setting").Value
                        End If
                        If oNode.Attributes("Value") IsNot Nothing Then
                            oSetting.Value = oNode.Attributes("Value").Value
                        End If
                        If oNode.Attributes("Type") IsNot Nothing Then
                            oSetting.Type = oNode.Attributes("Type").Value
                        End If
                        If oNode.Attributes("AskOnInstall") IsNot Nothing Then
                            ' AskOnInstall and Installed are converted from text implicitly, so
                            ' "True" or "False" work. Other text throws, and the outer Catch
                            ' returns Nothing for the whole file.
                            oSetting.AskOnInstall = oNode.Attributes("AskOnInstall").Value
                        End If
                        If oNode.Attributes("Installed") IsNot Nothing Then
                            oSetting.Installed = oNode.Attributes("Installed").Value
                        End If
                        If oNode.Attributes("MsgID") IsNot Nothing Then
                            oSetting.MsgID = oNode.Attributes("MsgID").Value
                        End If
                        If oNode.Attributes("MaxInputLen") IsNot Nothing Then
                            oSetting.MaxInputLen = oNode.Attributes("MaxInputLen").Value
                        End If
                        If oNode.Attributes("MinInputLen") IsNot Nothing Then
                            oSetting.MinInputLen = oNode.Attributes("MinInputLen").Value
                        End If
                        If oNode.Attributes("Choice1") IsNot Nothing Then
                            oSetting.Choice1 = oNode.Attributes("Choice1").Value
                        End If
                        If oNode.Attributes("Choice2") IsNot Nothing Then
                            oSetting.Choice2 = oNode.Attributes("Choice2").Value
                        End If
                        If oNode.Attributes("Choice3") IsNot Nothing Then
                            oSetting.Choice3 = oNode.Attributes("Choice3").Value
                        End If
                        If oNode.Attributes("Choice4") IsNot Nothing Then
                            oSetting.Choice4 = oNode.Attributes("Choice4").Value
                        End If
                        If oNode.Attributes("Choice1Text") IsNot Nothing Then
                            oSetting.Choice1Text = oNode.Attributes("Choice1Text").Value
                        End If
                        If oNode.Attributes("Choice2Text") IsNot Nothing Then
                            oSetting.Choice2Text = oNode.Attributes("Choice2Text").Value
                        End If
                        If oNode.Attributes("Choice3Text") IsNot Nothing Then
                            oSetting.Choice3Text = oNode.Attributes("Choice3Text").Value
                        End If
                        If oNode.Attributes("Choice4Text") IsNot Nothing Then
                            oSetting.Choice4Text = oNode.Attributes("Choice4Text").Value
                        End If
                        If oNode.Attributes("RetryMsgID") IsNot Nothing Then
                            oSetting.RetryMsgId = oNode.Attributes("RetryMsgID").Value
                        End If

                        If oNode.Attributes("ConnectToSetting") IsNot Nothing Then
                            oSetting.ConnectToSetting = oNode.Attributes("ConnectToSetting").Value
                        End If
                        If oNode.Attributes("ConnectToValue") IsNot Nothing Then
                            oSetting.ConnectToValue = oNode.Attributes("ConnectToValue").Value
                        End If
                        If oNode.Attributes("ConnectToID") IsNot Nothing Then
                            oSetting.ConnectToID = oNode.Attributes("ConnectToID").Value
                        End If
                        If oNode.Attributes("SelectedID") IsNot Nothing Then
                            oSetting.SelectedID = oNode.Attributes("SelectedID").Value
                        End If

                        If oNode.Attributes("ReadFromID") IsNot Nothing Then
                            oSetting.ReadFromID = oNode.Attributes("ReadFromID").Value
                        End If

                        ' Added even when the Setting attribute is missing. Such an entry has a
                        ' Nothing Name and matches no connected setting.
                        oRet.Add(oSetting)

                    Case Else
                        Log.Write("LoadCustomSettings: Unknown node " & oNode.Name)

                End Select
            Next
            Log.Write("CustomSettings.xml file loaded OK")
            Return oRet
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the given XML, updates each Setting element whose name matches a changed setting, and
    ''' saves the result to SettingsCustom.xml in the base directory. SelectedID and Installed are
    ''' only updated where those attributes already exist. They are never added here. Every Setting
    ''' element must carry Setting and Value attributes, or an exception makes the result False.
    ''' </summary>
    Private Function WriteCustomSettings(ByVal sXML As String, ByVal Changed As SafeCollection, ByVal WholeInstallationDone As Boolean, Optional ByVal bCheckNewRows As Boolean = False) As Boolean
        Try
            Dim xmlDoc As XmlDocument
            Try
                While LCase(Left(sXML, 1)) <> "<"
                    sXML = Right(sXML, Len(sXML) - 1)
                End While
                xmlDoc = New XmlDocument()
                xmlDoc.XmlResolver = Nothing
                xmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load CustomSettings.xml file")
                Return False
            End Try
            Try
                xmlDoc = New XmlDocument()
                xmlDoc.XmlResolver = Nothing
                xmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load CustomSettings.xml file")
                Return False
            End Try
            Dim oNode As XmlNode
            oNode = xmlDoc.SelectSingleNode("SettingsCustom")
            If oNode Is Nothing Then
                Log.Write("WriteCustomSettings: SettingsCustom node not found")
                Return False
            End If
            If WholeInstallationDone = True Then
                For Each oChild As XmlNode In oNode.ChildNodes
                    oNode = oChild
                    Select Case LCase(oNode.Name)
                        Case "#comment"
                        Case "setting"
                            If oNode.Attributes("Setting").Value = "InstallationDone" Then
                                oNode.Attributes("Value").Value = "True"
                            End If
                            Exit For

                        Case Else
                            Log.Write("WriteCustomSettings: Unknown node " & oNode.Name)
                    End Select
                Next
            End If
            ' The root is selected again because oNode was reassigned to a child in the loop
            ' above.
            oNode = xmlDoc.SelectSingleNode("SettingsCustom")
            For Each oChild As XmlNode In oNode.ChildNodes
                oNode = oChild
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "setting"
                        ' The InstallationDone element is set inside the loop over Changed. With
                        ' an empty Changed collection it keeps its previous Value, and otherwise
                        ' it becomes "True" or "False" according to WholeInstallationDone.
                        For Each oSetting As CustomSetting In Changed
                            If oNode.Attributes("Setting").Value = "InstallationDone" And WholeInstallationDone = False Then
                                oNode.Attributes("Value").Value = "False"
                            Else
                                If oNode.Attributes("Setting").Value = "InstallationDone" And WholeInstallationDone = True Then
                                    oNode.Attributes("Value").Value = "True"
                                Else
                                    If oNode.Attributes("Setting").Value = oSetting.Name Then
                                        oNode.Attributes("Value").Value = oSetting.Value
                                        If oNode.Attributes("SelectedID") IsNot Nothing Then
                                            oNode.Attributes("SelectedID").Value = oSetting.SelectedID
                                        End If
                                        If oNode.Attributes("Installed") IsNot Nothing Then
                                            oNode.Attributes("Installed").Value = "True"
                                        End If
                                    End If
                                End If

                            End If
                        Next

                    Case Else
                        Log.Write("WriteCustomSettings: Unknown node " & oNode.Name)

                End Select
            Next
            ' Only Command10_HandleMessage passes True. Changed settings whose name is not in the
            ' file get a new Setting element.
            If bCheckNewRows Then
                For Each oSetting As CustomSetting In Changed
                    Dim bFoundRow As Boolean

                    ' Selected again on every pass, because the inner loop leaves oNode pointing
                    ' at a child.
                    oNode = xmlDoc.SelectSingleNode("SettingsCustom")
                    bFoundRow = False
                    For Each oChild As XmlNode In oNode.ChildNodes
                        oNode = oChild
                        Select Case LCase(oNode.Name)
                            Case "#comment"
                            Case "setting"
                                If oNode.Attributes("Setting").Value = oSetting.Name Then
                                    bFoundRow = True
                                    Exit For
                                End If

                            Case Else
                                Log.Write("WriteCustomSettings: Unknown node " & oNode.Name)

                        End Select
                    Next
                    If bFoundRow = False Then
                        Dim elemNew As XmlElement = xmlDoc.CreateElement("Setting")
                        ' In VB a Nothing string equals "", so a missing name or value simply
                        ' leaves that attribute off the new element.
                        If oSetting.Name <> "" Then elemNew.SetAttribute("Setting", oSetting.Name)
                        If oSetting.Value <> "" Then elemNew.SetAttribute("Value", oSetting.Value)

                        Dim root As XmlElement = xmlDoc.DocumentElement
                        root.AppendChild(elemNew)
                    End If
                Next

            End If

            ' Always writes to the base directory, whatever file the XML text came from.
            xmlDoc.Save(AppDomain.CurrentDomain.BaseDirectory & "SettingsCustom.xml")
            Log.Write("CustomSettings.xml file updated OK")
            Return True
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs on oKiller after DoInstallation has launched the restart script. Kill ends the whole
    ''' process, so the final log line is reached only when the Try block does not end the process.
    ''' </summary>
    Private Sub ThreadKiller()
        Log.Write("Thread Killer started")
        Try
            Threading.Thread.Sleep(Setting.KillProcessWaitTime)
            Log.Write("killing current process")
            Process.GetCurrentProcess().Kill()
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Log.Write("Thread Killer exiting")
    End Sub

    ''' <summary>
    ''' Keeps only message elements whose Language attribute equals Setting.Language exactly
    ''' (default "en"). The root must be named Messages. A message element without Language, Id or
    ''' Value throws, and the whole load returns Nothing. Id is converted to Integer implicitly.
    ''' </summary>
    Private Function LoadMessages(ByRef sXML As String) As SafeCollection
        Try
            Dim xmlDoc As XmlDocument
            Try
                xmlDoc = New XmlDocument()
                xmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                Return Nothing
            End Try
            Dim oRet As New SafeCollection
            Dim oNode As XmlNode
            oNode = xmlDoc.Item("Messages")
            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return Nothing
            End If
            For Each oChild As XmlNode In oNode.ChildNodes
                oNode = oChild
                Select Case LCase(oNode.Name)

                    Case "#comment"

                    Case "message"
                        Dim oMessage As New Message

                        If oNode.Attributes("Language").Value = Setting.Language Then
                            oMessage.ID = oNode.Attributes("Id").Value
                            oMessage.Value = oNode.Attributes("Value").Value
                            oRet.Add(oMessage)
                        End If

                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)

                End Select
            Next
            ' An empty result is returned as Nothing, so ServerStart counts a language file with
            ' no matching entries as a failed load.
            If oRet.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return oRet
            End If
            Log.Write("No messages in language xml")
            Return Nothing
        Catch
            Log.AppError("LoadMessages")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Falls back to the enum name when there is no matching message. For example, without a
    ''' language file eMessages.Cancel shows "Cancel" and TrueMsg shows "TrueMsg".
    ''' </summary>
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        Try
            Dim oMsg As Message = GetMessageByID(eMsg)
            If oMsg Is Nothing Then
                Return eMsg.ToString
            End If
            Return oMsg.Value
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Linear search, so with duplicate Ids the first one wins. A missing Id is logged. When no
    ''' messages are loaded, it returns Nothing without logging.
    ''' </summary>
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        Try
            If arrMessages Is Nothing Then
                Return Nothing
            End If
            For Each oCommand As Message In arrMessages
                If ID = oCommand.ID Then
                    Return oCommand
                End If
            Next
            Log.Write("Message ID " & ID & " not found.")
        Catch
            Log.AppError("GetMessageByID")
        End Try
        Return Nothing
    End Function

End Class
