' Collects log lines and events from direct calls, numbered connection commands and pipeline
' items, stamps each line with the time and appends it to a shared byte buffer. A background
' thread started by ServerStart drains that buffer on a timer into a daily trace file. When the
' date changes it prunes old files and opens a new one, and it pushes each drained block to every
' registered client connection. Events also go to the Windows event log and to a monitor. Secure
' variants replace the message text with a 3DES ciphertext made with the newest key from a key
' file. That file is encrypted with a built-in file key and bound to the MTMSID setting, so keys
' load only once MTMSID is positive, through that setting or ServerStart.
Imports System.IO

''' <summary>
''' One instance is at once the application, the log sink, the stats and settings provider and a
''' pipeline input; Settings returns the instance itself, and the constructor makes the internal
''' LogWriter target this same instance.
''' </summary>
Class ApplicationLog
    Implements Velvero.MTMSInterface.IApplication
    Implements Velvero.MTMSInterface.ILog2
    Implements Velvero.MTMSInterface.IStatProvider
    Implements Velvero.MTMSInterface.ISettingsProvider
    Implements Velvero.MTMSInterface.ISettings
    Implements Velvero.MTMSInterface.IPipeInput
    ''' <summary>
    ''' Holds one 3DES key with its version number and creation time; used both for message keys
    ''' kept in the key file and for the built-in keys that encrypt that file.
    ''' </summary>
    Private Class Key
        Protected Friend KeyBytes() As Byte
        Protected Friend Version As Integer
        Protected Friend TimeStamp As Date
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Version arrives as a Byte and is widened to Integer, so keys built through this
        ''' constructor carry versions 0 to 255; the parameterless form lets LoadKeyFile fill the
        ''' fields one by one.
        ''' </summary>
        Public Sub New(ByVal oVersion As Byte, ByVal oTimeStamp As Date, ByVal sKey() As Byte)
            KeyBytes = sKey
            Version = oVersion
            TimeStamp = oTimeStamp
        End Sub
    End Class
    ''' <summary>
    ''' Defaults for values reachable through ISettings; TraceFlushTimer is the sleep in
    ''' milliseconds between flush passes, MaxFileCount caps the trace files CleanLogFiles keeps
    ''' (zero or less turns pruning off), MaxClientCount caps registered log clients.
    ''' </summary>
    Private Class SettingPrivate
        Inherits Velvero.ZalveRo.SettingBase
        Protected Friend DebugMode As Boolean
        Protected Friend ApplicationID As Integer = 1
        Protected Friend MTMSID As Integer
        Protected Friend TraceFlushTimer As Integer = 1000
        Protected Friend MaxFileCount As Integer = 90
        Protected Friend MaxClientCount As Integer = 10
        Protected Friend TracePrefix As String = "Trace"
        ''' <summary>
        ''' Defaults to the application base directory; CreateNewLogFile and CleanLogFiles append a
        ''' trailing backslash when it is missing.
        ''' </summary>
        Protected Friend TracePath As String = System.AppDomain.CurrentDomain.BaseDirectory
        Protected Friend BroadCast As String
        ''' <summary>
        ''' Default key file location beside the application; LoadKeyFile creates the file when it
        ''' is absent.
        ''' </summary>
        Protected Friend LogKeyFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "LogKey.dat"
    End Class
    ''' <summary>
    ''' Counters exposed through Stats; ClientActive rises on registration and falls when the flush
    ''' thread drops a client.
    ''' </summary>
    Private Class StatsPrivate
        Inherits Velvero.ZalveRo.StatBagBase
        Protected Friend WriteLog As Long
        Protected Friend WriteLogCommand As Long
        Protected Friend WriteEvent As Long
        Protected Friend WriteEventFailed As Long
        Protected Friend SecureWriteLog As Long
        Protected Friend SecureWriteEvent As Long
        Protected Friend WriterLogWrite As Long
        Protected Friend WriterEventWrite As Long
        Protected Friend Event2Monitor As Long
        Protected Friend ClientActive As Long
        Protected Friend RegisterLogClient As Long
        Protected Friend UnRegisterLogClient As Long
        Protected Friend LogFlush As Long
        Protected Friend TraceMissing As Long
        Protected Friend SendLogToClient As Long
        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long
        Protected Friend BufferReallocation As Long
        Protected Friend AppError As Long
    End Class
    ''' <summary>
    ''' Raised by the flush thread to send each drained log block to a client and to collect that
    ''' client's response.
    ''' </summary>
    Public Event CommandConnection As Velvero.MTMSInterface.IApplication.CommandConnectionEventHandler Implements Velvero.MTMSInterface.IApplication.CommandConnection
    Public Event CommandConnectionNoResponse As Velvero.MTMSInterface.IApplication.CommandConnectionNoResponseEventHandler Implements Velvero.MTMSInterface.IApplication.CommandConnectionNoResponse
    Public Event CommandRedirect As Velvero.MTMSInterface.IApplication.CommandRedirectEventHandler Implements Velvero.MTMSInterface.IApplication.CommandRedirect
    Private Event IPipeInput_Disconnect() Implements Velvero.MTMSInterface.IPipeInput.Disconnect
    Private Const iDefaultApplicationID As Integer = 1
    Private Const sDefaultShortName As String = "AppLog"
    ''' <summary>
    ''' Name placed in every pipeline response; settable through IPipeInput.LongName.
    ''' </summary>
    Private PipeLongName As String = "Log"
    ''' <summary>
    ''' Built once from the executing assembly's file version, e.g. major 2 and minor 5 give
    ''' 'Application Log v2.5'; Name appends ' (DebugMode)' when debug mode is on.
    ''' </summary>
    Private Shared ReadOnly sLongName As String = "Application Log v" & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
    ''' <summary>
    ''' Write compares this many trailing characters with vbNewLine so a message that already ends
    ''' in a line break does not get a second one.
    ''' </summary>
    Private Shared ReadOnly vbNewlineLength As Integer = Len(vbNewLine)
    Private ReadOnly Log As New Velvero.ZalveRo.LogWriter("AppLog.Application", sDefaultShortName)
    Private ReadOnly Monitor As New Velvero.ZalveRo.MonitorWriter(iDefaultApplicationID, sLongName)
    Private ReadOnly oEventLog As New System.Diagnostics.EventLog
    ''' <summary>
    ''' All message keys read from the key file, in file order; LoadKeyFile replaces the whole
    ''' collection at once.
    ''' </summary>
    Private StoreKeys As New Velvero.ZalveRo.SafeCollection
    ''' <summary>
    ''' Newest message key; EncryptLogMessage uses it and reports KeyMissing while it is Nothing.
    ''' </summary>
    Private LatestKey As Key
    ''' <summary>
    ''' Built-in keys for the key file, looked up by version in LoadKeyFile; InitFileKeys also sets
    ''' LatestFileKey while filling this, and LatestFileKey has no initializer of its own, so that
    ''' value is not overwritten by later shared initialization.
    ''' </summary>
    Private Shared ReadOnly FileKeys() As Key = InitFileKeys()
    ''' <summary>
    ''' The file key SaveKeyFile always encrypts with; a loaded file that was encrypted under any
    ''' other file key is saved again under this one.
    ''' </summary>
    Private Shared LatestFileKey As Key
    Private ReadOnly Setting As New SettingPrivate
    Private ReadOnly oStats As New StatsPrivate
    ''' <summary>
    ''' Shared with the flush thread: clearing it ends the thread's loop after its current sleep,
    ''' stops forwarding to clients and makes Command answer NotAvailable.
    ''' </summary>
    Private bApplicationRunning As Boolean = False
    Private oTraceStream As FileStream
    ''' <summary>
    ''' yyyyMMdd stamp of the open trace file; the flush thread compares it with today to decide
    ''' when to roll over.
    ''' </summary>
    Private sTraceFileName As String
    ''' <summary>
    ''' Connection IDs of registered log clients, each of which receives every flushed block.
    ''' </summary>
    Private ReadOnly arrClients As New Velvero.ZalveRo.SafeCollection
    ''' <summary>
    ''' Accumulates stamped log lines between flushes; created with an allocation unit of 8192
    ''' bytes, which the buffersize setting can raise but not lower.
    ''' </summary>
    Private ReadOnly oBuffer As New Velvero.ZalveRo.BufferAllocated(8192)
    Private oThread_TraceFlush As System.Threading.Thread
    Public Sub New()
        Log.TargetLog = Me
    End Sub
    ''' <summary>
    ''' Prefixes the current time, a dot, the milliseconds as three digits and a space, ends the
    ''' line with exactly one vbNewLine and appends the bytes to oBuffer. Nothing reaches disk or
    ''' clients until the flush thread drains the buffer. For 'Started' at millisecond 45 the line
    ''' is Now's text followed by '.045 Started' and a line break.
    ''' </summary>
    Public Function Write(ByVal sMessage As String) As Boolean Implements Velvero.MTMSInterface.ILog.Write
        Try
            oStats.WriteLog += 1
            If Strings.Right(sMessage, vbNewlineLength) = vbNewLine Then
                oBuffer.Write(Velvero.ZalveRo.GeneralConvert.String2Bytes(Now & "." & Format(Now.Millisecond, "000") & " " & sMessage))
            Else
                oBuffer.Write(Velvero.ZalveRo.GeneralConvert.String2Bytes(Now & "." & Format(Now.Millisecond, "000") & " " & sMessage & vbNewLine))
            End If
            Return True
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    Public Function Write(ByVal sMessage As String, ByVal sSource As String) As Boolean Implements Velvero.MTMSInterface.ILog.Write
        ' Every overload funnels into the single-string Write, so all paths get the same time
        ' stamp and line ending.
        Return Write(sSource & ": " & sMessage)
    End Function
    Public Function Write(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements Velvero.MTMSInterface.ILog.Write
        ' Positive IDs appear in parentheses after the source, e.g. source 'Pipe' and ID 12 give
        ' 'Pipe(12): msg'; zero or negative IDs are left out.
        If lConnectionID > 0 Then
            Return Write(sSource & "(" & lConnectionID & "): " & sMessage)
        Else
            Return Write(sSource & ": " & sMessage)
        End If
    End Function
    ''' <summary>
    ''' Maps the entry type to a monitor status: Information to Normal, Warning to Warning, and
    ''' Error and every other type, such as the audit types, to Critical.
    ''' </summary>
    Private Sub Event2Monitor(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sSource As String, ByVal sMessage As String)
        Try
            oStats.Event2Monitor += 1
            Select Case eType
                Case EventLogEntryType.Information
                    Monitor.AddEvent("GeneralEvent", sSource, Velvero.MTMSInterface.MonitorEventStatus.Normal, Nothing, sMessage)
                Case EventLogEntryType.Warning
                    Monitor.AddEvent("GeneralEvent", sSource, Velvero.MTMSInterface.MonitorEventStatus.Warning, Nothing, sMessage)
                Case EventLogEntryType.Error
                    Monitor.AddEvent("GeneralEvent", sSource, Velvero.MTMSInterface.MonitorEventStatus.Critical, Nothing, sMessage)
                Case Else
                    Monitor.AddEvent("GeneralEvent", sSource, Velvero.MTMSInterface.MonitorEventStatus.Critical, Nothing, sMessage)
            End Select
        Catch
            oStats.AppError += 1
        End Try
    End Sub
    ''' <summary>
    ''' Writes the message three ways: to the trace buffer, to the Windows event log under source
    ''' MTMSServer, and to the monitor with source WindowsLog. A failed event log write is only
    ''' counted in WriteEventFailed, and the call still returns True.
    ''' </summary>
    Public Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String) As Boolean Implements Velvero.MTMSInterface.ILog2.WriteEvent
        Try
            oStats.WriteEvent += 1
            Call Write(sMessage)
            Try
                System.Diagnostics.EventLog.WriteEntry("MTMSServer", sMessage, eType)
            Catch
                oStats.WriteEventFailed += 1
            End Try
            Call Event2Monitor(eType, "WindowsLog", sMessage)
            Return True
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same three outputs as the two-argument form, but sSource becomes the event log source and
    ''' the monitor source and prefixes the trace line.
    ''' </summary>
    Public Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean Implements Velvero.MTMSInterface.ILog2.WriteEvent
        Try
            oStats.WriteEvent += 1
            Call Write(sSource & ": " & sMessage)
            Try
                System.Diagnostics.EventLog.WriteEntry(sSource, sMessage, eType)
            Catch
                oStats.WriteEventFailed += 1
            End Try
            Call Event2Monitor(eType, sSource, sMessage)
            Return True
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Folds source and connection ID into the message text and hands it to the two-argument form,
    ''' so the event log source here is MTMSServer rather than sSource.
    ''' </summary>
    Public Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements Velvero.MTMSInterface.ILog2.WriteEvent
        Try
            oStats.WriteEvent += 1
            If lConnectionID > 0 Then
                Return WriteEvent(eType, sSource & "(" & lConnectionID & "): " & sMessage)
            Else
                Return WriteEvent(eType, sSource & ": " & sMessage)
            End If
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a marker string instead of throwing. Nothing or empty input gives an empty string,
    ''' KeyMissing appears before any key is loaded, and EncryptionFailed when the cipher returns
    ''' Nothing. Otherwise it is the latest key's version in hex followed by the ciphertext in hex,
    ''' inside EncMessage(...), and the leading version identifies the key among StoreKeys.
    ''' </summary>
    Private Function EncryptLogMessage(ByVal sMessage As String) As String
        Try
            If (sMessage Is Nothing) OrElse (sMessage.Length <= 0) Then Return ""
            If LatestKey Is Nothing Then Return "EncMessage(KeyMissing)"
            Dim oEnc() As Byte
            With LatestKey
                oEnc = Velvero.ZalveRo.CryptMisc.Crypt3xDES(.KeyBytes, Velvero.ZalveRo.GeneralConvert.String2Bytes(sMessage), System.Security.Cryptography.PaddingMode.PKCS7)
                If oEnc Is Nothing Then Return "EncMessage(EncryptionFailed)"
                Return "EncMessage(" & Velvero.ZalveRo.GeneralConvert.Int2Hex(.Version) & Velvero.ZalveRo.GeneralConvert.Bytes2Hex(oEnc) & ")"
            End With
        Catch
            Return "EncMessage(Failed)"
        End Try
    End Function
    ''' <summary>
    ''' Only the message body is encrypted; the time stamp added by Write stays readable.
    ''' </summary>
    Public Function SecureWrite(ByVal sMessage As String) As Boolean
        Try
            oStats.SecureWriteLog += 1
            Call Write(EncryptLogMessage(sMessage))
            Return True
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The source stays as plain text in front of the encrypted body.
    ''' </summary>
    Public Function SecureWrite(ByVal sMessage As String, ByVal sSource As String) As Boolean
        Return Write(sSource & ": " & EncryptLogMessage(sMessage))
    End Function
    ''' <summary>
    ''' Encrypts before formatting, so source and connection ID stay readable, e.g. 'Pipe(12):
    ''' EncMessage(...)'.
    ''' </summary>
    Public Function SecureWrite(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean
        Dim sEnc As String = EncryptLogMessage(sMessage)
        If lConnectionID > 0 Then
            Return Write(sSource & "(" & lConnectionID & "): " & sEnc)
        Else
            Return Write(sSource & ": " & sEnc)
        End If
    End Function
    ''' <summary>
    ''' Encrypts once and sends the same ciphertext to the trace buffer, the event log under
    ''' MTMSServer and the monitor, so the plain message reaches none of them.
    ''' </summary>
    Public Function SecureWriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String) As Boolean
        Try
            oStats.SecureWriteEvent += 1
            Dim sEnc As String = EncryptLogMessage(sMessage)
            Call Write(sEnc)
            Try
                System.Diagnostics.EventLog.WriteEntry("MTMSServer", sEnc, eType)
            Catch
                oStats.WriteEventFailed += 1
            End Try
            Call Event2Monitor(eType, "WindowsLog", sEnc)
            Return True
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    ''' <summary>
    ''' sSource names the event log and monitor source and prefixes the trace line; only the message
    ''' itself is encrypted.
    ''' </summary>
    Public Function SecureWriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean
        Try
            oStats.SecureWriteEvent += 1
            Dim sEnc As String = EncryptLogMessage(sMessage)
            Call Write(sSource & ": " & sEnc)
            Try
                System.Diagnostics.EventLog.WriteEntry(sSource, sEnc, eType)
            Catch
                oStats.WriteEventFailed += 1
            End Try
            Call Event2Monitor(eType, sSource, sEnc)
            Return True
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Encrypts first and then reuses the plain WriteEvent path with the ciphertext as the message,
    ''' ending in the two-argument form with source MTMSServer.
    ''' </summary>
    Public Function SecureWriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean
        Try
            oStats.SecureWriteEvent += 1
            Dim sEnc As String = EncryptLogMessage(sMessage)
            If lConnectionID > 0 Then
                Return WriteEvent(eType, sSource & "(" & lConnectionID & "): " & sEnc)
            Else
                Return WriteEvent(eType, sSource & ": " & sEnc)
            End If
        Catch
            oStats.AppError += 1
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes a header of the latest file key's version and the MTMSID, then each key as version,
    ''' timestamp and variable-length key bytes, and encrypts the whole with the latest file key.
    ''' </summary>
    Private Function SaveKeyFile(ByVal arrKeys As Velvero.ZalveRo.SafeCollection) As Boolean
        Try
            Dim oSave As New Velvero.ZalveRo.ByteArray
            For Each oKey As Key In arrKeys
                oSave.Append(oKey.Version)
                oSave.Append(oKey.TimeStamp)
                oSave.AppendVar(oKey.KeyBytes)
            Next
            Dim oOut() As Byte = Velvero.ZalveRo.GeneralConvert.BytesCat(Velvero.ZalveRo.GeneralConvert.Int2Bytes(LatestFileKey.Version), Velvero.ZalveRo.GeneralConvert.Int2Bytes(Setting.MTMSID))
            oOut = Velvero.ZalveRo.GeneralConvert.BytesCat(oOut, oSave.ArrayGet)
            Dim oCEnc As Byte() = Velvero.ZalveRo.CryptMisc.Crypt3xDES(LatestFileKey.KeyBytes, oOut)
            ' Puts the first eight plain bytes, which begin with the file key version and the
            ' MTMSID, over the first eight cipher bytes, so LoadKeyFile can read the version
            ' before it knows which file key to use; LoadKeyFile rebuilds the replaced block by
            ' encrypting those plain bytes again.
            Array.Copy(oOut, 0, oCEnc, 0, 8)
            Return Velvero.ZalveRo.FileMisc.FileWrite(Setting.LogKeyFile, oCEnc)
        Catch
            Log.AppError("SaveKeyFile")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Starts a new key list with a single version 1 key created now; succeeds only if the file
    ''' exists after saving.
    ''' </summary>
    Private Function CreateKeyFile() As Boolean
        Try
            Dim oNewArray As New Velvero.ZalveRo.SafeCollection
            oNewArray.Add(New Key(1, Now, Velvero.ZalveRo.CryptMisc.GenerateKey3DES))
            If SaveKeyFile(oNewArray) = False Then Return False
            Return File.Exists(Setting.LogKeyFile)
        Catch
            Log.AppError("CreateKeyFile")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads and checks the message keys, rotates them when needed, then publishes them in
    ''' StoreKeys and LatestKey. It needs a positive MTMSID because the file header is checked
    ''' against it. A missing file is first created with a single key.
    ''' </summary>
    Private Function LoadKeyFile() As Boolean
        Try
            If Setting.MTMSID <= 0 Then Return False
            Log.Write("Load key file " & Setting.LogKeyFile)
            If File.Exists(Setting.LogKeyFile) = False Then
                Log.Write("Create new key file")
                If CreateKeyFile() = False Then
                    Log.Write("Failed to create ne key file")
                    Return False
                End If
            End If
            Dim oCEnc() As Byte
            If Velvero.ZalveRo.FileMisc.FileRead(Setting.LogKeyFile, oCEnc) = False Then
                Log.Write("Failed to read key file")
                Return False
            End If
            ' The file begins with plain bytes, so the file key version can be read straight from
            ' the encrypted data.
            Dim sVersion As Integer = Velvero.ZalveRo.GeneralConvert.Bytes2Int(oCEnc)
            Dim oCDec(7) As Byte
            Array.Copy(oCEnc, 0, oCDec, 0, 8)
            Dim oKey As Key
            ' Searches the built-in file keys by version; an unknown version ends the load and
            ' leaves the current keys in place.
            For Each oKey In FileKeys
                If oKey.Version = sVersion Then
                    GoTo keyFound
                End If
            Next
            Log.Write("Unable to find FileKey " & sVersion)
            Return False
keyFound:
            ' Encrypting the eight plain header bytes with the found key reproduces the cipher
            ' block SaveKeyFile overwrote; putting it back lets the whole buffer decrypt.
            oCDec = Velvero.ZalveRo.CryptMisc.Crypt3xDES(oKey.KeyBytes, oCDec)
            Array.Copy(oCDec, 0, oCEnc, 0, 8)
            oCEnc = Velvero.ZalveRo.CryptMisc.Decrypt3xDES(oKey.KeyBytes, oCEnc)
            Dim oByteArray As New Velvero.ZalveRo.ByteArray(oCEnc)
            Dim arrKeys As New Velvero.ZalveRo.SafeCollection
            Dim i As Integer
            Dim oKeyLast As Key
            ' Both header fields must match, the file key version read in the clear and the MTMSID
            ' configured now, so a key file written for another MTMSID is refused.
            If (oByteArray.ValueInt(i, True) <> sVersion) OrElse (oByteArray.ValueInt(i, True) <> Setting.MTMSID) Then
                Log.Write("Wrong Key file")
                Return False
            End If
            ' Reads records until the data runs out; each Value call reads at i and moves i
            ' forward, so oKeyLast ends as the file's last record.
            While i < oByteArray.Len
                oKeyLast = New Key
                oKeyLast.Version = oByteArray.ValueInt(i, True)
                oKeyLast.TimeStamp = oByteArray.ValueDateTime(i, True)
                oKeyLast.KeyBytes = oByteArray.ValueVarBytes(i, True)
                arrKeys.Add(oKeyLast)
            End While
            ' Rotates when the newest key is absent, more than 180 days old or dated in the
            ' future. For a last key of version 3 made 200 days ago, version 4 is added with the
            ' current time and a fresh key, and the file is saved before the new key is used.
            If (oKeyLast Is Nothing) OrElse _
                (DateDiff(DateInterval.Day, oKeyLast.TimeStamp, Now) > 180) OrElse _
                (DateDiff(DateInterval.Day, oKeyLast.TimeStamp, Now) < 0) Then
                Dim oNewKey As New Key
                If oKeyLast Is Nothing Then
                    oNewKey.Version = 1
                Else
                    oNewKey.Version = oKeyLast.Version + 1
                End If
                oNewKey.TimeStamp = Now
                oNewKey.KeyBytes = Velvero.ZalveRo.CryptMisc.GenerateKey3DES()
                arrKeys.Add(oNewKey)
                If SaveKeyFile(arrKeys) = False Then Return False
                oKeyLast = oNewKey
            End If
            ' Keys are published only after every check and save above has passed.
            StoreKeys = arrKeys
            LatestKey = oKeyLast
            ' If the file was opened with a file key other than LatestFileKey, saving again
            ' re-encrypts it under the latest one.
            If oKey Is LatestFileKey Then
                Log.Write("Load Key File OK")
                Return True
            Else
                If SaveKeyFile(arrKeys) = False Then
                    Log.Write("Failed to upgrade key file encryption")
                    Return False
                End If
                Log.Write("Key file encryption upgraded")
                Return True
            End If
        Catch
            Log.AppError("LoadKeyFile")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills the shared file key table during type initialization and sets LatestFileKey;
    ''' LoadKeyFile finds entries by the version SaveKeyFile wrote into the header, and any
    ''' exception here yields Nothing.
    ''' </summary>
    Private Shared Function InitFileKeys() As Key()
        Try
            Dim oKeys(0) As Key
            With oKeys(0)
                Dim oTS As DateTime = New Date(2008, 6, 11, 15, 40, 0)
                Dim sKey(15) As Byte
                sKey(0) = 0
                sKey(1) = 1
                sKey(2) = 2
                sKey(3) = 3
                sKey(4) = 4
                sKey(5) = 5
                sKey(6) = 6
                sKey(7) = 7
                sKey(8) = 8
                sKey(9) = 9
                sKey(10) = 10
                sKey(11) = 11
                sKey(12) = 12
                sKey(13) = 13
                sKey(14) = 14
                sKey(15) = 15
                ' Version 1 is the table's only entry, so it is also the latest file key.
                oKeys(0) = New Key(1, oTS, sKey)
                LatestFileKey = oKeys(0)
            End With
            Return oKeys
        Catch
            Return Nothing
        End Try
    End Function
    Private Function ISettings_List() As String() Implements Velvero.MTMSInterface.ISettings.List
        Return Setting.List
    End Function
    Private Function ISettings_Read(ByVal sSetting As String) As Object Implements Velvero.MTMSInterface.ISettings.Read
        ' Names match case-insensitively; shortname, running, applicationid, stats and buffersize
        ' come from live state, and every other name from Setting.
        Select Case LCase(sSetting)
            Case "shortname" : Return Log.ShortName
            Case "running" : Return bApplicationRunning
            Case "applicationid" : Return ApplicationID
            ' Returns the internal LogWriter's statistics with a 'Log.' prefix, not the counters
            ' in oStats.
            Case "stats" : Return Log.Stats.StatString("Log.")
            Case "buffersize" : Return oBuffer.AllocationUnit
            Case Else
                Return Setting.Read(sSetting)
        End Select
    End Function
    ''' <summary>
    ''' A conversion error, such as a non-numeric mtmsid, makes the write return False; names not
    ''' handled here go to Setting.
    ''' </summary>
    Private Function ISettings_Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements Velvero.MTMSInterface.ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = CBool(oValue)
                    ' Keeps the stored flag, which Name reads, in step with the LogWriter's own
                    ' flag.
                    Log.DebugMode = CBool(oValue)
                Case "monitor"
                    Monitor.TargetMonitor = oValue
                Case "applicationid"
                    ApplicationID = CInt(oValue)
                Case "mtmsid"
                    Log.Write("mtmsid=" & oValue)
                    Setting.MTMSID = CInt(oValue)
                    ' Loads or creates the key file at once, because LoadKeyFile does nothing
                    ' until MTMSID is positive; its result is ignored, so the write returns True
                    ' even when loading fails.
                    LoadKeyFile()
                Case "buffersize"
                    ' Values below 8192 are raised to it, e.g. 4096 becomes 8192 while 16384 stays
                    ' as given.
                    oBuffer.AllocationUnit = Math.Max(8192, CInt(oValue))
                Case Else
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Return False
        End Try
    End Function
    Private Function ISettings_ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements Velvero.MTMSInterface.ISettings.ReadXML
        Return Velvero.ZalveRo.SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function
    Public ReadOnly Property Settings() As Velvero.MTMSInterface.ISettings Implements Velvero.MTMSInterface.ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property Stats() As Velvero.MTMSInterface.IStatBag Implements Velvero.MTMSInterface.IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property
    ''' <summary>
    ''' Opens or creates today's trace file and moves to its end, so a restart on the same day
    ''' appends. The path is TracePath, TracePrefix, the application ID when it is not 1, then
    ''' '_yyyyMMdd.txt'; prefix Trace with ID 3 gives Trace3_yyyyMMdd.txt.
    ''' </summary>
    Private Function CreateNewLogFile() As Boolean
        Try
            ' The stamp is stored before the open, so after a failed open the flush thread does
            ' not try again until the date changes.
            sTraceFileName = Format(Now, "yyyyMMdd")
            If Strings.Right(Setting.TracePath, 1) <> "\" Then
                Setting.TracePath &= "\"
            End If
            Dim sPath As String = Setting.TracePath & Setting.TracePrefix
            If Setting.ApplicationID <> iDefaultApplicationID Then
                sPath &= Setting.ApplicationID
            End If
            sPath &= "_" & sTraceFileName & ".txt"
            ' The previous stream is closed before the new one replaces it.
            If Not oTraceStream Is Nothing Then
                oTraceStream.Close()
            End If
            oTraceStream = New IO.FileStream(sPath, IO.FileMode.OpenOrCreate)
            oTraceStream.Seek(0, IO.SeekOrigin.End)
            Return True
        Catch
            Log.AppError("CreateNewLogFile")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the oldest files matching the trace name pattern one at a time until at most
    ''' MaxFileCount remain; with 90 allowed and 93 present, the three oldest go. It stops early if
    ''' no oldest file is found.
    ''' </summary>
    Private Sub CleanLogFiles()
        Try
            If Setting.MaxFileCount <= 0 Then Exit Sub
            If Strings.Right(Setting.TracePath, 1) <> "\" Then
                Setting.TracePath &= "\"
            End If
            Dim sPath As String = Setting.TracePath & Setting.TracePrefix
            If Setting.ApplicationID <> iDefaultApplicationID Then
                sPath &= Setting.ApplicationID
            End If
            sPath &= "_*.txt"
            Log.Write("CleanLogFiles " & System.AppDomain.CurrentDomain.BaseDirectory)
            While Velvero.ZalveRo.FileMisc.FileCount(sPath, FileAttribute.Normal) > Setting.MaxFileCount
                Dim sFileOnlyName As String = Velvero.ZalveRo.FileMisc.FileFindOldest(sPath, FileAttribute.Normal)
                If sFileOnlyName Is Nothing Then Exit Sub
                Log.Write("Clean Log File " & sFileOnlyName)
                ' FileFindOldest returns only the file name, so the trace directory is put in
                ' front before deleting.
                Kill(Setting.TracePath & sFileOnlyName)
            End While
        Catch
            Log.AppError("CleanLogFiles")
        End Try
    End Sub
    ''' <summary>
    ''' Runs on its own thread started by ServerStart. It waits five seconds, then every
    ''' TraceFlushTimer milliseconds takes all bytes from oBuffer, rolls the trace file on a date
    ''' change, writes and flushes the block and forwards it to clients. An exception in one pass is
    ''' logged and the loop goes on.
    ''' </summary>
    Private Sub Thread_TraceFlush()
        Threading.Thread.Sleep(5000)
        While bApplicationRunning
            Try
                Dim bData() As Byte = oBuffer.Read
                If (Not bData Is Nothing) AndAlso (bData.Length > 0) Then
                    oStats.LogFlush += 1
                    ' Counts allocation units needed beyond the first: 20000 bytes with a unit of
                    ' 8192 gives 19999 \ 8192 = 2.
                    oStats.BufferReallocation += (bData.Length - 1) \ oBuffer.AllocationUnit
                    ' On a date change old files are pruned first and today's file is opened
                    ' after.
                    If sTraceFileName <> Format(Now, "yyyyMMdd") Then
                        If bApplicationRunning Then
                            Call CleanLogFiles()
                        End If
                        Call CreateNewLogFile()
                        Log.Write("New log file created")
                    End If
                    ' Without an open stream the block is counted in TraceMissing and left out of
                    ' the file, yet still sent to clients.
                    If oTraceStream Is Nothing Then
                        oStats.TraceMissing += 1
                    Else
                        oTraceStream.Write(bData, 0, bData.Length)
                        oTraceStream.Flush()
                    End If
                    If bApplicationRunning Then
                        Dim lConnectionID As Long
                        ' Each client gets the same block as command code 2 through
                        ' CommandConnection; no response or a non-zero status removes the client
                        ' from the list and lowers ClientActive.
                        For Each sValue As Object In arrClients
                            lConnectionID = CLng(sValue)
                            Dim oCommand As Velvero.MTMSInterface.MTMSCommand = New Velvero.MTMSInterface.MTMSCommand(2, bData)
                            Dim oResponse As Velvero.MTMSInterface.IMTMSResponse
                            oStats.SendLogToClient += 1
                            RaiseEvent CommandConnection(lConnectionID, 1, oCommand, oResponse)
                            If (oResponse Is Nothing) OrElse (oResponse.Status <> 0) Then
                                oStats.ClientActive -= 1
                                arrClients.Remove(lConnectionID)
                                Log.Write("Remove log client " & lConnectionID)
                            End If
                        Next
                    End If
                End If
            Catch
                Log.AppError("Thread_TraceFlush")
            End Try
            Threading.Thread.Sleep(Setting.TraceFlushTimer)
        End While
    End Sub

    ''' <summary>
    ''' Setting the ID also renames the LogWriter: 1 keeps 'AppLog', 5 gives 'AppLog.5'; the ID also
    ''' enters trace file names.
    ''' </summary>
    Public Property ApplicationID() As Integer Implements Velvero.MTMSInterface.IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal Value As Integer)
            Setting.ApplicationID = Value
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "AppLog." & Setting.ApplicationID
            End If
        End Set
    End Property
    Public ReadOnly Property Name() As String Implements Velvero.MTMSInterface.IApplication.Name
        Get
            If Setting.DebugMode Then
                Return sLongName & " (DebugMode)"
            Else
                Return sLongName
            End If
        End Get
    End Property
    ''' <summary>
    ''' Answers NotAvailable before ServerStart and after ServerStop. Codes 1 to 5 register a
    ''' client, unregister it, write raw text, write a framed log record and write a framed event;
    ''' any other code returns UnknownCommand.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As Velvero.MTMSInterface.IMTMSCommand) As Velvero.MTMSInterface.IMTMSResponse Implements Velvero.MTMSInterface.IApplication.Command
        Try
            If bApplicationRunning = False Then Return Velvero.MTMSInterface.MTMSResponse.Status_NotAvailable
            oStats.Command += 1
            Select Case oCommand.Command
                Case 1 : Return Command1_RegisterLogClient(lConnectionID)
                Case 2 : Return Command2_UnRegisterLogClient(lConnectionID)
                Case 3 : Return Command3_WriteLog(oCommand.Data)
                Case 4 : Return Command4_WriterLogWrite(oCommand.Data)
                Case 5 : Return Command5_WriterEventWrite(oCommand.Data)
                Case Else
                    Log.Write("Unknown command " & oCommand.Command, lConnectionID)
                    oStats.UnknownCommand += 1
                    Return Velvero.MTMSInterface.MTMSResponse.Status_UnknownCommand
            End Select
        Catch
            Log.AppError("Command", lConnectionID)
            Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Registering an ID already present succeeds without adding it again; a new ID fails once
    ''' MaxClientCount clients, 10 by default, are registered.
    ''' </summary>
    Private Function Command1_RegisterLogClient(ByVal lConnectionID As Long) As Velvero.MTMSInterface.IMTMSResponse
        Try
            oStats.RegisterLogClient += 1
            For Each lClient As Long In arrClients
                If lClient = lConnectionID Then
                    Log.Write("Re-Register Log Client", lConnectionID)
                    Return Velvero.MTMSInterface.MTMSResponse.Status_OK
                End If
            Next
            If arrClients.Count >= Setting.MaxClientCount Then
                Log.Write("Client pool full")
                Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
            End If
            arrClients.Add(lConnectionID)
            oStats.ClientActive += 1
            Log.Write("Register Log Client", lConnectionID)
            Return Velvero.MTMSInterface.MTMSResponse.Status_OK
        Catch
            Log.AppError("Command1_RegisterLogClient", lConnectionID)
            Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Returns FAILED for an ID that is not in the client list.
    ''' </summary>
    Private Function Command2_UnRegisterLogClient(ByVal lConnectionID As Long) As Velvero.MTMSInterface.IMTMSResponse
        Try
            oStats.UnRegisterLogClient += 1
            Log.Write("UnRegister Log Client", lConnectionID)
            If arrClients.Remove(lConnectionID) Then
                Return Velvero.MTMSInterface.MTMSResponse.Status_OK
            Else
                Log.Write("UnRegister Log Client Failed", lConnectionID)
                Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
            End If
        Catch
            Log.AppError("Command2_UnRegisterLogClient", lConnectionID)
            Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' The data is decoded to text and written through the internal LogWriter as it is.
    ''' </summary>
    Private Function Command3_WriteLog(ByVal oData() As Byte) As Velvero.MTMSInterface.IMTMSResponse
        Try
            Log.Debug("Command3_WriteLog")
            Log.Write(Velvero.ZalveRo.GeneralConvert.Bytes2String(oData))
            Return Velvero.MTMSInterface.MTMSResponse.Status_OK
        Catch
            Log.AppError("Command3_WriteLog")
            Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Expects a frame of format version (short, must be 1), MTMSID (int), sender and message
    ''' (variable-length strings) and connection ID (long); data shorter than 18 bytes or another
    ''' version returns InvalidParameter.
    ''' </summary>
    Private Function Command4_WriterLogWrite(ByVal oData() As Byte) As Velvero.MTMSInterface.IMTMSResponse
        Try
            oStats.WriterLogWrite += 1
            Log.Debug("Command4_WriterLogWrite")
            If (oData Is Nothing) OrElse (oData.Length < 18) Then Return Velvero.MTMSInterface.MTMSResponse.Status_InvalidParameter
            Dim oByteArray As New Velvero.ZalveRo.ByteArray(oData)
            Dim i As Integer = 0
            If oByteArray.ValueShort(i, True) <> 1 Then Return Velvero.MTMSInterface.MTMSResponse.Status_InvalidParameter
            Dim iMTMSID As Integer = oByteArray.ValueInt(i, True)
            Dim sSender As String = oByteArray.ValueVarString(i, True)
            Dim sMessage As String = oByteArray.ValueVarString(i, True)
            Dim lConnectionID As Long = oByteArray.ValueLong(i, True)
            ' Records from another MTMSID get that ID in front, e.g. ID 7 on a server set to 5
            ' gives '7: text'.
            If iMTMSID <> Setting.MTMSID Then
                sMessage = iMTMSID & ": " & sMessage
            End If
            If Write(sSender, sMessage, lConnectionID) = False Then Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
            Return Velvero.MTMSInterface.MTMSResponse.Status_OK
        Catch
            Log.AppError("Command4_WriterLogWrite")
            Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Same frame as command 4 with a four-byte event type integer after the MTMSID, which is why
    ''' the minimum length is four bytes larger at 22.
    ''' </summary>
    Private Function Command5_WriterEventWrite(ByVal oData() As Byte) As Velvero.MTMSInterface.IMTMSResponse
        Try
            oStats.WriterEventWrite += 1
            Log.Debug("Command5_WriterEventWrite")
            If (oData Is Nothing) OrElse (oData.Length < 22) Then Return Velvero.MTMSInterface.MTMSResponse.Status_InvalidParameter
            Dim oByteArray As New Velvero.ZalveRo.ByteArray(oData)
            Dim i As Integer = 0
            If oByteArray.ValueShort(i, True) <> 1 Then Return Velvero.MTMSInterface.MTMSResponse.Status_InvalidParameter
            Dim iMTMSID As Integer = oByteArray.ValueInt(i, True)
            ' Any integer is accepted; a value that is not one of the known types reaches the
            ' monitor as Critical through Event2Monitor.
            Dim oType As System.Diagnostics.EventLogEntryType = CType(oByteArray.ValueInt(i, True), System.Diagnostics.EventLogEntryType)
            Dim sSender As String = oByteArray.ValueVarString(i, True)
            Dim sMessage As String = oByteArray.ValueVarString(i, True)
            Dim lConnectionID As Long = oByteArray.ValueLong(i, True)
            If iMTMSID <> Setting.MTMSID Then
                sMessage = iMTMSID & ": " & sMessage
            End If
            If WriteEvent(oType, sSender, sMessage, lConnectionID) = False Then Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
            Return Velvero.MTMSInterface.MTMSResponse.Status_OK
        Catch
            Log.AppError("Command5_WriterEventWrite")
            Return Velvero.MTMSInterface.MTMSResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Drops a closing connection from the log clients so the flush thread stops sending to it.
    ''' </summary>
    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements Velvero.MTMSInterface.IApplication.NotifyConnectionClose
        arrClients.Remove(lConnectionID)
        Exit Sub
    End Sub

    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements Velvero.MTMSInterface.IApplication.AddClient
        Exit Function
    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements Velvero.MTMSInterface.IApplication.NotifyConnectionOpen
        Exit Sub
    End Sub
    ''' <summary>
    ''' Loads keys on every call, even when already running. On the first start it opens today's
    ''' trace file before starting the flush thread, so the first pass has a stream, then prunes old
    ''' files. A repeat call returns True without starting a second thread.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements Velvero.MTMSInterface.IApplication.ServerStart
        Try
            Call LoadKeyFile()
            If bApplicationRunning Then Return True
            bApplicationRunning = True
            Call CreateNewLogFile()
            oThread_TraceFlush = New System.Threading.Thread(AddressOf Thread_TraceFlush)
            oThread_TraceFlush.Start()
            Log.Write("Start " & Name)
            Call CleanLogFiles()
            Return True
        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the running flag so the flush thread's loop ends, then writes whatever is left in
    ''' oBuffer straight to the trace file and closes it; lines written after this stay in the
    ''' buffer.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements Velvero.MTMSInterface.IApplication.ServerStop
        Try
            Log.Write("Stop " & Name)
            bApplicationRunning = False
            Dim bData() As Byte = oBuffer.Read
            If (Not bData Is Nothing) AndAlso (bData.Length > 0) Then
                oTraceStream.Write(bData, 0, bData.Length)
                oTraceStream.Flush()
            End If
            oTraceStream.Close()
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lets the pipeline ask this input to disconnect by raising the Disconnect event.
    ''' </summary>
    Private Sub IPipeInput_DisconnectMe() Implements Velvero.MTMSInterface.IPipeInput.DisconnectMe
        RaiseEvent IPipeInput_Disconnect()
    End Sub
    Private ReadOnly Property IPipeInput_Name() As String Implements Velvero.MTMSInterface.IPipeInput.Name
        Get
            Return "Log"
        End Get
    End Property
    Private Property IPipeInput_LongName() As String Implements Velvero.MTMSInterface.IPipeInput.LongName
        Get
            Return PipeLongName
        End Get
        Set(ByVal Value As String)
            PipeLongName = Value
        End Set
    End Property
    ''' <summary>
    ''' Supplies an empty item for the two supported names, Log and Event; any other name, or an
    ''' exception, gives Nothing.
    ''' </summary>
    Private Function IPipeInput_Read(ByVal sItemName As String) As Velvero.MTMSInterface.IPipeItem Implements Velvero.MTMSInterface.IPipeInput.Read
        Try
            Select Case sItemName
                Case "Log" : Return New Velvero.MTMS.Pipeline.PipeItem("Log")
                Case "Event" : Return New Velvero.MTMS.Pipeline.PipeItem("Event")
            End Select
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Routes by item name to the Log or Event handler; other names answer
    ''' TransferNameNotSupported.
    ''' </summary>
    Private Function IPipeInput_Transfer(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Velvero.MTMSInterface.IPipeItem Implements Velvero.MTMSInterface.IPipeInput.Transfer
        Try
            Select Case oItem.Name
                Case "Log" : Return IPipeInput_Log(oItem)
                Case "Event" : Return IPipeInput_Event(oItem)
            End Select
            Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferNameNotSupported)
        Catch
            Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMainLoop)
        End Try
    End Function
    ''' <summary>
    ''' Message and Source are required, and a missing one answers with the missing-parameter
    ''' status. Secure set to True encrypts the message before writing. ConnectionID, when present,
    ''' picks the overload that adds it after the source.
    ''' </summary>
    Private Function IPipeInput_Log(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Velvero.MTMSInterface.IPipeItem
        Try
            Dim bEncrypt As Boolean
            Dim sMessage As String
            Dim sSource As String
            Dim lConnectionID As Long
            If oItem.ValueRead("Message", sMessage) = False Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMissingNameValueParameter, "Missing")
            If oItem.ValueRead("Source", sSource) = False Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMissingNameValueParameter, "Source")
            If oItem.ValueRead("Secure", bEncrypt) Then
                If bEncrypt Then sMessage = EncryptLogMessage(sMessage)
            End If
            If oItem.ValueRead("ConnectionID", lConnectionID) = False Then
                If Write(sMessage, sSource) Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferSuccess)
                Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferFailed)
            Else
                If Write(sMessage, sSource, lConnectionID) Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferSuccess)
                Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferFailed)
            End If
        Catch
            Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMainLoop)
        End Try
    End Function
    ''' <summary>
    ''' Like the Log handler but with a required EventType; the write goes through WriteEvent, so it
    ''' also reaches the event log and the monitor.
    ''' </summary>
    Private Function IPipeInput_Event(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Velvero.MTMSInterface.IPipeItem
        Try
            Dim bEncrypt As Boolean
            Dim eType As System.Diagnostics.EventLogEntryType
            Dim sMessage As String
            Dim sSource As String
            Dim lConnectionID As Long
            If oItem.ValueRead("EventType", eType) = False Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMissingNameValueParameter, "Type")
            If oItem.ValueRead("Message", sMessage) = False Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMissingNameValueParameter, "Missing")
            If oItem.ValueRead("Source", sSource) = False Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMissingNameValueParameter, "Source")
            If oItem.ValueRead("Secure", bEncrypt) Then
                If bEncrypt Then sMessage = EncryptLogMessage(sMessage)
            End If
            If oItem.ValueRead("ConnectionID", lConnectionID) = False Then
                If WriteEvent(eType, sMessage, sSource) Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferSuccess)
                Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferFailed)
            Else
                If WriteEvent(eType, sMessage, sSource, lConnectionID) Then Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferSuccess)
                Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferFailed)
            End If
        Catch
            Return oItem.Response(PipeLongName, Velvero.MTMSInterface.PipeStatus.TransferExceptionMainLoop)
        End Try
    End Function
    Private Function IPipeInput_Write(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Boolean Implements Velvero.MTMSInterface.IPipeInput.Write
        ' Reports success when the transfer's response status is above zero.
        Return CBool(Me.IPipeInput_Transfer(oItem).Status > 0)
    End Function
End Class
