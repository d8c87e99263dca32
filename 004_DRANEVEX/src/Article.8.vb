' Writes one article to the Articles table by choosing among four INSERT and four UPDATE
' statements. The choice depends on whether the row is new, whether the number is the "+"
' placeholder for the next free number in the setup range, and whether the picture changed. One
' SqlCommand is first filled with every field as a parameter, then given its text and run through
' a reader; the returned ID, RowVersion and, where present, the assigned number are copied back
' into the fields. An UPDATE only applies when the stored RowVersion still matches, so a
' concurrent edit ends in a WarningException instead of being overwritten. After the connection is
' closed, loaded child lists accept their changes, the pending new number is cleared and
' SharedSaved is raised; a non-zero mStockChange then raises StockChangeWanted and reloads the
' stock.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR

Partial Public Class Article
	Inherits ObjectBase
	Implements IDataErrorInfo
	Implements IActivePassive(Of ArticleStatusEnum)
	Implements IDisposable

	''' <summary>
	''' Saves only when IsValid holds; otherwise it throws a WarningException carrying mError and
	''' sends nothing to the database. Every failure on the way surfaces as an exception, so a
	''' normal return means the INSERT or UPDATE statement ran and affected the row.
	''' </summary>
	Protected Overrides Sub SaveMe()
		If Me.IsValid Then
			' The command is created from SqlCon while the connection may still be closed; the
			' connection is only opened after all parameters are set and just before a statement
			' runs.
			Dim vCom As SqlCommand = Me.SqlCon.CreateCommand
			' A rename is only attempted when NewArticleNo holds something other than the current
			' number; an empty value, or the same number again, leaves mArticleNo as it is and
			' skips the duplicate check.
			If mNewArticleNo <> String.Empty AndAlso mArticleNo <> mNewArticleNo Then
				' The "+" placeholder is copied into mArticleNo without any check, because the
				' real number is picked by the SQL further down; the mArticleNo = "+" tests below
				' then select the number-generating statements for both insert and update.
				If mNewArticleNo = "+" Then
					mArticleNo = mNewArticleNo
				Else
					'Kontroll for at varenr ikke finnes fra før
					Dim vArt As New Article(mNewArticleNo)
					If vArt.ID > 0 Then
						' The message names both the current number and the wanted one, so the
						' user can see which rename was refused.
						Throw New WarningException("Kunne ikke endre nr på " & mArticleNo & " til " & mNewArticleNo & " (Nummeret eksisterer allerede)")
					End If
					' The wanted number replaces mArticleNo before the parameters are built, so
					' @ArticleNo carries it in both the explicit INSERT and the explicit UPDATE.
					mArticleNo = mNewArticleNo
				End If
			End If
			' All parameters are added before the command text is known, so one parameter set
			' serves all eight statements; each name must match its @-placeholder exactly. Setting
			' Size fixes the declared length of a string parameter (50 here), and SqlClient sends
			' at most that many characters. In the "+" statements @ArticleNo is supplied but never
			' referenced, which SQL Server accepts.
			vCom.Parameters.AddWithValue("ArticleNo", mArticleNo).Size = 50
			vCom.Parameters.AddWithValue("Name", mName).Size = 100
			' Foreign keys pass through IsNullIDDB, which receives the related object field
			' together with its raw ID field, and its result is what the ID column gets; the same
			' pairing repeats for every ID parameter below.
			vCom.Parameters.AddWithValue("MainGroupID", IsNullIDDB(mMainGroup, mMainGroupID))
			vCom.Parameters.AddWithValue("SalesPrice", mSalesPrice)
			vCom.Parameters.AddWithValue("PurchasePrice", mPurchasePrice)
			vCom.Parameters.AddWithValue("OfferPrice", mOfferPrice)
			vCom.Parameters.AddWithValue("StartOfferPrice", mStartOfferPrice)
			vCom.Parameters.AddWithValue("StopOfferPrice", mStopOfferPrice)
			vCom.Parameters.AddWithValue("PackingCount", mPackingCount)
			vCom.Parameters.AddWithValue("PurchaseCount", mPurchaseCount)
			vCom.Parameters.AddWithValue("SupplierID", IsNullIDDB(Supplier, mSupplierID))
			' Left keeps at most the first 50 characters, so a 60-character supplier number is
			' stored as its first 50.
			vCom.Parameters.AddWithValue("SupplierArticleNo", Left(mSupplierArticleNo, 50))
			vCom.Parameters.AddWithValue("PostingGroupID", IsNullIDDB(mPostingGroup, mPostingGroupID))
			vCom.Parameters.AddWithValue("Freight", mFreight)
			vCom.Parameters.AddWithValue("AveragePurchasePrice", mAveragePurchasePrice)
			vCom.Parameters.AddWithValue("SerialNumbers", mSerialNumbers)
			vCom.Parameters.AddWithValue("NobbNo", mNobbNo).Size = 20
			vCom.Parameters.AddWithValue("ProducerArticleNo", mProducerArticleNo).Size = 50
			vCom.Parameters.AddWithValue("StockControl", mStockControl)
			vCom.Parameters.AddWithValue("UpdateOutPrice", mUpdateOutPrice)
			vCom.Parameters.AddWithValue("DoNotAskForPrice", mDoNotAskForPrice)
			vCom.Parameters.AddWithValue("ExtraArticleID", IsNullIDDB(mExtraArticle, mExtraArticleID))
			' Description is capped in the same way at 6000 characters, so a 6500-character text
			' is saved as its first 6000.
			vCom.Parameters.AddWithValue("Description", Left(mDescription, 6000))
			vCom.Parameters.AddWithValue("WebStockLimit", mWebStockLimit)
			vCom.Parameters.AddWithValue("VisibleOnWeb", mVisibleOnWeb)
			vCom.Parameters.AddWithValue("SellAsComponents", mSellAsComponents)
			vCom.Parameters.AddWithValue("ArticleGroup2ID", IsNullIDDB(mArticleGroup2, mArticleGroup2ID))
			vCom.Parameters.AddWithValue("PickingListPrinterType", mPickingListPrinterType)
			vCom.Parameters.AddWithValue("AlternativePrice", mAlternativePrice)
			vCom.Parameters.AddWithValue("NoDiscount", mNoDiscount)
			vCom.Parameters.AddWithValue("VatBase", mVatBase)
			vCom.Parameters.AddWithValue("SuggestedPrice", mSuggestedPrice)
			vCom.Parameters.AddWithValue("ShowOrderLineInfo", mShowOrderLineInfo)
			vCom.Parameters.AddWithValue("UseSizeColor", mUseSizeColor)
			vCom.Parameters.AddWithValue("Weight", mWeight)
			vCom.Parameters.AddWithValue("CountFromScale", mCountFromScale)
			vCom.Parameters.AddWithValue("ReplacementArticleID", IsNullIDDB(mReplacementArticle, mReplacementArticleID))
			vCom.Parameters.AddWithValue("AlternativePrice2", mAlternativePrice2)
			vCom.Parameters.AddWithValue("PrintLabels", mPrintLabels)
			vCom.Parameters.AddWithValue("ExcludeTurnover", mExcludeTurnover)
			vCom.Parameters.AddWithValue("Status", mStatus)
			vCom.Parameters.AddWithValue("ArticleGroup3ID", IsNullIDDB(mArticleGroup3, mArticleGroup3ID))
			vCom.Parameters.AddWithValue("Coverage", mCoverage)
			vCom.Parameters.AddWithValue("AskCostPrice", mAskCostPrice)
			vCom.Parameters.AddWithValue("AutoAlternatives", mAutoAlternatives)
			vCom.Parameters.AddWithValue("ManufacturerID", IsNullIDDB(mManufacturer, mManufacturerID))
			vCom.Parameters.AddWithValue("ProductLineID", IsNullIDDB(mProductLine, mProductLineID))
			vCom.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
			vCom.Parameters.AddWithValue("ProjectID", IsNullIDDB(mProject, mProjectID))
			vCom.Parameters.AddWithValue("AcObjectID", IsNullIDDB(mAcObject, mAcObjectID))
			vCom.Parameters.AddWithValue("CurrencyID", IsNullIDDB(mCurrency, mCurrencyID))
			vCom.Parameters.AddWithValue("CurrencyPurchasePrice", mCurrencyPurchasePrice)
			vCom.Parameters.AddWithValue("StandardLocation", mStandardLocation).Size = 50
			vCom.Parameters.AddWithValue("DutyPercentage", mDutyPercentage)
			vCom.Parameters.AddWithValue("UnitID", IsNullIDDB(mUnit, mUnitID))
			vCom.Parameters.AddWithValue("ExternalLink", mExternalLink).Size = 200
			vCom.Parameters.AddWithValue("FreightPercentage", mFreightPercentage)
			vCom.Parameters.AddWithValue("MinimumStock", mMinimumStock)
			vCom.Parameters.AddWithValue("MaximumStock", mMaximumStock)
			vCom.Parameters.AddWithValue("UsePrognosis", mUsePrognosis)
			vCom.Parameters.AddWithValue("TareWeight", mTareWeight)
			vCom.Parameters.AddWithValue("ExtraArticlePrice", mExtraArticlePrice)
			vCom.Parameters.AddWithValue("DescriptionToInfo", mDescriptionToInfo)
			vCom.Parameters.AddWithValue("ListPurchasePrice", mListPurchasePrice)
			vCom.Parameters.AddWithValue("Name2", mName2).Size = 100
			vCom.Parameters.AddWithValue("Recommended", mRecommended)
			vCom.Parameters.AddWithValue("Factor", mFactor)
			vCom.Parameters.AddWithValue("WebPurchaseType", mWebPurchaseType)
			vCom.Parameters.AddWithValue("WebArticleGroup1Id", IsNullIDDB(mWebArticleGroup1, mWebArticleGroup1ID))
			vCom.Parameters.AddWithValue("WebArticleGroup2Id", IsNullIDDB(mWebArticleGroup2, mWebArticleGroup2ID))
			vCom.Parameters.AddWithValue("WebArticleGroup3Id", IsNullIDDB(mWebArticleGroup3, mWebArticleGroup3ID))
			vCom.Parameters.AddWithValue("PriceUnit", mPriceUnit)
			vCom.Parameters.AddWithValue("PriceUnitAmount", mPriceUnitAmount)
			vCom.Parameters.AddWithValue("Volume", mVolume)
			vCom.Parameters.AddWithValue("HideWebIfEmpty", mHideWebIfEmpty)
			vCom.Parameters.AddWithValue("WebShopPrice", mWebShopPrice)
			vCom.Parameters.AddWithValue("ArticleCategory1ID", IsNullIDDB(mArticleCategory1, mArticleCategory1ID))
			vCom.Parameters.AddWithValue("ArticleCategory2ID", IsNullIDDB(mArticleCategory2, mArticleCategory2ID))
			vCom.Parameters.AddWithValue("ArticleCategory3ID", IsNullIDDB(mArticleCategory3, mArticleCategory3ID))
			vCom.Parameters.AddWithValue("ArticleCategory4ID", IsNullIDDB(mArticleCategory4, mArticleCategory4ID))
			vCom.Parameters.AddWithValue("ArticleCategory5ID", IsNullIDDB(mArticleCategory5, mArticleCategory5ID))
			vCom.Parameters.AddWithValue("ArticleCategory6ID", IsNullIDDB(mArticleCategory6, mArticleCategory6ID))
			vCom.Parameters.AddWithValue("ArticleCategory7ID", IsNullIDDB(mArticleCategory7, mArticleCategory7ID))
			vCom.Parameters.AddWithValue("ArticleCategory8ID", IsNullIDDB(mArticleCategory8, mArticleCategory8ID))
			vCom.Parameters.AddWithValue("ArticleCategory9ID", IsNullIDDB(mArticleCategory9, mArticleCategory9ID))
			vCom.Parameters.AddWithValue("ArticleCategory10ID", IsNullIDDB(mArticleCategory10, mArticleCategory10ID))
			vCom.Parameters.AddWithValue("ArticleCategory11ID", IsNullIDDB(mArticleCategory11, mArticleCategory11ID))
			vCom.Parameters.AddWithValue("ArticleCategory12ID", IsNullIDDB(mArticleCategory12, mArticleCategory12ID))
			vCom.Parameters.AddWithValue("ArticleCategory13ID", IsNullIDDB(mArticleCategory13, mArticleCategory13ID))
			vCom.Parameters.AddWithValue("Info1", mInfo1)
			vCom.Parameters.AddWithValue("Info2", mInfo2)
			vCom.Parameters.AddWithValue("Info3", mInfo3)
			vCom.Parameters.AddWithValue("SplitComponent", mSplitComponent)
			vCom.Parameters.AddWithValue("LimitOfferPrice", mLimitOfferPrice)
			vCom.Parameters.AddWithValue("LoyaltyProgramId", mLoyaltyProgramId)
			vCom.Parameters.AddWithValue("NonStockItem", mNonStockItem)
			vCom.Parameters.AddWithValue("PurchaseLeadTime", mPurchaseLeadTime)
			vCom.Parameters.AddWithValue("Price1", mPrice1)
			vCom.Parameters.AddWithValue("Price2", mPrice2)
			vCom.Parameters.AddWithValue("Price3", mPrice3)
			vCom.Parameters.AddWithValue("Price4", mPrice4)
			vCom.Parameters.AddWithValue("Price5", mPrice5)
			vCom.Parameters.AddWithValue("Price6", mPrice6)
			vCom.Parameters.AddWithValue("Price7", mPrice7)
			vCom.Parameters.AddWithValue("Price8", mPrice8)
			vCom.Parameters.AddWithValue("Price9", mPrice9)
			vCom.Parameters.AddWithValue("Price10", mPrice10)
			vCom.Parameters.AddWithValue("LoyaltyCardType", mLoyaltyCardType)
			vCom.Parameters.AddWithValue("ShipmentType", mShipmentType)
			vCom.Parameters.AddWithValue("ShipmentAmount", mShipmentAmount)
			vCom.Parameters.AddWithValue("Length", mLength)
			vCom.Parameters.AddWithValue("Width", mWidth)
			vCom.Parameters.AddWithValue("Height", mHeight)
			vCom.Parameters.AddWithValue("HideOnInvoice", mHideOnInvoice)
			vCom.Parameters.AddWithValue("CoverageWarning", mCoverageWarning)
			vCom.Parameters.AddWithValue("LocationId", IsNullIDDB(mLocation, mLocationId))
			' HSArticleNo is declared with length 10, the shortest string parameter here, so only
			' its first 10 characters are sent.
			vCom.Parameters.AddWithValue("HSArticleNo", mHSArticleNo).Size = 10
			' Picture is only added when the image changed, and only then are the statements that
			' contain the Picture column chosen. An unchanged image is neither sent nor
			' overwritten, so on update the stored picture stays as it is.
			If mImageChanged Then
				vCom.Parameters.Add("Picture", SqlDbType.Image)
				' A removed image is written as DBNull, so the column is emptied rather than left
				' holding the old bytes.
				If mImage Is Nothing Then
					vCom.Parameters("Picture").Value = DBNull.Value
				Else
					' The bytes come from Tools.ResizeImageAndReturnByteArray, called with 1500 by
					' 1500 and the flags True and False. The parameter type is set explicitly as
					' SqlDbType.Image because this parameter is not created through AddWithValue.
					vCom.Parameters("Picture").Value = Tools.ResizeImageAndReturnByteArray(mImage, 1500, 1500, True, False)
				End If
			End If

			Dim vRead As SqlDataReader
			' The connection is only opened when it is Closed. Every path below closes it, and the
			' Finally block closes it once more, which does nothing on a connection that is
			' already closed.
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Try
				' An ID of zero marks an article that has never been stored, so it gets an INSERT;
				' any other ID takes the UPDATE branch with its RowVersion check.
				If mID = 0 Then
					'Lagre vare
					If mArticleNo = "+" Then
						If mImageChanged Then
							' The number is computed inside the INSERT. Every all-digit ArticleNo
							' shorter than 32 characters is cast to decimal(32) plus one, and
							' setup.minnextartno is added, to form the candidates. The left join
							' drops numbers already in use, BETWEEN keeps those from minnextartno
							' to maxnextartno, and min picks the lowest. Example: numbers 1000,
							' 1001 and 1003 with range 1000-1999 give candidates 1001, 1002, 1004
							' and 1000; 1000 and 1001 are taken, so 1002 is stored. With no
							' candidate left, HAVING yields no row, nothing is inserted and OUTPUT
							' returns nothing.
							vCom.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Picture, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, HSArticleNo) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo " &
														"Select cast(min(a.articleno) As varchar), @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Picture, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId, @HSArticleNo from (Select cast(articleno As Decimal(32))+1 As articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup) having min(a.articleno) is not null"
						Else
							' Same next-free-number insert without the Picture column, used when
							' the image is unchanged. In every insert text the column list must
							' line up, position by position, with its select or values list.
							vCom.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, HSArticleNo) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo " &
														"select cast(min(a.articleno) as varchar), @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId, @HSArticleNo from (select cast(articleno as decimal(32))+1 as articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup) having min(a.articleno) is not null"
						End If
					Else
						If mImageChanged Then
							' Explicit-number insert with Picture: @ArticleNo is stored as given.
							' The OUTPUT clause still returns three columns (ArticleId, RowVersion
							' and ArticleNo), and the reader code below relies on all three.
							vCom.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Picture, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, HSArticleNo) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo " &
														"values (@ArticleNo, @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Picture, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId, @HSArticleNo)"
						Else
							' Explicit-number insert without the Picture column, so the new row's
							' Picture is left to whatever the column supplies when no value is
							' given.
							vCom.CommandText = "Insert into Articles (ArticleNo, Name, MainGroupID, SalesPrice, PurchasePrice, OfferPrice, StartOfferPrice, StopOfferPrice, PackingCount, PurchaseCount, SupplierID, SupplierArticleNo, PostingGroupID, Freight, AveragePurchasePrice, SerialNumbers, NobbNo, ProducerArticleNo, StockControl, UpdateOutPrice, DoNotAskForPrice, ExtraArticleID, Description, WebStockLimit, VisibleOnWeb, SellAsComponents, ArticleGroup2ID, PickingListPrinterType, AlternativePrice, NoDiscount, LastUpdate, VatBase, SuggestedPrice, ShowOrderLineInfo, UseSizeColor, Weight, CountFromScale, ReplacementArticleID, AlternativePrice2, PrintLabels, ExcludeTurnover, Status, ArticleGroup3ID, Coverage, AskCostPrice, AutoAlternatives, ManufacturerID, ProductLineID, DepartmentID, ProjectID, AcObjectID, CurrencyID, CurrencyPurchasePrice, StandardLocation, DutyPercentage, UnitID, ExternalLink, FreightPercentage, MinimumStock, MaximumStock, UsePrognosis, TareWeight, ExtraArticlePrice, DescriptionToInfo, ListPurchasePrice, Name2, Recommended, Factor, WebPurchaseType, WebArticleGroup1Id, WebArticleGroup2Id, WebArticleGroup3Id, PriceUnit, PriceUnitAmount, Volume, HideWebIfEmpty, WebShopPrice, ArticleCategory1ID, ArticleCategory2ID, ArticleCategory3ID, ArticleCategory4ID, ArticleCategory5ID, ArticleCategory6ID, ArticleCategory7ID, ArticleCategory8ID, ArticleCategory9ID, ArticleCategory10ID, ArticleCategory11ID, ArticleCategory12ID, ArticleCategory13ID, Info1, Info2, Info3, SplitComponent, LimitOfferPrice, LoyaltyProgramId, NonStockItem, PurchaseLeadTime, Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10, LoyaltyCardType, ShipmentType, ShipmentAmount, Length, Width, Height, HideOnInvoice, CoverageWarning, LocationId, HSArticleNo) output inserted.ArticleId, inserted.RowVersion, inserted.ArticleNo " &
														"values (@ArticleNo, @Name, @MainGroupID, @SalesPrice, @PurchasePrice, @OfferPrice, @StartOfferPrice, @StopOfferPrice, @PackingCount, @PurchaseCount, @SupplierID, @SupplierArticleNo, @PostingGroupID, @Freight, @AveragePurchasePrice, @SerialNumbers, @NobbNo, @ProducerArticleNo, @StockControl, @UpdateOutPrice, @DoNotAskForPrice, @ExtraArticleID, @Description, @WebStockLimit, @VisibleOnWeb, @SellAsComponents, @ArticleGroup2ID, @PickingListPrinterType, @AlternativePrice, @NoDiscount, getdate(), @VatBase, @SuggestedPrice, @ShowOrderLineInfo, @UseSizeColor, @Weight, @CountFromScale, @ReplacementArticleID, @AlternativePrice2, @PrintLabels, @ExcludeTurnover, @Status, @ArticleGroup3ID, @Coverage, @AskCostPrice, @AutoAlternatives, @ManufacturerID, @ProductLineID, @DepartmentID, @ProjectID, @AcObjectID, @CurrencyID, @CurrencyPurchasePrice, @StandardLocation, @DutyPercentage, @UnitID, @ExternalLink, @FreightPercentage, @MinimumStock, @MaximumStock, @UsePrognosis, @TareWeight, @ExtraArticlePrice, @DescriptionToInfo, @ListPurchasePrice, @Name2, @Recommended, @Factor, @WebPurchaseType, @WebArticleGroup1Id, @WebArticleGroup2Id, @WebArticleGroup3Id, @PriceUnit, @PriceUnitAmount, @Volume, @HideWebIfEmpty, @WebShopPrice, @ArticleCategory1ID, @ArticleCategory2ID, @ArticleCategory3ID, @ArticleCategory4ID, @ArticleCategory5ID, @ArticleCategory6ID, @ArticleCategory7ID, @ArticleCategory8ID, @ArticleCategory9ID, @ArticleCategory10ID, @ArticleCategory11ID, @ArticleCategory12ID, @ArticleCategory13ID, @Info1, @Info2, @Info3, @SplitComponent, @LimitOfferPrice, @LoyaltyProgramId, @NonStockItem, @PurchaseLeadTime, @Price1, @Price2, @Price3, @Price4, @Price5, @Price6, @Price7, @Price8, @Price9, @Price10, @LoyaltyCardType, @ShipmentType, @ShipmentAmount, @Length, @Width, @Height, @HideOnInvoice, @CoverageWarning, @LocationId, @HSArticleNo)"
						End If
					End If
					' Only the insert has its own Try, so its errors can be turned into a
					' WarningException that names the article number. Errors from the update's
					' ExecuteReader further down are not wrapped and pass through the outer Catch
					' unchanged.
					Try
						vRead = vCom.ExecuteReader
					Catch ex As SqlException
						' Error 2627 is SQL Server's unique key violation, reported here as a
						' duplicate number. That covers a row added after the duplicate check
						' above, and this case gets its own message instead of the raw SQL text.
						If ex.Number = 2627 Then
							SqlCon.Close()
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ") " & vbCrLf & "Det finnes en vare med samme nr fra før")
						Else
							SqlCon.Close()
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ") " & vbCrLf & ex.Message)
						End If
					Catch ex As Exception
						SqlCon.Close()
						Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ") " & vbCrLf & ex.Message)
					End Try
					' After a successful explicit-number insert, OUTPUT returns exactly one row.
					' The only way to get no row is the "+" case in which the free-number query
					' found nothing, and that case is handled in the Else branch.
					If vRead.HasRows Then
						vRead.Read()
						' The new identity is stored through ChangeProperty. Column 1 is the
						' RowVersion, kept as an untyped value so the next UPDATE can pass it back
						' unchanged for its concurrency check.
						ChangeProperty(mID, vRead.GetInt32(0))
						mRowVersion = vRead.GetValue(1)
						' Every insert statement outputs three columns, so this test holds on each
						' insert. The third column is the number the database actually stored,
						' which in the "+" case replaces the placeholder in mArticleNo.
						If vRead.FieldCount = 3 Then
							' ArticleNo is only announced when ChangeProperty returns True, and
							' only after the reader and connection are closed, so its handlers run
							' with no open reader on this connection.
							If ChangeProperty(mArticleNo, vRead.GetString(2)) Then
								vRead.Close()
								SqlCon.Close()
								OnPropertyChange("ArticleNo")
							Else
								vRead.Close()
								SqlCon.Close()
							End If
						Else
							vRead.Close()
							SqlCon.Close()
						End If
					Else
						' Nothing was inserted. Reader and connection are closed before throwing,
						' and the "+" case gets its own message because an empty free-number range
						' is the only way to reach here on that path.
						vRead.Close()
						SqlCon.Close()
						If mArticleNo = "+" Then
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & "), sjekk nummerserie for + i oppsett.")
						Else
							Throw New WarningException("Kunne ikke lagre vare (" & mArticleNo & ")")
						End If

					End If
					' OnIdChanged is raised only for inserts, and only after mID, mRowVersion and
					' the final number are all in place.
					Me.OnIdChanged()
				Else
					' The update branch can also assign a number: with "+", ArticleNo is set from
					' the same free-number subquery and then read back.
					If mArticleNo = "+" Then
						If mImageChanged Then
							' Update with "+": the SET uses the free-number subquery without
							' HAVING, so the lowest free number in the range is assigned in the
							' same statement. The WHERE must match both ArticleID and RowVersion,
							' and the following SELECT returns @@ROWCOUNT, the current RowVersion
							' and ArticleNo. Example: a row this object last saw at version X,
							' which another user has since saved to version Y, matches nothing;
							' @@ROWCOUNT is 0 and the SELECT still returns the row's newer values.
							vCom.CommandText = "Update Articles set ArticleNo=(select min(a.articleno) from (select cast(articleno as decimal(32))+1 as articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup)), Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Picture=@Picture, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId, HSArticleNo=@HSArticleNo where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion, ArticleNo from Articles where ArticleID=@ArticleID"
						Else
							' Same "+" update without assigning Picture, used for an unchanged
							' image, so the stored picture stays in place.
							vCom.CommandText = "Update Articles set ArticleNo=(select min(a.articleno) from (select cast(articleno as decimal(32))+1 as articleno from Articles where patindex('%[^0-9]%', articleno)=0 and len(articleno)<32 union select minnextartno from setup) as a left join Articles as b on cast(a.ArticleNo as varchar)=b.articleno where b.ArticleNo is null and a.ArticleNo between (select minnextartno from setup) and (select maxnextartno from setup)), Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId, HSArticleNo=@HSArticleNo where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion, ArticleNo from Articles where ArticleID=@ArticleID"
						End If
					Else
						If mImageChanged Then
							' Explicit-number update with Picture. Its SELECT returns only
							' @@ROWCOUNT and RowVersion, so FieldCount is 2 and the number is not
							' read back.
							vCom.CommandText = "Update Articles set ArticleNo=@ArticleNo, Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Picture=@Picture, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId, HSArticleNo=@HSArticleNo where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion from Articles where ArticleID=@ArticleID"
						Else
							' Explicit-number update that leaves Picture alone, with the same
							' two-column SELECT.
							vCom.CommandText = "Update Articles set ArticleNo=@ArticleNo, Name=@Name, MainGroupID=@MainGroupID, SalesPrice=@SalesPrice, PurchasePrice=@PurchasePrice, OfferPrice=@OfferPrice, StartOfferPrice=@StartOfferPrice, StopOfferPrice=@StopOfferPrice, PackingCount=@PackingCount, PurchaseCount=@PurchaseCount, SupplierID=@SupplierID, SupplierArticleNo=@SupplierArticleNo, PostingGroupID=@PostingGroupID, Freight=@Freight, AveragePurchasePrice=@AveragePurchasePrice, SerialNumbers=@SerialNumbers, NobbNo=@NobbNo, ProducerArticleNo=@ProducerArticleNo, StockControl=@StockControl, UpdateOutPrice=@UpdateOutPrice, DoNotAskForPrice=@DoNotAskForPrice, ExtraArticleID=@ExtraArticleID, Description=@Description, WebStockLimit=@WebStockLimit, VisibleOnWeb=@VisibleOnWeb, SellAsComponents=@SellAsComponents, ArticleGroup2ID=@ArticleGroup2ID, PickingListPrinterType=@PickingListPrinterType, AlternativePrice=@AlternativePrice, NoDiscount=@NoDiscount, LastUpdate=getdate(), VatBase=@VatBase, SuggestedPrice=@SuggestedPrice, ShowOrderLineInfo=@ShowOrderLineInfo, UseSizeColor=@UseSizeColor, Weight=@Weight, CountFromScale=@CountFromScale, ReplacementArticleID=@ReplacementArticleID, AlternativePrice2=@AlternativePrice2, PrintLabels=@PrintLabels, ExcludeTurnover=@ExcludeTurnover, Status=@Status, ArticleGroup3ID=@ArticleGroup3ID, Coverage=@Coverage, AskCostPrice=@AskCostPrice, AutoAlternatives=@AutoAlternatives, ManufacturerID=@ManufacturerID, ProductLineID=@ProductLineID, DepartmentID=@DepartmentID, ProjectID=@ProjectID, AcObjectID=@AcObjectID, CurrencyID=@CurrencyID, CurrencyPurchasePrice=@CurrencyPurchasePrice, StandardLocation=@StandardLocation, DutyPercentage=@DutyPercentage, UnitID=@UnitID, ExternalLink=@ExternalLink, FreightPercentage=@FreightPercentage, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock, UsePrognosis=@UsePrognosis, TareWeight=@TareWeight, ExtraArticlePrice=@ExtraArticlePrice, DescriptionToInfo=@DescriptionToInfo, ListPurchasePrice=@ListPurchasePrice, Name2=@Name2, Recommended=@Recommended, Factor=@Factor, WebPurchaseType=@WebPurchaseType, WebArticleGroup1Id=@WebArticleGroup1Id, WebArticleGroup2Id=@WebArticleGroup2Id, WebArticleGroup3Id=@WebArticleGroup3Id, PriceUnit=@PriceUnit, PriceUnitAmount=@PriceUnitAmount, Volume=@Volume, HideWebIfEmpty=@HideWebIfEmpty, WebShopPrice=@WebShopPrice, ArticleCategory1ID=@ArticleCategory1ID, ArticleCategory2ID=@ArticleCategory2ID, ArticleCategory3ID=@ArticleCategory3ID, ArticleCategory4ID=@ArticleCategory4ID, ArticleCategory5ID=@ArticleCategory5ID, ArticleCategory6ID=@ArticleCategory6ID, ArticleCategory7ID=@ArticleCategory7ID, ArticleCategory8ID=@ArticleCategory8ID, ArticleCategory9ID=@ArticleCategory9ID, ArticleCategory10ID=@ArticleCategory10ID, ArticleCategory11ID=@ArticleCategory11ID, ArticleCategory12ID=@ArticleCategory12ID, ArticleCategory13ID=@ArticleCategory13ID, Info1=@Info1, Info2=@Info2, Info3=@Info3, SplitComponent=@SplitComponent, LimitOfferPrice=@LimitOfferPrice, LoyaltyProgramId=@LoyaltyProgramId, NonStockItem=@NonStockItem, PurchaseLeadTime=@PurchaseLeadTime, Price1=@Price1, Price2=@Price2, Price3=@Price3, Price4=@Price4, Price5=@Price5, Price6=@Price6, Price7=@Price7, Price8=@Price8, Price9=@Price9, Price10=@Price10, LoyaltyCardType=@LoyaltyCardType, ShipmentType=@ShipmentType, ShipmentAmount=@ShipmentAmount, Length=@Length, Width=@Width, Height=@Height, HideOnInvoice=@HideOnInvoice, CoverageWarning=@CoverageWarning, LocationId=@LocationId, HSArticleNo=@HSArticleNo where ArticleID=@ArticleID and RowVersion=@RowVersion;Select @@ROWCOUNT, RowVersion from Articles where ArticleID=@ArticleID"
						End If
					End If
					' ArticleID and RowVersion are added only here, because only the update
					' statements refer to them. mRowVersion is the value this object last
					' received, for example from its previous save.
					vCom.Parameters.AddWithValue("ArticleID", mID)
					vCom.Parameters.AddWithValue("RowVersion", mRowVersion)
					' The batch runs the UPDATE and then the SELECT. The UPDATE produces no result
					' set, so the reader starts on the row returned by the SELECT.
					vRead = vCom.ExecuteReader
					vRead.Read()
					' A count of 0 means the WHERE found no row with this ArticleID and
					' RowVersion. The save is then refused with the shared changed-by-other-user
					' text, formatted with GetClassName, and mRowVersion is left unchanged.
					If vRead(0) = 0 Then
						vRead.Close()
						' The reader is closed before throwing; the Finally block closes the
						' connection again.
						SqlCon.Close()
						Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
					Else
						' The fresh RowVersion replaces the old one so that the next save from
						' this object passes the check.
						mRowVersion = vRead(1)
						' Three columns only come from the "+" updates, whose third column is the
						' number the database picked.
						If vRead.FieldCount = 3 Then
							If ChangeProperty(mArticleNo, vRead.GetString(2)) Then
								vRead.Close()
								SqlCon.Close()
								OnPropertyChange("ArticleNo")
							Else
								vRead.Close()
								SqlCon.Close()
							End If
						Else
							vRead.Close()
							SqlCon.Close()
						End If
					End If
				End If
				' These flags change only after the statement succeeded. When any exception occurs
				' they keep their values, so a failed save sends the picture again on the next
				' attempt.
				mImageChanged = False
				mImageFetched = True
			Catch ex As Exception
				' Throw without an argument rethrows with the original stack trace, after which
				' Finally closes the connection.
				Throw
			Finally
				' The Finally block runs on success and failure alike, so the connection ends
				' closed even when a branch threw before its own Close.
				SqlCon.Close()
			End Try
			' Each child list is only acted on when it has been loaded; a list that is still
			' Nothing is skipped. These calls run after the article row has been written, and this
			' method does not write any of the lists itself.
			If Not mNutritionFact Is Nothing Then Me.NutritionFact.AcceptChanges()
			If Not mEanNos Is Nothing Then mEanNos.AcceptChanges()
			If Not mSizeColors Is Nothing Then mSizeColors.AcceptChanges()
			If Not mAlternatives Is Nothing Then mAlternatives.AcceptChanges()
			If Not mComponents Is Nothing Then mComponents.AcceptChanges()
			If Not mArticleAdditions Is Nothing Then mArticleAdditions.AcceptChanges()
			If Not mImages Is Nothing Then mImages.AcceptChanges()
			' The pending number is cleared only after a successful save. A failed save keeps it,
			' so the next SaveMe attempts the rename again, and the property notice lets listeners
			' see the field emptied.
			If mNewArticleNo <> String.Empty Then
				mNewArticleNo = String.Empty
				OnPropertyChange("NewArticleNo")
			End If
			' LastUpdate is set from the local clock, while the row itself received getdate() from
			' the server, so the two values can differ slightly.
			mLastUpdate = Now
			OnPropertyChange(NameOf(LastUpdate))

			' Exceptions from SharedSaved handlers are swallowed. A failing listener therefore
			' cannot stop the visibility copy and stock step that follow, and cannot turn a
			' completed save into an error.
			Try
				RaiseEvent SharedSaved(Me, New SavedEventArgs)
			Catch
			End Try

			' nVisibleOnWeb takes the saved flag only after SharedSaved has run, so handlers of
			' that event still see the value it held before this save.
			nVisibleOnWeb = mVisibleOnWeb

			' A non-zero mStockChange is passed on through StockChangeWanted, whose arguments
			' carry the amount; zero means nothing is pending, and then no event is raised.
			If mStockChange <> 0 Then
				Dim vStock As New StockChangeEventArgs(mStockChange)
				RaiseEvent StockChangeWanted(Me, vStock)
				' mStockFetched is reset and RefreshStock is called only after the event, so stock
				' booked by its handlers can show up in the figures announced by the four notices
				' that follow.
				mStockFetched = False
				RefreshStock()
				OnPropertyChange(NameOf(Stock))
				OnPropertyChange(NameOf(AvailableStock))
				OnPropertyChange(NameOf(OrderCount))
				OnPropertyChange(NameOf(PurchaseCount))
			End If
		Else
			' An invalid article is never written. mError supplies the reason and follows the
			' fixed lead text after a line break.
			Throw New WarningException("Varen er ikke gyldig." & vbCrLf & mError)
		End If
	End Sub
End Class
