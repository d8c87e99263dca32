' Part of the Article class: it validates the HS number, exposes ten price fields and three info
' fields with change notification, and loads category links from their caches on first read. It
' deletes an article's child collections and its row in one SqlManager commit, then its images. It
' also loads filtered article lists in bulk. After reading the rows, GetList attaches posting
' group, main group, manufacturer, article groups, supplier and AcObject objects from caches. A
' cache is filled only for that call when none exists and the row count exceeds a threshold.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Collections.Generic

Partial Public Class Article
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, IActivePassive(Of ArticleStatusEnum), IDisposable

#Region "Properties"

#Region "HSArticleNo"
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "HS nummer")>
    Public Property HSArticleNo As String
        Get
            Return mHSArticleNo
        End Get
        Set(value As String)
            ' Dots get their own message before the length check, so "1234.56" is told to use
            ' digits only rather than being reported as the wrong length.
            If value.Contains(".") Then
                Throw New System.ComponentModel.WarningException("Ugyldig verdi. Angi HS nummer med kun siffer uten .")
            End If
            ' The pattern accepts either an empty value, which lets the number be cleared, or 6 to
            ' 10 digits only. "123456" and "1234567890" pass; "12345", "12345678901" and "12 3456"
            ' are rejected with a WarningException.
            Dim regexOnlyNumbers As New Regex("^$|^\d{6,10}$")
            If Not regexOnlyNumbers.IsMatch(value) Then
                Throw New System.ComponentModel.WarningException("Ugyldig verdi. HS nummer er mellom 6 og 10 siffer")
            End If
            ' The notification is raised only when ChangeProperty reports a change, so assigning
            ' the current value again fires nothing.
            If ChangeProperty(mHSArticleNo, value) Then OnPropertyChange("HSArticleNo")
        End Set
    End Property

#End Region


#Region "Prices"
    ''' <summary>
    ''' The ten price properties all share one pattern and differ only in the label
    ''' "Pris1".."Pris10" and the number passed to the attribute, which runs 43 through 52 in step
    ''' with the price number.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris1", 43, "Vare")> _
    Public Property Price1 As Decimal
        Get
            Return mPrice1
        End Get
        Set(value As Decimal)
            ' Prices are not validated, so any Decimal, including zero and negatives, is accepted
            ' and only a real change raises PropertyChange.
            If ChangeProperty(mPrice1, value) Then OnPropertyChange("Price1")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris2", 44, "Vare")> _
    Public Property Price2 As Decimal
        Get
            Return mPrice2
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice2, value) Then OnPropertyChange("Price2")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris3", 45, "Vare")> _
    Public Property Price3 As Decimal
        Get
            Return mPrice3
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice3, value) Then OnPropertyChange("Price3")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris4", 46, "Vare")> _
    Public Property Price4 As Decimal
        Get
            Return mPrice4
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice4, value) Then OnPropertyChange("Price4")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris5", 47, "Vare")> _
    Public Property Price5 As Decimal
        Get
            Return mPrice5
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice5, value) Then OnPropertyChange("Price5")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris6", 48, "Vare")> _
    Public Property Price6 As Decimal
        Get
            Return mPrice6
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice6, value) Then OnPropertyChange("Price6")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris7", 49, "Vare")> _
    Public Property Price7 As Decimal
        Get
            Return mPrice7
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice7, value) Then OnPropertyChange("Price7")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris8", 50, "Vare")> _
    Public Property Price8 As Decimal
        Get
            Return mPrice8
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice8, value) Then OnPropertyChange("Price8")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris9", 51, "Vare")> _
    Public Property Price9 As Decimal
        Get
            Return mPrice9
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice9, value) Then OnPropertyChange("Price9")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Pris10", 52, "Vare")> _
    Public Property Price10 As Decimal
        Get
            Return mPrice10
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPrice10, value) Then OnPropertyChange("Price10")
        End Set
    End Property
    
#End Region

