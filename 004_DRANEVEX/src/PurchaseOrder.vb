' Manages one supplier purchase order row in the PurchaseOrders table together with its order
' lines: Fill or FetchMe loads it, SaveMe writes it with an insert or a row-version-checked
' update, and DeleteMe removes it. Employee, Supplier, Currency and OrderLines are created on
' first access, and their ID, dirty, validity and list events are routed back into ValidateMe and
' change notification, so the order's valid and changed state follow its children. The
' AddOrderLine and ReceiveOrderLine overloads either merge a quantity into a matching existing
' line or append a new one. New lines get handlers that forward their article, size/colour and
' serial-number requests out through this object's own events. Amount totals are summed from the
' lines on every read, and ValidateMe rebuilds mError, which feeds IDataErrorInfo.Error and blocks
' SaveMe while it is not empty.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data.SqlClient
<ALTALIOClass("ID,OrderDate,Supplier.Name,Employee.Name,NetAmount,Reference,OrderLines", "OrderDate", "Bestilling", "Bestillinger")>
Public Class PurchaseOrder
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "Primfields"
    Private mCurrency As Currency
    Private mPackingListNo As Integer
    ''' <summary>
    ''' When True, SaveMe zeroes every line's ToRecieveCount before deciding AllRecieved, so the
    ''' order is stored as fully received.
    ''' </summary>
    Private mNoMoreToReceive As Boolean
    Private mConfirmedDelivery As Boolean
    ''' <summary>
    ''' Nullable so the DefaultDiscount getter can tell "not yet read" from a real value and pull
    ''' the supplier's default only once; the supplier ID handlers overwrite it.
    ''' </summary>
    Private mDefaultDiscount As Nullable(Of Decimal)
    ''' <summary>
    ''' This flag and mSetReceiveCount are read by OnChooseSizeColor to decide whether extra
    ''' size/colour lines get Count, RecieveCount, both or neither.
    ''' </summary>
    Private mSetCount As Boolean
    Private mSetReceiveCount As Boolean
    Private mSentToSupplier As Boolean
    Private mDeliveryDate As DateTime
    Private mLocationID As Integer
    ''' <summary>
    ''' mSupplierID holds the key while the Supplier object has not been created; Fill pushes a
    ''' loaded ID into the object if it exists, and SaveMe passes both to IsNullIDDB. mEmployee and
    ''' mEmployeeID pair the same way.
    ''' </summary>
    Private mSupplier As Supplier
    Private mSupplierID As Integer
    Private mReference As String
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mOrderType As Integer
    Private mOrderdate As DateTime
    Private mOrderLines As SmartList(Of PurchaseOrderLine)
    ''' <summary>
    ''' Loaded from the AllRecieved column and exposed read-only; SaveMe computes the column value
    ''' from the lines instead of from this field.
    ''' </summary>
    Private mAllRecieved As Boolean
    Private mError As String
    ''' <summary>
    ''' Size/colour ID that SetSizeColor hands back to the extra lines created in OnChooseSizeColor.
    ''' </summary>
    Private mSizeColorToSet As Integer
#End Region 'Primfields

