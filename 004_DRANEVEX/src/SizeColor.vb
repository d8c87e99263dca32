' Holds one size/colour variant of an article and keeps it in step with the SizeColors table, its
' list of EAN numbers and the stock figures summed from order and purchase order lines. FetchMe
' loads the row, either by running its own query or by reading the next row of a reader shared
' with sibling variants. Loading only marks the stock figures as stale; the first read of a stock
' property runs RefreshStock once. Changes to the linked Size, Color and EAN list feed back
' through event handlers into ValidateMe, which collects keyed rule messages into mRules and
' publishes them through IDataErrorInfo. SaveMe refuses to write while any rule is broken.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient

<ALTALIOClass("Color,Size,EanNoString,AvailableStock", , DataText:="Farge/Størrelse", DataTextPlural:="Farger/Størrelser")> _
Public Class SizeColor
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild

#Region " Variables "
    Private mMinimumStock As Decimal
    Private mMaximumStock As Decimal
    Private mDiscontinued As Boolean
    Private mSupplierArtNo As String
    Private mSizeInfo As String
    ''' <summary>
    ''' Created and filled lazily by the EanNos property, so it stays Nothing until first read;
    ''' several methods only touch it when it already exists.
    ''' </summary>
    Private mEanNos As SmartList(Of EanNo)
    Private mStock As Decimal
    Private mAvailableStock As Decimal
    Private mPurchaseOrderCount As Decimal
    Private mOrderCount As Decimal
    ''' <summary>
    ''' False means the four stock figures above are stale and the next read of any stock property
    ''' runs RefreshStock; FetchMe clears it and ClearMe sets it.
    ''' </summary>
    Private mStockFetched As Boolean

    Private mName As String
    Private mArticleID As Integer
    Private mArticle As Article
    Private mSizeID As Integer
    Private mSize As Size
    Private mColorID As Integer
    Private mColor As ALTALIOColor

    Private mError As String
    ''' <summary>
    ''' Maps a rule key ("SizeColor", "Article", "EanNos", "EanNoString") to its message; the error
    ''' state is broken exactly while this holds any entry.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
#End Region

#Region " New() "
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' A failed fetch (no row for the ID) falls back to the blank initial state instead of
        ' leaving the object half-filled.
        If Not FetchMe(Nothing, "SizeColorID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Parent As Article)
        ' The parent is stored before MyBase.Init, so the article link is already in place by the
        ' time validation runs.
        mArticle = Parent
        MyBase.Init()
    End Sub
#End Region

#Region " EanNos "
    <ALTALIOAttribute(PropertyType.OneToMany, , , "Eannr", Insert:=True, Save:=True)>
    Public ReadOnly Property EanNos As SmartList(Of EanNo)
        Get
            ' For a record not yet saved, mID is 0, so the filter matches EAN rows with
            ' SizeColorID=0 under the article.
            If mEanNos Is Nothing Then
                mEanNos = New SmartList(Of EanNo)(mArticle, False)
                mEanNos.Fill("ArticleID=" & ISNullID(mArticle, mArticleID) & " and SizeColorID=" & mID)
                ' These three handlers are attached only once, when the list is created; edits to
                ' the list then reach this record's change flag and validation.
                AddHandler mEanNos.ListChanged, AddressOf EanNos_ListChanged
                AddHandler mEanNos.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mEanNos.IsValidChanged, AddressOf ListIsValidChanged
            End If

            Return mEanNos
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Value, , DataPosition:=100, DataText:="Første EanNr")>
    Public Property EanNoString As String
        Get
            If EanNos.Count > 0 Then
                Return EanNos(0).EanNr
            End If

            Return String.Empty
        End Get

        Set(ByVal value As String)
            ' Reading EanNos here forces the list to load. An empty or blank value removes the
            ' first EAN, a non-blank value overwrites it, and when the list is empty a blank value
            ' is ignored instead of adding an empty entry.
            If EanNos.Count > 0 Then
                If value Is Nothing OrElse String.IsNullOrEmpty(value.Trim) Then
                    EanNos.RemoveAt(0)
                Else
                    EanNos(0).EanNr = value
                End If
            Else
                If Not value Is Nothing AndAlso value.Trim <> String.Empty Then
                    EanNos.AddNew().EanNr = value
                End If
            End If
        End Set
    End Property
#End Region

#Region " Size "
    <ALTALIOAttribute(PropertyType.Object, , DataPosition:=100, DataText:="Str")>
    Public ReadOnly Property Size As Size
        Get
            If mSize Is Nothing Then
                ' Built from the stored ID on first access; its IdChanged event is hooked so that
                ' choosing another size marks this record as changed.
                mSize = New Size(mSizeID)
                AddHandler mSize.IdChanged, AddressOf LinkedIdChanged
            End If

            Return mSize
        End Get
    End Property
#End Region

#Region " Article "
    <ALTALIOAttribute(PropertyType.Object, , DataPosition:=100, DataText:="Vare", updatable:=True)>
    Public ReadOnly Property Article As Article
        Get
            If mArticle Is Nothing Then
                ' No IdChanged handler is wired here, unlike Size and Color, so changes to the
                ' article's ID are only picked up through FetchMe and SaveMe.
                mArticle = New Article(mArticleID)
            End If

            Return mArticle
        End Get
    End Property
#End Region

#Region " Color "
    <ALTALIOAttribute(PropertyType.Object, , DataPosition:=100, DataText:="Farge")>
    Public ReadOnly Property Color As ALTALIOColor
        Get
            If mColor Is Nothing Then
                mColor = New ALTALIOColor(mColorID)
                AddHandler mColor.IdChanged, AddressOf LinkedIdChanged
            End If

            Return mColor
        End Get
    End Property
#End Region

#Region " Stock "
    <ALTALIOAttribute(PropertyType.Value, "n0", DataPosition:=50, DataText:="Saldo")>
    Public ReadOnly Property Stock As Decimal
        Get
            ' Any of the four stock properties triggers the same single query, which fills all
            ' four figures at once.
            If mStockFetched = False Then
                RefreshStock()
            End If

            ' The article is loaded on demand because its StockControl flag decides whether the
            ' summed figure is shown; without a linked article the result is 0.
            If mArticle Is Nothing AndAlso mArticleID > 0 Then
                mArticle = New Article(mArticleID)
            End If

            If Not mArticle Is Nothing AndAlso mArticle.StockControl = True Then
                Return mStock
            End If

            Return 0
        End Get
    End Property
#End Region

#Region " PurchaseOrderCount "
    <ALTALIOAttribute(PropertyType.Value, "n0", DataPosition:=50, DataText:="I best.")>
    Public ReadOnly Property PurchaseOrderCount As Decimal
        Get
            ' Unlike Stock and AvailableStock, this figure is returned whether or not the article
            ' has stock control.
            If mStockFetched = False Then
                RefreshStock()
            End If

            Return mPurchaseOrderCount
        End Get
    End Property
#End Region

#Region " OrderCount "
    <ALTALIOAttribute(PropertyType.Value, "n0", DataPosition:=50, DataText:="I ordre")>
    Public ReadOnly Property OrderCount As Decimal
        Get
            If mStockFetched = False Then
                RefreshStock()
            End If

            Return mOrderCount
        End Get
    End Property
#End Region

#Region " AvailableStock "
    <ALTALIOAttribute(PropertyType.Value, "n0", DataPosition:=80, DataText:="Disponibelt")>
    Public ReadOnly Property AvailableStock As Decimal
        Get
            If mStockFetched = False Then
                RefreshStock()
            End If

            If mArticle Is Nothing AndAlso mArticleID > 0 Then
                mArticle = New Article(mArticleID)
            End If

            ' Same gate as Stock: the computed available figure is only exposed when the article
            ' has stock control switched on.
            If Not mArticle Is Nothing AndAlso mArticle.StockControl = True Then
                Return mAvailableStock
            End If

            Return 0
        End Get
    End Property
#End Region

#Region " SizeInfo "
    <ALTALIOAttribute(PropertyType.Value, DataPosition:=100, DataText:="Str.Info")>
    Public Property SizeInfo As String
        Get
            Return mSizeInfo
        End Get

        Set(value As String)
            If ChangeProperty(mSizeInfo, value) Then
                OnPropertyChange("SizeInfo")
            End If
        End Set
    End Property
#End Region

#Region " SupplierArtNo "
    <ALTALIOAttribute(PropertyType.Value, DataPosition:=100, DataText:="Lev. varenr")>
    Public Property SupplierArtNo As String
        Get
            Return mSupplierArtNo
        End Get

        Set(value As String)
            If ChangeProperty(mSupplierArtNo, value) Then
                OnPropertyChange("SupplierArtNo")
            End If
        End Set
    End Property
#End Region

#Region " Discontinued "
    <ALTALIOAttribute(PropertyType.Value, DataPosition:=100, DataText:="Utgått")>
    Public Property Discontinued As Boolean
        Get
            Return mDiscontinued
        End Get

        Set(value As Boolean)
            If ChangeProperty(mDiscontinued, value) Then
                OnPropertyChange("Discontinued")
            End If
        End Set
    End Property
#End Region

#Region " MinimumStock "
    <ALTALIOAttribute(PropertyType.Value, DataPosition:=100, DataText:="Minimum lager")>
    Public Property MinimumStock As Decimal
        Get
            Return mMinimumStock
        End Get

        Set(value As Decimal)
            If ChangeProperty(mMinimumStock, value) Then
                OnPropertyChange("MinimumStock")
            End If
        End Set
    End Property
#End Region

#Region " MaximumStock "
    <ALTALIOAttribute(PropertyType.Value, DataPosition:=100, DataText:="Maksimum lager")>
    Public Property MaximumStock As Decimal
        Get
            Return mMaximumStock
        End Get

        Set(value As Decimal)
            If ChangeProperty(mMaximumStock, value) Then
                OnPropertyChange("MaximumStock")
            End If
        End Set
    End Property
#End Region

#Region " RefreshStock() "
    Protected Sub RefreshStock()
        ' An unsaved record (ID 0) has no lines in the database, so all figures are zeroed without
        ' a query.
        If mID > 0 Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand

            Cmd.Parameters.AddWithValue("SizeColorId", mID)

            ' Returns one row of six separate sums, read by position below. SUM over no matching
            ' rows yields NULL, which the IsNull calls turn into 0.
            Cmd.CommandText = "Select (select sum([count])" &
                " from purchaseorderlines" &
                " where SizeColorId=@SizeColorId and" &
                " linetype=2)," &
                " (select sum([count])" &
                " from orderlines" &
                " inner join orders on orderlines.orderid=orders.orderid" &
                " where SizeColorId=@SizeColorId and" &
                " (OrderType=1 or OrderType=3 or (OrderType=2 and InvoiceNo>0)) and" &
                " (LineType=0 or LineType=3))," &
                " (select sum([ToRecieveAverage])" &
                " from purchaseorderlines" &
                " inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid" &
                " where ordertype=0 and AllRecieved=0 and SizeColorId=@SizeColorId and linetype<>2)," &
                "(select sum([count])" &
                " from orderlines" &
                " inner join orders on orderlines.orderid=orders.orderid" &
                " left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID" &
                " left join locations on orderlines.locationid=locations.locationid" &
                " where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and" &
                " (OrderType=0 or (OrderType=2 and isnull(invoiceno,0)=0 and (AffectsAvailability=1 or AffectsAvailability is null))) and" &
                " (LineType=0 or Linetype=3) and" &
                " SizeColorId=@SizeColorId)," &
                " (select sum([count])" &
                " from purchaseorderlines" &
                " left join locations on purchaseorderlines.locationid=locations.locationid" &
                " where locations.ExemptAvailability=1 and" &
                " SizeColorId=@SizeColorId and" &
                " linetype=2)," &
                " (select sum([count])" &
                " from orderlines" &
                " inner join orders on orderlines.orderid=orders.orderid" &
                " left join locations on orderlines.locationid=locations.locationid" &
                " where locations.ExemptAvailability=1 and" &
                " SizeColorId=@SizeColorId and" &
                " (OrderType=1 or OrderType=3 or (OrderType=2 and InvoiceNo>0)) and" &
                " (LineType=0 or LineType=3))"

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' CloseConnection closes SqlCon together with the reader; the explicit SqlCon.Close
            ' afterwards covers the same connection.
            Dim Reader As SqlDataReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)

            If Reader.Read Then
                ' Stock is column 0 minus column 1, and available is stock minus columns 3 and 4
                ' plus column 5. For example 10, 3, _, 2, 1, 1 gives stock 7 and available 7 - 2 -
                ' 1 + 1 = 5.
                mStock = IsNull(Reader.Item(0), 0) - IsNull(Reader.Item(1), 0)
                mAvailableStock = mStock - IsNull(Reader.Item(3), 0) - IsNull(Reader.Item(4), 0) + IsNull(Reader.Item(5), 0)

                mPurchaseOrderCount = IsNull(Reader.Item(2), 0)
                ' OrderCount reuses column 3, the same sum that is subtracted from the available
                ' figure.
                mOrderCount = IsNull(Reader.Item(3), 0)
            End If

            Reader.Close()
            SqlCon.Close()
        Else
            mStock = 0
            mPurchaseOrderCount = 0
            mAvailableStock = 0
            mOrderCount = 0
        End If

        ' Set on both paths, so a record with ID 0 is not queried again on later reads.
        mStockFetched = True
    End Sub
#End Region

#Region " EanNos_ListChanged() "
    Protected Sub EanNos_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        ' Only a change at position 0 matters here, because EanNoString and its rule are both
        ' based on the first EAN alone.
        If e.NewIndex = 0 Then
            OnPropertyChange("EanNoString")

            If Not mEanNos Is Nothing AndAlso mEanNos.Count > 0 Then
                If mEanNos(0).IsValid Then
                    mRules.Remove("EanNoString")
                Else
                    ' The first EAN's own error text becomes this record's message under the
                    ' EanNoString key, so a grid column bound to EanNoString shows it.
                    mRules.Item("EanNoString") = mEanNos(0).Error
                End If
            Else
                mRules.Remove("EanNoString")
            End If
            CheckRules()
        End If
    End Sub
#End Region

#Region " List events "
    Protected Sub ListIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        ' Only the switch to changed is passed on; a list going back to unchanged does not clear
        ' this record's flag.
        If e.NewState Then
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.UpdateMe)
        End If
    End Sub

    Protected Sub ListIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub
#End Region

#Region " ChildIdChanged "
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ' Raised when the linked Size or Color takes a new ID; the record is marked for update and
        ' revalidated, because the size-or-colour rule depends on those IDs.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.UpdateMe)
        ValidateMe()

        OnPropertyChange(String.Empty)
    End Sub
#End Region

#Region " ClearMe() "
    Protected Overrides Sub ClearMe()
        mSizeID = 0
        mColorID = 0
        ' Marked as fetched with zeros, so a cleared record does not query stock for a stale ID.
        mStockFetched = True
        mStock = 0
        mSupplierArtNo = String.Empty
        mAvailableStock = 0
        mSizeInfo = String.Empty
        mDiscontinued = False
        mOrderCount = 0
        mMaximumStock = 0
        mMinimumStock = 0
        mPurchaseOrderCount = 0
        mSizeInfo = String.Empty

        ' Linked objects that already exist are cleared in place rather than dropped, so the event
        ' handlers attached to them stay wired.
        If Not mSize Is Nothing Then
            mSize.Clear()
        End If

        If Not mColor Is Nothing Then
            mColor.Clear()
        End If

        If Not mEanNos Is Nothing Then
            mEanNos.Clear()
        End If

        ValidateMe()
    End Sub
#End Region

#Region " DeleteMe() "
    Protected Overrides Sub DeleteMe()
        Try
            ' The EAN rows are removed first and then the SizeColors row; Commit is reached only
            ' if both steps finish without an exception. Reading EanNos here loads the list if it
            ' was not loaded before.
            Using Sql As New SqlManager(True)
                EanNos.DeleteAllOrNoneFromDb()

                Using Cmd As SqlCommand = Sql.CreateCommand("delete from SizeColors where SizeColorID=@SizeColorID")
                    Cmd.Parameters.AddWithValue("SizeColorID", mID)

                    Cmd.ExecuteNonQuery()

                    Sql.Commit()
                End Using
            End Using
        Catch ex As SqlException
            ' SQL error 547 is turned into a WarningException built from the localized
            ' cannot-delete message, this ID and the table name taken from the error text; every
            ' other SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            End If

            Throw
        End Try
    End Sub
#End Region

#Region " FetchMe() "
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader supplied, the method runs its own query; with a reader supplied, the
        ' Filter is ignored and the next row of that reader is consumed.
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand

            Cmd.CommandText = "Select SizeColors.SizeColorID, SizeColors.ArticleID, SizeColors.SizeID, SizeColors.ColorID, SizeColors.SizeInfo, SizeColors.SupplierArtNo, SizeColors.Discontinued, SizeColors.MinimumStock, SizeColors.MaximumStock" &
                " from SizeColors" &
                " left join Sizes on Sizes.SizeId=SizeColors.SizeId" &
                " left join Colors on Colors.ColorId=SizeColors.ColorId"

            If Filter <> "" Then
                ' The filter is concatenated into the SQL text as given, so callers pass complete
                ' conditions such as "SizeColorID=5".
                Cmd.CommandText &= " where " & Filter
            End If

            ' A default colour-then-size ordering is added unless the filter already brings its
            ' own ORDER BY.
            If Not Cmd.CommandText.ToLower.Contains("order by") Then
                Cmd.CommandText &= " Order by Colors.Code, Colors.Name, Sizes.Code, Sizes.Name"
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' The new reader goes back through the ByRef parameter, so a caller looping over fill
            ' can keep reading further rows from the same result set.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mArticleID = SqlReader.GetInt32(1)
            ' Size and colour are optional columns; NULL is stored as ID 0, which is the value
            ' ValidateMe treats as "not set".
            If SqlReader.IsDBNull(2) Then
                mSizeID = 0
            Else
                mSizeID = SqlReader.GetInt32(2)
            End If
            If SqlReader.IsDBNull(3) Then
                mColorID = 0
            Else
                mColorID = SqlReader.GetInt32(3)
            End If
            mSizeInfo = If(SqlReader.IsDBNull(4), String.Empty, SqlReader.GetString(4))
            If SqlReader.IsDBNull(5) Then
                mSupplierArtNo = String.Empty
            Else
                mSupplierArtNo = SqlReader.GetString(5)
            End If
            If SqlReader.IsDBNull(6) Then
                mDiscontinued = False
            Else
                mDiscontinued = SqlReader.GetBoolean(6)
            End If
            mMinimumStock = SqlReader.GetDecimal(7)
            mMaximumStock = SqlReader.GetDecimal(8)
            ' fill passes False so the shared reader stays open for the next sibling; a
            ' single-record fetch closes it here.
            If CloseReader = True Then
                SqlReader.Close()
            End If

            ' The stock sums belong to the newly loaded ID, so they are marked stale and
            ' recomputed on the next read.
            mStockFetched = False

            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.NoUpdate)

            ' Size and Color objects that already exist are repointed to the new IDs rather than
            ' replaced, keeping their IdChanged handlers attached.
            If Not mColor Is Nothing Then
                mColor.ID = mColorID
            End If

            If Not mSize Is Nothing Then
                mSize.ID = mSizeID
            End If

            If Not mEanNos Is Nothing Then
                mEanNos.Fill("ArticleID=" & mArticleID & " and SizeColorID=" & mID)
            End If

            If Not mArticle Is Nothing Then
                ' If this record was created under a parent whose ID differs from the loaded
                ' ArticleID, the parent's ID is overwritten and the record is flagged for update
                ' instead of being left clean.
                If mArticle.ID <> mArticleID Then
                    mArticle.ID = mArticleID
                    SetIsChanged(True)
                    SetObjectState(IObjectBase.ObjectStateEnum.UpdateMe)
                End If
            End If

            ValidateMe()
            OnIdChanged()
            ' Raised with an empty name after every field has been loaded, rather than once per
            ' property.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row remains, the reader is closed even if the caller asked to keep it open,
            ' which ends a fill loop over siblings.
            SqlReader.Close()
            Return False
        End If
    End Function
#End Region

#Region " InitMe() "
    Protected Overrides Sub InitMe()
        mSqlId = "SizeColorID"
        mSizeInfo = String.Empty
        mSupplierArtNo = String.Empty
        ValidateMe()
    End Sub
#End Region

#Region " SaveMe() "
    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' Validity alone does not ensure a saved parent: an article object with ID 0 passes
            ' the Article rule but cannot be written as a foreign key.
            If ISNullID(mArticle, mArticleID) = 0 Then
                Throw New WarningException("Varen som eier Størrelse/Farge kombinasjon har ingen ID")
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            Dim Cmd As SqlCommand = SqlCon.CreateCommand

            Cmd.Parameters.AddWithValue("ArticleID", ISNullID(mArticle, mArticleID))
            Cmd.Parameters.AddWithValue("SizeID", ISNullIDDB(mSize, mSizeID))
            Cmd.Parameters.AddWithValue("ColorID", ISNullIDDB(mColor, mColorID))
            Cmd.Parameters.AddWithValue("SizeInfo", mSizeInfo)
            Cmd.Parameters.AddWithValue("SupplierArtNo", mSupplierArtNo)
            Cmd.Parameters.AddWithValue("Discontinued", mDiscontinued)
            Cmd.Parameters.AddWithValue("MinimumStock", mMinimumStock)
            Cmd.Parameters.AddWithValue("MaximumStock", mMaximumStock)

            If mID = 0 Then
                Cmd.CommandText = "Insert into SizeColors (ArticleID, SizeID, ColorID, SizeInfo, SupplierArtNo, Discontinued, MinimumStock, MaximumStock)" &
                    " output inserted.SizeColorID" &
                    " Values (@ArticleID, @SizeID, @ColorID, @SizeInfo, @SupplierArtNo, @Discontinued, @MinimumStock, @MaximumStock)"

                ' OUTPUT inserted.SizeColorID returns the new identity in the same statement, and
                ' ExecuteScalar reads it as the record's new ID.
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("SizeColorID", mID)

                Cmd.CommandText = "Update SizeColors" &
                    " set ArticleID=@ArticleID," &
                    " SizeID=@SizeID," &
                    " ColorID=@ColorID," &
                    " SizeInfo=@SizeInfo," &
                    " SupplierArtNo=@SupplierArtNo," &
                    " Discontinued=@Discontinued," &
                    " MinimumStock=@MinimumStock," &
                    " MaximumStock=@MaximumStock" &
                    " where SizeColorID=@SizeColorID"

                Cmd.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            Throw New WarningException("Størrelse/Farge kombinasjon er ikke gyldig" & vbCrLf & mError)
        End If

        ' Runs only after a successful insert or update, since the invalid path throws first; each
        ' EAN takes the current ID, which is new after an insert, before AcceptChanges.
        If Not mEanNos Is Nothing Then
            For Each ean In mEanNos
                ean.SizeColorID = ID
            Next

            mEanNos.AcceptChanges()
        End If
    End Sub
#End Region

#Region " ValidateMe "
    Private Sub ValidateMe()
        'Kan ikke være både farge=null og størrelse=null
        If ISNullID(mSize, mSizeID) = 0 AndAlso ISNullID(mColor, mColorID) = 0 Then
            mRules.Item("SizeColor") = "Både farge og størrelse kan ikke være blank"
        Else
            mRules.Remove("SizeColor")
        End If

        ' An article object that is present passes this rule even when its ID is still 0; SaveMe
        ' checks that ID separately.
        If (mArticle Is Nothing AndAlso mArticleID = 0) Then
            mRules.Item("Article") = "Er ikke koblet til er vare!"
        Else
            mRules.Remove("Article")
        End If
        If Not mEanNos Is Nothing AndAlso Not mEanNos.IsValid Then
            mRules.Item("EanNos") = "Eannr listen har en feil"
        Else
            mRules.Remove("EanNos")
        End If

        ' Repeats the first-EAN check from EanNos_ListChanged, so a full revalidation also picks
        ' up errors that no list event has reported.
        If Not mEanNos Is Nothing AndAlso mEanNos.Count > 0 Then
            If mEanNos(0).IsValid Then
                mRules.Remove("EanNoString")
            Else
                mRules.Item("EanNoString") = mEanNos(0).Error
            End If
        Else
            mRules.Remove("EanNoString")
        End If
        CheckRules()
    End Sub

    Private Sub CheckRules()
        If mRules.Count > 0 Then
            ' The messages are joined with CRLF in dictionary order, e.g. two broken rules give
            ' "msg1" & vbCrLf & "msg2".
            Dim erray(mRules.Count - 1) As String
            mRules.Values.CopyTo(erray, 0)

            Dim Msg As String = Join(erray, vbCrLf)
            ' "Error" is raised only when the joined text actually differs, which avoids repeated
            ' notifications on every revalidation.
            If mError <> Msg Then
                mError = Msg
                OnPropertyChange("Error")
            End If

            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub
#End Region

#Region " IDataErrorInfo "
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Only rule keys that match a property name, such as "Article" or "EanNoString", show
            ' up per column; other keys appear only in Error.
            If mRules.ContainsKey(columnName) Then
                Return mRules.Item(columnName)
            End If

            Return String.Empty
        End Get
    End Property
#End Region

    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        ' Called once per sibling by the parent article. The first call has no reader, runs the
        ' query for all of that article's variants, and returns the reader through Reader; later
        ' calls read the next row.
        Return FetchMe(Reader, "ArticleID=" & Parent.ID, False)
    End Function

    Public Overrides Function ToString() As String
        ' And binds tighter than OrElse, so the colour name is shown when either the loaded Color
        ' or the stored colour ID is positive, e.g. "Red M"; otherwise only the size name is
        ' returned.
        If Not mColor Is Nothing AndAlso mColor.ID > 0 OrElse mColorID > 0 Then
            Return Me.Color.Name & " " & Me.Size.Name
        Else
            Return Me.Size.Name
        End If
    End Function
End Class
