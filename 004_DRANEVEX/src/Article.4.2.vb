' Extends the Article business object with category links that are looked up on first read, string
' and decimal fields that raise change notifications, deletion of an article with its dependent
' records, and bulk loading of articles from the database. The category getters find their object
' in Cache on first use and subscribe to its IdChanged event, as GetList does for the groups,
' supplier, manufacturer and other links it attaches after reading rows. DeleteMe removes
' dependent collections before the article row, commits, then deletes images and announces the
' deletion through SharedDelete. GetList builds one query that also reads stock figures from
' joined views. It applies an active-only status condition unless the caller's filter mentions
' status, then links related objects from an existing cache or, for large lists, from a temporary
' one.
Imports PELLANOR, baxi_dotnet, System.Xml, System.Data.SqlClient, System.ComponentModel, System.Net.Mail, System.IO
Imports DRANEVEX.My.Resources
Imports System.Data
Imports Verifone.Vim
Imports System.Threading.Thread
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class Article
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IActivePassive(Of ArticleStatusEnum)

#Region "Properties"
#Region "String properties"
    ''' <summary>
    ''' On the first read this getter looks up the stored ID in Cache and subscribes LinkedIdChanged
    ''' to the result. Later reads find the field already set and return it directly, so repeated
    ''' reads do not attach the handler again.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.5", 18, "Vare")>
    Public ReadOnly Property ArticleCategory5 As ArticleCategory5
        Get
            If mArticleCategory5 Is Nothing Then
                mArticleCategory5 = Cache(Of ArticleCategory5).GetID(mArticleCategory5ID)
                AddHandler mArticleCategory5.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory5
        End Get
    End Property

    ''' <summary>
    ''' This is the same first-read lookup as ArticleCategory5, keyed by mArticleCategory6ID. The
    ''' getter tests only whether the field is Nothing, not whether the ID still matches, so it
    ''' looks the object up again only after the field has been set back to Nothing.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.6", 19, "Vare")>
    Public ReadOnly Property ArticleCategory6 As ArticleCategory6
        Get
            If mArticleCategory6 Is Nothing Then
                mArticleCategory6 = Cache(Of ArticleCategory6).GetID(mArticleCategory6ID)
                AddHandler mArticleCategory6.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory6
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.7", 20, "Vare")>
    Public ReadOnly Property ArticleCategory7 As ArticleCategory7
        Get
            If mArticleCategory7 Is Nothing Then
                mArticleCategory7 = Cache(Of ArticleCategory7).GetID(mArticleCategory7ID)
                AddHandler mArticleCategory7.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory7
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.8", 21, "Vare")>
    Public ReadOnly Property ArticleCategory8 As ArticleCategory8
        Get
            If mArticleCategory8 Is Nothing Then
                mArticleCategory8 = Cache(Of ArticleCategory8).GetID(mArticleCategory8ID)
                AddHandler mArticleCategory8.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory8
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.9", 22, "Vare")>
    Public ReadOnly Property ArticleCategory9 As ArticleCategory9
        Get
            If mArticleCategory9 Is Nothing Then
                mArticleCategory9 = Cache(Of ArticleCategory9).GetID(mArticleCategory9ID)
                AddHandler mArticleCategory9.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory9
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.10", 23, "Vare")>
    Public ReadOnly Property ArticleCategory10 As ArticleCategory10
        Get
            If mArticleCategory10 Is Nothing Then
                mArticleCategory10 = Cache(Of ArticleCategory10).GetID(mArticleCategory10ID)
                AddHandler mArticleCategory10.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory10
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.11", 24, "Vare")>
    Public ReadOnly Property ArticleCategory11 As ArticleCategory11
        Get
            If mArticleCategory11 Is Nothing Then
                mArticleCategory11 = Cache(Of ArticleCategory11).GetID(mArticleCategory11ID)
                AddHandler mArticleCategory11.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory11
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.12", 25, "Vare")>
    Public ReadOnly Property ArticleCategory12 As ArticleCategory12
        Get
            If mArticleCategory12 Is Nothing Then
                mArticleCategory12 = Cache(Of ArticleCategory12).GetID(mArticleCategory12ID)
                AddHandler mArticleCategory12.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory12
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.LinkedProperty, "", 100, "Varekat.13", 26, "Vare")>
    Public ReadOnly Property ArticleCategory13 As ArticleCategory13
        Get
            If mArticleCategory13 Is Nothing Then
                mArticleCategory13 = Cache(Of ArticleCategory13).GetID(mArticleCategory13ID)
                AddHandler mArticleCategory13.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory13
        End Get
    End Property

    ''' <summary>
    ''' The setter raises the notification only when ChangeProperty returns True, so listeners hear
    ''' of a change only when ChangeProperty reports one. The name passed is the property's own
    ''' name, not the column text given in the attribute.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Info1", 27, "Vare")>
    Public Property Info1 As String
        Get
            Return mInfo1
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(Of String)(mInfo1, value) Then
                MyBase.OnPropertyChange("Info1")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Info2", 28, "Vare")>
    Public Property Info2 As String
        Get
            Return mInfo2
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(Of String)(mInfo2, value) Then
                MyBase.OnPropertyChange("Info2")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Info3", 29, "Vare")>
    Public Property Info3 As String
        Get
            Return mInfo3
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(Of String)(mInfo3, value) Then
                MyBase.OnPropertyChange("Info3")
            End If
        End Set
    End Property
