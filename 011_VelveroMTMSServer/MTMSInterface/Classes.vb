' Velvero.MTMSInterface: the plain classes behind the interfaces (commands, responses, statistics,
' settings and scheduler jobs), with only the members the server and the applications use.

Public Class MTMSCommand
    Implements IMTMSCommand
    ''' <summary>
    ''' The command code is kept as given; arrData is never Nothing, because every constructor and
    ''' the Data setter turn Nothing into an empty array.
    ''' </summary>
    Private iCommand As Integer
    Private arrData As Byte()

    Public Sub New(ByVal iCommand As Integer)
        ' Delegates to the two-argument constructor with an empty payload, so a command without
        ' data still has a zero-length Data.
        Me.New(iCommand, New Byte() {})
    End Sub
    Public Sub New(ByVal iCommand As Integer, ByVal arrData As Byte())
        Me.iCommand = iCommand
        Me.arrData = If(arrData, New Byte() {})
    End Sub
    ''' <summary>An Integer value travels as its 4 bytes (big-endian), a String as its characters.</summary>
    Public Sub New(ByVal iCommand As Integer, ByVal iValue As Integer)
        ' Each shift and And &HFF takes one byte, most significant first. For example, 258 (&H102)
        ' gives {0, 0, 1, 2}, and -1 gives {255, 255, 255, 255}, because the arithmetic shift
        ' keeps the sign bits and the mask cuts them to one byte.
        Me.New(iCommand, New Byte() {CByte((iValue >> 24) And &HFF), CByte((iValue >> 16) And &HFF), CByte((iValue >> 8) And &HFF), CByte(iValue And &HFF)})
    End Sub
    Public Sub New(ByVal iCommand As Integer, ByVal sValue As String)
        ' Nothing is treated as "" and so gives an empty payload. The text is encoded with
        ' Encoding.Default, so the bytes follow the machine's default code page.
        Me.New(iCommand, System.Text.Encoding.Default.GetBytes(If(sValue, "")))
    End Sub

    Public Property Command() As Integer Implements IMTMSCommand.Command
        Get
            Return iCommand
        End Get
        Set(ByVal value As Integer)
            iCommand = value
        End Set
    End Property
    Public Property Data() As Byte() Implements IMTMSCommand.Data
        Get
            ' Returns the stored array itself, so a caller that changes its bytes changes this
            ' command's payload.
            Return arrData
        End Get
        Set(ByVal value As Byte())
            arrData = If(value, New Byte() {})
        End Set
    End Property
End Class

Public Class MTMSResponse
    Implements IMTMSResponse
    Private eStatus As MTMSStatus
    Private arrData As Byte()

    Public Sub New(ByVal eStatus As MTMSStatus)
        Me.New(eStatus, New Byte() {})
    End Sub
    Public Sub New(ByVal eStatus As MTMSStatus, ByVal arrData As Byte())
        Me.eStatus = eStatus
        ' Same rule as MTMSCommand: Data is never Nothing.
        Me.arrData = If(arrData, New Byte() {})
    End Sub
    Public Sub New(ByVal eStatus As MTMSStatus, ByVal sData As String)
        Me.New(eStatus, System.Text.Encoding.Default.GetBytes(If(sData, "")))
    End Sub

    Public Property Status() As MTMSStatus Implements IMTMSResponse.Status
        Get
            Return eStatus
        End Get
        Set(ByVal value As MTMSStatus)
            eStatus = value
        End Set
    End Property
    Public Property Data() As Byte() Implements IMTMSResponse.Data
        Get
            Return arrData
        End Get
        Set(ByVal value As Byte())
            arrData = If(value, New Byte() {})
        End Set
    End Property
    Public ReadOnly Property StatusName() As String Implements IMTMSResponse.StatusName
        Get
            ' Five names share the value 0, so which of them is returned for OK is not fixed by
            ' their order in the enum. A status with no named member, such as 1001, gives Nothing.
            Return [Enum].GetName(GetType(MTMSStatus), eStatus)
        End Get
    End Property

    ' A new response each time: callers may change what they get.
    Public Shared ReadOnly Property Status_OK() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.OK)
        End Get
    End Property
    Public Shared ReadOnly Property Status_FAILED() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.FAILED)
        End Get
    End Property
    Public Shared ReadOnly Property Status_NotOK() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.NotOK)
        End Get
    End Property
    Public Shared ReadOnly Property Status_UnknownCommand() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.UnknownCommand)
        End Get
    End Property
    Public Shared ReadOnly Property Status_InvalidParameter() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.InvalidParameter)
        End Get
    End Property
    Public Shared ReadOnly Property Status_NotAvailable() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.NotAvailable)
        End Get
    End Property
    Public Shared ReadOnly Property Status_ApplicationNotFound() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.ApplicationNotFound)
        End Get
    End Property
End Class

Public Class SchedulerJob
    Implements ISchedulerJob
    ''' <summary>
    ''' Set once in the constructor. Execute uses it for every run of the job.
    ''' </summary>
    Private ReadOnly oClient As ISchedulerClient
    Private iJobID As Integer
    Private dExecution As Date
    ''' <summary>
    ''' Not set by the constructor, so a new job starts in state 0; the meaning of each value is
    ''' left to the client.
    ''' </summary>
    Private iState As Integer
    Private oData As Object

    Public Sub New(ByVal oClient As ISchedulerClient, ByVal iJobID As Integer, ByVal dExecution As Date, ByVal oData As Object)
        Me.oClient = oClient : Me.iJobID = iJobID : Me.dExecution = dExecution : Me.oData = oData
    End Sub

    Public ReadOnly Property Client() As ISchedulerClient Implements ISchedulerJob.Client
        Get
            Return oClient
        End Get
    End Property
    Public Property JobID() As Integer Implements ISchedulerJob.JobID
        Get
            Return iJobID
        End Get
        Set(ByVal value As Integer)
            iJobID = value
        End Set
    End Property
    Public Property ExcutionDateTime() As Date Implements ISchedulerJob.ExcutionDateTime
        Get
            Return dExecution
        End Get
        Set(ByVal value As Date)
            dExecution = value
        End Set
    End Property
    Public Property State() As Integer Implements ISchedulerJob.State
        Get
            Return iState
        End Get
        Set(ByVal value As Integer)
            iState = value
        End Set
    End Property
    Public Property Data() As Object Implements ISchedulerJob.Data
        Get
            Return oData
        End Get
        Set(ByVal value As Object)
            oData = value
        End Set
    End Property
    ''' <summary>Hands the job to its client.</summary>
    Public Function Execute() As Boolean Implements ISchedulerJob.Execute
        ' The client decides the outcome. Me cannot be reassigned, so if the client replaces the
        ' ByRef argument, this job does not see the change.
        Return oClient.ExecuteJob(Me)
    End Function
End Class
