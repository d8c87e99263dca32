#Region " IMPORTS"

Imports System
Imports System.Threading
Imports System.Text

Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo


#End Region

Partial Public Class TerminalManager
  Implements IApplication
  Implements IStatProvider
  Implements ISettingsProvider
  Implements ISettings
  Implements ISchedulerClient


#Region " CONSTANTS"

  ''' <summary>
  ''' Built once per process from the assembly file version. For example, file version 3.2 gives
  ''' "Application Terminal Manager v3.2".
  ''' </summary>
  Private Shared ReadOnly sLongName As String = _
  "Application Terminal Manager v" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & "." & _
  FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart

  Private Const iDefaultApplicationID As Integer = 20700
  Private Const sDefaultShortName As String = "AppTermManager"

#End Region

  'Implement the CommandConnection events to satisfy the IApplication interface
  Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection
  Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse
  Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect

  Private ReadOnly Log As New LogWriter("AppTermManager.Application", sDefaultShortName)
  Private ReadOnly arrTerminals As New SafeCollection
  Private WithEvents oScript As Script
  Private ReadOnly Setting As New SettingPrivate
  Private ReadOnly oStats As New StatsPrivate()
  Private bParamsScheduled As Boolean = False   'Used to determine if a scheduler job has been established to collect parameters from the TMS if necessary
  Private iJobAddMinutes As Integer = 1         'Determines how many minutes into the future to retry getting application parameters after a failure

  Public Event ScheduleJob As ISchedulerClient.ScheduleJobEventHandler Implements ISchedulerClient.ScheduleJob

  Private bApplicationRunning As Boolean = False
  Private ScriptMessages(,) As String

  Public Sub New()

  End Sub

#Region " SETTINGS"
  'Implements the minimum required interface methods for read/write setting access

  Private Overloads Function List() As String() Implements ISettings.List
    Return Setting.List
  End Function

  'Settings for the application
  Private Overloads Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
    Try
      ' Matching is case-insensitive. These four keys are answered here, and every other key is
      ' passed to Setting.Read. An exception returns Nothing.
      Select Case LCase(sSetting)
        Case "shortname"
          Return Log.ShortName
        Case "running"
          Return bApplicationRunning
        Case "applicationid"
          Return ApplicationID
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

  'Write setting values
  Private Overloads Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
    Try
      ' DebugMode is set on both Setting and Log so they stay in step. ApplicationID goes through
      ' the property so the log short name follows it. An exception, such as a value CBool or CInt
      ' cannot convert, returns False.
      Select Case LCase(sSetting)
        Case "debugmode"
          Setting.DebugMode = CBool(oValue)
          Log.DebugMode = CBool(oValue)
        Case "log"
          Log.TargetLog = oValue
        Case "applicationid"
          ApplicationID = CInt(oValue)
        Case Else
          Return Setting.Write(sSetting, oValue)

      End Select
      Return True

    Catch
      Log.AppError("SettingWrite")
      Return False

    End Try
  End Function

  Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
    Get
      ' This class implements ISettings itself.
      Return Me
    End Get
  End Property

#End Region

#Region " STATS"
  'Implement the IStatProvider interface for statistic access
  Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
    Get
      Return oStats
    End Get
  End Property

  Private Function Stats2String() As String
    Dim Result As String

    ' Log statistics are collected outside the Try, so a failure while listing terminals still
    ' returns them.
    Result = Log.Stats.StatString("Log.")

    Try
      Result &= GetTerminalInfo()

      Return Result
    Catch
      Log.AppError("Stats2String")
      Return Result
    End Try

  End Function
#End Region

