' Bridges payment terminals on an MTMS host to a POS system. Terminal commands arrive as BER-TLV
' data in Command and are either answered locally or turned into XML requests ("Checks", "Lock",
' "Pay", "UnLock", "Receipt", "Bonus", "ChangeAmount"). SendReceive redirects those requests to
' the application whose ID is in PosServerAppId, and the XML replies are converted back into TLV
' or binary terminal responses. Each check the POS reports is kept in arrChecks, pairing the POS's
' long ID with a short ID handed to terminals, and later commands find it again by either ID and
' carry flags between calls. Localised error texts come from a language XML held in arrMessages;
' ServerStart must run before Command accepts work, and the scheduler drives RequestJobs and
' ExecuteJob for parameter retries and idle-check cleanup.
Option Explicit On

Imports System.Diagnostics.FileVersionInfo
Imports System.Reflection.Assembly
Imports System.Text.StringBuilder
Imports System.Threading.Interlocked
Imports System.Xml

Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.ZalveRo.FastDate
Imports Velvero.ZalveRo.GeneralConvert
Imports Velvero.ZalveRo.GeneralTranslate
Imports Velvero.ZalveRo.FileMisc

#Region "PosServer"

''' <summary>
''' MTMS application PosServer
''' </summary>
''' <remarks></remarks>
Public Class PosServer

	Implements IApplication
	Implements IStatProvider
	Implements ISettingsProvider
	Implements ISettings
	Implements ISchedulerClient

#Region "Declarations"

    ''' <summary>
    ''' Default ID. The ApplicationID setter compares against it to pick the log short name. It also
    ''' names the seed file "&lt;id&gt;_Language.xml" in CheckFiles and gives the defaults for
    ''' ApplicationFolder, ApplicationID and PosServerAppId.
    ''' </summary>
    Private Const iDefaultApplicationID As Integer = 20702
    Private Const sDefaultShortName As String = "AppPosServer"

#Region "Events"

	Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection

	Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse

	''' <summary>
	''' Raised by SendReceive, RegisterMTMSUpdate and GetParamsFromTMS with target ID, sender ID, 0,
	''' the command and a ByRef response. A handler must fill the response, because every caller
	''' reads its Status right after raising the event.
	''' </summary>
	Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect

    ''' <summary>
    ''' Raised by RequestJobs to queue job 1 (parameter request) or job 2 (check cleanup). The
    ''' scheduler later hands the same job back through ExecuteJob.
    ''' </summary>
    Public Event ScheduleJob(ByRef oJob As ISchedulerJob) Implements ISchedulerClient.ScheduleJob

#End Region

	''' <summary>
	''' The ApplicationID setter changes this writer's ShortName, and SettingWrite mirrors DebugMode
	''' into it.
	''' </summary>
	Private ReadOnly Log As New LogWriter("AppPosServer.Application", sDefaultShortName)
    ''' <summary>
    ''' Every check known to this instance. GetChecks, GetChecksPed and Pay add to it; command 80,
    ''' job 2 and ServerStop remove from it. Lookups through GetCheckByShortID and GetCheckByLongID
    ''' refresh LastActivity, which job 2 uses to decide what is idle.
    ''' </summary>
    Private ReadOnly arrChecks As New SafeCollection
    Private Setting As New SettingPrivate()
    ''' <summary>
    ''' Stays Nothing until a language file loads successfully. RequestJobs treats Nothing as the
    ''' cue to queue job 1. CheckFiles and Command_WriteParameterFile replace the whole collection
    ''' rather than editing it.
    ''' </summary>
    Private arrMessages As SafeCollection
    Private ReadOnly oStats As New StatsPrivate

    ''' <summary>
    ''' Keeps RequestJobs from queuing more than one job 1 at a time. RequestJobs sets it and
    ''' ExecuteJob clears it when the job runs.
    ''' </summary>
    Private bParamsScheduled As Boolean = False
    ''' <summary>
    ''' Delay in minutes for the next job 1. It is 1 for the first request; ExecuteJob then switches
    ''' it to Setting.NoParamsRetry (15 by default).
    ''' </summary>
    Private iJobAddMinutes As Integer = 1
    ''' <summary>
    ''' Starts at construction time. RequestJobs compares the minutes elapsed since this value with
    ''' CheckCleanInterval, then moves it to the planned run time of the queued cleanup job.
    ''' </summary>
    Private oLastCheckCleanUp As DateTime = Now

	''' <summary>
	''' Computed once for the type from the file version of the executing assembly; major 3 and
	''' minor 2 give "Application PosServer v3.2". Name adds the debug marker and is used as the
	''' Sender of every XML request.
	''' </summary>
	Private Shared sLongName As String = "Application PosServer v" & GetVersionInfo(GetExecutingAssembly.Location).FileMajorPart & "." & GetVersionInfo(GetExecutingAssembly.Location).FileMinorPart
    ''' <summary>
    ''' ServerStart sets it and ServerStop clears it. While it is False, Command answers
    ''' Status_NotAvailable and RequestJobs queues nothing.
    ''' </summary>
    Private bApplicationRunning As Boolean = False

#End Region

#Region "ISettings"

	Private Function SettingList() As String() Implements ISettings.List
		Return (Setting.List)
	End Function

	''' <summary>
	''' A few keys are answered from live state instead of SettingPrivate, and the key match is
	''' case-insensitive through LCase. Any exception, including one from Setting.Read, is logged
	''' and gives Nothing.
	''' </summary>
	Private Function SettingRead(ByVal sSetting As String) As Object Implements ISettings.Read
		Try
			Select Case LCase(sSetting)
				Case "shortname" : Return (Log.ShortName)
				Case "running" : Return (bApplicationRunning)
                Case "applicationid" : Return (ApplicationID)
                Case "stats" : Return (Log.Stats.StatString("Log."))
                Case Else : Return (Setting.Read(sSetting))
			End Select
		Catch
			Log.AppError("SettingRead")
			Return (Nothing)
		End Try
	End Function

	''' <summary>
	''' Keys that need side effects are handled here; all others go to Setting.Write, whose Boolean
	''' is returned as is. A failed conversion, such as a non-numeric "applicationid" value, is
	''' caught and gives False.
	''' </summary>
	Private Function SettingWrite(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
		Try
			Select Case LCase(sSetting)
				' Debug mode is kept in two places. Setting.DebugMode drives Name and the command
				' and TLV dumps in this class, while Log.DebugMode belongs to the writer itself.
				Case "debugmode"
					Setting.DebugMode = CBool(oValue)
					Log.DebugMode = CBool(oValue)
				Case "log" : Log.TargetLog = oValue
				' Goes through the ApplicationID property rather than the field, so the log short
				' name follows the new ID.
				Case "applicationid" : ApplicationID = CInt(oValue)
                ' The value must be an IApplication, and only its ApplicationID is kept.
                ' SendReceive redirects POS requests to that ID. Any other object fails the CType,
                ' and the write returns False.
                Case "posserver" : Setting.PosServerAppId = CType(oValue, IApplication).ApplicationID
				Case Else : Return (Setting.Write(sSetting, oValue))
			End Select
			Return (True)
		Catch
			Log.AppError("SettingWrite")
			Return (False)
		End Try
	End Function

	''' <summary>
	''' Returns the instance itself, so ISettings calls from the host land in SettingList,
	''' SettingRead and SettingWrite.
	''' </summary>
	Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
		Get
			Return (Me)
		End Get
	End Property

#End Region

    Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
        Get
            Return (oStats)
        End Get
    End Property

    Private Function GetUniqueId() As Integer
        ' Take last three bytes of safe instance count
        Dim oInstance = New CountClass()
        oInstance = Nothing
        ' Creating and dropping a CountClass instance raises the shared counter atomically. The
        ' mask keeps its low 24 bits, so a count of 16777217 (&H1000001) gives short ID 1, and IDs
        ' start repeating after 16777216 checks.
        Dim iUniqueId As Integer = CountClass.SafeInstanceCount And &HFFFFFF
        Return iUniqueId
    End Function

    ''' <summary>
    ''' Buckets the round-trip time of a successful SendReceive. The tick difference divided by
    ''' TicksPerMillisecond is a Double that CInt rounds, so 999.6 ms becomes 1000 and counts as
    ''' under 3 s, as does 2400 ms. Anything from 5000 ms up counts as over 5 s.
    ''' </summary>
    Private Sub AddReceiveTime(ByVal dSent As DateTime, ByVal dReceived As Date)
        Dim iTimeInMS = CInt(((dReceived.Ticks - dSent.Ticks) / TimeSpan.TicksPerMillisecond))

        If (iTimeInMS < 1000) Then
            oStats.ReceiveResponseUnder1Sec += 1
        ElseIf (iTimeInMS < 3000) Then
            oStats.ReceiveResponseUnder3Sec += 1
        ElseIf (iTimeInMS < 5000) Then
            oStats.ReceiveResponseUnder5Sec += 1
        Else
            oStats.ReceiveResponseOver5Sec += 1
        End If
    End Sub


    ''' <summary>
    ''' Job 1 asks the TMS for parameters. It then clears bParamsScheduled whatever the outcome, so
    ''' RequestJobs may queue another job 1 if arrMessages is still Nothing, and later retries wait
    ''' NoParamsRetry minutes. Job 2 drops idle checks. Exceptions give False.
    ''' </summary>
    Public Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean Implements ISchedulerClient.ExecuteJob

        Try

            Select Case oJob.JobID

                Case 1 ' Get params

                    Dim bResponse As Boolean = GetParamsFromTMS()
                    bParamsScheduled = False
                    iJobAddMinutes = Setting.NoParamsRetry

                    Return bResponse

                Case 2 ' Check clean
                    For Each oCheck As Check In arrChecks
                        ' With the default CheckCleanInterval of 1440, a check last looked up 1440
                        ' or more minutes ago is removed and counted. Every lookup refreshes
                        ' LastActivity, so a check still in use is kept.
                        If (DateDiff(DateInterval.Minute, oCheck.LastActivity, Now) >= Setting.CheckCleanInterval) Then
                            arrChecks.Remove(oCheck)
                            oStats.CheckCleaned += 1
                        End If
                    Next

                Case Else

                    Log.Write("Unknown job ID: " & oJob.JobID)

            End Select

        Catch
            Return (False)
        End Try

    End Function

	''' <summary>
	''' Queues jobs only while the application runs. Job 1 is queued when no language messages are
	''' loaded and no job 1 is pending; it runs iJobAddMinutes from now. Job 2 is queued once
	''' CheckCleanInterval minutes have passed since oLastCheckCleanUp.
	''' </summary>
	Public Function RequestJobs(ByVal oNextRequest As DateTime) As Boolean Implements ISchedulerClient.RequestJobs

        Try

            If Not (bApplicationRunning) Then Return False

            If arrMessages Is Nothing And Not bParamsScheduled Then

                Log.Write("No valid language file - scheduling parameter request from MTMS to " & DateAndTime.Now.AddMinutes(iJobAddMinutes))
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 1, DateAndTime.Now.AddMinutes(iJobAddMinutes), Nothing))
                bParamsScheduled = True

            End If

            If DateDiff(DateInterval.Minute, oLastCheckCleanUp, Now) >= Setting.CheckCleanInterval Then
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 2, DateAndTime.Now.AddMinutes(Setting.CheckCleanTimeSpan), Nothing))
                ' With the defaults of 1440 and 15, the first cleanup is queued on a call a day
                ' after construction and runs 15 minutes later. The marker moves to that run time,
                ' so the next cleanup is queued a day after the previous one ran.
                oLastCheckCleanUp = Now.AddMinutes(Setting.CheckCleanTimeSpan)
            End If

            Return True

        Catch
            Log.AppError("RequestJobs")
        End Try

    End Function

