' Keeps the local database and an external web shop in step through web service proxies and a
' database-backed work queue. Instance members edit the single settings row in the webshop table
' through Fetch and Save. The shared m* fields hold the live copy that Activate loads and that
' every service call reads, so saved settings take effect only after Activate runs again. Once
' active, entity saved and deleted events become rows in webshopqueue via AddToWebShopQueue, and
' RunUpdater starts a BackgroundWorker whose Updater loop takes one due row at a time, runs the
' matching send or fetch function, then deletes or reschedules the row. GetOrders works in the
' other direction, turning downloaded web orders into local orders, shipments and status replies,
' and queues any status reply it cannot send at once.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports DRANEVEX.no.galderel

Public Class WebShop
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Reference point for offer dates. SendArticle subtracts its Ticks from a date's Ticks and
    ''' divides by 10000, the number of .NET ticks in a millisecond, so the web shop receives
    ''' milliseconds since this moment; a date exactly one day later becomes 86,400,000.
    ''' </summary>
    Private Shared mObsaTiaZeroTime As New Date(1970, 1, 1)
    ''' <summary>
    ''' Live settings shared by every static member. mWorker is created on first use by RunUpdater
    ''' and dropped by Deactivate. mObsatiaId doubles as the activation flag (non-zero means active)
    ''' and, together with mPassword, is passed on every web shop service call.
    ''' </summary>
    Private Shared mWorker As BackgroundWorker, mObsatiaId As Integer, mPassword As String, mCustomerId As Integer
    ''' <summary>
    ''' Activate builds these Article objects from the stored IDs. GetOrders refuses to download
    ''' orders while either object's ID is 0, and the IDs are later matched against order lines
    ''' tagged with ExternalRef -10 (freight) and -11 (extra cost) when shipment lines are built.
    ''' </summary>
    Private Shared mFreightArticleId As Integer, mFreightArticle As Article
    Private Shared mExtraCostArticleId As Integer, mExtraCostArticle As Article
    ''' <summary>
    ''' mPickingListMode 1 makes GetOrders print a web picking list on mPickingListPrinter for each
    ''' saved order; any other value prints nothing there.
    ''' </summary>
    Private Shared mPickingListMode As Integer, mPickingListPrinter As OrderDocumentPrinter
    ''' <summary>
    ''' When non-empty, every proxy created in this class is pointed at this address; when empty,
    ''' each proxy keeps its built-in URL. Activate also hands it to the licence check.
    ''' </summary>
    Public Shared mWsUrl As String
    ''' <summary>
    ''' mCreateCustomers lets GetOrders find, link or create customers from order contact data,
    ''' putting new ones in mCustomerGroupId; when off, every non-credit order goes to the fixed
    ''' mCustomerId. mEmployeeId is set on every downloaded order and must be non-zero before
    ''' GetOrders downloads anything.
    ''' </summary>
    Private Shared mEmployeeId As Integer, mUseWebArticleGroups As Boolean, mCreateCustomers As Boolean
    ''' <summary>
    ''' mOrderTemplateId is applied only to credit orders, mLocationId to every downloaded order
    ''' when above 0, and mAutoDelivery makes GetOrders ship and report Webshop-type orders as soon
    ''' as they are saved.
    ''' </summary>
    Private Shared mCustomerGroupId As Integer, mOrderTemplateId As Integer, mLocationId As Integer, mAutoDelivery As Boolean
    ''' <summary>
    ''' Loaded from the settings row and read back through GetQueueGetOrders; Deactivate puts it
    ''' back to QueueGetOrders.
    ''' </summary>
    Private Shared mQueueGetOrders As QueueGetOrdersResponse
    ''' <summary>
    ''' The instance state from here on mirrors the settings row for editing. Fetch fills it and
    ''' Save writes it, but none of it reaches the shared m* fields until Activate reloads the row.
    ''' </summary>
    Private _ObsaTiaId As Integer
    ''' <summary>
    ''' Plain get/set with no change notification; binding clients learn about new values only
    ''' through the single PropertyChanged event that Fetch raises after loading.
    ''' </summary>
    Property ObsaTiaId As Integer
        Get
            Return _ObsaTiaId
        End Get
        Set(ByVal value As Integer)
            _ObsaTiaId = value
        End Set
    End Property
    Private _Password As String
    ''' <summary>
    ''' Held decrypted in memory. Fetch decrypts the column and Save encrypts it again with the same
    ''' fixed key, as do Activate and CreateWebShop.
    ''' </summary>
    Property Password As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property
    Private _Customer As Customer
    Property Customer As Customer
        Get
            Return _Customer
        End Get
        Set(ByVal value As Customer)
            _Customer = value
        End Set
    End Property
    ''' <summary>
    ''' Raw ID from the settings row. Fetch copies it into Customer.ID, and Save passes it with the
    ''' Customer object to ObjectBase.IsNullIDDB when building the CustomerId parameter.
    ''' </summary>
    Private CustomerId As Integer
    Private _FreightArticle As Article
    ''' <summary>
    ''' Same pairing as CustomerId: Fetch moves the stored ID into FreightArticle.ID and Save hands
    ''' both to IsNullIDDB. The other *Id fields below work the same way for their objects.
    ''' </summary>
    Private FreightArticleId As Integer
    Property FreightArticle As Article
        Get
            Return _FreightArticle
        End Get
        Set(ByVal value As Article)
            _FreightArticle = value
        End Set
    End Property
    Private _ExtraCostArticle As Article
    Private ExtraCostArticleId As Integer
    Property ExtraCostArticle As Article
        Get
            Return _ExtraCostArticle
        End Get
        Set(ByVal value As Article)
            _ExtraCostArticle = value
        End Set
    End Property
    Private _Employee As Employee
    Private EmployeeId As Integer
    Property Employee As Employee
        Get
            Return _Employee
        End Get
        Set(ByVal value As Employee)
            _Employee = value
        End Set
    End Property
    Private _Location As Location
    Private LocationId As Integer
    Property Location As Location
        Get
            Return _Location
        End Get
        Set(ByVal value As Location)
            _Location = value
        End Set
    End Property
    Private _WsUrl As String
    Property WsUrl As String
        Get
            Return _WsUrl
        End Get
        Set(ByVal value As String)
            _WsUrl = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an integer; the shared copy mPickingListMode decides in GetOrders whether a web
    ''' picking list is printed (1) or not.
    ''' </summary>
    Private _PickingListMode As Integer
    Property PickingListMode As Integer
        Get
            Return _PickingListMode
        End Get
        Set(ByVal value As Integer)
            _PickingListMode = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an integer in column 14 of the settings row; the shared copy chooses the printer
    ''' for web picking lists.
    ''' </summary>
    Private _PickingListPrinter As OrderDocumentPrinter
    Property PickingListPrinter As OrderDocumentPrinter
        Get
            Return _PickingListPrinter
        End Get
        Set(ByVal value As OrderDocumentPrinter)
            _PickingListPrinter = value
        End Set
    End Property
    ''' <summary>
    ''' A NULL column reads as True in both Fetch and Activate. The shared copy decides which group
    ''' entities Activate subscribes to and which group tables UpdateAllGroups, UpdateGroup1–3 and
    ''' SendArticle read.
    ''' </summary>
    Private _UseWebArticleGroups As Boolean
    Property UseWebArticleGroups As Boolean
        Get
            Return _UseWebArticleGroups
        End Get
        Set(ByVal value As Boolean)
            _UseWebArticleGroups = value
        End Set
    End Property
    Private _CreateCustomers As Boolean
    Property CreateCustomers As Boolean
        Get
            Return _CreateCustomers
        End Get
        Set(ByVal value As Boolean)
            _CreateCustomers = value
        End Set
    End Property
    Private _AutoDelivery As Boolean
    Property AutoDelivery As Boolean
        Get
            Return _AutoDelivery
        End Get
        Set(ByVal value As Boolean)
            _AutoDelivery = value
        End Set
    End Property
    Private _CustomerGroup As CustomerGroup
    Private CustomerGroupId As Integer
    Property CustomerGroup As CustomerGroup
        Get
            Return _CustomerGroup
        End Get
        Set(ByVal value As CustomerGroup)
            _CustomerGroup = value
        End Set
    End Property
    Private OrderTemplateId As Integer
    Private _OrderTemplate As OrderTemplate
    Property OrderTemplate As OrderTemplate
        Get
            Return _OrderTemplate
        End Get
        Set(ByVal value As OrderTemplate)
            _OrderTemplate = value
        End Set
    End Property
    ''' <summary>
    ''' Kept in the application's local settings (My.Settings), not in the webshop table, so it
    ''' belongs to this installation; Save writes it after the SQL work, and Fetch reads it whether
    ''' or not a row exists.
    ''' </summary>
    Private _DoNotDownloadWeborders As Boolean
    Property DoNotDownloadWeborders As Boolean
        Get
            Return _DoNotDownloadWeborders
        End Get
        Set(ByVal value As Boolean)
            _DoNotDownloadWeborders = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an integer in column 15 of the settings row; Fetch and Activate read it without a
    ''' DBNull check.
    ''' </summary>
    Private _QueueGetOrders As QueueGetOrdersResponse
    Property QueueGetOrders As QueueGetOrdersResponse
        Get
            Return _QueueGetOrders
        End Get
        Set(ByVal value As QueueGetOrdersResponse)
            _QueueGetOrders = value
        End Set
    End Property

    ''' <summary>
    ''' Outcome of one queue job. OperationResult decides whether Updater deletes the row or when it
    ''' retries it, and Message is stored as the row's returnmessage on failure. Public wrappers
    ''' such as GetOrdersNow and SendCustomerInfo return only Message, which every success path in
    ''' this class leaves empty.
    ''' </summary>
    Private Class WebshopFunctionResult
        Private _OperationResult As OperationResult
        Private _Message As String
        Public Sub New(ByVal operationResult As OperationResult, ByVal message As String)
            _OperationResult = operationResult
            _Message = message
        End Sub
        Public ReadOnly Property OperationResult As OperationResult
            Get
                Return _OperationResult
            End Get
        End Property
        Public ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Values are written as integers into the queue table and read back by Updater, so renumbering
    ''' a member would send rows already queued to a different handler; GetOrders (9) is also
    ''' written as a literal in Updater's SQL filter. None has no case in Updater and would end as a
    ''' permanent error.
    ''' </summary>
    <TypeConverter(GetType(LocalizedEnumConverter))> _
    Public Enum ObjectType
        None = 0
        Article = 1
        ArticleStockCount = 2
        Group1 = 3
        Group2 = 4
        Group3 = 5
        Manufacturer = 6
        Color = 7
        Size = 8
        GetOrders = 9
        FailedOrder = 10
        ArticleWithImage = 11
        SendImage = 12
        DeleteArticle = 13
        ReportTurnover = 14
        ExtraImage = 15
        DeleteExtraImage = 16
        FailInformCustomer = 17
        ResendCreditApplicant = 18
        Discount = 19
        DeleteDiscount = 20
        Customer = 21
        OrderReceivedOK = 22
        ProductLine = 23
    End Enum
    ''' <summary>
    ''' Internal outcome classes. GetWebshopFunctionResult maps service codes 1 to 4 onto the four
    ''' error members, and Updater turns each into a retry time: none for PermanentError, then 5
    ''' minutes, 1 hour and 1 day.
    ''' </summary>
    Private Enum OperationResult
        OK
        PermanentError
        TemporaryError_TryAgainSoon
        TemporaryError_TryAgainLater
        TemporaryError_TryAgainTomorrow
    End Enum
    ''' <summary>
    ''' Stored as an integer in the settings row; Fetch and Activate read it with GetInt32 and
    ''' convert it implicitly to this enum.
    ''' </summary>
    <TypeConverter(GetType(LocalizedEnumConverter))> _
    Public Enum QueueGetOrdersResponse
        DoNotExecute
        QueueGetOrders
        GetOrders
    End Enum

    ''' <summary>
    ''' True once a ObsatiaId has been loaded; Deactivate sets it back to 0.
    ''' </summary>
    Public Shared ReadOnly Property IsActivated As Boolean
        Get
            Return mObsatiaId <> 0
        End Get
    End Property
    ''' <summary>
    ''' Raw stored ID, 0 whenever the integration is not active.
    ''' </summary>
    Public Shared ReadOnly Property WID As Integer
        Get
            Return mObsatiaId
        End Get
    End Property
    ''' <summary>
    ''' Customer group given to customers that GetOrders creates from web orders.
    ''' </summary>
    Public Shared ReadOnly Property NewCustomersGroupID As Integer
        Get
            Return mCustomerGroupId
        End Get
    End Property
    ''' <summary>
    ''' These accessors expose live shared values to code outside the class; within this class the
    ''' underlying fields change only in Activate and Deactivate.
    ''' </summary>
    Public Shared Function GetUseWebArticleGroups() As Boolean
        Return mUseWebArticleGroups
    End Function
    Public Shared Function GetPickingListPrinter() As OrderDocumentPrinter
        Return mPickingListPrinter
    End Function
    Public Shared Function GetQueueGetOrders() As QueueGetOrdersResponse
        Return mQueueGetOrders
    End Function
    ''' <summary>
    ''' Reads the setting directly instead of a cached field, so a change saved on this installation
    ''' affects the next Updater pass and the next GetOrders call without reactivation.
    ''' </summary>
    Public Shared Function GetDoNotDownloadWeborders() As Boolean
        Return My.Settings.DoNotDownloadWeborders
    End Function
    ''' <summary>
    ''' Placeholder objects let bindings read Customer, FreightArticle and the others before Fetch
    ''' runs; Fetch later only replaces their IDs. Each placeholder gets SetDenyCreate(True), and
    ''' the two strings start empty instead of Nothing.
    ''' </summary>
    Sub New()
        Customer = New Customer
        FreightArticle = New Article
        ExtraCostArticle = New Article
        Employee = New Employee
        Location = New Location
        CustomerGroup = New CustomerGroup
        OrderTemplate = New OrderTemplate
        FreightArticle.SetDenyCreate(True)
        ExtraCostArticle.SetDenyCreate(True)
        Customer.SetDenyCreate(True)
        Employee.SetDenyCreate(True)
        CustomerGroup.SetDenyCreate(True)
        OrderTemplate.SetDenyCreate(True)
        Location.SetDenyCreate(True)
        Password = String.Empty
        WsUrl = String.Empty
    End Sub
    Public Shared Sub Deactivate()
        ' Cancellation is cooperative: Updater checks CancellationPending only at the top of each
        ' loop pass, so a job already running completes first. The completed handler then sees
        ' Cancelled and does not restart the queue. Clearing mWorker makes the next RunUpdater
        ' create a fresh worker.
        If mWorker IsNot Nothing Then
            mWorker.CancelAsync()
            mWorker = Nothing
        End If
        ' Zeroing mObsatiaId is what makes IsActivated false. The other fields reset here go back
        ' to the values Activate keeps when the settings table has no row.
        mObsatiaId = 0
        mPassword = String.Empty
        mFreightArticleId = 0
        mFreightArticle = Nothing
        mExtraCostArticleId = 0
        mExtraCostArticle = Nothing
        mCustomerId = 0
        mCustomerGroupId = 0
        mCreateCustomers = False
        mEmployeeId = 0
        mPickingListMode = 0
        mPickingListPrinter = OrderDocumentPrinter.PickingListPrinter
        mQueueGetOrders = QueueGetOrdersResponse.QueueGetOrders
        mAutoDelivery = False
        mUseWebArticleGroups = False
        mOrderTemplateId = 0
        mLocationId = 0
        ' Detaches every handler Activate may have added, including both group sets, so changing
        ' UseWebArticleGroups between activations leaves no stale subscription. RemoveHandler for
        ' a delegate that was never added does nothing in VB.
        RemoveHandler OrderLine.SharedDelete, AddressOf UpdateWebShop
        RemoveHandler OrderLine.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler Article.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler Article.SharedDelete, AddressOf UpdateWebShop
        RemoveHandler WebArticleGroup1.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler WebArticleGroup2.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler WebArticleGroup3.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler MainGroup.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler ArticleGroup2.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler ArticleGroup3.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler Manufacturer.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler ALTALIOColor.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler Size.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler StockOrderLine.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler PurchaseOrderLine.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler ArticleImage.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler ArticleImage.SharedDelete, AddressOf UpdateWebShop
        RemoveHandler CustomerDiscount.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler CustomerDiscount.SharedDelete, AddressOf UpdateWebShop
        RemoveHandler DRANEVEX.Customer.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler StockTransferOrderLine.SharedSaved, AddressOf UpdateWebShop
        RemoveHandler ProductLine.SharedSaved, AddressOf UpdateWebShop
    End Sub
    Public Function Fetch() As Boolean
        ' Reads the settings row into the instance properties and returns True only if a row
        ' existed. With an empty table the ID fields keep their current values (0 on a new
        ' instance), and the related objects below are still updated from them.
        Dim result As Boolean
        Using sqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim sqlCommand As SqlClient.SqlCommand = sqlConnection.CreateCommand
            sqlCommand.CommandText = "select ObsatiaId, Password, CustomerId, FreightArticleId, ExtraCostArticleId, WsUrl, EmployeeId, PickingListMode, UseWebArticleGroups, CreateCustomers, CustomerGroupId, OrderTemplateId, AutoDelivery, LocationId, PickingListPrinter, QueueGetOrders from webshop"
            sqlConnection.Open()
            Using reader As SqlClient.SqlDataReader = sqlCommand.ExecuteReader()
                ' Only the first row is read; the table is treated as holding a single settings
                ' row.
                If reader.HasRows Then
                    reader.Read()
                    ObsaTiaId = reader.GetInt32(0)
                    ' The password column is stored encrypted with a fixed key; it is decrypted
                    ' here and encrypted again by Save.
                    Password = Encrypting.Decrypt(reader.GetString(1), "8o7eu")
                    CustomerId = If(reader.IsDBNull(2), 0, reader.GetInt32(2))
                    FreightArticleId = If(reader.IsDBNull(3), 0, reader.GetInt32(3))
                    ExtraCostArticleId = If(reader.IsDBNull(4), 0, reader.GetInt32(4))
                    WsUrl = If(reader.IsDBNull(5), String.Empty, reader.GetString(5))
                    EmployeeId = If(reader.IsDBNull(6), 0, reader.GetInt32(6))
                    PickingListMode = If(reader.IsDBNull(7), 0, reader.GetInt32(7))
                    ' A NULL here means True, unlike the other flags, which default to False when
                    ' NULL.
                    UseWebArticleGroups = If(reader.IsDBNull(8), True, reader.GetBoolean(8))
                    CreateCustomers = If(reader.IsDBNull(9), False, reader.GetBoolean(9))
                    CustomerGroupId = If(reader.IsDBNull(10), 0, reader.GetInt32(10))
                    OrderTemplateId = If(reader.IsDBNull(11), 0, reader.GetInt32(11))
                    AutoDelivery = If(reader.IsDBNull(12), False, reader.GetBoolean(12))
                    LocationId = If(reader.IsDBNull(13), 0, reader.GetInt32(13))
                    ' Columns 14 and 15 are read without a DBNull check, so the row must hold
                    ' values there. The Integer is converted implicitly to the enum-typed
                    ' property.
                    PickingListPrinter = reader.GetInt32(14)
                    QueueGetOrders = reader.GetInt32(15)
                    result = True
                End If
            End Using
        End Using
        ' Taken from local settings whether or not a row was found.
        DoNotDownloadWeborders = My.Settings.DoNotDownloadWeborders
        ' Each related object is reused when present and only its ID replaced, so controls bound
        ' to it keep the same instance. A new object is created only if a caller set the property
        ' to Nothing, since Sub New fills them all.
        If Me.Customer Is Nothing Then
            Me.Customer = New Customer(CustomerId)
        Else
            Me.Customer.ID = CustomerId
        End If
        If FreightArticle Is Nothing Then
            FreightArticle = New Article(FreightArticleId)
        Else
            FreightArticle.ID = FreightArticleId
        End If
        If ExtraCostArticle Is Nothing Then
            ExtraCostArticle = New Article(ExtraCostArticleId)
        Else
            ExtraCostArticle.ID = ExtraCostArticleId
        End If
        If Me.Employee Is Nothing Then
            Me.Employee = New Employee(EmployeeId)
        Else
            Me.Employee.ID = EmployeeId
        End If
        If Me.CustomerGroup Is Nothing Then
            Me.CustomerGroup = New CustomerGroup(CustomerGroupId)
        Else
            Me.CustomerGroup.ID = CustomerGroupId
        End If
        If Me.OrderTemplate Is Nothing Then
            Me.OrderTemplate = New OrderTemplate(OrderTemplateId)
        Else
            Me.OrderTemplate.ID = OrderTemplateId
        End If
        If Me.Location Is Nothing Then
            Me.Location = New Location(LocationId)
        Else
            Me.Location.ID = LocationId
        End If
        ' An empty property name tells INotifyPropertyChanged listeners that every property may
        ' have changed; the setters themselves raise nothing, so this single event refreshes all
        ' bindings.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
        Return result
    End Function

    Public Sub Save()
        ' Writes the instance properties back. The update has no WHERE clause, so it rewrites
        ' every row; only when it touches nothing, i.e. the table is empty, does the insert below
        ' create the row, reusing the same parameter set.
        Using sqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim sqlCommand As SqlClient.SqlCommand = sqlConnection.CreateCommand
            sqlCommand.Parameters.AddWithValue("ObsatiaId", ObsaTiaId)
            ' Encrypted with the same fixed key that Fetch and Activate use to decrypt.
            sqlCommand.Parameters.AddWithValue("Password", Encrypting.Encrypt(Password, "8o7eu"))
            sqlCommand.Parameters.AddWithValue("CustomerId", PELLANOR.ObjectBase.IsNullIDDB(Me.Customer, CustomerId))
            sqlCommand.Parameters.AddWithValue("FreightArticleId", ObjectBase.IsNullIDDB(FreightArticle, FreightArticleId))
            sqlCommand.Parameters.AddWithValue("ExtraCostArticleId", ObjectBase.IsNullIDDB(ExtraCostArticle, ExtraCostArticleId))
            sqlCommand.Parameters.AddWithValue("WsUrl", WsUrl)
            sqlCommand.Parameters.AddWithValue("EmployeeId", PELLANOR.ObjectBase.IsNullIDDB(Employee, EmployeeId))
            sqlCommand.Parameters.AddWithValue("PickingListMode", PickingListMode)
            sqlCommand.Parameters.AddWithValue("UseWebArticleGroups", UseWebArticleGroups)
            sqlCommand.Parameters.AddWithValue("CreateCustomers", CreateCustomers)
            sqlCommand.Parameters.AddWithValue("CustomerGroupId", ObjectBase.IsNullIDDB(CustomerGroup, CustomerGroupId))
            sqlCommand.Parameters.AddWithValue("OrderTemplateId", ObjectBase.IsNullIDDB(OrderTemplate, OrderTemplateId))
            sqlCommand.Parameters.AddWithValue("AutoDelivery", AutoDelivery)
            sqlCommand.Parameters.AddWithValue("LocationId", ObjectBase.IsNullIDDB(Location, LocationId))
            ' The two enum properties are added with an explicit Int type, matching the GetInt32
            ' reads in Fetch and Activate.
            sqlCommand.Parameters.Add("PickingListPrinter", SqlDbType.Int).Value = PickingListPrinter
            sqlCommand.Parameters.Add("QueueGetOrders", SqlDbType.Int).Value = QueueGetOrders
            sqlCommand.CommandText = "update webshop set WsUrl=@WsUrl, ObsatiaId=@ObsatiaId, Password=@Password, CustomerId=@CustomerId, FreightArticleId=@FreightArticleId, ExtraCostArticleId=@ExtraCostArticleId, EmployeeId=@EmployeeId, PickingListMode=@PickingListMode, UseWebArticleGroups=@UseWebArticleGroups, CreateCustomers=@CreateCustomers, CustomerGroupId=@CustomerGroupId, OrderTemplateId=@OrderTemplateId, AutoDelivery=@AutoDelivery, LocationId=@LocationId, PickingListPrinter=@PickingListPrinter, QueueGetOrders=@QueueGetOrders"
            sqlConnection.Open()
            ' ExecuteNonQuery returns the number of rows updated; 0 means no settings row exists
            ' yet.
            If sqlCommand.ExecuteNonQuery = 0 Then
                sqlCommand.CommandText = "insert into webshop (ObsatiaId, Password, CustomerId, FreightArticleId, ExtraCostArticleId, WsUrl, EmployeeId, PickingListMode, UseWebArticleGroups, CreateCustomers, CustomerGroupId, OrderTemplateId, AutoDelivery, LocationId, PickingListPrinter, QueueGetOrders) values (@ObsatiaId, @Password, @CustomerId, @FreightArticleId, @ExtraCostArticleId, @WsUrl, @EmployeeId, @PickingListMode, @UseWebArticleGroups, @CreateCustomers, @CustomerGroupId, @OrderTemplateId, @Autodelivery, @LocationId, @PickingListPrinter, @QueueGetOrders)"
                sqlCommand.ExecuteNonQuery()
            End If
            sqlConnection.Close()
        End Using
        ' Written only after the SQL work; if the update or insert throws, the local setting is
        ' not stored either.
        My.Settings.DoNotDownloadWeborders = DoNotDownloadWeborders
    End Sub
    ''' <summary>
    ''' Loads the shared settings. When a ObsatiaId is stored, it checks the licence, subscribes
    ''' to entity events and starts the queue. Deactivate runs first, so repeated calls never attach
    ''' handlers twice.
    ''' </summary>
    Public Shared Sub Activate()
        Deactivate()
        ' Fills the shared fields from the same columns, with the same NULL defaults, as Fetch.
        ' With no row, the defaults set by Deactivate remain and mObsatiaId stays 0, so nothing
        ' after the ID test below runs.
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
            SqlCommand.CommandText = "select ObsatiaId, Password, CustomerId, FreightArticleId, ExtraCostArticleId, WsUrl, EmployeeId, PickingListMode, UseWebArticleGroups, CreateCustomers, CustomerGroupId, OrderTemplateId, AutoDelivery, LocationId, PickingListPrinter, QueueGetOrders from webshop"
            SqlConnection.Open()
            ' The reader is not wrapped in its own Using; it is released when the connection is
            ' closed and disposed.
            Dim SqlDataReader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader()
            If SqlDataReader.HasRows Then
                SqlDataReader.Read()
                mObsatiaId = SqlDataReader.GetInt32(0)
                ' Decrypted with the same fixed key used by Save and CreateWebShop.
                mPassword = Encrypting.Decrypt(SqlDataReader.GetString(1), "8o7eu")
                mCustomerId = If(SqlDataReader.IsDBNull(2), 0, SqlDataReader.GetInt32(2))
                mFreightArticleId = If(SqlDataReader.IsDBNull(3), 0, SqlDataReader.GetInt32(3))
                mExtraCostArticleId = If(SqlDataReader.IsDBNull(4), 0, SqlDataReader.GetInt32(4))
                mWsUrl = If(SqlDataReader.IsDBNull(5), String.Empty, SqlDataReader.GetString(5))
                mEmployeeId = If(SqlDataReader.IsDBNull(6), 0, SqlDataReader.GetInt32(6))
                mPickingListMode = If(SqlDataReader.IsDBNull(7), 0, SqlDataReader.GetInt32(7))
                mUseWebArticleGroups = If(SqlDataReader.IsDBNull(8), True, SqlDataReader.GetBoolean(8))
                mCreateCustomers = If(SqlDataReader.IsDBNull(9), False, SqlDataReader.GetBoolean(9))
                mCustomerGroupId = If(SqlDataReader.IsDBNull(10), 0, SqlDataReader.GetInt32(10))
                mOrderTemplateId = If(SqlDataReader.IsDBNull(11), 0, SqlDataReader.GetInt32(11))
                mAutoDelivery = If(SqlDataReader.IsDBNull(12), False, SqlDataReader.GetBoolean(12))
                mLocationId = If(SqlDataReader.IsDBNull(13), 0, SqlDataReader.GetInt32(13))
                mPickingListPrinter = SqlDataReader.GetInt32(14)
                mQueueGetOrders = SqlDataReader.GetInt32(15)
            End If
            SqlConnection.Close()
        End Using
        ' Built even when the IDs are 0; GetOrders checks these objects' IDs and refuses to
        ' download orders until both are set.
        mFreightArticle = New Article(mFreightArticleId)
        mExtraCostArticle = New Article(mExtraCostArticleId)
        ' Only a stored non-zero ID starts the integration; with 0 no handlers are attached and no
        ' worker starts.
        If mObsatiaId > 0 Then
            Dim wsNoAltalio As New no.galderel.WebShop
            Try
                ' An invalid licence emails the admin and returns before any subscription or
                ' worker start, although mObsatiaId stays set so IsActivated reports True. A
                ' warning emails the admin and continues. Any exception from the check is
                ' swallowed, so an unreachable licence service does not stop activation.
                Dim res As CheckLicenceResult = wsNoAltalio.CheckLicence(Setup.SharedLicenceNo, mWsUrl)
                If Not res.Valid Then
                    SetupUI.SendAdminEmail(String.Concat("Feilmelding på webshop API for ", Setup.SharedLicenceNo, " ", Setup.SharedName), "Webshop API er ikke startet" & vbCrLf & vbCrLf & res.Message)
                    Return
                ElseIf res.Warning Then
                    SetupUI.SendAdminEmail(String.Concat("Advarsel fra webshop API for ", Setup.SharedLicenceNo, " ", Setup.SharedName), res.Message)
                End If
            Catch ex As Exception

            End Try
            ' Every subscription points at the overloaded UpdateWebShop; AddressOf binds each
            ' event to the overload whose second parameter matches the event, SavedEventArgs for
            ' SharedSaved and DeletedEventArgs for SharedDelete.
            AddHandler OrderLine.SharedDelete, AddressOf UpdateWebShop
            AddHandler OrderLine.SharedSaved, AddressOf UpdateWebShop
            AddHandler Article.SharedSaved, AddressOf UpdateWebShop
            AddHandler Article.SharedDelete, AddressOf UpdateWebShop
            ' Only one set of group events is watched, web-specific groups or the ordinary main,
            ' second and third groups, matching the tables UpdateGroup1–3 read in the same mode.
            If mUseWebArticleGroups Then
                AddHandler WebArticleGroup1.SharedSaved, AddressOf UpdateWebShop
                AddHandler WebArticleGroup2.SharedSaved, AddressOf UpdateWebShop
                AddHandler WebArticleGroup3.SharedSaved, AddressOf UpdateWebShop
            Else
                AddHandler MainGroup.SharedSaved, AddressOf UpdateWebShop
                AddHandler ArticleGroup2.SharedSaved, AddressOf UpdateWebShop
                AddHandler ArticleGroup3.SharedSaved, AddressOf UpdateWebShop
            End If
            AddHandler Manufacturer.SharedSaved, AddressOf UpdateWebShop
            AddHandler ALTALIOColor.SharedSaved, AddressOf UpdateWebShop
            AddHandler Size.SharedSaved, AddressOf UpdateWebShop
            AddHandler StockOrderLine.SharedSaved, AddressOf UpdateWebShop
            AddHandler PurchaseOrderLine.SharedSaved, AddressOf UpdateWebShop
            AddHandler ArticleImage.SharedSaved, AddressOf UpdateWebShop
            AddHandler ArticleImage.SharedDelete, AddressOf UpdateWebShop
            AddHandler CustomerDiscount.SharedDelete, AddressOf UpdateWebShop
            AddHandler CustomerDiscount.SharedSaved, AddressOf UpdateWebShop
            AddHandler DRANEVEX.Customer.SharedSaved, AddressOf UpdateWebShop
            AddHandler StockTransferOrderLine.SharedSaved, AddressOf UpdateWebShop
            AddHandler ProductLine.SharedSaved, AddressOf UpdateWebShop
            ' Starts the worker right away so rows left in the queue from earlier sessions are
            ' processed.
            RunUpdater()
        End If
    End Sub
    Public Shared Function CreateWebShop(ByVal Email As String, ByRef Message As String, ByVal WsUrl As String) As Boolean
        ' Registers the company with the web shop service and returns True on success. Message
        ' receives a user-facing text on every failure and on the success where only licence data
        ' was refreshed; the full-creation success path leaves it untouched.
        Dim Setup As New Setup
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        ' An empty WsUrl keeps the proxy's built-in address; a non-empty one overrides it for this
        ' call and is stored below.
        If WsUrl <> String.Empty Then wsDs.Url = WsUrl
        Dim WebCompany = New no.obsatia.webshop.webCompany
        ' Sends the currently loaded shared password, which is empty if the integration was never
        ' activated or has been deactivated.
        WebCompany.password = mPassword
        ' When the visiting address is blank, all three delivery fields come from the mailing
        ' address; otherwise all three come from the visiting fields, so zip and city follow the
        ' address line's choice even if they are blank themselves.
        WebCompany.deliveryAddressLine1 = If(Setup.VisitingAddress.Trim = String.Empty, Setup.MailingAddress.Trim, Setup.VisitingAddress.Trim)
        WebCompany.deliveryZipCode = If(Setup.VisitingAddress.Trim = String.Empty, Setup.MailingZip.Trim, Setup.VisitingZip.Trim)
        WebCompany.deliveryCity = If(Setup.VisitingAddress.Trim = String.Empty, Setup.MailingCity.Trim, Setup.VisitingCity.Trim)
        WebCompany.email = Setup.CompanyEmail.Trim
        WebCompany.fax = Setup.Telefax.Trim
        WebCompany.invoiceAddressLine1 = Setup.MailingAddress.Trim
        WebCompany.invoiceZipCode = Setup.MailingZip.Trim
        WebCompany.invoiceCity = Setup.MailingCity.Trim
        WebCompany.legalName = Setup.Name.Trim
        WebCompany.licenseNo = Setup.LicenceNo.Trim
        ' The trade name (Name2) is preferred as display name; the legal name is used when Name2
        ' is blank.
        If Setup.Name2.Trim = String.Empty Then
            WebCompany.name = Setup.Name.Trim
        Else
            WebCompany.name = Setup.Name2.Trim
        End If
        WebCompany.orgNo = Setup.CompanyNo.Trim
        WebCompany.phone = Setup.Telephone.Trim
        WebCompany.postAddressLine1 = Setup.MailingAddress.Trim
        WebCompany.postZipCode = Setup.MailingZip.Trim
        WebCompany.postCity = Setup.MailingCity.Trim
        WebCompany.emailWebshopInfo = Email.Trim
        Dim webReturn As no.obsatia.webshop.createDeltasWebshopResponse
        ' Any exception from the call becomes a False return with the exception text appended to
        ' Message.
        Try
            webReturn = wsDs.createWebshop(WebCompany)
        Catch ex As Exception
            Message = "Feilmelding ved oppretting av webshop." & vbCrLf & ex.Message
            Return False
        End Try
        ' Error text precedence here and in the other direct service wrappers: humanErrorMessage,
        ' then errorMessage, then a generic text.
        If webReturn Is Nothing OrElse webReturn.insertUpdate Is Nothing Then
            Message = "Feilmelding ved oppretting av webshop." & vbCrLf & "Returen fra webshop var blank"
            Return False
        ElseIf webReturn.insertUpdate.operationResult <> 0 Then
            If webReturn.insertUpdate.humanErrorMessage <> String.Empty Then
                Message = webReturn.insertUpdate.humanErrorMessage
            ElseIf webReturn.insertUpdate.errorMessage <> String.Empty Then
                Message = webReturn.insertUpdate.errorMessage
            Else
                Message = "Feilet av ukjent årsak"
            End If
            Return False
        ElseIf webReturn.adminUserName Is Nothing Then
            Message = "Login og passord var korrekt. Dine lisensopplysninger er nå oppdatert på webben."
            Return True
        Else
            ' A new shop was created, so the running integration is stopped first; the worker and
            ' handlers then cannot use the old credentials while the new ones are written.
            Deactivate()
            Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
                SqlCommand.Parameters.AddWithValue("ObsatiaId", webReturn.obsatiaId)
                SqlCommand.Parameters.AddWithValue("Password", Encrypting.Encrypt(webReturn.password, "8o7eu"))
                ' An empty URL is stored as NULL, which Activate and Fetch read back as an empty
                ' string.
                SqlCommand.Parameters.AddWithValue("WsUrl", If(WsUrl = String.Empty, DBNull.Value, WsUrl))
                ' Only the three connection columns are written; other settings keep their values,
                ' or get whatever the table supplies on a fresh insert.
                SqlCommand.CommandText = "update webshop set WsUrl=@WsUrl, ObsatiaId=@ObsatiaId, Password=@Password"
                SqlConnection.Open()
                If SqlCommand.ExecuteNonQuery = 0 Then
                    SqlCommand.CommandText = "insert into webshop (ObsatiaId, Password, WsUrl) values (@ObsatiaId, @Password, @WsUrl)"
                    SqlCommand.ExecuteNonQuery()
                End If
                SqlConnection.Close()
            End Using
            Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
                ' Empties the queue so work aimed at the previous shop is dropped. readpast skips
                ' rows that a worker has locked mid-job, so such a row survives this delete.
                SqlCommand.CommandText = "delete WebshopQueue from WebshopQueue with (index(IDX_WebshopQueue_Sort), updlock, readpast)"
                SqlConnection.Open()
                SqlCommand.ExecuteNonQuery()
                ' Queues a full article upload with image for every web-visible article; each of
                ' those jobs queues its image once the article is accepted.
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @ArticleWithImage, articleid from articles where visibleonweb=1"
                SqlCommand.Parameters.AddWithValue("ArticleWithImage", ObjectType.ArticleWithImage)
                SqlCommand.ExecuteNonQuery()
                SqlConnection.Close()
            End Using
            ' Activate reloads the new row and starts the worker on the freshly filled queue; the
            ' SendImage job with ID 0 is added after that.
            Activate()
            UpdateWebShop(ObjectType.SendImage, 0)
            Return True
        End If
    End Function
    Public Shared Sub UpdateStockOnAllArticles()
        ' Plain INSERT…SELECT: rows already queued for the same article and type are not merged,
        ' so calling this twice queues every article twice and each row is processed.
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
            SqlConnection.Open()
            SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articleid from articles where visibleonweb=1"
            SqlCommand.Parameters.AddWithValue("Ot", ObjectType.ArticleStockCount)
            SqlCommand.ExecuteNonQuery()
            SqlConnection.Close()
        End Using
        RunUpdater()
    End Sub
    Public Shared Sub UpdateAllGroups()
        ' The group tables follow mUseWebArticleGroups as of the last Activate, the same choice
        ' UpdateGroup1–3 make when the rows are processed.
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
            SqlConnection.Open()
            If mUseWebArticleGroups Then
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, webarticlegroup1id from webarticlegroup1s"
                SqlCommand.Parameters.AddWithValue("Ot", ObjectType.Group1)
                SqlCommand.ExecuteNonQuery()
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, webarticlegroup2id from webarticlegroup2s"
                ' The single parameter is reused; only its value changes between the three
                ' inserts.
                SqlCommand.Parameters(0).Value = ObjectType.Group2
                SqlCommand.ExecuteNonQuery()
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, webarticlegroup3id from webarticlegroup3s"
                SqlCommand.Parameters(0).Value = ObjectType.Group3
                SqlCommand.ExecuteNonQuery()
            Else
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, maingroupid from maingroups"
                SqlCommand.Parameters.AddWithValue("Ot", ObjectType.Group1)
                SqlCommand.ExecuteNonQuery()
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articlegroup2id from articlegroup2s"
                SqlCommand.Parameters(0).Value = ObjectType.Group2
                SqlCommand.ExecuteNonQuery()
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articlegroup3id from articlegroup3s"
                SqlCommand.Parameters(0).Value = ObjectType.Group3
                SqlCommand.ExecuteNonQuery()
            End If
            SqlConnection.Close()
        End Using
        RunUpdater()
    End Sub
    Public Shared Sub UpdateAllArticles(ByVal SendImages As Boolean)
        ' SendImages picks ArticleWithImage, whose job also queues the main image once the article
        ' data is accepted; otherwise only article data is sent.
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
            SqlConnection.Open()
            SqlCommand.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articleid from articles where visibleonweb=1"
            If SendImages Then
                SqlCommand.Parameters.AddWithValue("Ot", ObjectType.ArticleWithImage)
            Else
                SqlCommand.Parameters.AddWithValue("Ot", ObjectType.Article)
            End If
            SqlCommand.ExecuteNonQuery()
            SqlConnection.Close()
        End Using
        RunUpdater()
    End Sub
    Public Shared Sub UpdateAllImages()
        ' Article IDs are kept as strings, the Int32 values being converted implicitly, so Join
        ' can build the comma-separated list for the IN clause below.
        Dim Articles As New List(Of String)
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using SqlCommand As New SqlClient.SqlCommand("select articleid from articles where visibleonweb=1", SqlConnection)
                SqlConnection.Open()
                Using SqlDataReader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                    Do While SqlDataReader.Read()
                        Articles.Add(SqlDataReader.GetInt32(0))
                    Loop
                End Using
            End Using
        End Using
        Dim ImagesToUpdate As New List(Of Integer)
        Dim sqlConnectionStringBuilder As New SqlClient.SqlConnectionStringBuilder(Database.CurrentDatabase)
        ' The images database shares the connection settings; its catalog name is the current
        ' catalog name with Images appended, so a catalog named Shop becomes ShopImages.
        sqlConnectionStringBuilder.InitialCatalog &= "Images"

        ' Skipped when no article is visible, since an empty IN () list is not valid SQL;
        ' ImagesToUpdate then stays empty and nothing is queued.
        If Articles.Count > 0 Then
            Using SqlConnection As New SqlClient.SqlConnection(sqlConnectionStringBuilder.ConnectionString)
                Using SqlCommand As New SqlClient.SqlCommand(String.Format("Select ArticleImageId from ArticleImages where ArticleId in ({0})", Join(Articles.ToArray, ",")), SqlConnection)
                    SqlConnection.Open()
                    Using SqlDataReader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                        Do While SqlDataReader.Read()
                            ImagesToUpdate.Add(SqlDataReader.GetInt32(0))
                        Loop
                    End Using
                End Using
            End Using
        End If
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            ' One command is prepared and only the image ID value changes per insert; these plain
            ' inserts do not merge with rows already queued.
            Using SqlCommand As New SqlClient.SqlCommand("Insert into webshopqueue (ot, oid) values (@ot, @oid)", SqlConnection)
                SqlCommand.Parameters.AddWithValue("Ot", ObjectType.ExtraImage)
                SqlCommand.Parameters.Add("oid", SqlDbType.Int)
                SqlConnection.Open()
                For Each ImageId As Integer In ImagesToUpdate
                    SqlCommand.Parameters("oid").Value = ImageId
                    SqlCommand.ExecuteNonQuery()
                Next
            End Using
        End Using
        RunUpdater()
    End Sub
    Public Shared Sub UpdateWebShop(ByVal sender As Object, ByVal e As PELLANOR.SavedEventArgs)
        ' Handler for every SharedSaved event wired in Activate; it maps the saved entity to one
        ' or more queue jobs through the (ot, ID) overload, which inserts or refreshes the row and
        ' pokes the worker.
        If TypeOf (sender) Is Article Then
            Dim Article As Article = CType(sender, Article)
            If Article.VisibleOnWeb Then
                ' For a visible article, a changed image or a just-changed visibility sends the
                ' article with its image; other edits send only the article data.
                If Article.ImageChanged OrElse Article.VisibleOnWebChanged Then
                    UpdateWebShop(ObjectType.ArticleWithImage, Article.ID)
                Else
                    UpdateWebShop(ObjectType.Article, Article.ID)
                End If
                ' An article that has just become visible also needs its extra images, which
                ' UpdateExtraImage skips while the article is hidden.
                If Article.VisibleOnWebChanged Then
                    For Each articleImage As ArticleImage In Article.Images
                        UpdateWebShop(ObjectType.ExtraImage, articleImage.ID)
                    Next
                End If
            ElseIf Article.VisibleOnWebChanged Then
                UpdateWebShop(ObjectType.Article, Article.ID)
            End If
        ElseIf TypeOf (sender) Is WebArticleGroup1 OrElse TypeOf (sender) Is MainGroup Then
            Dim group As ObjectBase = CType(sender, ObjectBase)
            UpdateWebShop(ObjectType.Group1, group.ID)
        ElseIf TypeOf (sender) Is WebArticleGroup2 OrElse TypeOf (sender) Is ArticleGroup2 Then
            Dim group As ObjectBase = CType(sender, ObjectBase)
            UpdateWebShop(ObjectType.Group2, group.ID)
        ElseIf TypeOf (sender) Is WebArticleGroup3 OrElse TypeOf (sender) Is ArticleGroup3 Then
            Dim group As ObjectBase = CType(sender, ObjectBase)
            UpdateWebShop(ObjectType.Group3, group.ID)
        ElseIf TypeOf (sender) Is Manufacturer Then
            Dim manufacturer As Manufacturer = CType(sender, Manufacturer)
            UpdateWebShop(ObjectType.Manufacturer, manufacturer.ID)
        ElseIf TypeOf (sender) Is ALTALIOColor Then
            Dim color As ALTALIOColor = CType(sender, ALTALIOColor)
            UpdateWebShop(ObjectType.Color, color.ID)
        ElseIf TypeOf (sender) Is Size Then
            Dim size As Size = CType(sender, Size)
            UpdateWebShop(ObjectType.Size, size.ID)
        ElseIf TypeOf (sender) Is OrderLine Then
            Dim orderline As OrderLine = CType(sender, OrderLine)
            If orderline.Article.VisibleOnWeb Then
                UpdateWebShop(ObjectType.ArticleStockCount, orderline.Article.ID)
            End If
        ElseIf TypeOf (sender) Is StockOrderLine Then
            Dim ol As StockOrderLine = CType(sender, StockOrderLine)
            ' Stock order lines count only when StockChanged is set; Convert.ToBoolean turns that
            ' value into a Boolean before the test.
            If ol.Article.VisibleOnWeb AndAlso Convert.ToBoolean(ol.StockChanged) Then
                UpdateWebShop(ObjectType.ArticleStockCount, ol.Article.ID)
            End If
        ElseIf TypeOf (sender) Is PurchaseOrderLine Then
            Dim ol As PurchaseOrderLine = CType(sender, PurchaseOrderLine)
            If ol.Article.VisibleOnWeb Then
                UpdateWebShop(ObjectType.ArticleStockCount, ol.Article.ID)
            End If
        ElseIf TypeOf (sender) Is ArticleImage Then
            Dim ArticleImage As ArticleImage = CType(sender, ArticleImage)
            If ArticleImage.Article.VisibleOnWeb Then
                UpdateWebShop(ObjectType.ExtraImage, ArticleImage.ID)
            End If
        ElseIf TypeOf (sender) Is CustomerDiscount Then
            Dim CustomerDiscount As CustomerDiscount = CType(sender, CustomerDiscount)
            UpdateWebShop(ObjectType.Discount, CustomerDiscount.ID)
        ElseIf TypeOf (sender) Is Customer Then
            Dim customer As Customer = CType(sender, Customer)
            ' A customer without a web shop ID has no counterpart in the shop, so nothing is
            ' queued.
            If customer.WebshopCustomerId > 0 Then
                UpdateWebShop(ObjectType.Customer, customer.ID)
            End If
        ElseIf TypeOf (sender) Is StockTransferOrderLine Then
            Dim ol As StockTransferOrderLine = CType(sender, StockTransferOrderLine)
            ' Stock transfer lines are reported only once the whole purchase order is received.
            If ol.Article.VisibleOnWeb AndAlso ol.PurchaseOrder.AllReceived Then
                UpdateWebShop(ObjectType.ArticleStockCount, ol.Article.ID)
            End If
        ElseIf TypeOf (sender) Is ProductLine Then
            Dim productLine As ProductLine = CType(sender, ProductLine)
            UpdateWebShop(ObjectType.ProductLine, productLine.ID)
        End If
    End Sub
    Public Shared Sub UpdateWebShop(ByVal sender As Object, ByVal e As PELLANOR.DeletedEventArgs)
        ' Handler for the SharedDelete events wired in Activate: articles, extra images and
        ' discounts become delete jobs keyed by the removed ID, while a deleted order line
        ' re-sends its article's stock. These four types are exactly the ones whose delete events
        ' Activate subscribes to.
        If TypeOf (sender) Is Article Then
            Dim Article As Article = CType(sender, Article)
            UpdateWebShop(ObjectType.DeleteArticle, Article.ID)
        ElseIf TypeOf (sender) Is OrderLine Then
            Dim orderline As OrderLine = CType(sender, OrderLine)
            If orderline.Article.VisibleOnWeb Then
                UpdateWebShop(ObjectType.ArticleStockCount, orderline.Article.ID)
            End If
        ElseIf TypeOf (sender) Is ArticleImage Then
            Dim ArticleImage As ArticleImage = CType(sender, ArticleImage)
            UpdateWebShop(ObjectType.DeleteExtraImage, ArticleImage.ID)
        ElseIf TypeOf (sender) Is CustomerDiscount Then
            Dim CustomerDiscount As CustomerDiscount = CType(sender, CustomerDiscount)
            UpdateWebShop(ObjectType.DeleteDiscount, CustomerDiscount.ID)
        End If
    End Sub
    Public Shared Sub UpdateWebShop(ByVal ot As ObjectType, ByVal ID As Integer)
        ' Entry point for single changes: the row is added or refreshed first, then the worker is
        ' started if idle or asked for another pass.
        AddToWebShopQueue(ot, ID)
        RunUpdater()
    End Sub
    Private Shared Sub AddToWebShopQueue(ByVal ot As ObjectType, ByVal ID As Integer, Optional ByVal info As String = Nothing)
        ' Upsert keyed by type and ID. An existing row is reset, clearing message and retry time
        ' and replacing info, so it is due at once; this also revives a row parked by a
        ' PermanentError. Only when no row was updated is a new one inserted.
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
            ' readpast skips a row the worker holds locked right now, so the update touches
            ' nothing and a second row for the same object is inserted and processed after the
            ' current job.
            SqlCommand.CommandText = "update webshopqueue set returnmessage=null, retrytime=null, info=@info from webshopqueue with (index(IDX_WebshopQueue_Sort), updlock, readpast) where ot=@ot and oid=@oid"
            SqlCommand.Parameters.AddWithValue("ot", ot)
            SqlCommand.Parameters.AddWithValue("oid", ID)
            ' info is NULL unless given; it carries the order-status text for FailedOrder,
            ' FailInformCustomer and OrderReceivedOK jobs, and Updater reads NULL back as an empty
            ' string. Size 8000 fixes the parameter length.
            SqlCommand.Parameters.AddWithValue("info", If(info Is Nothing, DBNull.Value, info)).Size = 8000
            SqlConnection.Open()
            If SqlCommand.ExecuteNonQuery = 0 Then
                SqlCommand.CommandText = "Insert into webshopqueue (ot,oid,info) values (@ot, @oid,@info)"
                SqlCommand.ExecuteNonQuery()
            End If
            SqlConnection.Close()
        End Using
    End Sub
    Public Shared ReadOnly Property IsQueueRunning() As Boolean
        Get
            ' True only while the current worker's DoWork is executing; the delayed restarts
            ' scheduled by QueueWorkerComplete do not count as running.
            If mWorker IsNot Nothing AndAlso mWorker.IsBusy Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Shared Sub RunUpdater()
        ' The worker is created once, with cancellation support and both handlers, and reused for
        ' every later pass until Deactivate drops it.
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf Updater
            AddHandler mWorker.RunWorkerCompleted, AddressOf QueueWorkerComplete
        End If
        ' If the worker is busy, this flag makes QueueWorkerComplete start another pass when it
        ' finishes, covering a row queued after the worker's last look at the queue.
        QueueShouldRun = True
        ' RunWorkerAsync throws if the worker became busy between the IsBusy test and the call;
        ' the failure is logged, and the queued row stays in the table for a later pass.
        Try
            If Not mWorker.IsBusy Then
                mWorker.RunWorkerAsync()
            End If
        Catch ex As Exception
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Køen feilet ved oppstart: " & ex.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Handshake between RunUpdater, which sets it, and Updater, which clears it at the start of
    ''' each loop pass. If it is True when the worker finishes, work was requested after the last
    ''' pass began, and QueueWorkerComplete restarts the worker.
    ''' </summary>
    Private Shared QueueShouldRun As Boolean
    Private Shared Sub QueueWorkerComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' A cancelled run does not schedule anything; the queue stays idle until RunUpdater is
        ' called again.
        If e.Cancelled Then
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Køen ble kansellert", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
            Return
        ElseIf e.Error IsNot Nothing Then
            Dim timer As New Timers.Timer(5 * 60 * 1000)
            AddHandler timer.Elapsed, Sub()
                                          RunUpdater()
                                      End Sub
            ' The second handler closes the timer once it fires, and AutoReset False makes it fire
            ' only once.
            AddHandler timer.Elapsed, Sub(timerSender, timerArgs) timerSender.Close()
            timer.AutoReset = False
            timer.Start()
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Køen fikk feilmelding (starter igjen om 5 min): " & e.Error.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        ElseIf e.Result IsNot Nothing AndAlso TypeOf (e.Result) Is Integer Then
            Dim timer As New Timers.Timer(DirectCast(e.Result, Integer) * 60000)
            AddHandler timer.Elapsed, Sub()
                                          RunUpdater()
                                      End Sub
            AddHandler timer.Elapsed, Sub(timerSender, timerArgs) timerSender.Close()
            timer.AutoReset = False
            timer.Start()
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Format("Køen fikk feilmelding fra nettbutikken (starter igjen om {0} min)", e.Result), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        End If
        ' Apart from any timer, a restart request made while the worker was running is honoured at
        ' once.
        If QueueShouldRun Then
            RunUpdater()
        End If
    End Sub
    Private Shared Sub Updater(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Worker loop on one open connection. Each pass opens a transaction, selects the next due
        ' row with updlock and readpast, runs its job, then deletes the row on OK or stores
        ' message and retry time, and commits. updlock keeps the row locked for the whole job and
        ' readpast lets other workers skip it, so two workers do not process the same row at once.
        ' The loop ends when no due row is left.
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            SqlConnection.Open()
            Dim RunAgain As Boolean = True
            Dim res As WebshopFunctionResult
            Do While RunAgain
                ' Checked once per pass, so cancellation takes effect between jobs, never in the
                ' middle of one.
                If worker.CancellationPending Then
                    e.Cancel = True
                    Return
                End If
                ' Cleared before looking for work; any RunUpdater call from this point on makes
                ' QueueWorkerComplete start another run.
                QueueShouldRun = False
                Dim SqlTransaction As SqlClient.SqlTransaction = SqlConnection.BeginTransaction
                Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
                SqlCommand.Transaction = SqlTransaction
                ' Where order download is switched off, for this installation or its machine
                ' group, GetOrders rows (type 9) are left for others. A row is due when it has
                ' never failed (returnmessage NULL) or its retry time has passed; a permanent
                ' error stores a message with a NULL retry time and is therefore not picked again
                ' until AddToWebShopQueue resets it.
                If GetDoNotDownloadWeborders() OrElse SelviFenGroup.MachineDtg.MachineGroup.DoNotDownloadWebOrders() Then
                    SqlCommand.CommandText = "Select top 1 webshopqueueid, ot, oid, info from webshopqueue with (index(IDX_WebshopQueue_Sort), updlock, readpast) where ot<>9 and (returnmessage is null or retrytime<getdate())"
                Else
                    SqlCommand.CommandText = "Select top 1 webshopqueueid, ot, oid, info from webshopqueue with (index(IDX_WebshopQueue_Sort), updlock, readpast) where returnmessage is null or retrytime<getdate()"
                End If
                Dim SqlDataReader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                RunAgain = SqlDataReader.Read
                If RunAgain Then
                    Dim WebshopQueueId As Integer = SqlDataReader.GetInt32(0)
                    Dim Ot As ObjectType = SqlDataReader.GetInt32(1)
                    Dim ID As Integer = SqlDataReader.GetInt32(2)
                    Dim info As String = If(SqlDataReader.IsDBNull(3), String.Empty, SqlDataReader.GetString(3))
                    ' The reader is closed before the job runs so the same connection can run the
                    ' delete or update afterwards; the job functions open their own connections.
                    SqlDataReader.Close()
                    ' Every exception, timeouts included, ends as TryAgainSoon with the exception
                    ' text, so a job that throws is retried 5 minutes later.
                    Try
                        Select Case Ot
                            Case ObjectType.Article
                                res = SendArticle(ID)
                            Case ObjectType.Group1
                                res = UpdateGroup1(ID)
                            Case ObjectType.Group2
                                res = UpdateGroup2(ID)
                            Case ObjectType.Group3
                                res = UpdateGroup3(ID)
                            Case ObjectType.Manufacturer
                                res = UpdateManufacturer(ID)
                            Case ObjectType.Size
                                res = UpdateSize(ID)
                            Case ObjectType.Color
                                res = UpdateColor(ID)
                            Case ObjectType.ArticleStockCount
                                res = UpdateStockCount(ID)
                            Case ObjectType.GetOrders
                                res = GetOrders(ID)
                            Case ObjectType.FailedOrder
                                res = UpdateOrderStatus(ID, info, WebshopOrderStatus.FailMessageToAdmin)
                            Case ObjectType.ArticleWithImage
                                res = SendArticleWithImage(ID)
                            Case ObjectType.SendImage
                                res = SendImage(ID)
                            Case ObjectType.DeleteArticle
                                res = DeleteArticle(ID)
                            Case ObjectType.ReportTurnover
                                res = ReportTurnover()
                            Case ObjectType.ExtraImage
                                res = UpdateExtraImage(ID)
                            Case ObjectType.DeleteExtraImage
                                res = DeleteExtraImage(ID)
                            Case ObjectType.FailInformCustomer
                                res = UpdateOrderStatus(ID, info, WebshopOrderStatus.FailMessageToCustomer)
                            Case ObjectType.ResendCreditApplicant
                                res = UpdateOrderStatus(ID, info, WebshopOrderStatus.ResendCreditApplicant)
                            Case ObjectType.Discount
                                res = SendDiscount(ID, False)
                            Case ObjectType.DeleteDiscount
                                res = SendDiscount(ID, True)
                            Case ObjectType.Customer
                                res = SendCustomerInfo(ID)
                            Case ObjectType.OrderReceivedOK
                                res = UpdateOrderStatus(ID, info, WebshopOrderStatus.ReceivedALTALIO)
                            Case ObjectType.ProductLine
                                res = UpdateProductLine(ID)
                            Case Else
                                res = New WebshopFunctionResult(OperationResult.PermanentError, "Ukjent oppdateringstype")
                        End Select
                    Catch ex As Net.WebException
                        If ex.Status = Net.WebExceptionStatus.Timeout Then
                            res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                        End If
                        res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                    Catch ex As InvalidOperationException
                        res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                    Catch ex As SoapException
                        res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                    Catch ex As Exception
                        res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                    End Try
                    If res.OperationResult = OperationResult.OK Then
                        ' Success removes the row inside the same transaction, so it disappears
                        ' when the lock is released.
                        SqlCommand.CommandText = "delete from webshopqueue where webshopqueueid=" & WebshopQueueId
                        SqlCommand.ExecuteNonQuery()
                    Else
                        ' The job's message is stored as returnmessage, limited by a parameter
                        ' length of 8000.
                        SqlCommand.Parameters.AddWithValue("message", res.Message).Size = 8000
                        Select Case res.OperationResult
                            Case OperationResult.PermanentError
                                SqlCommand.CommandText = "update webshopqueue set returnmessage=@message, retrytime=null where webshopqueueid=" & WebshopQueueId
                            Case OperationResult.TemporaryError_TryAgainSoon
                                SqlCommand.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(minute, 5, getdate()) where webshopqueueid=" & WebshopQueueId
                                ' TryAgainSoon always sets the restart delay to 5 minutes, even
                                ' over a 60 set by an earlier job in the same run.
                                e.Result = 5
                            Case OperationResult.TemporaryError_TryAgainLater
                                SqlCommand.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(hour, 1, getdate()) where webshopqueueid=" & WebshopQueueId
                                ' TryAgainLater asks for a 60-minute restart only when no shorter
                                ' delay is pending; after a TryAgainSoon the 5 stays because 5 is
                                ' not above 60. e.Result is an Object, so the comparison is
                                ' late-bound.
                                If e.Result Is Nothing Then
                                    e.Result = 60
                                ElseIf e.Result > 60 Then
                                    e.Result = 60
                                End If
                            ' TryAgainTomorrow reschedules the row for a day but leaves e.Result
                            ' alone, so it does not by itself schedule a timed restart.
                            Case OperationResult.TemporaryError_TryAgainTomorrow
                                SqlCommand.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(day, 1, getdate()) where webshopqueueid=" & WebshopQueueId
                            Case Else
                                ' Any other result is treated like TryAgainLater, both for the row
                                ' and for the restart delay.
                                SqlCommand.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(hour, 1, getdate()) where webshopqueueid=" & WebshopQueueId
                                If e.Result Is Nothing Then
                                    e.Result = 60
                                ElseIf e.Result > 60 Then
                                    e.Result = 60
                                End If
                        End Select
                        SqlCommand.ExecuteNonQuery()
                    End If
                    ' Commit releases the row lock and makes the delete or update visible together
                    ' with it.
                    SqlTransaction.Commit()
                Else
                    SqlDataReader.Close()
                End If
            Loop
        End Using
    End Sub
    Public Shared Function GetReceiptUrl(ByVal orderId As Integer) As String
        ' Any failure, including calls made while the integration is inactive, yields an empty
        ' string instead of an exception.
        Dim now As DateTime = Database.GetDateTime
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Try
            Return wsDs.getReceiptURL(mObsatiaId, mPassword, orderId)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Shared Function getArticleURL(ByVal articleId As Integer) As String
        ' Same pattern: a service exception gives an empty string, otherwise the shop's article
        ' URL is returned as it comes.
        Dim now As DateTime = Database.GetDateTime
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Try
            Dim URL As String = wsDs.getArticleURL(mObsatiaId, mPassword, articleId)
            Return URL
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Shared Function GetOrderInfoUrl(ByVal orderId As Integer) As String
        ' Same pattern as GetReceiptUrl for the order information page.
        Dim now As DateTime = Database.GetDateTime
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Try
            Return wsDs.getOrderInfoURL(mObsatiaId, mPassword, orderId)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Shared Function GetOrdersNow() As String
        ' Runs GetOrders on the caller's thread, outside the queue, so no retry is scheduled; the
        ' text is empty on success and otherwise the reason, such as a missing setting.
        Try
            Return GetOrders(0).Message
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    Public Shared Function UpdateArticleStock(ByVal articleId As Integer) As String
        ' Sends the stock of one article right away, outside the queue; returns an empty string on
        ' success or the reason for the failure.
        Try
            Return UpdateStockCount(articleId).Message
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Shared Function GetOrders(ByVal Id As Integer) As WebshopFunctionResult
        ' The settings checks come first and each failure is TryAgainSoon, so a queued GetOrders
        ' row keeps retrying every 5 minutes until the setting is fixed or an installation allowed
        ' to download picks it up.
        If GetDoNotDownloadWeborders() OrElse SelviFenGroup.MachineDtg.MachineGroup.DoNotDownloadWebOrders() Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Denne maskinen er satt opp til å IKKE hente ned webordre")
        ElseIf mCustomerId = 0 Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Webkunde er ikke satt")
        ElseIf mFreightArticle Is Nothing OrElse mFreightArticle.ID = 0 Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Varenr for frakt er ikke satt")
        ElseIf mExtraCostArticle Is Nothing OrElse mExtraCostArticle.ID = 0 Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Varenr for ekstra kostnader er ikke satt")
        ElseIf mEmployeeId = 0 Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Medarbeider er ikke satt")
        Else
            Dim CompSetup As Setup
            ' Setup is loaded fresh for each download, so licence number, departments and
            ' picking-list options are current.
            Try
                CompSetup = New Setup
            Catch ex As Exception
                Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, String.Format("Kunne ikke laste inn Setup fra SQL ({0})", ex.Message))
            End Try
            ' An invalid licence postpones the download; an exception from the check is ignored
            ' and the download goes on.
            Try
                Dim wsNoAltalio As New no.galderel.WebShop
                Dim res As CheckLicenceResult = wsNoAltalio.CheckLicence(CompSetup.LicenceNo, mWsUrl)
                If Not res.Valid Then
                    Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, res.Message)
                End If
            Catch ex As Exception

            End Try
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            ' The client identity sent to the shop is computer name and user name joined by a
            ' backslash, followed by the literal {orderversion:2}.
            Dim xOrders = wsDs.getOrders(mObsatiaId, mPassword, My.Computer.Name & "\" & My.User.Name & "{orderversion:2}")
            If xOrders Is Nothing Then
                Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Feilet i webshop (GetOrders returnerte null). Ta kontakt med webshopleverandør")
            Else
                ' Service-level failures are returned as mapped, so Updater schedules whatever
                ' retry the shop asked for.
                Dim webShopFunctionResult As WebshopFunctionResult = GetWebshopFunctionResult(xOrders.insertUpdate)
                If webShopFunctionResult.OperationResult <> OperationResult.OK Then
                    Return webShopFunctionResult
                ElseIf xOrders.listWebOrders IsNot Nothing Then
                    ' Most log writes in this method sit in empty Try blocks so that a logging
                    ' failure cannot stop order processing.
                    Try
                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Concat(xOrders.listWebOrders.Length, " webordre. Henting startet. (Webbplukkliste: ", mPickingListMode, ", Kjøkkenbonger: ", CompSetup.PickingListWhenParked, ")"), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                    ' Each order runs inside its own Try, so a failing order is reported through
                    ' SendOrQueueOrderStatus and the loop moves on; the download as a whole still
                    ' returns OK, since failures are handled per order instead of retrying the
                    ' whole batch.
                    For Each order As no.obsatia.webshop.order In xOrders.listWebOrders
                        Try
                            If order Is Nothing Then
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "NULL ordre mottatt", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                Continue For
                            End If

                            Try
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat(order.deltaOrderId, " ordre mottatt"), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                            Catch ex As Exception
                            End Try
                            ' An order that arrives without a line array is rejected to the admin
                            ' and not created locally.
                            If order.orderLines Is Nothing Then
                                SendOrQueueOrderStatus(order.deltaOrderId, "No orderlines...", WebshopOrderStatus.FailMessageToAdmin)
                            Else

                                Dim webOrder As New Order
                                webOrder.SetDoNotCheckComboDiscounts(True)
                                ' Payment method 3 is handled as a credit order: it must not
                                ' arrive already delivered, it must name an existing customer
                                ' through contactId, it gets the configured order template, and it
                                ' queues a ReportTurnover job.
                                Select Case order.paymentMethod
                                    Case 3
                                        If order.deliveredItemsAndCapturedPaymentInfo IsNot Nothing Then
                                            SendOrQueueOrderStatus(order.deltaOrderId, "Ferdig levert og behandlet ordre kan ikke sendes ned som kredittordre", WebshopOrderStatus.FailMessageToAdmin)
                                            ' Continue For inside the Select Case moves on to the
                                            ' next order of the outer loop.
                                            Continue For
                                        Else
                                            webOrder.SetOrderType(OrderType.Credit)
                                            If Not order.message Is Nothing Then webOrder.Info = order.message
                                            If order.contactId.HasValue AndAlso order.contactId <> 0 Then
                                                ' Credit orders do not create customers; a contactId
                                                ' without a local match asks the shop to resend the
                                                ' credit application.
                                                If Not webOrder.Customer.Fetch("WebShopCustomerId=" & order.contactId) Then
                                                    SendOrQueueOrderStatus(order.deltaOrderId, "Kunden mangler i GaldeRel. Send kredittsøknad på nytt", WebshopOrderStatus.ResendCreditApplicant)
                                                    Continue For
                                                End If
                                            Else
                                                SendOrQueueOrderStatus(order.deltaOrderId, "kredittordre fra web hadde ikke kundenr!", WebshopOrderStatus.FailMessageToAdmin)
                                                Continue For
                                            End If
                                            If mOrderTemplateId > 0 Then webOrder.OrderTemplate.ID = mOrderTemplateId
                                            ' Queued with ID 0 for every credit order; since
                                            ' AddToWebShopQueue upserts on type and ID, repeats
                                            ' collapse into one pending row.
                                            UpdateWebShop(ObjectType.ReportTurnover, 0)
                                        End If
                                    Case Else
                                        ' Payment method 2 with store pickup becomes an order with
                                        ' OrderType.None and is refused when it arrives already
                                        ' delivered; every other payment method becomes a Webshop
                                        ' order.
                                        If order.paymentMethod = 2 AndAlso order.storePickup Then
                                            If order.deliveredItemsAndCapturedPaymentInfo IsNot Nothing Then
                                                SendOrQueueOrderStatus(order.deltaOrderId, "Ferdig levert og behandlet ordre kan ikke sendes ned som parkert ordre (oppkrav og hentes)", WebshopOrderStatus.FailMessageToAdmin)
                                                Continue For
                                            Else
                                                webOrder.SetOrderType(OrderType.None)
                                            End If
                                        Else
                                            webOrder.SetOrderType(OrderType.Webshop)
                                        End If
                                        ' For these orders the web message goes to PLInfo, whereas
                                        ' credit orders put it in Info.
                                        If Not order.message Is Nothing Then webOrder.PLInfo = order.message
                                        ' With customer creation on and a contact ID, the contact
                                        ' fields are trimmed and the customer is looked up by web
                                        ' shop ID, then by exact name, address and zip among
                                        ' customers without a web shop ID (address lines matched
                                        ' in either order), and created if both fail. Quotes are
                                        ' doubled for the SQL literals.
                                        If mCreateCustomers AndAlso order.contactId.HasValue AndAlso order.contactId.Value > 0 Then
                                            If order.contactName IsNot Nothing Then order.contactName = order.contactName.Trim
                                            If order.contactAddressline1 IsNot Nothing Then order.contactAddressline1 = order.contactAddressline1.Trim
                                            If order.contactAddressline2 IsNot Nothing Then order.contactAddressline2 = order.contactAddressline2.Trim
                                            If order.contactPostNo IsNot Nothing Then order.contactPostNo = order.contactPostNo.Trim
                                            If order.contactPostCity IsNot Nothing Then order.contactPostCity = order.contactPostCity.Trim
                                            If order.phone IsNot Nothing Then order.phone = order.phone.Trim
                                            If Not webOrder.Customer.Fetch("WebShopCustomerId=" & order.contactId) Then
                                                If Not webOrder.Customer.Fetch("isnull(WebShopCustomerId,0)=0 and Name='" & If(order.contactName, String.Empty).Replace("'", "''") & "' and ((MailingAddress='" & If(order.contactAddressline1, String.Empty).Replace("'", "''") & "' and MailingAddress2='" & If(order.contactAddressline2, String.Empty).Replace("'", "''") & "') or (MailingAddress='" & If(order.contactAddressline2, String.Empty).Replace("'", "''") & "' and MailingAddress2='" & If(order.contactAddressline1, String.Empty).Replace("'", "''") & "')) and MailingZip='" & If(order.contactPostNo, String.Empty).Replace("'", "''") & "'") Then
                                                    ' Clear and AutoNewNo turn the loaded object into a
                                                    ' new customer before AcceptChanges saves it in the
                                                    ' configured customer group with the web shop ID
                                                    ' set.
                                                    webOrder.Customer.Clear()
                                                    webOrder.Customer.AutoNewNo = True
                                                    If Not order.contactName Is Nothing Then webOrder.Customer.Name = order.contactName
                                                    If Not order.email Is Nothing Then webOrder.Customer.Email = order.email
                                                    If Not order.contactAddressline1 Is Nothing Then webOrder.Customer.MailingAddress = order.contactAddressline1
                                                    If Not order.contactAddressline2 Is Nothing Then webOrder.Customer.MailingAddress2 = order.contactAddressline2
                                                    If Not order.contactPostNo Is Nothing Then webOrder.Customer.MailingZip = order.contactPostNo
                                                    If Not order.contactPostCity Is Nothing Then webOrder.Customer.MailingCity = order.contactPostCity
                                                    If Not order.phone Is Nothing Then webOrder.Customer.Telephone = order.phone
                                                    webOrder.Customer.CustomerGroup.ID = mCustomerGroupId
                                                    webOrder.Customer.SetWebshopCustomerId(order.contactId.Value)
                                                    webOrder.Customer.AcceptChanges()
                                                Else
                                                    ' A customer found by name and address is stamped
                                                    ' with the web shop ID, so the first lookup finds it
                                                    ' directly next time.
                                                    webOrder.Customer.SetWebshopCustomerId(order.contactId.Value)
                                                    webOrder.Customer.AcceptChanges()
                                                End If
                                            End If
                                        Else
                                            ' Without customer creation, or without a contact ID,
                                            ' the order goes to the fixed web customer from the
                                            ' settings.
                                            webOrder.Customer.ID = mCustomerId
                                        End If
                                End Select
                                ' The wanted delivery time is kept only if it lies less than 7
                                ' days in the past: a time 10 days ago fails because adding 7 days
                                ' still lands before now, one 3 days ago passes.
                                If Not order.wantedDeliveryTime Is Nothing AndAlso order.wantedDeliveryTime.Value.AddDays(7) > Now Then
                                    webOrder.DeliveryDate = order.wantedDeliveryTime
                                End If
                                ' Without a customer reference, the web order number becomes the
                                ' Reference and YourRef is a fixed text; with one, it stays the
                                ' Reference and the web order number moves to YourRef.
                                If String.IsNullOrWhiteSpace(order.reference) Then
                                    webOrder.Reference = String.Format("Webordre {0}", order.deltaOrderId)
                                    webOrder.YourRef = "Webshop"
                                Else
                                    webOrder.Reference = order.reference
                                    webOrder.YourRef = String.Format("Webordre {0}", order.deltaOrderId)
                                End If
                                webOrder.Employee.ID = mEmployeeId
                                ' Department fallback in order: the customer's, the employee's,
                                ' Setup.Department, then Setup.StandardDepartment; if all are 0
                                ' the order keeps its own default.
                                If webOrder.Customer.Department.ID > 0 Then
                                    webOrder.Department.ID = webOrder.Customer.Department.ID
                                ElseIf webOrder.Employee.Department.ID > 0 Then
                                    webOrder.Department.ID = webOrder.Employee.Department.ID
                                ElseIf CompSetup.Department.ID > 0 Then
                                    webOrder.Department.ID = CompSetup.Department.ID
                                ElseIf CompSetup.StandardDepartment.ID > 0 Then
                                    webOrder.Department.ID = CompSetup.StandardDepartment.ID
                                End If

                                If mLocationId > 0 Then webOrder.Location.ID = mLocationId
                                ' Project and AcObject are taken from the customer only when set
                                ' there.
                                If webOrder.Customer.Project.ID > 0 Then webOrder.Project.ID = webOrder.Customer.Project.ID
                                If webOrder.Customer.AcObject.ID > 0 Then webOrder.AcObject.ID = webOrder.Customer.AcObject.ID
                                If Not order.deliveryAddressLine1 Is Nothing Then webOrder.DeliveryAddress1 = order.deliveryAddressLine1
                                If Not order.deliveryAddressLine2 Is Nothing Then webOrder.DeliveryAddress2 = order.deliveryAddressLine2
                                If Not order.deliveryName Is Nothing Then webOrder.DeliveryName = order.deliveryName
                                If Not order.deliveryPostNo Is Nothing Then webOrder.DeliveryZip = order.deliveryPostNo
                                If Not order.deliveryPostCity Is Nothing Then webOrder.DeliveryCity = order.deliveryPostCity
                                ' The delivery phone falls back to the contact phone when the
                                ' order has no delivery phone.
                                If Not order.deliveryPhone Is Nothing Then
                                    webOrder.DeliveryPhone = order.deliveryPhone
                                ElseIf Not order.phone Is Nothing Then
                                    webOrder.DeliveryPhone = order.phone
                                End If
                                ' ExternalRef holds the web order ID; it keys the duplicate guard
                                ' below and the later status and credit calls to the shop.
                                webOrder.ExternalRef = order.deltaOrderId
                                webOrder.InvoiceDate = Now
                                ' Missing tax flags count as False.
                                webOrder.TaxExemption = order.taxExempt.GetValueOrDefault(False)
                                webOrder.AlternativeTax = order.alternativeTax.GetValueOrDefault(False)
                                ' A NULL line rejects the whole order: the rejection is sent, the
                                ' line loop exits, and nullLine makes the outer loop skip the
                                ' order after it.
                                Dim nullLine As Boolean = False
                                For Each line As no.obsatia.webshop.orderLine In order.orderLines
                                    If line Is Nothing Then
                                        SendOrQueueOrderStatus(order.deltaOrderId, "En av ordrelinjene var NULL", WebshopOrderStatus.FailMessageToAdmin)
                                        nullLine = True
                                        Exit For
                                    End If
                                    Dim orderLine As OrderLine = webOrder.OrderLines.AddNew
                                    Try
                                        ' An error from SetArticle is ignored; the line is still
                                        ' added and the order goes on to the IsValid check below.
                                        orderLine.SetArticle(line.articleId, line.sizeColorId)
                                    Catch ex As Exception
                                    End Try
                                    ' Each line keeps the web order-line ID as ExternalRef; status
                                    ' updates send it back as orderLineId.
                                    orderLine.ExternalRef = line.orderLineId
                                    ' The decimal qty is used when specified, present and
                                    ' non-zero, otherwise the integer count: qty 2.5 gives 2.5,
                                    ' while qty 0 falls back to count.
                                    Dim count As Decimal = If(line.qtySpecified AndAlso Not line.qty Is Nothing AndAlso line.qty.Value <> 0, line.qty.Value, line.count)
                                    orderLine.SetCount(count, False)
                                    ' For non-credit orders the web price is applied and the web
                                    ' percentage discount is folded into the amount: count 2,
                                    ' price 100 and discount 10 give 2 × 100 × (1 − 10/100) = 180.
                                    ' Credit orders keep the prices the order logic sets.
                                    If order.paymentMethod <> 3 Then
                                        Dim amount As Decimal = count * line.price * (1 - (line.discount / 100))
                                        orderLine.SetPrice(line.price)
                                        orderLine.SetAmount(amount, True)
                                    End If
                                    If Not String.IsNullOrEmpty(line.info) Then orderLine.Info = line.info
                                    ' A warehouse is set per line only for orders that arrive
                                    ' already delivered, and only when the line names one.
                                    If order.deliveredItemsAndCapturedPaymentInfo IsNot Nothing Then
                                        If line.warehouseId IsNot Nothing Then orderLine.Location.ID = line.warehouseId
                                    End If
                                Next
                                If nullLine Then Continue For
                                ' Walks backwards so RemoveAt does not shift indexes still to be
                                ' visited; lines with an empty ExternalRef are removed before
                                ' freight and extra-cost lines are added.
                                For t = webOrder.OrderLines.Count - 1 To 0 Step -1
                                    If String.IsNullOrEmpty(webOrder.OrderLines(t).ExternalRef) Then webOrder.OrderLines.RemoveAt(t)
                                Next
                                ' The shipping method is looked up by its trimmed name and, if
                                ' missing, created under that name when it validates.
                                If Not String.IsNullOrWhiteSpace(order.freightCostDescription) Then
                                    webOrder.ShippingMethod.Fetch("Name='" & order.freightCostDescription.Trim.Replace("'", "''") & "'")
                                    If webOrder.ShippingMethod.ID = 0 Then
                                        webOrder.ShippingMethod.Name = order.freightCostDescription.Trim
                                        If webOrder.ShippingMethod.IsValid Then webOrder.ShippingMethod.AcceptChanges()
                                    End If
                                End If
                                ' Freight becomes one line of the configured freight article with
                                ' count 1 and the freight amount as price, tagged ExternalRef -10
                                ' so shipment and credit code can find it again.
                                If order.freightCost <> 0 Then
                                    Dim orderLine As OrderLine = webOrder.OrderLines.AddNew
                                    orderLine.SetArticle(mFreightArticle.ID, 0)
                                    orderLine.ExternalRef = -10
                                    If Not String.IsNullOrEmpty(order.freightCostDescription) Then orderLine.SetDescription(order.freightCostDescription)
                                    orderLine.SetCount(1, False)
                                    orderLine.SetPrice(order.freightCost, OLPriceType.Unknown)
                                    orderLine.SetDiscount(0, OLDiscountType.Unknown)
                                End If
                                ' Extra cost works the same way with the extra-cost article and
                                ' tag -11.
                                If order.extraCost <> 0 Then
                                    Dim orderLine As OrderLine = webOrder.OrderLines.AddNew
                                    orderLine.SetArticle(mExtraCostArticle.ID, 0)
                                    orderLine.ExternalRef = -11
                                    If Not String.IsNullOrEmpty(order.extraCostDescription) Then orderLine.SetDescription(order.extraCostDescription)
                                    orderLine.SetCount(1, False)
                                    orderLine.SetPrice(order.extraCost, OLPriceType.Unknown)
                                    orderLine.SetDiscount(0, OLDiscountType.Unknown)
                                End If
                                ' Only a valid order is saved; otherwise the web IDs of the
                                ' invalid lines are reported to the admin.
                                If webOrder.IsValid Then
                                    Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
                                        Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
                                        SqlCommand.Parameters.AddWithValue("Reference", webOrder.ExternalRef)
                                        SqlCommand.Parameters.AddWithValue("ReferenceType", ReferenceType.WebShopOrderId)
                                        ' Duplicate guard: the web order ID is inserted into
                                        ' ExternalReferences only if absent, and updlock keeps the
                                        ' checked key locked in the transaction, so a second
                                        ' installation downloading the same order waits and then
                                        ' finds it. Zero rows inserted means the order already
                                        ' exists; it is logged and skipped.
                                        SqlCommand.CommandText = "Insert into ExternalReferences (ReferenceType, Reference) select @ReferenceType, @Reference where not exists (select * from ExternalReferences with (updlock) where ReferenceType=@ReferenceType and Reference=@Reference)"
                                        SqlConnection.Open()
                                        Dim SqlTransaction As SqlClient.SqlTransaction = SqlConnection.BeginTransaction
                                        SqlCommand.Transaction = SqlTransaction
                                        If SqlCommand.ExecuteNonQuery = 0 Then
                                            Try
                                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Webordre ", webOrder.ExternalRef, " eksisterte fra før."), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                            Catch ex As Exception
                                            End Try
                                            Continue For
                                        End If
                                        ' The order is saved while the guard transaction is open
                                        ' and committed right after. If Save throws, leaving the
                                        ' Using disposes the connection and rolls back the
                                        ' reference insert, so the order can be downloaded again.
                                        webOrder.Save()
                                        Try
                                            SqlTransaction.Commit()
                                        Catch ex As Exception
                                        End Try
                                        ' ReceivedALTALIO is sent or queued only after save and
                                        ' commit, so the web shop hears only about orders that
                                        ' exist locally.
                                        SendOrQueueOrderStatus(order.deltaOrderId, String.Empty, WebshopOrderStatus.ReceivedALTALIO)
                                        ' Mode 1 prints the web picking list at once; a print
                                        ' error is only logged.
                                        If mPickingListMode = 1 Then
                                            Try
                                                WebPickingList.Print(webOrder, mPickingListPrinter)
                                            Catch ex As Exception
                                                Try
                                                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Utskrift av webplukkliste feilet: Webordre ", webOrder.ExternalRef, vbCrLf, ex.Message), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                                Catch
                                                End Try
                                            End Try
                                        End If
                                        Try
                                            ' When Setup.PickingListWhenParked is on, a
                                            ' PrintPickingList is constructed for the order; any
                                            ' error is logged for this order only.
                                            If CompSetup.PickingListWhenParked Then
                                                Dim PickingList As New PrintPickingList(webOrder, True)
                                            End If
                                        Catch ex As Exception
                                            Try
                                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Utskrift av kjøkkenbong feilet: Webordre ", webOrder.ExternalRef, vbCrLf, ex.Message), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                            Catch
                                            End Try
                                        End Try
                                        ' An order that arrives already delivered and paid gets a
                                        ' shipment at once: every line at full count, the captured
                                        ' amount and authorization ID, a payment type found or
                                        ' created by name, and freight and extra-cost lines sized
                                        ' by ratio. The shipment is saved only if valid, then the
                                        ' order's delivered counts are refreshed and saved.
                                        If order.deliveredItemsAndCapturedPaymentInfo IsNot Nothing Then
                                            Try
                                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Ferdig levert: Webordre ", webOrder.ExternalRef), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                            Catch ex As Exception
                                            End Try
                                            Dim orderShipment As New OrderShipment
                                            orderShipment.Order.ID = webOrder.ID
                                            orderShipment.Employee.ID = webOrder.Employee.ID
                                            For Each orderShipmentLine As OrderShipmentLine In orderShipment.OrderShipmentLines
                                                orderShipmentLine.SetCount(orderShipmentLine.OrderLine.Count)
                                            Next
                                            orderShipment.Amount = order.deliveredItemsAndCapturedPaymentInfo.amount
                                            If order.deliveredItemsAndCapturedPaymentInfo.authorzationId IsNot Nothing Then orderShipment.TransactionRef = order.deliveredItemsAndCapturedPaymentInfo.authorzationId
                                            ' A blank payment method is stored under a fixed
                                            ' placeholder name, so the lookup below always has a
                                            ' name to search for.
                                            If String.IsNullOrWhiteSpace(order.deliveredItemsAndCapturedPaymentInfo.paymentMethod) Then
                                                order.deliveredItemsAndCapturedPaymentInfo.paymentMethod = "*Ikke angitt*"
                                            Else
                                                order.deliveredItemsAndCapturedPaymentInfo.paymentMethod = order.deliveredItemsAndCapturedPaymentInfo.paymentMethod.Trim
                                            End If
                                            If Not orderShipment.WebPaymentType.Fetch("Name='" & order.deliveredItemsAndCapturedPaymentInfo.paymentMethod.Replace("'", "''") & "'") Then
                                                orderShipment.WebPaymentType.Name = order.deliveredItemsAndCapturedPaymentInfo.paymentMethod
                                                orderShipment.WebPaymentType.AcceptChanges()
                                            End If
                                            ' Freight share of the tagged -10 line: captured
                                            ' freight divided by line amount, e.g. 50 / 100 = 0.5;
                                            ' a result above 1 or exactly 0 is forced to 1, so 150
                                            ' / 100 also becomes 1.
                                            If order.deliveredItemsAndCapturedPaymentInfo.freightCost <> 0 Then
                                                For Each line As OrderLine In orderShipment.Order.OrderLines
                                                    ' CDbl turns the string ExternalRef into a number so
                                                    ' the -10 tag can be compared.
                                                    If line.Article.ID = mFreightArticleId AndAlso CDbl(line.ExternalRef) = -10 Then
                                                        Dim osFreightLine As OrderShipmentLine = orderShipment.OrderShipmentLines.AddNew
                                                        osFreightLine.OrderLine.ID = line.ID
                                                        Dim freightCount As Decimal = order.deliveredItemsAndCapturedPaymentInfo.freightCost / line.Amount
                                                        If freightCount > 1 OrElse freightCount = 0 Then freightCount = 1
                                                        osFreightLine.SetCount(freightCount)
                                                    End If
                                                Next
                                            End If
                                            ' Same ratio and limits for the extra-cost line tagged
                                            ' -11.
                                            If order.deliveredItemsAndCapturedPaymentInfo.extraCost <> 0 Then
                                                For Each line As OrderLine In orderShipment.Order.OrderLines
                                                    If line.Article.ID = mExtraCostArticleId AndAlso CDbl(line.ExternalRef) = -11 Then
                                                        Dim osExtraCostLine As OrderShipmentLine = orderShipment.OrderShipmentLines.AddNew
                                                        osExtraCostLine.OrderLine.ID = line.ID
                                                        Dim extraCostCount As Decimal = order.deliveredItemsAndCapturedPaymentInfo.extraCost / line.Amount
                                                        If extraCostCount > 1 OrElse extraCostCount = 0 Then extraCostCount = 1
                                                        osExtraCostLine.SetCount(extraCostCount)
                                                    End If
                                                Next
                                            End If
                                            If orderShipment.IsValid Then orderShipment.AcceptChanges()
                                            webOrder.UpdateDeliveredFromOrderShipments()
                                            webOrder.AcceptChanges()
                                        ElseIf mAutoDelivery AndAlso webOrder.OrderType = OrderType.Webshop Then
                                            Try
                                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Autolevering: Webordre ", webOrder.ExternalRef), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                            Catch ex As Exception
                                            End Try
                                            Dim orderShipment As New OrderShipment
                                            orderShipment.Order.ID = webOrder.ID
                                            orderShipment.Employee.ID = webOrder.Employee.ID
                                            For Each orderShipmentLine As OrderShipmentLine In orderShipment.OrderShipmentLines
                                                orderShipmentLine.SetCount(orderShipmentLine.OrderLine.Count)
                                            Next
                                            Try
                                                ' UpdateOrderStatus returns an empty string on
                                                ' success, so the local delivery is recorded only
                                                ' after the shop confirmed it.
                                                Dim res As String = UpdateOrderStatus(orderShipment, False)
                                                If String.IsNullOrWhiteSpace(res) Then
                                                    If orderShipment.IsValid Then orderShipment.AcceptChanges()
                                                    webOrder.UpdateDeliveredFromOrderShipments()
                                                    webOrder.AcceptChanges()
                                                Else
                                                    Try
                                                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Autolevering feilet: Webordre ", webOrder.ExternalRef, vbCrLf, "Melding fra webshop: ", res), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                                    Catch
                                                    End Try
                                                End If
                                            Catch ex As Exception
                                                Try
                                                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Autolevering feilet: Webordre ", webOrder.ExternalRef, vbCrLf, ex.Message), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                                Catch
                                                End Try
                                            End Try
                                        ElseIf Setup.SharedCentralizedGiftCardId > 0 AndAlso Not CBool(New Article(Setup.SharedCentralizedGiftCardId).SerialNumbers) Then
                                            Dim soldGiftCard As Boolean = False
                                            For Each orderLine As OrderLine In webOrder.OrderLines
                                                If orderLine.Article.ID = Setup.SharedCentralizedGiftCardId AndAlso orderLine.Count > 0 Then
                                                    soldGiftCard = True
                                                    Exit For
                                                End If
                                            Next
                                            If soldGiftCard Then
                                                Try
                                                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Autolevering av sentrale gavekort: Webordre ", webOrder.ExternalRef), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                                Catch ex As Exception
                                                End Try
                                                Dim orderShipment As New OrderShipment
                                                orderShipment.Order.ID = webOrder.ID
                                                orderShipment.Employee.ID = webOrder.Employee.ID
                                                For Each orderShipmentLine As OrderShipmentLine In orderShipment.OrderShipmentLines
                                                    ' Other shipment lines stay at their default count;
                                                    ' only positive gift-card lines are set to their
                                                    ' full ordered count.
                                                    If orderShipmentLine.OrderLine.Article.ID = Setup.SharedCentralizedGiftCardId AndAlso orderShipmentLine.OrderLine.Count > 0 Then
                                                        orderShipmentLine.SetCount(orderShipmentLine.OrderLine.Count)
                                                    End If
                                                Next
                                                Try
                                                    Dim res As String = UpdateOrderStatus(orderShipment, False)
                                                    If String.IsNullOrWhiteSpace(res) Then
                                                        If orderShipment.IsValid Then orderShipment.AcceptChanges()
                                                        webOrder.UpdateDeliveredFromOrderShipments()
                                                        webOrder.AcceptChanges()
                                                    Else
                                                        Try
                                                            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Autolevering av sentrale gavekort feilet: Webordre ", webOrder.ExternalRef, vbCrLf, "Melding fra webshop: ", res), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                                        Catch
                                                        End Try
                                                    End If
                                                Catch ex As Exception
                                                    Try
                                                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, order.deltaOrderId, 0, String.Empty, 0, 0, String.Concat("Autolevering av sentrale gavekort feilet: Webordre ", webOrder.ExternalRef, vbCrLf, ex.Message), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                                    Catch
                                                    End Try
                                                End Try
                                            End If
                                        End If
                                        SqlConnection.Close()
                                    End Using
                                Else
                                    ' Collects the web IDs of invalid lines so the admin message
                                    ' names them; with no invalid lines only the order's error
                                    ' text is sent.
                                    Dim InvalidOrderLines As New List(Of String)
                                    For Each line As OrderLine In webOrder.OrderLines
                                        If Not line.IsValid Then
                                            InvalidOrderLines.Add(line.ExternalRef)
                                        End If
                                    Next
                                    If InvalidOrderLines.Count > 0 Then
                                        SendOrQueueOrderStatus(order.deltaOrderId, String.Concat(webOrder.Error, vbCrLf & "IDer: ", Join(InvalidOrderLines.ToArray, ", ")), WebshopOrderStatus.FailMessageToAdmin)
                                    Else
                                        SendOrQueueOrderStatus(order.deltaOrderId, webOrder.Error, WebshopOrderStatus.FailMessageToAdmin)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Anything thrown while building or saving this order is reported to
                            ' the admin with the exception text, and the loop continues.
                            SendOrQueueOrderStatus(order.deltaOrderId, ex.Message, WebshopOrderStatus.FailMessageToAdmin)
                        End Try
                    Next
                Else
                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ingen webordre å hente", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                End If
                ' OK even when single orders failed, since those were reported or queued one by
                ' one.
                Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
            End If
        End If
    End Function
    ''' <summary>
    ''' Tries to send an order status now and queues it on any failure, keeping Info for the retry.
    ''' Only FailMessageToAdmin, FailMessageToCustomer and ReceivedALTALIO have queue types. Any other
    ''' status that fails to send throws.
    ''' </summary>
    Private Shared Sub SendOrQueueOrderStatus(ByVal DeltaOrderId As Integer, ByVal Info As String, ByVal Status As WebshopOrderStatus)
        ' Logging is best effort; its exceptions are dropped.
        Try
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, DeltaOrderId, 0, String.Empty, 0, 0, String.Format("Send or queue order status {0}: {1}", Status.ToString, Info), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        Catch ex As Exception
        End Try
        Dim res As WebshopFunctionResult
        ' An exception from the send is treated as a failed send, so the status falls through to
        ' queuing with the same Info.
        Try
            res = UpdateOrderStatus(DeltaOrderId, Info, Status)
        Catch ex As Exception
            res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, ex.Message)
        End Try
        If res.OperationResult <> OperationResult.OK Then
            ' The queued job replays the same status later through Updater, carrying Info in the
            ' row's info column.
            Select Case Status
                Case WebshopOrderStatus.FailMessageToAdmin
                    AddToWebShopQueue(ObjectType.FailedOrder, DeltaOrderId, Info)
                Case WebshopOrderStatus.FailMessageToCustomer
                    AddToWebShopQueue(ObjectType.FailInformCustomer, DeltaOrderId, Info)
                Case WebshopOrderStatus.ReceivedALTALIO
                    AddToWebShopQueue(ObjectType.OrderReceivedOK, DeltaOrderId, Info)
                Case Else : Throw New Exception("Wrong orderstatus. Cannot queue this: " & Status.ToString)
            End Select
        End If
    End Sub
    Private Shared Function ReportTurnover() As WebshopFunctionResult
        ' Adds two 12-month sums and reports the total to the licensing service. A SUM over no
        ' rows returns NULL, which does not convert to Decimal; the empty Catch then leaves
        ' Turnover unchanged, so that part counts as 0.
        Dim Turnover As Decimal = 0
        Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
            SqlCommand.CommandText = "select sum(grossamount) from orders inner join orderlines on orderlines.orderid=orders.orderid where ordertype=3 and linetype<2 and invoicedate>@TwelveMonthsBack"
            ' The cut-off is local Now minus 12 calendar months.
            SqlCommand.Parameters.AddWithValue("TwelveMonthsBack", Now.AddMonths(-12))
            SqlConnection.Open()
            Try
                Turnover = SqlCommand.ExecuteScalar
            Catch ex As Exception
            End Try
            Try
                SqlCommand.CommandText = "select sum(netamount) from externalreferences inner join orders on orders.externalref=externalreferences.reference inner join orderlines on orderlines.orderid=orders.orderid where ordertype=2 and referencetype=3 and orderdate>@TwelveMonthsBack"
                Turnover += SqlCommand.ExecuteScalar
            Catch ex As Exception
            End Try
            SqlConnection.Close()
        End Using
        Dim wsNoAltalio As New no.galderel.WebShop
        ' Exceptions from the report call are not caught here; in Updater they become
        ' TryAgainSoon.
        wsNoAltalio.ReportTurnover(Setup.SharedLicenceNo, Turnover)
        Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
    End Function
    Public Shared Function GetPaymentTypes(ByRef PaymentTypes As List(Of String)) As String
        ' Appends the shop's payment type names to the caller's list and returns an empty string
        ' on success or the error text. A reply without a payments array also counts as success,
        ' adding nothing.
        Dim now As DateTime = Database.GetDateTime
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim PaymentTypeList As no.obsatia.webshop.getPaymentTypesResponse
        Try
            PaymentTypeList = wsDs.getAllPaymentTypes(mObsatiaId, mPassword)
        Catch ex As Exception
            Return "getAllPaymentTypes feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")"
        End Try
        If PaymentTypeList Is Nothing OrElse PaymentTypeList.insertUpdate Is Nothing Then
            Return "getAllPaymentTypes returnerte blankt svar"
        ElseIf PaymentTypeList.insertUpdate.operationResult <> 0 Then
            If PaymentTypeList.insertUpdate.humanErrorMessage <> String.Empty Then
                Return PaymentTypeList.insertUpdate.humanErrorMessage
            ElseIf PaymentTypeList.insertUpdate.errorMessage <> String.Empty Then
                Return PaymentTypeList.insertUpdate.errorMessage
            Else
                Return "Feilet av ukjent årsak"
            End If
        Else
            If PaymentTypeList.payments IsNot Nothing Then
                For Each PaymentType As no.obsatia.webshop.paymentType In PaymentTypeList.payments
                    PaymentTypes.Add(PaymentType.name)
                Next
            End If
            Return String.Empty
        End If
    End Function
    Public Shared Function GetStatus() As WebShopStatus
        ' The last constructor argument is 1 on every failure path and 0 on success; failures
        ' carry zero counts and a message.
        Dim now As DateTime = Database.GetDateTime
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim status As no.obsatia.webshop.status
        Try
            status = wsDs.getStatus(mObsatiaId, mPassword)
        Catch ex As Exception
            Return New WebShopStatus(0, 0, 0, "Feilet av ukjent årsak", 1)
        End Try
        If status Is Nothing Then
            Return New WebShopStatus(0, 0, 0, "Feilet av ukjent årsak", 1)
        ElseIf status.operationResult <> 0 Then
            If status.message <> String.Empty Then
                Return New WebShopStatus(0, 0, 0, status.message, 1)
            Else
                Return New WebShopStatus(0, 0, 0, "Feilet av ukjent årsak", 1)
            End If
        Else
            Return New WebShopStatus(status.creditApplicants, status.onlineCustomers, status.orders, status.message, 0)
        End If
    End Function
    Public Shared Function getWelcomeMailTemplate() As WebshopEmailTemplate
        ' A failed call or a null reply both return empty texts with 1 as last argument; success
        ' returns the shop's header, message and footer with 0.
        Dim now As DateTime = Database.GetDateTime
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim welcomeTemplateResult As no.obsatia.webshop.mailTemplate
        Try
            welcomeTemplateResult = wsDs.getWelcomeMailTemplate(mObsatiaId, mPassword)
        Catch ex As Exception
            Return New WebshopEmailTemplate(String.Empty, String.Empty, String.Empty, 1)
        End Try
        If welcomeTemplateResult Is Nothing Then
            Return New WebshopEmailTemplate(String.Empty, String.Empty, String.Empty, 1)
        Else
            Return New WebshopEmailTemplate(welcomeTemplateResult.header, welcomeTemplateResult.mesage, welcomeTemplateResult.footer, 0)
        End If
    End Function
    Private Shared Function UpdateOrderStatus(ByVal DeltaOrderId As Integer, ByVal Info As String, ByVal Status As WebshopOrderStatus) As WebshopFunctionResult
        ' Sends a status change for a web order without lines, using Info as the message. A null
        ' reply is TryAgainLater; exceptions are not caught here but by the callers, Updater and
        ' SendOrQueueOrderStatus.
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim changeStatus As New no.obsatia.webshop.updateOrder
        changeStatus.deltaOrderId = DeltaOrderId
        ' The enum value is passed as the shop's status number.
        changeStatus.orderStatusId = Status
        changeStatus.message = Info
        ' Timestamp in .NET ticks from Database.GetDateTime, as in the other senders.
        changeStatus.timestamp = Database.GetDateTime.Ticks
        Dim insertUpdateResponse As no.obsatia.webshop.updateOrderResponse = wsDs.updateOrderStatus(mObsatiaId, mPassword, changeStatus)
        If insertUpdateResponse Is Nothing Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainLater, "Webshop returerte blankt svar")
        Else
            Return GetWebshopFunctionResult(insertUpdateResponse.insertUpdate)
        End If
    End Function
    Public Shared Function UpdatePackageInfo(ByVal OrderShipment As OrderShipment) As String
        ' Reports package number, tracking URL, transporter and message for a shipment; returns an
        ' empty string on success or the error text.
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim packageTrackUrl As String
        ' TrackingUrl is used as a format string with the package number as {0}; with no package
        ' number, packageTrackUrl stays Nothing.
        If OrderShipment.PackageNo <> String.Empty Then packageTrackUrl = String.Format(OrderShipment.Transporter.TrackingUrl, OrderShipment.PackageNo)
        Dim res As no.obsatia.webshop.insertUpdateResponse
        Try
            res = wsDs.updatePackageInfo(mObsatiaId, mPassword, OrderShipment.PackageNo, packageTrackUrl, OrderShipment.Transporter.Name, OrderShipment.Message, OrderShipment.ID, True)
        Catch ex As Exception
            Return "updatePackageInfo feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")"
        End Try
        If res Is Nothing Then
            Return "updatePackageInfo returnerte blankt svar"
        ElseIf res.operationResult <> 0 Then
            If res.humanErrorMessage <> String.Empty Then
                Return res.humanErrorMessage
            ElseIf res.errorMessage <> String.Empty Then
                Return res.errorMessage
            Else
                Return "Feilet i webshop (updatePackageInfo unknown). Ta kontakt med webshopleverandør"
            End If
        Else
            Return String.Empty
        End If
    End Function
    Public Shared Function CreditOrder(ByRef OrderShipment As OrderShipment, ByVal ExtraAmount As Decimal) As String
        ' Reports returned goods to the shop as negative quantities against the original web order
        ' lines, then fills the shipment from the reply: negated amount, transaction ref, payment
        ' type, freight and extra-cost counts, and gift-card corrections. Returns an empty string
        ' on success or the error text.
        Dim CancelledAmount As Decimal
        Dim OrderLines As New List(Of no.obsatia.webshop.orderLineUpdate)
        For Each OrderShipmentLine As OrderShipmentLine In OrderShipment.OrderShipmentLines
            If OrderShipmentLine.Count <> 0 Then
                Dim orderLine As New no.obsatia.webshop.orderLineUpdate
                ' ExternalRef holds the web order-line ID, or -10 and -11 for freight and extra
                ' cost; it is converted implicitly to the numeric field.
                orderLine.orderLineId = OrderShipmentLine.OrderLine.ExternalRef
                orderLine.amount = -OrderShipmentLine.Count
                orderLine.qty = -OrderShipmentLine.Count
                orderLine.qtySpecified = True
                If OrderShipmentLine.SerialNumbers.Count > 0 Then
                    Dim SerienrList As New List(Of String)
                    For Each SerialNumber As SerialNumber In OrderShipmentLine.SerialNumbers
                        SerienrList.Add(SerialNumber.lv)
                    Next
                    orderLine.info = "Serienr: " & Join(SerienrList.ToArray, ", ")
                End If
                OrderLines.Add(orderLine)
                ' Only real web lines (positive IDs) count toward CancelledAmount; the freight and
                ' extra-cost tags are left out. Each subtracts count times unit value: returning 1
                ' of a 2-unit line worth 200 adds -100.
                If orderLine.orderLineId > 0 Then
                    CancelledAmount -= OrderShipmentLine.Count * (OrderShipmentLine.OrderLine.Amount / OrderShipmentLine.OrderLine.Count)
                End If
            End If
        Next
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim creditOrderResponse As no.obsatia.webshop.updateOrderResponse
        Try
            ' The extra-amount flag is set only for a positive ExtraAmount.
            creditOrderResponse = wsDs.creditOrder(mObsatiaId, mPassword, OrderShipment.Order.ExternalRef, True, OrderLines.ToArray, ExtraAmount, If(ExtraAmount > 0, True, False), OrderShipment.Message)
        Catch ex As Exception
            Return "creditOrder feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")"
        End Try
        If creditOrderResponse Is Nothing OrElse creditOrderResponse.insertUpdate Is Nothing Then
            Return "creditOrder returnerte blankt svar"
        ElseIf creditOrderResponse.insertUpdate.operationResult <> 0 Then
            If creditOrderResponse.insertUpdate.humanErrorMessage <> String.Empty Then
                Return creditOrderResponse.insertUpdate.humanErrorMessage
            ElseIf creditOrderResponse.insertUpdate.errorMessage <> String.Empty Then
                Return creditOrderResponse.insertUpdate.errorMessage
            Else
                Return "Feilet i webshop (creditOrder unknown). Ta kontakt med webshopleverandør"
            End If
        Else
            ' The credited amount from the shop is stored negated on the shipment.
            OrderShipment.Amount = -creditOrderResponse.amount
            If creditOrderResponse.authorzationId IsNot Nothing Then OrderShipment.TransactionRef = creditOrderResponse.authorzationId
            If String.IsNullOrWhiteSpace(creditOrderResponse.paymentMethod) Then
                creditOrderResponse.paymentMethod = "*Ikke angitt*"
            Else
                creditOrderResponse.paymentMethod = creditOrderResponse.paymentMethod.Trim
            End If
            If Not OrderShipment.WebPaymentType.Fetch("Name='" & creditOrderResponse.paymentMethod.Replace("'", "''") & "'") Then
                OrderShipment.WebPaymentType.Name = creditOrderResponse.paymentMethod
                OrderShipment.WebPaymentType.AcceptChanges()
            End If
            If creditOrderResponse.freightCost <> 0 Then
                For Each OrderShipmentLine As OrderShipmentLine In OrderShipment.OrderShipmentLines
                    If CDbl(OrderShipmentLine.OrderLine.ExternalRef) = -10 Then
                        ' Freight share with its sign forced negative: credited freight 50 on a
                        ' line worth 100 gives 0.5, set as -0.5; a quotient already negative is
                        ' kept.
                        Dim freightCount As Decimal = creditOrderResponse.freightCost / OrderShipmentLine.OrderLine.Amount
                        If freightCount > 0 Then freightCount = -freightCount
                        OrderShipmentLine.SetCount(freightCount)
                    End If
                Next
            End If
            If creditOrderResponse.extraCost <> 0 Then
                For Each OrderShipmentLine As OrderShipmentLine In OrderShipment.OrderShipmentLines
                    If CDbl(OrderShipmentLine.OrderLine.ExternalRef) = -11 Then
                        Dim ExtraCostCount As Decimal = creditOrderResponse.extraCost / OrderShipmentLine.OrderLine.Amount
                        If ExtraCostCount > 0 Then ExtraCostCount = -ExtraCostCount
                        OrderShipmentLine.SetCount(ExtraCostCount)
                    End If
                Next
            End If

            ' Gap between the value of returned lines and what the shop credited for goods, i.e.
            ' its amount minus freight and extra cost. With CancelledAmount -100 and an amount of
            ' -150 with no freight or extra cost, the gap is -100 - (-150) = 50; a positive gap is
            ' covered by reversing delivered centralized gift-card lines until it reaches 0.
            Dim OModifiedGiftCardAmount As Decimal = CancelledAmount - (creditOrderResponse.amount - creditOrderResponse.freightCost - creditOrderResponse.extraCost)
            If OModifiedGiftCardAmount > 0 Then
                For Each OOrderLine As OrderLine In OrderShipment.Order.OrderLines
                    If OOrderLine.Article.ID = Setup.SharedCentralizedGiftCardId AndAlso OOrderLine.Count < 0 AndAlso OOrderLine.Delivered < 0 Then
                        ' Value already delivered on the gift-card line, Delivered times unit
                        ' value: Count -1, Amount -300 and Delivered -1 give -1 × 300 = -300.
                        Dim DeliveredAmount As Decimal = OOrderLine.Delivered * (OOrderLine.Amount / OOrderLine.Count)
                        ' If the gap exceeds the line's delivered value, the whole delivery is
                        ' reversed and the gap shrinks by it, e.g. 350 + (-300) leaves 50.
                        ' Otherwise only part is reversed: 50 / -300 ≈ -0.167 becomes a count of
                        ' 0.167, and the gap is closed.
                        If OModifiedGiftCardAmount + DeliveredAmount > 0 Then
                            Dim ReverseOOrderLine As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                            ReverseOOrderLine.OrderLine.ID = OOrderLine.ID
                            ReverseOOrderLine.SetCount(-OOrderLine.Delivered)
                            OModifiedGiftCardAmount += DeliveredAmount
                            Try
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, OrderShipment.Order.ExternalRef, 0, String.Empty, 0, 0, String.Format("Fjernet gavekort bruk for {0}", DeliveredAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                            Catch ex As Exception
                            End Try
                        Else
                            Dim ReverseOOrderLine As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                            ReverseOOrderLine.OrderLine.ID = OOrderLine.ID
                            Dim ReverseCount As Decimal = OModifiedGiftCardAmount / OOrderLine.Amount
                            ReverseOOrderLine.SetCount(-ReverseCount)
                            Try
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, OrderShipment.Order.ExternalRef, 0, String.Empty, 0, 0, String.Format("Fjernet gavekort bruk for {0}", OModifiedGiftCardAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                            Catch ex As Exception
                            End Try
                            OModifiedGiftCardAmount = 0
                        End If
                    End If
                    If OModifiedGiftCardAmount <= 0 Then
                        Exit For
                    End If
                Next
                ' Any part of the gap left after all gift-card lines is only logged.
                If OModifiedGiftCardAmount > 0 Then
                    Try
                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, OrderShipment.Order.ExternalRef, 0, String.Empty, 0, 0, String.Format("Kreditert ordren men {0} manglet som beløp for varer i retur fra nettbutikk", OModifiedGiftCardAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return String.Empty
        End If
    End Function
    Public Shared Function UpdateOrderStatus(ByRef OrderShipment As OrderShipment, ByVal CancelRest As Boolean) As String
        ' Reports a shipment to the shop and, on success, copies amount, transaction ref and
        ' payment type onto it and adds freight, extra-cost and gift-card shipment lines.
        ' CancelRest sends status 3, otherwise 5. Every failure, exceptions included, comes back
        ' as a readable text and success as an empty string, so callers test with
        ' String.IsNullOrWhiteSpace.
        Dim OrderTime As DateTime = Database.GetDateTime
        Dim CancelledAmount As Decimal = 0
        Dim OrderLines As New List(Of no.obsatia.webshop.orderLineUpdate)
        For Each OrderShipmentLine As OrderShipmentLine In OrderShipment.OrderShipmentLines
            If OrderShipmentLine.Count <> 0 Then
                Dim orderLine As New no.obsatia.webshop.orderLineUpdate
                orderLine.orderLineId = OrderShipmentLine.OrderLine.ExternalRef
                orderLine.amount = OrderShipmentLine.Count
                orderLine.qty = OrderShipmentLine.Count
                orderLine.qtySpecified = True
                If OrderShipmentLine.SerialNumbers.Count > 0 Then
                    Dim SerienrList As New List(Of String)
                    For Each SerialNumber As SerialNumber In OrderShipmentLine.SerialNumbers
                        SerienrList.Add(SerialNumber.lv)
                    Next
                    orderLine.info = "Serienr: " & Join(SerienrList.ToArray, ", ")
                End If
                ' For centralized gift-card lines the stored gift card number is appended to info,
                ' on a new line if info already has text not ending in CRLF; an empty info gets
                ' the gift-card text alone.
                If OrderShipmentLine.OrderLine.Article.ID = Setup.SharedCentralizedGiftCardId Then
                    Dim refValue As String = ExternalReferences.GetReference(ReferenceType.CentralizedGiftCardNo, OrderShipmentLine.OrderLine.ID)
                    If Not String.IsNullOrWhiteSpace(refValue) Then
                        If Not String.IsNullOrWhiteSpace(orderLine.info) AndAlso Not orderLine.info.EndsWith(vbCrLf) Then
                            orderLine.info &= vbCrLf
                        End If
                        orderLine.info &= String.Format("Gavekortnummer: {0}", refValue)
                    End If
                End If
                OrderLines.Add(orderLine)
                ' Here CancelledAmount sums the value of the shipped lines, count times unit
                ' value: shipping 2 of a 4-unit line worth 400 adds 200.
                CancelledAmount += OrderShipmentLine.Count * (OrderShipmentLine.OrderLine.Amount / OrderShipmentLine.OrderLine.Count)
            End If
        Next
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim changeStatus As New no.obsatia.webshop.updateOrder
        changeStatus.deltaOrderId = OrderShipment.Order.ExternalRef
        ' CancelRest picks status 3, otherwise status 5 is sent.
        changeStatus.orderStatusId = If(CancelRest, 3, 5)
        changeStatus.packageNo = OrderShipment.PackageNo
        If OrderShipment.PackageNo <> String.Empty Then
            changeStatus.packtrackURL = String.Format(OrderShipment.Transporter.TrackingUrl, OrderShipment.PackageNo)
        End If
        changeStatus.message = OrderShipment.Message
        changeStatus.sendId = OrderShipment.ID
        changeStatus.transporterName = OrderShipment.Transporter.Name
        ' OrderTime was read from the database clock before the lines were built, so all parts
        ' share one timestamp.
        changeStatus.timestamp = OrderTime.Ticks
        changeStatus.orderLines = OrderLines.ToArray
        Dim statusResponse As no.obsatia.webshop.updateOrderResponse
        Try
            ' Each exception type maps to its own message; none of them is rethrown.
            statusResponse = wsDs.updateOrderStatus(mObsatiaId, mPassword, changeStatus)
        Catch ex As SoapException
            Return String.Format("UpdateOrderStatus sent til webshop men webshop returnerte en soap feilmelding ({0}). Ta kontakt med webshopleverandør", ex.Message)
        Catch ex As Net.WebException
            Return String.Format("UpdateOrderStatus kunne ikke sendes til webshop pga nettverksproblem ({0}).", ex.Message)
        Catch ex As InvalidOperationException
            Return String.Format("UpdateOrderStatus sent til webshop men feilet der ({0}). Ta kontakt med webshopleverandør", ex.Message)
        Catch ex As Exception
            Return String.Format("UpdateOrderStatus kunne ikke sendes grunnet en ukjent feil ({0}).", ex.Message)
        End Try
        If statusResponse Is Nothing OrElse statusResponse.insertUpdate Is Nothing Then
            Return "UpdateOrderStatus sent til webshop, men 'return' objektet var null. Ta kontakt med webshopleverandør"
        ElseIf statusResponse.insertUpdate.operationResult <> 0 Then
            If statusResponse.insertUpdate.humanErrorMessage <> String.Empty Then
                Return statusResponse.insertUpdate.humanErrorMessage
            ElseIf statusResponse.insertUpdate.errorMessage <> String.Empty Then
                Return statusResponse.insertUpdate.errorMessage
            Else
                Return "UpdateOrderStatus returnerte at den feilet, men uten noen melding on hvorfor. Ta kontakt med webshopleverandør"
            End If
        Else
            ' On success the shop's captured amount and references become the shipment's payment
            ' data.
            OrderShipment.Amount = statusResponse.amount
            If statusResponse.authorzationId IsNot Nothing Then OrderShipment.TransactionRef = statusResponse.authorzationId
            If String.IsNullOrWhiteSpace(statusResponse.paymentMethod) Then
                statusResponse.paymentMethod = "*Ikke angitt*"
            Else
                statusResponse.paymentMethod = statusResponse.paymentMethod.Trim
            End If
            If Not OrderShipment.WebPaymentType.Fetch("Name='" & statusResponse.paymentMethod.Replace("'", "''") & "'") Then
                OrderShipment.WebPaymentType.Name = statusResponse.paymentMethod
                OrderShipment.WebPaymentType.AcceptChanges()
            End If
            If statusResponse.freightCost <> 0 Then
                For Each line As OrderLine In OrderShipment.Order.OrderLines
                    If line.Article.ID = mFreightArticleId AndAlso CDbl(line.ExternalRef) = -10 Then
                        Dim osFreightLine As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                        osFreightLine.OrderLine.ID = line.ID
                        Dim freightCount As Decimal = statusResponse.freightCost / line.Amount
                        ' Same freight ratio and limits as in GetOrders: 50 / 100 gives 0.5, 150 /
                        ' 100 or 0 gives 1.
                        If freightCount > 1 OrElse freightCount = 0 Then freightCount = 1
                        osFreightLine.SetCount(freightCount)
                    End If
                Next
            End If
            If statusResponse.extraCost <> 0 Then
                For Each line As OrderLine In OrderShipment.Order.OrderLines
                    If line.Article.ID = mExtraCostArticleId AndAlso CDbl(line.ExternalRef) = -11 Then
                        Dim osExtraCostLine As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                        osExtraCostLine.OrderLine.ID = line.ID
                        Dim extraCostCount As Decimal = statusResponse.extraCost / line.Amount
                        If extraCostCount > 1 OrElse extraCostCount = 0 Then extraCostCount = 1
                        osExtraCostLine.SetCount(extraCostCount)
                    End If
                Next
            End If
            ' Gap between the shipped value and what the shop charged for goods. Shipped 200,
            ' amount 150, freight 50 and extra 0 give 200 - (150 - 50) = 100, which is then
            ' covered from centralized gift-card lines that still have undelivered negative
            ' quantity.
            Dim ModifiedGiftCardAmount As Decimal = CancelledAmount - (statusResponse.amount - statusResponse.freightCost - statusResponse.extraCost)
            If ModifiedGiftCardAmount > 0 Then
                For Each OrderLine As OrderLine In OrderShipment.Order.OrderLines
                    If OrderLine.Article.ID = Setup.SharedCentralizedGiftCardId AndAlso OrderLine.Count < 0 AndAlso OrderLine.Delivered > OrderLine.Count Then
                        ' Undelivered part of a gift-card line: Count -1 and Delivered 0 give
                        ' ReturnedCount -1, and with Amount -300 a ReturnedAmount of -1 × 300 =
                        ' -300. A gap of 100 plus -300 is not above 0, so the else branch delivers
                        ' 100 / -300 ≈ -0.333 and closes the gap; a line worth -50 would be
                        ' delivered in full, leaving 50 for the next line.
                        Dim ReturnedCount As Decimal = OrderLine.Count - OrderLine.Delivered
                        Dim ReturnedAmount As Decimal = ReturnedCount * (OrderLine.Amount / OrderLine.Count)
                        If ModifiedGiftCardAmount + ReturnedAmount > 0 Then
                            Dim AddReturnedOrderLine As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                            AddReturnedOrderLine.OrderLine.ID = OrderLine.ID
                            AddReturnedOrderLine.SetCount(OrderLine.Count - OrderLine.Delivered)
                            ModifiedGiftCardAmount += ReturnedAmount
                            Try
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, changeStatus.deltaOrderId, 0, String.Empty, 0, 0, String.Format("Benyttet gavekort som betaling for {0}", ReturnedAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                            Catch ex As Exception
                            End Try
                        Else

                            Dim AddReturnedOrderLine As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                            AddReturnedOrderLine.OrderLine.ID = OrderLine.ID
                            Dim ReturnedQty As Decimal = ModifiedGiftCardAmount / OrderLine.Amount
                            AddReturnedOrderLine.SetCount(ReturnedQty)
                            Try
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, changeStatus.deltaOrderId, 0, String.Empty, 0, 0, String.Format("Benyttet gavekort som betaling for {0}", ModifiedGiftCardAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                            Catch ex As Exception
                            End Try
                            ModifiedGiftCardAmount = 0
                        End If
                    End If
                    If ModifiedGiftCardAmount <= 0 Then
                        Exit For
                    End If
                Next
                ' A gap left after all gift-card lines is only logged; the shipment is still
                ' returned as a success.
                If ModifiedGiftCardAmount > 0 Then
                    Try
                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, changeStatus.deltaOrderId, 0, String.Empty, 0, 0, String.Format("Levert ordren men {0} manglet som betaling for varer i retur fra nettbutikk", ModifiedGiftCardAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return String.Empty
        End If
    End Function
    Private Shared Function UpdateStockCount(ByVal Id As Integer) As WebshopFunctionResult
        ' Sends the article's available stock with per-warehouse detail and next purchase info,
        ' then for size/colour articles one call per size/colour reusing the same Stock object.
        ' The first failing call ends the job with its result; a missing article counts as OK.
        Dim Article As New Article(Id)
        If Article.ID > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim res As WebshopFunctionResult
            Dim Stock As New no.obsatia.webshop.updateStock
            Stock.articleId = Article.ID
            ' Decimal.Floor rounds down: 3.7 becomes 3 and -0.5 becomes -1.
            Stock.count = Decimal.Floor(Article.AvailableStock)
            Stock.timestamp = Database.GetDateTime.Ticks
            Dim nextPurchaseInfo As NextPurchaseInfo = Article.GetNextPurchaseInfo(0)
            Stock.expectedDeliveryAmount = nextPurchaseInfo.Count
            Stock.expectedDeliveryAmountSpecified = True
            Stock.expectedDeliveryDate = nextPurchaseInfo.DateTime
            Stock.expectedDeliveryDateSpecified = True
            Stock.confirmedDelivery = nextPurchaseInfo.Confirmed
            Dim StockDetailList As PELLANOR.SmartList(Of StockDetail) = Article.StockDetail
            Dim LocationStockDetailList As New Dictionary(Of Integer, no.obsatia.webshop.stockDetail)
            For Each StockDetail As StockDetail In StockDetailList
                ' Details are merged per location: the first detail for a location sets a floored
                ' count, and later details for the same location add their AvailableStock to it.
                If LocationStockDetailList.ContainsKey(StockDetail.mLocationID) Then
                    LocationStockDetailList(StockDetail.mLocationID).count += StockDetail.AvailableStock
                Else
                    Dim newStockDetail As New no.obsatia.webshop.stockDetail
                    newStockDetail.warehouseId = StockDetail.mLocationID
                    newStockDetail.count = Decimal.Floor(StockDetail.AvailableStock)
                    LocationStockDetailList.Add(StockDetail.mLocationID, newStockDetail)
                End If
            Next
            ' An upper bound of Count - 1 gives exactly Count elements; with no details the bound
            ' is -1 and the array is empty.
            Dim siStockDetailArray(LocationStockDetailList.Count - 1) As no.obsatia.webshop.stockDetail
            LocationStockDetailList.Values.CopyTo(siStockDetailArray, 0)
            Stock.stockDetails = siStockDetailArray
            res = GetWebshopFunctionResult(wsDs.updateStockCount(mObsatiaId, mPassword, Stock))
            If res.OperationResult <> OperationResult.OK Then
                Return res
            End If
            If Article.UseSizeColor Then
                For Each SizeColor As SizeColor In Article.SizeColors
                    ' sizeColorId stays set on the reused Stock object, so each call after the
                    ' article-level one identifies one size/colour with only that size/colour's
                    ' warehouse details.
                    Stock.sizeColorId = SizeColor.ID
                    Stock.count = Decimal.Floor(SizeColor.AvailableStock)
                    nextPurchaseInfo = Article.GetNextPurchaseInfo(SizeColor.ID)
                    Stock.expectedDeliveryAmount = nextPurchaseInfo.Count
                    Stock.expectedDeliveryAmountSpecified = True
                    Stock.expectedDeliveryDate = nextPurchaseInfo.DateTime
                    Stock.expectedDeliveryDateSpecified = True
                    Stock.confirmedDelivery = nextPurchaseInfo.Confirmed
                    Dim csStockDetailList As New List(Of no.obsatia.webshop.stockDetail)
                    For Each StockDetail As StockDetail In StockDetailList
                        If StockDetail.mSizeColorID = SizeColor.ID Then
                            Dim newStockDetail As New no.obsatia.webshop.stockDetail
                            newStockDetail.warehouseId = StockDetail.mLocationID
                            newStockDetail.count = Decimal.Floor(StockDetail.AvailableStock)
                            csStockDetailList.Add(newStockDetail)
                        End If
                    Next
                    Stock.stockDetails = csStockDetailList.ToArray
                    res = GetWebshopFunctionResult(wsDs.updateStockCount(mObsatiaId, mPassword, Stock))
                    If res.OperationResult <> OperationResult.OK Then
                        Return res
                    End If
                Next
            End If
        End If
        Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
    End Function
    Private Shared Function DeleteArticle(ByVal Id As Integer) As WebshopFunctionResult
        ' Sends the removal by ID without loading the local article, which is usually gone
        ' already; the proxy member removeAricle is used as it stands.
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Return GetWebshopFunctionResult(wsDs.removeAricle(mObsatiaId, mPassword, Id, True))
    End Function
    Private Shared Function UpdateSize(ByVal Id As Integer) As WebshopFunctionResult
        ' A record that no longer loads (ID 0) counts as OK, so its queue row is deleted rather
        ' than retried; colours, manufacturers, product lines and groups below follow the same
        ' rule.
        Dim Size As New Size(Id)
        If Size.ID > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim SizeToSend As New no.obsatia.webshop.size
            SizeToSend.sizeId = Size.ID
            SizeToSend.name = Size.Name
            SizeToSend.timestamp = Database.GetDateTime.Ticks
            Return GetWebshopFunctionResult(wsDs.sendSize(mObsatiaId, mPassword, SizeToSend))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function UpdateColor(ByVal Id As Integer) As WebshopFunctionResult
        Dim Color As New ALTALIOColor(Id)
        If Color.ID > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim ColorToSend As New no.obsatia.webshop.color
            ColorToSend.colorId = Color.ID
            ColorToSend.code = Color.Code
            ColorToSend.name = Color.Name
            ColorToSend.timestamp = Database.GetDateTime.Ticks
            Return GetWebshopFunctionResult(wsDs.sendColor(mObsatiaId, mPassword, ColorToSend))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function UpdateManufacturer(ByVal Id As Integer) As WebshopFunctionResult
        Dim Manufacturer As New Manufacturer(Id)
        If Manufacturer.ID > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim ManufacturerToSend As New no.obsatia.webshop.manufacturer
            ManufacturerToSend.manufacturerId = Manufacturer.ID
            ManufacturerToSend.name = Manufacturer.Name
            ManufacturerToSend.timestamp = Database.GetDateTime.Ticks
            Return GetWebshopFunctionResult(wsDs.sendManufacturer(mObsatiaId, mPassword, ManufacturerToSend))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function UpdateProductLine(ByVal Id As Integer) As WebshopFunctionResult
        Dim ProductLine As New ProductLine(Id)
        If ProductLine.ID > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim ProductLineToSend As New no.obsatia.webshop.productLine
            ProductLineToSend.id = ProductLine.ID
            ProductLineToSend.idSpecified = True
            ProductLineToSend.number = ProductLine.ProductLineNo
            ProductLineToSend.numberSpecified = True
            ProductLineToSend.name = ProductLine.Name
            Return GetWebshopFunctionResult(wsDs.sendProductLine(mObsatiaId, mPassword, ProductLineToSend))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function UpdateGroup1(ByVal Id As Integer) As WebshopFunctionResult
        ' Level-1 group data comes from WebArticleGroup1 or MainGroup, following
        ' mUseWebArticleGroups; ordinary groups have no description and send their group number as
        ' sort order. Both arcileGroupId and articleGroupId get the same ID.
        Dim GroupId As Integer, GroupName As String, GroupDescription As String, SortOrder As Integer
        If mUseWebArticleGroups Then
            Dim WebArticleGroup1 As New WebArticleGroup1(Id)
            GroupId = WebArticleGroup1.ID
            GroupName = WebArticleGroup1.Name
            GroupDescription = WebArticleGroup1.Description
            SortOrder = WebArticleGroup1.SortOrder
        Else
            Dim MainGroup As New MainGroup(Id)
            GroupId = MainGroup.ID
            GroupName = MainGroup.Name
            GroupDescription = Nothing
            SortOrder = MainGroup.MainGroupNo
        End If
        If GroupId > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim GrpToSend As New no.obsatia.webshop.articleGroup
            GrpToSend.arcileGroupId = GroupId
            GrpToSend.articleGroupId = GroupId
            GrpToSend.groupNumber = 1
            GrpToSend.name = GroupName
            GrpToSend.description = GroupDescription
            GrpToSend.sortOrder = SortOrder
            GrpToSend.sortOrderSpecified = True
            GrpToSend.timestamp = Database.GetDateTime.Ticks
            Return GetWebshopFunctionResult(wsDs.sendArticleGroup(mObsatiaId, mPassword, GrpToSend))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function UpdateGroup2(ByVal Id As Integer) As WebshopFunctionResult
        ' Same as UpdateGroup1 for level 2, reading WebArticleGroup2 or ArticleGroup2.
        Dim GroupId As Integer, GroupName As String, GroupDescription As String, SortOrder As Integer
        If mUseWebArticleGroups Then
            Dim WebArticleGroup2 As New WebArticleGroup2(Id)
            GroupId = WebArticleGroup2.ID
            GroupName = WebArticleGroup2.Name
            GroupDescription = WebArticleGroup2.Description
            SortOrder = WebArticleGroup2.SortOrder
        Else
            Dim ArticleGroup2 As New ArticleGroup2(Id)
            GroupId = ArticleGroup2.ID
            GroupName = ArticleGroup2.Name
            GroupDescription = Nothing
            SortOrder = ArticleGroup2.ArticleGroup2No
        End If
        If GroupId > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim GrpToSend As New no.obsatia.webshop.articleGroup
            GrpToSend.arcileGroupId = GroupId
            GrpToSend.articleGroupId = GroupId
            GrpToSend.groupNumber = 2
            GrpToSend.name = GroupName
            GrpToSend.description = GroupDescription
            GrpToSend.sortOrder = SortOrder
            GrpToSend.sortOrderSpecified = True
            GrpToSend.timestamp = Database.GetDateTime.Ticks
            Return GetWebshopFunctionResult(wsDs.sendArticleGroup(mObsatiaId, mPassword, GrpToSend))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function UpdateGroup3(ByVal Id As Integer) As WebshopFunctionResult
        ' Same as UpdateGroup1 for level 3, reading WebArticleGroup3 or ArticleGroup3.
        Dim GroupId As Integer, GroupName As String, GroupDescription As String, SortOrder As Integer
        If mUseWebArticleGroups Then
            Dim WebArticleGroup3 As New WebArticleGroup3(Id)
            GroupId = WebArticleGroup3.ID
            GroupName = WebArticleGroup3.Name
            GroupDescription = WebArticleGroup3.Description
            SortOrder = WebArticleGroup3.SortOrder
        Else
            Dim ArticleGroup3 As New ArticleGroup3(Id)
            GroupId = ArticleGroup3.ID
            GroupName = ArticleGroup3.Name
            GroupDescription = Nothing
            SortOrder = ArticleGroup3.ArticleGroup3No
        End If
        If GroupId > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim GrpToSend As New no.obsatia.webshop.articleGroup
            GrpToSend.arcileGroupId = GroupId
            GrpToSend.articleGroupId = GroupId
            GrpToSend.groupNumber = 3
            GrpToSend.name = GroupName
            GrpToSend.description = GroupDescription
            GrpToSend.sortOrder = SortOrder
            GrpToSend.sortOrderSpecified = True
            GrpToSend.timestamp = Database.GetDateTime.Ticks
            Return GetWebshopFunctionResult(wsDs.sendArticleGroup(mObsatiaId, mPassword, GrpToSend))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function SendArticle(ByVal Id As Integer) As WebshopFunctionResult
        ' Builds the full article record (groups, manufacturer, product line, EANs, size/colour
        ' variants with stock, alternatives, VAT, ten price levels, shipping data and dimensions)
        ' and sends it in one call. All embedded timestamps share one database time; a missing
        ' article counts as OK.
        Dim now As DateTime = Database.GetDateTime
        Dim Article As New Article(Id)
        If Article.ID > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim art As New no.obsatia.webshop.article
            art.timestamp = now.Ticks
            ' Milliseconds between the offer date and mObsaTiaZeroTime: ticks difference divided
            ' by 10000.
            art.discountFrom = (Article.StartOfferPrice.Ticks - mObsaTiaZeroTime.Ticks) / 10000
            art.discountFromSpecified = True
            art.discountTo = (Article.StopOfferPrice.Ticks - mObsaTiaZeroTime.Ticks) / 10000
            art.discountToSpecified = True
            art.discount = Article.OfferPriceWithVat
            art.discountSpecified = True
            art.weight = Article.Weight
            art.weightSpecified = True
            art.volume = Article.Volume
            art.volumeSpecified = True
            art.info1 = Tools.RemoveIllegalXMLCharacters(Article.Info1)
            art.info2 = Tools.RemoveIllegalXMLCharacters(Article.Info2)
            art.info3 = Tools.RemoveIllegalXMLCharacters(Article.Info3)
            art.articleId = Article.ID
            art.articleGroup = New no.obsatia.webshop.articleGroup
            art.articleGroup.groupNumber = 1
            ' Each of the three group levels is filled from the web groups or the ordinary groups,
            ' the same choice UpdateGroup1–3 make, so the shop sees matching group IDs.
            If mUseWebArticleGroups Then
                art.articleGroup.arcileGroupId = Article.WebArticleGroup1.ID
                art.articleGroup.articleGroupId = Article.WebArticleGroup1.ID
                art.articleGroup.name = Article.WebArticleGroup1.Name
                art.articleGroup.description = Tools.RemoveIllegalXMLCharacters(Article.WebArticleGroup1.Description)
                art.articleGroup.sortOrder = Article.WebArticleGroup1.SortOrder
            Else
                art.articleGroup.arcileGroupId = Article.MainGroup.ID
                art.articleGroup.articleGroupId = Article.MainGroup.ID
                art.articleGroup.name = Article.MainGroup.Name
                art.articleGroup.sortOrder = Article.MainGroup.MainGroupNo
            End If
            art.articleGroup.sortOrderSpecified = True
            art.articleGroup.timestamp = now.Ticks
            art.articleGroup2 = New no.obsatia.webshop.articleGroup
            art.articleGroup2.groupNumber = 2
            If mUseWebArticleGroups Then
                art.articleGroup2.arcileGroupId = Article.WebArticleGroup2.ID
                art.articleGroup2.articleGroupId = Article.WebArticleGroup2.ID
                art.articleGroup2.name = Article.WebArticleGroup2.Name
                art.articleGroup2.description = Tools.RemoveIllegalXMLCharacters(Article.WebArticleGroup2.Description)
                art.articleGroup2.sortOrder = Article.WebArticleGroup2.SortOrder
            Else
                art.articleGroup2.arcileGroupId = Article.ArticleGroup2.ID
                art.articleGroup2.articleGroupId = Article.ArticleGroup2.ID
                art.articleGroup2.name = Article.ArticleGroup2.Name
                art.articleGroup2.sortOrder = Article.ArticleGroup2.ArticleGroup2No
            End If
            art.articleGroup2.sortOrderSpecified = True
            art.articleGroup2.timestamp = now.Ticks
            art.articleGroup3 = New no.obsatia.webshop.articleGroup
            art.articleGroup3.groupNumber = 3
            If mUseWebArticleGroups Then
                art.articleGroup3.arcileGroupId = Article.WebArticleGroup3.ID
                art.articleGroup3.articleGroupId = Article.WebArticleGroup3.ID
                art.articleGroup3.name = Article.WebArticleGroup3.Name
                art.articleGroup3.description = Tools.RemoveIllegalXMLCharacters(Article.WebArticleGroup3.Description)
                art.articleGroup3.sortOrder = Article.WebArticleGroup3.SortOrder
            Else
                art.articleGroup3.arcileGroupId = Article.ArticleGroup3.ID
                art.articleGroup3.articleGroupId = Article.ArticleGroup3.ID
                art.articleGroup3.name = Article.ArticleGroup3.Name
                art.articleGroup3.sortOrder = Article.ArticleGroup3.ArticleGroup3No
            End If
            art.articleGroup3.sortOrderSpecified = True
            art.articleGroup3.timestamp = now.Ticks
            ' externalGroupId and externalGroupId2 carry the ordinary main group and second group
            ' IDs, whichever group mode is active.
            art.externalGroupId = Article.MainGroup.ID
            art.externalGroupIdSpecified = True
            art.externalGroupId2 = Article.ArticleGroup2.ID
            art.externalGroupId2Specified = True
            art.articleNo = Article.ArticleNo
            art.articleStatus = Article.Status
            art.description = Tools.RemoveIllegalXMLCharacters(Article.Description)
            art.externalLink = Article.ExternalLink
            art.manufacturer = New no.obsatia.webshop.manufacturer
            art.manufacturer.manufacturerId = Article.Manufacturer.ID
            art.manufacturer.name = Article.Manufacturer.Name
            art.manufacturer.timestamp = now.Ticks
            art.manufacturerArticleNo = Article.ProducerArticleNo
            art.productLine = New no.obsatia.webshop.productLine
            art.productLine.id = Article.ProductLine.ID
            art.productLine.idSpecified = True
            art.productLine.name = Article.ProductLine.Name
            art.productLine.number = Article.ProductLine.ProductLineNo
            art.productLine.numberSpecified = True
            art.name = Tools.RemoveIllegalXMLCharacters(Article.Name)
            ' EAN numbers are sent only when the article has any; otherwise eans is left unset.
            If Article.EanNos.Count > 0 Then
                Dim eans As New List(Of String)
                For Each eanNo As EanNo In Article.EanNos
                    eans.Add(eanNo.lu)
                Next
                art.eans = eans.ToArray
            End If
            art.subtitle = Tools.RemoveIllegalXMLCharacters(Article.Name2)
            ' A WebShopPrice of 0 means no separate web price, so the ordinary sales price is
            ' sent; storePrice carries the sales price in both cases.
            art.salesPrice = If(Article.WebShopPrice = 0, Article.SalesPrice, Article.WebShopPrice)
            art.storePrice = Article.SalesPrice
            art.sizeColorInUse = Article.UseSizeColor
            art.articleWebAction = Article.WebPurchaseType
            art.articleWebActionSpecified = True
            art.hideWhenOutOfStock = Article.HideWebIfEmpty
            art.hideWhenOutOfStockSpecified = True
            Dim StockDetailList As PELLANOR.SmartList(Of StockDetail) = Article.StockDetail
            ' Size/colour articles send per-variant stock and warehouse details inside sizeColors;
            ' other articles send warehouse details at article level.
            If Article.UseSizeColor Then
                Dim csArr As New List(Of no.obsatia.webshop.sizeColor)
                For Each sc As SizeColor In Article.SizeColors
                    Dim cs As New no.obsatia.webshop.sizeColor
                    cs.color = New no.obsatia.webshop.color
                    cs.color.colorId = sc.Color.ID
                    cs.color.code = sc.Color.Code
                    cs.color.name = sc.Color.Name
                    cs.color.timestamp = now.Ticks
                    cs.size = New no.obsatia.webshop.size
                    cs.size.sizeId = sc.Size.ID
                    cs.size.name = sc.Size.Name
                    cs.size.timestamp = now.Ticks
                    cs.sizeColorId = sc.ID
                    ' A discontinued size/colour is sent as not in use.
                    cs.sizeColorInUse = Not sc.Discontinued
                    cs.stockCount = sc.AvailableStock
                    cs.info = sc.SizeInfo
                    cs.timestamp = now.Ticks
                    If sc.EanNos.Count > 0 Then
                        ' Declared As Object, so Add and ToArray are late-bound calls on the
                        ' List(Of String).
                        Dim eans As Object = New List(Of String)
                        For Each eanNo As EanNo In sc.EanNos
                            eans.Add(eanNo.lu)
                        Next
                        cs.eans = eans.ToArray
                    End If
                    Dim scNextPurchaseInfo As NextPurchaseInfo = Article.GetNextPurchaseInfo(sc.ID)
                    cs.expectedDeliveryAmount = scNextPurchaseInfo.Count
                    cs.expectedDeliveryAmountSpecified = True
                    cs.expectedDeliveryDate = scNextPurchaseInfo.DateTime
                    cs.expectedDeliveryDateSpecified = True
                    cs.confirmedDelivery = scNextPurchaseInfo.Confirmed
                    Dim stArr As New List(Of no.obsatia.webshop.stockDetail)
                    For Each StockDetail As StockDetail In StockDetailList
                        If StockDetail.mSizeColorID = sc.ID Then
                            Dim siWarehouse As New no.obsatia.webshop.stockDetail
                            siWarehouse.warehouseId = StockDetail.mLocationID
                            siWarehouse.count = Decimal.Floor(StockDetail.AvailableStock)
                            stArr.Add(siWarehouse)
                        End If
                    Next
                    cs.stockDetails = stArr.ToArray
                    csArr.Add(cs)
                Next
                art.sizeColors = csArr.ToArray
            Else
                Dim LocationStockDetailList As New List(Of no.obsatia.webshop.stockDetail)
                For Each StockDetail As StockDetail In StockDetailList
                    Dim siWarehouse As New no.obsatia.webshop.stockDetail
                    siWarehouse.warehouseId = StockDetail.mLocationID
                    siWarehouse.count = Decimal.Floor(StockDetail.AvailableStock)
                    LocationStockDetailList.Add(siWarehouse)
                Next
                art.stockDetails = LocationStockDetailList.ToArray
            End If
            ' The article's own alternatives come first, followed by those of its main group.
            Dim alternatives As New List(Of no.obsatia.webshop.alternative)
            For Each alternative As ArticleAlternative In Article.Alternatives
                alternatives.Add(New no.obsatia.webshop.alternative With {.description = alternative.Alternative, .amountChange = alternative.PriceChange, .amountChangeSpecified = True})
            Next
            For Each alternative As ArticleGroupAlternative In Article.MainGroup.Alternatives
                alternatives.Add(New no.obsatia.webshop.alternative With {.description = alternative.Alternative, .amountChange = alternative.PriceChange, .amountChangeSpecified = True})
            Next
            art.alternatives = alternatives.ToArray
            art.autoOpenAlternatives = Article.AutoAlternatives
            art.autoOpenAlternativesSpecified = True
            ' Both stockCcount and stockCount are filled with the same floored stock.
            art.stockCcount = Decimal.Floor(Article.AvailableStock)
            art.stockCount = Decimal.Floor(Article.AvailableStock)
            art.vat = Article.PostingGroup.GetPercentage(True, False)
            If Article.PostingGroup.AlternativeVatDefined Then
                art.alternativeVat = Article.PostingGroup.GetPercentage(True, True)
                ' An alternative VAT equal to the normal rate is cleared to Nothing;
                ' alternativeVatSpecified is set to True in every case.
                If art.alternativeVat = art.vat Then art.alternativeVat = Nothing
            End If
            art.alternativeVatSpecified = True
            art.visibleOnWeb = Article.VisibleOnWeb
            art.webstockLimit = Article.WebStockLimit
            art.recommendedProduct = Article.Recommended
            art.alternativePrice = Article.AlternativePriceWithVat
            art.alternativePriceSpecified = True
            art.alternativePrice2 = Article.AlternativePrice2WithVat
            art.alternativePrice2Specified = True
            art.costPrice = Article.CostPrice
            art.costPriceSpecified = True
            art.noDiscount = Article.NoDiscount
            art.noDiscountSpecified = True
            art.purchasePrice = Article.PurchasePrice
            art.purchasePriceSpecified = True
            art.suggestedPrice = Article.SuggestedPriceWithVat
            art.suggestedPriceSpecified = True
            Dim nextPurchaseInfo As NextPurchaseInfo = Article.GetNextPurchaseInfo(0)
            art.expectedDeliveryAmount = nextPurchaseInfo.Count
            art.expectedDeliveryAmountSpecified = True
            art.expectedDeliveryDate = nextPurchaseInfo.DateTime
            art.expectedDeliveryDateSpecified = True
            art.confirmedDelivery = nextPurchaseInfo.Confirmed
            art.nonStockItem = Article.NonStockItem
            art.nonStockItemSpecified = True
            art.nonStockItemDays = Article.PurchaseLeadTime
            art.nonStockItemDaysSpecified = True
            ' Each price level is converted to a VAT-inclusive price with the article's VAT base
            ' and purchase price, then rounded below.
            art.price1 = Article.PostingGroup.ToVatPrice(Article.Price1, True, False, Article.VatBase, Article.PurchasePrice)
            art.price2 = Article.PostingGroup.ToVatPrice(Article.Price2, True, False, Article.VatBase, Article.PurchasePrice)
            art.price3 = Article.PostingGroup.ToVatPrice(Article.Price3, True, False, Article.VatBase, Article.PurchasePrice)
            art.price4 = Article.PostingGroup.ToVatPrice(Article.Price4, True, False, Article.VatBase, Article.PurchasePrice)
            art.price5 = Article.PostingGroup.ToVatPrice(Article.Price5, True, False, Article.VatBase, Article.PurchasePrice)
            art.price6 = Article.PostingGroup.ToVatPrice(Article.Price6, True, False, Article.VatBase, Article.PurchasePrice)
            art.price7 = Article.PostingGroup.ToVatPrice(Article.Price7, True, False, Article.VatBase, Article.PurchasePrice)
            art.price8 = Article.PostingGroup.ToVatPrice(Article.Price8, True, False, Article.VatBase, Article.PurchasePrice)
            art.price9 = Article.PostingGroup.ToVatPrice(Article.Price9, True, False, Article.VatBase, Article.PurchasePrice)
            art.price10 = Article.PostingGroup.ToVatPrice(Article.Price10, True, False, Article.VatBase, Article.PurchasePrice)
            ' Two decimals with midpoint away from zero: 12.345 becomes 12.35 and -12.345 becomes
            ' -12.35.
            Dim StdRounding As Integer = 2
            art.price1 = Decimal.Round(art.price1, StdRounding, MidpointRounding.AwayFromZero)
            art.price2 = Decimal.Round(art.price2, StdRounding, MidpointRounding.AwayFromZero)
            art.price3 = Decimal.Round(art.price3, StdRounding, MidpointRounding.AwayFromZero)
            art.price4 = Decimal.Round(art.price4, StdRounding, MidpointRounding.AwayFromZero)
            art.price5 = Decimal.Round(art.price5, StdRounding, MidpointRounding.AwayFromZero)
            art.price6 = Decimal.Round(art.price6, StdRounding, MidpointRounding.AwayFromZero)
            art.price7 = Decimal.Round(art.price7, StdRounding, MidpointRounding.AwayFromZero)
            art.price8 = Decimal.Round(art.price8, StdRounding, MidpointRounding.AwayFromZero)
            art.price9 = Decimal.Round(art.price9, StdRounding, MidpointRounding.AwayFromZero)
            art.price10 = Decimal.Round(art.price10, StdRounding, MidpointRounding.AwayFromZero)
            art.price1Specified = True
            art.price2Specified = True
            art.price3Specified = True
            art.price4Specified = True
            art.price5Specified = True
            art.price6Specified = True
            art.price7Specified = True
            art.price8Specified = True
            art.price9Specified = True
            art.price10Specified = True
            art.shippingType = Article.ShipmentType
            art.shippingTypeSpecified = True
            art.webshippingPrice = Article.ShipmentAmount
            art.webshippingPriceSpecified = True
            art.length = Article.Length
            art.lengthSpecified = True
            art.width = Article.Width
            art.widthSpecified = True
            art.height = Article.Height
            art.heightSpecified = True
            art.unitCode = Article.Unit.Name
            art.unitPricingUnitCode = Article.PriceUnit
            art.unitPricingQuantity = Article.PriceUnitAmount
            art.unitPricingQuantitySpecified = True
            Return GetWebshopFunctionResult(wsDs.sendArticle(mObsatiaId, mPassword, art))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function GetWebshopFunctionResult(ByVal value As no.obsatia.webshop.insertUpdateResponse) As WebshopFunctionResult
        ' Translates a service insertUpdateResponse into an outcome. A missing response is
        ' TryAgainLater; code 0 is OK, 1 permanent, 2 soon, 3 later, 4 tomorrow, and any other
        ' code later. The message prefers humanErrorMessage, then errorMessage, then a fixed text.
        If value Is Nothing Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainLater, "Mangler insertUpdateResponse")
        ElseIf value.operationResult = 0 Then
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        Else
            Dim Message As String
            If String.IsNullOrWhiteSpace(value.humanErrorMessage) Then
                If String.IsNullOrWhiteSpace(value.errorMessage) Then
                    Message = "Returnmessage empty"
                Else
                    Message = value.errorMessage
                End If
            Else
                Message = value.humanErrorMessage
            End If
            Select Case value.operationResult
                Case 1
                    Return New WebshopFunctionResult(OperationResult.PermanentError, Message)
                Case 2
                    Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, Message)
                Case 3
                    Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainLater, Message)
                Case 4
                    Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainTomorrow, Message)
                Case Else
                    Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainLater, Message)
            End Select
        End If
    End Function
    Private Shared Function SendDiscount(ByVal Id As Integer, ByVal delete As Boolean) As WebshopFunctionResult
        Dim now As DateTime = Database.GetDateTime
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Dim discount As New no.obsatia.webshop.discount
        ' A delete sends only the discount ID and the delete flag, since the local record may
        ' already be gone.
        If delete Then
            discount.discountId = Id
            discount.deleteDiscount = True
        Else
            Dim CustomerDiscount As New CustomerDiscount(Id)
            ' A discount that no longer loads counts as OK and nothing is sent.
            If CustomerDiscount.ID > 0 Then
                discount = New no.obsatia.webshop.discount
                discount.articleId = CustomerDiscount.Article.ID
                discount.articleIdSpecified = True
                discount.categoryId = CustomerDiscount.ArticleGroup.ID
                discount.categoryIdSpecified = True
                discount.category2Id = CustomerDiscount.ArticleGroup2.ID
                discount.category2IdSpecified = True
                discount.manufacturerId = CustomerDiscount.Manufacturer.ID
                discount.manufacturerIdSpecified = True
                discount.customerId = CustomerDiscount.Customer.ID
                discount.customerIdSpecified = True
                discount.customerGroupId = CustomerDiscount.CustomerGroup.ID
                discount.customerGroupIdSpecified = True
                discount.count = CustomerDiscount.Count
                discount.countSpecified = True
                discount.discount1 = CustomerDiscount.Discount
                discount.discount1Specified = True
                discount.discountId = CustomerDiscount.ID
                discount.priceAdjustment = CustomerDiscount.PriceAdjustment
                discount.priceAdjustmentSpecified = True
                discount.priceType = CustomerDiscount.PriceType
                discount.priceTypeSpecified = True
                discount.deleteDiscount = delete
                discount.validUntil = CustomerDiscount.ValidUntil
                discount.validUntilSpecified = True
            Else
                Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
            End If
        End If
        Return GetWebshopFunctionResult(wsDs.sendDiscount(mObsatiaId, mPassword, discount))
    End Function
    Private Shared Function SendArticleWithImage(ByVal Id As Integer) As WebshopFunctionResult
        ' The image job is queued only after the article was accepted, so the image goes to an
        ' article the shop has. RunUpdater is not called because this runs inside the worker,
        ' whose loop picks the new row up on a later pass.
        Dim res As WebshopFunctionResult = SendArticle(Id)
        If res.OperationResult = OperationResult.OK Then
            AddToWebShopQueue(ObjectType.SendImage, Id)
        End If
        Return res
    End Function
    Private Shared Function SendImage(ByVal Id As Integer) As WebshopFunctionResult
        Dim ByteArray() As Byte
        ' ID -10 sends the company logo from Setup as PNG; any other ID sends the article's main
        ' image resized to fit 1500 × 1500. When Setup or the article does not load, ByteArray
        ' stays Nothing and is sent as such.
        If Id = -10 Then
            Dim Setup As New Setup
            If Setup.ID > 0 Then
                Using MemoryStream As New System.IO.MemoryStream
                    If Setup.Logo IsNot Nothing Then Setup.Logo.Save(MemoryStream, Drawing.Imaging.ImageFormat.Png)
                    ByteArray = MemoryStream.ToArray
                End Using
            End If
        Else
            Using Article As New Article(Id)
                If Article.ID > 0 Then
                    ByteArray = Tools.ResizeImageAndReturnByteArray(Article.Image, 1500, 1500, True, False)
                End If
            End Using
        End If
        Dim wsDs = New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
        Return GetWebshopFunctionResult(wsDs.sendImage(mObsatiaId, mPassword, ByteArray, Id, True))
    End Function
    Private Shared Function UpdateExtraImage(ByVal Id As Integer) As WebshopFunctionResult
        Dim now As DateTime = Database.GetDateTime
        Using ArticleImage As New ArticleImage(Id)
            ' A missing image or an article hidden from the web counts as OK and nothing is sent;
            ' otherwise the image goes with its colour ID, flagged as set only when above 0.
            If ArticleImage.ID > 0 AndAlso ArticleImage.Article.VisibleOnWeb Then
                Dim wsDs = New no.obsatia.webshop.WebshopWSService
                If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
                Return GetWebshopFunctionResult(wsDs.sendImageColor(mObsatiaId, mPassword, Tools.ResizeImageAndReturnByteArray(ArticleImage.Image, 1500, 1500, True, False), ArticleImage.Article.ID, True, ArticleImage.ColorId, ArticleImage.ColorId > 0, ArticleImage.ID, True))
            Else
                Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
            End If
        End Using
    End Function
    Private Shared Function DeleteExtraImage(ByVal Id As Integer) As WebshopFunctionResult
        Dim now As DateTime = Database.GetDateTime
        ' Deleting sends no image data and zero article and colour values, only the image ID; an
        ' ID of 0 or less counts as OK.
        If Id > 0 Then
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Return GetWebshopFunctionResult(wsDs.sendImageColor(mObsatiaId, mPassword, Nothing, 0, False, 0, False, Id, True))
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    Private Shared Function SendCustomerInfo(ByVal Id As Integer) As WebshopFunctionResult
        ' Queue path for a Customer job: loads the customer by ID, marks credit as approved unless
        ' its payment term is cash on delivery, and sends it with its stored web shop ID as
        ' contact ID.
        Dim creditApplicant As New CreditApplicant(New no.obsatia.webshop.customer)
        creditApplicant.Customer.ID = Id
        creditApplicant.CreditApproved = Not creditApplicant.Customer.PaymentTerm.IsCOD
        creditApplicant.WebShopCustomer.contactId = creditApplicant.Customer.WebshopCustomerId
        Return SendCustomer(creditApplicant)
    End Function
    Public Shared Function SendCustomerInfo(ByVal Customer As Customer, ByVal WelcomeMessage As String) As String
        ' Direct path for the UI: same credit rule as the queue path, plus a welcome message;
        ' returns only the message text, empty on success.
        Dim creditApplicant As New CreditApplicant(Customer)
        creditApplicant.CreditApproved = Not creditApplicant.Customer.PaymentTerm.IsCOD
        creditApplicant.WebShopCustomer.contactId = creditApplicant.Customer.WebshopCustomerId
        creditApplicant.WelcomeMessage = WelcomeMessage
        Return SendCustomerInfo(creditApplicant)
    End Function
    Public Shared Function GetCreditApplicants(ByVal Customers As SmartList(Of CreditApplicant)) As String
        ' Adds the pending credit applications to the caller's list and returns an empty string on
        ' success; an empty applicant list is reported as a message instead.
        If Customers Is Nothing Then
            Return "Kundeliste er ikke satt"
        Else
            Dim now As DateTime = Database.GetDateTime
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim webShopReturn As no.obsatia.webshop.creditApplicantsReturn = wsDs.getCreditApplicants(mObsatiaId, mPassword)
            If webShopReturn Is Nothing Then
                Return "Webshop returerte blankt svar"
            Else
                Dim WebshopFunctionResult As WebshopFunctionResult = GetWebshopFunctionResult(webShopReturn.insertUpdate)
                If WebshopFunctionResult.OperationResult <> OperationResult.OK Then
                    Return WebshopFunctionResult.Message
                ElseIf webShopReturn.listCustomers Is Nothing Then
                    Return "Ingen søknader"
                Else
                    For Each Customer As no.obsatia.webshop.customer In webShopReturn.listCustomers
                        Customers.Add(New CreditApplicant(Customer))
                    Next
                    Return String.Empty
                End If
            End If
        End If
    End Function
    Public Shared Function SendCustomerInfo(ByVal Customer As CreditApplicant) As String
        Return SendCustomer(Customer).Message
    End Function
    Private Shared Function SendCustomer(ByVal Customer As CreditApplicant) As WebshopFunctionResult
        ' Builds a customer record with address, contact data, customer group and every discount
        ' that applies to the customer, sends it, and stores a web shop ID the shop assigns. A
        ' Nothing customer is TryAgainLater.
        If Customer Is Nothing Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainLater, "Kunde er ikke satt")
        Else
            Dim now As DateTime = Database.GetDateTime
            Dim wsDs = New no.obsatia.webshop.WebshopWSService
            If mWsUrl <> String.Empty Then wsDs.Url = mWsUrl
            Dim dto As New no.obsatia.webshop.customerInfo
            dto.creditApproved = Customer.CreditApproved
            dto.deltaCustomerId = Customer.WebShopCustomer.contactId
            dto.altalioCustomerId = Customer.Customer.ID
            dto.address1 = Customer.Customer.MailingAddress
            dto.address2 = Customer.Customer.MailingAddress2
            dto.postNo = Customer.Customer.MailingZip
            dto.postCity = Customer.Customer.MailingCity
            ' The country is sent only when it has a numeric code above 0.
            If Customer.Customer.MailingCountry.Numeric > 0 Then
                dto.countryCode = Customer.Customer.MailingCountry.Numeric
                dto.countryCodeSpecified = True
            End If
            dto.name = Customer.Customer.Name
            dto.email = Customer.Customer.Email
            dto.orgNo = Customer.Customer.CompanyNo
            dto.phoneNo = Customer.Customer.Telephone
            dto.customerGroup = New no.obsatia.webshop.customerGroup
            dto.customerGroup.customerGroupId = Customer.Customer.CustomerGroup.ID
            dto.customerGroup.name = Customer.Customer.CustomerGroup.Name
            If Customer.WelcomeMessage IsNot Nothing Then
                ' CRLF is replaced by the literal characters \r\n, so line breaks travel as escape
                ' text.
                dto.welcomeMessage = Customer.WelcomeMessage.Replace(vbCrLf, "\r\n")
            End If
            ' Discounts still valid (no end date or a future one) whose group and customer are
            ' empty or match, most specific first by article, groups, manufacturer, customer,
            ' customer group, price type and discount.
            Dim CustomerDiscountList As New SmartList(Of CustomerDiscount)("(ValidUntil is null or ValidUntil>getdate()) and (CustomerGroupID is null or CustomerGroupID=" & Customer.Customer.CustomerGroup.ID & ") and (CustomerID is null or CustomerID=" & Customer.Customer.ID & ") order by ArticleID desc, ArticleGroup2ID desc, ArticleGroupID desc, ManufacturerId desc, CustomerID desc, CustomerGroupID desc, PriceType desc, Discount desc")
            ' An upper bound of Count - 1 gives an empty array when no discount applies.
            dto.listDiscounts = New no.obsatia.webshop.discount(CustomerDiscountList.Count - 1) {}
            For i = 0 To CustomerDiscountList.Count - 1
                dto.listDiscounts(i) = New no.obsatia.webshop.discount
                dto.listDiscounts(i).articleId = CustomerDiscountList(i).Article.ID
                dto.listDiscounts(i).articleIdSpecified = True
                dto.listDiscounts(i).categoryId = CustomerDiscountList(i).ArticleGroup.ID
                dto.listDiscounts(i).categoryIdSpecified = True
                dto.listDiscounts(i).category2Id = CustomerDiscountList(i).ArticleGroup2.ID
                dto.listDiscounts(i).category2IdSpecified = True
                dto.listDiscounts(i).manufacturerId = CustomerDiscountList(i).Manufacturer.ID
                dto.listDiscounts(i).manufacturerIdSpecified = True
                dto.listDiscounts(i).customerId = CustomerDiscountList(i).Customer.ID
                dto.listDiscounts(i).customerIdSpecified = True
                dto.listDiscounts(i).customerGroupId = CustomerDiscountList(i).CustomerGroup.ID
                dto.listDiscounts(i).customerGroupIdSpecified = True
                dto.listDiscounts(i).count = CustomerDiscountList(i).Count
                dto.listDiscounts(i).countSpecified = True
                dto.listDiscounts(i).discount1 = CustomerDiscountList(i).Discount
                dto.listDiscounts(i).discount1Specified = True
                dto.listDiscounts(i).discountId = CustomerDiscountList(i).ID
                dto.listDiscounts(i).priceAdjustment = CustomerDiscountList(i).PriceAdjustment
                dto.listDiscounts(i).priceAdjustmentSpecified = True
                dto.listDiscounts(i).priceType = CustomerDiscountList(i).PriceType
                dto.listDiscounts(i).priceTypeSpecified = True
                dto.listDiscounts(i).validUntil = CustomerDiscountList(i).ValidUntil
                dto.listDiscounts(i).validUntilSpecified = True
            Next
            Dim insertUpdateResponse As no.obsatia.webshop.insertUpdateResponse = wsDs.sendCustomerInfo(mObsatiaId, mPassword, dto)
            Dim res As WebshopFunctionResult = GetWebshopFunctionResult(insertUpdateResponse)
            If res.OperationResult <> OperationResult.OK Then Return res
            ' When the shop returns a new web ID, it is stored and the customer saved with the
            ' Customer.SharedSaved handler detached, so this save does not queue another Customer
            ' job for the same change. Finally re-attaches the handler whether or not the save
            ' failed.
            If insertUpdateResponse.deltaId > 0 AndAlso insertUpdateResponse.deltaId <> Customer.Customer.WebshopCustomerId Then
                Customer.Customer.SetWebshopCustomerId(insertUpdateResponse.deltaId)
                RemoveHandler DRANEVEX.Customer.SharedSaved, AddressOf UpdateWebShop
                Try
                    Customer.Customer.AcceptChanges()
                Catch ex As Exception
                Finally
                    AddHandler DRANEVEX.Customer.SharedSaved, AddressOf UpdateWebShop
                End Try
            End If
            Return res
        End If
    End Function
    ''' <summary>
    ''' Raised only by Fetch, with an empty property name standing for all properties.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
