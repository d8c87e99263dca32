' Article is a stock-keeping item. This part covers its reset, validation, stock lookups and
' copying. InitMe and ClearMe set field defaults, and both end in ValidateMe. ValidateMe fills
' mRules, a map from a property key to a message, and CheckRules turns that map into the Error
' text and the valid flag; the IDataErrorInfo members read back from the same map. Event handlers
' wired to linked objects and child lists mark the article dirty and revalidate where needed.
' RefreshStock, StockDetail and GetOrderCount query the database on demand through the shared
' SqlCon and close it after each use.
Imports System.ComponentModel
Imports PELLANOR
Imports Microsoft.PointOfService
Imports System.Drawing

Partial Public Class Article
    Inherits ObjectBase

#Region " Declarations "

    Implements IDataErrorInfo, IActivePassive(Of ArticleStatusEnum), IDisposable

#End Region

#Region " Initialisation "

    ''' <summary>
    ''' Sets blank strings and a 2000-01-01 placeholder for the offer dates so that later code such
    ''' as ValidateMe can call Length on the strings. It ends by validating, so a new article starts
    ''' out with its article number and name rules already failing.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mArticleNo = String.Empty
        mInfo1 = String.Empty
        mInfo2 = String.Empty
        mInfo3 = String.Empty
        mStandardLocation = String.Empty
        mName = String.Empty
        mSupplierArticleNo = String.Empty
        mNewArticleNo = String.Empty
        mExternalLink = String.Empty
        mName2 = String.Empty
        mStartOfferPrice = New Date(2000, 1, 1)
        mStopOfferPrice = New Date(2000, 1, 1)
        mSupplierArticleNo = String.Empty
        mPriceUnit = String.Empty
        mNobbNo = String.Empty
        mExtraArticlePrice = String.Empty
        mProducerArticleNo = String.Empty
        mDescription = String.Empty
        mCoverage = 100


        mPickingListPrinterType = 0

        Me.ValidateMe()
    End Sub

    ''' <summary>
    ''' Loaded child objects and lists are cleared in place rather than set to Nothing, so any
    ''' handlers attached to them stay attached. Each one is guarded because it may never have been
    ''' loaded.
    ''' </summary>
    Protected Overrides Sub ClearMe()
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
        mLastUpdate = New Date(2000, 1, 1)
        mLimitOfferPrice = Nothing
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
        ' nVisibleOnWeb and nImageChanged are separate from mVisibleOnWeb and mImageChanged;
        ' VisibleOnWebChanged and ImageChanged read the n-prefixed fields.
        nImageChanged = False
        mImageExists = False
        mWebPurchaseType = WebPurchaseType.Normal
        mFreightPercentage = 0
        mFreight = 0
        mDutyPercentage = 0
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
        mStartOfferPrice = #2000-01-01#
        mStopOfferPrice = #2000-01-01#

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
        mWebStockLimit = 0
        mVisibleOnWeb = False

        mImageFetched = False
        mImageChanged = False

        mAveragePurchasePrice = 0
        mSuggestedPrice = 0
        mLastPurchase = New Date(2000, 1, 1)
        mLastSale = New Date(2000, 1, 1)
        mImage = Nothing

        mNoDiscount = False
        mPickingListPrinterType = 0

        mAlternativePrice = 0
        mVatBase = VatBase.SalesAmount

        ' Marking stock as fetched here keeps RefreshStock from querying the database for a
        ' cleared article, whose counts are already zero.
        mStockFetched = True

        If mNutritionFact IsNot Nothing Then mNutritionFact.Clear()
        ' Fresh line objects replace the old ones instead of being cleared, so no reference to a
        ' previous article's lines survives.
        mLastPurchaseOrderLine = New PurchaseOrderLine
        mLastOrderLine = New OrderLine
        mNextPurchaseOrderLine = New PurchaseOrderLine
        mLastStockOrderLine = New StockOrderLine()

        ' ValidateMe never sets or removes the "UseSizeColor" key, so it is dropped here
        ' explicitly before revalidating.
        mRules.Remove("UseSizeColor")
        Me.ValidateMe()
    End Sub

#End Region

#Region " Rules and Validation "

    ''' <summary>
    ''' Each rule either stores a message under its key or removes that key, so calling this
    ''' repeatedly is idempotent. Keys double as the column names the Item indexer answers for.
    ''' Rules for child lists are only touched when the list is loaded, so a message set earlier
    ''' stays in place while the list is Nothing.
    ''' </summary>
    Protected Sub ValidateMe()
        If mArticleNo.Length = 0 Then
            mRules("ArticleNo") = "Varenr kan ikke være blankt. "
        Else
            mRules.Remove("ArticleNo")
        End If

        If mName.Length = 0 Then
            mRules("Name") = "Navn kan ikke være blankt. "
        Else
            mRules.Remove("Name")
        End If

        ' ISNullID considers both the loaded PostingGroup object and the stored mPostingGroupID,
        ' and the rule fails when it yields 0.
        If ObjectBase.ISNullID(mPostingGroup, mPostingGroupID) = 0 Then
            mRules("PostingGroup.ID") = "Du må velge hovedgruppe. "
        Else
            mRules.Remove("PostingGroup.ID")
        End If

        If mEanNos IsNot Nothing Then
            If Not mEanNos.IsValid Then
                mRules("EanNos") = "Et eannr har en feil. "
            Else
                mRules.Remove("EanNos")
            End If
        End If


        If mSizeColors IsNot Nothing Then
            If Not mSizeColors.IsValid Then
                mRules("SizeColors") = "En farge/størrelse kombinasjon har en feil. "
            Else
                mRules.Remove("SizeColors")
            End If
        End If

        If mArticleAdditions IsNot Nothing Then
            If Not mArticleAdditions.IsValid Then
                mRules("ArticleAdditions") = "Et varetillegg har en feil. "
            Else
                mRules.Remove("ArticleAdditions")
            End If
        End If

        If mAlternatives IsNot Nothing Then
            If Not mAlternatives.IsValid Then
                mRules("Alternatives") = "Et varealternativ har en feil. "
            Else
                mRules.Remove("Alternatives")
            End If
        End If

        ' The ID > 0 test keeps a new, unsaved article, whose ID may match an unsaved linked
        ' article's ID, from being flagged as linking to itself.
        If mExtraArticle IsNot Nothing AndAlso mExtraArticle.ID > 0 AndAlso mExtraArticle.ID = Me.ID Then
            mRules("ExtraArticle") = "Følgevare kan ikke være samme som hovedvaren. "
        Else
            mRules.Remove("ExtraArticle")
        End If

        If mReplacementArticle IsNot Nothing AndAlso mReplacementArticle.ID > 0 AndAlso mReplacementArticle.ID = Me.ID Then
            mRules("ReplacementArticle") = "Erstatningsvare kan ikke være samme som hovedvaren. "
        Else
            mRules.Remove("ReplacementArticle")
        End If

        ' The conflict is recorded under both keys so that both bound fields show an error, and
        ' both keys are cleared together.
        If mVisibleOnWeb AndAlso mSplitComponent Then
            mRules("SplitComponent") = "Kan ikke splitte komponentvare som er synlig på web. "
            mRules("VisibleOnWeb") = "Komponentvare som splittes kan ikke være synlig på web. "
        Else
            mRules.Remove("SplitComponent")
            mRules.Remove("VisibleOnWeb")
        End If

        ' Only checked when selling as components, since only then does the component tree get
        ' expanded.
        If mSellAsComponents AndAlso ContainsComponentOfSelf(Me.Components) Then
            mRules("SellAsComponents") = "En av Komponentene inneholder aktuell vare. "
        Else
            mRules.Remove("SellAsComponents")
        End If

        ' A missing nutrition fact counts as valid. Otherwise the nutrition fact's own Error text
        ' becomes this rule's message.
        If mNutritionFact Is Nothing OrElse mNutritionFact.IsValid Then
            mRules.Remove("NutritionFact")
        Else
            mRules("NutritionFact") = mNutritionFact.Error
        End If

        CheckRules()
    End Sub

    ''' <summary>
    ''' Walks the component tree depth-first and descends only into components whose article is
    ''' itself sold as components. Example: if A contains B, B sells as components, and B contains
    ''' A, then checking A finds A inside B's list and returns True. A match stops the walk at once.
    ''' </summary>
    Private Function ContainsComponentOfSelf(ByVal list As SmartList(Of Component)) As Boolean
        For Each comp As Component In list
            If comp.Article.ID = Me.ID Then
                Return True
            ElseIf comp.Article.SellAsComponents AndAlso ContainsComponentOfSelf(comp.Article.Components) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Joins all rule messages with line breaks into the Error text. The Error change notification
    ''' is raised only when the text actually differs, while SetIsValid is called on every pass.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim errors(mRules.Count) As String
            mRules.Values.CopyTo(errors, 0)
            Dim err As String = Join(errors, vbCrLf)
            If mError <> err Then
                mError = err
                Me.OnPropertyChange("Error")
            End If
            Me.SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                Me.OnPropertyChange("Error")
            End If
            Me.SetIsValid(True)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the message stored under a rule key such as "Name" or "PostingGroup.ID", or an empty
    ''' string when that key has no rule, which binding treats as no error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            End If
            Return String.Empty
        End Get
    End Property


