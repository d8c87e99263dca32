' Keeps an in-memory registry of terminal logins and open connections and answers numbered
' commands against it. The host calls NotifyConnectionOpen and NotifyConnectionClose as
' connections come and go, which add and remove TerminalConnection entries keyed by connection ID.
' Command 1 and the file-type branches of command 4 record terminal-to-connection pairs through
' DoLogin. Commands 2, 3, 5 and 6 read those two collections and return the results as byte
' arrays, while command 4 rewrites the command number and hands it on through the CommandRedirect
' event. Command returns NotAvailable until ServerStart sets the running flag, and again after
' ServerStop clears it.
Option Explicit On
Option Strict On

Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo
Imports Velvero.TCPTools

Class ApplicationTerminal
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings

    Public Event CommandConnectionNoResponse As MTMSInterface.IApplication.CommandConnectionNoResponseEventHandler Implements MTMSInterface.IApplication.CommandConnectionNoResponse
    Public Event CommandRedirect As MTMSInterface.IApplication.CommandRedirectEventHandler Implements MTMSInterface.IApplication.CommandRedirect
    Public Event CommandConnection As MTMSInterface.IApplication.CommandConnectionEventHandler Implements MTMSInterface.IApplication.CommandConnection

    ''' <summary>
    ''' One entry per terminal seen by DoLogin. When either its terminal number or its connection ID
    ''' comes in again, DoLogin updates the entry in place instead of adding a second one.
    ''' </summary>
    Private Class TerminalLogin
        Public ConnectionID As Long
        Public TerminalNumber As Long
        Public TimeStamp As Date
    End Class

    ''' <summary>
    ''' Added by NotifyConnectionOpen for every opened connection. IP holds the connection name the
    ''' host passed, and command 5 compares its request text against it.
    ''' </summary>
    Private Class TerminalConnection
        Public ConnectionID As Long
        Public IP As String
        Public TimeStamp As Date
    End Class

    Private Const sShortName As String = "AppTerm"
    ''' <summary>
    ''' Built once per type from the executing assembly's file version. For example, major part 2
    ''' and minor part 5 give "MTMSApplication Terminal v2.5".
    ''' </summary>
    Private Shared ReadOnly sLongName As String = "MTMSApplication Terminal v" & _
    System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & _
    "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart

    Private bApplicationRunning As Boolean = False
    Private ReadOnly Log As New LogWriter("MTMSServerEng.AppTerminal", sShortName)
    Private ReadOnly Setting As New SettingPrivate()
    ''' <summary>
    ''' DebugMode is used here only by Name, which appends a suffix when it is set.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase
        Protected Friend DebugMode As Boolean = False
    End Class

    Private ReadOnly oStats As New StatsPrivate()
    ''' <summary>
    ''' Each counter is incremented once per request of its command type, before the request is
    ''' processed, so requests that fail later still count. Command 4 has its own counter, but its
    ''' redirected sub-commands have none.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase
        Protected Friend Login As Long
        Protected Friend QueryTerminalList As Long
        Protected Friend QueryTerminalConnection As Long
        Protected Friend QueryTerminalIDbyConnection As Long
        Protected Friend LocalDownload As Long
        Protected Friend QueryConnectionByIP As Long
        Protected Friend UnknownCommand As Long
    End Class
    ''' <summary>
    ''' Both collections are read by Command and changed by DoLogin and the Notify methods. Lookups
    ''' are linear scans in insertion order, so the first match wins.
    ''' </summary>
    Private arrTerminals As New SafeCollection()
    Private arrConnections As New SafeCollection()

    Private Function List() As String() Implements ISettings.List
        Return Setting.List
    End Function

    Private Function ISettings_Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Return Setting.Write(sSetting, oValue)
    End Function

    ''' <summary>
    ''' Three reserved names are answered here before delegating, matched without regard to case
    ''' through LCase. "stats" returns the log writer's statistics with a "Log." prefix, not oStats.
    ''' Any exception is logged and Nothing is returned.
    ''' </summary>
    Private Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname" : Return sShortName
                Case "running" : Return bApplicationRunning
                Case "stats" : Return Log.Stats.StatString("Log.")
                Case Else
                    Return Setting.Read(sSetting)
            End Select
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function
    Private Function ReadXML(ByRef oNodeSettings As Xml.XmlNode) As Boolean Implements ISettings.ReadXML
        ' Passes this object, which implements ISettings, rather than the private Setting
        ' instance.
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

    Public ReadOnly Property Settings() As ISettings Implements IApplication.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property

    ''' <summary>
    ''' Fixed at 100 and the setter discards its value. Command 4 sends this value as the source ID
    ''' in every CommandRedirect.
    ''' </summary>
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            Return 100
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then Return sLongName & " (DebugMode)" Else Return sLongName
        End Get
    End Property

    ''' <summary>
    ''' Scans in order and updates the first entry whose terminal number or connection ID matches.
    ''' For example, terminal 5 on connection 7 followed by terminal 5 on connection 9 moves the
    ''' entry to 9. A later terminal 6 on connection 9 then renames that same entry to 6. A new
    ''' entry is appended only when nothing matches. Errors are logged and swallowed.
    ''' </summary>
    Private Sub DoLogin(ByVal lTerminalNumber As Long, ByVal lConnectionID As Long)
        Try
            Dim oTmp As TerminalLogin
            For Each oTmp In arrTerminals
                If oTmp.TerminalNumber = lTerminalNumber Then
                    oTmp.TimeStamp = Now
                    If oTmp.ConnectionID <> lConnectionID Then oTmp.ConnectionID = lConnectionID
                    Return
                ElseIf oTmp.ConnectionID = lConnectionID Then
                    oTmp.TimeStamp = Now
                    If oTmp.TerminalNumber <> lTerminalNumber Then oTmp.TerminalNumber = lTerminalNumber
                    Return
                End If
            Next
            oTmp = New TerminalLogin()
            oTmp.TimeStamp = Now
            oTmp.TerminalNumber = lTerminalNumber
            oTmp.ConnectionID = lConnectionID
            arrTerminals.Add(oTmp)
        Catch
            Log.AppError("DoLogin", lConnectionID)
        End Try
    End Sub

    ''' <summary>
    ''' The payload is wrapped in oBA for reading, and oBR collects the reply. Any exception,
    ''' including CLng failing on non-numeric terminal digits, ends in Status_FAILED.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Try
            Dim oBA As New ByteArray(oCommand.Data)
            Dim oBR As New ByteArray()
            If Not (bApplicationRunning) Then Return MTMSResponse.Status_NotAvailable
            Select Case oCommand.Command
                Case 1
                    oStats.Login += 1
                    ' The first nine characters are the terminal number, so "000000123" registers
                    ' terminal 123.
                    Log.Write("LOGIN " & oBA.ValueString(0, 9), lConnectionID)
                    DoLogin(CLng(oBA.ValueString(0, 9)), lConnectionID)
                    Return MTMSResponse.Status_OK
                Case 2
                    oStats.QueryTerminalList += 1
                    Log.Write("QUERY TERMINAL LIST", lConnectionID)
                    Dim oTmp As TerminalLogin
                    For Each oTmp In arrTerminals
                        ' Each record is nine zero-padded digits, a zero byte, then the connection
                        ' ID narrowed to Integer. Terminal 123 on connection 7 yields "000000123",
                        ' 0, then 7.
                        oBR.Append(Format(oTmp.TerminalNumber, "000000000"))
                        oBR.Append(CByte(0))
                        oBR.Append(CInt(oTmp.ConnectionID))
                    Next
                    Return New MTMSResponse(MTMSStatus.OK, oBR.Array)
                Case 3
                    oStats.QueryTerminalConnection += 1
                    Log.Debug("QUERY TERMINAL CONNECTION " & oBA.ValueString(0, 9), lConnectionID)
                    Dim oTmp As TerminalLogin
                    For Each oTmp In arrTerminals
                        ' The requested number is parsed again on every iteration. The first
                        ' matching entry's connection ID is returned as an integer's bytes.
                        If oTmp.TerminalNumber = CLng(oBA.ValueString(0, 9)) Then
                            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Int2Bytes(CInt(oTmp.ConnectionID)))
                        End If
                    Next
                    Log.Debug("QUERY TERMINAL CONNECTION " & oBA.ValueString(0, 9) & " NOT FOUND", lConnectionID)
                    Return MTMSResponse.Status_NotOK
                Case 4
                    oStats.LocalDownload += 1
                    Log.Write("Local download " & GeneralConvert.Bytes2String(oBA.Array), lConnectionID)
                    Dim oResponse As IMTMSResponse
                    ' The byte at offset 4 selects the file type. For P, T, H and B, the terminal
                    ' number is read from the nine characters at offset 16 and registered before
                    ' forwarding. For 1 and 2, the command is forwarded without a login.
                    Select Case oBA.ValueByte(4)
                        Case Asc("P"c) 'Parameter file
                            DoLogin(CLng(oBA.ValueString(16, 9)), lConnectionID)
                            ' This changes the command number on the caller's command object
                            ' before it is forwarded to application 110 or 120. The reply is
                            ' whatever the handler leaves in oResponse.
                            oCommand.Command = 1
                            RaiseEvent CommandRedirect(110, ApplicationID, lConnectionID, oCommand, oResponse)
                        Case Asc("T"c) 'Terminal file
                            DoLogin(CLng(oBA.ValueString(16, 9)), lConnectionID)
                            oCommand.Command = 2
                            RaiseEvent CommandRedirect(120, ApplicationID, lConnectionID, oCommand, oResponse)
                        Case Asc("H"c) 'Header file
                            DoLogin(CLng(oBA.ValueString(16, 9)), lConnectionID)
                            oCommand.Command = 3
                            RaiseEvent CommandRedirect(110, ApplicationID, lConnectionID, oCommand, oResponse)
                        Case Asc("B"c) 'Body file
                            DoLogin(CLng(oBA.ValueString(16, 9)), lConnectionID)
                            oCommand.Command = 4
                            RaiseEvent CommandRedirect(110, ApplicationID, lConnectionID, oCommand, oResponse)
                        Case Asc("1"c) 'Voting form
                            oCommand.Command = 5 '110 Not possible
                            RaiseEvent CommandRedirect(110, ApplicationID, lConnectionID, oCommand, oResponse)
                        Case Asc("2"c)
                            oCommand.Command = 6 '110 Not possible
                            RaiseEvent CommandRedirect(110, ApplicationID, lConnectionID, oCommand, oResponse)
                        Case Else
                            Log.Write("Local download: invalid parameter (" & Chr(oBA.ValueByte(4)) & ")", lConnectionID)
                            Return MTMSResponse.Status_FAILED
                    End Select
                    Return oResponse
                Case 5
                    ' The whole payload, decoded as a string, is compared with the connection name
                    ' stored at open. A miss returns FAILED, where commands 3 and 6 return NotOK.
                    Log.Debug("QueryConnectionByIP " & GeneralConvert.Bytes2String(oCommand.Data), lConnectionID)
                    oStats.QueryConnectionByIP += 1
                    Dim oConnect As TerminalConnection
                    For Each oConnect In arrConnections
                        If oConnect.IP = GeneralConvert.Bytes2String(oCommand.Data) Then
                            Log.Write("OK " & oConnect.ConnectionID, lConnectionID)
                            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Int2Bytes(CInt(oConnect.ConnectionID)))
                        End If
                    Next
                    Log.Debug("QueryConnectionByIP Failed", lConnectionID)
                    Return MTMSResponse.Status_FAILED
                Case 6
                    oStats.QueryTerminalIDbyConnection += 1
                    ' The first four payload bytes are read as an Integer connection ID. The
                    ' matching entry's terminal number is returned as an integer's bytes.
                    Log.Debug("QUERY TERMINALID BY CONNECTION " & oBA.ValueInt(0), lConnectionID)
                    Dim oTmp As TerminalLogin
                    For Each oTmp In arrTerminals
                        If oTmp.ConnectionID = oBA.ValueInt(0) Then
                            Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.Int2Bytes(CInt(oTmp.TerminalNumber)))
                        End If
                    Next
                    Log.Debug("QUERY TERMINALID BY CONNECTION " & oBA.ValueInt(0) & " FAILED", lConnectionID)
                    Return MTMSResponse.Status_NotOK
                Case Else
                    oStats.UnknownCommand += 1
                    Log.Write("UnknownCommand " & oCommand.Command, lConnectionID)
                    Return MTMSResponse.Status_UnknownCommand
            End Select
        Catch
            Log.AppError("Command", lConnectionID)
            Return MTMSResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Removes at most the first matching entry from each collection. Exit For leaves each loop
    ''' right after Remove, so the enumeration does not continue over the changed collection.
    ''' </summary>
    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements MTMSInterface.IApplication.NotifyConnectionClose
        Try
            Dim oTmp As TerminalLogin
            For Each oTmp In arrTerminals
                If oTmp.ConnectionID = lConnectionID Then
                    arrTerminals.Remove(oTmp)
                    Exit For
                End If
            Next
            Dim oConnect As TerminalConnection
            For Each oConnect In arrConnections
                If oConnect.ConnectionID = lConnectionID Then
                    arrConnections.Remove(oConnect)
                    Exit For
                End If
            Next
        Catch
            Log.AppError("NotifyConnectionClose", lConnectionID)
        End Try
    End Sub

    ''' <summary>
    ''' Appends without checking for an existing ID. Opening the same ID twice leaves two entries,
    ''' and one close removes only one of them.
    ''' </summary>
    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements MTMSInterface.IApplication.NotifyConnectionOpen
        Try
            Dim oTmp As New TerminalConnection()
            oTmp.IP = sConnectionName
            oTmp.ConnectionID = lConnectionID
            oTmp.TimeStamp = Now
            arrConnections.Add(oTmp)
        Catch
            Log.AppError("NotifyConnectionOpen", lConnectionID)
        End Try
    End Sub

    ''' <summary>
    ''' Always returns False, so no client configuration is accepted.
    ''' </summary>
    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements MTMSInterface.IApplication.AddClient
        Return False
    End Function

    ''' <summary>
    ''' Sets the flag that Command checks before doing anything else.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        bApplicationRunning = True
        Log.Write("Start " & Name)
        Return True
    End Function

    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        bApplicationRunning = False
        Log.Write("Stop " & Name)
        Return True
    End Function
End Class
