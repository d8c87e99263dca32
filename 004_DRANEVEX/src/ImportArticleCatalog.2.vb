Imports PELLANOR.Tools.EanNo
Imports System.ComponentModel
Imports System.IO

Public Class ImportArticleCatalog
    ''' <summary>
    ''' Raised by each parser once its input has been read and before the save pass starts. The list
    ''' it carries is the one the save pass then walks with AcceptChanges. The Bestseller path
    ''' raises it once per downloaded file, because each file is parsed and saved on its own.
    ''' </summary>
    Public Event ImportedArticles(sender As Object, e As ImportedArticlesEventArgs)
    ''' <summary>
    ''' Raised for every line or item read, so handlers are called very often. The event fires on
    ''' whatever thread runs the import. In ImportAsync the instance is created inside DoWork and no
    ''' handler is attached to it.
    ''' </summary>
    Public Event StatusTextChanged(e As String)

    ''' <summary>
    ''' Carries the parsed article list to ImportedArticles handlers. The constructor stores the
    ''' list it is given, and Articles returns that same reference.
    ''' </summary>
    Public Class ImportedArticlesEventArgs
        Public Sub New(Articles As PELLANOR.SmartList(Of Article))
            mArticles = Articles
        End Sub

        Private mArticles As PELLANOR.SmartList(Of Article)

        Public ReadOnly Property Articles() As PELLANOR.SmartList(Of Article)
            Get
                Return mArticles
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Selects the download and parser pair that Read runs. The two Read overloads treat WELROZO
    ''' differently: the remote overload handles it, and the file overload ignores it.
    ''' </summary>
    Public Enum ArticleCatalogTypeEnum
        Kodabas
        Bestseller
        WELROZO
    End Enum

    ''' <summary>
    ''' Starts the WELROZO import on a BackgroundWorker and returns at once. The outcome is reported
    ''' only by admin email, and no result is handed back to the caller.
    ''' </summary>
    Public Shared Sub ImportAsync()
        ' Both handlers are attached before RunWorkerAsync so that the completion handler is in
        ' place when the work ends. Both handlers are Shared, so no instance of this class exists
        ' until DoWork creates one.
        Dim bw As New System.ComponentModel.BackgroundWorker()
        AddHandler bw.DoWork, AddressOf bw_DoWork
        AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted

        bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker's pool thread. Any exception thrown here, including the
    ''' WarningExceptions from the download and parse code, reaches bw_RunWorkerCompleted as e.Error
    ''' instead of being thrown to a caller.
    ''' </summary>
    Private Shared Sub bw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' A new Setup is created for each run. The WELROZO import takes its server, user name,
        ' password, local path, catalog and port from the BestSeller-named settings.
        Dim setup As New Setup
        ' The import runs only when the configured server contains "ftp.welrozo.se". Otherwise Result
        ' stays Nothing and no email is sent.
        If Not String.IsNullOrEmpty(setup.BestsellerServer) AndAlso setup.BestsellerServer.Contains("ftp.welrozo.se") Then
            ' A fresh instance means Errors starts empty and no StatusTextChanged handler is
            ' attached, so progress texts go nowhere in this path.
            Dim importArticles As New ImportArticleCatalog
            ' The LockResult returned by Read is not examined. When the lock is not obtained,
            ' Errors stays empty, and the completion handler sends no email for that run.
            importArticles.Read(ArticleCatalogTypeEnum.WELROZO, setup.BestSellerUsername, setup.BestSellerPassword, setup.BestsellerPath, setup.BestsellerServer, setup.BestSellerCatalog, setup.BestSellerPort)
            ' Result is set only when Read returns normally. When Read throws, the exception
            ' travels through e.Error instead.
            e.Result = importArticles.Errors
        End If
    End Sub

    ''' <summary>
    ''' Picks one of three outcomes. A cancelled run does nothing, and nothing in this class calls
    ''' CancelAsync. An exception sends a failure email and is passed to Licence.ReportError. A
    ''' non-empty Errors list sends a warning email.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Cancelled Then
            ' Error must be checked before Result is read, because reading Result on
            ' RunWorkerCompletedEventArgs throws when Error is set.
            If e.Error IsNot Nothing Then
                SetupUI.SendAdminEmail("Import av varer feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av varer returnerte " & e.Error.Message)
                Licence.ReportError(e.Error)
            Else
                ' Result is Nothing when DoWork skipped the import, so the cast yields Nothing and
                ' the Nothing test prevents any email.
                Dim Errors As List(Of String) = CType(e.Result, List(Of String))
                If Errors IsNot Nothing AndAlso Errors.Count > 0 Then
                    ' The body is a header line, a blank line, and then one Errors entry per line.
                    ' For example, two entries give four lines after the header text.
                    SetupUI.SendAdminEmail("Advarsler ved import av varer for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av varer returnerte følgende meldinger" & vbNewLine & vbNewLine & Join(Errors.ToArray, vbNewLine))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only WELROZO takes the lock and returns its result. Kodabas and Bestseller always return 0 after
    ''' running.
    ''' </summary>
    Public Function Read(ByVal catalogType As ArticleCatalogTypeEnum, customerNoOrUsername As String, password As String, path As String, server As String, catalog As String, port As Integer) As PELLANOR.LockResult
        ' For Kodabas only customerNoOrUsername, password and path are used, and server, catalog
        ' and port are ignored. Bestseller passes every argument on.
        Select Case catalogType
            Case ArticleCatalogTypeEnum.Kodabas
                ReadKodabas(customerNoOrUsername, password, path)
                Return 0
            Case ArticleCatalogTypeEnum.Bestseller
                ReadBestseller(server, customerNoOrUsername, password, catalog, port, path)
                Return 0
            Case ArticleCatalogTypeEnum.WELROZO
                ' The WELROZO lock result is passed back unchanged, so a caller can tell a lock it
                ' could not get from a finished import.
                Return ReadWELROZO(server, customerNoOrUsername, password, catalog, port, path)
        End Select
    End Function

    ''' <summary>
    ''' Imports a local file. WELROZO is not handled by this overload, and the call does nothing for it.
    ''' </summary>
    Public Sub Read(ByVal CatalogType As ArticleCatalogTypeEnum, FileName As String)
        ' Parses an existing local file only. Nothing is downloaded and nothing is deleted on a
        ' server. The Boolean from ReadBestseller(file), which is False when the root element is
        ' missing, is discarded here.
        Select Case CatalogType
            Case ArticleCatalogTypeEnum.Kodabas
                ReadKodabas(FileName)
            Case ArticleCatalogTypeEnum.Bestseller
                ReadBestseller(FileName)
        End Select
    End Sub

    ''' <summary>
    ''' Filled only by the WELROZO import and cleared at the start of each WELROZO run.
    ''' </summary>
    Public Property Errors As New List(Of String)

    ''' <summary>
    ''' Downloads the single Kodabas file for one customer into a local folder, deletes it on the
    ''' server, and then parses the local copy. An empty Path falls back to the temp folder. A
    ''' folder that does not exist raises a WarningException before any connection is opened.
    ''' </summary>
    Private Sub ReadKodabas(ByVal CustomerNo As String, Password As String, Path As String)
        If Path = String.Empty Then
            Path = System.IO.Path.GetTempPath
        End If
        If Not Directory.Exists(Path) Then
            Throw New WarningException("Kodabas katalog eksisterer ikke")
        End If

        RaiseEvent StatusTextChanged("Åpner ftp tilkobling...")
        Dim ftp As New PELLANOR.Ftp
        ftp.Server = "kosftp.ee-nett.no"
        ' The FTP user name is built from the customer number. For example, customer 1234 gives
        ' user "kk1234ftp" and remote file "2customer/kohe1234".
        ftp.User = "kk" & CustomerNo & "ftp"
        ftp.Password = Password
        ' The file is read as code page 1252 and written with the same encoding, so each line is
        ' copied with its characters unchanged.
        Dim sr As New StreamReader(ftp.DownloadFile("2customer/kohe" & CustomerNo), System.Text.Encoding.GetEncoding(1252))
        Dim size As Long
        ' The expected size is read only when the response is OpeningData. The status description
        ' is cut at fixed offsets and that slice is parsed as a Long. If the slice does not parse,
        ' size stays 0.
        If ftp.FtpWebResponse.StatusCode = Net.FtpStatusCode.OpeningData Then
            Long.TryParse(ftp.FtpWebResponse.StatusDescription.Substring(54, ftp.FtpWebResponse.StatusDescription.Length - 62), size)
        End If
        ' The local name contains the start time, and "hh" is the 12-hour hour, so 14:05 gives
        ' "...-02.05.txt". The writer is opened with append False, so an existing file with the
        ' same name is replaced.
        Dim FileName As String = IO.Path.Combine(Path, "Kodabas-" & Now.ToString("yyyy.MM.dd-hh.mm") & ".txt")
        Dim sw As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        RaiseEvent StatusTextChanged("Laster ned fil fra Kodabas")
        Dim bytesRead As Long
        Dim line As String
        ' Progress adds each line's length plus 2 for the line break. For example, three lines of
        ' 10 characters count as 36. Against a size of 72 that shows as 0.5 formatted as a
        ' percentage.
        Do Until sr.EndOfStream
            line = sr.ReadLine
            bytesRead += line.Length + 2
            sw.WriteLine(line)
            RaiseEvent StatusTextChanged("Laster ned fil fra Kodabas. " & (bytesRead / size).ToString("p"))
        Loop
        ' The FTP stream and the local file are closed before the remote file is deleted. The
        ' delete happens before the local copy is parsed, so a parse failure leaves only the local
        ' copy in Path.
        ftp.CloseStream()
        sw.Close()
        ftp.DeleteFile("2customer/kohe" & CustomerNo)
        ftp = Nothing

        ' Parsing uses the file-based overload, so the same parse and save pass serves both
        ' downloaded and hand-picked files.
        ReadKodabas(FileName)
    End Sub

    ''' <summary>
    ''' Downloads the Bestseller catalogue files over SFTP or FTP, oldest first, and fully processes
    ''' each one before the next. Each file is downloaded to a unique local name, parsed and saved,
    ''' and deleted on the server only when the parse returns True. The first failure stops the
    ''' whole run, so later files stay on the server for the next run.
    ''' </summary>
    Private Sub ReadBestseller(ByVal Server As String, UserName As String, Password As String, Catalog As String, Port As Integer, Path As String)
        If Path = String.Empty Then
            Path = System.IO.Path.GetTempPath
        End If
        If Not Directory.Exists(Path) Then
            Throw New WarningException("Lokal katalog eksisterer ikke")
        End If
        If Not Server.Contains("://") Then
            If Port = 22 Then
                Server = "sftp://" & Server
            Else
                Server = "ftp://" & Server
            End If
        End If

        ' New Uri throws on a string it cannot parse, which happens before any connection is
        ' attempted.
        Dim Url As New Uri(Server)
        If Url.Scheme.ToLower = "sftp" Then
            ' Port 0 or 21 is treated as unset for SFTP and replaced by 22. Any other port is
            ' kept.
            If Port = 0 OrElse Port = 21 Then
                Port = 22
            End If

            Using sftp As New Renci.SshNet.SftpClient(Url.Host, If(Url.IsDefaultPort, Port, Url.Port), UserName, Password)
                RaiseEvent StatusTextChanged("Åpner sftp tilkobling...")
                sftp.Connect()

                RaiseEvent StatusTextChanged("Sjekker om det er filer på sftp til henting...")

                Dim l As List(Of Renci.SshNet.Sftp.SftpFile) = sftp.ListDirectory(Url.LocalPath & Catalog)
                If l.Count > 0 Then
                    ' Files are sorted by LastAccessTime, earliest first, so files are processed
                    ' in that order. The FTP branch sorts by CreatedTime instead.
                    l.Sort(Function(x As Renci.SshNet.Sftp.SftpFile, y As Renci.SshNet.Sftp.SftpFile) x.LastAccessTime.CompareTo(y.LastAccessTime))

                    ' The index runs over every listed entry, including directories and files that
                    ' are skipped. For that reason a status text such as "3 av 10" counts entries
                    ' that are not downloaded.
                    For File = 0 To l.Count - 1
                        ' Only plain files whose name starts with "pricat", in any letter case,
                        ' are fetched. Every other entry is left on the server untouched.
                        If Not l(File).IsDirectory AndAlso l(File).Name.ToLower.StartsWith("pricat") Then
                            RaiseEvent StatusTextChanged("Laster ned fil " & File + 1 & " av " & l.Count & " fra Bestseller (" & l(File).Name & ")")
                            Try
                                Dim FileName As String = IO.Path.Combine(Path, l(File).Name)
                                ' A name that already exists gets the clock ticks inserted before
                                ' its extension until it is free. For example, "pricat.xml"
                                ' becomes "pricat.638000000000000000.xml", so earlier local copies
                                ' are never overwritten.
                                While System.IO.File.Exists(FileName)
                                    FileName = System.IO.Path.ChangeExtension(FileName, Now.Ticks.ToString & System.IO.Path.GetExtension(FileName))
                                End While
                                Using sw As New System.IO.StreamWriter(FileName)
                                    Try
                                        Using sr As New System.IO.StreamReader(sftp.OpenRead(l(File).FullName))
                                            Dim line As String
                                            Dim bytesRead As Int64 = 0
                                            While sr.BaseStream.CanRead AndAlso Not sr.EndOfStream
                                                line = sr.ReadLine
                                                bytesRead += line.Length + 2
                                                sw.WriteLine(line)
                                                ' Progress divides the counted characters, each line
                                                ' plus 2, by the remote file length from the
                                                ' listing.
                                                RaiseEvent StatusTextChanged("Laster ned fil " & File + 1 & " av " & l.Count & " fra Bestseller ((" & l(File).Name & "). " & (bytesRead / l(File).Length).ToString("p"))
                                            End While
                                        End Using
                                    Catch ex As Exception
                                        ' The partial download is closed before it is deleted,
                                        ' because an open file cannot be removed. The import then
                                        ' stops with a WarningException that names the remote
                                        ' file.
                                        sw.Close()
                                        System.IO.File.Delete(FileName)
                                        Throw New WarningException("Avbryter innlesning: Kunne ikke laste ned " & l(File).Name & " (" & ex.Message & ")")
                                    End Try

                                End Using

                                Try
                                    ' The remote file is deleted only when parsing returns True. A
                                    ' False result means the expected root element is missing:
                                    ' that file stays on the server and is listed again on the
                                    ' next run, and its local copy remains in Path either way.
                                    If ReadBestseller(FileName) Then
                                        sftp.DeleteFile(l(File).FullName)
                                    End If
                                Catch ex As Exception
                                    ' Parse failures are wrapped with the local file name. The
                                    ' articles of this file are not saved, but earlier files in
                                    ' the same run are already saved and deleted on the server.
                                    Throw New WarningException("Avbryter innlesning: Kunne ikke lese inn " & FileName & " (" & ex.Message & ")")
                                End Try
                            Catch ex As Exception
                                ' Every failure for this file is wrapped once more, including the
                                ' WarningExceptions thrown above, so the final message holds both
                                ' texts nested in brackets. Throwing also ends the loop over the
                                ' remaining files.
                                Throw New WarningException("Avbryter innlesning: (" & ex.Message & ")")
                            End Try
                        End If
                    Next
                End If

            End Using
        Else
            ' For plain FTP only port 0 is replaced, by 21. Any other port, including 22 when the
            ' URL had an ftp scheme, is used as given.
            If Port = 0 Then
                Port = 21
            End If
            RaiseEvent StatusTextChanged("Åpner ftp tilkobling...")
            ' Only the host of the URL is used here, and any path in the URL is ignored. Catalog
            ' serves both as the listing folder and as the prefix of each remote file name.
            Dim ftp As New PELLANOR.Ftp
            ftp.Server = Url.Host
            ftp.Port = Port
            ftp.User = UserName
            ftp.Password = Password
            Dim l As List(Of PELLANOR.Ftp.FileInfo)
            Try
                ' A listing failure becomes a WarningException, and because the catch always
                ' throws, l is set whenever the code below runs.
                l = ftp.ListDirectoryDetails(Catalog)
            Catch ex As Exception
                Throw New WarningException("Klarte ikke å koble til FTP for å hente oversikt over filene (" & ex.Message & ")")
            End Try

            If l.Count > 0 Then
                'Sorter med eldste fil først.
                l.Sort(Function(x As PELLANOR.Ftp.FileInfo, y As PELLANOR.Ftp.FileInfo) x.CreatedTime.CompareTo(y.CreatedTime))

                For File = 0 To l.Count - 1
                    If Not l(File).IsDirectory AndAlso l(File).Name.ToLower.StartsWith("pricat") Then
                        RaiseEvent StatusTextChanged("Laster ned fil " & File + 1 & " av " & l.Count & " fra Bestseller (" & l(File).Name & ")")
                        Try
                            Dim FileName As String = IO.Path.Combine(Path, l(File).Name)
                            While System.IO.File.Exists(FileName)
                                FileName = System.IO.Path.ChangeExtension(FileName, Now.Ticks.ToString & System.IO.Path.GetExtension(FileName))
                            End While
                            ' The writer is not in a Using block. It is closed explicitly in the
                            ' Catch and again before parsing, and both paths are needed to release
                            ' the file.
                            Dim sw As New System.IO.StreamWriter(FileName)
                            Try
                                ' The remote path is Catalog, a slash and the listed name. For
                                ' example, Catalog "in" and file "pricat1.xml" give
                                ' "in/pricat1.xml".
                                Dim sr As New System.IO.StreamReader(ftp.DownloadFile(Catalog & "/" & l(File).Name))

                                Dim line As String
                                Dim bytesRead As Int64 = 0
                                While sr.BaseStream.CanRead AndAlso Not sr.EndOfStream
                                    line = sr.ReadLine
                                    bytesRead += line.Length + 2
                                    sw.WriteLine(line)
                                    RaiseEvent StatusTextChanged("Laster ned fil " & File + 1 & " av " & l.Count & " fra Bestseller ((" & l(File).Name & "). " & (bytesRead / l(File).Size).ToString("p"))
                                End While
                            Catch ex As Exception
                                sw.Close()
                                System.IO.File.Delete(FileName)
                                Throw New WarningException("Avbryter innlesning: Kunne ikke laste ned " & l(File).Name & " (" & ex.Message & ")")
                            Finally
                                ' The FTP data stream is closed after every download, whether it
                                ' succeeded or failed, so the next DownloadFile starts on a free
                                ' connection.
                                ftp.CloseStream()
                            End Try

                            ' The local file is closed before parsing so that the XML loader reads
                            ' the complete file.
                            sw.Close()
                            Try
                                ' As in the SFTP branch, a False parse result keeps the remote
                                ' file, so it is offered again next time.
                                If ReadBestseller(FileName) Then
                                    ftp.DeleteFile(Catalog & "/" & l(File).Name)
                                End If
                            Catch ex As Exception
                                Throw New WarningException("Avbryter innlesning: Kunne ikke lese inn " & FileName & " (" & ex.Message & ")")
                            End Try
                        Catch ex As Exception
                            Throw New WarningException("Avbryter innlesning: (" & ex.Message & ")")
                        End Try
                    End If
                Next
            End If
            ftp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Imports WELROZO files while holding a PELLANOR lock for the whole download and import. The lock is
    ''' released by Using. When the lock is not obtained, the lock result is returned and the server
    ''' is not contacted.
    ''' </summary>
    Private Function ReadWELROZO(ByVal Server As String, UserName As String, Password As String, Catalog As String, Port As Integer, Path As String) As PELLANOR.LockResult
        Using lck As New PELLANOR.Lock(PELLANOR.LockObjectType.ZALE, 2, My.User.Name, 60)
            ' Only Success lets the import go on. Every other lock result ends the call. Case Else
            ' returns Nothing, which is the default value of the LockResult type.
            Select Case lck.Lock
                Case PELLANOR.LockResult.Success
                Case PELLANOR.LockResult.LockUnavailableTemporary
                    Return PELLANOR.LockResult.LockUnavailableTemporary
                Case PELLANOR.LockResult.LockUnavailblePermanent
                    Return PELLANOR.LockResult.LockUnavailblePermanent
                Case Else
                    Return Nothing
            End Select

            ' Port 0 becomes 21. The port is settled before the folder check, but nothing is
            ' contacted until the folder is known to exist.
            If Port = 0 Then
                Port = 21
            End If

            If Path = String.Empty Then
                Path = System.IO.Path.GetTempPath
            End If
            If Not Directory.Exists(Path) Then
                Throw New WarningException("Lokal katalog eksisterer ikke")
            End If

            RaiseEvent StatusTextChanged("Åpner ftp tilkobling...")
            Dim ftp As New PELLANOR.Ftp
            ' Catalog is added to the server string instead of being passed to the listing. For
            ' example, "host" and "in" become "host/in", the listing of "" lists that folder, and
            ' each file is then downloaded by its bare name.
            ftp.Server = Server & "/" & Catalog
            ftp.Port = Port
            ftp.User = UserName
            ftp.Password = Password
            Dim l As List(Of PELLANOR.Ftp.FileInfo)

            l = ftp.ListDirectoryDetails("")

            ' An empty listing skips parsing entirely, so Errors is not cleared and stays as it
            ' was before the call.
            If l.Count > 0 Then
                Dim filenames As New List(Of String)

                'Sorter med eldste fil først.
                l.Sort(Function(x As PELLANOR.Ftp.FileInfo, y As PELLANOR.Ftp.FileInfo) x.CreatedTime.CompareTo(y.CreatedTime))

                For File = 0 To l.Count - 1
                    ' Every plain file in the folder is downloaded, with no name filter.
                    ' Directories are skipped.
                    If Not l(File).IsDirectory Then
                        ' The local name is not made unique. A file with the same name in Path is
                        ' replaced, because StreamWriter(path) creates or truncates the file.
                        Dim FileName As String = IO.Path.Combine(Path, l(File).Name)
                        Dim sw As New System.IO.StreamWriter(FileName)
                        Dim sr As New System.IO.StreamReader(ftp.DownloadFile(l(File).Name))

                        Dim line As String
                        RaiseEvent StatusTextChanged("Laster ned WELROZO fil " & File + 1 & " av " & l.Count & " (" & l(File).Name & ")")
                        Dim bytesRead As Int64 = 0
                        While sr.BaseStream.CanRead AndAlso Not sr.EndOfStream
                            line = sr.ReadLine
                            bytesRead += line.Length + 2
                            sw.WriteLine(line)
                            ' Progress is the counted characters, each line plus 2, divided by the
                            ' size reported in the listing.
                            RaiseEvent StatusTextChanged("Laster ned WELROZO fil " & File + 1 & " av " & l.Count & " ((" & l(File).Name & "). " & (bytesRead / l(File).Size).ToString("p"))
                        End While
                        ftp.CloseStream()
                        sw.Close()
                        ' Local paths are collected so that all files can be parsed together in
                        ' one pass after the downloads.
                        filenames.Add(FileName)
                        ' Each remote file is deleted right after it has been copied, before any
                        ' of them is parsed. If ReadWELROZO(filenames) fails later, the server copies
                        ' are already gone and only the local copies in Path remain.
                        ftp.DeleteFile(l(File).Name)
                    End If
                Next

                ' Parsing runs once over all downloaded files. Problems that
                ' ReadWELROZO(filenames) records in Errors do not throw. Only an exception that
                ' escapes it is turned into one WarningException, such as "Noe gikk galt
                ' (message)", which then leaves the Using block and releases the lock.
                Dim Errormessage As String = String.Empty
                Try
                    ReadWELROZO(filenames)
                Catch ex As Exception
                    Errormessage &= "Noe gikk galt (" & ex.Message & ")"
                End Try
                If Errormessage <> String.Empty Then
                    Throw New WarningException(Errormessage)
                End If
            End If
            ftp = Nothing
            ' Success is returned even when the folder was empty and nothing was imported.
            Return PELLANOR.LockResult.Success
        End Using
    End Function

    ''' <summary>
    ''' Parses one Bestseller XML file, builds or updates one article per parent EAN with its
    ''' variants, saves the articles, and removes created lookup records that nothing refers to. It
    ''' returns False only when the expected root element is missing, and then nothing is created or
    ''' saved. Exceptions from XmlDocument.Load propagate to the caller.
    ''' </summary>
    Private Function ReadBestseller(ByVal Filename As String) As Boolean
        RaiseEvent StatusTextChanged("Leser varer fra XML fil")
        Dim xml As New System.Xml.XmlDocument
        xml.Load(Filename)
        ' XmlNode.Item matches the qualified name, prefix included. A file that uses another
        ' prefix for the same root element is therefore not recognised and returns False.
        Dim a As System.Xml.XmlNode = xml.Item("ns0:SalesPriceCatalogue_Xml_Simple")
        If a Is Nothing Then
            Return False
        Else
            Dim Articles As New PELLANOR.SmartList(Of Article)
            ' Keyed by ArticleNo, so a stored article reached through different EANs is always the
            ' same in-memory object and gathers all its variants.
            Dim dicArticlesInCatalogue As New Dictionary(Of String, Article)
            'EAN liste brukt til å finne ut om vi har fått samme varenr flere ganger og da må lagre
            Dim dicArticlesByEan As New Dictionary(Of String, Article)
            Dim dicSuppliers As New Dictionary(Of Integer, Supplier) 'Alle leverandører merket med "Ikke i bruk"
            Dim dicArticleGroup2 As New Dictionary(Of Integer, ArticleGroup2) 'Varegruppe2
            Dim dicArticleGroup3 As New Dictionary(Of Integer, ArticleGroup3) 'Varegruppe3
            Dim dicManufacturer As New Dictionary(Of Integer, Manufacturer) 'Produsenter
            Dim dicProductLine As New Dictionary(Of Integer, ProductLine) ' Grupper/Produktsaier
            Dim dicVat As New Dictionary(Of Integer, Vat) 'Mvasatser (Brukt av posteringsgrupper)
            Dim dicPostingGroups As New Dictionary(Of Integer, PostingGroup) 'Posteringsgrupper

            Dim IsNew As Boolean
            Dim xn As System.Xml.XmlNode
            Dim iCounter As Integer
            Dim Art As Article
            Dim ean As EanNo
            Dim ColorCode As Integer

            Dim c As Integer = 0
            ' c counts only Item nodes, while the percentage divides by all child nodes. The
            ' percentage therefore stays below 100% when other nodes are present.
            For Each xn In a.ChildNodes
                If xn.Name = "Item" Then
                    c += 1
                    RaiseEvent StatusTextChanged("Vare " & c & " lest (" & (c / a.ChildNodes.Count).ToString("p") & ")")
                    ' Only items whose ItemType is "Variant" are imported, and any other item type
                    ' is skipped. An Item without an ItemType child throws and stops the parse.
                    If xn("ItemType").InnerText = "Variant" Then
                        Art = New Article
                        Dim ParentEan As String = String.Empty
                        If xn("GlobalTradeItemNumberMaster") IsNot Nothing AndAlso xn("GlobalTradeItemNumberMaster").InnerText <> String.Empty Then
                            ParentEan = xn("GlobalTradeItemNumberMaster").InnerText
                        End If
                        ' Lookups run from cheapest to dearest: the parent EAN in memory, then the
                        ' item's own GTIN in memory, then the parent EAN in the database, then the
                        ' GTIN in the database, and finally a new article.
                        If ParentEan <> String.Empty AndAlso dicArticlesByEan.ContainsKey(ParentEan) Then
                            Art = dicArticlesByEan(ParentEan)
                            IsNew = False
                        ElseIf dicArticlesByEan.ContainsKey(xn("GlobalTradeItemNumber").InnerText) Then
                            Art = dicArticlesByEan(xn("GlobalTradeItemNumber").InnerText)
                            IsNew = False
                        Else
                            ean = New EanNo
                            ' Single quotes in the EAN are doubled so the value fits inside the
                            ' quoted literal of the Fetch filter.
                            If Not String.IsNullOrEmpty(ParentEan) AndAlso ean.Fetch("EanNo='" & ParentEan.Replace("'", "''") & "'") Then
                                ' A stored article that is already in memory, because another of
                                ' its EANs led to it, is reused so its changes are not split
                                ' across two objects.
                                If dicArticlesInCatalogue.ContainsKey(ean.Article.ArticleNo) Then
                                    Art = dicArticlesInCatalogue(ean.Article.ArticleNo)
                                    IsNew = False
                                Else
                                    Art = ean.Article
                                    dicArticlesInCatalogue.Add(Art.ArticleNo, Art)
                                    ' All stored EANs of the loaded article are mapped, so later
                                    ' variants with any of those EANs find it without a database
                                    ' call.
                                    For Each e In Art.EanNos
                                        If Not dicArticlesByEan.ContainsKey(e.EanNo) Then
                                            dicArticlesByEan.Add(e.EanNo, Art)
                                        End If
                                    Next
                                    IsNew = True
                                End If
                            Else
                                ' When the parent EAN is unknown, the variant's own GTIN is tried.
                                ' An article found this way is later filed under the parent EAN as
                                ' well.
                                If ean.Fetch("EanNo='" & xn("GlobalTradeItemNumber").InnerText.Replace("'", "''") & "'") Then
                                    If dicArticlesInCatalogue.ContainsKey(ean.Article.ArticleNo) Then
                                        Art = dicArticlesInCatalogue(ean.Article.ArticleNo)
                                        IsNew = False
                                    Else
                                        Art = ean.Article
                                        dicArticlesInCatalogue.Add(Art.ArticleNo, Art)
                                        IsNew = True
                                    End If
                                    If ParentEan <> String.Empty Then
                                        ' The parent EAN is stored on the article itself, so the
                                        ' next import finds the article through the parent EAN in
                                        ' the database.
                                        Art.EanNos.AddNew.EanNo = ParentEan
                                        If Not dicArticlesByEan.ContainsKey(ParentEan) Then
                                            dicArticlesByEan.Add(ParentEan, Art)
                                        End If
                                    End If
                                Else
                                    ' A new article gets ArticleNo "+". The parent EAN is added to
                                    ' its EANs here, while the variant's own GTIN is attached
                                    ' further down, on a SizeColor or on the article.
                                    Art.ArticleNo = "+"
                                    If ParentEan <> String.Empty Then
                                        Art.EanNos.AddNew.EanNo = ParentEan
                                        If Not dicArticlesByEan.ContainsKey(ParentEan) Then
                                            dicArticlesByEan.Add(ParentEan, Art)
                                        End If
                                    End If
                                    If Not dicArticlesByEan.ContainsKey(xn("GlobalTradeItemNumber").InnerText) Then
                                        dicArticlesByEan.Add(xn("GlobalTradeItemNumber").InnerText, Art)
                                    End If
                                    IsNew = True
                                End If
                            End If
                        End If
                        ' New articles, and stored articles whose supplier GLN differs, are moved
                        ' to the fixed supplier GLN. The supplier is created once: after Save, the
                        ' next item's Fetch finds it.
                        If Art.ID = 0 OrElse Art.Supplier.GLN <> "5790000425921" Then
                            If Not Art.Supplier.Fetch("GLN='5790000425921'") Then
                                Art.Supplier.Clear()
                                Art.Supplier.AutoNewNo = True
                                Art.Supplier.Name = "Bestseller A/S"
                                Art.Supplier.MailingAddress = "Fredskovvej"
                                Art.Supplier.MailingZip = "7330"
                                Art.Supplier.MailingCity = "Brande"
                                ' The DK country record is created only when no country with
                                ' Alpha2 "DK" exists. It is saved before the supplier that refers
                                ' to it.
                                If Not Art.Supplier.MailingCountry.Fetch("Alpha2='DK'") Then
                                    Art.Supplier.MailingCountry.Name = "Danmark"
                                    Art.Supplier.MailingCountry.Alpha2 = "DK"
                                    Art.Supplier.MailingCountry.Alpha3 = "DNK"
                                    Art.Supplier.MailingCountry.Numeric = 208
                                    Art.Supplier.MailingCountry.Save()
                                End If
                                Art.Supplier.GLN = 5790000425921
                                Art.Supplier.Telephone = "99423200"
                                Art.Supplier.Email = "BESTSELLER@BESTSELLER.COM"
                                Art.Supplier.Save()
                                ' A supplier created here is remembered for the cleanup pass. It
                                ' is deleted there if no saved article ends up using it.
                                dicSuppliers.Add(Art.Supplier.ID, Art.Supplier)
                            End If
                        End If

                        ' The master item number is preferred as the supplier article number, so
                        ' all variants of one article share it. When the master number is empty,
                        ' the item's own number is used.
                        If xn("ItemNumberMaster").InnerText <> String.Empty Then
                            Art.SupplierArticleNo = xn("ItemNumberMaster").InnerText
                        Else
                            Art.SupplierArticleNo = xn("ItemNumber").InnerText
                        End If
                        Art.Name = xn("ItemName").InnerText
                        If xn("QualityDescription") IsNot Nothing AndAlso xn("QualityDescription").InnerText <> String.Empty Then
                            Art.Description = xn("QualityDescription").InnerText
                        End If
                        If xn("ProductGroupName") IsNot Nothing AndAlso xn("ProductGroupName").InnerText <> String.Empty Then
                            ' A positive numeric group number is the lookup key. When the number
                            ' is missing or not positive, the group is looked up by name instead,
                            ' and a group created that way has no number.
                            If xn("ProductGroupNumber") IsNot Nothing AndAlso Integer.TryParse(xn("ProductGroupNumber").InnerText, iCounter) AndAlso iCounter > 0 Then
                                If Not Art.ArticleGroup2.Fetch("ArticleGroup2No=" & iCounter) Then
                                    Art.ArticleGroup2.Clear()
                                    Art.ArticleGroup2.Name = xn("ProductGroupName").InnerText
                                    Art.ArticleGroup2.ArticleGroup2No = iCounter
                                    Art.ArticleGroup2.Save()
                                    ' A record enters its dictionary only when Fetch fails and it
                                    ' is saved. Because the next item's Fetch then finds it, the
                                    ' Add is never called twice with the same ID.
                                    dicArticleGroup2.Add(Art.ArticleGroup2.ID, Art.ArticleGroup2)
                                End If
                            Else
                                If Not Art.ArticleGroup2.Fetch("Name='" & xn("ProductGroupName").InnerText.Replace("'", "''") & "'") Then
                                    Art.ArticleGroup2.Clear()
                                    Art.ArticleGroup2.Name = xn("ProductGroupName").InnerText
                                    Art.ArticleGroup2.Save()
                                    dicArticleGroup2.Add(Art.ArticleGroup2.ID, Art.ArticleGroup2)
                                End If
                            End If
                        End If
                        If xn("ProductSubGroupName") IsNot Nothing AndAlso xn("ProductSubGroupName").InnerText <> String.Empty Then
                            If xn("ProductSubGroupNumber") IsNot Nothing AndAlso Integer.TryParse(xn("ProductSubGroupNumber").InnerText, iCounter) AndAlso iCounter > 0 Then
                                If Not Art.ArticleGroup3.Fetch("ArticleGroup3No=" & iCounter) Then
                                    Art.ArticleGroup3.Clear()
                                    Art.ArticleGroup3.Name = xn("ProductSubGroupName").InnerText
                                    Art.ArticleGroup3.ArticleGroup3No = iCounter
                                    Art.ArticleGroup3.Save()
                                    dicArticleGroup3.Add(Art.ArticleGroup3.ID, Art.ArticleGroup3)
                                End If
                            Else
                                If Not Art.ArticleGroup3.Fetch("Name='" & xn("ProductSubGroupName").InnerText.Replace("'", "''") & "'") Then
                                    Art.ArticleGroup3.Clear()
                                    Art.ArticleGroup3.Name = xn("ProductSubGroupName").InnerText
                                    Art.ArticleGroup3.Save()
                                    dicArticleGroup3.Add(Art.ArticleGroup3.ID, Art.ArticleGroup3)
                                End If
                            End If
                        End If
                        If xn("BrandName") IsNot Nothing AndAlso xn("BrandName").InnerText <> String.Empty Then
                            ' Manufacturer and product line are looked up by name only, and any
                            ' name not found creates a new record.
                            If Not Art.Manufacturer.Fetch("Name='" & xn("BrandName").InnerText.Replace("'", "''") & "'") Then
                                Art.Manufacturer.Clear()
                                Art.Manufacturer.Name = xn("BrandName").InnerText
                                Art.Manufacturer.Save()
                                dicManufacturer.Add(Art.Manufacturer.ID, Art.Manufacturer)
                            End If
                        End If
                        If xn("SubBrandName") IsNot Nothing AndAlso xn("SubBrandName").InnerText <> String.Empty Then
                            If Not Art.ProductLine.Fetch("Name='" & xn("SubBrandName").InnerText.Replace("'", "''") & "'") Then
                                Art.ProductLine.Clear()
                                Art.ProductLine.Name = xn("SubBrandName").InnerText
                                Art.ProductLine.Save()
                                dicProductLine.Add(Art.ProductLine.ID, Art.ProductLine)
                            End If
                        End If
                        If xn("LocalPriceGrossAmount") IsNot Nothing Then
                            ' Parsing uses the invariant culture with NumberStyles.Any, so
                            ' "1,299.50" reads as 1299.50. The property is passed ByRef, so VB
                            ' writes the result back, and a value that does not parse sets the
                            ' price to 0.
                            Decimal.TryParse(xn("LocalPriceGrossAmount").InnerText, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, Art.PurchasePrice)
                        End If
                        If xn("LocalPriceRetailAmount") IsNot Nothing Then
                            Decimal.TryParse(xn("LocalPriceRetailAmount").InnerText, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, Art.SuggestedPriceWithVat)
                        End If
                        ' Only articles not yet stored get a VAT rate and posting group. Stored
                        ' articles keep their own.
                        If Art.ID = 0 Then
                            Dim mva As New Vat
                            If Not mva.Fetch("Percentage=25") Then
                                Art.PostingGroup.Clear()
                                Art.PostingGroup.Vat1.Percentage = 25
                                Art.PostingGroup.Vat1.Name = "Høy sats"
                                Art.PostingGroup.Vat1.AccountSale = 2700
                                Art.PostingGroup.Vat1.Save()
                                dicVat.Add(Art.PostingGroup.Vat1.ID, Art.PostingGroup.Vat1)
                                Art.PostingGroup.Name = "Fra Bestseller"
                                Art.PostingGroup.VatTax = True
                                Art.PostingGroup.Account = 3000
                                Art.PostingGroup.FreeAccount = 3100
                                Art.PostingGroup.Save()
                                dicPostingGroups.Add(Art.PostingGroup.ID, Art.PostingGroup)
                            ElseIf Not Art.PostingGroup.Fetch("Vattax=1 and Vat1ID=" & mva.ID & " and Vat2ID is null") Then
                                Art.PostingGroup.Clear()
                                Art.PostingGroup.Vat1.ID = mva.ID
                                Art.PostingGroup.VatTax = True
                                Art.PostingGroup.Account = 3000
                                Art.PostingGroup.FreeAccount = 3100
                                Art.PostingGroup.Name = "Fra Bestseller"
                                Art.PostingGroup.Save()
                                dicPostingGroups.Add(Art.PostingGroup.ID, Art.PostingGroup)
                            End If
                            ' UpdateOutPrice is set only for new articles.
                            Art.UpdateOutPrice = True
                        End If

                        Dim SizeName As String = String.Empty
                        If xn("Size") IsNot Nothing AndAlso xn("Size").InnerText <> String.Empty Then
                            SizeName = xn("Size").InnerText
                        End If
                        Dim Color As String = String.Empty
                        ' ColourName takes priority. MainColourName is used only when ColourName
                        ' is missing or empty, and the colour code is taken from the same pair.
                        If xn("ColourName") IsNot Nothing AndAlso xn("ColourName").InnerText <> String.Empty Then
                            Color = xn("ColourName").InnerText
                            If xn("ColourNumber") IsNot Nothing AndAlso xn("ColourNumber").InnerText <> String.Empty Then
                                Integer.TryParse(xn("ColourNumber").InnerText, ColorCode)
                            End If
                        ElseIf xn("MainColourName") IsNot Nothing AndAlso xn("MainColourName").InnerText <> String.Empty Then
                            Color = xn("MainColourName").InnerText
                            If xn("MainColourNumber") IsNot Nothing AndAlso xn("MainColourNumber").InnerText <> String.Empty Then
                                Integer.TryParse(xn("MainColourNumber").InnerText, ColorCode)
                            End If
                        End If
                        ' Items with a size or a colour go through SizeColor rows. Items without
                        ' either attach their GTIN straight to the article.
                        If SizeName <> String.Empty OrElse Color <> String.Empty Then
                            Dim col As New ALTALIOColor
                            If Color <> String.Empty Then
                                ' The colour is matched by name only. The code is stored only when
                                ' a new colour is created.
                                If Not col.Fetch("Name='" & Color.Replace("'", "''") & "'") Then
                                    col.Name = Color
                                    col.Code = ColorCode
                                    col.Save()
                                End If
                            End If

                            Dim s As New Size
                            If SizeName <> String.Empty Then
                                If Not s.Fetch("Name='" & SizeName.Replace("'", "''") & "'") Then
                                    s.Name = SizeName
                                    s.Save()
                                End If
                            End If

                            If col.ID > 0 OrElse s.ID > 0 Then
                                Dim sc As SizeColor = Nothing
                                ' A SizeColor that already holds this GTIN is reused and has its
                                ' size and colour reset, so a variant that moved to another size
                                ' or colour is updated in place.
                                For Each sc2 As SizeColor In Art.SizeColors
                                    For Each e In sc2.EanNos
                                        If e.EanNo = xn("GlobalTradeItemNumber").InnerText Then
                                            sc = sc2
                                            Exit For
                                        End If
                                    Next
                                    If sc IsNot Nothing Then
                                        Exit For
                                    End If
                                Next
                                If sc IsNot Nothing Then
                                    sc.Size.ID = s.ID
                                    sc.Color.ID = col.ID
                                Else
                                    ' Otherwise the row with the same size and colour IDs is
                                    ' reused, and a new row is added only when none matches. For
                                    ' example, sizes S and M in one colour give two rows.
                                    For Each sc2 As SizeColor In Art.SizeColors
                                        If sc2.Size.ID = s.ID AndAlso sc2.Color.ID = col.ID Then
                                            sc = sc2
                                            Exit For
                                        End If
                                    Next
                                    If sc Is Nothing Then
                                        sc = Art.SizeColors.AddNew
                                        sc.Size.ID = s.ID
                                        sc.Color.ID = col.ID
                                    End If

                                    ' The GTIN is added only on this path, where no row held it
                                    ' yet. An EAN that fails IsValid is removed again, which can
                                    ' leave a row without any EAN.
                                    Dim eanNo As EanNo = sc.EanNos.AddNew
                                    eanNo.EanNo = xn("GlobalTradeItemNumber").InnerText
                                    If Not eanNo.IsValid Then
                                        sc.EanNos.Remove(eanNo)
                                    End If
                                End If
                                Art.UseSizeColor = True
                            End If
                        Else
                            ' Without size and colour, the GTIN is added to the article's own EANs
                            ' unless it is already there. An EAN that fails IsValid is discarded.
                            Dim ean_exists As Boolean = False
                            For Each existingEan In Art.EanNos
                                If existingEan.EanNo = xn("GlobalTradeItemNumber").InnerText Then
                                    ean_exists = True
                                    Exit For
                                End If
                            Next
                            If Not ean_exists Then
                                Dim eanNo As EanNo = Art.EanNos.AddNew
                                eanNo.EanNo = xn("GlobalTradeItemNumber").InnerText
                                If Not eanNo.IsValid Then
                                    Art.EanNos.Remove(eanNo)
                                End If
                            End If

                        End If

                        ' IsNew is True only for the item that first brought the article into
                        ' memory, so each article is added to the list at most once.
                        If Art.IsValid Then
                            If IsNew Then
                                Articles.Add(Art)
                            End If
                        End If
                    End If
                End If
            Next

            RaiseEvent StatusTextChanged("Data lest")

            ' Raised after every item has been read and before anything is saved.
            RaiseEvent ImportedArticles(Me, New ImportedArticlesEventArgs(Articles))

            RaiseEvent StatusTextChanged("Lagrer endringer")
            Dim cnt As Integer = 0
            Dim cntCurrent As Integer = 0
            Dim cntTotal As Integer = Articles.Count
            For Each Article In Articles
                cnt += 1
                RaiseEvent StatusTextChanged("Lagrer endringer " & cnt & "/" & cntTotal)
                ' IsValid is checked again because later variants may have changed an article
                ' after it was added to the list.
                If Article.IsValid Then
                    Article.AcceptChanges()
                    ' The records each saved article refers to are dropped from the cleanup
                    ' dictionaries, so only records that no saved article uses remain.
                    If dicSuppliers.ContainsKey(Article.Supplier.ID) Then dicSuppliers.Remove(Article.Supplier.ID)
                    If dicArticleGroup2.ContainsKey(Article.ArticleGroup2.ID) Then dicArticleGroup2.Remove(Article.ArticleGroup2.ID)
                    If dicArticleGroup3.ContainsKey(Article.ArticleGroup3.ID) Then dicArticleGroup3.Remove(Article.ArticleGroup3.ID)
                    If dicManufacturer.ContainsKey(Article.Manufacturer.ID) Then dicManufacturer.Remove(Article.Manufacturer.ID)
                    If dicProductLine.ContainsKey(Article.ProductLine.ID) Then dicProductLine.Remove(Article.ProductLine.ID)
                    If dicVat.ContainsKey(Article.PostingGroup.Vat1.ID) Then dicVat.Remove(Article.PostingGroup.Vat1.ID)
                    If dicPostingGroups.ContainsKey(Article.PostingGroup.ID) Then dicPostingGroups.Remove(Article.PostingGroup.ID)
                    cntCurrent += 1
                End If
            Next
            RaiseEvent StatusTextChanged("Fjerner leverandører på varer som ikke ble importert")
            ' Remaining created records are deleted. Exceptions are swallowed so that one record
            ' that cannot be deleted does not stop the rest. For example, a group created for an
            ' item that ended invalid is removed here.
            For Each Supp In dicSuppliers.Values
                Try
                    Supp.Delete()
                Catch ex As Exception
                End Try
            Next
            RaiseEvent StatusTextChanged("Fjerner varegruppe3 på varer som ikke ble importert")
            For Each VG In dicArticleGroup3.Values
                Try
                    VG.Delete()
                Catch ex As Exception
                End Try
            Next
            RaiseEvent StatusTextChanged("Fjerner varegruppe2 på varer som ikke ble importert")
            For Each VG In dicArticleGroup2.Values
                Try
                    VG.Delete()
                Catch ex As Exception
                End Try
            Next
            RaiseEvent StatusTextChanged("Fjerner produsenter på varer som ikke ble importert")
            For Each Produsent In dicManufacturer.Values
                Try
                    Produsent.Delete()
                Catch ex As Exception
                End Try
            Next
            RaiseEvent StatusTextChanged("Fjerner produktserier på varer som ikke ble importert")
            For Each Produktserie In dicProductLine.Values
                Try
                    Produktserie.Delete()
                Catch ex As Exception
                End Try
            Next
            RaiseEvent StatusTextChanged("Fjerner mvasatser på varer som ikke ble importert")
            For Each Mva In dicVat.Values
                Try
                    Mva.Delete()
                Catch ex As Exception
                End Try
            Next
            RaiseEvent StatusTextChanged("Fjerner hovedgrupper på varer som ikke ble importert")
            For Each Hovedgruppe In dicPostingGroups.Values
                Try
                    Hovedgruppe.Delete()
                Catch ex As Exception
                End Try
            Next
            RaiseEvent StatusTextChanged("Import ferdig")
            ' True tells the download routine that the file was processed and may be deleted on
            ' the server.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Parses a semicolon-separated Kodabas text file line by line into articles, then saves them
    ''' and removes unused created records in the same way as the XML parsers. It has no return
    ''' value. A field that does not convert throws and stops the parse before anything is saved.
    ''' </summary>
    Private Sub ReadKodabas(ByVal FileName As String)
        RaiseEvent StatusTextChanged("Leser varer fra textfil")
        Dim Articles As New PELLANOR.SmartList(Of Article)
        Dim dicArticlesInCatalogue As New Dictionary(Of String, Article)
        Dim dicSuppliers As New Dictionary(Of Integer, Supplier) 'Alle leverandører merket med "Ikke i bruk"
        Dim dicArticleGroup2 As New Dictionary(Of Integer, ArticleGroup2) 'Varegruppe2
        Dim dicArticleGroup3 As New Dictionary(Of Integer, ArticleGroup3) 'Varegruppe3
        Dim dicManufacturer As New Dictionary(Of Integer, Manufacturer) 'Produsenter
        Dim dicProductLine As New Dictionary(Of Integer, ProductLine) ' Grupper/Produktsaier
        Dim dicVat As New Dictionary(Of Integer, Vat) 'Mvasatser (Brukt av posteringsgrupper)
        Dim dicPostingGroups As New Dictionary(Of Integer, PostingGroup) 'Posteringsgrupper

        Dim Art As Article = Nothing
        ' The file is read as code page 1252, the same encoding the download wrote.
        Dim sr As New StreamReader(FileName, System.Text.Encoding.GetEncoding(1252))
        Dim total As Long = sr.BaseStream.Length
        ' An empty file would divide by zero in the progress text, so the total is raised to 1.
        If total = 0 Then total = 1
        Dim cnt As Integer = 0
        Dim bytesRead As Long = 0
        While Not sr.EndOfStream
            cnt += 1
            Dim line As String = sr.ReadLine
            bytesRead += line.Length + 2
            RaiseEvent StatusTextChanged("Linje " & cnt & " lest (" & (bytesRead / total).ToString("p") & ")")

            Dim s() = Split(line, ";")
            ' Only lines with more than 40 fields are used. Shorter lines, such as headers or
            ' blank lines, are skipped without a message.
            If s.Length > 40 Then
                Art = New Article
                Dim IsNew As Boolean
                ' Only record types "F" and "D" in field 7 are imported. For every other line the
                ' new Article is discarded.
                If s(7) = "F" Or s(7) = "D" Then
                    'Finn varen om vi har den fra før
                    If dicArticlesInCatalogue.ContainsKey(s(2)) Then
                        Art = dicArticlesInCatalogue(s(2))
                        IsNew = False
                    Else
                        Dim ean As New EanNo
                        ' A stored article is found by EAN in the database. An EAN that is not
                        ' found yields a new article with ArticleNo "+" and that EAN.
                        If ean.Fetch("EanNo='" & s(2).Replace("'", "''") & "'") Then
                            Art = ean.Article
                        Else
                            Art.ArticleNo = "+"
                            Art.EanNos.AddNew.EanNo = s(2)
                        End If
                        ' All EANs of the article are mapped, so later lines with any of those
                        ' EANs reuse the same object.
                        For Each e In Art.EanNos
                            If Not dicArticlesInCatalogue.ContainsKey(e.EanNo) Then
                                dicArticlesInCatalogue.Add(e.EanNo, Art)
                            End If
                        Next
                        IsNew = True
                    End If
                    ' The supplier is matched by the GLN in field 0. A GLN that is not found
                    ' creates a supplier with a fixed placeholder name and that GLN.
                    If Art.ID = 0 OrElse Art.Supplier.GLN <> s(0) Then
                        If Not Art.Supplier.Fetch("GLN='" & s(0).Replace("'", "''") & "'") Then
                            Art.Supplier.Clear()
                            Art.Supplier.AutoNewNo = True
                            Art.Supplier.Name = "Ny leverandør fra Kodabas"
                            Art.Supplier.GLN = s(0)
                            Art.Supplier.Save()
                            dicSuppliers.Add(Art.Supplier.ID, Art.Supplier)
                        End If
                    End If

                    Art.SupplierArticleNo = s(3)
                    Dim sDecimal As New Decimal
                    ' The size number in field 21 is parsed with the current culture. For example,
                    ' fields "Brand", "Line", "Cream", "250" and "ml" give the name "Brand Line
                    ' Cream 250 ml". A size of 0 or one that does not parse is left out.
                    Decimal.TryParse(s(21), sDecimal)
                    Dim sName As String = s(15)
                    If s(18) <> String.Empty Then sName &= " " & s(18)
                    If s(20) <> String.Empty Then sName &= " " & s(20)
                    If sDecimal > 0 Then sName &= " " & sDecimal.ToString & " " & s(22)
                    If s(23) <> String.Empty Then sName &= " " & s(23)
                    If s(24) <> String.Empty Then sName &= " " & s(24)
                    Art.Name = sName
                    ' The packing count is passed ByRef, so a field 8 that does not parse sets it
                    ' to 0.
                    Integer.TryParse(s(8), Art.PackingCount)
                    ' Group 2 uses the first two characters of field 11 and group 3 uses the whole
                    ' field. For example, "1234" gives group 2 number 12 named "KLF 12" and group
                    ' 3 number 1234 named "KLF 1234". A field shorter than two characters, or one
                    ' that is not numeric, throws.
                    If Not Art.ArticleGroup2.Fetch("ArticleGroup2No=" & CInt(s(11).Substring(0, 2))) Then
                        Art.ArticleGroup2.Clear()
                        Art.ArticleGroup2.Name = "KLF " & s(11).Substring(0, 2)
                        Art.ArticleGroup2.ArticleGroup2No = CInt(s(11).Substring(0, 2))
                        Art.ArticleGroup2.Save()
                        dicArticleGroup2.Add(Art.ArticleGroup2.ID, Art.ArticleGroup2)
                    End If
                    If Not Art.ArticleGroup3.Fetch("ArticleGroup3No=" & CInt(s(11))) Then
                        Art.ArticleGroup3.Clear()
                        Art.ArticleGroup3.Name = "KLF " & s(11)
                        Art.ArticleGroup3.ArticleGroup3No = CInt(s(11))
                        Art.ArticleGroup3.Save()
                        dicArticleGroup3.Add(Art.ArticleGroup3.ID, Art.ArticleGroup3)
                    End If
                    ' The manufacturer number comes from field 14 and must be numeric. The name
                    ' for a new manufacturer comes from field 15.
                    If Not Art.Manufacturer.Fetch("ManufacturerNo=" & CInt(s(14))) Then
                        Art.Manufacturer.Clear()
                        Art.Manufacturer.Name = s(15)
                        Art.Manufacturer.ManufacturerNo = CInt(s(14))
                        Art.Manufacturer.Save()
                        dicManufacturer.Add(Art.Manufacturer.ID, Art.Manufacturer)
                    End If
                    Dim prodNo As Integer = 0
                    Integer.TryParse(s(17), prodNo)
                    ' A product line is set only for a positive number in field 17. Its name comes
                    ' from field 18.
                    If prodNo > 0 AndAlso Not Art.ProductLine.Fetch("ProductLineNo=" & prodNo) Then
                        Art.ProductLine.Clear()
                        Art.ProductLine.Name = s(18)
                        Art.ProductLine.ProductLineNo = prodNo
                        Art.ProductLine.Save()
                        dicProductLine.Add(Art.ProductLine.ID, Art.ProductLine)
                    End If
                    ' CDec uses the current culture and throws on a purchase price it cannot
                    ' convert.
                    Art.PurchasePrice = CDec(s(28))
                    If Art.ID = 0 Then
                        Dim mva As New Vat
                        ' The VAT field has its comma replaced by a dot and is parsed in the
                        ' invariant culture. For example, "25,00" gives the filter
                        ' "Percentage=25.00", whatever the machine's culture.
                        If Not mva.Fetch("Percentage=" & Decimal.Parse(Replace(s(30), ",", "."), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)) Then
                            Art.PostingGroup.Clear()
                            Art.PostingGroup.Vat1.Percentage = CDec(s(30))
                            Art.PostingGroup.Vat1.Name = "Fra Kodabas"
                            Art.PostingGroup.Vat1.AccountSale = 2700
                            Art.PostingGroup.Vat1.Save()
                            dicVat.Add(Art.PostingGroup.Vat1.ID, Art.PostingGroup.Vat1)
                            Art.PostingGroup.Name = "Fra Kodabas"
                            Art.PostingGroup.VatTax = True
                            Art.PostingGroup.Account = 3000
                            Art.PostingGroup.FreeAccount = 3100
                            Art.PostingGroup.Save()
                            dicPostingGroups.Add(Art.PostingGroup.ID, Art.PostingGroup)
                        ElseIf Not Art.PostingGroup.Fetch("Vattax=1 and Vat1ID=" & mva.ID) Then
                            Art.PostingGroup.Clear()
                            Art.PostingGroup.Vat1.ID = mva.ID
                            Art.PostingGroup.VatTax = True
                            Art.PostingGroup.Account = 3000
                            Art.PostingGroup.FreeAccount = 3100
                            Art.PostingGroup.Name = "Fra Kodabas"
                            Art.PostingGroup.Save()
                            dicPostingGroups.Add(Art.PostingGroup.ID, Art.PostingGroup)
                        End If
                    End If
                    ' The suggested price from field 29 becomes the sales price only while
                    ' NetPrice is 0.
                    Decimal.TryParse(s(29), Art.SuggestedPriceWithVat)
                    If Art.NetPrice = 0 Then
                        Art.SalesPrice = Art.SuggestedPriceWithVat
                    End If

                    ' Only articles that are valid and first seen in this file are listed, so each
                    ' article is saved once.
                    If Art.IsValid Then
                        If IsNew Then
                            Articles.Add(Art)
                        End If
                    End If
                End If
            End If
        End While

        RaiseEvent StatusTextChanged("Data lest")
        ' The reader is closed before ImportedArticles is raised and before any saving.
        sr.Close()

        RaiseEvent ImportedArticles(Me, New ImportedArticlesEventArgs(Articles))
        RaiseEvent StatusTextChanged("Lagrer endringer")

        cnt = 0
        Dim cntTotal As Integer = Articles.Count
        For Each Article In Articles
            cnt += 1
            RaiseEvent StatusTextChanged("Lagrer endringer " & cnt & "/" & cntTotal)
            If Article.ID = 0 Then
                ' Articles not yet stored get ArticleNo "+" again just before they are saved.
                Article.ArticleNo = "+"
            End If
            ' There is no IsValid check here. Each listed article passed IsValid when it was
            ' added.
            Article.AcceptChanges()
            If dicSuppliers.ContainsKey(Article.Supplier.ID) Then dicSuppliers.Remove(Article.Supplier.ID)
            If dicArticleGroup2.ContainsKey(Article.ArticleGroup2.ID) Then dicArticleGroup2.Remove(Article.ArticleGroup2.ID)
            If dicArticleGroup3.ContainsKey(Article.ArticleGroup3.ID) Then dicArticleGroup3.Remove(Article.ArticleGroup3.ID)
            If dicManufacturer.ContainsKey(Article.Manufacturer.ID) Then dicManufacturer.Remove(Article.Manufacturer.ID)
            If dicProductLine.ContainsKey(Article.ProductLine.ID) Then dicProductLine.Remove(Article.ProductLine.ID)
            If dicVat.ContainsKey(Article.PostingGroup.Vat1.ID) Then dicVat.Remove(Article.PostingGroup.Vat1.ID)
            If dicPostingGroups.ContainsKey(Article.PostingGroup.ID) Then dicPostingGroups.Remove(Article.PostingGroup.ID)
        Next

        ' Cleanup matches the XML parsers: created records that no saved article refers to are
        ' deleted, and failures are ignored.
        RaiseEvent StatusTextChanged("Fjerner leverandører på varer som ikke ble importert")
        For Each Supp In dicSuppliers.Values
            Try
                Supp.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe3 på varer som ikke ble importert")
        For Each VG In dicArticleGroup3.Values
            Try
                VG.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe2 på varer som ikke ble importert")
        For Each VG In dicArticleGroup2.Values
            Try
                VG.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner produsenter på varer som ikke ble importert")
        For Each Produsent In dicManufacturer.Values
            Try
                Produsent.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner produktserier på varer som ikke ble importert")
        For Each Produktserie In dicProductLine.Values
            Try
                Produktserie.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner mvasatser på varer som ikke ble importert")
        For Each Mva In dicVat.Values
            Try
                Mva.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner hovedgrupper på varer som ikke ble importert")
        For Each Hovedgruppe In dicPostingGroups.Values
            Try
                Hovedgruppe.Delete()
            Catch ex As Exception
            End Try
        Next

        ' The local file is left in place after the import.
        RaiseEvent StatusTextChanged("Import ferdig")
    End Sub

