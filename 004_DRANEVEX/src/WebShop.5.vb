' Wraps the online store's web service for the back office. Each call builds a new service proxy,
' points it at mWsUrl when that is set, and passes the shared id and password. Failures from the
' read-style calls (payment types, status, welcome mail) become an error string or a result
' flagged 1. Order-status updates that fail are queued by SendOrQueueOrderStatus. CreditOrder
' sends the returned lines and then rewrites the local shipment's amount, payment type and freight
' and fee lines; when the store refunded less than the returned goods are worth, it adds used
' gift-card lines to cover the gap.
Imports System.Data.SqlClient
Imports PELLANOR

Partial Public Class WebShop
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Tries to send an order status at once and queues it for a later retry if that does not
    ''' succeed, choosing the queue object type from the status; only the admin-fail, customer-fail
    ''' and received statuses can be queued, and any other status that fails raises an exception.
    ''' </summary>
    Private Shared Sub SendOrQueueOrderStatus(DeltaOrderId As Integer, Info As String, Status As WebshopOrderStatus)
        Dim ResultOrder As WebshopFunctionResult
        Try
            ' Logging is best effort, so a logging failure cannot stop the status from being sent.
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, DeltaOrderId, 0, String.Empty, 0, 0, String.Format("Send or queue order status {0}: {1}", Status.ToString, Info), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        Catch ex As Exception
        End Try
        Try
            ' An exception from the call becomes a temporary error, so it reaches the queueing
            ' branch below instead of escaping.
            ResultOrder = UpdateOrderStatus(DeltaOrderId, Info, Status)
        Catch ex As Exception
            ResultOrder = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, ex.Message)
        End Try
        ' Any result other than OK, including a temporary error, queues the message; an OK result
        ' queues nothing.
        If ResultOrder.OperationResult <> OperationResult.OK Then
            Select Case Status
                Case WebshopOrderStatus.FailMessageToAdmin
                    AddToWebShopQueue(ObjectType.FailedOrder, DeltaOrderId, Info)
                Case WebshopOrderStatus.FailMessageToCustomer
                    AddToWebShopQueue(ObjectType.FailInformCustomer, DeltaOrderId, Info)
                Case WebshopOrderStatus.ReceivedALTALIO
                    AddToWebShopQueue(ObjectType.OrderReceivedOK, DeltaOrderId, Info)
                Case Else
                    Throw New Exception("Wrong orderstatus. Cannot queue this: " & Status.ToString)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Adds up the last twelve months of sales from two queries: gross amounts of order type 3 with
    ''' line types below 2 by invoice date, plus net amounts of order type 2 linked through type 3
    ''' external references by order date. It then reports the total with the licence number.
    ''' </summary>
    Private Shared Function ReportTurnover() As WebshopFunctionResult
        Dim Turnover As Decimal = 0
        Using Connection As New SqlConnection(Database.CurrentDatabase)
            With Connection.CreateCommand
                .CommandText = "select sum(grossamount) from orders inner join orderlines on orderlines.orderid=orders.orderid where ordertype=3 and linetype<2 and invoicedate>@TwelveMonthsBack"
                .Parameters.AddWithValue("TwelveMonthsBack", Now.AddMonths(-12))
                Connection.Open()
                ' An exception here leaves the total at 0, and the second query still runs; each
                ' query's exception is swallowed on its own.
                Try
                    Turnover = .ExecuteScalar
                Catch ex As Exception
                End Try
                Try
                    .CommandText = "select sum(netamount) from externalreferences inner join orders on orders.externalref=externalreferences.reference inner join orderlines on orderlines.orderid=orders.orderid where ordertype=2 and referencetype=3 and orderdate>@TwelveMonthsBack"
                    Turnover += .ExecuteScalar
                Catch ex As Exception
                End Try
                Connection.Close()
            End With
        End Using
        ' The report goes to a different service from the store proxy used elsewhere; its
        ' exceptions are not caught here, and OK is returned only after it completes.
        Dim Service As New no.galderel.WebShop
        Service.ReportTurnover(Setup.SharedLicenceNo, Turnover)
        Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
    End Function

    ''' <summary>
    ''' Appends the name of each payment type the store returns to the caller's list, which is never
    ''' cleared; returns an empty string on success or a user-facing message on failure.
    ''' </summary>
    Public Shared Function GetPaymentTypes(ByRef PaymentTypes As List(Of String)) As String
        Dim DateOfStock As Date = Database.GetDateTime
        Dim WS As New DRANEVEX.no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then WS.Url = mWsUrl
        Dim Response As DRANEVEX.no.obsatia.webshop.getPaymentTypesResponse
        Try
            Response = WS.getAllPaymentTypes(mObsatiaId, mPassword)
        Catch ex As Exception
            Return "getAllPaymentTypes feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")"
        End Try
        If Response Is Nothing OrElse Response.insertUpdate Is Nothing Then
            Return "getAllPaymentTypes returnerte blankt svar"
        ElseIf Response.insertUpdate.operationResult <> DRANEVEX.no.obsatia.webshop.operationResult.ok Then
            ' Error text is chosen in order: the human-readable message, then the technical
            ' message, then a generic fallback.
            If Response.insertUpdate.humanErrorMessage <> String.Empty Then Return Response.insertUpdate.humanErrorMessage
            If Response.insertUpdate.errorMessage <> String.Empty Then Return Response.insertUpdate.errorMessage
            Return "Feilet av ukjent årsak"
        End If
        ' A successful reply with no payments leaves the list unchanged and still counts as
        ' success.
        If Not Response.payments Is Nothing Then
            For Each T As DRANEVEX.no.obsatia.webshop.paymentType In Response.payments
                PaymentTypes.Add(T.name)
            Next
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns a WebShopStatus whose last argument is 0 on success and 1 on any failure; a failure
    ''' carries zero counts and a message.
    ''' </summary>
    Public Shared Function GetStatus() As WebShopStatus
        Dim DateOfStock As Date = Database.GetDateTime
        Dim WS As New DRANEVEX.no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then WS.Url = mWsUrl
        Dim Response As DRANEVEX.no.obsatia.webshop.status
        Try
            Response = WS.getStatus(mObsatiaId, mPassword)
        Catch ex As Exception
            Return New WebShopStatus(0, 0, 0, "Feilet av ukjent årsak", 1)
        End Try
        If Response Is Nothing Then
            Return New WebShopStatus(0, 0, 0, "Feilet av ukjent årsak", 1)
        ElseIf Response.operationResult <> DRANEVEX.no.obsatia.webshop.operationResult.ok Then
            If Response.message <> String.Empty Then Return New WebShopStatus(0, 0, 0, Response.message, 1)
            Return New WebShopStatus(0, 0, 0, "Feilet av ukjent årsak", 1)
        End If
        Return New WebShopStatus(Response.creditApplicants, Response.onlineCustomers, Response.orders, Response.message, 0)
    End Function
    ''' <summary>
    ''' Builds the template from the reply's header, message and footer with flag 0; a thrown call
    ''' or a null reply gives empty parts with flag 1.
    ''' </summary>
    Public Shared Function getWelcomeMailTemplate() As WebshopEmailTemplate
        Dim DateOfStock As Date = Database.GetDateTime
        Dim WS As New DRANEVEX.no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then WS.Url = mWsUrl
        Dim Response As DRANEVEX.no.obsatia.webshop.mailTemplate
        Try
            Response = WS.getWelcomeMailTemplate(mObsatiaId, mPassword)
        Catch ex As Exception
            Return New WebshopEmailTemplate(String.Empty, String.Empty, String.Empty, 1)
        End Try
        If Response Is Nothing Then
            Return New WebshopEmailTemplate(String.Empty, String.Empty, String.Empty, 1)
        End If
        Return New WebshopEmailTemplate(Response.header, Response.mesage, Response.footer, 0)
    End Function

    ''' <summary>
    ''' Sends one status update with the status as its id and Info as its message; exceptions from
    ''' the call are not caught here, so SendOrQueueOrderStatus catches them.
    ''' </summary>
    Private Shared Function UpdateOrderStatus(DeltaOrderId As Integer, Info As String, Status As WebshopOrderStatus) As WebshopFunctionResult
        Dim WS As New DRANEVEX.no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then WS.Url = mWsUrl
        Dim OrderUpdate As DRANEVEX.no.obsatia.webshop.updateOrder = New DRANEVEX.no.obsatia.webshop.updateOrder
        OrderUpdate.deltaOrderId = DeltaOrderId
        OrderUpdate.orderStatusId = Status
        OrderUpdate.message = Info
        ' The timestamp is sent as .NET ticks (100-nanosecond units since the start of year 1).
        OrderUpdate.timestamp = Database.GetDateTime.Ticks
        Dim Response As DRANEVEX.no.obsatia.webshop.updateOrderResponse = WS.updateOrderStatus(mObsatiaId, mPassword, OrderUpdate)
        ' A null reply is treated as retryable later; otherwise the reply's insertUpdate block is
        ' mapped by GetWebshopFunctionResult.
        If Response Is Nothing Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainLater, "Webshop returerte blankt svar")
        Else
            Return GetWebshopFunctionResult(Response.insertUpdate)
        End If
    End Function

    Public Shared Function UpdatePackageInfo(OrderShipment As OrderShipment) As String
        Dim WS As New DRANEVEX.no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then WS.Url = mWsUrl
        Dim TrackingURL As String
        ' The carrier's TrackingUrl is a format string whose {0} receives the package number, e.g.
        ' a template ending in ?id={0} with package 123 gives ?id=123.
        If OrderShipment.PackageNo <> String.Empty Then TrackingURL = String.Format(OrderShipment.Transporter.TrackingUrl, OrderShipment.PackageNo)
        Dim Response As DRANEVEX.no.obsatia.webshop.insertUpdateResponse
        Try
            Response = WS.updatePackageInfo(mObsatiaId, mPassword, OrderShipment.PackageNo, TrackingURL, OrderShipment.Transporter.Name, OrderShipment.Message, OrderShipment.ID, True)
        Catch ex As Exception
            Return "updatePackageInfo feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")"
        End Try
        If Response Is Nothing Then
            Return "updatePackageInfo returnerte blankt svar"
        ElseIf Response.operationResult <> DRANEVEX.no.obsatia.webshop.operationResult.ok Then
            If Response.humanErrorMessage <> String.Empty Then Return Response.humanErrorMessage
            If Response.errorMessage <> String.Empty Then Return Response.errorMessage
            Return "Feilet i webshop (updatePackageInfo unknown). Ta kontakt med webshopleverandør"
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Credits a web order for the shipment's returned lines, then updates the shipment from the
    ''' store's reply; the shipment is changed only after a successful reply. Returns an empty
    ''' string on success, otherwise a message.
    ''' </summary>
    Public Shared Function CreditOrder(ByRef OrderShipment As OrderShipment, ExtraAmount As Decimal) As String
        'Send ordrelinje.ID til WS, slik at systemet dermed vet hvilke varelinjer og antall som er returnert
        Dim OrderLineUpdates As New List(Of no.obsatia.webshop.orderLineUpdate)
        Dim RefundAmount As Decimal
        For Each L As OrderShipmentLine In OrderShipment.OrderShipmentLines
            ' Zero-count lines are skipped. Each other line is sent with negated quantity and
            ' amount, keyed by its order line's external id, with any serial numbers joined into
            ' the info text.
            If L.Count <> 0 Then
                Dim OLU As New DRANEVEX.no.obsatia.webshop.orderLineUpdate
                OLU.orderLineId = CInt(L.OrderLine.ExternalRef)
                OLU.amount = -L.Count
                OLU.qty = -L.Count
                OLU.qtySpecified = True
                If L.SerialNumbers.Count > 0 Then
                    Dim S As New List(Of String)
                    For Each SN As SerialNumber In L.SerialNumbers
                        S.Add(SN.SerialNumber)
                    Next
                    OLU.info = "Serienr: " & String.Join(", ", S.ToArray)
                End If
                OrderLineUpdates.Add(OLU)
                ' RefundAmount collects the value of the goods at the order line's unit price,
                ' e.g. Count 2 on a 3-unit line of Amount 300 subtracts 200; lines with a
                ' non-positive external id, such as -10 and -11, are sent but not counted.
                If OLU.orderLineId > 0 Then RefundAmount -= (L.Count * (L.OrderLine.Amount / L.OrderLine.Count))
            End If
        Next
        'Send ordre.Id til creditOrder
        Dim WS As New DRANEVEX.no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then WS.Url = mWsUrl
        Dim Response As DRANEVEX.no.obsatia.webshop.updateOrderResponse
        Try
            ' ExtraAmount is sent with a flag that is True only when the amount is positive.
            Response = WS.creditOrder(mObsatiaId, mPassword, OrderShipment.Order.ExternalRef, True, OrderLineUpdates.ToArray, ExtraAmount, ExtraAmount > 0, OrderShipment.Message)
        Catch ex As Exception
            Return "creditOrder feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")"
        End Try
        If Response Is Nothing OrElse Response.insertUpdate Is Nothing Then
            Return "creditOrder returnerte blankt svar"
        ElseIf Response.insertUpdate.operationResult <> DRANEVEX.no.obsatia.webshop.operationResult.ok Then
            If Response.insertUpdate.humanErrorMessage <> String.Empty Then Return Response.insertUpdate.humanErrorMessage
            If Response.insertUpdate.errorMessage <> String.Empty Then Return Response.insertUpdate.errorMessage
            Return "Feilet i webshop (creditOrder unknown). Ta kontakt med webshopleverandør"
        End If
        ' The credited amount from the store is stored on the shipment with its sign flipped.
        OrderShipment.Amount = -Response.amount
        If Not Response.authorzationId Is Nothing Then OrderShipment.TransactionRef = Response.authorzationId
        ' A blank payment method becomes a placeholder name. The name is then looked up with its
        ' quotes doubled for the filter, and a payment type is created when none matches.
        If String.IsNullOrWhiteSpace(Response.paymentMethod) Then Response.paymentMethod = "*Ikke angitt*" Else Response.paymentMethod = Response.paymentMethod.Trim
        If Not OrderShipment.WebPaymentType.Fetch("Name='" & Response.paymentMethod.Replace("'", "''") & "'") Then
            OrderShipment.WebPaymentType.Name = Response.paymentMethod
            OrderShipment.WebPaymentType.AcceptChanges()
        End If
        ' Freight reported by the store is written to the line with external ref -10 as a count
        ' (charge divided by line amount), always made negative, e.g. freight 99 on a line of
        ' amount 99 gives count -1.
        If Response.freightCost <> 0 Then
            For Each CN As OrderShipmentLine In OrderShipment.OrderShipmentLines
                If CN.OrderLine.ExternalRef = -10 Then
                    Dim Count As Decimal = Response.freightCost / CN.OrderLine.Amount
                    If Count > 0 Then Count = -Count
                    CN.SetCount(Count)
                End If
            Next
        End If
        ' The extra cost is handled the same way on the line with external ref -11.
        If Response.extraCost <> 0 Then
            For Each CN As OrderShipmentLine In OrderShipment.OrderShipmentLines
                If CN.OrderLine.ExternalRef = -11 Then
                    Dim Count As Decimal = Response.extraCost / CN.OrderLine.Amount
                    If Count > 0 Then Count = -Count
                    CN.SetCount(Count)
                End If
            Next
        End If
        'CreditOrder might credit more than OrderShipment is containing. Check if more product exists on order and should be returned to stock too. External referances -10 and -11 is handled separately
        Dim MoreRefundAmount As Decimal = RefundAmount - (Response.amount - Response.freightCost - Response.extraCost)
        If MoreRefundAmount > 0 Then
            ' The gap is covered from the order's centralized gift-card lines that were returned
            ' and used (negative count and delivered), and the loop stops as soon as the gap is no
            ' longer positive.
            For Each OL As OrderLine In OrderShipment.Order.OrderLines
                If OL.Article.ID = Setup.SharedCentralizedGiftCardId Then
                    If OL.Count < 0 AndAlso OL.Delivered < 0 Then
                        'Giftcard is returned and has been used
                        Dim RefundAmountForLine As Decimal = OL.Delivered * (OL.Amount / OL.Count)
                        ' For example, a gap of 200 with a line value of -150 leaves 50, so the
                        ' whole used amount is reversed and the gap shrinks to 50; if the gap does
                        ' not exceed the used value, only a part equal to the gap is reversed.
                        If MoreRefundAmount + RefundAmountForLine > 0 Then
                            'We have to refund more than what exists as giftcard. Just go to stock the amount left that we havent taken care of so far
                            Dim Line As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                            Line.OrderLine.ID = OL.ID
                            Line.SetCount(-OL.Delivered)
                            MoreRefundAmount += RefundAmountForLine
                            Try
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, OrderShipment.Order.ExternalRef, 0, String.Empty, 0, 0, String.Format("Fjernet gavekort bruk for {0}", RefundAmountForLine.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                            Catch ex As Exception
                            End Try
                        Else
                            'Amount on giftcard exceeds MoreRefundAmount. Go to stock the what is left on MoreRefundAmount, and make the giftcard only what is left on giftcard
                            Dim Line As OrderShipmentLine = OrderShipment.OrderShipmentLines.AddNew
                            Line.OrderLine.ID = OL.ID
                            ' Count that matches the remaining gap at this line's amount, e.g. a
                            ' gap of 50 with line amount 100 gives 0.5, entered negated.
                            Dim Count As Decimal = MoreRefundAmount / OL.Amount
                            Line.SetCount(-Count)
                            Try
                                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, OrderShipment.Order.ExternalRef, 0, String.Empty, 0, 0, String.Format("Fjernet gavekort bruk for {0}", MoreRefundAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                            Catch ex As Exception
                            End Try
                            MoreRefundAmount = 0
                        End If
                    End If
                End If
                If MoreRefundAmount <= 0 Then Exit For
            Next
            ' A gap that remains after all gift-card lines is only logged; the credit still
            ' returns success.
            If MoreRefundAmount > 0 Then
                'If MoreRefundAmount is >0 after all these actions, then we are in trouble. We cannot reserve the total turnover to match with what webshop wants.
                Try
                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, OrderShipment.Order.ExternalRef, 0, String.Empty, 0, 0, String.Format("Kreditert ordren men {0} manglet som beløp for varer i retur fra nettbutikk", MoreRefundAmount.ToString("n")), 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                Catch ex As Exception
                End Try
            End If
        End If
        Return String.Empty
    End Function

End Class
