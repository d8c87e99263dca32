' Keeps a purchase order in memory, loads it from and saves it to the PurchaseOrders table over
' the inherited SqlCon connection, and owns a SmartList of PurchaseOrderLine children. Employee,
' Supplier, Currency and the line list are created only on first access, and their events (ID
' changes, list changes, validity and change flags) feed back into ValidateMe, SetIsChanged and
' property notifications on the order. Totals such as NetAmount and the receive amounts are summed
' from the lines on each read and are not kept in fields. Events raised by single lines (article
' choice, size/colour choice, serial numbers) are raised again from the order, so a form only has
' to listen to the order. The packing list number, the two count switches, the default discount
' and NoMoreToReceive live only in memory and are never written as columns.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ID,OrderDate,Supplier.Name,Employee.Name,NetAmount,Reference,OrderLines", "OrderDate", "Bestilling", "Bestillinger")> _
Public Class PurchaseOrder
Inherits ObjectBase
Implements IDataErrorInfo
	Private mCurrency As Currency
	Private mPackingListNo As Integer ' Not database field
	Private mNoMoreToReceive As Boolean ' Is not saved in database
	Private mConfirmedDelivery As Boolean
	''' <summary>
	''' Nothing here means the discount has not yet been taken from the supplier. The
	''' DefaultDiscount getter fills it on first read.
	''' </summary>
	Private mDefaultDiscount As Decimal? ' Is not saved in database

	Private mSetCount As Boolean ' Not saved in database
	Private mSetReceiveCount As Boolean ' Not saved in database
	Private mSentToSupplier As Boolean
	Private mDeliveryDate As Date
	Private mLocationID As Integer
	Private mSupplier As Supplier
	Private mSupplierID As Integer
	Private mReference As String
	Private mEmployee As Employee
	Private mEmployeeID As Integer
	Private mOrderType As Integer
	Private mOrderdate As Date
	Private mOrderLines As SmartList(Of PurchaseOrderLine)
	''' <summary>
	''' Loaded from the database and exposed read-only. SaveMe works out the saved column from the
	''' lines instead of from this field.
	''' </summary>
	Private mAllRecieved As Boolean
	''' <summary>
	''' Validation messages joined by newlines, rebuilt by ValidateMe. An empty string means the
	''' order is valid.
	''' </summary>
	Private mError As String

	Sub New()
		Init()
	End Sub

	Sub New(ByVal ID As Integer)
		' For ID 42 the filter is "PurchaseOrderID=42". When ID is 0 or Fetch reports no row, Init
		' resets the object, so a failed lookup leaves a blank order rather than a partly filled
		' one.
		If ID = 0 OrElse Not Fetch("PurchaseOrderID=" & CStr(ID)) Then Init()
	End Sub

	<ALTALIOAttribute(PropertyType.Reference, "", 100, "Medarbeider")> _
	Public ReadOnly Property Employee() As Employee
		Get
			' Created once from the stored ID, so the IdChanged handler is attached only once per
			' Employee instance.
			If mEmployee Is Nothing Then
				mEmployee = New Employee(mEmployeeID)
				AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
			End If
			Return mEmployee
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Reference, "", 100, "Leverandør")> _
	Public ReadOnly Property Supplier() As Supplier
		Get
			If mSupplier Is Nothing Then
				mSupplier = New Supplier(mSupplierID)
				mSupplier.SetDenyCreate(True)
				' Supplier ID changes go to ChildrenIdChanged, which refreshes mDefaultDiscount
				' but leaves the discounts already set on the lines unchanged.
				AddHandler mSupplier.IdChanged, AddressOf ChildrenIdChanged
			End If
			Return mSupplier
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "", 100, "Ordretype")> _
	Public Property OrderType() As Integer
		Get
			Return mOrderType
		End Get
		Set(ByVal Value As Integer)
			If ChangeProperty(mOrderType, Value) Then OnPropertyChange("OrderType")
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.List, "", 100, "Ordrelinjer")> _
	Public ReadOnly Property OrderLines() As SmartList(Of PurchaseOrderLine)
		Get
			' Fill and FetchMe reload lines only when this list already exists, so an order whose
			' lines were never read does not load them while being fetched.
			If mOrderLines Is Nothing Then
				mOrderLines = New SmartList(Of PurchaseOrderLine)(Me)
				' Use childrens events to update parent
				AddHandler mOrderLines.NewAdded, AddressOf NewOrderLineAdded
				AddHandler mOrderLines.IsChangedChanged, AddressOf ChildrenIsChanged
				AddHandler mOrderLines.IsValidChanged, AddressOf ChildrenIsValid
				AddHandler mOrderLines.ListChanged, AddressOf OrderLinesChanged
			End If
			Return mOrderLines
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "n", 70, "Netto mottaksbeløp")> _
	Public ReadOnly Property RecieveNetAmount() As Decimal
		Get
			' An order with no lines gives 0, because New Decimal starts at zero.
			Dim Temp As New Decimal
			For Each Line As PurchaseOrderLine In OrderLines
				Temp += Line.RecieveNetAmount
			Next
			Return Temp
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "n", 70, "Mottaksbeløp")> _
	Public ReadOnly Property RecieveAmount() As Decimal
		Get
			Dim Temp As New Decimal
			For Each Line As PurchaseOrderLine In OrderLines
				Temp += Line.RecieveAmount
			Next
			Return Temp
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "n", 70, "Mottaks mva beløp")> _
	Public ReadOnly Property RecieveVatAmount() As Decimal
		Get
			Dim Temp As New Decimal
			For Each Line As PurchaseOrderLine In OrderLines
				Temp += Line.RecieveVatAmount
			Next
			Return Temp
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "n", 70, "Frakt beløp")> _
	Public Property RecieveFreight() As Decimal
		Get
			Dim Retur As New Decimal
			For Each Line As PurchaseOrderLine In OrderLines
				Retur += Line.RecieveFreight
			Next
			Return Retur
		End Get
		Set(ByVal Value As Decimal)
			' Freight is split in proportion to each line's net receive amount. For example, 100
			' across lines with net 300 and 700 gives a rate of 0.1, so the lines get 30 and 70.
			' When the net total is 0 the split is even, so 100 over 4 lines gives 25 each. With
			' no lines nothing is stored, and the getter keeps returning 0.
			If RecieveNetAmount <> 0 Then
				Dim Rate As Decimal = Value / RecieveNetAmount
				' List events are held back while the lines change, so bound controls refresh once
				' through ResetBindings instead of once per line.
				OrderLines.RaiseListChangedEvents = False
				For Each Line As PurchaseOrderLine In OrderLines
					Line.RecieveFreight = Line.RecieveNetAmount * Rate
				Next
				OrderLines.RaiseListChangedEvents = True
				OrderLines.ResetBindings()
			ElseIf OrderLines.Count > 0 Then
				Dim Rate As Decimal = Value / OrderLines.Count
				OrderLines.RaiseListChangedEvents = False
				For Each Line As PurchaseOrderLine In OrderLines
					Line.RecieveFreight = Rate
				Next
				OrderLines.RaiseListChangedEvents = True
				OrderLines.ResetBindings()
			End If
			' An empty property name is the binding convention for "all properties", so every
			' total derived from the lines is re-read.
			OnPropertyChange(String.Empty)
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Value, "d", 70, "Ordredato")> _
	Public Property OrderDate() As Date
		Get
			Return mOrderdate
		End Get
		Set(ByVal Value As Date)
			If ChangeProperty(mOrderdate, Value) Then OnPropertyChange("Orderdate")
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Value, "n", 70, "Nettobeløp")> _
	Public ReadOnly Property NetAmount() As Decimal
		Get
			Dim Temp As New Decimal
			For Each Line As PurchaseOrderLine In OrderLines
				Temp += Line.NetAmount
			Next
			Return Temp
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "", 60, "Alt mottat")> _
	Public ReadOnly Property AllRecieved() As Boolean
		Get
			Return mAllRecieved
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "", 60, "Lager ID")> _
	Public Property LocationID() As Integer
		Get
			Return mLocationID
		End Get
		Set(ByVal Value As Integer)
			If ChangeProperty(mLocationID, Value) Then OnPropertyChange("LocationID")
			' Each line gets the value even when ChangeProperty reports no change, so the lines
			' are brought back in line with the order on every set.
			For Each Line As PurchaseOrderLine In OrderLines
				Line.LocationID = Value
			Next
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Value, "d", 70, "Leveringsdato")> _
	Public Property DeliveryDate() As Date
		Get
			Return mDeliveryDate
		End Get
		Set(ByVal value As Date)
			' mDeliveryDate already holds the new value when the loop runs, so each line's
			' PurchaseDate receives the new date.
			If ChangeProperty(mDeliveryDate, value) Then
				OrderLines.RaiseListChangedEvents = False
				For Each Line As PurchaseOrderLine In OrderLines
					Line.PurchaseDate = mDeliveryDate
				Next
				OrderLines.RaiseListChangedEvents = True
				OrderLines.ResetBindings()
				OnPropertyChange("DelivertyDate")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Value, "", 100, "Merket")> _
	Public Property Reference() As String
		Get
			Return mReference
		End Get
		Set(ByVal value As String)
			If ChangeProperty(mReference, value) Then OnPropertyChange("Reference")
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Value, "", 40, "Sendt")> _
	Public Property SentToSupplier() As Boolean
		Get
			Return mSentToSupplier
		End Get
		Set(ByVal value As Boolean)
			If ChangeProperty(mSentToSupplier, value) Then OnPropertyChange("SentToSupplier")
		End Set
	End Property


	<ALTALIOAttribute(PropertyType.Value, "", 100, "Std. rabatt")> _
	Public Property DefaultDiscount() As Decimal
		Get
			' Reading Supplier here creates the supplier object from mSupplierID if it does not
			' exist yet.
			If Not mDefaultDiscount.HasValue Then mDefaultDiscount = Supplier.DefaultDiscount
			Return mDefaultDiscount.Value
		End Get
		Set(ByVal value As Decimal)
			' The type argument is given because the field is nullable while the property is not.
			If ChangeProperty(Of Decimal?)(mDefaultDiscount, value) Then OnPropertyChange("DefaultDiscount")
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Value, "", 100, "Bekreftet lev.dato")> _
	Public Property ConfirmedDelivery() As Boolean
		Get
			Return mConfirmedDelivery
		End Get
		Set(ByVal value As Boolean)
			If ChangeProperty(mConfirmedDelivery, value) Then
				OrderLines.RaiseListChangedEvents = False
				For Each Line As PurchaseOrderLine In OrderLines
					' Clearing the date first means the second assignment is always a real change
					' for each line, even when its PurchaseDate already equals the delivery date.
					Line.PurchaseDate = Nothing
					Line.PurchaseDate = mDeliveryDate
				Next
				OrderLines.RaiseListChangedEvents = True
				OrderLines.ResetBindings()
				OnPropertyChange("ConfirmedDelivery")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Value, "", 100, "Slett rest etter mottak")> _
	Public Property NoMoreToReceive() As Boolean
		Get
			Return mNoMoreToReceive
		End Get
		Set(ByVal value As Boolean)
			If ChangeProperty(mNoMoreToReceive, value) Then OnPropertyChange("NoMoreToReceive")
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Reference, "", 70, "Valuta")> _
	Public ReadOnly Property Currency() As Currency
		Get
			' Created empty with no ID. Neither Fill, FetchMe nor SaveMe reads or writes a
			' currency column.
			If mCurrency Is Nothing Then
				mCurrency = New Currency
				AddHandler mCurrency.IdChanged, AddressOf ChildrenIdChanged
			End If
			Return mCurrency
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Value, "n", 70, "Valutabeløp")> _
	Public ReadOnly Property RecieveCurrencyAmount() As Decimal
		Get
			Dim Temp As New Decimal
			For Each Line As PurchaseOrderLine In OrderLines
				Temp += Line.CurrencyAmount
			Next
			Return Temp
		End Get
	End Property

