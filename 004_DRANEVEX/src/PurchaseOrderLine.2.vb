' Holds one purchase order line (a LineType 1 row in PurchaseOrderLines) and records goods
' receipts against it as LineType 2 rows that share its PurchaseOrderID and LineID. Setting
' ArticleNo turns typed or scanned input into an article through a chain of lookups. Along the way
' it raises events so a form can pick among matches, create an article or choose a size/color, and
' it then fills in description, prices, freight, default counts and serial number slots. The Count
' and RecieveCount setters keep the ordered, received, receive-now and remaining quantities in
' step. SaveMe writes the line and, when a receive-now quantity is set, inserts the receipt row,
' updates the article's average purchase price and links serial numbers to that receipt.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ArticleNo,Description,Count,Price,Discount,ToRecieveCount", "ID", "Bestillingslinje", "Bestillingslinjer")>
Public Class PurchaseOrderLine
    Inherits ObjectBase
    Implements IChild, IDataErrorInfo


    ''' <summary>
    ''' Raised by the ArticleNo and RecieveCount setters after serial number entries have been
    ''' topped up, and only when the list is not empty, so a form can prompt for the actual numbers.
    ''' </summary>
    Public Event SerialNumbersWanted(sender As Object)

    'Event som kan defineres i forms og nyttes i businessobjektet
    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    Public Custom Event ChooseSizeColor As ChooseSizeColorDelegate
        AddHandler(value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = value
        End AddHandler
        RemoveHandler(value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As ChooseSizeColorEventArgs)
            If ChooseSizeColorSub IsNot Nothing Then ChooseSizeColorSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when several articles match the input. The handler sets e.Article to the choice;
    ''' leaving it Nothing makes the caller abort with an exception.
    ''' </summary>
    Private ChooseArticleSub As ChooseArticleDelegate
    Public Custom Event ChooseArticle As ChooseArticleDelegate
        AddHandler(value As ChooseArticleDelegate)
            ChooseArticleSub = value
        End AddHandler
        RemoveHandler(value As ChooseArticleDelegate)
            ChooseArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As ChooseArticleEventArgs)
            If ChooseArticleSub IsNot Nothing Then ChooseArticleSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when the input is "+". The handler must return the created article in e.Article,
    ''' otherwise the setter throws.
    ''' </summary>
    Private CreateArticleSub As CreateArticleDelegate
    Public Custom Event CreateArticle As CreateArticleDelegate
        AddHandler(value As CreateArticleDelegate)
            CreateArticleSub = value
        End AddHandler
        RemoveHandler(value As CreateArticleDelegate)
            CreateArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As CreateArticleEventArgs)
            If CreateArticleSub IsNot Nothing Then CreateArticleSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised with the typed value once the number, EAN, supplier and producer lookups have all
    ''' failed, so the handler can create the article from supplier data. If it returns none, a name
    ''' search follows.
    ''' </summary>
    Private CreateArticleNotFoundSub As CreateArticleDelegate
    Public Custom Event CreateArticleNotFound As CreateArticleDelegate
        AddHandler(value As CreateArticleDelegate)
            CreateArticleNotFoundSub = value
        End AddHandler
        RemoveHandler(value As CreateArticleDelegate)
            CreateArticleNotFoundSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As CreateArticleEventArgs)
            If CreateArticleNotFoundSub IsNot Nothing Then CreateArticleNotFoundSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Shared, so a listener hears the saves of every line instance. It is raised at the end of
    ''' SaveMe, and exceptions thrown by handlers are swallowed there.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mEPLCount As Decimal
    Private mInfo As String
    Private mPurchaseDate As Date?
    Private mLocationID As Integer
    ''' <summary>
    ''' Size/color id used while mSizeColor has not been created. Once the SizeColor getter creates
    ''' the object, the object's ID takes precedence in the SizeColorID getter and setter.
    ''' </summary>
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
    ''' <summary>
    ''' Set by the parent constructor or loaded lazily from mParentID by the PurchaseOrder getter.
    ''' SaveMe refuses to run without it.
    ''' </summary>
    Private mParent As PurchaseOrder
    Private mParentID As Integer
    Private mSerialNumbers As SmartList(Of SerialNumber)

    'Objektvariabler
    Private mLineID As Integer
    Private mArticle As Article
    Private mArticleID As Integer
    Private mDescription As String
    Private mCount As Decimal
    Private mPrice As Decimal
    Private mDiscount As Decimal
    Private mFreight As Decimal
    ''' <summary>
    ''' Total already received, i.e. the sum of Count over the LineType 2 rows for this order and
    ''' LineID. Fill sets it from the joined R_Sum; otherwise RefreshReceived queries it.
    ''' </summary>
    Private mRecievedCount As Decimal
    ''' <summary>
    ''' Quantity to receive at the next save. When nonzero, SaveMe writes it as a receipt row; a
    ''' negative value is handled as a return.
    ''' </summary>
    Private mRecieveCount As Decimal
    Private mRecievePrice As Decimal
    Private mRecieveFreight As Decimal
    ''' <summary>
    ''' Remaining quantity on the order line. It is persisted in the ToRecieveAverage column, which
    ''' the receipt rows use for the average purchase price instead.
    ''' </summary>
    Private mToRecieveCount As Decimal
    ''' <summary>
    ''' True when mRecievedCount is current. Fill sets it because its query joins the receipt sum;
    ''' FetchMe and ClearMe set it false, so RecievedCount queries the database.
    ''' </summary>
    Private mRecievedUpdated As Boolean
    Private mLabelCount As Integer
    Private mError As String
    ''' <summary>
    ''' These three values come only from the joins in Fill. They let list rows show the article
    ''' number, serial mode and VAT without creating an Article object; they stay zero or empty
    ''' after FetchMe.
    ''' </summary>
    Private mArticle_SerialNumbers As Integer
    Private mArticle_ArticleNo As String
    Private mArticle_PostingGroup_VatPercentage As Decimal

    ''' <summary>
    ''' Blank line. InitMe leaves it invalid until an article is chosen.
    ''' </summary>
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' The integer ID is converted to Boolean for AndAlso, so zero skips the query. When no
        ' LineType 1 row matches, the line is initialized as new instead.
        If ID AndAlso FetchMe(Nothing, "PurchaseOrderLineID=" & ID, True) Then
        Else
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' Copies the order's delivery date, location and default discount. The parent reference is
    ''' also what lets the ArticleNo setter apply the order's count and receive-count defaults.
    ''' </summary>
    Public Sub New(ByVal Parent As PurchaseOrder)
        mParent = Parent
        mPurchaseDate = Parent.DeliveryDate
        mLocationID = Parent.LocationID
        mDiscount = Parent.DefaultDiscount
        MyBase.Init()
    End Sub


    <ALTALIOAttribute(PropertyType.String, , 100, "Varenr")>
    Public Property ArticleNo As String
        Get
            ' Falls back to the article number loaded by Fill, so reading it for a grid row does
            ' not create and load an Article.
            If mArticle IsNot Nothing Then
                Return Article.ArticleNo
            Else
                Return mArticle_ArticleNo
            End If
        End Get
        Set(ByVal value As String)
            'Spes artnr
            Dim SizeColorId As Integer = 0
            ' Lookup order for the new value: "+" asks the form to create an article, then exact
            ' article number, EAN table, internal size/color label, supplier number, producer
            ' number, the CreateArticleNotFound event and finally a name search. Single quotes are
            ' doubled wherever the value is placed inside an SQL literal.
            If value = "+" Then
                Dim e As New CreateArticleEventArgs
                RaiseEvent CreateArticle(Me, e)
                If e.Article Is Nothing Then
                    Throw New WarningException("Ingen vare opprettet")
                Else
                    Article.ID = e.Article.ID
                End If
            ElseIf Article.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then   'Vanlig vare
            Else
                'Eannr
                Dim Gtin As New EanNo
                ' A GTIN-13 match in the EAN table gives both the article and, when the EAN
                ' belongs to a size/color, its id.
                If Gtin.Fetch(DRANEVEX.EanNo.GetGTIN13WhereClause(value.Trim)) Then
                    Article.ID = Gtin.Article.ID
                    SizeColorId = Gtin.SizeColorID
                ElseIf Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then
                    If value.Substring(2, 1) = 1 Then
                        Dim tmpSizeColorID As Integer
                        If Integer.TryParse(value.Substring(3, 9), tmpSizeColorID) Then
                            Dim SizeColor As New SizeColor(tmpSizeColorID)
                            If SizeColor.ID > 0 Then
                                Article.ID = SizeColor.Article.ID
                                SizeColorId = SizeColor.ID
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
                    'Gammelt varenr eller brukers varenr eller spes varenr på fargestørrelse

                    'Sjekk om det finnes leverandørvarenr
                    Dim Articles As New SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "' or ArticleId in (select articleid from sizecolors where supplierartno='" & value.Replace("'", "''") & "')")
                    ' The query matches the article-level SupplierArticleNo as well as any
                    ' size/color's supplierartno. With one match, the loop picks the size/color
                    ' whose SupplierArtNo equals the input; it has no Exit For, so if several
                    ' share it, the last one wins.
                    If Articles.Count > 0 Then
                        If Articles.Count = 1 Then
                            Article.ID = Articles(0).ID
                            If Article.UseSizeColor Then
                                For Each ArticleSizeColor In Article.SizeColors
                                    If ArticleSizeColor.SupplierArtNo = value Then
                                        SizeColorId = ArticleSizeColor.ID
                                    End If
                                Next
                            End If
                        Else
                            ' Several supplier-number matches go to the form. Cancelling here
                            ' throws CancelException, unlike the other branches, which throw
                            ' WarningException.
                            Dim e As New ChooseArticleEventArgs(Articles)
                            RaiseEvent ChooseArticle(Me, e)
                            If e.Article IsNot Nothing Then
                                Article.ID = e.Article.ID
                                If Article.UseSizeColor Then
                                    For Each ArticleSizeColor In Article.SizeColors
                                        If ArticleSizeColor.SupplierArtNo = value Then
                                            SizeColorId = ArticleSizeColor.ID
                                        End If
                                    Next
                                End If
                            Else
                                Throw New CancelException("Avbrutt")
                            End If
                        End If
                    Else
                        'Vis Produsentens varenr i dialog
                        Articles.Fill("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                        ' Articles is still empty at this point, so after the Fill it holds only
                        ' producer-number matches. Producer matches do not choose a size/color, so
                        ' one is asked for further down.
                        If Articles.Count > 0 Then
                            If Articles.Count > 1 Then
                                Dim e As New ChooseArticleEventArgs(Articles)
                                RaiseEvent ChooseArticle(Me, e)
                                If e.Article IsNot Nothing Then
                                    Article.ID = e.Article.ID
                                Else
                                    Throw New WarningException("Ingen vare valgt")
                                End If
                            Else
                                Article.ID = Articles(0).ID
                            End If
                        Else
                            'Skann og opprett
                            Dim e As New CreateArticleEventArgs(value)
                            ' The typed value is passed in the args so the handler can prefill a
                            ' new article. An article returned here skips the name search.
                            RaiseEvent CreateArticleNotFound(Me, e)
                            If e.Article Is Nothing Then
                                'Prøv å finn ved søk på Name
                                Articles.Fill("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                ' Spaces become % wildcards: "red shirt" becomes Name like
                                ' '%red%shirt%', matching names that contain "red" followed
                                ' anywhere later by "shirt".
                                If Articles.Count > 0 Then
                                    If Articles.Count > 1 Then
                                        Dim e2 As New ChooseArticleEventArgs(Articles)
                                        RaiseEvent ChooseArticle(Me, e2)
                                        If e2.Article IsNot Nothing Then
                                            Article.ID = e2.Article.ID
                                        Else
                                            Throw New WarningException("Ingen vare valgt")
                                        End If

                                    Else
                                        Article.ID = Articles(0).ID
                                    End If
                                Else
                                    Throw New WarningException("Finner ikke vare")
                                End If
                            Else
                                'Ny vare fra leverandør
                                Article.ID = e.Article.ID
                                'Forsøk å finne fargestørrelse basert på ean, hvis fargestørrelser er i bruk
                                For Each ArticleSizeColor In Article.SizeColors
                                    ' For a newly created article, the size/color whose EAN string
                                    ' equals the scanned value is used. The first match wins.
                                    If ArticleSizeColor.EanNoString = value Then
                                        SizeColorId = ArticleSizeColor.ID
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

            End If

            ' These checks run on the article found above, before any replacement is followed.
            ' Expired articles pass only when the parent order is in receive-count mode; blocked
            ' articles are always rejected.
            If Article.Status = ArticleStatusEnum.Expired Then
                If mParent Is Nothing OrElse Not mParent.GetSetReceiveCount Then
                    Throw New WarningException(Article.ArticleNo & " - " & Article.Name & " er utgått")
                End If
            End If
            If Article.Status = ArticleStatusEnum.Blocked Then
                Throw New WarningException(Article.ArticleNo & " - " & Article.Name & " er sperret")
            End If

            'Hvis vi får ett ersettningsartnr, bytt til nytt artnr og fortsett
            If Article.ReplacementArticle.ID > 0 Then
                ' The size/color belonged to the replaced article, so it is dropped. The loop
                ' walks the replacement chain until it reaches an article without a replacement.
                SizeColorId = 0
                Do While Article.ReplacementArticle.ID > 0
                    Article.ID = Article.ReplacementArticle.ID
                Loop
            End If
            ' Description starts as the article name; the size/color color and size names are
            ' appended later when one is set.
            mDescription = Article.Name

            ' Price selection: when there is no list price but a currency purchase price with a
            ' currency, use CurrentPurchasePrice; otherwise use PurchasePrice when the list price
            ' is zero, else ListPurchasePrice. If live rates are enabled, the rate and unit are
            ' written into Article.Currency first, so CurrentPurchasePrice is read after the
            ' update.
            If Article.ListPurchasePrice = 0 AndAlso Article.CurrencyPurchasePrice <> 0 AndAlso Article.Currency.ID > 0 Then
                'Spesvalutapris, henter innkjøpspris i vanlig valuta, og evt valutakurs fra pricelist/bestilling
                If SetupUI.GetUseLiveCurrencyRateForGoodsReceipt AndAlso Tools.ReadCurrencies.ContainsKey(Article.Currency.ISO.Trim) Then
                    Article.Currency.ExchangeRate = Tools.ReadCurrencies(Article.Currency.ISO.Trim).Rate
                    Article.Currency.ExchangeUnit = Tools.ReadCurrencies(Article.Currency.ISO.Trim).Unit
                End If
                mPrice = Article.CurrentPurchasePrice
            ElseIf Article.ListPurchasePrice = 0 Then
                mPrice = Article.PurchasePrice
            Else
                mPrice = Article.ListPurchasePrice
            End If

            mFreight = Article.Freight
            ' Receive price and freight start equal to the order values and can then be edited
            ' separately.
            mRecievePrice = mPrice
            mRecieveFreight = mFreight

            'SizeColorID
            If mArticle.UseSizeColor Then
                ' No size/color came from the lookup, so the form is asked. If nothing is chosen
                ' the id stays 0, and ValidateMe reports a missing size/color.
                If SizeColorId = 0 Then
                    Dim e As New ChooseSizeColorEventArgs
                    e.Article = mArticle
                    RaiseEvent ChooseSizeColor(Me, e)
                    mSizeColorID = e.SizeColorID
                    ' The object is kept in step because the SizeColorID getter prefers the
                    ' object's ID over the field.
                    If mSizeColor IsNot Nothing Then
                        mSizeColor.ID = mSizeColorID
                    End If

                    'Hvis e-count er satt, bruk denne
                    If Not mParent Is Nothing Then
                        ' A quantity returned with the size/color choice is used through the
                        ' setters, so the remaining count, labels and serial slots follow. Which
                        ' quantity it sets depends on the parent's count and receive modes.
                        If mParent.GetSetCount AndAlso e.Count <> 0 Then
                            Count = e.Count
                        End If
                        If mParent.GetSetReceiveCount AndAlso e.Count <> 0 Then
                            RecieveCount = e.Count
                        End If
                    End If
                Else
                    mSizeColorID = SizeColorId
                    If mSizeColor IsNot Nothing Then
                        mSizeColor.ID = mSizeColorID
                    End If
                End If

                If mSizeColorID > 0 Then
                    ' The SizeColor getter creates the cached object from mSizeColorID if it does
                    ' not exist yet.
                    mDescription &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
                End If
            Else
                'Sikre at vi ikke beholder en tidligere fargestr
                mSizeColorID = 0
                ' Clears a size/color left over from a previous article on this line.
                If mSizeColor IsNot Nothing Then
                    mSizeColor.Clear()
                End If
            End If

            'Generer flere serienumre hvis artikkelen nå spores på seriennr
            SerialNumbers.MarkItemsDeleted()
            ' Existing serial entries are marked deleted first, then new entries are added until
            ' Count reaches the absolute receive quantity. A return of -3 therefore also gets 3
            ' entries.
            If mArticle.SerialNumbers > SerialNumbersEnum.Disabled AndAlso mRecieveCount <> 0 Then
                Do While SerialNumbers.Count < Math.Abs(mRecieveCount)
                    SerialNumbers.AddNew()
                Loop
                If SerialNumbers.Count > 0 Then RaiseEvent SerialNumbersWanted(Me)
            End If

            ' Default order quantity, applied only while Count is still 0: the purchase count,
            ' else the packing count, else 1. For example, purchase count 0 and packing count 6
            ' give 6.
            If Not mParent Is Nothing AndAlso mParent.GetSetCount AndAlso mCount = 0 Then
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
            If Not mParent Is Nothing AndAlso mParent.GetSetReceiveCount AndAlso mRecieveCount = 0 Then
                ' In receive mode the line defaults to receiving one unit. This goes through
                ' RecieveCount, which updates the remaining count, labels and serials.
                RecieveCount = 1
            End If
            ' This setter writes fields directly rather than through ChangeProperty, so the line
            ' is marked changed and dirty explicitly. Validation comes last, once the article and
            ' size/color are final.
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
            OnPropertyChange(String.Empty)
            ValidateMe()
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, , 100, "Vare")>
    Public ReadOnly Property Article As Article
        Get
            ' Created on first access from mArticleID, which is 0 on a new line. ValidateMe reads
            ' this getter, so validation also creates the object.
            If mArticle Is Nothing Then mArticle = New Article(mArticleID)
            Return mArticle
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Beskrivelse")>
    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(Me.mDescription, value) Then OnPropertyChange("Description")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Antall")>
    Public Property Count As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            ' The range check is done in Double; the same check appears in the other decimal
            ' setters. Values outside it throw before anything changes.
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("Antall må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(Me.mCount, value) Then
                ' Remaining = ordered − already received − receive now. For example, 10 − 4 − 3 =
                ' 3. Reading RecievedCount may run a database query.
                ToRecieveCount = mCount - Me.RecievedCount - mRecieveCount
                ValidateMe()
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 100, "Pris")>
    Public Property Price As Decimal
        Get
            Return mPrice
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("Pris må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(Me.mPrice, value) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 100, "Rabatt")>
    Public Property Discount As Decimal
        Get
            Return mDiscount
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("Rabatt må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(Me.mDiscount, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 100, "Frakt")>
    Public Property Freight As Decimal
        Get
            Return mFreight
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("Frakt må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(Me.mFreight, value) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Mottat antall")>
    Public ReadOnly Property RecievedCount As Decimal
        Get
            If Not mRecievedUpdated Then Me.RefreshReceived()
            Return mRecievedCount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Motta nå")>
    Public Property RecieveCount As Decimal
        Get
            Return mRecieveCount
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("'Motta nå' må være mellom -999 999 999,99 og 999 999 999,99")
            ' Diff is old minus new. The remaining count moves by Diff, and the label count moves
            ' the opposite way. For example, remaining 6 with receive 0→4 gives Diff −4, remaining
            ' 2 and four more labels.
            Dim Diff As Decimal = mRecieveCount - value
            If ChangeProperty(Me.mRecieveCount, value) Then
                mToRecieveCount += Diff
                ' Remaining is clamped at zero. For example, remaining 2 with receive 0→5 gives
                ' −3, which is stored as 0.
                If mToRecieveCount < 0 Then mToRecieveCount = 0
                ' Convert.ToInt32 rounds a fractional Diff to the nearest integer, with ties going
                ' to the even number.
                mLabelCount -= Convert.ToInt32(Diff)
                ValidateMe()
                OnPropertyChange(String.Empty)
                'Generer flere serienumre hvis artikkelen nå spores på seriennr
                If (mArticle IsNot Nothing AndAlso mArticle.SerialNumbers > SerialNumbersEnum.Disabled) OrElse mArticle_SerialNumbers > SerialNumbersEnum.Disabled Then
                    'Flere serienumre
                    If Diff > 0 Then SerialNumbers.MarkItemsDeleted()
                    ' Serial tracking is detected from the loaded article or from the serial mode
                    ' cached by Fill. Entries are only rebuilt when the quantity fell (Diff > 0);
                    ' an increase just appends entries until there are as many as the absolute
                    ' quantity.
                    Do While SerialNumbers.Count < Math.Abs(mRecieveCount)
                        SerialNumbers.AddNew()
                    Loop
                    If SerialNumbers.Count > 0 Then RaiseEvent SerialNumbersWanted(Me)
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 100, "Mottaks pris")>
    Public Property RecievePrice As Decimal
        Get
            Return mRecievePrice
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("Mottakspris må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(Me.mRecievePrice, value) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Mottaks frakt")>
    Public Property RecieveFreight As Decimal
        Get
            Return mRecieveFreight
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("Mottaksfrakt må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(Me.mRecieveFreight, value) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Rest")>
    Public Property ToRecieveCount As Decimal
        Get
            Return mToRecieveCount
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) < -999999999.99 OrElse Convert.ToDouble(value) > 999999999.99 Then Throw New WarningException("Rest må være mellom -999 999 999,99 og 999 999 999,99")
            If ChangeProperty(Me.mToRecieveCount, value) Then
                OnPropertyChange("ToRecieveCount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Motta netto beløp")>
    Public ReadOnly Property RecieveNetAmount As Decimal
        Get
            ' Discount is a percentage of price × count, and freight is added undiscounted. For
            ' example, 4 × 50 at 10 % gives 180, plus freight 20 = 200.
            Return (mRecieveCount * mRecievePrice * CDec(100 - mDiscount)) / 100 + mRecieveFreight
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Motta mva beløp")>
    Public ReadOnly Property RecieveVatAmount As Decimal
        Get
            ' With the Article loaded, VAT comes from its posting group on the discounted goods
            ' amount, plus freight multiplied by a fixed 0.25. Without it, the percentage joined
            ' in by Fill is applied to the goods amount only. For example, 180 at 25 gives 45.
            If Not mArticle Is Nothing Then
                Dim NetAmount As Decimal = (mRecieveCount * mRecievePrice * CDec(100 - mDiscount)) / 100
                Return Article.PostingGroup.GetVatAmount(NetAmount, True, False, VatBase.SalesAmount, 0) + mRecieveFreight * 0.25
            Else
                Return (mRecieveCount * mRecievePrice * CDec(100 - mDiscount)) / 100 * mArticle_PostingGroup_VatPercentage / 100
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Motta beløp")>
    Public ReadOnly Property RecieveAmount As Decimal
        Get
            ' The receive total includes freight through RecieveNetAmount and VAT on both goods
            ' and, when the article is loaded, freight.
            Return RecieveNetAmount + RecieveVatAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 100, "Nettobeløp")>
    Public ReadOnly Property NetAmount As Decimal
        Get
            ' Same formula as RecieveNetAmount, but using the ordered count, order price and order
            ' freight.
            Return (mCount * mPrice * CDec(100 - mDiscount)) / 100 + mFreight
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SmartList, , 100, "Serienr")>
    Public ReadOnly Property SerialNumbers As SmartList(Of SerialNumber)
        Get
            ' The list is created on first use with this line as owner. Its validity and changed
            ' events feed ValidateMe and SetIsChanged, so serial edits affect the line's state.
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New SmartList(Of SerialNumber)(Me)
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
            End If
            Return mSerialNumbers
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Antall etiketter")>
    Public Property LabelCount As Integer
        Get
            Return mLabelCount
        End Get
        Set(ByVal value As Integer)
            ' Unlike the other setters, it assigns directly, with no change tracking or property
            ' notification.
            If value < -999999999 OrElse value > 999999999 Then Throw New WarningException("Antall etiketter må være mellom -999 999 999,99 og 999 999 999,99")
            mLabelCount = value
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Lager ID")>
    Public Property LocationID As Integer
        Get
            Return mLocationID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(Me.mLocationID, value) Then OnPropertyChange("LocationID")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "Frg/str ID")>
    Public Property SizeColorID As Integer
        Get
            ' The object's ID wins once mSizeColor exists, because code that changes the object
            ' does not always update the field.
            If mSizeColor Is Nothing Then
                Return mSizeColorID
            Else
                Return mSizeColor.ID
            End If
        End Get
        Set(ByVal value As Integer)
            ' When the object exists, setting its ID raises IdChanged, which SizeColorChanged uses
            ' to mark the line dirty and revalidate.
            If mSizeColor Is Nothing Then
                If ChangeProperty(Me.mSizeColorID, value) Then OnPropertyChange("SizeColorID") : ValidateMe()
            Else
                mSizeColor.ID = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "g", 100, "Dato")>
    Public Property PurchaseDate As Date?
        Get
            Return mPurchaseDate
        End Get
        Set(ByVal value As Date?)
            If ChangeProperty(Me.mPurchaseDate, value) Then OnPropertyChange("PurchaseDate")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 200, "Linjeinfo")>
    Public Property Info As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(Me.mInfo, value) Then OnPropertyChange("Info")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, , 100, "Frg/str")>
    Public ReadOnly Property SizeColor As SizeColor
        Get
            If mSizeColor Is Nothing Then
                ' Takes the instance from the cache by id. The IdChanged handler is attached once,
                ' because this branch runs only while mSizeColor is Nothing.
                mSizeColor = Cache(Of SizeColor).GetID(mSizeColorID)
                AddHandler mSizeColor.IdChanged, AddressOf SizeColorChanged
            End If
            Return mSizeColor
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "EPL antall")>
    Public ReadOnly Property EPLCount As Decimal
        Get
            Return mEPLCount
        End Get
    End Property
    ''' <summary>
    ''' EPLCount is read-only for binding, so this method is the way to change it with change
    ''' tracking.
    ''' </summary>
    Public Sub SetEPLCount(value As Decimal)
        If ChangeProperty(Me.mEPLCount, value) Then OnPropertyChange("EPLCount")
    End Sub

    Public ReadOnly Property SerialNumbersString As String
        Get
            ' Joins the lv value of each serial entry with ", ". An empty list gives an empty
            ' string.
            If Me.SerialNumbers.Count > 0 Then
                Dim SerialNumbersStringArray(Me.SerialNumbers.Count - 1) As String
                For i = 0 To Me.SerialNumbers.Count - 1
                    SerialNumbersStringArray(i) = Me.SerialNumbers(i).lv
                Next
                Return String.Join(", ", SerialNumbersStringArray)
            Else
                Return String.Empty
            End If


        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 70, "Valutapris")>
    Public Property CurrencyPrice As Decimal
        Get
            ' Converts using the order's currency, and only when both the rate and the unit are
            ' positive. For example, receive price 1000 at rate 1050 per unit 100 gives 1000 /
            ' 1050 × 100 ≈ 95.24. The setter applies the inverse.
            If Not PurchaseOrder.Currency.ExchangeRate <= 0 AndAlso PurchaseOrder.Currency.ExchangeUnit > 0 Then
                Return Me.RecievePrice / PurchaseOrder.Currency.ExchangeRate * PurchaseOrder.Currency.ExchangeUnit
            Else
                Return Me.RecievePrice
            End If
        End Get
        Set(value As Decimal)
            If Not PurchaseOrder.Currency.ExchangeRate <= 0 AndAlso PurchaseOrder.Currency.ExchangeUnit > 0 Then
                Me.RecievePrice = value * PurchaseOrder.Currency.ExchangeRate / PurchaseOrder.Currency.ExchangeUnit
            Else
                Me.RecievePrice = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 70, "Valutabeløp")>
    Public ReadOnly Property CurrencyAmount As Decimal
        Get
            ' Uses the same conversion on RecieveNetAmount, so freight is converted along with the
            ' goods amount.
            If Not PurchaseOrder.Currency.ExchangeRate <= 0 AndAlso PurchaseOrder.Currency.ExchangeUnit > 0 Then
                Return Me.RecieveNetAmount / PurchaseOrder.Currency.ExchangeRate * PurchaseOrder.Currency.ExchangeUnit
            Else
                Return Me.RecieveNetAmount
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 70, "Pakninger")>
    Public Property PackingCount As Decimal
        Get
            ' A nonzero PackingCount converts to True. For example, Count 24 with packing count 6
            ' gives 4 packs. The setter multiplies back through Count, so the remaining quantity
            ' is recalculated.
            If Me.Article.PackingCount Then
                Return Me.Count / Me.Article.PackingCount
            Else
                Return Me.Count
            End If
        End Get
        Set(value As Decimal)
            If Me.Article.PackingCount Then
                Me.Count = value * Me.Article.PackingCount
            Else
                Me.Count = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 70, "Pakninger")>
    Public Property RecievePackingCount As Decimal
        Get
            ' Setting goes through RecieveCount, so the remaining count, labels and serial slots
            ' are updated as for a direct change.
            If Me.Article.PackingCount Then
                Return Me.RecieveCount / Me.Article.PackingCount
            Else
                Return Me.RecieveCount
            End If
        End Get
        Set(value As Decimal)
            If Me.Article.PackingCount Then
                Me.RecieveCount = value * Me.Article.PackingCount
            Else
                Me.RecieveCount = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 70, "Innkjøp Valutapris")>
    Public Property CurrencyPurchasePrice As Decimal
        Get
            ' Uses the article's currency and the order price, not the order's currency and
            ' receive price like CurrencyPrice.
            If Not Me.Article.Currency.ExchangeRate <= 0 AndAlso Me.Article.Currency.ExchangeUnit > 0 Then
                Return Me.Price / Me.Article.Currency.ExchangeRate * Me.Article.Currency.ExchangeUnit
            Else
                Return Me.Price
            End If
        End Get
        Set(value As Decimal)
            If Not Me.Article.Currency.ExchangeRate <= 0 AndAlso Me.Article.Currency.ExchangeUnit > 0 Then
                Me.Price = value * Me.Article.Currency.ExchangeRate / Me.Article.Currency.ExchangeUnit
            Else
                Me.Price = value
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 70, "Innkjøp Valutabeløp")>
    Public ReadOnly Property CurrencyPurchaseNetAmount As Decimal
        Get
            If Not Me.Article.Currency.ExchangeRate <= 0 AndAlso Me.Article.Currency.ExchangeUnit > 0 Then
                Return Me.NetAmount / Me.Article.Currency.ExchangeRate * Me.Article.Currency.ExchangeUnit
            Else
                Return Me.NetAmount
            End If
        End Get
    End Property

