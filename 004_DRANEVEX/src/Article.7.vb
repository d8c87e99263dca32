' Reads one row of the articles table into this object's fields and then brings its already-loaded
' related objects into line with the new row. FetchMe either builds and runs its own SELECT, using
' an optional WHERE filter, or reads the next row from a reader the caller passes in. Every field
' is taken by ordinal position, so the column list and the indexes read below must stay in the
' same order. After the fields are set, cached references are re-pointed or refilled, and
' per-record caches are dropped. The object is then marked unchanged, its rules are checked, and
' property-change notification is switched back on.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports MobilePayment

Partial Public Class Article
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo
    Implements PELLANOR.IActivePassive(Of ArticleStatusEnum)

    ''' <summary>
    ''' Returns True when a row was read and applied, and False when the reader has no more
    ''' rows. SqlReader is ByRef, so a reader created here goes back to the caller. The caller
    ''' can keep it open with CloseReader = False and call again to walk through further rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' A reader is built only when the caller passes none. A reader from the caller must
        ' return the same columns in the same order as the SELECT below, because every field
        ' is read by ordinal.
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand
            cmd = SqlCon.CreateCommand
            ' The position of each column here is its ordinal in the reads below. For example,
            ' SalesPrice is 4, RowVersion is 33, datalength(picture) is 119 and HSArticleNo is
            ' 120. Adding or moving a column shifts every later index.
            cmd.CommandText = "Select ArticleID, ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, " & _
                              "StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, " & _
                              "AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, " & _
                              "UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, " & _
                              "ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, VatBase, LastUpdate, RowVersion, " & _
                              "SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, " & _
                              "PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, " & _
                              "ManufacturerID, ProductLineID, DepartmentID, ProjectID, " & _
                              "AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, " & _
                              "FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, " & _
                              "ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, " & _
                              "Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, " & _
                              "PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, " & _
                              "ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, " & _
                              "ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, " & _
                              "ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, " & _
                              "Info1, Info2, Info3, " & _
                              "SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, " & _
                              "Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, " & _
                              "ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, " & _
                              "datalength(picture), HSArticleNo from articles"
            ' In VB, Nothing compares equal to "". A Nothing or empty filter therefore adds no
            ' WHERE clause, and the first row the table returns is loaded.
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            ' An already open connection is reused. Because of CloseConnection, closing this
            ' reader also closes SqlCon, whether or not it was open before.
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' When no row comes back, the fields stay as they were. Only the reader is closed
        ' before returning False.
        If SqlReader.Read = True Then
            ' The previous ID is kept so that OnIdChanged fires only when the record identity
            ' actually changes. Refetching ID 42 into an object already at 42 raises nothing,
            ' while loading 57 into it does.
            Dim OldID As Integer = mID
            mID = SqlReader(0)
            Me.mArticleNo = IsNull(SqlReader(1), String.Empty)
            Me.mName = IsNull(SqlReader(2), String.Empty)
            Me.mMainGroupID = IsNull(SqlReader(3), 0)
            Me.mSalesPrice = IsNull(SqlReader(4), 0)
            Me.mPurchasePrice = IsNull(SqlReader(5), 0)
            Me.mOfferPrice = IsNull(SqlReader(6), 0)
            ' Both offer dates fall back to 1 January 2000 when the column is NULL, rather
            ' than staying unset.
            Me.mStartOfferPrice = IsNull(SqlReader(7), New Date(2000, 1, 1))
            Me.mStopOfferPrice = IsNull(SqlReader(8), New Date(2000, 1, 1))
            Me.mPackingCount = IsNull(SqlReader(9), 0)
            Me.mPurchaseCount = IsNull(SqlReader(10), 0)
            Me.mSupplierID = IsNull(SqlReader(11), 0)
            Me.mSupplierArticleNo = IsNull(SqlReader(12), String.Empty)
            Me.mPostingGroupID = IsNull(SqlReader(13), 0)
            Me.mFreight = IsNull(SqlReader(14), 0)
            Me.mAveragePurchasePrice = IsNull(SqlReader(15), Me.mPurchasePrice)
            Me.mSerialNumbers = IsNull(SqlReader(16), 0)
            Me.mNobbNo = IsNull(SqlReader(17), String.Empty)
            Me.mProducerArticleNo = IsNull(SqlReader(18), String.Empty)
            ' StockControl defaults to True when the column is NULL, unlike the other flags
            ' here, which default to False.
            Me.mStockControl = IsNull(SqlReader(19), True)
            Me.mUpdateOutPrice = IsNull(SqlReader(20), False)
            Me.mDoNotAskForPrice = IsNull(SqlReader(21), False)
            Me.mExtraArticleID = IsNull(SqlReader(22), 0)
            Me.mDescription = IsNull(SqlReader(23), String.Empty)
            Me.mWebStockLimit = IsNull(SqlReader(24), 0)
            Me.mVisibleOnWeb = IsNull(SqlReader(25), False)
            Me.mSellAsComponents = IsNull(SqlReader(26), False)
            Me.mArticleGroup2ID = IsNull(SqlReader(27), 0)
            Me.mPickingListPrinterType = IsNull(SqlReader(28), ArticlePickingListPrinter.AsMainGroup)
            Me.mAlternativePrice = IsNull(SqlReader(29), 0)
            Me.mNoDiscount = IsNull(SqlReader(30), False)
            Me.mVatBase = IsNull(SqlReader(31), VatBase.SalesAmount)
            Me.mLastUpdate = IsNull(SqlReader(32), New Date(2000, 1, 1))
            Me.mRowVersion = SqlReader(33)
            Me.mSuggestedPrice = IsNull(SqlReader(34), 0)
            Me.mShowOrderLineInfo = IsNull(SqlReader(35), False)
            Me.mUseSizeColor = IsNull(SqlReader(36), False)
            Me.mWeight = IsNull(SqlReader(37), 0)
            Me.mCountFromScale = IsNull(SqlReader(38), False)
            Me.mReplacementArticleID = IsNull(SqlReader(39), 0)
            Me.mAlternativePrice2 = IsNull(SqlReader(40), 0)
            Me.mPrintLabels = IsNull(SqlReader(41), ArticleLabelPrint.None)
            Me.mExcludeTurnover = IsNull(SqlReader(42), False)
            Me.mStatus = IsNull(SqlReader(43), 0)
            Me.mArticleGroup3ID = IsNull(SqlReader(44), 0)
            ' Coverage falls back to 100 when the column is NULL, not to 0.
            Me.mCoverage = IsNull(SqlReader(45), 100)
            Me.mAskCostPrice = IsNull(SqlReader(46), False)
            Me.mAutoAlternatives = IsNull(SqlReader(47), False)
            Me.mManufacturerID = IsNull(SqlReader(48), 0)
            Me.mProductLineID = IsNull(SqlReader(49), 0)
            Me.mDepartmentID = IsNull(SqlReader(50), 0)
            Me.mProjectID = IsNull(SqlReader(51), 0)
            Me.mAcObjectID = IsNull(SqlReader(52), 0)
            Me.mCurrencyID = IsNull(SqlReader(53), 0)
            Me.mCurrencyPurchasePrice = IsNull(SqlReader(54), 0)
            Me.mStandardLocation = IsNull(SqlReader(55), String.Empty)
            Me.mDutyPercentage = IsNull(SqlReader(56), 0)
            Me.mUnitID = IsNull(SqlReader(57), 0)
            Me.mExternalLink = IsNull(SqlReader(58), String.Empty)
            Me.mFreightPercentage = IsNull(SqlReader(59), 0)
            Me.mMinimumStock = IsNull(SqlReader(60), 0)
            Me.mMaximumStock = IsNull(SqlReader(61), 0)
            Me.mUsePrognosis = IsNull(SqlReader(62), False)
            Me.mTareWeight = IsNull(SqlReader(63), 0)
            Me.mExtraArticlePrice = IsNull(SqlReader(64), String.Empty)
            Me.mDescriptionToInfo = Isnull(SqlReader(65), False)
            Me.mListPurchasePrice = IsNull(SqlReader(66), 0)
            Me.mName2 = IsNull(SqlReader(67), String.Empty)
            ' From here on the reads use typed getters guarded by IsDBNull. A getter throws
            ' InvalidCastException if the SQL column type doesn't match, for example GetInt32
            ' on a bigint column.
            Me.mRecommended = If(SqlReader.IsDBNull(68), False, SqlReader.GetBoolean(68))
            Me.mFactor = If(SqlReader.IsDBNull(69), 0, SqlReader.GetDecimal(69))
            Me.mWebPurchaseType = If(SqlReader.IsDBNull(70), 0, SqlReader.GetInt32(70))
            Me.mWebArticleGroup1ID = If(SqlReader.IsDBNull(71), 0, SqlReader.GetInt32(71))
            Me.mWebArticleGroup2ID = If(SqlReader.IsDBNull(72), 0, SqlReader.GetInt32(72))
            Me.mWebArticleGroup3ID = If(SqlReader.IsDBNull(73), 0, SqlReader.GetInt32(73))
            Me.mPriceUnit = If(SqlReader.IsDBNull(74), String.Empty, SqlReader.GetString(74))
            ' PriceUnitAmount falls back to 1, not 0, when the column is NULL.
            Me.mPriceUnitAmount = If(SqlReader.IsDBNull(75), 1, SqlReader.GetDecimal(75))
            Me.mVolume = If(SqlReader.IsDBNull(76), 0, SqlReader.GetDecimal(76))
            Me.mHideWebIfEmpty = If(SqlReader.IsDBNull(77), False, SqlReader.GetBoolean(77))
            Me.mWebShopPrice = If(SqlReader.IsDBNull(78), 0, SqlReader.GetDecimal(78))
            Me.mArticleCategory1ID = If(SqlReader.IsDBNull(79), 0, SqlReader.GetInt32(79))
            Me.mArticleCategory2ID = If(SqlReader.IsDBNull(80), 0, SqlReader.GetInt32(80))
            Me.mArticleCategory3ID = If(SqlReader.IsDBNull(81), 0, SqlReader.GetInt32(81))
            Me.mArticleCategory4ID = If(SqlReader.IsDBNull(82), 0, SqlReader.GetInt32(82))
            Me.mArticleCategory5ID = If(SqlReader.IsDBNull(83), 0, SqlReader.GetInt32(83))
            Me.mArticleCategory6ID = If(SqlReader.IsDBNull(84), 0, SqlReader.GetInt32(84))
            Me.mArticleCategory7ID = If(SqlReader.IsDBNull(85), 0, SqlReader.GetInt32(85))
            Me.mArticleCategory8ID = If(SqlReader.IsDBNull(86), 0, SqlReader.GetInt32(86))
            Me.mArticleCategory9ID = If(SqlReader.IsDBNull(87), 0, SqlReader.GetInt32(87))
            Me.mArticleCategory10ID = If(SqlReader.IsDBNull(88), 0, SqlReader.GetInt32(88))
            Me.mArticleCategory11ID = If(SqlReader.IsDBNull(89), 0, SqlReader.GetInt32(89))
            Me.mArticleCategory12ID = If(SqlReader.IsDBNull(90), 0, SqlReader.GetInt32(90))
            Me.mArticleCategory13ID = If(SqlReader.IsDBNull(91), 0, SqlReader.GetInt32(91))
            Me.mInfo1 = If(SqlReader.IsDBNull(92), String.Empty, SqlReader.GetString(92))
            Me.mInfo2 = If(SqlReader.IsDBNull(93), String.Empty, SqlReader.GetString(93))
            Me.mInfo3 = If(SqlReader.IsDBNull(94), String.Empty, SqlReader.GetString(94))
            Me.mSplitComponent = If(SqlReader.IsDBNull(95), False, SqlReader.GetBoolean(95))

            ' LimitOfferPrice is read as an Int32 from column 96. Changing the column type
            ' would need a different getter here.
            If SqlReader.IsDBNull(96) Then
                Me.mLimitOfferPrice = 0
            Else
                Me.mLimitOfferPrice = SqlReader.GetInt32(96)
            End If

            If SqlReader.IsDBNull(97) Then
                Me.mLoyaltyProgramId = 0
            Else
                Me.mLoyaltyProgramId = SqlReader.GetInt32(97)
            End If

            If SqlReader.IsDBNull(98) Then
                Me.mNonStockItem = False
            Else
                Me.mNonStockItem = SqlReader.GetBoolean(98)
            End If

            If SqlReader.IsDBNull(99) Then
                Me.mPurchaseLeadTime = 0
            Else
                Me.mPurchaseLeadTime = SqlReader.GetInt32(99)
            End If

            ' Price1 through Price10 come from consecutive ordinals 100 to 109, and each is 0
            ' when its column is NULL.
            If SqlReader.IsDBNull(100) Then
                Me.mPrice1 = 0
            Else
                Me.mPrice1 = SqlReader.GetDecimal(100)
            End If

            If SqlReader.IsDBNull(101) Then
                Me.mPrice2 = 0
            Else
                Me.mPrice2 = SqlReader.GetDecimal(101)
            End If

            If SqlReader.IsDBNull(102) Then
                Me.mPrice3 = 0
            Else
                Me.mPrice3 = SqlReader.GetDecimal(102)
            End If

            If SqlReader.IsDBNull(103) Then
                Me.mPrice4 = 0
            Else
                Me.mPrice4 = SqlReader.GetDecimal(103)
            End If

            If SqlReader.IsDBNull(104) Then
                Me.mPrice5 = 0
            Else
                Me.mPrice5 = SqlReader.GetDecimal(104)
            End If

            If SqlReader.IsDBNull(105) Then
                Me.mPrice6 = 0
            Else
                Me.mPrice6 = SqlReader.GetDecimal(105)
            End If

            If SqlReader.IsDBNull(106) Then
                Me.mPrice7 = 0
            Else
                Me.mPrice7 = SqlReader.GetDecimal(106)
            End If

            If SqlReader.IsDBNull(107) Then
                Me.mPrice8 = 0
            Else
                Me.mPrice8 = SqlReader.GetDecimal(107)
            End If

            If SqlReader.IsDBNull(108) Then
                Me.mPrice9 = 0
            Else
                Me.mPrice9 = SqlReader.GetDecimal(108)
            End If

            If SqlReader.IsDBNull(109) Then
                Me.mPrice10 = 0
            Else
                Me.mPrice10 = SqlReader.GetDecimal(109)
            End If

            ' A NULL loyalty card type becomes Scan. A stored integer is assigned directly to
            ' the enum field, even if no named member matches it.
            If SqlReader.IsDBNull(110) Then
                Me.mLoyaltyCardType = LoyaltyCardTypeEnum.Scan
            Else
                Me.mLoyaltyCardType = SqlReader.GetInt32(110)
            End If

            If SqlReader.IsDBNull(111) Then
                Me.mShipmentType = ArticleShipmentTypeEnum.NotSpecified
            Else
                Me.mShipmentType = SqlReader.GetInt32(111)
            End If

            If SqlReader.IsDBNull(112) Then
                Me.mShipmentAmount = 0
            Else
                Me.mShipmentAmount = SqlReader.GetDecimal(112)
            End If

            ' Length, width and height are each 0 when their column is NULL.
            If SqlReader.IsDBNull(113) Then
                Me.mLength = 0
            Else
                Me.mLength = SqlReader.GetDecimal(113)
            End If

            If SqlReader.IsDBNull(114) Then
                Me.mWidth = 0
            Else
                Me.mWidth = SqlReader.GetDecimal(114)
            End If

            If SqlReader.IsDBNull(115) Then
                Me.mHeight = 0
            Else
                Me.mHeight = SqlReader.GetDecimal(115)
            End If

            If SqlReader.IsDBNull(116) Then
                Me.mHideOnInvoice = False
            Else
                Me.mHideOnInvoice = SqlReader.GetBoolean(116)
            End If

            If SqlReader.IsDBNull(117) Then
                Me.mCoverageWarning = 0
            Else
                Me.mCoverageWarning = SqlReader.GetDecimal(117)
            End If

            If SqlReader.IsDBNull(118) Then
                Me.mLocationId = 0
            Else
                Me.mLocationId = SqlReader.GetInt32(118)
            End If

            ' Column 119 is DATALENGTH of the picture, which SQL Server returns as NULL only
            ' when the picture itself is NULL. A stored picture of any size, including 0
            ' bytes, sets mImageExists to True. The image bytes are not loaded here.
            If SqlReader.IsDBNull(119) Then
                Me.mImageExists = False
            Else
                Me.mImageExists = True
            End If

            If SqlReader.IsDBNull(120) Then
                Me.mHSArticleNo = String.Empty
            Else
                Me.mHSArticleNo = SqlReader.GetString(120)
            End If

            ' A pending stock change and the stock-fetched flag are reset, so stock figures
            ' from a previously loaded record are not carried over.
            mStockChange = 0
            mStockFetched = False

            ' The reader is closed only on request. Because of CloseConnection, closing it
            ' also closes SqlCon when this method opened it.
            If CloseReader = True Then
                SqlReader.Close()
            End If

            ' Notifications are switched off while references are re-pointed and collections
            ' refilled. They are switched back on once, near the end, followed by a single
            ' OnPropertyChange call.
            SetRaisePropertyChanged(False)

            'Refresh references
            If mWebArticleGroup1 IsNot Nothing Then
                ' Only references that were already created are updated. A reference still
                ' Nothing stays Nothing here. The web groups, categories and unit get the IDs
                ' just read, so they point at this record's rows.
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
            ' Components, alternatives, size/colors, additions and images are refilled from
            ' this article whenever they were already loaded. This happens after mID is set,
            ' so they load for the new record.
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
                ' This reads only the EAN numbers for this article that have no SizeColorID,
                ' meaning numbers that belong to the article itself rather than to a
                ' size/color variant.
                mEanNos.Fill("ArticleID=" & Me.mID & " And SizeColorID Is null")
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
                ' When no nutrition row exists for this article, the object is cleared, so
                ' values from the previously loaded article do not remain.
                If mNutritionFact.Fetch("Articleid=" & mID.ToString) = False Then
                    mNutritionFact.Clear()
                End If
            End If

            ' Cached order-line references are dropped, so lines found for an earlier record
            ' are not reused for this one.
            mLastPurchaseOrderLine = Nothing
            mLastOrderLine = Nothing
            mNextPurchaseOrderLine = Nothing
            mLastStockOrderLine = Nothing
            mImageChanged = False
            mImageFetched = False
            ' nVisibleOnWeb is set to the VisibleOnWeb value just loaded.
            nVisibleOnWeb = mVisibleOnWeb
            nImageChanged = False

            ' The object is marked unchanged only after every field and reference has been
            ' set. Otherwise the loaded values would count as edits.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.IsUnchanged)
            SetIsChanged(False)

            ' The UseSizeColor entry is removed from the rules before ValidateMe runs.
            ' Validation then works on the freshly loaded record without that entry from an
            ' earlier record.
            mRules.Remove("UseSizeColor")
            Me.ValidateMe()

            If OldID <> mID Then
                OnIdChanged()
            End If
            ' Notifications are turned back on, and OnPropertyChange is then called with an
            ' empty name once for the whole reload, rather than once per field.
            SetRaisePropertyChanged(True)
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' This path closes the reader even when CloseReader is False. A caller walking
            ' rows with a kept-open reader therefore gets it closed when the last row has been
            ' read.
            SqlReader.Close()
            Return False
        End If
    End Function
End Class
