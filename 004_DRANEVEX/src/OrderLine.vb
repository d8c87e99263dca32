' Represents one line of a sales order. It turns typed text into an article and keeps the unit
' prices, amount, discount and VAT consistent with each other. It also expands component kits into
' sub-lines and reads and writes its own row in OrderLines. Price edits go through the *Internal
' setters, which update the backing fields and then call SetAmounts. SetAmounts pushes totals down
' to sub-lines and asks the parent order to recalculate combo discounts. VAT is refreshed lazily:
' price, amount and VAT getters first call CheckVatShouldUpdate. Single-handler events hand
' decisions to the UI, and loyalty points are booked through a web service.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Windows.Forms
Imports DRANEVEX.no.galderel.GaldeRelLoyalty

''' <summary>
''' The class implements IDataErrorInfo, but only the whole-object Error text is filled. It comes
''' from mRules through CheckRules, and the per-column Item always returns an empty string.
''' </summary>
<ALTALIOClassAttribute("ArticleNo,Description,Count,NetPrice,Discount,NetAmount,Amount", "ID", "Ordrelinje", "Ordrelinjer")> _
Public Class OrderLine
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild

#Region " Formsync Events "
    ''' <summary>
    ''' Flattens a component tree into the components list, which is where the caller reads the
    ''' result. A component whose article is itself a split kit with at least one component is
    ''' replaced by recursing into that article's components; every other component is appended as
    ''' is. Example: kit A = {B, C}, where C splits into {D, E}, gives [B, D, E]. The counts of
    ''' nested components are copied unchanged, not multiplied by the parent component's count.
    ''' </summary>
    Private Function MakeComponentList(ByVal components As SmartList(Of Component), ByVal componentsToAdd As SmartList(Of Component))
        For Each _component As Component In componentsToAdd
            If _component.Article.SplitComponent AndAlso _component.Article.Components.Count > 0 Then

                Call MakeComponentList(components, _component.Article.Components)

            Else
                components.Add(_component)
            End If
        Next

    End Function

    ''' <summary>
    ''' Each custom event below keeps exactly one delegate in its field, so at most one subscriber
    ''' is served. A later AddHandler replaces the earlier handler, and RemoveHandler clears the
    ''' field whatever delegate is passed. Raising an event with no subscriber does nothing.
    ''' </summary>
    Private SerialNumbersWantedSub As SerialNumbersWantedDelegate
    Private PriceWantedSub As PriceWantedDel
    Private CostWantedSub As CostWantedDel
    Private ChooseArticleSub As ChooseArticleDelegate
    Private ChooseSizeColorSub As ChooseSizeColorDelegate
    Private CountWantedSub As CountWantedDelegate
    Private CreateArticleNotFoundSub As CreateArticleDelegate

    ''' <summary>
    ''' Raised after placeholder serial numbers have been added to SerialNumbers, so the UI can fill
    ''' in the empty SerialNumber values. SetArticleInternal, ReloadArticle and SetCount raise it.
    ''' </summary>
    Public Custom Event SerialNumbersWanted As SerialNumbersWantedDelegate
        AddHandler(ByVal value As SerialNumbersWantedDelegate)
            SerialNumbersWantedSub = value
        End AddHandler
        RemoveHandler(ByVal value As SerialNumbersWantedDelegate)
            SerialNumbersWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object)
            If SerialNumbersWantedSub IsNot Nothing Then SerialNumbersWantedSub.Invoke(sender)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised by ReloadPrice when no price source gives a non-zero price and asking is allowed. The
    ''' handler fills Price and sets ExVat to say whether that price is net or gross.
    ''' </summary>
    Public Custom Event PriceWanted As PriceWantedDel
        AddHandler(ByVal value As PriceWantedDel)
            PriceWantedSub = value
        End AddHandler
        RemoveHandler(ByVal value As PriceWantedDel)
            PriceWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As PriceWantedEventArgs)
            If PriceWantedSub IsNot Nothing Then PriceWantedSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised by SetArticleInternal and ReloadArticle for articles flagged AskCostPrice without
    ''' stock control. Whatever Price the handler leaves becomes mCost, so zero is used if the
    ''' handler sets nothing.
    ''' </summary>
    Public Custom Event CostWanted As CostWantedDel
        AddHandler(ByVal value As CostWantedDel)
            CostWantedSub = value
        End AddHandler
        RemoveHandler(ByVal value As CostWantedDel)
            CostWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CostWantedEventArgs)
            If CostWantedSub IsNot Nothing Then CostWantedSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when an article search matches several articles, and for add-on selection in
    ''' SetCount. The handler returns Article, or SelectedCounts for multi-select. In the search
    ''' paths, a Nothing Article is turned into a CancelException.
    ''' </summary>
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

    ''' <summary>
    ''' Raised when the article uses size/colour and no size/colour id was supplied. The handler
    ''' returns SizeColorID and may also return a non-zero Count, which then replaces the line
    ''' quantity.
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

    ''' <summary>
    ''' Raised to ask for a weight from a scale, and then for a tare when the article's TareWeight
    ''' is negative. CountSpecified tells whether the user gave a value.
    ''' </summary>
    Public Custom Event CountWanted As CountWantedDelegate
        AddHandler(ByVal value As CountWantedDelegate)
            CountWantedSub = value
        End AddHandler
        RemoveHandler(ByVal value As CountWantedDelegate)
            CountWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CountWantedEventArgs)
            If CountWantedSub IsNot Nothing Then CountWantedSub.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Last resort when no search finds the typed text. The handler may create or pick an article;
    ''' if it leaves Article as Nothing, the ArticleNo setter throws a not-found warning.
    ''' </summary>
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

#End Region

#Region " Private variables "

    ''' <summary>
    ''' Shared events fire for every order line in the process, after a delete and after a save.
    ''' Exceptions thrown by subscribers are swallowed, so they never undo the database change.
    ''' </summary>
    Public Shared Event SharedDelete As EventHandler(Of DeletedEventArgs)
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    ''' <summary>
    ''' A one-entry cache for AvailiableStockCurrentLocation, keyed by article, size/colour and
    ''' location id. The stock query runs again only when one of those three ids differs from the
    ''' ids stored here.
    ''' </summary>
    Private mAvailiableStockCurrentLocationLastArticleId As Integer
    Private mAvailiableStockCurrentLocationLastSizeColorId As Integer
    Private mAvailiableStockCurrentLocationLastLocationId As Integer
    Private mAvailiableStockCurrentLocation As Decimal

    ''' <summary>
    ''' The same one-entry cache for StockCurrentLocation. It is kept apart so the two properties
    ''' refresh on their own.
    ''' </summary>
    Private mStockCurrentLocationLastArticleId As Integer
    Private mStockCurrentLocationLastSizeColorId As Integer
    Private mStockCurrentLocationLastLocationId As Integer
    Private mStockCurrentLocation As Decimal

    ''' <summary>
    ''' Set when a line is loaded from a data reader. The first call to CheckVatShouldUpdate then
    ''' runs SetVatPercentageInternal once and clears the flag, so loading many lines does not
    ''' recalculate VAT until a price or VAT value is read.
    ''' </summary>
    Private mVatShouldUpdate As Boolean

    ''' <summary>
    ''' A search order shared by all lines, filled by UpdateArticleSearchOrder. While it is Nothing,
    ''' the ArticleNo setter uses its built-in fallback chain instead of a configured order.
    ''' </summary>
    Private Shared mArticleNoSearchOrder As OrderLineArticleSearchOrderEnum()
    ''' <summary>
    ''' Unit price including VAT. It is the gross partner of mPrice, which is the net unit price;
    ''' SetPriceInternal and SetNetPriceInternal always update both.
    ''' </summary>
    Private mGrossPrice As Decimal


    ''' <summary>
    ''' The column order here is a contract: FillFromReader reads columns by position 0 to 32.
    ''' Adding or moving a column means changing FillFromReader to match.
    ''' </summary>
    Private Shared BaseSQL As String = "Select OrderLineID, OrderID, ArticleID, Description, [Count], Price, Discount, cost, info, EmployeeID, LineType, PickingListCount, OrderLineRuleID, MainOrderLineID, RowVersion, LocationID, ProjectID, DepartmentID, SizeColorID, VatPercentage, VatBase, OrderLineDate, PLInfo, AcObjectID, Protected, SortOrder, ExternalRef, Delivered, NetAmount, GrossAmount, GrossPrice, DiscountType, PriceType from OrderLines"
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
    Private mLineType As Byte
    Private mMainOrderLine As OrderLine
    Private mMainOrderLineID As Integer
    Private mSubOrderLines As SmartList(Of OrderLine)
    Private mInfo As String
    ''' <summary>
    ''' The owning order. It is Friend so sibling code can attach lines without a reload. When it is
    ''' Nothing, the Order property resolves it from mParentID through the cache.
    ''' </summary>
    Friend mParent As Order
    Private mParentID As Integer
    Private mSerialNumbers As SmartList(Of SerialNumber)
    Private mArticle As Article
    Private mArticleID As Integer
    Private mDescription As String
    Private mCount As Decimal
    Private mPrice As Decimal
    Private mDiscount As Decimal
    Private mDiscountType As OLDiscountType
    Private mPriceType As OLPriceType
    Private mCost As Decimal
    Private mError As String
    ''' <summary>
    ''' Loaded on first use by GetMetadata or PutMetadata and reset to Nothing by FetchMe and
    ''' ClearMe, so a reload reads fresh metadata. SaveMe stores whatever is held here.
    ''' </summary>
    Private mMetadata As Dictionary(Of String, String)
    ''' <summary>
    ''' The lock object for the double-checked mVatShouldUpdate test in CheckVatShouldUpdate.
    ''' </summary>
    Private mVatLock As Object = New Object()

    ''' <summary>
    ''' Maps each rule key to its error message. ValidateMe adds and removes entries, and CheckRules
    ''' joins the remaining messages into mError and sets validity.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)

    ''' <summary>
    ''' mLoyaltyReference is the booking reference returned by the loyalty service. mLoyaltyCount is
    ''' the count that reference already covers, so CheckLoyalty sends only the difference when the
    ''' quantity changes.
    ''' </summary>
    Private mLoyaltyReference As Integer
    Private mLoyaltyCount As Decimal

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates a detached line with no parent. Order is resolved later from mParentID. Clone relies
    ''' on this constructor.
    ''' </summary>
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Copies the order's employee, location, project, department and accounting object ids as
    ''' defaults before Init runs, so Parent and those order members must not be Nothing. ValidateMe
    ''' then records the missing article, count and description as rules.
    ''' </summary>
    Public Sub New(ByVal Parent As Order)
        mParent = Parent
        mEmployeeID = mParent.Employee.ID
        mLocationID = mParent.Location.ID
        mProjectID = mParent.Project.ID
        mDepartmentID = mParent.Department.ID
        mAcObjectID = mParent.AcObject.ID
        MyBase.Init()
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Loads the line with this id. An id of 0, or an id with no matching row, leaves a freshly
    ''' initialised empty line instead.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "OrderLineID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' Used by GetList. It fills the fields straight from the current reader row and marks the line
    ''' valid without running ValidateMe. It also sets mVatShouldUpdate so VAT is re-evaluated on
    ''' first access rather than for every loaded row.
    ''' </summary>
    Protected Sub New(ByVal Parent As Order, ByVal FromSqlReader As SqlClient.SqlDataReader)
        mParent = Parent
        FillFromReader(FromSqlReader)
        mVatShouldUpdate = True
        mSqlId = "OrderLineID"
        mError = String.Empty
        mIsValid = True
    End Sub

#End Region