#Region "Constructors"
    Public Sub New()
        MyBase.new()
        Init()
    End Sub
    ''' <summary>
    ''' An ID of 0, or an ID for which Fetch finds no row, leaves the object initialised as a new
    ''' order rather than raising an error.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID = 0 OrElse Not Fetch("PurchaseOrderID=" & ID) Then
            Init()
        End If
    End Sub
#End Region 'Constructors

#Region "Methods: ObjectBase"
    ''' <summary>
    ''' Lines are marked deleted and go through AcceptChanges before the header row is deleted.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        OrderLines.MarkItemsDeleted()
        OrderLines.AcceptChanges()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("PurchaseOrderID", mID)
        SqlCmd.CommandText = "Delete from PurchaseOrders where PurchaseOrderID=@PurchaseOrderID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' 547 is SQL Server's constraint-conflict error; it becomes a WarningException naming
            ' the referencing table, and all other SQL errors are rethrown unchanged.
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
    ''' A reader passed in lets a caller step through a multi-row result one order per call; the
    ''' reader stays open after a successful read and is closed only when no row is left. With no
    ''' filter only ordertype 0 is selected, but a given filter replaces that restriction, so any
    ''' order type can match.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As SqlDataReader, Filter As String) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate, AllRecieved, RowVersion, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery from PurchaseOrders"
            If Filter <> "" Then
                SqlCmd.CommandText += " where " & Filter
            Else
                SqlCmd.CommandText += " where ordertype=0"
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties SqlCon to the reader, so closing the reader at the end of the
            ' rows also closes the connection.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Ordinals 0 to 10 must stay in step with the column order of the select above.
            mID = SqlReader(0)
            mSupplierID = IsNull(SqlReader(1), 0)
            mEmployeeID = IsNull(SqlReader(2), 0)
            mOrderType = IsNull(SqlReader(3), 0)
            mOrderdate = IsNull(SqlReader(4), Date.Today)
            mAllRecieved = IsNull(SqlReader(5), False)
            mRowVersion = SqlReader.GetValue(6)
            ' The delivery date falls back to the order date just read, so mOrderdate must be
            ' assigned first; a row with OrderDate 3 May and no DeliveryDate loads both as 3 May.
            mDeliveryDate = IsNull(SqlReader(7), mOrderdate)
            mReference = IsNull(SqlReader(8), String.Empty)
            mSentToSupplier = IsNull(SqlReader(9), False)
            mConfirmedDelivery = IsNull(SqlReader(10), False)
            ' Child objects already created are re-pointed at the loaded IDs; children not yet
            ' created are built from the ID fields on first access.
            If Not mSupplier Is Nothing Then
                mSupplier.ID = mSupplierID
            End If
            If Not mEmployee Is Nothing Then
                mEmployee.ID = mEmployeeID
            End If
            ' Lines are refilled only if the list already exists, and the freshly filled lines
            ' need the forwarding handlers attached again.
            If Not mOrderLines Is Nothing Then
                mOrderLines.Fill(Me)
                HookOrderLineEvents()
            End If
            ' Fields were written directly rather than through the property setters, so the object
            ' is explicitly marked loaded and clean, revalidated, and announced with an empty
            ' property name as a bulk change.
            SetObjectState(IObjectBase.ObjectStateEnum.LoadingCompleted)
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
    ''' Unlike Fill, this always keeps ordertype=0 and wraps the caller's filter in parentheses, so
    ''' "A=1 or B=2" becomes "ordertype=0 and (A=1 or B=2)" and an OR in the filter cannot widen the
    ''' match to other order types.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select PurchaseOrderID, SupplierID, EmployeeID, OrderType, OrderDate, AllRecieved, RowVersion, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery from PurchaseOrders"
            If Filter <> "" Then
                SqlCmd.CommandText += " where ordertype=0 and (" & Filter & ")"
            Else
                SqlCmd.CommandText += " where ordertype=0"
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            mSupplierID = IsNull(SqlReader(1), 0)
            mEmployeeID = IsNull(SqlReader(2), 0)
            mOrderType = IsNull(SqlReader(3), 0)
            mOrderdate = IsNull(SqlReader(4), Date.Today)
            mAllRecieved = IsNull(SqlReader(5), False)
            mRowVersion = SqlReader(6)
            mDeliveryDate = IsNull(SqlReader(7), mOrderdate)
            ' Null Reference and SentToSupplier keep the values the object already held, where
            ' Fill would use an empty string and False.
            mReference = IsNull(SqlReader(8), mReference)
            mSentToSupplier = IsNull(SqlReader(9), mSentToSupplier)
            mConfirmedDelivery = IsNull(SqlReader(10), False)
            ' With CloseReader the reader, and through CloseConnection the connection, is closed
            ' right after the one row is read.
            If CloseReader Then
                SqlReader.Close()
            End If
            If Not mSupplier Is Nothing Then
                mSupplier.ID = mSupplierID
            End If
            If Not mEmployee Is Nothing Then
                mEmployee.ID = mEmployeeID
            End If
            If Not mOrderLines Is Nothing Then
                mOrderLines.Fill(Me)
                HookOrderLineEvents()
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.LoadingCompleted)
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
    ''' mSqlId names the key column used by the base class; a new order is dated today and expected
    ''' for delivery the same day.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "PurchaseOrderID"
        mOrderdate = Date.Today
        mDeliveryDate = mOrderdate
        mReference = String.Empty
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Child objects are cleared in place rather than replaced, so the handlers attached when they
    ''' were created stay connected. mNoMoreToReceive, mLocationID, mDefaultDiscount and the
    ''' size/colour flags are left as they were.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        If Not mEmployee Is Nothing Then mEmployee.Clear()
        If Not mOrderLines Is Nothing Then mOrderLines.Clear()
        If Not mSupplier Is Nothing Then mSupplier.Clear()
        If Not mCurrency Is Nothing Then mCurrency.Clear()
        mEmployeeID = 0
        mSupplierID = 0
        mPackingListNo = 0
        mAllRecieved = False
        mOrderType = 0
        mSentToSupplier = False
        mConfirmedDelivery = False
        mOrderdate = Date.Today
        mDeliveryDate = mOrderdate
        mReference = String.Empty
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Only a valid order is written; otherwise a WarningException carries the messages gathered by
    ''' ValidateMe.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("SupplierID", ObjectBase.IsNullIDDB(mSupplier, mSupplierID))
            SqlCmd.Parameters.AddWithValue("EmployeeID", ObjectBase.IsNullIDDB(mEmployee, mEmployeeID))
            SqlCmd.Parameters.AddWithValue("OrderType", mOrderType)
            SqlCmd.Parameters.AddWithValue("OrderDate", mOrderdate)
            ' AllRecieved starts as True and is switched to False as soon as one line still has
            ' ToRecieveCount above zero: lines with 0 and 3 outstanding store False. With
            ' NoMoreToReceive every outstanding count is zeroed first, so True is stored.
            SqlCmd.Parameters.AddWithValue("AllRecieved", True)
            SqlCmd.Parameters.AddWithValue("DeliveryDate", mDeliveryDate)
            SqlCmd.Parameters.AddWithValue("Reference", mReference)
            SqlCmd.Parameters.AddWithValue("SentToSupplier", mSentToSupplier)
            SqlCmd.Parameters.AddWithValue("ConfirmedDelivery", mConfirmedDelivery)
            If mNoMoreToReceive Then
                ResetToRecieveCount()
            Else
                For Each ol As PurchaseOrderLine In OrderLines
                    If ol.ToRecieveCount > 0 Then
                        SqlCmd.Parameters("AllRecieved").Value = False
                        Exit For
                    End If
                Next
            End If
            ' OUTPUT returns the new key and RowVersion in the same round trip, and the new ID is
            ' set through ChangeProperty before OnIdChanged is raised.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into PurchaseOrders (SupplierID, EmployeeID, OrderType, OrderDate, AllRecieved, DeliveryDate, Reference, SentToSupplier, ConfirmedDelivery) output inserted.PurchaseOrderID, inserted.RowVersion " _
                                    & "values (@SupplierID, @EmployeeID, @OrderType, @OrderDate, @AllRecieved, @DeliveryDate, @Reference, @SentToSupplier, @ConfirmedDelivery)"
                Using SqlR As SqlDataReader = SqlCmd.ExecuteReader
                    SqlR.Read()
                    ChangeProperty(mID, SqlR.GetInt32(0))
                    mRowVersion = SqlR.GetValue(1)
                End Using
                OnIdChanged()
            Else
                ' Optimistic concurrency: the update matches only while the stored RowVersion
                ' equals the one loaded. If another user saved or deleted the row, no row is
                ' output and ExecuteScalar returns Nothing.
                SqlCmd.Parameters.AddWithValue("PurchaseOrderID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlCmd.CommandText = "Update PurchaseOrders set SupplierID=@SupplierID, EmployeeID=@EmployeeID,OrderType=@OrderType, OrderDate=@OrderDate, AllRecieved=@AllRecieved, DeliveryDate=@DeliveryDate, Reference=@Reference, SentToSupplier=@SentToSupplier, ConfirmedDelivery=@ConfirmedDelivery output inserted.RowVersion where PurchaseOrderID=@PurchaseOrderID and RowVersion=@RowVersion"
                Dim RowId As Object = SqlCmd.ExecuteScalar
                If RowId Is Nothing Then
                    ' The connection is closed here because the throw skips the Close after the If
                    ' block.
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                End If
                mRowVersion = RowId ' returned from sql
            End If
            SqlCon.Close()
            ' Lines go through AcceptChanges only after the header is inserted or updated, so on a
            ' new order mID is already set by then.
            If Not mOrderLines Is Nothing Then mOrderLines.AcceptChanges()
        Else
            Throw New WarningException("Bestillingen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub
#End Region 'Methods: ObjectBase

#Region "Methods: Public"
    ''' <summary>
    ''' The packing list number lives only in memory; no query in this class reads or writes it.
    ''' </summary>
    Public Sub SetPackingListNo(value As Integer)
        mPackingListNo = value
    End Sub
    Public Function GetPackingListNo() As Integer
        Return mPackingListNo
    End Function
    ''' <summary>
    ''' Copies each line's outstanding quantity into RecieveCount. List events are switched off
    ''' during the loop and one ResetBindings follows, so bound views refresh once instead of once
    ''' per line.
    ''' </summary>
    Public Sub SetRecieveCount()
        OrderLines.RaiseListChangedEvents = False
        For Each ol As PurchaseOrderLine In OrderLines
            ol.RecieveCount = ol.ToRecieveCount
        Next
        OrderLines.RaiseListChangedEvents = True
        OrderLines.ResetBindings()
        OnPropertyChange("")
    End Sub
    Public Sub ResetRecieveCount()
        OrderLines.RaiseListChangedEvents = False
        For Each ol As PurchaseOrderLine In OrderLines
            ol.RecieveCount = 0
        Next
        OrderLines.RaiseListChangedEvents = True
        OrderLines.ResetBindings()
        OnPropertyChange("")
    End Sub
    ''' <summary>
    ''' Zeroes each line's outstanding quantity; SaveMe calls this when NoMoreToReceive is set.
    ''' </summary>
    Public Sub ResetToRecieveCount()
        OrderLines.RaiseListChangedEvents = False
        For Each ol As PurchaseOrderLine In OrderLines
            ol.ToRecieveCount = 0
        Next
        OrderLines.RaiseListChangedEvents = True
        OrderLines.ResetBindings()
        OnPropertyChange("")
    End Sub
    Public Sub SetSetCount(Value As Boolean)
        mSetCount = Value
    End Sub
    Public Sub SetSetReceiveCount(Value As Boolean)
        mSetReceiveCount = Value
    End Sub
    Public Function GetSetCount() As Boolean
        Return mSetCount
    End Function
    Public Function GetSetReceiveCount() As Boolean
        Return mSetReceiveCount
    End Function
    ''' <summary>
    ''' Handles ID changes of Employee, Supplier and Currency. A supplier change only refreshes the
    ''' cached default discount and does not touch line discounts; a currency change also resets the
    ''' line bindings.
    ''' </summary>
    Protected Sub ChildrenIdChanged(sender As Object, e As IdChangedEventArgs)
        If TypeOf sender Is Supplier Then
            mDefaultDiscount = mSupplier.DefaultDiscount
        End If
        SetIsChanged(True)
        ValidateMe()
        OnPropertyChange(String.Empty)
        If TypeOf sender Is Currency Then OrderLines.ResetBindings()
    End Sub
    ''' <summary>
    ''' Unlike ChildrenIdChanged, this also overwrites every line's discount with the supplier's
    ''' default.
    ''' </summary>
    Protected Sub SupplierIdChanged(sender As Object, e As IdChangedEventArgs)
        mDefaultDiscount = mSupplier.DefaultDiscount
        For Each ol As PurchaseOrderLine In OrderLines
            ol.Discount = mDefaultDiscount.Value
        Next
        SetIsChanged(True)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
    Protected Sub ChildrenIsChanged(sender As Object, e As IsChangedChangedEventArgs)
        ' ORing with the current flag means a child reporting clean never clears the order's own
        ' dirty state: an order that is already changed stays changed when a line reports False.
        SetIsChanged(e.NewState Or IsChanged)
    End Sub
    Protected Sub ChildrenIsValid(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub
    Protected Sub OrderLinesChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
    ''' <summary>
    ''' Lines added through the list itself rather than through AddOrderLine get the same forwarding
    ''' handlers here.
    ''' </summary>
    Protected Sub NewOrderLineAdded(sender As Object, e As Object)
        Dim ol As PurchaseOrderLine = e
        AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler ol.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler ol.ChooseArticle, AddressOf onChooseArticle
        AddHandler ol.CreateArticle, AddressOf onCreateArticle
        AddHandler ol.CreateArticleNotFound, AddressOf onCreateArticleNotFound
    End Sub
    ''' <summary>
    ''' Called after a load refills the lines, since those line objects have no handlers yet.
    ''' </summary>
    Protected Sub HookOrderLineEvents()
        If mOrderLines Is Nothing Then ' Was not loaded
            Exit Sub
        End If
        For Each ol As PurchaseOrderLine In mOrderLines
            AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
            AddHandler ol.ChooseSizeColor, AddressOf OnChooseSizeColor
            AddHandler ol.ChooseArticle, AddressOf onChooseArticle
            AddHandler ol.CreateArticle, AddressOf onCreateArticle
            AddHandler ol.CreateArticleNotFound, AddressOf onCreateArticleNotFound
        Next
    End Sub
