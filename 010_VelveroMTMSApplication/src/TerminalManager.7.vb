' Loads sections of an XML script into the Script object's lists: step groups into arrSteps, files
' into arrFiles, and internal and terminal commands into arrIntCommands and arrTerCommands. Every
' loader skips comment nodes. An unknown node clears bScriptOK and raises Message, but loading
' goes on. An exception clears bScriptOK, raises AppError and stops the rest of that section.
' Quick-item files and terminal command data are built once per column of the message array's
' second dimension, each column index being passed on as a language index. Step references stay as
' raw numbers or names until SetStepObjects replaces them with the steps they name.
Option Explicit On

Imports System.Xml
Imports System.IO
Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.MTMSCommand
Imports Velvero.MTMSScheduler
Partial Public Class TerminalManager
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings, ISchedulerClient
    Partial Private Class Script

#Region "Declarations"
#End Region

#Region "Public Methods"

#Region "Steps"

        ''' <summary>
        ''' Reads one step group: the group's ID attribute is stamped on every step created from its
        ''' child nodes.
        ''' </summary>
        Public Sub LoadStepGroup(ByVal onode As XmlNode, ByVal oDelegates As Collection)

            Try
                Dim oStep As ScriptStep
                Dim GroupID As Short = ChkShrt(onode.Attributes("ID").Value)
                ' The loop variable reuses the parameter; ChildNodes of the group node is taken
                ' once before the loop, so the group's own children are still enumerated.
                For Each onode In onode.ChildNodes
                    Select Case LCase(onode.Name)
                        Case "#comment"

                        Case "step"
                            oStep = New ScriptStep
                            oStep.GroupID = GroupID
                            oStep.ID = ChkShrt(onode.Attributes("ID").Value)
                            ' Element names are lower-cased before matching, but attribute names
                            ' are matched case-sensitively.
                            For Each oAttribute As XmlAttribute In onode.Attributes
                                Select Case oAttribute.Name
                                    Case "Name"
                                        oStep.Name = StringIntern.Intern(onode.Attributes("Name").Value)
                                    Case "Type"
                                        ' Type is a key into oDelegates; a key that is not in the
                                        ' collection throws, which ends loading of this group
                                        ' through the Catch.
                                        oStep.Execute = CType(oDelegates.Item(onode.Attributes("Type").Value), ExecuteStep)
                                    Case "Value"
                                        oStep.Value = onode.Attributes("Value").Value
                                    Case "Ok"
                                        ' Ok, NotOk and Failed keep the raw value from
                                        ' ChkStepValue: an Integer step ID, a String step name, or
                                        ' 0 for an empty attribute.
                                        oStep.Ok = ChkStepValue(onode.Attributes("Ok").Value)
                                    Case "NotOk"
                                        oStep.NotOk = ChkStepValue(onode.Attributes("NotOk").Value)
                                    Case "Failed"
                                        oStep.Failed = ChkStepValue(onode.Attributes("Failed").Value)
                                    Case Else
                                        ' Any attribute starting with "Param" is appended to
                                        ' arrParam in document order, growing the array by one
                                        ' each time, so Param1 and ParamX are treated alike.
                                        If Left(oAttribute.Name, 5) = "Param" Then
                                            ReDim Preserve oStep.arrParam(oStep.arrParam.Length)
                                            oStep.arrParam(oStep.arrParam.Length - 1) = oAttribute.Value
                                        End If
                                End Select
                            Next
                            arrSteps.Add(oStep)
                        Case Else
                            ' The node is skipped and the remaining nodes are still read.
                            RaiseEvent Message("LoadStepGroup : Unknown node")
                            bScriptOK = False
                    End Select
                Next
            Catch
                ' Steps already added to arrSteps before the failure stay there.
                bScriptOK = False
                RaiseEvent AppError("LoadStepGroup")
            End Try
        End Sub

        ''' <summary>
        ''' Turns each step's Ok, NotOk and Failed values into step references: numbers are looked
        ''' up by ID inside the step's own group, strings by name. For example, Ok="12" in group 3
        ''' becomes GetStepByID(3, 12), and an empty value becomes GetStepByID(group, 0).
        ''' </summary>
        Public Sub SetStepObjects()
            Dim oStep As ScriptStep
            For Each oStep In arrSteps
                ' Only Ok lets a string starting with "#" stay a plain string; NotOk and Failed
                ' send every non-numeric value to GetStepByName.
                If IsNumeric(oStep.Ok) Then
                    oStep.Ok = GetStepByID(oStep.GroupID, CShort(oStep.Ok))
                ElseIf Left(CType(oStep.Ok, String), 1) <> "#" Then
                    oStep.Ok = GetStepByName(CType(oStep.Ok, String))
                End If
                If IsNumeric(oStep.NotOk) Then
                    oStep.NotOk = GetStepByID(oStep.GroupID, CShort(oStep.NotOk))
                Else
                    oStep.NotOk = GetStepByName(CType(oStep.NotOk, String))
                End If
                If IsNumeric(oStep.Failed) Then
                    oStep.Failed = GetStepByID(oStep.GroupID, CShort(oStep.Failed))
                Else
                    oStep.Failed = GetStepByName(CType(oStep.Failed, String))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns a boxed Integer for numeric text and for empty text, and returns the string
        ''' itself otherwise.
        ''' </summary>
        Private Shared Function ChkStepValue(ByVal sValue As String) As Object
            If sValue = "" Then
                Return 0
            End If
            If IsNumeric(sValue) Then
                Return CInt(sValue)
            End If
            Return sValue
        End Function

        Private Shared Function ChkInt(ByVal sValue As String) As Integer
            If sValue = "" Then
                Return 0
            End If
            Return CInt(sValue)
        End Function

        ''' <summary>
        ''' CShort throws OverflowException outside -32768 to 32767, even though the result is
        ''' widened to Integer.
        ''' </summary>
        Private Shared Function ChkShrt(ByVal sValue As String) As Integer
            If sValue = "" Then
                Return 0
            End If
            Return CShort(sValue)
        End Function

#End Region

#Region "Files"

        ''' <summary>
        ''' Loads the file entries. Data for each file comes from disk, then from the InitData
        ''' attribute, then from the QuickItemInitData setting, in that order of preference.
        ''' </summary>
        Public Sub LoadFiles(ByVal onode As XmlNode, ByVal sPath As String, ByVal sMessageArray(,) As String, ByVal Settings As ISettings)
            Try
                sMessageArrayData = sMessageArray
                ' a is the last index of the message array's second dimension; with three columns
                ' a = 2, and three variants are built below.
                Dim a As Integer = sMessageArrayData.GetLength(1) - 1
                Dim bFileData() As Byte
                For Each onode In onode.ChildNodes
                    Select Case LCase(onode.Name)
                        Case "#comment"

                        Case "file"
                            Dim T As New File
                            T.Name = StringIntern.Intern(onode.Attributes("Name").Value)
                            T.Type = onode.Attributes("Type").Value
                            ' sPath is joined to the name with no separator, so it has to end with
                            ' one.
                            If System.IO.File.Exists(sPath & T.Name) Then
                                FileMisc.FileRead(sPath & T.Name, bFileData)
                                RaiseEvent Message("Loaded file : " & sPath & T.Name)
                                T.Data = bFileData
                            ElseIf Not onode.Attributes("InitData") Is Nothing AndAlso onode.Attributes("InitData").Value <> "" Then
                                T.Data = GeneralConvert.Hex2Bytes(onode.Attributes("InitData").Value)
                                RaiseEvent Message("Loaded file from scipts InitData")
                            Else
                                ' Reached when the file is missing and InitData is absent or
                                ' empty.
                                T.Data = GeneralConvert.Hex2Bytes(CStr(Settings.Read("QuickItemInitData")))
                                RaiseEvent Message("Using InitData from settings")
                            End If
                            ' Only this type is rebuilt into a jagged array with one byte array
                            ' per language index; other types keep the flat byte array read above.
                            If T.Type = "EnterAmountQuickItems" Then
                                Dim bTemp()() As Byte = New Byte(a)() {}
                                Dim x As Short = 0
                                For x = 0 To a
                                    Dim sDisplayText As String
                                    If Not onode.Attributes("DisplayText") Is Nothing Then
                                        ' A value wrapped in "#" is a message number. "#12#" gives
                                        ' Mid(value, 2, 4 - 2) = "12", so message 12 is looked up
                                        ' for language x.
                                        If Left(onode.Attributes("DisplayText").Value, 1) = "#" AndAlso Right(onode.Attributes("DisplayText").Value, 1) = "#" Then
                                            sDisplayText = GetLanguageStringScript(CInt(Mid(onode.Attributes("DisplayText").Value, 2, Len(onode.Attributes("DisplayText").Value) - 2)), x)
                                        Else
                                            sDisplayText = onode.Attributes("DisplayText").Value
                                        End If
                                    End If
                                    ' Without a DisplayText attribute, sDisplayText stays Nothing,
                                    ' which Len treats as length 0. A failing UpdateFile leaves
                                    ' Nothing in that slot.
                                    Dim t3() As Byte = UpdateFile(CType(T.Data, Byte()), x, sDisplayText, Settings)
                                    bTemp(x) = New Byte() {}
                                    bTemp(x) = t3
                                Next
                                ' T.Data now holds a Byte()() instead of a Byte().
                                T.Data = bTemp
                                T.Execute = dExecuteArray
                            End If
                            arrFiles.Add(T)
                        Case Else
                            bScriptOK = False
                            RaiseEvent Message("LoadFiles : Unknown node")
                    End Select
                Next
            Catch
                bScriptOK = False
                RaiseEvent AppError("LoadFiles")
            End Try
        End Sub

        ''' <summary>
        ''' Formats a digit string as an amount with two decimals, followed by a space and the
        ''' currency label.
        ''' </summary>
        Private Function CreateDisplayAmountScript(ByVal sData As String, ByVal Settings As ISettings) As String
            Try
                Dim sTemp As String
                ' A numeric CurrencyLabel is a character code and is turned into that single
                ' character; otherwise the text is used as is.
                If IsNumeric(Settings.Read("CurrencyLabel")) Then
                    sTemp = CStr(Convert.ToChar(CInt(Settings.Read("CurrencyLabel"))))
                Else
                    sTemp = CStr(Settings.Read("CurrencyLabel"))
                End If
                If sData.Length > 2 Then
                    '1234 will be displayed as 12.34
                    Return Mid(sData, 1, sData.Length - 2) & Settings.Read("DecimalSeparator") & Mid(sData, sData.Length - 1, 2) & " " & sTemp
                End If
                If sData.Length = 2 Then
                    '99 will be displayed as 0.99
                    Return "0" & Settings.Read("DecimalSeparator") & sData & " " & sTemp
                End If
                ' An empty sData matches none of the branches, so the function returns Nothing.
                If sData.Length = 1 Then
                    '9 will be displayed as 0.09
                    Return "0" & Settings.Read("DecimalSeparator") & "0" & sData & " " & sTemp
                End If
            Catch
                RaiseEvent AppError("CreateDisplayAmountScript")
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Parses oData as BER-TLV, narrows to the contents of tag BFA109, and rebuilds each BFA10A
        ''' item so that tag 9FA10B holds the display text followed by the formatted amount from
        ''' 9FA10C, within 20 characters.
        ''' </summary>
        Private Function UpdateFile(ByVal oData() As Byte, ByVal iLangIndex As Integer, ByVal sText As String, ByVal Settings As ISettings) As Byte()
            Try
                Dim oTLV As New BER_TLV
                Dim oTLVTemp As New BER_TLV
                Dim ba As New ByteArray
                oTLV.MessagePut(oData)
                oTLV.MessagePut(oTLV.ReadTAG_Bytes("BFA109"))
                For Each T As BER_TLV.TAG In oTLV
                    ' Only BFA10A items are copied into ba; any other tag inside BFA109 is left
                    ' out of the result.
                    If GeneralConvert.Bytes2Hex(T.TAG) = "BFA10A" Then
                        Dim tTemp As New BER_TLV
                        tTemp.MessagePut(T.Data)
                        Dim bTermCurr() As Byte = tTemp.ReadTAG_Bytes("9FA10B")
                        ' A missing value becomes one space, so the later length and conversion
                        ' steps always have bytes to work on.
                        If bTermCurr Is Nothing Then
                            bTermCurr = GeneralConvert.String2Bytes(" ")
                        End If
                        Dim bAmount() As Byte = tTemp.ReadTAG_Bytes("9FA10C")
                        If bAmount Is Nothing Then
                            bAmount = GeneralConvert.String2Bytes(" ")
                        End If
                        Dim oAmount As Object = GeneralConvert.Bytes2Int(bAmount)
                        ' An item whose stored text starts with ten spaces and whose amount is
                        ' zero is blanked: its display text becomes ten spaces.
                        If Left(GeneralConvert.Bytes2String(bTermCurr), 10) = "          " AndAlso oAmount = 0 Then
                            sText = "          "
                        End If
                        oAmount = CreateDisplayAmountScript(CStr(oAmount), Settings)
                        ' The text is cut from the right until text plus amount fits 20
                        ' characters. For example, amount 1234 with separator "." and label "E"
                        ' gives "12.34 E" (7 characters), so a 23-character text is cut to 13.
                        While Len(sText) + Len(oAmount) > 20
                            sText = Microsoft.VisualBasic.Left(sText, Len(sText) - 1)
                        End While
                        oAmount = GeneralConvert.TeeEtuMerkki(CStr(oAmount), " ", 20 - Len(sText))
                        Dim oTLVData As New ByteArray
                        oTLVData.Append(GeneralConvert.Hex2Bytes("9FA10C"))
                        ' Lengths are written as a single byte, and the amount bytes are copied
                        ' back unchanged; only the 9FA10B value is rewritten.
                        oTLVData.Append(CByte(bAmount.Length))
                        oTLVData.Append(bAmount)
                        oTLVData.Append(GeneralConvert.Hex2Bytes("9FA10B"))
                        oTLVData.Append(CByte(bTermCurr.Length))
                        oTLVData.Append(GeneralConvert.String2Bytes(sText & oAmount))
                        T.Data = oTLVData.Array
                        ba.Append(T.TAG)
                        ba.Append(CByte(T.Data.Length))
                        ba.Append(T.Data)
                    End If
                Next
                ' The rebuilt items in ba are passed to oTLVTemp under tag BFA109, and ba.Array is
                ' what the caller receives. On any exception the caller gets Nothing.
                oTLVTemp.WriteTAG("BFA109", ba.Array)
                oTLVTemp.MessageGet(ba.Array)
                Return ba.Array
            Catch
                RaiseEvent AppError("UpdateFile")
                Return Nothing
            End Try
        End Function

