' Runs one FTP command at a time against a single server, using FtpWebRequest with the stored
' user, password and port. Every operation builds a fresh request from the server and a relative
' path, and most turn KeepAlive off, so each call logs in again. UploadFile, AppendFile and
' DownloadFile hand back a live stream kept in mStream, and DownloadFile also keeps its response
' in mResponse. The caller writes or reads that stream and must then call CloseStream, which
' closes it and returns the server's final status. The rename, size, exists, delete and mkdir
' calls finish inside the call, and some of them turn FTP error replies into return values.
Imports System.Net
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Public Class Ftp
    Private mServer As String
    Private mUser As String
    Private mPassword As String
    ''' <summary>
    ''' Holds the most recent request. Every method overwrites it, and CloseStream uses it to fetch
    ''' the final reply of an upload or append.
    ''' </summary>
    Private mFtpRequest As FtpWebRequest
    ''' <summary>
    ''' Set by ListDirectory, which closes it at once, and by DownloadFile, which leaves it open
    ''' until CloseStream.
    ''' </summary>
    Private mResponse As FtpWebResponse
    Private mRequest As FtpWebRequest
    Private mPort As Integer
    ''' <summary>
    ''' Holds the transfer stream that CloseStream must close. Each new transfer overwrites this
    ''' field, so one instance handles one open transfer at a time.
    ''' </summary>
    Private mStream As Stream

    Public Property Port() As Integer
        Get
            ' A port of 0 counts as unset and becomes the standard FTP control port, 21. Setting
            ' Port to 0 therefore also gives 21.
            If mPort = 0 Then
                mPort = 21
            End If
            Return mPort
        End Get
        Set(ByVal value As Integer)
            mPort = value
        End Set
    End Property
    ''' <summary>
    ''' Returns whatever mResponse holds: the closed response from ListDirectory, the open response
    ''' of a download, or Nothing after CloseStream.
    ''' </summary>
    Public ReadOnly Property FtpWebResponse() As FtpWebResponse
        Get
            Return mResponse
        End Get
    End Property
    Public Property Server() As String
        Get
            Return mServer
        End Get
        Set(ByVal value As String)
            mServer = value
        End Set
    End Property
    Public Property User() As String
        Get
            Return mUser
        End Get
        Set(ByVal value As String)
            mUser = value
        End Set
    End Property
    Public Property Password()
        Get
            Return mPassword
        End Get
        Set(ByVal Value)
            mPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds one parsed entry from ListDirectoryDetails. This nested class is separate from
    ''' System.IO.FileInfo, and Permission is filled only for UNIX-style listings.
    ''' </summary>
    Public Class FileInfo
        Public Property Permission() As String
        Public Property IsDirectory() As Boolean
        Public Property CreatedTime() As DateTime
        Public Property Size() As Long
        Public Property Name() As String
    End Class

    ''' <summary>
    ''' GetRequestStream opens the data transfer, and the file content is sent as the caller writes
    ''' to the returned stream. CloseStream must follow so that the server's completion reply is
    ''' read.
    ''' </summary>
    Public Function UploadFile(ByVal DestinationFile As String) As System.IO.Stream
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationFile)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.UploadFile
        ' With KeepAlive off, the control connection closes after each request instead of being
        ' pooled for reuse.
        mFtpRequest.KeepAlive = False

        mStream = mFtpRequest.GetRequestStream
        Return mStream
    End Function


    ''' <summary>
    ''' Works like UploadFile, but the server adds the written bytes to the end of the remote file
    ''' instead of replacing it.
    ''' </summary>
    Public Function AppendFile(ByVal DestinationFile As String) As System.IO.Stream
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationFile)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.AppendFile
        mFtpRequest.KeepAlive = False

        mStream = mFtpRequest.GetRequestStream
        Return mStream
    End Function

    ''' <summary>
    ''' NewFileName goes to RenameTo exactly as given, while the source file is turned into a full
    ''' URL. The method returns the server's status both on success and on an FTP error reply.
    ''' </summary>
    Public Function RenameFile(ByVal DestinationFile As String, ByVal NewFileName As String) As FtpStatusCode
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationFile)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.Rename
        mFtpRequest.RenameTo = NewFileName
        Dim r As System.Net.FtpWebResponse
        Try
            r = CType(mFtpRequest.GetResponse, FtpWebResponse)
            r.Close()
            ' The status code can still be read after Close, so the response is released before it
            ' is returned.
            Return r.StatusCode
        Catch ex As WebException
            ' Only FTP error replies that carry a response become return values. Connection,
            ' timeout and name-resolution failures reach the caller through the bare Throw, which
            ' keeps the original stack trace.
            If ex.Status = WebExceptionStatus.ProtocolError AndAlso Not ex.Response Is Nothing Then
                Dim response As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                If Not response Is Nothing Then
                    Return response.StatusCode
                End If
            End If

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw name listing, one name per server line, with no parsing. The stream and the
    ''' response are both closed before the method returns.
    ''' </summary>
    Public Function ListDirectory(ByVal DestinationDirectory As String) As String
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationDirectory)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.ListDirectory
        mFtpRequest.KeepAlive = False

        mResponse = CType(mFtpRequest.GetResponse, FtpWebResponse)
        mStream = mResponse.GetResponseStream
        Dim l = New System.IO.StreamReader(mStream)
        ListDirectory = l.ReadToEnd
        mStream.Close()
        mResponse.Close()
    End Function


    ' Method that list files and directory in current virtual directory
    Public Function ListDirectoryDetails(ByVal DestinationDirectory As String) As List(Of FileInfo)
        ' Fetches the detailed listing as one string and closes the connection. It then chooses a
        ' UNIX or MS-DOS line pattern and turns each matching line into a FileInfo.
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationDirectory)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.ListDirectoryDetails
        mFtpRequest.KeepAlive = False

        Dim mFtpResponse As FtpWebResponse = DirectCast(mFtpRequest.GetResponse, FtpWebResponse)
        Dim mResponseStream As Stream = mFtpResponse.GetResponseStream
        Dim mReader As StreamReader = New StreamReader(mResponseStream)
        Dim buffer As String = mReader.ReadToEnd
        mResponseStream.Close()
        mFtpResponse.Close()
        mFtpRequest = Nothing
        Dim files As New List(Of FileInfo)
        ' Splitting on carriage return alone leaves each line feed at the start of the next piece,
        ' which is why the parse loop trims every line before matching.
        Dim lines As String() = buffer.Split(vbCr)
        'We don't know the FTP server's exact listing format, but there are two main standards:
        'MSDOS and UNIX. Servers use one of these.
        Dim fileType As Integer = 0
        ' fileType stays 0 if no line looks like either format, becomes 1 for UNIX and 2 for
        ' MS-DOS. The pattern chosen from the first recognisable line is then applied to every
        ' line.
        Dim pattern As String = String.Empty
        Dim line As String
        For Each line In lines
            ' A UNIX line starts with a type character and three rwx triples. Take "-rw-r--r--   1
            ' user group  1024 Jan 05 10:30 a.txt": it gives dir "-", permission "rw-r--r--", size
            ' 1024, timestamp "Jan 05 10:30" and name "a.txt".
            If line.Length > 10 AndAlso Regex.IsMatch(line.Substring(0, 10), "(-|d)(-|r)(-|w)(-|x)(-|r)(-|w)(-|x)(-|r)(-|w)(-|x)") Then
                fileType = 1
                pattern = "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+\s+\w+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+(\d{4}|\d{2}\:\d{2}))\s+(?<name>.+)"
                Exit For
            ElseIf line.Length >= 10 AndAlso Regex.IsMatch(line.Substring(0, 10), "[0-9][0-9]-[0-9][0-9]-[0-9][0-9]") Then
                fileType = 2
                pattern = "(?<timestamp>\d{2}\-\d{2}\-\d{2}\s+\d{2}:\d{2}[Aa|Pp][mM])\s+(?<dir>\<\w+\>){0,1}(?<size>\d+){0,1}\s+(?<name>.+)"
                Exit For
            End If
        Next
        ' When neither format was recognised, an empty list is returned rather than an error.
        If fileType > 0 Then
            For Each line In lines
                ' Lines such as "total 12" or blank pieces fail to match and are skipped.
                Dim mch As Match = Regex.Match(line.Trim, pattern, RegexOptions.Compiled Or RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace)
                If mch.Success Then
                    Dim file As New FileInfo
                    If fileType = 1 Then file.Permission = mch.Groups("permission").Value
                    ' The comparison is done in lowercase, so it covers "d" from UNIX listings and
                    ' "<DIR>" from MS-DOS listings.
                    file.IsDirectory = (mch.Groups("dir").Value.ToLower = "d" Or mch.Groups("dir").Value.ToLower = "<dir>")
                    ' An empty size group, as on MS-DOS directory lines, fails to parse and leaves
                    ' Size at 0.
                    Int32.TryParse(mch.Groups("size").Value, file.Size)
                    ' Only a timestamp shaped like "Jan 05 10:30" fits this format, and the
                    ' current year is assumed because the text has none. Any other timestamp
                    ' leaves CreatedTime at DateTime's default.
                    DateTime.TryParseExact(mch.Groups("timestamp").Value, "MMM dd HH:mm", DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, file.CreatedTime)
                    file.Name = mch.Groups("name").Value
                    files.Add(file)
                End If
            Next
        End If
        Return files
    End Function
    ''' <summary>
    ''' The response stays open in mResponse while the caller reads the returned stream. CloseStream
    ''' then closes both and returns the transfer status.
    ''' </summary>
    Public Function DownloadFile(ByVal DestinationFile As String) As Stream
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationFile)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.DownloadFile
        mFtpRequest.KeepAlive = False

        mResponse = CType(mFtpRequest.GetResponse, FtpWebResponse)
        mStream = mResponse.GetResponseStream
        Return mStream
    End Function

    ''' <summary>
    ''' Returns the size the server reports. A 550 reply (file unavailable) returns 0, so a missing
    ''' file and an empty file look the same. Other failures are rethrown.
    ''' </summary>
    Public Function FileSize(ByVal DestinationFile As String) As Long
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationFile)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.GetFileSize
        mFtpRequest.KeepAlive = False

        Dim r As System.Net.FtpWebResponse
        Try
            r = CType(mFtpRequest.GetResponse, FtpWebResponse)
            r.Close()
            Return r.ContentLength
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError AndAlso Not ex.Response Is Nothing Then
                Dim response As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                If Not response Is Nothing AndAlso response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                    Return 0
                End If
            End If

            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the server for the file's modification time only as a probe. Success means the file
    ''' exists, a 550 reply means it does not, and any other failure is rethrown.
    ''' </summary>
    Public Function FileExists(ByVal DestinationFile As String) As Boolean
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationFile)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.GetDateTimestamp
        mFtpRequest.KeepAlive = False

        Dim r As System.Net.FtpWebResponse
        Try
            r = CType(mFtpRequest.GetResponse, FtpWebResponse)
            r.Close()
            Return True
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError AndAlso Not ex.Response Is Nothing Then
                Dim response As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                If Not response Is Nothing AndAlso response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                    Return False
                End If
            End If

            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the delete succeeds and False on a 550 reply. Other failures are rethrown,
    ''' and KeepAlive keeps its default here.
    ''' </summary>
    Public Function DeleteFile(ByVal DestinationFile As String) As Boolean
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationFile)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.DeleteFile

        Dim r As System.Net.FtpWebResponse
        Try
            r = CType(mFtpRequest.GetResponse, FtpWebResponse)
            r.Close()
            Return True
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError AndAlso Not ex.Response Is Nothing Then
                Dim response As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                If Not response Is Nothing AndAlso response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                    Return False
                End If
            End If

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Has no catch block, so any refusal from the server reaches the caller as a WebException.
    ''' </summary>
    Public Function MakeDir(ByVal DestinationDirectory As String) As FtpStatusCode
        Dim u As New System.Uri("ftp://" & mServer & "/" & DestinationDirectory)
        mFtpRequest = CType(FtpWebRequest.Create("ftp://" & u.Host & ":" & Port & u.AbsolutePath), FtpWebRequest)
        mFtpRequest.Credentials = New NetworkCredential(mUser, mPassword)
        mFtpRequest.Method = WebRequestMethods.Ftp.MakeDirectory
        Dim r = CType(mFtpRequest.GetResponse, FtpWebResponse)
        r.Close()
        Return r.StatusCode
    End Function
    ''' <summary>
    ''' Must follow UploadFile, AppendFile or DownloadFile. Errors while closing are swallowed, and
    ''' if every step fails the result stays at FtpStatusCode's zero value.
    ''' </summary>
    Public Function CloseStream() As FtpStatusCode
        If Not mStream Is Nothing Then
            Try
                mStream.Close()
            Catch ex As Exception
            End Try
            ' Clearing the field stops a second CloseStream from closing the same stream again.
            mStream = Nothing
        End If
        If Not mResponse Is Nothing Then
            Try
                mResponse.Close()
                ' Taken when a download left its response open, so the download's status is
                ' returned.
                CloseStream = mResponse.StatusCode
            Catch ex As Exception

            End Try
            mResponse = Nothing
            mFtpRequest = Nothing
        Else
            Try
                ' For an upload or append, the data stream has just been closed, so GetResponse
                ' now yields the server's completion reply for the transfer.
                mResponse = CType(mFtpRequest.GetResponse, FtpWebResponse)
                mResponse.Close()
                CloseStream = mResponse.StatusCode
            Catch ex As Exception

            End Try
            ' Both fields are cleared so the instance is ready for the next command.
            mResponse = Nothing
            mFtpRequest = Nothing
        End If

    End Function
End Class
