' Represents a stock order, stored as a PurchaseOrders row with ordertype 1, and loads, saves and
' deletes it with SqlClient commands. Its order lines live in a SmartList that is created on first
' use. Events from that list feed back into the order's change state and validity through
' ValidateMe, which also builds the message exposed via IDataErrorInfo. Three line events (serial
' numbers, size/colour choice and article choice) are re-raised on the order, so a caller only has
' to subscribe to the order. When saving, the header row is written first, and each line is saved
' only when AllRecieved is set.
Imports System.Data.SqlClient
Imports System.Linq
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,OrderDate,Employee.Name", "OrderDate")> _
Public Class StockOrder
    Inherits ObjectBase
    Implements IDataErrorInfo
    ''' <summary>
    ''' Raised with the requesting order line as sender; it is forwarded from lines wired up in
    ''' NewOrderLineAdded or AddOrderLine.
    ''' </summary>
    Public Event SerialNumbersWanted(ByVal sender As Object)
    Public Event ChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
    Public Event ChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)


    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or a fetch that finds no matching row, leaves the object initialised as a
        ' new, unsaved order instead.
        If ID = 0 OrElse Fetch("PurchaseOrderID=" & ID) = False Then MyBase.Init()
    End Sub

    Private mNoErrorOnSerialNumbers As Boolean
    Private mLocationID As Integer
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mOrderType As Integer
    Private mOrderdate As DateTime
    Private mCorrectionDateTime As Nullable(Of DateTime)
    ''' <summary>
    ''' Created only on first access of OrderLines, so code reading the field directly must allow
    ''' for Nothing.
    ''' </summary>
    Private mOrderLines As SmartList(Of StockOrderLine)
    Private mAllRecieved As Boolean

    ''' <summary>
    ''' Holds the validation text built by ValidateMe, with one message per line; it is empty when
    ''' the order is valid.
    ''' </summary>
    Private mError As String


#Region "Properties"

    <ALTALIOAttribute(PropertyType.Combobox, "", 100, "Medarbeider")> _
    Public ReadOnly Property Employee() As Employee
        Get
            ' The employee is created lazily from the stored ID. Its IdChanged handler marks the
            ' order changed and runs validation again.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 50, "Ordretype")> _
    Public Property OrderType() As Integer
        Get
            Return mOrderType
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mOrderType, value) Then OnPropertyChange("OrderType")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Ordrelinjer")> _
    Public ReadOnly Property OrderLines() As SmartList(Of StockOrderLine)
        Get
            ' The four handlers tie list activity back to the order: new rows get event wiring,
            ' and changes update IsChanged, IsValid and bindings.
            If mOrderLines Is Nothing Then
                mOrderLines = New SmartList(Of StockOrderLine)(Me)
                AddHandler mOrderLines.NewAdded, AddressOf NewOrderLineAdded
                AddHandler mOrderLines.IsChangedChanged, AddressOf ChildrenIsChanged
                AddHandler mOrderLines.IsValidChanged, AddressOf ChildrenIsValid
                AddHandler mOrderLines.ListChanged, AddressOf OrderLinesChanged
            End If
            Return mOrderLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "g", 100, "Ordredato")> _
    Public Property OrderDate() As DateTime
        Get
            Return mOrderdate
        End Get
        Set(ByVal value As DateTime)
            If ChangeProperty(mOrderdate, value) Then OnPropertyChange("OrderDate")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "g", 100, "Endringstidspunkt")> _
    Public Property CorrectionDateTime() As Nullable(Of DateTime)
        Get
            Return mCorrectionDateTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            ' Setting a correction time moves OrderDate to match it, and clearing it resets
            ' OrderDate to the current time. Every line then recalculates its stock change.
            ' FetchMe and SaveMe neither read nor write this value.
            If ChangeProperty(mCorrectionDateTime, value) Then
                OnPropertyChange("CorrectionDateTime")
                If mCorrectionDateTime.HasValue Then
                    OrderDate = mCorrectionDateTime.Value
                Else
                    OrderDate = Now
                End If
                For Each ol In Me.OrderLines
                    ol.RefreshStockChange()
                Next
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 50, "Oppdatert")> _
    Public Property AllRecieved() As Boolean
        Get
            Return mAllRecieved
        End Get
        Set(ByVal value As Boolean)
            ' Besides being stored, this flag decides in SaveMe whether the lines are saved one by
            ' one.
            If ChangeProperty(mAllRecieved, value) Then OnPropertyChange("AllRecieved")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Lager ID")> _
    Public Property LocationID() As Integer
        Get
            Return mLocationID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLocationID, value) Then OnPropertyChange("LocationID")
        End Set
    End Property

    Public Property NoErrorOnSerialNumbers As Boolean
        Get
            Return mNoErrorOnSerialNumbers
        End Get
        Set(ByVal value As Boolean)
            ' Every line is validated again whenever the flag flips, so line-level serial-number
            ' errors update straight away.
            If ChangeProperty(mNoErrorOnSerialNumbers, value) Then
                For Each ol In OrderLines
                    ol.ValidateMe()
                Next
            End If
        End Set
    End Property