#End Region

#Region "Decimal properties"
    ''' <summary>
    ''' Prices use the same change-then-notify setter as the Info fields. The attribute carries
    ''' "Pris1" while the notification carries "Price1", so code that reacts to the notification
    ''' must match on the property name.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris1", 43, "Vare")>
    Public Property Price1 As Decimal
        Get
            Return mPrice1
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice1, value) Then
                MyBase.OnPropertyChange("Price1")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris2", 44, "Vare")>
    Public Property Price2 As Decimal
        Get
            Return mPrice2
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice2, value) Then
                MyBase.OnPropertyChange("Price2")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris3", 45, "Vare")>
    Public Property Price3 As Decimal
        Get
            Return mPrice3
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice3, value) Then
                MyBase.OnPropertyChange("Price3")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris4", 46, "Vare")>
    Public Property Price4 As Decimal
        Get
            Return mPrice4
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice4, value) Then
                MyBase.OnPropertyChange("Price4")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris5", 47, "Vare")>
    Public Property Price5 As Decimal
        Get
            Return mPrice5
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice5, value) Then
                MyBase.OnPropertyChange("Price5")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris6", 48, "Vare")>
    Public Property Price6 As Decimal
        Get
            Return mPrice6
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice6, value) Then
                MyBase.OnPropertyChange("Price6")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris7", 49, "Vare")>
    Public Property Price7 As Decimal
        Get
            Return mPrice7
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice7, value) Then
                MyBase.OnPropertyChange("Price7")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris8", 50, "Vare")>
    Public Property Price8 As Decimal
        Get
            Return mPrice8
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice8, value) Then
                MyBase.OnPropertyChange("Price8")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris9", 51, "Vare")>
    Public Property Price9 As Decimal
        Get
            Return mPrice9
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice9, value) Then
                MyBase.OnPropertyChange("Price9")
            End If
        End Set
    End Property

    <DRANEVEXAttribute(PropertyType.RegularProperty, "", 100, "Pris10", 52, "Vare")>
    Public Property Price10 As Decimal
        Get
            Return mPrice10
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mPrice10, value) Then
                MyBase.OnPropertyChange("Price10")
            End If
        End Set
    End Property