#Region " GENERAL"

  ''' <summary>
  ''' Output is "TerminalCount=N" followed by one line per terminal. On an exception the function
  ''' returns Nothing, which Stats2String appends as empty text.
  ''' </summary>
  Private Function GetTerminalInfo() As String
    Try
      Dim oTerminal As Terminal
      Dim oText As New System.Text.StringBuilder
      Dim iCount As Integer

      If arrTerminals Is Nothing Then
        iCount = 0
      Else
        iCount = arrTerminals.Count
      End If

      oText.Append("TerminalCount=" & iCount & vbCrLf)

      If iCount = 0 Then
        Return oText.ToString
      End If

      'Add all the configured terminals
      For Each oTerminal In arrTerminals
        oText.Append(oTerminal.GetInfo & vbCrLf)
      Next oTerminal

      Return oText.ToString

    Catch
      Log.AppError("GetTerminalInfo")

    End Try
  End Function

  ''' <summary>
  ''' Only job 1 is handled. Unknown job IDs and exceptions return False.
  ''' </summary>
  Public Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean Implements ISchedulerClient.ExecuteJob
    Dim bResult As Boolean

    Try
      Select Case oJob.JobID
        Case 1    'Job to request application parameters from the TMS
          bResult = GetParamsFromTMS()
          ' The flag is cleared after the attempt whether or not it succeeded, so the next
          ' RequestJobs call can schedule another try if the script is still missing.
          bParamsScheduled = False            'Job is complete
          ' The first retry uses the initial value of 1 minute. Every later retry is NoParamsRetry
          ' minutes after the RequestJobs call that schedules it.
          iJobAddMinutes = Setting.NoParamsRetry  'Resets the add minutes
          Return bResult

        Case Else
          Log.Write("Unknown job ID: " & oJob.JobID)
      End Select

    Catch
      Return False

    End Try
  End Function

  'Must implement RequestJobs to ensure we have the latest copy of our application parameters if necessary from the TMS
  Public Function RequestJobs(ByVal oNextRequest As Date) As Boolean Implements ISchedulerClient.RequestJobs
    Try
      'Check if the application is running
      If Not bApplicationRunning Then Return False

      'Check to see if we are missing parameters from the TMS
      If oScript Is Nothing And Not bParamsScheduled Then
        Log.Write("No valid script file - scheduling parameter request from MTMS to " & Now.AddMinutes(iJobAddMinutes))
        RaiseEvent ScheduleJob(New SchedulerJob(Me, 1, Now.AddMinutes(iJobAddMinutes), Nothing))
        bParamsScheduled = True
      End If

      Return True

    Catch
      Log.AppError("RequestJobs")
      Return False

    End Try
  End Function

#Region " ISCHEDULERCLIENT"
#End Region

#Region " IAPPLICATION"

  'Access reading/writing the application ID directly through the IApplication interface
  Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
    Get
      Return Setting.ApplicationID
    End Get
    Set(ByVal iValue As Integer)
      Setting.ApplicationID = iValue
      ' The default ID 20700 logs as "AppTermManager". Any other ID is appended to the name, so
      ' 20701 logs as "AppTermManager.20701".
      If Setting.ApplicationID = iDefaultApplicationID Then
        Log.ShortName = sDefaultShortName
      Else
        Log.ShortName = "AppTermManager." & Setting.ApplicationID
      End If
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

  Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
    Try
      'Check to see if the application is running
      If Not bApplicationRunning Then Return MTMSResponse.Status_NotAvailable

      'Log the incoming command for debugging
      If Setting.DebugMode Then Log.Write(oCommand.DebugMessage)
      oStats.Command += 1

      'Call specific routine based on the command
      Select Case oCommand.Command
        Case 1  'Hello
          Return Command1_Hello(oCommand.Data)

        Case 2  'Terminal Response
          Return Command2_TerminalResponse(oCommand.Data)

        ' Select Case takes the first matching case, so if this configured code equals 1 or 2 the
        ' fixed handlers above win, and if it equals any fixed code below, this handler wins.
        Case Setting.TerminalBonusRequest  'Terminal sends a BonusRequest
          Return Command_ProcessTerminalBonusRequest(oCommand.Data)

        ' 370006 is routed here regardless of the configured change amount code.
        Case Setting.TerminalChangeAmountRequest, 370006  'Terminal sends change amount request to Acceptor
          Return Command_ProcessTerminalConfirmAmountRequest(oCommand.Data)

        Case 100 'TMS Request
          Return Command_RequestParamsFromTMS()

        Case 5000  'Query Parameter Filelist
          Return Command_QueryParameterFileList(oCommand.Data)

        Case 5001      'Write a parameter file
          Return Command_WriteParameterFile(oCommand.Data)

        Case 5002   'Allow Parameter Update
          Return Command_AllowParameterUpdate()

        Case 5003   'Allow Program Update
          Return Command_AllowProgramUpdate()

        Case 5004   'Begin Program Update
          Return Command_BeginProgramUpdate()

        Case 5005   'Query Clients
          Return Command_QueryClients()

        Case 7000 'Request configuration information of application when application does not have disk access (e.g. needs to be configured by the TMS)
          Return Command_ConfigurationInfo()

        Case Else
          oStats.UnknownCommand += 1
          Log.Write("UnknownCommand: " & oCommand.Command, lConnectionID)
          Return MTMSResponse.Status_UnknownCommand 'Send a failure for an unknown command
      End Select

    Catch
      Log.AppError("Command", lConnectionID)
      Return MTMSResponse.Status_FAILED 'All commands should have a response, since this is a CommandConnection

    End Try
  End Function

  Private Function Command1_Hello(ByVal sData() As Byte) As IMTMSResponse
    Try
      Dim iTerminalMTMSID As Integer
      Dim oResponse As IMTMSResponse
      Dim iTimeout As Short
      Dim iMaxDelay As Short
      Dim oTerminal As Terminal
      Dim aData As ByteArray
      Dim n As Integer

      oStats.Hello += 1

      ' The Hello is counted even when it is refused because no script is loaded.
      If oScript Is Nothing Then Return ReturnFromError("No valid script")

      aData = New ByteArray(sData)
      ' Fields are read from position n, which starts at 0: Integer terminal ID, then Short
      ' timeout, then Short max delay.
      iTerminalMTMSID = aData.ValueInt(n, True)
      iTimeout = aData.ValueShort(n, True)
      iMaxDelay = aData.ValueShort(n, True)

      oTerminal = GetTerminalByMTMSID(iTerminalMTMSID)
      oResponse = WaitData(iTimeout, iMaxDelay, oTerminal)

      ' AndAlso keeps a response with no data from being measured. An oversized response is
      ' replaced by an error response.
      If (Not oResponse.Data Is Nothing) AndAlso oResponse.Data.Length > Setting.MaxPacketSize Then
        Log.Write("Maximum packet size exceeded: " & oResponse.Data.Length)
        Return ReturnFromError("Maximum response size exceeded")
      End If

      Return oResponse

    Catch
      Log.AppError("Command1_Hello")
      Return MTMSResponse.Status_FAILED

    End Try
  End Function

  Private Function Command2_TerminalResponse(ByVal sData() As Byte) As IMTMSResponse
    Try
      Dim iTerminalMTMSID As Integer
      Dim iTimeout As Integer
      Dim iMaxDelay As Integer
      Dim oResponse As MTMSResponse
      Dim oResponse2 As IMTMSResponse
      Dim oTerminal As Terminal
      Dim iStatus As Integer
      Dim iLen As Integer
      Dim n As Integer
      Dim aData As New ByteArray(sData)

      ' Layout: Integer terminal ID, Short timeout, Short max delay, Integer status, Integer
      ' length, then that many bytes of the terminal's response.
      iTerminalMTMSID = aData.ValueInt(n, True)
      iTimeout = aData.ValueShort(n, True)
      iMaxDelay = aData.ValueShort(n, True)
      oTerminal = GetTerminalByMTMSID(iTerminalMTMSID)
      iStatus = aData.ValueInt(n, True)
      iLen = aData.ValueInt(n, True)
      oResponse = New MTMSResponse(iStatus, aData.ValueBytes(n, iLen))

      'Timeout is dependent upon the original command, which in this case is a Hello command
      If oResponse Is Nothing Then Log.Write("No response packet in Terminal response.", iTerminalMTMSID)
      oResponse2 = WaitData(iTimeout, iMaxDelay, oResponse, oTerminal)
      If (Not oResponse2.Data Is Nothing) AndAlso oResponse2.Data.Length > Setting.MaxPacketSize Then
        Log.Write("Maximum packet size exceeded: " & oResponse2.Data.Length)
        Return ReturnFromError("Maximum response size exceeded")
      End If

      Return oResponse2

    Catch
      Log.AppError("Command2_TerminalResponse")
      Return MTMSResponse.Status_FAILED

    End Try
  End Function

  Private Function Command_ProcessTerminalConfirmAmountRequest(ByVal sData() As Byte) As IMTMSResponse
    Try
      Dim oData As New BER_TLV
      Dim oTerminal As Terminal
      Dim oResponse As IMTMSResponse
      Dim oCommand As MTMSCommand
      Dim oCommandInternal As Script.InternalCommand
      Dim oTLV As BER_TLV
      Dim aMsg() As Byte

      oData.MessagePut(sData)

      ' The terminal is looked up by the integer in tag 9F9924. With no script loaded, the call on
      ' oScript throws and the Catch returns Status_FAILED.
      oTerminal = GetTerminalByMTMSID(oData.ReadTAG_Integer("9F9924"))
      oCommandInternal = oScript.GetInternalCommandByName("ChangeAmount")

      ' Fails if the script defines no "ChangeAmount" internal command or no terminal matches the
      ' ID.
      If oCommandInternal Is Nothing OrElse oTerminal Is Nothing Then Return MTMSResponse.Status_FAILED

      oTLV = New BER_TLV
      If Setting.DebugMode Then Log.Debug(oCommandInternal.Description, oTerminal.MTMSID)
      ' Tags are single bytes taken from ETagValues. The original terminal message is carried
      ' unchanged in OriginalMessage.
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.ApplicationID), GeneralConvert.Int2Bytes(oTerminal.MTMSID))
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.ReturnCode), GeneralConvert.Short2Bytes(0))  'Start with OK - this will be replaced later
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.Command), GeneralConvert.Short2Bytes(371))   'the command used by the  device application
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.OriginalMessage), sData)
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.RestaurantID), GeneralConvert.Int2Bytes(oTerminal.Settings.Read("RVC")))
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.CashierID), GeneralConvert.String2Bytes(oTerminal.Settings.Read("CashierID")))

      oTLV.MessageGet(aMsg)
      oCommand = New MTMSCommand(oCommandInternal.Command, aMsg) 'Use the original code

      ' The response returned is whatever the redirect leaves in oResponse.
      RaiseEvent CommandRedirect(oCommandInternal.AppID, ApplicationID, 0, oCommand, oResponse)

      If Setting.DebugMode Then Log.Debug("Command_ProcessTerminalBonusRequest: Response status: " & oResponse.StatusName, oTerminal.MTMSID)
      Return oResponse

    Catch
      Log.AppError("Command_ProcessTerminalBonusRequest")
      Return MTMSResponse.Status_FAILED

    End Try
  End Function

  Private Function Command_ProcessTerminalBonusRequest(ByVal sData() As Byte) As IMTMSResponse
    Try
      Dim oData As New BER_TLV
      Dim oTerminal As Terminal
      Dim oResponse As IMTMSResponse
      Dim oCommand As MTMSCommand
      Dim oCommandInternal As Script.InternalCommand
      Dim oTLV As BER_TLV
      Dim aMsg() As Byte
      Dim sSubTotal As String
      Dim sTax As String

      oData.MessagePut(sData) 'Load the data buffer

      oTerminal = GetTerminalByMTMSID(oData.ReadTAG_Integer("9F9924"))
      oCommandInternal = oScript.GetInternalCommandByName("BonusRequest")

      If oCommandInternal Is Nothing OrElse oTerminal Is Nothing Then Return MTMSResponse.Status_FAILED 'This will occur if no internal BonusRequest is defined or the terminal is offline

      'Quite possibly the message could end here - always use the SubTotal, Tax and Third (via TerminalStore) from the terminal.  Then just return a response
      If Setting.ProcessBonusRequestHere Then
        sSubTotal = oData.ReadTAG_String("9F990E")
        sTax = oData.ReadTAG_String("9F9919")

        If sSubTotal <> "" Then oTerminal.TransactionData.WriteTAG("9F990E", GeneralConvert.String2Bytes(sSubTotal))
        If sTax <> "" Then oTerminal.TransactionData.WriteTAG("9F9919", GeneralConvert.String2Bytes(sTax))

        Return New MTMSResponse(MTMSStatus.Status_Success)
      End If

      'Send a bonus request
      oTLV = New BER_TLV
      If Setting.DebugMode Then Log.Debug(oCommandInternal.Description, oTerminal.MTMSID)
      ' The message layout matches the change amount request except for the Command value.
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.ApplicationID), GeneralConvert.Int2Bytes(oTerminal.MTMSID))
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.ReturnCode), GeneralConvert.Short2Bytes(0))  'Start with OK - this will be replaced later
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.Command), GeneralConvert.Short2Bytes(261))   'the command used by the  device application
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.OriginalMessage), sData)
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.RestaurantID), GeneralConvert.Int2Bytes(oTerminal.Settings.Read("RVC")))
      oTLV.WriteTAG(GeneralConvert.Byte2Bytes(Script.InternalCommand.ETagValues.CashierID), GeneralConvert.String2Bytes(oTerminal.Settings.Read("CashierID")))

      oTLV.MessageGet(aMsg)
      oCommand = New MTMSCommand(oCommandInternal.Command, aMsg) 'Use the original code

      RaiseEvent CommandRedirect(oCommandInternal.AppID, ApplicationID, 0, oCommand, oResponse)

      If Setting.DebugMode Then Log.Debug("Command_ProcessTerminalBonusRequest: Response status: " & oResponse.StatusName, oTerminal.MTMSID)
      Return oResponse

    Catch
      Log.AppError("Command_ProcessTerminalBonusRequest")
      Return MTMSResponse.Status_FAILED

    End Try
  End Function

  'Obtain the application parameters from the TMS
  Private Function Command_RequestParamsFromTMS() As IMTMSResponse
    Try
      If GetParamsFromTMS() Then
        Return MTMSResponse.Status_OK
      Else
        Return MTMSResponse.Status_FAILED
      End If
    Catch
      Log.AppError("Command_RequestParamsFromTMS")
      Return MTMSResponse.Status_FAILED

    End Try

  End Function

  'Query all of the parameter files available to send back to the TMS
  Private Function Command_QueryParameterFileList(ByRef sData() As Byte) As IMTMSResponse
    Try
      Dim iApplicationID As Integer
      Dim oByteArray As New ByteArray

      ' The payload must be exactly 4 bytes holding the application ID. Anything else is rejected
      ' as InvalidParameter.
      If sData Is Nothing OrElse sData.Length <> 4 Then Return MTMSResponse.Status_InvalidParameter

      iApplicationID = GeneralConvert.Bytes2Int(sData)

      ' Only a matching application ID gets the file list, and "Script.xml" is the only file
      ' offered.
      If iApplicationID = Setting.ApplicationID Then 'Application ID is correct, send the filelist
        oByteArray.AppendVar("Script.xml")
      Else
        Return MTMSResponse.Status_NotAvailable
      End If

      Return New MTMSResponse(MTMSStatus.Status_Success, oByteArray.ArrayGet)

    Catch
      Log.AppError("Command_QueryParameterFilelist")
      Return MTMSResponse.Status_FAILED

    End Try
  End Function

  'Writes a compressed file sent from the TMS
  Private Function Command_WriteParameterFile(ByRef sData() As Byte) As IMTMSResponse
    Try
      Dim iApplicationID As Integer
      Dim sFilename As String
      Dim sValue() As Byte
      Dim n As Integer
      Dim aData As New ByteArray(sData)

      ' Layout: Integer application ID, variable-length filename string, variable-length file
      ' content.
      iApplicationID = aData.ValueInt(n, True)
      sFilename = aData.ValueVarString(n, True)
      sValue = aData.ValueVarBytes(n, True)
      If Setting.DebugMode Then Log.Write("Command_WriteParameterFile")
      ' In debug mode the whole file content is written to the log.
      If Setting.DebugMode Then Log.Write(GeneralConvert.Bytes2String(sValue))

      If iApplicationID = ApplicationID Then  'Correct Application id

        ' The filename match is case-sensitive. Only "Script.xml" is accepted.
        Select Case sFilename
          Case "Script.xml"
            Dim oNewScript As Script

            oNewScript = LoadScript(GeneralConvert.Bytes2String(sValue), ScriptMessages)
            ' A script that fails to load leaves the current oScript untouched. Once oScript is
            ' set, RequestJobs stops scheduling parameter requests from the TMS.
            If oNewScript Is Nothing Then Return MTMSResponse.Status_FAILED

            'Script is confirmed as good, write it out.
            oScript = oNewScript

            ' oScript already holds the new script at this point, so a failed file write returns
            ' Status_FAILED while the new script stays in use.
            If Not FileMisc.FileWrite(Setting.ApplicationFolder & "Script.xml", sValue) Then
              Return MTMSResponse.Status_FAILED
            End If

          Case Else
            Return MTMSResponse.Status_InvalidParameter
        End Select

      Else  'Incorrect application ID
        Return MTMSResponse.Status_NotAvailable
      End If

      ' Status_OK is returned only after the script has both loaded and been written to disk.
      Return MTMSResponse.Status_OK

    Catch
      Log.AppError("Command_WriteParameterFile")
      Return MTMSResponse.Status_FAILED

    End Try
  End Function

#End Region

#End Region

End Class
