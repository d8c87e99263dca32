' Bridges payment terminals and a POS server. Terminal commands arrive through Command and are
' turned into XML request messages, which SendReceive hands to the POS application through the
' CommandRedirect event; the XML replies are turned back into binary or BER-TLV terminal
' responses. The handlers share state through the arrChecks cache: list handlers create Check
' entries, payment, bonus and change-amount handlers update their flags and amounts, and pre-info
' and amount-due commands read them back. Language texts for terminal errors come from an XML file
' loaded at start or pushed through the parameter-file commands. Scheduled jobs retry parameter
' fetches and evict idle checks, and ServerStart must run before Command serves any work.
Option Explicit On
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo

''' <summary>
''' Created by the host core. All terminal traffic enters through Command, and all outbound POS and
''' TMS traffic leaves through the CommandRedirect event. The code reads the ByRef response argument
''' after raising that event, so a handler is expected to set it.
''' </summary>
Public Class PosServer
    Implements IApplication
    Implements IStatProvider 'For Log statistics values
    Implements ISettingsProvider 'The class is created by the Core. Allows MTMS Management application to read application status, settings and statistics
    Implements ISettings 'Allows MTMS Management application to read and write the application parameters
    Implements ISchedulerClient
    ''' <summary>
    ''' Built once from the executing assembly's file version, so major 3 and minor 2 give
    ''' "Application PosServer v3.2". Name appends " (DebugMode)" when debug is on, and Name is also
    ''' the Sender attribute of every XML request.
    ''' </summary>
    Private Shared sLongName As String = "Application PosServer v" & Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
    ''' <summary>
    ''' The ApplicationID setter compares against this value to choose the log short name. It is
    ''' also the default for both ApplicationID and PosServerAppId, so without a "posserver" setting
    ''' SendReceive redirects to this application's own ID.
    ''' </summary>
    Private Const iDefaultApplicationID As Integer = 20702
    Private Const sDefaultShortName As String = "AppPosServer"
    Private ReadOnly Log As New LogWriter("AppPosServer.Application", sDefaultShortName)
    ''' <summary>
    ''' Cache of Check objects shared by all handlers and the scheduled cleanup. GetCheckByID finds
    ''' entries by linear search on ChkID. The check-list handlers and Command_Pay add entries;
    ''' pre-info command 80, the cleanup job and ServerStop remove them.
    ''' </summary>
    Private ReadOnly arrChecks As New SafeCollection
    ''' <summary>
    ''' Nothing means no usable language file. In that state GetTextByEnum falls back to enum names
    ''' and RequestJobs schedules a parameter fetch.
    ''' </summary>
    Private arrMessages As SafeCollection
    Private Setting As New SettingPrivate
    Private ReadOnly oStats As New StatsPrivate
    ''' <summary>
    ''' Set when job 1 is scheduled and cleared after it runs, so RequestJobs never queues a second
    ''' parameter fetch while one is pending.
    ''' </summary>
    Private bParamsScheduled As Boolean = False
    ''' <summary>
    ''' Delay for the next parameter-fetch job: 1 minute for the first attempt, then
    ''' Setting.NoParamsRetry (15 by default) after each run of job 1.
    ''' </summary>
    Private iJobAddMinutes As Integer = 1
    ''' <summary>
    ''' Starts at construction time, so the first cleanup job is requested only after
    ''' CheckCleanInterval minutes have passed.
    ''' </summary>
    Private oLastCheckCleanUp As Date = FastDate.Now
    ''' <summary>
    ''' Set by ServerStart and cleared by ServerStop. While it is False, Command answers
    ''' NotAvailable and RequestJobs schedules nothing.
    ''' </summary>
    Private bApplicationRunning As Boolean = False


    ''' <summary>
    ''' Values double as the Id attributes looked up in the language XML. When a text is missing,
    ''' GetTextByEnum returns the member name instead, so renumbering a member changes which text
    ''' the terminal shows.
    ''' </summary>
    Private Enum eMessages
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
    ''' Cached state for one POS check between terminal commands. The list, change-amount and pay
    ''' handlers rewrite its amounts and flags, and the create-payment and pre-info commands read
    ''' them back.
    ''' </summary>
    Private Class Check
        Protected Friend ChkID As Long
        Protected Friend Amount As Integer
        ''' <summary>
        ''' Set by Command_BonusRequest. It makes Command_GetTotalPed2 send a change-amount request
        ''' with amount 0 before answering.
        ''' </summary>
        Protected Friend ValidateAmount As Boolean
        ''' <summary>
        ''' True when the POS reported a new amount of 0. Command_CheckPayment then treats a denied
        ''' terminal result as approved, and Command_Pay sends total 0 with FinancialStatus 1 and
        ''' clears the flag.
        ''' </summary>
        Protected Friend ConfirmAmountZero As Boolean
        ''' <summary>
        ''' One-shot flag, set when a pay response carries AmountDue and cleared when command 82
        ''' reports it.
        ''' </summary>
        Protected Friend AmountDueReceived As Boolean
        Protected Friend ChangeAmount As Integer
        Protected Friend BonusAmount As Integer
        Protected Friend BAN As String
        Protected Friend BANExpiryDate As String
        ''' <summary>
        ''' Exposes the stored byte only as 0 or 1. Setting any nonzero value stores &amp;H5, so
        ''' setting 3 stores 5 and reading returns 1. GetData writes the raw stored byte, while
        ''' GetBonusData switches on this 0/1 value.
        ''' </summary>
        Public Property TransactionType() As Integer
            Get
                If byTransactionType <> 0 Then
                    Return 1
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If Value <> 0 Then
                    byTransactionType = &H5
                Else
                    byTransactionType = 0
                End If
            End Set
        End Property
        Private byTransactionType As Byte
        ''' <summary>
        ''' Kept as the POS sent it. Only a nonempty numeric value is written to the receipt tag:
        ''' "123" is written as the integer 123, and "A12" is skipped.
        ''' </summary>
        Protected Friend ReceiptNro As String
        ''' <summary>
        ''' Set from the Closed attribute of a pay response. Pre-info commands 80 and 81 answer only
        ''' for closed checks.
        ''' </summary>
        Protected Friend Closed As Boolean
        ''' <summary>
        ''' Set when a pay with FinancialStatus 2 hits a refund-type check; GetBonusData then
        ''' returns Nothing.
        ''' </summary>
        Protected Friend BonusReversed As Boolean
        ''' <summary>
        ''' Refreshed by every GetCheckByID hit. The cleanup job removes checks idle for
        ''' CheckCleanInterval minutes or more.
        ''' </summary>
        Protected Friend LastActivity As Date = FastDate.Now

        ''' <summary>
        ''' Encodes the payment request for the terminal as BER-TLV: the raw transaction type byte,
        ''' the amount, and the check ID in the packed form that BCD2Long reads back in
        ''' Command_CheckPayment. The option bytes passed in from settings follow, then the optional
        ''' receipt number under the configurable tag. Command_CreatePayment converts the Integer
        ''' settings with CByte, so a setting above 255 fails there before reaching this method.
        ''' </summary>
        Public Function GetData(ByVal sReceiptTAG As String, ByVal PrintingOptions As Byte, ByVal ConfirmAmountOption As Byte, ByVal LoyaltyOption As Byte, ByVal ReceiptInResponse As Byte) As Byte()
            Dim oResult As New BER_TLV
            oResult.WriteTAG("9F9901", GeneralConvert.Byte2Bytes(byTransactionType))
            oResult.WriteTAG("81", GeneralConvert.Int2Bytes(Amount))
            oResult.WriteTAG("9F997F", GeneralConvert.GetBytes(Long2BDCBytes(ChkID), 6, 2))
            oResult.WriteTAG("9F9948", GeneralConvert.Byte2Bytes(ConfirmAmountOption)) 'Confirm amount option  
            oResult.WriteTAG("9F9908", GeneralConvert.Byte2Bytes(LoyaltyOption)) 'Loyalty option - ReceiptFields = Customer 
            oResult.WriteTAG("9F9905", GeneralConvert.Byte2Bytes(PrintingOptions)) 'Printing options - ReceiptFields = Customer - Printer=Customer
            oResult.WriteTAG("9F9906", GeneralConvert.Byte2Bytes(ReceiptInResponse)) 'Receipt in response - ReceiptFields = Customer Info = true


            ' ReceiptNro is read with .Length, so it must be set before this is called; both
            ' check-list handlers set it from the POS response.
            If ReceiptNro.Length > 0 AndAlso IsNumeric(ReceiptNro) Then
                oResult.WriteTAG(sReceiptTAG, GeneralConvert.Int2Bytes(CType(ReceiptNro, Integer)))
            End If
            Dim sResult As Byte()
            oResult.MessageGet(sResult)
            Return sResult
        End Function
        ''' <summary>
        ''' Encodes the bonus transaction returned by pre-info command 81. Returns Nothing when no
        ''' bonus account number was received or the bonus was reversed. Transaction type 0 picks
        ''' the purchase marker and 1 the refund marker. The expiry tag is added only when the POS
        ''' supplied a nonempty expiry date.
        ''' </summary>
        Public Function GetBonusData(ByVal sReceiptTAG As String, ByVal PrintingOptions As Byte, ByVal ReceiptInResponse As Byte) As Byte()
            If BAN Is Nothing OrElse BonusReversed Then Return Nothing
            Dim oResult As New BER_TLV
            oResult.WriteTAG("81", GeneralConvert.Int2Bytes(BonusAmount))
            Select Case TransactionType
                Case 0 'Normal
                    oResult.WriteTAG("9F9901", GeneralConvert.Byte2Bytes(&HAS)) 'Bonus purchase
                Case 1 'Refund / correction
                    oResult.WriteTAG("9F9901", GeneralConvert.Byte2Bytes(&HCS)) 'Bonus refund
                Case Else
                    Return Nothing
            End Select
            If ReceiptNro.Length > 0 AndAlso IsNumeric(ReceiptNro) Then
                oResult.WriteTAG(sReceiptTAG, GeneralConvert.Int2Bytes(CType(ReceiptNro, Integer)))
            End If
            oResult.WriteTAG("9F990E", GeneralConvert.String2Bytes(BAN)) 'BonusAccountNumber
            oResult.WriteTAG("9F997F", GeneralConvert.GetBytes(Long2BDCBytes(ChkID), 6, 2))
            oResult.WriteTAG("9F9905", GeneralConvert.Byte2Bytes(PrintingOptions)) 'Printing options - ReceiptFields = Customer - Printer=Customer
            oResult.WriteTAG("9F9906", GeneralConvert.Byte2Bytes(ReceiptInResponse)) 'Receipt in response - ReceiptFields = Customer Info = true
            If BANExpiryDate IsNot Nothing AndAlso BANExpiryDate.Length > 0 Then oResult.WriteTAG("9F9919", GeneralConvert.String2Bytes(BANExpiryDate))
            Dim sResult As Byte()
            oResult.MessageGet(sResult)
            Return sResult
        End Function
    End Class

    ''' <summary>
    ''' One language text. ID matches an eMessages value or another Id in the XML, and Value is the
    ''' text shown on the terminal.
    ''' </summary>
    Private Class Message
        Protected Friend ID As Integer
        Protected Friend Value As String
    End Class

    ''' <summary>
    ''' Counters exposed through Stats. SendReceive fills the response-time buckets, and each
    ''' handler increments its own success or failure counters.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase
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
    ''' Configuration with defaults. Names that ISettings_Write does not handle itself are passed to
    ''' Setting.Write, and ISettings_Read likewise falls back to Setting.Read.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase
        Protected Friend MTMSID As Integer
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        ''' <summary>
        ''' Per-application data folder under the install directory. ServerStart creates it, and
        ''' Command_WriteParameterFile writes the language file here.
        ''' </summary>
        Protected Friend ApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20702\"
        ''' <summary>
        ''' File name that QueryParameterFileList reports and that WriteParameterFile requires.
        ''' ServerStart instead always reads the fixed name "Language.xml" from the folder.
        ''' </summary>
        Protected Friend LanguageXML As String = "Language.xml"
        ''' <summary>
        ''' ID of the application that receives every POS XML request in SendReceive. The
        ''' "posserver" setting replaces it with the ApplicationID of the supplied application
        ''' object.
        ''' </summary>
        Protected Friend PosServerAppId As Integer = iDefaultApplicationID
        ''' <summary>
        ''' Minutes between retries once the first parameter fetch has run.
        ''' </summary>
        Protected Friend NoParamsRetry As Integer = 15 'Try again to get parameters from TMS after this many minutes


        ''' <summary>
        ''' Tag under which GetData and GetBonusData write the receipt number; it is passed to
        ''' WriteTAG as a hex tag string.
        ''' </summary>
        Protected Friend ReceiptTAG As String = "9F9931" 'TLV tag for the receipt number

        'Check payment     
        Protected Friend CheckCashierCards As Integer = &HFFS 'Bit mask of supported cashier card formats
        Protected Friend PrintingOptions As Integer = 2 'Check payment Printing options - Receiptfield = customer - Printer =customer
        Protected Friend BonusPrintingOptions As Integer = 2 'Bonus payment Printing options - Receiptfield = customer - Printer =customer
        Protected Friend ConfirmAmountOption As Integer = 0 'Confirm amount = Disabled
        Protected Friend LoyaltyOption As Integer = &H4 'Loyalty option - ReceiptFields = Customer - Available options
        Protected Friend ReceiptInResponse As Integer = &H2 'Receipt in response - ReceiptFields = Customer Info = true
        Protected Friend BonusReceiptInResponse As Integer = &H4 'Receipt in response for bonus payments

        'Receipt
        Protected Friend CountryCode As Integer = 246 'Numeric country code (246 = FI), used to get correct language versions for certain special characters

        'Memory cleanup
        Protected Friend CheckCleanInterval As Integer = 1440 'Interval to do clean up and threshold to remove inactive Check objects. Minutes. = Every day
        ''' <summary>
        ''' Used twice: as the delay before the cleanup job runs after RequestJobs schedules it, and
        ''' as the amount added to oLastCheckCleanUp. The next interval therefore counts from the
        ''' job's run time. With defaults, a job requested at time T runs at T+15 minutes, and the
        ''' next one is requested 1440 minutes after that.
        ''' </summary>
        Protected Friend CheckCleanTimeSpan As Integer = 15 'Delay of the scheduled clean up. Minutes

        'Debug
        Protected Friend BreakOnChangeAmountFailure As Integer = -1 '0 = Don't break even if changeamount returns error, other = Break on failure (default -1)
    End Class

    ''' <summary>
    ''' No setup happens here. Field initializers build the log, cache and settings, and ServerStart
    ''' does the file and registration work.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Buckets one round trip by elapsed milliseconds; ticks are 100 ns, so dividing by 10000 gives
    ''' ms. A 2500 ms reply lands in ReceiveResponseUnder3Sec, and exactly 5000 ms lands in
    ''' ReceiveResponseOver5Sec.
    ''' </summary>
    Private Sub AddReceiveTime(ByVal dSent As Date, ByVal dReceived As Date)
        Dim iDiffMS As Integer = CInt((dReceived.Ticks - dSent.Ticks) / 10000)
        If iDiffMS < 1000 Then
            oStats.ReceiveResponseUnder1Sec += 1
        ElseIf iDiffMS < 3000 Then
            oStats.ReceiveResponseUnder3Sec += 1
        ElseIf iDiffMS < 5000 Then
            oStats.ReceiveResponseUnder5Sec += 1
        Else
            oStats.ReceiveResponseOver5Sec += 1
        End If
    End Sub

#Region "Schedulings"

    Public Event ScheduleJob(ByRef oJob As ISchedulerJob) Implements ISchedulerClient.ScheduleJob
    ''' <summary>
    ''' Runs jobs queued through ScheduleJob: ID 1 fetches parameters from TMS, and ID 2 evicts idle
    ''' checks. Any exception yields False.
    ''' </summary>
    Public Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean Implements ISchedulerClient.ExecuteJob
        Try
            Select Case oJob.JobID
                Case 1
                    Dim bResult As Boolean = GetParamsFromTMS()
                    ' The flag is cleared whatever the fetch result. The next RequestJobs call can
                    ' then queue another attempt, now NoParamsRetry minutes away, if arrMessages
                    ' is still Nothing.
                    bParamsScheduled = False
                    iJobAddMinutes = Setting.NoParamsRetry
                    Return bResult
                Case 2
                    For Each oCheck As Check In arrChecks
                        ' With the default interval of 1440, a check untouched for a full day is
                        ' removed and counted in CheckCleaned.
                        If DateDiff(DateInterval.Minute, oCheck.LastActivity, FastDate.Now) >= Setting.CheckCleanInterval Then
                            arrChecks.Remove(oCheck)
                            oStats.CheckCleaned += 1
                        End If
                    Next
                Case Else
                    Log.Write("Unknown job ID: " & oJob.JobID)
            End Select
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Polled by the scheduler. Queues at most one pending parameter fetch while no language file
    ''' is loaded, and one cleanup job per CheckCleanInterval. Nothing is queued while the
    ''' application is stopped.
    ''' </summary>
    Public Function RequestJobs(ByVal oNextRequest As Date) As Boolean Implements ISchedulerClient.RequestJobs
        Try
            If bApplicationRunning = False Then Return False
            If arrMessages Is Nothing And bParamsScheduled = False Then
                Log.Write("No valid language file - scheduling parameter request from MTMS to " & Now.AddMinutes(iJobAddMinutes))
                RaiseEvent ScheduleJob(CType(New SchedulerJob(Me, 1, Now.AddMinutes(iJobAddMinutes)), ISchedulerJob))
                bParamsScheduled = True
            End If

            ' DateDiff in minutes counts the minute boundaries crossed between the two times.
            If DateDiff(DateInterval.Minute, oLastCheckCleanUp, FastDate.Now) >= Setting.CheckCleanInterval Then
                RaiseEvent ScheduleJob(CType(New SchedulerJob(Me, 2, Now.AddMinutes(Setting.CheckCleanTimeSpan)), ISchedulerJob))
                ' Moves the reference point to the job's run time rather than to now, so the next
                ' cleanup request waits a full interval after the job runs.
                oLastCheckCleanUp = FastDate.Now.AddMinutes(Setting.CheckCleanTimeSpan)
            End If
            Return True
        Catch
            Log.AppError("RequestJobs")
        End Try
    End Function
