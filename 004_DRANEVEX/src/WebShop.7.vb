' Turns back-office records into the shop service's SOAP types and sends them one call at a time.
' SendArticle builds a full article with groups, stock per warehouse, size/colour variants, prices
' and categories. SendDiscount sends or deletes a customer discount, and SendImage and
' UpdateExtraImage upload the logo from Setup, main article images and extra images. Each send
' creates a new service proxy, points it at mWsUrl when one is set, and passes the shared shop ID
' and password. GetWebshopFunctionResult then turns the response into an outcome that tells the
' caller whether to retry soon, later, tomorrow or never. SendArticleWithImage queues the image
' send only after the article send returns OK.
Imports System.ComponentModel
Imports DRANEVEX.no.obsatia.webshop
Imports System.IO
Imports System.Linq
Imports System.Linq.Enumerable
Imports System.Drawing.Imaging
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class WebShop
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Sends one article, looked up by ID, as a complete record. The record holds groups,
    ''' manufacturer, product line, EANs, prices, stock per warehouse, size/colour variants,
    ''' alternatives, VAT, categories and nutrition facts. The service response goes through
    ''' GetWebshopFunctionResult.
    ''' </summary>
    Private Shared Function SendArticle(ByVal Id As Integer) As WebShopFunctionResult
        ' One database time is read up front, so the article and all its groups, manufacturer,
        ' sizes and colours carry the same timestamp in one send.
        Dim dtNow As Date = PELLANOR.Database.GetDateTime()
        Dim oArticle As New Article(Id)
        ' An article that loads without a positive ID is not sent; the method reports OK instead
        ' (see the Else branch), so the caller does not retry it.
        If oArticle.ID > 0 Then
            Dim ws As New WebshopWSService
            If mWsURL <> String.Empty Then
                ws.Url = mWsURL
            End If
            Dim wsArticle As New DRANEVEX.no.obsatia.webshop.article
            ' Timestamps are raw .NET ticks (100 ns units), while the discount dates below are
            ' milliseconds; the two fields use different units.
            wsArticle.timestamp = dtNow.Ticks

            ' Example: an offer start exactly one day after mObsaTiaZeroTime is 864,000,000,000
            ' ticks, divided by 10000 gives 86,400,000 ms. The division yields a Double, and CType
            ' to Long rounds to the nearest whole millisecond instead of truncating. A date before
            ' the zero time gives a negative value.
            wsArticle.discountFrom = CType((oArticle.StartOfferPrice.Ticks - mObsaTiaZeroTime.Ticks) / 10000, Long) 'ticks må konverteres til ms
            ' In XmlSerializer-generated proxies a value-type field is only written to the message
            ' when its matching ...Specified flag is True. This method sets these flags for the
            ' optional fields it fills.
            wsArticle.discountFromSpecified = True
            wsArticle.discountTo = CType((oArticle.StopOfferPrice.Ticks - mObsaTiaZeroTime.Ticks) / 10000, Long) 'ticks må konverteres til ms
            wsArticle.discountToSpecified = True

            ' The offer price, including VAT, that applies inside the discountFrom–discountTo
            ' window set above.
            wsArticle.discount = oArticle.OfferPriceWithVat
            wsArticle.discountSpecified = True
            wsArticle.weight = oArticle.Weight
            wsArticle.weightSpecified = True
            wsArticle.volume = oArticle.Volume
            wsArticle.volumeSpecified = True

            ' Free text passes through RemoveIllegalXMLCharacters before going into the SOAP XML.
            ' The same is done for description, name, subtitle and web group descriptions, but not
            ' for group names, manufacturer name, article number or external link.
            wsArticle.info1 = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.Info1)
            wsArticle.info2 = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.Info2)
            wsArticle.info3 = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.Info3)


            wsArticle.articleId = oArticle.ID

            'ARTICLE GROUPS
            wsArticle.articleGroup = New DRANEVEX.no.obsatia.webshop.articleGroup
            wsArticle.articleGroup.groupNumber = 1
            ' Groups 1 to 3 all follow the same switch on mUseWebArticleGroups. Both ID properties
            ' of each group get the same ID.
            If mUseWebArticleGroups Then
                wsArticle.articleGroup.arcileGroupId = oArticle.WebArticleGroup1.ID
                wsArticle.articleGroup.articleGroupId = oArticle.WebArticleGroup1.ID
                wsArticle.articleGroup.name = oArticle.WebArticleGroup1.Name
                wsArticle.articleGroup.description = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.WebArticleGroup1.Description)
                wsArticle.articleGroup.sortOrder = oArticle.WebArticleGroup1.SortOrder
            Else
                ' In the back-office branch no description is sent, and the sort order is the main
                ' group number rather than a SortOrder field.
                wsArticle.articleGroup.arcileGroupId = oArticle.MainGroup.ID
                wsArticle.articleGroup.articleGroupId = oArticle.MainGroup.ID
                wsArticle.articleGroup.name = oArticle.MainGroup.Name
                wsArticle.articleGroup.sortOrder = oArticle.MainGroup.MainGroupNo
            End If
            wsArticle.articleGroup.sortOrderSpecified = True
            wsArticle.articleGroup.timestamp = dtNow.Ticks

            ' Group 2 follows the group 1 pattern; in the back-office branch its sort order is
            ' ArticleGroup2No.
            wsArticle.articleGroup2 = New DRANEVEX.no.obsatia.webshop.articleGroup
            wsArticle.articleGroup2.groupNumber = 2
            If mUseWebArticleGroups Then
                wsArticle.articleGroup2.arcileGroupId = oArticle.WebArticleGroup2.ID
                wsArticle.articleGroup2.articleGroupId = oArticle.WebArticleGroup2.ID
                wsArticle.articleGroup2.name = oArticle.WebArticleGroup2.Name
                wsArticle.articleGroup2.description = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.WebArticleGroup2.Description)
                wsArticle.articleGroup2.sortOrder = oArticle.WebArticleGroup2.SortOrder
            Else
                wsArticle.articleGroup2.arcileGroupId = oArticle.ArticleGroup2.ID
                wsArticle.articleGroup2.articleGroupId = oArticle.ArticleGroup2.ID
                wsArticle.articleGroup2.name = oArticle.ArticleGroup2.Name
                wsArticle.articleGroup2.sortOrder = oArticle.ArticleGroup2.ArticleGroup2No
            End If
            wsArticle.articleGroup2.sortOrderSpecified = True
            wsArticle.articleGroup2.timestamp = dtNow.Ticks

            ' Group 3 follows the group 1 pattern; in the back-office branch its sort order is
            ' ArticleGroup3No.
            wsArticle.articleGroup3 = New DRANEVEX.no.obsatia.webshop.articleGroup
            wsArticle.articleGroup3.groupNumber = 3
            If mUseWebArticleGroups Then
                wsArticle.articleGroup3.arcileGroupId = oArticle.WebArticleGroup3.ID
                wsArticle.articleGroup3.articleGroupId = oArticle.WebArticleGroup3.ID
                wsArticle.articleGroup3.name = oArticle.WebArticleGroup3.Name
                wsArticle.articleGroup3.description = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.WebArticleGroup3.Description)
                wsArticle.articleGroup3.sortOrder = oArticle.WebArticleGroup3.SortOrder
            Else
                wsArticle.articleGroup3.arcileGroupId = oArticle.ArticleGroup3.ID
                wsArticle.articleGroup3.articleGroupId = oArticle.ArticleGroup3.ID
                wsArticle.articleGroup3.name = oArticle.ArticleGroup3.Name
                wsArticle.articleGroup3.sortOrder = oArticle.ArticleGroup3.ArticleGroup3No
            End If
            wsArticle.articleGroup3.sortOrderSpecified = True
            wsArticle.articleGroup3.timestamp = dtNow.Ticks

            ' These always come from the back-office main group and group 2, even when web groups
            ' fill articleGroup and articleGroup2 above.
            wsArticle.externalGroupId = oArticle.MainGroup.ID
            wsArticle.externalGroupIdSpecified = True
            wsArticle.externalGroupId2 = oArticle.ArticleGroup2.ID
            wsArticle.externalGroupId2Specified = True

            wsArticle.articleNo = oArticle.ArticleNo
            wsArticle.articleStatus = oArticle.Status
            wsArticle.description = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.Description)
            wsArticle.externalLink = oArticle.ExternalLink

            wsArticle.manufacturer = New DRANEVEX.no.obsatia.webshop.manufacturer
            wsArticle.manufacturer.manufacturerId = oArticle.Manufacturer.ID
            wsArticle.manufacturer.name = oArticle.Manufacturer.Name
            wsArticle.manufacturer.timestamp = dtNow.Ticks

            wsArticle.manufacturerArticleNo = oArticle.ProducerArticleNo

            wsArticle.productLine = New DRANEVEX.no.obsatia.webshop.productLine
            wsArticle.productLine.id = oArticle.ProductLine.ID
            wsArticle.productLine.idSpecified = True
            wsArticle.productLine.name = oArticle.ProductLine.Name
            wsArticle.productLine.number = oArticle.ProductLine.ProductLineNo
            wsArticle.productLine.numberSpecified = True

            wsArticle.name = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.Name)

            ' With no EANs the eans field is left Nothing rather than set to an empty array.
            If oArticle.EanNos.Count > 0 Then
                Dim eanList As New List(Of String)
                For Each ean As EanNo In oArticle.EanNos
                    eanList.Add(ean.Eannr)
                Next
                wsArticle.eans = eanList.ToArray
            End If

            wsArticle.subtitle = PELLANOR.Tools.RemoveIllegalXMLCharacters(oArticle.Name2)
            ' A web shop price of 0 means none is set, so the normal sales price is used. Example:
            ' SalesPrice 199 and WebShopPrice 0 send 199; WebShopPrice 179 sends 179.
            If oArticle.WebShopPrice = 0 Then
                wsArticle.salesPrice = oArticle.SalesPrice
            Else
                wsArticle.salesPrice = oArticle.WebShopPrice
            End If

            ' The store price is always the normal sales price, whatever the web shop price is.
            wsArticle.storePrice = oArticle.SalesPrice
            wsArticle.sizeColorInUse = oArticle.UseSizeColor
            wsArticle.articleWebAction = oArticle.WebPurchaseType
            wsArticle.articleWebActionSpecified = True
            wsArticle.hideWhenOutOfStock = oArticle.HideWebIfEmpty
            wsArticle.hideWhenOutOfStockSpecified = True

            ' Stock details are read once here and reused for every size/colour in the loop below.
            Dim articleStockDetails As PELLANOR.SmartList(Of StockDetail) = oArticle.StockDetail
            ' Size/colour articles send their stock inside each variant and leave the
            ' article-level stockDetails unset. Other articles send stockDetails at article level
            ' and leave sizeColors unset.
            If oArticle.UseSizeColor Then
                Dim sizeColorList As New List(Of DRANEVEX.no.obsatia.webshop.sizeColor)
                For Each oSizeColor As DRANEVEX.SizeColor In oArticle.SizeColors
                    Dim wsSizeColor As New DRANEVEX.no.obsatia.webshop.sizeColor
                    wsSizeColor.color = New DRANEVEX.no.obsatia.webshop.color
                    wsSizeColor.color.colorId = oSizeColor.Color.ID
                    wsSizeColor.color.code = oSizeColor.Color.Code
                    wsSizeColor.color.name = oSizeColor.Color.Name
                    wsSizeColor.color.timestamp = dtNow.Ticks
                    wsSizeColor.size = New DRANEVEX.no.obsatia.webshop.size
                    wsSizeColor.size.sizeId = oSizeColor.Size.ID
                    wsSizeColor.size.name = oSizeColor.Size.Name
                    wsSizeColor.size.timestamp = dtNow.Ticks
                    wsSizeColor.sizeColorId = oSizeColor.ID
                    ' The shop flag is the inverse of Discontinued: a discontinued variant is sent
                    ' as not in use rather than left out.
                    wsSizeColor.sizeColorInUse = Not oSizeColor.Discontinued
                    wsSizeColor.stockCount = oSizeColor.AvailableStock
                    wsSizeColor.info = oSizeColor.SizeInfo
                    wsSizeColor.timestamp = dtNow.Ticks
                    If oSizeColor.EanNos.Count > 0 Then
                        Dim eanList As New List(Of String)
                        For Each ean As EanNo In oSizeColor.EanNos
                            eanList.Add(ean.Eannr)
                        Next
                        wsSizeColor.eans = eanList.ToArray
                    End If
                    ' Expected deliveries are looked up per variant by its size/colour ID; the
                    ' article-level lookup further down passes 0 instead.
                    Dim pi As NextPurchaseInfo = oArticle.GetNextPurchaseInfo(oSizeColor.ID)
                    wsSizeColor.expectedDeliveryAmount = pi.Count
                    wsSizeColor.expectedDeliveryAmountSpecified = True
                    wsSizeColor.expectedDeliveryDate = pi.DateTime
                    wsSizeColor.expectedDeliveryDateSpecified = True
                    wsSizeColor.confirmedDelivery = pi.Confirmed

                    Dim stockDetailList As New List(Of DRANEVEX.no.obsatia.webshop.stockDetail)
                    ' Every stock detail row is scanned for every variant, keeping only the rows
                    ' whose size/colour ID matches this variant. The work grows with variants
                    ' times rows.
                    For Each sd As StockDetail In articleStockDetails
                        If sd.mSizeColorID = oSizeColor.ID Then
                            Dim wssd As New DRANEVEX.no.obsatia.webshop.stockDetail
                            wssd.warehouseId = sd.mLocationID
                            ' Stock is sent as whole units, rounded down: 2.7 becomes 2 and -0.5
                            ' becomes -1.
                            wssd.count = Decimal.Floor(sd.AvailableStock)
                            stockDetailList.Add(wssd)
                        End If
                    Next
                    ' A variant with no matching stock rows gets an empty array, not Nothing.
                    wsSizeColor.stockDetails = stockDetailList.ToArray
                    sizeColorList.Add(wsSizeColor)
                Next
                wsArticle.sizeColors = sizeColorList.ToArray
            Else
                ' Without sizes/colours, every stock detail row is sent unfiltered, one entry per
                ' row with its location as the warehouse.
                Dim stockDetailList As New List(Of DRANEVEX.no.obsatia.webshop.stockDetail)
                For Each sd As StockDetail In articleStockDetails
                    Dim wssd As New DRANEVEX.no.obsatia.webshop.stockDetail
                    wssd.warehouseId = sd.mLocationID
                    wssd.count = Decimal.Floor(sd.AvailableStock)
                    stockDetailList.Add(wssd)
                Next
                wsArticle.stockDetails = stockDetailList.ToArray
            End If

            ' The article's own alternatives come first, followed by those of its main group. The
            ' main group is used here even when web groups are enabled.
            Dim alternativeList As New List(Of DRANEVEX.no.obsatia.webshop.Alternative)
            For Each alternative As DRANEVEX.ArticleAlternative In oArticle.Alternatives
                Dim wsAlternative As New DRANEVEX.no.obsatia.webshop.Alternative()
                wsAlternative.description = alternative.Alternative
                wsAlternative.amountChange = alternative.PriceChange
                wsAlternative.amountChangeSpecified = True
                alternativeList.Add(wsAlternative)
            Next
            For Each alternative As DRANEVEX.ArticleGroupAlternative In oArticle.MainGroup.Alternatives
                Dim wsAlternative As New DRANEVEX.no.obsatia.webshop.Alternative()
                wsAlternative.description = alternative.Alternative
                wsAlternative.amountChange = alternative.PriceChange
                wsAlternative.amountChangeSpecified = True
                alternativeList.Add(wsAlternative)
            Next
            wsArticle.alternatives = alternativeList.ToArray
            wsArticle.autoOpenAlternatives = oArticle.AutoAlternatives
            wsArticle.autoOpenAlternativesSpecified = True
            ' Both stock count properties receive the same available stock.
            wsArticle.stockCcount = oArticle.AvailableStock
            wsArticle.stockCount = oArticle.AvailableStock

            ' VAT percentage from the posting group; the second call with an extra True asks for
            ' the alternative percentage.
            wsArticle.vat = oArticle.PostingGroup.GetPercentage(True, False)
            If oArticle.PostingGroup.AlternativeVatDefined Then
                wsArticle.alternativeVat = oArticle.PostingGroup.GetPercentage(True, True)
                ' An alternative rate equal to the normal rate is reset to its type's default.
                ' Example: vat 25 and alternative 15 sends 15; vat 25 and alternative 25 sends the
                ' default.
                If wsArticle.alternativeVat = wsArticle.vat Then
                    wsArticle.alternativeVat = Nothing
                End If
            End If
            ' The flag is set in every case, so alternativeVat is written even when no alternative
            ' VAT is defined; it then holds its default value.
            wsArticle.alternativeVatSpecified = True

            wsArticle.visibleOnWeb = oArticle.VisibleOnWeb
            wsArticle.webstockLimit = oArticle.WebStockLimit
            wsArticle.recommendedProduct = oArticle.Recommended
            wsArticle.alternativePrice = oArticle.AlternativePriceWithVat
            wsArticle.alternativePriceSpecified = True
            wsArticle.alternativePrice2 = oArticle.AlternativePrice2WithVat
            wsArticle.alternativePrice2Specified = True
            wsArticle.costPrice = oArticle.CostPrice
            wsArticle.costPriceSpecified = True
            wsArticle.noDiscount = oArticle.NoDiscount
            wsArticle.noDiscountSpecified = True
            wsArticle.purchasePrice = oArticle.PurchasePrice
            wsArticle.purchasePriceSpecified = True
            wsArticle.suggestedPrice = oArticle.SuggestedPriceWithVat
            wsArticle.suggestedPriceSpecified = True
            ' Article-level expected delivery, asked for with 0 where the variant loop passes a
            ' size/colour ID.
            Dim pi1 As NextPurchaseInfo = oArticle.GetNextPurchaseInfo(0)
            wsArticle.expectedDeliveryAmount = pi1.Count
            wsArticle.expectedDeliveryAmountSpecified = True
            wsArticle.expectedDeliveryDate = pi1.DateTime
            wsArticle.expectedDeliveryDateSpecified = True
            wsArticle.confirmedDelivery = pi1.Confirmed
            wsArticle.nonStockItem = oArticle.NonStockItem
            wsArticle.nonStockItemSpecified = True
            wsArticle.nonStockItemDays = oArticle.PurchaseLeadTime
            wsArticle.nonStockItemDaysSpecified = True
            ' Each of the ten price levels is converted to a VAT-inclusive price using the
            ' article's VAT base and purchase price. The result is rounded to two decimals with
            ' midpoints away from zero: 12.345 becomes 12.35 and 12.344 becomes 12.34.
            wsArticle.price1 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price1, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price2 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price2, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price3 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price3, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price4 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price4, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price5 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price5, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price6 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price6, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price7 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price7, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price8 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price8, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price9 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price9, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price10 = Decimal.Round(oArticle.PostingGroup.ToVatPrice(oArticle.Price10, True, False, oArticle.VatBase, oArticle.PurchasePrice), 2, MidpointRounding.AwayFromZero)
            wsArticle.price1Specified = True
            wsArticle.price2Specified = True
            wsArticle.price3Specified = True
            wsArticle.price4Specified = True
            wsArticle.price5Specified = True
            wsArticle.price6Specified = True
            wsArticle.price7Specified = True
            wsArticle.price8Specified = True
            wsArticle.price9Specified = True
            wsArticle.price10Specified = True
            wsArticle.shippingType = oArticle.ShipmentType
            wsArticle.shippingTypeSpecified = True
            wsArticle.webshippingPrice = oArticle.ShipmentAmount
            wsArticle.webshippingPriceSpecified = True
            wsArticle.length = oArticle.Length
            wsArticle.lengthSpecified = True
            wsArticle.width = oArticle.Width
            wsArticle.widthSpecified = True
            wsArticle.height = oArticle.Height
            wsArticle.heightSpecified = True
            wsArticle.unitCode = oArticle.Unit.Name
            wsArticle.unitPricingUnitCode = oArticle.PriceUnit
            wsArticle.unitPricingQuantity = oArticle.PriceUnitAmount
            wsArticle.unitPricingQuantitySpecified = True
            ' The thirteen category levels are only filled when Setup.SharedProVersion is True;
            ' otherwise all thirteen stay unset in the message.
            If Setup.SharedProVersion Then
                wsArticle.articleCategory1 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory1.categoryLevel = 1
                wsArticle.articleCategory1.articleCategoryId = oArticle.ArticleCategory1.ID
                wsArticle.articleCategory1.name = oArticle.ArticleCategory1.Name
                wsArticle.articleCategory2 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory2.categoryLevel = 2
                wsArticle.articleCategory2.articleCategoryId = oArticle.ArticleCategory2.ID
                wsArticle.articleCategory2.name = oArticle.ArticleCategory2.Name
                wsArticle.articleCategory3 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory3.categoryLevel = 3
                wsArticle.articleCategory3.articleCategoryId = oArticle.ArticleCategory3.ID
                wsArticle.articleCategory3.name = oArticle.ArticleCategory3.Name
                wsArticle.articleCategory4 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory4.categoryLevel = 4
                wsArticle.articleCategory4.articleCategoryId = oArticle.ArticleCategory4.ID
                wsArticle.articleCategory4.name = oArticle.ArticleCategory4.Name
                wsArticle.articleCategory5 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory5.categoryLevel = 5
                wsArticle.articleCategory5.articleCategoryId = oArticle.ArticleCategory5.ID
                wsArticle.articleCategory5.name = oArticle.ArticleCategory5.Name
                wsArticle.articleCategory6 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory6.categoryLevel = 6
                wsArticle.articleCategory6.articleCategoryId = oArticle.ArticleCategory6.ID
                wsArticle.articleCategory6.name = oArticle.ArticleCategory6.Name
                wsArticle.articleCategory7 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory7.categoryLevel = 7
                wsArticle.articleCategory7.articleCategoryId = oArticle.ArticleCategory7.ID
                wsArticle.articleCategory7.name = oArticle.ArticleCategory7.Name
                wsArticle.articleCategory8 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory8.categoryLevel = 8
                wsArticle.articleCategory8.articleCategoryId = oArticle.ArticleCategory8.ID
                wsArticle.articleCategory8.name = oArticle.ArticleCategory8.Name
                wsArticle.articleCategory9 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory9.categoryLevel = 9
                wsArticle.articleCategory9.articleCategoryId = oArticle.ArticleCategory9.ID
                wsArticle.articleCategory9.name = oArticle.ArticleCategory9.Name
                wsArticle.articleCategory10 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory10.categoryLevel = 10
                wsArticle.articleCategory10.articleCategoryId = oArticle.ArticleCategory10.ID
                wsArticle.articleCategory10.name = oArticle.ArticleCategory10.Name
                wsArticle.articleCategory11 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory11.categoryLevel = 11
                wsArticle.articleCategory11.articleCategoryId = oArticle.ArticleCategory11.ID
                wsArticle.articleCategory11.name = oArticle.ArticleCategory11.Name
                wsArticle.articleCategory12 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory12.categoryLevel = 12
                wsArticle.articleCategory12.articleCategoryId = oArticle.ArticleCategory12.ID
                wsArticle.articleCategory12.name = oArticle.ArticleCategory12.Name
                wsArticle.articleCategory13 = New DRANEVEX.no.obsatia.webshop.articleCategory
                wsArticle.articleCategory13.categoryLevel = 13
                wsArticle.articleCategory13.articleCategoryId = oArticle.ArticleCategory13.ID
                wsArticle.articleCategory13.name = oArticle.ArticleCategory13.Name
            End If
            ' Nutrition facts are always sent, with their Specified flags set.
            wsArticle.allergens = oArticle.NutritionFact.Allergens
            wsArticle.allergensSpecified = True
            wsArticle.diet = oArticle.NutritionFact.Diet
            wsArticle.dietSpecified = True
            wsArticle.spiciness = oArticle.NutritionFact.Spiciness
            wsArticle.spicinessSpecified = True

            ' The shared shop ID and password travel with each call; the response decides the
            ' result through GetWebshopFunctionResult.
            Dim wsInsertUpdateResponse As DRANEVEX.no.obsatia.webshop.insertUpdateResponse = ws.sendArticle(mObsatiaId, mPassword, wsArticle)
            Return GetWebshopFunctionResult(wsInsertUpdateResponse)
        Else
            Return New WebShopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    ''' <summary>
    ''' Maps a service response to the back office's outcome: success gives OK with an empty
    ''' message, and the four error kinds map one to one. A missing response, and any
    ''' operationResult not handled by the Select Case, become TryAgainLater, so unknown outcomes
    ''' are retried rather than dropped.
    ''' </summary>
    Private Shared Function GetWebshopFunctionResult(ByVal value As DRANEVEX.no.obsatia.webshop.insertUpdateResponse) As WebShopFunctionResult
        ' No response at all is treated as a temporary error and retried later.
        If value Is Nothing Then Return New WebShopFunctionResult(OperationResult.TemporaryError_TryAgainLater, "Mangler insertUpdateResponse")
        If value.operationResult = DRANEVEX.no.obsatia.webshop.operationResult.success Then Return New WebShopFunctionResult(OperationResult.OK, String.Empty)
        Dim msg As String
        ' The human-readable message is preferred, then the technical one, then a fixed text.
        ' Example: humanErrorMessage of only spaces and errorMessage "X" gives "X".
        If String.IsNullOrWhiteSpace(value.humanErrorMessage) Then
            If String.IsNullOrWhiteSpace(value.errorMessage) Then
                msg = "Returnmessage empty"
            Else
                msg = value.errorMessage
            End If
        Else
            msg = value.humanErrorMessage
        End If
        Select Case value.operationResult
            Case DRANEVEX.no.obsatia.webshop.operationResult.error_permanent
                Return New WebShopFunctionResult(OperationResult.PermanentError, msg)
            Case DRANEVEX.no.obsatia.webshop.operationResult.error_temporary_tryAgainSoon
                Return New WebShopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, msg)
            Case DRANEVEX.no.obsatia.webshop.operationResult.error_temporary_tryAgainLater
                Return New WebShopFunctionResult(OperationResult.TemporaryError_TryAgainLater, msg)
            Case DRANEVEX.no.obsatia.webshop.operationResult.error_temporary_tryAgainTomorrow
                Return New WebShopFunctionResult(OperationResult.TemporaryError_TryAgainTomorrow, msg)
        End Select
        ' Reached for any result value the Select Case does not handle.
        Return New WebShopFunctionResult(OperationResult.TemporaryError_TryAgainLater, msg)
    End Function
    ''' <summary>
    ''' Sends one customer discount, or tells the shop to delete it when delete is True. The
    ''' response is mapped through GetWebshopFunctionResult, as in the other send methods.
    ''' </summary>
    Private Shared Function SendDiscount(ByVal Id As Integer, ByVal delete As Boolean) As WebShopFunctionResult
        Dim dtNow As Date = PELLANOR.Database.GetDateTime()
        Dim ws As New WebshopWSService
        If mWsURL <> String.Empty Then
            ws.Url = mWsURL
        End If
        Dim wsDiscount As New DRANEVEX.no.obsatia.webshop.discount
        ' A delete sends only the ID and the flag, without loading the discount, so it works for a
        ' discount already removed from the database.
        If delete Then
            wsDiscount.discountId = Id
            wsDiscount.deleteDiscount = True
        Else
            Dim oCustomerDiscount As New CustomerDiscount(Id)
            ' A discount that loads without a positive ID is not sent and reports OK, so the
            ' caller does not retry it.
            If oCustomerDiscount.ID > 0 Then
                ' The discount object made above is replaced here by a new one, then filled from
                ' the loaded record.
                wsDiscount = New DRANEVEX.no.obsatia.webshop.discount
                wsDiscount.articleId = oCustomerDiscount.Article.ID
                wsDiscount.articleIdSpecified = True
                wsDiscount.categoryId = oCustomerDiscount.ArticleGroup.ID
                wsDiscount.categoryIdSpecified = True
                wsDiscount.category2Id = oCustomerDiscount.ArticleGroup2.ID
                wsDiscount.category2IdSpecified = True
                wsDiscount.manufacturerId = oCustomerDiscount.Manufacturer.ID
                wsDiscount.manufacturerIdSpecified = True
                wsDiscount.customerId = oCustomerDiscount.Customer.ID
                wsDiscount.customerIdSpecified = True
                wsDiscount.customerGroupId = oCustomerDiscount.CustomerGroup.ID
                wsDiscount.customerGroupIdSpecified = True
                wsDiscount.count = oCustomerDiscount.Count
                wsDiscount.countSpecified = True
                wsDiscount.discount1 = oCustomerDiscount.Discount
                wsDiscount.discount1Specified = True
                wsDiscount.discountId = oCustomerDiscount.ID
                wsDiscount.priceAdjustment = oCustomerDiscount.PriceAdjustment
                wsDiscount.priceAdjustmentSpecified = True
                wsDiscount.priceType = oCustomerDiscount.PriceType
                wsDiscount.priceTypeSpecified = True
                ' Always False in this branch, because delete was False to reach it.
                wsDiscount.deleteDiscount = delete
                wsDiscount.validUntil = oCustomerDiscount.ValidUntil
                wsDiscount.validUntilSpecified = True
            Else
                Return New WebShopFunctionResult(OperationResult.OK, String.Empty)
            End If
        End If
        Dim wsInsertUpdateResponse As DRANEVEX.no.obsatia.webshop.insertUpdateResponse = ws.sendDiscount(mObsatiaId, mPassword, wsDiscount)
        Return GetWebshopFunctionResult(wsInsertUpdateResponse)
    End Function
    ''' <summary>
    ''' Sends the article first. The image send is only queued when the article result is OK;
    ''' otherwise the article's error is returned and no image is queued.
    ''' </summary>
    Private Shared Function SendArticleWithImage(ByVal Id As Integer) As WebShopFunctionResult
        Dim res As WebshopFunctionResult = SendArticle(Id)
        ' The image goes through the queue as its own item with ObjectType.SendImage, rather than
        ' being uploaded in this call.
        If res.OperationResult = OperationResult.OK Then AddToWebShopQueue(ObjectType.SendImage, Id, Nothing)
        Return res
    End Function
    ''' <summary>
    ''' Uploads one image. Id -10 selects the logo from Setup; any other Id is an article ID, and
    ''' that article's main image is sent. The same Id is passed to the service.
    ''' </summary>
    Private Shared Function SendImage(ByVal Id As Integer) As WebShopFunctionResult
        Dim byteArray() As Byte
        ' -10 is the value that marks the logo rather than an article image.
        If Id = -10 Then
            Dim oSetup As New Setup
            If oSetup.ID > 0 Then
                Using ms As New MemoryStream()
                    ' With no logo set, the stream stays empty and an empty byte array is sent.
                    If oSetup.Logo IsNot Nothing Then
                        ' The logo is always encoded as PNG, whatever format it was stored in.
                        oSetup.Logo.Save(ms, ImageFormat.Png)
                    End If
                    byteArray = ms.ToArray()
                End Using
            End If
        Else
            Using oArticle As New Article(Id)
                If oArticle.ID > 0 Then
                    ' Article images are resized with a 1500 by 1500 limit before upload.
                    byteArray = PELLANOR.Tools.ResizeImageAndReturnByteArray(oArticle.Image, 1500, 1500, True, False)
                End If
            End Using
        End If
        Dim ws As New WebshopWSService
        If mWsUrl <> String.Empty Then
            ws.Url = mWsUrl
        End If
        ' If neither branch filled byteArray, it is passed to the service unassigned.
        Dim wsInsertUpdateResponse As DRANEVEX.no.obsatia.webshop.insertUpdateResponse = ws.sendImage(mObsatiaId, mPassword, byteArray, Id, True)
        Return GetWebshopFunctionResult(wsInsertUpdateResponse)
    End Function
    ''' <summary>
    ''' Uploads one extra article image, tied to a colour when it has one. Only images that load
    ''' with a positive ID and whose article is visible on the web are sent. Any other image reports
    ''' OK without a call, so it is not retried.
    ''' </summary>
    Private Shared Function UpdateExtraImage(ByVal Id As Integer) As WebShopFunctionResult
        Dim dtNow As Date = PELLANOR.Database.GetDateTime()
        Using image As New ArticleImage(Id)
            If image.ID > 0 AndAlso image.Article.VisibleOnWeb Then
                Dim ws As New WebshopWSService
                If mWsUrl <> String.Empty Then
                    ws.Url = mWsUrl
                End If
                ' The colour ID's Specified flag is ColorId > 0, so an image with colour ID 0 or
                ' less goes out without a colour, as an image for the whole article. The image ID
                ' is sent as well, with its flag set.
                Dim wsInsertUpdateResponse As DRANEVEX.no.obsatia.webshop.insertUpdateResponse = ws.sendImageColor(mObsatiaId, mPassword,
                                                                          PELLANOR.Tools.ResizeImageAndReturnByteArray(image.Image, 1500, 1500, True, False),
                                                                          image.Article.ID, True, image.ColorId, image.ColorId > 0, image.ID, True)
                Return GetWebshopFunctionResult(wsInsertUpdateResponse)
            Else
                ' Covers both a missing image and an article hidden from the web.
                Return New WebShopFunctionResult(OperationResult.OK, String.Empty)
            End If
        End Using
    End Function
End Class