#End Region

#Region "Commands"

#Region "Internal Commands"

        ''' <summary>
        ''' Builds one InternalCommand per "command" element. Name is optional, but ID, AppID,
        ''' Command and Descr must be present, or the Catch ends loading.
        ''' </summary>
        Public Sub LoadInternalCommands(ByVal onode As Xml.XmlNode)
            Try
                For Each onode In onode.ChildNodes
                    Select Case LCase(onode.Name)
                        Case "#comment"

                        Case "command"
                            Dim oCommand As New InternalCommand
                            ' ChkInt turns an empty attribute into 0; non-numeric text throws.
                            oCommand.ID = ChkInt(onode.Attributes("ID").Value)
                            oCommand.AppID = ChkInt(onode.Attributes("AppID").Value)
                            oCommand.Command = ChkInt(onode.Attributes("Command").Value)
                            If Not onode.Attributes("Name") Is Nothing Then
                                oCommand.Name = StringIntern.Intern(onode.Attributes("Name").Value)
                            End If
                            oCommand.Description = onode.Attributes("Descr").Value
                            arrIntCommands.Add(oCommand)
                        Case Else
                            bScriptOK = False
                            RaiseEvent Message("LoadInternalCommands : Unknown node")
                    End Select
                Next
            Catch
                bScriptOK = False
                RaiseEvent AppError("LoadInternalCommands")
            End Try
        End Sub

