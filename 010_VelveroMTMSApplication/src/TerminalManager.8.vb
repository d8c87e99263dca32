' Turns data nodes from script XML into byte payloads or tag-length-value objects for the
' terminal, and loads terminal setting definitions into arrSettings. DataNode2Bytes reads a node's
' type and value attributes. It then builds one of five layouts: raw hex, input box, list select,
' dynamic list select, or an amount-entry tag set. Any display text written as "#n#" is replaced
' through GetLanguageStringScript, which indexes sMessageArrayData by string number and language
' index. Every routine catches its own exceptions, raises AppError and returns Nothing.
' LoadTerminalSettings also clears bScriptOK when it fails or meets an unknown node.
Imports System.Xml

Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.MTMS.Application.TerminalManager



Partial Public Class TerminalManager
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings, ISchedulerClient

    Partial Private Class Script

        ''' <summary>
        ''' Builds the payload for one script data node by first collecting its type and value
        ''' attributes, then switching on the lower-cased type. Unknown types and any exception end
        ''' at the final Return Nothing, so callers must handle a Nothing result.
        ''' </summary>
        Private Function DataNode2Bytes(ByVal oNode As XmlNode, ByVal iLangIndex As Integer, ByVal Settings As ISettings) As Byte()
            Try
                Dim sType As String
                Dim sValue As String
                ' Attribute names are lower-cased before matching, so "Type" and "TYPE" both
                ' count; if a name repeats, the last one wins. A node without a type attribute
                ' leaves sType unset and lands in Case Else.
                For Each oAttr As XmlAttribute In oNode.Attributes
                    Select Case LCase(oAttr.Name)
                        Case "type"
                            sType = oAttr.Value
                        Case "value"
                            sValue = oAttr.Value
                    End Select
                Next
                Select Case LCase(sType)
                    Case "fixed"
                        ' The value attribute goes straight to Hex2Bytes, and that result is
                        ' returned unchanged.
                        Return GeneralConvert.Hex2Bytes(sValue)
                    Case "inputbox"
                        ' The input box payload is the MaxLen bytes, then the Mode bytes, then the
                        ' message bytes, with no length prefix or terminator. A missing MaxLen,
                        ' Mode or Msg attribute throws, and the Catch turns that into Nothing.
                        Dim oIbox As XmlNode = oNode.SelectSingleNode("InputBox")
                        Dim oMessage As New ByteArray
                        oMessage.Append(GeneralConvert.Int2Bytes(CInt(oIbox.Attributes("MaxLen").Value)))
                        oMessage.Append(GeneralConvert.Int2Bytes(CInt(oIbox.Attributes("Mode").Value)))
                        ' Text wrapped in '#' is a language-table reference. For "#12#",
                        ' Mid(value, 2, 4 - 2) gives "12", which becomes 12 and is looked up for
                        ' iLangIndex. A lone "#" gives a length of -1, so Mid throws and the Catch
                        ' handles it.
                        If Left(oIbox.Attributes("Msg").Value, 1) = "#" AndAlso Right(oIbox.Attributes("Msg").Value, 1) = "#" Then
                            oMessage.Append(GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oIbox.Attributes("Msg").Value, 2, Len(oIbox.Attributes("Msg").Value) - 2)), iLangIndex)))
                        Else
                            oMessage.Append(GeneralConvert.String2Bytes(oIbox.Attributes("Msg").Value))
                        End If
                        Return oMessage.ArrayGet
                    Case "listselect"
                        ' The list payload is laid out as Mode byte, title length byte, title,
                        ' item count, a fixed byte 4, the concatenated index entries, and then the
                        ' item texts separated by LF and ended by a 0 byte.
                        Dim oLSelect As XmlNode = oNode.SelectSingleNode("ListSelect")
                        Dim oMessage As New ByteArray
                        Dim sTitle As String
                        If Left(oLSelect.Attributes("Title").Value, 1) = "#" AndAlso Right(oLSelect.Attributes("Title").Value, 1) = "#" Then
                            sTitle = GetLanguageStringScript(CInt(Mid(oLSelect.Attributes("Title").Value, 2, Len(oLSelect.Attributes("Title").Value) - 2)), iLangIndex)
                        Else
                            sTitle = oLSelect.Attributes("Title").Value
                        End If
                        oMessage.Append(CByte(CInt(oLSelect.Attributes("Mode").Value)))
                        ' The length byte counts title characters. A title longer than 255
                        ' characters overflows CByte and is caught, so the whole node yields
                        ' Nothing.
                        oMessage.Append(CByte(sTitle.Length))
                        oMessage.Append(sTitle)
                        Dim oListIndex As New ByteArray
                        Dim oListElements As New ByteArray
                        ' Starts at zero and counts only selections that survive the coupon and
                        ' discount filters below.
                        Dim iNumOfItems As Int16
                        ' Comment nodes are ignored, selection nodes become list items, and any
                        ' other child is reported while the rest of the list is still built.
                        For Each oList As XmlNode In oLSelect.ChildNodes
                            Select Case LCase(oList.Name)
                                Case "#comment"
                                Case "selection"
                                    ' For the "LunchCouponPayment" entry, the code scans every
                                    ' loaded file whose Data is a jagged byte array. It looks for
                                    ' a BFA10A setting block whose label and exponent match the
                                    ' special case below; a match drops this selection through the
                                    ' GoTo, so it is neither counted nor indexed.
                                    If Not oList.Attributes("IDName") Is Nothing AndAlso oList.Attributes("IDName").Value = "LunchCouponPayment" Then
                                        For Each nFile As File In arrFiles
                                            If TypeOf nFile.Data Is Byte()() Then
                                                ' Only the first block of each file is parsed.
                                                Dim Blocks As Byte() = CType(nFile.Data(0), Byte())
                                                Dim oBer As New BER_TLV
                                                Dim oSetting As New BER_TLV
                                                oBer.MessagePut(Blocks)
                                                ' The value of tag BFA109 is passed back into oBer
                                                ' before enumeration, so the loop below walks the
                                                ' tags read from that value.
                                                oBer.MessagePut(oBer.ReadTAG_Bytes("BFA109"))
                                                For Each oTLV As BER_TLV.TAG In oBer
                                                    If GeneralConvert.Bytes2Hex(oTLV.TAG) = "BFA10A" Then
                                                        ' oSetting is created once per file and fed again
                                                        ' for each BFA10A tag found, so the reads below
                                                        ' apply to the data just put in.
                                                        oSetting.MessagePut(oTLV.Data)


                                                        Dim bName As Byte() = oSetting.ReadTAG_Bytes("9FA10B")
                                                        ' A missing label tag defaults to a single space.
                                                        If bName Is Nothing Then
                                                            bName = GeneralConvert.String2Bytes(" ")
                                                        End If
                                                        Dim bCurrencyExponent As Byte() = oSetting.ReadTAG_Bytes("9FA10C")
                                                        ' A missing exponent tag defaults to the bytes of a
                                                        ' single space before Bytes2Int converts it.
                                                        If bCurrencyExponent Is Nothing Then
                                                            bCurrencyExponent = GeneralConvert.String2Bytes(" ")
                                                        End If
                                                        Dim iCurrencyExponent As Integer = GeneralConvert.Bytes2Int(bCurrencyExponent)
                                                        ' Only a label starting with ten spaces passes this
                                                        ' test. The single-space default gives Left(" ", 10)
                                                        ' = " ", which does not equal ten spaces, so a
                                                        ' missing label never triggers the skip.
                                                        If Left(GeneralConvert.Bytes2String(bName), 10) = "          " AndAlso iCurrencyExponent = 0 Then
                                                            'The currency selection : DecimalPointPosition = 0 and CurrencyLabel = " "
                                                            'is a very special case, that has to be deleted on the application

                                                            GoTo NextSelection
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                    ' Selections whose IDHex is "00460005" or "00460001" are left
                                    ' out entirely while the UseDiscount setting reads 0.
                                    If Not oList.Attributes("IDHex") Is Nothing AndAlso (oList.Attributes("IDHex").Value = "00460005" Or oList.Attributes("IDHex").Value = "00460001") Then
                                        If Settings.Read("UseDiscount") = 0 Then
                                            Continue For
                                        End If
                                    End If
                                    ' The count goes up before any index bytes are added, so a
                                    ' selection with none of ID, IDHex or IDName is still counted
                                    ' but adds nothing to oListIndex.
                                    iNumOfItems = iNumOfItems + 1
                                    ' Index bytes come from whichever of ID, IDHex and IDName are
                                    ' present, in that order. If several are present, their bytes
                                    ' are concatenated for the same item.
                                    If Not oList.Attributes("ID") Is Nothing Then
                                        oListIndex.Append(GeneralConvert.Int2Bytes(CInt(oList.Attributes("ID").Value)))
                                    End If
                                    If Not oList.Attributes("IDHex") Is Nothing Then
                                        oListIndex.Append(GeneralConvert.Hex2Bytes(oList.Attributes("IDHex").Value))
                                    End If
                                    If Not oList.Attributes("IDName") Is Nothing Then
                                        ' IDName names another script step, and Step2Ref's hex
                                        ' reference for that step is what goes into the index.
                                        Dim oStep As ScriptStep = GetStepByName(oList.Attributes("IDName").Value)
                                        oListIndex.Append(GeneralConvert.Hex2Bytes(Step2Ref(oStep)))
                                    End If
                                    ' A separator goes only between entries. Items "A", "B" and
                                    ' "C" produce "A", LF, "B", LF, "C", and the 0 byte is added
                                    ' after the loop.
                                    If oListElements.Len > 0 Then
                                        oListElements.Append(CByte(10)) 'Add lf to every entry because of XML restrictions
                                    End If
                                    If Left(oList.Attributes("Msg").Value, 1) = "#" AndAlso Right(oList.Attributes("Msg").Value, 1) = "#" Then
                                        oListElements.Append(GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oList.Attributes("Msg").Value, 2, Len(oList.Attributes("Msg").Value) - 2)), iLangIndex)))
                                    Else
                                        oListElements.Append(GeneralConvert.String2Bytes(oList.Attributes("Msg").Value))
                                    End If
                                Case Else
                                    ' The bad child is only reported; the loop continues and the
                                    ' list is still returned.
                                    RaiseEvent Message("DataNode2Bytes: Invalid node in ListSelect")
                            End Select
' Target of the coupon GoTo, so a skipped selection bypasses the counting and index code and moves
' to the next child.
NextSelection:
                        Next oList
                        ' The count is written only after every child has been processed, so it
                        ' excludes filtered selections.
                        oMessage.Append(iNumOfItems)
                        ' A fixed byte 4 is written between the item count and the index block.
                        oMessage.Append(CByte(4))
                        oMessage.Append(oListIndex.ArrayGet)
                        ' The trailing 0 is appended even when the list is empty, so an empty list
                        ' still ends with one 0 byte.
                        oListElements.Append(CByte(0)) 'Add ending 0
                        oMessage.Append(oListElements.ArrayGet)
                        Return oMessage.ArrayGet
                    ' The dynamic list carries only the Mode byte, title length and title; no
                    ' items are added here.
                    Case "listselectdynamic"
                        Dim oLSDynamic As XmlNode = oNode.SelectSingleNode("ListSelectDynamic")
                        Dim oMessage As New ByteArray
                        Dim sTitle As String
                        If Left(oLSDynamic.Attributes("Title").Value, 1) = "#" AndAlso Right(oLSDynamic.Attributes("Title").Value, 1) = "#" Then
                            sTitle = GetLanguageStringScript(CInt(Mid(oLSDynamic.Attributes("Title").Value, 2, Len(oLSDynamic.Attributes("Title").Value) - 2)), iLangIndex)
                        Else
                            sTitle = oLSDynamic.Attributes("Title").Value
                        End If
                        oMessage.Append(CByte(CInt(oLSDynamic.Attributes("Mode").Value)))
                        oMessage.Append(CByte(sTitle.Length))
                        oMessage.Append(sTitle)
                        Return oMessage.ArrayGet
                    Case "enteramount"
                        ' Each EnterAmount attribute that is present becomes one tag in oBer,
                        ' written in the order of the checks below. An absent attribute writes no
                        ' tag at all.
                        Dim oEnterAmount As XmlNode = oNode.SelectSingleNode("EnterAmount")
                        Dim oBer As New BER_TLV
                        Dim bQuickPayment As Boolean = False
                        If Not oEnterAmount.Attributes("InitialAmount") Is Nothing Then
                            oBer.WriteTAG("9FA101", GeneralConvert.Int2Bytes(CInt(oEnterAmount.Attributes("InitialAmount").Value)))
                        End If
                        If Not oEnterAmount.Attributes("CurrencyExponent") Is Nothing Then
                            ' When the attribute is present but empty, the value falls back to the
                            ' CurrencyExponent setting. When the attribute is absent, no tag is
                            ' written.
                            If oEnterAmount.Attributes("CurrencyExponent").Value <> "" Then
                                oBer.WriteTAG("9FA102", GeneralConvert.Byte2Bytes(CByte(oEnterAmount.Attributes("CurrencyExponent").Value)))
                            Else
                                oBer.WriteTAG("9FA102", GeneralConvert.Byte2Bytes(CByte(Settings.Read("CurrencyExponent"))))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("CurrencyLabel") Is Nothing Then
                            If oEnterAmount.Attributes("CurrencyLabel").Value <> "" Then
                                oBer.WriteTAG("9FA103", GeneralConvert.String2Bytes(oEnterAmount.Attributes("CurrencyLabel").Value))
                            Else
                                ' A numeric CurrencyLabel setting is taken as a character code and
                                ' turned into that single character; for example, 36 becomes "$".
                                ' Any other setting text is used as it stands.
                                If IsNumeric(Settings.Read("CurrencyLabel")) Then
                                    oBer.WriteTAG("9FA103", GeneralConvert.String2Bytes(CStr(System.Convert.ToChar(CInt(Settings.Read("CurrencyLabel"))))))
                                Else
                                    oBer.WriteTAG("9FA103", GeneralConvert.String2Bytes(CStr(Settings.Read("CurrencyLabel"))))
                                End If
                            End If
                        End If
                        If Not oEnterAmount.Attributes("EnterDecimals") Is Nothing Then
                            ' Follows the same rule as the exponent: an empty attribute uses the
                            ' EnterDecimals setting, and an absent attribute writes nothing.
                            If oEnterAmount.Attributes("EnterDecimals").Value <> "" Then
                                oBer.WriteTAG("9FA104", GeneralConvert.Byte2Bytes(CByte(oEnterAmount.Attributes("EnterDecimals").Value)))
                            Else
                                oBer.WriteTAG("9FA104", GeneralConvert.Byte2Bytes(CByte(Settings.Read("EnterDecimals"))))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("MinAmount") Is Nothing Then
                            oBer.WriteTAG("9FA105", GeneralConvert.Int2Bytes(CInt(oEnterAmount.Attributes("MinAmount").Value)))
                        End If
                        If Not oEnterAmount.Attributes("MaxAmount") Is Nothing Then
                            oBer.WriteTAG("9FA106", GeneralConvert.Int2Bytes(CInt(oEnterAmount.Attributes("MaxAmount").Value)))
                        End If
                        If Not oEnterAmount.Attributes("DisplayText") Is Nothing Then
                            ' DisplayText is always written literally; unlike the footer and
                            ' message texts, it gets no "#n#" language lookup.
                            oBer.WriteTAG("9FA107", GeneralConvert.String2Bytes(oEnterAmount.Attributes("DisplayText").Value))
                        End If
                        If Not oEnterAmount.Attributes("FooterText") Is Nothing Then
                            If Left(oEnterAmount.Attributes("FooterText").Value, 1) = "#" AndAlso Right(oEnterAmount.Attributes("FooterText").Value, 1) = "#" Then
                                oBer.WriteTAG("9FA10E", GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oEnterAmount.Attributes("FooterText").Value, 2, Len(oEnterAmount.Attributes("FooterText").Value) - 2)), iLangIndex)))
                            Else
                                oBer.WriteTAG("9FA10E", GeneralConvert.String2Bytes(oEnterAmount.Attributes("FooterText").Value))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("Timeout") Is Nothing Then
                            oBer.WriteTAG("9FA108", GeneralConvert.Int2Bytes(CInt(oEnterAmount.Attributes("Timeout").Value)))
                        End If
                        If Not oEnterAmount.Attributes("StartScreen") Is Nothing Then
                            oBer.WriteTAG("9FA10F", GeneralConvert.Byte2Bytes(CByte(oEnterAmount.Attributes("StartScreen").Value)))
                        End If
                        If Not oEnterAmount.Attributes("ErrorMsg") Is Nothing Then
                            If Left(oEnterAmount.Attributes("ErrorMsg").Value, 1) = "#" AndAlso Right(oEnterAmount.Attributes("ErrorMsg").Value, 1) = "#" Then
                                oBer.WriteTAG("9FA110", GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oEnterAmount.Attributes("ErrorMsg").Value, 2, Len(oEnterAmount.Attributes("ErrorMsg").Value) - 2)), iLangIndex)))
                            Else
                                oBer.WriteTAG("9FA110", GeneralConvert.String2Bytes(oEnterAmount.Attributes("ErrorMsg").Value))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("QuickItemHeader") Is Nothing Then
                            If Left(oEnterAmount.Attributes("QuickItemHeader").Value, 1) = "#" AndAlso Right(oEnterAmount.Attributes("QuickItemHeader").Value, 1) = "#" Then
                                oBer.WriteTAG("9FA10D", GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oEnterAmount.Attributes("QuickItemHeader").Value, 2, Len(oEnterAmount.Attributes("QuickItemHeader").Value) - 2)), iLangIndex)))
                            Else
                                oBer.WriteTAG("9FA10D", GeneralConvert.String2Bytes(oEnterAmount.Attributes("QuickItemHeader").Value))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("QuickItemFooter") Is Nothing Then
                            If Left(oEnterAmount.Attributes("QuickItemFooter").Value, 1) = "#" AndAlso Right(oEnterAmount.Attributes("QuickItemFooter").Value, 1) = "#" Then
                                oBer.WriteTAG("9FA111", GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oEnterAmount.Attributes("QuickItemFooter").Value, 2, Len(oEnterAmount.Attributes("QuickItemFooter").Value) - 2)), iLangIndex)))
                            Else
                                oBer.WriteTAG("9FA111", GeneralConvert.String2Bytes(oEnterAmount.Attributes("QuickItemFooter").Value))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("QuickAmountFooter") Is Nothing Then
                            If Left(oEnterAmount.Attributes("QuickAmountFooter").Value, 1) = "#" AndAlso Right(oEnterAmount.Attributes("QuickAmountFooter").Value, 1) = "#" Then
                                oBer.WriteTAG("9FA11E", GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oEnterAmount.Attributes("QuickAmountFooter").Value, 2, Len(oEnterAmount.Attributes("QuickAmountFooter").Value) - 2)), iLangIndex)))
                            Else
                                oBer.WriteTAG("9FA11E", GeneralConvert.String2Bytes(oEnterAmount.Attributes("QuickAmountFooter").Value))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("EnterAmountFooter") Is Nothing Then
                            If Left(oEnterAmount.Attributes("EnterAmountFooter").Value, 1) = "#" AndAlso Right(oEnterAmount.Attributes("EnterAmountFooter").Value, 1) = "#" Then
                                oBer.WriteTAG("9FA11F", GeneralConvert.String2Bytes(GetLanguageStringScript(CInt(Mid(oEnterAmount.Attributes("EnterAmountFooter").Value, 2, Len(oEnterAmount.Attributes("EnterAmountFooter").Value) - 2)), iLangIndex)))
                            Else
                                oBer.WriteTAG("9FA11F", GeneralConvert.String2Bytes(oEnterAmount.Attributes("EnterAmountFooter").Value))
                            End If
                        End If
                        If Not oEnterAmount.Attributes("ChangeDisplayKey") Is Nothing Then
                            oBer.WriteTAG("9FA11D", GeneralConvert.Byte2Bytes(CByte(oEnterAmount.Attributes("ChangeDisplayKey").Value)))
                        End If
                        ' oFile is assigned only when QuickItemFile is present, and it is read
                        ' further down only when bQuickPayment was set from its Data.
                        Dim oFile As File
                        If Not oEnterAmount.Attributes("QuickItemFile") Is Nothing Then
                            oFile = GetFileByName(StringIntern.Intern(oEnterAmount.Attributes("QuickItemFile").Value))
                            ' Quick payment is turned on only when the named file actually holds
                            ' data.
                            bQuickPayment = Not oFile.Data Is Nothing
                        End If
                        Dim bMessage As Byte()
                        ' MessageGet fills bMessage by reference with the tags written so far.
                        oBer.MessageGet(bMessage)
                        If bQuickPayment Then
                            Dim oMessage As New ByteArray(bMessage)
                            ' The quick-item file data is appended raw after the encoded tags,
                            ' without a tag of its own.
                            oMessage.Append(oFile.Data)
                            bMessage = oMessage.ArrayGet
                        End If
                        Return bMessage
                    Case Else
                        RaiseEvent Message("DataNode2Bytes: Unknown type")
                End Select
            Catch
                ' Any failure in any branch, such as a missing required attribute, a non-numeric
                ' value or a CByte overflow, is reported here and falls through to Return Nothing.
                RaiseEvent AppError("DataNode2Bytes")
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Looks up sMessageArrayData with the integer string number as the first index and the
        ''' language as the second. An out-of-range index throws, which is reported, and Nothing is
        ''' returned.
        ''' </summary>
        Private Function GetLanguageStringScript(ByVal sStr As Integer, ByVal iLangIndex As Integer) As String
            Try
                Return sMessageArrayData(sStr, iLangIndex)
            Catch
                RaiseEvent AppError("GetLanguageStringScript")
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Uses the same attribute scan as DataNode2Bytes, but only the fixed type is handled: its
        ''' hex value is converted and put into a new BER_TLV object. Every other type, or any
        ''' exception, returns Nothing.
        ''' </summary>
        Private Function DataNode2Ber(ByVal oNode As XmlNode) As BER_TLV
            Try
                Dim sType As String
                Dim sValue As String
                For Each oAttr As XmlAttribute In oNode.Attributes
                    Select Case LCase(oAttr.Name)
                        Case "type"
                            sType = oAttr.Value
                        Case "value"
                            sValue = oAttr.Value
                    End Select
                Next
                Select Case LCase(sType)
                    Case "fixed"
                        Dim bTag As Byte() = GeneralConvert.Hex2Bytes(sValue)
                        Dim oBer As New BER_TLV
                        oBer.MessagePut(bTag)
                        Return oBer
                    Case Else
                        RaiseEvent Message("DataNode2Ber: Unknown type")
                End Select
            Catch
                RaiseEvent AppError("DataNode2Ber")
                Return Nothing
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds one TerminalSetting to arrSettings for each setting child, in document order and
        ''' without checking for duplicates. Settings added before a failure stay in the list.
        ''' </summary>
        Public Sub LoadTerminalSettings(ByVal onode As XmlNode)
            Try
                ' The loop reuses the parameter as its variable. For Each reads ChildNodes once
                ' before iterating, so the reassignment does not change which children are
                ' visited.
                For Each onode In onode.ChildNodes
                    Select Case LCase(onode.Name)
                        Case "#comment"
                        Case "setting"
                            Dim nSetting As New TerminalSetting
                            ' ID, Name and Type are required; if one is missing, the Catch stops
                            ' the whole load and clears bScriptOK.
                            nSetting.ID = ChkInt(onode.Attributes("ID").Value)
                            nSetting.Name = onode.Attributes("Name").Value
                            nSetting.Type = onode.Attributes("Type").Value
                            If Not onode.Attributes("Value") Is Nothing Then
                                nSetting.Value = onode.Attributes("Value").Value
                            End If
                            If Not onode.Attributes("Serialize") Is Nothing Then
                                ' CBool accepts "True" or "False" as well as numeric text, where 0
                                ' means False.
                                nSetting.Serialize = CBool(onode.Attributes("Serialize").Value)
                            End If

                            arrSettings.Add(nSetting)
                        Case Else
                            ' An unknown node marks the script as not OK, but the remaining
                            ' siblings are still loaded.
                            bScriptOK = False
                            RaiseEvent Message("LoadTerminalSettings : Unknown node")
                    End Select
                Next
            Catch
                bScriptOK = False
                RaiseEvent AppError("LoadTerminalSettings")
            End Try
        End Sub

    End Class

End Class