#Region " Public events "
    Public Delegate Sub SerialNumbersWantedDelegate(ByVal sender As Object)

    Public Delegate Sub CostWantedDel(ByVal sender As Object, ByVal e As CostWantedEventArgs)
    Public Delegate Sub PriceWantedDel(ByVal sender As Object, ByVal e As PriceWantedEventArgs)
    Public Delegate Sub ChooseArticleDelegate(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
    Public Delegate Sub ChooseSizeColorDelegate(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
    Public Delegate Sub CountWantedDelegate(ByVal sender As Object, ByVal e As CountWantedEventArgs)
    Public Delegate Sub CreateArticleDelegate(ByVal sender As Object, ByVal e As CreateArticleEventArgs)
#End Region

#Region "Public functions"

    ''' <summary>
    ''' Sets the article to the specified articleId and sizeColorId. If you set the size color to zero and the article use size color
    ''' the CustomMethods will be called with the ChooseSizeColorEventArgs event, and the size color is set from there
    ''' </summary>
    ''' <param name="articleId">the id of the article you want to set on the orderline</param>
    ''' <param name="sizecolorId">the id of the sizecolor, if you set 0 it waits for the event to run to set the sizecolor</param>
    ''' <remarks></remarks>
    Public Sub SetArticle(articleId As Integer, sizecolorId As Integer)
        ' Every guard runs before any field changes: a protected line, a line already on a picking
        ' list, id 0 and an unknown id each raise a WarningException and leave the line untouched.
        If [Protected] Then
            Throw New System.ComponentModel.WarningException("Kan ikke endre en beskyttet ordrelinje")
        End If

        If mPickingListCount <> 0 Then
            Throw New System.ComponentModel.WarningException("Kan ikke endre vare på en linje som er skrevet på plukkliste." & vbCrLf & vbCrLf & "Slett linjen og legg inn ny")
        End If

        If articleId = 0 Then
            Throw New System.ComponentModel.WarningException("Vare id kan ikke være 0")
        End If

        ' An ID of 0 after construction is treated as "no such article" by the check below.
        Dim newArticle As New Article(articleId)

        If newArticle.ID = 0 Then
            Throw New System.ComponentModel.WarningException($"Finner ikke vare med id {articleId}")
        End If

        Call SetArticleInternal(newArticle, sizecolorId)
    End Sub

    ''' <summary>
    ''' Applies an already resolved article to the line; both SetArticle and the ArticleNo setter
    ''' end here. The order of steps matters: the loyalty booking is cancelled while the old article
    ''' is still set, VAT is refreshed before prices are reloaded, and size/colour and count are
    ''' settled before sub-lines, weight and serial numbers are built. At the end it logs an article
    ''' swap, marks the line changed, revalidates and notifies every bound property.
    ''' </summary>
    Private Sub SetArticleInternal(newArticle As Article, sizeColorId As Integer)
        ' While the article has a replacement and no stock, assigning the replacement's id to
        ' newArticle.ID moves on to that article. The loop stops at the first article with stock
        ' or without a replacement. Any size/colour passed in belonged to the original article, so
        ' it is dropped.
        If newArticle.ReplacementArticle.ID > 0 AndAlso newArticle.Stock <= 0 Then
            sizeColorId = 0
            While newArticle.ReplacementArticle.ID > 0 AndAlso newArticle.Stock <= 0
                newArticle.ID = newArticle.ReplacementArticle.ID
            End While

        End If
        If newArticle.Status = ArticleStatusEnum.Blocked Then
            Throw New System.ComponentModel.WarningException(newArticle.ArticleNo + " - " + newArticle.Name + " er sperret")
        End If

        ' For article groups whose line rule has CheckValidity set, the customer needs a
        ' ValidCustomerArticleGroup2 row for this group, or the change is refused.
        If newArticle.ArticleGroup2.OrderLineRule.CheckValidity Then
            Dim valCust As New ValidCustomerArticleGroup2
            valCust.Fetch("CustomerID=" + Order.Customer.ID.ToString() + " and ArticleGroup2ID=" + newArticle.ArticleGroup2.ID.ToString())
            If valCust.ID = 0 Then
                Throw New System.ComponentModel.WarningException("Kunden har ikke lov til å kjøpe denne varen!" + vbCrLf + newArticle.ArticleNo + " " + newArticle.Name)
            End If
        End If

        ' Runs before mArticle is replaced, so any booking is cancelled under the old article's
        ' loyalty programme. CheckLoyalty below runs after the swap, under the new article's
        ' programme.
        DeleteLoyalty()

        mDescription = newArticle.Name

        ' The old gross amount and article id are kept only for the change-log entry near the end.
        Dim origGrossAmount As Decimal = mGrossAmount
        Dim origArticleId As Integer = If(mArticle Is Nothing, 0, mArticle.ID)
        mArticle = newArticle

        CheckLoyalty()

        ' UpdateVatInfo returns True only when the VAT type, base or percentage actually changed.
        ' UpdatePrice then recomputes the price partner from the side the order edits, so a
        ' changed rate does not leave a stale gross/net pair.
        If UpdateVatInfo() Then
            UpdatePrice()
        End If
        ' The article's main-group department is applied first and the article's own department
        ' overrides it. Project, accounting object and location are replaced only when the article
        ' defines one; otherwise the defaults taken from the order stay.
        OrderLineRule.ID = newArticle.ArticleGroup2.OrderLineRule.ID
        If mArticle.MainGroup.Department.ID > 0 Then
            Department.ID = mArticle.MainGroup.Department.ID
        End If
        If mArticle.Department.ID > 0 Then
            Department.ID = mArticle.Department.ID
        End If
        If mArticle.Project.ID > 0 Then
            Project.ID = mArticle.Project.ID
        End If
        If mArticle.AcObject.ID > 0 Then
            AcObject.ID = mArticle.AcObject.ID
        End If
        If mArticle.Location.ID > 0 Then
            Location.ID = mArticle.Location.ID
        End If
        If mArticle.DescriptionToInfo Then
            mInfo = mArticle.Description
        End If
        ' An explicit size/colour id wins. Otherwise the ChooseSizeColor handler picks one and may
        ' also supply a quantity. mSizeColor is updated only if it was already loaded; otherwise
        ' the SizeColor property loads it later from mSizeColorID.
        If mArticle.UseSizeColor Then
            If sizeColorId > 0 Then
                mSizeColorID = sizeColorId
                If Not (mSizeColor Is Nothing) Then
                    mSizeColor.ID = mSizeColorID
                End If
            Else
                Dim e As New ChooseSizeColorEventArgs()

                e.Article = mArticle

                RaiseEvent ChooseSizeColor(Me, e)

                mSizeColorID = e.SizeColorID

                If Not (mSizeColor Is Nothing) Then mSizeColor.ID = mSizeColorID
                If e.Count <> 0 Then
                    mCount = e.Count
                End If
            End If

            ' Reading SizeColor loads it from mSizeColorID if needed. A size/colour that belongs
            ' to another article is reset to 0, so a stale id cannot survive an article change. A
            ' valid one appends its colour and size names to the description.
            If SizeColor.Article.ID <> mArticle.ID Then
                SizeColor.ID = 0
            End If
            If SizeColor.ID > 0 Then
                mDescription += " " + SizeColor.Color.Name + " " + SizeColor.Size.Name
            End If
        Else
            mSizeColorID = 0
            If Not (mSizeColor Is Nothing) Then SizeColor.Clear()
        End If

        ' The average purchase price is the default unit cost. ReloadPrice and the amount setters
        ' may replace it later for fixed-coverage articles.
        mCost = newArticle.AveragePurchasePrice

        If mArticle.AskCostPrice AndAlso Not mArticle.StockControl Then
            Dim e As New CostWantedEventArgs
            e.Article = mArticle
            RaiseEvent CostWanted(Me, e)
            mCost = e.Price
        End If

        ' Line types: 0 is an ordinary top-level line and 1 a top-level kit; 3 is a component
        ' sub-line and 2 a sub-line that is itself a kit. Kit status is reset here (1 to 0, 2 to
        ' 3) so that RefreshSubOrderLines can promote it again only if the new article is a kit.
        If mLineType = 1 Then mLineType = 0
        If mLineType = 2 Then mLineType = 3

        ' Applies the customer discount and allows the PriceWanted prompt, because a new article
        ' may have no price.
        ReloadPrice(True, True)
        RefreshSubOrderLines()

        ' Weighed articles: the count is asked for until the weight is at least MinCount, and
        ' leaving it unspecified aborts with a warning. A fixed TareWeight is subtracted, for
        ' example 1.250 - 0.050 = 1.200. A negative TareWeight means the tare is asked for: no
        ' answer uses the gross weight, and a tare below 0 or above the weight is rejected and
        ' asked for again. Setting Count goes through SetCount, so extra articles and add-ons
        ' follow.
        If newArticle.CountFromScale Then
            Dim cntwant As CountWantedEventArgs
            Do
                cntwant = New CountWantedEventArgs(CountWantedEventArgs.CountTypeEnum.Weight, newArticle.TareWeight)
                RaiseEvent CountWanted(Me, cntwant)
                If Not cntwant.CountSpecified Then
                    Throw New System.ComponentModel.WarningException("Vekt ikke angitt.")
                ElseIf cntwant.Count < cntwant.MinCount Then
                    mParent.SendGuiNotification(New GuiNotification(String.Format("Du må angi en vekt større enn {0}", cntwant.MinCount), "Feil vekt angitt", MessageBoxButtons.OK, MessageBoxIcon.Error))
                    Continue Do
                End If
                Exit Do
            Loop

            If newArticle.TareWeight < 0 Then
                Dim tare As CountWantedEventArgs
                Do
                    tare = New CountWantedEventArgs(CountWantedEventArgs.CountTypeEnum.Tare, -1)
                    RaiseEvent CountWanted(Me, tare)
                    If Not tare.CountSpecified Then
                        Count = cntwant.Count
                        Exit Do
                    ElseIf tare.Count < 0 Then
                        mParent.SendGuiNotification(New GuiNotification("Du kan ikke angi en tara under 0", "Feil tara angitt", MessageBoxButtons.OK, MessageBoxIcon.Error))
                    ElseIf tare.Count > cntwant.Count Then
                        mParent.SendGuiNotification(New GuiNotification(String.Format("Du kan ikke angi en tara større enn vekten på {0}", cntwant.Count), "Feil tara angitt", MessageBoxButtons.OK, MessageBoxIcon.Error))

                    Else
                        Count = cntwant.Count - tare.Count
                        Exit Do

                    End If
                Loop
            Else
                Count = cntwant.Count - newArticle.TareWeight
            End If
        Else

            ' Non-weighed articles: earlier serial numbers are marked deleted. If the article
            ' needs serial numbers, empty placeholders are added up to the absolute count, so a
            ' credit line of -2 gets two, and the UI is asked to fill them.
            SerialNumbers.MarkItemsDeleted()
            If mArticle.SerialNumbers > SerialNumberType.None Then
                Do While (SerialNumbers.Count < Math.Abs(mCount))
                    SerialNumbers.AddNew()
                Loop
                If SerialNumbers.Count > 0 Then
                    RaiseEvent SerialNumbersWanted(Me)
                End If
            End If
        End If

        ' Only replacing one existing article with a different one is logged, with the gross
        ' amount difference. Logging failures are swallowed so they can never block the change.
        If origArticleId > 0 _
        AndAlso mArticle.ID <> origArticleId Then
            Try
                Log.WriteLog(LogTypeEnum.OrderLineChanged, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, "ArticleId: " & origArticleId & " -> " & mArticle.ID, mGrossAmount - origGrossAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
            Catch ex As Exception

            End Try
        End If

        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
#End Region


#Region "Public parameters"
    ''' <summary>
    ''' The getter returns the current article's number. The setter resolves typed text to an
    ''' article and applies it through SetArticleInternal; text equal to the current number does
    ''' nothing. Without a configured search order, the chain is: exact article number, a GTIN-13
    ''' lookup in the EAN table, a size/colour label barcode, a name search, and finally
    ''' CreateArticleNotFound. With a configured order, each listed search type is tried in turn and
    ''' the first hit wins.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Varenr")> _
    Public Property ArticleNo() As String
        Get
            Return Article.ArticleNo
        End Get
        Set(ByVal value As String)
            If [Protected] Then
                Throw New System.ComponentModel.WarningException("Kan ikke endre en beskyttet ordrelinje")
            End If

            ' A line already written to a picking list keeps its article; the user must delete the
            ' line and add a new one.
            If mPickingListCount = 0 Then

                If mArticle Is Nothing OrElse value <> mArticle.ArticleNo Then
                    Dim newSizeColorId As Integer = 0
                    Dim newArticle As New Article
                    If mArticleNoSearchOrder Is Nothing Then
                        ' Single quotes in the typed text are doubled so the value stays one SQL
                        ' string literal.
                        If Not newArticle.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then
                            Dim eno As New EanNo
                            If Not eno.Fetch(EanNo.GetGTIN13WhereClause(value.Trim())) Then
                                ' Label barcodes: a 13-digit value starting with 021 carries a
                                ' size/colour id in characters 3 to 11. For "021000000123"
                                ' followed by one more character, the digits "000000123" give id
                                ' 123. An unknown id, non-numeric digits or another label kind
                                ' raise a warning instead of falling through to the name search.
                                If Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then
                                    Dim GTIN14 As String = value.Substring(2, 1)
                                    If GTIN14 = "1" Then
                                        Dim labelSizeColorId As Integer
                                        If Integer.TryParse(value.Substring(3, 9), labelSizeColorId) Then
                                            Dim sc = New SizeColor(labelSizeColorId)
                                            If sc.ID > 0 Then
                                                newArticle = sc.Article
                                                newSizeColorId = sc.ID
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
                                    ' Name search: spaces become % wildcards, so "blue shirt"
                                    ' matches any name containing "blue" followed later by
                                    ' "shirt". No match raises CreateArticleNotFound, one match is
                                    ' taken directly, and several go to ChooseArticle, where a
                                    ' cancelled choice throws CancelException.
                                    Dim articles As Object = New SmartList(Of Article)("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                    If articles.count = 0 Then
                                        Dim e As New CreateArticleEventArgs(value)
                                        RaiseEvent CreateArticleNotFound(Me, e)

                                        If e.Article Is Nothing Then
                                            Throw New System.ComponentModel.WarningException("Finner ikke vare " + value)
                                        End If
                                        newArticle = e.Article
                                        ' When the handler supplies an article, a size/colour
                                        ' whose EAN equals the typed text is preselected. The
                                        ' first match wins.
                                        For Each articleSizeColor As SizeColor In newArticle.SizeColors
                                            If articleSizeColor.EanNoString = value Then
                                                newSizeColorId = articleSizeColor.ID
                                                Exit For
                                            End If
                                        Next
                                    ElseIf articles.count = 1 Then
                                        newArticle = articles(0)
                                    Else
                                        Dim e As New ChooseArticleEventArgs(CType(articles, SmartList(Of Article)))
                                        RaiseEvent ChooseArticle(Me, e)
                                        If e.Article Is Nothing Then
                                            Throw New CancelException("Avbrutt")
                                        Else
                                            newArticle = e.Article
                                        End If
                                    End If
                                End If
                            Else
                                ' An EAN hit identifies both the article and, when present, its
                                ' size/colour.
                                newArticle = eno.Article
                                newSizeColorId = eno.SizeColor.ID
                            End If
                        End If
                    Else
                        ' Each case leaves the loop with Exit For on a hit, and a miss falls
                        ' through to the next configured search type. A malformed label barcode in
                        ' the EanNo case throws rather than continuing. Search types missing from
                        ' the configuration are never tried.
                        For Each SearchType As OrderLineArticleSearchOrderEnum In mArticleNoSearchOrder
                            Select Case SearchType
                                Case OrderLineArticleSearchOrderEnum.ArticleNo
                                    If newArticle.Fetch("ArticleNo='" & value.Replace("'", "''") & "'") Then
                                        Exit For
                                    End If
                                Case OrderLineArticleSearchOrderEnum.EanNo
                                    Dim eno As New EanNo
                                    If eno.Fetch(EanNo.GetGTIN13WhereClause(value.Trim())) Then
                                        newArticle = eno.Article
                                        newSizeColorId = eno.SizeColor.ID
                                        Exit For
                                    ElseIf Ean.IsGTIN13(value) AndAlso value.Substring(0, 3) = "021" Then
                                        Dim GTIN14 As String = value.Substring(2, 1)
                                        If GTIN14 = "1" Then
                                            Dim labelSizeColorId As Integer
                                            If Integer.TryParse(value.Substring(3, 9), labelSizeColorId) Then
                                                Dim sc = New SizeColor(labelSizeColorId)
                                                If sc.ID > 0 Then
                                                    newArticle = sc.Article
                                                    newSizeColorId = sc.ID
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
                                Case OrderLineArticleSearchOrderEnum.Name
                                    Dim Articles As New SmartList(Of Article)("Name like '%" & Replace(value.Replace("'", "''"), " ", "%") & "%'")
                                    If Articles.Count > 0 Then
                                        If Articles.Count = 1 Then
                                            newArticle = Articles(0)
                                        Else
                                            Dim e As New ChooseArticleEventArgs(Articles)
                                            RaiseEvent ChooseArticle(Me, e)
                                            If e.Article Is Nothing Then
                                                Throw New CancelException("Avbrutt")
                                            Else
                                                newArticle = e.Article
                                            End If
                                        End If

                                        Exit For
                                    End If
                                Case OrderLineArticleSearchOrderEnum.NobbNo
                                    If newArticle.Fetch("NobbNo='" & value.Replace("'", "''") & "'") Then
                                        Exit For
                                    End If
                                Case OrderLineArticleSearchOrderEnum.SupplierArticleNo
                                    ' Matches the article's supplier number or any of its
                                    ' size/colours' supplier numbers. When the article uses
                                    ' size/colour, the loop has no Exit For, so the last
                                    ' size/colour in the list whose supplier number equals the
                                    ' text is chosen.
                                    Dim articles = New SmartList(Of Article)("SupplierArticleNo='" & value.Replace("'", "''") & "' or ArticleId in (select articleid from sizecolors where supplierartno='" & value.Replace("'", "''") & "')")
                                    If articles.Count > 0 Then
                                        If articles.Count = 1 Then
                                            newArticle = articles(0)
                                            If newArticle.UseSizeColor Then
                                                For Each articleSizeColor As SizeColor In newArticle.SizeColors
                                                    If articleSizeColor.SupplierArtNo = value Then
                                                        newSizeColorId = articleSizeColor.ID
                                                    End If
                                                Next
                                            End If
                                        Else
                                            Dim e As New ChooseArticleEventArgs(articles)
                                            RaiseEvent ChooseArticle(Me, e)
                                            If e.Article Is Nothing Then
                                                Throw New CancelException("Avbrutt")
                                            Else
                                                newArticle = e.Article
                                                If newArticle.UseSizeColor Then
                                                    For Each articleSizeColor As SizeColor In newArticle.SizeColors
                                                        If articleSizeColor.SupplierArtNo = value Then
                                                            newSizeColorId = articleSizeColor.ID
                                                        End If
                                                    Next
                                                End If

                                            End If
                                        End If

                                        Exit For
                                    End If
                                Case OrderLineArticleSearchOrderEnum.ManufacturerArticleNo
                                    Dim Articles As New SmartList(Of Article)("ProducerArticleNo='" & value.Replace("'", "''") & "'")
                                    If Articles.Count > 0 Then
                                        If Articles.Count = 1 Then
                                            newArticle = Articles(0)
                                        Else
                                            Dim e As New ChooseArticleEventArgs(Articles)
                                            RaiseEvent ChooseArticle(Me, e)
                                            If e.Article Is Nothing Then
                                                Throw New CancelException("Avbrutt")
                                            Else
                                                newArticle = e.Article
                                            End If
                                        End If
                                        Exit For
                                    End If
                            End Select
                        Next

                        ' An article id still at 0 after the loop means no configured search type
                        ' matched, so the create-article handler gets the last chance.
                        If newArticle.ID = 0 Then
                            Dim e As New CreateArticleEventArgs(value)
                            RaiseEvent CreateArticleNotFound(Me, e)

                            If e.Article Is Nothing Then
                                Throw New System.ComponentModel.WarningException("Finner ikke vare " + value)
                            End If
                            newArticle = e.Article
                            For Each articleSizeColor As SizeColor In newArticle.SizeColors
                                If articleSizeColor.EanNoString = value Then
                                    newSizeColorId = articleSizeColor.ID
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    SetArticleInternal(newArticle, newSizeColorId)
                End If
            Else
                Throw New System.ComponentModel.WarningException("Kan ikke endre vare på en linje som er skrevet på plukkliste." & vbCrLf & vbCrLf & "Slett linjen og legg inn ny")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Beskrivelse")> _
    Public ReadOnly Property Description() As String
        Get
            Return mDescription
        End Get
    End Property

    ''' <summary>
    ''' Description is read-only for binding, so edits go through here. Revalidation and
    ''' notification happen only when ChangeProperty reports a change, and an empty text adds the
    ''' Description rule.
    ''' </summary>
    Public Sub SetDescription(ByVal value As String)
        If ChangeProperty(mDescription, value) Then
            ValidateMe()
            OnPropertyChange("Description")
        End If
    End Sub

    ''' <summary>
    ''' The setter delegates to SetCount with extra articles enabled, then logs changes to a
    ''' positive quantity. The logged amount is the difference times the gross Price: 5 to 3 at
    ''' Price 10 logs CountReduced with 20. Setting zero or a negative quantity is not logged.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "0.###", 50, "Antall")> _
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            Dim temp As Decimal = mCount
            SetCount(value, True)
            If value > 0 Then
                If value < temp Then
                    Try
                        Log.WriteLog(LogTypeEnum.CountReduced, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, temp & " -> " & value & " : " & Article.ArticleNo & " " & Article.Name, (temp - value) * Price, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                ElseIf value > temp Then
                    Try
                        Log.WriteLog(LogTypeEnum.CountIncreased, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, temp & " -> " & value & " : " & Article.ArticleNo & " " & Article.Name, (value - temp) * Price, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The gross unit price. The getter refreshes VAT first. The setter rejects values above
    ''' 99,999,999.999 and silently ignores the change unless the order's employee may change prices
    ''' or the net price is still 0.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Pris (ink)")> _
    Public Property Price() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mGrossPrice
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) > 99999999.999 Then
                Throw New OverflowException("Kan ikke sette høyere pris enn 99 999 999.999")
            Else
                If mParent.Employee.CanChangePrice OrElse Me.NetPrice = 0 Then
                    SetPrice(value, OLPriceType.Manual)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The net unit price, with the same VAT refresh, limit and permission rule as Price. Setting
    ''' it recomputes the gross price and both amounts from the net side.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Netto pris")> _
    Public Property NetPrice() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mPrice
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) > 99999999.999 Then
                Throw New OverflowException("Kan ikke sette høyere pris enn 99 999 999.999")
            Else
                If mParent.Employee.CanChangePrice OrElse Me.NetPrice = 0 Then
                    SetNetPrice(value, OLPriceType.Manual)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Line cost, the unit cost times the count. For example, a CostPrice of 12.50 and a count of 4
    ''' give 50.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Kost")> _
    Public ReadOnly Property Cost() As Decimal
        Get
            Return CostPrice * mCount
        End Get
    End Property

    ''' <summary>
    ''' The unit cost. Setting it changes only mCost; amounts and discount are not recalculated.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Kostpris")> _
    Public Property CostPrice() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mCost
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) > 99999999.999 Then
                Throw New OverflowException("Kan ikke sette høyere kostpris enn 99 999 999.999")
            Else
                If ChangeProperty(mCost, value) Then
                    OnPropertyChange("CostPrice")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The discount in percent. Values outside ±999,999,999.99 overflow, and without
    ''' CanChangeDiscount the change is silently ignored. SetDiscount also skips articles flagged
    ''' NoDiscount.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "0.0", 50, "Rabatt")> _
    Public Property Discount() As Decimal
        Get
            Return mDiscount
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) > 999999999.99 OrElse Convert.ToDouble(value) < -999999999.99 Then
                Throw New OverflowException("Kan ikke sette høyere rabatt enn 999 999 999.99")
            Else
                If mParent.Employee.CanChangeDiscount Then
                    SetDiscount(value, OLDiscountType.Manual)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The net unit price after discount: a NetPrice of 200 with 15 percent gives 170.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Rabattert pris")> _
    Public ReadOnly Property DiscountedNetPrice() As Decimal
        Get
            Return NetPrice * (100 - Discount) / 100
        End Get
    End Property

    ''' <summary>
    ''' The gross line total. Setting it calls SetAmount with updateDiscount True, so typing a lower
    ''' total becomes a discount rather than a lower unit price, as long as a net unit price exists.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 80, "Beløp (ink)")> _
    Public Property Amount() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mGrossAmount
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) > 999999999.99 Then
                Throw New OverflowException("Kan ikke sette høyere beløp enn 999 999 999.99")
            Else
                If mParent.Employee.CanChangePrice OrElse mParent.Employee.CanChangeDiscount OrElse Me.NetPrice = 0 Then
                    SetAmount(value, True)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The net line total, the mirror of Amount. The setter goes through SetNetAmount, so the new
    ''' total is likewise turned into a discount.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Netto beløp")> _
    Public Property NetAmount() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mNetAmount
        End Get
        Set(ByVal value As Decimal)
            If Convert.ToDouble(value) > 999999999.99 Then
                Throw New OverflowException("Kan ikke sette høyere beløp enn 999 999 999.99")
            Else
                If mParent.Employee.CanChangePrice OrElse mParent.Employee.CanChangeDiscount OrElse Me.NetPrice = 0 Then
                    SetNetAmount(value, True)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' VAT on the line, the gross amount minus the net amount. Both are rounded to 2 decimals, so
    ''' this difference is exact to the cent.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Mva beløp")> _
    Public ReadOnly Property VatAmount() As Decimal
        Get
            Return Amount - NetAmount
        End Get
    End Property

    ''' <summary>
    ''' Loaded lazily from the article cache by mArticleID and held for the life of the line.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Vare")> _
    Public ReadOnly Property Article() As Article
        Get
            If mArticle Is Nothing Then
                mArticle = Cache(Of Article).GetID(Me.mArticleID)
            End If
            Return mArticle
        End Get
    End Property

    ''' <summary>
    ''' Created on first access. Its validity and change events are wired so that edits in the list
    ''' mark this line changed and update the SerialNumbers rule.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Serienr")> _
    Public ReadOnly Property SerialNumbers() As SmartList(Of SerialNumber)
        Get
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New SmartList(Of SerialNumber)(Me)
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
                AddHandler mSerialNumbers.ListChanged, AddressOf SerialNumbersChanged
                If Not mSerialNumbers.IsValid Then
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
    ''' Contribution margin, the net amount minus cost. The setter sets the net amount to Cost +
    ''' value without touching the discount, so the unit price moves instead: cost 60 and a wanted
    ''' margin of 40 give a net amount of 100.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "DB")> _
    Public Property NetIncome() As Decimal
        Get
            Return NetAmount - Cost
        End Get
        Set(ByVal value As Decimal)
            If mParent.Employee.CanChangePrice OrElse Me.NetPrice = 0 Then
                If Convert.ToDouble(Cost + value) > 99999999.999 Then
                    Throw New OverflowException("Kan ikke sette høyere DB enn 99 999 999.999")
                Else
                    SetNetAmount(Cost + value, False)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Margin as a percentage of the net amount, 0 when the net amount is 0. The setter solves net
    ''' = Cost / (1 - value/100): cost 60 at 40 percent gives 100. Fixed-coverage articles
    ''' (AveragePurchasePrice 0 and Coverage not 100) are refused because their cost is derived from
    ''' the price.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "0.0", 50, "DG")> _
    Public Property NetCoverage() As Decimal
        Get
            If NetAmount <> 0 Then
                Return (NetIncome / NetAmount) * 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            If mParent.Employee.CanChangePrice OrElse Me.NetPrice = 0 Then
                If mArticle.AveragePurchasePrice = 0 AndAlso mArticle.Coverage <> 100 Then
                    Throw New System.ComponentModel.WarningException("Kan ikke sette DG på en vare som har fast DG")
                Else
                    SetNetAmount(Cost / (1 - (value / 100)), False)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' LineInfo and Description are also notified because LineInfo shows a "T" flag when Info is
    ''' not empty.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Info")> _
    Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInfo, value) Then
                OnPropertyChange("Info")
                OnPropertyChange("LineInfo")
                OnPropertyChange("Description")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded on first access, and its IdChanged event is wired so that a new employee id spreads
    ''' to the sub-lines through EmployeeChanged.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Medarbeider")> _
    Public ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf EmployeeChanged
            End If

            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 40, "Gave")> _
    Public Property Gift() As Boolean
        Get
            Return mGift
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mGift, value) Then
                OnPropertyChange("Gift")
                OnPropertyChange("LineInfo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any non-zero value blocks article changes in the ArticleNo setter and SetArticle.
    ''' </summary>
    Public Property PickingListCount() As Decimal
        Get
            Return mPickingListCount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mPickingListCount, value) Then
                OnPropertyChange("PickingListCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the cache on first access. Changing its id runs OrderLineRuleIdChanged, which
    ''' re-evaluates VAT and prices.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Linjeregel")> _
    Public ReadOnly Property OrderLineRule() As OrderLineRule
        Get
            If mOrderLineRule Is Nothing Then
                mOrderLineRule = Cache(Of OrderLineRule).GetID(mOrderLineRuleID)
                AddHandler mOrderLineRule.IdChanged, AddressOf OrderLineRuleIdChanged
            End If

            Return mOrderLineRule
        End Get
    End Property


    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Ordre")> _
    Public ReadOnly Property Order() As Order
        Get
            If mParent Is Nothing Then
                mParent = Cache(Of Order).GetID(mParentID)
            End If
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Stored as a Byte, so CByte throws for values outside 0 to 255. The setter marks nothing as
    ''' changed and raises no notification.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Linjetype")> _
    Public Property LineType() As Integer
        Get
            Return mLineType
        End Get
        Set(ByVal value As Integer)
            mLineType = CByte(value)
        End Set
    End Property

    ''' <summary>
    ''' For a saved line, loads the rows whose MainOrderLineID is this line's id and points each of
    ''' them at this line's order. An unsaved line starts with an empty list. The list's validity
    ''' changes reuse the serial-number handler to revalidate this line.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Komponent linjer")> _
    Public ReadOnly Property SubOrderLines() As SmartList(Of OrderLine)
        Get

            If mSubOrderLines Is Nothing Then
                If mID > 0 Then
                    mSubOrderLines = New SmartList(Of OrderLine)("MainOrderLineID=" & mID)
                    For i As Integer = 0 To mSubOrderLines.Count - 1
                        If mSubOrderLines(i).mParentID = ISNullID(mParent, mParentID) Then
                            mSubOrderLines(i).mParent = mParent
                        Else
                            mSubOrderLines(i).SetParent(mParent)
                        End If
                    Next
                Else
                    mSubOrderLines = New SmartList(Of OrderLine)
                End If

                AddHandler mSubOrderLines.IsValidChanged, AddressOf SerialNumbersIsValid
            End If

            Return mSubOrderLines

        End Get
    End Property

    ''' <summary>
    ''' Builds short flags in a fixed order: T for text info, G for gift, K for a kit line (type 1
    ''' or 2), and S when the line's employee differs from the order's employee. A gift kit line
    ''' with info gives "TGK".
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Linjeinfo")> _
    Public ReadOnly Property LineInfo() As String
        Get
            Dim strReturn As String = String.Empty
            If Info <> String.Empty Then
                strReturn = "T"
            End If
            If mGift Then
                strReturn += "G"
            End If
            If (mLineType = 1 OrElse mLineType = 2) Then
                strReturn += "K"
            End If
            If ISNullID(mEmployee, mEmployeeID) <> Order.Employee.ID Then
                strReturn += "S"
            End If
            Return strReturn
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other dimension objects, Location is built with New instead of taken from the
    ''' cache, and no SetDenyCreate is applied.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Lager")> _
    Public ReadOnly Property Location() As Location
        Get
            If mLocation Is Nothing Then
                mLocation = New Location(mLocationID)
                AddHandler mLocation.IdChanged, AddressOf LocationChanged
            End If

            Return mLocation
        End Get
    End Property

    ''' <summary>
    ''' Taken from the cache with SetDenyCreate(True). Its IdChanged event runs ProjectChanged,
    ''' which refuses passive projects.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Prosjekt")> _
    Public ReadOnly Property Project() As Project
        Get
            If mProject Is Nothing Then
                mProject = Cache(Of Project).GetID(mProjectID)
                mProject.SetDenyCreate(True)
                AddHandler mProject.IdChanged, AddressOf ProjectChanged
            End If

            Return mProject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Avdeling")> _
    Public ReadOnly Property Department() As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = Cache(Of Department).GetID(mDepartmentID)
                mDepartment.SetDenyCreate(True)
                AddHandler mDepartment.IdChanged, AddressOf DepartmentChanged
            End If

            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Pointer, "", 80, "Objekt")> _
    Public ReadOnly Property AcObject() As AcObject
        Get
            If mAcObject Is Nothing Then
                mAcObject = Cache(Of AcObject).GetID(mAcObjectID)
                mAcObject.SetDenyCreate(True)
                AddHandler mAcObject.IdChanged, AddressOf AcObjectChanged
            End If

            Return mAcObject
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the cache by mSizeColorID. Its IdChanged event marks the line changed and
    ''' revalidates.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Pointer, "", 100, "Frg/str")> _
    Public ReadOnly Property SizeColor() As SizeColor
        Get
            If mSizeColor Is Nothing Then
                mSizeColor = Cache(Of SizeColor).GetID(mSizeColorID)
                AddHandler mSizeColor.IdChanged, AddressOf SizeColorChanged
            End If

            Return mSizeColor
        End Get
    End Property

    ''' <summary>
    ''' VAT base and percentage are read through CheckVatShouldUpdate, so the first read after a
    ''' load may recalculate prices.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Mva grunnlag")> _
    Public ReadOnly Property VatBase() As VatBase
        Get
            CheckVatShouldUpdate()
            Return mVatBase
        End Get
    End Property


    <ALTALIOAttribute(PropertyType.Normal, "", 50, "Mva%")> _
    Public ReadOnly Property VatPercentage() As Decimal
        Get
            CheckVatShouldUpdate()
            Return mVatPercentage
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Opprettet")> _
    Public Property OrderLineDate() As DateTime
        Get
            Return mOrderLineDate
        End Get
        Set(ByVal value As DateTime)
            If ChangeProperty(mOrderLineDate, value) Then
                OnPropertyChange("OrderLineDate")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Plukklisteinfo")> _
    Public Property PLInfo() As String
        Get
            Return mPLInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mPLInfo, value) Then
                OnPropertyChange("PLInfo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Ekstern referanse")> _
    Public Property ExternalRef() As String
        Get
            Return mExternalRef
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mExternalRef, value) Then
                OnPropertyChange("ExternalRef")
            End If
        End Set
    End Property

    ''' <summary>
    ''' All properties are notified because PartDelivered, AllDelivered and ToDeliver are derived
    ''' from this value.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "0.###", 60, "Levert")> _
    Public Property Delivered() As Decimal
        Get
            Return mDelivered
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mDelivered, value) Then
                OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' True while part of the quantity is delivered: a count of 10 with 4 delivered gives True, and
    ''' 10 delivered gives False.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 80, "Dellevert")>
    Public ReadOnly Property PartDelivered As Boolean
        Get
            Return mDelivered > 0 AndAlso ToDeliver > 0
        End Get
    End Property

    ''' <summary>
    ''' True when nothing remains to deliver. A line whose count is zero or negative therefore
    ''' counts as fully delivered.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 80, "Fullevert")>
    Public ReadOnly Property AllDelivered As Boolean
        Get
            Return ToDeliver <= 0
        End Get
    End Property


    <ALTALIOAttribute(PropertyType.Normal, "0.###", 60, "Rest")> _
    Public ReadOnly Property ToDeliver() As Decimal
        Get
            Return mCount - mDelivered
        End Get
    End Property

    ''' <summary>
    ''' Uses the size/colour's stock when one is set, otherwise the article's stock.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "0.###", 60, "Disponibelt")> _
    Public ReadOnly Property AvailiableStock() As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.AvailableStock
            Else
                Return Article.AvailableStock
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 60, "Saldo")> _
    Public ReadOnly Property Stock() As Decimal
        Get
            If ISNullID(mSizeColor, mSizeColorID) > 0 Then
                Return SizeColor.Stock
            Else
                Return Article.Stock
            End If
        End Get
    End Property
    ''' <summary>
    ''' Calls the stock query only when the article, size/colour or location id differs from the ids
    ''' cached in the fields above; otherwise it returns the stored figure.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 60, "Disp. aktuelt lager")> _
    Public ReadOnly Property AvailiableStockCurrentLocation() As Decimal
        Get
            If ISNullID(mArticle, mArticleID) <> mAvailiableStockCurrentLocationLastArticleId _
            OrElse ISNullID(mSizeColor, mSizeColorID) <> mAvailiableStockCurrentLocationLastSizeColorId _
            OrElse ISNullID(mLocation, mLocationID) <> mAvailiableStockCurrentLocationLastLocationId _
            Then
                mAvailiableStockCurrentLocationLastArticleId = Article.ID
                mAvailiableStockCurrentLocationLastLocationId = ISNullID(mLocation, mLocationID)
                mAvailiableStockCurrentLocationLastSizeColorId = ISNullID(mSizeColor, mSizeColorID)
                mAvailiableStockCurrentLocation = Article.GetAvailiableStock(ISNullID(mLocation, mLocationID), ISNullID(mSizeColor, mSizeColorID))
            End If
            Return mAvailiableStockCurrentLocation
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 60, "Saldo aktuelt lager")> _
    Public ReadOnly Property StockCurrentLocation() As Decimal
        Get
            If ISNullID(mArticle, mArticleID) <> mStockCurrentLocationLastArticleId _
            OrElse ISNullID(mSizeColor, mSizeColorID) <> mStockCurrentLocationLastSizeColorId _
            OrElse ISNullID(mLocation, mLocationID) <> mStockCurrentLocationLastLocationId _
            Then
                mStockCurrentLocationLastArticleId = Article.ID
                mStockCurrentLocationLastLocationId = ISNullID(mLocation, mLocationID)
                mStockCurrentLocationLastSizeColorId = ISNullID(mSizeColor, mSizeColorID)
                mStockCurrentLocation = Article.GetStock(ISNullID(mLocation, mLocationID), ISNullID(mSizeColor, mSizeColorID))
            End If
            Return mStockCurrentLocation
        End Get
    End Property

    ''' <summary>
    ''' The size/colour's supplier number is preferred unless it is blank; otherwise the article's
    ''' supplier number is returned.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 60, "Lev.varenr.")> _
    Public ReadOnly Property SupplierArticleNo() As String
        Get
            If (ISNullID(mSizeColor, mSizeColorID) > 0) AndAlso (Not String.IsNullOrWhiteSpace(SizeColor.SupplierArtNo)) Then
                Return SizeColor.SupplierArtNo
            End If

            Return Article.SupplierArticleNo
        End Get
    End Property

    ''' <summary>
    ''' Margin against list purchase price, in percent. For example, a net amount of 100 with a list
    ''' purchase price of 30 and a count of 2 gives 40. The setter solves the net amount the same
    ''' way NetCoverage does, with the same refusal for fixed-coverage articles.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "0.0", 70, "DG Kjøpslistepris")> _
    Public Property ListPurchasePriceCoverage() As Decimal
        Get
            If NetAmount <> 0 Then
                Return ((NetAmount - (Article.ListPurchasePrice * mCount)) / NetAmount) * 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Decimal)
            If mParent.Employee.CanChangePrice OrElse Me.NetPrice = 0 Then
                If mArticle.AveragePurchasePrice = 0 AndAlso mArticle.Coverage <> 100 Then
                    Throw New System.ComponentModel.WarningException("Kan ikke sette DG på en vare som har fast DG")
                Else
                    SetNetAmount(Article.ListPurchasePrice * mCount / (1 - (value / 100)), False)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Converts the net unit price into the customer's currency as price / rate × unit. With rate
    ''' 1050, unit 100 and NetPrice 210, the result is 20. Without a positive rate and unit, the
    ''' price is passed through unchanged. The setter goes through NetPrice, so its permission rule
    ''' applies.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Antatt valutapris")> _
    Public Property EstimatedCurrencyPrice() As Decimal
        Get
            If Order.Customer.Currency.ExchangeRate > 0 AndAlso Order.Customer.Currency.ExchangeUnit > 0 Then
                Return (mPrice / Order.Customer.Currency.ExchangeRate) * Order.Customer.Currency.ExchangeUnit
            Else
                Return mPrice
            End If
        End Get
        Set(value As Decimal)
            If Order.Customer.Currency.ExchangeRate > 0 AndAlso Order.Customer.Currency.ExchangeUnit > 0 Then
                NetPrice = (value * Order.Customer.Currency.ExchangeRate) / Order.Customer.Currency.ExchangeUnit
            Else
                NetPrice = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same conversion for the net amount. The setter goes through NetAmount, so a converted total
    ''' is also turned into a discount.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Antatt valutabeløp")> _
    Public Property EstimatedCurrencyAmount() As Decimal
        Get
            If Order.Customer.Currency.ExchangeRate > 0 AndAlso Order.Customer.Currency.ExchangeUnit > 0 Then
                Return (NetAmount / Order.Customer.Currency.ExchangeRate) * Order.Customer.Currency.ExchangeUnit
            Else
                Return NetAmount
            End If
        End Get
        Set(value As Decimal)
            If Order.Customer.Currency.ExchangeRate > 0 AndAlso Order.Customer.Currency.ExchangeUnit > 0 Then
                NetAmount = (value * Order.Customer.Currency.ExchangeRate) / Order.Customer.Currency.ExchangeUnit
            Else
                NetAmount = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A line with zero or negative quantity, or an article without stock control, always counts as
    ''' in stock. Otherwise the count is compared with total stock.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 80, "På lager")> _
    Public ReadOnly Property InStock() As Boolean
        Get
            If mCount > 0 AndAlso Article.StockControl Then
                If mCount > Stock Then
                    Return False
                End If
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Same test against the cached stock of the line's own location.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 80, "På aktuelt lager")> _
    Public ReadOnly Property InStockCurrentLocation() As Boolean
        Get
            If mCount > 0 AndAlso Article.StockControl Then
                If mCount > StockCurrentLocation Then
                    Return False
                End If
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Joins the serial numbers with ", ", including empty placeholders, so two placeholders give
    ''' ", ".
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Serienummer")> _
    Public ReadOnly Property SerialNumbersString() As String
        Get
            If SerialNumbers.Count > 0 Then
                Dim numbers(SerialNumbers.Count - 1) As String
                For i As Integer = 0 To SerialNumbers.Count - 1
                    numbers(i) = SerialNumbers(i).SerialNumber
                Next
                Return String.Join(", ", numbers)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' A Nothing value removes the key. The line is marked changed so SaveMe writes the metadata.
    ''' </summary>
    Public Sub PutMetadata(ByVal key As String, ByVal value As String)
        If mMetadata Is Nothing Then
            mMetadata = Metadata.FetchMetadata(Metadata.ObjectType.OrderlineMetadata, mID)
        End If

        If value Is Nothing Then
            mMetadata.Remove(key)
        Else
            mMetadata(key) = value
        End If
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        SetIsChanged(True)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing key. For a new line, metadata is fetched with mID 0.
    ''' </summary>
    Public Function GetMetadata(ByVal key As String) As String
        If mMetadata Is Nothing Then
            mMetadata = Metadata.FetchMetadata(Metadata.ObjectType.OrderlineMetadata, mID)
        End If

        Dim value As String
        If Not mMetadata.TryGetValue(key, value) Then
            Return Nothing
        End If

        Return value
    End Function

    ''' <summary>
    ''' Precedence is article, then the article's main group (department only), then the order. A
    ''' dimension that none of them sets keeps its current value.
    ''' </summary>
    Public Sub UpdateDepProAcObj()
        If Article.Department.ID > 0 Then
            Department.ID = Article.Department.ID
        ElseIf Article.MainGroup.Department.ID > 0 Then
            Department.ID = Article.MainGroup.Department.ID
        ElseIf Order.Department.ID > 0 Then
            Department.ID = Order.Department.ID
        End If

        If Article.Project.ID > 0 Then
            Project.ID = Article.Project.ID
        ElseIf Order.Project.ID > 0 Then
            Project.ID = Order.Project.ID
        End If

        If Article.AcObject.ID > 0 Then
            AcObject.ID = Article.AcObject.ID
        ElseIf Order.AcObject.ID > 0 Then
            AcObject.ID = Order.AcObject.ID
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the current article and re-applies it without changing which article is used.
    ''' Unlike SetArticleInternal, it keeps an existing size/colour, never raises PriceWanted,
    ''' derives the cost of fixed-coverage articles, and adds serial placeholders only when their
    ''' number differs from the count.
    ''' </summary>
    Public Sub ReloadArticle()
        mArticle.Fetch("ArticleID=" & mArticle.ID)
        If mArticle.ArticleGroup2.OrderLineRule.CheckValidity Then
            Dim valCust As New ValidCustomerArticleGroup2
            valCust.Fetch("CustomerID=" & Order.Customer.ID & " and ArticleGroup2ID=" & mArticle.ArticleGroup2.ID)
            If valCust.ID = 0 Then
                Throw New System.ComponentModel.WarningException("Kunden har ikke lov til å kjøpe denne varen!" & vbCrLf & mArticle.ArticleNo & " " & mArticle.Name)
            End If
        End If

        mDescription = mArticle.Name
        UpdateVatInfo()

        If mArticle.DescriptionToInfo Then
            mInfo = mArticle.Description
        End If

        If mArticle.UseSizeColor Then
            If ISNullID(mSizeColor, mSizeColorID) = 0 Then
                Dim e As New ChooseSizeColorEventArgs()
                e.Article = mArticle
                RaiseEvent ChooseSizeColor(Me, e)
                mSizeColorID = e.SizeColorID
                If Not mSizeColor Is Nothing Then mSizeColor.ID = mSizeColorID
            End If
            If SizeColor.ID > 0 Then
                mDescription &= " " & SizeColor.Color.Name & " " & SizeColor.Size.Name
            End If
        Else
            mSizeColorID = 0
            If Not mSizeColor Is Nothing Then mSizeColor.Clear()
        End If

        mCost = mArticle.AveragePurchasePrice
        ' Fixed-coverage articles have no purchase price, so cost comes from the net price.
        ' Coverage 0 makes the cost equal to the net price; with NetPrice 100 and Coverage 30 the
        ' cost is 70.
        If Article.AveragePurchasePrice = 0 And Article.Coverage <> 100 Then
            If Article.Coverage = 0 Then
                mCost = NetPrice
            Else
                mCost = NetPrice * (1 - (Article.Coverage / 100))
            End If
        End If

        OrderLineRule.ID = mArticle.ArticleGroup2.OrderLineRule.ID
        If mArticle.MainGroup.Department.ID > 0 Then
            Department.ID = mArticle.MainGroup.Department.ID
        End If
        If mArticle.Department.ID > 0 Then
            Department.ID = mArticle.Department.ID
        End If
        If mArticle.Project.ID > 0 Then
            Project.ID = mArticle.Project.ID
        End If
        If mArticle.AcObject.ID > 0 Then
            AcObject.ID = mArticle.AcObject.ID
        End If

        If mArticle.AskCostPrice AndAlso Not mArticle.StockControl Then
            Dim costArgs As New CostWantedEventArgs
            costArgs.Article = Article
            RaiseEvent CostWanted(Me, costArgs)
            mCost = costArgs.Price
        End If

        ' Re-applies the customer discount but does not ask for a price.
        ReloadPrice(True, False)

        If mLineType = 1 Then mLineType = 0
        If mLineType = 2 Then mLineType = 3

        RefreshSubOrderLines()

        If mArticle.SerialNumbers > SerialNumberType.None Then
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
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Chooses the unit price from a chain of candidates: the article's net price, or
    ''' AlternativePrice2 under alternative VAT; then a customer discount price; then an active
    ''' offer; then the alternative price. An offer or alternative price replaces the current
    ''' candidate only if it is below that candidate after the current discount, or if the article's
    ''' normal net price is lower than it, and it resets the discount to 0. ApplyDiscount controls
    ''' whether the customer discount percent is written; AskPrice allows the PriceWanted prompt.
    ''' </summary>
    Public Sub ReloadPrice(ByVal ApplyDiscount As Boolean, ByVal AskPrice As Boolean)
        Dim newPrice As Decimal?
        Dim newPriceType As OLPriceType

        ' AlternativePrice2 is used only for VAT-liable customers on lines with VAT, when the
        ' order, line rule or VAT type asks for the alternative rate and the posting group defines
        ' one.
        If Order.Customer.VatTax AndAlso mVatType <> VatType.None AndAlso (Order.AlternativeTax Or OrderLineRule.ReducedVat Or mVatType = VatType.Alternative) AndAlso Article.PostingGroup.AlternativeVatDefined() AndAlso Article.AlternativePrice2 <> 0 Then
            newPrice = Article.AlternativePrice2
            newPriceType = OLPriceType.AlternativeVat
        ElseIf Article.NetPrice <> 0 Then
            newPrice = Article.NetPrice
        End If

        Dim discountChanged As Boolean
        ' The quantity is passed along, and SetCount calls ReloadPrice again when the customer
        ' discount found for the new quantity differs from the old one.
        Dim custDiscount As CustomerDiscount = Order.GetCustomerDiscount(Article, mCount)
        Dim priceChanged As Boolean
        Dim discountPrice As Decimal

        If custDiscount IsNot Nothing Then
            ' The price source is adjusted by PriceAdjustment percent. A CostPrice of 80 with +25
            ' gives 100, and a NetPrice of 200 with -10 gives 180. A result of 0 is ignored and
            ' the earlier candidate stays.
            If custDiscount.PriceType > 0 Then
                Select Case custDiscount.PriceType
                    Case CustDiscPriceType.NetPrice
                        discountPrice = Article.NetPrice * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.CostPrice
                        discountPrice = Article.CostPrice * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.AlternativePrice2
                        discountPrice = Article.AlternativePrice2 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.PurchasePrice
                        discountPrice = Article.PurchasePrice * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.SuggestedPrice
                        discountPrice = Article.SuggestedPrice * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.AlternativePrice
                        discountPrice = Article.AlternativePrice * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.AveragePurchasePrice
                        discountPrice = Article.AveragePurchasePrice * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price1
                        discountPrice = Article.Price1 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price2
                        discountPrice = Article.Price2 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price3
                        discountPrice = Article.Price3 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price4
                        discountPrice = Article.Price4 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price5
                        discountPrice = Article.Price5 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price6
                        discountPrice = Article.Price6 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price7
                        discountPrice = Article.Price7 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price8
                        discountPrice = Article.Price8 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price9
                        discountPrice = Article.Price9 * (100 + custDiscount.PriceAdjustment) / 100
                    Case CustDiscPriceType.Price10
                        discountPrice = Article.Price10 * (100 + custDiscount.PriceAdjustment) / 100
                End Select

                If discountPrice <> 0 Then
                    newPrice = discountPrice
                    newPriceType = OLPriceType.CustomerDiscount
                End If
            End If

            ' The customer discount percent is written only when asked for, and articles flagged
            ' NoDiscount are forced to 0.
            If ApplyDiscount Then
                If Article.NoDiscount Then
                    If SetDiscountInternal(0, OLDiscountType.CustomerDiscount) Then discountChanged = True
                Else
                    If SetDiscountInternal(custDiscount.Discount, OLDiscountType.CustomerDiscount) Then discountChanged = True
                End If
            End If
        Else
            ' Without a customer discount, an earlier discount is reset to 0 when ApplyDiscount is
            ' set.
            If ApplyDiscount AndAlso SetDiscountInternal(0, OLDiscountType.CustomerDiscount) Then discountChanged = True
        End If

        ' The offer applies only inside its start and stop dates. dayFlags maps DayOfWeek (Sunday
        ' is 0) to bits: Monday 1, Tuesday 2, up to Saturday 32 and Sunday 64. LimitOfferPrice 0,
        ' or only UseFromToHours, means every day. With that flag, the time-of-day window from the
        ' start and stop values must also contain the current time. Example: flags 5 allow Mondays
        ' and Wednesdays.
        If Article.StartOfferPrice <= DateTime.Now AndAlso Article.StopOfferPrice >= DateTime.Now Then
            Dim dayFlags As Integer() = {64, 1, 2, 4, 8, 16, 32}
            If (Article.LimitOfferPrice = 0 OrElse Article.LimitOfferPrice = LimitOfferPrice.UseFromToHours) OrElse (CInt(Article.LimitOfferPrice) And dayFlags(CInt(DateTime.Today.DayOfWeek))) > 0 Then
                If (Article.LimitOfferPrice And LimitOfferPrice.UseFromToHours) <> LimitOfferPrice.UseFromToHours OrElse (Article.StartOfferPrice.TimeOfDay <= Now.TimeOfDay AndAlso Article.StopOfferPrice.TimeOfDay >= Now.TimeOfDay) Then
                    ' The comparison uses the discount as it stands at this point. With a
                    ' candidate of 100 and 20 percent discount the bar is 80: an offer of 75 wins,
                    ' and an offer of 90 wins only if the article's net price is below 90.
                    If Article.OfferPrice < newPrice.GetValueOrDefault(0) * (100 - Discount) / 100 OrElse Article.NetPrice < Article.OfferPrice Then
                        newPrice = Article.OfferPrice
                        newPriceType = OLPriceType.Offer
                        If SetDiscountInternal(0, OLDiscountType.Unknown) Then discountChanged = True
                    End If
                End If
            End If
        End If

        If Order.UseAlternativePrice OrElse OrderLineRule.UseAlternativePrice Then
            If Article.AlternativePrice <> 0 OrElse Article.DoNotAskForPrice Then
                If Article.AlternativePrice < newPrice.GetValueOrDefault(0) * (100 - Discount) / 100 OrElse Article.NetPrice < Article.AlternativePrice Then
                    newPrice = Article.AlternativePrice
                    newPriceType = OLPriceType.Alternative
                    If SetDiscountInternal(0, OLDiscountType.Unknown) Then discountChanged = True
                End If
            End If
        End If

        priceChanged = False
        ' Nothing is written when there is no candidate and a net price already exists, so manual
        ' prices survive. A missing or zero candidate opens the PriceWanted prompt when allowed.
        ' The answered price is written as net or gross as the handler says, and it is written
        ' back to the article when UpdateOutPrice is set.
        If newPrice.HasValue OrElse NetPrice = 0 Then
            If (Not newPrice.HasValue OrElse newPrice.Value = 0) AndAlso Not Article.DoNotAskForPrice AndAlso AskPrice Then
                Dim priceArgs As New PriceWantedEventArgs()
                priceArgs.Article = Article
                RaiseEvent PriceWanted(Me, priceArgs)
                If priceArgs.ExVat Then
                    priceChanged = SetNetPriceInternal(priceArgs.Price, OLPriceType.Manual)
                Else
                    priceChanged = SetPriceInternal(priceArgs.Price, OLPriceType.Manual)
                End If

                If NetPrice <> 0 And Article.UpdateOutPrice Then
                    Article.NetPrice = NetPrice
                    Article.Save()
                End If
            Else
                If newPrice.HasValue Then
                    ' On orders edited in gross prices, the net candidate is converted to gross
                    ' and rounded to 2 decimals before being stored, so the gross unit price has
                    ' exactly two decimals.
                    If mParent IsNot Nothing AndAlso mParent.GetUseGrossPrice() Then
                        priceChanged = SetPriceInternal(Math.Round(DRANEVEX.PostingGroup.ToVatPrice(newPrice.Value, VatPercentage, VatBase, CostPrice), 2), newPriceType)
                    Else
                        priceChanged = SetNetPriceInternal(newPrice.Value, newPriceType)
                    End If
                End If
            End If
        End If

        ' Surcharges from alternatives are restored after a price change. When Info or PLInfo
        ' contains text such as "Extra (15 kr)" for an alternative with PriceChange 15, 15 is
        ' added to the gross price again.
        If priceChanged Then
            If (Not String.IsNullOrEmpty(mInfo) OrElse Not String.IsNullOrEmpty(mPLInfo)) AndAlso (Article.Alternatives.Count > 0 OrElse Article.MainGroup.Alternatives.Count > 0) Then
                For Each articleAlternative As ArticleAlternative In Article.Alternatives
                    If articleAlternative.PriceChange <> 0 Then
                        If mInfo.Contains(articleAlternative.Alternative & " (" & articleAlternative.PriceChange & " kr)") OrElse mPLInfo.Contains(articleAlternative.Alternative & " (" & articleAlternative.PriceChange & " kr)") Then
                            SetPriceInternal(Price + articleAlternative.PriceChange, mPriceType)
                        End If
                    End If
                Next
                For Each groupAlternative As ArticleGroupAlternative In Article.MainGroup.Alternatives
                    If groupAlternative.PriceChange <> 0 Then
                        If mInfo.Contains(groupAlternative.Alternative & " (" & groupAlternative.PriceChange & " kr)") OrElse mPLInfo.Contains(groupAlternative.Alternative & " (" & groupAlternative.PriceChange & " kr)") Then
                            SetPriceInternal(Price + groupAlternative.PriceChange, mPriceType)
                        End If
                    End If
                Next
            End If
            OnPropertyChange(String.Empty)
        ElseIf discountChanged Then
            If SetAmounts(mParent Is Nothing OrElse Not mParent.GetUseGrossPrice()) Then
                OnPropertyChange(String.Empty)
            Else
                OnPropertyChange("Discount")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads every configured search order into the shared array. An empty table leaves the
    ''' previous array in place.
    ''' </summary>
    Public Shared Sub UpdateArticleSearchOrder()
        Dim searchOrders As New SmartList(Of OrderLineArticleNoSearchOrder)(True)
        If searchOrders.Count > 0 Then
            Dim newSearchOrder(searchOrders.Count - 1) As OrderLineArticleSearchOrderEnum
            For i As Integer = 0 To searchOrders.Count - 1
                newSearchOrder(i) = searchOrders(i).SearchField
            Next
            mArticleNoSearchOrder = newSearchOrder
        End If
    End Sub

    ''' <summary>
    ''' Sets the quantity and reacts to it: loyalty rebooking, re-evaluating the customer discount,
    ''' amounts, kit splitting, serial placeholders, the extra article, add-on articles and sub-line
    ''' counts. addExtraAtricle False suppresses only the extra article; add-ons still run.
    ''' Notifications are switched off during the work and raised once at the end.
    ''' </summary>
    Public Sub SetCount(ByVal value As Decimal, ByVal addExtraAtricle As Boolean)
        Dim netTotal As Decimal
        Dim grossTotal As Decimal

        If Convert.ToDouble(value) > 99999999.999 Then
            Throw New OverflowException("Kan ikke sette høyere antall enn 99 999 999,999")
        End If

        ' Extra and add-on lines are added for the difference only, so raising 2 to 5 adds 3.
        ' signChanged compares Math.Sign values with Xor: equal signs give 0, while 1 and -1, or 0
        ' and 1, give non-zero.
        Dim countDiff As Decimal = value - mCount
        Dim signChanged As Boolean = (Math.Sign(value) Xor Math.Sign(mCount)) <> 0
        ' The discount is looked up before the change so that crossing a quantity break triggers
        ' ReloadPrice. The two results are compared with Object.Equals.
        Dim previousCustomerDiscount As CustomerDiscount = mParent.GetCustomerDiscount(Article, mCount)

        If ChangeProperty(mCount, value) Then
            CheckLoyalty()
            SetRaisePropertyChanged(False)

            Dim currentCustomerDiscount As CustomerDiscount = mParent.GetCustomerDiscount(Article, mCount)
            If Not Object.Equals(previousCustomerDiscount, currentCustomerDiscount) Then
                ReloadPrice(True, False)
            End If

            ' SetAmounts already recalculates combo discounts when an amount changed. This call
            ' covers the case where nothing moved.
            If Not SetAmounts(mParent Is Nothing OrElse Not mParent.GetUseGrossPrice()) Then
                mParent.RecalculateComboDiscounts(ISNullID(mArticle, mArticleID))
            End If

            ' A top-level split kit is replaced by its flattened components as separate top-level
            ' lines. Components 1 to n become new lines and this line becomes component 0. Unless
            ' the parts are cheaper separately, the totals are then scaled to the kit price.
            ' Example: a kit net target of 100 and parts totalling 125 give a factor of 0.8. Each
            ' new line is scaled, and this line takes what is left of the target, so rounding
            ' lands here.
            If mLineType = 1 AndAlso Article.SellAsComponents AndAlso Article.SplitComponent AndAlso Article.Components.Count > 0 Then
                Dim components As New SmartList(Of Component)
                MakeComponentList(components, Article.Components)
                Dim netTarget As Decimal = NetPrice * value
                Dim grossTarget As Decimal = Price * value
                Dim newLines As New List(Of OrderLine)
                Dim line As OrderLine
                Dim factor As Decimal

                For i As Integer = 1 To components.Count - 1
                    line = mParent.OrderLines.AddNew()
                    line.ArticleNo = components(i).Article.ArticleNo
                    line.Count = components(i).Count * value
                    grossTotal += line.Amount
                    netTotal += line.NetAmount
                    newLines.Add(line)
                Next

                ' The count is zeroed before the article switch, so the following Count assignment
                ' starts from 0 rather than from the kit's quantity.
                mCount = 0
                ArticleNo = components(0).Article.ArticleNo
                Count = components(0).Count * value
                grossTotal += Amount
                netTotal += NetAmount

                If mParent IsNot Nothing AndAlso mParent.GetUseGrossPrice() Then
                    If grossTotal < grossTarget Then
                        If mParent IsNot Nothing Then
                            mParent.SendGuiNotification(New GuiNotification("Komponentene var billigere for kunden kjøpt separat, så de er lagt inn som om de var kjøpt hver for seg", "Billigere for kunden!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation))
                        End If
                    Else
                        factor = grossTarget / grossTotal
                        For Each line In newLines
                            line.SetAmountInternal(line.Amount * factor, True, False)
                            grossTarget -= line.Amount
                        Next
                        SetAmountInternal(grossTarget, True, False)
                    End If
                Else
                    If netTotal < netTarget Then
                        If mParent IsNot Nothing Then
                            mParent.SendGuiNotification(New GuiNotification("Komponentene var billigere for kunden kjøpt separat, så de er lagt inn som om de var kjøpt hver for seg", "Billigere for kunden!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation))
                        End If
                    Else
                        factor = netTarget / netTotal
                        For Each line In newLines
                            line.SetNetAmountInternal(line.NetAmount * factor, True, False)
                            line.OnPropertyChange(String.Empty)
                            netTarget -= line.NetAmount
                        Next
                        SetNetAmountInternal(netTarget, True, False)
                    End If
                End If

                SetRaisePropertyChanged(True)
                OnPropertyChange(String.Empty)
                Return
            End If

            ' Serial numbers are kept in step with the absolute count except on webshop orders.
            ' Surplus entries are removed blanks first, then from the end, and missing ones are
            ' added as placeholders. After a sign change, each number is assigned to itself so the
            ' serial number's setter runs again against the new direction.
            If Order.OrderType <> OrderType.Webshop AndAlso Article.SerialNumbers > SerialNumberType.None Then
                If SerialNumbers.Count > Math.Abs(mCount) Then
                    For i As Integer = mSerialNumbers.Count - 1 To 0 Step -1
                        If SerialNumbers(i).SerialNumber = String.Empty Then
                            SerialNumbers.RemoveAt(i)
                        End If
                    Next
                    If SerialNumbers.Count > Math.Abs(mCount) Then
                        For i As Integer = mSerialNumbers.Count - 1 To CInt(Math.Abs(mCount)) Step -1
                            SerialNumbers.RemoveAt(i)
                        Next
                    End If
                End If

                If signChanged Then
                    For Each sn As SerialNumber In SerialNumbers
                        sn.SerialNumber = sn.SerialNumber
                    Next
                End If

                If SerialNumbers.Count < Math.Abs(mCount) Then
                    Do While SerialNumbers.Count < Math.Abs(mCount)
                        SerialNumbers.AddNew()
                    Loop
                End If

                If SerialNumbers.Count <> 0 Then
                    RaiseEvent SerialNumbersWanted(Me)
                End If
            End If

            ' Only top-level lines add an extra article. ExtraArticlePrice "10%" with a net unit
            ' price of 250 gives 25, and a plain number is used as a fixed price. An empty or
            ' unreadable value lets the order choose the price. The count is countDiff, so
            ' reducing the main line adds a negative extra line.
            If mLineType < 2 Then
                If addExtraAtricle AndAlso Article.ExtraArticle.ArticleNo <> String.Empty Then
                    If Article.ExtraArticlePrice <> String.Empty Then
                        If Article.ExtraArticlePrice.Contains("%") Then
                            Dim percent As Decimal
                            If Decimal.TryParse(Article.ExtraArticlePrice.Substring(0, Article.ExtraArticlePrice.IndexOf("%")), percent) Then
                                mParent.AddOrderLine(Article.ExtraArticle.ArticleNo, countDiff, ISNullID(mEmployee, mEmployeeID), mPrice * percent / 100)
                            Else
                                mParent.AddOrderLine(Article.ExtraArticle.ArticleNo, countDiff, ISNullID(mEmployee, mEmployeeID))
                            End If
                        Else
                            Dim extraPrice As Decimal
                            If Decimal.TryParse(Article.ExtraArticlePrice, extraPrice) Then
                                mParent.AddOrderLine(Article.ExtraArticle.ArticleNo, countDiff, ISNullID(mEmployee, mEmployeeID), extraPrice)
                            Else
                                mParent.AddOrderLine(Article.ExtraArticle.ArticleNo, countDiff, ISNullID(mEmployee, mEmployeeID))
                            End If
                        End If
                    Else
                        mParent.AddOrderLine(Article.ExtraArticle.ArticleNo, countDiff, ISNullID(mEmployee, mEmployeeID))
                    End If
                End If
            End If

            ' Each addition collects candidate articles, either one article or every article in a
            ' group. Their NetPrice is overridden in memory according to the price type and the
            ' user chooses through ChooseArticle. additionLines maps each offered article back to
            ' its addition line, so an article listed twice in one addition throws on Add.
            If mLineType < 2 AndAlso Article.ArticleAdditions.Count > 0 Then
                For Each addition As ArticleAddition In Article.ArticleAdditions
                    Dim additionLines As New Dictionary(Of Article, ArticleAdditionLine)
                    Dim additionArticles As New SmartList(Of Article)

                    For Each additionLine As ArticleAdditionLine In addition.ArticleAdditionLines
                        If additionLine.Article.ID > 0 Then
                            Select Case additionLine.PriceType
                                Case ArticleAdditionLine.PriceTypeEnum.Normal
                                    additionLine.Article.NetPrice = additionLine.Price
                                Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice, ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                    If additionLine.Price <> 0 Then
                                        additionLine.Article.NetPrice = additionLine.Price
                                    End If
                            End Select
                            additionArticles.Add(additionLine.Article)
                            additionLines.Add(additionLine.Article, additionLine)
                        Else
                            For Each groupArticle As Article In New SmartList(Of Article)("ArticleGroup2Id=" & additionLine.ArticleGroup2.ID)
                                Select Case additionLine.PriceType
                                    Case ArticleAdditionLine.PriceTypeEnum.Normal
                                        groupArticle.NetPrice = additionLine.Price
                                    Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice, ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                        If additionLine.Price <> 0 Then
                                            groupArticle.NetPrice = additionLine.Price
                                        End If
                                End Select
                                additionArticles.Add(groupArticle)
                                additionLines.Add(groupArticle, additionLine)
                            Next
                        End If
                    Next

                    If additionArticles.Count > 0 Then
                        Dim chooseArgs As New ChooseArticleEventArgs(additionArticles)
                        chooseArgs.Message = addition.Info
                        Select Case addition.AdditionType
                            Case ArticleAddition.AdditionTypeEnum.Normal
                                chooseArgs.SelectionType = ChooseArticleEventArgs.SelectionTypeEnum.Normal
                            Case ArticleAddition.AdditionTypeEnum.Required
                                chooseArgs.SelectionType = ChooseArticleEventArgs.SelectionTypeEnum.Required
                            Case ArticleAddition.AdditionTypeEnum.MultiSelect
                                chooseArgs.SelectionType = ChooseArticleEventArgs.SelectionTypeEnum.Multi
                        End Select

                        RaiseEvent ChooseArticle(Me, chooseArgs)

                        If chooseArgs.SelectedCounts IsNot Nothing Then
                            ' Add-on count = selected × the line's Count (if above 0) × the
                            ' article Factor (if ApplyFactor) × countDiff, rounded to 1 decimal.
                            ' For example, 2 × 3 × 0.5 × 1 gives 3.0. In multi-select, both
                            ' add-to-main and set-as-main price types add price × count to the
                            ' main line's net price and place the add-on at price 0.
                            For Each selected As KeyValuePair(Of Article, Integer) In chooseArgs.SelectedCounts
                                Dim addCount As Decimal = selected.Value
                                If additionLines(selected.Key).Count > 0 Then
                                    addCount *= additionLines(selected.Key).Count
                                End If
                                If additionLines(selected.Key).ApplyFactor AndAlso selected.Key.Factor > 0 Then
                                    addCount *= selected.Key.Factor
                                End If

                                Dim addPrice As Decimal? = Nothing
                                Select Case additionLines(selected.Key).PriceType
                                    Case ArticleAdditionLine.PriceTypeEnum.Normal
                                        addPrice = additionLines(selected.Key).Price
                                    Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice, ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                        addPrice = 0
                                        If additionLines(selected.Key).Price = 0 Then
                                            SetNetPriceInternal(NetPrice + selected.Key.NetPrice * addCount, mPriceType)
                                        Else
                                            SetNetPriceInternal(NetPrice + additionLines(selected.Key).Price * addCount, mPriceType)
                                        End If
                                End Select

                                addCount = Math.Round(addCount * countDiff, 1)
                                If addPrice.HasValue Then
                                    mParent.AddOrderLine(selected.Key.ArticleNo, addCount, ISNullID(mEmployee, mEmployeeID), addPrice)
                                Else
                                    mParent.AddOrderLine(selected.Key.ArticleNo, addCount, ISNullID(mEmployee, mEmployeeID))
                                End If
                            Next
                        ElseIf chooseArgs.Article IsNot Nothing Then
                            ' A single pick counts as one. Here SetAsMainArticlePrice replaces the
                            ' main net price instead of adding to it, and Normal uses the addition
                            ' line's own price.
                            Dim addCount As Decimal = 1
                            Dim addPrice As Decimal? = Nothing
                            If additionLines(chooseArgs.Article).Count > 0 Then
                                addCount *= additionLines(chooseArgs.Article).Count
                            End If
                            If additionLines(chooseArgs.Article).ApplyFactor AndAlso chooseArgs.Article.Factor > 0 Then
                                addCount *= chooseArgs.Article.Factor
                            End If

                            Select Case additionLines(chooseArgs.Article).PriceType
                                Case ArticleAdditionLine.PriceTypeEnum.AddToMainArticlePrice
                                    addPrice = 0
                                    If additionLines(chooseArgs.Article).Price = 0 Then
                                        SetNetPriceInternal(NetPrice + chooseArgs.Article.NetPrice * addCount, mPriceType)
                                    Else
                                        SetNetPriceInternal(NetPrice + additionLines(chooseArgs.Article).Price * addCount, mPriceType)
                                    End If
                                Case ArticleAdditionLine.PriceTypeEnum.Normal
                                    addPrice = additionLines(chooseArgs.Article).Price
                                Case ArticleAdditionLine.PriceTypeEnum.SetAsMainArticlePrice
                                    addPrice = 0
                                    SetNetPriceInternal(additionLines(chooseArgs.Article).Price, mPriceType)
                            End Select

                            addCount = Math.Round(addCount * countDiff, 1)
                            If addPrice.HasValue Then
                                mParent.AddOrderLine(chooseArgs.Article.ArticleNo, addCount, ISNullID(mEmployee, mEmployeeID), addPrice)
                            Else
                                mParent.AddOrderLine(chooseArgs.Article.ArticleNo, addCount, ISNullID(mEmployee, mEmployeeID))
                            End If
                        End If
                    End If
                Next
            End If

            ' Sub-line counts follow the new quantity before the final validation and the single
            ' notification.
            RefreshSubOrderLinesCount()
            ValidateMe()
            SetRaisePropertyChanged(True)
            OnPropertyChange(String.Empty)
        End If
    End Sub

#End Region

#Region "Private functions"

    ''' <summary>
    ''' VAT type comes from the order's rule for the article. The percentage is the posting group's
    ''' rate, or 0 when the order is tax exempt, the customer is not VAT-liable or the type is None.
    ''' The alternative rate is used when the order, line rule or type asks for it. The result is
    ''' True if any of the three values changed.
    ''' </summary>
    Private Function UpdateVatInfo() As Boolean
        Dim changed As Boolean = False
        changed = ChangeProperty(mVatType, Order.GetVatRule(Article).VatType)
        If ChangeProperty(mVatBase, Article.VatBase) Then changed = True
        If ChangeProperty(mVatPercentage, Article.PostingGroup.GetPercentage(Not Order.TaxExemption AndAlso Order.Customer.VatTax AndAlso mVatType <> VatType.None, Order.AlternativeTax OrElse OrderLineRule.ReducedVat OrElse mVatType = VatType.Alternative)) Then changed = True
        Return changed
    End Function

    ''' <summary>
    ''' Recomputes the gross price from the net price; the gross value is rounded to 2 decimals only
    ''' on gross-price orders.
    ''' </summary>
    Private Sub UpdateGrossPrice()
        If mParent Is Nothing OrElse Not mParent.GetUseGrossPrice() Then
            SetPriceInternal(DRANEVEX.PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice), mPriceType)
        Else
            SetPriceInternal(Math.Round(DRANEVEX.PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice), 2), mPriceType)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the price side the order edits. Net orders re-apply the net price so the gross price
    ''' follows the new VAT, and gross orders re-apply the gross price so the net price follows.
    ''' </summary>
    Private Sub UpdatePrice()
        If mParent Is Nothing OrElse Not mParent.GetUseGrossPrice() Then
            SetNetPriceInternal(NetPrice, mPriceType)
        Else
            SetPriceInternal(Price, mPriceType)
        End If
    End Sub

    ''' <summary>
    ''' VAT is re-evaluated only for unprotected top-level lines on offers or on credits not yet
    ''' invoiced; other lines keep their stored VAT. Articles without a net price keep the line's
    ''' price, while others re-run ReloadPrice without touching the discount. Sub-lines then take
    ''' over the new VAT.
    ''' </summary>
    Private Function SetVatPercentageInternal() As Boolean
        If LineType < 2 Then
            If Not [Protected] Then
                If Order.OrderType = OrderType.None OrElse (Order.OrderType = OrderType.Credit AndAlso Order.InvoiceNo = 0) Then
                    If UpdateVatInfo() Then

                        If Article.NetPrice = 0 Then
                            UpdatePrice()
                        Else
                            ReloadPrice(False, False)
                        End If

                        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Vat)
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Double-checked under mVatLock, so concurrent readers run the refresh once. The flag is
    ''' cleared after the refresh, which means a getter reached during the refresh runs it again.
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

    Public Sub SetVatPercentage()
        If SetVatPercentageInternal() Then
            OnPropertyChange(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Uses the percentage of the order's VAT specification with the largest base, or 25 when there
    ''' is no specification. Only the percentage changes; amounts are not recalculated here.
    ''' </summary>
    Public Sub SetVatPercentageToOrderMajority()
        Dim vatPercentage As Decimal = 25

        If Not mParent Is Nothing AndAlso mParent.VatSpecification.Count > 0 Then
            vatPercentage = (From x As VatSpecification In mParent.VatSpecification
                            Order By x.Base).Last.Percentage
        End If

        If ChangeProperty(mVatPercentage, vatPercentage) Then
            OnPropertyChange(String.Empty)
        End If
    End Sub

    Public Sub SetSortOrder(ByVal value As Integer)
        If mSortOrder <> value Then
            mSortOrder = value
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Prices are reloaded only for articles that have an alternative price.
    ''' </summary>
    Public Sub AlternativePriceChange()
        If Me.Article.AlternativePrice <> 0 Then
            ReloadPrice(True, False)
        End If
    End Sub

#Region "Discount"
    ''' <summary>
    ''' Articles flagged NoDiscount ignore the call. Manual changes are logged with the old and new
    ''' percent and the gross amount difference.
    ''' </summary>
    Public Sub SetDiscount(ByVal value As Decimal, ByVal dt As OLDiscountType)
        If Not Article.NoDiscount Then
            Dim temp As Decimal = mDiscount
            Dim tempAmount As Decimal = mGrossAmount
            If SetDiscountInternal(value, dt) Then
                If Not SetAmounts(mParent Is Nothing OrElse Not mParent.GetUseGrossPrice()) Then
                    mParent.RecalculateComboDiscounts(ISNullID(mArticle, mArticleID))
                End If
                If dt = OLDiscountType.Manual Then
                    Try
                        Log.WriteLog(LogTypeEnum.DiscountChanged, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, temp.ToString("0.#") & " -> " & mDiscount.ToString("0.#") & vbNewLine & String.Format("{0}x{1} {2} a {3}", Count, ArticleNo, Description, Price), mGrossAmount - tempAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                End If
                OnPropertyChange(String.Empty)
            End If
        End If
    End Sub

#End Region

    Private Function SetDiscountInternal(ByVal value As Decimal, ByVal dt As OLDiscountType) As Boolean
        If ChangeProperty(mDiscount, value) Then
            mDiscountType = dt
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The manual flag is set for top-level lines (type 0 or 1), so sub-line edits get the Unknown
    ''' type. Only type 0 logs the amount change.
    ''' </summary>
    Public Sub SetNetAmount(ByVal value As Decimal, ByVal updateDiscount As Boolean)
        Dim tempAmount As Decimal = mGrossAmount
        If SetNetAmountInternal(value, updateDiscount, mLineType <= 1) Then
            If mLineType = 0 Then
                If mGrossAmount < tempAmount Then
                    Try
                        Log.WriteLog(LogTypeEnum.AmountReduced, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), tempAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                ElseIf mGrossAmount > tempAmount Then
                    Try
                        Log.WriteLog(LogTypeEnum.AmountIncreased, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), mGrossAmount - tempAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                End If
            End If
            OnPropertyChange(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing at 100 percent discount or zero quantity, since the unit price cannot be
    ''' derived then. The net total is rounded to 2 decimals and the gross total derived from it.
    ''' With updateDiscount and a net unit price, discount = 100 - net/(count × price) × 100: price
    ''' 200, count 2 and net 340 give 15. An out-of-range result, or updateDiscount False, sets the
    ''' unit price instead: 340 / 0.85 / 2 = 200.
    ''' </summary>
    Private Function SetNetAmountInternal(ByVal value As Decimal, ByVal updateDiscount As Boolean, ByVal manual As Boolean) As Boolean
        If Discount <> 100 AndAlso mCount <> 0 Then
            If ChangeProperty(mNetAmount, Math.Round(value, 2, MidpointRounding.AwayFromZero)) Then
                mGrossAmount = Math.Round(DRANEVEX.PostingGroup.ToVatPrice(NetAmount, VatPercentage, VatBase, Cost), 2, MidpointRounding.AwayFromZero)
                If updateDiscount AndAlso mPrice <> 0 Then
                    Dim newDiscount As Decimal = (100 - ((((mNetAmount * 100) / mCount) / mPrice)))
                    If (Convert.ToDouble(newDiscount) > 999999999.99 OrElse Convert.ToDouble(newDiscount) < -999999999.99) Then
                        mPrice = ((mNetAmount / (1 - (mDiscount / 100))) / mCount)
                        If manual Then
                            mPriceType = OLPriceType.Manual
                        Else
                            mPriceType = OLPriceType.Unknown
                        End If
                    Else
                        If manual Then
                            SetDiscountInternal(newDiscount, OLDiscountType.Manual)
                        Else
                            SetDiscountInternal(newDiscount, OLDiscountType.Unknown)
                        End If
                    End If

                Else
                    mPrice = ((mNetAmount / (1 - (Discount / 100))) / mCount)
                    If manual Then
                        mPriceType = OLPriceType.Manual
                    Else
                        mPriceType = OLPriceType.Unknown
                    End If
                End If
                ' The gross unit price is rebuilt from the new net price, and fixed-coverage cost
                ' follows it before the sub-lines are repriced.
                mGrossPrice = DRANEVEX.PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice)

                If Article.AveragePurchasePrice = 0 And Article.Coverage <> 100 Then
                    If Article.Coverage = 0 Then
                        mCost = NetPrice
                    Else
                        mCost = NetPrice * (1 - (Article.Coverage / 100))
                    End If
                End If
                UpdateSubOrderLinesPrices()
                Return True
            End If
        End If
        Return False

    End Function

    Public Function GetPriceType() As OLPriceType
        Return mPriceType
    End Function
    Public Function GetDiscountType() As OLDiscountType
        Return mDiscountType
    End Function

    ''' <summary>
    ''' The gross mirror of SetNetAmountInternal. One difference: at 100 percent discount it still
    ''' runs when updateDiscount is set, so a new total can lift a free line back to a discounted
    ''' price.
    ''' </summary>
    Private Function SetAmountInternal(ByVal value As Decimal, ByVal updateDiscount As Boolean, ByVal manual As Boolean) As Boolean

        If mCount <> 0 AndAlso (Discount <> 100 OrElse updateDiscount) Then
            If ChangeProperty(mGrossAmount, Math.Round(value, 2, MidpointRounding.AwayFromZero)) Then
                mNetAmount = Math.Round(DRANEVEX.PostingGroup.ToNetPrice(Amount, VatPercentage, VatBase, Cost), 2, MidpointRounding.AwayFromZero)
                If updateDiscount AndAlso mPrice <> 0 Then
                    Dim newDiscount As Decimal = (100 - ((((mNetAmount * 100) / mCount) / mPrice)))
                    If (Convert.ToDouble(newDiscount) > 999999999.99 OrElse Convert.ToDouble(newDiscount) < -999999999.99) Then
                        mPrice = ((mNetAmount / (1 - (mDiscount / 100))) / mCount)
                        If manual Then
                            mPriceType = OLPriceType.Manual
                        Else
                            mPriceType = OLPriceType.Unknown
                        End If
                    Else
                        If manual Then
                            SetDiscountInternal(newDiscount, OLDiscountType.Manual)
                        Else
                            SetDiscountInternal(newDiscount, OLDiscountType.Unknown)
                        End If
                    End If
                Else
                    mPrice = ((NetAmount / (1 - (Discount / 100))) / mCount)
                    If manual Then
                        mPriceType = OLPriceType.Manual
                    Else
                        mPriceType = OLPriceType.Unknown
                    End If
                End If
                mGrossPrice = DRANEVEX.PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice)

                If Article.AveragePurchasePrice = 0 And Article.Coverage <> 100 Then
                    If Article.Coverage = 0 Then
                        mCost = NetPrice
                    Else
                        mCost = NetPrice * (1 - (Article.Coverage / 100))
                    End If
                End If
                UpdateSubOrderLinesPrices()

                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Always passes manual as True, so even sub-line totals set here get the Manual type.
    ''' </summary>
    Public Sub SetAmount(ByVal value As Decimal, ByVal updateDiscount As Boolean)
        Dim tempAmount As Decimal = mGrossAmount
        If SetAmountInternal(value, updateDiscount, True) Then
            If mLineType = 0 Then
                If mGrossAmount < tempAmount Then
                    Try
                        Log.WriteLog(LogTypeEnum.AmountReduced, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), tempAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                ElseIf mGrossAmount > tempAmount Then
                    Try
                        Log.WriteLog(LogTypeEnum.AmountIncreased, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempAmount.ToString("n") & " -> " & mGrossAmount.ToString("n"), mGrossAmount - tempAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                End If
            End If
            OnPropertyChange(String.Empty)

        End If
    End Sub

    ''' <summary>
    ''' Uses Or rather than OrElse so both assignments always run: the gross price is stored first,
    ''' and the net price is then derived from that new gross price. Amounts are recalculated from
    ''' the gross side.
    ''' </summary>
    Private Function SetPriceInternal(ByVal value As Decimal, ByVal pt As OLPriceType) As Boolean

        If ChangeProperty(mGrossPrice, value) Or ChangeProperty(mPrice, DRANEVEX.PostingGroup.ToNetPrice(Price, VatPercentage, VatBase, CostPrice)) Then
            SetAmounts(False)
            mPriceType = pt
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Manual price changes are logged with the old and new gross price and the resulting gross
    ''' amount difference.
    ''' </summary>
    Public Sub SetPrice(ByVal value As Decimal, ByVal pt As OLPriceType)
        Dim tempPrice As Decimal = mGrossPrice
        Dim tempAmount As Decimal = mGrossAmount

        If SetPriceInternal(value, pt) Then
            If pt = OLPriceType.Manual Then
                If mGrossPrice < tempPrice Then
                    Try
                        Log.WriteLog(LogTypeEnum.PriceReduced, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), tempAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                ElseIf mGrossPrice > tempPrice Then
                    Try
                        Log.WriteLog(LogTypeEnum.PriceIncreased, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), mGrossAmount - tempAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                End If
            End If
            OnPropertyChange(String.Empty)

        End If

    End Sub
    ''' <summary>
    ''' Keeps the current price type and logs nothing.
    ''' </summary>
    Public Sub SetPrice(ByVal value As Decimal)

        If SetPriceInternal(value, mPriceType) Then
            OnPropertyChange(String.Empty)
        End If

    End Sub


    ''' <summary>
    ''' The net counterpart: both assignments run through Or, the gross price is derived from the
    ''' new net price, and amounts are recalculated from the net side.
    ''' </summary>
    Private Function SetNetPriceInternal(ByVal value As Decimal, ByVal pt As OLPriceType) As Boolean
        If ChangeProperty(mPrice, value) Or ChangeProperty(mGrossPrice, DRANEVEX.PostingGroup.ToVatPrice(NetPrice, VatPercentage, VatBase, CostPrice)) Then

            SetAmounts(True)
            mPriceType = pt
            Return True
        End If
        Return False
    End Function

    Public Sub SetNetPrice(ByVal value As Decimal, ByVal pt As OLPriceType)
        Dim tempPrice As Decimal = mGrossPrice
        Dim tempAmount As Decimal = mGrossAmount
        If SetNetPriceInternal(value, pt) Then
            If pt = OLPriceType.Manual Then
                If mGrossPrice < tempPrice Then
                    Try
                        Log.WriteLog(LogTypeEnum.PriceReduced, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), tempAmount - mGrossAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                ElseIf mGrossPrice > tempPrice Then
                    Try
                        Log.WriteLog(LogTypeEnum.PriceIncreased, My.Computer.Name, My.User.Name, mID, Employee.ID, Employee.Name, Order.Customer.ID, Order.Customer.CustomerNo, tempPrice.ToString("n") & " -> " & mGrossPrice.ToString("n"), mGrossAmount - tempAmount, SelviFenGroup.GetCurrentDtg(Order.Employee).ID, True, Nothing)
                    Catch ex As Exception

                    End Try
                End If
            End If
            OnPropertyChange(String.Empty)

        End If
    End Sub

    ''' <summary>
    ''' From the net side, net = round(NetPrice × count × (1 - discount/100), 2) and gross follows
    ''' from VAT: NetPrice 80, count 3 and 10 percent give 216. The gross side works the other way
    ''' round. If an amount changed, fixed-coverage cost, sub-lines and the order's combo discounts
    ''' are updated, so mParent must be set then.
    ''' </summary>
    Private Function SetAmounts(ByVal FromNet As Boolean) As Boolean

        Dim changed As Boolean = False
        If FromNet Then
            If ChangeProperty(mNetAmount, Math.Round(((NetPrice * mCount) * (1 - (Discount / 100))), 2, MidpointRounding.AwayFromZero)) Then
                changed = True
            End If
            If ChangeProperty(mGrossAmount, Math.Round(DRANEVEX.PostingGroup.ToVatPrice(NetAmount, VatPercentage, VatBase, Cost), 2, MidpointRounding.AwayFromZero)) Then
                changed = True
            End If
        Else
            If ChangeProperty(mGrossAmount, Math.Round(((Price * mCount) * (1 - (Discount / 100))), 2, MidpointRounding.AwayFromZero)) Then
                changed = True
            End If
            If ChangeProperty(mNetAmount, Math.Round(DRANEVEX.PostingGroup.ToNetPrice(Amount, VatPercentage, VatBase, Cost), 2, MidpointRounding.AwayFromZero)) Then
                changed = True
            End If
        End If

        If changed Then
            If Article.AveragePurchasePrice = 0 And Article.Coverage <> 100 Then
                If Article.Coverage = 0 Then
                    mCost = NetPrice
                Else
                    mCost = NetPrice * (1 - (Article.Coverage / 100))
                End If
            End If
            UpdateSubOrderLinesPrices()

            mParent.RecalculateComboDiscounts(ISNullID(mArticle, mArticleID))

            Return True
        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Selects which value UpdateSubOrderLines copies to sub-lines; All copies every one of them.
    ''' </summary>
    Public Enum UpdateSubOrderLinesEnum
        All = 0
        Employee = 1
        Project = 2
        Department = 3
        Location = 4
        Parent = 5
        AcObject = 6
        Vat = 7
    End Enum

    ''' <summary>
    ''' Pushes this line's employee, location, project, department, parent, accounting object or VAT
    ''' down to each sub-line. The VAT case recomputes the sub-line's amounts from the net side and
    ''' recurses into nested kits.
    ''' </summary>
    Public Sub UpdateSubOrderLines(ByVal UpdateType As UpdateSubOrderLinesEnum)

        For Each SunOrderLine As OrderLine In SubOrderLines
            If UpdateType = UpdateSubOrderLinesEnum.Employee OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                SunOrderLine.Employee.ID = ISNullID(mEmployee, mEmployeeID)
            End If
            If UpdateType = UpdateSubOrderLinesEnum.Location OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                SunOrderLine.Location.ID = ISNullID(mLocation, mLocationID)
            End If
            If UpdateType = UpdateSubOrderLinesEnum.Project OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                SunOrderLine.Project.ID = ISNullID(mProject, mProjectID)
            End If
            If UpdateType = UpdateSubOrderLinesEnum.Department OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                SunOrderLine.Department.ID = ISNullID(mDepartment, mDepartmentID)
            End If
            If UpdateType = UpdateSubOrderLinesEnum.Parent OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                SunOrderLine.SetParent(mParent)
            End If
            If UpdateType = UpdateSubOrderLinesEnum.AcObject OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                SunOrderLine.AcObject.ID = ISNullID(AcObject, mAcObjectID)
            End If
            If UpdateType = UpdateSubOrderLinesEnum.Vat OrElse UpdateType = UpdateSubOrderLinesEnum.All Then
                SunOrderLine.ChangeProperty(SunOrderLine.mVatPercentage, VatPercentage)
                SunOrderLine.ChangeProperty(SunOrderLine.mVatBase, VatBase)
                SunOrderLine.SetAmounts(True)
                SunOrderLine.UpdateSubOrderLines(UpdateSubOrderLinesEnum.Vat)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Only kit lines (type 1 or 2) share their net amount among their sub-lines. The kit's
    ''' discount is copied first, and the shares follow the sub-lines' gross amounts. If those total
    ''' 0, the shares follow cost; then count; then positive counts only, so counts 2 and -2 split
    ''' everything onto the first. Example: net 100 over amounts 30, 30 and 30 gives 33.33, 33.34
    ''' and 33.33.
    ''' </summary>
    Public Sub UpdateSubOrderLinesPrices()
        If mLineType = 1 OrElse mLineType = 2 Then

            If NetAmount = 0 Then
                For Each SubOrderLine As OrderLine In SubOrderLines
                    SubOrderLine.SetNetAmount(0, False)
                Next
            Else
                Dim total As Decimal
                For Each SubOrderLine As OrderLine In SubOrderLines
                    SubOrderLine.SetDiscount(Discount, OLDiscountType.Unknown)
                    total += SubOrderLine.Amount
                Next

                If total = 0 Then
                    For Each SubOrderLine As OrderLine In SubOrderLines
                        total += SubOrderLine.Cost
                    Next

                    If total = 0 Then
                        For Each SubOrderLine As OrderLine In SubOrderLines
                            total += SubOrderLine.Count
                        Next

                        If total = 0 Then
                            For Each SubOrderLine As OrderLine In SubOrderLines
                                If SubOrderLine.Count > 0 Then
                                    total += SubOrderLine.Count
                                End If
                            Next
                            Dim rest As Decimal = 0
                            For Each SubOrderLine As OrderLine In SubOrderLines
                                If SubOrderLine.Count > 0 Then
                                    SubOrderLine.SetNetAmount(RoundWithReminder(((SubOrderLine.Count * NetAmount) / total), rest, 2), False)
                                End If
                            Next

                        Else
                            Dim rest As Decimal = 0
                            For Each SubOrderLine As OrderLine In SubOrderLines
                                SubOrderLine.SetNetAmount(RoundWithReminder(((SubOrderLine.Count * NetAmount) / total), rest, 2), False)
                            Next
                        End If
                    Else
                        Dim rest As Decimal = 0
                        For Each SubOrderLine As OrderLine In SubOrderLines
                            SubOrderLine.SetNetAmount(RoundWithReminder(((SubOrderLine.Cost * NetAmount) / total), rest, 2), False)
                        Next
                    End If
                Else
                    Dim rest As Decimal = 0
                    For Each SubOrderLine As OrderLine In SubOrderLines
                        SubOrderLine.SetNetAmount(RoundWithReminder(((SubOrderLine.Amount * NetAmount) / total), rest, 2), False)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rounds value plus the carried remainder and keeps the new rounding error in reminder, so a
    ''' run of shares adds up to the rounded total. For 33.333…, the first share gives 33.33 and
    ''' carries 0.00333…, and the next gives 33.34 and carries -0.00333….
    ''' </summary>
    Private Function RoundWithReminder(ByVal value As Decimal, ByRef reminder As Decimal, ByVal decimals As Integer) As Decimal
        Dim tempValue = Math.Round((value + reminder), decimals)
        reminder = (value + reminder) - tempValue
        Return tempValue
    End Function

    ''' <summary>
    ''' Rebuilds the sub-lines from the article's components. Old ones are marked deleted, and each
    ''' component becomes a type-3 line with component count × line count. The line becomes a kit (0
    ''' to 1, 3 to 2), and mCost becomes the unit cost, the sum of sub-line costs divided by the
    ''' count. Split top-level kits are skipped, because SetCount turns them into separate lines
    ''' instead.
    ''' </summary>
    Public Sub RefreshSubOrderLines()

        SubOrderLines.MarkItemsDeleted()

        If Article.SellAsComponents Then
            Dim components As SmartList(Of Component) = New SmartList(Of Component)(Article)
            If components.Count > 0 Then
                If mLineType = 0 Then
                    mLineType = 1
                ElseIf mLineType = 3 Then
                    mLineType = 2
                End If
                mCost = 0
                If LineType <> 1 OrElse Not Article.SplitComponent Then
                    For Each component As Component In components
                        Dim newOrderLine As New OrderLine(Order)
                        AddHandler newOrderLine.SerialNumbersWanted, AddressOf Order.OnSerialNumbersWanted
                        AddHandler newOrderLine.ChooseSizeColor, AddressOf Order.OnChooseSizeColor
                        newOrderLine.LineType = 3
                        newOrderLine.SetArticle(component.Article.ID, 0)
                        newOrderLine.Count = component.Count * mCount
                        mCost = mCost + newOrderLine.Cost
                        SubOrderLines.Add(newOrderLine)
                    Next
                    If mCount <> 0 Then
                        mCost = mCost / mCount
                    End If
                    UpdateSubOrderLinesPrices()
                    UpdateSubOrderLines(OrderLine.UpdateSubOrderLinesEnum.All)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Keeps existing sub-lines and only updates their counts, but only when they still match the
    ''' components one to one. A count difference, or any sub-line whose article is not among the
    ''' remaining components, triggers a full RefreshSubOrderLines. Matched components are removed
    ''' so two sub-lines cannot match the same one.
    ''' </summary>
    Public Sub RefreshSubOrderLinesCount()

        If Article.SellAsComponents Then
            Dim components As SmartList(Of Component) = New SmartList(Of Component)(Article)
            Dim component As Component
            If components.Count > 0 AndAlso components.Count = SubOrderLines.Count Then
                mCost = 0
                For Each subOrderline As OrderLine In SubOrderLines
                    component = FindComponent(components, subOrderline.Article)

                    If Not component Is Nothing Then
                        subOrderline.Count = mCount * component.Count
                        mCost = mCost + subOrderline.Cost
                        components.Remove(component)
                    Else
                        RefreshSubOrderLines()
                        Exit Sub
                    End If
                Next
                If mCount <> 0 Then
                    mCost = mCost / mCount
                End If
                UpdateSubOrderLinesPrices()
            Else
                RefreshSubOrderLines()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the first component with the same article id, or Nothing.
    ''' </summary>
    Private Function FindComponent(ByVal Components As SmartList(Of Component), ByVal Article As Article) As Component

        For Each component As Component In Components
            If component.Article.ID = Article.ID Then
                Return component
            End If
        Next
        Return Nothing

    End Function

#Region "PELLANOR"
    ''' <summary>
    ''' Children are marked deleted and their changes accepted before this row is deleted. SQL error
    ''' 547 (constraint conflict) becomes a warning naming the blocking table, and the connection is
    ''' closed in every case. Loyalty verification and SharedDelete subscribers cannot make the
    ''' delete fail.
    ''' </summary>
    Protected Overrides Sub DeleteMe()

        SerialNumbers.MarkItemsDeleted()
        SubOrderLines.MarkItemsDeleted()

        SerialNumbers.AcceptChanges()
        SubOrderLines.AcceptChanges()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderLineID", mID)
        SqlCmd.CommandText = "Delete from OrderLines where OrderLineID=@OrderLineID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDescription, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
        ObjectVerification.Delete(ObjectVerification.ObjectType.OrderLine, mID, mRowVersion)

        Try
            LoyaltyVerify()
        Catch ex As Exception

        End Try

        Try
            RaiseEvent SharedDelete(Me, New DeletedEventArgs())
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads only top-level lines (type below 2 or NULL) for one order, in sort order and then id;
    ''' sub-lines come later through SubOrderLines.
    ''' </summary>
    Public Shared Function GetList(ByVal parent As ObjectBase) As List(Of OrderLine)
        Dim retVal As New List(Of OrderLine)

        Using sqlcon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim sqlcmd As New SqlClient.SqlCommand(BaseSQL & " where OrderID=" & parent.ID & " and (LineType<2 or linetype is null) Order by SortOrder asc, OrderLineID asc", sqlcon)
            sqlcon.Open()
            Dim reader As SqlClient.SqlDataReader = sqlcmd.ExecuteReader
            Do While reader.Read
                retVal.Add(New OrderLine(DirectCast(parent, Order), reader))
            Loop

            reader.Close()
            sqlcon.Close()
        End Using

        Return retVal
    End Function

    ''' <summary>
    ''' Appends the default ordering unless the filter already contains "order by". Above the
    ''' statistics threshold, lookup caches are prefilled and each line gets its own article and
    ''' line-rule copies, so later access avoids one query per line. The Finally block always clears
    ''' those caches. The filter is also reused inside an OrderLines subquery, so it must be valid
    ''' there.
    ''' </summary>
    Public Shared Function GetList(ByVal Filter As String) As List(Of OrderLine)
        Dim retVal As New List(Of OrderLine)

        Using sqlcon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim strSql As String = BaseSQL
            If Filter <> "" Then
                strSql &= " where " & Filter
            End If

            Try
                If Not strSql.ToLower.Contains("order by") Then
                    strSql &= " Order by SortOrder asc, OrderLineID asc"
                End If
                Dim sqlCmd As New SqlClient.SqlCommand(strSql, sqlcon)
                sqlcon.Open()
                Dim sqlReader = sqlCmd.ExecuteReader
                Do While sqlReader.Read()
                    Dim newObject = New OrderLine(Nothing, sqlReader)
                    retVal.Add(newObject)
                Loop
                sqlReader.Close()

                If retVal.Count > DbStatistics.GetThreshold(GetType(Order), 2400) Then
                    Cache(Of PostingGroup).FillCache(New SmartList(Of PostingGroup)(True))
                    Cache(Of Vat).FillCache(New SmartList(Of Vat)(True))
                    Cache(Of Article).FillCache(New SmartList(Of Article)("status=status and ArticleId in (Select ArticleId from OrderLines where " & Filter & ")"))
                    Cache(Of OrderLineRule).FillCache(New SmartList(Of OrderLineRule)(True))
                    For Each ol As OrderLine In retVal
                        ol.mArticle = New Article(Cache(Of Article).GetID(ol.mArticleID))
                        If ol.mOrderLineRuleID > 0 Then
                            ol.mOrderLineRule = New OrderLineRule(Cache(Of OrderLineRule).GetID(ol.mOrderLineRuleID))
                            AddHandler ol.mOrderLineRule.IdChanged, AddressOf ol.OrderLineRuleIdChanged
                        End If
                    Next
                End If

                sqlcon.Close()
            Catch ex As Exception

                Throw
            Finally
                Cache(Of PostingGroup).ClearCache()
                Cache(Of Vat).ClearCache()
                Cache(Of OrderLineRule).ClearCache()
                Cache(Of Article).ClearCache()
            End Try
        End Using

        Return retVal
    End Function

    Public Function GetOrderId() As Integer
        Return mParentID
    End Function

    ''' <summary>
    ''' Reads by column position in BaseSQL order. NULLs become 0 or empty, and a NULL VAT base
    ''' becomes SalesAmount. Gift, VAT type and loyalty fields have no column, so they are not set
    ''' here.
    ''' </summary>
    Protected Sub FillFromReader(ByVal SqlReader As SqlClient.SqlDataReader)
        mID = CInt(SqlReader.Item(0))
        Me.mParentID = CInt(IsNull(SqlReader.Item(1), 0))
        Me.mArticleID = CInt(IsNull(SqlReader.Item(2), 0))
        Me.mDescription = CStr(IsNull(SqlReader.Item(3), String.Empty))
        Me.mCount = CDec(IsNull(SqlReader.Item(4), 0))
        Me.mPrice = CDec(IsNull(SqlReader.Item(5), 0))
        Me.mDiscount = CDec(IsNull(SqlReader.Item(6), 0))
        Me.mCost = CDec(IsNull(SqlReader.Item(7), 0))
        Me.mInfo = CStr(IsNull(SqlReader.Item(8), String.Empty))
        Me.mEmployeeID = CInt(IsNull(SqlReader.Item(9), 0))
        Me.mLineType = CByte(IsNull(SqlReader.Item(10), 0))
        Me.mPickingListCount = CDec(IsNull(SqlReader.Item(11), 0))
        Me.mOrderLineRuleID = CInt(IsNull(SqlReader.Item(12), 0))
        Me.mMainOrderLineID = CInt(IsNull(SqlReader.Item(13), 0))
        mRowVersion = SqlReader.Item(14)
        Me.mLocationID = CInt(IsNull(SqlReader.Item(15), 0))
        Me.mProjectID = CInt(IsNull(SqlReader.Item(16), 0))
        Me.mDepartmentID = CInt(IsNull(SqlReader.Item(17), 0))
        Me.mSizeColorID = CInt(IsNull(SqlReader.Item(18), 0))
        Me.mVatPercentage = CDec(IsNull(SqlReader.Item(19), 0))
        Me.mVatBase = CInt(IsNull(SqlReader.Item(20), DRANEVEX.VatBase.SalesAmount))
        Me.mOrderLineDate = CDate(IsNull(SqlReader.Item(21), New Date(2005, 6, 1)))
        Me.mPLInfo = CStr(IsNull(SqlReader.Item(22), String.Empty))
        Me.mAcObjectID = CInt(IsNull(SqlReader.Item(23), 0))
        Me.SetProtected(CBool(IsNull(SqlReader.Item(24), False)))
        Me.mSortOrder = CInt(IsNull(SqlReader.Item(25), 0))
        Me.mExternalRef = CStr(IsNull(SqlReader.Item(26), String.Empty))
        Me.mDelivered = CDec(IsNull(SqlReader.Item(27), 0))
        Me.mNetAmount = CDec(IsNull(SqlReader.Item(28), 0))
        Me.mGrossAmount = CDec(IsNull(SqlReader.Item(29), 0))
        Me.mGrossPrice = CDec(IsNull(SqlReader.Item(30), 0))
        Me.mDiscountType = CInt(IsNull(SqlReader.Item(31), 0))
        Me.mPriceType = CInt(IsNull(SqlReader.Item(32), 0))
    End Sub

    ''' <summary>
    ''' When no reader is passed, it builds its own command with CloseConnection, so closing the
    ''' reader also closes the connection. Child objects that are already loaded get the new ids
    ''' instead of being replaced, so their event handlers stay attached. Metadata and sub-lines are
    ''' dropped to reload lazily, and VAT is re-evaluated for offers and uninvoiced credits. It
    ''' returns False and closes the reader when no row is left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim CmdFetch As SqlClient.SqlCommand = SqlCon.CreateCommand
            CmdFetch.CommandText = BaseSQL
            If Filter <> "" Then
                CmdFetch.CommandText &= " where " & Filter
            End If

            If Not CmdFetch.CommandText.ToLower.Contains("order by") Then
                CmdFetch.CommandText &= " Order by SortOrder asc, OrderLineID asc"
            End If

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = CmdFetch.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            FillFromReader(SqlReader)
            If CloseReader Then
                SqlReader.Close()
            End If

            SetRaisePropertyChanged(False)
            If Not mSizeColor Is Nothing Then
                mSizeColor.ID = mSizeColorID
            End If
            If Not mEmployee Is Nothing Then
                mEmployee.ID = mEmployeeID
            End If
            If Not mArticle Is Nothing Then
                mArticle.ID = mArticleID
            End If
            If Not mSerialNumbers Is Nothing Then
                mSerialNumbers.Fill(Me)
            End If
            If Not mOrderLineRule Is Nothing Then
                mOrderLineRule.ID = mOrderLineRuleID
            End If
            If Not mDepartment Is Nothing Then
                mDepartment.ID = mDepartmentID
            End If
            If Not mProject Is Nothing Then
                mProject.ID = mProjectID
            End If
            If Not mLocation Is Nothing Then
                mLocation.ID = mLocationID
            End If
            If Not mAcObject Is Nothing Then
                mAcObject.ID = mAcObjectID
            End If

            mMetadata = Nothing
            mSubOrderLines = Nothing

            SetObjectState(IObjectBase.ObjectStateEnum.Saved)
            SetIsChanged(False)
            ValidateMe()

            OnIdChanged()

            If Order.OrderType = OrderType.None OrElse (Order.OrderType = OrderType.Credit AndAlso Order.InvoiceNo = 0) Then
                If Not [Protected] Then
                    SetVatPercentageInternal()
                End If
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
    ''' Refuses to save an invalid line or one without an order. Reading NetPrice, Price and the VAT
    ''' getters for the parameters runs any pending VAT refresh before the write. Afterwards, serial
    ''' numbers are stamped with this id, the loyalty reference is stored, sub-lines get this line
    ''' as their main line and are saved, metadata is stored and SharedSaved is raised.
    ''' </summary>
    Protected Overrides Sub SaveMe()

        If IsValid Then
            If ISNullID(mParent, mParentID) = 0 Then
                Throw New System.ComponentModel.WarningException("Linjen er ikke knyttet til noe ordre!")
            Else
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                SqlCmd.Parameters.AddWithValue("OrderID", ISNullIDDB(mParent, mParentID))
                SqlCmd.Parameters.AddWithValue("ArticleID", ISNullIDDB(mArticle, mArticleID))
                SqlCmd.Parameters.AddWithValue("Description", mDescription).Size = 100
                SqlCmd.Parameters.AddWithValue("Count", mCount)
                SqlCmd.Parameters.AddWithValue("Price", NetPrice)
                SqlCmd.Parameters.AddWithValue("Discount", mDiscount)
                SqlCmd.Parameters.AddWithValue("Cost", CostPrice)
                SqlCmd.Parameters.AddWithValue("Info", mInfo)
                SqlCmd.Parameters.AddWithValue("EmployeeID", ISNullIDDB(mEmployee, mEmployeeID))
                SqlCmd.Parameters.AddWithValue("LineType", mLineType)
                SqlCmd.Parameters.AddWithValue("PickingListCount", mPickingListCount)
                SqlCmd.Parameters.AddWithValue("OrderLineRuleID", ISNullIDDB(mOrderLineRule, mOrderLineRuleID))
                SqlCmd.Parameters.AddWithValue("MainOrderLineID", ISNullIDDB(Nothing, mMainOrderLineID))
                SqlCmd.Parameters.AddWithValue("LocationID", ISNullIDDB(mLocation, mLocationID))
                SqlCmd.Parameters.AddWithValue("ProjectID", ISNullIDDB(mProject, mProjectID))
                SqlCmd.Parameters.AddWithValue("DepartmentID", ISNullIDDB(mDepartment, mDepartmentID))
                SqlCmd.Parameters.AddWithValue("SizeColorID", ISNullIDDB(mSizeColor, mSizeColorID))
                SqlCmd.Parameters.AddWithValue("VatPercentage", VatPercentage)
                SqlCmd.Parameters.AddWithValue("VatBase", VatBase)
                SqlCmd.Parameters.AddWithValue("OrderLineDate", mOrderLineDate)
                SqlCmd.Parameters.AddWithValue("PLInfo", mPLInfo)
                SqlCmd.Parameters.AddWithValue("AcObjectID", ISNullIDDB(mAcObject, mAcObjectID))
                SqlCmd.Parameters.AddWithValue("Protected", [Protected])
                SqlCmd.Parameters.AddWithValue("SortOrder", mSortOrder)
                SqlCmd.Parameters.AddWithValue("ExternalRef", mExternalRef)
                SqlCmd.Parameters.AddWithValue("Delivered", mDelivered)
                SqlCmd.Parameters.AddWithValue("NetAmount", NetAmount)
                SqlCmd.Parameters.AddWithValue("GrossAmount", Amount)
                SqlCmd.Parameters.AddWithValue("GrossPrice", Price)
                SqlCmd.Parameters.AddWithValue("DiscountType", mDiscountType)
                SqlCmd.Parameters.AddWithValue("PriceType", mPriceType)

                If mID = 0 Then
                    SqlCmd.CommandText = "Insert into OrderLines (OrderID, ArticleID, Description, Count, Price, Discount, Cost, Info, EmployeeID, LineType, PickingListCount, OrderLineRuleID, MainOrderLineID, LocationID, ProjectID, DepartmentID, SizeColorID, VatPercentage, VatBase, OrderLineDate, PLInfo, AcObjectID, Protected, SortOrder, ExternalRef, Delivered, NetAmount, GrossAmount, GrossPrice, DiscountType, PriceType) output inserted.OrderLineId, inserted.RowVersion values (@OrderID, @ArticleID, @Description, @Count, @Price, @Discount, @Cost, @Info, @EmployeeID, @LineType, @PickingListCount, @OrderLineRuleID, @MainOrderLineID, @LocationID, @ProjectID, @DepartmentID, @SizeColorID, @VatPercentage, @VatBase, @OrderLineDate, @PLInfo, @AcObjectID, @Protected, @SortOrder, @ExternalRef, @Delivered, @NetAmount, @GrossAmount, @GrossPrice, @DiscountType, @PriceType)"
                    ' The insert returns the new id and row version through OUTPUT. A deadlock
                    ' (SQL error 1205) is retried up to three more times; any other error is
                    ' rethrown.
                    Dim retryCounter As Integer = 0
                    Do
                        Try
                            Using reader As SqlClient.SqlDataReader = SqlCmd.ExecuteReader
                                reader.Read()
                                mID = reader(0)
                                mRowVersion = reader(1)
                                OnIdChanged()
                            End Using
                        Catch ex As SqlClient.SqlException
                            If ex.Number = 1205 AndAlso retryCounter < 3 Then
                                retryCounter = retryCounter + 1
                                Continue Do
                            Else
                                Throw
                            End If
                        Catch ex As Exception
                            Throw
                        End Try
                        Exit Do
                    Loop
                    ObjectVerification.Write(ObjectVerification.ObjectType.OrderLine, mID, mRowVersion)
                Else
                    ' Optimistic concurrency: the update matches only the row version read
                    ' earlier. If another user saved in between, no row matches, ExecuteScalar
                    ' returns Nothing and a warning is raised.
                    SqlCmd.Parameters.AddWithValue("OrderLineID", mID)
                    SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                    SqlCmd.CommandText = "Update OrderLines set OrderID=@OrderID, ArticleID=@ArticleID, Description=@Description, Count=@Count, Price=@Price, Discount=@Discount, Cost=@Cost, Info=@Info, EmployeeID=@EmployeeID, LineType=@LineType, PickingListCount=@PickingListCount, OrderLineRuleID=@OrderLineRuleID, MainOrderLineID=@MainOrderLineID, LocationID=@LocationID, ProjectID=@ProjectID, DepartmentID=@DepartmentID, SizeColorID=@SizeColorID, VatPercentage=@VatPercentage, VatBase=@VatBase, OrderLineDate=@OrderLineDate, PLInfo=@PLInfo, AcObjectID=@AcObjectID, Protected=@Protected, SortOrder=@SortOrder, ExternalRef=@ExternalRef, Delivered=@Delivered, NetAmount=@NetAmount, GrossAmount=@GrossAmount, GrossPrice=@GrossPrice, DiscountType=@DiscountType, PriceType=@PriceType output inserted.RowVersion where OrderLineID=@OrderLineID and RowVersion=@RowVersion"
                    Dim newRowVersion = SqlCmd.ExecuteScalar
                    If newRowVersion Is Nothing Then
                        Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                    Else
                        ObjectVerification.Update(ObjectVerification.ObjectType.OrderLine, mID, mRowVersion, newRowVersion)
                        mRowVersion = newRowVersion
                    End If
                End If

                ' A positive count books each serial number out to this sales line, and a zero or
                ' negative count books it back in.
                If Article.SerialNumbers > SerialNumberType.None Then
                    For Each sn As SerialNumber In SerialNumbers
                        If mCount > 0 Then
                            sn.OutId = mID
                            sn.OutType = SerialNumberOutType.SalesOrder
                        Else
                            sn.InID = mID
                            sn.InType = SerialNumberInType.SalesOrder
                        End If
                    Next
                End If

                SqlCon.Close()

                LoyaltyRefSave()

                If Not mSerialNumbers Is Nothing Then SerialNumbers.AcceptChanges()
                If Not mSubOrderLines Is Nothing Then
                    For Each subol As OrderLine In SubOrderLines
                        subol.mMainOrderLineID = mID
                    Next
                    mSubOrderLines.AcceptChanges()
                End If

                Metadata.StoreMetadata(Metadata.ObjectType.OrderlineMetadata, mID, mMetadata)

            End If
        Else
            Throw New System.ComponentModel.WarningException("Ordrelinjen er ikke gyldig" & vbNewLine & mError)
        End If

        RaiseSharedSaved()
    End Sub

    Friend Sub RaiseSharedSaved()
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A new line starts invalid until an article and an employee are set, and it is dated now.
    ''' </summary>
    Protected Overloads Overrides Sub InitMe()
        mSqlId = "OrderLineID"
        mDescription = String.Empty
        mInfo = String.Empty
        mPLInfo = String.Empty
        mExternalRef = String.Empty
        mOrderLineDate = DateTime.Now
        mIsValid = False
        mError = "Dette er en ny ordrelinje." & vbCrLf & "Du må angi artikkel og medarbeider."
    End Sub

    ''' <summary>
    ''' Resets every field to the new-line state. Loaded child objects are cleared in place rather
    ''' than dropped, so handlers attached to them stay connected.
    ''' </summary>
    Protected Overloads Overrides Sub ClearMe()
        mMetadata = Nothing

        mArticleID = 0
        mEmployeeID = 0
        If Not mArticle Is Nothing Then mArticle.Clear()
        If Not mEmployee Is Nothing Then mEmployee.Clear()
        mDescription = String.Empty
        mInfo = String.Empty
        mPLInfo = String.Empty
        mCount = 0
        mLocationID = 0
        mExternalRef = String.Empty
        mDelivered = 0
        mVatPercentage = 0
        mVatType = VatType.Normal
        mLoyaltyReference = 0
        mLoyaltyCount = 0
        mGrossAmount = 0
        mGrossPrice = 0
        mNetAmount = 0
        mOrderLineDate = DateTime.Now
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
        If Not mSizeColor Is Nothing Then mSizeColor.Clear()
        If Not mOrderLineRule Is Nothing Then mOrderLineRule.Clear()
        If Not mSerialNumbers Is Nothing Then mSerialNumbers.Clear()
        If Not mSubOrderLines Is Nothing Then mSubOrderLines.Clear()
        If Not mDepartment Is Nothing Then mDepartment.Clear()
        If Not mProject Is Nothing Then mProject.Clear()
        If Not mLocation Is Nothing Then mLocation.Clear()
        If Not mAcObject Is Nothing Then mAcObject.Clear()
        mIsValid = False
        mError = "Dette er en ny ordrelinje." & vbCrLf & "Du må angi artikkel og medarbeider."
    End Sub

    ''' <summary>
    ''' Any serial-number list change marks the line changed so it is saved.
    ''' </summary>
    Protected Sub SerialNumbersChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    Protected Sub SerialNumbersIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    Protected Sub SerialNumbersIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Copies the new employee to the sub-lines, then marks the line changed and revalidates,
    ''' because the employee is a required field.
    ''' </summary>
    Protected Sub EmployeeChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Employee)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub SizeColorChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub LocationChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Location)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub DepartmentChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Department)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' A passive project is refused: the project object is cleared and a warning is thrown back to
    ''' whoever set Project.ID. Otherwise the new project is copied to the sub-lines.
    ''' </summary>
    Protected Sub ProjectChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        If GetType(IActivePassive).IsAssignableFrom(Sender.GetType) Then
            If CType(Sender, IActivePassive).Status = ActivePassivEnum.Passive Then
                CType(Sender, ObjectBase).Clear()
                Throw New WarningException(CType(Sender, ObjectBase).GetClassName & " er sperret")
            End If
        End If
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Project)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub AcObjectChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.AcObject)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Checks the required fields: description, article, non-zero count, employee, valid serial
    ''' numbers and sub-lines if loaded, and a size/colour when the article uses one. Missing ones
    ''' are recorded as rules; CheckRules then sets the error text and validity.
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

        If Not mSerialNumbers Is Nothing Then
            If Not mSerialNumbers.IsValid Then
                mRules("SerialNumbers") = "Serienr er ikke OK."
            Else
                mRules.Remove("SerialNumbers")
            End If
        End If

        If Not mSubOrderLines Is Nothing Then
            If Not mSubOrderLines.IsValid Then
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

        If Not mArticle Is Nothing AndAlso Article.UseSizeColor AndAlso ISNullID(mSizeColor, mSizeColorID) = 0 Then
            mRules("SizeColor") = "Du må angi farge størrelse."
        Else
            mRules.Remove("SizeColor")
        End If

        CheckRules()
    End Sub

    ''' <summary>
    ''' The error text is the rule messages joined with newlines. Error is notified only when that
    ''' text changes, while SetIsValid is called every time.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim messages(mRules.Count - 1) As String
            mRules.Values.CopyTo(messages, 0)
            Dim newError As String = Join(messages, vbNewLine)
            If mError <> newError Then
                mError = newError
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub

#Region "IDataErrorInfo"

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Always empty; per-field errors are not reported.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

#End Region

#Region "IChild Implementation"

    ''' <summary>
    ''' Fills this line from a reader shared with the parent, and it is not closed here, so the
    ''' caller can keep reading the next rows.
    ''' </summary>
    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return FetchMe(Reader, "OrderID=" & Parent.ID & "and (LineType<2 or linetype is null)", False)
    End Function

    ''' <summary>
    ''' Compares references, so passing the same order again does nothing. A new parent is copied to
    ''' the sub-lines and marks the line changed.
    ''' </summary>
    Public Sub SetParent(ByVal Parent As Order)
        If Not mParent Is Parent Then
            mParent = Parent
            mParentID = Parent.ID
            UpdateSubOrderLines(UpdateSubOrderLinesEnum.Parent)
            SetObjectState(IObjectBase.ObjectStateEnum.Changed)
            SetIsChanged(True)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A new line rule can change the reduced-VAT and alternative-price settings, so VAT, sub-line
    ''' VAT and the price are re-evaluated.
    ''' </summary>
    Private Sub OrderLineRuleIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        If UpdateVatInfo() Then
            UpdatePrice()
            UpdateSubOrderLines(UpdateSubOrderLinesEnum.Vat)
        End If
        ReloadPrice(True, False)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Only this line's Info and PLInfo must be empty; the other line's are not checked. Both lines
    ''' need the same article number, description, net price, discount and dimensions, and this
    ''' line's count must be positive.
    ''' </summary>
    Public Function EqualsOrderline(ByVal a As OrderLine) As Boolean
        If ArticleNo = a.ArticleNo AndAlso mInfo = String.Empty AndAlso mPLInfo = String.Empty AndAlso mDescription = a.mDescription Then
            If NetPrice = a.NetPrice AndAlso Discount = a.Discount _
            AndAlso mCount > 0 Then
                If ISNullID(mEmployee, mEmployeeID) = ISNullID(a.mEmployee, a.mEmployeeID) _
                AndAlso ISNullID(mLocation, mLocationID) = ISNullID(a.mLocation, a.mLocationID) _
                AndAlso ISNullID(mProject, mProjectID) = ISNullID(a.mProject, a.mProjectID) _
                AndAlso ISNullID(mDepartment, mDepartmentID) = ISNullID(a.mDepartment, a.mDepartmentID) _
                AndAlso ISNullID(mAcObject, mAcObjectID) = ISNullID(a.mAcObject, a.mAcObjectID) _
                AndAlso ISNullID(mSizeColor, mSizeColorID) = ISNullID(a.mSizeColor, a.mSizeColorID) Then

                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Public Function GetRowVersion() As Object
        Return mRowVersion
    End Function

    ''' <summary>
    ''' Copies values into a new line in Created state, without id or row version. Serial numbers,
    ''' metadata and loyalty data are not copied. Sub-lines are rebuilt from the article rather than
    ''' copied.
    ''' </summary>
    Public Function Clone() As OrderLine
        Dim ret = New OrderLine()
        ret.mArticleID = ISNullID(mArticle, mArticleID)
        ret.mCost = CostPrice
        ret.mCount = mCount
        ret.mVatPercentage = VatPercentage
        ret.mNetAmount = NetAmount
        ret.mGrossPrice = Price
        ret.mGrossAmount = Amount
        ret.mVatType = mVatType
        ret.mVatBase = VatBase
        ret.mDepartmentID = ISNullID(mDepartment, mDepartmentID)
        ret.mDescription = mDescription
        ret.mDiscount = Discount
        ret.mDiscountType = mDiscountType
        ret.mPriceType = mPriceType
        ret.mEmployeeID = ISNullID(mEmployee, mEmployeeID)
        ret.mGift = mGift
        ret.mInfo = mInfo
        ret.mPLInfo = mPLInfo
        ret.mLineType = mLineType
        ret.mLocationID = ISNullID(mLocation, mLocationID)
        ret.mIsValid = mIsValid
        ret.mError = mError
        ret.mObjectState = IObjectBase.ObjectStateEnum.Created
        ret.mOrderLineRuleID = ISNullID(mOrderLineRule, mOrderLineRuleID)
        ret.mParentID = mParentID
        ret.mParent = mParent
        ret.mPickingListCount = mPickingListCount
        ret.mExternalRef = mExternalRef
        ret.mDelivered = mDelivered
        ret.mPrice = NetPrice
        ret.mProjectID = ISNullID(mProject, mProjectID)
        ret.mAcObjectID = ISNullID(mAcObject, mAcObjectID)
        ret.SetDenyCreate(DenyCreate)
        ret.mSizeColorID = mSizeColorID
        ret.RefreshSubOrderLines()
        Return ret
    End Function

    ''' <summary>
    ''' Copies serial numbers and sub-lines first, then re-attaches the sub-lines to this line's
    ''' order before the base copy.
    ''' </summary>
    Public Overrides Sub MakeCopy()

        For Each serialNumber As SerialNumber In SerialNumbers
            serialNumber.MakeCopy()
        Next
        For Each orderLine As OrderLine In SubOrderLines
            orderLine.MakeCopy()
        Next

        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Parent)

        MyBase.MakeCopy()
    End Sub

    ''' <summary>
    ''' Passes the reset on to serial numbers and sub-lines before resetting this line's own
    ''' connection.
    ''' </summary>
    Public Overrides Sub ResetSqlConnection()
        For Each serialNumber As SerialNumber In SerialNumbers
            serialNumber.ResetSqlConnection()
        Next
        For Each orderLine As OrderLine In SubOrderLines
            orderLine.ResetSqlConnection()
        Next

        MyBase.ResetSqlConnection()
    End Sub

    ''' <summary>
    ''' Turns the line into a credit of itself: count and amounts are negated while unit prices
    ''' stay, and the picking-list count is reset. Sub-lines lose their ids so they are saved as new
    ''' rows, and their counts follow the negative quantity. The line and its serial numbers then
    ''' become copies.
    ''' </summary>
    Public Sub Credit()
        mCount *= -1
        mGrossAmount *= -1
        mNetAmount *= -1
        mPickingListCount = 0
        For Each orderLine As OrderLine In SubOrderLines
            orderLine.mID = 0
        Next
        UpdateSubOrderLines(UpdateSubOrderLinesEnum.Parent)

        RefreshSubOrderLinesCount()

        For Each serialNumber As SerialNumber In SerialNumbers
            serialNumber.MakeCopy()
        Next
        MyBase.MakeCopy()
    End Sub

    ''' <summary>
    ''' Delivered becomes the sum of shipment-line counts, or 0 when there are none.
    ''' </summary>
    Public Sub UpdateDeliveredFromOrderShipments()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
        cmd.Parameters.AddWithValue("OrderLineId", mID)
        cmd.CommandText = "Select sum(Count) from OrdershipmentLines where OrderLineId=@OrderLineID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Delivered = CDec(ObjectBase.IsNull(cmd.ExecuteScalar(), 0))

        SqlCon.Close()
    End Sub

    ''' <summary>
    ''' Books loyalty points for this line. An existing reference is updated by the count change
    ''' since the last booking. A saved line with a stored external reference is updated with its
    ''' full count. A new non-zero line asks for a card number, where 0 cancels, and registers a
    ''' sale. When the service offers a reward, it is applied as a 100 percent discount, either
    ''' automatically or after the user agrees, but only when the count is exactly 1.
    ''' </summary>
    Friend Sub CheckLoyalty()
        If Article.LoyaltyProgramId > 0 Then

            Dim pks As New GalderelLoyalty()
            Dim loy As LoyaltyReturn
            If mLoyaltyReference > 0 Then
                ' The service gets the machine and user name in plain text and in encrypted form,
                ' plus the shared computer session and the order session.
                loy = pks.LoyaltyUpdate(Setup.SharedLicenceNo, mLoyaltyReference, mCount - mLoyaltyCount, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY"), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
            Else
                If ID > 0 Then
                    Dim ref As Integer = CInt(ExternalReferences.GetReference(ReferenceType.LoyaltyCard, ID))
                    If ref > 0 Then
                        loy = pks.LoyaltyUpdate(Setup.SharedLicenceNo, ref, mCount, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY"), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                        If loy.Reference <> ref Then
                            mLoyaltyReference = loy.Reference
                            mLoyaltyCount = loy.ChangedCount
                        End If
                    End If
                Else
                    If mCount <> 0 Then
                        Dim e As New LoyaltyCardNoWantedEventArgs()
                        e.CardNoType = Article.LoyaltyCardType
                        mParent.onLoyaltyCardNoWanted(Me, e)
                        If (e.CardNo = 0L) Then
                            Return
                        End If

                        loy = pks.LoyaltySale(Setup.SharedLicenceNo, e.CardNo, Article.LoyaltyProgramId, mCount, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY"), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)

                    End If
                End If
            End If

            ' The first response fills in a computer session (shared by all orders) or an order
            ' session that is still 0, so later calls reuse them. A non-zero result is only shown
            ' to the user.
            If loy IsNot Nothing Then
                If DRANEVEX.Order.mComputerSession = 0 Then
                    DRANEVEX.Order.mComputerSession = loy.ComputerSession
                End If
                If mParent.mOrderSession = 0 Then
                    mParent.mOrderSession = loy.OrderSession
                End If
                If loy.Result <> 0 Then
                    mParent.SendGuiNotification(New GuiNotification(loy.ErrorMessage, "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
                Else
                    mLoyaltyReference = loy.Reference
                    If loy.DiscountPossible Then
                        If loy.AutoDiscount Then
                            If mCount = 1 Then
                                Dim loy2 = pks.LoyaltyUseDiscount(Setup.SharedLicenceNo, mLoyaltyReference, Article.LoyaltyProgramId, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY"), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                                If loy2.Result <> 0 Then
                                    mParent.SendGuiNotification(New GuiNotification(loy2.ErrorMessage, "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
                                Else
                                    SetDiscount(100, OLDiscountType.Unknown)
                                End If
                            Else
                                mParent.SendGuiNotification(New GuiNotification("Kunne ikke bruke rabatten siden det er mer enn 1 stk på linja", "", MessageBoxButtons.OK, MessageBoxIcon.Error))
                            End If
                        Else
                            Dim notification As GuiNotification
                            If loy.OtherPrograms IsNot Nothing AndAlso loy.OtherPrograms.Length > 0 Then
                                Dim other As String = String.Empty
                                For Each program As DRANEVEX.no.galderel.GaldeRelLoyalty.Program In loy.OtherPrograms
                                    other &= program.Name & " - " & program.FreeCount & " poeng" & vbNewLine
                                Next
                                notification = New GuiNotification(String.Format("Du har {0} poeng, nok til å få {1} gratis. Ønsker du å benytte {2} poeng til det?", loy.CurrentCounter, Article.Name, loy.FreeCount) + vbNewLine + vbNewLine + "Andre program:" + vbNewLine + other, "Nok lojalitetspoeng!", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                            Else
                                notification = New GuiNotification(String.Format("Du har {0} poeng, nok til å få {1} gratis. Ønsker du å benytte {2} poeng til det?", loy.CurrentCounter, Article.Name, loy.FreeCount), "Nok lojalitetspoeng!", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                            End If
                            mParent.SendGuiNotification(notification)
                            If notification.Result = DialogResult.Yes Then
                                If mCount = 1 Then
                                    Dim loy2 = pks.LoyaltyUseDiscount(Setup.SharedLicenceNo, mLoyaltyReference, Article.LoyaltyProgramId, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY"), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                                    If loy2.Result <> 0 Then
                                        mParent.SendGuiNotification(New GuiNotification(loy2.ErrorMessage, "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
                                    Else
                                        SetDiscount(100, OLDiscountType.Unknown)
                                    End If
                                Else
                                    mParent.SendGuiNotification(New GuiNotification("Kan ikke bruke rabatten siden det er mer enn 1 stk på linja", "", MessageBoxButtons.OK, MessageBoxIcon.Error))
                                End If
                            End If
                        End If

                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Stores the loyalty reference as an external reference on this line id, once for a saved
    ''' line, then verifies the booking.
    ''' </summary>
    Private Sub LoyaltyRefSave()
        If Article.LoyaltyProgramId > 0 Then
            If mLoyaltyReference > 0 Then
                If ID > 0 Then
                    If ExternalReferences.GetReference(ReferenceType.LoyaltyCard, ID) = String.Empty Then
                        ExternalReferences.AddReference(ReferenceType.LoyaltyCard, CStr(mLoyaltyReference), ID)
                    End If
                Else
                    ExternalReferences.AddReference(ReferenceType.LoyaltyCard, CStr(mLoyaltyReference), ID)
                End If
            End If
        End If
        LoyaltyVerify()
    End Sub

    ''' <summary>
    ''' Asks the service to confirm the booking behind the reference. A failed check is only shown
    ''' to the user.
    ''' </summary>
    Private Sub LoyaltyVerify()
        If Article.LoyaltyProgramId > 0 Then
            If mLoyaltyReference > 0 Then
                Dim pks As New GalderelLoyalty()
                If Not pks.LoyaltyVerify(Setup.SharedLicenceNo, mLoyaltyReference, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY")) Then
                    mParent.SendGuiNotification(New GuiNotification("Ordrelinjen du lagret hadde loyalitetsprogram tilknyttet seg, men vi klarte ikke å verifisere føringen på lojalitetskortet.", "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels any in-memory booking and resets the reference. A saved line with a stored reference
    ''' also sends a zero count for it; if that returns a new reference, the reference and its count
    ''' are kept.
    ''' </summary>
    Friend Sub DeleteLoyalty()
        If Article.LoyaltyProgramId > 0 Then
            Dim pks As New GalderelLoyalty()
            If mLoyaltyReference <> 0 Then
                If Not pks.LoyaltyCancel(Setup.SharedLicenceNo, mLoyaltyReference, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY")) Then
                    mParent.SendGuiNotification(New GuiNotification("Linjen du slettet hadde loyalitetsprogram tilknyttet seg, men vi klarte ikke slette føringen på lojalitetskortet.", "Feil med lojalitetsprogram", MessageBoxButtons.OK, MessageBoxIcon.Error))
                End If
                mLoyaltyReference = 0
            End If
            If ID > 0 Then
                Dim ref As Integer = CInt(ExternalReferences.GetReference(ReferenceType.LoyaltyCard, ID))
                If ref > 0 Then
                    Dim loy = pks.LoyaltyUpdate(Setup.SharedLicenceNo, ref, 0, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY"), DRANEVEX.Order.mComputerSession, mParent.mOrderSession)
                    If loy.Reference <> ref Then
                        mLoyaltyReference = loy.Reference
                        mLoyaltyCount = loy.ChangedCount
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clear loyalty reference on this order line
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ClearLoyalty()
        ' Sends the cancel asynchronously without waiting for a result, and the reference field is
        ' left unchanged.
        If mLoyaltyReference <> 0 Then
            Dim pks As New GalderelLoyalty()
            pks.LoyaltyCancelAsync(Setup.SharedLicenceNo, mLoyaltyReference, My.Computer.Name & "\" & My.User.Name, PELLANOR.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "LOYALTY_ENCRYPTION_KEY"))
        End If
    End Sub

End Class
