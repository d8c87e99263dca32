' Keeps per-licence relay links in the ALTALIOLink table and uses them to query other licences
' over a relay server. ALTALIOLink is a persisted row with a licence number, server, database and
' two flags. LookupStock and CustomerSync each connect once, match every flagged link against the
' connection's access list and send one command per matching service (26 for stock, 25 for
' customers). They then block on an AutoResetEvent until their Received handler stores a reply in
' the shared field p and sets it. CustomerSync then saves the received customers and afterwards
' writes each link's next customer version.
Imports RelayClient
Imports PELLANOR
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Threading
Imports RelayShared.Tools


<ALTALIOClass("LicenceNo,Server,Db,GetCustomers,LookupStock", "LicenceNo")>
Public Class ALTALIOLink
    Inherits ObjectBase



    ''' <summary>
    ''' The column order here must match the fixed ordinals read in FillFromReader (0 = key ... 5 =
    ''' LookupStock). FetchMe and GetList append " where " plus a raw filter to this text.
    ''' </summary>
    Private Shared BaseSQL As String = "Select ALTALIOLinkId, LicenceNo, Server, Db, GetCustomers, LookupStock from ALTALIOLink"


    ''' <summary>
    ''' Creates an unsaved link with ID 0; mSqlId names the key column the base class uses when
    ''' fetching.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        mSqlId = "ALTALIOLinkId"
        Init()
    End Sub


    ''' <summary>
    ''' Loads the row with this key. ID 0, or a key with no row, leaves a blank initialised link
    ''' instead of failing, so callers must check ID or IsValid afterwards.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        MyBase.new()
        mSqlId = "ALTALIOLinkId"
        If ID = 0 OrElse Not Fetch("ALTALIOLinkId=" & ID) Then
            Init()
        End If
    End Sub


    ''' <summary>
    ''' Used by GetList for each row of an open reader. The reader must already be on a row with
    ''' BaseSQL's column order; the object is marked valid without calling Fetch.
    ''' </summary>
    Protected Sub New(ByVal FromSqlReader As System.Data.SqlClient.SqlDataReader)
        FillFromReader(FromSqlReader)
        MyBase.mSqlId = "ALTALIOLinkId"
        mIsValid = True
    End Sub


#Region " Properties "

    Private mLicenceNo As Integer
    <ALTALIOAttribute(PropertyType.Normal, "", 80, "Lisensnr.")>
    Public Property LicenceNo() As Integer
        Get
            Return mLicenceNo
        End Get
        Set(ByVal value As Integer)
            ' OnPropertyChange is raised only when ChangeProperty reports that the stored value
            ' was replaced; the other four setters follow the same pattern.
            If ChangeProperty(mLicenceNo, value) Then
                OnPropertyChange("LicenceNo")
            End If
        End Set
    End Property

    Private mServer As String
    <ALTALIOAttribute(PropertyType.Normal, "", 110, "Server")>
    Public Property Server() As String
        Get
            Return mServer
        End Get
        Set(Value As String)
            If ChangeProperty(mServer, Value) Then
                OnPropertyChange("Server")
            End If
        End Set
    End Property

    Private mDb As String
    <ALTALIOAttribute(PropertyType.Normal, "", 110, "Database")>
    Public Property Db() As String
        Get
            Return mDb
        End Get
        Set(Value As String)
            If ChangeProperty(mDb, Value) Then
                OnPropertyChange("Db")
            End If
        End Set
    End Property

    Private mGetCustomers As Boolean
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Hent kunder")>
    Public Property GetCustomers As Boolean
        Get
            Return mGetCustomers
        End Get
        Set(Value As Boolean)
            If ChangeProperty(mGetCustomers, Value) Then
                OnPropertyChange("GetCustomers")
            End If
        End Set
    End Property

    Private mLookupStock As Boolean
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Slå opp saldo")>
    Public Property LookupStock As Boolean
        Get
            Return mLookupStock
        End Get
        Set(Value As Boolean)
            If ChangeProperty(mLookupStock, Value) Then
                OnPropertyChange("LookupStock")
            End If
        End Set
    End Property

#End Region


#Region " Data-access "

    ''' <summary>
    ''' Resets every data field to its default but leaves the key untouched.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mLicenceNo = 0
        mServer = String.Empty
        mDb = String.Empty
        mGetCustomers = False
        mLookupStock = False
    End Sub


    ''' <summary>
    ''' Deletes by mID with a parameter, so nothing happens when no row has that key.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Using mng As SqlManager = New SqlManager(False)
            Using cmd As SqlClient.SqlCommand = mng.CreateCommand("Delete from ALTALIOLink where ALTALIOLinkId=@ALTALIOLinkId")
                cmd.Parameters.AddWithValue("ALTALIOLinkId", mID)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Server and Db start as empty strings rather than Nothing. ToString and the trimmed lowercase
    ''' comparisons in LookupStock and CustomerSync call methods on them.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "ALTALIOLinkId"
        mServer = String.Empty
        mDb = String.Empty
    End Sub


    ''' <summary>
    ''' One command serves both update and insert: the five value parameters are added first, then
    ''' either the key is added for an update or the text is swapped to an insert.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        Using Mng As SqlManager = New SqlManager(False)
            Using cmd As SqlClient.SqlCommand = mng.CreateCommand("Update ALTALIOLink set LicenceNo=@LicenceNo, Server=@Server, Db=@Db, GetCustomers=@GetCustomers, LookupStock=@LookupStock where ALTALIOLinkId=@ALTALIOLinkId")
                cmd.Parameters.AddWithValue("LicenceNo", mLicenceNo)
                cmd.Parameters.AddWithValue("Server", mServer)
                cmd.Parameters.AddWithValue("Db", mDb)
                cmd.Parameters.AddWithValue("GetCustomers", mGetCustomers)
                cmd.Parameters.AddWithValue("LookupStock", mLookupStock)
                If ID > 0 Then
                    cmd.Parameters.AddWithValue("ALTALIOLinkId", ID)
                    cmd.ExecuteNonQuery()
                Else
                    ' The insert returns the new key through "output inserted". Example: a new
                    ' link with ID 0 is inserted, the scalar returns 17, and ID becomes 17, so the
                    ' next save takes the update branch.
                    cmd.CommandText = "Insert into ALTALIOLink (LicenceNo, Server, Db, GetCustomers, LookupStock) output inserted.ALTALIOLinkId values (@LicenceNo, @Server, @Db, @GetCustomers, @LookupStock)"
                    ID = Cint(cmd.ExecuteScalar())
                End If
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Reads by ordinal, so it depends on BaseSQL's column order. SqlDataReader.GetString throws if
    ''' Server or Db is NULL in the table.
    ''' </summary>
    Protected Sub FillFromReader(ByVal SqlReader As SqlClient.SqlDataReader)
        mId = CInt(SqlReader(0))
        mLicenceNo = SqlReader.GetInt32(1)
        mServer = SqlReader.GetString(2)
        mDb = SqlReader.GetString(3)
        mGetCustomers = SqlReader.GetBoolean(4)
        mLookupStock = SqlReader.GetBoolean(5)
    End Sub

    ''' <summary>
    ''' With no reader passed in, the method builds BaseSQL plus the filter on the shared SqlCon.
    ''' CloseConnection makes closing the reader also close that connection. With a reader passed
    ''' in, it just reads the next row from it.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = BaseSQL
            If filter <> "" Then
                cmd.CommandText &= " where " & filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            Dim oldId As Integer = mID
            FillFromReader(SqlReader)
            If closeReader Then
                SqlReader.Close()
            End If
            ' Values just loaded are not treated as edits, and OnIdChanged fires only when the
            ' loaded key differs from the one held before.
            SetIsChanged(False)
            SetObjectState(Nothing)
            If oldId <> mID Then
                OnIdChanged()
            End If
            Return True
        Else
            ' With no row, the reader is closed whatever closeReader says, and False tells the
            ' caller nothing was loaded.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Opens its own SqlManager rather than the shared connection. A null or empty filter returns
    ''' every link, and no matching rows gives an empty list.
    ''' </summary>
    Public Shared Function GetList(Filter As String) As List(Of ALTALIOLink)
        Dim ls As New List(Of ALTALIOLink)
        Using mng As New SqlManager(False)
            Using cmd As SqlClient.SqlCommand = mng.CreateCommand(BaseSQL)
                If Not String.IsNullOrEmpty(filter) Then
                    cmd.CommandText &= " where " & Filter
                End If
                Using SqlReader As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Do While SqlReader.Read
                        ls.Add(New ALTALIOLink(SqlReader))
                    Loop
                End Using
            End Using
        End Using
        Return ls
    End Function

#End Region

    ''' <summary>
    ''' Example: licence 1234, server "srv", db "shop" gives "1234 srv/shop".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0} {1}/{2}", mLicenceNo, mServer, mDb)
    End Function

    ''' <summary>
    ''' CustomerVersion is not in BaseSQL, so Save and Fetch never touch it; it is only written here
    ''' and read in GetCustomerVersion. An unsaved link (mId 0) is skipped.
    ''' </summary>
    Public Sub SetCustomerVersion(ByVal value As Long)
        If mId <> 0 Then
            Using mng As New SqlManager(False)
                Using cmd As SqlClient.SqlCommand = mng.CreateCommand("Update ALTALIOLink set CustomerVersion=@Version where ALTALIOLinkId=@ALTALIOLinkId")
                    cmd.Parameters.AddWithValue("ALTALIOLinkId", ID)
                    cmd.Parameters.AddWithValue("Version", value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' An unsaved link reports Long.MaxValue. GetCustomers sends this value as eight bytes with
    ''' command 25.
    ''' </summary>
    Public Function GetCustomerVersion() As Long
        If mId = 0 Then Return Long.MaxValue
        Using mng As New SqlManager(False)
            Using cmd As SqlClient.SqlCommand = mng.CreateCommand("Select CustomerVersion from ALTALIOLink where ALTALIOLinkId=@ALTALIOLinkId")
                cmd.Parameters.AddWithValue("ALTALIOLinkId", ID)
                Return CLng(cmd.ExecuteScalar)
            End Using
        End Using
    End Function

End Class




Public Class LookupStock

    ''' <summary>
    ''' mSignal is set by PacketReceived when a non-status packet arrives. p holds that packet, and
    ''' mLastStatus is when the last status packet (command 255) came.
    ''' </summary>
    Private mSignal As AutoResetEvent
    Private p As Packet
    Private mLastStatus As DateTime


    ''' <summary>
    ''' Returns one combined list for all links with LookupStock set. Each link that does not answer
    ''' properly, and each failed connection, adds a placeholder row carrying a message instead of
    ''' stock data.
    ''' </summary>
    Public Function GetStockDetail(ByVal eanNos As String, ByVal articleNo As String) As List(Of ArticleStockLookupDetail)
        Dim ls As New List(Of ArticleStockLookupDetail)

        Dim links As SmartList(Of ALTALIOLink) = New SmartList(Of ALTALIOLink)("LookupStock=1")
        If links.Count > 0 Then
            Dim ri As ConnectResult
            Using cln As RelayClient.RelayClient = New RelayClient.RelayClient
                ' Logs on with the shared licence number plus the lowercased server and database
                ' name, whose tab is replaced by a comma. The password is that same name encrypted
                ' with the licence number.
                ri = cln.Connect(RelayServer.IpAddress, RelayServer.Port, False, Setup.SharedLicenceNo & "," & Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Encrypting.Encrypt(Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Setup.SharedLicenceNo))
                Select Case ri
                    Case ConnectResult.Connected
                        ' The handler is attached only after a successful connect, and it stays
                        ' attached for every request on this client.
                        AddHandler cln.Received, AddressOf PacketReceived
                        For Each link As ALTALIOLink In links
                            For Each svc As Service In cln.AccessList
                                ' A service name is tab-separated as licence, server, database.
                                ' Server and database compare trimmed and case-insensitively.
                                ' Example: "1234<tab>SRV <tab>Shop" matches a link 1234/srv/shop.
                                Dim parts As String() = svc.Name.Split(vbTab)
                                If link.LicenceNo = parts(0) AndAlso link.Server.ToLower.Trim = parts(1).ToLower.Trim AndAlso link.Db.ToLower.Trim = parts(2).ToLower.Trim Then
                                    ' A fresh event per request, so a signal left over from an
                                    ' earlier request cannot release this wait.
                                    mSignal = New AutoResetEvent(False)
                                    If cln.Send(26, articleNo & vbTab & eanNos, svc.Id) Then
                                        Do
                                            ' Waits in five-second slices. If a status packet
                                            ' arrived within the last five seconds it keeps
                                            ' waiting; otherwise it records a no-answer row and
                                            ' moves to the next service. mLastStatus starts at
                                            ' DateTime.MinValue, so without any status packet the
                                            ' first timeout gives up.
                                            If mSignal.WaitOne(5000) Then
                                                Exit Do
                                            Else
                                                Dim currentTime As Date = Date.Now
                                                Dim span = currentTime.Subtract(mLastStatus)
                                                If span.TotalSeconds >= 5 Then
                                                    ls.Add(New ArticleStockLookupDetail(link.LicenceNo, String.Empty, "Svarte ikke!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                                    Continue For
                                                End If
                                            End If
                                        Loop
                                        ' Classifies the reply: disconnected client, denied
                                        ' access, a stock delivery for command 26 (parsed into
                                        ' rows), or anything else as a receive error.
                                        If p.PacketType = PacketType.ClientInactive Then
                                            ls.Add(New ArticleStockLookupDetail(link.LicenceNo, String.Empty, "Frakoblet!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                        ElseIf p.PacketType = PacketType.Denied Then
                                            ls.Add(New ArticleStockLookupDetail(link.LicenceNo, String.Empty, "Ingen tilgang!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                        ElseIf p.Command = 26 AndAlso p.PacketType = PacketType.Delivery Then
                                            ls.AddRange(ArticleStockLookupDetail.FromByteArray(p.Data))
                                        Else
                                            ls.Add(New ArticleStockLookupDetail(link.LicenceNo, String.Empty, "Feil data mottak!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        ' Disconnects only after every link and service has been tried.
                        cln.Disconnect()
                    Case ConnectResult.NoServices
                        ' The connect failures each yield a single row whose first field starts
                        ' with "*", and no link is queried.
                        ls.Add(New ArticleStockLookupDetail("*Ingen tilganger", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                    Case ConnectResult.NoServer
                        ls.Add(New ArticleStockLookupDetail("*Relayserver nede", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                    Case ConnectResult.Error
                        ls.Add(New ArticleStockLookupDetail("*Komm. problemer", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                    Case ConnectResult.Unknown
                        ls.Add(New ArticleStockLookupDetail("*Ukjent feil", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                End Select
            End Using
        End If
        Return ls
    End Function

    ''' <summary>
    ''' Command 255 only refreshes the liveness time. Every other packet becomes the reply and
    ''' releases the waiting loop.
    ''' </summary>
    Private Sub PacketReceived(sender As Object, e As RelayClient.ReceivedEventArgs)
        If e.Packet.Command = 255 Then
            mLastStatus = Now
        Else
            p = e.Packet
            mSignal.Set()
        End If
    End Sub

End Class

Public Class CustomerSync

    ''' <summary>
    ''' Shared, so at most one background sync runs at a time across all instances;
    ''' GetCustomersAsync ignores calls while it is busy.
    ''' </summary>
    Private Shared WithEvents bw As New BackgroundWorker()

    Public Event Status As EventHandler(Of StatusEventArgs)
    Private mSignal As AutoResetEvent
    Private p As Packet
    Private mLastStatus As DateTime
    ''' <summary>
    ''' Collects the data of each command-25 delivery for the current link; PacketReceived adds to
    ''' it while the wait loop reads its Count. TotalCustomers accumulates accepted batches across
    ''' links.
    ''' </summary>
    Private customers As New ConcurrentBag(Of Byte())
    Private TotalCustomers As New List(Of Byte())
    ''' <summary>
    ''' Any entry here makes GetCustomers return False, and the background worker passes the list on
    ''' as its result.
    ''' </summary>
    Public Messages As New List(Of String)


    ''' <summary>
    ''' Returns the raw tab-separated service names; any connect result other than Connected gives
    ''' an empty list.
    ''' </summary>
    Public Shared Function GetAccessList() As List(Of String)
        Dim ls As New List(Of String)
        Using cln As RelayClient.RelayClient = New RelayClient.RelayClient
            Select Case cln.Connect(RelayServer.IpAddress, RelayServer.Port, False, Setup.SharedLicenceNo & "," & Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Encrypting.Encrypt(Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Setup.SharedLicenceNo))
                Case ConnectResult.Connected
                    For Each svc As Service In cln.AccessList
                        ls.Add(svc.Name)
                    Next
                Case Else
                    ' no action
            End Select
        End Using
        Return ls
    End Function

    Public Shared Sub GetCustomersAsync()
        If Not bw.IsBusy Then
            bw.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread with a fresh instance and SkipNew set, so links whose
    ''' CustomerVersion is -1 or lower are left out.
    ''' </summary>
    Private Shared Sub bw_DoWork(sender As Object, e As DoWorkEventArgs) Handles bw.DoWork
        Dim sync As New CustomerSync
        sync.GetCustomers(True)
        e.Result = sync.Messages
    End Sub

    ''' <summary>
    ''' A thrown error is emailed to the admin and reported. A run that finished with messages sends
    ''' them in one email, and a cancelled run does nothing.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bw.RunWorkerCompleted
        If Not e.Cancelled Then
            If e.Error IsNot Nothing Then
                SetupUI.SendAdminEmail("ALTALIOLink feilmelding for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av kunder med PCKlink feilet følgende melding" & vbCrLf & vbCrLf & e.Error.ToString)
                Licence.ReportError(e.Error)
            Else
                Dim ls As List(Of String) = DirectCast(e.Result, List(Of String))
                If ls IsNot Nothing AndAlso ls.Count > 0 Then
                    ' report messages
                    SetupUI.SendAdminEmail("ALTALIOLink advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av kunder med PCKlink returnerte følgende meldinger" & vbCrLf & vbCrLf & Join(ls.ToArray, vbCrLf))
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Works in three phases: request customers from every matching service, save the received
    ''' customers, then store each link's next version. Messages and TotalCustomers are reset first
    ''' so an instance can be reused.
    ''' </summary>
    Public Function GetCustomers(ByVal SkipNew As Boolean) As Boolean
        Messages = New List(Of String)
        TotalCustomers.Clear()

        Dim links As SmartList(Of ALTALIOLink) = New SmartList(Of ALTALIOLink)("GetCustomers=1" & If(SkipNew, " and CustomerVersion>-1", String.Empty))
        ' Versions are collected here and written only after the import loop has finished.
        Dim setVersion As New Dictionary(Of ALTALIOLink, Long)
        If links.Count > 0 Then
            Dim ri As ConnectResult
            Using cln As RelayClient.RelayClient = New RelayClient.RelayClient
                ri = cln.Connect(RelayServer.IpAddress, RelayServer.Port, False, Setup.SharedLicenceNo & "," & Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Encrypting.Encrypt(Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Setup.SharedLicenceNo))
                Select Case ri
                    Case ConnectResult.Connected
                        AddHandler cln.Received, AddressOf PacketReceived
                        For Each link As ALTALIOLink In links
                            For Each svc As Service In cln.AccessList
                                Dim parts As String() = svc.Name.Split(vbTab)
                                If link.LicenceNo = parts(0) AndAlso link.Server.ToLower.Trim = parts(1).ToLower.Trim AndAlso link.Db.ToLower.Trim = parts(2).ToLower.Trim Then
                                    ' A fresh bag per link, so the progress count restarts for
                                    ' each service.
                                    customers = New ConcurrentBag(Of Byte())
                                    mSignal = New AutoResetEvent(False)
                                    ' The payload is the eight bytes of the link's stored customer
                                    ' version.
                                    If cln.Send(25, BitConverter.GetBytes(link.GetCustomerVersion), svc.Id) Then
                                        Do
                                            ' Raised once per wait cycle with the count received
                                            ' for this link and the total already taken from
                                            ' earlier links.
                                            RaiseEvent Status(Me, New StatusEventArgs($"Receiving customers...", Me.customers.Count, TotalCustomers.Count))
                                            ' Each command-25 delivery refreshes mLastStatus, so a
                                            ' timeout while data is still streaming in keeps
                                            ' waiting. Any other packet ends the wait through
                                            ' mSignal.
                                            If mSignal.WaitOne(5000) Then
                                                Exit Do
                                            Else
                                                Dim currentTime As Date = Date.Now
                                                Dim span = currentTime.Subtract(mLastStatus)
                                                If span.TotalSeconds >= 5 Then
                                                    Messages.Add($"{link.LicenceNo} svarte ikke innen angitt tid...")
                                                    Continue For
                                                End If
                                            End If
                                        Loop
                                        ' Each non-delivery outcome adds a message naming the
                                        ' licence and leaves the customers collected for this link
                                        ' unused.
                                        If p.PacketType = PacketType.ClientInactive Then
                                            Messages.Add($"{link.LicenceNo} var frakoblet...")
                                        ElseIf p.PacketType = PacketType.Denied Then
                                            Messages.Add($"{link.LicenceNo} du har ikke tilgang...")
                                        ElseIf p.PacketType <> PacketType.Delivery Then
                                            Messages.Add($"{link.LicenceNo} returnerte feil pakketype...")
                                        Else
                                            If p.Command = 25 Then
                                                TotalCustomers.AddRange(customers)
                                                Try
                                                    ' The version comes as UTF-8 text. If it does not
                                                    ' parse as a Long, a message is added and that
                                                    ' link's version stays unchanged.
                                                    setVersion.Add(link, CLng(System.Text.Encoding.UTF8.GetString(p.Data)))
                                                Catch ex As Exception
                                                    Messages.Add($"{link.LicenceNo} Kunne ikke hente ned neste versjonsnummer fra server")
                                                End Try
                                            Else
                                                Messages.Add($"{link.LicenceNo} Melding: {System.Text.Encoding.UTF8.GetString(p.Data)}")
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        cln.Disconnect()
                    Case ConnectResult.NoServices
                        Messages.Add("Du har ikke tilgang til noen kundebaser.")
                    Case ConnectResult.NoServer
                        Messages.Add("Relayserver er nede.")
                    Case ConnectResult.Error
                        Messages.Add("Kommunikasjonsproblemer med relayserver.")
                    Case ConnectResult.Unknown
                        Messages.Add("Ukjent feil med relayserver.")
                End Select
            End Using
        End If
        ' import customers
        If TotalCustomers.Count > 0 Then
            Dim customer As Customer
            For i = 0 To TotalCustomers.Count - 1
                Try
                    customer = Customer.FromByteArray(TotalCustomers(i))
                    RaiseEvent Status(Me, New StatusEventArgs($"Lagrer {customer.CustomerNo} {customer.Name}", i + 1, TotalCustomers.Count))
                    If customer.IsValid Then
                        Try
                            customer.AcceptChanges()
                        Catch ex As Exception
                            Messages.Add($"Feilmelding ved lagring av kunde {customer.CustomerNo}: {ex.Message}")
                        End Try
                    Else
                        Messages.Add($"Kunde {customer.CustomerNo} er ikke gyldig: {customer.Error}")
                    End If
                Catch ex As Exception
                    Messages.Add("Feilmelding ved deserialization av kunde")
                End Try
            Next
        End If
        ' finally set new customer versions
        For Each kvp As KeyValuePair(Of ALTALIOLink, Long) In setVersion
            Try
                kvp.Key.SetCustomerVersion(kvp.Value)
            Catch ex As Exception
                Messages.Add($"{kvp.Key.LicenceNo} Kunne ikke lagre neste versjonsnummer i ALTALIOLink oppsett")
            End Try
        Next
        ' True only when no step, on any link, added a message.
        Return Messages.Count = 0
    End Function

    ''' <summary>
    ''' Command-25 deliveries are customer data and refresh the liveness time. Every other packet is
    ''' treated as the final reply.
    ''' </summary>
    Private Sub PacketReceived(sender As Object, e As ReceivedEventArgs)
        If e.Packet.PacketType = PacketType.Delivery AndAlso e.Packet.Command = 25 Then
            mLastStatus = Now
            customers.Add(e.Packet.Data)
        Else
            p = e.Packet
            mSignal.Set()
        End If
    End Sub


    ''' <summary>
    ''' Turns on SQL Server change tracking for the current database (20 days retention, auto
    ''' cleanup) and for the Customers table without column tracking. Each ALTER runs only if the
    ''' catalog view shows it is not yet enabled, so repeated calls are harmless.
    ''' </summary>
    Public Shared Function ActivateTracking() As Boolean
        Try
            Using Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Using cmd As New SqlClient.SqlCommand("SELECT database_id FROM sys.change_tracking_databases WHERE database_id=DB_ID()", Con)
                    Con.Open()
                    If cmd.ExecuteScalar Is Nothing Then
                        cmd.CommandText = "ALTER DATABASE CURRENT SET CHANGE_TRACKING = ON (CHANGE_RETENTION = 20 DAYS, AUTO_CLEANUP = ON)"
                        cmd.ExecuteNonQuery()
                    End If
                    cmd.CommandText = "select object_id from sys.change_tracking_tables where object_id=object_id('Customers')"
                    If cmd.ExecuteScalar Is Nothing Then
                        cmd.CommandText = "ALTER TABLE Customers ENABLE CHANGE_TRACKING WITH (TRACK_COLUMNS_UPDATED = OFF)"
                        cmd.ExecuteNonQuery()
                    End If
                    ' Now enable access for ALTALIOHandheld
                    Try
                        ' Failures while adding the database user and granting access are ignored,
                        ' so only the change-tracking steps can make the result False.
                        Database.AddDbUser("ALTALIOHandHeld", "<password>", True, Database.CurrentDatabase)
                    Catch ex As Exception
                        ' ignore
                    End Try
                    Try
                        cmd.CommandText = "grant view change tracking on customers to pckhandheld"
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        ' ignore
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' During receiving, Current is the count for the current link and Total the count from earlier
    ''' links. During saving, Current is the 1-based position and Total the number of customers.
    ''' </summary>
    Public Class StatusEventArgs
        Inherits EventArgs
        Public ReadOnly Message As String
        Public ReadOnly Current As Integer
        Public ReadOnly Total As Integer

        Public Sub New(ByVal message As String, current As Integer, total As Integer)
            Me.Message = message
            Me.Current = current
            Me.Total = total
        End Sub

    End Class

End Class
