' Loads a single row of the PurchaseOrders table into a read-only order object and exposes it
' through attributed read-only properties. Fill and FetchMe run the same query and copy the same
' eleven columns into private fields. The supplier, employee and line list are built from the
' stored IDs only when first read, and later loads update those objects in place. NetAmount sums
' the line list that matches the order type, and the save and delete overrides throw, so nothing
' is written back.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,OrderDate,Supplier.Name,Employee.Name,NetAmount,Reference,OrderLines", "OrderDate", "Bestilling", "Bestillinger")> _
Public Class StockChangeOrder : Inherits ObjectBase


    Private mConfirmedDelivery As Boolean

    Private mSentToSupplier As Boolean
    Private mDeliveryDate As DateTime
    Private mFreight As Decimal
    Private mLocationID As Integer
    Private mSupplier As Supplier
    Private mSupplierID As Integer
    Private mReference As String
    Private mEmployee As Employee
    Private mEmployeeID As Integer

    ''' <summary>
    ''' Order kind code: 0, 1 and 2 choose the label in OrderType, and 0 and 1 choose the line list
    ''' class and the summing loop in NetAmount.
    ''' </summary>
    Private mOrderType As Integer

    Private mOrderdate As DateTime
    ''' <summary>
    ''' Typed as Object so it can hold either line list class, which makes calls such as Fill and
    ''' Clear on it late-bound.
    ''' </summary>
    Private mOrderLines As Object
    Private mAllRecieved As Boolean

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' An ID of 0 skips the lookup; a lookup that returns False also falls back to Init, so the
        ' object starts from defaults either way.
        If ID = 0 OrElse Not Fetch("PurchaseOrderID=" & ID) Then
            Init()
        End If
    End Sub


    <ALTALIOAttribute(2, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee() As Employee
        Get
            ' Built on first read from the stored ID and then kept, so Fill and FetchMe change its
            ' ID rather than replacing it.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                mEmployee.SetDenyCreate(True)
            End If
            Return mEmployee
        End Get
    End Property
    <ALTALIOAttribute(2, "", 100, "Leverandør")> _
    Public ReadOnly Property Supplier() As Supplier
        Get
            If mSupplier Is Nothing Then
                mSupplier = New Supplier(mSupplierID)
                mSupplier.SetDenyCreate(True)
            End If
            Return mSupplier
        End Get
    End Property
    <ALTALIOAttribute(0, "", 100, "OrdreType")> _
    Public ReadOnly Property OrderType() As String
        Get
            ' Any code outside 0 to 2 yields the unknown label instead of an error.
            Select Case mOrderType
                Case 0 : Return "Bestilling"
                Case 1 : Return "Telling"
                Case 2 : Return "Lageroverføring"
                Case Else : Return "*Ukjent*"
            End Select

        End Get
    End Property
    <ALTALIOAttribute(3, "", 100, "Ordrelinjer")> _
    Public ReadOnly Property OrderLines() As Object
        Get
            ' The list class is chosen from the order type at the moment of the first read and
            ' then cached; for codes other than 0 and 1 nothing is built and the getter returns
            ' Nothing.
            If mOrderLines Is Nothing Then
                Select Case mOrderType
                    Case 0
                        mOrderLines = New SmartList(Of PurchaseOrderLine)(New PurchaseOrder(mID))
                    Case 1
                        mOrderLines = New SmartList(Of StockOrderLine)(New StockOrder(mID))

                End Select
            End If
            Return mOrderLines
        End Get
    End Property
    <ALTALIOAttribute(0, "d", 70, "Ordredato")> _
    Public ReadOnly Property OrderDate() As DateTime
        Get
            Return mOrderdate
        End Get
    End Property
    ''' <summary>
    ''' The property has no As clause, so the Decimal sum is returned as Object.
    ''' </summary>
    <ALTALIOAttribute(0, "n", 70, "Nettobeløp")>
    Public ReadOnly Property NetAmount()
        Get
            Dim Res As Decimal = 0.0
            ' Lines are loaded through OrderLines on demand; for example, two purchase lines of
            ' 100.50 and 49.50 give 150.00, and any code other than 0 or 1 gives 0.
            Select Case mOrderType
                Case 0
                    For Each Item As PurchaseOrderLine In OrderLines
                        Res += Item.NetAmount
                    Next
                Case 1
                    For Each Item As StockOrderLine In OrderLines
                        Res += Item.NetAmount
                    Next


            End Select
            Return Res
        End Get
    End Property
    <ALTALIOAttribute(0, "", 60, "Alt mottat")> _
    Public ReadOnly Property AllRecieved() As Boolean
        Get
            Return mAllRecieved
        End Get
    End Property

    <ALTALIOAttribute(0, "", 60, "Lager ID")> _
    Public ReadOnly Property LocationID() As Integer
        Get
            Return mLocationID
        End Get
    End Property
    <ALTALIOAttribute(0, "d", 70, "Leveringsdato")> _
    Public ReadOnly Property DeliveryDate() As Date
        Get
            Return mDeliveryDate
        End Get
    End Property

    <ALTALIOAttribute(0, "", 100, "Merket")> _
    Public ReadOnly Property Reference() As String
        Get
            Return mReference
        End Get
    End Property
    <ALTALIOAttribute(0, "", 40, "Sendt")> _
    Public ReadOnly Property SentToSupplier() As Boolean
        Get
            Return mSentToSupplier
        End Get
    End Property
    <ALTALIOAttribute(0, "", 100, "Bekreftet lev.dato")> _
    Public ReadOnly Property ConfirmedDelivery() As Boolean
        Get
            Return mConfirmedDelivery
        End Get
    End Property
    ''' <summary>
    ''' Deleting always fails with a WarningException.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Throw New WarningException("Kan ikke slette en endringsordre")
    End Sub

    Public Overrides Function Fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        ' A caller can pass a reader that is already open; only when none is given is a new query
        ' built, with the optional filter appended as a where clause.
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate, AllRecieved, LocationId, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery from PurchaseOrders"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Only one row is read per call and the reader stays open on success, so calling again
        ' with the same reader moves to the next row; when no row is left the reader is closed and
        ' False is returned.
        If SqlReader.Read Then
            ' Column indexes follow the select list order, so changing that list means changing
            ' these indexes too.
            mID = SqlReader(0)
            mSupplierID = IsNull(SqlReader(1), 0)
            mEmployeeID = IsNull(SqlReader(2), 0)
            mOrderType = IsNull(SqlReader(3), 0)
            mOrderdate = IsNull(SqlReader(4), Date.Today)
            mAllRecieved = IsNull(SqlReader(5), 0)
            mLocationID = IsNull(SqlReader(6), 0)
            ' A missing delivery date takes the order date, which is why the order date has to be
            ' read first.
            mDeliveryDate = IsNull(SqlReader(7), mOrderdate)
            mReference = IsNull(SqlReader(8), String.Empty)
            mSentToSupplier = IsNull(SqlReader(9), False)
            mConfirmedDelivery = IsNull(SqlReader(10), False)

            ' Objects that were already built get the new IDs so they track the loaded row.
            If mSupplier IsNot Nothing Then mSupplier.ID = mSupplierID
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID

            If mOrderLines IsNot Nothing Then
                mOrderLines.Fill(Me)
            End If
            ' The state is marked unchanged before the change events are raised, so listeners see
            ' a clean object.
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange()
            Fill = True
        Else
            SqlReader.Close()
            Fill = False
        End If

    End Function

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate, AllRecieved, LocationId, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery from PurchaseOrders"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            mSupplierID = IsNull(SqlReader(1), 0)
            mEmployeeID = IsNull(SqlReader(2), 0)
            mOrderType = IsNull(SqlReader(3), 0)
            mOrderdate = IsNull(SqlReader(4), Date.Today)
            mAllRecieved = IsNull(SqlReader(5), 0)
            mLocationID = IsNull(SqlReader(6), 0)
            mDeliveryDate = IsNull(SqlReader(7), mOrderdate)
            mReference = IsNull(SqlReader(8), String.Empty)
            mSentToSupplier = IsNull(SqlReader(9), False)
            mConfirmedDelivery = IsNull(SqlReader(10), False)

            ' Closing happens before the line list is refilled; because of CloseConnection it also
            ' closes SqlCon.
            If CloseReader Then
                SqlReader.Close()
            End If
            If mSupplier IsNot Nothing Then mSupplier.ID = mSupplierID
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mOrderLines IsNot Nothing Then
                mOrderLines.Fill(Me)
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange()
            FetchMe = True
        Else
            SqlReader.Close()
            FetchMe = False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' Visual Basic names are case-insensitive, so mOrderDate and mOrderdate name the same
        ' field.
        mSqlId = "PurchaseOrderID"
        mOrderDate = Date.Today
        ' The delivery date starts equal to the order date, matching the fallback used when
        ' loading.
        mDeliveryDate = mOrderdate
        mReference = String.Empty
        mIsValid = True
    End Sub

    Protected Overrides Sub ClearMe()
        ' Built child objects are cleared in place rather than dropped, so any references already
        ' handed out stay valid.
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
    ''' Saving always fails with a WarningException.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        Throw New WarningException("Kan ikke lagre en endringsordre")
    End Sub
End Class
