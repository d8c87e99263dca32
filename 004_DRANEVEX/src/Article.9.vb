' Manages one article's in-memory state and reads its stock and picture data from SQL Server.
' InitMe and ClearMe reset the fields and then call ValidateMe, which rebuilds the mRules
' dictionary of messages keyed by property name. CheckRules turns that dictionary into Error and
' the IsValid flag, and the IDataErrorInfo members read from it. The picture, stock totals and
' per-location and size/colour figures come from queries on the shared SqlCon connection, which is
' opened and closed around each query. RefreshStock runs its query only while mStockFetched is
' False and sets the flag afterwards; MakeCopy blanks identity, stock and child-list data before
' calling the base copy.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Drawing
Imports PELLANOR

Partial Public Class Article
    Inherits ObjectBase
    Implements IDataErrorInfo


#Region "Init and Validate"


    ''' <summary>
    ''' String fields start as empty strings rather than Nothing, which ValidateMe depends on
    ''' because it reads mArticleNo.Length and mName.Length directly.
    ''' </summary>
    Protected Overrides Sub InitMe()
        ' Initierer de interne variable i klassen med standard verdier.
        ' DETTE BØR DU IKKE ENDRE.

        mArticleNo = String.Empty
        mHSArticleNo = String.Empty
        mInfo1 = String.Empty
        mInfo2 = String.Empty
        mInfo3 = String.Empty
        mStandardLocation = String.Empty
        mName = String.Empty
        mSupplierArticleNo = String.Empty
        mNewArticleNo = String.Empty
        mExternalLink = String.Empty
        mName2 = String.Empty
        mStartOfferPrice = New DateTime(1999, 12, 28)
        mStopOfferPrice = New DateTime(1999, 12, 28)
        mSupplierArticleNo = String.Empty
        mPriceUnit = String.Empty
        mNobbNo = String.Empty
        mExtraArticlePrice = String.Empty
        mProducerArticleNo = String.Empty
        mDescription = String.Empty
        mCoverage = 100
        mPickingListPrinterType = 0

        ' Validating at once means a new article starts with the blank ArticleNo and Name rules
        ' set, plus the posting group rule whenever ISNullID gives 0, so Error is non-empty and
        ' the article is invalid until these are filled.
        ValidateMe()

    End Sub

    ''' <summary>
    ''' Linked objects and lists are cleared in place through Clear only when they exist; a Nothing
    ''' reference is left as Nothing.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        ' Denne rutinen kalles når objectet tilbakestilles (Refresh).
        ' Sletter alle lister og attributter

        If mPostingGroup IsNot Nothing Then mPostingGroup.Clear()
        If mSizeColors IsNot Nothing Then mSizeColors.Clear()
        If mArticleGroup2 IsNot Nothing Then mArticleGroup2.Clear()
        If mArticleGroup3 IsNot Nothing Then mArticleGroup3.Clear()
        If mMainGroup IsNot Nothing Then mMainGroup.Clear()
        If mExtraArticle IsNot Nothing Then mExtraArticle.Clear()
        If mSupplier IsNot Nothing Then mSupplier.Clear()
        If mEanNos IsNot Nothing Then mEanNos.Clear()
        If mManufacturer IsNot Nothing Then mManufacturer.Clear()
        If mProductLine IsNot Nothing Then mProductLine.Clear()
        If mReplacementArticle IsNot Nothing Then mReplacementArticle.Clear()
        If mDepartment IsNot Nothing Then mDepartment.Clear()
        If mProject IsNot Nothing Then mProject.Clear()
        If mLocation IsNot Nothing Then mLocation.Clear()
        If mAlternatives IsNot Nothing Then mAlternatives.Clear()
        If mAcObject IsNot Nothing Then mAcObject.Clear()
        If mComponents IsNot Nothing Then mComponents.Clear()
        If mCurrency IsNot Nothing Then mCurrency.Clear()
        If mUnit IsNot Nothing Then mUnit.Clear()
        If mArticleAdditions IsNot Nothing Then mArticleAdditions.Clear()
        If mWebArticleGroup1 IsNot Nothing Then mWebArticleGroup1.Clear()
        If mWebArticleGroup2 IsNot Nothing Then mWebArticleGroup2.Clear()
        If mWebArticleGroup3 IsNot Nothing Then mWebArticleGroup3.Clear()
        If mArticleCategory1 IsNot Nothing Then mArticleCategory1.Clear()
        If mArticleCategory2 IsNot Nothing Then mArticleCategory2.Clear()
        If mArticleCategory3 IsNot Nothing Then mArticleCategory3.Clear()
        If mArticleCategory4 IsNot Nothing Then mArticleCategory4.Clear()
        If mArticleCategory5 IsNot Nothing Then mArticleCategory5.Clear()
        If mArticleCategory6 IsNot Nothing Then mArticleCategory6.Clear()
        If mArticleCategory7 IsNot Nothing Then mArticleCategory7.Clear()
        If mArticleCategory8 IsNot Nothing Then mArticleCategory8.Clear()
        If mArticleCategory9 IsNot Nothing Then mArticleCategory9.Clear()
        If mArticleCategory10 IsNot Nothing Then mArticleCategory10.Clear()
        If mArticleCategory11 IsNot Nothing Then mArticleCategory11.Clear()
        If mArticleCategory12 IsNot Nothing Then mArticleCategory12.Clear()
        If mArticleCategory13 IsNot Nothing Then mArticleCategory13.Clear()
        If mImages IsNot Nothing Then mImages.Clear()

        ' Link ID fields go back to 0 alongside the cleared objects so that IDs and objects stay
        ' in step after a refresh.
        mWebArticleGroup1ID = 0
        mWebArticleGroup2ID = 0
        mWebArticleGroup3ID = 0
        mArticleCategory1ID = 0
        mArticleCategory2ID = 0
        mArticleCategory3ID = 0
        mArticleCategory4ID = 0
        mArticleCategory5ID = 0
        mArticleCategory6ID = 0
        mArticleCategory7ID = 0
        mArticleCategory8ID = 0
        mArticleCategory9ID = 0
        mArticleCategory10ID = 0
        mArticleCategory11ID = 0
        mArticleCategory12ID = 0
        mArticleCategory13ID = 0

        mShipmentType = ArticleShipmentTypeEnum.NotSpecified
        mShipmentAmount = 0
        mLength = 0
        mHeight = 0
        mWidth = 0

        mLoyaltyCardType = LoyaltyCardTypeEnum.Scan

        mPrice1 = 0
        mPrice2 = 0
        mPrice3 = 0
        mPrice4 = 0
        mPrice5 = 0
        mPrice6 = 0
        mPrice7 = 0
        mPrice8 = 0
        mPrice9 = 0
        mPrice10 = 0

        ' Dates are reset to the same fixed date that InitMe and MakeCopy use.
        mLastUpdate = New DateTime(1999, 12, 28)

        mLimitOfferPrice = 0
        mLoyaltyProgramId = 0
        mInfo1 = String.Empty
        mInfo2 = String.Empty
        mInfo3 = String.Empty
        mHideOnInvoice = False
        mUnitID = 0
        mHideWebIfEmpty = False
        mExternalLink = String.Empty

        mWebShopPrice = 0
        mCurrencyID = 0
        mNonStockItem = False
        mPurchaseLeadTime = 0
        mCurrencyPurchasePrice = 0
        mDescriptionToInfo = False
        mPriceUnit = String.Empty
        mSplitComponent = False
        mPriceUnitAmount = 1
        mStandardLocation = String.Empty
        nImageChanged = False
        mImageExists = False
        mWebPurchaseType = WebPurchaseType.Normal
        mFreightPercentage = 0
        mFreight = 0
        mDutyPercentage = 0
        ' VisibleOnWebChanged compares nVisibleOnWeb with mVisibleOnWeb, and both are reset to
        ' False, so right after a reset it reports no change.
        nVisibleOnWeb = False
        mVolume = 0
        mMinimumStock = 0
        mMaximumStock = 0
        mName2 = String.Empty

        mRecommended = False
        mDepartmentID = 0
        mProjectID = 0
        mLocationId = 0
        mAcObjectID = 0
        mTareWeight = 0
        mExtraArticlePrice = String.Empty
        mManufacturerID = 0
        mFactor = 0
        mProductLineID = 0


        mAutoAlternatives = False
        mListPurchasePrice = 0
        mStatus = ArticleStatusEnum.Active
        mNewArticleNo = String.Empty
        mSellAsComponents = False
        mUsePrognosis = False
        mArticleNo = String.Empty
        mReplacementArticleID = 0
        mName = String.Empty
        mAskCostPrice = False
        mCoverage = 100
        mCoverageWarning = 0
        mPrintLabels = ArticleLabelPrint.None
        mPurchasePrice = 0
        mAlternativePrice2 = 0
        mSalesPrice = 0
        mCountFromScale = False
        mStockChange = 0
        mWeight = 0
        mStock = 0
        mAvailableStock = 0
        mExcludeTurnover = False
        mStockControl = False
        mShowOrderLineInfo = False
        mUseSizeColor = False
        mOfferPrice = 0
        mSupplierArticleNo = String.Empty
        mStartOfferPrice = New DateTime(1999, 12, 28)
        mStopOfferPrice = New DateTime(1999, 12, 28)
        mOrderCount = 0
        mPurchaseOrderCount = 0
        mPackingCount = 0
        mPurchaseCount = 0
        mSerialNumbers = SerialNumberType.None
        mSupplierID = 0
        mSupplierArticleNo = String.Empty
        mMainGroupID = 0
        mArticleGroup2ID = 0
        mArticleGroup3ID = 0
        mPostingGroupID = 0
        mNobbNo = String.Empty
        mProducerArticleNo = String.Empty
        mUpdateOutPrice = False
        mDoNotAskForPrice = False
        mExtraArticleID = 0
        mDescription = String.Empty
        mHSArticleNo = String.Empty
        mWebStockLimit = 0
        mVisibleOnWeb = False
        mImageFetched = False
        mImageChanged = False
        mAveragePurchasePrice = 0
        mSuggestedPrice = 0
        mLastPurchase = New DateTime(1999, 12, 28)
        mLastSale = New DateTime(1999, 12, 28)
        mImage = Nothing
        mNoDiscount = False
        mPickingListPrinterType = 0
        mAlternativePrice = 0
        mVatBase = VatBase.SalesAmount
        ' Setting the flag makes RefreshStock skip its query, so the zeroed stock and order
        ' figures above stand until the flag is cleared.
        mStockFetched = True
        If mNutritionFact IsNot Nothing Then mNutritionFact.Clear()
        ' The last and next order line fields get new empty instances rather than Nothing.
        mLastPurchaseOrderLine = New PurchaseOrderLine
        mLastOrderLine = New OrderLine
        mNextPurchaseOrderLine = New PurchaseOrderLine
        mLastStockOrderLine = New StockOrderLine

        ' ValidateMe never sets or removes the UseSizeColor key, so it is dropped here explicitly;
        ' without this an entry from before the reset would survive and keep the article invalid.
        mRules.Remove("UseSizeColor")

        ValidateMe()

    End Sub

    ''' <summary>
    ''' Each check either sets or removes exactly one key, so repeated calls leave only the failures
    ''' that currently apply, and CheckRules then derives Error and IsValid. The child-list checks
    ''' are skipped while a list is Nothing, which leaves any earlier entry for that key in place.
    ''' </summary>
    Protected Sub ValidateMe()

        If mArticleNo.Length = 0 Then
            mRules(NameOf(ArticleNo)) = "Varenr kan ikke være blankt. "
        Else
            mRules.Remove("ArticleNo")
        End If

        If mName.Length = 0 Then
            mRules(NameOf(Name)) = "Navn kan ikke være blankt. "
        Else
            mRules.Remove("Name")
        End If

        ' The key "PostingGroup.ID" is a property path, so a binding that asks Item for
        ' PostingGroup.ID receives this message.
        If ISNullID(mPostingGroup, mPostingGroupID) = 0 Then
            mRules("PostingGroup.ID") = "Du må velge hovedgruppe. "
        Else
            mRules.Remove("PostingGroup.ID")

        End If

        If mEanNos IsNot Nothing Then
            If Not mEanNos.IsValid Then
                mRules(NameOf(EanNos)) = "Et eannr har en feil. "
            Else
                mRules.Remove("EanNos")
            End If
        End If

        If mSizeColors IsNot Nothing Then
            If Not mSizeColors.IsValid Then
                mRules(NameOf(SizeColors)) = "En farge/størrelse kombinasjon har en feil. "
            Else
                mRules.Remove("SizeColors")
            End If
        End If

        If mArticleAdditions IsNot Nothing Then
            If Not mArticleAdditions.IsValid Then
                mRules(NameOf(ArticleAdditions)) = "Et varetillegg har en feil. "
            Else
                mRules.Remove("ArticleAdditions")
            End If
        End If

        If mAlternatives IsNot Nothing Then
            If Not mAlternatives.IsValid Then
                mRules(NameOf(Alternatives)) = "Et varealternativ har en feil. "
            Else
                mRules.Remove("Alternatives")
            End If
        End If

        ' IDs of 0 or less are never compared, so an unsaved article with ID 0 and an unsaved
        ' extra article with ID 0 do not trigger the rule; with mID 42 and ExtraArticle.ID 42 the
        ' message is set.
        If mExtraArticle IsNot Nothing AndAlso mExtraArticle.ID > 0 AndAlso mExtraArticle.ID = mID Then
            mRules(NameOf(ExtraArticle)) = "Følgevare kan ikke være samme som hovedvaren. "
        Else
            mRules.Remove("ExtraArticle")
        End If

        If mReplacementArticle IsNot Nothing AndAlso mReplacementArticle.ID > 0 AndAlso mReplacementArticle.ID = mID Then
            mRules(NameOf(ReplacementArticle)) = "Erstatningsvare kan ikke være samme som hovedvaren. "
        Else
            mRules.Remove("ReplacementArticle")
        End If

        ' The two flags conflict only in combination, so the message goes under both property keys
        ' and each bound field shows it; clearing either flag removes both entries.
        If (mVisibleOnWeb AndAlso mSplitComponent) Then
            mRules(NameOf(SplitComponent)) = "Kan ikke splitte komponentvare som er synlig på web. "
            mRules(NameOf(VisibleOnWeb)) = "Komponentvare som splittes kan ikke være synlig på web. "
        Else
            mRules.Remove("SplitComponent")
            mRules.Remove("VisibleOnWeb")
        End If

        ' The recursive component search runs only when SellAsComponents is set, so articles that
        ' do not sell as components never walk their component lists.
        If mSellAsComponents AndAlso ContainsComponentOfSelf(Components) Then
            mRules(NameOf(SellAsComponents)) = "En av Komponentene inneholder aktuell vare. "
        Else
            mRules.Remove("SellAsComponents")
        End If

        ' Unlike the lists above, a Nothing nutrition fact counts as valid and removes the key;
        ' otherwise its own Error text is reused as the message.
        If mNutritionFact Is Nothing OrElse mNutritionFact.IsValid Then
            mRules.Remove("NutritionFact")
        Else
            mRules(NameOf(NutritionFact)) = mNutritionFact.Error
        End If

        CheckRules()
    End Sub

    ''' <summary>
    ''' Depth-first search that returns True when a component's article is this article, or when a
    ''' component article that itself sells as components reaches this article through its own list.
    ''' For example, if A contains B, and B sells as components and contains A, the check on A
    ''' returns True at the second level. It descends only through articles with SellAsComponents
    ''' set.
    ''' </summary>
    Private Function ContainsComponentOfSelf(ByVal list As SmartList(Of Component)) As Boolean
        For Each comp In list
            If comp.Article.ID = ID Then
                Return True
            ElseIf comp.Article.SellAsComponents AndAlso ContainsComponentOfSelf(comp.Article.Components) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Messages are joined with CR/LF in the dictionary's value order. PropertyChanged for Error is
    ''' raised only when the joined text differs from the stored one, while IsValid is set on every
    ''' call. With rules for ArticleNo and Name, Error holds two lines and IsValid is False.
    ''' </summary>
    Private Sub CheckRules()

        If mRules.Count > 0 Then
            Dim nRules(mRules.Count - 1) As String
            mRules.Values.CopyTo(nRules, 0)
            Dim nErr As String = Join(nRules, vbCrLf)
            If mError <> nErr Then
                mError = nErr
                OnPropertyChange(NameOf([Error]))
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange(NameOf([Error]))
            End If
            SetIsValid(True)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the message stored for one property key, or an empty string when that key has no
    ''' rule, which IDataErrorInfo reads as no error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return CStr(mRules(columnName))
            Else
                Return String.Empty
            End If
        End Get
    End Property

#End Region

#Region "Properties"
#Region "Various"

    Public Overloads Overrides Function ToString() As String

        Return mName
    End Function

    ''' <summary>
    ''' Looks for an existing article with the requested number through a separate Article's Fetch.
    ''' If one is found, it returns False and leaves this article unchanged. Otherwise it assigns
    ''' the number, and it notifies and revalidates only when ChangeProperty returns True. It
    ''' returns True even when the value was already the same.
    ''' </summary>
    Public Function SetNewArticleNo(ByVal ArticleNo As String) As Boolean

        Dim nArt As New Article
        ' Single quotes are doubled so the number is embedded as one SQL string literal inside the
        ' filter text.
        If nArt.Fetch("ArticleNo='" & Replace(ArticleNo, "'", "''") & "'") Then
            Return False
        Else
            If Me.ChangeProperty(mArticleNo, ArticleNo) Then
                OnPropertyChange("ArticleNo")
                ValidateMe()
            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' Performs the same assignment, notification and revalidation without the lookup, so a number
    ''' already used by another article is not rejected here.
    ''' </summary>
    Public Sub SetNewArticleNoWithoutCheck(ByVal ArticleNo As String)

        If Me.ChangeProperty(mArticleNo, ArticleNo) Then
            OnPropertyChange("ArticleNo")
            ValidateMe()
        End If

    End Sub


#End Region

#Region "Picture"

    ''' <summary>
    ''' Reads the Picture column for mID with ExecuteScalar. Non-null bytes are decoded into mImage,
    ''' and HasImage is notified only when mImageExists actually flips.
    ''' </summary>
    Protected Sub GetImage()
        Using nCmd As SqlCommand = SqlCon.CreateCommand
            nCmd.Parameters.AddWithValue("ArticleID", mID)
            nCmd.CommandText = "Select Picture from articles where ArticleID=@ArticleID"
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Try
                Dim no As Object = nCmd.ExecuteScalar()
                If no IsNot DBNull.Value Then
                    ' The MemoryStream is kept rather than disposed because Image.FromStream needs
                    ' the stream to stay open for the lifetime of the image.
                    mImage = Image.FromStream(New IO.MemoryStream(CType(no, Byte())), True)
                    If ChangeProperty(mImageExists, True) Then OnPropertyChange(NameOf(HasImage))
                Else
                    If ChangeProperty(mImageExists, False) Then OnPropertyChange(NameOf(HasImage))
                End If
            Catch ex As Exception

            Finally
                SqlCon.Close()
            End Try
        End Using
        ' Both flags are set after the Using block, so they are set whether the read succeeded or
        ' an exception was caught above.
        mImageFetched = True
        mImageChanged = False

    End Sub


#End Region

    Public Function VisibleOnWebChanged() As Boolean
        Return (nVisibleOnWeb <> mVisibleOnWeb)
    End Function

    ''' <summary>
    ''' Returns nImageChanged, not mImageChanged, which GetImage resets after loading.
    ''' </summary>
    Public Function ImageChanged() As Boolean
        Return nImageChanged
    End Function

