' Stores one supplier's EDI settings as a row in SupplierEdis and provides shared routines that
' move order data between this program and supplier file servers. An instance loads through
' FetchMe, saves through SaveMe and deletes through DeleteMe, all on the base class connection
' SqlCon. The public shared entry points ReadPackingList, ImportPurchaseOrders and
' SendPurchaseOrder choose a private routine from an EdiFormatEnum value. Read routines find files
' on FTP or SFTP by a packing list number and parse them into PackingListLine objects; the two
' fixed-width formats also create or reprice articles as they parse. ImportPurchaseOrdersAsync
' runs the order import for the stored settings on a background worker and mails any messages it
' collects to the administrator.
Imports System.Net
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO
Imports PELLANOR

<ALTALIOClassAttribute("Supplier,EdiType,EdiFormat,Address,UserName,Password", "Supplier", "EDI oppsett lev.", "Edi oppsett lev.")> _
Public Class SupplierEdi
    Inherits ObjectBase

#Region "Variables"
    ''' <summary>
    ''' Key of the linked supplier as read from the database. The Supplier property uses it to build
    ''' mSupplier on first access, and SaveMe passes it alongside mSupplier when writing the
    ''' SupplierId column.
    ''' </summary>
    Private mSupplierId As Integer
    ''' <summary>
    ''' Stays Nothing until the Supplier property is first read. From then on it carries an
    ''' IdChanged handler, so changes to the linked supplier mark this record as modified.
    ''' </summary>
    Private mSupplier As Supplier
    ''' <summary>
    ''' Stored in SupplierEdis as an integer. FetchMe casts the column back to the enum and, like
    ''' ClearMe, falls back to SendPurchaseOrder when the column is null.
    ''' </summary>
    Private mEdiType As EdiTypeEnum
    ''' <summary>
    ''' Selects which shared read, import or send routine handles this supplier. A null column loads
    ''' as Stadion, which is also the ClearMe default.
    ''' </summary>
    Private mEdiFormat As EdiFormatEnum
    ''' <summary>
    ''' Passed on as the FTPServer argument. Some routines parse it as a URI with an ftp or sftp
    ''' scheme; others give it unchanged to PELLANOR.Ftp as a server name.
    ''' </summary>
    Private mAddress As String
    Private mUserName As String
    ''' <summary>
    ''' Held and saved as entered, through the same parameterised statement as the other columns.
    ''' </summary>
    Private mPassword As String

    ''' <summary>
    ''' Appended to the WarningException that SaveMe throws when IsValid is false.
    ''' </summary>
    Private mError As String
#End Region

#Region "Constructors"
    'Constructors
    Public Sub New()
        MyBase.New()
        Init()
    End Sub
    ''' <summary>
    ''' Loads the row with the given key. With an Id of zero or less no fetch is made, and the
    ''' object stays in its Init state.
    ''' </summary>
    Public Sub New(ByVal Id As Integer)
        MyBase.New()
        Init()
        ' The filter is built from mSqlId, which InitMe sets to SupplierEdiId, so Init must run
        ' before Fetch. For example, Id 5 gives the filter SupplierEdiId=5.
        If Id > 0 Then Fetch(mSqlId & "=" & Id)
    End Sub
#End Region

#Region "Properties"
    'Properties
    <ALTALIOAttribute(PropertyType.SmoObject, "", 150, "Leverandør")> _
    Public ReadOnly Property Supplier() As Supplier
        Get
            ' Creates the Supplier from mSupplierId on first use. It subscribes to IdChanged so
            ' that pointing the supplier at another row flags this record as changed.
            If mSupplier Is Nothing Then
                mSupplier = New Supplier(mSupplierId)
                AddHandler mSupplier.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return mSupplier
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SmoString, "", 120, "EDItype")> _
    Public Property EdiType() As EdiTypeEnum
        Get
            Return mEdiType
        End Get
        Set(ByVal value As EdiTypeEnum)
            ' ChangeProperty decides whether the stored value really changed. Assigning the
            ' current value therefore raises no notification and does not mark the object as
            ' modified. The other setters below follow the same pattern.
            If ChangeProperty(mEdiType, value) Then OnPropertyChange("EdiType")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SmoString, "", 120, "EDIformat")> _
    Public Property EdiFormat() As EdiFormatEnum
        Get
            Return mEdiFormat
        End Get
        Set(ByVal value As EdiFormatEnum)
            If ChangeProperty(mEdiFormat, value) Then OnPropertyChange("EdiFormat")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SmoString, "", 150, "Adresse")> _
    Public Property Address() As String
        Get
            Return mAddress
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mAddress, value) Then OnPropertyChange("Address")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SmoString, "", 100, "Brukernavn")> _
    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mUserName, value) Then OnPropertyChange("UserName")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SmoString, "{password}", 100, "Passord")> _
    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mPassword, value) Then OnPropertyChange("Password")
        End Set
    End Property
#End Region

#Region "Subs"
    'Subs
    Protected Overrides Sub ClearMe()
        ' Resets to the same defaults FetchMe uses for null columns, so a cleared object looks
        ' like a row with only nulls.
        mAddress = String.Empty
        mEdiFormat = EdiFormatEnum.Stadion
        mEdiType = EdiTypeEnum.SendPurchaseOrder
        mPassword = String.Empty
        mUserName = String.Empty
    End Sub

    Protected Overrides Sub DeleteMe()
        ' The key is sent as a parameter named after mSqlId, so the statement reads "where
        ' SupplierEdiId=@SupplierEdiId".
        Dim Sc As Data.SqlClient.SqlCommand = SqlCon.CreateCommand
        Sc.Parameters.AddWithValue(mSqlId, mID)
        Sc.CommandText = "delete from SupplierEdis where " & mSqlId & "=@" & mSqlId
        ' Opens the shared connection only when it is closed. The Finally block closes it again
        ' whether the delete succeeds or fails.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlEx As Data.SqlClient.SqlException
        Try
            Sc.ExecuteNonQuery()
        Catch ex As Data.SqlClient.SqlException
            SqlEx = ex
            ' Error number 547 becomes a WarningException whose localized text names the row id
            ' and the referencing table, taken from the server message. Any other SqlException is
            ' rethrown with its original stack.
            If SqlEx.Number = 547 Then
                'Foreign key violation
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(SqlEx.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' When no reader is passed in, FetchMe runs its own select with the optional filter. Otherwise
    ''' it reads the next row of the caller's reader. Returns True and fills the fields when a row
    ''' was read, and False otherwise.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef Sqlreader As System.Data.SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        If Sqlreader Is Nothing Then
            Dim Sc As Data.SqlClient.SqlCommand = SqlCon.CreateCommand
            Sc.CommandText = "Select SupplierEdiId, SupplierId, EdiType, EdiFormat, Address, UserName, Password from SupplierEdis"
            ' The filter is raw SQL appended after "where", so callers must build it with literal
            ' values already in place.
            If filter <> "" Then Sc.CommandText &= " where " & filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the connection's lifetime to the reader: closing the reader
            ' also closes SqlCon.
            Sqlreader = Sc.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Only one row is consumed per call. A caller sharing a reader across several objects
        ' advances it by one row each time.
        If Sqlreader.Read Then
            ' Column ordinals follow the select list, so the column order in the select must not
            ' change without updating these indexes.
            mID = Sqlreader.Item(0)
            If Sqlreader.IsDBNull(1) Then
                mSupplierId = 0
            Else
                mSupplierId = Sqlreader.GetInt32(1)
            End If
            If Sqlreader.IsDBNull(2) Then
                mEdiType = EdiTypeEnum.SendPurchaseOrder
            Else
                ' The stored integer is cast straight to the enum, so any number in the column
                ' loads without a range check.
                mEdiType = Sqlreader.GetInt32(2)
            End If
            If Sqlreader.IsDBNull(3) Then
                mEdiFormat = EdiFormatEnum.Stadion
            Else
                mEdiFormat = Sqlreader.GetInt32(3)
            End If
            If Sqlreader.IsDBNull(4) Then
                mAddress = String.Empty
            Else
                mAddress = Sqlreader.GetString(4)
            End If
            If Sqlreader.IsDBNull(5) Then
                mUserName = String.Empty
            Else
                mUserName = Sqlreader.GetString(5)
            End If
            If Sqlreader.IsDBNull(6) Then
                mPassword = String.Empty
            Else
                mPassword = Sqlreader.GetString(6)
            End If
            ' With closeReader False the reader stays open, so the caller can keep reading further
            ' rows.
            If closeReader Then Sqlreader.Close()
            ' Loading resets the change flag and object state, so filling the fields does not
            ' count as an edit. The empty property name then signals that every property may have
            ' changed.
            SetIsChanged(False)
            SetObjectState(ObjectStateEnum.Unchanged)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is found, the reader is closed regardless of closeReader. A caller
            ' iterating a shared reader should stop at the first False.
            Sqlreader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets string fields to empty rather than Nothing. It also names the key column that the
    ''' constructor, DeleteMe and FetchMe use.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mAddress = String.Empty
        mPassword = String.Empty
        mUserName = String.Empty
        mSqlId = "SupplierEdiId"
    End Sub

    ''' <summary>
    ''' Inserts when mID is 0 and updates otherwise. An invalid object raises a WarningException and
    ''' nothing is written.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            Dim Sc As Data.SqlClient.SqlCommand
            Sc = SqlCon.CreateCommand
            ' IsNullIDDB receives both the lazily loaded supplier object and the stored key,
            ' because mSupplier stays Nothing until the Supplier property is read.
            Sc.Parameters.AddWithValue("SupplierId", IsNullIDDB(mSupplier, mSupplierId))
            Sc.Parameters.AddWithValue("EdiType", mEdiType)
            Sc.Parameters.AddWithValue("EdiFormat", mEdiFormat)
            Sc.Parameters.AddWithValue("Address", mAddress)
            Sc.Parameters.AddWithValue("UserName", mUserName)
            Sc.Parameters.AddWithValue("Password", mPassword)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            If mID = 0 Then
                ' The OUTPUT clause returns the new identity value from the insert itself, so
                ' ExecuteScalar yields the key with no second query.
                Sc.CommandText = "Insert into SupplierEdis (SupplierId, EdiType, EdiFormat, Address, UserName, Password) " & _
                    "output inserted.SupplierEdiId Values (@SupplierId, @EdiType, @EdiFormat, @Address, @UserName, @Password)"
                ' Assigning through ChangeProperty and then raising IdChanged lets linked objects,
                ' such as another record listening to this one, pick up the new key.
                ChangeProperty(mID, Convert.ToInt32(Sc.ExecuteScalar))
                OnIdChanged()
            Else
                ' The key parameter is added only on the update path, because the insert gets its
                ' key from the database.
                Sc.Parameters.AddWithValue("SupplierEdiId", mID)
                Sc.CommandText = "Update SupplierEdis set SupplierId=@SupplierId, EdiType=@EdiType, EdiFormat=@EdiFormat, Address=@Address, UserName=@UserName, Password=@Password " & _
                    "where SupplierEdiId=@SupplierEdiId"
                Sc.ExecuteNonQuery()
            End If
            ' Closes the connection after either the insert or the update.
            SqlCon.Close()
        Else
            ' The message joins the class name with mError on a new line.
            Throw New System.ComponentModel.WarningException(GetClassName() & " er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Handler for IdChanged on the linked Supplier. It marks this record as modified and refreshes
    ''' all bindings, even though none of this object's own fields changed.
    ''' </summary>
    Private Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(ObjectStateEnum.Modified)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Starts the purchase order import on a BackgroundWorker and returns at once. The results are
    ''' handled in bw_RunWorkerCompleted.
    ''' </summary>
    Public Shared Sub ImportPurchaseOrdersAsync()

        Dim bw As New BackgroundWorker()
        AddHandler bw.DoWork, AddressOf bw_DoWork
        AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        bw.RunWorkerAsync()
    End Sub

    Private Shared Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim Result As New List(Of String)
        ' Loads every SupplierEdi row whose stored EdiType is 1 and runs the import for each of
        ' them in turn.
        Dim smSupplier As New SmartList(Of SupplierEdi)("EdiType=" & 1)
        For Each ed As SupplierEdi In smSupplier
            ' Passing Nothing as the lookup delegate means ImportStadion never asks the user
            ' before searching external databases. This suits a background run with no user
            ' interaction.
            Dim s As String = ImportPurchaseOrders(ed.Address, ed.UserName, ed.Password, ed.EdiFormat, Nothing)
            ' Only non-empty results are kept. Each such result is an error or warning text from
            ' one supplier's import.
            If Not String.IsNullOrEmpty(s) Then Result.Add(s)
        Next
        ' The list of messages becomes e.Result, which bw_RunWorkerCompleted casts back to List(Of
        ' String).
        e.Result = Result
        Return
    End Sub

    Private Shared Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' Three outcomes are handled. A cancelled run is ignored. An exception thrown in DoWork is
        ' mailed to the administrator and reported through Licence. A non-empty message list is
        ' mailed as warnings.
        If e.Cancelled Then
            'Do nothing
        ElseIf e.Error IsNot Nothing Then
            SetupUI.SendAdminEmail("Hent bestillinger feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, _
                                                 "Import av bestillinger med EDI returnerte " & e.Error.Message)
            Licence.ReportError(e.Error)
        Else
            ' An empty list sends no mail, so a clean run with nothing to report stays silent.
            Dim ls As List(Of String) = e.Result
            If ls IsNot Nothing Then
                If ls.Count > 0 Then
                    ' The messages are joined with CRLF, giving one line per supplier that
                    ' returned text.
                    SetupUI.SendAdminEmail("Hent bestillinger advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, _
                                                 "Import av bestillinger med EDI returnerte følgende meldinger" & vbCrLf & vbCrLf & Join(ls.ToArray, vbCrLf))

                End If
            End If
        End If
    End Sub
#End Region

#Region "SharedFunctions"

    ''' <summary>
    ''' Routes to the reader for the given format. The result is a list of lines, or Nothing when
    ''' the reader found no matching file.
    ''' </summary>
    Public Shared Function ReadPackingList(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, _
                                  ByVal Format As EdiFormatEnum, ByVal PackingListNo As String, _
                                  ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)

        Select Case Format
            Case EdiFormatEnum.Stadion
                Return ReadStadion(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            Case EdiFormatEnum.EFO_NELFO
                Return ReadEfoNelfo(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            Case EdiFormatEnum.WELROZO
                Return ReadWELROZO(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            Case EdiFormatEnum.Forlagssentralen
                Return ReadForlagssentralen(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            Case EdiFormatEnum.SentralDistribusjon
                Return ReadSentralDistribusjon(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            Case EdiFormatEnum.YVL
                Return ReadYVL(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            Case EdiFormatEnum.ALTALIO
                Return ReadALTALIO(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            Case EdiFormatEnum.Panduro
                Return ReadPanduro(FTPServer, UserName, Password, PackingListNo, VerifyLookupDelegate)
            ' An unknown format throws NotSupportedException here. ImportPurchaseOrders and
            ' SendPurchaseOrder instead return the text "Ugyldig format", so callers must handle
            ' both styles.
            Case Else
                Throw New NotSupportedException("Ugyldig format")
        End Select
    End Function


    ''' <summary>
    ''' Returns an empty string on success and a message otherwise. Stadion is the only format with
    ''' an import routine.
    ''' </summary>
    Public Shared Function ImportPurchaseOrders(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, _
                        ByVal Format As EdiFormatEnum, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As String
        Select Case Format
            Case EdiFormatEnum.Stadion
                Return ImportStadion(FTPServer, UserName, Password, VerifyLookupDelegate)
            ' Any other format returns a message instead of throwing, which lets bw_DoWork collect
            ' it as a warning.
            Case Else
                Return "Ugyldig format"
        End Select
    End Function


    ''' <summary>
    ''' Routes to the sender for the given format. An empty string means the order was written; any
    ''' other text is an error message. Some senders can also throw.
    ''' </summary>
    Public Shared Function SendPurchaseOrder(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, _
                                             ByVal Format As EdiFormatEnum, ByVal order As PurchaseOrder, _
                                             ByVal SendInfo As SendInfo) As String
        Select Case Format
            Case EdiFormatEnum.EFO_NELFO
                Return SendEFO_NELFO(FTPServer, UserName, Password, Format, order, SendInfo)
            Case EdiFormatEnum.Malorama
                Return SendMalorama(FTPServer, UserName, Password, Format, order, SendInfo)
            Case EdiFormatEnum.ALTALIO
                Return SendALTALIO(FTPServer, UserName, Password, order, SendInfo)
            Case EdiFormatEnum.Stand013
                Return SendStand013(FTPServer, UserName, Password, order, SendInfo)
            ' Formats without a sender return "Ugyldig format" instead of raising an exception.
            Case Else
                Return "Ugyldig format"
        End Select
    End Function

    ''' <summary>
    ''' Carries the buying company's organisation number and GLN into the senders, which write them
    ''' into file headers.
    ''' </summary>
    Public Class SendInfo
        Public CompanyNo As String
        Public Gln As String

        Public Sub New(ByVal CompanyNo As String, ByVal Gln As String)
            Me.CompanyNo = CompanyNo
            Me.Gln = Gln
        End Sub
    End Class

    ''' <summary>
    ''' Asks the user a yes/no question. ImportStadion calls it before searching an external
    ''' database, and True lets the search go ahead.
    ''' </summary>
    Public Delegate Function DoExternalDatabaseLookup(ByVal message As String) As Boolean

#End Region

#Region "Read routines"

    ''' <summary>
    ''' Collects lines from every file named "&lt;PackingListNo&gt;.&lt;extension&gt;" in the folder
    ''' given by the URI. It uses SFTP for an sftp scheme and FTP otherwise. Returns Nothing when no
    ''' file matches.
    ''' </summary>
    Private Shared Function ReadALTALIO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                                ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As List(Of PackingListLine) = Nothing
        If Not FTPServer.Contains("//") Then FTPServer = "ftp://" & FTPServer
        Dim u As New Uri(FTPServer)
        If u.Scheme.ToLower = "sftp" Then
            ' Port 22 is used unless the URI gives an explicit port.
            Using sftp As New Renci.SshNet.SftpClient(u.Host, If(u.IsDefaultPort, 22, u.Port), UserName, Password)
                Dim status As New JSWC.Status("Kobler opp til sftp server...")
                Try
                    sftp.Connect()
                    status.DisplayText("Sjekker om det er filer på sftp til henting...")
                    ' LocalPath is the unescaped path part of the URI. It is listed as the folder
                    ' that holds the packing list files.
                    For Each sf As Renci.SshNet.Sftp.SftpFile In sftp.ListDirectory(u.LocalPath)
                        If sf.IsDirectory = False Then
                            ' The dot after the number keeps packing list 12 from matching
                            ' 123.txt, while 12.txt and 12.csv both match.
                            If sf.Name.StartsWith(PackingListNo & ".") Then
                                status.DisplayText("Leser " & sf.Name & "...")
                                ' The list is created only on the first match. That is what makes
                                ' the method return Nothing, not an empty list, when no file
                                ' exists.
                                If result Is Nothing Then result = New List(Of PackingListLine)
                                result.AddRange(ReadAltalioStream(sftp.OpenRead(sf.FullName), status))
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' SFTP errors are rethrown unchanged. Callers see the SSH.NET exception, not
                    ' the wrapped WarningException used on the FTP path.
                    Throw
                Finally
                    status.Unload()
                End Try
            End Using
        Else
            Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
            Try
                Dim fs As PELLANOR.Ftp.FileInfo
                Dim ftp As New PELLANOR.Ftp
                ftp.Server = u.Host
                ' Port 21 is used unless the URI gives an explicit port.
                ftp.Port = If(u.IsDefaultPort, 21, u.Port)
                ftp.User = UserName
                ftp.Password = Password
                For Each fs In ftp.ListDirectoryDetails(u.AbsolutePath)
                    If fs.IsDirectory = False Then
                        If fs.Name.StartsWith(PackingListNo & ".") Then
                            status.DisplayText("Leser " & fs.Name & "...")
                            If result Is Nothing Then result = New List(Of PackingListLine)
                            ' Downloads are addressed by the folder path plus the file name, so
                            ' the folder must not end with a slash that would double up.
                            result.AddRange(ReadAltalioStream(ftp.DownloadFile(u.AbsolutePath & "/" & fs.Name), status))
                        End If
                    End If
                Next
                ftp.CloseStream()
            Catch ex As Net.WebException
                ' When the FTP server replied, its status text is added to the warning to help
                ' explain the failure. A WebException without a response, such as a connection
                ' failure, gets only the exception message.
                If ex.Response IsNot Nothing Then
                    Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                    vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
                Else
                    Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
                End If
            Catch ex As Exception
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            Finally
                status.Unload()
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parses a tab-separated file made of H header, L line and F footer records. Each L line takes
    ''' the order number, our id and currency from the latest H record. Throws when the footer count
    ''' differs from the number of lines read.
    ''' </summary>
    Private Shared Function ReadAltalioStream(ByVal st As Stream, ByVal status As JSWC.Status) As List(Of PackingListLine)
        Dim result As New List(Of PackingListLine)
        Using sr As New StreamReader(st, System.Text.Encoding.UTF8)
            Dim osrNo As String
            Dim ourId As Integer
            Dim currencyCode As String
            Dim cnt As Integer = 0
            Dim LineCount As Integer = 0
            ' The loop also stops when the stream can no longer be read, not only when the reader
            ' reaches the end.
            Do While st.CanRead AndAlso Not sr.EndOfStream
                Dim s As String = sr.ReadLine()
                cnt += 1
                status.DisplayText(cnt & " linjer lest")
                ' Records are tab separated, and the first field is the record type. Records of
                ' unknown type are skipped.
                Dim fields() As String = s.Split(vbTab)
                Select Case fields(0)
                    Case "H"
                        ' Only an H record with exactly six fields sets the header values. A
                        ' malformed one leaves the values from the previous header in force.
                        If fields.Length = 6 Then
                            osrNo = fields(2)
                            Integer.TryParse(fields(3), ourId)
                            currencyCode = fields(5)
                        End If
                    Case "L"
                        ' Only an L record with exactly seven fields becomes a line: the value,
                        ' its qualifier, one unused field, then count, price and discount.
                        If fields.Length = 7 Then
                            Dim pl As New PackingListLine
                            With pl
                                .OrderNo = osrNo
                                .OurId = ourId
                                .CurrencyCode = currencyCode
                                ' The qualifier decides where the value goes. GTIN, ELNR, NRF and
                                ' NOBB set only ArticleNo, SUP also sets SupplierArticleNo, and
                                ' any other qualifier leaves both unset.
                                Select Case fields(2).ToLower
                                    Case "gtin", "elnr", "nrf", "nobb"
                                        .ArticleNo = fields(1)
                                    Case "sup"
                                        .ArticleNo = fields(1)
                                        .SupplierArticleNo = fields(1)
                                End Select
                                ' Numbers are parsed with the invariant culture, so "2.5" reads as
                                ' two and a half. A value that fails to parse leaves Count, Price
                                ' or Discount at its default.
                                Decimal.TryParse(fields(4), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, .Count)
                                Dim d As Decimal
                                If Decimal.TryParse(fields(5), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, d) Then .Price = d
                                If Decimal.TryParse(fields(6), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, d) Then .Discount = d
                            End With
                            result.Add(pl)
                        End If
                    Case "F"
                        ' The F record's second field holds the number of L lines the sender says
                        ' it wrote.
                        Integer.TryParse(fields(1), LineCount)
                    Case Else
                        'Do nothing
                End Select
            Loop
            ' Compares that count with the lines actually built. For example, F 3 with only two
            ' well-formed L lines throws. A file with no F record leaves the count at 0, so it
            ' passes only when it also holds no valid lines.
            If LineCount <> result.Count Then Throw New WarningException("Antall linjer sendt og antall linjer spesifisert at det skulle være i filen stemte ikke")
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Finds the first file in the FTP working directory whose fourth underscore-separated name
    ''' part equals the packing list number. It reads that file as WELROZO delivery XML. Returns Nothing
    ''' when no name matches.
    ''' </summary>
    Private Shared Function ReadWELROZO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                                ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As New List(Of PackingListLine)
        Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
        Dim ftp As New PELLANOR.Ftp
        Dim st As StreamReader = Nothing
        ' The address is handed over as a plain server name, so no scheme or path is parsed here.
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Try
            Dim fs As PELLANOR.Ftp.FileInfo
            Dim fsList As List(Of PELLANOR.Ftp.FileInfo) = ftp.ListDirectoryDetails(".")
            For Each fs In fsList
                If fs.IsDirectory = False Then
                    ' For example, "a_b_c_1234_d.xml" splits into five parts, and part index 3,
                    ' "1234", is compared with the trimmed number.
                    Dim fields() As String = fs.Name.Split("_")
                    If fields.Length > 3 Then
                        If fields(3) = PackingListNo.Trim Then
                            status.DisplayText("Leser " & fs.Name & "...")
                            Dim s As New StreamReader(ftp.DownloadFile(fs.Name))
                            Dim l As New Xml.Serialization.XmlSerializer(GetType(WELROZO.DeliveryInformation))
                            Dim pl As WELROZO.DeliveryInformation = Nothing
                            ' A file that fails to deserialize leaves pl as Nothing. The method
                            ' then returns the empty list, not Nothing.
                            Try
                                pl = l.Deserialize(s)
                            Catch ex As Exception
                            End Try
                            ftp.CloseStream()
                            If pl IsNot Nothing Then
                                For Each l2 As WELROZO.DeliveryInformationRecord In pl.Record
                                    Dim pll As New PackingListLine
                                    ' The barcode is preferred as the article number. The item id
                                    ' is used only when the barcode is empty, and it always goes
                                    ' into SupplierArticleNo.
                                    If String.IsNullOrEmpty(l2.Barcode) Then
                                        pll.ArticleNo = l2.ItemID
                                    Else
                                        pll.ArticleNo = l2.Barcode
                                    End If
                                    pll.Count = l2.Quantity
                                    pll.Size = l2.Size
                                    pll.Color = l2.Color
                                    pll.SupplierArticleNo = l2.ItemID
                                    result.Add(pll)
                                Next
                            End If
                            ' Processing stops at the first matching file, so later matches in the
                            ' listing are never read.
                            status.Unload()
                            ftp = Nothing
                            Return result
                        End If
                    End If
                End If
            Next
            status.Unload()
            ftp = Nothing
            Return Nothing
        Catch ex As Net.WebException
            status.Unload()
            ftp = Nothing
            If ex.Response IsNot Nothing Then
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
            Else
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            End If
        Catch ex As Exception
            status.Unload()
            ftp = Nothing
            Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds files whose names start with "VHJOB" followed by the packing list number. It
    ''' deserializes them as EFO/NELFO order responses and returns the lines of the first response
    ''' whose confirmation number equals the packing list number. Returns Nothing when none matches.
    ''' </summary>
    Private Shared Function ReadEfoNelfo(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                               ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As New List(Of PackingListLine)
        Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
        Dim ftp As New PELLANOR.Ftp
        Dim st As StreamReader = Nothing
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Try
            Dim fs As PELLANOR.Ftp.FileInfo
            Dim fsList As List(Of PELLANOR.Ftp.FileInfo) = ftp.ListDirectoryDetails(".")
            For Each fs In fsList
                If fs.IsDirectory = False Then
                    If fs.Name.StartsWith("VHJOB" & PackingListNo) Then
                        status.DisplayText("Leser " & fs.Name & "...")
                        Dim s As New StreamReader(ftp.DownloadFile(fs.Name))
                        Dim l As New Xml.Serialization.XmlSerializer(GetType(EfoNelfo.Interchange))
                        Dim pl As EfoNelfo.Interchange = Nothing
                        ' A file that fails to deserialize is skipped without an error, and the
                        ' search continues with the next file.
                        Try
                            pl = l.Deserialize(s)
                        Catch ex As Exception
                        End Try
                        ftp.CloseStream()
                        If pl IsNot Nothing Then

                            For Each ps As EfoNelfo.OrderResponseType In pl.OrderResponse
                                ' A file can hold several order responses, and only the one
                                ' confirming this packing list is used. When a file has none that
                                ' match, the loop moves on to the next file.
                                If ps.OrderResponseHeader.ConfirmationNumber = PackingListNo Then
                                    Dim linenum As Integer = 0
                                    For Each l2 As EfoNelfo.BaseItemDetailsOrderResponseType In ps.OrderResponseDetails
                                        linenum += 1
                                        status.DisplayText(linenum & " linjer av " & ps.OrderResponseDetails.Length & " lest")
                                        Dim pll As New PackingListLine
                                        pll.OrderNo = ps.OrderResponseHeader.ConfirmationNumber
                                        ' The buyer's order number becomes OurId when it is
                                        ' numeric and stays at its default otherwise.
                                        Integer.TryParse(l2.BuyersOrderInfo.BuyersOrderNumber, pll.OurId)
                                        ' DeliveryDate is set only when the confirmed quantity
                                        ' carries a date.
                                        If l2.ConfirmedQuantity.QuantityDate IsNot Nothing Then pll.DeliveryDate = l2.ConfirmedQuantity.QuantityDate.Date
                                        Dim ean As String = Nothing
                                        Dim div As String = Nothing
                                        Dim sup As String = Nothing
                                        Dim nobb As String = Nothing
                                        ' Collects the identifiers by code. When a code appears
                                        ' more than once, the last value wins.
                                        For Each p As EfoNelfo.ProductIdType In l2.ProductIdentification
                                            Select Case p.ProductIdCode
                                                Case EfoNelfo.ProductIdCodeType.GTIN
                                                    ean = p.Value
                                                Case EfoNelfo.ProductIdCodeType.DIV
                                                    div = p.Value
                                                Case EfoNelfo.ProductIdCodeType.SUP
                                                    sup = p.Value
                                                Case EfoNelfo.ProductIdCodeType.NOBB
                                                    nobb = p.Value
                                            End Select
                                        Next
                                        ' Article number precedence is GTIN, then SUP, then DIV,
                                        ' and finally the line description when none of them is
                                        ' present.
                                        If String.IsNullOrEmpty(ean) Then
                                            If String.IsNullOrEmpty(sup) Then
                                                If String.IsNullOrEmpty(div) Then
                                                    pll.ArticleNo = l2.Description
                                                Else
                                                    pll.ArticleNo = div
                                                End If
                                            Else
                                                pll.ArticleNo = sup
                                            End If
                                        Else
                                            pll.ArticleNo = ean
                                        End If

                                        pll.Count = l2.ConfirmedQuantity.Quantity
                                        pll.Price = l2.UnitPrice
                                        ' Discount is the percentage between gross and line
                                        ' amount. For example, count 10 at price 50 gives a gross
                                        ' of 500, and a line amount of 450 gives 100 × 50 / 500 =
                                        ' 10. A gross of zero gives a discount of 0 instead of
                                        ' dividing by zero.
                                        If pll.Count * pll.Price <> 0 Then
                                            pll.Discount = 100 * (((pll.Count * pll.Price) - l2.LineItemAmount) / (pll.Count * pll.Price))
                                        Else
                                            pll.Discount = 0
                                        End If

                                        pll.SupplierArticleNo = sup
                                        result.Add(pll)
                                    Next
                                    ' Returns as soon as the matching response has been converted,
                                    ' without reading any other file.
                                    status.Unload()
                                    ftp = Nothing
                                    Return result
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            status.Unload()
            ftp = Nothing
            Return Nothing
        Catch ex As Net.WebException
            status.Unload()
            ftp = Nothing
            If ex.Response IsNot Nothing Then
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
            Else
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            End If
        Catch ex As Exception
            status.Unload()
            ftp = Nothing
            Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Reads the first file in the Pakkseddel folder whose name starts with the packing list
    ''' number. Each semicolon line with ten fields becomes one packing list line. Returns Nothing
    ''' when no file matches.
    ''' </summary>
    Private Shared Function ReadStadion(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                                ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As New List(Of PackingListLine)
        Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
        Dim ftp As New PELLANOR.Ftp
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Try
            Dim fs As PELLANOR.Ftp.FileInfo
            Dim fsList As List(Of PELLANOR.Ftp.FileInfo) = ftp.ListDirectoryDetails("Pakkseddel")
            For Each fs In fsList
                If fs.IsDirectory = False Then
                    ' A plain prefix test with no separator: number 12 also matches a file called
                    ' 123.csv if that file is listed first.
                    If fs.Name.StartsWith(PackingListNo) Then
                        status.DisplayText("Leser " & fs.Name & "...")
                        Dim s As New StreamReader(ftp.DownloadFile("Pakkseddel/" & fs.Name))
                        Dim cnt As Integer = 0
                        Do While s.BaseStream.CanRead AndAlso Not s.EndOfStream
                            Dim str As String = s.ReadLine
                            cnt += 1
                            status.DisplayText(cnt & " linjer lest")
                            Dim fields() As String = str.Split(";"c)
                            ' Lines with any other field count are skipped. In order, the fields
                            ' are: unused, order number, our id, order date, delivery date,
                            ' article number, count, discount, price and supplier article number.
                            If fields.Length = 10 Then
                                Dim pl As New PackingListLine
                                pl.OrderNo = fields(1)
                                Integer.TryParse(fields(2), pl.OurId)
                                Dim d As DateTime
                                Dim dc As Decimal
                                ' Dates must match dd.MM.yyyy exactly. For example, "05.03.2024"
                                ' parses, while "5.3.2024" leaves the date unset.
                                If DateTime.TryParseExact(fields(3), "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, d) Then pl.OrderDate = d
                                If DateTime.TryParseExact(fields(4), "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, d) Then pl.DeliveryDate = d
                                pl.ArticleNo = fields(5)
                                ' Numbers use the fixed culture 1044 instead of the invariant
                                ' culture used by the ALTALIO reader, so the separators follow
                                ' that culture.
                                Decimal.TryParse(fields(6), Globalization.NumberStyles.Any, Globalization.CultureInfo.GetCultureInfo(1044), pl.Count)
                                If Decimal.TryParse(fields(7), Globalization.NumberStyles.Any, Globalization.CultureInfo.GetCultureInfo(1044), dc) Then pl.Discount = dc
                                If Decimal.TryParse(fields(8), Globalization.NumberStyles.Any, Globalization.CultureInfo.GetCultureInfo(1044), dc) Then pl.Price = dc
                                pl.SupplierArticleNo = fields(9)
                                result.Add(pl)
                            End If
                        Loop
                        ' The first matching file ends the search, and its lines are returned even
                        ' when none of them had ten fields.
                        status.Unload()
                        ftp.CloseStream()
                        ftp = Nothing
                        Return result
                    End If
                End If
            Next
            status.Unload()
            ftp = Nothing
            Return Nothing
        Catch ex As Net.WebException
            status.Unload()
            ftp = Nothing
            If ex.Response IsNot Nothing Then
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
            Else
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            End If
        Catch ex As Exception
            status.Unload()
            ftp = Nothing
            Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Collects lines from every file whose name has four dot-separated parts, the second equal to
    ''' the trimmed packing list number. It uses SFTP or FTP like ReadALTALIO. Returns Nothing when
    ''' no file matches.
    ''' </summary>
    Private Shared Function ReadForlagssentralen(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                                ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As List(Of PackingListLine) = Nothing
        If Not FTPServer.Contains("//") Then FTPServer = "ftp://" & FTPServer
        Dim u As New Uri(FTPServer)
        If u.Scheme.ToLower = "sftp" Then
            Using sftp As New Renci.SshNet.SftpClient(u.Host, If(u.IsDefaultPort, 22, u.Port), UserName, Password)
                Dim status As New JSWC.Status("Kobler opp til sftp server...")
                Try
                    sftp.Connect()
                    status.DisplayText("Sjekker om det er filer på sftp til henting...")
                    For Each sf As Renci.SshNet.Sftp.SftpFile In sftp.ListDirectory(u.LocalPath)
                        If sf.IsDirectory = False Then
                            ' For example, "x.1234.y.z" splits into four parts, and part 1 matches
                            ' packing list 1234. A name such as "1234.txt" is ignored.
                            Dim f() As String = sf.Name.Split(".")
                            If f.Length = 4 AndAlso f(1) = PackingListNo.Trim Then
                                status.DisplayText("Leser " & sf.Name & "...")
                                If result Is Nothing Then result = New List(Of PackingListLine)
                                result.AddRange(ReadForlagssentralenStream(sftp.OpenRead(sf.FullName), status))
                            End If
                        End If
                    Next
                Catch ex As Exception
                    Throw
                Finally
                    status.Unload()
                End Try
            End Using
        Else
            Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
            Try
                Dim fs As PELLANOR.Ftp.FileInfo
                Dim ftp As New PELLANOR.Ftp
                ftp.Server = u.Host
                ftp.User = UserName
                ftp.Password = Password
                ' The FTP branch lists the URI path on the host given by the URI. Unlike
                ' ReadALTALIO, it sets no explicit port.
                For Each fs In ftp.ListDirectoryDetails(u.AbsolutePath)
                    If fs.IsDirectory = False Then
                        Dim f() As String = fs.Name.Split(".")
                        If f.Length = 4 AndAlso f(1) = PackingListNo.Trim Then
                            status.DisplayText("Leser " & fs.Name & "...")
                            If result Is Nothing Then result = New List(Of PackingListLine)
                            result.AddRange(ReadForlagssentralenStream(ftp.DownloadFile(u.AbsolutePath & "/" & fs.Name), status))
                        End If
                    End If
                Next
            Catch ex As Net.WebException
                If ex.Response IsNot Nothing Then
                    Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                    vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
                Else
                    Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
                End If
            Catch ex As Exception
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            Finally
                status.Unload()
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parses a fixed-width file of H02 header and R02 line records. The parse has side effects: it
    ''' reprices articles that already exist by EAN and creates missing articles, together with
    ''' their posting groups and categories.
    ''' </summary>
    Private Shared Function ReadForlagssentralenStream(ByVal st As Stream, ByVal status As JSWC.Status) As List(Of PackingListLine)
        Dim result As New List(Of PackingListLine)
        Dim articleCount As Integer
        Dim orderNo As Integer
        Dim orderDate As Nullable(Of DateTime)
        Dim supplierArticleNo As String = String.Empty
        Dim ourId As Integer
        Using sr As New StreamReader(st, System.Text.Encoding.GetEncoding(1252)) 'ANSI Latin 1; Western European (Windows)
            articleCount = 0
            orderNo = 0
            orderDate = Nothing
            supplierArticleNo = String.Empty
            While Not sr.EndOfStream
                Dim s As String = sr.ReadLine
                articleCount = articleCount + 1
                status.DisplayText(articleCount & " linjer lest")
                ' The H02 header holds the order number at offset 3 (8 chars) and the order date
                ' at 11 (6 chars, yyMMdd). Our id runs from offset 24 to the end of the line.
                ' These values apply to every following R02 line until the next header.
                If s.StartsWith("H02") Then
                    Integer.TryParse(s.Substring(3, 8), orderNo)
                    Dim d As DateTime
                    ' A date that does not parse leaves the previous order date in place, because
                    ' orderDate is only assigned on success.
                    If DateTime.TryParseExact(s.Substring(11, 6), "yyMMdd", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, d) Then orderDate = d
                    supplierArticleNo = s.Substring(17, 7).Trim
                    Integer.TryParse(s.Substring(24).Trim, ourId)
                ElseIf s.StartsWith("R02") Then
                    ' A line record is used only when it is longer than 200 characters and the
                    ' character at offset 199 is a space. Other R02 lines are skipped entirely,
                    ' with no article work.
                    If s.Length > 200 AndAlso s.Substring(199, 1) = " " Then
                        Dim pl As New PackingListLine
                        pl.OrderNo = orderNo
                        pl.OurId = ourId
                        pl.OrderDate = orderDate
                        ' Offsets used: count at 3 (7 chars), EAN at 10 (20 chars), discount at 50
                        ' (5 chars), name at 55 (30 chars) and price at 115 (20 chars). Price and
                        ' discount are parsed with the invariant culture.
                        Integer.TryParse(s.Substring(3, 7), pl.Count)
                        pl.ArticleNo = s.Substring(10, 20).Trim
                        Dim d As Decimal
                        If Decimal.TryParse(s.Substring(115, 20), System.Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then pl.Price = d
                        If Decimal.TryParse(s.Substring(50, 5), System.Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then pl.Discount = d

                        result.Add(pl)
                        'Vi overskriver prisen dersom det finnes en artikkel med den eanNo fra før
                        Dim ean As New EanNo
                        ' When the EAN already belongs to an article, only the suggested price
                        ' including VAT is updated, and only for a positive price. No new article
                        ' is made.
                        If ean.Fetch(EanNo.GetGTIN13WhereClause(pl.ArticleNo.Trim)) Then
                            If pl.Price IsNot Nothing AndAlso pl.Price > 0 Then
                                ean.Article.SuggestedPriceWithVat = pl.Price
                                If ean.Article.IsValid Then
                                    Try
                                        ' Save errors on an existing article are swallowed, so one
                                        ' failing article does not stop the file from being read.
                                        ean.Article.AcceptChanges()
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        Else
                            ' A missing EAN creates a new article with ArticleNo "+", the EAN as
                            ' its first EAN and the name from offset 55.
                            Dim newArticle As New Article
                            newArticle.ArticleNo = "+"
                            newArticle.FirstEanNo = pl.ArticleNo
                            newArticle.Name = s.Substring(55, 30).Trim
                            Dim closestVat As Vat
                            ' A status of "2" at offset 148 marks a VAT-liable line. Any other
                            ' value makes the article VAT-free.
                            If s.Substring(148, 2).Trim = "2" Then
                                ' Chooses the VAT rate closest to 25 among all rates, so a setup
                                ' without an exact 25 percent rate still gets a rate.
                                closestVat = PostingGroup.GetClosestVat(New SmartList(Of Vat)(True), 25)
                                ' Reuses a posting group named "Forlagssentralen Pliktig" with
                                ' that VAT rate, or creates one with the given accounts when none
                                ' exists. The percentage is written with the invariant format so
                                ' the SQL literal uses a dot.
                                If Not newArticle.PostingGroup.Fetch(String.Format("postinggroupid=(select top 1 postinggroupid from postinggroups inner join Vats on postinggroups.vat1id=vats.vatid where postinggroups.name='Forlagssentralen Pliktig' and vattax=1 and vat2id is null and percentage={0})", closestVat.Percentage.ToString(Globalization.NumberFormatInfo.InvariantInfo))) Then
                                    newArticle.PostingGroup.Name = "Forlagssentralen Pliktig"
                                    newArticle.PostingGroup.Vat1.ID = closestVat.ID
                                    newArticle.PostingGroup.FreeAccount = 3100
                                    newArticle.PostingGroup.Account = 3000
                                    newArticle.PostingGroup.VatTax = True
                                    newArticle.PostingGroup.AcceptChanges()
                                End If

                            Else
                                ' VAT-free lines reuse a posting group named "Forlagssentralen
                                ' Fritt" without VAT tax, creating it when it is missing.
                                If Not newArticle.PostingGroup.Fetch("postinggroupid=(select top 1 postinggroupid from postinggroups where name='Forlagssentralen Fritt' and (vattax is null or vattax=0))") Then
                                    newArticle.PostingGroup.Name = "Forlagssentralen Fritt"
                                    newArticle.PostingGroup.VatTax = False
                                    newArticle.PostingGroup.FreeAccount = 3100
                                    newArticle.PostingGroup.AcceptChanges()
                                End If

                            End If
                            ' The file price is taken as the price including VAT. NetPrice then
                            ' copies SuggestedPrice, whatever value the Article class derives from
                            ' it.
                            If pl.Price IsNot Nothing Then newArticle.SuggestedPriceWithVat = pl.Price
                            newArticle.NetPrice = newArticle.SuggestedPrice
                            ' The weight field is an integer divided by 1000. For example, 1250
                            ' becomes 1.25. A field that does not parse leaves the weight
                            ' unchanged.
                            If Integer.TryParse(s.Substring(135, 11), newArticle.Weight) Then
                                newArticle.Weight = newArticle.Weight / 1000
                            End If
                            Dim categoryName As String
                            ' Six name fields at offsets 180, 183, 186, 85, 190 and 194 map to
                            ' article categories 13 to 8. Each category is looked up by name, with
                            ' quotes doubled for the SQL literal, and created when missing. Empty
                            ' fields are skipped.
                            categoryName = s.Substring(180, 3).Trim
                            If Not String.IsNullOrEmpty(categoryName) Then
                                If Not newArticle.ArticleCategory13.Fetch("name='" & categoryName.Replace("'", "''") & "'") Then
                                    newArticle.ArticleCategory13.Name = categoryName
                                    newArticle.ArticleCategory13.AcceptChanges()
                                End If
                            End If
                            categoryName = s.Substring(183, 3).Trim
                            If Not String.IsNullOrEmpty(categoryName) Then
                                If Not newArticle.ArticleCategory12.Fetch("name='" & categoryName.Replace("'", "''") & "'") Then
                                    newArticle.ArticleCategory12.Name = categoryName
                                    newArticle.ArticleCategory12.AcceptChanges()
                                End If
                            End If
                            categoryName = s.Substring(186, 4).Trim
                            If Not String.IsNullOrEmpty(categoryName) Then
                                If Not newArticle.ArticleCategory11.Fetch("name='" & categoryName.Replace("'", "''") & "'") Then
                                    newArticle.ArticleCategory11.Name = categoryName
                                    newArticle.ArticleCategory11.AcceptChanges()
                                End If
                            End If
                            categoryName = s.Substring(85, 30).Trim
                            If Not String.IsNullOrEmpty(categoryName) Then
                                If Not newArticle.ArticleCategory10.Fetch("name='" & categoryName.Replace("'", "''") & "'") Then
                                    newArticle.ArticleCategory10.Name = categoryName
                                    newArticle.ArticleCategory10.AcceptChanges()
                                End If
                            End If
                            categoryName = s.Substring(190, 4).Trim
                            If Not String.IsNullOrEmpty(categoryName) Then
                                If Not newArticle.ArticleCategory9.Fetch("name='" & categoryName.Replace("'", "''") & "'") Then
                                    newArticle.ArticleCategory9.Name = categoryName
                                    newArticle.ArticleCategory9.AcceptChanges()
                                End If
                            End If
                            categoryName = s.Substring(194, 5).Trim
                            If Not String.IsNullOrEmpty(categoryName) Then
                                If Not newArticle.ArticleCategory8.Fetch("name='" & categoryName.Replace("'", "''") & "'") Then
                                    newArticle.ArticleCategory8.Name = categoryName
                                    newArticle.ArticleCategory8.AcceptChanges()
                                End If
                            End If
                            ' The new article is saved only when it passes validation. An invalid
                            ' one is dropped silently, but its line stays in the result.
                            If newArticle.IsValid Then
                                newArticle.AcceptChanges()
                            End If
                        End If
                        ' This runs after the article has taken the VAT-inclusive price, so the
                        ' article keeps the gross price while the packing list line is reduced to
                        ' the net price. For example, 125 becomes 100.
                        If s.Substring(148, 2).Trim = "2" Then
                            'Always 25 - pliktig for moms - if status (148, 3) = 2, price must be adjusted
                            pl.Price = pl.Price / 1.25
                        End If
                    End If
                End If
            End While
        End Using
        Return result
    End Function


    ''' <summary>
    ''' Collects lines from files whose name part after the first dot contains an "o" beyond
    ''' position 1. The text before that "o" must equal "f" plus the trimmed packing list number.
    ''' Transport and the Nothing-on-no-match rule follow ReadForlagssentralen.
    ''' </summary>
    Private Shared Function ReadSentralDistribusjon(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                            ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As List(Of PackingListLine) = Nothing
        If Not FTPServer.Contains("//") Then FTPServer = "ftp://" & FTPServer
        Dim u As New Uri(FTPServer)
        If u.Scheme.ToLower = "sftp" Then
            Using sftp As New Renci.SshNet.SftpClient(u.Host, If(u.IsDefaultPort, 22, u.Port), UserName, Password)
                Dim status As New JSWC.Status("Kobler opp til sftp server...")
                Try
                    sftp.Connect()
                    status.DisplayText("Sjekker om det er filer på sftp til henting...")
                    For Each sf As Renci.SshNet.Sftp.SftpFile In sftp.ListDirectory(u.LocalPath)
                        If sf.IsDirectory = False Then
                            Dim f() As String = sf.Name.Split(".")
                            If f.Length > 1 Then
                                ' For example, "x.f1234o5" gives the part "f1234o5". The first "o"
                                ' sits at index 5, the text before it is "f1234", and that matches
                                ' packing list 1234.
                                If f(1).IndexOf("o") > 1 Then
                                    Dim f2() As String = f(1).Split("o")
                                    If f2(0) = "f" & PackingListNo.Trim Then
                                        status.DisplayText("Leser " & sf.Name & "...")
                                        If result Is Nothing Then result = New List(Of PackingListLine)
                                        result.AddRange(ReadSentralDistribusjonStream(sftp.OpenRead(sf.FullName), status))
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                    Throw
                Finally
                    status.Unload()
                End Try
            End Using
        Else
            Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
            Try
                Dim fs As PELLANOR.Ftp.FileInfo
                Dim ftp As New PELLANOR.Ftp
                ftp.Server = u.Host
                ftp.User = UserName
                ftp.Password = Password
                For Each fs In ftp.ListDirectoryDetails(u.AbsolutePath)
                    If fs.IsDirectory = False Then
                        Dim f() As String = fs.Name.Split(".")
                        If f.Length > 1 Then
                            If f(1).IndexOf("o") > 1 Then
                                Dim f2() As String = f(1).Split("o")
                                If f2(0) = "f" & PackingListNo.Trim Then
                                    status.DisplayText("Leser " & fs.Name & "...")
                                    If result Is Nothing Then result = New List(Of PackingListLine)
                                    result.AddRange(ReadSentralDistribusjonStream(ftp.DownloadFile(u.AbsolutePath & "/" & fs.Name), status))
                                End If
                            End If
                        End If
                    End If
                Next
            Catch ex As Net.WebException
                If ex.Response IsNot Nothing Then
                    Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                    vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
                Else
                    Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
                End If
            Catch ex As Exception
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            Finally
                status.Unload()
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same fixed-width layout and article side effects as ReadForlagssentralenStream. The
    ''' differences: every R02 line is used without the length check, decimals use a comma
    ''' separator, and existing posting groups are looked up but never created.
    ''' </summary>
    Private Shared Function ReadSentralDistribusjonStream(ByVal st As Stream, ByVal status As JSWC.Status) As List(Of PackingListLine)
        Dim result As New List(Of PackingListLine)
        Using sr As New StreamReader(st, System.Text.Encoding.GetEncoding(1252)) 'ANSI Latin 1; Western European (Windows)
            Dim articleCount As Integer = 0
            Dim orderNo As Integer = 0
            Dim orderDate As Nullable(Of DateTime) = Nothing
            Dim supplierArticleNo As String = String.Empty
            Dim ourId As String = String.Empty
            ' Price and discount are read with a comma as the decimal separator. For example,
            ' "12,50" parses as 12.5.
            Dim nfi As New Globalization.NumberFormatInfo
            nfi.NumberDecimalSeparator = ","
            While Not sr.EndOfStream
                Dim s As String = sr.ReadLine
                articleCount = articleCount + 1
                status.DisplayText(articleCount & " linjer lest")
                If s.StartsWith("H02") Then
                    Integer.TryParse(s.Substring(3, 8), orderNo)
                    Dim d As DateTime
                    If DateTime.TryParseExact(s.Substring(11, 6), "yyMMdd", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, d) Then orderDate = d
                    supplierArticleNo = s.Substring(17, 7).Trim
                    ' Our id is kept as text and parsed for each line, so a non-numeric id leaves
                    ' OurId at its default on every line.
                    ourId = s.Substring(24).Trim
                ElseIf s.StartsWith("R02") Then
                    Dim pl As New PackingListLine
                    pl.OrderNo = orderNo
                    Integer.TryParse(ourId, pl.OurId)
                    pl.OrderDate = orderDate
                    Integer.TryParse(s.Substring(3, 7), pl.Count)
                    pl.ArticleNo = s.Substring(10, 20).Trim
                    Dim d As Decimal
                    If Decimal.TryParse(s.Substring(115, 20), System.Globalization.NumberStyles.Any, nfi, d) Then pl.Price = d
                    If Decimal.TryParse(s.Substring(50, 5), System.Globalization.NumberStyles.Any, nfi, d) Then pl.Discount = d
                    result.Add(pl)
                    'Vi overskriver prisen dersom det finnes en artikkel med den eanNo fra før
                    Dim ean As New EanNo
                    If ean.Fetch(EanNo.GetGTIN13WhereClause(pl.ArticleNo.Trim)) Then
                        If pl.Price IsNot Nothing AndAlso pl.Price > 0 Then
                            ean.Article.SuggestedPriceWithVat = pl.Price
                            If ean.Article.IsValid Then
                                Try
                                    ean.Article.AcceptChanges()
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Else
                        Dim newArticle As New Article
                        newArticle.ArticleNo = "+"
                        newArticle.FirstEanNo = pl.ArticleNo
                        newArticle.Name = s.Substring(55, 30).Trim
                        ' The VAT-liable case takes the first posting group with a single VAT rate
                        ' of exactly 25 percent. The VAT-free case takes the newest group without
                        ' VAT tax. If no group is found, the article's posting group is left as it
                        ' was.
                        If s.Substring(148, 2).Trim = "2" Then
                            'Always 25 - pliktig for moms - if status (148, 3) = 2, price must be adjusted
                            newArticle.PostingGroup.Fetch("postinggroupid=(select top 1 postinggroupid from postinggroups inner join Vats on postinggroups.vat1id=vats.vatid where vattax=1 and vat2id is null and percentage=25)")
                        Else
                            newArticle.PostingGroup.Fetch("postinggroupid=(select top 1 postinggroupid from postinggroups where vattax is null or vattax=0 order by postinggroupid desc)")
                        End If
                        If pl.Price IsNot Nothing Then newArticle.SuggestedPriceWithVat = pl.Price
                        newArticle.NetPrice = newArticle.SuggestedPrice
                        Dim s2 As String = s.Substring(135, 11)
                        ' The weight field at offset 135 is in thousandths. For example, 500
                        ' becomes 0.5.
                        If Integer.TryParse(s2, newArticle.Weight) Then
                            newArticle.Weight = newArticle.Weight / 1000
                        End If
                        Dim s1 As String
                        s1 = s.Substring(180, 3).Trim
                        If Not String.IsNullOrEmpty(s1) Then
                            If Not newArticle.ArticleCategory13.Fetch("name='" & s1.Replace("'", "''") & "'") Then
                                newArticle.ArticleCategory13.Name = s1
                                newArticle.ArticleCategory13.AcceptChanges()
                            End If
                        End If
                        s1 = s.Substring(183, 3).Trim
                        If Not String.IsNullOrEmpty(s1) Then
                            If Not newArticle.ArticleCategory12.Fetch("name='" & s1.Replace("'", "''") & "'") Then
                                newArticle.ArticleCategory12.Name = s1
                                newArticle.ArticleCategory12.AcceptChanges()
                            End If
                        End If
                        s1 = s.Substring(186, 4).Trim
                        If Not String.IsNullOrEmpty(s1) Then
                            If Not newArticle.ArticleCategory11.Fetch("name='" & s1.Replace("'", "''") & "'") Then
                                newArticle.ArticleCategory11.Name = s1
                                newArticle.ArticleCategory11.AcceptChanges()
                            End If
                        End If
                        s1 = s.Substring(85, 30).Trim
                        If Not String.IsNullOrEmpty(s1) Then
                            If Not newArticle.ArticleCategory10.Fetch("name='" & s1.Replace("'", "''") & "'") Then
                                newArticle.ArticleCategory10.Name = s1
                                newArticle.ArticleCategory10.AcceptChanges()
                            End If
                        End If
                        s1 = s.Substring(190, 4).Trim
                        If Not String.IsNullOrEmpty(s1) Then
                            If Not newArticle.ArticleCategory9.Fetch("name='" & s1.Replace("'", "''") & "'") Then
                                newArticle.ArticleCategory9.Name = s1
                                newArticle.ArticleCategory9.AcceptChanges()
                            End If
                        End If
                        s1 = s.Substring(194, 5).Trim
                        If Not String.IsNullOrEmpty(s1) Then
                            If Not newArticle.ArticleCategory8.Fetch("name='" & s1.Replace("'", "''") & "'") Then
                                newArticle.ArticleCategory8.Name = s1
                                newArticle.ArticleCategory8.AcceptChanges()
                            End If
                        End If
                        If newArticle.IsValid Then
                            newArticle.AcceptChanges()
                        End If
                    End If
                    ' As in the Forlagssentralen reader, the line price is divided by 1.25 only
                    ' after the new or existing article has taken the VAT-inclusive price.
                    If s.Substring(148, 2).Trim = "2" Then
                        'Always 25 - pliktig for moms - if status (148, 3) = 2, price must be adjusted
                        pl.Price = pl.Price / 1.25
                    End If
                End If
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Reads the file named exactly "yvl&lt;number&gt;.txt" (case-insensitive) from the FTP working
    ''' directory. Each F;R; record becomes a line. Returns Nothing when the file is absent.
    ''' </summary>
    Private Shared Function ReadYVL(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                            ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As List(Of PackingListLine) = Nothing
        Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
        Dim ftp As New PELLANOR.Ftp
        Dim st As StreamReader = Nothing
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Try
            Dim fs As PELLANOR.Ftp.FileInfo
            Dim fsList As List(Of PELLANOR.Ftp.FileInfo) = ftp.ListDirectoryDetails(".")
            For Each fs In fsList
                If fs.IsDirectory = False Then
                    If fs.Name.ToLower = "yvl" & PackingListNo.Trim & ".txt" Then
                        status.DisplayText("Leser " & fs.Name & "...")
                        If result Is Nothing Then result = New List(Of PackingListLine)
                        st = New StreamReader(ftp.DownloadFile(fs.Name), System.Text.Encoding.GetEncoding(1252))
                        Dim cnt As Integer = 0
                        Dim nfi As New Globalization.NumberFormatInfo
                        ' Numbers in this format use a dot, so "12.50" parses as 12.5.
                        nfi.NumberDecimalSeparator = "."
                        Do While Not st.EndOfStream
                            Dim str As String = st.ReadLine
                            cnt += 1
                            status.DisplayText(cnt & " linjer lest")
                            ' Header records are skipped, as is any line that is neither a header
                            ' nor an F;R; record.
                            If str.StartsWith("F;H;") Then
                                'ignore
                            ElseIf str.StartsWith("F;R;") Then
                                Dim fields() As String = str.Split(";"c)
                                Dim pl As New PackingListLine
                                ' Fields used: article number at index 4, price at 6, count at 7
                                ' and net price at 12.
                                Decimal.TryParse(fields(7), System.Globalization.NumberStyles.Any, nfi, pl.Count)
                                pl.ArticleNo = fields(4)
                                Dim d As Decimal
                                If Decimal.TryParse(fields(6), System.Globalization.NumberStyles.Any, nfi, d) Then pl.Price = d
                                ' The discount is the percentage between list price and net price,
                                ' rounded to three decimals. For example, price 80 and net 60 give
                                ' 25.000. A zero price leaves the discount unset.
                                If Decimal.TryParse(fields(12), System.Globalization.NumberStyles.Any, nfi, d) Then
                                    If pl.Price <> 0 Then
                                        pl.Discount = Math.Round(((pl.Price - d) / pl.Price) * 100, 3, MidpointRounding.AwayFromZero)
                                    End If
                                End If
                                result.Add(pl)
                            End If
                        Loop
                        ftp.CloseStream()
                    End If
                End If
            Next
            status.Unload()
            ftp = Nothing
            Return result
        Catch ex As Net.WebException
            status.Unload()
            ftp = Nothing
            If ex.Response IsNot Nothing Then
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
            Else
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            End If
        Catch ex As Exception
            status.Unload()
            ftp = Nothing
            Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads the file named exactly "fl&lt;number&gt;.txt" (case-insensitive) from the FTP working
    ''' directory. Record type 1 holds a delivery date, type 2 a line and type 3 ends a block.
    ''' Returns Nothing when the file is absent.
    ''' </summary>
    Private Shared Function ReadPanduro(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, _
                            ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
        Dim result As List(Of PackingListLine) = Nothing
        Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
        Dim ftp As New PELLANOR.Ftp
        Dim st As StreamReader = Nothing
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Try
            Dim fs As PELLANOR.Ftp.FileInfo
            Dim fsList As List(Of PELLANOR.Ftp.FileInfo) = ftp.ListDirectoryDetails(".")
            For Each fs In fsList
                If fs.IsDirectory = False Then
                    If fs.Name.ToLower = "fl" & PackingListNo.Trim & ".txt" Then
                        status.DisplayText("Leser " & fs.Name & "...")
                        If result Is Nothing Then result = New List(Of PackingListLine)
                        st = New StreamReader(ftp.DownloadFile(fs.Name), System.Text.Encoding.GetEncoding(1252))
                        Dim cnt As Integer = 0
                        Dim dt As Date
                        Do While Not st.EndOfStream
                            Dim s As String = st.ReadLine
                            cnt += 1
                            status.DisplayText(cnt & " linjer lest")
                            ' A type 1 record holds a yyyyMMdd date at offset 61. That date
                            ' applies to the following type 2 lines.
                            If s.StartsWith("1") AndAlso s.Length >= 69 Then
                                Date.TryParseExact(s.Substring(61, 8), "yyyyMMdd", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, dt)
                            ElseIf s.StartsWith("2") AndAlso s.Length >= 129 Then
                                Dim pl As New PackingListLine
                                ' A date that failed to parse, or one reset by a type 3 record,
                                ' equals the default Date. Lines carry no delivery date in that
                                ' case.
                                If dt <> Nothing Then pl.DeliveryDate = dt
                                Integer.TryParse(s.Substring(99, 12), pl.Count)
                                pl.ArticleNo = s.Substring(15, 14).Trim
                                ' Offsets used: supplier article number at 1 (14 chars), article
                                ' number at 15 (14 chars) and count at 99 (12 chars).
                                pl.SupplierArticleNo = s.Substring(1, 14).Trim
                                Dim i As Integer
                                ' The price is stored in hundredths. For example, 12345 becomes
                                ' 123.45.
                                If Integer.TryParse(s.Substring(129, 12), i) Then pl.Price = i / 100
                                result.Add(pl)
                            ElseIf s.StartsWith("3") Then
                                ' A type 3 record clears the date, so lines in the next block do
                                ' not inherit it.
                                dt = Nothing
                            End If
                        Loop
                        ftp.CloseStream()
                    End If
                End If
            Next
            status.Unload()
            ftp = Nothing
            Return result
        Catch ex As Net.WebException
            status.Unload()
            ftp = Nothing
            If ex.Response IsNot Nothing Then
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription)
            Else
                Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
            End If
        Catch ex As Exception
            status.Unload()
            ftp = Nothing
            Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Function

#End Region

#Region "Import Routines"

    ''' <summary>
    ''' Imports every file from the Bestilling folder. It groups the lines into purchase orders,
    ''' resolves articles locally or from external databases, and saves the orders only when the
    ''' whole file is valid. The file then goes to an archive or error folder. Returns an empty
    ''' string or the first error message.
    ''' </summary>
    Private Shared Function ImportStadion(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As String
        'Fetch external databases for EDI
        Dim smExt As New SmartList(Of ExternalDatabase)
        ' Only external databases with both a server and a database name are kept as fallbacks for
        ' unknown articles.
        For Each ex As ExternalDatabase In New SmartList(Of ExternalDatabase)(True)
            If Not String.IsNullOrWhiteSpace(ex.Server) AndAlso Not String.IsNullOrWhiteSpace(ex.Database) Then smExt.Add(ex)
        Next

        Dim ftp As New PELLANOR.Ftp
        Dim st As StreamReader = Nothing
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Try
            Dim fs As PELLANOR.Ftp.FileInfo
            Dim fsList As List(Of PELLANOR.Ftp.FileInfo) = ftp.ListDirectoryDetails("Bestilling")
            For Each fs In fsList
                If fs.IsDirectory = False Then
                    'Flytter filen til katalog
                    If ftp.RenameFile("Bestilling/" & fs.Name, "Aktiv/" & fs.Name) = Net.FtpStatusCode.FileActionOK Then
                        ' Runs only when moving the file from Bestilling to Aktiv succeeds, so a
                        ' file that cannot be moved is left for a later run. The file is then read
                        ' from Bestilling/Aktiv.
                        st = New StreamReader(ftp.DownloadFile("Bestilling/Aktiv/" & fs.Name))
                        ' Orders are kept per file, keyed by the order number field or by the
                        ' Stadion id. The lines of one order can therefore be spread over the
                        ' whole file.
                        Dim ors As New Dictionary(Of String, PurchaseOrder)
                        Dim os As PurchaseOrder = Nothing
                        Dim errorMessage As String = String.Empty
                        Do While st.Peek >= 0
                            Dim fields() As String = st.ReadLine.Split(";"c)
                            ' Only lines with exactly ten fields are imported. In order, they are:
                            ' supplier GLN, Stadion id, order number, order date, delivery date,
                            ' article number, count, discount, price and one further field.
                            If fields.Length = 10 Then
                                Dim po As PurchaseOrderLine
                                ' A non-empty order number groups lines by that number. Otherwise
                                ' the Stadion id in field 1 is the key and also becomes the order
                                ' reference, such as "4711 (Stadion ID)".
                                If fields(2) <> String.Empty Then
                                    If Not ors.TryGetValue(fields(2), os) Then
                                        os = New PurchaseOrder
                                        os.Employee.Fetch("1=1") 'Get the first employee from db
                                        ' Dates are parsed as dd.MM.yyyy with the current
                                        ' culture's provider. A failed parse sets the order date
                                        ' to the default Date.
                                        Date.TryParseExact(fields(3), "dd.MM.yyyy", Nothing, Nothing, os.OrderDate)
                                        Date.TryParseExact(fields(4), "dd.MM.yyyy", Nothing, Nothing, os.DeliveryDate)
                                        ' A supplier is found by GLN. An unknown GLN stops the
                                        ' file, and the half-built order is not added.
                                        If Not os.Supplier.Fetch("GLN='" & fields(0).Trim.Replace("'", "''") & "'") Then
                                            errorMessage = fs.Name & ": Fant ikke leverandør med GLN=" & fields(0).Trim
                                            Exit Do
                                        End If
                                        ors.Add(fields(2), os)
                                    End If
                                Else
                                    If Not ors.TryGetValue(fields(1), os) Then
                                        os = New PurchaseOrder
                                        os.Employee.Fetch("1=1") 'Get the first employee from db
                                        Date.TryParseExact(fields(3), "dd.MM.yyyy", Nothing, Nothing, os.OrderDate)
                                        Date.TryParseExact(fields(4), "dd.MM.yyyy", Nothing, Nothing, os.DeliveryDate)
                                        If Not os.Supplier.Fetch("GLN='" & fields(0).Trim.Replace("'", "''") & "'") Then
                                            errorMessage = fs.Name & ": Fant ikke leverandør med GLN=" & fields(0).Trim
                                            Exit Do
                                        End If
                                        os.Reference = fields(1).Trim & " (Stadion ID)"
                                        ors.Add(fields(1), os)
                                    End If
                                End If
                                ' Each line is created against the order it belongs to and is
                                ' added only after its values pass validation.
                                po = New PurchaseOrderLine(os)
                                ' Setting an unknown article number throws. The catch then tries
                                ' the external databases before giving up on the file.
                                Try
                                    po.ArticleNo = fields(5)
                                Catch ex As Exception
                                    If smExt.Count > 0 Then
                                        For Each extDb As ExternalDatabase In smExt
                                            ' A database is searched without asking when it does
                                            ' not require verification or when no delegate was
                                            ' given. Otherwise the user's answer decides. The
                                            ' first database that yields an article ends the
                                            ' search.
                                            If Not extDb.VerifyEDI OrElse VerifyLookupDelegate Is Nothing OrElse VerifyLookupDelegate("Finner ikke vare " & fields(5) & " søke i " & extDb.Name & "?") Then
                                                Dim foundArticle As Article = Nothing
                                                Try
                                                    ' A lookup that throws stops the whole file with a
                                                    ' connection message. It does not move on to the
                                                    ' next database.
                                                    foundArticle = ExternalDatabase.GetArticle(extDb, fields(5), ExternalDatabase.GetArticleValueType.EanNo)
                                                Catch exe As Exception
                                                    errorMessage = fs.Name & ": Innlesning stoppet. Ikke kontakt med " & extDb.Name & " og vare " & fields(5) & " ikke funnet"
                                                    GoTo stopEDI
                                                End Try
                                                If foundArticle IsNot Nothing Then
                                                    ' The found article is saved locally before the line
                                                    ' is retried, so the retry can resolve the number
                                                    ' against the local database.
                                                    If foundArticle.IsValid Then
                                                        foundArticle.AcceptChanges()
                                                    Else
                                                        errorMessage = fs.Name & ": Kunne ikke lagre vare fra sentralt register" & vbCrLf & "(" & foundArticle.Error & ")"
                                                        GoTo stopEDI
                                                    End If
                                                    Try
                                                        po.ArticleNo = fields(5)
                                                        Exit For
                                                    Catch exa As Exception
                                                        errorMessage = fs.Name & ": Vare feilet etter nedlastning fra sentralt register: " & exa.Message
                                                        GoTo stopEDI
                                                    End Try
                                                End If
                                            End If
                                        Next
                                        ' An article ID still at 0 after all databases were tried,
                                        ' or skipped by the user, stops the file.
                                        If po.Article.ID = 0 Then
                                            errorMessage = fs.Name & ": Innlesning stoppet. Vare " & fields(5) & " ikke funnet verken lokalt eller i sentral database"
                                            GoTo stopEDI
                                        End If
                                    Else
                                        errorMessage = fs.Name & ": Innlesning stoppet. Vare " & fields(5) & " ikke funnet"
                                        GoTo stopEDI
                                    End If
                                End Try
                                ' Count, discount and price are assigned from strings and
                                ' converted implicitly. A value that cannot be converted throws
                                ' and ends up in the outer catch.
                                po.Count = fields(6)
                                po.Discount = fields(7)
                                po.Price = fields(8)
                                If Not po.IsValid Then
                                    errorMessage = fs.Name & ": linje feilet: " & po.Error
                                    GoTo stopEDI
                                End If
                                os.OrderLines.Add(po)
                            End If
                        Loop
' Every error path jumps here so that the file and the FTP stream are closed before the outcome is
' decided.
stopEDI:
                        st.Close()
                        ftp.CloseStream()
                        ' All orders are validated before any is saved, so one invalid order
                        ' prevents every order in the file from being saved.
                        If String.IsNullOrEmpty(errorMessage) Then
                            For Each por As PurchaseOrder In ors.Values
                                If Not por.IsValid Then
                                    errorMessage = fs.Name & ": Bestilling kan ikke lagres med feil: " & por.Error
                                    Exit For
                                End If
                            Next
                        End If
                        ' Orders are saved one at a time. If a later save fails, the earlier
                        ' orders of the same file stay saved.
                        If String.IsNullOrEmpty(errorMessage) Then
                            For Each por As PurchaseOrder In ors.Values
                                Try
                                    por.Save()
                                Catch ex As Exception
                                    errorMessage = fs.Name & ": Feilmelding ved lagring av bestilling: " & ex.Message
                                    Exit For
                                End Try
                            Next
                        End If
                        ' A clean file is moved to the archive folder. A failed file goes to the
                        ' error folder, and its message is returned at once, so later files wait
                        ' for the next run.
                        If String.IsNullOrWhiteSpace(errorMessage) Then
                            'Det gikk bra, flytt fil til arkivet
                            ftp.RenameFile("bestilling/aktiv/" & fs.Name, "../arkiv/" & fs.Name)
                        Else
                            ftp.RenameFile("Bestilling/Aktiv/" & fs.Name, "../Feil/" & fs.Name)
                            Return errorMessage
                        End If

                    End If
                End If
            Next
        Catch ex As Net.WebException
            ' Connection and other unexpected failures are returned as text rather than thrown,
            ' which lets bw_DoWork collect them.
            If ex.Response IsNot Nothing Then
                Return "Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message & _
                vbCrLf & "Serversvar: " & DirectCast(ex.Response, Net.FtpWebResponse).StatusDescription
            Else
                Return "Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message
            End If
        Catch ex As Exception
            Return "Noe gikk galt ved oppkobling til FTP" & vbCrLf & vbCrLf & ex.Message
        End Try
        ' Reached only when every file was handled without error.
        ftp.CloseStream()
        ftp = Nothing
        Return String.Empty
    End Function

#End Region

#Region "Send routines"

    ''' <summary>
    ''' Writes the order as "ALTALIO&lt;order id&gt;.txt" into the URI path. SFTP failures are
    ''' rethrown, while FTP failures are returned as the message text. Returns an empty string on
    ''' success.
    ''' </summary>
    Private Shared Function SendALTALIO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal order As PurchaseOrder, _
                                             ByVal SendInfo As SendInfo) As String
        If Not FTPServer.Contains("//") Then FTPServer = "ftp://" & FTPServer
        Dim u As New Uri(FTPServer)
        If u.Scheme.ToLower = "sftp" Then
            Using sftp As New Renci.SshNet.SftpClient(u.Host, If(u.IsDefaultPort, 22, u.Port), UserName, Password)
                Dim status As New JSWC.Status("Kobler opp til sftp server...")
                Try
                    sftp.Connect()
                    ' The file name is built from the order ID, so sending the same order again
                    ' targets the same remote name.
                    SendAltalioStream(sftp.OpenWrite(u.AbsolutePath & "/ALTALIO" & order.ID & ".txt"), status, order, SendInfo)
                Catch ex As Exception
                    Throw
                Finally
                    status.Unload()
                End Try
            End Using
        Else
            Dim status As New JSWC.Status("Kobler opp til ftp server...")
            Try
                Dim ftp As New PELLANOR.Ftp
                ftp.Server = u.Host
                ftp.Port = If(u.IsDefaultPort, 21, u.Port)
                ftp.User = UserName
                ftp.Password = Password
                SendAltalioStream(ftp.UploadFile(u.AbsolutePath & "/ALTALIO" & order.ID & ".txt"), status, order, SendInfo)
                ftp.CloseStream()
            Catch ex As Exception
                ' Returning the message instead of throwing matches the string contract of
                ' SendPurchaseOrder.
                Return ex.Message
            Finally
                status.Unload()
            End Try
        End If
        Return String.Empty
    End Function

    Private Shared Sub SendAltalioStream(ByVal st As Stream, ByVal status As JSWC.Status, order As PurchaseOrder, _
                                             ByVal SendInfo As SendInfo)
        status.DisplayText("Sender bestillingen...")
        Using sw As New StreamWriter(st)
            Dim fields As New List(Of String)
            fields.Add("H")
            fields.Add("ALTALIO")
            ' Both organisation numbers are normalised by FixCompanyNo, so "123 456 789 MVA" is
            ' written as "NO123456789MVA".
            fields.Add(FixCompanyNo(order.Supplier.CompanyNo))
            fields.Add(FixCompanyNo(SendInfo.CompanyNo))
            fields.Add(order.ID)
            fields.Add(order.Supplier.CustomerNo)
            ' A blank GLN is written as an empty field, which keeps the field positions stable.
            If String.IsNullOrWhiteSpace(SendInfo.Gln) Then fields.Add(String.Empty) Else fields.Add(SendInfo.Gln)
            If String.IsNullOrWhiteSpace(order.Supplier.GLN) Then fields.Add(String.Empty) Else fields.Add(order.Supplier.GLN)
            fields.Add(order.Reference)
            ' This date is never earlier than the moment of sending: a delivery date in the past
            ' is replaced by the current time. The unadjusted delivery date follows as the last
            ' header field.
            fields.Add(If(order.DeliveryDate < Now, Now, order.DeliveryDate).ToString("yyyy-MM-dd"))
            fields.Add(order.Employee.Name)
            fields.Add(order.Employee.Phone)
            fields.Add(order.Employee.Email)
            fields.Add(order.DeliveryDate.ToString("yyyy-MM-dd"))
            sw.WriteLine(Join(fields.ToArray, vbTab))
            For l As Integer = 0 To order.OrderLines.Count - 1
                Dim fieldsQual As New List(Of String)
                Dim fieldsValue As New List(Of String)
                ' Collects the line's identifiers in priority order and writes only the first one.
                ' The internal article number comes first for the Internal layout, then the
                ' supplier number, GTIN, PROD and NOBB. The article number with an empty qualifier
                ' is always added last as a fallback.
                If order.Supplier.PurchaseOrderLayout = PrintPurchaseOrder.PurchaseOrderLayout.Internal Then
                    fieldsQual.Add(String.Empty)
                    fieldsValue.Add(order.OrderLines.Item(l).Article.ArticleNo)
                End If
                ' The supplier article number is offered only when the article's own supplier is
                ' the supplier of this order. The size/colour supplier number wins over the
                ' article's.
                If order.OrderLines.Item(l).Article.Supplier.ID = order.Supplier.ID Then
                    If order.OrderLines.Item(l).SizeColorID > 0 AndAlso Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).SizeColor.SupplierArtNo) Then
                        fieldsQual.Add("SUP")
                        fieldsValue.Add(order.OrderLines.Item(l).SizeColor.SupplierArtNo)
                    ElseIf Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).Article.SupplierArticleNo) Then
                        fieldsQual.Add("SUP")
                        fieldsValue.Add(order.OrderLines.Item(l).Article.SupplierArticleNo)
                    End If
                End If
                ' For GTIN, a size/colour EAN is preferred over the article's first EAN.
                If order.OrderLines.Item(l).SizeColorID > 0 AndAlso Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).SizeColor.EanNoString) Then
                    fieldsQual.Add("GTIN")
                    fieldsValue.Add(order.OrderLines.Item(l).SizeColor.EanNoString)
                ElseIf Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).Article.FirstEanNo) Then
                    fieldsQual.Add("GTIN")
                    fieldsValue.Add(order.OrderLines.Item(l).Article.FirstEanNo)
                End If

                If Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).Article.ProducerArticleNo) Then
                    fieldsQual.Add("PROD")
                    fieldsValue.Add(order.OrderLines.Item(l).Article.ProducerArticleNo)
                End If
                If Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).Article.NobbNo) Then
                    fieldsQual.Add("NOBB")
                    fieldsValue.Add(order.OrderLines.Item(l).Article.NobbNo)
                End If
                fieldsQual.Add(String.Empty)
                fieldsValue.Add(order.OrderLines.Item(l).Article.ArticleNo)
                fields = New List(Of String)
                fields.Add("L")
                ' Only the first value and its qualifier go into the L record. For example, an
                ' article from another supplier that has an EAN is sent as its EAN with qualifier
                ' GTIN.
                fields.Add(fieldsValue.Item(0))
                fields.Add(fieldsQual.Item(0))
                fields.Add(order.OrderLines.Item(l).Description)
                fields.Add(order.OrderLines.Item(l).Count.ToString(Globalization.NumberFormatInfo.InvariantInfo))
                ' The unit code is the article unit's UNECERec20 value, with "NAR" used when the
                ' article has no unit or the unit has no code.
                If order.OrderLines.Item(l).Article.Unit.ID = 0 OrElse String.IsNullOrEmpty(order.OrderLines.Item(l).Article.Unit.UNECERec20) Then
                    fields.Add("NAR")
                Else
                    fields.Add(order.OrderLines.Item(l).Article.Unit.UNECERec20)
                End If
                sw.WriteLine(Join(fields.ToArray, vbTab))
                Dim info() As String = order.OrderLines.Item(l).Info?.Split({vbCrLf, vbLf}, StringSplitOptions.None)
                If info IsNot Nothing AndAlso (info.Length > 1 Or Not String.IsNullOrWhiteSpace(info(0))) Then
                    For Each a As String In info
                        sw.WriteLine("I" & vbTab & a)
                    Next
                End If
            Next
            ' The count is the total number of order lines, which equals the number of L records
            ' written.
            sw.WriteLine("F" & vbTab & order.OrderLines.Count)
        End Using
    End Sub


    ''' <summary>
    ''' Sends the order as Stand013 XML over SFTP or FTP. The transport and error handling are the
    ''' same as in SendALTALIO.
    ''' </summary>
    Private Shared Function SendStand013(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal order As PurchaseOrder, _
                                             ByVal SendInfo As SendInfo) As String
        If Not FTPServer.Contains("//") Then FTPServer = "ftp://" & FTPServer
        Dim u As New Uri(FTPServer)
        If u.Scheme.ToLower = "sftp" Then
            Using sftp As New Renci.SshNet.SftpClient(u.Host, If(u.IsDefaultPort, 22, u.Port), UserName, Password)
                Dim status As New JSWC.Status("Kobler opp til sftp server...")
                Try
                    sftp.Connect()
                    SendStand013Stream(sftp.OpenWrite(u.AbsolutePath & "/ALTALIO" & order.ID & ".xml"), status, order, SendInfo)
                Catch ex As Exception
                    Throw
                Finally
                    status.Unload()
                End Try
            End Using
        Else
            Dim status As New JSWC.Status("Kobler opp til ftp server...")
            Try
                Dim ftp As New PELLANOR.Ftp
                ftp.Server = u.Host
                ftp.Port = If(u.IsDefaultPort, 21, u.Port)
                ftp.User = UserName
                ftp.Password = Password
                SendStand013Stream(ftp.UploadFile(u.AbsolutePath & "/ALTALIO" & order.ID & ".txt"), status, order, SendInfo)
                ftp.CloseStream()
            Catch ex As Exception
                Return ex.Message
            Finally
                status.Unload()
            End Try
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds a Stand013 interchange holding one order. The sender and receiver are the buyer's and
    ''' supplier's GLNs, and there is one item per order line. The result is serialized straight
    ''' into the given stream.
    ''' </summary>
    Private Shared Sub SendStand013Stream(ByVal st As Stream, ByVal status As JSWC.Status, order As PurchaseOrder, _
                                             ByVal SendInfo As SendInfo)
        status.DisplayText("Genererer XML av bestillingen...")
        Dim interchange As New Stand013.Interchange
        interchange.Envelope = New Stand013.Envelope
        ' The clock's tick count gives each interchange a fresh numeric id.
        interchange.Envelope.InterchangeId = Now.Ticks
        interchange.Envelope.From = SendInfo.Gln
        interchange.Envelope.To = order.Supplier.GLN
        interchange.Envelope.Date = Now
        Dim xorder As New Stand013.OrderType
        xorder.MessageVersion = "STAND013 v1.0"
        xorder.OrderHeader = New Stand013.OrderHeaderType
        xorder.OrderHeader.OrderType = Stand013.OrderHeaderTypeOrderType.Item220
        ' The order number is the purchase order's database ID, matching the ALTALIO file name.
        xorder.OrderHeader.OrderNumber = order.ID
        xorder.OrderHeader.OrderResponse = Stand013.MessageResponseType.Z1
        xorder.OrderHeader.RequestedDeliveryDate = New Stand013.DateType
        xorder.OrderHeader.RequestedDeliveryDate.DateCode = CStr(2) 'Requested delivery date
        xorder.OrderHeader.RequestedDeliveryDate.Date = order.DeliveryDate
        xorder.OrderHeader.Supplier = New Stand013.PartyType
        xorder.OrderHeader.Supplier.LocationId = order.Supplier.GLN
        xorder.OrderHeader.Buyer = New Stand013.PartyType
        xorder.OrderHeader.Buyer.LocationId = SendInfo.Gln
        xorder.OrderHeader.Buyer.Name = Setup.SharedName
        ' Only the digits of the buyer's organisation number are kept.
        xorder.OrderHeader.Buyer.OrgNumber = UBL.GetOnlyDigits(SendInfo.CompanyNo)
        Dim xorderLines As New List(Of Stand013.OrderItemsType)

        For l As Integer = 0 To order.OrderLines.Count - 1
            Dim xline As New Stand013.OrderItemsType
            ' Item numbers start at 1 and follow the order line sequence.
            xline.LineItemNum = l + 1
            xline.ProductIdentification = New Stand013.ProductIdentificationType
            ' The buyer's product id is always sent. The supplier id and GTIN follow the same
            ' precedence as in the ALTALIO text format.
            xline.ProductIdentification.BuyersProductId = order.OrderLines.Item(l).ArticleNo
            If order.OrderLines.Item(l).Article.Supplier.ID = order.Supplier.ID Then
                If order.OrderLines.Item(l).SizeColorID > 0 AndAlso Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).SizeColor.SupplierArtNo) Then
                    xline.ProductIdentification.SuppliersProductId = order.OrderLines.Item(l).SizeColor.SupplierArtNo
                ElseIf Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).Article.SupplierArticleNo) Then
                    xline.ProductIdentification.SuppliersProductId = order.OrderLines.Item(l).Article.SupplierArticleNo
                End If
            End If
            If order.OrderLines.Item(l).SizeColorID > 0 AndAlso Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).SizeColor.EanNoString) Then
                xline.ProductIdentification.GTIN = order.OrderLines.Item(l).SizeColor.EanNoString
            ElseIf Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).Article.FirstEanNo) Then
                xline.ProductIdentification.GTIN = order.OrderLines.Item(l).Article.FirstEanNo
            End If
            xline.PackageUnitType = "CU" 'Want consumer units
            xline.Description = order.OrderLines.Item(l).Description
            xline.QuantityOrdered = order.OrderLines.Item(l).Count
            ' Free text with code PUR is added only when the line's info is not blank.
            If Not String.IsNullOrWhiteSpace(order.OrderLines.Item(l).Info) Then
                xline.FreeText = {New Stand013.FreeTextType}
                xline.FreeText(0).Code = "PUR" 'Purchase order line info
                xline.FreeText(0).Text = order.OrderLines.Item(l).Info
            End If
            xorderLines.Add(xline)
        Next
        xorder.OrderDetails = xorderLines.ToArray
        xorder.OrderSummary = New Stand013.EanSummaryType
        ' The summary's line count is taken from the detail array just built, so the two always
        ' agree.
        xorder.OrderSummary.NumberOfLineItems = xorder.OrderDetails.Length
        interchange.Order = {xorder}
        Dim xmls As New Xml.Serialization.XmlSerializer(GetType(Stand013.Interchange))
        xmls.Serialize(st, interchange)

    End Sub

    ''' <summary>
    ''' Writes an EFO/NELFO order file named "B4&lt;order id&gt;.txt" in Windows-1252 to the FTP
    ''' working directory. There is one BH header and one BL record per line, and MakeFields pads
    ''' them to 49 and 14 fields. Exceptions are not caught here.
    ''' </summary>
    Private Shared Function SendEFO_NELFO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, _
                                        ByVal Format As EdiFormatEnum, ByVal order As PurchaseOrder, _
                                        ByVal SendInfo As SendInfo) As String
        Dim ftp As New PELLANOR.Ftp
        ' The address is used as a plain server name, without the URI parsing done by the ALTALIO
        ' and Stand013 senders.
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Dim sw As StreamWriter = New StreamWriter(ftp.UploadFile("B4" & order.ID & ".txt"), System.Text.Encoding.GetEncoding(1252))
        Dim fields As New List(Of String)
        fields.Add("BH")
        fields.Add("EFONELFO") 'EFONELFO, or GROCY
        fields.Add("4.0")
        fields.Add(FixCompanyNo(order.Supplier.CompanyNo))
        fields.Add(FixCompanyNo(SendInfo.CompanyNo))
        fields.Add(order.ID)
        fields.Add(order.Supplier.CustomerNo)
        fields.Add(String.Empty) 'ourId
        fields.Add(String.Empty) 'Reference
        fields.Add(String.Empty) 'Department
        fields.Add(String.Empty) 'Order type
        fields.Add(String.Empty) 'customerReference
        ' Each GLN takes two fields, the qualifier "E" and the value, or two empty fields when the
        ' GLN is blank.
        If String.IsNullOrWhiteSpace(SendInfo.Gln) Then
            fields.Add(String.Empty)
            fields.Add(String.Empty)
        Else
            fields.Add("E")
            fields.Add(SendInfo.Gln)
        End If
        If String.IsNullOrWhiteSpace(order.Supplier.GLN) Then
            fields.Add(String.Empty)
            fields.Add(String.Empty)
        Else
            fields.Add("E")
            fields.Add(order.Supplier.GLN)
        End If
        fields.Add(String.Empty) 'PS code
        ' The reference is cut to 25 characters and written twice, in adjacent fields.
        fields.Add(Left(order.Reference, 25))
        fields.Add(Left(order.Reference, 25)) 'Reference
        fields.Add("E")
        fields.Add(String.Empty)
        fields.Add(String.Empty)
        fields.Add(order.DeliveryDate.ToString("yyyyMMdd"))
        fields.Add(String.Empty)
        fields.Add(String.Empty) 'Orderstamp
        fields.Add(String.Empty) 'Order date type
        fields.Add(String.Empty) 'Order date
        fields.Add(String.Empty) 'Specific instructions
        fields.Add(String.Empty) 'Free text
        fields.Add(String.Empty) 'Invoice type
        fields.Add(String.Empty) 'invoice begin date
        fields.Add(String.Empty) 'invoice end dat
        fields.Add(String.Empty) 'salesperson
        fields.Add(String.Empty) 'route
        fields.Add(String.Empty) 'Free text
        fields.Add(String.Empty) 'Setup free text
        fields.Add(String.Empty) 'Setup free text
        ' Buyer name, phone and email are cut to 35, 15 and 60 characters.
        fields.Add(Left(order.Employee.Name, 35)) 'buyer name
        fields.Add(Left(order.Employee.Phone, 15)) 'phone number
        fields.Add(String.Empty) 'fax number
        fields.Add(String.Empty) 'delivery terms
        fields.Add(Left(order.Employee.Email, 60)) 'e-mail
        ' The header built above has 42 values, and MakeFields pads it with empty fields to 49.
        sw.WriteLine(MakeFields(fields, ";"c, 49))

        For l As Integer = 0 To order.OrderLines.Count - 1
            Dim useEan As String = String.Empty
            ' The type code tells the receiver what the identifier is, as the existing comment
            ' spells out.
            Dim ArtNoType As Integer '2=GTIN, 3=Produsentens, 0=leverandørens
            ' A size/colour EAN wins over everything else. It is read through a freshly loaded
            ' SizeColor.
            If order.OrderLines.Item(l).SizeColorID > 0 Then
                Dim sc As New SizeColor(order.OrderLines.Item(l).SizeColorID)
                If sc.EanNoString <> String.Empty Then
                    ArtNoType = 2
                    useEan = sc.EanNoString
                End If
            End If
            ' Without a size/colour EAN, the precedence is the article's first EAN, then the
            ' producer number, then the supplier number, the NOBB number or the article number.
            ' The last three all use type 0.
            If useEan = String.Empty Then
                If order.OrderLines.Item(l).Article.FirstEanNo <> String.Empty Then
                    ArtNoType = 2
                    useEan = order.OrderLines.Item(l).Article.FirstEanNo
                ElseIf order.OrderLines.Item(l).Article.ProducerArticleNo <> String.Empty Then
                    ArtNoType = 3
                    useEan = order.OrderLines.Item(l).Article.ProducerArticleNo
                Else
                    ArtNoType = 0
                    If order.OrderLines.Item(l).Article.SupplierArticleNo <> String.Empty Then
                        useEan = order.OrderLines.Item(l).Article.SupplierArticleNo
                    ElseIf order.OrderLines.Item(l).Article.NobbNo <> String.Empty Then
                        useEan = order.OrderLines.Item(l).Article.NobbNo
                    Else
                        useEan = order.OrderLines.Item(l).Article.ArticleNo
                    End If
                End If
            End If
            fields = New List(Of String)
            fields.Add("BL")
            fields.Add(l + 1)
            fields.Add(order.ID)
            fields.Add(ArtNoType)
            ' The identifier is cut to 14 characters.
            fields.Add(Left(useEan, 14))
            fields.Add(Left(order.OrderLines.Item(l).Description, 30))
            ' Descriptions longer than 30 characters continue into a second field of up to 30
            ' more. For example, a 45-character text is split 30 + 15, and anything past 60 is
            ' dropped.
            If order.OrderLines.Item(l).Description.Length > 30 Then
                fields.Add(Left(order.OrderLines.Item(l).Description.Substring(30), 30)) 'Description line 2
            Else
                fields.Add(String.Empty)
            End If
            ' The quantity is sent in hundredths without decimals. For example, 2.5 becomes "250".
            fields.Add((order.OrderLines.Item(l).Count * 100).ToString("0"))
            fields.Add("EA")
            fields.Add(Left(order.OrderLines.Item(l).ArticleNo, 25))
            ' Ten values, padded to 14 fields.
            sw.WriteLine(MakeFields(fields, ";"c, 14))
        Next

        ' Closing the writer flushes the buffered text into the upload stream before the FTP
        ' stream itself is closed.
        sw.Close()
        ftp.CloseStream()
        ftp = Nothing
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same file layout as SendEFO_NELFO. Here both GLN pairs are left empty, and every line uses
    ''' type 0 with the article's supplier article number.
    ''' </summary>
    Private Shared Function SendMalorama(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, _
                                        ByVal Format As EdiFormatEnum, ByVal order As PurchaseOrder, _
                                        ByVal SendInfo As SendInfo) As String
        Dim ftp As New PELLANOR.Ftp
        ftp.Server = FTPServer
        ftp.User = UserName
        ftp.Password = Password
        Dim sw As StreamWriter = New StreamWriter(ftp.UploadFile("B4" & order.ID & ".txt"), System.Text.Encoding.GetEncoding(1252))
        Dim fields As New List(Of String)
        fields.Add("BH")
        fields.Add("EFONELFO") 'EFONELFO, or GROCY
        fields.Add("4.0")
        fields.Add(FixCompanyNo(order.Supplier.CompanyNo))
        fields.Add(FixCompanyNo(SendInfo.CompanyNo))
        fields.Add(order.ID)
        fields.Add(order.Supplier.CustomerNo)
        fields.Add(String.Empty) 'ourId
        fields.Add(String.Empty) 'Reference
        fields.Add(String.Empty) 'Department
        fields.Add(String.Empty) 'Order type
        fields.Add(String.Empty) 'customerReference
        ' These four empty fields take the place of the GLN qualifier/value pairs that
        ' SendEFO_NELFO fills.
        fields.Add(String.Empty)
        fields.Add(String.Empty)
        fields.Add(String.Empty)
        fields.Add(String.Empty)
        fields.Add(String.Empty) 'PS code
        fields.Add(Left(order.Reference, 25))
        fields.Add(Left(order.Reference, 25)) 'Reference
        fields.Add("E")
        fields.Add(String.Empty)
        fields.Add(String.Empty)
        fields.Add(order.DeliveryDate.ToString("yyyyMMdd"))
        fields.Add(String.Empty)
        fields.Add(String.Empty) 'Orderstamp
        fields.Add(String.Empty) 'Order date type
        fields.Add(String.Empty) 'Order date
        fields.Add(String.Empty) 'Specific instructions
        fields.Add(String.Empty) 'Free text
        fields.Add(String.Empty) 'Invoice type
        fields.Add(String.Empty) 'invoice begin date
        fields.Add(String.Empty) 'invoice end dat
        fields.Add(String.Empty) 'salesperson
        fields.Add(String.Empty) 'route
        fields.Add(String.Empty) 'Free text
        fields.Add(String.Empty) 'Setup free text
        fields.Add(String.Empty) 'Setup free text
        fields.Add(Left(order.Employee.Name, 35)) 'buyer name
        fields.Add(Left(order.Employee.Phone, 15)) 'phone number
        fields.Add(String.Empty) 'fax number
        fields.Add(String.Empty) 'delivery terms
        fields.Add(Left(order.Employee.Email, 60)) 'e-mail
        sw.WriteLine(MakeFields(fields, ";"c, 49))

        For l As Integer = 0 To order.OrderLines.Count - 1
            Dim ArtNoType As Integer = 0
            Dim artNo As String
            ' The supplier article number is used without any fallback, so an article without one
            ' is sent with an empty identifier.
            artNo = order.OrderLines.Item(l).Article.SupplierArticleNo
            fields = New List(Of String)
            fields.Add("BL")
            fields.Add(l + 1)
            fields.Add(order.ID)
            fields.Add(ArtNoType)
            fields.Add(Left(artNo, 14))
            fields.Add(Left(order.OrderLines.Item(l).Description, 30))
            If order.OrderLines.Item(l).Description.Length > 30 Then
                fields.Add(Left(order.OrderLines.Item(l).Description.Substring(30), 30)) 'Description line 2
            Else
                fields.Add(String.Empty)
            End If
            fields.Add((order.OrderLines.Item(l).Count * 100).ToString("0"))
            fields.Add("EA")
            fields.Add(Left(order.OrderLines.Item(l).ArticleNo, 25))
            sw.WriteLine(MakeFields(fields, ";"c, 14))
        Next

        sw.Close()
        ftp.CloseStream()
        ftp = Nothing
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the values as one line joined by the separator.
    ''' </summary>
    Private Shared Sub Write(ByVal SW As StreamWriter, ByVal separator As Char, ByVal ParamArray value() As String)
        SW.WriteLine(Join(value, separator))
    End Sub
    ''' <summary>
    ''' Joins the values into one delimited record of at least NoOfFields fields. For example,
    ''' values a, b and c with 5 fields give "a;b;c;;". Extra values beyond NoOfFields are kept.
    ''' </summary>
    Private Shared Function MakeFields(ByVal values As List(Of String), ByVal separator As Char, ByVal NoOfFields As Integer) As String
        Dim l As New List(Of String)
        For Each s As String In values
            ' A separator inside a value is replaced by a space, so "A;B" is written as "A B" and
            ' the field count is preserved.
            l.Add(s.Replace(separator, " "))
        Next
        Do While l.Count < NoOfFields
            l.Add(String.Empty)
        Loop
        Return Join(l.ToArray, separator)
    End Function

    ''' <summary>
    ''' Normalises an organisation number to "NO" + nine characters + "MVA". Empty input gives an
    ''' empty result.
    ''' </summary>
    Private Shared Function FixCompanyNo(ByVal value As String) As String
        ' Lowercases the value and removes spaces and every "mva" and "no", then keeps nine
        ' characters. For example, "NO 123 456 789 MVA" becomes "123456789". Any "no" inside the
        ' value is removed too.
        Dim companyNo As String = Left(value.ToLower.Replace(" ", "").Replace("mva", "").Replace("no", ""), 9)
        ' Only a non-empty result gets the prefix and suffix, so a blank number is not written as
        ' "NOMVA".
        If companyNo <> String.Empty Then
            Return "NO" & companyNo & "MVA"
        End If
        Return companyNo
    End Function

#End Region

End Class
