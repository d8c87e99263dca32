''' <summary>
''' Represents one line of a stock count, stored as a PurchaseOrderLines row with LineType 1 under a
''' parent StockOrder. Setting ArticleNo turns the entered text into an article through a chain of
''' lookups, raising ChooseArticle or ChooseSizeColor when the user has to pick, and then fills in
''' description, price, serial numbers and the stock difference. StockChange is kept as Count minus
''' stock on hand at the parent's correction time, and is recomputed when count, location or
''' size/colour changes. ValidateMe builds a newline-separated error text that drives IsValid and
''' IDataErrorInfo.Error. SaveMe writes the line and, once the parent is fully received, also writes
''' a LineType 2 row that carries the stock movement.
''' </summary>
<PELLANOR.ALTALIOClassAttribute("ID,ArticleNo,Description,Count,StockChange", "ID", "Tellelinje", "Tellelinjer")> Public Class StockOrderLine
    Inherits PELLANOR.ObjectBase
    Implements ComponentModel.IDataErrorInfo, PELLANOR.IChild

#Region " Events "
    Public Event SerialNumbersWanted(ByVal sender As Object)

    ''' <summary>
    ''' Holds the single subscriber of ChooseSizeColor. AddHandler replaces any earlier handler, and
    ''' RemoveHandler clears it whichever delegate is passed.
    ''' </summary>
    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    ' Legges til en ny vare inn på ordren
    ''' <summary>
    ''' Må sette SizeColorID og Count. Count må initialiseres til 0. Setter SizeColorID til 0 hvis
    ''' vare ikke bruker farge/størrelse
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event ChooseSizeColor As ChooseSizeColorDelegate
        AddHandler(ByVal value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = value
        End AddHandler
        RemoveHandler(ByVal value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
            ' With no subscriber nothing runs, so the caller reads back whatever the event args
            ' already held.
            If ChooseSizeColorSub IsNot Nothing Then ChooseSizeColorSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Brukes når vi kun skal oppdate UI og ikke databasen. Siden denne klassen og PurchaseOrderLine
    ''' benytter samme Sql-tabell, så kan vi ikke raise SaveChanged eventet da begge abonerer på det.
    ''' </summary>
    ''' <remarks>Dette eventet raises når StockOrderLine ID on PurchaseOrderline objektene er det samme.</remarks>
    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)

    ''' <summary>
    ''' Holds the single subscriber of ChooseArticle, with the same replace-on-add and
    ''' clear-on-remove behaviour as ChooseSizeColor.
    ''' </summary>
    Private ChooseArticleSub As ChooseArticleDelegate
    ''' <summary>
    ''' Flere varer funnet med søket
    ''' Sett Article til valgt vare
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event ChooseArticle As ChooseArticleDelegate
        AddHandler(ByVal value As ChooseArticleDelegate)
            ChooseArticleSub = value
        End AddHandler
        RemoveHandler(ByVal value As ChooseArticleDelegate)
            ChooseArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
            ' With no subscriber e.Article is left as constructed. The ArticleNo setter then
            ' throws if it is Nothing.
            If ChooseArticleSub IsNot Nothing Then ChooseArticleSub.Invoke(sender, e)
        End RaiseEvent
    End Event
#End Region

#Region " Declarations "
    ''' <summary>
    ''' When True, ValidateMe skips the missing size/colour error. It is only set through
    ''' SetNoErrorOnSizeColor.
    ''' </summary>
    Private mNoErrorOnSizeColor As Boolean
    Private mLocationID, mSizeColorID As Integer
    Private mSerialNumbers As PELLANOR.SmartList(Of DRANEVEX.SerialNumber)
    Private mParent As StockOrder
    Private mParentID As Integer
    ''' <summary>
    ''' Sequence number of the line within its parent order. It is assigned on first save and links
    ''' this LineType 1 row to its LineType 2 rows.
    ''' </summary>
    Private mLineID As Integer
    Private mArticle As Article
    Private mArticleID As Integer
    Private mDescription As String
    Private mCount As Decimal
    ''' <summary>
    ''' mStockChange is loaded from and saved to the ToRecieveAverage column.
    ''' </summary>
    Private mPrice, mStockChange As Decimal
    Private mRecievedUpdated As Boolean
    ''' <summary>
    ''' Cache for the sum returned by StockChanged.
    ''' </summary>
    Private mRecievedCount As Decimal
    ''' <summary>
    ''' Accumulated validation messages, one per line of text. An empty string means the line is
    ''' valid.
    ''' </summary>
    Private mError As String
#End Region

#Region " Constructors "
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching LineType 1 row, falls through to Init and gives an
    ''' empty new line.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID <> 0 AndAlso FetchMe(Nothing, "PurchaseOrderLineID=" & ID, True) Then Exit Sub
        Init()
    End Sub

    Public Sub New(ByVal Parent As PELLANOR.ObjectBase)
        ' The parent's location is copied once here, and the line keeps its own LocationID
        ' afterwards.
        mParent = Parent
        mLocationID = mParent.LocationID
        Init()
    End Sub
