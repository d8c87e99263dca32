' Exposes an article's prices, margins, stock figures, linked records and shop settings as
' bindable properties, mostly as thin wrappers over backing fields. Most setters pass through
' ChangeProperty and raise change notifications only when it reports a change. Derived figures
' such as discount percent, coverage and VAT-inclusive prices are recomputed on every read from
' mSalesPrice, mOfferPrice, PurchasePrice and Freight, and VAT conversion is handed to
' PostingGroup. Linked records and lists are loaded on first access and kept in fields, and
' several subscribe to IdChanged or list events so the article can react to its children. Stock,
' OrderCount and PurchaseOrderCount share the mStockFetched flag, so the first of them to be read
' triggers RefreshStock for all three.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports PELLANOR

Partial Public Class Article
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo
    Implements PELLANOR.IActivePassive(Of ArticleStatusEnum)
    Implements IDisposable

#Region " Properties "


    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Tilbud i rabatt%", False, False, False)> _
    Public Property OfferAsDiscountPercent() As Decimal
        Get
            ' Zero sales price returns 0 to avoid dividing by zero; with sales 200 and offer 150
            ' the result is 100*(200-150)/200 = 25.
            If mSalesPrice <> 0 Then
                Return 100 * (mSalesPrice - mOfferPrice) / mSalesPrice
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            ' The percent itself is not stored, only the resulting offer price: 25 on a sales
            ' price of 200 stores 200*(100-25)/100 = 150. An empty name is raised because the
            ' offer price and every figure derived from it move together.
            If ChangeProperty(mOfferPrice, mSalesPrice * (100 - value) / 100) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Tilbudspris ink.mva", False, False, False)> _
    Public Property OfferPriceWithVat() As Decimal
        Get
            ' Converts the net offer price with this article's VAT base and purchase price, then
            ' rounds to two decimals away from zero, so 12.345 becomes 12.35.
            Return Decimal.Round(PostingGroup.ToVatPrice(mOfferPrice, True, False, Me.mVatBase, PurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)


            ' Converts back to net with the same flags and assigns through the OfferPrice
            ' property, not the field, so that property's own setter logic runs.
            OfferPrice = PostingGroup.ToNetPrice(value, True, False, Me.mVatBase, PurchasePrice)

        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.0", 50, "DG tilbud", False, False, False)> _
    Public ReadOnly Property OfferPriceCoverage() As Decimal
        Get
            If mOfferPrice <> 0 Then
                ' Coverage as a percent of the offer price: offer 150, purchase 90, freight 10
                ' gives (150-90-10)/150*100 = 33.3. A zero offer returns 0.
                Return (mOfferPrice - PurchasePrice - Freight) / mOfferPrice * 100
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Together with StopOfferPrice this bounds the window that OfferPriceValid tests against the
    ''' current time.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "d", 100, "Tilbud gyldig fra")> _
    Public Property StartOfferPrice() As Date
        Get
            Return mStartOfferPrice
        End Get
        Set(ByVal value As Date)
            If ChangeProperty(mStartOfferPrice, value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "d", 100, "Tilbud gyldig til")> _
    Public Property StopOfferPrice() As Date
        Get
            Return mStopOfferPrice
        End Get
        Set(ByVal value As Date)
            If ChangeProperty(mStopOfferPrice, value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 70, "Tilbud aktivt nå")> _
    Public ReadOnly Property OfferPriceValid() As Boolean
        Get
            ' Both ends are inclusive and Date.Now carries the time of day, so a stop date with no
            ' time part makes the offer inactive as soon as that day begins. A zero offer price is
            ' never active, whatever the dates.
            If mOfferPrice <> 0 AndAlso mStartOfferPrice <= Date.Now AndAlso mStopOfferPrice >= Date.Now Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Pakningsantall")> _
    Public Property PackingCount() As Integer
        Get
            Return mPackingCount
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mPackingCount, value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 40, "Best. antall")> _
    Public Property PurchaseCount() As Decimal
        Get
            Return mPurchaseCount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mPurchaseCount, value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Leverandør")> _
    Public ReadOnly Property Supplier() As Supplier
        Get
            ' Resolved from PELLANOR.Cache by mSupplierID on first read and kept. The handler is
            ' attached inside the Nothing check, so it is subscribed only once per loaded
            ' supplier.
            If mSupplier Is Nothing Then
                mSupplier = PELLANOR.Cache(Of Supplier).GetID(mSupplierID)
                mSupplier.SetDenyCreate(True)
                AddHandler mSupplier.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return mSupplier
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Lev. varenr")> _
    Public Property SupplierArticleNo() As String
        Get
            Return mSupplierArticleNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mSupplierArticleNo, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Hovedgruppe")> _
    Public ReadOnly Property PostingGroup() As PostingGroup
        Get
            ' Every VAT-inclusive property calls through here, so the first VAT read triggers the
            ' cache lookup. Unlike Supplier, no SetDenyCreate is applied, and a different handler,
            ' PostingGroupIdChanged, is attached.
            If mPostingGroup Is Nothing Then
                mPostingGroup = PELLANOR.Cache(Of PostingGroup).GetID(mPostingGroupID)
                AddHandler mPostingGroup.IdChanged, AddressOf Me.PostingGroupIdChanged
            End If
            Return mPostingGroup
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n0", 50, "Saldo", False, False, False)> _
    Public Property Stock() As Decimal
        Get
            ' Articles without stock control report 0 without any lookup. Otherwise the first read
            ' runs RefreshStock, which also serves OrderCount and PurchaseOrderCount through the
            ' shared flag.
            If mStockControl Then
                If Not mStockFetched Then
                    RefreshStock()
                End If
                Return mStock
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            ' Direct stock edits are allowed only for articles without size/colour and below the
            ' serial-number-controlled type; the other cases throw WarningException and point the
            ' user to stock counting.
            If Not mUseSizeColor Then
                ' Relies on the enum's ordering: any SerialNumberType value below Sales
                ' counts as not serial controlled.
                If mSerialNumbers < SerialNumberType.Sales Then
                    ' Without stock control the assignment is silently ignored.
                    If mStockControl AndAlso value <> mStock Then
                        ' The difference is accumulated, not replaced: stock 10 set to 7 adds -3,
                        ' then set to 12 adds +5, leaving a net change of +2. The object is marked
                        ' changed by hand here because ChangeProperty is not used.
                        mStockChange += value - mStock
                        mStock = value
                        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
                        SetIsChanged(True)
                    End If
                Else
                    Throw New WarningException("Kan ikke endre saldo på en vare med serienr. Bruk varetelling")
                End If
            Else
                Throw New WarningException("Kan ikke endre saldo på en vare som bruker farge/størrelse. Bruk varetelling")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Serienrtype")> _
    Public Property SerialNumbers() As SerialNumberType
        Get
            Return mSerialNumbers
        End Get
        Set(ByVal value As SerialNumberType)
            If ChangeProperty(mSerialNumbers, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Siste varemottak", True)> _
    Public ReadOnly Property LastPurchaseOrderLine() As PurchaseOrderLine
        Get
            If mLastPurchaseOrderLine Is Nothing Then
                mLastPurchaseOrderLine = New PurchaseOrderLine()
                ' The filter starts with 1=0 so that only the subquery decides the match. It picks
                ' this article's newest line by id among lines of linetype 2 on purchase orders of
                ' ordertype 0. The result is cached in the field after the first read.
                mLastPurchaseOrderLine.Fetch("1=0 or PurchaseOrderLineId=(select top 1 purchaseorderlineid from purchaseorderlines inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid where ordertype=0 and articleid=" & mID & " and linetype=2 order by purchaseorderlineid desc)")
            End If
            Return mLastPurchaseOrderLine
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Siste telling", True)> _
    Public ReadOnly Property LastStockOrderLine() As StockOrderLine
        Get
            If mLastStockOrderLine Is Nothing Then
                mLastStockOrderLine = New StockOrderLine()
                ' Same pattern for stock counts, on ordertype 1 and linetype 1, but ordered by
                ' purchasedate, so the latest count by date wins rather than the highest id.
                mLastStockOrderLine.Fetch("1=0 or PurchaseOrderLineId=(select top 1 purchaseorderlineid from purchaseorderlines inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid where ordertype=1 and articleid=" & mID & " and linetype=1 order by purchasedate desc)")
            End If
            Return mLastStockOrderLine
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Siste salg", True)> _
    Public ReadOnly Property LastOrderLine() As OrderLine
        Get
            If mLastOrderLine Is Nothing Then
                mLastOrderLine = New OrderLine()
                ' Last sale means the highest order line id for this article on an order that has
                ' an invoice date, so uninvoiced orders are ignored.
                mLastOrderLine.Fetch("OrderLineId=(select top 1 orderlineid from orderlines where articleid=" & mID & " and orderid in (select orderid from orders where invoicedate is not null) order by orderlineid desc)")
            End If
            Return mLastOrderLine
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "NOBBnr")> _
    Public Property NobbNo() As String
        Get
            Return mNobbNo
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mNobbNo, Value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Prod. v.nr")> _
    Public Property ProducerArticleNo() As String
        Get
            Return mProducerArticleNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mProducerArticleNo, value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 40, "Lagerstyrt")> _
    Public Property StockControl() As Boolean
        Get
            Return mStockControl
        End Get
        Set(ByVal value As Boolean)
            ' Clearing mStockFetched makes the next Stock, OrderCount or PurchaseOrderCount read
            ' reload from RefreshStock. The empty-name notification refreshes every bound value,
            ' since Stock switches between 0 and the real figure.
            If ChangeProperty(mStockControl, value) Then
                mStockFetched = False
                OnPropertyChange(String.Empty)
                If mSizeColors IsNot Nothing Then
                    ' Makes views bound to the size/colour rows re-read their values after the
                    ' flag changes.
                    mSizeColors.ResetBindings()
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Oppdater utpris")> _
    Public Property UpdateOutPrice() As Boolean
        Get
            Return mUpdateOutPrice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mUpdateOutPrice, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Ikke spør om utpris")> _
    Public Property DoNotAskForPrice() As Boolean
        Get
            Return mDoNotAskForPrice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mDoNotAskForPrice, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Følgevarepris")> _
    Public Property ExtraArticlePrice() As String
        Get
            Return mExtraArticlePrice
        End Get
        Set(ByVal value As String)
            ' Accepts an empty string, or digits with an optional comma decimal part and an
            ' optional trailing percent sign: 25, 12,50 and 10% pass, while 12.50 and -5 raise the
            ' warning. A Nothing value makes IsMatch throw ArgumentNullException instead of the
            ' warning.
            Dim r As Regex = New Regex("^$|^\d+(,\d+)?%?$")

            If r.IsMatch(value) Then
                If ChangeProperty(mExtraArticlePrice, value) Then
                    OnPropertyChange()
                End If
            Else
                Throw New WarningException("Ugyldig verdi. Angi pris eller prosent")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Følgevare")> _
    Public ReadOnly Property ExtraArticle() As Article
        Get
            If mExtraArticle Is Nothing Then
                ' Built as a new Article by id rather than taken from a cache, so every article
                ' holds its own instance of its extra article. SetDenyCreate and the
                ' LinkedIdWithCheckChanged handler are applied once, on creation.
                mExtraArticle = New Article(mExtraArticleID)
                mExtraArticle.SetDenyCreate(True)
                AddHandler mExtraArticle.IdChanged, AddressOf Me.LinkedIdWithCheckChanged
            End If
            Return mExtraArticle
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Erstatningsvare")> _
    Public ReadOnly Property ReplacementArticle() As Article
        Get
            If mReplacementArticle Is Nothing Then
                ' Same lazy pattern and handler as ExtraArticle, keyed by mReplacementArticleID.
                mReplacementArticle = New Article(mReplacementArticleID)
                mReplacementArticle.SetDenyCreate(True)
                AddHandler mReplacementArticle.IdChanged, AddressOf Me.LinkedIdWithCheckChanged
            End If
            Return mReplacementArticle
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Beskrivelse på nett")> _
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Saldogrense på nett")> _
    Public Property WebStockLimit() As Decimal
        Get
            Return mWebStockLimit
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mWebStockLimit, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Synlig på nett")> _
    Public Property VisibleOnWeb() As Boolean
        Get
            Return mVisibleOnWeb
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mVisibleOnWeb, value) Then
                OnPropertyChange()
                ' Validation runs again after the flag changes so the article's validity reflects
                ' the new value.
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Bilde")> _
    Public Property Image() As System.Drawing.Image
        Get
            ' Loads only when no image is held, no load has been tried yet and the article already
            ' has a saved ID, so new articles return Nothing without a lookup.
            If mImage Is Nothing AndAlso Not mImageFetched AndAlso ID > 0 Then
                GetImage()
            End If
            Return mImage
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' The article owns the image it is given: a previous image is disposed when a
            ' different one replaces it. Reassigning the same instance keeps it alive.
            If mImage IsNot Nothing AndAlso mImage IsNot value Then
                mImage.Dispose()
            End If
            mImage = value
            mImageChanged = True
            nImageChanged = True
            ' HasImage is kept in line with whether an image is held, and its notification is
            ' raised only when that state actually flips.
            If mImage Is Nothing Then
                If ChangeProperty(mImageExists, False) Then
                    OnPropertyChange("HasImage")
                End If
            Else
                If ChangeProperty(mImageExists, True) Then
                    OnPropertyChange("HasImage")
                End If
            End If
            ' The object is marked changed even when the same image instance is reassigned,
            ' because ChangeProperty is not used for the image itself.
            SetIsChanged(True)
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
            OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Bilde eksisterer")> _
    Public ReadOnly Property HasImage() As Boolean
        Get
            Return mImageExists
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Selges som komponenter")> _
    Public Property SellAsComponents() As Boolean
        Get
            Return mSellAsComponents
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mSellAsComponents, value) Then
                ' The sales price and component cost, income and coverage are announced as changed
                ' with this flag, so bound views re-read them, and validation runs again.
                OnPropertyChange("SellAsComponents")
                OnPropertyChange("SalesPrice")
                OnPropertyChange("ComponentCost")
                OnPropertyChange("ComponentNetIncome")
                OnPropertyChange("ComponentNetCoverage")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Plukklisteskriver")> _
    Public Property PickingListPrinterType() As ArticlePickingListPrinter
        Get
            ' Stored as an integer field and cast to and from the enum on each access.
            Return CType(mPickingListPrinterType, ArticlePickingListPrinter)
        End Get
        Set(ByVal value As ArticlePickingListPrinter)
            If ChangeProperty(mPickingListPrinterType, CInt(value)) Then
                OnPropertyChange()
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.Normal, "n", 65, "DB", False, False, False)> _
    Public Property NetIncome() As Decimal
        Get
            ' Contribution in money: sales 150, purchase 90, freight 10 gives 50.
            Return mSalesPrice - PurchasePrice - Freight
        End Get
        Set(ByVal value As Decimal)
            ' Setting solves for the price through NetPrice: purchase 90, freight 10 and a target
            ' of 50 assign NetPrice 150.
            NetPrice = PurchasePrice + Freight + value
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.0", 40, "DG", False, False, False)> _
    Public Property NetCoverage() As Decimal
        Get
            If mSalesPrice <> 0 Then
                Return NetIncome / mSalesPrice * 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            ' Solves the price from the target coverage: costs of 100 and 25 give 100*100/75 =
            ' 133.33. Nothing is assigned when the value is unchanged, when costs are zero, or
            ' when the target is 100, which would divide by zero.
            If value <> NetCoverage Then
                If PurchasePrice + Freight <> 0 AndAlso value <> 100 Then
                    NetPrice = 100 * (PurchasePrice + Freight) / (100 - value)
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 65, "Alt.utpris")> _
    Public Property AlternativePrice() As Decimal
        Get
            Return mAlternativePrice
        End Get
        Set(ByVal value As Decimal)
            ' The range is checked before anything is stored, so an out-of-range value leaves
            ' mAlternativePrice as it was.
            If Convert.ToDouble(value) > 99999999.999 OrElse Convert.ToDouble(value) < -99999999.999 Then
                Throw New WarningException("Alt. utpris må være mellom -99 999 999,99 og 99 999 999,99")
            End If

            ' The VAT-inclusive and coverage figures are derived from this field, so they are
            ' announced alongside it.
            If ChangeProperty(mAlternativePrice, value) Then
                OnPropertyChange()
                OnPropertyChange("AlternativePriceWithVat")
                OnPropertyChange("AlternativePriceCoverage")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 65, "Alt.utpris ink.mva", False, False, False)> _
    Public Property AlternativePriceWithVat() As Decimal
        Get
            ' Same conversion and rounding as OfferPriceWithVat, applied to the alternative price.
            Return Decimal.Round(PostingGroup.ToVatPrice(mAlternativePrice, True, False, Me.mVatBase, PurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            AlternativePrice = PostingGroup.ToNetPrice(value, True, False, Me.mVatBase, PurchasePrice)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.0", 50, "DG alt.pris", False, False, False)> _
    Public ReadOnly Property AlternativePriceCoverage() As Decimal
        Get
            If mAlternativePrice <> 0 Then
                ' Same formula as OfferPriceCoverage, with the alternative price as the base; zero
                ' returns 0.
                Return (mAlternativePrice - PurchasePrice - Freight) / mAlternativePrice * 100
            Else
                Return 0
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 40, "Ingen rabatt")> _
    Public Property NoDiscount() As Boolean
        Get
            Return mNoDiscount
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mNoDiscount, value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Mva grunnlag")> _
    Public Property VatBase() As VatBase
        Get
            Return mVatBase
        End Get
        Set(ByVal value As VatBase)
            ' Every VAT-inclusive getter reads mVatBase, so each dependent price is announced when
            ' the base changes.
            If ChangeProperty(mVatBase, value) Then
                OnPropertyChange()
                OnPropertyChange("SuggestedPriceWithVat")
                OnPropertyChange("SalesPrice")
                OnPropertyChange("OfferPriceWithVat")
                OnPropertyChange("AlternativePriceWithVat")
                OnPropertyChange("SuggestedPriceWithVat")
                OnPropertyChange("AlternativePrice2WithVat")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Sist oppdatert")> _
    Public ReadOnly Property LastUpdate() As DateTime
        Get
            Return mLastUpdate
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 65, "Veiledende pris")> _
    Public Property SuggestedPrice() As Decimal
        Get
            Return mSuggestedPrice
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) > 99999999.999 OrElse Convert.ToDouble(value) < -99999999.999 Then
                Throw New WarningException("Veilpris må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            If ChangeProperty(mSuggestedPrice, value) Then
                OnPropertyChange()
                OnPropertyChange("SuggestedPriceWithVat")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 65, "Veiledende pris ink.mva", False, False, False)> _
    Public Property SuggestedPriceWithVat() As Decimal
        Get
            ' Unlike the other VAT prices, this passes AveragePurchasePrice rather than
            ' PurchasePrice to the VAT conversion, and the setter does the same.
            Return Decimal.Round(PostingGroup.ToVatPrice(mSuggestedPrice, True, False, mVatBase, AveragePurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)


            SuggestedPrice = PostingGroup.ToNetPrice(value, True, False, Me.VatBase, AveragePurchasePrice)

        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 40, "Vis Linjeinfo")> _
    Public Property ShowOrderLineInfo() As Boolean
        Get
            Return mShowOrderLineInfo
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mShowOrderLineInfo, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Lagerverdi")> _
    Public ReadOnly Property StockValue() As Decimal
        Get
            ' Stock read through the property, so it is 0 for articles without stock control and
            ' may trigger RefreshStock: stock 4 at an average of 25 gives 100.
            Return Stock * AveragePurchasePrice
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Varetillegg", False, True, True)> _
    Public ReadOnly Property ArticleAdditions() As PELLANOR.SmartList(Of ArticleAddition)
        Get
            If mArticleAdditions Is Nothing Then
                ' The list is created with this article as owner. Its change and validity events
                ' are routed to ListIsChanged and ListIsValidChanged so the article's state
                ' follows its additions.
                mArticleAdditions = New SmartList(Of ArticleAddition)(Me)
                AddHandler mArticleAdditions.IsChangedChanged, AddressOf Me.ListIsChanged
                AddHandler mArticleAdditions.IsValidChanged, AddressOf Me.ListIsValidChanged
            End If
            Return mArticleAdditions
        End Get
    End Property


    <ALTALIOAttribute(PropertyType.List, "", 100, "Farge/Str", False, True, True)> _
    Public ReadOnly Property SizeColors() As PELLANOR.SmartList(Of SizeColor)
        Get
            If mSizeColors Is Nothing Then
                ' Same ownership and event wiring as ArticleAdditions, for the size/colour
                ' variants.
                mSizeColors = New SmartList(Of SizeColor)(Me)
                AddHandler mSizeColors.IsChangedChanged, AddressOf Me.ListIsChanged
                AddHandler mSizeColors.IsValidChanged, AddressOf Me.ListIsValidChanged
            End If
            Return mSizeColors
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Bruk frg/str")> _
    Public Property UseSizeColor() As Boolean
        Get
            Return mUseSizeColor
        End Get

        Set(ByVal value As Boolean)
            ' The new value is kept even when a rule is broken. The old rule entry is dropped and
            ' re-evaluated from StockDetail, and CheckRules then processes whatever message was
            ' recorded.
            If ChangeProperty(mUseSizeColor, value) Then
                OnPropertyChange("UseSizeColor")
                mRules.Remove("UseSizeColor")
                ' UseSizeColor already holds the new value here. Switching off is blocked while
                ' any detail linked to a size/colour (ID above 0) has available stock, and Exit
                ' For stops at the first one because a single message suffices.
                If Not UseSizeColor Then
                    For Each sd As StockDetail In StockDetail
                        If sd.AvailableStock <> 0 AndAlso sd.SizeColor.ID > 0 Then
                            mRules("UseSizeColor") = "Kan ikke skru av bruk farge/størrelse. Det er saldoer på noen av dem"
                            Exit For
                        End If
                    Next
                Else
                    For Each sd As StockDetail In StockDetail
                        ' Switching on is blocked while stock sits on a detail with no size/colour
                        ' link (ID 0).
                        If sd.AvailableStock <> 0 AndAlso sd.SizeColor.ID = 0 Then
                            mRules("UseSizeColor") = "Kan ikke skru på bruk farge/størrelse. Det er saldo på varen som ikke har farge/størrelse kobling"
                            Exit For
                        End If
                    Next
                End If
                CheckRules()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Første EanNr", False, False, False)> _
    Public Property FirstEanNo() As String
        Get
            ' Mirrors the first entry in EanNos; with no entries it reads as an empty string.
            If EanNos.Count > 0 Then
                Return EanNos(0).Eannr
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            ' Overwrites the first entry when one exists; otherwise adds an entry only for
            ' non-blank input, so clearing the value with no entries adds nothing. With an empty
            ' list, a Nothing value fails on Trim.
            If EanNos.Count > 0 Then
                EanNos(0).Eannr = value
            Else
                If value.Trim <> String.Empty Then
                    EanNos.AddNew().Eannr = value
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n0", 50, "I best.")> _
    Public ReadOnly Property PurchaseOrderCount() As Decimal
        Get
            ' Shares mStockFetched with Stock, but unlike Stock it refreshes whether or not the
            ' article is stock controlled.
            If Not mStockFetched Then
                RefreshStock()
            End If
            Return mPurchaseOrderCount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n0", 50, "I ordre")> _
    Public ReadOnly Property OrderCount() As Decimal
        Get
            If Not mStockFetched Then
                RefreshStock()
            End If
            Return mOrderCount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Neste kjøpslinje", True)> _
    Public ReadOnly Property NextPurchaseOrderLine() As PurchaseOrderLine
        Get
            If mNextPurchaseOrderLine Is Nothing Then
                mNextPurchaseOrderLine = New PurchaseOrderLine
                ' Marked deny-create before the fetch. The filter takes the open line
                ' (ToRecieveAverage above 0, linetype 1, ordertype 0) with the earliest purchase
                ' date, which is the next expected delivery.
                mNextPurchaseOrderLine.SetDenyCreate(True)
                mNextPurchaseOrderLine.Fetch("1=0 or PurchaseOrderLineId=(select top 1 purchaseorderlineid from purchaseorderlines inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid where ordertype=0 and articleid=" & mID & " and linetype=1 and [ToRecieveAverage]>0 order by purchasedate asc)")
            End If
            Return mNextPurchaseOrderLine
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 110, "Serienr på lager")> _
    Public ReadOnly Property SerialNumbersInStock() As SmartList(Of SerialNumber)
        Get
            If mSerialNumbersInStock Is Nothing Then
                ' Serial numbers count as in stock while their OutID is 0 or null. The list is
                ' built once and kept, and SerialNumbersInStockString renders it through the
                ' list's ToString.
                mSerialNumbersInStock = New SmartList(Of SerialNumber)("ArticleID=" & mID & " and (OutID=0 or OutID is null)")
            End If
            Return mSerialNumbersInStock
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Serienrstreng")> _
    Public ReadOnly Property SerialNumbersInStockString() As String
        Get
            Return SerialNumbersInStock.ToString
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 50, "Vekt")> _
    Public Property Weight() As Decimal
        Get
            Return mWeight
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mWeight, value) Then OnPropertyChange()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Ordre")> _
    Public ReadOnly Property Orders() As PELLANOR.SmartList(Of Order)
        Get
            ' A new list is built on every read and not cached, so each access runs a query. An
            ' unsaved article, with mID 0 or less, gets an empty list. Orders count when they are
            ' of type 0, or of type 2 and not yet invoiced (InvoiceNo 0 or null).
            If mID > 0 Then
                Return New SmartList(Of Order)("(OrderType=0 or (OrderType=2 and (InvoiceNo=0 or InvoiceNo is null))) and OrderID in (Select OrderID from orderlines where ArticleID=" & mID & ")")
            Else
                Return New SmartList(Of Order)()
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Ordrelinjer")> _
    Public ReadOnly Property Orderlines() As PELLANOR.SmartList(Of OrderLine)
        Get
            If mID > 0 Then
                ' Same order filter as Orders, applied to the lines of this article rather than to
                ' whole orders.
                Return New SmartList(Of OrderLine)("ArticleID=" & mID & " and orderid in (select orderid from orders where OrderType=0 or (OrderType=2 and (InvoiceNo=0 or InvoiceNo is null)))")
            Else
                Return New SmartList(Of OrderLine)()
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Bestillinger")> _
    Public ReadOnly Property PurchaseOrders() As PELLANOR.SmartList(Of PurchaseOrder)
        Get
            If mID > 0 Then
                ' Open purchase orders are those with a supplier, not fully received, and holding
                ' a linetype-1 line for this article that still has quantity to receive.
                Return New SmartList(Of PurchaseOrder)("SupplierID > 0 and AllRecieved=0 and PurchaseOrderID in (Select distinct PurchaseOrderID from purchaseorderlines where ArticleID=" & mID & " and [ToRecieveAverage]>0 and linetype=1)")
            Else
                Return New SmartList(Of PurchaseOrder)()
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Bestillingslinjer")> _
    Public ReadOnly Property PurchaseOrderLines() As PELLANOR.SmartList(Of PurchaseOrderLine)
        Get
            If mID > 0 Then
                ' The line-level view of PurchaseOrders: the same conditions, applied to this
                ' article's lines.
                Return New SmartList(Of PurchaseOrderLine)("ArticleID=" & mID & " and [ToRecieveAverage]>0 and linetype=1 and PurchaseOrderId in (Select PurchaseOrderId from PurchaseOrders where SupplierID > 0 and AllRecieved=0)")
            Else
                Return New SmartList(Of PurchaseOrderLine)()
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Antall fra vekt")> _
    Public Property CountFromScale() As Boolean
        Get
            Return mCountFromScale
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mCountFromScale, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Alt.mva pris")> _
    Public Property AlternativePrice2() As System.Decimal
        Get
            Return mAlternativePrice2
        End Get
        Set(ByVal value As System.Decimal)
            If Convert.ToDouble(value) > 99999999.999 OrElse Convert.ToDouble(value) < -99999999.999 Then
                Throw New WarningException("Alt.mva pris må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            If ChangeProperty(mAlternativePrice2, value) Then
                OnPropertyChange()
                OnPropertyChange("AlternativePrice2WithVat")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Alt.mva pris ink.mva", False, False, False)> _
    Public Property AlternativePrice2WithVat() As System.Decimal
        Get
            ' Unlike the other VAT prices, this passes True as the third flag to both ToVatPrice
            ' and ToNetPrice.
            Return Decimal.Round(PostingGroup.ToVatPrice(mAlternativePrice2, True, True, Me.mVatBase, PurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As System.Decimal)
            AlternativePrice2 = PostingGroup.ToNetPrice(value, True, True, mVatBase, PurchasePrice)
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Normal, "", 70, "Skriv etiketter")> _
    Public Property PrintLabels() As ArticleLabelPrint
        Get
            Return mPrintLabels
        End Get
        Set(ByVal value As ArticleLabelPrint)
            ' Change notification depends only on ChangeProperty; no other property is announced
            ' with the label setting.
            If ChangeProperty(mPrintLabels, value) Then
                OnPropertyChange()
            End If
        End Set
    End Property
#End Region


End Class
