' Represents one product as a bindable business object. Each settable property stores a backing
' field through ChangeProperty and calls OnPropertyChange only when that call reports a change,
' sometimes also naming derived properties that depend on the field. Derived prices such as the
' local-currency purchase price, duty, freight, cost price, margins and web discount are computed
' on every read rather than stored, so setters must announce every dependent name for bound views
' to refresh. Linked objects and child lists are created lazily on first read, either from a
' stored ID via the cache or with this article as owner, and their change, validity and ID events
' are routed back into this object's own state. Several margin and discount setters invert their
' getter formula and write NetPrice, WebShopPrice or the price-unit amount instead of a field of
' their own.
Imports System.ComponentModel
Imports C1.C1Excel
Imports PELLANOR
Imports JSWC

Partial Public Class Article
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IActivePassive(Of ArticleStatusEnum)
    Implements IDisposable


    <ALTALIOAttribute(PropertyType.Normal, , 40, "Unnta fra statistikk")>
    Public Property ExcludeTurnover As Boolean
        Get
            Return mExcludeTurnover
        End Get
        Set(value As Boolean)
            ' ChangeProperty is handed the backing field and the new value, and its result gates
            ' the notification, so assigning the value the field already holds raises nothing. The
            ' plain setters below all follow this same pattern.
            If ChangeProperty(mExcludeTurnover, value) Then
                OnPropertyChange("ExcludeTurnover")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Stock is loaded lazily: the first read calls RefreshStock and later reads reuse
    ''' mAvailableStock until mStockFetched is cleared elsewhere. When mStockControl is off, nothing
    ''' is fetched and 0 is returned.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n0", 80, "Disponibelt")>
    Public ReadOnly Property AvailableStock As Decimal
        Get
            If mStockControl Then
                If Not mStockFetched Then
                    RefreshStock()
                End If
                Return mAvailableStock
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The same field serves as a normal bindable property and as the IActivePassive status, so
    ''' code that only knows the interface reads and writes the same value.
    ''' </summary>
    Public Property Status As ArticleStatusEnum Implements IActivePassive(Of ArticleStatusEnum).Status
        Get
            Return mStatus
        End Get
        Set(value As ArticleStatusEnum)
            If ChangeProperty(mStatus, value) Then
                OnPropertyChange("Status")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 50, "Fast DG")>
    Public Property Coverage As Decimal
        Get
            Return mCoverage
        End Get
        Set(value As Decimal)
            If ChangeProperty(mCoverage, value) Then
                OnPropertyChange("Coverage")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 50, "DG varsel")>
    Public Property CoverageWarning As Decimal
        Get
            Return mCoverageWarning
        End Get
        Set(value As Decimal)
            If ChangeProperty(mCoverageWarning, value) Then
                OnPropertyChange("CoverageWarning")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 50, "Spør om kostpris")>
    Public Property AskCostPrice As Boolean
        Get
            Return mAskCostPrice
        End Get
        Set(value As Boolean)
            If ChangeProperty(mAskCostPrice, value) Then
                OnPropertyChange("AskCostPrice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 50, "Auto åpne alternativer")>
    Public Property AutoAlternatives As Boolean
        Get
            Return mAutoAlternatives
        End Get
        Set(value As Boolean)
            If ChangeProperty(mAutoAlternatives, value) Then
                OnPropertyChange("AutoAlternatives")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolved on first read from the cache by mDepartmentID and then kept in mDepartment, so
    ''' SetDenyCreate(True) and the IdChanged handler are applied only once per instance. Unit,
    ''' Project, Location and AcObject below repeat this exact sequence with their own ID fields.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Link, , 60, "Avdeling")>
    Public ReadOnly Property Department As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = Cache(Of Department).GetID(mDepartmentID)
                mDepartment.SetDenyCreate(True)
                AddHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 60, "Enhet")>
    Public ReadOnly Property Unit As Unit
        Get
            If mUnit Is Nothing Then
                mUnit = Cache(Of Unit).GetID(mUnitID)
                mUnit.SetDenyCreate(True)
                AddHandler mUnit.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mUnit
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Link, , 50, "Prosjekt")>
    Public ReadOnly Property Project As Project
        Get
            If mProject Is Nothing Then
                mProject = Cache(Of Project).GetID(mProjectID)
                mProject.SetDenyCreate(True)
                AddHandler mProject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mProject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 70, "Standardlager")>
    Public ReadOnly Property Location As Location
        Get
            If mLocation Is Nothing Then
                mLocation = Cache(Of Location).GetID(mLocationId)
                mLocation.SetDenyCreate(True)
                AddHandler mLocation.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mLocation
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 60, "Objekt")>
    Public ReadOnly Property AcObject As AcObject
        Get
            If mAcObject Is Nothing Then
                mAcObject = Cache(Of AcObject).GetID(mAcObjectID)
                mAcObject.SetDenyCreate(True)
                AddHandler mAcObject.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mAcObject
        End Get
    End Property

    ''' <summary>
    ''' Created on first read with this article as owner. Its IsChangedChanged and IsValidChanged
    ''' events go to ListIsChanged and ListIsValidChanged, so editing or invalidating an alternative
    ''' affects this article's changed and valid state. Images below is wired the same way.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.List, , 100, "Alternativer", False, True, True)>
    Public ReadOnly Property Alternatives As SmartList(Of ArticleAlternative)
        Get
            If mAlternatives Is Nothing Then
                mAlternatives = New SmartList(Of ArticleAlternative)(Me)
                AddHandler mAlternatives.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mAlternatives.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mAlternatives
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 100, "Valuta")>
    Public ReadOnly Property Currency As Currency
        Get
            ' Unlike the other links, no SetDenyCreate call is made here, and ID changes go to
            ' CurrencyIdChanged rather than LinkedIdChanged. Any read of the currency-based price
            ' properties below goes through this getter, so it loads the currency if it was not
            ' loaded yet.
            If mCurrency Is Nothing Then
                mCurrency = Cache(Of Currency).GetID(mCurrencyID)
                AddHandler mCurrency.IdChanged, AddressOf CurrencyIdChanged
            End If
            Return mCurrency
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 100, "Valutakjøpspris")>
    Public Property CurrencyPurchasePrice As Decimal
        Get
            Return mCurrencyPurchasePrice

        End Get
        Set(value As Decimal)
            ' Duty, FreightAmount and CostPrice are read-only and derived from
            ' CurrentPurchasePrice, which depends on this field. Each name is raised here so bound
            ' views re-read them; dropping one would leave that view showing a stale amount.
            If ChangeProperty(mCurrencyPurchasePrice, value) Then
                OnPropertyChange("CurrencyPurchasePrice")
                OnPropertyChange("CurrencyPurchasePriceInLocalCurrency")
                OnPropertyChange("CurrentPurchasePrice")
                OnPropertyChange("Duty")
                OnPropertyChange("FreightAmount")
                OnPropertyChange("CostPrice")

            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Normal, , 100, "Standard lokasjon")>
    Public Property StandardLocation As String
        Get
            Return mStandardLocation
        End Get
        Set(value As String)
            If ChangeProperty(mStandardLocation, value) Then
                OnPropertyChange("StandardLocation")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 100, "Toll i %")>
    Public Property DutyPercentage As Decimal
        Get
            Return mDutyPercentage

        End Get
        Set(value As Decimal)
            ' Only Duty and CostPrice depend on the duty percentage, so FreightAmount is not
            ' re-announced.
            If ChangeProperty(mDutyPercentage, value) Then
                OnPropertyChange("DutyPercentage")
                OnPropertyChange("Duty")
                OnPropertyChange("CostPrice")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Normal, , 100, "Frakt i %")>
    Public Property FreightPercentage As Decimal
        Get
            Return mFreightPercentage

        End Get
        Set(value As Decimal)
            ' Mirrors the duty setter: freight percentage feeds FreightAmount and through it
            ' CostPrice.
            If ChangeProperty(mFreightPercentage, value) Then
                OnPropertyChange("FreightPercentage")
                OnPropertyChange("FreightAmount")
                OnPropertyChange("CostPrice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Valutapris i NOK")>
    Public ReadOnly Property CurrencyPurchasePriceInLocalCurrency As Decimal
        Get
            Dim vReturnValue As Decimal

            ' Converts using the rate per exchange unit. For example, a price of 10 with
            ' ExchangeRate 95 and ExchangeUnit 100 gives 10 * 95 / 100 = 9.5.
            vReturnValue = (CurrencyPurchasePrice * Currency.ExchangeRate) / Currency.ExchangeUnit

            Return vReturnValue
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Gjeldende kjøpspris")>
    Public ReadOnly Property CurrentPurchasePrice As Decimal
        Get

            ' Falls back to the local PurchasePrice when no currency price is entered or the
            ' linked currency has an ID of 0 or less. Only when both a currency price and a
            ' positive currency ID exist is the converted amount used.
            If CurrencyPurchasePrice = 0 OrElse Currency.ID <= 0 Then
                Return PurchasePrice
            Else
                Return CurrencyPurchasePriceInLocalCurrency
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Toll i kr")>
    Public ReadOnly Property Duty As Decimal
        Get
            Dim vReturnValue As Decimal

            ' Duty is a percentage of the current purchase price, so it follows whichever source
            ' CurrentPurchasePrice chose. For example, 200 at 25 % gives 50.
            vReturnValue = (CurrentPurchasePrice * DutyPercentage) / 100

            Return vReturnValue
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Frakt i kr")>
    Public ReadOnly Property FreightAmount As Decimal
        Get
            Dim vReturnValue As Decimal

            ' Same formula as Duty, applied with the freight percentage. For example, 200 at 5 %
            ' gives 10.
            vReturnValue = (CurrentPurchasePrice * FreightPercentage) / 100

            Return vReturnValue
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Kostpris")>
    Public ReadOnly Property CostPrice As Decimal
        Get
            ' Continuing the examples above: 200 + 50 + 10 = 260. The value is recomputed on each
            ' read, so it is never out of step with its three inputs.
            Dim vReturnValue As Decimal = CurrentPurchasePrice + Duty + FreightAmount

            Return vReturnValue
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 100, "Eksternlink")>
    Public Property ExternalLink As String
        Get
            Return mExternalLink
        End Get
        Set(value As String)
            If ChangeProperty(mExternalLink, value) Then
                OnPropertyChange("ExternalLink")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 40, "Min. lager")>
    Public Property MinimumStock As Decimal
        Get
            Return mMinimumStock
        End Get
        Set(value As Decimal)
            If ChangeProperty(mMinimumStock, value) Then
                OnPropertyChange("MinimumStock")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 40, "Maks. lager")>
    Public Property MaximumStock As Decimal
        Get
            Return mMaximumStock
        End Get
        Set(value As Decimal)
            If ChangeProperty(mMaximumStock, value) Then
                OnPropertyChange("MaximumStock")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Bruk prognose i best.forslag")>
    Public Property UsePrognosis As Boolean
        Get
            Return mUsePrognosis
        End Get
        Set(value As Boolean)
            If ChangeProperty(mUsePrognosis, value) Then
                OnPropertyChange("UsePrognosis")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Tara")>
    Public Property TareWeight As Decimal
        Get
            Return mTareWeight
        End Get
        Set(value As Decimal)
            If ChangeProperty(mTareWeight, value) Then
                OnPropertyChange("TareWeight")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Normal, , 70, "Beskrivelse til linjeinfo")>
    Public Property DescriptionToInfo As Boolean
        Get
            Return mDescriptionToInfo
        End Get
        Set(value As Boolean)
            If ChangeProperty(mDescriptionToInfo, value) Then
                OnPropertyChange("DescriptionToInfo")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Kjøpslistepris")>
    Public Property ListPurchasePrice As Decimal
        Get
            Return mListPurchasePrice
        End Get
        Set(value As Decimal)
            ' ListPurchasePriceCoverage is computed from this value, so it is announced as well.
            If ChangeProperty(mListPurchasePrice, value) Then
                OnPropertyChange("ListPurchasePrice")
                OnPropertyChange("ListPurchasePriceCoverage")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 40, "Anbefalt produkt")>
    Public Property Recommended As Boolean
        Get
            Return mRecommended
        End Get
        Set(value As Boolean)
            If ChangeProperty(mRecommended, value) Then
                OnPropertyChange("Recommended")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Faktor")>
    Public Property Factor() As Decimal
        Get
            Return mFactor
        End Get
        Set(value As Decimal)
            If ChangeProperty(mFactor, value) Then
                OnPropertyChange("Factor")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 100, "Enh.pris-Enhet")>
    Public Property PriceUnit() As String
        Get
            Return mPriceUnit
        End Get
        Set(value As String)
            If ChangeProperty(mPriceUnit, value) Then
                OnPropertyChange("PriceUnit")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Enh.pris-Mengde")>
    Public Property PriceUnitAmount() As Decimal
        Get
            Return mPriceUnitAmount
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPriceUnitAmount, value) Then
                OnPropertyChange("")
            End If
        End Set
    End Property


    ''' <summary>
    ''' No field backs this value. The getter divides SalesPrice by mPriceUnitAmount and returns 0
    ''' when the amount is 0, so the division is skipped for an unset amount.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Enh.pris-Pris", False, False)>
    Public Property PriceUnitPrice() As Decimal
        Get
            If mPriceUnitAmount <> 0 Then
                Return SalesPrice / mPriceUnitAmount
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            Dim myPriceUnitAmount As Decimal
            ' The setter stores the amount rather than the price. For example, with SalesPrice 50,
            ' entering a unit price of 25 stores an amount of 2, and the getter then returns 50 /
            ' 2 = 25.
            myPriceUnitAmount = SalesPrice / value
            If ChangeProperty(mPriceUnitAmount, myPriceUnitAmount) Then
                OnPropertyChange("")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 70, "Volum")>
    Public Property Volume() As Decimal
        Get
            Return mVolume
        End Get
        Set(value As Decimal)
            If ChangeProperty(mVolume, value) Then
                OnPropertyChange("Volume")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Skjul fra nett ved tomt lager")>
    Public Property HideWebIfEmpty() As Boolean
        Get
            Return mHideWebIfEmpty
        End Get
        Set(value As Boolean)
            If ChangeProperty(mHideWebIfEmpty, value) Then
                OnPropertyChange("HideWebIfEmpty")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.List, , 100, "Bilder", False, True, True)>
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


    <ALTALIOAttribute(PropertyType.Normal, , 70, "Komponent splittes på ordre")>
    Public Property SplitComponent() As Boolean
        Get
            Return mSplitComponent
        End Get
        Set(value As Boolean)
            If ChangeProperty(mSplitComponent, value) Then
                OnPropertyChange("SplitComponent")
                ' Changing this flag re-runs validation immediately, so the article's valid state
                ' reflects it without waiting for another edit.
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Tilbud begrensning")>
    Public Property LimitOfferPrice() As LimitOfferPrice
        Get
            Return mLimitOfferPrice
        End Get
        Set(value As LimitOfferPrice)
            If ChangeProperty(mLimitOfferPrice, value) Then
                OnPropertyChange("LimitOfferPrice")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Normal, , 70, "Skaffevare")>
    Public Property NonStockItem() As Boolean
        Get
            Return mNonStockItem
        End Get
        Set(value As Boolean)
            If ChangeProperty(mNonStockItem, value) Then
                OnPropertyChange("NonStockItem")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Skaffetid")>
    Public Property PurchaseLeadTime As Integer
        Get
            Return mPurchaseLeadTime
        End Get
        Set(value As Integer)
            If ChangeProperty(mPurchaseLeadTime, value) Then
                OnPropertyChange("PurchaseLeadTime")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 100, "Sendingstype")>
    Public Property ShipmentType() As ArticleShipmentTypeEnum
        Get
            Return mShipmentType
        End Get
        Set(value As ArticleShipmentTypeEnum)
            If ChangeProperty(mShipmentType, value) Then
                OnPropertyChange("ShipmentType")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Sendingsbeløp")>
    Public Property ShipmentAmount() As Decimal
        Get
            Return mShipmentAmount
        End Get
        Set(value As Decimal)
            If ChangeProperty(mShipmentAmount, value) Then
                OnPropertyChange("ShipmentAmount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 70, "Lengde")>
    Public Property Length() As Decimal
        Get
            Return mLength
        End Get
        Set(value As Decimal)
            If ChangeProperty(mLength, value) Then
                OnPropertyChange("Length")
                ' Volume is recalculated only when all three dimensions are positive. Otherwise
                ' the previous Volume is left as it is. The assignment goes through the Volume
                ' property, so its own change check and notification run. For example, 2 x 3 x 4
                ' stores 24.
                If mWidth > 0 AndAlso mLength > 0 AndAlso mHeight > 0 Then
                    Volume = mWidth * mHeight * mLength
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 70, "Bredde")>
    Public Property Width() As Decimal
        Get
            Return mWidth
        End Get
        Set(value As Decimal)
            If ChangeProperty(mWidth, value) Then
                OnPropertyChange("Width")
                ' Same volume rule as in Length; whichever dimension is set last with all three
                ' positive triggers the recalculation.
                If mWidth > 0 AndAlso mLength > 0 AndAlso mHeight > 0 Then
                    Volume = mWidth * mHeight * mLength
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 70, "Høyde")>
    Public Property Height() As Decimal
        Get
            Return mHeight
        End Get
        Set(value As Decimal)
            If ChangeProperty(mHeight, value) Then
                OnPropertyChange("Height")
                ' Same volume rule as in Length and Width.
                If mWidth > 0 AndAlso mLength > 0 AndAlso mHeight > 0 Then
                    Volume = mWidth * mHeight * mLength
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Lagertrans / kommentar")>
    Public Property HideOnInvoice As Boolean
        Get
            Return mHideOnInvoice
        End Get
        Set(value As Boolean)
            If ChangeProperty(mHideOnInvoice, value) Then
                OnPropertyChange("HideOnInvoice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the cached links, this object is created locally with this article as owner, not
    ''' looked up by ID. Its events are forwarded through the three Linked… handlers below.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Link, , 100, "Næringsdeklarasjon", True, True, True)>
    Public ReadOnly Property NutritionFact As NutritionFact
        Get
            If mNutritionFact Is Nothing Then
                mNutritionFact = New NutritionFact(Me)
                AddHandler mNutritionFact.PropertyChanged, AddressOf LinkedPropertyChanged
                AddHandler mNutritionFact.IsChangedChanged, AddressOf LinkedIsChangedChanged
                AddHandler mNutritionFact.IsValidChanged, AddressOf LinkedIsValidChanged
            End If
            Return mNutritionFact
        End Get
    End Property

    ''' <summary>
    ''' Any validity change in the nutrition facts triggers a full re-validation of this article
    ''' instead of copying the child's state.
    ''' </summary>
    Private Sub LinkedIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' The event arguments are ignored: every change notification from the child marks this article
    ''' as changed and Modified, so the child's edits are saved along with it.
    ''' </summary>
    Private Sub LinkedIsChangedChanged(sender As Object, e As IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Modified)
    End Sub

    Private Sub LinkedPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Re-raises the child's change with a prefixed name. For example, a change to Energy on
        ' the nutrition facts is reported here as "NutritionFact.Energy", so bindings to the
        ' nested path refresh.
        OnPropertyChange(sender.GetType.Name + "." + e.PropertyName)
    End Sub
    <ALTALIOAttribute(PropertyType.List, , 100, "Komponenter", False, True, True)>
    Public ReadOnly Property Components As SmartList(Of Component)
        Get
            If mComponents Is Nothing Then
                mComponents = New SmartList(Of Component)(Me)
                AddHandler mComponents.IsValidChanged, AddressOf ListIsValidChanged
                AddHandler mComponents.IsChangedChanged, AddressOf ListIsChanged
                ' Beyond the change and validity wiring shared with the other lists, structural
                ' list changes also go to ComponentListChanged.
                AddHandler mComponents.ListChanged, AddressOf ComponentListChanged
            End If
            Return mComponents
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Komponent kost")>
    Public ReadOnly Property ComponentCost As Decimal
        Get
            Dim myComponentCost As Decimal
            ' Component costing applies only when mSellAsComponents is set and at least one
            ' component exists. In every other case the article's own AveragePurchasePrice is its
            ' cost.
            If mSellAsComponents Then
                If Components.Count > 0 Then
                    For Each myComponent As Component In Components
                        ' Recursive: each component contributes its article's ComponentCost, which
                        ' may itself be a sum over that article's components, multiplied by its
                        ' Count. For example, component A with cost 10 and Count 2 plus component
                        ' B with cost 5 and Count 1 gives 25.
                        myComponentCost += (myComponent.Article.ComponentCost * myComponent.Count)
                    Next
                    Return myComponentCost
                Else
                    Return Me.AveragePurchasePrice
                End If
            Else
                Return Me.AveragePurchasePrice
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Komponent DB", False, False)>
    Public Property ComponentNetIncome As Decimal
        Get
            ' Uses the stored mSalesPrice directly, not a property, and the cost from
            ' ComponentCost.
            Return mSalesPrice - ComponentCost
        End Get
        Set(value As Decimal)

            ' Inverts the getter by writing NetPrice rather than a field of its own. For example,
            ' with ComponentCost 25, entering 15 sets NetPrice to 40.
            NetPrice = value + ComponentCost
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.0", 70, "Komponent DG", False, False)>
    Public Property ComponentNetCoverage As Decimal
        Get
            If mSalesPrice <> 0 Then
                ' The margin is a percentage of the sales price, and it is 0 when there is no
                ' sales price, to avoid a division by zero.
                Return ComponentNetIncome / mSalesPrice * 100
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            ' Assigning the margin it already shows writes nothing, so NetPrice is left unchanged.
            If value <> ComponentNetCoverage Then
                ' A value of 100 is also excluded because 100 - value would be 0. For example,
                ' with ComponentCost 60 and a margin of 40, NetPrice becomes 6000 / 60 = 100.
                If ComponentCost <> 0 AndAlso value <> 100 Then
                    ' å endre DG avhenger av ComponentCost og kan ikke gjøres hvis ComponentCost = 0
                    NetPrice = (100 * ComponentCost) / (100 - value)
                End If
            End If

        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Komponent utpris")>
    Public ReadOnly Property ComponentPrice As Decimal
        Get
            Dim myComponentPrice As Decimal
            ' This sum over components does not check mSellAsComponents. It multiplies each
            ' component article's NetPrice by its Count and returns 0 for an empty list.
            If Components.Count > 0 Then
                For Each myComponent As Component In Components
                    myComponentPrice += (myComponent.Article.NetPrice * myComponent.Count)
                Next
                Return myComponentPrice
            Else
                Return 0
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Kjøpstype på nett")>
    Public Property WebPurchaseType() As WebPurchaseType
        Get
            Return mWebPurchaseType
        End Get
        Set(value As WebPurchaseType)
            If ChangeProperty(mWebPurchaseType, value) Then
                OnPropertyChange("WebPurchaseType")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Pris på nett")>
    Public Property WebShopPrice As Decimal
        Get
            Return mWebShopPrice
        End Get
        Set(value As Decimal)
            If ChangeProperty(mWebShopPrice, value) Then
                ' WebDiscount is derived from this price and SalesPrice, so it is announced too.
                OnPropertyChange("WebShopPrice")
                OnPropertyChange("WebDiscount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.0", 70, "DG Kjøpslistepris", False, False)>
    Public Property ListPurchasePriceCoverage As Decimal
        Get
            ' The margin is measured against NetPrice. For example, NetPrice 200 and
            ' ListPurchasePrice 150 give (200 - 150) / 200 * 100 = 25. The result is 0 when
            ' NetPrice is 0.
            If NetPrice <> 0 Then
                Return (((NetPrice - ListPurchasePrice) / NetPrice)) * 100
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            ' The inverse of the getter, writing NetPrice. For example, ListPurchasePrice 150 and
            ' a value of 25 give 15000 / 75 = 200. The setter is skipped when the list price is 0
            ' or the value is 100, since either would make the formula meaningless or divide by
            ' zero.
            If ListPurchasePrice <> 0 AndAlso value <> 100 Then
                NetPrice = (100 * ListPurchasePrice) / (100 - value)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.0##", 70, "Webrabatt", False, False)>
    Public Property WebDiscount As Decimal
        Get
            If SalesPrice <> 0 Then
                ' The discount is the web price's shortfall from SalesPrice as a percentage. For
                ' example, SalesPrice 200 and WebShopPrice 180 give 10. The result is 0 when there
                ' is no sales price.
                Return (SalesPrice - WebShopPrice) / SalesPrice * 100
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)

            ' Stored by writing WebShopPrice, whose setter announces WebDiscount. For example,
            ' SalesPrice 200 and a discount of 10 give 200 * 0.9 = 180.
            WebShopPrice = SalesPrice * (1 - (value / 100))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Lojalitetsprogram")>
    Public Property LoyaltyProgramId As Integer
        Get
            Return mLoyaltyProgramId
        End Get
        Set(value As Integer)
            If ChangeProperty(mLoyaltyProgramId, value) Then
                OnPropertyChange("LoyaltyProgramId")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, , 70, "Lojalitetskorttype")>
    Public Property LoyaltyCardType As LoyaltyCardTypeEnum
        Get
            Return mLoyaltyCardType
        End Get
        Set(value As LoyaltyCardTypeEnum)
            If ChangeProperty(mLoyaltyCardType, value) Then
                OnPropertyChange("LoyaltyCardType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded lazily from the cache by mArticleCategory1ID like the other links, but without a
    ''' SetDenyCreate call. Categories 2 to 9 below repeat this pattern with their own ID fields.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.1", 14, "Vare")>
    Public ReadOnly Property ArticleCategory1 As ArticleCategory1
        Get
            If mArticleCategory1 Is Nothing Then
                mArticleCategory1 = Cache(Of ArticleCategory1).GetID(mArticleCategory1ID)
                AddHandler mArticleCategory1.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory1
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.2", 15, "Vare")>
    Public ReadOnly Property ArticleCategory2 As ArticleCategory2
        Get
            If mArticleCategory2 Is Nothing Then
                mArticleCategory2 = Cache(Of ArticleCategory2).GetID(mArticleCategory2ID)
                AddHandler mArticleCategory2.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory2
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.3", 16, "Vare")>
    Public ReadOnly Property ArticleCategory3 As ArticleCategory3
        Get
            If mArticleCategory3 Is Nothing Then
                mArticleCategory3 = Cache(Of ArticleCategory3).GetID(mArticleCategory3ID)
                AddHandler mArticleCategory3.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory3
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.4", 17, "Vare")>
    Public ReadOnly Property ArticleCategory4 As ArticleCategory4
        Get
            If mArticleCategory4 Is Nothing Then
                mArticleCategory4 = Cache(Of ArticleCategory4).GetID(mArticleCategory4ID)
                AddHandler mArticleCategory4.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory4
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.5", 18, "Vare")>
    Public ReadOnly Property ArticleCategory5 As ArticleCategory5
        Get
            If mArticleCategory5 Is Nothing Then
                mArticleCategory5 = Cache(Of ArticleCategory5).GetID(mArticleCategory5ID)
                AddHandler mArticleCategory5.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory5
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.6", 19, "Vare")>
    Public ReadOnly Property ArticleCategory6 As ArticleCategory6
        Get
            If mArticleCategory6 Is Nothing Then
                mArticleCategory6 = Cache(Of ArticleCategory6).GetID(mArticleCategory6ID)
                AddHandler mArticleCategory6.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory6
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.7", 20, "Vare")>
    Public ReadOnly Property ArticleCategory7 As ArticleCategory7
        Get
            If mArticleCategory7 Is Nothing Then
                mArticleCategory7 = Cache(Of ArticleCategory7).GetID(mArticleCategory7ID)
                AddHandler mArticleCategory7.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory7
        End Get
    End Property

    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.8", 21, "Vare")>
    Public ReadOnly Property ArticleCategory8 As ArticleCategory8
        Get
            If mArticleCategory8 Is Nothing Then
                mArticleCategory8 = Cache(Of ArticleCategory8).GetID(mArticleCategory8ID)
                AddHandler mArticleCategory8.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory8
        End Get
    End Property

    ''' <summary>
    ''' The last category follows the same lazy lookup. Because the field is reused once set,
    ''' replacing the category ID later requires clearing this field elsewhere before the new
    ''' category is loaded.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.Link, , 100, "Varekat.9", 22, "Vare")>
    Public ReadOnly Property ArticleCategory9 As ArticleCategory9
        Get
            If mArticleCategory9 Is Nothing Then
                mArticleCategory9 = Cache(Of ArticleCategory9).GetID(mArticleCategory9ID)
                AddHandler mArticleCategory9.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleCategory9
        End Get
    End Property

End Class