#End Region

#Region "DB Functions"


    Protected Overrides Sub DeleteMe()
        ' The lines are marked deleted and their changes accepted before the header row is
        ' removed.
        OrderLines.MarkItemsDeleted()
        OrderLines.AcceptChanges()

        If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
        Dim sqlComm As SqlCommand = Me.SqlCon.CreateCommand
        sqlComm.Parameters.AddWithValue("PurchaseOrderID", mID)
        sqlComm.CommandText = "Delete from PurchaseOrders where PurchaseOrderID=@PurchaseOrderID"

        Try
            sqlComm.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException that
            ' names the order ID and the table taken from the error message; any other
            ' SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' The connection is closed whether or not the delete succeeded.
            Me.SqlCon.Close()
        End Try
    End Sub


    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim sqlComm As SqlCommand
        ' When a reader is passed in, the next row is read from it instead of running a new query,
        ' which lets one reader fill several objects.
        If SqlReader Is Nothing Then
            sqlComm = Me.SqlCon.CreateCommand

            sqlComm.CommandText = "Select PurchaseOrderID, EmployeeID, OrderType, OrderDate, AllRecieved, LocationID, RowVersion from PurchaseOrders"
            If Filter <> "" Then
                ' The caller's filter is wrapped in parentheses and ANDed with ordertype=1, so
                ' only stock orders are ever returned.
                sqlComm.CommandText &= " where ordertype=1 and (" & Filter & ")"
            Else
                sqlComm.CommandText &= " where ordertype=1"
            End If

            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            ' CloseConnection means closing the reader also closes SqlCon.
            SqlReader = sqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            mID = SqlReader.Item(0)
            ' NULL columns fall back to defaults: employee 0, type 0, today's date, not received
            ' and location 0.
            mEmployeeID = IsNull(SqlReader.Item(1), 0)
            mOrderType = IsNull(SqlReader.Item(2), 0)
            mOrderdate = IsNull(SqlReader.Item(3), Date.Today)
            mAllRecieved = IsNull(SqlReader.Item(4), False)
            mLocationID = IsNull(SqlReader.Item(5), 0)
            mRowVersion = SqlReader.GetValue(6)
            ' With CloseReader False the reader stays open so the caller can go on reading rows.
            If CloseReader Then SqlReader.Close()

            ' An existing Employee object gets the new ID instead of being replaced, so the
            ' IdChanged handler stays attached.
            If mEmployee IsNot Nothing Then
                mEmployee.ID = mEmployeeID
            End If
            If mOrderLines IsNot Nothing Then
                ' The lines are refilled only if the list has already been created; otherwise they
                ' load lazily later.
                mOrderLines.Fill(Me)
            End If
            ' After a load the order is idle and unchanged, it is validated again, and an empty
            ' property name tells bindings that every property changed.
            Me.SetObjectState(IObjectBase.ObjectStateEnum.IdleSate)
            Me.SetIsChanged(False)
            Me.ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row, the reader is closed even when CloseReader is False, and False is
            ' returned.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' This sets the key column name, and the order type of 1 matches the ordertype filter used
        ' by FetchMe.
        mSqlId = "PurchaseOrderID"
        mOrderType = 1
        mOrderdate = Now
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Existing child objects are cleared in place, so the handlers attached to them remain.
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        If mOrderLines IsNot Nothing Then mOrderLines.Clear()

        mOrderType = 1
        mEmployeeID = 0
        mCorrectionDateTime = Nothing
        mOrderdate = Date.Now
        mLocationID = 0
        mAllRecieved = False
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()

        ' An invalid order is never written; the else branch throws with the collected mError
        ' text.
        If Me.IsValid Then

            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()

            Dim sqlComm As SqlCommand = Me.SqlCon.CreateCommand
            sqlComm.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            sqlComm.Parameters.AddWithValue("OrderType", mOrderType)
            sqlComm.Parameters.AddWithValue("OrderDate", mOrderdate)
            sqlComm.Parameters.AddWithValue("AllRecieved", mAllRecieved)
            ' Passing Nothing means only the numeric location ID is considered when deciding what
            ' value to store.
            sqlComm.Parameters.AddWithValue("LocationID", IsNullIDDB(Nothing, mLocationID))

            If mID = 0 Then
                ' The OUTPUT clause returns the new key and RowVersion in the same round trip as
                ' the insert.
                sqlComm.CommandText = "Insert into PurchaseOrders (EmployeeID, OrderType, OrderDate, AllRecieved, LocationID) " & _
                                      "output inserted.PurchaseOrderID, inserted.RowVersion " & _
                                      "values (@EmployeeID, @OrderType, @OrderDate, @AllRecieved, @LocationID)"
                Using r As SqlDataReader = sqlComm.ExecuteReader
                    r.Read()
                    ChangeProperty(mID, r.GetInt32(0))
                    mRowVersion = r.GetValue(1)
                End Using

                ' Listeners learn the new ID before the lines are saved, so lines can refer to the
                ' saved header.
                OnIdChanged()

            Else
                'Update
                sqlComm.Parameters.AddWithValue("PurchaseOrderID", mID)
                sqlComm.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' Optimistic concurrency: the update matches only if RowVersion is unchanged since
                ' the load. For example, if two users load version X and the first saves it as Y,
                ' the second update matches no row.
                sqlComm.CommandText = "Update PurchaseOrders set " & _
                                        "EmployeeID=@EmployeeID," & _
                                        "OrderType=@OrderType, " & _
                                        "OrderDate=@OrderDate, " & _
                                        "AllRecieved=@AllRecieved, " & _
                                        "LocationID=@LocationID " & _
                                        "output inserted.RowVersion " & _
                                        "where PurchaseOrderID=@PurchaseOrderID and RowVersion=@RowVersion"

                Dim newVersion As Object = sqlComm.ExecuteScalar()
                ' ExecuteScalar returns Nothing when no row matched. In that case the connection
                ' is closed and a warning says another user changed the order.
                If newVersion Is Nothing Then
                    Me.SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, Me.GetClassName()))
                Else
                    mRowVersion = newVersion
                End If

            End If

            Me.SqlCon.Close()

            If mOrderLines IsNot Nothing Then
                ' Each line is saved only when the order is marked received; otherwise the list
                ' just accepts its changes.
                If mAllRecieved Then
                    For Each ol In mOrderLines
                        ol.Save()
                    Next
                Else
                    mOrderLines.AcceptChanges()
                End If
            End If
        Else
            Throw New WarningException("Tellingen er ikke gyldig" & vbCrLf & mError)
        End If

    End Sub

