' Script step handlers that a terminal's script runs one step at a time. Each handler takes the
' terminal, the current step and a shared byte buffer (oNextStepData). It returns the step to run
' next, usually the step's Ok, NotOk or Failed successor and sometimes a step looked up by label
' or name. Data passes between steps through that buffer: some steps fill it (print buffer reads,
' tag reads, the settings report), some turn it into display text or new transaction amounts, and
' the internal command steps send it to another application through CommandRedirect and append the
' reply. The amount helpers at the end format integer minor units with the configured separator
' and currency label, and round to multiples of 5.
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Partial Public Class TerminalManager
    Implements IApplication, ISchedulerClient, IStatProvider, ISettingsProvider, ISettings

#Region "Events"

#End Region
#Region "Terminal Script Defined Globals"


#End Region

#Region "Private functions"
    ''' <summary>
    ''' With parameter 0 set to "StepData", the text keeps #Amount# and #RoundedAmount#
    ''' placeholders, which are filled from the buffer before the buffer is replaced. With no
    ''' parameter, the step text goes straight into a display message. With a parameter other than
    ''' "StepData", the buffer is left as it was.
    ''' </summary>
    Private Function Step_MakeDisplayMessage(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        If CheckParamIndex(0, oStep) Then
            If oStep.arrParam(0) = "StepData" Then
                ' A value such as "#12#" is a language string index: Mid(value, 2, Len - 2) gives
                ' "12". The resolved text is written back into oStep.Value, so later runs of the
                ' same step object see the text and not the marker.
                If Left(oStep.Value, 1) = "#" AndAlso Right(oStep.Value, 1) = "#" Then
                    oStep.Value = GetLanguageString(CInt(Mid(oStep.Value, 2, Len(oStep.Value) - 2)), oTerminal.Settings.Read("Language"))
                End If

                Dim temp As String
                temp = Replace(oStep.Value, "#Amount#", CreateDisplayAmount(GeneralConvert.Bytes2Int(oNextStepData.Array)))
                ' The rounded form goes through RoundAmount first, so 1237 is displayed as 1235.
                temp = Replace(temp, "#RoundedAmount#", CreateRoundedDisplayAmount(GeneralConvert.Bytes2Int(oNextStepData.Array)))
                oNextStepData.Array = MakeDisplayMessage(temp)
            End If
        Else
            If Left(oStep.Value, 1) = "#" AndAlso Right(oStep.Value, 1) = "#" Then
                oNextStepData.Array = MakeDisplayMessage(GetLanguageString(CInt(Mid(oStep.Value, 2, Len(oStep.Value) - 2)), oTerminal.Settings.Read("Language")))
            Else
                oNextStepData.Array = MakeDisplayMessage(oStep.Value)
            End If

        End If
        ' A Nothing buffer here sends the script down the NotOk branch. That happens when no
        ' display message was produced, or when the buffer was already Nothing and no branch
        ' replaced it.
        If oNextStepData.Array Is Nothing Then
            Step_MakeDisplayMessage = oStep.NotOk
            Exit Function
        End If
        Step_MakeDisplayMessage = oStep.Ok
    End Function
    ''' <summary>
    ''' Jumps to a step found by its reference label, and falls back to NotOk when no step matches.
    ''' </summary>
    Private Function Step_StepRef(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        'Value = Label
        Select Case oStep.Value
            ' "PrevStep" takes the label from the buffer, written as hex, so an earlier step can
            ' choose where this one jumps.
            Case "PrevStep"
                Step_StepRef = GetStepByRef(GeneralConvert.Bytes2Hex(oNextStepData.ArrayGet))
            Case Else
                Step_StepRef = GetStepByRef(oStep.Value)
        End Select

        If Step_StepRef Is Nothing Then
            Step_StepRef = oStep.NotOk
        End If
    End Function
    ''' <summary>
    ''' Saves the current step as an integer in the terminal's CallStack before the jump. Unlike
    ''' Step_StepRef, an unknown label returns Nothing instead of NotOk.
    ''' </summary>
    Private Function Step_ProcessStepRef(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        oTerminal.CallStack = Step2Int(oStep)

        'Value = Label
        Step_ProcessStepRef = GetStepByRef(oStep.Value)
    End Function
    ''' <summary>
    ''' Same as Step_ProcessStepRef, except that the target is found by step name through oScript.
    ''' </summary>
    Private Function Step_ProcessStepName(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        oTerminal.CallStack = Step2Int(oStep)

        'Value = Label
        Step_ProcessStepName = oScript.GetStepByName(oStep.Value)
    End Function
    ''' <summary>
    ''' Sends an internal command to another application, with a BER-TLV payload that describes the
    ''' terminal, the step and the buffer. The response status picks the next step.
    ''' </summary>
    Private Function Step_InternalCommand2(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oCmd As Script.InternalCommand, oMTMSCommand As MTMSCommand, oResponse As IMTMSResponse, oData As New BER_TLV
        ' A numeric value is looked up as a command ID. Any other value is interned, stored back
        ' into the step and looked up by name.
        If IsNumeric(oStep.Value) Then
            oCmd = oScript.GetInternalCommandByID(oStep.Value)
        Else
            oStep.Value = StringIntern.Intern(oStep.Value)
            oCmd = oScript.GetInternalCommandByName(oStep.Value)
        End If

        If Setting.DebugMode Then

            Call Log.Debug(oCmd.Description, oTerminal.MTMSID)
        End If


        ' Tag layout: 91 is the MTMSID as integer bytes, 92 and 93 are the group and step IDs as
        ' shorts, 94 is the buffer, 95 is the RVC setting, 96 is the cashier ID and 97 is language
        ' string 0.
        Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H91), GeneralConvert.Int2Bytes(oTerminal.MTMSID))
        Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H92), GeneralConvert.Short2Bytes(oStep.GroupID))
        Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H93), GeneralConvert.Short2Bytes(oStep.ID))
        ' Tag 94 is written only when the buffer exists and is not empty, so the receiver must
        ' treat it as optional.
        If Not oNextStepData.Array Is Nothing Then
            If oNextStepData.Array.Length > 0 Then Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H94), oNextStepData.ArrayGet)
        End If
        Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H95), GeneralConvert.Int2Bytes(oTerminal.Settings.Read("RVC")))

        ' An empty cashier ID is sent as "0", so tag 96 always carries a value.
        If oTerminal.Settings.Read("CashierID") = "" Then
            Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H96), GeneralConvert.String2Bytes("0"))
        Else
            Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H96), GeneralConvert.String2Bytes(CStr(oTerminal.Settings.Read("CashierID"))))
        End If
        Call oData.WriteTAG(GeneralConvert.Byte2Bytes(&H97), GeneralConvert.String2Bytes(GetLanguageString(0, oTerminal.Settings.Read("Language"))))

        Dim arrData() As Byte
        ' MessageGet fills arrData by reference with the encoded tags.
        Call oData.MessageGet(arrData)

        oMTMSCommand = New MTMSCommand(oCmd.Command, arrData)

        ' The code below reads oResponse.Status and oResponse.StatusName without a check, so a
        ' handler of CommandRedirect has to assign oResponse.
        RaiseEvent CommandRedirect(oCmd.AppID, ApplicationID, 0, oMTMSCommand, oResponse)

        If Setting.DebugMode Then
            Call Log.Debug("ProcessInternalCommand2: Response status: " & oResponse.StatusName & _
            " Group/Step: " & CInt(oStep.GroupID) & "/" & CInt(oStep.ID), oTerminal.MTMSID)
        End If

        ' Ok appends the reply to the bytes already in the buffer. UserCancel appends a display
        ' message built from the reply text and takes NotOk. Every other status takes Failed.
        Select Case oResponse.Status
            Case Script.ResponseStatus.Ok
                oNextStepData.Append(oResponse.Data)
                Step_InternalCommand2 = oStep.Ok
            Case Script.ResponseStatus.UserCancel
                oNextStepData.Append(MakeDisplayMessage(GeneralConvert.Bytes2String(oResponse.Data)))
                Step_InternalCommand2 = oStep.NotOk
            Case Else
                Step_InternalCommand2 = oStep.Failed
        End Select
    End Function
    ''' <summary>
    ''' Positional variant of Step_InternalCommand2. The payload is MTMSID, GroupID, step ID and the
    ''' buffer written back to back, with no tags and no empty-buffer check, so the receiver has to
    ''' parse it by position.
    ''' </summary>
    Private Function Step_InternalCommand(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oCmd As Script.InternalCommand, oMTMSCommand As MTMSCommand, oResponse As IMTMSResponse, oData As New UnsafeBufferAllocatedDynamic(128)
        If IsNumeric(oStep.Value) Then
            oCmd = oScript.GetInternalCommandByID(oStep.Value)
        Else
            oStep.Value = StringIntern.Intern(oStep.Value)
            oCmd = oScript.GetInternalCommandByName(oStep.Value)
        End If

        If Setting.DebugMode Then
            ' Debug logging reads oCmd.Description, so a step value that names no command fails
            ' here when DebugMode is on.
            Call Log.Debug(oCmd.Description, oTerminal.MTMSID)
        End If

        Call oData.Write(oTerminal.MTMSID)
        Call oData.Write(oStep.GroupID)
        Call oData.Write(oStep.ID)
        Call oData.Write(oNextStepData.ArrayGet)

        oMTMSCommand = New MTMSCommand(oCmd.Command, oData.Read)

        RaiseEvent CommandRedirect(oCmd.AppID, ApplicationID, 0, oMTMSCommand, oResponse)

        If Setting.DebugMode Then
            Call Log.Debug("ProcessInternalCommand: Response status: " & oResponse.StatusName & _
            " Group/Step: " & CInt(oStep.GroupID) & "/" & CInt(oStep.ID), oTerminal.MTMSID)
        End If

        ' Status mapping matches Step_InternalCommand2: Ok appends data, UserCancel appends a
        ' display message and takes NotOk, anything else takes Failed.
        Select Case oResponse.Status
            Case Script.ResponseStatus.Ok
                oNextStepData.Append(oResponse.Data)
                Step_InternalCommand = oStep.Ok
            Case Script.ResponseStatus.UserCancel
                oNextStepData.Append(MakeDisplayMessage(GeneralConvert.Bytes2String(oResponse.Data)))
                Step_InternalCommand = oStep.NotOk
            Case Else
                Step_InternalCommand = oStep.Failed
        End Select
    End Function
    ''' <summary>
    ''' NotOk signals an empty print buffer. Otherwise the buffer is replaced with at most
    ''' MaxPacketSize - 28 bytes, the same limit Step_CanPrint checks.
    ''' </summary>
    Private Function Step_ReadPrintBuffer(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        If oTerminal.PrintBuffer.Len = 0 Then
            Step_ReadPrintBuffer = oStep.NotOk
        Else
            oNextStepData.Array = oTerminal.PrintBuffer.Read(Setting.MaxPacketSize - 28)
            Step_ReadPrintBuffer = oStep.Ok
        End If
    End Function
    ''' <summary>
    ''' Writes the whole buffer into the terminal's print buffer and always continues on Ok.
    ''' </summary>
    Private Function Step_StorePrintBuffer(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        oTerminal.PrintBuffer.Write(oNextStepData.ArrayGet)
        Step_StorePrintBuffer = oStep.Ok
    End Function
    ''' <summary>
    ''' Ok when the buffer fits in MaxPacketSize - 28 bytes. For example, with MaxPacketSize 256,
    ''' 228 bytes pass and 229 take NotOk.
    ''' </summary>
    Private Function Step_CanPrint(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        If oNextStepData.Array.Length > (Setting.MaxPacketSize - 28) Then
            Step_CanPrint = oStep.NotOk
        Else
            Step_CanPrint = oStep.Ok
        End If
    End Function
    ''' <summary>
    ''' The new amount arrives as text, and tag 81 is lowered only when the new value is positive
    ''' and strictly below the current amount. From 2000, "1500" is accepted, while "2500" or "0"
    ''' takes NotOk.
    ''' </summary>
    Private Shared Function Step_ChangeTransactionAmount(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim iAmount As Integer

        iAmount = oTerminal.TransactionData.ReadTAG_Integer("81")
        ' The String is converted to Integer implicitly, so non-numeric text raises an
        ' InvalidCastException instead of taking NotOk.
        Dim iNewAmount As Integer = GeneralConvert.Bytes2String(oNextStepData.ArrayGet)
        If iNewAmount > 0 AndAlso iAmount > iNewAmount Then
            Call oTerminal.TransactionData.WriteTAG("81", GeneralConvert.Int2Bytes(iNewAmount))
            Step_ChangeTransactionAmount = oStep.Ok
        Else
            Step_ChangeTransactionAmount = oStep.NotOk
        End If
    End Function
    ''' <summary>
    ''' Same rule as Step_ChangeTransactionAmount, but the new amount is read as binary integer
    ''' bytes.
    ''' </summary>
    Private Shared Function Step_ChangeTransactionAmountInt(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim iAmount As Integer, iNewAmount As Integer

        iAmount = oTerminal.TransactionData.ReadTAG_Integer("81")
        iNewAmount = GeneralConvert.Bytes2Int(oNextStepData.ArrayGet)
        If iNewAmount > 0 AndAlso iAmount > iNewAmount Then
            Call oTerminal.TransactionData.WriteTAG("81", GeneralConvert.Int2Bytes(iNewAmount))
            Step_ChangeTransactionAmountInt = oStep.Ok
        Else
            Step_ChangeTransactionAmountInt = oStep.NotOk
        End If
    End Function
    ''' <summary>
    ''' Applies a percentage discount to tag 81 and records the amount taken off in LocalData tag
    ''' 98. A result of zero or less, such as a 100% discount, leaves both tags untouched and takes
    ''' NotOk.
    ''' </summary>
    Private Shared Function Step_CountTransactionDiscountPercent(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        Dim iAmount As Integer, iDiscount As Integer, iNewAmount As Integer
        iAmount = oTerminal.TransactionData.ReadTAG_Integer("81")
        iDiscount = GeneralConvert.Bytes2Int(oNextStepData.ArrayGet)      'In percentage
        ' The / operator gives a Double, and the assignment to Integer rounds halves to even. For
        ' example, 1999 at 15% gives 1699.15, stored as 1699 with 300 in tag 98, and 1001 at 50%
        ' gives 500.5, stored as 500.
        iNewAmount = iAmount - (iAmount * (iDiscount / 100))

        If iNewAmount > 0 Then
            Call oTerminal.TransactionData.WriteTAG("81", GeneralConvert.Int2Bytes(iNewAmount))
            Call oTerminal.LocalData.WriteTAG("98", GeneralConvert.Int2Bytes(iAmount - iNewAmount))
            Step_CountTransactionDiscountPercent = oStep.Ok
        Else
            Step_CountTransactionDiscountPercent = oStep.NotOk
        End If
    End Function
    ''' <summary>
    ''' Subtracts a fixed discount from tag 81. A discount equal to or above the amount takes NotOk.
    ''' </summary>
    Private Shared Function Step_CountTransactionDiscount(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim iAmount As Integer, iDiscount As Integer
        iAmount = oTerminal.TransactionData.ReadTAG_Integer("81")
        iDiscount = GeneralConvert.Bytes2Int(oNextStepData.ArrayGet)

        If (iAmount - iDiscount) > 0 Then
            iDiscount = iAmount - iDiscount
            Call oTerminal.TransactionData.WriteTAG("81", GeneralConvert.Int2Bytes(iDiscount))
            Call oTerminal.LocalData.WriteTAG("98", GeneralConvert.Int2Bytes(iAmount - iDiscount))
            Step_CountTransactionDiscount = oStep.Ok
        Else
            Step_CountTransactionDiscount = oStep.NotOk
        End If
    End Function
    Private Shared Function Step_TransactionData_DeleteTag(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim iTag As String
        iTag = oStep.Value
        ' The step value is parsed with CInt, so the tag must be written as a decimal number.
        If oTerminal.TransactionData.DeleteTag(CInt(iTag)) Then
            Step_TransactionData_DeleteTag = oStep.Ok
        Else
            Step_TransactionData_DeleteTag = oStep.NotOk
        End If
    End Function
    ''' <summary>
    ''' The code reads the fields as Tag;Mode;Value. Each CutString call on sTemp takes the field
    ''' before the next ';', and everything left, including any further ';', is the value. For
    ''' example, "81;Integer;1500" compares tag 81 with 1500. An unknown mode takes NotOk.
    ''' </summary>
    Private Shared Function Step_TransactionData_ReadTAGEqual(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        'Value = Tag;<Value>;(String/Integer/Hex)
        Dim sTag As String, sValue As String, sMode As String, sTemp As String
        sTemp = oStep.Value
        sTag = GeneralConvert.CutString(sTemp, ";")
        sMode = GeneralConvert.CutString(sTemp, ";")
        sValue = sTemp

        Select Case sMode
            Case "Integer"
                If CInt(sValue) = oTerminal.TransactionData.ReadTAG_Integer(sTag) Then
                    Step_TransactionData_ReadTAGEqual = oStep.Ok
                Else
                    Step_TransactionData_ReadTAGEqual = oStep.NotOk
                End If
            Case "String"
                If sValue = oTerminal.TransactionData.ReadTAG_String(sTag) Then
                    Step_TransactionData_ReadTAGEqual = oStep.Ok
                Else
                    Step_TransactionData_ReadTAGEqual = oStep.NotOk
                End If

            Case "Hex"
                If sValue = oTerminal.TransactionData.ReadTAG_Hex(sTag) Then
                    Step_TransactionData_ReadTAGEqual = oStep.Ok
                Else
                    Step_TransactionData_ReadTAGEqual = oStep.NotOk
                End If
            Case Else
                Step_TransactionData_ReadTAGEqual = oStep.NotOk
        End Select


    End Function
    Private Shared Function Step_TransactionData_ReadTAG(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        ' The tag's bytes are read straight into the buffer. A failed read takes NotOk.
        If oTerminal.TransactionData.ReadTAG(oStep.Value, oNextStepData.Array) Then
            Step_TransactionData_ReadTAG = oStep.Ok
        Else
            Step_TransactionData_ReadTAG = oStep.NotOk
        End If
    End Function
    ''' <summary>
    ''' The value has the form Tag;HexData, and the hex text after the first ';' is converted to
    ''' bytes and appended to the tag.
    ''' </summary>
    Private Shared Function Step_TransactionData_AppendTAG(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        Dim sTag As String, sData As String
        sData = oStep.Value
        sTag = GeneralConvert.CutString(sData, ";")
        If oTerminal.TransactionData.AppendTAG(sTag, GeneralConvert.Hex2Bytes(sData)) Then
            Step_TransactionData_AppendTAG = oStep.Ok
        Else
            Step_TransactionData_AppendTAG = oStep.NotOk
        End If
    End Function
    Private Shared Function Step_TransactionData_WriteTAG(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        'Value = Tag,Hex;Data
        'Value = Tag;#StepData#

        Dim sTag As String, sData As String
        sData = oStep.Value
        sTag = GeneralConvert.CutString(sData, ";")
        ' The literal "#StepData#" writes the buffer's bytes to the tag. Any other text after the
        ' ';' is treated as hex.
        Select Case sData
            Case "#StepData#"
                If oTerminal.TransactionData.WriteTAG(sTag, oNextStepData.ArrayGet) Then
                    Step_TransactionData_WriteTAG = oStep.Ok
                Else
                    Step_TransactionData_WriteTAG = oStep.NotOk
                End If
            Case Else
                If oTerminal.TransactionData.WriteTAG(sTag, GeneralConvert.Hex2Bytes(sData)) Then
                    Step_TransactionData_WriteTAG = oStep.Ok
                Else
                    Step_TransactionData_WriteTAG = oStep.NotOk
                End If
        End Select
    End Function
    ''' <summary>
    ''' Replaces the buffer with a plain-text report of name=value lines: MTMSID, then every script
    ''' setting marked Serialize, then the language name and the currency and payment options. The
    ''' step always continues on Ok.
    ''' </summary>
    Private Function Step_CreateSettingData(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim oScriptSetting As Script.TerminalSetting
        Dim sData As String

        sData = "Settings:" & vbNewLine & "MTMSID=" & oTerminal.MTMSID & vbNewLine
        For Each oScriptSetting In oScript.arrSettings
            If oScriptSetting.Serialize Then sData &= oScriptSetting.Name & "=" & oTerminal.Settings.Read(oScriptSetting.Name) & vbNewLine
        Next
        sData &= "LanguageName=" & ScriptMessages(0, CStr(oTerminal.Settings.Read("Language"))) & vbNewLine
        ' A numeric currency label is listed twice, as its number and as the character with that
        ' code.
        If IsNumeric(Me.Setting.CurrencyLabel) Then
            sData &= "CurrencyLabel=" & Me.Setting.CurrencyLabel & " : " & Convert.ToChar(CInt(Me.Setting.CurrencyLabel)) & vbNewLine
        Else
            sData &= "CurrencyLabel=" & Me.Setting.CurrencyLabel & vbNewLine
        End If
        sData &= "CurrencyExponent=" & Me.Setting.CurrencyExponent & vbNewLine
        sData &= "EnterDecimals=" & Me.Setting.EnterDecimals & vbNewLine
        sData &= "DecimalSeparator=" & Me.Setting.DecimalSeparator & vbNewLine
        sData &= "PartialPayment=" & Me.Setting.PartialPayment & vbNewLine
        sData &= "UseDiscount=" & Me.Setting.UseDiscount
        sData &= vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine

        oNextStepData.Array = GeneralConvert.String2Bytes(sData)

        Step_CreateSettingData = oStep.Ok
    End Function
    Private Shared Function Step_CheckAskReceipt(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        ' The AskReceipt setting is compared with the step value, so the script chooses which
        ' setting value leads to Ok.
        If oStep.Value = oTerminal.Settings.Read("AskReceipt") Then
            Step_CheckAskReceipt = oStep.Ok
        Else
            Step_CheckAskReceipt = oStep.NotOk
        End If
    End Function
    Private Shared Function Step_CheckUser(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        ' Ok only when the terminal's CashierID setting equals the step value.
        If oStep.Value = oTerminal.Settings.Read("CashierID") Then
            Step_CheckUser = oStep.Ok
        Else
            Step_CheckUser = oStep.NotOk
        End If
    End Function

    Private Shared Function Step_IsNextStepData(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        ' Ok only when the buffer exists and is strictly longer than the number in the step value,
        ' so "0" means at least one byte.
        If Not oNextStepData.Array Is Nothing AndAlso oNextStepData.Array.Length > CInt(oStep.Value) Then
            Step_IsNextStepData = oStep.Ok
        Else
            Step_IsNextStepData = oStep.NotOk
        End If
    End Function

    ''' <summary>
    ''' A missing parameter or an unknown type takes Failed, while a plain mismatch takes NotOk. For
    ''' example, Value "Short" with parameter "5" decodes the buffer as a short and compares it with
    ''' 5.
    ''' </summary>
    Private Shared Function Step_IsNextStepDataEqual(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        'oStep.Value = DataType
        'arrParam(0) = Data
        Dim bData As Boolean, oData As Object

        If Not CheckParamIndex(0, oStep) Then
            Step_IsNextStepDataEqual = oStep.Failed
            Exit Function
        End If
        oData = oStep.arrParam(0)

        Select Case oStep.Value
            Case "Integer"
                bData = CInt(oData) = GeneralConvert.Bytes2Int(oNextStepData.Array)
            Case "String"
                bData = CStr(oData) = GeneralConvert.Bytes2String(oNextStepData.Array)
            Case "Long"
                bData = CLng(oData) = GeneralConvert.Bytes2Long(oNextStepData.Array)
            Case "Short"
                bData = CShort(oData) = GeneralConvert.Bytes2Short(oNextStepData.Array)
            Case "Byte"
                ' "Byte" compares only the buffer's first byte and ignores the rest.
                bData = CByte(oData) = oNextStepData.Array(0)
            Case "Hex"
                bData = CStr(oData) = GeneralConvert.Bytes2Hex(oNextStepData.Array)
            Case Else
                Step_IsNextStepDataEqual = oStep.Failed
                Exit Function
        End Select
        If bData Then
            Step_IsNextStepDataEqual = oStep.Ok
        Else
            Step_IsNextStepDataEqual = oStep.NotOk
        End If
    End Function

    ''' <summary>
    ''' Treats the digits as minor units with exactly two decimals, whatever CurrencyExponent is set
    ''' to. "1234" gives 12, the separator, 34 and the label, "42" gives 0, separator, 42, and "5"
    ''' gives 0, separator, 05. An empty string matches no branch and returns Nothing.
    ''' </summary>
    Private Function CreateDisplayAmount(ByVal sData As String) As String
        Try
            Dim sLabel As String

            If IsNumeric(Me.Setting.CurrencyLabel) Then
                sLabel = Convert.ToChar(CInt(Me.Setting.CurrencyLabel))
            Else
                sLabel = Me.Setting.CurrencyLabel
            End If

            If sData.Length > 2 Then
                Return Mid(sData, 1, sData.Length - 2) & Setting.DecimalSeparator & _
                Mid(sData, sData.Length - 1, 2) & " " & sLabel
            ElseIf sData.Length = 2 Then
                Return "0" & Setting.DecimalSeparator & sData & " " & sLabel
            ElseIf sData.Length = 1 Then
                Return "0" & Setting.DecimalSeparator & "0" & sData & " " & sLabel
            End If
        Catch ex As Exception
            Call Log.AppError("CreateDisplayAmount")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' RoundAmount's Integer result is passed to the String parameter, so it is formatted as its
    ''' decimal digits.
    ''' </summary>
    Private Function CreateRoundedDisplayAmount(ByVal iAmount As Integer) As String
        Return CreateDisplayAmount(RoundAmount(iAmount))
    End Function

    ''' <summary>
    ''' Rounds to the nearest multiple of 5: remainders 1 and 2 round down and 3 and 4 round up, so
    ''' 1237 gives 1235 and 1238 gives 1240. For negative amounts, Mod returns a non-positive
    ''' remainder, which always counts as below 3, so -8 becomes -5.
    ''' </summary>
    Private Function RoundAmount(ByVal iAmount As Integer) As Integer
        Dim lTemp As Integer
        lTemp = iAmount Mod 5
        If lTemp = 0 Then
            Return iAmount
        ElseIf lTemp < 3 Then
            Return iAmount - lTemp
        Else
            Return iAmount + (5 - lTemp)
        End If
    End Function

    ''' <summary>
    ''' Always rounds up to the next multiple of 5 unless the amount is already one, so 1231 becomes
    ''' 1235.
    ''' </summary>
    Private Function RoundAmountUp(ByVal iAmount As Integer) As Integer
        Dim lTemp As Integer
        lTemp = iAmount Mod 5
        If lTemp = 0 Then
            Return iAmount
        Else
            Return iAmount + (5 - lTemp)
        End If
    End Function

#End Region


End Class
