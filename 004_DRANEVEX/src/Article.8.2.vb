' Saves an Article to the Articles table and then updates the in-memory object to match what the
' database stored. SaveMe first settles the article number: either a pending renumbering held in
' mNewArticleNo, or the "+" marker that asks the server to pick the next free number. It then
' binds every field as a SqlCommand parameter and picks one of eight SQL texts from three
' questions: is the row new, is the number "+", and has the picture changed. Inserts read back the
' new ID, RowVersion and number through an OUTPUT clause, while updates match on ID plus
' RowVersion and report the affected row count, so a stale copy is refused. Only after the write
' returns normally are loaded child collections accepted, the pending number cleared, events
' raised and any pending stock change passed on and reloaded.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient
Imports System.Web
Imports System.Text
Imports ReportsBO



Partial Public Class Article
	Inherits ObjectBase
	Implements IDataErrorInfo, IActivePassive(Of ArticleStatusEnum)

	''' <summary>
	''' Runs only when IsValid holds; otherwise it throws a WarningException carrying mError and
	''' writes nothing. Write failures surface as WarningException with the article number in the
	''' text, and an update conflict uses the localized ChangedByOtherUser message. Everything after
	''' the database Try block runs only when the write returned normally, so a thrown error leaves
	''' child collections, mNewArticleNo and the stock state untouched.
	''' </summary>
	Protected Overrides Sub SaveMe()
		If IsValid Then

			' One command carries every parameter, and the SQL text is chosen later, so all shared
			' parameters are bound before the statement is known. Names are given without the @
			' prefix, which SqlClient accepts and matches to the @ placeholders.
			Dim lCmd As SqlCommand = SqlCon.CreateCommand()

			' A renumbering is requested through mNewArticleNo and applied only when it is
			' non-empty and differs from the current number. Example: current "1001" with new
			' "1001" skips the block, while new "2001" goes through the uniqueness check below.
			If Not mNewArticleNo = String.Empty AndAlso Not mArticleNo = mNewArticleNo Then
				' "+" is taken over without a lookup because the real number is chosen inside the
				' SQL statement, so there is nothing to check yet.
				If mNewArticleNo = "+" Then
					mArticleNo = mNewArticleNo
				Else
					' Constructs an Article from the requested number and treats a positive ID as
					' that number already being held by another row.
					Dim q As Article = New Article(mNewArticleNo)

					If q.ID > 0 Then
						' The message names both the old and the requested number; at this point
						' nothing is bound and the connection has not been opened, so no cleanup
						' is needed.
						Throw New WarningException("Kunne ikke endre nr på " & mArticleNo & " til " & mNewArticleNo & " (Nummeret eksisterer allerede)")
					End If
					' mArticleNo now carries the new number into @ArticleNo, while mNewArticleNo
					' itself is cleared only after the write succeeds.
					mArticleNo = mNewArticleNo
				End If

			End If

			' Setting Size on the returned SqlParameter caps the declared length sent to SQL
			' Server, here 50. In both "+" statements @ArticleNo is bound but not referenced,
			' because the server computes the number there.
			lCmd.Parameters.AddWithValue("ArticleNo", mArticleNo).Size = 50
			lCmd.Parameters.AddWithValue("Name", mName).Size = 100
			' Each reference goes through ObjectBase.IsNullIDDB with both the loaded related
			' object and its stored ID, and the same pattern repeats for the *ID parameters below.
			' A parameter added here must also appear in each statement text that should write it,
			' in the column list and VALUES or SET clause.
			lCmd.Parameters.AddWithValue("MainGroupID", ObjectBase.IsNullIDDB(mMainGroup, mMainGroupID))

			' Plain values are bound with AddWithValue, which infers the SQL type from the .NET
			' type of each field, so changing a field's type changes what is sent.
			lCmd.Parameters.AddWithValue("SalesPrice", mSalesPrice)
			lCmd.Parameters.AddWithValue("PurchasePrice", mPurchasePrice)
			lCmd.Parameters.AddWithValue("OfferPrice", mOfferPrice)
			lCmd.Parameters.AddWithValue("StartOfferPrice", mStartOfferPrice)
			lCmd.Parameters.AddWithValue("StopOfferPrice", mStopOfferPrice)
			' PurchaseCount is also one of the properties announced after a stock change at the
			' end of the method.
			lCmd.Parameters.AddWithValue("PackingCount", mPackingCount)
			lCmd.Parameters.AddWithValue("PurchaseCount", mPurchaseCount)
			' Unlike its neighbours, this line passes the Supplier property rather than a backing
			' field to IsNullIDDB.
			lCmd.Parameters.AddWithValue("SupplierID", ObjectBase.IsNullIDDB(Supplier, mSupplierID))
			' Left cuts SupplierArticleNo to 50 characters before binding; a 60-character supplier
			' number is stored as its first 50.
			lCmd.Parameters.AddWithValue("SupplierArticleNo", Left(mSupplierArticleNo, 50))
			lCmd.Parameters.AddWithValue("PostingGroupID", ObjectBase.IsNullIDDB(mPostingGroup, mPostingGroupID))
			lCmd.Parameters.AddWithValue("Freight", mFreight)
			lCmd.Parameters.AddWithValue("AveragePurchasePrice", mAveragePurchasePrice)
			lCmd.Parameters.AddWithValue("SerialNumbers", mSerialNumbers)
			' NobbNo is declared with length 20.
			lCmd.Parameters.AddWithValue("NobbNo", mNobbNo).Size = 20
			lCmd.Parameters.AddWithValue("ProducerArticleNo", mProducerArticleNo).Size = 50
			lCmd.Parameters.AddWithValue("StockControl", mStockControl)
			lCmd.Parameters.AddWithValue("UpdateOutPrice", mUpdateOutPrice)
			lCmd.Parameters.AddWithValue("DoNotAskForPrice", mDoNotAskForPrice)
			lCmd.Parameters.AddWithValue("ExtraArticleID", ObjectBase.IsNullIDDB(mExtraArticle, mExtraArticleID))
			' Description is cut to 6000 characters, so a 6500-character text keeps its first
			' 6000.
			lCmd.Parameters.AddWithValue("Description", Left(mDescription, 6000))
			lCmd.Parameters.AddWithValue("WebStockLimit", mWebStockLimit)
			lCmd.Parameters.AddWithValue("VisibleOnWeb", mVisibleOnWeb)
			lCmd.Parameters.AddWithValue("SellAsComponents", mSellAsComponents)
			lCmd.Parameters.AddWithValue("ArticleGroup2ID", ObjectBase.IsNullIDDB(mArticleGroup2, mArticleGroup2ID))
			lCmd.Parameters.AddWithValue("PickingListPrinterType", mPickingListPrinterType)
			lCmd.Parameters.AddWithValue("AlternativePrice", mAlternativePrice)
			lCmd.Parameters.AddWithValue("NoDiscount", mNoDiscount)
			lCmd.Parameters.AddWithValue("VatBase", mVatBase)
			lCmd.Parameters.AddWithValue("SuggestedPrice", mSuggestedPrice)
			lCmd.Parameters.AddWithValue("ShowOrderLineInfo", mShowOrderLineInfo)
			lCmd.Parameters.AddWithValue("UseSizeColor", mUseSizeColor)
			lCmd.Parameters.AddWithValue("Weight", mWeight)
			lCmd.Parameters.AddWithValue("CountFromScale", mCountFromScale)
			lCmd.Parameters.AddWithValue("ReplacementArticleID", ObjectBase.IsNullIDDB(mReplacementArticle, mReplacementArticleID))
			lCmd.Parameters.AddWithValue("AlternativePrice2", mAlternativePrice2)
			lCmd.Parameters.AddWithValue("PrintLabels", mPrintLabels)
			lCmd.Parameters.AddWithValue("ExcludeTurnover", mExcludeTurnover)
			lCmd.Parameters.AddWithValue("Status", mStatus)
			lCmd.Parameters.AddWithValue("ArticleGroup3ID", ObjectBase.IsNullIDDB(mArticleGroup3, mArticleGroup3ID))
			lCmd.Parameters.AddWithValue("Coverage", mCoverage)
			lCmd.Parameters.AddWithValue("AskCostPrice", mAskCostPrice)
			lCmd.Parameters.AddWithValue("AutoAlternatives", mAutoAlternatives)
			lCmd.Parameters.AddWithValue("ManufacturerID", ObjectBase.IsNullIDDB(mManufacturer, mManufacturerID))
			lCmd.Parameters.AddWithValue("ProductLineID", ObjectBase.IsNullIDDB(mProductLine, mProductLineID))
			lCmd.Parameters.AddWithValue("DepartmentID", ObjectBase.IsNullIDDB(mDepartment, mDepartmentID))
			lCmd.Parameters.AddWithValue("ProjectID", ObjectBase.IsNullIDDB(mProject, mProjectID))
			lCmd.Parameters.AddWithValue("AcObjectID", ObjectBase.IsNullIDDB(mAcObject, mAcObjectID))
			lCmd.Parameters.AddWithValue("CurrencyID", ObjectBase.IsNullIDDB(mCurrency, mCurrencyID))
			lCmd.Parameters.AddWithValue("CurrencyPurchasePrice", mCurrencyPurchasePrice)
			' StandardLocation is declared with length 50, the same as ArticleNo and
			' ProducerArticleNo.
			lCmd.Parameters.AddWithValue("StandardLocation", mStandardLocation).Size = 50
			lCmd.Parameters.AddWithValue("DutyPercentage", mDutyPercentage)
			lCmd.Parameters.AddWithValue("UnitID", ObjectBase.IsNullIDDB(mUnit, mUnitID))
			' ExternalLink gets the longest declared length among the sized string parameters,
			' 200.
			lCmd.Parameters.AddWithValue("ExternalLink", mExternalLink).Size = 200
			lCmd.Parameters.AddWithValue("FreightPercentage", mFreightPercentage)
			lCmd.Parameters.AddWithValue("MinimumStock", mMinimumStock)
			lCmd.Parameters.AddWithValue("MaximumStock", mMaximumStock)
			lCmd.Parameters.AddWithValue("UsePrognosis", mUsePrognosis)
			lCmd.Parameters.AddWithValue("TareWeight", mTareWeight)
			lCmd.Parameters.AddWithValue("ExtraArticlePrice", mExtraArticlePrice)
			lCmd.Parameters.AddWithValue("DescriptionToInfo", mDescriptionToInfo)
			lCmd.Parameters.AddWithValue("ListPurchasePrice", mListPurchasePrice)
			' Name2 is declared with length 100, matching Name.
			lCmd.Parameters.AddWithValue("Name2", mName2).Size = 100
			lCmd.Parameters.AddWithValue("Recommended", mRecommended)
			lCmd.Parameters.AddWithValue("Factor", mFactor)
			lCmd.Parameters.AddWithValue("WebPurchaseType", mWebPurchaseType)
			lCmd.Parameters.AddWithValue("WebArticleGroup1Id", ObjectBase.IsNullIDDB(mWebArticleGroup1, mWebArticleGroup1ID))
			lCmd.Parameters.AddWithValue("WebArticleGroup2Id", ObjectBase.IsNullIDDB(mWebArticleGroup2, mWebArticleGroup2ID))
			lCmd.Parameters.AddWithValue("WebArticleGroup3Id", ObjectBase.IsNullIDDB(mWebArticleGroup3, mWebArticleGroup3ID))
			lCmd.Parameters.AddWithValue("PriceUnit", mPriceUnit)
			lCmd.Parameters.AddWithValue("PriceUnitAmount", mPriceUnitAmount)
			lCmd.Parameters.AddWithValue("Volume", mVolume)
			lCmd.Parameters.AddWithValue("HideWebIfEmpty", mHideWebIfEmpty)
			lCmd.Parameters.AddWithValue("WebShopPrice", mWebShopPrice)
			' The thirteen category references, ArticleCategory1ID through ArticleCategory13ID,
			' are all resolved through IsNullIDDB.
			lCmd.Parameters.AddWithValue("ArticleCategory1ID", ObjectBase.IsNullIDDB(mArticleCategory1, mArticleCategory1ID))
			lCmd.Parameters.AddWithValue("ArticleCategory2ID", ObjectBase.IsNullIDDB(mArticleCategory2, mArticleCategory2ID))
			lCmd.Parameters.AddWithValue("ArticleCategory3ID", ObjectBase.IsNullIDDB(mArticleCategory3, mArticleCategory3ID))
			lCmd.Parameters.AddWithValue("ArticleCategory4ID", ObjectBase.IsNullIDDB(mArticleCategory4, mArticleCategory4ID))
			lCmd.Parameters.AddWithValue("ArticleCategory5ID", ObjectBase.IsNullIDDB(mArticleCategory5, mArticleCategory5ID))
			lCmd.Parameters.AddWithValue("ArticleCategory6ID", ObjectBase.IsNullIDDB(mArticleCategory6, mArticleCategory6ID))
			lCmd.Parameters.AddWithValue("ArticleCategory7ID", ObjectBase.IsNullIDDB(mArticleCategory7, mArticleCategory7ID))
			lCmd.Parameters.AddWithValue("ArticleCategory8ID", ObjectBase.IsNullIDDB(mArticleCategory8, mArticleCategory8ID))
			lCmd.Parameters.AddWithValue("ArticleCategory9ID", ObjectBase.IsNullIDDB(mArticleCategory9, mArticleCategory9ID))
			lCmd.Parameters.AddWithValue("ArticleCategory10ID", ObjectBase.IsNullIDDB(mArticleCategory10, mArticleCategory10ID))
			lCmd.Parameters.AddWithValue("ArticleCategory11ID", ObjectBase.IsNullIDDB(mArticleCategory11, mArticleCategory11ID))
			lCmd.Parameters.AddWithValue("ArticleCategory12ID", ObjectBase.IsNullIDDB(mArticleCategory12, mArticleCategory12ID))
			lCmd.Parameters.AddWithValue("ArticleCategory13ID", ObjectBase.IsNullIDDB(mArticleCategory13, mArticleCategory13ID))
			lCmd.Parameters.AddWithValue("Info1", mInfo1)
			lCmd.Parameters.AddWithValue("Info2", mInfo2)
			lCmd.Parameters.AddWithValue("Info3", mInfo3)

			lCmd.Parameters.AddWithValue("SplitComponent", mSplitComponent)
			lCmd.Parameters.AddWithValue("LimitOfferPrice", mLimitOfferPrice)

			' LoyaltyProgramId is bound as a raw value, not through IsNullIDDB like the other
			' references.
			lCmd.Parameters.AddWithValue("LoyaltyProgramId", mLoyaltyProgramId)
			lCmd.Parameters.AddWithValue("NonStockItem", mNonStockItem)
			lCmd.Parameters.AddWithValue("PurchaseLeadTime", mPurchaseLeadTime)

			' The ten price columns, Price1 to Price10, are bound as plain values.
			lCmd.Parameters.AddWithValue("Price1", mPrice1)
			lCmd.Parameters.AddWithValue("Price2", mPrice2)
			lCmd.Parameters.AddWithValue("Price3", mPrice3)
			lCmd.Parameters.AddWithValue("Price4", mPrice4)
			lCmd.Parameters.AddWithValue("Price5", mPrice5)
			lCmd.Parameters.AddWithValue("Price6", mPrice6)
			lCmd.Parameters.AddWithValue("Price7", mPrice7)
			lCmd.Parameters.AddWithValue("Price8", mPrice8)
			lCmd.Parameters.AddWithValue("Price9", mPrice9)
			lCmd.Parameters.AddWithValue("Price10", mPrice10)
			lCmd.Parameters.AddWithValue("LoyaltyCardType", mLoyaltyCardType)
			lCmd.Parameters.AddWithValue("ShipmentType", mShipmentType)
			lCmd.Parameters.AddWithValue("ShipmentAmount", mShipmentAmount)
			lCmd.Parameters.AddWithValue("Length", mLength)
			lCmd.Parameters.AddWithValue("Width", mWidth)
			lCmd.Parameters.AddWithValue("Height", mHeight)

			lCmd.Parameters.AddWithValue("HideOnInvoice", mHideOnInvoice)

			lCmd.Parameters.AddWithValue("CoverageWarning", mCoverageWarning)
			' LocationId is the last parameter shared by all statements. Picture, ArticleID and
			' RowVersion are added only in the cases that use them.
			lCmd.Parameters.AddWithValue("LocationId", ObjectBase.IsNullIDDB(mLocation, mLocationId))

			' Picture is bound only when mImageChanged is set, and only the four statement texts
			' used in that case name the Picture column. An unchanged picture is therefore neither
			' sent nor overwritten on update, and it is left out of the column list on insert.
			If mImageChanged Then
				lCmd.Parameters.Add("Picture", SqlDbType.Image)
				' Removing the image stores DBNull, clearing the column.
				If mImage Is Nothing Then
					lCmd.Parameters("Picture").Value = System.DBNull.Value
				Else
					' A set image goes through Tools.ResizeImageAndReturnByteArray with a 1500 by
					' 1500 bound, and the resulting bytes fill the SqlDbType.Image parameter.
					lCmd.Parameters("Picture").Value = Tools.ResizeImageAndReturnByteArray(mImage, 1500, 1500, True, False)
				End If
			End If

			' The connection is opened only when closed; the Finally below closes it either way.
			If SqlCon.State = ConnectionState.Closed Then
				SqlCon.Open()
			End If

			' The outer Try exists for its Finally, which closes SqlCon on every path out of the
			' database work, including thrown warnings. Its Catch only rethrows, keeping the
			' original exception and stack.
			Try
				' mID of 0 marks an object that was never stored, so an INSERT is chosen;
				' otherwise an UPDATE guarded by RowVersion runs.
				If mID = 0 Then
					' The "+" inserts compute the number in SQL. Every existing ArticleNo made
					' only of digits and shorter than 32 characters is cast to decimal(32) and
					' increased by 1, and Setup.minnextartno is added as a candidate. The left
					' join removes candidates already used as an ArticleNo, the range filter keeps
					' minnextartno through maxnextartno, and the smallest survivor is used.
					' Example: existing 1000, 1001 and 1005 with range 1000 to 1999 give
					' candidates 1001, 1002, 1006 and 1000; 1000 and 1001 are taken, so 1002 is
					' used.
					If mArticleNo = "+" Then
						If mImageChanged Then
							' The HAVING clause makes the SELECT yield no row when no free number
							' exists in the range, so nothing is inserted and the reader below
							' comes back empty. OUTPUT returns ArticleId, RowVersion and the
							' chosen ArticleNo in that order.
							lCmd.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Picture, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo Select cast(min(a.articleno) As varchar), @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Picture, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId from (Select cast(articleno As Decimal(32))+1 As articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup) having min(a.articleno) is not null"
						Else
							' Same free-number insert without the Picture column and value, used
							' when the picture has not changed.
							lCmd.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo select cast(min(a.articleno) as varchar), @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId from (select cast(articleno as decimal(32))+1 as articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup) having min(a.articleno) is not null"
						End If
					Else
						' With an explicit number, a plain VALUES insert writes @ArticleNo. It
						' still returns the same three OUTPUT columns, so the reading code is
						' shared with the "+" case.
						If mImageChanged Then
							lCmd.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Picture, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo values (@ArticleNo, @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Picture, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId)"
						Else
							lCmd.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo values (@ArticleNo, @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId)"
						End If
					End If

					' Failures in ExecuteReader are turned into WarningException after closing the
					' connection, carrying over the original message text.
					Dim lRead As SqlDataReader
					Try
						lRead = lCmd.ExecuteReader()
					Catch ex As SqlException
						' SQL Server error 2627 is a unique key violation and is reported as the
						' number already being in use.
						If ex.Number = 2627 Then
							SqlCon.Close()
							' The connection is closed before the throw; the outer Finally closes
							' it again, which has no further effect.
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ") " & vbNewLine & "Det finnes en vare med samme nr fra før")
						Else
							SqlCon.Close()
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ") " & vbNewLine & ex.Message)
						End If
					Catch ex As Exception
						SqlCon.Close()
						Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ") " & vbNewLine & ex.Message)
					End Try
					' A returned row means the insert happened. Column 0 is the new ArticleId, and
					' column 1 is the RowVersion, which the next update of this object must send
					' back.
					If lRead.HasRows Then
						lRead.Read()
						' mID is set through ChangeProperty; OnIdChanged follows only after the
						' reader and connection are closed.
						ChangeProperty(mID, lRead.GetInt32(0))
						mRowVersion = lRead.GetValue(1)
						' Both insert statements output three columns, so this branch always reads
						' back the stored number. When ChangeProperty returns True for it, for
						' example "+" against a stored "1002", the ArticleNo change is announced.
						If lRead.FieldCount = 3 Then
							If ChangeProperty(mArticleNo, lRead.GetString(2)) Then
								lRead.Close()
								' The reader is closed before the connection, and OnPropertyChange
								' runs after both, so listeners run with both already released.
								SqlCon.Close()
								OnPropertyChange("ArticleNo")
							Else
								lRead.Close()
								SqlCon.Close()
							End If
						Else
							lRead.Close()
							SqlCon.Close()
						End If
					Else
						' No row means the insert wrote nothing. For "+" this is the empty-range
						' case from the HAVING clause, so that message points to the number series
						' in setup.
						lRead.Close()
						SqlCon.Close()
						If mArticleNo = "+" Then
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & "), sjekk nummerserie for + i oppsett.")
						Else
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ")")
						End If

					End If
					' Raised only after a successful insert, once mID holds the database key.
					OnIdChanged()
				Else
					' On the update path with "+", the SET clause assigns ArticleNo from the same
					' free-number search used by the insert, minus the HAVING clause, so an
					' existing article can be renumbered into the series.
					If mArticleNo = "+" Then
						If mImageChanged Then
							' The trailing SELECT returns @@ROWCOUNT, the new RowVersion and the
							' assigned ArticleNo. These three columns let the reading code pick up
							' the number the server chose.
							lCmd.CommandText = "Update Articles set ArticleNo=(select min(a.articleno) from (select cast(articleno as decimal(32))+1 as articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup)), Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Picture=@Picture, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion, ArticleNo from Articles where ArticleID=@ArticleID"
						Else
							lCmd.CommandText = "Update Articles set ArticleNo=(select min(a.articleno) from (select cast(articleno as decimal(32))+1 as articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup)), Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion, ArticleNo from Articles where ArticleID=@ArticleID"
						End If
					Else
						' An update with an explicit number writes @ArticleNo as bound and selects
						' only @@ROWCOUNT and RowVersion, so FieldCount is 2 and the number is not
						' read back.
						If mImageChanged Then
							lCmd.CommandText = "Update Articles set ArticleNo=@ArticleNo, Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Picture=@Picture, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion from Articles where ArticleID=@ArticleID"
						Else
							lCmd.CommandText = "Update Articles set ArticleNo=@ArticleNo, Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion from Articles where ArticleID=@ArticleID"
						End If
					End If

					' These parameters are added only on the update path because only the update
					' statements use them. Filtering on both ArticleID and RowVersion makes the
					' update match nothing when another save has changed the row since this copy
					' was loaded.
					lCmd.Parameters.AddWithValue("ArticleID", mID)
					lCmd.Parameters.AddWithValue("RowVersion", mRowVersion)

					' Unlike on the insert path, errors from this ExecuteReader are not wrapped;
					' they reach the caller through the outer Catch, which rethrows them.
					Dim lRead As SqlDataReader = lCmd.ExecuteReader()
					lRead.Read()
					' Column 0 is the @@ROWCOUNT of the UPDATE. A value of 0 means the RowVersion
					' no longer matched, so the save is refused and the object keeps its old
					' RowVersion.
					If lRead(0) = 0 Then
						lRead.Close()
						SqlCon.Close()
						' String.Format fills the localized message with GetClassName().
						Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
					End If
					' The new RowVersion replaces the old one so the next save of this same object
					' passes the check.
					mRowVersion = lRead(1)
					' Only the "+" update statements return three columns.
					If lRead.FieldCount = 3 Then
						If ChangeProperty(mArticleNo, lRead.GetString(2)) Then
							lRead.Close()
							SqlCon.Close()
							OnPropertyChange("ArticleNo")
						Else
							lRead.Close()
							SqlCon.Close()
						End If
					Else
						lRead.Close()
						SqlCon.Close()
					End If

				End If
				' Reached only after a successful insert or update. The picture now matches the
				' database, so later saves omit the Picture column until the image changes again.
				mImageChanged = False
				mImageFetched = True

			Catch ex As Exception
				Throw

			Finally
				' Closing an already closed SqlConnection has no effect, so the earlier Close
				' calls on each path do not clash with this one.
				SqlCon.Close()
			End Try

			' Child collections are touched only when loaded, and AcceptChanges is called on each
			' only after the article row is stored. NutritionFact is reached through its property,
			' while the others use their fields.
			If Not mNutritionFact Is Nothing Then
				NutritionFact.AcceptChanges()
			End If

			If Not mEanNos Is Nothing Then
				mEanNos.AcceptChanges()
			End If
			If Not mSizeColors Is Nothing Then
				mSizeColors.AcceptChanges()
			End If
			If Not mAlternatives Is Nothing Then
				mAlternatives.AcceptChanges()
			End If

			If Not mComponents Is Nothing Then
				mComponents.AcceptChanges()
			End If

			If Not mArticleAdditions Is Nothing Then
				mArticleAdditions.AcceptChanges()
			End If

			If Not mImages Is Nothing Then
				mImages.AcceptChanges()
			End If

			' Clearing the pending number after success stops the next save from running the
			' renumbering check again. The notification fires only when there was something to
			' clear.
			If Not mNewArticleNo = String.Empty Then
				mNewArticleNo = String.Empty
				OnPropertyChange("NewArticleNo")
			End If

			' The database column was set by getdate() on the server, while the object takes the
			' local clock, so the two values can differ by clock skew.
			mLastUpdate = Now()
			OnPropertyChange("LastUpdate")

			' Exceptions from SharedSaved handlers are swallowed, so a failing listener cannot
			' turn a completed save into a reported failure.
			Try
				RaiseEvent SharedSaved(Me, New SavedEventArgs)
			Catch
			End Try

			' nVisibleOnWeb takes the value that was just written.
			nVisibleOnWeb = mVisibleOnWeb

			' A nonzero mStockChange is passed to StockChangeWanted listeners in
			' StockChangeEventArgs. Afterwards mStockFetched is cleared and RefreshStock runs, so
			' the stock figures are reloaded only after the handlers have run. The four
			' stock-related properties are then announced.
			If mStockChange <> 0 Then
				Dim e As New StockChangeEventArgs(mStockChange)
				RaiseEvent StockChangeWanted(Me, e)
				mStockFetched = False
				RefreshStock()
				OnPropertyChange("Stock")
				OnPropertyChange("AvailableStock")
				OnPropertyChange("OrderCount")
				OnPropertyChange("PurchaseCount")
			End If
		Else
			' For an invalid object, mError supplies the reasons, placed on a new line after the
			' fixed text.
			Throw New WarningException("Varen er ikke gyldig." & vbNewLine & mError)
		End If
	End Sub

End Class
