' Manages a stock transfer order stored as a PurchaseOrders row with OrderType 2: the header holds
' the source location, and the lines carry the destination location. FetchMe reads the header and
' takes the destination from one line's location through a subquery. SaveMe inserts the header, or
' updates it with a version check, and then decides whether the lines must be saved. The employee,
' both locations and the line list are created on first access and wired to handlers that mark the
' order changed and rerun ValidateMe. ValidateMe's message text feeds both IDataErrorInfo.Error
' and the save guard, and line events are re-raised from the order so the UI listens here rather
' than on each line.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClassAttribute("ID,OrderDate,Supplier.Name,Employee.Name,NetAmount,Reference,OrderLines", "OrderDate", "Bestilling", "Bestillinger")> _
Public Class StockTransferOrder
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

#Region " Events "
    ''' <summary>
    ''' Re-raised from any line wired to OnSerialNumbersWanted, with the line as sender.
    ''' </summary>
    Public Event SerialNumbersWanted(ByVal sender As Object)
    Public Event ChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
    Public Event LastLineSaved(ByVal Value As Integer)
#End Region

#Region " Members "
    Private mPackingListNo As Integer
    Private mNoMoreToReceive As Boolean
    Private mConfirmedDelivery As Boolean
    Private mDefaultDiscount As Decimal

    Private mSetCount As Boolean
    Private mSetReceiveCount As Boolean
    Private mSentToSupplier As Boolean

    Private mDeliveryDate As Date

    Dim mFreight As Decimal

    Private mFromLocation As Location
    ''' <summary>
    ''' Persisted in the header's LocationId column, which is also where FetchMe reads it from.
    ''' </summary>
    Private mFromLocationID As Integer
    Private mToLocation As Location
    ''' <summary>
    ''' Not stored in the header; FetchMe fills it from the LocationId of one of the order's lines.
    ''' </summary>
    Private mToLocationID As Integer
    Private mSupplier As Supplier
    Private mSupplierID As Integer
    Private mReference As String
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mOrderType As Integer
    Private mOrderdate As Date
    Private mOrderLines As SmartList(Of StockTransferOrderLine)
    Private mAllReceived As Boolean

    ''' <summary>
    ''' Newline-separated list of validation messages built by ValidateMe; empty means valid.
    ''' </summary>
    Private mError As String
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or an ID that matches no transfer order, leaves a freshly initialised new
        ' order instead of an error.
        If ID = 0 OrElse Fetch("PurchaseOrderId=" & ID) = False Then
            MyBase.Init()
        End If
    End Sub
#End Region

#Region " Properties "
    <ALTALIOAttribute(PropertyType.TypeObject, "", 100, "Medarbeider")> _
    Public ReadOnly Property Employee() As Employee
        Get
            ' Built from the stored ID on first access; the IdChanged handler makes a later change
            ' of employee mark the order changed and revalidate it.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.CollectionObject, "", 100, "Ordrelinjer")> _
    Public ReadOnly Property OrderLines() As SmartList(Of StockTransferOrderLine)
        Get
            ' Created on first access and bound to this order, so merely reading OrderLines is
            ' enough to start tracking list, change and validity events.
            If mOrderLines Is Nothing Then
                mOrderLines = New SmartList(Of StockTransferOrderLine)(Me)
                AddHandler mOrderLines.NewAdded, AddressOf NewOrderLineAdded
                AddHandler mOrderLines.IsChangedChanged, AddressOf ChildrenIsChanged
                AddHandler mOrderLines.IsValidChanged, AddressOf ChildrenIsValid
                AddHandler mOrderLines.ListChanged, AddressOf OrderLinesChanged
            End If
            Return mOrderLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.TypeNormal, "d", 70, "Ordredato")> _
    Public Property OrderDate() As Date
        Get
            Return mOrderdate
        End Get
        Set(ByVal value As Date)
            ' Notification is raised only when ChangeProperty reports that the value actually
            ' changed.
            If MyBase.ChangeProperty(mOrderdate, value) Then
                OnPropertyChange("Orderdate")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.TypeObject, "", 60, "Fra Lager")> _
    Public ReadOnly Property FromLocation() As Location
        Get
            If mFromLocation Is Nothing Then
                mFromLocation = New Location(mFromLocationID)
                AddHandler mFromLocation.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mFromLocation
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.TypeObject, "", 60, "Til Lager")> _
    Public ReadOnly Property ToLocation() As Location
        Get
            If mToLocation Is Nothing Then
                mToLocation = New Location(mToLocationID)
                AddHandler mToLocation.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mToLocation
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.TypeNormal, "", 50, "Oppdatert")> _
    Public ReadOnly Property AllReceived() As Boolean
        Get
            Return mAllReceived
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.TypeNormal, "", 100, "Merket")> _
    Public Property Reference As String
        Get
            Return mReference
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(mReference, value) Then
                OnPropertyChange("Reference")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Public setter for the read-only AllReceived, which also decides in SaveMe whether every line
    ''' is saved.
    ''' </summary>
    Public Sub SetAllReceived(ByVal value As Boolean)
        If MyBase.ChangeProperty(mAllReceived, value) Then
            OnPropertyChange("AllReceived")
        End If
    End Sub

