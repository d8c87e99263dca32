' Stores a supplier's EDI connection settings (type, format, server address and credentials) in
' the SupplierEdis table through the ObjectBase fetch, save and delete overrides. It also holds
' shared routines that exchange files with suppliers over FTP or SFTP. ReadPackingList picks a
' format-specific reader; each reader finds the matching file and parses it into PackingListLine
' items, and two fixed-width readers also create or update articles as they go. SendPurchaseOrder
' writes tab-separated, semicolon-separated or XML order files straight into an upload stream.
' ImportPurchaseOrdersAsync runs ImportPurchaseOrders on a background worker for every stored row
' with EdiType 1 and emails the collected warnings.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Globalization
Imports PELLANOR
Imports JSWC
Imports Renci.SshNet
Imports System.IO
Imports System.Net

<ALTALIOClass("Supplier,EdiType,EdiFormat,Address,UserName,Password", "Supplier", "EDI oppsett lev.", "Edi oppsett lev.")> _
Public Class SupplierEdi
  Inherits ObjectBase

  ''' <summary>
  ''' Supplier key as read from SupplierEdis. A NULL SupplierId becomes 0, because assigning Nothing
  ''' to an Int32 gives zero. The Supplier property builds its object from this value the first time
  ''' it is read.
  ''' </summary>
  Private mSupplierId As Int32
  ''' <summary>
  ''' Created lazily by the Supplier property. SaveMe passes both this object and mSupplierId to
  ''' IsNullIDDB to produce the SupplierId parameter.
  ''' </summary>
  Private mSupplier As Supplier
  ''' <summary>
  ''' Stored as its numeric value; bw_DoWork selects connections by comparing the stored number with
  ''' 1.
  ''' </summary>
  Private mEdiType As EdiTypeEnum
  Private mEdiFormat As EdiFormatEnum
  ''' <summary>
  ''' Taken as the FTPServer argument by the Read and Send routines. Routines that parse it as a Uri
  ''' switch to SftpClient when its scheme is sftp.
  ''' </summary>
  Private mAddress As String
  Private mUserName As String
  ''' <summary>
  ''' Written to and read from the Password column unchanged, and passed as-is to the FTP or SFTP
  ''' client.
  ''' </summary>
  Private mPassword As String

  ''' <summary>
  ''' Appended after the validity message when SaveMe refuses an invalid object.
  ''' </summary>
  Private mError As String

  ''' <summary>
  ''' SaveMe treats an instance whose mID is still 0 as new and inserts it.
  ''' </summary>
  Public Sub New()
    MyBase.Init()
  End Sub

  Public Sub New(ByVal Id As Int32)
    MyBase.Init()
    ' Only positive ids are fetched. The filter is mSqlId followed by the number, so with mSqlId
    ' set to SupplierEdiId an Id of 7 gives SupplierEdiId=7. An unknown id leaves the initial
    ' values, because FetchMe then returns False.
    If Id > 0 Then
      Me.Fetch(mSqlId & "=" & Id)
    End If
  End Sub

  ''' <summary>
  ''' Read-only. The linked supplier is created on first access from mSupplierId, so a later change
  ''' to mSupplierId, for example by FetchMe, does not replace an object that already exists.
  ''' </summary>
  <ALTALIOAttribute(CType(2, PropertyType), "", 150, "Leverandør")> _
  Public ReadOnly Property Supplier() As Supplier
    Get
      If mSupplier Is Nothing Then
        mSupplier = New Supplier(Me.mSupplierId)
        ' The subscription lets LinkedIdChanged mark this row dirty when the supplier gets or
        ' changes its ID, so the new SupplierId is written on a later save.
        AddHandler mSupplier.IdChanged, AddressOf LinkedIdChanged
      End If
      Return mSupplier
    End Get
  End Property

  <ALTALIOAttribute(CType(0, PropertyType), "", 120, "EDItype")> _
  Public Property EdiType() As EdiTypeEnum
    Get
      Return mEdiType
    End Get
    Set(ByVal value As EdiTypeEnum)
      ' ChangeProperty receives the backing field and the new value. The change event is raised
      ' only when it returns True, and every setter below follows the same pattern.
      If ChangeProperty(mEdiType, value) Then
        OnPropertyChange("EdiType")
      End If
    End Set
  End Property

  <ALTALIOAttribute(CType(0, PropertyType), "", 120, "EDIformat")> _
  Public Property EdiFormat() As EdiFormatEnum
    Get
      Return mEdiFormat
    End Get
    Set(ByVal value As EdiFormatEnum)
      If ChangeProperty(mEdiFormat, value) Then
        OnPropertyChange("EdiFormat")
      End If
    End Set
  End Property

  <ALTALIOAttribute(CType(0, PropertyType), "", 150, "Adresse")> _
  Public Property Address() As String
    Get
      Return mAddress
    End Get
    Set(ByVal value As String)
      If ChangeProperty(mAddress, value) Then
        OnPropertyChange("Address")
      End If
    End Set
  End Property

  <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Brukernavn")> _
  Public Property UserName() As String
    Get
      Return mUserName
    End Get
    Set(ByVal value As String)
      If ChangeProperty(mUserName, value) Then
        OnPropertyChange("UserName")
      End If
    End Set
  End Property

  <ALTALIOAttribute(CType(0, PropertyType), "{password}", 100, "Passord")> _
  Public Property Password() As String
    Get
      Return mPassword
    End Get
    Set(ByVal value As String)
      If ChangeProperty(mPassword, value) Then
        OnPropertyChange("Password")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Resets the editable values: empty strings, Stadion format and SendPurchaseOrder type.
  ''' mSupplierId and mSupplier are left as they are.
  ''' </summary>
  Protected Overrides Sub ClearMe()
    mAddress = String.Empty
    mEdiFormat = EdiFormatEnum.Stadion
    mEdiType = EdiTypeEnum.SendPurchaseOrder
    mPassword = String.Empty
    mUserName = String.Empty
  End Sub

  Protected Overrides Sub DeleteMe()
    ' Deletes by primary key through a parameter named after mSqlId, so the command reads "where
    ' SupplierEdiId=@SupplierEdiId".
    Dim SC As SqlCommand = SqlCon.CreateCommand
    SC.Parameters.AddWithValue(mSqlId, mID)
    SC.CommandText = "delete from SupplierEdis where " & mSqlId & "=@" & mSqlId
    ' The connection is opened only when it is closed, and Finally closes it, so a delete leaves
    ' it closed even after an error.
    If SqlCon.State = ConnectionState.Closed Then
      SqlCon.Open()
    End If
    Try
      SC.ExecuteNonQuery()
    Catch ex As SqlException
      ' SQL Server raises error 547 when a constraint such as a foreign key blocks the delete.
      ' That case becomes a WarningException naming the id and the referencing table taken from
      ' the error text; any other SQL error propagates unchanged.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Loads one row into the fields. With no reader it runs its own query and adds the filter as a
  ''' raw WHERE clause. When a reader is supplied it only advances that reader, so a caller can walk
  ''' several rows by passing the same reader back with closeReader False.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef Sqlreader As SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
    If Sqlreader Is Nothing Then
      Dim SC As SqlCommand = SqlCon.CreateCommand
      SC.CommandText = "Select SupplierEdiId, SupplierId, EdiType, EdiFormat, Address, UserName, Password from SupplierEdis"
      If filter <> "" Then
        SC.CommandText &= " where " & filter
      End If
      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      ' CloseConnection ties the connection to the reader, so any later Sqlreader.Close also
      ' closes SqlCon.
      Sqlreader = SC.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If Sqlreader.Read = True Then
      ' Column indexes follow the order of the SELECT list above, so reordering that list means
      ' changing these indexes as well.
      mID = Sqlreader.Item(0)
      If Sqlreader.IsDBNull(1) = True Then
        ' NULL becomes Nothing, which is 0 for the Int32 and enum fields. Text columns fall back
        ' to String.Empty instead.
        mSupplierId = Nothing
      Else
        mSupplierId = Sqlreader.GetInt32(1)
      End If
      If Sqlreader.IsDBNull(2) = True Then
        mEdiType = Nothing
      Else
        ' The integer is assigned straight to the enum, so a stored number that matches no enum
        ' member is kept as a raw value.
        mEdiType = Sqlreader.GetInt32(2)
      End If
      If Sqlreader.IsDBNull(3) = True Then
        mEdiFormat = Nothing
      Else
        mEdiFormat = Sqlreader.GetInt32(3)
      End If
      If Sqlreader.IsDBNull(4) = True Then
        mAddress = String.Empty
      Else
        mAddress = Sqlreader.GetString(4)
      End If
      If Sqlreader.IsDBNull(5) = True Then
        mUserName = String.Empty
      Else
        mUserName = Sqlreader.GetString(5)
      End If
      If Sqlreader.IsDBNull(6) = True Then
        mPassword = String.Empty
      Else
        mPassword = Sqlreader.GetString(6)
      End If

      ' With closeReader False the reader stays open for the caller's next call. The no-row branch
      ' below closes it in every case.
      If closeReader = True Then
        Sqlreader.Close()
      End If
      ' Freshly loaded data counts as unchanged and Normal. The empty property name passed to
      ' OnPropertyChange signals that any property may have changed.
      SetIsChanged(False)
      SetObjectState(IObjectBase.ObjectStateEnum.Normal)
      OnIdChanged()
      OnPropertyChange("")
      Return True
    Else
      Sqlreader.Close()
      Return False
    End If
  End Function

  ''' <summary>
  ''' Sets mSqlId, the key column name that the Id constructor and DeleteMe build their filters
  ''' from. It also gives the text fields empty values rather than Nothing.
  ''' </summary>
  Protected Overrides Sub InitMe()
    mAddress = String.Empty
    mPassword = String.Empty
    mUserName = String.Empty
    mSqlId = "SupplierEdiId"
  End Sub

  Protected Overrides Sub SaveMe()
    ' An invalid object throws a WarningException built from the class name and mError, and the
    ' database is not touched.
    If IsValid Then
      Dim SC As SqlCommand = SqlCon.CreateCommand
      ' IsNullIDDB receives both the linked Supplier object and the stored id and produces the
      ' SupplierId value.
      SC.Parameters.AddWithValue("SupplierId", IsNullIDDB(mSupplier, mSupplierId))
      SC.Parameters.AddWithValue("EdiType", mEdiType)
      SC.Parameters.AddWithValue("EdiFormat", mEdiFormat)
      SC.Parameters.AddWithValue("Address", mAddress)
      SC.Parameters.AddWithValue("UserName", mUserName)
      SC.Parameters.AddWithValue("Password", mPassword)

      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      ' An mID of 0 marks a row that is not stored yet, so it is inserted. Any other value updates
      ' that row.
      If mID = 0 Then
        ' OUTPUT inserted.SupplierEdiId returns the new identity in the same statement.
        ' ExecuteScalar reads it and ChangeProperty stores it in mID.
        SC.CommandText = "Insert into SupplierEdis (SupplierId, EdiType, EdiFormat, Address, UserName, Password) output inserted.SupplierEdiId Values (@SupplierId, @EdiType, @EdiFormat, @Address, @UserName, @Password)"
        ChangeProperty(mID, Convert.ToInt32(SC.ExecuteScalar))

        ' Raised after mID is set, so listeners that subscribed through IdChanged see the new key.
        OnIdChanged()
      Else
        SC.Parameters.AddWithValue("SupplierEdiId", mID)
        SC.CommandText = "Update SupplierEdis set SupplierId=@SupplierId, EdiType=@EdiType, EdiFormat=@EdiFormat, Address=@Address, UserName=@UserName, Password=@Password where SupplierEdiId=@SupplierEdiId"
        SC.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException(Me.GetClassName & " er ikke gyldig" & vbNewLine & mError)
    End If

  End Sub

  Private Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
    'if the id of a linked object has changed, we need to mark this instance as changed.
    ' this allows for a delayed save
    SetIsChanged(True)
    SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
    OnPropertyChange("")
  End Sub


  ''' <summary>
  ''' Starts the import without blocking the caller. DoWork runs on a thread-pool thread, and
  ''' RunWorkerCompleted reports the outcome by email.
  ''' </summary>
  Public Shared Sub ImportPurchaseOrdersAsync()
    Dim bw As New BackgroundWorker
    AddHandler bw.DoWork, AddressOf bw_DoWork
    AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
    bw.RunWorkerAsync()
  End Sub

  Private Shared Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    Dim warnings As New List(Of String)
    ' Do a time-consuming operation on a thread from the thread pool.
    For Each ediCon In New SmartList(Of SupplierEdi)("EdiType=" & 1)
      Dim error1 As String = ImportPurchaseOrders(ediCon.Address, ediCon.UserName, ediCon.Password, ediCon.EdiFormat, Nothing)
      If Not String.IsNullOrEmpty(error1) Then
        warnings.Add(error1)
      End If
    Next
    ' The warning list becomes e.Result. An exception thrown in this method reaches
    ' bw_RunWorkerCompleted as e.Error instead.
    e.Result = warnings
  End Sub

  Private Shared Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
    ' A cancelled run reports nothing. An exception produces one failure email plus
    ' Licence.ReportError. Otherwise any warnings go out together in a single email, joined by
    ' line breaks.
    If Not e.Cancelled Then
      If e.Error IsNot Nothing Then
        SetupUI.SendAdminEmail("Hent bestillinger feilet for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av bestillinger med EDI returnerte " & e.Error.Message)

        Licence.ReportError(e.Error)
      Else
        Dim l As List(Of String) = DirectCast(e.Result, List(Of String))
        If l IsNot Nothing AndAlso l.Count > 0 Then
          SetupUI.SendAdminEmail("Hent bestillinger advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av bestillinger med EDI returnerte følgende meldinger" & vbNewLine & vbNewLine & Join(l.ToArray, vbNewLine))
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Carries the buying company's organisation number and GLN into outgoing order headers. The text
  ''' formats pass CompanyNo through FixCompanyNo.
  ''' </summary>
  Public Class SendInfo
    Public Sub New(CompanyNo As String, Gln As String)
      Me.CompanyNo = CompanyNo
      Me.Gln = Gln
    End Sub
    Public CompanyNo As String
    Public Gln As String
  End Class

  ''' <summary>
  ''' Receives a yes/no question. ImportStadion searches an external database for a missing article
  ''' when this returns True, when the database does not require verification, or when no delegate
  ''' is given.
  ''' </summary>
  Public Delegate Function DoExternalDatabaseLookup(ByVal message As String) As Boolean

  ''' <summary>
  ''' Picks the reader for the format. Each reader returns Nothing when it finds no matching file,
  ''' and otherwise the lines it read. An unsupported format throws NotSupportedException, unlike
  ''' the two dispatchers below, which return an error text.
  ''' </summary>
  Public Shared Function ReadPackingList(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal Format As EdiFormatEnum, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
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
      Case Else
        Throw New NotSupportedException("Ugyldig format")
    End Select
  End Function

  ''' <summary>
  ''' Only the Stadion format can import orders. Any other format returns the text "Ugyldig format"
  ''' instead of throwing, so bw_DoWork records it as a warning.
  ''' </summary>
  Public Shared Function ImportPurchaseOrders(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal Format As EdiFormatEnum, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As String
    Select Case Format
      Case EdiFormatEnum.Stadion
        Return ImportStadion(FTPServer, UserName, Password, VerifyLookupDelegate)
      Case Else
        Return "Ugyldig format"
    End Select
  End Function

  ''' <summary>
  ''' Returns String.Empty on success, or an error text for the caller to show. Formats not listed
  ''' here return "Ugyldig format".
  ''' </summary>
  Public Shared Function SendPurchaseOrder(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal Format As EdiFormatEnum, ByVal order As PurchaseOrder, ByVal SendInfo As SendInfo) As String
    Select Case Format
      Case EdiFormatEnum.EFO_NELFO
        Return SendEFO_NELFO(FTPServer, UserName, Password, Format, order, SendInfo)
      Case EdiFormatEnum.Malorama
        Return SendMalorama(FTPServer, UserName, Password, Format, order, SendInfo)
      Case EdiFormatEnum.ALTALIO
        Return SendALTALIO(FTPServer, UserName, Password, order, SendInfo)
      Case EdiFormatEnum.Stand013
        Return SendStand013(FTPServer, UserName, Password, order, SendInfo)
      Case Else
        Return "Ugyldig format"
    End Select
  End Function

#Region "Pakkseddel"

  ''' <summary>
  ''' Collects lines from every file in the address's directory whose name begins with the
  ''' packing-list number and a dot. For number 123, files 123.txt and 123.2.txt both count, but
  ''' 1234.txt does not. Result stays Nothing when no file matches.
  ''' </summary>
  Private Shared Function ReadALTALIO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As List(Of PackingListLine) = Nothing
    ' An address without a scheme is treated as FTP, so a bare host and path can still be parsed
    ' by Uri. Only an explicit sftp scheme switches to SSH.
    If Not FTPServer.Contains("//") Then
      FTPServer = "ftp://" & FTPServer
    End If
    Dim fi As New System.Uri(FTPServer)
    If fi.Scheme.ToLower = "sftp" Then
      ' An address with no port number uses 22. The FTP branch falls back to 21 the same way.
      Using sftp As New Renci.SshNet.SftpClient(fi.Host, If(fi.IsDefaultPort, 22, fi.Port), UserName, Password)
        Dim status As New JSWC.Status("Kobler opp til sftp server...")
        Try
          sftp.Connect()

          status.DisplayText("Sjekker om det er filer på sftp til henting...")
          ' LocalPath is the decoded path of the address. Directory entries in the listing are
          ' skipped.
          For Each File In sftp.ListDirectory(fi.LocalPath)
            If Not File.IsDirectory AndAlso File.Name.StartsWith(PackingListNo & ".") Then
              status.DisplayText("Leser " & File.Name & "...")
              If Result Is Nothing Then
                Result = New List(Of PackingListLine)
              End If
              ' ReadAltalioStream disposes its StreamReader and with it the stream it receives, so
              ' each opened file is closed before the next one is read.
              Result.AddRange(ReadAltalioStream(sftp.OpenRead(File.FullName), status))
            End If
          Next
        Catch ex As Exception
          ' SFTP errors are rethrown unchanged. The FTP branch below wraps every error in a
          ' WarningException.
          Throw
        Finally
          status.Unload()
        End Try
      End Using
    Else
      ' The listing and the downloads use AbsolutePath, the path as written in the address, with a
      ' slash and the file name appended.
      Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
      Try

        Dim ftp As New Ftp
        ftp.Server = fi.Host
        ' The Ftp object takes only the host and port from the Uri. The credentials come from the
        ' separate parameters.
        ftp.Port = If(fi.IsDefaultPort, 21, fi.Port)
        ftp.User = UserName
        ftp.Password = Password
        For Each File In ftp.ListDirectoryDetails(fi.AbsolutePath)
          If Not File.IsDirectory AndAlso File.Name.StartsWith(PackingListNo & ".") Then
            status.DisplayText("Leser " & File.Name & "...")
            If Result Is Nothing Then
              Result = New List(Of PackingListLine)
            End If
            Result.AddRange(ReadAltalioStream(ftp.DownloadFile(fi.AbsolutePath & "/" & File.Name), status))
          End If
        Next
        ftp.CloseStream()
      Catch ex As WebException
        If ex.Response IsNot Nothing Then
          Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
        Else
          Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
        End If
      Catch ex As Exception
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      Finally
        status.Unload()
      End Try
    End If

    Return Result
  End Function

  ''' <summary>
  ''' Parses the tab-separated ALTALIO format line by line. H sets the order number, our id and the
  ''' currency for the lines that follow, L adds one PackingListLine, and F gives the expected line
  ''' count. Lines with other tags or the wrong number of fields are ignored.
  ''' </summary>
  Private Shared Function ReadAltalioStream(ByVal st As Stream, ByVal status As Status) As List(Of PackingListLine)
    Dim Result As New List(Of PackingListLine)
    Using SR As New StreamReader(st, System.Text.Encoding.UTF8)
      Dim Count As Int32 = 0
      Dim orderNo As String
      Dim ourID As Int32
      Dim currencyCode As String
      Dim totalLines As Int32

      ' The footer check below counts only L lines that had exactly seven fields, so a skipped L
      ' line also causes a mismatch.
      Do While st.CanRead = True AndAlso SR.EndOfStream = False
        Dim line As String = SR.ReadLine
        Count += 1
        status.DisplayText(Count & " linjer lest")

        ' Splits on tab. An empty line yields one empty field, which matches no tag.
        Dim fields() As String = line.Split(vbTab)
        Select Case fields(0)
          Case "H" 'Header
            ' A header needs exactly six fields. With any other count, the values from an earlier
            ' header stay in effect.
            If fields.Length = 6 Then
              orderNo = fields(2)
              ' TryParse writes 0 when it fails, so an unparsable id replaces an earlier header's
              ' id with 0.
              Int32.TryParse(fields(3), ourID)
              currencyCode = fields(5)
            End If
          Case "L" 'Line
            If fields.Length = 7 Then
              Dim newLine As New PackingListLine()
              newLine.OrderNo = orderNo
              newLine.OurId = ourID
              newLine.CurrencyCode = currencyCode

              ' Field 2 names the identifier type. gtin, elnr, nrf and nobb fill ArticleNo only,
              ' and sup fills both ArticleNo and SupplierArticleNo. Any other type leaves the
              ' article number unset.
              Select Case fields(2).ToLower
                Case "gtin", "elnr", "nrf", "nobb"
                  newLine.ArticleNo = fields(1)
                Case "sup"
                  newLine.ArticleNo = fields(1)
                  newLine.SupplierArticleNo = fields(1)
              End Select
              ' Numbers use the invariant culture, so "12.50" parses as 12.5. Count receives the
              ' TryParse result directly and becomes 0 on failure, whereas Price and Discount are
              ' assigned only when parsing succeeds.
              Decimal.TryParse(fields(4), NumberStyles.Any, NumberFormatInfo.InvariantInfo, newLine.Count)
              Dim parsedValue As Decimal
              If Decimal.TryParse(fields(5), NumberStyles.Any, NumberFormatInfo.InvariantInfo, parsedValue) = True Then newLine.Price = parsedValue
              If Decimal.TryParse(fields(6), NumberStyles.Any, NumberFormatInfo.InvariantInfo, parsedValue) = True Then newLine.Discount = parsedValue
              Result.Add(newLine)
            End If
          Case "F" 'Footer
            ' Only the last F line counts. Without any footer, totalLines stays 0.
            Int32.TryParse(fields(1), totalLines)
        End Select
      Loop
      ' Example: a footer of F 3 with three valid L lines passes. With only two valid lines the
      ' method throws, and no lines from that file are returned.
      If totalLines <> Result.Count Then
        Throw New WarningException("Antall linjer sendt og antall linjer spesifisert at det skulle være i filen stemte ikke")
      End If
    End Using
    Return Result
  End Function

  ''' <summary>
  ''' Searches the FTP root for the first file whose name, split on underscores, has the trimmed
  ''' packing-list number as its fourth part, such as a_b_c_123_d.xml for number 123. Only that
  ''' file's records are returned.
  ''' </summary>
  Private Shared Function ReadWELROZO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As New List(Of PackingListLine)
    Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password
    Try
      For Each File In FTP.ListDirectoryDetails(".")
        If Not File.IsDirectory Then
          Dim nameParts() As String = File.Name.Split("_"c)
          If nameParts.Length > 3 AndAlso nameParts(3) = PackingListNo.Trim Then
            status.DisplayText("Leser " & File.Name & "...")
            Dim SR As New StreamReader(FTP.DownloadFile(File.Name))
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(WELROZO.DeliveryInformation))
            Dim info As WELROZO.DeliveryInformation = Nothing
            ' A file that does not deserialize is not treated as an error. info stays Nothing and
            ' an empty list is returned rather than Nothing, so the caller sees a packing list
            ' that was found but is empty.
            Try
              info = DirectCast(serializer.Deserialize(SR), WELROZO.DeliveryInformation)
            Catch ex As Exception
            End Try
            FTP.CloseStream()
            If info IsNot Nothing Then
              For Each record In info.Record
                Dim newLine As New PackingListLine
                ' The barcode is preferred as the article number, with ItemID used when the
                ' barcode is empty. ItemID is kept as SupplierArticleNo in both cases.
                If String.IsNullOrEmpty(record.Barcode) Then
                  newLine.ArticleNo = record.ItemID
                Else
                  newLine.ArticleNo = record.Barcode
                End If
                ' CDec throws if the quantity cannot be converted, and the outer Catch turns that
                ' into a WarningException.
                newLine.Count = CDec(record.Quantity)
                newLine.Size = record.Size
                newLine.Color = record.Color
                newLine.SupplierArticleNo = record.ItemID
                Result.Add(newLine)
              Next
            End If
            ' The cleanup is repeated before every Return and in every Catch because there is no
            ' Finally block.
            status.Unload()
            FTP = Nothing
            Return Result
          End If
        End If
      Next
      status.Unload()
      FTP = Nothing
      Return Nothing
    Catch ex As WebException
      status.Unload()
      FTP = Nothing
      If ex.Response IsNot Nothing Then
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
      Else
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      End If
    Catch ex As Exception
      status.Unload()
      FTP = Nothing
      Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Looks in the FTP root for files named VHJOB followed by the packing-list number. It returns
  ''' the lines of the first order response whose confirmation number equals that number exactly,
  ''' and files without such a response are passed over.
  ''' </summary>
  Private Shared Function ReadEfoNelfo(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As New List(Of PackingListLine)
    Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password
    Try
      For Each File In FTP.ListDirectoryDetails(".")
        ' The prefix has no separator, so number 12 also opens VHJOB123 files. The exact
        ' confirmation-number check below then filters those out.
        If Not File.IsDirectory AndAlso File.Name.StartsWith("VHJOB" & PackingListNo) Then
          status.DisplayText("Leser " & File.Name & "...")
          Dim SR As New StreamReader(FTP.DownloadFile(File.Name))
          Dim serializer As New Xml.Serialization.XmlSerializer(GetType(EfoNelfo.Interchange))
          Dim message As EfoNelfo.Interchange = Nothing
          ' Deserialization errors are swallowed. Such a file contributes nothing, and the search
          ' moves on to the next file.
          Try
            message = DirectCast(serializer.Deserialize(SR), EfoNelfo.Interchange)
          Catch ex As Exception
          End Try
          FTP.CloseStream()
          If message IsNot Nothing Then
            For Each response In message.OrderResponse
              If response.OrderResponseHeader.ConfirmationNumber = PackingListNo Then
                Dim lineCount As Int32 = 0
                For Each detail In response.OrderResponseDetails
                  lineCount += 1
                  status.DisplayText(lineCount & " linjer av " & response.OrderResponseDetails.Length & " lest")
                  Dim newLine As New PackingListLine
                  newLine.OrderNo = response.OrderResponseHeader.ConfirmationNumber
                  ' The buyer's order number becomes our id. A non-numeric value gives 0.
                  Int32.TryParse(detail.BuyersOrderInfo.BuyersOrderNumber, newLine.OurId)
                  If detail.ConfirmedQuantity.QuantityDate IsNot Nothing Then
                    newLine.DeliveryDate = detail.ConfirmedQuantity.QuantityDate.Date
                  End If
                  Dim gtin As String = Nothing
                  Dim div As String = Nothing
                  Dim sup As String = Nothing
                  Dim nobb As String = Nothing
                  ' All product identifiers are scanned first. The article number then takes the
                  ' first non-empty value of GTIN, SUP and DIV, and falls back to the line
                  ' description when none is present.
                  For Each productId In detail.ProductIdentification
                    Select Case productId.ProductIdCode
                      Case EfoNelfo.ProductIdCodeType.FIN
                      Case EfoNelfo.ProductIdCodeType.TUN
                      Case EfoNelfo.ProductIdCodeType.GTIN
                        gtin = productId.Value
                      Case EfoNelfo.ProductIdCodeType.DIV
                        div = productId.Value
                      Case EfoNelfo.ProductIdCodeType.SUP
                        sup = productId.Value
                      Case EfoNelfo.ProductIdCodeType.NOBB
                        nobb = productId.Value
                    End Select
                  Next
                  If Not String.IsNullOrEmpty(gtin) Then
                    newLine.ArticleNo = gtin
                  ElseIf Not String.IsNullOrEmpty(sup) Then
                    newLine.ArticleNo = sup
                  ElseIf Not String.IsNullOrEmpty(div) Then
                    newLine.ArticleNo = div
                  Else
                    newLine.ArticleNo = detail.Description
                  End If
                  newLine.Count = detail.ConfirmedQuantity.Quantity
                  newLine.Price = detail.UnitPrice
                  ' Discount is the percentage by which the line amount falls below count times
                  ' unit price. Count 4, price 50 and amount 180 give (200 - 180) / 200 * 100 =
                  ' 10. A zero gross records 0, which avoids a division by zero.
                  If newLine.Count * newLine.Price <> 0 Then
                    newLine.Discount = (newLine.Count * newLine.Price - detail.LineItemAmount) / (newLine.Count * newLine.Price) * 100
                  Else
                    newLine.Discount = 0
                  End If
                  ' SupplierArticleNo holds the SUP identifier even when another identifier was
                  ' chosen as the article number. It is Nothing when no SUP identifier was
                  ' present.
                  newLine.SupplierArticleNo = sup
                  Result.Add(newLine)
                Next
                status.Unload()
                FTP = Nothing
                Return Result
              End If
            Next
          End If
        End If
      Next
      status.Unload()
      FTP = Nothing
      Return Nothing
    Catch ex As WebException
      status.Unload()
      FTP = Nothing
      If ex.Response IsNot Nothing Then
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
      Else
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      End If
    Catch ex As Exception
      status.Unload()
      FTP = Nothing
      Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Reads the first file in the Pakkseddel folder whose name starts with the packing-list number.
  ''' Each semicolon line with exactly ten fields becomes one PackingListLine, and other lines are
  ''' skipped.
  ''' </summary>
  Private Shared Function ReadStadion(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As New List(Of PackingListLine)
    Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password
    Try
      For Each File In FTP.ListDirectoryDetails("Pakkseddel")
        ' StartsWith has no separator, so number 12 also matches a file for 123, and whichever
        ' matching file is listed first is read.
        If Not File.IsDirectory AndAlso File.Name.StartsWith(PackingListNo) Then
          status.DisplayText("Leser " & File.Name & "...")
          Dim SR As New StreamReader(FTP.DownloadFile("Pakkseddel/" & File.Name))
          Dim Count As Int32 = 0
          Do While SR.BaseStream.CanRead = True AndAlso SR.EndOfStream = False
            Dim line As String = SR.ReadLine
            Count += 1
            status.DisplayText(Count & " linjer lest")
            Dim fields() As String = line.Split(";"c)
            If fields.Length = 10 Then
              Dim newLine As New PackingListLine
              ' Field layout: 1 order number, 2 our id, 3 order date, 4 delivery date, 5 article
              ' number, 6 count, 7 discount, 8 price, 9 supplier article number. Field 0 is not
              ' read.
              newLine.OrderNo = fields(1)
              Int32.TryParse(fields(2), newLine.OurId)
              Dim dateValue As DateTime
              Dim decimalValue As Decimal
              ' Dates must match dd.MM.yyyy exactly. A blank or differently formatted date leaves
              ' the property unset.
              If DateTime.TryParseExact(fields(3), "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None, dateValue) Then
                newLine.OrderDate = dateValue
              End If
              If DateTime.TryParseExact(fields(4), "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None, dateValue) Then
                newLine.DeliveryDate = dateValue
              End If
              newLine.ArticleNo = fields(5)
              ' Numbers are parsed with the culture whose LCID is 1044 rather than the invariant
              ' culture, so separators follow that culture's settings. Count becomes 0 on failure,
              ' while discount and price are assigned only when parsing succeeds.
              Decimal.TryParse(fields(6), NumberStyles.Any, CultureInfo.GetCultureInfo(1044), newLine.Count)
              If Decimal.TryParse(fields(7), NumberStyles.Any, CultureInfo.GetCultureInfo(1044), decimalValue) Then
                newLine.Discount = decimalValue
              End If
              If Decimal.TryParse(fields(8), NumberStyles.Any, CultureInfo.GetCultureInfo(1044), decimalValue) Then
                newLine.Price = decimalValue
              End If
              newLine.SupplierArticleNo = fields(9)
              Result.Add(newLine)
            End If
          Loop
          ' Returns after the first matching file. The cleanup appears here and in each handler
          ' because there is no Finally block.
          status.Unload()
          FTP.CloseStream()
          FTP = Nothing
          Return Result
        End If
      Next
      status.Unload()
      FTP = Nothing
      Return Nothing
    Catch ex As WebException
      status.Unload()
      FTP = Nothing
      If ex.Response IsNot Nothing Then
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
      Else
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      End If
    Catch ex As Exception
      status.Unload()
      FTP = Nothing
      Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Collects lines from every file whose name has exactly four dot-separated parts with the
  ''' packing-list number second, such as a.123.b.c for number 123. The number is trimmed before
  ''' comparing. Nothing is returned when no file matches.
  ''' </summary>
  Private Shared Function ReadForlagssentralen(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As List(Of PackingListLine) = Nothing
    If Not FTPServer.Contains("//") Then
      FTPServer = "ftp://" & FTPServer
    End If
    Dim fi As New System.Uri(FTPServer)
    If fi.Scheme.ToLower = "sftp" Then
      ' Uses the same SFTP/FTP split as ReadALTALIO. The FTP branch here takes no port from the
      ' address.
      Using sftp As New Renci.SshNet.SftpClient(fi.Host, If(fi.IsDefaultPort, 22, fi.Port), UserName, Password)
        Dim status As New JSWC.Status("Kobler opp til sftp server...")
        Try
          sftp.Connect()

          status.DisplayText("Sjekker om det er filer på sftp til henting...")
          For Each File In sftp.ListDirectory(fi.LocalPath)
            If Not File.IsDirectory Then
              Dim nameParts() As String = File.Name.Split("."c)
              If nameParts.Length = 4 AndAlso nameParts(1) = PackingListNo.Trim Then
                status.DisplayText("Leser " & File.Name & "...")
                If Result Is Nothing Then
                  Result = New List(Of PackingListLine)
                End If
                ' The stream reader updates and creates articles while it parses, so reading a
                ' packing list changes the catalogue even if a later file fails.
                Result.AddRange(ReadForlagssentralenStream(sftp.OpenRead(File.FullName), status))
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
        Dim ftp As New Ftp
        ftp.Server = fi.Host
        ftp.User = UserName
        ftp.Password = Password
        For Each File In ftp.ListDirectoryDetails(fi.AbsolutePath)
          If Not File.IsDirectory Then
            Dim nameParts() As String = File.Name.Split("."c)
            If nameParts.Length = 4 AndAlso nameParts(1) = PackingListNo.Trim Then
              status.DisplayText("Leser " & File.Name & "...")
              If Result Is Nothing Then
                Result = New List(Of PackingListLine)
              End If
              Result.AddRange(ReadForlagssentralenStream(ftp.DownloadFile(fi.AbsolutePath & "/" & File.Name), status))
            End If
          End If
        Next
      Catch ex As WebException
        If ex.Response IsNot Nothing Then
          Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
        Else
          Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
        End If
      Catch ex As Exception
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      Finally
        status.Unload()
      End Try
    End If

    Return Result
  End Function

  ''' <summary>
  ''' Parses a fixed-width file in code page 1252, where H02 records open an order and R02 records
  ''' are order lines. Besides returning lines, each accepted R02 record looks up its article by
  ''' GTIN-13. It then either updates that article's suggested price or creates a new article with
  ''' posting group and categories taken from the record.
  ''' </summary>
  Private Shared Function ReadForlagssentralenStream(ByVal st As Stream, ByVal status As Status) As List(Of PackingListLine)
    Dim Result As New List(Of PackingListLine)
    Dim ourId As Int32
    Using SR As New StreamReader(st, System.Text.Encoding.GetEncoding(1252))
      Dim Count As Int32 = 0
      Dim orderNo As Int32 = 0
      Dim orderDate As DateTime? = Nothing
      Dim customerNo As String = String.Empty

      Do While SR.EndOfStream = False
        Dim line As String = SR.ReadLine
        Count += 1
        status.DisplayText(Count & " linjer lest")
        ' H02 layout by zero-based position: 3–10 order number, 11–16 date as yyMMdd, 17–23
        ' customer number, 24 to the end our id. These values carry over to every following R02
        ' line until the next H02.
        If line.StartsWith("H02") Then
          Int32.TryParse(line.Substring(3, 8), orderNo)
          Dim dateValue As DateTime
          If DateTime.TryParseExact(line.Substring(11, 6), "yyMMdd", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None, dateValue) Then
            orderDate = dateValue
          End If
          customerNo = line.Substring(17, 7).Trim
          Int32.TryParse(line.Substring(24).Trim, ourId)
        ElseIf line.StartsWith("R02") AndAlso line.Length > 200 AndAlso line.Substring(199, 1) = " " Then
          Dim newLine As New PackingListLine
          newLine.OrderNo = CStr(orderNo)
          newLine.OurId = ourId
          newLine.OrderDate = orderDate
          ' R02 layout: 3–9 count, 10–29 article number, 50–54 discount, 55–84 name, 85–114
          ' category 10, 115–134 price, 135–145 weight, 148–149 posting flag, 180–198 the
          ' remaining category codes.
          Int32.TryParse(line.Substring(3, 7), newLine.Count)
          newLine.ArticleNo = line.Substring(10, 20).Trim
          Dim decimalValue As Decimal
          ' Price and discount use the invariant culture here, so a dot is the decimal separator.
          ' ReadSentralDistribusjonStream reads the same columns with a comma.
          If Decimal.TryParse(line.Substring(115, 20), NumberStyles.Any, CultureInfo.InvariantCulture, decimalValue) Then
            newLine.Price = decimalValue
          End If
          If Decimal.TryParse(line.Substring(50, 5), NumberStyles.Any, CultureInfo.InvariantCulture, decimalValue) Then
            newLine.Discount = decimalValue
          End If
          Result.Add(newLine)

          Dim ean As New EanNo
          ' An existing article matching the GTIN-13 only gets its suggested price with VAT
          ' replaced, and only for a positive price. Save failures are swallowed, so one bad
          ' article does not stop the file.
          If ean.Fetch(EanNo.GetGTIN13WhereClause(newLine.ArticleNo.Trim)) Then
            If newLine.Price.HasValue AndAlso newLine.Price.Value > 0 Then
              ean.Article.SuggestedPriceWithVat = newLine.Price.Value
              If ean.Article.IsValid Then
                Try
                  ean.Article.AcceptChanges()
                Catch ex As Exception
                End Try
              End If
            End If
          Else
            ' A missing article is created with ArticleNo set to the literal "+", the line's
            ' article number as its first EAN, and the name from positions 55–84.
            Dim newArticle As New Article
            newArticle.ArticleNo = "+"
            newArticle.FirstEanNo = newLine.ArticleNo
            newArticle.Name = line.Substring(55, 30).Trim
            ' Flag 2 selects, or creates once, the posting group named "Forlagssentralen Pliktig",
            ' bound to the VAT that PostingGroup.GetClosestVat returns for 25. Other flags use the
            ' group "Forlagssentralen Fritt" without VAT tax. Because each group is looked up by
            ' name first, it is reused by later articles.
            If line.Substring(148, 2).Trim = "2" Then
              Dim vat As Vat = PostingGroup.GetClosestVat(New SmartList(Of Vat)(True), 25)
              ' The VAT percentage is formatted with the invariant culture, so the number inside
              ' the SQL text uses a dot.
              If Not newArticle.PostingGroup.Fetch(String.Format("postinggroupid=(select top 1 postinggroupid from postinggroups inner join Vats on postinggroups.vat1id=vats.vatid where postinggroups.name='Forlagssentralen Pliktig' and vattax=1 and vat2id is null and percentage={0})", vat.Percentage.ToString(NumberFormatInfo.InvariantInfo))) Then
                newArticle.PostingGroup.Name = "Forlagssentralen Pliktig"
                newArticle.PostingGroup.Vat1.ID = vat.ID
                newArticle.PostingGroup.FreeAccount = 3100
                newArticle.PostingGroup.Account = 3000
                newArticle.PostingGroup.VatTax = True
                newArticle.PostingGroup.AcceptChanges()
              End If
            ElseIf Not newArticle.PostingGroup.Fetch("postinggroupid=(select top 1 postinggroupid from postinggroups where name='Forlagssentralen Fritt' and (vattax is null or vattax=0))") Then
              newArticle.PostingGroup.Name = "Forlagssentralen Fritt"
              newArticle.PostingGroup.VatTax = False
              newArticle.PostingGroup.FreeAccount = 3100
              newArticle.PostingGroup.AcceptChanges()
            End If
            If newLine.Price.HasValue Then
              newArticle.SuggestedPriceWithVat = newLine.Price.Value
            End If
            ' NetPrice copies SuggestedPrice, which is read after SuggestedPriceWithVat has been
            ' set.
            newArticle.NetPrice = newArticle.SuggestedPrice
            ' Weight is read as a whole number and divided by 1000 when parsing succeeds. A failed
            ' parse writes 0.
            If Int32.TryParse(line.Substring(135, 11), newArticle.Weight) Then
              newArticle.Weight /= 1000
            End If
            Dim category As String
            category = line.Substring(180, 3).Trim
            ' Each non-empty category code is matched by name, with single quotes doubled for the
            ' SQL literal. An unknown code creates the category first, so the article links to a
            ' stored row.
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory13.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory13.Name = category
              newArticle.ArticleCategory13.AcceptChanges()
            End If
            category = line.Substring(183, 3).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory12.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory12.Name = category
              newArticle.ArticleCategory12.AcceptChanges()
            End If
            category = line.Substring(186, 4).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory11.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory11.Name = category
              newArticle.ArticleCategory11.AcceptChanges()
            End If
            category = line.Substring(85, 30).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory10.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory10.Name = category
              newArticle.ArticleCategory10.AcceptChanges()
            End If
            category = line.Substring(190, 4).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory9.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory9.Name = category
              newArticle.ArticleCategory9.AcceptChanges()
            End If
            category = line.Substring(194, 5).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory8.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory8.Name = category
              newArticle.ArticleCategory8.AcceptChanges()
            End If
            ' The new article is saved only if it is valid. The packing-list line is returned
            ' either way.
            If newArticle.IsValid Then
              newArticle.AcceptChanges()
            End If
          End If
          ' For flag 2, the line price is divided by 1.25 only after the catalogue has received
          ' the undivided value. A price of 125 leaves 125 on the article and 100 on the line.
          If line.Substring(148, 2).Trim = "2" Then
            newLine.Price /= 1.25
          End If
        End If
      Loop
    End Using
    Return Result
  End Function

  ''' <summary>
  ''' Matches files on the second dot-separated part of the name. The text before its first "o" must
  ''' be "f" plus the trimmed packing-list number, and that "o" must be beyond index 1. For number
  ''' 123, x.f123o1.txt matches and x.f12o3.txt does not.
  ''' </summary>
  Private Shared Function ReadSentralDistribusjon(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As List(Of PackingListLine) = Nothing
    If Not FTPServer.Contains("//") Then
      FTPServer = "ftp://" & FTPServer
    End If
    Dim fi As New System.Uri(FTPServer)
    If fi.Scheme.ToLower = "sftp" Then
      Using sftp As New Renci.SshNet.SftpClient(fi.Host, If(fi.IsDefaultPort, 22, fi.Port), UserName, Password)
        Dim status As New JSWC.Status("Kobler opp til sftp server...")
        Try
          sftp.Connect()

          status.DisplayText("Sjekker om det er filer på sftp til henting...")
          For Each File In sftp.ListDirectory(fi.LocalPath)
            If Not File.IsDirectory Then
              Dim nameParts() As String = File.Name.Split("."c)
              If nameParts.Length > 1 AndAlso nameParts(1).IndexOf("o") > 1 AndAlso nameParts(1).Split("o"c)(0) = "f" & PackingListNo.Trim Then
                status.DisplayText("Leser " & File.Name & "...")
                If Result Is Nothing Then
                  Result = New List(Of PackingListLine)
                End If
                Result.AddRange(ReadSentralDistribusjonStream(sftp.OpenRead(File.FullName), status))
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
        Dim ftp As New Ftp
        ftp.Server = fi.Host
        ftp.User = UserName
        ftp.Password = Password
        For Each File In ftp.ListDirectoryDetails(fi.AbsolutePath)
          If Not File.IsDirectory Then
            Dim nameParts() As String = File.Name.Split("."c)
            If nameParts.Length > 1 AndAlso nameParts(1).IndexOf("o") > 1 AndAlso nameParts(1).Split("o"c)(0) = "f" & PackingListNo.Trim Then
              status.DisplayText("Leser " & File.Name & "...")
              If Result Is Nothing Then
                Result = New List(Of PackingListLine)
              End If
              Result.AddRange(ReadSentralDistribusjonStream(ftp.DownloadFile(fi.AbsolutePath & "/" & File.Name), status))
            End If
          End If
        Next
      Catch ex As WebException
        If ex.Response IsNot Nothing Then
          Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
        Else
          Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
        End If
      Catch ex As Exception
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      Finally
        status.Unload()
      End Try
    End If

    Return Result
  End Function

  ''' <summary>
  ''' Uses the same fixed-width layout and catalogue updates as ReadForlagssentralenStream, with
  ''' three differences. Numbers use a comma as decimal separator, R02 lines are not length-checked,
  ''' and posting groups are only looked up, never created.
  ''' </summary>
  Private Shared Function ReadSentralDistribusjonStream(ByVal st As Stream, ByVal status As Status) As List(Of PackingListLine)
    Dim Result As New List(Of PackingListLine)
    Using SR As New StreamReader(st, System.Text.Encoding.GetEncoding(1252))
      Dim Count As Int32 = 0
      Dim orderNo As Int32 = 0
      Dim orderDate As DateTime? = Nothing
      Dim customerNo As String = String.Empty
      Dim ourIdText As String = String.Empty
      Dim numberFormat As New NumberFormatInfo
      numberFormat.NumberDecimalSeparator = ","

      Do While SR.EndOfStream = False
        Dim line As String = SR.ReadLine
        Count += 1
        status.DisplayText(Count & " linjer lest")
        If line.StartsWith("H02") Then
          Int32.TryParse(line.Substring(3, 8), orderNo)
          Dim dateValue As DateTime
          If DateTime.TryParseExact(line.Substring(11, 6), "yyMMdd", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None, dateValue) Then
            orderDate = dateValue
          End If
          customerNo = line.Substring(17, 7).Trim
          ' Our id is kept as text and parsed again for each line, so an unparsable value gives 0
          ' on every line.
          ourIdText = line.Substring(24).Trim
        ElseIf line.StartsWith("R02") Then
          Dim newLine As New PackingListLine
          newLine.OrderNo = CStr(orderNo)
          Int32.TryParse(ourIdText, newLine.OurId)
          newLine.OrderDate = orderDate
          Int32.TryParse(line.Substring(3, 7), newLine.Count)
          newLine.ArticleNo = line.Substring(10, 20).Trim
          Dim decimalValue As Decimal
          If Decimal.TryParse(line.Substring(115, 20), NumberStyles.Any, numberFormat, decimalValue) Then
            newLine.Price = decimalValue
          End If
          If Decimal.TryParse(line.Substring(50, 5), NumberStyles.Any, numberFormat, decimalValue) Then
            newLine.Discount = decimalValue
          End If
          Result.Add(newLine)

          Dim ean As New EanNo
          If ean.Fetch(EanNo.GetGTIN13WhereClause(newLine.ArticleNo.Trim)) Then
            If newLine.Price.HasValue AndAlso newLine.Price.Value > 0 Then
              ean.Article.SuggestedPriceWithVat = newLine.Price.Value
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
            newArticle.FirstEanNo = newLine.ArticleNo
            newArticle.Name = line.Substring(55, 30).Trim
            If line.Substring(148, 2).Trim = "2" Then
              ' Takes the first VAT-taxed group whose single VAT has percentage 25. When no such
              ' group exists the Fetch fails and the article keeps the posting group it started
              ' with.
              newArticle.PostingGroup.Fetch("postinggroupid=(select top 1 postinggroupid from postinggroups inner join Vats on postinggroups.vat1id=vats.vatid where vattax=1 and vat2id is null and percentage=25)")
            Else
              ' Lines without the VAT flag take the group without VAT tax that has the highest
              ' postinggroupid.
              newArticle.PostingGroup.Fetch("postinggroupid=(select top 1 postinggroupid from postinggroups where vattax is null or vattax=0 order by postinggroupid desc)")
            End If
            If newLine.Price.HasValue Then
              newArticle.SuggestedPriceWithVat = newLine.Price.Value
            End If
            newArticle.NetPrice = newArticle.SuggestedPrice
            If Int32.TryParse(line.Substring(135, 11), newArticle.Weight) Then
              newArticle.Weight /= 1000
            End If
            Dim category As String
            category = line.Substring(180, 3).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory13.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory13.Name = category
              newArticle.ArticleCategory13.AcceptChanges()
            End If
            category = line.Substring(183, 3).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory12.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory12.Name = category
              newArticle.ArticleCategory12.AcceptChanges()
            End If
            category = line.Substring(186, 4).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory11.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory11.Name = category
              newArticle.ArticleCategory11.AcceptChanges()
            End If
            category = line.Substring(85, 30).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory10.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory10.Name = category
              newArticle.ArticleCategory10.AcceptChanges()
            End If
            category = line.Substring(190, 4).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory9.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory9.Name = category
              newArticle.ArticleCategory9.AcceptChanges()
            End If
            category = line.Substring(194, 5).Trim
            If Not String.IsNullOrEmpty(category) AndAlso Not newArticle.ArticleCategory8.Fetch("name='" & category.Replace("'", "''") & "'") Then
              newArticle.ArticleCategory8.Name = category
              newArticle.ArticleCategory8.AcceptChanges()
            End If
            If newArticle.IsValid Then
              newArticle.AcceptChanges()
            End If
          End If
          ' Same as the other fixed-width reader: the catalogue got the undivided price, so 125
          ' there becomes 100 on the returned line.
          If line.Substring(148, 2).Trim = "2" Then
            newLine.Price /= 1.25
          End If
        End If
      Loop
    End Using
    Return Result
  End Function

  ''' <summary>
  ''' Reads every file in the FTP root whose lower-cased name equals "yvl" plus the trimmed number
  ''' plus ".txt", for example yvl123.txt. Nothing is returned when no such file exists.
  ''' </summary>
  Private Shared Function ReadYVL(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As List(Of PackingListLine) = Nothing
    Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password
    Try
      For Each File In FTP.ListDirectoryDetails(".")
        If Not File.IsDirectory AndAlso File.Name.ToLower = "yvl" & PackingListNo.Trim & ".txt" Then
          status.DisplayText("Leser " & File.Name & "...")
          If Result Is Nothing Then
            Result = New List(Of PackingListLine)
          End If
          Dim SR As New StreamReader(FTP.DownloadFile(File.Name), System.Text.Encoding.GetEncoding(1252))
          Dim Count As Int32 = 0
          Dim numberFormat As New NumberFormatInfo
          numberFormat.NumberDecimalSeparator = "."
          Do While SR.EndOfStream = False
            Dim line As String = SR.ReadLine
            Count += 1
            status.DisplayText(Count & " linjer lest")
            ' Only lines starting with "F;R;" become packing-list lines. Header lines and all
            ' other lines are skipped.
            If Not line.StartsWith("F;H;") AndAlso line.StartsWith("F;R;") Then
              Dim fields() As String = line.Split(";"c)
              Dim newLine As New PackingListLine
              ' Numbers use a dot as decimal separator. Field 7 is the count, field 6 the price
              ' and field 4 the article number.
              Decimal.TryParse(fields(7), NumberStyles.Any, numberFormat, newLine.Count)
              newLine.ArticleNo = fields(4)
              Dim decimalValue As Decimal
              If Decimal.TryParse(fields(6), NumberStyles.Any, numberFormat, decimalValue) Then
                newLine.Price = decimalValue
              End If
              ' Discount is derived from field 12 relative to the price and rounded to three
              ' decimals: price 80 with 60 in field 12 gives (80 - 60) / 80 * 100 = 25.000. A
              ' missing or zero price leaves Discount unset.
              If Decimal.TryParse(fields(12), NumberStyles.Any, numberFormat, decimalValue) Then
                If newLine.Price <> 0 Then
                  newLine.Discount = Decimal.Round(((newLine.Price - decimalValue) / newLine.Price * 100).Value, 3, MidpointRounding.AwayFromZero)
                End If
              End If
              Result.Add(newLine)
            End If
          Loop
          FTP.CloseStream()
        End If
      Next
      status.Unload()
      FTP = Nothing
      Return Result
    Catch ex As WebException
      status.Unload()
      FTP = Nothing
      If ex.Response IsNot Nothing Then
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
      Else
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      End If
    Catch ex As Exception
      status.Unload()
      FTP = Nothing
      Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Reads the file whose lower-cased name is "fl" plus the trimmed number plus ".txt" from the FTP
  ''' root. Each record's first character gives its type: 1 sets a delivery date, 2 is an order
  ''' line, and 3 clears the date.
  ''' </summary>
  Private Shared Function ReadPanduro(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal PackingListNo As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As List(Of PackingListLine)
    Dim Result As List(Of PackingListLine) = Nothing
    Dim status As New JSWC.Status("Sjekker om det er filer på ftp til henting...")
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password
    ' Declared outside the file loop, so a date set by a 1 record applies to every later 2 record
    ' until a 3 record resets it to MinValue. MinValue means no date.
    Dim deliveryDate As DateTime
    Try
      For Each File In FTP.ListDirectoryDetails(".")
        If Not File.IsDirectory AndAlso File.Name.ToLower = "fl" & PackingListNo.Trim & ".txt" Then
          status.DisplayText("Leser " & File.Name & "...")
          If Result Is Nothing Then
            Result = New List(Of PackingListLine)
          End If
          Dim SR As New StreamReader(FTP.DownloadFile(File.Name), System.Text.Encoding.GetEncoding(1252))
          Dim Count As Int32 = 0
          Do While SR.EndOfStream = False
            Dim line As String = SR.ReadLine
            Count += 1
            status.DisplayText(Count & " linjer lest")
            If line.StartsWith("1") AndAlso line.Length >= 69 Then
              ' The date sits at positions 61–68 as yyyyMMdd. A failed parse writes MinValue, so
              ' the following lines get no delivery date.
              DateTime.TryParseExact(line.Substring(61, 8), "yyyyMMdd", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None, deliveryDate)
            ElseIf line.StartsWith("2") AndAlso line.Length >= 129 Then
              Dim newLine As New PackingListLine
              If deliveryDate <> DateTime.MinValue Then
                newLine.DeliveryDate = deliveryDate
              End If
              ' Line layout: 1–14 supplier article number, 15–28 article number, 99–110 count, and
              ' 129–140 price in hundredths, so 0000012950 gives 129.50.
              Int32.TryParse(line.Substring(99, 12), newLine.Count)
              newLine.ArticleNo = line.Substring(15, 14).Trim
              newLine.SupplierArticleNo = line.Substring(1, 14).Trim
              Dim priceValue As Int32
              If Int32.TryParse(line.Substring(129, 12), priceValue) Then
                newLine.Price = priceValue / 100
              End If
              Result.Add(newLine)
            ElseIf line.StartsWith("3") Then
              deliveryDate = DateTime.MinValue
            End If
          Loop
          FTP.CloseStream()
        End If
      Next
      status.Unload()
      FTP = Nothing
      Return Result
    Catch ex As WebException
      status.Unload()
      FTP = Nothing
      If ex.Response IsNot Nothing Then
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
      Else
        Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
      End If
    Catch ex As Exception
      status.Unload()
      FTP = Nothing
      Throw New WarningException("Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Imports purchase orders from the Bestilling folder one file at a time. It returns the first
  ''' error text, or an empty string when every file was saved. A file ends in arkiv on success or
  ''' in Feil on error, and an error stops the remaining files.
  ''' </summary>
  Private Shared Function ImportStadion(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal VerifyLookupDelegate As DoExternalDatabaseLookup) As String
    ' Only external databases that have both a server and a database name are tried when an
    ' article is unknown.
    Dim externalDatabases As New SmartList(Of ExternalDatabase)
    For Each db In New SmartList(Of ExternalDatabase)(True)
      If Not String.IsNullOrWhiteSpace(db.Server) AndAlso Not String.IsNullOrWhiteSpace(db.Database) Then
        externalDatabases.Add(db)
      End If
    Next
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password
    Try
      For Each File In FTP.ListDirectoryDetails("Bestilling")
        ' A file is processed only if renaming it into Aktiv succeeds. The rename target is
        ' relative to Bestilling, and the download then reads the file from Bestilling/Aktiv.
        If Not File.IsDirectory AndAlso FTP.RenameFile("Bestilling/" & File.Name, "Aktiv/" & File.Name) = FtpStatusCode.FileActionOK Then
          Dim SR As New StreamReader(FTP.DownloadFile("Bestilling/Aktiv/" & File.Name))
          ' Orders are keyed by field 2 when it has a value and by field 1 otherwise. Both kinds
          ' of key share this dictionary, and later lines with the same key join the same order.
          Dim orders As New Dictionary(Of String, PurchaseOrder)
          Dim order As PurchaseOrder = Nothing
          Dim errorMessage As String = String.Empty
          ' Peek returns -1 at the end of the stream. A line that does not have exactly ten
          ' semicolon fields is skipped.
          Do While SR.Peek >= 0
            Dim fields() As String = SR.ReadLine.Split(";"c)
            If fields.Length = 10 Then
              If fields(2) <> String.Empty Then
                If Not orders.TryGetValue(fields(2), order) Then
                  order = New PurchaseOrder
                  ' Fetch is given the filter 1=1, so no condition narrows which employee is
                  ' loaded.
                  order.Employee.Fetch("1=1")
                  ' Dates use dd.MM.yyyy with the current culture's format info. A failed parse
                  ' writes the default DateTime.
                  DateTime.TryParseExact(fields(3), "dd.MM.yyyy", DateTimeFormatInfo.CurrentInfo, DateTimeStyles.None, order.OrderDate)
                  DateTime.TryParseExact(fields(4), "dd.MM.yyyy", DateTimeFormatInfo.CurrentInfo, DateTimeStyles.None, order.DeliveryDate)
                  ' The supplier is looked up by the GLN in field 0. An unknown GLN stops the file
                  ' with an error that names it.
                  If Not order.Supplier.Fetch("GLN='" & fields(0).Trim.Replace("'", "''") & "'") Then
                    errorMessage = File.Name & ": Fant ikke leverandør med GLN=" & fields(0).Trim
                    Exit Do
                  End If
                  orders.Add(fields(2), order)
                End If
              ElseIf Not orders.TryGetValue(fields(1), order) Then
                order = New PurchaseOrder
                order.Employee.Fetch("1=1")
                DateTime.TryParseExact(fields(3), "dd.MM.yyyy", DateTimeFormatInfo.CurrentInfo, DateTimeStyles.None, order.OrderDate)
                DateTime.TryParseExact(fields(4), "dd.MM.yyyy", DateTimeFormatInfo.CurrentInfo, DateTimeStyles.None, order.DeliveryDate)
                If Not order.Supplier.Fetch("GLN='" & fields(0).Trim.Replace("'", "''") & "'") Then
                  errorMessage = File.Name & ": Fant ikke leverandør med GLN=" & fields(0).Trim
                  Exit Do
                End If
                ' Orders keyed by field 1 get that value in Reference, tagged "(Stadion ID)".
                ' Orders keyed by field 2 get no reference here.
                order.Reference = fields(1).Trim & " (Stadion ID)"
                orders.Add(fields(1), order)
              End If

              Dim orderLine As New PurchaseOrderLine(order)
              Try
                ' Setting ArticleNo throws when the article is unknown locally. The handler then
                ' tries each external database in turn and retries the assignment after importing
                ' the article.
                orderLine.ArticleNo = fields(5)
              Catch ex As Exception
                If externalDatabases.Count > 0 Then
                  For Each db In externalDatabases
                    ' A database is searched without asking unless it has VerifyEDI set and a
                    ' delegate is given. In that case the delegate's answer decides.
                    If Not db.VerifyEDI OrElse VerifyLookupDelegate Is Nothing OrElse VerifyLookupDelegate("Finner ikke vare " & fields(5) & " søke i " & db.Name & "?") Then
                      Dim externalArticle As Article = Nothing
                      Try
                        ' A failed lookup stops the whole file rather than moving on to the next
                        ' database.
                        externalArticle = ExternalDatabase.GetArticle(db, fields(5), ExternalDatabase.GetArticleValueType.EanNo)
                      Catch ex2 As Exception
                        errorMessage = File.Name & ": Innlesning stoppet. Ikke kontakt med " & db.Name & " og vare " & fields(5) & " ikke funnet"
                        Exit Do
                      End Try
                      If externalArticle IsNot Nothing Then
                        If externalArticle.IsValid Then
                          ' The fetched article is saved locally before the retry, and it stays
                          ' saved even if the file fails later.
                          externalArticle.AcceptChanges()
                        Else
                          errorMessage = File.Name & ": Kunne ikke lagre vare fra sentralt register" & vbNewLine & "(" & externalArticle.Error & ")"
                          Exit Do
                        End If
                        Try
                          orderLine.ArticleNo = fields(5)
                          ' Exit For leaves the database loop once the article resolves.
                          Exit For
                        Catch ex2 As Exception
                          errorMessage = File.Name & ": Vare feilet etter nedlastning fra sentralt register: " & ex2.Message
                          Exit Do
                        End Try
                      End If
                    End If
                  Next
                  ' If every database was skipped or none returned the article, Article.ID is
                  ' still 0 and the file stops.
                  If orderLine.Article.ID = 0 Then
                    errorMessage = File.Name & ": Innlesning stoppet. Vare " & fields(5) & " ikke funnet verken lokalt eller i sentral database"
                    Exit Do
                  End If
                Else
                  errorMessage = File.Name & ": Innlesning stoppet. Vare " & fields(5) & " ikke funnet"
                  Exit Do
                End If
              End Try
              ' CDec follows the current culture and throws for text it cannot convert. That
              ' exception leaves through the outer Catch, which returns its message.
              orderLine.Count = CDec(fields(6))
              orderLine.Discount = CDec(fields(7))
              orderLine.Price = CDec(fields(8))
              If Not orderLine.IsValid Then
                errorMessage = File.Name & ": linje feilet: " & orderLine.Error
                Exit Do
              End If
              order.OrderLines.Add(orderLine)
            End If
          Loop
          SR.Close()
          FTP.CloseStream()

          ' Nothing is saved until the whole file has been read and every order has passed
          ' validation, so an invalid order keeps every order from that file unsaved. A Save error
          ' part way through can still leave earlier orders saved.
          If String.IsNullOrEmpty(errorMessage) Then
            For Each pendingOrder In orders.Values
              If Not pendingOrder.IsValid Then
                errorMessage = File.Name & ": Bestilling kan ikke lagres med feil: " & pendingOrder.Error
                Exit For
              End If
            Next
          End If
          If String.IsNullOrEmpty(errorMessage) Then
            For Each pendingOrder In orders.Values
              Try
                pendingOrder.Save()
              Catch ex As Exception
                errorMessage = File.Name & ": Feilmelding ved lagring av bestilling: " & ex.Message
                Exit For
              End Try
            Next
          End If
          ' On success the file moves from Bestilling/Aktiv to the sibling arkiv folder. On error
          ' it moves to Feil, and the error text is returned at once.
          If String.IsNullOrWhiteSpace(errorMessage) Then
            FTP.RenameFile("bestilling/aktiv/" & File.Name, "../arkiv/" & File.Name)
          Else
            FTP.RenameFile("Bestilling/Aktiv/" & File.Name, "../Feil/" & File.Name)
            Return errorMessage
          End If
        End If
      Next
    Catch ex As WebException
      ' Connection failures and other unexpected errors are returned as text rather than thrown,
      ' which lets bw_DoWork collect them as warnings.
      If ex.Response IsNot Nothing Then
        Return "Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message & vbNewLine & "Serversvar: " & CType(ex.Response, System.Net.FtpWebResponse).StatusDescription
      Else
        Return "Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message
      End If
    Catch ex As Exception
      Return "Noe gikk galt ved oppkobling til FTP" & vbNewLine & vbNewLine & ex.Message
    End Try
    FTP.CloseStream()
    FTP = Nothing
    Return String.Empty
  End Function

  ''' <summary>
  ''' Uploads ALTALIO&lt;order id&gt;.txt into the address's path. FTP failures come back as the message
  ''' text, while SFTP failures are thrown.
  ''' </summary>
  Private Shared Function SendALTALIO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal order As PurchaseOrder, ByVal SendInfo As SendInfo) As String
    If Not FTPServer.Contains("//") Then
      FTPServer = "ftp://" & FTPServer
    End If
    Dim fi As New System.Uri(FTPServer)
    ' Uses the same address rules as ReadALTALIO: no scheme means FTP, and the sftp scheme uses
    ' SftpClient on port 22 unless the address gives a port. FTP falls back to port 21 the same
    ' way.
    If fi.Scheme.ToLower = "sftp" Then
      Using sftp As New Renci.SshNet.SftpClient(fi.Host, If(fi.IsDefaultPort, 22, fi.Port), UserName, Password)
        Dim status As New JSWC.Status("Kobler opp til sftp server...")
        Try
          sftp.Connect()
          ' SendAltalioStream disposes its StreamWriter and with it the stream handed over, which
          ' ends the upload.
          SendAltalioStream(sftp.OpenWrite(fi.AbsolutePath & "/ALTALIO" & order.ID & ".txt"), status, order, SendInfo)
        Catch ex As Exception
          Throw
        Finally
          status.Unload()
        End Try
      End Using
    Else
      Dim status As New JSWC.Status("Kobler opp til ftp server...")
      Try
        Dim ftp As New Ftp
        ftp.Server = fi.Host
        ftp.Port = If(fi.IsDefaultPort, 21, fi.Port)
        ftp.User = UserName
        ftp.Password = Password

        SendAltalioStream(ftp.UploadFile(fi.AbsolutePath & "/ALTALIO" & order.ID & ".txt"), status, order, SendInfo)
        ftp.CloseStream()
      Catch ex As Exception
        Return ex.Message
      Finally
        status.Unload()
      End Try
    End If

    Return String.Empty
  End Function

  Private Shared Sub SendAltalioStream(ByVal st As Stream, ByVal status As Status, ByVal order As PurchaseOrder, ByVal SendInfo As SendInfo)
    status.DisplayText("Sender bestillingen...")
    ' A StreamWriter created without an encoding writes UTF-8, which matches the UTF-8 reader in
    ' ReadAltalioStream.
    Using SW As New StreamWriter(st)
      Dim ln As New List(Of String)
      ' Header field order: tag, format name, supplier and buyer organisation numbers via
      ' FixCompanyNo, order id, our customer number at the supplier, buyer GLN, supplier GLN,
      ' reference, delivery date, contact name, phone and email, and finally the delivery date
      ' again.
      ln.Add("H")
      ln.Add("ALTALIO")
      ln.Add(FixCompanyNo(order.Supplier.CompanyNo))
      ln.Add(FixCompanyNo(SendInfo.CompanyNo))
      ln.Add(order.ID)
      ln.Add(order.Supplier.CustomerNo)
      If String.IsNullOrWhiteSpace(SendInfo.Gln) Then
        ln.Add(String.Empty)
      Else
        ln.Add(SendInfo.Gln)
      End If
      If String.IsNullOrWhiteSpace(order.Supplier.GLN) Then
        ln.Add(String.Empty)
      Else
        ln.Add(order.Supplier.GLN)
      End If
      ln.Add(order.Reference)
      ' The current moment replaces a delivery date that is already past. The last header field
      ' repeats the stored date unchanged.
      ln.Add(If(order.DeliveryDate < Now, Now, order.DeliveryDate).ToString("yyyy-MM-dd"))   'LeveringsDato minst dagens dato'
      ln.Add(order.Employee.Name)
      ln.Add(order.Employee.Phone)  'Mottakers kontakt tlf.nr'
      ln.Add(order.Employee.Email)   'Mottakers kontakt epost'
      ln.Add(order.DeliveryDate.ToString("yyyy-MM-dd")) 'LeveringsDato

      SW.WriteLine(Join(ln.ToArray, vbTab))

      For t As Int32 = 0 To order.OrderLines.Count - 1
        ' Candidate identifiers are collected in priority order, and only the first pair is
        ' written. Our own article number with an empty type is always appended last, so the lists
        ' are never empty.
        Dim artNoType As New List(Of String)
        Dim artNoValue As New List(Of String)

        ' The internal layout puts our article number first, so it wins over every other
        ' identifier.
        If order.Supplier.PurchaseOrderLayout = PrintPurchaseOrder.PurchaseOrderLayout.Internal Then
          artNoType.Add(String.Empty)
          artNoValue.Add(order.OrderLines.Item(t).Article.ArticleNo)
        End If

        ' Supplier numbers are offered only when the article belongs to the order's supplier. A
        ' size/colour variant's number is preferred over the article's.
        If order.OrderLines.Item(t).Article.Supplier.ID = order.Supplier.ID Then
          If order.OrderLines.Item(t).SizeColorID > 0 AndAlso String.IsNullOrWhiteSpace(order.OrderLines.Item(t).SizeColor.SupplierArtNo) = False Then
            artNoType.Add("SUP")
            artNoValue.Add(order.OrderLines.Item(t).SizeColor.SupplierArtNo)
          ElseIf String.IsNullOrWhiteSpace(order.OrderLines.Item(t).Article.SupplierArticleNo) = False Then
            artNoType.Add("SUP")
            artNoValue.Add(order.OrderLines.Item(t).Article.SupplierArticleNo)
          End If
        End If


        ' GTIN likewise prefers the variant's EAN over the article's first EAN.
        If order.OrderLines.Item(t).SizeColorID > 0 AndAlso String.IsNullOrWhiteSpace(order.OrderLines.Item(t).SizeColor.EanNoString) = False Then
          artNoType.Add("GTIN")
          artNoValue.Add(order.OrderLines.Item(t).SizeColor.EanNoString)
        ElseIf String.IsNullOrWhiteSpace(order.OrderLines.Item(t).Article.FirstEanNo) = False Then
          artNoType.Add("GTIN")
          artNoValue.Add(order.OrderLines.Item(t).Article.FirstEanNo)
        End If

        If String.IsNullOrWhiteSpace(order.OrderLines.Item(t).Article.ProducerArticleNo) = False Then
          artNoType.Add("PROD")
          artNoValue.Add(order.OrderLines.Item(t).Article.ProducerArticleNo)
        End If

        If String.IsNullOrWhiteSpace(order.OrderLines.Item(t).Article.NobbNo) = False Then
          artNoType.Add("NOBB")
          artNoValue.Add(order.OrderLines.Item(t).Article.NobbNo)
        End If

        artNoType.Add(String.Empty)
        artNoValue.Add(order.OrderLines.Item(t).Article.ArticleNo)

        Dim orderLine As New List(Of String)
        orderLine.Add("L")
        ' Example: with a non-internal layout and an article from another supplier that has an EAN
        ' and a NOBB number, GTIN and the EAN are written.
        orderLine.Add(artNoValue(0))
        orderLine.Add(artNoType(0))
        orderLine.Add(order.OrderLines(t).Description)
        orderLine.Add(order.OrderLines(t).Count.ToString(NumberFormatInfo.InvariantInfo))
        ' "NAR" is written when the article has no unit or its unit has no UN/ECE Rec 20 code.
        If order.OrderLines.Item(t).Article.Unit.ID = 0 OrElse String.IsNullOrEmpty(order.OrderLines(t).Article.Unit.UNECERec20) Then
          orderLine.Add("NAR")
        Else
          orderLine.Add(order.OrderLines(t).Article.Unit.UNECERec20) 'EnhetType"" 'f. eks: EA=stk, KBS=kartong, FP=kolli, GW=kg, 
        End If
        SW.WriteLine(Join(orderLine.ToArray, vbTab))
        Dim allInfo() As String = order.OrderLines(t).Info?.Split(New String() {vbNewLine, vbLf}, StringSplitOptions.None)
        If allInfo IsNot Nothing AndAlso (allInfo.Length > 1 Or String.IsNullOrWhiteSpace(allInfo(0)) = False) Then 'if text pos 1 is null, then the coulmn doesn't exists
          For Each LineInfo As String In allInfo
            SW.WriteLine("I" & vbTab & LineInfo)
          Next
        End If
      Next
      SW.WriteLine("F" & vbTab & order.OrderLines.Count)
    End Using
  End Sub

  ''' <summary>
  ''' Handles the connection the same way as SendALTALIO. SFTP errors are thrown, FTP errors are
  ''' returned as text, and String.Empty means the upload finished.
  ''' </summary>
  Private Shared Function SendStand013(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal order As PurchaseOrder, ByVal SendInfo As SendInfo) As String
    If Not FTPServer.Contains("//") Then
      FTPServer = "ftp://" & FTPServer
    End If
    Dim fi As New System.Uri(FTPServer)
    If fi.Scheme.ToLower = "sftp" Then
      Using sftp As New Renci.SshNet.SftpClient(fi.Host, If(fi.IsDefaultPort, 22, fi.Port), UserName, Password)
        Dim status As New JSWC.Status("Kobler opp til sftp server...")
        Try
          sftp.Connect()
          SendStand013Stream(sftp.OpenWrite(fi.AbsolutePath & "/ALTALIO" & order.ID & ".xml"), status, order, SendInfo)
        Catch ex As Exception
          Throw
        Finally
          status.Unload()
        End Try
      End Using
    Else
      Dim status As New JSWC.Status("Kobler opp til ftp server...")
      Try
        Dim ftp As New Ftp
        ftp.Server = fi.Host
        ftp.Port = If(fi.IsDefaultPort, 21, fi.Port)
        ftp.User = UserName
        ftp.Password = Password

        SendStand013Stream(ftp.UploadFile(fi.AbsolutePath & "/ALTALIO" & order.ID & ".txt"), status, order, SendInfo)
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
  ''' Builds one Stand013 interchange containing a single order and serialises it as XML straight
  ''' into the upload stream.
  ''' </summary>
  Private Shared Sub SendStand013Stream(ByVal st As Stream, ByVal status As Status, ByVal order As PurchaseOrder, ByVal SendInfo As SendInfo)
    status.DisplayText("Genererer XML av bestillingen...")

    Dim newInvoice As New Stand013.Interchange
    newInvoice.Envelope = New Stand013.Envelope()
    ' The current tick count serves as the interchange id, so each send gets a different value
    ' unless two sends fall within the same tick.
    newInvoice.Envelope.InterchangeId = Now.Ticks
    newInvoice.Envelope.From = SendInfo.Gln
    newInvoice.Envelope.To = order.Supplier.GLN
    newInvoice.Envelope.Date = Now

    Dim newDoc As New Stand013.OrderType
    newDoc.MessageVersion = "STAND013 v1.0"
    newDoc.OrderHeader = New Stand013.OrderHeaderType
    newDoc.OrderHeader.OrderType = Stand013.OrderHeaderTypeOrderType.Item220
    newDoc.OrderHeader.OrderNumber = order.ID
    newDoc.OrderHeader.OrderResponse = Stand013.MessageResponseType.Z1
    newDoc.OrderHeader.RequestedDeliveryDate = New Stand013.DateType
    newDoc.OrderHeader.RequestedDeliveryDate.DateCode = 2
    newDoc.OrderHeader.RequestedDeliveryDate.Date = order.DeliveryDate
    newDoc.OrderHeader.Supplier = New Stand013.PartyType
    newDoc.OrderHeader.Supplier.LocationId = order.Supplier.GLN
    newDoc.OrderHeader.Buyer = New Stand013.PartyType
    newDoc.OrderHeader.Buyer.LocationId = SendInfo.Gln
    newDoc.OrderHeader.Buyer.Name = Setup.SharedName
    ' OrgNumber receives SendInfo.CompanyNo passed through UBL.GetOnlyDigits, whereas the text
    ' formats use FixCompanyNo.
    newDoc.OrderHeader.Buyer.OrgNumber = UBL.GetOnlyDigits(SendInfo.CompanyNo)

    Dim details As New List(Of Stand013.OrderItemsType)

    For Each OrderLine In order.OrderLines
      Dim detail As New Stand013.OrderItemsType
      ' Line numbers are 1-based and follow the order of the order lines.
      detail.LineItemNum = details.Count + 1
      detail.ProductIdentification = New Stand013.ProductIdentificationType
      ' BuyersProductId carries our article number. Supplier number and GTIN follow the same
      ' choice as in SendAltalioStream.
      detail.ProductIdentification.BuyersProductId = OrderLine.ArticleNo
      If OrderLine.Article.Supplier.ID = order.Supplier.ID Then
        If OrderLine.SizeColorID > 0 AndAlso String.IsNullOrWhiteSpace(OrderLine.SizeColor.SupplierArtNo) = False Then
          detail.ProductIdentification.SuppliersProductId = OrderLine.SizeColor.SupplierArtNo
        ElseIf String.IsNullOrWhiteSpace(OrderLine.Article.SupplierArticleNo) = False Then
          detail.ProductIdentification.SuppliersProductId = OrderLine.Article.SupplierArticleNo
        End If
      End If
      If OrderLine.SizeColorID > 0 AndAlso String.IsNullOrWhiteSpace(OrderLine.SizeColor.EanNoString) = False Then
        detail.ProductIdentification.GTIN = OrderLine.SizeColor.EanNoString
      ElseIf String.IsNullOrWhiteSpace(OrderLine.Article.FirstEanNo) = False Then
        detail.ProductIdentification.GTIN = OrderLine.Article.FirstEanNo
      End If

      detail.PackageUnitType = "CU"
      detail.Description = OrderLine.Description
      detail.QuantityOrdered = OrderLine.Count
      If String.IsNullOrWhiteSpace(OrderLine.Info) = False Then
        detail.FreeText = {New Stand013.FreeTextType}
        detail.FreeText(0).Code = "PUR"
        detail.FreeText(0).Text = OrderLine.Info
      End If

      details.Add(detail)

    Next
    newDoc.OrderDetails = details.ToArray

    newDoc.OrderSummary = New Stand013.EanSummaryType
    ' The summary's line count equals the number of detail items.
    newDoc.OrderSummary.NumberOfLineItems = newDoc.OrderDetails.Length
    newInvoice.Order = {newDoc}

    Dim s As New Xml.Serialization.XmlSerializer(GetType(Stand013.Interchange))
    s.Serialize(st, newInvoice)
  End Sub

  ''' <summary>
  ''' Writes an EFONELFO order file named B4 plus the order id into the FTP login directory, in code
  ''' page 1252. It contains a BH header padded to 49 fields and one 14-field BL line per order
  ''' line, all semicolon-separated.
  ''' </summary>
  Private Shared Function SendEFO_NELFO(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal Format As EdiFormatEnum, ByVal order As PurchaseOrder, ByVal SendInfo As SendInfo) As String
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password
    Dim SW As New StreamWriter(FTP.UploadFile("B4" & order.ID & ".txt"), System.Text.Encoding.GetEncoding(1252))

    Dim fields As New List(Of String)
    fields.Add("BH")
    fields.Add("EFONELFO")
    fields.Add("4.0")   'VersjonsNr
    fields.Add(FixCompanyNo(order.Supplier.CompanyNo)) 'Til. Fieldnavn. Tom. Verdi. Info
    fields.Add(FixCompanyNo(SendInfo.CompanyNo))  'Fra. Fieldnavn. Tom. Verdi. Info
    fields.Add(order.ID)  'BestNr. Fieldnavn. Tom. Verdi. Info
    fields.Add(order.Supplier.CustomerNo) 'KunNr. Fieldnavn. Info
    fields.Add(String.Empty)  'AvsenderID. Fieldnavn. Tom
    fields.Add(String.Empty)  'MottakerID. Fieldnavn. Tom
    fields.Add(String.Empty)  'BrevNr. Fieldnavn. Tom
    fields.Add(String.Empty)  'Filoverføringstype. Fieldnavn. Tom
    fields.Add(String.Empty)  'MeldingsType. Fieldnavn. Tom

    ' A GLN is sent as identifier type E followed by the GLN; without a GLN both fields stay
    ' empty. The supplier side below follows the same rule.
    If String.IsNullOrWhiteSpace(SendInfo.Gln) Then
      fields.Add(String.Empty)  'IdentifikatortypeLevAvsender. Fieldnavn. Tom. Verdi. Info
      fields.Add(String.Empty)  'OrganisasjonsnrLevAvsender "Selger"
    Else
      fields.Add("E")
      fields.Add(SendInfo.Gln)
    End If

    If String.IsNullOrWhiteSpace(order.Supplier.GLN) Then
      fields.Add(String.Empty)  'IdentifikatortypeLevMottaker. Fieldnavn. Tom. Verdi. Info
      fields.Add(String.Empty)  'IdentifikatortypeLevMottaker. Fieldnavn. Obligatorisk. Info
    Else
      fields.Add("E")
      fields.Add(order.Supplier.GLN)
    End If

    fields.Add(String.Empty)  'BrevType. Fieldnavn. Tom
    ' References are cut to 25 characters. Left returns shorter text unchanged.
    fields.Add(Left(order.Reference, 25))  'Ref.Avsender. Fieldnavn. Obligatorisk. Verdi. Info
    fields.Add(Left(order.Reference, 25)) 'Ref.Mottaker. Fieldnavn. Tom. Verdi. Info
    fields.Add("E")  'LeveringstypeKode. Fieldnavn. Tom. Verdi. Info. Obligatorisk. Med verdien: E = Etter beste evne
    fields.Add(String.Empty)  'LeveringstypeTekst. Fieldnavn. Tom.
    fields.Add(String.Empty)  'LevDatoType. Fieldnavn. Tom.
    fields.Add(order.DeliveryDate.ToString("yyyyMMdd"))  'LeveringsDato. Fieldnavn. Obligatorisk. Info
    fields.Add(String.Empty)  'LevTidBeskrivelse. Fieldnavn. Tom
    fields.Add(String.Empty)  'LevTidFrom. Fieldnavn. Tom
    fields.Add(String.Empty)  'LevTidTo. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentDatoType. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentDato. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentTidBeskrivelse. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentTidFrom. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentTidTo. Fieldnavn. Tom
    fields.Add(String.Empty)  'RabattDato. Fieldnavn. Tom
    fields.Add(String.Empty)  'FraktType. Fieldnavn. Tom
    fields.Add(String.Empty)  'FormidlingType. Fieldnavn. Tom
    fields.Add(String.Empty)  'EmballasjeType. Fieldnavn. Tom
    fields.Add(String.Empty)  'Merknad. Fieldnavn. Tom
    fields.Add(String.Empty)
    ' The contact name, phone and email are cut to 35, 15 and 60 characters.
    fields.Add(Left(order.Employee.Name, 35))
    fields.Add(Left(order.Employee.Phone, 15))
    fields.Add(String.Empty)
    fields.Add(String.Empty)
    fields.Add(Left(order.Employee.Email, 60))

    ' MakeFields replaces any semicolon inside a value with a space and pads the record to 49
    ' fields.
    SW.WriteLine(MakeFields(fields, ";"c, 49))

    For t As Int32 = 0 To order.OrderLines.Count - 1

      Dim artNo As String = String.Empty
      Dim artType As Int32
      ' Product identifier priority: the variant's EAN, then the article's first EAN, both as type
      ' 2; then the producer number as type 3. Otherwise type 0 is used with the supplier number,
      ' the NOBB number or our article number, in that order.
      If order.OrderLines.Item(t).SizeColorID > 0 Then
        With New SizeColor(order.OrderLines.Item(t).SizeColorID)
          If .EanNoString <> String.Empty Then
            artType = 2  'GTIN(EAN Nr)
            artNo = .EanNoString  'EAN Nr
          End If
        End With
      End If
      ' In Visual Basic, comparing with String.Empty also treats Nothing as empty, so a missing
      ' value falls through to the next choice.
      If artNo = String.Empty Then
        If order.OrderLines.Item(t).Article.FirstEanNo <> String.Empty Then
          artType = 2  'GTIN(EAN Nr)
          artNo = order.OrderLines.Item(t).Article.FirstEanNo  'EAN Nr
        ElseIf order.OrderLines.Item(t).Article.ProducerArticleNo <> String.Empty Then
          artType = 3  'Leverandørens artikkelnr
          artNo = order.OrderLines.Item(t).Article.ProducerArticleNo  'LevartNr
        Else
          artType = 0 '99=Egen
          If order.OrderLines.Item(t).Article.SupplierArticleNo <> String.Empty Then
            artNo = order.OrderLines.Item(t).Article.SupplierArticleNo
          ElseIf order.OrderLines.Item(t).Article.NobbNo <> String.Empty Then
            artNo = order.OrderLines.Item(t).Article.NobbNo
          Else
            artNo = order.OrderLines.Item(t).Article.ArticleNo  '"Egen"  ""
          End If
        End If
      End If

      fields = New List(Of String)
      fields.Add("BL")
      fields.Add((t + 1).ToString) 'RadNr. Fieldnavn. Obligatorisk
      fields.Add(order.ID)  'BestNr. Fieldnavn. Obligatorisk. Verdi. Info
      fields.Add(artType) 'ProduktIDType. Fieldnavn. Obligatorisk = 0
      ' The chosen identifier is cut to 14 characters.
      fields.Add(Left(artNo, 14)) 'ProduktID. Fieldnavn. Info
      fields.Add(Left(order.OrderLines.Item(t).Description, 30))  'Produktnavn. Fieldnavn. Obligatorisk. Info
      ' Descriptions longer than 30 characters continue in the second name field. A 45-character
      ' description gives the first 30 characters and then the remaining 15, and text beyond 60
      ' characters is dropped.
      If order.OrderLines.Item(t).Description.Length > 30 Then
        fields.Add(Left(order.OrderLines.Item(t).Description.Substring(30), 30))  'Produktnavn2. Fieldnavn. Info
      Else
        fields.Add(String.Empty) 'Produktnavn2. Fieldnavn. Info
      End If
      ' The quantity is sent in hundredths as a whole number, so a count of 2.5 becomes 250.
      fields.Add((order.OrderLines.Item(t).Count * 100).ToString("0"))  'AntBestilt. Fieldnavn. Obligatorisk
      fields.Add("EA")  'Enhetskode. Fieldnavn. Obligatorisk. Info ---- Verdi= EA
      ' Our own article number, cut to 25 characters, goes in the last field.
      fields.Add(Left(order.OrderLines.Item(t).ArticleNo, 25))  'PubliseringsID. Fieldnavn. Tom.

      SW.WriteLine(MakeFields(fields, ";"c, 14))
    Next

    SW.Close()
    FTP.CloseStream()
    FTP = Nothing
    Return String.Empty
  End Function

  ''' <summary>
  ''' Writes the same EFONELFO layout as SendEFO_NELFO, except that the header's GLN fields are
  ''' always empty. Each line's product identifier is the article's supplier number with type 0.
  ''' </summary>
  Private Shared Function SendMalorama(ByVal FTPServer As String, ByVal UserName As String, ByVal Password As String, ByVal Format As EdiFormatEnum, ByVal order As PurchaseOrder, ByVal SendInfo As SendInfo) As String
    Dim FTP As New Ftp
    FTP.Server = FTPServer
    FTP.User = UserName
    FTP.Password = Password

    Dim SW As New StreamWriter(FTP.UploadFile("B4" & order.ID & ".txt"), System.Text.Encoding.GetEncoding(1252))

    Dim fields As New List(Of String)
    fields.Add("BH")
    fields.Add("EFONELFO")
    fields.Add("4.0")   'VersjonsNr
    fields.Add(FixCompanyNo(order.Supplier.CompanyNo)) 'Til. Fieldnavn. Tom. Verdi. Info
    fields.Add(FixCompanyNo(SendInfo.CompanyNo))  'Fra. Fieldnavn. Tom. Verdi. Info
    fields.Add(order.ID)  'BestNr. Fieldnavn. Tom. Verdi. Info
    fields.Add(order.Supplier.CustomerNo) 'KunNr. Fieldnavn. Info
    fields.Add(String.Empty)  'AvsenderID. Fieldnavn. Tom
    fields.Add(String.Empty)  'MottakerID. Fieldnavn. Tom
    fields.Add(String.Empty)  'BrevNr. Fieldnavn. Tom
    fields.Add(String.Empty)  'Filoverføringstype. Fieldnavn. Tom
    fields.Add(String.Empty)  'MeldingsType. Fieldnavn. Tom
    fields.Add(String.Empty)  'IdentifikatortypeLevAvsender. Fieldnavn. Tom. Verdi. Info
    fields.Add(String.Empty)  'IdentifikatortypeLevAvsender. Fieldnavn. Obligatorisk. Info
    fields.Add(String.Empty)  'IdentifikatortypeLevMottaker. Fieldnavn. Tom. Verdi. Info
    fields.Add(String.Empty)  'IdentifikatortypeLevMottaker. Fieldnavn. Obligatorisk. Info
    fields.Add(String.Empty)  'BrevType. Fieldnavn. Tom
    fields.Add(Left(order.Reference, 25))  'Ref.Avsender. Fieldnavn. Obligatorisk. Verdi. Info
    fields.Add(Left(order.Reference, 25)) 'Ref.Mottaker. Fieldnavn. Tom. Verdi. Info
    fields.Add("E")  'LeveringstypeKode. Fieldnavn. Tom. Verdi. Info. Obligatorisk. Med verdien: E = Etter beste evne
    fields.Add(String.Empty)  'LeveringstypeTekst. Fieldnavn. Tom.
    fields.Add(String.Empty)  'LevDatoType. Fieldnavn. Tom.
    fields.Add(order.DeliveryDate.ToString("yyyyMMdd"))  'LeveringsDato. Fieldnavn. Obligatorisk. Info
    fields.Add(String.Empty)  'LevTidBeskrivelse. Fieldnavn. Tom
    fields.Add(String.Empty)  'LevTidFrom. Fieldnavn. Tom
    fields.Add(String.Empty)  'LevTidTo. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentDatoType. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentDato. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentTidBeskrivelse. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentTidFrom. Fieldnavn. Tom
    fields.Add(String.Empty)  'HentTidTo. Fieldnavn. Tom
    fields.Add(String.Empty)  'RabattDato. Fieldnavn. Tom
    fields.Add(String.Empty)  'FraktType. Fieldnavn. Tom
    fields.Add(String.Empty)  'FormidlingType. Fieldnavn. Tom
    fields.Add(String.Empty)  'EmballasjeType. Fieldnavn. Tom
    fields.Add(String.Empty)  'Merknad. Fieldnavn. Tom
    fields.Add(String.Empty)
    fields.Add(Left(order.Employee.Name, 35))
    fields.Add(Left(order.Employee.Phone, 15))
    fields.Add(String.Empty)
    fields.Add(String.Empty)
    fields.Add(Left(order.Employee.Email, 60))

    SW.WriteLine(MakeFields(fields, ";"c, 49))

    For t As Int32 = 0 To order.OrderLines.Count - 1

      Dim artType As Int32 = 0 '99=Egen

      ' When the article has no supplier number, Left turns it into an empty product identifier.
      Dim artNo As String = order.OrderLines.Item(t).Article.SupplierArticleNo  '"Egen"  ""

      fields = New List(Of String)
      fields.Add("BL")
      fields.Add((t + 1).ToString) 'RadNr. Fieldnavn. Obligatorisk
      fields.Add(order.ID)  'BestNr. Fieldnavn. Obligatorisk. Verdi. Info
      fields.Add(artType) 'ProduktIDType. Fieldnavn. Obligatorisk = 0
      fields.Add(Left(artNo, 14)) 'ProduktID. Fieldnavn. Info
      fields.Add(Left(order.OrderLines.Item(t).Description, 30))  'Produktnavn. Fieldnavn. Obligatorisk. Info
      If order.OrderLines.Item(t).Description.Length > 30 Then
        fields.Add(Left(order.OrderLines.Item(t).Description.Substring(30), 30))  'Produktnavn2. Fieldnavn. Info
      Else
        fields.Add(String.Empty) 'Produktnavn2. Fieldnavn. Info
      End If
      fields.Add((order.OrderLines.Item(t).Count * 100).ToString("0"))  'AntBestilt. Fieldnavn. Obligatorisk
      fields.Add("EA")  'Enhetskode. Fieldnavn. Obligatorisk. Info ---- Verdi= EA
      fields.Add(Left(order.OrderLines.Item(t).ArticleNo, 25))  'PubliseringsID. Fieldnavn. Tom.

      SW.WriteLine(MakeFields(fields, ";"c, 14))
    Next



    SW.Close()
    FTP.CloseStream()
    FTP = Nothing
    Return String.Empty
  End Function

  ''' <summary>
  ''' Writes the values joined by the separator as one line, without the separator replacement or
  ''' padding that MakeFields applies.
  ''' </summary>
  Private Shared Sub Write(ByVal SW As StreamWriter, ByVal separator As Char, ByVal ParamArray value() As String)
    SW.WriteLine(Join(value, separator))
  End Sub

  ''' <summary>
  ''' Prepares a record: separators inside values become spaces, and the list is padded with empty
  ''' fields up to NoOfFields. Longer lists are not cut. Example: "BH" and "a;b" with 4 fields give
  ''' "BH;a b;;".
  ''' </summary>
  Private Shared Function MakeFields(ByVal values As List(Of String), ByVal separator As Char, ByVal NoOfFields As Int32) As String
    Dim newValues As New List(Of String)
    For Each value In values
      newValues.Add(value.Replace(separator, " "))
    Next

    While newValues.Count < NoOfFields
      newValues.Add(String.Empty)
    End While


    Return Join(newValues.ToArray, separator)
  End Function


  ''' <summary>
  ''' Normalises an organisation number to "NO", nine characters and "MVA". After lower-casing, it
  ''' removes spaces and every occurrence of "mva" and "no", then keeps the first nine remaining
  ''' characters. "NO 123 456 789 MVA" becomes "NO123456789MVA", and a value that leaves nothing
  ''' returns an empty string.
  ''' </summary>
  Private Shared Function FixCompanyNo(ByVal value As String) As String
    Dim str2 As String = Left(value.ToLower.Replace(" ", "").Replace("mva", "").Replace("no", ""), 9)
    If str2 <> String.Empty Then
      Return "NO" & str2 & "MVA"
    Else
      Return str2
    End If
  End Function

#End Region
End Class