#End Region

#Region " Public Properties "
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "", 100, "Varenr")> _
    Public Property ArticleNo() As String
        Get
            ' Lazily creates the article from mArticleID, the same way the Article property does,
            ' with creation of new articles denied.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
            End If
            Return mArticle.ArticleNo
        End Get
        Set(ByVal value As String)
            ' Stays 0 unless a lookup below identifies a specific size/colour variant.
            Dim SizeColorID As Integer = 0
            ' First lookup is an exact article number. Single quotes are doubled so the value
            ' stays inside the SQL literal.
            If Not Article.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then
                Dim EanNo As New EanNo
                ' Second lookup is the EAN table, which gives both the article and the
                ' size/colour.
                If Not EanNo.Fetch(EanNo.GetGTIN13WhereClause(value.Trim)) Then
                    ' Third case is a GTIN-13 with this prefix, read as a size/colour label. For
                    ' example, "0210000004571" gives Substring(3, 9) = "000000457", which loads
                    ' SizeColor 457.
                    If PELLANOR.Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then
                        If value.Substring(2, 1) = CStr(1) Then
                            Dim s As Integer
                            If Integer.TryParse(value.Substring(3, 9), s) Then
                                Dim sc As New SizeColor(s)
                                ' The label is only accepted when the size/colour record exists,
                                ' and the article is then taken from it.
                                If sc.ID > 0 Then
                                    Article.ID = sc.Article.ID
                                    SizeColorID = sc.ID
                                Else : Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                                End If
                            Else : Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                            End If
                        Else : Throw New WarningException("Ukjent ALTALIO etikett")
                        End If
                    Else
                        ' Fourth lookup is the supplier article number, matched either on the
                        ' article itself or on any of its size/colour variants.
                        Dim Articles As New PELLANOR.SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "' or ArticleId in (select articleid from sizecolors where supplierartno='" & value.Replace("'", "''") & "')")
                        If Articles.Count > 0 Then
                            If Articles.Count = 1 Then
                                Article.ID = Articles(0).ID
                                ' Picks the variant whose SupplierArtNo equals the input exactly,
                                ' and the last match wins. If none matches, SizeColorID stays 0
                                ' and ChooseSizeColor is raised further down.
                                If Article.UseSizeColor Then
                                    For Each sc As SizeColor In Article.SizeColors
                                        If sc.SupplierArtNo = value Then
                                            SizeColorID = sc.ID
                                        End If
                                    Next
                                End If
                            Else
                                Dim e As New ChooseArticleEventArgs(Articles)
                                RaiseEvent ChooseArticle(Me, e)
                                ' Cancelling the pick among supplier matches throws
                                ' CancelException. The producer and name searches below throw
                                ' WarningException instead.
                                If e.Article Is Nothing Then Throw New PELLANOR.CancelException("Avbrutt")
                                Article.ID = e.Article.ID
                                If Article.UseSizeColor Then
                                    For Each sc As SizeColor In Article.SizeColors
                                        If sc.SupplierArtNo = value Then
                                            SizeColorID = sc.ID
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            ' Fifth lookup is the producer article number. Fill reloads the same
                            ' list with the new filter.
                            Articles.Fill("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                            If Articles.Count > 0 Then
                                If Articles.Count > 1 Then
                                    Dim e As New ChooseArticleEventArgs(Articles)
                                    RaiseEvent ChooseArticle(Me, e)
                                    If e.Article Is Nothing Then Throw New WarningException("Ingen vare valgt")
                                    Article.ID = e.Article.ID
                                Else : Article.ID = Articles(0).ID
                                End If
                            Else
                                ' Last lookup is by name, with spaces turned into wildcards: "blue
                                ' shirt" becomes Name like '%blue%shirt%'.
                                Articles.Fill("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                If Articles.Count > 0 Then
                                    If Articles.Count > 1 Then
                                        Dim e As New ChooseArticleEventArgs(Articles)
                                        RaiseEvent ChooseArticle(Me, e)
                                        If e.Article Is Nothing Then Throw New WarningException("Ingen vare valgt")
                                        Article.ID = e.Article.ID
                                    Else : Article.ID = Articles(0).ID
                                    End If
                                Else : Throw New WarningException("Finner ikke vare")
                                End If
                            End If
                        End If
                    End If
                Else
                    Article.ID = EanNo.Article.ID
                    SizeColorID = EanNo.SizeColorID
                End If
            End If
            ' From here mArticle is the resolved article, and the description is rebuilt,
            ' replacing any text typed earlier.
            mDescription = mArticle.Name
            If mArticle.UseSizeColor Then
                mSizeColorID = SizeColorID
                ' No variant was resolved by the lookups, so the handler is asked to choose one.
                If mSizeColorID = 0 Then
                    Dim e As New ChooseSizeColorEventArgs
                    e.Article = mArticle
                    RaiseEvent ChooseSizeColor(Me, e)
                    mSizeColorID = e.SizeColorID
                End If
                ' A result of 0 from the handler leaves the description without colour and size.
                If mSizeColorID > 0 Then
                    Dim sc As New SizeColor(mSizeColorID)
                    mDescription &= " " & sc.Color.Name & " " & sc.Size.Name
                End If
            Else : mSizeColorID = 0
            End If
            ' Price is reset to the article's average purchase price.
            mPrice = mArticle.AveragePurchasePrice
            ' Reloads the serial numbers for this line after the article change.
            SerialNumbers.Fill(Me)
            mCount = 0
            ' Count is reset, so StockChange starts as minus the stock on hand. With 12 in stock
            ' it shows -12 until a count is entered. Both fields are set directly, and the
            ' empty-name notification below covers them.
            mStockChange = -mArticle.GetStock(mLocationID, mSizeColorID, StockOrder.CorrectionDateTime)
            OnPropertyChange(String.Empty)
            ValidateMe()
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, "", 100, "Vare")> _
    Public ReadOnly Property Article() As Article
        Get
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
            End If
            Return mArticle
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "", 150, "Beskrivelse")> _
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange("Description")
                ValidateMe()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "", 60, "Antall")> _
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mCount, value) Then
                OnPropertyChange("Count")
                ValidateMe()
            End If
            ' Runs even when the value is unchanged, so setting the same count still refreshes the
            ' stock difference.
            RefreshStockChange()
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "n", 100, "Pris")> _
    Public Property Price() As Decimal
        Get
            Return mPrice
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mPrice, value) Then
                OnPropertyChange("Price")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "", 100, "Endret")> _
    Public ReadOnly Property StockChanged() As Decimal
        Get
            ' For a saved line, sums the LineType 2 rows with the same order and LineID. An
            ' unsaved line (LineID 0) returns the cached value, which starts at 0.
            If Not mRecievedUpdated AndAlso mLineID > 0 Then
                Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                cmd.Parameters.AddWithValue("PurchaseOrderID", PELLANOR.ObjectBase.IsNullIDDB(mParent, mParentID))
                cmd.Parameters.AddWithValue("LineID", mLineID)
                cmd.CommandText = "Select sum(Count) from purchaseorderlines where PurchaseOrderID=@PurchaseOrderID and LineID=@LineID and LineType=2"
                ' Uses the shared connection, opening it only if it is closed, and closes it
                ' afterwards.
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                ' A NULL sum (no LineType 2 rows) becomes 0.
                mRecievedCount = PELLANOR.ObjectBase.IsNull(cmd.ExecuteScalar, 0)
                SqlCon.Close()
            End If
            Return mRecievedCount
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "", 150, "Endring")> _
    Public Property StockChange() As Decimal
        Get
            Return mStockChange
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mStockChange, value) Then
                OnPropertyChange("StockChange")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "n", 100, "Nettobeløp")> _
    Public ReadOnly Property NetAmount() As Decimal
        Get
            ' For example, count 3 at price 49.50 gives 148.50.
            Return mCount * mPrice
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "n", 100, "Endringsbeløp")> _
    Public ReadOnly Property AmountChanged() As Decimal
        Get
            ' Signed result: a stock change of -2 at price 10 gives -20.
            Return mStockChange * mPrice
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "n", 100, "Lagerverdi")> _
    Public ReadOnly Property StockValue() As Decimal
        Get
            ' Gives the same product as NetAmount, read through the properties.
            Return Count * Price
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.List, "", 100, "Serienr")> _
    Public ReadOnly Property SerialNumbers() As PELLANOR.SmartList(Of SerialNumber)
        Get
            ' Created on first use with this line as parent. The three handlers feed list edits
            ' back into this line's validity and changed flag.
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New PELLANOR.SmartList(Of SerialNumber)(Me)
                AddHandler mSerialNumbers.ListChanged, AddressOf SerialNumbersChanged
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
            End If
            Return mSerialNumbers
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "", 100, "Lager ID")> _
    Public Property LocationID() As Integer
        Get
            Return mLocationID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLocationID, value) Then
                OnPropertyChange("LocationID")
                ValidateMe()
                ' Serial numbers are reloaded and the stock difference recomputed only when the
                ' location actually changes.
                SerialNumbers.Fill(Me)
                RefreshStockChange()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Data, "", 100, "Frg/str ID")> _
    Public Property SizeColorID() As Integer
        Get
            Return mSizeColorID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mSizeColorID, value) Then
                OnPropertyChange("SizeColorID")
                ValidateMe()
                ' A new variant changes which stock figure StockChange is compared against, so it
                ' is recomputed.
                RefreshStockChange()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, "", 100, "Telling")> _
    Public ReadOnly Property StockOrder() As StockOrder
        Get
            ' Loads the parent by mParentID when none was supplied through the constructor.
            If mParent Is Nothing Then
                mParent = New StockOrder(mParentID)
            End If
            Return mParent
        End Get
    End Property