#End Region

    Protected Overrides Sub DeleteMe()
        ' Lines are marked deleted and their changes accepted before the header row is removed, so
        ' the header delete runs after the line handling.
        OrderLines.MarkItemsDeleted()
        OrderLines.AcceptChanges()

        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim sc As SqlCommand = SqlCon.CreateCommand
        sc.Parameters.AddWithValue("PurchaseOrderId", mID)
        sc.CommandText = "Delete from PurchaseOrders where PurchaseOrderId=@PurchaseOrderId"

        Try
            sc.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict; it is turned into a WarningException
            ' naming the table that still references this order, and other SQL errors propagate
            ' unchanged.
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
    ''' When the caller passes an open reader, only the next row is consumed; otherwise a reader is
    ''' created that closes the connection when it is closed.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sc As SqlCommand = SqlCon.CreateCommand
            sc.CommandText = "Select PurchaseOrderID, EmployeeID, OrderDate, RowVersion, Reference, LocationId, AllRecieved, (select top 1 locationid from purchaseorderlines where purchaseorderid=purchaseorders.purchaseorderid) from PurchaseOrders"
            If Filter <> "" Then
                ' The caller's filter is combined with the OrderType 2 restriction so only
                ' transfer orders are ever matched.
                sc.CommandText += " where ordertype=2 and (" & Filter & ")"
            Else
                sc.CommandText += " where ordertype=2"
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = sc.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mEmployeeID = If(SqlReader.IsDBNull(1), 0, SqlReader.GetInt32(1))
            ' A missing order date falls back to the current time rather than failing.
            mOrderdate = If(SqlReader.IsDBNull(2), Now, SqlReader.GetDateTime(2))
            mRowVersion = SqlReader.Item(3)
            mReference = If(SqlReader.IsDBNull(4), String.Empty, SqlReader.GetString(4))
            mFromLocationID = If(SqlReader.IsDBNull(5), 0, SqlReader.GetInt32(5))
            mAllReceived = If(SqlReader.IsDBNull(6), False, SqlReader.GetBoolean(6))
            mToLocationID = If(SqlReader.IsDBNull(7), 0, SqlReader.GetInt32(7))

            If CloseReader = True Then
                SqlReader.Close()
            End If

            ' Child objects that already exist get their IDs reassigned instead of being replaced,
            ' so handlers attached to them stay in place.
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mFromLocation IsNot Nothing Then mFromLocation.ID = mFromLocationID
            If mToLocation IsNot Nothing Then mToLocation.ID = mToLocationID

            ' Lines are refilled only if they were already loaded; otherwise the OrderLines getter
            ' loads them on demand.
            If mOrderLines IsNot Nothing Then mOrderLines.Fill(Me)

            ' The state is reset to unchanged before validation, so loading alone never leaves the
            ' order marked dirty; the empty property name then signals that every property may
            ' have changed.
            SetObjectState(IObjectBase.ObjectStateEnum.IsUnchanged)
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
        ' The key column name used by the shared fetch and save logic.
        mSqlId = "PurchaseOrderID"
        mOrderdate = Now
        mReference = String.Empty

        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Existing child objects are cleared in place rather than dropped, keeping their event
        ' wiring.
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        If mOrderLines IsNot Nothing Then mOrderLines.Clear()
        If mFromLocation IsNot Nothing Then mFromLocation.Clear()
        If mToLocation IsNot Nothing Then mToLocation.Clear()
        mOrderdate = Now
        mFromLocationID = 0
        mToLocationID = 0
        mEmployeeID = 0
        mAllReceived = False
        mReference = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        ' Saving an invalid order throws with the collected messages instead of writing anything.
        If IsValid = True Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim sc As SqlCommand = SqlCon.CreateCommand

            sc.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            sc.Parameters.AddWithValue("OrderDate", mOrderdate)
            sc.Parameters.AddWithValue("Reference", mReference)
            sc.Parameters.AddWithValue("LocationId", IsNullIDDB(mFromLocation, mFromLocationID))
            sc.Parameters.AddWithValue("AllRecieved", mAllReceived)
            If mID = 0 Then
                ' The OUTPUT clause returns the generated ID and row version in the same round
                ' trip; ChangeProperty on mID lets the base class see the new identity before
                ' OnIdChanged fires.
                sc.CommandText = "Insert into PurchaseOrders (EmployeeID, OrderType, OrderDate, Reference, LocationId, AllRecieved) " &
                                                    "output inserted.PurchaseOrderID, inserted.RowVersion " &
                                                    "values (@EmployeeID, 2, @OrderDate, @Reference, @LocationId, @AllRecieved)"
                Using sdr As SqlDataReader = sc.ExecuteReader
                    sdr.Read()
                    MyBase.ChangeProperty(mID, sdr.GetInt32(0))
                    mRowVersion = sdr.GetValue(1)
                End Using
                OnIdChanged()
            Else
                sc.Parameters.AddWithValue("PurchaseOrderID", mID)
                sc.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' Optimistic concurrency: the update matches only when the stored RowVersion still
                ' equals the one read, and the new version comes back through OUTPUT.
                sc.CommandText = "Update PurchaseOrders " &
                                 "set EmployeeID=@EmployeeID, OrderDate=@OrderDate, Reference=@Reference, LocationId=@LocationId, AllRecieved=@AllRecieved " &
                                 "output inserted.RowVersion where PurchaseOrderID=@PurchaseOrderID and RowVersion=@RowVersion"
                Dim objRowVersion = sc.ExecuteScalar
                ' No row came back, so another user changed or removed the order; the connection
                ' is closed here because the throw skips the close further down.
                If objRowVersion Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                Else
                    mRowVersion = objRowVersion
                End If
            End If
            SqlCon.Close()

            If mOrderLines IsNot Nothing Then
                ' When the order is marked as received, every line is saved.
                If mAllReceived = True Then
                    For Each line In mOrderLines
                        line.Save()
                    Next
                Else
                    ' Otherwise lines are saved only when the first line's location differs from
                    ' the destination location; if they already match, the pending line changes
                    ' are simply accepted without writing.
                    If mOrderLines.Count > 0 AndAlso Not mOrderLines(0).LocationID = ISNullID(mToLocation, mToLocationID) Then
                        'Recieve the order
                        For Each line In mOrderLines
                            line.Save()
                        Next
                    Else
                        mOrderLines.AcceptChanges()
                    End If
                End If
            End If
        Else
            Throw New WarningException("Lageroverføringen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Public Sub SetSetCount(Value As Boolean)
        mSetCount = Value
    End Sub

    Public Function GetSetCount() As Boolean
        Return mSetCount
    End Function

#Region " Private stuff "
    ''' <summary>
    ''' Any change of employee or location marks the order changed, revalidates it and refreshes
    ''' every bound property.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub ChildrenIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        ' The OR means a child can set the changed flag but never clear it; one clean line does
        ' not hide edits elsewhere.
        SetIsChanged(e.NewState Or IsChanged)
    End Sub

    Protected Sub ChildrenIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    Protected Sub OrderLinesChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        ValidateMe()
        OnPropertyChange(String.Empty)
        ' Any add, remove or edit in the line list leaves the whole order in the changed state.
        SetObjectState(IObjectBase.ObjectStateEnum.IsChanged)
    End Sub

    ''' <summary>
    ''' Lines added through the list itself get the same event forwarding that AddOrderLine attaches
    ''' by hand.
    ''' </summary>
    Protected Sub NewOrderLineAdded(ByVal sender As Object, ByVal e As Object)
        Dim line As StockTransferOrderLine = e
        AddHandler line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler line.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler line.ChooseArticle, AddressOf onChooseArticle
    End Sub

    Event ChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
    Protected Sub OnSerialNumbersWanted(ByVal sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub

    Public Sub onChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
        RaiseEvent ChooseArticle(sender, e)
    End Sub

    ''' <summary>
    ''' Each failed rule appends its own message, so several problems are reported together; the
    ''' line checks are skipped while the line list has not been loaded.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        ' Fails only when neither the stored ID nor a loaded Employee object supplies one; for
        ' example, mEmployeeID 0 with a loaded employee whose ID is 5 passes.
        If mEmployeeID = 0 AndAlso (mEmployee Is Nothing OrElse mEmployee.ID = 0) Then mError &= vbNewLine & "Må sette medarbeider"
        If mOrderLines IsNot Nothing AndAlso mOrderLines.Count = 0 Then mError &= vbNewLine & "Lageroverføringen inneholder ingen linjer..."
        If mOrderLines IsNot Nothing AndAlso mOrderLines.IsValid = False Then mError &= vbNewLine & "En av linjene har en feil"

        ' Source and destination are compared through ISNullID on both sides, and equal values
        ' block the save.
        If ISNullID(mFromLocation, mFromLocationID) = ISNullID(mToLocation, mToLocationID) Then mError &= vbNewLine & "Kan ikke overføre til samme lager"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
#End Region

    Public Sub AddOrderLine(ByVal ArticleNo As String)
        ' Shortcut that adds a single unit of the article.
        AddOrderLine(ArticleNo, 1)
    End Sub

    Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Integer)
        Dim Line As New StockTransferOrderLine(Me)

        ' Handlers are attached before ArticleNo is assigned, so any event the line raises while
        ' resolving the article already reaches this order's listeners.
        AddHandler Line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler Line.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler Line.ChooseArticle, AddressOf onChooseArticle

        Line.ArticleNo = ArticleNo
        ' Assigning ArticleNo may already give the line a count; the requested count is applied
        ' only if it did not.
        If Line.Count = 0 Then
            Line.Count = Count
        End If

        ' Iterating through the OrderLines property also guarantees mOrderLines exists before the
        ' Add below.
        For Each checkline In OrderLines
            ' A line matching on article number, description and size/colour is merged: an
            ' existing line of 2 for the same article plus a request for 3 becomes one line of 5,
            ' and no new line is added.
            If Line.ArticleNo = checkline.ArticleNo AndAlso Line.Description = checkline.Description AndAlso
                Line.SizeColorID = checkline.SizeColorID Then
                checkline.Count += Count
                Line = Nothing
                Exit Sub
            End If
        Next

        mOrderLines.Add(Line)
    End Sub

    ''' <summary>
    ''' Adds a line from IDs rather than an article number; merging here matches on article number,
    ''' size/colour and location, and ignores the description.
    ''' </summary>
    Public Sub AddOrderLine(ByVal ArticleId As Integer, ByVal SizeColorId As Integer, ByVal LocationId As Integer, ByVal Count As Decimal)
        Dim Line As New StockTransferOrderLine(Me)

        AddHandler Line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler Line.ChooseSizeColor, AddressOf OnChooseSizeColor

        Line.Article.ID = ArticleId
        Line.SizeColorID = SizeColorId
        Line.LocationID = LocationId

        For Each checkline In OrderLines
            If Line.ArticleNo = checkline.ArticleNo AndAlso Line.SizeColorID = checkline.SizeColorID AndAlso
               Line.LocationID = checkline.LocationID Then
                checkline.Count += Count
                Line = Nothing
                Exit Sub
            End If
        Next

        ' Description is built only for a new line, as the article name followed by colour and
        ' size names when a size/colour is set.
        Line.Description = Line.Article.Name
        If Line.SizeColorID > 0 Then
            Dim asc As New SizeColor(Line.SizeColorID)
            Line.Description += " " & asc.Color.Name & " " & asc.Size.Name
        End If

        Line.SerialNumbers.Fill(Me)

        ' A zero count is not assigned; the line is validated as it stands instead.
        If Count <> 0 Then
            Line.Count = Count
        Else
            Line.ValidateMe()
        End If
        mOrderLines.Add(Line)
    End Sub