#End Region

#Region " Method "

    Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Returns False without changing anything when another article already has this number; the
    ''' lookup doubles single quotes because the number is inserted into the filter text. On success
    ''' the number changes and revalidation runs only if the value actually differed.
    ''' </summary>
    Public Function SetNewArticleNo(ByVal ArticleNo As String) As Boolean
        Dim articleTest As New Article
        If articleTest.Fetch("ArticleNo='" & Replace(ArticleNo, "'", "''") & "'") Then
            Return False
        Else
            If Me.ChangeProperty(mArticleNo, ArticleNo) Then
                Me.OnPropertyChange("ArticleNo")
                Me.ValidateMe()
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same as SetNewArticleNo but skips the uniqueness lookup, so the caller must make sure the
    ''' number is not taken.
    ''' </summary>
    Public Sub SetNewArticleNoWithoutCheck(ByVal ArticleNo As String)
        If Me.ChangeProperty(mArticleNo, ArticleNo) Then
            Me.OnPropertyChange("ArticleNo")
            Me.ValidateMe()
        End If
    End Sub


    ''' <summary>
    ''' Loads the Picture column on demand and builds an Image from its bytes. A DBNull value only
    ''' clears the exists flag and leaves mImage as it was. HasImage is notified only when the
    ''' exists flag flips. Any exception is caught, so the fetched flag is set afterwards even if
    ''' loading failed.
    ''' </summary>
    Protected Sub GetImage()
        Using sc As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            sc.Parameters.AddWithValue("ArticleID", mID)
            sc.CommandText = "Select Picture from articles where ArticleID=@ArticleID"
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            Try
                Dim value As Object = sc.ExecuteScalar()
                If value IsNot DBNull.Value Then
                    mImage = Image.FromStream(New System.IO.MemoryStream(CType(value, Byte())), True)
                    If Me.ChangeProperty(mImageExists, True) Then
                        Me.OnPropertyChange("HasImage")
                    End If
                Else
                    If Me.ChangeProperty(mImageExists, False) Then
                        Me.OnPropertyChange("HasImage")
                    End If
                End If
            Catch e As Exception
            Finally
                MyBase.SqlCon.Close()
            End Try
        End Using
        ' Whatever the outcome, the image counts as loaded and unchanged, matching the database.
        mImageFetched = True
        mImageChanged = False
    End Sub

    Public Function VisibleOnWebChanged() As Boolean
        ' True when the current web visibility differs from the nVisibleOnWeb value; ClearMe
        ' resets both to False.
        Return Not (nVisibleOnWeb = mVisibleOnWeb)
    End Function

    Public Function ImageChanged() As Boolean
        Return nImageChanged
    End Function

#End Region

#Region " EventRoutines "

    ''' <summary>
    ''' Marks the article dirty when a linked object's ID changes. The empty property name asks
    ''' bound clients to refresh every property.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        MyBase.SetIsChanged(True)
        Me.SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        Me.OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Same as LinkedIdChanged, but also revalidates, for links that take part in the rules, such
    ''' as the extra and replacement articles.
    ''' </summary>
    Protected Sub LinkedIdWithCheckChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        MyBase.SetIsChanged(True)
        Me.SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        Me.ValidateMe()
        Me.OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Revalidation is needed because the posting group ID is a required rule in ValidateMe.
    ''' </summary>
    Protected Sub PostingGroupIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        MyBase.SetIsChanged(True)
        Me.SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        Me.ValidateMe()
        Me.OnPropertyChange(String.Empty)
    End Sub

    Protected Sub CurrencyIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        MyBase.SetIsChanged(True)
        Me.SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        Me.OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' FirstEanNo is derived from the EAN list, so any list change may alter it.
    ''' </summary>
    Protected Sub EanNos_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        Me.OnPropertyChange("FirstEanNo")
    End Sub

    ''' <summary>
    ''' Only a change to the changed state propagates to the article; a list returning to unchanged
    ''' does not clear the article's own flag.
    ''' </summary>
    Protected Sub ListIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        If e.NewState Then
            MyBase.SetIsChanged(True)
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        End If
    End Sub

    ''' <summary>
    ''' A child list's validity feeds the list rules in ValidateMe, so any flip re-runs them.
    ''' </summary>
    Protected Sub ListIsValidChanged(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        Me.ValidateMe()
    End Sub

    ''' <summary>
    ''' The four component totals are derived from the component list and are announced whenever it
    ''' changes.
    ''' </summary>
    Protected Sub ComponentListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        Me.OnPropertyChange("ComponentCost")
        Me.OnPropertyChange("ComponentPrice")
        Me.OnPropertyChange("ComponentNetIncome")
        Me.OnPropertyChange("ComponentNetCoverage")
    End Sub

#End Region

    ''' <summary>
    ''' Lazily loads stock counts once per article, with a check both outside and inside the lock so
    ''' that concurrent callers run only one query. An unsaved article with an ID of 0 or less just
    ''' gets zeros. Either way mStockChange is reset and the fetched flag set.
    ''' </summary>
    Protected Sub RefreshStock()
        If Not mStockFetched Then
            SyncLock RefreshStockSyncLock
                If Not mStockFetched Then
                    If mId > 0 Then
                        Dim sc As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
                        sc.Parameters.AddWithValue("ArticleID", mId)
                        ' NOTE Columns indexes are referred in code below - change dependent code if columns are changed
                        sc.CommandText = "Select (select c from received with (noexpand) where aid=@articleid), (select c from sold with (noexpand) where aid=@articleid), (select c from inpurchase with (noexpand) where aid=@articleid)," &
                                        "isnull((select c from InOrder with (noexpand) where aid=@articleid),0) - isnull((select c from InOrderExempt with (noexpand) where aid=@articleid),0) - isnull((select c from InOrderNotAffects with (noexpand) where aid=@articleid),0) + isnull((select c from InOrderExemptNotAffects with (noexpand) where aid=@articleid),0), " &
                                        "(select c from ReceivedExempt with (noexpand) where aid=@articleid), (select c from SoldExempt with (noexpand) where aid=@articleid)"
                        ' The reader is opened with CloseConnection, and the Finally block also
                        ' closes the connection, so it is released even if reading throws.
                        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
                        Try
                            Using sdr As SqlClient.SqlDataReader = sc.ExecuteReader(CommandBehavior.CloseConnection)
                                If sdr.Read() Then
                                    ' Stock is received minus sold (columns 0 and 1). Available
                                    ' stock subtracts the net in-order count (column 3) and exempt
                                    ' receipts (column 4) and adds back exempt sales (column 5).
                                    ' Example: received 10, sold 3 gives stock 7; with 2 in order,
                                    ' 1 exempt received and 0 exempt sold, available is 7 - 2 - 1
                                    ' + 0 = 4. A NULL column counts as 0.
                                    mStock = ObjectBase.IsNull(sdr.Item(0), 0) - ObjectBase.IsNull(sdr.Item(1), 0)
                                    mAvailableStock = mStock - ObjectBase.IsNull(sdr.Item(3), 0) - ObjectBase.IsNull(sdr.Item(4), 0) + ObjectBase.IsNull(sdr.Item(5), 0)
                                    mPurchaseOrderCount = ObjectBase.IsNull(sdr.Item(2), 0)
                                    mOrderCount = ObjectBase.IsNull(sdr.Item(3), 0)
                                End If
                            End Using
                        Catch ex As Exception
                            Throw
                        Finally
                            MyBase.SqlCon.Close()
                        End Try
                        mStockChange = 0
                        mStockFetched = True
                    Else
                        mStock = 0
                        mPurchaseOrderCount = 0
                        mAvailableStock = 0
                        mOrderCount = 0
                        mStockChange = 0
                        mStockFetched = True
                    End If
                End If
            End SyncLock
        End If
    End Sub


