' Velvero.MTMSInterface: the contract between the MTMS server engine, its applications and its servers.
' Written from what MTMSServer (011) and the applications (007-010) call; only those members.

Public Enum MTMSStatus As Integer
    ''' <summary>
    ''' OK, OK_0, Status_OK, Success and Status_Success are all 0, so a comparison against any of
    ''' them matches the same status.
    ''' </summary>
    OK = 0
    OK_0 = 0
    Status_OK = 0
    Success = 0
    Status_Success = 0
    FAILED = 1
    NotOK = 2
    UnknownCommand = 3
    InvalidParameter = 4
    NotAvailable = 5
    ApplicationNotFound = 6
    DatabaseError = 7
    ''' <summary>
    ''' Values from 1000 upward have no named members apart from this one.
    ''' </summary>
    SERVER_ERRORS_BEGIN = 1000
End Enum

Public Interface IMTMSCommand
    Property Command() As Integer
    Property Data() As Byte()
End Interface

Public Interface IMTMSResponse
    Property Status() As MTMSStatus
    Property Data() As Byte()
    ReadOnly Property StatusName() As String
End Interface

Public Interface IStatBag
    ''' <summary>
    ''' sPrefix defaults to "", so a call without it formats the statistics with no prefix.
    ''' </summary>
    Function StatString(Optional ByVal sPrefix As String = "") As String
    Sub Clear()
End Interface

Public Interface IStatProvider
    ReadOnly Property Stats() As IStatBag
End Interface