#Region " Implementations "

	Protected Overrides Sub DeleteMe()
		' Get SmartList to set all children to be deleted
		OrderLines.MarkItemsDeleted()
		OrderLines.AcceptChanges()
		'Delete Me
		If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
		Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
		Cmd.Parameters.AddWithValue("PurchaseOrderID", mID)
		Cmd.CommandText = "Delete from PurchaseOrders where PurchaseOrderID=@PurchaseOrderID"
		Try
			Cmd.ExecuteNonQuery()
		Catch e As SqlClient.SqlException
			If e.Number = 547 Then
				'A foreign key constraint fails
				Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(e.Message)))
			Else
				Throw
			End If
		Finally
			SqlCon.Close()
		End Try
	End Sub

	''' <summary>
	''' Works either on a reader the caller supplies, for example when stepping through many orders,
	''' or on one it opens itself. Each call reads one row. The reader stays open after a row, so
	''' the caller can call again, and it is closed once no rows remain.
	''' </summary>
	Public Overrides Function Fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
		If SqlReader Is Nothing Then
			Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
			Cmd.CommandText = _
				"Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate," & _
				" AllRecieved, RowVersion, DeliveryDate, Reference, SentToSupplier" & _
				", ConfirmedDelivery" & _
				" from PurchaseOrders"
			' A non-empty filter replaces the ordertype=0 restriction completely, unlike in
			' FetchMe.
			If Filter <> "" Then
				Cmd.CommandText &= " where " & Filter
			Else
				Cmd.CommandText &= " where ordertype=0"
			End If
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			' CloseConnection makes closing the reader also close SqlCon.
			SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
		End If
		If SqlReader.Read Then
			' The indexes must match the column order of the SELECT above.
			mID = SqlReader(0)
			mSupplierID = IsNull(SqlReader(1), 0)
			mEmployeeID = IsNull(SqlReader(2), 0)
			mOrderType = IsNull(SqlReader(3), 0)
			mOrderdate = IsNull(SqlReader(4), Date.Today)
			mAllRecieved = IsNull(SqlReader(5), False)
			mRowVersion = SqlReader.GetValue(6)
			' A missing delivery date falls back to the order date read just above, so these two
			' assignments must stay in this order.
			mDeliveryDate = IsNull(SqlReader(7), mOrderdate)
			mReference = IsNull(SqlReader(8), String.Empty)
			mSentToSupplier = IsNull(SqlReader(9), False)
			mConfirmedDelivery = IsNull(SqlReader(10), False)
			' Child objects that already exist are pointed at the new IDs. Those not yet created
			' load from the IDs when first read.
			If mSupplier IsNot Nothing Then mSupplier.ID = mSupplierID
			If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
			If mOrderLines IsNot Nothing Then
				mOrderLines.Fill(Me)
				' Lines loaded by Fill get the same forwarding handlers that NewOrderLineAdded and
				' AddOrderLine attach to lines added later.
				HookOrderLineEvents()
			End If
			SetObjectState(ObjectStateEnum.Exists)
			' The fields above were set directly, so the object is marked unchanged before it is
			' validated and listeners are told about the new ID and values.
			SetIsChanged(False)
			ValidateMe()
			OnIdChanged()
			OnPropertyChange(String.Empty)
			Return True
		Else
			SqlReader.Close()
			Return False
		End If
	End Function

	''' <summary>
	''' Unlike Fill, this always limits the query to ordertype=0 and puts the caller's filter in
	''' parentheses. For example, "A or B" becomes "where ordertype=0 and (A or B)", so an or in the
	''' filter cannot bypass the restriction.
	''' </summary>
	Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
		If SqlReader Is Nothing Then
			Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
			Cmd.CommandText = _
				"Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate," & _
				" AllRecieved, RowVersion, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery from PurchaseOrders"
			If Filter <> "" Then
				Cmd.CommandText = Cmd.CommandText & " where ordertype=0 and (" & Filter & ")"
			Else
				Cmd.CommandText = Cmd.CommandText & " where ordertype=0"
			End If
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
		End If
		If SqlReader.Read Then
			mID = SqlReader(0)
			mSupplierID = IsNull(SqlReader(1), 0)
			mEmployeeID = IsNull(SqlReader(2), 0)
			mOrderType = IsNull(SqlReader(3), 0)
			mOrderdate = IsNull(SqlReader(4), Date.Today)
			mAllRecieved = IsNull(SqlReader(5), False)
			mRowVersion = SqlReader.GetValue(6)
			mDeliveryDate = IsNull(SqlReader(7), mOrderdate)
			' A null Reference or SentToSupplier keeps the current in-memory value, whereas Fill
			' uses an empty string and False.
			mReference = IsNull(SqlReader(8), mReference)
			mSentToSupplier = IsNull(SqlReader(9), mSentToSupplier)
			mConfirmedDelivery = IsNull(SqlReader(10), False)
			' When CloseReader is set, only one row is taken. If this method opened the reader,
			' closing it also closes the connection.
			If CloseReader Then SqlReader.Close()
			If mSupplier IsNot Nothing Then mSupplier.ID = mSupplierID
			If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
			If mOrderLines IsNot Nothing Then
				mOrderLines.Fill(Me)
				HookOrderLineEvents()
			End If
			SetObjectState(ObjectStateEnum.Exists)
			SetIsChanged(False)
			ValidateMe()
			OnIdChanged()
			OnPropertyChange(String.Empty)
			Return True
		Else
			SqlReader.Close()
			Return False
		End If
	End Function

	Protected Overrides Sub InitMe()
		' Names the key column, which the base class uses.
		mSqlID = "PurchaseOrderID"
		mOrderdate = Date.Today
		mDeliveryDate = mOrderdate
		mReference = String.Empty
		' No supplier or employee is set yet, so a new order starts invalid.
		ValidateMe()
	End Sub

	Protected Overrides Sub ClearMe()
		If mEmployee IsNot Nothing Then mEmployee.Clear()
		If mOrderLines IsNot Nothing Then mOrderLines.Clear()
		If mSupplier IsNot Nothing Then mSupplier.Clear()
		If mCurrency IsNot Nothing Then mCurrency.Clear()
		' Assigning Nothing to these value-type fields gives 0 or False.
		mEmployeeID = Nothing
		mSupplierID = Nothing
		mPackingListNo = Nothing
		mAllRecieved = Nothing
		mOrderType = Nothing
		mSentToSupplier = Nothing
		mConfirmedDelivery = Nothing
		mOrderdate = Date.Today
		mDeliveryDate = mOrderdate
		mReference = String.Empty
		ValidateMe()
	End Sub

	Protected Overrides Sub SaveMe()
		' An invalid order is not written. The WarningException carries the messages collected by
		' ValidateMe.
		If IsValid Then
			'Save Me
			Dim Comm As SqlClient.SqlCommand
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Comm = SqlCon.CreateCommand
			Comm.Parameters.AddWithValue("SupplierID", IsNullIDDB(mSupplier, mSupplierID))
			Comm.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
			Comm.Parameters.AddWithValue("OrderType", mOrderType)
			Comm.Parameters.AddWithValue("OrderDate", mOrderdate)
			' Starts as True and drops to False as soon as any line still has a count left to
			' receive. For example, outstanding counts 0 and 3 save False.
			Comm.Parameters.AddWithValue("AllRecieved", True)
			Comm.Parameters.AddWithValue("DeliveryDate", mDeliveryDate)
			Comm.Parameters.AddWithValue("Reference", mReference)
			Comm.Parameters.AddWithValue("SentToSupplier", mSentToSupplier)
			Comm.Parameters.AddWithValue("ConfirmedDelivery", mConfirmedDelivery)
			If mNoMoreToReceive Then
				' With NoMoreToReceive set, every line's outstanding count is zeroed first, so the
				' order is saved as fully received.
				ResetToRecieveCount()
			Else
				For Each Line As PurchaseOrderLine In OrderLines
					If Line.ToRecieveCount > 0 Then
						Comm.Parameters("AllRecieved").Value = False
						Exit For
					End If
				Next
			End If
			' An ID of 0 means the row does not exist yet. The OUTPUT clause returns the new key
			' and RowVersion in a single round trip.
			If mID = Nothing Then
				Comm.CommandText = "Insert into PurchaseOrders (SupplierID, EmployeeID, OrderType, OrderDate," & _
				" AllRecieved, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery)" & _
				" output inserted.PurchaseOrderID, inserted.RowVersion" & _
				" values (@SupplierID, @EmployeeID, @OrderType, @OrderDate, @AllRecieved, @DeliveryDate, @Reference, @SentToSupplier, @ConfirmedDelivery)"
				Using SqlReader As SqlClient.SqlDataReader = Comm.ExecuteReader
					SqlReader.Read()
					ChangeProperty(mID, SqlReader.GetInt32(0))
					mRowVersion = SqlReader.GetValue(1)
				End Using
				OnIdChanged()
			Else
				Comm.Parameters.AddWithValue("PurchaseOrderID", mID)
				Comm.Parameters.AddWithValue("RowVersion", mRowVersion)
				' Optimistic concurrency: the row is updated only if its RowVersion still matches
				' the one loaded. If another user has saved in between, no row matches,
				' ExecuteScalar returns Nothing, and the save fails with a warning.
				Comm.CommandText = "Update PurchaseOrders set SupplierID=@SupplierID, EmployeeID=@EmployeeID," & _
				"OrderType=@OrderType, OrderDate=@OrderDate, AllRecieved=@AllRecieved," & _
				" DeliveryDate=@DeliveryDate, Reference=@Reference, SentToSupplier=@SentToSupplier, ConfirmedDelivery=@ConfirmedDelivery output inserted.RowVersion" & _
				" where PurchaseOrderID=@PurchaseOrderID and RowVersion=@RowVersion"
				Dim NewVersion As Object = Comm.ExecuteScalar()
				If NewVersion Is Nothing Then
					' The connection is closed before throwing, because the Close after this block
					' is skipped.
					SqlCon.Close()
					Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
				Else
					mRowVersion = NewVersion
				End If
			End If
			SqlCon.Close()
			' The lines commit only after the order row has been written, and only if the list was
			' ever created.
			If mOrderLines IsNot Nothing Then mOrderLines.AcceptChanges()
		Else
			Throw New WarningException("Bestillingen er ikke gyldig" & vbNewLine & mError)
		End If
	End Sub

	Public Sub SetPackingListNo(ByVal value As Integer)
		mPackingListNo = value
	End Sub

	Public Function GetPackingListNo() As Integer
		Return mPackingListNo
	End Function

	''' <summary>
	''' Sets each line's receive count to its outstanding count, so a line with 5 left to receive
	''' gets RecieveCount 5.
	''' </summary>
	Public Sub SetRecieveCount()
		OrderLines.RaiseListChangedEvents = False
		For Each Line As PurchaseOrderLine In OrderLines
			Line.RecieveCount = Line.ToRecieveCount
		Next
		OrderLines.RaiseListChangedEvents = True
		OrderLines.ResetBindings()
		OnPropertyChange(String.Empty)
	End Sub

	Public Sub ResetRecieveCount()
		OrderLines.RaiseListChangedEvents = False
		For Each Line As PurchaseOrderLine In OrderLines
			Line.RecieveCount = 0
		Next
		OrderLines.RaiseListChangedEvents = True
		OrderLines.ResetBindings()
		OnPropertyChange(String.Empty)
	End Sub

	''' <summary>
	''' Zeroes the outstanding count on every line. SaveMe uses this when NoMoreToReceive is set.
	''' </summary>
	Public Sub ResetToRecieveCount()
		OrderLines.RaiseListChangedEvents = False
		For Each Line As PurchaseOrderLine In OrderLines
			Line.ToRecieveCount = 0
		Next
		OrderLines.RaiseListChangedEvents = True
		OrderLines.ResetBindings()
		OnPropertyChange(String.Empty)
	End Sub

	''' <summary>
	''' These two switches are read by OnChooseSizeColor to decide whether extra size/colour lines
	''' get an ordered count, a receive count, or both.
	''' </summary>
	Public Sub SetSetCount(ByVal Value As Boolean)
		mSetCount = Value
	End Sub
	Public Sub SetSetReceiveCount(ByVal Value As Boolean)
		mSetReceiveCount = Value
	End Sub
	Public Function GetSetCount() As Boolean
		Return mSetCount
	End Function
	Public Function GetSetReceiveCount() As Boolean
		Return mSetReceiveCount
	End Function

	Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
		' A new supplier replaces the cached default discount, so DefaultDiscount follows the
		' current supplier.
		If TypeOf sender Is Supplier Then mDefaultDiscount = mSupplier.DefaultDiscount
		SetIsChanged(True)
		ValidateMe()
		OnPropertyChange(String.Empty)
		' A currency change rebuilds the line bindings so amounts shown per line are read again.
		If TypeOf sender Is Currency Then
			OrderLines.ResetBindings()
		End If
	End Sub

	''' <summary>
	''' Takes the supplier's default discount and writes it onto every existing line, then marks the
	''' order changed.
	''' </summary>
	Protected Sub SupplierIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
		mDefaultDiscount = mSupplier.DefaultDiscount
		For Each Line As PurchaseOrderLine In OrderLines
			Line.Discount = mDefaultDiscount.Value
		Next
		SetIsChanged(True)
		ValidateMe()
		OnPropertyChange(String.Empty)
	End Sub

	Protected Sub ChildrenIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
		' The OR lets a changed child mark the order changed, but a child going back to unchanged
		' never clears the order's flag. For example, an unchanged child on a changed order leaves
		' IsChanged True.
		SetIsChanged(e.NewState Or IsChanged)
	End Sub
	Protected Sub ChildrenIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
		ValidateMe()
	End Sub
	' A change in the children collection
	Protected Sub OrderLinesChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
		ValidateMe()
		OnPropertyChange(String.Empty)
	End Sub
	' Events from children
	Protected Sub NewOrderLineAdded(ByVal sender As Object, ByVal e As Object)
		' The event argument is the newly added line itself.
		Dim NewLine As PurchaseOrderLine = DirectCast(e, PurchaseOrderLine)
		' If we add new lines to the SmartList, we must hook the event
		AddHandler NewLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
		AddHandler NewLine.ChooseSizeColor, AddressOf OnChooseSizeColor
		AddHandler NewLine.ChooseArticle, AddressOf onChooseArticle
		AddHandler NewLine.CreateArticle, AddressOf onCreateArticle
		AddHandler NewLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound

	End Sub

	''' <summary>
	''' Attaches the five forwarding handlers to every line currently in the list. Fill and FetchMe
	''' call it after reloading the lines.
	''' </summary>
	Protected Sub HookOrderLineEvents()
		If mOrderLines IsNot Nothing Then
			For Each mLine As PurchaseOrderLine In mOrderLines
				AddHandler mLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
				AddHandler mLine.ChooseSizeColor, AddressOf OnChooseSizeColor
				AddHandler mLine.ChooseArticle, AddressOf onChooseArticle
				AddHandler mLine.CreateArticle, AddressOf onCreateArticle
				AddHandler mLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
			Next
		End If
	End Sub

	' Parent events
	Public Event SerialNumbersWanted(ByVal sender As Object)
	Event ChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
	Event LastLineSaved(ByVal Value As Integer)
	''' <summary>
	''' The sender passed on is the line, not the order, so listeners can tell which line raised the
	''' event.
	''' </summary>
	Protected Sub OnSerialNumbersWanted(ByVal sender As Object)
		RaiseEvent SerialNumbersWanted(sender)
	End Sub
	Public Sub onChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
		RaiseEvent ChooseArticle(sender, e)
	End Sub

	Public Event ChooseArticle(sender As Object, e As ChooseArticleEventArgs)
	Public Event CreateArticle(sender As Object, e As CreateArticleEventArgs)
	Public Event CreateArticleNotFound(sender As Object, e As CreateArticleEventArgs)
	Public Sub onCreateArticle(sender As Object, e As CreateArticleEventArgs)
		RaiseEvent CreateArticle(sender, e)
	End Sub
	Public Sub onCreateArticleNotFound(sender As Object, e As CreateArticleEventArgs)
		RaiseEvent CreateArticleNotFound(sender, e)
	End Sub


	Protected Sub ValidateMe()
		' Messages are gathered rather than stopping at the first, so Error lists every problem
		' found.
		mError = String.Empty
		If mSupplierID = 0 Then
			' The supplier counts as set if either the stored ID or a loaded Supplier object has
			' an ID.
			If mSupplier Is Nothing OrElse mSupplier.ID = 0 Then
				mError = "Må angi leverandør"
			End If
		End If
		If mEmployeeID = 0 Then
			If mEmployee Is Nothing OrElse mEmployee.ID = Nothing Then
				mError &= vbNewLine & "Må sette medarbeider"
			End If
		End If
		' These line checks run only once the list has been created, so an order whose lines were
		' never read is not flagged as empty.
		If Not mOrderLines Is Nothing AndAlso mOrderLines.Count = 0 Then
			mError &= vbNewLine & "Innkjøpet inneholder ingen linjer..."
		End If
		If Not mOrderLines Is Nothing AndAlso Not mOrderLines.IsValid Then
			mError &= vbNewLine & "En av linjene har en feil"
		End If
		If mError = String.Empty Then
			SetIsValid(True)
		Else
			SetIsValid(False)
		End If
	End Sub

	Public Sub AddOrderLine(ByVal ArticleNo As String)
		' Adds one unit of the article.
		AddOrderLine(ArticleNo, 1)
	End Sub

	Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Integer)
		Dim NewLine As New PurchaseOrderLine(Me)
		AddHandler NewLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
		AddHandler NewLine.ChooseSizeColor, AddressOf OnChooseSizeColor
		AddHandler NewLine.ChooseArticle, AddressOf onChooseArticle
		AddHandler NewLine.CreateArticle, AddressOf onCreateArticle
		AddHandler NewLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
		NewLine.ArticleNo = ArticleNo
		NewLine.Count = Count
		' When an existing line has the same article number, price, description and size/colour,
		' its count is raised and no line is added. For example, adding 2 to a matching line of 3
		' gives 5.
		For Each Line As PurchaseOrderLine In OrderLines
			If NewLine.ArticleNo = Line.ArticleNo _
			AndAlso NewLine.Price = Line.Price _
			AndAlso NewLine.Description = Line.Description _
			AndAlso NewLine.SizeColorID = Line.SizeColorID Then
				Line.Count += Count
				NewLine = Nothing
				Exit Sub
			End If
		Next
		OrderLines.Add(NewLine)
	End Sub

	Public Sub AddOrderLine(ByVal ArticleId As Integer, ByVal SizeColorId As Integer, ByVal LocationId As Integer, ByVal Count As Decimal)
		Dim Line As New PurchaseOrderLine(Me)
		AddHandler Line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
		AddHandler Line.ChooseSizeColor, AddressOf OnChooseSizeColor
		' Setting the article ID loads the article, whose number, name and prices are used below.
		Line.Article.ID = ArticleId
		Line.SizeColorID = SizeColorId
		Line.LocationID = LocationId
		' Here lines are merged on article number, size/colour and location, so the same article
		' at two locations stays on two lines.
		For Each tmpLine As PurchaseOrderLine In OrderLines
			If Line.ArticleNo = tmpLine.ArticleNo _
			AndAlso Line.SizeColorID = tmpLine.SizeColorID _
			AndAlso Line.LocationID = tmpLine.LocationID Then
				tmpLine.Count += Count
				Line = Nothing
				Exit Sub
			End If
		Next
		Line.Description = Line.Article.Name
		If Line.SizeColorID > 0 Then
			Dim SizeColor As New SizeColor(Line.SizeColorID)
			' The description becomes the article name followed by the colour and size names, for
			' example "Name Colour Size".
			Line.Description &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
		End If
		' The list purchase price is preferred. The plain purchase price is used only when the
		' list price is 0.
		If Line.Article.ListPurchasePrice = 0 Then
			Line.Price = Line.Article.PurchasePrice
		Else
			Line.Price = Line.Article.ListPurchasePrice
		End If
		Line.SerialNumbers.Fill(Me)
		' A count of 0 leaves the line's default count and only revalidates the line.
		If Count <> 0 Then
			Line.Count = Count
		Else
			Line.ValidateMe()
		End If
		OrderLines.Add(Line)
	End Sub
	Public Sub ReceiveOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal)
		Dim NewLine As New PurchaseOrderLine(Me)
		AddHandler NewLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
		AddHandler NewLine.ChooseSizeColor, AddressOf OnChooseSizeColor
		AddHandler NewLine.ChooseArticle, AddressOf onChooseArticle
		AddHandler NewLine.CreateArticle, AddressOf onCreateArticle
		AddHandler NewLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
		NewLine.ArticleNo = ArticleNo
		' A match only raises the existing line's receive count. The ordered count is left
		' unchanged.
		For Each Line As PurchaseOrderLine In OrderLines
			If NewLine.ArticleNo = Line.ArticleNo _
			AndAlso NewLine.Description = Line.Description _
			AndAlso NewLine.SizeColorID = Line.SizeColorID Then
				Line.RecieveCount += Count
				NewLine = Nothing
				Exit Sub
			End If
		Next
		' A negative count is recorded as received, but it does not replace the new line's default
		' ordered count.
		If Count > 0 Then
			NewLine.Count = Count
		End If
		NewLine.RecieveCount = Count
		OrderLines.Add(NewLine)
	End Sub
	Public Sub ReceiveOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal, ByVal Price As Decimal?, ByVal Discount As Decimal?, ByVal NoEplToCount As Boolean)
		Dim NewLine As New PurchaseOrderLine(Me)
		AddHandler NewLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
		AddHandler NewLine.ChooseSizeColor, AddressOf OnChooseSizeColor
		AddHandler NewLine.ChooseArticle, AddressOf onChooseArticle
		AddHandler NewLine.CreateArticle, AddressOf onCreateArticle
		AddHandler NewLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
		NewLine.ArticleNo = ArticleNo
		For Each Line As PurchaseOrderLine In OrderLines
			If NewLine.ArticleNo = Line.ArticleNo _
			AndAlso NewLine.Description = Line.Description _
			AndAlso NewLine.SizeColorID = Line.SizeColorID Then
				' A matching line that already has receipts is reused only if both price and
				' discount are equal. If Price or Discount is Nothing, the nullable comparison is
				' not True, so such a line is skipped. For example, a line received at 100 matches
				' another call at 100 but not one at 90, which ends up on a new line.
				If Line.RecieveCount <> 0 Then
					If Not (Line.RecievePrice = Price AndAlso Line.Discount = Discount).GetValueOrDefault() Then
						Continue For
					End If
				End If
				' The EPL count always grows. The receive count grows only when NoEplToCount is
				' False.
				If Not NoEplToCount Then Line.RecieveCount += Count
				Line.SetEPLCount(Line.EPLCount + Count)
				If Price IsNot Nothing Then Line.RecievePrice = Price.Value
				If Discount IsNot Nothing Then Line.Discount = Discount.Value
				NewLine = Nothing
				Exit Sub
			End If
		Next
		' A new line takes the count as its ordered count and as its EPL count. With NoEplToCount
		' set, its receive count starts at 0.
		NewLine.Count = Count
		NewLine.SetEPLCount(Count)
		If Price IsNot Nothing Then
			NewLine.RecievePrice = Price.Value
			NewLine.Price = Price.Value
		End If
		If Discount IsNot Nothing Then NewLine.Discount = Discount.Value
		If Not NoEplToCount Then
			NewLine.RecieveCount = Count
		Else
			NewLine.RecieveCount = 0
		End If

		OrderLines.Add(NewLine)
	End Sub
	Public Sub ReceiveOrderLine(ByVal ArticleId As Integer, ByVal SizeColorId As Integer, ByVal LocationId As Integer, ByVal Count As Decimal)
		Dim Line As New PurchaseOrderLine(Me)
		AddHandler Line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
		AddHandler Line.ChooseSizeColor, AddressOf OnChooseSizeColor
		Line.Article.ID = ArticleId
		Line.SizeColorID = SizeColorId
		Line.LocationID = LocationId
		' Merging works as in the matching AddOrderLine, except that the receive count is raised
		' instead of the ordered count.
		For Each tmpLine As PurchaseOrderLine In OrderLines
			If Line.ArticleNo = tmpLine.ArticleNo _
			AndAlso Line.SizeColorID = tmpLine.SizeColorID _
			AndAlso Line.LocationID = tmpLine.LocationID Then
				tmpLine.RecieveCount += Count
				Line = Nothing
				Exit Sub
			End If
		Next
		Line.Description = Line.Article.Name
		If Line.SizeColorID > 0 Then
			Dim SizeColor As New SizeColor(Line.SizeColorID)
			Line.Description &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
		End If
		If Line.Article.ListPurchasePrice = 0 Then
			Line.Price = Line.Article.PurchasePrice
		Else
			Line.Price = Line.Article.ListPurchasePrice
		End If
		' A new line is received at its purchase price, with the ordered and received counts both
		' set to Count.
		Line.RecievePrice = Line.Price
		Line.Count = Count
		Line.RecieveCount = Count
		OrderLines.Add(Line)
	End Sub
#End Region

#Region " IDataErrorInfo implementations "
	ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
		Get
			Return mError
		End Get
	End Property

	ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
		Get
			' No per-column messages are given, so bound controls see only the object-level Error
			' text.
			Return String.Empty
		End Get
	End Property

#End Region

#Region " Children events "

	Public Sub OnChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
		' The event is raised first, so a handler can fill AdditionalSizeColors. Each extra entry
		' then becomes its own line.
		RaiseEvent ChooseSizeColor(sender, e)
		If Not e.AdditionalSizeColors Is Nothing AndAlso e.AdditionalSizeColors.Count > 0 Then
			For Each Item As SizeColorCount In e.AdditionalSizeColors
				Dim NewOrderLine As New PurchaseOrderLine(Me)
				AddHandler NewOrderLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
				AddHandler NewOrderLine.ChooseSizeColor, AddressOf SetSizeColor
				' mSizeColorToSet must be set before ArticleNo is assigned. If the new line asks
				' for a size/colour while taking the article number, SetSizeColor then answers
				' with this item's ID.
				mSizeColorToSet = Item.SizeColor.ID
				NewOrderLine.ArticleNo = e.Article.ArticleNo
				' The ordered and received counts are filled only when the matching switch set
				' through SetSetCount or SetSetReceiveCount is on.
				If GetSetCount() Then
					NewOrderLine.Count = Item.Count
				End If
				If GetSetReceiveCount() Then
					NewOrderLine.RecieveCount = Item.Count
				End If
				OrderLines.Add(NewOrderLine)
			Next
		End If
	End Sub

	''' <summary>
	''' Shared between the loop in OnChooseSizeColor and SetSizeColor. After the loop it still holds
	''' the last item's size/colour ID.
	''' </summary>
	Private mSizeColorToSet As Integer
	Public Sub SetSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
		e.SizeColorID = mSizeColorToSet
	End Sub

#End Region

End Class