#End Region

#Region "Settings"

    ''' <summary>
    ''' Setting this also renames the log. The default ID keeps the short name "AppPosServer"; any
    ''' other ID, such as 20703, gives "AppPosServer.20703".
    ''' </summary>
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID, ISettings.ApplicationID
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
    Public ReadOnly Property Name() As String Implements IApplication.Name, ISettings.Name
        Get
            If Setting.DebugMode Then Return sLongName & " (DebugMode)"
            Return sLongName
        End Get
    End Property
    Private Function ISettings_List() As String() Implements ISettings.List
        Return Setting.List
    End Function
    ''' <summary>
    ''' The four runtime values are matched case-insensitively through LCase. Any other name goes to
    ''' Setting.Read. Errors are logged and give Nothing.
    ''' </summary>
    Private Function ISettings_Read(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname" : Return Log.ShortName
                Case "running" : Return bApplicationRunning
                Case "applicationid" : Return ApplicationID
                Case "stats" : Return Log.Stats.StatString("Log.")
                Case Else : Return Setting.Read(sSetting)
            End Select
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Handles the settings that need side effects. Debug mode updates both the setting and the
    ''' log, "log" replaces the log target, and "applicationid" goes through the property so the log
    ''' name follows. Other names go to Setting.Write, whose result is returned.
    ''' </summary>
    Private Function ISettings_Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = CBool(oValue)
                    Log.DebugMode = CBool(oValue)
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    ApplicationID = CType(oValue, Integer)
                    'Remote node
                Case "posserver"
                    ' The cast throws for any object not implementing IApplication, and the Catch
                    ' turns that into False. Only the ID is kept, for later use by SendReceive.
                    Setting.PosServerAppId = CType(oValue, IApplication).ApplicationID
                Case Else
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Log.AppError("SettingWrite")
            Return False
        End Try
    End Function
    Private Function ISettings_ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, CType(Me, ISettings))
    End Function
    ''' <summary>
    ''' Management reads and writes settings through the ISettings implementation of this same
    ''' object.
    ''' </summary>
    Public ReadOnly Property Settings() As ISettings Implements IApplication.Settings
        Get
            Return CType(Me, ISettings)
        End Get
    End Property
#End Region

#Region "Statistics and connections"

    Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property
    Public Event CommandRedirect(ByVal lFromID As Integer, ByVal lToID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResult As IMTMSResponse) Implements IApplication.CommandRedirect
    Public Event CommandConnection(ByVal lApplicationID As Integer, ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long) Implements IApplication.CommandConnectionNoResponse
    ''' <summary>
    ''' Connection notifications carry no state here; nothing is tracked per connection.
    ''' </summary>
    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose

    End Sub
    ''' <summary>
    ''' Always False; this application accepts no client definitions.
    ''' </summary>
    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements IApplication.AddClient
        Return False
    End Function
    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen

    End Sub
    ''' <summary>
    ''' Marks the application running before RegisterMTMSUpdate raises CommandRedirect, so commands
    ''' are served during registration. A failed registration is only logged, and start continues.
    ''' If no language file ends up loaded, arrMessages stays Nothing and RequestJobs schedules a
    ''' fetch from TMS.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        Try
            bApplicationRunning = True
            Log.Write("Start " & Name)
            RegisterMTMSUpdate()
            bApplicationRunning = True
            ' The bundled file is copied only when the folder itself is new. If the folder exists
            ' without a language file, nothing is copied.
            If IO.Directory.Exists(Setting.ApplicationFolder) = False Then
                IO.Directory.CreateDirectory(Setting.ApplicationFolder)
                'If first time running we will copy the language file from the unzipped folder
                If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "20702_Language.xml") Then
                    IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "20702_Language.xml", Setting.ApplicationFolder & "Language.xml")
                End If

            End If
            If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
                ' LoadMessages returns Nothing for an unreadable or empty file, which leaves the
                ' application in the same state as having no file at all.
                arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
            End If
            Return True
        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the running flag first so Command rejects new work, then empties the check cache. An
    ''' exception is logged and returns False.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Try
            bApplicationRunning = False
            Log.Write("Stop " & Name)
            'Manual remove of check objects
            For Each oCheck As Check In arrChecks
                arrChecks.Remove(oCheck)
            Next
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function
#End Region

#Region "Private functions"

    ''' <summary>
    ''' Wraps an info text into at most four terminal lines of up to 16 characters, separated by
    ''' byte 10 and ending in byte 0. A line breaks at the first space found from position 6 on,
    ''' provided it lies after position 6 and within 16; the space is kept. Otherwise the line is
    ''' cut at 16. Trace: "Amount changed to zero" gives "Amount ", "changed " and "to zero". Text
    ''' beyond four lines is dropped.
    ''' </summary>
    Private Function MultilineStr2Eft(ByVal sMessage As String) As Byte()
        If sMessage Is Nothing OrElse sMessage.Length = 0 Then Return Nothing
        ' These are 1-based positions for InStr and Mid: breaks are searched from position 6, and
        ' 16 is the line width.
        Dim iStart As Integer = 6
        Dim iMax As Integer = 16
        Dim iSpace As Integer

        Dim iCnt As Integer
        Dim oResult As New UnsafeBufferAllocatedDynamic(4 * iMax)
        iSpace = InStr(iStart, sMessage, " ")

        Do Until iCnt >= 4
            If iCnt > 0 Then
                oResult.Write(CByte(10))
            End If
            If iSpace > iStart And iSpace <= iMax Then
                oResult.Write(Mid(sMessage, 1, iSpace))
                sMessage = Mid(sMessage, iSpace + 1)
            Else
                oResult.Write(Mid(sMessage, 1, iMax))
                sMessage = Mid(sMessage, iMax + 1)
            End If
            iCnt += 1
            iSpace = InStr(iStart, sMessage, " ")
            If sMessage.Length = 0 Then Exit Do
        Loop
        oResult.Write(CByte(0))
        Return oResult.Read
    End Function

    ''' <summary>
    ''' Stops at the first zero byte, so trailing padding after the terminator is ignored. Nothing
    ''' or an empty array gives an empty string, and an array with no zero byte is read to its end.
    ''' </summary>
    Private Shared Function GetNullTerminatedString(ByVal sData As Byte()) As String
        If sData Is Nothing OrElse sData.Length = 0 Then Return ""
        For iCnt As Integer = 0 To sData.Length - 1
            If sData(iCnt) = 0 Then Exit For
            GetNullTerminatedString &= Chr(CInt(sData(iCnt)))
        Next
    End Function
    ''' <summary>
    ''' Turns terminal receipt bytes into an XML fragment for the pay request: one sNode element
    ''' with a ReceiptLine child per line. Formatting bytes are dropped, and an escape byte also
    ''' drops the byte after it. Bytes the comments name as letters become character references, XML
    ''' special characters are escaped, and byte 10 closes the open line. A line opens only at its
    ''' first printable byte, so empty lines produce no element.
    ''' </summary>
    Private Function CreateReceiptNode(ByVal sNode As String, ByVal sBytes As Byte()) As String
        Try
            If sBytes Is Nothing OrElse sBytes.Length = 0 Then Return ""
            Dim oResult As New System.Text.StringBuilder
            oResult.Append("       <" & sNode & ">" & vbCrLf)
            Dim bPart As Boolean
            For iCnt As Integer = 0 To sBytes.Length - 1
                Select Case sBytes(iCnt)
                    ' These include 14, 15 and 18, the same bytes Command_GetReceipt writes for
                    ' styling, so receipt styling is not carried into the XML.
                    Case 1, 12, 18, 15, 14, 20 'Skip formating
                    Case 27 'Skip escape
                        iCnt += 1
                    Case 93 'A-ring
                        oResult.Append("&#197;")
                    Case 91 'A-umlaut
                        ' Country codes 578 and 208 pick the first reference for this byte. Any
                        ' other code, such as the default 246, picks the second.
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then 'NO / DK
                            oResult.Append("&#198;")
                        Else
                            oResult.Append("&#196;")
                        End If

                    Case 92 'O-umlaut
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then 'NO / DK
                            oResult.Append("&#216;")
                        Else
                            oResult.Append("&#214;")
                        End If

                    Case 125 'a-ring
                        oResult.Append("&#229;")
                    Case 123 'a-umlaut
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then 'NO / DK
                            oResult.Append("&#230;")
                        Else
                            oResult.Append("&#228;")
                        End If
                    Case 124 'o-umlaut
                        If Setting.CountryCode = 578 OrElse Setting.CountryCode = 208 Then 'NO / DK
                            oResult.Append("&#248;")
                        Else
                            oResult.Append("&#246;")
                        End If
                    Case 127
                        oResult.Append("&#8364;")
                    Case &H26
                        oResult.Append("&amp;")
                    Case &H22
                        oResult.Append("&quot;")
                    Case &H3C
                        oResult.Append("&lt;")
                    Case &H3E
                        oResult.Append("&gt;")
                    Case &H25
                        oResult.Append("&#37;")
                    ' Zero bytes are dropped without closing the open line.
                    Case 0
                    Case 10
                        If bPart Then
                            oResult.Append("</ReceiptLine>" & vbCrLf)
                            bPart = False
                        End If
                    Case Else
                        If bPart Then
                            oResult.Append(Chr(sBytes(iCnt)))
                        Else
                            oResult.Append("           <ReceiptLine>" & Chr(sBytes(iCnt)))
                            bPart = True
                        End If
                End Select
            Next
            oResult.Append("       </" & sNode & ">" & vbCrLf)
            Return oResult.ToString
        Catch
            Log.AppError("CreateReceiptNode")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Accepts a non-numeric login only when its LRC passes and an enabled format in
    ''' CheckCashierCards matches; sloginData is then rewritten to the extracted number. With bit
    ''' &amp;H2, the text is cut at "D" by GeneralConvert.CutString and the first character is
    ''' dropped. The result must then be 16 digits starting with the fixed 8-digit prefix. bLRCOK
    ''' returns the LRC result so the caller can tell an LRC failure from an unsupported format.
    ''' </summary>
    Private Function IsSupportedCashierCard(ByRef sloginData As String, ByRef bLRCOK As String) As Boolean
        ' The caller passes a Boolean variable; ByRef conversion turns this String back into True
        ' or False on return.
        bLRCOK = CStr(LRCCheck(sloginData))


        If CBool(bLRCOK) AndAlso (Setting.CheckCashierCards And &H1S) <> 0 Then
            ' With bit &H1, one leading and two trailing characters are dropped. For example,
            ' ";12345?X" (8 characters) gives Mid from position 2 for 5 characters, "12345", which
            ' is accepted as numeric and under 10 characters.
            Dim sTemp As String = Mid(sloginData, 2, sloginData.Length - 3)
            If sTemp.Length < 10 AndAlso IsNumeric(sTemp) Then
                sloginData = sTemp
                Return True
            End If
        End If

        If CBool(bLRCOK) AndAlso (Setting.CheckCashierCards And &H2S) <> 0 Then
            Dim sTemp As String = sloginData
            sTemp = Mid(GeneralConvert.CutString(sTemp, "D"), 2)
            If sTemp.Length = 16 AndAlso IsNumeric(sTemp) AndAlso Left(sTemp, 8) = "60091705" Then
                sloginData = sTemp
                Return True
            End If
        End If
        Log.Write("Not supported cashiercard")
        Return False
    End Function

    ''' <summary>
    ''' Converts each character to a nibble value with HalfHex2Byte, XORs all but the last, and
    ''' compares the result with the last character's value. Trace with "1230": 1 Xor 2 Xor 3 = 0,
    ''' which equals the final 0, so it passes. "1231" fails and is logged.
    ''' </summary>
    Private Function LRCCheck(ByVal sData As String) As Boolean
        Dim sByteData() As Byte
        ReDim sByteData(sData.Length - 1)
        Dim LRC As Byte
        Dim iCnt As Integer
        For iCnt = 0 To sData.Length - 1
            sByteData(iCnt) = GeneralConvert.HalfHex2Byte(sData.Chars(iCnt))
            If iCnt < sData.Length - 1 Then
                LRC = LRC Xor sByteData(iCnt)
            End If

        Next

        Dim iCnt_Even As Integer = 0
        For iCnt = 0 To 7
            If ((2 ^ iCnt) And CInt(LRC > 0)) Then iCnt_Even += 1
        Next
        If iCnt_Even Mod 2 > 0 Then LRC = &H80 Or LRC
        If LRC <> sByteData(UBound(sByteData)) Then
            Log.Write("LRC Check failed")
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "MTMS messaging and calls"

    ''' <summary>
    ''' Registers for update notifications by raising command 5 towards application 2. The parameter
    ''' holds this application's ID followed by 5000 and 1, appended in that order. OK is the only
    ''' success status.
    ''' </summary>
    Private Function RegisterMTMSUpdate() As Boolean
        Try
            Dim oParam As New ByteArray
            Const iTMS As Integer = 2
            oParam.Append(Setting.ApplicationID)
            oParam.Append(5000)
            oParam.Append(1)
            Dim oResponse As IMTMSResponse
            RaiseEvent CommandRedirect(iTMS, ApplicationID, 0, New MTMSCommand(5, oParam.ArrayGet), oResponse)
            If oResponse.Status = MTMSStatus.OK Then
                Return True
            Else
                Log.Write("MTMS update registration failed")
                Return False
            End If
        Catch
            Log.AppError("RegisterMTMSUpdate")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks application 2 with command 7 for this application's parameters. Success here only means
    ''' the request was answered with OK, since arrMessages is assigned only in ServerStart and
    ''' Command_WriteParameterFile. Both a non-OK status and an exception count in GetParamsFailed.
    ''' </summary>
    Private Function GetParamsFromTMS() As Boolean
        Try
            Dim oCommandToSend As New MTMSCommand(7, GeneralConvert.Int2Bytes(Setting.ApplicationID))
            Dim oResponse As IMTMSResponse
            RaiseEvent CommandRedirect(2, Setting.ApplicationID, 0, oCommandToSend, oResponse)
            If oResponse.Status = MTMSStatus.OK Then Return True
            Log.Write("Failed to get params form TMS")
            oStats.GetParamsFailed += 1
            Return False
        Catch
            oStats.GetParamsFailed += 1
            Log.AppError("GetParamsFromTMS")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses the language XML: root Messages, with message children carrying Id and Value
    ''' attributes. Comments are skipped and unknown nodes are only logged. Node names are compared
    ''' in lower case, but attribute names must match exactly. A version mismatch is only logged. An
    ''' unparsable document, missing root, zero messages or any exception such as a missing
    ''' attribute gives Nothing and counts in LoadMessagesFailed.
    ''' </summary>
    Private Function LoadMessages(ByVal sXML As String) As SafeCollection
        Try
            Dim oDoc As System.Xml.XmlDocument
            Try
                oDoc = New System.Xml.XmlDocument
                ' With XmlResolver set to Nothing, the parser does not resolve external entities
                ' or DTDs referenced by the document.
                oDoc.XmlResolver = Nothing
                oDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                oStats.LoadMessagesFailed += 1
                Return Nothing
            End Try
            ' This local list shadows the field. Callers decide whether to assign the result, so a
            ' failed load never clears the texts already in use.
            Dim arrMessages As New SafeCollection
            Dim oAdp As System.Xml.XmlNode
            oAdp = oDoc.SelectSingleNode("Messages")
            If oAdp Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                oStats.LoadMessagesFailed += 1
                Return Nothing
            End If
            ' The attribute must match the text built by GetAssemplyVersion, or a mismatch is
            ' logged.
            If oAdp.Attributes("ApplicationVersion").Value <> GetAssemplyVersion Then Log.Write("Differerence in parameter and assembly version.")
            Dim oMsg As Message
            For Each oAdp In oAdp.ChildNodes
                Select Case LCase$(oAdp.Name)
                    Case "#comment"
                    Case "message"
                        oMsg = New Message
                        oMsg.ID = CInt(oAdp.Attributes("Id").Value)
                        oMsg.Value = oAdp.Attributes("Value").Value
                        arrMessages.Add(oMsg)
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oAdp.Name)
                End Select
            Next
            If arrMessages.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return arrMessages
            Else
                Log.Write("No messages in language xml")
                oStats.LoadMessagesFailed += 1
                Return Nothing
            End If
        Catch
            Log.AppError("LoadMessages")
            oStats.LoadMessagesFailed += 1
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Major part followed by the minor part passed through TeeLoppuMerkki with "0" and 2. Only
    ''' LoadMessages uses it, for its version log message.
    ''' </summary>
    Private Shared Function GetAssemplyVersion() As String
        Return Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & GeneralConvert.TeeLoppuMerkki(Str(Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart), "0", 2)
    End Function
