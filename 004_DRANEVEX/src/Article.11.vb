' The Article class loads, copies and edits a single article record. Its constructors load the
' record by ID or article number through FetchMe, fill it from an open SqlDataReader, or copy
' another Article field by field. Its properties expose prices, linked lookup objects and the
' barcode list, and raise change notifications through ChangeProperty and OnPropertyChange. The
' VAT-inclusive sales price is computed from the stored net price through PostingGroup. Linked
' objects are fetched from Cache on first access and subscribed to IdChanged, so they stay unset
' until a getter is read.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.Drawing

<ALTALIOClass("ArticleNo,Name,PurchasePrice,SalesPrice,MainGroup.Name", "Name", "Vare", "Varer")>
Partial Public Class Article
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IActivePassive(Of ArticleStatusEnum)
    Implements IDisposable

#Region "CONSTRUCTOR AND DESTRUCTOR"
    Public Sub New()
        MyBase.New()
        ' The key column name is set before Init, as in every constructor of this class.
        mSqlId = "ArticleID"
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        MyBase.New()

        mSqlId = "ArticleID"
        Dim s As SqlDataReader
        ' OrElse short-circuits, so an ID of 0 never reaches FetchMe and goes straight to Init.
        ' Init also runs when FetchMe reports no matching row.
        If ID = 0 OrElse Not FetchMe(s, "ArticleID=" & ID, True) Then Init()
    End Sub

    Public Sub New(ByVal ArticleNo As String)
        MyBase.New()

        mSqlId = "ArticleID"
        Dim s As SqlDataReader
        ' Single quotes are doubled to keep the value inside the SQL literal, so O'Brien becomes
        ' 'O''Brien'. Exit Sub on a successful fetch means Init runs only for an empty number or
        ' one with no match.
        If ArticleNo <> String.Empty AndAlso FetchMe(s, "ArticleNo='" & ArticleNo.Replace("'", "''") & "'", True) Then Exit Sub
        Init()
    End Sub
    ''' <summary>
    ''' There is no explicit MyBase.New here, so the base class's parameterless constructor runs
    ''' implicitly. The reader row is marked as already carrying stock and is flagged valid without
    ''' calling Init or ValidateMe.
    ''' </summary>
    Protected Sub New(FromSqlReader As SqlDataReader)

        FillFromReader(FromSqlReader)
        mStockFetched = True
        ' nVisibleOnWeb is copied from the freshly loaded mVisibleOnWeb, so both start equal.
        nVisibleOnWeb = mVisibleOnWeb
        mSqlId = "ArticleID"
        mError = String.Empty
        mIsValid = True
    End Sub

    ''' <summary>
    ''' Only the stored fields are copied. The lazily loaded objects (MainGroup, the other groups,
    ''' Manufacturer, ProductLine, EanNos) and mNewArticleNo are not copied, so the copy rebuilds
    ''' them from the cache or database on first read.
    ''' </summary>
    Public Sub New(original As Article)
        MyBase.New()
        mSqlId = "ArticleID"
        mError = String.Empty
        mIsValid = True
        mID = original.mID
        mArticleNo = original.mArticleNo
        mName = original.mName
        mMainGroupID = original.mMainGroupID
        mSalesPrice = original.mSalesPrice
        mPurchasePrice = original.mPurchasePrice
        mOfferPrice = original.mOfferPrice
        mStartOfferPrice = original.mStartOfferPrice
        mStopOfferPrice = original.mStopOfferPrice
        mPackingCount = original.mPackingCount
        mPurchaseCount = original.mPurchaseCount
        mSupplierID = original.mSupplierID
        mSupplierArticleNo = original.mSupplierArticleNo
        mPostingGroupID = original.mPostingGroupID
        mFreight = original.mFreight
        mAveragePurchasePrice = original.mAveragePurchasePrice
        mSerialNumbers = original.mSerialNumbers
        mNobbNo = original.mNobbNo
        mProducerArticleNo = original.mProducerArticleNo
        mStockControl = original.mStockControl
        mUpdateOutPrice = original.mUpdateOutPrice
        mDoNotAskForPrice = original.mDoNotAskForPrice
        mExtraArticleID = original.mExtraArticleID
        mDescription = original.mDescription
        mWebStockLimit = original.mWebStockLimit
        mVisibleOnWeb = original.mVisibleOnWeb
        mSellAsComponents = original.mSellAsComponents
        mArticleGroup2ID = original.mArticleGroup2ID
        mPickingListPrinterType = original.mPickingListPrinterType
        mAlternativePrice = original.mAlternativePrice
        mNoDiscount = original.mNoDiscount
        mVatBase = original.mVatBase
        mLastUpdate = original.mLastUpdate
        mRowVersion = original.mRowVersion
        mSuggestedPrice = original.mSuggestedPrice
        mShowOrderLineInfo = original.mShowOrderLineInfo
        mUseSizeColor = original.mUseSizeColor
        mStock = original.mStock
        mPurchaseOrderCount = original.mPurchaseOrderCount
        mOrderCount = original.mOrderCount
        mWeight = original.mWeight
        mCountFromScale = original.mCountFromScale
        mReplacementArticleID = original.mReplacementArticleID
        mAlternativePrice2 = original.mAlternativePrice2
        mPrintLabels = original.mPrintLabels
        mExcludeTurnover = original.mExcludeTurnover
        mAvailableStock = original.mAvailableStock
        mStatus = original.mStatus
        mArticleGroup3ID = original.mArticleGroup3ID
        mCoverage = original.mCoverage
        mCoverageWarning = original.mCoverageWarning
        mAskCostPrice = original.mAskCostPrice
        mAutoAlternatives = original.mAutoAlternatives
        mManufacturerID = original.mManufacturerID
        mProductLineID = original.mProductLineID
        mLocationId = original.mLocationId
        mDepartmentID = original.mDepartmentID
        mProjectID = original.mProjectID
        mAcObjectID = original.mAcObjectID
        mCurrencyID = original.mCurrencyID
        mCurrencyPurchasePrice = original.mCurrencyPurchasePrice
        mStandardLocation = original.mStandardLocation
        mDutyPercentage = original.mDutyPercentage
        mUnitID = original.mUnitID
        mExternalLink = original.mExternalLink
        mFreightPercentage = original.mFreightPercentage
        mMinimumStock = original.mMinimumStock
        mMaximumStock = original.mMaximumStock
        mUsePrognosis = original.mUsePrognosis
        mTareWeight = original.mTareWeight
        mExtraArticlePrice = original.mExtraArticlePrice
        mDescriptionToInfo = original.mDescriptionToInfo
        mListPurchasePrice = original.mListPurchasePrice
        mName2 = original.mName2
        mRecommended = original.mRecommended
        mFactor = original.mFactor
        mWebPurchaseType = original.mWebPurchaseType
        mWebArticleGroup1ID = original.mWebArticleGroup1ID
        mWebArticleGroup2ID = original.mWebArticleGroup2ID
        mWebArticleGroup3ID = original.mWebArticleGroup3ID
        mPriceUnit = original.mPriceUnit
        mPriceUnitAmount = original.mPriceUnitAmount
        mVolume = original.mVolume
        mHideWebIfEmpty = original.mHideWebIfEmpty
        mWebShopPrice = original.mWebShopPrice
        mArticleCategory1ID = original.mArticleCategory1ID
        mArticleCategory2ID = original.mArticleCategory2ID
        mArticleCategory3ID = original.mArticleCategory3ID
        mArticleCategory4ID = original.mArticleCategory4ID
        mArticleCategory5ID = original.mArticleCategory5ID
        mArticleCategory6ID = original.mArticleCategory6ID
        mArticleCategory7ID = original.mArticleCategory7ID
        mArticleCategory8ID = original.mArticleCategory8ID
        mArticleCategory9ID = original.mArticleCategory9ID
        mArticleCategory10ID = original.mArticleCategory10ID
        mArticleCategory11ID = original.mArticleCategory11ID
        mArticleCategory12ID = original.mArticleCategory12ID
        mArticleCategory13ID = original.mArticleCategory13ID
        mInfo1 = original.mInfo1
        mInfo2 = original.mInfo2
        mInfo3 = original.mInfo3
        mSplitComponent = original.mSplitComponent
        mLimitOfferPrice = original.mLimitOfferPrice
        mLoyaltyProgramId = original.mLoyaltyProgramId
        mPrice1 = original.mPrice1
        mPrice2 = original.mPrice2
        mPrice3 = original.mPrice3
        mPrice4 = original.mPrice4
        mPrice5 = original.mPrice5
        mPrice6 = original.mPrice6
        mPrice7 = original.mPrice7
        mPrice8 = original.mPrice8
        mPrice9 = original.mPrice9
        mPrice10 = original.mPrice10
        mShipmentType = original.mShipmentType
        mShipmentAmount = original.mShipmentAmount
        mLength = original.mLength
        mWidth = original.mWidth
        mHeight = original.mHeight
        mHideOnInvoice = original.mHideOnInvoice
        mImageExists = original.mImageExists
        ' As in the reader constructor, nVisibleOnWeb starts out equal to the visible flag.
        nVisibleOnWeb = mVisibleOnWeb
        ' If the original had already loaded a posting group, that group is cloned. Otherwise one
        ' is built from the cache by ID, but only when that cache is defined; if not,
        ' mPostingGroup stays Nothing.
        If original.mPostingGroup IsNot Nothing Then
            mPostingGroup = New PostingGroup(original.mPostingGroup)
        ElseIf Cache(Of PostingGroup).IsDefined Then
            mPostingGroup = New PostingGroup(Cache(Of PostingGroup).GetID(mPostingGroupID))
        End If
    End Sub
