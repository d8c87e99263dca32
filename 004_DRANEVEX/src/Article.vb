' Represents a product record for the back office and keeps it in step with its database row and
' with cached lookup objects. An instance can be built blank, loaded by ID or article number
' through FetchMe, filled from an open data reader, or copied field by field from another article.
' Linked groups, manufacturer and product line are looked up from Cache by their stored IDs only
' on first read, and the barcode list is queried on first read, so until then the ID fields are
' what the object holds. Price setters reject values outside plus or minus 99,999,999.99 before
' storing and then raise change notifications. The price including VAT is derived from the stored
' net price through the posting group.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Drawing


<ALTALIOClass("ArticleNo,Name,PurchasePrice,SalesPrice,MainGroup.Name", "Name", "Vare", "Varer")>
Partial Public Class Article
    Inherits Pellanor.ObjectBase
    Implements IDataErrorInfo, IActivePassive(Of ArticleStatusEnum), IDisposable

#Region " Variables "

    Private mComponents As Pellanor.SmartList(Of Component)
    Private mHSArticleNo As String
    Private mCoverageWarning As Decimal
    Private mHideOnInvoice As Boolean
    Private mHeight As Decimal
    Private mWidth As Decimal
    Private mLength As Decimal
    Private mShipmentAmount As Decimal
    Private mShipmentType As ArticleShipmentTypeEnum
    Private mLoyaltyCardType As LoyaltyCardTypeEnum
    Private mPrice1 As Decimal
    Private mPrice2 As Decimal
    Private mPrice3 As Decimal
    Private mPrice4 As Decimal
    Private mPrice5 As Decimal
    Private mPrice6 As Decimal
    Private mPrice7 As Decimal
    Private mPrice8 As Decimal
    Private mPrice9 As Decimal
    Private mPrice10 As Decimal
    Private mNonStockItem As Boolean
    Private mPurchaseLeadTime As Integer
    Private mLoyaltyProgramId As Integer
    Private mSplitComponent As Boolean
    Private mInfo1 As String
    Private mInfo2 As String
    Private mInfo3 As String
    Private mArticleCategory1 As ArticleCategory1
    Private mArticleCategory1ID As Integer
    Private mArticleCategory2 As ArticleCategory2
    Private mArticleCategory2ID As Integer
    Private mArticleCategory3 As ArticleCategory3
    Private mArticleCategory3ID As Integer
    Private mArticleCategory4 As ArticleCategory4
    Private mArticleCategory4ID As Integer
    Private mArticleCategory5 As ArticleCategory5
    Private mArticleCategory5ID As Integer
    Private mArticleCategory6 As ArticleCategory6
    Private mArticleCategory6ID As Integer
    Private mArticleCategory7 As ArticleCategory7
    Private mArticleCategory7ID As Integer
    Private mArticleCategory8 As ArticleCategory8
    Private mArticleCategory8ID As Integer
    Private mArticleCategory9 As ArticleCategory9
    Private mArticleCategory9ID As Integer
    Private mArticleCategory10 As ArticleCategory10
    Private mArticleCategory10ID As Integer
    Private mArticleCategory11 As ArticleCategory11
    Private mArticleCategory11ID As Integer
    Private mArticleCategory12 As ArticleCategory12
    Private mArticleCategory12ID As Integer
    Private mArticleCategory13 As ArticleCategory13
    Private mArticleCategory13ID As Integer
    Private mImages As Pellanor.SmartList(Of ArticleImage)
    Private mWebShopPrice As Decimal
    Private mHideWebIfEmpty As Boolean
    Private mVolume As Decimal
    Private mWebArticleGroup1 As WebArticleGroup1
    Private mWebArticleGroup1ID As Integer
    Private mWebArticleGroup2 As WebArticleGroup2
    Private mWebArticleGroup2ID As Integer
    Private mWebArticleGroup3 As WebArticleGroup3
    Private mWebArticleGroup3ID As Integer
    Private mWebPurchaseType As WebPurchaseType
    Private mFactor As Decimal
    Private mPriceUnit As String
    Private mPriceUnitAmount As Decimal
    Private mRecommended As Boolean
    Private mListPurchasePrice As Decimal
    Private mDescriptionToInfo As Boolean
    Private mTareWeight As Decimal
    Private mUsePrognosis As Boolean
    Private mMinimumStock As Decimal
    Private mMaximumStock As Decimal
    Private mName2 As String
    Private mFreightPercentage As Decimal
    Private mExternalLink As String
    Private mUnitID As Integer
    Private mUnit As Unit
    Private mDutyPercentage As Decimal
    Private mStandardLocation As String
    Private mCurrencyID As Integer
    Private mCurrency As Currency
    Private mCurrencyPurchasePrice As Decimal
    Private mAlternatives As Pellanor.SmartList(Of ArticleAlternative)
    Private mLocation As Location
    Private mLocationId As Integer
    Private mDepartment As Department
    Private mDepartmentID As Integer
    Private mProject As Project
    Private mProjectID As Integer
    Private mAcObject As AcObject
    Private mAcObjectID As Integer
    Private mAutoAlternatives As Boolean
    Private mCoverage As Decimal
    Private mAskCostPrice As Boolean
    Private mStatus As ArticleStatusEnum
    Private mNewArticleNo As String
    Private mExcludeTurnover As Boolean
    Private mPrintLabels As ArticleLabelPrint
    Private mAlternativePrice2 As Decimal
    Private mCountFromScale As Boolean
    Private mWeight As Decimal
    Private mSerialNumbersInStock As Pellanor.SmartList(Of SerialNumber)
    Private mOrderCount As Decimal
    Private mPurchaseOrderCount As Decimal
    Private mUseSizeColor As Boolean
    Private mSizeColors As Pellanor.SmartList(Of SizeColor)
    Private mArticleAdditions As Pellanor.SmartList(Of ArticleAddition)
    Private mShowOrderLineInfo As Boolean
    Private mSuggestedPrice As Decimal
    Private mVatBase As VatBase
    Private mStockChange As Decimal
    Private mNoDiscount As Boolean
    Private mAlternativePrice As Decimal
    Private mPickingListPrinterType As Integer
    Private mSellAsComponents As Boolean
    Private mExtraArticle As Article
    Private mExtraArticleID As Integer
    Private mExtraArticlePrice As String
    Private mUpdateOutPrice As Boolean
    Private mDoNotAskForPrice As Boolean
    Private mStockControl As Boolean
    Private mNobbNo As String
    Private mProducerArticleNo As String
    Private mLastPurchase As DateTime
    Private mLastSale As DateTime
    Private mSerialNumbers As SerialNumberType
    Private mAveragePurchasePrice As Decimal
    Private mFreight As Decimal
    Private mArticleNo As String
    Private mName As String
    Private mMainGroup As MainGroup
    Private mMainGroupID As Integer
    Private mArticleGroup2 As ArticleGroup2
    Private mArticleGroup2ID As Integer
    Private mArticleGroup3 As ArticleGroup3
    Private mArticleGroup3ID As Integer
    Private mSalesPrice As Decimal
    Private mPurchasePrice As Decimal
    Private mEanNos As Pellanor.SmartList(Of EanNo)
    Private mOfferPrice As Decimal
    Private mLimitOfferPrice As LimitOfferPrice
    Private mStartOfferPrice As DateTime
    Private mStopOfferPrice As DateTime
    Private mPackingCount As Integer
    Private mPurchaseCount As Decimal
    Private mSupplier As Supplier
    Private mSupplierID As Integer
    Private mSupplierArticleNo As String
    Private mPostingGroup As PostingGroup
    Private mPostingGroupID As Integer
    Private mStock As Decimal
    ''' <summary>
    ''' Set to True by the data-reader constructor, which records that stock arrived with the row.
    ''' The copy constructor does not copy it.
    ''' </summary>
    Private mStockFetched As Boolean
    ''' <summary>
    ''' Error text for this article; the reader and copy constructors start it as an empty string.
    ''' </summary>
    Private mError As String
    Private mDescription As String
    Private mWebStockLimit As Decimal
    Private mReplacementArticleID As Integer
    Private mReplacementArticle As Article
    Private mVisibleOnWeb As Boolean
    ''' <summary>
    ''' Set equal to mVisibleOnWeb right after a reader load or a copy, so it holds the value the
    ''' article started with.
    ''' </summary>
    Private nVisibleOnWeb As Boolean
    Private mImage As Image
    Private mImageChanged As Boolean
    Private nImageChanged As Boolean
    Private mImageFetched As Boolean
    ''' <summary>
    ''' Copied by the copy constructor while mImage itself is not, so a copy can tell that an image
    ''' exists without holding it.
    ''' </summary>
    Private mImageExists As Boolean
    Private mLastUpdate As DateTime
    Private mLastPurchaseOrderLine As PurchaseOrderLine
    Private mNextPurchaseOrderLine As PurchaseOrderLine
    Private mLastStockOrderLine As StockOrderLine
    Private mLastOrderLine As OrderLine
    Private mAvailableStock As Decimal
    Private mProductLine As ProductLine
    Private mProductLineID As Integer
    Private mManufacturer As Manufacturer
    Private mManufacturerID As Integer
    Private mNutritionFact As NutritionFact
    Private mRules As New Dictionary(Of String, String)
    Private disposedValue As Boolean
#End Region
#Region " Events "

    Public Event StockChangeWanted As EventHandler(Of StockChangeEventArgs)
    ''' <summary>
    ''' Shared events belong to the type, not an instance, so a handler added here is called for
    ''' every article and stays attached until it is removed explicitly.
    ''' </summary>
    Public Shared Event SharedDelete As EventHandler(Of DeletedEventArgs)
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    ''' <summary>
    ''' A new lock object is created for each article, so locking on it only serializes work on this
    ''' one instance.
    ''' </summary>
    Private RefreshStockSyncLock As Object = New Object
#End Region
#Region " Constructors / Init "

    Public Sub New()
        ' Key column name used for this object's database row; every constructor assigns it.
        Me.mSqlId = "ArticleID"

        ' Init gives the default state of a new, unsaved article.
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        Me.mSqlId = "ArticleID"
        ' An ID of 0 skips the query. When FetchMe finds no row, the object falls back to the same
        ' blank state as New().
        If ID = 0 OrElse Not Me.FetchMe(Nothing, "ArticleID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal ArticleNo As String)
        Me.mSqlId = "ArticleID"
        ' Single quotes are doubled so the number stays inside the SQL string literal, e.g. O'Neil
        ' becomes 'O''Neil'. An empty number or no matching row gives a blank article.
        If ArticleNo = String.Empty OrElse Not Me.FetchMe(Nothing, "ArticleNo='" & ArticleNo.Replace("'", "''") & "'", True) Then
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' Protected, so only this class and derived classes build articles straight from a reader row.
    ''' </summary>
    Protected Sub New(ByVal FromSqlReader As SqlClient.SqlDataReader)
        ' Fields come from the reader's current row, and Init is not called on this path. The
        ' instance is marked valid with no error text without running validation.
        Me.FillFromReader(FromSqlReader)
        Me.mStockFetched = True
        Me.nVisibleOnWeb = Me.mVisibleOnWeb
        Me.mSqlId = "ArticleID"
        Me.mError = String.Empty
        Me.mIsValid = True
    End Sub

    Public Sub New(ByVal original As Article)
        Me.mSqlId = "ArticleID"
        Me.mError = String.Empty
        Me.mIsValid = True
        ' Only scalar fields and link IDs are copied. Linked objects other than the posting group,
        ' and lazily loaded lists such as EanNos, stay Nothing, so they are loaded again from
        ' Cache or the database on first read. Because mID and mRowVersion are copied as well, the
        ' copy refers to the same database row as the original.
        Me.mID = original.mID
        Me.mArticleNo = original.mArticleNo
        Me.mName = original.mName
        Me.mMainGroupID = original.mMainGroupID
        Me.mSalesPrice = original.mSalesPrice
        Me.mPurchasePrice = original.mPurchasePrice
        Me.mOfferPrice = original.mOfferPrice
        Me.mStartOfferPrice = original.mStartOfferPrice
        Me.mStopOfferPrice = original.mStopOfferPrice
        Me.mPackingCount = original.mPackingCount
        Me.mPurchaseCount = original.mPurchaseCount
        Me.mSupplierID = original.mSupplierID
        Me.mSupplierArticleNo = original.mSupplierArticleNo
        Me.mPostingGroupID = original.mPostingGroupID
        Me.mFreight = original.mFreight
        Me.mAveragePurchasePrice = original.mAveragePurchasePrice
        Me.mSerialNumbers = original.mSerialNumbers
        Me.mNobbNo = original.mNobbNo
        Me.mProducerArticleNo = original.mProducerArticleNo
        Me.mStockControl = original.mStockControl
        Me.mUpdateOutPrice = original.mUpdateOutPrice
        Me.mDoNotAskForPrice = original.mDoNotAskForPrice
        Me.mExtraArticleID = original.mExtraArticleID
        Me.mDescription = original.mDescription
        Me.mWebStockLimit = original.mWebStockLimit
        Me.mVisibleOnWeb = original.mVisibleOnWeb
        Me.mSellAsComponents = original.mSellAsComponents
        Me.mArticleGroup2ID = original.mArticleGroup2ID
        Me.mPickingListPrinterType = original.mPickingListPrinterType
        Me.mAlternativePrice = original.mAlternativePrice
        Me.mNoDiscount = original.mNoDiscount
        Me.mVatBase = original.mVatBase
        Me.mLastUpdate = original.mLastUpdate
        Me.mRowVersion = original.mRowVersion
        Me.mSuggestedPrice = original.mSuggestedPrice
        Me.mShowOrderLineInfo = original.mShowOrderLineInfo
        Me.mUseSizeColor = original.mUseSizeColor
        Me.mStock = original.mStock
        Me.mPurchaseOrderCount = original.mPurchaseOrderCount
        Me.mOrderCount = original.mOrderCount
        Me.mWeight = original.mWeight
        Me.mCountFromScale = original.mCountFromScale
        Me.mReplacementArticleID = original.mReplacementArticleID
        Me.mAlternativePrice2 = original.mAlternativePrice2
        Me.mPrintLabels = original.mPrintLabels
        Me.mExcludeTurnover = original.mExcludeTurnover
        Me.mAvailableStock = original.mAvailableStock
        Me.mStatus = original.mStatus
        Me.mArticleGroup3ID = original.mArticleGroup3ID
        Me.mCoverage = original.mCoverage
        Me.mCoverageWarning = original.mCoverageWarning
        Me.mAskCostPrice = original.mAskCostPrice
        Me.mAutoAlternatives = original.mAutoAlternatives
        Me.mManufacturerID = original.mManufacturerID
        Me.mProductLineID = original.mProductLineID
        Me.mLocationId = original.mLocationId
        Me.mDepartmentID = original.mDepartmentID
        Me.mProjectID = original.mProjectID
        Me.mAcObjectID = original.mAcObjectID
        Me.mCurrencyID = original.mCurrencyID
        Me.mCurrencyPurchasePrice = original.mCurrencyPurchasePrice
        Me.mStandardLocation = original.mStandardLocation
        Me.mDutyPercentage = original.mDutyPercentage
        Me.mUnitID = original.mUnitID
        Me.mExternalLink = original.mExternalLink
        Me.mFreightPercentage = original.mFreightPercentage
        Me.mMinimumStock = original.mMinimumStock
        Me.mMaximumStock = original.mMaximumStock
        Me.mUsePrognosis = original.mUsePrognosis
        Me.mTareWeight = original.mTareWeight
        Me.mExtraArticlePrice = original.mExtraArticlePrice
        Me.mDescriptionToInfo = original.mDescriptionToInfo
        Me.mListPurchasePrice = original.mListPurchasePrice
        Me.mName2 = original.mName2
        Me.mRecommended = original.mRecommended
        Me.mFactor = original.mFactor
        Me.mWebPurchaseType = original.mWebPurchaseType
        Me.mWebArticleGroup1ID = original.mWebArticleGroup1ID
        Me.mWebArticleGroup2ID = original.mWebArticleGroup2ID
        Me.mWebArticleGroup3ID = original.mWebArticleGroup3ID
        Me.mPriceUnit = original.mPriceUnit
        Me.mPriceUnitAmount = original.mPriceUnitAmount
        Me.mVolume = original.mVolume
        Me.mHideWebIfEmpty = original.mHideWebIfEmpty
        Me.mWebShopPrice = original.mWebShopPrice
        Me.mArticleCategory1ID = original.mArticleCategory1ID
        Me.mArticleCategory2ID = original.mArticleCategory2ID
        Me.mArticleCategory3ID = original.mArticleCategory3ID
        Me.mArticleCategory4ID = original.mArticleCategory4ID
        Me.mArticleCategory5ID = original.mArticleCategory5ID
        Me.mArticleCategory6ID = original.mArticleCategory6ID
        Me.mArticleCategory7ID = original.mArticleCategory7ID
        Me.mArticleCategory8ID = original.mArticleCategory8ID
        Me.mArticleCategory9ID = original.mArticleCategory9ID
        Me.mArticleCategory10ID = original.mArticleCategory10ID
        Me.mArticleCategory11ID = original.mArticleCategory11ID
        Me.mArticleCategory12ID = original.mArticleCategory12ID
        Me.mArticleCategory13ID = original.mArticleCategory13ID
        Me.mInfo1 = original.mInfo1
        Me.mInfo2 = original.mInfo2
        Me.mInfo3 = original.mInfo3
        Me.mSplitComponent = original.mSplitComponent
        Me.mLimitOfferPrice = original.mLimitOfferPrice
        Me.mLoyaltyProgramId = original.mLoyaltyProgramId
        Me.mPrice1 = original.mPrice1
        Me.mPrice2 = original.mPrice2
        Me.mPrice3 = original.mPrice3
        Me.mPrice4 = original.mPrice4
        Me.mPrice5 = original.mPrice5
        Me.mPrice6 = original.mPrice6
        Me.mPrice7 = original.mPrice7
        Me.mPrice8 = original.mPrice8
        Me.mPrice9 = original.mPrice9
        Me.mPrice10 = original.mPrice10
        Me.mShipmentType = original.mShipmentType
        Me.mShipmentAmount = original.mShipmentAmount
        Me.mLength = original.mLength
        Me.mWidth = original.mWidth
        Me.mHeight = original.mHeight
        Me.mHideOnInvoice = original.mHideOnInvoice
        Me.mImageExists = original.mImageExists
        Me.mHSArticleNo = original.mHSArticleNo
        ' Taken after mVisibleOnWeb is copied, so this snapshot matches the copied value rather
        ' than the original's own snapshot.
        Me.nVisibleOnWeb = Me.mVisibleOnWeb
        ' A posting group already loaded on the original is passed to the PostingGroup constructor
        ' instead of being assigned directly. Otherwise it is taken from Cache by ID when that
        ' cache is defined, and it stays Nothing when the cache is not defined.
        If original.mPostingGroup IsNot Nothing Then
            Me.mPostingGroup = New PostingGroup(original.mPostingGroup)
        Else
            If Cache(Of PostingGroup).IsDefined() Then Me.mPostingGroup = New PostingGroup(Cache(Of PostingGroup).GetID(Me.mPostingGroupID))
        End If
    End Sub

