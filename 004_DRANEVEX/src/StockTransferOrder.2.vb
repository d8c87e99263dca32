' Keeps a stock transfer between two locations as a PurchaseOrders row with OrderType 2 and its
' order lines. FetchMe loads the header, and takes the destination location from the first line's
' LocationId, since the header only stores the source. Related objects are created lazily from
' stored IDs, and their events are wired back so any child change marks the order changed and
' reruns ValidateMe. SaveMe writes the header under RowVersion concurrency and then decides
' whether to save the lines. Line events asking for serial numbers, size/colour or an article are
' passed on to whoever listens to this order.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("ID,OrderDate,Supplier.Name,Employee.Name,NetAmount,Reference,OrderLines", "OrderDate", "Bestilling", "Bestillinger")>
Public Class StockTransferOrder : Inherits ObjectBase
    Implements IDataErrorInfo
    Private mPackingListNo As Integer
    Private mNoMoreToReceive As Boolean
    Private mConfirmedDelivery As Boolean
    Private mDefaultDiscount As Decimal
    Private mSetCount As Boolean
    Private mSetReceiveCount As Boolean
    Private mSentToSupplier As Boolean
    Private mDeliveryDate As Date
    Private mFreight As Decimal
    ''' <summary>
    ''' Each related object is paired with its ID: the ID holds the value while the object is not
    ''' yet created, and the getter builds the object from it on first access.
    ''' </summary>
    Private mFromLocation As Location
    Private mFromLocationID As Integer
    Private mToLocation As Location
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

    Private mError As String
    ''' <summary>
    ''' Size/colour ID that SetSizeColor hands back to the extra lines created in OnChooseSizeColor;
    ''' it is overwritten for each extra size/colour.
    ''' </summary>
    Private mSizeColorToSet As Integer
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ID As Integer)
        ' The ID goes into the Fetch filter; ID 0 or a row not found (or not a transfer) leaves a
        ' freshly initialised order.
        If ID = 0 OrElse Not Fetch("PurchaseOrderId=" & ID.ToString) Then Init()
    End Sub
    Public Event SerialNumbersWanted(sender As Object)
    Public Event ChooseSizeColor(sender As Object, e As ChooseSizeColorEventArgs)
    Public Event LastLineSaved(Value As Integer)
    Public Event ChooseArticle(sender As Object, e As ChooseArticleEventArgs)


    <ALTALIOAttribute(PropertyType.Child, , 100, "Medarbeider")>
    Public ReadOnly Property Employee As Employee
        Get
            ' The IdChanged handler means picking another employee marks the order changed and
            ' revalidates it.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf Me.ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ListChild, , 100, "Ordrelinjer")>
    Public ReadOnly Property OrderLines As SmartList(Of StockTransferOrderLine)
        Get
            ' The list is created on first access, and its events keep the order's changed state,
            ' validity and state in step with the lines.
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
    <ALTALIOAttribute(PropertyType.String, "d", 70, "Ordredato")>
    Public Property OrderDate As Date
        Get
            Return mOrderdate
        End Get
        Set(value As Date)
            If ChangeProperty(mOrderdate, value) Then OnPropertyChange("Orderdate")
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Child, , 60, "Fra Lager")>
    Public ReadOnly Property FromLocation As Location
        Get
            If mFromLocation Is Nothing Then
                mFromLocation = New Location(mFromLocationID)
                AddHandler mFromLocation.IdChanged, AddressOf Me.ChildrenIdChanged
            End If
            Return mFromLocation
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Child, , 60, "Til Lager")>
    Public ReadOnly Property ToLocation As Location
        Get
            If mToLocation Is Nothing Then
                mToLocation = New Location(mToLocationID)
                AddHandler mToLocation.IdChanged, AddressOf Me.ChildrenIdChanged
            End If
            Return mToLocation
        End Get
    End Property
    ''' <summary>
    ''' Read-only to bindings; it changes only through SetAllReceived or FetchMe.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, , 50, "Oppdatert")>
    Public ReadOnly Property AllReceived As Boolean
        Get
            Return mAllReceived
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, , 100, "Merket")>
    Public Property Reference As String
        Get
            Return mReference
        End Get
        Set(value As String)
            If ChangeProperty(mReference, value) Then OnPropertyChange("Reference")
        End Set
    End Property
    Public Sub SetAllReceived(value As Boolean)
        If ChangeProperty(mAllReceived, value) Then OnPropertyChange("AllReceived")
    End Sub
    Protected Overrides Sub DeleteMe()
        ' The lines are marked deleted and committed through the list before the header row is
        ' removed.
        OrderLines.MarkItemsDeleted()
        OrderLines.AcceptChanges()
        If SqlCon.State = 0 Then SqlCon.Open()
        Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        sqlCmd.Parameters.AddWithValue("PurchaseOrderId", mID)
        sqlCmd.CommandText = "Delete from PurchaseOrders where PurchaseOrderId=@PurchaseOrderId"
        Try
            sqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint violation, reported as a warning that names the
            ' referencing table.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            ' The eighth column is the LocationId of an arbitrary first line (TOP 1 without ORDER
            ' BY); FetchMe uses it as the destination location.
            sqlCmd.CommandText = "Select PurchaseOrderID, EmployeeID, OrderDate, RowVersion, Reference, LocationId, AllRecieved, (select top 1 locationid from purchaseorderlines where purchaseorderid=purchaseorders.purchaseorderid) from PurchaseOrders"
            ' OrderType 2 is always applied, so even an unfiltered fetch returns only transfers;
            ' any caller filter is ANDed in parentheses.
            If Filter <> "" Then sqlCmd.CommandText &= " where ordertype=2 and (" & Filter & ")" Else sqlCmd.CommandText &= " where ordertype=2"
            If SqlCon.State = 0 Then SqlCon.Open()
            SqlReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            If SqlReader.IsDBNull(1) Then mEmployeeID = 0 Else mEmployeeID = SqlReader.GetInt32(1)
            ' A missing order date falls back to the current time rather than leaving a zero date.
            If SqlReader.IsDBNull(2) Then mOrderdate = Now Else mOrderdate = SqlReader.GetDateTime(2)
            mRowVersion = SqlReader.Item(3)
            If SqlReader.IsDBNull(4) Then mReference = String.Empty Else mReference = SqlReader.GetString(4)
            If SqlReader.IsDBNull(5) Then mFromLocationID = 0 Else mFromLocationID = SqlReader.GetInt32(5)
            If SqlReader.IsDBNull(6) Then mAllReceived = False Else mAllReceived = SqlReader.GetBoolean(6)
            If SqlReader.IsDBNull(7) Then mToLocationID = 0 Else mToLocationID = SqlReader.GetInt32(7)
            If CloseReader Then SqlReader.Close()
            ' Child objects that already exist are pointed at the new IDs; children not yet
            ' created read the IDs when first accessed.
            If Not mEmployee Is Nothing Then mEmployee.ID = mEmployeeID
            If Not mFromLocation Is Nothing Then mFromLocation.ID = mFromLocationID
            If Not mToLocation Is Nothing Then mToLocation.ID = mToLocationID

            ' Lines are reloaded only if the list was already created; otherwise the getter loads
            ' them later.
            If Not mOrderLines Is Nothing Then
                mOrderLines.Fill(Me)
            End If
            ' The order is marked clean and unchanged before ValidateMe and the notifications, so
            ' listeners see a freshly loaded object.
            SetObjectState(ObjectStateEnum.IsClean)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' On no row the reader is closed and False is returned, which lets the ID constructor
            ' fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' Key column name used for fetch filters on this table.
        mSqlId = "PurchaseOrderID"
        mOrderdate = Now
        mReference = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        If Not mEmployee Is Nothing Then mEmployee.Clear()
        If Not mOrderLines Is Nothing Then mOrderLines.Clear()
        If Not mFromLocation Is Nothing Then mFromLocation.Clear()
        If Not mToLocation Is Nothing Then mToLocation.Clear()
        mOrderdate = Now
        mFromLocationID = 0
        mToLocationID = 0
        mEmployeeID = 0
        mAllReceived = False
        mReference = String.Empty
        ValidateMe()
    End Sub
    Protected Overrides Sub SaveMe()
        Dim sqlCmd As SqlCommand
        If IsValid = True Then
            ' Connection state is checked before opening, and the connection is closed before the
            ' lines are saved.
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            sqlCmd = SqlCon.CreateCommand
            sqlCmd.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            sqlCmd.Parameters.AddWithValue("OrderDate", mOrderdate)
            sqlCmd.Parameters.AddWithValue("Reference", mReference)
            sqlCmd.Parameters.AddWithValue("LocationId", IsNullIDDB(mFromLocation, mFromLocationID))
            sqlCmd.Parameters.AddWithValue("AllRecieved", mAllReceived)
            ' An ID of 0 means not yet stored; the insert's OUTPUT clause returns the new key and
            ' RowVersion in one round trip.
            If mID = 0 Then
                sqlCmd.CommandText = "Insert into PurchaseOrders (EmployeeID, OrderType, OrderDate, Reference, LocationId, AllRecieved) " & _
                    "output inserted.PurchaseOrderID, inserted.RowVersion values (@EmployeeID, 2, @OrderDate, @Reference, @LocationId, @AllRecieved)"
                Using SqlReader As SqlDataReader = sqlCmd.ExecuteReader
                    SqlReader.Read()
                    ChangeProperty(mID, SqlReader.GetInt32(0)) 'setting mid directly, since it will trigger IdChanged
                    mRowVersion = SqlReader.GetValue(1)
                End Using
                OnIdChanged()
            Else
                sqlCmd.Parameters.AddWithValue("PurchaseOrderID", mID)
                sqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' The WHERE clause on RowVersion makes the update match nothing if another user
                ' saved the row since it was read.
                sqlCmd.CommandText = "Update PurchaseOrders set EmployeeID=@EmployeeID, OrderDate=@OrderDate, Reference=@Reference, LocationId=@LocationId, AllRecieved=@AllRecieved " & _
                "output inserted.RowVersion where PurchaseOrderID=@PurchaseOrderID and RowVersion=@RowVersion"
                Dim ret As Object = sqlCmd.ExecuteScalar
                ' ExecuteScalar returns Nothing when the OUTPUT produced no row, i.e. the
                ' RowVersion no longer matched.
                If ret Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                Else
                    mRowVersion = ret
                End If
            End If
            SqlCon.Close()


            'And then save the childobjects.
            If Not mOrderLines Is Nothing Then
                ' When everything is received, every line is saved. Otherwise lines are saved only
                ' if the first line's LocationID differs from the destination; if they match,
                ' pending line changes are just accepted.
                If mAllReceived = True Then
                    For Each item In mOrderLines
                        item.Save()
                    Next
                Else
                    If mOrderLines.Count > 0 AndAlso mOrderLines.Item(0).LocationID <> ISNullID(mToLocation, mToLocationID) Then
                        For Each item In mOrderLines
                            item.Save()
                        Next
                    Else
                        mOrderLines.AcceptChanges()
                    End If
                End If
            End If
        Else
            ' mError already holds each failed rule on its own line, as built by ValidateMe.
            Throw New WarningException("Lageroverføringen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Only stores the flag; GetSetCount returns it.
    ''' </summary>
    Public Sub SetSetCount(Value As Boolean)
        mSetCount = Value
    End Sub

    Public Function GetSetCount() As Boolean
        Return mSetCount
    End Function
    Protected Sub ChildrenIdChanged(sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
    Protected Sub ChildrenIsChanged(sender As Object, e As IsChangedChangedEventArgs)
        ' The OR keeps the order changed once any child reports a change; a child going back to
        ' unchanged does not clear it.
        SetIsChanged(e.NewState Or IsChanged)
    End Sub
    Protected Sub ChildrenIsValid(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Any list change (add, remove, edit) revalidates, refreshes every bound property and marks
    ''' the object dirty.
    ''' </summary>
    Protected Sub OrderLinesChanged(sender As Object, e As ComponentModel.ListChangedEventArgs)
        ValidateMe()
        OnPropertyChange(String.Empty)
        SetObjectState(ObjectStateEnum.IsDirty)
    End Sub

    ''' <summary>
    ''' Lines the list creates itself get the same event wiring that AddOrderLine gives the lines it
    ''' builds.
    ''' </summary>
    Protected Sub NewOrderLineAdded(sender As Object, e As Object)
        Dim ol As StockTransferOrderLine = e
        AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler ol.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler ol.ChooseArticle, AddressOf onChooseArticle

    End Sub
    Protected Sub OnSerialNumbersWanted(sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub

    Public Sub onChooseArticle(sender As Object, e As ChooseArticleEventArgs)
        RaiseEvent ChooseArticle(sender, e)

    End Sub
    ''' <summary>
    ''' mError is rebuilt from scratch on each call, so fixed problems drop out; IsValid follows
    ''' whether any message was added.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mEmployeeID = 0 Then
            ' Either the stored ID or a created employee with a nonzero ID satisfies this rule.
            If mEmployee Is Nothing OrElse mEmployee.ID = 0 Then mError &= vbCrLf & "Må sette medarbeider"
        End If
        ' Line rules are checked only once the line list has been created.
        If Not mOrderLines Is Nothing Then
            If mOrderLines.Count = 0 Then mError &= vbCrLf & "Lageroverføringen inneholder ingen linjer..."
        End If

        If Not mOrderLines Is Nothing AndAlso mOrderLines.IsValid = False Then mError &= vbCrLf & "En av linjene har en feil"
        ' Source and destination must resolve to different location IDs.
        If ISNullID(mFromLocation, mFromLocationID) = ISNullID(mToLocation, mToLocationID) Then mError &= vbCrLf & "Kan ikke overføre til samme lager"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


    ''' <summary>
    ''' Adds one unit of the article.
    ''' </summary>
    Public Sub AddOrderLine(ArticleNo As String)
        AddOrderLine(ArticleNo, 1)
    End Sub
    Public Sub AddOrderLine(ArticleNo As String, Count As Integer)
        ' The new line is built first so its ArticleNo, Description and SizeColorID can be
        ' compared with the existing lines.
        Dim Ol As New StockTransferOrderLine(Me)
        AddHandler Ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler Ol.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler Ol.ChooseArticle, AddressOf onChooseArticle
        Ol.ArticleNo = ArticleNo
        ' A count already set on the line by assigning ArticleNo is kept; only a zero count takes
        ' the caller's value.
        If Ol.Count = 0 Then Ol.Count = Count
        For Each Item In OrderLines
            ' A matching line absorbs the count instead of a duplicate being added, e.g. adding
            ' article A twice with count 1 gives one line with Count 2.
            If Ol.ArticleNo = Item.ArticleNo AndAlso Ol.Description = Item.Description AndAlso Ol.SizeColorID = Item.SizeColorID Then
                Item.Count += Count
                Ol = Nothing
                Exit Sub
            End If
        Next
        ' mOrderLines exists here because the loop above read OrderLines.
        mOrderLines.Add(Ol)
    End Sub
    Public Sub AddOrderLine(ArticleId As Integer, SizeColorId As Integer, LocationId As Integer, Count As Decimal)
        Dim Ol As New StockTransferOrderLine(Me)
        AddHandler Ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler Ol.ChooseSizeColor, AddressOf OnChooseSizeColor
        Ol.Article.ID = ArticleId
        Ol.SizeColorID = SizeColorId
        Ol.LocationID = LocationId
        For Each Item In OrderLines
            ' This overload merges on article, size/colour and location instead of description,
            ' since the description is built only after the check.
            If Ol.ArticleNo = Item.ArticleNo AndAlso Ol.SizeColorID = Item.SizeColorID AndAlso Ol.LocationID = Item.LocationID Then
                Item.Count += Count
                Ol = Nothing
                Exit Sub
            End If
        Next
        Ol.Description = Ol.Article.Name
        ' A positive SizeColorID appends the colour and size names to the article name in the
        ' description.
        If Ol.SizeColorID > 0 Then
            Dim SizeColor As New SizeColor(Ol.SizeColorID)
            Ol.Description &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
        End If

        Ol.SerialNumbers.Fill(Me)
        ' A zero count leaves the line's count as is and only validates it; otherwise the count is
        ' set.
        If Count = 0 Then
            Ol.ValidateMe()
        Else
            Ol.Count = Count
        End If
        mOrderLines.Add(Ol)
    End Sub

    ''' <summary>
    ''' Gives bindings the same newline-separated message text that ValidateMe builds.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' No per-column messages are given; all errors come through Error.
            Return String.Empty
        End Get
    End Property

    Public Sub OnChooseSizeColor(sender As Object, e As ChooseSizeColorEventArgs)
        ' Listeners answer on e first; any extra size/colours they return become extra lines for
        ' the same article.
        RaiseEvent ChooseSizeColor(sender, e)
        If Not e.AdditionalSizeColors Is Nothing AndAlso e.AdditionalSizeColors.Count > 0 Then
            For Each Item In e.AdditionalSizeColors
                Dim ol As New StockTransferOrderLine(Me)
                AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
                AddHandler ol.ChooseSizeColor, AddressOf SetSizeColor
                ' SetSizeColor answers with whatever this field holds when a line raises
                ' ChooseSizeColor, so it is set for each item before ArticleNo is assigned.
                mSizeColorToSet = Item.SizeColor.ID
                ol.ArticleNo = e.Article.ArticleNo
                ol.Count = Item.Count
                OrderLines.Add(ol)
            Next
        End If
    End Sub
    Public Sub SetSizeColor(sender As Object, e As ChooseSizeColorEventArgs)
        ' Answers an extra line's size/colour request without asking listeners again.
        e.SizeColorID = mSizeColorToSet
    End Sub
End Class
