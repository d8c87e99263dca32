' Copies one SqlDataReader row into the Article's backing fields, reading columns by ordinal from
' 0 to 124. Each nullable column falls back to a default: an empty string, zero, False, a fixed
' date literal or an enum member. Stock, available stock and average purchase price are derived
' from other columns or fields rather than copied straight across. The calling query must return
' its columns in exactly this order, because nothing here is looked up by name.
Imports PELLANOR
Imports System.Drawing
Imports System.ComponentModel

Partial Public Class Article
    Inherits ObjectBase
    Implements IDataErrorInfo, IActivePassive(Of ArticleStatusEnum), IDisposable

#Region "Class variables, properties and methods"


#Region "FillFromReader"


    ''' <summary>
    ''' The reader must already be positioned on a row, meaning Read has returned True. Column 0 has
    ''' no null fallback, so the ID must never be DBNull, or the CType to Integer throws. Adding or
    ''' reordering columns in the query shifts every ordinal after that point.
    ''' </summary>
    Protected Sub FillFromReader(ByVal SqlReader As System.Data.SqlClient.SqlDataReader)
        Me.mID = CType(SqlReader.Item(0), Integer)
        Me.mArticleNo = CType(IsNull(SqlReader.Item(1), String.Empty), String)
        Me.mName = CType(IsNull(SqlReader.Item(2), String.Empty), String)
        Me.mMainGroupID = CType(IsNull(SqlReader.Item(3), 0), Integer)
        Me.mSalesPrice = CType(IsNull(SqlReader.Item(4), 0), Decimal)
        Me.mPurchasePrice = CType(IsNull(SqlReader.Item(5), 0), Decimal)
        Me.mOfferPrice = CType(IsNull(SqlReader.Item(6), 0), Decimal)
        ' A null offer start or stop falls back to the same fixed date literal, which is also used
        ' for the last-update value.
        Me.mStartOfferPrice = CType(IsNull(SqlReader.Item(7), #1/1/2000#), Date)
        Me.mStopOfferPrice = CType(IsNull(SqlReader.Item(8), #1/1/2000#), Date)
        Me.mPackingCount = CType(IsNull(SqlReader.Item(9), 0), Integer)
        Me.mPurchaseCount = CType(IsNull(SqlReader.Item(10), 0), Decimal)
        Me.mSupplierID = CType(IsNull(SqlReader.Item(11), 0), Integer)
        Me.mSupplierArticleNo = CType(IsNull(SqlReader.Item(12), String.Empty), String)
        Me.mPostingGroupID = CType(IsNull(SqlReader.Item(13), 0), Integer)
        Me.mFreight = CType(IsNull(SqlReader.Item(14), 0), Decimal)
        ' Falls back to mPurchasePrice, which is set from column 5 above. This line must stay
        ' below that assignment; otherwise a null average would pick up the field's earlier value.
        Me.mAveragePurchasePrice = CType(IsNull(SqlReader.Item(15), Me.mPurchasePrice), Decimal)
        ' The stored integer is cast straight to SerialNumberType, so a null becomes the enum
        ' member whose value is 0.
        Me.mSerialNumbers = CType(IsNull(SqlReader.Item(16), 0), SerialNumberType)
        Me.mNobbNo = CType(IsNull(SqlReader.Item(17), String.Empty), String)
        Me.mProducerArticleNo = CType(IsNull(SqlReader.Item(18), String.Empty), String)
        ' Unlike the other flags, stock control defaults to True when the column is null.
        Me.mStockControl = CType(IsNull(SqlReader.Item(19), True), Boolean)
        Me.mUpdateOutPrice = CType(IsNull(SqlReader.Item(20), False), Boolean)
        Me.mDoNotAskForPrice = CType(IsNull(SqlReader.Item(21), False), Boolean)
        Me.mExtraArticleID = CType(IsNull(SqlReader.Item(22), 0), Integer)
        Me.mDescription = CType(IsNull(SqlReader.Item(23), String.Empty), String)
        Me.mWebStockLimit = CType(IsNull(SqlReader.Item(24), 0), Decimal)
        Me.mVisibleOnWeb = CType(IsNull(SqlReader.Item(25), False), Boolean)
        Me.mSellAsComponents = CType(IsNull(SqlReader.Item(26), False), Boolean)
        Me.mArticleGroup2ID = CType(IsNull(SqlReader.Item(27), 0), Integer)
        ' Defaults to the AsMainGroup member, but the field receives its Integer value rather than
        ' the enum itself.
        Me.mPickingListPrinterType = CType(IsNull(SqlReader.Item(28), ArticlePickingListPrinter.AsMainGroup), Integer)
        Me.mAlternativePrice = CType(IsNull(SqlReader.Item(29), 0), Decimal)
        Me.mNoDiscount = CType(IsNull(SqlReader.Item(30), False), Boolean)
        Me.mVatBase = CType(IsNull(SqlReader.Item(31), VatBase.SalesAmount), VatBase)
        Me.mLastUpdate = CType(IsNull(SqlReader.Item(32), #1/1/2000#), Date)
        ' Stored as the raw column object with no conversion, so a null row version stays a DBNull
        ' value.
        Me.mRowVersion = SqlReader.Item(33)
        Me.mSuggestedPrice = CType(IsNull(SqlReader.Item(34), 0), Decimal)
        Me.mShowOrderLineInfo = CType(IsNull(SqlReader.Item(35), False), Boolean)
        Me.mUseSizeColor = CType(IsNull(SqlReader.Item(36), False), Boolean)
        ' Stock is column 37 minus column 38, with each null counted as 0. For example, 50 and 8
        ' give 42, and 50 with a null column 38 gives 50.
        Me.mStock = CType(IsNull(SqlReader.Item(37), 0) - IsNull(SqlReader.Item(38), 0), Decimal)
        Me.mPurchaseOrderCount = CType(IsNull(SqlReader.Item(39), 0), Decimal)
        ' Column 47 feeds both the order count and the available-stock sum further down.
        Me.mOrderCount = CType(IsNull(SqlReader.Item(47), 0), Decimal)
        Me.mWeight = CType(IsNull(SqlReader.Item(41), 0), Decimal)
        Me.mCountFromScale = CType(IsNull(SqlReader.Item(42), False), Boolean)
        Me.mReplacementArticleID = CType(IsNull(SqlReader.Item(43), 0), Integer)
        Me.mAlternativePrice2 = CType(IsNull(SqlReader.Item(44), 0), Decimal)
        Me.mPrintLabels = CType(IsNull(SqlReader.Item(45), ArticleLabelPrint.None), ArticleLabelPrint)
        Me.mExcludeTurnover = IsNull(SqlReader.Item(46), False)
        ' Depends on mStock already being set. Available stock is stock minus column 47 plus
        ' column 40. For example, stock 42, column 47 = 12 and column 40 = 5 give 35.
        Me.mAvailableStock = CType(Me.mStock - IsNull(SqlReader.Item(47), 0) + IsNull(SqlReader.Item(40), 0), Decimal)
        ' From here to the typed reads, values are assigned without an explicit CType, so
        ' conversion of the IsNull result is left to each field's declared type.
        Me.mStatus = IsNull(SqlReader.Item(48), 0)
        Me.mArticleGroup3ID = IsNull(SqlReader.Item(49), 0)
        ' Coverage defaults to 100, not 0, when the column is null.
        Me.mCoverage = IsNull(SqlReader.Item(50), 100)
        Me.mAskCostPrice = IsNull(SqlReader.Item(51), False)
        Me.mAutoAlternatives = IsNull(SqlReader.Item(52), False)
        Me.mManufacturerID = IsNull(SqlReader.Item(53), 0)
        Me.mProductLineID = IsNull(SqlReader.Item(54), 0)
        Me.mDepartmentID = IsNull(SqlReader.Item(55), 0)
        Me.mProjectID = IsNull(SqlReader.Item(56), 0)
        Me.mAcObjectID = IsNull(SqlReader.Item(57), 0)
        Me.mCurrencyID = IsNull(SqlReader.Item(58), 0)
        Me.mCurrencyPurchasePrice = IsNull(SqlReader.Item(59), 0)
        Me.mStandardLocation = IsNull(SqlReader.Item(60), String.Empty)
        Me.mDutyPercentage = IsNull(SqlReader.Item(61), 0)
        Me.mUnitID = IsNull(SqlReader.Item(62), 0)
        Me.mExternalLink = IsNull(SqlReader.Item(63), String.Empty)
        Me.mFreightPercentage = IsNull(SqlReader.Item(64), 0)
        Me.mMinimumStock = IsNull(SqlReader.Item(65), 0)
        Me.mMaximumStock = IsNull(SqlReader.Item(66), 0)
        Me.mUsePrognosis = IsNull(SqlReader.Item(67), False)
        Me.mTareWeight = IsNull(SqlReader.Item(68), 0)
        Me.mExtraArticlePrice = IsNull(SqlReader.Item(69), String.Empty)
        Me.mDescriptionToInfo = IsNull(SqlReader.Item(70), False)
        Me.mListPurchasePrice = IsNull(SqlReader.Item(71), 0)
        Me.mName2 = IsNull(SqlReader.Item(72), String.Empty)
        ' From here on, each column is tested with IsDBNull and then read with a typed getter. A
        ' getter throws InvalidCastException if the column's SQL type does not match it, for
        ' example GetBoolean on a non-bit column.
        Me.mRecommended = If(SqlReader.IsDBNull(73), False, SqlReader.GetBoolean(73))
        Me.mFactor = If(SqlReader.IsDBNull(74), 0, SqlReader.GetDecimal(74))
        ' A null column gives the Fast member; otherwise the raw Int32 is stored without any range
        ' check against the enum.
        Me.mWebPurchaseType = If(SqlReader.IsDBNull(75), WebPurchaseType.Fast, SqlReader.GetInt32(75))
        Me.mWebArticleGroup1ID = If(SqlReader.IsDBNull(76), 0, SqlReader.GetInt32(76))
        Me.mWebArticleGroup2ID = If(SqlReader.IsDBNull(77), 0, SqlReader.GetInt32(77))
        Me.mWebArticleGroup3ID = If(SqlReader.IsDBNull(78), 0, SqlReader.GetInt32(78))
        Me.mPriceUnit = If(SqlReader.IsDBNull(79), String.Empty, SqlReader.GetString(79))
        ' The price unit amount defaults to 1, not 0, so a null column leaves a neutral
        ' multiplier.
        Me.mPriceUnitAmount = If(SqlReader.IsDBNull(80), 1, SqlReader.GetDecimal(80))
        Me.mVolume = If(SqlReader.IsDBNull(81), 0, SqlReader.GetDecimal(81))
        Me.mHideWebIfEmpty = If(SqlReader.IsDBNull(82), False, SqlReader.GetBoolean(82))
        Me.mWebShopPrice = If(SqlReader.IsDBNull(83), 0, SqlReader.GetDecimal(83))
        ' Thirteen category IDs come from consecutive columns 84 through 96, and each null becomes
        ' 0.
        Me.mArticleCategory1ID = If(SqlReader.IsDBNull(84), 0, SqlReader.GetInt32(84))
        Me.mArticleCategory2ID = If(SqlReader.IsDBNull(85), 0, SqlReader.GetInt32(85))
        Me.mArticleCategory3ID = If(SqlReader.IsDBNull(86), 0, SqlReader.GetInt32(86))
        Me.mArticleCategory4ID = If(SqlReader.IsDBNull(87), 0, SqlReader.GetInt32(87))
        Me.mArticleCategory5ID = If(SqlReader.IsDBNull(88), 0, SqlReader.GetInt32(88))
        Me.mArticleCategory6ID = If(SqlReader.IsDBNull(89), 0, SqlReader.GetInt32(89))
        Me.mArticleCategory7ID = If(SqlReader.IsDBNull(90), 0, SqlReader.GetInt32(90))
        Me.mArticleCategory8ID = If(SqlReader.IsDBNull(91), 0, SqlReader.GetInt32(91))
        Me.mArticleCategory9ID = If(SqlReader.IsDBNull(92), 0, SqlReader.GetInt32(92))
        Me.mArticleCategory10ID = If(SqlReader.IsDBNull(93), 0, SqlReader.GetInt32(93))
        Me.mArticleCategory11ID = If(SqlReader.IsDBNull(94), 0, SqlReader.GetInt32(94))
        Me.mArticleCategory12ID = If(SqlReader.IsDBNull(95), 0, SqlReader.GetInt32(95))
        Me.mArticleCategory13ID = If(SqlReader.IsDBNull(96), 0, SqlReader.GetInt32(96))
        Me.mInfo1 = If(SqlReader.IsDBNull(97), String.Empty, SqlReader.GetString(97))
        Me.mInfo2 = If(SqlReader.IsDBNull(98), String.Empty, SqlReader.GetString(98))
        Me.mInfo3 = If(SqlReader.IsDBNull(99), String.Empty, SqlReader.GetString(99))
        Me.mSplitComponent = If(SqlReader.IsDBNull(100), False, SqlReader.GetBoolean(100))
        ' A null column means LimitOfferPrice.None; otherwise the stored integer is taken as is.
        Me.mLimitOfferPrice = If(SqlReader.IsDBNull(101), LimitOfferPrice.None, SqlReader.GetInt32(101))
        Me.mLoyaltyProgramId = If(SqlReader.IsDBNull(102), 0, SqlReader.GetInt32(102))
        Me.mNonStockItem = If(SqlReader.IsDBNull(103), False, SqlReader.GetBoolean(103))
        Me.mPurchaseLeadTime = If(SqlReader.IsDBNull(104), 0, SqlReader.GetInt32(104))
        ' Ten price levels come from consecutive columns 105 through 114, and each null becomes 0.
        Me.mPrice1 = If(SqlReader.IsDBNull(105), 0, SqlReader.GetDecimal(105))
        Me.mPrice2 = If(SqlReader.IsDBNull(106), 0, SqlReader.GetDecimal(106))
        Me.mPrice3 = If(SqlReader.IsDBNull(107), 0, SqlReader.GetDecimal(107))
        Me.mPrice4 = If(SqlReader.IsDBNull(108), 0, SqlReader.GetDecimal(108))
        Me.mPrice5 = If(SqlReader.IsDBNull(109), 0, SqlReader.GetDecimal(109))
        Me.mPrice6 = If(SqlReader.IsDBNull(110), 0, SqlReader.GetDecimal(110))
        Me.mPrice7 = If(SqlReader.IsDBNull(111), 0, SqlReader.GetDecimal(111))
        Me.mPrice8 = If(SqlReader.IsDBNull(112), 0, SqlReader.GetDecimal(112))
        Me.mPrice9 = If(SqlReader.IsDBNull(113), 0, SqlReader.GetDecimal(113))
        Me.mPrice10 = If(SqlReader.IsDBNull(114), 0, SqlReader.GetDecimal(114))
        ' A null card type falls back to Scan, and a null shipment type on the next line falls
        ' back to NotSpecified.
        Me.mLoyaltyCardType = If(SqlReader.IsDBNull(115), LoyaltyCardTypeEnum.Scan, SqlReader.GetInt32(115))
        Me.mShipmentType = If(SqlReader.IsDBNull(116), ArticleShipmentTypeEnum.NotSpecified, SqlReader.GetInt32(116))
        Me.mShipmentAmount = If(SqlReader.IsDBNull(117), 0, SqlReader.GetDecimal(117))
        ' Length, width and height are read separately, and each null dimension becomes 0 on its
        ' own.
        Me.mLength = If(SqlReader.IsDBNull(118), 0, SqlReader.GetDecimal(118))
        Me.mWidth = If(SqlReader.IsDBNull(119), 0, SqlReader.GetDecimal(119))
        Me.mHeight = If(SqlReader.IsDBNull(120), 0, SqlReader.GetDecimal(120))
        Me.mHideOnInvoice = If(SqlReader.IsDBNull(121), False, SqlReader.GetBoolean(121))
        Me.mCoverageWarning = If(SqlReader.IsDBNull(122), 0, SqlReader.GetDecimal(122))
        Me.mLocationId = If(SqlReader.IsDBNull(123), 0, SqlReader.GetInt32(123))
        ' Only nullness is tested and the column's content is never read. Any non-null value, even
        ' an empty or zero one, marks the image as existing.
        Me.mImageExists = If(SqlReader.IsDBNull(124), False, True)
    End Sub

#End Region

#End Region
End Class