#End Region

#Region " Protected Methods "
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("PurchaseOrderLineID", mID)
        SqlCmd.Parameters.AddWithValue("PurchaseOrderID", PELLANOR.ObjectBase.IsNullIDDB(mParent, mParentID))
        SqlCmd.Parameters.AddWithValue("LineID", mLineID)
        ' Removes this line together with every LineType 2 row that shares its order and LineID.
        SqlCmd.CommandText = "Delete from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID or (PurchaseOrderID=@PurchaseOrderID and LineID=@LineID and LineType=2)"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a warning naming the line
            ' and the referencing table.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else : Throw
            End If
        Finally
            ' The shared connection is closed whether the delete succeeds or fails.
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' Without a reader, queries only LineType 1 rows plus any filter. CloseConnection means
        ' closing the reader also closes the connection.
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, ToRecieveAverage, LocationID, SizeColorID, RowVersion from PurchaseOrderLines where LineType=1"
            If Filter <> "" Then SqlCmd.CommandText &= " and " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Reads a single row, and the column indexes must follow the select list order.
        If SqlReader.Read Then
            mID = SqlReader(0)
            mParentID = PELLANOR.ObjectBase.IsNull(SqlReader(1), 0)
            mLineID = PELLANOR.ObjectBase.IsNull(SqlReader(2), 0)
            mArticleID = PELLANOR.ObjectBase.IsNull(SqlReader(3), 0)
            mDescription = PELLANOR.ObjectBase.IsNull(SqlReader(4), String.Empty)
            mCount = PELLANOR.ObjectBase.IsNull(SqlReader(5), 0)
            mPrice = PELLANOR.ObjectBase.IsNull(SqlReader(6), 0)
            ' ToRecieveAverage holds the stored stock change.
            mStockChange = PELLANOR.ObjectBase.IsNull(SqlReader(7), 0)
            mLocationID = PELLANOR.ObjectBase.IsNull(SqlReader(8), 0)
            mSizeColorID = PELLANOR.ObjectBase.IsNull(SqlReader(9), 0)
            mRowVersion = SqlReader.GetValue(10)
            ' With CloseReader False the reader stays open, so a parent list can keep reading
            ' later rows from it.
            If CloseReader Then SqlReader.Close()
            ' An already loaded Article object is re-pointed to the new ID instead of being
            ' replaced.
            If mArticle IsNot Nothing Then mArticle.ID = mArticleID
            ' State and the changed flag are reset before validation and notifications, so
            ' listeners see a clean, stable object.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Stable)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is left, the reader is closed whatever CloseReader says.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overloads Function FetchMe(ByRef Reader As Object, ByVal Parent As PELLANOR.ObjectBase, ByVal CloseReader As Boolean) As Boolean
        ' A missing parent throws. An unsaved parent (ID 0) returns False without running a query.
        If Parent Is Nothing Then Throw New Exception("Ordrehode er ikke satt")
        If Parent.ID = 0 Then Return False
        Return FetchMe(Reader, "PurchaseOrderID=" & Parent.ID, CloseReader)
    End Function

    Protected Overrides Sub InitMe()
        ' Sets the key column name and an initial error text that stays until ValidateMe runs.
        MyBase.mSqlId = "PurchaseOrderLineID"
        mDescription = String.Empty
        mError = "Du må velge en vare"
    End Sub

    ''' <summary>
    ''' Clears the line's data fields and the loaded article, then revalidates. With ArticleID 0
    ''' that reports a blank article.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mDescription = String.Empty
        mLineID = 0
        mArticleID = 0
        mCount = 0
        mSizeColorID = 0
        mLocationID = 0
        mPrice = 0
        If mArticle IsNot Nothing Then mArticle.Clear()
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid line throws with the collected error text, and an unsaved parent throws as
        ' well.
        If IsValid Then
            If PELLANOR.ObjectBase.ISNullID(mParent, mParentID) > 0 Then
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                ' Price is always refreshed from the article's average purchase price at save,
                ' overriding any value set through Price.
                mPrice = Article.AveragePurchasePrice
                SqlCmd.Parameters.AddWithValue("PurchaseOrderID", PELLANOR.ObjectBase.IsNullIDDB(mParent, mParentID))
                SqlCmd.Parameters.AddWithValue("ArticleID", PELLANOR.ObjectBase.IsNullIDDB(mArticle, mArticleID))
                SqlCmd.Parameters.AddWithValue("Description", mDescription)
                SqlCmd.Parameters.AddWithValue("Count", mCount)
                SqlCmd.Parameters.AddWithValue("Price", mPrice)
                SqlCmd.Parameters.AddWithValue("ToRecieveAverage", mStockChange)
                SqlCmd.Parameters.AddWithValue("LocationID", PELLANOR.ObjectBase.IsNullIDDB(Nothing, mLocationID))
                SqlCmd.Parameters.AddWithValue("SizeColorID", PELLANOR.ObjectBase.IsNullIDDB(Nothing, mSizeColorID))
                SqlCmd.Parameters.AddWithValue("PurchaseDate", StockOrder.OrderDate)
                If mID = 0 Then
                    ' A new line gets the order's highest LineID + 1: existing 1, 2 and 5 give 6,
                    ' and an empty order gives 1.
                    SqlCmd.CommandText = "Select isnull(max(LineID),0) + 1 from PurchaseOrderLines where PurchaseOrderID=@PurchaseOrderID"
                    mLineID = SqlCmd.ExecuteScalar
                    SqlCmd.Parameters.AddWithValue("LineID", mLineID)
                    SqlCmd.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, ToRecieveAverage, LineType, LocationID, SizeColorID, PurchaseDate) " & _
                    "output inserted.PurchaseOrderLineID, inserted.RowVersion values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @ToRecieveAverage, 1, @LocationID, @SizeColorID, @PurchaseDate)"
                    ' The OUTPUT clause returns the new key and RowVersion in the same statement
                    ' as the insert.
                    Using SqlReader As SqlClient.SqlDataReader = SqlCmd.ExecuteReader()
                        SqlReader.Read()
                        ChangeProperty(mID, SqlReader.GetInt32(0))
                        mRowVersion = SqlReader.GetValue(1)
                    End Using
                    OnIdChanged()
                Else
                    SqlCmd.Parameters.AddWithValue("PurchaseOrderLineID", mID)
                    SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                    ' Optimistic concurrency: the update only matches while RowVersion is
                    ' unchanged. Otherwise no row is output, ExecuteScalar returns Nothing and a
                    ' warning is thrown.
                    SqlCmd.CommandText = "Update PurchaseOrderLines set ArticleID=@ArticleID, Description=@Description, Count=@Count, Price=@Price, ToRecieveAverage=@ToRecieveAverage, LocationID=@LocationID, SizeColorID=@SizeColorID, PurchaseDate=@PurchaseDate output inserted.RowVersion where PurchaseOrderLineID=@PurchaseOrderLineID and RowVersion=@RowVersion"
                    Dim o As Object = SqlCmd.ExecuteScalar
                    If o Is Nothing Then
                        ' Closed here because the normal close at the end of the method is skipped
                        ' by the throw.
                        SqlCon.Close()
                        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                    End If
                    mRowVersion = o
                End If
                ' Once the parent is fully received, a non-zero stock change is written as a
                ' separate LineType 2 row.
                If mParent.AllRecieved AndAlso mStockChange <> 0 Then
                    ' Reloads the article and turns on its stock control if it is off, before the
                    ' movement row is written.
                    Article.Fetch("ArticleID=" & Article.ID)
                    If Not Article.StockControl Then
                        Article.StockControl = True
                        Article.Save()
                    End If
                    ' Reuses the same command and parameters. Count now carries the change, so
                    ' counting 8 against 10 in stock writes Count -2.
                    SqlCmd.Parameters("Count").Value = mStockChange
                    SqlCmd.Parameters("Price").Value = mPrice
                    SqlCmd.Parameters("ToRecieveAverage").Value = mPrice
                    ' The LineID parameter only exists already if the insert branch ran.
                    If SqlCmd.Parameters.Contains("LineID") Then
                        SqlCmd.Parameters("LineID").Value = mLineID
                    Else : SqlCmd.Parameters.AddWithValue("LineID", mLineID)
                    End If
                    SqlCmd.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, ToRecieveAverage, LineType, LocationID, SizeColorID, PurchaseDate) values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @ToRecieveAverage, 2, @LocationID, @SizeColorID, @PurchaseDate)"
                    SqlCmd.ExecuteNonQuery()
                End If
                ' Serial numbers not yet tied to an entry are linked to this line's ID and type
                ' before the list accepts its changes.
                For Each sn As SerialNumber In SerialNumbers
                    If sn.InID = 0 Then
                        sn.InID = ID
                        sn.InType = SerialNumberInType.StockOrder
                    End If
                Next
                SerialNumbers.AcceptChanges()
                SqlCon.Close()
            Else : Throw New WarningException("Ordrehode er ikke lagret")
            End If
        Else : Throw New WarningException("Tellelinjen er ikk gyldig" & vbNewLine & mError)
        End If
        ' Any listener may handle SharedSaved. Handler exceptions are caught and dropped, so a
        ' failing listener cannot turn a finished save into an error.
        Try
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub SerialNumbersIsChanged(ByVal sender As Object, ByVal e As PELLANOR.IsChangedChangedEventArgs)
        ' Any serial number edit marks the line as changed.
        SetIsChanged(True)
    End Sub

    Protected Sub SerialNumbersChanged(ByVal sender As Object, ByVal e As ComponentModel.ListChangedEventArgs)
        ValidateMe()
    End Sub

    Protected Sub SerialNumbersIsValid(ByVal sender As Object, ByVal e As PELLANOR.IsValidChangedEventArgs)
        ValidateMe()
    End Sub
#End Region


#Region " Public Methods "
    Public Sub ValidateMe()
        ' Clears the message while remembering whether there was one. propChanged is True only if
        ' an error existed before.
        Dim propChanged As Boolean = ChangeProperty(mError, String.Empty)
        'By i tellinger, kan ikke ha sammme vare/lagerplassering på to tellinger
        If mParent IsNot Nothing AndAlso mParent.ContainsOrderline(Me) Then mError = "Det finnes en annen linje med samme vare, lager og farge/størrelse"
        If PELLANOR.ObjectBase.ISNullID(mArticle, mArticleID) = 0 Then
            mError &= "Artikkel kan ikke være blank" & vbNewLine
        Else
            'Sjekker om vare/lagrplassering er i en annen pågående tellining
            Dim Filter As String
            ' A missing location or variant is matched with IS NULL. For example, location 3 with
            ' no variant gives " and LocationId=3 and SizeColorId is null".
            If mLocationID = 0 Then Filter = " and LocationId is null" Else Filter = " and LocationId=" & mLocationID
            If mSizeColorID = 0 Then Filter &= " and SizeColorId is null" Else Filter &= " and SizeColorId=" & mSizeColorID
            ' Uses its own connection, which shadows the shared SqlCon inside this block.
            Dim SqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' Looks for another open count (order type 1, not AllRecieved) holding the same
            ' article, location and variant, and returns the first such order ID.
            Dim SqlCmd As New SqlClient.SqlCommand("select top 1 PurchaseOrderId from PurchaseOrderLines where PurchaseOrderId in (select PurchaseOrderId from PurchaseOrders where ordertype=1 and AllRecieved=0 and PurchaseOrderId<>" & PELLANOR.ObjectBase.ISNullID(mParent, mParentID) & ") and ArticleId=" & PELLANOR.ObjectBase.ISNullID(mArticle, mArticleID) & Filter, SqlCon)
            SqlCon.Open()
            ' No row gives Nothing, which converts to 0 and means no conflict.
            Dim i As Integer = SqlCmd.ExecuteScalar
            SqlCon.Close()
            If i > 0 Then mError &= "To tellinger kan ikke innholde samme vare/lager. Det finnes en linje med samme vare, lager og farge/størrelse på telling nr. " & i & vbNewLine
        End If
        If mDescription = String.Empty Then mError &= "Beskrivelse kan ikke være blank" & vbNewLine
        ' Serial numbers are only checked when the article's SerialNumbers value exceeds 1 and the
        ' parent does not suppress it. Count 3 with 2 serials fails.
        If Not Me.StockOrder.NoErrorOnSerialNumbers AndAlso Article.SerialNumbers > 1 Then
            If Not SerialNumbers.IsValid Then mError &= "Serienr ikke ok" & vbNewLine
            If SerialNumbers.Count <> mCount Then mError &= "Feil antall serienr" & vbNewLine
        End If
        If Not mNoErrorOnSizeColor AndAlso Article.UseSizeColor AndAlso mSizeColorID = 0 Then mError &= "Du må angi farge størrelse" & vbNewLine
        If mCount < 0 OrElse mCount > 999999999.99 Then mError &= "Antall må være mellom 0 og 999 999 999,99" & vbNewLine
        ' A notification fires only when validity flips: an error that is cleared, or a new error
        ' on a clean line. A changed error text on an already invalid line fires nothing.
        If mError = String.Empty Then
            SetIsValid(True)
            If propChanged Then OnPropertyChange(String.Empty)
        Else
            SetIsValid(False)
            If Not propChanged Then OnPropertyChange(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Only stores the flag, so callers must call ValidateMe for it to take effect.
    ''' </summary>
    Public Sub SetNoErrorOnSizeColor(ByVal Value As Boolean)
        mNoErrorOnSizeColor = Value
    End Sub

    Public Sub RefreshStockChange()
        ' StockChange is Count minus stock at this location and variant as of the correction time.
        ' Count 8 against 10 in stock gives -2.
        If ChangeProperty(mStockChange, mCount - Article.GetStock(mLocationID, mSizeColorID, StockOrder.CorrectionDateTime)) Then OnPropertyChange("StockChange")
    End Sub

    Public Sub RefreshArticle()
        ' Reloads the article and rebuilds description and price. Unlike the ArticleNo setter,
        ' Count and StockChange are left as they are.
        mArticle.Refresh(False)
        If mArticle.UseSizeColor Then
            mSizeColorID = SizeColorID
            ' ChooseSizeColor is only raised when no variant has been set yet.
            If mSizeColorID = 0 Then
                Dim e As New ChooseSizeColorEventArgs
                e.Article = mArticle
                RaiseEvent ChooseSizeColor(Me, e)
                mSizeColorID = e.SizeColorID
            End If
            If mSizeColorID > 0 Then
                Dim sc As New SizeColor(mSizeColorID)
                mDescription = mArticle.Name & " " & sc.Color.Name & " " & sc.Size.Name
            End If
        Else
            mDescription = mArticle.Name
            mSizeColorID = 0
        End If
        mPrice = mArticle.AveragePurchasePrice
        OnPropertyChange(String.Empty)
    End Sub
#End Region

#Region " IDataErrorInfo Members "
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are always empty, so bound controls show every message through
            ' Error.
            Return String.Empty
        End Get
    End Property
#End Region

#Region " IChild Members "
    Public Delegate Sub ChooseArticleDelegate(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
    Public Delegate Sub ChooseSizeColorDelegate(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)

    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' Called by the parent list. It passes the reader along without closing it, so the next
        ' line can be read from the same reader.
        Return FetchMe(Reader, "PurchaseOrderID=" & Parent.ID, False)
    End Function
#End Region
End Class
