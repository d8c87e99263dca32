' Answers MTMS server commands, tracks terminals by MTMSID, loads script, terminal and message
' XML, and runs script steps for a terminal. WaitData is the step engine: it takes an entry step
' from oScript, moves to its Ok, NotOk or Failed branch according to the terminal's previous
' response, and then calls each step's Execute delegate until one asks for a reply or
' Setting.MaxSteps is reached. LoadMessages fills ScriptMessages, a table of message text by
' message Id and language. LoadTerminals adds to arrTerminals, and GetTerminalByMTMSID searches
' the same list and extends it. Failures are logged, often counted in oStats, and returned as
' Nothing, False or Status_FAILED, so no exception leaves these methods.
Imports System.Xml
Imports Velvero.ZalveRo.GeneralConvert
Imports Velvero.MTMSInterface
Imports Velvero.MTMSInterface.MTMSResponse
Imports Velvero.MTMS.Application.TerminalManager
Imports Velvero.ZalveRo


Partial Public Class TerminalManager
    Implements IApplication
    Implements IStatProvider 'Interface for collecting stats from application
    Implements ISettingsProvider 'Interface for supplying IssuerSettings containers
    Implements ISettings 'The application has settings that can be accessed
    Implements ISchedulerClient 'Interface for scheduler reciever functions



#Region " MTMS Server Commands "
    ''' <summary>
    ''' Only logs and acknowledges with Status_OK; nothing is checked or stored, so the Catch is
    ''' reached only if logging throws.
    ''' </summary>
    Private Function Command_AllowParameterUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowParameterUpdate")
            Return Status_OK
        Catch
            Log.AppError("Command_AllowParameterUpdate")
            Return Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as AllowParameterUpdate: logs and acknowledges with Status_OK without changing
    ''' any state.
    ''' </summary>
    Private Function Command_AllowProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowProgramUpdate")
            Return Status_OK
        Catch
            Log.AppError("Command_AllowProgramUpdate")
            Return Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Acknowledges with Status_OK without doing any update work here.
    ''' </summary>
    Private Function Command_BeginProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("BeginProgramUpdate")
            Return Status_OK
        Catch
            Log.AppError("Command_BeginProgramUpdate")
            Return Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Always reports the query as not available rather than listing clients.
    ''' </summary>
    Private Function Command_QueryClients() As IMTMSResponse
        Try
            Log.Debug("QueryClients")
            Return Status_NotAvailable
        Catch
            Log.AppError("Command_QueryClients")
            Return Status_FAILED
        End Try
    End Function
    Private Function Command_ConfigurationInfo() As IMTMSResponse
        Try
            ' The payload is the MTMSID and the configuration name joined by one space; for
            ' example, ID 12 and name "Main" give "12 Main", which String2Bytes turns into the
            ' response data under status 0.
            Dim sData As String = CStr(Setting.MTMSID) & " " & Setting.ConfigurationName
            Return New MTMSResponse(0, String2Bytes(sData))
        Catch
            Log.AppError("Command_ConfigurationInfo")
            Return Status_FAILED
        End Try
    End Function

