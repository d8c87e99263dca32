' Script step handlers for the terminal manager share one signature: the terminal, the current
' script step, a byte buffer (oNextStepData) that carries data from one step to the next, and a
' ByRef flag. Each handler reads or rewrites that buffer, sometimes touching terminal settings,
' local data or transaction data. It then picks the next step by returning the step's Ok, NotOk or
' Failed branch. Handlers that build payment or bonus messages encode their fields as BER-TLV
' tags. Step_CreateECRInterfaceData can then wrap the buffer in a ManCommand packet, and
' Step_TerminalCommandDirect prefixes it with the step's group and step IDs.
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo

Partial Public Class TerminalManager
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings, ISchedulerClient

    ''' <summary>
    ''' Builds a frame of the step's GroupID and ID (two bytes each via Short2Bytes) followed by the
    ''' buffer's current payload, then puts the frame back into the buffer. A 5-byte payload gives a
    ''' 9-byte frame. bReturn is set and Nothing is returned, so this handler names no next step.
    ''' </summary>
    Private Function Step_TerminalCommandDirect(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Const MAX_MESSAGE_LEN As Integer = 512
        ' The 512 passed here is the buffer's starting capacity; the type name suggests it can
        ' grow.
        Dim oBuffer As New UnsafeBufferAllocatedDynamic(MAX_MESSAGE_LEN)

        oBuffer.Write(GeneralConvert.Short2Bytes(oStep.GroupID))
        oBuffer.Write(GeneralConvert.Short2Bytes(oStep.ID))
        oBuffer.Write(oNextStepData.ArrayGet)

        If Setting.DebugMode Then
            Log.Write("TerminalCommandDirect: " & GeneralConvert.Bytes2Hex(oBuffer.Peek))
        End If

        ' Read takes the assembled bytes, so the frame replaces the previous buffer contents
        ' rather than being appended.
        oNextStepData.Array = oBuffer.Read
        bReturn = True

        Return Nothing
    End Function

    Private Function Step_CreateIdle(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        ' Asks CreateIdleCommand to build a Dialog idle command; its Boolean result selects the Ok
        ' or NotOk branch.
        Return If(CreateIdleCommand(oTerminal, eIdleApp.Dialog, oNextStepData, oStep), oStep.Ok, oStep.NotOk)

    End Function

    ''' <summary>
    ''' In "String" mode the buffer text becomes the value of a global setting whose name comes from
    ''' parameter 0. A short XML report of the change is logged and appended to the buffer.
    ''' </summary>
    Private Function Step_UpdateCustom(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim sSetting As String
        Dim vParameter
        Dim sXML As String

        Select Case oStep.Value
            Case "String"
                vParameter = GeneralConvert.Bytes2String(oNextStepData.ArrayGet)
                If CheckParamIndex(0, oStep) Then
                    ' A parameter wrapped in hashes is a language string ID: "#12#" strips the
                    ' outer characters and looks up string 12 in the terminal's "Language"
                    ' setting. Otherwise the parameter is used as the setting name itself.
                    If Left(oStep.arrParam(0), 1) = "#" And Right(oStep.arrParam(0), 1) = "#" Then
                        sSetting = GetLanguageString(CInt(Mid(oStep.arrParam(0), 2, Len(oStep.arrParam(0)) - 2)), oTerminal.Settings.Read("Language"))
                    Else
                        sSetting = oStep.arrParam(0)
                    End If

                    ' Settings here is the application-wide store, not oTerminal.Settings, so the
                    ' value is not tied to this terminal.
                    Settings.Write(sSetting, vParameter)
                    'changed settings
                    sXML = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & _
                        "<SettingsCustom>" & vbCrLf & If(Setting.DebugMode, "" & _
                        "   <Setting Setting= """ & sSetting & """ Value=""****"" " & _
                        "/>" & vbCrLf, "") & _
                        "</SettingsCustom>"
                    ' The Setting element is only emitted in debug mode, and even then the value
                    ' is masked as "****"; outside debug mode the report is an empty
                    ' SettingsCustom element.
                    Log.Write(sXML)
                    oNextStepData.Append(sXML)
                End If
                Return oStep.Ok
        End Select
    End Function

    ''' <summary>
    ''' Lists the quick items stored in the script file named by the step value, as printable text
    ''' placed in the buffer. It returns NotOk only when no such file exists.
    ''' </summary>
    Private Function Step_PrintQuickItems(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oFile As Script.File = oScript.GetFileByName(StringIntern.Intern(oStep.Value))

        Dim lenColumn As Integer = ScriptMessages.GetLength(1) - 1

        If oFile Is Nothing Then
            Return oStep.NotOk
        End If

        Dim sPrint As String

        Select Case oFile.Type
            Case "EnterAmountQuickItems"
                ' Only files whose Data is an array of byte arrays are read, and only the first
                ' byte array is parsed as TLV.
                If TypeOf (oFile.Data) Is Byte()() Then
                    Dim QuickItemsByte As Byte() = oFile.Data(0)
                    Dim message As New BER_TLV()
                    Dim new_message As New BER_TLV()

                    message.MessagePut(QuickItemsByte)
                    ' The contents of container tag BFA109 are loaded into the same message, so
                    ' the loop below also sees the tags nested inside it.
                    message.MessagePut(message.ReadTAG_Bytes("BFA109"))

                    For Each t As BER_TLV.TAG In message
                        If GeneralConvert.Bytes2Hex(t.TAG) = "BFA10A" Then
                            new_message.MessagePut(t.Data)
                            ' An item is printed only when the first 10 characters of its 9FA10B
                            ' text are not all spaces, which skips blank entries. Each kept item
                            ' gets its own line.
                            If Left(new_message.ReadTAG_String("9FA10B"), 10) <> "          " Then
                                sPrint = sPrint & new_message.ReadTAG_String("9FA10B") & vbCrLf
                            End If
                        End If
                    Next
                End If
        End Select

        ' Covers both a file of another type and a list with no printable items.
        If sPrint = "" Then sPrint = sPrint & "QuickItem list is empty"

        ' Six trailing line breaks are added after the list.
        sPrint = sPrint & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf
        oNextStepData.Array = GeneralConvert.String2Bytes(sPrint)

        Return oStep.Ok
    End Function

    Private Function Step_LoadScript(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        ' Replaces the oScript field with a fresh parse of Script.xml from the application folder;
        ' later file lookups such as the one in Step_PrintQuickItems use the new script.
        oScript = LoadScript(FileMisc.FileRead(Setting.ApplicationFolder & "Script.xml"), ScriptMessages)
        Return oStep.Ok

    End Function

    Private Function Step_ReadLocalSetting(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        ' Parameter 0 names a local setting; a value of 0 takes the NotOk branch and any other
        ' value takes Ok.
        If Setting.Read(oStep.arrParam(0)) = 0 Then
            Return oStep.NotOk
        End If

        Return oStep.Ok

    End Function

    ''' <summary>
    ''' Converts the buffer contents, read according to the type named in the step value, to an
    ''' Integer and appends its Int2Bytes form to the buffer. An unknown type name is logged and
    ''' takes the Failed branch.
    ''' </summary>
    Private Function Step_CInt(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim i, s, l, b, it As Integer

        Select Case oStep.Value
            Case "String"
                ' The text is converted implicitly: "42" becomes 42, while non-numeric text raises
                ' InvalidCastException.
                i = GeneralConvert.Bytes2String(oNextStepData.ArrayGet)
                oNextStepData.Append(GeneralConvert.Int2Bytes(i))

                Return oStep.Ok
            Case "Short"
                s = GeneralConvert.Bytes2Short(oNextStepData.ArrayGet)
                oNextStepData.Append(GeneralConvert.Int2Bytes(s))

                Return oStep.Ok
            Case "Long"
                l = GeneralConvert.Bytes2Long(oNextStepData.ArrayGet)
                oNextStepData.Append(GeneralConvert.Int2Bytes(l))

                Return oStep.Ok

            Case "Byte"
                ' Only the first byte of the buffer is used in "Byte" mode.
                b = oNextStepData.ArrayGet(0)
                oNextStepData.Append(GeneralConvert.Int2Bytes(b))

                Return oStep.Ok
            Case "Integer"
                it = GeneralConvert.Bytes2Int(oNextStepData.ArrayGet)
                oNextStepData.Append(GeneralConvert.Int2Bytes(it))

                Return oStep.Ok
            Case Else
                '--------------------------------------------------
                Log.Write("Unknown step value: " & oStep.Value, oTerminal.MTMSID)

                Return oStep.Failed
        End Select

    End Function

    ''' <summary>
    ''' Unless the step value is "PrevStep", the value is turned into a display message that
    ''' replaces the buffer. The branch is then taken from the step referenced by the terminal's
    ''' call stack, not from this step.
    ''' </summary>
    Private Function Step_ReturnNotOk(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        '--------------------------------------------------
        Select Case oStep.Value
            Case "PrevStep"
            Case Else
                oNextStepData.Array = MakeDisplayMessage(oStep.Value)
        End Select
        ' Reassigning oStep makes the returned NotOk belong to the caller's step, so control
        ' resumes at that step's NotOk path.
        oStep = GetStepByRefInt(oTerminal.CallStack)

        Return oStep.NotOk
    End Function

    ''' <summary>
    ''' Counterpart of Step_ReturnNotOk that continues on the calling step's Ok branch instead.
    ''' </summary>
    Private Function Step_ReturnOk(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        '--------------------------------------------------
        Select Case oStep.Value
            Case "PrevStep"
            Case Else
                oNextStepData.Array = MakeDisplayMessage(oStep.Value)
        End Select
        oStep = GetStepByRefInt(oTerminal.CallStack)

        Return oStep.Ok
    End Function

    Private Function Step_IsBonusOnly(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        ' IsBonusOnly is called with False here; Step_IsBonusOnlyDelete differs only by passing
        ' True.
        If IsBonusOnly(oNextStepData, False) = False Then
            Return oStep.NotOk
        Else
            Return oStep.Ok
        End If


    End Function

    Private Function Step_IsBonusOnlyDelete(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        If IsBonusOnly(oNextStepData, True) = False Then
            Return oStep.NotOk
        Else
            Return oStep.Ok
        End If

    End Function

    ''' <summary>
    ''' The step value is the numeric setting ID, and its declared type decides how the buffer bytes
    ''' are converted before storing. A failed write takes NotOk and an unknown type takes Failed.
    ''' </summary>
    Private Function Step_WriteSetting(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oSetting As Script.TerminalSetting = GetSettingByID(CInt(oStep.Value))
        ' With parameter 0 equal to "KeepInMemory" the bytes come from the Array property instead
        ' of ArrayGet; every other case uses ArrayGet.
        Dim bParamDontClearMemory As Boolean = (CheckParamIndex(0, oStep) AndAlso oStep.arrParam(0) = "KeepInMemory")

        Dim arrBytes() As Byte

        If bParamDontClearMemory = True Then
            arrBytes = oNextStepData.Array
        Else
            arrBytes = oNextStepData.ArrayGet
        End If

        Select Case oSetting.Type
            Case "String"
                If oTerminal.Settings.Write(oSetting.Name, GeneralConvert.Bytes2String(arrBytes)) = False Then
                    Return oStep.NotOk
                End If
            Case "Integer"
                If oTerminal.Settings.Write(oSetting.Name, GeneralConvert.Bytes2Int(arrBytes)) = False Then
                    Return oStep.NotOk
                End If
            Case "Bytes"
                If oTerminal.Settings.Write(oSetting.Name, arrBytes) = False Then
                    Return oStep.NotOk
                End If
            Case "Boolean"
                ' Boolean settings are stored as the integer decoded from the bytes, the same way
                ' as the "Integer" case.
                If oTerminal.Settings.Write(oSetting.Name, GeneralConvert.Bytes2Int(arrBytes)) = False Then
                    Return oStep.NotOk
                End If
            Case Else
                Log.Write("Unknown setting type: " & oSetting.Type, oTerminal.MTMSID)

                Return oStep.Failed
        End Select

        Return oStep.Ok
    End Function

    ''' <summary>
    ''' Parses the buffer as TLV and succeeds only if tag 9F9907 is present and decodes to 0. A
    ''' missing tag or any other value takes NotOk.
    ''' </summary>
    Private Function Step_CheckPaymentData(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        Dim oTLV As New BER_TLV
        Dim bDeleteBeforeRead As Boolean = True

        If CheckParamIndex(0, oStep) Then
            ' CBool accepts "True"/"False" or numeric text, where 0 means False; other text raises
            ' an exception.
            bDeleteBeforeRead = CBool(oStep.arrParam(0))
        End If

        If bDeleteBeforeRead = True Then
            oTLV.MessagePut(oNextStepData.ArrayGet)

        Else

            oTLV.MessagePut(oNextStepData.Array)

        End If

        If Setting.DebugMode Then
            Log.Write("Payment data:" & vbCrLf & oTLV.DebugMessage, oTerminal.MTMSID)
        End If

        Dim ApprovalCode As Byte()

        If oTLV.ReadTAG("9F9907", ApprovalCode) AndAlso GeneralConvert.Bytes2Int(ApprovalCode) = 0 Then
            Return oStep.Ok
        End If

        Return oStep.NotOk
    End Function

    ''' <summary>
    ''' Builds a payment TLV and appends it to the buffer. Parameter 0 is written to 9F9907 and
    ''' parameter 1 to 9F9926. The TempBytes setting is converted to BCD for 9F997F, the step value
    ''' goes to 9F990B as a Short, and the current time goes to 9F9904.
    ''' </summary>
    Private Function Step_MakePaymentData(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oTLV As New BER_TLV

        If CheckParamIndex(0, oStep) Then
            Dim paymentvariant As Integer = CStr(oStep.arrParam(0))
            oTLV.WriteTAG("9F9907", GeneralConvert.Int2Bytes(paymentvariant))
        End If

        If CheckParamIndex(1, oStep) Then
            Dim paycurrency As Byte = oStep.arrParam(1)
            oTLV.WriteTAG("9F9926", GeneralConvert.Byte2Bytes(paycurrency))
        End If

        oTLV.WriteTAG("9F997F", GeneralConvert.GetBytes(Long2BDCBytes(GeneralConvert.Bytes2Long(oTerminal.Settings.Read("TempBytes"))), 6, 2))

        ' Tag 81 comes from parameter 2 when it is given, otherwise from the buffer if it holds
        ' data; with neither, tag 81 is omitted.
        If (CheckParamIndex(2, oStep) = False) AndAlso (oNextStepData.Len > 0) Then
            oTLV.WriteTAG("81", oNextStepData.ArrayGet)
        ElseIf CheckParamIndex(2, oStep) Then
            oTLV.WriteTAG("81", GeneralConvert.Int2Bytes(CStr(oStep.arrParam(2))))
        End If

        oTLV.WriteTAG("9F9902", GeneralConvert.Int2Bytes(0))
        oTLV.WriteTAG("9F990B", GeneralConvert.Short2Bytes(CShort(oStep.Value)))
        ' The 12-digit "yyyyMMddHHmm" string is packed by Hex2Bytes two digits per byte, giving 6
        ' bytes.
        oTLV.WriteTAG("9F9904", GeneralConvert.Hex2Bytes(Format(FastDate.Now(), "yyyyMMddHHmm")))

        Dim arrMessage() As Byte
        oTLV.MessageGet(arrMessage)

        If oNextStepData.Append(arrMessage) = True Then
            Return oStep.Ok
        End If

        Return oStep.NotOk


    End Function

    Private Function Step_CheckForRefund(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        Dim iCheckRefundResult As Integer

        iCheckRefundResult = CheckRefund(oTerminal)

        ' CheckRefund's result maps to a branch: 0 gives NotOk, -1 gives Failed, and any other
        ' value gives Ok.
        Select Case iCheckRefundResult
            Case 0
                Return oStep.NotOk
            Case -1
                Return oStep.Failed
            Case Else
                Return oStep.Ok
        End Select

    End Function

    ''' <summary>
    ''' Moves tag 98 out of the terminal's local data into a new TLV appended to the buffer. Because
    ''' the tag is deleted afterwards, a second run finds no tag 98 to copy.
    ''' </summary>
    Private Function Step_MakeLocalData(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oTLV As New BER_TLV()

        oTLV.WriteTAG("98", oTerminal.LocalData.ReadTAG_Bytes("98"))

        Dim arrMessage() As Byte
        oTLV.MessageGet(arrMessage)
        oTerminal.LocalData.DeleteTag("98")

        If oNextStepData.Append(arrMessage) = True Then
            Return oStep.Ok
        End If

        Return oStep.NotOk
    End Function

    Private Function Step_StoreTransaction(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        ' The buffer contents are loaded into the terminal's transaction data; a failed parse
        ' takes NotOk.
        If oTerminal.TransactionData.MessagePut(oNextStepData.ArrayGet) = False Then
            Return oStep.NotOk
        End If

        Return oStep.Ok

    End Function

    Private Function Step_CreateTransaction_NO(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        ' Same as Step_CreateIdle but builds the BaxEMV idle command.
        Return If(CreateIdleCommand(oTerminal, eIdleApp.BaxEMV, oNextStepData, oStep), oStep.Ok, oStep.NotOk)

    End Function

    ''' <summary>
    ''' Prepares bonus data in one of three modes selected by parameter 0, defaulting to
    ''' "BonusOnlyPayment". Parameter 1, when present, wraps whatever remains in the buffer into an
    ''' app-to-app ManCommand packet. Any exception is logged and takes the Failed branch.
    ''' </summary>
    Private Function Step_CreateECRInterfaceData(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        Try
            Dim secondparameter As String

            If CheckParamIndex(0, oStep) = False Then
                secondparameter = "BonusOnlyPayment"
            Else
                secondparameter = oStep.arrParam(0)
            End If

            Select Case secondparameter
                Case "BonusOnlyPayment"
                    oTerminal.TransactionData.MessagePut("")
                    oTerminal.TransactionData.WriteTAG("9F9901", GeneralConvert.Byte2Bytes(oStep.Value))
                    oTerminal.TransactionData.WriteTAG("9F9908", GeneralConvert.Byte2Bytes(1))

                    Dim iaux As Integer
                    ' The buffer is expected to hold the amount as decimal text, e.g. "1500",
                    ' which is stored in tag 81 as an Integer.
                    iaux = GeneralConvert.Bytes2String(oNextStepData.ArrayGet)
                    oTerminal.TransactionData.WriteTAG("81", GeneralConvert.Int2Bytes(iaux))

                Case "ReadBonus"
                    Dim oTLV As New BER_TLV
                    oTLV.MessagePut("")
                    oTLV.WriteTAG("9F9901", GeneralConvert.Byte2Bytes(oStep.Value))
                    oTLV.WriteTAG("9F997F", GeneralConvert.GetBytes(Long2BDCBytes(GeneralConvert.Bytes2Long(oTerminal.Settings.Read("TempBytes"))), 6, 2))
                    ' Passing the Array property ByRef makes VB copy the built message back into
                    ' the buffer when MessageGet returns, so this mode replaces the buffer instead
                    ' of filling TransactionData.
                    oTLV.MessageGet(oNextStepData.Array)

                Case "BonusAmount"
                    Dim aux As Integer

                    aux = GeneralConvert.Bytes2String(oNextStepData.ArrayGet)
                    oTerminal.TransactionData.WriteTAG("81", GeneralConvert.Int2Bytes(aux))
                    oTerminal.TransactionData.WriteTAG("9F9901", GeneralConvert.Byte2Bytes(oStep.Value))
                    oTerminal.TransactionData.WriteTAG("9F9931", GeneralConvert.Int2Bytes("0")) 'ekd chip(every single bonus will be same paid like this bonus amount)
                    If CheckParamIndex(2, oStep) Then
                        oTerminal.TransactionData.WriteTAG("9F9905", GeneralConvert.Byte2Bytes(oStep.arrParam(2))) 'bonus payment variant 0 bonus only just
                    Else
                        oTerminal.TransactionData.WriteTAG("9F9905", GeneralConvert.Byte2Bytes(2)) 'bonus payment variant  2 bonus to be asked if on card make it mandatory
                    End If

                    If CheckParamIndex(3, oStep) Then
                        oTerminal.TransactionData.WriteTAG("9F9906", GeneralConvert.Byte2Bytes(oStep.arrParam(3)))
                    Else
                        oTerminal.TransactionData.WriteTAG("9F9906", GeneralConvert.Byte2Bytes(4)) ' banking card
                    End If

                Case Else
                    Log.AppError("Invalid parameter on step 12053 3. parameter (oStep.arrParam(2)). The value has to be 1 or 2 (BonusOnlyPayment or ReadBonus).")

                    Return oStep.NotOk
            End Select

            If CheckParamIndex(1, oStep) Then
                ' Parameter 1 sets the target application type, but a non-zero Setting.PaymentApp
                ' overrides it. Likewise a non-zero Setting.PaymentCmd overrides the default
                ' command &HE8.
                Dim intapptype As Integer = CInt(oStep.arrParam(1))
                Dim oManCmd = New ManCommand
                oManCmd.PacketType = ManCommand.ePacketType.AppToApp
                oManCmd.ApplicationType = intapptype

                oManCmd.Command = &HE8

                If Not Setting.PaymentApp = 0 Then
                    oManCmd.ApplicationType = Setting.PaymentApp
                End If

                If Not Setting.PaymentCmd = 0 Then
                    oManCmd.Command = Setting.PaymentCmd
                End If

                oManCmd.Data = oNextStepData.ArrayGet

                ' The packet replaces the buffer contents, so the next step receives the framed
                ' command rather than the raw data.
                oNextStepData.Array = oManCmd.PacketGet()

            End If

            Return oStep.Ok
        Catch
            Log.AppError("Step_CreateECRInterfaceData")

            Return oStep.Failed
        End Try

    End Function

    Private Function Step_CreateTransaction(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        ' Same as Step_CreateIdle but builds the Custom idle command.
        Return If(CreateIdleCommand(oTerminal, eIdleApp.Custom, oNextStepData, oStep), oStep.Ok, oStep.NotOk)

    End Function

    Private Function Step_ReadValueStr(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        ' Replaces the buffer with the step value as string bytes.
        oNextStepData.Array = GeneralConvert.String2Bytes(oStep.Value)

        Return oStep.Ok
    End Function

    Private Function Step_ReadValueInt(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        ' Replaces the buffer with the step value parsed as an Integer; non-numeric text raises
        ' InvalidCastException.
        oNextStepData.Array = GeneralConvert.Int2Bytes(CInt(oStep.Value))

        Return oStep.Ok
    End Function

    ''' <summary>
    ''' Loads the terminal setting identified by the step value into the buffer, converted according
    ''' to its declared type. Only the String, Bytes and Integer types are handled; any other type
    ''' is logged and leaves the buffer unchanged.
    ''' </summary>
    Private Function Step_ReadSetting(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oSetting As Script.TerminalSetting = GetSettingByID(CInt(oStep.Value))

        Select Case oSetting.Type
            Case "String"
                oNextStepData.Array = GeneralConvert.String2Bytes(oTerminal.Settings.Read(oSetting.Name))
            Case "Bytes"
                oNextStepData.Array = oTerminal.Settings.Read(oSetting.Name)
            Case "Integer"
                oNextStepData.Array = GeneralConvert.Int2Bytes(CInt(oTerminal.Settings.Read(oSetting.Name)))
            Case Else
                Log.Write("Step_ReadSetting: Setting type not supported")
        End Select

        ' The branch depends only on whether the buffer ends up non-empty, so an empty setting
        ' value takes NotOk.
        If oNextStepData.Len = 0 Then
            Return oStep.NotOk
        End If

        Return oStep.Ok
    End Function

End Class
