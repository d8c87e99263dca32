' Defines the Article properties for pricing, stock, logistics, web sale and categorization, each
' backed by an m-prefixed field. Settable properties write through ChangeProperty and raise
' OnPropertyChange only when it reports a change, also naming each derived property whose value
' depends on that field. Linked objects and child lists are fetched from Cache or created on first
' read and then kept in their field, with handlers attached so that their changes, validity and id
' updates reach this article. Derived figures such as CostPrice, ComponentCost and the coverage
' percentages are computed on every read, and their setters write back into a stored price instead
' of keeping a value of their own.
Imports System.ComponentModel
Imports PELLANOR

Partial Public Class Article
    Inherits ObjectBase

    ''' <summary>
    ''' Stored net alternative price. AlternativePrice2WithVat has no field and reads and writes
    ''' this same mAlternativePrice2.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Alt.mva pris")>
    Public Property AlternativePrice2 As Decimal
        Get
            Return mAlternativePrice2
        End Get
        Set(value As Decimal)
            ' Rejects values outside roughly plus or minus 100 million before anything is stored,
            ' so the field keeps its old value when the WarningException is thrown. Both bounds
            ' are compared after converting to Double.
            If Convert.ToDouble(value) > 99999999.999 OrElse Convert.ToDouble(value) < -99999999.999 Then
                Throw New ComponentModel.WarningException("Alt.mva pris må være mellom -99 999 999,99 og 99 999 999,99")
            End If
            ' The VAT-inclusive property is raised as well, since its getter derives from
            ' mAlternativePrice2.
            If MyBase.ChangeProperty(Of Decimal)(mAlternativePrice2, value) Then
                OnPropertyChange(NameOf(AlternativePrice2))
                OnPropertyChange(NameOf(AlternativePrice2WithVat))
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Alt.mva pris ink.mva", False, False, False)>
    Public Property AlternativePrice2WithVat As Decimal
        Get
            ' Computed on each read from the net field through PostingGroup.ToVatPrice, also
            ' passing mVatBase and PurchasePrice, then rounded to two decimals with halves away
            ' from zero, so 12.345 becomes 12.35 and -12.345 becomes -12.35.
            Return Decimal.Round(PostingGroup.ToVatPrice(mAlternativePrice2, True, True, mVatBase, PurchasePrice), 2, MidpointRounding.AwayFromZero)
        End Get
        Set(value As Decimal)
            ' Converts back with PostingGroup.ToNetPrice using the same extra arguments and
            ' assigns through AlternativePrice2 rather than the field, so the range check and both
            ' notifications also apply to VAT-inclusive input.
            AlternativePrice2 = PostingGroup.ToNetPrice(value, True, True, mVatBase, PurchasePrice)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Skriv etiketter")>
    Public Property PrintLabels As ArticleLabelPrint
        Get
            Return mPrintLabels
        End Get
        Set(value As ArticleLabelPrint)
            If MyBase.ChangeProperty(Of ArticleLabelPrint)(mPrintLabels, value) Then OnPropertyChange(NameOf(PrintLabels))
        End Set
    End Property

    ''' <summary>
    ''' Specifies if article should be excluded from turnover when counting sales.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Decimal, "", 40, "Unnta fra statistikk")>
    Public Property ExcludeTurnover As Boolean
        Get
            Return mExcludeTurnover
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mExcludeTurnover, value) Then OnPropertyChange(NameOf(ExcludeTurnover))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n0", 80, "Disponibelt")>
    Public ReadOnly Property AvailableStock As Decimal
        Get
            ' With stock control off nothing is returned, so the property reads as 0. Otherwise
            ' RefreshStock runs on a read while mStockFetched is False, and reads after that
            ' return mAvailableStock without reloading.
            If mStockControl Then
                If Not mStockFetched Then
                    RefreshStock()
                End If
                Return mAvailableStock
            End If
        End Get
    End Property

    ''' <summary>
    ''' Select the articles current state.
    ''' Active: Can be used and has figures in the system
    ''' Passive: Cannot b used
    ''' </summary>
    Public Property Status As ArticleStatusEnum Implements IActivePassive(Of ArticleStatusEnum).Status
        Get
            Return mStatus
        End Get
        Set(value As ArticleStatusEnum)
            ' This is also the Status of IActivePassive(Of ArticleStatusEnum), so code using the
            ' interface reads and writes this same field.
            If MyBase.ChangeProperty(Of ArticleStatusEnum)(mStatus, value) Then OnPropertyChange(NameOf(Status))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 50, "Fast DG")>
    Public Property Coverage As Decimal
        Get
            Return mCoverage
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mCoverage, value) Then OnPropertyChange(NameOf(Coverage))
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.Decimal, "", 50, "DG varsel")>
    Public Property CoverageWarning As Decimal
        Get
            Return mCoverageWarning
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mCoverageWarning, value) Then OnPropertyChange(NameOf(CoverageWarning))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 50, "Spør om kostpris")>
    Public Property AskCostPrice As Boolean
        Get
            Return mAskCostPrice
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mAskCostPrice, value) Then OnPropertyChange(NameOf(AskCostPrice))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 50, "Auto åpne alternativer")>
    Public Property AutoAlternatives As Boolean
        Get
            Return mAutoAlternatives
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mAutoAlternatives, value) Then OnPropertyChange(NameOf(AutoAlternatives))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 60, "Avdeling")>
    Public ReadOnly Property Department As Department
        Get
            ' Resolved from mDepartmentID through Cache on first read and then kept, so a later
            ' change of mDepartmentID is not seen while mDepartment is set. SetDenyCreate(True)
            ' and the IdChanged handler are applied only on the branch that fills the field, so
            ' the handler is attached once.
            If mDepartment Is Nothing Then
                mDepartment = Cache(Of Department).GetId(mDepartmentID)
                mDepartment.SetDenyCreate(True)
                AddHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 60, "Enhet")>
    Public ReadOnly Property Unit As Unit
        Get
            ' Same lazy pattern as Department, keyed by mUnitId.
            If mUnit Is Nothing Then
                mUnit = Cache(Of Unit).GetId(mUnitId)
                mUnit.SetDenyCreate(True)
                AddHandler mUnit.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mUnit
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 50, "Prosjekt")>
    Public ReadOnly Property Project As Project
        Get
            ' Same lazy pattern, keyed by mProjectId.
            If mProject Is Nothing Then
                mProject = Cache(Of Project).GetId(mProjectId)
                mProject.SetDenyCreate(True)
                AddHandler mProject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mProject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 70, "Standardlager")>
    Public ReadOnly Property Location As Location
        Get
            ' Same lazy pattern, keyed by mLocationId.
            If mLocation Is Nothing Then
                mLocation = Cache(Of Location).GetId(mLocationId)
                mLocation.SetDenyCreate(True)
                AddHandler mLocation.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mLocation
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 60, "Objekt")>
    Public ReadOnly Property AcObject As AcObject
        Get
            ' Same lazy pattern, keyed by mAcObjectID.
            If mAcObject Is Nothing Then
                mAcObject = Cache(Of AcObject).GetId(mAcObjectID)
                mAcObject.SetDenyCreate(True)
                AddHandler mAcObject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mAcObject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Alternativer", False, True, True)>
    Public ReadOnly Property Alternatives As SmartList(Of ArticleAlternative)
        Get
            ' Created on first read with this article as owner. Its IsChangedChanged and
            ' IsValidChanged events go to ListIsChanged and ListIsValidChanged, so edits and
            ' validity changes inside the list reach this article's handlers.
            If mAlternatives Is Nothing Then
                mAlternatives = New SmartList(Of ArticleAlternative)(Me)
                AddHandler mAlternatives.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mAlternatives.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mAlternatives
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Valuta")>
    Public ReadOnly Property Currency As Currency
        Get
            ' Unlike the other cached links, Currency skips SetDenyCreate and routes IdChanged to
            ' CurrencyIdChanged instead of LinkedIdChanged. The local-currency and current
            ' purchase prices read this property, so their first read also loads it.
            If mCurrency Is Nothing Then
                mCurrency = Cache(Of Currency).GetId(mCurrencyId)
                AddHandler mCurrency.IdChanged, AddressOf CurrencyIdChanged
            End If
            Return mCurrency
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 100, "Valutakjøpspris")>
    Public Property CurrencyPurchasePrice As Decimal
        Get
            Return mCurrencyPurchasePrice
        End Get
        Set(value As Decimal)
            ' The whole derived cost chain is raised, because the local-currency price, current
            ' purchase price, duty, freight and cost price all recompute from this value on read.
            If MyBase.ChangeProperty(Of Decimal)(mCurrencyPurchasePrice, value) Then
                OnPropertyChange(NameOf(CurrencyPurchasePrice))
                OnPropertyChange(NameOf(CurrencyPurchasePriceInLocalCurrency))
                OnPropertyChange(NameOf(CurrentPurchasePrice))
                OnPropertyChange(NameOf(Duty))
                OnPropertyChange(NameOf(FreightAmount))
                OnPropertyChange(NameOf(CostPrice))
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 100, "Standard lokasjon")>
    Public Property StandardLocation As String
        Get
            Return mStandardLocation
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(Of String)(mStandardLocation, value) Then OnPropertyChange(NameOf(StandardLocation))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 100, "Toll i %")>
    Public Property DutyPercentage As Decimal
        Get
            Return mDutyPercentage
        End Get
        Set(value As Decimal)
            ' CurrentPurchasePrice does not depend on the percentage, so only Duty and CostPrice
            ' are raised with it.
            If MyBase.ChangeProperty(Of Decimal)(mDutyPercentage, value) Then
                OnPropertyChange(NameOf(DutyPercentage))
                OnPropertyChange(NameOf(Duty))
                OnPropertyChange(NameOf(CostPrice))
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 100, "Frakt i %")>
    Public Property FreightPercentage As Decimal
        Get
            Return mFreightPercentage
        End Get
        Set(value As Decimal)
            ' As with duty, only FreightAmount and CostPrice depend on this percentage.
            If MyBase.ChangeProperty(Of Decimal)(mFreightPercentage, value) Then
                OnPropertyChange(NameOf(FreightPercentage))
                OnPropertyChange(NameOf(FreightAmount))
                OnPropertyChange(NameOf(CostPrice))
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Valutapris i NOK")>
    Public ReadOnly Property CurrencyPurchasePriceInLocalCurrency As Decimal
        Get
            ' Converts with a rate per ExchangeUnit: 50 at rate 1050 per unit 100 gives 50 * 1050
            ' / 100 = 525. ExchangeUnit must be nonzero, since Decimal division by zero throws.
            Return (CurrencyPurchasePrice * Currency.ExchangeRate) / Currency.ExchangeUnit
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Gjeldende kjøpspris")>
    Public ReadOnly Property CurrentPurchasePrice As Decimal
        Get
            ' The currency price is used only when it is nonzero and the currency has a positive
            ' Id; otherwise PurchasePrice is the base. With CurrencyPurchasePrice 0 this returns
            ' PurchasePrice even when a currency is set.
            If CurrencyPurchasePrice <> 0 AndAlso Currency.Id > 0 Then Return CurrencyPurchasePriceInLocalCurrency
            Return PurchasePrice
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Toll i kr")>
    Public ReadOnly Property Duty As Decimal
        Get
            ' Percentage of the current purchase price: 525 at 10 percent gives 52.5.
            Return (CurrentPurchasePrice * DutyPercentage) / 100
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Frakt i kr")>
    Public ReadOnly Property FreightAmount As Decimal
        Get
            ' Same formula with FreightPercentage: 525 at 5 percent gives 26.25.
            Return (CurrentPurchasePrice * FreightPercentage) / 100
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Kostpris")>
    Public ReadOnly Property CostPrice As Decimal
        Get
            ' Sum of the three parts, each reading CurrentPurchasePrice again: with the numbers
            ' above, 525 + 52.5 + 26.25 = 603.75.
            Return CurrentPurchasePrice + Duty + FreightAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 100, "Eksternlink")>
    Public Property ExternalLink As String
        Get
            Return mExternalLink
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(Of String)(mExternalLink, value) Then OnPropertyChange(NameOf(ExternalLink))
        End Set
    End Property

    ''' <summary>
    ''' This is the minimum allowed stock of an article, if the stock drops below this minimum number of articles,
    ''' about-to buy-methods collects the need of restocking.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Decimal, "", 40, "Min. lager")>
    Public Property MinimumStock As Decimal
        Get
            Return mMinimumStock
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mMinimumStock, value) Then OnPropertyChange(NameOf(MinimumStock))
        End Set
    End Property

    ''' <summary>
    ''' This is the maximum allowed stock of an article, about-to buy-methods tries to restock to this level
    ''' when it collects the need of restocking.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Decimal, "", 40, "Maks. lager")>
    Public Property MaximumStock As Decimal
        Get
            Return mMaximumStock
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mMaximumStock, value) Then OnPropertyChange(NameOf(MaximumStock))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Bruk prognose i best.forslag")>
    Public Property UsePrognosis As Boolean
        Get
            Return mUsePrognosis
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mUsePrognosis, value) Then OnPropertyChange(NameOf(UsePrognosis))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Tara")>
    Public Property TareWeight As Decimal
        Get
            Return mTareWeight
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mTareWeight, value) Then OnPropertyChange(NameOf(TareWeight))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Beskrivelse til linjeinfo")>
    Public Property DescriptionToInfo As Boolean
        Get
            Return mDescriptionToInfo
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mDescriptionToInfo, value) Then OnPropertyChange(NameOf(DescriptionToInfo))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Kjøpslistepris")>
    Public Property ListPurchasePrice As Decimal
        Get
            Return mListPurchasePrice
        End Get
        Set(value As Decimal)
            ' ListPurchasePriceCoverage is derived from this price, so it is raised too.
            If MyBase.ChangeProperty(Of Decimal)(mListPurchasePrice, value) Then
                OnPropertyChange(NameOf(ListPurchasePrice))
                OnPropertyChange(NameOf(ListPurchasePriceCoverage))
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 40, "Anbefalt produkt")>
    Public Property Recommended As Boolean
        Get
            Return mRecommended
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mRecommended, value) Then OnPropertyChange(NameOf(Recommended))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Faktor")>
    Public Property Factor As Decimal
        Get
            Return mFactor
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mFactor, value) Then OnPropertyChange(NameOf(Factor))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 100, "Enh.pris-Enhet")>
    Public Property PriceUnit As String
        Get
            Return mPriceUnit
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(Of String)(mPriceUnit, value) Then OnPropertyChange(NameOf(PriceUnit))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Enh.pris-Mengde")>
    Public Property PriceUnitAmount As Decimal
        Get
            Return mPriceUnitAmount
        End Get
        Set(value As Decimal)
            ' String.Empty is passed instead of one name. PriceUnitPrice has no field and derives
            ' from this amount, so naming only PriceUnitAmount would not cover it.
            If MyBase.ChangeProperty(Of Decimal)(mPriceUnitAmount, value) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Enh.pris-Pris", False, False, False)>
    Public Property PriceUnitPrice As Decimal
        Get
            ' Returns 0 while no amount is set; otherwise SalesPrice per amount, so SalesPrice 200
            ' with amount 4 gives 50.
            If mPriceUnitAmount <> 0 Then Return SalesPrice / mPriceUnitAmount
        End Get
        Set(value As Decimal)
            ' Stores the amount, not the price: entering 50 with SalesPrice 200 stores 4, and
            ' reading back gives 200 / 4 = 50. The value must be nonzero, since Decimal division
            ' by zero throws before ChangeProperty runs. A later SalesPrice change moves the unit
            ' price while the amount stays fixed.
            Dim newAmount = SalesPrice / value
            If MyBase.ChangeProperty(Of Decimal)(mPriceUnitAmount, newAmount) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "0.###", 70, "Volum")>
    Public Property Volume As Decimal
        Get
            Return mVolume
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mVolume, value) Then OnPropertyChange(NameOf(Volume))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Skjul fra nett ved tomt lager")>
    Public Property HideWebIfEmpty As Boolean
        Get
            Return mHideWebIfEmpty
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mHideWebIfEmpty, value) Then OnPropertyChange(NameOf(HideWebIfEmpty))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Bilder", False, True, True)>
    Public ReadOnly Property Images As SmartList(Of ArticleImage)
        Get
            If mImages Is Nothing Then
                mImages = New SmartList(Of ArticleImage)(Me)
                AddHandler mImages.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mImages.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mImages
        End Get
    End Property

    ''' <summary>
    ''' Sets if the article is a component and should be splitted when sold
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Komponent splittes på ordre")>
    Public Property SplitComponent As Boolean
        Get
            Return mSplitComponent
        End Get
        Set(value As Boolean)
            ' Validation is rerun right after the flag changes, so ValidateMe sees the new value
            ' of mSplitComponent.
            If MyBase.ChangeProperty(Of Boolean)(mSplitComponent, value) Then
                OnPropertyChange(NameOf(SplitComponent))
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Tilbud begrensning")>
    Public Property LimitOfferPrice As LimitOfferPrice
        Get
            Return mLimitOfferPrice
        End Get
        Set(value As LimitOfferPrice)
            If MyBase.ChangeProperty(Of LimitOfferPrice)(mLimitOfferPrice, value) Then OnPropertyChange(NameOf(LimitOfferPrice))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Skaffevare")>
    Public Property NonStockItem As Boolean
        Get
            Return mNonStockItem
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mNonStockItem, value) Then OnPropertyChange(NameOf(NonStockItem))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Skaffetid")>
    Public Property PurchaseLeadTime As Integer
        Get
            Return mPurchaseLeadTime
        End Get
        Set(value As Integer)
            If MyBase.ChangeProperty(Of Integer)(mPurchaseLeadTime, value) Then OnPropertyChange(NameOf(PurchaseLeadTime))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 100, "Sendingstype")>
    Public Property ShipmentType As ArticleShipmentTypeEnum
        Get
            Return mShipmentType
        End Get
        Set(value As ArticleShipmentTypeEnum)
            If MyBase.ChangeProperty(Of ArticleShipmentTypeEnum)(mShipmentType, value) Then OnPropertyChange(NameOf(ShipmentType))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 100, "Sendingsbeløp")>
    Public Property ShipmentAmount As Decimal
        Get
            Return mShipmentAmount
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mShipmentAmount, value) Then OnPropertyChange(NameOf(ShipmentAmount))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "0.###", 70, "Lengde")>
    Public Property Length As Decimal
        Get
            Return mLength
        End Get
        Set(value As Decimal)
            ' Volume is recomputed only when all three dimensions are positive: 2 x 3 x 4 gives
            ' 24. If any is zero or negative, Volume keeps its last value. Assigning through
            ' Volume applies its own change check and notification.
            If MyBase.ChangeProperty(Of Decimal)(mLength, value) Then
                OnPropertyChange(NameOf(Length))
                If mWidth > 0 AndAlso mLength > 0 AndAlso mHeight > 0 Then Volume = mWidth * mHeight * mLength
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "0.###", 70, "Bredde")>
    Public Property Width As Decimal
        Get
            Return mWidth
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mWidth, value) Then
                OnPropertyChange(NameOf(Width))
                ' Same rule as Length; whichever dimension is set last completes the product.
                If mWidth > 0 AndAlso mLength > 0 AndAlso mHeight > 0 Then Volume = mWidth * mHeight * mLength
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "0.###", 70, "Høyde")>
    Public Property Height As Decimal
        Get
            Return mHeight
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(Of Decimal)(mHeight, value) Then
                OnPropertyChange(NameOf(Height))
                ' Same rule as Length and Width.
                If mWidth > 0 AndAlso mLength > 0 AndAlso mHeight > 0 Then Volume = mWidth * mHeight * mLength
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Lagertrans / kommentar")>
    Public Property HideOnInvoice As Boolean
        Get
            Return mHideOnInvoice
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Of Boolean)(mHideOnInvoice, value) Then OnPropertyChange(NameOf(HideOnInvoice))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Næringsdeklarasjon", True, True, True)>
    Public ReadOnly Property NutritionFact As NutritionFact
        Get
            ' Created on first read with this article as owner. Its property, changed-state and
            ' validity events go to the three Linked handlers below, which pass edits to the
            ' declaration on to the article.
            If mNutritionFact Is Nothing Then
                mNutritionFact = New NutritionFact(Me)
                AddHandler mNutritionFact.PropertyChanged, AddressOf LinkedPropertyChanged
                AddHandler mNutritionFact.IsChangedChanged, AddressOf LinkedIsChangedChanged
                AddHandler mNutritionFact.IsValidChanged, AddressOf LinkedIsValidChanged
            End If
            Return mNutritionFact
        End Get
    End Property

    Private Sub LinkedIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
        ' A validity change in the nutrition declaration reruns this article's own validation
        ' rather than copying the child's state.
        ValidateMe()
    End Sub

    Private Sub LinkedIsChangedChanged(sender As Object, e As IsChangedChangedEventArgs)
        ' The event args are not read, so every change of the child's flag, including a return to
        ' unchanged, marks the article changed and sets its object state to Changed.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    Private Sub LinkedPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Prefixes the sender's type name, so a change to property X on the NutritionFact is
        ' reported as NutritionFact.X, apart from the article's own property names.
        OnPropertyChange(sender.GetType.Name & "." & e.PropertyName)
    End Sub

    <ALTALIOAttribute(PropertyType.List, "", 100, "Komponenter", False, True, True)>
    Public ReadOnly Property Components As SmartList(Of Component)
        Get
            ' As with the other lists, plus ListChanged routed to ComponentListChanged, so
            ' additions and removals also reach that handler.
            If mComponents Is Nothing Then
                mComponents = New SmartList(Of Component)(Me)
                AddHandler mComponents.IsValidChanged, AddressOf ListIsValidChanged
                AddHandler mComponents.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mComponents.ListChanged, AddressOf ComponentListChanged
            End If
            Return mComponents
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Komponent kost")>
    Public ReadOnly Property ComponentCost As Decimal
        Get
            ' Cost comes from the components only when mSellAsComponents is set and the list is
            ' not empty; otherwise it is AveragePurchasePrice.
            If mSellAsComponents Then
                If Components.Count > 0 Then
                    Dim totalCost As Decimal
                    ' Recursive: each component adds its article's ComponentCost times Count, so
                    ' nested assemblies resolve down to AveragePurchasePrice values. Components at
                    ' 10 x 2 and 5 x 3 give 35. The recursion has no guard, so a component tree
                    ' must not lead back to this article.
                    For Each componentItem In Components
                        totalCost += componentItem.Article.ComponentCost * componentItem.Count
                    Next
                    Return totalCost
                Else
                    Return AveragePurchasePrice
                End If
            Else
                Return AveragePurchasePrice
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Komponent DB", False, False, False)>
    Public Property ComponentNetIncome As Decimal
        Get
            ' Margin in currency: sales price 200 against component cost 150 gives 50. The setter
            ' writes NetPrice = value + ComponentCost instead of a field, so 50 with cost 150 sets
            ' NetPrice to 200.
            Return mSalesPrice - ComponentCost
        End Get
        Set(value As Decimal)
            NetPrice = value + ComponentCost
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "0.0", 70, "Komponent DG", False, False, False)>
    Public Property ComponentNetCoverage As Decimal
        Get
            ' Returns 0 when there is no sales price; otherwise the margin as a percent of
            ' mSalesPrice, so 50 / 200 * 100 = 25.
            If mSalesPrice <> 0 Then Return (ComponentNetIncome / mSalesPrice) * 100
        End Get
        Set(value As Decimal)
            ' Turns the percentage into a price: cost 150 at 25 gives 100 * 150 / 75 = 200.
            ' Skipped when the value equals the current coverage, when cost is zero, or at exactly
            ' 100, where the divisor would be zero.
            If value <> ComponentNetCoverage AndAlso ComponentCost <> 0 AndAlso value <> 100 Then NetPrice = (100 * ComponentCost) / (100 - value)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Komponent utpris")>
    Public ReadOnly Property ComponentPrice As Decimal
        Get
            ' Adds each component article's NetPrice times Count; unlike ComponentCost it does not
            ' call itself. With no components nothing is returned, so it reads as 0.
            If Components.Count > 0 Then
                Dim totalPrice As Decimal
                For Each componentItem In Components
                    totalPrice += componentItem.Article.NetPrice * componentItem.Count
                Next
                Return totalPrice
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Kjøpstype på nett")>
    Public Property WebPurchaseType As WebPurchaseType
        Get
            Return mWebPurchaseType
        End Get
        Set(value As WebPurchaseType)
            If MyBase.ChangeProperty(Of WebPurchaseType)(mWebPurchaseType, value) Then OnPropertyChange(NameOf(WebPurchaseType))
        End Set
    End Property

    ''' <summary>
    ''' Web Shop Price
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Pris på nett")>
    Public Property WebShopPrice As Decimal
        Get
            Return mWebShopPrice
        End Get
        Set(value As Decimal)
            ' WebDiscount is computed from this price, so it is raised as well.
            If MyBase.ChangeProperty(Of Decimal)(mWebShopPrice, value) Then
                OnPropertyChange(NameOf(WebShopPrice))
                OnPropertyChange(NameOf(WebDiscount))
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "0.0", 70, "DG Kjøpslistepris", False, False, False)>
    Public Property ListPurchasePriceCoverage As Decimal
        Get
            ' Margin of NetPrice over the list purchase price as a percent of NetPrice: NetPrice
            ' 100 and list price 80 give 20. Returns 0 while NetPrice is zero.
            If NetPrice <> 0 Then Return ((NetPrice - ListPurchasePrice) / NetPrice) * 100
        End Get
        Set(value As Decimal)
            ' Solves for NetPrice: list price 80 at 20 gives 8000 / 80 = 100. Ignored when the
            ' list price is zero or the value is 100, which would divide by zero.
            If ListPurchasePrice <> 0 AndAlso value <> 100 Then NetPrice = (100 * ListPurchasePrice) / (100 - value)
        End Set
    End Property

    ''' <summary>
    ''' Setter webbshopprisen på varen som er rabattert fra salesprice
    ''' I percentage.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Decimal, "0.0##", 70, "Webrabatt", False, False, False)>
    Public Property WebDiscount As Decimal
        Get
            ' Percent by which WebShopPrice is below SalesPrice: 200 and 170 give 15. Returns 0
            ' while SalesPrice is zero, and a web price above the sales price gives a negative
            ' discount.
            If SalesPrice <> 0 Then Return ((SalesPrice - WebShopPrice) / SalesPrice) * 100
        End Get
        Set(value As Decimal)
            ' Writes through WebShopPrice so its change check and notifications run: SalesPrice
            ' 200 at 15 sets 200 * 0.85 = 170, and a discount of 100 sets the web price to 0.
            WebShopPrice = SalesPrice * (1 - (value / 100))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Lojalitetsprogram")>
    Public Property LoyaltyProgramId As Integer
        Get
            Return mLoyaltyProgramId
        End Get
        Set(value As Integer)
            If MyBase.ChangeProperty(Of Integer)(mLoyaltyProgramId, value) Then OnPropertyChange(NameOf(LoyaltyProgramId))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Lojalitetskorttype")>
    Public Property LoyaltyCardType As LoyaltyCardTypeEnum
        Get
            Return mLoyaltyCardType
        End Get
        Set(value As LoyaltyCardTypeEnum)
            If MyBase.ChangeProperty(Of LoyaltyCardTypeEnum)(mLoyaltyCardType, value) Then OnPropertyChange(NameOf(LoyaltyCardType))
        End Set
    End Property

#Region "Categorization"

    <DRANEVEXAttribute(PropertyType.Object, "", 100, "Varekat.1", 14, "Vare")>
    Public ReadOnly Property ArticleCategory1 As ArticleCategory1
        Get
            ' Category links load lazily from Cache like Department but without SetDenyCreate;
            ' IdChanged still goes to LinkedIdChanged.
            If mArticleCategory1 Is Nothing Then
                mArticleCategory1 = Cache(Of ArticleCategory1).GetId(mArticleCategory1Id)
                AddHandler mArticleCategory1.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory1
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Object, "", 100, "Varekat.2", 15, "Vare")>
    Public ReadOnly Property ArticleCategory2 As ArticleCategory2
        Get
            ' Same lazy load, keyed by mArticleCategory2Id.
            If mArticleCategory2 Is Nothing Then
                mArticleCategory2 = Cache(Of ArticleCategory2).GetId(mArticleCategory2Id)
                AddHandler mArticleCategory2.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory2
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Object, "", 100, "Varekat.3", 16, "Vare")>
    Public ReadOnly Property ArticleCategory3 As ArticleCategory3
        Get
            ' Same lazy load, keyed by mArticleCategory3Id.
            If mArticleCategory3 Is Nothing Then
                mArticleCategory3 = Cache(Of ArticleCategory3).GetId(mArticleCategory3Id)
                AddHandler mArticleCategory3.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory3
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Object, "", 100, "Varekat.4", 17, "Vare")>
    Public ReadOnly Property ArticleCategory4 As ArticleCategory4
        Get
            ' Same lazy load, keyed by mArticleCategory4Id.
            If mArticleCategory4 Is Nothing Then
                mArticleCategory4 = Cache(Of ArticleCategory4).GetId(mArticleCategory4Id)
                AddHandler mArticleCategory4.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory4
        End Get
    End Property


#End Region

End Class