#End Region 'Methods: Public

#Region "Methods: Private"
    ''' <summary>
    ''' These forwarders let a caller subscribe once on the order instead of on every line.
    ''' </summary>
    Protected Sub OnSerialNumbersWanted(sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub
    Public Sub onChooseArticle(sender As Object, e As ChooseArticleEventArgs)
        RaiseEvent ChooseArticle(sender, e)
    End Sub
    Public Sub onCreateArticle(sender As Object, e As CreateArticleEventArgs)
        RaiseEvent CreateArticle(sender, e)
    End Sub
    Public Sub onCreateArticleNotFound(sender As Object, e As CreateArticleEventArgs)
        RaiseEvent CreateArticleNotFound(sender, e)
    End Sub

    ''' <summary>
    ''' Supplier and employee count as set if either the ID field or the child object carries a
    ''' non-zero ID. The two line checks run only once the OrderLines list exists. Messages are
    ''' joined with line breaks, and any message makes the order invalid.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mSupplierID = 0 AndAlso (mSupplier Is Nothing OrElse mSupplier.ID = 0) Then
            mError = "Må angi leverandør"
        End If
        If mEmployeeID = 0 AndAlso (mEmployee Is Nothing OrElse mEmployee.ID = 0) Then
            mError &= vbCrLf & "Må sette medarbeider"
        End If
        If Not mOrderLines Is Nothing AndAlso mOrderLines.Count = 0 Then
            mError &= vbCrLf & "Innkjøpet inneholder ingen linjer..."
        End If
        If Not mOrderLines Is Nothing AndAlso Not mOrderLines.IsValid Then
            mError &= vbCrLf & "En av linjene har en feil"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Public Sub AddOrderLine(ArticleNo As String)
        AddOrderLine(ArticleNo, 1)
    End Sub
    ''' <summary>
    ''' The merge key is ArticleNo, Price, Description and SizeColorID, compared after ArticleNo is
    ''' assigned on the new line. With an existing PEN line of Count 2, AddOrderLine("PEN", 3)
    ''' leaves one line of Count 5, and the new line is discarded with its handlers.
    ''' </summary>
    Public Sub AddOrderLine(ArticleNo As String, Count As Integer)
        Dim OrdLine As New PurchaseOrderLine(Me)
        AddHandler OrdLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OrdLine.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler OrdLine.ChooseArticle, AddressOf onChooseArticle
        AddHandler OrdLine.CreateArticle, AddressOf onCreateArticle
        AddHandler OrdLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
        OrdLine.ArticleNo = ArticleNo
        OrdLine.Count = Count
        For Each ol As PurchaseOrderLine In OrderLines
            If OrdLine.ArticleNo = ol.ArticleNo AndAlso OrdLine.Price = ol.Price AndAlso OrdLine.Description = ol.Description AndAlso OrdLine.SizeColorID = ol.SizeColorID Then ' Buing 2 PEN for the price 20
                ol.Count += Count
                OrdLine = Nothing
                Exit Sub
            End If
        Next
        OrderLines.Add(OrdLine)
    End Sub
    ''' <summary>
    ''' Keyed by IDs: lines merge on ArticleNo, SizeColorID and LocationID, not on price. Only the
    ''' serial-number and size/colour handlers are attached here.
    ''' </summary>
    Public Sub AddOrderLine(ArticleId As Integer, SizeColorId As Integer, LocationId As Integer, Count As Decimal)
        Dim OrdLine As New PurchaseOrderLine(Me)
        AddHandler OrdLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OrdLine.ChooseSizeColor, AddressOf OnChooseSizeColor
        OrdLine.Article.ID = ArticleId
        OrdLine.SizeColorID = SizeColorId
        OrdLine.LocationID = LocationId
        For Each ol As PurchaseOrderLine In OrderLines
            If OrdLine.ArticleNo = ol.ArticleNo AndAlso OrdLine.SizeColorID = ol.SizeColorID AndAlso OrdLine.LocationID = ol.LocationID Then
                ol.Count += Count
                OrdLine = Nothing
                Exit Sub
            End If
        Next
        ' The description is the article name, followed by the colour and size names when a
        ' size/colour is set.
        OrdLine.Description = OrdLine.Article.Name
        If OrdLine.SizeColorID > 0 Then
            Dim sc As New SizeColor(OrdLine.SizeColorID)
            OrdLine.Description += " " & sc.Color.Name & " " & sc.Size.Name
        End If
        ' The list purchase price wins unless it is zero: list 0 and purchase 45 gives Price 45.
        If OrdLine.Article.ListPurchasePrice = 0 Then
            OrdLine.Price = OrdLine.Article.PurchasePrice
        Else
            OrdLine.Price = OrdLine.Article.ListPurchasePrice
        End If
        OrdLine.SerialNumbers.Fill(Me)

        ' A zero Count is not assigned; the line is validated as it stands instead.
        If Count <> 0 Then
            OrdLine.Count = Count
        Else
            OrdLine.ValidateMe()
        End If
        OrderLines.Add(OrdLine)
    End Sub
    ''' <summary>
    ''' Receiving merges on ArticleNo, Description and SizeColorID and adds to RecieveCount rather
    ''' than Count. A new line gets Count only when the quantity is positive, while RecieveCount
    ''' always takes it.
    ''' </summary>
    Public Sub ReceiveOrderLine(ArticleNo As String, Count As Decimal)
        Dim OrdLine As New PurchaseOrderLine(Me)
        AddHandler OrdLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OrdLine.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler OrdLine.ChooseArticle, AddressOf onChooseArticle
        AddHandler OrdLine.CreateArticle, AddressOf onCreateArticle
        AddHandler OrdLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
        OrdLine.ArticleNo = ArticleNo

        For Each ol As PurchaseOrderLine In OrderLines
            If OrdLine.ArticleNo = ol.ArticleNo AndAlso OrdLine.Description = ol.Description AndAlso OrdLine.SizeColorID = ol.SizeColorID Then
                ol.RecieveCount += Count
                OrdLine = Nothing
                Exit Sub
            End If
        Next
        If Count > 0 Then OrdLine.Count = Count
        OrdLine.RecieveCount = Count
        OrderLines.Add(OrdLine)
    End Sub
    ''' <summary>
    ''' A line matches only if it has nothing received yet, or its receive price and discount equal
    ''' the ones given. A Nothing Price or Discount makes that comparison Nothing, which If treats
    ''' as False, so then only unreceived lines match. NoEplToCount routes the quantity only into
    ''' EPLCount and leaves RecieveCount untouched.
    ''' </summary>
    Public Sub ReceiveOrderLine(ArticleNo As String, Count As Decimal, Price As Decimal?, Discount As Decimal?, NoEplToCount As Boolean)
        Dim OrdLine As New PurchaseOrderLine(Me)
        AddHandler OrdLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OrdLine.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler OrdLine.ChooseArticle, AddressOf onChooseArticle
        AddHandler OrdLine.CreateArticle, AddressOf onCreateArticle
        AddHandler OrdLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
        OrdLine.ArticleNo = ArticleNo

        For Each ol As PurchaseOrderLine In OrderLines
            If OrdLine.ArticleNo = ol.ArticleNo _
                    AndAlso OrdLine.Description = ol.Description _
                    AndAlso OrdLine.SizeColorID = ol.SizeColorID _
                    AndAlso (ol.RecieveCount = 0 OrElse (ol.RecievePrice = Price AndAlso ol.Discount = Discount)) _
                    Then ' Check if price and discunt is equal
                ' With NoEplToCount False, receiving 4 onto a matching line adds 4 to both
                ' RecieveCount and EPLCount.
                If Not NoEplToCount Then
                    ol.RecieveCount += Count
                End If
                ol.SetEPLCount(ol.EPLCount + Count)
                If Price.HasValue Then
                    ol.RecievePrice = Price.Value
                End If
                If Discount.HasValue Then
                    ol.Discount = Discount.Value
                End If
                OrdLine = Nothing 'Avoid Adding orderline
                Exit Sub
            End If
        Next
        ' A new line takes the quantity as ordered and as EPL count, and a given price becomes
        ' both its order price and its receive price.
        OrdLine.Count = Count
        OrdLine.SetEPLCount(Count)
        If Price.HasValue Then
            OrdLine.RecievePrice = Price.Value
            OrdLine.Price = Price.Value
        End If
        If Discount.HasValue Then OrdLine.Discount = Discount.Value
        If Not NoEplToCount Then
            OrdLine.RecieveCount = Count
        Else
            OrdLine.RecieveCount = 0
        End If
        OrderLines.Add(OrdLine)
    End Sub
    ''' <summary>
    ''' ID-based receive: merges like the ID-based AddOrderLine but adds to RecieveCount. A new line
    ''' is priced the same way and gets equal Count, RecieveCount, Price and RecievePrice.
    ''' </summary>
    Public Sub ReceiveOrderLine(ArticleId As Integer, SizeColorId As Integer, LocationId As Integer, Count As Decimal)
        Dim OrdLine As New PurchaseOrderLine(Me)
        AddHandler OrdLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OrdLine.ChooseSizeColor, AddressOf OnChooseSizeColor
        OrdLine.Article.ID = ArticleId
        OrdLine.SizeColorID = SizeColorId
        OrdLine.LocationID = LocationId
        For Each ol As PurchaseOrderLine In OrderLines
            If OrdLine.ArticleNo = ol.ArticleNo AndAlso OrdLine.SizeColorID = ol.SizeColorID AndAlso OrdLine.LocationID = ol.LocationID Then
                ol.RecieveCount += Count
                OrdLine = Nothing
                Exit Sub
            End If
        Next
        OrdLine.Description = OrdLine.Article.Name
        If OrdLine.SizeColorID > 0 Then
            Dim sc As New SizeColor(OrdLine.SizeColorID)
            OrdLine.Description += " " & sc.Color.Name & " " & sc.Size.Name
        End If
        If OrdLine.Article.ListPurchasePrice = 0 Then
            OrdLine.Price = OrdLine.Article.PurchasePrice
        Else
            OrdLine.Price = OrdLine.Article.ListPurchasePrice
        End If
        OrdLine.RecievePrice = OrdLine.Price
        OrdLine.Count = Count
        OrdLine.RecieveCount = Count
        OrderLines.Add(OrdLine)
    End Sub
    ''' <summary>
    ''' Returns the messages built by ValidateMe; Item gives an empty string for every column, so no
    ''' per-field errors are reported.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' The event is raised first so a handler can fill e.AdditionalSizeColors. Each extra entry
    ''' becomes its own line appended without any merge check, with its ChooseSizeColor wired to
    ''' SetSizeColor.
    ''' </summary>
    Public Sub OnChooseSizeColor(sender As Object, e As ChooseSizeColorEventArgs)
        RaiseEvent ChooseSizeColor(sender, e)
        If Not e.AdditionalSizeColors Is Nothing AndAlso e.AdditionalSizeColors.Count > 0 Then
            For Each sz As SizeColorCount In e.AdditionalSizeColors
                Dim ol As New PurchaseOrderLine(Me)
                AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
                AddHandler ol.ChooseSizeColor, AddressOf Me.SetSizeColor
                ' mSizeColorToSet is assigned before ArticleNo, so a size/colour request the line
                ' raises while its article is set is answered with this entry's ID.
                mSizeColorToSet = sz.SizeColor.ID
                ol.ArticleNo = e.Article.ArticleNo
                If GetSetCount() Then
                    ol.Count = sz.Count
                End If
                If GetSetReceiveCount() Then
                    ol.RecieveCount = sz.Count
                End If
                OrderLines.Add(ol)

            Next
        End If

    End Sub
    ''' <summary>
    ''' Answers a new line's size/colour request with the value OnChooseSizeColor stored just
    ''' before.
    ''' </summary>
    Public Sub SetSizeColor(sender As Object, e As ChooseSizeColorEventArgs)
        e.SizeColorID = mSizeColorToSet
    End Sub
#End Region 'Methods: Private

#Region "Properties: Primmary"
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee As Employee
        Get
            ' Created on first access from mEmployeeID, with its ID changes routed to
            ' ChildrenIdChanged.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Leverandør")>
    Public ReadOnly Property Supplier As Supplier
        Get
            ' Created on first access from mSupplierID, with its ID changes routed to
            ' ChildrenIdChanged.
            If mSupplier Is Nothing Then
                mSupplier = New Supplier(mSupplierID)
                mSupplier.SetDenyCreate(True)
                AddHandler mSupplier.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mSupplier
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "", 100, "Ordretype")>
    Public Property OrderType As Integer
        Get
            Return mOrderType
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mOrderType, value) Then OnPropertyChange("OrderType")
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.ChildList, "", 100, "Ordrelinjer")>
    Public ReadOnly Property OrderLines As SmartList(Of PurchaseOrderLine)
        Get
            ' Almost every member reads this property, so reading a total or adding a line creates
            ' the list. From then on ValidateMe also checks for an empty list and invalid lines.
            If mOrderLines Is Nothing Then ' Create new emty list
                mOrderLines = New SmartList(Of PurchaseOrderLine)(Me)
                AddHandler mOrderLines.NewAdded, AddressOf NewOrderLineAdded
                AddHandler mOrderLines.IsChangedChanged, AddressOf ChildrenIsChanged
                AddHandler mOrderLines.IsValidChanged, AddressOf ChildrenIsValid
                AddHandler mOrderLines.ListChanged, AddressOf OrderLinesChanged
            End If
            Return mOrderLines
        End Get
    End Property
    ''' <summary>
    ''' Computed from the lines on every read; none of the totals is cached or stored with the
    ''' header.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Aut, "n", 70, "Netto mottaksbeløp")>
    Public ReadOnly Property RecieveNetAmount As Decimal
        Get
            Dim Sum As Decimal
            For Each ol As PurchaseOrderLine In OrderLines
                Sum += ol.RecieveNetAmount
            Next
            Return Sum
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "n", 70, "Mottaksbeløp")>
    Public ReadOnly Property RecieveAmount As Decimal
        Get
            Dim Sum As Decimal
            For Each ol As PurchaseOrderLine In OrderLines
                Sum += ol.RecieveAmount
            Next
            Return Sum
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "n", 70, "Mottaks mva beløp")>
    Public ReadOnly Property RecieveVatAmount As Decimal
        Get
            Dim Sum As Decimal
            For Each ol As PurchaseOrderLine In OrderLines
                Sum += ol.RecieveVatAmount
            Next
            Return Sum
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "n", 70, "Frakt beløp")>
    Public Property RecieveFreight As Decimal
        Get
            Dim Sum As Decimal
            For Each ol As PurchaseOrderLine In OrderLines
                Sum += ol.RecieveFreight
            Next
            Return Sum
        End Get
        Set(ByVal value As Decimal)
            ' Freight is spread in proportion to each line's net receive amount: 100 over lines of
            ' 300 and 100 gives factor 0.25, so 75 and 25.
            If RecieveNetAmount <> 0 Then
                Dim Factor As Decimal = value / RecieveNetAmount
                OrderLines.RaiseListChangedEvents = False
                For Each ol As PurchaseOrderLine In OrderLines
                    ol.RecieveFreight = ol.RecieveNetAmount * Factor
                Next
                OrderLines.RaiseListChangedEvents = True
                OrderLines.ResetBindings()
            ElseIf OrderLines.Count > 0 Then
                Dim Factor As Decimal = value / OrderLines.Count
                OrderLines.RaiseListChangedEvents = False
                For Each ol As PurchaseOrderLine In OrderLines
                    ol.RecieveFreight = Factor
                Next
                OrderLines.RaiseListChangedEvents = True
                OrderLines.ResetBindings()
            End If
            OnPropertyChange(String.Empty)
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "d", 70, "Ordredato")>
    Public Property OrderDate As DateTime
        Get
            Return mOrderdate
        End Get
        Set(ByVal value As DateTime)
            If ChangeProperty(mOrderdate, value) Then OnPropertyChange("Orderdate")
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "n", 70, "Nettobeløp")>
    Public ReadOnly Property NetAmount As Decimal
        Get
            Dim Sum As Decimal
            For Each ol As PurchaseOrderLine In OrderLines
                Sum += ol.NetAmount
            Next
            Return Sum
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "", 60, "Alt mottat")>
    Public ReadOnly Property AllRecieved As Boolean
        Get
            Return mAllRecieved
        End Get
    End Property
    ''' <summary>
    ''' Not part of the header queries. Every line's LocationID is overwritten even when the value
    ''' has not changed.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Aut, "", 60, "Lager ID")>
    Public Property LocationID As Integer
        Get
            Return mLocationID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLocationID, value) Then OnPropertyChange("LocationID")
            For Each ol As PurchaseOrderLine In OrderLines
                ol.LocationID = value
            Next
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "d", 70, "Leveringsdato")>
    Public Property DeliveryDate As DateTime
        Get
            Return mDeliveryDate
        End Get
        Set(ByVal value As DateTime)
            ' Lines take the new date as PurchaseDate only when the delivery date actually
            ' changed.
            If ChangeProperty(mDeliveryDate, value) Then
                OrderLines.RaiseListChangedEvents = False
                For Each ol As PurchaseOrderLine In OrderLines
                    ol.PurchaseDate = mDeliveryDate
                Next
                OrderLines.RaiseListChangedEvents = True
                OrderLines.ResetBindings()
                OnPropertyChange("DelivertyDate")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "", 100, "Merket")>
    Public Property Reference As String
        Get
            Return mReference
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mReference, value) Then OnPropertyChange("Reference")
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "", 40, "Sendt")>
    Public Property SentToSupplier As Boolean
        Get
            Return mSentToSupplier
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mSentToSupplier, value) Then OnPropertyChange("SentToSupplier")
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "", 100, "Std. rabatt")>
    Public Property DefaultDiscount As Decimal
        Get
            ' Filled from the supplier on first read and kept until a supplier ID change refreshes
            ' it.
            If Not mDefaultDiscount.HasValue Then
                mDefaultDiscount = Supplier.DefaultDiscount
            End If
            Return mDefaultDiscount.Value
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mDefaultDiscount, value) Then OnPropertyChange("DefaultDiscount")
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "", 100, "Bekreftet lev.dato")>
    Public Property ConfirmedDelivery As Boolean
        Get
            Return mConfirmedDelivery
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mConfirmedDelivery, value) Then
                OrderLines.RaiseListChangedEvents = False
                For Each ol As PurchaseOrderLine In OrderLines
                    ' Setting PurchaseDate to Nothing first makes the second assignment a change,
                    ' even when the line already holds mDeliveryDate.
                    ol.PurchaseDate = Nothing
                    ol.PurchaseDate = mDeliveryDate
                Next
                OrderLines.RaiseListChangedEvents = True
                OrderLines.ResetBindings()
                OnPropertyChange("ConfirmedDelivery")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only read by SaveMe, which then zeroes every line's outstanding quantity before saving.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Aut, "", 100, "Slett rest etter mottak")>
    Public Property NoMoreToReceive As Boolean
        Get
            Return mNoMoreToReceive
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mNoMoreToReceive, value) Then OnPropertyChange("NoMoreToReceive")
        End Set
    End Property
#End Region 'Properties: Primmary

#Region "Events"
    Public Event SerialNumbersWanted(sender As Object)
    ''' <summary>
    ''' Raised with the line as sender; a handler may fill AdditionalSizeColors, which
    ''' OnChooseSizeColor turns into extra lines.
    ''' </summary>
    Public Event ChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
    Public Event LastLineSaved(Value As Integer)
    Public Event ChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
    Public Event CreateArticle(ByVal sender As Object, ByVal e As CreateArticleEventArgs)
    Public Event CreateArticleNotFound(ByVal sender As Object, ByVal e As CreateArticleEventArgs)
#End Region 'Events

#Region "Properies: Secondary"
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 70, "Valuta")>
    Public ReadOnly Property Currency As Currency
        Get
            ' Created with the parameterless constructor, since the header queries have no
            ' currency column; ID changes reset the line bindings through ChildrenIdChanged.
            If mCurrency Is Nothing Then
                mCurrency = New Currency
                AddHandler mCurrency.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mCurrency
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Aut, "n", 70, "Valutabeløp")>
    Public ReadOnly Property RecieveCurrencyAmount As Decimal
        Get
            Dim Sum As Decimal
            For Each ol As PurchaseOrderLine In OrderLines
                Sum += ol.CurrencyAmount
            Next
            Return Sum
        End Get
    End Property

#End Region 'Properies: Secondary

End Class
