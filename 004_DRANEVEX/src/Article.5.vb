' Copies one product row, read by column position, into the fields of an Article. The caller's
' SELECT must return the columns in exactly the order read here. Most fields fall back to a
' default when the column is null. Stock and available stock are computed from several columns.
' The earlier columns go through the IsNull helper and the later ones through SqlDataReader's
' typed getters, which require the database type to match exactly.
Imports PELLANOR
Imports System.Data.SqlClient

Partial Public Class Article
  Inherits ObjectBase
  Implements System.ComponentModel.IDataErrorInfo, IActivePassive(Of ArticleStatusEnum), IDisposable

  ''' <summary>
  ''' Expects SqlReader to be already positioned on a row, and reads up to column 125. Ordinals are
  ''' fixed, so adding or reordering a column in the query shifts every value after it.
  ''' </summary>
  Protected Sub FillFromReader(SqlReader As SqlDataReader)
    ' No default is given for the ID or for the row version at column 33, so the query must always
    ' return a value in both columns.
    mID = SqlReader(0)
    mArticleNo = IsNull(SqlReader(1), String.Empty)
    mName = IsNull(SqlReader(2), String.Empty)
    mMainGroupID = IsNull(SqlReader(3), 0)
    mSalesPrice = IsNull(SqlReader(4), 0)
    mPurchasePrice = IsNull(SqlReader(5), 0)
    mOfferPrice = IsNull(SqlReader(6), 0)
    ' A null offer start or stop becomes the fixed date 1970-01-01 rather than Nothing, so date
    ' comparisons still work on it.
    mStartOfferPrice = IsNull(SqlReader(7), CDate("1970-01-01"))
    mStopOfferPrice = IsNull(SqlReader(8), CDate("1970-01-01"))
    mPackingCount = IsNull(SqlReader(9), 0)
    mPurchaseCount = IsNull(SqlReader(10), 0)
    mSupplierID = IsNull(SqlReader(11), 0)
    mSupplierArticleNo = IsNull(SqlReader(12), String.Empty)
    mPostingGroupID = IsNull(SqlReader(13), 0)
    mFreight = IsNull(SqlReader(14), 0)
    ' The fallback is the purchase price read just above, so that assignment must stay before this
    ' one. For example, a null average with a purchase price of 40 gives an average of 40.
    mAveragePurchasePrice = IsNull(SqlReader(15), mPurchasePrice)
    mSerialNumbers = IsNull(SqlReader(16), SerialNumberType.None)
    mNobbNo = IsNull(SqlReader(17), String.Empty)
    mProducerArticleNo = IsNull(SqlReader(18), String.Empty)
    mStockControl = IsNull(SqlReader(19), True)
    mUpdateOutPrice = IsNull(SqlReader(20), False)
    mDoNotAskForPrice = IsNull(SqlReader(21), False)
    mExtraArticleID = IsNull(SqlReader(22), 0)
    mDescription = IsNull(SqlReader(23), String.Empty)
    mWebStockLimit = IsNull(SqlReader(24), 0)
    mVisibleOnWeb = IsNull(SqlReader(25), False)
    mSellAsComponents = IsNull(SqlReader(26), False)
    mArticleGroup2ID = IsNull(SqlReader(27), 0)
    mPickingListPrinterType = IsNull(SqlReader(28), ArticlePickingListPrinter.AsMainGroup)
    mAlternativePrice = IsNull(SqlReader(29), 0)
    mNoDiscount = IsNull(SqlReader(30), False)
    mVatBase = IsNull(SqlReader(31), VatBase.SalesAmount)
    mLastUpdate = IsNull(SqlReader(32), CDate("1970-01-01"))
    mRowVersion = SqlReader(33)
    mSuggestedPrice = IsNull(SqlReader(34), 0)
    mShowOrderLineInfo = IsNull(SqlReader(35), 0)
    mUseSizeColor = IsNull(SqlReader(36), False)
    ' For example, with 20 in column 37 and 3 in column 38, mStock is 17.
    mStock = IsNull(SqlReader(37), 0) - IsNull(SqlReader(38), 0)   'mStock indeholder TotalStock minus fastreserveret
    mPurchaseOrderCount = IsNull(SqlReader(39), 0)
    ' The order count comes from column 47, out of sequence. Column 40 is not stored in a field of
    ' its own and is used only in the available-stock sum further down.
    mOrderCount = IsNull(SqlReader(47), 0)
    mWeight = IsNull(SqlReader(41), 0)
    mCountFromScale = IsNull(SqlReader(42), False)
    mReplacementArticleID = IsNull(SqlReader(43), 0)
    mAlternativePrice2 = IsNull(SqlReader(44), 0)
    mPrintLabels = IsNull(SqlReader(45), ArticleLabelPrint.None)
    mExcludeTurnover = IsNull(SqlReader(46), False)
    ' Depends on mStock being set first. Continuing the example, with stock 17, 5 in column 47 and
    ' 2 in column 40, the available stock is 17 - 5 + 2 = 14.
    mAvailableStock = mStock - IsNull(SqlReader(47), 0) + IsNull(SqlReader(40), 0)  'AvailableStock indeholder Stock minus OrderCount plus ReservedFromPurchases
    mStatus = IsNull(SqlReader(48), ArticleStatusEnum.Active)
    mArticleGroup3ID = IsNull(SqlReader(49), 0)
    ' A null coverage becomes 100, not 0.
    mCoverage = IsNull(SqlReader(50), 100)
    mAskCostPrice = IsNull(SqlReader(51), False)
    mAutoAlternatives = IsNull(SqlReader(52), False)
    mManufacturerID = IsNull(SqlReader(53), 0)
    mProductLineID = IsNull(SqlReader(54), 0)
    mDepartmentID = IsNull(SqlReader(55), 0)
    mProjectID = IsNull(SqlReader(56), 0)
    mAcObjectID = IsNull(SqlReader(57), 0)
    mCurrencyID = IsNull(SqlReader(58), 0)
    mCurrencyPurchasePrice = IsNull(SqlReader(59), 0)
    mStandardLocation = IsNull(SqlReader(60), String.Empty)
    mDutyPercentage = IsNull(SqlReader(61), 0)
    mUnitID = IsNull(SqlReader(62), 0)
    mExternalLink = IsNull(SqlReader(63), String.Empty)
    mFreightPercentage = IsNull(SqlReader(64), 0)
    mMinimumStock = IsNull(SqlReader(65), 0)
    mMaximumStock = IsNull(SqlReader(66), 0)
    mUsePrognosis = IsNull(SqlReader(67), False)
    mTareWeight = IsNull(SqlReader(68), 0)
    mExtraArticlePrice = IsNull(SqlReader(69), String.Empty)
    mDescriptionToInfo = IsNull(SqlReader(70), 0)
    mListPurchasePrice = IsNull(SqlReader(71), 0)
    mName2 = IsNull(SqlReader(72), String.Empty)
    ' From here on, each column is checked with IsDBNull and read with a typed getter. A getter
    ' throws InvalidCastException if the column's SQL type differs, for example a bigint column
    ' read by GetInt32.
    mRecommended = If(SqlReader.IsDBNull(73), False, SqlReader.GetBoolean(73))
    ' The factor and the price-unit amount default to 1 rather than 0 when null.
    mFactor = If(SqlReader.IsDBNull(74), 1, SqlReader.GetDecimal(74))
    mWebPurchaseType = If(SqlReader.IsDBNull(75), 0, SqlReader.GetInt32(75))
    mWebArticleGroup1ID = If(SqlReader.IsDBNull(76), 0, SqlReader.GetInt32(76))
    mWebArticleGroup2ID = If(SqlReader.IsDBNull(77), 0, SqlReader.GetInt32(77))
    mWebArticleGroup3ID = If(SqlReader.IsDBNull(78), 0, SqlReader.GetInt32(78))
    mPriceUnit = If(SqlReader.IsDBNull(79), String.Empty, SqlReader.GetString(79))
    mPriceUnitAmount = If(SqlReader.IsDBNull(80), 1, SqlReader.GetDecimal(80))
    mVolume = If(SqlReader.IsDBNull(81), 0, SqlReader.GetDecimal(81))
    mHideWebIfEmpty = If(SqlReader.IsDBNull(82), False, SqlReader.GetBoolean(82))
    mWebShopPrice = If(SqlReader.IsDBNull(83), 0, SqlReader.GetDecimal(83))
    ' Columns 84 through 96 hold thirteen category IDs, each set to 0 when null.
    mArticleCategory1ID = If(SqlReader.IsDBNull(84), 0, SqlReader.GetInt32(84))
    mArticleCategory2ID = If(SqlReader.IsDBNull(85), 0, SqlReader.GetInt32(85))
    mArticleCategory3ID = If(SqlReader.IsDBNull(86), 0, SqlReader.GetInt32(86))
    mArticleCategory4ID = If(SqlReader.IsDBNull(87), 0, SqlReader.GetInt32(87))
    mArticleCategory5ID = If(SqlReader.IsDBNull(88), 0, SqlReader.GetInt32(88))
    mArticleCategory6ID = If(SqlReader.IsDBNull(89), 0, SqlReader.GetInt32(89))
    mArticleCategory7ID = If(SqlReader.IsDBNull(90), 0, SqlReader.GetInt32(90))
    mArticleCategory8ID = If(SqlReader.IsDBNull(91), 0, SqlReader.GetInt32(91))
    mArticleCategory9ID = If(SqlReader.IsDBNull(92), 0, SqlReader.GetInt32(92))
    mArticleCategory10ID = If(SqlReader.IsDBNull(93), 0, SqlReader.GetInt32(93))
    mArticleCategory11ID = If(SqlReader.IsDBNull(94), 0, SqlReader.GetInt32(94))
    mArticleCategory12ID = If(SqlReader.IsDBNull(95), 0, SqlReader.GetInt32(95))
    mArticleCategory13ID = If(SqlReader.IsDBNull(96), 0, SqlReader.GetInt32(96))
    mInfo1 = If(SqlReader.IsDBNull(97), String.Empty, SqlReader.GetString(97))
    mInfo2 = If(SqlReader.IsDBNull(98), String.Empty, SqlReader.GetString(98))
    mInfo3 = If(SqlReader.IsDBNull(99), String.Empty, SqlReader.GetString(99))
    mSplitComponent = If(SqlReader.IsDBNull(100), False, SqlReader.GetBoolean(100))
    ' The enum fields here receive the raw integer from the column, so any value stored in the
    ' database is kept, even one with no matching enum member.
    mLimitOfferPrice = If(SqlReader.IsDBNull(101), 0, SqlReader.GetInt32(101))
    mLoyaltyProgramId = If(SqlReader.IsDBNull(102), 0, SqlReader.GetInt32(102))
    mNonStockItem = If(SqlReader.IsDBNull(103), False, SqlReader.GetBoolean(103))
    mPurchaseLeadTime = If(SqlReader.IsDBNull(104), 0, SqlReader.GetInt32(104))
    ' Columns 105 through 114 hold ten numbered prices, each set to 0 when null.
    mPrice1 = If(SqlReader.IsDBNull(105), 0, SqlReader.GetDecimal(105))
    mPrice2 = If(SqlReader.IsDBNull(106), 0, SqlReader.GetDecimal(106))
    mPrice3 = If(SqlReader.IsDBNull(107), 0, SqlReader.GetDecimal(107))
    mPrice4 = If(SqlReader.IsDBNull(108), 0, SqlReader.GetDecimal(108))
    mPrice5 = If(SqlReader.IsDBNull(109), 0, SqlReader.GetDecimal(109))
    mPrice6 = If(SqlReader.IsDBNull(110), 0, SqlReader.GetDecimal(110))
    mPrice7 = If(SqlReader.IsDBNull(111), 0, SqlReader.GetDecimal(111))
    mPrice8 = If(SqlReader.IsDBNull(112), 0, SqlReader.GetDecimal(112))
    mPrice9 = If(SqlReader.IsDBNull(113), 0, SqlReader.GetDecimal(113))
    mPrice10 = If(SqlReader.IsDBNull(114), 0, SqlReader.GetDecimal(114))
    mLoyaltyCardType = If(SqlReader.IsDBNull(115), LoyaltyCardTypeEnum.Scan, SqlReader.GetInt32(115))
    mShipmentType = If(SqlReader.IsDBNull(116), ArticleShipmentTypeEnum.NotSpecified, SqlReader.GetInt32(116))
    mShipmentAmount = If(SqlReader.IsDBNull(117), 0, SqlReader.GetDecimal(117))
    mLength = If(SqlReader.IsDBNull(118), 0, SqlReader.GetDecimal(118))
    mWidth = If(SqlReader.IsDBNull(119), 0, SqlReader.GetDecimal(119))
    mHeight = If(SqlReader.IsDBNull(120), 0, SqlReader.GetDecimal(120))
    mHideOnInvoice = If(SqlReader.IsDBNull(121), False, SqlReader.GetBoolean(121))
    mCoverageWarning = If(SqlReader.IsDBNull(122), 0, SqlReader.GetDecimal(122))
    mLocationId = If(SqlReader.IsDBNull(123), 0, SqlReader.GetInt32(123))
    ' Only whether the column is null is tested. Any non-null value sets True, and the column's
    ' content is never read.
    mImageExists = If(SqlReader.IsDBNull(124), False, True)
    ' This is the only column read with a typed getter and no null check. GetString throws if the
    ' value is null, so the query must always supply a string here.
    mHSArticleNo = SqlReader.GetString(125)
  End Sub


End Class
