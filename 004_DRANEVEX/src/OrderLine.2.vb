' Models one sales order line: it turns an entered code into an article, prices the line, keeps
' net and VAT-inclusive figures in step, and loads, saves and deletes its row in the OrderLines
' table. Input enters through setters such as ArticleNo and Count, which lead to
' SetArticleInternal and SetCount. Those call ReloadPrice and the Set*Internal price helpers,
' which call SetAmounts to rederive totals, spread them over component lines and ask the parent
' Order to recalculate combo discounts. When the line needs user input (article choice,
' size/colour, price, cost, weight, serial numbers) it raises a single-subscriber event and reads
' the answer back from the event args. Component lines live in SubOrderLines and serial numbers in
' SerialNumbers, and both are saved, deleted and reparented with the line, while VAT on lines read
' from the database is recomputed lazily on first access and a loyalty web service follows count
' changes, saves and deletes.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports PELLANOR

<ALTALIOClassAttribute("ArticleNo,Description,Count,NetPrice,Discount,NetAmount,Amount", "ID", "Ordrelinje", "Ordrelinjer")>
Public Class OrderLine
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

    Implements PELLANOR.IChild

    ''' <summary>
    ''' The delegates below are the signatures of the line's prompting events; the handler answers
    ''' by filling the args object, because the line reads fields such as Article, Price or Count
    ''' from it after raising.
    ''' </summary>
    Public Delegate Sub ChooseArticleDelegate(sender As Object, e As ChooseArticleEventArgs)
    Public Delegate Sub ChooseSizeColorDelegate(sender As Object, e As ChooseSizeColorEventArgs)
    Public Delegate Sub CostWantedDel(sender As Object, e As CostWantedEventArgs)
    Public Delegate Sub CountWantedDelegate(sender As Object, e As CountWantedEventArgs)
    Public Delegate Sub CreateArticleDelegate(sender As Object, e As CreateArticleEventArgs)
    Public Delegate Sub PriceWantedDel(sender As Object, e As PriceWantedEventArgs)
    Public Delegate Sub SerialNumbersWantedDelegate(sender As Object)

    ''' <summary>
    ''' Backing fields for the custom events below; each holds at most one handler, so every one of
    ''' these events has a single subscriber at a time.
    ''' </summary>
    Private SerialNumbersWantedSub As SerialNumbersWantedDelegate
    Private PriceWantedSub As PriceWantedDel
    Private CostWantedSub As CostWantedDel
    Private ChooseArticleSub As ChooseArticleDelegate
    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    Private CountWantedSub As CountWantedDelegate
    Private CreateArticleNotFoundSub As CreateArticleDelegate

    ''' <summary>
    ''' AddHandler replaces any earlier subscriber instead of combining delegates, and RemoveHandler
    ''' clears the field whatever delegate is passed, so the last subscriber wins and any removal
    ''' detaches it. RaiseEvent does nothing when nobody is subscribed, so callers that read answers
    ''' from event args get the args' untouched defaults. This event is raised after blank
    ''' SerialNumber entries have been added, so the handler can fill them in.
    ''' </summary>
    Public Custom Event SerialNumbersWanted As SerialNumbersWantedDelegate
        AddHandler(value As SerialNumbersWantedDelegate)
            SerialNumbersWantedSub = value
        End AddHandler
        RemoveHandler(value As SerialNumbersWantedDelegate)
            SerialNumbersWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object)
            If SerialNumbersWantedSub IsNot Nothing Then SerialNumbersWantedSub.Invoke(sender)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised by ReloadPrice when no usable price was found and asking is allowed; the handler
    ''' fills Price and sets ExVat to say whether that price excludes VAT.
    ''' </summary>
    Public Custom Event PriceWanted As PriceWantedDel
        AddHandler(value As PriceWantedDel)
            PriceWantedSub = value
        End AddHandler
        RemoveHandler(value As PriceWantedDel)
            PriceWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As PriceWantedEventArgs)
            If PriceWantedSub IsNot Nothing Then PriceWantedSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised by SetArticleInternal and ReloadArticle for articles flagged AskCostPrice that have
    ''' no stock control; the returned Price becomes the line's unit cost.
    ''' </summary>
    Public Custom Event CostWanted As CostWantedDel
        AddHandler(value As CostWantedDel)
            CostWantedSub = value
        End AddHandler
        RemoveHandler(value As CostWantedDel)
            CostWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As CostWantedEventArgs)
            If CostWantedSub IsNot Nothing Then CostWantedSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when an article search finds several candidates, and by SetCount to offer article
    ''' additions. A handler answers through Article for a single pick or SelectedCounts for a multi
    ''' pick. During a search, an empty Article is treated as cancel.
    ''' </summary>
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
    ''' Raised when an article uses size/colour and no variant ID is known; the handler returns
    ''' SizeColorID and may also return a Count.
    ''' </summary>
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
    ''' Raised for scale-weighed articles, first for the gross weight and, when the article's tare
    ''' is negative, again for the tare; CountSpecified False means no value was given.
    ''' </summary>
    Public Custom Event CountWanted As CountWantedDelegate
        AddHandler(value As CountWantedDelegate)
            CountWantedSub = value
        End AddHandler
        RemoveHandler(value As CountWantedDelegate)
            CountWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(sender As Object, e As CountWantedEventArgs)
            If CountWantedSub IsNot Nothing Then CountWantedSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when no article matches the entered code; a handler may create one and return it in
    ''' Article, otherwise the lookup ends in a warning.
    ''' </summary>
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
    ''' Shared events fire for every OrderLine instance after a delete or save; the raise sites
    ''' swallow handler exceptions, so a failing listener cannot undo a completed database change.
    ''' </summary>
    Public Shared Event SharedDelete As EventHandler(Of PELLANOR.DeletedEventArgs)
    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)

    ''' <summary>
    ''' Set for lines built from a data reader; CheckVatShouldUpdate clears it after recomputing VAT
    ''' on the first read of a price, amount or VAT property.
    ''' </summary>
    Private mVatShouldUpdate As Boolean
    ''' <summary>
    ''' Shared by all lines: the configured order in which the ArticleNo setter tries lookups,
    ''' filled by UpdateArticleSearchOrder. Nothing selects the built-in sequence of article number,
    ''' EAN, size/colour label and name.
    ''' </summary>
    Private Shared mArticleNoSearchOrder As OrderLineArticleSearchOrderEnum()
    ''' <summary>
    ''' mGrossPrice and mGrossAmount include VAT, while mPrice (exposed as NetPrice) and mNetAmount
    ''' exclude it; the amounts are stored rounded to two decimals, the unit prices not always.
    ''' </summary>
    Private mGrossPrice As Decimal
    Private mNetAmount As Decimal
    Private mGrossAmount As Decimal
    Private mExternalRef As String
    Private mDelivered As Decimal
    Private mSortOrder As Integer
    Private mAcObject As AcObject
    Private mAcObjectID As Integer
    Private mPLInfo As String
    Private mOrderLineDate As Date
    Private mVatBase As VatBase
    Private mVatPercentage As Decimal
    Private mVatType As VatType
    Private mOrderLineRule As OrderLineRule
    Private mOrderLineRuleID As Integer
    Private mLocationID As Integer
    Private mLocation As Location
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
    Private mDepartmentID As Integer
    Private mDepartment As Department
    Private mProjectID As Integer
    Private mProject As Project
    Private mPickingListCount As Decimal
    Private mGift As Boolean
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    ''' <summary>
    ''' Line type codes as this class uses them: 0 plain top-level line, 1 top-level line carrying
    ''' components, 2 component line that itself carries components, 3 plain component line. GetList
    ''' and fill load only types 0 and 1 (or none); types 2 and 3 live in a parent line's
    ''' SubOrderLines.
    ''' </summary>
    Private mLineType As Byte
    Private mMainOrderLine As OrderLine
    Private mMainOrderLineID As Integer
    Private mSubOrderLines As PELLANOR.SmartList(Of OrderLine)
    Private mInfo As String
    ''' <summary>
    ''' Friend so that SubOrderLines can attach loaded component lines to this line's order
    ''' directly, without the change tracking SetParent performs.
    ''' </summary>
    Friend mParent As DRANEVEX.Order
    Private mParentID As Integer
    Private mSerialNumbers As PELLANOR.SmartList(Of SerialNumber)
    Private mArticle As Article
    Private mArticleID As Integer
    Private mDescription As String
    Private mCount As Decimal
    Private mPrice As Decimal
    Private mDiscount As Decimal
    Private mDiscountType As OLDiscountType
    Private mPriceType As OLPriceType
    ''' <summary>
    ''' Unit cost; the Cost property multiplies it by mCount.
    ''' </summary>
    Private mCost As Decimal
    ''' <summary>
    ''' Current validation text: one message per broken rule, joined by new lines, empty when the
    ''' line is valid.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Lock object that guards the one-time lazy VAT recalculation in CheckVatShouldUpdate.
    ''' </summary>
    Private mVatLock As Object = New Object
    ''' <summary>
    ''' Broken validation rules keyed by area (Description, Article, Count, SerialNumbers,
    ''' Components, Employee, SizeColor); CheckRules turns the values into mError.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
    ''' <summary>
    ''' Loyalty transaction reference returned by the loyalty service for this line, 0 when none.
    ''' mLoyaltyCount is the count the service reported as changed, and CheckLoyalty uses it to send
    ''' only the difference.
    ''' </summary>
    Private mLoyaltyReference As Integer
    Private mLoyaltyCount As Decimal

    ''' <summary>
    ''' The column order here is the contract for FillFromReader, which reads by ordinal (0 =
    ''' OrderLineID through 32 = PriceType), so columns must be added at the end or both places
    ''' changed together. Callers append their own where and order by clauses.
    ''' </summary>
    Private Shared BaseSQL As String = "Select OrderLineID, OrderID, ArticleID, Description, [Count], Price, Discount, cost, info, EmployeeID, LineType, PickingListCount, OrderLineRuleID, MainOrderLineID, RowVersion, LocationID, ProjectID, DepartmentID, SizeColorID, VatPercentage, VatBase, OrderLineDate, PLInfo, AcObjectID, Protected, SortOrder, ExternalRef, Delivered, NetAmount, GrossAmount, GrossPrice, DiscountType, PriceType from OrderLines"

    ''' <summary>
    ''' Creates a detached, empty line with no parent; setters that consult mParent need one
    ''' assigned first, for example through SetParent.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' Creates a line for an order and copies the order's employee, location, project, department
    ''' and AcObject IDs as the line's defaults before Init and validation. Parent and those objects
    ''' must be present.
    ''' </summary>
    Public Sub New(Parent As Order)
        mParent = Parent
        mEmployeeID = mParent.Employee.ID
        mLocationID = mParent.Location.ID
        mProjectID = mParent.Project.ID
        mDepartmentID = mParent.Department.ID
        mAcObjectID = mParent.AcObject.ID

        Init()
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Loads the line with the given ID; when ID is 0 or no row matches, it falls back to an empty
    ''' initialised line.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID <> 0 Then
            If FetchMe(Nothing, "OrderLineID=" & ID, True) Then Return
        End If
        Init()
    End Sub

    ''' <summary>
    ''' Builds a line straight from the reader's current row, as GetList does, and skips Init. The
    ''' line is marked valid without running ValidateMe, and VAT is flagged for lazy recomputation
    ''' instead of being recalculated for each row during the read.
    ''' </summary>
    Protected Sub New(Parent As Order, FromSqlReader As SqlDataReader)
        mParent = Parent
        FillFromReader(FromSqlReader)
        mVatShouldUpdate = True
        mSqlId = "OrderLineID"
        mError = String.Empty
        mIsValid = True
    End Sub

    ''' <summary>
    ''' The getter reads the number through the lazily loaded Article. The setter resolves free text
    ''' (article number, EAN, size/colour label, name fragment, NOBB, supplier or manufacturer
    ''' number) to an article plus an optional size/colour ID and passes both to SetArticleInternal.
    ''' It refuses on protected lines and on lines already on a picking list, and does nothing when
    ''' the value equals the current article number.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Varenr")> Public Property ArticleNo() As String
        Get
            Return Me.Article.ArticleNo
        End Get
        Set(value As String)
            If [Protected] Then Throw New System.ComponentModel.WarningException("Kan ikke endre en beskyttet ordrelinje")
            If mPickingListCount = 0 Then
                If mArticle Is Nothing OrElse value <> mArticle.ArticleNo Then
                    ' Add carries the size/colour ID found along the way; it stays 0 when the
                    ' match is on the article itself.
                    Dim Add As Integer = 0
                    Dim NewArticle As New DRANEVEX.Article
                    ' With no configured search order the fixed sequence is: exact article number,
                    ' GTIN-13 lookup, the special size/colour label, a name search, and finally
                    ' the CreateArticleNotFound prompt.
                    If mArticleNoSearchOrder Is Nothing Then

                        'NewArticle finnes ikke fra før
                        If Not NewArticle.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then
                            Dim Ean As New DRANEVEX.EanNo
                            ' An EAN hit identifies a specific size/colour variant, so both its
                            ' article and its variant ID are taken.
                            If Ean.Fetch(DRANEVEX.EanNo.GetGTIN13WhereClause(value.Trim)) Then
                                NewArticle = Ean.Article
                                Add = Ean.SizeColor.ID
                            Else
                                ' Size/colour labels are GTIN-13 codes starting with 021, and the
                                ' nine characters from index 3 hold the SizeColor ID; for example,
                                ' characters 000012345 there select SizeColor 12345. An unknown ID
                                ' or unparsable digits on such a code throw a warning instead of
                                ' falling through to the name search.
                                If PELLANOR.Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then
                                    'Farge/størrelse EAN FORMAT
                                    If value.Substring(2, 1) = CStr(1) Then
                                        Dim SCID As Integer
                                        If Integer.TryParse(value.Substring(3, 9), SCID) Then
                                            Dim SizeColor As New SizeColor(SCID)
                                            If SizeColor.ID > 0 Then
                                                NewArticle = SizeColor.Article
                                                Add = SizeColor.ID
                                            Else
                                                Throw New System.ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
                                            End If
                                        Else
                                            Throw New System.ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
                                        End If
                                    Else
                                        Throw New System.ComponentModel.WarningException("Ukjent ALTALIO etikett")
                                    End If
                                Else

                                    ' Name search: quotes are doubled and spaces become wildcards,
                                    ' so "red shirt" becomes Name like '%red%shirt%', which
                                    ' matches names containing both words in that order.
                                    Dim AskForArticle As Object = New PELLANOR.SmartList(Of Article)("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                    If AskForArticle.count = 0 Then
                                        ' No name match: the user is offered to create the
                                        ' article. A created article's variants are scanned for an
                                        ' EAN equal to the entered text, so that the size/colour
                                        ' can be preselected.
                                        Dim cea As New CreateArticleEventArgs(value)
                                        RaiseEvent CreateArticleNotFound(Me, cea)
                                        If cea.Article Is Nothing Then
                                            Throw New System.ComponentModel.WarningException("Finner ikke vare " & value)
                                        Else
                                            NewArticle = cea.Article
                                            For Each Sc In NewArticle.SizeColors
                                                If Sc.EanNoString = value Then
                                                    Add = Sc.ID
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Else
                                        ' Exactly one name match is taken without asking. Several
                                        ' matches go to ChooseArticle, and an empty answer aborts
                                        ' with CancelException rather than a warning.
                                        If AskForArticle.count = 1 Then
                                            NewArticle = AskForArticle(0)
                                        Else
                                            Dim cae As New DRANEVEX.ChooseArticleEventArgs(AskForArticle)
                                            RaiseEvent ChooseArticle(Me, cae)
                                            If cae.Article Is Nothing Then
                                                Throw New PELLANOR.CancelException("Avbrutt")
                                            Else
                                                NewArticle = cae.Article
                                            End If
                                        End If

                                    End If

                                End If


                            End If

                        End If

                    Else
                        ' Configured order: each selector is tried in turn, and Exit For stops at
                        ' the first success. A selector that finds nothing falls through to the
                        ' next one, and the check after the loop treats an article ID of 0 as no
                        ' match.
                        For Each Selector As OrderLineArticleSearchOrderEnum In mArticleNoSearchOrder

                            Select Case Selector
                                Case OrderLineArticleSearchOrderEnum.ArticleNo
                                    'NewArticle finnes ikke fra før
                                    If NewArticle.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then Exit For

                                Case OrderLineArticleSearchOrderEnum.EanNo
                                    Dim Ean As New DRANEVEX.EanNo
                                    If Ean.Fetch(DRANEVEX.EanNo.GetGTIN13WhereClause(value.Trim)) Then
                                        NewArticle = Ean.Article
                                        Add = Ean.SizeColor.ID
                                        Exit For
                                    Else
                                        ' Same label handling as the default path; a malformed
                                        ' label throws here too and ends the search instead of
                                        ' trying later selectors.
                                        If PELLANOR.Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then
                                            'Farge/størrelse EAN FORMAT
                                            If value.Substring(2, 1) = CStr(1) Then
                                                Dim SCID As Integer
                                                If Integer.TryParse(value.Substring(3, 9), SCID) Then
                                                    Dim SizeColor As New SizeColor(SCID)
                                                    If SizeColor.ID > 0 Then
                                                        NewArticle = SizeColor.Article
                                                        Add = SizeColor.ID
                                                        Exit For
                                                    Else
                                                        Throw New System.ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
                                                    End If
                                                Else

                                                    Throw New System.ComponentModel.WarningException("Farge/Størrelse etikett er ugyldig")
                                                End If
                                            Else
                                                Throw New System.ComponentModel.WarningException("Ukjent ALTALIO etikett")
                                            End If
                                        End If
                                    End If

                                Case OrderLineArticleSearchOrderEnum.Name
                                    Dim AskForArticle = New PELLANOR.SmartList(Of Article)("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                    ' Unlike the default path, finding no name match here moves on
                                    ' to the next selector.
                                    If AskForArticle.count > 0 Then
                                        If AskForArticle.count = 1 Then
                                            NewArticle = AskForArticle(0)
                                            Exit For
                                        Else
                                            Dim cae As New DRANEVEX.ChooseArticleEventArgs(AskForArticle)
                                            RaiseEvent ChooseArticle(Me, cae)
                                            If cae.Article Is Nothing Then
                                                Throw New PELLANOR.CancelException("Avbrutt")
                                            Else
                                                NewArticle = cae.Article
                                                Exit For
                                            End If
                                        End If
                                    End If

                                Case OrderLineArticleSearchOrderEnum.NobbNo
                                    If NewArticle.Fetch("NobbNo='" & value.Replace("'", "''") & "'") Then Exit For

                                Case OrderLineArticleSearchOrderEnum.SupplierArticleNo

                                    ' Matches either the article's own supplier number or the
                                    ' supplier number of any of its size/colour variants. For
                                    ' variant articles, the variant whose SupplierArtNo equals the
                                    ' text is preselected; when several match, the last one wins.
                                    Dim AskForArticle = New PELLANOR.SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "' or ArticleId in (select articleid from sizecolors where supplierartno='" & value.Replace("'", "''") & "')")
                                    If AskForArticle.Count > 0 Then
                                        If AskForArticle.Count = 1 Then
                                            NewArticle = AskForArticle(0)
                                            If NewArticle.UseSizeColor Then
                                                For Each SC In NewArticle.SizeColors
                                                    If SC.SupplierArtNo = value Then
                                                        Add = SC.ID
                                                    End If
                                                Next
                                            End If
                                            Exit For
                                        Else
                                            Dim cae As New DRANEVEX.ChooseArticleEventArgs(AskForArticle)
                                            RaiseEvent ChooseArticle(Me, cae)
                                            If cae.Article Is Nothing Then
                                                Throw New PELLANOR.CancelException("Avbrutt")
                                            Else
                                                NewArticle = cae.Article
                                                If NewArticle.UseSizeColor Then
                                                    For Each SC In NewArticle.SizeColors
                                                        If SC.SupplierArtNo = value Then
                                                            Add = SC.ID
                                                        End If
                                                    Next
                                                End If
                                                Exit For
                                            End If
                                        End If

                                    End If

                                Case OrderLineArticleSearchOrderEnum.ManufacturerArticleNo
                                    Dim AskForArticle = New PELLANOR.SmartList(Of Article)("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                                    If AskForArticle.count > 0 Then
                                        If AskForArticle.count = 1 Then
                                            NewArticle = AskForArticle(0)
                                            Exit For
                                        Else
                                            Dim cae As New DRANEVEX.ChooseArticleEventArgs(AskForArticle)
                                            RaiseEvent ChooseArticle(Me, cae)
                                            If cae.Article Is Nothing Then
                                                Throw New PELLANOR.CancelException("Avbrutt")
                                            Else
                                                NewArticle = cae.Article
                                                Exit For
                                            End If
                                        End If

                                    End If


                            End Select
                        Next

                        ' Nothing matched in any selector, so creation is offered exactly as in
                        ' the default path.
                        If NewArticle.ID = 0 Then
                            Dim cea As New CreateArticleEventArgs(value)
                            RaiseEvent CreateArticleNotFound(Me, cea)
                            If cea.Article Is Nothing Then
                                Throw New System.ComponentModel.WarningException("Finner ikke vare " & value)
                            Else
                                NewArticle = cea.Article
                                For Each Sc In NewArticle.SizeColors
                                    If Sc.EanNoString = value Then
                                        Add = Sc.ID
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' Common tail of both search paths; SetArticleInternal applies all the state
                    ' that depends on the article.
                    SetArticleInternal(NewArticle, Add)

                End If
            Else
                Throw New System.ComponentModel.WarningException("Kan ikke endre vare på en linje som er skrevet på plukkliste." & vbCrLf & vbCrLf & "Slett linjen og legg inn ny")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Programmatic counterpart of the ArticleNo setter, with the same protected and picking-list
    ''' guards. It loads the article by ID and applies the given size/colour ID; 0 lets the
    ''' ChooseSizeColor prompt decide for variant articles.
    ''' </summary>
    Public Sub SetArticle(articleId As Integer, sizecolorId As Integer)
        If [Protected] Then Throw New System.ComponentModel.WarningException("Kan ikke endre en beskyttet ordrelinje")
        If mPickingListCount <> 0 Then Throw New System.ComponentModel.WarningException("Kan ikke endre vare på en linje som er skrevet på plukkliste." & vbCrLf & vbCrLf & "Slett linjen og legg inn ny")
        If articleId = 0 Then Throw New System.ComponentModel.WarningException("Vare id kan ikke være 0")
        Dim article = New Article(articleId)
        If article.ID = 0 Then Throw New System.ComponentModel.WarningException($"Finner ikke vare med id {articleId}")
        SetArticleInternal(article, sizecolorId)
    End Sub

    ''' <summary>
    ''' Applies a resolved article in a fixed order: replacement and blocking checks, customer
    ''' validity, loyalty reset, description, VAT, dimensions, size/colour, cost, price, components,
    ''' then weight or serial numbers, logging and notification. VAT must be known before prices are
    ''' converted. The price must be set before component lines are built, so
    ''' UpdateSubOrderLinesPrices has an amount to spread.
    ''' </summary>
    Private Sub SetArticleInternal(newArticle As Article, sizeColorId As Integer)
        ' When the article has a replacement and no stock, the replacement chain is followed to an
        ' article with stock or one without a replacement. Any preselected variant is dropped,
        ' since it belonged to the original article.
        If newArticle.ReplacementArticle.ID > 0 Then 'Erstatningsvare
            If newArticle.Stock <= 0 Then
                sizeColorId = 0
                While (newArticle.ReplacementArticle.ID > 0 AndAlso newArticle.Stock <= 0)
                    newArticle.ID = newArticle.ReplacementArticle.ID
                End While
            End If
        End If
        If (newArticle.Status = ArticleStatusEnum.Blocked) Then
            Throw New System.ComponentModel.WarningException(newArticle.ArticleNo + " - " + newArticle.Name + " er sperret")
        End If
        ' Articles whose group rule demands a validity check may only be sold to customers that
        ' have a matching ValidCustomerArticleGroup2 row.
        If newArticle.ArticleGroup2.OrderLineRule.CheckValidity Then
            Dim veag2 As New DRANEVEX.ValidCustomerArticleGroup2
            veag2.Fetch("CustomerID=" & Order.Customer.ID & " and ArticleGroup2ID=" & newArticle.ArticleGroup2.ID)
            If veag2.ID = 0 Then
                Throw New System.ComponentModel.WarningException("Kunden har ikke lov til å kjøpe denne varen!" & vbCrLf & newArticle.ArticleNo & " " & newArticle.Name)
            End If
        End If

        ' Any loyalty transaction for the previous article is cancelled before the article
        ' reference changes, because DeleteLoyalty reads the current article's loyalty program.
        DeleteLoyalty()
        mDescription = newArticle.Name

        ' The old gross amount and article ID are kept for the change log at the end; Price here
        ' is a local variable, not the property.
        Dim Price = mGrossAmount
        Dim OldArticleID = If(mArticle Is Nothing, 0, mArticle.ID)

        mArticle = newArticle
        ' Loyalty is checked against the new article as soon as the reference is replaced.
        CheckLoyalty() 'Sjekk loyalitet...

        ' Prices are re-derived only when the VAT type, base or percentage actually changed.
        If UpdateVatInfo() Then
            UpdatePrice()
        End If
        ' Dimensions follow the article: the main group's department is applied first and the
        ' article's own department overrides it, while zero IDs leave the line's current values in
        ' place.
        Me.OrderLineRule.ID = newArticle.ArticleGroup2.OrderLineRule.ID
        If mArticle.MainGroup.Department.ID > 0 Then Me.Department.ID = mArticle.MainGroup.Department.ID
        If mArticle.Department.ID > 0 Then Me.Department.ID = mArticle.Department.ID
        If mArticle.Project.ID > 0 Then Me.Project.ID = mArticle.Project.ID
        If mArticle.AcObject.ID > 0 Then Me.AcObject.ID = mArticle.AcObject.ID
        If mArticle.Location.ID > 0 Then Me.Location.ID = mArticle.Location.ID

        If mArticle.DescriptionToInfo Then mInfo = mArticle.Description
        ' A supplied variant ID is used as is; otherwise the user is asked, and may also supply a
        ' count. The variant is reset to 0 when it belongs to another article, and a valid one
        ' appends its colour and size names to the description.
        If mArticle.UseSizeColor Then
            If sizeColorId > 0 Then
                mSizeColorID = sizeColorId
                If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
            Else
                Dim scEa As New ChooseSizeColorEventArgs
                scEa.Article = mArticle
                RaiseEvent ChooseSizeColor(Me, scEa)
                mSizeColorID = scEa.SizeColorID
                If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
                If scEa.Count <> 0 Then mCount = scEa.Count
            End If

            If SizeColor.Article.ID <> mArticle.ID Then SizeColor.ID = 0

            If SizeColor.ID > 0 Then
                mDescription &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
            End If
        Else
            mSizeColorID = 0
            If mSizeColor IsNot Nothing Then SizeColor.Clear()
        End If

        ' Cost defaults to the average purchase price; articles without stock control that ask for
        ' cost take the answer from CostWanted instead.
        mCost = newArticle.AveragePurchasePrice
        If mArticle.AskCostPrice AndAlso Not mArticle.StockControl Then
            Dim cEa As New DRANEVEX.CostWantedEventArgs
            cEa.Article = mArticle
            RaiseEvent CostWanted(Me, cEa)
            mCost = cEa.Price
        End If

        ' The line type returns to its no-component form (1 to 0, 2 to 3), so RefreshSubOrderLines
        ' promotes it again only if the new article has components.
        If mLineType = 1 Then mLineType = 0
        If mLineType = 2 Then mLineType = 3
        ' Full price reload: the customer discount is applied and the PriceWanted prompt is
        ' allowed.
        ReloadPrice(True, True)
        RefreshSubOrderLines()
        ' Scale articles loop until a weight at or above MinCount is given, and giving no weight
        ' aborts with a warning. Count is set through the property so SetCount's side effects run.
        ' Example: gross 2.50 with an article tare of 0.30 gives Count 2.20. A negative article
        ' tare means the tare is asked for, and declining that prompt uses the gross weight
        ' unchanged.
        If newArticle.CountFromScale Then
            'Hent vekt via scale
            Dim GrossWeight As Decimal

            Dim cEa As CountWantedEventArgs
            Do
                cEa = New CountWantedEventArgs(CountWantedEventArgs.CountTypeEnum.Weight, newArticle.TareWeight)
                RaiseEvent CountWanted(Me, cEa)
                If cEa.CountSpecified Then
                    If cEa.Count >= cEa.MinCount Then
                        Exit Do
                    Else
                        mParent.SendGuiNotification(New GuiNotification($"Du må angi en vekt større enn {cEa.MinCount}", "Feil vekt angitt", MessageBoxButtons.OK, MessageBoxIcon.Error))
                    End If
                Else
                    Throw New System.ComponentModel.WarningException("Vekt ikke angitt.")
                End If
            Loop
            GrossWeight = cEa.Count
            If newArticle.TareWeight < 0 Then
                'Ask for tare
                Do
                    cEa = New CountWantedEventArgs(CountWantedEventArgs.CountTypeEnum.Tare, -1)
                    RaiseEvent CountWanted(Me, cEa)
                    If cEa.CountSpecified Then
                        If cEa.Count < 0 Then
                            mParent.SendGuiNotification(New GuiNotification("Du kan ikke angi en tara under 0", "Feil tara angitt", MessageBoxButtons.OK, MessageBoxIcon.Error))
                        ElseIf cEa.Count > GrossWeight Then
                            mParent.SendGuiNotification(New GuiNotification($"Du kan ikke angi en tara større enn vekten på {GrossWeight}", "Feil tara angitt", MessageBoxButtons.OK, MessageBoxIcon.Error))
                        Else
                            Exit Do
                        End If
                    Else
                        Count = GrossWeight
                        GoTo CountSet
                    End If
                Loop

                Count = GrossWeight - cEa.Count
            Else
                Count = GrossWeight - newArticle.TareWeight
            End If

        Else
            'Nullstill evt. seriet.liste fra sist, fordi den nye varen ikke har serienr
            SerialNumbers.MarkItemsDeleted()

            'Hent serie.nr.via ruter
            If mArticle.SerialNumbers > 0 Then
                ' One blank serial number entry is added per unit of the absolute count, so a
                ' credit of -2 gets two entries; SerialNumbersWanted then lets the UI fill them.
                Do While SerialNumbers.Count < Math.Abs(mCount)
                    SerialNumbers.AddNew()
                Loop
                If SerialNumbers.Count > 0 Then
                    RaiseEvent SerialNumbersWanted(Me)
                End If
            End If
        End If

' Jump target for the declined-tare shortcut, which skips only the tare subtraction. Replacing an
' existing article is logged with the gross amount difference, and logging failures are ignored so
' they cannot block the change.
CountSet:
        If OldArticleID > 0 AndAlso mArticle.ID <> OldArticleID Then
            Try
                Log.WriteLog(LogTypeEnum.OrderLineChanged, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, "ArticleId: " & OldArticleID & " -> " & mArticle.ID, mGrossAmount - Price, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
            Catch ex As Exception

            End Try
        End If

        ' The line is marked changed and revalidated after everything else; OnPropertyChange with
        ' an empty name signals that every property may have changed.
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Read-only for binding; SetDescription is the only public way to override the text taken from
    ''' the article.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 150, "Beskrivelse")> Public ReadOnly Property Description() As String
        Get
            Return mDescription
        End Get
    End Property


    ''' <summary>
    ''' Changes the description and revalidates, because an empty description is a validation error.
    ''' </summary>
    Public Sub SetDescription(value As String)

        If ChangeProperty(mDescription, value) Then
            ValidateMe()
            OnPropertyChange("Description")
        End If

    End Sub

    ''' <summary>
    ''' The setter delegates to SetCount with extra articles enabled, then logs increases and
    ''' decreases, using the count difference times the gross price as the amount. Example: going
    ''' from 5 to 3 at price 100 logs a reduction of 200. Setting a zero or negative count is not
    ''' logged here.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "0.###", 50, "Antall")> Public Property Count() As System.Decimal
        Get
            Return mCount
        End Get
        Set(value As System.Decimal)
            Dim OldCount = mCount
            SetCount(value, True)

            'Logg antall endret?
            If value > 0 Then
                If value < OldCount Then
                    'Antall er redusert
                    Try
                        Log.WriteLog(LogTypeEnum.CountReduced, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldCount & " -> " & value & " : " & Me.Article.ArticleNo & " " & Me.Article.Name, (OldCount - value) * Price, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                ElseIf value > OldCount Then
                    'Antall er økt...
                    Try
                        Log.WriteLog(LogTypeEnum.CountIncreased, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldCount & " -> " & value & " : " & Me.Article.ArticleNo & " " & Me.Article.Name, (value - OldCount) * Price, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try

                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Gross (VAT-inclusive) unit price. The setter does nothing unless the order's employee may
    ''' change prices or the line has no net price yet, it requires mParent, and it rejects values
    ''' above 99 999 999.999.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Pris (ink)")> Public Property Price() As System.Decimal
        Get
            CheckVatShouldUpdate()
            Return mGrossPrice
        End Get
        Set(value As System.Decimal)
            If value > 99999999.999 Then Throw New OverflowException("Kan ikke sette høyere pris enn 99 999 999.999")
            If mParent.Employee.CanChangePrice OrElse NetPrice = 0 Then
                SetPrice(value, OLPriceType.Manual)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Net unit price, with the same permission rule as Price; the setter goes through SetNetPrice,
    ''' which derives the gross price.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Netto pris")> Public Property NetPrice() As System.Decimal
        Get
            CheckVatShouldUpdate()
            Return mPrice
        End Get
        Set(value As System.Decimal)
            If value > 99999999.999 Then Throw New OverflowException("Kan ikke sette høyere pris enn 99 999 999.999")
            If mParent.Employee.CanChangePrice OrElse NetPrice = 0 Then
                SetNetPrice(value, OLPriceType.Manual)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Total cost: unit cost times count, so it is negative on credit lines.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Kost")> Public ReadOnly Property Cost() As Decimal
        Get
            Return CostPrice * mCount
        End Get
    End Property

    ''' <summary>
    ''' Unit cost; the setter only checks the bound and stores the value, it does not rederive
    ''' amounts.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Kostpris")> Public Property CostPrice() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mCost
        End Get
        Set(value As Decimal)
            If value > 99999999.999 Then Throw New OverflowException("Kan ikke sette høyere kostpris enn 99 999 999.999")
            If ChangeProperty(mCost, value) Then OnPropertyChange("CostPrice")
        End Set

    End Property


    ''' <summary>
    ''' Discount in percent. The setter needs CanChangeDiscount and otherwise does nothing, and
    ''' SetDiscount also ignores it for NoDiscount articles.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "0.0", 50, "Rabatt")> Public Property Discount() As System.Decimal
        Get
            Return mDiscount
        End Get
        Set(value As System.Decimal)
            If value > 999999999.99 OrElse value < -999999999.99 Then Throw New OverflowException("Kan ikke sette høyere rabatt enn 999 999 999.99")
            If mParent.Employee.CanChangeDiscount Then
                SetDiscount(value, OLDiscountType.Manual)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Net unit price after discount; for example, 200 with a 25 % discount gives 150.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Rabattert pris")> Public ReadOnly Property DiscountedNetPrice() As Decimal
        Get
            Return NetPrice * (100 - Discount) / 100
        End Get
    End Property

    ''' <summary>
    ''' Gross line total. Setting it (with price or discount rights, or no net price) recomputes the
    ''' discount so that the total matches; see SetAmountInternal.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 80, "Beløp (ink)")> Public Property Amount() As System.Decimal
        Get
            CheckVatShouldUpdate()
            Return mGrossAmount
        End Get
        Set(value As System.Decimal)

            If value > 999999999.99 Then Throw New OverflowException("Kan ikke sette høyere beløp enn 999 999 999.99")
            If mParent.Employee.CanChangePrice OrElse mParent.Employee.CanChangeDiscount OrElse NetPrice = 0 Then
                SetAmount(value, True)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Net line total; setting it solves the discount as SetNetAmountInternal does. Example: net
    ''' price 100, count 2 and a new net amount of 180 give a discount of 100 - (180*100/2)/100 = 10
    ''' %.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Netto beløp")> Public Property NetAmount() As System.Decimal
        Get
            CheckVatShouldUpdate()
            Return mNetAmount
        End Get
        Set(value As System.Decimal)

            If value > 999999999.99 Then Throw New OverflowException("Kan ikke sette høyere beløp enn 999 999 999.99")
            If mParent.Employee.CanChangePrice OrElse mParent.Employee.CanChangeDiscount OrElse NetPrice = 0 Then
                SetNetAmount(value, True)
            End If

        End Set
    End Property

    ''' <summary>
    ''' VAT part of the line total: gross amount minus net amount.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Mva beløp")> Public ReadOnly Property VatAmount As Decimal
        Get
            Return Me.Amount - Me.NetAmount
        End Get
    End Property

    ''' <summary>
    ''' Lazy article reference taken from the shared Article cache by mArticleID.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Vare")> Public ReadOnly Property Article() As Article
        Get
            If mArticle Is Nothing Then mArticle = PELLANOR.Cache(Of Article).GetID(mArticleID)
            Return mArticle
        End Get
    End Property

    ''' <summary>
    ''' Created on first use and bound to this line. The list's validity, change and list-change
    ''' events keep the line's change state and its SerialNumbers rule current.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Serienr")> Public ReadOnly Property SerialNumbers As PELLANOR.SmartList(Of DRANEVEX.SerialNumber)
        Get
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New PELLANOR.SmartList(Of DRANEVEX.SerialNumber)(Me)

                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged

                AddHandler mSerialNumbers.ListChanged, AddressOf SerialNumbersChanged
                If mSerialNumbers.IsValid = False Then
                    mRules("SerialNumbers") = "Serienr er ikke OK. "
                Else
                    mRules.Remove("SerialNumbers")
                End If
                CheckRules()
            End If
            Return mSerialNumbers
        End Get
    End Property

    ''' <summary>
    ''' Contribution margin: net amount minus total cost. Setting it makes the net amount cost plus
    ''' the wanted margin, keeps the discount and back-solves the net price. Example: cost 60,
    ''' margin 40, count 2 and no discount give net amount 100 and net price 50.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "DB")> Public Property NetIncome() As System.Decimal
        Get
            Return (Me.NetAmount - Me.Cost)
        End Get
        Set(value As System.Decimal)
            If mParent.Employee.CanChangePrice OrElse NetPrice = 0 Then

                'Sjekk overflow
                If CDbl(Me.Cost + value) > 99999999.999 Then Throw New OverflowException("Kan ikke sette høyere DB enn 99 999 999.999")
                SetNetAmount(Me.Cost + value, False)

            End If
        End Set
    End Property

    ''' <summary>
    ''' Margin as a percentage of net amount, 0 when the net amount is 0. Setting it solves net
    ''' amount = cost / (1 - value/100), so cost 60 at 40 % gives 100. Articles with fixed coverage
    ''' (no average purchase price and coverage other than 100) refuse this, because their cost is
    ''' derived from the price.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "0.0", 50, "DG")> Property NetCoverage() As Decimal
        Get
            If Me.NetAmount <> 0 Then
                Return (Me.NetIncome / Me.NetAmount * 100)
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            If mParent.Employee.CanChangePrice OrElse NetPrice = 0 Then
                If mArticle.AveragePurchasePrice = 0 AndAlso mArticle.Coverage <> 100 Then 'Fast dg
                    Throw New System.ComponentModel.WarningException("Kan ikke sette DG på en vare som har fast DG")
                End If
                SetNetAmount(Me.Cost / (1 - (value / 100)), False)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Free text. Consumers of LineInfo and Description are notified too, since LineInfo shows T
    ''' when Info is non-empty, and ReloadPrice reads Info for option surcharges.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Info")> Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(value As String)
            If ChangeProperty(mInfo, value) Then
                OnPropertyChange("Info")
                OnPropertyChange("LineInfo")
                OnPropertyChange("Description")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lazy employee; an ID change on it reaches component lines through EmployeeChanged.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Medarbeider")> Public ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf EmployeeChanged
            End If
            Return mEmployee
        End Get
    End Property


    ''' <summary>
    ''' Gift flag, shown as G in LineInfo.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 40, "Gave")> Public Property Gift() As Boolean
        Get
            Return mGift
        End Get
        Set(value As Boolean)
            If ChangeProperty(mGift, value) Then
                OnPropertyChange("Gift")
                OnPropertyChange("LineInfo")

            End If
        End Set
    End Property

    ''' <summary>
    ''' Count printed on a picking list; any non-zero value locks the article on the line (see
    ''' ArticleNo and SetArticle).
    ''' </summary>
    Public Property PickingListCount() As Decimal
        Get
            Return mPickingListCount
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPickingListCount, value) Then
                OnPropertyChange("PickingListCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lazy rule from the cache; a change of its ID triggers OrderLineRuleIdChanged, which may
    ''' change VAT and prices.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Linjeregel")> Public ReadOnly Property OrderLineRule() As DRANEVEX.OrderLineRule
        Get
            If mOrderLineRule Is Nothing Then
                mOrderLineRule = PELLANOR.Cache(Of DRANEVEX.OrderLineRule).GetID(mOrderLineRuleID)
                AddHandler mOrderLineRule.IdChanged, AddressOf OrderLineRuleIdChanged
            End If
            Return mOrderLineRule
        End Get
    End Property

    ''' <summary>
    ''' Owning order, loaded from the cache by mParentID when the line was created without one.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Ordre")> Public ReadOnly Property Order() As DRANEVEX.Order
        Get
            If mParent Is Nothing Then mParent = PELLANOR.Cache(Of DRANEVEX.Order).GetID(mParentID)
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Plain setter with no change tracking or validation; see mLineType for the codes.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Linjetype")> Public Property LineType() As Integer
        Get
            Return mLineType
        End Get
        Set(value As Integer)
            mLineType = value
        End Set
    End Property

    ''' <summary>
    ''' Component lines. A saved line loads them by MainOrderLineID and attaches them to this line's
    ''' order, through SetParent when their stored order differs; an unsaved line starts with an
    ''' empty list. Changes in their validity rerun ValidateMe.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Komponent linjer")> Public ReadOnly Property SubOrderLines() As PELLANOR.SmartList(Of DRANEVEX.OrderLine)
        Get
            If mSubOrderLines Is Nothing Then
                If mID > 0 Then
                    mSubOrderLines = New PELLANOR.SmartList(Of DRANEVEX.OrderLine)("MainOrderLineID=" & mID)
                    For i As Integer = 0 To mSubOrderLines.Count - 1
                        If mSubOrderLines(i).mParentID = ISNullID(mParent, mParentID) Then
                            mSubOrderLines(i).mParent = mParent
                        Else
                            mSubOrderLines(i).SetParent(mParent)
                        End If
                    Next
                Else
                    mSubOrderLines = New PELLANOR.SmartList(Of DRANEVEX.OrderLine)()
                End If
                AddHandler mSubOrderLines.IsValidChanged, AddressOf SerialNumbersIsValid
            End If
            Return mSubOrderLines
        End Get
    End Property

    ''' <summary>
    ''' Short status code: T for info text, G for gift, K for a line carrying components (type 1 or
    ''' 2), S when sold by a different employee than the order's. Example: a gift line with info
    ''' entered by another employee gives TGS.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Linjeinfo")> Public ReadOnly Property LineInfo() As String
        Get
            Dim RetString As String = String.Empty
            If Info <> String.Empty Then RetString = "T"
            If mGift Then RetString &= "G"
            If mLineType = 1 OrElse mLineType = 2 Then RetString &= "K"
            If ISNullID(mEmployee, mEmployeeID) <> Me.Order.Employee.ID Then RetString &= "S"
            Return RetString
        End Get
    End Property

    ''' <summary>
    ''' Lazy location; ID changes are pushed to component lines.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Lager")> Public ReadOnly Property Location() As DRANEVEX.Location
        Get
            If mLocation Is Nothing Then
                mLocation = New Location(mLocationID)
                AddHandler mLocation.IdChanged, AddressOf LocationChanged
            End If
            Return mLocation
        End Get
    End Property

    ''' <summary>
    ''' Lazy project from the cache with creation denied; ProjectChanged refuses passive projects.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Prosjekt")> Public ReadOnly Property Project() As DRANEVEX.Project
        Get
            If mProject Is Nothing Then
                mProject = PELLANOR.Cache(Of Project).GetID(mProjectID)
                mProject.SetDenyCreate(True)
                AddHandler mProject.IdChanged, AddressOf ProjectChanged
            End If
            Return mProject
        End Get
    End Property

    ''' <summary>
    ''' Lazy department from the cache with creation denied; ID changes are pushed to component
    ''' lines.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Avdeling")> Public ReadOnly Property Department() As DRANEVEX.Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = PELLANOR.Cache(Of Department).GetID(mDepartmentID)
                mDepartment.SetDenyCreate(True)
                AddHandler mDepartment.IdChanged, AddressOf DepartmentChanged
            End If
            Return mDepartment
        End Get
    End Property

    ''' <summary>
    ''' Lazy AcObject from the cache with creation denied; ID changes are pushed to component lines.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 80, "Objekt")> Public ReadOnly Property AcObject() As DRANEVEX.AcObject
        Get
            If mAcObject Is Nothing Then
                mAcObject = PELLANOR.Cache(Of AcObject).GetID(mAcObjectID)
                mAcObject.SetDenyCreate(True)
                AddHandler mAcObject.IdChanged, AddressOf AcObjectChanged
            End If
            Return mAcObject
        End Get
    End Property

    ''' <summary>
    ''' Lazy size/colour variant; changes of its ID mark the line changed and revalidate it.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Frg/str")> Public ReadOnly Property SizeColor() As DRANEVEX.SizeColor
        Get
            If mSizeColor Is Nothing Then
                mSizeColor = PELLANOR.Cache(Of SizeColor).GetID(mSizeColorID)
                AddHandler mSizeColor.IdChanged, AddressOf SizeColorChanged
            End If
            Return mSizeColor
        End Get
    End Property

    ''' <summary>
    ''' VAT base and percentage go through CheckVatShouldUpdate, so a line read from the database
    ''' reports current VAT.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Mva grunnlag")> Public ReadOnly Property VatBase() As VatBase
        Get
            CheckVatShouldUpdate()
            Return mVatBase
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 50, "Mva%")> Public ReadOnly Property VatPercentage() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mVatPercentage
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Opprettet")> Public Property OrderLineDate() As Date
        Get
            Return mOrderLineDate
        End Get
        Set(value As Date)
            If ChangeProperty(mOrderLineDate, value) Then
                OnPropertyChange("OrderLineDate")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Plukklisteinfo")> Public Property PLInfo() As String
        Get
            Return mPLInfo
        End Get
        Set(value As String)
            If ChangeProperty(mPLInfo, value) Then
                OnPropertyChange("PLInfo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Ekstern referanse")> Public Property ExternalRef() As String
        Get
            Return mExternalRef
        End Get
        Set(value As String)
            If ChangeProperty(mExternalRef, value) Then
                OnPropertyChange("ExternalRef")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Delivered count; UpdateDeliveredFromOrderShipments sets it from the shipment lines.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "0.###", 60, "Levert")> Public Property Delivered() As Decimal
        Get
            Return mDelivered
        End Get
        Set(value As Decimal)
            If ChangeProperty(mDelivered, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' ToDeliver is count minus delivered. Example: count 10 with 4 delivered gives 6, so the line
    ''' is part delivered and not all delivered. A credit line of -2 has ToDeliver -2 and counts as
    ''' all delivered.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 80, "Dellevert")> Public ReadOnly Property PartDelivered() As Boolean
        Get
            Return mDelivered > 0 AndAlso ToDeliver > 0
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 80, "Fullevert")> Public ReadOnly Property AllDelivered() As Boolean
        Get
            Return ToDeliver <= 0
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "0.###", 60, "Rest")> Public ReadOnly Property ToDeliver() As Decimal
        Get
            Return mCount - mDelivered
        End Get
    End Property

    ''' <summary>
    ''' Uses the variant's stock when a size/colour is set, otherwise the article's.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "0.###", 60, "Disponibelt")> Public ReadOnly Property AvailiableStock As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.AvailableStock
            Else
                Return Article.AvailableStock
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "0.###", 60, "Saldo")> Public ReadOnly Property Stock As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.Stock
            Else
                Return Article.Stock
            End If
        End Get
    End Property

    ''' <summary>
    ''' Cache keys for AvailiableStockCurrentLocation: the stock query reruns only when the article,
    ''' variant or location ID differs from the last lookup. All keys start at 0, so a line whose
    ''' IDs are all 0 returns 0 without querying.
    ''' </summary>
    Private mAvailiableStockCurrentLocationLastArticleId As Integer
    Private mAvailiableStockCurrentLocationLastSizeColorId As Integer
    Private mAvailiableStockCurrentLocationLastLocationId As Integer
    Private mAvailiableStockCurrentLocation As Decimal
    <ALTALIOAttribute(PropertyType.String, "", 60, "Disp. aktuelt lager")> Public ReadOnly Property AvailiableStockCurrentLocation As Decimal
        Get
            If ISNullID(mArticle, mArticleID) <> mAvailiableStockCurrentLocationLastArticleId OrElse ISNullID(mSizeColor, mSizeColorID) <> mAvailiableStockCurrentLocationLastSizeColorId OrElse ISNullID(mLocation, mLocationID) <> mAvailiableStockCurrentLocationLastLocationId Then
                mAvailiableStockCurrentLocationLastArticleId = Article.ID
                mAvailiableStockCurrentLocationLastLocationId = ISNullID(mLocation, mLocationID)
                mAvailiableStockCurrentLocationLastSizeColorId = ISNullID(mSizeColor, mSizeColorID)
                mAvailiableStockCurrentLocation = Article.GetAvailiableStock(ISNullID(mLocation, mLocationID), ISNullID(mSizeColor, mSizeColorID))
            End If
            Return mAvailiableStockCurrentLocation
        End Get
    End Property
    ''' <summary>
    ''' Same caching scheme as above, for the on-hand stock at the line's location.
    ''' </summary>
    Private mStockCurrentLocationLastArticleId As Integer
    Private mStockCurrentLocationLastSizeColorId As Integer
    Private mStockCurrentLocationLastLocationId As Integer
    Private mStockCurrentLocation As Decimal
    <ALTALIOAttribute(PropertyType.String, "", 60, "Saldo aktuelt lager")> Public ReadOnly Property StockCurrentLocation As Decimal
        Get
            If ISNullID(mArticle, mArticleID) <> mStockCurrentLocationLastArticleId OrElse ISNullID(mSizeColor, mSizeColorID) <> mStockCurrentLocationLastSizeColorId OrElse ISNullID(mLocation, mLocationID) <> mStockCurrentLocationLastLocationId Then
                mStockCurrentLocationLastArticleId = Article.ID
                mStockCurrentLocationLastLocationId = ISNullID(mLocation, mLocationID)
                mStockCurrentLocationLastSizeColorId = ISNullID(mSizeColor, mSizeColorID)
                mStockCurrentLocation = Article.GetStock(ISNullID(mLocation, mLocationID), ISNullID(mSizeColor, mSizeColorID))
            End If
            Return mStockCurrentLocation
        End Get
    End Property

    ''' <summary>
    ''' The variant's supplier number wins when a variant is set and that number is not blank.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 60, "Lev.varenr.")> Public ReadOnly Property SupplierArticleNo() As String
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 AndAlso Not String.IsNullOrWhiteSpace(SizeColor.SupplierArtNo) Then
                Return SizeColor.SupplierArtNo
            Else
                Return Article.SupplierArticleNo
            End If
        End Get
    End Property

    ''' <summary>
    ''' Margin percentage against the article's list purchase price: (net - list price * count) /
    ''' net * 100. Example: net 125, list price 50 and count 2 give 20. The setter inverts the
    ''' formula the same way NetCoverage does.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "0.0", 70, "DG Kjøpslistepris")> Property ListPurchasePriceCoverage() As Decimal
        Get
            If NetAmount <> 0 Then
                Return (NetAmount - (Me.Article.ListPurchasePrice * mCount)) / NetAmount * 100
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            If mParent.Employee.CanChangePrice OrElse NetPrice = 0 Then
                If mArticle.AveragePurchasePrice = 0 AndAlso mArticle.Coverage <> 100 Then 'Fast dg
                    Throw New System.ComponentModel.WarningException("Kan ikke sette DG på en vare som har fast DG")
                End If
                SetNetAmount((Me.Article.ListPurchasePrice * mCount) / (1 - (value / 100)), False)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Converts the net unit price with the customer's currency as price / rate * unit; for
    ''' example, 1050 at rate 1050 per 100 units gives 100. Without a positive rate and unit the
    ''' value passes through unchanged, and the setter inverts the formula into NetPrice.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Antatt valutapris")> Public Property EstimatedCurrencyPrice() As System.Decimal
        Get
            If Me.Order.Customer.Currency.ExchangeRate > 0 AndAlso Me.Order.Customer.Currency.ExchangeUnit > 0 Then
                Return mPrice / Me.Order.Customer.Currency.ExchangeRate * Me.Order.Customer.Currency.ExchangeUnit
            Else
                Return mPrice
            End If
        End Get
        Set(value As Decimal)
            If Me.Order.Customer.Currency.ExchangeRate > 0 AndAlso Me.Order.Customer.Currency.ExchangeUnit > 0 Then
                Me.NetPrice = (value * Me.Order.Customer.Currency.ExchangeRate) / Me.Order.Customer.Currency.ExchangeUnit
            Else
                Me.NetPrice = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The same currency conversion, applied to the net amount and inverted into NetAmount.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Antatt valutabeløp")> Public Property EstimatedCurrencyAmount() As System.Decimal
        Get
            If Me.Order.Customer.Currency.ExchangeRate > 0 AndAlso Me.Order.Customer.Currency.ExchangeUnit > 0 Then
                Return Me.NetAmount / Me.Order.Customer.Currency.ExchangeRate * Me.Order.Customer.Currency.ExchangeUnit
            Else
                Return Me.NetAmount
            End If
        End Get
        Set(value As Decimal)
            If Me.Order.Customer.Currency.ExchangeRate > 0 AndAlso Me.Order.Customer.Currency.ExchangeUnit > 0 Then
                Me.NetAmount = (value * Me.Order.Customer.Currency.ExchangeRate) / Me.Order.Customer.Currency.ExchangeUnit
            Else
                Me.NetAmount = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' False only when a positive count of a stock-controlled article exceeds total stock, such as
    ''' 5 against 3; zero and credit counts always give True.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 80, "På lager")> Public ReadOnly Property InStock() As Boolean
        Get
            If mCount > 0 AndAlso Me.Article.StockControl AndAlso mCount > Stock Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as InStock, checked against stock at the line's own location.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 80, "På aktuelt lager")> Public ReadOnly Property InStockCurrentLocation() As Boolean
        Get
            If mCount > 0 AndAlso Me.Article.StockControl AndAlso mCount > StockCurrentLocation Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Serial numbers joined with comma and space, or an empty string when there are none.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.String, "", 150, "Serienummer")> Public ReadOnly Property SerialNumbersString() As String
        Get
            If SerialNumbers.Count > 0 Then
                Dim SNs(SerialNumbers.Count - 1) As String
                For i As Integer = 0 To SerialNumbers.Count - 1
                    SNs(i) = SerialNumbers(i).lv
                Next
                Return String.Join(", ", SNs)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Department precedence is article, then main group, then order; project and AcObject take the
    ''' article's, then the order's. Where all candidates are 0, the line keeps its value.
    ''' </summary>
    Public Sub UpdateDepProAcObj()
        'Oppdaterer avd. pro os evt objekt fra vare eller fra kunde om vare ikke har satt
        If Me.Article.Department.ID > 0 Then
            Me.Department.ID = Me.Article.Department.ID
        ElseIf Me.Article.MainGroup.Department.ID > 0 Then
            Me.Department.ID = Me.Article.MainGroup.Department.ID
        ElseIf Me.Order.Department.ID > 0 Then
            Me.Department.ID = Me.Order.Department.ID
        End If

        If Me.Article.Project.ID > 0 Then
            Me.Project.ID = Me.Article.Project.ID
        ElseIf Me.Order.Project.ID > 0 Then
            Me.Project.ID = Me.Order.Project.ID
        End If

        If Me.Article.AcObject.ID > 0 Then
            Me.AcObject.ID = Me.Article.AcObject.ID
        ElseIf Me.Order.AcObject.ID > 0 Then
            Me.AcObject.ID = Me.Order.AcObject.ID
        End If


    End Sub
    ''' <summary>
    ''' Re-reads the article after it has been edited and reapplies its effects. It works like
    ''' SetArticleInternal but skips replacement, blocking, loyalty and weight handling, keeps an
    ''' existing variant, and reloads the price without PriceWanted.
    ''' </summary>
    Public Sub ReloadArticle()
        'Oppdater artikkelinformasjon etter at denne er blitt redigert
        mArticle.Fetch("ArticleID=" & mArticle.ID)
        If mArticle.ArticleGroup2.OrderLineRule.CheckValidity Then
            Dim veag2 As New DRANEVEX.ValidCustomerArticleGroup2
            veag2.Fetch("CustomerID=" & Order.Customer.ID & " and ArticleGroup2ID=" & mArticle.ArticleGroup2.ID)
            If veag2.ID = 0 Then
                Throw New System.ComponentModel.WarningException("Kunden har ikke lov til å kjøpe denne varen!" & vbCrLf & mArticle.ArticleNo & " " & mArticle.Name)
            End If
        End If
        mDescription = mArticle.Name
        UpdateVatInfo()
        If mArticle.DescriptionToInfo Then mInfo = mArticle.Description
        If mArticle.UseSizeColor Then
            If ISNullID(mSizeColor, mSizeColorID) = 0 Then
                Dim scEa As New ChooseSizeColorEventArgs
                scEa.Article = mArticle
                RaiseEvent ChooseSizeColor(Me, scEa)

                mSizeColorID = scEa.SizeColorID
                If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
            End If

            If SizeColor.ID > 0 Then
                mDescription &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
            End If
        Else
            mSizeColorID = 0
            If mSizeColor IsNot Nothing Then mSizeColor.Clear()
        End If
        ' Fixed-coverage articles (no average purchase price, coverage other than 100) derive cost
        ' from the net price. Coverage 0 makes cost equal the price; otherwise, for example, price
        ' 200 at coverage 25 gives cost 150. The same rule recurs in SetAmounts and the amount
        ' setters.
        mCost = mArticle.AveragePurchasePrice
        If Me.Article.AveragePurchasePrice = 0 And Me.Article.Coverage <> 100 Then
            If Me.Article.Coverage = 0 Then
                mCost = NetPrice
            Else
                mCost = NetPrice * (1 - (Me.Article.Coverage / 100))
            End If

        End If

        Me.OrderLineRule.ID = mArticle.ArticleGroup2.OrderLineRule.ID
        If mArticle.MainGroup.Department.ID > 0 Then Me.Department.ID = mArticle.MainGroup.Department.ID
        If mArticle.Department.ID > 0 Then Me.Department.ID = mArticle.Department.ID
        If mArticle.Project.ID > 0 Then Me.Project.ID = mArticle.Project.ID
        If mArticle.AcObject.ID > 0 Then Me.AcObject.ID = mArticle.AcObject.ID
        If mArticle.AskCostPrice AndAlso Not mArticle.StockControl Then
            Dim cEa As New DRANEVEX.CostWantedEventArgs
            cEa.Article = Article
            RaiseEvent CostWanted(Me, cEa)
            mCost = cEa.Price
        End If


        ' Prices are reloaded before the line-type reset and the component refresh, so the
        ' refreshed components are priced from the reloaded amount.
        ReloadPrice(True, False)

        If mLineType = 1 Then mLineType = 0
        If mLineType = 2 Then mLineType = 3
        RefreshSubOrderLines()

        ' Serial numbers are topped up to the absolute count and requested only when the count
        ' differs; surplus entries are kept here. Articles without serial numbers lose all their
        ' entries.
        If mArticle.SerialNumbers > 0 Then

            If SerialNumbers.Count <> Math.Abs(mCount) Then
                Do While SerialNumbers.Count < Math.Abs(mCount)
                    SerialNumbers.AddNew()
                Loop
                RaiseEvent SerialNumbersWanted(Me)
            End If
        Else
            SerialNumbers.MarkItemsDeleted()
        End If

        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)

    End Sub

    ''' <summary>
    ''' Picks the unit price from the article net price or alternative-VAT price, then a
    ''' customer-discount price when non-zero. Offer and alternative prices replace it when cheaper
    ''' than the current price after discount, or when the article's net price is below them.
    ''' ApplyDiscount lets it set the discount from the customer discount (or 0), and AskPrice
    ''' allows the PriceWanted prompt when nothing was found. The price is then written through the
    ''' internal setters, option surcharges are added, and listeners are notified.
    ''' </summary>
    Public Sub ReloadPrice(ApplyDiscount As Boolean, AskPrice As Boolean)
        ' Nothing means no source produced a price; NewPriceType keeps its default unless a source
        ' sets it.
        Dim NewPrice As Decimal? = Nothing
        Dim NewPriceType As OLPriceType
        Dim DiscountChanged As Boolean

        ' The alternative-VAT price is used for VAT-liable customers on lines with VAT when the
        ' order, the line rule or the VAT rule asks for alternative VAT, the posting group defines
        ' it and the article has such a price.
        If Me.Order.Customer.VatTax AndAlso mVatType <> VatType.None AndAlso (Me.Order.AlternativeTax Or Me.OrderLineRule.ReducedVat Or mVatType = VatType.Alternative) AndAlso Me.Article.PostingGroup.AlternativeVatDefined() AndAlso Me.Article.AlternativePrice2 <> 0 Then
            NewPrice = Me.Article.AlternativePrice2
            NewPriceType = OLPriceType.AlternativeVat
        ElseIf Me.Article.NetPrice <> 0 Then
            NewPrice = Me.Article.NetPrice
        End If

        ' The customer discount depends on quantity, which is why SetCount calls back here when
        ' the matching discount changes.
        Dim CustDisc As CustomerDiscount = Me.Order.GetCustomerDiscount(Me.Article, mCount)
        If CustDisc IsNot Nothing Then
            ' A price-type discount derives a price from the chosen article price and
            ' PriceAdjustment in percent; for example, Price1 100 with adjustment -10 gives 90. A
            ' result of 0 is ignored.
            If CustDisc.PriceType > 0 Then
                Dim AdjustedPrice As Decimal
                Select Case CustDisc.PriceType
                    Case CustDiscPriceType.NetPrice
                        AdjustedPrice = Me.Article.NetPrice * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.CostPrice
                        AdjustedPrice = Me.Article.CostPrice * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.AlternativePrice2
                        AdjustedPrice = Me.Article.AlternativePrice2 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.PurchasePrice
                        AdjustedPrice = Me.Article.PurchasePrice * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.SuggestedPrice
                        AdjustedPrice = Me.Article.SuggestedPrice * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.AlternativePrice
                        AdjustedPrice = Me.Article.AlternativePrice * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.AveragePurchasePrice
                        AdjustedPrice = Me.Article.AveragePurchasePrice * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price1
                        AdjustedPrice = Me.Article.Price1 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price2
                        AdjustedPrice = Me.Article.Price2 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price3
                        AdjustedPrice = Me.Article.Price3 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price4
                        AdjustedPrice = Me.Article.Price4 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price5
                        AdjustedPrice = Me.Article.Price5 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price6
                        AdjustedPrice = Me.Article.Price6 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price7
                        AdjustedPrice = Me.Article.Price7 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price8
                        AdjustedPrice = Me.Article.Price8 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price9
                        AdjustedPrice = Me.Article.Price9 * (100 + CustDisc.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price10
                        AdjustedPrice = Me.Article.Price10 * (100 + CustDisc.PriceAdjustment) / 100
                End Select
                If AdjustedPrice <> 0 Then
                    NewPrice = AdjustedPrice
                    NewPriceType = OLPriceType.CustomerDiscount
                End If
            End If
            ' NoDiscount articles get 0 % instead of the customer's discount; with no customer
            ' discount at all, the discount is reset to 0 when ApplyDiscount is set.
            If ApplyDiscount Then
                If Me.Article.NoDiscount Then
                    If SetDiscountInternal(0, OLDiscountType.CustomerDiscount) Then DiscountChanged = True
                ElseIf SetDiscountInternal(CustDisc.Discount, OLDiscountType.CustomerDiscount) Then
                    DiscountChanged = True
                End If
            End If
        ElseIf ApplyDiscount AndAlso SetDiscountInternal(0, OLDiscountType.CustomerDiscount) Then
            DiscountChanged = True
        End If

        'Tilbudspris
        If Me.Article.StartOfferPrice <= Date.Now AndAlso Me.Article.StopOfferPrice >= Date.Now Then
            ' The offer applies inside its start/stop window. DayFlags maps DayOfWeek (Sunday = 0)
            ' to weekday bits: Monday 1 through Saturday 32, and Sunday 64. A LimitOfferPrice of
            ' 0, or one holding only the hours flag, allows every day; otherwise today's bit must
            ' be set, for example 4 on a Wednesday.
            Dim DayFlags() As Integer = {64, 1, 2, 4, 8, 16, 32}
            If Me.Article.LimitOfferPrice = 0 OrElse Me.Article.LimitOfferPrice = LimitOfferPrice.UseFromToHours OrElse (Me.Article.LimitOfferPrice And DayFlags(Date.Today.DayOfWeek)) > 0 Then
                ' When the hours flag is set, the current time of day must also lie between the
                ' start and stop times.
                If (Me.Article.LimitOfferPrice And LimitOfferPrice.UseFromToHours) <> LimitOfferPrice.UseFromToHours OrElse (Me.Article.StartOfferPrice.TimeOfDay <= Now.TimeOfDay AndAlso Me.Article.StopOfferPrice.TimeOfDay >= Now.TimeOfDay) Then
                    ' The offer wins when it is cheaper than the price found so far after the
                    ' line's current discount; for example, 200 at 10 % is 180, so an offer of 170
                    ' wins. The discount is then cleared.
                    If Me.Article.OfferPrice < NewPrice.GetValueOrDefault(0) * (100 - Discount) / 100 OrElse Me.Article.NetPrice < Me.Article.OfferPrice Then
                        NewPrice = Me.Article.OfferPrice
                        NewPriceType = OLPriceType.Offer
                        If SetDiscountInternal(0, OLDiscountType.Unknown) Then DiscountChanged = True
                    End If
                End If
            End If
        End If

        'Alternativ pris
        If Me.Order.UseAlternativePrice OrElse Me.OrderLineRule.UseAlternativePrice Then
            ' Alternative prices apply when the order or the line rule asks for them, follow the
            ' same cheaper-than-discounted rule and also clear the discount. DoNotAskForPrice lets
            ' an alternative price of 0 through.
            If Me.Article.AlternativePrice <> 0 OrElse Me.Article.DoNotAskForPrice Then
                If Me.Article.AlternativePrice < NewPrice.GetValueOrDefault(0) * (100 - Discount) / 100 OrElse Me.Article.NetPrice < Me.Article.AlternativePrice Then
                    NewPrice = Me.Article.AlternativePrice
                    NewPriceType = OLPriceType.Alternative
                    If SetDiscountInternal(0, OLDiscountType.Unknown) Then DiscountChanged = True
                End If
            End If
        End If

        Dim PriceSet As Boolean = False
        ' A line that already has a net price keeps it when no source produced a new one.
        If NewPrice.HasValue OrElse NetPrice = 0 Then
            ' The prompt appears only when nothing (or 0) was found, the article allows asking and
            ' AskPrice is set. The answer may be net or gross, and with UpdateOutPrice a non-zero
            ' result is written back to the article and saved.
            If (Not NewPrice.HasValue OrElse NewPrice.Value = 0) AndAlso Not Me.Article.DoNotAskForPrice AndAlso AskPrice Then
                Dim pwEa As New PriceWantedEventArgs
                pwEa.Article = Me.Article
                RaiseEvent PriceWanted(Me, pwEa)
                If pwEa.ExVat Then
                    PriceSet = SetNetPriceInternal(pwEa.Price, OLPriceType.Manual)
                Else
                    PriceSet = SetPriceInternal(pwEa.Price, OLPriceType.Manual)
                End If
                If NetPrice <> 0 And Me.Article.UpdateOutPrice Then
                    Me.Article.NetPrice = NetPrice
                    Me.Article.Save()
                End If
            ElseIf NewPrice.HasValue Then
                ' Orders that use gross prices get the VAT-inclusive price rounded to two
                ' decimals; other orders keep the net price exactly as found.
                If mParent IsNot Nothing AndAlso mParent.GetUseGrossPrice() Then
                    PriceSet = SetPriceInternal(Decimal.Round(PostingGroup.ToVatPrice(NewPrice.Value, VatPercentage, VatBase, CostPrice), 2), NewPriceType)
                Else
                    PriceSet = SetNetPriceInternal(NewPrice.Value, NewPriceType)
                End If
            End If
        End If

        If PriceSet Then
            'Legg til pristillegg for valgte alternativer
            If Not String.IsNullOrEmpty(mInfo) OrElse Not String.IsNullOrEmpty(mPLInfo) Then
                ' Option surcharges: an article or main-group alternative whose text appears in
                ' Info or PLInfo as "<name> (<change> kr)" adds its PriceChange to the gross
                ' price. Example: an alternative named Extra with change 15 matches the text
                ' "Extra (15 kr)". Each matching alternative adds once per reload, on top of the
                ' freshly set price.
                If Me.Article.Alternatives.Count > 0 OrElse Me.Article.MainGroup.Alternatives.Count > 0 Then
                    For Each alt As ArticleAlternative In Me.Article.Alternatives
                        If alt.PriceChange <> 0 Then
                            If mInfo.Contains(alt.Alternative & " (" & alt.PriceChange & " kr)") OrElse mPLInfo.Contains(alt.Alternative & " (" & alt.PriceChange & " kr)") Then
                                SetPriceInternal(Price + alt.PriceChange, mPriceType)
                            End If
                        End If
                    Next
                    For Each galt As ArticleGroupAlternative In Me.Article.MainGroup.Alternatives
                        If galt.PriceChange <> 0 Then
                            If mInfo.Contains(galt.Alternative & " (" & galt.PriceChange & " kr)") OrElse mPLInfo.Contains(galt.Alternative & " (" & galt.PriceChange & " kr)") Then
                                SetPriceInternal(Price + galt.PriceChange, mPriceType)
                            End If
                        End If
                    Next
                End If
            End If
            OnPropertyChange(String.Empty)
        ElseIf DiscountChanged Then
            If SetAmounts(mParent Is Nothing OrElse Not mParent.GetUseGrossPrice()) Then
                OnPropertyChange(String.Empty)
            Else
                OnPropertyChange("Discount")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the configured search order shared by all lines; an empty configuration leaves the
    ''' previous order in place, which is Nothing until first loaded.
    ''' </summary>
    Public Shared Sub UpdateArticleSearchOrder()
        Dim SearchOrders As New PELLANOR.SmartList(Of OrderLineArticleNoSearchOrder)(True)
        If SearchOrders.Count > 0 Then
            Dim NewSearchOrder(SearchOrders.Count - 1) As OrderLineArticleSearchOrderEnum
            For i As Integer = 0 To SearchOrders.Count - 1
                NewSearchOrder(i) = SearchOrders(i).SearchField
            Next
            mArticleNoSearchOrder = NewSearchOrder
        End If
    End Sub

    ''' <summary>
    ''' Central count change. It rechecks loyalty, reloads the price if the quantity-dependent
    ''' customer discount changed and recomputes totals. It then either splits a kit into separate
    ''' lines and returns, or adjusts serial numbers, adds extra and addition articles for the count
    ''' difference and rescales component counts. Property notifications are suppressed until the
    ''' end.
    ''' </summary>
    Public Sub SetCount(value As Decimal, addExtraAtricle As Boolean)
        If value > 99999999.999 Then Throw New OverflowException("Kan ikke sette høyere antall enn 99 999 999,999")
        ' CountChange drives the extra and addition lines, so going from 2 to 5 adds extras for 3
        ' units and going from 5 to 2 adds them for -3.
        Dim CountChange As Decimal = value - mCount
        ' Math.Sign returns Integers, so Xor works bitwise before the Boolean conversion. 1 Xor -1
        ' is -2 (True) and 1 Xor 1 is 0 (False); 0 Xor 1 is 1, so moving to or from zero also
        ' counts as a sign change.
        Dim SignChanged As Boolean = Math.Sign(value) Xor Math.Sign(mCount)
        ' The discount is looked up for the old count before ChangeProperty, so that crossing a
        ' quantity break can be detected.
        Dim OldCustomerDiscount As CustomerDiscount = mParent.GetCustomerDiscount(Me.Article, mCount)
        If ChangeProperty(mCount, value) Then
            CheckLoyalty()
            SetRaisePropertyChanged(False)
            Dim NewCustomerDiscount As CustomerDiscount = mParent.GetCustomerDiscount(Me.Article, mCount)
            ' Object.Equals compares the two discount objects; a different match means a quantity
            ' break was crossed, so the price is reloaded.
            If Not Object.Equals(OldCustomerDiscount, NewCustomerDiscount) Then ReloadPrice(True, False)
            ' SetAmounts already recalculates combo discounts when the totals change; when they
            ' did not, it is done here, so combos see the new count either way.
            If Not SetAmounts(mParent Is Nothing OrElse Not mParent.GetUseGrossPrice()) Then mParent.RecalculateComboDiscounts(ISNullID(mArticle, mArticleID))

            'Splitt komponentvare i egne linjer
            If mLineType = 1 AndAlso Me.Article.SellAsComponents AndAlso Me.Article.SplitComponent AndAlso Me.Article.Components.Count > 0 Then
                Dim Components As New PELLANOR.SmartList(Of Component)
                ' Nested components that split further are flattened recursively, so only leaf
                ' components become lines.
                MakeComponentList(Components, Me.Article.Components)
                Dim TotalNet As Decimal = NetPrice * value
                Dim TotalGross As Decimal = Price * value
                Dim SumNet As Decimal
                Dim SumGross As Decimal
                Dim NewLines As New List(Of OrderLine)
                Dim ol As OrderLine
                Dim Factor As Decimal
                For i As Integer = 1 To Components.Count - 1
                    ol = mParent.OrderLines.AddNew()
                    ol.ArticleNo = Components(i).Article.ArticleNo
                    ol.Count = Components(i).Count * value
                    SumGross += ol.Amount
                    SumNet += ol.NetAmount
                    NewLines.Add(ol)
                Next
                ' mCount is zeroed so that the Count assignment below is seen as a change from 0
                ' and sets the first component's count from scratch.
                mCount = 0
                ArticleNo = Components(0).Article.ArticleNo
                Count = Components(0).Count * value
                SumGross += Amount
                SumNet += NetAmount

                If mParent IsNot Nothing AndAlso mParent.GetUseGrossPrice() Then
                    If SumGross < TotalGross Then
                        If mParent IsNot Nothing Then mParent.SendGuiNotification(New GuiNotification("Komponentene var billigere for kunden kjøpt separat, så de er lagt inn som om de var kjøpt hver for seg", "Billigere for kunden!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation))
                    Else
                        Factor = TotalGross / SumGross
                        For Each ol In NewLines
                            ol.SetAmountInternal(ol.Amount * Factor, True, False)
                            TotalGross -= ol.Amount
                        Next
                        SetAmountInternal(TotalGross, True, False)
                    End If
                ElseIf SumNet < TotalNet Then
                    If mParent IsNot Nothing Then mParent.SendGuiNotification(New GuiNotification("Komponentene var billigere for kunden kjøpt separat, så de er lagt inn som om de var kjøpt hver for seg", "Billigere for kunden!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation))
                Else
                    Factor = TotalNet / SumNet
                    For Each ol In NewLines
                        ol.SetNetAmountInternal(ol.NetAmount * Factor, True, False)
                        ol.OnPropertyChange(String.Empty)
                        TotalNet -= ol.NetAmount
                    Next
                    SetNetAmountInternal(TotalNet, True, False)
                End If
                SetRaisePropertyChanged(True)
                OnPropertyChange(String.Empty)
                Return
            End If

            'Serienummer
            If Me.Order.OrderType <> OrderType.Webshop AndAlso Me.Article.SerialNumbers > 0 Then
                ' Outside webshop orders, surplus serial entries are trimmed down to the absolute
                ' count: blank ones first, then entries from the end.
                If SerialNumbers.Count > Math.Abs(mCount) Then
                    For i As Integer = mSerialNumbers.Count - 1 To 0 Step -1
                        If SerialNumbers(i).lv = String.Empty Then SerialNumbers.RemoveAt(i)
                    Next
                    If SerialNumbers.Count > Math.Abs(mCount) Then
                        For i As Integer = mSerialNumbers.Count - 1 To Math.Abs(mCount) Step -1
                            SerialNumbers.RemoveAt(i)
                        Next
                    End If
                End If
                ' On a sign change, each serial number's lv setter is run again with its own
                ' current value.
                If SignChanged Then
                    For Each sn As SerialNumber In SerialNumbers
                        sn.lv = sn.lv
                    Next
                End If
                ' Missing entries are added blank and the UI is asked to fill them.
                If SerialNumbers.Count < Math.Abs(mCount) Then
                    Do While SerialNumbers.Count < Math.Abs(mCount)
                        SerialNumbers.AddNew()
                    Loop
                End If
                If SerialNumbers.Count <> 0 Then RaiseEvent SerialNumbersWanted(Me)
            End If

            'Ekstravare
            If mLineType < 2 Then
                ' The extra article is added for top-level lines, for CountChange units.
                ' ExtraArticlePrice may be empty (the extra article's own price is used), a
                ' percentage of this line's net price such as "15%" (200 gives 30), or a fixed
                ' number. Text that does not parse falls back to the extra article's own price.
                If addExtraAtricle AndAlso Me.Article.ExtraArticle.ArticleNo <> String.Empty Then
                    If Me.Article.ExtraArticlePrice <> String.Empty Then
                        If Me.Article.ExtraArticlePrice.Contains("%") Then
                            Dim Percentage As Decimal
                            If Decimal.TryParse(Me.Article.ExtraArticlePrice.Substring(0, Me.Article.ExtraArticlePrice.IndexOf("%")), Percentage) Then
                                mParent.AddOrderLine(Me.Article.ExtraArticle.ArticleNo, CountChange, ISNullID(mEmployee, mEmployeeID), mPrice * Percentage / 100)
                            Else
                                mParent.AddOrderLine(Me.Article.ExtraArticle.ArticleNo, CountChange, ISNullID(mEmployee, mEmployeeID))
                            End If
                        Else
                            Dim ExtraPrice As Decimal
                            If Decimal.TryParse(Me.Article.ExtraArticlePrice, ExtraPrice) Then
                                mParent.AddOrderLine(Me.Article.ExtraArticle.ArticleNo, CountChange, ISNullID(mEmployee, mEmployeeID), ExtraPrice)
                            Else
                                mParent.AddOrderLine(Me.Article.ExtraArticle.ArticleNo, CountChange, ISNullID(mEmployee, mEmployeeID))
                            End If
                        End If
                    Else
                        mParent.AddOrderLine(Me.Article.ExtraArticle.ArticleNo, CountChange, ISNullID(mEmployee, mEmployeeID))
                    End If
                End If
            End If

            'Tilleggsvarer
            If mLineType < 2 AndAlso Me.Article.ArticleAdditions.Count > 0 Then
                ' Additions for top-level lines: each addition offers its candidates, either
                ' single articles or every article of a group, through ChooseArticle. The
                ' candidates' prices are set on the in-memory articles according to PriceType
                ' before they are offered.
                For Each Addition As ArticleAddition In Me.Article.ArticleAdditions
                    Dim AdditionLines As New Dictionary(Of Article, ArticleAdditionLine)
                    Dim Choices As New PELLANOR.SmartList(Of Article)
                    For Each aal As ArticleAdditionLine In Addition.ArticleAdditionLines
                        If aal.Article.ID > 0 Then
                            Select Case aal.PriceType
                                Case ArticleAdditionLine.PriceTypeEnum.Normal
                                    aal.Article.NetPrice = aal.Price
                                Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice, ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                    If aal.Price <> 0 Then aal.Article.NetPrice = aal.Price
                            End Select
                            Choices.Add(aal.Article)
                            ' Maps each offered article instance back to its addition line, so the
                            ' answer can be counted and priced.
                            AdditionLines.Add(aal.Article, aal)
                        Else
                            For Each GroupArticle As Article In New PELLANOR.SmartList(Of Article)("ArticleGroup2Id=" & aal.ArticleGroup2.ID)
                                Select Case aal.PriceType
                                    Case ArticleAdditionLine.PriceTypeEnum.Normal
                                        GroupArticle.NetPrice = aal.Price
                                    Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice, ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                        If aal.Price <> 0 Then GroupArticle.NetPrice = aal.Price
                                End Select
                                Choices.Add(GroupArticle)
                                AdditionLines.Add(GroupArticle, aal)
                            Next
                        End If
                    Next

                    If Choices.Count > 0 Then
                        Dim caEa As New ChooseArticleEventArgs(Choices)
                        caEa.Message = Addition.Info
                        Select Case Addition.AdditionType
                            Case ArticleAddition.AdditionTypeEnum.Normal
                                caEa.SelectionType = ChooseArticleEventArgs.SelectionTypeEnum.Normal
                            Case ArticleAddition.AdditionTypeEnum.Required
                                caEa.SelectionType = ChooseArticleEventArgs.SelectionTypeEnum.Required
                            Case ArticleAddition.AdditionTypeEnum.MultiSelect
                                caEa.SelectionType = ChooseArticleEventArgs.SelectionTypeEnum.Multi
                        End Select
                        RaiseEvent ChooseArticle(Me, caEa)

                        ' Multi selection: each chosen count is multiplied by the addition line's
                        ' Count, and by the article factor when ApplyFactor is set. The result is
                        ' multiplied by CountChange and rounded to one decimal; for example, 2
                        ' chosen with line count 3 and change 1 gives 6. Normal lines are added at
                        ' the addition price. The two main-price types are added at price 0 and
                        ' instead raise this line's net price by the addition price (or the
                        ' article's price when that is 0) times the count.
                        If caEa.SelectedCounts IsNot Nothing Then
                            For Each Selected As KeyValuePair(Of Article, Integer) In caEa.SelectedCounts
                                Dim SelCount As Decimal = Selected.Value
                                If AdditionLines(Selected.Key).Count > 0 Then SelCount *= AdditionLines(Selected.Key).Count
                                If AdditionLines(Selected.Key).ApplyFactor AndAlso Selected.Key.Factor > 0 Then SelCount *= Selected.Key.Factor
                                Dim SelPrice As Decimal? = Nothing
                                Select Case AdditionLines(Selected.Key).PriceType
                                    Case ArticleAdditionLine.PriceTypeEnum.Normal
                                        SelPrice = AdditionLines(Selected.Key).Price
                                    Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice, ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                        SelPrice = 0
                                        If AdditionLines(Selected.Key).Price = 0 Then
                                            SetNetPriceInternal(NetPrice + Selected.Key.NetPrice * SelCount, mPriceType)
                                        Else
                                            SetNetPriceInternal(NetPrice + AdditionLines(Selected.Key).Price * SelCount, mPriceType)
                                        End If
                                End Select
                                SelCount = Decimal.Round(SelCount * CountChange, 1)
                                If SelPrice.HasValue Then
                                    mParent.AddOrderLine(Selected.Key.ArticleNo, SelCount, ISNullID(mEmployee, mEmployeeID), SelPrice)
                                Else
                                    mParent.AddOrderLine(Selected.Key.ArticleNo, SelCount, ISNullID(mEmployee, mEmployeeID))
                                End If
                            Next
                            ' The multi selection is handled, so the single-choice branch is
                            ' skipped for this addition.
                            Continue For
                        End If

                        ' Single choice: the count starts at 1 and is scaled the same way. Here
                        ' SetAsMainArticlePrice replaces this line's net price with the addition
                        ' price instead of adding to it.
                        If caEa.Article IsNot Nothing Then
                            Dim AddCount As Decimal = 1
                            Dim AddPrice As Decimal? = Nothing
                            If AdditionLines(caEa.Article).Count > 0 Then AddCount *= AdditionLines(caEa.Article).Count
                            If AdditionLines(caEa.Article).ApplyFactor AndAlso caEa.Article.Factor > 0 Then AddCount *= caEa.Article.Factor
                            Select Case AdditionLines(caEa.Article).PriceType
                                Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice
                                    AddPrice = 0
                                    If AdditionLines(caEa.Article).Price = 0 Then
                                        SetNetPriceInternal(NetPrice + caEa.Article.NetPrice * AddCount, mPriceType)
                                    Else
                                        SetNetPriceInternal(NetPrice + AdditionLines(caEa.Article).Price * AddCount, mPriceType)
                                    End If
                                Case ArticleAdditionLine.PriceTypeEnum.Normal
                                    AddPrice = AdditionLines(caEa.Article).Price
                                Case ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                    AddPrice = 0
                                    SetNetPriceInternal(AdditionLines(caEa.Article).Price, mPriceType)
                            End Select
                            AddCount = Decimal.Round(AddCount * CountChange, 1)
                            If AddPrice.HasValue Then
                                mParent.AddOrderLine(caEa.Article.ArticleNo, AddCount, ISNullID(mEmployee, mEmployeeID), AddPrice)
                            Else
                                mParent.AddOrderLine(caEa.Article.ArticleNo, AddCount, ISNullID(mEmployee, mEmployeeID))
                            End If
                        End If
                    End If
                Next
            End If

            ' Component counts follow the new count; validation and the suppressed notifications
            ' resume last.
            RefreshSubOrderLinesCount()
            ValidateMe()
            SetRaisePropertyChanged(True)
            OnPropertyChange(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first flattening of a component tree into components; only articles that split and
    ''' have components of their own are expanded.
    ''' </summary>
    Private Function MakeComponentList(components As PELLANOR.SmartList(Of Component), componentsToAdd As PELLANOR.SmartList(Of Component)) As Object
        For Each comp As Component In componentsToAdd
            If comp.Article.SplitComponent AndAlso comp.Article.Components.Count > 0 Then
                MakeComponentList(components, comp.Article.Components)
            Else
                components.Add(comp)
            End If
        Next
    End Function

    ''' <summary>
    ''' Refreshes the VAT type (from the order's VAT rule for the article), base and percentage, and
    ''' returns True when any of them changed. The percentage carries VAT only when the order is not
    ''' tax exempt, the customer is VAT liable and the type is not None. The alternative rate is
    ''' chosen when the order, the line rule or the VAT type asks for it.
    ''' </summary>
    Private Function UpdateVatInfo() As Boolean
        Dim ChVatInfo As Boolean = False
        ChVatInfo = ChangeProperty(mVatType, Me.Order.GetVatRule(Article).VatType)
        If ChangeProperty(mVatBase, Me.Article.VatBase) Then ChVatInfo = True
        If ChangeProperty(mVatPercentage, Me.Article.PostingGroup.GetPercentage(Not Me.Order.TaxExemption AndAlso
                                                                                Me.Order.Customer.VatTax AndAlso
                                                                                Not mVatType = VatType.None,
                                                                                Me.Order.AlternativeTax OrElse
                                                                                Me.OrderLineRule.ReducedVat OrElse
                                                                                mVatType = VatType.Alternative)) Then ChVatInfo = True
        Return ChVatInfo

    End Function

    ''' <summary>
    ''' Rederives the gross unit price from the net price, rounding to two decimals only for orders
    ''' that use gross prices.
    ''' </summary>
    Private Sub UpdateGrossPrice()
        If mParent Is Nothing OrElse Not mParent.GetUseGrossPrice() Then
            SetPriceInternal(PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice), mPriceType)
        Else
            SetPriceInternal(Decimal.Round(PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice), 2), mPriceType)
        End If
    End Sub


    ''' <summary>
    ''' Re-applies the authoritative price after a VAT change: the net price for net-priced orders,
    ''' so gross is recomputed, and the gross price for gross-priced orders, so net is recomputed.
    ''' The internal setters combine with Or, so the second field updates even though the first is
    ''' unchanged.
    ''' </summary>
    Private Sub UpdatePrice()
        If mParent Is Nothing OrElse Not mParent.GetUseGrossPrice() Then
            SetNetPriceInternal(NetPrice, mPriceType)
        Else
            SetPriceInternal(Price, mPriceType)
        End If
    End Sub

    ''' <summary>
    ''' VAT is refreshed only on unprotected lines of type below 2, on normal orders or on credit
    ''' orders not yet invoiced. When VAT changed, articles without a net price keep their current
    ''' price, re-split with the new VAT, while others reload prices without touching the discount
    ''' or prompting; component lines then receive the same VAT.
    ''' </summary>
    Private Function SetVatPercentageInternal() As Boolean
        If LineType < 2 AndAlso Not [Protected] Then
            If Me.Order.OrderType = OrderType.Normal OrElse (Me.Order.OrderType = OrderType.Credit AndAlso Me.Order.InvoiceNo = 0) Then
                If UpdateVatInfo() Then
                    If Me.Article.NetPrice = 0 Then
                        UpdatePrice()
                    Else
                        ReloadPrice(False, False)
                    End If
                    UpdateSubOrderLines(UpdateSubOrderLinesEnum.Vat)
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Double-checked lock: the outer test keeps the common path cheap, and the inner test stops
    ''' two threads from both recalculating. The flag is cleared only after the work is done.
    ''' </summary>
    Private Sub CheckVatShouldUpdate()
        If mVatShouldUpdate Then
            SyncLock mVatLock
                If mVatShouldUpdate Then
                    SetVatPercentageInternal()
                    mVatShouldUpdate = False
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Public entry point that reapplies VAT from the article and notifies listeners only when
    ''' something changed.
    ''' </summary>
    Public Sub SetVatPercentage()
        'Overrir alternative mvakoder dersom det er endret på artikkel
        If SetVatPercentageInternal() Then
            OnPropertyChange(String.Empty)
        End If

    End Sub


    ''' <summary>
    ''' A sort order change marks the line changed without raising a property notification.
    ''' </summary>
    Public Sub SetSortOrder(value As Integer)
        If Not mSortOrder = value Then mSortOrder = value : SetIsChanged(True) : SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
    End Sub

    ''' <summary>
    ''' Reloads prices, with customer discount handling, only for articles that have an alternative
    ''' price.
    ''' </summary>
    Public Sub AlternativePriceChange()
        If Me.Article.AlternativePrice <> 0 Then ReloadPrice(True, False)
    End Sub

    ''' <summary>
    ''' Sets the discount and recomputes totals; NoDiscount articles ignore it. When the totals did
    ''' not change, combo discounts are recalculated directly.
    ''' </summary>
    Public Sub SetDiscount(value As Decimal, dt As OLDiscountType)
        If Me.Article.NoDiscount Then Exit Sub

        Dim OldDisc = mDiscount
        Dim OldGrossAmount = mGrossAmount
        If SetDiscountInternal(value, dt) Then
            'Hvis en rabatt blir satt her når nettprisen allerede eksisterer. Sett den etter kombo-rabatter. Hvis ikke, sett med en gang
            If Not SetAmounts(mParent Is Nothing OrElse Not mParent.GetUseGrossPrice()) Then mParent.RecalculateComboDiscounts(ISNullID(mArticle, mArticleID))

            ' Only manual discount changes are logged, with the gross amount difference as the
            ' value; logging errors are swallowed.
            If dt = OLDiscountType.Manual Then
                Try
                    Log.WriteLog(LogTypeEnum.DiscountChanged, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldDisc.ToString("0.#") & " -> " & mDiscount.ToString("0.#") & vbCrLf & String.Format("{0}x{1} {2} a {3}", Count, ArticleNo, Description, Price), mGrossAmount - OldGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)

                Catch ex As Exception
                End Try
            End If
            OnPropertyChange(String.Empty)
        End If
    End Sub


    ''' <summary>
    ''' Stores the discount and its origin; the origin type is updated only when the value actually
    ''' changes.
    ''' </summary>
    Private Function SetDiscountInternal(value As Decimal, dt As OLDiscountType) As Boolean
        If ChangeProperty(mDiscount, value) Then
            mDiscountType = dt
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Public net amount setter: the change counts as manual for line types 0 and 1, and increases
    ''' and decreases are logged only for type 0 lines.
    ''' </summary>
    Public Sub SetNetAmount(value As System.Decimal, updateDiscount As Boolean)
        Dim OldGrossAmount = mGrossAmount
        If SetNetAmountInternal(value, updateDiscount, mLineType <= 1) Then
            If mLineType = 0 Then
                If mGrossAmount < OldGrossAmount Then
                    Try
                        Log.WriteLog(LogTypeEnum.AmountReduced, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), OldGrossAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                ElseIf mGrossAmount > OldGrossAmount Then

                    Try
                        Log.WriteLog(LogTypeEnum.AmountIncreased, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), mGrossAmount - OldGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                End If
            End If
            OnPropertyChange(String.Empty)

        End If
    End Sub

    ''' <summary>
    ''' Sets the net amount (rounded half away from zero to two decimals) and derives the gross
    ''' amount from it. With updateDiscount and a net price, the discount is solved so that net
    ''' price, count and discount reproduce the amount; otherwise the net price is solved with the
    ''' discount kept. Example: net amount 270, count 3, discount 10 give net price 270 / 0.9 / 3 =
    ''' 100. Nothing changes at 100 % discount or zero count.
    ''' </summary>
    Private Function SetNetAmountInternal(value As System.Decimal, updateDiscount As Boolean, manual As Boolean) As Boolean
        If Not (Discount = 100 OrElse mCount = 0) Then
            If ChangeProperty(mNetAmount, Decimal.Round(value, 2, MidpointRounding.AwayFromZero)) Then

                mGrossAmount = Decimal.Round(PostingGroup.ToVatPrice(NetAmount, VatPercentage, VatBase, Cost), 2, MidpointRounding.AwayFromZero)

                'Finn rabatt (i %) ut fra etterspurt beløp og set denne og nettbeløp på nytt. Dette er for å være sikker på at en avrunding ikke
                'gir en liten differanse
                If updateDiscount AndAlso mPrice <> 0 Then
                    Dim tmpDisc As Decimal = 100 - ((mNetAmount * 100 / mCount) / mPrice)

                    ' A solved discount outside ±999 999 999.99, for example from a tiny net
                    ' price, is not used; the net price is solved from the current discount
                    ' instead.
                    If CDbl(tmpDisc) > 999999999.99 OrElse CDbl(tmpDisc) < -999999999.99 Then
                        mPrice = mNetAmount / (1 - (mDiscount / 100)) / mCount
                        If manual Then
                            mPriceType = OLPriceType.Manual
                        Else
                            mPriceType = OLPriceType.Unknown
                        End If
                    Else
                        If manual Then
                            SetDiscountInternal(tmpDisc, OLDiscountType.Manual)
                        Else
                            SetDiscountInternal(tmpDisc, OLDiscountType.Unknown)
                        End If
                    End If

                Else
                    mPrice = mNetAmount / (1 - (Discount / 100)) / mCount
                    If manual Then
                        mPriceType = OLPriceType.Manual
                    Else
                        mPriceType = OLPriceType.Unknown
                    End If
                End If

                ' The gross unit price follows the net price, the fixed-coverage cost is
                ' refreshed, and component lines are re-spread before returning.
                mGrossPrice = PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice)
                If Me.Article.AveragePurchasePrice = 0 And Me.Article.Coverage <> 100 Then
                    If Me.Article.Coverage = 0 Then
                        mCost = NetPrice
                    Else
                        mCost = NetPrice * (1 - (Me.Article.Coverage / 100))
                    End If

                End If

                UpdateSubOrderLinesPrices()
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Origin of the current price; GetDiscountType below returns the origin of the discount, and
    ''' both are stored with the row.
    ''' </summary>
    Public Function GetPriceType() As OLPriceType
        Return mPriceType
    End Function

    Public Function GetDiscountType() As OLDiscountType
        Return mDiscountType
    End Function

    ''' <summary>
    ''' Gross counterpart of SetNetAmountInternal: it rounds the gross amount, derives net from it
    ''' and reconciles the discount or net price the same way. Unlike the net version, it skips 100
    ''' % discount lines only when updateDiscount is False, so a new gross amount can replace a full
    ''' discount.
    ''' </summary>
    Private Function SetAmountInternal(value As Decimal, updateDiscount As Boolean, manual As Boolean) As Boolean

        If Not mCount = 0 Then
            If Not (Discount = 100 AndAlso Not updateDiscount) Then
                If ChangeProperty(mGrossAmount, Decimal.Round(value, 2, MidpointRounding.AwayFromZero)) Then
                    mNetAmount = Decimal.Round(DRANEVEX.PostingGroup.ToNetPrice(Amount, VatPercentage, VatBase, Cost), 2, MidpointRounding.AwayFromZero)
                    'Finn rabatt (i %) ut fra etterspurt beløp og set denne og nettbeløp på nytt. Dette er for å være sikker på at en avrunding ikke
                    'gir en liten differanse
                    If updateDiscount AndAlso mPrice <> 0 Then
                        Dim tmpDisc As Decimal = 100 - ((mNetAmount * 100 / mCount) / mPrice)

                        If CDbl(tmpDisc) > 999999999.99 OrElse CDbl(tmpDisc) < -999999999.99 Then
                            mPrice = mNetAmount / (1 - (mDiscount / 100)) / mCount
                            If manual Then
                                mPriceType = OLPriceType.Manual
                            Else
                                mPriceType = OLPriceType.Unknown
                            End If
                        Else
                            If manual Then
                                SetDiscountInternal(tmpDisc, OLDiscountType.Manual)
                            Else
                                SetDiscountInternal(tmpDisc, OLDiscountType.Unknown)
                            End If
                        End If

                    Else
                        mPrice = NetAmount / (1 - (Discount / 100)) / mCount
                        If manual Then
                            mPriceType = OLPriceType.Manual
                        Else
                            mPriceType = OLPriceType.Unknown
                        End If
                    End If

                    mGrossPrice = PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice)
                    If Me.Article.AveragePurchasePrice = 0 And Me.Article.Coverage <> 100 Then
                        If Me.Article.Coverage = 0 Then
                            mCost = NetPrice
                        Else
                            mCost = NetPrice * (1 - (Me.Article.Coverage / 100))
                        End If
                    End If
                    UpdateSubOrderLinesPrices()
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Public gross amount setter; the change always counts as manual, and increases and decreases
    ''' are logged for type 0 lines.
    ''' </summary>
    Public Sub SetAmount(value As System.Decimal, updateDiscount As Boolean)
        Dim OldGrossAmount = mGrossAmount
        If SetAmountInternal(value, updateDiscount, True) Then
            If mLineType = 0 Then
                If mGrossAmount < OldGrossAmount Then
                    Try
                        Log.WriteLog(LogTypeEnum.AmountReduced, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), OldGrossAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)


                    Catch ex As Exception
                    End Try
                ElseIf mGrossAmount > OldGrossAmount Then

                    Try
                        Log.WriteLog(LogTypeEnum.AmountIncreased, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), mGrossAmount - OldGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
                    Catch ex As Exception
                    End Try

                End If
            End If
            OnPropertyChange(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Sets the gross unit price and derives the net price from it. Or, not OrElse, makes both
    ''' ChangeProperty calls run, so the net price follows even when the gross value is unchanged;
    ''' totals are then recomputed gross-first.
    ''' </summary>
    Private Function SetPriceInternal(value As System.Decimal, pt As OLPriceType) As Boolean
        If ChangeProperty(mGrossPrice, value) Or ChangeProperty(mPrice, PostingGroup.ToNetPrice(Price, VatPercentage, VatBase, CostPrice)) Then
            SetAmounts(False)
            mPriceType = pt
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gross price with an origin type; manual changes are logged by direction, with the gross
    ''' amount difference as the value.
    ''' </summary>
    Public Sub SetPrice(value As System.Decimal, pt As OLPriceType)
        Dim OldGrossPrice = mGrossPrice
        Dim OldGrossAmount = mGrossAmount
        If SetPriceInternal(value, pt) Then

            If pt = OLPriceType.Manual Then
                If mGrossPrice < OldGrossPrice Then
                    Try
                        Log.WriteLog(LogTypeEnum.PriceReduced, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), OldGrossAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)


                    Catch ex As Exception
                    End Try
                ElseIf mGrossPrice > OldGrossPrice Then

                    Try
                        Log.WriteLog(LogTypeEnum.PriceIncreased, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), mGrossAmount - OldGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                End If

            End If
            OnPropertyChange(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Sets the gross price while keeping the current price type, without logging.
    ''' </summary>
    Public Sub SetPrice(value As System.Decimal)
        If SetPriceInternal(value, mPriceType) Then OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Net counterpart of SetPriceInternal: it sets the net price, derives the gross price and
    ''' recomputes totals net-first.
    ''' </summary>
    Private Function SetNetPriceInternal(value As System.Decimal, pt As OLPriceType) As Boolean

        If ChangeProperty(mPrice, value) Or ChangeProperty(mGrossPrice, PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice)) Then
            SetAmounts(True)
            mPriceType = pt
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Net price with an origin type; manual changes are logged by the direction of the resulting
    ''' gross price.
    ''' </summary>
    Public Sub SetNetPrice(value As System.Decimal, pt As OLPriceType)
        Dim OldGrossPrice = mGrossPrice
        Dim OldGrossAmount = mGrossAmount
        If SetNetPriceInternal(value, pt) Then
            If pt = OLPriceType.Manual Then
                If mGrossPrice < OldGrossPrice Then
                    Try
                        Log.WriteLog(LogTypeEnum.PriceReduced, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), OldGrossAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)


                    Catch ex As Exception
                    End Try
                ElseIf mGrossPrice > OldGrossPrice Then

                    Try
                        Log.WriteLog(LogTypeEnum.PriceIncreased, My.Computer.Name, My.User.Name, mID, Me.Employee.ID, Me.Employee.Name, Me.Order.Customer.ID, Me.Order.Customer.CustomerNo, OldGrossPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), mGrossAmount - OldGrossAmount, SelviFenGroup.GetCurrentDtg(Me.Order.Employee).ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                End If
            End If

            OnPropertyChange(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes both totals from unit price, count and discount. With FromNet, net = net price *
    ''' count * (1 - discount/100), rounded half away from zero, and gross comes from net through
    ''' the posting group; otherwise the same formula runs on the gross price and net is derived.
    ''' Example: 100 * 3 * 0.9 = 270.00. On any change it refreshes the fixed-coverage cost,
    ''' re-spreads component prices and has the order recalculate combo discounts, so mParent must
    ''' be set.
    ''' </summary>
    Private Function SetAmounts(FromNet As Boolean) As Boolean
        With Me
            Dim Chg As Boolean = False
            If FromNet Then
                If ChangeProperty(mNetAmount, Decimal.Round(NetPrice * mCount * (1 - Discount / 100), 2, MidpointRounding.AwayFromZero)) Then Chg = True
                If ChangeProperty(mGrossAmount, Decimal.Round(PostingGroup.ToVatPrice(NetAmount, .VatPercentage, .VatBase, Cost), 2, MidpointRounding.AwayFromZero)) Then Chg = True

            Else
                If ChangeProperty(mGrossAmount, Decimal.Round(Price * mCount * (1 - Discount / 100), 2, MidpointRounding.AwayFromZero)) Then Chg = True
                If ChangeProperty(mNetAmount, Decimal.Round(PostingGroup.ToNetPrice(Amount, .VatPercentage, .VatBase, Cost), 2, MidpointRounding.AwayFromZero)) Then Chg = True
            End If
            If Chg Then
                If Me.Article.AveragePurchasePrice = 0 And Me.Article.Coverage <> 100 Then
                    If Me.Article.Coverage = 0 Then
                        mCost = NetPrice
                    Else
                        mCost = NetPrice * (1 - (Me.Article.Coverage / 100))
                    End If
                End If
                UpdateSubOrderLinesPrices()
                'Oppdater evt. komboer på ordren
                mParent.RecalculateComboDiscounts(ISNullID(mArticle, mArticleID))
                Return True
            End If
        End With

        Return False
    End Function

    ''' <summary>
    ''' Selects which inherited setting UpdateSubOrderLines copies to component lines; All copies
    ''' every one.
    ''' </summary>
    Public Enum UpdateSubOrderLinesEnum
        All
        Employee
        Project
        Department
        Location
        Parent
        AcObject
        Vat
    End Enum

    ''' <summary>
    ''' Copies the chosen settings from this line to each component line. VAT is written directly
    ''' into the component's fields, its totals are recomputed net-first, and the copy recurses into
    ''' its own components.
    ''' </summary>
    Public Sub UpdateSubOrderLines(UpdateType As UpdateSubOrderLinesEnum)
        For Each sol As DRANEVEX.OrderLine In SubOrderLines
            If UpdateType = UpdateSubOrderLinesEnum.Employee OrElse UpdateType = UpdateSubOrderLinesEnum.All Then sol.Employee.ID = ISNullID(mEmployee, mEmployeeID)
            If UpdateType = UpdateSubOrderLinesEnum.Location OrElse UpdateType = UpdateSubOrderLinesEnum.All Then sol.Location.ID = ISNullID(mLocation, mLocationID)
            If UpdateType = UpdateSubOrderLinesEnum.Project OrElse UpdateType = UpdateSubOrderLinesEnum.All Then sol.Project.ID = ISNullID(mProject, mProjectID)
            If UpdateType = UpdateSubOrderLinesEnum.Department OrElse UpdateType = UpdateSubOrderLinesEnum.All Then sol.Department.ID = ISNullID(mDepartment, mDepartmentID)
            If UpdateType = UpdateSubOrderLinesEnum.Parent OrElse UpdateType = UpdateSubOrderLinesEnum.All Then sol.SetParent(mParent)
            If UpdateType = UpdateSubOrderLinesEnum.AcObject OrElse UpdateType = UpdateSubOrderLinesEnum.All Then sol.AcObject.ID = ISNullID(Me.AcObject, mAcObjectID)
            If UpdateType = UpdateSubOrderLinesEnum.Vat OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                sol.ChangeProperty(sol.mVatPercentage, VatPercentage)
                sol.ChangeProperty(sol.mVatBase, VatBase)
                sol.SetAmounts(True)
                sol.UpdateSubOrderLines(UpdateSubOrderLinesEnum.Vat)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Spreads this line's net amount over its component lines, for types 1 and 2 only. Each
    ''' component first takes this line's discount, and the weights are their gross amounts, falling
    ''' back to costs, then counts, then only positive counts (for counts that cancel out). Example:
    ''' components at 300 and 100 with net amount 200 get 150 and 50. RoundWithReminder carries the
    ''' rounding so the parts add up.
    ''' </summary>
    Public Sub UpdateSubOrderLinesPrices()
        If (mLineType = 1 OrElse mLineType = 2) Then
            If NetAmount = 0 Then
                For Each sol As DRANEVEX.OrderLine In SubOrderLines
                    sol.SetNetAmount(0, False)
                Next
            Else
                Dim TotalSubOrders As Decimal = 0
                For Each SubOrder As DRANEVEX.OrderLine In SubOrderLines
                    SubOrder.SetDiscount(Discount, OLDiscountType.Unknown)
                    TotalSubOrders += SubOrder.Amount
                Next
                If TotalSubOrders = 0 Then
                    For Each SubOrder As DRANEVEX.OrderLine In SubOrderLines
                        TotalSubOrders += SubOrder.Cost
                    Next
                    If TotalSubOrders = 0 Then
                        For Each sol As OrderLine In SubOrderLines
                            TotalSubOrders += sol.Count
                        Next
                        If TotalSubOrders = 0 Then
                            For Each SubOrder As OrderLine In SubOrderLines
                                If SubOrder.Count > 0 Then
                                    TotalSubOrders += SubOrder.Count
                                End If
                            Next
                            Dim SubSum As Decimal = 0

                            For Each SubOrder As OrderLine In SubOrderLines
                                If SubOrder.Count > 0 Then
                                    SubOrder.SetNetAmount(RoundWithReminder((SubOrder.Count * NetAmount) / TotalSubOrders, SubSum, 2), False)
                                End If
                            Next
                        Else
                            Dim SubSum As Decimal = 0

                            For Each SubOrder As OrderLine In SubOrderLines
                                SubOrder.SetNetAmount(RoundWithReminder((SubOrder.Count * NetAmount) / TotalSubOrders, SubSum, 2), False)
                            Next

                        End If
                    Else
                        Dim SubSum As Decimal = 0

                        For Each SubOrder As OrderLine In SubOrderLines
                            SubOrder.SetNetAmount(RoundWithReminder((SubOrder.Cost * NetAmount) / TotalSubOrders, SubSum, 2), False)
                        Next
                    End If

                Else
                    Dim SubSum As Decimal = 0
                    For Each SubOrder As DRANEVEX.OrderLine In SubOrderLines
                        SubOrder.SetNetAmount(RoundWithReminder((SubOrder.Amount * NetAmount) / TotalSubOrders, SubSum, 2), False)
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rounds value plus the carried remainder and returns the new remainder by reference. Example:
    ''' splitting 100 three ways, 33.333... becomes 33.33 (carry 0.0033), then 33.34 (carry
    ''' -0.0033), then 33.33, totalling 100.00. Decimal.Round uses banker's rounding for exact
    ''' midpoints.
    ''' </summary>
    Private Function RoundWithReminder(value As Decimal, ByRef reminder As Decimal, decimals As Integer) As Decimal
        Dim ret As Object = Decimal.Round(value + reminder, decimals)
        reminder = value + reminder - ret
        Return CDec(ret)
    End Function

    ''' <summary>
    ''' Rebuilds component lines from the article's components: existing ones are marked deleted,
    ''' the line type is promoted (0 to 1, 3 to 2), and the unit cost becomes the summed component
    ''' cost per unit. Example: components 2 x 30 and 1 x 40 at count 2 cost 120 and 80, so the unit
    ''' cost is 200 / 2 = 100. Type 1 lines of splitting articles get no component lines, because
    ''' SetCount splits them instead.
    ''' </summary>
    Public Sub RefreshSubOrderLines()
        SubOrderLines.MarkItemsDeleted()
        With Me
            'Setter evt. komponentlinjer
            If .Article.SellAsComponents Then
                Dim tmpComponents As New PELLANOR.SmartList(Of DRANEVEX.Component)(.Article)
                If tmpComponents.Count > 0 Then
                    If mLineType = 0 Then
                        mLineType = 1
                    ElseIf mLineType = 3 Then
                        mLineType = 2
                    End If
                    mCost = 0
                    If Not (LineType = 1 AndAlso Me.Article.SplitComponent) Then
                        For Each Comp As DRANEVEX.Component In tmpComponents
                            ' Each component becomes a type 3 line on the same order, with serial
                            ' number and size/colour prompts routed to the order's handlers.
                            Dim sol As New OrderLine(Me.Order)
                            AddHandler sol.SerialNumbersWanted, AddressOf Me.Order.OnSerialNumbersWanted
                            AddHandler sol.ChooseSizeColor, AddressOf Me.Order.OnChooseSizeColor
                            sol.LineType = 3
                            sol.SetArticle(Comp.Article.ID, 0)
                            sol.Count = (Comp.Count * mCount)
                            mCost += sol.Cost
                            SubOrderLines.Add(sol)
                        Next
                        If Not mCount = 0 Then mCost = mCost / mCount

                        UpdateSubOrderLinesPrices()
                        UpdateSubOrderLines(UpdateSubOrderLinesEnum.All)
                    End If

                End If
            End If
        End With
    End Sub


    ''' <summary>
    ''' Updates component counts in place when the component set still matches the lines one to one
    ''' by article, and otherwise rebuilds them. Matched components are removed from the working
    ''' list, so duplicate articles pair off individually. The unit cost is recomputed as in
    ''' RefreshSubOrderLines.
    ''' </summary>
    Public Sub RefreshSubOrderLinesCount()
        'Setter evt. komponentlinjer
        If Me.Article.SellAsComponents Then
            Dim tmpComponents As New PELLANOR.SmartList(Of DRANEVEX.Component)(Me.Article)
            If tmpComponents.Count > 0 AndAlso tmpComponents.Count = SubOrderLines.Count Then
                mCost = 0
                For Each sol As DRANEVEX.OrderLine In SubOrderLines
                    Dim Cp As DRANEVEX.Component = FindComponent(tmpComponents, sol.Article)
                    If Cp Is Nothing Then
                        RefreshSubOrderLines()
                        Exit Sub
                    Else
                        sol.Count = mCount * Cp.Count
                        mCost += sol.Cost
                        tmpComponents.Remove(Cp)
                    End If

                Next
                If Not mCount = 0 Then mCost = mCost / mCount

                UpdateSubOrderLinesPrices()
            Else
                'Totalt nytt komponentsett
                RefreshSubOrderLines()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first component whose article ID matches, or Nothing.
    ''' </summary>
    Private Function FindComponent(Components As PELLANOR.SmartList(Of DRANEVEX.Component), Article As DRANEVEX.Article) As DRANEVEX.Component
        For Each Component As DRANEVEX.Component In Components
            If Component.Article.ID = Article.ID Then Return Component
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes the child serial numbers and component lines first, then the row. A foreign key
    ''' violation (SQL Server error 547) becomes a warning naming the referencing table, and other
    ''' SQL errors propagate. Verification, loyalty verification and the shared event follow, and
    ''' failures in the last two are ignored.
    ''' </summary>
    Protected Overrides Sub DeleteMe()

        'Slett eventuelle serienr og komponentlister
        SerialNumbers.MarkItemsDeleted()
        SubOrderLines.MarkItemsDeleted()
        SerialNumbers.AcceptChanges()
        SubOrderLines.AcceptChanges()


        ' Uses the base class's connection, which Finally closes whatever the outcome.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderLineID", mID)
        SqlCmd.CommandText = "Delete from OrderLines where OrderLineID=@OrderLineID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            If ex.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

        ObjectVerification.Delete(ObjectVerification.ObjectType.OrderLine, mID, mRowVersion)
        Try
            LoyaltyVerify() 'Assume loyaltycard gets verified
        Catch ex As Exception
        End Try

        Try
            RaiseEvent SharedDelete(Me, New PELLANOR.DeletedEventArgs)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Loads an order's top-level lines (type below 2 or none) in sort order, using the reader
    ''' constructor so each row is read once without a fetch per line.
    ''' </summary>
    Public Shared Function GetList(parent As PELLANOR.ObjectBase) As List(Of DRANEVEX.OrderLine)
        Dim Ret As New List(Of OrderLine)
        Using SqlC As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim SqlCmd As New SqlCommand(BaseSQL & " where OrderID=" & parent.ID & " and (LineType<2 or linetype is null) Order by SortOrder asc, OrderLineID asc", SqlC)
            SqlC.Open()
            Dim SqlR As SqlDataReader = SqlCmd.ExecuteReader
            While SqlR.Read
                Ret.Add(New OrderLine(parent, SqlR))
            End While
            SqlR.Close()
            SqlC.Close()
        End Using
        Return Ret
    End Function

    ''' <summary>
    ''' Loads lines matching a raw SQL filter, appending an order by only if the filter lacks one.
    ''' For results above DbStatistics' threshold for orders, lookup caches are prefilled so
    ''' per-line lookups hit memory, and each line gets its article and rule resolved.
    ''' </summary>
    Public Shared Function GetList(Filter As String) As List(Of OrderLine)

        Dim Ret As New List(Of OrderLine)
        Using SqlC As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim SQLstr As String = BaseSQL
            If Filter <> "" Then SQLstr &= " where " & Filter
            Try
                'Filteret kan allerede inneholde "order by"
                If Not SQLstr.ToLower.Contains("order by") Then
                    SQLstr &= " Order by SortOrder asc, OrderLineID asc"
                End If

                Dim SqlCmd As New SqlCommand(SQLstr, SqlC)
                SqlC.Open()
                Dim SqlR As SqlDataReader = SqlCmd.ExecuteReader
                While SqlR.Read
                    Dim OrderLine As New OrderLine(Nothing, SqlR)
                    Ret.Add(OrderLine)

                End While
                SqlR.Close()
                ' Below the threshold, lines resolve their lookups lazily when first used.
                If Ret.Count > DbStatistics.GetThreshold(GetType(Order), 2400) Then
                    PELLANOR.Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                    PELLANOR.Cache(Of Vat).FillCache(New SmartList(Of Vat)(True))
                    PELLANOR.Cache(Of Article).FillCache(New SmartList(Of Article)("status=status and ArticleId in (Select ArticleId from OrderLines where " & Filter & ")"))
                    PELLANOR.Cache(Of DRANEVEX.OrderLineRule).FillCache(New SmartList(Of OrderLineRule)(True))

                    For Each ol As OrderLine In Ret
                        ' References are resolved inside the try block because the Finally block
                        ' clears every cache on every path.
                        ol.mArticle = New Article(PELLANOR.Cache(Of Article).GetID(ol.mArticleID))
                        If ol.mOrderLineRuleID > 0 Then
                            ol.mOrderLineRule = New OrderLineRule(PELLANOR.Cache(Of OrderLineRule).GetID(ol.mOrderLineRuleID))
                            AddHandler ol.mOrderLineRule.IdChanged, AddressOf ol.OrderLineRuleIdChanged
                        End If
                    Next
                End If

                SqlC.Close()
            Catch ex As Exception
                Throw
            Finally
                PELLANOR.Cache(Of PostingGroup).ClearCache()
                PELLANOR.Cache(Of Vat).ClearCache()
                PELLANOR.Cache(Of DRANEVEX.OrderLineRule).ClearCache()
                PELLANOR.Cache(Of DRANEVEX.Article).ClearCache()
            End Try
        End Using
        Return Ret
    End Function

    ''' <summary>
    ''' ID of the owning order as stored, without loading the order.
    ''' </summary>
    Public Function GetOrderId() As Integer
        Return mParentID
    End Function

    ''' <summary>
    ''' Reads a row by column ordinal in BaseSQL order. NULL values become 0, an empty string, the
    ''' SalesAmount VAT base or a fixed fallback date, and the stored protected flag goes through
    ''' SetProtected.
    ''' </summary>
    Protected Sub FillFromReader(SqlReader As SqlDataReader)
        mID = SqlReader(0)
        mParentID = PELLANOR.ObjectBase.IsNull(SqlReader(1), 0)
        mArticleID = PELLANOR.ObjectBase.IsNull(SqlReader(2), 0)
        mDescription = PELLANOR.ObjectBase.IsNull(SqlReader(3), String.Empty)
        mCount = PELLANOR.ObjectBase.IsNull(SqlReader(4), 0)
        mPrice = PELLANOR.ObjectBase.IsNull(SqlReader(5), 0)
        mDiscount = PELLANOR.ObjectBase.IsNull(SqlReader(6), 0)
        mCost = PELLANOR.ObjectBase.IsNull(SqlReader(7), 0)
        mInfo = PELLANOR.ObjectBase.IsNull(SqlReader(8), String.Empty)
        mEmployeeID = PELLANOR.ObjectBase.IsNull(SqlReader(9), 0)
        mLineType = PELLANOR.ObjectBase.IsNull(SqlReader(10), 0)
        mPickingListCount = PELLANOR.ObjectBase.IsNull(SqlReader(11), 0)
        mOrderLineRuleID = PELLANOR.ObjectBase.IsNull(SqlReader(12), 0)
        mMainOrderLineID = PELLANOR.ObjectBase.IsNull(SqlReader(13), 0)
        mRowVersion = SqlReader(14)
        mLocationID = PELLANOR.ObjectBase.IsNull(SqlReader(15), 0)
        mProjectID = PELLANOR.ObjectBase.IsNull(SqlReader(16), 0)
        mDepartmentID = PELLANOR.ObjectBase.IsNull(SqlReader(17), 0)
        mSizeColorID = PELLANOR.ObjectBase.IsNull(SqlReader(18), 0)
        mVatPercentage = PELLANOR.ObjectBase.IsNull(SqlReader(19), 0)
        mVatBase = PELLANOR.ObjectBase.IsNull(SqlReader(20), DRANEVEX.VatBase.SalesAmount)
        mOrderLineDate = PELLANOR.ObjectBase.IsNull(SqlReader(21), #6/1/2005#)
        mPLInfo = PELLANOR.ObjectBase.IsNull(SqlReader(22), String.Empty)
        mAcObjectID = PELLANOR.ObjectBase.IsNull(SqlReader(23), 0)
        SetProtected(PELLANOR.ObjectBase.IsNull(SqlReader(24), False))
        mSortOrder = PELLANOR.ObjectBase.IsNull(SqlReader(25), 0)
        mExternalRef = PELLANOR.ObjectBase.IsNull(SqlReader(26), String.Empty)
        mDelivered = PELLANOR.ObjectBase.IsNull(SqlReader(27), 0)
        mNetAmount = PELLANOR.ObjectBase.IsNull(SqlReader(28), 0)
        mGrossAmount = PELLANOR.ObjectBase.IsNull(SqlReader(29), 0)
        mGrossPrice = PELLANOR.ObjectBase.IsNull(SqlReader(30), 0)
        mDiscountType = PELLANOR.ObjectBase.IsNull(SqlReader(31), 0)
        mPriceType = PELLANOR.ObjectBase.IsNull(SqlReader(32), 0)

    End Sub

    ''' <summary>
    ''' Reads one line, opening its own reader (closed together with the connection) when none is
    ''' passed; fill passes one. Child objects that already exist get their IDs reset so cached
    ''' references follow the new row, component lines are dropped for lazy reload, and VAT is
    ''' refreshed where allowed. Returns False and closes the reader when no row is left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = BaseSQL
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If Not SqlCmd.CommandText.ToLower.Contains("order by") Then
                SqlCmd.CommandText &= " Order by SortOrder asc, OrderLineID asc"
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            FillFromReader(SqlReader)
            If CloseReader Then SqlReader.Close()
            ' Notifications are suppressed while the state is rebuilt, and one full notification
            ' is sent at the end.
            SetRaisePropertyChanged(False)
            If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mArticle IsNot Nothing Then mArticle.ID = mArticleID
            If mSerialNumbers IsNot Nothing Then mSerialNumbers.Fill(Me)
            If mOrderLineRule IsNot Nothing Then mOrderLineRule.ID = mOrderLineRuleID
            If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentID
            If mProject IsNot Nothing Then mProject.ID = mProjectID
            If mLocation IsNot Nothing Then mLocation.ID = mLocationID
            If mAcObject IsNot Nothing Then mAcObject.ID = mAcObjectID
            mSubOrderLines = Nothing
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.UnChanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            ' VAT is refreshed only on orders still open to price changes, meaning normal orders
            ' and credit orders without an invoice number, and only on unprotected lines.
            If Me.Order.OrderType = OrderType.Normal OrElse (Me.Order.OrderType = OrderType.Credit AndAlso Me.Order.InvoiceNo = 0) Then
                If Not [Protected] Then SetVatPercentageInternal()
            End If
            SetRaisePropertyChanged(True)
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inserts or updates the row; invalid lines and lines without an order throw warnings.
    ''' Afterwards, serial numbers are tied to the line, the loyalty reference is recorded, child
    ''' lists are accepted and SharedSaved is raised.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If ISNullID(mParent, mParentID) = 0 Then Throw New System.ComponentModel.WarningException("Linjen er ikke knyttet til noe ordre!")

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            With SqlCmd.Parameters
                .AddWithValue("OrderID", ISNullIDDB(mParent, mParentID))
                .AddWithValue("ArticleID", ISNullIDDB(mArticle, mArticleID))
                .AddWithValue("Description", mDescription).Size = 100
                .AddWithValue("Count", mCount)
                .AddWithValue("Price", NetPrice)
                .AddWithValue("Discount", mDiscount)
                .AddWithValue("Cost", CostPrice)
                .AddWithValue("Info", mInfo)
                .AddWithValue("EmployeeID", ISNullIDDB(mEmployee, mEmployeeID))
                .AddWithValue("LineType", mLineType)
                .AddWithValue("PickingListCount", mPickingListCount)
                .AddWithValue("OrderLineRuleID", ISNullIDDB(mOrderLineRule, mOrderLineRuleID))
                .AddWithValue("MainOrderLineID", ISNullIDDB(Nothing, mMainOrderLineID))
                .AddWithValue("LocationID", ISNullIDDB(mLocation, mLocationID))
                .AddWithValue("ProjectID", ISNullIDDB(mProject, mProjectID))
                .AddWithValue("DepartmentID", ISNullIDDB(mDepartment, mDepartmentID))
                .AddWithValue("SizeColorID", ISNullIDDB(mSizeColor, mSizeColorID))
                .AddWithValue("VatPercentage", VatPercentage)
                .AddWithValue("VatBase", VatBase)
                .AddWithValue("OrderLineDate", mOrderLineDate)
                .AddWithValue("PLInfo", mPLInfo)
                .AddWithValue("AcObjectID", ISNullIDDB(mAcObject, mAcObjectID))
                .AddWithValue("Protected", [Protected])
                .AddWithValue("SortOrder", mSortOrder)
                .AddWithValue("ExternalRef", mExternalRef)
                .AddWithValue("Delivered", mDelivered)
                .AddWithValue("NetAmount", NetAmount)
                .AddWithValue("GrossAmount", Amount)
                .AddWithValue("GrossPrice", Price)
                .AddWithValue("DiscountType", mDiscountType)
                .AddWithValue("PriceType", mPriceType)
            End With

            ' mID 0 means the line has never been saved. The insert returns the new ID and
            ' RowVersion through its output clause and is retried up to three times when chosen as
            ' a deadlock victim (SQL Server error 1205).
            If mID = 0 Then

                SqlCmd.CommandText = "Insert into OrderLines (OrderID, ArticleID, Description, Count, Price, Discount, Cost, Info, EmployeeID, LineType, PickingListCount, OrderLineRuleID, MainOrderLineID, LocationID, ProjectID, DepartmentID, SizeColorID, VatPercentage, VatBase, OrderLineDate, PLInfo, AcObjectID, Protected, SortOrder, ExternalRef, Delivered, NetAmount, GrossAmount, GrossPrice, DiscountType, PriceType) output inserted.OrderLineId, inserted.RowVersion values (@OrderID, @ArticleID, @Description, @Count, @Price, @Discount, @Cost, @Info, @EmployeeID, @LineType, @PickingListCount, @OrderLineRuleID, @MainOrderLineID, @LocationID, @ProjectID, @DepartmentID, @SizeColorID, @VatPercentage, @VatBase, @OrderLineDate, @PLInfo, @AcObjectID, @Protected, @SortOrder, @ExternalRef, @Delivered, @NetAmount, @GrossAmount, @GrossPrice, @DiscountType, @PriceType)"
                Dim retries As Integer = 0
                While True
                    Try
                        Using dr As SqlDataReader = SqlCmd.ExecuteReader()
                            dr.Read()
                            mID = dr(0)
                            mRowVersion = dr(1)
                            OnIdChanged()
                        End Using
                    Catch ex As SqlException
                        If ex.Number = 1205 AndAlso retries < 3 Then
                            retries += 1
                            Continue While
                        Else
                            Throw
                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                    Exit While
                End While

                ObjectVerification.Write(ObjectVerification.ObjectType.OrderLine, mID, DirectCast(mRowVersion, Byte()))
            Else
                SqlCmd.Parameters.AddWithValue("OrderLineID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlCmd.CommandText = "Update OrderLines set OrderID=@OrderID, ArticleID=@ArticleID, Description=@Description, Count=@Count, Price=@Price, Discount=@Discount, Cost=@Cost, Info=@Info, EmployeeID=@EmployeeID, LineType=@LineType, PickingListCount=@PickingListCount, OrderLineRuleID=@OrderLineRuleID, MainOrderLineID=@MainOrderLineID, LocationID=@LocationID, ProjectID=@ProjectID, DepartmentID=@DepartmentID, SizeColorID=@SizeColorID, VatPercentage=@VatPercentage, VatBase=@VatBase, OrderLineDate=@OrderLineDate, PLInfo=@PLInfo, AcObjectID=@AcObjectID, Protected=@Protected, SortOrder=@SortOrder, ExternalRef=@ExternalRef, Delivered=@Delivered, NetAmount=@NetAmount, GrossAmount=@GrossAmount, GrossPrice=@GrossPrice, DiscountType=@DiscountType, PriceType=@PriceType output inserted.RowVersion where OrderLineID=@OrderLineID and RowVersion=@RowVersion"
                Dim RV = SqlCmd.ExecuteScalar
                ' The update matches on RowVersion, so no returned value means another user saved
                ' the row first; otherwise the new RowVersion is stored and registered with
                ' ObjectVerification.
                If RV Is Nothing Then
                    Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                Else
                    ObjectVerification.Update(ObjectVerification.ObjectType.OrderLine, mID, mRowVersion, DirectCast(RV, Byte()))
                    mRowVersion = RV
                End If
            End If


            'Opddater serienr med info
            If Me.Article.SerialNumbers > 0 Then
                ' Serial numbers record this line as their outgoing sales document for positive
                ' counts, and as their incoming document for zero or negative counts.
                For Each SN As DRANEVEX.SerialNumber In SerialNumbers
                    If mCount > 0 Then
                        SN.OutId = mID
                        SN.OutType = SerialNumberOutType.SalesOrder

                    Else
                        SN.InID = mID
                        SN.InType = SerialNumberInType.SalesOrder
                    End If
                Next
            End If
            SqlCon.Close()
            LoyaltyRefSave()
            If mSerialNumbers IsNot Nothing Then SerialNumbers.AcceptChanges()
            ' Component lines receive this line's ID as MainOrderLineID before their list's
            ' AcceptChanges, so they refer to this line.
            If mSubOrderLines IsNot Nothing Then
                For Each sol As DRANEVEX.OrderLine In SubOrderLines
                    sol.mMainOrderLineID = mID
                Next
                mSubOrderLines.AcceptChanges()
            End If
        Else
            Throw New System.ComponentModel.WarningException("Ordrelinjen er ikke gyldig" & vbNewLine & mError)
        End If
        RaiseSharedSaved()
    End Sub

    ''' <summary>
    ''' Raises SharedSaved and ignores any exception from listeners.
    ''' </summary>
    Friend Sub RaiseSharedSaved()
        Try
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Defaults for a new line: empty texts, the current date, and invalid until an article and an
    ''' employee are given.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "OrderLineID"
        mDescription = String.Empty
        mInfo = String.Empty
        mPLInfo = String.Empty
        mExternalRef = String.Empty
        mOrderLineDate = Date.Now
        mIsValid = False
        mError = "Dette er en ny ordrelinje." & vbNewLine & "Du må angi artikkel og medarbeider."
    End Sub

    ''' <summary>
    ''' Resets every field to the empty-line defaults and clears, rather than replaces, child
    ''' objects that already exist, so event subscriptions on them remain.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mArticleID = 0
        mEmployeeID = 0
        If mArticle IsNot Nothing Then mArticle.Clear()
        If mEmployee IsNot Nothing Then mEmployee.Clear()


        mDescription = String.Empty
        mInfo = String.Empty
        mPLInfo = String.Empty
        mCount = 0
        mLocationID = 0
        mExternalRef = String.Empty
        mDelivered = 0
        mVatPercentage = 0
        mVatType = DRANEVEX.VatType.Normal
        mLoyaltyReference = 0
        mLoyaltyCount = 0
        mGrossAmount = 0
        mGrossPrice = 0
        mNetAmount = 0

        mOrderLineDate = Date.Now
        mVatBase = DRANEVEX.VatBase.SalesAmount

        mProjectID = 0
        mDepartmentID = 0
        mSizeColorID = 0
        mPrice = 0
        mLineType = 0
        mDiscount = 0
        mDiscountType = OLDiscountType.Unknown
        mPriceType = OLPriceType.Unknown
        mOrderLineRuleID = 0
        mPickingListCount = 0
        mAcObjectID = 0

        If mSizeColor IsNot Nothing Then mSizeColor.Clear()
        If mOrderLineRule IsNot Nothing Then mOrderLineRule.Clear()
        If mSerialNumbers IsNot Nothing Then mSerialNumbers.Clear()
        If mSubOrderLines IsNot Nothing Then mSubOrderLines.Clear()

        If mDepartment IsNot Nothing Then mDepartment.Clear()
        If mProject IsNot Nothing Then mProject.Clear()
        If mLocation IsNot Nothing Then mLocation.Clear()
        If mAcObject IsNot Nothing Then mAcObject.Clear()

        mIsValid = False
        mError = "Dette er en ny ordrelinje." & vbNewLine & "Du må angi artikkel og medarbeider."
    End Sub

    ''' <summary>
    ''' Any change to the serial number list marks the line changed.
    ''' </summary>
    Protected Sub SerialNumbersChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
    End Sub
    Protected Sub SerialNumbersIsChanged(sender As Object, e As PELLANOR.IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
    End Sub

    ''' <summary>
    ''' Validity changes in serial numbers or component lines rerun validation.
    ''' </summary>
    Protected Sub SerialNumbersIsValid(sender As Object, e As PELLANOR.IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' An employee change is pushed to component lines and the line is revalidated, because a
    ''' missing employee is a broken rule.
    ''' </summary>
    Protected Sub EmployeeChanged(Sender As Object, e As PELLANOR.IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Employee)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub SizeColorChanged(Sender As Object, e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub LocationChanged(Sender As Object, e As PELLANOR.IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Location)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub


    Protected Sub DepartmentChanged(Sender As Object, e As PELLANOR.IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Department)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub
    ''' <summary>
    ''' Passive projects are refused: the project object is cleared and a warning thrown, so the
    ''' code that set Project.ID sees the error.
    ''' </summary>
    Protected Sub ProjectChanged(Sender As Object, e As PELLANOR.IdChangedEventArgs)
        If GetType(PELLANOR.IActivePassive).IsAssignableFrom(Sender.GetType) Then
            If CType(Sender, PELLANOR.IActivePassive).Status = ActivePassivEnum.Passive Then
                CType(Sender, PELLANOR.ObjectBase).Clear()
                Throw New System.ComponentModel.WarningException(CType(Sender, PELLANOR.ObjectBase).GetClassName & " er sperret")
            End If
        End If
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Project)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub
    Protected Sub AcObjectChanged(Sender As Object, e As PELLANOR.IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.AcObject)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Rebuilds the rule set: description, article, non-zero count, serial numbers and components
    ''' (only once loaded), employee, and a variant for size/colour articles.
    ''' </summary>
    Protected Sub ValidateMe()
        If mDescription.Length = 0 Then
            mRules("Description") = "Du må angi en beskrivelse."
        Else
            mRules.Remove("Description")
        End If
        If ISNullID(mArticle, mArticleID) = 0 Then
            mRules("Article") = "Du må angi artikkel på linjen."
        Else
            mRules.Remove("Article")
        End If
        If mCount = 0 Then
            mRules("Count") = "Du må angi antall."
        Else
            mRules.Remove("Count")
        End If
        If mSerialNumbers IsNot Nothing Then
            If mSerialNumbers.IsValid = False Then
                mRules("SerialNumbers") = "Serienr er ikke OK."
            Else
                mRules.Remove("SerialNumbers")
            End If
        End If
        If mSubOrderLines IsNot Nothing Then
            If mSubOrderLines.IsValid = False Then
                mRules("Components") = "Komponentlinjer er ikke OK."
            Else
                mRules.Remove("Components")
            End If
        End If
        If ISNullID(mEmployee, mEmployeeID) = 0 Then
            mRules("Employee") = "Medarbeider ikke satt."
        Else
            mRules.Remove("Employee")
        End If
        ' The variant rule is checked only once the article object has been loaded.
        If mArticle IsNot Nothing AndAlso Me.Article.UseSizeColor AndAlso (ISNullID(mSizeColor, mSizeColorID) = 0) Then
            mRules("SizeColor") = "Du må angi farge størrelse."
        Else
            mRules.Remove("SizeColor")
        End If
        CheckRules()
    End Sub

    ''' <summary>
    ''' Joins the rule messages into mError, raises the Error change only when the text differs, and
    ''' sets IsValid to match.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim SA(mRules.Count - 1) As String
            mRules.Values.CopyTo(SA, 0)
            Dim nError As String = Join(SA, vbNewLine)
            If Not mError = nError Then
                mError = nError
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If Not mError = String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If

    End Sub

    ''' <summary>
    ''' Error text for the whole object, used by data binding.
    ''' </summary>
    Public Shadows ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are not reported; this always returns an empty string.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty

        End Get
    End Property

    ''' <summary>
    ''' Fills this instance from a shared reader over an order's top-level lines and leaves the
    ''' reader open for the next child.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlDataReader, Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return FetchMe(Reader, "OrderID=" & Parent.ID & "and (LineType<2 or linetype is null)", False)
    End Function

    ''' <summary>
    ''' Reassigns the owning order when it is a different object, pushes the new parent to component
    ''' lines and marks the line changed; Parent must not be Nothing.
    ''' </summary>
    Public Sub SetParent(Parent As DRANEVEX.Order)
        If Not mParent Is Parent Then
            mParent = Parent
            mParentID = Parent.ID
            UpdateSubOrderLines(UpdateSubOrderLinesEnum.Parent)

            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
            SetIsChanged(True)

        End If
    End Sub


    ''' <summary>
    ''' A rule change can switch reduced VAT and alternative prices, so VAT, prices and component
    ''' VAT are refreshed before a full price reload.
    ''' </summary>
    Private Sub OrderLineRuleIdChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
        If UpdateVatInfo() Then
            UpdatePrice()
            UpdateSubOrderLines(UpdateSubOrderLinesEnum.Vat)
        End If
        ReloadPrice(True, False)
        OnPropertyChange(String.Empty)

    End Sub

    ''' <summary>
    ''' True when this line has no info texts and a positive count, and matches a in article number,
    ''' description, net price, discount and every dimension and variant ID. Only this line's info
    ''' texts are checked.
    ''' </summary>
    Public Function EqualsOrderline(a As OrderLine) As Boolean
        If ArticleNo = a.ArticleNo AndAlso mInfo = String.Empty AndAlso
            mPLInfo = String.Empty AndAlso mDescription = a.mDescription AndAlso
            NetPrice = a.NetPrice AndAlso Discount = a.Discount AndAlso mCount > 0 AndAlso
            ISNullID(mEmployee, mEmployeeID) = ISNullID(a.mEmployee, a.mEmployeeID) AndAlso
            ISNullID(mLocation, mLocationID) = ISNullID(a.mLocation, a.mLocationID) AndAlso
            ISNullID(mProject, mProjectID) = ISNullID(a.mProject, a.mProjectID) AndAlso
            ISNullID(mDepartment, mDepartmentID) = ISNullID(a.mDepartment, a.mDepartmentID) AndAlso
            ISNullID(mAcObject, mAcObjectID) = ISNullID(a.mAcObject, a.mAcObjectID) AndAlso
            ISNullID(mSizeColor, mSizeColorID) = ISNullID(a.mSizeColor, a.mSizeColorID) Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Row version used for optimistic concurrency in SaveMe.
    ''' </summary>
    Public Function GetRowVersion() As Object
        Return mRowVersion
    End Function

    ''' <summary>
    ''' Copies pricing, VAT and dimension values into a new unsaved line (state Added, no ID) of the
    ''' same order, using the currently resolved IDs. Component lines are rebuilt from the article
    ''' rather than copied.
    ''' </summary>
    Public Function Clone() As OrderLine
        Dim ol As New OrderLine

        ol.mArticleID = ISNullID(mArticle, mArticleID)
        ol.mCost = CostPrice
        ol.mCount = mCount
        ol.mVatPercentage = VatPercentage
        ol.mNetAmount = NetAmount
        ol.mGrossPrice = Price
        ol.mGrossAmount = Amount
        ol.mVatType = mVatType
        ol.mVatBase = VatBase
        ol.mDepartmentID = ISNullID(mDepartment, mDepartmentID)
        ol.mDescription = mDescription
        ol.mDiscount = Discount
        ol.mDiscountType = mDiscountType
        ol.mPriceType = mPriceType
        ol.mEmployeeID = ISNullID(mEmployee, mEmployeeID)
        ol.mGift = mGift
        ol.mInfo = mInfo
        ol.mPLInfo = mPLInfo
        ol.mLineType = mLineType
        ol.mLocationID = ISNullID(mLocation, mLocationID)
        ol.mIsValid = mIsValid
        ol.mError = mError
        ol.mObjectState = PELLANOR.IObjectBase.ObjectStateEnum.Added
        ol.mOrderLineRuleID = ISNullID(mOrderLineRule, mOrderLineRuleID)
        ol.mParentID = mParentID
        ol.mParent = mParent
        ol.mPickingListCount = mPickingListCount
        ol.mExternalRef = mExternalRef
        ol.mDelivered = mDelivered
        ol.mPrice = NetPrice
        ol.mProjectID = ISNullID(mProject, mProjectID)
        ol.mAcObjectID = ISNullID(mAcObject, mAcObjectID)
        ol.SetDenyCreate(Me.DenyCreate)
        ol.mSizeColorID = mSizeColorID
        ol.RefreshSubOrderLines()

        Return ol
    End Function


    ''' <summary>
    ''' Cascades MakeCopy to serial numbers and component lines, and reparents the components,
    ''' before the base copy.
    ''' </summary>
    Public Overrides Sub MakeCopy()
        For Each sn In SerialNumbers
            sn.MakeCopy()
        Next
        For Each sol In SubOrderLines
            sol.MakeCopy()
        Next
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Parent)
        MyBase.MakeCopy()
    End Sub

    ''' <summary>
    ''' Cascades ResetSqlConnection to serial numbers and component lines before the base class
    ''' resets its own.
    ''' </summary>
    Public Overrides Sub ResetSqlConnection()
        For Each sn In SerialNumbers
            sn.ResetSqlConnection()
        Next
        For Each sol As OrderLine In SubOrderLines
            sol.ResetSqlConnection()
        Next
        MyBase.ResetSqlConnection()
    End Sub

    ''' <summary>
    ''' Turns the line into its own credit: count and totals are negated, unit prices kept and the
    ''' picking list count reset. Component lines are detached from their rows (ID 0), reparented
    ''' and recounted, serial numbers are copied, and then the base copy runs. Example: 3 at 100
    ''' becomes -3 with net amount -300.
    ''' </summary>
    Public Sub Credit()
        mCount *= -1
        mGrossAmount *= -1
        mNetAmount *= -1
        mPickingListCount = 0
        For Each sol In SubOrderLines
            sol.mID = 0
        Next
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Parent)
        RefreshSubOrderLinesCount()
        For Each sn In SerialNumbers
            sn.MakeCopy()
        Next
        MyBase.MakeCopy()
    End Sub


    ''' <summary>
    ''' Sets Delivered to the sum of shipped counts for this line; with no shipment rows the sum is
    ''' NULL and becomes 0.
    ''' </summary>
    Public Sub UpdateDeliveredFromOrderShipments()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderLineId", mID)
        SqlCmd.CommandText = "Select sum(Count) from OrdershipmentLines where OrderLineId=@OrderLineID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Delivered = PELLANOR.ObjectBase.IsNull(SqlCmd.ExecuteScalar, 0)
        SqlCon.Close()
    End Sub

    ''' <summary>
    ''' Keeps the loyalty service in step with the count in three cases: an existing transaction is
    ''' updated by the change since mLoyaltyCount, a saved line with a stored reference is updated
    ''' with its full count, and a new line with a count asks for a card number and registers a
    ''' sale. The first reply sets the computer and order sessions. On success the reference is kept
    ''' and a possible free item becomes a 100 % discount, automatically or after a yes/no prompt,
    ''' but only for a count of exactly 1.
    ''' </summary>
    Friend Sub CheckLoyalty()
        If Me.Article.LoyaltyProgramId <= 0 Then Exit Sub
        Dim tmpLoyalty As New DRANEVEX.no.galderel.GaldeRelLoyalty.GalderelLoyalty
        Dim retdata As DRANEVEX.no.galderel.GaldeRelLoyalty.LoyaltyReturn
        If mLoyaltyReference > 0 Then
            'Slett gammel transaksjon
            retdata = tmpLoyalty.LoyaltyUpdate(Setup.SharedLicenceNo, mLoyaltyReference, mCount - mLoyaltyCount, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)

        ElseIf Me.ID > 0 Then 'Registrer et nytt klipp på dette kortet

            Dim LRef As Integer = CInt(ExternalReferences.GetReference(ReferenceType.LoyaltyCard, Me.ID))
            If LRef > 0 Then
                retdata = tmpLoyalty.LoyaltyUpdate(Setup.SharedLicenceNo, LRef, mCount, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                ' A reply that carries a reference other than the stored one is adopted together
                ' with its changed count.
                If Not retdata.Reference = LRef Then 'Noe gikk galt
                    mLoyaltyReference = retdata.Reference
                    mLoyaltyCount = retdata.ChangedCount
                End If


            End If

        ElseIf mCount <> 0 Then
            'Spesifiser loyalitetskort
            Dim cap As New DRANEVEX.LoyaltyCardNoWantedEventArgs
            cap.CardNoType = Me.Article.LoyaltyCardType
            mParent.onLoyaltyCardNoWanted(Me, cap)

            If cap.CardNo <> 0 Then
                retdata = tmpLoyalty.LoyaltySale(Setup.SharedLicenceNo, cap.CardNo, Me.Article.LoyaltyProgramId, mCount, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
            End If
        End If
        If retdata IsNot Nothing Then
            If DRANEVEX.Order.mComputerSession = 0 Then DRANEVEX.Order.mComputerSession = retdata.ComputerSession
            If mParent.mOrderSession = 0 Then mParent.mOrderSession = retdata.OrderSession

            If retdata.Result <> 0 Then
                mParent.SendGuiNotification(New GuiNotification(retdata.ErrorMessage, "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
            Else
                mLoyaltyReference = retdata.Reference
                If retdata.DiscountPossible Then

                    If retdata.AutoDiscount Then
                        If mCount = 1 Then
                            Dim retDita2 As DRANEVEX.no.galderel.GaldeRelLoyalty.LoyaltyReturn = tmpLoyalty.LoyaltyUseDiscount(Setup.SharedLicenceNo, mLoyaltyReference, Me.Article.LoyaltyProgramId, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                            If retDita2.Result <> 0 Then
                                mParent.SendGuiNotification(New GuiNotification(retDita2.ErrorMessage, "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
                            Else
                                Me.SetDiscount(100, OLDiscountType.Unknown)
                            End If
                        Else
                            mParent.SendGuiNotification(New GuiNotification("Kunne ikke bruke rabatten siden det er mer enn 1 stk på linja", "", MessageBoxButtons.OK, MessageBoxIcon.Error))
                        End If
                    Else
                        Dim nfn As GuiNotification
                        If retdata.OtherPrograms IsNot Nothing AndAlso retdata.OtherPrograms.Length > 0 Then
                            Dim sb As String = String.Empty
                            For Each p In retdata.OtherPrograms
                                sb &= p.Name & " - " & p.FreeCount & " poeng" & vbCrLf
                            Next
                            nfn = New GuiNotification($"Du har {retdata.CurrentCounter} poeng, nok til å få {Me.Article.Name} gratis. Ønsker du å benytte {retdata.FreeCount} poeng til det?" & vbCrLf & vbCrLf & "Andre program:" & vbCrLf & sb, "Nok lojalitetspoeng!", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                        Else
                            nfn = New GuiNotification($"Du har {retdata.CurrentCounter} poeng, nok til å få {Me.Article.Name} gratis. Ønsker du å benytte {retdata.FreeCount} poeng til det?", "Nok lojalitetspoeng!", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        End If

                        mParent.SendGuiNotification(nfn)
                        If nfn.Result = DialogResult.Yes Then
                            If mCount = 1 Then
                                Dim retDita2 As DRANEVEX.no.galderel.GaldeRelLoyalty.LoyaltyReturn
                                retDita2 = tmpLoyalty.LoyaltyUseDiscount(Setup.SharedLicenceNo, mLoyaltyReference, Me.Article.LoyaltyProgramId, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                                If retDita2.Result <> 0 Then
                                    mParent.SendGuiNotification(New GuiNotification(retDita2.ErrorMessage, "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
                                Else
                                    Me.SetDiscount(100, OLDiscountType.Unknown)
                                End If
                            Else
                                mParent.SendGuiNotification(New GuiNotification("Kan ikke bruke rabatten siden det er mer enn 1 stk på linja", "", MessageBoxButtons.OK, MessageBoxIcon.Error))
                            End If

                        End If

                    End If

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' After saving, stores the loyalty reference as an external reference of the line unless one
    ''' already exists, then verifies that the points were recorded.
    ''' </summary>
    Private Sub LoyaltyRefSave()
        If Me.Article.LoyaltyProgramId > 0 AndAlso mLoyaltyReference > 0 Then
            If ID > 0 Then
                If ExternalReferences.GetReference(ReferenceType.LoyaltyCard, Me.ID) = String.Empty Then
                    ExternalReferences.AddReference(ReferenceType.LoyaltyCard, CStr(mLoyaltyReference), Me.ID)
                End If
            Else
                ExternalReferences.AddReference(ReferenceType.LoyaltyCard, CStr(mLoyaltyReference), Me.ID)
            End If
        End If
        LoyaltyVerify() 'Assure that the point have been placed
    End Sub

    ''' <summary>
    ''' Asks the loyalty service to confirm the transaction and notifies the user when it cannot be
    ''' confirmed.
    ''' </summary>
    Private Sub LoyaltyVerify()
        If Me.Article.LoyaltyProgramId <= 0 Then Exit Sub
        If mLoyaltyReference <= 0 Then Exit Sub

        If Not New no.galderel.GaldeRelLoyalty.GalderelLoyalty().LoyaltyVerify(Setup.SharedLicenceNo, mLoyaltyReference, $"{My.Computer.Name}\{My.User.Name}", PELLANOR.Encrypting.Encrypt($"{My.Computer.Name}\{My.User.Name}")) Then
            mParent.SendGuiNotification(New GuiNotification("Ordrelinjen du lagret hadde loyalitetsprogram tilknyttet seg, men vi klarte ikke å verifisere føringen på lojalitetskortet.", "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
        End If
    End Sub

    ''' <summary>
    ''' Cancels the current loyalty transaction, telling the user if that fails, and for a saved
    ''' line with a stored reference sets that transaction's count to 0.
    ''' </summary>
    Friend Sub DeleteLoyalty()
        If Me.Article.LoyaltyProgramId <= 0 Then Exit Sub
        Dim lo As New no.galderel.GaldeRelLoyalty.GalderelLoyalty
        If mLoyaltyReference <> 0 Then
            If Not lo.LoyaltyCancel(Setup.SharedLicenceNo, mLoyaltyReference, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name)) Then
                mParent.SendGuiNotification(New GuiNotification("Linjen du slettet hadde loyalitetsprogram tilknyttet seg, men vi klarte ikke slette føringen på lojalitetskortet.", "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
            End If
            mLoyaltyReference = 0
        End If

        If ID > 0 Then
            Dim LRef As Integer = CInt(ExternalReferences.GetReference(ReferenceType.LoyaltyCard, Me.ID))
            If LRef > 0 Then
                Dim retdata = lo.LoyaltyUpdate(Setup.SharedLicenceNo, LRef, 0, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                If Not retdata.Reference = LRef Then 'Noe gikk galt
                    mLoyaltyReference = retdata.Reference
                    mLoyaltyCount = retdata.ChangedCount
                End If


            End If


        End If
    End Sub

    ''' <summary>
    ''' Starts an asynchronous cancellation of the current transaction without waiting for it; the
    ''' reference itself is left as it is.
    ''' </summary>
    Friend Sub ClearLoyalty()
        If Me.mLoyaltyReference <> 0 Then

            Dim lo As New no.galderel.GaldeRelLoyalty.GalderelLoyalty
            lo.LoyaltyCancelAsync(Setup.SharedLicenceNo, mLoyaltyReference, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name))

        End If
    End Sub

End Class
