' Represents a stock count as a PurchaseOrders row restricted to ordertype 1, with its lines held
' in a SmartList. FetchMe reads one row and refills any existing child objects; SaveMe inserts or
' updates the row under a RowVersion check and then saves or accepts the lines; DeleteMe settles
' the lines before deleting the header. Employee and OrderLines are created on first access, and
' their ID, change, validity and list events feed SetIsChanged and ValidateMe, which builds the
' message exposed through IDataErrorInfo. Requests from lines for serial numbers, size/colour or
' an article are re-raised as this object's own events, so the user interface subscribes in one
' place.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("ID,OrderDate,Employee.Name", "OrderDate")>
Public Class StockOrder
    Inherits ObjectBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Each of these events is only re-raised from a line's event of the same name, passing the
    ''' line's sender and arguments through unchanged.
    ''' </summary>
    Public Event SerialNumbersWanted(sender As Object)
    Public Event ChooseSizeColor(sender As Object, e As ChooseSizeColorEventArgs)
    Public Event ChooseArticle(sender As Object, e As ChooseArticleEventArgs)

    Private mNoErrorOnSerialNumbers As Boolean
    Private mLocationID As Integer
    ''' <summary>
    ''' mEmployee stays Nothing until Employee is read, so ValidateMe and SaveMe hand both the
    ''' object and mEmployeeID to the ObjectBase helpers.
    ''' </summary>
    Private mEmployee As DRANEVEX.Employee
    Private mEmployeeID As Integer
    Private mOrderType As Integer
    Private mOrderdate As Date
    ''' <summary>
    ''' Not read or written by any SQL here; it only drives OrderDate and the lines' stock change
    ''' refresh.
    ''' </summary>
    Private mCorrectionDateTime As Nullable(Of Date)
    Private mOrderLines As SmartList(Of DRANEVEX.StockOrderLine)
    Private mAllRecieved As Boolean
    ''' <summary>
    ''' Built by ValidateMe as newline-separated messages; empty means valid.
    ''' </summary>
    Private mError As String


    Public Sub New()
        MyBase.New()
        Me.Init()
    End Sub

    Public Sub New(ID As Integer)
        ' FetchMe also requires ordertype=1, so an ID of another order type leaves a freshly
        ' initialised object, the same as ID 0 or a missing row.
        If ID = 0 OrElse Me.Fetch("PurchaseOrderID=" & ID) = False Then
            Me.Init()
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.String, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee As Employee
        Get
            ' Created lazily from mEmployeeID; the IdChanged handler makes a changed employee mark
            ' this order changed and revalidate it.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Integer, "", 50, "Ordretype")>
    Public Property OrderType() As Integer
        Get
            Return mOrderType
        End Get
        Set(ByVal Value As Integer)
            ' The notification is raised only when ChangeProperty reports that the value actually
            ' changed; the other setters follow the same pattern.
            If Me.ChangeProperty(mOrderType, Value) Then OnPropertyChange("OrderType")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Ordrelinjer")>
    Public ReadOnly Property OrderLines As SmartList(Of DRANEVEX.StockOrderLine)
        Get
            ' Handlers are attached once, when the list is created; FetchMe only refills the list
            ' if it already exists at that point.
            If mOrderLines Is Nothing Then
                mOrderLines = New SmartList(Of DRANEVEX.StockOrderLine)(Me)
                AddHandler mOrderLines.NewAdded, AddressOf NewOrderLineAdded
                AddHandler mOrderLines.IsChangedChanged, AddressOf ChildrenIsChanged
                AddHandler mOrderLines.IsValidChanged, AddressOf ChildrenIsValid
                AddHandler mOrderLines.ListChanged, AddressOf OrderLinesChanged
            End If
            Return mOrderLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Integer, "g", 100, "Ordredato")>
    Public Property OrderDate As DateTime
        Get
            Return mOrderdate
        End Get
        Set(value As DateTime)
            If ChangeProperty(mOrderdate, value) Then
                OnPropertyChange("OrderDate")

            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Integer, "g", 100, "Endringstidspunkt")>
    Public Property CorrectionDateTime As Nullable(Of Date)
        Get
            Return mCorrectionDateTime
        End Get
        Set(ByVal value As Nullable(Of Date))
            If ChangeProperty(mCorrectionDateTime, value) Then
                Me.OnPropertyChange("CorrectionDateTime")
                ' OrderDate follows the correction time, or resets to the current time when it is
                ' cleared, and it changes before the loop so each line refreshes after the date is
                ' in place.
                If mCorrectionDateTime.HasValue Then
                    OrderDate = mCorrectionDateTime.Value
                Else
                    OrderDate = DateAndTime.Now
                End If
                For Each Line In OrderLines
                    Line.RefreshStockChange()
                Next
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Integer, "", 50, "Oppdatert")>
    Public Property AllRecieved() As Boolean
        Get
            Return mAllRecieved
        End Get
        Set(ByVal Value As Boolean)
            If Me.ChangeProperty(mAllRecieved, Value) Then Me.OnPropertyChange("AllRecieved")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Integer, "", 100, "Lager ID")>
    Public Property LocationID() As Integer
        Get
            Return mLocationID
        End Get
        Set(ByVal Value As Integer)
            If Me.ChangeProperty(mLocationID, Value) Then Me.OnPropertyChange("LocationID")
        End Set
    End Property


    ''' <summary>
    ''' No SerialNumbers are defined, but not needed in this stockorder (Stock replacement)
    ''' </summary>
    Public Property NoErrorOnSerialNumbers() As Boolean
        Get
            Return mNoErrorOnSerialNumbers
        End Get
        Set(ByVal Value As Boolean)
            ' Each line is revalidated when the flag changes; unlike the other setters, no
            ' property change notification is raised here.
            If Me.ChangeProperty(mNoErrorOnSerialNumbers, Value) Then
                For Each ol In OrderLines
                    ol.ValidateMe()
                Next
            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        ' Lines are marked deleted and their changes accepted before the header delete runs.
        Me.OrderLines.MarkItemsDeleted()
        Me.OrderLines.AcceptChanges()

        If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
        Dim SqlCommand As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
        SqlCommand.Parameters.AddWithValue("PurchaseOrderID", mID)
        SqlCommand.CommandText = "Delete from PurchaseOrders where PurchaseOrderID=@PurchaseOrderID"
        Try
            SqlCommand.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server reports a constraint conflict as error 547; it becomes a WarningException
            ' naming this ID and the table taken from the message, while other SQL errors are
            ' rethrown, and the Finally closes the connection in both cases.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            Me.SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' When SqlReader is Nothing this builds and opens its own reader; otherwise it reads the next
    ''' row of a reader supplied by the caller. It returns False and always closes the reader when
    ''' no row is left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCommand As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
            SqlCommand.CommandText = "Select PurchaseOrderID, EmployeeID, OrderType, OrderDate, AllRecieved, LocationID, RowVersion" &
                                     " from PurchaseOrders"
            If Filter <> "" Then
                ' ordertype=1 is always applied, and the filter is bracketed so an OR inside it
                ' cannot bypass that, e.g. "A=1 or B=2" becomes "where ordertype=1 and (A=1 or
                ' B=2)".
                SqlCommand.CommandText &= " where ordertype=1 and (" & Filter & ")"
            Else
                SqlCommand.CommandText &= " where ordertype=1"
            End If

            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            ' CloseConnection makes closing this reader also close SqlCon.
            SqlReader = SqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = CType(SqlReader(0), Integer)
            mEmployeeID = CType(ObjectBase.IsNull(SqlReader(1), 0), Integer)
            mOrderType = CType(ObjectBase.IsNull(SqlReader(2), 0), Integer)
            ' NULL columns fall back to 0 for the IDs and type, today for the order date and False
            ' for AllRecieved.
            mOrderdate = CType(IsNull(SqlReader(3), Date.Today), Date)
            mAllRecieved = CType(IsNull(SqlReader(4), False), Boolean)
            mLocationID = CType(IsNull(SqlReader(5), 0), Integer)
            mRowVersion = SqlReader.GetValue(6)
            ' With CloseReader False the reader stays open so the caller can fetch further rows
            ' from it.
            If CloseReader Then SqlReader.Close()

            ' Existing child objects are refreshed in place rather than replaced, so the handlers
            ' attached to them stay in effect.
            If Not mEmployee Is Nothing Then mEmployee.ID = mEmployeeID
            If Not mOrderLines Is Nothing Then mOrderLines.Fill(CType(Me, IObjectBase))

            ' State and change flag are reset before validating and notifying, so listeners see a
            ' fetched, unchanged object.
            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            SetIsChanged(False)
            Me.ValidateMe()
            Me.OnIdChanged()
            Me.OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        'Init all defaultvalues
        mSqlId = "PurchaseOrderID"
        ' The default order type 1 matches the filter FetchMe applies when loading.
        mOrderType = 1
        mOrderdate = DateAndTime.Now
        Me.ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        If Not mEmployee Is Nothing Then mEmployee.Clear()
        If Not mOrderLines Is Nothing Then mOrderLines.Clear()

        mOrderType = 1
        mEmployeeID = 0
        mCorrectionDateTime = Nothing
        mOrderdate = Date.Now
        mLocationID = 0
        mAllRecieved = False

        Me.ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            Dim SqlCommand As SqlClient.SqlCommand = Me.SqlCon.CreateCommand

            SqlCommand.Parameters.AddWithValue("EmployeeID", ObjectBase.IsNullIDDB(mEmployee, mEmployeeID))
            SqlCommand.Parameters.AddWithValue("OrderType", mOrderType)
            SqlCommand.Parameters.AddWithValue("OrderDate", mOrderdate)
            SqlCommand.Parameters.AddWithValue("AllRecieved", mAllRecieved)
            SqlCommand.Parameters.AddWithValue("LocationID", ObjectBase.IsNullIDDB(Nothing, mLocationID))

            If mID = 0 Then
                ' OUTPUT returns the generated ID and RowVersion in the same round trip;
                ' OnIdChanged then tells listeners that the new ID exists.
                SqlCommand.CommandText = "Insert into PurchaseOrders (EmployeeID, OrderType, OrderDate, AllRecieved, LocationID)" &
                                         " output inserted.PurchaseOrderID, inserted.RowVersion" &
                                         " values (@EmployeeID, @OrderType, @OrderDate, @AllRecieved, @LocationID)"
                Using SqlReader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                    SqlReader.Read()
                    Me.ChangeProperty(mID, SqlReader.GetInt32(0))
                    mRowVersion = SqlReader.GetValue(1)
                End Using
                Me.OnIdChanged()
            Else
                SqlCommand.Parameters.AddWithValue("PurchaseOrderID", mID)
                SqlCommand.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' The RowVersion condition makes the update match only if the row is unchanged
                ' since it was read, and OUTPUT returns the new RowVersion.
                SqlCommand.CommandText = "Update PurchaseOrders set EmployeeID=@EmployeeID,OrderType=@OrderType, OrderDate=@OrderDate, AllRecieved=@AllRecieved, LocationID=@LocationID" &
                                         " output inserted.RowVersion" &
                                         " where PurchaseOrderID=@PurchaseOrderID and RowVersion=@RowVersion"
                Dim RowVersion = SqlCommand.ExecuteScalar
                ' No matching row gives Nothing from ExecuteScalar; the connection is closed here
                ' because the Close below is skipped by the throw.
                If RowVersion Is Nothing Then
                    Me.SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                Else
                    mRowVersion = RowVersion
                End If
            End If
            Me.SqlCon.Close()

            ' The header, including any newly generated ID, is saved and the connection closed
            ' before any line is handled.
            If Not mOrderLines Is Nothing Then
                'if allrecieved then save again to remove stockchanges
                If mAllRecieved Then
                    For Each ol As StockOrderLine In mOrderLines
                        ol.Save()
                    Next
                Else
                    mOrderLines.AcceptChanges()
                End If
            End If
        Else
            Throw New WarningException("Tellingen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        Me.ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub ChildrenIsChanged(ByVal sender As Object, ByVal e As PELLANOR.IsChangedChangedEventArgs)
        ' Or-ing with the current flag means a child can set the order's changed flag but never
        ' clear it; e.g. a line reporting False leaves an already changed order changed.
        SetIsChanged(e.NewState Or Me.IsChanged)
    End Sub

    Protected Sub ChildrenIsValid(ByVal sender As Object, ByVal e As PELLANOR.IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    Protected Sub OrderLinesChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' Any list change marks the order changed and Updated, then revalidates, since the line
        ' count and line validity feed ValidateMe.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Updated)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub NewOrderLineAdded(ByVal sender As Object, ByVal e As Object)
        ' e is the added line; its requests are routed through this order's relay methods.
        Dim OL As StockOrderLine = CType(e, StockOrderLine)
        AddHandler OL.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler OL.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler OL.ChooseArticle, AddressOf onChooseArticle
    End Sub

    Protected Sub OnSerialNumbersWanted(ByVal sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub
    Public Sub OnChooseSizeColor(sender As Object, e As ChooseSizeColorEventArgs)
        RaiseEvent ChooseSizeColor(sender, e)
    End Sub

    Public Sub onChooseArticle(sender As Object, e As ChooseArticleEventArgs)
        RaiseEvent ChooseArticle(sender, e)
    End Sub

    ''' <summary> 
    ''' This function validates the client side state and update the IsValid property 
    ''' </summary>         
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Checks run in order and append, e.g. no employee and an empty line list give two
        ' messages separated by a newline and IsValid False; if the list was never created, no
        ' line checks run.
        If ObjectBase.ISNullID(mEmployee, mEmployeeID) = 0 Then
            mError = "Du må velge medarbeider på tellingen."
        End If
        If Not mOrderLines Is Nothing AndAlso mOrderLines.Count = 0 Then
            mError &= If(String.IsNullOrWhiteSpace(mError), "", vbNewLine) & "Tellingen inneholder ingen linjer."
        End If
        If Not mOrderLines Is Nothing AndAlso Not mOrderLines.IsValid Then
            mError &= If(String.IsNullOrWhiteSpace(mError), "", vbNewLine) & "En eller flere av ordrelinjene har en feil."
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


    Public Sub AddOrderLine(ArticleNo As String)
        ' Adds the article with a count of 0.
        AddOrderLine(ArticleNo, 0)
    End Sub

    Public Sub AddOrderLine(ArticleNo As String, Count As Decimal)
        Dim NewL As StockOrderLine = New StockOrderLine(Me)
        AddHandler NewL.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler NewL.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler NewL.ChooseArticle, AddressOf onChooseArticle
        NewL.ArticleNo = ArticleNo

        ' A line with the same article number, size/colour and location absorbs the count instead
        ' of a new line being added, e.g. an existing count of 3 plus 2 becomes 5 and NewL is
        ' dropped.
        For Each Ol In OrderLines
            If NewL.ArticleNo = Ol.ArticleNo AndAlso NewL.SizeColorID = Ol.SizeColorID AndAlso NewL.LocationID = Ol.LocationID Then
                Ol.Count += Count
                NewL = Nothing
                Exit Sub
            End If
        Next
        NewL.Count = Count
        mOrderLines.Add(NewL)
    End Sub


    ''' <summary>
    ''' Same merge rule as the article-number overload, but a line that is actually added also gets
    ''' its description, price and serial numbers filled.
    ''' </summary>
    Public Sub AddOrderLine(ArticleId As Integer, SizeColorId As Integer, LocationId As Integer, Count As Decimal)
        Dim NewL As StockOrderLine = New StockOrderLine(Me)
        AddHandler NewL.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler NewL.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler NewL.ChooseArticle, AddressOf onChooseArticle
        NewL.Article.ID = ArticleId
        NewL.SizeColorID = SizeColorId
        NewL.LocationID = LocationId


        For Each Ol In OrderLines
            If NewL.ArticleNo = Ol.ArticleNo AndAlso NewL.SizeColorID = Ol.SizeColorID AndAlso NewL.LocationID = Ol.LocationID Then
                Ol.Count += Count
                NewL = Nothing
                Exit Sub
            End If
        Next
        NewL.Description = NewL.Article.Name
        If NewL.SizeColorID > 0 Then
            Dim SC As New SizeColor(NewL.SizeColorID)
            ' The description is the article name followed by colour and size names when a
            ' size/colour is given; without one, an article that uses size/colour has that error
            ' suppressed.
            NewL.Description &= " " & SC.Color.Name & " " & SC.Size.Name
        Else
            If NewL.Article.UseSizeColor Then NewL.SetNoErrorOnSizeColor(True)
        End If
        NewL.Price = NewL.Article.AveragePurchasePrice
        NewL.SerialNumbers.Fill(CType(Me, IObjectBase))
        ' Count is set last, after description, price and serial numbers are in place.
        NewL.Count = Count
        mOrderLines.Add(NewL)
    End Sub

    ''' <summary>
    ''' Looks for another open count (ordertype 1, AllRecieved 0, not this order) holding a line for
    ''' the article, and returns that order's ID or -1 when none exists.
    ''' </summary>
    Public Function OrderLineExists(ArticleId As Integer, SizeColorId As Integer, LocationId As Integer) As Integer
        Dim locs As String
        ' An ID of 0 matches a NULL column, e.g. LocationId 0 and SizeColorId 5 give " and
        ' LocationId is null and SizeColorId=@SizeColorId"; parameters left unused in that case
        ' are still added.
        If LocationId = 0 Then
            locs = " and LocationId is null"
        Else
            locs = " and LocationId=@LocationId"
        End If
        If SizeColorId = 0 Then
            locs &= " and SizeColorId is null"
        Else
            locs &= " and SizeColorId=@SizeColorId"
        End If

        ' A separate connection is used, leaving SqlCon's state untouched.
        Dim TmpCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
        Dim cmd As New SqlClient.SqlCommand("select top 1 PurchaseOrderId" &
                                            " from PurchaseOrderLines" &
                                            " where PurchaseOrderId in (select PurchaseOrderId" &
                                                                " from PurchaseOrders where ordertype=1 and AllRecieved=0 and PurchaseOrderId<>@PurchaseOrderId)" &
                                                " and ArticleId=@ArticleId" & locs, TmpCon)
        cmd.Parameters.AddWithValue("@PurchaseOrderId", Me.ID)
        cmd.Parameters.AddWithValue("@ArticleId", ArticleId)
        cmd.Parameters.AddWithValue("@LocationId", LocationId)
        cmd.Parameters.AddWithValue("@SizeColorId", SizeColorId)
        TmpCon.Open()
        ' With no row ExecuteScalar returns Nothing, which converts to 0 and so yields -1.
        Dim The As Integer = CType(cmd.ExecuteScalar, Integer)
        TmpCon.Close()

        If The > 0 Then
            Return The
        Else
            Return -1
        End If
    End Function

    Public Function ContainsOrderline(ol As DRANEVEX.StockOrderLine) As Boolean

        If Not Me.mOrderLines Is Nothing Then
            For Each ool In Me.mOrderLines
                ' Compares by reference so the line itself is skipped; a match needs the same
                ' article ID, location and size/colour, and a list never created yields False.
                If Not ool Is ol AndAlso ool.Article.ID = ol.Article.ID AndAlso ool.LocationID = ol.LocationID AndAlso ool.SizeColorID = ol.SizeColorID Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

#Region "Public interface: IDataErrorInfo"

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column messages are given; all errors are reported through Error.
            Return System.String.Empty
        End Get
    End Property

#End Region

End Class