#Region " Copy "

    ''' <summary>
    ''' Prepares the article to be saved as a new one. The article number and EANs are cleared
    ''' because they must be unique, child rows are turned into copies, stock and purchase history
    ''' are zeroed, and the image is dropped. Revalidation then flags the blank article number
    ''' before the base copy runs.
    ''' </summary>
    Public Overrides Sub MakeCopy()
        mArticleNo = String.Empty
        mNewArticleNo = String.Empty
        EanNos.Clear()
        ' Each size/colour is copied and loses its own EANs, for the same uniqueness reason as the
        ' article's EANs.
        For Each sc As SizeColor In SizeColors
            sc.MakeCopy()
            sc.EanNos.Clear()
        Next
        For Each c As Component In Me.Components
            c.MakeCopy()
        Next
        For Each a As ArticleAddition In Me.ArticleAdditions
            a.MakeCopy()
        Next
        For Each a As ArticleAlternative In Me.Alternatives
            a.MakeCopy()
        Next

        mStockChange = 0
        mStock = 0
        mAvailableStock = 0
        mOrderCount = 0
        mPurchaseOrderCount = 0

        mAveragePurchasePrice = 0
        mLastPurchase = New Date(2000, 1, 1)
        mLastSale = New Date(2000, 1, 1)

        ' A copy has no stored movements, so its zeroed stock counts are treated as already
        ' loaded.
        mStockFetched = True
        mNutritionFact = Nothing
        mLastPurchaseOrderLine = New PurchaseOrderLine
        mLastOrderLine = New OrderLine
        mNextPurchaseOrderLine = New PurchaseOrderLine
        mLastStockOrderLine = New StockOrderLine()

        mRules.Remove("UseSizeColor")
        mImage = Nothing
        If mImages IsNot Nothing Then mImages.Clear()

        Me.ValidateMe()

        MyBase.MakeCopy()

    End Sub