#End Region

#Region "Extra stuff"

    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub ChildrenIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        ' The OR keeps the order marked changed once any child has changed; a child going back to
        ' unchanged does not clear the flag.
        SetIsChanged(e.NewState Or Me.IsChanged)
    End Sub

    Protected Sub ChildrenIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Any add, remove or edit in the line list marks the order changed, sets the Changed state,
    ''' validates again and refreshes all bindings.
    ''' </summary>
    Protected Sub OrderLinesChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        SetIsChanged(True)
        Me.SetObjectState(IObjectBase.ObjectStateEnum.ChangedState)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Lines created by the list itself get the same event wiring that AddOrderLine gives to the
    ''' lines it creates.
    ''' </summary>
    Protected Sub NewOrderLineAdded(ByVal sender As Object, ByVal e As Object)
        Dim OL As StockOrderLine = DirectCast(e, StockOrderLine)
        AddHandler OL.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OL.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler OL.ChooseArticle, AddressOf onChooseArticle
    End Sub

    Protected Sub OnSerialNumbersWanted(ByVal sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub

    Public Sub OnChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
        RaiseEvent ChooseSizeColor(sender, e)
    End Sub

    Public Sub onChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
        RaiseEvent ChooseArticle(sender, e)
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' The employee counts as missing when the ID resolved from the object or from mEmployeeID
        ' is 0.
        If ObjectBase.ISNullID(mEmployee, mEmployeeID) = 0 Then
            mError = "Du må velge medarbeider på tellingen."
        End If


        ' The empty-lines check runs only once the list exists. For example, with no employee and
        ' zero lines, mError holds two messages joined by CrLf and IsValid becomes False.
        If mOrderLines IsNot Nothing AndAlso mOrderLines.Count = 0 Then
            mError &= If(String.IsNullOrWhiteSpace(mError), "", vbCrLf) & "Tellingen inneholder ingen linjer."
        End If

        If mOrderLines IsNot Nothing AndAlso mOrderLines.IsValid = False Then
            mError &= If(String.IsNullOrWhiteSpace(mError), "", vbCrLf) & "En eller flere av ordrelinjene har en feil."
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If

    End Sub


    Public Sub AddOrderLine(ByVal ArticleNo As String)
        ' Adds the article with a count of 0.
        AddOrderLine(ArticleNo, 0D)
    End Sub

    Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal)
        Dim OL As New StockOrderLine(Me)
        AddHandler OL.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OL.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler OL.ChooseArticle, AddressOf onChooseArticle

        ' ArticleNo is set before the duplicate search, so the new line's article data is in place
        ' for the comparison.
        OL.ArticleNo = ArticleNo

        For Each ol2 In OrderLines
            ' A line with the same article, size/colour and location absorbs the count instead.
            ' For example, an existing count of 3 plus 2 gives 5, and the new line is dropped.
            If OL.ArticleNo = ol2.ArticleNo AndAlso OL.SizeColorID = ol2.SizeColorID AndAlso OL.LocationID = ol2.LocationID Then
                ol2.Count += Count
                OL = Nothing
                Exit Sub
            End If
        Next

        OL.Count = Count

        ' mOrderLines is certain to exist here because the loop above went through the OrderLines
        ' property.
        mOrderLines.Add(OL)

    End Sub

    Public Sub AddOrderLine(ByVal ArticleId As Integer, ByVal SizeColorId As Integer, ByVal LocationId As Integer, ByVal Count As Decimal)
        Dim OL As New StockOrderLine(Me)
        AddHandler OL.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OL.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler OL.ChooseArticle, AddressOf onChooseArticle
        ' The article is set by ID, yet the duplicate check below compares ArticleNo as the other
        ' overload does.
        OL.Article.ID = ArticleId
        OL.SizeColorID = SizeColorId
        OL.LocationID = LocationId

        For Each ol2 In OrderLines
            If OL.ArticleNo = ol2.ArticleNo AndAlso OL.SizeColorID = ol2.SizeColorID AndAlso OL.LocationID = ol2.LocationID Then
                ol2.Count += Count
                OL = Nothing
                Exit Sub
            End If
        Next

        ' The description is the article name, followed by colour and size names when a
        ' size/colour is given.
        OL.Description = OL.Article.Name
        If OL.SizeColorID > 0 Then
            Dim SC As New SizeColor(OL.SizeColorID)
            OL.Description &= " " & SC.Color.Name & " " & SC.Size.Name
        ElseIf OL.Article.UseSizeColor Then
            ' An article that uses size/colour but arrives without one has its size/colour error
            ' suppressed on this line.
            OL.SetNoErrorOnSizeColor(True)
        End If

        ' The line is priced at the article's average purchase price, and its serial numbers are
        ' filled before the count is applied.
        OL.Price = OL.Article.AveragePurchasePrice
        OL.SerialNumbers.Fill(Me)

        OL.Count = Count

        mOrderLines.Add(OL)
    End Sub

    Public Function OrderLineExists(ByVal ArticleId As Integer, ByVal SizeColorId As Integer, ByVal LocationId As Integer) As Integer
        Dim strFilter As String
        ' An ID of 0 is matched as NULL in the database, and only non-zero IDs are sent as
        ' parameters.
        If LocationId = 0 Then
            strFilter = " and LocationId is null"
        Else
            strFilter = " and LocationId=@LocationId"
        End If
        If SizeColorId = 0 Then
            strFilter &= " and SizeColorId is null"
        Else
            strFilter &= " and SizeColorId=@SizeColorId"
        End If

        Dim conn As New SqlConnection(Database.CurrentDatabase)
        ' This looks for a line with the same article, size/colour and location on another stock
        ' order that is not yet received, leaving this order out by its ID.
        Dim comm As New SqlCommand("select top 1 PurchaseOrderId from PurchaseOrderLines where PurchaseOrderId in (select PurchaseOrderId from PurchaseOrders where ordertype=1 and AllRecieved=0 and PurchaseOrderId<>@PurchaseOrderId) and ArticleId=@ArticleId" & strFilter, conn)
        comm.Parameters.AddWithValue("PurchaseOrderId", ID)
        comm.Parameters.AddWithValue("ArticleId", ArticleId)
        If LocationId <> 0 Then comm.Parameters.AddWithValue("LocationId", LocationId)
        If SizeColorId <> 0 Then comm.Parameters.AddWithValue("SizeColorId", SizeColorId)
        conn.Open()
        ' When no row is found, ExecuteScalar's Nothing converts to 0, so the function returns -1.
        Dim PurchaseOrderID As Integer = comm.ExecuteScalar()
        conn.Close()
        If PurchaseOrderID > 0 Then Return PurchaseOrderID
        Return -1
    End Function

    ''' <summary>
    ''' Returns True if another line in this order, not the same instance, has the same article ID,
    ''' location and size/colour.
    ''' </summary>
    Public Function ContainsOrderline(ByVal ol As StockOrderLine) As Boolean
        If mOrderLines IsNot Nothing Then
            For Each SOL In mOrderLines
                If SOL IsNot ol AndAlso SOL.Article.ID = ol.Article.ID AndAlso SOL.LocationID = ol.LocationID AndAlso SOL.SizeColorID = ol.SizeColorID Then Return True
            Next
        End If
        Return False

    End Function

#End Region

#Region "IDataErrorInfo Members"

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Every column returns an empty string, so only the whole-object Error text reports problems.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region
End Class
