' Keeps one line of a stock transfer order, stored in PurchaseOrderLines with LineType 1, and
' turns what the user types into an article, a size/colour and serial numbers. The ArticleNo
' setter resolves the input through a chain of lookups. It raises ChooseArticle, ChooseSizeColor
' and SerialNumbersWanted when a choice is still open. Count and the size/colour feed ValidateMe,
' and SaveMe refuses an invalid line. Once the parent order is fully received, SaveMe posts two
' LineType 2 movement rows, one out of the from-location and one into the to-location, and moves
' the serial numbers with them.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ArticleNo,Description,Count", "ID", "Lageroverføringslinje", "Lageroverføringslinjer")> _
Public Class StockTransferOrderLine
    Inherits ObjectBase
    Implements IDataErrorInfo, PELLANOR.IChild

    ''' <summary>
    ''' Raised whenever blank serial-number entries were just added, so the caller can ask the user
    ''' to fill them in.
    ''' </summary>
    Public Event SerialNumbersWanted(sender As Object)

    ''' <summary>
    ''' Custom event whose AddHandler overwrites the stored delegate, so at most one handler is
    ''' called, and RemoveHandler clears it whichever handler is passed.
    ''' </summary>
    Public Delegate Sub ChooseSizeColorDelegate(sender As Object, e As ChooseSizeColorEventArgs)
    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    Public Custom Event ChooseSizeColor As ChooseSizeColorDelegate
        AddHandler(value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = value
        End AddHandler
        RemoveHandler(value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As ChooseSizeColorEventArgs)
            If ChooseSizeColorSub IsNot Nothing Then ChooseSizeColorSub.Invoke(sender, e)
        End RaiseEvent
    End Event
    ''' <summary>
    ''' Same single-handler pattern as ChooseSizeColor; with no handler, several matches leave
    ''' e.Article empty and the setter throws "Ingen vare valgt".
    ''' </summary>
    Public Delegate Sub ChooseArticleDelegate(sender As Object, e As ChooseArticleEventArgs)
    Private ChooseArticleSub As ChooseArticleDelegate
    Public Custom Event ChooseArticle As ChooseArticleDelegate
        AddHandler(value As ChooseArticleDelegate)
            ChooseArticleSub = value
        End AddHandler
        RemoveHandler(value As ChooseArticleDelegate)
            ChooseArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As ChooseArticleEventArgs)
            If ChooseArticleSub IsNot Nothing Then ChooseArticleSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Shared, so one subscription hears the saves of every line instance.
    ''' </summary>
    Public Shared Shadows Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mEPLCount As Decimal
    Private mLabelCount As Integer
    Private mArticle_SerialNumbers As Integer
    Private mArticle_ArticleNo As String
    Private mArticle_PostingGroup_VatPercentage As Decimal

    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' Loads the LineType 1 row with this key; when ID is 0 or no row matches, the line starts out
    ''' empty through Init.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID = 0 OrElse Me.FetchMe(Nothing, "PurchaseOrderLineID=" & ID, True) = False Then
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' A new line for a given order takes its date from the order date and its location from the
    ''' order's destination location.
    ''' </summary>
    Public Sub New(Parent As StockTransferOrder)
        mParent = Parent
        mPurchaseDate = Parent.OrderDate
        mLocationID = Parent.ToLocation.ID
        MyBase.Init()
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Reading goes through the Article object; writing runs a lookup chain and stops at the first
    ''' hit: exact ArticleNo, a GTIN-13 barcode record, a "021" size/colour label,
    ''' SupplierArticleNo, ProducerArticleNo, then a name search.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Varenr")> Public Property ArticleNo As String
        Get
            Return Me.Article.ArticleNo
        End Get
        Set(value As String)
            ' Stays 0 unless a barcode or label already pins down the size/colour, in which case
            ' the ChooseSizeColor prompt below is skipped.
            Dim SizeColorID As Integer = 0
            ' Single quotes are doubled before being put into the filter, so O'Neil becomes
            ' O''Neil.
            If Me.Article.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") = False Then
                Dim EanNo As New EanNo
                ' A matching barcode record gives both the article and the size/colour.
                If EanNo.Fetch(EanNo.GetGTIN13WhereClause(value.Trim)) Then
                    '->FOUND EAN
                    Me.Article.ID = EanNo.Article.ID
                    SizeColorID = EanNo.SizeColorID
                ElseIf Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then
                    'Fargestørrelse
                    Dim EtiketSelger As String = value.Substring(2, 1)
                    If EtiketSelger = CStr(1) Then 'ALTALIO
                        Dim TmpID As Integer
                        ' Characters 4 to 12 of the 13-digit label are read as a SizeColor ID; if
                        ' they don't parse or no such record exists, the setter throws a warning.
                        If Integer.TryParse(value.Substring(3, 9), TmpID) Then
                            Dim SizeColor As New SizeColor(TmpID)
                            If SizeColor.ID > 0 Then
                                Me.Article.ID = SizeColor.Article.ID
                                SizeColorID = SizeColor.ID
                            Else
                                Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                            End If
                        Else
                            Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                        End If
                    Else
                        Throw New WarningException("Ukjent ALTALIO etikett")
                    End If
                Else
                    '->SEARCH ARTICLE
                    Dim ArticleList As New SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "'")
                    ' The supplier, producer and name searches each work the same way: one match
                    ' is taken directly, and several matches are handed to ChooseArticle.
                    If ArticleList.Count > 0 Then
                        If ArticleList.Count > 1 Then
                            Dim e As New ChooseArticleEventArgs(ArticleList)
                            RaiseEvent ChooseArticle(Me, e)
                            If e.Article Is Nothing Then Throw New WarningException("Ingen vare valgt")
                            Me.Article.ID = e.Article.ID
                        Else
                            Me.Article.ID = ArticleList(0).ID
                        End If
                    Else
                        ' Fill reloads the same list with the next filter, so Count now reflects
                        ' only producer-number matches.
                        ArticleList.Fill("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                        If ArticleList.Count > 0 Then
                            If ArticleList.Count > 1 Then
                                Dim e As New ChooseArticleEventArgs(ArticleList)
                                RaiseEvent ChooseArticle(Me, e)
                                If e.Article Is Nothing Then Throw New WarningException("Ingen vare valgt")
                                Me.Article.ID = e.Article.ID
                            Else
                                Me.Article.ID = ArticleList(0).ID
                            End If
                        Else
                            ' Spaces become wildcards, so "red shirt" searches Name like
                            ' '%red%shirt%'; no match at all throws "Finner ikke vare".
                            ArticleList.Fill("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                            If ArticleList.Count > 0 Then
                                If ArticleList.Count > 1 Then
                                    Dim e As New ChooseArticleEventArgs(ArticleList)
                                    RaiseEvent ChooseArticle(Me, e)
                                    If e.Article Is Nothing Then Throw New WarningException("Ingen vare valgt")
                                    Me.Article.ID = e.Article.ID
                                Else
                                    Me.Article.ID = ArticleList(0).ID
                                End If
                            Else
                                Throw New WarningException("Finner ikke vare")
                            End If
                        End If
                    End If
                End If
            End If

            ' The description is rebuilt from the article name each time and then extended with
            ' the colour and size names when a size/colour is set.
            mDescription = Me.Article.Name
            If mArticle.UseSizeColor Then
                ' No size/colour is known yet, so the handler must choose one; a nonzero Count
                ' coming back from the handler replaces the line's quantity.
                If SizeColorID = 0 Then
                    Dim GetSizeColorEvent As New ChooseSizeColorEventArgs
                    GetSizeColorEvent.Article = mArticle
                    RaiseEvent ChooseSizeColor(Me, GetSizeColorEvent)
                    mSizeColorID = GetSizeColorEvent.SizeColorID
                    ' The cached SizeColor object, once created, is what SizeColorID reads, so it
                    ' has to be moved to the same ID.
                    If mSizeColor IsNot Nothing Then
                        mSizeColor.ID = mSizeColorID
                    End If
                    If GetSizeColorEvent.Count <> 0 Then
                        Me.Count = GetSizeColorEvent.Count
                    End If
                Else
                    mSizeColorID = SizeColorID
                    If mSizeColor IsNot Nothing Then
                        mSizeColor.ID = mSizeColorID
                    End If
                End If

                If mSizeColorID > 0 Then
                    mDescription &= " " & Me.SizeColor.Color.Name & " " & Me.SizeColor.Size.Name
                End If
            Else
                ' An article without size/colour must not keep a size/colour from a previous
                ' article.
                mSizeColorID = 0
                If mSizeColor IsNot Nothing Then
                    mSizeColor.Clear()
                End If
            End If

            ' Serial entries from the earlier article are marked deleted. When the new article's
            ' SerialNumbers value exceeds 1, entries are then added until there are as many as the
            ' absolute count, e.g. Count -3 gives 3 entries.
            Me.SerialNumbers.MarkItemsDeleted()
            If mArticle.SerialNumbers > 1 AndAlso mCount <> 0 Then
                While Me.SerialNumbers.Count < Math.Abs(mCount)
                    Me.SerialNumbers.AddNew()
                End While
                If Me.SerialNumbers.Count > 0 Then
                    RaiseEvent SerialNumbersWanted(Me)
                End If
            End If

            ' The line is marked changed and updated here because the lookups above write to
            ' private fields and bypass ChangeProperty.
            Me.SetIsChanged(True)
            Me.SetObjectState(IObjectBase.ObjectStateEnum.Updated)
            OnPropertyChange(String.Empty)

            ValidateMe()
        End Set
    End Property
    ''' <summary>
    ''' Position of the line within its order; SaveMe assigns it on the first insert.
    ''' </summary>
    Private mLineID As Integer

    ''' <summary>
    ''' Created on first access from mArticleID. SetDenyCreate is turned on, so this object is only
    ''' used to look up existing articles.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Child, "", 100, "Vare")> Public ReadOnly Property Article As Article
        Get
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
            End If
            Return mArticle
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Beskrivelse")> Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(value As String)
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange("Description")
            End If
        End Set
    End Property
    Private mArticle As Article
    Private mArticleID As Integer
    Private mDescription As String
    ''' <summary>
    ''' The setter rejects values outside ±999 999 999,99. Negatives pass the setter but fail
    ''' ValidateMe, which requires more than 0.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Antall")> Public Property Count As Decimal
        Get
            Return mCount
        End Get
        Set(value As Decimal)
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Antall må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mCount, value) Then
                ' For articles whose SerialNumbers value exceeds 1, the serial list follows the
                ' quantity. Shrinking marks all entries deleted before refilling, and growing from
                ' 2 to 4 adds 2 blank entries.
                If Article.SerialNumbers > 1 Then
                    If Me.SerialNumbers.Count > Math.Abs(mCount) Then 'Remove
                        Me.SerialNumbers.MarkItemsDeleted()
                    End If
                    While Me.SerialNumbers.Count < Math.Abs(mCount)
                        Me.SerialNumbers.AddNew()
                    End While
                    If Me.SerialNumbers.Count > 0 Then
                        RaiseEvent SerialNumbersWanted(Me)
                    End If
                End If
                ValidateMe()
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property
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
    ''' <summary>
    ''' Created on first access with this line as owner, and its validity and change events are
    ''' wired into the line's own state.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Serienr")> Public ReadOnly Property SerialNumbers As SmartList(Of SerialNumber)
        Get
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New SmartList(Of DRANEVEX.SerialNumber)(Me)
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
            End If
            Return mSerialNumbers
        End Get
    End Property
    Private mSerialNumbers As SmartList(Of SerialNumber)
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Lager ID")> Public Property LocationID As Integer
        Get
            Return mLocationID
        End Get
        Set(value As Integer)
            If ChangeProperty(mLocationID, value) Then
                OnPropertyChange("LocationID")
            End If
        End Set
    End Property
    Private mLocationID As Integer
    ''' <summary>
    ''' When the SizeColor object exists it is the source of truth. Setting the ID through it raises
    ''' IdChanged, and SizeColorChanged then marks the line updated and revalidates.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Frg/str ID")> Public Property SizeColorID As Integer
        Get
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
    Private mSizeColorID As Integer
    ''' <summary>
    ''' Stored in the PurchaseDate column; FetchMe and ClearMe fall back to Now when no date is
    ''' present.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "g", 100, "Dato")> Public Property TransferDate As Date?
        Get
            Return mPurchaseDate
        End Get
        Set(value As Date?)
            If ChangeProperty(mPurchaseDate, value) Then
                OnPropertyChange("PurchaseDate")
            End If
        End Set
    End Property
    Private mPurchaseDate As Date?
    Private mInfo As String
    <ALTALIOAttribute(PropertyType.Standard, "", 200, "Linjeinfo")> Public Property Info As String
        Get
            Return mInfo
        End Get
        Set(value As String)
            If ChangeProperty(mInfo, value) Then
                OnPropertyChange("Info")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Taken from the shared SizeColor cache the first time. The IdChanged handler is attached only
    ''' then, because mSizeColor is assigned nowhere else.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Child, "", 100, "Frg/str")> Public ReadOnly Property SizeColor As SizeColor
        Get
            If mSizeColor Is Nothing Then
                mSizeColor = Cache(Of SizeColor).GetID(mSizeColorID)
                AddHandler mSizeColor.IdChanged, AddressOf SizeColorChanged
            End If
            Return mSizeColor
        End Get
    End Property
    Private mSizeColor As SizeColor
    ''' <summary>
    ''' Loads the order from mParentID only when none was passed to the constructor; SaveMe reads
    ''' mParent directly and throws if it was never set this way.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Child, "", 100, "Ordre")> Public ReadOnly Property PurchaseOrder As StockTransferOrder
        Get
            If mParent Is Nothing Then mParent = New StockTransferOrder(mParentID)
            Return mParent
        End Get
    End Property
    Private mParent As StockTransferOrder
    Private mParentID As Integer
    ''' <summary>
    ''' Stock figures come from the size/colour when ISNullID gives a positive size/colour ID,
    ''' otherwise from the article as a whole; the two properties below follow the same rule.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "", 60, "Disponibelt")> Public ReadOnly Property AvailableStock As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return Me.SizeColor.AvailableStock
            Else
                Return Me.Article.AvailableStock
            End If
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 60, "I ordre")> Public ReadOnly Property InOrderCount As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return Me.SizeColor.OrderCount
            Else
                Return Me.Article.OrderCount
            End If
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 60, "I bestilling")> Public ReadOnly Property InPurchaseOrderCount As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return Me.SizeColor.PurchaseOrderCount
            Else
                Return Me.Article.PurchaseOrderCount
            End If
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' The line's serial numbers are marked deleted and committed before its own row is removed.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Me.SerialNumbers.MarkItemsDeleted()
        Me.SerialNumbers.AcceptChanges()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlComD As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlComD.Parameters.AddWithValue("PurchaseOrderLineID", mID)
        SqlComD.CommandText = "Delete from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID"

        Try
            SqlComD.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict; it becomes a warning naming the
            ' line's description and the referencing table, and any other SQL error is rethrown.
            Select Case ex.Number
                Case 547 : Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, Database.GetTableNameFromError(ex.Message)))
                Case Else : Throw
            End Select
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' With no reader supplied, it queries only LineType 1 rows, adds the filter with "and", and
    ''' opens the reader with CloseConnection so that closing the reader also closes the connection.
    ''' A supplied reader is used as it is.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], RowVersion, LocationID, SizeColorID, PurchaseDate, Info from PurchaseOrderLines where LineType=1"
            If Filter <> "" Then SqlCom.CommandText &= " and " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Reads one row. Every nullable column falls back to 0 or an empty string, except the
        ' date, which falls back to Now.
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            If SqlReader.IsDBNull(1) Then mParentID = 0 Else mParentID = SqlReader.GetInt32(1)
            If SqlReader.IsDBNull(2) Then mLineID = 0 Else mLineID = SqlReader.GetInt32(2)
            If SqlReader.IsDBNull(3) Then mArticleID = 0 Else mArticleID = SqlReader.GetInt32(3)
            If SqlReader.IsDBNull(4) Then mDescription = String.Empty Else mDescription = SqlReader.GetString(4)
            If SqlReader.IsDBNull(5) Then mCount = 0 Else mCount = SqlReader.GetDecimal(5)
            mRowVersion = SqlReader.Item(6)
            If SqlReader.IsDBNull(7) Then mLocationID = 0 Else mLocationID = SqlReader.GetInt32(7)
            If SqlReader.IsDBNull(8) Then mSizeColorID = 0 Else mSizeColorID = SqlReader.GetInt32(8)
            If SqlReader.IsDBNull(9) Then mPurchaseDate = Now Else mPurchaseDate = SqlReader.GetDateTime(9)
            If SqlReader.IsDBNull(10) Then mInfo = String.Empty Else mInfo = SqlReader.GetString(10)

            ' When CloseReader is False the reader stays open, so the caller can read the next
            ' line from the same result set.
            If CloseReader Then SqlReader.Close()
            ' Child objects that already exist are moved to the loaded IDs, so they don't keep
            ' showing the previous record.
            If mArticle IsNot Nothing Then mArticle.ID = mArticleID
            If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
            Me.SetObjectState(IObjectBase.ObjectStateEnum.Exist)
            Me.SetIsChanged(False)
            Me.ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function
    ''' <summary>
    ''' A new line starts out invalid until an article is chosen.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "PurchaseOrderLineID"

        mDescription = String.Empty
        mInfo = String.Empty

        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub
    ''' <summary>
    ''' Resets every field to the state of a new line and clears any loaded article and size/colour
    ''' objects instead of replacing them, so attached handlers stay in place.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mLineID = 0
        mArticleID = 0
        mLocationID = 0
        mInfo = String.Empty
        mSizeColorID = 0
        mCount = 0
        If mArticle IsNot Nothing Then mArticle.Clear()
        If mSizeColor IsNot Nothing Then mSizeColor.Clear()
        mDescription = String.Empty
        mPurchaseDate = Now

        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub
    ''' <summary>
    ''' Saves only a valid line whose order has already been saved. The stored price is the
    ''' article's average purchase price, and the row's location is the to-location.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If mParent Is Nothing Then Throw New Exception("Linjen er ikke knyttet til noe ordre!")
            If mParent.ID = 0 Then Throw New Exception("Ordrehode er ikke lagret")

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            ' IsNullIDDB is given the object and the fallback ID; the location parameters pass
            ' Nothing, so only the order's location IDs are used.
            SqlCom.Parameters.AddWithValue("PurchaseOrderID", ObjectBase.IsNullIDDB(mParent, mParentID))
            SqlCom.Parameters.AddWithValue("ArticleID", ObjectBase.IsNullIDDB(mArticle, mArticleID))
            SqlCom.Parameters.AddWithValue("Description", mDescription)
            SqlCom.Parameters.AddWithValue("Count", mCount)
            SqlCom.Parameters.AddWithValue("Price", Me.Article.AveragePurchasePrice)
            SqlCom.Parameters.AddWithValue("FromLocationID", ObjectBase.IsNullIDDB(Nothing, mParent.FromLocation.ID))
            SqlCom.Parameters.AddWithValue("ToLocationID", ObjectBase.IsNullIDDB(Nothing, mParent.ToLocation.ID))
            SqlCom.Parameters.AddWithValue("SizeColorID", ObjectBase.IsNullIDDB(mSizeColor, mSizeColorID))
            SqlCom.Parameters.AddWithValue("PurchaseDate", ObjectBase.NothingToDBNull(mPurchaseDate))
            SqlCom.Parameters.AddWithValue("Info", mInfo)

            ' New lines get LineID = highest LineID in the order + 1, so existing 1, 2 and 4 give
            ' 5, and an empty order gives 1. The insert returns the new key and RowVersion in one
            ' step.
            If mID = 0 Then
                SqlCom.CommandText = "Select isnull(max(LineID),0) + 1 from PurchaseOrderLines where PurchaseOrderID=@PurchaseOrderID"
                mLineID = SqlCom.ExecuteScalar
                SqlCom.Parameters.AddWithValue("LineID", mLineID)
                SqlCom.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], LineType, LocationID, SizeColorID, PurchaseDate, Info, Price) output inserted.PurchaseOrderLineID, inserted.RowVersion values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, 1, @ToLocationID, @SizeColorID, @PurchaseDate, @Info, @Price)"
                Using SqlReader As SqlClient.SqlDataReader = SqlCom.ExecuteReader
                    SqlReader.Read()
                    ChangeProperty(mID, SqlReader.GetInt32(0))
                    mRowVersion = SqlReader.GetValue(1)
                End Using
                OnIdChanged()
            Else
                ' Optimistic concurrency: the update matches the stored RowVersion, and 0 affected
                ' rows means someone else changed the row, which becomes a warning.
                SqlCom.Parameters.AddWithValue("PurchaseOrderLineID", mID)
                SqlCom.Parameters.AddWithValue("RowVersion", mRowVersion)

                SqlCom.CommandText = "Update PurchaseOrderLines set ArticleID=@ArticleID, Description=@Description, Count=@Count, LocationID=@ToLocationID, SizeColorID=@SizeColorID, PurchaseDate=@PurchaseDate, Info=@Info, Price=@Price where PurchaseOrderLineID=@PurchaseOrderLineID and RowVersion=@RowVersion"
                If SqlCom.ExecuteNonQuery = 0 Then
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, Me.GetClassName))
                End If

                ' RowVersion is read again after the update, so the next save compares against the
                ' new value.
                SqlCom.CommandText = "Select RowVersion from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID"
                mRowVersion = SqlCom.ExecuteScalar()
            End If

            ' Once the order is fully received, a nonzero line posts its movement rows. Both use
            ' LineType 2 and the same LineID, e.g. Count 5 writes -5 at the from-location and +5
            ' at the to-location.
            If mParent.AllReceived AndAlso mCount <> 0 Then
                SqlCom.Parameters("Count").Value = mCount
                ' LineID exists as a parameter only when this save inserted the line, so it is
                ' either updated or added.
                If SqlCom.Parameters.Contains("LineID") Then
                    SqlCom.Parameters("LineID").Value = mLineID
                Else
                    SqlCom.Parameters.AddWithValue("LineID", mLineID)
                End If
                SqlCom.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], LineType, LocationID, SizeColorID, Price, ToRecieveAverage) output inserted.PurchaseOrderLineID values (@PurchaseOrderID, @LineID, @ArticleID, @Description, -@Count, 2, @FromLocationID, @SizeColorID, @Price, @Price)"
                Dim NewID As Integer = SqlCom.ExecuteScalar()

                ' For a positive quantity the serial numbers leave through the outgoing row. For a
                ' negative one they are recorded as coming in on it.
                If Me.Article.SerialNumbers > 0 Then
                    If mCount >= 0 Then
                        For Each SerNo As SerialNumber In Me.SerialNumbers
                            SerNo.OutId = NewID
                            SerNo.OutType = SerialNumberOutType.PurchaseOrder
                        Next
                    Else
                        For Each SerNo As SerialNumber In Me.SerialNumbers
                            SerNo.InID = NewID
                            SerNo.InType = SerialNumberInType.PurchaseOrder
                        Next
                    End If
                End If

                Me.SerialNumbers.AcceptChanges()

                ' The incoming row, at the to-location, gets the positive quantity.
                SqlCom.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], LineType, LocationID, SizeColorID, Price, ToRecieveAverage) output inserted.PurchaseOrderLineID values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, 2, @ToLocationID, @SizeColorID, @Price, @Price)"
                NewID = SqlCom.ExecuteScalar()

                ' Each serial number gets a new record that arrives by stock transfer on the
                ' incoming row. It carries the same SerialNr and is committed on its own.
                For Each SerialNumber As SerialNumber In Me.SerialNumbers
                    Dim NewSerialNumber As New SerialNumber(Me)
                    NewSerialNumber.SerialNumber = SerialNumber.SerialNumber
                    NewSerialNumber.InType = SerialNumberInType.StockTransfer
                    NewSerialNumber.InID = NewID
                    NewSerialNumber.AcceptChanges()
                Next
            End If

            SqlCon.Close()
        Else
            Throw New WarningException("Lageroverførings er ikke gyldig" & vbNewLine & mError)
        End If

        ' Any exception raised by a SharedSaved handler is caught and discarded, so it cannot turn
        ' a completed save into a failure.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs when the SizeColor object's ID changes, so a size/colour chosen through that object
    ''' marks the line updated and rechecks it.
    ''' </summary>
    Protected Sub SizeColorChanged(Sender As Object, e As IdChangedEventArgs)
        Me.SetIsChanged(True)
        Me.SetObjectState(IObjectBase.ObjectStateEnum.Updated)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
    ''' <summary>
    ''' The serial list's changed flag is passed straight on to the line.
    ''' </summary>
    Protected Sub SerialNumbersIsChanged(sender As Object, e As IsChangedChangedEventArgs)
        Me.SetIsChanged(e.NewState)
    End Sub
    Protected Sub SerialNumbersIsValid(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
    ''' <summary>
    ''' Builds mError from every rule that fails and sets IsValid only when the message stays empty.
    ''' </summary>
    Public Sub ValidateMe()
        mError = String.Empty

        ' The size/colour rule is checked only when the Article object already exists. Otherwise,
        ' reading Me.Article creates it from mArticleID for the blank check.
        If mArticle IsNot Nothing Then
            If mArticle.ID = 0 Then mError = "Artikkel kan ikke være blank"
            If mArticle.UseSizeColor AndAlso ISNullID(mSizeColor, mSizeColorID) = 0 Then mError &= vbNewLine & "Du må angi farge størrelse"
        Else
            If Me.Article.ID = 0 Then mError = "Artikkel kan ikke være blank"
        End If
        ' The list is checked only once it exists, so a line whose serial numbers were never
        ' touched does not fail here.
        If mSerialNumbers IsNot Nothing AndAlso Not mSerialNumbers.IsValid Then mError &= vbNewLine & "Noe er galt med serienr"

        If Me.Count <= 0 Then
            mError &= vbNewLine & "Antall må være større enn 0"
        End If

        If mError = String.Empty Then
            Me.SetIsValid(True)
        Else
            Me.SetIsValid(False)
        End If
    End Sub
    ''' <summary>
    ''' One message for the whole line, as built by ValidateMe.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Private mError As String
    ''' <summary>
    ''' Gives no error per column; only the whole-line Error reports problems.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Loads the lines belonging to the given order through the base Fill, filtering on
    ''' PurchaseOrderID.
    ''' </summary>
    Public Function fill(ByRef SqlReader As SqlClient.SqlDataReader, Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return MyBase.Fill(SqlReader, "PurchaseOrderID=" & Parent.ID)
    End Function

#End Region

End Class