#End Region

    ''' <summary>
    ''' Builds a fresh list on every read, so each access queries the database again. When stock
    ''' control is off, the list stays empty.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Collection, "", 100, "Saldodetaljer", True, False, True)>
    Public ReadOnly Property StockDetail As SmartList(Of StockDetail)
        Get
            Dim sl As New SmartList(Of StockDetail)
            If mStockControl Then
                Dim sc As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
                sc.Parameters.AddWithValue("ArticleID", mId)
                ' Purchase lines of line type 2 add their counts and qualifying order lines
                ' subtract theirs. Locations marked ExemptAvailability are left out of both. The
                ' union is summed per size/colour and location pair.
                sc.CommandText = "select SizeColorID, LocationID, sum([Count]) from (" &
                                "Select SizeColorID, purchaseorderlines.LocationID, [count] from purchaseorderlines left join locations on purchaseorderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and linetype=2 and articleid=@articleid " &
                                "union all " &
                                "select SizeColorID, OrderLines.LocationID, -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (OrderType=0 or OrderType=1 or OrderType=3 or (OrderType=2 and invoiceno>0) or (OrderType=2 and (InvoiceNo=0 or InvoiceNo is null) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or LineType=3) and articleid=@articleid) as p " &
                                "group by SizeColorID, LocationID order by SizeColorID, LocationID"
                If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
                Try
                    Using sdr As SqlClient.SqlDataReader = sc.ExecuteReader()
                        While sdr.Read
                            Dim sd As New StockDetail
                            ' NULL size/colour or location IDs become 0, the same zero that
                            ' GetOrderCount takes to mean "no location" or "no size/colour".
                            sd.mSizeColorID = ObjectBase.IsNull(sdr(0), 0)
                            sd.mLocationID = ObjectBase.IsNull(sdr(1), 0)
                            sd.mAvailableStock = sdr(2)
                            sl.Add(sd)
                        End While
                    End Using

                Catch ex As Exception
                    Throw

                Finally
                    MyBase.SqlCon.Close()
                End Try

            End If
            Return sl
        End Get

    End Property


    ''' <summary>
    ''' Sums the order-line counts for this article at one location and size/colour. A 0 for either
    ''' argument selects lines where that column is NULL instead of matching an ID. Only order type
    ''' 0, and uninvoiced type 2 orders that affect availability, are included. Lines at locations
    ''' marked ExemptAvailability are left out.
    ''' </summary>
    Public Function GetOrderCount(ByVal LocationID As Integer, ByVal SizeColorID As Integer) As Decimal
        Dim sc As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        sc.Parameters.AddWithValue("ArticleID", mId)
        sc.CommandText = "select isnull(sum([count]),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (OrderType=0 or (OrderType=2 and (InvoiceNo is null or InvoiceNo=0) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or Linetype=3) and articleid=@articleid"

        If LocationID = 0 Then
            sc.CommandText &= " and orderlines.LocationID is null"
        Else
            sc.Parameters.AddWithValue("LocationID", LocationID)
            sc.CommandText &= " and orderlines.LocationID=@LocationID"
        End If

        If SizeColorID = 0 Then
            sc.CommandText &= " and SizeColorID is null"
        Else
            sc.Parameters.AddWithValue("SizeColorID", SizeColorID)
            sc.CommandText &= " and SizeColorID=@SizeColorID"
        End If

        MyBase.SqlCon.Open()

        ' The query wraps the sum in isnull, so no matching lines gives 0 rather than DBNull.
        Dim OrderCount As Decimal = sc.ExecuteScalar()
        MyBase.SqlCon.Close()
        Return OrderCount

    End Function

End Class
