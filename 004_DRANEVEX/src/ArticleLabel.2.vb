' Holds one label line: an article with its print count, an optional chosen size/color, and
' optional extra data, and supplies the article number, description, color, size, barcode and
' prices that are printed. Setting ArticleNo runs the article lookup, either in a fixed order or
' in the shared order loaded by UpdateArticleSearchOrder. When several articles match, the
' ChooseArticle event lets the host pick one, and ChooseSizeColor does the same when a size/color
' must be picked. Each change that affects stock reruns SuggestCount, which may rewrite Count from
' stock figures, and PropertyChanged tells bound views what changed.
Imports System.ComponentModel
Imports PELLANOR

Public Class ArticleLabel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Signatures of the two single-handler custom events below, which the lookup and
    ''' PrintSizeColor code use to ask the host for a choice.
    ''' </summary>
    Public Delegate Sub ChooseArticleDelegate(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
    Public Delegate Sub ChooseSizeColorDelegate(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)

    ''' <summary>
    ''' Holds at most one handler, so the event works as a callback slot and not as a multicast
    ''' list.
    ''' </summary>
    Private ChooseArticleSub As ChooseArticleDelegate
    Public Custom Event ChooseArticle As ChooseArticleDelegate
        AddHandler(ByVal value As ChooseArticleDelegate)
            ' A second AddHandler replaces the first handler, so only the handler added last is
            ' called.
            ChooseArticleSub = value
        End AddHandler
        RemoveHandler(ByVal value As ChooseArticleDelegate)
            ' Clears the slot whatever delegate is passed, even if it differs from the stored one.
            ChooseArticleSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
            ' With no handler the raise does nothing, so evt.Article stays unset and the ArticleNo
            ' setter then throws "Finner ikke vare".
            If ChooseArticleSub IsNot Nothing Then
                ChooseArticleSub.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Same single-slot pattern as ChooseArticle, used by the PrintSizeColor setter when Specify is
    ''' chosen.
    ''' </summary>
    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    Public Custom Event ChooseSizeColor As ChooseSizeColorDelegate
        AddHandler(ByVal value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = value
        End AddHandler
        RemoveHandler(ByVal value As ChooseSizeColorDelegate)
            ChooseSizeColorSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
            ' Without a handler the PrintSizeColor setter still goes on and builds the size/color
            ' from whatever SizeColorID the args carry unchanged.
            If ChooseSizeColorSub IsNot Nothing Then
                ChooseSizeColorSub.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Leaves Count at 1 and the article as an empty Article until ArticleNo is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Sets fields directly, so no lookup, SuggestCount or PropertyChanged runs, and ExtraInfo
    ''' stays Nothing, which makes GetExtraInfo throw.
    ''' </summary>
    Public Sub New(ByVal Article As Article, ByVal count As Integer)
        MyBase.New()
        mArticle = Article
        mCount = count
    End Sub

    ''' <summary>
    ''' Use this overload for labels that print external data, because GetExtraInfo needs a
    ''' non-Nothing value.
    ''' </summary>
    Public Sub New(ByVal Article As Article, ByVal count As Integer, ByVal ExtraInfo As Object)
        MyBase.New()
        mArticle = Article
        mCount = count
        mExtraInfo = ExtraInfo
    End Sub

    ''' <summary>
    ''' Shared by all instances; while it is Nothing the ArticleNo setter uses its fixed search
    ''' order, otherwise it searches in this array's order.
    ''' </summary>
    Private Shared mArticleNoSearchOrder As OrderLineArticleSearchOrderEnum()

    ''' <summary>
    ''' Runs once, before the type is first used, so the configured order is loaded before any
    ''' ArticleNo lookup.
    ''' </summary>
    Shared Sub New()
        UpdateArticleSearchOrder()
    End Sub

    ''' <summary>
    ''' Public so callers can reload the order after it has been changed; it affects every instance
    ''' at once.
    ''' </summary>
    Public Shared Sub UpdateArticleSearchOrder()
        Dim fetch As PellaNor.SmartList(Of OrderLineArticleNoSearchOrder)
        fetch = New PellaNor.SmartList(Of OrderLineArticleNoSearchOrder)(True)
        ' An empty configuration leaves the previous array in place, including Nothing on the
        ' first load.
        If fetch.Count > 0 Then
            Dim l(fetch.Count - 1) As OrderLine.UpdateSubOrderLinesEnum
            For t As Integer = 0 To fetch.Count - 1
                ' Each stored SearchField number is cast without change, and the array keeps the
                ' fetched row order, which becomes the search order.
                l(t) = CType(fetch(t).SearchField, OrderLine.UpdateSubOrderLinesEnum)
            Next
            ArticleLabel.mArticleNoSearchOrder = CType(l, OrderLineArticleSearchOrderEnum())
        End If
    End Sub

    'Brukes av ordrelinjen (OrderLine) for å kunne vise om lagersaldo skal foreslås
    Private mSuggestStock As Boolean
    <ALTALIOAttribute(PropertyType.Normal, , 50, "Foreslå saldo")> _
    Public Property SuggestStock() As Boolean
        Get
            Return mSuggestStock
        End Get
        Set(ByVal Value As Boolean)
            ' Only a real change reruns the stock suggestion and raises the notification.
            If mSuggestStock <> Value Then
                mSuggestStock = Value
                ' Runs before the notification, so Count may already have been changed and
                ' notified when SuggestStock is reported.
                Me.SuggestCount()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SuggestStock"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1, so a label made without a count prints one copy.
    ''' </summary>
    Private mCount As Integer = 1
    <ALTALIOAttribute(PropertyType.Normal, , 50, "Antall")> _
    Public Property Count() As Integer
        Get
            Return mCount
        End Get
        Set(ByVal Value As Integer)

            ' Raises PropertyChanged only on a real change; SuggestCount relies on this when it
            ' writes Count.
            If Value <> mCount Then
                mCount = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as a new Article so the getters and Get* methods never hit Nothing before a lookup.
    ''' </summary>
    Private mArticle As New Article
    ''' <summary>
    ''' Nothing means no size/color is chosen; the Get* methods also treat an ID of 0 or less as
    ''' none.
    ''' </summary>
    Private mSizeColor As SizeColor

    <ALTALIOAttribute(PropertyType.Normal, , 80, "Varenr")> _
    Public Property ArticleNo() As String
        Get
            Return mArticle.ArticleNo
        End Get
        Set(ByVal Value As String)
            ' Assigning the same number again does nothing, so no new search, event or exception
            ' happens.
            If Value <> mArticle.ArticleNo Then
                'Søk først på artikkelnr, deretter av streknr - deretter navn, nobb artikkelnr (ikke nødvendig å søke på nobb artikkelnr. per 03.12.2010 ettersom det er det samme som artikkelnr.
                If mArticleNoSearchOrder Is Nothing Then
                    ' The fixed order tries an exact article number, then an EAN match, then a
                    ' name search.
                    If Not mArticle.Fetch("ArticleNo='" & Value.Replace("'", "''") & "'") Then
                        Dim Ean As New EanNo
                        ' The EAN clause is built from the trimmed input, while the number search
                        ' above uses the input as typed.
                        If Ean.Fetch(EanNo.GetGTIN13WhereClause(Value.Trim)) Then
                            mArticle = Ean.Article
                            ' An EAN tied to a size/color selects it and switches to Specify; a
                            ' plain article EAN clears any earlier choice.
                            If Ean.SizeColorID > 0 Then
                                mSizeColor = Ean.SizeColor
                                mPrintSizeColor = PrintSizeColor.Specify
                            Else
                                mSizeColor = Nothing
                                mPrintSizeColor = PrintSizeColor.No
                            End If
                        Else
                            ' Quotes are doubled and spaces become wildcards, so "blue shirt"
                            ' becomes Name like '%blue%shirt%' and matches names with those words
                            ' in that order. The list is typed as Object, so count and the index
                            ' are late bound.
                            Dim Fetch As Object = New PellaNor.SmartList(Of Article)("Name like '%" & Replace(Value.Replace("'", "''"), " ", "%") & "%'")
                            ' No hit throws a warning, one hit is taken directly, and more hits go
                            ' to the ChooseArticle handler.
                            If Fetch.count = 0 Then
                                Throw New WarningException("Finner ikke vare " & Value)
                            ElseIf Fetch.count = 1 Then
                                mArticle = Fetch(0)
                                mSizeColor = Nothing
                                mPrintSizeColor = PrintSizeColor.No
                            Else
                                ' The handler reads the candidates from the args and sets
                                ' evt.Article; leaving it Nothing aborts with a warning.
                                Dim evt As New ChooseArticleEventArgs(Fetch)
                                RaiseEvent ChooseArticle(Me, evt)
                                If evt.Article Is Nothing Then
                                    Throw New WarningException("Finner ikke vare")
                                End If
                                mArticle = evt.Article
                                mSizeColor = Nothing
                                mPrintSizeColor = PrintSizeColor.No
                            End If
                        End If
                    Else
                        ' An exact number match always clears the size/color, since the number
                        ' alone names no variant.
                        mSizeColor = Nothing
                        mPrintSizeColor = PrintSizeColor.No
                    End If
                Else
                    'Mulig at det skal søkes på Artikkelnr, Streknr, Navn, Nobb artikkelnr.
                    'Avhengig av søkeordren.
                    Dim Article As New Article
                    ' Each configured search runs in turn, and the first that finds an article
                    ' leaves the loop by Exit For; a search that finds nothing falls through to
                    ' the next one.
                    For Each Search As OrderLineArticleSearchOrderEnum In mArticleNoSearchOrder
                        Select Case Search
                            Case OrderLineArticleSearchOrderEnum.ArticleNo
                                ' Fills the local Article; mArticle is replaced only after the
                                ' loop confirms that an article was found.
                                If Article.Fetch("ArticleNo='" & Value.Replace("'", "''") & "'") Then
                                    mSizeColor = Nothing
                                    mPrintSizeColor = PrintSizeColor.No
                                    Exit For
                                End If
                            Case OrderLineArticleSearchOrderEnum.EanNo
                                Dim eanNumber As New EanNo
                                ' Same EAN handling as the fixed order, but assigning into the
                                ' local Article.
                                If eanNumber.Fetch(EanNo.GetGTIN13WhereClause(Value.Trim)) Then
                                    Article = eanNumber.Article
                                    If eanNumber.SizeColorID > 0 Then
                                        mSizeColor = eanNumber.SizeColor
                                        mPrintSizeColor = PrintSizeColor.Specify
                                        Exit For
                                    Else
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                        Exit For
                                    End If
                                Else
                                    ' Falls back to the program's own 12-digit labels, as built by
                                    ' GetBarCode: "021", nine digits of SizeColor ID, then a check
                                    ' digit. Input that is not GTIN-13 or lacks the "021" prefix
                                    ' just moves on to the next search.
                                    If Ean.IsGTIN13(Value) Then
                                        'ALTALIO 12 siffret etikett. første tre siffer = 021 (bruker ikke nr. fordi vekst og annet valgfritt. første siffer i 12 siffer = 1 - da er dette en 12 sifret vare eller farge/str.
                                        If Value.Substring(0, 3) = "021" Then
                                            If Value.Substring(2, 1) = 1 Then
                                                Dim VareNr As Integer
                                                ' Reads characters 4 to 12 as the SizeColor ID. For
                                                ' "021000004711" plus its check digit, Substring(3,
                                                ' 9) is "000004711", which gives 4711.
                                                If Integer.TryParse(Value.Substring(3, 9), VareNr) Then
                                                    'Finner den aktuelle fargen/str.
                                                    Dim sc As New SizeColor(VareNr)
                                                    ' An unknown ID throws at once and ends the whole
                                                    ' search, so later configured searches are not
                                                    ' tried.
                                                    If sc.ID > 0 Then
                                                        Article = sc.Article
                                                        mSizeColor = sc
                                                        mPrintSizeColor = PrintSizeColor.Specify
                                                        Exit For
                                                    Else : Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                                                    End If
                                                Else : Throw New WarningException("Farge/Størrelse etikett er ugyldig")
                                                End If
                                            Else
                                                ' Also ends the search instead of moving on to the
                                                ' next field.
                                                Throw New WarningException("Ukjent ALTALIO etikett")
                                            End If
                                        End If
                                    End If
                                End If
                            Case OrderLineArticleSearchOrderEnum.Name
                                ' Same wildcard name search as in the fixed order, with several
                                ' hits resolved through ChooseArticle.
                                Dim Fetch As Object = New PellaNor.SmartList(Of Article)("Name like '%" & Replace(Value.Replace("'", "''"), " ", "%") & "%'")
                                If Fetch.count > 0 Then
                                    If Fetch.count = 1 Then
                                        Article = Fetch(0)
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                        Exit For
                                    Else
                                        Dim evt As New ChooseArticleEventArgs(Fetch)
                                        RaiseEvent ChooseArticle(Me, evt)
                                        If evt.Article Is Nothing Then
                                            Throw New WarningException("Finner ikke vare")
                                        End If
                                        Article = evt.Article
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                        Exit For
                                    End If
                                End If
                            Case OrderLineArticleSearchOrderEnum.NobbNo
                                ' Exact match on NobbNo into the local Article.
                                If Article.Fetch("NobbNo='" & Value.Replace("'", "''") & "'") Then
                                    mSizeColor = Nothing
                                    mPrintSizeColor = PrintSizeColor.No
                                    Exit For
                                End If
                            Case OrderLineArticleSearchOrderEnum.SupplierArticleNo
                                ' Supplier numbers can match several articles, so more than one
                                ' hit goes through ChooseArticle.
                                Dim fetch As Object = New PellaNor.SmartList(Of Article)("SupplierArticleNo='" & Value.Replace("'", "''") & "'")
                                If fetch.count > 0 Then
                                    If fetch.count = 1 Then
                                        Article = fetch(0)
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                        Exit For
                                    Else
                                        Dim evt As New ChooseArticleEventArgs(fetch)
                                        RaiseEvent ChooseArticle(Me, evt)
                                        If evt.Article Is Nothing Then
                                            Throw New WarningException("Finner ikke vare")
                                        End If
                                        Article = evt.Article
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                        Exit For
                                    End If
                                End If
                            Case OrderLineArticleSearchOrderEnum.ManufacturerArticleNo
                                ' Matches the ProducerArticleNo column, and several hits are
                                ' resolved the same way as supplier numbers.
                                Dim fetch As Object = New PellaNor.SmartList(Of Article)("ProducerArticleNo='" & Value.Replace("'", "''") & "'")
                                If fetch.count > 0 Then
                                    If fetch.count = 1 Then
                                        Article = fetch(0)
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                        Exit For
                                    Else
                                        Dim evt As New ChooseArticleEventArgs(fetch)
                                        RaiseEvent ChooseArticle(Me, evt)
                                        If evt.Article Is Nothing Then
                                            Throw New WarningException("Finner ikke vare")
                                        End If
                                        Article = evt.Article
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                        Exit For
                                    End If
                                End If
                        End Select
                    Next
                    ' An ID of 0 here means no configured search found an article, also when the
                    ' array was empty.
                    If Article.ID = 0 Then
                        Throw New WarningException("Finner ikke vare " & Value)
                    Else
                        mArticle = Article
                    End If
                End If
                ' Stock is suggested for the new article, then an empty property name tells
                ' binding clients that all properties may have changed.
                SuggestCount()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read only; the article is changed only through the ArticleNo lookup.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ReadOnly, , 70, "Vare")> _
    Public ReadOnly Property Article() As Article
        Get
            Return mArticle
        End Get
    End Property

    ''' <summary>
    ''' Controls which variant data the Get* methods print: none, one chosen size/color, or one per
    ''' entry of the article's SizeColors.
    ''' </summary>
    Private mPrintSizeColor As PrintSizeColor
    <ALTALIOAttribute(PropertyType.Normal, , 50, "Skriv fargestørrelser")> _
    Public Property PrintSizeColor() As PrintSizeColor
        Get
            Return mPrintSizeColor
        End Get
        Set(ByVal Value As PrintSizeColor)
            ' Acts only on a real change; any change, even one that ends up forced to No, reruns
            ' SuggestCount at the end.
            If Value <> mPrintSizeColor Then
                ' Articles without size/color are always forced to No, whatever value was asked
                ' for.
                If Me.mArticle.UseSizeColor Then
                    mPrintSizeColor = Value
                    If mPrintSizeColor = PrintSizeColor.Specify Then
                        ' The handler picks the size/color for this article and may also give a
                        ' count.
                        Dim evt As New ChooseSizeColorEventArgs
                        evt.Article = mArticle
                        RaiseEvent ChooseSizeColor(Me, evt)
                        ' An existing SizeColor object gets its ID overwritten in place instead of
                        ' being replaced.
                        If mSizeColor Is Nothing Then
                            mSizeColor = New SizeColor(evt.SizeColorID)
                        Else
                            mSizeColor.ID = evt.SizeColorID
                        End If
                        ' A count of 0 from the handler keeps the current Count, and any other
                        ' value is converted with CInt.
                        If evt.Count <> 0 Then
                            Me.Count = CInt(evt.Count)
                        End If
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SizeColor"))
                    Else
                        ' Leaving Specify or All drops the chosen size/color.
                        mSizeColor = Nothing
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SizeColor"))
                    End If
                Else
                    mPrintSizeColor = PrintSizeColor.No
                End If
                SuggestCount()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Display text "Color Size" for a chosen size/color, otherwise "Ingen".
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, , 100, "Valgt farge/str")> _
    Public ReadOnly Property SizeColor() As String
        Get
            If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                Return mSizeColor.Color.Name & " " & mSizeColor.Size.Name
            Else : Return "Ingen"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless SuggestStock is on. Articles without stock control get Count 0;
    ''' otherwise Count follows the article stock, or the available stock of the chosen size/color
    ''' when PrintSizeColor is not No.
    ''' </summary>
    Private Sub SuggestCount()
        If mSuggestStock Then
            If mArticle.StockControl Then
                If mPrintSizeColor = PrintSizeColor.No Then
                    ' Zero or negative stock gives 0. CInt rounds half to even, so a stock of 2.5
                    ' gives 2 and 3.5 gives 4.
                    If mArticle.Stock > 0 Then
                        Me.Count = CInt(mArticle.Stock)
                    Else
                        Me.Count = 0
                    End If
                Else
                    ' Adds up AvailableStock per SizeColor ID, so two rows for ID 7 with 3 and 2
                    ' give 5.
                    Dim CountDict As New Dictionary(Of Integer, Decimal)
                    For Each sd As StockDetail In mArticle.StockDetail
                        If CountDict.ContainsKey(sd.SizeColor.ID) Then
                            CountDict(sd.SizeColor.ID) += sd.AvailableStock
                        Else
                            CountDict(sd.SizeColor.ID) = sd.AvailableStock
                        End If
                    Next
                    ' With no chosen size/color, no stock row for it, or a total of 0 or less, the
                    ' suggestion is 0.
                    If mSizeColor IsNot Nothing AndAlso CountDict.ContainsKey(mSizeColor.ID) AndAlso CountDict(mSizeColor.ID) > 0 Then
                        Me.Count = CInt(CountDict(mSizeColor.ID))
                    Else
                        Me.Count = 0
                    End If
                End If
            Else
                ' Articles without stock control get 0 rather than keeping the earlier count.
                Me.Count = 0
            End If
        End If
    End Sub

    Private mExtraInfo As Object
    ''' <summary>
    ''' Returns the data passed to the three-argument constructor and throws a warning if none was
    ''' given.
    ''' </summary>
    Public Function GetExtraInfo() As Object
        If mExtraInfo Is Nothing Then
            Throw New WarningException("Du prøver å skrive ut en etikett som bruker eksterne data (feks data fra en ordre), men ingen eksterne data er angitt...")
        End If
        Return mExtraInfo
    End Function

    ''' <summary>
    ''' Sets Specify directly, without the UseSizeColor check or the ChooseSizeColor event, then
    ''' reruns the stock suggestion.
    ''' </summary>
    Public Sub SetSizeColor(ByVal SizeColor As SizeColor)
        mSizeColor = SizeColor
        mPrintSizeColor = PrintSizeColor.Specify
        SuggestCount()
    End Sub

    ''' <summary>
    ''' SizeColorIndex is used only in All mode, as an index into the article's SizeColors; an index
    ''' past the end falls back to the plain name.
    ''' </summary>
    Public Function GetDescription(ByVal SizeColorIndex As Integer) As String
        Select Case PrintSizeColor
            Case PrintSizeColor.No
                Return mArticle.Name
            Case PrintSizeColor.Specify
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                    Return mArticle.Name & " " & SizeColor
                Else
                    Return mArticle.Name
                End If
            Case PrintSizeColor.All
                ' With an index of 0 and a first entry "Red"/"M", this returns the article name
                ' followed by " Red M".
                If SizeColorIndex < mArticle.SizeColors.Count Then
                    Return mArticle.Name & " " & mArticle.SizeColors(SizeColorIndex).Color.Name & " " & mArticle.SizeColors(SizeColorIndex).Size.Name
                Else
                    Return mArticle.Name
                End If
            Case Else
                Return mArticle.Name
        End Select
    End Function

    ''' <summary>
    ''' Blank whenever no variant applies, so labels without size/color print no color.
    ''' </summary>
    Public Function GetColor(ByVal SizeColorIndex As Integer) As String
        Select Case PrintSizeColor
            Case PrintSizeColor.No
                Return String.Empty
            Case PrintSizeColor.Specify
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                    Return mSizeColor.Color.Name
                Else
                    Return String.Empty
                End If
            Case PrintSizeColor.All
                If SizeColorIndex < mArticle.SizeColors.Count Then
                    Return mArticle.SizeColors(SizeColorIndex).Color.Name
                Else
                    Return String.Empty
                End If
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Mirrors GetColor but returns the size name.
    ''' </summary>
    Public Function GetSize(ByVal SizeColorIndex As Integer) As String
        Select Case PrintSizeColor
            Case PrintSizeColor.No
                Return String.Empty
            Case PrintSizeColor.Specify
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                    Return mSizeColor.Size.Name
                Else
                    Return String.Empty
                End If
            Case PrintSizeColor.All
                If SizeColorIndex < mArticle.SizeColors.Count Then
                    Return mArticle.SizeColors(SizeColorIndex).Size.Name
                Else
                    Return String.Empty
                End If
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' In Specify and All mode the variant's own EAN text replaces the article number when there is
    ''' one.
    ''' </summary>
    Public Function GetArticleNo(ByVal SizeColorIndex As Integer) As String
        Select Case PrintSizeColor
            Case PrintSizeColor.No
                Return mArticle.ArticleNo
            Case PrintSizeColor.Specify
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 AndAlso mSizeColor.EanNoString <> String.Empty Then
                    Return mSizeColor.EanNoString
                Else
                    Return mArticle.ArticleNo
                End If
            Case PrintSizeColor.All
                If SizeColorIndex < mArticle.SizeColors.Count AndAlso mArticle.SizeColors(SizeColorIndex).EanNoString <> String.Empty Then
                    Return mArticle.SizeColors(SizeColorIndex).EanNoString
                Else
                    Return mArticle.ArticleNo
                End If
            Case Else
                Return mArticle.ArticleNo
        End Select
    End Function

    ''' <summary>
    ''' Tries the variant EAN first. A variant without an EAN gets a generated code: ID 4711 gives
    ''' "021000004711" plus its check digit, the format the ArticleNo lookup parses back. Without a
    ''' variant it uses the article's first EAN, then the article number.
    ''' </summary>
    Public Function GetBarCode(ByVal SizeColorIndex As Integer) As String
        Select Case PrintSizeColor
            Case PrintSizeColor.No
                If String.IsNullOrWhiteSpace(mArticle.FirstEanNo) Then
                    Return mArticle.ArticleNo
                Else
                    Return mArticle.FirstEanNo
                End If
            Case PrintSizeColor.Specify
                ' A Specify label with no usable size/color falls back to the article barcodes
                ' below.
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                    If mSizeColor.EanNoString <> String.Empty Then
                        Return mSizeColor.EanNoString
                    Else
                        'Gjør klar en ALTALIO 12 siffret etikett. Første sifret i de 12 (etter de tre tallene 021 som er ALTALIO) sifrene er valgfri.
                        Dim Str As String = "021" & mSizeColor.ID.ToString.PadLeft(9, "0"c)
                        'Beregner kontrollsifferet
                        Return Str & PellaNor.Ean.CheckDigit(Str)
                    End If
                ElseIf String.IsNullOrWhiteSpace(mArticle.FirstEanNo) = False Then
                    Return mArticle.FirstEanNo
                Else : Return mArticle.ArticleNo
                End If
            ' An index past the end of SizeColors falls back to the article's first EAN or number.
            Case PrintSizeColor.All
                If SizeColorIndex < mArticle.SizeColors.Count Then
                    If mArticle.SizeColors(SizeColorIndex).EanNoString <> String.Empty Then
                        Return mArticle.SizeColors(SizeColorIndex).EanNoString
                    Else
                        'Gjør klar en ALTALIO 12 siffret etikett. Første sifret i de 12 (etter de tre tallene 021 som er ALTALIO) sifrene er valgfri.
                        Dim Str As String = "021" & mArticle.SizeColors(SizeColorIndex).ID.ToString.PadLeft(9, "0"c)
                        'Beregner kontrollsifferet
                        Return Str & PellaNor.Ean.CheckDigit(Str)
                    End If
                ElseIf String.IsNullOrWhiteSpace(mArticle.FirstEanNo) = False Then
                    Return mArticle.FirstEanNo
                Else : Return mArticle.ArticleNo
                End If
            Case Else
                If String.IsNullOrWhiteSpace(mArticle.FirstEanNo) Then
                    Return mArticle.ArticleNo
                Else
                    Return mArticle.FirstEanNo
                End If
        End Select
    End Function

    ''' <summary>
    ''' Net selects NetPrice; otherwise SalesPrice is returned.
    ''' </summary>
    Public Function GetPrice(ByVal Net As Boolean) As Decimal
        If Net Then
            Return mArticle.NetPrice
        Else
            Return mArticle.SalesPrice
        End If
    End Function

    ''' <summary>
    ''' Net gives AlternativePrice2 as stored, and otherwise its VAT-inclusive version.
    ''' </summary>
    Public Function GetAlternativePrice2(ByVal net As Boolean) As Decimal
        If net Then
            Return mArticle.AlternativePrice2
        Else
            Return Me.mArticle.AlternativePrice2WithVat
        End If
    End Function

End Class