#Region "Sub and list events"
    ''' <summary>
    ''' Marks the article changed and raises PropertyChanged with an empty name, without
    ''' revalidating.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange("")
    End Sub

    ''' <summary>
    ''' Same as LinkedIdChanged, but ValidateMe runs before the notification, so Error and IsValid
    ''' are already current when listeners respond.
    ''' </summary>
    Protected Sub LinkedIdWithCheckChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange("")
    End Sub

    ''' <summary>
    ''' Revalidation is needed here because ValidateMe's posting group rule depends on the linked
    ''' posting group and its ID.
    ''' </summary>
    Protected Sub PostingGroupIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange("")
    End Sub

    ''' <summary>
    ''' No revalidation, since ValidateMe has no rule that involves the currency.
    ''' </summary>
    Protected Sub CurrencyIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange("")
    End Sub

    ''' <summary>
    ''' Only FirstEanNo is notified; an EAN list change does not mark the article changed here.
    ''' </summary>
    Protected Sub EanNos_ListChanged(sender As Object, e As ListChangedEventArgs)
        OnPropertyChange(NameOf(FirstEanNo))
    End Sub

    ''' <summary>
    ''' Only a transition to changed is passed on; a list that becomes unchanged does not reset the
    ''' article's changed state.
    ''' </summary>
    Protected Sub ListIsChanged(sender As Object, e As IsChangedChangedEventArgs)
        If e.NewState Then
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        End If
    End Sub

    ''' <summary>
    ''' A validity change in any child list reruns the whole ValidateMe, which reads each list's
    ''' IsValid again.
    ''' </summary>
    Protected Sub ListIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Any change to the component list refreshes the four derived component totals that bindings
    ''' may show.
    ''' </summary>
    Protected Sub ComponentListChanged(sender As Object, e As ListChangedEventArgs)
        OnPropertyChange(NameOf(ComponentCost))
        OnPropertyChange(NameOf(ComponentPrice))
        OnPropertyChange(NameOf(ComponentNetIncome))
        OnPropertyChange(NameOf(ComponentNetCoverage))
    End Sub

    ''' <summary>
    ''' The flag is tested both before and inside the lock, so concurrent callers run the query only
    ''' once; callers that waited on the lock see the flag already set and return.
    ''' </summary>
    Protected Sub RefreshStock()
        If mStockFetched Then Exit Sub
        SyncLock RefreshStockSyncLock
            If mStockFetched Then Exit Sub
            If mID > 0 Then
                Dim nCmd As SqlCommand = SqlCon.CreateCommand
                nCmd.Parameters.AddWithValue("ArticleID", mID)
                ' One round trip returns six columns: received, sold, in purchase, the net order
                ' count (InOrder minus InOrderExempt minus InOrderNotAffects plus
                ' InOrderExemptNotAffects), ReceivedExempt and SoldExempt. The NOEXPAND hints make
                ' SQL Server read the views' own stored indexes.
                nCmd.CommandText = "Select (select c from received with (noexpand) where aid=@articleid), " _
                                 & "(select c from sold with (noexpand) where aid=@articleid), " _
                                 & "(select c from inpurchase with (noexpand) where aid=@articleid)," _
                                 & "isnull((select c from InOrder with (noexpand) where aid=@articleid),0) - " _
                                    & "isnull((select c from InOrderExempt with (noexpand) where aid=@articleid),0) - " _
                                    & "isnull((select c from InOrderNotAffects with (noexpand) where aid=@articleid),0) + " _
                                    & "isnull((select c from InOrderExemptNotAffects with (noexpand) where aid=@articleid),0), " _
                                 & "(select c from ReceivedExempt with (noexpand) where aid=@articleid), " _
                                 & "(select c from SoldExempt with (noexpand) where aid=@articleid)"

                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Try
                    Using nRd As SqlDataReader = nCmd.ExecuteReader(CommandBehavior.CloseConnection)
                        If nRd.Read Then
                            ' Example with every column present: received 50 and sold 20 give a
                            ' stock of 30; with a net order count of 5, ReceivedExempt 4 and
                            ' SoldExempt 1, the available stock is 30 − 5 − 4 + 1 = 22.
                            mStock = ISNull(nRd(0), 0) - ISNull(nRd(1), 0)
                            mAvailableStock = mStock - ISNull(nRd(3), 0) - ISNull(nRd(4), 0) + ISNull(nRd(5), 0)
                            mPurchaseOrderCount = ISNull(nRd(2), 0)
                            mOrderCount = ISNull(nRd(3), 0)
                        End If
                    End Using
                Catch ex As Exception
                    ' The exception is rethrown after Finally closes the connection, and the lines
                    ' that set mStockFetched are skipped, so the next call queries again.
                    Throw
                Finally
                    SqlCon.Close()
                End Try
                mStockChange = 0
                mStockFetched = True
            Else
                ' An article with no positive ID has no stored rows, so its figures are zeroed and
                ' marked fetched without running a query.
                mStock = 0
                mPurchaseOrderCount = 0
                mAvailableStock = 0
                mOrderCount = 0
                mStockChange = 0
                mStockFetched = True
            End If
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' Blanking the article number makes ValidateMe set the ArticleNo rule, so the copy stays
    ''' invalid until it gets a new number. EAN numbers are cleared on the article and on every
    ''' size/colour, and each child object runs its own MakeCopy. ValidateMe runs before
    ''' MyBase.MakeCopy.
    ''' </summary>
    Public Overloads Overrides Sub MakeCopy()
        mArticleNo = String.Empty
        mNewArticleNo = String.Empty
        EanNos.Clear()
        For Each nSZ As SizeColor In SizeColors
            nSZ.MakeCopy()
            nSZ.EanNos.Clear()
        Next
        For Each comp As Component In Components
            comp.MakeCopy()
        Next
        For Each nAA As ArticleAddition In ArticleAdditions
            nAA.MakeCopy()
        Next
        For Each aa As ArticleAlternative In Alternatives
            aa.MakeCopy()
        Next
        mStockChange = 0
        mStock = 0
        mAvailableStock = 0
        mOrderCount = 0
        mPurchaseOrderCount = 0
        mAveragePurchasePrice = 0
        mLastPurchase = New Date(1999, 12, 28)
        mLastSale = New Date(1999, 12, 28)
        ' With the flag set, RefreshStock does not query, so the copy keeps the zeroed stock
        ' figures above.
        mStockFetched = True
        ' The nutrition fact is set to Nothing rather than cleared, so ValidateMe treats it as
        ' valid and removes its key.
        mNutritionFact = Nothing
        mLastPurchaseOrderLine = New PurchaseOrderLine
        mLastOrderLine = New OrderLine
        mNextPurchaseOrderLine = New PurchaseOrderLine
        mLastStockOrderLine = New StockOrderLine

        mRules.Remove("UseSizeColor")
        mImage = Nothing
        If mImages IsNot Nothing Then mImages.Clear()

        ValidateMe()

        MyBase.MakeCopy()

    End Sub

#End Region
    ''' <summary>
    ''' The list is rebuilt by a new query on every read and is empty when mStockControl is False.
    ''' Purchase order lines of linetype 2 add their count, and qualifying order lines subtract
    ''' theirs. Locations flagged ExemptAvailability are excluded, and the results are grouped and
    ''' sorted by SizeColorID and LocationID. For example, size/colour 7 at location 3 with 10
    ''' purchased and 4 on order lines gives one entry of 6.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.List, "", 100, "Saldodetaljer", True, False, True)>
    Public ReadOnly Property StockDetail As SmartList(Of DRANEVEX.StockDetail)
        Get
            Dim nList As New SmartList(Of DRANEVEX.StockDetail)
            If mStockControl Then
                Dim nCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                nCmd.Parameters.AddWithValue("ArticleID", mID)
                nCmd.CommandText = "select SizeColorID, LocationID, sum([Count]) from (Select SizeColorID, purchaseorderlines.LocationID, [count] from purchaseorderlines left join locations on purchaseorderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and linetype=2 and articleid=@articleid union all select SizeColorID, OrderLines.LocationID, -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (OrderType=0 or OrderType=1 or OrderType=3 or (OrderType=2 and invoiceno>0) or (OrderType=2 and (InvoiceNo=0 or InvoiceNo is null) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or LineType=3) and articleid=@articleid) as p group by SizeColorID, LocationID order by SizeColorID, LocationID"
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Try
                    ' Each result row becomes one StockDetail, filled through its fields directly
                    ' rather than through properties.
                    Using nRd As SqlDataReader = nCmd.ExecuteReader
                        While nRd.Read
                            Dim nSd As New StockDetail
                            nSd.mSizeColorID = ISNull(nRd(0), 0)
                            nSd.mLocationID = ISNull(nRd(1), 0)
                            nSd.mAvailableStock = nRd(2)
                            nList.Add(nSd)
                        End While

                    End Using
                Catch ex As Exception
                    Throw
                Finally
                    SqlCon.Close()
                End Try
            End If
            Return nList
        End Get
    End Property

    ''' <summary>
    ''' Sums order line counts for orders of type 0 and for uninvoiced type 2 orders that affect
    ''' availability, outside exempt locations, for one location and one size/colour. A 0 argument
    ''' matches rows where that column is NULL, not every row; GetOrderCount(0, 5) counts only lines
    ''' with no location for size/colour 5. The isnull around the sum returns 0 when no line
    ''' matches.
    ''' </summary>
    Public Function GetOrderCount(ByVal LocationID As Integer, ByVal SizeColorID As Integer) As Decimal
        Dim nCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        nCmd.Parameters.AddWithValue("ArticleID", mID)
        nCmd.CommandText = "select isnull(sum([count]),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (OrderType=0 or (OrderType=2 and (InvoiceNo is null or InvoiceNo=0) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or Linetype=3) and articleid=@articleid"
        ' IS NULL is added as literal SQL text, while real IDs are passed as parameters.
        If LocationID = 0 Then
            nCmd.CommandText &= " and orderlines.LocationID is null"
        Else
            nCmd.Parameters.AddWithValue("LocationID", LocationID)
            nCmd.CommandText &= " and orderlines.LocationID=@LocationID"
        End If

        If SizeColorID = 0 Then
            nCmd.CommandText &= " and SizeColorID is null"
        Else
            nCmd.Parameters.AddWithValue("SizeColorID", SizeColorID)
            nCmd.CommandText &= " and SizeColorID=@SizeColorID"
        End If
        SqlCon.Open()
        GetOrderCount = nCmd.ExecuteScalar
        SqlCon.Close()
    End Function

    ''' <summary>
    ''' Uses the same 0-means-NULL convention as GetOrderCount: purchase lines of linetype 2 add
    ''' their count, and order lines of types 1 and 3, plus invoiced type 2 orders, subtract theirs.
    ''' Unlike StockDetail, this query has no ExemptAvailability or AffectsAvailability filter.
    ''' </summary>
    Public Function GetStock(ByVal LocationID As Integer, ByVal SizeColorID As Integer) As Decimal
        Dim nCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        nCmd.Parameters.AddWithValue("ArticleID", mID)
        Dim LocID As String
        If LocationID = 0 Then
            LocID = " is null"
        Else
            nCmd.Parameters.AddWithValue("LocationID", LocationID)
            LocID = "=@LocationID"
        End If

        Dim SzID As String
        If SizeColorID = 0 Then
            SzID = " is null"
        Else
            nCmd.Parameters.AddWithValue("SizeColorID", SizeColorID)
            SzID = "=@SizeColorID"
        End If
        ' The placeholders {0} and {1} receive only the fixed fragments " is null" or "=@…", so
        ' the IDs always travel as parameters and each fragment is reused in both halves of the
        ' union.
        nCmd.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines " _
                           & "where linetype=2 and articleid=@articleid and LocationID{0} and SizeColorID{1} " _
                           & "union all " _
                           & "select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid " _
                           & "where (ordertype=1 or OrderType=3 or (ordertype=2 and invoiceno>0)) " _
                           & "and (LineType=0 or LineType=3) and articleid=@articleid " _
                           & "and OrderLines.LocationID{0} and SizeColorID{1}) as p", LocID, SzID)

        SqlCon.Open()
        GetStock = nCmd.ExecuteScalar
        SqlCon.Close()

    End Function

End Class
