' Represents one line of a stock transfer order, stored in the PurchaseOrderLines table as a
' LineType 1 row under a StockTransferOrder. Setting ArticleNo resolves typed or scanned text to
' an article, and possibly a size/colour, through a chain of lookups. It raises ChooseArticle,
' ChooseSizeColor and SerialNumbersWanted so the user interface can settle ambiguous input.
' ValidateMe rebuilds mError, which drives IsValid and IDataErrorInfo.Error, and SaveMe refuses
' invalid lines and needs the parent order saved first. Once the parent reports AllReceived, each
' save also writes an outgoing and an incoming LineType 2 row and moves the serial numbers to
' them.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("ArticleNo,Description,Count", "ID", "Lageroverføringslinje", "Lageroverføringslinjer")>
Public Class StockTransferOrderLine
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild

    ''' <summary>
    ''' Raised after placeholder serial number rows are added, so a handler can have them filled in
    ''' for the current count.
    ''' </summary>
    Public Event SerialNumbersWanted(sender As Object)
    ''' <summary>
    ''' The handler writes its choice back into e (SizeColorID and optionally Count), and the
    ''' ArticleNo setter reads those values after raising the event.
    ''' </summary>
    Public Delegate Sub ChooseSizeColorDelegate(sender As Object, e As ChooseSizeColorEventArgs)
    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    ''' <summary>
    ''' Keeps a single delegate: each AddHandler replaces the stored one, so only the last
    ''' subscriber is called, and RemoveHandler clears it whatever delegate is passed.
    ''' </summary>
    Public Custom Event ChooseSizeColor As ChooseSizeColorDelegate
        AddHandler(value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = value
        End AddHandler
        RemoveHandler(value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As ChooseSizeColorEventArgs)
            If ChooseSizeColorSub IsNot Nothing Then
                ChooseSizeColorSub.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event
    Public Delegate Sub ChooseArticleDelegate(sender As Object, e As ChooseArticleEventArgs)
    Private ChooseArticleSub As ChooseArticleDelegate
    ''' <summary>
    ''' Same single-subscriber scheme as ChooseSizeColor; the handler sets e.Article, and leaving it
    ''' Nothing makes the ArticleNo setter throw "Ingen vare valgt".
    ''' </summary>
    Public Custom Event ChooseArticle As ChooseArticleDelegate
        AddHandler(value As ChooseArticleDelegate)
            ChooseArticleSub = value
        End AddHandler
        RemoveHandler(value As ChooseArticleDelegate)
            ChooseArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As ChooseArticleEventArgs)
            If ChooseArticleSub IsNot Nothing Then
                ChooseArticleSub.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event
    ''' <summary>
    ''' Shared across all instances and raised at the end of every successful SaveMe; exceptions
    ''' from handlers are swallowed there.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mEPLCount As Decimal
    Private mInfo As String
    ''' <summary>
    ''' Backs TransferDate and is stored in the PurchaseDate column; ClearMe and a NULL column both
    ''' set it to the current time.
    ''' </summary>
    Private mPurchaseDate As Nullable(Of Date)
    Private mLocationID As Integer
    ''' <summary>
    ''' Holds the size/colour ID only until mSizeColor is loaded; after that the SizeColorID
    ''' property reads and writes the object's ID instead.
    ''' </summary>
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
    ''' <summary>
    ''' Set directly by the parent constructor, otherwise loaded lazily by PurchaseOrder from
    ''' mParentID; SaveMe throws while it is still Nothing.
    ''' </summary>
    Private mParent As StockTransferOrder
    Private mParentID As Integer
    Private mSerialNumbers As SmartList(Of SerialNumber)
    Private mLineID As Integer
    Private mArticle As Article
    Private mArticleID As Integer
    Private mDescription As String
    Private mCount As Decimal
    Private mPrice As Decimal
    Private mDiscount As Decimal
    Private mFreight As Decimal
    Private mRecievedCount As Decimal

    Private mRecieveCount As Decimal
    Private mRecievePrice As Decimal
    Private mRecieveFreight As Decimal
    Private mToRecieveCount As Decimal
    Private mRecievedUpdated As Boolean
    Private mLabelCount As Integer

    ''' <summary>
    ''' Validation messages joined by CR LF; an empty string means the line is valid.
    ''' </summary>
    Private mError As String

    Private mArticle_SerialNumbers As Integer
    Private mArticle_ArticleNo As String
    Private mArticle_PostingGroup_VatPercentage As Decimal

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 100, "Varenr")> _
    Public Property ArticleNo As String
        Get
            ' Goes through the Article property, so the first read creates an Article from
            ' mArticleID.
            Return Article.ArticleNo
        End Get
        Set(ByVal value As String)
            ' Set only when the scanned code itself identifies a size/colour (EAN record or
            ' label); zero makes the setter ask through ChooseSizeColor.
            Dim SizeColorID As Integer = 0
            ' Lookup order: exact ArticleNo, then GTIN-13 in the EAN table, then the "021" label,
            ' then SupplierArticleNo, ProducerArticleNo and finally a name search; apostrophes are
            ' doubled for the SQL literal.
            If Article.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") = False Then
                Dim EanNo As New EanNo
                If EanNo.Fetch(EanNo.GetGTIN13WhereClause(value.Trim)) = False Then
                    ' For a label the nine characters after the prefix are parsed as the SizeColor
                    ' number, e.g. "0211234567890" yields 123456789.
                    If Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then 'ALTALIO label
                        If value.Substring(2, 1) = "1" Then 'Size Color label
                            Dim SizeColorNumber As Integer
                            If Integer.TryParse(value.Substring(3, 9), SizeColorNumber) Then
                                Dim TempSizeColor As New SizeColor(SizeColorNumber)
                                ' The SizeColor constructor leaves ID at 0 when nothing matches,
                                ' which is treated as an invalid label.
                                If TempSizeColor.ID > 0 Then
                                    Article.ID = TempSizeColor.Article.ID
                                    SizeColorID = TempSizeColor.ID
                                Else
                                    Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                                End If
                            Else
                                Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                            End If
                        Else
                            Throw New WarningException("Ukjent ALTALIO etikett")
                        End If
                    Else 'Full nummer
                        ' One supplier-number match is taken directly; several go to ChooseArticle
                        ' so the user picks one.
                        Dim TempArticles As New SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "'")
                        If TempArticles.Count > 0 Then
                            If TempArticles.Count > 1 Then
                                Dim e As New ChooseArticleEventArgs(TempArticles)
                                RaiseEvent ChooseArticle(Me, e)
                                If e.Article Is Nothing Then
                                    Throw New WarningException("Ingen vare valgt")
                                Else
                                    Article.ID = e.Article.ID
                                End If
                            Else
                                Article.ID = TempArticles(0).ID
                            End If
                        Else
                            ' The same list is refilled with a new filter, so only producer-number
                            ' matches remain.
                            TempArticles.Fill("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                            If TempArticles.Count > 0 Then
                                If TempArticles.Count > 1 Then
                                    Dim e As New ChooseArticleEventArgs(TempArticles)
                                    RaiseEvent ChooseArticle(Me, e)
                                    If e.Article Is Nothing Then
                                        Throw New WarningException("Ingen vare valgt")
                                    Else
                                        Article.ID = e.Article.ID
                                    End If
                                Else
                                    Article.ID = TempArticles(0).ID
                                End If
                            Else
                                ' Spaces become wildcards, so input "red shirt" searches Name like
                                ' '%red%shirt%', matching names with those words in that order.
                                TempArticles.Fill("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                If TempArticles.Count > 0 Then
                                    If TempArticles.Count > 1 Then
                                        Dim e As New ChooseArticleEventArgs(TempArticles)
                                        RaiseEvent ChooseArticle(Me, e)
                                        If e.Article Is Nothing Then
                                            Throw New WarningException("Ingen vare valgt")
                                        Else
                                            Article.ID = e.Article.ID
                                        End If
                                    Else
                                        Article.ID = TempArticles(0).ID
                                    End If
                                Else
                                    ' No match anywhere aborts before the description, size/colour
                                    ' or serial numbers of the line are changed.
                                    Throw New WarningException("Finner ikke vare")
                                End If
                            End If
                        End If
                    End If
                Else
                    ' An EAN hit supplies the article and, when the EAN record has one, the
                    ' size/colour too.
                    Article.ID = EanNo.Article.ID
                    SizeColorID = EanNo.SizeColorID
                End If
            End If
            ' The description is always rebuilt from the article name, overwriting any text typed
            ' earlier.
            mDescription = Article.Name
            ' mArticle is used directly because the Article property above has already created it.
            If mArticle.UseSizeColor Then
                If SizeColorID = 0 Then
                    ' With no size/colour from the code the handler chooses; if none is attached
                    ' SizeColorID stays 0 and ValidateMe reports the missing size/colour.
                    Dim e As New ChooseSizeColorEventArgs
                    e.Article = mArticle
                    RaiseEvent ChooseSizeColor(Me, e)
                    mSizeColorID = e.SizeColorID
                    ' Only an already loaded SizeColor is updated; otherwise the SizeColor
                    ' property later loads it from mSizeColorID.
                    If Not mSizeColor Is Nothing Then
                        mSizeColor.ID = mSizeColorID
                    End If
                    If e.Count <> 0 Then
                        Me.Count = e.Count
                    End If
                Else
                    mSizeColorID = SizeColorID
                    If Not mSizeColor Is Nothing Then
                        mSizeColor.ID = mSizeColorID
                    End If
                End If
                If mSizeColorID > 0 Then
                    ' Reading SizeColor loads it from the cache if needed, giving for example
                    ' "Shirt Red XL".
                    mDescription &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
                End If
            Else
                ' Articles without size/colour drop any previous selection so a stale variant is
                ' not saved.
                mSizeColorID = 0
                If Not mSizeColor Is Nothing Then
                    mSizeColor.Clear()
                End If
            End If
            ' Serial numbers of the previous article are marked deleted whenever the article
            ' changes.
            SerialNumbers.MarkItemsDeleted()
            ' Only articles with SerialNumbers above 1 get placeholders, one per started unit of
            ' the absolute count: count 2.5 loops at 0, 1 and 2, giving 3 rows.
            If mArticle.SerialNumbers > 1 AndAlso mCount <> 0 Then
                While SerialNumbers.Count < Math.Abs(mCount)
                    SerialNumbers.AddNew()
                End While
                If SerialNumbers.Count > 0 Then
                    RaiseEvent SerialNumbersWanted(Me)
                End If
            End If
            ' The fields above are written directly rather than through ChangeProperty, so the
            ' line marks itself changed and updated here before revalidating.
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.updated)
            OnPropertyChange()
            ValidateMe()
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.referance, , 100, "Vare")> _
    Public ReadOnly Property Article As Article
        Get
            ' Created once from mArticleID; FetchMe later moves this same instance to a new ID
            ' instead of replacing it.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
            End If
            Return mArticle
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 100, "Beskrivelse")> _
    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange("Description")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 100, "Antall")> _
    Public Property Count As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            ' An out-of-range value throws before ChangeProperty, leaving the count unchanged.
            If value < -999999999.99 OrElse value > 999999999.99 Then
                Throw New WarningException("Antall må være mellom -999 999 999,99 og 999 999 999,99")
            Else
                If ChangeProperty(mCount, value) Then
                    ' A shorter count marks all serial rows deleted and the loop then rebuilds up
                    ' to the new absolute count; a longer count just adds rows.
                    If Me.Article.SerialNumbers > 1 Then
                        If SerialNumbers.Count > Math.Abs(mCount) Then
                            SerialNumbers.MarkItemsDeleted()
                        End If
                        While SerialNumbers.Count < Math.Abs(mCount)
                            SerialNumbers.AddNew()
                        End While
                        If SerialNumbers.Count > 0 Then
                            RaiseEvent SerialNumbersWanted(Me)
                        End If
                    End If
                    ' Revalidation is needed because a count of zero or less is a validation
                    ' error.
                    ValidateMe()
                    OnPropertyChange()
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 100, "Serienr")> _
     Public ReadOnly Property SerialNumbers As SmartList(Of SerialNumber)
        Get
            ' The handlers are attached once, when the list is created, so later validity and
            ' change-state changes of the serial rows reach the line.
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New SmartList(Of SerialNumber)(Me)
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
            End If
            Return mSerialNumbers
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 100, "Lager ID")> _
     Public Property LocationID As Integer
        Get
            Return mLocationID
        End Get
        Set(value As Integer)
            If ChangeProperty(mLocationID, value) Then
                OnPropertyChange("LocationID")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 100, "Frg/str ID")> _
     Public Property SizeColorID As Integer
        Get
            ' Once SizeColor has been read the loaded object owns the ID; setting it there raises
            ' IdChanged, which SizeColorChanged turns into change marking and validation.
            If mSizeColor Is Nothing Then
                Return mSizeColorID
            Else
                Return mSizeColor.ID
            End If
        End Get
        Set(value As Integer)
            If mSizeColor Is Nothing Then
                If ChangeProperty(mSizeColorID, value) Then
                    OnPropertyChange("SizeColorID")
                    ValidateMe()
                End If
            Else
                mSizeColor.ID = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, "g", 100, "Dato")> _
    Public Property TransferDate As Nullable(Of Date)
        Get
            Return mPurchaseDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            If ChangeProperty(mPurchaseDate, value) Then
                OnPropertyChange("PurchaseDate")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 200, "Linjeinfo")> _
    Public Property Info As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInfo, value) Then
                OnPropertyChange("Info")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.referance, , 100, "Frg/str")> _
      Public ReadOnly Property SizeColor As SizeColor
        Get
            If mSizeColor Is Nothing Then
                ' Obtained by ID from Cache(Of SizeColor); IdChanged is hooked so edits to the
                ' variant mark this line changed.
                mSizeColor = Cache(Of SizeColor).GetID(mSizeColorID)
                AddHandler mSizeColor.IdChanged, AddressOf SizeColorChanged
            End If
            Return mSizeColor
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.referance, , 100, "Ordre")> _
      Public ReadOnly Property PurchaseOrder As StockTransferOrder
        Get
            ' A line built with the parent constructor already has the passed order; one loaded by
            ' ID gets a new order object from mParentID.
            If mParent Is Nothing Then
                mParent = New StockTransferOrder(mParentID)
            End If
            Return mParent
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 60, "Disponibelt")>
    Public ReadOnly Property AvailableStock As Decimal
        Get
            ' A chosen size/colour reports stock for that variant; otherwise the totals for the
            ' whole article are returned.
            If ObjectBase.ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.AvailableStock
            Else
                Return Article.AvailableStock
            End If
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 60, "I ordre")>
    Public ReadOnly Property InOrderCount As Decimal
        Get
            If ObjectBase.ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.OrderCount
            Else
                Return Article.OrderCount
            End If
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.text, , 60, "I bestilling")> _
    Public ReadOnly Property InPurchaseOrderCount As Decimal
        Get
            If ObjectBase.ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.PurchaseOrderCount
            Else
                Return Article.PurchaseOrderCount
            End If
        End Get
    End Property

    Sub New()
        MyBase.New()
        Init()
    End Sub

    ''' <summary>
    ''' ID 0, or no LineType 1 row with that ID, leaves a freshly initialised line.
    ''' </summary>
    Sub New(ByVal ID As Integer)
        MyBase.New()
        If ID = 0 OrElse Not FetchMe(Nothing, "PurchaseOrderLineID=" & ID, True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Order date and destination location are copied once from the parent; later changes to the
    ''' parent are not carried over.
    ''' </summary>
    Sub New(ByVal Parent As StockTransferOrder)
        MyBase.New()
        mParent = Parent
        mPurchaseDate = Parent.OrderDate
        mLocationID = Parent.ToLocation.ID
        Init()
    End Sub

    ''' <summary>
    ''' Serial numbers are marked deleted and their changes accepted before the line row itself is
    ''' deleted.
    ''' </summary>
    Protected Overloads Overrides Sub DeleteMe()
        SerialNumbers.MarkItemsDeleted()
        SerialNumbers.AcceptChanges()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("PurchaseOrderLineID", mID)
        cmd.CommandText = "Delete from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is the SQL Server constraint-conflict error; it becomes a warning naming the
            ' table that still refers to this line.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Either opens its own reader, using CloseConnection so closing it also closes the connection,
    ''' or reads the next row of a reader passed in by the caller for a list of lines.
    ''' </summary>
    Protected Overloads Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], RowVersion, LocationID, SizeColorID, PurchaseDate, Info" & _
                                 " from PurchaseOrderLines" & _
                                 " where LineType=1"
            If Filter <> "" Then SqlCmd.CommandText &= " and " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = CInt(SqlReader(0))
            If SqlReader.IsDBNull(1) Then
                mParentID = 0
            Else
                mParentID = SqlReader.GetInt32(1)
            End If
            If SqlReader.IsDBNull(2) Then
                mLineID = 0
            Else
                mLineID = SqlReader.GetInt32(2)
            End If
            If SqlReader.IsDBNull(3) Then
                mArticleID = 0
            Else
                mArticleID = SqlReader.GetInt32(3)
            End If
            If SqlReader.IsDBNull(4) Then
                mDescription = String.Empty
            Else
                mDescription = SqlReader.GetString(4)
            End If
            If SqlReader.IsDBNull(5) Then
                mCount = 0
            Else
                mCount = SqlReader.GetDecimal(5)
            End If
            ' The RowVersion is kept for the concurrency check in SaveMe's update.
            mRowVersion = SqlReader(6)
            If SqlReader.IsDBNull(7) Then
                mLocationID = 0
            Else
                mLocationID = SqlReader.GetInt32(7)
            End If
            If SqlReader.IsDBNull(8) Then
                mSizeColorID = 0
            Else
                mSizeColorID = SqlReader.GetInt32(8)
            End If
            If SqlReader.IsDBNull(9) Then
                ' A NULL date is loaded as the current time, not as Nothing.
                mPurchaseDate = Now
            Else
                mPurchaseDate = SqlReader.GetDateTime(9)
            End If
            If SqlReader.IsDBNull(10) Then
                mInfo = String.Empty
            Else
                mInfo = SqlReader.GetString(10)
            End If
            ' With CloseReader False the caller keeps the reader open to read further rows.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Existing Article and SizeColor instances are moved to the loaded IDs so objects
            ' already handed out stay in step.
            If Not mArticle Is Nothing Then mArticle.ID = mArticleID

            If Not mSizeColor Is Nothing Then mSizeColor.ID = mSizeColorID
            ' A freshly loaded line starts unchanged with an undefined object state.
            SetObjectState(IObjectBase.ObjectStateEnum.undefined)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange()
            Return True
        Else
            ' With no row the reader is closed even when the caller supplied it.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overloads Overrides Sub InitMe()
        ' A new line starts invalid with a message until an article is chosen.
        mSqlId = "PurchaseOrderLineID"

        mDescription = String.Empty
        mInfo = String.Empty
        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub

    Protected Overloads Overrides Sub ClearMe()
        ' mID, mParent and mParentID are left untouched, so a cleared line stays attached to its
        ' order.
        mLineID = 0

        mArticleID = 0
        mLocationID = 0
        mInfo = String.Empty
        mSizeColorID = 0
        mCount = 0
        If Not mArticle Is Nothing Then mArticle.Clear()
        If Not mSizeColor Is Nothing Then mSizeColor.Clear()
        mDescription = String.Empty
        mPurchaseDate = Now
        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub

    Protected Overrides Sub SaveMe()
        ' The parent order must exist and already be saved, because its ID is written into
        ' PurchaseOrderID.
        If IsValid Then
            If mParent Is Nothing Then Throw New Exception("Linjen er ikke knyttet til noe ordre!")
            If mParent.ID = 0 Then Throw New Exception("Ordrehode er ikke lagret")
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("PurchaseOrderID", ObjectBase.IsNullIDDB(mParent, mParentID))
            cmd.Parameters.AddWithValue("ArticleID", ObjectBase.IsNullIDDB(mArticle, mArticleID))
            cmd.Parameters.AddWithValue("Description", mDescription)
            cmd.Parameters.AddWithValue("Count", mCount)
            ' The price is taken from the article's average purchase price at save time and is not
            ' held on the line.
            cmd.Parameters.AddWithValue("Price", Article.AveragePurchasePrice)
            cmd.Parameters.AddWithValue("FromLocationID", ObjectBase.IsNullIDDB(Nothing, mParent.FromLocation.ID))
            cmd.Parameters.AddWithValue("ToLocationID", ObjectBase.IsNullIDDB(Nothing, mParent.ToLocation.ID))
            cmd.Parameters.AddWithValue("SizeColorID", ObjectBase.IsNullIDDB(mSizeColor, mSizeColorID))
            cmd.Parameters.AddWithValue("PurchaseDate", ObjectBase.NothingToDBNull(mPurchaseDate))
            cmd.Parameters.AddWithValue("Info", mInfo)

            If mID = 0 Then
                cmd.CommandText = "Select isnull(max(LineID),0) + 1 from PurchaseOrderLines where PurchaseOrderID=@PurchaseOrderID"
                mLineID = CInt(cmd.ExecuteScalar)
                cmd.Parameters.AddWithValue("LineID", mLineID)
                ' The LocationID column takes the destination location for a LineType 1 row.
                cmd.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], LineType, LocationID, SizeColorID, PurchaseDate, Info, Price)" &
                                  " output inserted.PurchaseOrderLineID, inserted.RowVersion" & _
                                  " values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, 1, @ToLocationID, @SizeColorID, @PurchaseDate, @Info, @Price)"
                Using SqlReader As SqlClient.SqlDataReader = cmd.ExecuteReader
                    SqlReader.Read()
                    ChangeProperty(mID, SqlReader.GetInt32(0)) 'Use ChangeProperty to prevent infinite loop
                    mRowVersion = SqlReader.GetValue(1)
                End Using
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("PurchaseOrderLineID", mID)
                cmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' The update matches only while RowVersion is unchanged; zero affected rows means
                ' another user saved first, otherwise the new RowVersion is re-read.
                cmd.CommandText = "Update PurchaseOrderLines" & _
                                  " set ArticleID=@ArticleID, Description=@Description, Count=@Count, LocationID=@ToLocationID, SizeColorID=@SizeColorID, PurchaseDate=@PurchaseDate, Info=@Info, Price=@Price" & _
                                  " where PurchaseOrderLineID=@PurchaseOrderLineID and RowVersion=@RowVersion"
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                End If
                cmd.CommandText = "Select RowVersion from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID"
                mRowVersion = cmd.ExecuteScalar
            End If
            'Create Recieve line if all recieved and count <> 0
            If mParent.AllReceived AndAlso mCount <> 0 Then
                ' Writes two LineType 2 rows with the same LineID: an outgoing row at FromLocation
                ' with negated count and an incoming row at ToLocation, e.g. count 4 gives -4 and
                ' +4, both priced at the average purchase price.
                cmd.Parameters("Count").Value = mCount
                ' The LineID parameter exists only when this call inserted the line; an update has
                ' to add it here.
                If cmd.Parameters.Contains("LineID") Then
                    cmd.Parameters("LineID").Value = mLineID
                Else
                    cmd.Parameters.AddWithValue("LineID", mLineID)
                End If
                cmd.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], LineType, LocationID, SizeColorID, Price, ToRecieveAverage)" &
                                  " output inserted.PurchaseOrderLineID" & _
                                  " values (@PurchaseOrderID, @LineID, @ArticleID, @Description, -@Count, 2, @FromLocationID, @SizeColorID, @Price, @Price)"
                Dim OutID As Integer = cmd.ExecuteScalar
                ' For a positive count the existing serial numbers are booked out against the
                ' outgoing row; for a negative count they are booked in on it.
                If Article.SerialNumbers > 0 Then
                    If mCount >= 0 Then
                        For Each sn As SerialNumber In SerialNumbers
                            sn.OutId = OutID
                            sn.OutType = SerialNumberOutType.PurchaseOrder
                        Next
                    Else
                        For Each sn As SerialNumber In SerialNumbers
                            sn.InID = OutID
                            sn.InType = SerialNumberInType.PurchaseOrder
                        Next
                    End If
                End If
                SerialNumbers.AcceptChanges()
                cmd.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], LineType, LocationID, SizeColorID, Price, ToRecieveAverage)" &
                                  " output inserted.PurchaseOrderLineID" & _
                                  " values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, 2, @ToLocationID, @SizeColorID, @Price, @Price)"
                Dim InID As Integer = cmd.ExecuteScalar
                ' Each serial number is copied with its lv value and booked in as a StockTransfer
                ' against the incoming row.
                For Each sn As SerialNumber In SerialNumbers
                    Dim NewSn As New SerialNumber(Me)
                    NewSn.lv = sn.lv
                    NewSn.InType = SerialNumberInType.StockTransfer
                    NewSn.InID = InID
                    NewSn.AcceptChanges()
                Next
            End If
            SqlCon.Close()
        Else
            ' An invalid line is rejected with its validation messages appended after a line
            ' break.
            Throw New WarningException("Lageroverførings er ikke gyldig" & Chr(13) & Chr(10) & mError)
        End If
        ' Handler exceptions are ignored so a completed save is not reported as failed.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
            'Do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Raised through IdChanged whenever the loaded SizeColor gets a new ID.
    ''' </summary>
    Protected Sub SizeColorChanged(Sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.updated)
        ValidateMe()
        OnPropertyChange()
    End Sub

    ''' <summary>
    ''' The list's change state is mirrored as given, including back to unchanged.
    ''' </summary>
    Protected Sub SerialNumbersIsChanged(sender As Object, e As IsChangedChangedEventArgs)
        SetIsChanged(e.NewState)
    End Sub

    Protected Sub SerialNumbersIsValid(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
        OnPropertyChange()
    End Sub

    ''' <summary>
    ''' Messages are appended with CR LF, so a text can start with a line break when the first check
    ''' passed, e.g. a size/colour article with none chosen and count 0 gives two messages.
    ''' </summary>
    Public Sub ValidateMe()

        mError = String.Empty
        If mArticle IsNot Nothing Then
            If mArticle.ID = 0 Then
                mError = "Artikkel kan ikke være blank"
            End If
            If mArticle.UseSizeColor AndAlso ObjectBase.ISNullID(mSizeColor, mSizeColorID) = 0 Then
                mError &= Chr(13) & Chr(10) & "Du må angi farge størrelse"
            End If
        Else
            ' Reading Article here creates it from mArticleID, so the size/colour check only runs
            ' on later calls.
            If Article.ID = 0 Then
                mError = "Artikkel kan ikke være blank"
            End If
        End If
        If mSerialNumbers IsNot Nothing AndAlso mSerialNumbers.IsValid = False Then
            mError &= Chr(13) & Chr(10) & "Noe er galt med serienr"
        End If
        ' Counts of zero or less make the line invalid.
        If Count <= 0 Then
            mError &= Chr(13) & Chr(10) & "Antall må være større enn 0"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

#Region "IDataErrorInfo"

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are never reported; only the Error property carries messages.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Loads the lines of a parent by passing a PurchaseOrderID filter on the parent's ID to Fill
    ''' with the given reader.
    ''' </summary>
    Public Overloads Function fill(ByRef SqlReader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        Return Me.Fill(SqlReader, "PurchaseOrderID=" & Parent.ID)
    End Function

End Class
