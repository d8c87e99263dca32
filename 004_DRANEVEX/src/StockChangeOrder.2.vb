''' <summary>
''' A read-only record of a stock change order, loaded from one row of the PurchaseOrders table.
''' Fill and FetchMe build a select over that table, append the caller's filter as a where clause,
''' and copy the first row read into the private fields. Supplier, Employee and the order lines are
''' built lazily on first access from the loaded IDs; a later load re-points or refills the ones
''' already built instead of replacing them. The kind of order-line list, the OrderType text and the
''' NetAmount sum all depend on the stored order type code. Saving and deleting always throw a
''' WarningException.
''' </summary>
<PELLANOR.ALTALIOClass("ID,OrderDate,Supplier.Name,Employee.Name,NetAmount,Reference,OrderLines", "OrderDate", "Bestilling", "Bestillinger")>
Public Class StockChangeOrder : Inherits PELLANOR.ObjectBase

    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' When ID is 0, no query is run; otherwise the filter becomes, for example,
    ''' "PurchaseOrderID=42". If that lookup finds no row, the object falls back to the same blank
    ''' state as the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Fetch("PurchaseOrderID=" & ID) Then
            MyBase.Init()
        End If
    End Sub

    Private mConfirmedDelivery As Boolean
    Private mSentToSupplier As Boolean
    Private mDeliveryDate As Date
    Private mFreight As Decimal
    Private mLocationID As Integer
    Private mSupplier As Supplier
    Private mSupplierID As Integer
    Private mReference As String
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    ''' <summary>
    ''' Order type code: 0 and 1 select the line type in OrderLines and NetAmount, and 2 is only
    ''' recognised by OrderType.
    ''' </summary>
    Private mOrderType As Integer
    Private mOrderdate As Date
    ''' <summary>
    ''' Typed as Object because it holds a SmartList of either PurchaseOrderLine or StockOrderLine,
    ''' depending on the order type.
    ''' </summary>
    Private mOrderLines As Object
    Private mAllRecieved As Boolean

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.loadonce, , 100, "Medarbeider")>
    Public ReadOnly Property Employee As Employee
        Get
            ' Built once from the employee ID loaded at that moment; later loads only change the
            ' ID on this cached instance.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                mEmployee.SetDenyCreate(True)
            End If
            Return mEmployee
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.loadonce, , 100, "Leverandør")>
    Public ReadOnly Property Supplier As Supplier
        Get
            If mSupplier Is Nothing Then
                mSupplier = New Supplier(mSupplierID)
                mSupplier.SetDenyCreate(True)
            End If
            Return mSupplier
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, , 100, "OrdreType")>
    Public ReadOnly Property OrderType As String
        Get
            ' Codes 0, 1 and 2 map to fixed texts; any other stored value falls through to
            ' "*Ukjent*".
            Select Case mOrderType
                Case 0
                    Return "Bestilling"
                Case 1
                    Return "Telling"
                Case 2
                    Return "Lageroverføring"
            End Select
            Return "*Ukjent*"
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.noview Or PELLANOR.PropertyType.noproperty Or PELLANOR.PropertyType.nofind, , 100, "Ordrelinjer")>
    Public ReadOnly Property OrderLines As Object
        Get
            ' For any order type other than 0 or 1, no list is created, so this property returns
            ' Nothing.
            If mOrderLines Is Nothing Then
                Select Case mOrderType
                    Case 0
                        ' The list is seeded with a parent object constructed from this order's
                        ' current ID.
                        mOrderLines = New PELLANOR.SmartList(Of PurchaseOrderLine)(New PurchaseOrder(mID))
                    Case 1
                        mOrderLines = New PELLANOR.SmartList(Of StockOrderLine)(New StockOrder(mID))
                End Select
            End If
            Return mOrderLines
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, "d", 70, "Ordredato")>
    Public ReadOnly Property OrderDate As Date
        Get
            Return mOrderdate
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, "n", 70, "Nettobeløp")>
    Public ReadOnly Property NetAmount
        Get
            ' For order types other than 0 and 1, OrderLines is never touched and the result is 0.
            ' Example: two purchase lines of 100 and 50 give 150.
            Dim sum As Decimal
            Select Case mOrderType
                Case 0
                    For Each purchaseLine As PurchaseOrderLine In OrderLines
                        sum += purchaseLine.NetAmount
                    Next
                Case 1
                    For Each stockLine As StockOrderLine In OrderLines
                        sum += stockLine.NetAmount
                    Next
            End Select
            Return sum
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, , 60, "Alt mottat")>
    Public ReadOnly Property AllRecieved As Boolean
        Get
            Return mAllRecieved
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, , 60, "Lager ID")>
    Public ReadOnly Property LocationID As Integer
        Get
            Return mLocationID
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, "d", 70, "Leveringsdato")>
    Public ReadOnly Property DeliveryDate As Date
        Get
            Return mDeliveryDate
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, , 100, "Merket")>
    Public ReadOnly Property Reference As String
        Get
            Return mReference
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, , 40, "Sendt")>
    Public ReadOnly Property SentToSupplier() As Boolean
        Get
            Return mSentToSupplier
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(, , 100, "Bekreftet lev.dato")>
    Public ReadOnly Property ConfirmedDelivery() As Boolean
        Get
            Return mConfirmedDelivery
        End Get
    End Property

    Protected Overrides Sub DeleteMe()
        Throw New System.ComponentModel.WarningException("Kan ikke slette en endringsordre")
    End Sub

    ''' <summary>
    ''' Reads the next row, either from a reader passed in by the caller or from a new query.
    ''' Because SqlReader is ByRef, a reader created here is handed back, and it stays open after a
    ''' successful read so the caller can keep calling Fill.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        If SqlReader Is Nothing Then
            ' Data is not filled -> fetch only own data
            Dim cmd As System.Data.SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            cmd.CommandText = "Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate, AllRecieved, LocationId, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery from PurchaseOrders"
            ' An empty filter reads the whole table, and only the first row returned is used.
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            ' CloseConnection makes closing the reader also close the connection this method may
            ' have opened.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            ' OK, use  this data
            mID = SqlReader(0)
            mSupplierID = MyBase.IsNull(SqlReader(1), 0)
            mEmployeeID = MyBase.IsNull(SqlReader(2), 0)
            mOrderType = MyBase.IsNull(SqlReader(3), 0)
            ' Null columns fall back to defaults. The order date is read before the delivery date
            ' because a null delivery date copies the row's order date, not today.
            mOrderdate = MyBase.IsNull(SqlReader(4), Date.Today)
            mAllRecieved = MyBase.IsNull(SqlReader(5), False)
            mLocationID = MyBase.IsNull(SqlReader(6), 0)
            mDeliveryDate = MyBase.IsNull(SqlReader(7), mOrderdate)
            mReference = MyBase.IsNull(SqlReader(8), String.Empty)
            mSentToSupplier = MyBase.IsNull(SqlReader(9), False)
            mConfirmedDelivery = MyBase.IsNull(SqlReader(10), False)
            ' Child objects already built are kept and re-pointed to the new IDs, so existing
            ' references to them follow this order.
            If mSupplier IsNot Nothing Then mSupplier.ID = mSupplierID
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mOrderLines IsNot Nothing Then mOrderLines.Fill(Me)
            ' The object is marked as loaded and unchanged before the change notifications run, so
            ' handlers see a clean state.
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Loaded)
            MyBase.SetIsChanged(False)
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row left: the reader is closed, which also closes its connection, and the fields
            ' keep their previous values.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the same columns as Fill, but closes the reader after a successful read when
    ''' CloseReader is True.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            ' Data is not filled -> fetch only own data
            Dim cmd As System.Data.SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            cmd.CommandText = "Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate, AllRecieved, LocationId, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery from PurchaseOrders"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            ' OK, use  this data
            mID = SqlReader(0)
            mSupplierID = MyBase.IsNull(SqlReader(1), 0)
            mEmployeeID = MyBase.IsNull(SqlReader(2), 0)
            mOrderType = MyBase.IsNull(SqlReader(3), 0)
            mOrderdate = MyBase.IsNull(SqlReader(4), Date.Today)
            mLocationID = MyBase.IsNull(SqlReader(6), 0)
            mAllRecieved = MyBase.IsNull(SqlReader(5), False)
            mDeliveryDate = MyBase.IsNull(SqlReader(7), mOrderdate)
            ' Unlike Fill, a null Reference or SentToSupplier keeps the field's current value
            ' instead of resetting it.
            mReference = MyBase.IsNull(SqlReader(8), mReference)
            mSentToSupplier = MyBase.IsNull(SqlReader(9), mSentToSupplier)
            mConfirmedDelivery = MyBase.IsNull(SqlReader(10), False)
            ' Close connection if opened
            If CloseReader Then SqlReader.Close()
            If mSupplier IsNot Nothing Then mSupplier.ID = mSupplierID
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mOrderLines IsNot Nothing Then mOrderLines.Fill(Me)
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Loaded)
            MyBase.SetIsChanged(False)
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the key column name for the base class and gives a new order today's date as both its
    ''' order and delivery date.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "PurchaseOrderID"
        mOrderdate = Date.Today
        mDeliveryDate = mOrderdate
        mReference = String.Empty
        mIsValid = True
    End Sub

    ''' <summary>
    ''' Cached child objects are cleared in place rather than dropped, so any references to them
    ''' stay valid but empty.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        If mOrderLines IsNot Nothing Then mOrderLines.Clear()
        If mSupplier IsNot Nothing Then mSupplier.Clear()
        mOrderType = 0
        mSentToSupplier = False
        mConfirmedDelivery = False
        mOrderdate = Date.Today
        mLocationID = 0
        mDeliveryDate = mOrderdate
        mReference = String.Empty
    End Sub

    ''' <summary>
    ''' Writes are always refused with a warning, so changes to the underlying row must be made
    ''' elsewhere.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        Throw New System.ComponentModel.WarningException("Kan ikke lagre en endringsordre")
    End Sub


End Class
