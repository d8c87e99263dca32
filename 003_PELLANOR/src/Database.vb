' Wraps SQL Server administration for the application in shared methods that connect through the
' CurrentDatabase connection string, which must be set before those methods run. Several methods
' first read SERVERPROPERTY('productversion') and fall back to older system procedures or syntax
' when the major version is below 9. UpdateTable, CreateIndex and CreateView compare what the
' catalog holds with the requested definition, then create, alter or rebuild only what differs;
' UpdateTable calls CreateIndex for foreign-key columns. Backup sending runs on a
' BackgroundWorker: SendBackupAsync packs the inputs into a SendBackupArguments object, and
' SendBackup copies the server-side backup file to the client, zips it and uploads it by FTP or
' e-mail. The arguments object relays progress, cancellation and the outcome to the caller, while
' the shared mTransferringBackup flag blocks a second send.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Drawing
Imports C1.C1Zip
Imports System.ComponentModel

Public Class Database
    ''' <summary>
    ''' Carries one send request into the worker through RunWorkerAsync. It also owns that worker's
    ''' ProgressChanged and RunWorkerCompleted handlers, so each send reports to its own
    ''' StatusChanged and Result delegates and its own mail settings.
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
        Public Property SMTPSenderName As String
        Public Property SMTPSender As String
        Public Property Status As SendBackupAsyncStatusChangedDelegate
        Public Property Result As SendBackupAsyncResultDelegate
        ''' <summary>
        ''' Forwards each progress report to the caller's status delegate. cancel starts as the
        ''' worker's pending flag and is passed ByRef, so the delegate can set it to True to ask for
        ''' cancellation. CancelAsync is called only when the request is new, and SendBackup notices
        ''' it through CancellationPending at its next check.
        ''' </summary>
        Public Sub ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
            If Me.Status IsNot Nothing Then
                Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
                Dim cancel As Boolean = worker.CancellationPending
                Me.Status.Invoke(e.UserState, e.ProgressPercentage, cancel)
                If cancel AndAlso Not worker.CancellationPending Then worker.CancelAsync()
            End If
        End Sub
        ''' <summary>
        ''' Ends every send, whether cancelled, completed or failed. It clears the shared busy flag
        ''' so SendBackupAsync accepts a new request, mails the outcome to BackupEmail with the
        ''' licence number and name in the subject, and then passes success and message to the
        ''' Result delegate when one was given.
        ''' </summary>
        Public Sub RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
            mTransferringBackup = False
            If e.Cancelled Then
                Email.SendEmail(False, Me.LicenceNo, Me.SMTPSender, Me.SMTPSenderName, Me.BackupEmail, String.Empty, String.Empty, "Backup avbrutt (" & Me.LicenceNo & " " & Me.LicenceName & ")", "Sending av backup ble avbrutt av bruker...")
                If Me.Result IsNot Nothing Then
                    Me.Result.Invoke(False, "Avbrutt")
                End If
            ElseIf e.Error Is Nothing Then
                ' On success e.Result holds the text SendBackup left: the FTP or e-mail
                ' confirmation, an FTP rename or delete warning, or the missing-address message.
                ' It becomes both the mail body and the message passed to Result.
                Email.SendEmail(False, Me.LicenceNo, Me.SMTPSender, Me.SMTPSenderName, Me.BackupEmail, String.Empty, String.Empty, "Backup OK (" & Me.LicenceNo & " " & Me.LicenceName & ")", e.Result)
                If Me.Result IsNot Nothing Then
                    Me.Result.Invoke(True, e.Result)
                End If
            Else
                ' An exception thrown inside SendBackup arrives here as e.Error, and its message
                ' is both mailed and passed on as the failure text.
                Email.SendEmail(False, Me.LicenceNo, Me.SMTPSender, Me.SMTPSenderName, Me.BackupEmail, String.Empty, String.Empty, "Backup feilet! (" & Me.LicenceNo & " " & Me.LicenceName & ")", e.Error.Message)
                If Me.Result IsNot Nothing Then
                    Me.Result.Invoke(False, e.Error.Message)
                End If
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Collects the outcome of an asynchronous e-mail so the worker thread can poll for it.
    ''' SendCompleted fills Result and sets Finished, and SendBackup checks Finished once a second.
    ''' </summary>
    Private Class EmailAsyncReporter
        Public Finished As Boolean
        Public Cancelled As Boolean
        Public Result As String
        Public Sub SendCompleted(ByVal sender As Object, ByVal e As PELLANOR.Email.SendEmailAsyncResultEventArgs)
            If e.Cancelled Then Me.Cancelled = True
            Me.Result = e.EmailResult
            Me.Finished = True
        End Sub
    End Class
    ''' <summary>
    ''' Turns C1Zip progress events into progress reports on the worker. It also lets a pending
    ''' cancellation stop compression by setting e.Cancel.
    ''' </summary>
    Private Class ZipProgressReporter
        Public worker As BackgroundWorker
        Public Sub UpdateZipStatus(ByVal sender As Object, ByVal e As ZipProgressEventArgs)
            If worker IsNot Nothing Then
                ' The percentage is position divided by file length times 100, so 5 MB packed of
                ' 20 MB reports 25. The size shown is the total length in megabytes with one
                ' decimal.
                worker.ReportProgress(e.PositionLong / e.FileLengthLong * 100, "Pakker backupdata..." & (e.FileLengthLong / (1024 * 1024)).ToString("0.0") & "Mb")
                If worker.CancellationPending Then
                    e.Cancel = True
                End If
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Returns the server's product version, or 0.0 on any failure. That includes a connection that
    ''' cannot open within the 5-second timeout appended here. For example, '15.0.2000.5' parses to
    ''' Version 15.0.2000.5.
    ''' </summary>
    Public Shared Function GetSQLVersion() As Version
        Try
            Using con As New SqlClient.SqlConnection(CurrentDatabase & ";Connection Timeout=" & 5)
                Dim cmd As SqlClient.SqlCommand = con.CreateCommand
                cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
                con.Open()
                Return New Version(cmd.ExecuteScalar)
            End Using
        Catch ex As Exception
            Return New Version(0, 0)
        End Try
    End Function
    ''' <summary>
    ''' Finds the TCP port SQL Server listens on by searching the current server error log for the
    ''' startup line containing 'Server is listening on' and 'any'. Returns 0 when no such line
    ''' exists, the number cannot be parsed or any call fails, because every exception is swallowed.
    ''' </summary>
    Public Shared Function TryGetPort() As Integer
        Dim port As Integer = 0
        Try
            Using con As New SqlClient.SqlConnection(CurrentDatabase)
                Dim cmd As SqlClient.SqlCommand = con.CreateCommand
                cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
                con.Open()
                Dim version As Version
                Try
                    version = New Version(cmd.ExecuteScalar)
                Catch ex As Exception
                    version = New Version(0, 0)
                End Try
                Dim sqlSV2k5 As Boolean
                ' Below major version 11 the search strings are passed in single quotes, otherwise
                ' in double quotes. A version that cannot be read becomes 0.0 and so selects the
                ' single-quoted form.
                If version.Major < 11 Then
                    sqlSV2k5 = True
                End If
                If sqlSV2k5 Then
                    'kjøres bare en gang i SQL2008
                    cmd.CommandText = "xp_readerrorlog 0,1, 'Server is listening on', 'any', null, null, 'Asc'"
                Else
                    cmd.CommandText = "xp_readerrorlog 0,1, ""Server is listening on"", ""any"", null, null, ""Asc"""
                End If
                ' Column 2 of each log row is the message text. Rows are scanned in ascending time
                ' order, and the first line that yields a number ends the loop.
                Dim r As SqlClient.SqlDataReader = cmd.ExecuteReader
                While r.Read
                    If Not r.IsDBNull(2) Then
                        ' Takes the number from text like "Server is listening on [ 'any' <ipv4>
                        ' 1433]." and gives 1433. Lines for a specific address or for IPv6 do not
                        ' match the pattern.
                        Dim match As Match = Regex.Match(r.GetString(2), "Server is listening on \[ 'any' <ipv4> ([\d]*)\].")
                        If match.Success Then
                            If Integer.TryParse(match.Groups(1).Value, port) Then Exit While
                        End If
                    End If
                End While
                r.Close()
                con.Close()
            End Using
        Catch ex As Exception

        End Try
        Return port
    End Function
    ''' <summary>
    ''' Makes Name a read-only user of the current database, creating the server login and the
    ''' database user only when they are missing. Returns an empty string on success or the message
    ''' of the first failing step. Steps completed before a failure are not undone.
    ''' </summary>
    Public Shared Function AddReadUser(ByVal Name As String, ByVal Password As String) As String
        Try
            Using con As New SqlClient.SqlConnection(CurrentDatabase)
                Dim cmd As SqlClient.SqlCommand = con.CreateCommand
                cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
                con.Open()
                Dim version As Version
                Try
                    version = New Version(cmd.ExecuteScalar)
                Catch ex As Exception
                    version = New Version(0, 0)
                End Try
                Dim sqlSV2k5 As Boolean
                ' sqlSV2k5 is True for servers below major version 9, or when the version cannot
                ' be read. It selects sp_addlogin and sp_grantdbaccess instead of CREATE LOGIN and
                ' CREATE USER.
                If version.Major < 9 Then
                    sqlSV2k5 = True
                End If
                cmd.Parameters.AddWithValue("Name", Name)
                cmd.Parameters.AddWithValue("Password", Password)
                cmd.CommandText = "Select count(name) from master.dbo.syslogins where Name=@Name"
                ' count(name) is 0 when no login has this name. The Name and Password parameters
                ' stay on cmd and serve every later statement.
                If cmd.ExecuteScalar = 0 Then
                    If sqlSV2k5 Then
                        cmd.CommandText = "exec master..sp_addlogin @Name, @Password"
                    Else
                        ' DDL statements cannot take parameters, so the statement is built on the
                        ' server. quotename brackets the name, and each single quote in the
                        ' password is doubled before exec runs the text.
                        cmd.CommandText = "declare @sql nvarchar(4000); set @sql = N'Create login ' + quotename(@Name) + N' with password=''' + replace(@Password, '''', '''''') + N''''; exec(@sql)"
                    End If
                    cmd.ExecuteNonQuery()
                End If
                cmd.CommandText = "Select count(name) from sysusers where Name=@Name"
                ' sysusers is read in the connection's current database, so the user is created in
                ' the database named by CurrentDatabase.
                If cmd.ExecuteScalar = 0 Then
                    If sqlSV2k5 Then
                        cmd.CommandText = "exec sp_grantdbaccess @Name"
                    Else
                        cmd.CommandText = "declare @sql nvarchar(4000); set @sql = N'Create user ' + quotename(@Name) + N' for login ' + quotename(@Name); exec(@sql)"
                    End If
                    cmd.ExecuteNonQuery()
                Else
                    ' An existing user is linked to the server login of the same name through
                    ' sp_change_users_login 'update_one', which repairs a user whose link to its
                    ' login is broken.
                    cmd.CommandText = "exec SP_CHANGE_USERS_LOGIN 'update_one', @Name, @Name"
                    cmd.ExecuteNonQuery()
                End If
                ' Role membership is granted on every call, including for a user that already
                ' existed.
                cmd.CommandText = "exec sp_addrolemember 'db_datareader', @Name"
                cmd.ExecuteNonQuery()
                con.Close()
            End Using
        Catch ex As Exception
            ' Any failure ends the method here, and the exception text is the return value instead
            ' of being thrown.
            Return ex.Message
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Follows the same steps as AddReadUser, but the user also joins db_datawriter, so it can
    ''' change data as well as read it.
    ''' </summary>
    Public Shared Function AddDbUser(ByVal Name As String, ByVal Password As String) As String
        Return AddDbUser(Name, Password, True, CurrentDatabase)
    End Function
    ''' <summary>
    ''' Adds the user to the database that ConnectionString names (such as the image database beside
    ''' the current one). CanWrite adds db_datawriter to db_datareader; without it the user only reads.
    ''' </summary>
    Public Shared Function AddDbUser(ByVal Name As String, ByVal Password As String, ByVal CanWrite As Boolean, ByVal ConnectionString As String) As String
        Try
            Using con As New SqlClient.SqlConnection(ConnectionString)
                Dim cmd As SqlClient.SqlCommand = con.CreateCommand
                cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
                con.Open()
                Dim version As Version
                Try
                    version = New Version(cmd.ExecuteScalar)
                Catch ex As Exception
                    version = New Version(0, 0)
                End Try
                Dim sqlSV2k5 As Boolean
                If version.Major < 9 Then
                    sqlSV2k5 = True
                End If
                cmd.Parameters.AddWithValue("Name", Name)
                cmd.Parameters.AddWithValue("Password", Password)
                cmd.CommandText = "Select count(name) from master.dbo.syslogins where Name=@Name"
                If cmd.ExecuteScalar = 0 Then
                    If sqlSV2k5 Then
                        cmd.CommandText = "exec master..sp_addlogin @Name, @Password"
                    Else
                        cmd.CommandText = "declare @sql nvarchar(4000); set @sql = N'Create login ' + quotename(@Name) + N' with password=''' + replace(@Password, '''', '''''') + N''''; exec(@sql)"
                    End If
                    cmd.ExecuteNonQuery()
                End If
                cmd.CommandText = "Select count(name) from sysusers where Name=@Name"
                If cmd.ExecuteScalar = 0 Then
                    If sqlSV2k5 Then
                        cmd.CommandText = "exec sp_grantdbaccess @Name"
                    Else
                        cmd.CommandText = "declare @sql nvarchar(4000); set @sql = N'Create user ' + quotename(@Name) + N' for login ' + quotename(@Name); exec(@sql)"
                    End If
                    cmd.ExecuteNonQuery()
                Else
                    cmd.CommandText = "exec SP_CHANGE_USERS_LOGIN 'update_one', @Name, @Name"
                    cmd.ExecuteNonQuery()
                End If
                ' Both role grants go to the server as one batch of two exec statements.
                cmd.CommandText = "exec sp_addrolemember 'db_datareader', @Name;exec sp_addrolemember 'db_datawriter', @Name"
                If Not CanWrite Then cmd.CommandText = "exec sp_addrolemember 'db_datareader', @Name"
                cmd.ExecuteNonQuery()
                con.Close()
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Reseeds a table's identity so new rows continue from NewNumber. Returns False when NewNumber
    ''' is below the current highest identity value or the reseed fails, and True otherwise.
    ''' </summary>
    Public Shared Function NewIdentityNo(ByVal Table As String, ByVal NewNumber As Integer) As Boolean
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.Parameters.AddWithValue("Table", Table)
        cmd.Parameters.AddWithValue("NewNumber", NewNumber)
        ' IDENTITYCOL stands for the table's identity column. isnull turns an empty table's result
        ' into 1, so NewNumber 0 is refused even for an empty table.
        cmd.CommandText = "select isnull(max(IDENTITYCOL),1) from " & Table
        con.Open()
        Dim OldNumber As Integer = cmd.ExecuteScalar
        ' A seed below existing values is refused. For example, with a highest value of 120,
        ' NewNumber 100 returns False while 500 goes on to the reseed.
        If NewNumber < OldNumber Then
            Return False
        End If
        cmd.CommandText = "dbcc checkident (@table, reseed, @NewNumber)"
        Try
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Joins server and database name into one string without backslashes. Backslashes in the
    ''' server name become '~', and '~' joins the two parts, so 'POS1\SQLEXPRESS' and 'Shop' give
    ''' 'POS1~SQLEXPRESS~Shop'. When the lookup returned an empty string, that empty string comes
    ''' back unchanged.
    ''' </summary>
    Public Shared Function GetDatabaseName() As String
        Dim name As String = GetServerAndDbName()
        Dim parts() As String = name.Split(vbTab)
        If parts.Length > 1 Then
            name = parts(0).Replace("\", "~") & "~" & parts(1)
        End If
        Return name
    End Function
    ''' <summary>
    ''' Returns the server name and the current database name separated by a tab. Returns an empty
    ''' string when no row is read or anything fails.
    ''' </summary>
    Public Shared Function GetServerAndDbName() As String
        Try
            Using con As New SqlClient.SqlConnection(CurrentDatabase)
                Using cmd As SqlClient.SqlCommand = con.CreateCommand
                    cmd.CommandText = "select serverproperty('ServerName'), db_name()"
                    con.Open()
                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If reader.Read Then
                            Return reader.GetString(0) & vbTab & reader.GetString(1)
                        Else
                            Return String.Empty
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Writes a full backup of the database named in CurrentDatabase to FileName, a path as seen by
    ''' the SQL Server machine rather than the client. WITH INIT overwrites any backup sets already
    ''' in that file. Returns an empty string on success or the error message, and the command may
    ''' run up to 600 seconds.
    ''' </summary>
    Public Shared Function BackupDatabaseToDisk(ByVal FileName As String) As String
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.CommandTimeout = 600
        ' Single quotes in the path are doubled so the path stays inside the quoted literal. For
        ' example, C:\Bak's\x.bak becomes C:\Bak''s\x.bak.
        cmd.CommandText = "Backup database " & DataBaseName(CurrentDatabase) & " to disk='" & Replace(FileName, "'", "''") & "' with init"
        Try
            con.Open()
            cmd.ExecuteNonQuery()
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        Finally
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' True while a send started by SendBackupAsync is running. It is set there and cleared only in
    ''' SendBackupArguments.RunWorkerCompleted.
    ''' </summary>
    Private Shared mTransferringBackup As Boolean
    Public Shared ReadOnly Property TransferringBackup As Boolean
        Get
            Return mTransferringBackup
        End Get
    End Property
    Public Delegate Sub SendBackupAsyncResultDelegate(ByVal Success As Boolean, ByVal Message As String)
    ''' <summary>
    ''' Called for each progress step with a text, a percentage and a ByRef flag. The handler sets
    ''' the flag to True to cancel the send.
    ''' </summary>
    Public Delegate Sub SendBackupAsyncStatusChangedDelegate(ByVal Message As String, ByVal Percentage As Integer, ByRef cancel As Boolean)
    ''' <summary>
    ''' Starts the backup send on a new BackgroundWorker and returns at once; progress and the
    ''' outcome arrive later through StatusChanged and Result. FileName is a backup file path on the
    ''' SQL Server machine, because SendBackup reads it through the server.
    ''' </summary>
    Public Shared Sub SendBackupAsync(ByVal LicenceNo As String, ByVal LicenceName As String, ByVal FileName As String, ByVal BackupEmail As String, ByVal FTPAddress As String, ByVal FTPPort As Integer, ByVal FTPCatalog As String, ByVal FTPUser As String, ByVal FTPPassword As String, ByVal SMTPSender As String, ByVal SMTPSenderName As String, ByVal StatusChanged As SendBackupAsyncStatusChangedDelegate, ByVal Result As SendBackupAsyncResultDelegate)
        ' Only one send may run at a time. A call made while the flag is set throws a
        ' WarningException instead of queuing the request.
        If mTransferringBackup Then
            Throw New WarningException("Kan ikke sende backup. En backup er allerede på vei")
        Else
            mTransferringBackup = True
            Dim bworker As New BackgroundWorker
            ' The worker reports progress and supports cancellation, both of which SendBackup
            ' relies on for its status texts and stop checks.
            AddHandler bworker.DoWork, AddressOf Database.SendBackup
            bworker.WorkerReportsProgress = True
            bworker.WorkerSupportsCancellation = True
            Dim args As New SendBackupArguments
            ' The handlers are bound to this request's argument object, so its delegates and mail
            ' settings are used when progress and completion are reported.
            AddHandler bworker.ProgressChanged, AddressOf args.ProgressChanged
            AddHandler bworker.RunWorkerCompleted, AddressOf args.RunWorkerCompleted
            args.LicenceNo = LicenceNo
            args.LicenceName = LicenceName
            args.FileName = FileName
            args.BackupEmail = BackupEmail
            args.FTPAddress = FTPAddress
            args.FTPCatalog = FTPCatalog
            args.FTPPassword = FTPPassword
            args.FTPPort = FTPPort
            args.FTPUser = FTPUser
            args.SMTPSender = SMTPSender
            args.SMTPSenderName = SMTPSenderName
            args.Status = StatusChanged
            args.Result = Result

            bworker.RunWorkerAsync(args)
        End If
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. It reads the backup file from the SQL Server machine into a local
    ''' temp file, zips it, and then uploads it by FTP when FTPAddress is set or mails it as an
    ''' attachment otherwise, leaving a message in e.Result. Cancellation is checked between chunks
    ''' and during waits; on cancel, temporary files are removed and e.Cancel is set. Errors are
    ''' thrown so they reach RunWorkerCompleted as e.Error.
    ''' </summary>
    Private Shared Sub SendBackup(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim Args As SendBackupArguments = DirectCast(e.Argument, SendBackupArguments)
        ' Without a backup address nothing is read or sent, and the completion message says that
        ' no e-mail address was given.
        If Args.BackupEmail <> String.Empty Then
            Dim bworker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
            Dim con As New SqlClient.SqlConnection(CurrentDatabase)
            Dim cmd As SqlClient.SqlCommand = con.CreateCommand
            cmd.CommandTimeout = 600
            bworker.ReportProgress(0, "Leser backupfil fra disk på SQL server...")
            cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
            con.Open()
            Dim version As Version
            Try
                version = New Version(cmd.ExecuteScalar)
            Catch ex As Exception
                version = New Version(0, 0)
            End Try
            ' Reading a server file into the client relies on OPENROWSET BULK. Servers below major
            ' version 9, or whose version cannot be read, are therefore rejected with a warning.
            If version.Major < 9 Then
                con.Close()
                Throw New WarningException("Du må oppgradere din SQL server for å benytte sending av backup." & vbCrLf & vbCrLf & "Henting av data fra SQL til klient fungerer på SQL Server 2005 og høyere.")
            End If
            ' OPENROWSET with SINGLE_BLOB returns the whole file as one row with one binary
            ' column. The server opens the file itself, so the path is resolved on the SQL Server
            ' machine.
            cmd.CommandText = "Select * from OPENROWSET(BULK N'" & Replace(Args.FileName, "'", "''") & "', SINGLE_BLOB) as bck"
            Dim tempfile As String = Path.GetTempFileName
            ' GetTempFileName creates an empty file, so appending to it writes from its start.
            Dim fstream As New FileStream(tempfile, FileMode.Append)
            Dim writer As New BinaryWriter(fstream)
            ' SequentialAccess lets the column be read in chunks with GetBytes instead of loading
            ' the whole blob into memory first.
            Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
            Dim BufferSize As Integer = 1000
            Dim buffer(BufferSize - 1) As Byte
            Dim retVal As Long
            Dim startIndex As Long
            Dim datalength As Long
            While reader.Read
                ' GetBytes with a Nothing buffer returns the total length of the blob. That length
                ' drives the percentage and the megabyte figure in the status text.
                datalength = reader.GetBytes(0, 0, Nothing, 0, 0)
                retVal = reader.GetBytes(0, startIndex, buffer, 0, BufferSize)
                ' Full 1000-byte chunks are written, and the offset advances until a read returns
                ' fewer bytes. A 2,500-byte file, for example, gives two full chunks and then a
                ' read of 500 that is written after this loop.
                While retVal = BufferSize
                    writer.Write(buffer)
                    writer.Flush()
                    startIndex += retVal
                    bworker.ReportProgress(startIndex / datalength * 100, "Mottar backupdata fra SQL server... " & (datalength / (1024 * 1024)).ToString("0.0") & "Mb")
                    If bworker.CancellationPending Then
                        writer.Dispose()
                        fstream.Dispose()
                        reader.Close()
                        con.Close()
                        e.Cancel = True
                        File.Delete(tempfile)
                        Return
                    End If
                    'Read the next chunk.
                    retVal = reader.GetBytes(0, startIndex, buffer, 0, BufferSize)
                End While
                ' Writes only the bytes of the last, partial chunk. When the length is an exact
                ' multiple of 1000, this count is 0.
                writer.Write(buffer, 0, retVal)
                writer.Flush()
                writer.Dispose()
                fstream.Dispose()
            End While
            reader.Close()
            con.Close()
            ' A zero length means an empty file or no returned data, and it is reported as not
            ' found on the server.
            If datalength = 0 Then
                File.Delete(tempfile)
                Throw New WarningException("Fant ikke " & Args.FileName & " på sql serveren")
            End If
            bworker.ReportProgress(0, "Pakker backupdata..." & (datalength / (1024 * 1024)).ToString("0.0") & "Mb")
            ' The zip goes to the client's temp folder under the backup's name with a .zip
            ' extension, so Shop.bak becomes Shop.zip. Its single entry keeps the original file
            ' name, and BestSpeed favours packing time over size.
            Dim zipfile As String = Path.Combine(Path.GetTempPath, Path.ChangeExtension(Path.GetFileName(Args.FileName), ".zip"))
            Dim zip As New C1ZipFile(zipfile, True)
            zip.CompressionLevel = CompressionLevelEnum.BestSpeed
            Dim zipprogress As New ZipProgressReporter
            zipprogress.worker = bworker
            AddHandler zip.Progress, AddressOf zipprogress.UpdateZipStatus
            zip.Entries.Add(tempfile, Path.GetFileName(Args.FileName))
            zip.Comment = "Backup av GaldeRel lisens " & Args.LicenceNo & " - " & Args.LicenceName
            zip.Close()
            zipprogress = Nothing
            File.Delete(tempfile)
            ' ZipProgressReporter stops compression through e.Cancel, so a pending cancellation is
            ' checked after the zip closes and the partial zip is deleted.
            If bworker.CancellationPending Then
                e.Cancel = True
                File.Delete(zipfile)
                Return
            End If
            ' FTP takes priority: the e-mail branch runs only when no FTP address is given.
            ' BackupEmail still receives the outcome mail either way.
            If Args.FTPAddress <> String.Empty Then
                bworker.ReportProgress(0, "Laster opp backup til FTP... ")
                Dim zipfilename = Path.ChangeExtension(Path.GetFileName(Args.FileName), ".zip")
                ' Uploads first go to a name unique to this machine and session; Shop.bak on
                ' computer POS1 in session 2 gives Shop.POS12.zip. A half-finished upload
                ' therefore never replaces the previous backup, which is swapped out only after
                ' the transfer completes.
                Dim zipfileinprogressname = Path.ChangeExtension(Path.GetFileName(Args.FileName), My.Computer.Name & Process.GetCurrentProcess.SessionId & ".zip")
                Dim fZipfile As New FileStream(zipfile, FileMode.Open)
                Dim ftp As New Ftp
                ftp.Server = Args.FTPAddress
                ' A catalog is appended to the server address as a path segment after a slash.
                If Args.FTPCatalog <> String.Empty Then
                    ftp.Server &= "/" & Args.FTPCatalog
                End If
                ftp.User = Args.FTPUser
                ftp.Password = Args.FTPPassword
                ftp.Port = Args.FTPPort
                ' The buffer is a hundredth of the zip size, so each write moves the progress by
                ' about one percent. A 250,000-byte zip, for example, is sent in 2,500-byte
                ' blocks.
                Dim ftpBufferSize As Long = CLng(fZipfile.Length / 100)
                Dim ftpBuffer(CInt(ftpBufferSize - 1)) As Byte
                ' The first block is read before the retry label. A fresh start, or a retry before
                ' anything was sent, writes from this already filled buffer.
                Dim bytesread As Long = fZipfile.Read(ftpBuffer, 0, CInt(ftpBufferSize))
                Dim bytessent As Long = 0
                Dim Retries As Integer
' Every retry jumps back here, reports the current percentage and opens a new remote stream.
RetryFTPSend:
                bworker.ReportProgress(bytessent / fZipfile.Length * 100, "Laster opp backup til FTP... " & (fZipfile.Length / (1024 * 1024)).ToString("0.0") & "Mb")
                Try
                    Dim ftpStream As Stream
                    ' On a retry after data was sent, the remote file's size decides where the
                    ' upload continues.
                    If bytessent > 0 Then
                        'Resume
                        Dim fsize As Long
                        fsize = ftp.FileSize(zipfileinprogressname)
                        ' A remote file larger than what was sent means it changed, so the upload
                        ' restarts from byte 0. Otherwise the upload is appended and the local
                        ' file is positioned at the remote size; with 40,000 bytes on the server,
                        ' reading resumes at offset 40,000.
                        If fsize > bytessent Then
                            'Filen er endret! Start på nytt
                            ftpStream = ftp.UploadFile(zipfileinprogressname)
                            fZipfile.Position = 0
                            bytessent = 0
                        Else
                            ftpStream = ftp.AppendFile(zipfileinprogressname)
                            fZipfile.Position = fsize
                        End If
                        bytesread = fZipfile.Read(ftpBuffer, 0, CInt(ftpBufferSize))
                    Else
                        'Start
                        ftpStream = ftp.UploadFile(zipfileinprogressname)
                    End If
                    ' Sends block by block until the local zip is exhausted, checking for
                    ' cancellation before each write.
                    While (bytesread > 0)
                        If bworker.CancellationPending Then
                            ftp.CloseStream()
                            e.Cancel = True
                            fZipfile.Dispose()
                            File.Delete(zipfile)
                            Return
                        End If
                        ftpStream.Write(ftpBuffer, 0, bytesread)
                        bytessent += bytesread
                        bworker.ReportProgress(bytessent / fZipfile.Length * 100, "Laster opp backup til FTP... " & (fZipfile.Length / (1024 * 1024)).ToString("0.0") & "Mb")
                        bytesread = fZipfile.Read(ftpBuffer, 0, CInt(ftpBufferSize))
                    End While
                    fZipfile.Dispose()
                    ftp.CloseStream()
                    File.Delete(zipfile)
                    ' After a complete upload the old backup under the final name is deleted, and
                    ' the temporary name is renamed to it. If either step fails, the send still
                    ' counts as successful, with a warning naming the file that holds the upload.
                    Try
                        ftp.DeleteFile(zipfilename)
                    Catch ex As Exception
                        e.Result = "Backup advarsel. " & vbCrLf & "Backup er lastet opp til FTP, men eksisterende backupfil kunne ikke slettes. " & vbCrLf & "Backupen er lagret som " & zipfileinprogressname
                        Return
                    End Try
                    Try
                        ftp.RenameFile(zipfileinprogressname, zipfilename)
                    Catch ex As Exception
                        e.Result = "Backup advarsel. " & vbCrLf & "Backup er lastet opp til FTP, men backupfil kunne ikke omdøpes. " & vbCrLf & "Backupen er lagret som " & zipfileinprogressname
                        Return
                    End Try
                    e.Result = "Backup OK. " & vbCrLf & "Backup er lastet opp til FTP som " & zipfilename
                Catch ex As Exception
                    Dim webex As Net.WebException = TryCast(ex, Net.WebException)
                    ' FTP login failures are rethrown at once, because retrying with the same
                    ' credentials would fail the same way. All other errors are retried.
                    If webex IsNot Nothing AndAlso webex.Status = Net.WebExceptionStatus.ProtocolError Then
                        Dim ftpresp As Net.FtpWebResponse = TryCast(webex.Response, Net.FtpWebResponse)
                        If ftpresp IsNot Nothing Then
                            Select Case ftpresp.StatusCode
                                Case Net.FtpStatusCode.NotLoggedIn, Net.FtpStatusCode.NeedLoginAccount, Net.FtpStatusCode.AccountNeeded
                                    Throw
                            End Select
                        End If
                    End If
                    ' Retries counts the retries already made. With the limit set at more than 10,
                    ' eleven retries follow the first attempt, and the twelfth failure is rethrown
                    ' after the local zip is removed.
                    If Retries > 10 Then
                        fZipfile.Dispose()
                        ftp.CloseStream()
                        File.Delete(zipfile)
                        Throw
                    End If
                    ' Waits 31 seconds, counting down from 30 to 0 in the status text and checking
                    ' each second for cancellation.
                    For i As Integer = 30 To 0 Step -1
                        If bworker.CancellationPending Then
                            e.Cancel = True
                            fZipfile.Dispose()
                            ftp.CloseStream()
                            File.Delete(zipfile)
                            Return
                        End If
                        bworker.ReportProgress(bytessent / fZipfile.Length * 100, "FTP feil! Prøver på nytt (" & i & ")")
                        System.Threading.Thread.Sleep(1000)
                    Next
                    ' The broken stream is closed before the next attempt opens a new one.
                    ftp.CloseStream()
                    Retries += 1
                    GoTo RetryFTPSend
                End Try
            Else
                bworker.ReportProgress(0, "Sender backup på e-post til " & Args.BackupEmail)
                Dim emailer As New EmailAsyncReporter
                Dim asyncresult As New PELLANOR.Email
                Dim usertoken As String = "Ct"
                AddHandler asyncresult.SendEmailAsyncResult, AddressOf emailer.SendCompleted
                ' Without FTP the zip is mailed. SendEmailAsync starts the send and raises
                ' SendEmailAsyncResult when done, which EmailAsyncReporter turns into flags. The
                ' token "Ct" identifies this send so CancelAsyncEmail can stop it.
                asyncresult.SendEmailAsync(False, Args.LicenceNo, Args.SMTPSender, Args.SMTPSenderName, Args.BackupEmail, "Backup av " & Args.LicenceNo & " - " & Args.LicenceName, "Backup er lagt ved...", usertoken, New no.galderel.webservices.EmailAttachment() {Email.MakeAttachment(zipfile, Nothing, no.galderel.webservices.AttachmentTypeEnum.Unknown, 0)})
                File.Delete(zipfile)
                ' Polls once a second until the mail completes, repeating the status so the caller
                ' can cancel in the meantime.
                While Not emailer.Finished
                    bworker.ReportProgress(0, "Sender backup på e-post til " & Args.BackupEmail)
                    If bworker.CancellationPending Then
                        asyncresult.CancelAsyncEmail(usertoken)
                        e.Cancel = True
                        Return
                    End If
                    System.Threading.Thread.Sleep(1000)
                End While
                ' An empty or blank mail result means success. Any other text is the error, and it
                ' is thrown so the completion handler reports a failed backup with that message.
                If String.IsNullOrWhiteSpace(emailer.Result) Then
                    e.Result = "Backup er sendt på e-post."
                    Return
                Else
                    e.Result = "Backup er ikke sendt på e-post. " & vbCrLf & "(" & emailer.Result & ")"
                    Throw New Exception(emailer.Result)
                End If
            End If
        Else
            ' This text reaches RunWorkerCompleted as a normal result, because nothing is thrown.
            e.Result = "Det er ikke angitt noen e-post adresse."
        End If
    End Sub
    ''' <summary>
    ''' Restores the backup file Filename over the database named in CurrentDatabase, keeping that
    ''' database's current data and log file locations. Returns an empty string on success or a
    ''' failure message with the error text.
    ''' </summary>
    Public Shared Function RestoreDatabase(ByVal Filename As String) As String
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        Try
            con.Open()
            Dim cmd As SqlClient.SqlCommand = con.CreateCommand
            cmd.Parameters.AddWithValue("FileName", Filename)
            cmd.Parameters.AddWithValue("Destination", DataBaseName(CurrentDatabase))
            ' RESTORE FILELISTONLY lists the files inside the backup. Column 0 is the logical
            ' name, column 1 the physical path, and column 2 the type, D for data and L for log.
            cmd.CommandText = "Restore filelistonly from disk=@filename"
            Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader
            Dim MdfSource As String = String.Empty
            Dim LdfSource As String = String.Empty
            Dim MdfDest As String = String.Empty
            Dim LdfDest As String = String.Empty
            While reader.Read
                If reader.GetString(2) = "D" Then
                    MdfSource = reader.GetString(0)
                ElseIf reader.GetString(2) = "L" Then
                    LdfSource = reader.GetString(0)
                End If
            End While
            reader.Close()
            cmd.CommandText = "Select filename, status from sysfiles"
            reader = cmd.ExecuteReader
            While reader.Read
                ' sysfiles gives the physical paths of the current database's files, and status
                ' bit 64 marks the log file.
                If (reader.GetInt32(1) And 64) = 64 Then
                    LdfDest = reader.GetString(0).Trim
                Else
                    MdfDest = reader.GetString(0).Trim
                End If
            End While
            reader.Close()
            con.Close()
            ' Pooled connections would keep the database in use, so pools are cleared before the
            ' restore replaces it.
            SqlClient.SqlConnection.ClearPool(con)
            SqlClient.SqlConnection.ClearAllPools()
            ' The restore runs from master: the database name inside the connection string is
            ' swapped, so 'Server=S;Database=Shop' becomes 'Server=S;Database=Master'.
            con.ConnectionString = CurrentDatabase.Replace(con.Database, "Master")
            con.Open()
            cmd.Parameters.AddWithValue("Mdf", MdfSource)
            cmd.Parameters.AddWithValue("MdfDest", MdfDest)
            cmd.Parameters.AddWithValue("Ldf", LdfSource)
            cmd.Parameters.AddWithValue("LdfDest", LdfDest)
            ' WITH REPLACE overwrites the existing database. Each MOVE maps a logical file from
            ' the backup onto the path the current file occupies, so a backup taken elsewhere
            ' lands where this database lives. The restore may run up to 600 seconds.
            cmd.CommandText = "Restore database @Destination from disk=@Filename with replace, move @Mdf to @MdfDest, move @Ldf to @LdfDest"
            cmd.CommandTimeout = 600
            cmd.ExecuteNonQuery()
            ' After the restore, every row in the restored database's users table is deleted.
            cmd.CommandText = "Delete from " & DataBaseName(CurrentDatabase) & "..users"
            cmd.ExecuteNonQuery()
            Return String.Empty
        Catch ex As Exception
            Return "Restore feilet." & vbCrLf & "(" & ex.Message & ")"
        Finally
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Copies Source into a new or replaced database named Destination on the same server through a
    ''' backup file, then writes logo into the copy's setup table. Nothing is caught, so any SQL or
    ''' image error reaches the caller.
    ''' </summary>
    Public Shared Sub CopyDatabase(ByVal Source As String, ByVal Destination As String, ByVal logo As Image)
        Dim MainCon As New SqlClient.SqlConnection(CurrentDatabase)
        MainCon.Open()
        Dim cmd As SqlClient.SqlCommand = MainCon.CreateCommand
        cmd.Parameters.AddWithValue("Source", Source)
        cmd.Parameters.AddWithValue("Destination", Destination)
        ' The backup file has a fixed name, and WITH INIT overwrites it on every copy.
        cmd.Parameters.AddWithValue("FileName", "ALTALIOTempDemo.DAT")
        cmd.CommandText = "Backup database @Source to disk=@Filename with init"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "Restore filelistonly from disk=@FileName"
        Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader
        Dim OldMdf As String = String.Empty
        Dim MdfPath As String = String.Empty
        Dim OldLdf As String = String.Empty
        While reader.Read
            If reader.GetString(2) = "D" Then
                OldMdf = reader.GetString(0)
                ' The directory of the source data file is kept so the copy's files are placed
                ' beside it.
                MdfPath = IO.Path.GetDirectoryName(reader.GetString(1))
            ElseIf reader.GetString(2) = "L" Then
                OldLdf = reader.GetString(0)
            End If
        End While
        reader.Close()
        cmd.Parameters.AddWithValue("Mdf", OldMdf)
        ' The copy's files are named after Destination. With the source data file in C:\Data and
        ' Destination Demo, they become C:\Data\Demo.MDF and C:\Data\Demo_Log.Ldf.
        cmd.Parameters.AddWithValue("MdfDest", MdfPath & "\" & Destination & ".MDF")
        cmd.Parameters.AddWithValue("Ldf", OldLdf)
        cmd.Parameters.AddWithValue("LdfDest", MdfPath & "\" & Destination & "_Log.Ldf")
        cmd.CommandText = "Restore database @Destination from disk=@Filename with replace, move @Mdf to @MdfDest, move @Ldf to @LdfDest"
        cmd.ExecuteNonQuery()
        ' Every row of setup in the copy gets the encoded logo bytes through an image parameter.
        cmd.CommandText = "Update " & Destination & "..setup set logo=@Logo"
        cmd.Parameters.Add("Logo", SqlDbType.Image)
        Dim str As New MemoryStream
        Dim eparams As New Imaging.EncoderParameters(1)
        eparams.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, 90L)
        Dim jpgEncoder As Imaging.ImageCodecInfo = Nothing
        ' Searches the installed image encoders for the one whose format is PNG. If found, the
        ' logo is saved with it and the quality parameter of 90; if not, the logo is saved as GIF.
        Dim encoders As Imaging.ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        For Each encoder In encoders
            If encoder.FormatID = Imaging.ImageFormat.Png.Guid Then
                jpgEncoder = encoder
                Exit For
            End If
        Next
        If jpgEncoder Is Nothing Then
            logo.Save(str, Imaging.ImageFormat.Gif)
        Else
            logo.Save(str, jpgEncoder, eparams)
        End If
        cmd.Parameters("Logo").Value = str.ToArray
        cmd.ExecuteNonQuery()
        MainCon.Close()
    End Sub
    ''' <summary>
    ''' Reports whether a connection can be opened with the given string. An empty string returns
    ''' False at once, and any failure to open also returns False.
    ''' </summary>
    Public Shared Function CheckConnectionString(ByVal ConnectionString As String, ByVal Timeout As Integer) As Boolean
        If ConnectionString = String.Empty Then
            Return False
        End If
        ' A timeout of 0 or less becomes 15 seconds, and the value is appended to the string as
        ' Connection Timeout.
        If Timeout <= 0 Then Timeout = 15
        Dim con As New SqlClient.SqlConnection(ConnectionString & ";Connection Timeout=" & Timeout)
        Try
            con.Open()
        Catch ex As Exception
            Return False
        End Try
        con.Close()
        Return True
    End Function
    Public Shared Function CreateDataBase(ByVal Server As String, ByVal DataBase As String) As String
        Return CreateDataBase(Server, DataBase, String.Empty, String.Empty)
    End Function
    ''' <summary>
    ''' Makes sure a database exists on Server and returns a connection string to it. An empty User
    ''' selects Windows authentication; otherwise User and Password are used, for both the master
    ''' connection and the returned string.
    ''' </summary>
    Public Shared Function CreateDataBase(ByVal Server As String, ByVal DataBase As String, ByVal User As String, ByVal Password As String) As String
        Dim ConStr As String = "Server=" & Server & ";Database=Master"
        If User = String.Empty Then
            ConStr &= ";Integrated Security=SSPI"
        Else
            ConStr &= ";User=" & User & ";Password=" & Password
        End If
        Dim con As New SqlClient.SqlConnection(ConStr)
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.Parameters.AddWithValue("name", DataBase)
        cmd.CommandText = "select dbid from sysdatabases where name=@name"
        con.Open()
        ' When no row matches, ExecuteScalar returns Nothing, which VB compares equal to 0, so a
        ' missing database takes this branch.
        If cmd.ExecuteScalar = 0 Then
            ' The name goes unquoted into CREATE DATABASE, so only letters, digits and underscore
            ' are accepted, and anything else throws an ArgumentException. The name of an existing
            ' database is not checked.
            If Regex.IsMatch(DataBase, "[^a-zA-Z0-9_]") Then
                Throw New ArgumentException("Database navn kan kun inneholde bokstaver, tall og _")
            End If
            cmd.CommandText = "Create Database " & DataBase
            cmd.ExecuteNonQuery()
        End If
        con.Close()
        ' For example, Server POS1\SQLEXPRESS, database Shop and no user give
        ' 'Server=POS1\SQLEXPRESS;Database=Shop;Integrated Security=SSPI'.
        If User = String.Empty Then
            ConStr = "Server=" & Server & ";Database=" & DataBase & ";Integrated Security=SSPI"
        Else
            ConStr = "Server=" & Server & ";Database=" & DataBase & ";User=" & User & ";Password=" & Password
        End If
        Return ConStr
    End Function
    ''' <summary>
    ''' The connection string used by every method here that takes no connection string of its own.
    ''' It must be set before any of them run.
    ''' </summary>
    Public Shared Property CurrentDatabase As String
        Get
            Return mCurrentDatabase
        End Get
        Set(ByVal value As String)
            mCurrentDatabase = value
        End Set
    End Property
    Private Shared mCurrentDatabase As String
    ''' <summary>
    ''' Reads the value of the User key from a connection string, comparing keys without regard to
    ''' case, and returns the empty string when the key is absent. Only the text between the first
    ''' and second '=' of the pair is returned. Keys are not trimmed, so 'User Id=sa' or ' User=sa'
    ''' do not match.
    ''' </summary>
    Public Shared ReadOnly Property UserName(ByVal ConnectionString As String) As String
        Get
            Dim sep() As String = Split(ConnectionString, ";")
            For Each val As String In sep
                If UCase(Split(val, "=")(0)) = "USER" Then
                    Return Split(val, "=")(1)
                End If
            Next
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Parses the Password key the same way as UserName.
    ''' </summary>
    Public Shared ReadOnly Property Password(ByVal ConnectionString As String) As String
        Get
            Dim sep() As String = Split(ConnectionString, ";")
            For Each val As String In sep
                If UCase(Split(val, "=")(0)) = "PASSWORD" Then
                    Return Split(val, "=")(1)
                End If
            Next
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Parses the Database key the same way; 'Server=S;Database=Shop' gives 'Shop'. Backup, restore
    ''' and schema methods here use it to name the current database in SQL.
    ''' </summary>
    Public Shared ReadOnly Property DataBaseName(ByVal ConnectionString As String) As String
        Get
            Dim sep() As String = Split(ConnectionString, ";")
            For Each val As String In sep
                If UCase(Split(val, "=")(0)) = "DATABASE" Then
                    Return Split(val, "=")(1)
                End If
            Next
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Parses the Server key the same way.
    ''' </summary>
    Public Shared ReadOnly Property ServerName(ByVal ConnectionString As String) As String
        Get
            Dim sep() As String = Split(ConnectionString, ";")
            For Each val As String In sep
                If UCase(Split(val, "=")(0)) = "SERVER" Then
                    Return Split(val, "=")(1)
                End If
            Next
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Returns the SQL Server machine's current time from getdate(), not the client's clock.
    ''' </summary>
    Public Shared Function GetDateTime() As DateTime
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        con.Open()
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.CommandText = "Select getdate()"
        Dim ret As DateTime = cmd.ExecuteScalar
        con.Close()
        Return ret
    End Function
    ''' <summary>
    ''' Runs any SQL text against CurrentDatabase and returns the first column of the first row, or
    ''' Nothing when there are no rows. Errors reach the caller.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal SqlQuery As String) As Object
        Dim Result As Object
        Using con As New SqlClient.SqlConnection(CurrentDatabase)
            Dim cmd As New SqlClient.SqlCommand(SqlQuery, con)
            con.Open()
            Result = cmd.ExecuteScalar
        End Using
        Return Result
    End Function
    Public Shared Function GetDbVersion() As Version
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        con.Open()
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.CommandText = "Select DbVersion from Setup"
        Dim ret As Version
        Try
            Dim sw As New Stopwatch
            sw.Start()
            ret = New Version(cmd.ExecuteScalar)

            sw.Stop()
            DbStatistics.InitStatistics(sw.Elapsed.Ticks)

        Catch ex As Exception
            ret = New Version(0, 0, 0, 0)
        End Try
        con.Close()
        Return ret
    End Function
    ''' <summary>
    ''' Writes the version text to DbVersion in every row of Setup, where GetDbVersion reads it
    ''' back.
    ''' </summary>
    Public Shared Sub SetDbVersion(ByVal Version As Version)
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        con.Open()
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.CommandText = "Update Setup set DbVersion='" & Version.ToString & "'"
        cmd.ExecuteNonQuery()
        con.Close()
    End Sub
    ''' <summary>
    ''' Drops the index only when one with that name exists on Table. Any error, including a failed
    ''' connection, is swallowed.
    ''' </summary>
    Public Shared Sub DropIndex(ByVal IndexName As String, ByVal Table As String)
        Using con As New SqlClient.SqlConnection(CurrentDatabase)
            Using cmd As New SqlClient.SqlCommand("if exists (select 1 from sys.indexes where name='" & IndexName & "' and object_id=object_id('" & Table & "')) drop index " & IndexName & " on " & Table, con)
                Try
                    con.Open()
                    cmd.ExecuteNonQuery()
                Catch ex As Exception

                End Try
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Creates an index on a user table when no index of that name exists. With Recreate, it
    ''' rebuilds an existing index whose key or included columns differ from Columns and
    ''' IncludeColumns, both comma-separated lists. Nothing happens when Table is not a user table.
    ''' </summary>
    Public Shared Sub CreateIndex(ByVal IndexName As String, ByVal Table As String, ByVal Columns As String, Optional ByVal IncludeColumns As String = "", Optional ByVal Recreate As Boolean = False)
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        con.Open()
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.CommandTimeout = 600
        cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
        Dim version As Version
        Try
            version = New Version(cmd.ExecuteScalar)
        Catch ex As Exception
            ' A version that cannot be read is treated as 8.0, which selects the older syntax
            ' below.
            version = New Version(8, 0)
        End Try
        cmd.Parameters.AddWithValue("Table", Table)
        cmd.CommandText = "Select id from sysobjects where type='U' and name=@Table"
        Dim TableId As Integer = cmd.ExecuteScalar
        If TableId > 0 Then
            ' The name is looked up in sysindexes across the whole database, not only on this
            ' table.
            cmd.CommandText = "Select count(*) from sysindexes where name='" & IndexName & "'"
            If cmd.ExecuteScalar = 0 Then
                If String.IsNullOrEmpty(IncludeColumns) Then
                    cmd.CommandText = "create index " & IndexName & " on " & Table & " (" & Columns & ")"
                Else
                    ' Below major version 9, included columns become extra key columns; Columns
                    ' 'A' with IncludeColumns 'B' gives the key (A,B).
                    If version.Major < 9 Then
                        cmd.CommandText = "create index " & IndexName & " on " & Table & " (" & Columns & "," & IncludeColumns & ")"
                    Else
                        cmd.CommandText = "create index " & IndexName & " on " & Table & " (" & Columns & ") include (" & IncludeColumns & ")"
                    End If
                End If
                cmd.ExecuteNonQuery()
            ElseIf Recreate Then
                Dim drop As Boolean = False
                ' Servers below version 9 lack the catalog views used for the comparison, so their
                ' index is always rebuilt.
                If version.Major < 9 Then
                    drop = True
                Else
                    'Tester om selve indeksen er ok
                    cmd.CommandText = "select sc.name, ic.is_included_column from sys.indexes as si " & _
                    "inner join sys.index_columns as ic on ic.object_id = si.object_id and ic.index_id = si.index_id " & _
                    "inner join sys.columns as sc on sc.object_id = ic.object_id and sc.column_id = ic.column_id " & _
                    "where si.object_id=@TableId and si.name=@IdxName order by ic.index_column_id"
                    ' Rows come back in index_column_id order and are split into key columns and
                    ' included columns.
                    cmd.Parameters.AddWithValue("TableId", TableId)
                    cmd.Parameters.AddWithValue("IdxName", IndexName)
                    Dim IdxColumns As New List(Of String)
                    Dim IdxIncludeColumns As New List(Of String)
                    Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            If reader.GetBoolean(1) Then
                                IdxIncludeColumns.Add(reader.GetString(0))
                            Else
                                IdxColumns.Add(reader.GetString(0))
                            End If
                        End While
                    End If
                    reader.Close()
                    ' Key columns must match in count and order, compared without regard to case
                    ' and with spaces trimmed from the requested names. For example, requesting
                    ' 'ArtNo, Date' against an index on ArtNo alone differs in count and forces a
                    ' rebuild.
                    Dim columnList() As String = Columns.Split(",")
                    If columnList.Length <> IdxColumns.Count Then
                        drop = True
                    Else
                        For i As Integer = 0 To columnList.Length - 1
                            If columnList(i).ToLower.Trim <> IdxColumns(i).ToLower Then
                                drop = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not drop Then
                        ' When no included columns are requested, any included column on the index
                        ' forces a rebuild. Otherwise the included lists are compared the same way
                        ' as the keys.
                        If String.IsNullOrEmpty(IncludeColumns) Then
                            If IdxIncludeColumns.Count > 0 Then
                                drop = True
                            End If
                        Else
                            columnList = IncludeColumns.Split(",")
                            If columnList.Length <> IdxIncludeColumns.Count Then
                                drop = True
                            Else
                                For i As Integer = 0 To columnList.Length - 1
                                    If columnList(i).ToLower.Trim <> IdxIncludeColumns(i).ToLower Then
                                        drop = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                If drop Then
                    ' Drop syntax differs by version: Table.Index below version 9, and Index ON
                    ' Table from version 9 on.
                    If version.Major < 9 Then
                        cmd.CommandText = "drop index " & Table & "." & IndexName
                    Else
                        cmd.CommandText = "drop index " & IndexName & " on " & Table
                    End If
                    cmd.ExecuteNonQuery()
                    If String.IsNullOrEmpty(IncludeColumns) Then
                        cmd.CommandText = "create index " & IndexName & " on " & Table & " (" & Columns & ")"
                    Else
                        If version.Major < 9 Then
                            cmd.CommandText = "create index " & IndexName & " on " & Table & " (" & Columns & "," & IncludeColumns & ")"
                        Else
                            cmd.CommandText = "create index " & IndexName & " on " & Table & " (" & Columns & ") include (" & IncludeColumns & ")"
                        End If
                    End If
                    cmd.ExecuteNonQuery()
                End If
            End If
        End If
        con.Close()
    End Sub
    ''' <summary>
    ''' Creates or updates a schema-bound view with a unique clustered index on ColumnToIndex, which
    ''' makes it an indexed view. Query is the select text that follows AS, and the index is always
    ''' named Idx_ plus the view name.
    ''' </summary>
    Public Shared Sub CreateView(ByVal Name As String, ByVal Query As String, ByVal ColumnToIndex As String)
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        con.Open()
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.CommandTimeout = 600
        cmd.CommandText = "SELECT SERVERPROPERTY('productversion')"
        Dim version As Version
        Try
            version = New Version(cmd.ExecuteScalar)
        Catch ex As Exception
            version = New Version(8, 0)
        End Try
        cmd.Parameters.AddWithValue("name", Name)
        ' The stored definition comes from information_schema.views below version 9 and from
        ' sys.sql_modules from version 9 on. When there is no row, oldquery stays Nothing.
        If version.Major < 9 Then
            cmd.CommandText = "SELECT view_definition from information_schema.views where table_name=@name"
        Else
            cmd.CommandText = "SELECT SM.definition FROM sys.objects O JOIN sys.sql_modules SM ON o.object_id = SM.object_id WHERE o.type = 'V' and o.name=@name"
        End If
        Dim oldquery As String = cmd.ExecuteScalar
        cmd.Parameters.Clear()
        ' Creating an indexed view requires these session settings, so they are set on this
        ' connection before any create or alter.
        cmd.CommandText = "SET NUMERIC_ROUNDABORT OFF;SET ANSI_PADDING, ANSI_WARNINGS, CONCAT_NULL_YIELDS_NULL, ARITHABORT, QUOTED_IDENTIFIER, ANSI_NULLS ON"
        cmd.ExecuteNonQuery()
        If oldquery Is Nothing Then
            cmd.CommandText = "create view " & Name & " with schemabinding as " & Query
            cmd.ExecuteNonQuery()
            cmd.CommandText = "create unique clustered index Idx_" & Name & " on " & Name & " (" & ColumnToIndex & ")"
            cmd.ExecuteNonQuery()
        Else
            ' The stored text is compared exactly, case and spacing included, with the create
            ' statement this method would issue. Any difference leads to ALTER VIEW.
            If oldquery <> "create view " & Name & " with schemabinding as " & Query Then
                cmd.CommandText = "alter view " & Name & " with schemabinding as " & Query
                cmd.ExecuteNonQuery()
            End If
            ' Altering a view drops its indexes, so the clustered index is looked up by name on
            ' this view's id and created again when missing.
            cmd.CommandText = "Select id from sysobjects where type='V' and name='" & Name & "'"
            Dim Id As Integer = cmd.ExecuteScalar
            cmd.CommandText = "Select count(*) from sysindexes where name='Idx_" & Name & "' and id=" & Id
            If cmd.ExecuteScalar = 0 Then
                cmd.CommandText = "create unique clustered index Idx_" & Name & " on " & Name & " (" & ColumnToIndex & ")"
                cmd.ExecuteNonQuery()
            End If
        End If
        con.Close()
    End Sub

    ''' <summary>
    ''' Brings Table in line with the ColumnDef list. It creates the whole table when the table does
    ''' not exist; otherwise it adds missing columns and adjusts the type, nullability, default and
    ''' foreign key of existing ones. ColumnDef must contain at least one entry.
    ''' </summary>
    Public Shared Sub UpdateTable(ByVal Table As String, ByVal ColumnDef() As ColumnDef)
        Dim con As New SqlClient.SqlConnection(CurrentDatabase)
        con.Open()
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        cmd.CommandTimeout = 300
        'Ser om tabellen eksisterer
        cmd.Parameters.AddWithValue("name", Table)
        cmd.CommandText = "Select id from sysobjects where type='U' and name=@name"
        Dim Id As Integer = cmd.ExecuteScalar
        ' sysobjects returns Nothing for a missing user table, which converts to an Id of 0.
        If Id = 0 Then
            'Tabell eksisterer ikke
            cmd.CommandText = "Create table " & Table & " (" & ColumnDef(0).ColumnName & " " & ColumnDef(0).ColumnType
            If Not ColumnDef(0).AllowNulls Then
                cmd.CommandText &= " NOT NULL"
            End If
            If ColumnDef(0).StandardValue <> String.Empty Then
                cmd.CommandText &= " DEFAULT " & ColumnDef(0).StandardValue
            End If
            ' An identity column also becomes the primary key, and a foreign key clause is
            ' appended after its column.
            If ColumnDef(0).Identity Then
                cmd.CommandText &= " IDENTITY(1,1) PRIMARY KEY"
            End If
            If ColumnDef(0).ForeignTable <> String.Empty Then
                cmd.CommandText &= " foreign key (" & ColumnDef(0).ColumnName & ") REFERENCES " & ColumnDef(0).ForeignTable & " (" & ColumnDef(0).ForeignColumn & ")"
            End If
            For i As Integer = 1 To ColumnDef.Length - 1
                cmd.CommandText &= ", " & ColumnDef(i).ColumnName & " " & ColumnDef(i).ColumnType
                If Not ColumnDef(i).AllowNulls Then
                    cmd.CommandText &= " NOT NULL"
                End If
                If ColumnDef(i).StandardValue <> String.Empty Then
                    cmd.CommandText &= " DEFAULT " & ColumnDef(i).StandardValue
                End If
                If ColumnDef(i).Identity Then
                    cmd.CommandText &= " IDENTITY(1,1) PRIMARY KEY"
                End If
                If ColumnDef(i).ForeignTable <> String.Empty Then
                    cmd.CommandText &= " foreign key (" & ColumnDef(i).ColumnName & ") REFERENCES " & ColumnDef(i).ForeignTable & " (" & ColumnDef(i).ForeignColumn & ")"
                End If
            Next
            cmd.CommandText &= ")"
            cmd.ExecuteNonQuery()
            ' Each foreign-key column from the second definition onward gets an index named
            ' IDX_<Table>_<Column>; Orders.CustomerId gives IDX_Orders_CustomerId. The loop start
            ' skips the first definition.
            For i As Integer = 1 To ColumnDef.Length - 1
                If ColumnDef(i).ForeignTable <> String.Empty Then
                    CreateIndex("IDX_" & Table & "_" & ColumnDef(i).ColumnName, Table, ColumnDef(i).ColumnName)
                End If
            Next
        Else
            'Tabell eksisterer. Ser om kolonnen finnes og har riktig utforming
            For i As Integer = 0 To ColumnDef.Length - 1
                ' Each column is checked separately; the reader row gives type name, precision,
                ' scale and nullability.
                Dim IsNullDif As Boolean = False
                Dim [CType] As String
                cmd.CommandText = "Select systypes.name, syscolumns.prec, syscolumns.scale, syscolumns.isnullable from syscolumns inner join systypes on syscolumns.xtype=systypes.xtype where syscolumns.id=" & Id & " and syscolumns.name='" & ColumnDef(i).ColumnName & "'"
                Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader
                If reader.Read Then
                    ' Nullability differences are ignored for identity columns.
                    If Convert.ToBoolean(reader.GetInt32(3)) <> ColumnDef(i).AllowNulls AndAlso Not ColumnDef(i).Identity Then
                        IsNullDif = True
                    End If
                    [CType] = reader(0)
                    ' For varchar and decimal the size is compared too. A stored varchar with
                    ' precision 30 yields 'varchar(30)', and decimal 18,2 yields 'decimal(18,2)';
                    ' a mismatch with ColumnType, ignoring case, marks the column with the
                    ' placeholder 'Must Change'.
                    Select Case [CType]
                        Case "varchar"
                            'varchar
                            If LCase(ColumnDef(i).ColumnType) <> LCase([CType] & "(" & reader(1) & ")") Then
                                [CType] = "Must Change"
                            End If
                        Case "decimal"
                            If LCase(ColumnDef(i).ColumnType) <> LCase([CType] & "(" & reader(1) & "," & reader(2) & ")") Then
                                [CType] = "Must Change"
                            End If
                    End Select
                Else
                    [CType] = String.Empty
                End If
                reader.Close()
                ' An empty type means the column is absent. It is added with the same clauses as
                ' in CREATE TABLE and, for a foreign key, gets its index.
                If [CType] = String.Empty Then
                    'Kolonnen finnes ikke. Legger den til
                    cmd.CommandText = "Alter table " & Table & " add " & ColumnDef(i).ColumnName & " " & ColumnDef(i).ColumnType
                    If Not ColumnDef(i).AllowNulls Then
                        cmd.CommandText &= " NOT NULL"
                    End If
                    If ColumnDef(i).StandardValue <> String.Empty Then
                        cmd.CommandText &= " DEFAULT " & ColumnDef(i).StandardValue
                    End If
                    If ColumnDef(i).Identity Then
                        cmd.CommandText &= " IDENTITY(1,1) PRIMARY KEY"
                    End If
                    If ColumnDef(i).ForeignTable <> String.Empty Then
                        cmd.CommandText &= " foreign key (" & ColumnDef(i).ColumnName & ") REFERENCES " & ColumnDef(i).ForeignTable & " (" & ColumnDef(i).ForeignColumn & ")"
                    End If
                    cmd.ExecuteNonQuery()
                    If ColumnDef(i).ForeignTable <> String.Empty Then
                        CreateIndex("IDX_" & Table & "_" & ColumnDef(i).ColumnName, Table, ColumnDef(i).ColumnName)
                    End If
                Else
                    'Finnes kolonnen. Ser om typen er endret
                    Try
                        ' timestamp columns are never altered. Otherwise the stored type is
                        ' compared with the start of ColumnType: stored int against 'int' matches,
                        ' while against 'bigint' it compares with 'big' and differs. The 'Must
                        ' Change' placeholder differs from any real type name, so it always leads
                        ' to an alter. Errors in these adjustments are swallowed for each column,
                        ' and the loop moves on.
                        If LCase([CType]) <> "timestamp" Then
                            If LCase([CType]) <> LCase(Left(ColumnDef(i).ColumnType, [CType].Length)) OrElse IsNullDif Then
                                ' Before a column becomes NOT NULL, existing nulls are set to
                                ' StandardValue, which is sent as a parameter.
                                If IsNullDif AndAlso Not ColumnDef(i).AllowNulls Then
                                    cmd.CommandText = "update " & Table & " set " & ColumnDef(i).ColumnName & "=@DefValue where " & ColumnDef(i).ColumnName & " is null"
                                    ' The DefValue parameter stays on cmd across loop passes, so
                                    ' it is reused when already present.
                                    If cmd.Parameters.Contains("DefValue") Then
                                        cmd.Parameters("DefValue").Value = ColumnDef(i).StandardValue 'Hvis kolonnen nå har null set til standardverdi
                                    Else
                                        cmd.Parameters.AddWithValue("DefValue", ColumnDef(i).StandardValue) 'Hvis kolonnen nå har null set til standardverdi
                                    End If
                                    cmd.ExecuteNonQuery()
                                End If
                                ' The alter always states NULL or NOT NULL explicitly, so
                                ' nullability follows AllowNulls.
                                cmd.CommandText = "alter table " & Table & " alter column " & ColumnDef(i).ColumnName & " " & ColumnDef(i).ColumnType
                                If Not ColumnDef(i).AllowNulls Then
                                    cmd.CommandText &= " NOT NULL"
                                Else
                                    cmd.CommandText &= " NULL"
                                End If
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                        ' Looks up the column's current default constraint, whose stored text is
                        ' wrapped in parentheses, so StandardValue 0 is compared as '(0)'. A
                        ' different default is dropped and re-added under the name
                        ' <Table>_<Column>Dflt, such as Orders_StatusDflt. A missing default is
                        ' added under that name.
                        If ColumnDef(i).StandardValue <> String.Empty Then
                            'Må ha riktig standardverdi på kolonnen
                            cmd.CommandText = "SELECT c_obj.name, com.text FROM sysobjects c_obj INNER JOIN syscomments com ON c_obj.id = com.id INNER JOIN sysobjects t_obj ON c_obj.parent_obj = t_obj.id INNER JOIN sysconstraints con ON c_obj.id = con.constid INNER JOIN syscolumns col ON t_obj.id = col.id AND con.colid = col.colid WHERE (t_obj.name = '" & Table & "') AND (col.name = '" & ColumnDef(i).ColumnName & "') AND (c_obj.xtype = 'D')"
                            reader = cmd.ExecuteReader
                            If reader.HasRows Then
                                reader.Read()
                                Dim Constraint As String = reader(0)
                                Dim ConstraintValue As String = reader(1)
                                reader.Close()
                                If LCase(ConstraintValue) <> LCase("(" & ColumnDef(i).StandardValue & ")") Then
                                    cmd.CommandText = "alter table " & Table & " drop constraint " & Constraint
                                    cmd.ExecuteNonQuery()
                                    cmd.CommandText = "alter table " & Table & " add constraint " & Table & "_" & ColumnDef(i).ColumnName & "Dflt default " & ColumnDef(i).StandardValue & " for " & ColumnDef(i).ColumnName
                                    cmd.ExecuteNonQuery()
                                End If
                            Else
                                reader.Close()
                                cmd.CommandText = "alter table " & Table & " add constraint " & Table & "_" & ColumnDef(i).ColumnName & "Dflt default " & ColumnDef(i).StandardValue & " for " & ColumnDef(i).ColumnName
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                        If ColumnDef(i).ForeignTable <> String.Empty Then
                            'Avhengighet. Ser om FK finnes
                            cmd.CommandText = "select sysconstraints.id from sysconstraints inner join sysreferences on sysconstraints.constid=sysreferences.constid inner join sysobjects on sysreferences.rkeyid=sysobjects.id inner join syscolumns on sysreferences.rkey1=syscolumns.colid and sysreferences.rkeyid=syscolumns.id inner join syscolumns as f on f.colid=sysreferences.fkey1 and f.id=sysreferences.fkeyid where sysobjects.name='" & ColumnDef(i).ForeignTable & "' and syscolumns.name='" & ColumnDef(i).ForeignColumn & "' and f.name='" & ColumnDef(i).ColumnName & "' and (sysconstraints.status&3)=3 and sysconstraints.id=" & Id
                            ' A sysconstraints status with both low bits set, value 3, marks a
                            ' foreign key. When no matching key from this column to
                            ' ForeignTable.ForeignColumn exists, ExecuteScalar yields Nothing and
                            ' the key is added.
                            If Not cmd.ExecuteScalar > 0 Then
                                'FK finnes ikke
                                cmd.CommandText = "alter table " & Table & " with nocheck add foreign key (" & ColumnDef(i).ColumnName & ") references " & ColumnDef(i).ForeignTable & " (" & ColumnDef(i).ForeignColumn & ")"
                                ' WITH NOCHECK adds the key without validating rows already in the
                                ' table.
                                cmd.ExecuteNonQuery()
                            End If
                            If ColumnDef(i).ForeignTable <> String.Empty Then
                                CreateIndex("IDX_" & Table & "_" & ColumnDef(i).ColumnName, Table, ColumnDef(i).ColumnName)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Next
        End If
        con.Close()
    End Sub
    Public Shared Function CompareVersion(ByVal Version1 As Version, ByVal Version2 As Version) As Integer
        If Version1.Major > Version2.Major Then
            Return 1
        ElseIf Version1.Major < Version2.Major Then
            Return -1
        ElseIf Version1.Minor > Version2.Minor Then
            Return 1
        ElseIf Version1.Minor < Version2.Minor Then
            Return -1
        ElseIf Version1.Build > Version2.Build Then
            Return 1
        ElseIf Version1.Build < Version2.Build Then
            Return -1
        End If
        Return 0
    End Function
    Public Shared Function GetTableNameFromError(ByVal ErrorMessage As String) As String
        ' Finds the text after the word table and a quote, skipping dotted prefixes. A message
        ' containing table "dbo.Orders", column gives Orders; '*Unknown*' is returned when nothing
        ' matches.
        Dim match = Regex.Match(ErrorMessage, "table [""'](?:[^""'\.]*\.)*([^""']*)")
        If match.Success Then
            Return match.Groups(1).Value
        Else
            Return "*Unknown*"
        End If
    End Function
End Class