#Region "Info"
    ''' <summary>
    ''' The info fields follow the price pattern, with attribute numbers 27 to 29, and accept any
    ''' string without validation.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Info1", 27, "Vare")> _
    Public Property Info1 As String
        Get
            Return mInfo1
        End Get
        Set(value As String)
            If ChangeProperty(mInfo1, value) Then OnPropertyChange("Info1")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Info2", 28, "Vare")> _
    Public Property Info2 As String
        Get
            Return mInfo2
        End Get
        Set(value As String)
            If ChangeProperty(mInfo2, value) Then OnPropertyChange("Info2")
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Info3", 29, "Vare")> _
    Public Property Info3 As String
        Get
            Return mInfo3
        End Get
        Set(value As String)
            If ChangeProperty(mInfo3, value) Then OnPropertyChange("Info3")
        End Set
    End Property
#End Region

#Region "Categories"
    ''' <summary>
    ''' The category properties are read-only; the link is stored only as mArticleCategoryNNID and
    ''' is resolved when the property is read.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.IDAttribute, "", 100, "Varekat.10", 23, "Vare")> _
    Public ReadOnly Property ArticleCategory10 As ArticleCategory10
        Get
            ' On first read the category is taken from Cache by its stored ID and LinkedIdChanged
            ' is subscribed to it. Later reads find the field set and skip both steps, so the
            ' handler is attached only once per loaded object.
            If mArticleCategory10 Is Nothing Then
                mArticleCategory10 = Cache(Of ArticleCategory10).GetID(mArticleCategory10ID)
                AddHandler mArticleCategory10.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory10
        End Get
    End Property
    <DRANEVEXAttribute(PropertyType.IDAttribute, "", 100, "Varekat.11", 24, "Vare")> _
    Public ReadOnly Property ArticleCategory11 As ArticleCategory11
        Get
            If mArticleCategory11 Is Nothing Then
                mArticleCategory11 = Cache(Of ArticleCategory11).GetID(mArticleCategory11ID)
                AddHandler mArticleCategory11.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory11
        End Get
    End Property
    <DRANEVEXAttribute(PropertyType.IDAttribute, "", 100, "Varekat.12", 25, "Vare")> _
    Public ReadOnly Property ArticleCategory12 As ArticleCategory12
        Get
            If mArticleCategory12 Is Nothing Then
                mArticleCategory12 = Cache(Of ArticleCategory12).GetID(mArticleCategory12ID)
                AddHandler mArticleCategory12.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory12
        End Get
    End Property
    <DRANEVEXAttribute(PropertyType.IDAttribute, "", 100, "Varekat.13", 26, "Vare")> _
    Public ReadOnly Property ArticleCategory13 As ArticleCategory13
        Get
            If mArticleCategory13 Is Nothing Then
                mArticleCategory13 = Cache(Of ArticleCategory13).GetID(mArticleCategory13ID)
                AddHandler mArticleCategory13.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory13
        End Get
    End Property
#End Region

#Region "Linked objects"
#End Region

#End Region

