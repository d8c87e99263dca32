' Runs SQL Server administration and schema upkeep against the connection string in
' CurrentDatabase: finding the listening port, creating logins and users, reseeding identities,
' backing up, restoring and copying databases, and bringing tables in line with column
' definitions. Most methods open their own SqlConnection from that shared string, so it must be
' set before any of them is called. Sending a backup runs on a BackgroundWorker. SendBackupAsync
' sets the shared busy flag and starts SendBackup, which streams the server-side backup file into
' a temp file, zips it and uploads it by FTP or mails it. SendBackupArguments relays progress,
' reports the outcome and clears the flag when the worker ends.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports C1.C1Zip
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Public Class Database
    ''' <summary>
    ''' Connection string read by nearly every method here; it is only changed through the
    ''' CurrentDatabase property.
    ''' </summary>
    Private Shared mCurrentDatabase As String
    ''' <summary>
    ''' Set by SendBackupAsync and cleared by SendBackupArguments.RunWorkerCompleted, so only one
    ''' backup send can be in progress at a time.
    ''' </summary>
    Private Shared mTransferringBackup As Boolean
    ''' <summary>
    ''' Collects the outcome of SmtpClient.SendAsync so the worker thread can poll Finished in a
    ''' sleep loop and still react to cancellation.
    ''' </summary>
    Private Class EmailAsyncReporter
        Public Finished As Boolean
        Public Cancelled As Boolean
        Public Ex As Exception
        Public Sub SendCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
            If e.Cancelled Then
                Cancelled = True
            ElseIf e.Error IsNot Nothing Then
                Ex = e.Error
            End If
            ' Finished is set in every case, including errors and cancellation, so the polling
            ' loop in SendBackup always ends.
            Finished = True
        End Sub
    End Class
    ''' <summary>
    ''' Forwards C1Zip compression progress to the BackgroundWorker and passes a user cancellation
    ''' back to the zip operation.
    ''' </summary>
    Private Class ZipProgressReporter
        Public worker As BackgroundWorker
        Public Sub UpdateZipStatus(ByVal sender As Object, ByVal e As C1.C1Zip.ZipProgressEventArgs)
            If worker IsNot Nothing Then
                ' Percentage is position divided by file length times 100. For example, 30 MB done
                ' of 120 MB reports 25. The size is shown in megabytes by dividing bytes by
                ' 1024^2.
                worker.ReportProgress(e.PositionLong / e.FileLengthLong * 100, _
                "Pakker backupdata..." & (e.FileLengthLong / 1024 ^ 2).ToString("0.0") & "Mb")
                ' Setting e.Cancel asks the zip library to stop compressing once the user has
                ' requested cancellation.
                If worker.CancellationPending Then e.Cancel = True
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Returns the first port parsed from a line like "Server is listening on [ 'any' &lt;ipv4&gt;
    ''' 1433]." in the current error log. It returns 0 when no such line is found or when anything
    ''' fails, because every exception is swallowed.
    ''' </summary>
    Public Shared Function TryGetPort() As Integer
        Dim Port As Integer = 0
        Try
            Using Con As New SqlConnection(CurrentDatabase)
                Dim Cmd As SqlCommand = Con.CreateCommand
                Cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
                Dim Version2008 As Boolean
                Con.Open()
                Dim x As SqlDataReader
                Dim Current As Version
                Try
                    ' A productversion that cannot be parsed becomes 0.0, which sends the code
                    ' down the single-quote branch below.
                    Current = New Version(CType(Cmd.ExecuteScalar, String))
                Catch ex As Exception
                    Current = New Version(0, 0)
                End Try
                ' Major versions below 11 get the search strings in single quotes; later versions
                ' get them in double quotes. The log query is otherwise identical.
                If Current.Major < 11 Then Version2008 = True

                If Version2008 Then
                    ' Arguments are log 0 (the current log), log type 1, two search strings that
                    ' must both appear in the text, no start or end time, and ascending order.
                    Cmd.CommandText = "xp_readerrorlog 0,1, 'Server is listening on', 'any', null, null, 'Asc'"
                Else
                    Cmd.CommandText = "xp_readerrorlog 0,1, ""Server is listening on"", ""any"", null, null, ""Asc"""
                End If
                x = Cmd.ExecuteReader

                Dim s As String
                Dim Match As Match
                Do While x.Read
                    ' Column 2 of the xp_readerrorlog result holds the message text.
                    If Not x.IsDBNull(2) Then
                        s = x.GetString(2)
                        ' Group 1 captures the digits after <ipv4>, so "... <ipv4> 1433]." yields
                        ' "1433". The final dot matches any character.
                        Match = Regex.Match(s, "Server is listening on \[ 'any' <ipv4> ([\d]*)\].")
                        If Match.Success Then
                            ' The capture may be empty because the digit class allows zero
                            ' matches. TryParse then fails and leaves Port at 0, and the search
                            ' goes on with the next row.
                            If Integer.TryParse(Match.Groups(1).Value, Port) Then
                                Exit Do
                            End If
                        End If
                    End If
                Loop
                x.Close()
                Con.Close()
            End Using
        Catch ex As Exception
        End Try
        Return Port
    End Function

    ''' <summary>
    ''' Makes sure a server login and a database user with this name exist, then adds the user to
    ''' db_datareader. It returns an empty string on success or the exception message on failure. An
    ''' existing login is left as it is, so its password is not changed.
    ''' </summary>
    Public Shared Function AddReadUser(ByVal Name As String, ByVal Password As String) As String
        Try
            Using Con As New SqlConnection(CurrentDatabase)
                Dim Version2005 As Boolean
                Dim Cmd As SqlCommand = Con.CreateCommand
                Cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
                Con.Open()
                Dim Current As Version
                Try
                    Current = New Version(CType(Cmd.ExecuteScalar, String))
                Catch ex As Exception
                    Current = New Version(0, 0)
                End Try
                ' Major versions below 9 use the older system procedures. Newer versions build
                ' CREATE LOGIN and CREATE USER as dynamic SQL.
                If Current.Major < 9 Then Version2005 = True
                ' Both parameters are added once and reused by every later CommandText on this
                ' command.
                Cmd.Parameters.AddWithValue("Name", Name)
                Cmd.Parameters.AddWithValue("Password", Password)

                Cmd.CommandText = "Select count(name) from master.dbo.syslogins where Name=@Name"
                ' ExecuteScalar returns the count as Object, and it is compared with 0 through
                ' late binding.
                If Cmd.ExecuteScalar() = 0 Then
                    If Version2005 Then
                        Cmd.CommandText = "exec master..sp_addlogin @Name, @Password"
                    Else
                        ' These DDL statements take names and literals rather than variables, so
                        ' the name goes through quotename and single quotes in the password are
                        ' doubled before the text is executed.
                        Cmd.CommandText = "declare @sql nvarchar(max); set @sql = N'Create login ' + quotename(@Name) + N' with password=''' + replace(@Password, N'''', N'''''') + N''''; exec(@sql)"
                    End If
                    Cmd.ExecuteNonQuery()
                End If
                ' sysusers without a prefix refers to the database named in the connection string,
                ' while syslogins above is read from master.
                Cmd.CommandText = "Select count(name) from sysusers where Name=@Name"
                If Cmd.ExecuteScalar() = 0 Then
                    If Version2005 Then
                        Cmd.CommandText = "exec sp_grantdbaccess @Name"
                    Else
                        Cmd.CommandText = "declare @sql nvarchar(max); set @sql = N'Create user ' + quotename(@Name) + N' for login ' + quotename(@Name); exec(@sql)"
                    End If
                    Cmd.ExecuteNonQuery()
                Else
                    ' An existing user is remapped to the login of the same name with update_one.
                    ' This relinks a user whose login link no longer matches, as can happen after
                    ' a restore.
                    Cmd.CommandText = "exec SP_CHANGE_USERS_LOGIN 'update_one', @Name, @Name"
                    Cmd.ExecuteNonQuery()
                End If
                Cmd.CommandText = "exec sp_addrolemember 'db_datareader', @Name"
                Cmd.ExecuteNonQuery()
                Con.Close()
            End Using
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Works the same way as AddReadUser, but the user gets both db_datareader and db_datawriter.
    ''' It returns an empty string or the error message.
    ''' </summary>
    Public Shared Function AddDbUser(ByVal Name As String, ByVal Password As String) As String
        Try
            Using Con As New SqlConnection(CurrentDatabase)
                Dim Version2005 As Boolean
                Dim Cmd As SqlCommand = Con.CreateCommand
                Cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
                Con.Open()
                Dim Current As Version
                Try
                    Current = New Version(CType(Cmd.ExecuteScalar, String))
                Catch ex As Exception
                    Current = New Version(0, 0)
                End Try
                If Current.Major < 9 Then Version2005 = True
                Cmd.Parameters.AddWithValue("Name", Name)
                Cmd.Parameters.AddWithValue("Password", Password)

                Cmd.CommandText = "Select count(name) from master.dbo.syslogins where Name=@Name"
                If Cmd.ExecuteScalar() = 0 Then
                    If Version2005 Then
                        Cmd.CommandText = "exec master..sp_addlogin @Name, @Password"
                    Else
                        Cmd.CommandText = "declare @sql nvarchar(max); set @sql = N'Create login ' + quotename(@Name) + N' with password=''' + replace(@Password, N'''', N'''''') + N''''; exec(@sql)"
                    End If
                    Cmd.ExecuteNonQuery()
                End If
                Cmd.CommandText = "Select count(name) from sysusers where Name=@Name"
                If Cmd.ExecuteScalar() = 0 Then
                    If Version2005 Then
                        Cmd.CommandText = "exec sp_grantdbaccess @Name"
                    Else
                        Cmd.CommandText = "declare @sql nvarchar(max); set @sql = N'Create user ' + quotename(@Name) + N' for login ' + quotename(@Name); exec(@sql)"
                    End If
                    Cmd.ExecuteNonQuery()
                Else
                    Cmd.CommandText = "exec SP_CHANGE_USERS_LOGIN 'update_one', @Name, @Name"
                    Cmd.ExecuteNonQuery()
                End If
                ' Both role grants run in one batch through the same @Name parameter.
                Cmd.CommandText = "exec sp_addrolemember 'db_datareader', @Name;exec sp_addrolemember 'db_datawriter', @Name"
                Cmd.ExecuteNonQuery()
                Con.Close()
            End Using
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reseeds the table's identity to NewNumber only when NewNumber is not below the current
    ''' highest identity value. For example, with a maximum of 250, a NewNumber of 200 returns False
    ''' and 300 reseeds. When rows exist, the next insert then receives 301. An empty table yields 1
    ''' through isnull, so any NewNumber of 1 or more is accepted.
    ''' </summary>
    Public Shared Function NewIdentityNo(ByVal Table As String, ByVal NewNumber As Integer) As Boolean
        Dim c As New SqlConnection(CurrentDatabase)
        Dim m As Integer
        Dim Cmd As SqlCommand = c.CreateCommand
        Cmd.Parameters.AddWithValue("Table", Table)
        Cmd.Parameters.AddWithValue("NewNumber", NewNumber)
        ' Table names cannot be parameters, so the name is concatenated here. IDENTITYCOL refers
        ' to the table's identity column whatever it is called. The @Table parameter is only used
        ' by the DBCC call below.
        Cmd.CommandText = "select isnull(max(IDENTITYCOL),1) from " & Table
        c.Open()
        m = CInt(Cmd.ExecuteScalar)
        If NewNumber < m Then
            c.Close()
            Return False
        End If
        ' Returns False if DBCC fails, for example when the table has no identity column.
        Cmd.CommandText = "dbcc checkident (@table, reseed, @NewNumber)"
        Try
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            c.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "server~database", with every backslash in the server or instance name turned into
    ''' ~. For example, HOST\INST and Db1 become "HOST~INST~Db1". It returns an empty string if the
    ''' query cannot run or returns no row.
    ''' </summary>
    Public Shared Function GetDatabaseName() As String
        Dim Output As String = String.Empty
        Using Con As New SqlConnection(CurrentDatabase)
            Dim Cmd As SqlCommand = Con.CreateCommand
            Cmd.CommandText = "select serverproperty('ServerName'), db_name()"
            Con.Open()
            Dim x As SqlDataReader
            Try
                x = Cmd.ExecuteReader
            Catch ex As Exception
                Con.Close()
                Return String.Empty
            End Try
            Try
                If x.HasRows Then
                    x.Read()
                    ' A null in either column makes GetString throw; that exception is swallowed
                    ' and Output stays empty.
                    Output = x.GetString(0).Replace("\", "~") & "~" & x.GetString(1)
                End If
            Catch ex As Exception
            End Try
            x.Close()
            Con.Close()
        End Using
        Return Output
    End Function
    ''' <summary>
    ''' Writes a full backup of the database named in the connection string to FileName. The path is
    ''' resolved on the SQL Server machine, not the client. WITH INIT overwrites earlier backup sets
    ''' in that file. It returns an empty string or the error message.
    ''' </summary>
    Public Shared Function BackupDatabaseToDisk(ByVal FileName As String) As String
        Dim Con As New SqlConnection(CurrentDatabase)
        Dim Cmd As SqlCommand = Con.CreateCommand
        ' Allows up to 600 seconds, because backups of large databases outlast the default command
        ' timeout.
        Cmd.CommandTimeout = 600
        Cmd.Parameters.AddWithValue("FileName", FileName)
        Cmd.CommandText = "Backup database " & get_DataBaseName(CurrentDatabase) & " to disk=@FileName with init"
        Try
            Con.Open()

            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Return ex.Message
        Finally
            Con.Close()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Lets callers check whether a send is already running before calling SendBackupAsync, which
    ''' throws in that case.
    ''' </summary>
    Public Shared ReadOnly Property TransferringBackup() As Boolean
        Get
            Return mTransferringBackup
        End Get
    End Property
    ''' <summary>
    ''' Carries the send settings and callbacks to the worker through e.Argument. Its two handlers
    ''' are attached to the worker's ProgressChanged and RunWorkerCompleted events, which
    ''' BackgroundWorker raises on the thread that started the worker when that thread has a
    ''' synchronization context.
    ''' </summary>
    Private Class SendBackupArguments
        Public Property LicenceNo As String
        Public Property LicenceName As String
        Public Property FileName As String
        Public Property BackupEmail As String
        Public Property FTPAddress As String
        Public Property FTPPort As Integer
        Public Property FTPCatalog As String
        Public Property FTPUser As String
        Public Property FTPPassword As String
        Public Property SMTPServer As String
        Public Property SMTPPort As Integer
        Public Property SMTPUser As String
        Public Property SMTPPassword As String
        Public Property SMTPSender As String
        Public Property SMTPSSL As Boolean
        Public Property Status As SendBackupAsyncStatusChangedDelegate
        Public Property Result As SendBackupAsyncResultDelegate
        Public Sub ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
            If Status IsNot Nothing Then
                Dim w As BackgroundWorker = sender
                ' Cancel starts as the current pending state and is passed ByRef. The status
                ' callback sets it to True to request a stop, and CancelAsync is called only when
                ' the request is new.
                Dim Cancel As Boolean = w.CancellationPending
                Status.Invoke(e.UserState, e.ProgressPercentage, Cancel)
                If Cancel AndAlso Not w.CancellationPending Then w.CancelAsync()
            End If
        End Sub
        Public Sub RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
            ' The busy flag is cleared first, so a new send is allowed even if the notification
            ' mail below fails.
            mTransferringBackup = False
            'Sends a message regarding the result of the backup job
            Dim smtp As New System.Net.Mail.SmtpClient(SMTPServer, SMTPPort)
            smtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            smtp.EnableSsl = SMTPSSL
            ' Credentials are only attached when an SMTP user is given; otherwise the mail is sent
            ' without them.
            If SMTPUser <> String.Empty Then smtp.Credentials = New NetworkCredential(SMTPUser, SMTPPassword)
            ' Three outcomes follow: cancelled, completed without exception, and failed. Each
            ' sends a notice mail, ignores mail errors, and then calls Result. e.Result is only
            ' read in the middle branch, because RunWorkerCompletedEventArgs.Result throws when
            ' Error is set or the run was cancelled.
            If e.Cancelled Then
                Try
                    smtp.Send(SMTPSender, BackupEmail, "Backup avbrutt (" & LicenceNo & " " & LicenceName & ")", "Sending av backup ble avbrutt av bruker...")
                Catch ex As Exception
                End Try
                If Result IsNot Nothing Then Result.Invoke(False, "Avbrutt")
            ElseIf e.Error Is Nothing Then
                Try
                    ' A success notice is only mailed after an FTP upload. In the e-mail path the
                    ' backup itself was already sent to BackupEmail.
                    If FTPAddress <> String.Empty Then
                        smtp.Send(SMTPSender, BackupEmail, "Backup OK (" & LicenceNo & " " & LicenceName & ")", e.Result)
                    End If
                Catch ex As Exception
                End Try
                If Result IsNot Nothing Then Result.Invoke(True, e.Result)
            Else
                Try
                    smtp.Send(SMTPSender, BackupEmail, "Backup feilet! (" & LicenceNo & " " & LicenceName & ")", e.Error.Message)
                Catch ex As Exception
                End Try
                If Result IsNot Nothing Then Result.Invoke(False, e.Error.Message)
            End If
            smtp = Nothing
        End Sub
    End Class
    ''' <summary>
    ''' Starts the backup send on a BackgroundWorker and returns immediately. Progress arrives
    ''' through StatusChanged and the final outcome through Result. It throws WarningException if a
    ''' send is already running.
    ''' </summary>
    Public Shared Sub SendBackupAsync(ByVal LicenceNo As String, ByVal LicenceName As String, ByVal FileName As String, _
    ByVal BackupEmail As String, ByVal FTPAddress As String, ByVal FTPPort As Integer, _
    ByVal FTPCatalog As String, ByVal FTPUser As String, ByVal FTPPassword As String, _
    ByVal SMTPServer As String, ByVal SMTPPort As Integer, ByVal SMTPUser As String, _
    ByVal SMTPPassword As String, ByVal SMTPSender As String, ByVal SmtpSSl As Boolean, _
    ByVal StatusChanged As SendBackupAsyncStatusChangedDelegate, ByVal Result As SendBackupAsyncResultDelegate)
        If mTransferringBackup Then Throw New WarningException("Kan ikke sende backup. En backup er allerede på vei")
        ' The flag is set before the worker starts, so a second call made right away is also
        ' rejected.
        mTransferringBackup = True

        Dim bw As New BackgroundWorker
        ' SendBackup is shared and gets its settings only from e.Argument. The event handlers are
        ' attached before RunWorkerAsync, so no progress or completion event is missed.
        AddHandler bw.DoWork, AddressOf SendBackup
        bw.WorkerReportsProgress = True
        bw.WorkerSupportsCancellation = True
        Dim Args As New SendBackupArguments
        AddHandler bw.ProgressChanged, AddressOf Args.ProgressChanged
        AddHandler bw.RunWorkerCompleted, AddressOf Args.RunWorkerCompleted
        Args.LicenceNo = LicenceNo
        Args.LicenceName = LicenceName
        Args.FileName = FileName
        Args.BackupEmail = BackupEmail
        Args.FTPAddress = FTPAddress
        Args.FTPCatalog = FTPCatalog
        Args.FTPPassword = FTPPassword
        Args.FTPPort = FTPPort
        Args.FTPUser = FTPUser
        Args.SMTPPassword = SMTPPassword
        Args.SMTPPort = SMTPPort
        Args.SMTPSender = SMTPSender
        Args.SMTPServer = SMTPServer
        Args.SMTPUser = SMTPUser
        Args.SMTPSSL = SmtpSSl
        Args.Status = StatusChanged
        Args.Result = Result
        bw.RunWorkerAsync(Args)
    End Sub


    ''' <summary>
    ''' Worker body. When a backup e-mail address is given, it reads the backup file from the SQL
    ''' Server machine, zips it, and uploads it by FTP if an FTP address is set or mails it
    ''' otherwise. The text put in e.Result reaches RunWorkerCompleted. A thrown exception becomes
    ''' e.Error there, and setting e.Cancel marks the run as cancelled.
    ''' </summary>
    Private Shared Sub SendBackup(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim Args As SendBackupArguments = e.Argument
        If Args.BackupEmail <> String.Empty Then
            Dim w As BackgroundWorker = sender
            Dim Con As New SqlConnection(CurrentDatabase)
            Dim Cmd As SqlCommand = Con.CreateCommand
            Cmd.CommandTimeout = 600
            Dim Reader As SqlDataReader
            Dim total As Long
            Dim startOffset As Long
            Dim bytesRead As Long
            Dim chunkSize As Integer
            Dim buffer As Byte()

            ' Each ReportProgress call raises SendBackupArguments.ProgressChanged, which calls the
            ' caller's status delegate.
            w.ReportProgress(0, "Leser backupfil fra disk på SQL server...")
            Cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
            Con.Open()
            Dim Current As Version
            Try
                Current = New Version(CType(Cmd.ExecuteScalar, String))
            Catch ex As Exception
                Current = New Version(0, 0)
            End Try
            ' Reading the file through OPENROWSET BULK needs server major version 9 or later. The
            ' thrown WarningException becomes e.Error, so the caller receives a failure with this
            ' message.
            If Current.Major < 9 Then
                Con.Close()
                Throw New WarningException("Du må oppgradere din SQL server for å benytte sending av backup." & vbNewLine & vbNewLine & "Henting av data fra SQL til klient fungerer på SQL Server 2005 og høyere.")
            End If

            Cmd.Parameters.AddWithValue("FileName", Args.FileName)
            ' OPENROWSET BULK needs a literal path, so the statement is built as dynamic SQL with
            ' single quotes in the file name doubled. SINGLE_BLOB returns the whole file as one
            ' binary column in one row, read by the SQL Server service on its own machine.
            Cmd.CommandText = "declare @sql nvarchar(max); set @sql = N'Select * from OPENROWSET(BULK N''' + replace(@FileName, N'''', N'''''') + N''', SINGLE_BLOB) as bck'; exec(@sql)"
            ' GetTempFileName creates an empty file, so opening it in Append mode starts writing
            ' at byte 0.
            Dim TempFile As String = Path.GetTempFileName

            Dim Stream As New FileStream(TempFile, FileMode.Append)
            Dim Writer As New BinaryWriter(Stream)
            ' SequentialAccess streams the blob instead of loading it into memory; offsets passed
            ' to GetBytes must therefore only move forward.
            Reader = Cmd.ExecuteReader(CommandBehavior.SequentialAccess)
            chunkSize = 1000
            buffer = New Byte(chunkSize - 1) {}

            'Reads from the database
            Do While Reader.Read()
                'Get the total size
                total = Reader.GetBytes(0, 0, Nothing, 0, 0)

                'Retrieve first data chunk (if any)
                bytesRead = Reader.GetBytes(0, startOffset, buffer, 0, chunkSize)

                'Check for more data
                Do While bytesRead = chunkSize
                    ' Writing the whole buffer is correct here because this loop only runs after a
                    ' full 1000-byte chunk. For a 2500-byte file, chunks at offsets 0 and 1000 are
                    ' written in this loop, and the last 500 bytes are written after it using
                    ' bytesRead.
                    Writer.Write(buffer)
                    Writer.Flush()
                    startOffset += bytesRead
                    ' Progress is the share of the blob received. For example, 1000 of 2500 bytes
                    ' reports 40.
                    w.ReportProgress(startOffset / total * 100, "Mottar backupdata fra SQL server... " & (total / (1024 ^ 2)).ToString("0.0") & "Mb")
                    ' On cancellation the reader, connection and file are closed before e.Cancel
                    ' is set and the worker returns.
                    If w.CancellationPending Then
                        Writer.Close()
                        Stream.Close()
                        Reader.Close()
                        Con.Close()
                        e.Cancel = True
                        Exit Sub
                    End If
                    'Read the next data chunk (if any)
                    bytesRead = Reader.GetBytes(0, startOffset, buffer, 0, chunkSize)
                Loop
                'Write any leftover data (this happens when we have reached the end of the chunks)
                Writer.Write(buffer, 0, bytesRead)
                Writer.Flush()
                'Close write stream
                Writer.Close()
                ' The writer and file are closed inside the row loop; SINGLE_BLOB yields a single
                ' row.
                Stream.Close()
            Loop

            'Release the reader and connection
            Reader.Close()
            Con.Close()

            ' total stays 0 when OPENROWSET returned no row or an empty file, so a missing file is
            ' reported here after the connection is closed.
            If total = 0 Then Throw New WarningException("Fant ikke " & Args.FileName & " på sql serveren")

            'Packs the data
            w.ReportProgress(0, "Pakker backupdata..." & (total / (1024 ^ 2)).ToString("0.0") & "Mb")
            ' The zip takes the backup's file name with a .zip extension and sits in the temp
            ' folder. For example, D:\Bak\Db1.bak becomes Db1.zip there.
            Dim ZipFile As String = Path.Combine(Path.GetTempPath, Path.ChangeExtension(Path.GetFileName(Args.FileName), ".zip"))
            Dim Zip As New C1ZipFile(ZipFile, True)
            Zip.CompressionLevel = CompressionLevelEnum.BestSpeed
            Dim zpr As New ZipProgressReporter
            zpr.worker = w
            AddHandler Zip.Progress, AddressOf zpr.UpdateZipStatus
            ' The temp file is stored under the original backup file name, so unzipping gives back
            ' Db1.bak rather than the random temp name.
            Zip.Entries.Add(TempFile, Path.GetFileName(Args.FileName))
            Zip.Comment = "Backup av GaldeRel lisens " & Args.LicenceNo & " - " & Args.LicenceName
            ' The archive is finished when Close is called, and compression progress stops being
            ' reported.
            Zip.Close()
            Zip = Nothing
            zpr = Nothing


            'Sends the file
            If w.CancellationPending Then
                ' A cancellation requested during zipping is honoured here, before any upload or
                ' mail starts.
                e.Cancel = True
            ElseIf Args.FTPAddress <> String.Empty Then
                w.ReportProgress(0, "Laster opp backup til FTP... ")

                ' Filename is the final name on the FTP server. TempFilename puts the machine name
                ' and session id in front of .zip. For example, Db1.bak on PC1 in session 2
                ' becomes Db1.PC12.zip. Uploading under that name and renaming afterwards leaves
                ' the previous backup in place until the new upload is complete.
                Dim Filename As String = Path.ChangeExtension(Path.GetFileName(Args.FileName), ".zip")
                Dim TempFilename As String = Path.ChangeExtension(Path.GetFileName(Args.FileName), My.Computer.Name & Process.GetCurrentProcess.SessionId & ".zip")
                Dim FS As New FileStream(ZipFile, FileMode.Open)
                Dim FtpClient As New Ftp
                FtpClient.Server = Args.FTPAddress
                ' The catalog is added to the server address as a path, so the file names below
                ' are relative to that folder.
                If Args.FTPCatalog <> String.Empty Then FtpClient.Server &= "/" & Args.FTPCatalog
                FtpClient.User = Args.FTPUser
                FtpClient.Password = Args.FTPPassword
                FtpClient.Port = Args.FTPPort

                'creates the buffer and reads it to the stream
                Dim ChunkSize2 As Long = FS.Length / 100
                ' The chunk size is one hundredth of the zip, which gives about one progress step
                ' per percent. For example, a 5,000,000-byte zip is sent in 50,000-byte chunks.
                Dim buffer2(CInt(ChunkSize2) - 1) As Byte
                Dim BufferUpload As System.IO.Stream = Nothing
                Dim BytesRead2 As Long
                ' The first chunk is read before the retry loop, so the first attempt starts with
                ' data already in buffer2.
                BytesRead2 = FS.Read(buffer2, 0, ChunkSize2)
                Dim TotalRead As Long = 0
                ' Retry loop: it is left by Exit Sub on success, on a warning or on cancellation,
                ' or by rethrowing an exception, which ends the worker with an error.
                Do
                    w.ReportProgress(TotalRead / FS.Length * 100, "Laster opp backup til FTP... " & (FS.Length / (1024 ^ 2)).ToString("0.0") & "Mb")
                    Try
                        ' On a retry after a partial upload, the remote file size decides how to
                        ' go on. If the remote file is larger than what was sent, the upload
                        ' restarts from zero; otherwise it appends from the remote size. For
                        ' example, 60,000 bytes sent with 50,000 on the server resumes from byte
                        ' 50,000.
                        If TotalRead > 0 Then
                            Dim LenLen = FtpClient.FileSize(TempFilename)
                            If LenLen > TotalRead Then
                                BufferUpload = FtpClient.UploadFile(TempFilename)
                                FS.Position = 0
                                TotalRead = 0
                            Else
                                BufferUpload = FtpClient.AppendFile(TempFilename)
                                FS.Position = LenLen
                            End If
                            BytesRead2 = FS.Read(buffer2, 0, ChunkSize2)
                        Else
                            ' First attempt: the upload starts a new remote file and uses the
                            ' chunk already in buffer2.
                            BufferUpload = FtpClient.UploadFile(TempFilename)
                        End If

                        Do While BytesRead2 > 0
                            If w.CancellationPending Then
                                FtpClient.CloseStream()
                                e.Cancel = True
                                Exit Sub
                            End If
                            ' Only BytesRead2 bytes are written, so a short last chunk does not
                            ' send stale buffer contents.
                            BufferUpload.Write(buffer2, 0, BytesRead2)
                            TotalRead += BytesRead2
                            w.ReportProgress(TotalRead / FS.Length * 100, "Laster opp backup til FTP... " & (FS.Length / (1024 ^ 2)).ToString("0.0") & "Mb")
                            'read the following chunk
                            BytesRead2 = FS.Read(buffer2, 0, ChunkSize2)
                        Loop
                        ' The upload stream is closed once all data is sent, before the delete and
                        ' rename steps.
                        FtpClient.CloseStream()
                        'If we end up here no errors have happened, and we can exit the loop

                        Try
                            ' The old backup under the final name must be removed before the
                            ' rename. If the delete fails, the run still ends normally with a
                            ' warning that names the temp file, and no exception is raised.
                            FtpClient.DeleteFile(Filename)
                        Catch ex As Exception
                            e.Result = "Backup advarsel. " & vbNewLine _
                            & "Backup er lastet opp til FTP, men eksisterende backupfil kunne ikke slettes. " & vbNewLine _
                            & "Backupen er lagret som " & TempFilename
                            Exit Sub
                        End Try

                        Try
                            ' A failed rename is also reported as a warning; the upload stays
                            ' under TempFilename.
                            FtpClient.RenameFile(TempFilename, Filename)
                        Catch ex As Exception
                            e.Result = "Backup advarsel. " & vbNewLine _
                            & "Backup er lastet opp til FTP, men backupfil kunne ikke omdøpes. " & vbNewLine _
                            & "Backupen er lagret som " & TempFilename
                            Exit Sub
                        End Try


                        ' Success text, which the completion handler passes to Result and puts in
                        ' the notice mail.
                        e.Result = "Backup OK. " & vbNewLine _
                         & "Backup er lastet opp til FTP som " & Filename
                        Exit Sub

                    Catch ex As Exception
                        ' Login-related FTP status codes are rethrown at once, because waiting and
                        ' retrying cannot fix bad credentials.
                        Dim webEx = TryCast(ex, System.Net.WebException)
                        If webEx IsNot Nothing AndAlso webEx.Status = Net.WebExceptionStatus.ProtocolError Then
                            Dim ftpResponse = TryCast(webEx.Response, System.Net.FtpWebResponse)
                            If ftpResponse IsNot Nothing Then
                                Select Case ftpResponse.StatusCode
                                    Case System.Net.FtpStatusCode.NotLoggedIn, System.Net.FtpStatusCode.NeedLoginAccount, System.Net.FtpStatusCode.AccountNeeded
                                        Throw
                                End Select
                            End If
                        End If
                        Dim errorcount As Integer
                        If errorcount > 10 Then
                            FtpClient.CloseStream()
                            Throw
                        Else

                            ' Waits about 31 seconds, counting from 30 down to 0 in one-second
                            ' steps. It shows the countdown and checks for cancellation every
                            ' second.
                            For i = 30 To 0 Step -1
                                If w.CancellationPending Then
                                    FtpClient.CloseStream()
                                    e.Cancel = True
                                    Exit Sub
                                End If

                                w.ReportProgress(TotalRead / FS.Length * 100, "FTP feil! Prøver på nytt (" & i & ")")
                                System.Threading.Thread.Sleep(1000)

                            Next
                        End If
                        ' The failed transfer stream is closed before the next attempt opens a new
                        ' one.
                        FtpClient.CloseStream()
                        errorcount += 1
                    End Try

                Loop
            Else
                ' E-mail path, used when no FTP address is given: the zip is attached to a
                ' plain-text message.
                w.ReportProgress(0, "Sender backup på e-post til " & Args.BackupEmail)
                Dim m As MailMessage
                Try
                    m = New MailMessage(Args.SMTPSender, Args.BackupEmail)
                    m.Subject = "Backup av " & Args.LicenceNo & " - " & Args.LicenceName
                    m.Body = "Backup er lagt ved..."
                    m.IsBodyHtml = False
                    m.Attachments.Add(New Attachment(ZipFile, "application/zip"))
                    Dim smtp As New SmtpClient()
                    smtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                    smtp.EnableSsl = Args.SMTPSSL
                    smtp.Port = Args.SMTPPort
                    smtp.Host = Args.SMTPServer
                    If Args.SMTPUser <> String.Empty Then
                        smtp.Credentials = New NetworkCredential(Args.SMTPUser, Args.SMTPPassword)
                    End If

                    Dim e3 As New EmailAsyncReporter
                    AddHandler smtp.SendCompleted, AddressOf e3.SendCompleted

                    ' SendAsync lets the worker poll every second, so a cancellation can call
                    ' SendAsyncCancel instead of waiting on a blocking Send.
                    smtp.SendAsync(m, "test")
                    Do Until e3.Finished
                        w.ReportProgress(0, "Sender backup på e-post til " & Args.BackupEmail)
                        If w.CancellationPending Then
                            smtp.SendAsyncCancel()
                            e.Cancel = True
                            Exit Sub
                        End If
                        System.Threading.Thread.Sleep(1000)
                    Loop
                    ' The catch below overwrites this text and rethrows. Because the worker ends
                    ' with an exception, the completion handler reports e.Error.Message rather
                    ' than e.Result.
                    If e3.Ex IsNot Nothing Then
                        e.Result = "Backup er ikke sendt på e-post. " & vbNewLine _
                            & "(" & e3.Ex.Message & ")"
                        Throw e3.Ex
                    Else
                        e.Result = "Backup er sendt på e-post."
                        m.Dispose()
                    End If
                    smtp = Nothing
                Catch ex As Exception
                    e.Result = "Backup er ikke sendt på e-post. " & vbNewLine _
                            & "(" & ex.Message & ")"
                    Throw
                End Try
            End If
        Else
            ' With no address the worker ends without an error. RunWorkerCompleted therefore takes
            ' its success branch and passes this text to Result.
            e.Result = "Det er ikke angitt noen e-post adresse."
        End If

    End Sub

    ''' <summary>
    ''' Progress callback. cancel is ByRef, so the caller can set it to True to stop the worker.
    ''' </summary>
    Public Delegate Sub SendBackupAsyncStatusChangedDelegate(ByVal Message As String, ByVal Percentage As Integer, ByRef cancel As Boolean)
    ''' <summary>
    ''' Final callback: Success is False for cancellation or an error, and Message carries the
    ''' result or error text.
    ''' </summary>
    Public Delegate Sub SendBackupAsyncResultDelegate(ByVal Success As Boolean, ByVal Message As String)

    ''' <summary>
    ''' Restores a backup file over the current database while keeping its existing physical file
    ''' locations. The backup's logical file names are matched to the current data and log file
    ''' paths, and the restore runs from master after pooled connections are cleared. Afterwards all
    ''' rows in the restored users table are deleted. It returns an empty string or a failure
    ''' message.
    ''' </summary>
    Public Shared Function RestoreDatabase(ByVal Filename As String) As String
        Dim Con As New SqlConnection(CurrentDatabase)
        Try
            Con.Open()
            Dim Cmd As SqlCommand = Con.CreateCommand
            Cmd.Parameters.AddWithValue("FileName", Filename)
            Cmd.Parameters.AddWithValue("Destination", get_DataBaseName(CurrentDatabase))
            Dim Mdf, Ldf, LdfDest, MdfDest As String
            Cmd.CommandText = "Restore filelistonly from disk=@filename"
            Dim x As SqlDataReader = Cmd.ExecuteReader()
            Mdf = String.Empty
            Ldf = String.Empty
            MdfDest = String.Empty
            LdfDest = String.Empty
            Do While x.Read
                ' FILELISTONLY gives the logical name in column 0, the physical name in column 1
                ' and the type in column 2, where D is data and L is log. With several files of
                ' one type, the last one read wins.
                If x.GetString(2) = "D" Then
                    Mdf = x.GetString(0)
                ElseIf x.GetString(2) = "L" Then
                    Ldf = x.GetString(0)
                End If
            Loop
            x.Close()
            Cmd.CommandText = "Select filename, status from sysfiles"
            x = Cmd.ExecuteReader()
            Do While x.Read
                ' Status bit 64 marks a log file in sysfiles; every other row is treated as the
                ' data file.
                If (x.GetInt32(1) And 64) = 64 Then
                    LdfDest = x.GetString(0).Trim
                Else
                    MdfDest = x.GetString(0).Trim
                End If
            Loop
            x.Close()

            Con.Close()
            ' Pooled connections would keep the database in use and block the restore, so the
            ' pools are cleared before reconnecting.
            SqlClient.SqlConnection.ClearPool(Con)
            SqlClient.SqlConnection.ClearAllPools()

            ' The connection is switched to master by replacing the database name text in the
            ' connection string, since a database cannot be restored while you are connected to
            ' it.
            Con.ConnectionString = CurrentDatabase.Replace(Con.Database, "Master")
            Con.Open()

            ' These parameters are added to the same command; the earlier FileName and Destination
            ' parameters stay in place.
            Cmd.Parameters.AddWithValue("Mdf", Mdf)
            Cmd.Parameters.AddWithValue("MdfDest", MdfDest)
            Cmd.Parameters.AddWithValue("Ldf", Ldf)
            Cmd.Parameters.AddWithValue("LdfDest", LdfDest)

            Cmd.CommandText = "Restore database @Destination from disk=@Filename with replace, move @Mdf to @MdfDest, move @Ldf to @LdfDest"
            Cmd.CommandTimeout = 300
            Cmd.ExecuteNonQuery()
            ' The empty schema in the three-part name picks the default schema of the restored
            ' database.
            Cmd.CommandText = "Delete from " & get_DataBaseName(CurrentDatabase) & "..users"
            Cmd.ExecuteNonQuery()
            Return String.Empty
        Catch ex As Exception
            Return "Restore feilet." & vbNewLine & "(" & ex.Message & ")"
        Finally
            Con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Copies Source to a new or replaced database named Destination. It backs Source up to a fixed
    ''' relative file name, which the server resolves itself, reads the logical file names, and
    ''' restores with the files moved beside the source data file. Errors are not caught and reach
    ''' the caller.
    ''' </summary>
    Public Shared Sub CopyDatabase(ByVal Source As String, ByVal Destination As String)
        Dim c As New SqlConnection(CurrentDatabase)
        Dim x As SqlDataReader
        Dim Mdf, Ldf, LdfDest, MdfDest As String
        c.Open()
        Dim Cmd As SqlCommand = c.CreateCommand
        Cmd.Parameters.AddWithValue("Source", Source)
        Cmd.Parameters.AddWithValue("Destination", Destination)
        Cmd.Parameters.AddWithValue("FileName", "ALTALIOTempDemo.DAT")
        Cmd.CommandText = "Backup database @Source to disk=@Filename with init"
        Cmd.ExecuteNonQuery()
        Cmd.CommandText = "Restore filelistonly from disk=@FileName"
        x = Cmd.ExecuteReader()

        Mdf = String.Empty
        MdfDest = String.Empty
        Ldf = String.Empty
        Do While x.Read
            If x.GetString(2) = "D" Then
                Mdf = x.GetString(0)
                ' Both new files go in the source data file's folder. For example, D:\Data\Src.mdf
                ' with Destination Copy1 gives D:\Data\Copy1.MDF and D:\Data\Copy1_Log.Ldf.
                MdfDest = Path.GetDirectoryName(x.GetString(1))
            ElseIf x.GetString(2) = "L" Then
                Ldf = x.GetString(0)
            End If
        Loop
        x.Close()

        Cmd.Parameters.AddWithValue("Mdf", Mdf)
        Cmd.Parameters.AddWithValue("MdfDest", MdfDest & "\" & Destination & ".MDF")
        Cmd.Parameters.AddWithValue("Ldf", Ldf)
        Cmd.Parameters.AddWithValue("LdfDest", MdfDest & "\" & Destination & "_Log.Ldf")

        Cmd.CommandText = "Restore database @Destination from disk=@Filename with replace, move @Mdf to @MdfDest, move @Ldf to @LdfDest"
        Cmd.ExecuteNonQuery()
        c.Close()
    End Sub
    ''' <summary>
    ''' Returns True only if a connection can be opened with the given string and timeout; an empty
    ''' string returns False straight away. The timeout is added at the end of the string, so it
    ''' takes precedence over any timeout already in it. A zero or negative value becomes 15
    ''' seconds.
    ''' </summary>
    Public Shared Function CheckConnectionString(ByVal ConnectionString As String, ByVal Timeout As Integer) As Boolean
        If ConnectionString = String.Empty Then Return False
        If Timeout <= 0 Then Timeout = 15
        Dim TempCon As New SqlConnection(ConnectionString & ";Connection Timeout=" & CStr(Timeout))
        Try
            TempCon.Open()
        Catch ex As Exception
            Return False
        End Try
        TempCon.Close()
        Return True
    End Function
    ''' <summary>
    ''' Uses Windows integrated security by passing empty credentials to the full overload.
    ''' </summary>
    Public Shared Function CreateDataBase(ByVal Server As String, ByVal DataBase As String) As String
        Return CreateDataBase(Server, DataBase, String.Empty, String.Empty)
    End Function
    ''' <summary>
    ''' Connects to master, creates the database if no database with that name exists, and returns a
    ''' connection string for it. The returned string has the same server and credentials, whether
    ''' or not the database was created.
    ''' </summary>
    Public Shared Function CreateDataBase(ByVal Server As String, ByVal DataBase As String, ByVal User As String, ByVal Password As String) As String
        Dim ConStr As String = "Server=" & Server & ";Database=Master"
        If User = String.Empty Then
            ConStr &= ";Integrated Security=SSPI"
        Else
            ConStr &= ";User=" & User & ";Password=" & Password
        End If
        Dim Con As New SqlConnection(ConStr)
        Dim Cmd As SqlCommand = Con.CreateCommand
        Cmd.Parameters.AddWithValue("name", DataBase)
        Cmd.CommandText = "select dbid from sysdatabases where name=@name"

        Con.Open()
        ' ExecuteScalar returns Nothing when there is no matching row, and VB late binding treats
        ' Nothing = 0 as True.
        If Cmd.ExecuteScalar = 0 Then
            ' The name is inserted directly into CREATE DATABASE, so only letters, digits and
            ' underscore are accepted. The check only runs when the database does not exist yet.
            If Regex.IsMatch(DataBase, "[^a-zA-Z0-9_]") Then Throw New ArgumentException("Database navn kan kun inneholde bokstaver, tall og _")
            Cmd.CommandText = "Create Database " & DataBase
            Cmd.ExecuteNonQuery()
        End If
        Con.Close()
        If User = String.Empty Then
            Return "Server=" & Server & ";Database=" & DataBase & ";Integrated Security=SSPI"
        Else
            Return "Server=" & Server & ";Database=" & DataBase & ";User=" & User & ";Password=" & Password
        End If
    End Function
    ''' <summary>
    ''' Splits the string on semicolons, then each part on '='. It returns the text between the
    ''' first and second '=' of the first part whose key matches USER, ignoring case. For example,
    ''' "Server=HOST;Database=Db1;User=app" gives "app". Keys must match exactly, with no
    ''' surrounding spaces. A missing key returns an empty string.
    ''' </summary>
    Public Shared Function get_UserName(ByVal ConnectionString As String) As String
        Dim Values() As String = Split(ConnectionString, ";")
        For Each Value As String In Values
            If UCase(Split(Value, "=")(0)) = "USER" Then Return Split(Value, "=")(1)
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Parses the same way as get_UserName, matching the key PASSWORD.
    ''' </summary>
    Public Shared Function get_Password(ByVal ConnectionString As String) As String
        Dim Values() As String = Split(ConnectionString, ";")
        For Each Value As String In Values
            If UCase(Split(Value, "=")(0)) = "PASSWORD" Then Return Split(Value, "=")(1)
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Parses the same way, matching DATABASE. Backup and restore use this to name the database in
    ''' their SQL.
    ''' </summary>
    Public Shared Function get_DataBaseName(ByVal ConnectionString As String) As String
        Dim Values() As String = Split(ConnectionString, ";")
        For Each Value As String In Values
            If UCase(Split(Value, "=")(0)) = "DATABASE" Then Return Split(Value, "=")(1)
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Parses the same way, matching SERVER.
    ''' </summary>
    Public Shared Function get_ServerName(ByVal ConnectionString As String) As String
        Dim Values() As String = Split(ConnectionString, ";")
        For Each Value As String In Values
            If UCase(Split(Value, "=")(0)) = "SERVER" Then Return Split(Value, "=")(1)
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns the SQL Server machine's clock through GETDATE, not the client's time.
    ''' </summary>
    Public Shared Function GetDateTime() As Date
        Dim c As New SqlConnection(CurrentDatabase)
        c.Open()
        Dim Cmd As SqlCommand = c.CreateCommand
        Cmd.CommandText = "Select getdate()"
        Dim dtm As Date = Cmd.ExecuteScalar()
        c.Close()
        Return dtm
    End Function
    ''' <summary>
    ''' Runs any SQL text on a new connection and returns the first column of the first row, or
    ''' Nothing when there is no row. The Using block closes the connection when the method returns.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal SqlQuery As String) As Object
        Using c As New SqlConnection(CurrentDatabase)
            Dim Cmd As New SqlCommand(SqlQuery, c)
            c.Open()
            Dim o As Object = Cmd.ExecuteScalar()
            Return o
        End Using
    End Function
    Public Shared Function GetDbVersion() As Version
        Dim c As New SqlConnection(CurrentDatabase)
        c.Open()
        Dim Cmd As SqlCommand = c.CreateCommand
        Cmd.CommandText = "Select DbVersion from Setup"
        Dim V As Version
        Try
            V = New Version(CStr(Cmd.ExecuteScalar))
        Catch ex As Exception
            V = New Version(0, 0, 0, 0)
        End Try
        c.Close()
        Return V
    End Function
    Public Shared Sub SetDbVersion(ByVal Version As Version)
        Dim c As New SqlConnection(CurrentDatabase)
        c.Open()
        Dim Cmd As SqlCommand = c.CreateCommand
        Cmd.CommandText = "Update Setup set DbVersion='" & Version.ToString & "'"
        Cmd.ExecuteNonQuery()
        c.Close()
    End Sub
    ''' <summary>
    ''' Creates an index named IDX_Table_Column when the user table exists and no index with that
    ''' name exists. For example, Orders and CustomerId give IDX_Orders_CustomerId. The name is
    ''' checked in sys.indexes without filtering by table.
    ''' </summary>
    Public Shared Sub CreateIndex(ByVal Table As String, ByVal [Column] As String)
        Dim c As New SqlConnection(CurrentDatabase)
        c.Open()
        Dim i As Integer
        Dim Cmd As SqlCommand = c.CreateCommand
        Cmd.Parameters.AddWithValue("Table", Table)
        Cmd.CommandText = "Select id from sysobjects where type='U' and name=@Table"
        ' A missing table returns Nothing, and CInt turns that into 0, which skips the index.
        i = CInt(Cmd.ExecuteScalar())

        If i > 0 Then
            Cmd.CommandText = "Select count(*) from sys.indexes where name='IDX_" & Table & "_" & [Column] & "'"
            If Cmd.ExecuteScalar = 0 Then
                Cmd.CommandText = "create index IDX_" & Table & "_" & [Column] & " on " & Table & " (" & [Column] & ")"
                Cmd.ExecuteNonQuery()
            End If
        End If
        c.Close()
    End Sub
    ''' <summary>
    ''' Makes a table match the given column definitions. A missing table is created in one
    ''' statement. For an existing table, missing columns are added, and changed types, defaults and
    ''' foreign keys are altered. ColumnDef must contain at least one entry.
    ''' </summary>
    Public Shared Sub UpdateTable(ByVal Table As String, ByVal ColumnDef() As ColumnDef)
        Dim c As New SqlConnection(CurrentDatabase)
        c.Open()
        Dim tableid, i As Integer
        Dim Cmd As SqlCommand = c.CreateCommand
        Cmd.Parameters.AddWithValue("name", Table)
        Cmd.CommandText = "Select id from sysobjects where type='U' and name=@name"
        tableid = CInt(Cmd.ExecuteScalar)
        If tableid = 0 Then
            'Table doesnt exits, do a complete create table command
            Cmd.CommandText = "Create table " & Table & " (" & ColumnDef(0).ColumnName & " " & ColumnDef(0).ColumnType
            If ColumnDef(0).StandardValue <> String.Empty Then Cmd.CommandText &= " DEFAULT " & ColumnDef(0).StandardValue
            If ColumnDef(0).Identity Then Cmd.CommandText &= " IDENTITY(1,1) PRIMARY KEY"
            If ColumnDef(0).ForeignTable <> String.Empty Then Cmd.CommandText &= " foreign key (" & ColumnDef(0).ColumnName & ") REFERENCES " & ColumnDef(0).ForeignTable & " (" & ColumnDef(0).ForeignColumn & ")"

            For i = 1 To ColumnDef.Length - 1
                Cmd.CommandText &= ", " & ColumnDef(i).ColumnName & " " & ColumnDef(i).ColumnType
                If ColumnDef(i).StandardValue <> String.Empty Then Cmd.CommandText &= " DEFAULT " & ColumnDef(i).StandardValue
                If ColumnDef(i).Identity Then Cmd.CommandText &= " IDENTITY(1,1) PRIMARY KEY"
                If ColumnDef(i).ForeignTable <> String.Empty Then Cmd.CommandText &= " foreign key (" & ColumnDef(i).ColumnName & ") REFERENCES " & ColumnDef(i).ForeignTable & " (" & ColumnDef(i).ForeignColumn & ")"
            Next
            Cmd.CommandText &= ")"
            Cmd.ExecuteNonQuery()

            ' The loop starts at 1, so foreign-key indexes are only created for columns after the
            ' first.
            For i = 1 To ColumnDef.Length - 1
                If ColumnDef(i).ForeignTable <> String.Empty Then CreateIndex(Table, ColumnDef(i).ColumnName)
            Next
        Else
            For i = 0 To ColumnDef.Length - 1



                Dim ColumnType As String
                'See if column exists
                Cmd.CommandText = "Select systypes.name, syscolumns.prec, syscolumns.scale from syscolumns inner join systypes on syscolumns.xtype=systypes.xtype where syscolumns.id=" & tableid & " and syscolumns.name='" & ColumnDef(i).ColumnName & "'"

                ' Reads the existing column's base type name, precision and scale. For varchar,
                ' "varchar(prec)" is compared with the definition, so a definition of varchar(50)
                ' matches a precision of 50. For decimal, "decimal(p,s)" is compared, such as
                ' decimal(18,2). A mismatch sets the "Must Change" marker.
                Dim x As SqlDataReader = Cmd.ExecuteReader
                If x.Read Then
                    ColumnType = x(0)
                    Select Case ColumnType
                        Case "varchar"
                            If LCase(ColumnDef(i).ColumnType) <> LCase(ColumnType & "(" & x(1) & ")") Then ColumnType = "Must Change"
                        Case "decimal"
                            If LCase(ColumnDef(i).ColumnType) <> LCase(ColumnType & "(" & x(1) & "," & x(2) & ")") Then ColumnType = "Must Change"
                    End Select
                Else
                    ColumnType = String.Empty
                End If
                x.Close()
                ' An empty ColumnType means the column was not found, so it is added with its
                ' default, identity and foreign key.
                If ColumnType = String.Empty Then
                    'Missing column, add column
                    Cmd.CommandText = "Alter table " & Table & " add " & ColumnDef(i).ColumnName & " " & ColumnDef(i).ColumnType
                    If ColumnDef(i).StandardValue <> String.Empty Then Cmd.CommandText &= " DEFAULT " & ColumnDef(i).StandardValue
                    If ColumnDef(i).Identity Then Cmd.CommandText &= " IDENTITY(1,1) PRIMARY KEY"
                    If ColumnDef(i).ForeignTable <> String.Empty Then Cmd.CommandText &= " foreign key (" & ColumnDef(i).ColumnName & ") REFERENCES " & ColumnDef(i).ForeignTable & " (" & ColumnDef(i).ForeignColumn & ")"
                    Cmd.ExecuteNonQuery()
                    If ColumnDef(i).ForeignTable <> String.Empty Then CreateIndex(Table, ColumnDef(i).ColumnName)
                Else
                    'Existing column, see if its the same
                    If LCase(ColumnType) <> LCase(Left(ColumnDef(i).ColumnType, ColumnType.Length)) Then
                        'Change colunmn
                        Cmd.CommandText = "alter table " & Table & " alter column " & ColumnDef(i).ColumnName & " " & ColumnDef(i).ColumnType
                        ' "Must Change" never equals a type prefix, so it always forces ALTER
                        ' COLUMN. Other types compare the stored name with the same number of
                        ' leading characters of the definition. For example, int against bigint
                        ' compares "int" with "big" and alters the column.
                        Cmd.ExecuteNonQuery()
                    End If
                    ' Looks for a default constraint on this column through its syscomments text.
                    ' The text is compared with the definition wrapped in parentheses, so a
                    ' StandardValue of 0 matches a stored "(0)". On a mismatch, the constraint is
                    ' dropped and added again as ColumnName plus Dflt.
                    If ColumnDef(i).StandardValue <> String.Empty Then
                        Dim Contraint As String
                        Dim StandardValue As String
                        'See if constraint exists                    
                        Cmd.CommandText = "SELECT c_obj.name, com.text " & _
                                    "FROM sysobjects c_obj INNER JOIN syscomments com ON c_obj.id = com.id " & _
                                      "INNER JOIN sysobjects t_obj ON c_obj.parent_obj = t_obj.id " & _
                                      "INNER JOIN sysconstraints con ON c_obj.id = con.constid " & _
                                      "INNER JOIN syscolumns col ON t_obj.id = col.id " & _
                                        "AND con.colid = col.colid " & _
                                "WHERE (t_obj.name = '" & Table & "') " & _
                                    "AND (col.name = '" & ColumnDef(i).ColumnName & "') " & _
                                    "AND (c_obj.xtype = 'D')"

                        x = Cmd.ExecuteReader
                        If x.HasRows Then
                            x.Read()
                            ' The constraint name is needed for DROP CONSTRAINT; the reader is
                            ' closed before the next command runs on this connection.
                            Contraint = x(0)
                            StandardValue = x(1)
                            x.Close()
                            If LCase(StandardValue) <> LCase("(" & ColumnDef(i).StandardValue & ")") Then
                                'Drop and restore constraint
                                Cmd.CommandText = "alter table " & Table & " drop constraint " & Contraint
                                Cmd.ExecuteNonQuery()
                                Cmd.CommandText = "alter table " & Table & " add constraint " & ColumnDef(i).ColumnName & "Dflt default " & ColumnDef(i).StandardValue & " for " & ColumnDef(i).ColumnName
                                Cmd.ExecuteNonQuery()
                            End If
                        Else
                            x.Close()
                            'constraint missing, recreate
                            Cmd.CommandText = "alter table " & Table & " add constraint " & ColumnDef(i).ColumnName & "Dflt default " & ColumnDef(i).StandardValue & " for " & ColumnDef(i).ColumnName


                            Cmd.ExecuteNonQuery()
                        End If

                    End If 'Check constraint

                    ' Looks for a foreign key on this table from this column to
                    ' ForeignTable.ForeignColumn, matched through sysreferences and limited by the
                    ' status bits 3. If none is found, one is added WITH NOCHECK, so existing rows
                    ' are not validated against it. An index on the column is then ensured.
                    If ColumnDef(i).ForeignTable <> String.Empty Then
                        'See if foreign reference is ok
                        Cmd.CommandText = "select sysconstraints.id from sysconstraints inner join sysreferences on sysconstraints.constid=sysreferences.constid inner join sysobjects on sysreferences.rkeyid=sysobjects.id inner join syscolumns on sysreferences.rkey1=syscolumns.colid and sysreferences.rkeyid=syscolumns.id inner join syscolumns as f on f.colid=sysreferences.fkey1 and f.id=sysreferences.fkeyid where sysobjects.name='" & ColumnDef(i).ForeignTable & "' and syscolumns.name='" & ColumnDef(i).ForeignColumn & "' and f.name='" & ColumnDef(i).ColumnName & "' and (sysconstraints.status&3)=3 and sysconstraints.id=" & tableid
                        ' When no row is found, ExecuteScalar returns Nothing and Nothing > 0 is
                        ' False, so the foreign key is added.
                        If Not Cmd.ExecuteScalar > 0 Then
                            'Missing constraint, recreate it
                            Cmd.CommandText = "alter table " & Table & " with nocheck add foreign key (" & ColumnDef(i).ColumnName & ") references " & ColumnDef(i).ForeignTable & " (" & ColumnDef(i).ForeignColumn & ")"
                            Cmd.ExecuteNonQuery()
                        End If
                        If ColumnDef(i).ForeignTable <> String.Empty Then CreateIndex(Table, ColumnDef(i).ColumnName)
                    End If
                End If
            Next
        End If
        c.Close()
    End Sub
    Public Shared Function CompareVersion(ByVal Version1 As Version, ByVal Version2 As Version) As Integer
        If Version1.Major > Version2.Major Then Return 1
        If Version1.Major < Version2.Major Then Return -1
        If Version1.Minor > Version2.Minor Then Return 1
        If Version1.Minor < Version2.Minor Then Return -1
        If Version1.Build > Version2.Build Then Return 1
        If Version1.Build < Version2.Build Then Return -1
        Return 0
    End Function
    Public Shared Function GetTableNameFromError(ByVal ErrorMessage As String) As String
        ' Takes the last dotted part of the quoted name after the word "table". For example, table
        ' "dbo.Orders" gives Orders. The match is case-sensitive, and "*Unknown*" is returned when
        ' nothing matches.
        Dim m As Match = Regex.Match(ErrorMessage, "table [""'](?:[^""'\.]*\.)*([^""']*)")
        If m.Success Then Return m.Groups(1).Value
        Return "*Unknown*"
    End Function
    ''' <summary>
    ''' Connection string used by all database methods in this class. It is stored as given, without
    ''' checks, and must be set before any of them is called.
    ''' </summary>
    Public Shared Property CurrentDatabase() As String
        Get
            Return mCurrentDatabase
        End Get
        Set(ByVal value As String)
            mCurrentDatabase = value
        End Set
    End Property

End Class
