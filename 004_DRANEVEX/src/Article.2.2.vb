' Adds the offer, pricing, stock, supplier and related-record properties of the Article business
' object. Most setters go through ChangeProperty and raise OnPropertyChange only when the stored
' field actually changes. Some of them also raise notifications for derived values that read the
' same fields. Derived prices (offer discount, coverage percentages, with-VAT prices, margin) are
' computed on every read from mSalesPrice, mOfferPrice, PurchasePrice, Freight and PostingGroup
' rather than stored. Linked objects, stock figures and single related lines are loaded lazily on
' first read and kept in their backing fields. The Orders and purchase list properties build a
' fresh query-backed SmartList on each read.
Imports System.ComponentModel
Imports System.Drawing
Imports PELLANOR

Partial Public Class Article
    Inherits ObjectBase
    Implements IDisposable, IDataErrorInfo, IActivePassive(Of ArticleStatusEnum)

    ''' <summary>
    ''' Kan beregnes som (nettopris-tilbudspris)*100/prisen. Nettopris forstås her om salgspris-DB
    ''' </summary>
    <ALTALIO(PropertyType.__, "n", 100, "Tilbud i rabatt%", False, False, False)>
    Public Property OfferAsDiscountPercent As Decimal
        Get
            ' A zero sales price would make the formula below divide by zero, so the percentage is
            ' reported as 0.
            If mSalesPrice = 0 Then
                Return 0
            Else
                ' Example: sales price 200 and offer price 150 gives 100 * (200 - 150) / 200 = 25
                ' percent.
                Return (100 * (mSalesPrice - mOfferPrice)) / mSalesPrice
            End If
        End Get
        Set(ByVal value As Decimal)
            ' Converts the percentage back into an offer price, so a value of 25 on a sales price
            ' of 200 stores 200 * 75 / 100 = 150. With a zero sales price, any percentage yields
            ' an offer price of 0. The change is raised with an empty name rather than one
            ' property name, because the offer price feeds several derived properties.
            If ChangeProperty(mOfferPrice, mSalesPrice * (100 - value) / 100) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    ''' <summary>
    ''' The getter turns the stored net offer price into a with-VAT price through PostingGroup,
    ''' using the article's VAT base and PurchasePrice. The setter does the reverse with the same
    ''' arguments.
    ''' </summary>
    <ALTALIO(PropertyType.__, "n", 100, "Tilbudspris ink.mva", False, False, False)>
    Public Property OfferPriceWithVat As Decimal
        Get
            ' Rounds to two decimals with midpoint away from zero, so a computed 10.005 shows as
            ' 10.01. Reading this loads PostingGroup if it is not loaded yet.
            Return Decimal.Round(PostingGroup.ToVatPrice(mOfferPrice, True, False, mVatBase, PurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            ' Assigns through the OfferPrice property rather than the field, so whatever handling
            ' that property has also applies to prices entered with VAT.
            OfferPrice = PostingGroup.ToNetPrice(value, True, False, mVatBase, PurchasePrice)
        End Set
    End Property

    'Dersom denne endres, skal det også endres på linjeinfo, OfferCoverage boolsk felt.
    <ALTALIO(PropertyType.__, "0.0", 50, "DG tilbud", False, False, False)>
    Public ReadOnly Property OfferPriceCoverage As Decimal
        Get
            If mOfferPrice <> 0 Then
                ' Offer margin as a percent of the offer price. An offer of 150, purchase price
                ' 100 and freight 5 give (150 - 100 - 5) / 150 * 100 = 30. A zero offer price
                ' returns 0 instead of dividing by zero.
                Return ((mOfferPrice - PurchasePrice - Freight) / mOfferPrice) * 100
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tilbud gyldighet fom
    ''' </summary>
    <ALTALIO(PropertyType.__, "d", 100, "Tilbud gyldig fra")>
    Public Property StartOfferPrice As DateTime
        Get
            Return mStartOfferPrice
        End Get
        Set(ByVal value As DateTime)
            If ChangeProperty(mStartOfferPrice, value) Then OnPropertyChange("StartOfferPrice")
        End Set
    End Property

    ''' <summary>
    ''' Tilbud gyldig tom
    ''' </summary>
    <ALTALIO(PropertyType.__, "d", 100, "Tilbud gyldig til")>
    Public Property StopOfferPrice As DateTime
        Get
            Return mStopOfferPrice
        End Get
        Set(ByVal value As DateTime)
            If ChangeProperty(mStopOfferPrice, value) Then OnPropertyChange("StopOfferPrice")
        End Set
    End Property

    ''' <summary>
    ''' Angir om dagens dato ligger innenfor StartOfferPrice og StopOfferPrice
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    <ALTALIO(PropertyType.__, "", 70, "Tilbud aktivt nå")>
    Public ReadOnly Property OfferPriceValid As Boolean
        Get
            ' True only when an offer price is set and the current moment lies inside the
            ' inclusive start..stop range. Date.Now carries the time of day, so a stop value at
            ' midnight ends the offer as that day begins. An offer price of 0 counts as no offer,
            ' whatever the dates.
            If mOfferPrice <> 0 AndAlso mStartOfferPrice <= Date.Now AndAlso mStopOfferPrice >= Date.Now Then Return True Else Return False
        End Get
    End Property


    <ALTALIO(PropertyType.__, "", 100, "Pakningsantall")>
    Public Property PackingCount As Integer
        Get
            Return mPackingCount
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mPackingCount, value) Then OnPropertyChange("PackingCount")
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 40, "Best. antall")>
    Public Property PurchaseCount As Decimal
        Get
            Return mPurchaseCount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mPurchaseCount, value) Then OnPropertyChange("PurchaseCount")
        End Set
    End Property

    ''' <summary>
    ''' Returnerer referansen til linket leverandør
    ''' </summary>
    <ALTALIO(PropertyType.obj, "", 100, "Leverandør")>
    Public ReadOnly Property Supplier As Supplier
        Get
            ' The supplier is taken from Cache by mSupplierID on first read and kept. The
            ' IdChanged handler is attached in this same branch, so it is attached once per cached
            ' instance.
            If mSupplier Is Nothing Then
                mSupplier = Cache(Of Supplier).GetID(mSupplierID)
                ' SetDenyCreate(True) is applied to the linked supplier before it is handed out.
                mSupplier.SetDenyCreate(True)
                ' A change of the supplier's ID is routed to LinkedIdChanged on this article.
                AddHandler mSupplier.IdChanged, AddressOf Me.LinkedIdChanged
            End If
            Return mSupplier
        End Get
    End Property


    <ALTALIO(PropertyType.__, "", 100, "Lev. varenr")>
    Public Property SupplierArticleNo As String
        Get
            Return mSupplierArticleNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mSupplierArticleNo, value) Then OnPropertyChange("SupplierArticleNo")
        End Set
    End Property

    <ALTALIO(PropertyType.obj, "", 100, "Hovedgruppe")>
    Public ReadOnly Property PostingGroup As PostingGroup
        Get
            ' Loaded from Cache by mPostingGroupID on first read. Every with-VAT price property
            ' calls through this, so reading any of them loads the posting group.
            If mPostingGroup Is Nothing Then
                mPostingGroup = Cache(Of PostingGroup).GetID(mPostingGroupID)
                ' ID changes of the posting group go to PostingGroupIdChanged rather than the
                ' generic LinkedIdChanged used for the supplier.
                AddHandler mPostingGroup.IdChanged, AddressOf Me.PostingGroupIdChanged
            End If
            Return mPostingGroup
        End Get
    End Property


    <ALTALIO(PropertyType.__, "n0", 50, "Saldo", False, False, False)>
    Public Property Stock As Decimal
        Get
            ' Without stock control the balance reads as 0 regardless of mStock. With it, the
            ' first read calls RefreshStock while mStockFetched is false. StockControl's setter
            ' clears that flag, so the next read fetches again.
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
            ' Manual balance edits raise a WarningException when the article uses size/color or
            ' when SerialNumbers is 2 or higher, pointing the user to a stock count instead. For
            ' other articles the edit is silently ignored while stock control is off.
            If Not mUseSizeColor Then
                If mSerialNumbers < 2 Then
                    If mStockControl Then
                        If value <> mStock Then
                            ' The difference is accumulated rather than replaced. Starting at
                            ' mStock 10, setting 7 then 9 adds -3 and then +2, so mStockChange
                            ' ends at -1.
                            mStockChange += value - mStock
                            mStock = value
                            ' This setter does not use ChangeProperty, so it sets the object state
                            ' and changed flag itself. It raises no property change notification.
                            SetObjectState(ObjectStateEnum._modified)
                            SetIsChanged(True)
                        End If
                    End If
                Else
                    Throw New WarningException("Kan ikke endre saldo på en vare med serienr. Bruk varetelling")
                End If
            Else
                Throw New WarningException("Kan ikke endre saldo på en vare som bruker farge/størrelse. Bruk varetelling")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Definerer hvilken type artikkel dette er.
    ''' </summary>
    ''' <value>SerialNumberType</value>
    ''' <returns>SerialNumberType</returns>
    <ALTALIO(PropertyType.__, "", 100, "Serienrtype")>
    Public Property SerialNumbers As SerialNumberType
        Get
            Return mSerialNumbers
        End Get
        Set(ByVal value As SerialNumberType)
            If ChangeProperty(mSerialNumbers, value) Then OnPropertyChange("SerialNumbers")
        End Set
    End Property


    <ALTALIO(PropertyType.obj, "", 100, "Siste varemottak", True)>
    Public ReadOnly Property LastPurchaseOrderLine As PurchaseOrderLine
        Get
            ' Filled once per instance: the filter picks the highest purchaseorderlineid among
            ' linetype 2 lines for this article on ordertype 0 orders. The leading "1=0 or" term
            ' leaves the subquery as the only real condition. The object is assigned before Fetch,
            ' so it stays cached and later reads do not query again, even when nothing matched.
            If mLastPurchaseOrderLine Is Nothing Then
                mLastPurchaseOrderLine = New PurchaseOrderLine
                mLastPurchaseOrderLine.Fetch("1=0 or PurchaseOrderLineId=(select top 1 purchaseorderlineid from purchaseorderlines inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid where ordertype=0 and articleid=" & mID & " and linetype=2 order by purchaseorderlineid desc)")
            End If
            Return mLastPurchaseOrderLine
        End Get
    End Property

    <ALTALIO(PropertyType.obj, "", 100, "Siste telling", True)>
    Public ReadOnly Property LastStockOrderLine As StockOrderLine
        Get
            ' Cached like LastPurchaseOrderLine, but picks the line with the latest purchasedate
            ' among linetype 1 lines on ordertype 1 orders for this article.
            If mLastStockOrderLine Is Nothing Then
                mLastStockOrderLine = New StockOrderLine
                mLastStockOrderLine.Fetch("1=0 or PurchaseOrderLineId=(select top 1 purchaseorderlineid from purchaseorderlines inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid where ordertype=1 and articleid=" & mID & " and linetype=1 order by purchasedate desc)")
            End If
            Return mLastStockOrderLine
        End Get
    End Property

    <ALTALIO(PropertyType.obj, "", 100, "Siste salg", True)>
    Public ReadOnly Property LastOrderLine As OrderLine
        Get
            ' The last sale is the highest orderlineid for this article among orders that have an
            ' invoice date. Uninvoiced orders are therefore not counted. The result is cached
            ' after the first read.
            If mLastOrderLine Is Nothing Then
                mLastOrderLine = New OrderLine
                mLastOrderLine.Fetch("OrderLineId=(select top 1 orderlineid from orderlines where articleid=" & mID & " and orderid in (select orderid from orders where invoicedate is not null) order by orderlineid desc)")
            End If
            Return mLastOrderLine
        End Get
    End Property


    <ALTALIO(PropertyType.__, "", 100, "NOBBnr")>
    Public Property NobbNo As String
        Get
            Return mNobbNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mNobbNo, value) Then OnPropertyChange("NobbNo")
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Prod. v.nr")>
    Public Property ProducerArticleNo As String
        Get
            Return mProducerArticleNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mProducerArticleNo, value) Then OnPropertyChange("ProducerArticleNo")
        End Set
    End Property

    ''' <summary>
    ''' Holder styr på hvorvidt varen er lagerstyrt eller ikke
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    <ALTALIO(PropertyType.__, "", 40, "Lagerstyrt")>
    Public Property StockControl As Boolean
        Get
            Return mStockControl
        End Get
        Set(ByVal value As Boolean)
            ' On a real change, mStockFetched is cleared so Stock, OrderCount and
            ' PurchaseOrderCount fetch again on their next read. An empty-name change is raised
            ' because Stock and StockValue depend on this flag.
            If ChangeProperty(mStockControl, value) Then
                mStockFetched = False
                OnPropertyChange(String.Empty)
                ' Bindings are reset only for a SizeColors list that is already loaded; the list
                ' is not created just for this call.
                If Not mSizeColors Is Nothing Then mSizeColors.ResetBindings()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sett true dersom utprisen skal fastsettes manuelt. False dersom utprisregler skal brukes.
    ''' </summary>
    <ALTALIO(PropertyType.__, "", 100, "Oppdater utpris")>
    Public Property UpdateOutPrice As Boolean
        Get
            Return mUpdateOutPrice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mUpdateOutPrice, value) Then OnPropertyChange("UpdateOutPrice")
        End Set
    End Property

    ''' <summary>
    ''' Brukes for varer som ikke skal priskalkuleres
    ''' </summary>
    <ALTALIO(PropertyType.__, "", 100, "Ikke spør om utpris")>
    Public Property DoNotAskForPrice As Boolean
        Get
            Return mDoNotAskForPrice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mDoNotAskForPrice, value) Then OnPropertyChange("DoNotAskForPrice")
        End Set
    End Property

    ''' <summary>
    ''' Legges inn i Expressa som tilleggstekst for å få ut andre følgevareinnkjøpspriser i programmet
    ''' Må være formatert på følgende måte:
    ''' A.  null
    ''' B.  x (f.eks. 10,12 e.l.)
    ''' C.  x% (f.eks. 12,5% e.l.)
    ''' </summary>
    <ALTALIO(PropertyType.__, "", 100, "Følgevarepris")>
    Public Property ExtraArticlePrice As String
        Get
            Return mExtraArticlePrice
        End Get
        Set(ByVal value As String)
            ' Accepts an empty string, a whole number, or a number with a comma decimal part,
            ' optionally followed by %. For example "10", "10,12" and "12,5%" pass, while "10.12",
            ' " 10" and "-5" do not. Regex.IsMatch throws ArgumentNullException for Nothing.
            Dim rgxNumericAndPrc As New System.Text.RegularExpressions.Regex("^$|^\d+(,\d+)?%?$")
            If rgxNumericAndPrc.IsMatch(value) Then
                If ChangeProperty(mExtraArticlePrice, value) Then OnPropertyChange("ExtraArticlePrice")
            Else
                ' A rejected value leaves mExtraArticlePrice unchanged and raises no notification.
                Throw New WarningException("Ugyldig verdi. Angi pris eller prosent")
            End If
        End Set
    End Property


    <ALTALIO(PropertyType.obj, "", 100, "Følgevare")>
    Public ReadOnly Property ExtraArticle As Article
        Get
            ' Unlike Supplier, the linked article is constructed directly from mExtraArticleID
            ' instead of being taken from Cache. Its ID changes go to LinkedIdWithCheckChanged.
            If mExtraArticle Is Nothing Then
                mExtraArticle = New Article(mExtraArticleID)
                mExtraArticle.SetDenyCreate(True)
                AddHandler mExtraArticle.IdChanged, AddressOf Me.LinkedIdWithCheckChanged
            End If
            Return mExtraArticle
        End Get
    End Property


    <ALTALIO(PropertyType.obj, "", 100, "Erstatningsvare")>
    Public ReadOnly Property ReplacementArticle As Article
        Get
            ' Built the same way as ExtraArticle, from mReplacementArticleID, and shares the same
            ' ID-change handler.
            If mReplacementArticle Is Nothing Then
                mReplacementArticle = New Article(mReplacementArticleID)
                mReplacementArticle.SetDenyCreate(True)
                AddHandler mReplacementArticle.IdChanged, AddressOf Me.LinkedIdWithCheckChanged
            End If
            Return mReplacementArticle
        End Get
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Beskrivelse på nett")>
    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then OnPropertyChange("Description")
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Saldogrense på nett")>
    Public Property WebStockLimit As Decimal
        Get
            Return mWebStockLimit
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mWebStockLimit, value) Then OnPropertyChange("WebStockLimit")
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Synlig på nett")>
    Public Property VisibleOnWeb As Boolean
        Get
            Return mVisibleOnWeb
        End Get
        Set(ByVal value As Boolean)
            ' ValidateMe runs after the notification, so validation sees the new visibility value.
            If ChangeProperty(mVisibleOnWeb, value) Then
                OnPropertyChange("VisibleOnWeb")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Bilde")>
    Public Property Image As Image
        Get
            ' GetImage is called only while no image is held, mImageFetched is false and the
            ' article has a positive ID. Unsaved articles therefore never query for an image.
            If mImage Is Nothing AndAlso Not mImageFetched AndAlso ID > 0 Then
                GetImage()
            End If
            Return mImage
        End Get
        Set(value As Image)
            ' The previous image is disposed unless the same instance is assigned again. A caller
            ' must not keep using an image it has replaced.
            If mImage IsNot Nothing AndAlso mImage IsNot value Then
                mImage.Dispose()
            End If
            mImage = value
            ' Both change flags and the modified state are set on every assignment, including
            ' assigning the same image again. HasImage is raised only when mImageExists flips
            ' between set and not set.
            mImageChanged = True
            nImageChanged = True
            If mImage Is Nothing Then
                If ChangeProperty(mImageExists, False) Then OnPropertyChange("HasImage")
            Else
                If ChangeProperty(mImageExists, True) Then OnPropertyChange("HasImage")
            End If
            SetIsChanged(True)
            SetObjectState(ObjectStateEnum._modified)
            OnPropertyChange("Image")
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Bilde eksisterer")>
    Public ReadOnly Property HasImage As Boolean
        Get
            Return mImageExists
        End Get
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Selges som komponenter")>
    Public Property SellAsComponents As Boolean
        Get
            Return mSellAsComponents
        End Get
        Set(value As Boolean)
            ' Besides its own name, this raises SalesPrice and the three component figures so
            ' views showing them refresh, and then reruns ValidateMe.
            If ChangeProperty(mSellAsComponents, value) Then
                OnPropertyChange("SellAsComponents")
                OnPropertyChange("SalesPrice")
                OnPropertyChange("ComponentCost")
                OnPropertyChange("ComponentNetIncome")
                OnPropertyChange("ComponentNetCoverage")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Plukklisteskriver")>
    Public Property PickingListPrinterType As ArticlePickingListPrinter
        Get
            ' Stored as an Integer and cast to the enum on read. Because CInt is used on write,
            ' any integer value of the enum is stored, named or not.
            Return CType(mPickingListPrinterType, ArticlePickingListPrinter)
        End Get
        Set(ByVal value As ArticlePickingListPrinter)
            If ChangeProperty(mPickingListPrinterType, CInt(value)) Then
                OnPropertyChange("PickingListPrinterType")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.__, "n", 65, "DB", False, False, False)>
    Public Property NetIncome As Decimal
        Get
            ' Margin in currency: sales price 200, purchase price 120 and freight 10 give 70.
            Return mSalesPrice - PurchasePrice - Freight
        End Get
        Set(value As Decimal)
            ' Setting a margin sets NetPrice to cost plus margin. A margin of 70 with purchase
            ' price 120 and freight 10 sets NetPrice to 200.
            NetPrice = PurchasePrice + Freight + value
        End Set
    End Property

    <ALTALIO(PropertyType.__, "0.0", 40, "DG", False, False, False)>
    Public Property NetCoverage As Decimal
        Get
            ' Margin as a percent of the sales price: 70 / 200 * 100 = 35. A zero sales price
            ' returns 0.
            If mSalesPrice <> 0 Then
                Return (NetIncome / mSalesPrice) * 100
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            '30.11.2019 - Når dette settes i delta payload på peker på feltet, OrderLineInfo.NetCoverage_, som ikke finnes, og oppdateringen ignoreres. Hvis derimot denne endres, skal også linjeinfo, NetCoverage_ feltet endres.
            If value <> NetCoverage AndAlso PurchasePrice + Freight <> 0 AndAlso value <> 100 Then
                ' Solves for the price that yields the requested coverage: cost 130 and value 35
                ' give 100 * 130 / 65 = 200. The update is skipped when the value equals the
                ' current coverage, when cost is zero, or when the value is 100, which would
                ' divide by zero.
                NetPrice = (100 * (PurchasePrice + Freight)) / (100 - value)
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.__, "n", 65, "Alt.utpris")>
    Public Property AlternativePrice() As Decimal 'Note: Added AlternativePrice:Although this is the PriceOut, but this is not suggested price. AlternativePrice will be the price given by the vendor.
        Get
            Return mAlternativePrice
        End Get
        Set(ByVal Value As Decimal)
            ' The range check runs before ChangeProperty, so an out-of-range value raises a
            ' WarningException and leaves mAlternativePrice untouched.
            If Value > 99999999.99 OrElse Value < -99999999.99 Then Throw New WarningException("Alt. utpris må være mellom -99 999 999,99 og 99 999 999,99")
            ' Also raises the with-VAT price and coverage properties, which are derived from this
            ' field.
            If ChangeProperty(mAlternativePrice, Value) Then
                OnPropertyChange("AlternativePrice")
                OnPropertyChange("AlternativePriceWithVat")
                OnPropertyChange("AlternativePriceCoverage")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.__, "n", 65, "Alt.utpris ink.mva", False, False, False)>
    Public Property AlternativePriceWithVat() As Decimal
        Get
            ' Converted and rounded like OfferPriceWithVat, with PurchasePrice as the cost
            ' argument. The setter passes the same arguments to ToNetPrice.
            Return Decimal.Round(PostingGroup.ToVatPrice(mAlternativePrice, True, False, mVatBase, PurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            AlternativePrice = PostingGroup.ToNetPrice(value, True, False, mVatBase, PurchasePrice)
        End Set
    End Property

    <ALTALIO(PropertyType.__, "0.0", 50, "DG alt.pris", False, False, False)>
    Public ReadOnly Property AlternativePriceCoverage() As Decimal
        Get
            If mAlternativePrice <> 0 Then
                ' Alternative price 200 with purchase price 120 and freight 10 gives (200 - 120 -
                ' 10) / 200 * 100 = 35. A zero alternative price returns 0.
                Return ((mAlternativePrice - PurchasePrice - Freight) / mAlternativePrice) * 100
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Angir om ordrelinjer for denne varen skal ha diskonterbart felt satt til false eller ikke
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    <ALTALIO(PropertyType.__, "", 40, "Ingen rabatt")>
    Public Property NoDiscount As Boolean
        Get
            Return mNoDiscount
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mNoDiscount, value) Then OnPropertyChange("NoDiscount")
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Mva grunnlag")>
    Public Property VatBase As VatBase
        Get
            Return mVatBase
        End Get
        Set(ByVal value As VatBase)
            ' A new VAT base changes every with-VAT figure, so those properties are raised
            ' together with SalesPrice.
            If ChangeProperty(mVatBase, value) Then
                OnPropertyChange("VatBase")
                OnPropertyChange("SuggestedPriceWithVat")
                OnPropertyChange("SalesPrice")
                OnPropertyChange("OfferPriceWithVat")
                OnPropertyChange("AlternativePriceWithVat")
                OnPropertyChange("SuggestedPriceWithVat")
                OnPropertyChange("AlternativePrice2WithVat")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Sist oppdatert")>
    Public ReadOnly Property LastUpdate As DateTime
        Get
            Return mLastUpdate
        End Get
    End Property

    <ALTALIO(PropertyType.__, "n", 65, "Veiledende pris")>
    Public Property SuggestedPrice() As Decimal
        Get
            Return mSuggestedPrice
        End Get
        Set(ByVal Value As Decimal)
            ' Same bounds as AlternativePrice. An out-of-range value raises a WarningException
            ' before anything is stored.
            If Value > 99999999.99 OrElse Value < -99999999.99 Then Throw New WarningException("Veilpris må være mellom -99 999 999,99 og 99 999 999,99")
            If ChangeProperty(mSuggestedPrice, Value) Then
                OnPropertyChange("SuggestedPrice")
                OnPropertyChange("SuggestedPriceWithVat")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.__, "n", 65, "Veiledende pris ink.mva", False, False, False)>
    Public Property SuggestedPriceWithVat() As Decimal
        Get
            ' Passes AveragePurchasePrice as the cost argument, where the offer and alternative
            ' prices pass PurchasePrice. The setter uses the same cost, so entering a with-VAT
            ' value and reading it back goes through matching conversions.
            Return Decimal.Round(PostingGroup.ToVatPrice(mSuggestedPrice, True, False, mVatBase, AveragePurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            SuggestedPrice = PostingGroup.ToNetPrice(value, True, False, VatBase, AveragePurchasePrice)
        End Set
    End Property

    ''' <summary>
    ''' Angir om linjeinfoen skal vises i ordre
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    <ALTALIO(PropertyType.__, "", 40, "Vis Linjeinfo")>
    Public Property ShowOrderLineInfo As Boolean
        Get
            Return mShowOrderLineInfo
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mShowOrderLineInfo, value) Then OnPropertyChange("ShowOrderLineInfo")
        End Set
    End Property

    <ALTALIO(PropertyType.__, "n", 100, "Lagerverdi")>
    Public ReadOnly Property StockValue As Decimal
        Get
            ' Stock reads 0 without stock control, so the value is then 0 as well. Reading this
            ' may trigger RefreshStock through Stock.
            Return Stock * AveragePurchasePrice
        End Get
    End Property

    ''' <summary>
    ''' ArticleAdditions lists all -and only- the articles that are to be added to QtyDelivered to ToDeliverCount
    ''' </summary>
    <ALTALIO(PropertyType.lst, "", 100, "Varetillegg", False, True, True)>
    Public ReadOnly Property ArticleAdditions As SmartList(Of ArticleAddition)
        Get
            ' Created empty on first read with this article as owner; no query is run here. The
            ' two handlers pass the list's changed and validity states to ListIsChanged and
            ' ListIsValidChanged.
            If mArticleAdditions Is Nothing Then
                mArticleAdditions = New SmartList(Of ArticleAddition)(Me)
                AddHandler mArticleAdditions.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mArticleAdditions.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mArticleAdditions
        End Get
    End Property

    <ALTALIO(PropertyType.lst, "", 100, "Farge/Str", False, True, True)>
    Public ReadOnly Property SizeColors As SmartList(Of SizeColor)
        Get
            ' Created and wired the same way as ArticleAdditions. The StockControl setter resets
            ' its bindings only once it exists.
            If mSizeColors Is Nothing Then
                mSizeColors = New SmartList(Of SizeColor)(Me)
                AddHandler mSizeColors.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mSizeColors.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mSizeColors
        End Get
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Bruk frg/str")>
    Public Property UseSizeColor As Boolean
        Get
            Return mUseSizeColor
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mUseSizeColor, value) Then
                OnPropertyChange("UseSizeColor")
                ' The old rule message is removed first and set again only if a conflict is found,
                ' so a message does not outlive the state that caused it. The new flag value is
                ' stored even when a conflict is recorded; CheckRules then processes mRules.
                mRules.Remove("UseSizeColor")
                ' UseSizeColor already holds the new value here. Switching off is blocked while
                ' any stock detail tied to a size/color (ID > 0) has available stock.
                If Not UseSizeColor Then
                    For Each sd As StockDetail In StockDetail
                        If sd.AvailableStock <> 0 AndAlso sd.SizeColor.ID > 0 Then
                            mRules("UseSizeColor") = "Kan ikke skru av bruk farge/størrelse. Det er saldoer på noen av dem"
                            Exit For
                        End If
                    Next
                Else
                    ' Switching on is blocked while available stock sits on a stock detail with no
                    ' size/color (ID 0).
                    For Each sd As StockDetail In StockDetail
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

    <ALTALIO(PropertyType.__, "", 100, "Første EanNr", False, False, False)>
    Public Property FirstEanNo As String
        Get
            ' Acts as a view of the first entry in EanNos, through its lu member. An empty list
            ' reads as an empty string.
            If EanNos.Count > 0 Then
                Return EanNos(0).lu
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            ' An existing first entry is overwritten even with a blank value. With no entries, a
            ' new one is added only for non-blank input, and Trim throws if value is Nothing.
            If EanNos.Count > 0 Then
                EanNos(0).lu = value
            Else
                If value.Trim <> String.Empty Then EanNos.AddNew.lu = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Angir antall varer som allerede er bestilt fra leverandøren
    ''' </summary>
    <ALTALIO(PropertyType.__, "n0", 50, "I best.")>
    Public ReadOnly Property PurchaseOrderCount As Decimal
        Get
            ' Both counts come from RefreshStock and share the mStockFetched flag with Stock.
            ' Unlike Stock, they are fetched whether or not stock control is on.
            If Not mStockFetched Then RefreshStock()
            Return mPurchaseOrderCount
        End Get
    End Property

    <ALTALIO(PropertyType.__, "n0", 50, "I ordre")>
    Public ReadOnly Property OrderCount As Decimal
        Get
            If Not mStockFetched Then RefreshStock()
            Return mOrderCount
        End Get
    End Property

    ''' <summary>
    ''' Angir neste bestillingsordre på lager
    ''' </summary>
    <ALTALIO(PropertyType.obj, "", 100, "Neste kjøpslinje", True)>
    Public ReadOnly Property NextPurchaseOrderLine As PurchaseOrderLine
        Get
            ' Cached after the first read: a linetype 1 line on an ordertype 0 order for this
            ' article that still has ToRecieveAverage above 0.
            If mNextPurchaseOrderLine Is Nothing Then
                mNextPurchaseOrderLine = New PurchaseOrderLine
                mNextPurchaseOrderLine.SetDenyCreate(True)
                mNextPurchaseOrderLine.Fetch("1=0 or PurchaseOrderLineId=(select top 1 purchaseorderlineid from purchaseorderlines inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid where ordertype=0 and articleid=" & mID & " and linetype=1 and [ToRecieveAverage]>0) order by purchasedate asc")
            End If
            Return mNextPurchaseOrderLine
        End Get
    End Property

    ''' <summary>
    ''' Angir alle serienr artikler som er på lager
    ''' </summary>
    <ALTALIO(PropertyType.lst, "", 110, "Serienr på lager")>
    Public ReadOnly Property SerialNumbersInStock As SmartList(Of SerialNumber)
        Get
            If mSerialNumbersInStock Is Nothing Then
                ' Built once from a query for this article's serial numbers whose OutID is 0 or
                ' null, then kept. SerialNumbersInStockString reads this same cached list.
                mSerialNumbersInStock = New SmartList(Of SerialNumber)("ArticleID=" & mID & " and (OutID=0 or OutID is null)")
            End If
            Return mSerialNumbersInStock
        End Get
    End Property

    <ALTALIO(PropertyType.__, "", 100, "Serienrstreng")>
    Public ReadOnly Property SerialNumbersInStockString As String
        Get
            ' The text comes from the SmartList's ToString, and the list is loaded on first use if
            ' needed.
            Return SerialNumbersInStock.ToString
        End Get
    End Property

    ''' <summary>
    ''' Angir vekten på 1 stk av varen
    ''' </summary>
    ''' <value>Decimal</value>
    ''' <returns>Decimal</returns>
    <ALTALIO(PropertyType.__, "0.###", 50, "Vekt")>
    Public Property Weight As Decimal
        Get
            Return mWeight
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mWeight, value) Then OnPropertyChange("Weight")
        End Set
    End Property

    <ALTALIO(PropertyType.lst, "", 100, "Ordre")>
    Public ReadOnly Property Orders As SmartList(Of Order)
        Get
            ' An unsaved article (ID 0 or less) gets an empty list without a query. Otherwise each
            ' read builds a new list of ordertype 0 orders, or ordertype 2 orders with no invoice
            ' number, that contain a line for this article.
            If mID > 0 Then
                Return New SmartList(Of Order)("(OrderType=0 or (OrderType=2 and (InvoiceNo=0 or InvoiceNo is null))) and OrderID in (Select OrderID from orderlines where ArticleID=" & mID & ")")
            Else
                Return New SmartList(Of Order)
            End If
        End Get
    End Property

    <ALTALIO(PropertyType.lst, "", 100, "Ordrelinjer")>
    Public ReadOnly Property Orderlines As SmartList(Of OrderLine)
        Get
            If mID > 0 Then
                ' Same order filter as Orders, applied to this article's lines. A new list is
                ' built on each read.
                Return New SmartList(Of OrderLine)("ArticleID=" & mID & " and orderid in (select orderid from orders where OrderType=0 or (OrderType=2 and (InvoiceNo=0 or InvoiceNo is null)))")
            Else
                Return New SmartList(Of OrderLine)
            End If
        End Get
    End Property

    <ALTALIO(PropertyType.lst, "", 100, "Bestillinger")>
    Public ReadOnly Property PurchaseOrders As SmartList(Of PurchaseOrder)
        Get
            If mID > 0 Then
                ' Purchase orders with a supplier and AllRecieved 0 that have a linetype 1 line
                ' for this article still awaiting receipt (ToRecieveAverage above 0).
                Return New SmartList(Of PurchaseOrder)("SupplierID > 0 and AllRecieved=0 and PurchaseOrderID in (Select distinct PurchaseOrderID from purchaseorderlines where ArticleID=" & mID & " and [ToRecieveAverage]>0 and linetype=1)")
            Else
                Return New SmartList(Of PurchaseOrder)
            End If
        End Get
    End Property

    <ALTALIO(PropertyType.lst, "", 100, "Bestillingslinjer")>
    Public ReadOnly Property PurchaseOrderLines As SmartList(Of PurchaseOrderLine)
        Get
            If mID > 0 Then
                ' The line-level counterpart of PurchaseOrders, with the same conditions on the
                ' line and on its order.
                Return New SmartList(Of PurchaseOrderLine)("ArticleID=" & mID & " and [ToRecieveAverage]>0 and linetype=1 and PurchaseOrderId in (Select PurchaseOrderId from PurchaseOrders where SupplierID > 0 and AllRecieved=0)")
            Else
                Return New SmartList(Of PurchaseOrderLine)
            End If
        End Get
    End Property

#Region "Abstract settings"


    <ALTALIO(PropertyType.__, "", 100, "Antall fra vekt")>
    Public Property CountFromScale As Boolean
        Get
            Return mCountFromScale
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mCountFromScale, value) Then
                OnPropertyChange("CountFromScale")
            End If
        End Set
    End Property

#End Region

End Class