#End Region

#Region "Terminal Commands"

        ''' <summary>
        ''' Builds one TerminalCommand per "command" element. The Data child, when present, is
        ''' converted once per language index, and dExecuteArray is attached.
        ''' </summary>
        Public Sub LoadTerminalCommands(ByVal onode As Xml.XmlNode, ByVal sMessageArray(,) As String, ByVal Settings As ISettings)
            Try
                sMessageArrayData = sMessageArray
                Dim a As Integer = sMessageArrayData.GetLength(1) - 1
                For Each onode In onode.ChildNodes
                    Select Case LCase(onode.Name)
                        Case "#comment"

                        Case "command"
                            Dim oCommand As New TerminalCommand
                            oCommand.ID = CInt(ChkInt(onode.Attributes("ID").Value))
                            oCommand.AppID = ChkInt(onode.Attributes("AppID").Value)
                            oCommand.Command = ChkInt(onode.Attributes("Command").Value)
                            oCommand.Description = onode.Attributes("Descr").Value
                            ' The loop variable is switched to the Data child; the enumeration
                            ' over the original children is unaffected because it was fixed when
                            ' the loop began.
                            onode = onode.SelectSingleNode("Data")
                            If Not onode Is Nothing Then
                                Dim bTemp()() As Byte = New Byte(a)() {}
                                Dim x As Short = 0
                                ' DataNode2Bytes is called with the same Data node for each index
                                ' x from 0 to a, so each language gets its own byte array.
                                For x = 0 To a
                                    Dim t As Byte() = DataNode2Bytes(onode, CShort(x), Settings)
                                    bTemp(x) = New Byte() {}
                                    bTemp(x) = t
                                Next
                                oCommand.Data = bTemp
                                oCommand.Execute = dExecuteArray
                            End If
                            ' Commands without a Data child are added too, with Data and Execute
                            ' left unset.
                            arrTerCommands.Add(oCommand)
                        Case Else
                            RaiseEvent Message("LoadTerminalCommands : Unknown node")
                            bScriptOK = False
                    End Select
                Next
            Catch
                bScriptOK = False
                RaiseEvent AppError("LoadTerminalCommands")
            End Try
        End Sub

#End Region

#End Region

#End Region

    End Class
End Class