#End Region
#Region " Miscellaneous Private Functions "
    ''' <summary>
    ''' Wraps sMessage in a single display command so an error reaches the terminal as an ordinary
    ''' status-0 reply that it shows. The step with group 0 and ID 1 is built locally for
    ''' CreateTerminalCommand and is not looked up in oScript.
    ''' </summary>
    Private Function ReturnFromError(ByVal sMessage As String) As IMTMSResponse
        Try
            Dim cmd As Script.TerminalCommand = New Script.TerminalCommand
            cmd.AppID = 302
            cmd.Command = 1004

            Dim data As New ByteArray
            data.Append(MakeDisplayMessage(sMessage))

            Dim st As Script.ScriptStep = New Script.ScriptStep
            st.GroupID = 0
            st.ID = 1

            Return New MTMSResponse(0, CreateTerminalCommand(st, cmd, data, False, 0, Nothing))
        Catch
            Log.AppError("ReturnFromError")
            Return Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Returns the matching terminal, or creates and appends one, so any nonzero ID gives a
    ''' terminal unless arrTerminals is Nothing or an exception occurs. LastConnect is set to the
    ''' current time on both paths.
    ''' </summary>
    Private Function GetTerminalByMTMSID(ByVal iMTMSID As Integer) As Terminal
        Try
            ' Zero is treated as no ID, and no terminal is created for it.
            If iMTMSID = 0 Then Return Nothing
            If arrTerminals Is Nothing Then Return Nothing

            ' A linear search where the first match wins, so a later entry with the same MTMSID is
            ' never returned.
            For Each oTerminal As Terminal In arrTerminals
                If oTerminal.MTMSID = iMTMSID Then
                    oTerminal.LastConnect = Now
                    Return oTerminal
                End If
            Next

            Dim newTerminal As New Terminal
            newTerminal.MTMSID = iMTMSID
            arrTerminals.Add(newTerminal)

            Log.Write("New terminal added. ", iMTMSID)
            newTerminal.LastConnect = Now
            Return newTerminal
        Catch
            Log.AppError("GetTerminalByMTMSID")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the script XML into a new Script. The event handlers are attached before any section
    ''' loads, so AppError or Message events raised while loading are already routed to this class.
    ''' </summary>
    Private Function LoadScript(ByVal sXML As String, ByVal sMessageArray As String(,)) As Script
        Try
            Dim xmlscript As XmlDocument, oNode As XmlNode
            Try
                xmlscript = New XmlDocument
                xmlscript.LoadXml(sXML)
            Catch
                Log.Write("Failed to load script.")
                oStats.LoadScriptFailed += 1
                Return Nothing
            End Try
            Dim NewScript As New Script
            AddHandler NewScript.AppError, AddressOf oScript_AppError
            AddHandler NewScript.Message, AddressOf oScript_Message

            ' The root must be named exactly "Script", because SelectSingleNode matches
            ' case-sensitively. Child names are matched after LCase.
            oNode = xmlscript.SelectSingleNode("Script")
            If oNode Is Nothing Then
                Log.Write("LoadScript: Scriptnode not found")
                oStats.LoadScriptFailed += 1
                Return Nothing
            End If

            ' One delegate collection is built and shared by every stepgroup node.
            Dim coll As Collection = DelegatesCollection()

            ' Sections load in document order. Unknown nodes are logged and skipped rather than
            ' failing the load.
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"                             'Commentnode - skip
                    Case "stepgroup".ToLower
                        NewScript.LoadStepGroup(oNode, coll)
                    Case "internalcommands".ToLower
                        NewScript.LoadInternalCommands(oNode)
                    Case "files".ToLower
                        NewScript.LoadFiles(oNode, Setting.ApplicationFolder, sMessageArray, Me.Settings)
                    Case "terminalcommands".ToLower
                        NewScript.LoadTerminalCommands(oNode, sMessageArray, Me.Settings)
                    Case "terminalsettings".ToLower
                        NewScript.LoadTerminalSettings(oNode)
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select

            Next
            ' Runs only after every section has loaded; ScriptOK then decides whether the script
            ' is returned or Nothing.
            NewScript.SetStepObjects()
            If NewScript.ScriptOK = True Then
                Log.Write("ScriptOK")
                Return NewScript
            Else
                Log.Write("LoadScript: Script loading failed")
                oStats.LoadScriptFailed += 1
                Return Nothing
            End If

        Catch
            ' Exceptions also count as failures, so LoadScriptFailed rises once for each failed
            ' call, whichever path fails.
            oStats.LoadScriptFailed += 1
            Log.AppError("LoadScript")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each terminal element needs MTMSID, ReturnRef and LastConnect attributes. A missing
    ''' attribute throws, and the outer Catch returns False, but terminals added before that point
    ''' stay in arrTerminals. The list is not cleared first, so entries are appended to what it
    ''' already holds.
    ''' </summary>
    Private Function LoadTerminals(ByVal sXML As String) As Boolean
        Try
            Dim File As XmlDocument, oNode As XmlNode, oNode2 As XmlNode
            Dim oTerminal As Terminal
            Try
                File = New XmlDocument
                File.LoadXml(sXML)
            Catch
                Log.Write("Failed to load terminals.")
                oStats.LoadTerminalsFailed += 1
                Return False
            End Try

            oNode = File.SelectSingleNode("Terminals")
            If oNode Is Nothing Then
                Log.Write("LoadTerminals: Terminals node not found")
                oStats.LoadTerminalsFailed += 1
                Return False
            End If


            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "terminal"
                        oTerminal = New Terminal
                        oTerminal.MTMSID = CInt(oNode.Attributes("MTMSID").Value)
                        oTerminal.SerializedCallStack = oNode.Attributes("ReturnRef").Value
                        oTerminal.LastConnect = CDate(oNode.Attributes("LastConnect").Value)
                        ' Keeps a terminal only if LastConnect plus SerializeLimit days is still
                        ' in the future; with a limit of 30, a terminal last seen 40 days ago is
                        ' dropped. CDate parses the text with the current culture.
                        If DateAdd(DateInterval.Day, Setting.SerializeLimit, oTerminal.LastConnect) > Now Then
                            For Each oNode2 In oNode.ChildNodes
                                Select Case LCase(oNode2.Name)
                                    Case "#comment"
                                    Case "setting"
                                        ' Setting children are written to the terminal by name and
                                        ' value before it is added to the list.
                                        oTerminal.Settings.Write(oNode2.Attributes("Name").Value, oNode2.Attributes("Value").Value)
                                    Case Else
                                        Log.Write("LoadTerminals: Unknown child node " & oNode2.Name)
                                End Select
                            Next
                            arrTerminals.Add(oTerminal)
                        Else
                            Log.Write("Terminal LastConnect exeeds limit - " & oTerminal.MTMSID)
                        End If
                    Case Else
                        Log.Write("LoadTerminals: Unknown node " & oNode.Name)
                End Select
            Next
            ' The logged count includes terminals that were in the list before this call.
            Log.Write("TerminalsOK " & arrTerminals.Count)
            Return True
        Catch
            oStats.LoadTerminalsFailed += 1
            Log.AppError("LoadTerminals")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes three passes over Messages. The first pass puts the default language first with ID 0,
    ''' the second appends the other languages in document order, and the third fills the text. Row
    ''' 0 of ScriptMessages holds the language names, and rows 1 to MessageCount hold text indexed
    ''' by message Id. sXML is not modified.
    ''' </summary>
    Public Function LoadMessages(ByRef sXML As String) As Boolean
        Try
            Dim MessageFile As XmlDocument, oNode As XmlNode
            Try
                MessageFile = New XmlDocument
                MessageFile.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                Return False
            End Try

            Dim oLanguage As Language, Languages As New Collection
            Dim ID As Integer, Lang As String, Value As String

            Dim LanguageCount As Integer = 0
            Dim MessageCount As Integer = 0

            ' The XmlDocument indexer returns the first child element with this exact name, or
            ' Nothing.
            oNode = MessageFile("Messages")
            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return False
            End If

            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "language"
                        oLanguage = New Language
                        oLanguage.Name = oNode.Attributes("Id").Value
                        ' MessageCount keeps the largest Count seen. Pass 2 reads every Count
                        ' again, so the final value is the maximum over all languages.
                        If CDbl(oNode.Attributes("Count").Value) > MessageCount Then MessageCount = CInt(oNode.Attributes("Count").Value)
                        oLanguage.ID = LanguageCount
                        If Setting.DefaultLanguage = oLanguage.Name Then
                            Languages.Add(oLanguage)
                            LanguageCount += 1
                            ' Exit For leaves the For Each loop, not only the Select, so pass 1
                            ' stops at the default language.
                            Exit For
                        End If
                    Case "message"
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next

            oNode = MessageFile("Messages")
            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return False
            End If

            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "language"
                        oLanguage = New Language
                        oLanguage.Name = oNode.Attributes("Id").Value
                        If CDbl(oNode.Attributes("Count").Value) > MessageCount Then MessageCount = CInt(oNode.Attributes("Count").Value)
                        oLanguage.ID = LanguageCount
                        ' The IDs follow list position. For languages en, de and fr with default
                        ' de, pass 1 gives de ID 0, and pass 2 gives en ID 1 and fr ID 2.
                        If Setting.DefaultLanguage <> oLanguage.Name Then
                            Languages.Add(oLanguage)
                            LanguageCount += 1
                        End If
                    Case "message"
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next

            ' ReDim discards any earlier table. A message Id greater than MessageCount throws on
            ' assignment, and the Catch then returns False.
            ReDim ScriptMessages(MessageCount, Languages.Count - 1)

            ' The initial New Language is replaced by the loop variable and serves no purpose.
            Dim i As Integer = 0, l As New Language
            For Each l In Languages
                ScriptMessages(0, i) = l.Name
                i += 1
            Next

            oNode = MessageFile("Messages")
            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return False
            End If

            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "language"
                    Case "message"
                        ' Messages whose Language matches no loaded language are ignored. A
                        ' repeated Id and language overwrites the earlier text, so the last one
                        ' wins.
                        ID = CInt(oNode.Attributes("Id").Value)
                        Lang = oNode.Attributes("Language").Value
                        Value = oNode.Attributes("Value").Value

                        Dim msgLanguage As New Language
                        For Each msgLanguage In Languages
                            If Lang = msgLanguage.Name Then
                                ScriptMessages(ID, msgLanguage.ID) = Value
                            End If
                        Next
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next

            ' Success needs at least one message row and at least two language columns.
            If ScriptMessages.GetUpperBound(0) > 0 AndAlso ScriptMessages.GetUpperBound(1) > 0 Then
                Log.Write("Language file loaded OK")
                Return True
            Else
                Log.Write("No messages in language xml")
                Return False
            End If

        Catch
            ' Exceptions here are written with Log.Write and return False.
            Log.Write("LoadMessages")
            Return False
        End Try
    End Function