#Region "Properties"

    ''' <summary>
    ''' The value lives in Setting and is also the sender ID in every SendReceive redirect. The
    ''' setter picks the log short name: 20702 gives "AppPosServer", and 20705 gives
    ''' "AppPosServer.20705".
    ''' </summary>
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "AppPosServer." & Setting.ApplicationID
            End If
        End Set
    End Property

    ''' <summary>
    ''' This string is the Sender attribute of every XML request, so switching debug mode changes
    ''' the sender the POS sees.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then
                Return sLongName & " (DebugMode)"
            Else
                Return sLongName
            End If
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Entry point for every terminal and host command; most codes pass the TLV payload to a
    ''' handler below. Each accepted command is counted and, in debug mode, logged. Any exception is
    ''' logged with the connection ID and gives Status_FAILED.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command

        Try
            If Not bApplicationRunning Then
                Return MTMSResponse.Status_NotAvailable
            End If

            oStats.Command += 1
            If Setting.DebugMode Then Log.Write(oCommand.DebugMessage)

            Select Case oCommand.Command

                ' Command 21 looks the check up by its long ID, and command 22 by the short ID
                ' handed out to terminals.
                Case 21 : Return Command_GetTotalPed(oCommand.Data)
                Case 22 : Return Command_GetTotalPed2(oCommand.Data)
                Case 40 : Return Command_GetReceipt(oCommand.Data, "Receipt")
                Case 50 : Return Command_CreatePayment(oCommand.Data)
                Case 60 : Return Command_CheckPayment(oCommand.Data)

                Case 70 ' Check cashiercard login

                    ' Cashier card login. Tag 91 carries the terminal, tag 94 the login data, and
                    ' tag 97 the language key used for the error texts.
                    Dim oMessage As New BER_TLV
                    oMessage.MessagePut(oCommand.Data)

                    Dim iTerminalID = oMessage.ReadTAG_Integer("91")
                    Dim sLoginID = oMessage.ReadTAG_String("94")
                    Dim sLoginFormat = oMessage.ReadTAG_String("97")

                    Dim sLRCOK As Boolean = True
                    ' A numeric login ID passes unchanged. Otherwise IsSupportedCashierCard may
                    ' rewrite sLoginID to the number taken from the card. If the card is rejected,
                    ' the error carries the LRCFailed text when the LRC check failed, and the
                    ' NotNumeric text otherwise.
                    If Not IsNumeric(sLoginID) Then
                        If Not IsSupportedCashierCard(sLoginID, sLRCOK) Then
                            Log.Write("CheckUserLogin: not numeric employee id", iTerminalID)
                            If Not sLRCOK Then
                                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.LRCFailed, sLoginFormat)))
                            Else
                                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.NotNumeric, sLoginFormat)))
                            End If
                        End If
                    End If

                    ' The response data is the login ID, shortened to the card number when a
                    ' cashier card was recognised.
                    Dim oResponse As New MTMSResponse(MTMSStatus.OK_0, String2Bytes(sLoginID))
                    Return oResponse

                ' Both commands receive the short check ID in tag 94 and answer from state left
                ' behind by the last Pay reply for that check.
                Case 80, 81 ' Check lock

                    Dim oData As New BER_TLV
                    oData.MessagePut(oCommand.Data)

                    Dim iTerminalID = oData.ReadTAG_Integer("91")
                    Dim lLongID As Long = Bytes2Long(oData.ReadTAG_Bytes("94"))
                    Dim sLoginFormat = oData.ReadTAG_String("97")

                    Dim oCheck = GetCheckByShortID(lLongID)
                    If (oCheck Is Nothing) Then
                        oStats.CheckNotFound += 1
                        Log.Write("Check not found:" & lLongID, iTerminalID)
                        ' The not-found status here is one below SERVER_ERRORS_BEGIN, unlike most
                        ' other errors, so the terminal can tell a missing check apart from a
                        ' check that is not closed.
                        Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN - 1, GetTextByEnum(eMessages.CheckNotFound, sLoginFormat)))
                    End If

                    ' Command 80 forgets the check before testing Closed. After any 80, even one
                    ' answered with CheckNotClosed, every further command using that short ID gets
                    ' check-not-found.
                    If oCommand.Command = 80 Then arrChecks.Remove(oCheck)

                    If oCommand.Command = 81 AndAlso oCheck.Closed Then
                        ' Command 81 keeps the check and returns bonus TLV built from the BAN and
                        ' BonusAmount of the last Pay reply. GetBonusData gives Nothing when there
                        ' is no BAN or the bonus was reversed, so the OK response then carries no
                        ' data.
                        Return New MTMSResponse(MTMSStatus.OK_0, oCheck.GetBonusData(Setting.ReceiptTAG, Setting.BonusPrintingOptions, Setting.BonusReceiptInResponse))
                    End If

                    If oCommand.Command = 80 AndAlso oCheck.Closed Then
                        ' ChangeAmount comes from the last Pay reply. A positive value is returned
                        ' as Int2Bytes data; zero or a negative value gives a plain OK.
                        If oCheck.ChangeAmount > 0 Then
                            Return (New MTMSResponse(MTMSStatus.OK_0, Int2Bytes(oCheck.ChangeAmount)))
                        Else
                            Return (MTMSResponse.Status_OK)
                        End If
                    Else
                        Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckNotClosed, sLoginFormat)))
                    End If

                ' One-shot report that a Pay reply carried AmountDue. The flag is cleared here, so
                ' a second 82 before the next Pay gets the CheckNotClosed text. The reply echoes
                ' the ID received in tag 94.
                Case 82

                    Dim oData As New BER_TLV
                    oData.MessagePut(oCommand.Data)

                    Dim iTerminalID = oData.ReadTAG_Integer("91")
                    Dim lLongID As Long = Bytes2Long(oData.ReadTAG_Bytes("94"))
                    Dim sLoginFormat = oData.ReadTAG_String("97")

                    Dim oCheck = GetCheckByShortID(lLongID)
                    If (oCheck Is Nothing) Then
                        oStats.CheckNotFound += 1
                        Log.Write("Check not found:" & lLongID, iTerminalID)
                        Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckNotFound, sLoginFormat)))
                    End If

                    If oCheck.AmountDueReceived Then
                        oCheck.AmountDueReceived = False
                        Return New MTMSResponse(MTMSStatus.OK_0, Long2Bytes(lLongID))
                    End If

                    Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckNotClosed, sLoginFormat)))

                ' Answered from configuration alone: ConfirmAmountOption 0 gives NotOK, and any
                ' other value gives OK.
                Case 90

                    If Setting.ConfirmAmountOption = 0 Then
                        Return MTMSResponse.Status_NotOK
                    Else
                        Return MTMSResponse.Status_OK
                    End If

                ' The list variants differ only in the SearchOrder value and in the attribute name
                ' under which the login data is sent in <User>. Command 212 uses the single-check
                ' variant, which returns one short ID.
                Case 210 : Return Command_GetChecks(oCommand.Data, "TableNumber", "Login")
                Case 211 : Return Command_GetChecks(oCommand.Data, "CheckName", "Login")
                Case 212 : Return Command_GetChecksPed(oCommand.Data, "TableNumber", "Login")
                Case 222 : Return Command_GetChecks(oCommand.Data, "TableNumber", "Table")
                Case 223 : Return Command_GetChecks(oCommand.Data, "CheckNumber", "CheckID")
                Case 224 : Return Command_GetChecks(oCommand.Data, "CheckNumber", "CheckIDNbr")
                Case 300 : Return Command_Lock(oCommand.Data)
                Case 301 : Return Command_GetReceipt(oCommand.Data, "PreReceipt")
                Case 302 : Return Command_BonusRequest(oCommand.Data)
                Case 303 : Return Command_ChangeAmountRequest(oCommand.Data)

                ' Runs the same GetParamsFromTMS that job 1 uses, but on demand.
                Case 100 ' Get params from TMS
                    Return (Command_RequestParamsFromTMS())

                Case 5000 ' Query parameterfile list
                    Return (Command_QueryParameterFilelist(oCommand.Data))

                Case 5001 ' Write parameterfile
                    Return (Command_WriteParameterFile(oCommand.Data))

                Case 5002 ' Allow parameter update
                    Return (Command_AllowParameterUpdate())

                Case 5003 ' Allow program update
                    Return (Command_AllowProgramUpdate())

                Case 5004 ' Begin program update
                    Return (Command_BeginProgramUpdate())

                Case 5005 ' Query clients
                    Return (Command_QueryClients())

                ' The data is the language code as text and is stored in Setting.Language.
                ' CheckFiles then reloads the language file from disk, and the answer is OK only
                ' when that file exists.
                Case 5008 ' Server parameters
                    Setting.Language = Bytes2String(oCommand.Data)
                    If CheckFiles() Then
                        Return MTMSResponse.Status_OK
                    Else
                        Return MTMSResponse.Status_FAILED
                    End If

                ' Counted separately from accepted commands and logged with the connection ID.
                Case Else ' Unknown command
                    oStats.UnknownCommand += 1
                    Log.Write("UnknownCommand " & oCommand.Command, lConnectionID)
                    Return (MTMSResponse.Status_UnknownCommand)

            End Select

        Catch

            Log.AppError("Command", lConnectionID)
            Return (MTMSResponse.Status_FAILED)

        End Try


    End Function

