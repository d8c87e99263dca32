' Loads one article row from the articles table into this object's fields and then brings its
' related objects into line with the new values. FetchMe either runs its own query or reads the
' next row from a reader the caller supplies. After copying the columns by position, it re-points
' every related object that has already been created at the new IDs and clears cached lookups. It
' then marks the object unchanged, re-runs validation, and raises change notifications once at the
' end.
Imports System.ComponentModel

Partial Public Class Article
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IActivePassive(Of ArticleStatusEnum), IDisposable, IDataErrorInfo

    ''' <summary>
    ''' Returns True when a row was read and copied into the fields, and False when the reader has
    ''' no more rows. With SqlReader Nothing it builds and runs its own query, and ByRef hands that
    ''' new reader back to the caller. With an existing reader it only advances it by one row, so a
    ''' caller can call it repeatedly with CloseReader False to walk a result set. In that loop the
    ''' final call, the one that returns False, is the one that closes the reader.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        'Klargør Fetch sql
        If SqlReader Is Nothing Then
            Dim sqlCom As SqlClient.SqlCommand
            sqlCom = SqlCon.CreateCommand
            ' Every column is read back by ordinal below, from 0 (ArticleID) to 119
            ' (datalength(picture)). A column added, removed or reordered here must be matched in
            ' the ordinal reads, or values land in the wrong fields or the typed getters throw.
            ' datalength(picture) is fetched instead of the picture itself, so the image bytes are
            ' not loaded just to learn whether one exists.
            sqlCom.CommandText = "Select ArticleID, ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, VatBase, LastUpdate, RowVersion, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, datalength(picture) from articles"
            ' The filter text is appended as-is after " where ", so it must be a complete SQL
            ' condition such as "ArticleID=42". An empty filter selects the whole table, and only
            ' the first row is then read.
            If Filter <> "" Then
                sqlCom.CommandText += " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CommandBehavior.CloseConnection ties SqlCon to the reader, so closing the reader,
            ' here or in the False branch, also closes the connection.
            SqlReader = sqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Keeps the ID held before this fetch so that OnIdChanged near the end fires only when
            ' a different article was loaded.
            Dim OldID As Integer = mID
            mID = SqlReader(0)
            mArticleNo = PELLANOR.ObjectBase.IsNull(SqlReader(1), String.Empty)
            mName = PELLANOR.ObjectBase.IsNull(SqlReader(2), String.Empty)
            mMainGroupID = PELLANOR.ObjectBase.IsNull(SqlReader(3), 0)
            mSalesPrice = PELLANOR.ObjectBase.IsNull(SqlReader(4), 0)
            mPurchasePrice = PELLANOR.ObjectBase.IsNull(SqlReader(5), 0)
            mOfferPrice = PELLANOR.ObjectBase.IsNull(SqlReader(6), 0)
            ' Null dates fall back to #1/1/2000# rather than Nothing, so these fields always hold
            ' a concrete date after a fetch.
            mStartOfferPrice = PELLANOR.ObjectBase.IsNull(SqlReader(7), #1/1/2000#)
            mStopOfferPrice = PELLANOR.ObjectBase.IsNull(SqlReader(8), #1/1/2000#)
            mPackingCount = PELLANOR.ObjectBase.IsNull(SqlReader(9), 0)
            mPurchaseCount = PELLANOR.ObjectBase.IsNull(SqlReader(10), 0)
            mSupplierID = PELLANOR.ObjectBase.IsNull(SqlReader(11), 0)
            mSupplierArticleNo = PELLANOR.ObjectBase.IsNull(SqlReader(12), String.Empty)
            mPostingGroupID = PELLANOR.ObjectBase.IsNull(SqlReader(13), 0)
            mFreight = PELLANOR.ObjectBase.IsNull(SqlReader(14), 0)
            ' The fallback for a null average purchase price is mPurchasePrice, which was set from
            ' ordinal 5 just above. This line must therefore stay after that read. For example, a
            ' purchase price of 80 and a null average give an average of 80.
            mAveragePurchasePrice = PELLANOR.ObjectBase.IsNull(SqlReader(15), mPurchasePrice)
            mSerialNumbers = PELLANOR.ObjectBase.IsNull(SqlReader(16), 0)
            mNobbNo = PELLANOR.ObjectBase.IsNull(SqlReader(17), String.Empty)
            mProducerArticleNo = PELLANOR.ObjectBase.IsNull(SqlReader(18), String.Empty)
            ' StockControl defaults to True when null, unlike most other flags here, which default
            ' to False.
            mStockControl = PELLANOR.ObjectBase.IsNull(SqlReader(19), True)
            mUpdateOutPrice = PELLANOR.ObjectBase.IsNull(SqlReader(20), False)
            mDoNotAskForPrice = PELLANOR.ObjectBase.IsNull(SqlReader(21), False)
            mExtraArticleID = PELLANOR.ObjectBase.IsNull(SqlReader(22), 0)
            mDescription = PELLANOR.ObjectBase.IsNull(SqlReader(23), String.Empty)
            mWebStockLimit = PELLANOR.ObjectBase.IsNull(SqlReader(24), 0)
            mVisibleOnWeb = PELLANOR.ObjectBase.IsNull(SqlReader(25), False)
            mSellAsComponents = PELLANOR.ObjectBase.IsNull(SqlReader(26), False)
            mArticleGroup2ID = PELLANOR.ObjectBase.IsNull(SqlReader(27), 0)
            mPickingListPrinterType = PELLANOR.ObjectBase.IsNull(SqlReader(28), ArticlePickingListPrinter.AsMainGroup)
            mAlternativePrice = PELLANOR.ObjectBase.IsNull(SqlReader(29), 0)
            mNoDiscount = PELLANOR.ObjectBase.IsNull(SqlReader(30), False)
            mVatBase = PELLANOR.ObjectBase.IsNull(SqlReader(31), VatBase.SalesAmount)
            mLastUpdate = PELLANOR.ObjectBase.IsNull(SqlReader(32), #1/1/2000#)
            mRowVersion = SqlReader(33)
            mSuggestedPrice = PELLANOR.ObjectBase.IsNull(SqlReader(34), 0)
            mShowOrderLineInfo = PELLANOR.ObjectBase.IsNull(SqlReader(35), False)
            mUseSizeColor = PELLANOR.ObjectBase.IsNull(SqlReader(36), False)
            mWeight = PELLANOR.ObjectBase.IsNull(SqlReader(37), 0)
            mCountFromScale = PELLANOR.ObjectBase.IsNull(SqlReader(38), False)
            mReplacementArticleID = PELLANOR.ObjectBase.IsNull(SqlReader(39), 0)
            mAlternativePrice2 = PELLANOR.ObjectBase.IsNull(SqlReader(40), 0)
            mPrintLabels = PELLANOR.ObjectBase.IsNull(SqlReader(41), ArticleLabelPrint.None)
            mExcludeTurnover = PELLANOR.ObjectBase.IsNull(SqlReader(42), False)
            mStatus = PELLANOR.ObjectBase.IsNull(SqlReader(43), 0)
            mArticleGroup3ID = PELLANOR.ObjectBase.IsNull(SqlReader(44), 0)
            ' A null coverage becomes 100, not 0.
            mCoverage = PELLANOR.ObjectBase.IsNull(SqlReader(45), 100)
            mAskCostPrice = PELLANOR.ObjectBase.IsNull(SqlReader(46), False)
            mAutoAlternatives = PELLANOR.ObjectBase.IsNull(SqlReader(47), False)
            mManufacturerID = PELLANOR.ObjectBase.IsNull(SqlReader(48), 0)
            mProductLineID = PELLANOR.ObjectBase.IsNull(SqlReader(49), 0)
            mDepartmentID = PELLANOR.ObjectBase.IsNull(SqlReader(50), 0)
            mProjectID = PELLANOR.ObjectBase.IsNull(SqlReader(51), 0)
            mAcObjectID = PELLANOR.ObjectBase.IsNull(SqlReader(52), 0)
            mCurrencyID = PELLANOR.ObjectBase.IsNull(SqlReader(53), 0)
            mCurrencyPurchasePrice = PELLANOR.ObjectBase.IsNull(SqlReader(54), 0)
            mStandardLocation = PELLANOR.ObjectBase.IsNull(SqlReader(55), String.Empty)
            mDutyPercentage = PELLANOR.ObjectBase.IsNull(SqlReader(56), 0)
            mUnitID = PELLANOR.ObjectBase.IsNull(SqlReader(57), 0)
            mExternalLink = PELLANOR.ObjectBase.IsNull(SqlReader(58), String.Empty)
            mFreightPercentage = PELLANOR.ObjectBase.IsNull(SqlReader(59), 0)
            mMinimumStock = PELLANOR.ObjectBase.IsNull(SqlReader(60), 0)
            mMaximumStock = PELLANOR.ObjectBase.IsNull(SqlReader(61), 0)
            mUsePrognosis = PELLANOR.ObjectBase.IsNull(SqlReader(62), False)
            mTareWeight = PELLANOR.ObjectBase.IsNull(SqlReader(63), 0)
            mExtraArticlePrice = PELLANOR.ObjectBase.IsNull(SqlReader(64), String.Empty)
            mDescriptionToInfo = PELLANOR.ObjectBase.IsNull(SqlReader(65), False)
            mListPurchasePrice = PELLANOR.ObjectBase.IsNull(SqlReader(66), 0)
            mName2 = PELLANOR.ObjectBase.IsNull(SqlReader(67), String.Empty)
            ' From here on the columns are read with typed getters guarded by IsDBNull.
            ' GetBoolean, GetDecimal, GetInt32 and GetString throw InvalidCastException if the
            ' database column type does not match, so a changed column type has to be reflected
            ' here.
            mRecommended = If(Not SqlReader.IsDBNull(68), SqlReader.GetBoolean(68), False)
            mFactor = If(Not SqlReader.IsDBNull(69), SqlReader.GetDecimal(69), 0)
            ' The stored integer is cast straight to the enum, so a value with no matching member
            ' is kept as an unnamed enum value, not rejected.
            mWebPurchaseType = CType(If(Not SqlReader.IsDBNull(70), SqlReader.GetInt32(70), 0), WebPurchaseType)
            mWebArticleGroup1ID = If(Not SqlReader.IsDBNull(71), SqlReader.GetInt32(71), 0)
            mWebArticleGroup2ID = If(Not SqlReader.IsDBNull(72), SqlReader.GetInt32(72), 0)
            mWebArticleGroup3ID = If(Not SqlReader.IsDBNull(73), SqlReader.GetInt32(73), 0)
            mPriceUnit = If(Not SqlReader.IsDBNull(74), SqlReader.GetString(74), String.Empty)
            ' A null price unit amount becomes 1, not 0, unlike the other decimals in this block.
            mPriceUnitAmount = If(Not SqlReader.IsDBNull(75), SqlReader.GetDecimal(75), 1)
            mVolume = If(Not SqlReader.IsDBNull(76), SqlReader.GetDecimal(76), 0)
            mHideWebIfEmpty = If(Not SqlReader.IsDBNull(77), SqlReader.GetBoolean(77), False)
            mWebShopPrice = If(Not SqlReader.IsDBNull(78), SqlReader.GetDecimal(78), 0)
            mArticleCategory1ID = If(Not SqlReader.IsDBNull(79), SqlReader.GetInt32(79), 0)
            mArticleCategory2ID = If(Not SqlReader.IsDBNull(80), SqlReader.GetInt32(80), 0)
            mArticleCategory3ID = If(Not SqlReader.IsDBNull(81), SqlReader.GetInt32(81), 0)
            mArticleCategory4ID = If(Not SqlReader.IsDBNull(82), SqlReader.GetInt32(82), 0)
            mArticleCategory5ID = If(Not SqlReader.IsDBNull(83), SqlReader.GetInt32(83), 0)
            mArticleCategory6ID = If(Not SqlReader.IsDBNull(84), SqlReader.GetInt32(84), 0)
            mArticleCategory7ID = If(Not SqlReader.IsDBNull(85), SqlReader.GetInt32(85), 0)
            mArticleCategory8ID = If(Not SqlReader.IsDBNull(86), SqlReader.GetInt32(86), 0)
            mArticleCategory9ID = If(Not SqlReader.IsDBNull(87), SqlReader.GetInt32(87), 0)
            mArticleCategory10ID = If(Not SqlReader.IsDBNull(88), SqlReader.GetInt32(88), 0)
            mArticleCategory11ID = If(Not SqlReader.IsDBNull(89), SqlReader.GetInt32(89), 0)
            mArticleCategory12ID = If(Not SqlReader.IsDBNull(90), SqlReader.GetInt32(90), 0)
            mArticleCategory13ID = If(Not SqlReader.IsDBNull(91), SqlReader.GetInt32(91), 0)
            mInfo1 = If(Not SqlReader.IsDBNull(92), SqlReader.GetString(92), String.Empty)
            mInfo2 = If(Not SqlReader.IsDBNull(93), SqlReader.GetString(93), String.Empty)
            mInfo3 = If(Not SqlReader.IsDBNull(94), SqlReader.GetString(94), String.Empty)
            mSplitComponent = If(Not SqlReader.IsDBNull(95), SqlReader.GetBoolean(95), False)
            mLimitOfferPrice = If(SqlReader.IsDBNull(96), Nothing, CType(SqlReader.GetInt32(96), LimitOfferPrice))
            mLoyaltyProgramId = If(SqlReader.IsDBNull(97), 0, SqlReader.GetInt32(97))
            mNonStockItem = If(SqlReader.IsDBNull(98), False, SqlReader.GetBoolean(98))
            mPurchaseLeadTime = If(SqlReader.IsDBNull(99), 0, SqlReader.GetInt32(99))
            mPrice1 = If(SqlReader.IsDBNull(100), 0, SqlReader.GetDecimal(100))
            mPrice2 = If(SqlReader.IsDBNull(101), 0, SqlReader.GetDecimal(101))
            mPrice3 = If(SqlReader.IsDBNull(102), 0, SqlReader.GetDecimal(102))
            mPrice4 = If(SqlReader.IsDBNull(103), 0, SqlReader.GetDecimal(103))
            mPrice5 = If(SqlReader.IsDBNull(104), 0, SqlReader.GetDecimal(104))
            mPrice6 = If(SqlReader.IsDBNull(105), 0, SqlReader.GetDecimal(105))
            mPrice7 = If(SqlReader.IsDBNull(106), 0, SqlReader.GetDecimal(106))
            mPrice8 = If(SqlReader.IsDBNull(107), 0, SqlReader.GetDecimal(107))
            mPrice9 = If(SqlReader.IsDBNull(108), 0, SqlReader.GetDecimal(108))
            mPrice10 = If(SqlReader.IsDBNull(109), 0, SqlReader.GetDecimal(109))
            ' Null loyalty card type and shipment type fall back to named enum members, Scan and
            ' NotSpecified, rather than to zero.
            mLoyaltyCardType = If(SqlReader.IsDBNull(110), LoyaltyCardTypeEnum.Scan, CType(SqlReader.GetInt32(110), LoyaltyCardTypeEnum))
            mShipmentType = If(SqlReader.IsDBNull(111), ArticleShipmentTypeEnum.NotSpecified, CType(SqlReader.GetInt32(111), ArticleShipmentTypeEnum))
            mShipmentAmount = If(SqlReader.IsDBNull(112), 0, SqlReader.GetDecimal(112))
            mLength = If(SqlReader.IsDBNull(113), 0, SqlReader.GetDecimal(113))
            mWidth = If(SqlReader.IsDBNull(114), 0, SqlReader.GetDecimal(114))
            mHeight = If(SqlReader.IsDBNull(115), 0, SqlReader.GetDecimal(115))
            mHideOnInvoice = If(SqlReader.IsDBNull(116), False, SqlReader.GetBoolean(116))
            mCoverageWarning = If(SqlReader.IsDBNull(117), 0, SqlReader.GetDecimal(117))
            mLocationId = If(SqlReader.IsDBNull(118), 0, SqlReader.GetInt32(118))
            ' datalength of a NULL picture is NULL, so this is True exactly when the picture
            ' column is not null. A zero-length picture yields 0, not NULL, and so still counts as
            ' existing.
            mImageExists = If(SqlReader.IsDBNull(119), False, True)

            ' Resets the stock fields for the newly loaded row.
            mStockChange = 0
            mStockFetched = False

            ' The reader is closed only on request, and before the related objects below are
            ' refreshed. A caller looping over a shared reader passes False here.
            If CloseReader Then SqlReader.Close()
            ' Change notifications are suppressed while the related objects and flags are reset,
            ' then turned back on and raised once at the end.
            SetRaisePropertyChanged(False)
            ' Only related objects that have already been created are updated here. Each one is
            ' re-pointed at the ID just read, so it cannot keep referring to the previous
            ' article's group, category, unit and so on. Objects still Nothing are left untouched.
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
            ' Collection-style children are refilled from this article rather than given an ID.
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
                ' Reloads only the numbers for this article that have no SizeColorID, which leaves
                ' out size/color-specific entries. mID was set from ordinal 0 above, so the filter
                ' uses the new article's ID.
                mEanNos.Fill("ArticleID=" & mID & " And SizeColorID Is null")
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
            If mImage IsNot Nothing Then
                ' Drops any cached image object. Together with mImageFetched False further down,
                ' this ensures no picture from an earlier row stays attached.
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
                ' When no nutrition row exists for this article the object is cleared, so values
                ' from a previously loaded article do not carry over. The Then branch is empty
                ' because a successful fetch needs no further work.
                If mNutritionFact.Fetch("Articleid=" & mID) Then
                Else
                    mNutritionFact.Clear()
                End If
            End If

            ' Clears the cached order-line references that belong to the previous article.
            mLastPurchaseOrderLine = Nothing
            mLastOrderLine = Nothing
            mNextPurchaseOrderLine = Nothing
            mLastStockOrderLine = Nothing
            mImageChanged = False
            mImageFetched = False
            ' Takes a copy of the web visibility exactly as loaded, separate from mVisibleOnWeb,
            ' which later property changes may alter.
            nVisibleOnWeb = mVisibleOnWeb
            nImageChanged = False
            ' This comes after all field and child updates. The object therefore finishes as
            ' Unchanged and not dirty, whatever those updates flagged along the way.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ' Removes the existing UseSizeColor entry from the rule set before validation runs on
            ' the freshly loaded values.
            mRules.Remove("UseSizeColor")
            ' Re-runs validation against the new field values, which are exposed through
            ' IDataErrorInfo.
            ValidateMe()
            ' For example, re-fetching article 42 into an object already holding 42 skips the
            ' call, while loading 57 into it raises OnIdChanged.
            If OldID <> mID Then OnIdChanged()
            SetRaisePropertyChanged(True)
            ' An empty property name is the INotifyPropertyChanged convention for "all properties
            ' changed", so bound views refresh every value in one notification.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' The reader is closed when no row remains, even if CloseReader was False. If the
            ' method opened the reader itself, its connection closes too.
            SqlReader.Close()
            Return False
        End If
    End Function
End Class
