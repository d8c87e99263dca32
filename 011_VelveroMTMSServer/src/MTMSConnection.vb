' Fetches missing files from a remote update server and writes them to disk. MTMSExecute opens one
' TCP connection per request to the shared UpdateServerIP and UpdateServerPort, sends one command
' frame and waits for a logout or failure frame carrying the reply. LoadMissingLibrary normalises
' a library path and delegates to LoadMissingDLL, which sends command 41 and unpacks a filename,
' file contents and a timestamp. LoadMissingPipelineXML sends command 44 and writes the raw reply
' data. Exceptions become False, and a file already present at the target path counts as success
' without being overwritten.
Option Explicit On
Option Strict On

Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.TCPTools

Public Class MTMSConnection
    ''' <summary>
    ''' Shared and writable, so callers can point every later request at another host or port.
    ''' </summary>
    Public Shared UpdateServerIP As String = "update-server.example"
    Public Shared UpdateServerPort As Integer = 7909

    ''' <summary>
    ''' Every failure path returns Status_FAILED. Finally quits the client on each exit, including
    ''' the early returns.
    ''' </summary>
    Private Shared Function MTMSExecute(ByVal oCMD As IMTMSCommand) As IMTMSResponse
        Dim oClient As TCPTools.TCPClient = Nothing
        Try
            oClient = New TCPTools.TCPClient()
            oClient.WorkerEnabled = False
            If Not (oClient.Connect(UpdateServerIP, UpdateServerPort, False)) Then
                Return MTMSInterface.MTMSResponse.Status_FAILED
            End If
            Dim iRead As Integer
            Dim oBuffer As Buffer
            Dim oSend As New ManCommand()
            oSend.PacketType = ManCommand.ePacketType.PacketTypeCommand
            oSend.ACUFrame = False
            oSend.ApplicationType = ManCommand.eApplicationType.APP_MTMSUpdate
            oSend.Command = oCMD.Command
            oSend.Data = oCMD.Data
            Dim oRecv As New ManCommand()
            If Not (oClient.Send(oSend.PacketGet())) Then
                Return MTMSInterface.MTMSResponse.Status_FAILED
            End If
            oBuffer = New Buffer()
            ' Each loop pass appends the received bytes to oBuffer. Bytes ahead of a frame start,
            ' as reported by PacketFindStart, are dropped, and each positive PacketSet result is
            ' consumed as one frame. When WaitData returns False, the loop ends and FAILED is
            ' returned.
            While oClient.WaitData(10000, 1)
                oBuffer.Write(oClient.Receive)
                iRead = oRecv.PacketFindStart(oBuffer.Peek())
                If iRead > 0 Then oBuffer.Read(iRead)
                iRead = oRecv.PacketSet(oBuffer.Peek())
                Do While iRead > 0
                    oBuffer.Read(iRead)
                    Select Case oRecv.PacketType
                        ' Monitor status frames are skipped and the next buffered frame is
                        ' examined. ServerBusy and unexpected types leave the inner loop, so
                        ' frames still in the buffer wait for the next receive.
                        Case TCPTools.TCPTools.eCommandType.ServerMonitorStatus 'Do nothing
                        Case TCPTools.TCPTools.eCommandType.ServerLogout, TCPTools.TCPTools.eCommandType.ServerFAILED
                            Return New MTMSInterface.MTMSResponse(CType(oRecv.Status, MTMSInterface.MTMSStatus), oRecv.Data)
                        Case TCPTools.TCPTools.eCommandType.ServerBusy
                            Exit Do
                        Case Else
                            Debug.Assert(False)
                            Exit Do
                    End Select
                    iRead = oRecv.PacketFindStart(oBuffer.Peek())
                    If iRead > 0 Then oBuffer.Read(iRead)
                    iRead = oRecv.PacketSet(oBuffer.Peek())
                Loop
            End While
            Return MTMSInterface.MTMSResponse.Status_FAILED
        Catch 'Connection failed
            Return MTMSInterface.MTMSResponse.Status_FAILED
        Finally
            If Not (oClient Is Nothing) Then oClient.Quit()
        End Try
    End Function

    ''' <summary>
    ''' The request is the MTMS ID followed by the variable-length name. The same iPointer is passed
    ''' to the three reads in turn, which take the filename, the file bytes and the file date in
    ''' that order.
    ''' </summary>
    Public Shared Function LoadMissingDLL(ByVal iMTMSID As Integer, ByVal sName As String, ByVal sTargetPath As String) As Boolean
        Try
            'Connect and get data
            Dim iPointer As Integer
            Dim oBA As New ByteArray()
            oBA.Append(iMTMSID)
            oBA.AppendVar(sName)
            Dim oCMD As New MTMSCommand(41, oBA.ArrayGet)
            Dim oResp As IMTMSResponse = MTMSExecute(oCMD)
            If oResp.Status <> MTMSStatus.OK Then Return False
            oBA.Array = oResp.Data
            'Parse data
            iPointer = 0
            Dim sFilename As String = oBA.ValueVarString(iPointer, True)
            Dim bData() As Byte = oBA.ValueVarBytes(iPointer, True)
            Dim dFileDate As Date = oBA.ValueDateTime(iPointer)
            'Set target path
            If sTargetPath Is Nothing Then
                Dim sBase As String = System.IO.Path.GetFullPath(System.AppDomain.CurrentDomain.BaseDirectory)
                ' The trailing separator keeps the prefix test from accepting a sibling folder
                ' such as "C:\AppOther".
                If Not sBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then sBase &= System.IO.Path.DirectorySeparatorChar
                sTargetPath = System.IO.Path.GetFullPath(sBase & sFilename)
                If sTargetPath.Length <= sBase.Length OrElse String.Compare(sTargetPath, 0, sBase, 0, sBase.Length, True) <> 0 Then Return False
            End If
            ' A path lacking either a colon or a backslash gets the raw base directory prepended.
            ' For example, "lib\x.dll" becomes the base directory followed by "lib\x.dll".
            If InStr(sTargetPath, ":") <= 0 OrElse InStr(sTargetPath, "\") <= 0 Then sTargetPath = System.AppDomain.CurrentDomain.BaseDirectory & sTargetPath
            If System.IO.File.Exists(sTargetPath) Then Return True
            FileMisc.FileWrite(sTargetPath, bData)
            ' Both timestamps are set to the server's date, not the time of writing.
            FileMisc.FileSetCreationTime(sTargetPath, dFileDate)
            FileMisc.FileSetLastWriteTime(sTargetPath, dFileDate)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Strips a lowercase ".dll" suffix. A bare name lets LoadMissingDLL build the target from the
    ''' server's filename. A path sends only its last segment as the name and targets the given path
    ''' plus ".dll". For example, "plugins\Foo.dll" requests "Foo" and writes to "plugins\Foo.dll",
    ''' which LoadMissingDLL then places under the base directory.
    ''' </summary>
    Public Shared Function LoadMissingLibrary(ByVal iMTMSID As Integer, ByVal sLibrary As String) As Boolean
        Try
            If Right(sLibrary, 4) = ".dll" Then sLibrary = Left(sLibrary, sLibrary.Length - 4)
            Dim iPointer As Integer = InStrRev(sLibrary, "\")
            If iPointer <= 0 Then
                Return LoadMissingDLL(iMTMSID, sLibrary, Nothing)
            Else
                Dim sName As String = Mid(sLibrary, iPointer + 1)
                Return LoadMissingDLL(iMTMSID, sName, sLibrary & ".dll")
            End If
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends only the last path segment as the name. The reply data is written verbatim, and no
    ''' timestamps are set.
    ''' </summary>
    Public Shared Function LoadMissingPipelineXML(ByVal iMTMSID As Integer, ByVal sTargetPath As String) As Boolean
        Try
            'Extract relative path
            Dim sName As String = sTargetPath
            If InStr(sName, "\") > 0 Then sName = Mid(sName, InStrRev(sName, "\") + 1)
            'Connect and get data
            Dim oBA As New ByteArray()
            oBA.Append(iMTMSID)
            oBA.AppendVar(sName)
            Dim oCMD As New MTMSCommand(44, oBA.ArrayGet)
            Dim oResp As IMTMSResponse = MTMSExecute(oCMD)
            If oResp.Status <> MTMSStatus.OK Then Return False
            'Set target path
            If InStr(sTargetPath, ":") <= 0 OrElse InStr(sTargetPath, "\") <= 0 Then sTargetPath = System.AppDomain.CurrentDomain.BaseDirectory & sTargetPath
            If System.IO.File.Exists(sTargetPath) Then Return True
            FileMisc.FileWrite(sTargetPath, oResp.Data)
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