#Region " IDataErrorInfo "
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column errors are reported; all validation text is exposed through Error.
            Return String.Empty
        End Get
    End Property
#End Region

    Public Sub OnChooseSizeColor(ByVal sender As Object, e As ChooseSizeColorEventArgs)
        ' Listeners may fill AdditionalSizeColors with further selections, which become one extra
        ' line each after the event returns.
        RaiseEvent ChooseSizeColor(sender, e)
        If e.AdditionalSizeColors IsNot Nothing AndAlso e.AdditionalSizeColors.Count > 0 Then
            For Each ssc In e.AdditionalSizeColors
                Dim line As New StockTransferOrderLine(Me)
                AddHandler line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
                ' Extra lines answer their own size/colour request through SetSizeColor instead of
                ' asking the UI again.
                AddHandler line.ChooseSizeColor, AddressOf SetSizeColor
                ' Set just before ArticleNo, so that if the line raises ChooseSizeColor while its
                ' article is assigned, SetSizeColor supplies this entry's ID; the field is
                ' overwritten on each pass.
                mSizeColorToSet = ssc.SizeColor.ID
                line.ArticleNo = e.Article.ArticleNo
                line.Count = ssc.Count
                OrderLines.Add(line)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Holds the size/colour ID for the extra line currently being built in OnChooseSizeColor.
    ''' </summary>
    Private mSizeColorToSet As Integer
    Public Sub SetSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
        e.SizeColorID = mSizeColorToSet
    End Sub
End Class