#End Region
#Region " WaitData Procedures "

    ''' <summary>
    ''' With no prior response, the entry step itself is executed first.
    ''' </summary>
    Private Function WaitData(ByVal siGroupID As Short, ByVal siDialogID As Short, ByVal oTerminal As Terminal) As IMTMSResponse
        Try
            Return WaitData(siGroupID, siDialogID, Nothing, oTerminal)
        Catch
            Log.AppError("WaitData_ID")
            Return Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' With a response, the entry step is the one that produced it, and the next step is chosen by
    ''' status: 0 goes to Ok, 11 goes to NotOk, and anything else goes to Failed with the received
    ''' data discarded. If the step lookup yields Nothing, reading a branch throws, and the outer
    ''' Catch returns Status_FAILED.
    ''' </summary>
    Private Function WaitData(ByVal siGroupID As Short, ByVal siStepID As Short, ByRef oResponse As IMTMSResponse, ByVal oTerminal As Terminal) As IMTMSResponse
        Try
            Dim fReturn As Boolean = False
            Dim baData As New ByteArray

            'Entry point to the script - search for first step to execute
            Dim oStep As Script.ScriptStep = oScript.GetStepByID(siGroupID, siStepID)

            ' oTerminal must not be Nothing, because its MTMSID is read for logging on both paths.
            If oResponse Is Nothing Then
                Log.Debug("WaitData: No response - Group/Step: " & siGroupID & "/" & siStepID, oTerminal.MTMSID)
            Else
                Log.Debug(" WaitData: Response status: " & oResponse.StatusName & "- Group/Step: " & siGroupID & "/" & siStepID, oTerminal.MTMSID)
                baData.Append(oResponse.Data)
                Select Case oResponse.Status
                    Case 0
                        oStep = oStep.Ok
                    Case 11
                        oStep = oStep.NotOk
                    Case Else
                        'Something went wrong - enter failure loop
                        oStep = oStep.Failed
                        ' Clears the buffer so the failure branch starts without the response
                        ' data.
                        baData.Array = Nothing
                End Select
            End If

            ' i counts executed steps that did not request a reply, starting at 0.
            Dim i As Integer
            While oStep IsNot Nothing
                ' At most MaxSteps non-returning steps run. With MaxSteps 3, steps run at i = 0, 1
                ' and 2, and the loop fails at i = 3. With MaxSteps 0, it fails before any step
                ' runs.
                If i = Setting.MaxSteps Then
                    oStats.MaxStepsReached += 1
                    Log.Write("Max stepcount achieved: " & Setting.MaxSteps, oTerminal.MTMSID)
                    Return Status_FAILED
                End If
                If Setting.DebugMode = True Then Log.Debug(oStep.Execute.Method.Name & " " & oStep.Value & " Group:" & oStep.GroupID & " Step:" & oStep.ID, oTerminal.MTMSID)
                Try
                    ' The delegate gets the terminal, the step itself, the shared buffer and the
                    ' ByRef reply flag, and returns the next step, or Nothing to end the chain.
                    oStep = oStep.Execute(oTerminal, oStep, baData, fReturn)
                Catch
                    Log.AppError(oStep.Execute.Method.Name)
                    oStep = oStep.Failed
                End Try
                ' A set flag ends processing for this request, and the buffer is sent as a
                ' status-0 response.
                If fReturn = True Then
                    Return New MTMSResponse(0, baData.ArrayGet)
                Else
                    i += 1
                End If
            End While

            'Should never get here - if it does there is a script error
            Log.Write("WaitData: Error no steps to process: EntryGroup/EntryStep: " & siGroupID & "/" & siStepID, oTerminal.MTMSID)
            ' Reached when a chain ends with Nothing without any step requesting a reply.
            Return Status_FAILED
        Catch
            Log.AppError("WaitData")
            Return Status_FAILED
        End Try
    End Function
#End Region

End Class