#Region "Commands"

    ''' <summary>
    ''' Asks the POS for the checks matching a login and answers with a binary list. Tags read are
    ''' 91 terminal, 95 sales point, 96 POS login, 94 login data, 93 sequence reference and 97
    ''' language key. Each Check node is registered in arrChecks, reusing the short ID of a known
    ''' long ID, so repeated queries give terminals stable short IDs.
    ''' </summary>
    Private Function Command_GetChecks(ByVal sData As Byte(), ByVal sSearchOrder As String, ByVal sLoginField As String) As IMTMSResponse

        Try

            Dim iTerminalID, iSalesPoint, iSequenceRef As Int32
            Dim oCheck As Check
            Dim oNode As XmlNode
            Dim oCommandSend As MTMSCommand
            Dim oResponse As IMTMSResponse

            Dim oMessage As New BER_TLV
            oMessage.MessagePut(sData)

            iTerminalID = oMessage.ReadTAG_Integer("91")
            iSalesPoint = oMessage.ReadTAG_Integer("95")
            Dim sLoginFromat = oMessage.ReadTAG_String("96")
            Dim sLoginID = oMessage.ReadTAG_String("94")
            iSequenceRef = oMessage.ReadTAG_Integer("93")
            Dim sName As String = oMessage.ReadTAG_String("97")

            Dim sSend, sStatus, sText, sErrText As String
            Dim iCount As Int16
            Dim lLongID As Long

            ' The XML is built by concatenation. Free-text values pass through EscapeAttribute,
            ' while numbers, Name and the fixed search values are inserted raw, and sLoginField is
            ' used as an attribute name.
            sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine &
                "<Message ID=""Checks"" Direction=""Request"" Sender=""" & Name & """>" & vbNewLine &
                "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginFromat) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine &
                "    <Data>" & vbNewLine &
                "        <User " & sLoginField & "=""" & EscapeAttribute(sLoginID) & """ SalesPoint=""" & iSalesPoint & """ SearchOrder=""" & sSearchOrder & """/>" & vbNewLine &
                "    </Data>" & vbNewLine &
                "</Message>"

            Log.Write(sSend)
            oCommandSend = New MTMSCommand(1)
            oCommandSend.Data = String2Bytes(sSend)
            oResponse = SendReceive(oCommandSend)

            ' A non-OK transport status becomes the SendReceiveFailed text in the language from
            ' tag 97, without parsing any reply.
            If oResponse.Status <> MTMSStatus.OK_0 Then
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sName))
            End If

            sSend = Bytes2String(oResponse.Data)
            Log.Write(sSend)
            Dim oReply As New XmlDocument
            ' With no resolver, no external resources are fetched while the reply is parsed.
            ' Malformed XML makes LoadXml throw, which the Catch turns into Status_FAILED.
            oReply.XmlResolver = Nothing
            oReply.LoadXml(sSend)

            ' A reply must have Message/Status with a Result attribute, and Result "0" means
            ' success. Any other value becomes an error response carrying the POS's Text
            ' attribute, or the method name plus " POS error" when Text is absent.
            oNode = oReply.SelectSingleNode("Message/Status")
            If (oNode Is Nothing) Then
                Log.Write("Error: Missing Message/Status node")
                Return (MTMSResponse.Status_FAILED)
            ElseIf (oNode.Attributes("Result") Is Nothing) Then
                Log.Write("Error: Result attribute missing")
                Return (MTMSResponse.Status_FAILED)
            End If

            sStatus = oNode.Attributes("Result").Value
            If sStatus <> "0" Then
                sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                Log.Write("Login request failed - error code: " & sStatus & " - " & sErrText & " - Terminal: " & iTerminalID)
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText)
            End If

            ' Three buffers are filled separately because the count is known only after the loop.
            ' The ID buffer starts with byte 8 and then holds one ChkID per check, in reply order.
            Dim oData As New UnsafeBufferAllocatedDynamic(512)
            Dim oIDBuffer As New UnsafeBufferAllocatedDynamic(128)
            oIDBuffer.Write(CByte(8))
            Dim oTextBuffer = New UnsafeBufferAllocatedDynamic(256)

            sText = GetTextByEnum(eMessages.LoginTitle, sName)
            oData.Write(CByte(0))
            ' CByte on the title length throws for titles over 255 characters, and that is caught
            ' as Status_FAILED.
            oData.Write(CByte(sText.Length))
            oData.Write(String2Bytes(sText))

            oNode = oReply.SelectSingleNode("Message/Data")
            For Each oNodeChild As XmlNode In oNode.ChildNodes

                Select Case oNodeChild.Name

                    Case "Check"

                        iCount += 1S
                        ' The ChkID, ReceiptNro, Amount and TransactionType attributes are
                        ' required; a missing one throws and the whole command fails. A known long
                        ' ID reuses its check and short ID, while a new one gets a fresh short ID
                        ' from GetUniqueId.
                        lLongID = CLng(oNodeChild.Attributes("ChkID").Value)
                        oCheck = GetCheckByLongID(lLongID)
                        If oCheck Is Nothing Then
                            oCheck = New Check
                            oCheck.ChkID = GetUniqueId()
                            oCheck.LongChkID = lLongID
                            arrChecks.Add(oCheck)
                        End If
                        oIDBuffer.Write(oCheck.ChkID)
                        oCheck.ReceiptNro = CStr(oNodeChild.Attributes("ReceiptNro").Value)
                        oCheck.Amount = CInt(oNodeChild.Attributes("Amount").Value)
                        oCheck.TransactionType = CInt(oNodeChild.Attributes("TransactionType").Value)
                        ' Each check text is cut to 16 characters and passed through Str2EFT.
                        ' Texts are separated by a linefeed, and a single zero byte follows the
                        ' last one.
                        If oTextBuffer.Len > 0 Then oTextBuffer.Write(CByte(10)) ' Linefeed
                        oTextBuffer.Write(String2Bytes(Str2EFT(Left(oNodeChild.Attributes("Text").Value, 16))))


                End Select

            Next

            If oTextBuffer.Len > 0 Then oTextBuffer.Write(CByte(0))

            ' An empty list returns the NoChecks text and builds no data. Checks already
            ' registered in this call stay in arrChecks.
            If iCount = 0 Then
                Log.Write("No checks for login: " & sLoginID)
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.NoChecks, sName))
            End If

            ' Final layout: 0, title length, title, check count, ID buffer, text buffer.
            oData.Write(iCount)
            oData.Write(oIDBuffer.Read)
            oData.Write(oTextBuffer.Read)

            Return New MTMSResponse(MTMSStatus.OK_0, oData.Read)

        Catch

            Log.AppError("Command_GetChecks")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function


    ''' <summary>
    ''' Sends the same Checks request as Command_GetChecks but needs exactly one Check in the reply
    ''' and returns its short ID. For example, a second Check node at sales point 5 yields the
    ''' ResolveCheckFailed text followed by " /5", and at sales point 0 the plain text.
    ''' </summary>
    Private Function Command_GetChecksPed(ByVal sData As Byte(), ByVal sSearchOrder As String, ByVal sLoginField As String) As IMTMSResponse

        Try

            Dim iTerminalID, iSalesPoint, iSequenceRef As Int32
            Dim oCheck As Check
            Dim oNode As XmlNode
            Dim oCommandSend As MTMSCommand
            Dim oResponse As IMTMSResponse

            Dim oMessage As New BER_TLV
            oMessage.MessagePut(sData)

            iTerminalID = oMessage.ReadTAG_Integer("91")
            iSalesPoint = oMessage.ReadTAG_Integer("95")
            Dim sLoginFromat = oMessage.ReadTAG_String("96")
            Dim sLoginID = oMessage.ReadTAG_String("94")
            iSequenceRef = oMessage.ReadTAG_Integer("93")
            Dim sName As String = oMessage.ReadTAG_String("97")

            Dim sSend, sStatus, sErrText As String
            Dim iCount As Int16
            Dim lLongID As Long

            sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine & _
                "<Message ID=""Checks"" Direction=""Request"" Sender=""" & Name & """>" & vbNewLine & _
                "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginFromat) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine & _
                "    <Data>" & vbNewLine & _
                "        <User " & sLoginField & "=""" & EscapeAttribute(sLoginID) & """ SalesPoint=""" & iSalesPoint & """ SearchOrder=""" & sSearchOrder & """/>" & vbNewLine & _
                "    </Data>" & vbNewLine & _
                "</Message>"

            Log.Write(sSend)
            oCommandSend = New MTMSCommand(1)
            oCommandSend.Data = String2Bytes(sSend)
            oResponse = SendReceive(oCommandSend)

            If oResponse.Status <> MTMSStatus.OK_0 Then
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sName))
            End If

            sSend = Bytes2String(oResponse.Data)
            Log.Write(sSend)
            Dim oReply As New XmlDocument
            oReply.XmlResolver = Nothing
            oReply.LoadXml(sSend)

            oNode = oReply.SelectSingleNode("Message/Status")
            If (oNode Is Nothing) Then
                Log.Write("Error: Missing Message/Status node")
                Return (MTMSResponse.Status_FAILED)
            ElseIf (oNode.Attributes("Result") Is Nothing) Then
                Log.Write("Error: Result attribute missing")
                Return (MTMSResponse.Status_FAILED)
            End If

            sStatus = oNode.Attributes("Result").Value
            If sStatus <> "0" Then
                sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                Log.Write("Login request failed - error code: " & sStatus & " - " & sErrText & " - Terminal: " & iTerminalID)
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText)
            End If

            oNode = oReply.SelectSingleNode("Message/Data")
            For Each oNodeChild As XmlNode In oNode.ChildNodes

                Select Case oNodeChild.Name

                    Case "Check"

                        iCount += 1S

                        If iCount > 1 Then
                            Log.Write("Unable to resolve single check for Login/SalesPoint: " & sLoginID & "/" & iSalesPoint, iTerminalID)
                            If iSalesPoint = 0 Then
                                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.ResolveCheckFailed, sName)))
                            Else
                                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.ResolveCheckFailed, sName) & " /" & iSalesPoint))
                            End If
                        End If

                        ' Registration works as in Command_GetChecks: a known long ID reuses its
                        ' check and short ID, and a new long ID gets a fresh short ID.
                        lLongID = CLng(oNodeChild.Attributes("ChkID").Value)
                        oCheck = GetCheckByLongID(lLongID)
                        If (oCheck Is Nothing) Then
                            oCheck = New Check
                            oCheck.ChkID = GetUniqueId()
                            oCheck.LongChkID = lLongID
                            arrChecks.Add(oCheck)
                        End If
                        oCheck.ReceiptNro = CStr(oNodeChild.Attributes("ReceiptNro").Value)
                        oCheck.Amount = CInt(oNodeChild.Attributes("Amount").Value)
                        oCheck.TransactionType = CInt(oNodeChild.Attributes("TransactionType").Value)

                End Select

            Next

            If iCount = 0 Then
                Log.Write("No checks for login: " & sLoginID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.NoChecks, sName)))
            End If

            ' Returns the short ID as Long2Bytes; later commands such as 50, 60 and 300 find the
            ' check by it.
            Return New MTMSResponse(MTMSStatus.OK_0, Long2Bytes(oCheck.ChkID))

        Catch

            Log.AppError("Command_GetChecksPed")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Looks the check up by the long ID in tag 94 and only echoes that ID. No POS request is sent.
    ''' </summary>
    Private Function Command_GetTotalPed(ByVal sData As Byte()) As IMTMSResponse

        Try

            Dim iTerminalID As Int32
            Dim oCheck As Check
            Dim oData As New BER_TLV
            oData.MessagePut(sData)

            iTerminalID = oData.ReadTAG_Integer("91")
            Dim lLongID As Long = Bytes2Long(oData.ReadTAG_Bytes("94"))
            Dim sLoginFormat = oData.ReadTAG_String("97")

            oCheck = GetCheckByLongID(lLongID)
            If (oCheck Is Nothing) Then
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckNotFound, sLoginFormat)))
            End If

            Return New MTMSResponse(MTMSStatus.OK_0, Long2Bytes(lLongID))

        Catch

            Log.AppError("Command_GetTotalPed")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Looks the check up by short ID and clears ConfirmAmountZero. When ValidateAmount was set by
    ''' Command_BonusRequest or a rejected payment, it runs Command_ChangeAmountRequest internally
    ''' before echoing the ID. ValidateAmount is not cleared here, so each later command 22 on that
    ''' check repeats the change request.
    ''' </summary>
    Private Function Command_GetTotalPed2(ByVal sData As Byte()) As IMTMSResponse

        Try

            Dim iTerminalID As Int32
            Dim oCheck As Check
            Dim oData As New BER_TLV
            Dim oNewData As Byte()
            oData.MessagePut(sData)

            iTerminalID = oData.ReadTAG_Integer("91")
            Dim lLongID As Long = Bytes2Long(oData.ReadTAG_Bytes("94"))
            Dim sLoginFormat = oData.ReadTAG_String("97")

            oCheck = GetCheckByShortID(lLongID)
            If oCheck Is Nothing Then
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckNotFound, sLoginFormat)))
            End If

            oCheck.ConfirmAmountZero = False

            If oCheck.ValidateAmount Then
                Dim oNewAmount As New BER_TLV
                ' Amount 0 in tag 81 makes Command_ChangeAmountRequest skip its cap, so the POS's
                ' NewAmount is taken as is. The BCD short ID in 9F997F lets it map back to the
                ' long ID.
                oNewAmount.WriteTAG("81", Int2Bytes(0))
                oNewAmount.WriteTAG("9F997F", GetBytes(Long2BDCBytes(oCheck.ChkID), 6, 2))
                oNewAmount.MessageGet(oNewData)
                ' The nested message becomes tag 94 of the original request, which keeps tags 91,
                ' 93, 95, 96 and 97 that the change handler reads.
                oData.WriteTAG("94", oNewData)
                oData.MessageGet(oNewData)
                Dim oRes As IMTMSResponse = Command_ChangeAmountRequest(oNewData)
                ' A failed change aborts only when BreakOnChangeAmountFailure is set. The TLV of a
                ' successful change is discarded, and the terminal gets only the echoed ID.
                If oRes.Status <> MTMSStatus.OK_0 AndAlso Setting.BreakOnChangeAmountFailure Then Return (oRes)
            End If

            Return New MTMSResponse(MTMSStatus.OK_0, Long2Bytes(lLongID))

        Catch

            Log.AppError("Command_GetTotalPed2")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Builds the payment-start TLV from the check's amount, transaction type and BCD short ID plus
    ''' the Setting options. Each option passes through CByte, so a configured value above 255
    ''' throws and gives Status_FAILED.
    ''' </summary>
    Private Function Command_CreatePayment(ByVal sData As Byte()) As IMTMSResponse

        Try

            Dim iTerminalId As Int32
            Dim oCheck As Check
            Dim oData As New BER_TLV
            Dim sDataBytes As Byte()
            oData.MessagePut(sData)

            iTerminalId = oData.ReadTAG_Integer("91")
            Dim lLongID As Long = Bytes2Long(oData.ReadTAG_Bytes("94"))
            Dim sLoginFormat = oData.ReadTAG_String("97")

            oCheck = GetCheckByShortID(lLongID)
            If (oCheck Is Nothing) Then
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iTerminalId)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckNotFound, sLoginFormat)))
            End If

            sDataBytes = oCheck.GetData(Setting.ReceiptTAG, CByte(Setting.PrintingOptions), CByte(Setting.ConfirmAmountOption), CByte(Setting.LoyaltyOption), CByte(Setting.ReceiptInResponse))
            ' In debug mode the TLV just built is parsed again only to log a readable dump of it.
            If Setting.DebugMode Then
                Dim oBertlv As New BER_TLV
                oBertlv.MessagePut(sDataBytes)
                Log.Write(oBertlv.DebugMessage())
            End If

            Return New MTMSResponse(MTMSStatus.OK_0, sDataBytes)

        Catch

            Log.AppError("Command_CreatePayment")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Locks a check on the POS. The check must be known by its short ID from tag 94, and the reply
    ''' must echo the same long ID. The response returns the long ID, unlike most other handlers,
    ''' which return the short one. Tag 97 is the language key here.
    ''' </summary>
    Private Function Command_Lock(ByVal sData As Byte()) As IMTMSResponse

        Try

            Dim iTerminalID, iSalesPoint, iSequenceRef As Int32
            Dim lCheckID, lReplyID As Long
            Dim oCommandSend As MTMSCommand
            Dim oResponse As IMTMSResponse
            Dim oNode As XmlNode

            Dim oData As New BER_TLV
            oData.MessagePut(sData)

            iTerminalID = oData.ReadTAG_Integer("91")
            iSalesPoint = oData.ReadTAG_Integer("95")
            lCheckID = Bytes2Long(oData.ReadTAG_Bytes("94"))
            iSequenceRef = oData.ReadTAG_Integer("93")
            Dim sLoginFormat = oData.ReadTAG_String("96")
            Dim sLoginID As String = oData.ReadTAG_String("97")

            Dim oCheck As Check = GetCheckByShortID(lCheckID)
            If (oCheck Is Nothing) Then
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckNotFound, sLoginID)))
            End If

            ' Use longcheckid allways for MTMS messaging
            lCheckID = oCheck.LongChkID

            Dim sSend, sStatus, sErrText, sText As String
            sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine &
                "<Message ID=""Lock"" Direction=""Request"" Sender=""" & Name & """>" & vbNewLine &
                "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginFormat) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine &
                "    <Data>" & vbNewLine &
                "        <Check ChkID=""" & lCheckID & """/>" & vbNewLine &
                "    </Data>" & vbNewLine &
                "</Message>"

            Log.Write(sSend, iTerminalID)
            oCommandSend = New MTMSCommand(1)
            ' Counted before sending, so Lock counts attempts. LockFailed counts only POS
            ' refusals, not transport failures.
            oStats.Lock += 1
            oCommandSend.Data = String2Bytes(sSend)
            oResponse = SendReceive(oCommandSend)

            If oResponse.Status <> MTMSStatus.OK_0 Then
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sLoginID))
            End If

            sSend = Bytes2String(oResponse.Data)
            Log.Write(sSend, iTerminalID)
            Dim oReply As New XmlDocument
            oReply.XmlResolver = Nothing
            oReply.LoadXml(sSend)

            oNode = oReply.SelectSingleNode("Message/Status")
            If (oNode Is Nothing) Then
                Log.Write("Error: Missing Message/Status node")
                Return (MTMSResponse.Status_FAILED)
            ElseIf (oNode.Attributes("Result") Is Nothing) Then
                Log.Write("Error: Result attribute missing")
                Return (MTMSResponse.Status_FAILED)
            End If

            sStatus = oNode.Attributes("Result").Value
            If sStatus <> "0" Then
                oStats.LockFailed += 1
                sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                Log.Write("Lock request failed - error code: " & sStatus & " - " & sErrText, iTerminalID)
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText)
            End If

            oNode = oReply.SelectSingleNode("Message/Data/Check")
            lReplyID = CLng(oNode.Attributes("ChkID").Value)

            ' The POS must echo the ID that was sent; a different ID is refused with the
            ' CheckIDMismatch text.
            If lCheckID <> lReplyID Then
                Log.Write("Different Check ID in response: " & lCheckID & "/" & lReplyID, iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckIDMismatch, sLoginID)))

            End If

            Return New MTMSResponse(MTMSStatus.OK_0, Long2Bytes(lCheckID))

        Catch

            Log.AppError("Command_Lock")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Handles the terminal's payment result. Tag 94 holds a nested TLV with status 9F9907 and the
    ''' BCD check ID 9F997F. A refusal unlocks the check on the POS and returns the NotApproved
    ''' text. An approval sends one Pay request, or one Pay per BF990B block for split payments.
    ''' </summary>
    Private Function Command_CheckPayment(ByRef sData As Byte()) As IMTMSResponse

        Try

            Dim iTerminalID, iSalesPoint, iStatus, iPayments, iPayID As Int32
            Dim iSequenceRef As Int32
            Dim lCheckID As Long
            Dim oCheck As Check
            Dim oResponse As IMTMSResponse

            Dim oMessage As New BER_TLV
            oMessage.MessagePut(sData)

            iTerminalID = oMessage.ReadTAG_Integer("91")
            iSalesPoint = oMessage.ReadTAG_Integer("95")
            Dim sLoginFormat = oMessage.ReadTAG_String("97")
            iSequenceRef = oMessage.ReadTAG_Integer("93")
            Dim sLoginID = oMessage.ReadTAG_String("96")

            Dim oRequestMessage As New BER_TLV
            oRequestMessage.MessagePut(oMessage.ReadTAG_Bytes("94"))
            If Setting.DebugMode Then Log.Write(oRequestMessage.DebugMessage, iTerminalID)

            iStatus = oRequestMessage.ReadTAG_Integer("9F9907")
            ' Six BCD bytes are read from 9F997F. For example, 00 00 00 00 12 34 gives 1234, which
            ' is then looked up as a short ID.
            lCheckID = BCD2Long(oRequestMessage.ReadTAG_Bytes("9F997F"), 6)

            oCheck = GetCheckByShortID(lCheckID)
            If Not oCheck Is Nothing Then
                ' ConfirmAmountZero is set by Command_ChangeAmountRequest when the POS answered
                ' NewAmount 0. A non-zero terminal status is then overridden to 0, so the
                ' zero-amount payment goes on to Command_Pay, which clears the flag.
                If oCheck.ConfirmAmountZero Then
                    If iStatus <> 0 Then
                        oStats.ConfirAmountZero += 1
                        Log.Write("Assume check is already fully paid since amount has been set to zero on confirm amount reguest. Overriding payment status ")
                        iStatus = 0
                    End If
                End If
            End If

            ' From here on lCheckID is the long ID when the check is known. An unknown ID is sent
            ' to the POS as the raw BCD value.
            If Not oCheck Is Nothing Then lCheckID = oCheck.LongChkID

            ' Refusal path: log, send UnLock, and optionally set ValidateAmount. The terminal gets
            ' the NotApproved error even when the unlock succeeds.
            If iStatus <> 0 Then

                ' Payment not approved
                oStats.PaymentDenied += 1

                Dim sText As String = oRequestMessage.ReadTAG_String("9F992F")
                If sText <> Nothing Then
                    Log.Write("Payment not approved - Status: " & iStatus & " (" & sText & ")", iTerminalID)
                Else
                    Log.Write("Payment not approved - Status: " & iStatus, iTerminalID)
                End If

                ' Unlock

                Dim sSend, sStatus, sErrText As String
                Dim lReplyID As Long
                Dim oCommandSend As MTMSCommand
                Dim oReplyResponse As IMTMSResponse
                Dim oNode As XmlNode

                sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine &
                    "<Message ID=""UnLock"" Direction=""Request"" Sender=""" & Name & """>" & vbNewLine &
                    "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginID) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine &
                    "    <Data>" & vbNewLine &
                    "        <Check ChkID=""" & lCheckID & """/>" & vbNewLine &
                    "    </Data>" & vbNewLine &
                    "</Message>"

                Log.Write(sSend, iTerminalID)
                oCommandSend = New MTMSCommand(1)
                oStats.UnLock += 1
                oCommandSend.Data = String2Bytes(sSend)
                oReplyResponse = SendReceive(oCommandSend)

                If oReplyResponse.Status <> MTMSStatus.OK_0 Then
                    Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sLoginFormat))
                End If

                sSend = Bytes2String(oReplyResponse.Data)
                Log.Write(sSend, iTerminalID)
                Dim oReply As New XmlDocument
                oReply.XmlResolver = Nothing
                oReply.LoadXml(sSend)

                oNode = oReply.SelectSingleNode("Message/Status")
                If (oNode Is Nothing) Then
                    Log.Write("Error: Missing Message/Status node")
                    Return (MTMSResponse.Status_FAILED)
                ElseIf (oNode.Attributes("Result") Is Nothing) Then
                    Log.Write("Error: Result attribute missing")
                    Return (MTMSResponse.Status_FAILED)
                End If

                sStatus = oNode.Attributes("Result").Value
                If sStatus <> "0" Then
                    oStats.UnLockFailed += 1
                    sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                    If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                    Log.Write("UnLock request failed - error code: " & sStatus & " - " & sErrText, iTerminalID)
                    Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText)
                End If

                oNode = oReply.SelectSingleNode("Message/Data/Check")
                lReplyID = CLng(oNode.Attributes("ChkID").Value)
                If lCheckID <> lReplyID Then
                    Log.Write("Different Check ID in response: " & lCheckID & "/" & lReplyID, iTerminalID)
                    Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckIDMismatch, sLoginFormat)))
                End If

                ' ValidateAmount makes the next command 22 for this check run a ChangeAmount
                ' request before payment starts again.
                If Setting.ValidateAmountAfterRejected Then
                    oCheck.ValidateAmount = True
                End If

                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.NotApproved, sLoginFormat))

            Else

                ' An approval goes ahead even for an unknown check. Command_Pay creates the check
                ' if the POS accepts the payment.
                If oCheck Is Nothing Then
                    oStats.CheckNotFound += 1
                    Log.Warning("Check not found, trying to pay anyway CheckID=" & lCheckID, iTerminalID)
                End If

                Dim sReceipt, sControlReceipt As String
                ' Receipt tags are turned into XML nodes by CreateReceiptNode; a missing or empty
                ' tag yields an empty string.
                sReceipt = CreateReceiptNode("CustomerReceipt", oRequestMessage.ReadTAG_Bytes("9F993A"))
                sControlReceipt = CreateReceiptNode("ControlReceipt", oRequestMessage.ReadTAG_Bytes("9F9939"))

                Dim bAddInfo As Byte()
                ' Without a BF990B block, the nested message itself is the single payment. It is
                ' sent with UnLock True and both receipts.
                If oRequestMessage.ReadTAG("BF990B", bAddInfo) = False Then
                    Return (Command_Pay(lCheckID, oRequestMessage, oMessage, oCheck, True, sReceipt, sControlReceipt))
                End If

                ' Multiple payment
                Dim oRequestPayment As New BER_TLV
                Dim bUnLock As Boolean = False

                ' The first pass counts the blocks so that the second pass knows which one is
                ' last. For example, with 3 blocks the Pay requests carry UnLock False, False and
                ' True.
                For Each oTag As BER_TLV.TAG In oRequestMessage
                    If Bytes2Hex(oTag.TAG) = "BF990B" Then iPayments = iPayments + 1
                Next

                For Each oTag As BER_TLV.TAG In oRequestMessage
                    If Bytes2Hex(oTag.TAG) = "BF990B" Then
                        iPayID = iPayID + 1
                        If iPayments = iPayID Then
                            bUnLock = True
                        End If
                        oRequestPayment.MessagePut(oTag.Data)
                        ' Receipts go only with the block whose 9F9926 equals 1; every other block
                        ' is sent with empty receipt strings.
                        If oRequestPayment.ReadTAG_Integer("9F9926") = 1 Then
                            oResponse = Command_Pay(lCheckID, oRequestPayment, oMessage, oCheck, bUnLock, sReceipt, sControlReceipt)
                        Else
                            oResponse = Command_Pay(lCheckID, oRequestPayment, oMessage, oCheck, bUnLock, "", "")
                        End If
                        ' The first failed Pay is returned at once; earlier Pay requests have
                        ' already been sent and are not undone here. On success the last Pay
                        ' response, which carries the short ID, is returned.
                        If oResponse.Status <> MTMSStatus.OK_0 Then Return (oResponse)
                    End If
                Next

                Return oResponse

            End If

        Catch

            Log.AppError("Command_CheckPayment")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Sends one Pay request. Payment values come from oPayment, and terminal, login and sales
    ''' point come from the outer request oRequest. On success the check's state is updated from the
    ''' reply, creating the check if needed, and the short ID is returned.
    ''' </summary>
    Private Function Command_Pay(ByVal lID As Long, _
        ByVal oPayment As BER_TLV, _
        ByVal oRequest As BER_TLV, _
        ByVal oCheck As Check, _
        ByVal bUnLock As Boolean, _
        ByVal sCustomerReceipt As String, _
        ByVal sControlReceipt As String) As IMTMSResponse

        Try

            Dim iSalesPoint, iStatus, iPayments, iAmount, iPayID As Int32
            Dim iTerminalID, iSequenceRef As Int32
            Dim iDiscount = oPayment.ReadTAG_Integer("98")
            Dim bTip = oPayment.ReadTAG_Integer("9F9902")
            Dim bSurcharge = oPayment.ReadTAG_Integer("9F9954")
            iAmount = oPayment.ReadTAG_Integer("81")
            Dim nIssuerID As Int16 = Bytes2Short(oPayment.ReadTAG_Bytes("9F990B"))
            Dim sArchiveID As String = oPayment.ReadTAG_Hex("9F9904")

            Dim iLoyaltyStatus, iDenyBonus As Int32
            Dim lReplyID As Long
            Dim sPAN, sLoginFormat, sLoginID As String

            iSequenceRef = oRequest.ReadTAG_Integer("93")
            sLoginID = oRequest.ReadTAG_String("97")
            iSalesPoint = oRequest.ReadTAG_Integer("95")
            iTerminalID = oRequest.ReadTAG_Integer("91")
            sLoginFormat = oRequest.ReadTAG_String("96")
            iLoyaltyStatus = CInt(oPayment.ReadTAG_Integer("9F9926"))
            iDenyBonus = oPayment.ReadTAG_Integer("9F994E")

            sPAN = GetNullTerminatedString(oPayment.ReadTAG_Bytes("9F990E"))
            ' The PAN becomes an attribute only when it is longer than five characters after the
            ' null-terminated read.
            If (sPAN IsNot Nothing) AndAlso (sPAN.Length > 5) Then sPAN = " PAN=""" & EscapeAttribute(sPAN) & """"

            If oCheck IsNot Nothing Then
                ' FinancialStatus 2 sets BonusReversed when TransactionType is 1, and a reversed
                ' check gives no bonus data to command 81.
                If iLoyaltyStatus = 2 Then
                    oCheck.BonusReversed = (oCheck.TransactionType = 1)
                End If
                ' ConfirmAmountZero is consumed here. The amount is sent as 0 with status 1 and
                ' the flag is cleared, so only the first Pay after a zero amount is affected.
                If oCheck.ConfirmAmountZero Then
                    iLoyaltyStatus = 1 ' reset
                    iAmount = 0
                    oCheck.ConfirmAmountZero = False
                End If
            End If

            Dim sSend, sStatus, sErrText As String
            Dim oCommand As MTMSCommand
            Dim oResponse As IMTMSResponse
            Dim oNode As XmlNode

            ' Amount is Total minus Tip and Surcharge; Total 1500, Tip 200 and Surcharge 50 give
            ' Amount 1250. The receipt nodes are spliced in unescaped after the Check element,
            ' since CreateReceiptNode has already escaped their text.
            sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine &
                "<Message ID=""Pay"" Direction=""Request"" Sender=""" & Name & """>" & vbNewLine &
                "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginFormat) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine &
                "    <Data>" & vbNewLine &
                "        <Check ChkID=""" & lID & """ Amount=""" & iAmount - bTip - bSurcharge & """ Tip=""" & bTip & """ Surcharge=""" & bSurcharge & """ " &
                        "Discount=""" & iDiscount & """ Total=""" & iAmount & """ IssuerID=""" & nIssuerID & """ ArchiveID=""" & sArchiveID & """ FinancialStatus=""" & iLoyaltyStatus & """ DenyBonus=""" & iDenyBonus &
                        """ UnLock=""" & CStr(bUnLock) & """" & sPAN & "/>" & vbNewLine &
                    sCustomerReceipt & sControlReceipt &
                "    </Data>" & vbNewLine &
                "</Message>"

            Log.Write(sSend, iTerminalID)
            oCommand = New MTMSCommand(1)
            oCommand.Data = String2Bytes(sSend)
            oResponse = SendReceive(oCommand)

            If oResponse.Status <> MTMSStatus.OK_0 Then
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sLoginID))
            End If

            sSend = Bytes2String(oResponse.Data)
            Log.Write(sSend, iTerminalID)
            Dim oReply As New XmlDocument
            oReply.XmlResolver = Nothing
            oReply.LoadXml(sSend)

            oNode = oReply.SelectSingleNode("Message/Status")
            If (oNode Is Nothing) Then
                Log.Write("Error: Missing Message/Status node")
                Return (MTMSResponse.Status_FAILED)
            ElseIf (oNode.Attributes("Result") Is Nothing) Then
                Log.Write("Error: Result attribute missing")
                Return (MTMSResponse.Status_FAILED)
            End If

            sStatus = oNode.Attributes("Result").Value
            If sStatus <> "0" Then
                sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                Log.Write("Pay request failed - error code: " & sStatus & " - " & sErrText, iTerminalID)
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText)
            End If

            oNode = oReply.SelectSingleNode("Message/Data/Check")
            lReplyID = CLng(oNode.Attributes("ChkID").Value)

            If lID <> lReplyID Then
                Log.Write("Different Check ID in response: " & lID & "/" & lReplyID, iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckIDMismatch, sLoginID)))
            End If

            oStats.PaymentOK += 1
            ' A check paid without a prior lookup is created here, so later commands 80, 81 and 82
            ' can find it by the short ID returned below.
            If oCheck Is Nothing Then
                oCheck = New Check
                oCheck.LongChkID = lID
                oCheck.ChkID = GetUniqueId()
                arrChecks.Add(oCheck)
            End If

            ' The Closed attribute is required, and only "1" means closed. If it is missing, the
            ' exception turns the response into Status_FAILED after PaymentOK was already counted.
            oCheck.Closed = (oNode.Attributes("Closed").Value = "1")
            ' These optional attributes feed later commands: AmountDue feeds command 82,
            ' ChangeAmount feeds command 80, and BonusAmount, BAN and BANExpiryDate feed command
            ' 81.
            If oNode.Attributes("AmountDue") IsNot Nothing Then
                oCheck.Amount = CInt(oNode.Attributes("AmountDue").Value)
                oCheck.AmountDueReceived = True
            End If
            If oNode.Attributes("ChangeAmount") IsNot Nothing Then
                oCheck.ChangeAmount = CInt(oNode.Attributes("ChangeAmount").Value)
            End If
            If oNode.Attributes("BonusAmount") IsNot Nothing Then
                oCheck.BonusAmount = CInt(oNode.Attributes("BonusAmount").Value)
            End If
            If oNode.Attributes("BAN") IsNot Nothing Then
                oCheck.BAN = oNode.Attributes("BAN").Value
            End If
            If oNode.Attributes("BANExpiryDate") IsNot Nothing Then
                oCheck.BANExpiryDate = oNode.Attributes("BANExpiryDate").Value
            End If

            Return New MTMSResponse(MTMSStatus.OK_0, Long2Bytes(oCheck.ChkID))

        Catch

            Log.AppError("Command_Pay")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Fetches a receipt ("Receipt" for command 40, "PreReceipt" for command 301) and returns it as
    ''' printer bytes. A short ID found in arrChecks is swapped for its long ID; otherwise the
    ''' received ID is sent unchanged.
    ''' </summary>
    Private Function Command_GetReceipt(ByVal sData As Byte(), ByVal sPrintCommand As String) As IMTMSResponse

        Try

            Dim iTerminalID, iSalesPoint, iStatus, iSequenceRef As Int32
            Dim lReplyID As Long
            Dim oNodeDataTemp As XmlNode

            Dim oData As New BER_TLV
            oData.MessagePut(sData)

            iTerminalID = oData.ReadTAG_Integer("91")
            iSalesPoint = oData.ReadTAG_Integer("95")
            Dim lID As Long = Bytes2Long(oData.ReadTAG_Bytes("94"))

            Dim sLoginFormat = oData.ReadTAG_String("97")

            Dim oCheck As Check = GetCheckByShortID(lID)
            If Not oCheck Is Nothing Then lID = oCheck.LongChkID

            iSequenceRef = oData.ReadTAG_Integer("93")
            Dim sLoginID As String = oData.ReadTAG_String("96")

            Dim sSend, sStatus, sErrText As String
            Dim oCommandSend As MTMSCommand
            Dim oResponse As IMTMSResponse
            Dim oNode As XmlNode

            sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine &
                "<Message ID=""" & sPrintCommand & """ Direction=""Request"" Sender=""" & Name & """>" & vbNewLine &
                "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginID) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine &
                "    <Data>" & vbNewLine &
                "        <Check ChkID=""" & lID & """/>" & vbNewLine &
                "    </Data>" & vbNewLine &
                "</Message>"

            Log.Write(sSend, iTerminalID)
            oCommandSend = New MTMSCommand(1)
            oCommandSend.Data = String2Bytes(sSend)
            oResponse = SendReceive(oCommandSend)

            If oResponse.Status <> MTMSStatus.OK_0 Then
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sLoginFormat))
            End If

            sSend = Bytes2String(oResponse.Data)
            Log.Write(sSend, iTerminalID)
            Dim oReply As New XmlDocument
            oReply.XmlResolver = Nothing
            oReply.LoadXml(sSend)

            oNode = oReply.SelectSingleNode("Message/Status")
            If (oNode Is Nothing) Then
                Log.Write("Error: Missing Message/Status node")
                Return (MTMSResponse.Status_FAILED)
            ElseIf (oNode.Attributes("Result") Is Nothing) Then
                Log.Write("Error: Result attribute missing")
                Return (MTMSResponse.Status_FAILED)
            End If

            sStatus = oNode.Attributes("Result").Value
            If sStatus <> "0" Then
                sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                Log.Write("Receipt request failed - error code: " & sStatus & " - " & sErrText, iTerminalID)
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText)
            End If

            oNode = oReply.SelectSingleNode("Message/Data/Check")
            lReplyID = CLng(oNode.Attributes("ChkID").Value)
            If lID <> lReplyID Then
                Log.Write("Different Check ID in receipt response: " & lID & "/" & lReplyID, iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckIDMismatch, sLoginFormat)))
            End If

            oNode = oReply.SelectSingleNode("Message/Data")
            Log.Debug(oNode Is Nothing)
            Dim oData2 As New UnsafeBufferAllocatedDynamic(1024)

            ' Only ReceiptLine children are printed; other node names are skipped.
            For Each oNodeChild As XmlNode In oNode.ChildNodes
                Select Case oNodeChild.Name

                    Case "ReceiptLine"

                        ' Attribute values are compared case-sensitively. Only "True", or "WB" for
                        ' BackGround, switches a modifier on.
                        Dim bDoubleHeigth As Boolean = False
                        Dim bCondenced As Boolean = False
                        Dim bDoubleWidth As Boolean = False
                        Dim bBold As Boolean = False
                        Dim bBackGround As Boolean = False

                        If Not oNodeChild.Attributes("BackGround") Is Nothing Then
                            If (oNodeChild.Attributes("BackGround").Value = "WB") Then bBackGround = True
                        End If
                        If Not oNodeChild.Attributes("Bold") Is Nothing Then
                            If (oNodeChild.Attributes("Bold").Value = "True") Then bBold = True
                        End If
                        If Not oNodeChild.Attributes("DoubleWidth") Is Nothing Then
                            If (oNodeChild.Attributes("DoubleWidth").Value = "True") Then bDoubleWidth = True
                        End If
                        If Not oNodeChild.Attributes("DoubleHeigth") Is Nothing Then
                            If (oNodeChild.Attributes("DoubleHeigth").Value = "True") Then bDoubleHeigth = True
                        End If
                        If Not oNodeChild.Attributes("Condenced") Is Nothing Then
                            If oNodeChild.Attributes("Condenced").Value = "True" Then bCondenced = True
                        End If

                        ' Set modifiers
                        If bBackGround Then
                            ' The background sequence is opened before every other modifier and
                            ' closed only after the line's linefeed.
                            oData2.Write(CByte(27))
                            oData2.Write(CByte(66))
                            oData2.Write(CByte(49))
                        End If
                        If bDoubleHeigth Then
                            oData2.Write(CByte(27))
                            oData2.Write(CByte(72))
                        End If
                        If bBold Then
                            oData2.Write(CByte(27))
                            oData2.Write(CByte(69))
                        End If
                        If bCondenced Then oData2.Write(CByte(15))
                        If bDoubleWidth Then oData2.Write(CByte(14))

                        If oNodeChild.Attributes("Text") IsNot Nothing Then
                            If oNodeChild.Attributes("Text").Value.Length > 0 Then
                                oData2.Write(Str2EFT(oNodeChild.Attributes("Text").Value))
                            End If
                        End If


                        ' Condensed has its own closing byte after the text. Bold and double
                        ' height share one closing sequence, written once even if both are set.
                        ' Double width writes no closing byte here.
                        If bCondenced Then oData2.Write(CByte(18))
                        If bBold Or bDoubleHeigth Then
                            oData2.Write(CByte(27))
                            oData2.Write(CByte(70))
                        End If

                        oData2.Write(CByte(10))

                        If bBackGround Then
                            oData2.Write(CByte(27))
                            oData2.Write(CByte(66))
                            oData2.Write(CByte(48))
                        End If

                End Select

            Next

            ' Seven linefeeds are appended after the last receipt line.
            oData2.Write(CByte(10))
            oData2.Write(CByte(10))
            oData2.Write(CByte(10))
            oData2.Write(CByte(10))
            oData2.Write(CByte(10))
            oData2.Write(CByte(10))
            oData2.Write(CByte(10))

            Return New MTMSResponse(MTMSStatus.OK_0, oData2.Read)

        Catch

            Log.AppError("Command_GetReceipt")
            Return (MTMSResponse.Status_FAILED)

        End Try

    End Function

    ''' <summary>
    ''' Forwards a bonus request. The nested TLV in tag 94 carries the BCD ID, issuer, BAN, expiry,
    ''' action, usage name and additional info. A known check gets ValidateAmount, so the next
    ''' command 22 re-runs ChangeAmount. Success returns OK without data.
    ''' </summary>
    Private Function Command_BonusRequest(ByVal sData As Byte()) As IMTMSResponse

        Try

            Dim iTerminalID, iSalesPoint, iSequenceRef As Int32
            Dim oMessage As BER_TLV
            Dim oAddInfoMessage As BER_TLV
            Dim lLongID As Long
            Dim sLoginID As String
            Dim sLoginFormat As String
            Dim nIssuerID As Short
            Dim bAction As Short

            oMessage = New BER_TLV
            oMessage.MessagePut(sData)
            iTerminalID = oMessage.ReadTAG_Integer("91")
            iSalesPoint = oMessage.ReadTAG_Integer("95")
            iSequenceRef = oMessage.ReadTAG_Integer("93")
            sLoginFormat = oMessage.ReadTAG_String("96")
            sLoginID = oMessage.ReadTAG_String("97")

            oAddInfoMessage = New BER_TLV
            oAddInfoMessage.MessagePut(oMessage.ReadTAG_Bytes("94"))
            lLongID = BCD2Long(oAddInfoMessage.ReadTAG_Bytes("9F997F"), 6)
            nIssuerID = Bytes2Short(oAddInfoMessage.ReadTAG_Bytes("9F990B"))
            ' The first byte of 9F9932 is read before anything is sent, so a missing or empty tag
            ' throws and the command fails with nothing sent.
            bAction = oAddInfoMessage.ReadTAG_Bytes("9F9932")(0)

            Dim oCheck As Check = GetCheckByShortID(lLongID)
            If Not oCheck Is Nothing Then
                oCheck.ValidateAmount = True
                lLongID = oCheck.LongChkID
            End If


            Dim sSend, sStatus, sErrText As String
            Dim oCommand As MTMSCommand
            Dim oResponse As IMTMSResponse
            Dim oNode As XmlNode

            sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine &
                    "<Message ID=""Bonus"" Direction=""Request"" Sender=""" & Name & """>" & vbNewLine &
                    "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginFormat) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine &
                    "    <Data>" & vbNewLine &
                    "        <Check ChkID=""" & lLongID & """ IssuerID=""" & Bytes2Short(oAddInfoMessage.ReadTAG_Bytes("9F990B")) & """ BAN=""" & EscapeAttribute(GetNullTerminatedString(oAddInfoMessage.ReadTAG_Bytes("9F990E"))) & """ BANExpiryDate=""" & EscapeAttribute(CStr(oAddInfoMessage.ReadTAG_String("9F9919"))) & """ Action=""" & CStr(oAddInfoMessage.ReadTAG_Bytes("9F9932")(0)) & """ UsageName=""" & EscapeAttribute(GetNullTerminatedString(oAddInfoMessage.ReadTAG_Bytes("9F990F"))) & """ AdditionalInfo=""" & EscapeAttribute(CStr(oAddInfoMessage.ReadTAG_String("9F992E"))) & """/>" & vbNewLine &
                    "    </Data>" & vbNewLine &
                    "</Message>"

            Log.Write(sSend, iTerminalID)
            oCommand = New MTMSCommand(1)
            oCommand.Data = String2Bytes(sSend)
            oResponse = SendReceive(oCommand)

            If oResponse.Status <> MTMSStatus.OK_0 Then
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sLoginID))
            End If

            sSend = Bytes2String(oResponse.Data)
            Log.Write(sSend, iTerminalID)
            Dim oReply As New XmlDocument
            oReply.XmlResolver = Nothing
            oReply.LoadXml(sSend)

            oNode = oReply.SelectSingleNode("Message/Status")
            If (oNode Is Nothing) Then
                Log.Write("Error: Missing Message/Status node")
                Return (MTMSResponse.Status_FAILED)
            ElseIf (oNode.Attributes("Result") Is Nothing) Then
                Log.Write("Error: Result attribute missing")
                Return (MTMSResponse.Status_FAILED)
            End If

            sStatus = oNode.Attributes("Result").Value
            If sStatus <> "0" Then
                sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                Log.Write("Receipt request failed - error code: " & sStatus & " - " & sErrText, iTerminalID)
                Return New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText)
            End If

            ' Counted once Result is "0", before the echoed ID is compared.
            oStats.BonusRequest += 1

            oNode = oReply.SelectSingleNode("Message/Data/Check")
            Dim lReplyID As Long = CLng(oNode.Attributes("ChkID").Value)
            If lLongID <> lReplyID Then
                Log.Write("Different Check ID in receipt response: " & lLongID & "/" & lReplyID, iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckIDMismatch, sLoginID)))
            End If

            Return (New MTMSResponse(MTMSStatus.OK_0))


        Catch
            Log.AppError("Command_BonusRequest")
            Return (MTMSResponse.Status_FAILED)
        End Try

    End Function

    ''' <summary>
    ''' Asks the POS for a new amount. It sends the terminal's amount from tag 81 as OriginalAmount
    ''' and answers with TLV holding the new amount, an optional continue flag and optional info
    ''' text. Command_GetTotalPed2 also calls it, with amount 0.
    ''' </summary>
    Private Function Command_ChangeAmountRequest(ByVal sData As Byte()) As IMTMSResponse
        Try

            Dim iApplicationID, iTerminalID, iSalesPoint, iNewAmount, iAmountDue, iSequenceRef As Int32
            Dim sLoginFormat As String
            Dim lMessageID, lResponseID As Long
            Dim oData, oNewAmount As BER_TLV
            Dim oCommand As MTMSCommand
            Dim oResponse As IMTMSResponse
            Dim oNode As XmlNode
            Dim oNewData As Byte()

            oData = New BER_TLV
            oData.MessagePut(sData)
            iTerminalID = oData.ReadTAG_Integer("91")
            iSalesPoint = oData.ReadTAG_Integer("95")
            iSequenceRef = oData.ReadTAG_Integer("93")
            Dim sLoginID As String = oData.ReadTAG_String("96")
            sLoginFormat = oData.ReadTAG_String("97")

            oNewAmount = New BER_TLV
            oNewAmount.MessagePut(oData.ReadTAG_Bytes("94"))
            iAmountDue = oNewAmount.ReadTAG_Integer("81")
            Dim iDenyBonus = oNewAmount.ReadTAG_Integer("9F994E")
            Dim sPAN As String = GetNullTerminatedString(oNewAmount.ReadTAG_Bytes("9F990E"))
            ' The issuer ID is read as an integer and converted to text for the IssuerID
            ' attribute.
            Dim sLoyaltyIssuerID As String = oNewAmount.ReadTAG_Integer("9F990B")
            lMessageID = BCD2Long(oNewAmount.ReadTAG_Bytes("9F997F"), 6)

            Dim oCheck As Check = GetCheckByShortID(lMessageID)
            If Not oCheck Is Nothing Then lMessageID = oCheck.LongChkID

            ' PAN and ExpiryDate attributes are added together, only when the PAN is longer than
            ' five characters.
            If sPAN IsNot Nothing AndAlso (sPAN.Length > 5) Then
                sPAN = " PAN=""" & EscapeAttribute(sPAN) & """ ExpiryDate=""" & EscapeAttribute(CStr(oNewAmount.ReadTAG_String("9F9919"))) & """"
            End If

            Dim sSend, sStatus, sErrText As String

            sSend = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine &
                "<Message ID=""ChangeAmount"" Direction=""Request"" Sender=""" & Name & """>" & vbNewLine &
                "    <Info Terminal=""" & iTerminalID & """ SequenceRef=""" & iSequenceRef & """ Login=""" & EscapeAttribute(sLoginID) & """ SalesPoint=""" & iSalesPoint & """ />" & vbNewLine &
                "    <Data>" & vbNewLine &
                "        <Check ChkID=""" & lMessageID & """ OriginalAmount=""" & iAmountDue & """ DenyBonus=""" & iDenyBonus & """" & sPAN & " IssuerID=""" & sLoyaltyIssuerID & """/>" & vbNewLine &
                "    </Data>" & vbNewLine &
                "</Message>"

            Log.Write(sSend, iTerminalID)
            oCommand = New MTMSCommand(1)
            oCommand.Data = String2Bytes(sSend)
            oResponse = SendReceive(oCommand)

            If (oResponse.Status <> MTMSStatus.OK_0) Then
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.SendReceiveFailed, sLoginFormat)))
            End If

            sSend = Bytes2String(oResponse.Data)
            Log.Write(sSend, iTerminalID)
            Dim oReply As New XmlDocument
            oReply.XmlResolver = Nothing
            oReply.LoadXml(sSend)

            oNode = oReply.SelectSingleNode("Message/Status")
            If (oNode Is Nothing) Then
                Log.Write("Error: Missing Message/Status node")
                Return (MTMSResponse.Status_FAILED)
            ElseIf (oNode.Attributes("Result") Is Nothing) Then
                Log.Write("Error: Result attribute missing")
                Return (MTMSResponse.Status_FAILED)
            End If

            sStatus = oNode.Attributes("Result").Value

            If sStatus <> "0" Then
                sErrText = Reflection.MethodBase.GetCurrentMethod.Name + " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sErrText = oNode.Attributes("Text").Value
                Log.Write("ChangeAmount request failed - error code: " & sStatus & " - " & sErrText, iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, sErrText))
            End If

            oStats.ChangeAmount += 1

            oNode = oReply.SelectSingleNode("Message/Data/Check")
            lResponseID = CLng(oNode.Attributes("ChkID").Value)
            If lMessageID <> lResponseID Then
                Log.Write("Different Check ID in receipt response: " & lMessageID & "/" & lResponseID, iTerminalID)
                Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN, GetTextByEnum(eMessages.CheckIDMismatch, sLoginFormat)))
            End If

            oData = New BER_TLV

            ' A reply without NewAmount gives a status one below SERVER_ERRORS_BEGIN, without
            ' text.
            If oNode.Attributes("NewAmount") Is Nothing Then Return (New MTMSResponse(MTMSStatus.SERVER_ERRORS_BEGIN - 1))

            ' The check is found again by long ID. ConfirmAmountZero records a zero amount for
            ' Command_CheckPayment and Command_Pay. Amount stores the POS value before the cap
            ' below.
            oCheck = GetCheckByLongID(lMessageID)
            iNewAmount = CInt(oNode.Attributes("NewAmount").Value)
            If Not oCheck Is Nothing Then oCheck.ConfirmAmountZero = (iNewAmount = 0)
            If Not oCheck Is Nothing Then oCheck.Amount = iNewAmount

            ' With amount due 1000 and NewAmount 1200, the terminal gets 1000. With amount due 0,
            ' as sent by Command_GetTotalPed2, 1200 passes through unchanged.
            If iAmountDue <> 0 AndAlso iAmountDue < iNewAmount Then iNewAmount = iAmountDue

            oData.WriteTAG("81", Int2Bytes(iNewAmount))
            If Not oNode.Attributes("Continue") Is Nothing Then
                ' The Continue attribute must be a number from 0 to 255, or CByte throws and the
                ' command fails.
                oData.WriteTAG("9F994F", Byte2Bytes(CByte(oNode.Attributes("Continue").Value)))
            End If
            If Not oNode.Attributes("InfoText") Is Nothing Then
                ' InfoText passes through Str2EFT and then MultilineStr2Eft, giving up to four
                ' rows of at most 16 characters followed by a zero byte.
                oData.WriteTAG("9F9951", MultilineStr2Eft(Str2EFT(oNode.Attributes("InfoText").Value)))
            End If

            oData.MessageGet(oNewData)

            Return (New MTMSResponse(MTMSStatus.OK_0, oNewData))

        Catch
            Log.AppError("Command_ChangeAmountRequest")
            Return (MTMSResponse.Status_FAILED)
        End Try

    End Function

    ''' <summary>
    ''' Every POS request goes through here. It is redirected to PosServerAppId with this
    ''' application's ID as sender. Non-OK results are counted and logged, and successful ones are
    ''' timed. There is no Try, so an exception here surfaces in the calling handler's Catch.
    ''' </summary>
    Private Function SendReceive(ByVal oCommand As IMTMSCommand) As IMTMSResponse

        oStats.SendRequest += 1
        Dim dSend As DateTime = Now

        Dim oResponse As IMTMSResponse
        RaiseEvent CommandRedirect(Setting.PosServerAppId, Setting.ApplicationID, 0, oCommand, oResponse)

        If oResponse.Status <> MTMSStatus.OK_0 Then
            oStats.ReceiveResponseFailed += 1
            Log.Write("SendReceive Status=" & oResponse.Status.ToString)
        Else
            AddReceiveTime(dSend, Now)
        End If

        Return (oResponse)

    End Function

    Private Function Command_RequestParamsFromTMS() As IMTMSResponse

        Try

            If GetParamsFromTMS() Then Return (MTMSResponse.Status_OK)

            Return (MTMSResponse.Status_FAILED)

        Catch
            Log.AppError("Command_RequestParamsFromTMS")
            Return (MTMSResponse.Status_FAILED)
        End Try

    End Function

    ''' <summary>
    ''' The data must be exactly 4 bytes holding an application ID. Only this instance's own ID gets
    ''' an answer, and the list holds one entry, the LanguageXML file name.
    ''' </summary>
    Private Function Command_QueryParameterFileList(ByVal sData As Byte()) As IMTMSResponse

        Try

            If sData Is Nothing OrElse sData.Length <> 4 Then Return (MTMSResponse.Status_InvalidParameter)

            Dim iApplicationID = Bytes2Int(sData)
            Dim oArray As New ByteArray

            If iApplicationID = Setting.ApplicationID Then
                oArray.AppendVar(Setting.LanguageXML)
            Else
                Return (MTMSResponse.Status_NotAvailable)
            End If

            Return (New MTMSResponse(MTMSStatus.OK_0, oArray.ArrayGet))

        Catch
            Log.AppError("Command_QueryParameterFilelist")
            Return (MTMSResponse.Status_FAILED)
        End Try

    End Function

    ''' <summary>
    ''' The data holds an application ID, a file name and the file content, read in sequence from
    ''' the shared position iPos. Only the own application ID and the LanguageXML name are accepted.
    ''' </summary>
    Private Function Command_WriteParameterFile(ByRef sData As Byte()) As IMTMSResponse

        Try

            Dim iPos As Integer
            Dim oArray As New ByteArray(sData)
            Dim iApplicationID As Integer = oArray.ValueInt(iPos, True)
            Dim sFilename = oArray.ValueVarString(iPos, True)
            Dim sParameter As Byte() = oArray.ValueVarBytes(iPos, True)

            If iApplicationID = ApplicationID Then

                Select Case sFilename
                    Case Setting.LanguageXML
                        ' The XML is parsed before anything is stored, so a bad file leaves both
                        ' memory and disk unchanged. The messages are replaced before the file is
                        ' written, so a failed write returns Status_FAILED while the new texts are
                        ' already in use.
                        Dim oLanguage = LoadMessages(Bytes2String(sParameter))
                        If (oLanguage Is Nothing) Then Return (MTMSResponse.Status_FAILED)
                        arrMessages = oLanguage
                        If FileWrite(Setting.ApplicationFolder & Setting.LanguageXML, sParameter) Then
                            Return (MTMSResponse.Status_OK)
                        Else
                            Return (MTMSResponse.Status_FAILED)
                        End If
                    Case Else : Return (MTMSResponse.Status_InvalidParameter)
                End Select

            Else

                Return (MTMSResponse.Status_NotAvailable)

            End If

        Catch
            Log.AppError("Command_WriteParameterFile")
            Return (MTMSResponse.Status_FAILED)
        End Try

    End Function

    ''' <summary>
    ''' The update-permission commands always answer OK and only write a debug log line.
    ''' QueryClients always answers Status_NotAvailable.
    ''' </summary>
    Private Function Command_AllowParameterUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowParameterUpdate")
            Return (MTMSResponse.Status_OK)
        Catch
            Log.AppError("Command_AllowParameterUpdate")
            Return (MTMSResponse.Status_FAILED)
        End Try
    End Function

    Private Function Command_AllowProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowProgramUpdate")
            Return (MTMSResponse.Status_OK)
        Catch
            Log.AppError("Command_AllowProgramUpdate")
            Return (MTMSResponse.Status_FAILED)
        End Try
    End Function

    Private Function Command_BeginProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("BeginProgramUpdate")
            Return (MTMSResponse.Status_OK)
        Catch
            Log.AppError("Command_BeginProgramUpdate")
            Return (MTMSResponse.Status_FAILED)
        End Try
    End Function

    Private Function Command_QueryClients() As IMTMSResponse
        Try
            Log.Debug("QueryClients")
            Return (MTMSResponse.Status_NotAvailable)
        Catch
            Log.AppError("Command_QueryClients")
            Return (MTMSResponse.Status_FAILED)
        End Try
    End Function

#End Region

	Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
	End Sub

    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements IApplication.AddClient
        ' Not a client supporting application
        Return False
    End Function

	Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
	End Sub

    ''' <summary>
    ''' bApplicationRunning is set first so that Command accepts work at once. The results of
    ''' RegisterMTMSUpdate and CheckFiles are not checked, so start reports True even if both fail.
    ''' A missing language file is left to RequestJobs, which then queues job 1.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart

        Try
            bApplicationRunning = True
            Log.Write("Start " & Name)
            RegisterMTMSUpdate()
            CheckFiles()
            Return (True)
        Catch
            Log.AppError("ServerStart")
            Return (False)
        End Try

	End Function

	''' <summary>
	''' Removes every tracked check, so short IDs handed to terminals before the stop no longer
	''' resolve. The CountClass counter is not reset, so new short IDs continue from where they
	''' were.
	''' </summary>
	Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Try
            bApplicationRunning = False
            Log.Write("Stop " & Name)

            For Each oCheck As Check In arrChecks
                arrChecks.Remove(oCheck)
            Next

            Return (True)
        Catch
            Log.AppError("ServerStop")
            Return (False)
        End Try
	End Function


#Region "Helper Functions"

    ''' <summary>
    ''' Splits text into at most four rows joined by linefeeds and ends it with a zero byte. A row
    ''' ends after the first space found from position 6 on, if that space lies at position 7 to 16;
    ''' otherwise the row is cut at 16 characters. "Your new total is 25 EUR" gives "Your new " and
    ''' then "total is 25 EUR".
    ''' </summary>
    Private Function MultilineStr2Eft(ByVal sMessage As String) As Byte()

        If sMessage Is Nothing OrElse sMessage.Length = 0 Then Return (Nothing)

        Dim iLength As Integer = 6
        Dim iRowLength As Integer = 16
        Dim iRow As Integer
        Dim oResult As New UnsafeBufferAllocatedDynamic(4 * iRowLength)
        Dim iSpacePos = InStr(iLength, sMessage, " ")

        Do While iRow < 4
            If iRow > 0 Then oResult.Write(CByte(10)) ' Linefeed
            If iSpacePos > iLength And iSpacePos <= iRowLength Then
                oResult.Write(Mid(sMessage, 1, iSpacePos))
                sMessage = Mid(sMessage, iSpacePos + 1)
            Else
                oResult.Write(Mid(sMessage, 1, iRowLength))
                sMessage = Mid(sMessage, iRowLength + 1)
            End If
            iRow = iRow + 1
            iSpacePos = InStr(iLength, sMessage, " ")
            If sMessage.Length = 0 Then Exit Do
        Loop
        oResult.Write(CByte(0)) ' Terminate string
        Return oResult.Read

    End Function

    ''' <summary>
    ''' Appends Chr of each byte until the first zero byte. A missing or empty array gives "". When
    ''' the first byte is zero the function value is never assigned and comes back Nothing, which
    ''' the PAN checks handle with IsNot Nothing.
    ''' </summary>
    Private Shared Function GetNullTerminatedString(ByVal sData As Byte()) As String

        If sData Is Nothing OrElse sData.Length = 0 Then Return ("")

        For l As Integer = 0 To sData.Length - 1S
            If sData(l) = 0 Then Exit For
            GetNullTerminatedString = GetNullTerminatedString & Chr(sData(l))
        Next

    End Function

    ''' <summary>
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with XML entities; Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeAttribute(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ("")
        Return System.Security.SecurityElement.Escape(sValue)
    End Function

    ''' <summary>
    ''' Converts terminal receipt bytes into an XML element holding one ReceiptLine per
    ''' linefeed-ended line. Modifier bytes are dropped, some byte values become character
    ''' references, and XML special characters are escaped. Any exception gives "", so Pay is then
    ''' sent without that receipt.
    ''' </summary>
    Private Function CreateReceiptNode(ByVal sNode As String, ByVal sBytes As Byte()) As String

        Try

            If sBytes Is Nothing OrElse sBytes.Length = 0 Then Return ("")

            Dim sbuilder As New Text.StringBuilder
            Dim bInLine As Boolean

            sbuilder.Append("       <" & sNode & ">" & vbNewLine)

            For l As Integer = 0 To sBytes.Length - 1S

                ' Values 1, 12, 14, 15, 18 and 20 are each dropped, since VB cases do not fall
                ' through. Value 27 also skips the byte that follows it.
                Select Case sBytes(l)
                    Case 1 ' Modifiers
                    Case 12
                    Case 14
                    Case 15
                    Case 18
                    Case 20
                    Case 27
                        l = l + 1
                    Case 93
                        sbuilder.Append("&#197;")
                    Case 91
                        ' Some byte values map to character references chosen by CountryCode.
                        ' Codes 578 and 208 select one set, and any other code, including the
                        ' default 246, selects the other.
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then sbuilder.Append("&#198;") Else sbuilder.Append("&#196;")
                    Case 92
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then sbuilder.Append("&#216;") Else sbuilder.Append("&#214;")
                    Case 125
                        sbuilder.Append("&#229;")
                    Case 123
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then sbuilder.Append("&#230;") Else sbuilder.Append("&#228;")
                    Case 124
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then sbuilder.Append("&#248;") Else sbuilder.Append("&#246;")
                    Case 127
                        sbuilder.Append("&#8364;")
                    Case 38
                        sbuilder.Append("&amp;")
                    Case 34
                        sbuilder.Append("&quot;")
                    Case 60
                        sbuilder.Append("&lt;")
                    Case 62
                        sbuilder.Append("&gt;")
                    Case 37 ' Percent
                        sbuilder.Append("&#37;")
                    Case 0 ' Terminate
                    ' A linefeed closes the open line. A linefeed with no open line yields an
                    ' empty ReceiptLine only when CreateEmptyReceiptLines is set.
                    Case 10
                        If bInLine Then
                            sbuilder.Append("</ReceiptLine>" & vbNewLine)
                        ElseIf Setting.CreateEmptyReceiptLines Then
                            sbuilder.Append("           <ReceiptLine></ReceiptLine>" & vbNewLine)
                        End If
                        bInLine = False
                    Case Else
                        If bInLine Then
                            ' Other bytes are appended with Chr, and the first of them opens a new
                            ' ReceiptLine.
                            sbuilder.Append(Chr(sBytes(l)))
                        Else
                            sbuilder.Append("           <ReceiptLine>" & Chr(sBytes(l)))
                            bInLine = True
                        End If
                End Select
            Next

            sbuilder.Append("       </" & sNode & ">" & vbNewLine)

            Return (sbuilder.ToString)

        Catch
            Log.AppError("CreateReceiptNode")
            Return ("")
        End Try

    End Function

    ''' <summary>
    ''' Accepts a non-numeric login only if its LRC check passes and one of the card formats enabled
    ''' in CheckCashierCards matches. On success sloginData is rewritten to the extracted number.
    ''' The LRC result goes back through bLRCOK so that Command can pick the error text.
    ''' </summary>
    Private Function IsSupportedCashierCard(ByRef sloginData As String, ByRef bLRCOK As String) As Boolean

        bLRCOK = CStr(LRCCheck(sloginData))

        ' Check trackCard
        If bLRCOK AndAlso (Setting.CheckCashierCards And &H1) Then
            ' Track format: the first character and the last two are removed. ";1234567?X" gives
            ' "1234567", which is accepted because it is numeric and shorter than 10 characters.
            Dim sShortLoginId As String = Mid(sloginData, 2, sloginData.Length - 3)
            If sShortLoginId.Length < 10 AndAlso (IsNumeric(sShortLoginId)) Then
                sloginData = sShortLoginId
                Return True
            End If
        End If

        ' Check MagMaxiCard
        If bLRCOK AndAlso (Setting.CheckCashierCards And &H2) Then
            Dim sMagMaxiCardID As String = sloginData
            ' The second format takes the CutString result, drops its first character and requires
            ' 16 digits starting with the fixed 8-digit prefix.
            sMagMaxiCardID = Mid(CutString(sMagMaxiCardID, "D"), 2)
            If sMagMaxiCardID.Length = 16 AndAlso (IsNumeric(sMagMaxiCardID)) AndAlso (Left(sMagMaxiCardID, 8) = "60091705") Then
                sloginData = sMagMaxiCardID
                Return True
            End If
        End If

        Log.Write("Not supported cashiercard")
        Return False

    End Function

    ''' <summary>
    ''' Each character is converted with HalfHex2Byte, and all values except the last are XOR-ed
    ''' together. The result, with its top bit set when the counted bits are odd, must equal the
    ''' last value.
    ''' </summary>
    Private Function LRCCheck(ByVal sData As String) As Boolean

        Dim bSum As Byte
        Dim bData(sData.Length - 1) As Byte
        For i As Integer = 0 To sData.Length - 1I
            bData(i) = HalfHex2Byte(sData.Chars(i))
            If i < sData.Length - 1 Then bSum = bSum Xor bData(i)
        Next

        Dim bOneBits As Integer
        For j As Integer = 0 To 7

            If (2 ^ j) And bSum > 0 Then bOneBits = bOneBits + 1

        Next
        If bOneBits Mod 2 > 0 Then bSum = bSum Or &H80

        If bSum <> bData(UBound(bData)) Then
            Log.Write("LRC Check failed")
            Return False
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Redirects command 5 to application 2 with ApplicationID, 5000 and 1 appended; 5000 is the
    ''' code Command handles as the parameter file list query. Any result other than OK is logged
    ''' and gives False.
    ''' </summary>
    Private Function RegisterMTMSUpdate() As Boolean

        Try

            Dim oCommand As ByteArray
            Dim oResponse As IMTMSResponse

            oCommand = New ByteArray
            oCommand.Append(Setting.ApplicationID)
            oCommand.Append(5000) ' Query parameterfilelist
            oCommand.Append(1)
            RaiseEvent CommandRedirect(2, ApplicationID, 0, New MTMSCommand(5, oCommand.ArrayGet), oResponse)

            If (oResponse.Status = MTMSStatus.OK_0) Then
                Return (True)
            Else
                Log.Write("MTMS update registration failed")
                Return (False)
            End If

        Catch
            Log.AppError("RegisterMTMSUpdate")
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Redirects command 7 to application 2 with this ApplicationID. Only the status is checked;
    ''' the language texts arrive separately through commands 5001 or 5008. Failures are counted in
    ''' GetParamsFailed.
    ''' </summary>
    Private Function GetParamsFromTMS() As Boolean

        Try

            Dim oCommand As New MTMSCommand(7, Int2Bytes(Setting.ApplicationID)) ' Update paramfiles
            Dim oResponse As IMTMSResponse

            RaiseEvent CommandRedirect(2, Setting.ApplicationID, 0, oCommand, oResponse)

            If (oResponse.Status = MTMSStatus.OK_0) Then
                Return (True)
            Else
                Log.Write("Failed to get params form TMS")
                oStats.GetParamsFailed += 1
                Return (False)
            End If

        Catch
            oStats.GetParamsFailed += 1
            Log.AppError("GetParamsFromTMS")
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Creates ApplicationFolder if needed and seeds Language.xml from "&lt;default
    ''' id&gt;_Language.xml" in the base directory, but only when no copy exists yet. It returns
    ''' True whenever the file exists, even if LoadMessages rejects it and arrMessages becomes
    ''' Nothing.
    ''' </summary>
    Private Function CheckFiles() As Boolean

        Try

            If Not System.IO.Directory.Exists(Setting.ApplicationFolder) Then System.IO.Directory.CreateDirectory(Setting.ApplicationFolder)

            ' Create language if not exists
            If Not System.IO.File.Exists((Setting.ApplicationFolder & "Language.xml")) Then
                If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & iDefaultApplicationID & "_Language.xml") Then
                    System.IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & iDefaultApplicationID & "_Language.xml", Setting.ApplicationFolder & "Language.xml")
                End If
            End If

            If System.IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
                arrMessages = LoadMessages(FileRead(Setting.ApplicationFolder & "Language.xml"))
                Return (True)
            Else
                Log.Write("Failed to load messages")
                Return (False)
            End If

        Catch
            Log.AppError("CheckFiles")
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Builds a new collection from a &lt;Messages&gt; root. Each message child with a Language
    ''' attribute must also have Id and Value. A version mismatch is only logged, but a missing
    ''' ApplicationVersion attribute throws and gives Nothing. An empty result also gives Nothing,
    ''' and every failure is counted.
    ''' </summary>
    Private Function LoadMessages(ByVal sXML As String) As SafeCollection

        Try

            Dim oNodeChild, oNodeMessages As XmlNode
            Dim arrTempMessages As SafeCollection

            Dim oXml As New XmlDocument
            Try
                oXml.XmlResolver = Nothing
                oXml.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                oStats.LoadMessagesFailed += 1
                Return (Nothing)
            End Try

            arrTempMessages = New SafeCollection
            oNodeMessages = oXml.SelectSingleNode("Messages")
            If (oNodeMessages Is Nothing) Then
                Log.Write("LoadMessages: Messages not found")
                oStats.LoadMessagesFailed += 1
                Return (Nothing)
            ElseIf (oNodeMessages.Attributes("ApplicationVersion").Value <> GetAssemplyVersion) Then
                Log.Write("Differerence in parameter and assembly version.")
            End If

            For Each oNodeChild In oNodeMessages.ChildNodes
                Select Case LCase(oNodeChild.Name)

                    Case "#comment" ' Comments are ignored
                    Case "message"

                        Dim oLine As New Message
                        If Not (oNodeChild.Attributes("Language") Is Nothing) Then
                            oLine.ID = CInt(oNodeChild.Attributes("Id").Value)
                            oLine.Language = oNodeChild.Attributes("Language").Value
                            oLine.Value = oNodeChild.Attributes("Value").Value
                            arrTempMessages.Add(oLine)
                        End If

                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNodeChild.Name)

                End Select
            Next

            If arrTempMessages.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return (arrTempMessages)
            Else
                Log.Write("No messages in language xml")
                oStats.LoadMessagesFailed += 1
                Return (Nothing)
            End If

        Catch
            Log.AppError("LoadMessages")
            oStats.LoadMessagesFailed += 1
            Return (Nothing)
        End Try
    End Function

    Private Shared Function GetAssemplyVersion() As String

        ' Major part followed by the minor part passed through TeeLoppuMerkki with "0" and 2.
        ' LoadMessages compares the result with ApplicationVersion.
        GetAssemplyVersion = GetVersionInfo(GetExecutingAssembly.Location).FileMajorPart & TeeLoppuMerkki(Str(GetVersionInfo(GetExecutingAssembly.Location).FileMinorPart), "0", 2)

    End Function

    ''' <summary>
    ''' Each byte gives two decimal digits, high nibble then low nibble. For example, 00 00 00 00 12
    ''' 34 read with iByteCnt 6 gives 1234. The array must hold at least iByteCnt bytes after the
    ''' trimming above, otherwise indexing throws; Nothing gives 0.
    ''' </summary>
    Private Shared Function BCD2Long(ByVal sBCD As Byte(), ByVal iByteCnt As Integer) As Long

        If (sBCD Is Nothing) Then Return 0
        If sBCD.Length > 8 Then sBCD = GetBytes(sBCD, 8, sBCD.Length - 8)

        Dim iPos As Integer
        For iPos = 0 To (iByteCnt - 1)
            BCD2Long = (BCD2Long * 100) + (sBCD(iPos) \ 16) * 10 + (sBCD(iPos) Mod 16)
        Next

    End Function

    Private Shared Function Long2BDCBytes(ByVal lLong As Long) As Byte()
        Dim sTemp As String = CStr(lLong)
        ' The decimal digits of lLong pass through TeeAlkuNolla with 16 and are then read by
        ' Hex2Bytes, so each decimal digit lands in one nibble.
        Long2BDCBytes = Hex2Bytes(TeeAlkuNolla(sTemp, 16))
    End Function

    ''' <summary>
    ''' Linear search on the short ID that terminals use. A match refreshes LastActivity, keeping
    ''' the check from cleanup. No match logs a debug line and returns Nothing.
    ''' </summary>
    Private Function GetCheckByShortID(ByVal lID As Long) As Check
        For Each oCheck As Check In arrChecks
            If oCheck.ChkID = lID Then
                oCheck.LastActivity = Now
                Return oCheck
            End If
        Next
        Log.Debug("Check not found - ID: " & lID)
    End Function

    ''' <summary>
    ''' Same search on the POS's long ID, with the same LastActivity refresh and Nothing when
    ''' absent.
    ''' </summary>
    Private Function GetCheckByLongID(ByVal lID As Long) As Check
        For Each oCheck As Check In arrChecks
            If oCheck.LongChkID = lID Then
                oCheck.LastActivity = Now
                Return oCheck
            End If
        Next
        Log.Debug("Check not found - ID: " & lID)
    End Function


    'Get message text by enum and language from message array
    Private Function GetTextByEnum(ByVal eMsg As eMessages, ByVal LangName As String) As String
        ' Without a matching message, the enum name is returned as the text, so a missing
        ' CheckNotFound entry yields "CheckNotFound".
        Try
            Dim oMsg As Message = GetMessageByIDAndLang(eMsg, LangName)
            If oMsg Is Nothing Then
                Return [Enum].GetName(GetType(eMessages), eMsg)
            End If
            Return oMsg.Value
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Matches on ID alone, so the first message with that ID wins whatever its language.
    ''' </summary>
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        If arrMessages Is Nothing Then Return Nothing
        For Each oMsg As Message In arrMessages
            If ID = oMsg.ID Then Return oMsg
        Next
        Log.Write("Message ID " & ID & " not found.")
        Return Nothing
    End Function

    ''' <summary>
    ''' The language must match exactly and case-sensitively. With duplicate entries, the first
    ''' loaded one wins.
    ''' </summary>
    Private Function GetMessageByIDAndLang(ByVal ID As Integer, ByVal LangName As String) As Message
        Try
            If arrMessages Is Nothing Then Return Nothing
            For Each oMsg As Message In arrMessages
                If ID = oMsg.ID AndAlso LangName = oMsg.Language Then Return oMsg
            Next
            Log.Write("Message ID " & ID & " with language code " & LangName & " not found.")
            Return Nothing
        Catch
            Log.AppError("GetMessageByIDAndLang")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Private classes"

    ''' <summary>
    ''' Configuration read and written by key through SettingBase and SettingWrite.
    ''' ApplicationFolder is fixed at creation from the default ID and does not follow later
    ''' ApplicationID changes. NoParamsRetry, CheckCleanInterval and CheckCleanTimeSpan are minutes;
    ''' by default idle checks go after 1440 minutes, and cleanup runs 15 minutes after it is
    ''' queued.
    ''' </summary>
    Private Class SettingPrivate : Inherits SettingBase

        Protected Friend MTMSID As Integer
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        Protected Friend ApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_" & iDefaultApplicationID & "\"
        Protected Friend LanguageXML As String = "Language.xml"
        Protected Friend PosServerAppId As Integer = iDefaultApplicationID
        Protected Friend NoParamsRetry As Integer = 15
        Protected Friend ReceiptTAG As String = "9F9931"
        ''' <summary>
        ''' Bit &amp;H1 enables the track format and bit &amp;H2 the second card format in
        ''' IsSupportedCashierCard; &amp;HFF enables both.
        ''' </summary>
        Protected Friend CheckCashierCards As Integer = &HFF
        Protected Friend PrintingOptions As Integer = &H2 ' Request on change, If TMS supports only
        Protected Friend BonusPrintingOptions As Integer = &H2 ' Request on change, If TMS supports only
        ''' <summary>
        ''' Used by command 90 and sent in the payment-start TLV; Command_CreatePayment casts it
        ''' with CByte.
        ''' </summary>
        Protected Friend ConfirmAmountOption As Integer = 0
        Protected Friend LoyaltyOption As Integer = &H4 ' Information
        Protected Friend ReceiptInResponse As Integer = 2
        Protected Friend BonusReceiptInResponse As Integer = 4
        ''' <summary>
        ''' Selects the character set used by CreateReceiptNode.
        ''' </summary>
        Protected Friend CountryCode As Integer = 246
        Protected Friend CheckCleanInterval As Integer = 1440
        Protected Friend CheckCleanTimeSpan As Integer = 15
        Protected Friend BreakOnChangeAmountFailure As Boolean = True
        Protected Friend CreateEmptyReceiptLines As Boolean = True
        Protected Friend ValidateAmountAfterRejected As Boolean = True
        Protected Friend Language As String = "en"

    End Class

    ''' <summary>
    ''' Counters exposed through the Stats property. Handlers add to them directly, with no locking.
    ''' </summary>
    Private Class StatsPrivate : Inherits StatBagBase

        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long
        Protected Friend SendRequest As Long
        Protected Friend ReceiveResponseUnder1Sec As Long
        Protected Friend ReceiveResponseUnder3Sec As Long
        Protected Friend ReceiveResponseUnder5Sec As Long
        Protected Friend ReceiveResponseOver5Sec As Long
        Protected Friend ReceiveResponseFailed As Long
        Protected Friend LoadMessagesFailed As Long
        Protected Friend GetParamsFailed As Long
        Protected Friend PaymentOK As Long
        Protected Friend PaymentDenied As Long
        Protected Friend Lock As Long
        Protected Friend LockFailed As Long
        Protected Friend UnLock As Long
        Protected Friend UnLockFailed As Long
        Protected Friend CheckNotFound As Long
        Protected Friend CheckCleaned As Long
        Protected Friend ConfirAmountZero As Long
        Protected Friend BonusRequest As Long
        Protected Friend ChangeAmount As Long

    End Class

    ''' <summary>
    ''' Its constructor raises a shared counter with Interlocked.Increment, and GetUniqueId reads
    ''' that counter for short check IDs.
    ''' </summary>
    Public Class CountClass

        Private Shared safeCount As Integer = 0
        Public Shared ReadOnly Property SafeInstanceCount() As Integer
            Get
                Return safeCount
            End Get
        End Property

        Sub New()
            Increment(safeCount)
        End Sub

    End Class

    ''' <summary>
    ''' One entry from the language file. Its ID matches an eMessages value, and Language is
    ''' compared with the language key the terminal sends.
    ''' </summary>
    Private Class Message
        Protected Friend ID As Integer
        Protected Friend Language As String
        Protected Friend Value As String
    End Class

    ''' <summary>
    ''' Values must equal the Id attributes in the language file. The names also serve as fallback
    ''' texts in GetTextByEnum.
    ''' </summary>
    Private Enum eMessages As Integer
        LoginTitle = 1
        CheckNotFound = 2
        NoChecks = 3
        NotNumeric = 4
        NotApproved = 5
        SendReceiveFailed = 6
        ResolveCheckFailed = 7
        CheckNotClosed = 8
        CheckIDMismatch = 9
        LRCFailed = 10
    End Enum

    ''' <summary>
    ''' One POS check. ChkID is the short ID given to terminals, and LongChkID is the ID used with
    ''' the POS. The flags carry state between commands: ValidateAmount for command 22,
    ''' ConfirmAmountZero for payment, AmountDueReceived for 82, and Closed, ChangeAmount and the
    ''' bonus fields for 80 and 81.
    ''' </summary>
    Private Class Check
        Protected Friend ChkID As Long
        Protected Friend LongChkID As Long
        Protected Friend Amount As Integer
        Protected Friend ValidateAmount As Boolean
        Protected Friend ConfirmAmountZero As Boolean
        Protected Friend AmountDueReceived As Boolean
        Protected Friend ChangeAmount As Integer
        Protected Friend BonusAmount As Integer
        Protected Friend BAN As String
        Protected Friend BANExpiryDate As String
        Private byTransactionType As Byte
        Protected Friend ReceiptNro As String
        Protected Friend Closed As Boolean
        Protected Friend BonusReversed As Boolean
        Protected Friend LastActivity As DateTime = Now

        ''' <summary>
        ''' Any non-zero value is stored as 5 and reads back as 1. Setting 3 therefore stores 5,
        ''' TransactionType returns 1, and GetData sends the stored 5.
        ''' </summary>
        Public Property TransactionType() As Integer
            Get
                If byTransactionType <> 0 Then Return 1 Else Return 0
            End Get
            Set(ByVal iValue As Integer)
                If (iValue <> 0) Then byTransactionType = 5 Else byTransactionType = 0
            End Set
        End Property

        ''' <summary>
        ''' Writes the payment-start TLV: raw transaction type, amount, the cut BCD short ID and the
        ''' four options, plus the receipt number under sReceiptTAG.
        ''' </summary>
        Public Function GetData(ByVal sReceiptTAG As String, ByVal PrintingOptions As Byte, ByVal ConfirmAmountOption As Byte, ByVal LoyaltyOption As Byte, ByVal ReceiptInResponse As Byte) As Byte()
            Dim oBertlv As New BER_TLV
            oBertlv.WriteTAG("9F9901", Byte2Bytes(Me.byTransactionType))
            oBertlv.WriteTAG("81", Int2Bytes(Me.Amount))
            oBertlv.WriteTAG("9F997F", GetBytes(PosServer.Long2BDCBytes(ChkID), 6, 2)) ' Chk ID 6 bytes, limit 3 bytes in BCD format
            oBertlv.WriteTAG("9F9948", Byte2Bytes(ConfirmAmountOption))
            oBertlv.WriteTAG("9F9908", Byte2Bytes(LoyaltyOption))
            oBertlv.WriteTAG("9F9905", Byte2Bytes(PrintingOptions))
            oBertlv.WriteTAG("9F9906", Byte2Bytes(ReceiptInResponse))
            ' The receipt number is sent as an integer, and only when it is non-empty and numeric.
            If Me.ReceiptNro.Length > 0 AndAlso IsNumeric(Me.ReceiptNro) Then oBertlv.WriteTAG(sReceiptTAG, Int2Bytes(CInt(Me.ReceiptNro)))
            Dim data As Byte()
            oBertlv.MessageGet(data)
            GetData = data
        End Function

        ''' <summary>
        ''' Returns Nothing when no BAN is known or the bonus was reversed. Otherwise transaction
        ''' type 0 is sent as 10 and type 1 as 12, together with bonus amount, BAN, short ID and
        ''' options.
        ''' </summary>
        Public Function GetBonusData(ByVal sReceiptTAG As String, ByVal PrintingOptions As Byte, ByVal ReceiptInResponse As Byte) As Byte()
            If Me.BAN Is Nothing OrElse Me.BonusReversed Then Return Nothing
            Dim oBertlv As New BER_TLV
            oBertlv.WriteTAG("81", Int2Bytes(Me.BonusAmount))
            Select Case Me.TransactionType
                Case 0 : oBertlv.WriteTAG("9F9901", Byte2Bytes(10))
                Case 1 : oBertlv.WriteTAG("9F9901", Byte2Bytes(12))
                Case Else : Return Nothing
            End Select
            If Me.ReceiptNro.Length > 0 AndAlso IsNumeric(Me.ReceiptNro) Then oBertlv.WriteTAG(sReceiptTAG, Int2Bytes(CInt(Me.ReceiptNro)))
            oBertlv.WriteTAG("9F990E", String2Bytes(Me.BAN))
            oBertlv.WriteTAG("9F997F", GetBytes(PosServer.Long2BDCBytes(ChkID), 6, 2)) ' Chk ID 6 bytes, limit 3 bytes in BCD format
            oBertlv.WriteTAG("9F9905", Byte2Bytes(PrintingOptions))
            oBertlv.WriteTAG("9F9906", Byte2Bytes(ReceiptInResponse))
            If Me.BANExpiryDate IsNot Nothing AndAlso Me.BANExpiryDate.Length > 0 Then oBertlv.WriteTAG("9F9919", String2Bytes(Me.BANExpiryDate))
            Dim data As Byte()
            oBertlv.MessageGet(data)
            Return data
        End Function

    End Class

#End Region

End Class
#End Region
