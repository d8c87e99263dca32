' Defines the records a terminal script is built from (steps, terminal commands, settings,
' internal commands, files) and lookups that scan the script's lists linearly and return the first
' match. It also defines the per-terminal state object. That object keeps a growable integer call
' stack that can be saved as a semicolon-separated string and rebuilt from it. It exposes its
' settings through ISettings by passing each call on to one private SettingBase instance. The
' command and file lookups raise Message when nothing matches and return Nothing, so callers must
' check the result.
#Region "Option"

Option Strict On
Option Explicit On

#End Region

#Region "Imports"

Imports System
Imports System.IO

Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.MTMS

#End Region

Partial Public Class TerminalManager
    Implements MTMSInterface.IApplication
    Implements MTMSInterface.IStatProvider
    Implements MTMSInterface.ISettingsProvider
    Implements MTMSInterface.ISettings
    Implements MTMSInterface.ISchedulerClient

#Region "Declarations"

    'Terminal Command Data Returns (byte[] for socket return (Transaction write buffer), object as return object - default to byte())
    Public Delegate Function DelegateData(ByVal oValue As Object, ByVal oParam As Object) As Byte()
    ''' <summary>
    ''' A step handler gets the terminal, the current step and the data for the next step, and
    ''' returns the step to run next; bReturn is ByRef so the handler can pass a flag back to its
    ''' caller alongside that step.
    ''' </summary>
    Private Delegate Function ExecuteStep(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

    Private Enum eIdleApp As Integer
        Dialog = 302
        ThinClient = 370
        Custom = 450
        BaxEMV = 850
    End Enum

    ''' <summary>
    ''' Typed As Byte so each member fits in one tag byte; the values run one after another from
    ''' &amp;H91 to &amp;H97.
    ''' </summary>
    Private Enum eTags As Byte
        MTMSID = &H91
        GroupID = &H92
        StepID = &H93
        Data = &H94
        RVC = &H95
        CashierID = &H96
        Language = &H97
    End Enum

#Region "Script"

#Region "Declarations"
#Region "Classes"

    Partial Private Class Script
        ''' <summary>
        ''' A step is identified by the pair GroupID and ID, as GetStepByID matches both; the same
        ''' ID may appear in different groups.
        ''' </summary>
        Friend Class ScriptStep
            Protected Friend GroupID As Short
            Protected Friend ID As Short
            Protected Friend Name As String
            Protected Friend Execute As ExecuteStep
            Protected Friend Value As String
            Protected Friend Ok As Object
            Protected Friend NotOk As Object
            Protected Friend Failed As Object
            ''' <summary>
            ''' Starts as an empty array rather than Nothing, so Length is 0 and For Each runs no
            ''' iterations for a step without parameters.
            ''' </summary>
            Protected Friend arrParam() As String = New String() {}
        End Class

        Friend Class TerminalCommand
            Protected Friend ID As Integer
            Protected Friend AppID As Integer
            Protected Friend Command As Integer
            Protected Friend Execute As DelegateData
            Protected Friend Data As Object
            Protected Friend Description As String
        End Class

        Friend Class TerminalSetting
            Protected Friend ID As Integer
            Protected Friend Name As String
            Protected Friend Type As String
            Protected Friend Value As String
            Protected Friend Serialize As Boolean
        End Class

        Friend Class InternalCommand
            Protected Friend ID As Integer
            Protected Friend AppID As Integer
            Protected Friend Command As Integer
            Protected Friend Name As String
            Protected Friend Description As String
        End Class

        Friend Class File
            Protected Friend Name As String
            Protected Friend Type As String
            Protected Friend Execute As DelegateData
            Protected Friend Data As Object
        End Class

        Private Class MsgData
            Protected Friend siID As Short
            Protected Friend Data() As Byte
        End Class
#End Region

        Public Delegate Sub AppErrorEventHandler(ByVal sFunction As String)
        Public Delegate Sub MessageEventHandler(ByVal sMessage As String)

#Region "Members"

#End Region
#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns the first command whose ID matches. A miss raises Message and any exception
        ''' raises AppError with this method's name, and both paths return Nothing, so the caller
        ''' cannot tell them apart from the result.
        ''' </summary>
        Public Function GetTerminalCommandByID(ByVal iCommandID As Integer) As TerminalCommand
            Try
                Dim oTerminalCommand As TerminalCommand
                For Each oTerminalCommand In arrTerCommands
                    If iCommandID = oTerminalCommand.ID Then
                        Return oTerminalCommand
                    End If
                Next

                RaiseEvent Message("TerminalCommand ID " & CStr(iCommandID) & " was not found.")

                Return Nothing
            Catch
                RaiseEvent AppError("GetTerminalCommandByID")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike the ID lookups, there is no Try block here, so an exception during the scan
        ''' reaches the caller instead of becoming an AppError event.
        ''' </summary>
        Public Function GetFileByName(ByVal sName As String) As File
            Dim oFile As File
            For Each oFile In arrFiles
                If oFile.Name Is sName Then
                    Return oFile
                End If
            Next

            RaiseEvent Message("TerminalFile ID " & sName & " was not found.")

            Return Nothing
        End Function

        ''' <summary>
        ''' Both IDs must match. A miss returns Nothing silently, without the Message event that the
        ''' command lookups raise.
        ''' </summary>
        Public Function GetStepByID(ByVal siGroupID As Short, ByVal siStepID As Short) As TerminalManager.Script.ScriptStep
            Dim oStep As ScriptStep
            For Each oStep In arrSteps
                If siGroupID = oStep.GroupID AndAlso siStepID = oStep.ID Then
                    Return oStep
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the first step with this name, so a duplicate name later in the list is never
        ''' reached.
        ''' </summary>
        Public Function GetStepByName(ByVal sName As String) As TerminalManager.Script.ScriptStep
            Dim oStep As ScriptStep
            For Each oStep In arrSteps
                If oStep.Name = sName Then
                    Return oStep
                End If
            Next
            Return Nothing
        End Function


        ''' <summary>
        ''' Follows the same pattern as GetTerminalCommandByID: first match wins, and misses and
        ''' exceptions both return Nothing after raising an event.
        ''' </summary>
        Public Function GetInternalCommandByID(ByVal iCommandID As Integer) As InternalCommand
            Try
                Dim oInternalCommand As InternalCommand
                For Each oInternalCommand In arrIntCommands
                    If iCommandID = oInternalCommand.ID Then
                        Return oInternalCommand
                    End If
                Next

                RaiseEvent Message("InternalCommand ID " & CStr(iCommandID) & " was not found.")

                Return Nothing
            Catch
                RaiseEvent AppError("GetInternalCommandByID")
                Return Nothing
            End Try
        End Function

        Public Function GetInternalCommandByName(ByVal sName As String) As InternalCommand
            Dim oInternalCommand As InternalCommand
            For Each oInternalCommand In arrIntCommands
                If sName Is oInternalCommand.Name Then
                    Return oInternalCommand
                End If
            Next

            RaiseEvent Message("InternalCommand ID " & sName & " was not found.")

            Return Nothing
        End Function