#End Region

    ''' <summary>
    ''' Reads iByteCnt packed-decimal bytes, two digits per byte. Each step multiplies by 100 and
    ''' adds the high nibble times 10 plus the low nibble. Trace for 00 00 00 01 23 45 with 6: 0, 0,
    ''' 0, 1, 123, 12345. Nothing gives 0, and arrays longer than 8 bytes are first cut through
    ''' GeneralConvert.GetBytes.
    ''' </summary>
    Private Shared Function BCD2Long(ByVal sBCD As Byte(), ByVal iByteCnt As Integer) As Long
        If sBCD Is Nothing Then Return 0
        If sBCD.Length > 8 Then sBCD = GeneralConvert.GetBytes(sBCD, 8, sBCD.Length - 8)
        For iCnt As Integer = 0 To iByteCnt - 1
            BCD2Long = BCD2Long * 100
            BCD2Long += CInt((sBCD(iCnt) \ 16) * 10 + sBCD(iCnt) Mod 16)
        Next
    End Function
    ''' <summary>
    ''' Writes the decimal digits of lLong as hex text, so after Hex2Bytes each digit becomes one
    ''' nibble. GetData and GetBonusData take part of the result with GetBytes for the check-ID tag
    ''' that BCD2Long reads back.
    ''' </summary>
    Private Shared Function Long2BDCBytes(ByVal lLong As Long) As Byte()
        Dim sData As String = CStr(lLong)
        Return GeneralConvert.Hex2Bytes(GeneralConvert.TeeAlkuNolla(sData, 16))
    End Function

    ''' <summary>
    ''' Linear search by ChkID. A hit also refreshes LastActivity, so any lookup keeps a check safe
    ''' from the cleanup job; a miss is debug-logged and returns Nothing.
    ''' </summary>
    Private Function GetCheckByID(ByVal lID As Long) As Check
        For Each oCheck As Check In arrChecks
            If oCheck.ChkID = lID Then
                oCheck.LastActivity = FastDate.Now
                Return oCheck
            End If
        Next
        Log.Debug("Check not found - ID: " & lID)
        Return Nothing
    End Function

    ''' <summary>
    ''' Falls back to the enum name, such as "NoChecks", when no language list is loaded or the ID
    ''' is missing from it.
    ''' </summary>
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        Dim oMsg As Message = Me.GetMessageByID(eMsg)
        Return If(oMsg Is Nothing, eMsg.ToString, oMsg.Value)
    End Function
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        If arrMessages Is Nothing Then
            Return Nothing
        End If

        For Each oMessage As Message In arrMessages
            If ID = oMessage.ID Then Return oMessage
        Next

        Log.Write("Message ID " & ID & " not found.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches terminal and management commands by number, and each branch returns its own
    ''' response. Any exception escaping a branch is logged with the connection ID and answered with
    ''' FAILED.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Try
            If bApplicationRunning = False Then Return MTMSResponse.Status_NotAvailable
            oStats.Command += 1

            If Setting.DebugMode Then Log.Write(oCommand.DebugMessage)

            Select Case oCommand.Command

                ' 21 takes a binary request and only confirms the check is cached; 22 takes
                ' BER-TLV and may first run a change-amount request.
                Case 21
                    Return Command_GetTotalPed(oCommand.Data)
                Case 22
                    Return Command_GetTotalPed2(oCommand.Data)
                Case 40 'GetReceipt
                    Return Command_GetReceipt(oCommand.Data, "Receipt")
                Case 50
                    Return Command_CreatePayment(oCommand.Data)
                Case 60
                    Return Command_CheckPayment(oCommand.Data)
                ' Cashier login. The payload holds the terminal position, a length and the login
                ' text. Numeric text is accepted as is; other text must be a supported cashier
                ' card, whose extracted number is then returned.
                Case 70
                    Dim sdata As String
                    Dim oData As New UnsafeBufferAllocatedDynamic(oCommand.Data)
                    Dim iPos As Integer = oData.ReadInteger
                    Dim lenght As Integer = oData.ReadInteger
                    sdata = oData.ReadString(oData.Len)
                    ' Starts True, so the NotNumeric text is chosen unless IsSupportedCashierCard
                    ' reports an LRC failure.
                    Dim blrccheck As Boolean = True
                    If IsNumeric(sdata) = False Then
                        If IsSupportedCashierCard(sdata, blrccheck) = False Then
                            Log.Write("CheckUserLogin: not numeric employee id", iPos)
                            If blrccheck = False Then
                                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.LRCFailed))
                            Else
                                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.NotNumeric))
                            End If

                        End If
                    End If

                    Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.String2Bytes(sdata))

                ' Pre-info after payment: 81 returns bonus data and 80 returns the change amount
                ' or plain OK, both only for a closed check. 80 also removes the check from
                ' arrChecks, so later lookups of that ID fail unless a list or pay response adds
                ' it again.
                Case 80, 81 'PreInfo
                    Dim oData As New UnsafeBufferAllocatedDynamic(oCommand.Data)
                    Dim iPos As Integer = oData.ReadInteger
                    Dim iLength As Integer = oData.ReadInteger
                    Dim lID As Long = oData.ReadLong
                    Dim oCheck As Check = GetCheckByID(lID)

                    If oCheck Is Nothing Then
                        oStats.CheckNotFound += 1
                        Log.Write("Check not found:" & lID, iPos)
                        ' This answer uses the CashierNotFound status rather than Application_1,
                        ' unlike the other check-not-found answers.
                        Return New MTMSResponse(MTMSStatus.CashierNotFound, GetTextByEnum(eMessages.CheckNotFound))
                    Else
                        If oCommand.Command = 80 Then
                            arrChecks.Remove(oCheck)
                        End If
                        If oCommand.Command = 81 AndAlso oCheck.Closed Then
                            Return New MTMSResponse(MTMSStatus.OK, oCheck.GetBonusData(Setting.ReceiptTAG, CByte(Setting.BonusPrintingOptions), CByte(Setting.BonusReceiptInResponse)))
                        End If
                        If oCommand.Command = 80 AndAlso oCheck.Closed Then
                            ' A positive ChangeAmount from the pay response is returned as integer
                            ' bytes; zero or negative gives OK with no data.
                            If oCheck.ChangeAmount > 0 Then Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Int2Bytes(oCheck.ChangeAmount))
                            Return MTMSResponse.Status_OK
                        End If
                        Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckNotClosed))
                    End If

                ' Reports the check ID once for each AmountDue received in a pay response. The
                ' flag is cleared here, so a second call answers CheckNotClosed.
                Case 82 'AmountDue
                    Dim oData As New UnsafeBufferAllocatedDynamic(oCommand.Data)
                    Dim iPos As Integer = oData.ReadInteger
                    Dim iLength As Integer = oData.ReadInteger
                    Dim lID As Long = oData.ReadLong
                    Dim oCheck As Check = GetCheckByID(lID)

                    If oCheck Is Nothing Then
                        oStats.CheckNotFound += 1
                        Log.Write("Check not found:" & lID, iPos)
                        Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckNotFound))
                    Else
                        If oCheck.AmountDueReceived Then
                            oCheck.AmountDueReceived = False
                            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Long2Bytes(lID))
                        Else
                            Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckNotClosed))
                        End If
                    End If
                Case 90
                    ' NotOK when the confirm-amount option is 0, its default; OK for any other
                    ' value.
                    If Setting.ConfirmAmountOption = 0 Then Return MTMSResponse.Status_NotOK
                    Return MTMSResponse.Status_OK
                Case 210
                    ' These handlers differ only in the login field name (Login or Table) and the
                    ' search order written into the XML request. 212 resolves a single check
                    ' instead of a menu.
                    Return Command_GetChecks(oCommand.Data, "TableNumber", "Login") 'Checks for table
                Case 211
                    Return Command_GetChecks(oCommand.Data, "CheckName", "Login") 'Checks by name
                Case 212
                    Return Command_GetChecksPed(oCommand.Data, "TableNumber", "Login") 'Checks for table
                Case 222
                    Return Command_GetChecks(oCommand.Data, "TableNumber", "Table") 'Checks for table
                Case 300
                    Return Command_Lock(oCommand.Data)
                Case 301
                    Return Command_GetReceipt(oCommand.Data, "PreReceipt")
                Case 302
                    Return Command_BonusRequest(oCommand.Data)
                Case 303
                    Return Command_ChangeAmountRequest(oCommand.Data)


                Case 100
                    Return Command_RequestParamsFromTMS()

                ' Management commands 5000 to 5005. The inner Select needs no Case Else because
                ' the outer range already limits the values.
                Case 5000 To 5005 'MTMS
                    Select Case oCommand.Command

                        Case 5000 '"QueryParameterFileList"
                            Return Command_QueryParameterFileList(oCommand.Data)

                        Case 5001 '"WriteParameterFile"
                            Return Command_WriteParameterFile(oCommand.Data)

                        Case 5002 '"AllowParameterUpdate"
                            Return Command_AllowParameterUpdate()

                        Case 5003 '"AllowProgramUpdate"
                            Return Command_AllowProgramUpdate()

                        Case 5004 '"BeginProgramUpdate"
                            Return Command_BeginProgramUpdate()

                        Case 5005 '"QueryClients, Client GUID, Client Version, Client Status"
                            Return Command_QueryClients()

                    End Select

                Case Else
                    oStats.UnknownCommand += 1
                    Log.Write("UnknownCommand " & oCommand.Command, lConnectionID)
                    Return MTMSResponse.Status_UnknownCommand
            End Select
        Catch ex As Exception
            Log.AppError("Command", lConnectionID)
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Requests the checks for a login from the POS and builds the terminal menu. The menu is a 0
    ''' byte, the title length and title, the check count as Short, a block of check IDs led by byte
    ''' 8, then the check texts. Each Check element creates or updates a cached Check with its
    ''' receipt number, amount and transaction type. Later commands can then find it by ID.
    ''' </summary>
    Private Function Command_GetChecks(ByVal sData As Byte(), ByVal sSearchOrder As String, ByVal sLoginField As String) As IMTMSResponse
        Try

            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)
            Dim iTerminaal As Integer = oRequest.ReadTAG_Integer("91")
            Dim iSalesPoint As Integer = oRequest.ReadTAG_Integer("95")
            Dim sUser As String = oRequest.ReadTAG_String("96")
            Dim sLogin As String = oRequest.ReadTAG_String("94")
            Dim iSeq As Integer = oRequest.ReadTAG_Integer("93")

            Dim sRequest As String

            ' The array elements are joined by String.Concat. Integer elements are converted to
            ' text when the array is built, and the user and login values are XML-escaped.
            Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                "<Message ID=""Checks"" Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
                "<Info Terminal=""", iTerminaal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sUser), _
                """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf & _
                "    <Data>" & vbCrLf & "        <User ", _
                sLoginField, "=""", System.Security.SecurityElement.Escape(sLogin), """ SalesPoint=""", iSalesPoint, """ SearchOrder=""", sSearchOrder, """/>" & vbCrLf & "    </Data>" & vbCrLf & "</Message>"}

            sRequest = String.Concat(arrData)

            Log.Write(sRequest)

            Dim oCommandToSend As New MTMSInterface.MTMSCommand(1)
            oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)

            Dim oResponse As IMTMSResponse = SendReceive(oCommandToSend)
            ' A transport failure is reported to the terminal as the SendReceiveFailed text;
            ' SendReceive has already logged and counted it.
            If oResponse.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
            sRequest = GeneralConvert.Bytes2String(oResponse.Data)
            Log.Write(sRequest)


            'XML analyse - Parse xml format response data
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(sRequest)
            Dim oNode As System.Xml.XmlNode
            'PHASE 1 = Examining result - POS error
            oNode = oDoc.SelectSingleNode("Message/Status")
            If oNode Is Nothing Then
                Log.Write("Error: Missing Message/Status node")
                Return MTMSResponse.Status_FAILED
            End If
            If oNode.Attributes("Result") Is Nothing Then
                Log.Write("Error: Result attribute missing")
                Return MTMSResponse.Status_FAILED
            End If
            Dim sResult As String = oNode.Attributes("Result").Value

            ' Any Result other than "0" is a POS refusal. Its Text attribute goes to the terminal,
            ' or the method name plus " POS error" when that attribute is absent.
            If sResult <> "0" Then
                Dim sPOSSpecificError As String = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                Log.Write("Login request failed - error code: " & sResult & " - " & sPOSSpecificError & " - Terminal: " & iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
            End If
            'Checks
            Dim oMessage As New UnsafeBufferAllocatedDynamic(512)
            Dim oChID As New UnsafeBufferAllocatedDynamic(128)
            oChID.Write(CByte(8))
            Dim oTexts As New UnsafeBufferAllocatedDynamic(256)
            Dim chk As Check
            Dim sTitle As String = GetTextByEnum(eMessages.LoginTitle)
            oMessage.Write(CByte(&H0)) 'Opaque 
            ' A single length byte: a title longer than 255 characters makes CByte throw, and the
            ' command answers FAILED.
            oMessage.Write(CByte(sTitle.Length)) 'Length byte
            oMessage.Write(GeneralConvert.String2Bytes(sTitle))

            oNode = oDoc.SelectSingleNode("Message/Data")

            Dim sName As String
            Dim iCount As Short
            Dim lID As Long
            For Each oNode In oNode.ChildNodes
                sName = oNode.Name
                Select Case sName
                    Case "Check"
                        iCount += 1S
                        ' ChkID, ReceiptNro, Amount and TransactionType must be present on every
                        ' Check element; a missing one throws, and the whole list answers FAILED.
                        lID = CLng(oNode.Attributes("ChkID").Value)
                        chk = GetCheckByID(lID)
                        If chk Is Nothing Then
                            chk = New Check
                            chk.ChkID = lID
                            arrChecks.Add(chk)
                        End If

                        oChID.Write(lID)
                        chk.ReceiptNro = oNode.Attributes("ReceiptNro").Value
                        chk.Amount = CInt(oNode.Attributes("Amount").Value)
                        ' Goes through the Check property, so any nonzero POS value becomes
                        ' transaction type 1.
                        chk.TransactionType = CInt(oNode.Attributes("TransactionType").Value)

                        If oTexts.Len > 0 Then oTexts.Write(CByte(10))
                        ' Each text is cut to 16 characters before Str2EFT, and texts are
                        ' separated by byte 10. The block ends with 0 only when at least one text
                        ' was written.
                        oTexts.Write(GeneralConvert.String2Bytes(GeneralConvert.Str2EFT(Left(oNode.Attributes("Text").Value, 16))))
                End Select
            Next
            If oTexts.Len > 0 Then oTexts.Write(CByte(0))

            ' Zero Check elements give the NoChecks text rather than an empty menu.
            If iCount = 0 Then
                Log.Write("No checks for login: " & sLogin)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.NoChecks))
            End If

            oMessage.Write(iCount) 'Sequence numero
            oMessage.Write(oChID.Read)
            oMessage.Write(oTexts.Read)

            Return New MTMSResponse(MTMSStatus.OK, oMessage.Read)

        Catch
            Log.AppError("Command_GetChecks")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Sends the same POS request as Command_GetChecks, but the terminal needs exactly one check. A
    ''' second Check element stops with ResolveCheckFailed, with " /" and the sales point appended
    ''' when that is not 0 (for example " /4"). The single check is cached and its ID returned as
    ''' Long bytes.
    ''' </summary>
    Private Function Command_GetChecksPed(ByVal sData As Byte(), ByVal sSearchOrder As String, ByVal sLoginField As String) As IMTMSResponse
        Try

            Const iCommand As Integer = 1

            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)
            Dim iTerminaal As Integer = oRequest.ReadTAG_Integer("91")
            Dim iSalesPoint As Integer = oRequest.ReadTAG_Integer("95")
            Dim sUser As String = oRequest.ReadTAG_String("96")
            Dim sLogin As String = oRequest.ReadTAG_String("94")
            Dim iSeq As Integer = oRequest.ReadTAG_Integer("93")
            Dim sRequest As String

            Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                "<Message ID=""Checks"" Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
                "<Info Terminal=""", iTerminaal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sUser), _
                """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf & _
                "    <Data>" & vbCrLf & "        <User ", _
                sLoginField, "=""", System.Security.SecurityElement.Escape(sLogin), """ SalesPoint=""", iSalesPoint, """ SearchOrder=""", sSearchOrder, """/>" & vbCrLf & "    </Data>" & vbCrLf & "</Message>"}

            sRequest = String.Concat(arrData)

            Log.Write(sRequest)

            Dim oCommandToSend As New MTMSInterface.MTMSCommand(iCommand)
            oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)

            Dim oResponse As IMTMSResponse = SendReceive(oCommandToSend)
            If oResponse.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
            sRequest = GeneralConvert.Bytes2String(oResponse.Data)
            Log.Write(sRequest)

            'XML analyse - Parse xml format response data
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(sRequest)
            Dim oNode As System.Xml.XmlNode
            'PHASE 1 = Examining result - POS error
            oNode = oDoc.SelectSingleNode("Message/Status")
            If oNode Is Nothing Then
                Log.Write("Error: Missing Message/Status node")
                Return MTMSResponse.Status_FAILED
            End If
            If oNode.Attributes("Result") Is Nothing Then
                Log.Write("Error: Result attribute missing")
                Return MTMSResponse.Status_FAILED
            End If
            Dim sResult As String = oNode.Attributes("Result").Value

            If sResult <> "0" Then
                Dim sPOSSpecificError As String = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                Log.Write("Login request failed - error code: " & sResult & " - " & sPOSSpecificError & " - Terminal: " & iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
            End If
            'Checks

            oNode = oDoc.SelectSingleNode("Message/Data")

            Dim sName As String
            Dim iCount As Short
            Dim lID As Long
            Dim chk As Check
            For Each oNode In oNode.ChildNodes
                sName = oNode.Name
                Select Case sName
                    Case "Check"
                        iCount += 1S
                        If iCount > 1 Then
                            Log.Write("Unable to resolve single check for Login/SalesPoint: " & sLogin & "/" & iSalesPoint, iTerminaal)
                            If iSalesPoint = 0 Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.ResolveCheckFailed))
                            Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.ResolveCheckFailed) & " /" & iSalesPoint)
                        End If
                        lID = CLng(oNode.Attributes("ChkID").Value)
                        chk = GetCheckByID(lID)
                        If chk Is Nothing Then
                            chk = New Check
                            chk.ChkID = lID
                            arrChecks.Add(chk)
                        End If
                        chk.ReceiptNro = oNode.Attributes("ReceiptNro").Value
                        chk.Amount = CInt(oNode.Attributes("Amount").Value)
                        chk.TransactionType = CInt(oNode.Attributes("TransactionType").Value)

                End Select
            Next

            If iCount = 0 Then
                Log.Write("No checks for login: " & sLogin)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.NoChecks))
            End If

            ' lID holds the only check's ID here, since iCount is exactly 1.
            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Long2Bytes(lID))

        Catch
            Log.AppError("Command_GetChecksPed")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Binary request of terminal, length and check ID. It only confirms the check is in the cache
    ''' and echoes its ID.
    ''' </summary>
    Private Function Command_GetTotalPed(ByVal sData As Byte()) As IMTMSResponse
        Try
            Dim oRequest As New UnsafeBufferAllocatedDynamic(sData)
            Dim iTerminal As Integer = oRequest.ReadInteger
            Dim iLength As Integer = oRequest.ReadInteger
            Dim lID As Long = oRequest.ReadLong
            Dim oCheck As Check = GetCheckByID(lID)

            If oCheck Is Nothing Then
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iTerminal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckNotFound))
            End If

            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Long2Bytes(lID))
        Catch
            Log.AppError("Command_GetTotalPed")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' BER-TLV variant. It clears ConfirmAmountZero so an earlier zero confirmation does not carry
    ''' over. When a bonus request marked the check, it first asks the POS for a new amount through
    ''' Command_ChangeAmountRequest with original amount 0.
    ''' </summary>
    Private Function Command_GetTotalPed2(ByVal sData As Byte()) As IMTMSResponse
        Try
            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)
            Dim iTerminal As Integer = oRequest.ReadTAG_Integer("91")
            Dim lID As Long = GeneralConvert.Bytes2Long(oRequest.ReadTAG_Bytes("94"))
            Dim oCheck As Check = GetCheckByID(lID)

            If oCheck Is Nothing Then
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iTerminal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckNotFound))
            End If
            oCheck.ConfirmAmountZero = False
            If oCheck.ValidateAmount Then

                ' Rebuilds a request in the shape Command_ChangeAmountRequest reads. It keeps the
                ' original request's tags, and tag 94 holds a nested TLV of amount 0 and the check
                ' ID in GetData's encoding. Terminal, sales point, sequence and user therefore
                ' come from the terminal's own request.
                Dim oChangeAmountReq As New BER_TLV
                oChangeAmountReq.WriteTAG("81", GeneralConvert.Int2Bytes(0))
                oChangeAmountReq.WriteTAG("9F997F", GeneralConvert.GetBytes(Long2BDCBytes(lID), 6, 2))
                Dim sResult As Byte()
                oChangeAmountReq.MessageGet(sResult)
                oRequest.WriteTAG("94", sResult)
                oRequest.MessageGet(sResult)

                Dim oResponse As IMTMSResponse
                ' The returned amount is not used. The call matters because it updates the cached
                ' Amount and sets ConfirmAmountZero when the POS answers 0.
                oResponse = Command_ChangeAmountRequest(sResult)
                ' With the default -1, a failed change-amount answer is returned to the terminal.
                ' Setting BreakOnChangeAmountFailure to 0 ignores the failure and still returns
                ' OK.
                If oResponse.Status <> MTMSStatus.OK AndAlso Setting.BreakOnChangeAmountFailure <> 0 Then Return oResponse

            End If
            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Long2Bytes(lID))
        Catch
            Log.AppError("Command_GetTotalPed2")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Looks up the cached check from a binary request and returns its payment TLV from GetData,
    ''' with the option bytes taken from settings. In debug mode the TLV is decoded into the log.
    ''' </summary>
    Private Function Command_CreatePayment(ByVal sData As Byte()) As IMTMSResponse
        Try
            Dim oData As New UnsafeBufferAllocatedDynamic(sData)
            Dim iPos As Integer = oData.ReadInteger
            Dim iLength As Integer = oData.ReadInteger
            Dim lID As Long = oData.ReadLong

            Dim oCheck As Check = GetCheckByID(lID)
            If oCheck Is Nothing Then 'Not found
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iPos)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckNotFound))
            End If
            Dim oPayment As Byte() = oCheck.GetData(Setting.ReceiptTAG, CByte(Setting.PrintingOptions), CByte(Setting.ConfirmAmountOption), CByte(Setting.LoyaltyOption), CByte(Setting.ReceiptInResponse))
            If Setting.DebugMode Then
                Dim oTemp As New BER_TLV
                oTemp.MessagePut(oPayment)
                Log.Write(oTemp.DebugMessage)
            End If
            Return New MTMSResponse(MTMSStatus.OK, oPayment)
        Catch
            Log.AppError("Command_CreatePayment")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Asks the POS to lock a cached check. It builds a Lock message, counts the attempt in Lock,
    ''' and requires Result 0 and the same ChkID back; a refusal counts in LockFailed.
    ''' </summary>
    Private Function Command_Lock(ByVal sData As Byte()) As IMTMSResponse
        Try
            Dim iTerminaal As Integer
            Dim iSalesPoint As Integer
            Dim lID, lID2 As Long
            Dim iSeq As Integer

            Dim oCommandToSend As MTMSInterface.MTMSCommand

            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)
            iTerminaal = oRequest.ReadTAG_Integer("91")
            iSalesPoint = oRequest.ReadTAG_Integer("95")
            ' Here the check ID arrives as raw Long bytes in tag 94, unlike the packed-decimal
            ' form inside payment TLVs.
            lID = GeneralConvert.Bytes2Long(oRequest.ReadTAG_Bytes("94"))
            iSeq = oRequest.ReadTAG_Integer("93")
            Dim sUser As String = oRequest.ReadTAG_String("96")

            Dim oCheck As Check = GetCheckByID(lID)
            If oCheck Is Nothing Then 'Not found
                oStats.CheckNotFound += 1
                Log.Write("Check not found", iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckNotFound))
            End If


            Dim sRequest As String
            Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
               "<Message ID=""Lock"" Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
               "<Info Terminal=""", iTerminaal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sUser), _
               """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf &
               "    <Data>" & vbCrLf & "        <Check ChkID=""", lID, """/>" & vbCrLf & _
               "    </Data>" & vbCrLf & "</Message>"}

            sRequest = String.Concat(arrData)


            Log.Write(sRequest, iTerminaal)

            oCommandToSend = New MTMSInterface.MTMSCommand(1)

            oStats.Lock += 1
            oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)

            Dim oResponse As IMTMSResponse = SendReceive(oCommandToSend)
            If oResponse.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
            sRequest = GeneralConvert.Bytes2String(oResponse.Data)
            Log.Write(sRequest, iTerminaal)


            'XML analyse
            'Parse xml format response data
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(sRequest)
            'PHASE 1 = Examining result - POS error
            Dim oNode As System.Xml.XmlNode
            oNode = oDoc.SelectSingleNode("Message/Status")
            If oNode Is Nothing Then
                Log.Write("Error: Missing Message/Status node")
                Return MTMSResponse.Status_FAILED
            End If
            If oNode.Attributes("Result") Is Nothing Then
                Log.Write("Error: Result attribute missing")
                Return MTMSResponse.Status_FAILED
            End If
            Dim sResult As String = oNode.Attributes("Result").Value

            If sResult <> "0" Then
                oStats.LockFailed += 1
                Dim sPOSSpecificError = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                Log.Write("Lock request failed - error code: " & sResult & " - " & sPOSSpecificError, iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
            End If

            oNode = oDoc.SelectSingleNode("Message/Data/Check")
            lID2 = CLng(oNode.Attributes("ChkID").Value)

            ' The POS must echo the requested ID. A different one is reported as CheckIDMismatch
            ' instead of acting on another check.
            If lID <> lID2 Then
                Log.Write("Different Check ID in response: " & lID & "/" & lID2, iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckIDMismatch))
            End If

            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Long2Bytes(lID))

        Catch
            Log.AppError("Command_Lock")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Handles the terminal's payment result. Tag 94 holds the terminal's TLV, tag 9F9907 is its
    ''' result code, and the check ID is read as 6 packed-decimal bytes. A nonzero result unlocks
    ''' the check at the POS and answers NotApproved. A zero result goes to Command_Pay, once for a
    ''' plain payment or once per BF990B entry for a split payment.
    ''' </summary>
    Private Function Command_CheckPayment(ByRef sData As Byte()) As IMTMSResponse
        Try
            Dim bLastPayment As Boolean

            Dim oCommandToSend As MTMSInterface.MTMSCommand
            Dim sResponse2 As String
            Dim sRequest As String

            Dim iTerminaal As Integer, iSalesPoint As Integer, iSeq As Integer

            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)
            iTerminaal = oRequest.ReadTAG_Integer("91")
            iSalesPoint = oRequest.ReadTAG_Integer("95")
            iSeq = oRequest.ReadTAG_Integer("93")
            Dim sLogin As String = oRequest.ReadTAG_String("96")
            Dim oPayment As New BER_TLV
            Dim iRet As Integer
            oPayment.MessagePut(oRequest.ReadTAG_Bytes("94")) 'FROM pre-info
            If Setting.DebugMode Then Log.Write(oPayment.DebugMessage, iTerminaal)
            iRet = oPayment.ReadTAG_Integer("9F9907")
            Dim lID As Long = BCD2Long(oPayment.ReadTAG_Bytes("9F997F"), 6)

            Dim oCheck As Check = GetCheckByID(lID)
            If oCheck Is Nothing = False Then
                ' ConfirmAmountZero turns a denied result into approval. For example, result 5
                ' with the flag set becomes 0, and the pay path runs, where Command_Pay sends
                ' total 0.
                If oCheck.ConfirmAmountZero AndAlso iRet <> 0 Then
                    oStats.ConfirAmountZero += 1
                    Log.Write("Assume check is already fully paid since amount has been set to zero on confirm amount reguest. Overriding payment status ")
                    iRet = 0
                End If
            End If

            If iRet <> 0 Then 'Payment not approved - unlock the check
                oStats.PaymentDenied += 1
                Dim sStatusText As String = oPayment.ReadTAG_String("9F992F")
                If sStatusText <> vbNullString Then
                    Log.Write("Payment not approved - Status: " & iRet & " (" & sStatusText & ")", iTerminaal)
                Else
                    Log.Write("Payment not approved - Status: " & iRet, iTerminaal)
                End If


                Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                    "<Message ID=""UnLock"" Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
                    "<Info Terminal=""", iTerminaal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sLogin), """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf & _
                    "    <Data>" & vbCrLf & "        <Check ChkID=""", lID, _
                    """/>" & vbCrLf & "    </Data>" & vbCrLf & "</Message>"}
                sRequest = String.Concat(arrData)

                Log.Write(sRequest, iTerminaal)

                oCommandToSend = New MTMSInterface.MTMSCommand(1)
                oStats.UnLock += 1
                oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)

                Dim oResponse2 As IMTMSResponse = SendReceive(oCommandToSend)
                If oResponse2.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
                sResponse2 = GeneralConvert.Bytes2String(oResponse2.Data)
                Log.Write(sResponse2, iTerminaal)

                'XML analyse
                'Parse xml format response data
                Dim oDoc As New System.Xml.XmlDocument
                oDoc.XmlResolver = Nothing
                oDoc.LoadXml(sResponse2)
                'PHASE 1 = Examining result - POS error
                Dim oNode As System.Xml.XmlNode
                oNode = oDoc.SelectSingleNode("Message/Status")
                If oNode Is Nothing Then
                    Log.Write("Error: Missing Message/Status node")
                    Return MTMSResponse.Status_FAILED
                End If
                If oNode.Attributes("Result") Is Nothing Then
                    Log.Write("Error: Result attribute missing")
                    Return MTMSResponse.Status_FAILED
                End If
                Dim sResult As String = oNode.Attributes("Result").Value

                If sResult <> "0" Then
                    oStats.UnLockFailed += 1
                    Dim sPOSSpecificError As String = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                    If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                    Log.Write("UnLock request failed - error code: " & sResult & " - " & sPOSSpecificError, iTerminaal)
                    Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
                End If

                oNode = oDoc.SelectSingleNode("Message/Data/Check")
                Dim lID2 As Long = CLng(oNode.Attributes("ChkID").Value)

                If lID <> lID2 Then
                    Log.Write("Different Check ID in response: " & lID & "/" & lID2, iTerminaal)
                    Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckIDMismatch))
                End If

                ' Even a confirmed unlock answers NotApproved, since the payment itself was not
                ' approved.
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.NotApproved))
            End If

            ' Payment goes ahead for an unknown check, and Command_Pay then creates a cache entry
            ' from the pay response.
            If oCheck Is Nothing Then
                oStats.CheckNotFound += 1
                Log.Warning("Check not found, trying to pay anyway CheckID=" & lID, iTerminaal)
            End If

            ' Receipts are built once from the top-level payment TLV. In a split payment they go
            ' only to the sub-payment whose 9F9926 is 1; otherwise to the single payment.
            Dim sCustomerReceiptNode As String = CreateReceiptNode("CustomerReceipt", oPayment.ReadTAG_Bytes("9F993A"))
            Dim sControlReceiptNode As String = CreateReceiptNode("ControlReceipt", oPayment.ReadTAG_Bytes("9F9939"))

            Dim sRetPay As Byte()
            ' ReadTAG reports whether a BF990B entry exists. Without one there is a single
            ' payment, which also unlocks the check.
            If oPayment.ReadTAG("BF990B", sRetPay) = False Then 'No distributed payment
                Return Command_Pay(lID, oPayment, oRequest, oCheck, True, sCustomerReceiptNode, sControlReceiptNode)
            Else  'In splitted payment lock is removed on last payment
                Dim oPaymentIndex As New BER_TLV
                Dim oPayResponse As IMTMSResponse
                bLastPayment = False
                Dim tag As BER_TLV.TAG
                Dim i1, i2 As Integer
                ' The first pass counts the BF990B entries so the second pass knows which one is
                ' last. With three entries, only the third is sent with UnLock True.
                For Each tag In oPayment
                    If GeneralConvert.Bytes2Hex(tag.TAG) = "BF990B" Then i1 += 1
                Next
                For Each tag In oPayment
                    If GeneralConvert.Bytes2Hex(tag.TAG) = "BF990B" Then
                        i2 += 1
                        If i1 = i2 Then bLastPayment = True
                        oPaymentIndex.MessagePut(tag.Data)
                        If oPaymentIndex.ReadTAG_Integer("9F9926") = 1 Then
                            oPayResponse = Command_Pay(lID, oPaymentIndex, oRequest, oCheck, bLastPayment, sCustomerReceiptNode, sControlReceiptNode)
                        Else
                            oPayResponse = Command_Pay(lID, oPaymentIndex, oRequest, oCheck, bLastPayment, "", "")
                        End If
                        ' The first failing sub-payment ends the loop, and its response goes to
                        ' the terminal; sub-payments sent before it are not undone here.
                        If oPayResponse.Status <> MTMSStatus.OK Then
                            Return oPayResponse
                        End If
                    End If

                Next
                ' This is the response of the last sub-payment, which is the check ID bytes when
                ' Command_Pay succeeded.
                Return oPayResponse
            End If


        Catch
            Log.AppError("Command_CheckPayment")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Sends one Pay message to the POS and stores the outcome on the cached Check. Amount is total
    ''' minus tip, so Total 2500 with Tip 300 gives Amount 2200, and bUnLock becomes the text True
    ''' or False. After Result 0 and a matching ChkID, the check is created if missing. The optional
    ''' AmountDue, ChangeAmount, BonusAmount, BAN and BANExpiryDate attributes then update it for
    ''' later pre-info and amount-due commands.
    ''' </summary>
    Private Function Command_Pay(ByVal lID As Long, ByVal oPayment As BER_TLV, ByVal oRequest As BER_TLV, ByVal oCheck As Check, _
    ByVal bUnLock As Boolean, ByVal sCustomerReceipt As String, ByVal sControlReceipt As String) As IMTMSResponse
        Try
            Dim lID2 As Long
            Dim iAmount As Integer = oPayment.ReadTAG_Integer("81")
            Dim iTerminaal As Integer, iSalesPoint As Integer, iSeq As Integer
            Dim iTip As Integer = oPayment.ReadTAG_Integer("9F9902")
            Dim iIssuer As Short = GeneralConvert.Bytes2Short(oPayment.ReadTAG_Bytes("9F990B"))
            Dim sArchiveId As String = oPayment.ReadTAG_Hex("9F9904")
            iTerminaal = oRequest.ReadTAG_Integer("91")
            iSalesPoint = oRequest.ReadTAG_Integer("95")
            iSeq = oRequest.ReadTAG_Integer("93")
            Dim sUser As String = oRequest.ReadTAG_String("96")
            Dim iFinancial As Integer = oPayment.ReadTAG_Integer("9F9926")
            Dim iDenyBonus As Integer = oPayment.ReadTAG_Integer("9F994E")
            If oCheck IsNot Nothing Then
                ' FinancialStatus 2 sets BonusReversed for a refund-type check and clears it
                ' otherwise, which decides whether GetBonusData returns data.
                If iFinancial = 2 Then oCheck.BonusReversed = (oCheck.TransactionType = 1)
                ' A zero confirmation forces FinancialStatus 1 and total 0 for this pay. The flag
                ' is consumed, so later sub-payments are sent with their own amounts.
                If oCheck.ConfirmAmountZero Then
                    iFinancial = 1
                    iAmount = 0
                    oCheck.ConfirmAmountZero = False
                End If
            End If
            Dim sResponse As String, sRequest As String
            Dim oCommandToSend As MTMSInterface.MTMSCommand

            Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                "<Message ID=""Pay"" Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
                "<Info Terminal=""", iTerminaal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sUser), _
                """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf & _
                "    <Data>" & vbCrLf & "        <Check ChkID=""", lID, """ Amount=""", iAmount - iTip, """ Tip=""", iTip, _
                """ Total=""", iAmount, """ IssuerID=""", iIssuer, """ ArchiveID=""", sArchiveId, _
                """ FinancialStatus=""", iFinancial, """ DenyBonus=""", iDenyBonus, """ UnLock=""", bUnLock, """/>" & vbCrLf & _
                sCustomerReceipt, sControlReceipt & "    </Data>" & vbCrLf & "</Message>"}

            sRequest = String.Concat(arrData)


            Log.Write(sRequest, iTerminaal)

            oCommandToSend = New MTMSInterface.MTMSCommand(1)
            oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)

            Dim oResponse As IMTMSResponse = SendReceive(oCommandToSend)
            If oResponse.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
            sResponse = GeneralConvert.Bytes2String(oResponse.Data)
            Log.Write(sResponse, iTerminaal)


            'XML analyse
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(sResponse)
            Dim oNode As System.Xml.XmlNode
            'PHASE 1 = Examining result - POS error
            oNode = oDoc.SelectSingleNode("Message/Status")
            If oNode Is Nothing Then
                Log.Write("Error: Missing Message/Status node")
                Return MTMSResponse.Status_FAILED
            End If
            If oNode.Attributes("Result") Is Nothing Then
                Log.Write("Error: Result attribute missing")
                Return MTMSResponse.Status_FAILED
            End If
            Dim sResult As String = oNode.Attributes("Result").Value

            If sResult <> "0" Then
                Dim sPOSSpecificError As String = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                Log.Write("Pay request failed - error code: " & sResult & " - " & sPOSSpecificError, iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
            End If

            oNode = oDoc.SelectSingleNode("Message/Data/Check")
            lID2 = CLng(oNode.Attributes("ChkID").Value)

            If lID <> lID2 Then
                Log.Write("Different Check ID in response: " & lID & "/" & lID2, iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckIDMismatch))
            End If

            oStats.PaymentOK += 1
            If oCheck Is Nothing Then
                oCheck = New Check
                oCheck.ChkID = lID
                arrChecks.Add(oCheck)
            End If


            ' The response's Check element must carry a Closed attribute; "1" marks the check
            ' closed, and any other value leaves it open.
            oCheck.Closed = oNode.Attributes("Closed").Value = "1"

            ' AmountDue replaces the cached Amount and sets the one-shot flag read by command 82.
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

            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Long2Bytes(lID))

        Catch
            Log.AppError("Command_Pay")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Fetches a receipt (Message ID "Receipt" for command 40, "PreReceipt" for 301) and renders
    ''' its ReceiptLine elements into terminal printer bytes. Each line switches on its styles and
    ''' writes its text through Str2EFT. It then resets condensed with 18 and bold or double height
    ''' with ESC F, ends with byte 10, and closes the background with ESC B 0. Seven line feeds end
    ''' the receipt.
    ''' </summary>
    Private Function Command_GetReceipt(ByVal sData As Byte(), ByVal sPrintCommand As String) As IMTMSResponse
        Try
            Const iCommand As Integer = 1
            Dim iTerminaal As Integer, iSalesPoint As Integer, iSeq As Integer, lID2 As Long

            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)
            iTerminaal = oRequest.ReadTAG_Integer("91")
            iSalesPoint = oRequest.ReadTAG_Integer("95")
            Dim lID As Long = GeneralConvert.Bytes2Long(oRequest.ReadTAG_Bytes("94"))
            iSeq = oRequest.ReadTAG_Integer("93")
            Dim sUser As String = oRequest.ReadTAG_String("96")

            Dim sResponse As String, sRequest As String

            Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                "<Message ID=""", sPrintCommand, """ Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
                "<Info Terminal=""", iTerminaal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sUser), _
                """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf & _
                "    <Data>" & vbCrLf & "        <Check ChkID=""", lID, """/>" & vbCrLf & "    </Data>" & vbCrLf & "</Message>"}

            sRequest = String.Concat(arrData)

            Log.Write(sRequest, iTerminaal)

            Dim oCommandToSend As New MTMSInterface.MTMSCommand(iCommand)
            oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)


            Dim oResponse As IMTMSResponse = SendReceive(oCommandToSend)
            If oResponse.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
            sResponse = GeneralConvert.Bytes2String(oResponse.Data)
            Log.Write(sResponse, iTerminaal)


            'XML analyse
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(sResponse)
            Dim oNode As System.Xml.XmlNode
            'PHASE 1 = Examining result - POS error
            oNode = oDoc.SelectSingleNode("Message/Status")
            If oNode Is Nothing Then
                Log.Write("Error: Missing Message/Status node")
                Return MTMSResponse.Status_FAILED
            End If
            If oNode.Attributes("Result") Is Nothing Then
                Log.Write("Error: Result attribute missing")
                Return MTMSResponse.Status_FAILED
            End If
            Dim sResult As String = oNode.Attributes("Result").Value

            If sResult <> "0" Then
                Dim sPOSSpecificError As String = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                Log.Write("Receipt request failed - error code: " & sResult & " - " & sPOSSpecificError, iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
            End If

            oNode = oDoc.SelectSingleNode("Message/Data/Check")
            lID2 = CLng(oNode.Attributes("ChkID").Value)

            If lID <> lID2 Then
                Log.Write("Different Check ID in receipt response: " & lID & "/" & lID2, iTerminaal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckIDMismatch))
            End If

            oNode = oDoc.SelectSingleNode("Message/Data")
            Log.Debug(CStr(oNode Is Nothing))

            Dim sName As String
            Dim oData As New UnsafeBufferAllocatedDynamic(1024)
            Dim bBackground As Boolean, bCondensed As Boolean, bDoubleWidth As Boolean, bDoubleHeight As Boolean, bBold As Boolean
            For Each oNode In oNode.ChildNodes
                sName = oNode.Name
                Select Case sName
                    Case "ReceiptLine"
                        ' Styles are reset for every line, so one line's attributes never carry
                        ' into the next.
                        bBackground = False
                        bCondensed = False
                        bDoubleWidth = False
                        bDoubleHeight = False
                        bBold = False

                        ' Attribute names and values are compared exactly as the POS writes them,
                        ' including the spellings DoubleHeigth and Condenced and the value "True";
                        ' "true" would not match.
                        If oNode.Attributes("BackGround") IsNot Nothing AndAlso oNode.Attributes("BackGround").Value = "WB" Then
                            bBackground = True
                        End If
                        If oNode.Attributes("Bold") IsNot Nothing AndAlso oNode.Attributes("Bold").Value = "True" Then
                            bBold = True
                        End If

                        If oNode.Attributes("DoubleWidth") IsNot Nothing AndAlso oNode.Attributes("DoubleWidth").Value = "True" Then
                            bDoubleWidth = True
                        End If
                        If oNode.Attributes("DoubleHeigth") IsNot Nothing AndAlso oNode.Attributes("DoubleHeigth").Value = "True" Then
                            bDoubleHeight = True
                        End If
                        If oNode.Attributes("Condenced") IsNot Nothing AndAlso oNode.Attributes("Condenced").Value = "True" Then
                            bCondensed = True
                        End If

                        If bBackground Then
                            oData.Write(CByte(27))
                            oData.Write(CByte(Asc("B")))
                            oData.Write(CByte(49))
                        End If
                        If bDoubleHeight Then
                            oData.Write(CByte(27))
                            oData.Write(CByte(Asc("H")))
                        End If
                        If bBold Then
                            oData.Write(CByte(27))
                            oData.Write(CByte(Asc("E")))
                        End If
                        If bCondensed Then
                            oData.Write(CByte(15))
                        End If
                        If bDoubleWidth Then
                            oData.Write(CByte(14))
                        End If
                        ' A line with no Text or an empty one still gets its style bytes and a
                        ' line feed, which prints a blank line.
                        If oNode.Attributes("Text") IsNot Nothing AndAlso oNode.Attributes("Text").Value.Length > 0 Then
                            oData.Write(GeneralConvert.Str2EFT(oNode.Attributes("Text").Value))
                        End If
                        If bCondensed Then oData.Write(CByte(18))
                        If bBold OrElse bDoubleHeight Then
                            oData.Write(CByte(27))
                            oData.Write(CByte(Asc("F")))
                        End If
                        oData.Write(CByte(10))

                        If bBackground Then
                            oData.Write(CByte(27))
                            oData.Write(CByte(Asc("B")))
                            oData.Write(CByte(48))
                        End If

                End Select
            Next

            oData.Write(CByte(10))
            oData.Write(CByte(10))
            oData.Write(CByte(10))
            oData.Write(CByte(10))
            oData.Write(CByte(10))
            oData.Write(CByte(10))
            oData.Write(CByte(10))
            Return New MTMSResponse(MTMSStatus.OK, oData.Read)

        Catch
            Log.AppError("Command_GetReceipt")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Forwards a bonus card request to the POS, built from the terminal's nested TLV: issuer,
    ''' bonus account number, expiry, action byte, usage name and additional info. It marks a cached
    ''' check with ValidateAmount before sending. The next Command_GetTotalPed2 for that check then
    ''' asks for a new amount, even if this request is refused. Success answers OK with no data.
    ''' </summary>
    Private Function Command_BonusRequest(ByVal sData As Byte()) As IMTMSResponse
        Try

            Dim lID2 As Long


            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)

            Dim iTerminal As Integer = oRequest.ReadTAG_Integer("91")
            Dim iSalesPoint As Integer = oRequest.ReadTAG_Integer("95")
            Dim iSeq As Integer = oRequest.ReadTAG_Integer("93")
            Dim sUser As String = oRequest.ReadTAG_String("96")


            Dim oData As New BER_TLV
            oData.MessagePut(oRequest.ReadTAG_Bytes("94"))
            Dim lID As Long = BCD2Long(oData.ReadTAG_Bytes("9F997F"), 6)
            Dim iIssuerID As Short = GeneralConvert.Bytes2Short(oData.ReadTAG_Bytes("9F990B"))
            Dim bAction As Byte = oData.ReadTAG_Bytes("9F9932")(0)
            Dim oCheck As Check = GetCheckByID(lID)
            If oCheck Is Nothing = False Then oCheck.ValidateAmount = True

            Dim sResponse As String, sRequest As String

            'Phase 1 - Bonus
            Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                "<Message ID=""Bonus"" Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
                "<Info Terminal=""", iTerminal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sUser), _
                """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf & _
                "    <Data>" & vbCrLf & "        <Check ChkID=""", lID, """ IssuerID=""", iIssuerID, """ BAN=""", System.Security.SecurityElement.Escape(GetNullTerminatedString(oData.ReadTAG_Bytes("9F990E"))), _
                """ BANExpiryDate=""", System.Security.SecurityElement.Escape(oData.ReadTAG_String("9F9919")), """ Action=""", CByte(oData.ReadTAG_Bytes("9F9932")(0)), """ UsageName=""", System.Security.SecurityElement.Escape(GetNullTerminatedString(oData.ReadTAG_Bytes("9F990F"))), _
                """ AdditionalInfo=""", System.Security.SecurityElement.Escape(oData.ReadTAG_String("9F992E")), """/>" & vbCrLf & _
                "    </Data>" & vbCrLf & "</Message>"}

            ' In the array above, the account number and usage name were cut at their first zero
            ' byte by GetNullTerminatedString and, like the other text values, XML-escaped.
            sRequest = String.Concat(arrData)

            Log.Write(sRequest, iTerminal)

            Dim oCommandToSend = New MTMSInterface.MTMSCommand(1)
            oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)


            Dim oResponse As IMTMSResponse = SendReceive(oCommandToSend)
            If oResponse.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
            sResponse = GeneralConvert.Bytes2String(oResponse.Data)
            Log.Write(sResponse, iTerminal)


            'XML analyse
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(sResponse)
            Dim oNode As System.Xml.XmlNode
            'PHASE 1 = Examining result - POS error
            oNode = oDoc.SelectSingleNode("Message/Status")
            If oNode Is Nothing Then
                Log.Write("Error: Missing Message/Status node")
                Return MTMSResponse.Status_FAILED
            End If
            If oNode.Attributes("Result") Is Nothing Then
                Log.Write("Error: Result attribute missing")
                Return MTMSResponse.Status_FAILED
            End If
            Dim sResult As String = oNode.Attributes("Result").Value

            If sResult <> "0" Then
                Dim sPOSSpecificError As String = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                Log.Write("Receipt request failed - error code: " & sResult & " - " & sPOSSpecificError, iTerminal)
                Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
            End If

            oStats.BonusRequest += 1

            oNode = oDoc.SelectSingleNode("Message/Data/Check")
            lID2 = CLng(oNode.Attributes("ChkID").Value)

            If lID <> lID2 Then
                Log.Write("Different Check ID in receipt response: " & lID & "/" & lID2, iTerminal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckIDMismatch))
            End If
            Return New MTMSResponse(MTMSStatus.OK)
        Catch
            Log.AppError("Command_BonusRequest")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Asks the POS for a new amount for the check, given its original amount and bonus denial
    ''' flag. It answers the terminal with the amount and an optional wrapped info text. A missing
    ''' NewAmount answers CashierNotFound. Otherwise it updates the cached Amount and sets
    ''' ConfirmAmountZero exactly when the new amount is 0.
    ''' </summary>
    Private Function Command_ChangeAmountRequest(ByVal sData As Byte()) As IMTMSResponse
        Try

            Dim lID2 As Long
            Dim iTerminal As Integer, iSalesPoint As Integer, iSeq As Integer


            Dim oRequest As New BER_TLV
            oRequest.MessagePut(sData)
            iTerminal = oRequest.ReadTAG_Integer("91")
            iSalesPoint = oRequest.ReadTAG_Integer("95")
            iSeq = oRequest.ReadTAG_Integer("93")
            Dim sUser As String = oRequest.ReadTAG_String("96")


            Dim oData As New BER_TLV
            Dim iAmount As Integer
            Dim iNewAmount As Integer
            Dim iDenyBonus As Integer
            oData.MessagePut(oRequest.ReadTAG_Bytes("94"))
            Dim lID As Long = BCD2Long(oData.ReadTAG_Bytes("9F997F"), 6)
            iAmount = oData.ReadTAG_Integer("81")
            iDenyBonus = oData.ReadTAG_Integer("9F994E")

            Dim sResponse As String, sRequest As String

            Dim arrData As String() = {"<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                "<Message ID=""ChangeAmount"" Direction=""Request"" Sender=""", Name, """>" & vbCrLf & "    ", _
                "<Info Terminal=""", iTerminal, """ SequenceRef=""", iSeq, """ Login=""", System.Security.SecurityElement.Escape(sUser), _
                """ SalesPoint=""", iSalesPoint, """ />" & vbCrLf & _
            "    <Data>" & vbCrLf & "        <Check ChkID=""", lID, """ OriginalAmount=""", iAmount, """ DenyBonus=""", iDenyBonus, _
            """/>" & vbCrLf & "    </Data>" & vbCrLf & "</Message>"}

            sRequest = String.Concat(arrData)

            Log.Write(sRequest, iTerminal)

            Dim oCommandToSend = New MTMSInterface.MTMSCommand(1)
            oCommandToSend.Data = GeneralConvert.String2Bytes(sRequest)


            Dim oResponse As IMTMSResponse = SendReceive(oCommandToSend)
            If oResponse.Status <> MTMSStatus.OK Then Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.SendReceiveFailed))
            sResponse = GeneralConvert.Bytes2String(oResponse.Data)
            Log.Write(sResponse, iTerminal)


            'XML analyse
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(sResponse)
            Dim oNode As System.Xml.XmlNode
            'PHASE 1 = Examining result - POS error
            oNode = oDoc.SelectSingleNode("Message/Status")
            If oNode Is Nothing Then
                Log.Write("Error: Missing Message/Status node")
                Return MTMSResponse.Status_FAILED
            End If
            If oNode.Attributes("Result") Is Nothing Then
                Log.Write("Error: Result attribute missing")
                Return MTMSResponse.Status_FAILED
            End If
            Dim sResult As String = oNode.Attributes("Result").Value

            If sResult <> "0" Then
                Dim sPOSSpecificError As String = Reflection.MethodBase.GetCurrentMethod.Name & " POS error"
                If oNode.Attributes("Text") IsNot Nothing Then sPOSSpecificError = oNode.Attributes("Text").Value
                Log.Write("ChangeAmount request failed - error code: " & sResult & " - " & sPOSSpecificError, iTerminal)
                Return New MTMSResponse(MTMSStatus.Application_1, sPOSSpecificError)
            End If

            oStats.ChangeAmount += 1

            oNode = oDoc.SelectSingleNode("Message/Data/Check")
            lID2 = CLng(oNode.Attributes("ChkID").Value)

            If lID <> lID2 Then
                Log.Write("Different Check ID in receipt response: " & lID & "/" & lID2, iTerminal)
                Return New MTMSResponse(MTMSStatus.Application_1, GetTextByEnum(eMessages.CheckIDMismatch))
            End If

            Dim oResultData As New BER_TLV
            If oNode.Attributes("NewAmount") Is Nothing Then
                Return New MTMSResponse(MTMSStatus.CashierNotFound)
            Else
                Dim oCheck As Check = GetCheckByID(lID)
                iNewAmount = CInt(oNode.Attributes("NewAmount").Value)
                If oCheck Is Nothing = False Then
                    oCheck.ConfirmAmountZero = (iNewAmount = 0)
                    oCheck.Amount = iNewAmount
                End If
                ' Never returns more than a nonzero original amount: original 5000 with new 6000
                ' returns 5000, and new 3000 returns 3000. Original 0 returns the new amount
                ' unchanged. The cached Amount above keeps the uncapped value.
                If iAmount <> 0 AndAlso iAmount < iNewAmount Then iNewAmount = iAmount
            End If
            oResultData.WriteTAG("81", GeneralConvert.Int2Bytes(iNewAmount))
            If oNode.Attributes("InfoText") IsNot Nothing Then
                ' The info text is converted with Str2EFT, then wrapped by MultilineStr2Eft into
                ' at most four 16-character lines.
                oResultData.WriteTAG("9F9951", MultilineStr2Eft(GeneralConvert.Str2EFT(oNode.Attributes("InfoText").Value)))
            End If

            Dim sResultData As Byte()
            oResultData.MessageGet(sResultData)


            Return New MTMSResponse(MTMSStatus.OK, sResultData)


        Catch
            Log.AppError("Command_ChangeAmountRequest")
            Return MTMSResponse.Status_FAILED
        End Try

    End Function

    ''' <summary>
    ''' Every POS XML request goes through here to the application in PosServerAppId, and the event
    ''' handler must fill oResponse. Only OK responses are timed into the buckets; others count as
    ''' failed and are logged.
    ''' </summary>
    Private Function SendReceive(ByVal oCommand As IMTMSCommand) As IMTMSResponse
        oStats.SendRequest += 1
        Dim dDate As Date = FastDate.Now
        Dim oResponse As IMTMSResponse
        RaiseEvent CommandRedirect(Setting.PosServerAppId, Setting.ApplicationID, 0, oCommand, oResponse)
        If oResponse.Status <> MTMSStatus.OK Then
            oStats.ReceiveResponseFailed += 1
            Log.Write("SendReceive Status=" & oResponse.Status.ToString)
        Else
            AddReceiveTime(dDate, FastDate.Now)
        End If
        Return oResponse
    End Function

    ''' <summary>
    ''' Command 100 lets management trigger the same fetch as scheduled job 1, without touching the
    ''' scheduling flag.
    ''' </summary>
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

    ''' <summary>
    ''' Accepts exactly a 4-byte application ID. For this application it returns the language file
    ''' name; for any other ID, NotAvailable.
    ''' </summary>
    Private Function Command_QueryParameterFileList(ByVal sData As Byte()) As IMTMSResponse
        Try
            If sData Is Nothing OrElse sData.Length <> 4 Then Return MTMSResponse.Status_InvalidParameter
            Dim iAppId As Integer = GeneralConvert.Bytes2Int(sData)
            Dim oResult As New ByteArray
            If iAppId = Setting.ApplicationID Then
                oResult.AppendVar(Setting.LanguageXML)
            Else
                Return MTMSResponse.Status_NotAvailable
            End If
            Return New MTMSResponse(MTMSStatus.OK, oResult.ArrayGet)
        Catch
            Log.AppError("Command_QueryParameterFilelist")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' The payload holds an application ID, then a length-prefixed file name and file contents,
    ''' read in that order through iPos. Only the configured language file is accepted. Contents are
    ''' parsed first, so an invalid file changes nothing. A valid one replaces the in-memory texts
    ''' before the file is written, so a failed write answers FAILED while the new texts stay in
    ''' use.
    ''' </summary>
    Private Function Command_WriteParameterFile(ByRef sData As Byte()) As IMTMSResponse
        Try
            Dim oData As New ByteArray(sData)
            Dim iPos As Integer
            Dim iAppID As Integer = oData.ValueInt(iPos, True)
            Dim sFileName As String = oData.ValueVarString(iPos, True)
            Dim sBinData As Byte() = oData.ValueVarBytes(iPos, True)
            If iAppID = Me.ApplicationID Then
                Select Case sFileName
                    Case Setting.LanguageXML
                        Dim arrMessages As SafeCollection = LoadMessages(GeneralConvert.Bytes2String(sBinData))
                        If arrMessages Is Nothing Then
                            Return MTMSResponse.Status_FAILED
                        Else
                            Me.arrMessages = arrMessages
                            If FileMisc.FileWrite(Setting.ApplicationFolder & Setting.LanguageXML, sBinData) Then
                                Return MTMSResponse.Status_OK
                            Else
                                Return MTMSResponse.Status_FAILED
                            End If
                        End If

                    Case Else
                        Return MTMSResponse.Status_InvalidParameter
                End Select
            Else
                Return MTMSResponse.Status_NotAvailable
            End If
        Catch
            Log.AppError("Command_WriteParameterFile")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Always agrees; no state is checked or prepared.
    ''' </summary>
    Private Function Command_AllowParameterUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowParameterUpdate")
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command_AllowParameterUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Always agrees; no state is checked or prepared.
    ''' </summary>
    Private Function Command_AllowProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowProgramUpdate")
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command_AllowProgramUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Acknowledges without preparing anything.
    ''' </summary>
    Private Function Command_BeginProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("BeginProgramUpdate")
            Return MTMSResponse.Status_OK
        Catch
            Log.AppError("Command_BeginProgramUpdate")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Client queries are not supported and always answer NotAvailable.
    ''' </summary>
    Private Function Command_QueryClients() As IMTMSResponse
        Try
            Log.Debug("QueryClients")
            Return MTMSResponse.Status_NotAvailable
        Catch
            Log.AppError("Command_QueryClients")
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
End Class
