' Maps one ALTALIOLink row, a link to a partner store's database. The row holds a licence number, a
' server and a database name, plus two flags that choose whether customers are imported and
' whether stock is looked up. The ClearMe, InitMe, FetchMe, SaveMe and DeleteMe overrides supply
' the SQL for PELLANOR.ObjectBase. Every read, through FetchMe or GetList, fills the fields through
' FillFromReader in the column order of BaseSQL. The CustomerVersion column is kept outside the
' mapped properties and is read and written directly by GetCustomerVersion and SetCustomerVersion.
''' <summary>
''' Lists the five persisted properties and passes LicenceNo as the second argument.
''' </summary>
<PELLANOR.ALTALIOClass("LicenceNo,Server,Db,GetCustomers,LookupStock", "LicenceNo")> _
Public Class ALTALIOLink
    Inherits PELLANOR.ObjectBase

#Region " Declarative part"

    Private mLicenceNo As Integer
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.TextSearch, "", 80, "Lisensnr.")> _
    Public Property LicenceNo As Integer
        Get
            Return mLicenceNo
        End Get
        Set(value As Integer)
            ' The change notification is raised only when ChangeProperty returns True; the other
            ' setters follow the same pattern.
            If ChangeProperty(Of Integer)(mLicenceNo, value) Then OnPropertyChange("LicenceNo")
        End Set
    End Property

    Private mServer As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.TextSearch, "", 110, "Server")> _
    Public Property Server As String
        Get
            Return mServer
        End Get
        Set(value As String)
            If ChangeProperty(Of String)(mServer, value) Then OnPropertyChange("Server")
        End Set
    End Property

    Private mDb As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.TextSearch, "", 110, "Database")> _
    Public Property Db As String
        Get
            Return mDb
        End Get
        Set(value As String)
            If ChangeProperty(Of String)(mDb, value) Then OnPropertyChange("Db")
        End Set
    End Property

    Private mGetCustomers As Boolean
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.TextSearch, "", 100, "Hent kunder")> _
    Public Property GetCustomers As Boolean
        Get
            Return mGetCustomers
        End Get
        Set(value As Boolean)
            If ChangeProperty(Of Boolean)(mGetCustomers, value) Then OnPropertyChange("GetCustomers")
        End Set
    End Property

    Private mLookupStock As Boolean
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.TextSearch, "", 100, "Slå opp saldo")> _
    Public Property LookupStock As Boolean
        Get
            Return mLookupStock
        End Get
        Set(value As Boolean)
            If ChangeProperty(Of Boolean)(mLookupStock, value) Then OnPropertyChange("LookupStock")
        End Set
    End Property

#End Region

#Region " Base Implementation"

    ''' <summary>
    ''' FillFromReader reads these columns by index: 0 id, 1 licence, 2 server, 3 database, 4 and 5
    ''' the two flags. Changing the order here means changing it there too.
    ''' </summary>
    Private Shared BaseSQL As String = "Select ALTALIOLinkId, LicenceNo, Server, Db, GetCustomers, LookupStock from ALTALIOLink"

    Public Sub New()
        mSqlId = "ALTALIOLinkId"
        Init()
    End Sub
    Public Sub New(ID As Integer)
        mSqlId = "ALTALIOLinkId"
        ' An ID of 0 skips the query, and a missing row also leaves a freshly initialised object.
        If ID = 0 OrElse Not Fetch("ALTALIOLinkId=" & ID) Then
            Init()
        End If
    End Sub
    ''' <summary>
    ''' Used by GetList: fills from the reader's current row and marks the object valid without
    ''' moving the reader.
    ''' </summary>
    Protected Sub New(FromSqlReader As SqlClient.SqlDataReader)
        FillFromReader(FromSqlReader)
        mSqlId = "ALTALIOLinkId"
        MyBase.mIsValid = True
    End Sub

    Protected Overrides Sub ClearMe()
        ' Assigning Nothing sets the Integer to 0 and the Booleans to False.
        mLicenceNo = Nothing
        mServer = String.Empty
        mDb = String.Empty
        mGetCustomers = Nothing
        mLookupStock = Nothing
    End Sub

    Protected Overrides Sub DeleteMe()
        Using mgr As New PELLANOR.SqlManager(False)
            Using cmd = mgr.CreateCommand("Delete from ALTALIOLink where ALTALIOLinkId=@ALTALIOLinkId")
                cmd.Parameters.AddWithValue("ALTALIOLinkId", mID)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ALTALIOLinkId"
        ' Strings start empty, not Nothing.
        mServer = String.Empty
        mDb = String.Empty
    End Sub

    ''' <summary>
    ''' Updates the row when the object already has an ID. Otherwise it turns the same command into
    ''' an insert that returns the new identity through OUTPUT and stores it in ID.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        Using mgr As New PELLANOR.SqlManager(False)
            Using cmd = mgr.CreateCommand("Update ALTALIOLink set LicenceNo=@LicenceNo, Server=@Server, Db=@Db, GetCustomers=@GetCustomers, LookupStock=@LookupStock where ALTALIOLinkId=@ALTALIOLinkId")
                cmd.Parameters.AddWithValue("LicenceNo", Me.mLicenceNo)
                cmd.Parameters.AddWithValue("Server", Me.mServer)
                cmd.Parameters.AddWithValue("Db", Me.mDb)
                cmd.Parameters.AddWithValue("GetCustomers", Me.mGetCustomers)
                cmd.Parameters.AddWithValue("LookupStock", Me.mLookupStock)
                If ID > 0 Then
                    cmd.Parameters.AddWithValue("ALTALIOLinkId", ID)
                    cmd.ExecuteNonQuery()
                Else
                    cmd.CommandText = "Insert into ALTALIOLink (LicenceNo, Server, Db, GetCustomers, LookupStock) output inserted.ALTALIOLinkId values (@LicenceNo, @Server, @Db, @GetCustomers, @LookupStock)"
                    ID = CInt(cmd.ExecuteScalar)
                End If
            End Using
        End Using
    End Sub

    Protected Sub FillFromReader(SqlReader As SqlClient.SqlDataReader)
        ' Column 0 goes through CInt and the others through typed getters, which require non-NULL
        ' values.
        mID = CInt(SqlReader(0))
        mLicenceNo = SqlReader.GetInt32(1)
        mServer = SqlReader.GetString(2)
        mDb = SqlReader.GetString(3)
        mGetCustomers = SqlReader.GetBoolean(4)
        mLookupStock = SqlReader.GetBoolean(5)
    End Sub

    ''' <summary>
    ''' Opens its own reader when none is passed, using CloseConnection so that closing the reader
    ''' also closes SqlCon. Only the first row is read. After it, the object is marked unchanged,
    ''' and OnIdChanged fires only when the loaded id differs from the previous one. When there is
    ''' no row, the reader is closed and False is returned.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            cmd.CommandText = BaseSQL
            If filter <> "" Then
                ' The filter is appended verbatim after WHERE, for example ALTALIOLinkId=5 from the ID
                ' constructor.
                cmd.CommandText &= " where " & filter
            End If
            If MyBase.SqlCon.State = ConnectionState.Closed Then
                MyBase.SqlCon.Open()
            End If
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim id = mID
            FillFromReader(SqlReader)
            If closeReader Then
                SqlReader.Close()
            End If
            Me.SetIsChanged(False)
            Me.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.notChanged)
            If Not id = mID Then OnIdChanged()
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns every row matching the optional filter, or an empty list when none match; each
    ''' object is built through the reader constructor.
    ''' </summary>
    Public Shared Function GetList(Filter As String) As List(Of ALTALIOLink)
        Dim res As New List(Of ALTALIOLink)
        Using mgr As New PELLANOR.SqlManager(False)
            Using cmd = mgr.CreateCommand(BaseSQL)
                If Not String.IsNullOrEmpty(Filter) Then cmd.CommandText &= " where " & Filter
                Using reader = cmd.ExecuteReader
                    Do While reader.Read
                        res.Add(New ALTALIOLink(reader))
                    Loop
                End Using
            End Using
        End Using
        Return res
    End Function

    Public Overrides Function ToString() As String
        ' For example, licence 1234 on server srv1 with database shop gives "1234 srv1/shop".
        Return String.Format("{0} {1}/{2}", mLicenceNo, mServer, mDb)
    End Function
#End Region

    ''' <summary>
    ''' Does nothing for an unsaved link. Otherwise it writes the version straight to the row,
    ''' bypassing SaveMe and the change flags.
    ''' </summary>
    Sub SetCustomerVersion(value As Long)
        If mID = 0 Then Return
        Using mgr As New PELLANOR.SqlManager(False)
            Using cmd = mgr.CreateCommand("Update ALTALIOLink set CustomerVersion=@Version where ALTALIOLinkId=@ALTALIOLinkId")
                cmd.Parameters.AddWithValue("ALTALIOLinkId", ID)
                cmd.Parameters.AddWithValue("Version", value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Function GetCustomerVersion() As Long
        ' An unsaved link reports Long.MaxValue; otherwise the stored CustomerVersion is converted
        ' to a Long.
        If mID = 0 Then Return Long.MaxValue
        Using mgr As New PELLANOR.SqlManager(False)
            Using cmd = mgr.CreateCommand("Select CustomerVersion from ALTALIOLink where ALTALIOLinkId=@ALTALIOLinkId")
                cmd.Parameters.AddWithValue("ALTALIOLinkId", ID)
                Return CType(cmd.ExecuteScalar, Long)
            End Using
        End Using
    End Function

End Class
