' Pulls pending orders from the web shop service and turns each one into a saved local order, with
' optional customer creation, shipping lines and delivery records. GetOrders first checks the
' machine settings and the shared module fields (customer, freight and extra cost articles,
' employee), then loads Setup, checks the licence and downloads the order list. Each order is
' handled in its own Try block, so one failing order is reported back through
' SendOrQueueOrderStatus and the loop moves on. Duplicate imports are blocked by inserting the
' order's external id into ExternalReferences inside a transaction before Order.Save runs. After
' saving, picking lists may print and a shipment may be recorded, either from payment data sent by
' the shop or by automatic delivery.
Imports DRANEVEX.no.galderel

Partial Public Class WebShop
    Implements System.ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Returns a TemporaryError_TryAgainSoon result when a setting is missing or the shop cannot be
    ''' read, so the caller can retry later. It returns OK once the list has been walked, even if
    ''' single orders failed, because those failures are reported per order.
    ''' </summary>
    Private Shared Function GetOrders(ByVal Id As Integer) As WebShop.WebshopFunctionResult
        ' Either the per-machine flag or the machine group flag is enough to stop any download.
        If GetDoNotDownloadWeborders() OrElse SelviFenGroup.MachineDtg.MachineGroup.DoNotDownloadWebOrders Then
            Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Denne maskinen er satt opp til å IKKE hente ned webordre")
        End If

        ' These fields must be set before any order is built: mCustomerId is the fallback
        ' customer, and the two articles are used for freight and extra cost lines. A zero ID
        ' counts as not set.
        If mCustomerId = 0 Then Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Webkunde er ikke satt")
        If mFreightArticle Is Nothing OrElse mFreightArticle.ID = 0 Then Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Varenr for frakt er ikke satt")
        If mExtraCostArticle Is Nothing OrElse mExtraCostArticle.ID = 0 Then Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Varenr for ekstra kostnader er ikke satt")
        If mEmployeeId = 0 Then Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Medarbeider er ikke satt")

        Dim shopSetup As Setup

        Try
            ' Setup is loaded once here and used for every order below (licence number,
            ' departments, kitchen picking list flag).
            shopSetup = New Setup
        Catch ex As Exception
            Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, String.Format("Kunne ikke laste inn Setup fra SQL ({0})", ex.Message))
        End Try

        Try
            Dim licenceService As New no.galderel.WebShop
            ' Only an explicit invalid answer from the licence service stops the download; an
            ' exception from the call is swallowed.
            Dim licenceCheckResult As no.galderel.CheckLicenceResult = licenceService.CheckLicence(CInt(shopSetup.LicenceNo), mWsUrl)
            If Not licenceCheckResult.Valid Then
                Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, licenceCheckResult.Message)
            End If
        Catch ex As Exception
            ' Ta ingen hensyn - webshop's sjekk av lisens skal ikke ha innvirkning på om ordre hentes inn
        End Try


        Dim ObsatiaWebShop As New DRANEVEX.no.obsatia.webshop.WebshopWSService
        ' An empty mWsUrl keeps the proxy's default endpoint.
        If mWsUrl <> String.Empty Then ObsatiaWebShop.Url = mWsUrl
        ' The client identifier sent to the shop is the machine name, a backslash and the user
        ' name, followed by the literal "{orderversion:2}" tag.
        Dim webOrders As DRANEVEX.no.obsatia.webshop.webOrdersReturn = ObsatiaWebShop.getOrders(mObsatiaId, mPassword, My.Computer.Name & "\" & My.User.Name & "{orderversion:2}")

        If webOrders Is Nothing Then
            Return New WebShop.WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Feilet i webshop (GetOrders returnerte null). Ta kontakt med webshopleverandør")
        End If

        Dim result As WebShop.WebshopFunctionResult
        ' The shop's insertUpdate status is mapped to a result first; if that is not OK, no order
        ' in the list is processed.
        result = GetWebshopFunctionResult(webOrders.insertUpdate)
        If result.OperationResult <> OperationResult.OK Then Return result

        If Not webOrders.listWebOrders Is Nothing Then
            Try
                ' Every Log.WriteLog call in this method sits in its own Try with an empty Catch,
                ' so a logging failure can never stop an import.
                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, webOrders.listWebOrders.Length & " webordre. Henting startet. (Webbplukkliste: " & mPickingListMode & ", Kjøkkenbonger: " & shopSetup.PickingListWhenParked & ")", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
            Catch
            End Try

            For Each r As DRANEVEX.no.obsatia.webshop.order In webOrders.listWebOrders
                ' Any exception inside this block, including failed saves and shipment errors,
                ' ends up in the Catch at the bottom of the loop and is sent to the shop as
                ' FailMessageToAdmin for this order only.
                Try
                    If r Is Nothing Then
                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "NULL ordre mottatt", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                        Continue For
                    End If

                    Try
                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, r.deltaOrderId & " ordre mottatt", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                    Catch
                    End Try

                    ' An order with no line array is rejected before any local object is built.
                    If r.orderLines Is Nothing Then
                        SendOrQueueOrderStatus(r.deltaOrderId, "No orderlines...", WebshopOrderStatus.FailMessageToAdmin)
                        Continue For
                    End If

                    Dim Order As New Order
                    Dim OrderLine As OrderLine
                    ' Set before any line is added, so it is in force for every line created
                    ' below.
                    Order.SetDoNotCheckComboDiscounts(True)

                    ' paymentMethod 3 builds a credit order tied to an existing customer; every
                    ' other value builds a Webshop order, or an OrderType.None order when
                    ' paymentMethod is 2 and storePickup is True.
                    Select Case r.paymentMethod
                        Case 3
                            ' A credit order that the shop says is already delivered and paid is
                            ' refused, because this path cannot record that delivery.
                            If r.deliveredItemsAndCapturedPaymentInfo IsNot Nothing Then
                                SendOrQueueOrderStatus(r.deltaOrderId, "Ferdig levert og behandlet ordre kan ikke sendes ned som kredittordre", WebshopOrderStatus.FailMessageToAdmin)
                                Continue For
                            Else
                                Order.SetOrderType(OrderType.Credit)
                                If Not r.message Is Nothing Then Order.Info = r.message
                                ' A credit order needs the web contact id to find its customer; a
                                ' missing id or zero fails the order.
                                If Not r.contactId.HasValue OrElse r.contactId = 0 Then
                                    SendOrQueueOrderStatus(r.deltaOrderId, "kredittordre fra web hadde ikke kundenr!", WebshopOrderStatus.FailMessageToAdmin)
                                    Continue For
                                Else
                                    ' The customer must already be linked by WebShopCustomerId; if
                                    ' not, the shop is asked to resend the credit application
                                    ' instead of creating a customer here.
                                    If Not Order.Customer.Fetch("WebShopCustomerId=" & r.contactId) Then
                                        SendOrQueueOrderStatus(r.deltaOrderId, "Kunden mangler i GaldeRel. Send kredittsøknad på nytt", WebshopOrderStatus.ResendCreditApplicant)
                                        Continue For
                                    End If
                                    If mOrderTemplateId > 0 Then Order.OrderTemplate.ID = mOrderTemplateId
                                End If
                                ' Called for every accepted credit order, before the order is
                                ' validated or saved.
                                UpdateWebShop(ObjectType.ReportTurnover, 0)
                            End If
                        Case Else
                            If r.paymentMethod = 2 AndAlso r.storePickup = True Then
                                ' Same rule as for credit orders: an already delivered order
                                ' cannot go in as the store pickup type.
                                If r.deliveredItemsAndCapturedPaymentInfo IsNot Nothing Then
                                    SendOrQueueOrderStatus(r.deltaOrderId, "Ferdig levert og behandlet ordre kan ikke sendes ned som parkert ordre (oppkrav og hentes)", WebshopOrderStatus.FailMessageToAdmin)
                                    Continue For
                                Else
                                    Order.SetOrderType(OrderType.None)
                                End If
                            Else
                                Order.SetOrderType(OrderType.Webshop)
                            End If

                            ' For non-credit orders the shop message goes to PLInfo, while credit
                            ' orders put it in Info.
                            If Not r.message Is Nothing Then Order.PLInfo = r.message

                            ' Customer matching runs only when mCreateCustomers is on and the
                            ' contact id is positive; otherwise the order is booked on the fixed
                            ' web customer mCustomerId.
                            If mCreateCustomers AndAlso r.contactId.HasValue AndAlso r.contactId > 0 Then
                                ' Trimming here affects both the address match below and the
                                ' values stored on a new customer.
                                If Not r.contactName Is Nothing Then r.contactName = r.contactName.Trim()
                                If Not r.contactAddressline1 Is Nothing Then r.contactAddressline1 = r.contactAddressline1.Trim()
                                If Not r.contactAddressline2 Is Nothing Then r.contactAddressline2 = r.contactAddressline2.Trim()
                                If Not r.contactPostNo Is Nothing Then r.contactPostNo = r.contactPostNo.Trim()
                                If Not r.contactPostCity Is Nothing Then r.contactPostCity = r.contactPostCity.Trim()
                                If Not r.phone Is Nothing Then r.phone = r.phone.Trim()

                                ' First match: a customer already linked to this contact id. Its
                                ' stored data is kept as it is and is not refreshed from the
                                ' order.
                                If Not Order.Customer.Fetch("WebShopCustomerId=" & r.contactId) Then
                                    ' Second match: an unlinked customer with the same name and
                                    ' zip whose two address lines equal the order's lines in
                                    ' either order. For example, lines "Main St 1" / "Floor 2"
                                    ' also match a customer stored as "Floor 2" / "Main St 1".
                                    ' Null fields become empty strings and single quotes are
                                    ' doubled to keep the SQL literal intact.
                                    If Not Order.Customer.Fetch("isnull(WebShopCustomerId,0)=0 and Name='" & (If(r.contactName, String.Empty)).Replace("'", "''") & "' and ((MailingAddress='" & (If(r.contactAddressline1, String.Empty)).Replace("'", "''") & "' and MailingAddress2='" & (If(r.contactAddressline2, String.Empty)).Replace("'", "''") & "') or (MailingAddress='" & (If(r.contactAddressline2, String.Empty)).Replace("'", "''") & "' and MailingAddress2='" & (If(r.contactAddressline1, String.Empty)).Replace("'", "''") & "')) and MailingZip='" & (If(r.contactPostNo, String.Empty)).Replace("'", "''") & "'") Then
                                        ' No match: a new customer is built from the contact data,
                                        ' gets an automatic number and mCustomerGroupId, and is
                                        ' saved before the order, so the order refers to a stored
                                        ' customer.
                                        Order.Customer.Clear()
                                        Order.Customer.AutoNewNo = True
                                        If Not r.contactName Is Nothing Then Order.Customer.Name = r.contactName
                                        If Not r.email Is Nothing Then Order.Customer.Email = r.email
                                        If Not r.contactAddressline1 Is Nothing Then Order.Customer.MailingAddress = r.contactAddressline1
                                        If Not r.contactAddressline2 Is Nothing Then Order.Customer.MailingAddress2 = r.contactAddressline2
                                        If Not r.contactPostNo Is Nothing Then Order.Customer.MailingZip = r.contactPostNo
                                        If Not r.contactPostCity Is Nothing Then Order.Customer.MailingCity = r.contactPostCity
                                        If Not r.phone Is Nothing Then Order.Customer.Telephone = r.phone
                                        Order.Customer.CustomerGroup.ID = mCustomerGroupId
                                        Order.Customer.SetWebshopCustomerId(r.contactId.Value)
                                        Order.Customer.AcceptChanges()
                                    Else
                                        ' A matching unlinked customer gets the web contact id, so
                                        ' later orders hit the first lookup.
                                        Order.Customer.SetWebshopCustomerId(r.contactId.Value)
                                        Order.Customer.AcceptChanges()
                                    End If
                                End If
                            Else
                                Order.Customer.ID = mCustomerId
                            End If
                    End Select

                    ' A wanted delivery time is used if it is at most seven days in the past.
                    ' Example: a time three days ago plus 7 days is four days ahead of Now and is
                    ' kept; one ten days ago is dropped and DeliveryDate stays unchanged.
                    If r.wantedDeliveryTime.HasValue AndAlso r.wantedDeliveryTime.Value.AddDays(7) > Now() Then
                        Order.DeliveryDate = r.wantedDeliveryTime
                    End If

                    ' With no shop reference, Reference gets "Webordre <id>" and YourRef gets
                    ' "Webshop"; with a reference, the shop text becomes Reference and "Webordre
                    ' <id>" moves to YourRef.
                    If String.IsNullOrWhiteSpace(r.reference) Then
                        Order.Reference = String.Format("Webordre {0}", r.deltaOrderId)
                        Order.YourRef = "Webshop"
                    Else
                        Order.Reference = r.reference
                        Order.YourRef = String.Format("Webordre {0}", r.deltaOrderId)
                    End If

                    Order.Employee.ID = mEmployeeId

                    ' Department is taken from the first source with a positive ID: the customer,
                    ' then the employee, then Setup.Department, then Setup.StandardDepartment. If
                    ' none has one, the order's department is left unset.
                    If Order.Customer.Department.ID > 0 Then
                        Order.Department.ID = Order.Customer.Department.ID
                    ElseIf Order.Employee.Department.ID > 0 Then
                        Order.Department.ID = Order.Employee.Department.ID
                    ElseIf shopSetup.Department.ID > 0 Then
                        Order.Department.ID = shopSetup.Department.ID
                    ElseIf shopSetup.StandardDepartment.ID > 0 Then
                        Order.Department.ID = shopSetup.StandardDepartment.ID
                    End If
                    If mLocationId > 0 Then Order.Location.ID = mLocationId
                    If Order.Customer.Project.ID > 0 Then Order.Project.ID = Order.Customer.Project.ID
                    If Order.Customer.AcObject.ID > 0 Then Order.AcObject.ID = Order.Customer.AcObject.ID

                    If Not r.deliveryAddressLine1 Is Nothing Then Order.DeliveryAddress1 = r.deliveryAddressLine1
                    If Not r.deliveryAddressLine2 Is Nothing Then Order.DeliveryAddress2 = r.deliveryAddressLine2
                    If Not r.deliveryName Is Nothing Then Order.DeliveryName = r.deliveryName
                    If Not r.deliveryPostNo Is Nothing Then Order.DeliveryZip = r.deliveryPostNo
                    If Not r.deliveryPostCity Is Nothing Then Order.DeliveryCity = r.deliveryPostCity
                    If Not r.deliveryPhone Is Nothing Then
                        Order.DeliveryPhone = r.deliveryPhone
                    ElseIf Not r.phone Is Nothing Then
                        Order.DeliveryPhone = r.phone
                    End If
                    ' ExternalRef holds the shop's order id; it is the value inserted into
                    ' ExternalReferences below to detect duplicates.
                    Order.ExternalRef = r.deltaOrderId
                    Order.InvoiceDate = Now
                    ' Null flags from the shop count as False.
                    Order.TaxExemption = If(r.taxExempt, False)
                    Order.AlternativeTax = If(r.alternativeTax, False)

                    For Each lune As DRANEVEX.no.obsatia.webshop.orderLine In r.orderLines
                        ' A null line is reported to the shop but does not stop the order; the
                        ' other lines are still imported.
                        If lune Is Nothing Then
                            SendOrQueueOrderStatus(r.deltaOrderId, "En av ordrelinjene var NULL", WebshopOrderStatus.FailMessageToAdmin)
                            Continue For
                        End If

                        OrderLine = Order.OrderLines.AddNew
                        Try
                            ' A failed article lookup is ignored and the line is kept, so the
                            ' article problem is left to Order.IsValid and the error report below.
                            OrderLine.SetArticle(lune.articleId, lune.sizeColorId)
                        Catch ex As Exception
                        End Try

                        OrderLine.ExternalRef = lune.orderLineId
                        Dim antall As Decimal

                        ' qty wins when it is flagged as specified, has a value and is not zero;
                        ' otherwise the count field is used.
                        If lune.qtySpecified AndAlso lune.qty.HasValue AndAlso lune.qty <> 0 Then
                            antall = lune.qty.Value
                        Else
                            antall = lune.count
                        End If
                        OrderLine.SetCount(antall, False)
                        ' The line amount applies the percentage discount to quantity times price.
                        ' Example: qty 3, price 100, discount 10 gives 3 × 100 × 0.9 = 270, passed
                        ' to SetAmount after the plain price is set.
                        Dim linamount As Decimal = antall * lune.price * (1 - lune.discount / 100)
                        OrderLine.SetPrice(lune.price)
                        OrderLine.SetAmount(linamount, True)

                        If Not String.IsNullOrEmpty(lune.info) Then
                            OrderLine.Info = lune.info
                        End If

                        ' A warehouse from the shop is used only for orders that arrive already
                        ' delivered, since their stock leaves from that location.
                        If Not r.deliveredItemsAndCapturedPaymentInfo Is Nothing AndAlso lune.warehouseId.HasValue Then OrderLine.Location.ID = lune.warehouseId.Value
                    Next

                    ' Runs backwards so RemoveAt does not shift lines not yet checked. Lines
                    ' without a shop line id are dropped; this runs before the freight and extra
                    ' cost lines are added, so they are not affected.
                    For i As Integer = Order.OrderLines.Count - 1 To 0 Step -1
                        If String.IsNullOrEmpty(Order.OrderLines(i).ExternalRef) Then Order.OrderLines.RemoveAt(i)
                    Next

                    If Not String.IsNullOrWhiteSpace(r.freightCostDescription) Then
                        ' The shipping method is looked up by its trimmed name and created on the
                        ' fly when no record has that name and the new one is valid.
                        Order.ShippingMethod.Fetch("Name='" & r.freightCostDescription.Trim().Replace("'", "''") & "'")
                        If Order.ShippingMethod.ID = 0 Then
                            Order.ShippingMethod.Name = r.freightCostDescription.Trim()
                            If Order.ShippingMethod.IsValid Then Order.ShippingMethod.AcceptChanges()
                        End If
                    End If

                    ' Freight becomes its own line on the freight article with count 1 and no
                    ' discount. ExternalRef -10 marks it so the shipment code below can find it
                    ' again.
                    If r.freightCost <> 0 Then
                        OrderLine = Order.OrderLines.AddNew
                        OrderLine.SetArticle(mFreightArticle.ID, 0)
                        OrderLine.ExternalRef = -10
                        If Not String.IsNullOrEmpty(r.freightCostDescription) Then OrderLine.SetDescription(r.freightCostDescription)
                        OrderLine.SetCount(1, False)
                        OrderLine.SetPrice(r.freightCost, OLPriceType.Unknown)
                        OrderLine.SetDiscount(0, OLDiscountType.Unknown)
                    End If

                    ' Extra cost works like freight, on the extra cost article, with the marker
                    ' -11.
                    If r.extraCost <> 0 Then
                        OrderLine = Order.OrderLines.AddNew
                        OrderLine.SetArticle(mExtraCostArticle.ID, 0)
                        OrderLine.ExternalRef = -11
                        If Not String.IsNullOrEmpty(r.extraCostDescription) Then OrderLine.SetDescription(r.extraCostDescription)
                        OrderLine.SetCount(1, False)
                        OrderLine.SetPrice(r.extraCost, OLPriceType.Unknown)
                        OrderLine.SetDiscount(0, OLDiscountType.Unknown)
                    End If

                    ' An invalid order is not saved; the Else branch reports it to the shop
                    ' instead.
                    If Order.IsValid Then
                        Using databaseConnection As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
                            Dim cmd As SqlClient.SqlCommand = databaseConnection.CreateCommand
                            ' Inserting the shop order id acts as a claim: a unique index on
                            ' ExternalReferences makes a second insert of the same reference fail.
                            cmd.Parameters.AddWithValue("Reference", Order.ExternalRef)
                            cmd.Parameters.AddWithValue("ReferenceType", ReferenceType.WebShopOrderId)
                            cmd.CommandText = "Insert into ExternalReferences (ReferenceType, Reference) values (@ReferenceType, @Reference)"
                            databaseConnection.Open()
                            Dim transaction As SqlClient.SqlTransaction = databaseConnection.BeginTransaction()
                            cmd.Transaction = transaction
                            ' Nothing for an Integer gives 0, the same value that marks a
                            ' duplicate below.
                            Dim antall As Integer = Nothing
                            Try
                                antall = cmd.ExecuteNonQuery
                            Catch ex As Data.SqlClient.SqlException
                                ' SQL Server error 2601 is a duplicate key on a unique index; it
                                ' is treated as "already imported" (zero rows), while any other
                                ' error goes to the per-order Catch.
                                If ex.Number = 2601 Then
                                    antall = 0
                                Else
                                    Throw
                                End If
                            Catch ex As Exception
                                Throw
                            End Try

                            ' A duplicate is only logged; no status goes back to the shop, and the
                            ' transaction is never committed, so the connection's disposal rolls
                            ' it back.
                            If antall = 0 Then
                                Try
                                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Webordre " & Order.ExternalRef & " eksisterte fra før.", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                Catch
                                End Try
                            Else
                                ' The reference row is committed only after Save returns. If Save
                                ' throws, the transaction stays open and is rolled back when the
                                ' Using block disposes the connection, so the order can be fetched
                                ' again on a later run.
                                Order.Save()
                                Try
                                    transaction.Commit()
                                Catch
                                End Try
                                ' The shop is told the order was received only after the local
                                ' save, and before any printing or shipment, so failures there do
                                ' not change this status.
                                SendOrQueueOrderStatus(r.deltaOrderId, String.Empty, WebshopOrderStatus.ReceivedALTALIO)
                                ' Mode 1 prints the web picking list on mPickingListPrinter; a
                                ' print error is logged and the import carries on.
                                If mPickingListMode = 1 Then
                                    Try
                                        WebPickingList.Print(Order, mPickingListPrinter)
                                    Catch ex As Exception
                                        Try
                                            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Utskrift av webplukkliste feilet: Webordre " & Order.ExternalRef & vbNewLine & ex.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                        Catch
                                        End Try

                                    End Try
                                End If

                                Try
                                    If shopSetup.PickingListWhenParked Then
                                        ' Only the constructor is called; the object is not used
                                        ' after that, so any printing happens inside the
                                        ' constructor.
                                        Dim pl As DRANEVEX.PrintPickingList = New DRANEVEX.PrintPickingList(Order, True)
                                    End If
                                Catch ex As Exception
                                    Try
                                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Utskrift av kjøkkenbong feilet: Webordre " & Order.ExternalRef & vbNewLine & ex.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                    Catch
                                    End Try
                                End Try

                                ' At most one of three delivery branches runs: shop data for a
                                ' delivered and paid order, automatic delivery for Webshop orders,
                                ' or automatic delivery of central gift card lines.
                                If Not r.deliveredItemsAndCapturedPaymentInfo Is Nothing Then
                                    Try
                                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Ferdig levert: Webordre " & Order.ExternalRef, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                    Catch
                                    End Try

                                    ' The shipment takes its order and employee from the saved
                                    ' order, then every shipment line is set to its order line's
                                    ' full count.
                                    Dim orderShipment As OrderShipment = New OrderShipment
                                    orderShipment.Order.ID = Order.ID
                                    orderShipment.Employee.ID = Order.Employee.ID

                                    For Each ol As OrderShipmentLine In orderShipment.OrderShipmentLines
                                        ol.SetCount(ol.OrderLine.Count)
                                    Next

                                    orderShipment.Amount = r.deliveredItemsAndCapturedPaymentInfo.amount
                                    If Not r.deliveredItemsAndCapturedPaymentInfo.authorzationId Is Nothing Then orderShipment.TransactionRef = r.deliveredItemsAndCapturedPaymentInfo.authorzationId

                                    ' A blank payment method is stored as the fixed text "*Ikke
                                    ' angitt*", so a payment type record always exists for the
                                    ' shipment.
                                    If String.IsNullOrWhiteSpace(r.deliveredItemsAndCapturedPaymentInfo.paymentMethod) Then
                                        r.deliveredItemsAndCapturedPaymentInfo.paymentMethod = "*Ikke angitt*"
                                    Else
                                        r.deliveredItemsAndCapturedPaymentInfo.paymentMethod = r.deliveredItemsAndCapturedPaymentInfo.paymentMethod.Trim()
                                    End If
                                    ' The payment type is found by exact name or created, so each
                                    ' new method name from the shop adds one record.
                                    If Not orderShipment.WebPaymentType.Fetch("Name='" & r.deliveredItemsAndCapturedPaymentInfo.paymentMethod.Replace("'", "''") & "'") Then
                                        orderShipment.WebPaymentType.Name = r.deliveredItemsAndCapturedPaymentInfo.paymentMethod
                                        orderShipment.WebPaymentType.AcceptChanges()
                                    End If

                                    ' Freight is shipped as a fraction of the freight line when
                                    ' the shop captured less than the line amount. Example: 50
                                    ' captured on a 100 line gives 0.5; 150 captured gives 1.5,
                                    ' which is capped at 1. A line Amount of zero would raise a
                                    ' division error, which goes to the per-order Catch after the
                                    ' order is already saved.
                                    If r.deliveredItemsAndCapturedPaymentInfo.freightCost <> 0 Then
                                        For Each existingLine As OrderLine In orderShipment.Order.OrderLines
                                            ' The freight line is found by mFreightArticleId
                                            ' together with the -10 marker set when the line was
                                            ' built.
                                            If existingLine.Article.ID = mFreightArticleId AndAlso existingLine.ExternalRef = -10 Then
                                                Dim freightOrderShipmentLine As OrderShipmentLine = orderShipment.OrderShipmentLines.AddNew
                                                freightOrderShipmentLine.OrderLine.ID = existingLine.ID
                                                Dim percent As Decimal = r.deliveredItemsAndCapturedPaymentInfo.freightCost / existingLine.Amount
                                                If percent > 1 OrElse percent = 0 Then percent = 1
                                                freightOrderShipmentLine.SetCount(percent)
                                            End If
                                        Next
                                    End If

                                    ' Same fraction rule as freight, using mExtraCostArticleId and
                                    ' the -11 marker.
                                    If r.deliveredItemsAndCapturedPaymentInfo.extraCost <> 0 Then
                                        For Each existingLine As OrderLine In orderShipment.Order.OrderLines
                                            If existingLine.Article.ID = mExtraCostArticleId AndAlso existingLine.ExternalRef = -11 Then
                                                Dim extraOrderShipmentLine As OrderShipmentLine = orderShipment.OrderShipmentLines.AddNew
                                                extraOrderShipmentLine.OrderLine.ID = existingLine.ID
                                                Dim percent As Decimal = r.deliveredItemsAndCapturedPaymentInfo.extraCost / existingLine.Amount
                                                If percent > 1 OrElse percent = 0 Then percent = 1
                                                extraOrderShipmentLine.SetCount(percent)
                                            End If
                                        Next
                                    End If

                                    ' The shipment is saved only if valid; the order's delivered
                                    ' state is then rebuilt from its shipments and saved again.
                                    If orderShipment.IsValid Then orderShipment.AcceptChanges()
                                    Order.UpdateDeliveredFromOrderShipments()
                                    Order.AcceptChanges()
                                ElseIf mAutoDelivery AndAlso Order.OrderType = OrderType.Webshop Then
                                    Try
                                        Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Autolevering: Webordre " & Order.ExternalRef, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                    Catch
                                    End Try
                                    Dim orderShipment As OrderShipment = New OrderShipment
                                    orderShipment.Order.ID = Order.ID
                                    orderShipment.Employee.ID = Order.Employee.ID

                                    For Each ol As OrderShipmentLine In orderShipment.OrderShipmentLines
                                        ol.SetCount(ol.OrderLine.Count)
                                    Next

                                    Try
                                        ' UpdateOrderStatus returns an empty or blank string on
                                        ' success; any other text is the shop's message, which is
                                        ' logged, and the shipment is then not saved.
                                        Dim res As String = UpdateOrderStatus(orderShipment, False)
                                        If String.IsNullOrWhiteSpace(res) Then
                                            If orderShipment.IsValid Then orderShipment.AcceptChanges()
                                            Order.UpdateDeliveredFromOrderShipments()
                                            Order.AcceptChanges()
                                        Else
                                            Try
                                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Autolevering feilet: Webordre " & Order.ExternalRef & vbNewLine & "Melding fra webshop: " & res, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                            Catch
                                            End Try
                                        End If
                                    Catch ex As Exception
                                        Try
                                            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Autolevering feilet: Webordre " & Order.ExternalRef & vbNewLine & ex.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                        Catch
                                        End Try
                                    End Try
                                ElseIf Setup.SharedCentralizedGiftCardId > 0 AndAlso New Article(Setup.SharedCentralizedGiftCardId).SerialNumbers = SerialNumberType.None Then
                                    Dim hasGiftCardsInOrder As Boolean = False
                                    ' The branch needs at least one gift card line with a positive
                                    ' count; otherwise nothing is shipped.
                                    For Each ol As OrderLine In Order.OrderLines
                                        If ol.Article.ID = Setup.SharedCentralizedGiftCardId AndAlso ol.Count > 0 Then
                                            hasGiftCardsInOrder = True
                                            Exit For
                                        End If
                                    Next
                                    If hasGiftCardsInOrder Then
                                        Try
                                            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Autolevering av sentrale gavekort: Webordre " & Order.ExternalRef, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                        Catch
                                        End Try
                                        Dim orderShipment As OrderShipment = New OrderShipment
                                        orderShipment.Order.ID = Order.ID
                                        orderShipment.Employee.ID = Order.Employee.ID

                                        ' Only gift card lines get a count; other shipment lines
                                        ' keep their default count.
                                        For Each ol As OrderShipmentLine In orderShipment.OrderShipmentLines
                                            If ol.OrderLine.Article.ID = Setup.SharedCentralizedGiftCardId AndAlso ol.OrderLine.Count > 0 Then
                                                ol.SetCount(ol.OrderLine.Count)
                                            End If
                                        Next

                                        Try
                                            ' Success and failure are handled as in automatic
                                            ' delivery above: a blank reply saves the shipment and
                                            ' updates the order, any other text is logged.
                                            Dim res As String = UpdateOrderStatus(orderShipment, False)
                                            If String.IsNullOrWhiteSpace(res) Then
                                                If orderShipment.IsValid Then orderShipment.AcceptChanges()
                                                Order.UpdateDeliveredFromOrderShipments()
                                                Order.AcceptChanges()
                                            Else
                                                Try
                                                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Autolevering av sentrale gavekort feilet: Webordre " & Order.ExternalRef & vbNewLine & "Melding fra webshop: " & res, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                                Catch
                                                End Try
                                            End If
                                        Catch ex As Exception
                                            Try
                                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, r.deltaOrderId, 0, String.Empty, 0, 0, "Autolevering av sentrale gavekort feilet: Webordre " & Order.ExternalRef & vbNewLine & ex.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                                            Catch
                                            End Try
                                        End Try
                                    End If
                                End If
                            End If
                            databaseConnection.Close()
                        End Using
                    Else
                        ' For an invalid order, the ExternalRef of each invalid line is joined
                        ' into the message so the shop can point to the faulty lines; with none,
                        ' only Order.Error is sent.
                        Dim orderLinesWithError As New List(Of String)
                        For Each ol As OrderLine In Order.OrderLines
                            If Not ol.IsValid Then orderLinesWithError.Add(ol.ExternalRef)
                        Next
                        If orderLinesWithError.Count > 0 Then
                            SendOrQueueOrderStatus(r.deltaOrderId, Order.Error & vbNewLine & "IDer: " & Join(orderLinesWithError.ToArray, ", "), WebshopOrderStatus.FailMessageToAdmin)
                        Else
                            SendOrQueueOrderStatus(r.deltaOrderId, Order.Error, WebshopOrderStatus.FailMessageToAdmin)
                        End If
                    End If
                Catch ex As Exception
                    ' Any error for this order is sent to the shop as FailMessageToAdmin, and the
                    ' loop goes on with the next order.
                    SendOrQueueOrderStatus(r.deltaOrderId, ex.Message, WebshopOrderStatus.FailMessageToAdmin)
                End Try
            Next
        Else
            ' A null order list only adds a log entry and still returns OK.
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ingen webordre å hente", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        End If
        ' OK means the list was processed, not that every order was imported; per-order failures
        ' have already been reported to the shop.
        Return New WebShop.WebshopFunctionResult(OperationResult.OK, String.Empty)


    End Function

End Class