#End Region
    End Class

#End Region

    Private Class Message
        Public ID As Integer
        Public Language As String
        Public Value As String
        Public Index As Short
    End Class

    Private Class Language
        Protected Friend ID As Integer
        Protected Friend Name As String
    End Class

    ''' <summary>
    ''' Holds the state of one terminal: its identifier, last connection time, a call stack of
    ''' integers, two TLV stores, a print buffer and its private settings.
    ''' </summary>
    Private Class Terminal
        Implements MTMSInterface.ISettingsProvider
        Implements MTMSInterface.ISettings

        Protected Friend MTMSID As Integer
        Protected Friend LastConnect As Date

        ''' <summary>
        ''' Backing array of the call stack; iCallPosition is the index of the top entry and is -1
        ''' when the stack is empty.
        ''' </summary>
        Private arrCallRef As Integer()
        Private iCallPosition As Integer

        Private Class SettingPrivate
            Inherits SettingBase

            ''' <summary>
            ''' Defaults to "0", which is what GetInfo reports as LastUser until a value is written.
            ''' </summary>
            Protected Friend CashierID As String = "0"
            Protected Friend ReceiptNro As String
            Protected Friend Temp As String
            Protected Friend TempBytes As Byte()
            Protected Friend RVC As Integer = 0
            Protected Friend AskReceipt As Boolean
            Protected Friend Mode As String
            Protected Friend Language As Integer = 0
#Region "Custom"
            Protected Friend PermanentLogin As Integer = 0
#End Region
        End Class

        ''' <summary>
        ''' ReadOnly fixes only the references: each terminal gets its own store and buffer when it
        ''' is created, and their contents remain changeable.
        ''' </summary>
        Protected Friend ReadOnly TransactionData As New BER_TLV
        Protected Friend ReadOnly LocalData As New BER_TLV
        Protected Friend ReadOnly PrintBuffer As New BufferAllocated(1024)

        Public Sub New()
            ' Upper bound 9 gives ten slots before the setter first has to grow the array.
            ReDim arrCallRef(9)
            iCallPosition = -1
        End Sub

        ''' <summary>
        ''' Only the index moves back; old values stay in the array but cannot be read, because
        ''' every read is bounded by iCallPosition.
        ''' </summary>
        Protected Friend Sub ResetCallStack()
            iCallPosition = -1
        End Sub

        ''' <summary>
        ''' Reading pops and writing pushes. An empty stack, or a 0 on top, reads as 1, and the 0
        ''' case does not pop, so the 0 stays on top. Example: push 5 then 7; reads give 7, then 5,
        ''' then 1.
        ''' </summary>
        Protected Friend Property CallStack() As Integer
            Get
                If iCallPosition < 0 Then Return 1
                If arrCallRef(iCallPosition) = 0 Then Return 1
                iCallPosition -= 1
                Return arrCallRef(iCallPosition + 1)
            End Get
            Set(ByVal Value As Integer)
                iCallPosition += 1
                ' Grows by one slot at a time: with ten slots, pushing the eleventh moves the
                ' index to 10, and ReDim Preserve to bound 10 makes room for it.
                If iCallPosition > UBound(arrCallRef) Then ReDim Preserve arrCallRef(arrCallRef.Length)
                arrCallRef(iCallPosition) = Value
            End Set
        End Property

        ''' <summary>
        ''' Lists entries from the bottom up, each followed by ";", so pushing 5 then 7 gives
        ''' "5;7;"; an empty stack gives Nothing.
        ''' </summary>
        Protected Friend Property SerializedCallStack() As String
            Get
                Dim iCount As Integer
                Dim sSerialized As String = Nothing
                For iCount = 0 To iCallPosition
                    sSerialized &= CStr(arrCallRef(iCount)) & ";"
                Next iCount
                Return sSerialized
            End Get
            Set(ByVal Value As String)
                ' Pieces are pushed in order, which restores the saved bottom-to-top order.
                ' Nothing is reset first, so without a prior ResetCallStack the restored entries
                ' sit on top of whatever is already stacked.
                Dim sOneItem As String
                sOneItem = GeneralConvert.CutString(Value, ";")
                ' Reading stops at the first empty piece returned by GeneralConvert.CutString; a
                ' piece that is not numeric makes CInt throw.
                Do Until sOneItem = ""
                    Me.CallStack = CInt(sOneItem)
                    sOneItem = GeneralConvert.CutString(Value, ";")
                Loop
            End Set
        End Property

        ''' <summary>
        ''' Builds the ID followed by a colon, then one key=value line per field, each ending in
        ''' CRLF. CStr formats LastConnect using the current culture.
        ''' </summary>
        Public Overloads Function GetInfo() As String
            Return CStr(Me.MTMSID) & ":" & vbCrLf & _
                "LastConnect=" & CStr(LastConnect) & vbCrLf & _
                "LastUser=" & Setting.CashierID & vbCrLf & _
                "RVC=" & CStr(Setting.RVC) & vbCrLf & _
                "Language=" & CStr(Setting.Language) & vbCrLf
        End Function

#Region "Interface"

#Region "Implementation"

        ''' <summary>
        ''' Every ISettings member below passes its call on to this one instance.
        ''' </summary>
        Private ReadOnly Setting As New SettingPrivate

        ''' <summary>
        ''' The implementations are Private, so they can only be reached through an ISettings
        ''' reference such as the one returned by Settings.
        ''' </summary>
        Private Function [List]() As String() Implements MTMSInterface.ISettings.List
            Return Setting.List
        End Function

        Private Function Read(ByVal sSetting As String) As Object Implements MTMSInterface.ISettings.Read
            Return Setting.Read(sSetting)
        End Function

        Private Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements MTMSInterface.ISettings.Write
            Return Setting.Write(sSetting, oValue)
        End Function

        ''' <summary>
        ''' Returns Me, so the settings provider and its settings are the same terminal object.
        ''' </summary>
        Public ReadOnly Property Settings() As MTMSInterface.ISettings Implements MTMSInterface.ISettingsProvider.Settings
            Get
                Return Me
            End Get
        End Property

#End Region
#End Region
    End Class
#End Region

End Class