#Region "WELROZO"
    ''' <summary>
    ''' Sort comparer for WELROZO file names. Files whose name without extension starts with "Items"
    ''' sort before all others. Within the same group, the full paths are compared. Both names
    ''' without extension must have at least 5 characters, or Substring throws.
    ''' </summary>
    Private Function compare(ByVal filename1 As String, ByVal filename2 As String) As Integer
        Dim f1 As String = Path.GetFileNameWithoutExtension(filename1)
        Dim f2 As String = Path.GetFileNameWithoutExtension(filename2)
        ' Names are compared on their first five characters. For example, "Items_1" and "Price_2"
        ' differ there, "Items_1" starts with "Items", and so it sorts first with -1.
        If f1.Substring(0, 5) = f2.Substring(0, 5) Then
            Return filename1.CompareTo(filename2)
        Else
            If f1.StartsWith("Items") Then
                If f2.StartsWith("Items") Then
                    Return filename1.CompareTo(filename2)
                Else
                    Return -1
                End If
            Else
                If f2.StartsWith("Items") Then
                    Return 1
                Else
                    Return filename1.CompareTo(filename2)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Imports WELROZO XML files in the order set by compare. Problems with single files or items go
    ''' into Errors instead of stopping the import, and one save and cleanup pass follows after all
    ''' files.
    ''' </summary>
    Private Sub ReadWELROZO(ByVal Filenames As List(Of String))
        Dim Articles As New PELLANOR.SmartList(Of Article)
        Dim dicArticlesInCatalogue As New Dictionary(Of String, Article)
        Dim dicArticlesByEan As New Dictionary(Of String, Article)
        Dim dicSuppliers As New Dictionary(Of Integer, Supplier)
        Dim dicMainGroups As New Dictionary(Of Integer, MainGroup)
        Dim dicArticleGroup2 As New Dictionary(Of Integer, ArticleGroup2)
        Dim dicArticleGroup3 As New Dictionary(Of Integer, ArticleGroup3)
        Dim dicArticleCategory1 As New Dictionary(Of Integer, ArticleCategory1) 'Kommer fra Marketing.Season
        Dim dicArticleCategory2 As New Dictionary(Of Integer, ArticleCategory2) 'Group PERIOD
        Dim dicArticleCategory3 As New Dictionary(Of Integer, ArticleCategory3) 'Group LIFETIME
        Dim dicArticleCategory4 As New Dictionary(Of Integer, ArticleCategory4) 'Kjønn
        Dim dicArticleCategory5 As New Dictionary(Of Integer, ArticleCategory5) 'Aldersgruppe
        Dim dicArticleCategory6 As New Dictionary(Of Integer, ArticleCategory6) 'Group ITEMCATEGORY (SALESBOOK)
        Dim dicArticleCategory7 As New Dictionary(Of Integer, ArticleCategory7) 'LifeStyleID i Marketing (Kun svensk i fila)
        Dim dicArticleCategory8 As New Dictionary(Of Integer, ArticleCategory8) 'Lifestyle i ApparelItem 
        Dim dicArticleCategory9 As New Dictionary(Of Integer, ArticleCategory9) 'Name i Display
        Dim dicArticleCategory10 As New Dictionary(Of Integer, ArticleCategory10) 'Pattern i ApparelItem
        Dim dicArticleCategory11 As New Dictionary(Of Integer, ArticleCategory11) ' Material i apparelItem
        Dim dicArticleCategory12 As New Dictionary(Of Integer, ArticleCategory12) 'Group ECO (SALESBOOK)
        Dim dicArticleCategory13 As New Dictionary(Of Integer, ArticleCategory13) 'Group ARRIVALPERIOD (SALESBOOK)
        Dim dicManufacturer As New Dictionary(Of Integer, Manufacturer)
        Dim dicVat As New Dictionary(Of Integer, Vat)
        Dim dicPostingGroups As New Dictionary(Of Integer, PostingGroup)

        Dim Art As Article = Nothing
        Dim c As Integer = 0
        Dim iCounter As Integer
        Dim ColorCode As Integer

        Errors.Clear()
        ' The caller's list is sorted in place, so item files are parsed before price files. For
        ' example, "Price_1.xml" and "Items_2.xml" are read as Items_2, then Price_1.
        Filenames.Sort(AddressOf compare)
        For Each Filename As String In Filenames
            RaiseEvent StatusTextChanged("Leser varer fra " & Filename)
            ' c restarts for each file, so the progress text is per file.
            c = 0
            Dim xml As New System.Xml.XmlDocument
            Try
                ' A file that cannot be loaded is recorded in Errors and skipped, and the other
                ' files are still parsed.
                xml.Load(Filename)
            Catch ex As Exception
                Errors.Add("Kunne ikke lese inn " & Filename & " (" & ex.Message & ")")
                Continue For
            End Try
            ' Only files whose root is ItemMaintenance or Price are read. Files with any other
            ' root are skipped without an Errors entry.
            If xml.DocumentElement.LocalName = "ItemMaintenance" OrElse xml.DocumentElement.LocalName = "Price" Then
                For Each xn As System.Xml.XmlNode In xml.DocumentElement.ChildNodes
                    Select Case xn.LocalName
                        Case "Item"
                            ' Items with ItemCategory "Stock" are variants of a parent article.
                            ' Every other Item is a parent article, handled in the Else branch
                            ' below.
                            If xn.Attributes("ItemCategory") IsNot Nothing AndAlso xn.Attributes("ItemCategory").Value = "Stock" Then
                                c += 1
                                RaiseEvent StatusTextChanged("Vare " & c & " lest (" & (c / xml.ChildNodes.Count).ToString("p") & ")")
                                ' Nodes with Action "DeleteItem" are skipped. Nothing is deleted
                                ' by this import.
                                If xn.Attributes("Action").Value <> "DeleteItem" Then
                                    ' In the WELROZO import, dicArticlesByEan is keyed by the article
                                    ' number (ItemID/ParentItemID), not by an EAN. A Stock item is
                                    ' a variant and attaches to its parent through ParentItemID.
                                    If Not dicArticlesByEan.TryGetValue(xn("ParentItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, Art) Then
                                        Art = New Article
                                        Art.ArticleNo = xn("ParentItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        ' An ID of 0 after ArticleNo is set is treated as no
                                        ' stored article. A parent created earlier in this run is
                                        ' found in the dictionary before this point, so this check
                                        ' only rejects parents that are unknown both in memory and
                                        ' in storage. Continue For moves to the next node.
                                        If Art.ID = 0 Then
                                            Errors.Add("Fant ikke vare " & Art.ArticleNo & ". Kunne ikke legge til EANnr/farge/størrelse")
                                            Continue For
                                        Else
                                            dicArticlesByEan.Add(Art.ArticleNo, Art)
                                        End If
                                    End If

                                    ' A namespace manager maps the prefix "ns0" to the file's
                                    ' namespace, so the XPath queries below can address its
                                    ' elements.
                                    Dim nsmgr_ As New System.Xml.XmlNamespaceManager(xml.NameTable)
                                    nsmgr_.AddNamespace("ns0", "http://www.nrf-arts.org/IXRetail/namespace/")
                                    Dim SizeCode As String = String.Empty
                                    Dim SizeTableCode As String = String.Empty
                                    ' The size is read from Size/ActualSizeCode, and TableCode is
                                    ' taken only when an ActualSizeCode is present.
                                    If xn("Size", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso xn("Size", "http://www.nrf-arts.org/IXRetail/namespace/")("ActualSizeCode", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso xn("Size", "http://www.nrf-arts.org/IXRetail/namespace/")("ActualSizeCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                        SizeCode = xn("Size", "http://www.nrf-arts.org/IXRetail/namespace/")("ActualSizeCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        If xn("Size", "http://www.nrf-arts.org/IXRetail/namespace/")("TableCode", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing Then
                                            SizeTableCode = xn("Size", "http://www.nrf-arts.org/IXRetail/namespace/")("TableCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        End If
                                    End If
                                    Dim ColorName As String = String.Empty
                                    If xn("Color", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso xn("Color", "http://www.nrf-arts.org/IXRetail/namespace/")("Name", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso xn("Color", "http://www.nrf-arts.org/IXRetail/namespace/")("Name", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                        ColorName = xn("Color", "http://www.nrf-arts.org/IXRetail/namespace/")("Name", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        If xn("Color", "http://www.nrf-arts.org/IXRetail/namespace/")("Code", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso xn("Color", "http://www.nrf-arts.org/IXRetail/namespace/")("Code", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                            Integer.TryParse(xn("Color", "http://www.nrf-arts.org/IXRetail/namespace/")("Code", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, ColorCode)
                                        End If
                                    End If
                                    Dim SizeInfo As String = String.Empty

                                    ' LIFETIME and PERIOD groups found on a variant are stored on
                                    ' its parent article, as ArticleCategory3 and
                                    ' ArticleCategory2.
                                    For Each xAttr As System.Xml.XmlNode In xn.SelectNodes("ns0:Group", nsmgr_)
                                        Dim GroupID As String = xAttr("GroupID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        Select Case GroupID
                                            Case "LIFETIME"
                                                Dim LifetimeName As String = xAttr("TradeItemGroupIdentificationCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                If Not String.IsNullOrEmpty(LifetimeName) Then
                                                    If Not Art.ArticleCategory3.Fetch("Name='" & LifetimeName.Replace("'", "''") & "'") Then
                                                        Art.ArticleCategory3.Clear()
                                                        Art.ArticleCategory3.Name = LifetimeName
                                                        Art.ArticleCategory3.Save()
                                                        dicArticleCategory3.Add(Art.ArticleCategory3.ID, Art.ArticleCategory3)
                                                    End If
                                                End If
                                            Case "PERIOD"
                                                Dim GroupName As String = xAttr("TradeItemGroupIdentificationCode", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                If Not String.IsNullOrEmpty(GroupName) Then
                                                    If Not Art.ArticleCategory2.Fetch("Name='" & GroupName.Replace("'", "''") & "'") Then
                                                        Art.ArticleCategory2.Clear()
                                                        Art.ArticleCategory2.Name = GroupName
                                                        Art.ArticleCategory2.Save()
                                                        dicArticleCategory2.Add(Art.ArticleCategory2.ID, Art.ArticleCategory2)
                                                    End If
                                                End If
                                        End Select
                                    Next

                                    If SizeCode <> String.Empty OrElse ColorName <> String.Empty Then
                                        Dim col As New ALTALIOColor
                                        If ColorName <> String.Empty Then
                                            ' The colour code is part of the lookup only when it
                                            ' is positive. For example, name "Red" with code 12
                                            ' gives "Name='Red' and Code='12'", and code 0 gives a
                                            ' lookup by name alone.
                                            If Not col.Fetch("Name='" & ColorName.Replace("'", "''") & "'" & If(ColorCode > 0, " and Code='" & ColorCode & "'", String.Empty)) Then
                                                col.Name = ColorName
                                                col.Code = ColorCode
                                                col.Save()
                                            End If
                                        End If

                                        Dim s As New Size
                                        If SizeCode <> String.Empty Then
                                            ' The size table code narrows the lookup only when it
                                            ' is not blank, and it is stored on a newly created
                                            ' size.
                                            If Not s.Fetch("Name='" & SizeCode.Replace("'", "''") & "'" & If(String.IsNullOrWhiteSpace(SizeTableCode), String.Empty, " and Code='" & SizeTableCode.Replace("'", "''") & "'")) Then
                                                s.Name = SizeCode
                                                s.Code = SizeTableCode
                                                s.Save()
                                            End If
                                        End If

                                        If col.ID > 0 OrElse s.ID > 0 Then
                                            Dim sc As SizeColor = Nothing
                                            For Each sc2 As SizeColor In Art.SizeColors
                                                For Each e In sc2.EanNos
                                                    ' The variant's ItemID is used as its EAN. A
                                                    ' SizeColor that already holds it is reused and has
                                                    ' its size and colour reset.
                                                    If e.EanNo = xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText Then
                                                        sc = sc2
                                                        Exit For
                                                    End If
                                                Next
                                                If sc IsNot Nothing Then
                                                    Exit For
                                                End If
                                            Next
                                            If sc IsNot Nothing Then
                                                sc.Size.ID = s.ID
                                                sc.Color.ID = col.ID
                                            Else
                                                ' Otherwise the row with the same size and colour
                                                ' IDs is reused, and a new row is added only when
                                                ' none matches. The ItemID is then added as an EAN,
                                                ' and removed again if it fails IsValid.
                                                For Each sc2 As SizeColor In Art.SizeColors
                                                    If sc2.Size.ID = s.ID AndAlso sc2.Color.ID = col.ID Then
                                                        sc = sc2
                                                        Exit For
                                                    End If
                                                Next
                                                If sc Is Nothing Then
                                                    sc = Art.SizeColors.AddNew
                                                    sc.Size.ID = s.ID
                                                    sc.Color.ID = col.ID
                                                End If
                                                Dim eanNo As EanNo = sc.EanNos.AddNew
                                                eanNo.EanNo = xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                If Not eanNo.IsValid Then
                                                    sc.EanNos.Remove(eanNo)
                                                End If
                                            End If
                                            ' SizeInfo is assigned on every SizeColor reached
                                            ' here, whether the row was found or new.
                                            sc.SizeInfo = SizeInfo
                                            Art.UseSizeColor = True
                                        End If
                                    Else

                                        ' Without size and colour, the ItemID becomes one of the
                                        ' parent's own EANs unless it is already there.
                                        Dim ean_exists As Boolean = False
                                        For Each ean In Art.EanNos
                                            If ean.EanNo = xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText Then
                                                ean_exists = True
                                                Exit For
                                            End If
                                        Next
                                        If Not ean_exists Then
                                            Dim eanNo As EanNo = Art.EanNos.AddNew
                                            eanNo.EanNo = xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                            If Not eanNo.IsValid Then
                                                Art.EanNos.Remove(eanNo)
                                            End If
                                        End If
                                    End If

                                    If Art.IsValid Then
                                        ' Contains is used because the same parent is reached by
                                        ' many variants and by price nodes in several files. Each
                                        ' article stays in the list once.
                                        If Not Articles.Contains(Art) Then
                                            Articles.Add(Art)
                                        End If
                                    End If
                                End If
                            Else
                                c += 1
                                RaiseEvent StatusTextChanged("Vare " & c & " lest (" & (c / xml.ChildNodes.Count).ToString("p") & ")")
                                If xn.Attributes("Action").Value <> "DeleteItem" Then
                                    ' A parent not yet in memory is created with ItemID as
                                    ' ArticleNo and added to the dictionary at once, so later
                                    ' Stock and PriceMessage nodes in this run find it.
                                    If Not dicArticlesByEan.TryGetValue(xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, Art) Then
                                        Art = New Article
                                        Art.ArticleNo = xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                        dicArticlesByEan.Add(Art.ArticleNo, Art)
                                    End If
                                    ' New articles, and stored articles with another supplier GLN,
                                    ' get the fixed supplier GLN. The supplier is created once and
                                    ' found by Fetch afterwards.
                                    If Art.ID = 0 OrElse Art.Supplier.GLN <> "1234567890123" Then
                                        If Not Art.Supplier.Fetch("GLN='1234567890123'") Then
                                            Art.Supplier.Clear()
                                            Art.Supplier.AutoNewNo = True
                                            Art.Supplier.Name = "Polarn O. Pyret AB"
                                            Art.Supplier.MailingAddress = "Box 16142"
                                            Art.Supplier.MailingZip = "103 23"
                                            Art.Supplier.MailingCity = "Stockholm"
                                            If Not Art.Supplier.MailingCountry.Fetch("Alpha2='SE'") Then
                                                Art.Supplier.MailingCountry.Name = "Sweden"
                                                Art.Supplier.MailingCountry.Alpha2 = "SE"
                                                Art.Supplier.MailingCountry.Alpha3 = "SWE"
                                                Art.Supplier.MailingCountry.Numeric = 752
                                                Art.Supplier.MailingCountry.Save()
                                            End If
                                            Art.Supplier.GLN = 1234567890123
                                            Art.Supplier.Telephone = "08-410 522 10"
                                            Art.Supplier.Email = "kundtjanst@polarnopyret.welrozo.se"
                                            Art.Supplier.Save()
                                            dicSuppliers.Add(Art.Supplier.ID, Art.Supplier)
                                        End If
                                    End If
                                    ' The supplier article number is the WELROZO ItemID itself.
                                    Art.SupplierArticleNo = Art.ArticleNo
                                    Art.Name = xn("Name", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                    If xn("Handling", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing Then
                                        ' Info3 is rebuilt from scratch whenever Handling is
                                        ' present. Each instruction contributes the part after its
                                        ' first ";" followed by a line break. For example,
                                        ' "12;Wash at 40" adds "Wash at 40".
                                        Art.Info3 = String.Empty
                                        For Each xHandling As System.Xml.XmlNode In xn("Handling", "http://www.nrf-arts.org/IXRetail/namespace/").ChildNodes
                                            If xHandling.LocalName = "HandlingInstructionsCode" Then
                                                Art.Info3 &= xHandling.InnerText.Split(";"c)(1) & vbCrLf
                                            End If
                                        Next
                                    End If

                                    Dim nsmgr_ As New System.Xml.XmlNamespaceManager(xml.NameTable)
                                    nsmgr_.AddNamespace("ns0", "http://www.nrf-arts.org/IXRetail/namespace/")
                                    For Each xHierarchy As System.Xml.XmlNode In xn.SelectNodes("ns0:MerchandiseHierarchy", nsmgr_)
                                        If xHierarchy.InnerText <> String.Empty AndAlso xHierarchy.Attributes("Level") IsNot Nothing Then
                                            ' An ID that does not parse resets iCounter to 0, so
                                            ' the level is looked up by name instead of by number.
                                            If xHierarchy.Attributes("ID") IsNot Nothing AndAlso Not Integer.TryParse(xHierarchy.Attributes("ID").Value, iCounter) Then
                                                iCounter = 0
                                            End If
                                            ' Category maps to MainGroup, Group to ArticleGroup2
                                            ' and SubGroup to ArticleGroup3. Within each level, a
                                            ' positive ID is the key and the name is the fallback.
                                            Select Case xHierarchy.Attributes("Level").Value
                                                Case "Category"
                                                    If iCounter > 0 Then
                                                        If Not Art.MainGroup.Fetch("MainGroupNo=" & iCounter) Then
                                                            Art.MainGroup.Clear()
                                                            Art.MainGroup.Name = xHierarchy.InnerText
                                                            Art.MainGroup.MainGroupNo = iCounter
                                                            Art.MainGroup.Save()
                                                            dicMainGroups.Add(Art.MainGroup.ID, Art.MainGroup)
                                                        End If
                                                    Else
                                                        If Not Art.MainGroup.Fetch("Name='" & xHierarchy.InnerText.Replace("'", "''") & "'") Then
                                                            Art.MainGroup.Clear()
                                                            Art.MainGroup.Name = xHierarchy.InnerText
                                                            Art.MainGroup.Save()
                                                            dicMainGroups.Add(Art.MainGroup.ID, Art.MainGroup)
                                                        End If
                                                    End If
                                                Case "Group"
                                                    If iCounter > 0 Then
                                                        If Not Art.ArticleGroup2.Fetch("ArticleGroup2No=" & iCounter) Then
                                                            Art.ArticleGroup2.Clear()
                                                            Art.ArticleGroup2.Name = xHierarchy.InnerText
                                                            Art.ArticleGroup2.ArticleGroup2No = iCounter
                                                            Art.ArticleGroup2.Save()
                                                            dicArticleGroup2.Add(Art.ArticleGroup2.ID, Art.ArticleGroup2)
                                                        End If
                                                    Else
                                                        If Not Art.ArticleGroup2.Fetch("Name='" & xHierarchy.InnerText.Replace("'", "''") & "'") Then
                                                            Art.ArticleGroup2.Clear()
                                                            Art.ArticleGroup2.Name = xHierarchy.InnerText
                                                            Art.ArticleGroup2.Save()
                                                            dicArticleGroup2.Add(Art.ArticleGroup2.ID, Art.ArticleGroup2)
                                                        End If
                                                    End If
                                                Case "SubGroup"
                                                    If iCounter > 0 Then
                                                        If Not Art.ArticleGroup3.Fetch("ArticleGroup3No=" & iCounter) Then
                                                            Art.ArticleGroup3.Clear()
                                                            Art.ArticleGroup3.Name = xHierarchy.InnerText
                                                            Art.ArticleGroup3.ArticleGroup3No = iCounter
                                                            Art.ArticleGroup3.Save()
                                                            dicArticleGroup3.Add(Art.ArticleGroup3.ID, Art.ArticleGroup3)
                                                        End If
                                                    Else
                                                        If Not Art.ArticleGroup3.Fetch("Name='" & xHierarchy.InnerText.Replace("'", "''") & "'") Then
                                                            Art.ArticleGroup3.Clear()
                                                            Art.ArticleGroup3.Name = xHierarchy.InnerText
                                                            Art.ArticleGroup3.Save()
                                                            dicArticleGroup3.Add(Art.ArticleGroup3.ID, Art.ArticleGroup3)
                                                        End If
                                                    End If
                                            End Select
                                        End If
                                    Next

                                    If xn("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/") IsNot Nothing AndAlso xn("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText <> String.Empty Then
                                        If Not Art.Manufacturer.Fetch("Name='" & xn("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText.Replace("'", "''") & "'") Then
                                            Art.Manufacturer.Clear()
                                            Art.Manufacturer.Name = xn("BrandOwner", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                            Art.Manufacturer.Save()
                                            dicManufacturer.Add(Art.Manufacturer.ID, Art.Manufacturer)
                                        End If
                                    End If

                                    Dim xSeason As System.Xml.XmlNode = xn.SelectSingleNode("ns0:Marketing/ns0:Season", nsmgr_)
                                    If xSeason IsNot Nothing Then
                                        ' Only the text before the first ";" is used as the season
                                        ' name.
                                        Dim Season As String = xSeason.InnerText.Split(";"c)(0)
                                        If Not String.IsNullOrEmpty(Season) AndAlso Not Art.ArticleCategory1.Fetch("Name='" & Season.Replace("'", "''") & "'") Then
                                            Art.ArticleCategory1.Clear()
                                            Art.ArticleCategory1.Name = Season
                                            Art.ArticleCategory1.Save()
                                            dicArticleCategory1.Add(Art.ArticleCategory1.ID, Art.ArticleCategory1)
                                        End If
                                    End If

                                    Dim xGender As System.Xml.XmlNode = xn.SelectSingleNode("ns0:Marketing/ns0:Gender", nsmgr_)
                                    If xGender IsNot Nothing Then
                                        Dim GenderParts() As String = xGender.InnerText.Split(";"c)
                                        Dim Gender As String
                                        ' Gender, age group, lifestyle ID and material use the
                                        ' second ";" field when there is one, and otherwise the
                                        ' whole text. For example, "F;Female" gives "Female", and
                                        ' "Female" stays "Female".
                                        If GenderParts.Length > 1 Then
                                            Gender = GenderParts(1)
                                        Else
                                            Gender = GenderParts(0)
                                        End If
                                        If Not String.IsNullOrEmpty(Gender) AndAlso Not Art.ArticleCategory4.Fetch("Name='" & Gender.Replace("'", "''") & "'") Then
                                            Art.ArticleCategory4.Clear()
                                            Art.ArticleCategory4.Name = Gender
                                            Art.ArticleCategory4.Save()
                                            dicArticleCategory4.Add(Art.ArticleCategory4.ID, Art.ArticleCategory4)
                                        End If
                                    End If

                                    Dim xAgeGroup As System.Xml.XmlNode = xn.SelectSingleNode("ns0:Marketing/ns0:AgeGroup", nsmgr_)
                                    If xAgeGroup IsNot Nothing Then
                                        Dim AgeGroupParts() As String = xAgeGroup.InnerText.Split(";"c)
                                        Dim AgeGroup As String
                                        If AgeGroupParts.Length > 1 Then
                                            AgeGroup = AgeGroupParts(1)
                                        Else
                                            AgeGroup = AgeGroupParts(0)
                                        End If
                                        If Not String.IsNullOrEmpty(AgeGroup) AndAlso Not Art.ArticleCategory5.Fetch("Name='" & AgeGroup.Replace("'", "''") & "'") Then
                                            Art.ArticleCategory5.Clear()
                                            Art.ArticleCategory5.Name = AgeGroup
                                            Art.ArticleCategory5.Save()
                                            dicArticleCategory5.Add(Art.ArticleCategory5.ID, Art.ArticleCategory5)
                                        End If
                                    End If

                                    Dim xLifestyleID As System.Xml.XmlNode = xn.SelectSingleNode("ns0:Marketing/ns0:LifestyleID", nsmgr_)
                                    If xLifestyleID IsNot Nothing Then
                                        Dim LifestyleIDParts() As String = xLifestyleID.InnerText.Split(";"c)
                                        Dim LifestyleID As String
                                        If LifestyleIDParts.Length > 1 Then
                                            LifestyleID = LifestyleIDParts(1)
                                        Else
                                            LifestyleID = LifestyleIDParts(0)
                                        End If
                                        If Not String.IsNullOrEmpty(LifestyleID) AndAlso Not Art.ArticleCategory7.Fetch("Name='" & LifestyleID.Replace("'", "''") & "'") Then
                                            Art.ArticleCategory7.Clear()
                                            Art.ArticleCategory7.Name = LifestyleID
                                            Art.ArticleCategory7.Save()
                                            dicArticleCategory7.Add(Art.ArticleCategory7.ID, Art.ArticleCategory7)
                                        End If
                                    End If

                                    Dim xPattern As System.Xml.XmlNode = xn.SelectSingleNode("ns0:ApparelItem/ns0:Pattern", nsmgr_)
                                    ' Pattern, lifestyle and display name use the whole element
                                    ' text, and an empty text sets nothing.
                                    If xPattern IsNot Nothing AndAlso Not String.IsNullOrEmpty(xPattern.InnerText) AndAlso Not Art.ArticleCategory10.Fetch("Name='" & xPattern.InnerText.Replace("'", "''") & "'") Then
                                        Art.ArticleCategory10.Clear()
                                        Art.ArticleCategory10.Name = xPattern.InnerText
                                        Art.ArticleCategory10.Save()
                                        dicArticleCategory10.Add(Art.ArticleCategory10.ID, Art.ArticleCategory10)
                                    End If

                                    Dim xLifestyle As System.Xml.XmlNode = xn.SelectSingleNode("ns0:ApparelItem/ns0:Lifestyle", nsmgr_)
                                    If xLifestyle IsNot Nothing AndAlso Not String.IsNullOrEmpty(xLifestyle.InnerText) AndAlso Not Art.ArticleCategory8.Fetch("Name='" & xLifestyle.InnerText.Replace("'", "''") & "'") Then
                                        Art.ArticleCategory8.Clear()
                                        Art.ArticleCategory8.Name = xLifestyle.InnerText
                                        Art.ArticleCategory8.Save()
                                        dicArticleCategory8.Add(Art.ArticleCategory8.ID, Art.ArticleCategory8)
                                    End If

                                    Dim xMaterial As System.Xml.XmlNode = xn.SelectSingleNode("ns0:ApparelItem/ns0:Material", nsmgr_)
                                    If xMaterial IsNot Nothing Then
                                        Dim MaterialParts() As String = xMaterial.InnerText.Split(";"c)
                                        Dim Material As String
                                        If MaterialParts.Length > 1 Then
                                            Material = MaterialParts(1)
                                        Else
                                            Material = MaterialParts(0)
                                        End If
                                        If Not String.IsNullOrEmpty(Material) AndAlso Not Art.ArticleCategory11.Fetch("Name='" & Material.Replace("'", "''") & "'") Then
                                            Art.ArticleCategory11.Clear()
                                            Art.ArticleCategory11.Name = Material
                                            Art.ArticleCategory11.Save()
                                            dicArticleCategory11.Add(Art.ArticleCategory11.ID, Art.ArticleCategory11)
                                        End If
                                    End If

                                    Dim xDisplayName As System.Xml.XmlNode = xn.SelectSingleNode("ns0:Display/ns0:Name", nsmgr_)
                                    If xDisplayName IsNot Nothing AndAlso Not String.IsNullOrEmpty(xDisplayName.InnerText) AndAlso Not Art.ArticleCategory9.Fetch("Name='" & xDisplayName.InnerText.Replace("'", "''") & "'") Then
                                        Art.ArticleCategory9.Clear()
                                        Art.ArticleCategory9.Name = xDisplayName.InnerText
                                        Art.ArticleCategory9.Save()
                                        dicArticleCategory9.Add(Art.ArticleCategory9.ID, Art.ArticleCategory9)
                                    End If

                                    Dim xDescription As System.Xml.XmlNode = xn.SelectSingleNode("ns0:Display/ns0:TradeItemDescription", nsmgr_)
                                    If xDescription IsNot Nothing Then
                                        ' The trade item description replaces Info1, with
                                        ' surrounding spaces trimmed, whenever the element is
                                        ' present.
                                        Art.Info1 = xDescription.InnerText.Trim
                                    End If

                                    ' ECO, ARRIVALPERIOD and ITEMCATEGORY are used only with
                                    ' GroupType SALESBOOK, COMPOSITION only with WELROZO and REGION
                                    ' only with FOREIGNTRADE. All of them read
                                    ' TradeItemGroupIdentificationDescription.
                                    For Each xGroup As System.Xml.XmlNode In xn.SelectNodes("ns0:Group", nsmgr_)
                                        Select Case xGroup("GroupID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                            Case "ECO"
                                                If xGroup("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "SALESBOOK" Then
                                                    Dim EcoName As String = xGroup("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                    If Not String.IsNullOrEmpty(EcoName) AndAlso Not Art.ArticleCategory12.Fetch("Name='" & EcoName.Replace("'", "''") & "'") Then
                                                        Art.ArticleCategory12.Clear()
                                                        Art.ArticleCategory12.Name = EcoName
                                                        Art.ArticleCategory12.Save()
                                                        dicArticleCategory12.Add(Art.ArticleCategory12.ID, Art.ArticleCategory12)
                                                    End If
                                                End If
                                            Case "COMPOSITION"
                                                If xGroup("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "WELROZO" Then
                                                    Art.Info2 = xGroup("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                End If
                                            Case "REGION"
                                                If xGroup("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "FOREIGNTRADE" Then
                                                    Art.NobbNo = xGroup("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                End If
                                            Case "ARRIVALPERIOD"
                                                If xGroup("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "SALESBOOK" Then
                                                    Dim ArrivalPeriod As String = xGroup("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                    If Not String.IsNullOrEmpty(ArrivalPeriod) AndAlso Not Art.ArticleCategory13.Fetch("Name='" & ArrivalPeriod.Replace("'", "''") & "'") Then
                                                        Art.ArticleCategory13.Clear()
                                                        Art.ArticleCategory13.Name = ArrivalPeriod
                                                        Art.ArticleCategory13.Save()
                                                        dicArticleCategory13.Add(Art.ArticleCategory13.ID, Art.ArticleCategory13)
                                                    End If
                                                End If
                                            Case "ITEMCATEGORY"
                                                If xGroup("GroupType", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText = "SALESBOOK" Then
                                                    Dim ItemCategory As String = xGroup("TradeItemGroupIdentificationDescription", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                                    If Not String.IsNullOrEmpty(ItemCategory) AndAlso Not Art.ArticleCategory6.Fetch("Name='" & ItemCategory.Replace("'", "''") & "'") Then
                                                        Art.ArticleCategory6.Clear()
                                                        Art.ArticleCategory6.Name = ItemCategory
                                                        Art.ArticleCategory6.Save()
                                                        dicArticleCategory6.Add(Art.ArticleCategory6.ID, Art.ArticleCategory6)
                                                    End If
                                                End If
                                        End Select
                                    Next

                                    ' Only articles not yet stored get a VAT rate, a posting
                                    ' group, UpdateOutPrice and VisibleOnWeb. Stored articles keep
                                    ' their settings.
                                    If Art.ID = 0 Then
                                        Dim mva As New Vat
                                        If Not mva.Fetch("Percentage=25") Then
                                            Art.PostingGroup.Clear()
                                            Art.PostingGroup.Vat1.Percentage = 25
                                            Art.PostingGroup.Vat1.Name = "Høy sats"
                                            Art.PostingGroup.Vat1.AccountSale = 2700
                                            Art.PostingGroup.Vat1.Save()
                                            dicVat.Add(Art.PostingGroup.Vat1.ID, Art.PostingGroup.Vat1)
                                            Art.PostingGroup.Name = "Autoopprettet"
                                            Art.PostingGroup.VatTax = True
                                            Art.PostingGroup.Account = 3000
                                            Art.PostingGroup.FreeAccount = 3100
                                            Art.PostingGroup.Save()
                                            dicPostingGroups.Add(Art.PostingGroup.ID, Art.PostingGroup)
                                        ElseIf Not Art.PostingGroup.Fetch("Vattax=1 and Vat1ID=" & mva.ID) Then
                                            Art.PostingGroup.Clear()
                                            Art.PostingGroup.Vat1.ID = mva.ID
                                            Art.PostingGroup.VatTax = True
                                            Art.PostingGroup.Account = 3000
                                            Art.PostingGroup.FreeAccount = 3100
                                            Art.PostingGroup.Name = "Autoopprettet"
                                            Art.PostingGroup.Save()
                                            dicPostingGroups.Add(Art.PostingGroup.ID, Art.PostingGroup)
                                        End If
                                        Art.UpdateOutPrice = True
                                        Art.VisibleOnWeb = True
                                    End If

                                    If Art.IsValid Then
                                        If Not Articles.Contains(Art) Then
                                            Articles.Add(Art)
                                        End If
                                    End If
                                End If
                            End If

                        ' A price node updates an article that is already in memory or in storage.
                        ' An unknown ItemID is recorded in Errors and the node is skipped.
                        Case "PriceMessage"
                            c += 1
                            RaiseEvent StatusTextChanged("Vare " & c & " lest (" & (c / xml.ChildNodes.Count).ToString("p") & ")")
                            If Not dicArticlesByEan.TryGetValue(xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText, Art) Then
                                Art = New Article
                                Art.ArticleNo = xn("ItemID", "http://www.nrf-arts.org/IXRetail/namespace/").InnerText
                                If Art.ID = 0 Then
                                    Errors.Add("Fant ikke vare " & Art.ArticleNo & ". Kunne ikke legge oppdatere priser")
                                    Continue For
                                Else
                                    dicArticlesByEan.Add(Art.ArticleNo, Art)
                                End If
                            End If

                            Dim nsmgr_ As New System.Xml.XmlNamespaceManager(xml.NameTable)
                            nsmgr_.AddNamespace("ns0", "http://www.nrf-arts.org/IXRetail/namespace/")
                            ' Only the NOK price of type RegularSalesUnitPrice and the SEK price
                            ' of type WELROZOPurchasePriceNorway are read. Any other CurrentPrice
                            ' entries are ignored.
                            Dim xNOK As System.Xml.XmlNode = xn.SelectSingleNode("ns0:CurrentPrice[@Currency='NOK' and @ValueTypeCode='RegularSalesUnitPrice']", nsmgr_)
                            Dim xSEK As System.Xml.XmlNode = xn.SelectSingleNode("ns0:CurrentPrice[@Currency='SEK' and @ValueTypeCode='WELROZOPurchasePriceNorway']", nsmgr_)

                            If xNOK IsNot Nothing Then
                                ' The price is parsed in the invariant culture, so "499.00" reads
                                ' as 499.00. The sales price is set equal to the suggested price.
                                ' A price that does not parse writes 0 through the ByRef property.
                                Decimal.TryParse(xNOK.InnerText, System.Globalization.NumberStyles.Number, System.Globalization.NumberFormatInfo.InvariantInfo, Art.SuggestedPriceWithVat)
                                Art.SalesPrice = Art.SuggestedPriceWithVat
                            End If
                            If xSEK IsNot Nothing Then
                                ' The SEK currency is looked up when the article has another
                                ' currency, and created with fixed values when none exists. It is
                                ' saved only if it passes IsValid.
                                If Art.Currency.ISO.ToUpper <> "SEK" AndAlso Not Art.Currency.Fetch("ISO='SEK'") Then
                                    Art.Currency.Clear()
                                    Art.Currency.ISO = "SEK"
                                    Art.Currency.ExchangeRate = 85
                                    Art.Currency.ExchangeUnit = 100
                                    Art.Currency.Name = "Svenske kr"
                                    Art.Currency.SmallestDenomination = 0.5D
                                    If Art.Currency.IsValid Then
                                        Art.Currency.Save()
                                    End If
                                End If
                                ' The SEK value becomes the article's purchase price in its
                                ' currency, using the same parse rules as the NOK price.
                                Decimal.TryParse(xSEK.InnerText, System.Globalization.NumberStyles.Number, System.Globalization.NumberFormatInfo.InvariantInfo, Art.CurrencyPurchasePrice)
                            End If
                            If Art.IsValid Then
                                If Not Articles.Contains(Art) Then
                                    Articles.Add(Art)
                                End If
                            End If

                    End Select
                Next
            End If

        Next

        RaiseEvent StatusTextChanged("Data lest")

        ' Raised once for all files together, after every file has been read and before anything
        ' is saved.
        RaiseEvent ImportedArticles(Me, New ImportedArticlesEventArgs(Articles))

        RaiseEvent StatusTextChanged("Lagrer endringer")
        Dim cnt As Integer = 0
        Dim cntCurrent As Integer = 0
        Dim cntTotal As Integer = Articles.Count
        For Each Article In Articles
            cnt += 1
            RaiseEvent StatusTextChanged("Lagrer endringer " & cnt & "/" & cntTotal)
            ' Saving and the dropping of referenced records work as in the other parsers. Main
            ' groups are included because this import also creates MainGroup records.
            If Article.IsValid Then
                Article.AcceptChanges()
                If dicSuppliers.ContainsKey(Article.Supplier.ID) Then dicSuppliers.Remove(Article.Supplier.ID)
                If dicMainGroups.ContainsKey(Article.MainGroup.ID) Then dicMainGroups.Remove(Article.MainGroup.ID)
                If dicArticleGroup2.ContainsKey(Article.ArticleGroup2.ID) Then dicArticleGroup2.Remove(Article.ArticleGroup2.ID)
                If dicArticleGroup3.ContainsKey(Article.ArticleGroup3.ID) Then dicArticleGroup3.Remove(Article.ArticleGroup3.ID)
                If dicManufacturer.ContainsKey(Article.Manufacturer.ID) Then dicManufacturer.Remove(Article.Manufacturer.ID)
                If dicVat.ContainsKey(Article.PostingGroup.Vat1.ID) Then dicVat.Remove(Article.PostingGroup.Vat1.ID)
                If dicPostingGroups.ContainsKey(Article.PostingGroup.ID) Then dicPostingGroups.Remove(Article.PostingGroup.ID)
                cntCurrent += 1
            End If
        Next

        ' Created records that no saved article refers to are deleted, failures are ignored, and
        ' the main groups are removed after groups 3 and 2.
        RaiseEvent StatusTextChanged("Fjerner leverandører på varer som ikke ble importert")
        For Each Supp In dicSuppliers.Values
            Try
                Supp.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe3 på varer som ikke ble importert")
        For Each VG3 In dicArticleGroup3.Values
            Try
                VG3.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe2 på varer som ikke ble importert")
        For Each VG2 In dicArticleGroup2.Values
            Try
                VG2.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner varegruppe1 på varer som ikke ble importert")
        For Each VG1 In dicMainGroups.Values
            Try
                VG1.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner produsenter på varer som ikke ble importert")
        For Each Produsent In dicManufacturer.Values
            Try
                Produsent.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner mvasatser på varer som ikke ble importert")
        For Each Mva In dicVat.Values
            Try
                Mva.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Fjerner hovedgrupper på varer som ikke ble importert")
        For Each Hovedgruppe In dicPostingGroups.Values
            Try
                Hovedgruppe.Delete()
            Catch ex As Exception
            End Try
        Next
        RaiseEvent StatusTextChanged("Import ferdig")
    End Sub
#End Region
End Class