#Region "ObjektReferanser"
    <ALTALIOAttribute(PropertyType.Object, , 100, "Ordre")>
    Public ReadOnly Property PurchaseOrder As PurchaseOrder
        Get
            ' When the line was built from a PurchaseOrder, that object is returned; otherwise the
            ' order is loaded from the id read by Fill or FetchMe.
            If mParent Is Nothing Then mParent = New PurchaseOrder(mParentID)
            Return mParent
        End Get
    End Property
#End Region

    <ALTALIOAttribute(PropertyType.String, , 60, "Disponibelt")>
    Public ReadOnly Property AvailableStock As Decimal
        Get
            ' The size/color figure is used when one is set, otherwise the article-level figure.
            ' InOrderCount and InPurchaseOrderCount below choose the same way.
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return Me.SizeColor.AvailableStock
            Else
                Return Me.Article.AvailableStock
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 60, "I ordre")>
    Public ReadOnly Property InOrderCount As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return Me.SizeColor.OrderCount
            Else
                Return Me.Article.OrderCount
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 60, "I bestilling")>
    Public ReadOnly Property InPurchaseOrderCount As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return Me.SizeColor.PurchaseOrderCount
            Else
                Return Me.Article.PurchaseOrderCount
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 60, "Lev.varenr.")>
    Public ReadOnly Property SupplierArticleNo As String
        Get
            ' Falls back to the article's number when the size/color has none, even if a
            ' size/color is set. EanNo below does the same with the article's first EAN.
            If ISNullID(mSizeColor, mSizeColorID) > 0 AndAlso Not String.IsNullOrWhiteSpace(SizeColor.SupplierArtNo) Then
                Return Me.SizeColor.SupplierArtNo
            Else
                Return Me.Article.SupplierArticleNo
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, , 60, "Ean nr.")>
    Public ReadOnly Property EanNo As String
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 AndAlso Not String.IsNullOrWhiteSpace(SizeColor.EanNoString) Then
                Return Me.SizeColor.EanNoString
            Else
                Return Me.Article.FirstEanNo
            End If
        End Get
    End Property


    'Slett forløper som vanlig
    Protected Overrides Sub DeleteMe()
        ' Serial entries are deleted before the line row. SQL Server error 547 is turned into a
        ' warning naming the referencing table; any other SQL error is rethrown, and the
        ' connection is closed either way.
        SerialNumbers.MarkItemsDeleted()
        SerialNumbers.AcceptChanges()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlComm.Parameters.AddWithValue("PurchaseOrderLineID", mID)
        SqlComm.CommandText = "Delete from PurchaseOrderLines where PurchaseOrderLineID=@PurchaseOrderLineID"
        Try
            SqlComm.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try

    End Sub

    'Overskriv lastemetodene
    Public Overrides Function Fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        ' The joins add the cached article fields, the VAT percentage and R_Sum, the received
        ' total per LineID. Because the receipt subquery groups by LineID only, the filter is also
        ' placed inside it, so a filter such as PurchaseOrderID=5 limits the sum to that order.
        ' The filter must therefore use columns valid in both places.
        If SqlReader Is Nothing Then
            Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
            If String.IsNullOrEmpty(Filter) Then
                SqlComm.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, RowVersion, LocationID, SizeColorID, PurchaseDate, a.a_s, a_ArticleNo, P_Percentage, R_Sum, Discount, Info, EPLCount from PurchaseOrderLines left join (select articleid as a_id, serialnumbers as a_s, ArticleNo as a_ArticleNo, PostingGroupID as a_PostingGroupID from articles) as a on purchaseorderlines.articleid=a.a_id left join (select PostingGroupID as P_ID, VatTax * Percentage as P_Percentage from PostingGroups left join Vats on PostingGroups.Vat1ID=Vats.VatID) as P on a.a_PostingGroupID=P.P_ID left join (select LineID as R_LineID, sum([count]) as R_Sum from purchaseorderlines where linetype=2 group by LineID) as R on PurchaseOrderLines.LineiD=R.R_LineID where LineType=1"
            Else
                SqlComm.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, RowVersion, LocationID, SizeColorID, PurchaseDate, a.a_s, a_ArticleNo, P_Percentage, R_Sum, Discount, Info, EPLCount from PurchaseOrderLines left join (select articleid as a_id, serialnumbers as a_s, ArticleNo as a_ArticleNo, PostingGroupID as a_PostingGroupID from articles) as a on purchaseorderlines.articleid=a.a_id left join (select PostingGroupID as P_ID, VatTax * Percentage as P_Percentage from PostingGroups left join Vats on PostingGroups.Vat1ID=Vats.VatID) as P on a.a_PostingGroupID=P.P_ID left join (select LineID as R_LineID, sum([count]) as R_Sum from purchaseorderlines where linetype=2 and " & Filter & " group by LineID) as R on PurchaseOrderLines.LineiD=R.R_LineID where LineType=1 and " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Reads one row per call; the caller keeps passing the same ByRef reader to load following
        ' lines. When rows run out, the reader is closed, which also closes the connection through
        ' CloseConnection.
        If SqlReader.Read Then
            mID = SqlReader(0)
            mParentID = ObjectBase.IsNull(SqlReader(1), 0)
            mLineID = ObjectBase.IsNull(SqlReader(2), 0)
            mArticleID = ObjectBase.IsNull(SqlReader(3), 0)
            mDescription = ObjectBase.IsNull(SqlReader(4), String.Empty)
            mCount = ObjectBase.IsNull(SqlReader(5), 0)
            mPrice = ObjectBase.IsNull(SqlReader(6), 0)
            mFreight = ObjectBase.IsNull(SqlReader(7), 0)
            mToRecieveCount = ObjectBase.IsNull(SqlReader(8), 0)
            mRowVersion = SqlReader(9)
            mLocationID = ObjectBase.IsNull(SqlReader(10), 0)
            mSizeColorID = ObjectBase.IsNull(SqlReader(11), 0)
            ' A null purchase date becomes the current time rather than Nothing.
            mPurchaseDate = ObjectBase.IsNull(SqlReader(12), Now)
            Me.mArticle_SerialNumbers = ObjectBase.IsNull(SqlReader(13), 0)
            Me.mArticle_ArticleNo = ObjectBase.IsNull(SqlReader(14), String.Empty)
            Me.mArticle_PostingGroup_VatPercentage = ObjectBase.IsNull(SqlReader(15), 0)
            mRecievedCount = ObjectBase.IsNull(SqlReader(16), 0)
            mDiscount = ObjectBase.IsNull(SqlReader(17), 0)
            Me.mInfo = If(SqlReader.IsDBNull(18), String.Empty, SqlReader.GetString(18))
            Me.mEPLCount = If(SqlReader.IsDBNull(19), 0, SqlReader.GetDecimal(19))
            ' The received total came from R_Sum, so RecievedCount does not need to query.
            mRecievedUpdated = True
            ' Existing child objects are re-pointed to the loaded ids so they do not keep a
            ' previous row's values.
            If mArticle IsNot Nothing Then mArticle.ID = mArticleID
            If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
            ' Receive price and freight are reset to the order values on every load; only the
            ' order values are stored on the line row.
            mRecievePrice = mPrice
            mRecieveFreight = mFreight
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        ' A plain single-table query with no joins. The received total is left for
        ' RefreshReceived, and the cached article fields are not refreshed.
        If SqlReader Is Nothing Then
            Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlComm.CommandText = "Select PurchaseOrderLineID, PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, RowVersion, LocationID, SizeColorID, PurchaseDate, Discount, Info, EPLCount from PurchaseOrderLines where LineType=1"
            If Filter <> "" Then SqlComm.CommandText &= " and " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader(0)
            mParentID = ObjectBase.IsNull(SqlReader(1), 0)
            mLineID = ObjectBase.IsNull(SqlReader(2), 0)
            mArticleID = ObjectBase.IsNull(SqlReader(3), 0)
            mDescription = ObjectBase.IsNull(SqlReader(4), String.Empty)
            mCount = ObjectBase.IsNull(SqlReader(5), 0)
            mPrice = ObjectBase.IsNull(SqlReader(6), 0)
            mFreight = ObjectBase.IsNull(SqlReader(7), 0)
            mToRecieveCount = ObjectBase.IsNull(SqlReader(8), 0)
            mRowVersion = SqlReader(9)
            mLocationID = ObjectBase.IsNull(SqlReader(10), 0)
            mSizeColorID = ObjectBase.IsNull(SqlReader(11), 0)
            mPurchaseDate = ObjectBase.IsNull(SqlReader(12), Now)
            mDiscount = ObjectBase.IsNull(SqlReader(13), 0)
            Me.mInfo = If(SqlReader.IsDBNull(14), String.Empty, SqlReader.GetString(14))
            Me.mEPLCount = If(SqlReader.IsDBNull(15), 0, SqlReader.GetDecimal(15))

            ' With CloseReader false, the caller keeps the reader open for further rows.
            If CloseReader Then SqlReader.Close()
            If mArticle IsNot Nothing Then mArticle.ID = mArticleID
            If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
            mRecievePrice = mPrice
            mRecieveFreight = mFreight
            mRecievedUpdated = False
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()
            ' Unlike Fill, this notifies listeners of the id change and of all properties.
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function


    Protected Overrides Sub InitMe()
        ' Marks the line invalid with a message until ValidateMe runs after an article is set.
        mSqlId = "PurchaseOrderLineID"
        mDescription = String.Empty
        mInfo = String.Empty
        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub

    Protected Overrides Sub ClearMe()
        ' Resets ids, counts and prices and marks the line invalid with the same message as
        ' InitMe.
        mLineID = 0
        mArticleID = 0
        mLocationID = 0
        mInfo = String.Empty
        mSizeColorID = 0
        mCount = 0
        If mArticle IsNot Nothing Then mArticle.Clear()
        If mSizeColor IsNot Nothing Then mSizeColor.Clear()
        mDescription = String.Empty
        mPurchaseDate = Nothing
        mRecievedCount = 0
        mPrice = 0
        mEPLCount = 0
        mRecievePrice = 0
        mRecieveCount = 0
        mDiscount = 0
        mRecievedUpdated = False
        mIsValid = False
        mError = "Ny linje. Du må angi artikkel"
    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid line throws with the validation message. A line also needs a parent order
        ' that has already been saved, since its id is written to the row.
        If IsValid Then
            If mParent Is Nothing Then Throw New Exception("Linjen er ikke knyttet til noe ordre!")
            If mParent.ID = 0 Then Throw New Exception("Ordrehode er ikke lagret")

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlComm.Parameters.AddWithValue("PurchaseOrderID", ObjectBase.IsNullIDDB(mParent, mParentID))
            SqlComm.Parameters.AddWithValue("ArticleID", ObjectBase.IsNullIDDB(mArticle, mArticleID))
            SqlComm.Parameters.AddWithValue("Description", mDescription)
            SqlComm.Parameters.AddWithValue("Count", mCount)
            SqlComm.Parameters.AddWithValue("Price", mPrice)
            SqlComm.Parameters.AddWithValue("Freight", mFreight)
            SqlComm.Parameters.AddWithValue("ToRecieveAverage", mToRecieveCount)
            SqlComm.Parameters.AddWithValue("LocationID", ObjectBase.IsNullIDDB(Nothing, mLocationID))
            SqlComm.Parameters.AddWithValue("SizeColorID", ObjectBase.IsNullIDDB(mSizeColor, mSizeColorID))
            SqlComm.Parameters.AddWithValue("PurchaseDate", ObjectBase.NothingToDBNull(mPurchaseDate))
            SqlComm.Parameters.AddWithValue("Discount", mDiscount)
            SqlComm.Parameters.AddWithValue("Info", mInfo)
            SqlComm.Parameters.AddWithValue("EPLCount", Me.mEPLCount)

            ' A new line gets the next LineID within its order: existing 1, 2 and 5 give 6, and an
            ' empty order gives 1. The insert returns the new key and RowVersion in one round
            ' trip.
            If mID = 0 Then
                SqlComm.CommandText = "Select isnull(max(LineID),0) + 1 from PurchaseOrderLines where PurchaseOrderID=@PurchaseOrderID"
                mLineID = CInt(SqlComm.ExecuteScalar)
                SqlComm.Parameters.AddWithValue("LineID", mLineID)

                SqlComm.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, LineType, LocationID, SizeColorID, PurchaseDate, Discount, Info, EPLCount) output inserted.PurchaseOrderLineID, inserted.RowVersion values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @Freight, @ToRecieveAverage, 1, @LocationID, @SizeColorID, @PurchaseDate, @Discount, @Info, @EPLCount)"
                Using DR As SqlClient.SqlDataReader = SqlComm.ExecuteReader
                    DR.Read()
                    ChangeProperty(mID, DR.GetInt32(0))
                    mRowVersion = DR.GetValue(1)
                End Using 'DR
                OnIdChanged()
            Else
                ' The RowVersion match makes this an optimistic update. If another user saved in
                ' between, no row matches, ExecuteScalar returns Nothing and a warning is thrown.
                SqlComm.Parameters.AddWithValue("PurchaseOrderLineID", mID)
                SqlComm.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlComm.CommandText = "Update PurchaseOrderLines set ArticleID=@ArticleID, Description=@Description, Count=@Count, Price=@Price, Freight=@Freight, ToRecieveAverage=@ToRecieveAverage, LocationID=@locationID, SizeColorID=@SizeColorID, PurchaseDate=@PurchaseDate, Discount=@Discount, Info=@Info, EPLCount=@EPLCount output inserted.RowVersion where PurchaseOrderLineID=@PurchaseOrderLineID and RowVersion=@RowVersion"
                Dim res = SqlComm.ExecuteScalar
                If res Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                Else
                    mRowVersion = res
                End If
            End If
            ' The receipt reuses the same command and parameters, replacing count, price and
            ' freight with the receive values. The article is refetched first so the stock and
            ' average price are current, and stock control is switched on if it was off.
            If mRecieveCount <> 0 Then
                'Lagre motatt mengde,  Oppdater lagerbeholdning
                Article.Fetch("ArticleID=" & Article.ID)
                If Not Article.StockControl Then
                    Article.StockControl = True
                    Article.Save()
                End If

                Dim Stock As Decimal = Article.Stock
                ' Negative stock counts as zero, so it does not distort the average.
                If Stock < 0 Then Stock = 0

                'Oppdater snittpris
                Dim AveragePurchasePrice As Decimal
                ' Weighted average over the current stock plus this receipt. For example, 10 in
                ' stock at 40 plus 5 received for a net 250 gives (400 + 250) / 15 ≈ 43.33.
                ' Returns keep the current average.
                If mRecieveCount > 0 Then
                    AveragePurchasePrice = (Stock * Article.AveragePurchasePrice + RecieveNetAmount) / (Stock + mRecieveCount)
                Else
                    AveragePurchasePrice = Article.AveragePurchasePrice
                End If

                SqlComm.Parameters("Count").Value = mRecieveCount
                SqlComm.Parameters("Price").Value = mRecievePrice
                SqlComm.Parameters("Freight").Value = mRecieveFreight
                ' On the receipt row, the ToRecieveAverage column holds the new average purchase
                ' price.
                SqlComm.Parameters("ToRecieveAverage").Value = AveragePurchasePrice

                'Insert linje som kvittering
                If SqlComm.Parameters.Contains("LineID") Then
                    ' New lines already added LineID during the insert; existing lines add it
                    ' here.
                    SqlComm.Parameters("LineID").Value = mLineID
                Else
                    SqlComm.Parameters.AddWithValue("LineID", mLineID)
                End If
                SqlComm.Parameters.AddWithValue("PackingListNo", PurchaseOrder.GetPackingListNo)
                SqlComm.CommandText = "Insert into PurchaseOrderLines (PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, LineType, LocationID, SizeColorID, Discount, PackingListNo, EPLCount) values (@PurchaseOrderID, @LineID, @ArticleID, @Description, @Count, @Price, @Freight, @ToRecieveAverage, 2, @locationID, @SizeColorID, @Discount, @PackingListNo, @EPLCount)"
                SqlComm.ExecuteNonQuery()
                SqlComm.CommandText = "Select @@IDENTITY from PurchaseOrderLines"
                ' The id of the receipt row is used to link the serial numbers to this receipt.
                Dim OutID As Integer = CInt(SqlComm.ExecuteScalar)

                'Oppdater vare
                If mRecieveCount > 0 Then

                    ' Only positive receipts update the article. Freight is spread per unit (30
                    ' over 6 units gives 5), and the purchase price is stored net of discount (100
                    ' at 10 % gives 90).
                    Article.AveragePurchasePrice = AveragePurchasePrice
                    'Oppdatere frakt på vare?
                    Article.Freight = mRecieveFreight / mRecieveCount
                    'Oppdatere pris på vare
                    Article.PurchasePrice = (mRecievePrice * CDec(100 - mDiscount)) / 100
                    Article.Save()
                End If

                'Sjekk om vi skal lagre SerialNumber
                If Me.Article.SerialNumbers > SerialNumbersEnum.Disabled Then
                    ' A negative receipt is a return, so the serials are marked as going out
                    ' through this receipt; otherwise they are marked as coming in.
                    If mRecieveCount < 0 Then
                        For Each sNumber In SerialNumbers
                            sNumber.OutId = OutID
                            sNumber.OutType = SerialNumberOutType.PurchaseOrder
                        Next
                    Else
                        For Each sNumber In SerialNumbers
                            sNumber.InID = OutID
                            sNumber.InType = SerialNumberInType.PurchaseOrder
                        Next
                    End If

                End If
                ' Persists the serial entries after their In or Out ids are set, and only if the
                ' list was ever created.
                If mSerialNumbers IsNot Nothing Then SerialNumbers.AcceptChanges()


            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Bestillingslinjen er ikke gyldig" & vbNewLine & mError)
        End If
        Try
            ' Handler errors are swallowed so that a line already written to the database is not
            ' reported as a failed save.
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles IdChanged from the size/color object. Changes made through that object bypass
    ''' ChangeProperty, so the line is marked dirty here.
    ''' </summary>
    Protected Sub SizeColorChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub SerialNumbersIsChanged(sender As Object, e As IsChangedChangedEventArgs)
        ' Passes the serial list's changed flag to the line, so edits to serials alone also make
        ' the line savable.
        SetIsChanged(e.NewState)
    End Sub

    Protected Sub SerialNumbersIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Builds mError from each failed rule and then sets validity; an empty message means valid.
    ''' Messages after the first are prefixed with a newline, so the text can start with one when
    ''' the article is fine.
    ''' </summary>
    Public Sub ValidateMe()
        mError = String.Empty
        'Vi må ha artikkel
        If Not mArticle Is Nothing Then
            If mArticle.ID = 0 Then
                mError = "Artikkel kan ikke være blank"
            End If
            ' Articles that use size/color need one from either the object or the id field.
            If mArticle.UseSizeColor AndAlso ISNullID(mSizeColor, mSizeColorID) = 0 Then mError &= vbNewLine & "Du må angi farge størrelse"
        ElseIf Me.Article.ID = 0 Then
            mError = "Artikkel kan ikke være blank"
        End If

        If Not mSerialNumbers Is Nothing Then
            If Not mSerialNumbers.IsValid Then mError &= vbNewLine & "Noe er galt med serienr"
        End If

        ' Negative quantities can be set through Count but are rejected here, so such a line
        ' cannot be saved.
        If Count < 0 Then mError &= vbNewLine & "Antall kan ikke være negativt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return Me.mError
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are always empty; the whole-line message is available only through
            ' Error.
            Return String.Empty
        End Get
    End Property

    Public Overloads Function fill(ByRef SqlReader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        ' Loads child lines through Fill for the parent's id, one row per call on the shared
        ' reader.
        Return Fill(SqlReader, "PurchaseOrderID=" & Parent.ID)
    End Function

    Public Sub RefreshReceived()
        ' New lines (LineID 0) keep 0. mRecievedUpdated is not set here, so after FetchMe each
        ' read of RecievedCount runs this query again.
        If Not mRecievedUpdated AndAlso mLineID > 0 Then
            Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlComm.Parameters.AddWithValue("PurchaseOrderID", IsNullIDDB(mParent, mParentID))
            SqlComm.Parameters.AddWithValue("LineID", mLineID)
            SqlComm.CommandText = "Select sum(Count) from purchaseorderlines where PurchaseOrderID=@PurchaseOrderID and LineID=@LineID and LineType=2"
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' A line with no receipts gets a NULL sum, which becomes 0.
            mRecievedCount = IsNull(SqlComm.ExecuteScalar, 0)
            SqlCon.Close()
        End If
    End Sub

    ''' <summary>
    ''' Signatures for the single-handler custom events declared at the top of the class.
    ''' </summary>
    Public Delegate Sub ChooseArticleDelegate(sender As Object, e As ChooseArticleEventArgs)
    Public Delegate Sub ChooseSizeColorDelegate(sender As Object, e As ChooseSizeColorEventArgs)
    Public Delegate Sub CreateArticleDelegate(sender As Object, e As CreateArticleEventArgs)

End Class
