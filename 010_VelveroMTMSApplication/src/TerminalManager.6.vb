' Terminal-side logic of TerminalManager: reading and rewriting BER-TLV transaction data, building
' asynchronous ManCommand packets for idle applications and script steps, and formatting short
' display texts. Script steps are identified by GroupID and ID, packed either into an 8-character
' hex reference or a 32-bit integer, and the GetStepByRef helpers unpack them. Terminal settings
' come from the loaded script's arrSettings, while per-terminal values sit in each Terminal's
' Settings and TransactionData. ServerStart seeds and loads Language.xml, Terminals.xml and
' Script.xml in that order. ServerStop drains the terminal list into Terminals.xml.
Imports System.Xml
Imports System.Text
Imports Velvero.MTMS
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.ZalveRo.GeneralConvert
Imports Velvero.ZalveRo.FileMisc

Partial Public Class TerminalManager

    Implements IApplication
    Implements IStatProvider
    Implements ISettingsProvider
    Implements ISettings
    Implements ISchedulerClient

    'Terminals

    Private Function IsBonusOnly(ByVal oData As ByteArray, ByVal bDeleteBonusContainer As Boolean) As Boolean

        ' Returns True when the request carries only bonus data. Without a BF990B container, the
        ' answer is whether top-level tag 9F9926 starts with byte 2. With containers, each BF990B
        ' must hold a 9F9926 starting with 2. Parse errors, a missing tag or an exception all give
        ' False.
        Try

            Dim bBuffer() As Byte
            Dim oTag As BER_TLV.TAG
            Dim oBER_TLV As New BER_TLV

            ' oData is parsed here, and it is written back only when a bonus container is removed.
            If Not oBER_TLV.MessagePut(oData.Array) Then Return False

            If Not oBER_TLV.ReadTAG("BF990B", bBuffer) Then
                'Ei pelkkä bonuspyyntö
                If oBER_TLV.ReadTAG("9F9926", bBuffer) Then
                    If bBuffer(0) = 2 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

            'Try to confirm is the bonus request alone in command
            Dim oBER_TLV_clone As New BER_TLV
            Dim bResult As Boolean = True

            ' Only BF990B containers are examined in this loop, so other top-level tags do not
            ' change the result.
            For Each oTag In oBER_TLV
                If Bytes2Hex(oTag.TAG) = "BF990B" Then
                    ' Each container's own data is parsed separately so that its inner 9F9926 can
                    ' be read without meeting the outer message's tags.
                    oBER_TLV_clone.MessagePut(oTag.Data)
                    If oBER_TLV_clone.ReadTAG("9F9926", bBuffer) Then
                        ' A single container whose value is not 2 makes the whole result False,
                        ' but the loop still goes on through the remaining tags.
                        If bBuffer(0) <> 2 Then
                            bResult = False
                        ElseIf bDeleteBonusContainer Then
                            'Remove Bonus container
                            oTag.Remove()
                            ' The message without the container is serialized back into
                            ' oData.Array, so the caller's buffer changes in place.
                            oBER_TLV.MessageGet(oData.Array)
                        End If
                    Else
                        bResult = False
                    End If
                End If
            Next
            Return bResult


        Catch
            Log.AppError("IsBonusOnly")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the transaction type byte (0 to 255) from tag 9F9901 of the terminal's
    ''' TransactionData. The value -1 stands for no terminal, empty data, a missing tag or an
    ''' exception, so callers can tell it apart from any real type.
    ''' </summary>
    Private Function CheckRefund(ByVal oTerminal As Terminal) As Integer

        Dim bBuffer() As Byte

        Try
            If oTerminal Is Nothing Then Return -1
            If oTerminal.TransactionData.Count = 0 Then Return -1

            'This would be the command from the TMS
            If oTerminal.TransactionData.ReadTAG("9F9901", bBuffer) Then
                'The value is one byte and indicates the type
                'of transaction
                Return bBuffer(0)
            Else
                Log.Write("CheckRefund: Failed to read transaction type.", oTerminal.MTMSID)
                Return -1
            End If
        Catch
            Log.AppError("CheckRefund")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Appends one asynchronous ManCommand packet to oData for the given idle application and
    ''' returns True. For Custom and BaxEMV, oData is cleared first, so it ends up holding only the
    ''' packet. For Dialog and ThinClient, the packet's data is a copy of oData and the packet is
    ''' appended after those same bytes. Any other iIdleApp value appends a packet with default
    ''' fields.
    ''' </summary>
    Private Function CreateIdleCommand(ByVal oTerminal As Terminal, ByVal iIdleApp As eIdleApp, ByVal oData As ByteArray, ByVal oStep As Script.ScriptStep) As Boolean

        Dim oCmd As New ManCommand
        Dim bData() As Byte
        Dim strNumber As String
        Dim strReceiptNro As String
        Dim iValue As Integer
        Dim iValue2 As Integer
        Dim oTerminalSetting As Script.TerminalSetting

        Try
            If oTerminal Is Nothing Then Return False

            oCmd.PacketType = ManCommand.ePacketType.Asynchronous

            Select Case iIdleApp
                Case eIdleApp.Custom, eIdleApp.BaxEMV

                    'Notice: This has to be redone if real multiterminal linking by single MTMS will be used
                    'There could be problems.

                    'TerminalManager must hold the transactionData of the terminal
                    If oTerminal.TransactionData.Count = 0 Then Return False

                    'This must be cleared so the call op command will not step in loop
                    oData.Array = Nothing
                    oCmd.ApplicationType = iIdleApp
                    ' 232 is the default command, and PaymentApp and PaymentCmd replace the
                    ' application type and command only when they are nonzero.
                    oCmd.Command = 232

                    'Temporary terminal transaction commands
                    If Setting.PaymentApp <> 0 Then
                        oCmd.ApplicationType = Setting.PaymentApp
                    End If

                    If Setting.PaymentCmd <> 0 Then
                        oCmd.Command = Setting.PaymentCmd
                    End If

                    strReceiptNro = oTerminal.Settings.Read("ReceiptNro")

                    ' The receipt number is one-shot: it is cleared as soon as it is read, so a
                    ' later idle command will not send it again.
                    oTerminal.Settings.Write("ReceiptNro", "")

                    strNumber = oTerminal.Settings.Read("CashierID")
                    ' Only the last N characters of the cashier ID are kept, with N taken from the
                    ' CashierIDLen script setting or 4 when that setting is absent. Example:
                    ' "123456" with the default gives Mid(s, 3) = "3456", and with CashierIDLen 2
                    ' it gives Mid(s, 5) = "56".
                    oTerminalSetting = GetSettingByName("CashierIDLen")
                    If oTerminalSetting Is Nothing Then
                        If strNumber.Length > 4 Then
                            strNumber = Mid(strNumber, strNumber.Length - 3)
                        End If
                    Else
                        If strNumber.Length > oTerminalSetting.Value Then
                            strNumber = Mid(strNumber, strNumber.Length - (oTerminalSetting.Value - 1))
                        End If
                    End If
                    ' A non-numeric cashier ID is skipped rather than written to 9F9903.
                    If IsNumeric(strNumber) Then
                        oTerminal.TransactionData.WriteTAG("9F9903", Short2Bytes(strNumber))
                    End If

                    If strReceiptNro <> "" Then
                        If IsNumeric(strReceiptNro) Then
                            ' A numeric receipt number goes into the tag named by
                            ' Setting.CancelTAG, which defaults to 9F9938.
                            oTerminal.TransactionData.WriteTAG(Setting.CancelTAG, Int2Bytes(strReceiptNro))
                        End If
                    End If

                    'Check if transaction has specified amount in DF01
                    iValue = oTerminal.TransactionData.ReadTAG_Integer("DF01")
                    'Remove amount if DF01 exists because then the amount should also be in desired TAG
                    iValue2 = oTerminal.TransactionData.ReadTAG_Integer("81")

                    If Setting.DebugMode Then
                        Log.Write(oTerminal.TransactionData.DebugMessage, oTerminal.MTMSID)
                    End If

                    'Have to use variable to remove amount (GetBytes can't return bytes from Integer structure so it must copied to Byte() var)
                    If iValue > 0 Then
                        oTerminal.TransactionData.WriteTAG("81", Int2Bytes(iValue))
                        oTerminal.TransactionData.MessageGet(bData)
                        oTerminal.TransactionData.WriteTAG("81", Int2Bytes(iValue2))
                    Else
                        oTerminal.TransactionData.MessageGet(bData)
                    End If

                    oCmd.Data = bData

                    'Default: Clear TransactionData because the call back from terminal doesn't have to have the whole TransactionData from MTMS
                    'Can be disabled setting first parameter false on this scripted command
                    Dim bClearTransactionData As Boolean

                    bClearTransactionData = True

                    ' Step parameter 0, when present and non-empty, decides whether
                    ' TransactionData is cleared. Otherwise it is cleared by default.
                    If CheckParamIndex(0, oStep) Then
                        bClearTransactionData = oStep.arrParam(0)
                    End If

                    If bClearTransactionData Then
                        oTerminal.TransactionData.MessagePut("")
                    End If

                Case eIdleApp.Dialog

                    'oTerminal.TransactionData holds data from script step 0
                    'Script.ScriptStep data is not added in this case.
                    oCmd.ApplicationType = eIdleApp.Dialog
                    ' Dialog uses fixed command 1004 and sends oData unchanged as the packet data.
                    oCmd.Command = 1004
                    oCmd.Data = oData.ArrayGet

                Case eIdleApp.ThinClient

                    oCmd.ApplicationType = eIdleApp.ThinClient
                    ' ThinClient uses PaymentCmd when it is nonzero and 222 otherwise, but its
                    ' application type is never overridden by PaymentApp.
                    If Setting.PaymentCmd <> 0 Then
                        oCmd.Command = Setting.PaymentCmd
                    Else
                        oCmd.Command = 222
                    End If
                    oCmd.Data = oData.ArrayGet

            End Select

            ' Every branch ends here, so the packet is always appended after whatever oData still
            ' holds.
            oData.Append(oCmd.PacketGet)

            Return True

        Catch
            Log.AppError("CreateIdleCommand")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Decodes packed BCD into a Long. Each byte adds two decimal digits, high nibble first, and
    ''' the running total is multiplied by 100 before each byte is added. Example: bytes
    ''' &amp;H12,&amp;H34 with iByteCnt 2 give 12, then 1234. Arrays longer than 8 bytes are first
    ''' cut down by GetBytes. There is no Try, so an iByteCnt larger than the array throws to the
    ''' caller.
    ''' </summary>
    Private Shared Function BCD2Long(ByVal sBCD() As Byte, ByVal iByteCnt As Integer) As Long

        Dim bData As Byte
        Dim iValue As Integer
        Dim lValue As Long

        If sBCD.Length > 8 Then
            sBCD = GetBytes(sBCD, 8, sBCD.Length - 8)
        End If

        For iValue = 0 To iByteCnt - 1

            bData = sBCD(iValue)

            lValue *= 100

            lValue += (bData \ 16 * 10 + bData Mod 16)

        Next

        Return lValue

    End Function

    ''' <summary>
    ''' The Long is turned into its decimal digit string and passed through TeeAlkuNolla with width
    ''' 16. It is then read as hex pairs, so each pair of decimal digits becomes one byte, and
    ''' digits "12","34" become &amp;H12,&amp;H34. This is the reverse of BCD2Long.
    ''' </summary>
    Private Shared Function Long2BDCBytes(ByVal lLong As Long) As Byte()

        Dim strHex As String

        strHex = lLong
        Return Hex2Bytes(TeeAlkuNolla(strHex, 16))

    End Function

    ''' <summary>
    ''' Builds an 8-character hex reference: four hex characters of GroupID followed by four of ID.
    ''' GetStepByRef parses exactly this layout back into a step.
    ''' </summary>
    Private Shared Function Step2Ref(ByVal oStep As Script.ScriptStep) As String
        Return (Bytes2Hex(Short2Bytes(oStep.GroupID)) & Bytes2Hex(Short2Bytes(oStep.ID)))
    End Function

    ''' <summary>
    ''' Packs GroupID into the upper 16 bits and adds ID. Example: GroupID 1 and ID 2 give 65538.
    ''' GetStepByRefInt splits the value back with a shift and a mask.
    ''' </summary>
    Private Shared Function Step2Int(ByVal oStep As Script.ScriptStep) As Integer
        Return (CInt(oStep.GroupID) << 16) + oStep.ID
    End Function

    ''' <summary>
    ''' Returns oData holding GroupID, ID and the command packet, or Nothing on any exception, which
    ''' is not logged. The packet data comes from the step's oData when the command has no data of
    ''' its own or bForceStepData is set. Otherwise it comes from oDelegateData, or else from the
    ''' command's Execute delegate called with its data and iLanguage.
    ''' </summary>
    Private Function CreateTerminalCommand(ByVal oStep As Script.ScriptStep, ByVal oCmd As Script.TerminalCommand, ByVal oData As ByteArray, ByVal bForceStepData As Boolean, ByVal iLanguage As Integer, Optional ByVal oDelegateData As Byte() = Nothing) As Byte()

        Dim oManCommand As ManCommand

        Try

            Log.Debug(oCmd.Description)

            oManCommand = New ManCommand


            oManCommand.PacketType = ManCommand.ePacketType.Asynchronous

            oManCommand.ApplicationType = oCmd.AppID
            oManCommand.Command = oCmd.Command

            If oCmd.Data Is Nothing OrElse bForceStepData Then
                ' In this branch oData is not cleared, so the output is the original step data
                ' followed by the step IDs and the packet.
                oManCommand.Data = oData.ArrayGet
            ElseIf oDelegateData IsNot Nothing Then
                oData.Array = Nothing
                oManCommand.Data = oDelegateData
            Else
                'Takes data from written object data because terminal command doesn't itself have
                'data.
                oData.Array = Nothing
                oManCommand.Data = oCmd.Execute.Invoke(oCmd.Data, iLanguage)
            End If

            ' Each ID is appended through Short2Bytes ahead of the packet, in the same
            ' GroupID-then-ID order used by Step2Ref.
            oData.Append(Short2Bytes(oStep.GroupID))
            oData.Append(Short2Bytes(oStep.ID))

            oData.Append(oManCommand.PacketGet)

            If Setting.DebugMode Then
                Log.Write("CreateTerminalCommand: " & GeneralConvert.Bytes2Hex(oData.Array))
            End If

            Return oData.ArrayGet

        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Execute delegate for commands with a single payload: the stored value is returned as a byte
    ''' array and the parameter is ignored.
    ''' </summary>
    Private Shared Function ExecuteBytes(ByVal oValue As Object, ByVal oParam As Object) As Byte()
        Return CType(oValue, Byte())
    End Function

    ''' <summary>
    ''' Execute delegate for per-language payloads: oValue is an array of byte arrays and oParam
    ''' (the language index) selects one. Example: index 1 returns the second entry.
    ''' </summary>
    Private Shared Function ExecuteArray(ByVal oValue As Object, ByVal oParam As Object) As Byte()
        Return CType(CType(oValue, Byte()())(oParam), Byte())
    End Function

    ''' <summary>
    ''' Builds a display packet of up to 4 rows of 16 characters. It opens with the display time,
    ''' puts byte 10 between rows and ends with a 0 byte. Text beyond 4 rows is dropped.
    ''' </summary>
    Private Function MakeDisplayMessage(ByVal sMessage As String) As Byte()

        Dim iWordStart As Integer
        Dim iWordEnd As Integer
        Dim iSpacePos As Integer
        Dim iRowCount As Integer
        Dim oBuffer As UnsafeBufferAllocatedDynamic

        Try

            'Length of the 4-row display
            If sMessage Is Nothing OrElse sMessage.Length = 0 Then Return Nothing

            ' The search for a word break starts at character 6, and a break is used only if the
            ' space lies after position 6 and at or before 16. Otherwise the row is cut hard at 16
            ' characters.
            iWordStart = 6
            iWordEnd = 16

            oBuffer = New UnsafeBufferAllocatedDynamic(4 * iWordEnd)

            iSpacePos = InStr(iWordStart, sMessage, " ")

            'Print display time
            oBuffer.Write(CInt(Setting.MsgDisplayTime / 10))

            'Max 4 rows support
            While iRowCount < 4

                If iRowCount > 0 Then
                    oBuffer.Write(CByte(10))
                End If

                'Any words on this row?
                If iSpacePos > iWordStart And iSpacePos <= iWordEnd Then
                    ' The row keeps the trailing space. Example: "PLEASE INSERT CARD NOW" gives
                    ' rows "PLEASE ", "INSERT " and "CARD NOW", because the last remainder has no
                    ' space from position 6 onward.
                    oBuffer.Write(Mid(sMessage, 1, iSpacePos))
                    sMessage = Mid(sMessage, iSpacePos + 1)
                Else
                    oBuffer.Write(Mid(sMessage, 1, iWordEnd))
                    sMessage = Mid(sMessage, iWordEnd + 1)
                End If

                iRowCount = iRowCount + 1
                iSpacePos = InStr(iWordStart, sMessage, " ")

                If sMessage.Length = 0 Then
                    Exit While
                End If

            End While

            oBuffer.Write(CByte(0))

            Return oBuffer.Read()

        Catch

            Log.AppError("MakeDisplayMessage")
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Any reference that is not exactly 8 characters returns Nothing without a lookup.
    ''' </summary>
    Private Function GetStepByRef(ByVal sHex As String) As Script.ScriptStep

        Dim iGroupId As Short
        Dim iId As Short

        If sHex.Length <> 8 Then Return Nothing

        iGroupId = Hex2Short(Mid(sHex, 1, 4))
        iId = Hex2Short(Mid(sHex, 5, 4))

        Return oScript.GetStepByID(iGroupId, iId)

    End Function

    Private Function GetStepByRefInt(ByVal iValue As Integer) As Script.ScriptStep

        Dim iGroupId As Short
        Dim iId As Short

        iGroupId = CShort(iValue >> 16)
        iId = CShort(iValue And &HFFFF)

        Return oScript.GetStepByID(iGroupId, iId)

    End Function

    ''' <summary>
    ''' Linear search of the script settings by ID. A miss is logged and returns Nothing, as does an
    ''' exception.
    ''' </summary>
    Private Function GetSettingByID(ByVal iSettingID As Integer) As Script.TerminalSetting

        Try

            For Each oSetting As Script.TerminalSetting In oScript.arrSettings
                If iSettingID = oSetting.ID Then Return oSetting
            Next

            Log.Write("Setting ID " & iSettingID & " was not found.")

            Return Nothing

        Catch
            Log.AppError("GetSettingByID")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Linear search by name, using case-sensitive string equality. CreateIdleCommand depends on
    ''' the Nothing result to fall back to its 4-character cashier ID length.
    ''' </summary>
    Private Function GetSettingByName(ByVal sSetting As String) As Script.TerminalSetting

        Try

            For Each oSetting As Script.TerminalSetting In oScript.arrSettings
                If sSetting = oSetting.Name Then Return oSetting
            Next

            Log.Write("Setting ID " & sSetting & " was not found.")

            Return Nothing

        Catch
            Log.AppError("GetSettingByID")
            Return Nothing
        End Try

    End Function

    Private Function RegisterMTMSUpdate() As Boolean

        '5000 MTMS update address
        Dim oResponse As IMTMSResponse
        Dim oMTMSData As New ByteArray

        Try

            ' The registration payload is the application ID followed by 5000 and 1, and it goes
            ' out through the CommandRedirect event.
            oMTMSData.Append(Setting.ApplicationID)
            oMTMSData.Append(5000)
            oMTMSData.Append(1)

            RaiseEvent CommandRedirect(2, Me.ApplicationID, 0, New MTMSCommand(eTMSCommand.Register, oMTMSData.ArrayGet), oResponse)

            ' oResponse is read after the event returns. If no handler set it, reading Status
            ' throws and the Catch returns False.
            If oResponse.Status = 0 Then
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

    Private Function GetParamsFromTMS() As Boolean

        Dim oCmd As MTMSCommand
        Dim oResponse As IMTMSResponse

        Try

            ' The request payload is the application ID packed by Int2Bytes.
            oCmd = New MTMSCommand(eTMSCommand.GetParams, Int2Bytes(Me.Setting.ApplicationID))

            RaiseEvent CommandRedirect(2, Me.Setting.ApplicationID, 0, oCmd, oResponse)

            If oResponse.Status = 0 Then
                Return True
            Else
                Log.Write("Failed to get params form TMS")
                ' Both a non-zero status and an exception add to GetParamsFailed, so the counter
                ' covers every kind of failure.
                oStats.GetParamsFailed += 1
                Return False
            End If

        Catch
            oStats.GetParamsFailed += 1
            Log.AppError("GetParamsFromTMS")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True only when arrParam exists, has an entry at index i, and that entry is not Nothing and
    ''' has a non-zero length.
    ''' </summary>
    Private Shared Function CheckParamIndex(ByVal i As Integer, ByVal ostep As Script.ScriptStep) As Boolean

        If ostep.arrParam Is Nothing Then Return False
        If ostep.arrParam.Length < i + 1 Then Return False
        If ostep.arrParam(i) Is Nothing OrElse ostep.arrParam(i).Length = 0 Then Return False

        Return True

    End Function

    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Int64) Implements IApplication.NotifyConnectionClose
    End Sub

    ''' <summary>
    ''' The body is empty, so the Boolean default False is returned.
    ''' </summary>
    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISchedulerClient.AddClient
    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Int64) Implements IApplication.NotifyConnectionOpen
    End Sub

    ''' <summary>
    ''' Startup order matters: Language.xml is loaded before Script.xml because LoadScript receives
    ''' ScriptMessages. An exception at any step returns False, but the earlier steps stay done.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart

        Try

            bApplicationRunning = True

            'Register for mtms update
            RegisterMTMSUpdate()

            If Not IO.Directory.Exists(Me.Setting.ApplicationFolder) Then
                IO.Directory.CreateDirectory(Setting.ApplicationFolder)
            End If

            ' The bundled script and language files are copied only when no local copy exists, so
            ' edited local files are never overwritten.
            If Not IO.File.Exists(Setting.ApplicationFolder & "Script.xml") AndAlso IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() & "20700_Script.xml") Then
                IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory() & "20700_Script.xml",
                             Setting.ApplicationFolder & "Script.xml")
            End If

            If Not IO.File.Exists(Setting.ApplicationFolder & "Language.xml") AndAlso IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() & "20700_Language.xml") Then
                IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory() & "20700_Language.xml",
                             Setting.ApplicationFolder & "Language.xml")
            End If

            If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
                LoadMessages(FileRead(Setting.ApplicationFolder & "Language.xml"))
            End If

            If IO.File.Exists(Setting.ApplicationFolder & "Terminals.xml") Then
                LoadTerminals(FileRead(Setting.ApplicationFolder & "Terminals.xml"))
            End If

            If IO.File.Exists(Setting.ApplicationFolder & "Script.xml") Then
                oScript = LoadScript(FileRead(Setting.ApplicationFolder & "Script.xml"), ScriptMessages)
            End If

            Log.Write("Start " & Name)

            Return True

        Catch
            Log.AppError("ServerStart")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Clears the running flag before serializing, so the stored terminals reflect a stopped
    ''' application.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements IApplication.ServerStop

        Try

            bApplicationRunning = False
            SerializeTerminals()

            Log.Write("Stop " & Name)

            Return True

        Catch
            Log.AppError("ServerStop")
            Return False
        End Try

    End Function

    'Create string from Terminals
    Private Function SerializeTerminals() As Boolean

        Dim strSerialized As New StringBuilder
        Dim oTerminal As Terminal
        Dim oSetting As Script.TerminalSetting

        Try

            ' Nothing to serialize?
            If Me.arrTerminals.Count = 0 Then Return True

            strSerialized.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf)

            strSerialized.Append("<Terminals>" & vbCrLf)

            bApplicationRunning = False

            ' The list is drained as it is written: each terminal is taken from index 0 and
            ' removed. After a successful call arrTerminals is empty, and a second call writes
            ' nothing.
            While Me.arrTerminals.Count > 0

                oTerminal = CType(Me.arrTerminals.Item(0), Terminal)

                ' Each terminal records its MTMSID, SerializedCallStack as ReturnRef, and
                ' LastConnect as attributes.
                strSerialized.Append("<Terminal MTMSID=""" & oTerminal.MTMSID & """ ReturnRef=""" & oTerminal.SerializedCallStack & """ LastConnect=""" & oTerminal.LastConnect & """>" & vbCrLf)

                'Settings
                For Each oSetting In Me.oScript.arrSettings
                    ' Only script settings flagged Serialize are stored, each with the terminal's
                    ' current value under that setting name.
                    If oSetting.Serialize Then
                        strSerialized.Append("<Setting Name=""" & oSetting.Name & """ Value=""" & oTerminal.Settings.Read(oSetting.Name) & """ />")
                    End If
                Next

                strSerialized.Append("</Terminal>" & vbCrLf)


                Me.arrTerminals.Remove(oTerminal)

            End While

            strSerialized.Append("</Terminals>" & vbCrLf)


            Log.Write("Writing: " & Setting.ApplicationFolder & "Terminals.xml")
            FileWrite(Setting.ApplicationFolder & "Terminals.xml", strSerialized.ToString)

            Return True

        Catch
            Log.AppError("SerializeTerminals")
            Return False
        End Try

    End Function

    Private Sub oScript_Message(ByVal sMessage As String) Handles oScript.Message
        Log.Write("Script:" & sMessage)
    End Sub

    Private Sub oScript_AppError(ByVal sFunction As String) Handles oScript.AppError
        Log.AppError(sFunction)
    End Sub

    ''' <summary>
    ''' Application settings with their defaults. PaymentApp and PaymentCmd stay inactive at 0,
    ''' CancelTAG names the tag used for receipt numbers, and MsgDisplayTime is scaled by 10 in
    ''' MakeDisplayMessage.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase

        Protected Friend MTMSID As Integer
        Protected Friend ConfigurationName As String
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        Protected Friend ApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20700\"
        Protected Friend MsgDisplayTime As Integer = 4000
        Protected Friend MaxSteps As Integer = 200
        Protected Friend NoParamsRetry As Integer = 61
        Protected Friend MaxPacketSize As Integer = 2024
        Protected Friend PaymentApp As Integer = 0
        Protected Friend PaymentCmd As Integer = 0
        Protected Friend SerializeLimit As Integer = 30
        Protected Friend CancelTAG As String = "9F9938"
        Protected Friend TerminalBonusRequest As Integer = 261
        Protected Friend TerminalChangeAmountRequest As Integer = 370001
        Protected Friend DefaultLanguage As String = "en"
        Protected Friend DecimalSeparator As String = ","
        Protected Friend CurrencyLabel As String = "127"
        Protected Friend CurrencyExponent As Integer = 2
        Protected Friend EnterDecimals As String = 1
        Protected Friend QuickItemInitData As String = "BFA10924BFA10A209FA10C04000000009FA10B142020202020202020202020202020302C3030207F"
        Protected Friend ProcessBonusRequestHere As Boolean = False
        Protected Friend PartialPayment As Integer = 0
        Protected Friend UseDiscount As Integer = 0
    End Class

    ''' <summary>
    ''' Statistic counters. GetParamsFailed is incremented by GetParamsFromTMS on every failed
    ''' request.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase

        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long
        Protected Friend Hello As Long
        Protected Friend MaxStepsReached As Long
        Protected Friend LoadScriptFailed As Long
        Protected Friend LoadTerminalsFailed As Long
        Protected Friend GetParamsFailed As Long

    End Class

    Partial Private Class Script

        Public Event Message(ByVal sMessage As String)
        Public Event AppError(ByVal sFunction As String)

        Private ReadOnly arrSteps As New SafeCollection
        Private ReadOnly arrTerCommands As New SafeCollection
        Private ReadOnly arrIntCommands As New SafeCollection
        Private ReadOnly arrFiles As New SafeCollection
        Public ReadOnly arrSettings As New SafeCollection
        Private bScriptOK As Boolean = True
        ''' <summary>
        ''' These delegates wrap ExecuteBytes and ExecuteArray, whose (value, parameter) shape fits
        ''' the Execute.Invoke(data, language) call in CreateTerminalCommand.
        ''' </summary>
        Private ReadOnly dExecuteData As New DelegateData(AddressOf TerminalManager.ExecuteBytes)
        Private ReadOnly dExecuteArray As New DelegateData(AddressOf TerminalManager.ExecuteArray)

        Private sMessageArrayData As String(,)

        ''' <summary>
        ''' A script counts as usable only when steps, terminal commands, internal commands and
        ''' settings are all non-empty and bScriptOK is still True.
        ''' </summary>
        Public ReadOnly Property ScriptOK() As Boolean
            Get
                If Me.arrSteps.Count = 0 Then Return False
                If Me.arrTerCommands.Count = 0 Then Return False
                If Me.arrIntCommands.Count = 0 Then Return False
                If Me.arrSettings.Count = 0 Then Return False

                Return bScriptOK
            End Get

        End Property

    End Class


End Class
