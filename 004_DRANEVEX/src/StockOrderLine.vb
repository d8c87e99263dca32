' Models one line of a stock count stored in PurchaseOrderLines: it resolves typed input to an
' article, tracks the counted quantity against current stock, validates itself and persists. The
' line itself is a LineType 1 row. When the parent count is all received and the difference is
' nonzero, saving also inserts a LineType 2 row that carries the adjustment. StockChanged sums
' those rows and DeleteMe removes them together with the line. Setting ArticleNo drives the lookup
' and raises ChooseArticle and ChooseSizeColor so the host can pick among matches. ValidateMe
' builds mError, which backs IDataErrorInfo.Error and the IsValid flag that SaveMe requires.
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClassAttribute("ID,ArticleNo,Description,Count,StockChange", "ID", "Tellelinje", "Tellelinjer")>
Public Class StockOrderLine : Inherits ObjectBase : Implements System.ComponentModel.IDataErrorInfo, PELLANOR.IChild
  ''' <summary>
  ''' When True, ValidateMe skips the missing size/colour error. It is set only through
  ''' SetNoErrorOnSizeColor.
  ''' </summary>
  Private mNoErrorOnSizeColor As Boolean

  ''' <summary>
  ''' The custom events below keep one delegate each. AddHandler replaces any earlier handler, and
  ''' RemoveHandler clears the slot whichever handler is passed.
  ''' </summary>
  Private ChooseSizeColorSub As ChooseSizeColorDelegate
  Private ChooseArticleSub As ChooseArticleDelegate

  Public Event SerialNumbersWanted(ByVal sender As Object)
  Public Custom Event ChooseSizeColor As ChooseSizeColorDelegate
    AddHandler(ByVal value As ChooseSizeColorDelegate)
      ChooseSizeColorSub = value
    End AddHandler
    RemoveHandler(ByVal value As ChooseSizeColorDelegate)
      ChooseSizeColorSub = Nothing
    End RemoveHandler
    RaiseEvent(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
      ' With no subscriber the args come back unchanged, so callers read whatever the args held
      ' when they were created.
      If ChooseSizeColorSub IsNot Nothing Then ChooseSizeColorSub.Invoke(sender, e)
    End RaiseEvent
  End Event
  ''' <summary>
  ''' Shared, so subscribers hear the saves of every instance. SaveMe raises it last and swallows
  ''' any exception a handler throws.
  ''' </summary>
  Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
  Public Custom Event ChooseArticle As ChooseArticleDelegate
    AddHandler(ByVal value As ChooseArticleDelegate)
      ChooseArticleSub = value
    End AddHandler
    RemoveHandler(ByVal value As ChooseArticleDelegate)
      ChooseArticleSub = Nothing
    End RemoveHandler
    RaiseEvent(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
      If ChooseArticleSub IsNot Nothing Then ChooseArticleSub.Invoke(sender, e)
    End RaiseEvent
  End Event

  Public Sub New()
    Init()
  End Sub
  ''' <summary>
  ''' Loads the LineType 1 row with this primary key. If ID is 0 or no row matches, the line is
  ''' reset to a blank new one instead.
  ''' </summary>
  Public Sub New(ByVal ID As Integer)
    If ID = 0 OrElse Not FetchMe(Nothing, "PurchaseOrderLineID=" & ID, True) Then
      Init()
    End If
  End Sub
  ''' <summary>
  ''' The location is taken from the parent. Because mParent is typed StockOrder, this narrowing
  ''' assignment throws InvalidCastException for any other ObjectBase.
  ''' </summary>
  Public Sub New(ByVal Parent As ObjectBase)
    mParent = Parent
    mLocationID = mParent.LocationID
    Init()
  End Sub

  Private mLocationID As Integer
  Private mSizeColorID As Integer
  ''' <summary>
  ''' Created lazily by the SerialNumbers property, which also wires its events into validation and
  ''' the dirty flag.
  ''' </summary>
  Private mSerialNumbers As SmartList(Of SerialNumber)

  Private mParent As StockOrder
  Private mParentID As Integer
  ''' <summary>
  ''' Line number within the order, shared by the count row and its adjustment rows. SaveMe assigns
  ''' it on first insert.
  ''' </summary>
  Private mLineID As Integer
  Private mArticle As Article
  Private mArticleID As Integer
  Private mDescription As String
  Private mCount As Decimal
  Private mPrice As Decimal
  ''' <summary>
  ''' Counted quantity minus stock. It is stored in the ToRecieveAverage column of the count row.
  ''' </summary>
  Private mStockChange As Decimal
  Private mRecievedUpdated As Boolean
  ''' <summary>
  ''' Cached sum of the Count column of the LineType 2 adjustment rows, returned by StockChanged.
  ''' </summary>
  Private mRecievedCount As Decimal

  <ALTALIOAttribute(PropertyType.String, "", 100, "Varenr")> _
  Public Property ArticleNo() As String
    Get
      If mArticle Is Nothing Then
        mArticle = New Article(mArticleID)
        mArticle.SetDenyCreate(True)
      End If
      Return mArticle.ArticleNo
    End Get
    Set(ByVal Value As String)
      ' Resolution stops at the first stage that finds something: exact ArticleNo, then the EAN
      ' table, then a GTIN-13 label starting with "021", then supplier number, then producer
      ' number, then name. The input is quoted by doubling single quotes.
      Dim NewSizeColorID As Integer = 0
      If Not Article.Fetch("ArticleNo='" & Value.Replace("'", "''") & "'") Then
        Dim eanNumber As New EanNo
        If Not eanNumber.Fetch(EanNo.GetGTIN13WhereClause(Value.Trim)) Then
          ' For a label value such as 021, then 000001234, then a check digit, the nine digits at
          ' positions 3 to 11 are parsed as the SizeColor ID, which gives 1234.
          If Ean.IsGTIN13(Value) AndAlso Value.Substring(0, 3) = "021" Then
            'EAN nummer fra etikett
            Dim tmp As String = Value.Substring(2, 1)
            If tmp = 1 Then
              Dim SizeColorArtID As Integer
              If Integer.TryParse(Value.Substring(3, 9), SizeColorArtID) Then
                Dim articleSizeColor As New SizeColor(SizeColorArtID)
                ' A non-positive ID after construction is treated as no such size/colour, and the
                ' label is rejected.
                If articleSizeColor.ID > 0 Then
                  Article.ID = articleSizeColor.Article.ID
                  NewSizeColorID = articleSizeColor.ID
                Else
                  Throw New System.ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
                End If

              Else
                Throw New System.ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
              End If
            Else
              Throw New System.ComponentModel.WarningException("Ukjent ALTALIO etikett")
            End If
          Else
            ' Matches either the article's own supplier number or the supplier number of any of
            ' its size/colour variants.
            Dim artList As New SmartList(Of Article)("SupplierArticleNo='" & Value.Replace("'", "''") & "' or ArticleId in (select articleid from sizecolors where supplierartno='" & Value.Replace("'", "''") & "')")
            If artList.Count > 0 Then
              ' With exactly one match, the variant whose SupplierArtNo equals the input exactly
              ' is chosen; if several match, the last one wins. If none matches, NewSizeColorID
              ' stays 0 and ChooseSizeColor is asked further down.
              If artList.Count = 1 Then
                Article.ID = artList(0).ID
                If Article.UseSizeColor Then
                  For Each itm As SizeColor In Article.SizeColors
                    If itm.SupplierArtNo = Value Then
                      NewSizeColorID = itm.ID
                    End If
                  Next
                End If
              Else
                ' With several matches the host chooses. Getting Nothing back is treated as a
                ' cancel and throws CancelException, unlike the producer and name stages, which
                ' throw WarningException.
                Dim cea As New ChooseArticleEventArgs(artList)
                RaiseEvent ChooseArticle(Me, cea)
                If cea.Article Is Nothing Then
                  Throw New CancelException("Avbrutt")
                Else
                  Article.ID = cea.Article.ID
                  If Article.UseSizeColor Then
                    For Each itm As SizeColor In Article.SizeColors
                      If itm.SupplierArtNo = Value Then
                        NewSizeColorID = itm.ID
                      End If
                    Next
                  End If
                End If
              End If
            Else
              ' Producer number and name matches never infer a size/colour, so size/colour
              ' articles found here always go on to ChooseSizeColor.
              artList.Fill("ProducerArticleNo='" & Value.Replace("'", "''") & "'")
              If artList.Count > 0 Then
                If artList.Count > 1 Then
                  Dim cea As New ChooseArticleEventArgs(artList)
                  RaiseEvent ChooseArticle(Me, cea)
                  If cea.Article Is Nothing Then
                    Throw New System.ComponentModel.WarningException("Ingen vare valgt")
                  Else
                    Article.ID = cea.Article.ID
                  End If
                Else
                  Article.ID = artList(0).ID
                End If
              Else
                ' Spaces become wildcards, so "red shirt" searches Name like '%red%shirt%', which
                ' matches both words in that order with anything between.
                artList.Fill("Name like '%" & Replace(Value.Replace("'", "''"), " ", "%") & "%'")
                If artList.Count > 0 Then
                  If artList.Count > 1 Then
                    Dim cea As New ChooseArticleEventArgs(artList)
                    RaiseEvent ChooseArticle(Me, cea)
                    If cea.Article Is Nothing Then
                      Throw New System.ComponentModel.WarningException("Ingen vare valgt")
                    Else
                      Article.ID = cea.Article.ID
                    End If
                  Else
                    Article.ID = artList(0).ID
                  End If
                Else
                  Throw New System.ComponentModel.WarningException("Finner ikke vare")
                End If
              End If
            End If
          End If
        Else
          ' An EAN hit supplies both the article and its size/colour in one step.
          Article.ID = eanNumber.Article.ID
          NewSizeColorID = eanNumber.SizeColorID
        End If
      End If
      'Hvis mange størrelser, vis liste..
      mDescription = mArticle.Name
      If mArticle.UseSizeColor Then
        mSizeColorID = NewSizeColorID
        ' Only when the lookup left no variant is the host asked. If the result is still 0,
        ' ValidateMe reports it unless mNoErrorOnSizeColor is set.
        If mSizeColorID = 0 Then
          Dim dacea As New ChooseSizeColorEventArgs
          dacea.Article = mArticle
          RaiseEvent ChooseSizeColor(Me, dacea)
          mSizeColorID = dacea.SizeColorID
        End If
        If mSizeColorID > 0 Then
          Dim SC As New SizeColor(mSizeColorID)
          mDescription &= " " & SC.Color.Name & " " & SC.Size.Name
        End If
      Else
        mSizeColorID = 0
      End If
      mPrice = mArticle.AveragePurchasePrice
      SerialNumbers.Fill(Me)
      ' The count is reset, so the difference starts at minus the current stock. For example, 12
      ' in stock at CorrectionDateTime gives StockChange -12 until a count is entered.
      mCount = 0
      mStockChange = -mArticle.GetStock(mLocationID, mSizeColorID, StockOrder.CorrectionDateTime)
      OnPropertyChange(String.Empty)
      ValidateMe()
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.Object, "", 100, "Vare")> _
  Public ReadOnly Property Article() As Article
    Get
      ' Lazily built from mArticleID, so fetched lines load the article only on first use.
      If mArticle Is Nothing Then
        mArticle = New Article(mArticleID)
        mArticle.SetDenyCreate(True)
      End If
      Return mArticle
    End Get
  End Property
  <ALTALIOAttribute(PropertyType.String, "", 150, "Beskrivelse")> _
  Public Property Description() As String
    Get
      Return mDescription
    End Get
    Set(ByVal Value As String)
      ' Listeners are notified and the line revalidated only when ChangeProperty reports a change.
      If ChangeProperty(mDescription, Value) Then
        OnPropertyChange("Description")
        ValidateMe()
      End If
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.String, "", 60, "Antall")> _
  Public Property Count() As Decimal
    Get
      Return mCount
    End Get
    Set(ByVal Value As Decimal)
      If ChangeProperty(mCount, Value) Then
        OnPropertyChange("Count")
        ValidateMe()
      End If
      ' Runs even when the count is unchanged, so the difference also picks up stock movements
      ' since it was last computed.
      RefreshStockChange()
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.String, "n", 100, "Pris")> _
  Public Property Price() As Decimal
    Get
      Return mPrice
    End Get
    Set(ByVal Value As Decimal)
      If ChangeProperty(mPrice, Value) Then
        OnPropertyChange("Price")
      End If
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.String, "", 100, "Endret")> _
  Public ReadOnly Property StockChanged() As Decimal
    Get
      ' For a saved line, sums the LineType 2 adjustment rows with the same order and LineID,
      ' giving 0 when there are none. A line not yet saved (LineID 0) returns the cached value.
      If Not mRecievedUpdated AndAlso mLineID > 0 Then
        Dim SqlC As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlC.Parameters.AddWithValue("PurchaseOrderID", ISNullIDDB(mParent, mParentID))
        SqlC.Parameters.AddWithValue("LineID", mLineID)
        SqlC.CommandText = "Select sum(Count) from purchaseorderlines where PurchaseOrderID=@PurchaseOrderID and LineID=@LineID and LineType=2"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        mRecievedCount = IsNull(SqlC.ExecuteScalar, 0)
        SqlCon.Close()
      End If
      Return mRecievedCount
    End Get
  End Property
  <ALTALIOAttribute(PropertyType.String, "", 150, "Endring")> _
  Public Property StockChange() As Decimal
    Get
      Return mStockChange
    End Get
    Set(ByVal Value As Decimal)
      ' A value set here is not recomputed, but the next Count, LocationID or SizeColorID change
      ' overwrites it through RefreshStockChange.
      If ChangeProperty(mStockChange, Value) Then
        OnPropertyChange("StockChange")
      End If
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.String, "n", 100, "Nettobeløp")> _
  Public ReadOnly Property NetAmount() As Decimal
    Get
      Return mCount * mPrice
    End Get
  End Property
  <ALTALIOAttribute(PropertyType.String, "n", 100, "Endringsbeløp")> _
  Public ReadOnly Property AmountChanged() As Decimal
    Get
      ' For example, StockChange -2 at price 50 gives -100.
      Return mStockChange * mPrice
    End Get
  End Property
  <ALTALIOAttribute(PropertyType.String, "n", 100, "Lagerverdi")> _
  Public ReadOnly Property StockValue() As Decimal
    Get
      ' Same product as NetAmount, read through the properties instead of the fields.
      Return Count * Price
    End Get
  End Property
  <ALTALIOAttribute(PropertyType.List, "", 100, "Serienr")> _
  Public ReadOnly Property SerialNumbers() As SmartList(Of SerialNumber)
    Get
      ' The list is created with this line as its owner. Its list, validity and change events feed
      ' ValidateMe and SetIsChanged.
      If mSerialNumbers Is Nothing Then
        mSerialNumbers = New SmartList(Of SerialNumber)(Me)
        AddHandler mSerialNumbers.ListChanged, AddressOf SerialNumbersChanged
        AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
        AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
      End If
      Return mSerialNumbers
    End Get
  End Property
  <ALTALIOAttribute(PropertyType.String, "", 100, "Lager ID")> _
  Public Property LocationID() As Integer
    Get
      Return mLocationID
    End Get
    Set(ByVal Value As Integer)
      ' A new location reloads the serial numbers and recomputes the difference against that
      ' location's stock.
      If ChangeProperty(mLocationID, Value) Then
        OnPropertyChange("LocationID")
        ValidateMe()
        SerialNumbers.Fill(Me)
        RefreshStockChange()
      End If
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.String, "", 100, "Frg/str ID")> _
  Public Property SizeColorID() As Integer
    Get
      Return mSizeColorID
    End Get
    Set(ByVal Value As Integer)
      If ChangeProperty(mSizeColorID, Value) Then
        OnPropertyChange("SizeColorID")
        ValidateMe()
        RefreshStockChange()
      End If
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.Object, "", 100, "Telling")> _
  Public ReadOnly Property StockOrder() As StockOrder
    Get
      ' Loaded from mParentID when the line was fetched without a parent object.
      If mParent Is Nothing Then
        mParent = New StockOrder(mParentID)
      End If
      Return mParent
    End Get
  End Property
  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then
      SqlCon.Open()
    End If
    Dim SqlC As SqlClient.SqlCommand = SqlCon.CreateCommand
    SqlC.Parameters.AddWithValue("PurchaseOrderLineID", mID)
    SqlC.Parameters.AddWithValue("PurchaseOrderID", ISNullIDDB(mParent, mParentID))
    SqlC.Parameters.AddWithValue("LineID", mLineID)
    ' Removes the count row by its key together with its LineType 2 adjustment rows, found by
    ' order and LineID.
    SqlC.CommandText = "Delete from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID or (PurchaseOrderID=@PurchaseOrderID and LineID=@LineID and LineType=2)"
    Try
      SqlC.ExecuteNonQuery()
    Catch SE As SqlClient.SqlException
      ' 547 is SQL Server's constraint-conflict error. It is turned into a warning that names the
      ' line and the referencing table.
      If SE.Number = 547 Then
        Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, Database.GetTableNameFromError(SE.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Filter is raw SQL appended after the LineType 1 condition. A reader opened here uses
  ''' CloseConnection, so closing it also closes SqlCon.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim SqlC As SqlClient.SqlCommand = SqlCon.CreateCommand
      SqlC.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, ToRecieveAverage, LocationID, SizeColorID, RowVersion from PurchaseOrderLines where LineType=1"
      If Filter <> "" Then
        SqlC.CommandText &= " and " & Filter
      End If
      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      SqlReader = SqlC.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read() Then
      mID = SqlReader.GetInt32(0)
      mParentID = IsNull(SqlReader(1), 0)
      mLineID = IsNull(SqlReader(2), 0)
      mArticleID = IsNull(SqlReader(3), 0)
      mDescription = IsNull(SqlReader(4), String.Empty)
      mCount = IsNull(SqlReader(5), 0)
      mPrice = IsNull(SqlReader(6), 0)
      mStockChange = IsNull(SqlReader(7), 0)
      mLocationID = IsNull(SqlReader(8), 0)
      mSizeColorID = IsNull(SqlReader(9), 0)
      mRowVersion = SqlReader.GetValue(10)
      ' With CloseReader False the reader stays open, so a caller loading children can keep
      ' reading the next rows.
      If CloseReader Then SqlReader.Close()
      ' An Article already created is pointed at the loaded ID instead of being replaced.
      If mArticle IsNot Nothing Then mArticle.ID = mArticleID
      SetObjectState(IObjectBase.ObjectStateEnum.NotNew)
      SetIsChanged(False)
      ValidateMe()
      OnIdChanged()
      OnPropertyChange(String.Empty)
      Return True
    Else
      ' The reader is closed when no row is left, even when the caller supplied it.
      SqlReader.Close()
      Return False
    End If
  End Function
  Protected Overloads Function FetchMe(ByRef Reader As Object, ByVal Parent As ObjectBase, ByVal CloseReader As Boolean) As Boolean
    If Parent Is Nothing Then
      Throw New Exception("Ordrehode er ikke satt")
    Else
      ' A parent with ID 0 has no saved lines, so the method returns False without querying.
      If Parent.ID = 0 Then
        Return False
      Else
        Return FetchMe(Reader, "PurchaseOrderID=" & Parent.ID, CloseReader)
      End If
    End If
  End Function

  Protected Overrides Sub InitMe()
    mSqlId = "PurchaseOrderLineID"
    mDescription = String.Empty
    ' A fresh line starts with an error message, so it counts as invalid until ValidateMe
    ' overwrites it.
    mError = "Du må velge en vare"
  End Sub
  Protected Overrides Sub ClearMe()
    mDescription = String.Empty
    mLineID = 0
    mArticleID = 0
    mCount = 0
    mSizeColorID = 0
    mLocationID = 0
    mPrice = 0
    If mArticle IsNot Nothing Then
      mArticle.Clear()
    End If
    ValidateMe()
  End Sub
  Protected Overrides Sub SaveMe()
    If IsValid Then
      If ISNullID(mParent, mParentID) > 0 Then
        If SqlCon.State = ConnectionState.Closed Then
          SqlCon.Open()
        End If
        Dim SqlC As SqlClient.SqlCommand = SqlCon.CreateCommand
        ' The price is always refreshed from the article at save, which overrides any value set
        ' through Price.
        mPrice = Article.AveragePurchasePrice
        SqlC.Parameters.AddWithValue("PurchaseOrderID", ISNullIDDB(mParent, mParentID))
        SqlC.Parameters.AddWithValue("ArticleID", ISNullIDDB(mArticle, mArticleID))
        SqlC.Parameters.AddWithValue("Description", mDescription)
        SqlC.Parameters.AddWithValue("Count", mCount)
        SqlC.Parameters.AddWithValue("Price", mPrice)
        SqlC.Parameters.AddWithValue("ToRecieveAverage", mStockChange)
        SqlC.Parameters.AddWithValue("LocationID", ISNullIDDB(Nothing, mLocationID))
        SqlC.Parameters.AddWithValue("SizeColorID", ISNullIDDB(Nothing, mSizeColorID))
        ' Reading StockOrder here also loads mParent when it is missing, which mParent.AllRecieved
        ' below relies on.
        SqlC.Parameters.AddWithValue("PurchaseDate", StockOrder.OrderDate)
        If mID = 0 Then
          SqlC.CommandText = "Select isnull(max(LineID),0) + 1 from PurchaseOrderLines where PurchaseOrderID=@PurchaseOrderID"
          mLineID = SqlC.ExecuteScalar
          SqlC.Parameters.AddWithValue("LineID", mLineID)
          ' OUTPUT returns the identity and RowVersion, which are needed for later updates.
          SqlC.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, ToRecieveAverage, LineType, LocationID, SizeColorID, PurchaseDate) output inserted.PurchaseOrderLineID, inserted.RowVersion values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @ToRecieveAverage, 1, @LocationID, @SizeColorID, @PurchaseDate)"
          Using reader As SqlClient.SqlDataReader = SqlC.ExecuteReader
            reader.Read()
            ChangeProperty(mID, reader.GetInt32(0))
            mRowVersion = reader.GetValue(1)
          End Using
          OnIdChanged()
        Else
          SqlC.Parameters.AddWithValue("PurchaseOrderLineID", mID)
          SqlC.Parameters.AddWithValue("RowVersion", mRowVersion)
          ' Optimistic concurrency: the update matches only while RowVersion is unchanged. When
          ' nothing is updated, ExecuteScalar returns Nothing and the save fails with a warning.
          SqlC.CommandText = "Update PurchaseOrderLines set ArticleID=@ArticleID, Description=@Description, Count=@Count, Price=@Price, ToRecieveAverage=@ToRecieveAverage, LocationID=@LocationID, SizeColorID=@SizeColorID, PurchaseDate=@PurchaseDate output inserted.RowVersion where PurchaseOrderLineID=@PurchaseOrderLineID and RowVersion=@RowVersion"
          Dim RowVersion As Object = SqlC.ExecuteScalar
          If RowVersion Is Nothing Then
            SqlCon.Close()
            Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
          Else
            mRowVersion = RowVersion
          End If
        End If
        ' Once the count is finished, a nonzero difference turns on stock control for the article
        ' and inserts a LineType 2 row that reuses the parameters. For example, counted 10 with
        ' stock 12 inserts Count -2. Each such save inserts another row, and StockChanged sums
        ' them.
        If mParent.AllRecieved AndAlso mStockChange <> 0 Then
          Article.Fetch("ArticleID=" & Article.ID)
          If Not Article.StockControl Then
            Article.StockControl = True
            Article.Save()
          End If
          SqlC.Parameters("Count").Value = mStockChange
          SqlC.Parameters("Price").Value = mPrice
          SqlC.Parameters("ToRecieveAverage").Value = mPrice
          ' The LineID parameter exists only on the insert path, so after an update it has to be
          ' added.
          If SqlC.Parameters.Contains("LineID") Then
            SqlC.Parameters("LineID").Value = mLineID
          Else
            SqlC.Parameters.AddWithValue("LineID", mLineID)
          End If
          SqlC.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, ToRecieveAverage, LineType, LocationID, SizeColorID, PurchaseDate) values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @ToRecieveAverage, 2, @LocationID, @SizeColorID, @PurchaseDate)"
          SqlC.ExecuteNonQuery()
        End If
        For Each Ser As SerialNumber In SerialNumbers
          ' Serial numbers not yet tied to an intake are stamped with this line's ID before the
          ' list accepts its changes.
          If Ser.InID = 0 Then
            Ser.InID = ID
            Ser.InType = SerialNumberInType.StockOrder
          End If
        Next
        SerialNumbers.AcceptChanges()
        SqlCon.Close()
      Else
        Throw New System.ComponentModel.WarningException("Ordrehode er ikke lagret")
      End If
    Else
      Throw New System.ComponentModel.WarningException("Tellelinjen er ikk gyldig" & vbNewLine & mError)
    End If
    ' Raised only after a successful save. Handler exceptions are swallowed so they cannot undo
    ' the reported save.
    Try
      RaiseEvent SharedSaved(Me, New SavedEventArgs)
    Catch Ex As Exception
    End Try
  End Sub

  Protected Sub SerialNumbersIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
    SetIsChanged(True)
  End Sub
  Protected Sub SerialNumbersChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
    ValidateMe()
  End Sub
  Protected Sub SerialNumbersIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
    ValidateMe()
  End Sub

  Private mError As String
  Public Sub ValidateMe()
    ' RaiseChanged is True when an error was present before. Notification is sent only when
    ' validity flips: from invalid to valid through the first branch below, from valid to invalid
    ' through the second. Invalid to invalid sends nothing even when the message changes.
    Dim RaiseChanged As Boolean = ChangeProperty(mError, String.Empty)
    If mParent IsNot Nothing AndAlso mParent.ContainsOrderline(Me) Then
      mError = "Det finnes en annen linje med samme vare, lager og farge/størrelse"
    End If
    If ISNullID(mArticle, mArticleID) = 0 Then
      mError &= "Artikkel kan ikke være blank" & vbNewLine
    Else
      Dim WC As String
      ' A zero location or size/colour is matched as a NULL column, so the check finds rows saved
      ' without one.
      If mLocationID = 0 Then
        WC = " and LocationId is null"
      Else
        WC = " and LocationId=" & mLocationID
      End If
      If mSizeColorID = 0 Then
        WC &= " and SizeColorId is null"
      Else
        WC &= " and SizeColorId=" & mSizeColorID
      End If
      Dim SQLC As New SqlClient.SqlConnection(Database.CurrentDatabase)
      ' Looks for the same article, location and size/colour in another unfinished count
      ' (ordertype 1, AllRecieved 0). It uses its own connection rather than SqlCon. When no row
      ' is found, ExecuteScalar gives Nothing, which converts to 0.
      Dim SqlComm As New SqlClient.SqlCommand("select top 1 PurchaseOrderId from PurchaseOrderLines where PurchaseOrderId in (select PurchaseOrderId from PurchaseOrders where ordertype=1 and AllRecieved=0 and PurchaseOrderId<>" & ISNullID(mParent, mParentID) & ") and ArticleId=" & ISNullID(mArticle, mArticleID) & WC, SQLC)
      SQLC.Open()
      Dim PID As Integer = SqlComm.ExecuteScalar
      SQLC.Close()
      If PID > 0 Then
        mError &= "To tellinger kan ikke innholde samme vare/lager. Det finnes en linje med samme vare, lager og farge/størrelse på telling nr. " & PID & vbNewLine
      End If
    End If
    If mDescription = String.Empty Then
      mError &= "Beskrivelse kan ikke være blank" & vbNewLine
    End If
    If Not StockOrder.NoErrorOnSerialNumbers Then
      ' Serial numbers are checked only when the article's SerialNumbers setting exceeds 1. The
      ' count must equal the number of serials, so a count of 3 with 2 serials is an error.
      If Article.SerialNumbers > 1 Then
        If Not SerialNumbers.IsValid Then
          mError &= "Serienr ikke ok" & vbNewLine
        End If
        If SerialNumbers.Count <> mCount Then
          mError &= "Feil antall serienr" & vbNewLine
        End If
      End If
    End If
    If Not mNoErrorOnSizeColor AndAlso Article.UseSizeColor AndAlso mSizeColorID = 0 Then
      mError &= "Du må angi farge størrelse" & vbNewLine
    End If
    If mCount < 0 OrElse mCount > 999999999.99 Then
      mError &= "Antall må være mellom 0 og 999 999 999,99" & vbNewLine
    End If
    If mError = String.Empty Then
      SetIsValid(True)
      If RaiseChanged Then OnPropertyChange(String.Empty)
    Else
      SetIsValid(False)
      If Not RaiseChanged Then OnPropertyChange(String.Empty)
    End If
  End Sub
  Public Sub SetNoErrorOnSizeColor(Value As Boolean)
    mNoErrorOnSizeColor = Value
  End Sub

  Public Sub RefreshStockChange()
    ' The difference is counted minus stock at CorrectionDateTime. For example, counted 10 against
    ' 12 in stock gives -2, and counted 15 gives +3.
    If ChangeProperty(mStockChange, mCount - Article.GetStock(mLocationID, mSizeColorID, StockOrder.CorrectionDateTime)) Then
      OnPropertyChange("StockChange")
    End If
  End Sub
  Public Sub RefreshArticle()
    ' Uses mArticle directly, so the article must already be loaded. The current size/colour is
    ' kept and the host is asked only when there is none.
    mArticle.Refresh(False)
    If mArticle.UseSizeColor Then
      mSizeColorID = SizeColorID
      If mSizeColorID = 0 Then
        Dim dacea As New ChooseSizeColorEventArgs
        dacea.Article = mArticle
        RaiseEvent ChooseSizeColor(Me, dacea)
        mSizeColorID = dacea.SizeColorID
      End If
      ' When no variant is chosen, the previous description stays as it was.
      If mSizeColorID > 0 Then
        Dim SC As New SizeColor(mSizeColorID)
        mDescription = mArticle.Name & " " & SC.Color.Name & " " & SC.Size.Name
      End If
    Else
      mDescription = mArticle.Name
      mSizeColorID = 0
    End If
    mPrice = mArticle.AveragePurchasePrice
    OnPropertyChange(String.Empty)
  End Sub

  Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements Global.System.ComponentModel.IDataErrorInfo.Item
    Get
      ' Per-column errors are always empty. All messages are reported through Error.
      Return String.Empty
    End Get
  End Property

  Public ReadOnly Property [Error]() As String Implements Global.System.ComponentModel.IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

#Region "IChild Members"

  Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
    ' Passes CloseReader False so the parent's child loading can keep reading rows from the same
    ' reader.
    Return FetchMe(Reader, "PurchaseOrderID=" & Parent.ID, False)
  End Function

#End Region

#Region "Delegates"
  Public Delegate Sub ChooseSizeColorDelegate(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
  Public Delegate Sub ChooseArticleDelegate(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
#End Region
End Class