Public Interface ISettings
    Function List() As String()
    Function Read(ByVal sSetting As String) As Object
    ''' <summary>
    ''' oValue is ByRef, so an implementation may give back an adjusted value through it.
    ''' </summary>
    Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean
    Function ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean
End Interface

Public Interface ISettingsProvider
    ReadOnly Property Settings() As ISettings
End Interface

''' <summary>
''' An application exposes both settings and statistics through the interfaces it inherits.
''' </summary>
Public Interface IApplication
    Inherits ISettingsProvider, IStatProvider
    ''' <summary>
    ''' oCommand and oResponse are ByRef event arguments, so a handler can assign the response, and
    ''' the code raising the event then reads it back.
    ''' </summary>
    Event CommandConnection(ByVal lConnectionID As Long, ByVal iTargetApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    ''' <summary>
    ''' Used where no answer is wanted, so there is no response argument.
    ''' </summary>
    Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iTargetApplicationID As Integer, ByRef oCommand As IMTMSCommand)
    Event CommandRedirect(ByVal iApplicationID As Integer, ByVal iSenderApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    Property ApplicationID() As Integer
    ReadOnly Property Name() As String
    ''' <summary>
    ''' The answer is the return value here, unlike the events, which hand the response back through
    ''' a ByRef argument.
    ''' </summary>
    Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse
    Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long)
    Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long)
    Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean
    Function ServerStart() As Boolean
    Function ServerStop() As Boolean
End Interface

''' <summary>A server engine: owns connections and hands their commands to the MTMS server.</summary>
Public Interface IServer
    Inherits ISettingsProvider
    ''' <summary>
    ''' The server raises this to pass a connection's command to an application; the handler fills
    ''' oResponse.
    ''' </summary>
    Event CommandApplication(ByVal iApplicationID As Integer, ByVal lSenderConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    Event CommandConnection(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    Event CommandConnectionNoResponse(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand)
    ''' <summary>
    ''' Both arguments are ByRef, so a handler may change the connection's name or id before the
    ''' server uses them.
    ''' </summary>
    Event ConnectionOpen(ByRef sConnectionName As String, ByRef lConnectionID As Long)
    Event ConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long)
    Property ApplicationID() As Integer
    ReadOnly Property Name() As String
    ''' <summary>
    ''' bResponse tells the server whether an answer is expected for the command.
    ''' </summary>
    Function Command(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByVal bResponse As Boolean) As IMTMSResponse
    Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean
    Function ServerStart() As Boolean
    Function ServerStop() As Boolean
End Interface

Public Interface IMTMSEngine
    Event ServerStarted()
    Event ServerStopped()
    Function ServerStart() As Boolean
    Function ServerStop() As Boolean
    Function ServerPause() As Boolean
    Function ServerContinue() As Boolean
    Function ServerRestart() As Boolean
    Function Settings(ByVal sXMLFilename As String) As Boolean
    ''' <summary>
    ''' sName is optional and defaults to Nothing.
    ''' </summary>
    Function Stats2String(Optional ByVal sName As String = Nothing) As String
End Interface

Public Interface ILog
    Function Write(ByVal sMessage As String) As Boolean
    Function Write(ByVal sMessage As String, ByVal sSource As String) As Boolean
    Function Write(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean
End Interface

Public Interface ILog2
    Inherits ILog
    ''' <summary>
    ''' Adds a System.Diagnostics entry type (error, warning, information and so on) to the three
    ''' Write forms of ILog.
    ''' </summary>
    Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String) As Boolean
    Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean
    Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean
End Interface

Public Interface ISchedulerJob
    ReadOnly Property Client() As ISchedulerClient
    Property JobID() As Integer
    Property ExcutionDateTime() As Date
    Property State() As Integer
    Property Data() As Object
    Function Execute() As Boolean
End Interface

Public Interface ISchedulerClient
    ''' <summary>
    ''' The job is passed ByRef, so a handler may swap in another job object.
    ''' </summary>
    Event ScheduleJob(ByRef oJob As ISchedulerJob)
    Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean
    ''' <summary>
    ''' oNextRequest is the time passed along with the request for jobs.
    ''' </summary>
    Function RequestJobs(ByVal oNextRequest As Date) As Boolean
End Interface

''' <summary>
''' Error codes are negative, NotHandled is 0, and OK and TransferSuccess share 1.
''' GenericPipeInput.Write counts only a status above 0 as success.
''' </summary>
Public Enum PipeStatus As Integer
    UnExpectedError = -1
    NoItemValue = -2
    NoResponse = -3
    UnKnownItemName = -4
    TransferNameNotSupported = -5
    TransferExceptionMainLoop = -6
    TransferExceptionMissingNameValueParameter = -7
    TransferFailed = -8
    NotHandled = 0
    OK = 1
    TransferSuccess = 1
End Enum

Public Interface IPipeItem
    ReadOnly Property Name() As String
    ReadOnly Property Status() As PipeStatus
    ''' <summary>
    ''' Values are looked up by name; the sName argument is the value's name, not the item's name.
    ''' </summary>
    Property Value(ByVal sName As String) As Object
    Property ValueBytes(ByVal sName As String) As Byte()
    Property ValueInteger(ByVal sName As String) As Integer
    Function ValueList() As String()
    Sub ValueAdd(ByVal sName As String, ByVal oValue As Object)
    Function ValueRead(Of T)(ByVal sName As String, ByRef oValue As T) As Boolean
    ''' <summary>
    ''' sLongName names whoever answers the item, and sMessage is optional.
    ''' </summary>
    Function Response(ByVal sLongName As String, ByVal eStatus As PipeStatus, Optional ByVal sMessage As String = Nothing) As IPipeItem
End Interface

Public Interface IPipeInput
    ''' <summary>
    ''' Raised through DisconnectMe.
    ''' </summary>
    Event Disconnect()
    Sub DisconnectMe()
    ReadOnly Property Name() As String
    Property LongName() As String
    Function Read(ByVal sItemName As String) As IPipeItem
    Function Transfer(ByVal oItem As IPipeItem) As IPipeItem
    Function Write(ByVal oItem As IPipeItem) As Boolean
End Interface

Public Interface IPipeOutput
    ''' <summary>
    ''' A Nothing target means the output has nowhere to pass items.
    ''' </summary>
    Property Target() As IPipeInput
End Interface

Public Interface IPipeline
    Property Name() As String
    Property LongName() As String
    ReadOnly Property Control() As IPipeInput
    Function Input(ByVal sName As String) As IPipeInput
    Function Output(ByVal sName As String) As IPipeOutput
End Interface

Public Enum MonitorEventStatus As Integer
    Normal = 0
    Warning = 1
    Critical = 2
End Enum