#End Region
#Region " Properties "

    <ALTALIOAttribute(PropertyType.ReadOnly, "", 70, "Varenr")>
    Public Property ArticleNo As String
        Get
            Return Me.mArticleNo
        End Get
        Set(ByVal value As String)
            ' Re-entering the current number does nothing.
            If Not Me.mArticleNo = value Then
                ' "+" is stored literally without a database lookup. It is only accepted on a new
                ' article (mID 0) with DenyCreate off; in every other case it is ignored.
                If value = "+" Then
                    If Not me.DenyCreate AndAlso Me.mID = 0 AndAlso MyBase.ChangeProperty(Me.mArticleNo, value) Then
                        MyBase.OnPropertyChange("ArticleNo")
                        Me.ValidateMe()
                    End If
                    Return
                End If
                ' Any other value first tries to load the article with that number into this
                ' instance. When FetchMe returns True, this setter does nothing more, so
                ' ChangeProperty and validation are not run here.
                If Not Me.FetchMe(Nothing, "ArticleNo='" & value.Replace("'", "''") & "'", True) Then
                    ' When creation is denied, an unknown number clears the object and the typed
                    ' value is dropped.
                    If DenyCreate Then
                        Clear()
                        Return
                    End If
                    ' An unknown number typed on a saved article starts over. For example, with
                    ' article 42 loaded and A100 not found, Clear runs before A100 is assigned,
                    ' instead of the number being put on article 42.
                    If Not Me.mID = 0 Then
                        Me.Clear()
                    End If

                    MyBase.ChangeProperty(Me.mArticleNo, value)
                    MyBase.OnPropertyChange("ArticleNo")
                    Me.ValidateMe()
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "", 70, "Nytt Varenr", False, False, False)>
    Public Property NewArticleNo As String
        Get
            Return Me.mNewArticleNo
        End Get
        Set(ByVal value As String)
            ' No validation runs for this value, unlike ArticleNo.
            If MyBase.ChangeProperty(Me.mNewArticleNo, value) Then
                MyBase.OnPropertyChange("NewArticleNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "", 180, "Varenavn")>
    Public Property Name As String
        Get
            Return Me.mName
        End Get
        Set(ByVal value As String)
            ' Changing Name re-runs validation; Name2 below does not.
            If MyBase.ChangeProperty(Me.mName, value) Then
                MyBase.OnPropertyChange("Name")
                Me.ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "", 180, "Undernavn")>
    Public Property Name2 As String
        Get
            Return Me.mName2
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(Me.mName2, value) Then
                MyBase.OnPropertyChange("Name2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Link, "", 100, "Varegr.1")>
    Public ReadOnly Property MainGroup As MainGroup
        Get
            ' The group is taken from Cache on first read and then kept. The IdChanged handler is
            ' added only at that point, so it is attached once per loaded instance. Changing
            ' mMainGroupID afterwards has no effect here until mMainGroup is set back to Nothing.
            If Me.mMainGroup Is Nothing Then
                Me.mMainGroup = Cache(Of MainGroup).GetID(Me.mMainGroupID)
                AddHandler Me.mMainGroup.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mMainGroup
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, "", 100, "Varegr.2")>
    Public ReadOnly Property ArticleGroup2 As ArticleGroup2
        Get
            ' Same first-read load and single handler hookup as MainGroup, keyed by
            ' mArticleGroup2ID.
            If Me.mArticleGroup2 Is Nothing Then
                Me.mArticleGroup2 = Cache(Of ArticleGroup2).GetID(Me.mArticleGroup2ID)
                AddHandler Me.mArticleGroup2.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mArticleGroup2
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, "", 100, "Varegr.3")>
    Public ReadOnly Property ArticleGroup3 As ArticleGroup3
        Get
            ' Same first-read load and single handler hookup as MainGroup, keyed by
            ' mArticleGroup3ID.
            If Me.mArticleGroup3 Is Nothing Then
                Me.mArticleGroup3 = Cache(Of ArticleGroup3).GetID(Me.mArticleGroup3ID)
                AddHandler Me.mArticleGroup3.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mArticleGroup3
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, "", 100, "WEB gr.1")>
    Public ReadOnly Property WebArticleGroup1 As WebArticleGroup1
        Get
            ' Same first-read load and single handler hookup as MainGroup, keyed by
            ' mWebArticleGroup1ID; the other web groups below follow the same pattern.
            If Me.mWebArticleGroup1 Is Nothing Then
                Me.mWebArticleGroup1 = Cache(Of WebArticleGroup1).GetID(Me.mWebArticleGroup1ID)
                AddHandler Me.mWebArticleGroup1.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mWebArticleGroup1
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, "", 100, "WEB gr.2")>
    Public ReadOnly Property WebArticleGroup2 As WebArticleGroup2
        Get
            If Me.mWebArticleGroup2 Is Nothing Then
                Me.mWebArticleGroup2 = Cache(Of WebArticleGroup2).GetID(Me.mWebArticleGroup2ID)
                AddHandler Me.mWebArticleGroup2.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mWebArticleGroup2
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, "", 100, "WEB gr.3")>
    Public ReadOnly Property WebArticleGroup3 As WebArticleGroup3
        Get
            If Me.mWebArticleGroup3 Is Nothing Then
                Me.mWebArticleGroup3 = Cache(Of WebArticleGroup3).GetID(Me.mWebArticleGroup3ID)
                AddHandler Me.mWebArticleGroup3.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mWebArticleGroup3
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Link, "", 100, "Produsent")>
    Public ReadOnly Property Manufacturer As Manufacturer
        Get
            ' Same first-read load and single handler hookup as MainGroup, keyed by
            ' mManufacturerID.
            If Me.mManufacturer Is Nothing Then
                Me.mManufacturer = Cache(Of Manufacturer).GetID(Me.mManufacturerID)
                AddHandler Me.mManufacturer.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mManufacturer
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Link, "", 100, "Produktserie")>
    Public ReadOnly Property ProductLine As ProductLine
        Get
            ' Same first-read load and single handler hookup as MainGroup, keyed by
            ' mProductLineID.
            If Me.mProductLine Is Nothing Then
                Me.mProductLine = Cache(Of ProductLine).GetID(Me.mProductLineID)
                AddHandler Me.mProductLine.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return Me.mProductLine
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "n", 65, "Utpris")>
    Public Property NetPrice As Decimal
        Get
            Return Me.mSalesPrice
        End Get
        Set(ByVal value As Decimal)
            ' The range is checked before ChangeProperty. An out-of-range value throws
            ' WarningException and leaves the stored net price unchanged.
            If value > 99999999.99 OrElse value < -99999999.99 Then
                Throw New WarningException("Nettopris må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            If MyBase.ChangeProperty(Me.mSalesPrice, value) Then
                ' An empty property name is sent because SalesPrice is computed from the same
                ' field, so more than the net price changes.
                MyBase.OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "n", 65, "Utpris ink.mva", False, False, False)>
    Public Property SalesPrice As Decimal
        Get

            ' The stored net price is passed to PostingGroup.ToVatPrice with a cost basis. That
            ' basis is PurchasePrice, or ComponentCost when the article is sold as components. The
            ' result is rounded to two decimals away from zero, so 12.345 becomes 12.35 and
            ' -12.345 becomes -12.35.
            If Not Me.SellAsComponents Then
                Return Decimal.Round(Me.PostingGroup.ToVatPrice(Me.mSalesPrice, True, False, Me.mVatBase, Me.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            Else
                Return Decimal.Round(Me.PostingGroup.ToVatPrice(Me.mSalesPrice, True, False, Me.mVatBase, Me.ComponentCost), 2, MidpointRounding.AwayFromZero)
            End If
        End Get
        Set(ByVal value As Decimal)
            ' Setting this price converts it back with ToNetPrice and assigns the result through
            ' NetPrice, so the range check and notifications apply to the converted value. No
            ' rounding is done on this path.
            Me.NetPrice = Me.PostingGroup.ToNetPrice(value, True, False, Me.mVatBase, Me.PurchasePrice)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "n", 65, "Kjøpspris (siste)")>
    Public Property PurchasePrice As Decimal
        Get
            ' A zero stored purchase price falls back to CostPrice when a currency purchase price
            ' is set and a currency with ID above 0 is linked. For example, mPurchasePrice 0,
            ' mCurrencyPurchasePrice 10 and currency ID 3 return CostPrice. With mPurchasePrice 0
            ' and mCurrencyPurchasePrice 0, the result is 0.
            If Me.mPurchasePrice = 0 AndAlso Not Me.mCurrencyPurchasePrice = 0 AndAlso Me.Currency.ID > 0 Then
                Return CostPrice
            End If
            Return Me.mPurchasePrice
        End Get
        Set(ByVal value As Decimal)
            If value > 99999999.99 OrElse value < -99999999.99 Then
                Throw New WarningException("Kjøpspris må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            ' Both an empty-name notification and a named one are raised, because SalesPrice and
            ' AveragePurchasePrice read PurchasePrice.
            If MyBase.ChangeProperty(Me.mPurchasePrice, value) Then
                MyBase.OnPropertyChange(String.Empty)
                MyBase.OnPropertyChange("PurchasePrice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "n", 65, "Snittpris", False, False, False)>
    Public Property AveragePurchasePrice As Decimal
        Get
            ' The stored average is returned only when stock control is on, Stock is above zero
            ' and the average itself is above zero. Every other case returns PurchasePrice plus
            ' Freight. For example, stock control on, stock 5, stored average 0, purchase price
            ' 100 and freight 8 give 108.
            If Me.mStockControl AndAlso Me.Stock > 0 Then
                If Me.mAveragePurchasePrice > 0 Then
                    Return Me.mAveragePurchasePrice
                End If
                Return Me.PurchasePrice + Me.Freight
            End If
            Return Me.PurchasePrice + Me.Freight
        End Get
        Set(ByVal value As Decimal)
            If value > 99999999.99 OrElse value < -99999999.99 Then
                Throw New WarningException("Snittpris må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            If MyBase.ChangeProperty(Me.mAveragePurchasePrice, value) Then
                MyBase.OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "n", 65, "Frakt")>
    Public Property Freight As Decimal
        Get
            Return Me.mFreight
        End Get
        Set(ByVal value As Decimal)
            If value > 99999999.99 OrElse value < -99999999.99 Then
                Throw New WarningException("Frakt må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            ' Only the Freight name is notified, unlike the price setters that send an empty name.
            If MyBase.ChangeProperty(Me.mFreight, value) Then
                MyBase.OnPropertyChange("Freight")
            End If
        End Set
    End Property

    ''' <summary>
    ''' All the EanNumbers Connected to an article
    ''' </summary>
    <ALTALIOAttribute(PropertyType.List, "", 100, "Strekkoder", False, True, False)>
    Public ReadOnly Property EanNos As Pellanor.SmartList(Of EanNo)
        Get
            ' The list is queried on first read and holds only this article's barcodes that have
            ' no SizeColorID. On a new article mID is 0, so the query uses ArticleID=0. The
            ' handlers attached here pass list edits, and changes in the list's changed and valid
            ' state, on to this article.
            If Me.mEanNos Is Nothing Then
                Me.mEanNos = New SmartList(Of EanNo)(Me, False)
                Me.mEanNos.Fill("ArticleID=" & Me.mID & " and SizeColorID is null")
                AddHandler Me.mEanNos.ListChanged, AddressOf Me.EanNos_ListChanged
                AddHandler Me.mEanNos.IsChangedChanged, AddressOf Me.ListIsChanged
                AddHandler Me.mEanNos.IsValidChanged, AddressOf Me.ListIsValidChanged
            End If
            Return Me.mEanNos
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Blank, "n", 100, "Tilbudspris")>
    Public Property OfferPrice As Decimal
        Get
            Return Me.mOfferPrice
        End Get
        Set(ByVal value As Decimal)
            ' Same range rule as the other prices; the empty-name notification follows only when
            ' the value actually changes.
            If value > 99999999.99 OrElse value < -99999999.99 Then
                Throw New WarningException("Tilbudspris må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            If MyBase.ChangeProperty(Me.mOfferPrice, value) Then
                MyBase.OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

#End Region
End Class
