' Holds one purchase order line and turns typed or scanned input into an article, price,
' size/color and default quantities through a chain of lookups in the ArticleNo setter. Count,
' RecieveCount, RecievedCount and ToRecieveCount are kept in step, and the serial number list is
' padded to match the quantity being received. Fill and FetchMe load rows through a SqlDataReader
' passed by reference. Fill also joins the received sum and some article data, so the line can
' show them without loading the article. SaveMe writes the order row under a row-version check.
' When a receive quantity is set, it also inserts a receipt row, updates the article's average
' cost and links the serial numbers. Choosing or creating articles and sizes/colors is left to
' single-handler events that the UI supplies.
Imports System.ComponentModel
Imports PELLANOR
Imports PELLANOR.ALTALIO

''' <summary>
''' Order lines are stored as PurchaseOrderLines rows with LineType=1. Each goods receipt against a
''' line becomes a LineType=2 row with the same PurchaseOrderID and LineID. This class inserts those
''' receipt rows and sums them, but never loads them as objects.
''' </summary>
<ALTALIOClass("ArticleNo,Description,Count,Price,Discount,ToRecieveCount", "ID", "Bestillingslinje", "Bestillingslinjer")>
Public Class PurchaseOrderLine
    Inherits ObjectBase
Implements IDataErrorInfo
Implements IChild

    ''' <summary>
    ''' Raised after the serial number list has been padded to the receive quantity, so a handler
    ''' can ask the user to fill in the new numbers.
    ''' </summary>
    Public Event SerialNumbersWanted(ByVal sender As Object)

    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' An ID of 0 skips the query. Any other ID is fetched with a LineType=1 filter, and the line
    ''' falls back to Init when no row matches.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "PurchaseOrderLineID=" & CStr(ID), True) Then Init()
    End Sub
    ''' <summary>
    ''' Copies the order's delivery date, location and default discount onto the new line. Keeping
    ''' the parent lets ArticleNo read its GetSetCount/GetSetReceiveCount flags and lets SaveMe
    ''' check that the order header exists.
    ''' </summary>
    Public Sub New(ByVal Parent As PurchaseOrder)
        mParent = Parent
        mPurchaseDate = Parent.DeliveryDate
        mLocationID = Parent.LocationID
        mDiscount = Parent.DefaultDiscount
        Init()
    End Sub

    ''' <summary>
    ''' The setter tries, in order: "+" to create an article, exact article number, GTIN-13 EAN
    ''' lookup, a size/color label, supplier article number, producer article number, the
    ''' CreateArticleNotFound event, and finally a name search. Whatever it finds then sets the
    ''' description, price, freight, size/color, serial rows and default counts.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Varenr")> _
    Public Property ArticleNo() As String
        Set(ByVal value As String)
            Dim SizeColorID As Integer = 0
            ' "+" asks the CreateArticle handler for a brand new article. If the handler leaves
            ' Article empty, a warning is thrown and the line is left unchanged.
            If value = "+" Then
                Dim a As New CreateArticleEventArgs
                RaiseEvent CreateArticle(Me, a)
                If a.Article Is Nothing Then Throw New WarningException("Ingen vare opprettet")
                Article.ID = a.Article.ID
            Else
                ' Single quotes are doubled because the value is pasted into a SQL filter string.
                If Not Article.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then
                    Dim eanNumber As New EanNo
                    ' An EAN match gives both the article and, when the EAN belongs to one, the
                    ' exact size/color, so no chooser is needed later.
                    If Not eanNumber.Fetch(DRANEVEX.EanNo.GetGTIN13WhereClause(value.Trim)) Then
                        ' A GTIN-13 value starting with "021" is treated as a size/color label.
                        ' The nine characters from index 3 are parsed as a SizeColor ID, and a
                        ' parse failure or an ID that loads nothing is rejected as an invalid
                        ' label.
                        If Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then 'Look for ALTALIO sizecolor label 
                            Dim labelType As String = value.Substring(2, 1)
                            If labelType = 1 Then
                                Dim labelSizeColorID As Integer
                                If Integer.TryParse(value.Substring(3, 9), labelSizeColorID) Then
                                    Dim labelSizeColor As New SizeColor(labelSizeColorID)
                                    If labelSizeColor.ID > 0 Then
                                        Article.ID = labelSizeColor.Article.ID
                                        SizeColorID = labelSizeColor.ID
                                    Else
                                        Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                                    End If
                                Else
                                    Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                                End If
                            Else
                                Throw New WarningException("Ukjent ALTALIO etikett")
                            End If
                        Else
                            ' This matches the article's own supplier number or any of its
                            ' sizes/colors' supplier numbers, so several articles can come back.
                            Dim articles As New SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "' or ArticleId in (select articleid from sizecolors where supplierartno='" & value.Replace("'", "''") & "')")
                            If articles.Count > 0 Then
                                If articles.Count = 1 Then
                                    Article.ID = articles.Item(0).ID
                                    If Article.UseSizeColor Then
                                        ' Picks the size/color whose supplier number equals the
                                        ' typed value. The loop does not exit early, so the last
                                        ' match wins.
                                        For Each s As SizeColor In Article.SizeColors
                                            If s.SupplierArtNo = value Then
                                                SizeColorID = s.ID
                                            End If
                                        Next
                                    End If
                                Else
                                    ' Several supplier matches let the user choose. Closing the
                                    ' chooser without a pick throws CancelException rather than a
                                    ' warning.
                                    Dim a As New ChooseArticleEventArgs(articles)
                                    RaiseEvent ChooseArticle(Me, a)
                                    If a.Article Is Nothing Then Throw New CancelException("Avbrutt")
                                    Article.ID = a.Article.ID
                                    If Article.UseSizeColor Then
                                        For Each s As SizeColor In Article.SizeColors
                                            If s.SupplierArtNo = value Then
                                                SizeColorID = s.ID
                                            End If
                                        Next
                                    End If
                                End If
                            Else
                                ' The list is refilled with a producer article number query. One
                                ' hit is taken directly, and several go to ChooseArticle.
                                articles.Fill("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                                If articles.Count > 0 Then
                                    If articles.Count > 1 Then
                                        Dim a As New ChooseArticleEventArgs(articles)
                                        RaiseEvent ChooseArticle(Me, a)
                                        If a.Article Is Nothing Then Throw New WarningException("Ingen vare valgt")
                                        Article.ID = a.Article.ID
                                    Else
                                        Article.ID = articles.Item(0).ID
                                    End If
                                Else
                                    ' Nothing matched by number, so the typed value is offered to
                                    ' a handler that may create an article from it.
                                    Dim a As New CreateArticleEventArgs(value)
                                    RaiseEvent CreateArticleNotFound(Me, a)
                                    If a.Article Is Nothing Then
                                        ' Spaces become SQL wildcards, so "blue shirt" searches
                                        ' Name like '%blue%shirt%'.
                                        articles.Fill("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                        If articles.Count > 0 Then
                                            If articles.Count > 1 Then
                                                Dim b As New ChooseArticleEventArgs(articles)
                                                RaiseEvent ChooseArticle(Me, b)
                                                If b.Article Is Nothing Then Throw New WarningException("Ingen vare valgt")
                                                Article.ID = b.Article.ID
                                            Else
                                                Article.ID = articles.Item(0).ID
                                            End If
                                        Else
                                            Throw New WarningException("Finner ikke vare")
                                        End If
                                    Else
                                        ' For an article created from the typed value, the
                                        ' size/color whose EAN string equals that value is
                                        ' preselected.
                                        Article.ID = a.Article.ID
                                        For Each s As SizeColor In Article.SizeColors
                                            If s.EanNoString = value Then
                                                SizeColorID = s.ID
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' The size/color comes straight from the EAN row and may be 0 when the EAN
                        ' belongs to the article itself.
                        Article.ID = eanNumber.Article.ID
                        SizeColorID = eanNumber.SizeColorID
                    End If
                End If
            End If
            ' An expired article is accepted only on a line whose order is set to receive
            ' quantities. A blocked article is always rejected.
            If Article.Status = ArticleStatusEnum.Expired Then
                If mParent Is Nothing OrElse Not mParent.GetSetReceiveCount() Then
                    Throw New WarningException(Article.ArticleNo & " - " & Article.Name & " er utgått")
                End If
            ElseIf Article.Status = ArticleStatusEnum.Blocked Then
                Throw New WarningException(Article.ArticleNo & " - " & Article.Name & " er sperret")
            End If
            ' Follows the replacement chain to its last article. Example: A replaced by B, B
            ' replaced by C, ends on C. The size/color is dropped because it was found for the
            ' first article.
            If Article.ReplacementArticle.ID > 0 Then
                SizeColorID = 0
                Do
                    Article.ID = Article.ReplacementArticle.ID
                Loop While Article.ReplacementArticle.ID > 0
            End If
            ' The description is reset to the article name here, so a description typed earlier is
            ' overwritten. Size and color names are appended further down.
            mDescription = Article.Name
            ' Price order: the list purchase price if nonzero; else the currency-based current
            ' purchase price when the article has a nonzero currency price and a currency; else
            ' the plain purchase price.
            If Article.ListPurchasePrice = 0 Then
                If Article.CurrencyPurchasePrice <> 0 AndAlso Article.Currency.ID > 0 Then
                    ' When the setup asks for it, today's rate for the article's ISO code is
                    ' copied onto the article's currency before CurrentPurchasePrice is read. An
                    ' unknown code keeps the stored rate.
                    If SetupUI.GetUseLiveCurrencyRateForGoodsReceipt Then
                        Dim currency As Tools.CurrencyRate
                        If Tools.ReadCurrencies.TryGetValue(Article.Currency.ISO.Trim, currency) Then
                            Article.Currency.ExchangeRate = currency.Rate
                            Article.Currency.ExchangeUnit = currency.Unit
                        End If
                    End If
                    mPrice = Article.CurrentPurchasePrice
                Else
                    mPrice = Article.PurchasePrice
                End If
            Else
                mPrice = Article.ListPurchasePrice
            End If
            mFreight = Article.Freight
            ' Receive price and freight start equal to the order values. The user can then
            ' override them for this receipt.
            mRecievePrice = mPrice
            mRecieveFreight = mFreight
            If mArticle.UseSizeColor Then
                ' No size/color was identified for an article that needs one, so the
                ' ChooseSizeColor handler supplies the ID and may also give a quantity.
                If SizeColorID = 0 Then
                    Dim args As New ChooseSizeColorEventArgs
                    args.Article = mArticle
                    RaiseEvent ChooseSizeColor(Me, args)
                    mSizeColorID = args.SizeColorID
                    If Not mSizeColor Is Nothing Then mSizeColor.ID = mSizeColorID
                    If Not mParent Is Nothing Then
                        ' The quantity from the chooser fills Count and/or RecieveCount, depending
                        ' on which quantities the order sets. A quantity of 0 leaves them
                        ' unchanged.
                        If mParent.GetSetCount Then
                            If args.Count <> 0 Then Count = args.Count
                        End If
                        If mParent.GetSetReceiveCount Then
                            If args.Count <> 0 Then RecieveCount = args.Count
                        End If
                    End If
                Else
                    mSizeColorID = SizeColorID
                    If Not mSizeColor Is Nothing Then mSizeColor.ID = mSizeColorID
                End If

                ' Example: "Shirt" with color Blue and size M becomes "Shirt Blue M".
                If mSizeColorID > 0 Then mDescription &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
            Else
                mSizeColorID = 0
                If Not mSizeColor Is Nothing Then mSizeColor.Clear()
            End If
            ' Serial rows from a previous article are marked deleted before new blank rows are
            ' added for the current receive quantity.
            SerialNumbers.MarkItemsDeleted()
            If mArticle.SerialNumbers > 1 Then
                If mRecieveCount <> 0 Then
                    While SerialNumbers.Count < Math.Abs(mRecieveCount)
                        SerialNumbers.AddNew()
                    End While
                    If SerialNumbers.Count > 0 Then
                        RaiseEvent SerialNumbersWanted(Me)
                    End If
                End If
            End If
            ' A zero Count on an order that sets counts defaults to the purchase count, then the
            ' packing count, then 1. Example: purchase count 0 and packing count 12 gives Count
            ' 12.
            If Not mParent Is Nothing AndAlso mParent.GetSetCount Then
                If mCount = 0 Then
                    If mArticle.PurchaseCount = 0 Then
                        If mArticle.PackingCount = 0 Then
                            Count = 1
                        Else
                            Count = mArticle.PackingCount
                        End If
                    Else
                        Count = mArticle.PurchaseCount
                    End If
                End If
            End If
            ' RecieveCount defaults to 1 only when it is still 0 and the order sets receive
            ' counts.
            If Not mParent Is Nothing AndAlso mParent.GetSetReceiveCount Then
                If mRecieveCount = 0 Then
                    RecieveCount = 1
                End If
            End If
            ' An empty property name notifies bindings that every property may have changed, since
            ' price, description and counts were all rewritten.
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Update)
            OnPropertyChange(String.Empty)
            ValidateMe()
        End Set
        Get
            ' When the article is not loaded, the getter returns the article number taken from
            ' Fill's join, which avoids creating an Article per row.
            If mArticle Is Nothing Then
                Return mArticle_ArticleNo
            Else
                Return Article.ArticleNo
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Vare")> _
    Public ReadOnly Property Article() As Article
        Get
            ' Lazily builds the article from mArticleID. ValidateMe and many getters touch this
            ' property, so reading them may create the article.
            If mArticle Is Nothing Then mArticle = New Article(mArticleID)
            Return mArticle
        End Get
    End Property
    Private mLineID As Integer
    Private mArticle As Article
    Private mArticleID As Integer

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Beskrivelse")> _
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange("Description")
            End If
        End Set
    End Property
    Private mDescription As String

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Antall")> _
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            ' Same range check as the other decimal setters. Negative values pass here, but
            ' ValidateMe then marks the line invalid.
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Antall må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mCount, value) Then
                ' Remaining = ordered - already received - receiving now. Example: Count 10,
                ' received 3, receiving 2 gives ToRecieveCount 5.
                ToRecieveCount = mCount - RecievedCount - mRecieveCount
                ValidateMe()
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property
    Private mCount As Decimal

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Pris")> _
    Public Property Price() As Decimal
        Get
            Return mPrice
        End Get
        Set(ByVal value As Decimal)
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Pris må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mPrice, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property
    Private mPrice As Decimal

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Rabatt")> _
    Public Property Discount() As Decimal
        Get
            Return mDiscount
        End Get
        Set(ByVal value As Decimal)
            ' Discount is a percentage. The amount properties multiply by (100 - Discount) / 100.
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Rabatt må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mDiscount, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property
    Private mDiscount As Decimal

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Frakt")> _
    Public Property Freight() As Decimal
        Get
            Return mFreight
        End Get
        Set(ByVal value As Decimal)
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Frakt må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mFreight, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property
    Private mFreight As Decimal

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Mottat antall")> _
    Public ReadOnly Property RecievedCount() As Decimal
        Get
            ' After Fill the received sum is already known. After FetchMe it is queried on first
            ' read.
            If Not mRecievedUpdated Then
                RefreshReceived()
            End If
            Return mRecievedCount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Motta nå")> _
    Public Property RecieveCount() As Decimal
        Get
            Return mRecieveCount
        End Get
        Set(ByVal Value As Decimal)
            If Value < -999999999.99 OrElse Value > 999999999.99 Then Throw New WarningException("'Motta nå' må være mellom -999 999 999,99 og 999 999 999,99")
            ' added is old minus new, so raising the receive quantity gives a negative value.
            ' Example: 0 to 4 gives added = -4, remaining 10 becomes 6, and LabelCount goes up by
            ' 4.
            Dim added As Decimal = mRecieveCount - Value
            If ChangeProperty(mRecieveCount, Value) Then
                mToRecieveCount += added
                ' Remaining is clamped at 0 when more is received than was outstanding.
                If mToRecieveCount < 0 Then mToRecieveCount = 0
                mLabelCount -= added
                ValidateMe()
                OnPropertyChange(String.Empty)
                ' Uses the loaded article's serial setting, or the value joined in by Fill when
                ' the article has not been loaded.
                If ((Not mArticle Is Nothing AndAlso Article.SerialNumbers > 1) OrElse mArticle_SerialNumbers > 1) Then
                    ' When the quantity drops, existing serial rows are discarded and blank rows
                    ' are added again up to the new absolute quantity. A negative quantity (a
                    ' return) still gets rows.
                    If added > 0 Then
                        SerialNumbers.MarkItemsDeleted()
                    End If
                    While SerialNumbers.Count < Math.Abs(mRecieveCount)
                        SerialNumbers.AddNew()
                    End While
                    If SerialNumbers.Count > 0 Then
                        RaiseEvent SerialNumbersWanted(Me)
                    End If
                End If
            End If
        End Set
    End Property
    Private mRecievedCount As Decimal
    Private mRecieveCount As Decimal

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Mottaks pris")> _
    Public Property RecievePrice() As Decimal
        Get
            Return mRecievePrice
        End Get
        Set(ByVal value As Decimal)
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Mottakspris må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mRecievePrice, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property
    Private mRecievePrice As Decimal

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Mottaks frakt")> _
    Public Property RecieveFreight() As Decimal
        Get
            Return mRecieveFreight
        End Get
        Set(ByVal value As Decimal)
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Mottaksfrakt må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mRecieveFreight, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property
    Private mRecieveFreight As Decimal

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Rest")> _
    Public Property ToRecieveCount() As Decimal
        Get
            Return mToRecieveCount
        End Get
        Set(ByVal value As Decimal)
            If value < -999999999.99 OrElse value > 999999999.99 Then Throw New WarningException("Rest må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(mToRecieveCount, value) Then
                OnPropertyChange("ToRecieveCount")
            End If
        End Set
    End Property
    Private mToRecieveCount As Decimal
    Private mRecievedUpdated As Boolean

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Motta netto beløp")> _
    Public ReadOnly Property RecieveNetAmount() As Decimal
        Get
            ' Example: receiving 4 at 100 with 10% discount and 20 freight gives 4 * 100 * 90 /
            ' 100 + 20 = 380.
            Return (((mRecieveCount * mRecievePrice) * (100 - mDiscount)) / 100) + mRecieveFreight
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Motta mva beløp")> _
    Public ReadOnly Property RecieveVatAmount() As Decimal
        Get
            If Not mArticle Is Nothing Then
                ' With the article loaded, the posting group computes VAT on the discounted goods
                ' amount, and a quarter of the receive freight is added on top.
                Return Article.PostingGroup.GetVatAmount((mRecieveCount * mRecievePrice * (100 - mDiscount)) / 100, True, False, VatBase.SalesAmount, 0) + mRecieveFreight * 0.25
            End If
            ' Without the article, VatTax * Percentage from Fill's join is used on the goods
            ' amount only. Example: goods 360 at 25 gives 90.
            Return (((mRecieveCount * mRecievePrice * (100 - mDiscount)) / 100) * mArticle_PostingGroup_VatPercentage) / 100
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Motta beløp")> _
    Public ReadOnly Property RecieveAmount() As Decimal
        Get
            Return RecieveNetAmount + RecieveVatAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Nettobeløp")> _
    Public ReadOnly Property NetAmount() As Decimal
        Get
            ' Same formula as RecieveNetAmount but with the ordered quantity, order price and
            ' order freight.
            Return ((mCount * mPrice * (100 - mDiscount)) / 100) + mFreight
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "Serienr")> _
    Public ReadOnly Property SerialNumbers() As SmartList(Of SerialNumber)
        Get
            ' Created on first use and wired so that changes in serial validity or edit state
            ' revalidate this line and mark it changed.
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New SmartList(Of SerialNumber)(Me)
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
            End If
            Return mSerialNumbers
        End Get
    End Property
    Private mSerialNumbers As SmartList(Of SerialNumber)

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Antall etiketter")> _
    Public Property LabelCount() As Integer
        Get
            Return mLabelCount
        End Get
        Set(ByVal value As Integer)
            ' LabelCount is not range-checked through ChangeProperty and raises no change
            ' notification. RecieveCount also moves it by the change in received quantity.
            If value < -999999999 OrElse value > 999999999 Then Throw New WarningException("Antall etiketter må være mellom -999 999 999,99 og 999 999 999,99")
            mLabelCount = value
        End Set
    End Property
    Private mLabelCount As Integer

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Lager ID")> _
    Public Property LocationID() As Integer
        Get
            Return mLocationID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLocationID, value) Then
                OnPropertyChange("LocationID")
            End If
        End Set
    End Property
    Private mLocationID As Integer

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Frg/str ID")> _
    Public Property SizeColorID() As Integer
        Get
            ' Once the size/color object exists, its ID is the source of truth and mSizeColorID
            ' may be stale.
            If mSizeColor Is Nothing Then
                Return mSizeColorID
            Else
                Return mSizeColor.ID
            End If
        End Get
        Set(ByVal value As Integer)
            ' Setting the ID on a loaded size/color goes through its IdChanged event to
            ' SizeColorChanged instead of through this setter's own notification.
            If mSizeColor Is Nothing Then
                If ChangeProperty(mSizeColorID, value) Then
                    OnPropertyChange("SizeColorID")
                    ValidateMe()
                End If
            Else
                mSizeColor.ID = value
            End If
        End Set
    End Property
    Private mSizeColorID As Integer

    <ALTALIOAttribute(PropertyType.Normal, "g", 100, "Dato")> _
    Public Property PurchaseDate() As Date?
        Get
            Return mPurchaseDate
        End Get
        Set(ByVal value As Date?)
            If ChangeProperty(mPurchaseDate, value) Then
                OnPropertyChange("PurchaseDate")
            End If
        End Set
    End Property
    Private mPurchaseDate As Date?

    <ALTALIOAttribute(PropertyType.Normal, "", 200, "Linjeinfo")> _
    Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInfo, value) Then
                OnPropertyChange("Info")
            End If
        End Set
    End Property
    Dim mInfo As String

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Frg/str")> _
    Public ReadOnly Property SizeColor() As SizeColor
        Get
            If mSizeColor Is Nothing Then
                ' Taken from the shared SizeColor cache and subscribed to IdChanged, so changing
                ' its ID marks this line changed and revalidates it.
                mSizeColor = Cache(Of SizeColor).GetID(mSizeColorID)
                AddHandler mSizeColor.IdChanged, AddressOf SizeColorChanged
            End If
            Return mSizeColor
        End Get
    End Property
    Private mSizeColor As SizeColor

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "EPL antall")>
    Public ReadOnly Property EPLCount As Decimal
        Get
            Return mEPLCount
        End Get
    End Property
    Private mEPLCount As Decimal

    ''' <summary>
    ''' EPLCount is read-only to bindings and can only be changed through this method.
    ''' </summary>
    Public Sub SetEPLCount(ByVal value As Decimal)
        If ChangeProperty(mEPLCount, value) Then
            OnPropertyChange("EPLCount")
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Valutapris")>
    Public Property CurrencyPrice As Decimal
        Get
            ' Converts using the order's currency. Example: receive price 1000, rate 950, unit 100
            ' gives 1000 / 950 * 100 ≈ 105.26. Without a positive rate and unit, the local price
            ' is returned.
            If PurchaseOrder.Currency.ExchangeRate > 0 AndAlso PurchaseOrder.Currency.ExchangeUnit > 0 Then
                Return RecievePrice / PurchaseOrder.Currency.ExchangeRate * PurchaseOrder.Currency.ExchangeUnit
            Else
                Return RecievePrice
            End If
        End Get
        Set(value As Decimal)
            ' Inverse of the getter: 105.26 * 950 / 100 ≈ 1000 is stored as RecievePrice, which
            ' goes through its range check.
            If PurchaseOrder.Currency.ExchangeRate > 0 AndAlso PurchaseOrder.Currency.ExchangeUnit > 0 Then
                RecievePrice = value * PurchaseOrder.Currency.ExchangeRate / PurchaseOrder.Currency.ExchangeUnit
            Else
                RecievePrice = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Valutabeløp")>
    Public ReadOnly Property CurrencyAmount As Decimal
        Get
            If PurchaseOrder.Currency.ExchangeRate > 0 AndAlso PurchaseOrder.Currency.ExchangeUnit > 0 Then
                Return RecieveNetAmount / PurchaseOrder.Currency.ExchangeRate * PurchaseOrder.Currency.ExchangeUnit
            Else
                Return RecieveNetAmount
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 70, "Pakninger")>
    Public Property PackingCount As Decimal
        Get
            ' Expresses Count in packages. Example: Count 24 with PackingCount 6 gives 4. Setting
            ' 4 packages stores Count 24, which recomputes the remaining quantity.
            If Article.PackingCount <> 0 Then
                Return Count / Article.PackingCount
            Else
                Return Count
            End If
        End Get
        Set(value As Decimal)
            If Article.PackingCount <> 0 Then
                Count = value * Article.PackingCount
            Else
                Count = value
            End If
        End Set

    End Property
    <ALTALIOAttribute(PropertyType.Normal, "", 70, "Pakninger")>
    Public Property RecievePackingCount As Decimal
        Get
            ' Same conversion for the receive quantity. Setting it goes through RecieveCount, so
            ' the remaining quantity, label count and serial rows follow.
            If Article.PackingCount <> 0 Then
                Return RecieveCount / Article.PackingCount
            Else
                Return RecieveCount
            End If
        End Get
        Set(value As Decimal)
            If Article.PackingCount <> 0 Then
                RecieveCount = value * Article.PackingCount
            Else
                RecieveCount = value
            End If
        End Set

    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Innkjøp Valutapris")>
    Public Property CurrencyPurchasePrice As Decimal
        Get
            ' Uses the article's currency, not the order's, so CurrencyPurchasePrice and
            ' CurrencyPrice can use different rates.
            If Article.Currency.ExchangeRate > 0 AndAlso Article.Currency.ExchangeUnit > 0 Then
                Return Price / Article.Currency.ExchangeRate * Article.Currency.ExchangeUnit
            Else
                Return Price
            End If
        End Get
        Set(value As Decimal)
            If Article.Currency.ExchangeRate > 0 AndAlso Article.Currency.ExchangeUnit > 0 Then
                Price = value * Article.Currency.ExchangeRate / Article.Currency.ExchangeUnit
            Else
                Price = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Innkjøp Valutabeløp")>
    Public ReadOnly Property CurrencyPurchaseNetAmount As Decimal
        Get
            If Article.Currency.ExchangeRate > 0 AndAlso Article.Currency.ExchangeUnit > 0 Then
                Return NetAmount / Article.Currency.ExchangeRate * Article.Currency.ExchangeUnit
            Else
                Return NetAmount
            End If
        End Get
    End Property

    Public ReadOnly Property SerialNumbersString() As String
        Get
            ' Joins the serial numbers in list order, for example "A1, A2". An empty list gives an
            ' empty string.
            If SerialNumbers.Count > 0 Then
                Dim s(SerialNumbers.Count - 1) As String
                For Line As Integer = 0 To SerialNumbers.Count - 1
                    s(Line) = SerialNumbers.Item(Line).SerialNumber
                Next
                Return String.Join(", ", s)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Ordre")> _
    Public ReadOnly Property PurchaseOrder() As PurchaseOrder
        Get
            ' Loads the order from mParentID on first read and keeps it in mParent, so SaveMe's
            ' parent check passes once this property has been read.
            If mParent Is Nothing Then mParent = New PurchaseOrder(mParentID)
            Return mParent
        End Get
    End Property
    Private mParent As PurchaseOrder
    Private mParentID As Integer


#Region "Non DB"
    <ALTALIOAttribute(PropertyType.Normal, "", 60, "Disponibelt")>
    Public ReadOnly Property AvailableStock As Decimal
        Get
            ' Stock figures come from the size/color when one is set on the line, and otherwise
            ' from the whole article.
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.AvailableStock
            Else
                Return Article.AvailableStock
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 60, "I ordre")>
    Public ReadOnly Property InOrderCount As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.OrderCount
            Else
                Return Article.OrderCount
            End If
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Normal, "", 60, "I bestilling")>
    Public ReadOnly Property InPurchaseOrderCount As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.PurchaseOrderCount
            Else
                Return Article.PurchaseOrderCount
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 60, "Lev.varenr.")>
    Public ReadOnly Property SupplierArticleNo As String
        Get
            ' Falls back to the article's supplier number when the size/color has none or is not
            ' set.
            If ISNullID(mSizeColor, mSizeColorID) > 0 AndAlso Not String.IsNullOrWhiteSpace(SizeColor.SupplierArtNo) Then
                Return SizeColor.SupplierArtNo
            Else
                Return Article.SupplierArticleNo
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 60, "Ean nr.")>
    Public ReadOnly Property EanNo As String
        Get
            ' Uses the size/color's EAN when present, otherwise the article's first EAN.
            If ISNullID(mSizeColor, mSizeColorID) > 0 AndAlso Not String.IsNullOrWhiteSpace(SizeColor.EanNoString) Then
                Return SizeColor.EanNoString
            Else
                Return Article.FirstEanNo
            End If
        End Get
    End Property

#End Region


    Protected Overrides Sub DeleteMe()
        ' Serial rows are marked deleted and accepted before the line row is removed.
        SerialNumbers.MarkItemsDeleted()
        SerialNumbers.AcceptChanges()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("PurchaseOrderLineID", mID)
        SqlCmd.CommandText = "Delete from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 (a constraint conflict) becomes a warning naming this line's
            ' description and the table reported in the error message. Any other SQL error is
            ' rethrown.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Public Overrides Function Fill(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        ' A null reader means this is the first row, so the query runs. Later calls pass the same
        ' reader by reference and just read the next row.
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            If String.IsNullOrEmpty(Filter) Then
                SqlCmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, RowVersion, LocationID, SizeColorID, PurchaseDate, a.a_s, a_ArticleNo, P_Percentage, R_Sum, Discount, Info, EPLCount from PurchaseOrderLines left join (select articleid as a_id, serialnumbers as a_s, ArticleNo as a_ArticleNo, PostingGroupID as a_PostingGroupID from articles) as a on purchaseorderlines.articleid=a.a_id left join (select PostingGroupID as P_ID, VatTax * Percentage as P_Percentage from PostingGroups left join Vats on PostingGroups.Vat1ID=Vats.VatID) as P on a.a_PostingGroupID=P.P_ID left join (select LineID as R_LineID, sum([count]) as R_Sum from purchaseorderlines where linetype=2 group by LineID) as R on PurchaseOrderLines.LineiD=R.R_LineID where LineType=1"
            Else
                ' The filter is inserted into both the receipt-sum subquery and the outer query,
                ' so it must use columns valid in both, such as PurchaseOrderID.
                SqlCmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, RowVersion, LocationID, SizeColorID, PurchaseDate, a.a_s, a_ArticleNo, P_Percentage, R_Sum, Discount, Info, EPLCount from PurchaseOrderLines left join (select articleid as a_id, serialnumbers as a_s, ArticleNo as a_ArticleNo, PostingGroupID as a_PostingGroupID from articles) as a on purchaseorderlines.articleid=a.a_id left join (select PostingGroupID as P_ID, VatTax * Percentage as P_Percentage from PostingGroups left join Vats on PostingGroups.Vat1ID=Vats.VatID) as P on a.a_PostingGroupID=P.P_ID left join (select LineID as R_LineID, sum([count]) as R_Sum from purchaseorderlines where linetype=2 and " & Filter & " group by LineID) as R on PurchaseOrderLines.LineiD=R.R_LineID where LineType=1 and " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the shared connection's lifetime to this reader.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Column indexes follow the select list order. Changing the SELECT means renumbering
            ' every read below.
            mID = SqlReader.Item(0)
            mParentID = IsNull(SqlReader.Item(1), 0)
            mLineID = IsNull(SqlReader.Item(2), 0)
            mArticleID = IsNull(SqlReader.Item(3), 0)
            mDescription = IsNull(SqlReader.Item(4), String.Empty)
            mCount = IsNull(SqlReader.Item(5), 0)
            mPrice = IsNull(SqlReader.Item(6), 0)
            mFreight = IsNull(SqlReader.Item(7), 0)
            mToRecieveCount = IsNull(SqlReader.Item(8), 0)
            mRowVersion = SqlReader.Item(9)
            mLocationID = IsNull(SqlReader.Item(10), 0)
            mSizeColorID = IsNull(SqlReader.Item(11), 0)
            ' A null purchase date is replaced with the current time.
            mPurchaseDate = IsNull(SqlReader.Item(12), Now)
            mArticle_SerialNumbers = IsNull(SqlReader.Item(13), 0)
            mArticle_ArticleNo = IsNull(SqlReader.Item(14), String.Empty)
            mArticle_PostingGroup_VatPercentage = IsNull(SqlReader.Item(15), 0)
            ' R_Sum is the total of the LineType=2 rows with this LineID, so RecievedCount needs
            ' no extra query.
            mRecievedCount = IsNull(SqlReader.Item(16), 0)
            mDiscount = IsNull(SqlReader.Item(17), 0)
            mInfo = If(SqlReader.IsDBNull(18), String.Empty, SqlReader.GetString(18))
            mEPLCount = If(SqlReader.IsDBNull(19), 0, SqlReader.GetDecimal(19))
            ' The received sum came from the join, so RecievedCount will not query again.
            mRecievedUpdated = True
            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
            If Not mSizeColor Is Nothing Then mSizeColor.ID = mSizeColorID
            ' Receive price and freight are not stored on the order row, so they restart from the
            ' order's values after each load.
            mRecievePrice = mPrice
            mRecieveFreight = mFreight
            SetObjectState(IObjectBase.ObjectStateEnum.Display)
            SetIsChanged(False)
            ValidateMe()
            Return True
        Else
            ' When no more rows are left, the reader is closed, which also closes the connection.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            ' Selects fewer columns than Fill, with no joined article data or received sum, so
            ' those come later from the article or RefreshReceived.
            SqlCmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, RowVersion, LocationID, SizeColorID, PurchaseDate, Discount, Info, EPLCount from PurchaseOrderLines where LineType=1"
            If Filter <> "" Then SqlCmd.CommandText &= " and " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mParentID = IsNull(SqlReader.Item(1), 0)
            mLineID = IsNull(SqlReader.Item(2), 0)
            mArticleID = IsNull(SqlReader.Item(3), 0)
            mDescription = IsNull(SqlReader.Item(4), String.Empty)
            mCount = IsNull(SqlReader.Item(5), 0)
            mPrice = IsNull(SqlReader.Item(6), 0)
            mFreight = IsNull(SqlReader.Item(7), 0)
            mToRecieveCount = IsNull(SqlReader.Item(8), 0)
            mRowVersion = SqlReader.Item(9)
            mLocationID = IsNull(SqlReader.Item(10), 0)
            mSizeColorID = IsNull(SqlReader.Item(11), 0)
            mPurchaseDate = IsNull(SqlReader.Item(12), Now)
            mDiscount = IsNull(SqlReader.Item(13), 0)
            mInfo = If(SqlReader.IsDBNull(14), String.Empty, SqlReader.GetString(14))
            mEPLCount = If(SqlReader.IsDBNull(15), 0, SqlReader.GetDecimal(15))
            ' With CloseReader False, the caller keeps the reader open to read more rows.
            If CloseReader Then SqlReader.Close()
            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
            If Not mSizeColor Is Nothing Then mSizeColor.ID = mSizeColorID
            mRecievePrice = mPrice
            mRecieveFreight = mFreight
            ' The received sum is unknown after FetchMe, so the first read of RecievedCount
            ' queries it.
            mRecievedUpdated = False
            SetObjectState(IObjectBase.ObjectStateEnum.Display)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' A new line starts invalid with a "choose article" message, so it cannot be saved before
        ' an article is set.
        mSqlId = "PurchaseOrderLineID"
        mDescription = String.Empty
        mInfo = String.Empty
        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub
    Protected Overrides Sub ClearMe()
        mLineID = 0
        mArticleID = 0
        mLocationID = 0
        mInfo = String.Empty
        mSizeColorID = 0
        ' Quantities, prices and dates go back to their type defaults, and the validation message
        ' is reset as for a new line.
        mCount = Nothing
        If Not mArticle Is Nothing Then mArticle.Clear()
        If Not mSizeColor Is Nothing Then mSizeColor.Clear()
        mDescription = String.Empty
        mPurchaseDate = Nothing
        mRecievedCount = Nothing
        mPrice = Nothing
        mEPLCount = Nothing
        mRecievePrice = Nothing
        mRecieveCount = Nothing
        mDiscount = Nothing
        mRecievedUpdated = False
        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub
    Protected Overrides Sub SaveMe()
        ' The line must be valid and belong to an order that has already been saved, because both
        ' inserts need a PurchaseOrderID.
        If IsValid Then
            If mParent Is Nothing Then Throw (New Exception("Linjen er ikke knyttet til noe ordre!"))
            If mParent.ID = 0 Then Throw (New Exception("Ordrehode er ikke lagret"))
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            ' These parameters serve the order insert or update first, and are then reused with
            ' receive values for the receipt insert.
            SqlCmd.Parameters.AddWithValue("PurchaseOrderID", IsNullIDDB(mParent, mParentID))
            SqlCmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleID))
            SqlCmd.Parameters.AddWithValue("Description", mDescription)
            SqlCmd.Parameters.AddWithValue("Count", mCount)
            SqlCmd.Parameters.AddWithValue("Price", mPrice)
            SqlCmd.Parameters.AddWithValue("Freight", mFreight)
            SqlCmd.Parameters.AddWithValue("ToRecieveAverage", mToRecieveCount)
            SqlCmd.Parameters.AddWithValue("LocationID", IsNullIDDB(Nothing, mLocationID))
            SqlCmd.Parameters.AddWithValue("SizeColorID", IsNullIDDB(mSizeColor, mSizeColorID))
            SqlCmd.Parameters.AddWithValue("PurchaseDate", NothingToDBNull(mPurchaseDate))
            SqlCmd.Parameters.AddWithValue("Discount", mDiscount)
            SqlCmd.Parameters.AddWithValue("Info", mInfo)
            SqlCmd.Parameters.AddWithValue("EPLCount", mEPLCount)
            If ID = 0 Then
                SqlCmd.CommandText = "Select isnull(max(LineID),0) + 1 from PurchaseOrderLines where PurchaseOrderID=@PurchaseOrderID"
                mLineID = SqlCmd.ExecuteScalar()
                SqlCmd.Parameters.AddWithValue("LineID", mLineID)
                ' The OUTPUT clause returns the new identity and row version in the same round
                ' trip.
                SqlCmd.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, LineType, LocationID, SizeColorID, PurchaseDate, Discount, Info, EPLCount) output inserted.PurchaseOrderLineID, inserted.RowVersion values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @Freight, @ToRecieveAverage, 1, @LocationID, @SizeColorID, @PurchaseDate, @Discount, @Info, @EPLCount)"
                Using SqlReader = SqlCmd.ExecuteReader
                    SqlReader.Read()
                    ChangeProperty(mID, SqlReader.GetInt32(0))
                    mRowVersion = SqlReader.GetValue(1)
                End Using
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("PurchaseOrderLineID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' The update only matches when the stored row version equals the loaded one. A row
                ' changed by someone else matches nothing, so ExecuteScalar returns Nothing.
                SqlCmd.CommandText = "Update PurchaseOrderLines set ArticleID=@ArticleID, Description=@Description, Count=@Count, Price=@Price, Freight=@Freight, ToRecieveAverage=@ToRecieveAverage, LocationID=@locationID, SizeColorID=@SizeColorID, PurchaseDate=@PurchaseDate, Discount=@Discount, Info=@Info, EPLCount=@EPLCount output inserted.RowVersion where PurchaseOrderLineID=@PurchaseOrderLineID and RowVersion=@RowVersion"
                Dim Result = SqlCmd.ExecuteScalar()
                If Result Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                End If
                mRowVersion = Result
            End If

            ' A nonzero receive quantity adds a receipt row. A negative quantity is recorded as a
            ' return.
            If mRecieveCount <> 0 Then
                ' The article is reloaded so the average cost is computed from the current stock.
                ' Stock control is switched on so the receipt is tracked.
                Article.Fetch("ArticleID=" & CStr(Article.ID))
                If Not Article.StockControl Then
                    Article.StockControl = True
                    Article.Save()
                End If

                ' Negative stock counts as 0. Example: stock 10 at average 50, receiving 5 with
                ' net 300, gives (500 + 300) / 15 ≈ 53.33. With stock -3 the result is 300 / 5 =
                ' 60.
                Dim CurrentStock As Decimal = Article.Stock
                If CurrentStock < 0 Then CurrentStock = 0
                Dim AverageToRecieve As Decimal
                If mRecieveCount > 0 Then
                    AverageToRecieve = (CurrentStock * Article.AveragePurchasePrice + RecieveNetAmount) / (CurrentStock + mRecieveCount)
                Else
                    ' A return keeps the article's current average cost.
                    AverageToRecieve = Article.AveragePurchasePrice
                End If

                ' The receipt row stores the receive quantity, price, freight and the new average
                ' in the ToRecieveAverage column.
                SqlCmd.Parameters("Count").Value = mRecieveCount
                SqlCmd.Parameters("Price").Value = mRecievePrice
                SqlCmd.Parameters("Freight").Value = mRecieveFreight
                SqlCmd.Parameters("ToRecieveAverage").Value = AverageToRecieve
                ' LineID is already a parameter when this save inserted the order line. On an
                ' update it has to be added.
                If SqlCmd.Parameters.Contains("LineID") Then
                    SqlCmd.Parameters("LineID").Value = mLineID
                Else
                    SqlCmd.Parameters.AddWithValue("LineID", mLineID)
                End If
                SqlCmd.Parameters.AddWithValue("PackingListNo", PurchaseOrder.GetPackingListNo())
                SqlCmd.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, LineType, LocationID, SizeColorID, Discount, PackingListNo, EPLCount) values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @Freight, @ToRecieveAverage, 2, @locationID, @SizeColorID, @Discount, @PackingListNo, @EPLCount)"
                SqlCmd.ExecuteNonQuery()
                ' Reads the identity of the receipt row just inserted on this connection, so
                ' serial numbers can point to it.
                SqlCmd.CommandText = "Select @@IDENTITY from PurchaseOrderLines"
                Dim InPurchaseOrderLineID As Integer = SqlCmd.ExecuteScalar()
                ' Only positive receipts change the article. Example: receive freight 20 over 4
                ' units gives freight 5 per unit, and price 100 at 10% discount gives purchase
                ' price 90.
                If mRecieveCount > 0 Then
                    Article.AveragePurchasePrice = AverageToRecieve
                    Article.Freight = mRecieveFreight / mRecieveCount
                    Article.PurchasePrice = (mRecievePrice * (100 - mDiscount)) / 100
                    Article.Save()
                End If
                If Article.SerialNumbers <> 0 Then

                    ' Returns mark serial numbers as leaving through this receipt row. Positive
                    ' receipts mark them as arriving through it.
                    If mRecieveCount < 0 Then
                        For Each SerialNumber As SerialNumber In SerialNumbers
                            SerialNumber.OutId = InPurchaseOrderLineID
                            SerialNumber.OutType = SerialNumberOutType.PurchaseOrder
                        Next
                    Else
                        For Each SerialNumber As SerialNumber In SerialNumbers
                            SerialNumber.InID = InPurchaseOrderLineID
                            SerialNumber.InType = SerialNumberInType.PurchaseOrder
                        Next
                    End If
                End If
                If Not mSerialNumbers Is Nothing Then SerialNumbers.AcceptChanges()
            End If

            SqlCon.Close()
        Else
            Throw New WarningException("Bestillingslinjen er ikke gyldig" & vbCrLf & mError)
        End If
        Try
            ' Exceptions from SharedSaved handlers are swallowed, so a failing listener cannot
            ' turn a completed save into an error.
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Raised when the shared size/color object's ID changes. The line is marked for update,
    ''' revalidated and refreshed in bindings.
    ''' </summary>
    Protected Sub SizeColorChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Update)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
    Protected Sub SerialNumbersIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        SetIsChanged(e.NewState)
    End Sub
    Protected Sub SerialNumbersIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Builds one message from all failures, separated by line breaks. The line is valid only when
    ''' that message stays empty.
    ''' </summary>
    Public Sub ValidateMe()
        mError = String.Empty
        If Not mArticle Is Nothing Then
            If mArticle.ID = 0 Then
                mError = "Artikkel kan ikke være blank"
            End If
            If mArticle.UseSizeColor AndAlso ISNullID(mSizeColor, mSizeColorID) = 0 Then
                mError &= vbCrLf & "Du må angi farge størrelse"
            End If
        Else
            ' Reading Article here creates the article from mArticleID when it was not loaded yet.
            If Article.ID = 0 Then
                mError = "Artikkel kan ikke være blank"
            End If
        End If
        If Not mSerialNumbers Is Nothing AndAlso Not mSerialNumbers.IsValid Then
            mError &= vbCrLf & "Noe er galt med serienr"
        End If
        ' A negative order quantity is rejected here, while a negative receive quantity for
        ' returns is allowed.
        If Count < 0 Then
            mError &= vbCrLf & "Antall kan ikke være negativt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

#Region "IDataErrorInfo"
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column errors are reported. Bindings only see the whole-line message from Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
    Dim mError As String
#End Region

    ''' <summary>
    ''' Loads all order lines of the given parent through Fill, sharing the reader across calls.
    ''' </summary>
    Public Overloads Function fill(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.fill
        Return Fill(SqlReader, "PurchaseOrderID=" & CStr(Parent.ID))
    End Function

    Public Sub RefreshReceived()
        ' Lines never saved have LineID 0 and cannot have receipts, so no query runs and the
        ' stored value is kept.
        If Not mRecievedUpdated AndAlso mLineID > 0 Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("PurchaseOrderID", IsNullIDDB(mParent, mParentID))
            SqlCmd.Parameters.AddWithValue("LineID", mLineID)
            SqlCmd.CommandText = "Select sum(Count) from purchaseorderlines where PurchaseOrderID=@PurchaseOrderID and LineID=@LineID and LineType=2"
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            mRecievedCount = IsNull(SqlCmd.ExecuteScalar, 0)
            SqlCon.Close()
        End If
    End Sub

    ''' <summary>
    ''' Values joined in by Fill so the line can show its article number, serial setting and VAT
    ''' percentage without loading the article.
    ''' </summary>
    Private mArticle_SerialNumbers As Integer
    Private mArticle_ArticleNo As String
    Private mArticle_PostingGroup_VatPercentage As Decimal

    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    Private ChooseArticleSub As ChooseArticleDelegate
    Private CreateArticleSub As CreateArticleDelegate
    Private CreateArticleNotFoundSub As CreateArticleDelegate

    ''' <summary>
    ''' These events keep a single handler. Adding a handler replaces the previous one, removing any
    ''' handler clears it, and raising with no handler does nothing.
    ''' </summary>
    Public Custom Event ChooseSizeColor As ChooseSizeColorDelegate
        AddHandler(ByVal value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = value
        End AddHandler
        RemoveHandler(ByVal value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
            If ChooseSizeColorSub IsNot Nothing Then ChooseSizeColorSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    Public Custom Event ChooseArticle As ChooseArticleDelegate
        AddHandler(ByVal value As ChooseArticleDelegate)
            ChooseArticleSub = value
        End AddHandler
        RemoveHandler(ByVal value As ChooseArticleDelegate)
            ChooseArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
            If ChooseArticleSub IsNot Nothing Then ChooseArticleSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    Public Custom Event CreateArticle As CreateArticleDelegate
        AddHandler(ByVal value As CreateArticleDelegate)
            CreateArticleSub = value
        End AddHandler
        RemoveHandler(ByVal value As CreateArticleDelegate)
            CreateArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CreateArticleEventArgs)
            If CreateArticleSub IsNot Nothing Then CreateArticleSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    Public Custom Event CreateArticleNotFound As CreateArticleDelegate
        AddHandler(ByVal value As CreateArticleDelegate)
            CreateArticleNotFoundSub = value
        End AddHandler
        RemoveHandler(ByVal value As CreateArticleDelegate)
            CreateArticleNotFoundSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CreateArticleEventArgs)
            If CreateArticleNotFoundSub IsNot Nothing Then CreateArticleNotFoundSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    Public Delegate Sub ChooseSizeColorDelegate(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
    Public Delegate Sub ChooseArticleDelegate(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
    Public Delegate Sub CreateArticleDelegate(ByVal sender As Object, ByVal e As CreateArticleEventArgs)

    ''' <summary>
    ''' A shared event, so one subscription is told about every saved line of any order.
    ''' </summary>
    Public Shared Shadows Event SharedSaved As EventHandler(Of SavedEventArgs)
End Class
