' Holds the settings that link the back office to the web shop in two forms. The instance
' properties are loaded by Fetch and written by Save, for a settings screen to bind to. The shared
' fields are filled by Activate from the same webshop row and read by the rest of the program
' through the shared getters. Activate first calls Deactivate to clear the shared state, then
' reads the row, and when the stored id is positive checks the licence, subscribes UpdateWebShop
' to the shared saved and delete events of many entity types, and calls RunUpdater. Fetch and Save
' never touch the shared fields, so saved settings reach them only when Activate runs again.
Imports DRANEVEX.Enums
Imports DRANEVEX.no.galderel
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR
Imports PELLANOR.Database
Imports PELLANOR.Extension
Imports System.Web.Hosting

Partial Public Class WebShop
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Deactivate calls CancelAsync and drops this reference; CancelAsync only sets
    ''' CancellationPending, so work already running stops only if it checks that flag.
    ''' </summary>
    Private Shared mWorker As BackgroundWorker
    ''' <summary>
    ''' Zero means inactive: IsActivated and WID read this value. Activate hooks handlers only when
    ''' it is greater than zero, so a negative value makes IsActivated True with no handlers
    ''' attached.
    ''' </summary>
    Private Shared mObsatiaId As Integer
    Private Shared mPassword As String
    Private Shared mCustomerId As Integer
    Private Shared mFreightArticleId As Integer
    Private Shared mFreightArticle As Article
    Private Shared mExtraCostArticleId As Integer
    Private Shared mExtraCostArticle As Article
    Private Shared mPickingListMode As Integer
    Private Shared mPickingListPrinter As DRANEVEX.OrderDocumentPrinter
    ''' <summary>
    ''' Public, and passed with the licence number to the CheckLicence web service call in Activate.
    ''' </summary>
    Public Shared mWsUrl As String
    Private Shared mEmployeeId As Integer
    Private Shared mUseWebArticleGroups As Boolean
    Private Shared mCreateCustomers As Boolean
    Private Shared mCustomerGroupId As Integer
    Private Shared mOrderTemplateId As Integer
    Private Shared mLocationId As Integer
    Private Shared mAutoDelivery As Boolean
    Private Shared mObsaTiaZeroTime As Date = New Date(1970, 1, 1)
    Private Shared mQueueGetOrders As QueueGetOrdersResponse
    Private Shared QueueShouldRun As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region " Instance "

    ''' <summary>
    ''' The instance properties mirror the shared fields, but they are loaded and saved on their own
    ''' through Fetch and Save.
    ''' </summary>
    Public Property ObsaTiaId As Integer
    Public Property Password As String
    Public Property Customer As New Customer
    ''' <summary>
    ''' Raw id read by Fetch. Save passes both the Customer object and this id to
    ''' ObjectBase.IsNullIDDB to get the column value; the other private id fields work the same
    ''' way.
    ''' </summary>
    Private CustomerId As Integer
    Public Property FreightArticle As New Article
    Private FreightArticleId As Integer
    Public Property ExtraCostArticle As New Article
    Private ExtraCostArticleId As Integer
    Public Property Employee As New Employee
    Private EmployeeId As Integer
    Public Property Location As New Location
    Private LocationId As Integer
    Public Property WsUrl As String
    Public Property PickingListMode As Integer
    Public Property PickingListPrinter As DRANEVEX.OrderDocumentPrinter
    Public Property UseWebArticleGroups As Boolean
    Public Property CreateCustomers As Boolean
    Public Property AutoDelivery As Boolean
    Public Property CustomerGroup As CustomerGroup = New CustomerGroup
    Private CustomerGroupId As Integer
    Private OrderTemplateId As Integer
    Public Property OrderTemplate As OrderTemplate = New OrderTemplate
    Public Property DoNotDownloadWeborders As Boolean
    Public Property QueueGetOrders As QueueGetOrdersResponse

    ''' <summary>
    ''' Activate sets the id before the licence check, so this also stays True when the check
    ''' reports the licence invalid and Activate exits without attaching handlers.
    ''' </summary>
    Public Shared ReadOnly Property IsActivated As Boolean
        Get
            Return mObsatiaId <> 0
        End Get
    End Property

    Public Shared ReadOnly Property WID As Integer
        Get
            Return mObsatiaId
        End Get
    End Property

    Public Shared ReadOnly Property NewCustomersGroupID() As Integer
        Get
            Return mCustomerGroupId
        End Get
    End Property

    Public Shared Function GetUseWebArticleGroups() As Boolean

        Return mUseWebArticleGroups

    End Function

    Public Shared Function GetPickingListPrinter() As DRANEVEX.OrderDocumentPrinter

        Return mPickingListPrinter

    End Function

    Public Shared Function GetQueueGetOrders() As QueueGetOrdersResponse

        Return mQueueGetOrders

    End Function

    ''' <summary>
    ''' Read from the application settings rather than the webshop row, so it is available without
    ''' calling Activate.
    ''' </summary>
    Public Shared Function GetDoNotDownloadWeborders() As Boolean

        Return My.Settings.DoNotDownloadWeborders

    End Function

    ''' <summary>
    ''' The property initializers have already created every related object, so SetDenyCreate can be
    ''' called on each of them. Password starts empty so Save can call Encrypt on it even when Fetch
    ''' found no row.
    ''' </summary>
    Public Sub New()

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

    ''' <summary>
    ''' Puts every shared field back to its inactive value. The two enum fields go back to named
    ''' members rather than zero. Activate calls this first, so repeated activations never attach a
    ''' handler twice.
    ''' </summary>
    Public Shared Sub Deactivate()

        ' Stop background worker if it is running

        If Not mWorker Is Nothing Then
            ' Must run before the reference is cleared; afterwards nothing could reach the worker
            ' to cancel it.
            mWorker.CancelAsync()
            mWorker = Nothing
        End If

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

        ' Copied from Activate

        RemoveHandler OrderLine.SharedDelete, AddressOf UpdateWebShop
        ' Removing a handler that was never added has no effect. Both article group sets are
        ' removed, whichever one Activate attached, and this is harmless when nothing was active.
        ' Keep this list in step with the AddHandler list in Activate.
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

    ''' <summary>
    ''' Reads the first row of webshop into the instance properties and returns True only when a row
    ''' exists. With no row, every id stays at its default of 0 and the related objects get ID 0.
    ''' </summary>
    Public Function Fetch() As Boolean

        Dim fetchedFromDb As Boolean
        Using cn As SqlConnection = New SqlConnection(CurrentDatabase)
            Dim cm As SqlCommand = cn.CreateCommand
            cm.CommandText = "select ObsatiaId, Password, CustomerId, FreightArticleId, ExtraCostArticleId, WsUrl, EmployeeId, PickingListMode, UseWebArticleGroups, CreateCustomers, CustomerGroupId, OrderTemplateId, AutoDelivery, LocationId, PickingListPrinter, QueueGetOrders from webshop"
            cn.Open()
            Using dr As SqlDataReader = cm.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    ' Columns 0, 1, 14 and 15 are read without a DBNull check, so a NULL in any of
                    ' them makes the reader throw.
                    ObsaTiaId = dr.GetInt32(0)
                    Password = dr.GetString(1).Decrypt
                    CustomerId = If(dr.IsDBNull(2), 0, dr.GetInt32(2))
                    FreightArticleId = If(dr.IsDBNull(3), 0, dr.GetInt32(3))
                    ExtraCostArticleId = If(dr.IsDBNull(4), 0, dr.GetInt32(4))
                    WsUrl = If(dr.IsDBNull(5), String.Empty, dr.GetString(5))
                    EmployeeId = If(dr.IsDBNull(6), 0, dr.GetInt32(6))
                    PickingListMode = If(dr.IsDBNull(7), 0, dr.GetInt32(7))
                    ' The NULL defaults differ: a NULL here gives True, while NULL CreateCustomers
                    ' or AutoDelivery give False.
                    UseWebArticleGroups = (dr.IsDBNull(8) OrElse dr.GetBoolean(8))
                    CreateCustomers = (Not dr.IsDBNull(9) AndAlso dr.GetBoolean(9))
                    CustomerGroupId = If(dr.IsDBNull(10), 0, dr.GetInt32(10))
                    OrderTemplateId = If(dr.IsDBNull(11), 0, dr.GetInt32(11))
                    AutoDelivery = (Not dr.IsDBNull(12) AndAlso dr.GetBoolean(12))
                    LocationId = If(dr.IsDBNull(13), 0, dr.GetInt32(13))
                    ' CType accepts any stored integer, even one that matches no member of
                    ' OrderDocumentPrinter.
                    PickingListPrinter = CType(dr.GetInt32(14), OrderDocumentPrinter)
                    QueueGetOrders = CType(dr.GetInt32(15), QueueGetOrdersResponse)
                    fetchedFromDb = True
                End If
            End Using
        End Using

        ' Comes from the application settings, not the database.
        DoNotDownloadWeborders = My.Settings.DoNotDownloadWeborders

        ' Fetch related objects

        If Customer Is Nothing Then Customer = New Customer(CustomerId) Else Customer.ID = CustomerId
        If FreightArticle Is Nothing Then FreightArticle = New Article(FreightArticleId) Else FreightArticle.ID = FreightArticleId
        If ExtraCostArticle Is Nothing Then ExtraCostArticle = New Article(ExtraCostArticleId) Else ExtraCostArticle.ID = ExtraCostArticleId
        If Employee Is Nothing Then Employee = New Employee(EmployeeId) Else Employee.ID = EmployeeId
        If CustomerGroup Is Nothing Then CustomerGroup = New CustomerGroup(CustomerGroupId) Else CustomerGroup.ID = CustomerGroupId
        If OrderTemplate Is Nothing Then OrderTemplate = New OrderTemplate(OrderTemplateId) Else OrderTemplate.ID = OrderTemplateId
        If Location Is Nothing Then Location = New Location(LocationId) Else Location.ID = LocationId

        ' An empty property name tells binding clients that every property may have changed, so
        ' bound controls refresh all values at once.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))

        Return fetchedFromDb

    End Function

    ''' <summary>
    ''' Writes the instance properties to webshop as one settings row, and writes
    ''' DoNotDownloadWeborders to the application settings.
    ''' </summary>
    Public Sub Save()

        Using cn As SqlConnection = New SqlConnection(CurrentDatabase)
            Dim cm As SqlCommand = cn.CreateCommand
            cm.Parameters.AddWithValue("ObsatiaId", ObsaTiaId)
            ' Encrypted here and decrypted with Decrypt in Fetch and Activate, so the column never
            ' holds the plain value.
            cm.Parameters.AddWithValue("Password", Password.Encrypt)
            cm.Parameters.AddWithValue("CustomerId", ObjectBase.IsNullIDDB(Customer, CustomerId))
            cm.Parameters.AddWithValue("FreightArticleId", ObjectBase.IsNullIDDB(FreightArticle, FreightArticleId))
            cm.Parameters.AddWithValue("ExtraCostArticleId", ObjectBase.IsNullIDDB(ExtraCostArticle, ExtraCostArticleId))
            cm.Parameters.AddWithValue("WsUrl", WsUrl)
            cm.Parameters.AddWithValue("EmployeeId", ObjectBase.IsNullIDDB(Employee, EmployeeId))
            cm.Parameters.AddWithValue("PickingListMode", PickingListMode)
            cm.Parameters.AddWithValue("UseWebArticleGroups", UseWebArticleGroups)
            cm.Parameters.AddWithValue("CreateCustomers", CreateCustomers)
            cm.Parameters.AddWithValue("CustomerGroupId", ObjectBase.IsNullIDDB(CustomerGroup, CustomerGroupId))
            cm.Parameters.AddWithValue("OrderTemplateId", ObjectBase.IsNullIDDB(OrderTemplate, OrderTemplateId))
            cm.Parameters.AddWithValue("AutoDelivery", AutoDelivery)
            cm.Parameters.AddWithValue("LocationId", ObjectBase.IsNullIDDB(Location, LocationId))
            ' The two enums are sent as Int parameters; Fetch and Activate read them back with
            ' GetInt32.
            cm.Parameters.Add("PickingListPrinter", SqlDbType.Int).Value = PickingListPrinter
            cm.Parameters.Add("QueueGetOrders", SqlDbType.Int).Value = QueueGetOrders
            ' The update has no WHERE clause, so it rewrites every row in webshop.
            cm.CommandText = "update webshop set WsUrl=@WsUrl, ObsatiaId=@ObsatiaId, Password=@Password, CustomerId=@CustomerId, FreightArticleId=@FreightArticleId, ExtraCostArticleId=@ExtraCostArticleId, " _
                & "EmployeeId=@EmployeeId, PickingListMode=@PickingListMode, UseWebArticleGroups=@UseWebArticleGroups, CreateCustomers=@CreateCustomers, CustomerGroupId=@CustomerGroupId, " _
                & "OrderTemplateId=@OrderTemplateId, AutoDelivery=@AutoDelivery, LocationId=@LocationId, PickingListPrinter=@PickingListPrinter, QueueGetOrders=@QueueGetOrders"

            cn.Open()
            ' ExecuteNonQuery returns the number of rows affected. Zero means the table is empty,
            ' so the same command and parameters are reused to insert the first row. Through this
            ' method the table therefore never gets a second row.
            If cm.ExecuteNonQuery = 0 Then
                cm.CommandText = "insert into webshop (ObsatiaId, Password, CustomerId, FreightArticleId, ExtraCostArticleId, WsUrl, EmployeeId, PickingListMode, UseWebArticleGroups, CreateCustomers, CustomerGroupId, OrderTemplateId, AutoDelivery, LocationId, PickingListPrinter, QueueGetOrders) " _
                    & "values (@ObsatiaId, @Password, @CustomerId, @FreightArticleId, @ExtraCostArticleId, @WsUrl, @EmployeeId, @PickingListMode, @UseWebArticleGroups, @CreateCustomers, @CustomerGroupId, @OrderTemplateId, @Autodelivery, @LocationId, @PickingListPrinter, @QueueGetOrders)"
                cm.ExecuteNonQuery()
            End If
            cn.Close()
        End Using

        ' Changes My.Settings in memory only; it persists only if the settings are saved later.
        My.Settings.DoNotDownloadWeborders = DoNotDownloadWeborders

    End Sub

#End Region

    ''' <summary>
    ''' Loads the shared fields from the webshop row. When the id is positive it checks the licence,
    ''' then hooks UpdateWebShop to the entity events and starts the updater.
    ''' </summary>
    Public Shared Sub Activate()

        ' Clears the shared state and unhooks every handler. Without this, a second Activate would
        ' attach UpdateWebShop twice and each change would be handled twice.
        Deactivate()

        ' Fetch Webshop object

        Using cn As SqlConnection = New SqlConnection(CurrentDatabase)
            Dim cm As SqlCommand = cn.CreateCommand
            cm.CommandText = "select ObsatiaId, Password, CustomerId, FreightArticleId, ExtraCostArticleId, WsUrl, EmployeeId, PickingListMode, UseWebArticleGroups, CreateCustomers, CustomerGroupId, OrderTemplateId, AutoDelivery, LocationId, PickingListPrinter, QueueGetOrders from webshop"
            cn.Open()
            Dim dr As SqlDataReader = cm.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                ' Same column order and NULL defaults as Fetch, but stored in the shared fields.
                mObsatiaId = dr.GetInt32(0)
                mPassword = dr.GetString(1).Decrypt
                mCustomerId = If(dr.IsDBNull(2), 0, dr.GetInt32(2))
                mFreightArticleId = If(dr.IsDBNull(3), 0, dr.GetInt32(3))
                mExtraCostArticleId = If(dr.IsDBNull(4), 0, dr.GetInt32(4))
                mWsUrl = If(dr.IsDBNull(5), String.Empty, dr.GetString(5))
                mEmployeeId = If(dr.IsDBNull(6), 0, dr.GetInt32(6))
                mPickingListMode = If(dr.IsDBNull(7), 0, dr.GetInt32(7))
                mUseWebArticleGroups = (dr.IsDBNull(8) OrElse dr.GetBoolean(8))
                mCreateCustomers = (Not dr.IsDBNull(9) AndAlso dr.GetBoolean(9))
                mCustomerGroupId = If(dr.IsDBNull(10), 0, dr.GetInt32(10))
                mOrderTemplateId = If(dr.IsDBNull(11), 0, dr.GetInt32(11))
                mAutoDelivery = (Not dr.IsDBNull(12) AndAlso dr.GetBoolean(12))
                mLocationId = If(dr.IsDBNull(13), 0, dr.GetInt32(13))
                mPickingListPrinter = CType(dr.GetInt32(14), OrderDocumentPrinter)
                mQueueGetOrders = CType(dr.GetInt32(15), QueueGetOrdersResponse)
            End If
            cn.Close()
        End Using

        ' Get freight and extra cost articles

        mFreightArticle = New Article(mFreightArticleId)
        ' Both articles are built even when their ids are 0 or no row exists.
        mExtraCostArticle = New Article(mExtraCostArticleId)

        ' Start background worker only when WID is > 0

        If mObsatiaId > 0 Then

#Region "CheckLicence"
            ' The licence check runs before any handler is attached, so an invalid licence leaves
            ' the shared fields loaded but nothing listening.
            Dim ws As no.galderel.WebShop = New no.galderel.WebShop
            Try
                ' An exception here is caught by the empty Catch, for example a failed web service
                ' call or a licence number that CInt cannot convert. Activation then carries on as
                ' if the licence were valid.
                Dim result As DRANEVEX.no.galderel.CheckLicenceResult = ws.CheckLicence(CInt(Setup.SharedLicenceNo), mWsUrl)
                ' For an invalid licence, the admin is emailed the returned message and Activate
                ' returns with no handlers and no updater.
                If result.Valid = False Then
                    Call SetupUI.SendAdminEmail("Feilmelding på webshop API for " + Setup.SharedLicenceNo + " " + Setup.SharedName, "Webshop API er ikke startet" + vbCrLf + vbCrLf + result.Message)
                    Exit Sub
                End If
                ' A warning is also emailed, but activation continues.
                If result.Warning = True Then
                    Call SetupUI.SendAdminEmail("Advarsel fra webshop API for " + Setup.SharedLicenceNo + " " + Setup.SharedName, result.Message)
                End If
            Catch ex As Exception
            End Try
#End Region

            ' Copied to Deactivate

            AddHandler OrderLine.SharedDelete, AddressOf UpdateWebShop
            ' Each of these events calls UpdateWebShop when an entity of that type is saved or
            ' deleted. This list must match the RemoveHandler list in Deactivate.
            AddHandler OrderLine.SharedSaved, AddressOf UpdateWebShop
            AddHandler Article.SharedSaved, AddressOf UpdateWebShop
            AddHandler Article.SharedDelete, AddressOf UpdateWebShop
            ' Only one of the two group sets is attached. If UseWebArticleGroups changes, Activate
            ' must run again before saves of the other set reach UpdateWebShop.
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

            ' Runs only after every handler above has been attached.
            RunUpdater()

        End If

    End Sub

End Class
