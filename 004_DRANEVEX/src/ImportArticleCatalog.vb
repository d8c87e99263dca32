' Downloads supplier catalogue files over FTP or SFTP, or reads a file already on disk, turns
' their entries into Article records with EAN, size and colour variants, and commits them. Read
' dispatches by ArticleCatalogTypeEnum to a transport method (ReadKodabas, ReadBestseller or
' ReadWELROZO with connection settings), which copies remote files into a local folder and then calls
' the matching parser overload. Each parser looks up or creates the supporting records (supplier,
' groups, categories, VAT rate, posting group, size, colour) and tracks in per-type dictionaries
' the ones it created. It then raises ImportedArticles, commits the articles, and deletes tracked
' records that no saved article references. ImportAsync runs only the ArticleCatalogTypeEnum.WELROZO
' import on a BackgroundWorker and mails the administrator when it throws or leaves entries in
' Errors.
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
''' <summary>
''' One instance carries one import. The event subscribers and the Errors list belong to the
''' instance. Each parser keeps its lookup and cleanup dictionaries as locals, so nothing else
''' carries over between calls on the same instance. Errors is the exception: only ReadWELROZO(List)
''' clears it.
''' </summary>
Public Class ImportArticleCatalog
    ''' <summary>
    ''' Raised once per parse call, after all entries are read and before any article is committed,
    ''' with the articles about to be saved. The instance created inside bw_DoWork gets no handlers,
    ''' so on that path it fires with no listener.
    ''' </summary>
    Event ImportedArticles(ByVal sender As Object, ByVal e As ImportedArticlesEventArgs)
    ''' <summary>
    ''' Progress text, raised for every line copied during downloads and for every line or item
    ''' parsed, so a handler must be cheap. It is raised on whichever thread runs the import, which
    ''' is the worker thread when the import starts from ImportAsync.
    ''' </summary>
    Event StatusTextChanged(ByVal e As String)
    ''' <summary>
    ''' Carries the list a parser is about to commit. The parser raises the event with this list and
    ''' then commits from its own Articles variable.
    ''' </summary>
    Public Class ImportedArticlesEventArgs
        Dim mArticles As PELLANOR.SmartList(Of Article)
        Public Sub New(ByVal Articles As PELLANOR.SmartList(Of Article))
            Me.mArticles = Articles
        End Sub
        Public ReadOnly Property Articles As PELLANOR.SmartList(Of Article)
            Get
                Return mArticles
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Selects parser and transport in both Read overloads. The file-name overload handles only
    ''' Kodabas and Bestseller; WELROZO is reachable only through the connection overload.
    ''' </summary>
    Enum ArticleCatalogTypeEnum
        Kodabas
        Bestseller
        WELROZO
    End Enum
    ''' <summary>
    ''' Fire-and-forget: no reference to the worker is kept, so the caller can neither cancel nor
    ''' wait for it. The outcome is reported only by the e-mail sent from bw_RunWorkerCompleted.
    ''' </summary>
    Public Shared Sub ImportAsync()
        Dim bw As New BackgroundWorker
        ' Both handlers are attached before RunWorkerAsync, so the completion handler is always in
        ' place when the worker finishes.
        AddHandler bw.DoWork, AddressOf bw_DoWork
        AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        bw.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Reads the connection settings from a fresh Setup. Work happens only when the configured
    ''' server contains one fixed host substring, and then only as ArticleCatalogTypeEnum.WELROZO. An
    ''' empty server, or any other server, leaves e.Result as Nothing, which the completion handler
    ''' treats as no warnings. The LockResult returned by Read is dropped, so a run refused because
    ''' the lock was held ends silently.
    ''' </summary>
    Private Shared Sub bw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim s As New Setup
        If Not String.IsNullOrEmpty(s.BestsellerServer) Then
            If s.BestsellerServer.Contains("ftp.welrozo.se") Then
                Dim iac As New ImportArticleCatalog
                ' All seven settings pass straight through. ReadWELROZO sets its own defaults for an
                ' empty path or port 0.
                iac.Read(ArticleCatalogTypeEnum.WELROZO, s.BestSellerUsername, s.BestSellerPassword, s.BestsellerPath, s.BestsellerServer, s.BestSellerCatalog, s.BestSellerPort)
                ' Errors holds the per-file and per-item problems that ReadWELROZO(List) recorded
                ' without throwing. It becomes the worker result and is mailed as warnings.
                e.Result = iac.Errors
            Else
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs after DoWork has finished. Any exception thrown out of the import, for example a
    ''' WarningException from a transport method, arrives as e.Error and leads to a failure mail
    ''' plus Licence.ReportError. Otherwise the warnings list is mailed only when it has at least
    ''' one entry.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            ' We don't care if this is cancelled
        ElseIf e.Error IsNot Nothing Then
            ' The subject carries the licence number and name from Setup, and the body carries
            ' only the exception message. The full exception goes to Licence.ReportError on the
            ' next line.
            SetupUI.SendAdminEmail("Import av varer feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av varer returnerte " & e.Error.Message)
            Licence.ReportError(e.Error)
        Else
            ' Implicit conversion of the worker result. It is Nothing when DoWork did not run an
            ' import, and the two checks below then send nothing.
            Dim warnings As List(Of String) = e.Result
            If warnings IsNot Nothing Then
                If warnings.Count > 0 Then
                    ' All warnings are joined with CRLF after a fixed heading, so one mail covers
                    ' the whole run.
                    SetupUI.SendAdminEmail("Advarsler ved import av varer for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av varer returnerte følgende meldinger" & vbCrLf & vbCrLf & Join(warnings.ToArray, vbCrLf))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Connection-based import. Kodabas and Bestseller take no lock and always report Free once
    ''' they return. Only WELROZO returns the actual outcome of its import lock. A value outside the
    ''' three cases leaves the Select without a Return and yields the default value of
    ''' PELLANOR.LockResult.
    ''' </summary>
    Public Function Read(ByVal catalogType As ArticleCatalogTypeEnum, ByVal customerNoOrUsername As String, ByVal password As String, ByVal path As String, ByVal server As String, ByVal catalog As String, ByVal port As Integer) As PELLANOR.LockResult
        Select Case catalogType
            Case ArticleCatalogTypeEnum.Kodabas
                Me.ReadKodabas(customerNoOrUsername, password, path)
                Return PELLANOR.LockResult.Free
            Case ArticleCatalogTypeEnum.Bestseller
                Me.ReadBestseller(server, customerNoOrUsername, password, catalog, port, path)
                Return PELLANOR.LockResult.Free

            Case ArticleCatalogTypeEnum.WELROZO
                ' The LockResult comes straight from ReadWELROZO, so Locked or Failed reaches the
                ' caller without an exception.
                Return Me.ReadWELROZO(server, customerNoOrUsername, password, catalog, port, path)

        End Select
    End Function
    ''' <summary>
    ''' Parses a file that is already local, without any transport or lock. WELROZO has no case here and
    ''' does nothing. The Boolean from ReadBestseller(Filename) is dropped, so a file without the
    ''' expected root is ignored without notice.
    ''' </summary>
    Public Sub Read(ByVal CatalogType As ArticleCatalogTypeEnum, ByVal FileName As String)
        Select Case CatalogType
            Case ArticleCatalogTypeEnum.Kodabas
                Me.ReadKodabas(FileName)
            Case ArticleCatalogTypeEnum.Bestseller
                Me.ReadBestseller(FileName)
        End Select
    End Sub
    ''' <summary>
    ''' Downloads one fixed remote file for the customer and copies it line by line, in code page
    ''' 1252, into a timestamped local file. It then deletes the remote file and parses the local
    ''' copy with ReadKodabas(FileName). The delete comes before the parse, so after a parse failure
    ''' the only copy is the local one.
    ''' </summary>
    Private Sub ReadKodabas(ByVal CustomerNo As String, ByVal Password As String, ByVal Path As String)
        Dim FileLength As Long
        Dim sr As StreamReader
        Dim Line As String
        Dim LocalFile As String
        Dim sw As StreamWriter
        Dim ReadPosition As Long

        ' An empty path falls back to the user's temp folder. A non-empty path that does not exist
        ' ends in the WarningException at the bottom, before any connection is opened.
        If Path = String.Empty Then Path = IO.Path.GetTempPath

        If IO.Directory.Exists(Path) Then
            RaiseEvent StatusTextChanged("Åpner ftp tilkobling...")
            Dim ftp As New PELLANOR.Ftp
            With ftp
                .Server = "kosftp.ee-nett.no"
                ' The FTP user name wraps the customer number in fixed text, and the remote file
                ' name below is also built from the customer number. An empty customer number
                ' therefore yields a fixed user and file name.
                .User = "kk" & CustomerNo & "ftp"
                .Password = Password
                ' The reader decodes as code page 1252, the same encoding the local writer uses,
                ' so characters in that code page pass through unchanged.
                sr = New System.IO.StreamReader(.DownloadFile("2customer/kohe" & CustomerNo), System.Text.Encoding.GetEncoding(1252))
                If .FtpWebResponse.StatusCode = FtpStatusCode.OpeningData Then
                    ' Takes a fixed slice of the server's status text: it starts at index 54 and
                    ' has length (total − 62), so it ends eight characters before the end. For a
                    ' 70-character description that is 8 characters starting at index 54. If the
                    ' slice is not a number, FileLength stays 0. A description shorter than 62
                    ' characters makes Substring throw.
                    Long.TryParse(.FtpWebResponse.StatusDescription.Substring(54, .FtpWebResponse.StatusDescription.Length - 62), FileLength)
                End If
                ' hh is the 12-hour clock and minutes are the finest unit. Two runs in the same
                ' minute, or at 01:05 and 13:05 on the same day, get the same name, and the writer
                ' opens with append False, so the later run replaces the earlier file.
                LocalFile = IO.Path.Combine(Path, "Kodabas-" & Now.ToString("yyyy.MM.dd-hh.mm") & ".txt")
                sw = New StreamWriter(LocalFile, False, System.Text.Encoding.GetEncoding(1252))
                RaiseEvent StatusTextChanged("Laster ned fil fra Kodabas")
                Do Until sr.EndOfStream
                    Line = sr.ReadLine
                    ' Progress counts characters plus 2 for an assumed CRLF; with code page 1252
                    ' one character is one byte. A line "abc" adds 5. Long divided by Long with /
                    ' is floating point, so a FileLength of 0 shows an infinite percentage instead
                    ' of throwing.
                    ReadPosition += Line.Length + 2
                    sw.WriteLine(Line)
                    RaiseEvent StatusTextChanged("Laster ned fil fra Kodabas. " & (ReadPosition / FileLength).ToString("p"))
                Loop
                ' The download stream and the local writer are both closed before the remote
                ' delete and the parse. The parser reopens the local file by its name.
                .CloseStream()
                sw.Close()
                ' The returned status is kept in x and not acted on, so the import goes on to
                ' parsing whatever the delete reported.
                Dim x As FtpStatusCode = .DeleteFile("2customer/kohe" & CustomerNo)
            End With
            ' Runs outside the With block, after both streams are closed. An exception from the
            ' parser propagates to the caller with the remote file already removed.
            ReadKodabas(LocalFile)
        Else
            Throw New WarningException("Kodabas katalog eksisterer ikke")
        End If
    End Sub
    ''' <summary>
    ''' Fetches each remote file whose name starts with "pricat" (any case), oldest first, saves it
    ''' under a unique local name and parses it with ReadBestseller(Filename). A remote file is
    ''' deleted only when its parse returns True. Any download or parse failure throws and ends the
    ''' loop. Files handled before the failure stay imported and removed; later ones stay on the
    ''' server. Local copies are not removed afterwards.
    ''' </summary>
    Private Sub ReadBestseller(ByVal Server As String, ByVal UserName As String, ByVal Password As String, ByVal Catalog As String, ByVal Port As Integer, ByVal Path As String)
        If Path = String.Empty Then Path = IO.Path.GetTempPath
        If IO.Directory.Exists(Path) = False Then Throw New WarningException("Lokal katalog eksisterer ikke")
        If Server.Contains("://") = False Then
            If Port = 22 Then
                Server = "sftp://" & Server
            Else
                Server = "ftp://" & Server
            End If
        End If
        ' A malformed server string makes the Uri constructor throw before any connection is made.
        Dim uServer As New Uri(Server)
        If uServer.Scheme.ToLower = "sftp" Then
            ' Ports 0 and 21 are replaced by 22 for SFTP. A port written in the URL wins:
            ' IsDefaultPort is true when the URL carries none, and only then is the parameter
            ' used.
            If Port = 0 OrElse Port = 21 Then Port = 22
            ' Using disconnects and disposes the client on every exit, including the
            ' WarningExceptions thrown from inside the loop.
            Using sftp As New SftpClient(uServer.Host, If(uServer.IsDefaultPort, Port, uServer.Port), UserName, Password)

                RaiseEvent StatusTextChanged("Åpner sftp tilkobling...")
                sftp.Connect()

                RaiseEvent StatusTextChanged("Sjekker om det er filer på sftp til henting...")
                Dim files As List(Of SftpFile) = sftp.ListDirectory(uServer.LocalPath & Catalog)

                If files.Count > 0 Then
                    ' Oldest last-access time first, and that order decides the import order. The
                    ' FTP branch below sorts by creation time instead.
                    files.Sort(Function(x, y) x.LastAccessTime.CompareTo(y.LastAccessTime))
                    For i = 0 To files.Count - 1
                        ' The counter i and files.Count in the status text include directories and
                        ' skipped names. With ten entries of which two match, the text can read
                        ' "file 7 of 10".
                        If Not files(i).IsDirectory AndAlso files(i).Name.ToLower.StartsWith("pricat") Then
                            RaiseEvent StatusTextChanged("Laster ned fil " & i + 1 & " av " & files.Count & " fra Bestseller (" & files(i).Name & ")")
                            Try
                                Dim downloadedFilename As String = IO.Path.Combine(Path, files(i).Name)
                                ' An existing local file is never overwritten. A taken name gets
                                ' the current tick count inserted before its extension, so
                                ' "pricat1.xml" becomes "pricat1.<ticks>.xml", and the check
                                ' repeats until the name is free.
                                Do While IO.File.Exists(downloadedFilename)
                                    downloadedFilename = IO.Path.ChangeExtension(downloadedFilename, DateAndTime.Now.Ticks.ToString & IO.Path.GetExtension(downloadedFilename))
                                Loop
                                Using sw As New IO.StreamWriter(downloadedFilename)
                                    Try
                                        ' OpenRead streams the remote file, and the inner Using
                                        ' closes that stream before the outer Using closes the
                                        ' writer.
                                        Using sr As New IO.StreamReader(sftp.OpenRead(files(i).FullName))
                                            Dim Line As String
                                            Dim ReadPosition As Long = 0L
                                            ' CanRead is checked first, and AndAlso skips
                                            ' EndOfStream when it is False, so a stream that has
                                            ' been closed ends the copy.
                                            Do While sr.BaseStream.CanRead AndAlso Not sr.EndOfStream
                                                Line = sr.ReadLine
                                                ReadPosition += Line.Length + 2
                                                sw.WriteLine(Line)
                                                ' files(i).Length is the remote size in bytes. A
                                                ' zero-length file never enters the loop, so this
                                                ' division never runs with a zero divisor.
                                                RaiseEvent StatusTextChanged("Laster ned fil " & i + 1 & " av " & files.Count & " fra Bestseller ((" & files(i).Name & "). " & (ReadPosition / files(i).Length).ToString("p"))
                                            Loop
                                        End Using
                                    Catch ex As Exception
                                        ' The writer is closed before the delete because it still
                                        ' holds the file open. The partial copy is removed so it
                                        ' cannot be parsed later.
                                        sw.Close()
                                        IO.File.Delete(downloadedFilename)
                                        Throw New WarningException("Avbryter innlesning: Kunne ikke laste ned " & files(i).Name & " (" & ex.Message & ")")
                                    End Try
                                End Using
                                Try
                                    ' ReadBestseller(Filename) returns False only when the
                                    ' expected root element is missing. The remote file then stays
                                    ' for the next run, and the local copy stays as well.
                                    If ReadBestseller(downloadedFilename) Then
                                        ' Alt tatt ut fra filen og ingen feil. Slett fra ftp
                                        sftp.DeleteFile(files(i).FullName)
                                    End If
                                Catch ex As Exception
                                    ' A parse exception becomes a WarningException naming the
                                    ' local file. The outer catch wraps it again, so the final
                                    ' message carries the abort prefix twice.
                                    Throw New WarningException("Avbryter innlesning: Kunne ikke lese inn " & downloadedFilename & " (" & ex.Message & ")")
                                End Try
                            Catch ex As Exception
                                ' Avbryter hvis en av filene har problemer.
                                Throw New WarningException("Avbryter innlesning: (" & ex.Message & ")")
                            End Try

                        End If
                    Next
                End If
            End Using
        Else
            If Port = 0 Then Port = 21
            RaiseEvent StatusTextChanged("Åpner ftp tilkobling...")
            Dim ftp As New PELLANOR.Ftp
            With ftp
                ' Only the host part of the URL is used; a path in the server string is ignored,
                ' and the folder comes from Catalog alone.
                .Server = uServer.Host
                .Port = Port
                .User = UserName
                .Password = Password

                Dim files As List(Of PELLANOR.Ftp.FileInfo)
                Try
                    ' Catalog is passed as a folder relative to the login directory. A listing
                    ' failure gets its own message, separate from download and parse failures.
                    files = .ListDirectoryDetails(Catalog)
                Catch ex As Exception
                    Throw New WarningException("Klarte ikke å koble til FTP for å hente oversikt over filene (" & ex.Message & ")")
                End Try

                If files.Count > 0 Then
                    ' Oldest creation time first.
                    files.Sort(Function(x, y) x.CreatedTime.CompareTo(y.CreatedTime))
                    For i = 0 To files.Count - 1
                        ' Same filter as the SFTP branch: not a directory, and the name starts
                        ' with "pricat" in any case.
                        If Not files(i).IsDirectory AndAlso files(i).Name.ToLower.StartsWith("pricat") Then
                            RaiseEvent StatusTextChanged("Laster ned fil " & i + 1 & " av " & files.Count & " fra Bestseller (" & files(i).Name & ")")
                            Try
                                Dim downloadedFilename As String = IO.Path.Combine(Path, files(i).Name)
                                Do While IO.File.Exists(downloadedFilename)
                                    downloadedFilename = IO.Path.ChangeExtension(downloadedFilename, DateAndTime.Now.Ticks.ToString & IO.Path.GetExtension(downloadedFilename))
                                Loop
                                ' Not in a Using block. The writer is closed either in the catch,
                                ' before the partial file is deleted, or after the Finally, once
                                ' the copy has succeeded.
                                Dim sw As New IO.StreamWriter(downloadedFilename)
                                Try
                                    Try
                                        ' The remote path is Catalog, a slash and the file name.
                                        ' DownloadFile opens a data stream on the FTP object, and
                                        ' the Finally below closes it.
                                        Dim sr As New IO.StreamReader(.DownloadFile(Catalog & "/" & files(i).Name))
                                        Dim Line As String
                                        Dim ReadPosition As Long = 0L
                                        Do While sr.BaseStream.CanRead AndAlso Not sr.EndOfStream
                                            Line = sr.ReadLine
                                            ReadPosition += Line.Length + 2
                                            sw.WriteLine(Line)
                                            ' files(i).Size comes from the directory listing; the
                                            ' loop never runs for an empty file, so the division
                                            ' is only reached with data.
                                            RaiseEvent StatusTextChanged("Laster ned fil " & i + 1 & " av " & files.Count & " fra Bestseller ((" & files(i).Name & "). " & (ReadPosition / files(i).Size).ToString("p"))
                                        Loop
                                    Catch ex As Exception
                                        sw.Close()
                                        IO.File.Delete(downloadedFilename)
                                        Throw New WarningException("Avbryter innlesning: Kunne ikke laste ned " & files(i).Name & " (" & ex.Message & ")")
                                    End Try
                                Finally
                                    ' Runs before the exception from the inner catch leaves this
                                    ' block, so the FTP data stream is closed on success and on
                                    ' failure.
                                    .CloseStream()
                                End Try
                                sw.Close()
                                Try
                                    ' As in the SFTP branch, the remote file is deleted only after
                                    ' a parse that returned True.
                                    If ReadBestseller(downloadedFilename) Then
                                        ' Alt tatt ut fra filen og ingen feil. Slett fra ftp
                                        .DeleteFile(Catalog & "/" & files(i).Name)
                                    End If
                                Catch ex As Exception
                                    Throw New WarningException("Avbryter innlesning: Kunne ikke lese inn " & downloadedFilename & " (" & ex.Message & ")")
                                End Try
                            Catch ex As Exception
                                ' Avbryter hvis en av filene har problemer.
                                Throw New WarningException("Avbryter innlesning: (" & ex.Message & ")")
                            End Try

                        End If
                    Next
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Takes a named import lock for ArticleCatalogTypeEnum.WELROZO before touching the server, and a
    ''' second run is refused while it is held. Locked and Failed are returned without any transfer.
    ''' With the lock, every file in the remote folder is downloaded and removed from the server at
    ''' once. All the local copies are then parsed together by ReadWELROZO(List).
    ''' </summary>
    Private Function ReadWELROZO(ByVal Server As String, ByVal UserName As String, ByVal Password As String, ByVal Catalog As String, ByVal Port As Integer, ByVal Path As String) As PELLANOR.LockResult
        ' Using releases the lock through Dispose on every exit: the Returns below, a normal
        ' finish, and any exception. The current user name and the value 60 are passed to
        ' PELLANOR.Lock as given.
        Using lok As New PELLANOR.Lock(PELLANOR.LockObjectType.Import, ArticleCatalogTypeEnum.WELROZO, My.User.Name, 60)
            ' Any lock result outside the three cases leaves the Select without a Return, and the
            ' function yields the default LockResult.
            Select Case lok.Lock
                Case PELLANOR.LockResult.Free
                    If Port = 0 Then Port = 21
                    If Path = String.Empty Then Path = IO.Path.GetTempPath
                    If IO.Directory.Exists(Path) = False Then Throw New WarningException("Lokal katalog eksisterer ikke")
                    RaiseEvent StatusTextChanged("Åpner ftp tilkobling...")
                    Dim ftp As New PELLANOR.Ftp
                    With ftp
                        ' Server and Catalog are joined into the server string, and listing and
                        ' downloads use paths relative to it. The FTP branch of ReadBestseller
                        ' instead passes Catalog to every call.
                        .Server = Server & "/" & Catalog
                        .Port = Port
                        .User = UserName
                        .Password = Password
                        ' Not wrapped in a Try, so a listing failure propagates unchanged after
                        ' the Using has released the lock.
                        Dim files As List(Of PELLANOR.Ftp.FileInfo) = .ListDirectoryDetails(String.Empty)

                        If files.Count > 0 Then
                            Dim filenames As New List(Of String)
                            ' Creation-time order decides only the download order. compare decides
                            ' the parse order later.
                            files.Sort(Function(x, y) x.CreatedTime.CompareTo(y.CreatedTime))
                            Dim downloadedFilename As String

                            For i = 0 To files.Count - 1
                                ' No name filter here: every entry that is not a directory is
                                ' downloaded.
                                If Not files(i).IsDirectory Then
                                    ' The local name is not made unique, and StreamWriter(path)
                                    ' replaces an existing file of the same name in Path.
                                    downloadedFilename = IO.Path.Combine(Path, files(i).Name)
                                    Dim sw As New StreamWriter(downloadedFilename)
                                    Dim sr As New IO.StreamReader(.DownloadFile(files(i).Name))
                                    Dim Line As String
                                    RaiseEvent StatusTextChanged("Laster ned WELROZO fil " & i + 1 & " av " & files.Count & " (" & files(i).Name & ")")
                                    Dim ReadPosition As Long = 0L
                                    Do While sr.BaseStream.CanRead AndAlso Not sr.EndOfStream
                                        Line = sr.ReadLine
                                        ' Same CRLF-based progress as the other downloads; a
                                        ' remote Size of 0 never reaches the division because the
                                        ' loop does not run.
                                        ReadPosition += Line.Length + 2
                                        sw.WriteLine(Line)
                                        RaiseEvent StatusTextChanged("Laster ned WELROZO fil " & i + 1 & " av " & files.Count & " ((" & files(i).Name & "). " & (ReadPosition / files(i).Size).ToString("p"))
                                    Loop
                                    .CloseStream()
                                    sw.Close()

                                    ' Each local path is collected so that all files are parsed in
                                    ' one call after the downloads.
                                    filenames.Add(downloadedFilename)
                                    ' Each file is deleted from the server right after its copy,
                                    ' before any parsing, so after a later parse failure the local
                                    ' folder holds the only copies. The status code is kept in x
                                    ' and not acted on.
                                    Dim x As FtpStatusCode = .DeleteFile(files(i).Name)
                                End If
                            Next
                            ' Only an exception thrown out of ReadWELROZO(List) lands here and becomes
                            ' a WarningException. Problems that ReadWELROZO(List) records in Errors do
                            ' not throw and reach the caller through the Errors property.
                            Dim errorMessage As String = String.Empty
                            Try
                                ReadWELROZO(filenames)
                            Catch ex As Exception
                                errorMessage &= "Noe gikk galt (" & ex.Message & ")"
                            End Try
                            If errorMessage <> String.Empty Then
                                Throw New WarningException(errorMessage)
                            End If
                        End If
                    End With
                    ' Reached after a successful parse, and also when the remote folder was empty,
                    ' in which case ReadWELROZO(List) did not run and Errors was not cleared.
                    Return PELLANOR.LockResult.Free
                Case PELLANOR.LockResult.Locked
                    Return PELLANOR.LockResult.Locked
                Case PELLANOR.LockResult.Failed
                    Return PELLANOR.LockResult.Failed
            End Select
        End Using
    End Function
    ''' <summary>
    ''' Parses one XML price catalogue. Only Item children with ItemType "Variant" are imported.
    ''' Each one contributes an EAN, on the article or under a size/colour combination, and items
    ''' sharing a master EAN or a known EAN end up on one article. Returns False without any change
    ''' when the root element is missing. Otherwise it returns True after committing and cleaning
    ''' up.
    ''' </summary>
    Private Function ReadBestseller(ByVal Filename As String) As Boolean
        RaiseEvent StatusTextChanged("Leser varer fra XML fil")
        Dim Document As New Xml.XmlDocument
        Document.Load(Filename)
        ' Item looks the root up by its qualified name, so the element must carry the literal
        ' prefix "ns0". The same element under another prefix returns Nothing and the file counts
        ' as not handled.
        Dim e As Xml.XmlNode = Document.Item("ns0:SalesPriceCatalogue_Xml_Simple")
        If e Is Nothing Then Return False
        ' Articles are the ones to commit. Dictionary maps article number to article, and
        ' DictionaryEan maps each EAN seen in this run to its article, so all variants of a
        ' product edit one instance.
        Dim Articles As New PELLANOR.SmartList(Of Article)
        Dim Dictionary As New Dictionary(Of String, Article)
        Dim DictionaryEan As New Dictionary(Of String, Article)
        ' These dictionaries hold the structure records this run created, keyed by ID. After the
        ' commit, every record referenced by a saved article is removed from its dictionary, and
        ' whatever is left is deleted. Records found by Fetch are never added, so they are never
        ' deleted here.
        Dim DictionarySuppllier As New Dictionary(Of Integer, Supplier)
        Dim DictionaryArticleGroup2 As New Dictionary(Of Integer, ArticleGroup2)
        Dim DictionaryArticleGroup3 As New Dictionary(Of Integer, ArticleGroup3)
        Dim DictionaryManufacturer As New Dictionary(Of Integer, Manufacturer)
        Dim DictionaryProductLine As New Dictionary(Of Integer, ProductLine)
        Dim DictionaryVat As New Dictionary(Of Integer, Vat)
        Dim DictionaryPostingGroup As New Dictionary(Of Integer, PostingGroup)

        Dim a As Article
        Dim Ean As EanNo
        Dim ItemCount As Integer = 0
        Dim EanNr As String
        Dim NewArticle As Boolean
        ' Children are read in document order. The progress percentage divides by all children of
        ' the root, including nodes that are not Items.
        For Each n As Xml.XmlNode In e.ChildNodes
            If n.Name = "Item" Then
                ItemCount += 1
                RaiseEvent StatusTextChanged("Vare " & ItemCount & " lest (" & (ItemCount / e.ChildNodes.Count).ToString("p") & ")")
                ' An Item without an ItemType child makes this line throw, which aborts the whole
                ' file.
                If n.Item("ItemType").InnerText = "Variant" Then
                    ' A fresh Article is the starting value. Every branch below either replaces it
                    ' with an article already known or marks it as new.
                    a = New Article
                    EanNr = String.Empty
                    If n.Item("GlobalTradeItemNumberMaster") IsNot Nothing AndAlso n.Item("GlobalTradeItemNumberMaster").InnerText <> String.Empty Then
                        EanNr = n.Item("GlobalTradeItemNumberMaster").InnerText
                    End If
                    ' Match order: master EAN seen this run, item EAN seen this run, master EAN in
                    ' the database, item EAN in the database, otherwise a new article. The two
                    ' run-cache hits set NewArticle to False because an earlier item already
                    ' listed that article.
                    If EanNr <> String.Empty AndAlso DictionaryEan.ContainsKey(EanNr) Then
                        ' MasterEan kan være linket til flere varer. Bruk den varen som allerede importeres. Ikke hent den fra databasen.
                        a = DictionaryEan(EanNr)
                        NewArticle = False
                    ElseIf DictionaryEan.ContainsKey(n.Item("GlobalTradeItemNumber").InnerText) Then
                        a = DictionaryEan(n.Item("GlobalTradeItemNumber").InnerText)
                        NewArticle = False
                    Else
                        Ean = New EanNo
                        ' The EAN is put into a filter string with each single quote doubled, so
                        ' A'B is sent as 'A''B'. This doubling is used for every text lookup in
                        ' this class.
                        If Not String.IsNullOrEmpty(EanNr) AndAlso Ean.Fetch("EanNo='" & EanNr.Replace("'", "''") & "'") Then
                            ' The database article may already be in this run under its article
                            ' number, reached through another EAN. That instance is reused, so
                            ' edits from earlier items are not lost on a second copy.
                            If Dictionary.ContainsKey(Ean.Article.ArticleNo) Then
                                a = Dictionary(Ean.Article.ArticleNo)
                                NewArticle = False
                            Else
                                a = Ean.Article
                                Dictionary.Add(a.ArticleNo, a)
                                ' Every stored EAN of the fetched article is cached. A later item
                                ' carrying any of them then joins this article without another
                                ' database query.
                                For Each xEan As EanNo In a.EanNos
                                    If Not DictionaryEan.ContainsKey(xEan.Eannr) Then
                                        DictionaryEan.Add(xEan.Eannr, a)
                                    End If
                                Next
                                NewArticle = True
                            End If
                        ElseIf Ean.Fetch("EanNo='" & n.Item("GlobalTradeItemNumber").InnerText.Replace("'", "''") & "'") Then
                            If Dictionary.ContainsKey(Ean.Article.ArticleNo) Then
                                a = Dictionary(Ean.Article.ArticleNo)
                                NewArticle = False
                            Else
                                ' Artikkelnr ser ut til å denormaliserte. Bruk 1 artikkel pr std.
                                a = Ean.Article
                                Dictionary.Add(a.ArticleNo, a)
                                NewArticle = True
                            End If

                            ' The master EAN was either empty or not found in the database here. A
                            ' non-empty one is added to the article and cached, so later items
                            ' with the same master join this article.
                            If EanNr <> String.Empty Then
                                With a.EanNos.AddNew
                                    .Eannr = EanNr
                                    If Not DictionaryEan.ContainsKey(EanNr) Then
                                        DictionaryEan.Add(EanNr, a)
                                    End If
                                End With
                            End If
                        Else
                            ' No match anywhere, so a new article gets the placeholder number "+".
                            ' Both the master EAN and the item EAN are cached, but only the master
                            ' EAN is added to the article here. The item EAN is attached further
                            ' down, as a plain EAN or under a size/colour entry.
                            a.ArticleNo = "+"
                            If EanNr <> String.Empty Then
                                With a.EanNos.AddNew
                                    .Eannr = EanNr
                                    If Not DictionaryEan.ContainsKey(EanNr) Then
                                        DictionaryEan.Add(EanNr, a)
                                    End If
                                End With
                            End If
                            If Not DictionaryEan.ContainsKey(n.Item("GlobalTradeItemNumber").InnerText) Then
                                DictionaryEan.Add(n.Item("GlobalTradeItemNumber").InnerText, a)
                            End If
                            NewArticle = True
                        End If
                    End If

                    ' New articles, and existing ones linked to a supplier with another GLN, are
                    ' moved to one fixed supplier GLN. If that supplier does not exist, it is
                    ' created with fixed details and saved. Because it is saved, the next item's
                    ' Fetch finds it, so the supplier is created and tracked only once per run.
                    If a.ID = 0 OrElse a.Supplier.GLN <> "5790000425921" Then
                        If Not a.Supplier.Fetch("GLN='5790000425921'") Then
                            ' Dette er en leverandør som ikke finnes, vi setter noen standard verdier.
                            a.Supplier.Clear()
                            a.Supplier.AutoNewNo = True
                            a.Supplier.Name = "Bestseller A/S"
                            a.Supplier.MailingAddress = "Fredskovvej"
                            a.Supplier.MailingZip = "7330"
                            a.Supplier.MailingCity = "Brande"
                            ' The country is matched on its two-letter code. A country created
                            ' here is saved but not tracked for cleanup, so it stays even when no
                            ' article ends up saved.
                            If Not a.Supplier.MailingCountry.Fetch("Alpha2='DK'") Then
                                a.Supplier.MailingCountry.Name = "Danmark"
                                a.Supplier.MailingCountry.Alpha2 = "DK"
                                a.Supplier.MailingCountry.Alpha3 = "DNK"
                                a.Supplier.MailingCountry.Numeric = 208
                                a.Supplier.MailingCountry.Save()
                            End If
                            ' Assigned from a numeric literal, while the lookup above compares
                            ' text; both hold the same fixed GLN.
                            a.Supplier.GLN = 5790000425921
                            a.Supplier.Telephone = "99423200"
                            a.Supplier.Email = "BESTSELLER@BESTSELLER.COM"
                            a.Supplier.Save()
                            DictionarySuppllier.Add(a.Supplier.ID, a.Supplier)
                        End If
                    End If
                    ' The master item number is preferred, so all variants of one product share a
                    ' supplier article number. A missing ItemNumberMaster element throws; an empty
                    ' one falls back to ItemNumber.
                    If n.Item("ItemNumberMaster").InnerText <> String.Empty Then
                        a.SupplierArticleNo = n.Item("ItemNumberMaster").InnerText
                    Else
                        a.SupplierArticleNo = n.Item("ItemNumber").InnerText
                    End If

                    ' Each item of the article overwrites the name, so the last variant read wins.
                    ' Description changes only when QualityDescription is present and not empty.
                    a.Name = n.Item("ItemName").InnerText
                    If n.Item("QualityDescription") IsNot Nothing AndAlso n.Item("QualityDescription").InnerText <> String.Empty Then
                        a.Description = n.Item("QualityDescription").InnerText
                    End If
                    ' A positive integer ProductGroupNumber selects the group by number; otherwise
                    ' the group is matched by name. Example: number "12" looks up
                    ' ArticleGroup2No=12 and creates group 12 under that name if missing. Number
                    ' "A1" falls back to a name lookup and creates a group without a number.
                    If n.Item("ProductGroupName") IsNot Nothing AndAlso n.Item("ProductGroupName").InnerText <> String.Empty Then
                        Dim ArticleGroupNo2 As Integer
                        If n.Item("ProductGroupNumber") IsNot Nothing AndAlso Integer.TryParse(n.Item("ProductGroupNumber").InnerText, ArticleGroupNo2) AndAlso ArticleGroupNo2 > 0 Then
                            ' A newly saved group is tracked in DictionaryArticleGroup2 under its
                            ' new ID. The next item's Fetch finds it, so the same ID is never
                            ' added twice.
                            If Not a.ArticleGroup2.Fetch("ArticleGroup2No=" & ArticleGroupNo2) Then
                                a.ArticleGroup2.Clear()
                                a.ArticleGroup2.Name = n.Item("ProductGroupName").InnerText
                                a.ArticleGroup2.ArticleGroup2No = ArticleGroupNo2
                                a.ArticleGroup2.Save()
                                DictionaryArticleGroup2.Add(a.ArticleGroup2.ID, a.ArticleGroup2)
                            End If
                        Else
                            If Not a.ArticleGroup2.Fetch("Name='" & n.Item("ProductGroupName").InnerText.Replace("'", "''") & "'") Then
                                a.ArticleGroup2.Clear()
                                a.ArticleGroup2.Name = n.Item("ProductGroupName").InnerText
                                a.ArticleGroup2.Save()
                                DictionaryArticleGroup2.Add(a.ArticleGroup2.ID, a.ArticleGroup2)
                            End If
                        End If
                    End If

                    ' Same number-or-name rule for the subgroup, applied to ArticleGroup3.
                    If n.Item("ProductSubGroupName") IsNot Nothing AndAlso n.Item("ProductSubGroupName").InnerText <> String.Empty Then
                        Dim ArticleGroupNo3 As Integer
                        If n.Item("ProductSubGroupNumber") IsNot Nothing AndAlso Integer.TryParse(n.Item("ProductSubGroupNumber").InnerText, ArticleGroupNo3) AndAlso ArticleGroupNo3 > 0 Then
                            If Not a.ArticleGroup3.Fetch("ArticleGroup3No=" & ArticleGroupNo3) Then
                                a.ArticleGroup3.Clear()
                                a.ArticleGroup3.Name = n.Item("ProductSubGroupName").InnerText
                                a.ArticleGroup3.ArticleGroup3No = ArticleGroupNo3
                                a.ArticleGroup3.Save()
                                DictionaryArticleGroup3.Add(a.ArticleGroup3.ID, a.ArticleGroup3)
                            End If
                        Else
                            If Not a.ArticleGroup3.Fetch("Name='" & n.Item("ProductSubGroupName").InnerText.Replace("'", "''") & "'") Then
                                a.ArticleGroup3.Clear()
                                a.ArticleGroup3.Name = n.Item("ProductSubGroupName").InnerText
                                a.ArticleGroup3.Save()
                                DictionaryArticleGroup3.Add(a.ArticleGroup3.ID, a.ArticleGroup3)
                            End If
                        End If
                    End If
                    ' Brand and sub-brand are matched by name only and created when missing. An
                    ' absent or empty element leaves the article's current value.
                    If n.Item("BrandName") IsNot Nothing AndAlso n.Item("BrandName").InnerText <> String.Empty Then
                        If Not a.Manufacturer.Fetch("Name='" & n.Item("BrandName").InnerText.Replace("'", "''") & "'") Then
                            a.Manufacturer.Clear()
                            a.Manufacturer.Name = n.Item("BrandName").InnerText
                            a.Manufacturer.Save()
                            DictionaryManufacturer.Add(a.Manufacturer.ID, a.Manufacturer)
                        End If
                    End If
                    If n.Item("SubBrandName") IsNot Nothing AndAlso n.Item("SubBrandName").InnerText <> String.Empty Then
                        If Not a.ProductLine.Fetch("Name='" & n.Item("SubBrandName").InnerText.Replace("'", "''") & "'") Then
                            a.ProductLine.Clear()
                            a.ProductLine.Name = n.Item("SubBrandName").InnerText
                            a.ProductLine.Save()
                            DictionaryProductLine.Add(a.ProductLine.ID, a.ProductLine)
                        End If
                    End If


                    ' Prices use invariant formatting with NumberStyles.Any, where a comma is a
                    ' group separator: "1,299.50" gives 1299.50. A value that is present but does
                    ' not parse sets the price to 0, because TryParse writes 0 on failure and
                    ' Visual Basic copies that back into the property.
                    If n.Item("LocalPriceGrossAmount") IsNot Nothing Then Decimal.TryParse(n.Item("LocalPriceGrossAmount").InnerText, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, a.PurchasePrice)
                    If n.Item("LocalPriceRetailAmount") IsNot Nothing Then Decimal.TryParse(n.Item("LocalPriceRetailAmount").InnerText, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, a.SuggestedPriceWithVat)

                    ' VAT and posting group are set only for articles not yet in the database;
                    ' existing articles keep theirs. The 25 percent rate is looked up. If it is
                    ' missing, the rate and a posting group are created together. If it exists, a
                    ' posting group with VatTax on, that rate as Vat1 and no Vat2 is looked up,
                    ' and created when missing.
                    If a.ID = 0 Then
                        Dim vat As New Vat
                        If Not vat.Fetch("Percentage=25") Then
                            a.PostingGroup.Clear()
                            ' These fixed names and account numbers are written only when the rate
                            ' is created here. Both new records are tracked so that cleanup can
                            ' remove them.
                            a.PostingGroup.Vat1.Percentage = 25
                            a.PostingGroup.Vat1.Name = "Høy sats"
                            a.PostingGroup.Vat1.AccountSale = 2700
                            a.PostingGroup.Vat1.Save()
                            DictionaryVat.Add(a.PostingGroup.Vat1.ID, a.PostingGroup.Vat1)

                            a.PostingGroup.Name = "Fra Bestseller"
                            a.PostingGroup.VatTax = True
                            a.PostingGroup.Account = 3000
                            a.PostingGroup.FreeAccount = 3100
                            a.PostingGroup.Save()
                            DictionaryPostingGroup.Add(a.PostingGroup.ID, a.PostingGroup)
                        Else
                            If Not a.PostingGroup.Fetch("Vattax=1 and Vat1ID=" & vat.ID & " and Vat2ID is null") Then
                                a.PostingGroup.Clear()
                                a.PostingGroup.Vat1.ID = vat.ID
                                a.PostingGroup.VatTax = True
                                a.PostingGroup.Account = 3000
                                a.PostingGroup.FreeAccount = 3100
                                a.PostingGroup.Name = "Fra Bestseller"
                                a.PostingGroup.Save()
                                DictionaryPostingGroup.Add(a.PostingGroup.ID, a.PostingGroup)
                            End If
                        End If
                        ' Set only for new articles, so existing articles keep their own setting.
                        a.UpdateOutPrice = True
                    End If


                    ' Size text and colour text decide where the item EAN goes: under a
                    ' size/colour combination, or directly on the article.
                    Dim strSize As String = String.Empty
                    If n.Item("Size") IsNot Nothing AndAlso n.Item("Size").InnerText <> String.Empty Then
                        strSize = n.Item("Size").InnerText
                    End If
                    Dim strColor As String = String.Empty
                    Dim intColor As Integer
                    ' ColourName with ColourNumber wins, and MainColourName with MainColourNumber
                    ' is the fallback. A number that does not parse leaves intColor at 0, and a
                    ' colour created here then gets the code "0".
                    If n.Item("ColourName") IsNot Nothing AndAlso n.Item("ColourName").InnerText <> String.Empty Then
                        strColor = n.Item("ColourName").InnerText
                        If n.Item("ColourNumber") IsNot Nothing AndAlso n.Item("ColourNumber").InnerText <> String.Empty Then
                            Integer.TryParse(n.Item("ColourNumber").InnerText, intColor)
                        End If
                    ElseIf n.Item("MainColourName") IsNot Nothing AndAlso n.Item("MainColourName").InnerText <> String.Empty Then
                        strColor = n.Item("MainColourName").InnerText
                        If n.Item("MainColourNumber") IsNot Nothing AndAlso n.Item("MainColourNumber").InnerText <> String.Empty Then
                            Integer.TryParse(n.Item("MainColourNumber").InnerText, intColor)
                        End If
                    End If

                    If strSize <> String.Empty OrElse strColor <> String.Empty Then
                        Dim color As New ALTALIOColor
                        If strColor <> String.Empty Then
                            ' Colours and sizes are matched by name only and saved immediately
                            ' when new. They are not tracked, so the cleanup below never removes
                            ' them.
                            If Not color.Fetch("Name='" & strColor.Replace("'", "''") & "'") Then
                                color.Name = strColor
                                color.Code = CStr(intColor)
                                color.Save()
                            End If
                        End If

                        Dim size As New Size
                        If strSize <> String.Empty Then
                            If Not size.Fetch("Name='" & strSize.Replace("'", "''") & "'") Then
                                size.Name = strSize
                                size.Save()
                            End If
                        End If
                        ' Goes on only if at least one of size or colour resolved to a stored
                        ' record with a positive ID.
                        If color.ID > 0 OrElse size.ID > 0 Then
                            Dim sc As SizeColor = Nothing
                            ' First looks for the size/colour entry that already holds this item's
                            ' EAN and points it to the current size and colour. A re-import in
                            ' which a variant's size or colour changed therefore updates that
                            ' entry instead of adding another.
                            For Each tsc As SizeColor In a.SizeColors
                                For Each tEan As EanNo In tsc.EanNos
                                    If tEan.Eannr = n.Item("GlobalTradeItemNumber").InnerText Then
                                        sc = tsc
                                        Exit For
                                    End If
                                Next
                                If sc IsNot Nothing Then Exit For
                            Next
                            If sc IsNot Nothing Then
                                sc.Size.ID = size.ID
                                sc.Color.ID = color.ID
                            Else
                                ' Otherwise the EAN joins an existing entry with the same size and
                                ' colour IDs, or a new entry is added. The item EAN is then
                                ' appended, and removed again if EanNo reports it invalid.
                                For Each tsc As SizeColor In a.SizeColors
                                    If tsc.Size.ID = size.ID AndAlso tsc.Color.ID = color.ID Then
                                        sc = tsc
                                        Exit For
                                    End If
                                Next
                                If sc Is Nothing Then
                                    sc = a.SizeColors.AddNew
                                    sc.Size.ID = size.ID
                                    sc.Color.ID = color.ID
                                End If
                                Dim newEan As EanNo = sc.EanNos.AddNew
                                newEan.Eannr = n.Item("GlobalTradeItemNumber").InnerText
                                If Not newEan.IsValid Then sc.EanNos.Remove(newEan)
                            End If
                            ' Set for every item that resolved a size or colour, so one such item
                            ' is enough to switch the article to size/colour handling.
                            a.UseSizeColor = True
                        End If
                    Else
                        ' Without size or colour, the item EAN goes directly on the article unless
                        ' it is already there. An invalid EAN is removed again right after it is
                        ' added.
                        Dim HasEAN As Boolean = False
                        For Each tEan As EanNo In a.EanNos
                            If tEan.Eannr = n.Item("GlobalTradeItemNumber").InnerText Then
                                HasEAN = True
                                Exit For
                            End If
                        Next
                        If HasEAN = False Then
                            Dim newEan As EanNo = a.EanNos.AddNew
                            newEan.Eannr = n.Item("GlobalTradeItemNumber").InnerText
                            If Not newEan.IsValid Then a.EanNos.Remove(newEan)
                        End If
                    End If
                    ' SizeColor hentes fra EanNo

                    If a.IsValid AndAlso NewArticle Then Articles.Add(a)
                End If
            End If
        Next

        ' At this point nothing of the article data is committed, though supplier, group, VAT and
        ' other structure records created during parsing are already saved.
        RaiseEvent StatusTextChanged("Data lest")
        ' Handlers see the full list before any article is committed.
        RaiseEvent ImportedArticles(Me, New ImportedArticlesEventArgs(Articles))
        RaiseEvent StatusTextChanged("Lagrer endringer")
        ' ItemCount is reused as the counter for the save progress.
        ItemCount = 0
        Dim succeded As Integer = 0
        Dim ItemsTotal As Integer = Articles.Count
        ' Articles are committed one at a time. An exception from AcceptChanges leaves this loop
        ' and skips the cleanup, so the structure records created in this run stay.
        For Each a In Articles
            ItemCount += 1
            RaiseEvent StatusTextChanged("Lagrer endringer " & ItemCount & "/" & ItemsTotal)
            ' An article that has become invalid since it was listed is skipped. Its structure
            ' records stay in the dictionaries and may be deleted below.
            If a.IsValid Then
                a.AcceptChanges()

                ' Remove structure entities from list if the referenced article is saved correctly
                If DictionarySuppllier.ContainsKey(a.Supplier.ID) Then DictionarySuppllier.Remove(a.Supplier.ID)
                ' Each saved article removes the records it references from the cleanup
                ' dictionaries. A record shared by several articles is removed on the first one,
                ' and the ContainsKey checks make the later ones no-ops.
                If DictionaryArticleGroup2.ContainsKey(a.ArticleGroup2.ID) Then DictionaryArticleGroup2.Remove(a.ArticleGroup2.ID)
                If DictionaryArticleGroup3.ContainsKey(a.ArticleGroup3.ID) Then DictionaryArticleGroup3.Remove(a.ArticleGroup3.ID)
                If DictionaryManufacturer.ContainsKey(a.Manufacturer.ID) Then DictionaryManufacturer.Remove(a.Manufacturer.ID)
                If DictionaryProductLine.ContainsKey(a.ProductLine.ID) Then DictionaryProductLine.Remove(a.ProductLine.ID)
                If DictionaryVat.ContainsKey(a.PostingGroup.Vat1.ID) Then DictionaryVat.Remove(a.PostingGroup.Vat1.ID)
                If DictionaryPostingGroup.ContainsKey(a.PostingGroup.ID) Then DictionaryPostingGroup.Remove(a.PostingGroup.ID)
                succeded += 1
            End If
        Next
        ' Deletes the records that are left, suppliers first and posting groups last. Each delete
        ' is tried on its own and any exception is swallowed, so a record that cannot be deleted
        ' simply remains.
        RaiseEvent StatusTextChanged("Fjerner leverandører på varer som ikke ble importert")
        For Each xSupplier As Supplier In DictionarySuppllier.Values
            Try
                xSupplier.Delete()
            Catch ex As Exception

            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe3 på varer som ikke ble importert")
        ' Subgroups are deleted before groups, and VAT rates before posting groups. A delete that
        ' fails because of the order is absorbed by the empty catch like any other failure.
        For Each xArticleGroup3 As ArticleGroup3 In DictionaryArticleGroup3.Values
            Try
                xArticleGroup3.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner varegruppe2 på varer som ikke ble importert")
        For Each xArticleGroup2 As ArticleGroup2 In DictionaryArticleGroup2.Values
            Try
                xArticleGroup2.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner produsenter på varer som ikke ble importert")
        For Each xManufacturer As Manufacturer In DictionaryManufacturer.Values
            Try
                xManufacturer.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner produktserier på varer som ikke ble importert")
        For Each xProductLine As ProductLine In DictionaryProductLine.Values
            Try
                xProductLine.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner mvasatser på varer som ikke ble importert")
        For Each xVat As Vat In DictionaryVat.Values
            Try
                xVat.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner hovedgrupper på varer som ikke ble importert")
        For Each xPostingGroup As PostingGroup In DictionaryPostingGroup.Values
            Try
                xPostingGroup.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Import ferdig")
        ' Returns True even when some articles were skipped as invalid, so the caller deletes the
        ' remote file.
        Return True
    End Function

    ''' <summary>
    ''' Parses a semicolon-separated text file in code page 1252. Lines with fewer than 41 fields,
    ''' and lines whose field 7 is neither "F" nor "D", are skipped. Field 2 is the EAN that
    ''' identifies the article; the other fields fill supplier, name, groups, manufacturer, product
    ''' line, prices and VAT. The commit and cleanup afterwards follow the same pattern as the XML
    ''' parsers.
    ''' </summary>
    Private Sub ReadKodabas(ByVal FileName As String)
        RaiseEvent StatusTextChanged("Leser varer fra textfil")
        Dim Articles As New PELLANOR.SmartList(Of Article)
        ' Keyed by EAN here, not by article number as in the XML parsers.
        Dim Dictionary As New Dictionary(Of String, Article)
        Dim DictionarySuppllier As New Dictionary(Of Integer, Supplier)
        Dim DictionaryArticleGroup2 As New Dictionary(Of Integer, ArticleGroup2)
        Dim DictionaryArticleGroup3 As New Dictionary(Of Integer, ArticleGroup3)
        Dim DictionaryManufacturer As New Dictionary(Of Integer, Manufacturer)
        Dim DictionaryProductLine As New Dictionary(Of Integer, ProductLine)
        Dim DictionaryVat As New Dictionary(Of Integer, Vat)
        Dim DictionaryPostingGroup As New Dictionary(Of Integer, PostingGroup)

        Dim a As Article
        Dim Ean As EanNo
        ' Opened without Using and closed only after the read loop, so an exception while parsing
        ' leaves the file handle to the garbage collector.
        Dim sr As New StreamReader(FileName, System.Text.Encoding.GetEncoding(1252))
        Dim FileLength As Long = sr.BaseStream.Length
        ' Guards the progress division for an empty file.
        If FileLength = 0L Then FileLength = 1L
        Dim ItemCount As Integer = 0
        Dim ReadPosition As Long = 0L
        Dim Line As String
        Dim Linedata() As String
        Dim NewArticle As Boolean
        Do Until sr.EndOfStream
            ItemCount += 1
            Line = sr.ReadLine
            ' Same CRLF assumption as the download; with code page 1252, characters and bytes
            ' match.
            ReadPosition += Line.Length + 2
            RaiseEvent StatusTextChanged("Linje " & ItemCount & " lest (" & (ReadPosition / FileLength).ToString("p") & ")")
            ' Split does not honour quoting, so a semicolon inside a value shifts all later
            ' fields.
            Linedata = Split(Line, ";")
            If Linedata.Count >= 41 Then
                a = New Article
                If Linedata(7) = "F" Or Linedata(7) = "D" Then
                    ' An EAN seen earlier in this run reuses that article. The first occurrence
                    ' loads the article from the database by EAN, or creates a new one with the
                    ' placeholder number "+" and this EAN.
                    If Dictionary.ContainsKey(Linedata(2)) Then
                        a = Dictionary(Linedata(2))
                        NewArticle = False
                    Else
                        Ean = New EanNo
                        If Ean.Fetch("EanNo='" & Linedata(2).Replace("'", "''") & "'") Then
                            a = Ean.Article
                        Else
                            a.ArticleNo = "+"
                            With a.EanNos.AddNew
                                .Eannr = Linedata(2)
                            End With
                        End If
                        ' Every EAN of the article is cached, so other lines carrying any of them
                        ' merge into the same instance.
                        For Each xEan As EanNo In a.EanNos
                            If Not Dictionary.ContainsKey(xEan.Eannr) Then
                                Dictionary.Add(xEan.Eannr, a)
                            End If
                        Next
                        NewArticle = True
                    End If
                    ' Field 0 is the supplier GLN. A missing supplier is created with a generic
                    ' name and that GLN, and tracked for cleanup.
                    If a.ID = 0 OrElse a.Supplier.GLN <> Linedata(0) Then
                        If Not a.Supplier.Fetch("GLN='" & Linedata(0).Replace("'", "''") & "'") Then
                            a.Supplier.Clear()
                            a.Supplier.AutoNewNo = True
                            a.Supplier.Name = "Ny leverandør fra Kodabas"
                            a.Supplier.GLN = Linedata(0)
                            a.Supplier.Save()
                            DictionarySuppllier.Add(a.Supplier.ID, a.Supplier)
                        End If

                    End If
                    ' Field 3 is the supplier's article number.
                    a.SupplierArticleNo = Linedata(3)
                    ' The name is field 15, then each non-empty field 18 and 20, then the pack
                    ' size from field 21 with its unit from field 22 when the size is positive,
                    ' then non-empty fields 23 and 24. Example: "Milk", "Light", empty, "1", "L",
                    ' empty, "Bottle" gives "Milk Light 1 L Bottle". The pack size is parsed in
                    ' the current culture.
                    Dim packSize As Decimal = 0
                    Decimal.TryParse(Linedata(21), packSize)
                    Dim artName As String = Linedata(15)
                    If Linedata(18) <> String.Empty Then artName &= " " & Linedata(18)
                    If Linedata(20) <> String.Empty Then artName &= " " & Linedata(20)
                    If packSize > 0 Then artName &= " " & packSize.ToString & " " & Linedata(22)
                    If Linedata(23) <> String.Empty Then artName &= " " & Linedata(23)
                    If Linedata(24) <> String.Empty Then artName &= " " & Linedata(24)
                    a.Name = artName
                    ' A non-numeric packing count sets PackingCount to 0, because the failed
                    ' TryParse writes its 0 back to the property.
                    Integer.TryParse(Linedata(8), a.PackingCount)
                    ' Field 11 is a group code. Its first two characters are the ArticleGroup2
                    ' number and the whole value is the ArticleGroup3 number; each is created with
                    ' the prefix "KLF " when missing. Example: "1234" gives group 12 and subgroup
                    ' 1234. A field shorter than two characters, or one that is not numeric,
                    ' throws and ends the import.
                    If Not a.ArticleGroup2.Fetch("ArticleGroup2No=" & CInt(Linedata(11).Substring(0, 2))) Then
                        a.ArticleGroup2.Clear()
                        a.ArticleGroup2.Name = "KLF " & Linedata(11).Substring(0, 2)
                        a.ArticleGroup2.ArticleGroup2No = Linedata(11).Substring(0, 2)
                        a.ArticleGroup2.Save()
                        DictionaryArticleGroup2.Add(a.ArticleGroup2.ID, a.ArticleGroup2)
                    End If
                    If Not a.ArticleGroup3.Fetch("ArticleGroup3No=" & CInt(Linedata(11))) Then
                        a.ArticleGroup3.Clear()
                        a.ArticleGroup3.Name = "KLF " & Linedata(11)
                        a.ArticleGroup3.ArticleGroup3No = Linedata(11)
                        a.ArticleGroup3.Save()
                        DictionaryArticleGroup3.Add(a.ArticleGroup3.ID, a.ArticleGroup3)
                    End If
                    ' Field 14 is the manufacturer number, matched with CInt, which throws on an
                    ' empty or non-numeric value. Field 15 serves as the new manufacturer's name
                    ' and also starts the article name.
                    If Not a.Manufacturer.Fetch("ManufacturerNo=" & CInt(Linedata(14))) Then
                        a.Manufacturer.Clear()
                        a.Manufacturer.Name = Linedata(15)
                        a.Manufacturer.ManufacturerNo = Linedata(14)
                        a.Manufacturer.Save()
                        DictionaryManufacturer.Add(a.Manufacturer.ID, a.Manufacturer)
                    End If
                    Dim prodLineNo As Integer = 0
                    Integer.TryParse(Linedata(17), prodLineNo)
                    ' The product line is used only when field 17 is a positive number, with field
                    ' 18 as its name. Field 18 also appears in the article name.
                    If prodLineNo > 0 Then
                        If Not a.ProductLine.Fetch("ProductLineNo=" & prodLineNo) Then
                            a.ProductLine.Clear()
                            a.ProductLine.Name = Linedata(18)
                            a.ProductLine.ProductLineNo = prodLineNo
                            a.ProductLine.Save()
                            DictionaryProductLine.Add(a.ProductLine.ID, a.ProductLine)
                        End If
                    End If
                    ' Field 28 goes in by implicit conversion in the current culture, and a value
                    ' that does not convert throws.
                    a.PurchasePrice = Linedata(28)
                    ' Field 30 is the VAT percentage. For the lookup, a comma becomes a point and
                    ' the number is printed invariantly: "25,00" gives the filter
                    ' Percentage=25.00. The posting-group lookup here does not restrict Vat2ID,
                    ' unlike the XML parsers.
                    If a.ID = 0 Then
                        Dim vat As New Vat
                        If Not vat.Fetch("Percentage=" & Decimal.Parse(Replace(Linedata(30), ",", "."), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)) Then
                            a.PostingGroup.Clear()
                            ' The new rate takes field 30 by implicit conversion in the current
                            ' culture, not through the comma replacement used for the lookup.
                            a.PostingGroup.Vat1.Percentage = Linedata(30)
                            a.PostingGroup.Vat1.Name = "Fra Kodabas"
                            a.PostingGroup.Vat1.AccountSale = 2700
                            a.PostingGroup.Vat1.Save()
                            DictionaryVat.Add(a.PostingGroup.Vat1.ID, a.PostingGroup.Vat1)

                            a.PostingGroup.Name = "Fra Kodabas"
                            a.PostingGroup.VatTax = True
                            a.PostingGroup.Account = 3000
                            a.PostingGroup.FreeAccount = 3100
                            a.PostingGroup.Save()
                            DictionaryPostingGroup.Add(a.PostingGroup.ID, a.PostingGroup)
                        Else
                            If Not a.PostingGroup.Fetch("Vattax=1 and Vat1ID=" & vat.ID) Then
                                a.PostingGroup.Clear()
                                a.PostingGroup.Vat1.ID = vat.ID
                                a.PostingGroup.VatTax = True
                                a.PostingGroup.Account = 3000
                                a.PostingGroup.FreeAccount = 3100
                                a.PostingGroup.Name = "Fra Kodabas"
                                a.PostingGroup.Save()
                                DictionaryPostingGroup.Add(a.PostingGroup.ID, a.PostingGroup)
                            End If
                        End If
                    End If

                    ' The suggested price comes from field 29 in the current culture, and is 0 if
                    ' it does not parse. It becomes the sales price only while NetPrice is 0.
                    Decimal.TryParse(Linedata(29), a.SuggestedPriceWithVat)
                    If a.NetPrice = 0 Then
                        a.SalesPrice = a.SuggestedPriceWithVat
                    End If
                    If a.IsValid AndAlso NewArticle Then Articles.Add(a)
                End If
            End If
        Loop
        RaiseEvent StatusTextChanged("Data lest")
        sr.Close()
        ' As in the XML parser, handlers see the list before anything is committed.
        RaiseEvent ImportedArticles(Me, New ImportedArticlesEventArgs(Articles))
        RaiseEvent StatusTextChanged("Lagrer endringer")
        ItemCount = 0
        Dim ItemsTotal As Integer = Articles.Count
        ' No IsValid check here: every listed article was valid when it was added. Each save
        ' removes its records from the cleanup dictionaries, as in the XML parser.
        For Each a In Articles
            ItemCount += 1
            RaiseEvent StatusTextChanged("Lagrer endringer " & ItemCount & "/" & ItemsTotal)
            ' Articles not yet in the database get the placeholder "+" again right before
            ' AcceptChanges.
            If a.ID = 0 Then
                a.ArticleNo = "+"
            End If
            a.AcceptChanges()

            ' Remove structure entities from list if the referenced article is saved correctly
            If DictionarySuppllier.ContainsKey(a.Supplier.ID) Then DictionarySuppllier.Remove(a.Supplier.ID)
            If DictionaryArticleGroup2.ContainsKey(a.ArticleGroup2.ID) Then DictionaryArticleGroup2.Remove(a.ArticleGroup2.ID)
            If DictionaryArticleGroup3.ContainsKey(a.ArticleGroup3.ID) Then DictionaryArticleGroup3.Remove(a.ArticleGroup3.ID)
            If DictionaryManufacturer.ContainsKey(a.Manufacturer.ID) Then DictionaryManufacturer.Remove(a.Manufacturer.ID)
            If DictionaryProductLine.ContainsKey(a.ProductLine.ID) Then DictionaryProductLine.Remove(a.ProductLine.ID)
            If DictionaryVat.ContainsKey(a.PostingGroup.Vat1.ID) Then DictionaryVat.Remove(a.PostingGroup.Vat1.ID)
            If DictionaryPostingGroup.ContainsKey(a.PostingGroup.ID) Then DictionaryPostingGroup.Remove(a.PostingGroup.ID)
        Next
        ' Same best-effort deletion of unreferenced created records as in the XML parser, in the
        ' same order.
        RaiseEvent StatusTextChanged("Fjerner leverandører på varer som ikke ble importert")
        For Each xSupplier As Supplier In DictionarySuppllier.Values
            Try
                xSupplier.Delete()
            Catch ex As Exception

            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe3 på varer som ikke ble importert")
        For Each xArticleGroup3 As ArticleGroup3 In DictionaryArticleGroup3.Values
            Try
                xArticleGroup3.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner varegruppe2 på varer som ikke ble importert")
        For Each xArticleGroup2 As ArticleGroup2 In DictionaryArticleGroup2.Values
            Try
                xArticleGroup2.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner produsenter på varer som ikke ble importert")
        For Each xManufacturer As Manufacturer In DictionaryManufacturer.Values
            Try
                xManufacturer.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner produktserier på varer som ikke ble importert")
        For Each xProductLine As ProductLine In DictionaryProductLine.Values
            Try
                xProductLine.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner mvasatser på varer som ikke ble importert")
        For Each xVat As Vat In DictionaryVat.Values
            Try
                xVat.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner hovedgrupper på varer som ikke ble importert")
        For Each xPostingGroup As PostingGroup In DictionaryPostingGroup.Values
            Try
                xPostingGroup.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Import ferdig")
    End Sub
    ''' <summary>
    ''' Sort order for the downloaded files. Names whose first five characters match are ordered by
    ''' full path, using culture-sensitive CompareTo. Names starting with "Items" come before all
    ''' others, and the rest are ordered by full path. Example: "Items_2.xml" comes before
    ''' "Price_1.xml". Item files therefore create their articles in the run dictionary before price
    ''' messages look them up. A name shorter than five characters makes Substring throw.
    ''' </summary>
    Private Function compare(ByVal filename1 As String, ByVal filename2 As String) As Integer
        Dim file1Name As String = System.IO.Path.GetFileNameWithoutExtension(filename1)
        Dim file2Name As String = System.IO.Path.GetFileNameWithoutExtension(filename2)
        If file1Name.Substring(0, 5) = file2Name.Substring(0, 5) Then
            Return filename1.CompareTo(filename2)
        ElseIf file1Name.StartsWith("Items") Then
            If file2Name.StartsWith("Items") Then
                'Begge starter med Items, sammenligner på fullt navn
                Return filename1.CompareTo(filename2)
            Else
                ' Den ene starter med Items, denne skal komme først
                Return -1
            End If
        ElseIf file2Name.StartsWith("Items") Then
            'Samme treatment som for fil1StartsWithItems
            Return 1
        Else
            'filnavnene starer ikksje med items, bruker fullt navn
            Return filename1.CompareTo(filename2)
        End If
    End Function
    ''' <summary>
    ''' Parses the downloaded files in compare order. Item nodes create or update articles, Item
    ''' nodes with ItemCategory "Stock" attach variant EANs with size and colour to a parent, and
    ''' PriceMessage nodes set prices. A file that will not load, a variant with an unknown parent,
    ''' or a price for an unknown article adds an entry to Errors and is skipped; other malformed
    ''' content throws. The commit and cleanup follow at the end.
    ''' </summary>
    Private Sub ReadWELROZO(ByVal Filenames As List(Of String))
        Dim Articles As New PELLANOR.SmartList(Of Article)
        ' Keyed by article number across all files, so a price file updates the same instance an
        ' item file created.
        Dim Dictionary As New Dictionary(Of String, Article)
        Dim DictionaryEan As New Dictionary(Of String, Article)
        Dim DictionarySuppllier As New Dictionary(Of Integer, Supplier)
        Dim DictionaryMainGroup As New Dictionary(Of Integer, MainGroup)
        Dim DictionaryArticleGroup2 As New Dictionary(Of Integer, ArticleGroup2)
        Dim DictionaryArticleGroup3 As New Dictionary(Of Integer, ArticleGroup3)
        Dim DictionaryArticleCategory1 As New Dictionary(Of Integer, ArticleCategory1)
        Dim DictionaryArticleCategory2 As New Dictionary(Of Integer, ArticleCategory2)
        Dim DictionaryArticleCategory3 As New Dictionary(Of Integer, ArticleCategory3)
        Dim DictionaryArticleCategory4 As New Dictionary(Of Integer, ArticleCategory4)
        Dim DictionaryArticleCategory5 As New Dictionary(Of Integer, ArticleCategory5)
        Dim DictionaryArticleCategory6 As New Dictionary(Of Integer, ArticleCategory6)
        Dim DictionaryArticleCategory7 As New Dictionary(Of Integer, ArticleCategory7)
        Dim DictionaryArticleCategory8 As New Dictionary(Of Integer, ArticleCategory8)
        Dim DictionaryArticleCategory9 As New Dictionary(Of Integer, ArticleCategory9)
        Dim DictionaryArticleCategory10 As New Dictionary(Of Integer, ArticleCategory10)
        Dim DictionaryArticleCategory11 As New Dictionary(Of Integer, ArticleCategory11)
        Dim DictionaryArticleCategory12 As New Dictionary(Of Integer, ArticleCategory12)
        Dim DictionaryArticleCategory13 As New Dictionary(Of Integer, ArticleCategory13)
        Dim DictionaryManufacturer As New Dictionary(Of Integer, Manufacturer)
        Dim DictionaryVat As New Dictionary(Of Integer, Vat)
        Dim DictionaryPostingGroup As New Dictionary(Of Integer, PostingGroup)

        ' a carries over between nodes; every branch assigns it before use.
        Dim a As Article = Nothing
        Dim ItemCount As Integer = 0
        ' Errors is cleared only here, so after a run it holds only this batch's messages.
        Errors.Clear()
        ' Item files come first so that price messages find articles created in this batch.
        Filenames.Sort(AddressOf compare)
        For Each filename As String In Filenames
            RaiseEvent StatusTextChanged("Leser varer fra " & filename)
            ItemCount = 0
            Dim sxml As New Xml.XmlDocument
            ' A file that cannot be loaded as XML is recorded in Errors and skipped; the remaining
            ' files are still processed.
            Try
                sxml.Load(filename)
            Catch ex As Exception
                Errors.Add("Kunne ikke lese inn " & filename & " (" & ex.Message & ")")
                Continue For
            End Try

            ' Files whose root element has another local name are skipped without an entry in
            ' Errors.
            If {"ItemMaintenance", "Price"}.Contains(sxml.DocumentElement.LocalName) Then
                For Each ItemNode As Xml.XmlNode In sxml.DocumentElement.ChildNodes
                    ' Children other than Item and PriceMessage are ignored. The progress still
                    ' divides by all children of the root.
                    Select Case ItemNode.LocalName
                        Case "Item"
                            ' "Stock" items are variants of the article named by ParentItemID. All
                            ' other items describe the article itself, keyed by ItemID.
                            If ItemNode.Attributes("ItemCategory") IsNot Nothing AndAlso ItemNode.Attributes("ItemCategory").Value = "Stock" Then
                                ItemCount += 1
                                RaiseEvent StatusTextChanged("Vare " & ItemCount & " lest (" & (ItemCount / sxml.DocumentElement.ChildNodes.Count).ToString("p") & ")")

                                ' A DeleteItem action is counted and changes nothing. An Item
                                ' without an Action attribute throws.
                                If ItemNode.Attributes("Action").Value = "DeleteItem" Then

                                Else
                                    ' If article doesn't exist, we create it
                                    If Not Dictionary.TryGetValue(ItemNode.Item("ParentItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, a) Then
                                        a = New Article
                                        a.ArticleNo = ItemNode.Item("ParentItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        If a.ID = 0 Then
                                            Errors.Add("Fant ikke vare " & a.ArticleNo & ". Kunne ikke legge til EANnr/farge/størrelse")
                                            Continue For
                                        End If
                                        Dictionary.Add(a.ArticleNo, a)
                                    End If

                                    ' Collect Size
                                    Dim nsmg As New Xml.XmlNamespaceManager(sxml.NameTable)
                                    nsmg.AddNamespace("ns0", "http://www.nrf-arts.org/IXRetail/namespace/")

                                    Dim sSize As String = String.Empty
                                    Dim sTable As String = String.Empty
                                    ' Size comes from Size/ActualSizeCode, with the optional
                                    ' TableCode as its code. Colour comes from Color/Name, with a
                                    ' numeric Color/Code.
                                    If ItemNode.Item("Size", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso _
                                        ItemNode.Item("Size", "http://www.nrf-arts.org/IXRetail/namespace/").Item("ActualSizeCode", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso _
                                        ItemNode.Item("Size", "http://www.nrf-arts.org/IXRetail/namespace/").Item("ActualSizeCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                        sSize = ItemNode.Item("Size", "http://www.nrf-arts.org/IXRetail/namespace/").Item("ActualSizeCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        If ItemNode.Item("Size", "http://www.nrf-arts.org/IXRetail/namespace/").Item("TableCode", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing Then
                                            sTable = ItemNode.Item("Size", "http://www.nrf-arts.org/IXRetail/namespace/").Item("TableCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        End If
                                    End If

                                    'Collect Kulør
                                    Dim sColor As String = String.Empty
                                    Dim iColor As Integer
                                    If ItemNode.Item("Color", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso _
                                        ItemNode.Item("Color", "http://www.nrf-arts.org/IXRetail/namespace/").Item("Name", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso _
                                        ItemNode.Item("Color", "http://www.nrf-arts.org/IXRetail/namespace/").Item("Name", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                        sColor = ItemNode.Item("Color", "http://www.nrf-arts.org/IXRetail/namespace/").Item("Name", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        If ItemNode.Item("Color", "http://www.nrf-arts.org/IXRetail/namespace/").Item("Code", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso ItemNode.Item("Color", "http://www.nrf-arts.org/IXRetail/namespace/").Item("Code", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                            Integer.TryParse(ItemNode.Item("Color", "http://www.nrf-arts.org/IXRetail/namespace/").Item("Code", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, iColor)
                                        End If
                                    End If

                                    Dim sSizeInfo As String = String.Empty

                                    Dim ColorNode As Xml.XmlNode
                                    ' Group nodes on a variant set categories on the parent
                                    ' article: LIFETIME fills ArticleCategory3 and PERIOD fills
                                    ' ArticleCategory2, each matched by name and created when
                                    ' missing. A Group without GroupID or
                                    ' TradeItemGroupIdentificationCode throws.
                                    For Each ColorNode In ItemNode.SelectNodes("ns0:Group", nsmg)
                                        Select Case ColorNode("GroupID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                            Case "LIFETIME"
                                                Dim sToimitettu As String = ColorNode("TradeItemGroupIdentificationCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                If Not String.IsNullOrEmpty(sToimitettu) Then
                                                    If Not a.ArticleCategory3.Fetch("Name='" & sToimitettu.Replace("'", "''") & "'") Then
                                                        a.ArticleCategory3.Clear()
                                                        a.ArticleCategory3.Name = sToimitettu
                                                        a.ArticleCategory3.Save()
                                                        DictionaryArticleCategory3.Add(a.ArticleCategory3.ID, a.ArticleCategory3)
                                                    End If
                                                End If
                                            Case "PERIOD"
                                                Dim sSesong As String = ColorNode("TradeItemGroupIdentificationCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                If Not String.IsNullOrEmpty(sSesong) Then
                                                    If Not a.ArticleCategory2.Fetch("Name='" & sSesong.Replace("'", "''") & "'") Then
                                                        a.ArticleCategory2.Clear()
                                                        a.ArticleCategory2.Name = sSesong
                                                        a.ArticleCategory2.Save()
                                                        DictionaryArticleCategory2.Add(a.ArticleCategory2.ID, a.ArticleCategory2)
                                                    End If
                                                End If
                                        End Select
                                    Next

                                    If sSize <> String.Empty OrElse sColor <> String.Empty Then
                                        ' Size and/or color
                                        Dim oColor As New ALTALIOColor
                                        If sColor <> String.Empty Then
                                            ' The colour match adds the code only when it is
                                            ' positive: "Navy" with code 12 queries Name='Navy'
                                            ' and Code='12', and without a code only the name. The
                                            ' size lookup likewise adds the table code when it is
                                            ' not blank.
                                            If Not oColor.Fetch("Name='" & sColor.Replace("'", "''") & "'" & If(iColor > 0, " and Code='" & iColor & "'", String.Empty)) Then
                                                oColor.Name = sColor
                                                oColor.Code = iColor
                                                oColor.Save()
                                            End If
                                        End If

                                        Dim oSize As New Size
                                        If sSize <> String.Empty Then
                                            If Not oSize.Fetch("Name='" & sSize.Replace("'", "''") & "'" & If(String.IsNullOrWhiteSpace(sTable), String.Empty, " and Code='" & sTable.Replace("'", "''") & "'")) Then
                                                oSize.Name = sSize
                                                oSize.Code = sTable
                                                oSize.Save()
                                            End If
                                        End If
                                        ' The same size/colour matching as in
                                        ' ReadBestseller(Filename), with ItemID as the EAN.
                                        If oColor.ID > 0 OrElse oSize.ID > 0 Then
                                            Dim sc As SizeColor = Nothing
                                            For Each tsc As SizeColor In a.SizeColors
                                                For Each tEan As EanNo In tsc.EanNos
                                                    If tEan.Eannr = ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText Then
                                                        sc = tsc
                                                        Exit For
                                                    End If
                                                Next
                                                If sc IsNot Nothing Then Exit For
                                            Next
                                            If sc IsNot Nothing Then
                                                sc.Size.ID = oSize.ID
                                                sc.Color.ID = oColor.ID
                                            Else
                                                For Each tsc As SizeColor In a.SizeColors
                                                    If tsc.Size.ID = oSize.ID AndAlso tsc.Color.ID = oColor.ID Then
                                                        sc = tsc
                                                        Exit For
                                                    End If
                                                Next
                                                If sc Is Nothing Then
                                                    sc = a.SizeColors.AddNew
                                                    sc.Size.ID = oSize.ID
                                                    sc.Color.ID = oColor.ID
                                                End If
                                                Dim ean As EanNo = sc.EanNos.AddNew
                                                ean.Eannr = ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                If Not ean.IsValid Then sc.EanNos.Remove(ean)
                                            End If
                                            sc.SizeInfo = sSizeInfo
                                            a.UseSizeColor = True
                                        End If
                                    Else
                                        ' No size or color, add main EAN to article
                                        Dim haveEAN As Boolean = False
                                        For Each tEan As EanNo In a.EanNos
                                            If tEan.Eannr = ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText Then
                                                haveEAN = True
                                                Exit For
                                            End If
                                        Next
                                        If Not haveEAN Then
                                            Dim ean As EanNo = a.EanNos.AddNew
                                            ean.Eannr = ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                            If Not ean.IsValid Then a.EanNos.Remove(ean)
                                        End If
                                    End If
                                    ' Listed whenever valid. Contains prevents duplicates, since
                                    ' many items touch the same article.
                                    If a.IsValid Then If Not Articles.Contains(a) Then Articles.Add(a)
                                End If

                            Else
                                ' Items that are not "Stock" describe the article itself.
                                ItemCount += 1
                                RaiseEvent StatusTextChanged("Vare " & ItemCount & " lest (" & (ItemCount / sxml.DocumentElement.ChildNodes.Count).ToString("p") & ")")

                                If ItemNode.Attributes("Action").Value = "DeleteItem" Then
                                Else
                                    ' If article doesn't exist, we create it
                                    If Not Dictionary.TryGetValue(ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, a) Then
                                        a = New Article
                                        a.ArticleNo = ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        Dictionary.Add(a.ArticleNo, a)
                                    End If

                                    ' The same fixed-supplier rule as in ReadBestseller(Filename):
                                    ' new articles and articles with another supplier GLN move to
                                    ' one fixed GLN, created once with fixed details if missing.
                                    If a.ID = 0 OrElse a.Supplier.GLN <> "1234567890123" Then
                                        If Not a.Supplier.Fetch("GLN='1234567890123'") Then
                                            ' Dette er en leverandør som ikke finnes, vi setter noen standard verdier.
                                            a.Supplier.Clear()
                                            a.Supplier.AutoNewNo = True
                                            a.Supplier.Name = "Polarn O. Pyret AB"
                                            a.Supplier.MailingAddress = "Box 16142"
                                            a.Supplier.MailingZip = "103 23"
                                            a.Supplier.MailingCity = "Stockholm"
                                            ' As in the other parser, a country created here is
                                            ' not tracked for cleanup.
                                            If Not a.Supplier.MailingCountry.Fetch("Alpha2='SE'") Then
                                                a.Supplier.MailingCountry.Name = "Sweden"
                                                a.Supplier.MailingCountry.Alpha2 = "SE"
                                                a.Supplier.MailingCountry.Alpha3 = "SWE"
                                                a.Supplier.MailingCountry.Numeric = 752
                                                a.Supplier.MailingCountry.Save()
                                            End If
                                            a.Supplier.GLN = 1234567890123
                                            a.Supplier.Telephone = "08-410 522 10"
                                            a.Supplier.Email = "kundtjanst@polarnopyret.welrozo.se"
                                            a.Supplier.Save()
                                            DictionarySuppllier.Add(a.Supplier.ID, a.Supplier)
                                        End If
                                    End If
                                    ' The article number also serves as the supplier article
                                    ' number.
                                    a.SupplierArticleNo = a.ArticleNo

                                    a.Name = ItemNode.Item("Name", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                    If ItemNode.Item("Handling", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing Then
                                        ' Info3 is rebuilt from scratch. Each
                                        ' HandlingInstructionsCode contributes its second
                                        ' ";"-separated part followed by CRLF, so "W30;Wash at 30"
                                        ' adds "Wash at 30". A code without ";" throws
                                        ' IndexOutOfRangeException and ends the whole batch.
                                        a.Info3 = String.Empty
                                        For Each n As Xml.XmlNode In ItemNode.Item("Handling", "http://www.nrf-arts.org/IXRetail/namespace/").ChildNodes
                                            If n.LocalName = "HandlingInstructionsCode" Then
                                                a.Info3 &= n.InnerText.Split(";"c)(1) & vbCrLf
                                            End If
                                        Next
                                    End If

                                    ' Collect Merchandise Hiearchy
                                    Dim nsmg As New Xml.XmlNamespaceManager(sxml.NameTable)
                                    nsmg.AddNamespace("ns0", "http://www.nrf-arts.org/IXRetail/namespace/")
                                    Dim MHNode As Xml.XmlNode
                                    Dim MHNumber As Integer
                                    ' Level "Category", "Group" and "SubGroup" map to main group,
                                    ' ArticleGroup2 and ArticleGroup3. A positive ID selects by
                                    ' number, anything else by name. An ID that fails to parse
                                    ' resets MHNumber to 0, but a node with no ID attribute keeps
                                    ' whatever number MHNumber last held.
                                    For Each MHNode In ItemNode.SelectNodes("ns0:MerchandiseHierarchy", nsmg)
                                        If MHNode.InnerText <> String.Empty AndAlso MHNode.Attributes("Level") IsNot Nothing Then
                                            If MHNode.Attributes("ID") IsNot Nothing AndAlso Not Integer.TryParse(MHNode.Attributes("ID").Value, MHNumber) Then MHNumber = 0
                                            Select Case MHNode.Attributes("Level").Value
                                                Case "Category"
                                                    If MHNumber > 0 Then
                                                        If Not a.MainGroup.Fetch("MainGroupNo=" & CStr(MHNumber)) Then
                                                            a.MainGroup.Clear()
                                                            a.MainGroup.Name = MHNode.InnerText
                                                            a.MainGroup.MainGroupNo = MHNumber
                                                            a.MainGroup.Save()
                                                            DictionaryMainGroup.Add(a.MainGroup.ID, a.MainGroup)
                                                        End If
                                                    Else
                                                        If Not a.MainGroup.Fetch("Name='" & MHNode.InnerText.Replace("'", "''") & "'") Then
                                                            a.MainGroup.Clear()
                                                            a.MainGroup.Name = MHNode.InnerText
                                                            a.MainGroup.Save()
                                                            DictionaryMainGroup.Add(a.MainGroup.ID, a.MainGroup)
                                                        End If
                                                    End If
                                                Case "Group"
                                                    If MHNumber > 0 Then
                                                        If Not a.ArticleGroup2.Fetch("ArticleGroup2No=" & CStr(MHNumber)) Then
                                                            a.ArticleGroup2.Clear()
                                                            a.ArticleGroup2.Name = MHNode.InnerText
                                                            a.ArticleGroup2.ArticleGroup2No = MHNumber
                                                            a.ArticleGroup2.Save()
                                                            DictionaryArticleGroup2.Add(a.ArticleGroup2.ID, a.ArticleGroup2)
                                                        End If
                                                    Else
                                                        If Not a.ArticleGroup2.Fetch("Name='" & MHNode.InnerText.Replace("'", "''") & "'") Then
                                                            a.ArticleGroup2.Clear()
                                                            a.ArticleGroup2.Name = MHNode.InnerText
                                                            a.ArticleGroup2.Save()
                                                            DictionaryArticleGroup2.Add(a.ArticleGroup2.ID, a.ArticleGroup2)
                                                        End If
                                                    End If
                                                Case "SubGroup"
                                                    If MHNumber > 0 Then
                                                        If Not a.ArticleGroup3.Fetch("ArticleGroup3No=" & CStr(MHNumber)) Then
                                                            a.ArticleGroup3.Clear()
                                                            a.ArticleGroup3.Name = MHNode.InnerText
                                                            a.ArticleGroup3.ArticleGroup3No = MHNumber
                                                            a.ArticleGroup3.Save()
                                                            DictionaryArticleGroup3.Add(a.ArticleGroup3.ID, a.ArticleGroup3)
                                                        End If
                                                    Else
                                                        If Not a.ArticleGroup3.Fetch("Name='" & MHNode.InnerText.Replace("'", "''") & "'") Then
                                                            a.ArticleGroup3.Clear()
                                                            a.ArticleGroup3.Name = MHNode.InnerText
                                                            a.ArticleGroup3.Save()
                                                            DictionaryArticleGroup3.Add(a.ArticleGroup3.ID, a.ArticleGroup3)
                                                        End If
                                                    End If
                                            End Select
                                        End If
                                    Next

                                    ' Brand
                                    If ItemNode.Item("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso ItemNode.Item("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                        If Not a.Manufacturer.Fetch("Name='" & ItemNode.Item("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText.Replace("'", "''") & "'") Then
                                            a.Manufacturer.Clear()
                                            a.Manufacturer.Name = ItemNode.Item("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                            a.Manufacturer.Save()
                                            DictionaryManufacturer.Add(a.Manufacturer.ID, a.Manufacturer)
                                        End If
                                    End If

                                    ' Hent sesong
                                    Dim SeasonNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:Marketing/ns0:Season", nsmg)
                                    If SeasonNode IsNot Nothing Then
                                        ' The season takes the part before the first ";" and fills
                                        ' ArticleCategory1.
                                        Dim sSesong As String = SeasonNode.InnerText.Split(";"c)(0)
                                        If Not String.IsNullOrEmpty(sSesong) Then
                                            If Not a.ArticleCategory1.Fetch("Name='" & sSesong.Replace("'", "''") & "'") Then
                                                a.ArticleCategory1.Clear()
                                                a.ArticleCategory1.Name = sSesong
                                                a.ArticleCategory1.Save()
                                                DictionaryArticleCategory1.Add(a.ArticleCategory1.ID, a.ArticleCategory1)
                                            End If
                                        End If
                                    End If
                                    ' Update Gender
                                    Dim GenderNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:Marketing/ns0:Gender", nsmg)
                                    If GenderNode IsNot Nothing Then
                                        Dim sGender As String
                                        ' Gender, age group, lifestyle ID and material take the
                                        ' part after the first ";" when there is one, else the
                                        ' whole text: "F;Female" and "Female" both give "Female".
                                        ' They fill ArticleCategory4, 5, 7 and 11.
                                        Dim tmpGender() As String = GenderNode.InnerText.Split(";"c)
                                        If tmpGender.Length > 1 Then
                                            sGender = tmpGender(1)
                                        Else
                                            sGender = tmpGender(0)
                                        End If
                                        If Not String.IsNullOrEmpty(sGender) Then
                                            If Not a.ArticleCategory4.Fetch("Name='" & sGender.Replace("'", "''") & "'") Then
                                                a.ArticleCategory4.Clear()
                                                a.ArticleCategory4.Name = sGender
                                                a.ArticleCategory4.Save()
                                                DictionaryArticleCategory4.Add(a.ArticleCategory4.ID, a.ArticleCategory4)
                                            End If
                                        End If
                                    End If

                                    'Update Aldersgruppe
                                    Dim AgeGroupNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:Marketing/ns0:AgeGroup", nsmg)
                                    If AgeGroupNode IsNot Nothing Then
                                        Dim tmpAgeGroup() As String = AgeGroupNode.InnerText.Split(";"c)
                                        Dim sAgeGroup As String
                                        If tmpAgeGroup.Length > 1 Then
                                            sAgeGroup = tmpAgeGroup(1)
                                        Else
                                            sAgeGroup = tmpAgeGroup(0)
                                        End If
                                        If Not String.IsNullOrEmpty(sAgeGroup) Then
                                            If Not a.ArticleCategory5.Fetch("Name='" & sAgeGroup.Replace("'", "''") & "'") Then
                                                a.ArticleCategory5.Clear()
                                                a.ArticleCategory5.Name = sAgeGroup
                                                a.ArticleCategory5.Save()
                                                DictionaryArticleCategory5.Add(a.ArticleCategory5.ID, a.ArticleCategory5)
                                            End If
                                        End If
                                    End If

                                    'Collect Lifestyle
                                    Dim LifeStyleIDNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:Marketing/ns0:LifestyleID", nsmg)
                                    If LifeStyleIDNode IsNot Nothing Then
                                        Dim tmpLifeStyleID() As String = LifeStyleIDNode.InnerText.Split(";"c)
                                        Dim sLifeStyleID As String
                                        If tmpLifeStyleID.Length > 1 Then
                                            sLifeStyleID = tmpLifeStyleID(1)
                                        Else
                                            sLifeStyleID = tmpLifeStyleID(0)
                                        End If
                                        If Not String.IsNullOrEmpty(sLifeStyleID) Then
                                            If Not a.ArticleCategory7.Fetch("Name='" & sLifeStyleID.Replace("'", "''") & "'") Then
                                                a.ArticleCategory7.Clear()
                                                a.ArticleCategory7.Name = sLifeStyleID
                                                a.ArticleCategory7.Save()
                                                DictionaryArticleCategory7.Add(a.ArticleCategory7.ID, a.ArticleCategory7)
                                            End If
                                        End If
                                    End If

                                    ' Pattern, lifestyle and display name are used whole and fill
                                    ' ArticleCategory10, 8 and 9, each matched by name and created
                                    ' when missing.
                                    Dim PatternNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:ApparelItem/ns0:Pattern", nsmg)
                                    If PatternNode IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(PatternNode.InnerText) Then
                                            If Not a.ArticleCategory10.Fetch("Name='" & PatternNode.InnerText.Replace("'", "''") & "'") Then
                                                a.ArticleCategory10.Clear()
                                                a.ArticleCategory10.Name = PatternNode.InnerText
                                                a.ArticleCategory10.Save()
                                                DictionaryArticleCategory10.Add(a.ArticleCategory10.ID, a.ArticleCategory10)
                                            End If
                                        End If
                                    End If

                                    ' Collect lifestyle
                                    Dim LifestyleNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:ApparelItem/ns0:Lifestyle", nsmg)
                                    If LifestyleNode IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(LifestyleNode.InnerText) Then
                                            If Not a.ArticleCategory8.Fetch("Name='" & LifestyleNode.InnerText.Replace("'", "''") & "'") Then
                                                a.ArticleCategory8.Clear()
                                                a.ArticleCategory8.Name = LifestyleNode.InnerText
                                                a.ArticleCategory8.Save()
                                                DictionaryArticleCategory8.Add(a.ArticleCategory8.ID, a.ArticleCategory8)
                                            End If
                                        End If
                                    End If

                                    'Collect Material
                                    Dim MaterialNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:ApparelItem/ns0:Material", nsmg)
                                    If MaterialNode IsNot Nothing Then
                                        Dim sMaterial As String
                                        Dim tmpMat() As String = MaterialNode.InnerText.Split(";"c)
                                        If tmpMat.Length > 1 Then
                                            sMaterial = tmpMat(1)
                                        Else
                                            sMaterial = tmpMat(0)
                                        End If

                                        If Not String.IsNullOrEmpty(sMaterial) Then
                                            If Not a.ArticleCategory11.Fetch("Name='" & sMaterial.Replace("'", "''") & "'") Then
                                                a.ArticleCategory11.Clear()
                                                a.ArticleCategory11.Name = sMaterial
                                                a.ArticleCategory11.Save()
                                                DictionaryArticleCategory11.Add(a.ArticleCategory11.ID, a.ArticleCategory11)
                                            End If
                                        End If
                                    End If

                                    ' Collect Shape
                                    Dim ShapeNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:Display/ns0:Name", nsmg)
                                    If ShapeNode IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(ShapeNode.InnerText) Then
                                            If Not a.ArticleCategory9.Fetch("Name='" & ShapeNode.InnerText.Replace("'", "''") & "'") Then
                                                a.ArticleCategory9.Clear()
                                                a.ArticleCategory9.Name = ShapeNode.InnerText
                                                a.ArticleCategory9.Save()
                                                DictionaryArticleCategory9.Add(a.ArticleCategory9.ID, a.ArticleCategory9)
                                            End If
                                        End If
                                    End If

                                    ' Collect Description
                                    Dim DescriptionNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:Display/ns0:TradeItemDescription", nsmg)
                                    ' The description replaces Info1, trimmed; an absent node
                                    ' leaves Info1 as it was.
                                    If DescriptionNode IsNot Nothing Then
                                        a.Info1 = DescriptionNode.InnerText.Trim
                                    End If

                                    Dim GroupNode As Xml.XmlNode
                                    ' Each GroupID counts only with a matching GroupType. ECO
                                    ' fills ArticleCategory12, ITEMCATEGORY fills ArticleCategory6
                                    ' and ARRIVALPERIOD fills ArticleCategory13, all with
                                    ' SALESBOOK. COMPOSITION with WELROZO sets Info2, and REGION with
                                    ' FOREIGNTRADE sets NobbNo. A missing child element throws.
                                    For Each GroupNode In ItemNode.SelectNodes("ns0:Group", nsmg)
                                        Select Case GroupNode("GroupID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                            Case "ECO"
                                                If GroupNode("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "SALESBOOK" Then
                                                    Dim assNum As String = GroupNode("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                    If Not String.IsNullOrEmpty(assNum) Then
                                                        If Not a.ArticleCategory12.Fetch("Name='" & assNum.Replace("'", "''") & "'") Then
                                                            a.ArticleCategory12.Clear()
                                                            a.ArticleCategory12.Name = assNum
                                                            a.ArticleCategory12.Save()
                                                            DictionaryArticleCategory12.Add(a.ArticleCategory12.ID, a.ArticleCategory12)
                                                        End If
                                                    End If
                                                End If
                                            Case "COMPOSITION"
                                                'Kvalitet WELROZO
                                                If GroupNode("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "WELROZO" Then
                                                    a.Info2 = GroupNode("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                End If
                                            Case "REGION"
                                                ' Nobb Nummer
                                                If GroupNode("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "FOREIGNTRADE" Then
                                                    a.NobbNo = GroupNode("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                End If
                                            Case "ARRIVALPERIOD"
                                                ' ArticleCategory13, Sesongnr fra WELROZO
                                                If GroupNode("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "SALESBOOK" Then
                                                    Dim TradeItemGroupID As String = GroupNode("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                    If Not String.IsNullOrEmpty(TradeItemGroupID) Then
                                                        If Not a.ArticleCategory13.Fetch("Name='" & TradeItemGroupID.Replace("'", "''") & "'") Then
                                                            a.ArticleCategory13.Clear()
                                                            a.ArticleCategory13.Name = TradeItemGroupID
                                                            a.ArticleCategory13.Save()
                                                            DictionaryArticleCategory13.Add(a.ArticleCategory13.ID, a.ArticleCategory13)
                                                        End If
                                                    End If
                                                End If
                                            Case "ITEMCATEGORY"
                                                ' NEW CATEGORY
                                                If GroupNode("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "SALESBOOK" Then
                                                    Dim TradeItemGroupID As String = GroupNode("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                    If Not String.IsNullOrEmpty(TradeItemGroupID) Then
                                                        If Not a.ArticleCategory6.Fetch("Name='" & TradeItemGroupID.Replace("'", "''") & "'") Then
                                                            a.ArticleCategory6.Clear()
                                                            a.ArticleCategory6.Name = TradeItemGroupID
                                                            a.ArticleCategory6.Save()
                                                            DictionaryArticleCategory6.Add(a.ArticleCategory6.ID, a.ArticleCategory6)
                                                        End If
                                                    End If
                                                End If
                                        End Select
                                    Next

                                    ' The same VAT rule as in ReadBestseller(Filename), but the
                                    ' posting-group lookup does not restrict Vat2ID. New articles
                                    ' are also made visible on the web.
                                    If a.ID = 0 Then
                                        Dim vat As New Vat
                                        If Not vat.Fetch("Percentage=25") Then
                                            a.PostingGroup.Clear()
                                            a.PostingGroup.Vat1.Percentage = 25
                                            a.PostingGroup.Vat1.Name = "Høy sats"
                                            a.PostingGroup.Vat1.AccountSale = 2700
                                            a.PostingGroup.Vat1.Save()
                                            DictionaryVat.Add(a.PostingGroup.Vat1.ID, a.PostingGroup.Vat1)

                                            a.PostingGroup.Name = "Autoopprettet"
                                            a.PostingGroup.VatTax = True
                                            a.PostingGroup.Account = 3000
                                            a.PostingGroup.FreeAccount = 3100
                                            a.PostingGroup.Save()
                                            DictionaryPostingGroup.Add(a.PostingGroup.ID, a.PostingGroup)
                                        Else
                                            If Not a.PostingGroup.Fetch("Vattax=1 and Vat1ID=" & vat.ID) Then
                                                a.PostingGroup.Clear()
                                                a.PostingGroup.Vat1.ID = vat.ID
                                                a.PostingGroup.VatTax = True
                                                a.PostingGroup.Account = 3000
                                                a.PostingGroup.FreeAccount = 3100
                                                a.PostingGroup.Name = "Autoopprettet"
                                                a.PostingGroup.Save()
                                                DictionaryPostingGroup.Add(a.PostingGroup.ID, a.PostingGroup)
                                            End If
                                        End If
                                        a.UpdateOutPrice = True
                                        a.VisibleOnWeb = True
                                    End If

                                    If a.IsValid Then If Not Articles.Contains(a) Then Articles.Add(a)
                                End If
                            End If

                        ' Price messages update only articles that already exist or were read
                        ' earlier in this batch.
                        Case "PriceMessage"
                            ItemCount += 1
                            RaiseEvent StatusTextChanged("Vare " & ItemCount & " lest (" & (ItemCount / sxml.DocumentElement.ChildNodes.Count).ToString("p") & ")")

                            ' An unknown article is recorded in Errors, and Continue For skips to
                            ' the next child node.
                            If Not Dictionary.TryGetValue(ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, a) Then
                                a = New Article
                                a.ArticleNo = ItemNode.Item("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                If a.ID = 0 Then
                                    Errors.Add("Fant ikke vare " & a.ArticleNo & ". Kunne ikke legge oppdatere priser")
                                    Continue For
                                End If
                                Dictionary.Add(a.ArticleNo, a)
                            End If

                            ' Collect prices
                            Dim nsmg2 As New Xml.XmlNamespaceManager(sxml.NameTable)
                            nsmg2.AddNamespace("ns0", "http://www.nrf-arts.org/IXRetail/namespace/")

                            ' XPath picks the NOK regular sales price and the SEK purchase price
                            ' by their attributes; other CurrentPrice entries are ignored.
                            Dim priceNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:CurrentPrice[@Currency='NOK' and @ValueTypeCode='RegularSalesUnitPrice']", nsmg2)
                            Dim purchasePriceNode As Xml.XmlNode = ItemNode.SelectSingleNode("ns0:CurrentPrice[@Currency='SEK' and @ValueTypeCode='WELROZOPurchasePriceNorway']", nsmg2)


                            If priceNode IsNot Nothing Then
                                ' NumberStyles.Number with invariant formatting: "1,299.00" gives
                                ' 1299. SalesPrice is copied even when the parse failed, so both
                                ' prices become 0.
                                Decimal.TryParse(priceNode.InnerText, Globalization.NumberStyles.Number, Globalization.NumberFormatInfo.InvariantInfo, a.SuggestedPriceWithVat)
                                ' WELROZO pris er inkl. mva. Og skal aldri endres. Av den grunn må vi gå unna at LM slår på OutPrice
                                a.SalesPrice = a.SuggestedPriceWithVat
                            End If
                            If purchasePriceNode IsNot Nothing Then
                                ' An article with another currency is switched to SEK. A missing
                                ' SEK currency is created with fixed rate figures and saved only
                                ' if IsValid. It is not tracked for cleanup.
                                If a.Currency.ISO.ToUpper <> "SEK" Then
                                    If Not a.Currency.Fetch("ISO='SEK'") Then
                                        a.Currency.Clear()
                                        a.Currency.ISO = "SEK"
                                        a.Currency.ExchangeRate = 85
                                        a.Currency.ExchangeUnit = 100
                                        a.Currency.Name = "Svenske kr"
                                        a.Currency.SmallestDenomination = 0.5
                                        If a.Currency.IsValid Then
                                            a.Currency.Save()
                                        End If
                                    End If
                                End If
                                ' The SEK figure goes into CurrencyPurchasePrice, and an
                                ' unparsable value sets it to 0.
                                Decimal.TryParse(purchasePriceNode.InnerText, Globalization.NumberStyles.Number, Globalization.NumberFormatInfo.InvariantInfo, a.CurrencyPurchasePrice)
                            End If
                            If a.IsValid Then If Not Articles.Contains(a) Then Articles.Add(a)

                    End Select

                Next


            End If


        Next

        RaiseEvent StatusTextChanged("Data lest")
        ' Handlers see every article gathered from all files of the batch before any commit.
        RaiseEvent ImportedArticles(Me, New ImportedArticlesEventArgs(Articles))

        RaiseEvent StatusTextChanged("Lagrer endringer")
        ItemCount = 0
        Dim succeded As Integer
        Dim ItemsTotal As Integer = Articles.Count
        ' Commit works as in the other parsers. An exception from AcceptChanges skips the cleanup
        ' and leaves the created records in place.
        For Each a In Articles
            ItemCount += 1
            RaiseEvent StatusTextChanged("Lagrer endringer " & ItemCount & "/" & ItemsTotal)
            If a.IsValid Then
                a.AcceptChanges()

                ' Remove structure entities from list if the referenced article is saved correctly
                If DictionarySuppllier.ContainsKey(a.Supplier.ID) Then DictionarySuppllier.Remove(a.Supplier.ID)
                If DictionaryMainGroup.ContainsKey(a.MainGroup.ID) Then DictionaryMainGroup.Remove(a.MainGroup.ID)
                If DictionaryArticleGroup2.ContainsKey(a.ArticleGroup2.ID) Then DictionaryArticleGroup2.Remove(a.ArticleGroup2.ID)
                If DictionaryArticleGroup3.ContainsKey(a.ArticleGroup3.ID) Then DictionaryArticleGroup3.Remove(a.ArticleGroup3.ID)
                If DictionaryManufacturer.ContainsKey(a.Manufacturer.ID) Then DictionaryManufacturer.Remove(a.Manufacturer.ID)
                If DictionaryVat.ContainsKey(a.PostingGroup.Vat1.ID) Then DictionaryVat.Remove(a.PostingGroup.Vat1.ID)
                If DictionaryPostingGroup.ContainsKey(a.PostingGroup.ID) Then DictionaryPostingGroup.Remove(a.PostingGroup.ID)
                succeded += 1
            End If
        Next
        ' Cleanup covers suppliers, subgroups, groups, main groups, manufacturers, VAT rates and
        ' posting groups. Category records created in this run are not deleted.
        RaiseEvent StatusTextChanged("Fjerner leverandører på varer som ikke ble importert")
        For Each xSupplier As Supplier In DictionarySuppllier.Values
            Try
                xSupplier.Delete()
            Catch ex As Exception

            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe3 på varer som ikke ble importert")
        For Each xArticleGroup3 As ArticleGroup3 In DictionaryArticleGroup3.Values
            Try
                xArticleGroup3.Delete()
            Catch ex As Exception

            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe2 på varer som ikke ble importert")
        For Each xArticleGroup2 As ArticleGroup2 In DictionaryArticleGroup2.Values
            Try
                xArticleGroup2.Delete()
            Catch ex As Exception

            End Try
        Next
        ' Main groups are deleted after ArticleGroup2 and ArticleGroup3, and each failure is
        ' swallowed.
        RaiseEvent StatusTextChanged("Fjerner varegruppe1 på varer som ikke ble importert")
        For Each xMainGroup As MainGroup In DictionaryMainGroup.Values
            Try
                xMainGroup.Delete()
            Catch ex As Exception

            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner produsenter på varer som ikke ble importert")
        For Each xManufacturer As Manufacturer In DictionaryManufacturer.Values
            Try
                xManufacturer.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner mvasatser på varer som ikke ble importert")
        For Each xVat As Vat In DictionaryVat.Values
            Try
                xVat.Delete()
            Catch ex As Exception

            End Try
        Next

        RaiseEvent StatusTextChanged("Fjerner hovedgrupper på varer som ikke ble importert")
        For Each xPostingGroup As PostingGroup In DictionaryPostingGroup.Values
            Try
                xPostingGroup.Delete()
            Catch ex As Exception

            End Try
        Next
        RaiseEvent StatusTextChanged("Import ferdig")
    End Sub
    ''' <summary>
    ''' Backing list for Errors. A new instance starts with an empty list. The setter lets a caller
    ''' swap in its own list, which ReadWELROZO(List) then clears at its start.
    ''' </summary>
    Private _Errors As New List(Of String)
    Public Property Errors As List(Of String)
        Get
            Return Me._Errors
        End Get
        Set(value As List(Of String))
            Me._Errors = value
        End Set
    End Property
End Class
