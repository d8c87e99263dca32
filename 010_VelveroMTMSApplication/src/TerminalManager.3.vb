' Maps script step names to handler delegates and implements several of those handlers, most of
' which turn a script step into a terminal command. All handlers share one signature: they get the
' terminal, the current script step and a ByteArray that carries data to the next step. Each
' either returns a following step such as oStep.Ok or oStep.NotOk, or replaces that ByteArray with
' a command built by CreateTerminalCommand, sets bReturn and returns Nothing. Commands and files
' are looked up through oScript, and message texts through ScriptMessages, indexed by message
' number and language. Step_UpdateFile edits a quick item list for every language, writes it to
' disk and reloads oScript, so later lookups see the new data.
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo

Partial Public Class TerminalManager
    Implements IApplication
    Implements IStatProvider
    Implements ISettingsProvider
    Implements ISettings
    Implements ISchedulerClient

#Region " Private fields/properties "

#End Region



#Region " Private methods "

    ''' <summary>
    ''' Collection eli taulu jonka avaimena toimii tietoelementin nimi ja itse arvona Delegate-olio. Kun AnalyzeData suorittaa oStep:in, se hakee Collection:sta oikean
    ''' Delegate:n ja suorittaa sen.
    ''' </summary>
    Private Function DelegatesCollection() As Collection
        ' A new Collection is built on every call. Collection.Add throws an ArgumentException on a
        ' key already present, and Collection keys ignore case, so each step name here must differ
        ' from all the others even when case is ignored.
        Dim colTmp As New Collection

        colTmp.Add(New ExecuteStep(AddressOf Step_CheckUser), "CheckUser")
        colTmp.Add(New ExecuteStep(AddressOf Step_IsNextStepData), "IsNextStepData")
        colTmp.Add(New ExecuteStep(AddressOf Step_IsNextStepDataEqual), "IsNextStepDataEqual")
        colTmp.Add(New ExecuteStep(AddressOf Step_CheckAskReceipt), "CheckAskReceipt")
        colTmp.Add(New ExecuteStep(AddressOf Step_CreateSettingData), "CreateSettingData")
        colTmp.Add(New ExecuteStep(AddressOf Step_TransactionData_WriteTAG), "TransactionData.WriteTAG")
        colTmp.Add(New ExecuteStep(AddressOf Step_TransactionData_AppendTAG), "TransactionData.AppendTAG")
        colTmp.Add(New ExecuteStep(AddressOf Step_TransactionData_ReadTAGEqual), "TransactionData.ReadTAGEqual")
        colTmp.Add(New ExecuteStep(AddressOf Step_TransactionData_ReadTAG), "TransactionData.ReadTAG")
        colTmp.Add(New ExecuteStep(AddressOf Step_TransactionData_DeleteTag), "TransactionData.DeleteTag")
        colTmp.Add(New ExecuteStep(AddressOf Step_ChangeTransactionAmount), "ChangeTransactionAmount")
        colTmp.Add(New ExecuteStep(AddressOf Step_ChangeTransactionAmountInt), "ChangeTransactionAmountInt")
        colTmp.Add(New ExecuteStep(AddressOf Step_CanPrint), "CanPrint")
        colTmp.Add(New ExecuteStep(AddressOf Step_StorePrintBuffer), "StorePrintBuffer")
        colTmp.Add(New ExecuteStep(AddressOf Step_ReadPrintBuffer), "ReadPrintBuffer")
        colTmp.Add(New ExecuteStep(AddressOf Step_InternalCommand), "InternalCommand")
        colTmp.Add(New ExecuteStep(AddressOf Step_InternalCommand2), "InternalCommand2")
        colTmp.Add(New ExecuteStep(AddressOf Step_ProcessStepRef), "ProcessStepRef")
        colTmp.Add(New ExecuteStep(AddressOf Step_ProcessStepName), "ProcessStepName")
        colTmp.Add(New ExecuteStep(AddressOf Step_StepRef), "StepRef")
        colTmp.Add(New ExecuteStep(AddressOf Step_MakeDisplayMessage), "MakeDisplayMessage")
        colTmp.Add(New ExecuteStep(AddressOf Step_ReadSetting), "ReadSetting")
        colTmp.Add(New ExecuteStep(AddressOf Step_ReadValueInt), "ReadValueInt")
        colTmp.Add(New ExecuteStep(AddressOf Step_ReadValueStr), "ReadValueStr")
        colTmp.Add(New ExecuteStep(AddressOf Step_CreateTransaction), "CreateTransaction")
        ' CreateBonusData and CreateECRInterfaceData are two keys for the same handler, so a
        ' script can use either name.
        colTmp.Add(New ExecuteStep(AddressOf Step_CreateECRInterfaceData), "CreateBonusData")
        colTmp.Add(New ExecuteStep(AddressOf Step_CreateECRInterfaceData), "CreateECRInterfaceData")
        colTmp.Add(New ExecuteStep(AddressOf Step_CreateTransaction_NO), "CreateTransaction_NO")


        colTmp.Add(New ExecuteStep(AddressOf Step_StoreTransaction), "StoreTransaction")
        colTmp.Add(New ExecuteStep(AddressOf Step_CheckForRefund), "CheckForRefund")
        colTmp.Add(New ExecuteStep(AddressOf Step_CheckPaymentData), "CheckPaymentData")
        colTmp.Add(New ExecuteStep(AddressOf Step_MakePaymentData), "MakePaymentData")
        colTmp.Add(New ExecuteStep(AddressOf Step_WriteSetting), "WriteSetting")
        colTmp.Add(New ExecuteStep(AddressOf Step_IsBonusOnlyDelete), "IsBonusOnlyDelete")
        colTmp.Add(New ExecuteStep(AddressOf Step_IsBonusOnly), "IsBonusOnly")
        colTmp.Add(New ExecuteStep(AddressOf Step_ReturnOk), "ReturnOk")
        colTmp.Add(New ExecuteStep(AddressOf Step_ReturnNotOk), "ReturnNotOk")
        colTmp.Add(New ExecuteStep(AddressOf Step_CInt), "CInt")
        colTmp.Add(New ExecuteStep(AddressOf Step_UpdateCustom), "UpdateCustom")
        colTmp.Add(New ExecuteStep(AddressOf Step_CreateIdle), "CreateIdle")



        colTmp.Add(New ExecuteStep(AddressOf Step_TerminalCommand), "TerminalCommand")
        colTmp.Add(New ExecuteStep(AddressOf Step_TerminalCommandEnterAmount), "TerminalCommandEnterAmount")
        colTmp.Add(New ExecuteStep(AddressOf Step_TerminalCommandDirect), "TerminalCommandDirect")
        colTmp.Add(New ExecuteStep(AddressOf Step_TerminalCommandAmount), "TerminalCommandAmount")
        colTmp.Add(New ExecuteStep(AddressOf Step_TerminalCommandLanguage), "TerminalCommandLanguage")
        colTmp.Add(New ExecuteStep(AddressOf Step_TerminalCommandRVC), "TerminalCommandRVC")
        colTmp.Add(New ExecuteStep(AddressOf Step_GeneralConvert_BCD2Long), "GeneralConvert.BCD2Long")
        colTmp.Add(New ExecuteStep(AddressOf Step_UpdateFile), "UpdateFile")
        colTmp.Add(New ExecuteStep(AddressOf Step_ResetCallStack), "ResetCallStack")
        colTmp.Add(New ExecuteStep(AddressOf Step_LoadScript), "LoadScript")
        colTmp.Add(New ExecuteStep(AddressOf Step_PrintQuickItems), "PrintQuickItems")
        colTmp.Add(New ExecuteStep(AddressOf Step_ReadLocalSetting), "ReadLocalSetting")
        colTmp.Add(New ExecuteStep(AddressOf Step_CountTransactionDiscountPercent), "CountTransactionDiscountPercent")
        colTmp.Add(New ExecuteStep(AddressOf Step_CountTransactionDiscount), "CountTransactionDiscount")
        colTmp.Add(New ExecuteStep(AddressOf Step_MakeLocalData), "MakeLocalData")

        Return colTmp
    End Function

    ''' <summary>
    ''' Writes the RVC setting into the command at byte offset 13. Values under 1000 go through Str,
    ''' which puts a leading space before a positive number (42 becomes " 42"), and are then passed
    ''' to TeeEtuMerkki with a space and width 4; larger values use CStr as is. When the command has
    ''' no Data the text goes into the incoming next-step bytes, otherwise into the bytes Execute
    ''' returns for the terminal's language, which are then handed to CreateTerminalCommand.
    ''' </summary>
    Private Function Step_TerminalCommandRVC(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim prevRVC As Integer = CInt(oTerminal.Settings.Read("RVC"))
        Dim terminalCommand As Script.TerminalCommand = oScript.GetTerminalCommandByID(CInt(oStep.Value))
        Dim strRVC As Byte()
        If (prevRVC < 1000) Then
            strRVC = GeneralConvert.String2Bytes(GeneralConvert.TeeEtuMerkki(Str(prevRVC), " "c, 4))
        Else
            strRVC = GeneralConvert.String2Bytes(CStr(prevRVC))
        End If
        Dim dataout() As Byte
        If terminalCommand.Data Is Nothing Then
            strRVC.CopyTo(oNextStepData.Array, 13)
        Else
            If TypeOf terminalCommand.Data Is Byte()() Then
                dataout = terminalCommand.Execute(terminalCommand.Data, oTerminal.Settings.Read("Language"))
            End If

            strRVC.CopyTo(dataout, 13)
        End If
        oNextStepData.Array = CreateTerminalCommand(oStep, terminalCommand, oNextStepData, False, CInt(oTerminal.Settings.Read("Language")), dataout)
        ' bReturn is set and no step is returned, as in the other handlers that build a terminal
        ' command.
        bReturn = True
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the next-step bytes as hex text and parses that text with CLng as a decimal number, so
    ''' bytes whose hex text is 001234 become the Long 1234, which is stored back as bytes. A hex
    ''' digit A to F in the text makes CLng throw an InvalidCastException. Being Shared, it uses no
    ''' instance state.
    ''' </summary>
    Private Shared Function Step_GeneralConvert_BCD2Long(
    ByVal oTerminal As Terminal,
    ByVal oStep As Script.ScriptStep,
    ByVal oNextStepData As ByteArray,
    ByRef bReturn As Boolean) As Script.ScriptStep
        oNextStepData.Array = GeneralConvert.Long2Bytes(CLng(GeneralConvert.Bytes2Hex(oNextStepData.Array)))
        Return oStep.Ok
    End Function

    ''' <summary>
    ''' Adds, deletes or clears an entry of the quick item file named by oStep.Value; the entry key
    ''' is the integer in oNextStepData and parameter 0 chooses Add, Delete or DeleteAll. The file
    ''' holds one message per language, and for each language the list under BFA109 is read, changed
    ''' and written back into file.Data(i). Files of any other type are left as they are, but the
    ''' script is still reloaded and Ok returned.
    ''' </summary>
    Private Function Step_UpdateFile(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        Dim file As Script.File = oScript.GetFileByName(StringIntern.Intern(oStep.Value))
        ' Upper bound of the language index: dimension 1 of ScriptMessages is the language, as
        ' GetLanguageString shows.
        Dim iScriptMsgLen As Integer = ScriptMessages.GetLength(1) - 1
        Dim iNextStepData As Integer = GeneralConvert.Bytes2Int(oNextStepData.ArrayGet)
        Dim bDeleteAll As Boolean

        ' An unknown file name ends the step with NotOk before anything is changed.
        If file Is Nothing Then Return oStep.NotOk
        Select Case file.Type
            Case "EnterAmountQuickItems"
                ' Both flags are declared outside the language loop, so once set for one language
                ' they stay set for the languages after it.
                Dim bQuickItemAlreadyExist, bDeleteItem As Boolean
                ' KLoop on periaatteessa pakko olla, jotta tarkistukset saadaan jo aikaisemmassa vaiheessa tehtyä!!
                For i As Integer = 0 To iScriptMsgLen

                    Dim transactionData As New BER_TLV
                    Dim quickItems As New SortedList

                    transactionData.MessagePut(file.Execute(file.Data, i))
                    ' The message is replaced by the contents of its BFA109 tag, so the For Each
                    ' below walks the entries of the list.
                    transactionData.MessagePut(transactionData.ReadTAG_Bytes("BFA109"))

                    For Each tag As BER_TLV.TAG In transactionData
                        Dim transactionInDetailData As New BER_TLV
                        transactionInDetailData.MessagePut(tag.Data)
                        Dim iInt As Integer = transactionInDetailData.ReadTAG_Integer("9FA10C")
                        ' A key match in this or an earlier language marks the item as existing.
                        If bQuickItemAlreadyExist = False AndAlso iInt = iNextStepData Then
                            bQuickItemAlreadyExist = True
                        End If
                        ' Entries are keyed by their 9FA10C value; zero or negative keys are left
                        ' out of the rebuilt list, and a repeated key makes SortedList.Add throw
                        ' an ArgumentException.
                        If iInt > 0 Then quickItems.Add(iInt, transactionInDetailData)
                    Next

                    If CheckParamIndex(0, oStep) = False Then Return oStep.NotOk

                    ' The display text comes from parameter 4; a value framed by # characters,
                    ' such as #12#, is read as message 12 in language i.
                    Dim sMsg As String = oStep.arrParam(4)
                    If Left(sMsg, 1) = "#"c AndAlso Right(sMsg, 1) = "#"c Then
                        sMsg = GetLanguageString(CInt(Mid(sMsg, 2, Len(sMsg) - 2)), i)
                    End If
                    Select Case oStep.arrParam(0)
                        ' Kun kyseessä ei ole Quick-Item, mutta yrittää poistaa hinnaston listaa
                        Case "Add"
                            If bQuickItemAlreadyExist = False Then
                                Dim transactionInDetailData2 As New BER_TLV
                                Dim strDisplayAmount As Object
                                transactionInDetailData2.WriteTAG("9FA10C", GeneralConvert.Int2Bytes(iNextStepData))

                                ' Tehdään display amount
                                strDisplayAmount = CreateDisplayAmount(CStr(iNextStepData))
                                ' Text and amount must fit in 20 characters together, so the text
                                ' is cut from the right until they fit. An 18 character text with
                                ' a 5 character amount is cut to 15 characters, and the amount is
                                ' then padded to width 5.
                                Do While Len(sMsg) + Len(strDisplayAmount) > 20
                                    sMsg = Left(sMsg, Len(sMsg) - 1)
                                Loop
                                strDisplayAmount = GeneralConvert.TeeEtuMerkki(CStr(strDisplayAmount), " ", 20 - Len(sMsg))
                                '---------------------

                                transactionInDetailData2.WriteTAG("9FA10B", GeneralConvert.String2Bytes(CStr(sMsg & strDisplayAmount)))
                                quickItems.Add(iNextStepData, transactionInDetailData2)
                            Else
                                ' An Add of a key that already exists returns Ok at once, before
                                ' any file data is changed or written.
                                Return oStep.Ok
                            End If
                            ' Kun kyseessä on Quick-Item tai GPRS TaxiFetcherServer palauttaa delete netille
                        Case "Delete"
                            If bQuickItemAlreadyExist = False Then
                                ' Deleting a key found in no language scanned so far fails the
                                ' step.
                                Return oStep.NotOk
                            Else
                                bDeleteItem = True
                            End If
                        Case "DeleteAll"
                            bDeleteAll = True
                            ' DeleteAll leaves the language loop at once; the data is reset after
                            ' the loop.
                            Exit For
                        Case Else
                            Return oStep.NotOk
                    End Select

                    Dim transactionInDetailData3 As New BER_TLV
                    Dim transactionInDetailTemp As Byte()
                    ' The list is rebuilt from the sorted entries, highest key first, each under
                    ' BFA10A; in delete mode the entry whose key equals the step data is skipped.
                    ' Keys 100, 200 and 500 with 200 deleted give the entries 500 then 100.
                    For i2 As Integer = quickItems.Count - 1 To 0 Step -1
                        Dim transactionInDetailData4 As BER_TLV = CType(quickItems.GetByIndex(i2), BER_TLV)
                        transactionInDetailData4.MessageGet(transactionInDetailTemp)
                        If bDeleteItem = False Then
                            transactionInDetailData3.AppendTAG("BFA10A", transactionInDetailTemp)
                        Else
                            If Not (iNextStepData = quickItems.GetKeyList.Item(i2)) Then
                                transactionInDetailData3.AppendTAG("BFA10A", transactionInDetailTemp)
                            End If
                        End If
                    Next
                    transactionInDetailData3.MessageGet(transactionInDetailTemp)

                    ' The message is emptied so that BFA109 is written as its only tag, then the
                    ' result goes back into this language's slot of file.Data.
                    transactionData.MessagePut("")
                    transactionData.WriteTAG("BFA109", transactionInDetailTemp)

                    transactionData.MessageGet(file.Data(i))
                Next

                ' Muistin uusi Arvo. Käytetään myös default tilanteessa samaa logiikkaa eli koko filen rakenteen luomiseen
                If bDeleteAll Or file.Data(0) Is Nothing Then
                    ' After DeleteAll, or when language 0 has no data, language 0 is reset to the
                    ' initial data from Setting.QuickItemInitData.
                    file.Data(0) = GeneralConvert.Hex2Bytes(Setting.QuickItemInitData)
                End If

                ' Käytetään qick itemin kohdatessa silti samaa tallennustapaa. Turha kirjoittaa alkuarvoja ennen tallentamista.
                FileMisc.FileWrite(Setting.ApplicationFolder & file.Name, file.Data(0))
        End Select
        ' Pistetään Script.xml muisti vastaamaan levyllä olevaa dataa. StartStep
        oScript = LoadScript(FileMisc.FileRead(Setting.ApplicationFolder & "Script.xml"), ScriptMessages)
        ' Ok is returned after the file is written and the script reloaded from Script.xml, also
        ' for file types this step does not handle.
        Return oStep.Ok
    End Function
    ''' <summary>
    ''' Clears the terminal's call stack and continues with the Ok step.
    ''' </summary>
    Private Function Step_ResetCallStack(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep

        oTerminal.ResetCallStack()
        Return oStep.Ok
    End Function

    ''' <summary>
    ''' Writes the amount from tag 81, formatted by CreateDisplayAmount and passed to TeeLoppuMerkki
    ''' with a space and width 15, into the command at byte offset 2; when tag 9F9901 holds 5 a
    ''' minus sign goes before it. The target bytes are chosen as in Step_TerminalCommandRVC: the
    ''' incoming next-step bytes when the command has no Data, otherwise the bytes Execute returns
    ''' for the current language.
    ''' </summary>
    Private Function Step_TerminalCommandAmount(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim terminalCommand As Script.TerminalCommand = oScript.GetTerminalCommandByID(CInt(oStep.Value))
        Dim strAmount As Byte()

        If oTerminal.TransactionData.ReadTAG_Integer("9F9901") = 5 Then ' #DEBITADJUST#
            strAmount = GeneralConvert.String2Bytes(GeneralConvert.TeeLoppuMerkki("-" & CreateDisplayAmount(CStr(oTerminal.TransactionData.ReadTAG_Integer("81"))), " ", 15))
        Else
            strAmount = GeneralConvert.String2Bytes(GeneralConvert.TeeLoppuMerkki(CreateDisplayAmount(CStr(oTerminal.TransactionData.ReadTAG_Integer("81"))), " ", 15))
        End If
        Dim dataout() As Byte
        If terminalCommand.Data Is Nothing Then
            strAmount.CopyTo(oNextStepData.Array, 2)
        Else
            If TypeOf terminalCommand.Data Is Byte()() Then
                dataout = terminalCommand.Execute(terminalCommand.Data, oTerminal.Settings.Read("Language"))
            End If

            strAmount.CopyTo(dataout, 2)
        End If
        oNextStepData.Array = CreateTerminalCommand(oStep, terminalCommand, oNextStepData, False, CInt(oTerminal.Settings.Read("Language")), dataout)
        bReturn = True
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds a command that lists the languages of ScriptMessages. After the bytes Execute returns
    ''' come the language count, a byte 4, each language index as Int2Bytes, the text of message 0
    ''' in each language joined by byte 10, and a closing zero byte. With two languages the count is
    ''' 2, the indexes are Int2Bytes(0) and Int2Bytes(1), and the texts are message 0 of language 0,
    ''' byte 10, message 0 of language 1.
    ''' </summary>
    Private Function Step_TerminalCommandLanguage(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim terminalCommand As Script.TerminalCommand = oScript.GetTerminalCommandByID(CInt(oStep.Value))
        Dim iNumber As Short
        Dim dataout() As Byte

        If TypeOf terminalCommand.Data Is Byte()() Then
            dataout = terminalCommand.Execute(terminalCommand.Data, oTerminal.Settings.Read("Language"))
        End If
        Dim _baALL As New ByteArray(dataout)
        Dim lngLenNormal As New ByteArray
        Dim lngLenSuomi As New ByteArray

        For x As Integer = 0 To ScriptMessages.GetLength(1) - 1
            iNumber += 1S
            lngLenNormal.Append(GeneralConvert.Int2Bytes(x))
            ' The separator goes only between texts, never before the first one.
            If lngLenSuomi.Len > 0 Then lngLenSuomi.Append(CByte(10))
            lngLenSuomi.Append(GeneralConvert.String2Bytes(ScriptMessages(0, x)))
        Next

        '9F4402000401423C000400072E4D657373616765732E63007F00
        ' Lisätään ekaksi määritellyn kielen arvot pakettiin
        _baALL.Append(iNumber)
        _baALL.Append(CByte(4))
        _baALL.Append(lngLenNormal.ArrayGet)
        _baALL.Append(lngLenSuomi.ArrayGet)
        _baALL.Append(CByte(0))

        dataout = _baALL.ArrayGet
        oNextStepData.Array = CreateTerminalCommand(oStep, terminalCommand, oNextStepData, False, CInt(oTerminal.Settings.Read("Language")), dataout)
        bReturn = True
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the command with the ID from the step's value and no extra data, for commands that
    ''' need no values filled in.
    ''' </summary>
    Private Function Step_TerminalCommand(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim terminalCommand As Script.TerminalCommand = oScript.GetTerminalCommandByID(CInt(oStep.Value))

        oNextStepData.Array = CreateTerminalCommand(oStep, terminalCommand, oNextStepData, False, CInt(oTerminal.Settings.Read("Language")), Nothing)
        bReturn = True
        Return Nothing
    End Function

#End Region

#Region "Language functions"
    ''' <summary>
    ''' Returns message iMsgID in language iLangIndex. An index outside ScriptMessages throws, which
    ''' is logged and turned into Nothing, so callers get Nothing instead of an exception.
    ''' </summary>
    Private Function GetLanguageString(ByVal iMsgID As Integer, ByVal iLangIndex As Integer) As String
        ' Tarkistetaan ohjelmoinnissa syntyvät virheet catch lohkolla
        Try
            Return ScriptMessages(iMsgID, iLangIndex)
        Catch exTryCatch As Exception
            Log.Write("GetLanguageString")
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds an amount entry command. It starts from the command's own bytes, raw or executed for
    ''' the current language, and appends a TLV group for each of parameters 0 to 3 that
    ''' CheckParamIndex accepts, in that order. The result goes to CreateTerminalCommand with True
    ''' where the other handlers pass False.
    ''' </summary>
    Private Function Step_TerminalCommandEnterAmount(ByVal oTerminal As Terminal, ByVal oStep As Script.ScriptStep, ByVal oNextStepData As ByteArray, ByRef bReturn As Boolean) As Script.ScriptStep
        Dim terminalCommand As Script.TerminalCommand = oScript.GetTerminalCommandByID(CInt(oStep.Value))
        Dim sMsg As String
        Dim iAmountParam As Integer
        Dim iBonusParam As Integer
        Dim bonusFile As Script.File
        Dim sBonusHeader As String

        If TypeOf terminalCommand.Data Is Byte() Then
            oNextStepData.Array = CType(terminalCommand.Data, Byte())
        ElseIf TypeOf terminalCommand.Data Is Byte()() Then
            oNextStepData.Array = terminalCommand.Execute(terminalCommand.Data, oTerminal.Settings.Read("Language"))
        End If

        If CheckParamIndex(0, oStep) Then
            If Left(oStep.arrParam(0), 1) = "#"c AndAlso Right(oStep.arrParam(0), 1) = "#"c Then
                ' A #n# parameter selects message n in the terminal's language; its #Amount#
                ' placeholder is then filled with the display amount of tag 81.
                sMsg = GetLanguageString(CInt(Mid(oStep.arrParam(0), 2, Len(oStep.arrParam(0)) - 2)), CInt(oTerminal.Settings.Read("Language")))
                sMsg = Replace(sMsg, "#Amount#", CreateDisplayAmount(CStr(oTerminal.TransactionData.ReadTAG_Integer("81"))))
            Else
                sMsg = Replace(oStep.arrParam(0), "#Amount#", CreateDisplayAmount(CStr(oTerminal.TransactionData.ReadTAG_Integer("81"))))
            End If
            ' #RoundedAmount# is filled in whether the text came from a message or straight from
            ' the parameter.
            sMsg = Replace(sMsg, "#RoundedAmount#", CreateRoundedDisplayAmount(oTerminal.TransactionData.ReadTAG_Integer("81")))
            ' Amount group
            oNextStepData.Append(GeneralConvert.Hex2Bytes("9FA107"))
            ' The length byte is the character count of the text; a text over 255 characters makes
            ' CByte throw an OverflowException.
            oNextStepData.Append(CByte(sMsg.Length))
            oNextStepData.Append(sMsg)
        End If

        ' Max amount
        If CheckParamIndex(1, oStep) Then
            ' The max amount is tag 81 itself, tag 81 passed through RoundAmountUp, or a fixed
            ' number; any other text leaves it at 0.
            If oStep.arrParam(1) = "#Amount#" Then
                iAmountParam = oTerminal.TransactionData.ReadTAG_Integer("81")
            ElseIf oStep.arrParam(1) = "#MaxCashAmount#" Then
                iAmountParam = RoundAmountUp(oTerminal.TransactionData.ReadTAG_Integer("81"))
            ElseIf IsNumeric(oStep.arrParam(1)) Then ' Kiinteä arvo
                iAmountParam = CInt(oStep.arrParam(1))
            End If
            ' Amount group
            oNextStepData.Append(GeneralConvert.Hex2Bytes("9FA106"))
            oNextStepData.Append(CByte(4))
            oNextStepData.Append(iAmountParam)
        End If

        ' Bonus Data multilanguage
        If CheckParamIndex(2, oStep) Then
            sBonusHeader = oStep.arrParam(2)
            If Left(sBonusHeader, 1) = "#"c AndAlso Right(sBonusHeader, 1) = "#"c Then
                sBonusHeader = GetLanguageString(CInt(Mid(sBonusHeader, 2, Len(sBonusHeader) - 2)), CInt(oTerminal.Settings.Read("Language")))
            End If
            ' The bonus parameter names a script file, possibly through a #n# message in the
            ' terminal's language; the file's data is appended as is or executed for that
            ' language.
            bonusFile = oScript.GetFileByName(StringIntern.Intern(sBonusHeader))
            If TypeOf bonusFile.Data Is Byte() Then
                oNextStepData.Append(CType(bonusFile.Data, Byte()))
            ElseIf TypeOf bonusFile.Data Is Byte()() Then
                oNextStepData.Append(bonusFile.Execute(bonusFile.Data, oTerminal.Settings.Read("Language")))
            End If
        End If

        If CheckParamIndex(3, oStep) Then 'Bonus/Discount amount
            ' Same choice as for the max amount, with RoundAmount in place of RoundAmountUp and 0
            ' for text that matches no case.
            If oStep.arrParam(3) = "#Amount#" Then
                iBonusParam = oTerminal.TransactionData.ReadTAG_Integer("81")
            ElseIf oStep.arrParam(3) = "#RoundedAmount#" Then ' #Amount# + diffot!!!
                iBonusParam = RoundAmount(oTerminal.TransactionData.ReadTAG_Integer("81"))
            ElseIf IsNumeric(oStep.arrParam(3)) Then ' Kiinteä arvo
                iBonusParam = CInt(oStep.arrParam(3))
            End If
            oNextStepData.Append(GeneralConvert.Hex2Bytes("9FA101"))
            oNextStepData.Append(CByte(4))
            oNextStepData.Append(iBonusParam)
        End If

        oNextStepData.Array = CreateTerminalCommand(oStep, terminalCommand, oNextStepData, True, CInt(oTerminal.Settings.Read("Language")), Nothing)

        bReturn = True
        Return Nothing
    End Function

#Region " Script property "

    ''' <summary>
    ''' The loaded script through which commands and files are found; Step_UpdateFile replaces it by
    ''' reloading Script.xml.
    ''' </summary>
    Private Property oScript() As Script

#End Region

End Class