#End Region

#Region "NEW PROPERTIES"
    <ALTALIOAttribute(PropertyType.Fixed, "", 70, "Varenr")>
    Public Property ArticleNo() As String
        Get
            Return mArticleNo
        End Get
        Set(ByVal value As String)
            ' Assigning the current number again does nothing, so no lookup or notification
            ' happens.
            If mArticleNo <> value Then
                ' "+" never triggers a database lookup. It is accepted only when creation is
                ' allowed and the article is unsaved (mID = 0); for a loaded article it is
                ' silently ignored.
                If value = "+" Then
                    If DenyCreate OrElse mID <> 0 Then
                        Exit Property
                    End If
                    If ChangeProperty(mArticleNo, value) Then
                        OnPropertyChange("ArticleNo")
                        ValidateMe()
                    End If
                Else
                    Dim s As SqlDataReader
                    ' When a row with this number exists, the setter does nothing more here. The
                    ' assignment, notification and validation below run only when no row matches.
                    If Not FetchMe(s, "ArticleNo='" & value.Replace("'", "''") & "'", True) Then
                        ' When creation is denied, an unknown number clears the object and leaves
                        ' mArticleNo unassigned.
                        If DenyCreate Then
                            Clear()
                            Exit Property
                        End If
                        ' A previously loaded article (mID not 0) is cleared first, so the new
                        ' number does not end up attached to the old record's values.
                        If mID <> 0 Then Clear()
                        ' ChangeProperty's result is ignored here, so the notification and
                        ' validation always follow an unmatched number.
                        ChangeProperty(mArticleNo, value)
                        OnPropertyChange("ArticleNo")
                        ValidateMe()
                    End If
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "", 70, "Nytt Varenr", False, False, False)>
    Public Property NewArticleNo() As String
        Get
            Return mNewArticleNo
        End Get
        Set(ByVal value As String)
            ' No lookup or validation is done. The value is only stored and announced.
            If ChangeProperty(mNewArticleNo, value) Then
                OnPropertyChange("NewArticleNo")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.Standard, "", 180, "Varenavn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Name is validated after each real change, because it is a field ValidateMe may
            ' depend on.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "", 180, "Undernavn")>
    Public Property Name2() As String
        Get
            Return mName2
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName2, value) Then
                OnPropertyChange("Name2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "Varegr.1")>
    Public ReadOnly Property MainGroup() As MainGroup
        Get
            ' The first read takes the group from Cache by mMainGroupID and subscribes
            ' LinkedIdChanged once. Later reads return the same instance without subscribing
            ' again.
            If mMainGroup Is Nothing Then
                mMainGroup = Cache(Of MainGroup).GetID(mMainGroupID)
                AddHandler mMainGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mMainGroup
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "Varegr.2")>
    Public ReadOnly Property ArticleGroup2() As ArticleGroup2
        Get
            ' This uses the same lazy cache lookup and single IdChanged subscription as MainGroup.
            ' The same holds for the getters below, up to ProductLine.
            If mArticleGroup2 Is Nothing Then
                mArticleGroup2 = Cache(Of ArticleGroup2).GetID(mArticleGroup2ID)
                AddHandler mArticleGroup2.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleGroup2
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "Varegr.3")>
    Public ReadOnly Property ArticleGroup3() As ArticleGroup3
        Get
            If mArticleGroup3 Is Nothing Then
                mArticleGroup3 = Cache(Of ArticleGroup3).GetID(mArticleGroup3ID)
                AddHandler mArticleGroup3.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleGroup3
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "WEB gr.1")>
    Public ReadOnly Property WebArticleGroup1() As WebArticleGroup1
        Get
            If mWebArticleGroup1 Is Nothing Then
                mWebArticleGroup1 = Cache(Of WebArticleGroup1).GetID(mWebArticleGroup1ID)
                AddHandler mWebArticleGroup1.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mWebArticleGroup1
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "WEB gr.2")>
    Public ReadOnly Property WebArticleGroup2() As WebArticleGroup2
        Get
            If mWebArticleGroup2 Is Nothing Then
                mWebArticleGroup2 = Cache(Of WebArticleGroup2).GetID(mWebArticleGroup2ID)
                AddHandler mWebArticleGroup2.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mWebArticleGroup2
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "WEB gr.3")>
    Public ReadOnly Property WebArticleGroup3() As WebArticleGroup3
        Get
            If mWebArticleGroup3 Is Nothing Then
                mWebArticleGroup3 = Cache(Of WebArticleGroup3).GetID(mWebArticleGroup3ID)
                AddHandler mWebArticleGroup3.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mWebArticleGroup3
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "Produsent")>
    Public ReadOnly Property Manufacturer() As Manufacturer
        Get
            If mManufacturer Is Nothing Then
                mManufacturer = Cache(Of Manufacturer).GetID(mManufacturerID)
                AddHandler mManufacturer.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mManufacturer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.MustHave, "", 100, "Produktserie")>
    Public ReadOnly Property ProductLine() As ProductLine
        Get
            If mProductLine Is Nothing Then
                mProductLine = Cache(Of ProductLine).GetID(mProductLineID)
                AddHandler mProductLine.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mProductLine
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 65, "Utpris")>
    Public Property NetPrice() As Decimal
        Get
            Return mSalesPrice
        End Get
        Set(ByVal value As Decimal)
            ' Values outside ±99,999,999.99 throw a WarningException before anything changes, so
            ' 100,000,000 is rejected and mSalesPrice keeps its old value.
            If value > 99999999.99 OrElse value < -99999999.99 Then Throw New WarningException("Nettopris må være mellom -99 999 999,99 og 99 999 999,99")
            If ChangeProperty(mSalesPrice, value) Then
                ' The empty property name signals that all properties changed. This lets bindings
                ' refresh derived values such as SalesPrice, which are computed from mSalesPrice.
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 65, "Utpris ink.mva", False, False, False)>
    Public Property SalesPrice() As Decimal
        Get
            ' The VAT price is derived from the stored net price, passing PurchasePrice as the
            ' cost, and rounded to two decimals away from zero, so 12.345 becomes 12.35.
            If SellAsComponents = False Then
                Return Decimal.Round(PostingGroup.ToVatPrice(mSalesPrice, True, False, mVatBase, PurchasePrice), 2, MidpointRounding.AwayFromZero)
            End If

            ' Articles sold as components pass ComponentCost to ToVatPrice instead of
            ' PurchasePrice.
            Return Decimal.Round(PostingGroup.ToVatPrice(mSalesPrice, True, False, mVatBase, ComponentCost), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            ' The entered gross price is converted back to net with PurchasePrice as the cost,
            ' whatever SellAsComponents is. Going through NetPrice applies its range check and
            ' notification.
            NetPrice = PostingGroup.ToNetPrice(value, True, False, mVatBase, PurchasePrice)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 65, "Kjøpspris (siste)")>
    Public Property PurchasePrice() As Decimal
        Get
            ' The stored price wins unless it is exactly 0. In that case the getter returns
            ' CostPrice, but only if a currency purchase price exists and the currency ID is
            ' positive.
            If mPurchasePrice = 0D AndAlso mCurrencyPurchasePrice <> 0D AndAlso Currency.ID > 0 Then
                Return CostPrice
            Else
                Return mPurchasePrice
            End If
        End Get
        Set(ByVal value As Decimal)
            If value > 99999999.99 OrElse value < -99999999.99 Then Throw New WarningException("Kjøpspris må være mellom -99 999 999,99 og 99 999 999,99")
            If ChangeProperty(mPurchasePrice, value) Then
                ' Both the all-properties notice and a PurchasePrice notice are raised, which
                ' refreshes dependents such as AveragePurchasePrice.
                OnPropertyChange(String.Empty)
                OnPropertyChange("PurchasePrice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 65, "Snittpris", False, False, False)>
    Public Property AveragePurchasePrice() As Decimal
        Get
            ' The stored average is returned only when stock control is on, Stock is positive and
            ' the average itself is positive. Any other case falls back to the last price plus
            ' freight.
            If mStockControl AndAlso Stock > 0D Then
                If mAveragePurchasePrice > 0 Then
                    Return mAveragePurchasePrice
                Else
                    Return PurchasePrice + Freight
                End If
            End If
            ' The fallback is the last purchase price plus freight: with PurchasePrice 100 and
            ' Freight 15 the result is 115.
            Return PurchasePrice + Freight
        End Get
        Set(ByVal value As Decimal)
            If value > 99999999.99 OrElse value < -99999999.99 Then Throw New WarningException("Snittpris må være mellom -99 999 999,99 og 99 999 999,99")
            ' The setter stores the value even when the getter would ignore it because stock is 0
            ' or stock control is off.
            If ChangeProperty(mAveragePurchasePrice, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 65, "Frakt")>
    Public Property Freight() As Decimal
        Get
            Return mFreight
        End Get
        Set(ByVal value As Decimal)
            If value > 99999999.99 OrElse value < -99999999.99 Then Throw New WarningException("Frakt må være mellom -99 999 999,99 og 99 999 999,99")
            ' Only the Freight notification is raised here. The price setters above raise the
            ' all-properties notice instead.
            If ChangeProperty(mFreight, value) Then
                OnPropertyChange("Freight")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Multi, "", 100, "Strekkoder", False, True, False)>
    Public ReadOnly Property EanNos() As SmartList(Of EanNo)
        Get
            ' The list is built once per instance, the first time it is read. The filter uses the
            ' current mID, so an unsaved article queries ArticleID=0, and rows with a SizeColorID
            ' are excluded.
            If mEanNos Is Nothing Then
                mEanNos = New SmartList(Of EanNo)(Me, False)
                mEanNos.Fill("ArticleID=" & mID & " and SizeColorID is null")
                ' These handlers pass the list's content, changed state and validity up to the
                ' article.
                AddHandler mEanNos.ListChanged, AddressOf EanNos_ListChanged
                AddHandler mEanNos.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mEanNos.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mEanNos
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Tilbudspris")>
    Public Property OfferPrice() As Decimal
        Get
            Return mOfferPrice
        End Get
        Set(ByVal value As Decimal)
            ' The offer price uses the same ±99,999,999.99 range and the same all-properties
            ' notice as NetPrice.
            If value > 99999999.99 OrElse value < -99999999.99 Then Throw New WarningException("Tilbudspris må være mellom -99 999 999,99 og 99 999 999,99")
            If ChangeProperty(mOfferPrice, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

#End Region

End Class