#Region "Delete"
    ''' <summary>
    ''' Child collections and nutrition facts are removed before the Articles row, so rows that
    ''' depend on the article are gone when the parent is deleted.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Try
            ' The child deletes and the row delete use one SqlManager. Commit is reached only when
            ' all of them succeeded; an exception leaves the Using block without calling Commit.
            Using Sqlm = New SqlManager(True)
                ArticleAdditions.DeleteAllOrNoneFromDb()
                EanNos.DeleteAllOrNoneFromDb()
                SizeColors.DeleteAllOrNoneFromDb()
                Alternatives.DeleteAllOrNoneFromDb()
                Components.DeleteAllOrNoneFromDb()
                NutritionFact.DeleteFromDb()
                Using cmd = Sqlm.CreateCommand("Delete from Articles where ArticleID=@ArticleID")
                    cmd.Parameters.AddWithValue("ArticleID", mID)
                    cmd.ExecuteNonQuery()
                End Using
                Sqlm.Commit()
            End Using
            ' Images are deleted after the commit and outside the SqlManager block, so this step
            ' runs only once the article row delete has been committed.
            Images.DeleteAllOrNoneFromDb()
        Catch SE As SqlException
            ' SQL Server error 547 is a constraint violation. It is turned into a WarningException
            ' that names the ArticleNo and the table parsed from the error message. Any other
            ' SqlException is rethrown unchanged.
            If SE.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, ArticleNo, Database.GetTableNameFromError(SE.Message)))
            End If
            Throw
        End Try
        ' SharedDelete is raised only after a successful delete, and exceptions from its handlers
        ' are swallowed so a failing listener cannot make the completed delete look failed.
        Try
            RaiseEvent SharedDelete(Me, New DeletedEventArgs)
        Catch EX As Exception
        End Try
    End Sub
#End Region
#Region "GetList"

    ''' <summary>
    ''' Returns every matching article row as a new Article. The list is empty when nothing matches.
    ''' </summary>
    Public Shared Function GetList(Filter As String) As List(Of Article)
        Dim retur As New List(Of Article)
        Dim sql As String
        Using cn = New SqlConnection(Database.CurrentDatabase)
            ' The reader passed to New Article carries the columns in exactly this order, so
            ' inserting or moving a column shifts every later position. Several columns are
            ' computed from the joined views: m.c, s.c and b.c come through raw, while
            ' isnull(o.c,0)-isnull(e.c,0) treats a missing view row as 0. For example, o.c=5 with
            ' no e row gives 5. The long isnull sum combines in-order figures the same way.
            ' datalength(picture) returns the picture's size, not its bytes. with(noexpand) makes
            ' SQL Server read the indexed views directly, and the left joins keep articles that
            ' have no row in a view, which then get NULL.
            sql = "Select articles.ArticleID, ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, " & _
                "OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, " & _
                "SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, " & _
                "NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, " & _
                "Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, " & _
                "PickingListPrinterType, AlternativePrice, NoDiscount, VatBase, LastUpdate, RowVersion, " & _
                "SuggestedPrice, ShowOrderLineInfo, UseSizeColor, " & _
                "m.c, s.c, b.c, isnull(o.c,0)-isnull(e.c,0), " & _
                "Weight, CountFromScale, ReplacementArticleID, " & _
                "AlternativePrice2, PrintLabels, " & _
                "ExcludeTurnover, isnull(a.c,0)-isnull(oe.c,0)-isnull(ona.c,0)+isnull(oena.c,0), Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, " & _
                "ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, " & _
                "FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, " & _
                "ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, " & _
                "Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, " & _
                "PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, " & _
                "ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, " & _
                "ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, " & _
                "ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, " & _
                "Info1, Info2, Info3, SplitComponent, LimitOfferPrice, " & _
                "LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, " & _
                "Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, " & _
                "CoverageWarning, LocationId, datalength(picture), HSArticleNo from articles " & _
                "left join dbo.Received as m with(noexpand) on articles.articleid=m.aid " & _
                "left join dbo.sold as S with(noexpand) on articles.articleid=s.aid " & _
                "left join dbo.InPurchase as b with(noexpand) on articles.articleid=b.aid " & _
                "left join dbo.soldexempt as o with(noexpand) on articles.articleid=o.aid " & _
                "left join dbo.InOrder as a with(noexpand) on articles.articleid=a.aid " & _
                "left join dbo.receivedexempt as e with(noexpand) on articles.articleid=e.aid " & _
                "left join dbo.inorderexempt as oe with(noexpand) on articles.articleid=oe.aid " & _
                "left join dbo.InOrderNotAffects as ona with(noexpand) on articles.articleid=ona.aid " & _
                "left join dbo.InOrderExemptNotAffects as oena with(noexpand) on articles.articleid=oena.aid"
            ' An empty filter, or Nothing (which VB compares equal to ""), selects only active
            ' rows, meaning status 0 or NULL.
            If Filter <> "" Then
                ' If the filter text contains "status" anywhere, case-insensitively, it is used as
                ' the whole WHERE clause and the caller controls status. Any other word containing
                ' that text also triggers this branch.
                If Filter.ToLower.Contains("status") Then
                    sql &= " where " & Filter
                Else
                    ' The caller's filter is wrapped in parentheses so an OR inside it cannot
                    ' bypass the status check. For example, "Price1>0 or Price2>0" becomes "where
                    ' (status=0 or status is null) and (Price1>0 or Price2>0)".
                    sql &= " where (status=0 or status is null) and (" & Filter & ")"
                End If
            Else
                sql &= " where status=0 or status is null"
            End If
            Using cmd = New SqlCommand(sql, cn)
                cn.Open()
                Using rdr = cmd.ExecuteReader
                    While rdr.Read()
                        ' The connection stays open while rows are read. Linked objects are
                        ' attached only after the reader and the connection are closed.
                        retur.Add(New Article(rdr))
                    End While
                End Using
            End Using
        End Using
        ' Each linked type below is handled the same way. If a cache already exists, every article
        ' gets its linked object built from the cached one and subscribes to its IdChanged.
        ' Otherwise the work is done only when the row count exceeds the threshold from
        ' DbStatistics.GetThreshold for Order, with 10000 passed. Below that, the linked fields
        ' are not set here.
        If Cache(Of PostingGroup).IsDefined Then
            For Each m As Article In retur
                ' A new PostingGroup is built from the cached instance for each article, and that
                ' per-article object gets the PostingGroupIdChanged subscription rather than
                ' LinkedIdChanged.
                m.mPostingGroup = New PostingGroup(Cache(Of PostingGroup).GetID(m.mPostingGroupID))
                AddHandler m.mPostingGroup.IdChanged, AddressOf m.PostingGroupIdChanged
            Next
        ElseIf retur.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
            ' The PostingGroup and Vat caches are filled for this call only. Finally clears both
            ' whether hydration succeeds or throws, and the Catch only rethrows. Clearing happens
            ' even if the Vat fill was the step that failed.
            Try
                Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                Cache(Of Vat).FillCache(New SmartList(Of Vat)(True))
                For Each m As Article In retur
                    m.mPostingGroup = New PostingGroup(Cache(Of PostingGroup).GetID(m.mPostingGroupID))
                    AddHandler m.mPostingGroup.IdChanged, AddressOf m.PostingGroupIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of PostingGroup).ClearCache()
                Cache(Of Vat).ClearCache()
            End Try
        End If
        ' Main groups follow the same cache-or-threshold pattern, subscribing LinkedIdChanged on
        ' each new MainGroup.
        If Cache(Of MainGroup).IsDefined Then
            For Each m As Article In retur
                m.mMainGroup = New MainGroup(Cache(Of MainGroup).GetID(m.mMainGroupID))
                AddHandler m.mMainGroup.IdChanged, AddressOf m.LinkedIdChanged
            Next
        ElseIf retur.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
            Try
                ' The MainGroup cache filled here lives only for this loop and is cleared in
                ' Finally, so later calls see no defined cache unless one was set up elsewhere.
                Cache(Of MainGroup).FillCache(New SmartList(Of MainGroup)(True))
                For Each m As Article In retur
                    m.mMainGroup = New MainGroup(Cache(Of MainGroup).GetID(m.mMainGroupID))
                    AddHandler m.mMainGroup.IdChanged, AddressOf m.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of MainGroup).ClearCache()
            End Try
        End If
        ' Manufacturers use the same pattern: use an existing cache, or fill one temporarily above
        ' the threshold and clear it afterwards.
        If Cache(Of Manufacturer).IsDefined Then
            For Each m As Article In retur
                m.mManufacturer = New Manufacturer(Cache(Of Manufacturer).GetID(m.mManufacturerID))
                AddHandler m.mManufacturer.IdChanged, AddressOf m.LinkedIdChanged
            Next
        ElseIf retur.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
            Try
                Cache(Of Manufacturer).FillCache(New SmartList(Of Manufacturer)(True))
                For Each m As Article In retur
                    m.mManufacturer = New Manufacturer(Cache(Of Manufacturer).GetID(m.mManufacturerID))
                    AddHandler m.mManufacturer.IdChanged, AddressOf m.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of Manufacturer).ClearCache()
            End Try
        End If
        ' Article group 2 links are attached the same way, keyed by mArticleGroup2ID.
        If Cache(Of ArticleGroup2).IsDefined Then
            For Each m As Article In retur
                m.mArticleGroup2 = New ArticleGroup2(Cache(Of ArticleGroup2).GetID(m.mArticleGroup2ID))
                AddHandler m.mArticleGroup2.IdChanged, AddressOf m.LinkedIdChanged
            Next
        ElseIf retur.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
            Try
                Cache(Of ArticleGroup2).FillCache(New SmartList(Of ArticleGroup2)(True))
                For Each m As Article In retur
                    m.mArticleGroup2 = New ArticleGroup2(Cache(Of ArticleGroup2).GetID(m.mArticleGroup2ID))
                    AddHandler m.mArticleGroup2.IdChanged, AddressOf m.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of ArticleGroup2).ClearCache()
            End Try
        End If
        ' Article group 3 links are attached the same way, keyed by mArticleGroup3ID.
        If Cache(Of ArticleGroup3).IsDefined Then
            For Each m As Article In retur
                m.mArticleGroup3 = New ArticleGroup3(Cache(Of ArticleGroup3).GetID(m.mArticleGroup3ID))
                AddHandler m.mArticleGroup3.IdChanged, AddressOf m.LinkedIdChanged
            Next
        ElseIf retur.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
            Try
                Cache(Of ArticleGroup3).FillCache(New SmartList(Of ArticleGroup3)(True))
                For Each m As Article In retur
                    m.mArticleGroup3 = New ArticleGroup3(Cache(Of ArticleGroup3).GetID(m.mArticleGroup3ID))
                    AddHandler m.mArticleGroup3.IdChanged, AddressOf m.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of ArticleGroup3).ClearCache()
            End Try
        End If
        ' Suppliers follow the same cache-or-threshold pattern, keyed by mSupplierID.
        If Cache(Of Supplier).IsDefined Then
            For Each m As Article In retur
                m.mSupplier = New Supplier(Cache(Of Supplier).GetID(m.mSupplierID))
                AddHandler m.mSupplier.IdChanged, AddressOf m.LinkedIdChanged
            Next
        ElseIf retur.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
            Try
                ' The supplier cache is filled with the filter text "status=status" instead of the
                ' boolean flag used for the other types. In SQL, comparing a column with itself is
                ' true for every row whose status is not NULL.
                Cache(Of Supplier).FillCache(New SmartList(Of Supplier)("status=status"))
                For Each m As Article In retur
                    m.mSupplier = New Supplier(Cache(Of Supplier).GetID(m.mSupplierID))
                    AddHandler m.mSupplier.IdChanged, AddressOf m.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of Supplier).ClearCache()
            End Try
        End If
        ' AcObjects are attached the same way. In the branch that uses an existing cache,
        ' SetDenyCreate(True) is also called on each article's AcObject after it is assigned.
        If Cache(Of AcObject).IsDefined Then
            For Each m As Article In retur
                m.mAcObject = New AcObject(Cache(Of AcObject).GetID(m.mAcObjectID))
                m.AcObject.SetDenyCreate(True)
                AddHandler m.mAcObject.IdChanged, AddressOf m.LinkedIdChanged
            Next
        ElseIf retur.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
            Try
                ' The AcObject cache is filled, used to build one AcObject per article, and
                ' cleared in Finally before the list is returned.
                Cache(Of AcObject).FillCache(New SmartList(Of AcObject)(True))
                For Each m As Article In retur
                    m.mAcObject = New AcObject(Cache(Of AcObject).GetID(m.mAcObjectID))
                    AddHandler m.mAcObject.IdChanged, AddressOf m.LinkedIdChanged
                Next
            Catch ex As Exception
                Throw
            Finally
                Cache(Of AcObject).ClearCache()
            End Try
        End If
        ' Linked objects are attached only when a cache was already defined or the threshold was
        ' exceeded. Otherwise the returned articles carry only their IDs for those links.
        Return retur
    End Function
#End Region

End Class
