' Pushes local stock, sizes, colours, manufacturers, product lines, article groups and article
' removals to the shop's web service, and applies the shop's answer to an order shipment. Each
' sync method builds a new service proxy, replaces its URL when mWsUrl is non-empty, passes the
' shared account id and password, and turns the response into a WebshopFunctionResult through
' GetWebshopFunctionResult. UpdateOrderStatus goes further. It builds order-line updates from the
' shipment, sends them, and on success writes the amount, transaction reference, payment type,
' freight and extra-cost lines, and any gift-card lines that cover a shortfall back into the
' shipment. The shared fields are read on every call, so they have to hold the account's values
' before any sync runs.
Imports System.ComponentModel
Imports System.Net
Imports PELLANOR
Partial Public Class WebShop
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Returns String.Empty on success, otherwise a message. On success it changes the ByRef
    ''' shipment: Amount, TransactionRef, WebPaymentType and added shipment lines. CancelRest picks
    ''' the status id sent.
    ''' </summary>
    Public Shared Function UpdateOrderStatus(ByRef OrderShipment As OrderShipment, ByVal CancelRest As Boolean) As String
        ' The timestamp comes from the database clock, not the local machine.
        Dim Now As DateTime = Database.GetDateTime()
        ' Running value of the shipped goods at their order-line unit price. It is later compared
        ' with what the shop reports it charged for goods.
        Dim expectedCommit As Decimal = 0
        Dim OrderLines As New List(Of no.obsatia.webshop.orderLineUpdate)
        For Each OrderShipmentLine As OrderShipmentLine In OrderShipment.OrderShipmentLines
            ' Lines with a zero count are neither sent nor counted in expectedCommit.
            If OrderShipmentLine.Count <> 0 Then
                Dim OrderLine As New no.obsatia.webshop.orderLineUpdate
                OrderLine.orderLineId = OrderShipmentLine.OrderLine.ExternalRef
                OrderLine.amount = OrderShipmentLine.Count
                OrderLine.qty = OrderShipmentLine.Count
                OrderLine.qtySpecified = True
                ' Serial numbers are joined into the line info, e.g. "Serienr: A1, B2".
                If OrderShipmentLine.SerialNumbers.Count > 0 Then
                    Dim lstSN As New List(Of String)
                    For Each sn As SerialNumber In OrderShipmentLine.SerialNumbers
                        lstSN.Add(sn.SerialNumber)
                    Next
                    OrderLine.info = "Serienr: " & Join(lstSN.ToArray, ", ")
                End If

                ' For gift-card lines the card number is appended to info. A newline is inserted
                ' first only if info already has text that does not end in one.
                If OrderShipmentLine.OrderLine.Article.ID = Setup.SharedCentralizedGiftCardId Then
                    'Gjelder gavekort
                    Dim giftCardNo As String = ExternalReferences.GetReference(ReferenceType.CentralizedGiftCardNo, OrderShipmentLine.OrderLine.ID)
                    If Not String.IsNullOrWhiteSpace(giftCardNo) Then
                        If Not String.IsNullOrWhiteSpace(OrderLine.info) AndAlso Not OrderLine.info.EndsWith(vbNewLine) Then
                            OrderLine.info += vbNewLine
                        End If
                        OrderLine.info += String.Format("Gavekortnummer: {0}", giftCardNo)
                    End If
                End If

                OrderLines.Add(OrderLine)
                ' Unit price times shipped count. Example: order line Amount 300 with Count 3
                ' gives a unit price of 100; shipping 2 adds 200.
                expectedCommit += OrderShipmentLine.Count * (OrderShipmentLine.OrderLine.Amount / OrderShipmentLine.OrderLine.Count)
            End If
        Next
        Dim WSService As New no.obsatia.webshop.WebshopWSService

        If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

        Dim Argument As New no.obsatia.webshop.updateOrder
        Argument.deltaOrderId = OrderShipment.Order.ExternalRef
        ' Sends status id 3 when the rest of the order is cancelled, otherwise 5.
        Argument.orderStatusId = If(CancelRest, 3, 5)
        Argument.packageNo = OrderShipment.PackageNo
        If OrderShipment.PackageNo <> String.Empty Then
            ' The transporter's TrackingUrl is used as a format string, with {0} replaced by the
            ' package number. It is only set when a package number exists.
            Argument.packtrackURL = String.Format(OrderShipment.Transporter.TrackingUrl, OrderShipment.PackageNo)
        End If
        Argument.message = OrderShipment.Message
        ' The shipment's own ID is sent as sendId.
        Argument.sendId = OrderShipment.ID
        Argument.transporterName = OrderShipment.Transporter.Name
        Argument.timestamp = Now.Ticks
        Argument.orderLines = OrderLines.ToArray
        Dim Return1 As no.obsatia.webshop.updateOrderResponse

        ' Every exception becomes a returned message, so the caller never sees a throw. The
        ' shipment is left unchanged on these paths.
        Try
            Return1 = WSService.updateOrderStatus(mObsatiaId, mPassword, Argument)
        Catch ex As System.Web.Services.Protocols.SoapException
            Return String.Format("UpdateOrderStatus sent til webshop men webshop returnerte en soap feilmelding ({0}). Ta kontakt med webshopleverandør", ex.Message)
        Catch ex As System.Net.WebException
            Return String.Format("UpdateOrderStatus kunne ikke sendes til webshop pga nettverksproblem ({0}).", ex.Message)
        Catch ex As System.InvalidOperationException
            Return String.Format("UpdateOrderStatus sent til webshop men feilet der ({0}). Ta kontakt med webshopleverandør", ex.Message)
        Catch ex As Exception
            Return String.Format("UpdateOrderStatus kunne ikke sendes grunnet en ukjent feil ({0}).", ex.Message)
        End Try

        ' A missing response or a missing insertUpdate is reported. A non-zero operationResult
        ' returns humanErrorMessage, else errorMessage, else a generic text.
        If Return1 Is Nothing OrElse Return1.insertUpdate Is Nothing Then
            Return "UpdateOrderStatus sent til webshop, men 'return' objektet var null. Ta kontakt med webshopleverandør"
        ElseIf Return1.insertUpdate.operationResult <> 0 Then
            If Return1.insertUpdate.humanErrorMessage <> String.Empty Then
                Return Return1.insertUpdate.humanErrorMessage
            ElseIf Return1.insertUpdate.errorMessage <> String.Empty Then
                Return Return1.insertUpdate.errorMessage
            Else
                Return "UpdateOrderStatus returnerte at den feilet, men uten noen melding on hvorfor. Ta kontakt med webshopleverandør"
            End If
        Else
            ' Success path: the shop's reported amount replaces the shipment amount.
            OrderShipment.Amount = Return1.amount
            ' TransactionRef keeps its previous value when the shop sends no authorization id.
            If Not Return1.authorzationId Is Nothing Then
                OrderShipment.TransactionRef = Return1.authorzationId
            End If
            ' A blank payment method becomes a placeholder name and others are trimmed, so the
            ' name lookup below always has a value to match.
            If String.IsNullOrWhiteSpace(Return1.paymentMethod) Then
                Return1.paymentMethod = "*Ikke angitt*"
            Else
                Return1.paymentMethod = Return1.paymentMethod.Trim()
            End If

            ' Looks up the payment type by name, with single quotes doubled for the filter. When
            ' Fetch returns False, the returned name is set on WebPaymentType and AcceptChanges is
            ' called.
            If Not OrderShipment.WebPaymentType.Fetch("Name='" & Return1.paymentMethod.Replace("'", "''") & "'") Then
                OrderShipment.WebPaymentType.Name = Return1.paymentMethod
                OrderShipment.WebPaymentType.AcceptChanges()
            End If

            'Lever frakt
            If Return1.freightCost <> 0 Then
                ' Freight is delivered by adding a shipment line for each matching freight order
                ' line. Count is freightCost / line Amount, capped at 1, and 0 becomes 1. Example:
                ' freight 49 on a 98 line gives 0.5; freight 120 gives 1.22, which becomes 1.
                For Each ol As OrderLine In OrderShipment.Order.OrderLines
                    If ol.Article.ID = mFreightArticleId AndAlso ol.ExternalRef = -10 Then
                        Dim sl As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                        sl.OrderLine.ID = ol.ID
                        Dim Count As Decimal = Return1.freightCost / ol.Amount
                        If Count > 1 OrElse Count = 0 Then Count = 1
                        sl.SetCount(Count)
                    End If
                Next
            End If

            'Lever ekstrakost
            If Return1.extraCost <> 0 Then
                ' Extra cost uses the same rule as freight. Example: extraCost 30 on a 60 line
                ' delivers 0.5, and 90 on a 60 line delivers 1.
                For Each ol As OrderLine In OrderShipment.Order.OrderLines
                    If ol.Article.ID = mExtraCostArticleId AndAlso ol.ExternalRef = -11 Then
                        Dim sl As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                        sl.OrderLine.ID = ol.ID
                        Dim Count As Decimal = Return1.extraCost / ol.Amount
                        If Count > 1 OrElse Count = 0 Then Count = 1
                        sl.SetCount(Count)
                    End If
                Next
            End If

            'Har vi gavekort-varer som kan dekke differanse?
            Dim uncommitted As Decimal = expectedCommit - (Return1.amount - Return1.freightCost - Return1.extraCost)


            ' uncommitted is expectedCommit minus the goods part of the charge (amount minus
            ' freight and extra cost). Example: expected 500, amount 449 with freight 49 gives
            ' goods 400 and uncommitted 100. A positive value means the shop charged less than the
            ' shipped goods are worth.
            If uncommitted > 0 Then
                'Mottatt beløp fra webshop er lavere enn forventet
                'Registrer beløpet og lever evt. mersalget.
                For Each ol As OrderLine In OrderShipment.Order.OrderLines
                    ' Only gift-card lines with a negative Count that is not yet fully delivered
                    ' qualify. Both values are negative, so Delivered > Count means some of the
                    ' card is still unused.
                    If ol.Article.ID = Setup.SharedCentralizedGiftCardId Then
                        'Gjelder gavekort
                        If ol.Count < 0 AndAlso ol.Delivered > ol.Count Then
                            ' canCommit is the value of the undelivered card part and is negative.
                            ' Example: Count -1, Amount -200, Delivered 0 gives (-1) * (-200 / -1)
                            ' = -200.
                            Dim canCommit As Decimal = (ol.Count - ol.Delivered) * (ol.Amount / ol.Count)
                            ' When the card remainder does not cover the shortfall, all of it is
                            ' delivered and uncommitted shrinks. Example: 300 + (-200) = 100 > 0,
                            ' so the whole card is delivered and 100 remains.
                            If uncommitted + canCommit > 0 Then
                                Dim sl As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                                sl.OrderLine.ID = ol.ID
                                sl.SetCount(ol.Count - ol.Delivered)
                                uncommitted += canCommit
                                Try
                                    ' Logging failures are swallowed so they cannot stop the
                                    ' settlement after shipment lines were added.
                                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, Argument.deltaOrderId, 0, String.Empty, 0, 0, String.Format("Benyttet gavekort som betaling for {0}", canCommit.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                Catch ex As Exception
                                End Try
                            Else
                                'Benytt det som er igjen på gavekortet
                                Dim sl As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                                ' Here the card covers the rest, so only part of it is delivered.
                                ' Example: uncommitted 100 on Amount -200 gives Count -0.5, and
                                ' uncommitted then drops to 0.
                                sl.OrderLine.ID = ol.ID
                                Dim Count As Decimal = uncommitted / ol.Amount
                                sl.SetCount(Count)
                                Dim usedAmount As Decimal = uncommitted
                                uncommitted = 0
                                Try
                                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, Argument.deltaOrderId, 0, String.Empty, 0, 0, String.Format("Benyttet gavekort som betaling for {0}", usedAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                    ' Stops looking at further gift-card lines once the shortfall is covered.
                    If uncommitted <= 0 Then Exit For
                Next
                ' A shortfall that gift cards could not cover is only logged. The shipment still
                ' counts as a success.
                If uncommitted > 0 Then
                    Try
                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, Argument.deltaOrderId, 0, String.Empty, 0, 0, String.Format("Levert ordren men {0} manglet som betaling for varer i retur fra nettbutikk", uncommitted.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' Empty string signals success to the caller.
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Sends article-level stock first, then one call per size/colour when the article uses them,
    ''' and stops at the first non-OK result. A non-positive loaded ID returns OK without any call.
    ''' </summary>
    Private Shared Function UpdateStockCount(ByVal Id As Integer) As WebshopFunctionResult
        Dim Item As New Article(Id)
        If Item.ID > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.updateStock
            Argument.articleId = Item.ID
            ' Stock is floored to whole units, e.g. 3.7 becomes 3.
            Argument.count = Decimal.Floor(Item.AvailableStock)
            Argument.timestamp = Database.GetDateTime.Ticks
            ' Id 0 asks for the article-level next purchase. The size/colour loop passes sc.ID
            ' instead.
            Dim purchase As NextPurchaseInfo = Item.GetNextPurchaseInfo(0)
            Argument.expectedDeliveryAmount = purchase.Count
            Argument.expectedDeliveryAmountSpecified = True
            Argument.expectedDeliveryDate = purchase.DateTime
            Argument.expectedDeliveryDateSpecified = True
            Argument.confirmedDelivery = purchase.Confirmed
            ' The stock detail list is read once and reused for the per-size/colour filtering
            ' below.
            Dim StockDetail As SmartList(Of StockDetail) = Item.StockDetail
            Dim dict As New Dictionary(Of Integer, no.obsatia.webshop.stockDetail)
            For Each sd As StockDetail In StockDetail
                ' Groups details by location, so each warehouse appears once with its counts
                ' summed across sizes/colours.
                If dict.ContainsKey(sd.mLocationID) Then
                    With dict.Item(sd.mLocationID)
                        .count += sd.AvailableStock
                    End With
                Else
                    Dim psd As New no.obsatia.webshop.stockDetail
                    psd.warehouseId = sd.mLocationID
                    psd.count = Decimal.Floor(sd.AvailableStock)
                    dict.Add(sd.mLocationID, psd)
                End If
            Next
            ' The upper bound is Count - 1, so an empty dictionary yields a zero-length array.
            Dim psds(dict.Count - 1) As no.obsatia.webshop.stockDetail
            dict.Values.CopyTo(psds, 0)
            Argument.stockDetails = psds
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.updateStockCount(mObsatiaId, mPassword, Argument)
            ' A non-OK result is returned at once, and no size/colour updates are sent.
            Dim webshopFctRes = GetWebshopFunctionResult(Return1)
            If webshopFctRes.OperationResult <> OperationResult.OK Then
                Return webshopFctRes
            End If

            ' The same Argument object is reused. Every per-variant field, including sizeColorId
            ' and stockDetails, is overwritten on each pass.
            If Item.UseSizeColor Then
                For Each sc As SizeColor In Item.SizeColors
                    Argument.sizeColorId = sc.ID
                    Argument.count = Decimal.Floor(sc.AvailableStock)
                    purchase = Item.GetNextPurchaseInfo(sc.ID)
                    Argument.expectedDeliveryAmount = purchase.Count
                    Argument.expectedDeliveryAmountSpecified = True
                    Argument.expectedDeliveryDate = purchase.DateTime
                    Argument.expectedDeliveryDateSpecified = True
                    Argument.confirmedDelivery = purchase.Confirmed
                    Dim psds2 As New Generic.List(Of no.obsatia.webshop.stockDetail)
                    For Each sd As StockDetail In StockDetail
                        ' Only details for this size/colour are sent, one entry per detail without
                        ' merging by location.
                        If sd.mSizeColorID = sc.ID Then
                            Dim psd As New no.obsatia.webshop.stockDetail
                            psd.warehouseId = sd.mLocationID
                            psd.count = Decimal.Floor(sd.AvailableStock)
                            psds2.Add(psd)
                        End If
                    Next

                    Argument.stockDetails = psds2.ToArray
                    Return1 = WSService.updateStockCount(mObsatiaId, mPassword, Argument)
                    webshopFctRes = GetWebshopFunctionResult(Return1)
                    If webshopFctRes.OperationResult <> OperationResult.OK Then
                        Return webshopFctRes
                    End If
                Next
            End If
        End If
        ' Also returned when the article does not exist.
        Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
    End Function
    ''' <summary>
    ''' No existence check: the id is sent as given, with the flag True, and the response is
    ''' converted directly.
    ''' </summary>
    Private Shared Function DeleteArticle(ByVal Id As Integer) As WebshopFunctionResult
        Dim WSService As New no.obsatia.webshop.WebshopWSService

        If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

        Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.removeAricle(mObsatiaId, mPassword, Id, True)
        Return GetWebshopFunctionResult(Return1)
    End Function
    ''' <summary>
    ''' Non-positive loaded IDs return OK without contacting the shop. The colour, manufacturer and
    ''' product-line methods follow the same pattern.
    ''' </summary>
    Private Shared Function UpdateSize(ByVal Id As Integer) As WebshopFunctionResult
        Dim Item As New Size(Id)
        If Item.ID > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.size
            Argument.sizeId = Item.ID
            Argument.name = Item.Name
            Argument.timestamp = Database.GetDateTime.Ticks
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.sendSize(mObsatiaId, mPassword, Argument)
            Return GetWebshopFunctionResult(Return1)
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    ''' <summary>
    ''' Sends id, code and name with a database-clock timestamp.
    ''' </summary>
    Private Shared Function UpdateColor(ByVal Id As Integer) As WebshopFunctionResult
        Dim Item As New ALTALIOColor(Id)
        If Item.ID > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.color
            Argument.colorId = Item.ID
            Argument.code = Item.Code
            Argument.name = Item.Name
            Argument.timestamp = Database.GetDateTime.Ticks
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.sendColor(mObsatiaId, mPassword, Argument)
            Return GetWebshopFunctionResult(Return1)
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    ''' <summary>
    ''' Sends id and name with a database-clock timestamp.
    ''' </summary>
    Private Shared Function UpdateManufacturer(ByVal Id As Integer) As WebshopFunctionResult
        Dim Item As New Manufacturer(Id)
        If Item.ID > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.manufacturer
            Argument.manufacturerId = Item.ID
            Argument.name = Item.Name
            Argument.timestamp = Database.GetDateTime.Ticks
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.sendManufacturer(mObsatiaId, mPassword, Argument)
            Return GetWebshopFunctionResult(Return1)
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    ''' <summary>
    ''' Unlike the other senders it sends no timestamp. The Specified flags make the serializer
    ''' include the optional id and number.
    ''' </summary>
    Private Shared Function UpdateProductLine(ByVal Id As Integer) As WebshopFunctionResult
        Dim Item As New ProductLine(Id)
        If Item.ID > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.productLine
            Argument.id = Item.ID
            Argument.idSpecified = True
            Argument.number = Item.ProductLineNo
            Argument.numberSpecified = True
            Argument.name = Item.Name
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.sendProductLine(mObsatiaId, mPassword, Argument)
            Return GetWebshopFunctionResult(Return1)
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    ''' <summary>
    ''' Level-1 group: the source object depends on mUseWebArticleGroups, and a main group sends no
    ''' description and uses MainGroupNo as sort order.
    ''' </summary>
    Private Shared Function UpdateGroup1(ByVal Id As Integer) As WebshopFunctionResult
        Dim itemId As Integer
        Dim itemName As String
        Dim itemDescription As String
        Dim itemSortOrder As Integer

        If mUseWebArticleGroups Then
            Dim item As New WebArticleGroup1(Id)
            itemId = item.ID
            itemName = item.Name
            itemDescription = item.Description
            itemSortOrder = item.SortOrder

        Else
            Dim item As New MainGroup(Id)
            itemId = item.ID
            itemName = item.Name
            itemDescription = Nothing
            itemSortOrder = item.MainGroupNo
        End If

        If itemId > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.articleGroup
            ' Both id fields carry the same value.
            Argument.arcileGroupId = itemId
            Argument.articleGroupId = itemId
            ' groupNumber tells the shop which of the three levels this is. All three levels use
            ' sendArticleGroup.
            Argument.groupNumber = 1
            Argument.name = itemName
            Argument.description = itemDescription
            Argument.sortOrder = itemSortOrder
            Argument.sortOrderSpecified = True
            Argument.timestamp = Database.GetDateTime.Ticks
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.sendArticleGroup(mObsatiaId, mPassword, Argument)
            Return GetWebshopFunctionResult(Return1)
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    ''' <summary>
    ''' Level 2 works like UpdateGroup1, with ArticleGroup2No as sort order when web groups are off.
    ''' </summary>
    Private Shared Function UpdateGroup2(ByVal Id As Integer) As WebshopFunctionResult
        Dim itemId As Integer
        Dim itemName As String
        Dim itemDescription As String
        Dim itemSortOrder As Integer
        If mUseWebArticleGroups Then
            Dim item As New WebArticleGroup2(Id)
            itemId = item.ID
            itemName = item.Name
            itemDescription = item.Description
            itemSortOrder = item.SortOrder
        Else
            Dim item As New ArticleGroup2(Id)
            itemId = item.ID
            itemName = item.Name
            itemDescription = Nothing
            itemSortOrder = item.ArticleGroup2No
        End If

        If itemId > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.articleGroup
            Argument.arcileGroupId = itemId
            Argument.articleGroupId = itemId
            Argument.groupNumber = 2
            Argument.name = itemName
            Argument.description = itemDescription
            Argument.sortOrder = itemSortOrder
            Argument.sortOrderSpecified = True
            Argument.timestamp = Database.GetDateTime.Ticks
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.sendArticleGroup(mObsatiaId, mPassword, Argument)
            Return GetWebshopFunctionResult(Return1)
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function
    ''' <summary>
    ''' Level 3 works like UpdateGroup1, with ArticleGroup3No as sort order when web groups are off.
    ''' </summary>
    Private Shared Function UpdateGroup3(ByVal Id As Integer) As WebshopFunctionResult
        Dim itemId As Integer
        Dim itemName As String
        Dim itemDescription As String
        Dim itemSortOrder As Integer
        If mUseWebArticleGroups Then
            Dim item As New WebArticleGroup3(Id)
            itemId = item.ID
            itemName = item.Name
            itemDescription = item.Description
            itemSortOrder = item.SortOrder
        Else
            Dim item As New ArticleGroup3(Id)
            itemId = item.ID
            itemName = item.Name
            itemDescription = Nothing
            itemSortOrder = item.ArticleGroup3No
        End If

        If itemId > 0 Then
            Dim WSService As New no.obsatia.webshop.WebshopWSService

            If mWsUrl <> String.Empty Then WSService.Url = mWsUrl

            Dim Argument As New no.obsatia.webshop.articleGroup
            Argument.arcileGroupId = itemId
            Argument.articleGroupId = itemId
            Argument.groupNumber = 3
            Argument.name = itemName
            Argument.description = itemDescription
            Argument.sortOrder = itemSortOrder
            Argument.sortOrderSpecified = True
            Argument.timestamp = Database.GetDateTime.Ticks
            Dim Return1 As no.obsatia.webshop.insertUpdateResponse = WSService.sendArticleGroup(mObsatiaId, mPassword, Argument)
            Return GetWebshopFunctionResult(Return1)
        Else
            Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
        End If
    End Function

End Class
