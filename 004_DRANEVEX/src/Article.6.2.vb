' Loads one article row from the database into this object and brings its related objects in line
' with it. Fill either builds and runs its own query, when no reader is passed, or reads the next
' row of a reader the caller supplies. After FillFromReader copies the row, related objects that
' already exist get the new IDs or are refilled, cached order lines and image state are reset, and
' the object is marked unchanged and revalidated. When no row is left, the reader is closed and
' False is returned.
Imports PELLANOR
Imports System.Data.SqlClient

Partial Public Class Article
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, IActivePassive(Of ArticleStatusEnum), IDisposable

    ''' <summary>
    ''' SqlReader is ByRef, so a reader created here is handed back to the caller. Passing that
    ''' variable in again reads the following row of the same result set instead of querying again.
    ''' Returns True only when a row was loaded.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As SqlDataReader, Filter As String) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            ' Several columns are unaliased expressions, such as m.c or the isnull sums, so they
            ' can only be read by position, and inserting a column shifts every column after it.
            ' isnull turns a missing view row into 0 so the sum is not NULL: o.c=10 with no
            ' matching e row gives 10-0=10. datalength(picture) returns only the picture's byte
            ' size, not its content.
            Cmd.CommandText = "Select articles.ArticleID, ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, VatBase, LastUpdate, RowVersion, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, m.c, s.c, b.c, isnull(o.c,0)-isnull(e.c,0), Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, isnull(a.c,0)-isnull(oe.c,0)-isnull(ona.c,0)+isnull(oena.c,0), Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, datalength(picture) " &
                              "from articles " &
                              "left join dbo.Received as m with(noexpand) on articles.articleid=m.aid " &
                              "left join dbo.sold as S with(noexpand) on articles.articleid=s.aid " &
                              "left join dbo.InPurchase as b with(noexpand) on articles.articleid=b.aid " &
                              "left join dbo.soldexempt as o with(noexpand) on articles.articleid=o.aid " &
                              "left join dbo.InOrder as a with(noexpand) on articles.articleid=a.aid " &
                              "left join dbo.receivedexempt as e with(noexpand) on articles.articleid=e.aid " &
                              "left join dbo.inorderexempt as oe with(noexpand) on articles.articleid=oe.aid " &
                              "left join dbo.InOrderNotAffects as ona with(noexpand) on articles.articleid=ona.aid " &
                              "left join dbo.InOrderExemptNotAffects as oena with(noexpand) on articles.articleid=oena.aid"
            ' A filter that contains "status" in any letter case is used as written, so the caller
            ' decides which statuses to include. Any other filter is limited to active rows:
            ' "ArticleNo='A1'" becomes "where (status=0 or status is null) and (ArticleNo='A1')".
            ' The parentheses stop an OR inside the filter from bypassing the status test.
            If Filter <> "" Then
                If Filter.ToLower.Contains("status") Then
                    Cmd.CommandText += " where " & Filter
                Else
                    Cmd.CommandText += " where (status=0 or status is null) and (" & Filter & ")"
                End If
            Else
                ' With no filter, every article whose status is 0 or null is returned.
                Cmd.CommandText += " where status=0 or status is null"
            End If
            ' The connection is opened only when closed. CommandBehavior.CloseConnection then
            ' closes it again when the reader is closed once the rows run out.
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' Timeout in seconds for the large multi-join query.
            Cmd.CommandTimeout = 60
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Each call advances exactly one row.
        If SqlReader.Read Then
            FillFromReader(SqlReader)
            ' The row already carries the stock sums, so stock counts as fetched and no pending
            ' change remains.
            mStockChange = 0
            mStockFetched = True
            ' Change notifications are turned off while fields and children are updated. They are
            ' turned back on near the end and followed by one notification with an empty property
            ' name.
            SetRaisePropertyChanged(False)
            ' Related objects are updated only if they were already created. Ones still Nothing
            ' stay that way and keep only their ID field.
            If mWebArticleGroup1 IsNot Nothing Then
                mWebArticleGroup1.ID = mWebArticleGroup1ID
            End If
            If mWebArticleGroup2 IsNot Nothing Then
                mWebArticleGroup2.ID = mWebArticleGroup2ID
            End If
            If mWebArticleGroup3 IsNot Nothing Then
                mWebArticleGroup3.ID = mWebArticleGroup3ID
            End If
            If mArticleCategory1 IsNot Nothing Then
                mArticleCategory1.ID = mArticleCategory1ID
            End If
            If mArticleCategory2 IsNot Nothing Then
                mArticleCategory2.ID = mArticleCategory2ID
            End If
            If mArticleCategory3 IsNot Nothing Then
                mArticleCategory3.ID = mArticleCategory3ID
            End If
            If mArticleCategory4 IsNot Nothing Then
                mArticleCategory4.ID = mArticleCategory4ID
            End If
            If mArticleCategory5 IsNot Nothing Then
                mArticleCategory5.ID = mArticleCategory5ID
            End If
            If mArticleCategory6 IsNot Nothing Then
                mArticleCategory6.ID = mArticleCategory6ID
            End If
            If mArticleCategory7 IsNot Nothing Then
                mArticleCategory7.ID = mArticleCategory7ID
            End If
            If mArticleCategory8 IsNot Nothing Then
                mArticleCategory8.ID = mArticleCategory8ID
            End If
            If mArticleCategory9 IsNot Nothing Then
                mArticleCategory9.ID = mArticleCategory9ID
            End If
            If mArticleCategory10 IsNot Nothing Then
                mArticleCategory10.ID = mArticleCategory10ID
            End If
            If mArticleCategory11 IsNot Nothing Then
                mArticleCategory11.ID = mArticleCategory11ID
            End If
            If mArticleCategory12 IsNot Nothing Then
                mArticleCategory12.ID = mArticleCategory12ID
            End If
            If mArticleCategory13 IsNot Nothing Then
                mArticleCategory13.ID = mArticleCategory13ID
            End If
            If mUnit IsNot Nothing Then
                mUnit.ID = mUnitID
            End If
            ' Collections are refilled from this article instead of being given an ID.
            If mComponents IsNot Nothing Then
                mComponents.Fill(Me)
            End If
            If mManufacturer IsNot Nothing Then
                mManufacturer.ID = mManufacturerID
            End If
            If mProductLine IsNot Nothing Then
                mProductLine.ID = mProductLineID
            End If
            If mMainGroup IsNot Nothing Then
                mMainGroup.ID = mMainGroupID
            End If
            If mArticleGroup2 IsNot Nothing Then
                mArticleGroup2.ID = mArticleGroup2ID
            End If
            If mArticleGroup3 IsNot Nothing Then
                mArticleGroup3.ID = mArticleGroup3ID
            End If
            If mSupplier IsNot Nothing Then
                mSupplier.ID = mSupplierID
            End If
            If mPostingGroup IsNot Nothing Then
                mPostingGroup.ID = mPostingGroupID
            End If
            If mEanNos IsNot Nothing Then
                ' Only EAN numbers tied to the article itself are loaded; those bound to a
                ' size/color row are excluded.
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
            ' The cached image is dropped, and mImageFetched is reset below, so the new article's
            ' picture is read again when needed.
            If mImage IsNot Nothing Then
                mImage = Nothing
            End If
            If mSizeColors IsNot Nothing Then
                mSizeColors.Fill(Me)
            End If
            If mArticleAdditions IsNot Nothing Then
                mArticleAdditions.Fill(Me)
            End If
            If mLocation IsNot Nothing Then
                mLocation.ID = mLocationId
            End If
            If mDepartment IsNot Nothing Then
                mDepartment.ID = mDepartmentID
            End If
            If mProject IsNot Nothing Then
                mProject.ID = mProjectID
            End If
            If mAcObject IsNot Nothing Then
                mAcObject.ID = mAcObjectID
            End If
            If mCurrency IsNot Nothing Then
                mCurrency.ID = mCurrencyID
            End If
            If mImages IsNot Nothing Then
                mImages.Fill(Me)
            End If
            If mNutritionFact IsNot Nothing Then
                ' If no nutrition row exists for this article, the object is cleared so values
                ' from the previous article do not remain.
                If Not mNutritionFact.Fetch("Articleid=" & mID) Then
                    mNutritionFact.Clear()
                End If
            End If
            ' Cached order lines belonged to the previous row and are cleared.
            mLastPurchaseOrderLine = Nothing
            mLastOrderLine = Nothing
            mNextPurchaseOrderLine = Nothing
            mLastStockOrderLine = Nothing
            mImageChanged = False
            mImageFetched = False
            ' Copies the loaded VisibleOnWeb value so both fields start out equal.
            nVisibleOnWeb = mVisibleOnWeb
            nImageChanged = False
            ' Loading is not an edit, so the object is marked unchanged and not dirty.
            SetObjectState(IObjectBase.ObjectStateEnum.osUnchanged)
            SetIsChanged(False)
            ' The UseSizeColor rule entry is removed before ValidateMe runs validation again for
            ' the new data.
            mRules.Remove("UseSizeColor")
            ValidateMe()
            ' Raised only after every ID and child object has been updated.
            OnIdChanged()
            SetRaisePropertyChanged(True)
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' Closing the reader also closes SqlCon when the reader was opened here with
            ' CloseConnection.
            SqlReader.Close()
            Return False
        End If
    End Function
End Class
