' Holds one label request (the chosen article, an optional size/colour variant, a print mode and a
' label count) and turns that state into the texts, barcode and prices a label printer needs.
' Setting ArticleNo runs a lookup, either through a shared search order loaded in the shared
' constructor or through a fixed chain of article number, GTIN-13 barcode and name. Picking among
' several matches, and picking a variant, is handed to the UI through the ChooseArticle and
' ChooseSizeColor events, whose handlers fill in the event args. Changes to article, print mode or
' variant call SuggestCount, which overwrites Count from stock when SuggestStock is on. The Get...
' functions read mPrintSizeColor to choose between article data, the one chosen variant, or the
' variant at a given index.
Public Class ArticleLabel
#Region " **** Properties **** "
    Implements ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' The event keeps one delegate field. Each AddHandler replaces the previous subscriber, so
    ''' only the last attached handler is invoked, and any RemoveHandler clears it whatever handler
    ''' is passed. Raising with no handler does nothing, so callers fall through to their check on
    ''' e.Article and throw a warning.
    ''' </summary>
    Public Delegate Sub ChooseArticleDelegate(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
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
    ''' Same single-subscriber pattern as ChooseArticle. The handler is expected to set SizeColorID,
    ''' and optionally Count, on the args; the PrintSizeColor setter reads both back after raising.
    ''' </summary>
    Public Delegate Sub ChooseSizeColorDelegate(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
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
    Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Search order shared by all instances and filled by UpdateArticleSearchOrder. While it is
    ''' Nothing, the ArticleNo setter uses its fixed fallback chain instead.
    ''' </summary>
    Shared mArticleNoSearchOrder() As OrderLineArticleSearchOrderEnum
    Private mSuggestStock As Boolean
    ''' <summary>
    ''' Label count. SuggestCount overwrites it whenever SuggestStock is on.
    ''' </summary>
    Private mCount As Integer
    Private mArticle As New Article
    ''' <summary>
    ''' Chosen variant. Nothing and an ID of 0 both mean "no variant" to the Get... functions and
    ''' the SizeColor text.
    ''' </summary>
    Private mSizeColor As SizeColor
    ''' <summary>
    ''' Set only by the three-argument constructor; GetExtraInfo throws when it is missing.
    ''' </summary>
    Private mExtraInfo As Object
    ''' <summary>
    ''' Print mode. No prints article data, Specify prints mSizeColor, and All prints the variant at
    ''' the index passed to each Get... function.
    ''' </summary>
    Private mPrintSizeColor As PrintSizeColor
#End Region

#Region " **** Public Methods **** "
#End Region

#Region " **** Events **** "
#End Region

#Region " New, Dispose... "
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        ' Default label count of one; the other constructors take the count as given.
        mCount = 1
    End Sub
    ''' <summary>
    ''' Uses the article as given, without any lookup. No variant is chosen and SuggestCount is not
    ''' run, so Count stays as passed.
    ''' </summary>
    Public Sub New(Article As Article, count As Integer)
        MyBase.New()
        mArticle = Article
        mCount = count
    End Sub
    Public Sub New(Article As Article, count As Integer, ExtraInfo As Object)
        MyBase.New()
        mArticle = Article
        mCount = count
        mExtraInfo = ExtraInfo
    End Sub
    ''' <summary>
    ''' Runs once before the class is first used, so the search order is in place before any
    ''' ArticleNo lookup.
    ''' </summary>
    Shared Sub New()
        UpdateArticleSearchOrder()
    End Sub

    ''' <summary>
    ''' Reloads the configured search order. Call it again after that configuration changes, because
    ''' instances only read the shared array.
    ''' </summary>
    Public Shared Sub UpdateArticleSearchOrder()
        Dim ArticleNoSearchOrder As New PELLANOR.SmartList(Of OrderLineArticleNoSearchOrder)(True)
        ' With no configured rows the previous array is kept. On first load it therefore stays
        ' Nothing and the fallback chain is used.
        If ArticleNoSearchOrder.Count > 0 Then
            Dim SubOrderLinesToUpdateArray(ArticleNoSearchOrder.Count - 1) As OrderLine.UpdateSubOrderLinesEnum
            ' Copies each row's SearchField in list order. That order is the priority in which the
            ' ArticleNo setter tries each lookup.
            For i = 0 To ArticleNoSearchOrder.Count - 1
                SubOrderLinesToUpdateArray(i) = ArticleNoSearchOrder(i).SearchField
            Next
            mArticleNoSearchOrder = SubOrderLinesToUpdateArray
        End If
    End Sub
#End Region

    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Update, , 50, "Foreslå saldo")>
    Public Property SuggestStock As Boolean
        Get
            Return mSuggestStock
        End Get
        Set(value As Boolean)
            ' Setting the current value again does nothing. Turning the flag on immediately
            ' replaces Count with the stock suggestion.
            If mSuggestStock <> value Then
                mSuggestStock = value
                SuggestCount()
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SuggestStock"))
            End If

        End Set
    End Property
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Update, , 50, "Antall")>
    Public Property Count As Integer
        Get
            Return mCount
        End Get
        Set(value As Integer)
            ' Setting Count to its current value raises no PropertyChanged.
            If value <> mCount Then
                mCount = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Count"))
            End If
        End Set
    End Property

    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Update, , 80, "Varenr")>
    Public Property ArticleNo As String
        Get
            Return mArticle.ArticleNo
        End Get
        Set(value As String)
            ' Entering the current article number again does nothing: no lookup, suggestion or
            ' notification happens.
            If value <> mArticle.ArticleNo Then
                If mArticleNoSearchOrder Is Nothing Then
                    ' Fallback chain, used when no search order is configured, starts with an
                    ' exact article number. Single quotes are doubled so the value stays inside
                    ' the SQL string literal.
                    If mArticle.Fetch("ArticleNo='" & Replace(value, "'", "''") & "'") = False Then
                        Dim EanNo As New EanNo
                        ' Second step tries the trimmed value as a GTIN-13 barcode. A barcode row
                        ' tied to a variant also selects that variant.
                        If EanNo.Fetch(EanNo.GetGTIN13WhereClause(value.Trim)) = False Then
                            ' Last step turns spaces into wildcards. For example, "red hammer"
                            ' becomes Name like '%red%hammer%', which matches names containing
                            ' both words in that order.
                            Dim SearchedArticles As Object = New PELLANOR.SmartList(Of Article)("Name like '%" & Replace(Replace(value, "'", "''"), " ", "%") & "%'")
                            If SearchedArticles.count = 0 Then
                                Throw New ComponentModel.WarningException("Finner ikke vare " & value)
                            ElseIf SearchedArticles.count = 1 Then
                                mArticle = SearchedArticles(0)
                                mSizeColor = Nothing
                                mPrintSizeColor = PrintSizeColor.No
                            Else
                                ' Several matches are handed to the ChooseArticle handler. If
                                ' there is no handler, or no article is picked, the lookup fails
                                ' with a warning.
                                Dim e As New ChooseArticleEventArgs(SearchedArticles)
                                RaiseEvent ChooseArticle(Me, e)
                                If e.Article Is Nothing Then Throw New ComponentModel.WarningException("Finner ikke vare")
                                mArticle = e.Article
                                mSizeColor = Nothing
                                mPrintSizeColor = PrintSizeColor.No
                            End If
                        Else
                            mArticle = EanNo.Article
                            ' A positive SizeColorID means the scanned barcode belongs to one
                            ' variant, so print mode switches to Specify for it.
                            If EanNo.SizeColorID > 0 Then
                                mSizeColor = EanNo.SizeColor
                                mPrintSizeColor = PrintSizeColor.Specify
                            Else
                                mSizeColor = Nothing
                                mPrintSizeColor = PrintSizeColor.No
                            End If
                        End If
                    Else
                        ' A direct article-number hit clears any previously chosen variant.
                        mSizeColor = Nothing
                        mPrintSizeColor = PrintSizeColor.No
                    End If
                Else
                    ' Configured search tries each entry of mArticleNoSearchOrder in turn; the
                    ' first one that finds something exits the loop. Entries that find nothing
                    ' fall through to the next. NewArticle keeps ID 0 until a step fills it.
                    Dim NewArticle As New Article
                    For Each SearchOrder In mArticleNoSearchOrder
                        Select Case SearchOrder
                            Case OrderLineArticleSearchOrderEnum.ArticleNo
                                'Search by Article No
                                If NewArticle.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then
                                    mSizeColor = Nothing
                                    mPrintSizeColor = PrintSizeColor.No
                                    Exit For
                                End If
                            ' The barcode step checks the barcode table first. Only if that misses
                            ' does it try to read the code as a generated variant label.
                            Case OrderLineArticleSearchOrderEnum.EanNo
                                Dim EanNo As New EanNo
                                If EanNo.Fetch(EanNo.GetGTIN13WhereClause(value.Trim)) Then
                                    NewArticle = EanNo.Article
                                    If EanNo.SizeColorID > 0 Then
                                        mSizeColor = EanNo.SizeColor
                                        mPrintSizeColor = PrintSizeColor.Specify
                                    Else
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                    End If
                                    Exit For
                                End If

                                ' Reverses the codes GetBarCode generates: "021", a nine-digit
                                ' variant ID, and a check digit. For example, variant 1234 prints
                                ' as 021000001234 plus its check digit, and the nine digits from
                                ' position 3, "000001234", parse back to 1234.
                                If PELLANOR.Ean.IsGTIN13(value) Then
                                    ' A GTIN-13 with another prefix that missed the barcode table
                                    ' falls through to the next search step without error.
                                    If value.Substring(0, 3) = "021" Then
                                        Dim StockEan As String
                                        StockEan = value.Substring(2, 1)
                                        Select Case StockEan
                                            Case 1
                                                'SizeColors
                                                Dim SizeColorID As Integer
                                                If Integer.TryParse(value.Substring(3, 9), SizeColorID) Then
                                                    Dim ColorSize As New SizeColor(SizeColorID)
                                                    ' If the loaded variant has no positive ID, the
                                                    ' label is rejected with a warning; the later search
                                                    ' steps are not tried.
                                                    If ColorSize.ID > 0 Then
                                                        NewArticle = ColorSize.Article
                                                        mSizeColor = ColorSize
                                                        mPrintSizeColor = PrintSizeColor.Specify
                                                        Exit For
                                                    Else
                                                        Throw New ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
                                                    End If
                                                Else
                                                    Throw New ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
                                                End If
                                            Case Else
                                                Throw New ComponentModel.WarningException("Ukjent ALTALIO etikett")
                                        End Select
                                    End If
                                End If
                            ' The name step uses the same wildcard rule as the fallback chain. One
                            ' match is taken directly; several go to ChooseArticle.
                            Case OrderLineArticleSearchOrderEnum.Name
                                'Search by Name
                                Dim SearchedArticles As Object = New PELLANOR.SmartList(Of Article)("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                If SearchedArticles.count > 0 Then
                                    If SearchedArticles.count = 1 Then
                                        NewArticle = SearchedArticles(0)
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                    Else
                                        Dim e As New ChooseArticleEventArgs(SearchedArticles)
                                        RaiseEvent ChooseArticle(Me, e)
                                        If e.Article Is Nothing Then Throw New ComponentModel.WarningException("Finner ikke vare")
                                        NewArticle = e.Article
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                    End If
                                    Exit For
                                End If
                            ' Exact match on the NobbNo column.
                            Case OrderLineArticleSearchOrderEnum.NobbNo
                                'Search by Nobb No
                                If NewArticle.Fetch("NobbNo='" & value.Replace("'", "''") & "'") Then
                                    mSizeColor = Nothing
                                    mPrintSizeColor = PrintSizeColor.No
                                    Exit For
                                End If
                            ' Exact match on SupplierArticleNo. Several articles can still share
                            ' the number, and those are offered through ChooseArticle.
                            Case OrderLineArticleSearchOrderEnum.SupplierArticleNo
                                Dim SearchedArticles As Object = New PELLANOR.SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "'")
                                If SearchedArticles.count > 0 Then
                                    If SearchedArticles.count = 1 Then
                                        NewArticle = SearchedArticles(0)
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                    Else
                                        Dim e As New ChooseArticleEventArgs(SearchedArticles)
                                        RaiseEvent ChooseArticle(Me, e)
                                        If e.Article Is Nothing Then Throw New ComponentModel.WarningException("Finner ikke vare")
                                        NewArticle = e.Article
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                    End If
                                    Exit For
                                End If
                            ' Same as the supplier step, against the ProducerArticleNo column.
                            Case OrderLineArticleSearchOrderEnum.ManufacturerArticleNo
                                Dim SearchedArticles As Object = New PELLANOR.SmartList(Of Article)("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                                If SearchedArticles.count > 0 Then
                                    If SearchedArticles.count = 1 Then
                                        NewArticle = SearchedArticles(0)
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                    Else
                                        Dim e As New ChooseArticleEventArgs(SearchedArticles)
                                        RaiseEvent ChooseArticle(Me, e)
                                        If e.Article Is Nothing Then Throw New ComponentModel.WarningException("Finner ikke vare")
                                        NewArticle = e.Article
                                        mSizeColor = Nothing
                                        mPrintSizeColor = PrintSizeColor.No
                                    End If
                                    Exit For
                                End If
                        End Select
                    Next
                    ' Reached after every step; mArticle is left unchanged when none matched.
                    If NewArticle.ID = 0 Then
                        Throw New ComponentModel.WarningException("Finner ikke vare " & value)
                    Else
                        mArticle = NewArticle
                    End If

                End If
                ' The stock suggestion runs only after article and print mode are settled, because
                ' it reads both.
                SuggestCount()
                ' An empty property name tells binding clients that every property may have
                ' changed, since article, variant, print mode and count can all differ now.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(String.Empty))
            End If
        End Set
    End Property
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.GetOnly, , 70, "Vare")>
    Public ReadOnly Property Article As Article
        Get
            Return mArticle
        End Get
    End Property
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.update, , 50, "Skriv fargestørrelser")>
    Public Property PrintSizeColor As PrintSizeColor
        Get
            Return mPrintSizeColor
        End Get
        Set(value As PrintSizeColor)
            ' Setting the current mode again does nothing.
            If value <> mPrintSizeColor Then
                ' Articles without variants are forced back to No whatever value was asked for,
                ' and no PropertyChanged is raised in that branch.
                If mArticle.UseSizeColor Then
                    mPrintSizeColor = value
                    If mPrintSizeColor = PrintSizeColor.Specify Then
                        ' Specify asks the ChooseSizeColor handler for the variant. An existing
                        ' mSizeColor object gets its ID overwritten rather than being replaced.
                        Dim e As New ChooseSizeColorEventArgs
                        e.Article = mArticle
                        RaiseEvent ChooseSizeColor(Me, e)
                        If mSizeColor Is Nothing Then
                            mSizeColor = New SizeColor(e.SizeColorID)
                        Else
                            mSizeColor.ID = e.SizeColorID
                        End If
                        ' A non-zero Count from the handler is applied, but the SuggestCount call
                        ' below overwrites it when SuggestStock is on.
                        If e.Count <> 0 Then Count = e.Count
                        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SizeColor"))
                    Else
                        ' Any mode other than Specify drops the chosen variant, so switching back
                        ' to Specify asks the handler again.
                        mSizeColor = Nothing
                        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SizeColor"))
                    End If
                Else
                    mPrintSizeColor = PrintSizeColor.No
                End If
                SuggestCount()
            End If
        End Set
    End Property
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Update, , 100, "Valgt farge/str")>
    Public ReadOnly Property SizeColor As String
        Get
            ' Shows the chosen variant as colour then size, for example "Red XL". Returns "Ingen"
            ' when no variant with a positive ID is set.
            If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                Return mSizeColor.Color.Name & " " & mSizeColor.Size.Name
            Else
                Return "Ingen"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set Count to stock (if stock control is on for this article and SuggestStock is true)
    ''' </summary>
    Private Sub SuggestCount()
        ' With SuggestStock off, Count is left as the user set it.
        If mSuggestStock Then
            ' Articles without stock control get a suggestion of 0.
            If mArticle.StockControl Then
                ' Without a variant the article's total stock is used; zero or negative stock
                ' gives 0.
                If mPrintSizeColor = PrintSizeColor.No Then
                    If mArticle.Stock > 0 Then
                        Count = mArticle.Stock
                    Else
                        Count = 0
                    End If
                Else
                    ' Available stock is summed per variant ID across all stock detail rows; for
                    ' example, two rows for ID 7 holding 3 and 2 give 5. In All mode mSizeColor is
                    ' Nothing, so the suggestion there is 0.
                    Dim Stock As New System.Collections.Generic.Dictionary(Of Integer, Decimal)
                    For Each StockDetail In mArticle.StockDetail
                        If Stock.ContainsKey(StockDetail.SizeColor.ID) Then
                            Stock(StockDetail.SizeColor.ID) += StockDetail.AvailableStock
                        Else
                            Stock(StockDetail.SizeColor.ID) = StockDetail.AvailableStock
                        End If
                    Next
                    ' Count takes the chosen variant's summed stock only when it is positive. No
                    ' variant, a variant without stock rows, or zero or negative stock all give 0.
                    If mSizeColor IsNot Nothing AndAlso Stock.ContainsKey(mSizeColor.ID) AndAlso Stock(mSizeColor.ID) > 0 Then
                        Count = Stock(mSizeColor.ID)
                    Else
                        Count = 0
                    End If

                End If
            Else
                Count = 0
            End If
        End If
    End Sub

    Public Function GetExtraInfo() As Object
        ' Labels that print external data, such as order data, need the three-argument
        ' constructor; otherwise printing stops here with a warning.
        If mExtraInfo Is Nothing Then
            Throw New ComponentModel.WarningException("Du prøver å skrive ut en etikett som bruker eksterne data (feks data fra en ordre), men ingen eksterne data er angitt...")
        Else
            Return mExtraInfo
        End If
    End Function

    ''' <summary>
    ''' Sets the variant directly, without raising ChooseSizeColor or checking UseSizeColor, then
    ''' refreshes the stock suggestion. Only a Count change notifies binding clients.
    ''' </summary>
    Public Sub SetSizeColor(SizeColor As SizeColor)
        mSizeColor = SizeColor
        mPrintSizeColor = DRANEVEX.PrintSizeColor.Specify
        SuggestCount()
    End Sub

    ''' <summary>
    ''' In All mode the caller walks SizeColorIndex upward from 0. An index at or past
    ''' SizeColors.Count falls back to the article name alone.
    ''' </summary>
    Public Function GetDescription(SizeColorIndex As Integer) As String
        Select Case mPrintSizeColor
            Case PrintSizeColor.No
                Return mArticle.Name
            Case PrintSizeColor.Specify
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                    Return mArticle.Name & " " & SizeColor
                Else
                    Return mArticle.Name
                End If
            Case PrintSizeColor.All
                If SizeColorIndex < mArticle.SizeColors.Count Then
                    Return mArticle.Name & " " & mArticle.SizeColors.Item(SizeColorIndex).Color.Name & " " & mArticle.SizeColors.Item(SizeColorIndex).Size.Name
                Else
                    Return mArticle.Name
                End If
            Case Else
                Return mArticle.Name
        End Select
    End Function
    ''' <summary>
    ''' Returns only the colour part, empty when no variant applies. Mode and index rules are the
    ''' same as in GetDescription.
    ''' </summary>
    Public Function GetColor(SizeColorIndex As Integer) As String
        Select Case mPrintSizeColor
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
                    Return mArticle.SizeColors.Item(SizeColorIndex).Color.Name
                Else
                    Return String.Empty
                End If
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Returns only the size part, with the same rules as GetColor.
    ''' </summary>
    Public Function GetSize(SizeColorIndex As Integer) As String
        Select Case mPrintSizeColor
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
                    Return mArticle.SizeColors.Item(SizeColorIndex).Size.Name
                Else
                    Return String.Empty
                End If
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' In Specify and All modes the variant's own barcode string is printed as the number. It falls
    ''' back to the article number when the variant has none or no variant applies.
    ''' </summary>
    Public Function GetArticleNo(SizeColorIndex As Integer) As String
        Select Case mPrintSizeColor
            Case PrintSizeColor.No
                Return mArticle.ArticleNo
            Case PrintSizeColor.Specify
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 AndAlso mSizeColor.EanNoString <> String.Empty Then
                    Return mSizeColor.EanNoString
                Else
                    Return mArticle.ArticleNo
                End If
            Case PrintSizeColor.All
                If SizeColorIndex < mArticle.SizeColors.Count AndAlso mArticle.SizeColors.Item(SizeColorIndex).EanNoString <> String.Empty Then
                    Return mArticle.SizeColors.Item(SizeColorIndex).EanNoString
                Else
                    Return mArticle.ArticleNo
                End If
            Case Else
                Return mArticle.ArticleNo
        End Select
    End Function

    ''' <summary>
    ''' Article-level labels use the first barcode, or the article number when that barcode is
    ''' blank.
    ''' </summary>
    Public Function GetBarCode(SizeColorIndex As Integer) As String
        Select Case mPrintSizeColor
            Case PrintSizeColor.No
                If String.IsNullOrWhiteSpace(mArticle.FirstEanNo) Then
                    Return mArticle.ArticleNo
                Else
                    Return mArticle.FirstEanNo
                End If
            Case PrintSizeColor.Specify
                If mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0 Then
                    If mSizeColor.EanNoString <> String.Empty Then
                        Return mSizeColor.EanNoString
                    Else
                        ' A variant without its own barcode gets a generated GTIN-13: "021", the
                        ' ID padded to nine digits, and a check digit from PELLANOR.Ean.CheckDigit.
                        ' For example, ID 42 gives 021000000042 plus its check digit. The
                        ' configured barcode search step reads these codes back.
                        Dim n As String = "021" & mSizeColor.ID.ToString.PadLeft(9, "0")
                        Return n & PELLANOR.Ean.CheckDigit(n)
                    End If
                Else
                    If String.IsNullOrWhiteSpace(mArticle.FirstEanNo) Then
                        Return mArticle.ArticleNo
                    Else
                        Return mArticle.FirstEanNo
                    End If
                End If
            Case PrintSizeColor.All
                If SizeColorIndex < mArticle.SizeColors.Count Then
                    If mArticle.SizeColors.Item(SizeColorIndex).EanNoString <> String.Empty Then
                        Return mArticle.SizeColors.Item(SizeColorIndex).EanNoString
                    Else
                        ' Same generated code, for the variant at SizeColorIndex in All mode.
                        Dim n As String = "021" & mArticle.SizeColors.Item(SizeColorIndex).ID.ToString.PadLeft(9, "0")
                        Return n & PELLANOR.Ean.CheckDigit(n)
                    End If
                Else
                    If String.IsNullOrWhiteSpace(mArticle.FirstEanNo) Then
                        Return mArticle.ArticleNo
                    Else
                        Return mArticle.FirstEanNo
                    End If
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
    Public Function GetPrice(Net As Boolean) As Decimal
        If Net Then
            Return mArticle.NetPrice
        Else
            Return mArticle.SalesPrice
        End If
    End Function
    ''' <summary>
    ''' Here net selects AlternativePrice2, and the other case returns its WithVat counterpart.
    ''' </summary>
    Public Function GetAlternativePrice2(net As Boolean) As Decimal
        If net Then
            Return mArticle.AlternativePrice2
        Else
            Return mArticle.AlternativePrice2WithVat
        End If
    End Function
End Class
