' Loads one product row into this object and brings its related objects into line with that row.
' Fill either builds and runs its own query or reads the next row from a reader the caller passes
' in, so a caller looping over rows passes the same reader back each time. After a row is read, it
' copies the new IDs into any related objects that already exist, refills any child lists that
' already exist and clears cached order lines. It then resets change tracking, validates, and
' raises a single property change for the whole object. When no row is left, the reader is closed
' and False is returned.
Imports System.ComponentModel
Imports System.Drawing

Imports PELLANOR
Imports PELLANOR.Extensions
Imports DRANEVEX.BO
Imports DRANEVEX.PCKGUIDLL

Partial Public Class Article
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IActivePassive(Of ArticleStatusEnum)
    Implements IDisposable


    ''' <summary>
    ''' Returns True and loads the object when a row is read. Returns False and closes the
    ''' reader when none is left. Passing Nothing makes Fill open its own reader and hand it
    ''' back through SqlReader.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlfetch As SqlClient.SqlCommand
            sqlfetch = SqlCon.CreateCommand
            ' The derived stock columns come from left joins, so a product with no rows in a
            ' view still loads. The isnull calls turn the missing sums into 0. For example, a
            ' sold-exempt value of 5 and a received-exempt value of 2 give 3, and if neither
            ' view has a row the result is 0. The in-order figure is a - oe - ona + oena, so
            ' 10 - 2 - 3 + 1 = 6. datalength(picture) reads only the picture's size, not the
            ' picture itself.
            sqlfetch.CommandText = "Select articles.ArticleID, ArticleNo, Name, MainGroupID, " & _
            "SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, " & _
            "StopOfferPrice, PackingCount, PurchaseCount, SupplierID, " & _
            "SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, " & _
            "NobbNo, ProducerArticleNo, StockControl, " & _
            "UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, " & _
            "SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, VatBase, " & _
            "LastUpdate, RowVersion, SuggestedPrice, ShowOrderLineInfo, " & _
            "UseSizeColor, m.c, s.c, b.c, isnull(o.c,0)-isnull(e.c,0), " & _
            "Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, " & _
            "PrintLabels, ExcludeTurnover, isnull(a.c,0)-isnull(oe.c,0)-isnull(ona.c,0)+isnull(oena.c,0), Status, ArticleGroup3ID, Coverage, " &
            "AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, " & _
            "CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, " &
            "FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, " &
            "DescriptionToInfo, ListPurchasePrice, Name2, Recommended, Factor, " & _
            "WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, " & _
            "ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, " & _
            "ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, " & _
            "Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, " & _
            "Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, " & _
            "ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, " & _
            "datalength(picture), HSArticleNo " & _
            "from articles " & _
            "left join dbo.Received as m with(noexpand) on articles.articleid=m.aid " & _
            "left join dbo.sold as S with(noexpand) on articles.articleid=s.aid " & _
            "left join dbo.InPurchase as b with(noexpand) on articles.articleid=b.aid " & _
             "left join dbo.soldexempt as o with(noexpand) on articles.articleid=o.aid " & _
             "left join dbo.InOrder as a with(noexpand) on articles.articleid=a.aid " & _
            "left join dbo.receivedexempt as e with(noexpand) on articles.articleid=e.aid " & _
            "left join dbo.inorderexempt as oe with(noexpand) on articles.articleid=oe.aid " & _
            "left join dbo.InOrderNotAffects as ona with(noexpand) on articles.articleid=ona.aid " & _
            "left join dbo.InOrderExemptNotAffects as oena with(noexpand) on articles.articleid=oena.aid"
            ' An empty Filter loads only rows whose status is 0 or null.
            If Filter <> "" Then
                ' The check is case-insensitive and matches "status" anywhere in the text,
                ' including inside a literal value. When it matches, the caller's condition
                ' replaces the default status restriction completely.
                If Filter.ToLower.Contains("status") Then
                    sqlfetch.CommandText += " where " & Filter
                Else
                    ' The caller's filter is wrapped in parentheses so that an OR inside it
                    ' cannot bypass the status condition.
                    sqlfetch.CommandText += " where (status=0 or status is null) and (" & Filter & ")"
                End If
            Else
                sqlfetch.CommandText += " where status=0 or status is null"
            End If
            ' The connection is opened only when it is closed. The reader uses
            ' CloseConnection, so closing it later closes SqlCon as well.
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' The timeout is raised to 60 seconds because every row joins nine views.
            sqlfetch.CommandTimeout = 60
            SqlReader = sqlfetch.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Each call consumes exactly one row.
        If SqlReader.Read Then
            FillFromReader(SqlReader)
            ' Resets any pending stock adjustment so it does not carry over to the row just
            ' loaded.
            mStockChange = 0
            mStockFetched = True
            ' Change notifications stay off while the related objects and lists are updated.
            ' They are switched back on just before the single blanket notification at the
            ' end.
            SetRaisePropertyChanged(False)
            If mWebArticleGroup1 IsNot Nothing Then mWebArticleGroup1.ID = mWebArticleGroup1ID
            If mWebArticleGroup2 IsNot Nothing Then mWebArticleGroup2.ID = mWebArticleGroup2ID
            If mWebArticleGroup3 IsNot Nothing Then mWebArticleGroup3.ID = mWebArticleGroup3ID

            If mArticleCategory1 IsNot Nothing Then mArticleCategory1.ID = mArticleCategory1ID
            If mArticleCategory2 IsNot Nothing Then mArticleCategory2.ID = mArticleCategory2ID
            If mArticleCategory3 IsNot Nothing Then mArticleCategory3.ID = mArticleCategory3ID
            If mArticleCategory4 IsNot Nothing Then mArticleCategory4.ID = mArticleCategory4ID
            If mArticleCategory5 IsNot Nothing Then mArticleCategory5.ID = mArticleCategory5ID
            If mArticleCategory6 IsNot Nothing Then mArticleCategory6.ID = mArticleCategory6ID
            If mArticleCategory7 IsNot Nothing Then mArticleCategory7.ID = mArticleCategory7ID
            If mArticleCategory8 IsNot Nothing Then mArticleCategory8.ID = mArticleCategory8ID
            If mArticleCategory9 IsNot Nothing Then mArticleCategory9.ID = mArticleCategory9ID
            If mArticleCategory10 IsNot Nothing Then mArticleCategory10.ID = mArticleCategory10ID
            If mArticleCategory11 IsNot Nothing Then mArticleCategory11.ID = mArticleCategory11ID
            If mArticleCategory12 IsNot Nothing Then mArticleCategory12.ID = mArticleCategory12ID
            If mArticleCategory13 IsNot Nothing Then mArticleCategory13.ID = mArticleCategory13ID

            If mUnit IsNot Nothing Then mUnit.ID = mUnitID
            ' Only lists that have already been created are refilled, and each list is given
            ' Me, so it can use the newly loaded ID.
            If mComponents IsNot Nothing Then mComponents.Fill(Me)
            If mManufacturer IsNot Nothing Then mManufacturer.ID = mManufacturerID
            If mProductLine IsNot Nothing Then mProductLine.ID = mProductLineID

            If mMainGroup IsNot Nothing Then mMainGroup.ID = mMainGroupID
            If mArticleGroup2 IsNot Nothing Then mArticleGroup2.ID = mArticleGroup2ID
            If mArticleGroup3 IsNot Nothing Then mArticleGroup3.ID = mArticleGroup3ID
            If mSupplier IsNot Nothing Then mSupplier.ID = mSupplierID
            If mPostingGroup IsNot Nothing Then mPostingGroup.ID = mPostingGroupID
            If mEanNos IsNot Nothing Then
                ' Loads only barcodes that belong to the product itself. Barcodes tied to a
                ' size/color variant are excluded by the SizeColorID null test.
                mEanNos.Fill("ArticleID=" & mID & " and SizeColorID is null")
            End If
            If mAlternatives IsNot Nothing Then
                mAlternatives.Fill(Me)
            End If
            If mExtraArticle IsNot Nothing Then
                mExtraArticle.ID = mExtraArticleID
            End If
            If mReplacementArticle IsNot Nothing Then
                mReplacementArticle.ID = mReplacementArticleID
            End If
            ' Drops the cached picture. Together with mImageFetched being reset to False
            ' below, this makes the image belong to the new row rather than the previous one.
            If mImage IsNot Nothing Then mImage = Nothing
            If mSizeColors IsNot Nothing Then mSizeColors.Fill(Me)
            If mArticleAdditions IsNot Nothing Then
                mArticleAdditions.Fill(Me)
            End If
            If mLocation IsNot Nothing Then mLocation.ID = mLocationId
            If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentID
            If mProject IsNot Nothing Then mProject.ID = mProjectID
            If mAcObject IsNot Nothing Then mAcObject.ID = mAcObjectID
            If mCurrency IsNot Nothing Then mCurrency.ID = mCurrencyID
            If mImages IsNot Nothing Then mImages.Fill(Me)
            If mNutritionFact IsNot Nothing Then
                ' When no nutrition row exists for this product, the object is cleared, so
                ' values from the previously loaded product are not shown against this one.
                If Not mNutritionFact.Fetch("Articleid=" & mID) Then
                    mNutritionFact.Clear()
                End If
            End If
            ' These are cleared rather than reloaded here, which keeps Fill from issuing extra
            ' queries per row.
            mLastPurchaseOrderLine = Nothing
            mLastOrderLine = Nothing
            mNextPurchaseOrderLine = Nothing
            mLastStockOrderLine = Nothing
            mImageChanged = False
            mImageFetched = False
            ' Records the loaded web visibility as the baseline value.
            nVisibleOnWeb = mVisibleOnWeb
            nImageChanged = False
            ' The object is marked Unchanged and not changed, because its state now matches
            ' the database row exactly.
            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ' Clears the earlier "UseSizeColor" entry before validation, so ValidateMe starts
            ' without it.
            mRules.Remove("UseSizeColor")
            ValidateMe()
            ' Raised after the ID and related objects are set, so listeners see a complete
            ' object.
            OnIdChanged()
            SetRaisePropertyChanged(True)
            ' An empty property name signals that all properties may have changed. This
            ' replaces the individual notifications suppressed during loading.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row left, the reader is closed. Because it was opened with
            ' CloseConnection, this also closes the connection that Fill opened.
            SqlReader.Close()
            Return False
        End If
    End Function

End Class