#End Region
#End Region

    ''' <summary>
    ''' Deletes the article and its dependent records inside one SqlManager scope, and turns
    ''' foreign-key conflicts into a warning the user can read.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Try
            ' SqlManager is created with True and committed explicitly below. Commit is reached
            ' only when every dependent deletion and the row delete have completed without
            ' throwing.
            Using mSqlManager As New SqlManager(True)
                ' Dependent collections are cleared before the Articles row, so rows referencing
                ' this ArticleID are gone when the row delete runs. Moving these after the row
                ' delete would leave those references in place, and the delete would fail with
                ' error 547.
                ArticleAdditions.DeleteAllOrNoneFromDb()
                EanNos.DeleteAllOrNoneFromDb()
                SizeColors.DeleteAllOrNoneFromDb()
                Alternatives.DeleteAllOrNoneFromDb()
                Components.DeleteAllOrNoneFromDb()
                NutritionFact.DeleteFromDb()
                ' The ID is passed as a command parameter, not concatenated into the statement
                ' text.
                Using mCmd = mSqlManager.CreateCommand("Delete from Articles where ArticleID=@ArticleID")
                    mCmd.Parameters.AddWithValue("ArticleID", mID)
                    mCmd.ExecuteNonQuery()
                End Using
                mSqlManager.Commit()
            End Using
            ' Images are deleted only after the commit and outside the SqlManager block, so this
            ' step runs only once the database deletion has succeeded. A SqlException raised here
            ' still goes through the handler below.
            Images.DeleteAllOrNoneFromDb()
        Catch ex As SqlException
            ' Maps the conflict to a WarningException whose localized text is formatted with
            ' ArticleNo and the table name taken from the server message. The caller can then show
            ' which table still refers to the article.
            If ex.Number = 547 Then ' 547 = Delete statement conflicted with the REFERENCE constraint "xxx". The conflict occurred in database "mydbname", table "dbo.mytablename", column 'ArticleId'.
                Throw New WarningException(String.Format(LocalizedStrings.SharedStrings_CannotDeleteForeignKey, ArticleNo, Database.GetTableNameFromError(ex.Message)))
            Else
                ' Other SQL errors are rethrown with Throw, which keeps the original stack trace.
                ' Exceptions that are not SqlException are not caught by this handler at all.
                Throw
            End If
        End Try
        ' SharedDelete is raised only after the deletion has completed. Any exception thrown by a
        ' handler is swallowed, so a failing listener cannot turn a finished delete into an error
        ' for the caller.
        Try
            RaiseEvent SharedDelete(Me, New DeletedEventArgs)
        Catch ex As Exception
        End Try
    End Sub

#Region "GetList"
    ''' <summary>
    ''' Reads every article matching Filter in one query and builds each Article from its reader
    ''' row, then attaches related objects from caches. An empty result passes through the linking
    ''' steps without effect and is returned as an empty list.
    ''' </summary>
    Public Shared Function GetList(Filter As String) As List(Of Article)
        Dim mList As New List(Of Article)

        Using mConnection As New SqlConnection(Database.CurrentDatabase)
            ' Stock values come from left-joined views that the with(noexpand) hint makes SQL
            ' Server read through their own indexes. isnull turns a missing view row into 0 before
            ' subtracting: o.c = 5 with no e row gives 5 - 0 = 5, while m.c, s.c and b.c are
            ' passed through and may be NULL. These unnamed expression columns can only be read by
            ' position, so inserting or reordering columns shifts every later ordinal.
            Dim mSql As String = "Select articles.ArticleID, ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, " &
              "StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, " &
              "AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, " &
              "ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, " &
              "AlternativePrice, NoDiscount, VatBase, LastUpdate, RowVersion, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, " &
              "m.c, s.c, b.c, isnull(o.c,0)-isnull(e.c,0), Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, " &
              "ExcludeTurnover, isnull(a.c,0)-isnull(oe.c,0)-isnull(ona.c,0)+isnull(oena.c,0), Status, ArticleGroup3ID, Coverage, " &
              "AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, " &
              "CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, " &
              "MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, " &
              "Name2, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, " &
              "PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, " &
              "ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, " &
              "ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, " &
              "ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, " &
              "SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, " &
              "Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, " &
              "LocationId, datalength(picture) from articles " &
              "left join dbo.Received as m with(noexpand) on articles.articleid=m.aid " &
              "left join dbo.sold as S with(noexpand) on articles.articleid=s.aid left join dbo.InPurchase as b with(noexpand) on articles.articleid=b.aid " &
              "left join dbo.soldexempt as o with(noexpand) on articles.articleid=o.aid " &
              "left join dbo.InOrder as a with(noexpand) on articles.articleid=a.aid left join dbo.receivedexempt as e with(noexpand) on articles.articleid=e.aid " &
              "left join dbo.inorderexempt as oe with(noexpand) on articles.articleid=oe.aid " &
              "left join dbo.InOrderNotAffects as ona with(noexpand) on articles.articleid=ona.aid " &
              "left join dbo.InOrderExemptNotAffects as oena with(noexpand) on articles.articleid=oena.aid"
            ' Filter is raw SQL appended after "where". In VB, Nothing compares equal to "", so a
            ' Nothing filter gets the same active-only default as an empty one: status 0 or NULL.
            If Filter <> "" Then
                ' A filter containing "status" in any letter case is used on its own and replaces
                ' the default. For example, "Status=1" yields "where Status=1", and "Name like
                ' 'A%'" yields "where (status=0 or status is null) and (Name like 'A%')". A filter
                ' that only mentions status inside another column name or a text value also drops
                ' the default.
                If Filter.ToLower.Contains("status") Then
                    mSql += " where " + Filter
                Else
                    ' The caller's filter is wrapped in parentheses, so an OR inside it cannot
                    ' escape the status condition.
                    mSql += " where (status=0 or status is null) and (" + Filter + ")"
                End If
            Else
                mSql += " where status=0 or status is null"
            End If

            Using mCmd As New SqlCommand(mSql, mConnection)
                mConnection.Open()
                ' All rows are read while the connection is open. The linking below works on the
                ' finished list after the connection has been disposed.
                Using mReader As SqlDataReader = mCmd.ExecuteReader
                    While mReader.Read
                        mList.Add(New Article(mReader))
                    End While
                End Using
            End Using
        End Using

        'Omgjørelse av IDene -priskonsistens
        If Cache(Of PostingGroup).IsDefined Then
            ' When a posting-group cache already exists, each article gets a new PostingGroup
            ' built from the cached entry for its mPostingGroupID. It subscribes
            ' PostingGroupIdChanged rather than LinkedIdChanged, and because each article gets its
            ' own new instance, each handler is bound to that article alone.
            For Each mArticle In mList
                mArticle.mPostingGroup = New PostingGroup(Cache(Of PostingGroup).GetID(mArticle.mPostingGroupID))
                AddHandler mArticle.mPostingGroup.IdChanged, AddressOf mArticle.PostingGroupIdChanged
            Next
        Else
            ' Without an existing cache, linking happens only for large lists: if the count
            ' exceeds the threshold from DbStatistics, called with 10000 as its second argument,
            ' the table is loaded once into a temporary cache. For example, 12,000 articles over a
            ' 10,000 threshold cost one bulk load; below the threshold the field is left unset
            ' here.
            If mList.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
                Try
                    ' The Vat cache is filled and cleared together with posting groups, so it
                    ' exists only while this loop runs.
                    Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                    Cache(Of Vat).FillCache(New SmartList(Of Vat)(True))
                    For Each mArticle In mList
                        mArticle.mPostingGroup = New PostingGroup(Cache(Of PostingGroup).GetID(mArticle.mPostingGroupID))
                        AddHandler mArticle.mPostingGroup.IdChanged, AddressOf mArticle.PostingGroupIdChanged
                    Next
                Catch Ex As Exception
                    Throw
                Finally
                    ' Finally clears the temporary caches even when linking throws, so a cache
                    ' that was not defined before GetList is not left defined afterwards. The
                    ' Catch only rethrows.
                    Cache(Of PostingGroup).ClearCache()
                    Cache(Of Vat).ClearCache()
                End Try
            End If
        End If
        ' Main groups follow the same two-branch scheme and subscribe LinkedIdChanged. Each
        ' related type is checked on its own, so one link may come from an existing cache while
        ' another is bulk loaded.
        If Cache(Of MainGroup).IsDefined Then
            For Each mArticle In mList
                mArticle.mMainGroup = New MainGroup(Cache(Of MainGroup).GetID(mArticle.mMainGroupID))
                AddHandler mArticle.mMainGroup.IdChanged, AddressOf mArticle.LinkedIdChanged
            Next
        Else
            If mList.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
                Try
                    Cache(Of MainGroup).FillCache(New SmartList(Of MainGroup)(True))
                    For Each mArticle In mList
                        mArticle.mMainGroup = New MainGroup(Cache(Of MainGroup).GetID(mArticle.mMainGroupID))
                        AddHandler mArticle.mMainGroup.IdChanged, AddressOf mArticle.LinkedIdChanged
                    Next
                Catch Ex As Exception
                    Throw
                Finally
                    Cache(Of MainGroup).ClearCache()
                End Try
            End If
        End If

        ' Manufacturers use the same scheme, with the threshold read again for each related type.
        If Cache(Of Manufacturer).IsDefined Then
            For Each mArticle In mList
                mArticle.mManufacturer = New Manufacturer(Cache(Of Manufacturer).GetID(mArticle.mManufacturerID))
                AddHandler mArticle.mManufacturer.IdChanged, AddressOf mArticle.LinkedIdChanged
            Next
        Else
            If mList.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
                Try
                    Cache(Of Manufacturer).FillCache(New SmartList(Of Manufacturer)(True))
                    For Each mArticle In mList
                        mArticle.mManufacturer = New Manufacturer(Cache(Of Manufacturer).GetID(mArticle.mManufacturerID))
                        AddHandler mArticle.mManufacturer.IdChanged, AddressOf mArticle.LinkedIdChanged
                    Next
                Catch Ex As Exception
                    Throw
                Finally
                    Cache(Of Manufacturer).ClearCache()
                End Try
            End If
        End If

        If Cache(Of ArticleGroup2).IsDefined Then
            For Each mArticle In mList
                mArticle.mArticleGroup2 = New ArticleGroup2(Cache(Of ArticleGroup2).GetID(mArticle.mArticleGroup2ID))
                AddHandler mArticle.mArticleGroup2.IdChanged, AddressOf mArticle.LinkedIdChanged
            Next
        Else
            If mList.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
                Try
                    Cache(Of ArticleGroup2).FillCache(New SmartList(Of ArticleGroup2)(True))
                    For Each mArticle In mList
                        mArticle.mArticleGroup2 = New ArticleGroup2(Cache(Of ArticleGroup2).GetID(mArticle.mArticleGroup2ID))
                        AddHandler mArticle.mArticleGroup2.IdChanged, AddressOf mArticle.LinkedIdChanged
                    Next
                Catch Ex As Exception
                    Throw
                Finally
                    Cache(Of ArticleGroup2).ClearCache()
                End Try
            End If
        End If

        If Cache(Of ArticleGroup3).IsDefined Then
            For Each mArticle In mList
                mArticle.mArticleGroup3 = New ArticleGroup3(Cache(Of ArticleGroup3).GetID(mArticle.mArticleGroup3ID))
                AddHandler mArticle.mArticleGroup3.IdChanged, AddressOf mArticle.LinkedIdChanged
            Next
        Else
            If mList.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
                Try
                    Cache(Of ArticleGroup3).FillCache(New SmartList(Of ArticleGroup3)(True))
                    For Each mArticle In mList
                        mArticle.mArticleGroup3 = New ArticleGroup3(Cache(Of ArticleGroup3).GetID(mArticle.mArticleGroup3ID))
                        AddHandler mArticle.mArticleGroup3.IdChanged, AddressOf mArticle.LinkedIdChanged
                    Next
                Catch Ex As Exception
                    Throw
                Finally
                    Cache(Of ArticleGroup3).ClearCache()
                End Try
            End If
        End If

        ' Suppliers use the same scheme, but the temporary cache is filled with the
        ' "status=status" filter instead of the True argument used for the other lists.
        If Cache(Of Supplier).IsDefined Then
            For Each mArticle In mList
                mArticle.mSupplier = New Supplier(Cache(Of Supplier).GetID(mArticle.mSupplierID))
                AddHandler mArticle.mSupplier.IdChanged, AddressOf mArticle.LinkedIdChanged
            Next
        Else
            If mList.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
                Try
                    Cache(Of Supplier).FillCache(New SmartList(Of Supplier)("status=status"))
                    For Each mArticle In mList
                        mArticle.mSupplier = New Supplier(Cache(Of Supplier).GetID(mArticle.mSupplierID))
                        AddHandler mArticle.mSupplier.IdChanged, AddressOf mArticle.LinkedIdChanged
                    Next
                Catch Ex As Exception
                    Throw
                Finally
                    Cache(Of Supplier).ClearCache()
                End Try
            End If
        End If

        ' In this branch, SetDenyCreate(True) is also called on each new AcObject, through the
        ' AcObject property, after the field has been assigned.
        If Cache(Of AcObject).IsDefined Then
            For Each mArticle In mList
                mArticle.mAcObject = New AcObject(Cache(Of AcObject).GetID(mArticle.mAcObjectID))
                mArticle.AcObject.SetDenyCreate(True)
                AddHandler mArticle.mAcObject.IdChanged, AddressOf mArticle.LinkedIdChanged
            Next
        Else
            If mList.Count > DbStatistics.GetThreshold(GetType(Order), 10000) Then
                Try
                    Cache(Of AcObject).FillCache(New SmartList(Of AcObject)(True))
                    For Each mArticle In mList
                        mArticle.mAcObject = New AcObject(Cache(Of AcObject).GetID(mArticle.mAcObjectID))
                        AddHandler mArticle.mAcObject.IdChanged, AddressOf mArticle.LinkedIdChanged
                    Next
                Catch Ex As Exception
                    Throw
                Finally
                    Cache(Of AcObject).ClearCache()
                End Try
            End If
        End If

        ' Related fields not filled above stay Nothing on the returned articles. The list keeps
        ' the order in which the query returned rows, since the SQL has no ORDER BY.
        Return mList
    End Function
#End Region


End Class
